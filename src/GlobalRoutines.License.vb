Imports Microsoft.Win32
Imports System.IO
Imports System.Management
Imports System.Security.AccessControl

Partial Module GlobalRoutines


#Region "License functions"
    ''' <summary>
    ''' Loads license settings, decides whether this machine is licensed, and asks for a new license
    ''' when none is present. Read_License_Contents copies values from License_Contents and the
    ''' Backup and Commands sections into the License_* globals. It applies server overrides and
    ''' fallback dates, and trims System_Version according to the license flavor. Process_License
    ''' relies on those globals: it compares the licensed computer name and serial with this machine
    ''' and sets Is_Licensed, License_Temporary_Request and System_Uninstall_Requested. It then
    ''' fills the main form header. Is_License_Archived fetches an archived license copy into
    ''' Temp_Folder and reports whether it arrived.
    ''' </summary>
    Public Sub Process_License()
        Log_Message("Normal", "Processing license")
        Log_Indent("+")

        Log_Message("Normal", "License File: " & License_File)
        Log_Message("Normal", "Expiration: " & License_Expiration)
        ' The admin-group expiration comes from AdminGroup_Contents under the section
        ' "AdminGroup_" plus the group name; for example, group Sales reads section
        ' AdminGroup_Sales.
        Log_Message("Normal", "Admingroup expiration: " & Get_License_Value(AdminGroup_Contents, "AdminGroup_" & License_AdminGroup, "Expiration"))
        Log_Message("Normal", "Individual license expiration: " & Get_License_Value(License_Contents, "License", "Expiration"))

        ' The Support process skips every license check and header update; only the logging and
        ' Verify_AdminGroup_Change below still run for it.
        If Process_Name = "Support" Then
        Else
            ' Empty contents means no license was read. Outside Install the user is asked for one,
            ' and Is_Licensed is not changed on this path.
            If License_Contents = "" Then
                If Process_Name <> "Install" Then
                    Request_New_License()
                Else
                    'Do not ask for a license file when installing
                End If
            Else
                ' This test uppercases both sides, so install or UNINSTALL also skip verification,
                ' while the test above compares Install case-sensitively.
                If UCase(Process_Name) <> UCase("Install") And UCase(Process_Name) <> UCase("UnInstall") Then
                    Log_Message("Normal", "Verifying license")
                    Log_Indent("+")
                    If File_Exists(License_File) Then
                        ' A license holds only if the file exists and both the stored computer
                        ' name and serial match this machine; the stored values were already
                        ' uppercased when read.
                        If UCase(License_ComputerName) = Computer_Name And UCase(License_ComputerSerialNumber) = UCase(Computer_Serial_Number) Then
                            ' DateDiff with "d" gives whole days since the file was last modified.
                            Log_Message("Normal", "License File Age: " & DateDiff("d", Aux_FSO.GetFile(License_File).DateLastModified, Now()))
                            Is_Licensed = True
                        Else
                            Is_Licensed = False

                            Log_Error_Message(Get_Text("Incorrect license file. Not licensed") & ": " & License_ComputerName & "/" & Computer_Name & " - " & License_ComputerSerialNumber & "/" & Computer_Serial_Number, 0, 0)

                            ' This raises the same temporary-request flag that
                            ' Read_License_Contents sets when no contents were read.
                            License_Temporary_Request = True
                        End If
                    Else
                        Is_Licensed = False

                        Log_Error_Message(Get_Text("Missing license file. Not licensed") & ": " & License_ComputerName & "/" & Computer_Name & " - " & License_ComputerSerialNumber & "/" & Computer_Serial_Number, 0, 0)

                        License_Temporary_Request = True
                    End If
                    Log_Indent("-")
                End If
            End If
            Log_Message("Normal", "Is Licensed: " & Is_Licensed)

            ' Only the Main process can request an uninstall. InStr returns a position above zero,
            ' treated as True, when UninstallPCAutoUpdate appears anywhere in the Other commands.
            ' Every other process forces the flag to False.
            If Process_Name = "Main" Then
                If InStr(License_Other, "UninstallPCAutoUpdate") Then
                    Log_Message("Normal", "System uninstall explicitly requested in license")
                    System_Uninstall_Requested = True
                Else
                    If Is_Licensed Then
                    Else
                    End If
                End If
            Else
                System_Uninstall_Requested = False
            End If
            Log_Message("Normal", "System uninstall required: " & System_Uninstall_Requested)
            ' For example, this shows Sales - PC01 - Beta followed by System_Version, which
            ' Read_License_Contents already trimmed by flavor.
            FormMain.Header_Version.Text = License_AdminGroup & " - " & Computer_Name & " - " & License_SystemFlavor & " " & System_Version
            FormMain.Header_License.Text = Get_Text("Licensed until") & " " & License_Expiration.ToLongDateString


            ' This value was already forced to False on servers by Read_License_Contents.
            Silent_Mode = License_SilentMode
        End If

        Log_Message("Normal", "Is Licensed: " & Is_Licensed)

        ' This runs for every process, Support included.
        Verify_AdminGroup_Change()

        Log_Indent("-")
    End Sub

    'Checks if an archived license file exists for this computer
    Function Is_License_Archived()
        Log_Message("Normal", "Is_License_Archived")
        Log_Indent("+")

        Dim Result As Object = False
        ' The stale local copy is deleted first, so a file left from an earlier run cannot make
        ' the existence check below succeed.
        Delete_File(Temp_Folder & "\" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LF")

        ' The outcome is judged only by whether the file is present afterwards, so a failed
        ' transfer reads as not archived.
        WinSCP_FTP("ArchivedLicense", "", Temp_Folder, "")

        Result = File_Exists(Temp_Folder & "\" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LF")
        Log_Message("Normal", "Is_License_Archived: " & Result)

        Log_Indent("-")

        Return Result
    End Function

    Function Request_New_License() As Boolean
        Log_Message("Normal", "Requesting a new license file")
        Log_Indent("+")

        Show_MainForm()

        ' The red, blinking license header marks the unlicensed state; nothing in this function
        ' resets it.
        FormMain.Header_License.ForeColor = Color.Red
        FormMain.BlinkLicenseTimer.Enabled = True

        Dim Result = False

        ' A declined agreement returns False without writing anything. On acceptance the file is
        ' built from the current License_* values plus this machine's name and serial, tagged New
        ' License request.
        If Accept_License_Agreement("License") Then
            Custom_Message("My Account", "MyAccount", 0, True)
            Create_License_File(License_File, License_Affiliate, License_AdminGroup, Computer_Name, Computer_Serial_Number, License_Subscriber, License_Email, License_Phone, License_Comments, License_Purchase_Date, License_Language, License_RequestUpdateConfirmation, License_NotFrequentlyUsed, License_ReceiveEmailAlerts, License_EnableWSUS, License_DNSProtection, License_SystemFlavor, License_TerminateEnabled, License_SilentMode, License_BackupSource, License_BackupTarget, License_BackupsToKeep, License_BackupAfterAction, License_BackupSchedule, License_BackupWarning, License_TasksToDelete, License_PackagesToRemove, License_PackagesToReport, License_PackagesToInstall, License_PackagesToReInstall, License_AutoStartUpServicesReviewExceptions, License_AutoStartUpServicesToSetManual, License_PackagesToIgnoreDuringInventory, License_ShortcutsToRemoveFromDesktop, License_NewInstallDetectionExceptions, License_IEAddOnsToDisable, License_FoldersToDelete, License_FilesToDelete, License_Other, License_Ping, License_PackagesToTrack, "New License request")
            Result = True
        End If
        Log_Indent("-")

        Return Result
    End Function

    Sub Read_License_Contents(Aux_Validate_Values As Boolean)
        Log_Message("Normal", "Reading license data")
        Log_Indent("+")

        ' No contents means the values below come out empty or fall back to defaults, so the
        ' license is treated as a temporary request.
        If License_Contents = "" Then
            License_Temporary_Request = True
        Else
            License_Temporary_Request = False
        End If

        'License_File values
        License_Affiliate = Get_License_Value(License_Contents, "License", "Affiliate")
        License_AdminGroup = Get_License_Value(License_Contents, "License", "AdminGroup")
        ' The name and serial are uppercased here, which makes the comparison in Process_License
        ' case-insensitive on the license side.
        License_ComputerName = UCase(Get_License_Value(License_Contents, "License", "ComputerName"))
        License_ComputerSerialNumber = UCase(Get_License_Value(License_Contents, "License", "ComputerSerialNumber"))
        License_Subscriber = Get_License_Value(License_Contents, "License", "Subscriber")
        License_Phone = Get_License_Value(License_Contents, "License", "Phone")
        License_Comments = Get_License_Value(License_Contents, "License", "Comments")
        License_SystemFlavor = Get_License_Value(License_Contents, "License", "SystemVersion")
        License_Purchase_Date = Get_License_Value(License_Contents, "License", "PurchaseDate")

        ' Single settings pass False to Combine_License_Value and list settings pass True.
        ' DNSProtection is stored as returned, without Convert_To_Boolean.
        License_DNSProtection = Combine_License_Value("License", "DNSProtection", False, ";")
        License_EnableWSUS = Convert_To_Boolean(Combine_License_Value("License", "EnableWSUS", False, ";"))
        License_Language = Get_License_Value(License_Contents, "License", "Language")
        License_NotFrequentlyUsed = Convert_To_Boolean(Combine_License_Value("License", "NotFrequentlyUsed", False, ";"))
        License_ReceiveEmailAlerts = Convert_To_Boolean(Combine_License_Value("License", "ReceiveEmailAlerts", False, ";"))
        License_RequestUpdateConfirmation = Convert_To_Boolean(Combine_License_Value("License", "RequestUpdateConfirmation", False, ";"))

        License_SilentMode = Convert_To_Boolean(Combine_License_Value("License", "SilentMode", False, ";"))

        ' On servers, silent mode is always off and terminate is always on, whatever the license
        ' says.
        If Is_Server() Then License_SilentMode = False

        License_TerminateEnabled = Convert_To_Boolean(Combine_License_Value("License", "TerminateEnabled", False, ";"))

        If Is_Server() Then License_TerminateEnabled = True


        License_Autocomments = Get_License_Value(License_Contents, "License", "AutoComments")

        Dim Aux_Value = Get_License_Value(License_Contents, "License", "LicenseTimestamp")
        If Not Is_Empty(Aux_Value) Then
            License_Timestamp = Convert_To_Local_Date(Aux_Value)
        Else
            ' A missing timestamp defaults to seven days before the moment of reading.
            License_Timestamp = DateAdd(DateInterval.Day, -7, Now)
        End If


        ' A missing expiration gives a 15-day grace period from Now, so each read without one
        ' moves the date forward again.
        Aux_Value = Combine_License_Value("License", "Expiration", False, ";")
        If Not Is_Empty(Aux_Value) Then
            License_Expiration = Convert_To_Local_Date(Aux_Value)
        Else
            'Sets new temporary expiration
            License_Expiration = DateAdd(DateInterval.Day, 15, Now)
        End If

        'License_Backup values
        License_BackupSource = Get_License_Value(License_Contents, "Backup", "BackupSource")
        License_BackupTarget = Get_License_Value(License_Contents, "Backup", "BackupTarget")
        License_BackupsToKeep = Get_License_Value(License_Contents, "Backup", "BackupsToKeep")
        License_BackupAfterAction = Get_License_Value(License_Contents, "Backup", "BackupAfterAction")
        License_BackupSchedule = Get_License_Value(License_Contents, "Backup", "BackupSchedule")
        License_BackupWarning = Get_License_Value(License_Contents, "Backup", "BackupWarning")

        'Commands values
        License_Email = Combine_License_Value("License", "Email", True, ";")
        ' Commands lists are joined with ";", except Other, which uses "#" as its separator.
        License_TasksToDelete = Combine_License_Value("Commands", "TasksToDelete", True, ";")
        License_PackagesToRemove = Combine_License_Value("Commands", "PackagesToRemove", True, ";")

        License_PackagesToReport = Combine_License_Value("Commands", "PackagesToReport", True, ";")

        License_PackagesToInstall = Combine_License_Value("Commands", "PackagesToInstall", True, ";")
        License_PackagesToReInstall = Combine_License_Value("Commands", "PackagesToReInstall", True, ";")
        License_AutoStartUpServicesReviewExceptions = Combine_License_Value("Commands", "AutoStartUpServicesReviewExceptions", True, ";")
        License_AutoStartUpServicesToSetManual = Combine_License_Value("Commands", "AutoStartUpServicesToSetManual", True, ";")
        License_PackagesToIgnoreDuringInventory = Combine_License_Value("Commands", "PackagesToIgnoreDuringInventory", True, ";")
        License_ShortcutsToRemoveFromDesktop = Combine_License_Value("Commands", "ShortcutsToRemoveFromDesktop", True, ";")
        License_NewInstallDetectionExceptions = Combine_License_Value("Commands", "NewInstallDetectionExceptions", True, ";")
        License_IEAddOnsToDisable = Combine_License_Value("Commands", "IEAddOnsToDisable", True, ";")
        License_FoldersToDelete = Combine_License_Value("Commands", "FoldersToDelete", True, ";")
        License_FilesToDelete = Combine_License_Value("Commands", "FilesToDelete", True, ";")
        License_Other = Combine_License_Value("Commands", "Other", True, "#")
        License_Ping = Combine_License_Value("Commands", "Ping", True, ";")
        License_PackagesToTrack = Combine_License_Value("Commands", "PackagesToTrack", True, ";")

        ' The affiliate email is looked up in Affiliates_Contents under "Affiliate_" plus the
        ' affiliate read above.
        Affiliate_Email = Get_License_Value(Affiliates_Contents, "Affiliate_" & License_Affiliate, "Email")

        ' Validation runs only when the caller asks for it, after every value has been loaded.
        If Aux_Validate_Values Then Validate_License_Values()

        ' Version_Level is applied with 3 for Beta and 2 for Production; any other flavor leaves
        ' System_Version unchanged. Because the global is overwritten, a second call trims the
        ' already trimmed value.
        If License_SystemFlavor = "Beta" Then System_Version = Version_Level(System_Version, 3)
        If License_SystemFlavor = "Production" Then System_Version = Version_Level(System_Version, 2)

        Disable_Debug_Messages(False)
        ' Details are logged last, so the log reflects the overrides and defaults applied above.
        Log_License_Details(True)

        Log_Indent("-")
    End Sub
#End Region

End Module
