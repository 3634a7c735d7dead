/*
 * Shows details of one server. The constructor puts the server's name into a resource title format
 * and makes the server the data context for the XAML bindings, and OK just closes the window.
 * ShowDialog builds the window and hands it to DataKeeperSnapIn.ShowModalWindow.
 */
using System.Windows;
using DataKeeper = DorneVik.DataKeeper;
using DorneVik.Properties;

namespace DorneVik.Dialogs
{
	/// <summary>
	/// Interaction logic for ServerPropertiesWindow.xaml
	/// </summary>
	public partial class ServerPropertiesWindow : Window
	{
		#region Constructors
		public ServerPropertiesWindow(DataKeeper.IServer server)
		{
			InitializeComponent();
			
			Title = string.Format(DorneVik.Properties.Resources.DlgTitleServerProperties, server.Name);
			
			DataContext = server;
		}


		#endregion

		#region Event Handlers

		void OnOK(object sender, RoutedEventArgs e)
		{
			Close();
		}

		#endregion

		#region Methods

		public static void ShowDialog(DataKeeper.IServer server)
		{
			DataKeeperSnapIn.ShowModalWindow(new ServerPropertiesWindow(server));
		}

		#endregion
	}
}
