' Routines that log messages, report errors, compare versions and manage processes, all sharing
' state in GlobalVariables. Log_Message is the common sink: it writes each line to the process log
' when a handler and path are set, and otherwise buffers it in Pending_Messages. Log_Indent sets
' the indent that Log_Message applies to each line. Log_Error_Message, BalloonTip_Feedback,
' Log_Separator and Terminate_Process each pass their output through Log_Message and Log_Indent.
' Several routines call Application.DoEvents so the UI keeps processing messages during long work.
Imports System.ComponentModel
Imports System.Threading

Partial Module GlobalRoutines

    Public Function Is_Lower_Version(ByVal Aux_Value_1 As Object, ByVal Aux_Value_2 As Object) As Object

        '   If the given -Aux_Value_1- is lower than -Aux_Value_2-, then the function will return true.

        Dim Aux_Return As Object = False
        Dim Aux_Value_1_Parts As Object = Aux_Value_1
        Dim Aux_Value_2_Parts As Object = Aux_Value_2

        ' If either value is empty, the result is True, so a missing version always counts as
        ' lower.
        If Not Is_Empty(Aux_Value_1) And Not Is_Empty(Aux_Value_2) Then

            Aux_Value_1_Parts = Version_Parts(Aux_Value_1)
            Aux_Value_2_Parts = Version_Parts(Aux_Value_2)

            ' Parts are compared in order 0 to 3, and the first part that differs decides the
            ' result. For example, parts 1,2,x,x against 1,3,x,x are equal at index 0 and lower at
            ' index 1, which gives True. Fully equal versions end at the last branch and give
            ' False.
            If Aux_Value_1_Parts(0) < Aux_Value_2_Parts(0) Then

                Aux_Return = True

            ElseIf Aux_Value_1_Parts(0) > Aux_Value_2_Parts(0) Then

                Aux_Return = False

            ElseIf Aux_Value_1_Parts(1) < Aux_Value_2_Parts(1) Then

                Aux_Return = True

            ElseIf Aux_Value_1_Parts(1) > Aux_Value_2_Parts(1) Then

                Aux_Return = False

            ElseIf Aux_Value_1_Parts(2) < Aux_Value_2_Parts(2) Then

                Aux_Return = True

            ElseIf Aux_Value_1_Parts(2) > Aux_Value_2_Parts(2) Then

                Aux_Return = False

            ElseIf Aux_Value_1_Parts(3) < Aux_Value_2_Parts(3) Then

                Aux_Return = True

            ElseIf Aux_Value_1_Parts(3) >= Aux_Value_2_Parts(3) Then

                Aux_Return = False

            End If

            ' The parts are joined back into text only for the debug line below; the joined text,
            ' less its final character, is what gets logged.
            Aux_Value_1_Parts = Join(Aux_Value_1_Parts, ".")
            Aux_Value_2_Parts = Join(Aux_Value_2_Parts, ".")

            Aux_Value_1_Parts = Left(Aux_Value_1_Parts, Len(Aux_Value_1_Parts) - 1)
            Aux_Value_2_Parts = Left(Aux_Value_2_Parts, Len(Aux_Value_2_Parts) - 1)

        Else

            Aux_Return = True

        End If

        Log_Message("Debug", "Is_Lower_Version:  " & Aux_Value_1_Parts & " - " & Aux_Value_2_Parts & ": " & Aux_Return)

        Is_Lower_Version = Aux_Return

    End Function


    Public Sub Force_Auto_Update(ByVal Aux_Message As String, ByVal Aux_Rebuild_System_Tasks As Boolean, ByVal Aux_Update_System_Version As Boolean)

        ' Only the Main, FullBackup and Install processes may request an update; for any other
        ' process this routine does nothing.
        If GlobalVariables.Process_Name = "Main" Or GlobalVariables.Process_Name = "FullBackup" Or GlobalVariables.Process_Name = "Install" Then

            Log_Message("Normal", "Force_Auto_Update: " & Aux_Message & ": Forcing auto-update: Tasks " & Aux_Rebuild_System_Tasks & " -  Version " & Aux_Update_System_Version)

            ' Flags are ORed in, so a call can set them but never clear a request made by an
            ' earlier call.
            GlobalVariables.Update_System_Version = GlobalVariables.Update_System_Version Or Aux_Update_System_Version
            GlobalVariables.Rebuild_System_Tasks = GlobalVariables.Rebuild_System_Tasks Or Aux_Rebuild_System_Tasks

            Log_Message("Normal", "Force_Auto_Update result: " & Aux_Message & ": Forcing auto-update: Tasks " & GlobalVariables.Rebuild_System_Tasks & " -  Version " & GlobalVariables.Update_System_Version)

        End If

    End Sub

    Public Sub BalloonTip_Feedback(ByVal Aux_Message As Object, ByVal Aux_Icon As Object, ByVal Aux_AutoClose As Object)

        ' The current progress bar title leads the message; an empty message shows just the title.
        If Aux_Message <> "" Then

            If Not GlobalVariables.Current_ProgressBar_Title = "" Then

                Aux_Message = GlobalVariables.Current_ProgressBar_Title & vbCrLf & Aux_Message

            End If

        Else

            Aux_Message = GlobalVariables.Current_ProgressBar_Title

        End If

        ' Short messages are padded with spaces to 90 characters.
        If Len(Aux_Message) < 90 Then

            Aux_Message = Left(Aux_Message & Repeat_String(90, " "), 90)

        End If

        If Not GlobalVariables.Silent_Mode Then

            ' Errors and warnings stay up for 30000 ms, and other messages for 15000 ms; an
            ' unknown icon name falls back to Info.
            Select Case UCase(Aux_Icon)

                Case "INFO"

                    FormMain.NotifyIcon.ShowBalloonTip(15000, GlobalVariables.Application_Name, Aux_Message, ToolTipIcon.Info)

                Case "ERROR"

                    FormMain.NotifyIcon.ShowBalloonTip(30000, GlobalVariables.Application_Name, Aux_Message, ToolTipIcon.Error)

                Case "WARNING"

                    FormMain.NotifyIcon.ShowBalloonTip(30000, GlobalVariables.Application_Name, Aux_Message, ToolTipIcon.Warning)

                Case Else

                    FormMain.NotifyIcon.ShowBalloonTip(15000, GlobalVariables.Application_Name, Aux_Message, ToolTipIcon.Info)

            End Select

            ' The timer is turned off and then back on, which restarts its interval for this tip;
            ' when AutoClose is false it stays off.
            FormMain.BalloonTipTimer.Enabled = False

            If Aux_AutoClose Then

                FormMain.BalloonTipTimer.Enabled = True

            End If

        End If

        ' The message is logged even in silent mode, after padding.
        Log_Message("Normal", Aux_Message)

    End Sub

    ''' <summary>
    ''' The argument is in seconds and is multiplied to milliseconds; this blocks the calling
    ''' thread, and DoEvents then handles UI messages queued during the sleep.
    ''' </summary>
    Public Sub Pause_Execution(ByVal Aux_Seconds As Object)


        '   Pause the process the time in the parameter provided

        Thread.Sleep(Aux_Seconds * 1000)
        System.Windows.Forms.Application.DoEvents()

    End Sub

    Public Sub Log_Separator()

        Dim Aux_Value As Object

        Try
            ' If the stamp cannot be compared, for example because it was never set, the elapsed
            ' time falls back to "000".
            Aux_Value = DateDiff("s", GlobalVariables.Section_Time_Stamp, Now())
        Catch
            Aux_Value = "000"
        End Try

        ' Elapsed time is zero-padded to three digits, so 7 becomes "007". Values over 999 keep
        ' only their last three digits, so 1234 shows as "234".
        Aux_Value = Right("000" & Aux_Value, 3) + " seconds"

        Log_Message("Separator", ("-- " & Aux_Value))

        ' Resets the stamp so the next separator measures time from this one.
        GlobalVariables.Section_Time_Stamp = Now()

        Detail_Feedback("")

    End Sub


    Public Function Main_File_Name(Aux_File As Object) As Object

        Dim Aux_Return As Object = Aux_File

        ' Names containing "_Ver_" are replaced by First_Part's result for that marker; other
        ' names are returned unchanged.
        If InStr(Aux_Return, "_Ver_") Then

            Aux_Return = First_Part(Aux_Return, "_Ver_")

        End If

        Main_File_Name = Aux_Return

    End Function

    Public Sub Log_Missing_License(ByVal Aux_Message As Object)

        If Aux_Message <> "" Then

            Aux_Message = Aux_Message & ". "

        End If

        Log_Error_Message(Aux_Message & GlobalVariables.System_Name & " " & Get_Text("is not properly licensed"))

        ' The activation warning is added only if it is not already in this process's error
        ' messages, so repeated license failures log it once.
        If InStr(GlobalVariables.Current_Process_Error_Messages, Get_Text("Your computer will not be protected until a new license is activated")) = 0 Then

            Log_Error_Message(Get_Text("Your computer will not be protected until a new license is activated"))

        End If

    End Sub

    Public Sub Log_Message(ByVal Aux_Type As String, ByVal Aux_Message As String)

        Dim Aux_Handler_Valid As Object = True
        Dim Aux_Debug_Valid As Object = True

        ' Writing needs both a handler and a non-empty log path; without them, lines go to
        ' Pending_Messages.
        Aux_Handler_Valid = Aux_Handler_Valid And Not Is_Empty(GlobalVariables.Process_Log_Handler)
        Aux_Handler_Valid = Aux_Handler_Valid And (GlobalVariables.Process_Log_Path <> "")

        If UCase(Aux_Type) = UCase("Debug") Then

            ' Debug lines are dropped from the file and from the buffer unless debug messages are
            ' allowed. They are still added to Current_Process_Log_Contents below.
            Aux_Debug_Valid = Aux_Debug_Valid And GlobalVariables.Debug_Messages_Allowed

        End If

        ' A message whose 17th character is "-" is not added to the in-memory log contents.
        If Mid(Aux_Message, 16 + 1, 1) <> "-" Then

            GlobalVariables.Current_Process_Log_Contents = GlobalVariables.Current_Process_Log_Contents + vbCrLf + Aux_Message

        End If

        ' If both the 9th and 17th characters are "-", the message is taken as already formatted
        ' and written unchanged. Otherwise it is flattened to one line, trimmed and prefixed with
        ' the time stamp.
        If Mid(Aux_Message, 8 + 1, 1) <> "-" Or Mid(Aux_Message, 16 + 1, 1) <> "-" Then

            Aux_Message = Replace(Aux_Message, vbCrLf, " ")
            Aux_Message = Trim(Aux_Message)

            If Aux_Type = "Separator" Then

                ' Separators are padded with dashes toward a fixed width of 150 characters.
                Aux_Message = Get_System_Time_Stamp() & " - " & Aux_Message & " " & Repeat_String(150 - Len(Aux_Message), "-")

            Else

                Aux_Message = Get_System_Time_Stamp() & " - " & Repeat_String(GlobalVariables.Current_Log_Indent, " ") & Aux_Message

            End If

        End If

        If Aux_Debug_Valid Then

            If Aux_Handler_Valid Then

                With GlobalVariables.Process_Log_Handler

                    .Write(Aux_Message + vbCrLf)

                End With

            Else

                GlobalVariables.Pending_Messages = GlobalVariables.Pending_Messages + vbCrLf + Aux_Message

            End If

        End If

        System.Windows.Forms.Application.DoEvents()

    End Sub

    Public Sub Log_Indent(ByVal Aux_Action As Object)

        Select Case UCase(Aux_Action)

            ' Each level is 4 spaces; any action other than "+" or "-" is ignored.
            Case "+"

                GlobalVariables.Current_Log_Indent = GlobalVariables.Current_Log_Indent + 4

            Case "-"

                GlobalVariables.Current_Log_Indent = GlobalVariables.Current_Log_Indent - 4
                ' The indent is clamped at zero, so extra "-" calls cannot make it negative.
                If GlobalVariables.Current_Log_Indent < 0 Then GlobalVariables.Current_Log_Indent = 0
                ' Returning to the detail-feedback indent clears the detail feedback text.
                If GlobalVariables.Current_Log_Indent = GlobalVariables.Detail_Feedback_Indent Then Detail_Feedback("")

        End Select

    End Sub

    Public Sub Terminate_Process(ByVal Aux_Process_Name As Object)

        Dim Aux_Process_Handler As Object

        Log_Message("Normal", "Terminating process: " & Aux_Process_Name)

        Log_Indent("+")

        Running_Tasks(Aux_Process_Name)

        ' Every running process with this name is handled. Each first gets a request to close its
        ' main window, up to 2000 ms to exit, and is killed only if it is still running.
        For Each Aux_Process_Handler In System.Diagnostics.Process.GetProcessesByName(Aux_Process_Name)

            Aux_Process_Handler.CloseMainWindow()
            Aux_Process_Handler.WaitForExit(2000)

            If Not Aux_Process_Handler.HasExited Then

                Log_Message("Debug", "Killing process")

                Aux_Process_Handler.Kill()

            Else

                Log_Message("Debug", "Process terminated gracefully")

            End If

        Next

        Running_Tasks(Aux_Process_Name)

        Log_Indent("-")

    End Sub

    Public Sub Log_Error_Message(Optional ByVal Aux_Message As String = "", Optional ByVal Aux_Threshold As Integer = 0, Optional ByVal Aux_Limit As Integer = 0)

        Dim Aux_Error_Log_Handler As Object
        Dim Aux_Label_Handler As Object

        ' Every call raises the error count, including duplicates that are not written again.
        GlobalVariables.Current_Process_Errors = GlobalVariables.Current_Process_Errors + 1

        ' A message already contained in the accumulated error text is skipped. The steps below
        ' (file append, balloon, red label, showing the form) run once per distinct message.
        If InStr(GlobalVariables.Current_Process_Error_Messages, Aux_Message) = 0 Then

            Log_Message("Debug", "Log_Error_Message: " + Aux_Message)

            Log_Indent("+")

            GlobalVariables.Current_Process_Error_Messages = GlobalVariables.Current_Process_Error_Messages + vbTab + "-." + Aux_Message + vbCrLf

            If Not File_Exists(GlobalVariables.Error_Log) Then

                With GlobalVariables.Aux_FSO

                    ' Mode 8 opens the file for appending, and True creates it if missing. On a
                    ' new file, the header and a line of 150 dashes come before the first entry.
                    Aux_Error_Log_Handler = .OpenTextFile(GlobalVariables.Error_Log, 8, True, Is_Unicode(GlobalVariables.Error_Log))

                End With

                With Aux_Error_Log_Handler

                    .WriteLine(Create_Log_Header(False))
                    .Writeline(Get_Text("Errors and warnings detected in the most recent process") & vbCrLf)
                    .Writeline(Repeat_String(150, "-") & vbCrLf)

                End With

            Else

                With GlobalVariables.Aux_FSO

                    Aux_Error_Log_Handler = .OpenTextFile(GlobalVariables.Error_Log, 8, True, Is_Unicode(GlobalVariables.Error_Log))

                End With

            End If

            With Aux_Error_Log_Handler

                .WriteLine(Aux_Message)
                ' The error log is closed after each entry, so no handle stays open between
                ' errors.
                .Close()

            End With

            BalloonTip_Feedback(Aux_Message, "Error", False)

            ' The current progress bar label, if one exists, turns red to mark the error.
            Aux_Label_Handler = Get_Current_ProgressBar_Label(GlobalVariables.Current_ProgressBar)

            If Not IsNothing(Aux_Label_Handler) Then

                Aux_Label_Handler.ForeColor = Color.Red

            End If

            Show_MainForm()

            Log_Indent("-")

        End If

    End Sub

End Module
