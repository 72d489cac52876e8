' Removes a scheduled task from each place this code checks (schtasks, task files, the startup
' folder and the TaskCache registry), creates .LNK shortcuts through WScript.Shell, shows or hides
' the main form, replaces text inside a file in place, and writes a self-deleting batch file to
' the temp folder. The routines that log open with Log_Indent("+") and close with Log_Indent("-"),
' so any new exit path between them must keep the pair balanced. Toogle_MainForm clears
' Silent_Mode before calling Show_MainForm, so a toggle from the user is never suppressed by
' silent mode.
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.IO

Partial Module GlobalRoutines

    ' ********************************************************************************
    ' Delete_Scheduled_Task
    ' ********************************************************************************
    Public Sub Delete_Scheduled_Task(Aux_Task_Name)

        Log_Message("Normal", "Delete_Scheduled_Task: " & Aux_Task_Name)
        Log_Indent("+")

        ' Quotes are stripped from the name so it can be wrapped in quotes for /TN, and /F deletes
        ' without a confirmation prompt.
        Launch_External_Command(Command_Processor, " /C Schtasks.EXE /Delete /TN """ & Replace(CStr(Aux_Task_Name), """", "") & """ /F", True, True, False)

        'Delete jobs
        Delete_File(OS_Folder & "\Tasks\" & Aux_Task_Name & ".*")
        ' The ".*" wildcard removes the task file whatever its extension, in both the OS folder
        ' and the current system folder.
        Delete_File(OS_System_Folder_Current & "\Tasks\" & Aux_Task_Name & ".*")
        Delete_From_System_Folder("Startup", Aux_Task_Name)

        'From Registry - Tree
        For Each Aux_Tree_Key In Enumerate_Registry("Subkeys", "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\Schedule\TaskCache\Tree")
            ' This is a case-insensitive substring test, so a name such as "Upd" also matches a
            ' key named "MyUpdater".
            If InStr(UCase(Aux_Tree_Key), UCase(Aux_Task_Name)) Then
                Dim Aux_Key_ID As String = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\Schedule\TaskCache\Tree\" & Aux_Tree_Key & "\ID"
                ' The ID value stored under the Tree key links it to its entry under Tasks, so it
                ' must be read before the Tree key is deleted.
                Dim Aux_ID = Registry_Read(Aux_Key_ID)

                Registry_Delete_Key("HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\Schedule\TaskCache\Tasks\" & Aux_ID)
                Registry_Delete_Key("HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\Schedule\TaskCache\Tree\" & Aux_Tree_Key)
            End If

            ' Keeps the UI responsive while the registry keys are walked.
            Application.DoEvents()
        Next Aux_Tree_Key

        Log_Indent("-")
    End Sub

    ' *************************************************************************************************
    ' Create_Shortcut
    ' *************************************************************************************************
    Public Sub Create_Shortcut(Aux_Folder, Aux_Name, Aux_Target, Aux_Arguments, Aux_Icon)

        Log_Message("Debug", "Create_Shortcut: " & Aux_Folder & " - " & Aux_Name)
        Log_Indent("+")

        Dim Aux_Shortcut
        Dim Aux_WScript_Shell = CreateObject("WScript.Shell")

        ' Nothing is written when the target is missing; only an error is logged.
        If File_Exists(Aux_Target) Then

            Try
                ' CreateShortcut builds the shortcut in memory, and the .LNK file is written only
                ' by Save below.
                Aux_Shortcut = Aux_WScript_Shell.CreateShortcut(Aux_Folder & "\" & Aux_Name & ".LNK")
                Aux_Shortcut.TargetPath = Aux_Target

                'Parameters
                If Aux_Arguments <> "" Then Aux_Shortcut.Arguments = Aux_Arguments

                'Icon
                If Aux_Icon <> "" Then Aux_Shortcut.IconLocation = Aux_Icon

                ' Any target containing ".BAT" anywhere, in any case, is set to run minimized
                ' (WindowStyle 7).
                If InStr(UCase(Aux_Target), ".BAT") Then
                    Aux_Shortcut.WindowStyle = 7
                End If

                Aux_Shortcut.Save

            Catch
                Log_Error_Message("Could not create shortcut: " & Aux_Name & " - " & Aux_Target, 0, 0)
            End Try
        Else
            Log_Error_Message("Create_Shortcut: Could not find target file: " & Aux_Target, 0, 0)
        End If

        ' Releases the COM reference whether or not the shortcut was saved.
        Aux_WScript_Shell = Nothing

        Log_Indent("-")
    End Sub

    ' ********************************************************************************
    ' Toogle_MainForm
    ' ********************************************************************************
    Public Sub Toogle_MainForm()

        Silent_Mode = False

        If FormMain.Visible Then
            Hide_MainForm()
        Else
            Show_MainForm()
        End If

    End Sub

    ' ********************************************************************************
    ' Show_MainForm
    ' ********************************************************************************
    Public Sub Show_MainForm()

        ' The form is shown unless silent mode is on in the "Main" process, and any error from the
        ' form is ignored.
        If Silent_Mode = False Or Process_Name <> "Main" Then
            Try
                FormMain.Visible = True
                FormMain.BringToFront()
            Catch : End Try
        End If

    End Sub

    ' ********************************************************************************
    ' Hide_MainForm
    ' ********************************************************************************
    Public Sub Hide_MainForm()

        Try
            FormMain.Visible = False
        Catch : End Try

    End Sub

    ' ********************************************************************************
    ' Search_And_Replace
    ' ********************************************************************************
    Public Sub Search_And_Replace(Aux_File_Input, Aux_String_Find, Aux_String_Replace)

        Log_Message("Debug", "Search_And_Replace: " & Aux_File_Input & " - " & Aux_String_Find & " - " & Aux_String_Replace)
        Log_Indent("+")

        If File_Exists(Aux_File_Input) Then
            Dim Aux_String As Object = ""
            Dim Aux_String_New As Object = ""

            'Read
            Try
                ' The encoding is detected before reading so that the rewrite keeps the file's
                ' Unicode or ANSI form.
                Dim FSO_IsUnicode = Is_Unicode(Aux_File_Input)
                Aux_String = Read_File(Aux_File_Input, False)

                Aux_String_New = Aux_String

                'Replace
                Aux_String_New = Replace(Aux_String_New, Aux_String_Find, Aux_String_Replace)

                ' The file is rewritten only when the text changed, so an unchanged file is left
                ' untouched; a missing file is skipped without an error message.
                If Aux_String_New <> Aux_String Then
                    Log_Message("Debug", "Replacing original file")

                    ' The second argument lets CreateTextFile overwrite the existing file.
                    Dim FSO_File_Out = Aux_FSO.CreateTextFile(Aux_File_Input, True, FSO_IsUnicode)
                    Try
                        FSO_File_Out.Write(Aux_String_New)
                    Finally
                        ' The file is closed even if Write fails, and the outer Catch then logs
                        ' the error.
                        FSO_File_Out.Close()
                    End Try
                Else
                    Log_Message("Debug", "Nothing to replace")
                End If

            Catch
                Log_Error_Message("Can not complete replace: " & Aux_File_Input, 0, 0)
            End Try
        End If

        Log_Indent("-")
    End Sub

    ' ********************************************************************************
    ' Create_Auxiliar_Batch
    ' ********************************************************************************
    Public Sub Create_Auxiliar_Batch(Aux_Description, Aux_Commands)
        Log_Message("Normal", "Creating auxiliar batch: " & Aux_Description)
        Log_Indent("+")

        Dim FSO_File_Out
        ' For example, System_Name "X" with description "Cleanup" gives Temp_Folder\X_Cleanup.BAT.
        Dim Aux_Batch_File_Name = System_Name & "_" & Aux_Description
        Dim Aux_File_Batch_Path = Temp_Folder & "\" & Aux_Batch_File_Name & ".BAT"

        Log_Message("Debug", "BAT: " & Aux_File_Batch_Path)
        ' Any old batch with the same name is removed before the new one is written.
        Delete_File(Aux_File_Batch_Path)
        FSO_File_Out = Aux_FSO.CreateTextFile(Aux_File_Batch_Path, True, False)
        FSO_File_Out.Write(Aux_Commands & vbNewLine)
        ' The last line makes the batch delete itself after its commands have run.
        FSO_File_Out.Write("Del """ & Aux_File_Batch_Path & """ /Q" & vbNewLine)
        FSO_File_Out.Close()

        ' The batch contents are added to the log in every flavor except Production.
        If License_SystemFlavor <> "Production" Then Log_External_File(Aux_File_Batch_Path)

        Log_Indent("-")
    End Sub

End Module
