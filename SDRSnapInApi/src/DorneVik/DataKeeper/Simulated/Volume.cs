/*
 * Models one disk volume in memory: its size and free space start random, its mirror role is
 * derived from the mirrors list that the service fills, and its attribute bits answer the
 * high-availability and shared-volume checks. The only PropertyChanged event raised is for
 * MirrorRole, through OnRoleChanged.
 */
namespace DorneVik.DataKeeper.Simulated
{
    using DorneVik.DataKeeper;
    using System;
    using System.Collections.ObjectModel;
    using System.ComponentModel;

    internal class Volume : IVolume, INotifyPropertyChanged
    {
        private static Random rnd = new Random();
        
        internal IServer server;
        /// <summary>
        /// rnd.Next() is non-negative and at most int.MaxValue, so the cast to int in the
        /// constructor stays in range.
        /// </summary>
        private ulong size = (ulong)rnd.Next();
        private string label;
        private ulong freeSpace;
        private uint attributes;
        private string path = "N/A";
        internal ObservableCollection<IMirror> mirrors = new ObservableCollection<IMirror>();
        private MirrorContainerStatus status = MirrorContainerStatus.MissingMirror;
        private string signature = "<unknown>";
        private string snapshotLocation = "<unknown>";

        public event  System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        internal Volume(string label)
        {
            this.label = label;
            // Next(0, size) returns 0 up to size − 1, so free space lies between 1 and size; for
            // example, size 100 gives 1 to 100. When size is 0, both are 0.
            this.freeSpace = this.size - (ulong)rnd.Next(0, (int)this.size);
        }

        public string Name
        {
            get { return this.label; }
        }

        public string FileSystem
        {
            get { return "NTFS"; }
        }

        public DateTime LastModified
        {
            // Recomputed on every read, so the value moves with the clock.
            get { return DateTime.Now - TimeSpan.FromDays(4); }
        }

        public MirrorRole MirrorRole
        {
            get 
            {
                // Only the first mirror decides: Target if this volume is that mirror's target,
                // otherwise Source.
                foreach (IMirror aMirror in this.mirrors)
                {
                    if (aMirror.Target == this)
                    {
                        return MirrorRole.Target;
                    }
                    else
                    {
                        return MirrorRole.Source;
                    }
                }
                return MirrorRole.None;
            }
        }

        public ObservableCollection<IMirror> Mirrors { get { return this.mirrors; } }

        private void OnPropertyChanged(string propertyName)
        {
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        internal void OnRoleChanged()
        {
            this.OnPropertyChanged("MirrorRole");
        }

        public IServer Server
        {
            get { return this.server; }
        }

        public ulong TotalFreeSpace
        {
            get { return this.freeSpace; }
        }

        public ulong TotalSize
        {
            get { return this.size; }
            set
            {
                // Setting the size discards the random free space and makes it exactly half.
                this.size = value;
                this.freeSpace = value / 2;
            }
        }

        public string Path
        {
            get { return this.path; }
            set
            {
                // The first character sets the size at its letter position times 10 GiB, e.g. E
                // gives 5 × 10,737,418,240 = 53,687,091,200 bytes, with half of that free.
                this.path = value;

                // Same size as shared volumes
                this.size = (((Convert.ToUInt64(value[0]) - Convert.ToUInt64('A')) + 1) * 1024 * 1024) * 10 * 1024;
                this.freeSpace = this.size / 2;

                return;
            }
        }

        /// <summary>
        /// Compares by Path and by owning server name rather than by reference; null gives false.
        /// </summary>
        public bool Matches(IVolume other)
        {
            bool returnValue = false;

            if (other != null)
            {
                returnValue = (this.Path == other.Path) && (this.Server.Name == other.Server.Name);
            }

            return returnValue;
        }
     
        public MirrorContainerStatus Status
        {
            get { return this.status; }
        }
        
        public bool IsUnderHighAvailabilityProtection
        {
            get { return this.IsLifeKeeperVolume || this.IsWSFCVolume; }
        }

        public bool IsLifeKeeperVolume
        {
            // Each flag test masks Attributes with one AttributeFlags bit and is true when that
            // bit is set.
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
            get { return attributes; }
            set { attributes = value; }
        }

        public string Signature
        {
            get { return signature; }
            set { signature = value; }
        }

        public string SnapshotLocation
        {
            get { return this.snapshotLocation; }
            set { this.snapshotLocation = value; }
        }
    }
}
