using System;
using System.Collections.Generic;

namespace SDRClient
{
    /// <summary>
    /// One volume as the service sees it: its role, its attribute bits and one EmTargetInfo per
    /// mirror it takes part in. The target list is never null.
    /// </summary>
    public class EmVolumeInfo : BaseEmVolumeInfo
    {
        public Char VolumeLetter { get; set; }
        public Int32 MirrorRole { get; set; }
        public String VolumeLabel { get; set; }
        public String VolumeFileSystem { get; set; }
        public UInt64 TotalSpace { get; set; }
        public UInt32 NumTargets { get; set; }
        public UInt32 Attributes { get; set; }
        public UInt64 LastModified { get; set; }
        public List<EmTargetInfo> TargetInfo { get; set; } = new List<EmTargetInfo>();
    }
}
