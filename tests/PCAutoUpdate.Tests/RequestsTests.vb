' The requests given as start arguments (the start menu shortcuts) and the optimization
' clean-ups.
Public Class RequestsTests

    <Theory>
    <InlineData("HISTORY", "Custom_Message: Show History")>
    <InlineData("MY", "Custom_Message: My Account")>
    <InlineData("APPLICATIONS", "Custom_Message: Applications Request")>
    Public Sub Process_Special_Requests_Opens_The_Requested_Window(Request As String, Expected As String)
        TestMachine.Prepare()
        Requested_Function = Request
        Current_Process_Log_Contents = ""
        Process_Special_Requests("Main")
        Assert.Contains(Expected, Current_Process_Log_Contents)
    End Sub

    <Fact>
    Public Sub Process_Special_Requests_Does_Nothing_In_The_Backup_Phases()
        Background_Session = True
        Requested_Function = "HISTORY"
        Current_Process_Log_Contents = ""
        Process_Special_Requests("PreBackup")
        Assert.DoesNotContain("Custom_Message", Current_Process_Log_Contents)
    End Sub

End Class
