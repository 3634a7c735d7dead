/*
 * Provides a scripting console over a running SDRDataKeeperService. The constructor builds a
 * scripting runtime from the executing assembly's .config file, gets the engine for the requested
 * language, and creates one scope that holds the service and the dialog itself. The Execute button
 * runs the code box as statements, and Enter in the evaluation box runs a single expression. Both
 * share that scope, so names a script defines stay visible to later runs. Closing the dialog in
 * any way asks for confirmation first.
 */
using System;
using System.Windows.Forms;
using System.Reflection;
using Microsoft.Scripting.Hosting;
using Microsoft.Scripting;
using DorneVik.DataKeeper.SDR;

namespace SDRSnapInApi.Tools
{
    public partial class ScriptDialog : Form
    {
        private ScriptEngine scriptEngine;
        private ScriptScope scriptScope;

        public ScriptDialog(SDRDataKeeperService service, string language)
        {
            // Execute generated code

            InitializeComponent();

            // Set up scripting environment

            // Create a new runtime from the assembly's configuration file.
            ScriptRuntimeSetup setup = ScriptRuntimeSetup.ReadConfiguration(
                Assembly.GetExecutingAssembly().Location + ".config");
            // The configuration file sits next to the assembly with .config appended to its full
            // file name, and the language passed in must be one that this file registers, or
            // GetEngine fails.
            ScriptRuntime runtime = new ScriptRuntime(setup);

            // Create a new script engine for the requested language.
            scriptEngine = runtime.GetEngine(language);

            // Create a new scope for our scripts.
            scriptScope = scriptEngine.CreateScope();

            scriptScope.SetVariable("service", service);
            scriptScope.SetVariable("dialog", this);
        }

        private void executeButton_Click(object sender, EventArgs e)
        {
            try
            {
                ScriptSource source = scriptEngine.CreateScriptSourceFromString(codeTextBox.Text,
                    SourceCodeKind.Statements);
                object result = source.Execute(scriptScope);
                // A null result, as from statements that yield no value, leaves the previous
                // output in place.
                if (result != null)
                    resultTextBox.Text = result.ToString();
            }
            catch (Exception ex)
            {
                resultTextBox.Text = "<script error>";
                MessageBox.Show(ex.ToString(), "Execution Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        private void evalTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                try
                {
                    // Marking the key as handled stops the text box from processing Enter itself.
                    e.Handled = true;
                    ScriptSource source = scriptEngine.CreateScriptSourceFromString(evalTextBox.Text,
                        SourceCodeKind.Expression);
                    object result = source.Execute(scriptScope);
                    if (result != null)
                        resultTextBox.Text = result.ToString();
                }
                catch (Exception ex)
                {
                    resultTextBox.Text = "<evaluation error>";
                    MessageBox.Show(ex.ToString(), "Evaluation Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// Runs for the cancel button and for the window's close box. When the dialog is shown
        /// modally, the OK result on executeButton also starts a close and reaches this prompt.
        /// </summary>
        private void ScriptDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            DialogResult result = MessageBox.Show("Are you sure (your script source code will be lost)?",
                "Really?", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation);
            if (result != DialogResult.Yes)
                e.Cancel = true;
        }

        private void cancelButton_Click(object sender, EventArgs e)
        {
            Close();
        }
    }
}
