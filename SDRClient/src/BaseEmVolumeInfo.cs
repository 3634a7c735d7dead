namespace SDRClient
{
    /// <summary>
    /// Base of the volume info types that populateVolumeInfo fills from the raw structures.
    /// </summary>
    public class BaseEmVolumeInfo
    {
    }
}
