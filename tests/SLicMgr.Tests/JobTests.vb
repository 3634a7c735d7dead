Imports System.Text.RegularExpressions

''' <summary>
''' One test a job L1..L9: each starts the program through its own Sub Main in a child process (see
''' Driver) on a licence folder, toolkit and table of its own. No key here is one that any check
''' accepts: they are expired, for another host id (ffffffffffff is no adapter's address) or of
''' another system type, and lmdiag and lminstall refuse every key.
''' </summary>
Public Class JobTests
    ''' <summary>
    ''' Every key has the unknown host id ffffffffffff and a zero signature, so none can pass. They
    ''' differ in the field the status checks report: this one's expiry date has passed.
    ''' </summary>
    Public Const Expired As String = "FEATURE lkw dornevik 9.00 1-jan-2020 uncounted VENDOR_STRING=cpu-1 HOSTID=ffffffffffff SIGN=0000"
    ''' <summary>
    ''' Permanent and of a product in the table, so the host id is the only fault reported.
    ''' </summary>
    Public Const OtherHost As String = "FEATURE dkw dornevik 9.00 permanent uncounted VENDOR_STRING=std-role HOSTID=ffffffffffff SIGN=0000"
    ''' <summary>
    ''' This key's code and VENDOR_STRING=linux lead to the Wrong System Type status.
    ''' </summary>
    Public Const WrongType As String = "FEATURE lkl dornevik 9.00 permanent uncounted VENDOR_STRING=linux HOSTID=ffffffffffff SIGN=0000"
    ''' <summary>
    ''' Its code is not in the shipped table, and its date has passed, so L1 expects both faults in
    ''' one status.
    ''' </summary>
    Public Const NoProduct As String = "FEATURE dkwe dornevik 9.00 3-mar-2021 uncounted VENDOR_STRING=ext HOSTID=ffffffffffff SIGN=0000"

    <Fact>
    Sub L1_StartListsEachLicenceWithItsStatus()
        ' Each Sandbox has its own temp root, which is deleted when the Using block ends.
        Using box As New Sandbox()
            ' A record without a registry value to look up leaves its product not found.
            box.Table("dkwe,DorneVik DataKeeper Extended,0,,," & vbLf & File.ReadAllText(Path.Combine(box.AppDir, "FeatureCodeToNameTable.txt")))
            box.Lic("a.lic", Expired)
            box.Lic("b.lic", OtherHost)
            ' Two keys in one file give two rows that share the file name c.lic.
            box.Lic("c.lic", WrongType, NoProduct)
            ' The grid step prints each row as name | expiry | status | file.
            Dim out As String = box.Run("grid")
            ' A code found in the table shows its product name. lkl, with no table entry, shows
            ' its bare code.
            Assert.Contains("row: DorneVik Cluster for Windows | 1-jan-2020 | Expired | a.lic", out)
            Assert.Contains("row: DorneVik DataKeeper for Windows | permanent | Invalid HostID (ffffffffffff) | b.lic", out)
            Assert.Contains("row: lkl | permanent | Wrong System Type | c.lic", out)
            Assert.Contains("row: DorneVik DataKeeper Extended | 3-mar-2021 | Expired, Product Not Found | c.lic", out)
            ' The column header counts every key line across all files: 1 + 1 + 2 = 4.
            Assert.Contains("columns: Installed Licenses (4)", out)
        End Using
    End Sub

    <Fact>
    Sub L1_StartStopsWhenAToolkitProgramIsMissing()
        ' lminstall is left out of the toolkit folder, so the start stops before any grid is
        ' filled.
        Using box As New Sandbox("lmhostid lmdiag")
            Dim out As String = box.Run("grid")
            ' The path in the message is LKROOT\bin\lminstall.exe, built from the sandbox's lk
            ' folder.
            Assert.Contains("message: TORRITOR License Manager: " & Path.Combine(box.Root, "lk") & "\bin\lminstall.exe : the utility was not found.", out)
            Assert.DoesNotContain("columns:", out)
            ' Exit 0, not the driver's 3, shows that the program ended itself after the message
            ' rather than running out of steps.
            Assert.Equal(0, box.ExitCode)
        End Using
    End Sub

    <Fact>
    Sub L2_InstallFromFilesIsRefusedByLmdiag()
        Using box As New Sandbox()
            ' The keys sit outside the licence folder, so only what the install writes lands in
            ' LicDir.
            Dim keys As String = Directory.CreateDirectory(Path.Combine(box.Root, "keys")).FullName
            File.WriteAllText(Path.Combine(keys, "empty.lic"), "")
            File.WriteAllText(Path.Combine(keys, "new.lic"), OtherHost)
            ' The files step must come before the browse click, because pick is read when the
            ' dialog opens. Both files are chosen at once.
            Dim out As String = box.Run("click:ButtonInstallLicenseFile", "files:" & keys & "/empty.lic|" & keys & "/new.lic", "click:ButtonLicenseFileBrowser")
            ' The empty file gets its own message, while the other file goes on to lmdiag.
            Assert.Contains("message: Contoso License Manager: The selected license key file was empty.", out)
            Assert.Matches("report: FEATURE dkw \(.*LKLicense.*\.err, line 2\): / +-8,2: Invalid license key", out)
            ' The error pair is also kept in a single _ERROR.txt file in the licence folder.
            Assert.Contains("-8,2", File.ReadAllText(Directory.GetFiles(box.LicDir, "*_ERROR.txt").Single()))
            ' No .lic file remains, because a refused key is never installed.
            Assert.Empty(Directory.GetFiles(box.LicDir, "*.lic"))
        End Using
    End Sub

    <Fact>
    Sub L3_InstallFromPastedTextIsRefusedByLmdiag()
        Using box As New Sandbox()
            ' The first text lacks the lowercase marker the entry form needs, so install stays
            ' disabled. The second text has the marker and enables install.
            Dim out As String = box.Run("click:ButtonInstallLicenseText", "text:TextBoxLicenseEntry=FEATURE lkw acme 9.00 permanent", "state:ButtonInstallLicense",
                                        "text:TextBoxLicenseEntry=" & Expired, "state:ButtonInstallLicense", "click:ButtonInstallLicense")
            ' Singleline lets .* cross lines, so this checks that the disabled state was printed
            ' before the enabled one.
            Assert.Matches(New Regex("Enabled=False.*Enabled=True", RegexOptions.Singleline), out)
            ' A report: line shows that the install error form opened for this key.
            Assert.Contains("report: FEATURE lkw (", out)
            Assert.Single(Directory.GetFiles(box.LicDir, "*_ERROR.txt"))
            Assert.Empty(Directory.GetFiles(box.LicDir, "*.lic"))
        End Using
    End Sub

    <Fact>
    Sub L4_DeleteAllExpiredKeepsTheOtherKeys()
        Using box As New Sandbox()
            box.Lic("a.lic", Expired)
            ' In RuleTests, OtherHost leaves the expired flag at 0, and here it is the one key
            ' kept.
            box.Lic("b.lic", NoProduct, OtherHost)
            Dim out As String = box.Run("click:ButtonDeleteAllExpired", "grid")
            ' The driver answers the confirm box with OK, so the deletion goes ahead.
            Assert.Contains("message: Confirm Delete Licenses: Are you sure you want to delete all Expired/Invalid Licenses", out)
            Assert.Contains("columns: Installed Licenses (1)", out)
            Dim kept As String = Directory.GetFiles(box.LicDir, "*.lic").Single()
            ' The kept key is rewritten into a new file named by digits and the sequence number
            ' 01, instead of staying in b.lic.
            Assert.Matches("\d{8}_\d{6}_01\.lic$", kept)
            ' The rewritten file holds only the surviving key line.
            Assert.Equal(OtherHost, File.ReadAllText(kept).Trim())
        End Using
    End Sub

    <Fact>
    Sub L5_RowMenuShowsRestrictionsAndDeletesTheKey()
        Using box As New Sandbox()
            box.Lic("a.lic", OtherHost, WrongType)
            ' Row 0 is the OtherHost key and row 1 the WrongType key. Each row: step right-clicks
            ' before its menu item runs.
            Dim out As String = box.Run("row:0", "menu:ViewLicenseRestrictionsToolStripMenuItem", "row:1", "menu:DeleteSelectedLicenseToolStripMenuItem", "grid")
            ' The restrictions show the product name and the key's VENDOR_STRING value.
            Assert.Contains("message: License Restrictions: DorneVik DataKeeper for Windows: std-role", out)
            ' After the confirm text's line break comes the code of the row's key.
            Assert.Contains("message: Confirm Delete License: Are you sure you want to delete this License? / lkl", out)
            Assert.Contains("columns: Installed Licenses (1)", out)
            ' Deleting one key of a two-key file leaves the other key in a .lic file.
            Assert.Equal(OtherHost, File.ReadAllText(Directory.GetFiles(box.LicDir, "*.lic").Single()).Trim())
        End Using
    End Sub

    <Fact>
    Sub L6_RefreshButtonAndF5RereadTheFolder()
        Using box As New Sandbox()
            ' write: steps add files while the program runs, so the count changes only when a
            ' refresh rereads the folder.
            Dim out As String = box.Run("grid", "write:" & box.LicDir & "/a.lic|" & Expired, "click:ButtonRefreshList", "grid",
                                        "write:" & box.LicDir & "/b.lic|" & OtherHost, "key:F5", "grid")
            ' The count is 0 at start, 1 after the button, then 2 after F5, in that order.
            Assert.Matches(New Regex("Licenses \(0\).*Licenses \(1\).*Licenses \(2\)", RegexOptions.Singleline), out)
        End Using
    End Sub

    <Fact>
    Sub L7_JapaneseCultureReadsResourceJA()
        Using box As New Sandbox()
            ' LANG is passed to the child process, and with it the Japanese resources are expected
            ' to be read.
            box.Lang = "ja_JP.UTF-8"
            box.Lic("a.lic", Expired)
            Dim out As String = box.Run("grid")
            ' Status and headers come out in Japanese, while the date and file name stay as
            ' written.
            Assert.Contains("| 1-jan-2020 | 期限切れ | a.lic", out)
            Assert.Contains("columns: インストール済みライセンス (1) | 有効期限 | コメント", out)
        End Using
    End Sub

    <Fact>
    Sub L8_DebugModeShowsLanguageHomeAndHostIDs()
        Using box As New Sandbox()
            ' -d reaches the program but is not run as a driver step.
            Dim out As String = box.Run("-d", "labels")
            ' \S+ accepts whatever host ids this machine's adapters give.
            Assert.Matches("labels: True EN-US \| " & Regex.Escape(Path.Combine(box.Root, "lk") & "\bin") & " \| \S+", out)
        End Using
    End Sub

    <Fact>
    Sub L9_SupportButtonOpensItsAddressAndExitEndsTheProgram()
        Using box As New Sandbox()
            ' The grid step after the exit click must never print, because the program ends first.
            Dim out As String = box.Run("click:ButtonSIOSsupport", "click:ButtonExitProgram", "grid")
            ' This Mono opens no address: Process.Start throws where a desktop would start a browser.
            Assert.Matches("exception: System.ComponentModel.Win32Exception(.*\n)*.*Process\.Start \(System\.String fileName\).*\n.*FormMain\.ButtonSIOSsupport_Click", out)
            Assert.DoesNotContain("columns:", out)
            ' Exit 0, not 3, shows that the exit button ended the program.
            Assert.Equal(0, box.ExitCode)
        End Using
    End Sub

End Class
