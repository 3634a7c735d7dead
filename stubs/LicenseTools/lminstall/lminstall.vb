' Stand-in for the licence toolkit's lminstall, which has the licence server turn the keys of the
' input file into installed keys. "lminstall -i <in> -o <out>": the licence server always refuses,
' so every key is written to the output file in its not-installed form "dornevik-<code>", which
' InstallLicense reports as failed, and no key is installed.
Module lminstall

    Function Main(args() As String) As Integer
        Dim strInFile As String = args(Array.IndexOf(args, "-i") + 1)
        Dim strOutFile As String = args(Array.IndexOf(args, "-o") + 1)
        Dim strCode As String

        Using writer As New IO.StreamWriter(strOutFile)
            For Each line As String In IO.File.ReadAllLines(strInFile)
                If line.StartsWith("FEATURE ") Then
                    strCode = Split(line & " ", " ")(1)
                ElseIf line.StartsWith("dornevik-") Then
                    strCode = Split(Mid(line, Len("dornevik-") + 1), " ")(0)
                Else
                    Continue For
                End If
                writer.WriteLine("dornevik-" & strCode & " refused by the license server")
                Console.WriteLine(strCode & ": refused by the license server")
            Next
        End Using
        Return 0
    End Function

End Module
