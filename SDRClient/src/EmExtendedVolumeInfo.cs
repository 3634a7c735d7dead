using System;

namespace SDRClient
{
    /// <summary>
    /// Where a volume lies on its disk; together the three values make the volume's signature.
    /// </summary>
    public class EmExtendedVolumeInfo
    {
        public String DiskGuid { get; set; }
        public UInt64 VolumeOffset { get; set; }
        public String InternalDiskId { get; set; }
    }
}
