using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using DorneVik.DAO.Impl.DataReplication;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace EmTray.Tests
{
    /// <summary>
    /// Starts SysTrayApp as EmTrayEntryClass does, on an engine state file and registry values of the
    /// test's own (the registry values found before are put back afterwards), and works its menu and
    /// dialogs as a user would.
    /// </summary>
    public abstract class TrayTest : IDisposable
    {
        protected const string UserKey = @"HKEY_CURRENT_USER\Software\TORRITOR Technology Corp.\SIOS DataKeeper\Notification Icon";
        protected const string MachineKey = @"HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\ExtMirr\Parameters";
        private readonly object savedRate = Registry.GetValue(UserKey, "RefreshRate", null);
        private readonly object savedStatus = Registry.GetValue(MachineKey, "NotificationIconUpdateStatus", null);
        protected readonly Dictionary<SysTrayApp, Thread> started = new Dictionary<SysTrayApp, Thread>();
        private static readonly Dictionary<SysTrayApp, Control> pumps = new Dictionary<SysTrayApp, Control>();

        protected TrayTest()
        {
            Registry.SetValue(UserKey, "RefreshRate", 500, RegistryValueKind.DWord);
            Registry.SetValue(MachineKey, "NotificationIconUpdateStatus", "True");
        }

        public void Dispose()
        {
            foreach (SysTrayApp app in started.Keys.Where(a => started[a].IsAlive))
            {
                Exit(app);
            }
            Put(UserKey, "RefreshRate", savedRate);
            Put(MachineKey, "NotificationIconUpdateStatus", savedStatus);
        }

        private static void Put(string key, string name, object value)
        {
            if (value != null)
            {
                Registry.SetValue(key, name, value);
                return;
            }
            RegistryKey root = key.StartsWith("HKEY_CURRENT_USER") ? Registry.CurrentUser : Registry.LocalMachine;
            using (RegistryKey sub = root.OpenSubKey(key.Substring(key.IndexOf('\\') + 1), true))
            {
                sub?.DeleteValue(name, false);
            }
        }

        protected static void RemoveRefreshRate()
        {
            Put(UserKey, "RefreshRate", null);
        }

        /// <summary>NODE1 (this machine) mirrors one volume to NODE2 in each state given, all in one job.</summary>
        protected static string Mirrors(params string[] states)
        {
            string node1 = "", node2 = "", endpoints = "";
            for (int i = 0; i < states.Length; i++)
            {
                char v = (char)('E' + i);
                node1 += "<Volume Letter='" + v + "' Role='Source'><Target System='192.0.2.12' Volume='" + v + "' State='" + states[i] + "' /></Volume>";
                node2 += "<Volume Letter='" + v + "' Role='Target'><Target System='192.0.2.11' Volume='" + v + "' State='" + states[i] + "' /></Volume>";
                endpoints += "<Endpoint LeftServerName='NODE1' LeftAddress='192.0.2.11' LeftVolumePath='" + v + "' RightServerName='NODE2' RightAddress='192.0.2.12' RightVolumePath='" + v + "' SyncType='A' />";
            }
            return "<Engine><Server Name='NODE1' Local='true'><Address>192.0.2.11/24</Address>" + node1 + "</Server>" +
                   "<Server Name='NODE2'><Address>192.0.2.12/24</Address>" + node2 + "</Server>" +
                   "<Job Id='j1' Name='Data'><Server>NODE1</Server><Server>NODE2</Server>" + endpoints + "</Job></Engine>";
        }

        /// <summary>Points the engine at a new state file holding the given state.</summary>
        protected static void Engine(string xml)
        {
            string path = Path.Combine(Path.GetTempPath(), "emtray-test-" + Guid.NewGuid() + ".xml");
            File.WriteAllText(path, xml);
            Environment.SetEnvironmentVariable("DORNEVIK_ENGINE_STATE", path);
        }

        /// <summary>Runs the tray app on a UI thread of its own, as Main runs it.</summary>
        protected SysTrayApp Start()
        {
            SysTrayApp app = null;
            Control pump = null;
            var loaded = new ManualResetEvent(false);
            var ui = new Thread(() =>
            {
                pump = new Control();
                pump.CreateControl();
                app = new SysTrayApp(new ClientLibrarySDRService(new ClientLibEmServicePrototypeFactory()));
                app.Load += (s, e) => loaded.Set();
                Application.Run(app);
            });
            ui.IsBackground = true;
            ui.Start();
            Assert.True(loaded.WaitOne(60000));
            started[app] = ui;
            pumps[app] = pump;
            for (int i = 0; i < 100 && Icon(app).Text == "Update Pending..."; i++)
            {
                Thread.Sleep(100);
            }
            return app;
        }

        /// <summary>
        /// Clicks Exit once the window's pending paints are done (Mono loops on a paint that reaches
        /// a form disposed by Application.Exit); returns whether the app's UI thread ended.
        /// </summary>
        protected bool Exit(SysTrayApp app)
        {
            for (int i = 0; i < 5; i++)
            {
                Thread.Sleep(100);
                OnUi(app, Application.DoEvents);
            }
            Click(app, "Exit");
            return started[app].Join(10000);
        }

        /// <summary>Runs the action on the app's UI thread (Mono's WinForms marshals to one thread per window).</summary>
        private static void OnUi(SysTrayApp app, Action action)
        {
            pumps[app].Invoke(action);
        }

        /// <summary>Clicks the menu item on the app's UI thread; waits for the handler to return.</summary>
        protected static void Click(SysTrayApp app, string text)
        {
            OnUi(app, Item(app, text).PerformClick);
        }

        protected static T Get<T>(SysTrayApp app, string field)
        {
            return (T)typeof(SysTrayApp).GetField(field, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(app);
        }

        protected static NotifyIcon Icon(SysTrayApp app)
        {
            return Get<NotifyIcon>(app, "_trayIcon");
        }

        protected static MenuItem Item(SysTrayApp app, string text)
        {
            return Icon(app).ContextMenu.MenuItems.Cast<MenuItem>().Single(m => m.Text == text);
        }

        /// <summary>Waits for the worker's poll to show the given tooltip start and icon (ICON_DK_...).</summary>
        protected static void Shows(SysTrayApp app, string tooltip, string icon)
        {
            for (int i = 0; i < 100 && !(Icon(app).Text.StartsWith(tooltip) && Icon(app).Icon == Get<System.Drawing.Icon>(app, icon)); i++)
            {
                Thread.Sleep(100);
            }
            Assert.StartsWith(tooltip, Icon(app).Text);
            Assert.Same(Get<System.Drawing.Icon>(app, icon), Icon(app).Icon);
        }

        /// <summary>
        /// Clicks the menu item and answers each modal dialog it opens, in turn, with the given
        /// answers; returns what each dialog showed (a message box's text, a prompt's prefill).
        /// </summary>
        protected static List<string> Answer(SysTrayApp app, string text, params string[] answers)
        {
            var shown = new List<string>();
            OnUi(app, () =>
            {
                var timer = new System.Windows.Forms.Timer { Interval = 200 };
                timer.Tick += (sender, e) =>
                {
                    Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible && f.Modal);
                    if (dialog == null || shown.Count >= answers.Length)
                    {
                        return;
                    }
                    TextBox box = dialog.Controls.OfType<TextBox>().FirstOrDefault();
                    FieldInfo message = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
                    shown.Add(box != null ? box.Text : (string)message.GetValue(dialog));
                    if (box != null)
                    {
                        box.Text = answers[shown.Count - 1];
                        dialog.Controls.OfType<Button>().Single(b => b.Text == "OK").PerformClick();
                    }
                    else
                    {
                        dialog.Close();
                    }
                };
                timer.Start();
                Item(app, text).PerformClick();
                timer.Dispose();
            });
            return shown;
        }
    }
}
