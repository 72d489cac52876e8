Imports Microsoft.Win32

' The rules that the jobs rest on: versions, INI and licence values, lists, the encoding of
' the stored definition files and the computer identifier; the system folders, the registry
' look-ups, group membership and the exit codes of external commands.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tests share module-level state and real registry keys, which is why the assembly attribute
''' turns off parallel runs; each test that changes a global or a key restores it in Finally.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub Is_Lower_Version_Compares_Part_By_Part()
        Assert.True(Is_Lower_Version("1.2.3.4", "1.2.10.0"))
        Assert.False(Is_Lower_Version("2.0", "1.9.9.9"))
        Assert.False(Is_Lower_Version("1.2.3.4", "1.2.3.4"))
        ' A missing version always counts as lower.
        Assert.True(Is_Lower_Version("", "1.0"))
    End Sub

    <Fact>
    Public Sub Get_INI_Value_Reads_The_Key_Of_Its_Section()
        Dim Contents = "[License]" & vbCrLf & "Email = a@b.com" & vbCrLf & "[Backup]" & vbCrLf & "Email = c@d.com" & vbCrLf
        ' Email appears in two sections; only the named section is searched, and a section that
        ' does not exist gives "".
        Assert.Equal("c@d.com", Get_INI_Value(Contents, "Backup", "Email", " = "))
        Assert.Equal("", Get_INI_Value(Contents, "Commands", "Email", " = "))
    End Sub

    <Fact>
    Public Sub Combine_License_Value_Joins_Licence_Admin_Group_And_All()
        License_AdminGroup = "Corp"
        AdminGroup_Contents = "[AdminGroup_Corp]" & vbCrLf & "TasksToDelete = GroupTask" & vbCrLf
        All_Admingroups_Contents = "[AdminGroup_All]" & vbCrLf & "TasksToDelete = AllTask" & vbCrLf
        License_Contents = "[Commands]" & vbCrLf & "TasksToDelete = OwnTask" & vbCrLf
        ' With True the values join in order: the licence's own, then the section AdminGroup_ plus
        ' License_AdminGroup, then AdminGroup_All, separated by ";". With False the result is the
        ' licence's value while it has one, and the group's otherwise.
        Assert.Equal("OwnTask;GroupTask;AllTask", Combine_License_Value("Commands", "TasksToDelete", True, ";"))
        Assert.Equal("OwnTask", Combine_License_Value("Commands", "TasksToDelete", False, ";"))
        ' Without a licence the admin group and All values are still read.
        License_Contents = ""
        Assert.Equal("GroupTask", Combine_License_Value("Commands", "TasksToDelete", False, ";"))
    End Sub

    <Fact>
    Public Sub Is_On_List_Matches_Whole_Items_Or_Parts()
        ' Match compares whole items without regard to case: "beta" finds Beta, while "Bet" finds
        ' nothing.
        Assert.True(Is_On_List("Alpha;Beta", "beta", "Match"))
        Assert.False(Is_On_List("Alpha;Beta", "Bet", "Match"))
        ' With Partial, the list item "Reader" is found inside the longer text "Acrobat Reader
        ' DC".
        Assert.True(Is_On_List("Reader", "Acrobat Reader DC", "Partial"))
        Assert.False(Is_On_List("", "Reader", "<>"))
    End Sub

    <Fact>
    Public Sub Manage_List_Adds_And_Removes_Whole_Entries()
        Dim List As Object = "Alpha"
        ' Add appends after a ";", and Remove takes out the whole entry together with its
        ' separator, leaving "Gamma".
        Manage_List("Test", List, "Add", "Gamma")
        Assert.Equal("Alpha;Gamma", List)
        Manage_List("Test", List, "Remove", "Alpha")
        Assert.Equal("Gamma", List)
    End Sub

    <Fact>
    Public Sub Encrypt_String_Round_Trips_Through_Decrypt_String()
        Dim Text = "[License]" & vbNewLine & "ComputerName = PC-01"
        ' The stored form starts with the "###" marker and does not show the plain text;
        ' decrypting it gives back the text exactly, line break included.
        Dim Stored = Encrypt_String(Text)
        Assert.StartsWith("###", Stored)
        Assert.DoesNotContain("License", Stored)
        Assert.Equal(Text, Decrypt_String(Stored))
    End Sub

    <Fact>
    Public Sub Computer_Identifier_Joins_Cleaned_Name_And_Serial()
        ' "pc-01" becomes PC01 and "ab 1.2" becomes AB12 once upper-cased and stripped of the
        ' dash, space and dot, then the two are joined by "_". An empty serial adds no "_", and
        ' the "_" inside a name is dropped.
        Assert.Equal("PC01_AB12", Computer_Identifier("pc-01", "ab 1.2"))
        Assert.Equal("PC01", Computer_Identifier("pc_01", ""))
    End Sub

    <Fact>
    Public Sub System_Folder_Path_Reads_The_Registry_Before_Version_6()
        TestMachine.Prepare()
        Dim Previous_Version = OS_Version_Number
        ' A version below 6 sends System_Folder_Path to the Explorer Shell Folders key; the
        ' Finally block restores the real version.
        OS_Version_Number = "5.1.2600"
        Try
            Assert.Equal(Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\Common Desktop"), System_Folder_Path("CommonDesktop"))
        Finally
            OS_Version_Number = Previous_Version
        End Try
    End Sub

    <Fact>
    Public Sub Registry_Read_Returns_Multi_String_And_Binary_Values()
        TestMachine.Prepare()
        ' The values are written directly through Microsoft.Win32, so that Registry_Read is
        ' checked on kinds it did not write: a multi-string comes back as a string array and
        ' binary data as a byte array.
        Using Aux_Key = Registry.CurrentUser.CreateSubKey("Software\Rules_Read")
            Aux_Key.SetValue("Multi", New String() {"One", "Two"}, RegistryValueKind.MultiString)
            Aux_Key.SetValue("Binary", New Byte() {1, 2}, RegistryValueKind.Binary)
        End Using
        Try
            Assert.Equal(New String() {"One", "Two"}, Registry_Read("HKEY_CURRENT_USER\Software\Rules_Read\Multi"))
            Assert.Equal(New Byte() {1, 2}, Registry_Read("HKEY_CURRENT_USER\Software\Rules_Read\Binary"))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree("Software\Rules_Read")
        End Try
    End Sub

    <Fact>
    Public Sub Get_Registered_Key_Returns_Every_Match_Of_A_Hive_When_All_Are_Asked()
        TestMachine.Prepare()
        ' Both uninstall keys share the DisplayName prefix, so with the last argument True both
        ' key paths, without a hive, must be returned rather than only the first match.
        For Each Name In {"rules_one", "rules_two"}
            Using Aux_Key = Registry.CurrentUser.CreateSubKey(Registry_Uninstall_Current & "\" & Name)
                Aux_Key.SetValue("DisplayName", "Rules Scan Product " & Name)
            End Using
        Next
        Try
            Dim Keys = Get_Registered_Key("Rules Scan Product", "", "", True)
            Assert.Contains(Registry_Uninstall_Current & "\rules_one", Keys)
            Assert.Contains(Registry_Uninstall_Current & "\rules_two", Keys)
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(Registry_Uninstall_Current & "\rules_one")
            Registry.CurrentUser.DeleteSubKeyTree(Registry_Uninstall_Current & "\rules_two")
        End Try
    End Sub

    <Fact>
    Public Sub Get_Version_File_Takes_The_Folder_Of_An_Uninstaller_In_A_Dotted_Folder()
        TestMachine.Prepare()
        Dim Package_Key = Registry_Uninstall_Current & "\rules_dotted"
        Dim Saved_Definitions = Package_Definitions_Contents
        ' The uninstaller sits in a folder whose name holds a dot, and its path is quoted and
        ' followed by /S. The RegistryUninstallStringFolder token must become that whole folder,
        ' and the log shows the resulting path upper-cased.
        Using Aux_Key = Registry.LocalMachine.CreateSubKey(Package_Key)
            Aux_Key.SetValue("DisplayName", "Rules Dotted Tool")
            Aux_Key.SetValue("UninstallString", """C:\Program Files\Vendor.Suite\uninst.exe"" /S")
        End Using
        Package_Definitions_Contents = "[Rules Dotted Tool]" & vbCrLf & "Version_File = RegistryUninstallStringFolder\App.exe" & vbCrLf
        Try
            Get_Version_File("Rules Dotted Tool", "HKEY_LOCAL_MACHINE\" & Package_Key)
            Assert.Contains("VENDOR.SUITE\APP.EXE", Current_Process_Log_Contents)
        Finally
            Package_Definitions_Contents = Saved_Definitions
            Registry.LocalMachine.DeleteSubKeyTree(Package_Key, False)
        End Try
    End Sub

    <Fact>
    Public Sub Is_Group_Member_Expands_A_Group_Whose_Name_Begins_Another_Already_Expanded()
        TestMachine.Prepare()
        ' Rules_Staff_Plus begins with the name Rules_Staff, and Rules_User belongs only to
        ' Rules_Staff, so the check succeeds only if Rules_Staff is still expanded after
        ' Rules_Staff_Plus.
        Dim Added As New List(Of PCAutoUpdate.Management.ManagementObject)
        For Each Aux_Group In {New String() {"Rules_Top", Computer_Name & "/Rules_Staff_Plus;" & Computer_Name & "/Rules_Staff"},
                               New String() {"Rules_Staff_Plus", Computer_Name & "/Rules_Other"},
                               New String() {"Rules_Staff", Computer_Name & "/Rules_User"}}
            Dim Aux_Item As New PCAutoUpdate.Management.ManagementObject("Win32_Group")
            Aux_Item.Values("Name") = Aux_Group(0)
            Aux_Item.Values("Domain") = Computer_Name
            Aux_Item.Values("Members") = Split(Aux_Group(1), ";")
            ' Each group is added to the instances the group queries read, and removed in Finally
            ' so that later tests see the list as it was.
            Stand_In_Machine.Instances().Add(Aux_Item)
            Added.Add(Aux_Item)
        Next
        Try
            Assert.True(Is_Group_Member(Computer_Name & "/Rules_Top", Computer_Name & "/Rules_User"))
        Finally
            For Each Aux_Item In Added
                Stand_In_Machine.Instances().Remove(Aux_Item)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub Launch_External_Command_Keeps_The_Failures_Of_Copies_And_Installers()
        TestMachine.Prepare()
        ' A copy tool that cannot start keeps the 99 of a failed start.
        Assert.Equal(99, CInt(Launch_External_Command(Temp_Folder & "\Rules_Missing\RoboCopy.EXE", """a"" ""b""", True, True, False)))
        ' An installer's error (87, a wrong command line) is kept.
        Dim Installer = Temp_Folder & "\Rules_MsiExec.EXE"
        ' The "installer" is a shell script that exits with its first argument; chmod makes it
        ' runnable, with the path converted to forward slashes.
        IO.File.WriteAllText(Installer, "#!/bin/sh" & vbLf & "exit $1" & vbLf)
        Process.Start("chmod", "+x " & Replace(Installer, "\", "/")).WaitForExit()
        Try
            ' Passing 87 makes the process end with 87, which must come back unchanged as the
            ' result.
            Assert.Equal(87, CInt(Launch_External_Command(Installer, "87", True, True, False)))
        Finally
            IO.File.Delete(Installer)
        End Try
    End Sub

End Class
