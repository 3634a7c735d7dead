/*
 * Builds the MMC scope tree of the snap-in: a root node with a WPF start page holds a jobs node
 * and a reports node, and the jobs node holds one JobScopeNode per job in the DataKeeper service.
 * Every node derives from DataKeeperScopeNode, which keeps the snap-in, wraps WPF user controls as
 * form views and adds the shared create-job, connect and disconnect actions. Job nodes follow
 * their job through PropertyChanged, and the jobs node follows the service's Jobs collection
 * through CollectionChanged. Both handlers move to the snap-in's thread before touching nodes. Job
 * operations ask for confirmation, run on a BackgroundWorker and report through ProgressWindow.
 */
using System;
using System.Windows.Forms.Integration;
using System.Windows.Controls;
using Microsoft.ManagementConsole;
using System.Collections.Specialized;

using DorneVik.Controls;
using DorneVik.Dialogs;
using DorneVik.Dialogs.NewMirror;
using DorneVik.FormViews;
using DorneVik.DataKeeper;
using DorneVik.Views;
using DorneVik.Views.Reports;
using DorneVik.Properties;

namespace DorneVik.ScopeNodes
{
    abstract class DataKeeperScopeNode : Microsoft.ManagementConsole.ScopeNode
    {
        private readonly static log4net.ILog log = log4net.LogManager.GetLogger(typeof(DataKeeperScopeNode));
        /// <summary>
        /// Set once in the constructor; derived nodes reach the snap-in and its DataKeeperService
        /// through the SnapIn property.
        /// </summary>
        private DataKeeperSnapIn snapIn;

        protected DataKeeperScopeNode(DataKeeperSnapIn snapIn)
        {
            this.snapIn = snapIn;
        }
        /// <summary>
        /// Each call goes through EnableAction, so calling this twice on the same collection
        /// enables the existing three actions rather than adding duplicates.
        /// </summary>
        protected void AddCommonActions(ActionsPaneItemCollection actions)
        {
            EnableAction(actions, true, Resources.ActionJobCreateName, Resources.ActionJobCreateDescription, ActionImageIndex.None, null, OnJobCreate);
            EnableAction(actions, true, Resources.ActionServerConnectName, Resources.ActionServerConnectDescription, ActionImageIndex.None, null, OnServerConnect);
            EnableAction(actions, true, Resources.ActionServerDisconnectName, Resources.ActionServerDisconnectDescription, ActionImageIndex.None, null, OnServerDisconnect);
        }

        /// <summary>
        /// Looks for an action by the pair of display name and description. The first match only
        /// has its Enabled flag changed, and its tag and handler stay as they were. Otherwise a new
        /// action is added with the image index and handler given. Items in the collection that are
        /// not Actions are skipped.
        /// </summary>
        public static void EnableAction(ActionsPaneItemCollection actions, bool isEnabled, string displayName, string description, ActionImageIndex image, object tag, Microsoft.ManagementConsole.Action.ActionEventHandler eventHandler)
        {
            foreach (ActionsPaneItem item in actions)
            {
                Microsoft.ManagementConsole.Action action = item as Microsoft.ManagementConsole.Action;
                if (action != null)
                {
                    if (action.DisplayName == displayName && action.Description == description)
                    {
                        action.Enabled = isEnabled;
                        return;
                    }
                }
            }

            // The ActionImageIndex value is passed as the image's integer index in the snap-in's
            // image list.
            Microsoft.ManagementConsole.Action newAction = new Microsoft.ManagementConsole.Action(displayName, description, (int) image, tag);
            newAction.Triggered += eventHandler;
            newAction.Enabled = isEnabled;
            actions.Add(newAction);
        }

        /// <summary>
        /// T must be a WPF UserControl with a parameterless constructor; the form view hosts it
        /// through WpfToFormViewAdapter&lt;T&gt; inside a Windows Forms ElementHost. Every view
        /// made here shows the application name as its title.
        /// </summary>
        protected FormViewDescription CreateFVD<T>() where T: UserControl, IFormViewControl, new()
        {
            FormViewDescription fvd = new FormViewDescription();
            fvd.DisplayName = Resources.ApplicationName;
            fvd.ViewType = typeof(WpfToFormViewAdapter<T>);
            fvd.ControlType = typeof(ElementHost);
            return fvd;
        }
        public void OnJobCreate(object sender, ActionEventArgs e)
        {
            log.Info("Create a job");

            // Only this handler catches and logs; an exception from the connect or disconnect
            // dialogs below goes back to the caller.
            try
            {
                NewJobWindow.ShowDialog(SnapIn.DataKeeperService);
            }
            catch (Exception ex)
            {
                log.Error("Failed to create a job", ex);
            }
        }

        public void OnServerConnect(object sender, ActionEventArgs e)
        {
            AddServerWindow.ShowDialog(SnapIn.DataKeeperService);
        }

        public void OnServerDisconnect(object sender, ActionEventArgs e)
        {
            DisconnectServersWindow.ShowDialog(SnapIn.DataKeeperService);
        }
        protected DataKeeperSnapIn SnapIn
        {
            get { return snapIn; }
        }

    }
    
    partial class JobScopeNode : DataKeeperScopeNode
    {
        private readonly static log4net.ILog log = log4net.LogManager.GetLogger(typeof(JobScopeNode));
        private IJob job;

        /// <summary>
        /// Tag holds the job object itself, which JobsScopeNode.GetJobNode later matches by
        /// reference to find this node.
        /// </summary>
        public JobScopeNode(DataKeeperSnapIn snapIn, IJob job)
            : base(snapIn)
        {
            this.job = job;
            base.Tag = job;
            ViewDescriptions.Clear();

            ViewDescriptions.Add(CreateFVD<JobView>());
            ViewDescriptions.DefaultIndex = 0;

            // The node's name, icon and actions are set from the job before the handler is
            // attached, so the first property change only has to refresh them.
            UpdateNode(true);
            job.PropertyChanged += OnJobPropertyChanged;
        }

        public IJob Job
        {
            get { return job; }
        }

        /// <summary>
        /// The action's Tag must be a System.Action. If it is not, jobAction is null, the log call
        /// throws, and the catch below only logs the failure.
        /// </summary>
        private void OnJobAction(object sender, ActionEventArgs e)
        {
            try
            {
                System.Action jobAction = e.Action.Tag as System.Action;
                log.Info("Perform job action '" + jobAction.Method.Name + "' on job: " + jobAction.Target);

                // No is the preselected button, and only an explicit Yes carries on.
                if (System.Windows.MessageBox.Show(Resources.MsgBoxConfirmJobMirrorsAction, Resources.ApplicationName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Warning, System.Windows.MessageBoxResult.No) == System.Windows.MessageBoxResult.No)
                {
                    log.Info("  --User cancelled");
                    return;
                }

                // An exception thrown inside DoWork does not reach the catch below;
                // BackgroundWorker hands it to RunWorkerCompleted as ev.Error, which picks the
                // error message for the progress window.
                System.ComponentModel.BackgroundWorker worker = new System.ComponentModel.BackgroundWorker();

                worker.DoWork += (s, ev) =>
                    {
                        jobAction.Invoke();
                    };

                worker.RunWorkerCompleted += (s, ev) =>
                    {
                        if (ev.Error == null)
                        {
                            ProgressWindow.Dismiss(Resources.Progress_Success, false);
                        }
                        else
                        {
                            ProgressWindow.Dismiss(Resources.Progress_Error, true);
                        }
                    };

                // The worker is started before the progress window is shown; the window is closed
                // from RunWorkerCompleted through ProgressWindow.Dismiss, with true passed only
                // when an error occurred.
                worker.RunWorkerAsync();
                ProgressWindow.DisplayProgress(Resources.Progress_Title, Resources.Progress_Description);
            }
            catch (Exception ex)
            {
                log.Error("Failed to perform job action", ex);
            }
        }

        /// <summary>
        /// Asks for confirmation with the job name and its mirror count in the message, then
        /// removes the job from the service on a worker thread. The node itself is removed by
        /// JobsScopeNode when the Jobs collection reports the removal.
        /// </summary>
        private void OnJobDelete(object sender, ActionEventArgs e)
        {
            IJob j;
            try
            {
                j = e.Action.Tag as IJob;
                log.Info("Delete job: " + j.Name);

                if (System.Windows.MessageBox.Show(string.Format(Resources.MsgBoxConfirmJobDelete, j.Name, j.Mirrors.Count.ToString()), Resources.ApplicationName, System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question, System.Windows.MessageBoxResult.No) == System.Windows.MessageBoxResult.Yes)
                {
                    System.ComponentModel.BackgroundWorker worker = new System.ComponentModel.BackgroundWorker();

                    worker.DoWork += (s, ev) =>
                        {
                            SnapIn.DataKeeperService.Jobs.Remove(j);
                        };

                    worker.RunWorkerCompleted += (s, ev) =>
                        {
                            if (ev.Error == null)
                            {
                                ProgressWindow.Dismiss(Resources.Progress_Success, false);
                            }
                            else
                            {
                                ProgressWindow.Dismiss(Resources.Progress_Error, true);
                            }
                        };

                    worker.RunWorkerAsync();
                    ProgressWindow.DisplayProgress(Resources.Progress_Title, Resources.Progress_Description);
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed to delete job", ex);
            }
        }

        /// <summary>
        /// A job may raise PropertyChanged from any thread. Off the snap-in's thread, the handler
        /// re-enters itself through SnapIn.Invoke with the same arguments and returns, so
        /// UpdateNode only runs on the snap-in's thread.
        /// </summary>
        private void OnJobPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (SnapIn.InvokeRequired)
            {
                System.ComponentModel.PropertyChangedEventHandler propertyChangeDelegate = OnJobPropertyChanged;
                SnapIn.Invoke(propertyChangeDelegate, new object[] { sender, e });
                return;
            }

            try
            {
                if (log.IsDebugEnabled)
                {
                    log.Debug("OnJobPropertyChanged: " + e.PropertyName);
                }
                UpdateNode(false);
            }
            catch (Exception ex)
            {
                log.Error("Failed to handle job property change", ex);
            }
        }

        private void OnJobRename(object sender, ActionEventArgs e)
        {
            try
            {
                IJob j = e.Action.Tag as IJob;
                log.Info("Rename job: " + j.Name);

                // Only opens the dialog. A name change that raises PropertyChanged reaches the
                // node display name through OnJobPropertyChanged.
                RenameJobWindow.ShowDialog(j);
            }
            catch (Exception ex)
            {
                log.Error("Failed to rename job", ex);
            }
        }
        private void OnJobReverse(object sender, ActionEventArgs e)
        {
            try
            {
                IJob job = e.Action.Tag as IJob;
                log.Info("Reverse job: " + job.Name);

                System.Collections.Generic.List<IMirror> mirrorsToReverse;
                // The dialog gets DataKeeperService.Instance rather than SnapIn.DataKeeperService.
                // It returns false when nothing should be reversed, and otherwise fills
                // mirrorsToReverse.
                if (ChooseMirrorsWindow.ShowDialog(DataKeeperService.Instance, job, out mirrorsToReverse))
                {
                    System.ComponentModel.BackgroundWorker worker = new System.ComponentModel.BackgroundWorker();

                    worker.DoWork += (s, ev) =>
                        {
                            // Mirrors are reversed one after another. If one throws, the remaining
                            // mirrors are not reversed and the progress window reports an error.
                            foreach (IMirror mirror in mirrorsToReverse)
                            {
                                mirror.Reverse();
                            }
                        };

                    worker.RunWorkerCompleted += (s, ev) =>
                        {
                            if (ev.Error == null)
                            {
                                ProgressWindow.Dismiss(Resources.Progress_Success, false);
                            }
                            else
                            {
                                ProgressWindow.Dismiss(Resources.Progress_Error, true);
                            }
                        };

                    worker.RunWorkerAsync();
                    ProgressWindow.DisplayProgress(Resources.Progress_Title, Resources.Progress_Description);
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed to rewind job", ex);
            }
        }
        private void OnMirrorCreate(object sender, ActionEventArgs e)
        {
            // The tag is passed on as an IJob, or as null when it is some other kind of object.
            NewMirrorWizard.ShowDialog(SnapIn.DataKeeperService, e.Action.Tag as IJob);
        }
        /// <summary>
        /// isNewJob is true only from the constructor and is passed on to UpdateActions. Name and
        /// icon are written only when they differ from what the node already shows.
        /// </summary>
        private void UpdateNode(bool isNewJob)
        {
            try
            {
                // Update the node display name, if necessary.
                if (DisplayName != job.Name)
                {
                    DisplayName = job.Name;
                }
                
                int imageIndex;
                switch (job.Status)
                {
                    case MirrorContainerStatus.Mirroring:
                        // Good is used for Mirroring, Bad for Broken and Warning for every other status.
                        imageIndex = (int)ActionImageIndex.Good;
                        break;
                    case MirrorContainerStatus.Broken:
                        imageIndex = (int)ActionImageIndex.Bad;
                        break;
                    default:
                        imageIndex = (int)ActionImageIndex.Warning;
                        break;
                }

                // Update the image, if necessary.
                if (imageIndex != ImageIndex)
                {
                    ImageIndex = imageIndex;
                    // The selected icon follows the status icon, so selecting the node does not
                    // hide the job state.
                    SelectedImageIndex = ImageIndex;
                }

                UpdateActions(ActionsPaneItems, isNewJob);
            }
            catch (Exception ex)
            {
                log.Error("Failed to update job node", ex);
            }
        }
    }

    /// <summary>
    /// Keeps one child JobScopeNode per job in the service's Jobs collection. Children are first
    /// built from the current contents, and later adds and removes arrive through
    /// OnJobsCollectionChanged.
    /// </summary>
    class JobsScopeNode : DataKeeperScopeNode
    {
        private readonly static log4net.ILog log = log4net.LogManager.GetLogger(typeof(JobsScopeNode));

        public JobsScopeNode(DataKeeperSnapIn snapIn)
            : base(snapIn)
        {
            DisplayName = Resources.ScopeJobsName;

            ViewDescriptions.Add(CreateFVD<JobListView>());
            ViewDescriptions.DefaultIndex = 0;

            ImageIndex = (int)ActionImageIndex.Jobs;
            SelectedImageIndex = (int)ActionImageIndex.Jobs;

            foreach (IJob job in SnapIn.DataKeeperService.Jobs)
            {
                Children.Add(new JobScopeNode(snapIn, job));
            }

            SnapIn.DataKeeperService.Jobs.CollectionChanged += OnJobsCollectionChanged;

            // Add an action to create a new job.
            AddCommonActions(ActionsPaneItems);
        }

        /// <summary>
        /// Tag is typed object, so == compares references; the result is null when no child holds
        /// this job object or when the matching child is not a JobScopeNode.
        /// </summary>
        private JobScopeNode GetJobNode(IJob job)
        {
            foreach (ScopeNode node in Children)
            {
                if (node.Tag == job)
                {
                    return node as JobScopeNode;
                }
            }
            return null;
        }

        /// <summary>
        /// Same thread hand-off as JobScopeNode.OnJobPropertyChanged. This matters when a job is
        /// deleted from a BackgroundWorker, because a change event raised by that removal arrives
        /// off the snap-in's thread.
        /// </summary>
        private void OnJobsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (SnapIn.InvokeRequired)
            {
                NotifyCollectionChangedEventHandler collectionChangeDelegate = OnJobsCollectionChanged;
                SnapIn.Invoke(collectionChangeDelegate, new object[] { sender, e });
                return;
            }

            try
            {
                if (log.IsDebugEnabled)
                {
                    log.Debug("OnJobsCollectionChanged: " + e.Action.ToString());
                }

                // Only Add and Remove change the children. Other actions such as Replace, Move or
                // Reset leave them as they are.
                if (e.Action == NotifyCollectionChangedAction.Add)
                {
                    foreach (IJob job in e.NewItems)
                    {
                        Children.Add(new JobScopeNode(SnapIn, job));
                    }
                }
                else if (e.Action == NotifyCollectionChangedAction.Remove)
                {
                    foreach (IJob job in e.OldItems)
                    {
                        JobScopeNode node = GetJobNode(job);
                        // A removed job with no node, for example one that was never added here,
                        // is skipped.
                        if (node != null)
                        {
                            Children.Remove(node);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed to handle change to Jobs collection", ex);
            }
        }
    }

    /// <summary>
    /// Shows a single-select MMC list view. Its two plain ScopeNode children each host a WPF report
    /// as a form view, and each child gets the common actions in its own pane.
    /// </summary>
    class ReportsScopeNode : DataKeeperScopeNode
    {
        private ScopeNode jobReportNode;
        private ScopeNode serverReportNode;

        public ReportsScopeNode(DataKeeperSnapIn snapIn)
            : base(snapIn)
        {
            DisplayName = Resources.ScopeReportsName;

            // Set up the listview app mode

            MmcListViewDescription mlvd = new MmcListViewDescription(Microsoft.ManagementConsole.MmcListViewOptions.SingleSelect);
            mlvd.DisplayName = Resources.ScopeReportsName;
            mlvd.ViewType = typeof(Microsoft.ManagementConsole.MmcListView);

            ViewDescriptions.Add(mlvd);
            ViewDescriptions.DefaultIndex = 0;

            ImageIndex = (int)ActionImageIndex.Reports;
            SelectedImageIndex = (int)ActionImageIndex.Reports;

            // These children are plain ScopeNodes rather than DataKeeperScopeNodes, so their
            // actions are added here through this node's AddCommonActions, which routes them to
            // this node's handlers.
            jobReportNode = new ScopeNode();
            jobReportNode.DisplayName = Resources.ScopeReportJob;
            jobReportNode.ViewDescriptions.Add(CreateFVD<JobOverviewReport>());
            jobReportNode.ViewDescriptions.DefaultIndex = 0;
            jobReportNode.ImageIndex = (int)ActionImageIndex.Report;
            jobReportNode.SelectedImageIndex = (int)ActionImageIndex.Report;
            AddCommonActions(jobReportNode.ActionsPaneItems);
            Children.Add(jobReportNode);

            serverReportNode = new ScopeNode();
            serverReportNode.DisplayName = Resources.ScopeReportServer;
            serverReportNode.ViewDescriptions.Add(CreateFVD<ServerOverviewReport>());
            serverReportNode.ViewDescriptions.DefaultIndex = 0;
            serverReportNode.ImageIndex = (int)ActionImageIndex.Report;
            serverReportNode.SelectedImageIndex = (int)ActionImageIndex.Report;
            AddCommonActions(serverReportNode.ActionsPaneItems);
            Children.Add(serverReportNode);

            // Add an action to create a new job.
            AddCommonActions(ActionsPaneItems);
        }

        public ScopeNode JobReportNode
        {
            get { return jobReportNode; }
        }

        public ScopeNode ServerReportNode
        {
            get { return serverReportNode; }
        }
    }

    /// <summary>
    /// Top of the tree. It shows the start page, creates the jobs and reports nodes with the same
    /// snap-in, and adds them as children in that order.
    /// </summary>
    class RootScopeNode : DataKeeperScopeNode
    {
        private readonly static log4net.ILog log = log4net.LogManager.GetLogger(typeof(RootScopeNode));

        private JobsScopeNode jobsScopeNode;
        private ReportsScopeNode reportsScopeNode;

        public RootScopeNode(DataKeeperSnapIn snapIn)
            : base(snapIn)
        {
            DisplayName = Resources.ApplicationName;
            ImageIndex = (int)ActionImageIndex.App;
            SelectedImageIndex = (int)ActionImageIndex.App;

            ViewDescriptions.Add(CreateFVD<StartPage>());
            ViewDescriptions.DefaultIndex = 0;

            jobsScopeNode = new JobsScopeNode(snapIn);
            reportsScopeNode = new ReportsScopeNode(snapIn);


            Children.Add(jobsScopeNode);
            Children.Add(reportsScopeNode);

            // Add an action to create a new job.
            AddCommonActions(ActionsPaneItems);
        }

        public JobsScopeNode JobsScopeNode
        {
            get { return jobsScopeNode; }
        }

        public ReportsScopeNode ReportsScopeNode
        {
            get { return reportsScopeNode; }
        }
    }
}
