using System;
using System.Linq;

using System.ComponentModel;

namespace DorneVik.DataKeeper.Simulated
{
    class Mirror : IMirror, INotifyPropertyChanged
    {
        private SimulatedDataKeeperService svc;

        static private Random rnd = new Random();

        private bool isAsync;
        /// <summary>
        /// A new mirror starts locked.
        /// </summary>
        private bool isLocked = true;
        /// <summary>
        /// Random.Next(0, 9) excludes the upper bound, so a new mirror starts with a compression
        /// level from 0 to 8. The Random is static and shared by every mirror.
        /// </summary>
        private int compression = rnd.Next(0, 9);
        /// <summary>
        /// Starts at 200; 0 would mean no limit.
        /// </summary>
        private int maxBandwidthKbps = 200;

        private IVolume source;
        private NetworkConnection srcNetworkConnection;
        private IVolume target;
        private NetworkConnection targetNetworkConnection;
        private MirrorState state;
        private IJob job;
        private bool usingSharedDisk;

        public event PropertyChangedEventHandler PropertyChanged;

        internal Mirror(SimulatedDataKeeperService svc, IJob job, IVolume source, NetworkConnection srcNetworkConnection, IVolume target, NetworkConnection targetNetworkConnection)
        {
            this.svc = svc;

            this.job = job;
            this.source = source;
            this.srcNetworkConnection = srcNetworkConnection;
            this.target = target;
            this.targetNetworkConnection = targetNetworkConnection;

            // The mirror adds itself to its job's Mirrors here, so the job's status is not
            // recomputed until one of the job's own operations runs.
            if (job != null)
                job.Mirrors.Add(this);
        }



        /// <summary>
        /// Breaks the mirror.
        /// </summary>
        public void Break()
        {
            this.state = MirrorState.Broken;
            this.OnPropertyChanged("State");
        }


        /// <summary>
        /// Gets or sets the "level" of compression on the mirror (zero disables)
        /// </summary>
        public int Compression
        {
            get
            {
                return this.compression;
            }
            set
            {
                this.compression = value;
                this.OnPropertyChanged("Compression");
            }
        }


        /// <summary>
        /// Continues the mirror.
        /// </summary>
        public void Continue()
        {
            this.state = MirrorState.Active;
            this.OnPropertyChanged("State");
        }


        /// <summary>
        /// Gets or sets a bool to determine whether the mirror is synchronous (false) or asynchronous (true).
        /// </summary>
        public bool IsAsynchronous
        {
            get
            {
                return this.isAsync;
            }
            set
            {
                this.isAsync = value;
                this.OnPropertyChanged("IsAsynchronous");
            }
        }

        /// <summary>
        /// Gets or sets a bool to determine whether the mirror is locked
        /// </summary>
        public bool IsLocked
        {
            get
            {
                return this.isLocked;
            }
            set
            {
                this.isLocked = value;
                this.OnPropertyChanged("IsLocked");
            }
        }



        /// <summary>
        /// Gets the job that owns this mirror.
        /// </summary>
        /// <remarks>
        /// Null if the mirror has no job.
        /// </remarks>
        public IJob Job
        {
            get
            {
                return this.job;
            }
        }


        /// <summary>
        /// Gets or sets a value to determine the DataKeeper mirror bandwidth limit.
        /// </summary>
        /// <remarks>
        /// A value of 0 means no limit.
        /// </remarks>
        public int MaxBandwidthKbps
        {
            get
            {
                return this.maxBandwidthKbps;
            }
            set
            {
                this.maxBandwidthKbps = value;
                this.OnPropertyChanged("MaxBandwidthKbps");
            }
        }


        /// <summary>
        /// Gets the source volume of the mirror. When reversed, this value changes.
        /// </summary>
        public IVolume Source
        {
            get
            {
                return this.source;
            }
        }

        public NetworkConnection SourceNetworkConnection
        {
            get
            {
                return this.srcNetworkConnection;
            }
        }

        /// <summary>
        /// Gets the state of the mirror.
        /// </summary>
        public MirrorState State
        {
            get
            {
                return this.state;
            }
        }


        /// <summary>
        /// Gets the target volume of the mirror. When reversed, this value changes.
        /// </summary>
        public IVolume Target
        {
            get
            {
                return this.target;
            }
        }

        /// <summary>
        /// Gets the target network connection of the mirror.
        /// </summary>
        public NetworkConnection TargetNetworkConnection
        {
            get
            {
                return this.targetNetworkConnection;
            }
        }


        /// <summary>
        /// Reverses the source and target volumes of the mirror.
        /// </summary>
        public void HardFailover()
        {
            // A hard failover does nothing beyond a plain Reverse.
            Reverse();
        }


        /// <summary>
        /// Pauses the mirror.
        /// </summary>
        public void Pause()
        {
            this.state = MirrorState.Paused;
            this.OnPropertyChanged("State");
        }


        /// <summary>
        /// Reverses the source and target drives in the mirror.
        /// </summary>
        public void Reverse()
        {
            // Swaps the volumes together with their network connections.
            IVolume temp = this.source;
            this.source = this.target;
            this.target = temp;
            NetworkConnection tempConnection = this.srcNetworkConnection;
            this.srcNetworkConnection = this.targetNetworkConnection;
            this.targetNetworkConnection = tempConnection;
            this.OnPropertyChanged("Source");
            this.OnPropertyChanged("Target");
        }


        /// <summary>
        /// Forces the mirror to resync
        /// </summary>
        public void Resynchronize()
        {
            this.state = MirrorState.Resyncing;
            this.OnPropertyChanged("State");
        }


        /// <summary>
        /// Locks the mirror (prevents attempted modification by foreign management clients)
        /// </summary>
        public void Lock()
        {
            this.isLocked = true;
            this.OnPropertyChanged("IsLocked");
        }


        /// <summary>
        /// Unlocks the mirror (Allows modification from a foreign management client)
        /// </summary>
        public void Unlock()
        {
            this.isLocked = false;
            this.OnPropertyChanged("IsLocked");
        }


        /// <summary>
        /// Gets the number of fast resync bytes remaining from the last break.
        /// </summary>
        public ulong ResyncBytesRemaining
        {
            get
            {
                // Always 0, whatever the state.
                return 0;
            }
        }


        // "Shared Mirror" mode


        /// <summary>
        /// Gets/sets whether the Target virtual volume is using shared disk.
        /// </summary>
        public bool UsingSharedDisk
        {
            get
            {
                return this.usingSharedDisk;
            }
            set
            {
                // Raises no PropertyChanged, unlike the other settable properties.
                this.usingSharedDisk = value;
            }    
        }


        private void OnPropertyChanged(string propertyName)
        {
            // Notify anyone listening that a PropertyChanged event has fired
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }

    }
}
