using System;
using System.IO;
using System.Windows.Forms;
using log4net;

namespace DorneVik.Dialogs
{
    /// <summary>
    /// Folder browser for another server: walks its C: drive through the administrative share
    /// \\server\c$, one level at a time as folders are expanded. OK writes the chosen folder, as a
    /// path on that server ("c:\..."), into the text box it was given.
    /// </summary>
    public class FrmRemoteBrowse : Form
    {
        private static readonly ILog log = LogManager.GetLogger(typeof(FrmRemoteBrowse));

        private readonly string share;
        private readonly System.Windows.Controls.TextBox textBox;
        private readonly TreeView folders = new TreeView();

        public FrmRemoteBrowse(string serverName, System.Windows.Controls.TextBox textBox)
        {
            this.share = "\\\\" + serverName + "\\c$";
            this.textBox = textBox;

            Text = serverName;
            Width = 350;
            Height = 450;
            StartPosition = FormStartPosition.CenterParent;

            var okBtn = new Button { Text = Properties.Resources.Button_OK, Dock = DockStyle.Right };
            var cancelBtn = new Button { Text = Properties.Resources.Button_Cancel, Dock = DockStyle.Right, DialogResult = DialogResult.Cancel };
            var buttons = new Panel { Dock = DockStyle.Bottom, Height = 30 };
            buttons.Controls.Add(okBtn);
            buttons.Controls.Add(cancelBtn);
            okBtn.Click += OnOK;
            AcceptButton = okBtn;
            CancelButton = cancelBtn;

            folders.Dock = DockStyle.Fill;
            folders.BeforeExpand += OnBeforeExpand;
            Controls.Add(folders);
            Controls.Add(buttons);

            AddFolder(folders.Nodes, share, "c:\\");
        }

        /// <summary>
        /// Each folder gets an empty child so that it can be expanded before its folders are read.
        /// </summary>
        private static void AddFolder(TreeNodeCollection nodes, string path, string text)
        {
            TreeNode node = nodes.Add(text);
            node.Tag = path;
            node.Nodes.Add("");
        }

        private void OnBeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            e.Node.Nodes.Clear();
            try
            {
                foreach (string dir in Directory.GetDirectories((string)e.Node.Tag))
                {
                    AddFolder(e.Node.Nodes, dir, Path.GetFileName(dir));
                }
            }
            catch (Exception ex)
            {
                // A share or folder that cannot be read shows as empty.
                log.Warn("Failed to list folders of " + e.Node.Tag, ex);
            }
        }

        private void OnOK(object sender, EventArgs e)
        {
            if (folders.SelectedNode != null)
            {
                textBox.Text = ((string)folders.SelectedNode.Tag).Replace(share, "c:");
            }
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
