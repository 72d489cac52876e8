Imports System.IO
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Management
Imports System.Security.Principal

Partial Module LocalRoutines

#Region "Application specific routines"

#Region "Generic startup processes"

#Region "Review Firewall"

#Region "Verify Firewall"

    ''' <summary>
    ''' Finds auto-start services that are not running, tries to start each one, and returns False
    ''' if any stays stopped or the WMI query fails. "All" checks every service; any other value
    ''' limits the query to services whose caption or name contains it.
    ''' </summary>
    Public Function Verify_Auto_StartUp_Services(Aux_Application_Name)
        Log_Message("Normal", "Verifying startup services: " & Aux_Application_Name)
        Log_Indent("+")

        Dim Svc As Object
        Dim Var_Services As Object
        Dim Aux_Error_Threshold As Object
        Dim Aux_Query As Object = "Select * from win32_service Where (StartMode='Auto') And (State<>'Running')"
        Dim Aux_State As Object

        Verify_Auto_StartUp_Services = True

        ' The threshold is passed as the second argument of Log_Error_Message. "All" uses 3 and a
        ' named application uses 0.
        Select Case UCase(Aux_Application_Name)
            Case UCase("All")
                Aux_Error_Threshold = 3
            Case Else
                Aux_Error_Threshold = 0
                ' Backslashes and single quotes are escaped for the WQL string literal, so
                ' "My\App's" becomes "My\\App\'s". The Like patterns with % match the text
                ' anywhere in Caption or Name.
                Aux_Query = Aux_Query & " And ((Caption Like '%" & Replace(Replace(Aux_Application_Name, "\", "\\"), "'", "\'") & "%') Or (Name Like '%" & Replace(Replace(Aux_Application_Name, "\", "\\"), "'", "\'") & "%'))"
        End Select

        Try
            ' The WMI moniker uses impersonation against Computer_Name. The result lists only
            ' services that were stopped when the query ran.
            Var_Services = GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name).ExecQuery(Aux_Query)

            For Each Svc In Var_Services
                ' Services matched by the license's exception list are skipped entirely. They are
                ' not logged, started or counted as failures.
                If Not Is_Exception(Svc.Name, Svc.Caption, License_AutoStartUpServicesReviewExceptions, "Partial") Then
                    Log_Message("Normal", Svc.Name & " - " & Svc.Caption & " - " & Svc.PathName)
                    Log_Indent("+")
                    ' The state is read again because a service may have started between the query
                    ' and this point. The start is attempted only if it is still not running.
                    Aux_State = Service_Status(Svc.Name)
                    If Aux_State <> "Running" Then
                        Service_Management(Svc.Name, "Start")
                        ' The process waits before the second status check so the start request
                        ' has time to take effect.
                        Pause_Execution(10)
                        Aux_State = Service_Status(Svc.Name)
                    End If

                    If Aux_State <> "Running" Then
                        Log_Error_Message(Get_Text("Auto-startup service is not running and can not be restarted") & ": " & Svc.Name & " - " & Svc.Caption & " - " & Svc.PathName, Aux_Error_Threshold, 20)
                        ' One failing service makes the whole result False, but the loop goes on
                        ' to try the remaining services.
                        Verify_Auto_StartUp_Services = False
                    End If
                    Log_Indent("-")
                End If
            Next
        Catch
            ' Any failure in the moniker, the query or a late-bound property read ends the loop
            ' here. The result is reported as False.
            Log_Message("Normal", "Could not verify startup services: " & Aux_Application_Name & " - " & Error_Message())
            Verify_Auto_StartUp_Services = False
        End Try

        ' The confirmation is logged only when no service failed and no exception occurred.
        If Verify_Auto_StartUp_Services Then
            Log_Message("Normal", Aux_Application_Name & ": All required services confirmed running")
        End If

        Log_Indent("-")
    End Function

#End Region

#End Region

#Region "Generic functions"

#Region "Generic Uninstall"

    ''' <summary>
    ''' Runs an uninstaller from the temp folder, downloading it from the software library first
    ''' when it is not already there. This requires both a license and local admin rights.
    ''' </summary>
    Public Sub Generic_Uninstall(Aux_File, Aux_Parameters)
        Log_Message("Normal", "Executing generic uninstall: " & Aux_File)
        Log_Indent("+")
        Compute_Time = False
        If Is_Licensed Then
            If Local_Admin_Rights Then
                'Automatic routine
                If Not File_Exists(Temp_Folder & "\" & Aux_File) Then
                    ' The download happens only when the file is absent, so a copy already in the
                    ' temp folder is reused as is.
                    WinSCP_FTP("Receive", "SoftwareLibrary", Temp_Folder, Aux_File)
                End If

                If File_Exists(Temp_Folder & "\" & Aux_File) Then
                    ' The uninstaller runs with the caller's parameters. The three flags control
                    ' how Launch_External_Command runs it.
                    Launch_External_Command(Temp_Folder & "\" & Aux_File, Aux_Parameters, False, True, False)
                Else
                    Log_Error_Message("Required file is missing: " & Aux_File, 0, 0)
                End If
                ' The file is deleted after every attempt, whether it ran or was missing, so the
                ' next call downloads it again.
                Delete_File(Temp_Folder & "\" & Aux_File)
            Else
                Log_Error_Message("Skipping generic uninstall: " & Aux_File & ". User '" & User_Name & "' " & "does not have local admin rights", 0, 0)
            End If

        Else
            Log_Missing_License(Get_Text("An application") & " " & Get_Text("should be removed"))
        End If
        Log_Indent("-")
    End Sub

#End Region

#End Region

#Region "Review general routines"

#Region "Review Windows Firewall"

    Public Sub Review_Windows_Firewall()
        Log_Separator()
        Detail_Feedback(Get_Text("Reviewing Windows Firewall"))
        Log_Indent("+")
        If Is_Licensed Then
            ' Adds the program's own executable (Home_Folder\System_Name.EXE) as an enabled
            ' firewall exception through netsh.
            Launch_External_Command(OS_System_Folder_Current & "\NetSH.EXE", " Firewall Set AllowedProgram Program=""" & Home_Folder & "\" & System_Name & ".EXE"" Name=" & System_Name & " Mode=Enable", True, False, False)
            ' Adds the system FTP.EXE as an enabled exception in the same way.
            Launch_External_Command(OS_System_Folder_Current & "\NetSH.EXE", " Firewall Set AllowedProgram Program=""" & OS_System_Folder_Current & "\FTP.EXE"" Name=FTP Mode=Enable", True, False, False)
            Service_Status("Windows Firewall")
        Else
            Log_Message("Normal", "Not licensed. Skipping process")
        End If

        Advance_ProgressBar(1)
        Log_Indent("-")
    End Sub

#End Region

#Region "Review Computer Time"

    Public Sub Review_Computer_Time()
        Log_Separator()
        Detail_Feedback(Get_Text("Reviewing Computer Time"))
        Log_Indent("+")

        Log_Message("Normal", "Verifying time")
        Log_Indent("+")

        ' A clock earlier than the executable's last-modified time must be behind, because that
        ' file was written in the past.
        If Now < Aux_FSO.GetFile(Application.ExecutablePath).DateLastModified Then
            Log_Error_Message("Computer clock incorrectly set: " & Now & " - Executable", 0, 0)
        Else
            ' Only the uppercase ".LOG" text is replaced, so "C:\Logs\Run.LOG" is checked as
            ' "C:\Logs\Run.OLD". The check is skipped when that file does not exist.
            If File_Exists(Replace(Process_Log_Path, ".LOG", ".OLD")) Then
                If Now < Aux_FSO.GetFile(Replace(Process_Log_Path, ".LOG", ".OLD")).DateLastModified Then
                    Log_Error_Message("Computer clock incorrectly set: " & Now & " - OLD Log", 0, 0)
                Else
                    Log_Message("Normal", "No issues found: " & Now)
                End If
            Else
                Log_Message("Normal", "No issues found: " & Now)
            End If
        End If

        Log_Indent("-")

        Log_Message("Normal", "Synchronizing time with domain")
        Log_Indent("+")

        ' When the domain name equals the computer name, the user is logged on to a local account.
        ' In that case there is no domain controller to sync with.
        If Computer_Name <> UCase(User_Domain) Then
            Log_Message("Normal", "Reseting time: " & Now.ToString)
            ' Net Time sets the local clock from the domain, and /Yes suppresses the confirmation
            ' prompt.
            Launch_External_Command(Command_Processor, " /C Net Time /Domain:" & User_Domain & " /Set /Yes", True, False, False)
            Pause_Execution(5)
            Log_Message("Normal", "Now: " & Now.ToString)
        Else
            Log_Message("Normal", "Skipping time reset. Not in a domain: " & User_Domain)
        End If

        Log_Indent("-")
        Log_Indent("-")
    End Sub

#End Region

#Region "Other Miscellanous"

    Public Sub Other_Miscellaneous_Processes()
        Dim Aux_Path As Object

        Log_Separator()
        Detail_Feedback(Get_Text("Other Miscellaneous Processes"))
        Log_Indent("+")
        ' Sets EnableAutoTray to 1 for the current user on every run, regardless of the requested
        ' function.
        Registry_Write("HKEY_CURRENT_USER", Registry_Software_Current & "\Microsoft\Windows\CurrentVersion\Explorer", "EnableAutoTray", 1, "DWord")

        ' The updaters are launched only when the program was started with the Idle function.
        Select Case UCase(Requested_Function)
            Case UCase("Idle")
                'Flash player
                Aux_Path = "C:\windows\SysWOW64\Macromed\Flash\FlashPlayerUpdateService.exe"
                If Not File_Exists(Aux_Path) Then
                    ' The SysWOW64 location is tried first and the Windows folder second. If
                    ' neither exists, the message shows the second path.
                    Aux_Path = "C:\windows\Macromed\Flash\FlashPlayerUpdateService.exe"
                End If

                If File_Exists(Aux_Path) Then
                    Launch_External_Command(Command_Processor, " /C """ & Aux_Path & """", True, False, False)
                    Pause_Execution(10)
                Else
                    Log_Message("Normal", "Could not find Flash updater: " & Aux_Path)
                End If

                'AdobeARM Updater
                Aux_Path = "C:\Program Files (x86)\Common Files\Adobe\ARM\1.0\AdobeARM.exe"
                If File_Exists(Aux_Path) Then
                    Launch_External_Command(Command_Processor, " /C """ & Aux_Path & """", True, False, False)
                    Pause_Execution(10)
                Else
                    Log_Message("Normal", "Could not find Acrobat Reader updater: " & Aux_Path)
                End If

        End Select

        'Make sure \Installer folder exists
        If Not Folder_Exists(OS_Folder & "\Installer") Then
            ' The folder is recreated empty when missing. Only its existence is checked, not its
            ' contents.
            Log_Error_Message("The " & OS_Folder & "\Installer folder has been deleted. Recreating it now", 0, 0)
            Create_Folder(OS_Folder & "\Installer")
        End If

        Log_Indent("-")
    End Sub

#End Region

#Region "Review Windows Updates"

    Public Sub Review_Windows_Updates()
        Detail_Feedback(Get_Text("Reviewing Windows Updates"))
        Log_Indent("+")

        'Review Microsoft Updates via PowerShell
        'Requires administrative rights and verification of application impact
        If Not Is_Lower_Version(OS_Version_Number, "10.0") And Not Is_Server() And Is_Licensed Then
            ' Runs WindowsUpdates.PS1 from Home_Folder with the execution policy bypassed. Its
            ' output is redirected to a log named with Computer_Identifier, so each computer
            ' writes its own file.
            Launch_External_Command(Command_Processor, " /C powershell.exe -noprofile -executionpolicy bypass -file """ & Home_Folder & "\WindowsUpdates.PS1"" > """ & Home_Folder & "\WindowsUpdates_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG""", True, False, False)
        Else
            Log_Message("Normal", "Not supported on this OS: " & OS_Version & " - " & OS_Version_Number)
        End If
        Log_Indent("-")
    End Sub

#End Region

#Region "Review Services"
    Public Sub Review_Services()
        Dim Var_Service
        Dim Aux_Counter

        Log_Separator()
        Detail_Feedback(Get_Text("Reviewing Services"))
        Log_Indent("+")

        If Is_Licensed Then
            'Disable selected services
            Log_Message("Normal", "Processing requests to disable services")
            Log_Indent("+")
            Log_Message("Debug", "List of services to disable: " & License_AutoStartUpServicesToSetManual)
            Aux_Counter = 0
            ' Each ";"-separated entry is set to Manual start through Service_Management.
            For Each Var_Service In Split_List(License_AutoStartUpServicesToSetManual, ";")
                Aux_Counter += 1
                Service_Management(Var_Service, "Manual")
            Next
            ' The count is the number of list entries processed, not a count of confirmed changes.
            Log_Message("Normal", "Disabled: " & Aux_Counter)
            Log_Indent("-")

            'Verify services statuses
            Verify_Auto_StartUp_Services("All")
        Else
            Log_Message("Normal", "Not licensed. Skipping process")
        End If

        Advance_ProgressBar(1)

        Log_Indent("-")
    End Sub

#End Region

#End Region

#End Region

#End Region

End Module
