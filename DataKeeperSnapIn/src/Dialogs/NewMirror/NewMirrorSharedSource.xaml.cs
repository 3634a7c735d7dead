/*
 * Shows, as one wizard page, the server, IP address and volume picked on the wizard's source page,
 * and lists the SharedVolumeSystem entries that GetAllSharedVolumes returns for that volume and
 * connection. All of its data is read from the owning wizard's pageSource, so that page must have
 * a server, a connection and a volume selected before this one is entered. Next stays enabled only
 * while no checked entry lacks a chosen connection, and it leads to the wizard's pageTarget.
 */
using System;
using System.Windows;
using System.Windows.Controls;

using log4net;

using DorneVik.DataKeeper;
using DorneVik.DataKeeper.SDR;
using DorneVik.Dialogs.SharedVolumes;
using DorneVik.Dialogs;


namespace DorneVik.Dialogs.NewMirror
{
    /// <summary>
    /// NewMirror shared source dialog page
    /// </summary>
    public partial class NewMirrorSharedSource : Page, IWizardPage
    {
        /// <summary>
        /// Our instance logger.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(typeof(NewMirrorSharedSource));

        /// <summary>
        /// Owning wizard, which gives this page the source page's selections, the service and the
        /// target page.
        /// </summary>
        NewMirrorWizard wizard;

        public NewMirrorSharedSource(NewMirrorWizard wizard)
        {
            this.wizard = wizard;
            InitializeComponent();
        }

        public void EnteringPage()
        {
            foreach (Volume volume in wizard.pageSource.volumes.Items)
            {
                // Every source volume's display text is rewritten. For example, a volume named E
                // with 1234567 bytes becomes "E - 1,234,567 Bytes", because N0 adds group
                // separators and no decimals.
                volume.GuiText = volume.Name + " - " + volume.TotalSize.ToString("N0") + " Bytes";
            }

            sourceServer.Text = (wizard.pageSource.servers.SelectedItem as IServer).Name;
            sourceIp.Text = (wizard.pageSource.networkConnections.SelectedItem as NetworkConnection).IPAddress.ToString();
            sourceVolume.Text = (wizard.pageSource.volumes.SelectedItem as Volume).GuiText;
            NetworkConnection sharedNetwork = wizard.pageSource.networkConnections.SelectedItem as NetworkConnection;
            // The Next state is recomputed after the list is replaced, since the new entries may
            // be checked without a connection.
            sharedVolumes.ItemsSource = SharedVolumeSystem.GetAllSharedVolumes(wizard.service, wizard.pageSource.volumes.SelectedItem as IVolume, sharedNetwork, false);
            UpdateNextButton();
        }

        void OnCancel(object sender, RoutedEventArgs e)
        {
            wizard.Close();
        }

        void OnConnectToServer(object sender, RoutedEventArgs e)
        {
            // Add a server as selected
            AddServerWindow.ShowDialog(wizard.service);

            // The list is reloaded after the add-server dialog closes, so volumes on a newly added
            // server can appear. It uses the same volume and connection as EnteringPage.
            NetworkConnection sharedNetwork = wizard.pageSource.networkConnections.SelectedItem as NetworkConnection;
            sharedVolumes.ItemsSource = SharedVolumeSystem.GetAllSharedVolumes(wizard.service, wizard.pageSource.volumes.SelectedItem as IVolume, sharedNetwork, false);
        }

        void OnNext(object sender, RoutedEventArgs e)
        {
            try
            {
                // A navigation failure is only logged, and the user stays on this page.
                NavigationService.Navigate(wizard.pageTarget);
            }
            catch (Exception error)
            {
                log.Error("Failed to go to next wizard page", error);
            }
        }

        void OnPrevious(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        // We want button clicks, so check for changes instead of the normal selection events
        void OnSharedVolumesChanged(object sender, RoutedEventArgs e)
        {
            UpdateNextButton();
        }

        void OnSharedNetworkChanged(object sender, SelectionChangedEventArgs e)
        {
            UpdateNextButton();
        }

        // If any selected volume has no shared network connection defined, disable next button, otherwise enable
        void UpdateNextButton()
        {
            // The button starts enabled, so an empty list or one with nothing checked allows Next.
            // The first checked entry with no SelectedConnection disables it and ends the scan.
            bool isEnabled = true;
            foreach (var item in sharedVolumes.Items)
            {
                if ((item as SharedVolumeSystem).IsSelected && (item as SharedVolumeSystem).SelectedConnection == null)
                {
                    isEnabled = false;
                    break;
                }
            }
            nextBtn.IsEnabled = isEnabled;
        }
    }
}
