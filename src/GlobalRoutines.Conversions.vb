' Shared conversion helpers that clean license-setting lists, build FTP requests and translate
' dates, booleans, numbers and version strings between text and typed values. Clean_License_Values
' passes each list-valued setting through Remove_Group_Values, which drops entries that the
' license sets for the machine's admin group or for all admin groups. Dates move between a
' zero-padded month/day/year text form, written by Convert_To_Central_Date and read back by
' Convert_To_Local_Date. Clean_Version reduces free-form versions to at most four numeric parts.
' Most routines bracket their log output with matching Log_Indent "+" and "-" calls.
Imports System.Net

Partial Module GlobalRoutines

    ''' <summary>
    ''' Rewrites the list and flag settings below in place through ByRef. The other parameters, such
    ''' as affiliate, computer name and the backup settings, are accepted but left unchanged. Every
    ''' call uses ";" as the separator. The first argument must be the exact setting name, because
    ''' Remove_Group_Values uses it as the license key.
    ''' </summary>
    Public Sub Clean_License_Values(ByRef Aux_Affiliate,
                                    ByRef Aux_AdminGroup,
                                    ByRef Aux_ComputerName,
                                    ByRef Aux_ComputerSerialNumber,
                                    ByRef Aux_Subscriber,
                                    ByRef Aux_Email,
                                    ByRef Aux_Phone,
                                    ByRef Aux_Comments,
                                    ByRef Aux_PurchaseDate,
                                    ByRef Aux_Language,
                                    ByRef Aux_RequestUpdateConfirmation,
                                    ByRef Aux_NotFrequentlyUsed,
                                    ByRef Aux_ReceiveEmailAlerts,
                                    ByRef Aux_EnableWSUS,
                                    ByRef Aux_DNSProtection,
                                    ByRef Aux_SystemVersion,
                                    ByRef Aux_TerminateEnabled,
                                    ByRef Aux_SilentMode,
                                    ByRef Aux_BackupSource,
                                    ByRef Aux_BackupTarget,
                                    ByRef Aux_BackupsToKeep,
                                    ByRef Aux_BackupAfterAction,
                                    ByRef Aux_BackupSchedule,
                                    ByRef Aux_BackupWarning,
                                    ByRef Aux_TasksToDelete,
                                    ByRef Aux_PackagesToRemove,
                                    ByRef Aux_PackagesToReport,
                                    ByRef Aux_PackagesToInstall,
                                    ByRef Aux_PackagesToReInstall,
                                    ByRef Aux_AutoStartUpServicesReviewExceptions,
                                    ByRef Aux_AutoStartUpServicesToSetManual,
                                    ByRef Aux_PackagesToIgnoreDuringInventory,
                                    ByRef Aux_ShortcutsToRemoveFromDesktop,
                                    ByRef Aux_NewInstallDetectionExceptions,
                                    ByRef Aux_IEAddOnsToDisable,
                                    ByRef Aux_FoldersToDelete,
                                    ByRef Aux_FilesToDelete,
                                    ByRef Aux_Other,
                                    ByRef Aux_Ping,
                                    ByRef Aux_PackagesToTrack)

        Log_Message("Normal", "Cleaning license values")
        Log_Indent("+")

        Aux_Email = Remove_Group_Values("Email", Aux_Email, ";")

        Aux_TasksToDelete = Remove_Group_Values("TasksToDelete", Aux_TasksToDelete, ";")
        Aux_PackagesToRemove = Remove_Group_Values("PackagesToRemove", Aux_PackagesToRemove, ";")
        Aux_PackagesToReport = Remove_Group_Values("PackagesToReport", Aux_PackagesToReport, ";")
        Aux_PackagesToInstall = Remove_Group_Values("PackagesToInstall", Aux_PackagesToInstall, ";")
        Aux_PackagesToReInstall = Remove_Group_Values("PackagesToReInstall", Aux_PackagesToReInstall, ";")
        Aux_AutoStartUpServicesReviewExceptions = Remove_Group_Values("AutoStartUpServicesReviewExceptions", Aux_AutoStartUpServicesReviewExceptions, ";")
        Aux_AutoStartUpServicesToSetManual = Remove_Group_Values("AutoStartUpServicesToSetManual", Aux_AutoStartUpServicesToSetManual, ";")
        Aux_PackagesToIgnoreDuringInventory = Remove_Group_Values("PackagesToIgnoreDuringInventory", Aux_PackagesToIgnoreDuringInventory, ";")

        Aux_ShortcutsToRemoveFromDesktop = Remove_Group_Values("ShortcutsToRemoveFromDesktop", Aux_ShortcutsToRemoveFromDesktop, ";")
        Aux_NewInstallDetectionExceptions = Remove_Group_Values("NewInstallDetectionExceptions", Aux_NewInstallDetectionExceptions, ";")

        Aux_IEAddOnsToDisable = Remove_Group_Values("IEAddOnsToDisable", Aux_IEAddOnsToDisable, ";")

        Aux_FoldersToDelete = Remove_Group_Values("FoldersToDelete", Aux_FoldersToDelete, ";")
        Aux_FilesToDelete = Remove_Group_Values("FilesToDelete", Aux_FilesToDelete, ";")

        Aux_Other = Remove_Group_Values("Other", Aux_Other, ";")

        Aux_Ping = Remove_Group_Values("Ping", Aux_Ping, ";")

        Aux_PackagesToTrack = Remove_Group_Values("PackagesToTrack", Aux_PackagesToTrack, ";")

        ' Single-value settings such as EnableWSUS, Language and SilentMode go through the same
        ' list removal, so a value that the group or all-groups section lists is removed from them
        ' as well.
        Aux_EnableWSUS = Remove_Group_Values("EnableWSUS", Aux_EnableWSUS, ";")

        Aux_Language = Remove_Group_Values("Language", Aux_Language, ";")
        Aux_NotFrequentlyUsed = Remove_Group_Values("NotFrequentlyUsed", Aux_NotFrequentlyUsed, ";")
        Aux_ReceiveEmailAlerts = Remove_Group_Values("ReceiveEmailAlerts", Aux_ReceiveEmailAlerts, ";")
        Aux_RequestUpdateConfirmation = Remove_Group_Values("RequestUpdateConfirmation", Aux_RequestUpdateConfirmation, ";")
        Aux_SilentMode = Remove_Group_Values("SilentMode", Aux_SilentMode, ";")
        Aux_TerminateEnabled = Remove_Group_Values("TerminateEnabled", Aux_TerminateEnabled, ";")

        Log_Message("Normal", "License values cleaned")

        Log_Indent("-")

    End Sub

    ''' <summary>
    ''' Returns a configured request that has not been sent. Method stays at the FtpWebRequest
    ''' default, so a caller that uploads or lists must set it. Credentials come from the
    ''' module-wide Central_Account and Central_Password.
    ''' </summary>
    Public Function Create_FTP_Session(Aux_Remote_File As String) As FtpWebRequest

        Dim Aux_Creds As NetworkCredential = New NetworkCredential()
        Dim Aux_Session As FtpWebRequest = Nothing

        Aux_Creds.Domain = ""
        Aux_Creds.UserName = Central_Account
        Aux_Creds.Password = Central_Password

        ' WebRequest.Create picks the request class from the URI scheme. Assigning the result to
        ' an FtpWebRequest only succeeds for ftp URIs; any other scheme throws an invalid cast
        ' here.
        Aux_Session = WebRequest.Create(Aux_Remote_File)

        Aux_Session.Credentials = Aux_Creds
        ' With KeepAlive off, the control connection closes after the request. UseBinary transfers
        ' file bytes without line-ending translation.
        Aux_Session.KeepAlive = False
        Aux_Session.UseBinary = True

        Create_FTP_Session = Aux_Session

    End Function

    ''' <summary>
    ''' Reads month/day/year text with "/" separators, or eight digits as yyyymmdd, and returns a
    ''' Date. Anything after the first space, and then after the first "-", is cut off first, so a
    ''' trailing time is ignored. Input that cannot be parsed returns the moment 30 days before now
    ''' and logs an error.
    ''' </summary>
    Public Function Convert_To_Local_Date(Aux_Date As String) As Date

        Dim Aux_Result As Date

        If Is_Empty(Aux_Date) Then Aux_Date = ""

        If InStr(Aux_Date, " ") <> 0 Then Aux_Date = Trim(Strings.Left(Aux_Date, InStr(Aux_Date, " ") - 1))
        If InStr(Aux_Date, "-") <> 0 Then Aux_Date = Trim(Strings.Left(Aux_Date, InStr(Aux_Date, "-") - 1))

        Log_Message("Debug", "Convert_To_Local_Date: " & Aux_Date)

        Log_Indent("+")

        Aux_Date = Replace(Aux_Date, "-", "/")
        Aux_Date = Replace(Aux_Date, " ", "")
        ' Input with no "/" is read as yyyymmdd, so "20230115" becomes "01/15/2023".
        If InStr(Aux_Date, "/") = 0 Then
            Aux_Date = Mid(Aux_Date, 5, 2) & "/" & Mid(Aux_Date, 7, 2) & "/" & Mid(Aux_Date, 1, 4)
        End If
        Aux_Date = Trim(Aux_Date)

        ' This fallback value survives whenever the Try block below throws.
        Aux_Result = DateAdd(DateInterval.Day, -30, Now())
        Try
            Dim Parts As Object = Split(Aux_Date, "/")
            Dim Month As Object = Parts(0)
            Dim Day As Object = Parts(1)
            Dim Year As Object = Parts(2)
            ' Spelling the month out, as in "January 15, 2023", keeps DateValue from applying the
            ' culture's own day/month order. MonthName and DateValue both use the current culture.
            ' Fewer than three parts, or a missing or out-of-range month, throws. For example,
            ' empty input becomes "//" and fails at MonthName.
            Aux_Result = DateValue(MonthName(Month) & " " & Day & ", " & Year)
        Catch
            Log_Error_Message("Convert_To_Local_Date: " & Get_Text("Unidentified problem") & ": " & Aux_Date, 3, 0)
        End Try

        Log_Message("Debug", "Convert_To_Local_Date: " & Aux_Result & " - " & Aux_Result.ToLongDateString)

        Log_Indent("-")

        Convert_To_Local_Date = Aux_Result

    End Function

    ''' <summary>
    ''' Formats a Date as zero-padded MM/DD/YYYY, the layout that Convert_To_Local_Date splits. For
    ''' example, 5 January 2023 gives "01/05/2023".
    ''' </summary>
    Public Function Convert_To_Central_Date(Aux_Date As Date) As String

        Dim Aux_Year As Object = Nothing
        Dim Aux_Month As Object = Nothing
        Dim Aux_Day As Object = Nothing
        Dim Aux_Result As String

        Log_Message("Debug", "Convert_To_Central_Date: " & Aux_Date.ToLongDateString)

        Log_Indent("+")

        ' This culture-formatted text is kept only if IsDate fails. IsDate returns True for a Date
        ' argument, so the padded form is what gets returned.
        Aux_Result = Aux_Date
        If IsDate(Aux_Date) Then
            Aux_Year = Aux_Date.Year
            Aux_Month = Aux_Date.Month
            Aux_Day = Aux_Date.Day
            Aux_Result = Strings.Right("00" & Aux_Month, 2) & "/" & Strings.Right("00" & Aux_Day, 2) & "/" & Strings.Right("0000" & Aux_Year, 4)
        End If

        Log_Message("Debug", "Convert_To_Central_Date: " & Aux_Result)

        Log_Indent("-")

        Convert_To_Central_Date = Aux_Result

    End Function

    Public Function Convert_To_Boolean(Aux_Value As String) As Boolean

        Dim Aux_Result As Boolean = False

        If Is_Empty(Aux_Value) Then
            Aux_Result = False
        Else
            ' The value is uppercased before the search, so True_String can match only in
            ' uppercase form. Any value that contains it anywhere counts as true, not only an
            ' exact match.
            Aux_Result = (InStr(UCase(Aux_Value), True_String) <> 0)
        End If

        Convert_To_Boolean = Aux_Result

    End Function

    ''' <summary>
    ''' Builds a date from month, day and year, then adds the time with DateAdd, so overflowing
    ''' parts roll forward. For example, (2023, 1, 31, 25, 0, 0) gives February 1, 2023 at 01:00:00.
    ''' The day and month must be valid themselves, since DateValue parses them.
    ''' </summary>
    Public Function Convert_To_Local_Date_Time(Aux_Year, Aux_Month, Aux_Day, Aux_Hour, Aux_Minutes, Aux_Seconds)

        Log_Message("Debug", "Convert_To_Local_Date_Time: " & Aux_Year & " - " & Aux_Month & " - " & Aux_Day & " - " & Aux_Hour & " - " & Aux_Minutes & " - " & Aux_Seconds)

        Log_Indent("+")

        Dim Aux_Result As Object = DateValue(MonthName(Aux_Month) & " " & Aux_Day & ", " & Aux_Year)

        Aux_Result = DateAdd(DateInterval.Hour, Aux_Hour, Aux_Result)
        Aux_Result = DateAdd(DateInterval.Minute, Aux_Minutes, Aux_Result)
        Aux_Result = DateAdd(DateInterval.Second, Aux_Seconds, Aux_Result)

        Log_Message("Debug", "Result: " & Aux_Result)

        Log_Indent("-")

        Convert_To_Local_Date_Time = Aux_Result

    End Function

    ''' <summary>
    ''' Returns a Long when CLng succeeds and otherwise the original value unchanged, so callers can
    ''' receive either type. CLng rounds fractions to the nearest whole number, with halves going to
    ''' even: "2.5" gives 2.
    ''' </summary>
    Public Function CLng_Aux(Aux_Value As Object)

        Dim Aux_Result As Object = Nothing

        Try
            Aux_Result = CLng(Aux_Value)
        Catch
            Aux_Result = Aux_Value
        End Try

        CLng_Aux = Aux_Result

    End Function

    Public Function Clean_Version(Aux_Value) As Object

        Dim Aux_Result As Object = Trim(CStr(Aux_Value))
        Dim Aux_Index, Aux_Final, Aux_Version, Aux_Part_Version

        If Is_Empty(Aux_Result) Then
            Aux_Result = "NotFound"
        Else
            ' Order matters here. Spaces go first so that "( x64 )" collapses to "(X64)", and that
            ' marker is removed before parentheses turn into dots. "R" also becomes a separator,
            ' so "10R2" reads as "10.2".
            Aux_Result = Trim(UCase(Aux_Result))
            Aux_Result = Replace(Aux_Result, " ", "")
            Aux_Result = Replace(Aux_Result, "(X64)", "")
            Aux_Result = Replace(Aux_Result, ",", ".")
            Aux_Result = Replace(Aux_Result, "(", ".")
            Aux_Result = Replace(Aux_Result, ")", ".")
            Aux_Result = Replace(Aux_Result, "R", ".")
            Aux_Result = Replace(Aux_Result, "_", ".")
            Aux_Result = Replace(Aux_Result, "-", ".")

            Aux_Final = ""
            ' Keeps only digits and dots, dropping any remaining letters such as "BETA".
            For Aux_Index = 1 To Len(Aux_Result)
                If InStr("0123456789.", Mid(Aux_Result, Aux_Index, 1)) <> 0 Then
                    Aux_Final = Aux_Final & Mid(Aux_Result, Aux_Index, 1)
                End If
            Next
            Aux_Result = Aux_Final

            Aux_Result = Aux_Result & ".0.0.0.0.0"
            Aux_Result = Replace(Aux_Result, "..", ".")

            If Not Is_Valid_Version(Aux_Result) Then
                Aux_Result = "NotFound"
            Else
                Try
                    Aux_Final = ""
                    Aux_Index = 0
                    ' CLng on each part strips leading zeros, and the loop stops after four parts.
                    ' If a part fails to convert, the Catch logs it and the untruncated padded
                    ' string is kept.
                    For Each Aux_Version In Split(Aux_Result, ".")
                        If Aux_Final <> "" Then Aux_Final = Aux_Final & "."
                        Aux_Part_Version = CLng(Aux_Version)
                        Aux_Part_Version = Aux_Part_Version.ToString
                        Aux_Final = Aux_Final & Aux_Part_Version
                        Aux_Index = Aux_Index + 1
                        If Aux_Index = 4 Then Exit For
                    Next
                    Aux_Result = Aux_Final
                Catch
                    Log_Error_Message("Error trying to clean version string: " & Aux_Value & " - " & Aux_Result, 0, 0)
                End Try
            End If

            Aux_Result = Trim(UCase(Aux_Result))
        End If

        Log_Message("Debug", "Clean_Version: " & Aux_Value & " - " & Aux_Result)

        Clean_Version = Aux_Result

    End Function

    ''' <summary>
    ''' Returns Aux_Contents, passed through Clean_List, minus entries listed under the key
    ''' Aux_Variable. Those entries come from section "AdminGroup_" &amp; License_AdminGroup in
    ''' AdminGroup_Contents and from section "AdminGroup_All" in All_Admingroups_Contents.
    ''' </summary>
    Public Function Remove_Group_Values(Aux_Variable As String, Aux_Contents As String, Aux_Separator As String) As String

        Dim Aux_Result As String = Clean_List(Aux_Contents, Aux_Separator)

        Dim Aux_Remove_Servers As Object
        Dim Aux_Remove_Computers As Object
        ' InStr is case-sensitive here. Only names containing "ToInstall" exactly, such as
        ' PackagesToInstall but not PackagesToReInstall, read two keys with "Servers" and
        ' "Computers" suffixes, joined by the separator.
        If InStr(Aux_Variable, "ToInstall") = 0 Then
            Aux_Remove_Servers = Get_License_Value(AdminGroup_Contents, "AdminGroup_" & License_AdminGroup, Aux_Variable)
            Aux_Remove_Computers = Get_License_Value(All_Admingroups_Contents, "AdminGroup_All", Aux_Variable)
        Else
            Aux_Remove_Servers = Get_License_Value(AdminGroup_Contents, "AdminGroup_" & License_AdminGroup, Aux_Variable & "Servers") & Aux_Separator &
                                 Get_License_Value(AdminGroup_Contents, "AdminGroup_" & License_AdminGroup, Aux_Variable & "Computers")

            Aux_Remove_Computers = Get_License_Value(All_Admingroups_Contents, "AdminGroup_All", Aux_Variable & "Servers") & Aux_Separator &
                                   Get_License_Value(All_Admingroups_Contents, "AdminGroup_All", Aux_Variable & "Computers")
        End If

        ' "Other" is all-or-nothing: any non-empty group-specific value clears the whole result.
        ' The all-groups value is not consulted for it.
        If UCase(Aux_Variable) = UCase("Other") Then

            If Aux_Remove_Servers <> "" Then Aux_Result = ""

            Log_Message("Normal", "Other Final : " & Aux_Result)

        Else

            ' Both sources are joined and passed through Clean_List, the same routine applied to
            ' the contents. Each resulting item is then handed to Manage_List with "Remove"
            ' against the result list.
            Dim Aux_Remove_List = Clean_List(Aux_Remove_Servers & Aux_Separator & Aux_Remove_Computers, Aux_Separator)

            Dim Aux_Item_To_Remove As Object
            For Each Aux_Item_To_Remove In Split_List(Aux_Remove_List, Aux_Separator)
                Manage_List("", Aux_Result, "Remove", Aux_Item_To_Remove)
            Next

        End If

        Remove_Group_Values = Aux_Result

    End Function

End Module
