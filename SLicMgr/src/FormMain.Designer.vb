<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.ButtonInstallLicenseFile = New System.Windows.Forms.Button()
        Me.ButtonInstallLicenseText = New System.Windows.Forms.Button()
        Me.ButtonRefreshList = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.ButtonDeleteAllExpired = New System.Windows.Forms.Button()
        Me.ButtonExitProgram = New System.Windows.Forms.Button()
        Me.TextBoxHeader1 = New System.Windows.Forms.TextBox()
        Me.TextBoxHeader2 = New System.Windows.Forms.TextBox()
        Me.LabelVersion = New System.Windows.Forms.Label()
        Me.Label_HostName = New System.Windows.Forms.Label()
        Me.Label_SystemHostID = New System.Windows.Forms.Label()
        Me.LabelLang = New System.Windows.Forms.Label()
        Me.LabelSysIDs = New System.Windows.Forms.Label()
        Me.LabelLang_Value = New System.Windows.Forms.Label()
        Me.LabelTORRITORHome = New System.Windows.Forms.Label()
        Me.LabelSysIDs_Value = New System.Windows.Forms.Label()
        Me.LabelTORRITORHome_Value = New System.Windows.Forms.Label()
        Me.LabelCloudSvc = New System.Windows.Forms.Label()
        Me.LabelCloudSvc_Value = New System.Windows.Forms.Label()
        Me.ButtonSIOSsupport = New System.Windows.Forms.Button()
        Me.TextBoxHostName_Value = New System.Windows.Forms.TextBox()
        Me.TextBoxHostID_Value = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.mnuContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ViewLicenseRestrictionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteSelectedLicenseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LabelFeatCodes = New System.Windows.Forms.Label()
        Me.LabelFeatCodes_Value = New System.Windows.Forms.Label()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuContextMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonInstallLicenseFile
        '
        Me.ButtonInstallLicenseFile.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ButtonInstallLicenseFile.FlatAppearance.BorderColor = System.Drawing.Color.Black
        Me.ButtonInstallLicenseFile.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.ButtonInstallLicenseFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
        Me.ButtonInstallLicenseFile.Location = New System.Drawing.Point(15, 243)
        Me.ButtonInstallLicenseFile.Name = "ButtonInstallLicenseFile"
        Me.ButtonInstallLicenseFile.Size = New System.Drawing.Size(145, 46)
        Me.ButtonInstallLicenseFile.TabIndex = 1
        Me.ButtonInstallLicenseFile.Text = "Install License &File . . ."
        Me.ButtonInstallLicenseFile.UseVisualStyleBackColor = False
        '
        'ButtonInstallLicenseText
        '
        Me.ButtonInstallLicenseText.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ButtonInstallLicenseText.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonInstallLicenseText.Location = New System.Drawing.Point(175, 243)
        Me.ButtonInstallLicenseText.Name = "ButtonInstallLicenseText"
        Me.ButtonInstallLicenseText.Size = New System.Drawing.Size(145, 46)
        Me.ButtonInstallLicenseText.TabIndex = 2
        Me.ButtonInstallLicenseText.Text = "Enter License &Manually . . ."
        Me.ButtonInstallLicenseText.UseVisualStyleBackColor = False
        '
        'ButtonRefreshList
        '
        Me.ButtonRefreshList.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ButtonRefreshList.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonRefreshList.Location = New System.Drawing.Point(358, 243)
        Me.ButtonRefreshList.Name = "ButtonRefreshList"
        Me.ButtonRefreshList.Size = New System.Drawing.Size(145, 46)
        Me.ButtonRefreshList.TabIndex = 3
        Me.ButtonRefreshList.Text = "&Refresh List"
        Me.ButtonRefreshList.UseVisualStyleBackColor = False
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToResizeRows = False
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.DataGridView1.Location = New System.Drawing.Point(15, 300)
        Me.DataGridView1.MultiSelect = False
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.Size = New System.Drawing.Size(648, 222)
        Me.DataGridView1.TabIndex = 4
        '
        'ButtonDeleteAllExpired
        '
        Me.ButtonDeleteAllExpired.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ButtonDeleteAllExpired.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonDeleteAllExpired.Location = New System.Drawing.Point(518, 243)
        Me.ButtonDeleteAllExpired.Name = "ButtonDeleteAllExpired"
        Me.ButtonDeleteAllExpired.Size = New System.Drawing.Size(145, 46)
        Me.ButtonDeleteAllExpired.TabIndex = 5
        Me.ButtonDeleteAllExpired.Text = "&Delete Expired Licenses . . ."
        Me.ButtonDeleteAllExpired.UseVisualStyleBackColor = False
        '
        'ButtonExitProgram
        '
        Me.ButtonExitProgram.Font = New System.Drawing.Font("MS PGothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonExitProgram.Location = New System.Drawing.Point(557, 545)
        Me.ButtonExitProgram.Name = "ButtonExitProgram"
        Me.ButtonExitProgram.Size = New System.Drawing.Size(106, 27)
        Me.ButtonExitProgram.TabIndex = 6
        Me.ButtonExitProgram.Text = "Exit"
        Me.ButtonExitProgram.UseVisualStyleBackColor = True
        '
        'TextBoxHeader1
        '
        Me.TextBoxHeader1.BackColor = System.Drawing.SystemColors.Window
        Me.TextBoxHeader1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxHeader1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxHeader1.Location = New System.Drawing.Point(28, 16)
        Me.TextBoxHeader1.Multiline = True
        Me.TextBoxHeader1.Name = "TextBoxHeader1"
        Me.TextBoxHeader1.ReadOnly = True
        Me.TextBoxHeader1.Size = New System.Drawing.Size(508, 116)
        Me.TextBoxHeader1.TabIndex = 7
        Me.TextBoxHeader1.Text = "MainForm - Header1"
        '
        'TextBoxHeader2
        '
        Me.TextBoxHeader2.BackColor = System.Drawing.SystemColors.Window
        Me.TextBoxHeader2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxHeader2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxHeader2.Location = New System.Drawing.Point(28, 116)
        Me.TextBoxHeader2.Multiline = True
        Me.TextBoxHeader2.Name = "TextBoxHeader2"
        Me.TextBoxHeader2.ReadOnly = True
        Me.TextBoxHeader2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextBoxHeader2.Size = New System.Drawing.Size(620, 110)
        Me.TextBoxHeader2.TabIndex = 10
        Me.TextBoxHeader2.Text = "MainForm - Header2"
        '
        'LabelVersion
        '
        Me.LabelVersion.AutoSize = True
        Me.LabelVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVersion.Location = New System.Drawing.Point(15, 564)
        Me.LabelVersion.Name = "LabelVersion"
        Me.LabelVersion.Size = New System.Drawing.Size(48, 15)
        Me.LabelVersion.TabIndex = 12
        Me.LabelVersion.Text = "Version"
        '
        'Label_HostName
        '
        Me.Label_HostName.AutoSize = True
        Me.Label_HostName.BackColor = System.Drawing.Color.White
        Me.Label_HostName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_HostName.Location = New System.Drawing.Point(38, 195)
        Me.Label_HostName.Name = "Label_HostName"
        Me.Label_HostName.Size = New System.Drawing.Size(79, 16)
        Me.Label_HostName.TabIndex = 14
        Me.Label_HostName.Text = "Host Name:"
        '
        'Label_SystemHostID
        '
        Me.Label_SystemHostID.AutoSize = True
        Me.Label_SystemHostID.BackColor = System.Drawing.Color.White
        Me.Label_SystemHostID.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_SystemHostID.Location = New System.Drawing.Point(397, 195)
        Me.Label_SystemHostID.Name = "Label_SystemHostID"
        Me.Label_SystemHostID.Size = New System.Drawing.Size(103, 16)
        Me.Label_SystemHostID.TabIndex = 16
        Me.Label_SystemHostID.Text = "System Host ID:"
        '
        'LabelLang
        '
        Me.LabelLang.AutoSize = True
        Me.LabelLang.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelLang.Location = New System.Drawing.Point(15, 527)
        Me.LabelLang.Name = "LabelLang"
        Me.LabelLang.Size = New System.Drawing.Size(61, 13)
        Me.LabelLang.TabIndex = 18
        Me.LabelLang.Text = "Language: "
        '
        'LabelSysIDs
        '
        Me.LabelSysIDs.AutoSize = True
        Me.LabelSysIDs.Location = New System.Drawing.Point(83, 568)
        Me.LabelSysIDs.Name = "LabelSysIDs"
        Me.LabelSysIDs.Size = New System.Drawing.Size(79, 13)
        Me.LabelSysIDs.TabIndex = 19
        Me.LabelSysIDs.Text = "ServerHostIDs:"
        '
        'LabelLang_Value
        '
        Me.LabelLang_Value.AutoSize = True
        Me.LabelLang_Value.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelLang_Value.Location = New System.Drawing.Point(84, 527)
        Me.LabelLang_Value.Name = "LabelLang_Value"
        Me.LabelLang_Value.Size = New System.Drawing.Size(59, 13)
        Me.LabelLang_Value.TabIndex = 20
        Me.LabelLang_Value.Text = "Lang Code"
        '
        'LabelTORRITORHome
        '
        Me.LabelTORRITORHome.AutoSize = True
        Me.LabelTORRITORHome.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelTORRITORHome.Location = New System.Drawing.Point(15, 547)
        Me.LabelTORRITORHome.Name = "LabelTORRITORHome"
        Me.LabelTORRITORHome.Size = New System.Drawing.Size(63, 13)
        Me.LabelTORRITORHome.TabIndex = 21
        Me.LabelTORRITORHome.Text = "TORRITORHome:"
        '
        'LabelSysIDs_Value
        '
        Me.LabelSysIDs_Value.AutoSize = True
        Me.LabelSysIDs_Value.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSysIDs_Value.Location = New System.Drawing.Point(167, 568)
        Me.LabelSysIDs_Value.Name = "LabelSysIDs_Value"
        Me.LabelSysIDs_Value.Size = New System.Drawing.Size(93, 13)
        Me.LabelSysIDs_Value.TabIndex = 22
        Me.LabelSysIDs_Value.Text = "All SystemHostIDs"
        '
        'LabelTORRITORHome_Value
        '
        Me.LabelTORRITORHome_Value.AutoSize = True
        Me.LabelTORRITORHome_Value.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelTORRITORHome_Value.Location = New System.Drawing.Point(83, 547)
        Me.LabelTORRITORHome_Value.Name = "LabelTORRITORHome_Value"
        Me.LabelTORRITORHome_Value.Size = New System.Drawing.Size(103, 13)
        Me.LabelTORRITORHome_Value.TabIndex = 23
        Me.LabelTORRITORHome_Value.Text = "TORRITOR Product Home"
        '
        'LabelCloudSvc
        '
        Me.LabelCloudSvc.AutoSize = True
        Me.LabelCloudSvc.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelCloudSvc.Location = New System.Drawing.Point(178, 527)
        Me.LabelCloudSvc.Name = "LabelCloudSvc"
        Me.LabelCloudSvc.Size = New System.Drawing.Size(73, 13)
        Me.LabelCloudSvc.TabIndex = 24
        Me.LabelCloudSvc.Text = "CloudService:"
        '
        'LabelCloudSvc_Value
        '
        Me.LabelCloudSvc_Value.AutoSize = True
        Me.LabelCloudSvc_Value.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelCloudSvc_Value.Location = New System.Drawing.Point(250, 527)
        Me.LabelCloudSvc_Value.Name = "LabelCloudSvc_Value"
        Me.LabelCloudSvc_Value.Size = New System.Drawing.Size(92, 13)
        Me.LabelCloudSvc_Value.TabIndex = 25
        Me.LabelCloudSvc_Value.Text = "None were Found"
        '
        'ButtonSIOSsupport
        '
        Me.ButtonSIOSsupport.FlatAppearance.BorderSize = 0
        Me.ButtonSIOSsupport.Image = CType(resources.GetObject("ButtonSIOSsupport.Image"), System.Drawing.Image)
        Me.ButtonSIOSsupport.Location = New System.Drawing.Point(557, 16)
        Me.ButtonSIOSsupport.Name = "ButtonSIOSsupport"
        Me.ButtonSIOSsupport.Size = New System.Drawing.Size(106, 88)
        Me.ButtonSIOSsupport.TabIndex = 26
        Me.ButtonSIOSsupport.UseVisualStyleBackColor = True
        '
        'TextBoxHostName_Value
        '
        Me.TextBoxHostName_Value.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxHostName_Value.Location = New System.Drawing.Point(123, 192)
        Me.TextBoxHostName_Value.Name = "TextBoxHostName_Value"
        Me.TextBoxHostName_Value.ReadOnly = True
        Me.TextBoxHostName_Value.Size = New System.Drawing.Size(235, 22)
        Me.TextBoxHostName_Value.TabIndex = 27
        Me.TextBoxHostName_Value.Text = "Host Name"
        '
        'TextBoxHostID_Value
        '
        Me.TextBoxHostID_Value.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxHostID_Value.Location = New System.Drawing.Point(506, 192)
        Me.TextBoxHostID_Value.Name = "TextBoxHostID_Value"
        Me.TextBoxHostID_Value.ReadOnly = True
        Me.TextBoxHostID_Value.Size = New System.Drawing.Size(114, 22)
        Me.TextBoxHostID_Value.TabIndex = 28
        Me.TextBoxHostID_Value.Text = "000000000000"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Location = New System.Drawing.Point(15, 16)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(73, 210)
        Me.Panel1.TabIndex = 29
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.White
        Me.Panel2.Location = New System.Drawing.Point(464, 16)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(83, 100)
        Me.Panel2.TabIndex = 30
        '
        'Panel3
        '
        Me.Panel3.BackColor = System.Drawing.Color.White
        Me.Panel3.Location = New System.Drawing.Point(580, 116)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(83, 110)
        Me.Panel3.TabIndex = 31
        '
        'mnuContextMenu
        '
        Me.mnuContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ViewLicenseRestrictionsToolStripMenuItem, Me.DeleteSelectedLicenseToolStripMenuItem})
        Me.mnuContextMenu.Name = "mnuCell"
        Me.mnuContextMenu.Size = New System.Drawing.Size(200, 48)
        '
        'ViewLicenseRestrictionsToolStripMenuItem
        '
        Me.ViewLicenseRestrictionsToolStripMenuItem.Name = "ViewLicenseRestrictionsToolStripMenuItem"
        Me.ViewLicenseRestrictionsToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.ViewLicenseRestrictionsToolStripMenuItem.Text = "ViewLicenseRestrictions"
        '
        'DeleteSelectedLicenseToolStripMenuItem
        '
        Me.DeleteSelectedLicenseToolStripMenuItem.Name = "DeleteSelectedLicenseToolStripMenuItem"
        Me.DeleteSelectedLicenseToolStripMenuItem.Size = New System.Drawing.Size(199, 22)
        Me.DeleteSelectedLicenseToolStripMenuItem.Text = "DeleteSelectedLicense"
        '
        'LabelFeatCodes
        '
        Me.LabelFeatCodes.AutoSize = True
        Me.LabelFeatCodes.Location = New System.Drawing.Point(358, 527)
        Me.LabelFeatCodes.Name = "LabelFeatCodes"
        Me.LabelFeatCodes.Size = New System.Drawing.Size(61, 13)
        Me.LabelFeatCodes.TabIndex = 32
        Me.LabelFeatCodes.Text = "FeatCodes:"
        '
        'LabelFeatCodes_Value
        '
        Me.LabelFeatCodes_Value.AutoSize = True
        Me.LabelFeatCodes_Value.Location = New System.Drawing.Point(423, 527)
        Me.LabelFeatCodes_Value.Name = "LabelFeatCodes_Value"
        Me.LabelFeatCodes_Value.Size = New System.Drawing.Size(33, 13)
        Me.LabelFeatCodes_Value.TabIndex = 33
        Me.LabelFeatCodes_Value.Text = "None"
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Silver
        Me.ClientSize = New System.Drawing.Size(680, 586)
        Me.Controls.Add(Me.LabelFeatCodes_Value)
        Me.Controls.Add(Me.LabelFeatCodes)
        Me.Controls.Add(Me.TextBoxHostID_Value)
        Me.Controls.Add(Me.Label_SystemHostID)
        Me.Controls.Add(Me.Label_HostName)
        Me.Controls.Add(Me.TextBoxHostName_Value)
        Me.Controls.Add(Me.TextBoxHeader2)
        Me.Controls.Add(Me.TextBoxHeader1)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.ButtonSIOSsupport)
        Me.Controls.Add(Me.LabelCloudSvc_Value)
        Me.Controls.Add(Me.LabelCloudSvc)
        Me.Controls.Add(Me.LabelTORRITORHome_Value)
        Me.Controls.Add(Me.LabelSysIDs_Value)
        Me.Controls.Add(Me.LabelTORRITORHome)
        Me.Controls.Add(Me.LabelLang_Value)
        Me.Controls.Add(Me.LabelSysIDs)
        Me.Controls.Add(Me.LabelLang)
        Me.Controls.Add(Me.LabelVersion)
        Me.Controls.Add(Me.ButtonExitProgram)
        Me.Controls.Add(Me.ButtonDeleteAllExpired)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.ButtonRefreshList)
        Me.Controls.Add(Me.ButtonInstallLicenseText)
        Me.Controls.Add(Me.ButtonInstallLicenseFile)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Panel3)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FormMain"
        Me.Text = "TORRITOR License Key Manager"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuContextMenu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ButtonInstallLicenseFile As Button
    Friend WithEvents ButtonInstallLicenseText As Button
    Friend WithEvents ButtonRefreshList As Button
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents ButtonDeleteAllExpired As Button
    Friend WithEvents ButtonExitProgram As Button
    Friend WithEvents TextBoxHeader1 As TextBox
    Friend WithEvents TextBoxHeader2 As TextBox
    Friend WithEvents LabelVersion As Label
    Friend WithEvents Label_HostName As Label
    Friend WithEvents Label_SystemHostID As Label
    Friend WithEvents LabelLang As Label
    Friend WithEvents LabelSysIDs As Label
    Friend WithEvents LabelLang_Value As Label
    Friend WithEvents LabelTORRITORHome As Label
    Friend WithEvents LabelSysIDs_Value As Label
    Friend WithEvents LabelTORRITORHome_Value As Label
    Friend WithEvents LabelCloudSvc As Label
    Friend WithEvents LabelCloudSvc_Value As Label
    Friend WithEvents ButtonSIOSsupport As Button
    Friend WithEvents TextBoxHostName_Value As TextBox
    Friend WithEvents TextBoxHostID_Value As TextBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents mnuContextMenu As ContextMenuStrip
    Friend WithEvents ViewLicenseRestrictionsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeleteSelectedLicenseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents LabelFeatCodes As Label
    Friend WithEvents LabelFeatCodes_Value As Label
End Class
