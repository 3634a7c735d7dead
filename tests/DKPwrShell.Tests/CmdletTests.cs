/*
 * Each test runs one cmdlet line through PowerShell on a fresh copy of the sample engine state,
 * then checks what came out on the output, error, warning or verbose stream. It also checks what
 * the client service reads back from that state afterwards. Pwsh.UseSample must come first in
 * every test: it points the process at a new state file, so earlier tests' changes never leak in.
 * Pwsh.Run then imports the built module and runs the line in the same session.
 */
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Management.Automation;
using DorneVik.Model.DataReplication;
using Xunit;
using Job = DorneVik.Model.DataReplication.Job;

namespace DKPwrShell.Tests
{
    /// <summary>P1-P6: each cmdlet run in PowerShell on the engine stand-in.</summary>
    public class CmdletTests
    {
        /// <summary>
        /// A job already in the sample state; the pair test shows it starts with one pair, ending
        /// on volume E with sync type A.
        /// </summary>
        private const string DataJob = "6c1f7a52-2d43-4b8e-9a51-0d7e3f1c9b20";

        [Fact]
        public void NewJobStoresTheJobUnderTheEnginesId()
        {
            Pwsh.UseSample();
            Collection<PSObject> output;
            // The volume letters are given in lower case and the sync type as a word; the pair
            // checked below must hold them upper-cased and as the one-letter code "A".
            Pwsh.Run("New-DataKeeperJob Logs '' NODE1 192.0.2.11 f NODE2 192.0.2.12 g async", out output);

            Job job = (Job)output.Single().BaseObject;
            // The job written to the output must carry the id it was stored under, so retrieving
            // that id from NODE1 yields an equal job.
            Assert.NotEqual("-new-", job.JobId);
            Assert.Equal(job, Pwsh.Service().retrieveJob("NODE1", job.JobId));
            EndpointPair pair = job.Volumes.Single().Endpoints.Single();
            Assert.Equal(new[] { "NODE1", "192.0.2.11", "F", "NODE2", "192.0.2.12", "G", "A" },
                         new[] { pair.LeftServerName, pair.LeftAddress, pair.LeftVolumePath, pair.RightServerName, pair.RightAddress, pair.RightVolumePath, pair.SyncType });
        }

        /// <summary>
        /// Every case fails in PowerShell's parameter binding, so the cmdlet body never runs.
        /// "disk" passes the new-job check, whose message lists Disk, but the pair and mirror
        /// cmdlets parse it into an enum that has no such value.
        /// </summary>
        [Theory]
        [InlineData("New-DataKeeperJob Logs '' NODE1 192.0.2.11 ff NODE2 192.0.2.12 F async", "-Node1Volume (ff) must be a single volume letter")]
        [InlineData("New-DataKeeperJob Logs '' NODE1 192.0.2.11 F NODE2 192.0.2.12 F batch", "-SyncType (batch) must be one of the following: Sync, Async, or Disk")]
        [InlineData("Add-DataKeeperJobPair " + DataJob + " NODE1 192.0.2.11 F NODE2 192.0.2.12 F disk", "Requested value 'disk' was not found.")]
        [InlineData("New-DataKeeperMirror 192.0.2.11 F 192.0.2.12 F disk", "Requested value 'disk' was not found.")]
        public void BadParametersAreRefusedBeforeTheEngineIsCalled(string line, string message)
        {
            string state = Pwsh.UseSample();
            // The state file's text is kept so the last assert can prove a refused call wrote
            // nothing.
            string before = File.ReadAllText(state);
            Collection<PSObject> output;
            PowerShell ps = Pwsh.Run(line, out output);

            // Single also fails the test if the line raised no error or more than one.
            ErrorRecord error = ps.Streams.Error.Single();
            Assert.IsType<ParameterBindingException>(error.Exception);
            Assert.Contains(message, error.Exception.Message);
            Assert.Empty(output);
            Assert.Equal(before, File.ReadAllText(state));
        }

        [Fact]
        public void AddJobPairAppendsASecondPair()
        {
            Pwsh.UseSample();
            Collection<PSObject> output;
            // Reading the job back from NODE2 rather than NODE1 shows the new pair is seen through
            // the job's other server too; the expected order proves the pair is appended after the
            // existing E pair, with "S" for sync.
            Pwsh.Run("Add-DataKeeperJobPair " + DataJob + " NODE1 192.0.2.11 F NODE2 192.0.2.12 F sync", out output);

            Job job = Pwsh.Service().retrieveJob("NODE2", DataJob);
            Assert.Equal(new[] { "E:A", "F:S" }, job.Volumes.Select(v => v.Endpoints[0].RightVolumePath + ":" + v.Endpoints[0].SyncType));
            Assert.Equal(2, ((Job)output.Single().BaseObject).Volumes.Count);
        }

        [Fact]
        public void RemoveJobSavesTheJobEmptiedSoTheEngineDropsIt()
        {
            Pwsh.UseSample();
            Collection<PSObject> output;
            // The output still carries the job, now with no volumes; afterwards a lookup of its id
            // fails with FileNotFoundException.
            Pwsh.Run("Remove-DataKeeperJob " + DataJob + " NODE1", out output);

            Assert.Empty(((Job)output.Single().BaseObject).Volumes);
            Assert.Throws<FileNotFoundException>(() => Pwsh.Service().retrieveJob("NODE1", DataJob));
        }

        [Fact]
        public void NewMirrorMakesSourceAndTarget()
        {
            Pwsh.UseSample();
            Collection<PSObject> output;
            Pwsh.Run("New-DataKeeperMirror 192.0.2.11 f 192.0.2.12 g Async", out output);

            Assert.Equal(0u, output.Single().BaseObject);
            VolumeInfo source = Pwsh.Service().getVolumeInfo("NODE1", "F");
            Assert.Equal(MirrorRole.Source, source.MirrorRole);
            // The source's target keeps the address the mirror was made with, not NODE2's name,
            // and the letter upper-cased.
            Assert.Equal("192.0.2.12 G", source.TargetList.Single().TargetSystem + " " + source.TargetList.Single().TargetVolume);
            Assert.Equal(MirrorRole.Target, Pwsh.Service().getVolumeInfo("NODE2", "G").MirrorRole);
        }

        [Fact]
        public void RemoveMirrorWithoutTargetLeavesBothVolumesWithNoRole()
        {
            Pwsh.UseSample();
            Collection<PSObject> output;
            // Only the source is named; the sample's E mirror runs from NODE1 to NODE2, and both
            // ends must lose their role.
            Pwsh.Run("Remove-DataKeeperMirror 192.0.2.11 E", out output);

            Assert.Equal(0u, output.Single().BaseObject);
            Assert.Equal(MirrorRole.None, Pwsh.Service().getVolumeInfo("NODE1", "E").MirrorRole);
            Assert.Equal(MirrorRole.None, Pwsh.Service().getVolumeInfo("NODE2", "E").MirrorRole);
        }

        [Fact]
        public void GetVolumeInfoWritesTheVolumeAndItsVerboseLine()
        {
            Pwsh.UseSample();
            Collection<PSObject> output;
            // The letter is accepted in lower case and followed by a colon.
            PowerShell ps = Pwsh.Run("Get-DataKeeperVolumeInfo 192.0.2.12 e: -Verbose", out output);

            Assert.Equal(MirrorRole.Target, ((VolumeInfo)output.Single().BaseObject).MirrorRole);
            // On a target the line names the source first.
            Assert.Equal("E: 2 192.0.2.11 NODE2 1", ps.Streams.Verbose.Single().Message);
        }

        [Fact]
        public void GetVolumeInfoWarnsWhenTheServiceCannotAnswer()
        {
            // The replace marks NODE2 as down, so it answers no call while its volumes stay in the
            // state.
            Pwsh.UseSample("<Server Name=\"NODE2\"", "<Server Name=\"NODE2\" Reachable=\"false\"");
            Collection<PSObject> output;
            // One script, two lines: an unknown server and an unreachable one. Both must end as
            // warnings, with distinct error codes, and neither may write an error or any output.
            PowerShell ps = Pwsh.Run("Get-DataKeeperVolumeInfo NOWHERE E; Get-DataKeeperVolumeInfo NODE2 E", out output);

            Assert.Equal(new[] { "Failed to open a connection to NOWHERE (error_code = 53)", "E: 0 NODE2 0: Failed to open a connection to NODE2 (error_code = 1722)" },
                         ps.Streams.Warning.Select(w => w.Message));
            Assert.Empty(ps.Streams.Error);
            Assert.Empty(output);
        }
    }
}
