/*
 * Lets the user edit a job's name and description, with both fields pre-filled from the job. On
 * confirmation the new values are written to the job on a BackgroundWorker while a progress window
 * is shown. The completion handler logs any failure and dismisses the progress window with a
 * success or error message.
 */
using System;
using System.ComponentModel;
using System.Windows;
using DataKeeper = DorneVik.DataKeeper;
using DorneVik.Properties;
using log4net;

namespace DorneVik.Dialogs
{
  public partial class RenameJobWindow : Window
  {
    private static readonly ILog log = LogManager.GetLogger(typeof(RenameJobWindow));

    private RenameJobWindow()
    {
      try
      {
        InitializeComponent();
      }
      catch (Exception ex)
      {
        log.Error("Failed to create RenameJobWindow", ex);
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

    public static void ShowDialog(DataKeeper.IJob job)
    {
      try
      {
        var d = new RenameJobWindow();
        d.name.Text = job.Name;
        d.description.Text = job.Description;

        if (DataKeeperSnapIn.ShowModalWindow(d) == true)
        {
          // The texts are read into locals on the UI thread, because WPF controls must not be read
          // from the worker thread; the lambda captures these copies.
          var name = d.name.Text;
          var description = d.description.Text;

          var worker = new BackgroundWorker();
          worker.DoWork +=
            (object s, DoWorkEventArgs e) =>
            {
              job.Name = name;
              job.Description = description;
            };

          worker.RunWorkerCompleted +=
            (object sender, RunWorkerCompletedEventArgs e) =>
            {
              if (e.Error == null)
                ProgressWindow.Dismiss(Properties.Resources.Progress_Success, false);
              else
              {
                log.Error("Failed to rename job", e.Error);
                ProgressWindow.Dismiss(Properties.Resources.Progress_Error, true);
              }
            };

          // Exceptions from the setters arrive as e.Error in the completion handler, not in the
          // catch below, which covers only setting up and showing the window.
          worker.RunWorkerAsync();
          ProgressWindow.DisplayProgress(
              Properties.Resources.Progress_Title,
              Properties.Resources.Progress_Description);
        }
      }
      catch (Exception ex)
      {
        log.Error("Failed to launch job rename window", ex);
      }
    }
  }
}
