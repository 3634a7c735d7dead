using System;
using System.Windows;
using System.Windows.Controls;

using Microsoft.ManagementConsole;

using log4net;

namespace DorneVik.Views
{
    /// <summary>
    /// The root node's view: an overview of the product, links to the jobs and to the reports,
    /// and the split-brained mirrors to resolve.
    /// </summary>
    public partial class StartPage : UserControl, IFormViewControl
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(StartPage));

        private FormView mmcView;
        private DataKeeperSnapIn snapIn;

        public StartPage()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The page reads the service's servers and split-brained mirrors.
        /// </summary>
        public void Initialize(FormView view)
        {
            this.mmcView = view;
            this.snapIn = view.SnapIn as DataKeeperSnapIn;
            this.DataContext = this.snapIn.DataKeeperService;
        }

        private void OnManageJobs(object sender, RoutedEventArgs e)
        {
            SelectScopeNode(this.snapIn.RootNode.JobsScopeNode);
        }

        private void OnJobsReport(object sender, RoutedEventArgs e)
        {
            SelectScopeNode(this.snapIn.RootNode.ReportsScopeNode.JobReportNode);
        }

        private void OnServersReport(object sender, RoutedEventArgs e)
        {
            SelectScopeNode(this.snapIn.RootNode.ReportsScopeNode.ServerReportNode);
        }

        private void SelectScopeNode(ScopeNode node)
        {
            try
            {
                this.mmcView.SelectScopeNode(node);
            }
            catch (Exception ex)
            {
                log.Error("Failed to select scope node", ex);
            }
        }
    }
}
