/*
 * Wizard page for choosing shared volumes on the target side. On entry it labels every target
 * volume with its size, flagging those smaller than the chosen source volume, and fills the
 * summary fields. It then lists the shared volumes for the chosen target volume and connection,
 * leaving out any already checked on the shared-source page. Next is enabled only while every
 * checked entry has a connection. Connecting a new server runs the entry logic again, and Next
 * moves to the details page.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

using DorneVik.DataKeeper;

using log4net;

namespace DorneVik.Dialogs.NewMirror
{
    public partial class NewMirrorSharedTarget : Page, IWizardPage
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(NewMirrorSharedTarget));
        private NewMirrorWizard wizard;

        public NewMirrorSharedTarget(NewMirrorWizard wizard)
        {
            this.wizard = wizard;

            this.InitializeComponent();
        }

        public void EnteringPage()
        {
            // Update the target volume GUI text:            
            foreach (DorneVik.DataKeeper.SDR.Volume tgt_vol in wizard.pageTarget.volumes.Items)
            {
                // For a volume named "E:" of 1234567 bytes, "N0" gives "E: - 1,234,567 Bytes",
                // with the separators taken from the current culture.
                string target_gui_text = tgt_vol.Name + " - " + tgt_vol.TotalSize.ToString("N0") + " Bytes";
                // Each target is compared with the selected source volume, so a 500 GB target gets
                // the too-small marker when the source holds 1 TB.
                if (tgt_vol.TotalSize < (wizard.pageSource.volumes.SelectedItem as IVolume).TotalSize)
                {
                    target_gui_text += " " + Properties.Resources.VolumeTooSmall;
                }
                tgt_vol.GuiText = target_gui_text;
            }

            targetServer.Text = (wizard.pageTarget.servers.SelectedItem as IServer).Name;
            targetIp.Text = (wizard.pageTarget.networkConnections.SelectedItem as DorneVik.DataKeeper.NetworkConnection).IPAddress.ToString();
            // Reads the GuiText set just above, so the summary carries the too-small marker when
            // it applies.
            targetVolume.Text = (wizard.pageTarget.volumes.SelectedItem as DorneVik.DataKeeper.SDR.Volume).GuiText;
            
            // Load the unbound shared volumes:
            NetworkConnection net = (wizard.pageTarget.networkConnections.SelectedItem as NetworkConnection);
            List<SharedVolumeSystem> unbound = SharedVolumeSystem.GetAllSharedVolumes(wizard.service,
                (wizard.pageTarget.volumes.SelectedItem as IVolume), net, false);
            // Remove previously selected items from other lists
            foreach (SharedVolumeSystem sv in wizard.pageSharedSource.sharedVolumes.Items)
            {
                // Matches on Volume.Signature rather than object identity; Find returns only the
                // first match, so only one entry per checked source item is removed.
                var matching_item = unbound.Find(delegate(SharedVolumeSystem match)
                    { return match.Volume.Signature == sv.Volume.Signature; });
                // Unchecked source entries stay in the target list, and checked ones with no match
                // here are ignored.
                if (sv.IsSelected && matching_item != null)
                {
                    unbound.Remove(matching_item);
                }
            }
            sharedVolumes.ItemsSource = unbound;

            // Runs after ItemsSource is replaced, so the check sees the new list.
            UpdateNextButton();

            // Enable the shared source step only if there are shared volumes:
            bool shownSharedSource = SharedVolumeSystem.GetAllSharedVolumes(wizard.service,
               (wizard.pageSource.volumes.SelectedItem as IVolume), (wizard.pageSource.networkConnections.SelectedItem as NetworkConnection), false).Count > 0;
            stepSharedSource.Visibility = shownSharedSource ? Visibility.Visible : Visibility.Collapsed;
        }

        private void OnCancel(object sender, RoutedEventArgs e)
        {
            wizard.Close();
        }

        private void OnConnectToServer(object sender, RoutedEventArgs e)
        {
            AddServerWindow.ShowDialog(wizard.service);
            
            // Reloading the page reads the target's shared volumes again, less those checked on
            // the shared source page.
            EnteringPage();
        }

        private void OnNext(object sender, RoutedEventArgs e)
        {
            try
            {
                // A navigation failure is logged and the user stays on this page.
                NavigationService.Navigate(wizard.pageDetails);
            }
            catch (Exception ex)
            {
                log.Error("Failed to go to next wizard page", ex);
            }
        }

        private void OnPrevious(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        private void OnSharedVolumesChanged(object sender, RoutedEventArgs e)
        {
            UpdateNextButton();
        }

        private void UpdateNextButton()
        {
            // Starts true, so an empty list, or one with nothing checked, leaves Next enabled.
            bool enable_next = true;
            foreach (SharedVolumeSystem sv in sharedVolumes.Items)
            {
                // Only checked entries need a connection; an unchecked entry with no connection
                // does not block Next.
                if (sv.IsSelected && sv.SelectedConnection == null)
                {
                    enable_next = false;
                    break;
                }
            }
            nextBtn.IsEnabled = enable_next;
        }
    }
}
