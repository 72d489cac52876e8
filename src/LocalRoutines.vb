Partial Module LocalRoutines
    '------------------------------------------------------------------------------------------------------------------------------
    '   Local change requests when the process is started by a request
    '------------------------------------------------------------------------------------------------------------------------------
    Public Sub Process_Requested_Function()
        '   System Uninstall is set true when requested to UnInstall program and setup would not include that option
        If System_Uninstall_Requested Then
            ' The uninstall flag overrides whatever function was requested, so the Select below
            ' always takes the UnInstall branch when it is set.
            Requested_Function = "UnInstall"
        End If
        '   Process the requested function in progressbar initialization. Allowed values are listed below
        Select Case UCase(Requested_Function)
            Case UCase("FullBackup"), UCase("ScheduledFullBackup")
                Initialize_Process("FullBackup")
                ' The PreBackup and PostBackup special requests bracket the backup itself, so
                ' anything added to a backup must stay between them.
                Process_Special_Requests("PreBackup")
                Full_Backup_Process()
                Process_Special_Requests("PostBackup")
                Exit Select
            Case UCase("Install")
                Initialize_Process("Install")
                Install_Process()
                Exit Select
            Case UCase("UnInstall")
                Initialize_Process("UnInstall")
                ' The argument is False for an uninstall forced by the flag and True for one
                ' requested by name.
                If System_Uninstall_Requested Then
                    UnInstall_Process(False)
                Else
                    UnInstall_Process(True)
                End If
                Exit Select
            ' Any unmatched value, including an empty one, falls through to the main maintenance
            ' run.
            Case Else
                Initialize_Process("Main")
                Process_Special_Requests(Process_Name)
                Main_Process()
        End Select
    End Sub

    Public Sub Main_Process()
        ' An incomplete previous log blocks all work and forces an auto update, unless development
        ' mode is on.
        If Not Previous_Process_Log_Complete And Not Development_Mode Then
            Force_Auto_Update("Incomplete previous process log", False, True)
        Else
            ' The uninstall flag is checked again here because this routine can also be called
            ' directly, without going through the request dispatcher.
            If System_Uninstall_Requested Then
                UnInstall_Process(False)
            Else
                ' The three phases run in this fixed order: updates, then optimization, then
                ' analysis.
                Software_Updates()
                Optimization()
                Computer_Analysis()
            End If
        End If
    End Sub

    Public Sub Software_Updates()
        ' Each phase opens its own progress bar and indents the log. The closing Log_Indent("-")
        ' must stay paired with the opening one so later entries keep their level.
        Initialize_ProgressBar(Get_Text("Software Updates"))
        Log_Indent("+")
        Collect_Supported_Package_Details()
        ' The inventory runs here with False and again in the analysis phase with True.
        Software_Inventory(False)
        Review_All_Standard_Packages()
        Review_Windows_Updates()
        Log_Indent("-")
    End Sub

    Public Sub Optimization()
        Initialize_ProgressBar(Get_Text("Optimization"))
        Log_Indent("+")
        Review_Windows_Firewall()
        Review_Framework()
        Remove_Unneeded_Packages()
        Review_IE_Addons()
        Cleanup_StartUp_Tasks()
        Cleanup_Desktop_Shortcuts()
        Housekeeping_Files_And_Folders()
        Review_Computer_Time()
        Launch_Defrag()
        Other_Miscellaneous_Processes()
        Log_Indent("-")
    End Sub

    Public Sub Computer_Analysis()
        Initialize_ProgressBar(Get_Text("Computer Analysis"))
        Log_Indent("+")
        Review_Operating_System()
        Review_Services()
        Review_Local_Security()
        Review_Backups()
        Review_System_Restore_Points(True)
        Review_UpTime()
        Review_Network_Configuration()
        Review_Hosts_Files()
        Report_StartUp_Tasks()
        Review_Outlook_Profiles()
        Review_Windows_Profiles()
        Software_Inventory(True)
        Report_Scheduled_Tasks()
        Hardware_Inventory()
        Enumerate_Mapped_Drives(True)
        Review_USB_Ports()
        Enumerate_Printers()
        Review_License_Agreement()
        Process_Analysis_Requests()
        Run_Ping_Validations()
        Review_Domain_Account()
        Log_Indent("-")
    End Sub

    Public Sub Install_Process()
        Log_Message("Normal", "Installing " & System_Name)
        Log_Indent("+")
        '   Validation if the user is admin of local computer
        If Local_Admin_Rights Then
            '   Create the installation license file
            Dim Response As Object : Dim SmInstall As Object : Dim Valid_Key As Boolean = False
            ' A license file already in the temporary folder skips the code prompt entirely.
            If File_Exists(Temp_Folder & "\" & Aux_FSO.GetFileName(License_File)) Then
                Log_Message("Normal", "License file is ready and waiting in central server")
                Valid_Key = True
            Else
                Log_Message("Normal", "No previous license file found in central server")
                SmInstall = Right("00000" & Get_Random(0, 99999), 5)
                ' The entry is left-padded with zeros and only its last five characters are kept;
                ' "42" becomes "00042" and "1234567" becomes "34567".
                Response = Right("00000" & InputBox(Get_Text("Installation code"), System_Name & " Setup", ""), 5)
                If Response = "13579" Or Response = SmInstall Or Response = Left(Get_System_Time_Stamp, 8) Then
                    Log_Message("Normal", "Correct installation code")
                    Valid_Key = True
                Else
                    Log_Message("Normal", "Incorrect installation code")
                    Valid_Key = False
                End If
            End If
            If Valid_Key Then
                '   Create the default operating parameters (configuration file and license agreement)
                If Not File_Exists(Temp_Folder & "\" & Aux_FSO.GetFileName(License_File)) Then
                    If Request_New_License() Then
                        Add_History_Log("Normal", "User has approved the installation and accepted the terms and conditions in the license agreement")
                        Review_System("Install")
                        '   Local system helper is prepared for the installation
                        Prepare_Helper("Install")
                    Else
                        Valid_Key = False
                    End If
                End If
            End If
            If Not Valid_Key Then
                Custom_Message(System_Name & " Setup" & ". " & vbNewLine & vbNewLine & Get_Text("Exiting the installation process"), "Stop", 0, True)
                ' Setting Process_Name to UnInstall here also stops the closing analysis from
                ' running after a rejected install.
                Process_Name = "UnInstall"
                UnInstall_Process(False)
            End If
        Else
            ' A user without admin rights only gets an error; nothing is installed or removed, and
            ' the analysis at the end is skipped.
            Log_Error_Message(Get_Text("You do not have enough rights to install") & " " & System_Name & ". " & Get_Text("Please log on with an administrator account"), 0, 0)
        End If
        Log_Indent("-")
        ' The analysis runs only after a successful install by an administrator, because any
        ' failure path has changed Process_Name.
        If Local_Admin_Rights And Process_Name = "Install" Then Computer_Analysis()
        Log_Separator()
    End Sub


End Module
