/*
 * Builds a two-node engine state from TwoNodes for each case, points the engine at it with
 * Engine.Use, and runs StatusParser.parseJobsForStates. Each test then checks which error list, or
 * which mirror-state count, each pair of the job lands in. Parse is the single path from a test's
 * inputs to the parser's MirrorStateData.
 */
using System.Collections.Generic;
using System.Linq;
using DorneVik.DAO.DataReplication;
using DorneVik.DAO.Impl.DataReplication;
using DorneVik.Model.DataReplication;
using log4net;
using StatusParser;
using Xunit;

namespace DorneVik.Tests
{
    /// <summary>The StatusParser's classification of the pairs of the local server's jobs.</summary>
    public class StatusParserTests
    {
        /// <summary>
        /// {0} is the attribute value given to both volumes, {1} and {2} are NODE1's role and
        /// target element, {3} and {4} are NODE2's, and {5} is the job endpoint's sync type.
        /// </summary>
        private const string TwoNodes = @"<Engine>
  <Server Name='NODE1' Local='true'><Address>192.0.2.11/24</Address>
    <Volume Letter='E' Size='1000000' Attributes='{0}' Role='{1}'>{2}</Volume></Server>
  <Server Name='NODE2'><Address>192.0.2.12/24</Address>
    <Volume Letter='E' Size='1000000' Attributes='{0}' Role='{3}'>{4}</Volume></Server>
  <Job Id='j1' Name='J'><Server>NODE1</Server>
    <Endpoint LeftServerName='NODE1' LeftAddress='192.0.2.11' LeftVolumePath='E' RightServerName='NODE2' RightAddress='192.0.2.12' RightVolumePath='E' SyncType='{5}' /></Job>
</Engine>";

        private static MirrorStateData Parse(uint attributes, string leftRole, string leftTarget, string rightRole, string rightTarget, string syncType)
        {
            Engine.Use(string.Format(TwoNodes, attributes, leftRole, leftTarget, rightRole, rightTarget, syncType));
            // A new service and parser are built on each call, after the state file for this case
            // has been written. "Localhost" is passed, and NODE1 is the server the state marks as
            // local.
            return new StatusParser.StatusParser(Engine.Service(), LogManager.GetLogger(typeof(StatusParserTests))).parseJobsForStates("Localhost");
        }

        private static string To(string address, string state)
        {
            // Builds one Sync-type target element for volume E pointing at the given address, with
            // the given mirror state.
            return "<Target System='" + address + "' Volume='E' State='" + state + "' Type='Sync' />";
        }

        [Fact]
        public void SourcesAtBothEndsAreOneSplitBrainNotDangling()
        {
            // Both ends are Source and each points at the other, so the pair must come out as one
            // split brain rather than as a dangling source.
            MirrorStateData data = Parse(0x80, "Source", To("192.0.2.12", "Paused"), "Source", To("192.0.2.11", "Paused"), "S");

            Pair pair = data.errors[ErrorType.SplitBrain].Single();
            Assert.True(pair.Left.isWSFCProtected && pair.Right.isWSFCProtected);
            Assert.Empty(data.errors[ErrorType.DanglingSource]);
            // Each active source counts the pair under its state.
            Assert.Equal(2, data.mirroring_states[MirrorState.Paused].Count);
        }

        [Fact]
        public void HealthyMirrorIsCountedUnderItsStateOnly()
        {
            // A Source end and a Target end pointing at each other form a consistent pair. With
            // state Broken it is counted once under Broken and adds no error.
            MirrorStateData data = Parse(0, "Source", To("192.0.2.12", "Broken"), "Target", To("192.0.2.11", "Broken"), "S");

            Assert.Single(data.mirroring_states[MirrorState.Broken]);
            Assert.All(data.errors.Values, list => Assert.Empty(list));
        }

        [Fact]
        public void SharedDiskWithNoRoleIsAMissingMirrorAtEachEnd()
        {
            // With these attributes, roles None and no targets, each server's volume is reported
            // as a half pair: Left is set and Right is null, listed in the order NODE1, NODE2.
            MirrorStateData data = Parse(0x100, "None", "", "None", "", "D");

            Assert.Equal(new[] { "NODE1", "NODE2" }, data.errors[ErrorType.MissingMirror].Select(p => p.Left.ServerName));
            Assert.All(data.errors[ErrorType.MissingMirror], p => Assert.Null(p.Right));
        }

        [Fact]
        public void HalfPairsHashAndMatchOnlyTheirOwnVolume()
        {
            List<Pair> halves = Parse(0x100, "None", "", "None", "", "D").errors[ErrorType.MissingMirror];

            // The two halves come from different servers, so a HashSet keeps both. LooselyContains
            // matches a half's own Left endpoint only.
            Assert.Equal(2, new HashSet<Pair>(halves).Count);
            Assert.True(halves[0].LooselyContains(halves[0].Left));
            Assert.False(halves[0].LooselyContains(halves[1].Left));
        }

        [Fact]
        public void SharedDiskWithARoleAndNoMirrorBetweenSharedVolumesIsFine()
        {
            // The same attributes with Source and Target roles give no error, even though neither
            // volume has a target element.
            MirrorStateData data = Parse(0x100, "Source", "", "Target", "", "D");

            Assert.All(data.errors.Values, list => Assert.Empty(list));
        }

        [Fact]
        public void EachParserQueriesTheServiceItWasGiven()
        {
            Engine.UseSample();
            ILog log = LogManager.GetLogger(typeof(StatusParserTests));
            var parser = new StatusParser.StatusParser(Engine.Service(), log);
            // A second parser over a factory that hands out null is built after the first. The
            // first must still report the sample's single pair in Mirror state.
            new StatusParser.StatusParser(new ClientLibrarySDRService(new NoEngine()), log);

            Assert.Single(parser.parseJobsForStates("Localhost").mirroring_states[MirrorState.Mirror]);
        }

        /// <summary>Hands out no engine client, so every call through it fails.</summary>
        private class NoEngine : EmServiceFactory
        {
            /// <summary>
            /// Returns null as the engine client, so nothing can be reached through this factory.
            /// </summary>
            public SDRClient.EmService GetInstance()
            {
                return null;
            }
        }
    }
}
