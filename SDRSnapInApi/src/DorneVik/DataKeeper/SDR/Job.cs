/*
 * Represents a replication job as an observable group of mirrors, and shares one
 * SDRDataKeeperService with those mirrors. Bulk commands such as Pause or Break are passed to each
 * mirror in Mirrors, in collection order. The loop stops at the first exception. Name and
 * Description edits reach the server only while IsCommitted is true: the stored job is read back
 * and a copy is written with just that field changed. Removing a removable mirror from Mirrors
 * deletes it on the server and rewrites the job's volume list. Adding a mirror hooks its change
 * events, so they surface as a MirrorState notification on the job.
 */
using log4net;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.ObjectModel;
using System.Threading;
using System.Linq;
using DorneVik.Model.DataReplication;

namespace DorneVik.DataKeeper.SDR
{
    public class Job : IJob, INotifyPropertyChanged
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(Job));
        /// <summary>
        /// The pause, in milliseconds, after each committed Name or Description update. The
        /// setter's thread blocks for this long before the local value changes.
        /// </summary>
        private static readonly int POST_RENAME_DELAY_MS = 1000;

        private SDRDataKeeperService service;
        private string jobId;
        private ObservableCollection<IMirror> mirrors = new ObservableCollection<IMirror>();
        private ObservableCollection<ConnectionPair> sharedRelationships = new ObservableCollection<ConnectionPair>();
        private string name;
        private string description;
        private bool isCommitted;
        private MirrorContainerStatus status;
        /// <summary>
        /// Server endpoints the job is built from. While the job is committed, the first entry's
        /// FirstVolume.Server.Name selects the server that Name and Description updates go to.
        /// </summary>
        private List<ConnectionPair> potentialMirrors = new List<ConnectionPair>();
        private bool removable = true;

        public event PropertyChangedEventHandler PropertyChanged;

        public Job(string jobId, string name, string description, SDRDataKeeperService service)
        {
            this.jobId = jobId;
            this.name = name;
            this.description = description;
            // A new Job always starts uncommitted, so name and description edits stay local until
            // IsCommitted is set.
            this.isCommitted = false; 

            this.service = service;

            // Mirror additions and removals go through onMirrorCollectionChanged, which does
            // server-side work on removal.
            this.mirrors.CollectionChanged += new System.Collections.Specialized.NotifyCollectionChangedEventHandler(onMirrorCollectionChanged);

            // Any change to the shared relationship list, including Clear, is reported as one
            // SharedRelationships property change, which each Mirror of this job listens for.
            this.sharedRelationships.CollectionChanged += ((object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e) => {
                OnPropertyChanged("SharedRelationships");
            });
        }

        public string Description
        {
            get
            {
                return this.description;
            }

            set
            {
                // The comparison uses Equals on the current text, so it is case-sensitive, and
                // assigning the same value does nothing at all.
                if (!this.description.Equals(value))
                {
                    try
                    {
                        if (this.isCommitted)
                        {
                            // The target server comes from the first potential mirror, so
                            // PotentialMirrors[0] throws if the list is empty while the job is
                            // committed.
                            String serverLabel = this.PotentialMirrors[0].FirstVolume.Server.Name;
                            DorneVik.Model.DataReplication.Job retrievedJob = this.service.SDRService.retrieveJob(serverLabel, this.JobId);
                            // The stored job is rebuilt with only the description replaced; the
                            // server's current name and volume list are kept.
                            DorneVik.Model.DataReplication.Job jobToModify = new DorneVik.Model.DataReplication.Job(0, retrievedJob.JobId, retrievedJob.Name, value, retrievedJob.Volumes);
                            this.service.SDRService.updateJob(serverLabel, jobToModify);
                            Thread.Sleep(POST_RENAME_DELAY_MS); //help protect against rapid renaming that would crash the driver
                        }

                        // The field and the notification change only after the server update
                        // returned. On any failure the old value stays, and the error is logged
                        // and rethrown.
                        this.description = value;
                        OnPropertyChanged("Description");
                    }
                    catch (Exception ex)
                    {
                        log.Error("Description change failed: " + ex, ex);
                        throw; //NOPMD
                    }
                }
            }
        }

        /// <summary>
        /// Write-only counterpart of Description. It sets the local value and raises Description
        /// without contacting the server; the != comparison also accepts null.
        /// </summary>
        public string DescriptionNoSync
        {
            set 
            {
                if (description != value)
                {
                    description = value;
                    OnPropertyChanged("Description");
                }
            }
        }

        public string Name
        {
            get
            {
                return this.name;
            }

            set
            {
                if (!this.name.Equals(value))
                {
                    try
                    {
                        if (this.isCommitted)
                        {
                            String serverLabel = this.PotentialMirrors[0].FirstVolume.Server.Name;
                            DorneVik.Model.DataReplication.Job retrievedJob = this.service.SDRService.retrieveJob(serverLabel, this.JobId);
                            // The same read-modify-write as in Description, but this one replaces
                            // the name and keeps the stored description.
                            DorneVik.Model.DataReplication.Job jobToModify = new DorneVik.Model.DataReplication.Job(0, retrievedJob.JobId, value, retrievedJob.Description, retrievedJob.Volumes);
                            this.service.SDRService.updateJob(serverLabel, jobToModify);
                            Thread.Sleep(POST_RENAME_DELAY_MS); //help protect against rapid renaming that would crash the driver
                        }

                        this.name = value;
                        OnPropertyChanged("Name");
                    }
                    catch (Exception ex)
                    {
                        log.Error("Name change failed: " + ex, ex);
                        throw; //NOPMD
                    }
                }
            }
        }

        /// <summary>
        /// Local-only counterpart of Name that raises the Name event but sends nothing to the
        /// server.
        /// </summary>
        public string NameNoSync
        {
            set
            {
                if (name != value)
                {
                    name = value;
                    OnPropertyChanged("Name");
                }
            }
        }

        public string JobId
        {
            get
            {
                return jobId;
            }

            set
            {
                jobId = value;
            }
        }

        public bool IsCommitted
        {
            get
            {
                return isCommitted;
            }

            set
            {
                isCommitted = value;
            }
        }

        public ObservableCollection<IMirror> Mirrors
        {
            get
            {
                return mirrors;
            }
        }

        public ObservableCollection<ConnectionPair> SharedRelationships
        {
            get
            {
                return sharedRelationships;
            }
        }

        public MirrorContainerStatus Status
        {
            get
            {
                return this.status;
            }
        }

        /// <summary>
        /// The setter replaces the list reference outright and raises no notification.
        /// </summary>
        public List<ConnectionPair> PotentialMirrors
        {
            get
            {
                return this.potentialMirrors;
            }
            set
            {
                this.potentialMirrors = value;
            }
        }

        public bool Removable
        {
            get
            {
                return this.removable;
            }

            set
            {
                this.removable = value;
            }
        }

        /// <summary>
        /// Each mirror-wide command loops over Mirrors in order and calls the same method on every
        /// mirror. An exception from one mirror ends the loop, and later mirrors are left
        /// untouched.
        /// </summary>
        public void Continue()
        {
            foreach (IMirror m in mirrors)
            {
                m.Continue();
            }
        }

        public void Pause()
        {
            foreach (IMirror m in mirrors)
            {
                m.Pause();
            }
        }

        public void Reverse()
        {
            foreach (IMirror m in mirrors)
            {
                m.Reverse();
            }
        }

        public void Break()
        {
            foreach (IMirror m in mirrors)
            {
                m.Break();
            }
        }

        public void Resynchronize()
        {
            foreach (IMirror m in mirrors)
            {
                m.Resynchronize();
            }
        }

        public void Lock()
        {
            foreach (IMirror m in mirrors)
            {
                m.Lock();
            }
        }

        public void Unlock()
        {
            foreach (IMirror m in mirrors)
            {
                m.Unlock();
            }
        }

        public void UpdateStatus()
        {
            // Status is recomputed from all mirrors by StateRollerUpper, and only a real change
            // raises Status.
            MirrorContainerStatus newState = StateRollerUpper.CalculateMirrorContainerStatus(mirrors);

            if (status != newState)
            {
                this.status = newState;
                OnPropertyChanged("Status");
            }
        }

        /// <summary>
        /// An empty job accepts any mirror. Otherwise the mirror must share its source endpoint
        /// (same source path and server name) with some member. Failing that, it must run between
        /// the same two servers as some member, in either direction, on different paths at both
        /// ends.
        /// </summary>
        public bool CanAssignMirror(IMirror mirror)
        {
            bool result = false;

            if (mirrors.Count < 1)
            {
                // Empty job, this mirror can go in
                result = true;
            }
            else if (mirrors.Where((mir) => { return mir.Source.Path == mirror.Source.Path && mir.Source.Server.Name == mirror.Source.Server.Name; }).ToList().Count > 0)
            {
                // Second mirror coming from the same endpoint as the job's original mirror.
                result = true;
            }
            else
            {

                // Example: with a member mirror A:E to B:F, the mirror A:G to B:H passes the first
                // test below, and B:G to A:H passes the reversed test. A:E to B:H was already
                // accepted by the source-endpoint check.
                foreach (IMirror m in mirrors)
                {
                    // Same source and target, different paths. 
                    if (m.Source.Server.Name == mirror.Source.Server.Name && m.Target.Server.Name == mirror.Target.Server.Name &&
                        m.Source.Path != mirror.Source.Path && m.Target.Path != mirror.Target.Path)
                    {
                        result = true;
                        break;
                    }

                    // Same source and target, reversed
                    if (m.Source.Server.Name == mirror.Target.Server.Name && m.Target.Server.Name == mirror.Source.Server.Name &&
                        m.Source.Path != mirror.Target.Path && m.Target.Path != mirror.Source.Path)
                    {
                        result = true;
                        break;
                    }
                }
            }

            return result;
        }

        public void AssignMirror(IMirror mirror)
        {
            if (CanAssignMirror(mirror))
            {
                // The actual move is delegated to the service, with this job as the destination.
                service.MoveMirror(mirror, this);
            }
            else
            {
                // A refused mirror throws InvalidOperationException, which names the mirror only
                // by its hash code.
                throw new System.InvalidOperationException(String.Format("The mirror ({0}) cannot be assigned to this job ({1})",mirror.GetHashCode(),Name));
            }
        }

        private void OnPropertyChanged(string propertyName)
        {
            // While service.InitCtrlVisible is true, every notification from this job is dropped,
            // not queued, so listeners never learn of changes made during that time.
            if (service.InitCtrlVisible)
            {
                return;
            }

            // The handler is copied to a local first, so an unsubscribe between the null check and
            // the call cannot turn it null.
            PropertyChangedEventHandler outEvent = this.PropertyChanged;

            if (outEvent != null)
            {
                outEvent(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        private void onMirrorCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Remove)
            {
                // The cast requires a concrete Mirror. Only the first old item is read, which
                // covers Remove and RemoveAt because they report a single item.
                Mirror removingMir = (Mirror)e.OldItems[0];
                // Unhooking first means the removed mirror stops raising MirrorState on this job,
                // even when its server-side deletion is skipped.
                removingMir.PropertyChanged -= OnMirrorPropertyChanged; //NOPMD
                // A mirror marked not removable is only dropped from the local collection; nothing
                // is sent to the server.
                if (removingMir.Removable)
                {
                    log.Debug("Removing a mirror from " + removingMir.SourceNetworkConnection.IPAddress.ToString() + "[" + removingMir.Source.Path + "] to "
                            + removingMir.TargetNetworkConnection.IPAddress.ToString() + "[" + removingMir.Target.Path + "] .");
                    // The mirror is deleted on its source server, keyed by source path and target
                    // IP address, before the job record is touched.
                    service.SDRService.deleteMirror(removingMir.Source.Server.Address, removingMir.Source.Path,
                            removingMir.TargetNetworkConnection.IPAddress.ToString());
                    log.Debug("Mirror deleted.");

                    // The job record is fetched from the source server using the id of the removed
                    // mirror's own Job property.
                    DorneVik.Model.DataReplication.Job aJob = this.service.SDRService.retrieveJob(removingMir.Source.Server.Address, ((Job)removingMir.Job).JobId);

                    // RelationshipUtils picks the job volumes tied to the removed mirror. They are
                    // copied into a list first, so removing them from aJob.Volumes cannot disturb
                    // a lazily evaluated sequence.
                    IEnumerable<JobVolume> relationshipsToRemove = RelationshipUtils.GetAllRelationshipsToRemove(aJob.Volumes, removingMir);
                    List<JobVolume> toRemove = relationshipsToRemove.ToList();

                    if (log.IsDebugEnabled)
                    {
                        log.Debug("Removing " + toRemove.Count.ToString() + " endpoints from the job");
                    }

                    foreach (JobVolume jv in toRemove)
                    {
                        if (log.IsDebugEnabled)
                        {
                            log.Debug("Removing this endpoint: " + jv);
                        }
                        aJob.Volumes.Remove(jv);
                    }


                    // If we now have empty jobs with disks, then remove the disks now
                    if (aJob.Volumes.All(jjv => jjv.Endpoints[0].SyncType == "D"))
                    {
                        log.Debug("Looks like we've only got shared relationships left so we'll remove all the endpoints now.");
                        // Once every remaining volume's first endpoint has SyncType "D", the whole
                        // list is emptied. All is also true for an empty list, so Clear then
                        // changes nothing.
                        aJob.Volumes.Clear();
                    }

                    if (log.IsDebugEnabled)
                    {
                        log.Debug("Updating job with id: " + aJob.JobId);
                    }
                    // The pruned volume list is written back to the source server, which completes
                    // the removal.
                    this.service.SDRService.updateJob(removingMir.Source.Server.Address, aJob);
                    log.Debug("Job updated on the server");
                }
                else
                {
                    log.Debug("*Skipped* removing a mirror from " + removingMir.SourceNetworkConnection.IPAddress.ToString() + "[" + removingMir.Source.Path + "] to "
                            + removingMir.TargetNetworkConnection.IPAddress.ToString() + "[" + removingMir.Target.Path + "] since it was set to 'not removable'.");
                }
            }
            else if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Add)
            {
                ((Mirror)e.NewItems[0]).PropertyChanged += OnMirrorPropertyChanged;
            }
        }

        /// <summary>
        /// Any property change on any member mirror is collapsed into a single MirrorState
        /// notification on the job.
        /// </summary>
        private void OnMirrorPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            OnPropertyChanged("MirrorState");
        }
    }
}
