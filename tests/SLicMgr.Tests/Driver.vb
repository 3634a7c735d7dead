Imports System.Reflection

''' <summary>
''' The child process of a job test: runs SLicMgr's Sub Main in this process. A timer answers every
''' dialog (OK) and prints its text, then carries out the steps given as arguments on the open
''' windows, one at a time, and prints what they show. With no steps left it ends with exit code 3.
''' </summary>
Module Driver
    ''' <summary>
    ''' Steps still to run, in the order given on the command line. Tick takes the next one only
    ''' when no modal form is open, so each step sees the windows the previous step left.
    ''' </summary>
    Private steps As Queue(Of String)
    ''' <summary>
    ''' Quoted path list set by a files: step and typed into the next file dialog. It stays set for
    ''' later dialogs until another files: step replaces it.
    ''' </summary>
    Private pick As String
    ''' <summary>
    ''' Modal forms already answered, so a dialog that is still showing is not answered again on a
    ''' later tick.
    ''' </summary>
    Private answered As New HashSet(Of Form)

    ''' <summary>
    ''' The program's forms and file dialogs run on this thread, and Windows Forms needs it to be a
    ''' single-threaded apartment.
    ''' </summary>
    <STAThread>
    Sub Main(args() As String)
        ' -d is filtered out so it is never run as a step. Every other argument becomes one step,
        ' kept in order.
        steps = New Queue(Of String)(args.Where(Function(a) a <> "-d"))
        ' UTF-8 without a byte-order mark, so the parent reads clean UTF-8 and Japanese text such
        ' as L7's arrives intact.
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        ' A Windows Forms timer ticks on this thread whenever a message loop runs, including a
        ' modal dialog's own loop. This lets Tick touch forms directly.
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, AddressOf Tick
        tmr.Start()
        ' Blocks until the program ends. Everything else happens in Tick, called from inside the
        ' program's message loops.
        mainModule.Main()
    End Sub

    ''' <summary>
    ''' The program's default FormMain instance, the one its own code reaches as FormMain.
    ''' </summary>
    Private ReadOnly Property App As FormMain
        Get
            Return Global.SLicMgr.My.MyProject.Forms.FormMain
        End Get
    End Property

    Private Sub Tick(sender As Object, e As EventArgs)
        ' Forms that are no longer modal leave the set, so it holds only dialogs that are still
        ' showing.
        answered.RemoveWhere(Function(f) Not f.Modal)
        ' The last open modal form is the topmost one, so nested dialogs are answered from the
        ' inside out.
        Dim dialog As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso Not answered.Contains(f))
        If dialog IsNot Nothing Then
            answered.Add(dialog)
            Answer(dialog)
        ElseIf App.Visible And Application.OpenForms.Cast(Of Form).All(Function(f) Not f.Modal) Then
            ' Exit code 3 marks a run that used up its steps. Tests that expect 0 are checking
            ' that the program ended on its own first.
            If steps.Count = 0 Then Console.WriteLine("done") : Environment.Exit(3)
            Dim stepText As String = steps.Dequeue()
            ' BeginInvoke queues the step to run after this tick returns. A step that opens a
            ' modal dialog then blocks inside that dialog's loop while later ticks answer it.
            App.BeginInvoke(Sub()
                                Try
                                    RunStep(stepText)
                                Catch ex As Exception
                                    ' Printed rather than rethrown so the run goes on. L9 matches
                                    ' this line to see Process.Start fail.
                                    Console.WriteLine("exception: " & ex.ToString())
                                End Try
                            End Sub)
        End If
    End Sub

    Private Sub Answer(dialog As Form)
        ' A combo box showing "Select Files" anywhere in the form's control tree marks a file
        ' dialog.
        Dim fileName As ComboBox = Controls(dialog).OfType(Of ComboBox).FirstOrDefault(Function(c) c.Text = "Select Files")
        If TypeOf dialog Is FormInstallError Then
            ' The report text is printed, then the form is closed instead of being given a result.
            Say("report", CType(dialog, FormInstallError).TextBoxInstallErrorRpt.Text)
            dialog.Close()
        ElseIf fileName IsNot Nothing Then
            fileName.Text = pick
            ' The button text may carry an & access-key marker, so it is stripped before
            ' comparing.
            Controls(dialog).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Open").PerformClick()
        Else
            ' Any other modal form is taken as a message box: its caption and its private
            ' msgbox_text field are printed, and OK closes it.
            Say("message", dialog.Text & ": " & dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog))
            dialog.DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' click:Name, menu:Name (row menu item), text:Name=value, state:Name, row:N (right-click), key:F5,
    ''' files:path|path (for the next file dialog), write:path|text, grid, labels.
    ''' </summary>
    Private Sub RunStep(stepText As String)
        ' Only the first colon splits, so an argument holding colons, such as a drive path, stays
        ' whole.
        Dim verb As String = Split(stepText, ":", 2)(0)
        ' For example, "text:A=b" gives verb "text" and Mid from position 6 gives "A=b". For
        ' "grid", Mid starts past the end and arg is "".
        Dim arg As String = Mid(stepText, Len(verb) + 2)
        Select Case verb
            Case "click"
                ' Find searches every open form, so buttons on a second window such as the licence
                ' text form can be reached.
                CType(Find(arg), Button).PerformClick()
            Case "menu"
                App.mnuContextMenu.Items(arg).PerformClick()
            Case "text"
                ' Only the first = splits, so values holding = (such as VENDOR_STRING=cpu-1 in a
                ' key) stay whole. The two characters \n become a line break, letting one argument
                ' carry several key lines.
                Find(Split(arg, "=", 2)(0)).Text = Split(arg, "=", 2)(1).Replace("\n", vbCrLf)
            Case "state"
                Say("state", arg & " Enabled=" & Find(arg).Enabled)
            Case "row"
                ' The click point is 5 pixels inside the first cell of row N. The protected mouse
                ' handlers are called by reflection, since no real mouse event is sent.
                Dim cell As Drawing.Rectangle = App.DataGridView1.GetCellDisplayRectangle(0, CInt(arg), False)
                For Each handler As String In {"OnMouseDown", "OnMouseUp"}
                    GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(App.DataGridView1,
                        {New MouseEventArgs(MouseButtons.Right, 1, cell.X + 5, cell.Y + 5, 0)})
                Next
            Case "key"
                ' Raises the main form's own OnKeyDown with F5, as a keypress on that form would.
                GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(App, {New KeyEventArgs(Keys.F5)})
            Case "files"
                ' Each path is quoted and the quoted paths are joined with spaces; for example,
                ' a|b becomes "a" "b".
                pick = String.Join(" ", Split(arg, "|").Select(Function(p) """" & p & """"))
            Case "write"
                ' The path is the part before the first |, and the text is the part between it and
                ' any next |.
                File.WriteAllText(Split(arg, "|")(0), Split(arg, "|")(1))
            Case "grid"
                For Each r As DataGridViewRow In App.DataGridView1.Rows
                    ' Only the first four cells of each row are printed, joined by " | ", which is
                    ' the form the job tests match.
                    Say("row", String.Join(" | ", r.Cells.Cast(Of DataGridViewCell).Take(4).Select(Function(c) c.Value)))
                Next
                ' Header texts of the first three columns. The first header holds the licence
                ' count the tests check.
                Say("columns", String.Join(" | ", App.DataGridView1.Columns.Cast(Of DataGridViewColumn).Take(3).Select(Function(c) c.HeaderText)))
            Case "labels"
                ' Prints whether the language label is shown, then the texts of the language, home
                ' and host-id labels.
                Say("labels", App.LabelLang_Value.Visible & " " & App.LabelLang_Value.Text & " | " & App.LabelTORRITORHome_Value.Text & " | " & App.LabelSysIDs_Value.Text)
        End Select
    End Sub

    Private Function Find(name As String) As Control
        ' Returns the first match across open forms, searching nested children too. If no form has
        ' a control of that name, First throws and the step's catch prints the exception.
        Return Application.OpenForms.Cast(Of Form).SelectMany(Function(f) f.Controls.Find(name, True)).First()
    End Function

    Private Function Controls(parent As Control) As IEnumerable(Of Control)
        ' Depth-first: each control, then all of its descendants, so controls nested inside panels
        ' are found.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    Private Sub Say(kind As String, text As String)
        ' CR is removed and LF becomes " / ", so each printed item stays on one line. For example,
        ' "a" CR LF "b" prints as "a / b", which is why expected texts contain " / ".
        Console.WriteLine(kind & ": " & text.Replace(vbCr, "").Replace(vbLf, " / "))
    End Sub

End Module
