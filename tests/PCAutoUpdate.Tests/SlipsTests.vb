Imports Microsoft.Win32

' The slips mended in the jobs' paths: the WinSCP folder order, the My Account request, the
' scheduled task clean-up, the backup log and the backups to keep; then the previous log, a
' scheduled task that could not start, the folder analysis, the update script's paths, the
' replicator log and the domain account control file.
Public Class SlipsTests

    <Fact>
    Public Sub Create_License_File_Sends_The_Request_To_LicenseRequests_From_Its_Folder()
        TestMachine.Prepare()
        ' An empty file under the client's name lets the send go ahead and then fail to start; the
        ' Finally removes it so no later test finds a client in Home_Folder.
        Dim Client = Home_Folder & "\WinSCP.COM"
        IO.File.WriteAllText(Client, "")
        Try
            ' Only the request path and the last argument carry values; every field between them
            ' is empty, since the asserts look only at the logged commands.
            Create_License_File(Temp_Folder & "\Slips_Request.LF", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "Slips request")
        Finally
            IO.File.Delete(Client)
        End Try
        ' The client cannot start here, so the failed send logs its command and batch files.
        Assert.Contains("CD " & Central_Home_Folder & "/LicenseRequests/", Current_Process_Log_Contents)
        ' The local side changes into the request's own folder, quoted and ending in a backslash,
        ' so the file is sent from where it was written rather than from Home_Folder.
        Assert.Contains("CD """ & Temp_Folder & "\""", Current_Process_Log_Contents)
        ' The line that opens the session, with the account's password, stays out of the log.
        Assert.DoesNotContain(CStr(Central_Password), Current_Process_Log_Contents)
    End Sub

    <Fact>
    Public Sub My_Account_Close_Writes_Each_Preference_In_Its_Place()
        TestMachine.Prepare()
        ' Process_Name is module state shared with the program, so it is saved here and restored
        ' in the Finally.
        Dim Previous_Process = Process_Name
        ' The Support process keeps the request in Temp instead of sending and deleting it.
        Process_Name = "Support"
        License_Contents = ""
        License_Language = "English"
        License_Purchase_Date = "20261201"
        ' The same file name as License_File, but in Temp_Folder, where the Support process leaves
        ' the request.
        Dim Request = Replace(License_File, Home_Folder, Temp_Folder)
        ' Outside the background session the dialog really shows and closes, instead of taking its
        ' default answer; the Finally turns the session back on for the other tests.
        Background_Session = False
        Try
            ' The dialog closes itself after one second.
            Custom_Message("My Account", "MyAccount", 1, True)
            Dim Text = IO.File.ReadAllText(Request)
            ' Each preference is matched with its line break, so a value run into the next line
            ' fails the test.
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
        ' The Tree entry's ID names the Tasks entry, so the deletion has to follow that ID to
        ' remove both keys.
        Using Tree = Registry.LocalMachine.CreateSubKey(Cache & "\Tree\Slips_Task")
            Tree.SetValue("ID", "{51195119-0000-0000-0000-000000000000}")
        End Using
        Using Task = Registry.LocalMachine.CreateSubKey(Cache & "\Tasks\{51195119-0000-0000-0000-000000000000}")
            Task.SetValue("Path", "\Slips_Task")
        End Using
        Delete_Scheduled_Task("Slips_Task")
        Assert.Null(Registry.LocalMachine.OpenSubKey(Cache & "\Tree\Slips_Task"))
        Assert.Null(Registry.LocalMachine.OpenSubKey(Cache & "\Tasks\{51195119-0000-0000-0000-000000000000}"))
        ' A fresh write and read under a new key after the deletion shows the registry can still
        ' be written.
        Registry_Write("HKEY_LOCAL_MACHINE", "SOFTWARE\Slips", "Written", "Yes", "String")
        Assert.Equal("Yes", Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Slips\Written"))
        ' The key is removed so the test leaves nothing behind in the registry.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Slips")
    End Sub

    <Fact>
    Public Sub Valid_Backup_Logs_The_Incomplete_Log_Of_The_Backup()
        TestMachine.Prepare()
        Dim Backup = Environment.GetEnvironmentVariable("SystemDrive") & "\Slips_Backup"
        IO.Directory.CreateDirectory(Backup)
        ' The log has its start and source lines but no closing summary, which is what makes the
        ' backup incomplete.
        IO.File.WriteAllText(Backup & "\RoboCopy.LOG", "  Started : Tuesday, December 16, 2026 00:40:00" & vbCrLf & "   Source : C:\Users\" & vbCrLf)
        Try
            Assert.False(Valid_Backup(Backup))
            ' The failure copies the backup log's start line into the process log.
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
        ' An empty licence count puts no cap on the result, so it is what the space alone allows.
        License_BackupsToKeep = ""
        Dim Space_Allows = Backups_To_Keep(Drive, Folder, 1073741824, "")
        ' A line break is added to the log contents so the count still matches when its line is
        ' the last one logged.
        Assert.Contains("Number of backups that could be kept: " & Space_Allows & vbCrLf, Current_Process_Log_Contents & vbCrLf)
        ' A licence count still caps it.
        License_BackupsToKeep = "2"
        ' With a licence count of 2 the result is the smaller of the two, e.g. a space count of 5
        ' gives 2 and a space count of 1 gives 1; the same arguments keep both calls comparable.
        Assert.Equal(Math.Min(2, CDbl(Space_Allows)), CDbl(Backups_To_Keep(Drive, Folder, 1073741824, "")))
        ' Reset outside any Finally, so a failed assert above leaves the count at 2.
        License_BackupsToKeep = ""
    End Sub

    <Fact>
    Public Sub Capture_Old_Log_Takes_A_Log_Without_Its_Completion_Line_As_Incomplete()
        TestMachine.Prepare()
        Dim Previous_Path = Process_Log_Path
        ' The log path points at a temp file that holds only a start line.
        Process_Log_Path = Temp_Folder & "\Slips_Incomplete.LOG"
        IO.File.WriteAllText(Process_Log_Path, "Process started" & vbCrLf)
        Try
            ' Starting from True shows that Capture_Old_Log cleared the flag rather than leaving
            ' it as it was.
            Previous_Process_Log_Complete = True
            Capture_Old_Log()
            Assert.False(Previous_Process_Log_Complete)
        Finally
            IO.File.Delete(Process_Log_Path)
            Process_Log_Path = Previous_Path
        End Try
    End Sub

    <Fact>
    Public Sub Report_Scheduled_Tasks_Forces_An_Update_When_A_Task_Could_Not_Start()
        TestMachine.Prepare()
        ' The task list in English: the status is in its own column, after the task name.
        Dim Tool = OS_System_Folder_Current & "\Schtasks.EXE"
        ' A shell script takes the tool's place and prints a folder line, a header and one row
        ' padded to fixed widths, with the status last.
        IO.File.WriteAllText(Tool, "#!/bin/sh" & vbLf &
            "echo 'Folder: \'" & vbLf &
            "echo 'HostName         TaskName                                 Next Run Time          Status'" & vbLf &
            "printf '%-16s %-40s %-22s %s\n' '" & Computer_Name & "' '" & System_Name & "_Download' 'N/A' 'Could not start'" & vbLf)
        ' The script must be executable to run; its path is given to chmod with forward slashes.
        Process.Start("chmod", "+x " & Replace(Tool, "\", "/")).WaitForExit()
        ' Starting from False shows that the report set the flag; the Finally clears it again.
        Rebuild_System_Tasks = False
        Try
            Report_Scheduled_Tasks()
            Assert.True(Rebuild_System_Tasks)
        Finally
            IO.File.Delete(Tool)
            Rebuild_System_Tasks = False
        End Try
    End Sub

    <Fact>
    Public Sub Single_Folder_Analysis_Logs_A_Folder_It_Cannot_Read()
        TestMachine.Prepare()
        ' Folder_Exists trims the path; the folder object does not, so reading it fails.
        Single_Folder_Analysis(Temp_Folder & " ", 0)
        ' The logged path keeps its trailing space, as passed in.
        Assert.Contains("Problem analyzing folder: " & Temp_Folder & " ", Current_Process_Log_Contents)
    End Sub

    <Fact>
    Public Sub Review_Windows_Updates_Writes_Its_Log_In_A_Home_Folder_With_A_Space()
        TestMachine.Prepare()
        Dim Saved_Home = Home_Folder
        ' A home folder whose name contains a space tests that the paths in the update command
        ' hold together.
        Home_Folder = Temp_Folder & "\Slips Home"
        IO.Directory.CreateDirectory(Home_Folder)
        ' The expected log name joins the computer identifier to the home folder.
        Dim Log_Path = Home_Folder & "\WindowsUpdates_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG"
        Try
            Is_Licensed = True
            Review_Windows_Updates()
            ' The command is not waited for.
            For Tenth = 1 To 100
                If IO.File.Exists(Log_Path) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.True(IO.File.Exists(Log_Path))
        Finally
            Is_Licensed = False
            Home_Folder = Saved_Home
            IO.Directory.Delete(Temp_Folder & "\Slips Home", True)
            ' Also removes any file named by the home path cut off at its space.
            IO.File.Delete(Temp_Folder & "\Slips")
        End Try
    End Sub

    <Fact>
    Public Sub Review_Synology_Data_Replicator_Sync_Reports_A_Log_Without_A_Date()
        TestMachine.Prepare()
        ' The replicator running, its sync enabled, and an empty log beside the desktop.
        Dim Backup = Temp_Folder & "\Backup"
        ' A copy of sleep named Backup gives a running process under that name for 60 seconds.
        IO.File.Copy("/bin/sleep", Backup, True)
        Dim Replicator = Process.Start(Replace(Backup, "\", "/"), "60")
        Using Aux_Key = Registry.CurrentUser.CreateSubKey("Software\Synology\Data Replicator 3")
            Aux_Key.SetValue("SyncMailTimestamp", "1700000000")
        End Using
        Dim Saved_Desktop = Environment.GetEnvironmentVariable("XDG_DESKTOP_DIR")
        ' The desktop is redirected so that drlog.txt, written one folder up, is the log the
        ' review reads.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Temp_Folder & "\Replicator\Desktop")
        IO.Directory.CreateDirectory(Temp_Folder & "\Replicator\Desktop")
        Try
            IO.File.WriteAllText(Temp_Folder & "\Replicator\drlog.txt", "")
            ' An empty log yields the no-timestamp message, which names the log's full path.
            Assert.Equal("No timestamp in log " & Temp_Folder & "\Replicator\drlog.txt", Review_Synology_Data_Replicator_Sync())
        Finally
            ' The process is killed and awaited before its file is deleted.
            Replicator.Kill()
            Replicator.WaitForExit()
            IO.File.Delete(Backup)
            Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Saved_Desktop)
            IO.Directory.Delete(Temp_Folder & "\Replicator", True)
            Registry.CurrentUser.DeleteSubKeyTree("Software\Synology")
        End Try
    End Sub

    <Fact>
    Public Sub Review_Domain_Account_Goes_On_After_Deleting_An_Empty_Control_File()
        TestMachine.Prepare()
        Dim Saved_Domain = User_Domain
        Dim Saved_Server = Environment.GetEnvironmentVariable("LogonServer")
        Dim Control_File = Home_Folder & "\DomainAccount_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG"
        ' The control file holds only the command's success line and nothing about the account.
        IO.File.WriteAllText(Control_File, "The command completed successfully." & vbCrLf)
        Try
            User_Domain = "CONTOSO"
            ' A domain and a logon server are set so the domain account review does not skip the
            ' machine.
            Environment.SetEnvironmentVariable("LogonServer", "\\DC01")
            Review_Domain_Account()
            Assert.False(IO.File.Exists(Control_File))
            ' After the control file is deleted, the review still logs the control file line.
            Assert.Contains("Domain Account control file creation date: " & Control_File & " - 1000", Current_Process_Log_Contents)
        Finally
            User_Domain = Saved_Domain
            Environment.SetEnvironmentVariable("LogonServer", Saved_Server)
            ' Removes the control file in case the review left it in place.
            IO.File.Delete(Control_File)
        End Try
    End Sub

End Class
