/*
 * Shows a modal list of the service's servers and disconnects the ones the user selects. The
 * static ShowDialog builds the window with its list bound to service.Servers, and acts on the
 * selection only when the dialog returns true; any exception is logged and reported to the caller
 * as false.
 */
using System;
using System.Linq;
using System.Windows;
using DorneVik.DataKeeper;
using log4net;

namespace DorneVik.Dialogs
{
  public partial class DisconnectServersWindow : Window
  {
    private static readonly ILog log = LogManager.GetLogger(typeof(DisconnectServersWindow));

    private DisconnectServersWindow(DataKeeperService service)
    {
      InitializeComponent();
      servers.ItemsSource = service.Servers;
    }

    private void OnCancel(object sender, RoutedEventArgs e)
    {
      this.Close();
    }

    private void OnOK(object sender, RoutedEventArgs e)
    {
      this.DialogResult = true;
      this.Close();
    }

    public static bool ShowDialog(DataKeeperService service)
    {
      try
      {
        if (log.IsDebugEnabled) log.Debug("Disconnect from server(s)");

        var d = new DisconnectServersWindow(service);
        if (DataKeeperSnapIn.ShowModalWindow(d) == true)
        {
          // The selected items are cast to IServer and copied into a list, so the call gets every
          // selected server at once.
          service.DisconnectFromServer(d.servers.SelectedItems.Cast<IServer>().ToList());
          return true;
        }
      }
      catch (Exception ex)
      {
        log.Error("Failed to disconnect from server", ex);
      }
      return false;
    }
  }
}
