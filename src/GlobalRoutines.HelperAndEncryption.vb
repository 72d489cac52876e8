Partial Module GlobalRoutines

    ''' <summary>
    ''' Builds the text of a batch file for the given type and hands it to Create_Auxiliar_Batch
    ''' under the name "Helper". Every batch starts with the same header: a Rem naming the type, a
    ''' delete of the *.LOG files in Temp_Folder and four identical recursive listings of
    ''' OS_System_Folder_Current. Only the lines after that header depend on the type.
    ''' </summary>
    Public Sub Prepare_Helper(ByVal Aux_Type)
        Log_Message("Normal", "Preparing auxiliar process: " & Aux_Type)
        Log_Indent("+")
        Add_History_Log("System", "Requesting Auxiliar Process: " & Aux_Type)
        Dim Aux_Temp_Text = "Rem Helper: " & Aux_Type & vbNewLine
        Aux_Temp_Text &= vbNewLine & "Del """ & Temp_Folder & "\*.LOG"" /Q"
        Aux_Temp_Text &= vbNewLine
        Aux_Temp_Text &= vbNewLine & "Dir """ & OS_System_Folder_Current & "\*.*"" /S"
        Aux_Temp_Text &= vbNewLine & "Dir """ & OS_System_Folder_Current & "\*.*"" /S"
        Aux_Temp_Text &= vbNewLine & "Dir """ & OS_System_Folder_Current & "\*.*"" /S"
        Aux_Temp_Text &= vbNewLine & "Dir """ & OS_System_Folder_Current & "\*.*"" /S"
        Aux_Temp_Text &= vbNewLine

        ' Both sides are upper-cased, so "install", "Install" and "INSTALL" pick the same branch.
        ' An unknown type is logged as an error but still reaches Create_Auxiliar_Batch, so a
        ' batch holding only the common header is written.
        Select Case UCase(Aux_Type)
            Case UCase("Install"), UCase("AppRequest")
                ' Xcopy comes before Start, so the PostInstall run uses the copy just placed in
                ' Home_Folder. The two Del lines then remove the executable this process was
                ' started from and the staged copy in Temp_Folder.
                Aux_Temp_Text &= vbNewLine & "Xcopy """ & Temp_Folder & "\" & System_Name & ".EXE"" """ & Home_Folder & "\"" /Y /C /R /H"
                Aux_Temp_Text &= vbNewLine & "Start """ & System_Name & "_Helper"" """ & Home_Folder & "\" & System_Name & ".EXE"" PostInstall"
                Aux_Temp_Text &= vbNewLine & "Del """ & Application.ExecutablePath & """ /Q"
                Aux_Temp_Text &= vbNewLine & "Del """ & Temp_Folder & "\" & System_Name & ".EXE"" /Q"
            Case UCase("Update")
                Aux_Temp_Text &= vbNewLine & "Xcopy """ & Temp_Folder & "\" & System_Name & ".EXE"" """ & Home_Folder & "\"" /Y /C /R /H"
                Aux_Temp_Text &= vbNewLine & "Start """ & System_Name & "_Helper"" """ & Home_Folder & "\" & System_Name & ".EXE"" PostAutoUpdate"
                Aux_Temp_Text &= vbNewLine & "Del """ & Temp_Folder & "\" & System_Name & ".EXE"" /Q"
                Aux_Temp_Text &= vbNewLine & "Del """ & System_Folder_Path("Downloads") & "\" & System_Name & "*.EXE"" /Q"
                Aux_Temp_Text &= vbNewLine & "Del """ & System_Folder_Path("Downloads") & "\HTTPDownload*.NAT"" /Q"
            Case UCase("Uninstall")
                ' Uninstall only removes Home_Folder with all its contents, and no program is
                ' started afterwards.
                Aux_Temp_Text &= vbNewLine & "RMDIR """ & Home_Folder & """ /S /Q"
            Case UCase("FullBackup")
                Aux_Temp_Text &= vbNewLine & "Start """ & System_Name & "_Helper"" """ & Home_Folder & "\" & System_Name & ".EXE"" FullBackup"
            Case UCase("AfterBackup")
                Aux_Temp_Text &= vbNewLine & "Start """ & System_Name & "_Helper"" """ & Home_Folder & "\" & System_Name & ".EXE"""
            Case UCase("Publish")
                Aux_Temp_Text &= vbNewLine & "Start """ & System_Name & "_Helper"" """ & Home_Folder & "\" & System_Name & ".EXE"""
            Case Else
                Log_Error_Message("Wrong parameter creating Helper BAT: " & Aux_Type, 0, 0)
        End Select

        Create_Auxiliar_Batch("Helper", Aux_Temp_Text)

        Current_Process_Error_Messages = ""
        Current_Process_Errors = 0
        Log_Indent("-")
    End Sub

    Public Sub Log_External_File(ByVal Aux_File_Name)

        Log_Message("Normal", "Log_External_File: " & Aux_File_Name)
        Log_Indent("+")

        If File_Exists(Aux_File_Name) Then
            ' The second argument 1 opens the file for reading, and the encoding flag comes from
            ' Is_Unicode for this same file.
            Dim Aux_File_Handle = Aux_FSO.OpenTextFile(Aux_File_Name, 1, True, Is_Unicode(Aux_File_Name))

            Dim Aux_Message
            While Not Aux_File_Handle.AtEndOfStream
                Aux_Message = Trim(Aux_File_Handle.ReadLine)
                If Aux_Message <> "" Then Log_Message("Normal", Aux_Message)
            End While

            Aux_File_Handle.Close()

        Else
            Log_Message("Normal", "Log file can not be found")
        End If

        Log_Indent("-")
    End Sub

    Public Function Is_Valid_Version(ByVal Aux_Value)

        ' Each dot-separated piece must pass IsNumeric. "1.2.10" gives True, while "1..2" gives
        ' False because the empty middle piece is not numeric. Once a piece fails, the And keeps
        ' the result False.
        If Is_Empty(Aux_Value) Then
            Is_Valid_Version = False
        Else
            Is_Valid_Version = True
            Dim Aux_Item
            For Each Aux_Item In Split(Aux_Value, ".")
                Is_Valid_Version = Is_Valid_Version And IsNumeric(Aux_Item)
            Next
        End If

    End Function

    Public Function File_Short_Name(ByVal Aux_File_Long_Name)
        ' The short path is asked for only when the file exists; otherwise the input is returned
        ' unchanged.
        If File_Exists(Aux_File_Long_Name) Then
            File_Short_Name = Aux_FSO.GetFile(Aux_File_Long_Name).ShortPath
        Else
            File_Short_Name = Aux_File_Long_Name
        End If
    End Function

    Public Sub Encrypt_File(ByVal Aux_Input_File)
        Log_Message("Debug", "Encrypt_File: " & Aux_Input_File)
        Log_Indent("+")

        If File_Exists(Aux_Input_File) Then

            ' The creation time is read before CreateTextFile overwrites the file and is set back
            ' afterwards, so the encrypted file keeps its original creation time. The second read
            ' only logs the result.
            Dim Aux_TimeStamp As Object = System.IO.File.GetCreationTime(Aux_Input_File)
            Log_Message("Debug", "TimeStamp: " & Aux_TimeStamp)

            Dim Aux_Temp_Text = Read_File(Aux_Input_File, False)
            Aux_Temp_Text = Encrypt_String(Aux_Temp_Text)

            ' The file is rewritten in place as Unicode. Encrypt_String returns text starting with
            ' "###" unchanged, so encrypting an already encrypted file leaves its contents as they
            ' were.
            Dim Aux_Key_File_Handle = Aux_FSO.CreateTextFile(Aux_Input_File, True, True)
            Aux_Key_File_Handle.Write(Aux_Temp_Text)
            Aux_Key_File_Handle.Close()
            System.IO.File.SetCreationTime(Aux_Input_File, Aux_TimeStamp)

            Aux_TimeStamp = System.IO.File.GetCreationTime(Aux_Input_File)
            Log_Message("Debug", "TimeStamp: " & Aux_TimeStamp)

        End If

        Log_Indent("-")
    End Sub

    Public Sub Decrypt_File(ByVal Aux_Input_File)
        Log_Message("Debug", "Decrypt_File: " & Aux_Input_File)
        Log_Indent("+")

        If File_Exists(Aux_Input_File) Then
            Dim Aux_Temp_Text = Read_File(Aux_Input_File, False)
            ' A line break is appended to the decrypted text before the file is rewritten in place
            ' as Unicode.
            Aux_Temp_Text = Decrypt_String(Aux_Temp_Text) & vbNewLine

            Dim Aux_Key_File_Handle = Aux_FSO.CreateTextFile(Aux_Input_File, True, True)
            Aux_Key_File_Handle.Write(Aux_Temp_Text)
            Aux_Key_File_Handle.Close()
        End If

        Log_Indent("-")
    End Sub

    ''' <summary>
    ''' Text that already starts with "###" is returned as is. Otherwise each line break becomes
    ''' "!@!", and each character's code minus 3 is written as two hex digits, with A, D and F
    ''' changed to J, M and P. The whole string is then reversed and "###" put in front. For "Mi":
    ''' 77-3=74 gives "4A", which becomes "4J", and 105-3=102 gives "66", so "4J66" ends as
    ''' "###66J4".
    ''' </summary>
    Public Function Encrypt_String(ByVal Aux_String)
        Dim Aux_i, Aux_Char
        Encrypt_String = ""
        If Left(Aux_String, 3) <> "###" Then
            Aux_String = Replace(Aux_String, vbNewLine, "!@!")
            For Aux_i = 1 To Len(Aux_String)
                Aux_Char = Mid(Aux_String, Aux_i, 1)
                Aux_Char = Right("0" & Hex(Asc(Aux_Char) - 3), 2)
                Aux_Char = Replace(Aux_Char, "A", "J")
                Aux_Char = Replace(Aux_Char, "D", "M")
                Aux_Char = Replace(Aux_Char, "F", "P")
                Encrypt_String &= Aux_Char
            Next
            Encrypt_String = "###" & StrReverse(Encrypt_String)
        Else
            Encrypt_String = Aux_String
        End If
    End Function

End Module
