' Registers and checks the program's own Windows scheduled tasks and startup entries, each named
' System_Name, an underscore and a task kind. Update_System_Task removes any existing task. On OS
' version 6.0 or later it fills a copied XML template and passes it to SchTasks; on older versions
' it builds a startup shortcut or a SchTasks command line directly. Create_Scheduled_Task deletes
' the named task before creating it, and System_Task_Exists runs at the end to check the result on
' disk against per-kind flags.
Imports System.Diagnostics
Imports System.Drawing.Design
Imports System.Management

Partial Module GlobalRoutines

    Public Sub Update_System_Task(ByVal Aux_Type)
        Log_Message("Normal", "Update_System_Task: " & Aux_Type)
        Log_Indent("+")
        Delete_Scheduled_Task(System_Name & "_" & Aux_Type)
        ' Version 6.0 or later uses the XML template; anything lower builds the task from
        ' command-line switches or a shortcut.
        If Not Is_Lower_Version(OS_Version_Number, "6.0") Then
            ' Clearing the temp copy first means a template left over from an earlier run cannot
            ' be used if the home folder has none.
            Delete_File(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML")

            If File_Exists(Home_Folder & "\" & System_Name & "_" & Aux_Type & ".XML") Then
                Delete_File(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML")
                Copy_File(Home_Folder & "\" & System_Name & "_" & Aux_Type & ".XML", Temp_Folder)
            End If

            ' Placeholders have the form @Name@. For example, with License_BackupSchedule "02:30",
            ' @TaskTime@ becomes today's date followed by "T02:30:00".
            If File_Exists(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML") Then
                Search_And_Replace(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML", "@Author@", System_Name)
                Search_And_Replace(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML", "@TaskTime@", Now.ToString("yyyy-MM-dd") & "T" & License_BackupSchedule & ":00")
                Search_And_Replace(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML", "@UserName@", Computer_Name & "\" & User_Name)
                Search_And_Replace(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML", "@Command@", Home_Folder & "\" & System_Name & ".EXE")
                Search_And_Replace(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML", "@HTTPDownload@", Home_Folder & "\HTTPDownload.BAT")
                Search_And_Replace(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML", "@HTTPDownloadArguments@", License_SystemFlavor)
                Search_And_Replace(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML", "@Comments@", "Task created automatically by " & System_Name & " (" & System_Version & " - " & License_SystemFlavor & ") on " & Now)
            End If
            ' The task is created only when Found_Text_On_File finds no '@' left in the filled
            ' file. Otherwise nothing is created and the temp copy stays in place.
            If File_Exists(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML") And Found_Text_On_File(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML", "@") = 0 Then
                Create_Scheduled_Task(System_Name & "_" & Aux_Type, "/TN """ & System_Name & "_" & Aux_Type & """ /XML """ & Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML"" /F")
                Delete_File(Temp_Folder & "\" & System_Name & "_" & Aux_Type & ".XML")
            End If
        Else
            ' Kinds other than these three create nothing here, although the earlier delete has
            ' already run.
            Select Case UCase(Aux_Type)
                Case UCase("StartUp")
                    Create_Shortcut(System_Folder_Path("CommonStartup"), System_Name & "_" & Aux_Type, Home_Folder & "\" & System_Name & ".EXE", "Desktop", Home_Folder & "\" & System_Name & ".ICO")
                Case UCase("FullBackup")
                    ' FullBackup runs daily at License_BackupSchedule with ":00" seconds appended.
                    ' It is skipped entirely when no schedule is set.
                    If License_BackupSchedule <> "" Then Create_Scheduled_Task(System_Name & "_" & Aux_Type, "/TN """ & System_Name & "_" & Aux_Type & """ /S " & Computer_Name & " /RU """ & User_Name & """ /RP " & "PuesEstaNoEs" & " /TR """ & File_Short_Name(Home_Folder & "\" & System_Name & ".EXE") & " ScheduledFullBackup"" /SC DAILY /ST " & License_BackupSchedule & ":00")
                Case UCase("Idle")
                    Create_Scheduled_Task(System_Name & "_" & Aux_Type, "/TN """ & System_Name & "_" & Aux_Type & """ /S " & Computer_Name & " /RU """ & User_Name & """ /RP " & "PuesEstaNoEs" & " /TR """ & File_Short_Name(Home_Folder & "\" & System_Name & ".EXE") & " Idle"" /SC ONIDLE /I 999")
            End Select
        End If

        ' The result is discarded; the call only logs whether the task now exists.
        System_Task_Exists(Aux_Type)
        Log_Indent("-")
    End Sub

    Public Function System_Task_Exists(ByVal Aux_Type)
        Log_Message("Debug", "System_Task_Exists: " & Aux_Type)
        Log_Indent("+")

        Dim Aux_Task_Exists As Object

        Dim Aux_Path As Object = ""
        Dim Aux_Extension As Object = ""

        ' On older systems a StartUp entry is a .lnk file in the common Startup folder. Every
        ' other case is looked up as a task file.
        If Is_Lower_Version(OS_Version_Number, "6.0") And UCase(Aux_Type) = UCase("StartUp") Then
            Aux_Extension = ".lnk"
            Aux_Path = System_Folder_Path("CommonStartup")
        Else
            Aux_Extension = ""
            Aux_Path = OS_System_Folder_Current & "\Tasks"
            ' If the current system folder has no Tasks subfolder, the OS folder's Tasks folder is
            ' searched instead, for .job files.
            If Not Folder_Exists(Aux_Path) Then
                Aux_Path = OS_Folder & "\Tasks"
                Aux_Extension = ".job"
            End If
        End If

        Aux_Task_Exists = File_Exists(Aux_Path & "\" & System_Name & "_" & Aux_Type & Aux_Extension)
        ' The file check is ANDed with the matching Scheduled_System_Task_ flag. Kinds not listed
        ' rely on the file alone, and StartUp on older systems also skips its flag.
        Select Case UCase(Aux_Type)
            Case UCase("Download")
                Aux_Task_Exists = Aux_Task_Exists And Scheduled_System_Task_Download
            Case UCase("Idle")
                Aux_Task_Exists = Aux_Task_Exists And Scheduled_System_Task_Idle
            Case UCase("FullBackup")
                Aux_Task_Exists = Aux_Task_Exists And Scheduled_System_Task_FullBackup
            Case UCase("Startup")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then Aux_Task_Exists = Aux_Task_Exists And Scheduled_System_Task_Startup
        End Select
        Log_Message("Debug", "System_Task_Exists: " & Aux_Type & " - " & Aux_Path & "\" & System_Name & "_" & Aux_Type & Aux_Extension & " - " & Aux_Task_Exists)

        Log_Indent("-")

        System_Task_Exists = Aux_Task_Exists
    End Function

    Public Sub Create_Scheduled_Task(ByVal Aux_Task_Name, ByVal Aux_Arguments)
        Log_Message("Normal", "Create_Scheduled_Task: " & Aux_Task_Name)
        Log_Indent("+")

        ' Deleting first lets the create replace an existing task of the same name.
        Delete_Scheduled_Task(Aux_Task_Name)

        Launch_External_Command(Command_Processor, " /C SchTasks.EXE /Create " & Aux_Arguments, True, True, False)
        ' On Vista the new task is disabled and then re-enabled right after creation. On other
        ' systems the create command runs alone.
        If InStr(UCase(OS_Version), UCase("Vista")) Then
            Launch_External_Command(Command_Processor, " /C SchTasks.EXE /Change /TN """ & Aux_Task_Name & """ /Disable", True, True, False)
            Launch_External_Command(Command_Processor, " /C SchTasks.EXE /Change /TN """ & Aux_Task_Name & """ /Enable", True, True, False)
        End If

        Log_Indent("-")
    End Sub

End Module
