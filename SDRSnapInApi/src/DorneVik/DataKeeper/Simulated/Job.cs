using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

using System.ComponentModel;

namespace DorneVik.DataKeeper.Simulated
{
    /// <summary>
    /// In-memory job that forwards each bulk operation to its mirrors and derives its own status
    /// from theirs.
    /// </summary>
    class Job : IJob, INotifyPropertyChanged
    {
        string name;
        string description;
        /// <summary>
        /// Holds its default value until UpdateStatus first runs, since the constructor never sets
        /// it.
        /// </summary>
        MirrorContainerStatus status;

        public event PropertyChangedEventHandler PropertyChanged;

        // Constructor
        internal Job(string name, string description)
        {
            this.name = name;
            this.description = description;
        }

        private ObservableCollection<IMirror> mirrors = new ObservableCollection<IMirror>();
        private ObservableCollection<ConnectionPair> sharedRelationships = new ObservableCollection<ConnectionPair>();
        /// <summary>
        /// A plain List, so adding or removing entries raises no collection change events, unlike
        /// the two collections above.
        /// </summary>
        private List<ConnectionPair> potentialMirrors = new List<ConnectionPair> ();

        // Public interface, as defined by IJob

        /// <summary>
        /// An end user supplied description of the job's purpose.
        /// </summary>
        public string Description
        {
            get
            {
                return this.description;
            }
            set
            {
                this.description = value;
                this.OnPropertyChanged("Description");
            }
        }


        /// <summary>
        /// A user-supplied label for the job.
        /// </summary>
        public string Name
        {
            get
            {
                return this.name;
            }
            set
            {
                this.name = value;
                this.OnPropertyChanged("Name");
            }
        }

        /// <summary>
        /// A collection of mirrors that currently exist in the job.
        /// </summary>
        public ObservableCollection<IMirror> Mirrors
        {
            get
            {
                return this.mirrors;
            }
        }


        /// <summary>
        /// Defines the relationship between a group of mirrors that are part of this job
        /// </summary>
        public ObservableCollection<ConnectionPair> SharedRelationships
        {
            get
            {
                return this.sharedRelationships;
            }
        }

        /// <summary>
        /// Defines all the potential mirrors for this job
        /// </summary>
        public List<ConnectionPair> PotentialMirrors
        {
            get
            {
                return potentialMirrors;
            }
        }

        /// <summary>
        /// Continues all the mirrors in this job.
        /// </summary>
        public void Continue()
        {
            // Each mirror raises its own State change, and afterwards the job raises Status at
            // most once.
            foreach (IMirror mirror in this.mirrors)
                mirror.Continue();

            UpdateStatus();
        }


        /// <summary>
        /// Pauses all the mirrors in this job.
        /// </summary>
        public void Pause()
        {
            foreach (IMirror mirror in this.mirrors)
                mirror.Pause();

            UpdateStatus();
        }


        /// <summary>
        /// Breaks all the mirrors in this job.
        /// </summary>
        public void Break()
        {
            foreach (IMirror mirror in this.mirrors)
                mirror.Break();

            UpdateStatus();
        }


        /// <summary>
        /// Resynchronizes all the mirrors in this job.
        /// </summary>
        public void Resynchronize()
        {
            foreach (IMirror mirror in this.mirrors)
                mirror.Resynchronize();

            UpdateStatus();
        }


        /// <summary>
        /// Locks all the mirrors in this job.
        /// </summary>
        public void Lock()
        {
            foreach (IMirror mirror in this.mirrors)
                mirror.Lock();

            UpdateStatus();
        }


        /// <summary>
        /// Unlocks all the mirrors in this job.
        /// </summary>
        public void Unlock()
        {
            foreach (IMirror mirror in this.mirrors)
                mirror.Unlock();

            UpdateStatus();
        }



        /// <summary>
        /// Determines if a mirror can be assigned to this job.
        /// </summary>
        public bool CanAssignMirror(IMirror mirror)
        {
            return true;
        }


        /// <summary>
        /// Assigns a mirror to this job
        /// </summary>
        public void AssignMirror(IMirror mirror)
        {
            // Never throws as written, because CanAssignMirror always returns true.
            if (!CanAssignMirror(mirror))
                throw new InvalidOperationException(String.Format("The mirror ({0}) cannot be assigned to this job ({1})", mirror.GetHashCode(), this.Name));

            // The service does the move, so this job's Mirrors collection is changed there, not
            // here.
            DataKeeperService.Instance.MoveMirror(mirror, this);
        }


        // Internal methods
        private void OnPropertyChanged(string propertyName)
        {
            // Notify anyone listening that a PropertyChanged event has fired
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }

        public MirrorContainerStatus Status
        {
            get
            {
                return status;
            }
        }

        /// <summary>
        /// Recomputes the job status from the current mirror states; each bulk operation calls it
        /// after touching every mirror so that one notification reflects the final state.
        /// </summary>
        internal void UpdateStatus()
        {
            MirrorContainerStatus newStatus = MirrorContainerStatus.Mirroring;

            bool pausedFound = false;
            bool brokenFound = false;
            bool resyncingFound = false;
            // Starts true only when the job holds at least one mirror; an empty job reports
            // MissingMirror no matter what else is set.
            bool mirrorsFound = mirrors.Count > 0;

            // iterate through the mirrors to check errors
            foreach (IMirror mirror in this.mirrors)
            {
                // States other than Paused, Resyncing and Broken, such as Active, leave all flags
                // unset and so count as mirroring.
                switch (mirror.State)
                {                    
                    case MirrorState.Paused:
                        pausedFound = true;
                        break;
                    case MirrorState.Resyncing:
                        resyncingFound = true;
                        break;
                    case MirrorState.Broken:
                        brokenFound = true;
                        break;
                }
            }

            // Precedence is fixed: MissingMirror, then Broken, then Paused, then Resyncing, else
            // Mirroring. One broken mirror among three paused ones gives Broken.
            if (mirrorsFound == false)
                newStatus = MirrorContainerStatus.MissingMirror;
            else if (brokenFound)
                newStatus = MirrorContainerStatus.Broken;                
            else if (pausedFound)
                newStatus = MirrorContainerStatus.Paused;
            else if (resyncingFound)
                newStatus = MirrorContainerStatus.Resyncing;
                
            // Raises "Status" only on a real change, so repeated calls with the same mirror states
            // stay silent.
            if (status != newStatus)
            {
                status = newStatus;
                this.OnPropertyChanged("Status");
            }
        }
    }
}
