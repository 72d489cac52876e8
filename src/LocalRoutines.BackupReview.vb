' Holds the backup upkeep and review routines. They share the global process name, licence
' settings and history and process logs, and they pair every Log_Indent("+") with a
' Log_Indent("-") so nested log output stays aligned. Old numbered backup folders are deleted, and
' a backup folder counts as valid only if its RoboCopy log shows a finish marker. The review reads
' the history log for the latest internal backup, warns when it is missing or too old, and can
' start a FullBackup helper. It also checks the FullBackup process log, while package removal
' uninstalls the licensed list and prunes it.
Partial Module LocalRoutines

#Region "Housekeeping Functions"
    Public Sub Housekeeping_Backup_Folders(Aux_Backup_Folder, Aux_Prefix, Aux_Start)
        Log_Message("Normal", "Housekeeping: " & Aux_Backup_Folder & " - " & Aux_Prefix & " - " & Aux_Start)
        Log_Indent("+")
        ' The range is inclusive, so eleven slots are cleared; with start 3 and prefix "bk", the
        ' folders BK3 to BK13 and BK3Temp to BK13Temp are deleted if present.
        For i = Aux_Start To Aux_Start + 10
            If Folder_Exists(Aux_Backup_Folder & "\" & UCase(Aux_Prefix) & i) Then
                Delete_Folder(Aux_Backup_Folder & "\" & UCase(Aux_Prefix) & i)
            End If
            If Folder_Exists(Aux_Backup_Folder & "\" & UCase(Aux_Prefix) & i & "Temp") Then
                Delete_Folder(Aux_Backup_Folder & "\" & UCase(Aux_Prefix) & i & "Temp")
            End If
        Next
        Log_Indent("-")
    End Sub

    Public Function Valid_Backup(Aux_Backup_Folder)
        Log_Message("Debug", "Valid_Backup: " & Aux_Backup_Folder)
        Log_Indent("+")
        Dim Aux_Backup_Validated = True
        Dim Aux_Error_Description = ""
        If File_Exists(Aux_Backup_Folder & "\" & "RoboCopy.LOG") Then
            ' The log counts as complete if either finish marker appears, "Ended :" or
            ' "Finalizado:"; it fails only when both searches return 0.
            If Found_Text_On_File(Aux_Backup_Folder & "\" & "RoboCopy.LOG", "Ended :") = 0 And Found_Text_On_File(Aux_Backup_Folder & "\" & "RoboCopy.LOG", "Finalizado:") = 0 Then
                Aux_Error_Description = "Incomplete log file: " & Aux_Backup_Folder & "\" & "RoboCopy.LOG"
                Aux_Backup_Validated = False
                Append_To_Log(Aux_Backup_Folder & "\" & "RoboCopy.LOG", "")
            Else
                Log_Message("Debug", "Log file validated: " & Aux_Backup_Folder & "\" & "RoboCopy.LOG")
            End If
        Else
            ' A missing log also fails validation, so a folder with no RoboCopy.LOG is never
            ' reported as valid.
            Aux_Error_Description = "Can not find proper log in backup folder: " & Aux_Backup_Folder
            Aux_Backup_Validated = False
        End If
        If Not Aux_Backup_Validated Then
            Log_Error_Message(Get_Text("Backup was not successful") & ": " & Aux_Error_Description)
        End If
        Log_Message("Debug", "Is_Valid_Backup: " & Aux_Backup_Folder & " - " & Aux_Backup_Validated)
        Log_Indent("-")
        Return Aux_Backup_Validated
    End Function
#End Region

#Region "Review functions"
    Public Sub Review_Backups()
        ' Skipped entirely when running as the FullBackup process; otherwise the bar advances five
        ' times when licensed and twice when not.
        If Process_Name <> "FullBackup" Then
            Advance_ProgressBar(1)
            Log_Separator()
            Detail_Feedback(Get_Text("Reviewing Backups"))
            Log_Indent("+")
            If Is_Licensed Then
                Advance_ProgressBar(1)
                Review_Internal_Backups()
                Advance_ProgressBar(1)
                Advance_ProgressBar(1)
                Review_Synology_Data_Replicator_Backups()
            Else
                Log_Message("Normal", "Not licensed. Skipping process")
            End If
            Advance_ProgressBar(1)
            Log_Indent("-")
        End If
    End Sub

    Public Sub Review_Internal_Backups()
        Log_Message("Normal", "Reviewing internal backups")
        Log_Indent("+")
            Dim Aux_Last_Backup = ""
            ' These defaults survive when no history entry matches: the last backup stays empty
            ' and its age stays 1000 days.
            Dim Aux_Last_Backup_Date = Not_Found_Date
            Dim Aux_Last_Backup_Age = 1000
            Dim Aux_Last_Backup_Target = ""
            Dim Aux_Backup_Target_History = ""
            ' History is read only when the licence names a backup target or source; otherwise the
            ' review just logs that it is not required.
            If License_BackupTarget <> "" Or License_BackupSource <> "" Then
                Dim Aux_Line
                Dim Aux_Line_Date
                Dim Aux_History_File
                Log_Message("Normal", "History")
                Log_Indent("+")
                If File_Exists(History_Log) Then
                    Aux_History_File = Aux_FSO.OpenTextFile(History_Log, 1, True, Is_Unicode(History_Log))
                    Do Until Aux_History_File.AtEndOfStream = True
                        Aux_Line = Aux_History_File.ReadLine
                        ' Every matching line overwrites the previous values, so the last match in
                        ' file order wins, not the latest date.
                        If InStr(Aux_Line, "Internal Backup:") Then
                            Try
                                ' The line is expected to start with eight digits in year, month,
                                ' day order; characters 5–6 select the month name and 7–8 the day,
                                ' and CDate parses the result as "MonthName dd, yyyy".
                                Aux_Line_Date = CInt(Microsoft.VisualBasic.Left(Aux_Line, 8))
                                Aux_Line_Date = CDate(MonthName(CInt(Microsoft.VisualBasic.Mid(Aux_Line_Date, 5, 2))) & Microsoft.VisualBasic.Mid(Aux_Line_Date, 7, 2) & ", " & Microsoft.VisualBasic.Left(Aux_Line_Date, 4))
                            Catch
                                ' Any parse failure dates the entry 1000 days back, which makes
                                ' its age about 1000 and triggers the staleness warning below.
                                Aux_Line_Date = DateAdd(DateInterval.Day, -1000, Now)
                            End Try
                            ' The marker is 16 characters, so +17 skips it and one following
                            ' character; at most 1000 characters are kept and then trimmed.
                            Aux_Line = Trim(Mid(Aux_Line, InStrRev(Aux_Line, "Internal Backup:") + 17, 1000))
                            Aux_Last_Backup = Aux_Line
                            Aux_Last_Backup_Date = Aux_Line_Date
                            Aux_Last_Backup_Age = DateDiff("d", Aux_Last_Backup_Date, Now())
                            Aux_Last_Backup_Target = Aux_Last_Backup
                            ' Only entries containing "(" yield a target; the target is the
                            ' trimmed text before the first "(".
                            If InStr(Aux_Last_Backup, "(") Then
                                Aux_Last_Backup_Target = Microsoft.VisualBasic.Left(Aux_Last_Backup_Target, InStr(Aux_Last_Backup_Target, "(") - 1)
                                Aux_Last_Backup_Target = Trim(Aux_Last_Backup_Target)
                                ' Removing the target and then appending it keeps each target
                                ' once, with the latest last; with history "X;Y" and target X, it
                                ' becomes ";Y;" plus ";X", and Clean_List is applied to that
                                ' string.
                                Aux_Backup_Target_History = Replace(";" & Aux_Backup_Target_History & ";", ";" & Aux_Last_Backup_Target & ";", ";")
                                Aux_Backup_Target_History = Aux_Backup_Target_History & ";" & Aux_Last_Backup_Target
                                Aux_Backup_Target_History = Clean_List(Aux_Backup_Target_History, ";")
                                Log_Message("Normal", Aux_Last_Backup_Date & " - " & Aux_Last_Backup & " - " & Aux_Last_Backup_Target & " - " & Aux_Backup_Target_History)
                            End If
                        End If
                    Loop
                    Aux_History_File.Close()
                    Log_Message("Normal", "Most recent internal backup")
                    Log_Indent("+")
                    Log_Message("Normal", "Last Backup: " & Aux_Last_Backup)
                    Log_Message("Normal", "Last Backup Date: " & Aux_Last_Backup_Date)
                    Log_Message("Normal", "Last Backup Age: " & Aux_Last_Backup_Age)
                    Log_Message("Normal", "Last Backup Target: " & Aux_Last_Backup_Target)
                    ' A FullBackup run records the target history in the history log; any other
                    ' run only writes it to the process log.
                    If Process_Name <> "FullBackup" Then
                        Log_Message("Normal", "Backup Target History: " & Aux_Backup_Target_History)
                    Else
                        Add_History_Log("System", "Backup Target History: " & Aux_Backup_Target_History)
                    End If
                    Log_Indent("-")
                End If
                Log_Indent("-")
                ' Warnings and the helper launch apply only outside the FullBackup process.
                If Process_Name <> "FullBackup" Then
                    Dim Aux_Backup_Warning_Raised = False
                    If License_BackupWarning <> "" Then
                        If Aux_Last_Backup = "" Then
                            Log_Error_Message(Get_Text("You should consider running a backup") & ". " & Get_Text("There is no backup on record"), 5, 20)
                            Aux_Backup_Warning_Raised = True
                        ElseIf Aux_Last_Backup_Age > License_BackupWarning Then
                            Log_Error_Message(Get_Text("You should consider running a backup") & ". " & Get_Text("Last backup") & ": " & Aux_Last_Backup_Date, 5, 20)
                            Aux_Backup_Warning_Raised = True
                        End If
                    End If
                    ' FullBackup is prepared automatically only if a warning was raised, the last
                    ' target folder exists, the requested function is Idle in any case and the
                    ' machine is not a server.
                    If Aux_Backup_Warning_Raised Then
                        If Folder_Exists(Aux_Last_Backup_Target) Then
                            If UCase(Requested_Function) = UCase("Idle") Then
                                If Not Is_Server() Then
                                    Prepare_Helper("FullBackup")
                                End If
                            End If
                        End If
                    End If
                    ' The FullBackup process log path is Process_Log_Path with "Main" replaced by
                    ' "FullBackup". Its failure text is checked before its success marker, so a
                    ' log containing both is still reported as failed.
                    If File_Exists(Replace(Process_Log_Path, "Main", "FullBackup")) Then
                        If Found_Text_On_File(Replace(Process_Log_Path, "Main", "FullBackup"), Get_Text("Backup was not successful")) > 0 Then
                            Log_Error_Message(Get_Text("Errors in the last internal backup process. Execute a backup as soon as possible"), 5, 20)
                        Else
                            If Found_Text_On_File(Replace(Process_Log_Path, "Main", "FullBackup"), "Process completed successfully") = 0 Then
                                Log_Error_Message(Get_Text("Incomplete last internal backup process. Execute a backup as soon as possible"), 5, 20)
                            Else
                                Log_Message("Normal", "No problems found in the last internal backup process")
                            End If
                        End If
                    Else
                        Log_Error_Message(Get_Text("Could not find any internal backup log. Execute a backup as soon as possible"), 5, 20)
                    End If
                End If
            Else
                Log_Message("Normal", "Not required")
            End If
        Log_Indent("-")
    End Sub
#End Region

#Region "History"
    Public Sub History_Process()
        Log_Separator()
        Log_Message("Normal", "History")
        Log_Indent("+")
        Custom_Message("Show History", "ShowHistory", 0, True)
        Log_Indent("-")
        ' After the history is shown, control returns to the main process.
        Main_Process
    End Sub
#End Region

#Region "Unsupported software"
    Public Sub Remove_Unneeded_Packages()
        Log_Separator()
        Detail_Feedback(Get_Text("Removing Unneeded Packages"))
        Log_Indent("+")
        If Is_Licensed Then
            Dim Aux_Current
            Dim Aux_Other_Registration_Names
            Dim Aux_Registration_Exceptions
            Dim Aux_Install_File
            Dim Aux_Temp
            Aux_Temp = License_PackagesToRemove
            Log_Message("Debug", "License_PackagesToRemove: " & Aux_Temp)
            ' The list is split once from the snapshot in Aux_Temp, so entries Manage_List removes
            ' from License_PackagesToRemove do not change this loop.
            For Each Aux_Current In Split_List(Aux_Temp, ";")
                ' The match is a case-insensitive substring test against the installed-packages
                ' text, so a name can also match inside a longer package name.
                If InStr(UCase(Installed_Packages_Contents), UCase(Aux_Current)) Then
                    Log_Message("Debug", Aux_Current)
                    Log_Indent("+")
                    ' Names of two characters or fewer are rejected and logged as errors; they
                    ' stay in the list.
                    If Len(Aux_Current) > 2 Then
                        Aux_Other_Registration_Names = Get_Package_Definition_Value(Aux_Current, "Other_Registration_Names", "")
                        Aux_Registration_Exceptions = Get_Package_Definition_Value(Aux_Current, "Registration_Exceptions", "")
                        Aux_Install_File = Get_Package_Definition_Value(Aux_Current, "Install_File", "")
                        If Standard_Uninstall(Aux_Current, Aux_Other_Registration_Names, Aux_Registration_Exceptions, Aux_Install_File) Then
                            ' A package leaves the list only after Standard_Uninstall reports
                            ' success, so failed uninstalls are retried on a later run.
                            Manage_List("License_PackagesToRemove", License_PackagesToRemove, "Remove", Aux_Current)
                        End If
                    Else
                        Log_Error_Message("Remove_Unneeded_Packages: The package name is too short - " & Aux_Current)
                    End If
                    Log_Indent("-")
                Else
                    ' Packages not found among the installed ones are dropped from the list
                    ' without any uninstall attempt.
                    Manage_List("License_PackagesToRemove", License_PackagesToRemove, "Remove", Aux_Current)
                End If
            Next
        Else
            Log_Message("Normal", "Not licensed. Skipping process")
        End If
        Advance_ProgressBar(1)
        Log_Indent("-")
    End Sub
#End Region

End Module
