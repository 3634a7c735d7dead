using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DorneVik.Controls
{
    /// <summary>
    /// A derivative of TextBox which allows display of a hinting prompt when the 
    /// TextBox is empty
    /// </summary>
    public class PromptingTextBox : TextBox 
    {
        /// <summary>
        /// Default prompt when none is set in markup.
        /// </summary>
        public static readonly DependencyProperty PromptProperty =
            DependencyProperty.Register("Prompt", typeof(string), typeof(PromptingTextBox),
                new PropertyMetadata("<Type here>"));

        /// <summary>
        /// Plain field, not a dependency property, so it cannot be bound or styled.
        /// </summary>
        private bool isNumeric = false;

        public PromptingTextBox()
        {
            Loaded += OnLoaded;
        }

        private void DoValidation()
        {
            if (IsValid())
            {
                Background = validBrush;
                return;
            }
            // Otherwise, show invalid color
            Background = invalidBrush;
        }

        /// <summary>
        /// Used to indicate if allow only numeric values
        /// </summary>
        public bool IsNumeric
        {
            get { return isNumeric; }
            set { isNumeric = value; }
        }

        /// <summary>
        /// Used to determine if field is invalid
        /// </summary>
        public bool IsValid ()
        {
            int x;
            // Empty text is always invalid; with IsNumeric set the text must also fit in an Int32,
            // so "3000000000" or "1.5" fails.
            return Text.Length > 0 && (!IsNumeric || Int32.TryParse(Text, out x));
        }

        /// <summary>
        /// Gets or sets the prompt text or returns null when no prompt is in effect
        /// </summary>
        public string Prompt 
        {
            get { return (string)GetValue(PromptProperty); }
            set { SetValue(PromptProperty, value); }
        }

        private static readonly Brush invalidBrush = 
            new SolidColorBrush(Color.FromArgb(0xFF, 0xff, 0xbb, 0xbb));

        /// <summary>
        /// Hides TextBox.Text with new rather than override, so callers holding a TextBox reference
        /// see the raw prompt instead of an empty string.
        /// </summary>
        public string Text
        {
            get 
            {
                // Return empty string when prompt is in effect
                if (TextIsPrompt)
                {
                    return "";
                }
                return base.Text;
            }
            set { base.Text = value; }
        }

        public bool TextIsPrompt
        {
            // The prompt is stored in base.Text, so a user who types exactly the prompt string is
            // treated as empty.
            get { return base.Text == Prompt; }
        }

        private static readonly Brush validBrush = new SolidColorBrush(Color.FromArgb(0xFF, 0xff, 0xff, 0xff));

        
        /// <summary>
        /// Handle Got Focus event by removing prompt to allow user text entry,
        /// while updating appearance settings
        /// </summary>
        protected override void OnGotFocus(RoutedEventArgs e)
        {
            // Remove markers to show user has focus
            if (ReferenceEquals(Foreground, SystemColors.GrayTextBrush))
            {
                Foreground = SystemColors.ControlTextBrush;
                FontStyle = FontStyles.Normal;
                base.Text = "";
            }
            base.OnGotFocus(e);
        }

        
        /// <summary>
        /// Handle Loaded event by displaying prompt if previously empty
        /// and by displaying valid/invalid color scheme
        /// </summary>
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Want to display a prompt whenever the TextBox does NOT have "focus", but IS empty.
            // This is done with both the Loaded and LostFocus methods...Loaded
            // sets the correct state the first time, and LostFocus handles changes in state
            // once loaded.

            // Any changes to the Foreground/Font attributes will be undone when the user
            // ENTERS this TextBox the next time, which the GotFocus method handles.
            if (Text.Trim().Length == 0 && !IsFocused)
            {
                Foreground = SystemColors.GrayTextBrush;
                FontStyle = FontStyles.Italic;
                base.Text = Prompt;
            }

            // Runs after the prompt is set, so an empty box shows the invalid colour even while
            // its prompt is displayed.
            DoValidation();
        }

        /// <summary>
        /// Handle Lost Focus event by displaying prompt if previously empty
        /// </summary>
        protected override void OnLostFocus(RoutedEventArgs e)
        {
            // Want to display a prompt whenever the TextBox does NOT have "focus", but IS empty.
            if (Text.Trim().Length == 0)
            {
                Foreground = SystemColors.GrayTextBrush;
                FontStyle = FontStyles.Italic;
                base.Text = Prompt;
            }

            base.OnLostFocus(e);
        }


        /// <summary>
        /// Handle Text Changed event by updating valid/invalid color scheme
        /// </summary>
        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            // Validation runs on every change, including the prompt being put in or taken out.
            DoValidation();
        }

    }
}
