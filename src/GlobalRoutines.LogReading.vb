Partial Module GlobalRoutines

    'This function decrypts an encrypted string.
    Public Function Decrypt_String(Aux_String)

        Dim Current_Character, Temp_Result
        ' The result is built up in the function name itself, so it starts empty and grows one
        ' decoded character per chunk.
        Decrypt_String = ""

        ' Only strings that start with "###" are decoded. Any other string is returned unchanged.
        If Left(Aux_String, 3) = "###" Then

            Aux_String = Right(Aux_String, Len(Aux_String) - 3)
            ' The marker is stripped first, then the text is reversed and line breaks and tabs are
            ' removed, so the loop sees only hex pairs.
            Aux_String = StrReverse(Aux_String)
            Aux_String = Replace(Aux_String, vbCrLf, "")
            Aux_String = Replace(Aux_String, vbTab, "")

            ' The text is read in two-character chunks. An odd length leaves a final one-character
            ' chunk.
            For Current_Character = 1 To Len(Aux_String) Step 2
                Temp_Result = Mid(Aux_String, Current_Character, 2)
                ' The letters J, M and P are mapped back to the hex digits A, D and F before
                ' parsing. For example, the chunk "J1" becomes "A1".
                Temp_Result = Replace(Temp_Result, "J", "A")
                Temp_Result = Replace(Temp_Result, "M", "D")
                Temp_Result = Replace(Temp_Result, "P", "F")
                Try
                    ' Each chunk is read as hex and 3 is added to get the character code. For
                    ' example, "A1" is 161, which becomes Chr(164).
                    Temp_Result = Chr(CInt(CLng("&h" & Temp_Result) + 3))
                Catch
                    ' A chunk that cannot be parsed adds nothing to the result. It also asks for a
                    ' version update through Force_Auto_Update.
                    Temp_Result = ""
                    Force_Auto_Update("Incorrect encryption", False, True)
                End Try
                Decrypt_String = Decrypt_String & Temp_Result
            Next

            ' "!@!" in the decoded text is turned back into line breaks.
            Decrypt_String = Replace(Decrypt_String, "!@!", vbCrLf)

        Else

            Decrypt_String = Aux_String

        End If

    End Function

    'This function gets the value between two words.
    Public Function Read_Value_From_Log(Aux_File_Name, _
                                        Aux_Key, _
                                        Aux_Mode, _
                                        Aux_Position)

        Dim Current_File
        Dim Current_Line
        Dim Upper_Line
        Dim Value_Position
        Dim Temp_Result_Value
        Dim Temp_Result_String

        ' This debug line and the closing one are wrapped in Log_Indent "+" and "-", so nested
        ' calls log indented.
        Log_Message("Debug", "Read_Value_From_Log: " & Aux_File_Name & " - " & Aux_Key & " - " & Aux_Mode & " - " & Aux_Position)
        Log_Indent("+")

        Temp_Result_String = ""

        'Check if the file exist.
        If File_Exists(Aux_File_Name) = True Then

            ' Mode 1 opens the file for reading, and the encoding follows Is_Unicode.
            Current_File = Aux_FSO.OpenTextFile(Aux_File_Name, 1, True, Is_Unicode(Aux_File_Name))

            'Read all the lines from the text
            Do Until Current_File.AtEndOfStream = True

                'Get the complete line value
                Current_Line = Trim(Current_File.ReadLine)

                Upper_Line = UCase(Current_Line)
                ' Matching ignores case, and only the first occurrence of the key on each line
                ' counts.
                Value_Position = InStr(Upper_Line, UCase(Aux_Key))

                'Check the value we are looking for
                If Value_Position <> 0 Then

                    'Check if the value is before or after
                    If InStr(UCase(Aux_Position), UCase("Before")) = 0 Then

                        ' For the line "Version = 5" with the key "Version", the count is 11 - 1 -
                        ' 7 + 1 = 4, giving " = 5" and then "= 5" after trimming.
                        Temp_Result_Value = Trim(Right(Current_Line, _
                                                           (Len(Current_Line) - Value_Position - Len(Aux_Key)) + 1))

                    Else

                        Temp_Result_Value = Trim(Left(Current_Line, Value_Position - 1))

                    End If

                    'Add value to total list of values to then return to the function
                    If UCase(Aux_Mode) = UCase("First") Then

                        Temp_Result_String = Temp_Result_Value
                        ' "First" stops reading at the first match, and "Last" keeps overwriting
                        ' until the end of the file. Any other mode joins every match with ";".
                        Exit Do

                    ElseIf UCase(Aux_Mode) = UCase("Last") Then

                        Temp_Result_String = Temp_Result_Value

                    Else

                        Temp_Result_String = Temp_Result_String & ";" & Temp_Result_Value

                    End If

                End If

            Loop

            ' When the file is missing, the cleaned empty string is returned.
            Current_File.Close()

        End If

        'Clean the list.
        Temp_Result_String = Clean_List(Temp_Result_String, ";")

        'Return the temp string value
        Read_Value_From_Log = Temp_Result_String

        Log_Message("Debug", "Read_Value_From_Log: " & Left(Read_Value_From_Log, 50))
        Log_Indent("-")

    End Function

    'Creates a header to then add to the output.
    Public Function Create_Log_Header(Aux_Output)

        Dim Current_Line
        Dim Current_Time_Stamp

        'Creates the header.
        Create_Log_Header = ""
        Create_Log_Header = Create_Log_Header & Repeat_String(150, "-") & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & System_Name & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Admin Group: " & License_AdminGroup & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "System Version: " & System_Version & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "System Flavor: " & License_SystemFlavor & " " & vbCrLf
        ' The system time stamp is the last-modified time of the running executable.
        Create_Log_Header = Create_Log_Header & "System Timestamp: " & Aux_FSO.GetFile(System.Windows.Forms.Application.ExecutablePath).DateLastModified & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Process: " & Process_Name & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Process Timestamp: " & Get_System_Time_Stamp() & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Generic Arguments: " & Generic_Arguments & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Requested Function: " & Requested_Function & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Identifier: " & Computer_Identifier(Computer_Name, Computer_Serial_Number) & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Computer: " & Computer_Name & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Windows User: " & User_Name & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Local Administrator: " & Local_Admin_Rights & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Subscriber Email: " & License_Email & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Subscriber Name: " & License_Subscriber & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & "Comments: " & License_Comments & " " & vbCrLf
        Create_Log_Header = Create_Log_Header & Repeat_String(150, "-") & " " & vbCrLf

        'Add the header to the pending message to then be recorded in the standard log.
        If Aux_Output Then

            ' Log_Message starts each buffered line with a line break, so removing the breaks
            ' leaves the first buffered line's time stamp in the first 18 characters.
            Current_Time_Stamp = Replace(Pending_Messages, vbCrLf, "")
            Current_Time_Stamp = Trim(Left(Current_Time_Stamp, 18))

            ' The header lines reuse the earliest buffered time stamp, so they sort before the
            ' buffered messages they precede.
            For Each Current_Line In Split_List(Create_Log_Header, vbCrLf)

                Log_Message("Normal", Current_Time_Stamp & " " & Current_Line)

            Next

            For Each Current_Line In Split_List(Pending_Messages, vbCrLf)

                Log_Message("Normal", Current_Line)

            Next

            Log_Separator()

            ' The buffer is cleared after it is replayed, so the same lines are not written again.
            Pending_Messages = ""

        End If

    End Function

End Module
