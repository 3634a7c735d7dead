using System;

namespace SDRClient
{
    /// <summary>
    /// What a replication service reports about itself. Times are seconds since 1 Jan 1970 UTC,
    /// and VolBitMap holds one bit per drive letter, bit 0 for 'A'.
    /// </summary>
    public class EmServiceInfo
    {
        public String ServiceDescription { get; set; }
        public String ServiceVersion { get; set; }
        public UInt32 ServiceBuildNumber { get; set; }
        public String DriverVersion { get; set; }
        public UInt32 DriverBuildNumber { get; set; }
        public UInt32 VolBitMap { get; set; }
        public UInt64 ServiceStartTime { get; set; }
        public UInt64 LastModified { get; set; }
        public String ServerDNSName { get; set; }
        public UInt16 TargetDispatchPort { get; set; }
    }
}
