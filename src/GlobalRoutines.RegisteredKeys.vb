' Helpers for registry writes, process counts, finding installed-product uninstall keys, local
' group name lookup and counting text matches in a file. Get_Registered_Key drives the uninstall
' search: it calls Get_Registered_Key_Scan once per hive, the scan tests each subkey with
' Is_Key_Name_Related, and that reads a name through Get_Key_Display_Name. Results travel as
' ";"-separated lists in which "NotFound" is a placeholder that is removed before lists are
' joined. Most routines bracket their work with Log_Indent("+") and Log_Indent("-") so debug
' output nests.
Partial Module GlobalRoutines

    Public Sub Registry_Write(ByVal Aux_Key_Root, ByVal Aux_Key, ByVal Aux_Entry, ByVal Aux_Value, ByVal Aux_Type)
        Dim Aux_Root
        Log_Message("Debug", "Registry_Write: " & Aux_Key_Root & " - " & Aux_Key & " - " & Aux_Entry & " - " & Aux_Value & " - " & Aux_Type)
        Log_Indent("+")

        ' Root names other than the two matched below are passed on unchanged as the hive
        ' argument.
        Aux_Root = Aux_Key_Root
        If Aux_Key_Root = "HKEY_CURRENT_USER" Then
            Aux_Root = HKEY_CURRENT_USER
        ElseIf Aux_Key_Root = "HKEY_LOCAL_MACHINE" Then
            Aux_Root = HKEY_LOCAL_MACHINE
        End If

        Try
            ' Appending "\" and then collapsing "\\" gives exactly one trailing backslash:
            ' "Software\X" becomes "Software\X\", and "Software\X\" also becomes "Software\X\".
            ' Any doubled backslash inside the key is collapsed as well.
            Aux_Registry.CreateKey(Aux_Root, Replace(Aux_Key & "\", "\\", "\"))
            If UCase(Aux_Type) = "STRING" Then
                Aux_Registry.SetStringValue(Aux_Root, Aux_Key, Aux_Entry, Aux_Value)
            Else
                ' For a type other than STRING or DWORD, the key is still created but no value is
                ' written.
                If UCase(Aux_Type) = "DWORD" Then
                    Aux_Registry.SetDWORDValue(Aux_Root, Aux_Key, Aux_Entry, Aux_Value)
                End If
            End If
        Catch
            Log_Error_Message("Registry_Write: Error writing variable: " & Computer_Name & " - " & Aux_Key_Root & " - " & Aux_Key & " - " & Aux_Entry & " - " & Aux_Value, 0, 0)
        End Try

        Log_Indent("-")
    End Sub

    Public Function Running_Tasks(ByVal Aux_Process_Name)
        Dim Aux_Result

        Log_Message("Debug", "Running_Tasks: " & Aux_Process_Name)
        Log_Indent("+")

        Aux_Result = 0

        ' If the lookup throws, the assignment to Aux_Result is also skipped, so the function
        ' returns 0.
        On Error Resume Next

        Dim Aux_Objects() As Process
        ' Matches processes on the local machine by name; the count of matches is the result.
        Aux_Objects = Process.GetProcessesByName(Aux_Process_Name)
        Aux_Result = Aux_Objects.Length

        On Error GoTo 0

        Log_Message("Debug", "Running_Tasks: " & Aux_Result)
        Log_Indent("-")

        Return Aux_Result
    End Function

    Public Function Get_Registered_Key(ByVal Aux_Product_Name, ByVal Aux_Probable_Names, ByVal Aux_Registration_Exceptions, ByVal Aux_All)
        Dim Aux_Result

        Log_Message("Debug", "Get_Registered_Key: " & Aux_Product_Name & " - " & Aux_Probable_Names & " - " & Aux_Registration_Exceptions & " - " & Aux_All)
        Log_Indent("+")

        Aux_Result = "NotFound"
        ' The product name itself always joins the candidate names, so a non-empty product name is
        ' enough to start the search.
        Manage_List("Aux_Probable_Names", Aux_Probable_Names, "Add", Aux_Product_Name)

        If Aux_Probable_Names <> "" Then
            ' Hives are searched in order: current user, then local machine, then the 32-bit
            ' uninstall view on 64-bit systems. A later hive is searched only if nothing was found
            ' yet or every match is wanted (Aux_All).
            Aux_Result = Clean_List(Get_Registered_Key_Scan("HKEY_CURRENT_USER\" & Registry_Uninstall_Current, Aux_Product_Name, Aux_Probable_Names, Aux_Registration_Exceptions, Aux_All), ";")

            If Is_Empty(Aux_Result) Or Aux_All Then
                ' The placeholder is stripped before joining, so it does not end up inside the
                ' combined list.
                Manage_List("Get_Registered_Key", Aux_Result, "Remove", "NotFound")
                Aux_Result = Clean_List(Aux_Result & ";" & Get_Registered_Key_Scan("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_Current, Aux_Product_Name, Aux_Probable_Names, Aux_Registration_Exceptions, Aux_All), ";")

                If (Is_Empty(Aux_Result) Or Aux_All) And InStr(OS_Architecture, "64") <> 0 Then
                    Manage_List("Get_Registered_Key", Aux_Result, "Remove", "NotFound")
                    Aux_Result = Clean_List(Aux_Result & ";" & Get_Registered_Key_Scan("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32, Aux_Product_Name, Aux_Probable_Names, Aux_Registration_Exceptions, Aux_All), ";")
                End If
            End If
        End If

        ' Final strip, so a search that finds nothing returns the list without the "NotFound"
        ' marker.
        Manage_List("Get_Registered_Key", Aux_Result, "Remove", "NotFound")

        Log_Message("Debug", "Get_Registered_Key: " & Aux_Result)
        Log_Indent("-")

        Return Aux_Result
    End Function

    Public Function Get_Registered_Key_Scan(ByVal Aux_Key, ByVal Aux_Product_Name, ByVal Aux_Probable_Names, ByVal Aux_Registration_Exceptions, ByVal Aux_All)
        Dim Aux_Key_List, Aux_Result

        Aux_Result = "NotFound"

        For Each Aux_Key_List In Enumerate_Registry("Subkeys", Aux_Key)
            ' Without Aux_All, the first matching subkey is kept and later ones are skipped,
            ' although the loop still runs to the end.
            If Is_Empty(Aux_Result) Or Aux_All Then
                If Is_Key_Name_Related(Aux_Key & "\" & Aux_Key_List, Aux_Probable_Names, Aux_Registration_Exceptions) Then
                    If Aux_All Then
                        Manage_List("Get_Registered_Key_Scan", Aux_Result, "Add", Aux_Key & "\" & Aux_Key_List)
                    Else
                        Aux_Result = Aux_Key & "\" & Aux_Key_List
                    End If
                End If
            End If

            ' Lets the UI process messages while a large uninstall tree is enumerated.
            Application.DoEvents()
        Next

        Return Aux_Result
    End Function

    Public Function Is_Key_Name_Related(ByVal Aux_Key, ByVal Aux_Registration_Names, ByVal Aux_Registration_Exceptions) As Boolean
        Dim Aux_Result, Aux_Entry

        Is_Key_Name_Related = False
        Aux_Entry = Last_Part(Aux_Key, "\")
        ' The parent path comes from cutting the key just before its last "\"+segment. For
        ' "HKLM\Soft\Uninstall\Foo" with segment "Foo", this reads the display name of "Foo" under
        ' "HKLM\Soft\Uninstall".
        Aux_Result = Get_Key_Display_Name(Left(Aux_Key, InStrRev(Aux_Key, "\" & Aux_Entry) - 1), Aux_Entry)

        ' The outcomes are: no name gives False; a name matching an exception also stays False;
        ' otherwise, with candidate names, a partial match against them is required; with no
        ' candidate names, any named key counts.
        If Is_Empty(Aux_Result) Then
            Is_Key_Name_Related = False

        ElseIf Is_Exception(Aux_Result, Aux_Entry, Aux_Registration_Exceptions, "Match") Then
        ElseIf Aux_Registration_Names <> "" Then
            If Is_On_List(Aux_Registration_Names, Aux_Result, "Partial") Then
                Is_Key_Name_Related = True
            Else
                Is_Key_Name_Related = False
            End If
        Else
            Is_Key_Name_Related = True
        End If
    End Function

    Public Function Local_Group_Name(ByVal Aux_Local_Group_English_Name, ByVal Aux_Local_Group_SID)
        Dim Aux_Local_Group_Object, Aux_Result

        Log_Message("Debug", "Local_Group_Name: " & Aux_Local_Group_English_Name & " - " & Aux_Local_Group_SID)
        Log_Indent("+")

        Aux_Result = ""

        Try
            ' On versions below 5.1 the query filters on SID alone; from 5.1 on, it also requires
            ' LocalAccount=True. Only the first returned group is used.
            If Is_Lower_Version(OS_Version_Number, "5.1") Then
                For Each Aux_Local_Group_Object In GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name & "\Root\cimv2").ExecQuery("Select * From Win32_Group WHERE SID='" & Aux_Local_Group_SID & "'")
                    Aux_Result = Aux_Local_Group_Object.Name
                    Exit For
                Next
            Else
                For Each Aux_Local_Group_Object In GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name & "\Root\cimv2").ExecQuery("Select * From Win32_Group WHERE (LocalAccount=True) And (SID='" & Aux_Local_Group_SID & "')")
                    Aux_Result = Aux_Local_Group_Object.Name
                    Exit For
                Next
            End If
        Catch
            Aux_Result = ""
        End Try

        ' A failed WMI call and an empty result both fall back to the caller's English group name.
        If Aux_Result = "" Then
            Log_Message("Debug", "Can not find group name. Using default English name")
            Aux_Result = Aux_Local_Group_English_Name
        End If

        Log_Message("Debug", "Local_Group_Name: " & Aux_Result)
        Log_Indent("-")

        Return Aux_Result
    End Function

    Public Function Found_Text_On_File(ByVal Aux_File_Input As String, ByVal Aux_String_Find As String) As String
        Dim Aux_Result As String
        Dim Aux_File_Handle, Aux_String

        ' Only the first 10 characters of a masked form of the search text are logged
        ' (upper-cased, spaces to "_", A to "@", S to "5").
        Log_Message("Debug", "Found_Text_On_File: " & Aux_File_Input & " - " & Left(Replace(Replace(Replace(UCase(Aux_String_Find), " ", "_"), "A", "@"), "S", "5"), 10))
        Log_Indent("+")

        Aux_Result = 0

        If File_Exists(Aux_File_Input) Then
            ' Mode 1 opens the file for reading, and the file's Unicode check picks the text
            ' format.
            Aux_File_Handle = Aux_FSO.OpenTextFile(Aux_File_Input, 1, True, Is_Unicode(Aux_File_Input))
            With Aux_File_Handle
                Do Until .AtEndOfStream = True
                    Aux_String = .ReadLine
                    ' The match ignores case, and each matching line counts once, however many
                    ' times the text occurs in it.
                    If InStr(UCase(Aux_String), UCase(Aux_String_Find)) Then
                        Aux_Result = Aux_Result + 1
                    End If
                Loop
            End With

            Aux_File_Handle.Close()
        Else
            Log_Error_Message("Found_Text_On_File: File not found: " & Aux_File_Input, 0, 0)
        End If

        Log_Message("Debug", "Found_Text_On_File: " & Aux_Result)
        Log_Indent("-")

        Return Aux_Result
    End Function

    Public Function Get_Key_Display_Name(ByVal Aux_Tree, ByVal Aux_Key)
        Dim Aux_Result
        Dim Aux_Text As String

        Aux_Text = Aux_Tree & "\" & Aux_Key & "\DisplayName"
        Aux_Result = Registry_Read_Silent(Aux_Text)

        ' Falls back from DisplayName to NoDisplayName, and then to the key's own name if the path
        ' ending in a backslash reads a non-empty value.
        If Is_Empty(Aux_Result) Then
            Aux_Text = Aux_Tree & "\" & Aux_Key & "\NoDisplayName"
            Aux_Result = Registry_Read_Silent(Aux_Text)
        End If

        If Is_Empty(Aux_Result) Then
            Aux_Text = Aux_Tree & "\" & Aux_Key & "\"
            If Not (Is_Empty(Registry_Read_Silent(Aux_Text))) Then
                Aux_Result = Aux_Key
            End If
        End If

        ' Semicolons become commas because callers keep these names in ";"-separated lists. Quotes
        ' are dropped.
        Aux_Result = Replace(Aux_Result, ";", ",")
        Aux_Result = Replace(Aux_Result, "'", "")
        Aux_Result = Replace(Aux_Result, Chr(34), "")

        Return Aux_Result
    End Function

End Module
