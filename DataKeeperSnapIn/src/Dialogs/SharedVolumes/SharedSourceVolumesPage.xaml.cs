/*
 * Lists volumes that can be shared with the mirror's source volume and keeps Next disabled while
 * any ticked entry has no connection chosen. Each time the page is entered, and again after a
 * server is added, it picks the source server's connection that matches the mirror's source IP. It
 * then reloads the list from SharedVolumeSystem.GetAllSharedVolumes. Next navigates to the
 * wizard's pageTargets page and logs any failure instead of throwing it.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using log4net;
using DorneVik.DataKeeper;

namespace DorneVik.Dialogs.SharedVolumes
{
	public partial class SharedSourceVolumesPage : Page, IWizardPage
	{
		#region Fields

		SharedVolumesWizard wizard;
		IMirror mirror;
		static readonly ILog log = LogManager.GetLogger(typeof(SharedSourceVolumesPage));
		
		#endregion

		#region Constructors

		public SharedSourceVolumesPage(SharedVolumesWizard wizard, IMirror mirror)
		{
			this.wizard = wizard;
			this.mirror = mirror;
			
			InitializeComponent();

			// Initialize source
			sourceServer.Text = mirror.Source.Server.Name;
			sourceIp.Text = mirror.SourceNetworkConnection.IPAddress.ToString();
			sourceVolume.Text = mirror.Source.Name;
		}

		#endregion

		#region IWizardPage Members

		public void EnteringPage()
		{
			NetworkConnection sourceConnection = mirror.SourceNetworkConnection;
			// Swaps in the server's own connection object whose IP text equals the mirror's. With
			// no match the mirror's connection is kept, and with several matches the last one
			// wins.
			foreach (NetworkConnection sourceNetConnection in mirror.Source.Server.NetworkConnections)
			{
				if (mirror.SourceNetworkConnection.IPAddress.ToString() == sourceNetConnection.IPAddress.ToString())
					sourceConnection = sourceNetConnection;
			}


			sharedVolumes.ItemsSource = SharedVolumeSystem.GetAllSharedVolumes(wizard.service, mirror.Source, sourceConnection, true);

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

			// Reloading lets a server added in the dialog show up in the list.
			EnteringPage();
		}

		void OnNext(object sender, RoutedEventArgs e)
		{
			try
			{
				NavigationService.Navigate(wizard.pageTargets);
			}
			catch (Exception ex)
			{
				log.Error("Failed to go to next wizard page", ex);
			}
		}

		void OnSharedVolumesChanged(object sender, RoutedEventArgs e)
		{
			// update Next button
			UpdateNextButton();
		}

		void OnSharedNetworkChanged(object sender, SelectionChangedEventArgs e)
		{
			// update Next button
			UpdateNextButton();
		}

		#endregion
		
		#region Methods

		void UpdateNextButton()
		{
			// An empty list, or one with nothing ticked, leaves Next enabled.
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
