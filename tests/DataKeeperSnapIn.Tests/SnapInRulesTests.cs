/*
 * Checks the snap-in's rules without a live service or console host. These cover subnet masking,
 * which volumes a new or managed shared volume may use, the actions a job pane offers, and the job
 * report's converters. World is a hand-built service whose servers, volumes and one job set up
 * each case. Server and Job implement only the members these rules read, and the rest throw
 * NotImplementedException, so a rule that reaches further fails the test. The static constructor
 * must run before the converters' assembly loads; the runtime calls it before the first test of
 * the class.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Reflection.Emit;
using System.Runtime.Serialization;
using DorneVik.DataKeeper;
using DorneVik.Dialogs;
using DorneVik.ScopeNodes;
using Microsoft.ManagementConsole;
using Xunit;
using MmcAction = Microsoft.ManagementConsole.Action;
using Volume = DorneVik.DataKeeper.SDR.Volume;

namespace DorneVik.Tests
{
    public class SnapInRulesTests
    {
        /// <summary>
        /// The report's converters implement WPF's IValueConverter, which Mono lacks: an interface
        /// of that name and shape, made here, lets them load.
        /// </summary>
        static SnapInRulesTests()
        {
            // The handler runs only when normal binding fails; returning null for any other name
            // lets those loads fail as they would without it.
            AppDomain.CurrentDomain.AssemblyResolve += (sender, e) =>
            {
                if (!e.Name.StartsWith("PresentationFramework,"))
                {
                    return null;
                }
                // The dynamic assembly takes the exact requested name so the binder accepts it as
                // the match; Run keeps it in memory only.
                var assembly = AssemblyBuilder.DefineDynamicAssembly(new AssemblyName(e.Name), AssemblyBuilderAccess.Run);
                // The namespace and name must match what the converters reference, or their type
                // load still fails.
                TypeBuilder converter = assembly.DefineDynamicModule("PresentationFramework").DefineType("System.Windows.Data.IValueConverter", TypeAttributes.Public | TypeAttributes.Interface | TypeAttributes.Abstract);
                foreach (string name in new[] { "Convert", "ConvertBack" })
                {
                    // Both methods take (object, Type, object, CultureInfo) and return object; a
                    // different shape would leave the converters' implementations unmatched and
                    // their types unloadable.
                    converter.DefineMethod(name, MethodAttributes.Public | MethodAttributes.Abstract | MethodAttributes.Virtual | MethodAttributes.HideBySig | MethodAttributes.NewSlot,
                                           typeof(object), new[] { typeof(object), typeof(Type), typeof(object), typeof(System.Globalization.CultureInfo) });
                }
                // CreateType finishes the interface; an assembly returned with the type still open
                // would not give the converters a usable type.
                converter.CreateType();
                return assembly;
            };
        }

        [Fact]
        public void SubnetKeepsThePrefixBitsOfEitherFamily()
        {
            // A /28 ends inside the last byte: 192.0.2.75 lies in 192.0.2.64/28.
            Assert.Equal(IPAddress.Parse("192.0.2.64"), Utilities.GetSubnet(new NetworkConnection("192.0.2.75", "28")));
            // A /64 keeps the first four groups, so 2001:db8::11 becomes 2001:db8::. In the IPv4
            // case 75 is 0100 1011, and keeping the top four bits of that byte leaves 0100 0000,
            // which is 64.
            Assert.Equal(IPAddress.Parse("2001:db8::"), Utilities.GetSubnet(new NetworkConnection("2001:db8::11", "64")));
        }

        [Fact]
        public void NewMirrorOffersOnlyFreeVolumesOnTheSameDiskWithAnAddressOnTheSubnet()
        {
            var world = new World();
            // False asks for volumes to create a new mirror, not to manage existing shared
            // volumes.
            List<SharedVolumeSystem> shared = SharedVolumeSystem.GetAllSharedVolumes(world, world.Source, world.SourceConnection, false);

            SharedVolumeSystem only = Assert.Single(shared);
            Assert.Equal("NODE2", only.Volume.Server.Name);
            Assert.False(only.IsSelected);
            // The connection chosen is NODE2's second address, the one in the source's subnet, not
            // its first.
            Assert.Equal("192.0.2.12", only.SelectedConnection.IPAddress.ToString());
            // With no source volume there is nothing to compare against, and the list is empty.
            Assert.Empty(SharedVolumeSystem.GetAllSharedVolumes(world, null, world.SourceConnection, false));
        }

        [Fact]
        public void ManagingSharedVolumesAlsoListsThoseAlreadySharedWithTheVolumeChecked()
        {
            var world = new World();
            // When managing, NODE3 E, already shared with the source, is listed checked; NODE4 E
            // stays out as a target. The order follows the order in which World added them.
            List<SharedVolumeSystem> shared = SharedVolumeSystem.GetAllSharedVolumes(world, world.Source, world.SourceConnection, true);

            Assert.Equal(new[] { "NODE2 False", "NODE3 True" }, shared.Select(s => s.Volume.Server.Name + " " + s.IsSelected));
            // NODE3 has no address in the source's subnet, and its pair was made without a
            // connection.
            Assert.Null(shared[1].SelectedConnection);
        }

        [Fact]
        public void AJobsPaneOffersItsActionsByStatusAndPauseCallsTheJobsPause()
        {
            // The node's constructor also builds its WPF view, which Mono lacks: the job is handed in as it sets it.
            var job = new Job { Status = MirrorContainerStatus.Mirroring };
            // The constructor is skipped entirely, so the job field is set directly; if that field
            // is renamed, GetField returns null and SetValue throws.
            var node = (JobScopeNode)FormatterServices.GetUninitializedObject(typeof(JobScopeNode));
            typeof(JobScopeNode).GetField("job", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).SetValue(node, job);
            var actions = new ActionsPaneItemCollection();
            node.UpdateActions(actions, true);

            // With the status Mirroring, pause and break are enabled while continue and resync are
            // not; the remaining actions are enabled regardless.
            Assert.Equal(new[] { "Pause Mirrors True", "Continue Mirrors False", "Break Mirrors True", "Resync Mirrors False", "Delete Job True", "Rename Job True",
                                 "Switchover Mirrors True", "Create a Mirror True", "Create Job True", "Connect to Server True", "Disconnect from Server True" },
                         actions.Cast<MmcAction>().Select(a => a.DisplayName + " " + a.Enabled));
            ((System.Action)actions.Cast<MmcAction>().First().Tag)();
            Assert.Equal(1, job.Paused);
        }

        [Fact]
        public void TheJobReportKeepsEachMirrorRowsSharedPartnersAndAddresses()
        {
            // NODE1 E shares its disk with NODE3 E, NODE2 E with NODE4 E; the job mirrors NODE1 E to NODE2 E and NODE3 E to NODE4 E.
            var job = new Job();
            Volume[] v = new[] { "NODE1", "NODE2", "NODE3", "NODE4" }.Select(n => new Volume(null, "E", "E", 0) { Server = new Server { Name = n } }).ToArray();
            NetworkConnection[] nc = new[] { "192.0.2.1", "192.0.2.2", "192.0.2.3", "192.0.2.4" }.Select(ip => new NetworkConnection(ip, "24")).ToArray();
            job.SharedRelationships.Add(new ConnectionPair(v[0], nc[0], v[2], nc[2], false, true));
            job.SharedRelationships.Add(new ConnectionPair(v[1], nc[1], v[3], nc[3], false, true));
            job.PotentialMirrors.Add(new ConnectionPair(v[2], nc[2], v[1], nc[1], false));
            job.PotentialMirrors.Add(new ConnectionPair(v[0], nc[0], v[3], nc[3], false));
            var first = new DataKeeper.SDR.Mirror(null, job, v[0], nc[0], v[1], nc[1]);
            var second = new DataKeeper.SDR.Mirror(null, job, v[2], nc[2], v[3], nc[3]);

            // As the report binds them: one instance of each converter for every row, and each row keeps what it was given.
            var targetShared = new Shared.TargetSharedRelationsMirrorConverter();
            var sourceIPs = new Shared.SourceIPSharedRelationsMirrorConverter();
            var targetIPs = new Shared.TargetIPSharedRelationsMirrorConverter();
            // ToList runs every conversion before any result is read, so a list reused by a
            // converter would show the second row's values in the first row.
            var rows = new[] { first, second }.Select(m => new[] { targetShared.Convert(m, typeof(object), null, null), sourceIPs.Convert(m, typeof(object), null, null), targetIPs.Convert(m, typeof(object), null, null) }).ToList();

            Assert.Equal(new[] { "NODE4 / E|192.0.2.3|192.0.2.4", "NODE2 / E|192.0.2.1|192.0.2.2" }, rows.Select(r => string.Join("|", r.Cast<List<string>>().Select(l => string.Join(",", l)))));
        }

        /// <summary>
        /// NODE1 E, NODE2 E, NODE3 E and NODE4 E lie on one shared disk; NODE3 E is already shared
        /// with NODE1 E in a job and NODE4 E is a mirror's target. NODE2 F is another disk. NODE2
        /// has an address on NODE1's subnet (second in its list), NODE3 has none.
        /// </summary>
        class World : DataKeeperService
        {
            readonly ObservableCollection<IServer> servers = new ObservableCollection<IServer>();
            readonly ObservableCollection<IJob> jobs = new ObservableCollection<IJob>();
            public readonly Volume Source;
            public readonly NetworkConnection SourceConnection = new NetworkConnection("192.0.2.11", "24");

            public World()
            {
                Source = Add("NODE1", "E", "disk1", SourceConnection);
                // NODE2's address in the source's subnet comes second, so a rule that looked only
                // at the first address would miss it.
                Add("NODE2", "E", "disk1", new NetworkConnection("198.51.100.12", "24"), new NetworkConnection("192.0.2.12", "24"));
                // NODE2 already exists, so this adds only the volume; connections are taken only
                // when a server is first added.
                Add("NODE2", "F", "disk2");
                Volume partner = Add("NODE3", "E", "disk1", new NetworkConnection("198.51.100.13", "24"));
                // NODE4 has an address in the subnet and the same disk, so only its Target role
                // keeps it out.
                Add("NODE4", "E", "disk1", new NetworkConnection("192.0.2.14", "24")).MirrorRole = MirrorRole.Target;
                var job = new Job();
                // The partner is paired with no connection, as an already-shared volume.
                job.SharedRelationships.Add(new ConnectionPair(Source, SourceConnection, partner, null, false, true));
                jobs.Add(job);
            }

            Volume Add(string server, string path, string signature, params NetworkConnection[] connections)
            {
                Server s = servers.OfType<Server>().FirstOrDefault(x => x.Name == server);
                if (s == null)
                {
                    servers.Add(s = new Server { Name = server, NetworkConnections = connections.ToList() });
                }
                // Volumes with the same signature count as lying on one shared disk.
                var v = new Volume(null, path, path, 0) { Server = s, Signature = signature };
                s.Volumes.Add(v);
                return v;
            }

            public override ObservableCollection<IServer> Servers => servers;
            public override ObservableCollection<IJob> Jobs => jobs;
            public override bool IsStarted => true;
            /// <summary>
            /// Only Servers, Jobs and IsStarted are given real values; every other member here
            /// throws, so a rule that reaches one fails loudly.
            /// </summary>
            public override ObservableCollection<IMirror> SplitBrainedMirrors => throw new NotImplementedException();
            public override ObservableCollection<ConfigError> ConfigErrors => throw new NotImplementedException();
            public override void ConnectToServer(string serverName) => throw new NotImplementedException();
            public override void DisconnectFromServer(List<IServer> servers) => throw new NotImplementedException();
            public override IJob CreateJob(string name, string description) => throw new NotImplementedException();
            public override IMirror CreateMirror(IJob job, ConnectionPair connectionPair, List<ConnectionPair> potentialPairs) => throw new NotImplementedException();
            public override List<ConnectionPair> GetAllRequiredRelationships(ConnectionPair primary, List<ConnectionPair> sharedSources, List<ConnectionPair> sharedTargets) => throw new NotImplementedException();
            public override void Start() { }
            public override void Stop() { }
            public override void SwitchoverVolume(string targetServer, string targetVolume, bool fastAndUnsafe) => throw new NotImplementedException();
            public override void MoveMirror(IMirror mirror, IJob newJob) => throw new NotImplementedException();
            public override void ResolveSplitBrain(IVolume toBeSource, IVolume toBeTarget, NetworkConnection targetNetworkConnection) => throw new NotImplementedException();
            public override void dumpInternalState() { }
            public override void AddSharedVolume(IJob job, ConnectionPair primary, List<ConnectionPair> potentialPairs) => throw new NotImplementedException();
            public override void RemoveSharedVolume(IJob job, IVolume activeSource, IVolume volumeToRemove) => throw new NotImplementedException();
            public override bool AutoRegisterClusterVolumeCheck(IMirror mirror) => throw new NotImplementedException();
            public override bool AutoRegisterClusterVolume(IMirror mirror) => throw new NotImplementedException();
        }

        /// <summary>
        /// A connected server as the shared-volume rules read it: name, addresses and volumes.
        /// </summary>
        class Server : IServer
        {
            /// <summary>
            /// Empty accessors: the rules under test never need change notifications.
            /// </summary>
            public event PropertyChangedEventHandler PropertyChanged { add { } remove { } }
            public string Name { get; set; }
            /// <summary>
            /// The server's address is just its name.
            /// </summary>
            public string Address => Name;
            public List<NetworkConnection> NetworkConnections { get; set; }
            public ObservableCollection<IVolume> Volumes { get; } = new ObservableCollection<IVolume>();
            public ServiceInformation ServiceInformation => null;
            public MirrorContainerStatus Status => MirrorContainerStatus.MissingMirror;
            public bool IsAlive => true;
            public void TakeSnapshot(List<IVolume> volumes) => throw new NotImplementedException();
            public void DropSnapshot(List<IVolume> volumes) => throw new NotImplementedException();
        }

        /// <summary>
        /// A job as the shared-volume rules read it (its shared relationships) and as the job pane
        /// reads it (its status), counting the pauses asked of it.
        /// </summary>
        class Job : IJob
        {
            public event PropertyChangedEventHandler PropertyChanged { add { } remove { } }
            public ObservableCollection<ConnectionPair> SharedRelationships { get; } = new ObservableCollection<ConnectionPair>();
            public ObservableCollection<IMirror> Mirrors { get; } = new ObservableCollection<IMirror>();
            public List<ConnectionPair> PotentialMirrors { get; } = new List<ConnectionPair>();
            public string Name { get; set; }
            public string Description { get; set; }
            public MirrorContainerStatus Status { get; set; } = MirrorContainerStatus.MissingMirror;
            /// <summary>
            /// Counts calls to Pause so a test can check the pane's action reached the job.
            /// </summary>
            public int Paused;
            public void Break() => throw new NotImplementedException();
            public void Continue() => throw new NotImplementedException();
            public void Pause() => Paused++;
            public void Resynchronize() => throw new NotImplementedException();
            public void Lock() => throw new NotImplementedException();
            public void Unlock() => throw new NotImplementedException();
            public bool CanAssignMirror(IMirror mirror) => throw new NotImplementedException();
            public void AssignMirror(IMirror mirror) => throw new NotImplementedException();
        }
    }
}
