/*
 * Keeps a UI-bindable model of replication servers, jobs, mirrors, split-brained mirrors and
 * configuration errors in step with the SDR service. It also turns user actions, such as
 * connecting servers, creating or moving mirrors and resolving split brain, into service calls.
 * The observable collections belong to the dispatcher of the constructing thread, so worker
 * threads change them through that dispatcher with Invoke. Start launches two background loops:
 * one refreshes the object graphs through a StateUpdater and then recomputes the split-brain and
 * config-error lists, the other refreshes server liveness. Structural changes are serialized on
 * one shared monitor, which the StateUpdater also receives, and some operations wait on that
 * monitor for update passes before returning. The list of connected servers is kept in application
 * settings and reconnected at construction.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Collections.ObjectModel;
using System.Threading;
using System.Windows.Threading;
using System.Diagnostics;
using System.Collections.Specialized;
using System.Windows.Forms;
using System.Security.Principal;
using System.Net;
using System.ComponentModel;
using System.Reflection;

using log4net;

using DorneVik.DAO.Impl.DataReplication;
using DorneVik.DAO.DataReplication;
using DorneVik.Model.DataReplication;
using DorneVik.DAO.DataReplication.Exception;

namespace DorneVik.DataKeeper.SDR
{
    /// <summary>
    /// DataKeeperService backed by the SDR service; of its own properties, only InitCtrlVisible
    /// raises PropertyChanged.
    /// </summary>
    public class SDRDataKeeperService : DataKeeperService, INotifyPropertyChanged
    {

        private static readonly ILog log = LogManager.GetLogger(typeof(SDRDataKeeperService));

        /// <summary>
        /// Pause between the state update pass and the split-brain check, so each cycle of
        /// stateUpdateLoop takes at least 1000 + 5000 = 6000 ms plus the work itself.
        /// </summary>
        private static readonly int PRE_SPLITBRAIN_DELAY_MS = 1000;
        /// <summary>
        /// Sleep after each pass of both update loops; it also bounds how long a loop keeps going
        /// after Stop, since isStarted is read only at the top of each iteration.
        /// </summary>
        private static readonly int UPDATE_LOOP_DELAY_MS = 5000;

        /// <summary>
        /// Facade for every remote call; never null after construction, because the constructor
        /// rejects null.
        /// </summary>
        private DorneVik.DAO.DataReplication.SDRService service;
        /// <summary>
        /// Set by Start and cleared by Stop; both loops poll it to decide whether to run another
        /// iteration.
        /// </summary>
        private bool isStarted;
        /// <summary>
        /// Performs the object-graph and liveness refreshes, sharing this instance's dispatcher and
        /// monitor.
        /// </summary>
        private StateUpdater stateUpdater;

        /// <summary>
        /// The setter stores only a changed value and, unlike InitCtrlVisible, raises no
        /// PropertyChanged.
        /// </summary>
        public bool SdrInitialized { 
            get
            {
              return initialized;
            }
            set {
                if (initialized == value)
                    return;
                
                initialized = value;
            } 
        }

        /// <summary>
        /// While this is true, onJobCollectionChanged ignores job removals, so clearing jobs in
        /// that state deletes nothing on a server.
        /// </summary>
        public bool InitCtrlVisible
        {
            get {
                return initCtrlVisible;
            }

            set {
                // Returning early on an equal value keeps bindings from being notified when
                // nothing changed.
                if (initCtrlVisible == value)
                    return;

                initCtrlVisible = value;
                OnPropertyChanged(new PropertyChangedEventArgs("InitCtrlVisible"));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        private void OnPropertyChanged(PropertyChangedEventArgs e)
        {
            // With no subscribers the event is null and nothing is raised.
            if (PropertyChanged != null)
                PropertyChanged(this, e);
        }


        /** 
         * General design note: any modification operations (such as adding a relationship, or adding/removing a job)
         * MUST be synchronized with this object (toplevelCollectionMonitor) to prevent
         * them from running simultaneously (data loss would occur).  This basically means
         * surrounding the heart of the operations with this:
         *  
         * lock (toplevelCollectionMonitor)
         * {
         *    // stuff
         * }
       */
        private object toplevelCollectionMonitor = new object();

        /**
         * UI collections, must be modified in a synchronous manner (to allow the UI to bind to them on 
         * a separate thred.
       */
        private ObservableCollection<IServer> servers = new ObservableCollection<IServer>();
        /// <summary>
        /// Removals from this collection drive server-side job deletion through
        /// onJobCollectionChanged.
        /// </summary>
        private ObservableCollection<IJob> jobs = new ObservableCollection<IJob>();
        /// <summary>
        /// Captured at construction, so the instance must be created on the thread whose dispatcher
        /// owns the bound UI; Dispatcher.CurrentDispatcher creates a dispatcher for that thread if
        /// it has none.
        /// </summary>
        private Dispatcher collectionDispatcher = Dispatcher.CurrentDispatcher;


        /// <summary>
        /// Rebuilt on every cycle of stateUpdateLoop from findSplitBrainedMirrors, on the
        /// dispatcher thread.
        /// </summary>
        private ObservableCollection<IMirror> splitBrainedMirrors = new ObservableCollection<IMirror>();


        /// <summary>
        /// Kept in step with realErrors on every cycle of stateUpdateLoop, with entries matched by
        /// text containment.
        /// </summary>
        private ObservableCollection<ConfigError> configErrors = new ObservableCollection<ConfigError>();

        /// <summary>
        /// The StateUpdater is built before any server is reconnected, and the update threads do
        /// not run until Start is called.
        /// </summary>
        internal SDRDataKeeperService(DorneVik.DAO.DataReplication.SDRService service)
        {
            if (service == null)
                throw new InvalidOperationException("The SDRService must not be null when creating an SDRDataKeeperService");

            this.service = service;

            // The StateUpdater gets the same dispatcher and monitor, so its collection edits
            // follow the same thread and locking rules as this class.
            stateUpdater = new StateUpdater(this, new JobExtractor(this.service), collectionDispatcher, toplevelCollectionMonitor);

            // Subscribed before servers are reconnected, so no later job removal goes unobserved.
            jobs.CollectionChanged += new NotifyCollectionChangedEventHandler(onJobCollectionChanged);

            // Load up the prev connected server(s).
            List<string> lastKnownServers = SDRSnapInApi.Properties.Settings.Default.LastKnownServers.Split(';').ToList<string>();
            // Split never yields an empty list. An empty setting gives one empty entry, and
            // "SRV1;;SRV2" gives SRV1, an empty entry and SRV2; the empty entries are skipped
            // below.
            if (lastKnownServers != null && lastKnownServers.Count > 0)
            {
                // Each server is tried on its own; a failure is logged as a warning and the rest
                // are still reconnected. The constructor runs on the dispatcher's own thread, so
                // ConnectToServer does not wait for update passes here.
                foreach (string server in lastKnownServers)
                {
                    try
                    {
                        // skip the empty ones
                        if (server.Trim().Length > 0)
                            ConnectToServer(server);
                    }
                    catch (Exception e)
                    {
                        log.Warn("Reconnecting previously connected server, at startup, failed: " + e, e);
                    }
                }
            }
        }

        /// <summary>
        /// Normalizes the name and queries the service. The server is then added to Servers, and
        /// the list persisted, only if no server with that name is listed yet.
        /// </summary>
        public override void ConnectToServer(string serverName)
        {
            // "." becomes lowercase "localhost"; every other name is upper-cased, so "srv1"
            // becomes "SRV1" and the later name comparison ignores case. A null name throws here.
            string normalizedServerName = serverName == "." ? "localhost" : serverName.ToUpper();

            // Called before any collection is touched, so a server that cannot be reached throws
            // out of this method and leaves Servers unchanged.
            ServiceInfo info = service.getServiceInfo(normalizedServerName);

            // The Server gets the normalized name, the DNS name reported by the service and a
            // back-reference to this instance.
            IServer server = new Server(normalizedServerName, info.ServerDNSName, this);


            // The UI collection must be modified by the thread that owns it (the dispatcher thread).
            log.Debug("Updating the servers collection (UI is bound to it) in the dispatcher thread...");
            // Priority Send runs the delegate ahead of other queued dispatcher work, and Invoke
            // blocks this thread until it has run.
            collectionDispatcher.Invoke(DispatcherPriority.Send, (MethodInvoker)delegate
            {
                lock (toplevelCollectionMonitor)
                {
                    // Duplicate check by Name; connecting an already-listed server changes nothing
                    // apart from the wait below.
                    if (Servers.Where((s) => { return s.Name == server.Name; }).Count() < 1)
                    {
                        Servers.Add(server);
                        SaveServers();
                    }
                }
            });

            // Skipped on the dispatcher thread: stateUpdateLoop calls Invoke on this dispatcher,
            // so blocking that thread here could stall the loop the wait depends on.
            if (Dispatcher.CurrentDispatcher != collectionDispatcher)
            {
                log.Debug("Waiting for an update loop to pass before returning from the connect-to-server operation...");
                // Monitor.Wait releases the lock and returns only after another thread pulses this
                // monitor, which the StateUpdater also holds. Waiting twice means at least one
                // full pass begins after the server was added, even if the first pulse ends a pass
                // that was already under way.
                lock (toplevelCollectionMonitor)
                {
                    // wait for the condition to pass
                    Monitor.Wait(toplevelCollectionMonitor);
                    // and again, having just been awakened after the 1st one.
                    Monitor.Wait(toplevelCollectionMonitor);
                }
                log.Debug("Update pass should be done now.");
            }
        }

        /// <summary>
        /// Runs under the monitor, so no update pass walks the collections while servers are being
        /// removed.
        /// </summary>
        public override void DisconnectFromServer(List<IServer> servers)
        {
            // Don't disconnect while changing things inthe collections being bound to the tree UI.
            lock (toplevelCollectionMonitor)
            {
                foreach (IServer server in servers)
                {
                    log.InfoFormat("Disconnecting server '{0}'", server.Name);
                    // Removable is cleared on each mirror of the server's volumes before the
                    // server leaves the collection; for jobs, the same kind of flag decides in
                    // onJobCollectionChanged whether a removal reaches the server.
                    foreach (IVolume volume in server.Volumes)
                    {
                        foreach (IMirror mirror in volume.Mirrors)
                        {
                            ((Mirror)mirror).Removable = false;
                        }
                    }
                    // Removing a server that is not in Servers does nothing.
                    Servers.Remove(server);
                }
                // Saved once after all removals, so the setting lists only the servers still
                // connected.
                SaveServers();
                // update loop will remove non-server-locl mirrors on its own at this point.
            }
        }

        /// <summary>
        /// Creates a local, uncommitted job; nothing is sent to a server until CreateMirror or
        /// MoveMirror commits it.
        /// </summary>
        public override IJob CreateJob(string name, string description)
        {
            // Case-insensitive check against local jobs only, so "Job1" clashes with "JOB1"; the
            // check against a server's jobs happens in CreateMirror.
            if (jobs.Where((j) => { return j.Name.ToUpper() == name.ToUpper(); }).Count() > 0)
                throw new InvalidOperationException("The job name '" + name + "' already exists and cannot be duplicated.");

            // "-new-" marks a job that has no server id yet; the real JobId is set once addJob
            // succeeds.
            Job job = new Job("-new-", name, description, this);
            job.IsCommitted = false;
            // Adding raises CollectionChanged, but onJobCollectionChanged acts only on removals.
            jobs.Add(job);
            return job;
        }



        /// <summary>
        /// Delegates to CreateMirror with the primary pair and discards the returned Mirror.
        /// </summary>
        public override void AddSharedVolume(IJob job, ConnectionPair primary, List<ConnectionPair> potentialPairs)
        {
            CreateMirror(job, primary, potentialPairs);
        }


        /// <summary>
        /// Removes every relationship tied to volumeToRemove from the job held by the source's
        /// server and writes the job back; the model catches up on a later update pass.
        /// </summary>
        public override void RemoveSharedVolume(IJob job, IVolume activeSource, IVolume volumeToRemove)
        {
            // Requires the current roles: activeSource must be a Source and volumeToRemove a
            // Target. Anything else throws before the server is contacted.
            if (activeSource.MirrorRole != MirrorRole.Source || volumeToRemove.MirrorRole != MirrorRole.Target)
                throw new InvalidOperationException("One or both volumes are in the wrong state for relationship removal");

            // The job is read fresh from the server, so the write-back below starts from its
            // current volumes.
            DorneVik.Model.DataReplication.Job eonJob = SDRService.retrieveJob(activeSource.Server.Address, ((Job)job).JobId);

            NetworkConnection activeConn = new NetworkConnection("0.0.0.0"); // hardcoded since only one NIC was allowed at the time

            IEnumerable<DorneVik.Model.DataReplication.JobVolume> vols = RelationshipUtils.GetAllRelationshipsToRemove(eonJob.Volumes, volumeToRemove);

            // Copied into a list before eonJob.Volumes is changed below, so the loop does not
            // enumerate a sequence that its own removals alter.
            List<DorneVik.Model.DataReplication.JobVolume> removeThese = vols.ToList<DorneVik.Model.DataReplication.JobVolume>();

            if (log.IsDebugEnabled)
                log.Debug("Removing " + removeThese.Count + " endpoints from the job");

            foreach (DorneVik.Model.DataReplication.JobVolume jvol in removeThese)
            {
                if (log.IsDebugEnabled)
                    log.Debug("Removing this endpoint: " + jvol);
                eonJob.Volumes.Remove(jvol);
            }

            if (log.IsDebugEnabled)
                log.Debug("Updating job with id: " + eonJob.JobId);

            // Writes the reduced job to the source's server; a failure propagates to the caller
            // with nothing local changed.
            SDRService.updateJob(activeSource.Server.Address, eonJob);
            log.Debug("Job updated on the server");

            // Note the update loop will get it eventually.
        }
        

        /// <summary>
        /// Validates the request, creates the network mirror unless the pair is shared disk, then
        /// adds or updates the job on the first volume's server. If the job write fails, it removes
        /// the uncommitted UI job and deletes the new mirror. All of this runs under the monitor,
        /// so the update pass sees a consistent state.
        /// </summary>
        public override IMirror CreateMirror(IJob job, ConnectionPair connectionPair, List<ConnectionPair> potentialPairs)
        {
            // Don't disconnect while changing things inthe collections being bound to the tree UI.
            lock (toplevelCollectionMonitor)
            {

                // The chosen target volume must not already take part in any mirror.
                if ((connectionPair.SecondVolume as Volume).mirrors.Count > 0)
                    throw new InvalidOperationException("The target cannot be a target of more than one mirror.");

                List<ConnectionPair> missingConns;

                // Incomplete pairs, which lack a volume or a connection, are removed from the
                // caller's own list. ToList takes a snapshot, so removing from potentialPairs does
                // not break the enumeration.
                foreach (ConnectionPair p in potentialPairs.Where((p) => { return !isComplete(p); }).ToList())
                    potentialPairs.Remove(p);

                // Any pair returned here is a relationship the job needs but the caller did not
                // supply.
                missingConns = RelationshipUtils.GetPotentialMirrorPairs(job, connectionPair, potentialPairs);
                
                if (log.IsDebugEnabled)
                    foreach(ConnectionPair mc in missingConns)
                        log.DebugFormat("rel to add to exception: {0}:{1} <=> {2}:{3}",
                            mc.FirstVolume.Server.Name, mc.FirstVolume.Path,
                            mc.SecondVolume.Server.Name, mc.SecondVolume.Path);

                // The exception carries the missing pairs plus the supplied ones (Union drops
                // duplicates), so the caller can present the full set. Nothing has been created on
                // a server at this point.
                if (missingConns.Count > 0)
                {
                    MissingConnectionsException missingConnectionsException = new MissingConnectionsException();
                    missingConnectionsException.ConnectionPairs.AddRange(missingConns.Union(potentialPairs));
                    throw missingConnectionsException;

                }

                // Shared-disk pairs get no network mirror; they are only recorded in the job, and
                // their target volume is locked at the end.
                if (!connectionPair.IsSharedDisk)
                {
                    MirrorType syncType = MirrorType.Sync;
                    if (connectionPair.IsAsynchronous)
                        syncType = MirrorType.Async;
                    try
                    {
                        // The mirror is created through the first volume's server, using both
                        // connection IPs and both volume paths.
                        service.createMirror(connectionPair.FirstVolume.Server.Address,
                                             connectionPair.FirstConnection.IPAddress.ToString(),
                                             connectionPair.SecondConnection.IPAddress.ToString(),
                                             connectionPair.FirstVolume.Path,
                                             connectionPair.SecondVolume.Path, syncType,
                                             MirrorCreateOptions.Default);
                    }
                    catch (Exception e)
                    {
                        log.Error("Mirror creation failed: " + e, e);
                        // An uncommitted job exists only in the UI, so it is removed; a committed
                        // job stays because it already exists on a server.
                        if (!((Job)job).IsCommitted)
                        {
                            try
                            {
                                // otherwise job doesn't get removed (it was just added in the UI)
                                jobs.Remove(job);
                            }
                            catch (Exception e2)
                            {
                                log.Error("job remove from UI after operation failed on server, failed: " + e2, e2);
                            }
                        }
                        throw e;
                    }
                }

                // A new job gets an empty local model with id 0 and "-new-"; a committed job is
                // read from the first volume's server, and the new relationships are appended to
                // it.
                DorneVik.Model.DataReplication.Job sdrJob = null;
                if (!((Job)job).IsCommitted)
                {
                    List<DorneVik.Model.DataReplication.JobVolume> jobvolumes = new List<DorneVik.Model.DataReplication.JobVolume>();
                    sdrJob = new DorneVik.Model.DataReplication.Job(0, "-new-", job.Name, job.Description, jobvolumes);
                    log.Debug("Preparing to create a new job for this new mirror");
                }
                else
                {
                    sdrJob = SDRService.retrieveJob(connectionPair.FirstVolume.Server.Address, ((Job)job).JobId);
                    log.Debug("Preparing to update the existing job for this new mirror");
                }

                // Every supplied pair plus the primary becomes one JobVolume; Union skips a
                // primary that equals an entry already in the list.
                foreach (ConnectionPair cp in potentialPairs.Union(new ConnectionPair[] { connectionPair}))
                {
                    if (cp.IsSharedDisk)
                    {
                        NetworkConnection nc = new NetworkConnection("0.0.0.0");
                        cp.FirstConnection = nc;
                        cp.SecondConnection = nc;
                    }

                    DorneVik.Model.DataReplication.JobVolume jvol = createJobVolume(cp);
                    sdrJob.Volumes.Add(jvol);

                }

                log.Debug("updating/creating the job with the new mirror endpoint info: " + sdrJob);

                // this call handles, adding the job components or updating if already known
                try
                {
                    // Better make sure we're not duplicating the name if we're in the adding of a job
                    if (!((Job)job).IsCommitted
                        && SDRService.retrieveJobs(connectionPair.FirstVolume.Server.Address).Where(j => j.Name.ToUpper() == job.Name.ToUpper()).Count() > 0)
                        throw new InvalidOperationException("The job name '" + job.Name + "' already exists on server '" +
                            connectionPair.FirstVolume.Server.Address + "' and cannot be duplicated.");

                    // addJob fills in sdrJob.JobId, and copying it to the UI job lets later
                    // updates, retrievals and moves address the job on the server.
                    if (!((Job)job).IsCommitted)
                    {
                        SDRService.addJob(connectionPair.FirstVolume.Server.Address, sdrJob);
                        // store the id for later use
                        ((Job)job).JobId = sdrJob.JobId;
                    }
                    else
                    {
                        try
                        {
                            // If the service rejects the update with ArgumentException, the full
                            // job is logged and the exception is rethrown to the outer handler.
                            SDRService.updateJob(connectionPair.FirstVolume.Server.Address, sdrJob);
                        } catch (ArgumentException ae) // this is here because SDR goes bonkers with RuntimeExceptions if there's a relationship mismatch
                        {
                            log.Error("This job could not be updated because of a problem with its relationships.  " +
                                "This is most likely due a duplicate relationship (same servers and volumes) that " +
                                "contains different IP addresses and/or a different mirror type.  This can't be resolved automatically.  " +
                                "Job details:\n" + sdrJob.ToLogFriendlyString());
                            throw ae;
                        }
                    }
                }
                catch (Exception)
                {
                    // Handles any failure from the name check, addJob or updateJob. The
                    // uncommitted UI job is dropped, a network mirror made above is deleted so no
                    // mirror is left outside a job, and the original exception is rethrown.
                    if (!((Job)job).IsCommitted)
                    {
                        try
                        {
                            // otherwise job doesn't get removed (it was just added in the UI)
                            jobs.Remove(job);
                        }
                        catch (Exception e2)
                        {
                            log.Error("job remove from UI after operation failed on server, failed: " + e2, e2);
                        }
                    }

                    if (!connectionPair.IsSharedDisk)
                    {
                        log.Error("job update failed - deleting the mirror that was just created.");
                        try
                        {
                            // Deletion is addressed by the source server, the source path and the
                            // target's IP.
                            service.deleteMirror(connectionPair.FirstVolume.Server.Address,
                                                 connectionPair.FirstVolume.Path,
                                                 connectionPair.SecondConnection.IPAddress.ToString());
                        }
                        catch (Exception e2)
                        {
                            log.Error("Unable to delete mirror after job update failed: " + e2, e2);
                        }
                    }
                    throw;
                }

                ((Job)job).IsCommitted = true;
                
                // Reached only after the job write succeeded. For a shared disk, the target volume
                // is locked on its own server; a lock failure is only logged, and the mirror is
                // still returned.
                if (connectionPair.IsSharedDisk)
                {
                    try
                    {
                        service.lockVolume(connectionPair.SecondVolume.Server.Address, connectionPair.SecondVolume.Path);
                    }
                    catch (Exception e)
                    {
                        log.Error("Shared relationship target lock request of vol '" + connectionPair.SecondVolume.Path +
                            "' on server '" + connectionPair.SecondVolume.Server.Address + "' failed: " + e, e);
                    }
                }
            }// end lock


            // Built after the lock is released, with IsAsynchronous copied from the pair.
            return new Mirror(this, job, connectionPair.FirstVolume, connectionPair.FirstConnection,
                                     connectionPair.SecondVolume, connectionPair.SecondConnection)
                                     {
                                         IsAsynchronous = connectionPair.IsAsynchronous
                                     };
        }


        public override void Start()
        {
            // Locking on this instance keeps two concurrent calls from both starting the loops; a
            // second call while running throws.
            lock (this)
            {
                if (!isStarted)
                {
                    isStarted = true;
                    // Both threads are background threads, so they do not keep the process alive
                    // at exit.
                    Thread updaterThread = new Thread(stateUpdateLoop)
                    {
                        Name = "StateUpdater",
                        IsBackground = true
                    };
                    updaterThread.Start();


                    Thread serverUpdaterThread = new Thread(serverLifeUpdateLoop)
                    {
                        Name = "ServerLifeUpdater",
                        IsBackground = true
                    };
                    serverUpdaterThread.Start();
                }
                else
                {
                    throw new InvalidOperationException("The update thread has already been started");
                }
            }
        }

        /// <summary>
        /// Each cycle refreshes the object graphs, waits PRE_SPLITBRAIN_DELAY_MS and finds
        /// split-brained mirrors under the monitor. It then reconciles SplitBrainedMirrors and
        /// ConfigErrors on the dispatcher thread and sleeps UPDATE_LOOP_DELAY_MS. Failures in
        /// either pass are logged and the loop carries on.
        /// </summary>
        private void stateUpdateLoop()
        {


            while (isStarted)
            {
                try
                {
                    stateUpdater.updateObjectGraphs();
                }
                catch (ServiceNoLongerAvailableException e)
                {
                    // Failures from servers that have gone away or cannot be found get their own
                    // log messages; no exception ends the loop.
                    log.Error("A server appears to have gone away.  Update not completed: " + e, e);
                }
                catch (ServiceNotFoundException e)
                {
                    log.Error("A server can't be found.  Update not completed: " + e, e);
                }
                catch (Exception e)
                {
                    log.Error("Unexpected error in state update loop (state update pass): " + e, e);
                }


                // SPLIT BRAIN CHECK
                Thread.Sleep(PRE_SPLITBRAIN_DELAY_MS);


                // Starts empty, so a failed detection pass empties SplitBrainedMirrors in the
                // reconcile step below instead of keeping old entries.
                List<IMirror> sbMirrors = new List<IMirror>();

                try
                {
                    log.Debug("Checking for split-brain situations");

                    // Held during the scan, so no structural change alters Jobs or their Mirrors
                    // halfway through.
                    lock (toplevelCollectionMonitor)
                    {
                        sbMirrors = findSplitBrainedMirrors();

                    }
                }
                catch (ServiceNoLongerAvailableException e)
                {
                    log.Error("A connected server appears to have gone away.  This message should stop when all servers are online.  Split-brain detection not completed: " + e, e);
                }
                catch (ServiceNotFoundException e)
                {
                    log.Error("A connected server can't be found.  This message should stop when all servers are online.  Split-brain detection not completed: " + e, e);

                }
                catch (Exception e)
                {
                    log.Error("Unexpected error in state update loop (splitbrain detection pass): " + e, e);
                }


                if (log.IsDebugEnabled)
                    log.Debug("Found this many split-brained mirrors: " + sbMirrors.Count);

                log.Debug("Updating the split brain mirrors collection (UI is bound to it) in the dispatcher thread...");
                collectionDispatcher.Invoke(DispatcherPriority.Send, (MethodInvoker)delegate
                {
                    // Add any that are still here that need adding to our collection.
                    foreach (IMirror mirror in sbMirrors)
                    {
                        // Reconciled in place rather than replaced, so bound views see only
                        // individual adds and removes; Contains uses the mirrors' equality.
                        if (!splitBrainedMirrors.Contains(mirror))
                        {
                            splitBrainedMirrors.Add(mirror);
                        }
                    }
                    // Remove ones here that are doen and ready to remove
                    foreach (IMirror mir in splitBrainedMirrors.Where(sbmir => !sbMirrors.Contains(sbmir)).ToList())
                    {
                        splitBrainedMirrors.Remove(mir);
                    }

                    List<string> errors = new List<string>();
                    // realErrors is flattened into "key: message" strings; key SRV1 with messages
                    // a and b gives "SRV1: a" and "SRV1: b".
                    foreach (KeyValuePair<string, List<string>> errorEntry in realErrors)
                    {
                        foreach(string err in errorEntry.Value)
                        {
                            string fullErr = errorEntry.Key + ": " + err;
                            errors.Add(fullErr);
                        }
                    }

                    foreach (string error in errors)
                    {
                        // An error is added only if no existing ConfigError text is contained in
                        // it, so the same error is not added again on every cycle.
                        if (!configErrors.Where(cfgErr => error.Contains(cfgErr.Text)).Any())
                        {
                            configErrors.Add(new ConfigError(error));
                        }
                    }

                    List<string> errsToRemove = new List<string>();
                    // An existing ConfigError survives only while some current error string
                    // contains its text; once "SRV1: a" is no longer reported, a ConfigError with
                    // that text is marked for removal.
                    foreach (ConfigError configErr in configErrors)
                    {
                        bool anyMatchCurrent = false;
                        foreach (string error in errors)
                        {
                            if (error.Contains(configErr.Text))
                                anyMatchCurrent = true;
                        }
                        if (!anyMatchCurrent)
                            errsToRemove.Add(configErr.Text);
                    }

                    // Removal also matches by containment, so any ConfigError whose text contains
                    // a marked text is removed; ToList snapshots the matches before the collection
                    // changes.
                    foreach (ConfigError errToRem in configErrors.Where(
                         configError => errsToRemove.Any(error => configError.Text.Contains(error))).ToList())
                    {
                        configErrors.Remove(errToRem);
                    }

                });

                Thread.Sleep(UPDATE_LOOP_DELAY_MS);

            }
        }

        /// <summary>
        /// Refreshes server liveness every UPDATE_LOOP_DELAY_MS on its own thread, independent of
        /// stateUpdateLoop; errors are logged and the loop continues until isStarted is cleared.
        /// </summary>
        private void serverLifeUpdateLoop()
        {


            while (isStarted)
            {

                try
                {
                    stateUpdater.updateAliveLookingServers();



                }
                catch (ServiceNoLongerAvailableException e)
                {
                    log.Error("A server appears to have gone away.  Update not completed: " + e, e);
                }
                catch (ServiceNotFoundException e)
                {
                    log.Error("A server can't be found.  Update not completed: " + e, e);
                }
                catch (Exception e)
                {
                    log.Error("Unexpected error in server life update loop: " + e, e);
                }


                Thread.Sleep(UPDATE_LOOP_DELAY_MS);

            }
        }

        /// <summary>
        /// Scans every connection of every server. When several match, the last one scanned wins,
        /// and null means no connected server has that address.
        /// </summary>
        private Server findServerIfConnected(string ipaddress)
        {
            Server result = null;

            foreach (Server server in servers)
                foreach (NetworkConnection nic in server.NetworkConnections)
                    if (nic.IPAddress.ToString().Equals(ipaddress))
                        result = server;

            return result;
        }


        /// <summary>
        /// A mirror counts as split-brained when both ends report the Source role, unless both ends
        /// are WSFC volumes; both ends as Source with only the target on WSFC is included. The loop
        /// in this class holds the monitor while it runs.
        /// </summary>
        public List<IMirror> findSplitBrainedMirrors()
        {
            List<IMirror> result = new List<IMirror>();

            foreach (IJob job in Jobs)
            {
                var sbs = from mir in job.Mirrors
                          where (mir.Source.MirrorRole == MirrorRole.Source &&
                                  mir.Target.MirrorRole == MirrorRole.Source)
                                  && (!mir.Source.IsWSFCVolume || !mir.Target.IsWSFCVolume)
                          select mir;

                result.AddRange(sbs);
            }

            return result;
        }

        public override void Stop()
        {

            // Only clears the flag; each thread finishes its current iteration, including its
            // sleeps, before it exits.
            isStarted = false;

        }

        public override void SwitchoverVolume(string targetServer, string targetVolume, bool fastAndUnsafe)
        {
            // Passed straight to the service; the model changes through later update passes.
            SDRService.switchoverVolume(targetServer, targetVolume, fastAndUnsafe);

            // don't need to do anything - SR and the update loop here should conspire to make it so without any interference
        }


        /// <summary>
        /// Waits for update passes only when called off the dispatcher thread, for the same reason
        /// ConnectToServer skips the wait there.
        /// </summary>
        public override void MoveMirror(IMirror mirror, IJob newJob)
        {
            // Since we're doing this in response to a user event instead of the UI event, we need to wait
            // for the update loop to pass before we return from this operation.
            bool shouldWait = false;
            if (Dispatcher.CurrentDispatcher != collectionDispatcher)
            {
                shouldWait = true;
            }
            
            MoveMirror(mirror, newJob, shouldWait);
        }

        /// <summary>
        /// Moves every relationship of the mirror from its current job, if any, to newJob. It first
        /// writes the old job without them, then adds or updates newJob with them. If newJob is
        /// uncommitted and adding it fails, the relationships are written back to the old job and
        /// newJob is dropped from the UI.
        /// </summary>
        internal void MoveMirror(IMirror mirror, IJob newJob, bool shouldWaitForUpdatePass)
        {
            List<DorneVik.Model.DataReplication.JobVolume> jvolToMove = new List<DorneVik.Model.DataReplication.JobVolume>();
            DorneVik.Model.DataReplication.Job originalEonJob = null;

            // A mirror with no job skips the removal phase and leaves jvolToMove empty, so newJob
            // gains no relationships.
            if (mirror.Job != null)
            {
                // remove it from the old job first
                originalEonJob = service.retrieveJob(mirror.Source.Server.Address, ((Job)mirror.Job).JobId);
                // All relationships tied to the mirror move together, collected the same way
                // RemoveSharedVolume collects them.
                jvolToMove = RelationshipUtils.GetAllRelationshipsToRemove(originalEonJob.Volumes, mirror).ToList<DorneVik.Model.DataReplication.JobVolume>();

                if (log.IsDebugEnabled)
                    log.Debug("MM: Moving " + jvolToMove.Count + " endpoints from the job");

                foreach (DorneVik.Model.DataReplication.JobVolume jvol in jvolToMove)
                {
                    if (log.IsDebugEnabled)
                        log.Debug("MM: Moving this endpoint: " + jvol);
                    originalEonJob.Volumes.Remove(jvol);
                }

                if (log.IsDebugEnabled)
                    log.Debug("MM: Updating job with id (remove rels phase): " + originalEonJob.JobId);
                // The relationships are taken out of the old job before they are added to the new
                // one. If the add below fails, they are put back into the old job.
                service.updateJob(mirror.Source.Server.Address, originalEonJob);
                log.Debug("MM: Job updated on the server");
            }

            // and add it to the new job

            DorneVik.Model.DataReplication.Job eonJob = null;
            // Same choice as in CreateMirror: a fresh local model for an uncommitted job, or the
            // server's current copy for a committed one.
            if (!((Job)newJob).IsCommitted)
            {
                List<DorneVik.Model.DataReplication.JobVolume> jobvolumes = new List<DorneVik.Model.DataReplication.JobVolume>();
                eonJob = new DorneVik.Model.DataReplication.Job(0, "-new-", newJob.Name, newJob.Description, jobvolumes);
                log.Debug("MM - Preparing to create a new job for this new mirror");
            }
            else
            {
                eonJob = SDRService.retrieveJob(mirror.Source.Server.Address, ((Job)newJob).JobId);
                log.Debug("MM - Preparing to update the existing job for this new mirror");
            }

            // The moved JobVolume objects are added as they are, keeping their endpoints and sync
            // types.
            eonJob.Volumes.AddRange(jvolToMove);

            log.Debug("MM - updating/creating the job with the new mirror endpoint info: " + eonJob);

            // this call handles, adding the job components or updating if already known
            if (!((Job)newJob).IsCommitted)
            {
                try
                {
                    SDRService.addJob(mirror.Source.Server.Address, eonJob);
                    // store the id for later use
                    ((Job)newJob).JobId = eonJob.JobId;
                }
                catch (Exception e)
                {
                    log.Error("MM - Attempt to store the, as yet uncommitted, job failed: " + e, e);

                    // The old job is written back with its relationships. A job left with none
                    // was deleted on the server, so it is added again.
                    if (originalEonJob != null)
                    {
                        try
                        {
                            originalEonJob.Volumes.AddRange(jvolToMove);
                            // Worked case: the old job had 3 relationships and 2 were moved, so
                            // after the AddRange 3 > 2 holds and the job is updated. Had both of 2
                            // been moved, 2 > 2 fails and the job is added again.
                            if (originalEonJob.Volumes.Count > jvolToMove.Count)
                                service.updateJob(mirror.Source.Server.Address, originalEonJob);
                            else
                                service.addJob(mirror.Source.Server.Address, originalEonJob);
                            ((Job)mirror.Job).JobId = originalEonJob.JobId;
                        }
                        catch (Exception e2)
                        {
                            log.Error("MM - putting the endpoints back into the old job failed: " + e2, e2);
                        }
                    }

                    // remove it from the UI since it wasn't committed (because the AddJob op failed above)
                    try
                    {
                        // Run on the dispatcher because jobs and the mirror are bound to the UI;
                        // removing newJob also raises onJobCollectionChanged.
                        collectionDispatcher.Invoke(DispatcherPriority.Send, (MethodInvoker)delegate
                        {
                            jobs.Remove(newJob);
                            ((Mirror)mirror).Job = null;
                        });
                    }
                    catch (Exception e3)
                    {
                        log.Error("MM - job remove from UI after operation failed on server, failed: " + e3, e3);
                    }

                    throw;
                }
            }
            else // it is committed, so just redo it (Updates are the only supported op for eon Mirror jobs)
            {
                // For a committed job, the merged job is written back with updateJob.
                SDRService.updateJob(mirror.Source.Server.Address, eonJob);
            }
            ((Job)newJob).IsCommitted = true;

            // Same double wait as in ConnectToServer, so the caller returns only after the move
            // has reached the model.
            if (shouldWaitForUpdatePass)
            {
                log.Debug("Waiting for an update loop to pass before returning from the move (reassign) mirror operation...");
                lock (toplevelCollectionMonitor)
                {
                    // wait for the condition to pass
                    Monitor.Wait(toplevelCollectionMonitor);
                    // and again, having just been awakened after the 1st one.
                    Monitor.Wait(toplevelCollectionMonitor);
                }
                log.Debug("Update pass should be done now.");
            }
        }

        public override void ResolveSplitBrain(IVolume toBeSource, IVolume toBeTarget, NetworkConnection targetNetworkConnection)
        {
            // WindowsIdentity.GetCurrent can throw when the identity cannot be read; the second
            // message logs the same action without the account.
            try
            {
                log.WarnFormat("Resolving split brain.  {0}:{1} is to become the source with {2}:{3} as its target.  User account {4} performed this action.",
                    toBeSource.Server.Name, toBeSource.Path, toBeTarget.Server.Name, toBeTarget.Path,
                    WindowsIdentity.GetCurrent().Name);
            }
            catch (Exception)
            { // identity not accessible
                log.WarnFormat("Resolving split brain.  {0}:{1} is to become the source with {2}:{3} as its target.  User account information not available due to lack of permission.",
                    toBeSource.Server.Name, toBeSource.Path, toBeTarget.Server.Name, toBeTarget.Path);
            }

            // prepSrcForSwitchover is called on the volume that is to become the target before
            // resumeMirror is called on the one that is to become the source.
            SDRService.prepSrcForSwitchover(toBeTarget.Server.Address, toBeTarget.Path);
            SDRService.resumeMirror(toBeSource.Server.Address, toBeSource.Path, null);
        }


        /// <summary>
        /// True only when both volumes and both connections are set; CreateMirror drops pairs for
        /// which this is false.
        /// </summary>
        private bool isComplete(ConnectionPair pair)
        {
            return pair.FirstVolume != null &&
                    pair.SecondVolume != null &&
                        pair.FirstConnection != null &&
                        pair.SecondConnection != null;
        }
        
        public override List<ConnectionPair> GetAllRequiredRelationships(ConnectionPair primary, List<ConnectionPair> sharedSources, List<ConnectionPair> sharedTargets)
        {
            return RelationshipUtils.GetAllRequiredRelationships(primary, sharedSources, sharedTargets);
        }

        public override void dumpInternalState()
        {
            service.dumpInternalState();
        }

        public override bool IsStarted
        {
            get { return isStarted; }
        }

        public override ObservableCollection<IJob> Jobs
        {
            get { return jobs; }
        }

        public override ObservableCollection<IServer> Servers
        {
            get { return servers; }
        }

        public DorneVik.DAO.DataReplication.SDRService SDRService
        {
            get { return service; }
        }
        public override ObservableCollection<IMirror> SplitBrainedMirrors
        {
            get { return splitBrainedMirrors; }
        }

        public override ObservableCollection<ConfigError> ConfigErrors
        {
            get { return configErrors; }
        }

        /// <summary>
        /// Builds a text dump of the object's public fields and properties through reflection. An
        /// exception, such as one from a property getter, an indexed property or a null o, is
        /// logged and the text gathered so far is returned; a null o gives an empty string.
        /// </summary>
        public static string GetObjectInfo(object o)
        {
            StringBuilder info = new StringBuilder("");
            try
            {
                Type t = o.GetType();
                info.Append("Type: " + t.Name);

                info.Append("\r\n\r\nFields:");
                FieldInfo[] fi = t.GetFields();
                if (fi.Length > 0)
                    foreach (var f in fi)
                        info.Append("\r\n " + f.ToString() + " = " + f.GetValue(o));
                else
                    info.Append("\r\n None");

                info.Append("\r\n\r\nProperties:");
                PropertyInfo[] pi = t.GetProperties();
                if (pi.Length > 0)
                    foreach (var p in pi)
                        info.Append("\r\n " + p.ToString() + " = " + p.GetValue(o, null));

                else
                    info.Append("\r\n None");

            }
            catch (Exception e)
            {
                log.Error("Error generating a string for an object (property getter probably calls something bad): " + e, e);
            }
            return info.ToString();
        }



        // if a job gets removed, we also need to remove its mirrors
        private void onJobCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // While InitCtrlVisible is true, removals are ignored entirely.
            if (InitCtrlVisible)
                return;

            Job job;
            List<IMirror> mirrorsToRemove;
            // if this job has been removed and it's Removable, remove it from the list of potential jobs
            if (e.Action == NotifyCollectionChangedAction.Remove)
            {
                // Only the first removed item is handled; Remove events from ObservableCollection
                // carry a single item.
                job = (Job)e.OldItems[0];
                // Acts only on a Removable job that has mirrors or already exists on a server. An
                // uncommitted job without mirrors exists only in the UI and is dropped without
                // server calls.
                if (job.Removable && (job.Mirrors.Count > 0 || job.IsCommitted))
                {
                    if (log.IsDebugEnabled)
                        log.Debug("Removing a job from " + (job.Mirrors.Count > 0 ? job.Mirrors[0].Source.Server.Address : "its servers") + " with id: " + job.JobId);

                    if (job.Mirrors.Count < 1)
                    {
                        log.Debug("Looks like we've only got non-active relationships (or none) in the job so we'll " +
                            "delete the job by removing all the endpoints now.");

                        // A job with no active mirrors is deleted by writing it back with no
                        // volumes. It is read from the first potential mirror's server, or with
                        // none, from a live server that holds it; the server to write to is taken
                        // from the first endpoint's left side.
                        string holder = job.PotentialMirrors.Count > 0 ? job.PotentialMirrors[0].FirstVolume.Server.Name
                            : servers.Where(s => s.IsAlive && service.retrieveJobs(s.Address).Any(j => j.JobId == job.JobId)).Select(s => s.Address).FirstOrDefault();
                        // Nothing is sent when no holder is found, the job is gone, or it already
                        // has no volumes.
                        DorneVik.Model.DataReplication.Job eonJob = holder == null ? null : service.retrieveJob(holder,
                                                                                   job.JobId);
                        if (eonJob != null && eonJob.Volumes.Count > 0)
                        {
                            // The endpoint is read before Clear, because it comes from the volume
                            // list that is about to be emptied.
                            DorneVik.Model.DataReplication.EndpointPair ep = eonJob.Volumes[0].Endpoints[0];
                            eonJob.Volumes.Clear();
                            service.updateJob(ep.LeftServerName, eonJob);

                            log.Debug("Job updated on the server");
                        }

                    }
                    else
                    {
                        // Copied first because the loop below removes from job.Mirrors.
                        mirrorsToRemove = job.Mirrors.ToList<IMirror>();

                        log.Debug("Removing the mirror from the Job (UI is bound to it) in the dispatcher thread...");
                        // Invoke with Send runs the delegate at once when already on the
                        // dispatcher thread, and otherwise blocks until it has run there.
                        collectionDispatcher.Invoke(DispatcherPriority.Send, (MethodInvoker)delegate
                        {
                            // don't remove the jobs until all the mirrors are removed - it can take a while
                            //    and, because the Job binds to the jobs collection the job has to stay,
                            //    however, the potentialMirrors list needs to be empty already.
                            lock (toplevelCollectionMonitor)
                            {
                                foreach (IMirror m in mirrorsToRemove)
                                {
                                    if (log.IsDebugEnabled)
                                        log.Debug("Removing mirror: " + m);
                                    job.Mirrors.Remove(m);
                                    // Each removal blocks the dispatcher for 250 ms while holding
                                    // the monitor, so 4 mirrors hold both for at least one second.
                                    Thread.Sleep(250);
                                }
                            }
                        });
                        if (log.IsDebugEnabled)
                            log.Debug("The mirrors should be gone so now I'm expecting the job itself (id = " + job.JobId + ") to go away.");
                    }
                }
                else
                {
                    log.Debug("*Skipped* removing a job since its not 'removable' or it doesn't have any mirrors and its not committed.");
                }
            }
        }

        /// <summary>
        /// Stores each server's Address, joined with ';', in the user settings and saves them, in
        /// the format the constructor splits at start; both callers run it while holding the
        /// monitor.
        /// </summary>
        private void SaveServers()
        {
            SDRSnapInApi.Properties.Settings.Default.LastKnownServers = String.Join(";", servers.Select(server => server.Address).ToArray());
            SDRSnapInApi.Properties.Settings.Default.Save();
      }

        /// <summary>
        /// Builds a one-endpoint JobVolume with id 0. The first volume and connection form the left
        /// side and the second the right. The sync type is "D" for shared disk, else "A" for
        /// asynchronous, else "S".
        /// </summary>
        private static DorneVik.Model.DataReplication.JobVolume createJobVolume(ConnectionPair pair)
        {
            DorneVik.Model.DataReplication.EndpointPair endpointPair = new DorneVik.Model.DataReplication.EndpointPair();
            endpointPair.LeftServerName = pair.FirstVolume.Server.Name;
            endpointPair.LeftVolumePath = pair.FirstVolume.Path;
            endpointPair.LeftAddress = pair.FirstConnection.IPAddress.ToString();

            endpointPair.RightServerName = pair.SecondVolume.Server.Name;
            endpointPair.RightVolumePath = pair.SecondVolume.Path;
            endpointPair.RightAddress = pair.SecondConnection.IPAddress.ToString();

            endpointPair.SyncType = pair.IsSharedDisk ? "D" :
                                        pair.IsAsynchronous ? "A" : "S";

            List<DorneVik.Model.DataReplication.EndpointPair> endpointPairs = new List<DorneVik.Model.DataReplication.EndpointPair>();
            endpointPairs.Add(endpointPair);
            return new DorneVik.Model.DataReplication.JobVolume(0, endpointPairs);
        }

        /// <summary>
        /// Determines if the passed jvol describes the endpoints used by the mirror-object.
        /// </summary>
        private static bool endpointsMatch(IMirror mirror, DorneVik.Model.DataReplication.JobVolume jvol)
        {
            // Only the first endpoint pair is compared, by address and volume path in either
            // orientation; server names and sync type play no part.
            DorneVik.Model.DataReplication.EndpointPair pair = jvol.Endpoints[0];
            return
            (
                pair.LeftAddress == mirror.SourceNetworkConnection.IPAddress.ToString() &&
                pair.LeftVolumePath == mirror.Source.Path &&
                pair.RightAddress == mirror.TargetNetworkConnection.IPAddress.ToString() &&
                pair.RightVolumePath == mirror.Target.Path)
                ||
            (
                // Mix - For mirror objects that are not local (opposite case of above)
                pair.LeftAddress == mirror.TargetNetworkConnection.IPAddress.ToString() &&
                pair.LeftVolumePath == mirror.Target.Path &&
                pair.RightAddress == mirror.SourceNetworkConnection.IPAddress.ToString() &&
                pair.RightVolumePath == mirror.Source.Path)
                ;
        }

        /// <summary>
        /// Both auto-register calls pass the source and target server names and the source path to
        /// the service and return its answer unchanged.
        /// </summary>
        public override bool AutoRegisterClusterVolumeCheck(IMirror mirror)
        {
            return SDRService.autoRegisterClusterVolumeCheck(mirror.Source.Server.Name, mirror.Target.Server.Name, mirror.Source.Path);
        }

        public override bool AutoRegisterClusterVolume(IMirror mirror)
        {
            return SDRService.autoRegisterClusterVolume(mirror.Source.Server.Name, mirror.Target.Server.Name, mirror.Source.Path);
        }

    }
}
