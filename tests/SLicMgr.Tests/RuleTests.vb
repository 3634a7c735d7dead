Imports System.Reflection

''' <summary>
''' The rules the jobs rest on: the status of a licence line, the key counting of InstallLicense,
''' the feature table's errors and the cloud check that must stay off where GetServices fails.
''' </summary>
Public Class RuleTests

    <Fact>
    Sub StatusOfALineSetsTheExpiredAndWarningFlags()
        ' rm is the program's shared resource manager. Setting it to English lets the status texts
        ' be compared.
        rm = Global.SLicMgr.My.Resources.ResourceEN.ResourceManager
        ' Sets the private index of the expiry field in a key line. In "FEATURE lkw dornevik 9.00
        ' 1-jan-2020", counting from 0, the date is field 4.
        GetType(FormMain).Assembly.GetType("SLicMgr.mainModule").GetField("nLicFeatExpFieldIndex", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, 4)
        ' The machine's host ids, neither of which is ffffffffffff.
        strHostID = "02fc00000001"
        strHostIDs = "02fc00000001 f6553cdd2412"
        ' Each row holds the key line, the expected status and the expected expired flag. Only the
        ' past date sets the flag to 1.
        Dim cases(,) As Object = {{JobTests.Expired, "Expired", 1}, {JobTests.OtherHost, "Invalid HostID (ffffffffffff)", 0},
                                  {JobTests.WrongType, "Wrong System Type", 0}}
        For i As Integer = 0 To cases.GetUpperBound(0)
            Assert.Equal(cases(i, 1), GetLicenseStatus(cases(i, 0)))
            ' GetLicenseStatus sets nLicExpiredFlag as a side effect, so the flag is read right
            ' after each call.
            Assert.Equal(cases(i, 2), nLicExpiredFlag)
        Next
    End Sub

    <Fact>
    Sub InCloudStaysFalseWhenGetServicesThrows()
        ' Mono has no service manager: GetServices throws.
        Assert.Throws(Of NotImplementedException)(Sub() System.ServiceProcess.ServiceController.GetServices())
        ' InCloud must absorb that failure and answer False, and the shared bInCloud must stay
        ' False too.
        Assert.False(InCloud())
        Assert.False(bInCloud)
    End Sub

    <Fact>
    Sub InstallLicenseCountsDetectedAndRefusedKeys()
        ' Without lmdiag.exe the program copies lmhostid.exe to it, which prints no error pair, so
        ' lminstall answers: it refuses each key.
        Using box As New Sandbox("lmhostid lminstall")
            ' The # line is not counted, but the Expired key and the dornevik-dkw line are: 2
            ' keys. The second text holds both markers, so install is enabled, yet no key is
            ' found.
            Dim out As String = box.Run("click:ButtonInstallLicenseText",
                "text:TextBoxLicenseEntry=# FEATURE lkem dornevik 9.00 permanent\n" & JobTests.Expired & "\ndornevik-dkw 0001-0002", "click:ButtonInstallLicense",
                "text:TextBoxLicenseEntry=FEATURE: dornevik text without a key", "click:ButtonInstallLicense")
            ' Both refused keys are listed by product name.
            Assert.Contains("message: License Install Report: 2 license key(s) detected. /  / 2 license key(s) failed to install: / DorneVik Cluster for Windows / DorneVik DataKeeper for Windows", out)
            Assert.Contains("DorneVik DataKeeper for Windows", File.ReadAllText(Directory.GetFiles(box.LicDir, "*_ERROR.txt").Single()))
            Assert.Contains("message: Install License Error: ERROR: No license key was found.", out)
        End Using
    End Sub

    <Fact>
    Sub FeatureTableErrorsStopTheStart()
        ' 301 records, one more than the table's upper bound of 300.
        Dim tooMany As String = String.Concat(Enumerable.Range(1, 301).Select(Function(n) "lk" & n & ",name,0,,," & vbLf))
        ' Each row holds the table text and a part of the expected error. Nothing deletes the
        ' table altogether.
        Dim cases(,) As String = {{"lkw,DorneVik Cluster,0," & vbLf, "Invalid FeatureCodeToName table entry. / Line: 1 , Field Count: 3"},
                                  {"# comments only" & vbLf, "was not loaded. / 0 of 300 records loaded."},
                                  {tooMany, "FeatureCodeToName array upperbound 300 has been exceeded. / Line: 301"},
                                  {Nothing, "was not loaded. /  / Could not find file"}}
        For i As Integer = 0 To cases.GetUpperBound(0)
            ' A fresh sandbox per case, so each case starts from the shipped files.
            Using box As New Sandbox()
                box.Table(cases(i, 0))
                Dim out As String = box.Run("grid")
                Assert.Contains(cases(i, 1), out)
                ' Each table error ends with the terminating message.
                Assert.Contains("The TORRITOR License Manager is terminating.", out)
                ' No grid is printed, because the start stops first.
                Assert.DoesNotContain("columns:", out)
            End Using
        Next
    End Sub

End Class
