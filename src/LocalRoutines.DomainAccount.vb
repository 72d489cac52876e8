' Checks when the current user's domain password expires and warns the user as the date gets
' close. Review_Domain_Account runs "net user /domain" into a temporary control file and passes it
' to Review_Domain_Account_Control_File_Aux, which fills two ByRef strings. An empty expiry string
' is the signal that nothing usable was read. A good file is copied to the home folder so that
' later runs without domain access can fall back on it and judge how old it is. Each Log_Indent
' "+" is paired with a "-" so nested log output stays aligned.
Option Strict Off
Option Explicit On

Partial Module LocalRoutines

    Public Sub Review_Domain_Account()
        Dim Aux_File, Aux_PWD_LastSet, Aux_PWD_Expiration, Aux_PWD_Expiration_Days, Aux_Message

        Aux_File = ""
        Aux_PWD_LastSet = ""
        Aux_PWD_Expiration = ""
        Aux_PWD_Expiration_Days = -100

        Log_Message("Normal", "Reviewing Domain Account: " & User_Domain & "\" & User_Name)

        Log_Indent("+")

        Log_Message("Normal", "Logon server: " & Environment.ExpandEnvironmentVariables("%LogonServer%"))
        Log_Message("Normal", "User Domain: " & User_Domain)

        ' Runs only when the logon server is not this computer (compared case-insensitively) and
        ' the domain is not WORKGROUP. A local logon, such as LogonServer \\PC01 on computer PC01,
        ' skips the whole check.
        If UCase(Environment.ExpandEnvironmentVariables("%LogonServer%")) <> UCase("\\" & Computer_Name) And UCase(User_Domain) <> "WORKGROUP" Then
            Log_Message("Normal", "Attempting to contact domain")

            Log_Indent("+")

            '=======================================================================
            'I'm connected in the domain: I create the domain account control file
            '=======================================================================
            Aux_File = Temp_Folder & "\DomainAccount_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG"
            ' The command's output is redirected into Aux_File, so the file existing shows only
            ' that the command ran, not that the domain answered.
            Call Launch_External_Command(Command_Processor, " /C Net User ""%UserName%"" /Domain>""" & Aux_File & """", True, True, False)
            If File_Exists(Aux_File) Then
                '==========================
                'I can review the file NOW
                '==========================
                Review_Domain_Account_Control_File_Aux(Aux_File, Aux_PWD_LastSet, Aux_PWD_Expiration)
                ' A non-empty expiry means the domain returned account details, so the file is
                ' kept as the fallback for later offline runs.
                If Aux_PWD_Expiration <> "" Then
                    '==========================================
                    'I can review the file RIGHT NOW. Preserve
                    '==========================================
                    Log_Message("Normal", "Preserving control file")
                    Copy_File(Aux_File, Home_Folder)
                Else
                    '==========================================================
                    'I can not review the file RIGHT NOW. Probably working remotely
                    '==========================================================
                    Log_Message("Normal", "Working remotely. Can not access details")
                    Delete_File(Aux_File)
                End If
            Else
                Log_Error_Message("Problem creating control file: " & Aux_File, 0, 0)
            End If

            Log_Indent("-")

            ' Reached both when the fresh file could not be parsed and when it could not be
            ' created at all.
            If Aux_PWD_Expiration = "" Then
                '----------------------------------
                'I did not present a valid control file: let me use a PREVIOUS one that MUST EXIST
                '----------------------------------
                Log_Message("Normal", "Attempting to read previously saved control file")
                Log_Indent("+")

                Aux_File = Home_Folder & "\DomainAccount_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG"
                ' Preset to 1000 so that a missing or just-deleted saved file counts as far older
                ' than the 45-day limit and forces the VPN prompt below.
                Aux_PWD_Expiration_Days = 1000
                If File_Exists(Aux_File) Then
                    Review_Domain_Account_Control_File_Aux(Aux_File, Aux_PWD_LastSet, Aux_PWD_Expiration)
                    If Aux_PWD_Expiration = "" Then
                        '------------------------------------------------------------
                        'I still did not manage to present a valid control file. DELETE
                        '------------------------------------------------------------
                        Log_Message("Normal", "Empty previous log. Deleting it")
                        Delete_File(Aux_File)
                    End If
                    ' The age is the number of days since the saved file was last written. A file
                    ' saved 50 days ago gives 50: it triggers the VPN prompt (over 45) but is not
                    ' yet logged as too old (over 60).
                    If File_Exists(Aux_File) Then Aux_PWD_Expiration_Days = DateDiff("d", Aux_FSO.GetFile(Aux_File).DateLastModified, Now())
                    Log_Message("Normal", "Domain Account control file creation date: " & Aux_File & " - " & Aux_PWD_Expiration_Days)
                    If Aux_PWD_Expiration_Days > 60 Then
                        Log_Error_Message("Domain Account control file is too old: " & Aux_File & " - " & Aux_PWD_Expiration_Days, 0, 0)
                    End If
                Else
                    Log_Error_Message("Could not find a previous Domain Account control file: " & Aux_File, 0, 0)
                End If

                If Aux_PWD_Expiration_Days > 45 Then
                    Aux_Message = "Please, connect to VPN and run PCAutoUpdate again while connected"
                    Custom_Message(Aux_Message, "Stop", 0, True)
                End If

                Log_Indent("-")
            End If

            Log_Message("Normal", "Reviewing expiration date")
            Log_Indent("+")
            ' If the saved file also failed, the expiry is still empty and only an error is
            ' logged.
            If Aux_PWD_Expiration <> "" Then
                If IsDate(Aux_PWD_Expiration) Then
                    ' DateDiff counts calendar days from now to the expiry. For example, 7 days
                    ' ahead shows the Stop message, 15 shows the Info message, and 20 or more
                    ' shows nothing.
                    Aux_PWD_Expiration_Days = DateDiff("d", Now(), Aux_PWD_Expiration)
                Else
                    ' An expiry value that is not a date is treated as 1000 days away, so no
                    ' warning is shown.
                    Aux_PWD_Expiration_Days = 1000
                End If
                Log_Message("Normal", "Password Last Set: " & Aux_PWD_LastSet)
                Log_Message("Normal", "Password Expires: " & Aux_PWD_Expiration)
                Log_Message("Normal", "Days to expiration: " & Aux_PWD_Expiration_Days)
                If Aux_PWD_Expiration_Days < 0 Then
                    Aux_Message = "Your network password has expirted. It was last set on " & Aux_PWD_LastSet & ".You have to reset it now."
                    Log_Error_Message(Aux_Message, 0, 0)
                    Custom_Message(Aux_Message, "Stop", 0, True)
                ElseIf Aux_PWD_Expiration_Days < 10 Then
                    Aux_Message = "Your network password will expire in " & Aux_PWD_Expiration_Days & " days. It was last set on " & Aux_PWD_LastSet & ". Please reset it ASAP."
                    Log_Error_Message(Aux_Message, 0, 0)
                    Custom_Message(Aux_Message, "Stop", 0, True)
                ElseIf Aux_PWD_Expiration_Days < 20 Then
                    Aux_Message = "Your network password will expire iin " & Aux_PWD_Expiration_Days & " days. It was last set on " & Aux_PWD_LastSet & ". Please, plan to reset it ASAP."
                    Custom_Message(Aux_Message, "Info", 0, True)
                End If
            Else
                Log_Error_Message("Could not find password expiration", 0, 0)
            End If
            Log_Indent("-")
        Else
            Log_Message("Normal", "Skipping process in a non-Domain computer")
        End If

        Log_Indent("-")
    End Sub

    ''' <summary>
    ''' Reads the password last-set and expiry values from a saved "net user" output file and
    ''' returns them through the ByRef arguments, each trimmed to its first space-separated word;
    ''' either is empty if its label gave no value.
    ''' </summary>
    Public Sub Review_Domain_Account_Control_File_Aux(ByVal Aux_Control_File As Object, ByRef Aux_PWD_LatSet As Object, ByRef Aux_PWD_Expiration As Object)
        Log_Message("Normal", "Review Domain Account Control File: " & Aux_Control_File)
        Log_Indent("+")

        Aux_PWD_LatSet = ""
        Aux_PWD_LatSet = Read_Value_From_Log(Aux_Control_File, "Password Last set", "Last", "After")
        ' Left up to InStr keeps the text through the first space, so a date followed by a time
        ' keeps only the date; the Trim on the next line then removes that trailing space.
        If InStr(Aux_PWD_LatSet, " ") <> 0 Then Aux_PWD_LatSet = Left(Aux_PWD_LatSet, InStr(Aux_PWD_LatSet, " "))
        Aux_PWD_LatSet = Trim(Aux_PWD_LatSet)

        Aux_PWD_Expiration = ""
        ' The trailing space in the label is part of the text matched in the file.
        Aux_PWD_Expiration = Read_Value_From_Log(Aux_Control_File, "Password expires ", "Last", "After")
        If InStr(Aux_PWD_Expiration, " ") <> 0 Then Aux_PWD_Expiration = Left(Aux_PWD_Expiration, InStr(Aux_PWD_Expiration, " "))
        Aux_PWD_Expiration = Trim(Aux_PWD_Expiration)

        Log_Message("Normal", "Expiration: " & Aux_PWD_Expiration)
        Log_Message("Normal", "Last Set: " & Aux_PWD_LatSet)

        Log_Indent("-")
    End Sub

End Module
