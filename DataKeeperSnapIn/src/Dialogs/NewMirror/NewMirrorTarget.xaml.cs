using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.ComponentModel;
using DorneVik.DataKeeper;
using DorneVik.DataKeeper.SDR;
using DorneVik.Dialogs;
using log4net;

namespace DorneVik.Dialogs.NewMirror
{
	/// <summary>
	/// The Target page of the NewMirror wizard
	/// </summary>
	public partial class NewMirrorTarget : Page, IWizardPage, INotifyPropertyChanged         
	{		
		/// <summary>
		/// Logger shared by all instances of this page.
		/// </summary>
		private static readonly ILog log = LogManager.GetLogger(typeof(NewMirrorTarget));

		private NewMirrorWizard wizard;

		/// <summary>
		/// Size of the selected target volume. IsNextAllowed compares it against the source
		/// volume's size.
		/// </summary>
		private ulong targetVolumeSize;

		#region INotifyPropertyChanged
		/// <summary>
		/// Implement the INotifyPropertyChanged interface to trigger next in the wizard
		/// </summary>

		public event PropertyChangedEventHandler PropertyChanged;

		private void RaisePropertyChanged(string propertyName)
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}
		#endregion

		#region UI Logic
		/// <summary>
		/// Verify all the values in the UI are correct.
		/// </summary>
		public bool IsNextAllowed
		{
			// Next needs a target at least as large as the source. For example, with a
			// 500,000,000-byte source, a 400,000,000-byte target keeps Next disabled.
			get { return volumes.Items != null && volumes.Items.Count > 0 && (targetVolumeSize >= (this.wizard.pageSource.volumes.SelectedItem as IVolume).TotalSize); }
		}

		// non-default constructor
		public NewMirrorTarget(NewMirrorWizard wizard)
		{
			// Store references for wizard navigation and service usage

			this.wizard = wizard;

			// Initialize controls

			InitializeComponent();

			(this.Resources["serversCvs"] as System.Windows.Data.CollectionViewSource).Source = wizard.service.Servers;            

			// If nothing is selected yet, targetVolumeSize stays 0 until OnVolumeChanged sets it.
			if (volumes.Items != null && volumes.Items.Count > 0 && volumes.SelectedItem != null)
			{
				targetVolumeSize = (volumes.SelectedItem as IVolume).TotalSize;
			}
		}
		#endregion

		#region IWizardPage
		/// <summary>
		/// Called when the wizard entered this page
		/// </summary>
		public void EnteringPage()
		{
			// Refresh cached source server list

			(this.Resources["serversCvs"] as System.Windows.Data.CollectionViewSource).View.Refresh();

			// We'll store the source values in a few special variables, to prevent finding the original source 
			// while traveling back and forth in the wizards

			this.sourceServer.Text = (this.wizard.pageSource.servers.SelectedItem as IServer).Name;
			// The source server, address and volume are copied into text fields so they show the
			// source page's current choice on every entry.
			this.sourceIp.Text = (this.wizard.pageSource.networkConnections.SelectedItem as NetworkConnection).IPAddress.ToString();
			this.sourceVolume.Text = (this.wizard.pageSource.volumes.SelectedItem as Volume).GuiText;

			// This should cause server selection changed event

			servers.SelectedIndex = 0;          

			// Find a new server, which is not the already selected server

			List<IServer> usedServers = new List<IServer>();
			// Excluded servers are the source server plus the server of each shared volume ticked
			// on the shared source page.
			usedServers.Add(this.wizard.pageSource.servers.SelectedItem as IServer);

			foreach (SharedVolumeSystem sharedVolSys in this.wizard.pageSharedSource.sharedVolumes.Items)
            {
				if (sharedVolSys.IsSelected)
				{
					usedServers.Add(sharedVolSys.Volume.Server);
				}
			}

			// The first server not in usedServers wins. If every server is used, the selection
			// stays at index 0.
			for (int i = 0; i < servers.Items.Count; i++)
			{
				if (usedServers.Contains(servers.Items[i] as IServer) == false)
				{
					servers.SelectedIndex = i;
					break;
				}
			}

			// Update UI, regardless of event fire

			UpdateVolumeList();

			// Update next wizard step indicators

			bool IsSharedVolume = SharedVolumeSystem.GetAllSharedVolumes(wizard.service, this.wizard.pageSource.volumes.SelectedItem as IVolume, this.wizard.pageSource.networkConnections.SelectedItem as NetworkConnection, false).Count > 0;
            // Checked against the source volume and network, whereas stepShared in
            // UpdateNextWizardStep follows the target selection.
            stepSharedSource.Visibility = IsSharedVolume ? Visibility.Visible : Visibility.Collapsed;
		}
		#endregion

		#region UI Events
		/// <summary>
		/// Launch a dialog to connect to the server server
		/// </summary>
		/// <param name="sender">Hyperlink object</param>
		/// <param name="e">Click event</param>
		private void OnConnectToServer(object sender, RoutedEventArgs e)
		{
			AddServerWindow.ShowDialog(this.wizard.service);

			// Refresh cached server list

			(this.Resources["serversCvs"] as System.Windows.Data.CollectionViewSource).View.Refresh();
		}
		
		/// <summary>
		/// Close the wizard
		/// </summary>
		/// <param name="sender">Button object</param>
		/// <param name="e">Click event</param>
		private void OnCancel(object sender, RoutedEventArgs e)
		{
			this.wizard.Close();
		}

		/// <summary>
		/// Update UI on network selection change
		/// </summary>
		/// <param name="sender">Combobox object</param>
		/// <param name="e">Selection changed event</param>
		private void OnNetworkChanged(object sender, SelectionChangedEventArgs e)
		{
			// Update next wizard step indicators

			UpdateNextWizardStep();
		}

		/// <summary>
		/// Navigate to the next wizard step
		/// </summary>
		/// <param name="sender">Button object</param>
		/// <param name="e">Click event</param>
		private void OnNext(object sender, RoutedEventArgs e)
		{
			// The branch depends on the target volume and network, so the shared target page is
			// skipped when the target has no shared volumes.
			bool IsSharedVolume = SharedVolumeSystem.GetAllSharedVolumes(wizard.service, volumes.SelectedItem as IVolume, networkConnections.SelectedItem as NetworkConnection, false).Count > 0;
			if (IsSharedVolume)
			{
				this.NavigationService.Navigate(wizard.pageSharedTarget);
			}
			else
            {
				this.NavigationService.Navigate(wizard.pageDetails);
			}
		}

		/// <summary>
		/// Navigate to the previous wizard step
		/// </summary>
		/// <param name="sender">Button object</param>
		/// <param name="e">Click event</param>
		private void OnPrevious(object sender, RoutedEventArgs e)
		{
			this.NavigationService.GoBack();
		}

		/// <summary>
		/// Update UI on server selection change
		/// </summary>
		/// <param name="sender">Combobox object</param>
		/// <param name="e">Selection changed event</param>
		private void OnServerSelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			try
			{
				UpdateVolumeList();
			}
			catch (Exception ex)
			{
				log.Error("Failed to handle server selection change", ex);
			}
		}

		/// <summary>
		/// Filter out servers with no querying volumes
		/// </summary>
		/// <param name="sender">Collection source object</param>
		/// <param name="e">Filter event</param>
		private void OnServerFilter(object sender, FilterEventArgs e)
		{
			try
			{
				foreach (var volume in (e.Item as IServer).Volumes)
				{
					// Reference comparison against SelectedItem, so only the exact source volume
					// instance is excluded.
					if (volume.MirrorRole == MirrorRole.None && (object)volume != this.wizard.pageSource.volumes.SelectedItem)
					{
						e.Accepted = true;
						return;
					}
				}
			}
			catch (Exception ex)
			{
				log.Error("Failed to filter server in wizard", ex);
			}

			// Also reached when reading a server's volumes throws, so such a server is hidden.
			e.Accepted = false;
		}

		/// <summary>
		/// Update UI on volume selection change
		/// </summary>
		/// <param name="sender">Combobox object</param>
		/// <param name="e">Selection changed event</param>
		private void OnVolumeChanged(object sender, SelectionChangedEventArgs e)
		{
			if (volumes.Items != null && volumes.Items.Count > 0 && volumes.SelectedItem != null)
			{
				targetVolumeSize = (volumes.SelectedItem as IVolume).TotalSize;
			}

			// IsNextAllowed is computed and has no setter, so the change must be announced here.
			this.RaisePropertyChanged("IsNextAllowed");

			// Update next wizard step indicators

			UpdateNextWizardStep();
		}
		#endregion

		#region UI Methods
		/// <summary>
		/// Default network selection
		/// </summary>
		private void UpdateDefaultSubnet()
		{
			// Select the first network by default

			networkConnections.SelectedIndex = 0;

			// Find a matching subnet

			System.Net.IPAddress subnet = Utilities.GetSubnet(this.wizard.pageSource.networkConnections.SelectedItem as NetworkConnection);

			foreach (NetworkConnection nc in networkConnections.Items)
			{
				System.Net.IPAddress tempSubnet = Utilities.GetSubnet(nc);

				// Compared as strings, so two separate IPAddress objects for the same subnet
				// match. If nothing matches, the first network set above stays selected.
				if (subnet.ToString() == tempSubnet.ToString())
				{
					networkConnections.SelectedItem = nc;
					return;
				}
			}
		}

		/// <summary>
		/// Default volume selection
		/// </summary>
		private void UpdateDefaultVolume()
		{
			// Start at index 0 so a volume is selected even when no name matches the source.
			volumes.SelectedIndex = 0;

			string volumeName = (this.wizard.pageSource.volumes.SelectedItem as IVolume).Name;

			if (volumes.Items != null)
			{
				foreach (IVolume v in volumes.Items)
				{
					// There is no break, so if several volumes share the name, the last one stays
					// selected.
					if (v.Name == volumeName)
					{
						volumes.SelectedItem = v;
					}
				}
			}
		}
		/// <summary>
		/// List all volumes of the given server
		/// </summary>
		private void UpdateVolumeList()
		{
			IServer selectedServer = servers.SelectedItem as IServer;
			if (selectedServer == null)
			{
				volumes.ItemsSource = null;
				return;
			}

			// Volumes already chosen as shared source volumes cannot also be the target.
			List<IVolume> sharedSourceVolumes = new List<IVolume>();
			bool IsSharedVolume = SharedVolumeSystem.GetAllSharedVolumes(wizard.service, this.wizard.pageSource.volumes.SelectedItem as IVolume, this.wizard.pageSource.networkConnections.SelectedItem as NetworkConnection, false).Count > 0;
			if (IsSharedVolume)
			{
				foreach (SharedVolumeSystem sharedVolSys in wizard.pageSharedSource.sharedVolumes.Items)
				{
					if (sharedVolSys.IsSelected)
					{
						sharedSourceVolumes.Add(sharedVolSys.Volume);
					}
				}
			}

			try
			{
				// Deferred query. It is evaluated again each time ItemsSource is enumerated,
				// including by the loop below.
				volumes.ItemsSource = from volume in selectedServer.Volumes
									  where (volume.MirrorRole == MirrorRole.None && (object)volume != this.wizard.pageSource.volumes.SelectedItem && !sharedSourceVolumes.Contains(volume))
									  orderby volume.Name
									  select volume;
			}
			catch (Exception ex)
			{
				log.Error("Failed to filter server in wizard", ex);
			}

			// Every listed volume must be the concrete Volume type, or the cast throws
			// InvalidCastException.
			foreach (Volume v in volumes.ItemsSource)
			{
				// "N0" adds group separators, e.g. "E: - 1,073,741,824 Bytes".
				string displayText = v.Name + " - " + v.TotalSize.ToString("N0") + " Bytes";
				// Too-small volumes stay listed but are labelled; IsNextAllowed blocks them.
				if (v.TotalSize < (this.wizard.pageSource.volumes.SelectedItem as IVolume).TotalSize)
				{
					displayText += " " + DorneVik.Properties.Resources.VolumeTooSmall;
				}
				v.GuiText = displayText;
			}

			// Restore default states (where applicable)

			UpdateDefaultSubnet();
			// Runs after ItemsSource is set, so the default lookup sees the new list and the
			// selection change refreshes targetVolumeSize.
			UpdateDefaultVolume();
		}

		/// <summary>
		/// Update the wizard's next step indicator
		/// </summary>
		private void UpdateNextWizardStep()
		{
			// Check wether shared volumes are even necessary
			bool IsSharedVolume = SharedVolumeSystem.GetAllSharedVolumes(wizard.service, volumes.SelectedItem as IVolume, networkConnections.SelectedItem as NetworkConnection, false).Count > 0;
			stepShared.Visibility = IsSharedVolume ? Visibility.Visible : Visibility.Collapsed;
		}
		#endregion
	}
}
