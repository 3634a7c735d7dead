Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class ResourceJA
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SLicMgr.ResourceJA", GetType(ResourceJA).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property S101_Help() As String
            Get
                Return ResourceManager.GetString("S101_Help", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S102_Exit() As String
            Get
                Return ResourceManager.GetString("S102_Exit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S103_Install_License_File() As String
            Get
                Return ResourceManager.GetString("S103_Install_License_File", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S104_Install_License_Manually() As String
            Get
                Return ResourceManager.GetString("S104_Install_License_Manually", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S105_Host_Name() As String
            Get
                Return ResourceManager.GetString("S105_Host_Name", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S106_System_Host_ID() As String
            Get
                Return ResourceManager.GetString("S106_System_Host_ID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S107_MainForm_Header1() As String
            Get
                Return ResourceManager.GetString("S107_MainForm_Header1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S108_MainForm_Header4() As String
            Get
                Return ResourceManager.GetString("S108_MainForm_Header4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S109_Delete_Expired_Licenses() As String
            Get
                Return ResourceManager.GetString("S109_Delete_Expired_Licenses", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S110_MainForm_Header5() As String
            Get
                Return ResourceManager.GetString("S110_MainForm_Header5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S111_MainForm_Header6() As String
            Get
                Return ResourceManager.GetString("S111_MainForm_Header6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S112_Refresh_List() As String
            Get
                Return ResourceManager.GetString("S112_Refresh_List", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S113_MainForm_Header2() As String
            Get
                Return ResourceManager.GetString("S113_MainForm_Header2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S114_License_Restrictions() As String
            Get
                Return ResourceManager.GetString("S114_License_Restrictions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S115_MainForm_Header3() As String
            Get
                Return ResourceManager.GetString("S115_MainForm_Header3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S116_Drive_Select() As String
            Get
                Return ResourceManager.GetString("S116_Drive_Select", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S117_Install_License_File() As String
            Get
                Return ResourceManager.GetString("S117_Install_License_File", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S118_Install_Another_License_File() As String
            Get
                Return ResourceManager.GetString("S118_Install_Another_License_File", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S119_License_Key_Folder() As String
            Get
                Return ResourceManager.GetString("S119_License_Key_Folder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S120_Select_License_Key_File() As String
            Get
                Return ResourceManager.GetString("S120_Select_License_Key_File", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S121_InstallFile_Header1() As String
            Get
                Return ResourceManager.GetString("S121_InstallFile_Header1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S122_Wrong_System_Type() As String
            Get
                Return ResourceManager.GetString("S122_Wrong_System_Type", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S123_Install_License() As String
            Get
                Return ResourceManager.GetString("S123_Install_License", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S124_Install_Another_License() As String
            Get
                Return ResourceManager.GetString("S124_Install_Another_License", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S125_InstallText_Header1() As String
            Get
                Return ResourceManager.GetString("S125_InstallText_Header1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S126_InstallText_Header2() As String
            Get
                Return ResourceManager.GetString("S126_InstallText_Header2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S127_InstallText_Header3() As String
            Get
                Return ResourceManager.GetString("S127_InstallText_Header3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S128_InstallText_Header4() As String
            Get
                Return ResourceManager.GetString("S128_InstallText_Header4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S129_Error_No_LicHostID_Tool() As String
            Get
                Return ResourceManager.GetString("S129_Error_No_LicHostID_Tool", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S130_Error_No_LicInstaller_Tool() As String
            Get
                Return ResourceManager.GetString("S130_Error_No_LicInstaller_Tool", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S131_Error_No_LicChecker_Tool() As String
            Get
                Return ResourceManager.GetString("S131_Error_No_LicChecker_Tool", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S132_Check_Installation_TryAgain() As String
            Get
                Return ResourceManager.GetString("S132_Check_Installation_TryAgain", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S133_License_Installer_Init_Error() As String
            Get
                Return ResourceManager.GetString("S133_License_Installer_Init_Error", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S134_Error_No_TORRITOR_Prod_Found() As String
            Get
                Return ResourceManager.GetString("S134_Error_No_TORRITOR_Prod_Found", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S135_Utility_Was_Not_Found() As String
            Get
                Return ResourceManager.GetString("S135_Utility_Was_Not_Found", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S136_Contact_TORRITOR_Support() As String
            Get
                Return ResourceManager.GetString("S136_Contact_TORRITOR_Support", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S137_HostID_Error() As String
            Get
                Return ResourceManager.GetString("S137_HostID_Error", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S138_Error_No_System_HostID() As String
            Get
                Return ResourceManager.GetString("S138_Error_No_System_HostID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S139_Error_LicKey_HasErrors() As String
            Get
                Return ResourceManager.GetString("S139_Error_LicKey_HasErrors", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S140_License_Keys_Detected() As String
            Get
                Return ResourceManager.GetString("S140_License_Keys_Detected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S141_License_Keys_Installed_OK() As String
            Get
                Return ResourceManager.GetString("S141_License_Keys_Installed_OK", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S142_License_Key_Install_Failed() As String
            Get
                Return ResourceManager.GetString("S142_License_Key_Install_Failed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S143_LicenseFile_CreatedEmpty() As String
            Get
                Return ResourceManager.GetString("S143_LicenseFile_CreatedEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S144_License_Install_Report() As String
            Get
                Return ResourceManager.GetString("S144_License_Install_Report", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S145_License_Install_Report_OK() As String
            Get
                Return ResourceManager.GetString("S145_License_Install_Report_OK", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S146_Error_License_Install_Failed() As String
            Get
                Return ResourceManager.GetString("S146_Error_License_Install_Failed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S147_LicenseFile_CreateFailed() As String
            Get
                Return ResourceManager.GetString("S147_LicenseFile_CreateFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S148_Contact_TORRITOR_Support() As String
            Get
                Return ResourceManager.GetString("S148_Contact_TORRITOR_Support", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S149_Install_License_Error() As String
            Get
                Return ResourceManager.GetString("S149_Install_License_Error", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S150_Error_Installing_License_File() As String
            Get
                Return ResourceManager.GetString("S150_Error_Installing_License_File", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S151_Error_LicenseKey_NotFound() As String
            Get
                Return ResourceManager.GetString("S151_Error_LicenseKey_NotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S152_Error_Browser_NotFound() As String
            Get
                Return ResourceManager.GetString("S152_Error_Browser_NotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S153_Browser_NotFound() As String
            Get
                Return ResourceManager.GetString("S153_Browser_NotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S154_Error_TORRITOR_URL_OpenFailed() As String
            Get
                Return ResourceManager.GetString("S154_Error_TORRITOR_URL_OpenFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S155_TORRITOR_URL_Failed() As String
            Get
                Return ResourceManager.GetString("S155_TORRITOR_URL_Failed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S156_Selected_LicKey_WasEmpty() As String
            Get
                Return ResourceManager.GetString("S156_Selected_LicKey_WasEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S157_Correct_Problem_SelectAgain() As String
            Get
                Return ResourceManager.GetString("S157_Correct_Problem_SelectAgain", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S158_Install_LicKey_FileError() As String
            Get
                Return ResourceManager.GetString("S158_Install_LicKey_FileError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S159_Enter_TORRITOR_LicKey_Here() As String
            Get
                Return ResourceManager.GetString("S159_Enter_TORRITOR_LicKey_Here", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S160_Server() As String
            Get
                Return ResourceManager.GetString("S160_Server", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S161_Installed_Licenses() As String
            Get
                Return ResourceManager.GetString("S161_Installed_Licenses", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S162_Expiration() As String
            Get
                Return ResourceManager.GetString("S162_Expiration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S163_Comments() As String
            Get
                Return ResourceManager.GetString("S163_Comments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S164_Confirm_Delete_Licenses() As String
            Get
                Return ResourceManager.GetString("S164_Confirm_Delete_Licenses", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S165_Delete_All_Licenses_Ques() As String
            Get
                Return ResourceManager.GetString("S165_Delete_All_Licenses_Ques", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S166_Confirm_Delete_License() As String
            Get
                Return ResourceManager.GetString("S166_Confirm_Delete_License", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S167_Delete_License() As String
            Get
                Return ResourceManager.GetString("S167_Delete_License", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S168_Valid() As String
            Get
                Return ResourceManager.GetString("S168_Valid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S169_Invalid_HostID() As String
            Get
                Return ResourceManager.GetString("S169_Invalid_HostID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S170_Invalid_License() As String
            Get
                Return ResourceManager.GetString("S170_Invalid_License", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S171_Expired() As String
            Get
                Return ResourceManager.GetString("S171_Expired", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S172_Days_Remaining() As String
            Get
                Return ResourceManager.GetString("S172_Days_Remaining", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S173_Delete_License_Failed() As String
            Get
                Return ResourceManager.GetString("S173_Delete_License_Failed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S174_License_File_Delete_Failed() As String
            Get
                Return ResourceManager.GetString("S174_License_File_Delete_Failed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S175_Delete_AllExpiredLics_Failed() As String
            Get
                Return ResourceManager.GetString("S175_Delete_AllExpiredLics_Failed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S176_Some_Licenses_Not_Deleted() As String
            Get
                Return ResourceManager.GetString("S176_Some_Licenses_Not_Deleted", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S177_Warnings() As String
            Get
                Return ResourceManager.GetString("S177_Warnings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S178_None() As String
            Get
                Return ResourceManager.GetString("S178_None", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S179_View_License_Restrictions() As String
            Get
                Return ResourceManager.GetString("S179_View_License_Restrictions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S180_Delete_Selected_License() As String
            Get
                Return ResourceManager.GetString("S180_Delete_Selected_License", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S181_License_Not_Installed() As String
            Get
                Return ResourceManager.GetString("S181_License_Not_Installed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S182_Product_Not_Found() As String
            Get
                Return ResourceManager.GetString("S182_Product_Not_Found", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S183_Obsolete() As String
            Get
                Return ResourceManager.GetString("S183_Obsolete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S184_Cancel() As String
            Get
                Return ResourceManager.GetString("S184_Cancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S185_Error_Folder_Not_Created() As String
            Get
                Return ResourceManager.GetString("S185_Error_Folder_Not_Created", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S186_TORRITOR_LicMgr_Terminating() As String
            Get
                Return ResourceManager.GetString("S186_TORRITOR_LicMgr_Terminating", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S187_Error_LicKeyFile_NotReadable() As String
            Get
                Return ResourceManager.GetString("S187_Error_LicKeyFile_NotReadable", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S188_NotUsed() As String
            Get
                Return ResourceManager.GetString("S188_NotUsed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S189_License_File_Browser() As String
            Get
                Return ResourceManager.GetString("S189_License_File_Browser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S190_Installed_License_Files() As String
            Get
                Return ResourceManager.GetString("S190_Installed_License_Files", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S191_Close() As String
            Get
                Return ResourceManager.GetString("S191_Close", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S192_InstallFileHeader1() As String
            Get
                Return ResourceManager.GetString("S192_InstallFileHeader1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S193_InstallFileHeader2() As String
            Get
                Return ResourceManager.GetString("S193_InstallFileHeader2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S194_Error_FeatCodeTbl_NotLoaded() As String
            Get
                Return ResourceManager.GetString("S194_Error_FeatCodeTbl_NotLoaded", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S195_Select_Install_LicFiles() As String
            Get
                Return ResourceManager.GetString("S195_Select_Install_LicFiles", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property S196_Select_Files() As String
            Get
                Return ResourceManager.GetString("S196_Select_Files", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
