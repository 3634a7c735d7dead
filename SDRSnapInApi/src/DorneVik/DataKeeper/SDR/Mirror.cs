/*
 * Models one replication mirror from a source volume to a target volume, and turns each command
 * into a call on svc.SDRService. Mirror-level calls (pause, resume, resync, break, compression,
 * bandwidth) are addressed by source server address, source path and the target connection's IP
 * address. Lock, unlock and switchover act on the target server and path instead. Setters for
 * settings push the change to the server first and only then store and announce it, while the
 * NoSync and setLocal variants change only the local copy. Change events from both volumes, their
 * servers and the owning job are re-raised as VolumeState, ServerState and JobRelationships.
 */
using log4net;
using System;
using System.ComponentModel;

namespace DorneVik.DataKeeper.SDR
{
    public class Mirror : IMirror, INotifyPropertyChanged
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(Mirror));

        private SDRDataKeeperService svc;

        private bool isAsync;
        /// <summary>
        /// Starts true, so a new mirror reports itself locked until IsLocked or loadFromExisting
        /// sets it otherwise.
        /// </summary>
        private bool isLocked = true;
        private int compression;
        private IVolume source;
        private NetworkConnection srcNetworkConnection;
        private IVolume target;
        private NetworkConnection targetNetworkConnection;
        private MirrorState state;
        private IJob job;
        private int maxBandwidthKbps;
        /// <summary>
        /// The current and previous resync byte counts, with their UTC arrival times, form the two
        /// samples that ResyncEstimatedTimeRemaining compares.
        /// </summary>
        private ulong resyncBytesRemaining;
        private ulong previousResyncBytesRemaining;
        private DateTime lastResyncUpdate;
        private DateTime previousResyncUpdate;
        private bool removable = true;
        private bool usingSharedDisk = false;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// A null source, target or job is accepted, and no handler is attached for it. A non-null
        /// volume needs a non-null Server, because that server's events are hooked as well.
        /// </summary>
        public Mirror(SDRDataKeeperService svc, IJob job, IVolume source, NetworkConnection srcNetworkConnection,
                      IVolume target, NetworkConnection targetNetworkConnection)
        {
            this.svc = svc;
            this.job = job;
            this.source = source;
            this.srcNetworkConnection = srcNetworkConnection;
            this.target = target;
            this.targetNetworkConnection = targetNetworkConnection;

            // Subscribe to change events on the source
            if (this.source != null)
            {
                this.source.PropertyChanged += new PropertyChangedEventHandler(OnVolumePropertyChanged);
                this.source.Server.PropertyChanged += new PropertyChangedEventHandler(OnServerPropertyChanged);
            }
            // Subscribe to change events on the target
            if (this.target != null)
            {
                this.target.PropertyChanged += new PropertyChangedEventHandler(OnVolumePropertyChanged);
                this.target.Server.PropertyChanged += new PropertyChangedEventHandler(OnServerPropertyChanged);
            }
            // Subscribe to change events on the job
            if (this.job != null)
            {
                this.job.PropertyChanged += new PropertyChangedEventHandler(OnJobPropertyChanged);
            }
        }

        /// <summary>
        /// A hard failover is a switchover with fastAndUnsafe set to true; the plain Reverse passes
        /// false.
        /// </summary>
        public void HardFailover()
        {
            this.Reverse(true); //NOPMD
        }

        public void Pause()
        {
            // The pause request is sent first; if it throws, the unlock is never attempted.
            this.svc.SDRService.pauseMirror(this.source.Server.Address, this.source.Path, this.targetNetworkConnection.IPAddress.ToString());
            try
            {
                //unlock after pause fixes the 'chicken n egg' problem of having to create the job using the locked 'C' drive
                this.svc.SDRService.unlockVolume(this.target.Server.Address, this.target.Path);
            }
            catch (Exception ex)
            {
                // A failed unlock is only logged as a warning, so Pause still returns normally
                // once the pause itself went through.
                log.Warn("The post-pause unlock request failed: " + ex, ex);
            }
        }

        public void Reverse(bool fastAndUnsafe)
        {
            // The switchover is requested on the target server for the target path.
            this.svc.SDRService.switchoverVolume(this.target.Server.Address, this.target.Path, fastAndUnsafe);
        }

        public void Reverse()
        {
            this.Reverse(false);
        }

        public void Resynchronize()
        {
            try
            {
                //lock before resync kicks off the first time to fix the volume in use bug
                this.svc.SDRService.lockVolume(this.target.Server.Address, this.target.Path);
            }
            catch (Exception ex)
            {
                // A failed lock is logged and ignored, so the resync request is still sent.
                log.Warn("The pre-resync lock request failed: " + ex, ex);
            }

            this.svc.SDRService.resyncMirror(this.source.Server.Address, this.source.Path, this.targetNetworkConnection.IPAddress.ToString());
        }

        public void Break()
        {
            // Unlike in Pause, the unlock after a break is not guarded. If it fails, the exception
            // reaches the caller even though the break already happened.
            this.svc.SDRService.breakMirror(this.source.Server.Address, this.source.Path, this.targetNetworkConnection.IPAddress.ToString());
            this.svc.SDRService.unlockVolume(this.target.Server.Address, this.target.Path);
        }

        public void Continue()
        {
            try
            {
                //lock before continuing the first time to fix the volume in use bug
                this.svc.SDRService.lockVolume(this.target.Server.Address, this.target.Path);
            }
            catch (Exception ex)
            {
                // As in Resynchronize, a failed lock does not stop the resume request.
                log.Warn("The pre-continue lock request failed: " + ex, ex);
            }

            this.svc.SDRService.resumeMirror(this.source.Server.Address, this.source.Path, this.targetNetworkConnection.IPAddress.ToString());
        }

        public void Lock()
        {
            this.svc.SDRService.lockVolume(this.target.Server.Address, this.target.Path);
        }

        public void Unlock()
        {
            this.svc.SDRService.unlockVolume(this.target.Server.Address, this.target.Path);
        }

        public void loadFromExisting(IMirror other)
        {
            // Values are copied through the public setters, so each one raises its event when it
            // differs. Compression and MaxBandwidthKbps also send the new value to the server when
            // it differs from this mirror's current one.
            this.State = other.State;
            this.IsAsynchronous = other.IsAsynchronous;
            this.IsLocked = other.IsLocked;
            this.Compression = other.Compression;
            this.MaxBandwidthKbps = other.MaxBandwidthKbps;
            // Assigning ResyncBytesRemaining always moves this mirror's own last sample into the
            // previous slot, so the next estimate mixes this mirror's history with the copied
            // count.
            this.ResyncBytesRemaining = other.ResyncBytesRemaining;
        }

        public int Compression
        {
            get
            {
                return compression;
            }

            set
            {
                // The value is cast to uint for the server call, so a negative int arrives as a
                // large unsigned number.
                if (!this.compression.Equals(value))
                {
                    try
                    {
                        // The server call comes first. The field and the Compression event change
                        // only if it returns without throwing; otherwise the error is logged and
                        // rethrown.
                        this.svc.SDRService.setCompressionRatio(this.Source.Server.Address, this.Source.Path, this.TargetNetworkConnection.IPAddress.ToString(), (uint)value);
                        this.compression = value;
                        OnPropertyChanged("Compression");
                    }
                    catch (Exception ex)
                    {
                        log.Error("Compression change failed: " + ex, ex);
                        throw; //NOPMD
                    }
                }
            }
        }

        /// <summary>
        /// Stores a compression value without calling setCompressionRatio, yet still raises
        /// Compression, unlike setLocalCompression.
        /// </summary>
        public int CompressionNoSync
        {
            set
            {
                if (!compression.Equals(value))
                {
                    compression = value;
                    OnPropertyChanged("Compression");
                }
            }
        }

        /// <summary>
        /// Local only: changing IsAsynchronous sends nothing to the server.
        /// </summary>
        public bool IsAsynchronous
        {
            get
            {
                return isAsync;
            }

            set
            {
                if (!isAsync.Equals(value))
                {
                    this.isAsync = value;
                    OnPropertyChanged("IsAsynchronous");
                }
            }
        }

        /// <summary>
        /// Only records the lock state. Lock and Unlock are what change it on the server.
        /// </summary>
        public bool IsLocked
        {
            get
            {
                return isLocked;
            }

            set
            {
                if (!isLocked.Equals(value))
                {
                    this.isLocked = value;
                    OnPropertyChanged("IsLocked");
                }
            }
        }

        public IJob Job
        {
            get
            {
                return job;
            }

            set
            {
                // The handler moves from the old job to the new one, so this mirror follows only
                // its current job's changes. Setting an equal job again does nothing.
                if (job != null)
                {
                    if (!job.Equals(value))
                    {
                        job.PropertyChanged -= new PropertyChangedEventHandler(OnJobPropertyChanged);
                        job = value;
                        job.PropertyChanged += new PropertyChangedEventHandler(OnJobPropertyChanged);
                        OnPropertyChanged("Job");
                    }
                }
                else
                {
                    this.job = value;
                    job.PropertyChanged += new PropertyChangedEventHandler(OnJobPropertyChanged);
                    OnPropertyChanged("Job");
                }
            }
        }

        public int MaxBandwidthKbps
        {
            get
            {
                return this.maxBandwidthKbps;
            }

            set
            {
                if (!this.maxBandwidthKbps.Equals(value))
                {
                    try
                    {
                        // Same order as Compression: the limit, cast to uint, is sent first, and
                        // it is stored and announced only if the call succeeds.
                        this.svc.SDRService.setBandwidthLimit(this.Source.Server.Address, this.Source.Path, this.TargetNetworkConnection.IPAddress.ToString(),
                                (uint)value);
                        this.maxBandwidthKbps = value;
                        OnPropertyChanged("MaxBandwidthKbps");
                    }
                    catch (Exception ex)
                    {
                        log.Error("BandwidthLimit change failed: " + ex, ex);
                        throw; //NOPMD
                    }
                }
            }
        }

        /// <summary>
        /// Local-only counterpart that still raises MaxBandwidthKbps, unlike
        /// setLocalMaxBandwidthKbps.
        /// </summary>
        public int MaxBandwidthKbpsNoSync
        {
            set
            {
                if (!maxBandwidthKbps.Equals(value))
                {
                    maxBandwidthKbps = value;
                    OnPropertyChanged("MaxBandwidthKbps");
                }
            }
        }

        public IVolume Source
        {
            get
            {
                return source;
            }

            set
            {
                // When a volume is replaced, handlers come off the old volume and its server
                // before going onto the new ones, so a swap leaves no stale subscriptions.
                if (source != null)
                {
                    if (!source.Equals(value))
                    {
                        source.PropertyChanged -= new PropertyChangedEventHandler(OnVolumePropertyChanged);
                        source.Server.PropertyChanged -= new PropertyChangedEventHandler(OnServerPropertyChanged);
                        source = value;
                        source.PropertyChanged += new PropertyChangedEventHandler(OnVolumePropertyChanged);
                        source.Server.PropertyChanged += new PropertyChangedEventHandler(OnServerPropertyChanged);
                        OnPropertyChanged("Source");
                    }
                }
                else
                {
                    // From a null source, any value is stored and Source is raised, even if the
                    // value stays null.
                    source = value;
                    if (source != null)
                    {
                        source.PropertyChanged += new PropertyChangedEventHandler(OnVolumePropertyChanged);
                        source.Server.PropertyChanged += new PropertyChangedEventHandler(OnServerPropertyChanged);
                    }
                    OnPropertyChanged("Source");
                }
            }
        }

        public NetworkConnection SourceNetworkConnection
        {
            get
            {
                return srcNetworkConnection;
            }

            set
            {
                // Connections are compared with Equals. From null, the new value is always stored
                // and announced.
                if (srcNetworkConnection != null)
                {
                    if (!srcNetworkConnection.Equals(value))
                    {
                        this.srcNetworkConnection = value;
                        OnPropertyChanged("SourceNetworkConnection");
                    }
                }
                else
                {
                    srcNetworkConnection = value;
                    OnPropertyChanged("SourceNetworkConnection");
                }
            }
        }

        public MirrorState State
        {
            get
            {
                return state;
            }

            set
            {
                // Equals filters out repeated reports, so only real state changes raise State.
                if (!state.Equals(value))
                {
                    state = value;
                    OnPropertyChanged("State");
                }
            }
        }

        public IVolume Target
        {
            get
            {
                return target;
            }

            set
            {
                // The same handler swap as in Source, applied to the target volume and its server.
                if (target != null)
                {
                    if (!target.Equals(value))
                    {
                        target.PropertyChanged -= new System.ComponentModel.PropertyChangedEventHandler(OnVolumePropertyChanged);
                        target.Server.PropertyChanged -= new PropertyChangedEventHandler(OnServerPropertyChanged);
                        target = value;
                        target.PropertyChanged += new PropertyChangedEventHandler(OnVolumePropertyChanged);
                        target.Server.PropertyChanged += new PropertyChangedEventHandler(OnServerPropertyChanged);
                        OnPropertyChanged("Target");
                    }
                }
                else
                {
                    target = value;
                    if (target != null)
                    {
                        target.PropertyChanged += new PropertyChangedEventHandler(OnVolumePropertyChanged);
                        target.Server.PropertyChanged += new PropertyChangedEventHandler(OnServerPropertyChanged);
                    }
                    OnPropertyChanged("Target");
                }
            }
        }

        public NetworkConnection TargetNetworkConnection
        {
            get
            {
                return targetNetworkConnection;
            }

            set
            {
                if (targetNetworkConnection != null)
                {
                    if (!targetNetworkConnection.Equals(value))
                    {
                        this.targetNetworkConnection = value;
                        OnPropertyChanged("TargetNetworkConnection");
                    }
                }
                else
                {
                    targetNetworkConnection = value;
                    OnPropertyChanged("TargetNetworkConnection");
                }
            }
        }

        public bool Removable
        {
            get
            {
                return removable;
            }

            set
            {
                this.removable = value;
            }
        }

        public bool UsingSharedDisk
        {
            get
            {
                return usingSharedDisk;
            }

            set
            {
                this.usingSharedDisk = value;
            }
        }

        public ulong ResyncBytesRemaining
        {
            get
            {
                return this.resyncBytesRemaining;
            }

            set
            {
                // Every assignment, even of the same value, moves the current sample into the
                // previous slot, stamps UtcNow and raises the event. Two updates with equal counts
                // therefore give a zero delta and an estimate of 0.
                this.previousResyncBytesRemaining = this.resyncBytesRemaining;
                this.resyncBytesRemaining = value;
                this.previousResyncUpdate = this.lastResyncUpdate;
                this.lastResyncUpdate = DateTime.UtcNow;
                this.OnPropertyChanged("ResyncBytesRemaining");
            }
        }

        public float ResyncEstimatedTimeRemaining
        {
            get
            {
                float etaSeconds = 0.0f;

                double secondsElapsed = (this.lastResyncUpdate - this.previousResyncUpdate).TotalSeconds; //NOPMD - rule prevents decimal division precision loss
                // Subtraction is done in double, so a rise in remaining bytes (or the first
                // report, after a previous 0) gives a negative delta and an ETA of 0.
                double bytesResyncedDelta = (double)this.previousResyncBytesRemaining - this.resyncBytesRemaining; //NOPMD - rule prevents decimal division precision loss
                // Example: 1,000,000 bytes left at one update and 600,000 ten seconds later give a
                // delta of 400,000. ETA = 10 / 400,000 × 600,000 = 15 seconds, assuming the rate
                // holds.
                if (bytesResyncedDelta > 0)
                {
                    // Let E = et
                    //     B = br
                    //     R = rr
                    // E = ((t1 - t0) / (b1 - b0)) * R
                    etaSeconds = (float)((secondsElapsed / bytesResyncedDelta) * (this.resyncBytesRemaining)); //NOPMD - rule prevents decimal division precision loss
                }

                // Returns 0 whenever no progress was seen between the last two samples.
                return etaSeconds;
            }
        }

        /// <summary>
        /// Unlike MaxBandwidthKbpsNoSync, this raises no change event either.
        /// </summary>
        public void setLocalMaxBandwidthKbps(int value) //similar to set but doesn't involve actual driver update
        {
            maxBandwidthKbps = value;
        }

        /// <summary>
        /// Unlike CompressionNoSync, this raises no change event either.
        /// </summary>
        public void setLocalCompression(int value) //similar to set but doesn't involve actual driver update
        {
            compression = value;
        }

        private void OnPropertyChanged(string propertyName)
        {
            // A handler that throws InvalidOperationException is logged at debug level and
            // swallowed, so a failing listener cannot undo a setter whose server call already
            // succeeded. Other exception types still propagate.
            try
            {
                PropertyChangedEventHandler outEvent = this.PropertyChanged;
                if (outEvent != null)
                {
                    outEvent(this, new PropertyChangedEventArgs(propertyName));
                }
            }
            catch (System.InvalidOperationException ex)
            {
                log.Debug("Property change event propagation failed: " + ex, ex);
            }
        }

        /// <summary>
        /// A change on either endpoint's server surfaces as ServerState. The sender is not passed
        /// on, so listeners cannot tell which end changed.
        /// </summary>
        private void OnServerPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            OnPropertyChanged("ServerState");
        }

        private void OnVolumePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            OnPropertyChanged("VolumeState");
        }

        private void OnJobPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // While svc.InitCtrlVisible is true, job changes are ignored. Otherwise only
            // SharedRelationships is forwarded, renamed to JobRelationships.
            if (svc.InitCtrlVisible)
            {
                return;
            }

            if (e.PropertyName == "SharedRelationships")
            {
                OnPropertyChanged("JobRelationships");
            }
        }
    }
}
