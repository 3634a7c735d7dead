using System.Runtime.InteropServices;

namespace SDRClient
{
    /// <summary>
    /// Raw volume information as the driver lays it out; populateVolumeInfo takes it by pointer.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct _EMCTRL_VOL_INFO_2
    {
    }

    /// <summary>
    /// Raw resync status as the driver lays it out; populateVolumeInfo takes it by pointer.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct _EMCTRL_RESYNC_STATUS
    {
    }
}
