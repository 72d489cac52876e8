Partial Module GlobalRoutines
    ''' <summary>
    ''' Runs the fixed start-up sequence for a process: it names the process and its log path, loads
    ''' license values and definitions, opens the new log, checks where the executable runs from,
    ''' applies the license, logs the environment and clears leftover files, then enables the action
    ''' buttons. Process_Name must be set first, since later steps such as the housekeeping test
    ''' read it.
    ''' </summary>
    Sub Initialize_Process(Aux_Process_Name)
        Process_Name = Aux_Process_Name
        ' For a process named "Main" this gives Home_Folder\Main_<identifier>.LOG, where the
        ' identifier comes from Computer_Identifier. The housekeeping below keeps only files whose
        ' path holds that identifier followed by a dot, so this log survives it.
        Process_Log_Path = Home_Folder & "\" & Process_Name & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG"
        Initialize_ProgressBar(Get_Text("Initialization"))
        Log_Indent("+")
        Advance_ProgressBar(5)
        ' The old log is captured before Open_Process_Log starts the new one.
        Capture_Old_Log()
        Initial_License_Values()
        WinSCP_FTP("InitialDownload", "", Temp_Folder, "")
        Get_Definitions()
        Read_License_Contents(True)
        Open_Process_Log()
        Create_Log_Header(True)
        Advance_ProgressBar(5)
        Add_History_Log("System", "Process: " & Process_Name & " - Function: " & Requested_Function & " - " & Generic_Arguments)
        Log_Separator()
        Advance_ProgressBar(5)
        Log_Message("Normal", "Application location auto update")
        Log_Indent("+")
        Log_Message("Normal", "Running version: " & System_Version)
        Log_Message("Normal", "Running Location: " & Application.ExecutablePath)
        ' A copy is made only when the executable's folder differs from Home_Folder, compared
        ' case-insensitively, and its path does not contain "_Support" (InStr returns 0 when
        ' there is no match).
        If UCase(IO.Path.GetDirectoryName(Application.ExecutablePath)) <> UCase(Home_Folder) And InStr(UCase(Application.ExecutablePath), UCase("_Support")) = 0 Then
            Log_Message("Normal", "Process running from a non standard location. Forcing autou-update")
            System_Version = "0.0.0.0"
            Copy_Rename_File(Application.ExecutablePath, Home_Folder & "\" & System_Name & ".EXE")
            ' The copy is checked by looking for the target file, since no result from
            ' Copy_Rename_File is used here.
            If Not File_Exists(Home_Folder & "\" & System_Name & ".EXE") Then
                Log_Error_Message("Error copying application executable: " & Application.ExecutablePath & " - " & Home_Folder & "\" & System_Name & ".EXE", 0, 100)
            End If
        Else
            Log_Message("Normal", "Standard location. Auto update not required")
        End If
        Log_Indent("-")
        Process_License()
        Log_Separator()
        Advance_ProgressBar(5)
        ' The main form stays hidden only when all three hold: the process is Main, the flavor is
        ' Production and no temporary license was requested.
        If Process_Name <> "Main" Or License_SystemFlavor <> "Production" Or License_Temporary_Request Then
            Show_MainForm()
        End If
        Log_Message("Normal", "Environment")
        Log_Indent("+")
        Log_Message("Normal", "User Domain: " & User_Domain)
        Log_Message("Normal", "Computer Domain: " & Computer_Domain)
        ' The build, serial and directory values come from each Win32_OperatingSystem instance,
        ' while the other lines in the loop print globals, so all of them repeat once per instance
        ' returned.
        Dim objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!//" & Computer_Name)
        Dim objOSList = objWMIService.InstancesOf("Win32_OperatingSystem")
        For Each objOS In objOSList
            Log_Message("Normal", "Operating System: " & OS_Version)
            Log_Message("Normal", "OS Version Number: " & OS_Version_Number)
            Log_Message("Normal", "Build Number: " & Trim(objOS.BuildNumber))
            Log_Message("Normal", "Build Type: " & Trim(objOS.BuildType))
            Log_Message("Normal", "Service Pack: " & OS_SP_Level)
            Log_Message("Normal", "OS S/N: " & Trim(objOS.SerialNumber))
            Log_Message("Normal", "Windows Directory: " & Trim(objOS.WindowsDirectory))
            Log_Message("Normal", "System Directory: " & Trim(objOS.SystemDirectory))
            Log_Message("Normal", "Internet Explorer: " & IE_Version)
        Next
        Log_Message("Normal", "Architecture: " & OS_Architecture)
        Log_Message("Normal", "OS Language: " & Get_OS_Language())
        Log_Message("Normal", "OS System Folder: " & OS_System_Folder_Current)
        Log_Message("Normal", "Background_Session: " & Background_Session)
        Log_Message("Debug", "Path: " & Environment.ExpandEnvironmentVariables("%Path%"))
        Log_Message("Debug", "Previous process: " & Previous_Process_Time_Stamp)
        Log_Message("Debug", "Process Log: " & Process_Log_Path)
        Log_Message("Debug", "Program Files: " & Program_Files_Current)
        Log_Message("Debug", "Registry Uninstall: " & Registry_Uninstall_Current)
        Log_Message("Debug", "Registry Software: " & Registry_Software_Current)
        Log_Message("Debug", "Temp Folder: " & Temp_Folder)
        ' Computer_Up_Time calls Computer_Last_Boot itself, so the boot time is queried twice.
        ' When that lookup fails, both fall back to 1/1/1970, and the uptime shown is then counted
        ' from that date.
        Log_Message("Normal", "Uptime: " & Format_Time(Computer_Up_Time()) & " - " & Computer_Last_Boot())
        Log_Message("Debug", "Protected Paths: " & Protected_Paths_List)
        Dim Framework_Registry As String = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\NET Framework Setup\NDP"
        Framework_Versions = ""
        ' For each subkey of NDP, Version is read first and Client\Version only when Version is
        ' empty. Found values are joined with ";", so subkeys giving 2.0.50727 and 4.8 yield
        ' "2.0.50727;4.8". The empty Catch drops any error and keeps whatever was gathered before
        ' it.
        Try
            For Each Framework_Subkey In Enumerate_Registry("Subkeys", Framework_Registry)
                Dim Framework_Version As Object = ""
                Dim Framework_Specific_Key As String = Framework_Registry & "\" & Framework_Subkey & "\Version"
                Framework_Version = Registry_Read(Framework_Specific_Key)
                If Is_Empty(Framework_Version) Then
                    Framework_Specific_Key = Framework_Registry & "\" & Framework_Subkey & "\Client\Version"
                    Framework_Version = Registry_Read(Framework_Specific_Key)
                End If
                If Not Is_Empty(Framework_Version) Then
                    If Framework_Versions <> "" Then Framework_Versions &= ";"
                    Framework_Versions &= Framework_Version
                End If
            Next Framework_Subkey
        Catch
        End Try
        Log_Message("Normal", ".Net Framework: " & Framework_Versions)
        Log_Indent("-")
        Advance_ProgressBar(5)
        Log_Separator()
        Log_Message("Normal", "Initial Housekeeping")
        Log_Indent("+")
        ' Only the files directly in Home_Folder are visited; subfolders are not searched.
        For Each HomeFolder_File In Aux_FSO.GetFolder(Home_Folder).Files
            ' These are substring matches on the whole path, not extension checks, so ".LOG"
            ' anywhere in the path also matches.
            If InStr(UCase(HomeFolder_File.Path), UCase(".LOG")) <> 0 Or InStr(UCase(HomeFolder_File.Path), UCase(".LF")) <> 0 Or InStr(UCase(HomeFolder_File.Path), UCase(".OLD")) <> 0 Then
                ' Only files whose path holds the computer identifier followed by a dot survive,
                ' as in Process_Log_Path ("Main_<identifier>.LOG"). Logs from other computers or
                ' names are deleted.
                If InStr(UCase(HomeFolder_File.Path), UCase(Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".")) = 0 Then
                    Delete_File(HomeFolder_File.Path)
                End If
            End If
        Next
        ' FullBackup logs are kept when a backup source is licensed or when this process is
        ' FullBackup itself.
        If Is_Empty(License_BackupSource) And UCase(Process_Name) <> UCase("FullBackup") Then
            Delete_File(Home_Folder & "\FullBackup*.LOG")
            Delete_File(Home_Folder & "\FullBackup*.OLD")
        End If
        ' The remaining housekeeping removes fixed leftovers by name or pattern from Home_Folder
        ' and the Desktop and Downloads folders, plus one scheduled task, before
        ' History_Log_Housekeeping runs.
        Delete_File(Home_Folder & "\*.tmp")
        Delete_From_System_Folder("Desktop", "*.TMF")
        Delete_File(System_Folder_Path("Downloads") & "\" & System_Name & ".EXE")
        Delete_Scheduled_Task(System_Name & "_Download")
        Delete_Folder(Home_Folder & "\" & System_Name)
        Delete_File(Home_Folder & "\PSWindowsUpdate.ZIP")
        Delete_File(Home_Folder & "\*_report.txt")
        Delete_File(Home_Folder & "\PCAU_PSWU.ps1")
        Delete_File(Home_Folder & "\SwithMail.EXE")
        Delete_File(Home_Folder & "\AnyDesk.EXE")
        Delete_File(Home_Folder & "\TeamViewer*.*")
        History_Log_Housekeeping()
        Advance_ProgressBar(5)
        Log_Indent("-")
        ' A temporary license is reported through Log_Error_Message, not as a normal message.
        If License_Temporary_Request Then
            Log_Error_Message("Using a temporary license", 0, 0)
        End If
        ' This closes the indent opened at the start of the process.
        Log_Indent("-")
        ' The close box and title are changed only when the license enables termination; otherwise
        ' FormMain keeps them as they were set elsewhere.
        If License_TerminateEnabled Then
            FormMain.ControlBox = True
            FormMain.Text = System_Name & " by " & Legal_Corporation
        End If
        ' The action buttons are enabled last, after every start-up step above has run.
        Action_Buttons(True)
    End Sub

End Module
