Imports System.IO
Imports System.Diagnostics
Imports Microsoft.Win32

' The jobs, each through the program's own code on the stand-in machine: the main maintenance run
' started as users start it, and the backup, install and uninstall begun behind the licence and
' installation-code checks, from the state those checks leave when they pass.
Public Class JobsTests

    ' The stand-in machine's root folder, the part of "C:" (stubs/machine).
    Private Shared ReadOnly Machine_Root As String = Environment.GetEnvironmentVariable("SystemDrive")

    ''' <summary>
    ''' Registers a package in the machine's registry, starts the built program as its main run, and
    ''' checks that the run's log lists that package before its completion line.
    ''' </summary>
    <Fact>
    Public Sub Main_Run_Completes_With_The_Machine_Inventory()
        TestMachine.Prepare()
        ' The package entry the inventory should find under the machine's Uninstall key; the
        ' Finally removes it, so later runs never list it.
        Dim Package_Key = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\jobstests_sample"
        Using Aux_Key = Registry.LocalMachine.CreateSubKey(Package_Key)
            Aux_Key.SetValue("DisplayName", "Jobs Sample Tool")
            Aux_Key.SetValue("DisplayVersion", "2.5.1")
            ' Flush commits the values to the registry's store now, because the program started
            ' below is a separate process that reads them from there.
            Aux_Key.Flush()
        End Using
        ' The first run of a new machine only forces an update; later runs find the previous log.
        Dim Log_Path = Home_Folder & "\Main_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG"
        ' Written only when the log is absent, so a log from an earlier run is kept; UTF-16
        ' (Text.Encoding.Unicode) is the encoding the log is read back with below.
        If Not File.Exists(Log_Path) Then File.WriteAllText(Log_Path, Get_System_Time_Stamp() & " - Process completed successfully" & vbCrLf, Text.Encoding.Unicode)
        Try
            ' "Main" is passed to stubs/start as the function to run; the user is the computer's
            ' name followed by $, the form a Windows computer account takes.
            Using Run = Start_Program("Main", Computer_Name, Computer_Name & "$")
                ' WaitForExit takes milliseconds: 180000 ms is 3 minutes. On a timeout the process
                ' is killed before Assert.Fail, so it does not outlive the test.
                If Not Run.WaitForExit(180000) Then
                    Run.Kill()
                    Assert.Fail("The main run did not end within 3 minutes")
                End If
            End Using

            ' Read only after the Using has ended; by then the program's process has exited or
            ' been killed.
            Dim Contents = File.ReadAllText(Log_Path, Text.Encoding.Unicode)
            Dim Package_Line = "SoftInv:" & vbTab & "Jobs Sample Tool" & vbTab & "2.5.1.0" & vbTab & "HKEY_LOCAL_MACHINE\" & Package_Key & vbTab & "Jobs Sample Tool"
            Assert.Contains(Package_Line, Contents)
            ' IndexOf takes the first occurrence of each text, so the completion line must come
            ' after the inventory line.
            Assert.True(Contents.IndexOf("Process completed successfully") > Contents.IndexOf(Package_Line))
            Assert.Contains("Operating System: Microsoft Windows 10 Pro (x64)", Contents)
            Assert.Contains("SN:6A3C91F2 - Type: Local Fixed Disk - Name: Windows", Contents)
        Finally
            ' The False argument keeps DeleteSubKeyTree from throwing when the key is already
            ' gone, so the cleanup also runs after a setup that failed early.
            Registry.LocalMachine.DeleteSubKeyTree(Package_Key, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the program's menu as a user on another computer, closes its windows by title on the X
    ''' display as a close box would, and checks that the program then ends and logs the user's
    ''' request.
    ''' </summary>
    <Fact>
    Public Sub Closing_The_Main_Window_Ends_The_Program()
        TestMachine.Prepare()
        ' A server computer's main window has its close box (License_TerminateEnabled).
        Dim Log_Path = Home_Folder & "\Main_" & Computer_Identifier("WINSERVER01", Computer_Serial_Number) & ".LOG"
        ' A null name makes XOpenDisplay open the display named by the DISPLAY environment
        ' variable; the Finally releases it with XCloseDisplay.
        Dim Display = XOpenDisplay(IntPtr.Zero)
        ' The user is the account running the tests, unlike the computer account the main run
        ' uses; the computer name WINSERVER01 is also part of the log's name.
        Using Run = Start_Program("Menu", "WINSERVER01", Environment.UserName)
            Try
                ' The user closes the licence agreement unanswered, then the main window during the run.
                Close_Window(Display, Wait_For_Window(Display, System_Name & ": " & Get_Text("License Agreement")))
                ' The main window's title is System_Name, " by " and Legal_Corporation.
                ' Wait_For_Window throws after 60 s if no such window appears.
                Close_Window(Display, Wait_For_Window(Display, System_Name & " by " & Legal_Corporation))
                ' 30000 ms gives the program 30 s to end once its window has been closed.
                Assert.True(Run.WaitForExit(30000), "The program went on after its window was closed")
            Finally
                ' Kills the program only when it is still running, so a failed wait or lookup does
                ' not leave it behind.
                If Not Run.HasExited Then Run.Kill()
                ' Runs even when a window was never found, so the display connection is always
                ' released.
                XCloseDisplay(Display)
            End Try
        End Using
        ' Read once the process has ended, so the log is complete.
        Assert.Contains("Application terminated by user request", File.ReadAllText(Log_Path, Text.Encoding.Unicode))
    End Sub

    ''' <summary>
    ''' Runs a manual full backup twice into the same target: the first run copies the sources into
    ''' slot D1, and the second mirrors a deleted file into that same slot.
    ''' </summary>
    <Fact>
    Public Sub Full_Backup_Process_Copies_The_Sources_And_Mirrors_Their_Changes()
        TestMachine.Prepare()
        ' The settings as users write them, "C:\Data" (the machine root is "C:").
        Dim Source = Machine_Root & "\JobsTests\Source"
        ' Machine_Root is the SystemDrive value, so both paths start with the drive, as users
        ' write them.
        Dim Target = Machine_Root & "\JobsTests\Target"
        ' A missing source whose name begins Source's is dropped alone.
        Dim Missing = Machine_Root & "\JobsTests\Sour"
        ' Letters is a subfolder, to check that the copy recurses into subfolders.
        Directory.CreateDirectory(Path.Combine(Source, "Letters"))
        Directory.CreateDirectory(Target)
        ' 2048 and 1024 one-byte characters make 3072 bytes, the 3 Kb reported below; after
        ' Letter.txt is deleted only the 2048 bytes remain, 2 Kb.
        File.WriteAllText(Path.Combine(Source, "Notes.txt"), New String("n"c, 2048))
        File.WriteAllText(Path.Combine(Source, "Letters", "Letter.txt"), New String("l"c, 1024))
        ' The slot for this computer is D1, holding one folder per source named after the source's
        ' full path with every \ and / changed to _. For example, C:\JobsTests\Source becomes
        ' C:_JobsTests_Source.
        Dim Slot = Target & "\" & System_Name & "_Backups_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & "\D1\" & Source.Replace("/", "_").Replace("\", "_")
        Dim Saved_Background_Session = Background_Session
        Try
            ' The licensed state Process_License leaves, with the licence's backup settings; the
            ' backup a user starts from the menu.
            Is_Licensed = True
            ' ";" separates sources. The missing one comes first; the log must still name Source
            ' alone, so only the exact missing entry is dropped, not Source as well.
            License_BackupSource = Missing & ";" & Source
            License_BackupTarget = Target
            ' With one copy to keep, the slot rules keep only D1, and a manual FullBackup reuses
            ' D1, so both runs target the same slot.
            License_BackupsToKeep = "1"
            License_BackupAfterAction = ""
            Process_Name = "FullBackup"
            Requested_Function = "FullBackup"
            ' A session that is not a background session, with FullBackup requested, is the manual
            ' case.
            Background_Session = False

            Full_Backup_Process()

            ' The vbCrLf after Source fails the check if anything else follows it on the same
            ' line, such as the missing source.
            Assert.Contains("Adjusted sources: " & Source & vbCrLf, Current_Process_Log_Contents)
            Assert.Equal(New String("n"c, 2048), File.ReadAllText(Path.Combine(Slot, "Notes.txt")))
            Assert.Equal(New String("l"c, 1024), File.ReadAllText(Path.Combine(Slot, "Letters", "Letter.txt")))
            ' RoboCopy's log is read: its size reaches the process log and the history.
            Assert.Contains("Source " & Source & " - Target: " & Slot & " - 3 Kb - Time ", Current_Process_Log_Contents)
            ' RightToLeft makes Match return the last matching line, so an earlier run's entry in
            ' the shared history is not read. "seconds?" also matches "1 second". The groups are
            ' the target, the seconds and the speed.
            Dim Backup_Line = Text.RegularExpressions.Regex.Match(File.ReadAllText(History_Log, Text.Encoding.Unicode), "Internal Backup: (.*) \(D1\) - 3 Kb - (\d+) seconds? - (.*)/Minute", Text.RegularExpressions.RegexOptions.RightToLeft)
            Assert.Equal(Target, Backup_Line.Groups(1).Value)
            ' The speed is the size over the time shown, per minute.
            Assert.Equal(Format_Size(3072 / CInt(Backup_Line.Groups(2).Value) * 60), Backup_Line.Groups(3).Value)

            File.Delete(Path.Combine(Source, "Letters", "Letter.txt"))
            ' Emptied so the checks below see only the second run's lines.
            Current_Process_Log_Contents = ""
            Full_Backup_Process()

            ' The same slot is mirrored, not emptied and copied again.
            Assert.Contains("Source " & Source & " - Target: " & Slot & " - 2 Kb - Time ", Current_Process_Log_Contents)
            ' No deletion of the slot means the existing copy was kept and brought up to date. The
            ' 2 Kb above is Notes.txt alone.
            Assert.DoesNotContain("Delete_Folder: " & Slot, Current_Process_Log_Contents)
            Assert.True(File.Exists(Path.Combine(Slot, "Notes.txt")))
            ' The mirror removes from the target the file deleted from the source.
            Assert.False(File.Exists(Path.Combine(Slot, "Letters", "Letter.txt")))
        Finally
            ' Puts back the shared program state that later tests read.
            Is_Licensed = False
            License_BackupSource = ""
            License_BackupTarget = ""
            License_BackupsToKeep = ""
            Background_Session = Saved_Background_Session
            ' Removes the source and the target, and every slot inside the target.
            Directory.Delete(Path.Combine(Machine_Root, "JobsTests"), True)
        End Try
    End Sub

    ''' <summary>
    ''' Takes an installation from a declined agreement to a licence request and registration, then
    ''' checks the request, the uninstall key and the Start menu shortcuts.
    ''' </summary>
    <Fact>
    Public Sub Install_Requests_A_Licence_And_Registers_The_Program()
        TestMachine.Prepare()
        Dim Program_Key = Registry_Uninstall_32 & "\" & System_Name
        Dim Menu_Folder = System_Folder_Path("CommonStartMenu") & "\" & System_Name
        ' If the Start menu folder did not lie inside the test's machine root, this assertion
        ' would stop the test before the deletion below.
        Assert.StartsWith(Machine_Root & "\ProgramData\", Menu_Folder)
        ' The test starts with no registration and no menu folder, so what the checks find is what
        ' Review_System wrote.
        Registry.LocalMachine.DeleteSubKeyTree(Program_Key, False)
        If Directory.Exists(Menu_Folder) Then Directory.Delete(Menu_Folder, True)
        ' Initialize_Process has put the program in its home folder before the installation code.
        Dim Program_Path = Home_Folder & "\" & System_Name & ".EXE"
        ' The test assembly stands in for the program only when nothing is at the path;
        ' Program_Copied makes the Finally delete only that copy.
        Dim Program_Copied = Not File.Exists(Program_Path)
        If Program_Copied Then File.Copy(GetType(FormMain).Assembly.Location, Program_Path)
        Dim Saved_Background_Session = Background_Session
        Try
            Process_Name = "Install"
            Requested_Function = "Install"

            ' In the background session the licence agreement takes its default answer, which
            ' declines; an accepted agreement goes on to Create_License_File, as here.
            Assert.False(Request_New_License())
            ' All settings come from the program's current License_ values, in the order the call
            ' takes them. The request file is read back and decrypted below.
            Create_License_File(License_File, License_Affiliate, License_AdminGroup, Computer_Name, Computer_Serial_Number, License_Subscriber, License_Email, License_Phone, License_Comments, License_Purchase_Date, License_Language, License_RequestUpdateConfirmation, License_NotFrequentlyUsed, License_ReceiveEmailAlerts, License_EnableWSUS, License_DNSProtection, License_SystemFlavor, License_TerminateEnabled, License_SilentMode, License_BackupSource, License_BackupTarget, License_BackupsToKeep, License_BackupAfterAction, License_BackupSchedule, License_BackupWarning, License_TasksToDelete, License_PackagesToRemove, License_PackagesToReport, License_PackagesToInstall, License_PackagesToReInstall, License_AutoStartUpServicesReviewExceptions, License_AutoStartUpServicesToSetManual, License_PackagesToIgnoreDuringInventory, License_ShortcutsToRemoveFromDesktop, License_NewInstallDetectionExceptions, License_IEAddOnsToDisable, License_FoldersToDelete, License_FilesToDelete, License_Other, License_Ping, License_PackagesToTrack, "New License request")
            ' The shortcuts are made in the user's session only.
            Background_Session = False
            ' Writes the uninstall entry and the Start menu shortcuts that the assertions below
            ' read.
            Review_System("Install")

            Dim Request = Decrypt_String(Read_File(License_File, False))
            Assert.Contains("ComputerName = " & Computer_Name & vbCrLf, Request)
            Assert.Contains("ComputerSerialNumber = " & Computer_Serial_Number & vbCrLf, Request)
            Assert.Equal(System_Name, Registry.GetValue("HKEY_LOCAL_MACHINE\" & Program_Key, "DisplayName", Nothing))
            ' The uninstall command is the quoted program path followed by the UnInstall argument.
            Assert.Equal("""" & Program_Path & """ UnInstall", Registry.GetValue("HKEY_LOCAL_MACHINE\" & Program_Key, "UninstallString", Nothing))
            ' A shortcut file holds its fields as text lines, so TargetPath followed on the next
            ' line by Arguments=Menu can be matched as one string.
            Assert.Contains("TargetPath=" & Program_Path & vbCrLf & "Arguments=Menu", File.ReadAllText(Menu_Folder & "\" & System_Name & ".LNK"))
            Assert.True(File.Exists(Menu_Folder & "\" & Get_Text("Full Backup") & ".LNK"))
        Finally
            Background_Session = Saved_Background_Session
            ' The licence request must not license later runs.
            File.Delete(License_File)
            ' Only a copy this test made is deleted.
            If Program_Copied Then File.Delete(Program_Path)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up what an install leaves, a registry entry and Start menu shortcuts, then checks that
    ''' UnInstall_Process removes both.
    ''' </summary>
    <Fact>
    Public Sub UnInstall_Process_Removes_The_Registration_And_Shortcuts()
        TestMachine.Prepare()
        Dim Program_Key = Registry_Uninstall_32 & "\" & System_Name
        Dim Menu_Folder = System_Folder_Path("CommonStartMenu") & "\" & System_Name
        ' Guards the setup and the removal that follow, so they stay inside the test's machine
        ' root.
        Assert.StartsWith(Machine_Root & "\ProgramData\", Menu_Folder)
        ' What an install leaves, written as Review_System writes it.
        Registry_Write("HKEY_LOCAL_MACHINE", Program_Key, "DisplayName", System_Name, "String")
        Registry_Write("HKEY_LOCAL_MACHINE", Program_Key, "UninstallString", """" & Home_Folder & "\" & System_Name & ".EXE"" UnInstall", "String")
        Create_Folder(Menu_Folder)
        Dim Program_Path = GetType(FormMain).Assembly.Location
        Create_Shortcut(Menu_Folder, System_Name, Program_Path, "Menu", "")
        Create_Shortcut(Menu_Folder, Get_Text("History"), Program_Path, "History", "")
        ' Confirms that the setup made the shortcut, so the later check on the folder's absence
        ' means something.
        Assert.True(File.Exists(Menu_Folder & "\" & System_Name & ".LNK"))
        ' Saved because UnInstall_Process forces License_SystemFlavor for its own run.
        Dim Saved_Flavor = License_SystemFlavor
        Try
            Process_Name = "UnInstall"
            Requested_Function = "UnInstall"

            UnInstall_Process(False)

            ' OpenSubKey returns Nothing for a key that does not exist.
            Assert.Null(Registry.LocalMachine.OpenSubKey(Program_Key))
            ' The whole folder goes, including the second shortcut, not just the shortcut files.
            Assert.False(Directory.Exists(Menu_Folder))
        Finally
            ' UnInstall_Process forces these for its own run.
            Is_Licensed = False
            License_SystemFlavor = Saved_Flavor
        End Try
    End Sub

    ''' <summary>
    ''' Registers a package whose uninstall program is a shell script, and checks that
    ''' Standard_Uninstall runs it with the registered arguments and records the removal.
    ''' </summary>
    <Fact>
    Public Sub Standard_Uninstall_Runs_The_Package_Uninstall_Program()
        TestMachine.Prepare()
        Dim Package_Key = Registry_Uninstall_Current & "\contoso_cleaner"
        Dim Folder = Path.Combine(Machine_Root, "Program Files", "Contoso")
        Dim Marker = Path.Combine(Folder, "ran.txt")
        Directory.CreateDirectory(Folder)
        ' The package's uninstall program: it notes its arguments and removes its entry from the
        ' file-backed registry, as an uninstaller does from another process.
        File.WriteAllText(Path.Combine(Folder, "uninstall.exe"), "#!/bin/sh" & vbLf &
            "echo ""$@"" > """ & Marker & """" & vbLf &
            "rm -r ""$MONO_REGISTRY_PATH/LocalMachine/" & Package_Key.ToLower().Replace("\", "/") & """" & vbLf)
        ' chmod +x makes the script runnable; its first line names /bin/sh, so the .exe name does
        ' not matter.
        Process.Start("chmod", "+x """ & Path.Combine(Folder, "uninstall.exe") & """").WaitForExit()
        Using Aux_Key = Registry.LocalMachine.CreateSubKey(Package_Key)
            Aux_Key.SetValue("DisplayName", "Contoso Cleaner")
            Aux_Key.SetValue("DisplayVersion", "3.1")
            ' The quoted program path followed by /S; the marker must hold exactly "/S", which
            ' shows the arguments were passed through.
            Aux_Key.SetValue("UninstallString", """" & Machine_Root & "\Program Files\Contoso\uninstall.exe"" /S")
            Aux_Key.Flush()
        End Using
        ' The history's length before the run, or 0 with no history, so only text this run appends
        ' is searched below.
        Dim History_Start = If(File.Exists(History_Log), File.ReadAllText(History_Log, Text.Encoding.Unicode).Length, 0)
        ' Mono keeps the values of a key this process has read even once its folder is gone; the
        ' list of subkeys is read afresh, as another process would see it.
        Dim Listed = Function() Registry.LocalMachine.OpenSubKey(Registry_Uninstall_Current).GetSubKeyNames().Contains("contoso_cleaner")
        Try
            ' The licensed state that Process_License leaves when it passes, which the job
            ' expects.
            Is_Licensed = True

            Assert.True(Standard_Uninstall("Contoso Cleaner", "", "", ""))

            Assert.Equal("/S", File.ReadAllText(Marker).Trim())
            ' Listed reads the subkey names afresh, so it shows that the script's removal took
            ' effect.
            Assert.False(Listed())
            ' The version written as 3.1 is recorded in four parts, as 3.1.0.0.
            Assert.Contains(Get_Text("Removed") & ": Contoso Cleaner (3.1.0.0)", File.ReadAllText(History_Log, Text.Encoding.Unicode).Substring(History_Start))
        Finally
            Is_Licensed = False
            ' Deletes the key only when the script did not, because DeleteSubKeyTree without False
            ' throws on a missing key.
            If Listed() Then Registry.LocalMachine.DeleteSubKeyTree(Package_Key)
            Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub Initialize_Environment_Takes_The_Home_RoboCopy_Without_A_System_Copy()
        TestMachine.Prepare()
        Dim System_Copy = OS_System_Folder_Current & "\RoboCopy.EXE"
        ' The system copy is renamed rather than deleted, so the Finally can move it back.
        File.Move(System_Copy, System_Copy & ".Hidden")
        Try
            Initialize_Environment()
            Assert.Equal(Home_Folder & "\RoboCopy.EXE", RoboCopy_Path)
        Finally
            File.Move(System_Copy & ".Hidden", System_Copy)
            ' Run again after the restore, so RoboCopy_Path points at the system copy for later
            ' tests.
            Initialize_Environment()
        End Try
    End Sub

    <Fact>
    Public Sub Review_System_Opens_The_Temp_Folder_To_No_Other_Account()
        TestMachine.Prepare()
        Review_System("Update")
        ' The logged command names the quoted Temp path with the options /E /C /T /G and grants
        ' full control to Administrators only.
        Assert.Contains("""" & Environment.ExpandEnvironmentVariables("%Temp%") & """ /E /C /T /G Administrators:F", Current_Process_Log_Contents)
    End Sub

    <Fact>
    Public Sub Software_Inventory_Keeps_The_Last_Browser_Add_On()
        TestMachine.Prepare()
        Dim Package_Key = Registry_Uninstall_Current & "\jobstests_inventory"
        Using Aux_Key = Registry.LocalMachine.CreateSubKey(Package_Key)
            Aux_Key.SetValue("DisplayName", "Jobs Inventory Tool")
            Aux_Key.SetValue("DisplayVersion", "1.0")
        End Using
        Dim Saved_Addons = Installed_IE_Addons
        Try
            ' The array's last element is Nothing; the add-on line before it must still reach the
            ' inventory, alongside the registry package.
            Installed_IE_Addons = New Object() {"SoftInv:" & vbTab & "IEAddOn: Jobs Toolbar" & vbTab & "IEAddon" & vbTab & "HKEY_CURRENT_USER\X\{1}" & vbTab & "N/A" & vbTab & "False" & vbTab & "False", Nothing}
            Software_Inventory(False)
            Assert.Contains("IEAddOn: Jobs Toolbar", Installed_Packages_Contents)
            Assert.Contains("Jobs Inventory Tool", Installed_Packages_Contents)
        Finally
            Installed_IE_Addons = Saved_Addons
            Registry.LocalMachine.DeleteSubKeyTree(Package_Key, False)
        End Try
    End Sub

    ''' <summary>
    ''' Upgrades an installed 1.5 to a package whose minimum is 2.0 with an installer that registers
    ''' 2.1, then checks that the new version is logged and that the definition's reboot warning
    ''' leads to a restart request.
    ''' </summary>
    <Fact>
    Public Sub Package_Review_Process_Requests_A_Restart_After_A_Major_Upgrade()
        TestMachine.Prepare()
        ' The folder of the Uninstall key in the file-backed registry, in lower case with /
        ' separators, so the installer script can change the keys directly.
        Dim Uninstall_Folder = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") & "/LocalMachine/" & Registry_Uninstall_Current.ToLower().Replace("\", "/")
        Using Aux_Key = Registry.LocalMachine.CreateSubKey(Registry_Uninstall_Current & "\jobstests_suite_1")
            Aux_Key.SetValue("DisplayName", "Jobs Suite")
            Aux_Key.SetValue("DisplayVersion", "1.5")
        End Using
        ' The media the download step finds in Temp, and the installer: it replaces the old
        ' registration by the new one (2.1), as another process.
        File.WriteAllText(Temp_Folder & "\JobsSuite_Ver_2_0_0_0.EXE", "media")
        Dim Installer = Home_Folder & "\JobsSuiteSetup.EXE"
        ' The script deletes the 1.5 subkey and writes a new subkey whose values.xml holds
        ' DisplayName and DisplayVersion 2.1.
        File.WriteAllText(Installer, "#!/bin/sh" & vbLf &
            "rm -r """ & Uninstall_Folder & "/jobstests_suite_1""" & vbLf &
            "mkdir -p """ & Uninstall_Folder & "/jobstests_suite_2""" & vbLf &
            "printf '<values>\n<value name=""DisplayName"" type=""string"">Jobs Suite</value>\n<value name=""DisplayVersion"" type=""string"">2.1</value>\n</values>\n' > """ & Uninstall_Folder & "/jobstests_suite_2/values.xml""" & vbLf)
        ' The path's \ are turned into / for chmod; the script must be executable for the review
        ' to run it.
        Process.Start("chmod", "+x """ & Installer.Replace("\", "/") & """").WaitForExit()
        Dim Saved_Definitions = Package_Definitions_Contents
        ' Minimum_Version 2.0 is above the installed 1.5, so the package needs the upgrade.
        ' Install_Command starts with Home_Folder, the folder where the installer was written.
        Package_Definitions_Contents = "[Jobs Suite]" & vbCrLf & "Minimum_Version = 2.0" & vbCrLf & "Install_File = JobsSuite.EXE" & vbCrLf &
                                       "Install_Command = Home_Folder\JobsSuiteSetup.EXE" & vbCrLf & "Reboot_Warning = Reboot required depending on versions" & vbCrLf
        Try
            Is_Licensed = True
            ' Cleared, so a "Restart" found afterwards can only come from this review.
            Shutdown_Request = ""
            Package_Review_Process("Jobs Suite")
            ' The version is read from the new subkey and shown in four parts: 2.1 becomes
            ' 2.1.0.0.
            Assert.Contains("Jobs Suite " & Get_Text("Installed version") & ": 2.1.0.0", Current_Process_Log_Contents)
            Assert.Equal("Restart", Shutdown_Request)
        Finally
            Is_Licensed = False
            Shutdown_Request = ""
            Package_Definitions_Contents = Saved_Definitions
            ' The list of subkeys is read afresh; the values of a key read once are cached.
            For Each Name In {"jobstests_suite_1", "jobstests_suite_2"}
                ' Deletes only the subkeys that are still listed, since the installer may already
                ' have removed jobstests_suite_1.
                If Registry.LocalMachine.OpenSubKey(Registry_Uninstall_Current).GetSubKeyNames().Contains(Name) Then Registry.LocalMachine.DeleteSubKeyTree(Registry_Uninstall_Current & "\" & Name)
            Next
            File.Delete(Installer)
            File.Delete(Media_Cache_Folder & "\JobsSuite_Ver_2_0_0_0.EXE")
        End Try
    End Sub

    ''' <summary>
    ''' Registers an antivirus package whose uninstall string is only a quoted program with /S, and
    ''' checks that the post-verification tasks still reach the virus definitions step.
    ''' </summary>
    <Fact>
    Public Sub Post_Verification_Tasks_Go_On_With_An_Antivirus_Uninstall_String_Without_Product_Code()
        TestMachine.Prepare()
        Dim Package_Key = Registry_Uninstall_Current & "\jobstests_norton"
        Using Aux_Key = Registry.LocalMachine.CreateSubKey(Package_Key)
            Aux_Key.SetValue("DisplayName", "Norton AntiVirus")
            Aux_Key.SetValue("DisplayVersion", "22.1")
            Aux_Key.SetValue("UninstallString", """C:\Program Files\Norton\Uninstall.exe"" /S")
        End Using
        Try
            ' The third and fourth arguments are empty and the package's key is given with its
            ' full hive prefix.
            Post_Verification_Tasks("Norton Antivirus", "22.1", "", "", "22.1", False, "HKEY_LOCAL_MACHINE\" & Package_Key, False)
            ' The definitions folder does not exist on this machine, so this log line shows that
            ' the tasks went on after reading the uninstall string.
            Assert.Contains("Can not find virus definitions folder", Current_Process_Log_Contents)
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(Package_Key, False)
        End Try
    End Sub

    ''' <summary>
    ''' Registers a browser whose uninstall string is its setup program with --uninstall, and checks
    ''' that the logged command has --force-uninstall appended.
    ''' </summary>
    <Fact>
    Public Sub Standard_Single_Uninstall_Makes_A_Browser_Uninstall_Silent()
        TestMachine.Prepare()
        Dim Package_Key = Registry_Uninstall_Current & "\jobstests_browser"
        Dim Setup = Machine_Root & "\Program Files\Google\Chrome\Application\setup.exe"
        Using Aux_Key = Registry.LocalMachine.CreateSubKey(Package_Key)
            Aux_Key.SetValue("DisplayName", "Jobs Browser")
            Aux_Key.SetValue("DisplayVersion", "120.0")
            Aux_Key.SetValue("UninstallString", """" & Setup & """ --uninstall")
        End Using
        Try
            Is_Licensed = True
            Standard_Single_Uninstall("Jobs Browser", "HKEY_LOCAL_MACHINE\" & Package_Key, "")
            ' The original command is kept unchanged, with the extra switch after it.
            Assert.Contains("Adjusted uninstall command: """ & Setup & """ --uninstall --force-uninstall", Current_Process_Log_Contents)
        Finally
            Is_Licensed = False
            Registry.LocalMachine.DeleteSubKeyTree(Package_Key, False)
        End Try
    End Sub

    ' Starts the built program as users start it (stubs/start) on the test's machine, as the given
    ' computer and user.
    Private Shared Function Start_Program(Aux_Function As String, Aux_Computer As String, Aux_User As String) As Process
        ' Walks up from the test binaries' folder to the first folder that holds stubs/start; if
        ' none is found, Folder becomes Nothing at the root and the loop throws.
        Dim Folder = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(Folder.FullName, "stubs", "start"))
            Folder = Folder.Parent
        Loop
        ' bash runs the start script with the function as its argument; both output streams are
        ' redirected.
        Dim Start As New ProcessStartInfo("bash", """" & Path.Combine(Folder.FullName, "stubs", "start") & """ " & Aux_Function) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' The program reads the computer and user from these variables, and the machine root from
        ' PCAUTOUPDATE_MACHINE.
        Start.EnvironmentVariables("ComputerName") = Aux_Computer
        Start.EnvironmentVariables("UserName") = Aux_User
        Start.EnvironmentVariables("PCAUTOUPDATE_MACHINE") = Machine_Root
        Dim Run = Process.Start(Start)
        ' Reading both streams asynchronously keeps them drained; a full pipe could otherwise
        ' stall the program.
        Run.BeginOutputReadLine()
        Run.BeginErrorReadLine()
        Return Run
    End Function

    ' The program's windows, on the X display the tests run on: the first top-level window with
    ' the title, and the close a window manager's close box sends (WM_DELETE_WINDOW).
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (Name As IntPtr) As IntPtr
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (Display As IntPtr) As Integer
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (Display As IntPtr) As IntPtr
    Private Declare Function XQueryTree Lib "libX11.so.6" (Display As IntPtr, Window As IntPtr, ByRef Root As IntPtr, ByRef Parent As IntPtr, ByRef Children As IntPtr, ByRef Count As Integer) As Integer
    ''' <summary>
    ''' Returns nonzero when the window has a name, which is passed back through Name.
    ''' </summary>
    Private Declare Function XFetchName Lib "libX11.so.6" (Display As IntPtr, Window As IntPtr, ByRef Name As IntPtr) As Integer
    Private Declare Function XInternAtom Lib "libX11.so.6" (Display As IntPtr, Name As String, Only_If_Exists As Boolean) As IntPtr
    Private Declare Function XSendEvent Lib "libX11.so.6" (Display As IntPtr, Window As IntPtr, Propagate As Boolean, Mask As IntPtr, Message As Long()) As Integer
    Private Declare Function XFlush Lib "libX11.so.6" (Display As IntPtr) As Integer

    ''' <summary>
    ''' Polls the root window's direct children every 20 ms for up to 60 s, matching titles exactly,
    ''' and throws TimeoutException when none matches in time.
    ''' </summary>
    Private Shared Function Wait_For_Window(Display As IntPtr, Title As String) As IntPtr
        Dim Started = Now
        Do While (Now - Started).TotalSeconds < 60
            Dim Root, Parent, Children, Name As IntPtr
            Dim Count As Integer
            XQueryTree(Display, XDefaultRootWindow(Display), Root, Parent, Children, Count)
            For Index = 0 To Count - 1
                ' Children points to Count window handles laid out one after another, each
                ' IntPtr.Size bytes long.
                Dim Window = Runtime.InteropServices.Marshal.ReadIntPtr(Children, Index * IntPtr.Size)
                If XFetchName(Display, Window, Name) <> 0 AndAlso Runtime.InteropServices.Marshal.PtrToStringAnsi(Name) = Title Then Return Window
            Next
            Threading.Thread.Sleep(20)
        Loop
        Throw New TimeoutException("No window: " & Title)
    End Function

    Private Shared Sub Close_Window(Display As IntPtr, Window As IntPtr)
        ' An XClientMessageEvent in the 24 longs of an XEvent: type ClientMessage (33), serial,
        ' send_event, display, window, message_type WM_PROTOCOLS, format 32, data WM_DELETE_WINDOW.
        Dim Message(23) As Long
        ' Fields 1 and 2 (serial and send_event) stay 0; the X server fills them in for a sent
        ' event.
        Message(0) = 33
        Message(3) = Display.ToInt64()
        Message(4) = Window.ToInt64()
        Message(5) = XInternAtom(Display, "WM_PROTOCOLS", False).ToInt64()
        ' Format 32 means the data are read as longs, so data starts with the WM_DELETE_WINDOW
        ' atom at index 7.
        Message(6) = 32
        Message(7) = XInternAtom(Display, "WM_DELETE_WINDOW", False).ToInt64()
        ' Propagate False with an event mask of 0 delivers the message to the client that created
        ' the window.
        XSendEvent(Display, Window, False, IntPtr.Zero, Message)
        ' Xlib buffers requests; XFlush sends the event now rather than at the next call.
        XFlush(Display)
    End Sub

End Class
