' The requests given as start arguments (the start menu shortcuts) and the optimization
' clean-ups.
Public Class RequestsTests

    ''' <summary>
    ''' Each case sets Requested_Function to one start argument and clears the log, so that the log
    ''' then holds only the message written by the Main phase for that request.
    ''' </summary>
    <Theory>
    <InlineData("HISTORY", "Custom_Message: Show History")>
    <InlineData("MY", "Custom_Message: My Account")>
    <InlineData("APPLICATIONS", "Custom_Message: Applications Request")>
    Public Sub Process_Special_Requests_Opens_The_Requested_Window(Request As String, Expected As String)
        TestMachine.Prepare()
        Requested_Function = Request
        ' Emptying the log first means Contains can only match text written by the call below.
        Current_Process_Log_Contents = ""
        Process_Special_Requests("Main")
        Assert.Contains(Expected, Current_Process_Log_Contents)
    End Sub

    ''' <summary>
    ''' Unlike the other tests this one does not call TestMachine.Prepare: with Background_Session
    ''' set and the PreBackup phase, a HISTORY request must write no Custom_Message at all.
    ''' </summary>
    <Fact>
    Public Sub Process_Special_Requests_Does_Nothing_In_The_Backup_Phases()
        Background_Session = True
        Requested_Function = "HISTORY"
        Current_Process_Log_Contents = ""
        Process_Special_Requests("PreBackup")
        Assert.DoesNotContain("Custom_Message", Current_Process_Log_Contents)
    End Sub

    ''' <summary>
    ''' The list holds the shortcut name without its .LNK extension. The first call runs unlicensed
    ''' and must leave the file; after Is_Licensed is set, only the listed shortcut goes and the
    ''' other stays.
    ''' </summary>
    <Fact>
    Public Sub Cleanup_Desktop_Shortcuts_Removes_The_Listed_Shortcuts_When_Licensed()
        TestMachine.Prepare()
        Dim Desktop = System_Folder_Path("Desktop")
        IO.File.WriteAllText(Desktop & "\Old Tool.LNK", "")
        IO.File.WriteAllText(Desktop & "\Kept Tool.LNK", "")
        Try
            License_ShortcutsToRemoveFromDesktop = "Old Tool"
            Cleanup_Desktop_Shortcuts()
            Assert.True(IO.File.Exists(Desktop & "\Old Tool.LNK"))
            Is_Licensed = True
            Cleanup_Desktop_Shortcuts()
            Assert.False(IO.File.Exists(Desktop & "\Old Tool.LNK"))
            Assert.True(IO.File.Exists(Desktop & "\Kept Tool.LNK"))
        Finally
            ' Restores the unlicensed state and an empty list, and deletes both files, so that
            ' later tests start from the same desktop and globals.
            Is_Licensed = False
            License_ShortcutsToRemoveFromDesktop = ""
            IO.File.Delete(Desktop & "\Old Tool.LNK")
            IO.File.Delete(Desktop & "\Kept Tool.LNK")
        End Try
    End Sub

    <Fact>
    Public Sub Cleanup_StartUp_Tasks_Removes_The_Listed_Run_Entries_When_Licensed()
        TestMachine.Prepare()
        ' Registry_Write takes the hive and the key separately, while Registry_Read and
        ' Registry_Delete_Value take one full path, which is why the hive is prefixed afterwards.
        Dim Run_Key = Registry_Software_Current & "\Microsoft\Windows\CurrentVersion\Run"
        Registry_Write("HKEY_CURRENT_USER", Run_Key, "OldTask", "OldTask.EXE", "String")
        Registry_Write("HKEY_CURRENT_USER", Run_Key, "KeptTask", "KeptTask.EXE", "String")
        Run_Key = "HKEY_CURRENT_USER\" & Run_Key
        Try
            License_TasksToDelete = "OldTask"
            Is_Licensed = True
            Cleanup_StartUp_Tasks()
            ' A value that is missing reads back as the text "NotFound", which is how the test
            ' sees that the listed entry was deleted.
            Assert.Equal("NotFound", Registry_Read(Run_Key & "\OldTask"))
            Assert.Equal("KeptTask.EXE", Registry_Read(Run_Key & "\KeptTask"))
        Finally
            Is_Licensed = False
            License_TasksToDelete = ""
            Registry_Delete_Value(Run_Key & "\OldTask")
            Registry_Delete_Value(Run_Key & "\KeptTask")
        End Try
    End Sub

End Class
