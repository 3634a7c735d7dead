/*
 * Moves a mirror to another job: either an existing job picked from a filtered list, or a new job
 * made from the typed name and description. The list is a collection view over svc.Jobs, whose
 * filter hides jobs that cannot take the mirror as well as the mirror's current job. After
 * confirmation, the assignment runs on a BackgroundWorker while a progress window is shown, and
 * that window is later dismissed with a success or error message.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Data;
using DataKeeper = DorneVik.DataKeeper;
using DorneVik.Properties;
using log4net;

namespace DorneVik.Dialogs
{
  public partial class ReassignJobWindow : Window
  {
    private static readonly ILog log = LogManager.GetLogger(typeof(ReassignJobWindow));

    private ReassignJobWindow(
      DataKeeper.DataKeeperService svc,
      DataKeeper.IMirror mirror)
    {
      InitializeComponent();
      this.mirror.DataContext = mirror;
      (this.Resources["cvs"] as CollectionViewSource).Source = svc.Jobs;
    }

    private void OnLoaded(object sender, RoutedEventArgs e)
    {
      DataKeeperSnapIn.EnsureTopness(this);
    }

    private void OnFilterJob(object sender, FilterEventArgs e)
    {
      var job = e.Item as DataKeeper.IJob;
      var mirror = this.mirror.DataContext as DataKeeper.IMirror;
      // Both conditions must hold; the reference comparison with mirror.Job hides the current job
      // even if CanAssignMirror would accept it.
      e.Accepted = job.CanAssignMirror(mirror) && mirror.Job != e.Item;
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

    public static void ShowDialog(DataKeeper.DataKeeperService svc, DataKeeper.IMirror mirror)
    {
      if (log.IsDebugEnabled)
          log.Debug("RewindWindow - ShowDialog");
      try
      {
        var d = new ReassignJobWindow(svc, mirror);
        if (DataKeeperSnapIn.ShowModalWindow(d) == true)
        {
          DataKeeper.IJob job;
          // When the existing-job option is not checked, the new job is created here on the
          // calling thread, before the background assignment starts.
          if (d.isExisting.IsChecked == true)
            job = (d.jobs.SelectedItem as DataKeeper.IJob);
          else
            job = svc.CreateJob(d.name.Text, d.description.Text);

          var worker = new BackgroundWorker();
          worker.DoWork +=
            (object s, DoWorkEventArgs e) =>
            {
              job.AssignMirror(mirror);
            };

          worker.RunWorkerCompleted += 
            (object sender, RunWorkerCompletedEventArgs e) =>
            {
              if (e.Error == null)
                ProgressWindow.Dismiss(Properties.Resources.Progress_Success, false);
              else
                ProgressWindow.Dismiss(Properties.Resources.Progress_Error, true);
            };

          // An exception thrown by AssignMirror reaches RunWorkerCompleted as e.Error, not the
          // catch block below; that catch covers only building and showing the dialog.
          worker.RunWorkerAsync();
          ProgressWindow.DisplayProgress(
              Properties.Resources.Progress_Title,
              Properties.Resources.Progress_Description);
        }
      }
      catch (Exception ex)
      {
        MessageBox.Show(Properties.Resources.MsgBoxErrReassignJob, Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
        log.Error("Failed to run RewindWindow dialog.", ex);
      }
    }
  }
}
