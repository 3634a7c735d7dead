/*
 * Shows the service's split-brained mirrors by making them the control's data context, and opens a
 * resolution dialog for the mirror tied to a clicked hyperlink.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using log4net;
using DorneVik.Dialogs;
using DorneVik.DataKeeper;

namespace DorneVik.Controls
{
    /// <summary>
    /// Interaction logic for SplitBrainCtrl.xaml
    /// </summary>
    public partial class SplitBrainCtrl : UserControl
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(SplitBrainCtrl));

        public SplitBrainCtrl()
        {
            InitializeComponent();

            DataContext = DataKeeperService.Instance.SplitBrainedMirrors;
        }

        private void OnResolve(object sender, RoutedEventArgs e)
        {
            // Relies on the sender being a Hyperlink whose Tag holds the mirror.
            var m = (sender as Hyperlink).Tag as IMirror;
            ResolveSplitbrainsWindow.ShowDialog(m);
        }
    }
}
