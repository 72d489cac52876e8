Imports System.Threading
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Security.Permissions
Imports System.Management
Imports System.Reflection

Partial Module GlobalRoutines
    ''' <summary>
    ''' Aux_Type is untyped and only compared, case-insensitively, with "Install". That value adds a
    ''' restore point, switches off debug messages and always forces an update, while any other
    ''' value lets the version comparison decide. Permission and version steps run whenever the home
    ''' folder exists. Task, registry and shortcut work also needs Local_Admin_Rights, and tasks and
    ''' shortcuts further need a non-background session.
    ''' </summary>
    Public Sub Review_System(ByVal Aux_Type)
        'This routine reviews the integrity of the system and refreshes it component according to current version
        'It checks first for the local folder, then for the update version and then for any other missing component
        '==============================================================================================================================================================
        Log_Separator()
        Log_Message("Normal", "Reviewing " & System_Name & " - " & Aux_Type)
        Log_Indent("+")
        Advance_ProgressBar(1)

        If UCase(Aux_Type) = UCase("Install") Then
            Create_System_Restore_Point(True)
            Disable_Debug_Messages(True)
        End If

        'Creating base folder
        Log_Message("Normal", "Creating home folder")
        Log_Indent("+")
        ' Creation is not taken as successful; the Folder_Exists test below decides whether the
        ' rest of the review runs, and without the folder only the stop message at the end is
        ' shown.
        Create_Folder(Home_Folder)
        Log_Indent("-")

        If Folder_Exists(Home_Folder) Then

            'Setting up NTFS premissions
            Log_Message("Normal", "Setting NTFS permissions")
            ' CACLS switches: /E edits the existing ACL instead of replacing it, /C continues past
            ' access errors, /T recurses into subfolders and /G grants the named group Full
            ' control. Paths are wrapped in Chr(34) so folders with spaces stay one argument. Here
            ' Everyone gets Full control over the home folder tree.
            Launch_External_Command(OS_System_Folder_Current & "\CACLS.EXE", " " & Chr(34) & Home_Folder & Chr(34) & " /E /C /T /G Everyone:F", True, False, False)
            ' The same edit on the expanded %Temp% folder grants Administrators Full control
            ' there.
            Launch_External_Command(OS_System_Folder_Current & "\CACLS.EXE", " " & Chr(34) & Environment.ExpandEnvironmentVariables("%Temp%") & Chr(34) & " /E /C /T /G Administrators:F", True, False, False)

            'Checking versions
            Log_Message("Normal", "Version validation")
            Log_Indent("+")
            ' The newest version comes from the package definition, with an empty default when
            ' none is found; this value, not System_Version, is later written as DisplayVersion in
            ' the uninstall key.
            Dim New_Version = Get_Package_Definition_Value(System_Name, System_Name & "_Version", "")
            Log_Message("Normal", "Currently running version: " & System_Version)
            Log_Message("Normal", "Newest available version: " & New_Version)
            If UCase(Aux_Type) = UCase("Install") Then
                ' Install forces the update without looking at either version.
                Force_Auto_Update("Install process", True, True)
            Else
                ' Checks run in order: an invalid running version, then an invalid published one,
                ' then any difference. The comparison is on strings, so a running version that
                ' differs from the published one in either direction forces an update, e.g. "5.1"
                ' against "5.2" as well as "5.2" against "5.1".
                If Not Is_Valid_Version(System_Version) Then
                    Force_Auto_Update("Invalid current version", False, True)
                ElseIf Not Is_Valid_Version(New_Version) Then
                    Force_Auto_Update("Invalid new version", False, True)
                ElseIf System_Version <> New_Version Then
                    Force_Auto_Update("Diferent Versions", False, True)
                Else
                    Log_Message("Normal", "No update required")
                End If
            End If
            Log_Indent("-")

            ' Update_System_Version is read after the checks above; when it is False nothing is
            ' downloaded and the review goes on to tasks and registration.
            If Update_System_Version Then

                'Preparing the helper to download the new files
                If UCase(Process_Name) <> UCase("UnInstall") Then
                    ' The helper is prepared only outside an uninstall and only when a new EXE
                    ' named after the system is waiting in Temp_Folder.
                    If File_Exists(Temp_Folder & "\" & System_Name & ".EXE") Then
                        If UCase(Requested_Function) <> UCase("PostAutoUpdate") Then
                            Prepare_Helper(Aux_Type)
                        Else
                            'If this is already a PostAutoUpdate process, then skipping new startup
                            Log_Message("Normal", "Skipping subsequent update process on an already 'PostAutoUpdate' process")
                        End If
                    End If
                End If

            Else
                'The system is up to date. Not required to download anything. Game on
                Log_Message("Normal", "System is up to date. No download required")
            End If
            Log_Indent("-")

            'Checking components if running with enough rights (this can't be done if running as a service)
            If Local_Admin_Rights Then
                'Checking required tasks
                If Not System_Task_Exists("Idle") Then
                    ' The ElseIf chain stops at the first missing task: with Idle and Download
                    ' both missing, only "Missing Idle task" is reported. FullBackup is checked
                    ' only when the other three exist and a backup schedule is licensed. These
                    ' calls pass True, False, the reverse of the version checks above.
                    Force_Auto_Update("Missing Idle task", True, False)
                ElseIf Not System_Task_Exists("Download") Then
                    Force_Auto_Update("Missing Download task", True, False)
                ElseIf Not System_Task_Exists("Startup") Then
                    Force_Auto_Update("Missing Startup task", True, False)
                ElseIf License_BackupSchedule <> "" Then
                    If Not System_Task_Exists("FullBackup") Then
                        Force_Auto_Update("Missing Backup task", True, False)
                    End If
                End If

                'For version 6.0 up, verifying that has the native XML files on the home folder
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then
                    'Checking startup task (required XML updates)
                    If Download_Required_Media(System_Name & "_" & "Startup" & ".XML", "SoftwareLibrary", Home_Folder) Then
                        ' Only from OS version 6.0 upward. The four XML checks are separate Ifs,
                        ' so each one that returns True makes its own update call, and all four
                        ' files are requested even after an earlier one forced an update.
                        Force_Auto_Update("New Startup task XML", True, False)
                    End If
                    'Checking Idle task (required XML updates)
                    If Download_Required_Media(System_Name & "_" & "Idle" & ".XML", "SoftwareLibrary", Home_Folder) Then
                        Force_Auto_Update("New Idle task XML", True, False)
                    End If
                    'Checking Download task (required XML updates)
                    If Download_Required_Media(System_Name & "_" & "Download" & ".XML", "SoftwareLibrary", Home_Folder) Then
                        Force_Auto_Update("New Download task XML", True, False)
                    End If
                    'Checking FullBackup task (required XML updates)
                    If Download_Required_Media(System_Name & "_" & "FullBackup" & ".XML", "SoftwareLibrary", Home_Folder) Then
                        If License_BackupSchedule <> "" Then
                            ' The FullBackup XML is fetched even without a backup schedule, but it
                            ' only forces an update when a schedule is licensed.
                            Force_Auto_Update("New FullBackup task XML", True, False)
                        End If
                    End If
                End If

                'Deleting unrequired tasks
                If License_BackupSchedule = "" Then
                    ' System_Task_Exists takes the short task name, while Delete_Scheduled_Task
                    ' needs the full name prefixed with System_Name and an underscore.
                    If System_Task_Exists("FullBackup") Then
                        Delete_Scheduled_Task(System_Name & "_" & "FullBackup")
                    End If
                End If
            End If

            ' Only the Idle function verifies the auxiliary tools, and this step runs whether or
            ' not admin rights are present.
            Select Case UCase(Requested_Function)
                Case UCase("Idle")
                    'Verifying Auxiliar tools
                    Log_Message("Normal", "Verifying auxiliar tools")
                    Log_Indent("+")
                    WinSCP_FTP("AuxiliarTools", "", Home_Folder, "")
                    Log_Indent("-")
            End Select

            'Registering components if running with enough rights (this can't be done if running as a service)
            If Local_Admin_Rights Then
                Log_Message("Normal", "Registering system")
                Log_Indent("+")
                ' All these values go under the 32-bit uninstall key named after the system.
                ' UninstallString is the quoted home-folder EXE followed by the UnInstall
                ' argument. The ZoneMap value below is written under HKEY_CURRENT_USER, so it
                ' applies only to the profile running this review, unlike these machine-wide
                ' entries.
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "DisplayName", System_Name, "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "DisplayVersion", New_Version, "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "AdminGroup", License_AdminGroup, "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "SystemFlavor", License_SystemFlavor, "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "UninstallString", Chr(34) & Home_Folder & "\" & System_Name & ".EXE" & Chr(34) & " " & "UnInstall", "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "DisplayIcon", Chr(34) & Home_Folder & "\" & System_Name & ".ICO" & Chr(34), "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "Publisher", Legal_Corporation, "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "HelpLink", "www." & System_Name & ".com", "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "HelpTelephone", Support_Phone, "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "URLInfoAbout", "www." & System_Name & ".com", "String")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "URLUpdateInfo", "www." & System_Name & ".com/" & "Download", "String")
                'Registering central server as a local intranet domain to avoid prompting permisions to run from UNC
                Registry_Write("HKEY_CURRENT_USER", Registry_Software_Current & "\Microsoft\Windows\CurrentVersion\Internet Settings\ZoneMap\Domains\" & Central_Server, "*", 2, "DWORD")
                Log_Indent("-")

                ' A background session still registers the system but leaves tasks and shortcuts
                ' untouched.
                If Not Background_Session Then

                    'Setting up tasks
                    Log_Message("Normal", "Updating system tasks")
                    Log_Indent("+")
                    ' FullBackup is rebuilt only with a licensed backup schedule, matching the
                    ' deletion rule above.
                    If Rebuild_System_Tasks Then
                        Update_System_Task("Startup")
                        Update_System_Task("Idle")
                        Update_System_Task("Download")
                        If License_BackupSchedule <> "" Then
                            Update_System_Task("FullBackup")
                        End If
                    Else
                        Log_Message("Normal", "Not required")
                    End If
                    Log_Indent("-")

                    'Starting shortcuts setup
                    Log_Message("Normal", "Creating program shortcuts")
                    Log_Indent("+")

                    'Quitting previous small caps shortcuts
                    Delete_From_System_Folder("StartMenu", System_Name & "\" & "*.*")
                    ' Desktop patterns are name prefixes, so "Name*.*" removes every desktop file
                    ' starting with that name, while the Start Menu pattern above empties the
                    ' system's own subfolder. The localized Remote Support name is removed along
                    ' with the English one.
                    Delete_From_System_Folder("Desktop", System_Name & "*.*")
                    Delete_From_System_Folder("Desktop", "Remote Support*.*")
                    Delete_From_System_Folder("Desktop", Get_Text("Remote Support") & "*.*")
                    Delete_From_System_Folder("Desktop", "Quick Assist*.*")

                    'Deleting old shortcuts and folders
                    Delete_File(System_Folder_Path("CommonStartMenu") & "\" & System_Name & "\" & Get_Text("Remote Support") & "*.*")
                    ' Old entries are removed before the Start Menu folder is created and filled.
                    ' Every shortcut below launches the same home-folder EXE with its own argument
                    ' (Menu, FullBackup, Applications and so on) and the same icon.
                    Delete_File(System_Folder_Path("CommonStartMenu") & "\" & System_Name & "\" & "Quick Assist" & "*.*")

                    'MAIN beginning of shortcuts
                    Create_Folder(System_Folder_Path("CommonStartMenu") & "\" & System_Name)
                    'System
                    Create_Shortcut(System_Folder_Path("CommonStartMenu") & "\" & System_Name, System_Name, Home_Folder & "\" & System_Name & ".EXE", "Menu", Home_Folder & "\" & System_Name & ".ICO")
                    'Full Backup task
                    Create_Shortcut(System_Folder_Path("CommonStartMenu") & "\" & System_Name, Get_Text("Full Backup"), Home_Folder & "\" & System_Name & ".EXE", "FullBackup", Home_Folder & "\" & System_Name & ".ICO")
                    'Applications task
                    Create_Shortcut(System_Folder_Path("CommonStartMenu") & "\" & System_Name, Get_Text("Applications"), Home_Folder & "\" & System_Name & ".EXE", "Applications", Home_Folder & "\" & System_Name & ".ICO")
                    'License Agreement dialog
                    Create_Shortcut(System_Folder_Path("CommonStartMenu") & "\" & System_Name, Get_Text("License Agreement"), Home_Folder & "\" & System_Name & ".EXE", "License Agreement", Home_Folder & "\" & System_Name & ".ICO")
                    'MyAccount dialog
                    Create_Shortcut(System_Folder_Path("CommonStartMenu") & "\" & System_Name, Get_Text("My Account"), Home_Folder & "\" & System_Name & ".EXE", "My Account", Home_Folder & "\" & System_Name & ".ICO")
                    'History dialog
                    Create_Shortcut(System_Folder_Path("CommonStartMenu") & "\" & System_Name, Get_Text("History"), Home_Folder & "\" & System_Name & ".EXE", "History", Home_Folder & "\" & System_Name & ".ICO")
                    'Contact Support Dialog
                    Create_Shortcut(System_Folder_Path("CommonStartMenu") & "\" & System_Name, Get_Text("Contact Support"), Home_Folder & "\" & System_Name & ".EXE", "Contact Support", Home_Folder & "\" & System_Name & ".ICO")
                    'End of shortcuts creation

                    'Deleting small caps shortcuts
                    Delete_From_System_Folder("Desktop", "AnyDesk*.*")
                    ' The Remote Support and Quick Assist patterns are cleared again right before
                    ' the Remote Support shortcut is created on the common desktop, so the new
                    ' shortcut does not sit beside an old copy.
                    Delete_From_System_Folder("Desktop", Get_Text("Remote Support") & "*.*")
                    Delete_From_System_Folder("Desktop", "Quick Assist*.*")
                    'Remote Support Tool
                    Create_Shortcut(System_Folder_Path("CommonDesktop"), Get_Text("Remote Support"), "C:\Program Files (x86)\Internet Explorer\IExplore.EXE", "https://join.zoho.com", "")

                    'Optional system shortcuts
                    If File_Exists(Home_Folder & "\HTTPDownload.BAT") Then
                        ' The shortcut takes the system name and passes License_SystemFlavor as
                        ' its argument.
                        Create_Shortcut(System_Folder_Path("CommonDesktop"), System_Name, Home_Folder & "\HTTPDownload.BAT", License_SystemFlavor, Home_Folder & "\" & System_Name & ".ICO")
                    End If
                    'Full Backup Routines
                    If Is_Empty(License_BackupSource) Then
                        ' The desktop FullBackup shortcut follows License_BackupSource, while the
                        ' FullBackup task follows License_BackupSchedule, so the two settings
                        ' decide separately.
                        Delete_From_System_Folder("Desktop", "FullBackup*.*")
                    Else
                        Create_Shortcut(System_Folder_Path("CommonDesktop"), "FullBackup", Home_Folder & "\" & System_Name & ".EXE", "FullBackup", Home_Folder & "\" & System_Name & ".ICO")
                    End If
                    Log_Indent("-")
                Else
                    Log_Message("Normal", "Background session. Skipping shortcuts and tasks")
                End If
            Else
                Log_Message("Normal", "No local admin rights. Skipping registration process")
            End If
        Else
            ' Reached only when the home folder could not be created; each part of the message is
            ' localized separately through Get_Text.
            Custom_Message(Get_Text("Could not create base folder") & ". " & Get_Text("Please restart the computer and try again") & ". " & Get_Text("Exiting the installation process"), "Stop", 30, True)
        End If
        Log_Indent("-")
    End Sub


End Module
