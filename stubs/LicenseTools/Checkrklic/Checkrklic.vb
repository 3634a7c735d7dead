' Stand-in for the licence toolkit's Checkrklic, run after an install to check the keys in the
' licence folder <systemroot>\SysWOW64\LKLicense. The vendor's key signatures cannot be checked
' here, so it lists every key found and reports it as not verified.
Module Checkrklic

    Sub Main()
        Dim strLicDir As String = Environment.GetEnvironmentVariable("systemroot") & "\SysWOW64\LKLicense"

        If Not IO.Directory.Exists(strLicDir) Then
            Console.WriteLine("License folder not found: " & strLicDir)
            Return
        End If
        For Each strLicFile As String In IO.Directory.GetFiles(strLicDir, "*.lic")
            For Each line As String In IO.File.ReadAllLines(strLicFile)
                If line.StartsWith("FEATURE ") Then
                    Console.WriteLine(Split(line & " ", " ")(1) & " (" & IO.Path.GetFileName(strLicFile) & "): not verified")
                End If
            Next
        Next
    End Sub

End Module
