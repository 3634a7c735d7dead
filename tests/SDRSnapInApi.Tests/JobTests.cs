/*
 * Drives the snap-in's DataKeeperService through the shared Live fixture. After each action the
 * test reads the engine state directly through Live.Engine and EngineVolume, to check what was
 * written at once. It then waits with Live.Eventually for the service's own objects to follow in a
 * later update pass. All tests share one service and one state file through the "Live" collection,
 * and each works mainly on its own jobs and volume letters from engine-state.xml. Changes to
 * collections that the UI would make are run on the dispatcher thread through OnDispatcher.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using DorneVik.DAO.DataReplication.Exception;
using DorneVik.DAO.Impl.DataReplication;
using DorneVik.DataKeeper.SDR;
using log4net;
using log4net.Core;
using log4net.Repository.Hierarchy;
using SDRClient.Engine;
using SDRSnapInApi.Properties;
using SDRSnapInApi.Tools;
using Xunit;
using EngineMirrorState = SDRClient.Engine.MirrorState;

namespace DorneVik.DataKeeper.Tests
{
    /// <summary>A1..A9: the jobs the snap-in runs through DataKeeperService.Instance, one job per test.</summary>
    [Collection("Live")]
    public class JobTests
    {
        private readonly Live live;
        private readonly DataKeeperService svc;

        public JobTests(Live live)
        {
            this.live = live;
            svc = live.Service;
        }

        private static EngineMirrorState EngineState(string server, char letter)
        {
            // Reads the volume's target entry straight from engine state. Single throws if the
            // volume has no target or more than one.
            return Live.EngineVolume(server, letter).Targets.Single().State;
        }

        [Fact]
        public void A1_ConnectRemembersReconnectsAndDisconnects()
        {
            // The server is asked for as "node4" but must be listed as "NODE4" with its single
            // volume E.
            svc.ConnectToServer("node4");
            IServer server = svc.Servers.Single(s => s.Name == "NODE4");
            Assert.Equal(new[] { "E" }, server.Volumes.Select(v => v.Path));

            // Reload rereads the stored settings, so this checks that the server was saved and not
            // just kept in memory.
            Settings.Default.Reload();
            Assert.Contains("NODE4", Settings.Default.LastKnownServers.Split(';'));
            // A second service, built over a new client stack, must find NODE4 among its servers
            // straight away.
            SDRDataKeeperService next = new SDRDataKeeperService(new CachingSDRService(new ClientLibrarySDRService(new ClientLibEmServicePrototypeFactory()), CachingSDRService.NormalCacher));
            Assert.Contains(next.Servers, s => s.Name == "NODE4");

            // An unknown server name throws instead of adding an entry.
            Assert.Throws<ServiceNotFoundException>(() => svc.ConnectToServer("NODE9"));

            svc.DisconnectFromServer(new List<IServer> { server });
            Assert.DoesNotContain(server, svc.Servers);
            Settings.Default.Reload();
            // Disconnecting also removes the server from the stored list.
            Assert.DoesNotContain("NODE4", Settings.Default.LastKnownServers.Split(';'));
        }

        [Fact]
        public void A2_CreateJobThenMirror()
        {
            IJob job = svc.CreateJob("New", "made by A2");
            // Job names clash regardless of case: "NEW" is refused while "New" exists.
            Assert.Throws<InvalidOperationException>(() => svc.CreateJob("NEW", ""));
            // NODE2's E already belongs to the Data job's mirror, so a mirror onto it is refused.
            ConnectionPair taken = new ConnectionPair(live.Volume("NODE1", "P"), new NetworkConnection("192.0.2.11"),
                live.Volume("NODE2", "E"), new NetworkConnection("192.0.2.12"), true);
            Assert.Throws<InvalidOperationException>(() => svc.CreateMirror(job, taken, new List<ConnectionPair>()));

            ConnectionPair pair = new ConnectionPair(live.Volume("NODE1", "P"), new NetworkConnection("192.0.2.11"),
                live.Volume("NODE2", "P"), new NetworkConnection("192.0.2.12"), true);
            // The mirror is written to the engine at once: NODE1's P gets an async target on NODE2
            // in Resync, NODE2's P becomes Target, and the job is stored with its description and
            // endpoint.
            svc.CreateMirror(job, pair, new List<ConnectionPair>());

            TargetState target = Live.EngineVolume("NODE1", 'P').Targets.Single();
            // The three fields go into one object array, so a single assertion shows all of them
            // if any is wrong.
            Assert.Equal(new object[] { "192.0.2.12", EngineMirrorState.Resync, MirrorKind.Async }, new object[] { target.System, target.State, target.Type });
            Assert.Equal(VolumeRole.Target, Live.EngineVolume("NODE2", 'P').Role);
            JobState stored = Live.Engine(s => s.Jobs.Single(j => j.Name == "New"));
            Assert.Equal("made by A2", stored.Description);
            Assert.Equal("P", stored.Endpoints.Single().RightVolumePath);
            // By name: an update pass that began before the commit drops the object and the next makes it anew.
            Live.Eventually(() => live.Job("New") != null && live.Job("New").Mirrors.Count == 1 && live.Job("New").Mirrors[0].State == MirrorState.Resyncing);
        }

        [Fact]
        public void A2_MirrorInANewJobWhoseNameTheServerHoldsIsUndone()
        {
            IJob job = svc.CreateJob("Twin", "");
            EndpointState endpoint = new EndpointState { LeftServerName = "NODE1", LeftAddress = "192.0.2.11", LeftVolumePath = "Q", RightServerName = "NODE2", RightAddress = "192.0.2.12", RightVolumePath = "Q", SyncType = "A" };
            // A job named "Twin" is put straight into engine state behind the service's back, so
            // the server already holds a job with the new job's name.
            SDRClient.Engine.EngineState.Change(s => { s.Jobs.Add(new JobState { Id = "j-twin", Name = "Twin", Endpoints = { endpoint } }); return 0u; });
            // Waits until the service's SDR layer lists the server's Twin job, so the clash is
            // present when CreateMirror runs.
            Live.Eventually(() => ((SDRDataKeeperService)svc).SDRService.retrieveJobs("NODE1").Any(j => j.Name == "Twin"));
            ConnectionPair pair = new ConnectionPair(live.Volume("NODE1", "Q"), new NetworkConnection("192.0.2.11"),
                live.Volume("NODE2", "Q"), new NetworkConnection("192.0.2.12"), true);

            Assert.Throws<InvalidOperationException>(() => svc.CreateMirror(job, pair, new List<ConnectionPair>()));
            // The refused mirror leaves no target on NODE1's Q, and the new job is taken out of
            // the service's job list.
            Assert.Empty(Live.EngineVolume("NODE1", 'Q').Targets);
            Assert.DoesNotContain(job, svc.Jobs);
        }

        [Fact]
        public void A3_MirrorAndJobActions()
        {
            IJob job = live.Job("Data");
            IMirror mirror = job.Mirrors.Single();

            // Each action is checked in the engine right away, while the mirror object's State
            // changes only in a later update pass, hence the Eventually calls.
            mirror.Pause();
            Assert.Equal(EngineMirrorState.Paused, EngineState("NODE1", 'E'));
            Live.Eventually(() => mirror.State == MirrorState.Paused);
            mirror.Continue();
            // After Continue, the state is read from NODE2's E entry.
            Assert.Equal(EngineMirrorState.Mirror, EngineState("NODE2", 'E'));
            Live.Eventually(() => mirror.State == MirrorState.Active);
            mirror.Break();
            Live.Eventually(() => mirror.State == MirrorState.Broken);
            mirror.Resynchronize();
            Live.Eventually(() => mirror.State == MirrorState.Resyncing);

            // Lock and Unlock act on the target end, NODE2's E.
            mirror.Lock();
            Assert.True(Live.EngineVolume("NODE2", 'E').Locked);
            mirror.Unlock();
            Assert.False(Live.EngineVolume("NODE2", 'E').Locked);
            mirror.Compression = 5;
            mirror.MaxBandwidthKbps = 2048;
            TargetState target = Live.EngineVolume("NODE2", 'E').Targets.Single();
            // The engine stores compression and bandwidth as uint, so the expected values are a
            // uint array.
            Assert.Equal(new uint[] { 5, 2048 }, new[] { target.Compression, target.Bandwidth });

            // Pausing the whole job must reach the same engine state as pausing its single mirror.
            job.Pause();
            Assert.Equal(EngineMirrorState.Paused, EngineState("NODE1", 'E'));
            job.Continue();
            // Compression must still be 5 after the job's pause and continue cycle.
            Live.Eventually(() => mirror.State == MirrorState.Active && mirror.Compression == 5);

            // Reverse makes NODE2 the source in the engine, and a later pass must give a mirror
            // whose source server is NODE2.
            mirror.Reverse();
            Assert.Equal(VolumeRole.Source, Live.EngineVolume("NODE2", 'E').Role);
            Live.Eventually(() => job.Mirrors.Count == 1 && job.Mirrors[0].Source.Server.Name == "NODE2" && job.Mirrors[0].Target.MirrorRole == MirrorRole.Target);
        }

        [Fact]
        public void A4_RenameAndDelete()
        {
            IJob logs = live.Job("Logs");
            // Setting Name and Description writes to the engine at once. The stored job is found
            // by Id because its name has changed.
            logs.Name = "Journals";
            logs.Description = "journal volume";
            JobState stored = Live.Engine(s => s.Jobs.Single(j => j.Id == "j-logs"));
            Assert.Equal(new[] { "Journals", "journal volume" }, new[] { stored.Name, stored.Description });

            // Removing the mirror from the job's collection deletes it in the engine: NODE1's F
            // loses its target and NODE2's F goes back to role None.
            live.OnDispatcher(() => logs.Mirrors.Remove(logs.Mirrors.Single()));
            Assert.Empty(Live.EngineVolume("NODE1", 'F').Targets);
            Assert.Equal(VolumeRole.None, Live.EngineVolume("NODE2", 'F').Role);

            IJob old = live.Job("Old");
            live.OnDispatcher(() => svc.Jobs.Remove(old));
            Assert.Empty(Live.EngineVolume("NODE1", 'H').Targets);
            // After this, neither the Old job nor the Logs job, which lost its only mirror above,
            // is left in the engine.
            Assert.False(Live.Engine(s => s.Jobs.Any(j => j.Id == "j-old" || j.Id == "j-logs")));
            Live.Eventually(() => live.Job("Journals") == null && live.Job("Old") == null);
        }

        [Fact]
        public void A4_JobWithoutActiveMirrorsIsDeletedWhileDebugLogging()
        {
            IJob idle = live.Job("Idle");
            Assert.Empty(idle.Mirrors);
            // The root logger is turned off and only the service's logger is set to Debug, so its
            // debug paths run while deleting. The finally block puts the levels back and clears
            // the service logger's own level so it inherits again.
            Hierarchy logs = (Hierarchy)LogManager.GetRepository();
            Logger serviceLog = (Logger)logs.GetLogger(typeof(SDRDataKeeperService).FullName);
            logs.Root.Level = Level.Off;
            serviceLog.Level = Level.Debug;
            logs.Configured = true;
            try
            {
                // A job with no mirrors must be removed from the engine even while debug logging
                // runs.
                live.OnDispatcher(() => svc.Jobs.Remove(idle));
            }
            finally
            {
                logs.Configured = false;
                serviceLog.Level = null;
                logs.Root.Level = Level.Debug;
            }
            Assert.False(Live.Engine(s => s.Jobs.Any(j => j.Id == "j-idle")));
        }

        [Fact]
        public void A5_ReassignMirrorToAnotherJob()
        {
            IJob dest = live.Job("Dest");
            IMirror moving = live.Job("Move").Mirrors.Single();
            // The Far job's mirror cannot go to Dest: CanAssignMirror says no and AssignMirror
            // throws.
            Assert.False(dest.CanAssignMirror(live.Job("Far").Mirrors.Single()));
            Assert.Throws<InvalidOperationException>(() => dest.AssignMirror(live.Job("Far").Mirrors.Single()));

            Assert.True(dest.CanAssignMirror(moving));
            dest.AssignMirror(moving);

            // Dest's endpoints in the engine become its own J followed by the moved G.
            Assert.Equal(new[] { "J", "G" }, Live.Engine(s => s.Jobs.Single(j => j.Id == "j-dest").Endpoints.Select(e => e.LeftVolumePath).ToList()));
            Assert.Contains(dest.Mirrors, m => m.Source.Path == "G" && m.Job == dest);
            // The Move job, left without its only mirror, must vanish in a later pass.
            Live.Eventually(() => live.Job("Move") == null);
        }

        [Fact]
        public void A6_AddAndRemoveSharedVolume()
        {
            IJob job = live.Job("Shared");
            IMirror mirror = job.Mirrors.Single();
            IVolume shared = live.Volume("NODE3", "L");
            NetworkConnection sharedConnection = new NetworkConnection("192.0.2.13");
            // The primary pair joins the mirror's source with NODE3's L, the volume to be added as
            // shared.
            ConnectionPair primary = new ConnectionPair(mirror.Source, mirror.SourceNetworkConnection, shared, sharedConnection, false, true);

            // Adding the shared volume alone fails. The exception lists the pair still missing
            // between the mirror's target and the shared volume, with no connection chosen yet.
            MissingConnectionsException missing = Assert.Throws<MissingConnectionsException>(() => svc.AddSharedVolume(job, primary, new List<ConnectionPair>()));
            Assert.Contains(missing.ConnectionPairs, p => p.FirstVolume.Matches(mirror.Target) && p.SecondVolume.Matches(shared) && p.FirstConnection == null);

            ConnectionPair mirrorPair = new ConnectionPair(mirror.Source, mirror.SourceNetworkConnection, mirror.Target, mirror.TargetNetworkConnection, true);
            // GetAllRequiredRelationships supplies that pair. Its non-shared-disk member links
            // NODE2's and NODE3's addresses.
            List<ConnectionPair> required = svc.GetAllRequiredRelationships(mirrorPair, new List<ConnectionPair> { primary }, new List<ConnectionPair>());
            ConnectionPair toTarget = required.Single(p => !p.IsSharedDisk);
            Assert.Equal(new[] { "192.0.2.12", "192.0.2.13" }, new[] { toTarget.FirstConnection.IPAddress.ToString(), toTarget.SecondConnection.IPAddress.ToString() });

            svc.AddSharedVolume(job, primary, new List<ConnectionPair> { toTarget });
            // Afterwards the engine holds the original A endpoint, a new A endpoint towards the
            // target, and a D endpoint for the shared disk.
            Assert.Equal(new[] { "A", "A", "D" }, Live.Engine(s => s.Jobs.Single(j => j.Id == "j-shared").Endpoints.Select(e => e.SyncType).ToList()));
            Live.Eventually(() => job.SharedRelationships.Count == 1 && shared.MirrorRole == MirrorRole.Target);

            // The order of the volumes matters: passing the shared volume first and the source
            // second is refused.
            Assert.Throws<InvalidOperationException>(() => svc.RemoveSharedVolume(job, shared, mirror.Source));
            svc.RemoveSharedVolume(job, mirror.Source, shared);
            // Removing it leaves only the original endpoint towards NODE2.
            Assert.Equal(new[] { "NODE2" }, Live.Engine(s => s.Jobs.Single(j => j.Id == "j-shared").Endpoints.Select(e => e.RightServerName).ToList()));
            Live.Eventually(() => job.SharedRelationships.Count == 0);
        }

        /// <summary>A view's handler that throws in an update pass leaves the rest of the pass (here the other end) running.</summary>
        [Fact]
        public void UpdatePassGoesOnAfterAViewHandlerThrows()
        {
            // The failing handler is on NODE1's R while the change is made to NODE2's R, so the
            // wait succeeds only if the pass keeps going after the handler throws. The finally
            // block detaches it so later passes run cleanly.
            INotifyPropertyChanged volume = live.Volume("NODE1", "R");
            PropertyChangedEventHandler failing = (sender, e) => { throw new ApplicationException("view failed"); };
            volume.PropertyChanged += failing;
            try
            {
                SDRClient.Engine.EngineState.Change(s => { s.FindServer("NODE2").FindVolume('R').Attributes = 0x80; return 0u; });
                Live.Eventually(() => live.Volume("NODE2", "R").IsWSFCVolume);
            }
            finally
            {
                volume.PropertyChanged -= failing;
            }
        }

        [Fact]
        public void A7_SplitBrainConfigErrorsAndClusterRegistration()
        {
            // engine-state.xml starts with one split-brained mirror and one config error on NODE2;
            // the first pass must report them.
            Live.Eventually(() => svc.SplitBrainedMirrors.Count == 1 && svc.ConfigErrors.Count == 1);
            Assert.StartsWith("NODE2: Mirror E's", svc.ConfigErrors[0].Text);
            IMirror split = svc.SplitBrainedMirrors[0];
            Assert.Same(live.Job("Split"), split.Job);

            // NODE1's K is kept as source: NODE2's K becomes Target and the mirror goes to Mirror
            // state.
            svc.ResolveSplitBrain(live.Volume("NODE1", "K"), live.Volume("NODE2", "K"), new NetworkConnection("192.0.2.12"));
            Assert.Equal(VolumeRole.Target, Live.EngineVolume("NODE2", 'K').Role);
            Assert.Equal(EngineMirrorState.Mirror, EngineState("NODE1", 'K'));
            Live.Eventually(() => svc.SplitBrainedMirrors.Count == 0);

            IMirror mirror = live.Job("Split").Mirrors.Single();
            // The check must be true before registration and false once the mirror is registered;
            // both ends then show as WSFC volumes.
            Assert.True(svc.AutoRegisterClusterVolumeCheck(mirror));
            Assert.True(svc.AutoRegisterClusterVolume(mirror));
            Assert.False(svc.AutoRegisterClusterVolumeCheck(mirror));
            Live.Eventually(() => mirror.Source.IsWSFCVolume && mirror.Target.IsWSFCVolume);
        }

        [Fact]
        public void A8_ServerSnapshotsInformationAndNetworks()
        {
            IServer server = svc.Servers.Single(s => s.Name == "NODE1");
            IVolume volume = live.Volume("NODE1", "M");

            // The snapshot location is written to the engine at once and is read back through the
            // object.
            volume.SnapshotLocation = "S:\\snapshots";
            Assert.Equal("S:\\snapshots", Live.EngineVolume("NODE1", 'M').SnapshotLocation);
            Assert.Equal("S:\\snapshots", volume.SnapshotLocation);
            server.TakeSnapshot(new List<IVolume> { volume });
            // Taking a snapshot fills the engine's Snapshot field, and dropping it clears the
            // field again.
            Assert.NotEmpty(Live.EngineVolume("NODE1", 'M').Snapshot);
            server.DropSnapshot(new List<IVolume> { volume });
            Assert.Empty(Live.EngineVolume("NODE1", 'M').Snapshot);
            // Asking a server to snapshot a volume that belongs to another server throws
            // ArgumentException.
            Assert.Throws<ArgumentException>(() => server.TakeSnapshot(new List<IVolume> { live.Volume("NODE2", "P") }));

            Assert.Equal("8.10.0", server.ServiceInformation.ServiceVersion);
            // Network connections are formatted as address, slash, prefix length, for both the
            // IPv4 and the IPv6 address.
            Assert.Equal(new[] { "192.0.2.11 / 24", "2001:db8::11 / 64" }, server.NetworkConnections.Select(n => n.ToString()));
        }

        [Fact]
        public void A9_ScriptDialogEvaluatesAndExecutesOnTheLiveService()
        {
            using (ScriptDialog dialog = new ScriptDialog((SDRDataKeeperService)svc, "IronPython"))
            {
                dialog.Show();
                Func<string, Control> control = name => dialog.Controls.Find(name, true).Single();
                control("evalTextBox").Text = "service.Jobs.Count";
                // OnKeyDown is protected, so Return is sent through reflection. The dialog then
                // evaluates the expression and shows the result.
                typeof(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(control("evalTextBox"), new object[] { new KeyEventArgs(Keys.Return) });
                Assert.Equal(svc.Jobs.Count.ToString(), control("resultTextBox").Text);

                control("codeTextBox").Text = "job = service.CreateJob('Scripted', 'made by A9')";
                ((Button)control("executeButton")).PerformClick();
                // The script's CreateJob ran on the live service, so the new job is visible there
                // with its description.
                Assert.Equal("made by A9", live.Job("Scripted").Description);
                dialog.Hide();
            }
        }
    }
}
