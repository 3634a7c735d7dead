''' <summary>
''' Builds and drives the license manager's main window, which shows installed licenses in a grid
''' bound to the shared licTable. On load it fills localized texts from rm, host name and host ID,
''' and the version label, then calls UpdateLicenseTable and fixes which grid columns show. Refresh,
''' delete and F5 handlers all call UpdateLicenseTable and then clear the grid selection, so no row
''' stays highlighted after a reload. Right-clicking a cell selects that one row and opens a context
''' menu whose items read the selected row's columns by the shared field indexes.
''' </summary>
Public Class FormMain

    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' A leading CRLF pushes the three joined resource strings down one line inside the header
        ' box.
        TextBoxHeader1.Text = CRLF & _
                              rm.GetString("S107_MainForm_Header1") & _
                              rm.GetString("S113_MainForm_Header2") & _
                              rm.GetString("S115_MainForm_Header3")

        TextBoxHeader2.Text = CRLF & _
                              rm.GetString("S108_MainForm_Header4") & _
                              rm.GetString("S110_MainForm_Header5") & _
                              rm.GetString("S111_MainForm_Header6")

        ' Context Menu Items:
        mnuContextMenu.Items(0).Text = rm.GetString("S179_View_License_Restrictions")              ' View License Restrictions
        mnuContextMenu.Items(1).Text = rm.GetString("S180_Delete_Selected_License")                ' Delete Selected License

        Label_HostName.Text = rm.GetString("S105_Host_Name") & ":"
        TextBoxHostName_Value.Text = strSysName
        
        Label_SystemHostID.Text = rm.GetString("S106_System_Host_ID") & ":"
        TextBoxHostID_Value.Text = strHostID

        ButtonExitProgram.Text = rm.GetString("S102_Exit")
        ButtonInstallLicenseFile.Text = rm.GetString("S103_Install_License_File")
        ButtonInstallLicenseText.Text = rm.GetString("S104_Install_License_Manually")
        ButtonDeleteAllExpired.Text = rm.GetString("S109_Delete_Expired_Licenses")
        ButtonRefreshList.Text = rm.GetString("S112_Refresh_List")

        ' The label shows major.minor.build with a leading space, for example version 2.3.41 gives
        ' " v2.3.41"; the revision number is left out.
        LabelVersion.Text = " v" & My.Application.Info.Version.Major & "." & _
        My.Application.Info.Version.Minor & "." & _
        My.Application.Info.Version.Build
        
        ' The Japanese font is used only on an exact match with "JA-JP"; any other language gets
        ' the default grid font.
        If strLanguage = "JA-JP" Then
            DataGridView1.DefaultCellStyle.Font = New Drawing.Font("MS PGothic", 9)
        Else
            DataGridView1.DefaultCellStyle.Font = New Drawing.Font("Microsoft Sans Serif", 8.25)
        End If

        ' The table is loaded before the column settings below, which reach columns 0 to 7 by
        ' position.
        UpdateLicenseTable()

        ' Set Data Properties:
        If bDebugMode Then
            ' In debug mode columns 4 to 6 are narrowed to 20 pixels but stay visible, and only
            ' column 7 is hidden.
            DataGridView1.Columns(4).Width = 20
            DataGridView1.Columns(5).Width = 20
            DataGridView1.Columns(6).Width = 20
            DataGridView1.Columns(7).Visible = False
        Else
            ' Outside debug mode columns 3 to 7 are hidden, so only the first three columns,
            ' centered below, are seen.
            DataGridView1.Columns(3).Visible = False
            DataGridView1.Columns(4).Visible = False
            DataGridView1.Columns(5).Visible = False
            DataGridView1.Columns(6).Visible = False
            DataGridView1.Columns(7).Visible = False
        End If

        ' Center headers: 
        DataGridView1.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

        ' Center the first three columns:
        DataGridView1.Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView1.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridView1.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        DataGridView1.ColumnHeadersDefaultCellStyle.BackColor = Drawing.Color.LightGray
        ' Cannot sort by ColumnHeader.Click due to binding of data:
        For Each c In DataGridView1.Columns
            c.SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        ' Bind the grid to the license table:
        DataGridView1.DataSource = licTable

        ' Ensure no buttons highlight when initial focus:
        DataGridView1.ClearSelection()

        ' Set F5-up button enabled:
        Me.KeyPreview = True

    End Sub

    Private Sub ButtonInstallLicenseFile_Click(sender As Object, e As EventArgs) Handles ButtonInstallLicenseFile.Click

        ' Show opens the form modelessly, so the main window stays usable while it is open.
        FormLicenseFile.Show()

    End Sub

    Private Sub ButtonInstallLicenseText_Click(sender As Object, e As EventArgs) Handles ButtonInstallLicenseText.Click

        FormLicenseText.Show()

    End Sub

    Private Sub ButtonExitProgram_Click(sender As Object, e As EventArgs) Handles ButtonExitProgram.Click

        TerminateProgram()

    End Sub


    Private Sub ButtonRefreshList_Click(sender As Object, e As EventArgs) Handles ButtonRefreshList.Click

        UpdateLicenseTable()

        ' Only do this when refresh button clicked:
        DataGridView1.ClearSelection()

    End Sub

    Private Sub ButtonDeleteAllExpired_Click(sender As Object, e As EventArgs) Handles ButtonDeleteAllExpired.Click

        ' "*** Are you sure you want to delete all Expired/Invalid Licenses currently installed?"
        If MsgBox(rm.GetString("S165_Delete_All_Licenses_Ques"), _
                  MsgBoxStyle.Critical + MsgBoxStyle.OkCancel + MsgBoxStyle.Question, _
                  rm.GetString("S164_Confirm_Delete_Licenses")) = MsgBoxResult.Ok Then

            Dim strCurrentFileName As String
            Dim strLastFileName As String = ""

            ' Rows are walked in table order, and one delete call is made per run of adjacent rows
            ' with the same file name; files A, A, B, A give calls for A, B, then A again.
            For i = 0 To licTable.Rows.Count - 1

                ' Only rows whose expiry flag equals 1 are deleted; every other value is skipped.
                If licTable.Rows(i).Item(nLicTableExpFlagField) = 1 Then

                    strCurrentFileName = CStr(licTable.Rows(i).Item(nLicTableFileNameField))

                    If (Not strCurrentFileName = strLastFileName) Then

                        If bDebugMode Then
                            MsgBox("Deleting Expired License(s) in file:" & CRLF & _
                                    strCurrentFileName)
                        End If

                        ' The literal "Expired" is passed in place of a feature index; a failure
                        ' shows one error for that file and the loop goes on.
                        If (Not DeleteFeatureLicense(strCurrentFileName, "Expired")) Then
                            MessageBox.Show(rm.GetString("S175_Delete_AllExpiredLics_Failed"), _
                                "TORRITOR License Manager", _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                        ' Recorded only after a call, so a later adjacent row from the same file
                        ' is not sent again.
                        strLastFileName = strCurrentFileName

                    End If

                End If

            Next

        End If

        ' The reload runs whether the user chose OK or Cancel.
        UpdateLicenseTable()

        DataGridView1.ClearSelection()

    End Sub

    ''' <summary>
    ''' Colors each row's comment red or black from its warning flag and adds the flag values to get
    ''' the total shown in the comment header.
    ''' </summary>
    Public Sub UpdateDataGridProperties()

        ' Shows # of Warnings in red in Comments Column Header:

        Dim nWarningCount As Integer

        For i = 0 To DataGridView1.Rows.Count - 1

            If DataGridView1.Rows(i).Cells(nLicTableWarnFlgField).Value > 0 Then
                ' Paint the comment red if the warning flag is set:
                DataGridView1.Rows(i).Cells(nLicTableCommentField).Style.ForeColor = Color.Red
                nWarningCount += DataGridView1.Rows(i).Cells(nLicTableWarnFlgField).Value
            Else
                DataGridView1.Rows(i).Cells(nLicTableCommentField).Style.ForeColor = Color.Black
            End If

        Next

        ' When the total is zero the comment header is left as it was.
        If nWarningCount > 0 Then        ' Show warnings in the Comments header:
            DataGridView1.Columns(nLicTableCommentField).HeaderCell.Value = rm.GetString("S163_Comments") & _
                " (" & rm.GetString("S177_Warnings") & CStr(nWarningCount) & ")"
        End If

        ' Update Column 0 Header with # of total Licenses (# Installed Licenses = 309):
        DataGridView1.Columns(0).HeaderCell.Value = rm.GetString("S161_Installed_Licenses") & _
            " (" & licTable.Rows.Count() & ")"

    End Sub

    Private Sub ButtonSIOSsupport_Click(sender As Object, e As EventArgs) Handles ButtonSIOSsupport.Click

        ' Opens the support page in the system's default handler for web addresses.
        Process.Start("http://support.example/aspx/SupportHome")

    End Sub

    ''' <summary>
    ''' Only right clicks on a cell act; clicks on headers or empty grid space show no menu.
    ''' </summary>
    Private Sub DataGridView1_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles DataGridView1.MouseUp

        Dim hti As DataGridView.HitTestInfo

        If e.Button = Windows.Forms.MouseButtons.Right Then

            ' Retrieve the location of the mouse pointer.
            hti = Me.DataGridView1.HitTest(e.X, e.Y)

            ' If the mouse pointer is over a cell, display the context menu.
            If hti.Type = DataGridViewHitTestType.Cell Then

                ' Select Row but ONLY 1 Row, and pop Menu if RightClick on 1 line:
                If DataGridView1.CurrentRow.Index = hti.RowIndex Then

                    DataGridView1.Rows(hti.RowIndex).Selected = True

                    mnuContextMenu.Show(CType(sender, Control), e.Location)

                Else        ' Reset and highlight to new line then display popup menu

                    ' select the cell
                    DataGridView1.ClearSelection()
                    DataGridView1.CurrentCell = DataGridView1.Rows(hti.RowIndex).Cells(0)
                    DataGridView1.Rows(hti.RowIndex).Selected = True
                    ' display the menu
                    mnuContextMenu.Show(CType(sender, Control), e.Location)

                End If

            End If

        End If

    End Sub

    Private Sub ViewLicenseRestrictionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ViewLicenseRestrictionsToolStripMenuItem.Click

        Dim strFeatName As String
        Dim strLicTxt As String
        Dim strMsg As String

        ' Nothing is shown unless exactly one row is selected.
        If DataGridView1.Rows.GetRowCount(DataGridViewElementStates.Selected) = 1 Then

            strFeatName = CStr(DataGridView1.SelectedRows(0).Cells(nLicTableFeatNameField).Value)
            strLicTxt = CStr(DataGridView1.SelectedRows(0).Cells(nLicTableLicTxtField).Value)

            strMsg = GetLicenseRestrictedContent(strLicTxt)

            ' Debug mode appends the raw license text under the restriction summary.
            If bDebugMode Then
                MsgBox(strFeatName & ": " & strMsg & CRLF & CRLF & strLicTxt, _
                        MsgBoxStyle.Information, rm.GetString("S114_License_Restrictions"))
            Else
                MsgBox(strFeatName & ": " & strMsg, _
                        MsgBoxStyle.Information, rm.GetString("S114_License_Restrictions"))
            End If

        End If

    End Sub

    Private Sub DeleteSelectedLicenseToolStripMenuItem_Click_1(sender As Object, e As EventArgs) Handles DeleteSelectedLicenseToolStripMenuItem.Click

        Dim strFeatName As String
        Dim strFileName As String
        Dim strFeatIdx As String

        ' The feature name is read first so the confirm prompt can show it; file name and feature
        ' index are read only after OK.
        strFeatName = CStr(DataGridView1.SelectedRows(0).Cells(nLicTableFeatNameField).Value)
        ' "*** Are you sure you want to delete this License?"
        If MsgBox(rm.GetString("S167_Delete_License") & CRLF & strFeatName, _
                  MsgBoxStyle.Critical + MsgBoxStyle.OkCancel + MsgBoxStyle.Question, _
                  rm.GetString("S166_Confirm_Delete_License")) = MsgBoxResult.Ok Then

            strFileName = CStr(DataGridView1.SelectedRows(0).Cells(nLicTableFileNameField).Value)
            strFeatIdx = CStr(DataGridView1.SelectedRows(0).Cells(nLicTableFeatIdxField).Value)
            ' The table is reloaded below whether the delete worked or failed.
            If (Not DeleteFeatureLicense(strFileName, strFeatIdx)) Then
                MessageBox.Show(rm.GetString("S173_Delete_License_Failed") & CRLF & _
                                "FeatureName: " & CRLF & _
                                strFeatName & CRLF & _
                                "FileName: " & CRLF & _
                                strFileName, _
                                "TORRITOR License Manager", _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            UpdateLicenseTable()

            DataGridView1.ClearSelection()

        End If

    End Sub

    ''' <summary>
    ''' Draws a fixed black line from x 15 to x 662 at 395 pixels above the form's bottom edge; with
    ''' a height of 600 it sits at y 205, so it moves with the form height.
    ''' </summary>
    Private Sub FormMain_PaintLine(sender As Object, e As PaintEventArgs) Handles Me.Paint

        Dim blackpen As New Pen(Color.Black, 1)
        Dim point1 As New Point(15, Me.Height - 395)
        Dim point2 As New Point(662, Me.Height - 395)

        e.Graphics.DrawLine(blackpen, point1, point2)
        ' The pen is released right after drawing, since Paint runs on every redraw.
        blackpen.Dispose()

    End Sub


    ''' <summary>
    ''' The End statement stops the whole process at once, so any other open forms close too, and
    ''' Dispose and Finalize are not run.
    ''' </summary>
    Private Sub FormMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        End

    End Sub

    Private Sub FormMain_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel

        ' Scrolling is done only while the grid's second child control is visible.
        If DataGridView1.Controls(1).Visible = True Then

            Dim swFirstVisibleRowIndex As Integer = DataGridView1.FirstDisplayedScrollingRowIndex
            Dim swLinesPerScrollCount As Integer = SystemInformation.MouseWheelScrollLines
            Dim swDeltaPerScroll As Integer = SystemInformation.MouseWheelScrollDelta

            ' Scrolling moves only when Delta is a whole multiple of the system wheel delta; with
            ' a delta of 120, three lines per notch and row 10 first, one notch up gives row 7,
            ' and from row 1 the Max clamps it to 0.
            If e.Delta > 0 And e.Delta Mod swDeltaPerScroll = 0 Then
                DataGridView1.FirstDisplayedScrollingRowIndex = _
                        Math.Max(0, swFirstVisibleRowIndex - swLinesPerScrollCount)
            ElseIf e.Delta < 0 And e.Delta Mod swDeltaPerScroll = 0 Then
                ' Scrolling down is clamped to the last row; with 20 rows and row 18 first, adding
                ' 3 gives 21, so row 19 is used.
                DataGridView1.FirstDisplayedScrollingRowIndex = _
                        Math.Min(DataGridView1.Rows.Count - 1, swFirstVisibleRowIndex + swLinesPerScrollCount)
            End If

        End If


    End Sub

    ''' <summary>
    ''' The form gets this key before the grid because KeyPreview is set at load, so F5 reloads the
    ''' table whatever control has focus.
    ''' </summary>
    Private Sub FormMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' Refresh when F5 pressed:
        If e.KeyData = Keys.F5 Then

            UpdateLicenseTable()

            DataGridView1.ClearSelection()

        End If

    End Sub

End Class
