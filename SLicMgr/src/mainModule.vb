Imports System.Resources
Imports System.Globalization
Imports System.ServiceProcess
Imports System.Text.RegularExpressions


Module mainModule
    ''' <summary>
    ''' Rows 1 to 300 hold one table record each, and columns 1 to 5 hold its fields. Row 0 and
    ''' column 0 are never filled. Rows beyond the loaded count stay Nothing, which compares equal
    ''' to "".
    ''' </summary>
    Public strFeatCodeToName(300, 5) As String
    Public licTable As New DataTable
    Public bDebugMode As Boolean
    Private strCmd As String
    Private strSysRoot As String
    Private strChkrklic As String
    Private strLMDiag As String
    Private strLMHostID As String
    Private strLMInstall As String
    Private bLicIsObsolete As Boolean
    Private bProdIsMissing As Boolean
    Private nCommentRedFlag As Short
    Private nLicFeatExpFieldIndex As Integer
    ' Note: Expired is a state where the licence CANNOT be used
    Public strHostID As String
    Public strHostIDs As String
    Public strTORRITORHome As String
    Public strRegistryKey As String
    Public strSysName As String
    Public strLanguage As String
    Public strNotFoundKeys As String
    Public strLicText As String
    Public strLicDir As String
    Public rm As ResourceManager
    Public bInCloud As Boolean
    Public nLicTableFeatNameField As Integer
    Public nLicTableExpDateField As Integer
    Public nLicTableCommentField As Integer
    Public nLicTableFileNameField As Integer
    Public nLicTableFeatIdxField As Integer
    Public nLicTableExpFlagField As Integer
    Public nLicTableWarnFlgField As Integer
    Public nLicTableLicTxtField As Integer
    Public nLicNotExpired As Integer
    Public nLicIsExpired As Integer
    Public nLicExpiredFlag As Integer

    ''' <summary>
    ''' End stops the process at once. No statement after a call to TerminateProgram runs, so
    ''' callers rely on it not returning.
    ''' </summary>
    Public Sub TerminateProgram()
        FormMain.Close()
        FormLicenseFile.Close()
        FormLicenseText.Close()
        FormInstallError.Close()
        End
    End Sub
    ''' <summary>
    ''' Returns Nothing when the key or value does not exist.
    ''' </summary>
    Public Function getRegistryKeyValue(strRegistryKey, keyName)
        Return My.Computer.Registry.GetValue(strRegistryKey, keyName, Nothing)
    End Function
    ''' <summary>
    ''' Rebuilds the table from every *.lic file in strLicDir, one row per feature. The values are
    ''' the name, the expiry field, the status, the file name, the index within the file, the
    ''' expired flag, the warning flag and the raw text. The column order must match InitLicTable.
    ''' </summary>
    Public Sub UpdateLicenseTable()

        Dim strRawLicense As String
        Dim strLicFields() As String
        Dim FI As System.IO.FileInfo

        Dim pattern As String
        Dim licFiles() As System.IO.FileInfo
        Dim DI As New System.IO.DirectoryInfo(strLicDir)
        Dim strLicFile As String
        Dim nFeatIdx As Integer
        Dim featureKeys() As String

        ' To update the table, it is assumed that all the table columns have been defined
        ' Following the table column definition, the table must be inital (ie it has rows defined)
        licTable.Clear()

        ' Disable delete all expired, then re-enable it as experied licenses are found.
        FormMain.ButtonDeleteAllExpired.Enabled = False

        ' Get all Licnse Files in the License Folder
        licFiles = DI.GetFiles("*.lic")

        For Each FI In licFiles
            strLicFile = GetLicenseFile(FI.FullName)

            ' Separate license file into features
            pattern = "FEATURE "

            ' Text before the first "FEATURE " becomes piece 0, so a file that starts with a key
            ' yields an empty piece 0. For example, "FEATURE lkw ...FEATURE dkw ..." splits into
            ' "", "lkw ...", "dkw ...". nFeatIdx counts every piece, skipped ones included. The
            ' lkw row therefore gets index 1. DeleteFeatureLicense compares against this same
            ' position.
            featureKeys = Regex.Split(strLicFile, pattern)
            nFeatIdx = 0

            For Each featureKey As String In featureKeys

                If featureKey = "" Then
                    nFeatIdx += 1
                    Continue For
                End If
                pattern = "(^lk)|(^dk)"

                ' Only pieces that begin with lk or dk become rows. ^ anchors to the start of the
                ' piece, so there is never more than one match.
                If Regex.Matches(featureKey, pattern).Count <> 1 Then
                    nFeatIdx += 1
                    Continue For
                End If

                ' The prefix removed by the split is restored. Field 1 is then the feature code
                ' and field 4 the expiry for every parser below.
                strRawLicense = "FEATURE " & featureKey
                strLicFields = Split(strRawLicense, " ")

                ' The arguments are evaluated left to right, and that order matters.
                ' GetProductFeature sets bProdIsMissing, which GetLicenseStatus then reads and
                ' clears. nLicExpiredFlag and nCommentRedFlag are read after GetLicenseStatus has
                ' set them, so they describe this feature and not the previous one.
                licTable.Rows.Add(GetProductFeature(strRawLicense), strLicFields(4), GetLicenseStatus(strRawLicense), FI.Name, nFeatIdx.ToString,
                    nLicExpiredFlag, nCommentRedFlag, strRawLicense)
                ' Re-enable the ButtonDeleteAllExpired when an expired license is found.
                ' nLicExpiredFlag is set only by the GetLicenseStatus function
                If nLicExpiredFlag Then
                    FormMain.ButtonDeleteAllExpired.Enabled = True
                End If
                nFeatIdx += 1
            Next
        Next

        FormMain.DataGridView1.DataSource = licTable
        FormMain.UpdateDataGridProperties()

    End Sub

    ''' <summary>
    ''' Loads FeatureCodeToNameTable.txt from the program folder into strFeatCodeToName. An
    ''' unreadable file, a malformed record, more than 300 records or zero records each end the
    ''' program.
    ''' </summary>
    Public Sub LoadFeatCodeToName()

        ' Clear the FeatCodeToName array
        Array.Clear(strFeatCodeToName, 0, strFeatCodeToName.Length)

        Dim strMyRec As String
        Dim strRec() As String
        Dim txtFileName As String
        Dim nRecordCount As Integer
        Dim nArrayEnties As Integer
        ' nArrayEnties does not let one read the zero entry
        ' for FeatCodeToName, but the array is defined with
        ' the maximum record nbr as the upper bound.
        nArrayEnties = UBound(strFeatCodeToName)

        ' Note:
        ' Record fields: (1) TORRITOR feature code
        '                (2) TORRITOR Feature name
        '                (3) Component ID
        '                (4) Registry key to search
        '                (5) Value found in registry key

        ' Read the feature code to feature name table file
        txtFileName = System.Windows.Forms.Application.StartupPath & "\FeatureCodeToNameTable.txt"

        ' Note:
        ' Lines containing '#' are comments
        ' Fields are separated by ','
        nRecordCount = 0

        Try
            Using readtext As New IO.StreamReader(txtFileName)

                Dim rgxComment As New Regex("#")

                While readtext.Peek <> -1
                    strMyRec = readtext.ReadLine
                    ' A '#' anywhere in a line makes the whole line a comment, so table fields
                    ' cannot contain '#'.
                    If rgxComment.IsMatch(strMyRec) Then
                        Continue While
                    End If

                    ' Only lines that are not comments are counted. The "Line:" shown in the
                    ' messages is therefore the record number, which is also the array row, not
                    ' the line number in the file.
                    nRecordCount += 1
                    strRec = strMyRec.Split(",")
                    ' A record is accepted only when Split gives exactly six pieces, that is,
                    ' UBound 5. For example, "a,b,c,d,e," qualifies. Only the first five pieces
                    ' are stored.
                    If UBound(strRec) <> 5 And strRec.Length > 0 Then
                        MessageBox.Show(txtFileName & vbNewLine & _
                           "Invalid FeatureCodeToName table entry." & vbNewLine & _
                           "Line: " & nRecordCount.ToString & " , " & "Field Count: " & _
                           UBound(strRec) & vbNewLine & strMyRec & vbNewLine & _
                           "Each record must have 5 fields." & vbNewLine & _
                           rm.GetString("S186_TORRITOR_LicMgr_Terminating"), "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        TerminateProgram()
                    End If
                    If nRecordCount > nArrayEnties Then
                        MessageBox.Show("FeatureCodeToName array upperbound " & nArrayEnties & " has been exceeded." & vbNewLine & _
                           "Line: " & nRecordCount.ToString & " , " & "Field Count: " & _
                           UBound(strRec) & vbNewLine & strMyRec & vbNewLine & _
                           "Feature Code to Feature Name table load is aborted." & vbNewLine & _
                           rm.GetString("S186_TORRITOR_LicMgr_Terminating"), "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        TerminateProgram()
                    End If
                    ' (1) TORRITOR feature code
                    strFeatCodeToName(nRecordCount, 1) = strRec(0).Trim
                    '                (2) TORRITOR Feature name
                    strFeatCodeToName(nRecordCount, 2) = strRec(1).Trim
                    '                (3) Component ID
                    strFeatCodeToName(nRecordCount, 3) = strRec(2).Trim
                    '                (4) Registry key to search
                    strFeatCodeToName(nRecordCount, 4) = strRec(3).Trim
                    '                (5) Value found in registry key
                    strFeatCodeToName(nRecordCount, 5) = strRec(4).Trim

                End While
                ' Close the StreamReader class
                readtext.Close()
            End Using


        Catch ex As Exception
            MessageBox.Show(rm.GetString("S194_Error_FeatCodeTbl_NotLoaded") & vbNewLine & vbNewLine & ex.Message & vbNewLine & vbNewLine & _
                   rm.GetString("S186_TORRITOR_LicMgr_Terminating"), "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TerminateProgram()

        End Try


        FormMain.LabelFeatCodes_Value.Text = nRecordCount.ToString
        If nRecordCount < CInt(1) Then
            MessageBox.Show(rm.GetString("S194_Error_FeatCodeTbl_NotLoaded") & vbNewLine & nRecordCount.ToString & " of " & nArrayEnties.ToString & " records loaded." & vbNewLine & _
                            rm.GetString("S186_TORRITOR_LicMgr_Terminating"), "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TerminateProgram()
        End If


    End Sub
    ''' <summary>
    ''' Fills column 5 from the registry path in column 4. The found value is stored, or "0" when
    ''' the entry is absent. Rows with no path skip the registry read.
    ''' </summary>
    Public Sub FindInstalledProducts()

        Dim strRegKeySearchItem As String
        Dim strRegKeySearchRoot As String
        Dim str As String
        Dim strVal As String

        strVal = ""
        strNotFoundKeys = ""


        For n As Integer = 1 To UBound(strFeatCodeToName)
            ' Because of On Error Resume Next, a failing statement, such as Substring on a path
            ' without a backslash, does not stop the loop. The handler stays active for the rest
            ' of the procedure, including the trim at the end.
            On Error Resume Next
            strRegKeySearchItem = strFeatCodeToName(n, 4)
            If strRegKeySearchItem = "" Then
                ' Copy empty string "" to registry value buffer. This will flag the
                ' reporting that there is no regkey value needed for the feature code
                ' which includes i/o pack license, lksup license, uxemt license, etc
                strFeatCodeToName(n, 5) = strVal
                ' Go ahead and skip the registry key check because it is seen as "Not Found".
                Continue For
            End If

            str = ""
            ' Column 4 holds the full registry path with the value name last.
            ' "HKEY_LOCAL_MACHINE\SOFTWARE\X\Version" splits into the key
            ' "HKEY_LOCAL_MACHINE\SOFTWARE\X" and the value "Version".
            strRegKeySearchRoot = strRegKeySearchItem.Substring(0, strRegKeySearchItem.LastIndexOf("\"))
            strRegKeySearchItem = strRegKeySearchItem.Substring(strRegKeySearchItem.LastIndexOf("\") + 1)
            str = My.Computer.Registry.GetValue(strRegKeySearchRoot, strRegKeySearchItem, Nothing)

            ' GetValue returns Nothing for a missing key or value. In VB, Nothing compares equal
            ' to "", so a missing entry takes the "0" branch.
            If str <> "" Then
                ' Installation Entry Found. Copy found value to registry value buffer.
                strFeatCodeToName(n, 5) = str
            Else
                ' Installation Entry Was Not Found. Copy "0" to registry value buffer.
                str = 0
                strFeatCodeToName(n, 5) = str
            End If
            strVal = str
        Next
        strNotFoundKeys = Right(strNotFoundKeys, Len(strNotFoundKeys) - 1)

    End Sub

    ''' <summary>
    ''' Removes every exact match from a space-separated list and keeps the order. For example,
    ''' removing "a" from "a b a c" leaves "b c". The leading space added by the loop is trimmed
    ''' off.
    ''' </summary>
    Public Sub RemoveListItem(ByRef strList As String, strItemToRemove As String)

        Dim strArrSplit() As String
        Dim strSingleItem As String


        strArrSplit = Split(strList, " ")
        strList = ""
        For Each strSingleItem In strArrSplit
            If strSingleItem <> strItemToRemove Then
                strList &= " " & strSingleItem
            End If
        Next
        If strList <> "" Then strList = Right(strList, Len(strList) - 1)

    End Sub

    ''' <summary>
    ''' strSysRoot must already be set by Main. If the folder cannot be created, the program ends.
    ''' </summary>
    Public Sub SetLicDir()

        ' Set the Dir Paths for Reading available licnse keys
        strLicDir = strSysRoot & "\SysWOW64\LKLicense"

        ' Create the License directory for installing TORRITOR software licenses if it doesn't exist.
        ' An installation should have a license directory, but best to make sure it exists
        If Not My.Computer.FileSystem.DirectoryExists(strLicDir) Then
            Try
                IO.Directory.CreateDirectory(strLicDir)
            Catch ex As Exception
                MessageBox.Show(rm.GetString("S185_Error_Folder_Not_Created") & vbNewLine & _
                   rm.GetString("S186_TORRITOR_LicMgr_Terminating") & vbNewLine & _
                   ex.Message, "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                TerminateProgram()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' LKROOT takes precedence over ExtMirrBase. Each is read from the environment first and the
    ''' registry second.
    ''' </summary>
    Public Sub SetTORRITORHome()

        strTORRITORHome = ""

        strChkrklic = ""

        ' Set the Dir path where TORRITOR products (eg Datakeeper) are installed.
        strRegistryKey = "HKEY_LOCAL_MACHINE\System\CurrentControlSet\Control\Session Manager\Environment"

        strTORRITORHome = System.Environment.GetEnvironmentVariable("LKROOT")

        ' An unset environment variable returns Nothing, which equals "" here. The stored
        ' machine-wide value is then read from the registry. This covers a variable that is not in
        ' this process's environment block.
        If strTORRITORHome = "" Then strTORRITORHome = getRegistryKeyValue(strRegistryKey, "LKROOT")

        ' Only the LKROOT location gets the "\bin" suffix and a Checkrklic path. An ExtMirrBase
        ' home leaves strChkrklic empty, so InstallLicense never runs it.
        If strTORRITORHome <> "" Then

            ' In Version 8, the "bin" directory was added to the standard Windows installation directory. $Home was changed to $Home\bin
            ' This affects where utilities are the are added to or removed from the LKROOT (and ExtMirrBase) path names
            strTORRITORHome &= "\bin"
            ' Checkrklic is in LKROOT
            strChkrklic = strTORRITORHome & "\" & "Checkrklic.exe"
        Else
            strTORRITORHome = System.Environment.GetEnvironmentVariable("ExtMirrBase")
            If strTORRITORHome = "" Then strTORRITORHome = getRegistryKeyValue(strRegistryKey, "ExtMirrBase")

        End If

        ' Issue an error message if the TORRITOR home directory was not found.
        If strTORRITORHome = "" Then
            ' Debug mode carries on with a Documents path, so the window can open without an
            ' installed product.
            If bDebugMode Then
                strTORRITORHome = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\TORRITOR\DataKeeper"
                MessageBox.Show(rm.GetString("S134_Error_No_TORRITOR_Prod_Found"), "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show(rm.GetString("S134_Error_No_TORRITOR_Prod_Found") & vbNewLine & vbNewLine & rm.GetString("S186_TORRITOR_LicMgr_Terminating"), "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                TerminateProgram()
            End If

        End If

        ' Check that the DorneVik utilities exist
        ' Set LMDiag to lmhostid since lmdiag is not currently supported by TORRITOR.
        ' Create a lmdiag program based on lmhostid because we run lmdiag Commands
        ' and we want to trap the errors in the code.
        ' If lmdiag.exe does not exist, then create it by copying lmhostid.exe.

        strLMDiag = strTORRITORHome & "\lmdiag.exe"
        strLMHostID = strTORRITORHome & "\lmhostid.exe"
        strLMInstall = strTORRITORHome & "\lminstall.exe"
        ' This copy must come before the existence check below, or lmdiag.exe would be reported as
        ' missing.
        If Not My.Computer.FileSystem.FileExists(strLMDiag) Then
            System.IO.File.Copy(strLMHostID, strLMDiag, True)
        End If

        Dim libArr() As String = {strLMHostID, strLMInstall, strLMDiag}
        Dim [lib] As String

        For Each [lib] In libArr
            On Error Resume Next
            If Not My.Computer.FileSystem.FileExists([lib]) Then
                MessageBox.Show([lib] & rm.GetString("S135_Utility_Was_Not_Found") & vbNewLine & vbNewLine & rm.GetString("S186_TORRITOR_LicMgr_Terminating"), "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                TerminateProgram()
            End If
        Next


    End Sub
    ''' <summary>
    ''' Runs lmhostid -n. Afterwards, strHostIDs holds all reported IDs and strHostID the first one.
    ''' </summary>
    Public Sub SetServerHostID()

        '   Find this server's Host ID using the DorneVik HostID utility

        strHostID = "None Found"
        Dim myparser As New Process
        Dim nPos As Integer
        Dim nLen As Integer

        Dim myProcessStartInfo As New ProcessStartInfo(strLMHostID, " -n ")


        myProcessStartInfo.UseShellExecute = False
        myProcessStartInfo.RedirectStandardOutput = True
        myProcessStartInfo.CreateNoWindow = True
        myparser.StartInfo = myProcessStartInfo
        myparser.Start()

        ' The output is read to the end before WaitForExit. If the order were reversed, a child
        ' that fills the redirected output pipe would block, and both processes would wait
        ' forever.
        strHostID = myparser.StandardOutput.ReadToEnd

        myparser.WaitForExit()

        strHostID = strHostID.Replace(vbCr, "").Replace(vbLf, "")
        ' Worked example of the quoted form: the output "A1 B2" in quotes, 7 characters long, has
        ' its first space at position 4. So nPos is 2 and nLen is 5. strHostIDs becomes A1 B2
        ' without the quotes, and strHostID becomes A1, the first ID only.
        If Left(strHostID, 1) = Chr(34) Then
            ' In Nov 2013, TORRITOR modified how the HOSTID Label now returns:
            ' ""HOSTID LABEL" VENDOR"
            ' Chr(34) = "
            nPos = InStr(strHostID, " ") - 2
            nLen = Len(strHostID) - 2
            strHostIDs = Mid(strHostID, 2, nLen)
            strHostID = Mid(strHostID, 2, nPos)
        Else
            ' In Oct 2103, the only purpose for setting Host ID is to find the left most character of the 
            ' host id. This is used to see if the feature code starts with the same character.
            ' The HOSTID Label format returned:
            ' "HOSTID LABEL" VENDOR"
            ' Chr(&H22) = "
            strHostIDs = strHostID
        End If

    End Sub
    ''' <summary>
    ''' An unreadable file gives a warning and returns "". Splitting "" yields one empty piece, so
    ''' the file adds no rows.
    ''' </summary>
    Public Function GetLicenseFile(ByVal strLicenseFilePath As String) As String
        Dim SysSN As String

        Try

            Using sr As New System.IO.StreamReader(strLicenseFilePath)
                SysSN = sr.ReadToEnd()
            End Using

        Catch ex As Exception
            MessageBox.Show(rm.GetString("S187_Error_LicKeyFile_NotReadable") & vbNewLine & strLicenseFilePath & vbNewLine & ex.Message, "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            SysSN = ""
        End Try

        Return SysSN

    End Function
    ''' <summary>
    ''' Builds a name from the current time to the second in the licence folder.
    ''' </summary>
    Public Function GetLicenseFileName() As String

        Dim strTORRITORLicFileName As String

        Dim strDateNow As String
        Dim myDate As Date = System.DateTime.Now
        Dim strFmt As String
        Dim suffix As Integer
        ' Create a unique file name for the TORRITOR's license file
        strFmt = "yyyyMMdd_HHmmss"
        suffix = 0
        strDateNow = myDate.ToString(strFmt)
        strTORRITORLicFileName = strLicDir & "\" & strDateNow & ".lic"
        If My.Computer.FileSystem.FileExists(strTORRITORLicFileName) Then
            While My.Computer.FileSystem.FileExists(strTORRITORLicFileName)
                suffix += 1
                strDateNow = strDateNow & suffix.ToString("D2") & ".lic"
                strTORRITORLicFileName = strLicDir & "\" & strDateNow & ".lic"
            End While
        End If

        Return strTORRITORLicFileName

    End Function
    ''' <summary>
    ''' strLicIndex is either "Expired", to drop every expired key in the file, or a feature index
    ''' from the table. Surviving keys are written to new single-key files before the original is
    ''' deleted. If any write or the delete fails, the new files are removed again and False is
    ''' returned.
    ''' </summary>
    Public Function DeleteFeatureLicense(strLicFilName As String, strLicIndex As String) As Boolean

        Dim nLicCount As Integer
        Dim LRow As Integer
        Dim bLastLicInfile As Boolean
        Dim bDNFInFile As Boolean
        Dim strReplaceLicense As Object

        Dim colReplaceLicenses As New Collection

        ' Set the function return to flage sucees
        DeleteFeatureLicense = True

        bLastLicInfile = False
        bDNFInFile = False

        ' Loop through the license table to count the licenses in the file
        nLicCount = 0
        ' Count the table rows that belong to this file. With one row or none, no copies are made
        ' and only the original file is deleted.
        For LRow = 0 To licTable.Rows.Count - 1

            If licTable.Rows(LRow)(nLicTableFileNameField) = strLicFilName Then
                nLicCount += 1
            End If
        Next

        If nLicCount > 1 Then
            ' In the same file are two or more features.
            ' The .lic file must ba saved to same name
            ' The license being deleted/disaabled must be removed from the lic file
            ' by not re-adding to the replace list
            For LRow = 0 To licTable.Rows.Count - 1
                If licTable.Rows(LRow)(nLicTableFileNameField) = strLicFilName Then
                    bLastLicInfile = True
                    strReplaceLicense = ""
                    ' if the License to be deleted is not already deleted, then look up
                    ' the replacement license (license to be save in the lic file)
                    If strLicIndex = "Expired" And licTable.Rows(LRow)(nLicTableExpFlagField) = nLicNotExpired _
                        Or strLicIndex <> "Expired" And licTable.Rows(LRow)(nLicTableFeatIdxField) <> strLicIndex Then
                        ' Note:
                        ' nLicTableFeatIdxField = .Rows(nCurLic)(4) = FeatureIndex: index of license within the file being read
                        strReplaceLicense = CreateSingleLicensefile(licTable.Rows(LRow)(nLicTableLicTxtField))
                        ' An empty name means the directory is missing or the write failed.
                        If strReplaceLicense = "" Then
                            ' Flag the reading of the existing file as failure as a new license file name could not be found
                            bDNFInFile = True
                            Exit For
                        End If
                        ' Add the replacement license to the list
                        colReplaceLicenses.Add(strReplaceLicense)
                    End If
                ElseIf bLastLicInfile = True Then
                    ' Done with file. Exit the for loop
                    Exit For
                End If
            Next

        End If
        ' The license file needs to be deleted (disabled).
        ' Delete the original file
        If bDNFInFile = False Then
            If DeleteLicenseFile(strLicFilName) = False Then
                bDNFInFile = True
            End If
        End If

        If bDNFInFile = True Then
            ' The collection holds file names relative to strLicDir, as returned by
            ' CreateSingleLicensefile. DeleteLicenseFile adds the folder itself.
            For Each strReplaceLicense In colReplaceLicenses
                DeleteLicenseFile(strReplaceLicense)
            Next
            DeleteFeatureLicense = False
        End If

        DeleteFeatureLicense = DeleteFeatureLicense
        Return DeleteFeatureLicense
    End Function

    ''' <summary>
    ''' Returns the display name for the code in field 1, or the code itself when no row matches. As
    ''' side effects, it sets bProdIsMissing and removes matched names from strNotFoundKeys.
    ''' </summary>
    Public Function GetProductFeature(ByVal strFeatureLine As String) As String
        Dim nTORRITORAction As Integer
        Dim removed_qualifier As String
        Dim regex_qualifier As String
        Dim currentLicFileKeyNameFields() As String
        Dim nKeyNameFieldsUBound As Integer
        Dim error_qualifier As String


        GetProductFeature = ""

        ' Get the associated feature code
        Dim strFeatureLineSplit() As String
        strFeatureLineSplit = Split(strFeatureLine, " ")
        For indx = 1 To UBound(strFeatCodeToName)
            If strFeatCodeToName(indx, 1) = strFeatureLineSplit(1) Then
                nTORRITORAction = CInt(Val(Left(strFeatureLineSplit(3), 1)) + Val(strFeatCodeToName(indx, 3)))
                ' 1 = move from Component ID
                ' 2 = replace Component ID with Feat Name
                GetProductFeature = strFeatCodeToName(indx, 2)
                ' An empty column 5 marks the product as missing. GetLicenseStatus appends the
                ' note and clears the flag.
                If strFeatCodeToName(indx, 5) = "" Then
                    bProdIsMissing = True
                End If
                Exit For
            End If
        Next

        If GetProductFeature = "" Then
            GetProductFeature = strFeatureLineSplit(1)
        End If

        ' Process the TORRITOR Keys to prepare a report what products were installed:
        ' Remove the installed software found on the system and those that haven't were
        '  Found show the end user that the software does NOT appear to be installed on
        ' the system and the Lic is on this system in error.

        ' Remove from notnotfoundkeys if the key was found
        If strNotFoundKeys <> "" Then
            Dim sNotFoundKeysSplit() As String
            sNotFoundKeysSplit = Split(strNotFoundKeys, " ")
            ' Key names are split on "_". Names with fewer than three parts are matched by prefix
            ' against each not-found name, with an optional trailing e or r. For example, "dkwe"
            ' matches the pattern "^dkw(e|r)?". Names with three or more parts are matched by
            ' their third part against entries shaped a_b_<third>. Only the first match is
            ' removed.
            currentLicFileKeyNameFields = Split(strFeatureLineSplit(1), "_")
            nKeyNameFieldsUBound = UBound(currentLicFileKeyNameFields)
            If UBound(currentLicFileKeyNameFields) < 2 Then
                ' match check whether the first field is a key with a similar name as the installed product name
                removed_qualifier = currentLicFileKeyNameFields(0)
                For Each removal_key In sNotFoundKeysSplit

                    ' A dkwfc key also clears a not-found name containing dkw, because the pattern
                    ' then accepts either dkwstd or dkwfc at the start.
                    If InStr(removed_qualifier, "dkwfc") > 0 And InStr(removal_key, "dkw") > 0 Then
                        ' notfound_dkwstd might be found when searching for dkwfc
                        regex_qualifier = "^dkw(std|fc)"
                    Else
                        regex_qualifier = "^" & removal_key
                    End If
                    regex_qualifier = regex_qualifier + "(e|r)?"
                    If Regex.Matches(removed_qualifier, regex_qualifier).Count = 1 Then
                        RemoveListItem(strNotFoundKeys, removal_key)
                        Exit For
                    End If
                Next removal_key

            Else

                For Each featureKeyName As String In sNotFoundKeysSplit
                    error_qualifier = "[a-z0-9]+_[a-z0-9]+_" + currentLicFileKeyNameFields(2)
                    If Regex.Matches(featureKeyName, error_qualifier).Count = 1 Then
                        RemoveListItem(strNotFoundKeys, featureKeyName)
                        Exit For
                    End If
                Next featureKeyName

            End If

        End If


        GetProductFeature = GetProductFeature

    End Function
    Public Function GetFeatureName(ByVal strFeatureLine As String) As String

        GetFeatureName = ""

        ' Get the associated feature code
        Dim strRawLicense() As String
        strRawLicense = Split(strFeatureLine, " ")


        ' Get the TORRITOR Actions to take

        For indx = 1 To UBound(strFeatCodeToName)
            If strFeatCodeToName(indx, 1) = strRawLicense(1) Then


                If UBound(strRawLicense) < 3 Then
                    ' The Feature has the form "dornevik-xxxx" only and no restriction
                    GetFeatureName = strFeatCodeToName(indx, 2)
                Else
                    GetFeatureName = strFeatCodeToName(indx, 2)
                End If

                Exit For
            End If

        Next

        If GetFeatureName = "" Then GetFeatureName = strRawLicense(1)
        GetFeatureName = GetFeatureName

        Exit Function

    End Function
    ''' <summary>
    ''' "Not Found" is returned only when no row matches. A matching row with an empty name returns
    ''' the key itself.
    ''' </summary>
    Public Function GetProductName(ByVal strLicenseKey As String) As String
        ' Try to find the "display name" for the feature key:
        ' if the product name is not available, return "NotFound"
        ' if the product name is available, the product name found is returned:
        ' 'dkw_supt_app app_Monitor_monitor_Module_Load_Datakeeper_Application_Monitor' '0' 'supt'

        GetProductName = "Not Found"


        ' Get the TORRITOR Actions to take

        For indx = 1 To UBound(strFeatCodeToName)
            If strFeatCodeToName(indx, 1) = strLicenseKey Then


                GetProductName = strFeatCodeToName(indx, 2)

                Exit For
            End If

        Next

        If GetProductName = "" Then
            GetProductName = strLicenseKey
        End If

        GetProductName = GetProductName

        Exit Function

    End Function

    Public Function GetLicenseHostID(ByRef strFeatureLine As String) As String
        Dim nPos As Integer

        GetLicenseHostID = ""
        ' Format: HOSTID=<hostid>
        nPos = InStr(strFeatureLine, "HOSTID=")
        If nPos > 0 Then
            ' The length taken is the length of this server's first host ID, not the distance to
            ' the next space. With strHostID "12345678", the text "HOSTID=12345678-ABCD1234" gives
            ' "12345678". The module-level strHostID is used here, so SetServerHostID must have
            ' run first.
            GetLicenseHostID = Mid(strFeatureLine, nPos + 7, Len(strHostID))
        End If


        Exit Function
    End Function
    ''' <summary>
    ''' Field 4 has the form day-mmm-year, for example "sep" becomes month 9. An unknown month name
    ''' returns the current time, which the caller treats as 0 days left.
    ''' </summary>
    Public Function GetLicenseExpDate(ByRef strFeatureLine As String) As Date
        Dim dtLicExpData As Date
        Dim nIdx As Integer
        Dim strExpDate() As String
        Dim currentDate As Date = System.DateTime.Now()

        nIdx = 0

        ' The Field is formatted: dd-mmm-yyyy
        ' The Year will be converted directly to an 4 digit number.
        ' The Day field will have 0's striped off when converted to VB Date
        ' The Month Name will be converted to a month number when converted to VB Date.
        '
        ' Find the target field
        strExpDate = Split(Split(strFeatureLine, " ")(nLicFeatExpFieldIndex), "-")
        Select Case LCase(strExpDate(1))
            Case "jan"
                nIdx = 1
            Case "feb"
                nIdx = 2
            Case "mar"
                nIdx = 3
            Case "apr"
                nIdx = 4
            Case "may"
                nIdx = 5
            Case "jun"
                nIdx = 6
            Case "jul"
                nIdx = 7
            Case "aug"
                nIdx = 8
            Case "sep"
                nIdx = 9
            Case "oct"
                nIdx = 10
            Case "nov"
                nIdx = 11
            Case "dec"
                nIdx = 12
        End Select


        If nIdx > 0 Then
            ' Use DateSerial() because it is not as culture dependent as the MonthName() function
            dtLicExpData = DateSerial(Val(strExpDate(2)), nIdx, Val(strExpDate(0)))

        Else
            dtLicExpData = currentDate
        End If

        Return dtLicExpData

    End Function
    Public Function IsLicensePermanent(ByRef strFeatureLine As String) As Boolean

        IsLicensePermanent = False


        ' The Field is formatted: permanent
        If Split(strFeatureLine, " ")(nLicFeatExpFieldIndex) = "permanent" Then
            IsLicensePermanent = True
        End If

        IsLicensePermanent = IsLicensePermanent

    End Function
    ''' <summary>
    ''' Besides the text returned, this sets nLicExpiredFlag and nCommentRedFlag. Both are reset
    ''' first, so each call reflects only its own line. The local strHostID hides the module-level
    ''' one.
    ''' </summary>
    Public Function GetLicenseStatus(ByVal strFeatureLine As Object) As String
        ' Set a license status value to report to the user.
        Dim dtLicExpData As Date
        Dim currentDate As Date = System.DateTime.Now()
        Dim nDaysUntilExp As Integer
        Dim provider As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim strHostID As String
        Dim strLicenseRegEx As String
        ' Inital state and return message
        GetLicenseStatus = ""

        ' Reset the nLicExpired to flag NOT expired
        nLicExpiredFlag = 0
        ' Reset the nCommentRedFlag to flag NOT warning of misconfiguration
        nCommentRedFlag = 0

        ' Start with an assumption that the license is not valid
        GetLicenseStatus = rm.GetString("S170_Invalid_License")

        ' Example line: FEATURE lkw dornevik 9.00 1-jan-2014 permanent 2 VENDOR_STRING=cpu-1 HOSTID=12345678-ABCD1234 SLM_CODE=0000 SUPERSEDE SIGN=AABBCC
        strLicenseRegEx = "(FEATURE lkw)|(FEATURE lkem)|(FEATURE dkw)"
        ' Check that the line is a LifeKeeper or DataKeeper feature
        If Regex.Matches(strFeatureLine, strLicenseRegEx).Count = 1 Then
            If IsLicensePermanent(strFeatureLine) <> False Then
                ' "=ANY" anywhere in the line makes a permanent key valid on any host.
                If InStr(strFeatureLine, "=ANY") > 0 Then
                    GetLicenseStatus = rm.GetString("S168_Valid")
                Else
                    ' 2 -System HostID
                    strHostID = GetLicenseHostID(strFeatureLine)
                    ' A line without "HOSTID=" gives an empty ID. InStr finds an empty string at
                    ' position 1, so such a line takes the valid branch. In the cloud, a host ID
                    ' mismatch never marks the key invalid.
                    If InStr(strHostIDs, strHostID) > 0 Or bInCloud = True Then
                        ' The HostID in Keyname matches the system where the License Manager is running.
                        GetLicenseStatus = rm.GetString("S168_Valid")
                    Else
                        ' The HostID in Keyname does NOT matches the system where the License Manager is running.
                        GetLicenseStatus = rm.GetString("S169_Invalid_HostID") & " (" & strHostID & ")"
                        nCommentRedFlag = 1
                    End If
                End If

            Else

                dtLicExpData = GetLicenseExpDate(strFeatureLine)

                ' Returns the difference between expire date and the current date: ExpDate - CurrDate = #days to go, negative if date alrealy expired
                nDaysUntilExp = DateDiff("d", currentDate, dtLicExpData)

                Select Case nDaysUntilExp
                    Case Is > 0
                        GetLicenseStatus = rm.GetString("S172_Days_Remaining") & " " & nDaysUntilExp
                    Case Is = 0
                        GetLicenseStatus = " "

                    Case Is < 0
                        GetLicenseStatus = rm.GetString("S171_Expired")
                        nLicExpiredFlag = 1
                        nCommentRedFlag = 1
                End Select
            End If

            ' The flag was set by GetProductFeature for this same line. It is cleared here so it
            ' does not carry over to the next key.
            If bProdIsMissing Then
                GetLicenseStatus = GetLicenseStatus & ", " & rm.GetString("S182_Product_Not_Found")
                bProdIsMissing = False
                nCommentRedFlag = 1
            ElseIf bLicIsObsolete Then
                GetLicenseStatus = GetLicenseStatus & ", " & rm.GetString("S183_Obsolete")
                nLicExpiredFlag = 1
                bLicIsObsolete = False
                nCommentRedFlag = 1
            End If
        Else
            GetLicenseStatus = rm.GetString("S122_Wrong_System_Type")
            nCommentRedFlag = 1
        End If
        Exit Function

    End Function
    ''' <summary>
    ''' Returns the VENDOR_STRING value up to and including the following space. For example,
    ''' "VENDOR_STRING=cpu-1 HOSTID=..." gives "cpu-1 ". A value at the very end of the line has no
    ''' space after it, and Left with 0 returns "".
    ''' </summary>
    Public Function GetLicenseRestrictedContent(ByVal strFeatureLine As Object) As String
        ' Check if license is limited to a server role (ie standard install or fc install)
        Dim nPos As Integer
        Dim nLen As Integer
        Dim strTemp As String
        Dim nValLen As Integer


        GetLicenseRestrictedContent = rm.GetString("S178_None")

        nLen = Len(strFeatureLine)
        nPos = InStr(strFeatureLine, "VENDOR_STRING=")
        If nPos > 0 Then
            strTemp = Mid(strFeatureLine, nPos + Len("VENDOR_STRING="), nLen - nPos)

            nValLen = InStr(strTemp, " ")

            ' In Sep 2014, TORRITOR modified the license manager to allow Logical License Dependent Configurations (LLDC's)
            ' LLDC's provide a generic restricted service with one or many restricted sub options
            GetLicenseRestrictedContent = Left(strTemp, nValLen)
        End If


        Return GetLicenseRestrictedContent

    End Function

    Public Function LMDiagTest(strLicFilePath As String, strLicErrorRptPath As String) As Boolean

        Dim strLicErrorTitle As String


        ' lmdiag returns 2 numeric values: -n,m = a negative number -n followed by a comma and a positive number m
        ' The second ">0" (Positive) value in the lmdiag -nn,mm is ignored: license MAY still be installed.
        ' MSB Bit                          LSB Bit
        ' bit31,                ..         bit2,          bit1,        bit0
        ' Non System problem,   ..         War Global,   "marked life", Fatal error flag
        ' Bit 0 = 1 if an error occurred that is serious enough to make all the licenses fail to work (nInValidFatalFlag)
        ' Bit 1 = 1 if the system date has been turned back before the last-enter-date of licenses (nInValidSysDate)
        ' Bit 2 = 1 is set if the licenses have been lost. If you see this, it may result in 
        '    Bit 0 being set to 1 In order to use the license, and is an internal security violation bit used by TORRITOR.
        ' Other Bits are set within LKCheck to indicate global warnings
        Dim rgxDiag As New Regex("-[0-9]+,[0-9]+")
        Dim sLMDiagNbrs As String
        Dim proc As New Process
        Dim PrcFileName As String
        PrcFileName = strLMDiag
        Dim PrcFileArgs As String = " -n -c " & Chr(34) & strLicFilePath & Chr(34)

        LMDiagTest = True

        Dim myProcessStartInfo As New ProcessStartInfo(PrcFileName, PrcFileArgs)


        ' Code from vb.net help
        myProcessStartInfo.UseShellExecute = False
        myProcessStartInfo.RedirectStandardOutput = True
        myProcessStartInfo.CreateNoWindow = True
        proc.StartInfo = myProcessStartInfo
        proc.Start()

        sLMDiagNbrs = proc.StandardOutput.ReadToEnd

        proc.WaitForExit()
        ' The check below applies only when lmdiag exits with 0 and prints a "-n,m" pair. A
        ' nonzero exit code, or output without the pair, leaves the result True.
        If proc.ExitCode = CInt(0) Then

            If rgxDiag.IsMatch(sLMDiagNbrs) Then
                ' response should be -m, n  where m is 6: server name or 8: host name
                ' and n is a number that ranges from 2 to 1600000012
                If InStr(sLMDiagNbrs, "-9,") > 0 And bInCloud = True Then
                    LMDiagTest = True
                Else
                    strLicErrorTitle = rm.GetString("S139_Error_LicKey_HasErrors")
                    FormInstallError.TextBoxInstallErrorTitle.Text = strLicErrorTitle
                    FormInstallError.TextBoxInstallErrorRpt.Text = sLMDiagNbrs
                    FormInstallError.ShowDialog()
                    ' Log the error
                    Dim objWriter As New System.IO.StreamWriter(strLicErrorRptPath, True)
                    Try
                        objWriter.WriteLine(sLMDiagNbrs)

                    Catch ex As Exception
                        MessageBox.Show(rm.GetString("S146_Error_License_Install_Failed") & vbNewLine & ex.Message, "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                    objWriter.Close()
                    LMDiagTest = False
                End If
            End If
        End If

        proc.Close()

        LMDiagTest = LMDiagTest
        Exit Function
    End Function
    ''' <summary>
    ''' Flow: strip comment lines, write the keys to the .err file, check it with lmdiag, then
    ''' convert it with lminstall into the .lic file. Finally, parse the .lic file to report
    ''' installed and failed keys.
    ''' </summary>
    Public Function InstallLicense(ByVal strKeyText As String) As Boolean
        Dim strLicFeature As String
        Dim featureKeysFound As Integer
        Dim FullLicFile As String
        Dim featureKeysInstaled As Integer
        Dim ListOfInstalledkeys As String
        Dim strLogMsg As String
        Dim currentLicFilePath As String
        Dim licErrorReportPath As String
        Dim generatedLicFileName As String
        Dim strLogTitle As String
        Dim listOfFailedKeys As String
        Dim pattern As String
        Dim keyMatches As System.Text.RegularExpressions.MatchCollection
        Dim proc As New Process
        Dim strLicInstallOutput As String
        Dim myProcessStartInfo As ProcessStartInfo
        ' The key text may use LF-only line endings; comment lines are removed
        ' and the line endings are normalized before the keys are written.

        InstallLicense = False

        Dim linesplit() As String = Split(strKeyText, Chr(10), -1, CompareMethod.Text)
        strKeyText = ""
        For Each line As String In linesplit
            Dim comment_pattern As New Regex("#")
            If comment_pattern.IsMatch(line) Then
                ' Ignoring this one, it matched the comment pattern
                Continue For
            End If
            strKeyText &= line & vbLf
        Next

        ' Removing every CR and LF joins all lines with no separator. The breaks inserted before
        ' "dornevik-" and "FEATURE " are then the only thing that keeps the keys apart, one per
        ' line.
        strKeyText = Replace(strKeyText, Chr(13), "")
        strKeyText = Replace(strKeyText, Chr(10), "")
        strKeyText = Replace(strKeyText, "dornevik-", vbNewLine & "dornevik-")
        ' Replace is to force a line return in front of every feature key to ensure 
        ' reliable counts of the number of keys found in the key text and the generated lic file
        strKeyText = Replace(strKeyText, "FEATURE ", vbNewLine & "FEATURE ")

        ' Get the number of feature keys in the key text.
        featureKeysFound = 0
        ' This matches a key either in the "dornevik-" form or as "FEATURE <code> dornevik". Zero
        ' matches aborts the install. The count is also shown as the number of keys detected.
        pattern = "(dornevik-)|(FEATURE\s{1}[a-z0-9_]+\sdornevik)"
        keyMatches = Regex.Matches(strKeyText, pattern)
        strLogMsg = keyMatches.Count & rm.GetString("S140_License_Keys_Detected") & vbCrLf & vbCrLf
        featureKeysFound = keyMatches.Count

        ' Verify one key was found.
        ' If keyText equals "", then no keys were found
        If strKeyText = "" Or featureKeysFound <= CInt(0) Then
            ' Abort install because no features were found
            strLogTitle = rm.GetString("S151_Error_LicenseKey_NotFound") & vbCrLf & vbCrLf
            strLogTitle &= rm.GetString("S148_Contact_TORRITOR_Support")
            MsgBox(strLogTitle, MsgBoxStyle.Critical, rm.GetString("S149_Install_License_Error"))
            InstallLicense = False
        Else
            generatedLicFileName = GetLicenseFileName()
            ' All three files share the timestamp base name X: the output X.lic, the appended
            ' report X_ERROR.txt and the lmdiag and lminstall input X.err.
            licErrorReportPath = Replace(generatedLicFileName, ".lic", "_ERROR.txt")
            currentLicFilePath = Replace(generatedLicFileName, ".lic", ".err")

            ' An existing file is left as it is and counts as success.
            If Not CreateLicenseFile(currentLicFilePath, strKeyText) Then
                InstallLicense = False
                Exit Function
            Else
                If Not LMDiagTest(currentLicFilePath, licErrorReportPath) Then
                    ' Installation Aborted due to errors found by LMDiag
                    InstallLicense = False
                    Exit Function
                End If
            End If

            ' At this point, there are no lmdiag errors and the software is ready to be installed.

            ' 9.3 entitlement change - Start
            strLicInstallOutput = ""

            myProcessStartInfo = New ProcessStartInfo(strLMInstall, " -i " & Chr(34) & currentLicFilePath & Chr(34) & " -o " & Chr(34) & generatedLicFileName & Chr(34))

            ' Code from vb.net help
            myProcessStartInfo.UseShellExecute = False
            myProcessStartInfo.RedirectStandardOutput = True
            myProcessStartInfo.CreateNoWindow = True
            proc.StartInfo = myProcessStartInfo
            proc.Start()

            strLicInstallOutput = proc.StandardOutput.ReadToEnd

            proc.WaitForExit()

            ' On failure, any partial output .lic file is deleted, so the table never lists it.
            If proc.ExitCode <> 0 Then
                proc.Close()
                strLogTitle = rm.GetString("S150_Error_Installing_License_File") & vbCrLf & vbCrLf
                strLogTitle = strLogTitle & strLicInstallOutput & vbCrLf
                strLogTitle &= rm.GetString("S148_Contact_TORRITOR_Support")

                MsgBox(strLogTitle, MsgBoxStyle.Critical, rm.GetString("S149_Install_License_Error"))

                If My.Computer.FileSystem.FileExists(generatedLicFileName) Then
                    My.Computer.FileSystem.DeleteFile(generatedLicFileName)
                End If
                Dim objWriter As New System.IO.StreamWriter(licErrorReportPath, True)
                Try
                    objWriter.WriteLine(strLogTitle)
                Catch ex As Exception
                    MessageBox.Show(rm.GetString("S146_Error_License_Install_Failed") & vbNewLine & ex.Message, "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
                objWriter.Close()
                InstallLicense = False
                Exit Function
            End If

            proc.Close()
            ListOfInstalledkeys = ""
            listOfFailedKeys = ""
            FullLicFile = ""
            ' 9.3 Entitlement Change - End


            ' 9.3 entitlement change - start:
            ' Read the newly created generatedLicFileName and report what keys were successful 
            ' "FEATURE <product> dornevik <version> <exp_data> uncounted <authorization_features> HOSTID=<host_id>..."
            If Not My.Computer.FileSystem.FileExists(generatedLicFileName) Then
                strLogTitle = rm.GetString("S146_Error_License_Install_Failed") & vbCrLf & vbCrLf
                strLogTitle = strLogTitle & rm.GetString("S147_LicenseFile_CreateFailed") & vbCrLf & vbCrLf
                strLogTitle = strLogTitle & rm.GetString("S148_Contact_TORRITOR_Support")
                MsgBox(strLogTitle, MsgBoxStyle.Critical, rm.GetString("S149_Install_License_Error"))
                InstallLicense = False
                Exit Function
            Else
                Try
                    ' Open the generatedLicFileName then read the file
                    Using textReader As New IO.StreamReader(generatedLicFileName)
                        FullLicFile = textReader.ReadToEnd
                    End Using
                Catch ex As Exception
                    MsgBox("The license file could not be read. " & ex.Message)
                    MessageBox.Show(rm.GetString("S187_Error_LicKeyFile_NotReadable") & vbNewLine & _
                                    generatedLicFileName & vbNewLine & _
                                    ex.Message, "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try

                ' Special case: empty license file resulting from installing wrong or no license products
                If FullLicFile = "" Then
                    strLogTitle = rm.GetString("S146_Error_License_Install_Failed") & vbCrLf & vbCrLf
                    strLogTitle = strLogTitle & rm.GetString("S143_LicenseFile_CreatedEmpty") & vbCrLf & vbCrLf
                    strLogTitle = strLogTitle & rm.GetString("S148_Contact_TORRITOR_Support")
                    MsgBox(strLogTitle, MsgBoxStyle.Critical, rm.GetString("S149_Install_License_Error"))
                    InstallLicense = False
                    Exit Function
                End If

                ' After lminstall has run, keys that appear in the output as "FEATURE <code>
                ' dornevik <version> " count as installed. Keys still written as "dornevik-<name>"
                ' count as failed.
                pattern = "FEATURE\s{1}[a-z0-9_]+\sdornevik [0-9.]+ "
                keyMatches = Regex.Matches(FullLicFile, pattern)

                ' Get the feature name of every installed key so a user friendly report message can be displayed
                For Each nextKey As Object In keyMatches
                    strLicFeature = GetFeatureName(nextKey.value)

                    ListOfInstalledkeys &= strLicFeature & vbNewLine
                Next
                featureKeysInstaled = keyMatches.Count

                pattern = "dornevik-{1}[a-z0-9_]+"
                keyMatches = Regex.Matches(FullLicFile, pattern)


                ' Get the feature name of every key that failed to install
                For Each nextKey As Object In keyMatches
                    strLicFeature = Replace(nextKey.value, "dornevik-", "FEATURE ")
                    strLicFeature = GetFeatureName(strLicFeature)
                    listOfFailedKeys = listOfFailedKeys & strLicFeature & vbNewLine
                Next
                featureKeysFound = keyMatches.Count
                ' 9.3 Entitlement change - End

                strLogTitle = rm.GetString("S144_License_Install_Report")
                If featureKeysInstaled > CInt(0) Then
                    strLogMsg &= featureKeysInstaled & rm.GetString("S141_License_Keys_Installed_OK") & vbNewLine
                    strLogMsg = strLogMsg & ListOfInstalledkeys & vbNewLine
                    strLogTitle = rm.GetString("S144_License_Install_Report")
                    InstallLicense = True
                End If


                If featureKeysFound > CInt(0) Then
                    strLogMsg = strLogMsg & featureKeysFound & rm.GetString("S142_License_Key_Install_Failed") & vbNewLine
                    strLogMsg &= listOfFailedKeys
                    strLogTitle = rm.GetString("S145_License_Install_Report_OK")
                    'Write failed Keys to Error Log file as well.
                    Dim objWriter As New System.IO.StreamWriter(licErrorReportPath, True)
                    Try
                        objWriter.WriteLine(strLogMsg)

                    Catch ex As Exception
                        MessageBox.Show(rm.GetString("S146_Error_License_Install_Failed") & vbNewLine & ex.Message, "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

                    objWriter.Close()
                End If
            End If

            ' The table is refreshed only when at least one key was installed.
            If InstallLicense = True Then
                UpdateLicenseTable()
            End If

            ' Bug 19434: Do not show messages until the end
            If featureKeysFound > CInt(0) And featureKeysInstaled > CInt(0) Then
                '   At least one key INstalld ok and one failre
                MsgBox(strLogMsg, MsgBoxStyle.Exclamation, strLogTitle)
            ElseIf featureKeysFound = CInt(0) And featureKeysInstaled >= CInt(0) Then
                ' No keys installed
                MsgBox(strLogMsg, MsgBoxStyle.Critical, strLogTitle)
            Else
                MsgBox(strLogMsg, MsgBoxStyle.Information, strLogTitle)
            End If

            If strChkrklic <> "" Then
                If My.Computer.FileSystem.FileExists(strChkrklic) Then
                    Dim myProcessStartInfoChkrklc As New ProcessStartInfo(strChkrklic)


                    ' Code from vb.net help
                    myProcessStartInfoChkrklc.WindowStyle = ProcessWindowStyle.Hidden
                    myProcessStartInfoChkrklc.UseShellExecute = False
                    myProcessStartInfoChkrklc.RedirectStandardOutput = True
                    myProcessStartInfoChkrklc.CreateNoWindow = True
                    ' The same Process object is reused. Close released the previous run's
                    ' resources first.
                    proc.StartInfo = myProcessStartInfoChkrklc
                    proc.Start()

                    strLicInstallOutput = proc.StandardOutput.ReadToEnd

                    proc.WaitForExit()

                    proc.Close()
                    If bDebugMode Then MsgBox(strChkrklic & " has been run." & vbNewLine & vbNewLine & _
                                              strLicInstallOutput)
                End If
            End If

            ' Only this path removes the .err input. The earlier returns leave it in the licence
            ' folder.
            If My.Computer.FileSystem.FileExists(currentLicFilePath) Then
                My.Computer.FileSystem.DeleteFile(currentLicFilePath)
            End If

        End If

        Exit Function

    End Function
    ''' <summary>
    ''' Creates yyyyMMdd_HHmmss_NN.lic, starting at 01 and counting up until the name is free. If
    ''' _01 and _02 exist, it writes _03. The return value is the bare file name, or "" when the
    ''' folder is missing or the write fails.
    ''' </summary>
    Public Function CreateSingleLicensefile(strLicFileString As String) As String

        ' Create a single license file name and fill it with the contents of the string
        Dim strFmt As String
        Dim myDate As Date = System.DateTime.Now
        Dim datestamp As String
        Dim suffix As Integer
        Dim strLicFileName As String
        Dim strFullSingleLicName As String

        ' Create a unique file name for the TORRITOR's License file
        strLicFileName = ""
        If My.Computer.FileSystem.DirectoryExists(strLicDir) Then
            ' Create an License file name based on the datestamp                
            strFmt = "yyyyMMdd_HHmmss"
            suffix = 1
            datestamp = myDate.ToString(strFmt)
            strLicFileName = datestamp & "_" & suffix.ToString("D2") & ".lic"
            strFullSingleLicName = strLicDir & "\" & strLicFileName
            While My.Computer.FileSystem.FileExists(strFullSingleLicName)
                suffix += 1
                strLicFileName = datestamp & "_" & suffix.ToString("D2") & ".lic"
                strFullSingleLicName = strLicDir & "\" & strLicFileName
            End While

            If bDebugMode Then MsgBox("Writing Single License File: " & vbNewLine & strLicFileString & vbCrLf & vbCrLf & _
                                       "To File:" & vbNewLine & strFullSingleLicName)

            ' create a new file
            Dim objWriter As New System.IO.StreamWriter(strFullSingleLicName, True)
            Try
                ' Write a line of text.
                objWriter.WriteLine(strLicFileString)
            Catch ex As Exception
                MessageBox.Show(rm.GetString("S146_Error_License_Install_Failed") & vbNewLine & ex.Message, "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                strLicFileName = ""
            End Try
            ' When done, close the file to The internal cache to disk
            objWriter.Close()

        End If

        Return strLicFileName

    End Function
    ''' <summary>
    ''' The name is relative to strLicDir, and errors are suppressed. Success is judged by the file
    ''' being absent afterwards, so a missing file counts as deleted.
    ''' </summary>
    Public Function DeleteLicenseFile(strDelLicFile As Object) As Boolean
        On Error Resume Next
        DeleteLicenseFile = True
        Dim strLicFilePath As String
        strLicFilePath = strLicDir & "\" & strDelLicFile
        If My.Computer.FileSystem.FileExists(strLicFilePath) Then
            If bDebugMode Then MsgBox("Deleting License File " & strLicFilePath)
            ' Delete the targeted file
            My.Computer.FileSystem.DeleteFile(strLicFilePath)
        End If
        If My.Computer.FileSystem.FileExists(strLicFilePath) Then
            DeleteLicenseFile = False
        End If
        Exit Function

    End Function
    Public Function CreateLicenseFile(strLicFilePath As String, strLicFileText As String) As Boolean

        If Not My.Computer.FileSystem.FileExists(strLicFilePath) Then
            ' create a new file
            Dim objWriter As New System.IO.StreamWriter(strLicFilePath, True)
            Try
                ' Write a line of text.
                objWriter.WriteLine(strLicFileText)

            Catch ex As Exception
                MessageBox.Show(rm.GetString("S147_LicenseFile_CreateFailed") & vbNewLine & ex.Message, "TORRITOR License Manager", MessageBoxButtons.OK, MessageBoxIcon.Error)
                CreateLicenseFile = False
                Exit Function
            End Try


            ' When done, close the file to The internal cache to disk
            objWriter.Close()

        End If
        If Not My.Computer.FileSystem.FileExists(strLicFilePath) Then
            CreateLicenseFile = False
        Else
            CreateLicenseFile = True
        End If

    End Function
    ''' <summary>
    ''' bInCloud relaxes the host ID check in GetLicenseStatus and accepts "-9," in LMDiagTest. It
    ''' must be set before the table is built. If GetServices fails, the result stays False. The
    ''' label shows the last matching service.
    ''' </summary>
    Function InCloud() As Boolean
        'handle error conditions
        On Error Resume Next
        ' Detect a cloud host by the presence of the cloud provider's guest agent services
        Dim services() As ServiceController
        Dim svc As ServiceController

        InCloud = False
        bInCloud = False

        services = ServiceController.GetServices()
        If services Is Nothing Then Exit Function
        For Each svc In services
            If svc.ServiceName = "WindowsAzureGuestAgent" Or svc.ServiceName = "WindowsAzureTelemetryService" Or _
               svc.ServiceName = "EC2.Config" Or svc.ServiceName = "AmazonSSMAgent" Then
                bInCloud = True
                InCloud = True
                FormMain.LabelCloudSvc_Value.Text = svc.ServiceName
            End If
        Next

        InCloud = InCloud
    End Function
    ''' <summary>
    ''' The column order must match the nLicTable*Field indices set in Main and the argument order
    ''' of Rows.Add in UpdateLicenseTable.
    ''' </summary>
    Public Sub InitLicTable()

        licTable.Columns.Add(rm.GetString("S161_Installed_Licenses"), GetType(String))
        licTable.Columns.Add(rm.GetString("S162_Expiration"), GetType(String))
        licTable.Columns.Add(rm.GetString("S163_Comments"), GetType(String))
        licTable.Columns.Add("File Name", GetType(String))
        licTable.Columns.Add("Feat Idx", GetType(String))
        licTable.Columns.Add("Exp Flg", GetType(Short))
        licTable.Columns.Add("Wrn Flg", GetType(Short))
        licTable.Columns.Add("License Text", GetType(String))

    End Sub
    <STAThread>
    Public Sub Main()
        Dim frm As Form
        Dim parseCmd() As String
        Dim nParseCnt As Integer
        Dim strArg As String

        frm = New FormMain

        strSysRoot = System.Environment.GetEnvironmentVariable("systemroot")
        strSysName = My.Computer.Name

        bDebugMode = False

        ' Check for: -d run in debug mode parameter
        parseCmd = Split(Command(), " ")
        For nParseCnt = LBound(parseCmd) To UBound(parseCmd)
            strArg = LCase(parseCmd(nParseCnt))
            Select Case strArg
                Case "-d", "/d"
                    bDebugMode = True

            End Select
        Next
        ' Set the Language
        strLanguage = ""
        ' A Japanese resource set is used only for the ja-JP culture. Every other culture gets
        ' English.
        If IsNothing(rm) Then
            strLanguage = CultureInfo.CurrentCulture.ToString.ToUpper
            If strLanguage = "JA-JP" Then
                rm = My.Resources.ResourceJA.ResourceManager
            Else
                rm = My.Resources.ResourceEN.ResourceManager
            End If
        End If

        ' Declare target license file temporary use fields
        nLicFeatExpFieldIndex = 4
        ' Declare target license table fields
        nLicTableFeatNameField = 0
        nLicTableExpDateField = 1
        nLicTableCommentField = 2
        nLicTableFileNameField = 3
        nLicTableFeatIdxField = 4
        nLicTableExpFlagField = 5
        nLicTableWarnFlgField = 6
        nLicTableLicTxtField = 7

        ' Declare lic values for license status
        nLicNotExpired = 0
        nLicIsExpired = 1

        ' Initialize License Table
        InitLicTable()
        FormMain.DataGridView1.DataSource = licTable

        ' Order matters. SetTORRITORHome sets the lmhostid path used by SetServerHostID. The code
        ' table must be loaded before FindInstalledProducts reads it.
        SetLicDir()

        SetTORRITORHome()

        LoadFeatCodeToName()

        SetServerHostID()

        InCloud()

        FindInstalledProducts()


        ' Display or hide controls according to production/debug mode
        If bDebugMode = True Then
            FormMain.LabelLang_Value.Text = strLanguage
            FormMain.LabelTORRITORHome_Value.Text = strTORRITORHome
            FormMain.LabelSysIDs_Value.Text = strHostIDs
        Else
            FormMain.LabelLang.Visible = False
            FormMain.LabelLang_Value.Visible = False
            FormMain.LabelTORRITORHome.Visible = False
            FormMain.LabelTORRITORHome_Value.Visible = False
            FormMain.LabelSysIDs.Visible = False
            FormMain.LabelSysIDs_Value.Visible = False
            FormMain.LabelCloudSvc.Visible = False
            FormMain.LabelCloudSvc_Value.Visible = False
            FormMain.LabelFeatCodes.Visible = False
            FormMain.LabelFeatCodes_Value.Visible = False
        End If


        FormMain.Show()

        ' Start the application
        Windows.Forms.Application.Run()

    End Sub


End Module
