' Runs Schtasks.EXE through the command processor to dump scheduled tasks into a temporary text
' file, then parses that table to log each task name, report unseen ones and set the
' Scheduled_System_Task_* flags for tasks whose names contain System_Name followed by an
' underscore. Report_Scheduled_Tasks calls Dump_Scheduled_Tasks first and reads only what it left
' on disk. If Schtasks.EXE is absent or no dump file exists, all four flags are set True.
' History_Log_Housekeeping separately rewrites the history log by copying kept lines to a "New"
' file, deleting the original and renaming the copy.
Partial Module GlobalRoutines

    '---------------------------------------------------------------------------------------------------------------
    Public Sub Report_Scheduled_Tasks()
        Log_Separator()
        Detail_Feedback("Scheduled Tasks")
        Log_Indent("+")

        Advance_ProgressBar(1)

        Dim Aux_File As Object
        Dim Aux_Line As Object
        Dim Aux_Task_Name As Object
        Dim Aux_Task_Counter As Object = 0
        Dim Aux_File_Path As Object = Temp_Folder & "\Schtasks.TXT"
        Dim FirstSectionCompleted As Object
        Dim IgnoreRestOfAuxFileSection As Object

        ' Below version 6.0 the first section counts as already passed, so rows are read from the
        ' start and the first line containing ": \" ends parsing. Otherwise lines are skipped
        ' until the first ": \" line, and rows are read until the next one.
        If Is_Lower_Version(OS_Version_Number, "6.0") Then
            FirstSectionCompleted = True
            IgnoreRestOfAuxFileSection = False
        Else
            FirstSectionCompleted = False
            IgnoreRestOfAuxFileSection = False
        End If

        If File_Exists(OS_System_Folder_Current & "\Schtasks.EXE") Then
            Dump_Scheduled_Tasks(Aux_File_Path)

            '[INI] If the file is not empty...
            If File_Exists(Aux_File_Path) Then
                Aux_File = Aux_FSO.OpenTextFile(Aux_File_Path, 1, True, Is_Unicode(Aux_File_Path))

                Do While Aux_File.AtEndOfStream <> True
                    Aux_Line = Aux_File.ReadLine
                    If Not IgnoreRestOfAuxFileSection Then
                        If Not FirstSectionCompleted Then
                            If InStr(Aux_Line, ": \") Then FirstSectionCompleted = True
                        Else
                            If InStr(Aux_Line, ": \") Then
                                IgnoreRestOfAuxFileSection = True
                            Else
                                ' The name is the first 40 characters, unless the first 12 trimmed
                                ' and uppercased equal Computer_Name. In that case the name is
                                ' taken as 40 characters starting at position 18 instead.
                                Aux_Task_Name = Left(Aux_Line, 40)
                                If UCase(Trim(Left(Aux_Task_Name, 12))) = Computer_Name Then
                                    Aux_Task_Name = Trim(Mid(Aux_Line, 18, 40))
                                End If

                                ' Rejects blank names, header rows containing "TaskName",
                                ' separator rows of "=" signs, a lone "t", and any name containing
                                ' a backslash.
                                If Aux_Task_Name <> "" And InStr(UCase(Aux_Task_Name), UCase("TaskName")) = 0 And Aux_Task_Name <> "t" And InStr(Aux_Task_Name, "\") = 0 And InStr(UCase(Aux_Task_Name), UCase("===========")) = 0 Then
                                    Aux_Task_Counter += 1
                                    Log_Message("Normal", Aux_Task_Name)

                                    ' Only lines that do not mention System_Name anywhere are
                                    ' passed to Is_Newly_Detected.
                                    If InStr(UCase(Aux_Line), UCase(System_Name)) = 0 Then Is_Newly_Detected(Aux_Task_Name, Get_Text("New task detected") & ": " & Aux_Task_Name, "Scheduled Tasks", "")

                                    ' Unlike the four checks inside, this test does not uppercase
                                    ' either side before searching.
                                    If InStr(Aux_Task_Name, System_Name & "_") Then
                                        If InStr(UCase(Aux_Task_Name), UCase(System_Name & "_Download")) Then Scheduled_System_Task_Download = True
                                        If InStr(UCase(Aux_Task_Name), UCase(System_Name & "_FullBackup")) Then Scheduled_System_Task_FullBackup = True
                                        If InStr(UCase(Aux_Task_Name), UCase(System_Name & "_Idle")) Then Scheduled_System_Task_Idle = True
                                        If InStr(UCase(Aux_Task_Name), UCase(System_Name & "_Startup")) Then Scheduled_System_Task_Startup = True

                                        ' A start failure is matched in English or in Spanish
                                        ' anywhere in the line.
                                        If InStr(UCase(Aux_Line), UCase("Could not start")) <> 0 Or InStr(UCase(Aux_Line), UCase("No se pudo ini")) <> 0 Then
                                            Log_Message("Normal", "Forcing auto update: " & Aux_Line)
                                            ' The reason passed on is the 25 characters starting
                                            ' at position 17 of the line, trimmed.
                                            Force_Auto_Update("Scheduled system task could not start: " & Trim(Mid(Aux_Line, 17, 25)), True, False)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Loop

                Aux_File.Close()

                ' The dump is removed after reading, so each run parses a fresh one.
                Delete_File(Aux_File_Path)
            Else
                Log_Error_Message("Schtasks.EXE failed to report scheduled tasks", 0, 0)
                ' With no readable dump, all four system tasks are treated as present.
                Scheduled_System_Task_Download = True
                Scheduled_System_Task_FullBackup = True
                Scheduled_System_Task_Idle = True
                Scheduled_System_Task_Startup = True
            End If
            '[END] If the file is not empty...
        Else
            Log_Error_Message("Schtasks.EXE is missing", 0, 0)
            Scheduled_System_Task_Download = True
            Scheduled_System_Task_FullBackup = True
            Scheduled_System_Task_Idle = True
            Scheduled_System_Task_Startup = True
        End If

        If Aux_Task_Counter > 0 Then Log_Message("Normal", "Tasks found: " & Aux_Task_Counter)

        Log_Indent("-")
    End Sub
    '>>>>> REPORT_SCHEDULED_TASKS

    '---------------------------------------------------------------------------------------------------------------
    Public Sub Dump_Scheduled_Tasks(ByVal Aux_File_Path As Object)
        ' The verbose table is written first. The 15-second pause comes before its size is
        ' checked.
        Launch_External_Command(Command_Processor, " /C Schtasks.EXE /QUERY /FO TABLE /V > " & Chr(34) & Aux_File_Path & Chr(34), True, False, False)
        Pause_Execution(15)

        If File_Exists(Aux_File_Path) Then
            ' An empty verbose dump is deleted and replaced by the plain table without /V.
            If Aux_FSO.GetFile(Aux_File_Path).Size = 0 Then
                Delete_File(Aux_File_Path)
                Launch_External_Command(Command_Processor, " /C Schtasks.EXE /QUERY /FO TABLE > " & Chr(34) & Aux_File_Path & Chr(34), True, True, False)
            End If
        End If

        ' If no file exists at all, one more plain-table attempt is made before an error is
        ' logged.
        If Not File_Exists(Aux_File_Path) Then
            Launch_External_Command(Command_Processor, " /C Schtasks.EXE /QUERY /FO TABLE > " & Chr(34) & Aux_File_Path & Chr(34), True, True, False)
        End If

        If Not File_Exists(Aux_File_Path) Then Log_Error_Message("Not possible to report scheduled tasks", 0, 0)
    End Sub

    '---------------------------------------------------------------------------------------------------------------
    Public Sub History_Log_Housekeeping()
        Dim Aux_File As Object
        Dim Aux_New_File As Object
        Dim Aux_Previous_Lines As Object = ""
        Dim Aux_Line As Object
        Dim Aux_Line_Date As Object
        Dim Keep_Line As Object
        Dim Log_Size As Object

        Log_Message("Normal", "History log housekeeping")
        Log_Indent("+")

        '[INI] Keep growth in check...
        Log_Message("Debug", "History log: " & History_Log)
        If File_Exists(History_Log) Then
            With Aux_FSO.GetFile(History_Log)
                Log_Size = .Size
                Log_Message("Debug", "Log size: " & Log_Size)
            End With

            ' The new file is opened for writing with the same Unicode setting detected for the
            ' original.
            Aux_File = Aux_FSO.OpenTextFile(History_Log, 1, True, Is_Unicode(History_Log))
            Aux_New_File = Aux_FSO.OpenTextFile(History_Log & "New", 2, True, Is_Unicode(History_Log))

            Do While Aux_File.AtEndOfStream <> True
                Aux_Line = Aux_File.ReadLine
                Keep_Line = False

                Try
                    ' The first 8 characters are read as a number in year, month, day order.
                    ' Characters 5-6 give the month name, 7-8 the day and 1-4 the year, which
                    ' CDate then parses. Any failure sets the date to 1000 days ago, so the line
                    ' is treated as old.
                    Aux_Line_Date = CInt(Left(Aux_Line, 8))
                    Aux_Line_Date = CDate(MonthName(CInt(Mid(Aux_Line_Date, 5, 2))) & Mid(Aux_Line_Date, 7, 2) & ", " & Left(Aux_Line_Date, 4))
                Catch ex As Exception
                    Aux_Line_Date = DateAdd(DateInterval.Day, -1000, Now)
                End Try

                ' An ordinary line is kept if its text after the first 15 characters has not
                ' appeared before, or if it is newer than 30 days. Any ordinary line older than
                ' two years is dropped regardless, which includes unparseable lines, since 1000
                ' days exceeds two years.
                If InStr(Aux_Line, " - Error - ") = 0 And InStr(Aux_Line, " - System - ") = 0 Then
                    ' Aux_Previous_Lines holds every earlier line, kept or not, joined without
                    ' separators, so a line whose text after its first 15 characters appears
                    ' anywhere before counts as a repeat.
                    If InStr(Aux_Previous_Lines, Mid(Aux_Line, 16, 1000)) = 0 Then
                        Keep_Line = True
                    Else
                        If Aux_Line_Date > DateAdd(DateInterval.Day, -30, Now) Then
                            Keep_Line = True
                        Else
                            Keep_Line = False
                        End If
                    End If

                    If Aux_Line_Date < DateAdd(DateInterval.Year, -2, Now) Then Keep_Line = False
                Else
                    ' Error and System lines are kept by age only: 180 days for those containing
                    ' "Backup:", 15 days for the rest. Unparseable ones are therefore always
                    ' dropped.
                    If InStr(Aux_Line, "Backup:") Then
                        Keep_Line = Aux_Line_Date > DateAdd(DateInterval.Day, -180, Now)
                    Else
                        Keep_Line = Aux_Line_Date > DateAdd(DateInterval.Day, -15, Now)
                    End If
                End If

                ' Only lines with Keep_Line set are written to the new log, all others are dropped.
                If Keep_Line Then Aux_New_File.Writeline(Aux_Line)

                Aux_Previous_Lines = Aux_Previous_Lines & Aux_Line
            Loop

            ' Both files are closed before the original is deleted, so the delete and rename do
            ' not act on open files.
            Aux_New_File.Close()
            Aux_File.Close()

            Delete_File(History_Log)

            ' The rewritten copy is renamed through the FSO Name property to History_ plus
            ' Computer_Identifier and .LOG.
            Aux_FSO.GetFile(History_Log & "New").Name = "History_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG"
        End If
        '[END] Keep growth in check...

        Log_Indent("-")
    End Sub

End Module
