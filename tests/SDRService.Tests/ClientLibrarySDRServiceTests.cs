/*
 * Checks the engine-backed SDRService behind the EmTray code. Each test first sets the engine
 * state, either the sample state or an XML string, then takes a service from Engine.Service(). It
 * calls operations on one server and reads the outcome back from the other end, from the wrapping
 * services, or straight from SDRClient.Engine.EngineState for fields the service does not return.
 * Server names, addresses, "localhost" and "." are all accepted as server identifiers, and the
 * last two resolve to the local NODE1.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.DataReplication.Exception;
using DorneVik.DAO.Impl.DataReplication;
using DorneVik.Model.DataReplication;
using Xunit;

namespace DorneVik.Tests
{
    /// <summary>H2: every SDRService operation goes through ClientLibrarySDRService to the engine.</summary>
    public class ClientLibrarySDRServiceTests
    {
        /// <summary>
        /// Both servers hold volume E as Source and point at each other, both Paused. NODE1, the
        /// local server, also carries a configuration error whose arguments end up in the message
        /// checked in SnapshotsConfigurationErrorsAndClusterRegistration.
        /// </summary>
        private const string SplitBrain = @"<Engine>
  <Server Name='NODE1' Local='true' Cluster='C1'><Address>192.0.2.11/24</Address>
    <Volume Letter='E' Size='1000000' Role='Source'><Target System='192.0.2.12' Volume='E' State='Paused' Type='Sync' /></Volume>
    <ConfigError Type='2'><Arg>Mirror</Arg><Arg>E</Arg><Arg>Target</Arg><Arg>raw</Arg></ConfigError></Server>
  <Server Name='NODE2' Cluster='C1'><Address>192.0.2.12/24</Address>
    <Volume Letter='E' Size='1000000' Role='Source'><Target System='192.0.2.11' Volume='E' State='Paused' Type='Sync' /></Volume></Server>
</Engine>";

        /// <summary>
        /// Takes a new service for each read, so every check sees the current engine state and no
        /// earlier instance's view.
        /// </summary>
        private static VolumeInfo Volume(string server, string letter)
        {
            return Engine.Service().getVolumeInfo(server, letter);
        }

        [Fact]
        public void ReadsServiceVolumesAndNetworks()
        {
            Engine.UseSample();
            SDRService svc = Engine.Service();

            ServiceInfo service = svc.getServiceInfo("NODE1");
            Assert.Equal("8.10.0", service.ServiceVersion);
            Assert.Equal(0x70, service.VolumeBitMap);
            Assert.Equal(new DateTime(2026, 12, 1, 8, 0, 0), service.ServiceStartTime);

            // "localhost" is resolved to the local server, which holds E, F and G in the sample.
            List<VolumeInfo> volumes = svc.getVolumeList("localhost");
            Assert.Equal(new[] { "E", "F", "G" }, volumes.Select(v => v.VolumeRoot));
            TargetInfo target = volumes[0].TargetList.Single();
            Assert.Equal(MirrorRole.Source, volumes[0].MirrorRole);
            Assert.Equal(new object[] { "192.0.2.12", "E", MirrorState.Mirror, MirrorType.Async },
                         new object[] { target.TargetSystem, target.TargetVolume, target.MirrorState, target.MirrorType });
            // An address works in place of a server name, and a root path such as "E:\\" names the
            // same volume as "E".
            Assert.Equal(MirrorRole.Target, svc.getVolumeInfo("192.0.2.12", "E:\\").MirrorRole);

            Assert.Equal("8f0c2a5e-41d7-4c1b-9e0a-2b6d7c3e5f11:1048576:1", svc.getVolumeSignature(".", "E"));
            // A volume with no signature gives null rather than an exception.
            Assert.Null(svc.getVolumeSignature("NODE2", "E"));
            Assert.Equal(new[] { "192.0.2.12/24" }, svc.getAllIPNetworks("NODE2"));
            Assert.Equal(new[] { "2001:db8::12/64" }, svc.getAllIPV6Networks("NODE2"));
            Assert.True(svc.isServiceReachable("NODE2"));
            // An unknown server is reported as unreachable; it does not throw here, unlike the
            // calls in EngineErrorCodesBecomeTheirExceptions.
            Assert.False(svc.isServiceReachable("NOWHERE"));
        }

        [Fact]
        public void MirrorOperationsChangeBothEnds()
        {
            Engine.UseSample();
            SDRService svc = Engine.Service();

            // Creating a mirror on NODE1's free volume F starts it in Resync, in the initial
            // phase, and makes NODE2's F its target.
            svc.createMirror("NODE1", "192.0.2.11", "192.0.2.12", "F", "F", MirrorType.Sync, MirrorCreateOptions.Default);
            TargetInfo created = Volume("NODE1", "F").TargetList.Single();
            Assert.Equal(MirrorState.Resync, created.MirrorState);
            Assert.Equal(ResyncPhase.Initial, created.ResyncStatus.ResyncPhase);
            Assert.Equal(MirrorRole.Target, Volume("NODE2", "F").MirrorRole);

            // Each operation is issued from the source side, and each assertion alternates between
            // the two ends, so a change must appear on both.
            svc.pauseMirror("NODE1", "F", "192.0.2.12");
            Assert.Equal(MirrorState.Paused, Volume("NODE2", "F").TargetList.Single().MirrorState);
            svc.resumeMirror("NODE1", "F", "192.0.2.12");
            Assert.Equal(MirrorState.Mirror, Volume("NODE1", "F").TargetList.Single().MirrorState);
            svc.breakMirror("NODE1", "F", "192.0.2.12");
            Assert.Equal(MirrorState.Broken, Volume("NODE2", "F").TargetList.Single().MirrorState);
            svc.resyncMirror("NODE1", "F", "192.0.2.12");
            Assert.Equal(MirrorState.Resync, Volume("NODE1", "F").TargetList.Single().MirrorState);

            svc.lockVolume("NODE2", "F");
            // The lock flag is read from the engine state, since VolumeInfo is not used for it
            // here.
            Assert.True(SDRClient.Engine.EngineState.Read(s => s.FindServer("NODE2").FindVolume('F').Locked));
            svc.unlockVolume("NODE2", "F");
            Assert.False(SDRClient.Engine.EngineState.Read(s => s.FindServer("NODE2").FindVolume('F').Locked));

            svc.setCompressionRatio("NODE1", "F", "192.0.2.12", 5);
            svc.setBandwidthLimit("NODE1", "F", "192.0.2.12", 2048);
            svc.setDontFlushAsyncQueue("NODE1", "F", true);
            Assert.Equal(5u, svc.getCompressionRatio("NODE1", "F", "192.0.2.12"));
            Assert.Equal(2048u, svc.getBandwidthLimit("NODE1", "F", "192.0.2.12"));
            Assert.True(svc.getDontFlushAsyncQueue("NODE1", "F"));

            // Switchover is asked of the current target, NODE2, and the two roles swap.
            svc.switchoverVolume("NODE2", "F", false);
            Assert.Equal(MirrorRole.Source, Volume("NODE2", "F").MirrorRole);
            Assert.Equal(MirrorRole.Target, Volume("NODE1", "F").MirrorRole);

            // Deleting from the former target, which is now Source, leaves NODE1 with no role and
            // NODE2 with an empty target list.
            svc.deleteMirror("NODE2", "F", "192.0.2.11");
            Assert.Equal(MirrorRole.None, Volume("NODE1", "F").MirrorRole);
            Assert.Empty(Volume("NODE2", "F").TargetList);
        }

        [Fact]
        public void SplitBrainIsResolvedByPreparingTheTargetAndResumingTheSource()
        {
            Engine.Use(SplitBrain);
            SDRService svc = Engine.Service();

            // The split is resolved in two steps in this order: prepare NODE2 for switchover, then
            // resume NODE1 with no named target. Afterwards NODE1 is the only Source and the
            // mirror is back in Mirror state.
            svc.prepSrcForSwitchover("NODE2", "E");
            svc.resumeMirror("NODE1", "E", null);

            Assert.Equal(MirrorRole.Source, Volume("NODE1", "E").MirrorRole);
            Assert.Equal(MirrorRole.Target, Volume("NODE2", "E").MirrorRole);
            Assert.Equal(MirrorState.Mirror, Volume("NODE2", "E").TargetList.Single().MirrorState);
        }

        [Fact]
        public void JobsAreAddedReadUpdatedAndRemoved()
        {
            Engine.UseSample();
            SDRService svc = Engine.Service();
            var pair = new EndpointPair { LeftServerName = "NODE1", LeftAddress = "192.0.2.11", LeftVolumePath = "F", RightServerName = "NODE2", RightAddress = "192.0.2.12", RightVolumePath = "F", SyncType = "S" };
            // "-new-" is a placeholder id, which addJob must replace with an id of its own.
            var job = new Job(0, "-new-", "Logs", "Log volume", new List<JobVolume> { new JobVolume(0, new List<EndpointPair> { pair }) });

            svc.addJob("192.0.2.11", job);
            Assert.NotEqual("-new-", job.JobId);
            // The job is added through an address and read through the other server, whose stored
            // id is the lower-case form of the id written back to the job.
            Assert.Contains(svc.retrieveJobs("NODE2"), j => j.JobId == job.JobId.ToLower() && j.Name == "Logs");

            pair.LeftVolumePath = pair.RightVolumePath = "G";
            job.Volumes.Add(new JobVolume(0, new List<EndpointPair> { pair }));
            svc.updateJob("NODE1", job);
            Job read = svc.retrieveJob("NODE1", job.JobId);
            Assert.Equal(new[] { "F", "G" }, read.Volumes.Select(v => v.Endpoints[0].LeftVolumePath));

            svc.removeJob("NODE1", read);
            Assert.DoesNotContain(svc.retrieveJobs("NODE1"), j => j.JobId == read.JobId);
            // Reading a removed job throws FileNotFoundException rather than returning null.
            Assert.Throws<FileNotFoundException>(() => svc.retrieveJob("NODE1", read.JobId));
        }

        [Fact]
        public void SnapshotsConfigurationErrorsAndClusterRegistration()
        {
            // The returned path is not used by this test.
            string path = Engine.Use(SplitBrain);
            SDRService svc = Engine.Service();

            svc.setSnapshotLocation("NODE2", "E", "D:\\Snapshots");
            Assert.Equal("D:\\Snapshots", svc.getSnapshotLocation("NODE2", "E"));
            // The snapshot is checked in the engine state, where taking one sets a value and
            // dropping it clears it again.
            svc.takeSnapshot("NODE2", new List<string> { "E:", "" });
            Assert.NotEqual("", SDRClient.Engine.EngineState.Read(s => s.FindServer("NODE2").FindVolume('E').Snapshot));
            svc.dropSnapshot("NODE2", new List<string> { "E" });
            Assert.Equal("", SDRClient.Engine.EngineState.Read(s => s.FindServer("NODE2").FindVolume('E').Snapshot));

            Assert.Equal(new[] { "Mirror E's ‘Target’ should be Filename, since its Type is ‘raw’. Update the config file’s Mirrors section." },
                         svc.getConfigurationErrors("."));

            // The check is true while the volume is unregistered. Registering changes NODE2's
            // volume attributes, after which the check turns false.
            Assert.True(svc.autoRegisterClusterVolumeCheck("NODE1", "NODE2", "E"));
            Assert.True(svc.autoRegisterClusterVolume("NODE1", "NODE2", "E"));
            Assert.Equal(0x80u, Volume("NODE2", "E").Attributes);
            Assert.False(svc.autoRegisterClusterVolumeCheck("NODE1", "NODE2", "E"));
            // An unknown source server throws here, where isServiceReachable only answers false.
            Assert.Throws<ServiceNotFoundException>(() => svc.autoRegisterClusterVolumeCheck("NOWHERE", "NODE2", "E"));
        }

        [Fact]
        public void EngineErrorCodesBecomeTheirExceptions()
        {
            // NODE2 is kept in the state but marked unreachable, so calls to it fail in a
            // different way from calls to an unknown name.
            Engine.Use(SplitBrain.Replace("<Server Name='NODE2'", "<Server Name='NODE2' Reachable='false'"));
            SDRService svc = Engine.Service();

            Assert.Throws<ServiceNotFoundException>(() => svc.getServiceInfo("NOWHERE"));
            ApplicationException down = Assert.Throws<ApplicationException>(() => svc.getVolumeList("NODE2"));
            // The engine's error code is carried in the exception message.
            Assert.Contains("error_code = 1722", down.Message);
            Assert.Throws<FileNotFoundException>(() => svc.getVolumeInfo("NODE1", "Q"));
            Assert.Throws<ArgumentException>(() => svc.getVolumeInfo("NODE1", ""));
            // A target address that no mirror has gives a plain ApplicationException.
            Assert.Throws<ApplicationException>(() => svc.pauseMirror("NODE1", "E", "192.0.2.99"));

            Engine.UseSample();
            // NODE2's E is already a target in the sample, so using it as the target for F is
            // refused.
            Assert.Throws<VolumeAlreadyAssignedException>(() => Engine.Service().createMirror("NODE1", "192.0.2.11", "192.0.2.12", "F", "E", MirrorType.Sync, MirrorCreateOptions.Default));
        }

        [Fact]
        public void CachingServiceAnswersTheSameAndDropsStaleSettings()
        {
            Engine.UseSample();
            // The cache wraps a fresh service using the normal cacher, and its answers are
            // compared with the plain service's answers.
            var caching = new CachingSDRService(Engine.Service(), CachingSDRService.NormalCacher);

            Assert.Equal(Volume("NODE1", "E").ToString(), caching.getVolumeInfo("NODE1", "E").ToString());
            Assert.Equal(Engine.Service().retrieveJobs("NODE1").Single().JobId, caching.retrieveJobs("NODE1").Single().JobId);
            Assert.Equal(0u, caching.getCompressionRatio("NODE1", "E", "192.0.2.12"));
            // Each setting is read first, so it is cached, then changed through the cache. The
            // next read must return the new value, not the cached one.
            caching.setCompressionRatio("NODE1", "E", "192.0.2.12", 7);
            Assert.Equal(7u, caching.getCompressionRatio("NODE1", "E", "192.0.2.12"));
            Assert.False(caching.getDontFlushAsyncQueue("NODE1", "E"));
            caching.setDontFlushAsyncQueue("NODE1", "E", true);
            Assert.True(caching.getDontFlushAsyncQueue("NODE1", "E"));
        }

        [Fact]
        public void UnjobbedTargetIsKeptUnlessItsSourceWasCombinedWithIt()
        {
            Engine.UseSample();
            var extractor = new JobExtractor(Engine.Service());
            var alive = new[] { "NODE1", "NODE2" };
            // Only the target half of an unjobbed mirror is listed at first: NODE2's F, pointing
            // back at NODE1.
            var target = new EndpointPair { LeftServerName = "NODE2", LeftVolumePath = "F", LeftMirrorRole = MirrorRole.Target, RightAddress = "192.0.2.11", RightVolumePath = "F" };
            var unjobbed = new Dictionary<string, List<EndpointPair>> { { "NODE1", new List<EndpointPair>() }, { "NODE2", new List<EndpointPair> { target } } };

            // With no matching source, the target pair is returned as it is.
            Assert.Equal(new[] { "NODE2 F" }, extractor.combineUnJobbedVolumes(unjobbed, alive).Select(p => p.LeftServerName + " " + p.LeftVolumePath));
            unjobbed["NODE1"].Add(new EndpointPair { LeftServerName = "NODE1", LeftVolumePath = "F", LeftMirrorRole = MirrorRole.Source, RightAddress = "192.0.2.12", RightVolumePath = "F" });
            // Once NODE1's matching source is listed, the two halves become one pair on NODE1 that
            // names NODE2 on the right, and the separate target entry is gone.
            Assert.Equal(new[] { "NODE1 F NODE2" }, extractor.combineUnJobbedVolumes(unjobbed, alive).Select(p => p.LeftServerName + " " + p.LeftVolumePath + " " + p.RightServerName));
        }
    }
}
