namespace SDRSnapInApi.Tools
{
    partial class ScriptDialog
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ScriptDialog));
            this.bottomPanel = new System.Windows.Forms.Panel();
            this.evalLabel = new System.Windows.Forms.Label();
            this.evalTextBox = new System.Windows.Forms.TextBox();
            this.resultLabel = new System.Windows.Forms.Label();
            this.resultTextBox = new System.Windows.Forms.TextBox();
            this.rightButtonPanel = new System.Windows.Forms.Panel();
            this.executeButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.codeGroupBox = new System.Windows.Forms.GroupBox();
            this.codeTextBox = new System.Windows.Forms.TextBox();
            this.bottomPanel.SuspendLayout();
            this.rightButtonPanel.SuspendLayout();
            this.codeGroupBox.SuspendLayout();
            this.SuspendLayout();
            // 
            // bottomPanel
            // 
            this.bottomPanel.BackColor = System.Drawing.SystemColors.Control;
            this.bottomPanel.Controls.Add(this.evalLabel);
            this.bottomPanel.Controls.Add(this.evalTextBox);
            this.bottomPanel.Controls.Add(this.resultLabel);
            this.bottomPanel.Controls.Add(this.resultTextBox);
            this.bottomPanel.Controls.Add(this.rightButtonPanel);
            resources.ApplyResources(this.bottomPanel, "bottomPanel");
            this.bottomPanel.Name = "bottomPanel";
            // 
            // evalLabel
            // 
            resources.ApplyResources(this.evalLabel, "evalLabel");
            this.evalLabel.Name = "evalLabel";
            // 
            // evalTextBox
            // 
            resources.ApplyResources(this.evalTextBox, "evalTextBox");
            this.evalTextBox.Name = "evalTextBox";
            this.evalTextBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.evalTextBox_KeyDown);
            // 
            // resultLabel
            // 
            resources.ApplyResources(this.resultLabel, "resultLabel");
            this.resultLabel.Name = "resultLabel";
            // 
            // resultTextBox
            // 
            resources.ApplyResources(this.resultTextBox, "resultTextBox");
            this.resultTextBox.Name = "resultTextBox";
            // 
            // rightButtonPanel
            // 
            this.rightButtonPanel.Controls.Add(this.executeButton);
            this.rightButtonPanel.Controls.Add(this.cancelButton);
            resources.ApplyResources(this.rightButtonPanel, "rightButtonPanel");
            this.rightButtonPanel.Name = "rightButtonPanel";
            // 
            // executeButton
            // 
            this.executeButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            resources.ApplyResources(this.executeButton, "executeButton");
            this.executeButton.Name = "executeButton";
            this.executeButton.UseVisualStyleBackColor = true;
            this.executeButton.Click += new System.EventHandler(this.executeButton_Click);
            // 
            // cancelButton
            // 
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.cancelButton, "cancelButton");
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.UseVisualStyleBackColor = true;
            this.cancelButton.Click += new System.EventHandler(this.cancelButton_Click);
            // 
            // codeGroupBox
            // 
            this.codeGroupBox.Controls.Add(this.codeTextBox);
            resources.ApplyResources(this.codeGroupBox, "codeGroupBox");
            this.codeGroupBox.Name = "codeGroupBox";
            this.codeGroupBox.TabStop = false;
            // 
            // codeTextBox
            // 
            resources.ApplyResources(this.codeTextBox, "codeTextBox");
            this.codeTextBox.Name = "codeTextBox";
            // 
            // ScriptDialog
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.codeGroupBox);
            this.Controls.Add(this.bottomPanel);
            this.Name = "ScriptDialog";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.ScriptDialog_FormClosing);
            this.bottomPanel.ResumeLayout(false);
            this.bottomPanel.PerformLayout();
            this.rightButtonPanel.ResumeLayout(false);
            this.codeGroupBox.ResumeLayout(false);
            this.codeGroupBox.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Panel bottomPanel;
        private System.Windows.Forms.Panel rightButtonPanel;
        private System.Windows.Forms.Button executeButton;
        private System.Windows.Forms.Button cancelButton;
        private System.Windows.Forms.TextBox resultTextBox;
        private System.Windows.Forms.GroupBox codeGroupBox;
        private System.Windows.Forms.TextBox codeTextBox;
        private System.Windows.Forms.Label resultLabel;
        private System.Windows.Forms.TextBox evalTextBox;
        private System.Windows.Forms.Label evalLabel;
    }
}
