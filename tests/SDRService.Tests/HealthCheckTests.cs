/*
 * Runs the health-check program in process against state files written through Engine and checks
 * the text report it prints, section by section. It also checks that the shipped log4net
 * configuration drops repeated messages, and how DisplayUtils renders service and volume
 * information as HTML. RunHealthCheck redirects Console.Out, calls the program's non-public static
 * Main by reflection, and restores the console afterwards. Each test calls Engine.Use or UseSample
 * before any service call, so the engine reads that test's own state file.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using DorneVik.Model.DataReplication;
using DorneVik.Util;
using log4net;
using log4net.Config;
using Xunit;

namespace DorneVik.Tests
{
    /// <summary>H1 the health check's report, H3 its logging, H4 the HTML views of what the engine reports.</summary>
    public class HealthCheckTests
    {
        private static string RunHealthCheck()
        {
            // The real writer is kept so it can be put back once the captured report has been
            // read.
            TextWriter console = Console.Out;
            var output = new StringWriter();
            Console.SetOut(output);
            try
            {
                // Main is static and non-public, so it is found by name through reflection and
                // called with an empty argument array.
                Assembly.Load("DKHealthCheck").GetType("DKHealthCheck.DKHealthCheck")
                        .GetMethod("Main", BindingFlags.Static | BindingFlags.NonPublic).Invoke(null, new object[] { new string[0] });
            }
            finally
            {
                // This runs in finally, so even when Main throws, later tests do not write into
                // this test's StringWriter.
                Console.SetOut(console);
            }
            return output.ToString();
        }

        [Fact]
        public void HealthyMirrorsReportNothing()
        {
            Engine.UseSample();
            string report = RunHealthCheck();

            // On the healthy sample state, each of these six sections must print its own "No ...
            // detected." line.
            foreach (string section in new[] { "Split Brains", "Dangling Sources", "Dangling Targets", "Missing Mirrors", "Missing Volumes", "Communication Failures" })
            {
                Assert.Contains("No " + section + " detected.", report);
            }
            Assert.DoesNotContain("Local config Errors", report);
            // Carriage returns are removed first, so the check holds with either line-ending
            // convention; the report must end with "Done." followed by a blank line.
            Assert.EndsWith("Done.\n\n", report.Replace("\r", ""));
        }

        [Fact]
        public void EachFaultIsListedInItsSection()
        {
            Engine.Use(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "troubled-state.xml")));
            // With the troubled state, each fault must appear under its own header. The header
            // texts are matched character for character, including their double spaces.
            string report = RunHealthCheck().Replace("\r", "");

            Assert.Contains("Local config Errors ###\n############################\nMirror E's ‘Target’ is the wrong length for Type ‘mirrored’.", report);
            Assert.Contains("NODE1 error count exceeds the max error count.", report);
            Assert.Contains("must be handled manually, check DataKeeper GUI:\nNODE1; 192.0.2.11; E <= A => NODE2; 192.0.2.12; E\n", report);
            Assert.Contains("Dangling Sources #####\n############################\n\nNODE1; 192.0.2.11; F <= S => NODE2; 192.0.2.12; F\n", report);
            Assert.Contains("Dangling Targets #####\n############################\n\nNODE1; 192.0.2.11; G <= S => NODE2; 192.0.2.12; G\n", report);
            Assert.Contains("Missing  Mirrors #####\n############################\n\nNODE1; 192.0.2.11; H <= S => NODE2; 192.0.2.12; H\n", report);
            Assert.Contains("Missing  Volumes #####\n############################\n\nNODE3; 192.0.2.13; J\n", report);
            Assert.Contains("Comm. Failures  #####\n############################\n\nNODE4\n", report);
        }

        [Fact]
        public void ShippedLogConfigSuppressesRepeatedMessages()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            XmlConfigurator.Configure(new FileInfo(Path.Combine(dir, "DKHealthCheck.log4net.Config.xml")));
            ILog log = LogManager.GetLogger(typeof(HealthCheckTests));
            // A fresh GUID makes these messages unique, so lines left in the log file by earlier
            // runs cannot be counted.
            string marker = Guid.NewGuid().ToString();

            for (int i = 0; i < 3; i++)
            {
                log.Info("repeated " + marker);
            }
            log.Info("once " + marker);

            string logged;
            // FileShare.ReadWrite lets the test read the log while the configured appender may
            // still have it open for writing.
            using (var file = new FileStream(Path.Combine(dir, "DKHealthCheck.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                logged = new StreamReader(file).ReadToEnd();
            }
            // Three identical messages in a row must leave exactly one line. The different message
            // after them must still be written once.
            Assert.Single(Regex.Matches(logged, "repeated " + marker));
            Assert.Single(Regex.Matches(logged, "once " + marker));
        }

        [Fact]
        public void EngineInfoRendersAsHtmlWithItsLabels()
        {
            // ResyncSeconds in the sample is raised from 30 to 3600 before the resync starts; the
            // later assertions expect the mirror still in Resync with phase Initial.
            Engine.Use(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-state.xml")).Replace("ResyncSeconds=\"30\"", "ResyncSeconds=\"3600\""));
            var svc = Engine.Service();
            svc.resyncMirror("NODE1", "E", "192.0.2.12");

            string service = DisplayUtils.toHTML(svc.getServiceInfo("NODE1"));
            Assert.Contains("Service Version:</span></td><td>8.10.0</td>", service);
            Assert.Contains("Qualifying Volumes:", service);

            VolumeInfo volume = svc.getVolumeInfo("NODE1", "E");
            string html = DisplayUtils.toHTML(volume, true);
            Assert.Contains("Volume Root:</span></td><td>E</td>", html);
            Assert.Contains("Target Server:</span></td><td>192.0.2.12[E]</td>", html);
            Assert.Contains("Mirror State:</span></td><td>Resync</td>", html);
            Assert.Contains("ResyncPhase:</span></td><td>Initial</td>", html);
            // The expected dirty-block count is read from the same VolumeInfo that was rendered,
            // so the check does not depend on a fixed number.
            Assert.Contains("Dirty Blocks:</span></td><td>" + volume.TargetList[0].ResyncStatus.DirtyBlocks + "</td>", html);
        }
    }
}
