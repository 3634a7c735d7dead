using System;

namespace SDRClient
{
    /// <summary>
    /// One volume pair of a job: the server, address and volume of each end, and the sync type
    /// letter.
    /// </summary>
    public class EmEndpoint
    {
        public String LeftServerName { get; set; }
        public String LeftAddress { get; set; }
        public String LeftVolumePath { get; set; }
        public String RightServerName { get; set; }
        public String RightAddress { get; set; }
        public String RightVolumePath { get; set; }
        public String SyncType { get; set; }
    }
}
