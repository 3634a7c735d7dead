/*
 * Models a volume-mirroring setup and gives access to the service that manages it. A
 * ConnectionPair ties two volumes to the NetworkConnection that reaches each side, together with
 * sync-mode and shared-disk flags. Its Equivalent method decides whether two pairs describe the
 * same link in either direction. DataKeeperService is the abstract API for jobs, mirrors, servers
 * and split-brain handling; its static Instance builds and starts one SDR-backed service on first
 * use and returns that same object afterwards. MirrorAdapter is an IMirror whose virtual members
 * return fixed defaults, and NetworkConnection pairs an address with a prefix length.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Threading;
using System.Net;
using System.Collections.ObjectModel;
using log4net;
using DorneVik.DataKeeper.SDR;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.Impl.DataReplication;
using System.ComponentModel;

namespace DorneVik.DataKeeper
{
   /// <summary>
   /// A plain holder for one two-sided relationship; every property has a setter, so a pair can be
   /// changed after it is built, and nothing here checks the values.
   /// </summary>
   public class ConnectionPair
    {
        private IVolume firstVolume;
        private NetworkConnection firstConnection;
        private IVolume secondVolume;
        private NetworkConnection secondConnection;
        private bool isAsynchronous;
        private bool isSharedDisk;
        /// <summary>
        /// Shared-disk defaults to false here; the six-argument constructor runs this one first and
        /// then overwrites that flag.
        /// </summary>
        public ConnectionPair(IVolume firstVolume, NetworkConnection firstConnection,
            IVolume secondVolume, NetworkConnection secondConnection, bool isAsynchronous)
        {
            this.firstVolume = firstVolume;
            this.firstConnection = firstConnection;
            this.secondVolume = secondVolume;
            this.secondConnection = secondConnection;
            this.isAsynchronous = isAsynchronous;
            this.isSharedDisk = false;
        }
        public ConnectionPair(IVolume firstVolume, NetworkConnection firstConnection,
            IVolume secondVolume, NetworkConnection secondConnection, bool isAsynchronous, bool isSharedDisk)
            : this(firstVolume,firstConnection,secondVolume,secondConnection,isAsynchronous)
        {
            this.isSharedDisk = isSharedDisk;
        }

        public override string ToString()
        {
            // 80 is only the starting buffer capacity; the builder grows when server names or
            // paths are longer.
            StringBuilder sb = new StringBuilder("ConnectionPair (", 80);
            sb.AppendFormat(" {0}:{1}@{2} <=> {3}:{4}@{5} {6} {7}", (FirstVolume != null) ? ((FirstVolume.Server != null) ? FirstVolume.Server.Name : "nil") : "nil", (FirstVolume != null) ? FirstVolume.Path : "nil", 
                (FirstConnection != null) ? FirstConnection.ToString() : "nil", 
                (SecondVolume != null) ? ((SecondVolume.Server != null) ? SecondVolume.Server.Name : "nil") : "nil", (SecondVolume != null) ? SecondVolume.Path : "nil", 
                (SecondConnection != null) ? SecondConnection.ToString() : "nil",
                (IsAsynchronous ? "Async" : " Sync"), (IsSharedDisk ? "Shared" : "Not Shared")); 
            sb.Append(" )");
            return sb.ToString();
        }

        public IVolume FirstVolume
        {
            get { return this.firstVolume; }
            set { firstVolume = value; }
        }
        public NetworkConnection FirstConnection
        {
            get { return this.firstConnection; }
            set { firstConnection = value; }
        }        
        public IVolume SecondVolume
        {
            get { return this.secondVolume; }
            set { secondVolume = value; }
        }
        public NetworkConnection SecondConnection
        {
            get { return this.secondConnection; }
            set { secondConnection = value; }
        }
        public bool IsAsynchronous
        {
            get { return this.isAsynchronous; }
            set { isAsynchronous = value; }
        }

        public bool IsSharedDisk
        {
            get { return this.isSharedDisk; }
            set { isSharedDisk = value; }
        }

        public bool Equivalent(ConnectionPair cp)
        {
            return ((IsSharedDisk == false && IsAsynchronous == cp.IsAsynchronous) || IsSharedDisk == true) 
                && ((FirstVolume.Equals(cp.FirstVolume) && SecondVolume.Equals(cp.SecondVolume)
                 && FirstConnection.IPAddress.ToString().Equals(cp.FirstConnection.IPAddress.ToString())
                 && SecondConnection.IPAddress.ToString().Equals(cp.SecondConnection.IPAddress.ToString())) ||
                (FirstVolume.Equals(cp.SecondVolume) && SecondVolume.Equals(cp.FirstVolume)
                 && FirstConnection.IPAddress.ToString().Equals(cp.SecondConnection.IPAddress.ToString())
                 && SecondConnection.IPAddress.ToString().Equals(cp.FirstConnection.IPAddress.ToString()))
                );
        }
    }

    /// <summary>
    /// Starts with an empty list, and ConnectionPairs returns that same list instance every time,
    /// so code can add the offending pairs to it before throwing.
    /// </summary>
    public class MissingConnectionsException : Exception
    {
        private List<ConnectionPair> pairs = new List<ConnectionPair>();

        public MissingConnectionsException()
            : base()
        {
        }

        public List<ConnectionPair> ConnectionPairs
        {
            get
            {
                return pairs;
            }
        }
    }

    /// <summary>
    /// The constructor is protected, so outside code obtains an instance only through a subclass or
    /// through Instance.
    /// </summary>
    abstract public class DataKeeperService
    {
        private static readonly ILog log = LogManager.GetLogger(typeof( DataKeeperService));

        /// <summary>
        /// Holds the object that Instance creates; it stays null until the first successful access.
        /// </summary>
        private static DataKeeperService service = null;

        protected DataKeeperService()
        {
        }

        protected bool initialized = false;
         protected bool initCtrlVisible = true;

        public Dictionary<string, List<string>> realErrors;
        public abstract void ConnectToServer(string serverName);
        public abstract void DisconnectFromServer(List<IServer>servers);
        public abstract IJob CreateJob(string name, string description);
        public abstract IMirror CreateMirror(IJob job, ConnectionPair connectionPair,
            List<ConnectionPair> potentialPairs);
        public abstract List<ConnectionPair> GetAllRequiredRelationships(ConnectionPair primary, 
            List<ConnectionPair> sharedSources, List<ConnectionPair> sharedTargets);
        public abstract void Start();
        public abstract void Stop();
        public abstract void SwitchoverVolume(string targetServer, string targetVolume, bool fastAndUnsafe);
        public abstract void MoveMirror(IMirror mirror, IJob newJob);
        public abstract void ResolveSplitBrain(IVolume toBeSource, IVolume toBeTarget, NetworkConnection targetNetworkConnection);

        public abstract bool IsStarted { get; }
        public abstract ObservableCollection<IJob> Jobs
        {
            get;
        }
        public abstract ObservableCollection<IServer> Servers
        {
            get;
        }
        public abstract ObservableCollection<IMirror> SplitBrainedMirrors
        {
            get;
        }
        public abstract ObservableCollection<ConfigError> ConfigErrors
        {
            get;
        }
        public abstract void dumpInternalState();

        public abstract void AddSharedVolume(IJob job, ConnectionPair primary,
            List<ConnectionPair> potentialPairs);

        public abstract void RemoveSharedVolume(IJob job, IVolume activeSource, IVolume volumeToRemove);

        public abstract bool AutoRegisterClusterVolumeCheck(IMirror mirror);

        public abstract bool AutoRegisterClusterVolume(IMirror mirror);

        /// <summary>
        /// On first access this builds a chain of services: a client-library SDR service made from
        /// the prototype factory, wrapped in CachingSDRService with its NormalCacher, wrapped in
        /// SDRDataKeeperService. Start runs before the object is stored, so if Start throws, the
        /// field stays null and the next access builds a fresh chain. Every later access returns
        /// the stored object.
        /// </summary>
        static public DataKeeperService Instance
        {
            get
            {
                if (service == null)
                {
                    SDRDataKeeperService sdrService = new SDRDataKeeperService(new CachingSDRService(new ClientLibrarySDRService(new ClientLibEmServicePrototypeFactory()), CachingSDRService.NormalCacher));
                    sdrService.Start();
                    service = sdrService;
                }
                return service;
            }

        }
   }

    /// <summary>
    /// Keeps only the job, volumes and connections given to the constructor. Every other member
    /// reports a fixed value (no compression, synchronous, unlocked, no bandwidth limit, Active,
    /// shared disk, nothing left to resync), and the setters and actions do nothing. All members
    /// are virtual, so a subclass can replace any of them.
    /// </summary>
    public class MirrorAdapter : IMirror, INotifyPropertyChanged
    {
        private IVolume source;
        private NetworkConnection srcNetworkConnection;
        private IVolume target;
        private NetworkConnection targetNetworkConnection;
        private IJob job;

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        public MirrorAdapter(IJob job, IVolume source, NetworkConnection srcNetworkConnection,
            IVolume target, NetworkConnection targetNetworkConnection)
        {
            this.job = job;
            this.source = source;
            this.srcNetworkConnection = srcNetworkConnection;
            this.target = target;
            this.targetNetworkConnection = targetNetworkConnection;
        }

        #region IMirror Members

        public virtual void Break()
        {
        }

        public virtual int Compression
        {
            get
            {
                return 0;
            }
            // Writes are dropped, so reading the property after a set still returns 0.
            set
            {
            }
        }

        public virtual void Continue()
        {
        }

        public virtual bool IsAsynchronous
        {
            get
            {
                return false;
            }
            set
            {
            }
        }

        public virtual bool IsLocked
        {
            get
            {
                return false;
            }
            set
            {
            }
        }

        public virtual IJob Job
        {
            get
            {
                return job;
            }
        }

        public virtual int MaxBandwidthKbps
        {
            get
            {
                return 0;
            }
            set
            {
            }
        }

        public virtual IVolume Source
        {
            get
            {
                return source;
            }
        }

        public virtual NetworkConnection SourceNetworkConnection
        {
            get
            {
                return srcNetworkConnection;
            }
        }

        /// <summary>
        /// Stays Active whatever is called on this adapter, because Pause, Break and the other
        /// actions change nothing here.
        /// </summary>
        public virtual MirrorState State
        {
            get
            {
                return MirrorState.Active;
            }
        }

        public virtual IVolume Target
        {
            get
            {
                return target;
            }
        }

        public virtual NetworkConnection TargetNetworkConnection
        {
            get
            {
                return targetNetworkConnection;
            }
        }

        public virtual void HardFailover()
        {
        }

        public virtual void Pause()
        {
        }

        public virtual void Reverse()
        {
        }

        public virtual void Resynchronize()
        {
        }

        public virtual void Lock()
        {
        }

        public virtual void Unlock()
        {
        }

        public virtual ulong ResyncBytesRemaining
        {
            get { return 0; }
        }

        /// <summary>
        /// Reports true and ignores writes.
        /// </summary>
        public virtual bool UsingSharedDisk
        {
            get
            {
                return true;
            }
            set
            {
            }
        }

        #endregion

        /// <summary>
        /// Copies the event to a local first, so a handler removed on another thread between the
        /// null check and the call cannot leave a null delegate to invoke. None of this class's own
        /// setters raise the event; other code must call this method for listeners to hear of a
        /// change.
        /// </summary>
        public virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }

    /// <summary>
    /// An address plus a prefix length in bits; neither property has a setter, so both stay fixed
    /// once the object is built.
    /// </summary>
    public class NetworkConnection
    {
        private IPAddress address;
        private int mask;
        public NetworkConnection(IPAddress address, int mask)
        {
            this.address = address;
            this.mask = mask;
        }
        /// <summary>
        /// A whole-number mask such as "24" is used as it is; any other text goes to
        /// IPUtils.ConvertLiteralMask instead. IPAddress.Parse throws FormatException on bad
        /// address text before the mask is read.
        /// </summary>
        public NetworkConnection(string address, string mask)
        {
            this.address = IPAddress.Parse(address);
            int m = 0;
            if (int.TryParse(mask, out m))
                this.mask = m;
            else
                this.mask = DorneVik.Util.IPUtils.ConvertLiteralMask(mask);
        }
        public NetworkConnection(IPAddress address)
        {
            this.address = address;
            this.mask = address.GetAddressBytes().Length * 8;//account for the number of bytes in ipv4 vs. ipv6
        }
        /// <summary>
        /// Uses the same full-length mask as the IPAddress overload; IPAddress.Parse throws
        /// FormatException on text that is not an address.
        /// </summary>
        public NetworkConnection(string address)
        {
            IPAddress a = IPAddress.Parse(address);
            this.address = a;
            this.mask = a.GetAddressBytes().Length * 8;//account for the number of bytes in ipv4 vs. ipv6
        }

		public IPAddress IPAddress {
			get
			{
				return address;
			}

		}
        public int Mask
        {
            get {
                return mask;
            }
        }
        public override string ToString()
        {
            return address.ToString() + " / " + mask.ToString();
        }
    }
}
