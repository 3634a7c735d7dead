/*
 * Asks for a new job's name and description. When the user confirms, the static ShowDialog creates
 * the job through the service and goes straight on to the new-mirror wizard for that job. Failures
 * while building the window are only logged, while failures in ShowDialog are logged and also
 * shown in an error box.
 */
using System;
using System.Windows;
using DataKeeper = DorneVik.DataKeeper;
using DorneVik.Properties;
using log4net;
using DorneVik.Dialogs.NewMirror;

namespace DorneVik.Dialogs
{
  public partial class NewJobWindow : Window
  {
    private static readonly ILog log = LogManager.GetLogger(typeof(NewJobWindow));

    private NewJobWindow()
    {
      try
      {
        InitializeComponent();
        // The name box gets focus so typing can start at once.
        name.Focus();
      }
      catch (Exception ex)
      {
        log.Error("Failed to create NewJobWindow", ex);
      }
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

    public static void ShowDialog(DataKeeper.DataKeeperService svc)
    {
      try
      {
        var d = new NewJobWindow();
        if (DataKeeperSnapIn.ShowModalWindow(d) == true)
        {
          var newJob = svc.CreateJob(d.name.Text, d.description.Text);
          NewMirrorWizard.ShowDialog(svc, newJob);
        }
      }
      catch (Exception ex)
      {
        log.Error("Failed to launch job create window", ex);
        MessageBox.Show(Properties.Resources.MsgBoxErrCreateJob, Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
      }
    }
  }
}
