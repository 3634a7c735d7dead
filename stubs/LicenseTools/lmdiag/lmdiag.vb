' Stand-in for the licence toolkit's lmdiag, the licence vendor's key check. "lmdiag -n -c <file>"
' reports on every key in the file. The vendor's key signatures cannot be checked here, so every
' key is refused with the error pair -8,<line> (invalid key signature), and a file without keys
' with -1,<lines> (no key found). It exits 0, as LMDiagTest reads it.
Module lmdiag

    Function Main(args() As String) As Integer
        Dim strLicFile As String = args(Array.IndexOf(args, "-c") + 1)
        Dim lines() As String
        Dim nKeys As Integer = 0

        If Not IO.File.Exists(strLicFile) Then
            Console.WriteLine("-1,0: Cannot find license file " & strLicFile)
            Return 0
        End If

        lines = IO.File.ReadAllLines(strLicFile)
        For i As Integer = 0 To lines.Length - 1
            If lines(i).StartsWith("FEATURE ") Or lines(i).StartsWith("dornevik-") Then
                nKeys += 1
                Console.WriteLine(Split(lines(i), " ")(0) & " " & Split(lines(i) & " ", " ")(1) & " (" & strLicFile & ", line " & (i + 1) & "):")
                Console.WriteLine("    -8," & (i + 1) & ": Invalid license key (the signature is not valid)")
            End If
        Next

        If nKeys = 0 Then Console.WriteLine("-1," & lines.Length & ": No license key found in " & strLicFile)
        Return 0
    End Function

End Module
