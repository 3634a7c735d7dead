/*
 * Lists volumes that can be shared with the mirror's target volume. It follows the same reload and
 * Next-enabling rules as the source page, but uses the target's server, IP and volume. Next here
 * ends the wizard by setting its DialogResult to true and closing it. Previous steps back through
 * the navigation history.
 */
using System.Windows;
using System.Windows.Controls;
using log4net;
using DorneVik.DataKeeper;

namespace DorneVik.Dialogs.SharedVolumes
{
	public partial class SharedTargetVolumesPage : Page, IWizardPage
	{
		#region Fields

		SharedVolumesWizard wizard;
		IMirror mirror;
		static readonly ILog log = LogManager.GetLogger(typeof(SharedTargetVolumesPage));
		
		#endregion

		#region Constructors

		public SharedTargetVolumesPage(SharedVolumesWizard wizard, IMirror mirror)
		{
			this.wizard = wizard;
			this.mirror = mirror;
			
			InitializeComponent();

			// Initialize target
			targetServer.Text = mirror.Target.Server.Name;
			targetIp.Text = mirror.TargetNetworkConnection.IPAddress.ToString();
			targetVolume.Text = mirror.Target.Name;
		}

		#endregion


		#region IWizardPage Members

		public void EnteringPage()
		{
			NetworkConnection targetConnection = mirror.TargetNetworkConnection;
			// Uses the target server's connection object whose IP text matches the mirror's target
			// IP. Without a match the mirror's own connection stays, and with several matches the
			// last one found wins.
			foreach (NetworkConnection targetNetConnection in mirror.Target.Server.NetworkConnections)
			{
				if (mirror.TargetNetworkConnection.IPAddress.ToString() == targetNetConnection.IPAddress.ToString())
					targetConnection = targetNetConnection;
			}

			sharedVolumes.ItemsSource = SharedVolumeSystem.GetAllSharedVolumes(wizard.service, mirror.Target, targetConnection, true);

			UpdateNextButton();
		}

		#endregion

		#region Event Handlers

		void OnCancel(object sender, RoutedEventArgs e)
		{
			// Close wizard
			wizard.Close();
		}

		void OnConnectToServer(object sender, RoutedEventArgs e)
		{
			AddServerWindow.ShowDialog(wizard.service);

			EnteringPage();
		}

		void OnNext(object sender, RoutedEventArgs e)
		{
			// A true DialogResult tells the code that showed the wizard that it was finished
			// rather than cancelled.
			wizard.DialogResult = true;
			wizard.Close();
		}

		void OnPrevious(object sender, RoutedEventArgs e)
		{
			NavigationService.GoBack();
		}

		void OnSharedVolumesChanged(object sender, RoutedEventArgs e)
		{
			// update Next buton
			UpdateNextButton();
		}

		#endregion
		
		#region Methods

		void UpdateNextButton()
		{
			bool ok = true;

			foreach (SharedVolumeSystem svs in sharedVolumes.Items)
			{
				if (svs.IsSelected && svs.SelectedConnection == null)
				{
					ok = false;
					break;
				}
			}

			// Enable/disable the button
			nextBtn.IsEnabled = ok;
		}

		#endregion
	}
}
