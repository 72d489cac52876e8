' Looks up localized strings, manages Windows services, reads expected file sizes from the package
' definitions and fetches media files by FTP. Get_Text parses the shared Language_Strings text: it
' finds the "[language]" section for License_Language, then a "key = value" line inside it, and
' falls back to the key itself. The other routines use the shared logging helpers.
' Service_Management and Download_Required_Media each open with Log_Indent("+") and end with
' Log_Indent("-"), outside any Try, so log nesting stays balanced.
Partial Module GlobalRoutines
    Function Get_Text(Aux_Key)
        'Returns the corresponding localized value
        If UCase(License_Language) <> UCase("English") And License_Language <> "" Then
            Get_Text = Language_Strings

            ' The section header match ignores case. If no header is found, the text becomes empty
            ' and the lookup falls back to the key.
            Dim AuxPosBeg = InStr(1, Get_Text, "[" & License_Language & "]", vbTextCompare)
            If AuxPosBeg <> 0 Then
                Get_Text = Mid(Get_Text, AuxPosBeg)
                ' The section ends just before the next line that starts with "[", or at the end
                ' of the text if no such line follows.
                Dim AuxPosEnd = InStr(1, Get_Text, vbCrLf & "[", vbTextCompare)
                If AuxPosEnd = 0 Then AuxPosEnd = Len(Get_Text) + 1
                Get_Text = Left(Get_Text, AuxPosEnd - 1)
            Else
                Get_Text = ""
            End If

            ' Requiring a leading CRLF means only whole lines match, so the header line is never
            ' taken as a key. The key must be followed by exactly " = ".
            AuxPosBeg = InStr(1, Get_Text, vbCrLf & Aux_Key & " = ", vbTextCompare)
            If AuxPosBeg <> 0 Then
                Get_Text = Mid(Get_Text, AuxPosBeg)
                Get_Text = Mid(Get_Text, 2)  'Removing first ENTER
                ' Traced example: "\nA = x\r\nB = y" has its CRLF at position 7, so Mid(…, 2, 6)
                ' gives "A = x\r". The stray CR is stripped below.
                If InStr(1, Get_Text, vbCrLf, vbTextCompare) <> 0 Then Get_Text = Mid(Get_Text, 2, InStr(1, Get_Text, vbCrLf, vbTextCompare) - 1)
            Else
                Get_Text = ""
            End If

            ' Everything after the first "=" is kept, so values may contain "=": "A = x=y" yields
            ' "x=y".
            If InStr(Get_Text, "=", vbBinaryCompare) <> 0 Then
                Get_Text = Mid(Get_Text, InStr(Get_Text, "=", vbBinaryCompare) + 1)
                Get_Text = Replace(Get_Text, vbCrLf, "", 1, -1, vbBinaryCompare)
                Get_Text = Replace(Get_Text, vbCr, "", 1, -1, vbBinaryCompare)
                Get_Text = Replace(Get_Text, vbLf, "", 1, -1, vbBinaryCompare)
                Get_Text = Trim(Get_Text)
            Else
                Get_Text = ""
            End If

            If Get_Text = "" Then
                Get_Text = Aux_Key
                ' This error is written at most once per process log, because the check searches
                ' the log already written.
                If InStr(Current_Process_Log_Contents, "Missing text in language strings", vbBinaryCompare) = 0 Then
                    Log_Error_Message("Missing text in language strings: " & License_Language & " - " & Aux_Key, 0, 0)
                End If
            End If
        Else
            Get_Text = Aux_Key
        End If

        Get_Text = Trim(Get_Text)
    End Function

    Sub Service_Management(Aux_Service_Name, Aux_Action)
        'DEBUG LOG CALL
        Log_Message("Debug", "Service_Management: " & Aux_Service_Name & " - " & Aux_Action)
        Log_Indent("+")

        ' The progress bar advances once per call, whether or not any service is found or changed.
        Advance_ProgressBar(1)

        If Not Is_Lower_Version(OS_Version_Number, "5.1") Then
            Try
                ' Backslashes and single quotes are escaped for the WQL string literal, and & ""
                ' turns Nothing into an empty string.
                Dim Aux_WQL_Name = Replace(Replace(Aux_Service_Name & "", "\", "\\"), "'", "\'")
                ' The trailing % makes this a prefix match on name or caption, so one call can act
                ' on several services.
                For Each objItem As Object In GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name).ExecQuery("Select * From Win32_Service Where ((Name like '" & Aux_WQL_Name & "%') Or (Caption like '" & Aux_WQL_Name & "%'))")
                    Log_Message("Debug", objItem.Name & " - " & objItem.Caption)
                    Select Case UCase(Aux_Action)
                        Case "STOP"
                            objItem.StopService()
                            Launch_External_Command(OS_System_Folder_Current & "\Net.EXE", " Stop " & objItem.Name, True, False, False)
                            ' Service_Status receives the searched name, not the matched service's
                            ' name.
                            Service_Status(Aux_Service_Name)
                        Case "MANUAL"
                            objItem.ChangeStartMode("Manual")

                            If Not Is_Lower_Version(OS_Version_Number, "5.1") Then
                                Launch_External_Command(OS_System_Folder_Current & "\SC.EXE", " config " & objItem.Name & " start= demand", True, False, False)
                            End If

                            ' A Start value of 3 is the registry's demand (manual) start mode,
                            ' matching the sc.exe setting above.
                            Registry_Write("HKEY_LOCAL_MACHINE", "SYSTEM\CurrentControlSet\Services\" & objItem.Name, "Start", 3, "DWord")
                        Case "START"
                            objItem.StartService()
                            Launch_External_Command(OS_System_Folder_Current & "\Net.EXE", " Start " & objItem.Name, True, False, False)
                            Service_Status(Aux_Service_Name)

                        Case "DISABLE"
                            objItem.StopService()
                            objItem.ChangeStartMode("Disabled")
                        Case "ENABLE"
                            objItem.ChangeStartMode("Manual")
                            objItem.StartService()
                        Case "AUTOMATIC"
                            objItem.ChangeStartMode("Automatic")
                            objItem.StartService()
                            Service_Status(Aux_Service_Name)

                        Case "DELETE"
                            objItem.StopService()
                            objItem.ChangeStartMode("Disabled")
                            objItem.Delete()
                            Launch_External_Command(OS_System_Folder_Current & "\SC.EXE", " Delete " & objItem.Name, True, False, False)
                            ' The service is stopped and disabled before both deletions, and its
                            ' registry key is removed last.
                            Registry_Delete_Key("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & objItem.Name)
                    End Select
                Next
            Catch
                ' An exception anywhere in the loop skips all remaining matches and produces only
                ' this single log line.
                Log_Error_Message("Service_Management: " & Aux_Service_Name & " - " & Aux_Action & " - " & "Could not manage OS service", 0, 0)
            End Try
        Else
            Log_Message("Debug", "Skipping process")
        End If

        Log_Indent("-")
    End Sub

    Function Get_INI_ByteCount(Aux_File)
        Get_INI_ByteCount = 0

        ' Files ending in .LF, .INI, .LOG or .OLD return 0 without any lookup.
        If UCase(Right(Aux_File, 3)) <> ".LF" And UCase(Right(Aux_File, 4)) <> ".INI" And UCase(Right(Aux_File, 4)) <> ".LOG" And UCase(Right(Aux_File, 4)) <> ".OLD" Then
            Get_INI_ByteCount = Get_INI_Value(Package_Definitions_Contents, "ByteCounts", Aux_File & "_ByteCount", " =")

            ' A missing or non-numeric entry is logged and becomes 0. A valid entry is returned as
            ' the string read from the definitions.
            If Get_INI_ByteCount = "" Or Not IsNumeric(Get_INI_ByteCount) Then
                Log_Error_Message("Could not find ByteCount for " & Aux_File, 0, 0)
                Get_INI_ByteCount = 0
            End If
        End If
        Log_Message("Debug", "ByteCount: " & Aux_File & " - " & Get_INI_ByteCount)
    End Function

    Function Download_Required_Media(Aux_File, Aux_Remote_Folder, Aux_Local_Folder)
        'DEBUG LOG CALL
        Log_Message("Debug", "Download_Required_Media: " & Aux_File)
        Log_Indent("+")

        Download_Required_Media = False

        ' A file already in the temp folder is reused without downloading it again.
        If Not File_Exists(Temp_Folder & "\" & Aux_File) Then WinSCP_FTP("Receive", Aux_Remote_Folder, Temp_Folder, Aux_File)

        If File_Exists(Temp_Folder & "\" & Aux_File) Then
            ' When the target differs, the file is moved by copying it and then deleting the temp
            ' copy. Success depends only on the file having reached the temp folder.
            If Aux_Local_Folder <> Temp_Folder Then
                Copy_File(Temp_Folder & "\" & Aux_File, Aux_Local_Folder)
                Delete_File(Temp_Folder & "\" & Aux_File)
            End If

            Download_Required_Media = True
        End If

        Log_Indent("-")
    End Function
End Module
