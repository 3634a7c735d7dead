/*
 * Checks the rules behind replication jobs by building small in-memory volumes, mirrors and
 * endpoint pairs and passing them to StateRollerUpper, RelationshipUtils and the Simulated types.
 * The tests read results back through helpers: Names turns a ConnectionPair into a server-name
 * key, Rel wraps one endpoint pair as a job volume, and Status rolls up a list of mirror states.
 * The tests share no state, so they can run in any order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DorneVik.DataKeeper.SDR;
using DorneVik.Model.DataReplication;
using Xunit;

namespace DorneVik.DataKeeper.Tests
{
    /// <summary>The rules the jobs rest on: status roll-up and which relationships a change needs.</summary>
    public class RuleTests
    {
        /// <summary>
        /// Every volume built here has the same path "E" and differs only by its server, so server
        /// names alone identify the endpoints in the assertions.
        /// </summary>
        private static Volume Vol(string server)
        {
            return new Volume(null, "E", "E", 0) { Server = new Server(server, server, null) };
        }

        private static string Names(ConnectionPair p)
        {
            // The two names are sorted so a pair reads the same whichever side comes first:
            // volumes on T and A give "A-T". Shared-disk pairs get a " D" suffix, as in "A-B D".
            return String.Join("-", new[] { p.FirstVolume.Server.Name, p.SecondVolume.Server.Name }.OrderBy(n => n)) + (p.IsSharedDisk ? " D" : "");
        }

        private static JobVolume Rel(string left, string right, string syncType)
        {
            // Server name and address are the same string, so the removal test can read the server
            // names straight off the first endpoint.
            EndpointPair pair = new EndpointPair { LeftServerName = left, LeftAddress = left, LeftVolumePath = "E", RightServerName = right, RightAddress = right, RightVolumePath = "E", SyncType = syncType };
            return new JobVolume(0, new List<EndpointPair> { pair });
        }

        private static MirrorContainerStatus Status(params MirrorState[] states)
        {
            // Each state is wrapped in a bare mirror and cast to IMirror, which selects the mirror
            // overload of the roll-up. An empty argument list rolls up no mirrors.
            return StateRollerUpper.CalculateMirrorContainerStatus(states.Select(s => (IMirror)new Mirror(null, null, null, null, null, null) { State = s }));
        }

        [Fact]
        public void StatusRollsUpByPrecedence()
        {
            // The checks go down the precedence. No mirror at all, or any None state, outranks
            // even Broken. Broken comes next, then Paused, ResyncPending and Resyncing, and only
            // all-Active gives Mirroring.
            Assert.Equal(MirrorContainerStatus.MissingMirror, Status());
            Assert.Equal(MirrorContainerStatus.MissingMirror, Status(MirrorState.Active, MirrorState.None, MirrorState.Broken));
            Assert.Equal(MirrorContainerStatus.Broken, Status(MirrorState.Paused, MirrorState.Broken));
            Assert.Equal(MirrorContainerStatus.Paused, Status(MirrorState.ResyncPending, MirrorState.Paused));
            Assert.Equal(MirrorContainerStatus.ResyncPending, Status(MirrorState.Resyncing, MirrorState.ResyncPending));
            Assert.Equal(MirrorContainerStatus.Resyncing, Status(MirrorState.Active, MirrorState.Resyncing));
            Assert.Equal(MirrorContainerStatus.Mirroring, Status(MirrorState.Active));

            Volume shared = Vol("B");
            shared.Status = MirrorContainerStatus.SharedWithNoMirror;
            // Volumes roll up as well: one shared volume with no mirror makes the whole set
            // SharedWithNoMirror.
            Assert.Equal(MirrorContainerStatus.SharedWithNoMirror, StateRollerUpper.CalculateMirrorContainerStatus(new IVolume[] { Vol("A"), shared }));
        }

        [Fact]
        public void ResyncEtaComesOnlyFromFallingRemainingBytes()
        {
            Mirror mirror = new Mirror(null, null, null, null, null, null) { ResyncBytesRemaining = 1000 };
            // A first count has no earlier count to compare with, and a rise from 1000 to 2000
            // bytes is not a fall, so the estimate stays at zero both times.
            Assert.Equal(0f, mirror.ResyncEstimatedTimeRemaining);
            mirror.ResyncBytesRemaining = 2000;
            Assert.Equal(0f, mirror.ResyncEstimatedTimeRemaining);
        }

        [Fact]
        public void SimulatedMirrorAndVolumesKeepTheirEndpoints()
        {
            Simulated.Server server = new Simulated.Server("S");
            Simulated.Volume w = new Simulated.Volume("W") { Path = "W" }, x = new Simulated.Volume("X") { Path = "X" };
            server.AddVolume(w);
            server.AddVolume(x);
            Assert.Equal("W", w.Path);
            Assert.False(w.Matches(x));

            NetworkConnection wConnection = new NetworkConnection("192.0.2.1"), xConnection = new NetworkConnection("192.0.2.2");
            Simulated.Mirror mirror = new Simulated.Mirror(null, null, w, wConnection, x, xConnection);
            // Reverse swaps the source and target volumes together with their connections.
            mirror.Reverse();
            Assert.Same(x, mirror.Source);
            Assert.Same(xConnection, mirror.SourceNetworkConnection);
            Assert.Same(wConnection, mirror.TargetNetworkConnection);
        }

        [Fact]
        public void SharedSourcesAndTargetsNeedEverySourceToEveryTarget()
        {
            Volume a = Vol("A"), b = Vol("B"), t = Vol("T"), u = Vol("U");
            ConnectionPair primary = new ConnectionPair(a, new NetworkConnection("192.0.2.1"), t, new NetworkConnection("192.0.2.20"), true);
            List<ConnectionPair> sources = new List<ConnectionPair> { new ConnectionPair(a, null, b, new NetworkConnection("192.0.2.2"), true, true) };
            List<ConnectionPair> targets = new List<ConnectionPair> { new ConnectionPair(t, null, u, new NetworkConnection("192.0.2.21"), true, true) };

            // The primary mirror runs from A to T, A shares a disk with B, and T shares a disk
            // with U.
            List<ConnectionPair> needed = RelationshipUtils.GetAllRequiredRelationships(primary, sources, targets);

            // The primary A-T is not returned. The result is both shared links plus every other
            // pair from a source side (A, B) to a target side (T, U).
            Assert.Equal(new[] { "A-B D", "A-U", "B-T", "B-U", "T-U D" }, needed.Select(Names).OrderBy(n => n));
            ConnectionPair bu = needed.Single(p => Names(p) == "B-U");
            // A new pair takes each endpoint's address from the shared pair that brought it in,
            // here B's and U's.
            Assert.Equal(new[] { "192.0.2.2", "192.0.2.21" }, new[] { bu.FirstConnection.IPAddress.ToString(), bu.SecondConnection.IPAddress.ToString() });
            Assert.True(needed.Where(p => !p.IsSharedDisk).All(p => p.IsAsynchronous));
        }

        [Fact]
        public void RemovingAMirrorTakesItsTargetsSharedLinksButKeepsASourceStillMirroring()
        {
            List<JobVolume> job = new List<JobVolume> { Rel("A", "T", "A"), Rel("T", "U", "D"), Rel("A", "U", "A"), Rel("B", "U", "A"), Rel("A", "B", "D"), Rel("A", "V", "A") };
            IMirror mirror = new MirrorAdapter(null, Vol("A"), null, Vol("T"), null);

            // Removing the A-to-T mirror takes its own relationship, the target's shared link T-U
            // and, in this job, every link into U. A-B stays because A still mirrors to V.
            List<JobVolume> removed = RelationshipUtils.GetAllRelationshipsToRemove(job, mirror).ToList();

            Assert.Equal(new[] { "A-T", "A-U", "B-U", "T-U" }, removed.Select(jv => jv.Endpoints[0].LeftServerName + "-" + jv.Endpoints[0].RightServerName).OrderBy(n => n));
            // Without the other mirror A-V, the source's shared link A-B goes as well.
            Assert.Equal(5, RelationshipUtils.GetAllRelationshipsToRemove(job.Take(5).ToList(), mirror).Count());
        }
    }
}
