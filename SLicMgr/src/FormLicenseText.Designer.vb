<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormLicenseText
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
    Friend WithEvents ButtonCloseLicTextForm As System.Windows.Forms.Button
    Friend WithEvents TextBoxLicenseEntry As System.Windows.Forms.TextBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormLicenseText))
        Me.ButtonCloseLicTextForm = New System.Windows.Forms.Button()
        Me.TextBoxLicenseEntry = New System.Windows.Forms.TextBox()
        Me.ButtonInstallLicense = New System.Windows.Forms.Button()
        Me.TextBoxLicTextHeader = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'ButtonCloseLicTextForm
        '
        Me.ButtonCloseLicTextForm.Font = New System.Drawing.Font("MS PGothic", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonCloseLicTextForm.Location = New System.Drawing.Point(506, 377)
        Me.ButtonCloseLicTextForm.Name = "ButtonCloseLicTextForm"
        Me.ButtonCloseLicTextForm.Size = New System.Drawing.Size(106, 27)
        Me.ButtonCloseLicTextForm.TabIndex = 0
        Me.ButtonCloseLicTextForm.Text = "&Close"
        Me.ButtonCloseLicTextForm.UseVisualStyleBackColor = True
        '
        'TextBoxLicenseEntry
        '
        Me.TextBoxLicenseEntry.AllowDrop = True
        Me.TextBoxLicenseEntry.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxLicenseEntry.Location = New System.Drawing.Point(32, 147)
        Me.TextBoxLicenseEntry.Multiline = True
        Me.TextBoxLicenseEntry.Name = "TextBoxLicenseEntry"
        Me.TextBoxLicenseEntry.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxLicenseEntry.Size = New System.Drawing.Size(580, 212)
        Me.TextBoxLicenseEntry.TabIndex = 1
        Me.TextBoxLicenseEntry.Text = "Enter Keys Here"
        '
        'ButtonInstallLicense
        '
        Me.ButtonInstallLicense.Font = New System.Drawing.Font("MS PGothic", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonInstallLicense.Location = New System.Drawing.Point(147, 377)
        Me.ButtonInstallLicense.Name = "ButtonInstallLicense"
        Me.ButtonInstallLicense.Size = New System.Drawing.Size(292, 27)
        Me.ButtonInstallLicense.TabIndex = 2
        Me.ButtonInstallLicense.Text = "&Install License Keys"
        Me.ButtonInstallLicense.UseVisualStyleBackColor = True
        '
        'TextBoxLicTextHeader
        '
        Me.TextBoxLicTextHeader.BackColor = System.Drawing.SystemColors.Window
        Me.TextBoxLicTextHeader.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxLicTextHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxLicTextHeader.Location = New System.Drawing.Point(44, 13)
        Me.TextBoxLicTextHeader.Margin = New System.Windows.Forms.Padding(30)
        Me.TextBoxLicTextHeader.Multiline = True
        Me.TextBoxLicTextHeader.Name = "TextBoxLicTextHeader"
        Me.TextBoxLicTextHeader.ReadOnly = True
        Me.TextBoxLicTextHeader.Size = New System.Drawing.Size(556, 108)
        Me.TextBoxLicTextHeader.TabIndex = 3
        Me.TextBoxLicTextHeader.TabStop = False
        Me.TextBoxLicTextHeader.Text = "LicenseTextFormHeader - Instructions"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.Window
        Me.Panel1.Location = New System.Drawing.Point(32, 13)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(67, 108)
        Me.Panel1.TabIndex = 4
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.SystemColors.Window
        Me.Panel2.Location = New System.Drawing.Point(544, 13)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(66, 108)
        Me.Panel2.TabIndex = 5
        '
        'FormLicenseText
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.ClientSize = New System.Drawing.Size(639, 426)
        Me.Controls.Add(Me.TextBoxLicTextHeader)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.ButtonInstallLicense)
        Me.Controls.Add(Me.TextBoxLicenseEntry)
        Me.Controls.Add(Me.ButtonCloseLicTextForm)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormLicenseText"
        Me.Text = "TORRITOR License Key Text Entry Form"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonInstallLicense As System.Windows.Forms.Button
    Friend WithEvents TextBoxLicTextHeader As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
End Class
