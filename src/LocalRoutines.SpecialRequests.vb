Partial Module LocalRoutines

#Region "Special requests"
    '*****************************************************************************
    '*
    '*   Name:           Process_Special_Requests(Aux_Phase)
    '*
    '*   Parameters:     (1) Aux_Phase: "PreBackup", "PostBackup" or the process name
    '*
    '*   Description:    Serves the requests that reach the program as start arguments
    '*                   besides its functions: the start menu shortcuts open the same
    '*                   windows as the main window's buttons. The run then goes on.
    '*
    '*****************************************************************************
    Public Sub Process_Special_Requests(ByVal Aux_Phase)
        Log_Message("Normal", "Special requests: " & Aux_Phase & " - " & Requested_Function)
        Log_Indent("+")
        ' The backup phases have no request of their own.
        If Aux_Phase = "Main" Then
            ' The shortcuts' arguments are not quoted, so only their first word arrives here.
            Select Case UCase(Requested_Function)
                Case UCase("Menu")
                    Silent_Mode = False
                    Show_MainForm()
                Case UCase("Applications")
                    Custom_Message("Applications Request", "ApplicationsRequest", 0, True)
                Case UCase("License")
                    Accept_License_Agreement("Info")
                Case UCase("My")
                    Custom_Message("My Account", "MyAccount", 0, True)
                Case UCase("History")
                    Custom_Message("Show History", "ShowHistory", 0, True)
                Case UCase("Contact")
                    Contact_Support("")
            End Select
        End If
        Log_Indent("-")
    End Sub
#End Region

#Region "Startup tasks and desktop shortcuts"
    Public Sub Cleanup_StartUp_Tasks()
        Log_Separator()
        Detail_Feedback(Get_Text("StartUp Tasks"))
        Log_Indent("+")
        If Is_Licensed Then
            ' The same Run keys and startup folders that Report_StartUp_Tasks lists.
            Dim Aux_Run_Keys = {"HKEY_LOCAL_MACHINE\" & Registry_Software_32, "HKEY_LOCAL_MACHINE\" & Registry_Software_64, "HKEY_CURRENT_USER\" & Registry_Software_Current}
            For Each Aux_Task In Split_List(License_TasksToDelete, ";")
                Log_Message("Normal", "Removing startup task: " & Aux_Task)
                For Each Aux_Key In Aux_Run_Keys
                    Aux_Key = Aux_Key & "\Microsoft\Windows\CurrentVersion\Run"
                    For Each Aux_ValueName In Enumerate_Registry("Values", Aux_Key)
                        If UCase(Aux_ValueName) = UCase(Trim(Aux_Task)) Then Registry_Delete_Value(Aux_Key & "\" & Aux_ValueName)
                    Next
                Next
                Delete_From_System_Folder("Startup", Trim(Aux_Task))
            Next
        Else
            Log_Message("Normal", "Not licensed. Skipping process")
        End If
        Advance_ProgressBar(1)
        Log_Indent("-")
    End Sub

    Public Sub Cleanup_Desktop_Shortcuts()
        Log_Separator()
        Detail_Feedback(Get_Text("Desktop Shortcuts"))
        Log_Indent("+")
        If Is_Licensed Then
            For Each Aux_Shortcut In Split_List(License_ShortcutsToRemoveFromDesktop, ";")
                Log_Message("Normal", "Removing desktop shortcut: " & Aux_Shortcut)
                Delete_From_System_Folder("Desktop", Trim(Aux_Shortcut))
            Next
        Else
            Log_Message("Normal", "Not licensed. Skipping process")
        End If
        Advance_ProgressBar(1)
        Log_Indent("-")
    End Sub
#End Region

End Module
