' The full backup's rules: which slot of the target (Y1.., Q1.., M1.., W1.., D1..) the next copy
' goes to, the guard that keeps deletions out of the system's folders, and the figures read back
' from RoboCopy's log.
Public Class BackupRulesTests

    ' Slots are "Name:Age" in days, as their time stamp file dates them. Slot N of a tier is
    ' obsolete once older than N periods (Y 365, Q 90, M 31, W 7, D 1 days).
    <Theory>
    <InlineData(3, "", "M1")>                           ' 3 copies keep M1, W1, D1: the highest tier first
    <InlineData(7, "", "Y1")>                           ' 7 keep Y1, Q1, M1-M2, W1-W2, D1
    <InlineData(3, "M1:0 W1:0 D1:0", "")>               ' nothing obsolete: a scheduled backup is skipped
    <InlineData(3, "M1:0 W1:8 D1:5", "W1")>             ' an obsolete weekly comes before an obsolete daily
    <InlineData(4, "M1:0 W1:0 D1:0", "D2")>             ' 4 copies keep a second daily
    <InlineData(4, "M1:0 W1:0 D2:3 D1:2", "D2")>        ' the oldest obsolete slot of the tier
    <InlineData(5, "M1:0 W2:3 W1:8 D2:0 D1:0", "")>     ' W1 is obsolete, but kept while W2 is under a week old
    Public Sub Identify_Target_Backup_Folder_Picks_The_First_Tier_With_A_Missing_Or_Obsolete_Slot(Copies As Integer, Slots As String, Expected As String)
        TestMachine.Prepare()
        Using Target As New Backup_Target(Slots)
            Assert.Equal(Target.Slot(Expected), Identify_Target_Backup_Folder(Target.Folder, Copies))
        End Using
    End Sub

    <Fact>
    Public Sub Identify_Target_Backup_Folder_Reuses_D1_For_A_Manual_Full_Backup()
        TestMachine.Prepare()
        Dim Was_Requested = Requested_Function
        Dim Was_Background = Background_Session
        Using Target As New Backup_Target("M1:0 W1:0 D1:0")
            Requested_Function = "FULLBACKUP"
            Background_Session = False
            Try
                Assert.Equal(Target.Slot("D1"), Identify_Target_Backup_Folder(Target.Folder, 3))
            Finally
                Requested_Function = Was_Requested
                Background_Session = Was_Background
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Identify_Target_Backup_Folder_Removes_The_Slots_Beyond_The_Copies_To_Keep()
        TestMachine.Prepare()
        Using Target As New Backup_Target("W1:0 D2:0 D1:0")
            Identify_Target_Backup_Folder(Target.Folder, 1)
            Assert.True(IO.Directory.Exists(Target.Slot("D1")))
            Assert.False(IO.Directory.Exists(Target.Slot("D2")))
            Assert.False(IO.Directory.Exists(Target.Slot("W1")))
        End Using
    End Sub

    <Fact>
    Public Sub Is_Protected_Refuses_System_Folders_And_Malformed_Paths()
        TestMachine.Prepare()
        Assert.True(Is_Protected("Test", OS_Folder))
        Assert.True(Is_Protected("Test", UCase(OS_Folder) & "\"))
        Assert.True(Is_Protected("Test", "D:\A"))
        Assert.True(Is_Protected("Test", Temp_Folder & "\%Temp%"))
        Assert.True(Is_Protected("Test", Temp_Folder & "\*"))
        Assert.True(Is_Protected("Test", Temp_Folder & "\\Cache"))
        ' Below a protected folder is allowed.
        Assert.False(Is_Protected("Test", OS_Folder & "\Temp"))
    End Sub

    <Fact>
    Public Sub Report_Existing_Backups_Lists_The_Slots_With_Their_Counts()
        TestMachine.Prepare()
        Using Target As New Backup_Target("W1:0 D1:0")
            Report_Existing_Backups(Target.Folder)
            Assert.Contains(" - 2 folders and 0 files", Current_Process_Log_Contents)
            Assert.Contains(Target.Slot("D1") & " - " & Get_Folder_Time_Stamp(Target.Slot("D1")) & " - ", Current_Process_Log_Contents)
        End Using
    End Sub

    <Fact>
    Public Sub Read_Value_From_Log_Reads_The_Figures_Of_A_RoboCopy_Summary()
        TestMachine.Prepare()
        Dim Log = Environment.ExpandEnvironmentVariables("%Temp%") & "\RoboCopy.LOG"
        IO.File.WriteAllText(Log, String.Join(vbCrLf, {
            "------------------------------------------------------------------------------",
            "",
            "               Total    Copied   Skipped  Mismatch    FAILED    Extras",
            "    Dirs :         2         1         1         0         0         0",
            "   Files :         2         2         0         0         0         0",
            "   Bytes :   2.933 m   2.933 k         0         0         0         0",
            "   Times :   0:01:02   0:00:58                       0:00:00   0:00:00",
            "",
            "",
            "   Speed :             3003000 Bytes/sec.",
            "   Speed :             171.833 MegaBytes/min.",
            "   Ended : Wednesday, December 16, 2026 1:08:16 AM",
            ""}))
        Try
            Assert.Equal("2.933 m   2.933 k         0         0         0         0", Read_Value_From_Log(Log, "Bytes : ", "Last", "After"))
            Assert.Equal("3003000 Bytes/sec.", Read_Value_From_Log(Log, "Speed : ", "First", "After"))
            Assert.Equal("171.833 MegaBytes/min.", Read_Value_From_Log(Log, "speed : ", "Last", "After"))
            Assert.Equal("", Read_Value_From_Log(Log, "Tiempo: ", "Last", "After"))
        Finally
            IO.File.Delete(Log)
        End Try
    End Sub

    ' A backup target in the machine's Temp folder holding the given slots, each dated by the
    ' time stamp file a backup leaves in it. Disposing removes it.
    Private Class Backup_Target
        Implements IDisposable
        Public ReadOnly Folder As String = Environment.ExpandEnvironmentVariables("%Temp%") & "\BackupRulesTests"

        Public Sub New(Slots As String)
            If IO.Directory.Exists(Folder) Then IO.Directory.Delete(Folder, True)
            For Each Item In Slots.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim Name_Age = Item.Split(":"c)
                Dim Stamp = Slot(Name_Age(0)) & "\PCAU_Time_Stamp.TXT"
                IO.Directory.CreateDirectory(Slot(Name_Age(0)))
                IO.File.WriteAllText(Stamp, "PCAU")
                IO.File.SetLastWriteTime(Stamp, Now.AddDays(-CInt(Name_Age(1))))
            Next
        End Sub

        ' The slot's full path, as the program names it; "" for no slot.
        Public Function Slot(Name As String) As String
            Return If(Name = "", "", Folder & "\" & Name)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If IO.Directory.Exists(Folder) Then IO.Directory.Delete(Folder, True)
        End Sub
    End Class

End Class
