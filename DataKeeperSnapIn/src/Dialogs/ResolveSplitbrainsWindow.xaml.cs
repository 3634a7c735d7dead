/*
 * Resolves a split brain in two phases. ShowDialog opens the private dialog modally through the
 * snap-in, with the mirror as its data context. On OK it reads the checkbox, runs the service's
 * resolve call on a BackgroundWorker and shows a progress window, which the worker's completion
 * handler dismisses as a success or an error.
 */
using System;
using System.ComponentModel;
using System.Windows;
using DorneVik.DataKeeper;
using log4net;

namespace DorneVik.Dialogs
{
  /// <summary>
  /// Resolves a split-brained mirror, whose two volumes both act as its source: the user keeps
  /// one as the source and the other becomes its target.
  /// </summary>
  public partial class ResolveSplitbrainsWindow : Window
  {
    private static readonly ILog log = LogManager.GetLogger(typeof(ResolveSplitbrainsWindow));

    private ResolveSplitbrainsWindow(IMirror mirror)
    {
      InitializeComponent();
      DataContext = mirror;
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

    public static void ShowDialog(IMirror mirror)
    {
      try
      {
        var d = new ResolveSplitbrainsWindow(mirror);
        // Only OK, which sets DialogResult to true, starts the resolve; Cancel closes the dialog
        // without setting a result.
        if (DataKeeperSnapIn.ShowModalWindow(d) == true)
        {
          // The new target is reached through the address on its own side of the mirror.
          bool keepSource = d.keepSource.IsChecked == true;
          // If keepSource is checked, Source stays the source, Target becomes the target and
          // TargetNetworkConnection is used; otherwise all three are swapped.
          IVolume toBeSource = keepSource ? mirror.Source : mirror.Target;
          IVolume toBeTarget = keepSource ? mirror.Target : mirror.Source;
          NetworkConnection targetConnection = keepSource ? mirror.TargetNetworkConnection : mirror.SourceNetworkConnection;
          log.Info("Resolve split brain: " + toBeSource.Server.Name + " " + toBeSource.Path + " stays the source");

          var worker = new BackgroundWorker();
          worker.DoWork +=
            (object s, DoWorkEventArgs e) =>
            {
              DataKeeperService.Instance.ResolveSplitBrain(toBeSource, toBeTarget, targetConnection);
            };
          worker.RunWorkerCompleted +=
            (object sender, RunWorkerCompletedEventArgs e) =>
            {
              // BackgroundWorker delivers any exception thrown in DoWork here as e.Error rather
              // than throwing it.
              if (e.Error == null)
                ProgressWindow.Dismiss(Properties.Resources.Progress_Success, false);
              else
              {
                log.Error("Failed to resolve split brain", e.Error);
                ProgressWindow.Dismiss(Properties.Resources.Progress_Error, true);
              }
            };
          worker.RunWorkerAsync();
          ProgressWindow.DisplayProgress(
              Properties.Resources.Progress_Title,
              Properties.Resources.Progress_Description);
        }
      }
      catch (Exception ex)
      {
        // Only failures up to starting the worker reach this catch; errors from the resolve call
        // arrive through e.Error.
        log.Error("Failed to resolve split brain", ex);
      }
    }
  }
}
