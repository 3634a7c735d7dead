/*
 * First wizard page, where the user picks the source server, network connection and volume. The
 * server list is a filtered view over the service's servers that keeps only servers with at least
 * one volume not in the Target role. Picking a server loads its candidate volumes, selects the
 * first connection and volume, and updates the shared-step marker. Next goes to the shared-source
 * page when the shared-volume lookup for the current choices returns entries, and to the target
 * page otherwise. The marker and Next use the same lookup, so they agree.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

using DorneVik.DataKeeper;

using log4net;
using DorneVik.DataKeeper.SDR;
using Volume = DorneVik.DataKeeper.SDR.Volume;

namespace DorneVik.Dialogs.NewMirror
{
    public partial class NewMirrorSource : Page, IWizardPage
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(NewMirrorSource));
        private NewMirrorWizard wizard;

        public NewMirrorSource(NewMirrorWizard wizard)
        {
            this.wizard = wizard;
            // Must run before the serversCvs lookup on the next line, since that resource is
            // defined in the page's XAML.
            this.InitializeComponent();
            (this.Resources["serversCvs"] as CollectionViewSource).Source = wizard.service.Servers;
        }

        public void EnteringPage()
        {
            // Update the volume GUI text:
            foreach (Volume volume in volumes.ItemsSource)
            {
                // Assumes a server has been selected: until then volumes.ItemsSource is null, and
                // foreach over it throws.
                volume.GuiText = volume.Name + " - " + volume.TotalSize.ToString("N0") + " Bytes";
            }
        }

        private void OnCancel(object sender, RoutedEventArgs e)
        {
            wizard.Close();
        }

        private void OnConnectToServer(object sender, RoutedEventArgs e)
        {
            AddServerWindow.ShowDialog(wizard.service);

            (this.Resources["serversCvs"] as CollectionViewSource).View.Refresh();
        }

        private void OnNetworkChanged(object sender, SelectionChangedEventArgs e)
        {
            UpdateNextWizardStep();
        }

        private void OnNext(object sender, RoutedEventArgs e)
        {
            try
            {
                // Open the shared volumes step if there are shared volumes:
                bool needToShowSharedVolumes = SharedVolumeSystem.GetAllSharedVolumes(wizard.service, 
                    (volumes.SelectedItem as IVolume), (networkConnections.SelectedItem as NetworkConnection), false).Count > 0;
                
                // The outcome here matches the stepShared marker that UpdateNextWizardStep shows
                // for the same selections.
                if (needToShowSharedVolumes)
                { 
                    // Next page is shared source:
                    NavigationService.Navigate(wizard.pageSharedSource);
                }
                else
                {
                    // Next step is mirror target:
                    NavigationService.Navigate(wizard.pageTarget);
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed to go to next wizard page", ex);
            }
        }

        private void OnServerFilter(object sender, FilterEventArgs e)
        {
            try
            {
                // If the item is not an IServer, server is null; the exception is caught and
                // logged, and the item is rejected below.
                IServer server = e.Item as IServer;
                foreach (IVolume volume in server.Volumes)
                {
                    // A server with no volumes, or with only Target volumes, never reaches this
                    // line's return and so stays hidden.
                    if(volume.MirrorRole != DataKeeper.MirrorRole.Target)
                    {
                        e.Accepted = true; //At least one valid volume, show this server
                        return;
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed to filter server", ex);
            }

            // If we got here then this server has no valid volumes, so don't show it.
            e.Accepted = false;
        }

        private void OnServerSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // A selection change that only removes items, such as clearing the server, leaves
                // the volume list as it was.
                if (e.AddedItems.Count > 0)
                {
                    IServer selectedServer = e.AddedItems[0] as IServer;
                    // Source candidates are volumes with role Source or None that are not
                    // SharedWithNoMirror, ordered by name.
                    var source_volumes = selectedServer.Volumes.Where(volume => (volume.MirrorRole == MirrorRole.Source || volume.MirrorRole == MirrorRole.None)
                                                    && volume.Status != MirrorContainerStatus.SharedWithNoMirror)
                                                        .OrderBy(volume => volume.Name);
                    // For a server with "F:" (Source), "D:" (None) and "E:" (Target), the list
                    // shows D: then F:.
                    volumes.ItemsSource = source_volumes;
                    foreach (Volume volume in volumes.ItemsSource)
                    {
                        volume.GuiText = volume.Name + " - " + volume.TotalSize.ToString("N0") + " Bytes";
                    }

                    // Picks the first connection and volume, so Next and the shared-step check
                    // have a selection without further user input.
                    networkConnections.SelectedIndex = 0;
                    volumes.SelectedIndex = 0;
                    
                    // Show the source shared volumes step if there are shared volumes:
                    UpdateNextWizardStep();
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed to handle server selection change in wizard", ex);
            }
        }

        private void OnVolumeChanged(object sender, SelectionChangedEventArgs e)
        {
            UpdateNextWizardStep();
        }

        /// <summary>
        /// Called after server, connection and volume changes, so the marker always reflects the
        /// current choices.
        /// </summary>
        private void UpdateNextWizardStep()
        {
            // Show the shared volumes step if there are shared volumes:
            bool shownSharedVolumes = SharedVolumeSystem.GetAllSharedVolumes(wizard.service,
                (volumes.SelectedItem as IVolume), (networkConnections.SelectedItem as NetworkConnection), false).Count > 0;
            // Collapsed, not Hidden, so the step takes no space in the step list when there are no
            // shared volumes.
            stepShared.Visibility = shownSharedVolumes ? Visibility.Visible : Visibility.Collapsed;
        }
    }
}
