using EmTray.Properties;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Security.Principal;
using System.Windows.Forms;

namespace EmTray
{
    // Prompt is a utility class with the sole purpose of displaying a small forms textbox to manage user input.
    public static class Prompt
    {
        /// <summary>
        /// Passes an empty prefill, so the box opens blank.
        /// </summary>
        public static string GetInput(string text, string title)
        {
            return GetInput(text, title, "");
        }
        // Make it possible to prefill the textbox
        public static string GetInput(string text, string title, string pre_fill)
        {
            // Create new form
            Form prompt = new Form();

            // Set width and height
            prompt.Width = 300;
            prompt.Height = 150;

            // Set form to non resizable dialog window
            prompt.FormBorderStyle = FormBorderStyle.FixedDialog;

            // Set the title
            prompt.Text = title;

            // Center the window on the screen
            prompt.StartPosition = FormStartPosition.CenterScreen;

            // Label displaying the input text
            Label textLabel = new Label() { Left = 25, Top = 20, Width = prompt.Width - 25, Text = text, TextAlign = ContentAlignment.MiddleCenter };

            // Create text box etc..
            TextBox textBox = new TextBox() { Left = 25, Top = (textLabel.Bottom + 10), Width = prompt.Width - 50 };
            textBox.Text = pre_fill;
            // Cancel sits 125 pixels in from the 300-pixel form edge and OK 85 pixels left of it,
            // which gives a 10-pixel gap between two 75-wide buttons.
            Button cancel = new Button() { Text = Resources.BUTTON_LABEL_CANCEL, Left = prompt.Width - 125, Width = 75, Top = (textBox.Bottom + 10) };
            Button confirmation = new Button() { Text = Resources.BUTTON_LABEL_OK, Left = cancel.Left - 85, Width = 75, Top = cancel.Top};

            // Create a cancel and ok action
            confirmation.Click += (sender, e) => { prompt.DialogResult = DialogResult.OK; prompt.Close(); };
            cancel.Click += (sender, e) => { prompt.DialogResult = DialogResult.Cancel; prompt.Close(); };

            // Add the controls to the form
            prompt.Controls.Add(textBox);
            prompt.Controls.Add(cancel);
            prompt.Controls.Add(confirmation);
            prompt.Controls.Add(textLabel);

            // Override accept (enter) and cancel (esc) key handling
            prompt.AcceptButton = confirmation;
            // Without this, Esc would not close the dialog and only the title bar close button
            // would cancel.
            prompt.CancelButton = cancel;

            // ShowDialog is a modal form, which closing hides but does not dispose
            prompt.ShowDialog();
            string input = textBox.Text;
            prompt.Dispose();

            // Result
            if (prompt.DialogResult == DialogResult.OK)
            {
                // Only the OK button, or Enter through AcceptButton, reaches this branch, so an
                // empty box returns an empty string rather than null.
                return input;
            }
            else
            {
                // Cancel, Esc and closing the window all end here, so null always means the user
                // backed out.
                return null;
            }
        }
    }
}
