/*
 * A WPF form-view control shows a single job. Initialize sets the DataContext to the job of the
 * view's JobScopeNode and listens for changes to that job's mirror collection. Selecting a mirror
 * in the targets list publishes it to MMC's selection data and actions pane and points the source,
 * target and mirror tabs at it. It also subscribes to the mirror's PropertyChanged: state changes
 * refresh the actions and relationship changes refresh the server tabs. The subscription is
 * removed when the mirror is deselected. Action handlers take a delegate or mirror from the
 * action's Tag: mirror actions and deletion run on a BackgroundWorker behind a progress window,
 * while properties, job reassignment and shared volumes open dialogs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using Microsoft.ManagementConsole;

using log4net;
using DorneVik.DataKeeper;
using DorneVik.Dialogs;
using DorneVik.Views;
using System.ComponentModel;
using DorneVik.Dialogs.SharedVolumes;
using DorneVik.Shared;
using DorneVik.Model.DataReplication;

namespace DorneVik.Views
{
    /// <summary>
    /// Interaction logic for JobView.xaml
    /// </summary>
    public partial class JobView : UserControl, IFormViewControl
    {
        #region Data Members

        /// <summary>
        /// Logger.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// SnapIn.
        /// </summary>
        private DataKeeperSnapIn snapIn;

        /// <summary>
        /// View.
        /// </summary>
        private FormView mmcView;

        /// <summary>
        /// Job.
        /// </summary>
        private IJob job;
        #endregion

        #region Constructor

        /// <summary>
        /// Constructor.
        /// </summary>
        public JobView()
        {
            InitializeComponent();
        }
        #endregion

        #region IFormViewControl interface

        /// <summary>
        /// Initializes the control.
        /// </summary>
        /// <param name="view">Form view.</param>
        public void Initialize(FormView view)
        {
            if (log.IsDebugEnabled)
            {
                log.Debug("Initialize: " + view.ScopeNode.Tag);
            }
            // All handlers depend on mmcView, snapIn and job, so Initialize has to run before any
            // action or selection event arrives.
            this.mmcView = view;
            this.snapIn = view.SnapIn as DataKeeperSnapIn;
            // The scope node is cast to JobScopeNode and dereferenced straight away, so this view
            // works only under a job scope node.
            this.job = (view.ScopeNode as ScopeNodes.JobScopeNode).Job;

            // Update view.
            this.DataContext = this.job;

            // Hook listener.
            this.job.Mirrors.CollectionChanged += new System.Collections.Specialized.NotifyCollectionChangedEventHandler(OnMirrorsCollectionChanged);
        }
        #endregion

        #region Event Handlers

        /// <summary>
        /// Mirrors collection changed event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnMirrorsCollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            try
            {
                // For a Remove, each removed mirror is compared by server name, not by reference,
                // with the server each tab currently shows. Only a tab whose server matches the
                // removed mirror's source or target server is cleared.
                if (e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Remove)
                {
                    // We have just removed a mirror therefore there isn't a mirror attached any more.
                    foreach (IMirror removedMirror in e.OldItems)
                    {
                        if ((this.SourceTab.DataContext as IServer).Name == removedMirror.Source.Server.Name)
                        {
                            this.SourceTab.ClearResources();
                        }
                        if ((this.TargetTab.DataContext as IServer).Name == removedMirror.Target.Server.Name)
                        {
                            this.TargetTab.ClearResources();
                        }
                    }
                    // Returning here keeps the removal path from falling through to the rebind
                    // below.
                    return;
                }

                // We have just rebound a mirror.
                IMirror mirror = this.job.Mirrors[0];
                // Every other action (Add, Replace, Move, Reset) rebinds the three tabs to the
                // job's first mirror, whichever item changed. If the collection is empty, the
                // index throws and the catch below logs it.
                this.SourceTab.DataContext = mirror.Source.Server;
                this.TargetTab.DataContext = mirror.Target.Server;
                // Refresh comes after the DataContext assignment because the tab's evaluation
                // reads its server from DataContext. In the reverse order it would work against
                // the previous server.
                this.SourceTab.Refresh(mirror);
                this.TargetTab.Refresh(mirror);
                this.MirrorTab.DataContext = mirror;
                return;
            }
            catch( Exception ex )
            {
                log.Error("JobView.OnMirrorsCollectionChanged failed with exception " + ex);
            }
        }

        /// <summary>
        /// Mirror action event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnMirrorAction(object sender, ActionEventArgs e)
        {
            try
            {
                // Get commands.
                System.Action mirrorAction = e.Action.Tag as System.Action;
                // Tag is expected to hold a parameterless System.Action. Its method name is logged
                // here and then used to decide whether to confirm.
                log.Info(String.Format("Perform mirror action '{0}'", mirrorAction.Method.Name));
                // Confirm if breaking mirror
                if (mirrorAction.Method.Name.Contains("Break"))
                {
                    // Only actions whose delegate method name contains "Break" ask for
                    // confirmation. Answering No returns before any worker is created, and all
                    // other actions run without a prompt.
                    if (MessageBox.Show(Properties.Resources.MsgBoxConfirmMirrorBreak, Properties.Resources.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                    {
                        return;
                    }
                }
                // The action runs on a worker thread. An exception it throws is captured by
                // BackgroundWorker and shows up as ev.Error in RunWorkerCompleted instead of
                // reaching the catch below. RunWorkerCompleted runs on the UI thread that started
                // the worker, so the progress window is dismissed from that thread.
                BackgroundWorker worker = new BackgroundWorker();
                worker.DoWork += (object s, DoWorkEventArgs ev) =>
                {
                    mirrorAction.Invoke();
                };
                worker.RunWorkerCompleted += (object s, RunWorkerCompletedEventArgs ev) =>
                {
                    if (ev.Error == null)
                    {
                        ProgressWindow.Dismiss(Properties.Resources.Progress_Success, false);
                    }
                    else
                    {
                        ProgressWindow.Dismiss(Properties.Resources.Progress_Error, true);
                    }
                };
                worker.RunWorkerAsync();
                // The progress window opens after the worker has started. The completion handler
                // closes it with a success or error message.
                ProgressWindow.DisplayProgress(Properties.Resources.Progress_Title, Properties.Resources.Progress_Description);
            }
            catch (Exception ex)
            {
                log.Error("Failed to perform job action", ex);
            }
        }

        /// <summary>
        /// Mirror delete.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnMirrorDelete(object sender, ActionEventArgs e)
        {
            IMirror mirror;
            try
            {
                mirror = e.Action.Tag as IMirror;
                log.Info("Delete mirror");
                // The two prompts differ only in their message: deleting the job's only remaining
                // mirror uses the last-mirror wording. Both default to No, and any answer other
                // than Yes, including closing the box, cancels.
                if (mirror.Job.Mirrors.Count == 1)
                {
                    if (MessageBox.Show(Properties.Resources.MsgBoxConfirmLastMirrorDelete,
                        Properties.Resources.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question,
                        MessageBoxResult.No) != MessageBoxResult.Yes)
                    {
                        return;
                    }
                }
                else
                {
                    if (MessageBox.Show(Properties.Resources.MsgBoxConfirmMirrorDelete,
                        Properties.Resources.ApplicationName, MessageBoxButton.YesNo, MessageBoxImage.Question,
                        MessageBoxResult.No) != MessageBoxResult.Yes)
                    {
                        return;
                    }
                }
                BackgroundWorker worker = new BackgroundWorker();
                worker.DoWork += (object s, DoWorkEventArgs ev) =>
                {
                    // The removal goes through snapIn.Invoke, so the collection and its
                    // CollectionChanged handlers run on the snap-in's thread rather than the
                    // worker's. That change reaches OnMirrorsCollectionChanged as a Remove, and
                    // the matching tabs are cleared.
                    this.snapIn.Invoke(new System.Action(() =>
                    {
                        mirror.Job.Mirrors.Remove(mirror);
                    }));
                };
                worker.RunWorkerCompleted += (object s, RunWorkerCompletedEventArgs ev) =>
                {
                    if (ev.Error == null)
                    {
                        ProgressWindow.Dismiss(Properties.Resources.Progress_Success, false);
                    }
                    else
                    {
                        ProgressWindow.Dismiss(Properties.Resources.Progress_Error, true);
                    }
                };
                worker.RunWorkerAsync();
                ProgressWindow.DisplayProgress(Properties.Resources.Progress_Title, Properties.Resources.Progress_Description);
            }
            catch (Exception ex)
            {
                log.Error("Failed to delete mirror", ex);
            }
        }

        /// <summary>
        /// Mirror properties action event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnMirrorProperties(object sender, ActionEventArgs e)
        {
            try
            {
                // This overload serves the MMC action, which carries the mirror in its Tag. The
                // RoutedEventArgs overload below serves a WPF event and reads the mirror from the
                // targets list's current selection instead.
                IMirror mirror = e.Action.Tag as IMirror;
                if (log.IsDebugEnabled)
                {
                    log.Debug("Mirror properties");
                }
                MirrorPropertiesWindow.ShowDialog(mirror);
            }
            catch (Exception ex)
            {
                log.Error("Failed to display mirror properties", ex);
            }
        }

        /// <summary>
        /// Mirror properties action event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnMirrorProperties(object sender, RoutedEventArgs e)
        {
            try
            {
                // If nothing is selected, SelectedItem is null, and that null is passed on to the
                // dialog.
                IMirror mirror = this.targets.SelectedItem as IMirror;
                if (log.IsDebugEnabled)
                {
                    log.Debug("Mirror properties");
                }
                MirrorPropertiesWindow.ShowDialog(mirror);
            }
            catch (Exception ex)
            {
                log.Error("Failed to display mirror properties", ex);
            }
        }

        /// <summary>
        /// Mirror reassign job event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnMirrorReassignJob(object sender, ActionEventArgs e)
        {
            try
            {
                IMirror mirror = e.Action.Tag as IMirror;
                if (log.IsDebugEnabled)
                {
                    log.Debug("Reassign mirror's job");
                }
                // The reassignment dialog receives the whole DataKeeperService together with the
                // mirror.
                ReassignJobWindow.ShowDialog(this.snapIn.DataKeeperService, mirror);
            }
            catch (Exception ex)
            {
                log.Error("Failed to assign mirror's job", ex);
            }
        }

        /// <summary>
        /// Mirror property changed event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnMirrorPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // sender is the mirror subscribed in OnSelectedMirrorChanged. Only the three state
            // properties change which actions apply, so only they rebuild the actions pane,
            // passing false where a new selection passes true. A JobRelationships change refreshes
            // both tabs so their shared-system lists are recomputed. All other properties are
            // ignored.
            if (e.PropertyName == "State" || e.PropertyName == "ServerState" || e.PropertyName == "VolumeState")
            {
                UpdateActions(this.mmcView.SelectionData.ActionsPaneItems, sender as IMirror, false);
            }
            if (e.PropertyName == "JobRelationships")
            {
                SourceTab.Refresh(sender as IMirror);
                TargetTab.Refresh(sender as IMirror);
            }
        }

        /// <summary>
        /// Mirror shared volumes action event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnMirrorSharedVolumes(object sender, ActionEventArgs e)
        {
            try
            {
                IMirror mirror = e.Action.Tag as IMirror;
                log.Info("Manage shared volumes(s)");
                // Both tabs are refreshed after the wizard returns, so their shared-system lists
                // reflect any changes made in it.
                SharedVolumesWizard.ShowDialog(this.snapIn.DataKeeperService, mirror);
                SourceTab.Refresh(mirror);
                TargetTab.Refresh(mirror);
            }
            catch (Exception ex)
            {
                log.Error("Failed to rename job", ex);
            }
        }

        /// <summary>
        /// Right button up event handler.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected override void OnMouseRightButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseRightButtonUp(e);

            try
            {                
                // The flag is true only when the click lands on an element of the targets list. A
                // failure is logged together with the click position relative to that list.
                this.mmcView.ShowContextMenu(System.Windows.Forms.Control.MousePosition,
                    this.targets.InputHitTest(e.GetPosition(this.targets)) != null);
            }
            catch (Exception ex)
            {
                log.Warn("Failed to handle right button up in JobView and position is " + e.GetPosition(this.targets).ToString(), ex);
            }
        }

        /// <summary>
        /// Selected mirror changed event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnSelectedMirrorChanged(object sender, SelectionChangedEventArgs e)
        {
            // Unsubscribing has its own try, so a failure here cannot stop the new selection from
            // being shown. Without it, a deselected mirror's property changes would keep
            // rebuilding the actions pane for whatever is selected now.
            try
            {
                // Unregister for the PropertyChanged event on the removed item.
                foreach (IMirror removedMirror in e.RemovedItems)
                {
                    removedMirror.PropertyChanged -= OnMirrorPropertyChanged;
                }
            }
            catch (Exception pcEx)
            {
                log.Warn("Failed to unregister for PropertyChanged event on mirror", pcEx);
            }
            
            try
            {
                if (e.AddedItems.Count > 0)
                {
                    // Something new was selected.

                    IMirror mirror = e.AddedItems[0] as IMirror;
                    // The actions pane items are cleared before UpdateActions fills them, so
                    // actions from the previous selection do not remain.
                    this.mmcView.SelectionData.Update(mirror, false, null, null);
                    this.mmcView.SelectionData.ActionsPaneItems.Clear();

                    // Update group and actions. Selection should be a mirror.
                    this.mmcView.SelectionData.DisplayName = String.Format(DorneVik.Properties.Resources.ActionsGroupMirrorTarget, mirror.Target.Server.Name, mirror.Target.Name);
                    UpdateActions(this.mmcView.SelectionData.ActionsPaneItems, mirror, true);
                    // The subscription is made after the first fill of actions. From then on,
                    // state and relationship changes on this mirror are handled by
                    // OnMirrorPropertyChanged.
                    mirror.PropertyChanged += OnMirrorPropertyChanged;
                    // This is the same tab binding as the rebind path in
                    // OnMirrorsCollectionChanged, but for the selected mirror rather than the
                    // job's first one.
                    SourceTab.DataContext = mirror.Source.Server;
                    TargetTab.DataContext = mirror.Target.Server;
                    SourceTab.Refresh(mirror);
                    TargetTab.Refresh(mirror);
                    MirrorTab.DataContext = mirror;
                }
                else
                {
                    // Nothing is displayed....
                    this.mmcView.SelectionData.Clear();
                }
            }
            catch (Exception ex)
            {
                log.Warn("Failed to update after selected target changed", ex);
            }
        }
        #endregion
    }
}
