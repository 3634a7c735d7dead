/*
 * Holds a service's description, build, driver, timing and network details, set only through
 * constructors because every property has just a getter. The volume bitmap is decoded on demand
 * into drive letters, one bit per letter from A upward. The two time getters convert the stored
 * times to local time, while ToString prints the stored values unconverted.
 */
using System;
using System.Text;
using System.Collections;
using System.Collections.Generic;

namespace DorneVik.Model.DataReplication
{
    public class ServiceInfo : ModelObject
    {
        /// <summary>
        /// Character code of 'A', added to a bit index to get its drive letter.
        /// </summary>
        private static readonly int DRIVE_LETTER_OFFSET = 'A';
        /// <summary>
        /// 26, so only the lowest 26 bits of the bitmap are read and any higher bits are ignored.
        /// </summary>
        private static readonly int DRIVE_LETTER_COUNT = 'Z' - 'A' + 1; 
        
        protected string serviceDescription;
        protected string serviceBuildType;
        protected string serviceVersion;
        protected string serviceBuildNumber;
        protected string driverVersion;
        protected string driverBuildNumber;
        /// <summary>
        /// Bit i set means drive letter 'A' + i qualifies; read through QualifyingVolumes.
        /// </summary>
        protected long volumeBitMap;
        protected DateTime serviceStartTime;
        protected DateTime lastModifiedTime;
        /// <summary>
        /// Left null and 0 when the id-only or default constructor is used.
        /// </summary>
        protected string serverDNSName = null;
        protected ushort targetDispatchPort = 0;
        protected List<string> configErrors = null;

        /// <summary>Default constructor.</summary>
        public ServiceInfo() : base() { }

        /// <summary>Constructor for ServiceInfo from id.</summary>
        public ServiceInfo(long id) : base(id) { }

        /// <summary>
        /// Takes both times from the caller as given, so their DateTimeKind decides how the time
        /// getters later convert them.
        /// </summary>
        public ServiceInfo(long id, string serviceDescription, string serviceBuildType, string serviceVersion, string serviceBuildNumber, string driverVersion, string driverBuildNumber, long volumeBitMap, DateTime serviceStartTime, DateTime lastModifiedTime, string serverDNSName, ushort targetDispatchPort)  : base(id) 
        {
            this.serviceDescription = serviceDescription;
            this.serviceBuildType = serviceBuildType;
            this.serviceVersion = serviceVersion;
            this.serviceBuildNumber = serviceBuildNumber;
            this.driverVersion = driverVersion;
            this.driverBuildNumber = driverBuildNumber;
            this.volumeBitMap = volumeBitMap;
            this.serviceStartTime = serviceStartTime;
            this.lastModifiedTime = lastModifiedTime;
            this.serverDNSName = serverDNSName;
            this.targetDispatchPort = targetDispatchPort;
        }

        /// <summary>
        /// Stamps both the start and last-modified times with the current local time instead of
        /// taking them as arguments.
        /// </summary>
        public ServiceInfo(long id, string serviceDescription, string serviceBuildType, string serviceVersion, string serviceBuildNumber, string driverVersion, string driverBuildNumber, long volumeBitMap, string serverDNSName, ushort targetDispatchPort)
            : base(id)
        {
            this.serviceDescription = serviceDescription;
            this.serviceBuildType = serviceBuildType;
            this.serviceVersion = serviceVersion;
            this.serviceBuildNumber = serviceBuildNumber;
            this.driverVersion = driverVersion;
            this.driverBuildNumber = driverBuildNumber;
            this.volumeBitMap = volumeBitMap;
            this.serviceStartTime = DateTime.Now;
            this.lastModifiedTime = DateTime.Now;
            this.serverDNSName = serverDNSName;
            this.targetDispatchPort = targetDispatchPort;
        }

        public string ServiceDescription
        {
            get { return serviceDescription; }
        }

        public string ServiceBuildType
        {
            get { return serviceBuildType; }
        }

        public string ServiceVersion
        {
            get { return serviceVersion; }
        }

        public string ServiceBuildNumber
        {
            get { return serviceBuildNumber; }
        }

        public string DriverVersion
        {
            get { return driverVersion; }
        }

        public string DriverBuildNumber
        {
            get { return driverBuildNumber; }
        }

        public long VolumeBitMap
        {
            get { return volumeBitMap; }
        }

        /// <summary>
        /// TimeZone.ToLocalTime returns a value whose Kind is Local unchanged and treats any other
        /// value as UTC, shifting it by the local offset.
        /// </summary>
        public DateTime ServiceStartTime
        {
            get { return (TimeZone.CurrentTimeZone.ToLocalTime(this.serviceStartTime)); }
        }

        /// <summary>
        /// Converted the same way as ServiceStartTime.
        /// </summary>
        public DateTime LastModifiedTime
        {
            get { return (TimeZone.CurrentTimeZone.ToLocalTime(this.lastModifiedTime)); }
        }

        public string ServerDNSName
        {
            get { return serverDNSName; }
        }

        public ushort TargetDispatchPort
        {
            get { return targetDispatchPort; }
        }
        
        /// <summary>
        /// Builds a new list on each read, in letter order, and returns it empty when the bitmap is
        /// 0.
        /// </summary>
        public List<string> QualifyingVolumes
        {
            get {
                List<string> resultList = new List<string>();
                // BitArray numbers bit 0 as the lowest bit of the first byte, so on a
                // little-endian machine index i matches bit i of the long. For example,
                // volumeBitMap 5 (binary 101) sets indexes 0 and 2, giving "A" and "C".
                BitArray bitArray = new BitArray(BitConverter.GetBytes(volumeBitMap));

                for (int i = 0; i<DRIVE_LETTER_COUNT; ++i)
                {
                    if(bitArray[i])
                    {
                        resultList.Add(((char)(i + DRIVE_LETTER_OFFSET)).ToString());
                    }
                }
                return resultList;
            }
        }

        /// <summary>
        /// Appends every field except configErrors; null strings add nothing, and the times are
        /// printed as stored, not through the local-time getters.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder("ServiceInfo: ");
            sb.Append("serviceDescription = ").Append(serviceDescription).Append(", ");
            sb.Append("serviceBuildType = ").Append(serviceBuildType).Append(", ");
            sb.Append("serviceVersion = ").Append(serviceVersion).Append(", ");
            sb.Append("serviceBuildNumber = ").Append(serviceBuildNumber).Append(", ");
            sb.Append("driverVersion = ").Append(driverVersion).Append(", ");
            sb.Append("driverBuildNumber = ").Append(driverBuildNumber).Append(", ");
            sb.Append("volumeBitMap = ").Append(volumeBitMap).Append(", ");
            sb.Append("serviceStartTime = ").Append(serviceStartTime).Append(", ");
            sb.Append("lastModifiedTime = ").Append(lastModifiedTime).Append(", ");
            sb.Append("serverDNSName = ").Append(serverDNSName).Append(", ");
            sb.Append("targetDispatchPort = ").Append(targetDispatchPort);
            
            return sb.ToString();
        }
    }
}
