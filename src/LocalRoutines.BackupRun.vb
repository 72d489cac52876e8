Partial Module LocalRoutines
#Region "Local Subs and Functions"

    Function Get_List_Item(Aux_List, Aux_Search)
        'Looks for the relevant string from a list, returns it if found
        Dim Aux_Value
        Get_List_Item = ""
        For Each Aux_Value In Split_List(Aux_List, ";")
            ' The loop does not stop at a match, so when several entries contain the search text
            ' the last one wins. The match is a case-insensitive substring test.
            If InStr(UCase(Aux_Value), UCase(Aux_Search)) Then Get_List_Item = Aux_Value
        Next
    End Function

    Function Run_Backup_On_Target(Aux_Target_Drive, Aux_Single_Backup_Size)
        'This routine runs a backup or all sources based on one target
        'NOTE: If routine gets interrupted, "All_OK" stay "False" and Old folder is not renamed
        Dim Aux_Target_Drive_Keep_Count, Aux_Target_Folder, Aux_Backups_To_Keep, Aux_Source, Aux_Backup_Size, Aux_Backup_Speed, Aux_Backup_Start_Time, All_OK
        Run_Backup_On_Target = False
        All_OK = False
        ' A target written as "E:#3" carries its own keep count: drive "E:", count "3". Without
        ' "#" the count is empty.
        If InStr(Aux_Target_Drive, "#") Then
            Aux_Target_Drive_Keep_Count = Split(Aux_Target_Drive, "#")(1)
            Aux_Target_Drive = Split(Aux_Target_Drive, "#")(0)
        Else
            Aux_Target_Drive_Keep_Count = ""
        End If
        Detail_Feedback("Performing backup on target drive: " & Aux_Target_Drive)
        Log_Indent("+")
        Log_Message("Normal", "Force number of backups: " & Aux_Target_Drive_Keep_Count)
        Aux_Target_Folder = Identify_Root_Backup_Folder(Aux_Target_Drive, True)
        If Aux_Target_Folder <> "" Then
            Aux_Backups_To_Keep = Backups_To_Keep(Aux_Target_Drive, Aux_Target_Folder, Aux_Single_Backup_Size, Aux_Target_Drive_Keep_Count)
            ' A keep count of zero or less means the drive lacks room, so nothing is copied.
            If Aux_Backups_To_Keep > 0 Then
                'Added routine to report all other existing backups on target folder
                Report_Existing_Backups(Aux_Target_Folder)
                Backup_Target_Folder = Identify_Target_Backup_Folder(Aux_Target_Folder, Aux_Backups_To_Keep)
                If Backup_Target_Folder <> "" Then
                    'Loop trough all backup sources and run backup based on target drive/folder
                    Aux_Backup_Size = 0
                    Aux_Backup_Speed = 0
                    ' All_OK starts True before the loop, and any failing source sets it False
                    ' through ByRef. Every source is still attempted after a failure.
                    All_OK = True
                    Aux_Backup_Start_Time = Now
                    For Each Aux_Source In Split_List(License_BackupSource, ";")
                        Run_Backup_On_Target_For_Source(Aux_Source, Aux_Target_Drive, Backup_Target_Folder, Aux_Backup_Size, All_OK)
                    Next
                    Log_Message("Normal", "Processing backup results for target: " & Backup_Target_Folder)
                    Log_Indent("+")
                    If All_OK Then
                        ' The start-time variable is reused to hold elapsed seconds. The +1 keeps
                        ' the next division from dividing by zero when a run takes under one
                        ' second.
                        Aux_Backup_Start_Time = DateDiff("s", Aux_Backup_Start_Time, Now) + 1
                        Aux_Backup_Speed = Format_Size(Aux_Backup_Size / Aux_Backup_Start_Time * 60)
                        Add_History_Log("System", "Internal Backup: " & Aux_Target_Drive & " (" & Right(Backup_Target_Folder, 2) & ") - " & _
                                        Format_Size(Aux_Backup_Size) & " - " & Format_Time(Aux_Backup_Start_Time) & " - " & Aux_Backup_Speed & "/Minute" & " - " & _
                                        Requested_Function & " - Background:" & Background_Session)
                        ' The folder time stamp is only set when every source succeeded.
                        Set_Folder_Time_Stamp(Backup_Target_Folder)
                    Else
                        Log_Error_Message(Get_Text("Backup was not successful") & ". Target: " & Backup_Target_Folder, 0, 0)
                    End If
                    Log_Indent("-")
                    'Added routine to report all other existing backups on target folder to re-verify status after backup
                    Report_Existing_Backups(Aux_Target_Folder)
                Else
                    Log_Message("Normal", "No obsolete backup folder to replace found. Skipping process")
                End If
            Else
                Log_Message("Normal", "Not enough space on target drive. Skipping process")
            End If
        Else
            Log_Message("Normal", "Could not identify root backup target folder. Skipping process")
        End If
        ' All_OK stays False whenever an earlier check skips the backup.
        Run_Backup_On_Target = All_OK
        Log_Indent("-")
    End Function

    Sub Run_Backup_On_Target_For_Source(Aux_Source, Aux_Target_Drive, Aux_Target_Folder, ByRef Aux_Total_Size, ByRef All_OK)
        'This routine runs a backup of one source based on one target
        'NOTE: If the backup fails, "All_OK" is set to "False"
        Dim Aux_Target_Aux_Folder, Aux_Clean_Source_Folder, Aux_Size, Aux_Size_Unit, Aux_Time, Aux_Throughput, Aux_Exclude_File_Types, Aux_Exclude_Folders, Aux_Folder_Object
        Detail_Feedback(Get_Text("Backing up") & " " & Trim(Aux_Source) & " " & Get_Text("to") & " " & Aux_Target_Drive & " (" & Right(Aux_Target_Folder, 2) & ")")
        Log_Indent("+")
        Advance_ProgressBar(5)
        'Auxiliary routine used to "clean up" the target backup folder from special characters before calling backup routine.
        Aux_Clean_Source_Folder = Trim(Replace(Replace(Replace(Replace(Aux_Source, ":", ""), "\", "_"), "/", "_"), " ", ""))
        'Create temp folder to host backup results
        Aux_Target_Aux_Folder = Aux_Target_Folder & "\" & Aux_Clean_Source_Folder
        Create_Folder(Aux_Target_Aux_Folder)
        'Delete previously generared temp robocopy results file
        Delete_File(Temp_Folder & "\*.LOG")
        'Exclude .oracle_jre_usage folder
        'Special for VMware, exclude all Tracing folders
        'Special for user folders, exclude Android, App, AppData and Apple
        Aux_Exclude_File_Types = """*.tmp"" ""*.old"" ""*.bak"" ""NTUser.*"" ""*.ost"""
        Aux_Exclude_Folders = ""
        ' Profile exclusions apply only when the source is exactly C:\Users, in any case. Each
        ' profile folder found there gets its own /xd entries.
        If UCase(Aux_Source) = UCase("C:\Users") Then
            Log_Message("Normal", "Preparing exclusions")
            Log_Indent("+")
            Aux_Exclude_Folders = ""
            For Each Aux_Folder_Object In Aux_FSO.GetFolder("C:\Users").Subfolders
                Aux_Exclude_Folders = Aux_Exclude_Folders & " " & Backup_Exclude_Folder(Aux_Folder_Object.Path & "\.oracle_jre_usage", Aux_Source, Aux_Target_Aux_Folder)
                Aux_Exclude_Folders = Aux_Exclude_Folders & " " & Backup_Exclude_Folder(Aux_Folder_Object.Path & "\Tracing", Aux_Source, Aux_Target_Aux_Folder)
                Aux_Exclude_Folders = Aux_Exclude_Folders & " " & Backup_Exclude_Folder(Aux_Folder_Object.Path & "\.android", Aux_Source, Aux_Target_Aux_Folder)
                Aux_Exclude_Folders = Aux_Exclude_Folders & " " & Backup_Exclude_Folder(Aux_Folder_Object.Path & "\AppData", Aux_Source, Aux_Target_Aux_Folder)
                Aux_Exclude_Folders = Aux_Exclude_Folders & " " & Backup_Exclude_Folder(Aux_Folder_Object.Path & "\Application Data", Aux_Source, Aux_Target_Aux_Folder)
                Aux_Exclude_Folders = Aux_Exclude_Folders & " " & Backup_Exclude_Folder(Aux_Folder_Object.Path & "\Apple", Aux_Source, Aux_Target_Aux_Folder)
            Next
            Aux_Exclude_Folders = Trim(Aux_Exclude_Folders)
            Log_Message("Normal", "Folder exclusions: " & Aux_Exclude_Folders)
            Aux_Exclude_Folders = " /xd " & Aux_Exclude_Folders
            Log_Indent("-")
        End If
        ' /nfl: No file-level logging (file_names only)
        ' /np: No Progress
        ' /ndl: No directory-level logging (dir path/names only)
        ' /nc: No file Class
        ' /ns: No file Size
        ' /r#: Number of retries on Failed copies; default is One Million
        ' /xj: Excludes junction points, which are normally included by default
        ' /xf <file>[ ...]: Excludes files matching given names/paths/wildcards
        ' /mir: Mirror a source directory tree (a.k.a. /e + /purge)
        Log_Message("Normal", Get_Text("Running backup now"))
        ' Old logs are removed first so the size, time and speed read below can only come from
        ' this run's log.
        Delete_File(Aux_Target_Aux_Folder & "\RoboCopy.LOG")
        Delete_File(Temp_Folder & "\RoboCopy.LOG")
        Delete_File(Home_Folder & "\RoboCopy.LOG")
        ' /r:0 /w:0 means no retries and no waits on a locked file. /mir deletes target files that
        ' are no longer in the source.
        Launch_External_Command(RoboCopy_Path, """" & Aux_Source & """ """ & Aux_Target_Aux_Folder & """ *.* /e /r:0 /w:0 /nfl /xj /xf " & Aux_Exclude_File_Types & _
            Aux_Exclude_Folders & " /tee /mir /Log:" & """" & Aux_Target_Aux_Folder & "\RoboCopy.LOG" & """", False, True, False)
        If Valid_Backup(Aux_Target_Aux_Folder) Then
            'Backup was performed successfully.
            'Verifying Aux_size
            Aux_Size = 0
            Aux_Size_Unit = ""
            Try
                Aux_Size = Read_Value_From_Log(Aux_Target_Aux_Folder & "\RoboCopy.LOG", "Bytes : ", "Last", "After")
                Aux_Size = Trim(Aux_Size)
                If Aux_Size = "" Then
                    ' Falls back to labels without the space before the colon, and to Spanish
                    ' labels further down, so logs in other formats or languages still parse.
                    Aux_Size = Read_Value_From_Log(Aux_Target_Aux_Folder & "\RoboCopy.LOG", "Bytes: ", "Last", "After")
                    Aux_Size = Trim(Aux_Size)
                End If
                ' Collapses space runs of up to six so the number and unit split at index 0 and 1.
                ' For example "12.5   g" becomes "12.5 g".
                Aux_Size = Replace(Replace(Replace(Aux_Size, "    ", "   "), "   ", "  "), "  ", " ")
                Aux_Size_Unit = Split(Aux_Size, " ")(1)
                Aux_Size = Split(Aux_Size, " ")(0)
                Log_Message("Debug", "Aux_Size: " & Aux_Size)
                Log_Message("Debug", "Aux_Size_Unit: " & Aux_Size_Unit)
                ' Unit letters are lowercase. A value with no unit letter is left as plain bytes.
                ' For example "1.5 g" gives 1.5 * 1073741824 = 1610612736.
                If Aux_Size_Unit = "t" Then Aux_Size = Aux_Size * Aux_Tb Else _
                   If Aux_Size_Unit = "g" Then Aux_Size = Aux_Size * Aux_Gb Else _
                   If Aux_Size_Unit = "m" Then Aux_Size = Aux_Size * Aux_Mb Else _
                   If Aux_Size_Unit = "k" Then Aux_Size = Aux_Size * Aux_Kb
            Catch
                ' Any parse failure, such as a value with no unit so index 1 does not exist,
                ' counts as 0 bytes. The source still counts as successful.
                Aux_Size = 0
            End Try
            Log_Message("Debug", "Size: " & Aux_Size)
            'Verifying TIME
            Aux_Time = ""
            Try
                Aux_Time = Read_Value_From_Log(Aux_Target_Aux_Folder & "\RoboCopy.LOG", "Times : ", "Last", "After")
                Aux_Time = Trim(Aux_Time)
                If Aux_Time = "" Then
                    Aux_Time = Read_Value_From_Log(Aux_Target_Aux_Folder & "\RoboCopy.LOG", "Tiempo: ", "Last", "After")
                    Aux_Time = Trim(Aux_Time)
                End If
                Aux_Time = Replace(Replace(Replace(Aux_Time, "    ", "   "), "   ", "  "), "  ", " ")
                Aux_Time = Split(Aux_Time, " ")(0)
            Catch
                Aux_Time = ""
            End Try
            Log_Message("Debug", "Time: " & Aux_Time)
            'Verifying Throughput
            Aux_Throughput = ""
            Try
                Aux_Throughput = Read_Value_From_Log(Aux_Target_Aux_Folder & "\RoboCopy.LOG", "Speed : ", "Last", "After")
                ' Colons are stripped so only the speed figures remain.
                Aux_Throughput = Trim(Replace(Aux_Throughput, ":", ""))
                If Aux_Throughput = "" Then
                    Aux_Throughput = Read_Value_From_Log(Aux_Target_Aux_Folder & "\RoboCopy.LOG", "Velocidad: ", "Last", "After")
                    Aux_Throughput = Trim(Replace(Aux_Throughput, ":", ""))
                End If
            Catch
                Aux_Throughput = ""
            End Try
            Log_Message("Debug", "Throughput: " & Aux_Throughput)
            ' The total comes back to the caller through ByRef and is summed across all sources of
            ' this target.
            Aux_Total_Size = Aux_Total_Size + Aux_Size
            Log_Message("Normal", "Source " & Trim(Aux_Source) & " - Target: " & Aux_Target_Aux_Folder & " - " & Format_Size(Aux_Size) & " - Time " & _
                                  Aux_Time & " - " & Aux_Throughput)
            'Verify if Outlook PST file has changed and backup again when necessary
            Verify_Outlook_PST_Backup(Aux_Source, Aux_Target_Aux_Folder)
        Else
            Log_Error_Message(Get_Text("Backup was Not successful") & ": Source: " & Trim(Aux_Source) & " - " & "Target: " & Aux_Target_Aux_Folder, 0, 0)
            ' Only this branch changes All_OK, and it only ever sets it to False.
            All_OK = False
        End If
        Log_Indent("-")
    End Sub

#End Region

End Module
