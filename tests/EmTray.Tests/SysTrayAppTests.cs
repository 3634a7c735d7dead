/*
 * Drives the tray app through TrayTest's helpers: each test writes an engine state, starts the app
 * on its own UI thread, and then waits for the worker's poll to set the tooltip and icon, or
 * clicks menu items and answers their dialogs. Engine may be called again while the app runs, and
 * the next poll picks up the new state. The refresh rate is stored in the user key in milliseconds
 * and shown in seconds. The update status is stored in the machine key as "True" or "False".
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using DorneVik.Model.DataReplication;
using Microsoft.Win32;
using Xunit;

namespace EmTray.Tests
{
    /// <summary>T1..T6 of the tray monitor, then the display-state and refresh-rate rules they rest on.</summary>
    public class SysTrayAppTests : TrayTest
    {
        private const string LocalErrors = "Show Local Configuration Errors";
        /// <summary>
        /// One mirror on volume E, with NODE1 as the local source and NODE2 as the target; every
        /// other state here is derived from it by text replacement.
        /// </summary>
        private static readonly string Healthy = Mirrors("Mirror");
        /// <summary>
        /// Turning NODE2's Target role into Source leaves both ends claiming Source for the same
        /// volume.
        /// </summary>
        private static readonly string SplitBrain = Healthy.Replace("Role='Target'", "Role='Source'");

        /// <summary>
        /// Puts a ConfigError with NODE1 as its argument right after NODE1's Address element, so
        /// the error belongs to the local server that Mirrors writes first.
        /// </summary>
        private static string WithConfigError(string xml)
        {
            return xml.Replace("<Address>192.0.2.11/24</Address>", "<Address>192.0.2.11/24</Address><ConfigError Type='5'><Arg>NODE1</Arg></ConfigError>");
        }

        [Fact]
        public void T1_PollShowsTheFirstConditionInPrecedence()
        {
            // Configuration errors and a split brain are both present here, so the configuration
            // errors must win on their own.
            Engine(WithConfigError(SplitBrain));
            SysTrayApp app = Start();
            Shows(app, "Show Datakeeper Configuration Errors", "ICON_DK_ERROR");
            // The local-errors item is enabled only while a configuration error is shown, and it
            // turns disabled again at the next step.
            Assert.True(Item(app, LocalErrors).Enabled);

            Engine(SplitBrain);
            Shows(app, "1 [CLUSTERNAME] and [PARTNERNAME] have split.", "ICON_DK_ERROR");
            Assert.False(Item(app, LocalErrors).Enabled);

            // Adding this attribute to every volume changes both the split wording and the icon,
            // so the icon for a split depends on the volume attributes.
            Engine(SplitBrain.Replace("Role=", "Attributes='128' Role="));
            Shows(app, "1 Both [CLUSTERNAME] and [PARTNERNAME] have split.", "ICON_DK_EXCLAIM");

            // With the target volume offline, NODE1's source counts as one missing volume.
            Engine(Healthy.Replace("Role='Target'", "Role='Target' Online='false'"));
            Shows(app, "Error Count: [ERRORCOUNT]\nmissing volumes : 1\n", "ICON_DK_ERROR");

            // NODE2 loses its role and its Target element, so NODE1's source has no partner and is
            // counted as one dangling source.
            Engine(Healthy.Replace("Role='Target'", "Role='None'").Replace("<Target System='192.0.2.11' Volume='E' State='Mirror' />", ""));
            Shows(app, "Error Count: [ERRORCOUNT]\nDanglingSources : 1\n", "ICON_DK_ERROR");

            Engine(Healthy);
            Shows(app, "State Counts:\nMirror : 1\n", "ICON_DK_NORMAL");
        }

        [Fact]
        public void T1_UnreadableLocalServerShowsTheErrorCutToATooltip()
        {
            // Marking the local server unreachable gives an error message longer than a tooltip
            // may hold.
            Engine(Healthy.Replace("Local='true'", "Local='true' Reachable='false'"));
            SysTrayApp app = Start();
            Shows(app, "was unable to detect any mirrors on your cluster, please check ", "ICON_DK_ERROR");
            // The tooltip is cut to 63 characters, so the assertion above checks only a prefix.
            Assert.Equal(63, Icon(app).Text.Length);
        }

        [Fact]
        public void T2_LocalErrorsAreShownOrNoneIsSaid()
        {
            Engine(WithConfigError(Healthy));
            SysTrayApp app = Start();
            Shows(app, "Show Datakeeper Configuration Errors", "ICON_DK_ERROR");
            // A message box shows the error text; Answer records its text and closes it, so the
            // empty answer is never typed.
            Assert.Equal(new[] { "NODE1 error count exceeds the max error count. Please check the service is running and reload mirrors and volumes.\n\n" },
                         Answer(app, LocalErrors, ""));

            Engine(Healthy);
            Shows(app, "State Counts:", "ICON_DK_NORMAL");
            Assert.Equal(new[] { "No Errors Found!" }, Answer(app, LocalErrors, ""));
        }

        [Fact]
        public void T3_RefreshRateIsAskedInSecondsUntilValidThenStoredAndUsed()
        {
            Engine(Healthy);
            SysTrayApp app = Start();

            // The prompt comes back after an empty and a non-numeric answer, each time with the error balloon.
            Assert.Equal(new[] { "0.5", "0.5", "0.5" }, Answer(app, "Set Refresh Rate", "", "abc", "2.5"));
            Assert.Equal("To set emtray refresh rate", Icon(app).BalloonTipText);
            Assert.Equal(2500, Registry.GetValue(UserKey, "RefreshRate", null));
            // The stored value is also loaded into the running worker's interval, with no restart.
            Assert.Equal(2500, Get<int>(app, "_refreshMirrorStateInterval"));
        }

        [Fact]
        public void T4_DisableStopsUpdatesAndIsRememberedAcrossARestart()
        {
            Engine(Healthy);
            SysTrayApp app = Start();
            Shows(app, "State Counts:", "ICON_DK_NORMAL");
            Click(app, "Disable");
            // The disabled state is saved at machine level as the string "False".
            Assert.Equal("False", Registry.GetValue(MachineKey, "NotificationIconUpdateStatus", null));

            Engine(Mirrors("Broken"));
            // Waits 1.5 s, three polls at 500 ms, and checks that the Broken state still does not
            // reach the tooltip or icon.
            Thread.Sleep(1500);
            Shows(app, "DataKeeper", "ICON_DK_DISABLED");
            Exit(app);

            SysTrayApp again = Start();
            // After a restart the saved status decides which of the two items is visible.
            Assert.True(Item(again, "Enable").Visible);
            Assert.False(Item(again, "Disable").Visible);
            Shows(again, "DataKeeper", "ICON_DK_DISABLED");
            Click(again, "Enable");
            Assert.Equal("True", Registry.GetValue(MachineKey, "NotificationIconUpdateStatus", null));
            // Enabling resumes polling, and the next poll shows the Broken mirror that was written
            // while updates were off.
            Shows(again, "State Counts:\nBroken : 1\n", "ICON_DK_ERROR");
        }

        [Fact]
        public void T5_LaunchersStartWhatTheyFindUnderExtmirrbaseOrSayWhatIsMissing()
        {
            // Uses a fresh temporary home, so no launcher target exists at first, apart from the
            // empty DKTools folder.
            string home = Path.Combine(Path.GetTempPath(), "emtray-home-" + Guid.NewGuid());
            Directory.CreateDirectory(Path.Combine(home, "DKTools"));
            Environment.SetEnvironmentVariable("extmirrbase", home);
            Engine(Healthy);
            SysTrayApp app = Start();

            var missing = new Dictionary<string, string> {
                { "Launch [display_name]", @"\DataKeeper.msc" }, { "Launch License Manager", @"\SLicMgr.exe" },
                { "Launch Health Check", @"\DKTools\DKHealthCheck.exe" }, { "Gather Support Logs", @"\Support\dksupport.cmd" } };
            foreach (KeyValuePair<string, string> launcher in missing)
            {
                Click(app, launcher.Key);
                // Each failure balloon joins the home path and the expected relative path, cut to
                // 80 characters by the same truncate helper the app uses.
                Assert.Equal(EmTrayUtilities.truncate("Failed to locate file at \n" + home + launcher.Value, 80), Icon(app).BalloonTipText);
            }

            // The licence manager found is started; the health check is found, but cmd.exe, which runs
            // it in a console, is a Windows program this machine lacks.
            string started = Path.Combine(home, "started");
            // The fake licence manager is a shell script that creates a marker file, so the test
            // can see that it ran.
            File.WriteAllText(Path.Combine(home, "SLicMgr.exe"), "#!/bin/sh\ntouch '" + started + "'\n");
            Process.Start("chmod", "+x " + Path.Combine(home, "SLicMgr.exe")).WaitForExit();
            Click(app, "Launch License Manager");
            // Polls for up to 50 × 100 ms = 5 s for the marker, since the launch does not wait for
            // the process.
            for (int i = 0; i < 50 && !File.Exists(started); i++)
            {
                Thread.Sleep(100);
            }
            Assert.True(File.Exists(started));

            File.WriteAllText(Path.Combine(home, "DKTools", "DKHealthCheck.exe"), "");
            Click(app, "Launch Health Check");
            // The balloon expected here is the text for a failed console launch.
            Assert.Equal("To gather support logs script", Icon(app).BalloonTipText);
        }

        [Fact]
        public void T6_ExitEndsTheWorkerAndTheProgram()
        {
            Engine(Healthy);
            SysTrayApp app = Start();
            // The worker thread is read by reflection, so it can still be checked after the app
            // has exited.
            Thread worker = Get<Thread>(app, "_mirrorStateUpdateThread");
            Assert.True(worker.IsAlive);

            Assert.True(Exit(app));
            // Exit has already joined the UI thread, and the worker must be dead by that point as
            // well.
            Assert.False(worker.IsAlive);
        }

        [Fact]
        public void EveryStateTheParserCountsLightsItsLevel()
        {
            Engine(Healthy);
            // _dispStateDefs maps each display level to the mirror states it covers.
            IDictionary levels = Get<IDictionary>(Start(), "_dispStateDefs");

            var expected = new Dictionary<string, MirrorState[]> {
                { "normal", new[] { MirrorState.Mirror } },
                { "resync", new[] { MirrorState.Resync, MirrorState.Paused } },
                { "attention", new[] { MirrorState.ResyncPending } },
                { "error", new[] { MirrorState.Broken, MirrorState.Invalid } } };
            // The keys are turned into strings and the values into arrays, so the map can be
            // compared with plain values.
            Assert.Equal(expected, levels.Keys.Cast<object>().ToDictionary(k => k.ToString(), k => ((IEnumerable<MirrorState>)levels[k]).ToArray()));
        }

        [Fact]
        public void IconTakesTheMostSevereLevelAmongTheMirrors()
        {
            // The most severe state here is ResyncPending, so the attention icon wins over Paused
            // and Mirror.
            Engine(Mirrors("Mirror", "Paused", "ResyncPending"));
            SysTrayApp app = Start();
            Shows(app, "State Counts:\nMirror : 1\nPaused : 1\nResyncPending : 1\n", "ICON_DK_EXCLAIM");

            Engine(Mirrors("Mirror", "Resync"));
            Shows(app, "State Counts:\nMirror : 1\nResync : 1\n", "ICON_DK_RESYNC");

            Engine(Mirrors("Resync", "Broken", "Mirror"));
            // The counts come out as Mirror, Resync, Broken even though the mirrors were given as
            // Resync, Broken, Mirror, so the tooltip's order does not follow the input. Broken
            // lights the error icon.
            Shows(app, "State Counts:\nMirror : 1\nResync : 1\nBroken : 1\n", "ICON_DK_ERROR");

            Engine(Mirrors());
            // With no mirrors at all, the tooltip says so but the icon stays normal.
            Shows(app, "State Counts:\nFailed to detect any mirrors.", "ICON_DK_NORMAL");
        }

        [Fact]
        public void RefreshRateDefaultsWhenUnsetAndNeverGoesBelowTheMinimum()
        {
            // Deletes the 500 ms value that the base class set, so the app must write its own
            // default.
            RemoveRefreshRate();
            Engine(Healthy);
            SysTrayApp app = Start();
            Assert.Equal(1500, Registry.GetValue(UserKey, "RefreshRate", null));

            // The prompt shows the 1500 ms default as "1.5". The answer 0.1, which is 100 ms, is
            // raised to the 500 ms minimum.
            Assert.Equal(new[] { "1.5" }, Answer(app, "Set Refresh Rate", "0.1"));
            Assert.Equal(500, Registry.GetValue(UserKey, "RefreshRate", null));
        }
    }
}
