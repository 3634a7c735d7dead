''' <summary>
''' One test's machine in a temp dir: the program folder (the driver, SLicMgr and the shipped
''' FeatureCodeToNameTable.txt), the toolkit folder LKROOT\bin with the chosen stand-ins and the
''' licence folder systemroot\SysWOW64\LKLicense. Run starts the driver there as the README starts
''' the program.
''' </summary>
Public Class Sandbox
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "slic" & Guid.NewGuid().ToString("N"))
    Public ReadOnly LicDir As String = Path.Combine(Root, "SysWOW64", "LKLicense")
    Public ReadOnly AppDir As String = Path.Combine(Root, "app")
    Public Lang As String = "en_US.UTF-8"
    Public ExitCode As Integer

    Public Sub New(Optional tools As String = "lmhostid lmdiag lminstall Checkrklic")
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(LicDir)
        Directory.CreateDirectory(AppDir)
        Directory.CreateDirectory(Path.Combine(Root, "lk", "bin"))
        For Each f As String In Directory.GetFiles(here).Where(Function(n) n.EndsWith(".dll") Or n.EndsWith(".exe") Or n.EndsWith(".config") Or n.EndsWith(".txt"))
            File.Copy(f, Path.Combine(AppDir, Path.GetFileName(f)))
        Next
        For Each tool As String In Split(tools, " ")
            File.Copy(Path.Combine(here, tool & ".exe"), Path.Combine(Root, "lk", "bin", tool & ".exe"))
        Next
    End Sub

    ''' <summary>Writes a file of the licence folder and returns its path.</summary>
    Public Function Lic(name As String, ParamArray keys() As String) As String
        File.WriteAllText(Path.Combine(LicDir, name), String.Join(vbLf, keys) & vbLf)
        Return Path.Combine(LicDir, name)
    End Function

    ''' <summary>Replaces the feature table beside the program; Nothing removes it.</summary>
    Public Sub Table(text As String)
        File.Delete(Path.Combine(AppDir, "FeatureCodeToNameTable.txt"))
        If text IsNot Nothing Then File.WriteAllText(Path.Combine(AppDir, "FeatureCodeToNameTable.txt"), text)
    End Sub

    ''' <summary>Runs the program with the driver's steps and returns what the driver printed.</summary>
    Public Function Run(ParamArray steps() As String) As String
        Dim psi As New ProcessStartInfo(Path.Combine(AppDir, "SLicMgr.Tests.exe"), String.Join(" ", steps.Select(Function(s) """" & s & """")))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.StandardOutputEncoding = Text.Encoding.UTF8
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("systemroot") = Root
        psi.EnvironmentVariables("LKROOT") = Path.Combine(Root, "lk")
        psi.EnvironmentVariables("LANG") = Lang
        ' Mono keeps the file dialog's last folder under HOME; a deleted one there stops the dialog.
        psi.EnvironmentVariables("HOME") = Root
        Using p As Process = Process.Start(psi)
            Dim output As Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(90000) Then p.Kill()
            p.WaitForExit()
            ExitCode = p.ExitCode
            Return output.Result
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

End Class
