/*
 * Gives each test a private engine state file and a PowerShell session with the built module
 * loaded. The environment variable it sets is process-wide, so tests in this assembly run one at a
 * time; in parallel, one test's UseSample would repoint another's state mid-run.
 */
using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Management.Automation;
using DorneVik.DAO.Impl.DataReplication;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DKPwrShell.Tests
{
    /// <summary>
    /// Runs a command line as pwsh does, after Import-Module of the built module, on an engine state
    /// file of the test's own.
    /// </summary>
    internal static class Pwsh
    {
        /// <summary>
        /// With no from text the sample is copied unchanged; the check is needed because
        /// String.Replace throws on an empty search string.
        /// </summary>
        public static string UseSample(string from = "", string to = "")
        {
            string xml = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-state.xml"));
            string path = Path.Combine(Path.GetTempPath(), "dornevik-test-" + Guid.NewGuid() + ".xml");
            File.WriteAllText(path, from == "" ? xml : xml.Replace(from, to));
            // Everything this process reads afterwards takes its state path from this variable,
            // including the module's cmdlets and Service().
            Environment.SetEnvironmentVariable("DORNEVIK_ENGINE_STATE", path);
            return path;
        }

        public static PowerShell Run(string line, out Collection<PSObject> output)
        {
            PowerShell ps = PowerShell.Create();
            // The module is imported from the file holding the cmdlet types, so the build under
            // test is what runs; the import and the line share one script and so one session.
            ps.AddScript("Import-Module '" + typeof(NewJob).Assembly.Location + "'; " + line);
            output = ps.Invoke();
            // The session is returned so callers can read its Error, Warning and Verbose streams
            // after Invoke.
            return ps;
        }

        public static ClientLibrarySDRService Service()
        {
            // Tests use this to read back what a cmdlet left behind.
            return new ClientLibrarySDRService(new ClientLibEmServicePrototypeFactory());
        }
    }
}
