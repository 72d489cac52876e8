' Runs a full backup when a license is present and both a backup source and a backup target are
' configured. It logs the options and then rewrites the semicolon-separated source list: existing
' user-profile roots are added and missing folders are dropped. It then builds the target list
' from the configured targets, the system drive on non-servers, and any other drive holding a
' folder named after the system with "_Backups_". Targets are reordered from the logged target
' history, unreachable ones are dropped, and each is tried in turn until one backup succeeds.
' Afterwards the internal backups are reviewed, and unless the user declined, the after-backup
' action and the helper run.
Partial Module LocalRoutines

    Public Sub Full_Backup_Process()

        Log_Separator()

        Initialize_ProgressBar(Get_Text("Backup process"))

        Log_Indent("+")

        Dim Volume, MatchedTarget, Drive, SubFolder, Targets, HistoryTarget, FoundTargets, RunBackup, BackupCanceled, BackupCount, TargetHistory, BackupSize
        ' BackupCanceled becomes True only when the user declines the backup. In that case the
        ' after-backup action and the helper are skipped.
        BackupCanceled = False

        If Is_Licensed = True Then

            If License_BackupTarget <> "" And License_BackupSource <> "" Then

                Housekeeping_Files_And_Folders()

                Terminate_Process("Outlook")

                ' Copies the Chrome bookmarks file into the Documents folder, so the copy is
                ' included whenever that folder lies under one of the sources.
                Copy_Rename_File(System_Folder_Path("LocalApplicationData") & "\Google\Chrome\User Data\Default\Bookmarks.", System_Folder_Path("MyDocuments") & "\GoogleChromeBookmarksBackup.")

                Log_Message("Normal", "Backup Options")
                Log_Indent("+")
                Log_Message("Normal", "Source: " + License_BackupSource)
                Log_Message("Normal", "Target: " + License_BackupTarget)
                Log_Message("Normal", "Schedule: " + License_BackupSchedule)
                Log_Message("Normal", "After Action: " + License_BackupAfterAction)
                Log_Message("Normal", "Warning: " + License_BackupWarning)
                Log_Message("Normal", "To Keep: " + License_BackupsToKeep)
                Log_Indent("-")

                Log_Message("Normal", "Adjusting sources")
                Log_Indent("+")

                ' Wrapping both sides in semicolons matches whole entries only, ignoring case, and
                ' the root is prepended. For example, a source of "D:\Data" becomes
                ' "C:\Users;D:\Data".
                Drive = "C:\Users"
                If Folder_Exists(Drive) = True Then
                    If InStr(UCase(";" + License_BackupSource + ";"), UCase(";" & Drive & ";")) = 0 Then License_BackupSource = Drive & ";" & License_BackupSource
                End If

                ' Applies the same whole-entry check to the profile root under its Spanish folder
                ' name.
                Drive = "C:\Usuarios"
                If Folder_Exists(Drive) = True Then
                    If InStr(UCase(";" + License_BackupSource + ";"), UCase(";" & Drive & ";")) = 0 Then License_BackupSource = Drive & ";" & License_BackupSource
                End If

                ' The loop walks the list as it was split before any removal. Each removal leaves
                ' stray semicolons around the list, and Clean_List tidies them up afterwards.
                For Each Drive In Split_List(License_BackupSource, ";")

                    If Folder_Exists(Drive) = False Then

                        ' A missing source is logged as an error on servers but only as a normal
                        ' message elsewhere.
                        If Is_Server() Then
                            Log_Error_Message("Source folder does not exist. Removing it now: " & Drive, 0, 0)
                        Else
                            Log_Message("Normal", "Source folder does not exist. Removing it now: " & Drive)
                        End If

                        License_BackupSource = Replace(";" & License_BackupSource & ";", ";" & Drive & ";", ";")

                    End If

                Next

                License_BackupSource = Clean_List(License_BackupSource, ";")

                Log_Message("Normal", "Adjusted sources: " + License_BackupSource)
                Log_Indent("-")

                Log_Message("Normal", "Adjusting targets")
                Log_Indent("+")

                Targets = License_BackupTarget

                Log_Message("Normal", "Original target list: " & Targets)

                If Not Is_Server() Then

                    ' This is a case-insensitive substring test. For example, with targets "E:\Bk"
                    ' and system drive "C:", the list becomes "E:\Bk;C:#1".
                    If InStr(UCase(Targets), UCase(System_Folder_Path("SystemDrive"))) = 0 Then

                        If InStr(UCase(Targets), UCase(System_Folder_Path("SystemDrive"))) = 0 Then Targets = Targets & ";" & UCase(System_Folder_Path("SystemDrive")) & "#1"

                    End If

                    Log_Message("Normal", "Windows drive added: " & Targets)

                End If

                ' Queries WMI for the logical disks. The system drive and volumes with an empty
                ' Size are skipped, and a drive is appended with no "#" suffix when one of its
                ' top-level folders has the matching name.
                For Each Volume In GetObject("WINMGMTS:\\.\Root\cimv2").ExecQuery("Select * from Win32_LogicalDisk")

                    If UCase(Volume.DeviceID) <> UCase(System_Folder_Path("SystemDrive")) And Not Is_Empty(Volume.Size) Then

                        For Each SubFolder In GlobalVariables.Aux_FSO.GetFolder(Volume.DeviceID).SubFolders

                            If InStr(UCase(SubFolder.Name), UCase(System_Name & "_Backups_")) <> 0 Then

                                If InStr(UCase(Targets), UCase(Volume.DeviceID), vbBinaryCompare) = 0 Then

                                    Targets = Targets & ";" & UCase(Volume.DeviceID)

                                End If

                            End If

                        Next

                    End If

                Next

                Targets = Clean_List(Targets, ";")

                Log_Message("Normal", "All local drives added: " & Targets)

                TargetHistory = Read_Value_From_Log(History_Log, "Backup Target History:", "Last", "After")

                If TargetHistory <> "" Then

                    Log_Message("Normal", "Backup Target History: " & TargetHistory)

                    FoundTargets = ""

                    ' Each history entry is looked up in Targets, cut out of its current position,
                    ' and collected. The collected entries are then appended at the end in history
                    ' order. For example, with "C:#1;E:;F:" and history "F:", F: moves to the end.
                    ' Unmatched entries add only empty items.
                    For Each HistoryTarget In Split_List(TargetHistory, ";")

                        MatchedTarget = Get_List_Item(Targets, HistoryTarget)

                        FoundTargets = FoundTargets & ";" & MatchedTarget

                        If MatchedTarget <> "" Then

                            Targets = Replace(Targets, MatchedTarget, "")

                        End If

                    Next

                    Targets = Targets & ";" & FoundTargets

                    Log_Message("Normal", "Order adjusted based on history: " & Targets)

                End If

                Dim TargetPath

                For Each Drive In Split_List(Targets, ";")

                    ' The "#" suffix is stripped only for the reachability check; the full entry
                    ' stays in Targets and is what gets passed to Run_Backup_On_Target. For
                    ' example, "C:#1" is checked as "C:".
                    TargetPath = Drive

                    If InStr(TargetPath, "#") <> 0 Then

                        TargetPath = Split(TargetPath, "#")(0)

                    End If

                    If Folder_Exists(TargetPath) = False Then

                        Log_Message("Normal", "Removing not reachable target: " & TargetPath)
                        Targets = Replace(";" & Targets & ";", ";" & CStr(Drive) & ";", ";")

                    End If

                Next

                Log_Message("Normal", "Non reachable drives removed: " & Targets)

                Targets = Clean_List(Targets, ";")

                Log_Indent("-")

                Log_Message("Normal", "Adjusted target list: " & Targets)

                ' Only a scheduled full backup running in a foreground session asks the user
                ' first; every other request runs without asking.
                If (UCase(Requested_Function) = UCase("ScheduledFullBackup") And Background_Session = False) Then

                    RunBackup = Custom_Message(Get_Text("Would you like to run a backup now") & "?", "Question", 240, True)

                Else

                    RunBackup = True

                End If

                If RunBackup Then

                    ' The size is computed once and passed to each target attempt.
                    BackupSize = Single_Backup_Size()

                    BackupCount = 0

                    Log_Message("Normal", "Attempting to backup on targets: " & Targets)

                    Log_Indent("+")

                    For Each Drive In Split_List(Targets, ";")

                        ' Targets are tried in list order, but once one attempt returns True,
                        ' later targets are skipped. So at most one target receives the backup.
                        If BackupCount = 0 Then

                            If Run_Backup_On_Target(Drive, BackupSize) Then BackupCount = BackupCount + 1

                        End If

                    Next
                    Log_Indent("-")

                    If BackupCount = 0 Then

                        Log_Message("Normal", "Could not find any available target to use for backup")

                    Else

                        Log_Message("Normal", "Target processed. No need to try on other targets")

                    End If

                Else

                    Log_Message("Normal", "Backup canceled by user")
                    BackupCanceled = True

                    Add_History_Log("System", "Backup cancelled by user")

                End If

                ' Internal backups are reviewed even when the user declined, but not when the
                ' settings are missing.
                Review_Internal_Backups()

            Else

                Log_Message("Normal", "Backup settings are not configured. Skipping process")

            End If

            ' This section is also reached when the backup settings are missing. BackupCanceled is
            ' still False in that case, so a configured action can still run.
            Log_Message("Normal", "After-Backup Action")

            Log_Indent("+")

            If Not BackupCanceled Then

                If License_BackupAfterAction <> "" And License_BackupAfterAction <> "Nothing" Then

                    Log_Message("Normal", "Action: " + License_BackupAfterAction)

                    ' Non-servers always run the action. Servers run it only in a foreground
                    ' session, on a Sunday, or when the action is DailyRestart.
                    If Not Is_Server() Or (Is_Server() And Background_Session = False) Or (Is_Server() And Weekday(Now, vbSunday) = vbSunday) Or UCase(License_BackupAfterAction) = UCase("DailyRestart") Then

                        Log_Message("Normal", "Is Server: " & Is_Server())
                        Log_Message("Normal", "Background Session: " + CStr(Background_Session))
                        Log_Message("Normal", "Is Sunday: " + CStr(Weekday(Now, vbSunday) = vbSunday))

                        Request_Computer_Shutdown("After backup actions", License_BackupAfterAction)

                    Else

                        Log_Message("Normal", "No after backup action required")

                    End If

                Else

                    Log_Message("Normal", "No after backup action configured")

                End If

                ' The helper is prepared whenever the backup was not declined, even if no action
                ' is configured.
                Prepare_Helper("AfterBackup")

            Else

                Log_Message("Normal", "Cancelled by user. No action required")

            End If

            Log_Indent("-")

        Else

            ' Without a license, only an error is logged; the final Log_Indent still balances the
            ' indent opened at the start.
            Log_Error_Message(System_Name & " " & Get_Text("Backup will not run as the license is mising"), 0, 0)

        End If

        Log_Indent("-")

    End Sub

End Module
