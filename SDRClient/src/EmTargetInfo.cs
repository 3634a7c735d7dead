using System;

namespace SDRClient
{
    /// <summary>
    /// The far end of one mirror of a volume, named by the address the mirror was created with.
    /// ResyncInfo is null when the service reports no resync.
    /// </summary>
    public class EmTargetInfo
    {
        public String TargetSystem { get; set; }
        public Char TargetVolumeLetter { get; set; }
        public Int32 MirrorState { get; set; }
        public Int32 MirrorType { get; set; }
        public EmResyncStatus ResyncInfo { get; set; }
    }
}
