/*
 * Keeps an in-memory model of servers, their volumes, jobs and mirrors in observable collections,
 * and answers the DataKeeperService operations by editing that model directly rather than
 * contacting any machine. The constructor seeds it through addMultiSiteSharedData, so a new
 * instance starts with fourteen servers, no jobs and no mirrors. CreateMirror links each new
 * Mirror into the mirrors lists of its two Volume objects. Volume.MirrorRole is read from those
 * lists, so the role check in a later CreateMirror call depends on what earlier calls created.
 * Several operations throw InvalidOperationException, do nothing or return fixed values, and the
 * collections exposed by the properties are the same instances the methods edit.
 */
namespace DorneVik.DataKeeper.Simulated
{
    using DorneVik.DataKeeper;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Linq;

    /// <summary>
    /// The volumes handed to CreateMirror, and the Target and Source of mirrors seen by
    /// OnMirrorsCollectionChanged, must be the Volume type of this namespace, because the code
    /// casts them to Volume and any other IVolume would raise InvalidCastException.
    /// </summary>
    internal class SimulatedDataKeeperService : DataKeeperService
    {
        /// <summary>
        /// Only Start and Stop change this flag, and only IsStarted reads it.
        /// </summary>
        private bool isStarted;
        /// <summary>
        /// Servers returns this exact instance, so changes made through that property,
        /// ConnectToServer, DisconnectFromServer and the seeding methods all act on one list, in
        /// insertion order.
        /// </summary>
        private ObservableCollection<IServer> servers = new ObservableCollection<IServer>();
        /// <summary>
        /// Jobs returns this exact instance; CreateJob and addOriginalServerData append to it.
        /// </summary>
        private ObservableCollection<IJob> jobs = new ObservableCollection<IJob>();
        /// <summary>
        /// No method in this class adds to or removes from this collection, and ResolveSplitBrain
        /// leaves it alone, so it holds only what callers put in through SplitBrainedMirrors.
        /// </summary>
        private ObservableCollection<IMirror> splitBrainedMirrors = new ObservableCollection<IMirror>();
        /// <summary>
        /// Likewise nothing here fills it; its contents come only from callers using ConfigErrors.
        /// </summary>
        private ObservableCollection<ConfigError> configErrors = new ObservableCollection<ConfigError>();

        /// <summary>
        /// Only the multi-site layout is built here; the three servers and five mirrors of
        /// addOriginalServerData appear only if that method is called separately.
        /// </summary>
        internal SimulatedDataKeeperService()
        {
            this.addMultiSiteSharedData();
        }

        /// <summary>
        /// Appends a fresh Server without looking for an existing one of the same name, so
        /// connecting to the same name twice yields two separate entries.
        /// </summary>
        public override void ConnectToServer(string serverName)
        {
            this.servers.Add(new Server(serverName));
        }

        /// <summary>
        /// The parameter has the same name as the field: the loop reads the caller's list, while
        /// this.servers is the list being edited. Remove looks each server up by equality, so a
        /// server that is not present is skipped without error.
        /// </summary>
        public override void DisconnectFromServer(List<IServer> servers)
        {
            foreach (IServer server in servers)
            {
                this.servers.Remove(server);
            }
        }

        /// <summary>
        /// The same Job instance is stored and returned, so later edits to the returned job show
        /// through Jobs.
        /// </summary>
        public override IJob CreateJob(string name, string description)
        {
            Job job = new Job(name, description);
            this.jobs.Add(job);
            return job;
        }


        /// <summary>
        /// Passes the arguments straight through to RelationshipUtils and does not consult any of
        /// the servers, jobs or mirrors held here.
        /// </summary>
        public override List<ConnectionPair> GetAllRequiredRelationships(ConnectionPair primary, List<ConnectionPair> sharedSources, List<ConnectionPair> sharedTargets)
        {
            return RelationshipUtils.GetAllRequiredRelationships(primary, sharedSources, sharedTargets);
        }

        /// <summary>
        /// The job goes to the Mirror constructor unchecked and may be null, as in the last mirror
        /// of addOriginalServerData. Only the second volume's role is tested, so the first volume
        /// may already be the source of other mirrors.
        /// </summary>
        public override IMirror CreateMirror(IJob job, ConnectionPair connectionPair, List<ConnectionPair> potentialPairs)
        {
            // A volume that already takes part in a mirror, as target or source, is rejected before
            // any state changes, so a failed call leaves both volumes untouched.
            if (connectionPair.SecondVolume.MirrorRole != MirrorRole.None)
            {
                throw new InvalidOperationException("The target volume may already be used as part of a mirror.");
            }

            Mirror mirror = new Mirror(this, job, connectionPair.FirstVolume, connectionPair.FirstConnection, connectionPair.SecondVolume, connectionPair.SecondConnection);
            // After the async flag is copied from the pair, the source volume keeps its earlier
            // mirrors and gains this one. The target's list is cleared and then holds only this
            // mirror. Because Volume.MirrorRole looks only at the first mirror in a list, the
            // target then reports Target, and a source with no earlier mirrors reports Source.
            mirror.IsAsynchronous = connectionPair.IsAsynchronous;
            ((Volume)connectionPair.FirstVolume).mirrors.Add(mirror);
            ((Volume)connectionPair.SecondVolume).mirrors.Clear();
            ((Volume)connectionPair.SecondVolume).mirrors.Add(mirror);
            return mirror;
        }

        public override bool IsStarted
        {
            get { return this.isStarted; }
        }

        public override ObservableCollection<IJob> Jobs
        {
            get { return this.jobs; }
        }

        /// <summary>
        /// Acts only on Remove notifications; Add, Replace, Move and Reset pass through untouched.
        /// Each removed mirror is taken off its job's list when it has a job, then off both
        /// volumes' lists, and a MirrorRole change is raised on the target every time. e.OldItems
        /// must hold IMirror objects whose Target and Source are Volume instances.
        /// </summary>
        void OnMirrorsCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e) {
            if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Remove) {
                foreach (IMirror mirror in e.OldItems) {
                    if (mirror.Job != null) {
                        mirror.Job.Mirrors.Remove(mirror);
                    }
                    ((Volume)mirror.Target).mirrors.Remove(mirror);
                    ((Volume)mirror.Target).OnRoleChanged();
                    ((Volume)mirror.Source).mirrors.Remove(mirror);
                    // The source is notified only once its list is empty, which is the point where
                    // its MirrorRole turns to None; while other mirrors remain, its role is still
                    // computed from the first remaining one.
                    if (((Volume)mirror.Source).mirrors.Count <= 0) {
                        ((Volume)mirror.Source).OnRoleChanged();
                    }
                }
            }
        }


        public override ObservableCollection<IServer> Servers
        {
            get { return this.servers; }
        }

        /// <summary>
        /// Start and Stop only flip the flag; no server, job or mirror is touched, and the other
        /// operations do not check it.
        /// </summary>
        public override void Start()
        {
            this.isStarted = true;
        }

        public override void Stop()
        {
            this.isStarted = false;
        }

        /// <summary>
        /// Throws for any arguments; AddSharedVolume and RemoveSharedVolume below behave the same
        /// way.
        /// </summary>
        public override void SwitchoverVolume(string targetServer, string targetVolume, bool fastAndUnsafe)
        {
            throw new InvalidOperationException("This operation isn't supported at this level in the simulated environment right now");
        }

        /// <summary>
        /// Adds to the new job's list first and then removes from the list of whatever job
        /// mirror.Job refers to at that moment, so the mirror sits in both lists between the two
        /// calls.
        /// </summary>
        public override void MoveMirror(IMirror mirror, IJob newJob)
        {
            newJob.Mirrors.Add(mirror);
            mirror.Job.Mirrors.Remove(mirror);
        }

        public override ObservableCollection<IMirror> SplitBrainedMirrors
        {
            get { return this.splitBrainedMirrors; }
        }

        /// <summary>
        /// Has an empty body: no volume roles change and SplitBrainedMirrors keeps its contents.
        /// </summary>
        public override void ResolveSplitBrain(IVolume toBeSource, IVolume toBeTarget, NetworkConnection targetNetworkConnection)
        {
        }

        public override ObservableCollection<ConfigError> ConfigErrors
        {
            get { return this.configErrors; }
        }

        /// <summary>
        /// Builds a smaller fixed layout: three servers holding volumes 1 to 3, 4 to 8 and 9 to 12,
        /// two jobs, and five mirrors made through CreateMirror, so the list handling and target
        /// check apply to each. The Volumes indexes below follow AddVolume order.
        /// NetworkConnections[1] is read on servers[1] and servers[2], so each of those servers
        /// needs at least two connections from its constructor, or indexing throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        internal void addOriginalServerData()
        {
            this.servers.Add(new Server("server 1"));
            this.servers.Add(new Server("server 2"));
            this.servers.Add(new Server("server 3"));
            ((Server)this.servers[0]).AddVolume(new Volume("volume 1"));
            ((Server)this.servers[0]).AddVolume(new Volume("volume 2"));
            ((Server)this.servers[0]).AddVolume(new Volume("volume 3"));
            ((Server)this.servers[1]).AddVolume(new Volume("volume 4"));
            ((Server)this.servers[1]).AddVolume(new Volume("volume 5"));
            ((Server)this.servers[1]).AddVolume(new Volume("volume 6"));
            ((Server)this.servers[1]).AddVolume(new Volume("volume 7"));
            ((Server)this.servers[1]).AddVolume(new Volume("volume 8"));
            ((Server)this.servers[2]).AddVolume(new Volume("volume 9"));
            ((Server)this.servers[2]).AddVolume(new Volume("volume 10"));
            ((Server)this.servers[2]).AddVolume(new Volume("volume 11"));
            ((Server)this.servers[2]).AddVolume(new Volume("volume 12"));

            // The jobs are added to the jobs list directly, which leaves them in the same place
            // CreateJob would.
            Job firstJob = new Job("Job 1", "A description for the first job");
            Job secondJob = new Job("Job 2", "A description for the second job");
            this.jobs.Add(firstJob);
            this.jobs.Add(secondJob);

            // Volume 1 on server 1 to volume 5 on server 2, in Job 1.
            this.CreateMirror(firstJob, new ConnectionPair(this.servers[0].Volumes[0], this.servers[0].NetworkConnections[0], this.servers[1].Volumes[1], this.servers[1].NetworkConnections[0], true), new List<ConnectionPair>());


            // Volume 2 on server 1 to volume 9 on server 3, in Job 2; Pause and then Unlock are
            // called on the result before the next mirror is made.
            IMirror aPausedMirror = this.CreateMirror(secondJob, new ConnectionPair(this.servers[0].Volumes[1], this.servers[0].NetworkConnections[0], this.servers[2].Volumes[0], this.servers[2].NetworkConnections[0], true), new List<ConnectionPair>());
            aPausedMirror.Pause();
            aPausedMirror.Unlock();
			// Volume 1 is used again, this time to volume 6 on server 2 over the second
			// connection. CreateMirror accepts it because volume 6 has no role yet, so volume 1
			// ends up as the source of two mirrors. Break is called on the returned mirror.
			this.CreateMirror(firstJob, new ConnectionPair(this.servers[0].Volumes[0], this.servers[0].NetworkConnections[0], this.servers[1].Volumes[2], this.servers[1].NetworkConnections[1], false), new List<ConnectionPair>()).Break();

            // Volume 7 on server 2 to volume 11 on server 3 over server 3's second connection,
            // giving Job 1 its third mirror.
            this.CreateMirror(firstJob, new ConnectionPair(this.servers[1].Volumes[3], this.servers[1].NetworkConnections[0], this.servers[2].Volumes[2], this.servers[2].NetworkConnections[1], false), new List<ConnectionPair>());
            // Volume 10 on server 3 to volume 8 on server 2 with a null job, so this mirror
            // belongs to no job.
            this.CreateMirror(null, new ConnectionPair(this.servers[2].Volumes[1], this.servers[2].NetworkConnections[0], this.servers[1].Volumes[4], this.servers[1].NetworkConnections[0], true), new List<ConnectionPair>());
        }

        /// <summary>
        /// Builds four clusters of two to four servers plus one standalone server, fourteen servers
        /// in all, and no mirrors. Within a cluster every server gets volumes W, X, Y and Z whose
        /// signature is the cluster id, a fixed text and the letter, so the same letter carries the
        /// same signature on every server of that cluster. Any other letter gets the server name
        /// plus the letter, which differs from server to server. Setting Path to the letter also
        /// fixes each volume's size through the Volume.Path setter, so same-letter volumes are
        /// equal in size wherever they appear.
        /// </summary>
        internal void addMultiSiteSharedData()
        {
            // the machines which lead simulated DataKeeper to believe that some shared volumes are mirrors
            Server aServer;
            List<NetworkConnection> networkConnections;
            Volume aVolume;
            string ClusterId;

            // ClusterId is reassigned before each cluster block, and every shared signature reads
            // its current value, so a block moved above its own assignment would take the previous
            // cluster's id.
            ClusterId = "first";

            // ClusterId == first

            aServer = new Server("first1.simulated.org");

            // first1 gets three connections, first2 three, first3 four and first4 two; each server
            // receives its own new list.
            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.1.0.1", "8"));
            networkConnections.Add(new NetworkConnection("192.168.1.1", "24"));
            networkConnections.Add(new NetworkConnection("12.11.0.1", "24"));
            aServer.NetworkConnections = networkConnections;

            // Path is set before Signature. For W the Path setter yields 23 × 10,737,418,240 =
            // 246,960,619,520 bytes with half of that free. X, Y and Z come out at 24, 25 and 26
            // times 10 GiB.
            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            // Gives first-shared-disk-signature-W here, and the same string on first2, first3 and
            // first4.
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            // E is letter 5, so this volume is 53,687,091,200 bytes. Its signature becomes
            // first1.simulated.orgE, which no other server repeats.
            aVolume = new Volume("E");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("F");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            // Each server is appended only after all of its volumes have been added, so the
            // servers list fills in the order the blocks appear.
            this.servers.Add(aServer);

            // first2 repeats first1's volumes; only its name, and therefore its E and F
            // signatures, differ.
            aServer = new Server("first2.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.1.0.2", "8"));
            networkConnections.Add(new NetworkConnection("110.1.0.102", "8"));
            networkConnections.Add(new NetworkConnection("192.168.1.2", "24"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("E");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("F");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);

            // first3 has the same six volumes as first1 and first2.
            aServer = new Server("first3.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.1.0.3", "8"));
            networkConnections.Add(new NetworkConnection("192.168.1.3", "24"));
            networkConnections.Add(new NetworkConnection("192.168.1.103", "24"));
            networkConnections.Add(new NetworkConnection("62.39.55.11", "16"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("E");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("F");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);

            // first4 completes the first cluster; W to Z on all four servers share signatures.
            aServer = new Server("first4.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.1.0.4", "8"));
            networkConnections.Add(new NetworkConnection("192.168.1.4", "24"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("E");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("F");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);



            // ClusterId == second

            ClusterId = "second";

            // Second cluster: second1, second2 and second4 add S, second2 also adds Q, and second3
            // has only W to Z. S is letter 19 and Q letter 17, so they come out at 190 and 170
            // times 10 GiB.
            aServer = new Server("second1.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.2.0.1", "8"));
            networkConnections.Add(new NetworkConnection("192.168.2.1", "24"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("S");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);

            // second2 carries two volumes with server-specific signatures, S and Q.
            aServer = new Server("second2.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.2.0.2", "8"));
            networkConnections.Add(new NetworkConnection("192.168.2.2", "24"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("S");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Q");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);

            // second3 has three connections and only the four shared letters.
            aServer = new Server("second3.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.2.0.3", "8"));
            networkConnections.Add(new NetworkConnection("192.168.2.3", "24"));
            networkConnections.Add(new NetworkConnection("192.168.2.103", "24"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);

            aServer = new Server("second4.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.2.0.4", "8"));
            networkConnections.Add(new NetworkConnection("192.168.2.4", "24"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("S");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);



            // ClusterId == third

            ClusterId = "third";

            // Third cluster of three servers: third1 adds S, third2 adds S and Q, and third3 has
            // only the shared letters.
            aServer = new Server("third1.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.3.0.1", "8"));
            networkConnections.Add(new NetworkConnection("172.17.3.1", "16"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("S");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);

            aServer = new Server("third2.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.3.0.2", "8"));
            networkConnections.Add(new NetworkConnection("172.17.3.2", "16"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("S");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Q");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);

            // third3 has four connections, the most in this cluster, and no unshared volume.
            aServer = new Server("third3.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.3.0.3", "8"));
            networkConnections.Add(new NetworkConnection("172.17.3.3", "16"));
            networkConnections.Add(new NetworkConnection("172.17.3.103", "16"));
            networkConnections.Add(new NetworkConnection("8.17.3.30", "24"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);


            // ClusterId == fourth

            ClusterId = "fourth";

            // Fourth cluster of two servers sharing W to Z; fourth1 adds E, and fourth2 adds S and
            // E.
            aServer = new Server("fourth1.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.4.0.1", "8"));
            networkConnections.Add(new NetworkConnection("192.168.4.1", "16"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("E");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);

            aServer = new Server("fourth2.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.4.0.2", "8"));
            networkConnections.Add(new NetworkConnection("192.168.4.2", "16"));
            aServer.NetworkConnections = networkConnections;

            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = ClusterId + "-shared-disk-signature-" + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("S");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            aVolume = new Volume("E");
            aVolume.Path = aVolume.Name;
            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);



            // ClusterId == fifth

            ClusterId = "fifth";

            // Even W, X, Y and Z on this server get the server-name signature form, so none of its
            // volumes carries a cluster signature.
            aServer = new Server("fifthnonshared.simulated.org");

            networkConnections = new List<NetworkConnection>();
            networkConnections.Add(new NetworkConnection("110.5.0.2", "8"));
            networkConnections.Add(new NetworkConnection("192.168.4.2", "16"));
            aServer.NetworkConnections = networkConnections;

            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume = new Volume("E");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume = new Volume("F");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume = new Volume("W");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume = new Volume("X");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume = new Volume("Y");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            // volumes with unique signatures so that they aren't considered as part of the cluster
            aVolume = new Volume("Z");
            aVolume.Path = aVolume.Name;
            aVolume.Signature = aServer.Name + aVolume.Name;
            aServer.AddVolume(aVolume);

            this.servers.Add(aServer);
        }

        /// <summary>
        /// Has an empty body, so calling it has no effect.
        /// </summary>
        public override void dumpInternalState()
        {
        }

        public override void AddSharedVolume(IJob job, ConnectionPair primary, List<ConnectionPair> potentialPairs)
        {
            throw new InvalidOperationException("This operation isn't supported at this level in the simulated environment right now");
        }

        public override void RemoveSharedVolume(IJob job, IVolume activeSource, IVolume volumeToRemove)
        {
            throw new InvalidOperationException("This operation isn't supported at this level in the simulated environment right now");
        }

        /// <summary>
        /// Both auto-registration calls return false for every mirror.
        /// </summary>
        public override bool AutoRegisterClusterVolumeCheck(IMirror mirror)
        {
            return false;
        }
    
        public override bool AutoRegisterClusterVolume(IMirror mirror)
        {
            return false;
        }
    }
}
