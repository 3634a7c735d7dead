/*
 * A WPF list hosted in an MMC form view shows the child scope nodes of the jobs scope node and
 * passes user input back to MMC. Initialize must run first. It stores the form view and the jobs
 * node, binds the list to the node's children, and subscribes to the service's job collection so
 * the list is rebound whenever jobs change. Double-click moves MMC to the clicked job's node,
 * right-click opens the MMC context menu, and a selection change publishes the selected job to
 * MMC's selection data and actions pane. Exceptions in the handlers are logged rather than
 * rethrown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Microsoft.ManagementConsole;
using log4net;
using DorneVik.DataKeeper;
using DorneVik.ScopeNodes;
using DorneVik.Dialogs;
using System.Collections.Specialized;
using System.Windows.Threading;

namespace DorneVik.Views
{
    /// <summary>
    /// Interaction logic for JobListView.xaml
    /// </summary>
    public partial class JobListView : UserControl, IFormViewControl
    {
        /// <summary>
        /// Logger.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(
            System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// View.
        /// </summary>
        private FormView mmcView = null;

        /// <summary>
        /// Jobs scope node.
        /// </summary>
        private JobsScopeNode jobsNode = null;

        /// <summary>
        /// Constructor.
        /// </summary>
        public JobListView()
        {
            // A XAML load failure is logged instead of thrown, so construction still completes.
            try
            {
                InitializeComponent();
            }
            catch (Exception e)
            {
                JobListView.log.Error("Failed to create JobListView", e);
            }
        }

        /// <summary>
        /// Initializes the control.
        /// </summary>
        /// <param name="view">Form view.</param>
        public void Initialize(FormView view)
        {
            // The IsDebugEnabled check skips building the concatenated message when debug logging
            // is off.
            if (log.IsDebugEnabled)
            {
                log.Debug("Initialize: " + view.ScopeNode.Tag);
            }

            // Every handler below reads mmcView and jobsNode, so input events rely on Initialize
            // having run first.
            this.mmcView = view;
            this.jobsNode = view.ScopeNode as JobsScopeNode;

            // Update view.
            this.jobs.ItemsSource = this.jobsNode.Children;

            // Hook collection change event.
            (view.SnapIn as DataKeeperSnapIn).DataKeeperService.Jobs.CollectionChanged += new NotifyCollectionChangedEventHandler(OnJobsCollectionChanged);
        }

        /// <summary>
        /// Double click event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // Find node.
                DependencyObject depObj = this.jobs.InputHitTest(e.GetPosition(this.jobs)) as DependencyObject;
                // InputHitTest returns the innermost visual under the pointer, such as a text
                // element inside the item template. Walking up through VisualTreeHelper.GetParent
                // climbs to the enclosing ListBoxItem container. If the walk reaches null first,
                // as it does for a click on empty list space, the handler returns without
                // navigating.
                while (!(depObj is ListBoxItem))
                {
                    if (depObj == null)
                    {
                        return;
                    }
                    depObj = VisualTreeHelper.GetParent(depObj);
                }

                // ItemFromContainer maps the container back to its bound item, one of
                // jobsNode.Children. The as-cast gives null for anything other than a
                // JobScopeNode, and then no navigation happens.
                JobScopeNode node = this.jobs.ItemContainerGenerator.ItemFromContainer(depObj as ListBoxItem) as JobScopeNode;
                if (node != null)
                {
                    this.mmcView.SelectScopeNode(node);
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed to handle double-click", ex);
            }
        }

        /// <summary>
        /// Jobs collection changed event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        void OnJobsCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // The service's collection can raise CollectionChanged off the UI thread, so
            // Dispatcher.Invoke runs the rebind on the control's thread and the caller waits for
            // it. ItemsSource is set to null first because assigning the same Children reference
            // again would not change the dependency property, and the list would not regenerate
            // its items.
            this.Dispatcher.Invoke(DispatcherPriority.Normal, new System.Action(() => {
                this.jobs.ItemsSource = null;
                this.jobs.ItemsSource = this.jobsNode.Children;
            }));
        }

        /// <summary>
        /// Right button up event handler.
        /// </summary>
        /// <param name="e">Event data.</param>
        protected override void OnMouseRightButtonUp(MouseButtonEventArgs e)
        {
            try
            {
                base.OnMouseRightButtonUp(e);

                // MousePosition gives screen coordinates for the menu. The flag is true only when
                // the point hits an element inside the jobs list.
                this.mmcView.ShowContextMenu(System.Windows.Forms.Control.MousePosition,
                    this.jobs.InputHitTest(e.GetPosition(this.jobs)) != null);
            }
            catch (Exception ex)
            {
                log.Warn("Failed to handle right button up", ex);
            }
        }

        /// <summary>
        /// Selected items changed event handler.
        /// </summary>
        /// <param name="sender">Object raising event.</param>
        /// <param name="e">Event data.</param>
        private void OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            try
            {
                // AddedItems is empty when the selection is cleared. In that case MMC's selection
                // data is cleared too, so no job stays published as selected.
                if (e.AddedItems.Count > 0)
                {
                    JobScopeNode node = e.AddedItems[0] as JobScopeNode;
                    // The action group is titled with the job's name, the node is registered as
                    // the selected object, and then the node fills the actions pane items.
                    this.mmcView.SelectionData.DisplayName = String.Format(DorneVik.Properties.Resources.ActionsGroupJob, node.Job.Name);
                    this.mmcView.SelectionData.Update(node, false, null, null);
                    node.UpdateActions(this.mmcView.SelectionData.ActionsPaneItems, true);
                }
                else
                {
                    this.mmcView.SelectionData.Clear();
                }
            }
            catch (Exception ex)
            {
                log.Error("Failed to handle selection change", ex);
            }
        }
    }
}
