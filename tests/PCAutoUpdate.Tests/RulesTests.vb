' The rules that the jobs rest on: versions, INI and licence values, lists, the encoding of
' the stored definition files and the computer identifier.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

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
        Assert.Equal("c@d.com", Get_INI_Value(Contents, "Backup", "Email", " = "))
        Assert.Equal("", Get_INI_Value(Contents, "Commands", "Email", " = "))
    End Sub

    <Fact>
    Public Sub Combine_License_Value_Joins_Licence_Admin_Group_And_All()
        License_AdminGroup = "Corp"
        AdminGroup_Contents = "[AdminGroup_Corp]" & vbCrLf & "TasksToDelete = GroupTask" & vbCrLf
        All_Admingroups_Contents = "[AdminGroup_All]" & vbCrLf & "TasksToDelete = AllTask" & vbCrLf
        License_Contents = "[Commands]" & vbCrLf & "TasksToDelete = OwnTask" & vbCrLf
        Assert.Equal("OwnTask;GroupTask;AllTask", Combine_License_Value("Commands", "TasksToDelete", True, ";"))
        Assert.Equal("OwnTask", Combine_License_Value("Commands", "TasksToDelete", False, ";"))
        ' Without a licence the admin group and All values are still read.
        License_Contents = ""
        Assert.Equal("GroupTask", Combine_License_Value("Commands", "TasksToDelete", False, ";"))
    End Sub

    <Fact>
    Public Sub Is_On_List_Matches_Whole_Items_Or_Parts()
        Assert.True(Is_On_List("Alpha;Beta", "beta", "Match"))
        Assert.False(Is_On_List("Alpha;Beta", "Bet", "Match"))
        Assert.True(Is_On_List("Reader", "Acrobat Reader DC", "Partial"))
        Assert.False(Is_On_List("", "Reader", "<>"))
    End Sub

    <Fact>
    Public Sub Manage_List_Adds_And_Removes_Whole_Entries()
        Dim List As Object = "Alpha"
        Manage_List("Test", List, "Add", "Gamma")
        Assert.Equal("Alpha;Gamma", List)
        Manage_List("Test", List, "Remove", "Alpha")
        Assert.Equal("Gamma", List)
    End Sub

    <Fact>
    Public Sub Encrypt_String_Round_Trips_Through_Decrypt_String()
        Dim Text = "[License]" & vbNewLine & "ComputerName = PC-01"
        Dim Stored = Encrypt_String(Text)
        Assert.StartsWith("###", Stored)
        Assert.DoesNotContain("License", Stored)
        Assert.Equal(Text, Decrypt_String(Stored))
    End Sub

    <Fact>
    Public Sub Computer_Identifier_Joins_Cleaned_Name_And_Serial()
        Assert.Equal("PC01_AB12", Computer_Identifier("pc-01", "ab 1.2"))
        Assert.Equal("PC01", Computer_Identifier("pc_01", ""))
    End Sub

End Class
