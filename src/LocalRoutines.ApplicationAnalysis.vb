' Finds an application's install folders, either from a given path or from Windows uninstall
' registry entries, and runs a folder analysis on each one. It also reviews every standard package
' found in the package definitions text. Analyze_Application chooses the source of folders.
' Analyze_Application_Subkeys reads the tree's own values, then the values of related subkeys.
' Analyze_Application_Values appends each existing folder to the semicolon list Aux_Folders, which
' is passed ByRef through both calls. Review_All_Standard_Packages pulls section names out of the
' definitions and passes each eligible package to Package_Review_Process.
Partial Module LocalRoutines
    Public Sub Analyze_Application(Aux_String)
        Dim Aux_Item
        ' Debug messages stay off for the whole routine, including empty input, and are switched
        ' back on at the end.
        Disable_Debug_Messages(True)
        If Not (Is_Empty(Aux_String)) Then
            Log_Message("Normal", "Analyzing Application: " & Aux_String)
            Log_Indent("+")
            Dim Aux_Folders = ""
            Log_Message("Normal", "Registry details")
            Log_Indent("+")
            If InStr(Aux_String, ":\") = 0 Then 'Not an installation folder if there is no :\
                ' A registry path such as "HKEY_LOCAL_MACHINE\Software\X" is analyzed directly
                ' with no registration names, so only that key's own values are read.
                If UCase(Left(Aux_String, 2)) = "HK" Then
                    Analyze_Application_Subkeys(Aux_String, "", "", Aux_Folders)
                Else
                    ' The names to match are the input plus the package's
                    ' Other_Registration_Names, cleaned as one semicolon list.
                    Dim Aux_Registration_Names = Clean_List(Aux_String & ";" & Get_Package_Definition_Value(Aux_String, "Other_Registration_Names", ""), ";")
                    Dim Aux_Keys = Clean_List(Aux_String, ";")
                    Log_Message("Normal", "Names: " & Aux_Registration_Names)
                    Log_Message("Normal", "Keys: " & Aux_Keys)
                    Analyze_Application_Subkeys("HKEY_CURRENT_USER\" & Registry_Uninstall_Current, Aux_Registration_Names, Aux_Keys, Aux_Folders)
                    Analyze_Application_Subkeys("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_Current, Aux_Registration_Names, Aux_Keys, Aux_Folders)
                    ' The 32-bit uninstall view is searched as well, but only when the OS
                    ' architecture string contains "64".
                    If InStr(OS_Architecture, "64") <> 0 Then
                        Analyze_Application_Subkeys("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32, Aux_Registration_Names, Aux_Keys, Aux_Folders)
                    End If
                End If
            Else
                ' A string containing ":\" is used as the folder list itself, so the registry
                ' steps are skipped.
                Aux_Folders = Aux_String
            End If
            Log_Indent("-")
            Log_Message("Normal", "Folder details")
            Log_Indent("+")
            For Each Aux_Item In Split_List(Aux_Folders, ";")
                Single_Folder_Analysis(Aux_Item, 1)
            Next
            Log_Indent("-")
            Advance_ProgressBar(5)
            Log_Indent("-")
        End If
        Disable_Debug_Messages(False)
    End Sub

    Sub Analyze_Application_Subkeys(Aux_Tree, Aux_Registration_Names, Aux_Key, ByRef Aux_Folders)
        Log_Message("Debug", "Analyze_Application_Subkeys: " & Aux_Tree & " - " & Aux_Registration_Names & " - " & Aux_Key & " - " & Aux_Folders)
        Log_Indent("+")
        Try
            ' Splits the tree into a parent and its last segment. For "HKEY_LOCAL_MACHINE\A\B",
            ' the length minus Len("B") minus 1 gives the parent "HKEY_LOCAL_MACHINE\A" and the
            ' key "B", so the tree's own values are read first.
            Analyze_Application_Values(Left(Aux_Tree, Len(Aux_Tree) - Len(Last_Part(Aux_Tree, "\")) - 1), Last_Part(Aux_Tree, "\"), Aux_Folders)
            ' When no names are given (the direct "HK" case), subkeys are not enumerated.
            If Aux_Registration_Names <> "" Then
                For Each Aux_Key In Enumerate_Registry("Subkeys", Aux_Tree)
                    Dim Aux_Condition
                    Aux_Condition = False
                    Aux_Condition = Aux_Condition Or Is_Key_Name_Related(Aux_Tree & "\" & Aux_Key, Aux_Registration_Names, "")
                    If Aux_Condition Then
                        Analyze_Application_Values(Aux_Tree, Aux_Key, Aux_Folders)
                    End If
                Next
            End If
        Catch
            ' After an error is logged, execution falls through to the closing Log_Indent, so the
            ' indentation stays balanced.
            Log_Error_Message("Error analyzing subkeys: " & Aux_Tree & " - " & Aux_Registration_Names & " - " & Aux_Key & " - " & Aux_Folders & " - " & Error_Message(), 0, 0)
        End Try
        Log_Indent("-")
    End Sub

    Sub Analyze_Application_Values(Aux_Tree, Aux_Key, ByRef Aux_Folders)
        Log_Message("Normal", Aux_Tree & "\" & Aux_Key)
        Log_Indent("+")
        Dim Aux_Value
        Try
            For Each Aux_Value In Enumerate_Registry("Values", Aux_Tree & "\" & Aux_Key)
                Dim Aux_Contents = Registry_Read_Silent(Aux_Tree & "\" & Aux_Key & "\" & Aux_Value)
                ' Quotes are removed so that a quoted value like "C:\App\app.exe" can be tested as
                ' a path.
                Aux_Contents = Replace(Aux_Contents, Chr(34), "")
                If Aux_Contents <> "" Then
                    Log_Message("Normal", Aux_Value & ": " & Aux_Contents)
                    ' Values that mention System_Name are logged but not collected.
                    If Not (InStr(UCase(Aux_Contents), UCase(System_Name)) <> 0) Then
                        If InStr(Aux_Contents, " -") <> 0 Then Aux_Contents = Trim(Left(Aux_Contents, InStr(Aux_Contents, " -") - 1))
                        If InStr(Aux_Contents, " /") <> 0 Then Aux_Contents = Trim(Left(Aux_Contents, InStr(Aux_Contents, " /") - 1))
                        If Mid(Aux_Contents, 2, 1) = ":" Then 'Check whether the contents of the registry key is a folder path, and verify it
                            If Folder_Exists(Aux_Contents) Then
                                ' Every match is appended with a leading ";", and duplicates are
                                ' not filtered at this point.
                                Aux_Folders = Aux_Folders & ";" & Aux_Contents
                            Else
                                ' For a file, the containing folder is collected instead. For
                                ' example, C:\App\app.exe adds C:\App.
                                If File_Exists(Aux_Contents) Then Aux_Folders = Aux_Folders & ";" & Aux_FSO.GetFile(Aux_Contents).ParentFolder.Path
                            End If
                        End If
                    End If
                End If
            Next
        Catch
            Log_Error_Message("Error analyzing values: " & Aux_Tree & "\" & Aux_Key & " - " & Error_Message(), 0, 0)
        End Try
        Log_Indent("-")
    End Sub

    Sub Review_All_Standard_Packages()
        Log_Separator()
        Detail_Feedback(Get_Text("Software Updates"))
        Log_Indent("+")
        Dim Aux_Item
        For Each Aux_Item In Split_List(Package_Definitions_Contents, vbNewLine)
            Log_Message("Debug", Aux_Item)
            ' Only lines containing both "[" and "]" count as section headers, and the two marker
            ' sections are excluded.
            Dim Aux_Condition As Boolean = InStr(Aux_Item, "[") <> 0 And InStr(Aux_Item, "]") <> 0
            Aux_Condition = Aux_Condition And InStr(UCase(Aux_Item), UCase("That's All Folks")) = 0
            Aux_Condition = Aux_Condition And InStr(UCase(Aux_Item), UCase("ByteCounts")) = 0
            If Aux_Condition Then
                ' "[Foo]" has "]" at position 5, so Mid takes 3 characters starting at 2, which
                ' gives "Foo".
                Dim Aux_Package_Name = Mid(Aux_Item, 2, InStr(Aux_Item, "]") - 2)
                Aux_Package_Name = Trim(Aux_Package_Name)
                If Not (Convert_To_Boolean(Get_Package_Definition_Value(Aux_Package_Name, "Skip_Standard_Review", ""))) Then
                    ' A package is reviewed only if its name does not match an entry in the
                    ' licensed ignore list.
                    If Not (Is_On_List(License_PackagesToIgnoreDuringInventory, Aux_Package_Name, "Match")) Then
                        Package_Review_Process(Aux_Package_Name)
                    Else
                        Log_Message("Normal", Aux_Package_Name & ": Package to be ignored on this computer")
                    End If
                Else
                    Log_Message("Debug", Aux_Package_Name & ": Package does not require the standard review")
                End If
            Else

            End If
        Next
        Log_Indent("-")
        ' Endpoint protection is reviewed once, after every package has been processed.
        Review_Endpoint_Protection()
        Advance_ProgressBar(1)
        Log_Indent("-")
    End Sub

End Module
