<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormInstallError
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormInstallError))
        Me.TextBoxInstallErrorTitle = New System.Windows.Forms.TextBox()
        Me.TextBoxInstallErrorRpt = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'TextBoxInstallErrorTitle
        '
        Me.TextBoxInstallErrorTitle.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxInstallErrorTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxInstallErrorTitle.ForeColor = System.Drawing.Color.Red
        Me.TextBoxInstallErrorTitle.Location = New System.Drawing.Point(39, 23)
        Me.TextBoxInstallErrorTitle.Name = "TextBoxInstallErrorTitle"
        Me.TextBoxInstallErrorTitle.ReadOnly = True
        Me.TextBoxInstallErrorTitle.Size = New System.Drawing.Size(504, 16)
        Me.TextBoxInstallErrorTitle.TabIndex = 0
        Me.TextBoxInstallErrorTitle.TabStop = False
        Me.TextBoxInstallErrorTitle.Text = "ERROR - One or more license errors were detected."
        Me.TextBoxInstallErrorTitle.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TextBoxInstallErrorRpt
        '
        Me.TextBoxInstallErrorRpt.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxInstallErrorRpt.Location = New System.Drawing.Point(39, 71)
        Me.TextBoxInstallErrorRpt.Multiline = True
        Me.TextBoxInstallErrorRpt.Name = "TextBoxInstallErrorRpt"
        Me.TextBoxInstallErrorRpt.ReadOnly = True
        Me.TextBoxInstallErrorRpt.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBoxInstallErrorRpt.Size = New System.Drawing.Size(504, 594)
        Me.TextBoxInstallErrorRpt.TabIndex = 1
        Me.TextBoxInstallErrorRpt.TabStop = False
        Me.TextBoxInstallErrorRpt.Text = "Error Report Goes Here" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'FormInstallError
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(586, 707)
        Me.Controls.Add(Me.TextBoxInstallErrorRpt)
        Me.Controls.Add(Me.TextBoxInstallErrorTitle)
        Me.ForeColor = System.Drawing.Color.Red
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormInstallError"
        Me.Text = "Install License Check Error"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TextBoxInstallErrorTitle As TextBox
    Friend WithEvents TextBoxInstallErrorRpt As TextBox
End Class
