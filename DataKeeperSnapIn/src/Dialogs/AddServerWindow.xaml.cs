/*
 * Prompts for a server name and, if the dialog is accepted, connects to that server in the
 * background while a progress window is displayed. ShowDialog builds the window and shows it
 * through the snap-in's modal sheet. It reads the typed name and runs service.ConnectToServer on a
 * BackgroundWorker. The worker's completion handler then dismisses the progress window with a
 * success or error message.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using Microsoft.ManagementConsole;
using DorneVik.DataKeeper;
using DorneVik.Properties;
using MMC = Microsoft.ManagementConsole; 
using log4net;
using Point = System.Windows.Point;
using Process = System.Diagnostics.Process;

namespace DorneVik.Dialogs
{
    /// <summary>
    /// Interaction logic for AddServerWindow.xaml
    /// </summary>
    public partial class AddServerWindow : Window
    {
        private static readonly ILog log = LogManager.GetLogger(typeof (AddServerWindow));

        /// <summary>
        /// Private, so instances are only created by the static ShowDialog; focusing the name box
        /// lets the user type the server name immediately.
        /// </summary>
        private AddServerWindow()
        {
            InitializeComponent();
            name.Focus();
        }

        /// <summary>
        /// Accepting sets DialogResult to true, which is the only value ShowDialog treats as a
        /// request to connect; cancel closes without setting it.
        /// </summary>
        private void OnOK(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
            Close();
        }

        private void OnCancel(object sender, RoutedEventArgs e)
        {
            Close();
        }

        public static void ShowDialog(DataKeeperService service)
        {
            try
            {
                if (log.IsDebugEnabled) log.Debug("Showing server connect dialog");

                var window = new AddServerWindow();

                // Modal dialogs can't be shown in an MMC extension pane.  Here,
                // we open the window in an MMC modal sheet and wait for it to close.
                if (DataKeeperSnapIn.ShowModalWindow(window) == true)
                {
                    // The name is read here, before the worker starts, and captured as a plain
                    // string by both handlers, so the background code never touches the window's
                    // controls.
                    string serverName = window.name.Text;
                    // use async to connect to server and show please wait window
                    var backgroundWorker = new BackgroundWorker();
                    backgroundWorker.DoWork +=
                        (s, e) =>
                        {
                            log.Info("Attempting to connect to server: " + serverName);
                            service.ConnectToServer(serverName);
                        };
                    backgroundWorker.RunWorkerCompleted +=
                        (sender, e) =>
                        {
                            // An exception thrown by ConnectToServer inside DoWork does not
                            // propagate; it arrives here as e.Error, and the second Dismiss
                            // argument marks the message as an error.
                            if (e.Error != null)
                            {
                                log.Error("Failed to connect to server: " + serverName, e.Error);
                                ProgressWindow.Dismiss(
                                    string.Format(DorneVik.Properties.Resources.AddServer_Error, serverName), true);
                            }
                            else
                            {
                                ProgressWindow.Dismiss(
                                    string.Format(DorneVik.Properties.Resources.AddServer_Success, serverName), false);
                            }
                        };


                    // The worker is started before the progress window is displayed, and the
                    // window's only dismissal here is from the completion handler.
                    backgroundWorker.RunWorkerAsync();
                    ProgressWindow.DisplayProgress(
                        string.Format(DorneVik.Properties.Resources.AddServer_ProgressTitle, serverName),
                        DorneVik.Properties.Resources.Progress_Description);
                }
            }
            catch (Exception e)
            {
                // This only catches failures while showing the dialog or starting the work;
                // connection failures are reported by the completion handler instead.
                log.Error("Failed to choose or connect to server", e);
            }
        }
    }
}
