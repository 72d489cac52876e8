Partial Module GlobalRoutines

    ''' <summary>
    ''' Builds a WinSCP script for the requested action, runs it through a generated batch file,
    ''' then judges the outcome in a way that depends on the action and logs it. Aux_Files is a ";"
    ''' list that only Send, Receive and Delete use; the other actions write fixed file lists. The
    ''' script, batch and session log in Temp_Folder are deleted before they are written and again
    ''' at the end.
    ''' </summary>
    Public Sub WinSCP_FTP(Aux_Action, Aux_Remote_Folder, Aux_Local_Folder, Aux_Files)
        Dim Aux_Command_File, Aux_Command_BAT, Aux_Command_LOG, Aux_Command_File_Handler, Aux_Command_BAT_Handler, Aux_Result, Aux_StartTime, Aux_Value, Aux_File

        Log_Message("Normal", "WinSCP_FTP " & Aux_Action & " " & Aux_Files)
        Log_Indent("+")

        ' "NA" stays the result unless one of the action checks below replaces it; Delete always
        ' keeps it.
        Aux_Result = "NA"
        Aux_StartTime = Now()

        ' All the work depends on WinSCP.COM being in Home_Folder. Without it, only an error is
        ' logged and nothing is transferred.
        If (File_Exists(Home_Folder & "\WinSCP.COM")) Then

            Aux_Command_File = Temp_Folder & "\WinSCP.CMD"
            Aux_Command_BAT = Temp_Folder & "\WinSCP.BAT"
            Aux_Command_LOG = Temp_Folder & "\WinSCP.TXT"

            Aux_Value = ""

            ' The local folder must end in "\" so the Receive check can append file names
            ' directly, e.g. "C:\Data" and "a.txt" give "C:\Data\a.txt".
            If (Right(Aux_Local_Folder, 1) <> "\") Then Aux_Local_Folder = Aux_Local_Folder & "\"

            ' The remote folder gets a trailing separator, and then every "\" becomes "/", so
            ' "In\Sub" becomes "In/Sub/".
            If (Right(Aux_Remote_Folder, 1) <> "\") Then
                Aux_Remote_Folder = Aux_Remote_Folder & "\"
            End If
            Aux_Remote_Folder = Replace(Aux_Remote_Folder, "\", "/")

            Log_Message("Debug", "User: " & Central_Account)
            Log_Message("Debug", "Key: " & Central_Key)
            Log_Message("Debug", "Remote Folder: " & Aux_Remote_Folder)
            Log_Message("Debug", "Local Folder: " & Aux_Local_Folder)
            Log_Message("Debug", "Files: " & Aux_Files)

            ' Deleting first stops files left by an earlier run from being read as this run's
            ' script or log.
            Delete_File(Aux_Command_File)
            Delete_File(Aux_Command_BAT)
            Delete_File(Aux_Command_LOG)

            Log_Message("Debug", "Preparing commands file: " & Aux_Command_File)

            ' The script file is overwritten if it exists (True) and written as ASCII (False).
            Aux_Command_File_Handler = Aux_FSO.CreateTextFile(Aux_Command_File, True, False)

            ' A host key selects SFTP with that key pinned; with no key the session is plain FTP.
            ' The Open line has no line end, so the host key option or a blank finishes the same
            ' line.
            If Central_Key <> "" Then
                Aux_Command_File_Handler.Write("Open sftp://" & Central_Account & ":" & Central_Password & "@" & Central_Server & " -passive=on")
            Else
                Aux_Command_File_Handler.Write("Open ftp://" & Central_Account & ":" & Central_Password & "@" & Central_Server & " -passive=on")
            End If
            If (Central_Key <> "") Then
                Aux_Command_File_Handler.WriteLine(" -hostkey=""" & Central_Key & """ ")
            Else
                Aux_Command_File_Handler.WriteLine(" ")
            End If
            Aux_Command_File_Handler.WriteLine("bin")
            ' "batch continue" lets WinSCP carry on past failed commands, so one missing file does
            ' not stop the rest of the list.
            Aux_Command_File_Handler.WriteLine("option batch on")
            Aux_Command_File_Handler.WriteLine("option batch continue")

            ' Actions match regardless of case, so "send" selects Send.
            Select Case UCase(Aux_Action)
                Case UCase("Send")
                    Aux_Command_File_Handler.WriteLine("CD " & Central_Home_Folder & "/" & Replace(Aux_Remote_Folder, "\", "/"))
                    ' Send changes to the remote folder first and then puts each listed name
                    ' there. The names are quoted so spaces survive, and they resolve against the
                    ' batch file's current folder, which is set below.
                    For Each Aux_File In Split(Aux_Files, ";")
                        Aux_Command_File_Handler.WriteLine("put """ & Aux_File & """ -nopreservetime -nopermissions")
                    Next

                Case UCase("Receive")

                    ' Receive fetches each file by its full remote path into the local current
                    ' folder.
                    For Each Aux_File In Split(Aux_Files, ";")
                        Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/" & Aux_Remote_Folder & "/" & Aux_File)
                    Next
                    Aux_Command_File_Handler.WriteLine("lcd")

                Case UCase("Delete")
                    For Each Aux_File In Split(Aux_Files, ";")
                        Aux_Command_File_Handler.WriteLine("rm " & Central_Home_Folder & "/" & Aux_Remote_Folder & "/" & Aux_File)
                    Next

                Case UCase("InitialDownload")
                    ' File names come from the computer identifier and the license settings.
                    ' Afterwards, only All.INI is checked to judge whether this download worked.
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/LicenseFiles/" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LF")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/LicenseRequests/" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LF")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/Affiliates/Affiliates.INI")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/Affiliates/" & License_Affiliate & ".INI")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/AdminGroups/All.INI")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/AdminGroups/" & License_AdminGroup & ".INI")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/" & License_SystemFlavor & "/*.*")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/*.XML")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/HTTPDownload.BAT")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/DeleteFolder.BAT")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/" & License_SystemFlavor & "/" & System_Name & ".EXE")

                Case UCase("AuxiliarTools")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/WGet.EXE")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/WinSCP.com")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/WinSCP.exe")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/ZA_Access_Tech-MT.EXE")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/RoboCopy.EXE")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/PCAutoUpdate.ICO")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/WindowsUpdates.PS1")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/*.XML")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/HTTPDownload.BAT")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/DeleteFolder.BAT")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/SoftwareLibrary/CleanupTools.ZIP")

                ' Old remote logs are removed first, then the current ones are uploaded from
                ' Temp_Folder under names built from the computer identifier. The Errors log is
                ' uploaded only if it exists locally.
                Case UCase("FinalUpload")
                    Aux_Command_File_Handler.WriteLine("rm " & Central_Home_Folder & "/ProcessLogs/Errors" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")
                    Aux_Command_File_Handler.WriteLine("rm " & Central_Home_Folder & "/ProcessLogs/FullBackup" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")
                    Aux_Command_File_Handler.WriteLine("rm " & Central_Home_Folder & "/Messages/Errors" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")
                    Aux_Command_File_Handler.WriteLine("put " & Temp_Folder & "\" & "History" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG" & " " & Central_Home_Folder & "/ProcessLogs/" & "History" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")
                    Aux_Command_File_Handler.WriteLine("put " & Temp_Folder & "\" & "WindowsUpdates" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG" & " " & Central_Home_Folder & "/ProcessLogs/" & "WindowsUpdates" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")
                    Aux_Command_File_Handler.WriteLine("put " & Temp_Folder & "\" & "DomainAccount" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG" & " " & Central_Home_Folder & "/ProcessLogs/" & "DomainAccount" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")
                    Aux_Command_File_Handler.WriteLine("put " & Temp_Folder & "\" & "FullBackup" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG" & " " & Central_Home_Folder & "/ProcessLogs/" & "FullBackup" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")
                    Aux_Command_File_Handler.WriteLine("put " & Temp_Folder & "\" & "Main" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG" & " " & Central_Home_Folder & "/ProcessLogs/" & "Main" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")
                    If File_Exists(Temp_Folder & "\" & "Errors" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG") Then
                        Aux_Command_File_Handler.WriteLine("put " & Temp_Folder & "\" & "Errors" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG" & " " & Central_Home_Folder & "/Messages/Errors" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")
                    End If
                    ' For a temporary license request, the license file is copied into Temp_Folder
                    ' and Decrypt_File runs on that copy before upload, so the file in Home_Folder
                    ' is not touched.
                    If License_Temporary_Request Then
                        Copy_File(Home_Folder & "\" & Aux_FSO.GetFileName(License_File), Temp_Folder)
                        Decrypt_File(Temp_Folder & "\" & Aux_FSO.GetFileName(License_File))
                        Aux_Command_File_Handler.WriteLine("put " & Temp_Folder & "\" & Aux_FSO.GetFileName(License_File) & " " & Central_Home_Folder & "/LicenseRequests/" & Aux_FSO.GetFileName(License_File))
                    End If

                Case UCase("ArchivedLicense")
                    Aux_Command_File_Handler.WriteLine("get " & Central_Home_Folder & "/OldLicenseFiles/" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LF")

                ' An unknown action still produces a script with only the connection, Close and
                ' Exit.
                Case Else

                    Log_Error_Message("Invalid WinSCP Command: " & Aux_Action, 0, 10)
            End Select
            Aux_Command_File_Handler.WriteLine("Close")
            Aux_Command_File_Handler.WriteLine("Exit")
            Aux_Command_File_Handler.Close()

            Log_Message("Debug", "Preparing batch file: " & Aux_Command_BAT)

            Aux_Command_BAT_Handler = Aux_FSO.CreateTextFile(Aux_Command_BAT, True, False)
            ' With a local folder, the batch switches to its drive and then into the folder,
            ' because CD alone does not change the current drive in cmd. Every get and put then
            ' uses that folder.
            If Aux_Local_Folder <> "" Then
                Aux_Command_BAT_Handler.WriteLine(Aux_FSO.GetDriveName(Aux_Local_Folder))
                Aux_Command_BAT_Handler.WriteLine("CD """ & Aux_Local_Folder & """")
            End If
            ' /ini=nul stops WinSCP from reading or storing a configuration. The session log goes
            ' to Aux_Command_LOG, which the result checks read.
            Aux_Command_BAT_Handler.WriteLine("""" & Home_Folder & "\WinSCP.COM "" /ini=nul /Script=""" & Aux_Command_File & """ /log=""" & Aux_Command_LOG & """ /LogLevel=0")
            ' The local directory listing is appended to the same log for diagnosis.
            Aux_Command_BAT_Handler.WriteLine("Dir """ & Aux_Local_Folder & """ >> """ & Aux_Command_LOG & """")
            Aux_Command_BAT_Handler.WriteLine("Exit")
            Aux_Command_BAT_Handler.Close()

            Log_Message("Debug", "Running the WinSCP client")

            Log_Indent("+")
            ' The checks below read the log and local files, so they assume the batch run has
            ' finished by the time this call returns.
            Launch_External_Command(Aux_Command_BAT, "", True, True, False)
            Log_Indent("-")

            Select Case UCase(Aux_Action)
                Case UCase("Send")
                    ' The result is the text after the last "Transfer done: " in the log; an empty
                    ' value is turned into "Error" below.
                    Aux_Result = Read_Value_From_Log(Aux_Command_LOG, "Transfer done: ", "Last", "After")
                Case UCase("Receive")
                    ' The existence of every listed file is combined with And, so one missing file
                    ' reports that no files were received. The result itself still comes from the
                    ' log.
                    Aux_Value = True
                    For Each Aux_File In Split(Aux_Files, ";")
                        Aux_Value = Aux_Value And File_Exists(Aux_Local_Folder & Aux_File)
                    Next
                    If Aux_Value Then
                        Log_Message("Normal", "Files have been received")
                    Else
                        Log_Error_Message("FTP: No files have been received: " & Aux_Remote_Folder & Aux_Files, 0, 0)
                    End If
                    Aux_Result = Read_Value_From_Log(Aux_Command_LOG, "Transfer done: ", "Last", "After")
                Case UCase("Delete")
                    Aux_Result = "NA"
                Case UCase("Move")
                    Aux_Result = "NA"
                Case UCase("InitialDownload")
                    ' Only All.INI is checked, so other files in the list may be missing without
                    ' an error being raised.
                    If (File_Exists(Aux_Local_Folder & "\All.INI")) Then
                        Log_Message("Normal", "Files have been received")
                        Aux_Result = "OK"
                    Else
                        Log_Error_Message("FTP: No files have been received", 0, 0)
                        Aux_Result = "Error"
                    End If
                Case UCase("AuxiliarTools")
                    ' Likewise, WGet.EXE alone stands for the whole tool set.
                    If (File_Exists(Aux_Local_Folder & "\WGet.EXE")) Then
                        Log_Message("Normal", "Files have been received")
                        Aux_Result = "OK"
                    Else
                        Log_Error_Message("FTP: No files have been received", 0, 0)
                        Aux_Result = "Error"
                    End If
                Case UCase("FinalUpload")
                    Aux_Result = Read_Value_From_Log(Aux_Command_LOG, "Transfer done: ", "Last", "After")
                    Aux_Result = "N/A"

                Case Else
            End Select

            ' An empty result counts as a failure.
            If (Aux_Result = "") Then Aux_Result = "Error"

            If (Aux_Result = "Error") Then
                Log_Error_Message("WinSCP_FTP " & Aux_Action & ": " & Format_Time(DateDiff("s", Aux_StartTime, Now())) & " - " & Aux_Result, 0, 0)
            Else
                Log_Message("Normal", "WinSCP_FTP " & Aux_Action & ": " & Format_Time(DateDiff("s", Aux_StartTime, Now())) & " - " & Aux_Result)
            End If

            ' On error, or on the "Alpha" flavor, the batch, the script and the session log are
            ' passed to Append_To_Log before deletion; the script call also passes
            ' Central_Password.
            If ((Aux_Result = "Error") Or (License_SystemFlavor = "Alpha")) Then
                Append_To_Log(Aux_Command_BAT, "")
                Append_To_Log(Aux_Command_File, Central_Password)
                Append_To_Log(Aux_Command_LOG, "")
            End If

            ' These deletions run on every path through the WinSCP.COM branch, whatever the
            ' result.
            Delete_File(Aux_Command_File)
            Delete_File(Aux_Command_BAT)
            Delete_File(Aux_Command_LOG)
        Else
            Log_Error_Message("Missing WinSCP.COM", 0, 0)
        End If

        ' Balances the indent opened at the start, whichever branch ran.
        Log_Indent("-")
    End Sub

End Module
