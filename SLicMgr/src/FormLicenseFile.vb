' Lets the user choose one or more license files, reads each non-empty file's full text and hands
' it to InstallLicense. On a True result it calls UpdateLicenseTable and lists the file path in
' the form. Load fills the header, button and label captions from the resource manager rm. The
' Paint handler draws a separator line.
Imports System.IO

Public Class FormLicenseFile
    Public Declare Function WNetGetConnection Lib "mpr.dll" Alias "WNetGetConnectionA" (ByVal lpszLocalName As String, ByVal lpszRemoteName As String, ByRef cbRemoteName As Integer) As Integer
    Private Sub FormLicenseFile_Load(sender As Object, e As EventArgs) Handles Me.Load
        TextBoxLicFileHeader.Text = System.Environment.NewLine &
                     rm.GetString("S192_InstallFileHeader1") & System.Environment.NewLine & System.Environment.NewLine &
                     rm.GetString("S193_InstallFileHeader2")

        ButtonLicenseFileBrowser.Text = rm.GetString("S189_License_File_Browser")
        ButtonCloseLicFileForm.Text = rm.GetString("S191_Close")

        ' Japanese keeps the label caption unpadded, while every other language gets a run of
        ' leading spaces that shifts the text to the right.
        If strLanguage = "JA-JP" Then
            LabelInstalledLicenseFiles.Text = rm.GetString("S190_Installed_License_Files")
        Else
            LabelInstalledLicenseFiles.Text = "           " & rm.GetString("S190_Installed_License_Files")
        End If

    End Sub

    Private Sub ButtonCloseLicFileForm_Click(sender As Object, e As EventArgs) Handles ButtonCloseLicFileForm.Click
        Me.Close()
    End Sub

    Private Sub ListBoxInstalledLics_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBoxInstalledLicenseFiles.SelectedIndexChanged
    End Sub

    Private Sub ButtonOpenFileDialog_Click(sender As Object, e As EventArgs) Handles ButtonLicenseFileBrowser.Click
        Dim strLicKey As String

        Dim openFileDialog_licenseKeyFiles As New System.Windows.Forms.OpenFileDialog()

        openFileDialog_licenseKeyFiles.InitialDirectory = "C:\"
        openFileDialog_licenseKeyFiles.FileName = rm.GetString("S196_Select_Files")
        openFileDialog_licenseKeyFiles.Filter = "license files (*.lic)|*.lic|All files (*.*)|*.*"
        ' With Multiselect, FileNames can hold several paths, and the loop below handles each one
        ' on its own, so a failure on one file does not stop the rest.
        openFileDialog_licenseKeyFiles.Multiselect = True
        openFileDialog_licenseKeyFiles.Title = rm.GetString("S195_Select_Install_LicFiles")

        If openFileDialog_licenseKeyFiles.ShowDialog() = DialogResult.OK Then
            For Each strFileName As String In openFileDialog_licenseKeyFiles.FileNames

                ' Zero-length files get an error message and are never opened, so only files with
                ' content reach InstallLicense.
                If My.Computer.FileSystem.GetFileInfo(strFileName).Length <> 0 Then
                    Try
                        Using myStream As New StreamReader(strFileName)
                            strLicKey = myStream.ReadToEnd()

                            If bDebugMode Then MessageBox.Show(strLicKey, "License Key", MessageBoxButtons.OK)

                            ' The path is listed only when InstallLicense returns True, and only
                            ' after UpdateLicenseTable has run. A False result shows nothing here.
                            If InstallLicense(strLicKey) Then
                                UpdateLicenseTable()
                                ListBoxInstalledLicenseFiles.Items.Add(strFileName)
                            End If
                        End Using

                    Catch ex As Exception
                        ' Catches errors from opening or reading the file, and any raised inside
                        ' InstallLicense or UpdateLicenseTable. It shows ex.Message, then the loop
                        ' moves on to the next file.
                        MessageBox.Show(rm.GetString("S187_Error_LicKeyFile_NotReadable") & System.Environment.NewLine & ex.Message, "Contoso License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    MessageBox.Show(rm.GetString("S156_Selected_LicKey_WasEmpty"), "Contoso License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Next strFileName
        End If

    End Sub

    ''' <summary>
    ''' Runs on every repaint and redraws a one-pixel black horizontal line at y = 128, from x = 20
    ''' to x = 662.
    ''' </summary>
    Private Sub FormLicenseFile_PaintLine(sender As Object, e As PaintEventArgs) Handles Me.Paint
        'Declare a new pen.
        Dim pen1 As New Pen(Color.Black, 1)
        'Draw line to screen.
        e.Graphics.DrawLine(pen1, New Point(20, 128), New Point(662, 128))
        ' The pen is created anew on each repaint, so it is disposed here to release its drawing
        ' resources every time.
        pen1.Dispose()

    End Sub
End Class
