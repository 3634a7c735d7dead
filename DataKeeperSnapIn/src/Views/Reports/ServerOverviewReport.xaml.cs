using System.Windows.Controls;

using Microsoft.ManagementConsole;

namespace DorneVik.Views.Reports
{
    /// <summary>
    /// Report of every connected server: its state, versions, addresses and volumes.
    /// </summary>
    public partial class ServerOverviewReport : UserControl, IFormViewControl
    {
        public ServerOverviewReport()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The report binds to the service's servers, so it follows them as they change.
        /// </summary>
        public void Initialize(FormView view)
        {
            this.DataContext = (view.SnapIn as DataKeeperSnapIn).DataKeeperService;
        }
    }
}
