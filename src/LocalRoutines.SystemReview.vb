' Runs four system health checks that write nested entries to the program's log: the operating
' system's service pack level, local accounts and group membership, uptime, and startup entries.
' Each routine uses the same frame: a separator, a translated heading through Detail_Feedback,
' Log_Indent("+") to open a nesting level, then Advance_ProgressBar(5) and a closing
' Log_Indent("-"). Inner sections open and close their own indent levels in matched pairs as well.
' The routines read shared values such as OS_Version, OS_SP_Level, OS_Version_Number,
' Computer_Name, OS_Architecture and the Registry_Software paths, so these must be set before any
' of them runs.
Partial Module LocalRoutines

    '************************************************************************************************************
    Sub Review_Operating_System()
        '************************************************************************************************************

        Dim OS_Service_Pack


        Log_Separator()
        Detail_Feedback(Get_Text("Reviewing Operating System"))
        Log_Indent("+")

        ' The tests run in order and the first substring match decides the expected level. For
        ' example, "Microsoft Windows XP Professional" fails the "2000" test, matches "XP" and
        ' expects "Service Pack 3".
        If InStr(UCase(OS_Version), "2000") Then
            OS_Service_Pack = "Service Pack 4"
        Else
            If InStr(UCase(OS_Version), "XP") Then
                OS_Service_Pack = "Service Pack 3"
            Else
                If InStr(UCase(OS_Version), "2003") Then
                    OS_Service_Pack = "Service Pack 2"
                Else
                    If InStr(UCase(OS_Version), UCase("Vista")) Then
                        OS_Service_Pack = "Service Pack 2, v.286"
                    Else
                        If InStr(UCase(OS_Version), UCase("2008")) Then
                            OS_Service_Pack = "Service Pack 1"
                        Else
                            If InStr(UCase(OS_Version), UCase("Windows 7")) Then
                                OS_Service_Pack = "Service Pack 1"
                            Else
                                If InStr(UCase(OS_Version), UCase("2012")) Then
                                    OS_Service_Pack = "NoSP"
                                Else
                                    If InStr(UCase(OS_Version), UCase("Windows 8")) Then
                                        OS_Service_Pack = "Service Pack 1"
                                    Else
                                        If InStr(UCase(OS_Version), UCase("Windows 10")) Then
                                            OS_Service_Pack = "NoSP"
                                        Else
                                            If InStr(UCase(OS_Version), UCase("Windows 11")) Then
                                                OS_Service_Pack = "NoSP"
                                            Else
                                                If InStr(UCase(OS_Version), UCase("2016")) Then
                                                    OS_Service_Pack = "NoSP"
                                                Else
                                                    If InStr(UCase(OS_Version), UCase("2019")) Then
                                                        OS_Service_Pack = "NoSP"
                                                    Else
                                                        ' Any version string that matches none of the tests
                                                        ' gets "NotAvailable" as its expected level, and the
                                                        ' error is logged here before the comparison below.
                                                        OS_Service_Pack = "NotAvailable"
                                                        Log_Error_Message("Problem identifying SP level for unkown OS: " & OS_Version, 0, 0)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' The current level only has to be a substring of the expected one. For example, an
        ' expected "Service Pack 2, v.286" with a current "Service Pack 2" gives a nonzero
        ' position and is logged as normal.
        If InStr(UCase(OS_Service_Pack), UCase(OS_SP_Level)) = 0 Then
            Log_Error_Message("Incorrect SP level detected. OS: " & OS_Version & " Current SP: " & OS_SP_Level & " - Correct SP: " & OS_Service_Pack, 5, 0)
        Else
            Log_Message("Normal", OS_Version & " - " & OS_SP_Level)
        End If

        Advance_ProgressBar(5)
        Log_Indent("-")

    End Sub

    '************************************************************************************************************
    Sub Review_Local_Security()
        '************************************************************************************************************

        ' Valid for WinXP, Win7+

        Dim objUser_Account, objUser_Accounts
        Dim User_RID_First_Digit
        Dim Account_Status


        Log_Separator()
        Detail_Feedback(Get_Text("Security Audit"))
        Log_Indent("+")

        '--------------------------------------------------------------------------------
        ' Local Users
        '--------------------------------------------------------------------------------

        If Not (Is_Server() And Folder_Exists("\\" & Computer_Name & "\Netlogon")) Then
            ' The local account listing is skipped on a server whose Netlogon share can be reached
            ' by its UNC path.
            Log_Message("Normal", "User Accounts")
            Log_Indent("+")
            Try
                ' The WMI query keeps only accounts whose Domain equals the computer name and
                ' whose LocalAccount is true. A failure here or inside the loop jumps to the
                ' Catch, so the remaining accounts are not listed, but the closing indent at 127
                ' still runs.
                objUser_Accounts = GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name & "\root\cimv2").ExecQuery("Select * From Win32_UserAccount Where Domain = '" & Computer_Name & "' and LocalAccount = 'True'")
                For Each objUser_Account In objUser_Accounts
                    Log_Message("Debug", objUser_Account.SID & " - " & objUser_Account.Disabled & " - " & objUser_Account.Status)
                    Account_Status = ""
                    ' Takes the first character after the last hyphen of the SID, which is the
                    ' first digit of the RID. For example, "S-1-5-21-...-500" gives "5".
                    User_RID_First_Digit = Mid(objUser_Account.SID, InStrRev(objUser_Account.SID, "-") + 1, 1)
                    ' When the version number is below 6.0, the account gets only a note and its
                    ' enabled and password state is not checked.
                    If Is_Lower_Version(OS_Version_Number, "6.0") Then
                        Account_Status = "Control not supported in XP"
                    Else
                        If objUser_Account.Disabled Then
                            Account_Status = "Disabled"
                        Else
                            Account_Status = "Enabled"
                            If Not objUser_Account.PasswordRequired Then
                                Account_Status = Account_Status & " - No Password"
                                ' Password advice is logged only for accounts whose RID starts
                                ' with 5, such as 500 or 501. Other accounts without a password
                                ' just show "Enabled - No Password".
                                If User_RID_First_Digit = 5 Then
                                    Log_Message("Normal", "You should assign a password to the default account '" & objUser_Account.Name & "'")
                                End If
                            Else
                               Account_Status = Account_Status & " - Secured"
                            End If
                        End If
                    End If
                    Log_Message("Normal", objUser_Account.Name & ": " & Account_Status)
                Next objUser_Account
            Catch
                Log_Error_Message("Problem analyzing security: " & Error_Message(), 0, 0)
            End Try
            Log_Indent("-")
        End If

        '--------------------------------------------------------------------------------
        ' Auto Logon
        '--------------------------------------------------------------------------------
        Log_Message("Normal", "Auto-Logon")
        Log_Indent("+")
        Log_Message("Normal", Registry_Read("HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\Winlogon\AutoAdminLogon") & " - " & Registry_Read("HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\Winlogon\DefaultDomainName") & "\" & Registry_Read("HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\Winlogon\DefaultUserName"))
        Log_Indent("-")

        '--------------------------------------------------------------------------------
        ' Members of main groups.
        '--------------------------------------------------------------------------------
        Log_Message("Normal", "Main Groups")
        Log_Indent("+")
        ' The group path is "ComputerName/GroupName". Local_Account_Name is given both the English
        ' group name and its well-known SID: S-1-5-32-544 for Administrators and S-1-5-32-555 for
        ' Remote Desktop Users.
        Enumerate_Group(Computer_Name & "/" & Local_Account_Name("Administrators", "S-1-5-32-544"), "", True)
        Enumerate_Group(Computer_Name & "/" & Local_Account_Name("Remote Desktop Users", "S-1-5-32-555"), "", True)
        Log_Indent("-")

        Advance_ProgressBar(5)
        Log_Indent("-")

    End Sub

    '************************************************************************************************************
    Sub Review_UpTime()
        '************************************************************************************************************

        Dim Limit_Up_Time, Up_Time_Warning, Up_Time, Up_Time_Message

        Log_Separator()
        Detail_Feedback(Get_Text("Reviewing Uptime"))
        Log_Indent("+")

        Up_Time = Computer_Up_Time()
        ' Up_Time is in seconds and is divided by 86400 to get days. For example, 1,000,000
        ' seconds is 11.57, which Math.Round turns into "12 Days".
        Up_Time_Message = Math.Round(Up_Time / 86400, 0) & " Days"
        Up_Time_Warning = Get_Text("Your computer needs to be restarted. You should turn it off and back on as soon as possible")
        Log_Message("Normal", "Uptime: " & Up_Time_Message)
        ' 864000 seconds is 10 days, and the limit doubles to 20 days when License_AdminGroup is
        ' not "Home".
        Limit_Up_Time = 864000
        If License_AdminGroup <> "Home" Then Limit_Up_Time = 2 * Limit_Up_Time
        If Up_Time > Limit_Up_Time Then
            ' A restart is requested only for licensed non-server machines. For "Home" this
            ' happens at once. For other groups it happens only after the warning text is found
            ' more than three times in History_Log; until then the warning is just logged.
            If Is_Licensed And Not Is_Server() Then
                If License_AdminGroup = "Home" Then
                    Request_Computer_Shutdown("Last reboot: " & Computer_Last_Boot(), "Restart")
                Else
                    If Found_Text_On_File(History_Log, Up_Time_Warning) > 3 Then
                        Request_Computer_Shutdown("Last reboot: " & Computer_Last_Boot(), "Restart")
                    Else
                        Log_Error_Message(Up_Time_Warning & ". UpTime: " & Up_Time & " - " & Up_Time_Message & " - " & Limit_Up_Time, 0, 15)
                    End If
                End If
            Else
                Log_Error_Message(Up_Time_Warning & ". UpTime: " & Up_Time & " - " & Up_Time_Message & " - " & Limit_Up_Time, 0, 15)
            End If
        Else
            Log_Message("Normal", "UpTime: " & Up_Time & " - " & Up_Time_Message & " - " & Limit_Up_Time)
        End If

        Advance_ProgressBar(5)
        Log_Indent("-")

    End Sub

    '************************************************************************************************************
    Sub Report_StartUp_Tasks()
        '************************************************************************************************************

        Log_Separator()
        Detail_Feedback(Get_Text("StartUp Tasks"))
        Log_Indent("+")
        ' Reads the machine Run key through the 32-bit software path. The 64-bit path is read as
        ' well only when the architecture is not "x86", and the current user's Run key is read
        ' after that.
        Report_StartUp_Tasks_Aux("Computer (32)", "HKEY_LOCAL_MACHINE", Registry_Software_32 & "\Microsoft\Windows\CurrentVersion\Run")
        If OS_Architecture <> "x86" Then Report_StartUp_Tasks_Aux("Computer (64)", "HKEY_LOCAL_MACHINE", Registry_Software_64 & "\Microsoft\Windows\CurrentVersion\Run")
        Report_StartUp_Tasks_Aux("User", "HKEY_CURRENT_USER", Registry_Software_Current & "\Microsoft\Windows\CurrentVersion\Run")
        ' Lists the per-user Startup folder and then the all-users Startup folder, in addition to
        ' the registry Run keys above.
        Enumerate_Folder(System_Folder_Path("Startup"))
        Enumerate_Folder(System_Folder_Path("CommonStartup"))
        Advance_ProgressBar(5)
        Log_Indent("-")

    End Sub

End Module
