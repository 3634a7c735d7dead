using System.Windows.Controls;

using Microsoft.ManagementConsole;

namespace DorneVik.Views.Reports
{
    /// <summary>
    /// Report of every job and its mirrors, with the systems and addresses sharing their volumes.
    /// </summary>
    public partial class JobOverviewReport : UserControl, IFormViewControl
    {
        public JobOverviewReport()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The report binds to the service's jobs, so it follows them as they change.
        /// </summary>
        public void Initialize(FormView view)
        {
            this.DataContext = (view.SnapIn as DataKeeperSnapIn).DataKeeperService;
        }
    }
}
