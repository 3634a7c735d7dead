<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLicenseFile
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormLicenseFile))
        Me.ButtonCloseLicFileForm = New System.Windows.Forms.Button()
        Me.ListBoxInstalledLicenseFiles = New System.Windows.Forms.ListBox()
        Me.LabelInstalledLicenseFiles = New System.Windows.Forms.Label()
        Me.TextBoxLicFileHeader = New System.Windows.Forms.TextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ButtonLicenseFileBrowser = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'ButtonCloseLicFileForm
        '
        Me.ButtonCloseLicFileForm.Font = New System.Drawing.Font("MS PGothic", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonCloseLicFileForm.Location = New System.Drawing.Point(556, 382)
        Me.ButtonCloseLicFileForm.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ButtonCloseLicFileForm.Name = "ButtonCloseLicFileForm"
        Me.ButtonCloseLicFileForm.Size = New System.Drawing.Size(106, 27)
        Me.ButtonCloseLicFileForm.TabIndex = 1
        Me.ButtonCloseLicFileForm.Text = "&Close"
        Me.ButtonCloseLicFileForm.UseVisualStyleBackColor = True
        '
        'ListBoxInstalledLicenseFiles
        '
        Me.ListBoxInstalledLicenseFiles.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBoxInstalledLicenseFiles.FormattingEnabled = True
        Me.ListBoxInstalledLicenseFiles.ItemHeight = 16
        Me.ListBoxInstalledLicenseFiles.Location = New System.Drawing.Point(20, 223)
        Me.ListBoxInstalledLicenseFiles.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.ListBoxInstalledLicenseFiles.Name = "ListBoxInstalledLicenseFiles"
        Me.ListBoxInstalledLicenseFiles.ScrollAlwaysVisible = True
        Me.ListBoxInstalledLicenseFiles.Size = New System.Drawing.Size(642, 132)
        Me.ListBoxInstalledLicenseFiles.TabIndex = 2
        '
        'LabelInstalledLicenseFiles
        '
        Me.LabelInstalledLicenseFiles.AutoSize = True
        Me.LabelInstalledLicenseFiles.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelInstalledLicenseFiles.Location = New System.Drawing.Point(204, 195)
        Me.LabelInstalledLicenseFiles.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LabelInstalledLicenseFiles.Name = "LabelInstalledLicenseFiles"
        Me.LabelInstalledLicenseFiles.Size = New System.Drawing.Size(243, 18)
        Me.LabelInstalledLicenseFiles.TabIndex = 5
        Me.LabelInstalledLicenseFiles.Text = " --  Installed License Files  --    "
        Me.LabelInstalledLicenseFiles.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TextBoxLicFileHeader
        '
        Me.TextBoxLicFileHeader.BackColor = System.Drawing.SystemColors.Window
        Me.TextBoxLicFileHeader.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxLicFileHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxLicFileHeader.Location = New System.Drawing.Point(34, 12)
        Me.TextBoxLicFileHeader.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.TextBoxLicFileHeader.Multiline = True
        Me.TextBoxLicFileHeader.Name = "TextBoxLicFileHeader"
        Me.TextBoxLicFileHeader.ReadOnly = True
        Me.TextBoxLicFileHeader.Size = New System.Drawing.Size(614, 111)
        Me.TextBoxLicFileHeader.TabIndex = 7
        Me.TextBoxLicFileHeader.Text = "LicenseFileFormHeader - Instructions"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'ButtonLicenseFileBrowser
        '
        Me.ButtonLicenseFileBrowser.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ButtonLicenseFileBrowser.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonLicenseFileBrowser.Location = New System.Drawing.Point(181, 147)
        Me.ButtonLicenseFileBrowser.Name = "ButtonLicenseFileBrowser"
        Me.ButtonLicenseFileBrowser.Size = New System.Drawing.Size(321, 35)
        Me.ButtonLicenseFileBrowser.TabIndex = 8
        Me.ButtonLicenseFileBrowser.Text = "License File Browser"
        Me.ButtonLicenseFileBrowser.UseVisualStyleBackColor = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Location = New System.Drawing.Point(20, 12)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(85, 111)
        Me.Panel1.TabIndex = 9
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.SystemColors.Window
        Me.Panel2.Location = New System.Drawing.Point(601, 11)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(61, 112)
        Me.Panel2.TabIndex = 10
        '
        'FormLicenseFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.ClientSize = New System.Drawing.Size(682, 426)
        Me.Controls.Add(Me.TextBoxLicFileHeader)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.ButtonLicenseFileBrowser)
        Me.Controls.Add(Me.LabelInstalledLicenseFiles)
        Me.Controls.Add(Me.ListBoxInstalledLicenseFiles)
        Me.Controls.Add(Me.ButtonCloseLicFileForm)
        Me.Font = New System.Drawing.Font("MS PGothic", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormLicenseFile"
        Me.Text = "Contoso License Key Browser"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonCloseLicFileForm As System.Windows.Forms.Button
    Friend WithEvents ListBoxInstalledLicenseFiles As System.Windows.Forms.ListBox
    Friend WithEvents LabelInstalledLicenseFiles As System.Windows.Forms.Label
    Friend WithEvents TextBoxLicFileHeader As System.Windows.Forms.TextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ButtonLicenseFileBrowser As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
End Class
