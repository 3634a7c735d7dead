using System;

namespace SDRClient
{
    /// <summary>
    /// Progress of a resync; the times are seconds since 1 Jan 1970 UTC.
    /// </summary>
    public class EmResyncStatus
    {
        public Int32 ResyncPhase { get; set; }
        public UInt64 Pass { get; set; }
        public UInt64 TotalBlocks { get; set; }
        public UInt64 DirtyBlocks { get; set; }
        public UInt64 CurrentBlock { get; set; }
        public UInt64 NewWrites { get; set; }
        public UInt64 ResyncStartTime { get; set; }
        public UInt64 LastResyncTime { get; set; }
    }
}
