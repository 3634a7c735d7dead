using System.ComponentModel;
using System.Windows;

namespace DorneVik.Dialogs
{
    /// <summary>
    /// The wait window shown while a background worker runs. DisplayProgress shows it modally and
    /// returns only once the worker's completion handler has called Dismiss; the user cannot close
    /// it. Progress windows may nest: Dismiss closes the innermost one.
    /// </summary>
    public partial class ProgressWindow : Window
    {
        private static ProgressWindow current;

        private ProgressWindow previous;
        private bool dismissed;

        private ProgressWindow(string title, string description)
        {
            InitializeComponent();
            Title = title;
            this.description.Text = description;
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            e.Cancel = !dismissed;
            base.OnClosing(e);
        }

        public static void DisplayProgress(string title, string description)
        {
            var window = new ProgressWindow(title, description);
            window.previous = current;
            current = window;
            try
            {
                DataKeeperSnapIn.ShowModalWindow(window);
            }
            finally
            {
                current = window.previous;
            }
        }

        /// <summary>
        /// Closes the window on display; from another thread the close is passed to the window's.
        /// </summary>
        public static void Dismiss()
        {
            var window = current;
            if (window == null)
            {
                return;
            }
            window.dismissed = true;
            if (window.Dispatcher.CheckAccess())
            {
                window.Close();
            }
            else
            {
                window.Dispatcher.BeginInvoke(new System.Action(window.Close));
            }
        }

        /// <summary>
        /// Closes the window and tells the outcome: isError marks message as an error.
        /// </summary>
        public static void Dismiss(string message, bool isError)
        {
            Dismiss();
            MessageBox.Show(message, Properties.Resources.ApplicationName, MessageBoxButton.OK,
                isError ? MessageBoxImage.Error : MessageBoxImage.Information);
        }
    }
}
