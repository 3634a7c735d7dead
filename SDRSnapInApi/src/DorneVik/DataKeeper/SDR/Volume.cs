/*
 * Models one volume on a server as a bindable object that raises PropertyChanged. Most setters
 * store a value only when it differs from the current one, then notify through OnPropertyChanged.
 * SnapshotLocation differs: it first pushes the value to the live service through svc and changes
 * local state only if that call succeeds, while SnapshotLocationNoSync changes local state alone.
 * UpdateStatus derives Status from the mirrors collection and the global job list. Identity is
 * server name plus path, so Server must be non-null before Matches, Equals, GetHashCode or
 * UpdateStatus run.
 */
namespace DorneVik.DataKeeper.SDR
{
    using System;
    using System.Collections.ObjectModel;
    using System.Linq;
    using System.ComponentModel;
    using log4net;
    using DorneVik.DataKeeper;
    using StatusParser;

    public class Volume : IVolume, INotifyPropertyChanged
    {
        // Added for Event Notification and Property Change Notification
        public event PropertyChangedEventHandler PropertyChanged;

        #region Private Member Variables

        private static readonly ILog log = LogManager.GetLogger(typeof(Volume));

        private string label = "<unknown>";
        private ulong size = 0;
        private ulong freeSpace = 0;
        private string path = "<unknown>";
        private string fileSystem = "<unknown>";
        private DateTime lastModified = DateTime.MinValue;
        /// <summary>
        /// Starting status until UpdateStatus or the Status setter changes it.
        /// </summary>
        private MirrorContainerStatus status = MirrorContainerStatus.MissingMirror;
        private MirrorRole mirrorRole = MirrorRole.None;
        /// <summary>
        /// UpdateStatus rolls up the state of this collection, so mirrors added here affect Status
        /// only after UpdateStatus is called.
        /// </summary>
        internal ObservableCollection<IMirror> mirrors = new ObservableCollection<IMirror>();
        internal IServer server = null;
        /// <summary>
        /// Bit flags; IsLifeKeeperVolume, IsWSFCVolume and IsSharedVolume each test one bit of this
        /// value.
        /// </summary>
        private uint attributes = 0;
        private string signature = "<unknown>";
        private string snapshotLocation = "<unknown>";
        /// <summary>
        /// Read only by the SnapshotLocation setter to reach the live service.
        /// </summary>
        private SDRDataKeeperService svc;
        private string guiText = "<unknown>";

        #endregion Private Member Variables

        #region Public Constructors

#pragma warning disable IDE0060
        /// <summary>
        /// Fields are assigned directly, so construction raises no PropertyChanged events.
        /// totalSize feeds only guiText and TotalSize stays 0; for example, label "Data" with
        /// totalSize 1024 gives "Data - 1024 Bytes".
        /// </summary>
        public Volume(SDRDataKeeperService svc, string label, string path, ulong totalSize)
        {
            this.svc = svc;
            this.label = label;
            this.path = path;
            this.guiText = label + " - " + totalSize.ToString() + " Bytes";
        }
#pragma warning restore IDE0060

        #endregion Public Constructors

        #region Public Methods

        /// <summary>
        /// Copies through the public setters, so each value that actually changes raises its own
        /// event. Status, Attributes, Signature, Mirrors and Server are not copied.
        /// </summary>
        public void loadFromExisting(IVolume other)
        {
            this.Name = other.Name;
            this.TotalSize = other.TotalSize;
            this.TotalFreeSpace = other.TotalFreeSpace;
            this.Path = other.Path;
            this.FileSystem = other.FileSystem;
            this.LastModified = other.LastModified;
            this.MirrorRole = other.MirrorRole;
            // Written to the field rather than the SnapshotLocation setter, which would call the
            // live service and raise an event.
            this.snapshotLocation = other.SnapshotLocation;
            // Rebuilt from the source's name and size in the same format the constructor uses.
            this.GuiText = other.Name + " - " + other.TotalSize.ToString() + " Bytes";
        }

        #endregion Public Methods

        #region IVolume Implementation

        public string Name
        {
            get { return this.label; }
            set
            {
                // The null test keeps Equals from being called on a null label. Assigning the
                // current value raises nothing, while null replacing a non-null label counts as a
                // change.
                if (this.label == null || !this.label.Equals(value))
                {
                    this.label = value;
                    OnPropertyChanged("Name");
                }
            }
        }

        public string GuiText
        {
            get { return this.guiText; }
            set
            {
                if (this.guiText == null || !this.guiText.Equals(value))
                {
                    this.guiText = value;
                    OnPropertyChanged("GuiText");
                }
            }
        }

        public ObservableCollection<IMirror> Mirrors { get { return this.mirrors; } }

        public IServer Server { get { return this.server; } set { this.server = value; } }

        public ulong TotalFreeSpace {
            get { return this.freeSpace; }
            set
            {
                // Value comparison on ulong, so setting the same size raises no event; the same
                // holds for TotalSize below.
                if (!this.freeSpace.Equals(value))
                {
                    this.freeSpace = value;
                    OnPropertyChanged("TotalFreeSpace");
                }
            }
        }
        public ulong TotalSize {
            get { return this.size; }
            set
            {
                if (!this.size.Equals(value))
                {
                    this.size = value;
                    OnPropertyChanged("TotalSize");
                }
            }
        }

        public string Path
        {
            get { return this.path; }
            set
            {
                if (this.path == null || !this.path.Equals(value))
                {
                    this.path = value;
                    OnPropertyChanged("Path");
                }
            }
        }
        public string FileSystem
        {
            get { return this.fileSystem; }
            set
            {
                if (this.fileSystem == null || !this.fileSystem.Equals(value))
                {
                    this.fileSystem = value;
                    OnPropertyChanged("FileSystem");
                }
            }
        }
        public DateTime LastModified
        {
            get { return this.lastModified; }
            set
            {
                if (!this.lastModified.Equals(null) && !this.lastModified.Equals(value))
                {
                    this.lastModified = value;
                    OnPropertyChanged("LastModified");
                }
            }
        }

        public MirrorRole MirrorRole
        {
            get
            {
                return this.mirrorRole;
            }
            set
            {
                if (!this.mirrorRole.Equals(value))
                {
                    this.mirrorRole = value;
                    if (log.IsDebugEnabled)
                    {
                        log.Debug(@"Volume here.  About to send a property change event for the MirrorRole property for a value change to " + this.mirrorRole.ToString());
                    }
                    this.OnPropertyChanged("MirrorRole");
                }
            }
        }

        public MirrorContainerStatus Status
        {
            get { return this.status; }
            set
            {
                if (!this.status.Equals(value))
                {
                    this.status = value;
                    if (log.IsDebugEnabled)
                    {
                        log.Debug(@"Volume here.  About to send a property change event for the Status property for a value change to " + this.status.ToString());
                    }
                    this.OnPropertyChanged("Status");
                }
            }
        }

        public bool IsUnderHighAvailabilityProtection
        {
            get
            {
                // True when either the LIFEKEEPER bit or the WSFC bit is set.
                return this.IsLifeKeeperVolume || this.IsWSFCVolume;
            }
        }

        public bool IsLifeKeeperVolume
        {
            // Convert.ToBoolean on a uint is true for any nonzero value, so masking with one flag
            // tests just that bit. For example, with attributes 0b0110, a flag of 0b0100 gives 4,
            // which is true.
            get { return Convert.ToBoolean(this.attributes & (uint)AttributeFlags.LIFEKEEPER); }
        }

        public bool IsWSFCVolume
        {
            get { return Convert.ToBoolean(this.attributes & (uint)AttributeFlags.WSFC); }
        }

        public bool IsSharedVolume
        {
            get { return Convert.ToBoolean(this.attributes & (uint)AttributeFlags.SHARED); }
        }

        public uint Attributes
        {
            get { return this.attributes; }
            set
            {
                // There is no equality check here, so every assignment raises an event, even when
                // the value is unchanged.
                this.attributes = value;
                OnPropertyChanged("Attributes");
            }
        }

        public string Signature
        {
            get { return this.signature; }
            set
            {
                // The string != operator compares values, so reassigning equal text raises
                // nothing.
                if (this.signature == null || this.signature != value)
                {
                    this.signature = value;
                    OnPropertyChanged("Signature");
                }
            }
        }

        public string SnapshotLocation
        {
            get { return this.snapshotLocation; }
            set
            {
                if ((this.snapshotLocation == null || !this.snapshotLocation.Equals(value)))
                {
                    // Handle both cases: NULL or Empty String
                    string effectiveValue = (value == null) ? "" : value;

                    // Try to set the snapshot location volume
                    //
                    try
                    {
                        // The service is updated first. The field and event change only if that
                        // call returns, so a failure leaves the old local value in place. This
                        // needs both Server and svc to be non-null.
                        this.svc.SDRService.setSnapshotLocation(this.Server.Address, this.Path, effectiveValue);
                        this.snapshotLocation = effectiveValue;
                        this.OnPropertyChanged("SnapshotLocation");
                    }
                    catch (Exception ex) {
                        log.Error(@"SnapshotLocation change failed: " + ex, ex);
                        // Rethrown after logging, so the caller sees the failure.
                        throw;
                    }
                }
            }
        }

        /// <summary>
        /// This member is intended for use only by the callback handling routines for the GetStatus routine so that 
        /// we can implement the collection without performing actual synchronization by setting values on the live
        /// SDR service via the SDR SCI
        /// </summary>
        public string SnapshotLocationNoSync
        {
            // This sets the field without calling the service and without mapping null to empty.
            // It raises the "SnapshotLocation" name, so bindings on the readable property refresh.
            set
            {
                if (this.snapshotLocation == null || !this.snapshotLocation.Equals(value))
                {
                    this.snapshotLocation = value;
                    OnPropertyChanged("SnapshotLocation");
                }
            }
        }

        public void UpdateStatus()
        {
            // The rollup runs over the current mirrors only. With no mirrors, the result checked
            // below is MissingMirror.
            MirrorContainerStatus tempStatus = StateRollerUpper.CalculateMirrorContainerStatus(this.mirrors);

            // Partners and sources go through a lifecycle of adding job and then
            // getting mirrors.  So when they first arrive on the server the volume
            // has no mirrors and a state of MissingMirror which can be wrong in the
            // case where there is a pending (GET-pending?) job against the volume.
            // To workaround that we check relationships to see if it appears that
            // the job is there but the mirrors arent.  
            if ((tempStatus == MirrorContainerStatus.MissingMirror) &&
                (DataKeeperService.Instance.Jobs.Count(
                    job => job.SharedRelationships.Count(sr => sr.IsSharedDisk &&
                        (
                            ((sr.FirstVolume.Path == this.Path) && (sr.FirstVolume.Server.Name == this.Server.Name))
                                ||
                            ((sr.SecondVolume.Path == this.Path) && (sr.SecondVolume.Server.Name == this.Server.Name))
                        )) > 0) > 0))
            {
                // This applies only when the rollup gave MissingMirror and at least one job has a
                // shared-disk relationship with either end on this path and server name. For
                // example, a volume with no mirrors yet but named in such a job becomes
                // SharedWithNoMirror.
                tempStatus = MirrorContainerStatus.SharedWithNoMirror;
            }

            // The field is set directly instead of through the Status setter, but the same change
            // test, logging and event follow.
            if (this.status != tempStatus)
            {
                this.status = tempStatus;
                if (log.IsDebugEnabled)
                {
                    log.Debug(@"Volume here.  About to send a property change event for the Status property for a value change to " + this.status.ToString());
                }
                OnPropertyChanged("Status");
            }
        }

        #endregion IVolume Implementation

        #region Event Handling

        // Raises the PropertyChanged event.
        internal void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler all_handlers;

            try
            {
                // The delegate is copied to a local first, so a handler removed between the null
                // test and the call cannot leave a null to invoke.
                all_handlers = PropertyChanged;
                if (all_handlers != null)
                {
                    log.Debug(@"propagating property change event...");
                    all_handlers(this, new PropertyChangedEventArgs(propertyName));
                    log.Debug(@"Event propagated.");
                }
            }
            catch (System.InvalidOperationException ex)
            {
                // Only InvalidOperationException is caught here. Any other exception from a
                // handler reaches the setter that raised the event.
                log.Error("Property change event propagation failed: " + ex, ex);
            }
        }

        #endregion Event Handling

        #region Equality
        /// <summary>
        /// Matches on path and server name only, with ordinal string ==. A null other gives false,
        /// but a null Server on either volume throws.
        /// </summary>
        public bool Matches(IVolume other)
        {
            bool rc = false;

            if (other != null)
            {
                if (this.Path == other.Path && this.Server.Name == other.Server.Name)
                {
                    rc = true;
                }
            }

            return rc;
        }

        /// <summary>
        /// Only Volume instances can be equal. Any other type logs a warning and returns false,
        /// even an IVolume that would pass Matches.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj != null)
            {
                Volume other = obj as Volume;
                if (other == null)
                {
                    log.WarnFormat("Internal framework error: I just got asked to compare to an instance of type {0}!", obj.GetType());
                }

                return other != null && this.Server.Name.Equals(other.Server.Name) && this.Path.Equals(other.Path);
            }
            else {
                return false;
            }
        }

        public override int GetHashCode()
        {
            // Uses the same two fields as Equals, so equal volumes hash alike. The products wrap
            // on overflow in the default unchecked context rather than throwing.
            int rcHash = (241 * this.Server.Name.GetHashCode()) + (67 * this.Path.GetHashCode());

            return rcHash;
        }
        #endregion Equality
    }
}
