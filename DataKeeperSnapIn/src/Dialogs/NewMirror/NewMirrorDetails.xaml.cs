/*
 * Final wizard page: it binds to the wizard's service, shows the chosen source server, address and
 * volume, and lets Next run only while maxBandwidth holds a valid value. Next marks the wizard as
 * accepted and closes it. On entry it also shows or collapses the shared-source and shared-target
 * step markers, depending on whether the shared-volume lookup for each side returns any entries.
 */
using System.Windows;
using System.Windows.Controls;

using DorneVik.DataKeeper;

namespace DorneVik.Dialogs.NewMirror
{
    public partial class NewMirrorDetails : Page, IWizardPage
    {
        private NewMirrorWizard wizard;

        public NewMirrorDetails(NewMirrorWizard wizard)
        {
            this.wizard = wizard;

            this.InitializeComponent();

            this.DataContext = wizard.service;

            // Runs the bandwidth check once, so the Next button starts out matching the initial
            // field value rather than its XAML default.
            OnValueChanged(null, new RoutedEventArgs());
        }

        private void OnCancel(object sender, RoutedEventArgs e)
        {
            wizard.Close();
        }

        private void OnPrevious(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        private void OnNext(object sender, RoutedEventArgs e)
        {
            // A true DialogResult tells the code that opened the wizard that the user finished it,
            // unlike Cancel, which only closes it.
            wizard.DialogResult = true;
            wizard.Close();
        }

        private void OnValueChanged(object sender, RoutedEventArgs e)
        {
            // Skips the check while the page is still being built, when events can fire before
            // nextBtn and maxBandwidth are ready.
            if (this.IsInitialized)
            {
                nextBtn.IsEnabled = maxBandwidth.IsValid();
            }
        }

        /// <summary>
        /// Sends text changes into the routed-event overload, so both kinds of event share one
        /// validity check.
        /// </summary>
        private void OnValueChanged(object sender, TextChangedEventArgs e)
        {
            OnValueChanged(sender, new RoutedEventArgs());
        }

        public void EnteringPage()
        {
            // Expects the source page to have a server, connection and volume selected; a missing
            // selection makes the as-cast return null, and the member access then throws.
            sourceServer.Text = (wizard.pageSource.servers.SelectedItem as IServer).Name;
            sourceIp.Text = (wizard.pageSource.networkConnections.SelectedItem as NetworkConnection).IPAddress.ToString();
            sourceVolume.Text = (wizard.pageSource.volumes.SelectedItem as IVolume).Name;

            // Show the source shared volumes step if there are shared volumes:
            bool shownSharedSource = SharedVolumeSystem.GetAllSharedVolumes(wizard.service,
               (wizard.pageSource.volumes.SelectedItem as IVolume), (wizard.pageSource.networkConnections.SelectedItem as NetworkConnection), false).Count > 0;
            sharedSourceStep.Visibility = shownSharedSource ? Visibility.Visible : Visibility.Collapsed;

            // Show the target shared volumes step if there are shared volumes:
            bool shownSharedTarget = SharedVolumeSystem.GetAllSharedVolumes(wizard.service,
               (wizard.pageTarget.volumes.SelectedItem as IVolume), (wizard.pageTarget.networkConnections.SelectedItem as NetworkConnection), false).Count > 0;
            sharedTargetStep.Visibility = shownSharedTarget ? Visibility.Visible : Visibility.Collapsed;
        }
    }
}
