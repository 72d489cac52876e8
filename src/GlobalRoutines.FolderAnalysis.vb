' Holds folder and file helpers that shell out to the command processor, read the text it writes,
' and report through the shared logger with Log_Indent "+" and "-" pairs around each routine.
' Get_Size runs a Dir listing into a temp file and parses the byte total from it.
' Single_Folder_Analysis uses Get_Size and Get_Folder_Time_Stamp, then recurses into subfolders.
' Set_Folder_Time_Stamp writes the marker file that Get_Folder_Time_Stamp later reads. The launch
' helpers build a batch under Temp_Folder and either run it directly or through a one-shot
' scheduled task.
Partial Module GlobalRoutines

    Public Function Get_Size(Aux_Path As String, Aux_Recursive As Boolean) As Long

        Log_Message("Debug", "Get_Size: " & Aux_Path & " - " & Aux_Recursive)
        Log_Indent("+")

        Dim Aux_Result As Long = 0

        Dim Aux_File_Input
        ' Fixed temp file name, so it is deleted first to keep an old listing from being parsed if
        ' Dir fails to write a new one.
        Dim Aux_Result_File = Temp_Folder & "\GS.TXT"
        Dim Aux_Detailed_Info
        Dim Aux_Line = ""
        Dim Aux_Size = ""
        Delete_File(Aux_Result_File)

        If Aux_Recursive = True Then
            ' Quotes are stripped from the path before it is wrapped in new quotes, so a caller's
            ' quoting cannot break the command line.
            Launch_External_Command(Command_Processor, " /C Dir """ & Replace(Aux_Path, """", "") & """ /S > """ & Aux_Result_File & """", True, True, False)
        Else
            Launch_External_Command(Command_Processor, " /C Dir """ & Replace(Aux_Path, """", "") & """    > """ & Aux_Result_File & """", True, True, False)
        End If

        Try
            'Read line by line Information from FSO Command
            Aux_File_Input = Aux_FSO.OpenTextFile(Aux_Result_File, 1, True, Is_Unicode(Aux_Result_File))

            ' Keeps the last two non-empty lines, so after the loop Aux_Size holds the
            ' next-to-last one. For a Dir /S listing that is the file-count summary line above the
            ' final free-space line.
            Do Until Aux_File_Input.AtEndOfStream = True
                Aux_Detailed_Info = Trim(Aux_File_Input.ReadLine)
                If Aux_Detailed_Info <> "" Then
                    Aux_Size = Aux_Line
                    Aux_Line = Aux_Detailed_Info
                End If
            Loop
            Aux_File_Input.Close()

            If Aux_Size <> "" Then
                ' Parses a summary such as "12 File(s) 1,234,567 bytes": the text after ")" is
                ' "1,234,567 bytes", the first word is "1,234,567", and removing separators gives
                ' 1234567. A line like "12 archivos 1.234.567 bytes" takes the "archivos" branch
                ' and ends the same way.
                If InStr(Aux_Size, ")") <> 0 Then
                    Aux_Size = Trim(Mid(Aux_Size, InStr(Aux_Size, ")") + 1, 1000))
                End If
                If InStr(Aux_Size, "archivos") <> 0 Then
                    Aux_Size = Trim(Mid(Aux_Size, InStr(Aux_Size, "archivos") + 8, 1000))
                End If
                If InStr(Aux_Size, " ") <> 0 Then
                    Aux_Size = Trim(Left(Aux_Size, InStr(Aux_Size, " ")))
                End If
                Aux_Size = Replace(Aux_Size, ".", "")
                Aux_Size = Replace(Aux_Size, ",", "")
                ' Text that is not numeric makes CLng throw, and the Catch turns that into a size
                ' of 0.
                Aux_Result = CLng(Aux_Size)
            Else
                Aux_Result = 0
            End If

        Catch ex As Exception 'Catch error
            Aux_Result = 0
        End Try

        Delete_File(Aux_Result_File)

        Log_Message("Normal", "Get_Size: " & Aux_Path & " - " & Format_Size(Aux_Result))

        Log_Indent("-")
        Get_Size = Aux_Result

    End Function

    Public Sub Single_Folder_Analysis(Aux_Folder_Path, Aux_Verbose_Levels)

        Disable_Debug_Messages(True)

        If Not Is_Empty(Aux_Folder_Path) Then
            If Folder_Exists(Aux_Folder_Path) Then

                ' Declared as Object and set to 0 so the summary line below can still be logged
                ' when any of the lookups throws.
                Dim Aux_Folder_Size As Object = 0
                Dim Aux_Folder_Time_Stamp As Object = 0
                Dim Aux_File_Count As Object = 0
                Dim Aux_Folder_Count As Object = 0

                Try
                    Aux_Folder_Size = Get_Size(Aux_Folder_Path, True)
                    Aux_Folder_Time_Stamp = Get_Folder_Time_Stamp(Aux_Folder_Path)
                    Aux_File_Count = Aux_FSO.GetFolder(Aux_Folder_Path).Files.Count
                    Aux_Folder_Count = Aux_FSO.GetFolder(Aux_Folder_Path).SubFolders.Count
                Catch ex As Exception
                    Log_Message("Normal", "Problem analyzing folder: " & Aux_Folder_Path & " - " & Error_Message())
                End Try

                Log_Message("Normal", Aux_Folder_Path & " - " & Aux_Folder_Time_Stamp & " - " & Format_Size(Aux_Folder_Size) & " - " & Aux_Folder_Count & " folders and " & Aux_File_Count & " files")
                Log_Indent("+")

                ' Each level of recursion lowers the count by one, so 0 reports only this folder
                ' and 1 adds its immediate subfolders.
                If Aux_Verbose_Levels > 0 And Aux_Folder_Count > 0 Then
                    Dim Aux_Folder
                    For Each Aux_Folder In Aux_FSO.GetFolder(Aux_Folder_Path).SubFolders
                        Single_Folder_Analysis(Aux_Folder.Path, Aux_Verbose_Levels - 1)
                    Next
                End If
                Log_Indent("-")
            End If
        End If
        Disable_Debug_Messages(False)
    End Sub

    Public Function Get_Folder_Time_Stamp(Aux_Folder)

        Dim Aux_Folder_Time_Stamp, Aux_Age

        ' Starts at 200 years before now, so a missing folder comes back looking very old instead
        ' of raising.
        Aux_Folder_Time_Stamp = DateAdd(DateInterval.Year, -200, Now)

        Log_Message("Debug", "Get_Folder_Time_Stamp: " & Aux_Folder)
        Log_Indent("+")

        If Folder_Exists(Aux_Folder) Then
            Log_Message("Debug", "Folder exists")

            Dim Aux_File = Aux_Folder & "\PCAU_Time_Stamp.TXT"

            ' The marker file written by Set_Folder_Time_Stamp takes priority over the folder's
            ' own modified date.
            If File_Exists(Aux_File) Then
                Log_Message("Debug", "TimeStamp file found")
                Aux_Folder_Time_Stamp = Aux_FSO.GetFile(Aux_File).DateLastModified
            Else
                Aux_Folder_Time_Stamp = Aux_FSO.GetFolder(Aux_Folder).DateLastModified
            End If

            Aux_Age = DateDiff("d", Aux_Folder_Time_Stamp, Now)
            Log_Message("Debug", "Folder Age: " & Aux_Age)
        Else
            Log_Message("Debug", "Folder_Exists does not exist")
        End If

        Log_Message("Debug", "Folder Time Stamp: " & Aux_Folder_Time_Stamp)
        Log_Indent("-")
        Return Aux_Folder_Time_Stamp

    End Function

    Public Sub Set_Folder_Time_Stamp(Aux_Folder)

        Log_Message("Normal", "Set_Folder_Time_Stamp: " & Aux_Folder)
        Log_Indent("+")

        If Folder_Exists(Aux_Folder) Then
            Log_Message("Normal", "Folder exists")
            Dim Aux_File = Aux_Folder & "\PCAU_Time_Stamp.TXT"
            ' Deleted before writing so the marker's modified date reflects this call.
            Delete_File(Aux_File)
            Launch_External_Command(Command_Processor, " /C Echo PCAU>""" & Aux_File & """", True, True, False)
        Else
            Log_Message("Normal", "Folder_Exists does not exist")
        End If

        Log_Indent("-")

    End Sub

    Public Sub Append_To_Log(Aux_File_Input As String, Aux_To_Exclude As String)

        Log_Message("Normal", "Append to log: " & Aux_File_Input)
        Log_Indent("+")

        If File_Exists(Aux_File_Input) Then

            Dim Aux_Input_Data
            Dim Aux_Input_Line

            Log_Message("Normal", "TimeStamp: " & Aux_FSO.GetFile(Aux_File_Input).DateLastModified)

            Aux_Input_Data = Aux_FSO.OpenTextFile(Aux_File_Input, 1, True, Is_Unicode(Aux_File_Input))

            Repeat_String(150, "-")
            Do Until Aux_Input_Data.AtEndOfStream = True
                Aux_Input_Line = Aux_Input_Data.ReadLine
                ' The Aux_To_Exclude = "" test is needed because InStr with an empty search string
                ' returns 1, which would otherwise drop every line.
                If InStr(UCase(Aux_Input_Line), UCase(Aux_To_Exclude)) = 0 Or Aux_To_Exclude = "" Then
                    Log_Message("Normal", Aux_Input_Line)
                End If
            Loop
            Repeat_String(150, "-")
            Aux_Input_Data.Close()

        Else
            Log_Message("Normal", "File not found: " & Aux_File_Input)
        End If

        Log_Indent("-")
    End Sub

    Public Sub Enumerate_Folder(Aux_Folder_Path)

        Log_Message("Normal", Aux_Folder_Path)
        Log_Indent("+")

        Dim Aux_File
        If Folder_Exists(Aux_Folder_Path) Then
            For Each Aux_File In Aux_FSO.GetFolder(Aux_Folder_Path).Files
                ' Desktop.ini is skipped in a case-insensitive comparison.
                If UCase(Aux_File.Name) <> UCase("Desktop.ini") Then
                    Log_Message("Normal", Aux_File.Name)
                End If
            Next
        End If

        Log_Indent("-")
    End Sub

    Public Sub Launch_Without_Admin_Rights(Aux_Description, Aux_Commands, Aux_Pause)

        Log_Message("Normal", "Launch without admin rights: " & Aux_Description)
        Log_Indent("+")

        ' Batch name and path must match what Create_Auxiliar_Batch produces from the same
        ' description.
        Dim Aux_Batch_Name = System_Name & "_" & Aux_Description
        Dim Aux_Batch_File = Temp_Folder & "\" & Aux_Batch_Name & ".BAT"
        Create_Auxiliar_Batch(Aux_Description, Aux_Commands)
        Manage_List("Auxiliary_Tasks_To_Delete", Auxiliary_Tasks_To_Delete, "Add", Aux_Batch_Name)
        ' Schedules the batch once, one minute ahead at minute precision. At 14:37 the /ST value
        ' is the short-time form of 14:38, so the task may start anywhere up to two minutes later.
        ' Aux_Pause lets the caller wait for it.
        Create_Scheduled_Task(Aux_Batch_Name, "/TN """ & Aux_Batch_Name & """ /F /SC ONCE /ST " & FormatDateTime(DateAdd(DateInterval.Minute, 1, Now), DateFormat.ShortTime) & " /TR """ & Aux_Batch_File & """")
        Pause_Execution(Aux_Pause)

        Log_Indent("-")
    End Sub

    Public Sub Launch_Auxiliar_Batch(Aux_Description, Aux_Commands)

        Log_Message("Normal", "Launch auxiliar batch: " & Aux_Description)
        Log_Indent("+")

        Dim Aux_Batch_Name = System_Name & "_" & Aux_Description
        Dim Aux_Batch_File = Temp_Folder & "\" & Aux_Batch_Name & ".BAT"
        Create_Auxiliar_Batch(Aux_Description, Aux_Commands)
        ' Runs the batch file directly and then waits a fixed 60 seconds before returning.
        Launch_External_Command(Aux_Batch_File, "", True, False, False)
        Pause_Execution(60)

        Log_Indent("-")
    End Sub

    Public Function Accept_License_Agreement(Aux_Type)

        Log_Message("Debug", "Accept_License_Agreement")
        Log_Indent("+")
        Dim Aux_File_Data

        Download_Required_Media("License_Agreement.TXT", "SoftwareLibrary", Home_Folder)
        Aux_File_Data = Read_File(Home_Folder & "\License_Agreement.TXT", True)
        ' The license text is first downloaded into Home_Folder and read from there. The function
        ' returns whatever Custom_Message returns for that text and Aux_Type.
        Accept_License_Agreement = Custom_Message(Aux_File_Data, Aux_Type, 0, False)
        Log_Indent("-")

    End Function

End Module
