' Provides helpers for loading definitions and recording history. It checks values against
' exception lists, reads a key's value out of INI-style text, resolves a local account name from
' its SID through WMI, loads a definitions file from the temp folder or falls back to the stored
' copy in the home folder, and appends stamped lines to the history log. Process_Definition_File
' expects any new download to already be in Temp_Folder, and it always deletes the temp copy when
' it is done. Add_History_Log reports non-System entries through the shared History_Changed flag.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices.Marshal

Partial Module GlobalRoutines

    ''' <summary>
    ''' Returns True when either value is on the list, as judged by Is_On_List with the given type.
    ''' The second value is checked only when the first one does not match. An empty list gives
    ''' False without any lookup. Only matches are logged.
    ''' </summary>
    Public Function Is_Exception(Aux_Val_1, Aux_Val_2, Aux_Exceptions_List, Aux_Type) As Boolean
        Dim Aux_Result As Boolean
        If Aux_Exceptions_List <> "" Then
            Aux_Result = Is_On_List(Aux_Exceptions_List, Aux_Val_1, Aux_Type)
            If Aux_Result = False Then Aux_Result = Is_On_List(Aux_Exceptions_List, Aux_Val_2, Aux_Type)
        Else
            Aux_Result = False
        End If
        If Aux_Result = True Then Log_Message("Debug", "Is_Exception: " & Aux_Val_1 & " - " & Aux_Val_2 & " - " & Aux_Exceptions_List & " - " & Aux_Type & " - " & Aux_Result)
        Is_Exception = Aux_Result
    End Function

    ''' <summary>
    ''' Narrows the text first to the section, then to the key's line. For example, with "[Main]"
    ''' &amp; vbCrLf &amp; "Mode=Fast" &amp; vbCrLf &amp; "[Other]", section "Main", key "Mode" and
    ''' separator "=", the section cut leaves vbCrLf &amp; "Mode=Fast" &amp; vbCrLf. The key cut
    ''' then leaves "Fast". Missing contents, a missing section or a missing key all return "".
    ''' </summary>
    Public Function Get_INI_Value(Aux_Contents, Aux_Section, Aux_Key, Aux_Separator)
        Dim Aux_Result

        Aux_Result = ""
        'Get section contents
        If Not Is_Empty(Aux_Contents) Then
            Aux_Section = Trim(Aux_Section)
            If Not Is_Empty(Aux_Section) Then
                If InStr(Aux_Contents, "[" & Aux_Section & "]") <> 0 Then
                    ' Only the first header occurrence counts. The section then runs up to the
                    ' next "[" character, or to the end of the text.
                    Aux_Contents = Mid(Aux_Contents, InStr(Aux_Contents, "[" & Aux_Section & "]"))
                    Aux_Contents = Trim(Replace(Aux_Contents, "[" & Aux_Section & "]", ""))
                    If InStr(Aux_Contents, "[") <> 0 Then
                        Aux_Contents = Left(Aux_Contents, InStr(Aux_Contents, "[") - 1)
                    End If
                Else
                    Aux_Contents = ""
                End If
            Else
                'Empty section
            End If
            'Get Key
            If Aux_Contents <> "" Then
                Aux_Key = Trim(Aux_Key)
                If Not Is_Empty(Aux_Key) Then
                    ' An empty section name skips the section cut, so the key is then searched in
                    ' the whole text.
                    If InStr(Aux_Contents, Aux_Key & Aux_Separator) <> 0 Then
                        Aux_Contents = Mid(Aux_Contents, InStr(Aux_Contents, Aux_Key & Aux_Separator))
                        Aux_Contents = Trim(Replace(Aux_Contents, Aux_Key & Aux_Separator, ""))
                        ' VB Trim removes only spaces, so the line break must be cut explicitly. A
                        ' value on the last line has no vbCrLf and keeps everything after the
                        ' separator, with stray CR or LF removed below.
                        If InStr(Aux_Contents, vbCrLf) <> 0 Then
                            Aux_Contents = Left(Aux_Contents, InStr(Aux_Contents, vbCrLf) - 1)
                        End If
                        Aux_Result = Aux_Contents
                        Aux_Result = Replace(Aux_Result, vbCrLf, "")
                        Aux_Result = Replace(Aux_Result, vbCr, "")
                        Aux_Result = Replace(Aux_Result, vbLf, "")
                        Aux_Result = Trim(Aux_Result)
                    Else
                        'Key not found
                    End If
                Else
                    'Empty key
                End If
            End If
        Else
            Log_Message("Debug", "Empty contents to read")
        End If
        Get_INI_Value = Aux_Result
    End Function

    Public Function Local_Account_Name(Aux_Local_Account_English_Name, Aux_Local_Account_SID)
        Dim Aux_Active_Account_Name = ""
        Dim Objeto_Usuario_Grupo
        Dim Aux_Safe_SID

        Log_Message("Debug", "Local_Account_Name: " & Aux_Local_Account_English_Name & " - " & Aux_Local_Account_SID)
        Log_Indent("+")
        Try
            ' Doubles backslashes and escapes single quotes so the SID cannot break out of the
            ' quoted WQL literal.
            Aux_Safe_SID = Replace(Replace(CStr(Aux_Local_Account_SID), "\", "\\"), "'", "\'")
            ' Lower versions query Win32_Account by SID alone. The others also require
            ' LocalAccount=True.
            If Is_Lower_Version(OS_Version_Number, "5.1") Then
                'XP PRO
                For Each Objeto_Usuario_Grupo In GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name & "\Root\cimv2").ExecQuery("Select * From Win32_Account WHERE SID='" & Aux_Safe_SID & "'")
                    ' The first returned account's Name is used, and any further matches are
                    ' ignored.
                    Aux_Active_Account_Name = Objeto_Usuario_Grupo.Name
                    Exit For
                Next
            Else
                'Others
                For Each Objeto_Usuario_Grupo In GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name & "\Root\cimv2").ExecQuery("Select * From Win32_Account WHERE (LocalAccount=True) And (SID='" & Aux_Safe_SID & "')")
                    Aux_Active_Account_Name = Objeto_Usuario_Grupo.Name
                    Exit For
                Next
            End If
        Catch
            ' Any WMI failure ends in the same fallback as "no match": the English name given by
            ' the caller.
            Aux_Active_Account_Name = ""
        End Try
        If Aux_Active_Account_Name = "" Then
            Log_Message("Debug", "Can not find group name. Using default English name")
            Aux_Active_Account_Name = Aux_Local_Account_English_Name
        End If
        Log_Message("Debug", "Local_Account_Name: " & Aux_Active_Account_Name)
        Log_Indent("-")
        Local_Account_Name = Aux_Active_Account_Name
    End Function

    Public Sub Process_Definition_File(Aux_File_Name, ByRef Aux_Contents_Variable)
        Dim Aux_Contents

        Log_Message("Normal", "Process_Definition_File: " & Aux_File_Name)
        Log_Indent("+")

        ' Cleared first, so the caller receives "" whenever the file is missing or its contents
        ' fail validation.
        Aux_Contents_Variable = ""
        Dim Aux_Temp_File_Exists = False
        Dim Aux_Download_Done = True
        ' A file already in the temp folder counts as a new download. Because of that, it is later
        ' encrypted and copied to the home folder, if its contents are valid.
        If File_Exists(Temp_Folder & "\" & Aux_File_Name) = True Then
            'If Definitions  file already exists (possibly downloaded in previous step)
            Log_Message("Normal", "New defifnitions file downloaded succesfully")
            ' A fresh download is treated as plain text, so it is not decrypted. Only the fallback
            ' copy from the home folder goes through Decrypt_File.
            Aux_Temp_File_Exists = False
            Aux_Download_Done = True
            ' Any file name containing ".LF", in any case, is handled as a license. It triggers
            ' Force_Auto_Update and the file is appended to the log.
            If InStr(UCase(Aux_File_Name), UCase(".LF")) <> 0 Then
                Force_Auto_Update("New License downloaded", True, False)
                Append_To_Log(Temp_Folder & "\" & Aux_File_Name, "")
            End If
        Else
            'If Definitions file does not exist
            Log_Message("Normal", "New defifnitions file not found. Reusing local one")
            If File_Exists(Home_Folder & "\" & Aux_File_Name) = True Then
                ' Home copies are written only after Encrypt_File (see below), which is why this
                ' copy gets decrypted next.
                Copy_File(Home_Folder & "\" & Aux_File_Name, Temp_Folder)
                Aux_Temp_File_Exists = True
                Aux_Download_Done = False
            Else
                Aux_Temp_File_Exists = False
                Aux_Download_Done = False
            End If
        End If

        If Aux_Temp_File_Exists Then Decrypt_File(Temp_Folder & "\" & Aux_File_Name)

        If File_Exists(Temp_Folder & "\" & Aux_File_Name) = True Then
            Log_Message("Normal", "Loading definitions")
            Log_Indent("+")
            Log_Message("Normal", "Size: " & Format_Size(Aux_FSO.GetFile(Temp_Folder & "\" & Aux_File_Name).Size))
            Log_Message("Normal", "Created: " & Aux_FSO.GetFile(Temp_Folder & "\" & Aux_File_Name).DateCreated)
            ' The content check below relies only on the first character being "[".
            Aux_Contents = Read_File(Temp_Folder & "\" & Aux_File_Name, True)
            ' Valid definitions must start with a section header. Otherwise the output variable
            ' stays empty and the local definitions file is kept.
            If Left(Aux_Contents, 1) = "[" Then
                Aux_Contents_Variable = Aux_Contents
            Else
                Log_Error_Message(Get_Text("Inproper definitions contents") & ": " & Aux_File_Name, 0, 0)
                Aux_Download_Done = False
            End If
            ' Only a valid new download replaces the home copy. An invalid download, or the reused
            ' local file, leaves the home folder untouched.
            If Aux_Download_Done Then
                Log_Message("Normal", "New definitions downloaded. Discarding local definitions file")
                Encrypt_File(Temp_Folder & "\" & Aux_File_Name)
                Copy_File(Temp_Folder & "\" & Aux_File_Name, Home_Folder)
                Set_Attributes(Home_Folder & "\" & Aux_File_Name, vbNormal)
            Else
                Log_Message("Debug", "Keeping current definitions: " & Aux_File_Name)
            End If
            'Delete temporary files
            Delete_File(Temp_Folder & "\" & Aux_File_Name)
            Log_Indent("-")
        Else
            ' Neither a new download nor a local copy exists, so the output variable stays "".
            Log_Error_Message("Required file is missing: " & Temp_Folder & "\" & Aux_File_Name, 0, 0)
        End If
        Log_Message("Normal", "Definitions size: " & Len(Aux_Contents_Variable))
        Log_Indent("-")
    End Sub

    Public Sub Add_History_Log(Aux_Type, ByRef Aux_Message)
        Dim Aux_Found_On_File
        Dim Aux_Instance
        Dim Aux_Line_Prefix

        Log_Message("Normal", "Log To History: " & Aux_Type & " - " & Aux_Message)
        Log_Indent("+")
        Try

            ' System entries and the three "new item detected" messages are never counted. All
            ' other messages are looked up in the existing log first.
            If UCase(Aux_Type) <> UCase("System") And InStr(Aux_Message, Get_Text("New program detected")) = 0 And InStr(Aux_Message, Get_Text("New service detected")) = 0 And InStr(Aux_Message, Get_Text("New task detected")) = 0 Then
                Aux_Found_On_File = Found_Text_On_File(History_Log, Aux_Message)
                ' A message already present four or more times gets a count suffix. For example, a
                ' count of 5 produces "<message> - Message registered multiple times (5)".
                If Aux_Found_On_File > 3 Then
                    Aux_Message = Aux_Message & " - " & Get_Text("Message registered multiple times") & " (" & Aux_Found_On_File & ")"
                End If
            End If

            If UCase(Aux_Type) = UCase("Error") Then
                Aux_Line_Prefix = "Error - "
            ElseIf UCase(Aux_Type) = UCase("System") Then
                Aux_Line_Prefix = "System - "
            Else
                Aux_Line_Prefix = ""
            End If

            ' Aux_Message is ByRef, so the caller's variable receives the suffix and this stamped
            ' prefix even if the write fails.
            Aux_Message = Get_System_Time_Stamp() & " - " & User_Name & " - " & Aux_Line_Prefix & Aux_Message
            ' Mode 8 opens the file for appending, and True creates it if it is absent. The
            ' encoding follows whatever Is_Unicode reports for the existing file.
            Aux_Instance = Aux_FSO.OpenTextFile(History_Log, 8, True, Is_Unicode(History_Log))
            Aux_Instance.WriteLine(Aux_Message)
            Aux_Instance.Close()

            ' Set only after a successful write, and never for System entries.
            If UCase(Aux_Type) <> UCase("System") Then History_Changed = True
        Catch
            'Something wrong. File can be in use.
        End Try
        Log_Indent("-")
    End Sub

End Module
