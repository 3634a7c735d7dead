' Lets the user paste license text and install it. Load shows localized captions and a selected
' placeholder prompt. TextChanged turns the install button on only while the text holds both
' required keywords. A successful install relabels the button and empties the box for another
' entry.
Imports System.Windows.Forms.VisualStyles
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Public Class FormLicenseText

    Private Sub FormLicenseText_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextBoxLicenseEntry.Text = rm.GetString("S159_Enter_TORRITOR_LicKey_Here")
        TextBoxLicenseEntry.SelectionStart = 0
        ' The whole placeholder is selected so the first keystroke replaces it.
        TextBoxLicenseEntry.SelectionLength = TextBoxLicenseEntry.Text.Length
        ' Forced off after the placeholder is set, whatever TextChanged decided for it.
        ButtonInstallLicense.Enabled = False
        ButtonInstallLicense.Text = rm.GetString("S123_Install_License")
        ButtonCloseLicTextForm.Text = rm.GetString("S191_Close")
        TextBoxLicTextHeader.Text = vbCrLf + rm.GetString("S125_InstallText_Header1") + rm.GetString("S126_InstallText_Header2") + vbCrLf + vbCrLf + rm.GetString("S127_InstallText_Header3") + rm.GetString("S128_InstallText_Header4")
        TextBoxLicenseEntry.Select()
    End Sub

    Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonCloseLicTextForm.Click
        FormMain.DataGridView1.ClearSelection()
        Me.Close()
    End Sub


    Private Sub ButtonInstallLicense_Click(sender As Object, e As EventArgs) Handles ButtonInstallLicense.Click
        ' Kept in the shared strLicText field before being handed to InstallLicense.
        strLicText = TextBoxLicenseEntry.Text

        If InstallLicense(strLicText) = True Then
            ButtonInstallLicense.Text = rm.GetString("S124_Install_Another_License")
            ' Clearing the box fires TextChanged, which disables the button until new
            ' valid-looking text arrives.
            Me.TextBoxLicenseEntry.Text = ""
        End If
        TextBoxLicenseEntry.Select()
    End Sub

    Private Sub TextBoxLicenseEntry_TextChanged(sender As Object, e As EventArgs) Handles TextBoxLicenseEntry.TextChanged

        ' "FEATURE" matches in any case, but "dornevik" only in this exact lowercase form.
        If InStr(UCase(TextBoxLicenseEntry.Text), "FEATURE") AndAlso InStr(TextBoxLicenseEntry.Text, "dornevik") Then '"FEATURE" and "DORNEVIK" are used for validation
            ButtonInstallLicense.Enabled = True

        Else
            ButtonInstallLicense.Enabled = False
        End If
    End Sub

    Private Sub TextBoxLicenseEntry_GotFocus(sender As Object, e As EventArgs) Handles TextBoxLicenseEntry.GotFocus

    End Sub
    Private Sub FormText_PaintLine(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
        Dim myPen As New Pen(Color.Black, 1)
        ' Redrawn on every paint as a 1-pixel separator at y 126, from x 32 to 610.
        e.Graphics.DrawLine(myPen, New Point(32, 126), New Point(610, 126))
        myPen.Dispose()

    End Sub

End Class
