Imports Microsoft.Win32

' The slips mended in the jobs' paths: the WinSCP folder order, the My Account request, the
' scheduled task clean-up, the backup log and the backups to keep.
Public Class SlipsTests

    <Fact>
    Public Sub Create_License_File_Sends_The_Request_To_LicenseRequests_From_Its_Folder()
        TestMachine.Prepare()
        Dim Client = Home_Folder & "\WinSCP.COM"
        IO.File.WriteAllText(Client, "")
        Try
            Create_License_File(Temp_Folder & "\Slips_Request.LF", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "Slips request")
        Finally
            IO.File.Delete(Client)
        End Try
        ' The client cannot start here, so the failed send logs its command and batch files.
        Assert.Contains("CD " & Central_Home_Folder & "/LicenseRequests/", Current_Process_Log_Contents)
        Assert.Contains("CD """ & Temp_Folder & "\""", Current_Process_Log_Contents)
    End Sub

    <Fact>
    Public Sub My_Account_Close_Writes_Each_Preference_In_Its_Place()
        TestMachine.Prepare()
        Dim Previous_Process = Process_Name
        ' The Support process keeps the request in Temp instead of sending and deleting it.
        Process_Name = "Support"
        License_Contents = ""
        License_Language = "English"
        License_Purchase_Date = "20261201"
        Dim Request = Replace(License_File, Home_Folder, Temp_Folder)
        Background_Session = False
        Try
            ' The dialog closes itself after one second.
            Custom_Message("My Account", "MyAccount", 1, True)
            Dim Text = IO.File.ReadAllText(Request)
            Assert.Contains("Language = English" & vbCrLf, Text)
            Assert.Contains("PurchaseDate = 20261201" & vbCrLf, Text)
            Assert.Contains("SystemVersion = " & License_SystemFlavor & vbCrLf, Text)
        Finally
            Background_Session = True
            Process_Name = Previous_Process
            IO.File.Delete(Request)
        End Try
    End Sub

    <Fact>
    Public Sub Delete_Scheduled_Task_Removes_Its_Cache_Keys_And_Leaves_The_Registry_Writable()
        TestMachine.Prepare()
        Dim Cache = Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\Schedule\TaskCache"
        Using Tree = Registry.LocalMachine.CreateSubKey(Cache & "\Tree\Slips_Task")
            Tree.SetValue("ID", "{51195119-0000-0000-0000-000000000000}")
        End Using
        Using Task = Registry.LocalMachine.CreateSubKey(Cache & "\Tasks\{51195119-0000-0000-0000-000000000000}")
            Task.SetValue("Path", "\Slips_Task")
        End Using
        Delete_Scheduled_Task("Slips_Task")
        Assert.Null(Registry.LocalMachine.OpenSubKey(Cache & "\Tree\Slips_Task"))
        Assert.Null(Registry.LocalMachine.OpenSubKey(Cache & "\Tasks\{51195119-0000-0000-0000-000000000000}"))
        Registry_Write("HKEY_LOCAL_MACHINE", "SOFTWARE\Slips", "Written", "Yes", "String")
        Assert.Equal("Yes", Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Slips\Written"))
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Slips")
    End Sub

    <Fact>
    Public Sub Valid_Backup_Logs_The_Incomplete_Log_Of_The_Backup()
        TestMachine.Prepare()
        Dim Backup = Environment.GetEnvironmentVariable("SystemDrive") & "\Slips_Backup"
        IO.Directory.CreateDirectory(Backup)
        IO.File.WriteAllText(Backup & "\RoboCopy.LOG", "  Started : Tuesday, December 16, 2026 00:40:00" & vbCrLf & "   Source : C:\Users\" & vbCrLf)
        Try
            Assert.False(Valid_Backup(Backup))
            Assert.Contains("Started : Tuesday, December 16, 2026", Current_Process_Log_Contents)
        Finally
            IO.Directory.Delete(Backup, True)
        End Try
    End Sub

    <Fact>
    Public Sub Backups_To_Keep_Without_A_Licence_Count_Keeps_What_The_Space_Allows()
        TestMachine.Prepare()
        Dim Drive = Environment.GetEnvironmentVariable("SystemDrive")
        Dim Folder = Drive & "\Backups\" & Computer_Name
        License_BackupsToKeep = ""
        Dim Space_Allows = Backups_To_Keep(Drive, Folder, 1073741824, "")
        Assert.Contains("Number of backups that could be kept: " & Space_Allows & vbCrLf, Current_Process_Log_Contents & vbCrLf)
        ' A licence count still caps it.
        License_BackupsToKeep = "2"
        Assert.Equal(Math.Min(2, CDbl(Space_Allows)), CDbl(Backups_To_Keep(Drive, Folder, 1073741824, "")))
        License_BackupsToKeep = ""
    End Sub

End Class
