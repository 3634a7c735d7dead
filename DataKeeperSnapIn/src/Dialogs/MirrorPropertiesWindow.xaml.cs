/*
 * Edits one mirror's properties in a dialog whose DataContext is that mirror. The constructor
 * scans the job's shared relationships for volumes paired with the mirror's source or target and
 * shows those lists only when they have entries. It also records the starting snapshot folder
 * texts and the two server names. Apply and OK push the compression and bandwidth bindings only
 * when no offline server is involved, and write a snapshot location only when its text box differs
 * from the recorded value. The folder buttons browse locally or through FrmRemoteBrowse, depending
 * on whether the server name matches this host.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using DataKeeper = DorneVik.DataKeeper;
using FolderBrowserDialog = System.Windows.Forms.FolderBrowserDialog;
using DorneVik.Properties;
using log4net;
using DorneVik.Shared;
using System.Net;

namespace DorneVik.Dialogs
{
  public partial class MirrorPropertiesWindow : Window
  {
    private static readonly ILog log = LogManager.GetLogger(typeof(MirrorPropertiesWindow));

    /// <summary>
    /// Volumes shared with the mirror's source, as formatted server and path strings without
    /// duplicates; shown through cvsSharedSources.
    /// </summary>
    private ObservableCollection<string> stringSharedSources = new ObservableCollection<string> { };

    /// <summary>
    /// Same as stringSharedSources, but for volumes shared with the mirror's target.
    /// </summary>
    private ObservableCollection<string> stringSharedTargets = new ObservableCollection<string> { };

    /// <summary>
    /// Snapshot folder texts as last loaded or applied; the text boxes are compared against these
    /// to decide whether SnapshotLocation must be written.
    /// </summary>
    string initSourceFolderTextBox;
    string initTargetFolderTextBox;
    /// <summary>
    /// Server names, kept for the folder browse handlers.
    /// </summary>
    string sourceServerName;
    string targetServerName;
    
    private MirrorPropertiesWindow(DataKeeper.IMirror mirror)
    {
      InitializeComponent();
      this.DataContext = mirror;      
      CommonUtils commonUtils = new CommonUtils();
      // A relationship may name the mirror's volume on either side, so all four cases are checked
      // and the opposite volume is recorded. For example, a pair of A:E and C:E with the source on
      // A:E adds C's entry to the shared sources.
      foreach (var sharedRelation in mirror.Job.SharedRelationships)
      {
        if (sharedRelation.FirstVolume.Server.Name == mirror.Source.Server.Name && sharedRelation.FirstVolume.Path == mirror.Source.Path && !stringSharedSources.Contains(commonUtils.formattedStringNoSpaces(sharedRelation.SecondVolume.Server.Name, sharedRelation.SecondVolume.Path)))
        {
          stringSharedSources.Add(commonUtils.formattedStringNoSpaces(sharedRelation.SecondVolume.Server.Name, sharedRelation.SecondVolume.Path));
        }
        if (sharedRelation.FirstVolume.Server.Name == mirror.Target.Server.Name && sharedRelation.FirstVolume.Path == mirror.Target.Path && !stringSharedTargets.Contains(commonUtils.formattedStringNoSpaces(sharedRelation.SecondVolume.Server.Name, sharedRelation.SecondVolume.Path)))
        {
          stringSharedTargets.Add(commonUtils.formattedStringNoSpaces(sharedRelation.SecondVolume.Server.Name, sharedRelation.SecondVolume.Path));
        }
        if (sharedRelation.SecondVolume.Server.Name == mirror.Source.Server.Name && sharedRelation.SecondVolume.Path == mirror.Source.Path && !stringSharedSources.Contains(commonUtils.formattedStringNoSpaces(sharedRelation.FirstVolume.Server.Name, sharedRelation.FirstVolume.Path)))
        {
          stringSharedSources.Add(commonUtils.formattedStringNoSpaces(sharedRelation.FirstVolume.Server.Name, sharedRelation.FirstVolume.Path));
        }
        if (sharedRelation.SecondVolume.Server.Name == mirror.Target.Server.Name && sharedRelation.SecondVolume.Path == mirror.Target.Path && !stringSharedTargets.Contains(commonUtils.formattedStringNoSpaces(sharedRelation.FirstVolume.Server.Name, sharedRelation.FirstVolume.Path)))
        {
          stringSharedTargets.Add(commonUtils.formattedStringNoSpaces(sharedRelation.FirstVolume.Server.Name, sharedRelation.FirstVolume.Path));
        }
      }

      // The view source is assigned only when entries exist; otherwise its label is collapsed and
      // the view source is left as the XAML set it.
      CollectionViewSource cvsSharedSources = this.Resources["cvsSharedSources"] as CollectionViewSource;

      if (stringSharedSources.Count == 0)
      {    
          tbSharedSources.Visibility = Visibility.Collapsed;
      }
      else
      {   
          cvsSharedSources.Source = stringSharedSources;
          tbSharedSources.Visibility = Visibility.Visible;
      }
      CollectionViewSource cvsSharedTargets = this.Resources["cvsSharedTargets"] as CollectionViewSource;
      if (stringSharedTargets.Count == 0)
      {
          tbSharedTargets.Visibility = Visibility.Collapsed;
      }
          else
      {
          cvsSharedTargets.Source = stringSharedTargets;
          tbSharedTargets.Visibility = Visibility.Visible;
      }
      sourceFolderTextBox.Text = mirror.Source.SnapshotLocation;      
      targetFolderTextBox.Text = mirror.Target.SnapshotLocation;
      // Recorded after the boxes are filled, so a box the user never touched compares equal and is
      // not written back.
      initSourceFolderTextBox = sourceFolderTextBox.Text;
      initTargetFolderTextBox = targetFolderTextBox.Text;
      sourceServerName = mirror.Source.Server.Name;
      targetServerName = mirror.Target.Server.Name;
    }

    /// <summary>
    /// Explicitly pushes the compression slider value and the bandwidth text into their binding
    /// sources on the mirror.
    /// </summary>
    private void Commit()
    {
      compression.GetBindingExpression(System.Windows.Controls.Primitives.RangeBase.ValueProperty).UpdateSource();
      bandwidth.GetBindingExpression(System.Windows.Controls.TextBox.TextProperty).UpdateSource();
    }

    /// <summary>
    /// Apply keeps the window open, and disables applyBtn after a successful commit until an edit
    /// re-enables it. The snapshot locations below are written whether or not the commit ran, and
    /// the recorded values are updated so a later OK does not write them again.
    /// </summary>
    private void OnApply(object sender, RoutedEventArgs e)
    {
      try
      {
        var mirror = this.DataContext as DataKeeper.IMirror;
        if (settingsCanBeChanged(mirror))
        {
          Commit();
          applyBtn.IsEnabled = false;
        } else {
          MessageBox.Show(Properties.Resources.MsgBoxErrApplyProperties, Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
        }
        if (!sourceFolderTextBox.Text.Equals(initSourceFolderTextBox))
        {
          mirror.Source.SnapshotLocation = sourceFolderTextBox.Text;
          initSourceFolderTextBox = sourceFolderTextBox.Text;
        }
        if (!targetFolderTextBox.Text.Equals(initTargetFolderTextBox))
        {
          mirror.Target.SnapshotLocation = targetFolderTextBox.Text;
          initTargetFolderTextBox = targetFolderTextBox.Text;
        }
      }
      catch (Exception ex)
      {
    	  log.Error("MirrorPropertiesWindow.OnApply failed with ", ex);
      }
    }

    private void OnCancel(object sender, RoutedEventArgs e)
    {
      this.Close();
    }

    private void OnCompressionChanged(object sender, RoutedPropertyChangedEventArgs<double> e)
    {
      UpdateButtons();
    }

    /// <summary>
    /// Unlike Apply, this writes the snapshot locations before the check and does not update the
    /// recorded values. The window closes only when the commit is allowed; otherwise it stays open
    /// after the error box.
    /// </summary>
    private void OnOK(object sender, RoutedEventArgs e)
    {
      try
      {
        var mirror = this.DataContext as DataKeeper.IMirror;
        if (!sourceFolderTextBox.Text.Equals(initSourceFolderTextBox))
        {
          mirror.Source.SnapshotLocation = sourceFolderTextBox.Text;
        }
        if (!targetFolderTextBox.Text.Equals(initTargetFolderTextBox))
        {
          mirror.Target.SnapshotLocation = targetFolderTextBox.Text;
        }
        if (settingsCanBeChanged(mirror))
        {
          Commit();
          this.Close();
        }
        else
        {
          MessageBox.Show(Properties.Resources.MsgBoxErrApplyProperties, Properties.Resources.ApplicationName, MessageBoxButton.OK, MessageBoxImage.Error);
        }
      }
      catch (Exception ex)
      {
    	  log.Error("MirrorPropertiesWindow.OnOK failed with ", ex);
      }
    }

    private void OnValueChanged(object sender, System.Windows.Controls.TextChangedEventArgs e)
    {
      UpdateButtons();
    }

    /// <summary>
    /// Change events can fire while InitializeComponent assigns initial values, so nothing is
    /// updated until the window is initialized. Both buttons depend only on whether the bandwidth
    /// field is valid.
    /// </summary>
    private void UpdateButtons()
    {
      if (this.IsInitialized)
      {
        applyBtn.IsEnabled = bandwidth.IsValid();
        okBtn.IsEnabled = bandwidth.IsValid();
      }
    }

    /// <summary>
    /// The dialog result is ignored, because all changes are made by the Apply and OK handlers.
    /// </summary>
    public static void ShowDialog(DataKeeper.IMirror mirror)
    {
      DataKeeperSnapIn.ShowModalWindow(new MirrorPropertiesWindow(mirror));
    }

    /// <summary>
    /// Counts servers that are not alive and are either the source or target server, or are paired
    /// in a shared relationship with the source or target volume. Editing is allowed only when that
    /// count is zero. For example, if target B is down the count is 1 and the result is false. If B
    /// is alive but C, which shares the source volume, is down, the result is also false.
    /// </summary>
    private static bool settingsCanBeChanged(DataKeeper.IMirror mirror)
    {
      int numberOfServers = DataKeeper.DataKeeperService.Instance.Servers.Where(s => !s.IsAlive).Count
              (s => (s.Name == mirror.Source.Server.Name ||
                     s.Name == mirror.Target.Server.Name ||
                     mirror.Job.SharedRelationships.Count(sr => representsThisServerAndVolume(sr, s, mirror.Source) || representsThisServerAndVolume(sr, s, mirror.Target)) > 0));
      return numberOfServers == 0;
    }

    /// <summary>
    /// True when one side of the pair is on the given server and the other side is exactly the
    /// given volume (same server name and path), in either order.
    /// </summary>
    private static bool representsThisServerAndVolume(DataKeeper.ConnectionPair pair, DataKeeper.IServer server, DataKeeper.IVolume volume)
    {
      return (pair.FirstVolume.Server.Name == server.Name && pair.SecondVolume.Server.Name == volume.Server.Name && pair.SecondVolume.Path == volume.Path) ||
             (pair.SecondVolume.Server.Name == server.Name && pair.FirstVolume.Server.Name == volume.Server.Name && pair.FirstVolume.Path == volume.Path);
    }


    /// <summary>
    /// Case-insensitive test that the name contains this machine's host name followed by a dot. So
    /// "HOST.dom" matches, while a bare "HOST" does not.
    /// </summary>
    private bool IsLocalHost (String serverName)
    {
      if (serverName.ToUpper().Contains(Dns.GetHostName().ToUpper() + "."))
        return true;
      else
        return false;
    }

    /// <summary>
    /// For a local server, browsing starts at My Computer and an administrative share path is
    /// turned back into a local one. For example, with server "host.dom", "\\host.dom\c$\snap"
    /// becomes "c:\snap". The replacement is case-sensitive. For a remote server, the source text
    /// box is handed to FrmRemoteBrowse.
    /// </summary>
    private void OnClickSource(object sender, EventArgs e)
    {      
      var dialog = new FolderBrowserDialog();
      if (IsLocalHost(sourceServerName))
      {
        dialog.RootFolder = Environment.SpecialFolder.MyComputer;        
        if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
          sourceFolderTextBox.Text = dialog.SelectedPath.Replace("\\\\" + sourceServerName + "\\c$", "c:");
      }
      else
      {
        FrmRemoteBrowse rb = new FrmRemoteBrowse(sourceServerName, sourceFolderTextBox);
        rb.ShowDialog();
      }
    }

    /// <summary>
    /// Same as OnClickSource, but uses the target server and the target text box.
    /// </summary>
    private void OnClickTarget(object sender, EventArgs e)
    {
      var dialog = new FolderBrowserDialog();
      if (IsLocalHost(targetServerName))
      {
        dialog.RootFolder = Environment.SpecialFolder.MyComputer;
        if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
          targetFolderTextBox.Text = dialog.SelectedPath.Replace("\\\\" + targetServerName + "\\c$", "c:");
      }
      else
      {
        FrmRemoteBrowse rb = new FrmRemoteBrowse(targetServerName, targetFolderTextBox);
        rb.ShowDialog();
      }
    }
  }
}
