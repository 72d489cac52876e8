' Holds the program's shared state as module-level fields that its routines read and write
' directly, so a value set in one routine is what the next one sees, as with the credentials
' Set_FTP_Credentials fills in. Fields with initializers get their values when the module is first
' used. The rest start as Nothing, zero, False or the minimum Date until some routine assigns
' them. Many system and license fields are typed Object, so they are late-bound and accept any
' value. Size multipliers, sentinel values and registry hive handles are kept as constants.
Imports Microsoft.Win32

Module GlobalVariables

    ''' <summary>
    ''' String fields with no initializer start as Nothing, not empty text, though VB's = operator
    ''' still treats Nothing as equal to "".
    ''' </summary>
    Public Affiliates_Contents, Affiliate_Email, Application_Name, Backup_Target_Folder, Computer_Model, Contact_Email As String
    Public Default_Endpoint_Protection_Package, Dev_Base_Folder, Dev_Folder, Dev_RalvaLio_Folder, Dev_Server_Replica_Folder As String
    Public Detail_Feedback_Indent As Integer
    Public Enumerate_Registry_Contents, Framework_Versions, Generic_Arguments, IE_AddOns_To_Disable As String
    ''' <summary>
    ''' These arrays stay Nothing until a routine creates or ReDims them, so indexing them first
    ''' raises an exception.
    ''' </summary>
    Public Installed_IE_Addons(), Installed_Packages() As Object
    Public Legal_Corporation, Media_Cache_Folder, OpenDNS_General, OpenDNS_Block_Adult, Pending_Messages As String
    Public Protected_Paths_List, Shutdown_Request As String
    Public Section_Time_Stamp As Date
    Public Central_EMail_Account, Central_EMail_Account_PWD, Central_EMail_Server, Central_EMail_Server_Port As String
    Public Support_Phone, System_Web_Site As String
    Public Text_Color As Object
    Public Total_Xfer_Bytes, Total_Xfer_Seconds, Transfer_Block As Integer

    ''' <summary>
    ''' Kept as Long because the larger products pass the Integer limit: Aux_Gb is 1,073,741,824 and
    ''' still fits, but Aux_Tb is 1,099,511,627,776 and does not.
    ''' </summary>
    Public Const Aux_Kb As Long = 1024
    Public Const Aux_Mb As Long = 1024 * 1024
    Public Const Aux_Gb As Long = 1024 * Aux_Mb
    Public Const Aux_Tb As Long = 1024 * Aux_Gb
    ''' <summary>
    ''' Being Const, this text is compiled into each place that uses it, so changing it needs a
    ''' rebuild of every user.
    ''' </summary>
    Public Const Not_Found As String = "NotFound"

    ''' <summary>
    ''' From here on, fields carry explicit defaults, so text starts empty rather than Nothing and
    ''' counters start at zero.
    ''' </summary>
    Public AdminGroup_Contents As String = ""
    Public All_Admingroups_Contents As String = ""
    Public Auxiliary_Tasks_To_Delete As String = ""
    Public Background_Session As Boolean = False
    Public Closing_Application As Boolean = False
    ''' <summary>
    ''' Expanded once, when the module is first used. If ComSpec is not defined,
    ''' ExpandEnvironmentVariables leaves the literal %ComSpec% text unchanged.
    ''' </summary>
    Public Command_Processor As String = Environment.ExpandEnvironmentVariables("%ComSpec%")
    Public Compute_Time As Boolean = True
    Public Current_Log_Indent As Integer = 0
    Public Current_Process_Errors As Integer = 0
    Public Current_Process_Error_Messages As String = ""
    Public Current_Process_Log_Contents As String = ""
    Public Current_ProgressBar As Integer = 0
    Public Current_ProgressBar_Title As String = ""
    Public Debug_Messages_Allowed As Boolean = False
    Public Development_Mode As Boolean = False
    Public Endpoint_Protection_Found As Integer = 0
    Public Endpoint_Protection_Packages As String = ""
    Public History_Changed As Boolean = False
    Public Installed_Packages_Contents As String = ""
    Public Is_Licensed As Boolean = False
    Public License_SystemFlavor As String = "Production"
    Public License_Contents As String = ""
    Public License_Temporary_Request As Boolean = False
    Public New_Install_Detection_Exceptions As String = ""
    Public Package_Definitions_Contents As String = ""
    Public Previous_Process_Log_Complete As Boolean = True
    Public Previous_Process_Time_Stamp As String = ""
    Public Rebuild_System_Tasks As Boolean = False
    Public Update_Confirmation_Choice As String = ""
    Public Scheduled_System_Task_Download As Boolean = False
    Public Scheduled_System_Task_FullBackup As Boolean = False
    Public Scheduled_System_Task_Idle As Boolean = False
    Public Scheduled_System_Task_Startup As Boolean = False
    Public Silent_Mode As Boolean = False
    ''' <summary>
    ''' Declaring with (0) creates one element at index 0, not an empty array; adding names requires
    ''' ReDim Preserve.
    ''' </summary>
    Public Supported_Package_Names(0) As String
    Public Supported_Package_Other_Names(0) As String
    Public System_Uninstall_Requested As Boolean = False
    Public Total_New_Detections As Integer = 0
    Public Total_Packages_To_Report As Integer = 0
    Public Total_Packages_Tested As Integer = 0
    Public Total_Packages_Found As Integer = 0
    Public Unneeded_Packages As String = ""
    Public Update_System_Version As Boolean = False

#Region "System Variables"

    ''' <summary>
    ''' Object fields start as Nothing. In string concatenation Nothing acts as empty text, so
    ''' before Temp_Folder is set, Temp_Folder &amp; "\IPConfig.TXT" yields just "\IPConfig.TXT".
    ''' </summary>
    Public Aux_FSO, Aux_Network, Process_Log_Handler, Process_Name As Object
    Public Temp_Folder, OS_Folder, User_Domain, System_Path, Computer_Name, User_Name, OS_Version, OS_SP_Level As Object
    Public Aux_Input_Arguments, Input_Argument, Aux_Registry As Object
    Public User_Account_Display_Name, User_Account_CN, User_Account_First_Name, User_Account_Name, User_Account_Logon_Name, User_PreW2K_Logon_Name, User_Account_Last_Name As Object
    Public User_Domain_CN, Computer_Domain, Computer_AD_Site As Object
    Public IE_Version, OS_Version_Number, Error_Log, OS_Architecture, OS_Architecture_Sufix, Computer_DN, User_DN, Background_Color, IE_Current_Zoom_Level, OS_RegSvr32_Path As Object
    Public Old_Process_Log_Contents, Central_Server, Central_Account, Central_Password, Central_Key, Special_Commands, License_File As Object
    Public Central_Home_Folder, Process_Time_Stamp, Script_Name, History_Log, Language_Strings, Local_Admin_Rights, System_Version, System_Name, License_Required, Process_Log_Path, Home_Folder As Object
    Public Aux_Arguments, Requested_Function, Computer_Serial_Number, Aux_Generic_Argument_1, Aux_Generic_Argument_2, Support_Procedure As Object
    Public FormMultiPurposeReport_Response As Object
    Public Registry_Uninstall_32, Registry_Uninstall_64, Registry_Software_32, Registry_Software_64 As Object
    Public Registry_Uninstall_Current, Registry_Software_Current As Object
    Public OS_System_Folder_32, OS_System_Folder_64, OS_System_Folder_Current, Program_Files_32, Program_Files_64, Program_Files_Current As Object
    ''' <summary>
    ''' The text is converted to a Date at startup. Month and day are both 1, so month-first and
    ''' day-first cultures read the same date.
    ''' </summary>
    Public Not_Found_Date As Date = "1/1/1990"
    ''' <summary>
    ''' Initialize_Environment sets it: the system copy, or else the copy in Home_Folder.
    ''' </summary>
    Public RoboCopy_Path As String = Home_Folder & "\RoboCopy.EXE"
    ''' <summary>
    ''' True converts to the text "True", and UCase turns it into "TRUE".
    ''' </summary>
    Public True_String As String = UCase(True)

#End Region
#Region "Licensing Information"

    ''' <summary>
    ''' These license fields have no initializers. Strings and Objects start as Nothing, and
    ''' License_Expiration starts at Date's minimum, 1 January of year 1, until assigned.
    ''' </summary>
    Public License_AdminGroup, License_ComputerName, License_ComputerSerialNumber, License_Subscriber, License_Email, License_Phone As String
    Public License_Comments, License_Timestamp, License_Language As String
    Public License_Expiration As Date
    Public License_RequestUpdateConfirmation As Object
    Public License_NotFrequentlyUsed, License_ReceiveEmailAlerts, License_EnableWSUS As Object
    Public License_Affiliate, License_Autocomments, License_BackupSource, License_BackupTarget, License_BackupsToKeep As String
    Public License_BackupAfterAction, License_BackupSchedule, License_BackupWarning, License_TasksToDelete, License_PackagesToRemove, License_PackagesToReport As String
    Public License_PackagesToInstall, License_PackagesToReInstall, License_AutoStartUpServicesReviewExceptions, License_AutoStartUpServicesToSetManual As String
    Public License_PackagesToIgnoreDuringInventory, License_ShortcutsToRemoveFromDesktop, License_NewInstallDetectionExceptions, License_IEAddOnsToDisable As String
    Public License_FoldersToDelete, License_FilesToDelete, License_DNSProtection, License_Other As String
    Public License_TerminateEnabled As Object
    Public License_Ping As String
    Public License_PackagesToTrack As String
    Public License_SilentMode As Object
    Public License_Purchase_Date As String

#End Region

    ''' <summary>
    ''' These are the predefined Win32 hive handles written as signed 32-bit values.
    ''' HKEY_CLASSES_ROOT is &amp;H80000000 and the others count up from it: &amp;H80000001,
    ''' &amp;H80000002, &amp;H80000003 and &amp;H80000005.
    ''' </summary>
    Public Const HKEY_CURRENT_USER As Integer = -2147483647
    Public Const HKEY_LOCAL_MACHINE As Integer = -2147483646
    Public Const HKEY_USERS As Integer = -2147483645
    Public Const HKEY_CLASSES_ROOT As Integer = -2147483648
    Public Const HKEY_CURRENT_CONFIG As Integer = -2147483643

End Module
