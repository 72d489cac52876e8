' Reads license settings from three text sources, logs them, and normalizes them in the
' module-level License_* fields. Combine_License_Value looks up one key in the computer's license
' contents, in the section for its admin group, and in the shared "AdminGroup_All" section. It
' then either takes the first non-empty value or joins all three. Log_License_Details writes the
' current field values as an indented tree. Validate_License_Values rewrites those fields in
' place: it fills defaults, canonicalizes enumerated values, trims backup settings, converts flags
' and prunes the package lists against each other.
Imports System.IO
Imports Microsoft.Win32

Partial Module GlobalRoutines


#Region "Combine_License_Value"

    ''' <summary>
    ''' Source priority is license, then admin group, then all groups. With license "", group "A;B"
    ''' and all "C", non-aggregate mode returns "A;B", while aggregate mode joins every source.
    ''' Either result goes through Clean_List with the same separator.
    ''' </summary>
    Function Combine_License_Value(ByVal Aux_Section As String, ByVal Aux_Name As String, ByVal Aux_Agregate As Boolean, ByVal Aux_Separator As String) As String


        ' These constants serve only as the Case labels for the Boolean Aux_Agregate below.
        Const True_Mode As Boolean = True
        Const False_Mode As Boolean = False

        Dim Aux_Result As String = ""

        ' The license contents are always read with the plain key, so PackagesToInstall is not
        ' split by machine type here.
        Dim Aux_License_Value = Get_License_Value(License_Contents, Aux_Section, Aux_Name)
        Dim Aux_AdminGroup_Value
        Dim Aux_All_Value
        If Aux_Name <> "PackagesToInstall" Then
            ' The group section name is built from License_AdminGroup, so "Home" becomes
            ' "AdminGroup_Home". A blank group would give "AdminGroup_", which is why
            ' Validate_License_Values defaults the group.
            Aux_AdminGroup_Value = Get_License_Value(AdminGroup_Contents, "AdminGroup_" & License_AdminGroup, Aux_Name)
            Aux_All_Value = Get_License_Value(All_Admingroups_Contents, "AdminGroup_All", Aux_Name)
        Else
            ' For PackagesToInstall, both group sources use a suffixed key:
            ' "PackagesToInstallServers" when Is_Server is true, otherwise
            ' "PackagesToInstallComputers".
            If Is_Server() Then
                Aux_AdminGroup_Value = Get_License_Value(AdminGroup_Contents, "AdminGroup_" & License_AdminGroup, Aux_Name & "Servers")
                Aux_All_Value = Get_License_Value(All_Admingroups_Contents, "AdminGroup_All", Aux_Name & "Servers")
            Else
                Aux_AdminGroup_Value = Get_License_Value(AdminGroup_Contents, "AdminGroup_" & License_AdminGroup, Aux_Name & "Computers")
                Aux_All_Value = Get_License_Value(All_Admingroups_Contents, "AdminGroup_All", Aux_Name & "Computers")
            End If
        End If

        Dim Aux_Counter
        Dim Aux_Details

        Select Case Aux_Agregate
            Case False_Mode ' Do not agregate values.

                'Assume values do not overlap.
                ' If values are found in more than one section, log a warning.
                Aux_Counter = 0
                Aux_Details = ""

                ' Each non-empty source adds one to the count and appends its value to the detail
                ' text. Overlap is only logged at Debug level and never stops the merge.
                If Not Is_Empty(Aux_License_Value) Then
                    Aux_Counter += 1
                    Aux_Details &= " - " & Aux_License_Value
                End If

                If Not Is_Empty(Aux_AdminGroup_Value) Then
                    Aux_Counter += 1
                    Aux_Details &= " - " & Aux_AdminGroup_Value
                End If

                If Not Is_Empty(Aux_All_Value) Then
                    Aux_Counter += 1
                    Aux_Details &= " - " & Aux_All_Value
                End If

                If Aux_Counter > 1 Then Log_Message("Debug", "Combine_License_Value: Overlapping values found in " & Aux_Name & " - " & Aux_Counter & Aux_Details)

                ' First value found wins

                Aux_Result = Aux_License_Value
                ' This is a fallback chain: the group value is used only when the license value is
                ' empty, and the all-groups value only when both are empty.
                If Is_Empty(Aux_Result) Then
                    Aux_Result = Aux_AdminGroup_Value
                    If Is_Empty(Aux_Result) Then
                        Aux_Result = Aux_All_Value
                    End If
                End If

            Case True_Mode ' Agregate values in order of priority
                ' Empty sources are still joined, so license "X", group "" and all "Y" with ";"
                ' give "X;;Y". Collapsing that is left to Clean_List.
                Aux_Result = Aux_License_Value & Aux_Separator & Aux_AdminGroup_Value & Aux_Separator & Aux_All_Value

        End Select

        Aux_Result = Clean_List(Aux_Result, Aux_Separator)

        Return Aux_Result

    End Function

#End Region

#Region "Log_License_Details"

    ''' <summary>
    ''' A true Aux_Mode logs at Normal level, and anything else logs at Debug. Every Log_Indent("+")
    ''' here has a matching Log_Indent("-"), so any new group must keep that pairing or the caller's
    ''' indentation drifts.
    ''' </summary>
    Sub Log_License_Details(ByVal Aux_Mode)

        Dim Aux_Level
        If Aux_Mode Then
            Aux_Level = "Normal"
        Else
            Aux_Level = "Debug"
        End If

        Log_Message(Aux_Level, "License contents")
        Log_Indent("+")

        Log_Message(Aux_Level, "License")
        Log_Indent("+")
        Log_Message(Aux_Level, "Affiliate: " & License_Affiliate)
        Log_Message(Aux_Level, "AffiliateEmail: " & License_Email)
        Log_Message(Aux_Level, "AdminGroup: " & License_AdminGroup)
        Log_Message(Aux_Level, "ComputerName: " & License_ComputerName)
        Log_Message(Aux_Level, "ComputerSerialNumber: " & License_ComputerSerialNumber)
        Log_Message(Aux_Level, "Subscriber: " & License_Subscriber)
        Log_Message(Aux_Level, "Email: " & License_Email)
        Log_Message(Aux_Level, "Phone: " & License_Phone)
        Log_Message(Aux_Level, "TimeStamp: " & License_Timestamp)
        Log_Message(Aux_Level, "Language: " & License_Language)
        Log_Message(Aux_Level, "SystemVersion: " & License_SystemFlavor)
        Log_Message(Aux_Level, "PurchaseDate: " & License_Purchase_Date)
        Log_Message(Aux_Level, "Expiration: " & License_Expiration)
        Log_Message(Aux_Level, "RequestUpdateConfirmation: " & License_RequestUpdateConfirmation)
        Log_Message(Aux_Level, "NotFrequentlyUsed: " & License_NotFrequentlyUsed)
        Log_Message(Aux_Level, "ReceiveEmailAlerts: " & License_ReceiveEmailAlerts)
        Log_Message(Aux_Level, "EnableWSUS: " & License_EnableWSUS)
        Log_Message(Aux_Level, "DNSProtection: " & License_DNSProtection)
        Log_Message(Aux_Level, "TerminateEnabled: " & License_TerminateEnabled)
        Log_Message(Aux_Level, "SilentMode: " & License_SilentMode)
        Log_Indent("-")

        Log_Message(Aux_Level, "Backup")
        Log_Indent("+")
        Log_Message(Aux_Level, "BackupSource: " & License_BackupSource)
        Log_Message(Aux_Level, "BackupTarget: " & License_BackupTarget)
        Log_Message(Aux_Level, "BackupsToKeep: " & License_BackupsToKeep)
        Log_Message(Aux_Level, "BackupAfterAction: " & License_BackupAfterAction)
        Log_Message(Aux_Level, "BackupSchedule: " & License_BackupSchedule)
        Log_Message(Aux_Level, "BackupWarning: " & License_BackupWarning)
        Log_Indent("-")

        ' The exact-case comparison relies on Validate_License_Values having already canonicalized
        ' the flavor. The Commands group is therefore hidden only for Production.
        If License_SystemFlavor <> "Production" Then

            Log_Message(Aux_Level, "Commands")
            Log_Indent("+")
            Log_Message(Aux_Level, "TasksToDelete: " & License_TasksToDelete)
            Log_Message(Aux_Level, "PackagesToRemove: " & License_PackagesToRemove)
            Log_Message(Aux_Level, "PackagesToReport: " & License_PackagesToReport)
            Log_Message(Aux_Level, "PackagesToInstall: " & License_PackagesToInstall)
            Log_Message(Aux_Level, "PackagesToReInstall: " & License_PackagesToReInstall)
            Log_Message(Aux_Level, "AutoStartUpServicesReviewExceptions: " & License_AutoStartUpServicesReviewExceptions)
            Log_Message(Aux_Level, "AutoStartUpServicesToSetManual: " & License_AutoStartUpServicesToSetManual)
            Log_Message(Aux_Level, "PackagesToIgnoreDuringInventory: " & License_PackagesToIgnoreDuringInventory)
            Log_Message(Aux_Level, "ShortcustToRemoveFromDesktop: " & License_ShortcutsToRemoveFromDesktop)
            Log_Message(Aux_Level, "NewInstallDetectionExceptions: " & License_NewInstallDetectionExceptions)
            Log_Message(Aux_Level, "IEAddOnsToDisable: " & License_IEAddOnsToDisable)
            Log_Message(Aux_Level, "FoldersToDelete: " & License_FoldersToDelete)
            Log_Message(Aux_Level, "FilesToDelete: " & License_FilesToDelete)
            Log_Message(Aux_Level, "Ping: " & License_Ping)
            Log_Message(Aux_Level, "PackagesToTrack: " & License_PackagesToTrack)
            Log_Indent("-")

        End If

        Log_Indent("-")

    End Sub

#End Region

#Region "Validate_License_Values"
    ''' <summary>
    ''' The section check is a case-insensitive substring search and runs only when license contents
    ''' exist. Each missing section is reported separately through Log_Error_Message.
    ''' </summary>
    Sub Validate_License_Values()

        ' Check to see if the license file contains valid definitions

        If License_Contents <> "" Then
            If InStr(UCase(License_Contents), UCase("[License]")) = 0 Then
                Log_Error_Message("Malformed License file. Missing section '[License]'", 0, 20)
            End If
            If InStr(UCase(License_Contents), UCase("[Backup]")) = 0 Then
                Log_Error_Message("Malformed License file. Missing section '[Backup]'", 0, 20)
            End If
            If InStr(UCase(License_Contents), UCase("[Commands]")) = 0 Then
                Log_Error_Message("Malformed License file. Missing section '[Commands]'", 0, 20)
            End If
        End If

        ' Assignments for old license files
        If License_Affiliate = "" Then License_Affiliate = "Main"
        ' A blank admin group becomes "Home", which Combine_License_Value then uses to build the
        ' section name.
        If License_AdminGroup = "" Then License_AdminGroup = "Home"
        If License_ComputerName = "" Then License_ComputerName = UCase(Trim(Computer_Name))
        If License_ComputerSerialNumber = "" Then License_ComputerSerialNumber = UCase(Trim(Computer_Serial_Number))
        ' The date 1/1/2000 reads the same under day-first or month-first settings, so this
        ' default does not depend on culture.
        If Is_Empty(License_Expiration) Then License_Expiration = CDate("1/1/2000")

        ' SystemFlavor takes values - Production | Beta | Alpha | (empty = Production)
        If UCase(License_SystemFlavor) = UCase("Alpha") Then License_SystemFlavor = "Alpha"
        ' These lines fix the case of the three known flavors, turning "beta" into "Beta". Blank
        ' or unknown values such as "gamma" fall back to "Production".
        If UCase(License_SystemFlavor) = UCase("Beta") Then License_SystemFlavor = "Beta"
        If UCase(License_SystemFlavor) = UCase("Production") Then License_SystemFlavor = "Production"
        If License_SystemFlavor = "" Then License_SystemFlavor = "Production"
        If License_SystemFlavor <> "Alpha" And License_SystemFlavor <> "Beta" And License_SystemFlavor <> "Production" Then License_SystemFlavor = "Production"

        ' Language takes only values - English | Spanish | (empty = OS_Language)
        If UCase(License_Language) <> UCase("English") And UCase(License_Language) <> UCase("Spanish") Then
            ' Only values that are neither English nor Spanish are replaced from the OS language.
            ' A valid value in another case, such as "english", passes the test and keeps its
            ' original casing.
            If Get_OS_Language() = "Spanish" Then
                License_Language = "Spanish"
            Else
                License_Language = "English"
            End If
        End If

        'Remove any trailing backslashes

        License_BackupSource = Trim(License_BackupSource)
        ' Only one trailing backslash is removed, so "D:\Data\\" becomes "D:\Data\" and a root
        ' "C:\" becomes "C:".
        If Right(License_BackupSource, 1) = "\" Then
            License_BackupSource = Left(License_BackupSource, Len(License_BackupSource) - 1)
        End If

        License_BackupTarget = Trim(License_BackupTarget)
        If Right(License_BackupTarget, 1) = "\" Then
            License_BackupTarget = Left(License_BackupTarget, Len(License_BackupTarget) - 1)
        End If

        ' Backup options are kept only when a source is set. Otherwise the dependent fields,
        ' including the target, are blanked.
        If Not Is_Empty(License_BackupSource) Then

            License_BackupWarning = Trim(License_BackupWarning)
            If Not Is_Empty(License_BackupWarning) Then
                ' A non-numeric warning falls back to "21". A numeric one goes through CInt, which
                ' rounds halves to even ("2.5" gives 2) and throws OverflowException beyond
                ' Integer range.
                If Not IsNumeric(License_BackupWarning) Then
                    License_BackupWarning = "21"
                Else
                    License_BackupWarning = CInt(License_BackupWarning)
                End If
            End If

            License_BackupsToKeep = Trim(License_BackupsToKeep)
            If Not Is_Empty(License_BackupsToKeep) Then
                ' Unlike the warning, a numeric BackupsToKeep is left as the trimmed string and
                ' not converted. Non-numeric text falls back to "5".
                If Not IsNumeric(License_BackupsToKeep) Then
                    License_BackupsToKeep = "5"
                End If
            End If

            License_BackupSchedule = Trim(License_BackupSchedule)
            ' A schedule consisting of only ":" is treated as no schedule.
            If License_BackupSchedule = ":" Then
                License_BackupSchedule = ""
            End If

            License_BackupAfterAction = Trim(License_BackupAfterAction)
            If Not Is_Empty(License_BackupAfterAction) Then
                ' The comparison is case-sensitive, so "shutdown" or any value other than the
                ' three exact names is cleared.
                If License_BackupAfterAction <> "Shutdown" And License_BackupAfterAction <> "Restart" And _
                    License_BackupAfterAction <> "DailyRestart" Then License_BackupAfterAction = ""
            End If
        Else
            License_BackupWarning = ""
            License_BackupsToKeep = ""
            License_BackupTarget = ""
            License_BackupSchedule = ""
            License_BackupAfterAction = ""
        End If

        ' Convert string values to booleans.

        License_EnableWSUS = Convert_To_Boolean(License_EnableWSUS)
        ' Each flag field is replaced by whatever Convert_To_Boolean returns for its current
        ' value.
        License_NotFrequentlyUsed = Convert_To_Boolean(License_NotFrequentlyUsed)
        License_ReceiveEmailAlerts = Convert_To_Boolean(License_ReceiveEmailAlerts)
        License_RequestUpdateConfirmation = Convert_To_Boolean(License_RequestUpdateConfirmation)
        License_SilentMode = Convert_To_Boolean(License_SilentMode)
        License_TerminateEnabled = Convert_To_Boolean(License_TerminateEnabled)

        Dim Aux_Item

        ' Every item in the remove list is passed with the Remove action against both the install
        ' and reinstall lists. Because this loop runs before the next one, the reinstall list is
        ' pruned by removals before its own items are taken out of the install list.
        For Each Aux_Item In Split_List(License_PackagesToRemove, ";")
            Manage_List("License_PackagesToInstall", License_PackagesToInstall, "Remove", Aux_Item)
            Manage_List("License_PackagesToReInstall", License_PackagesToReInstall, "Remove", Aux_Item)
        Next

        ' Items in the reinstall list are removed from the install list.
        For Each Aux_Item In Split_List(License_PackagesToReInstall, ";")
            Manage_List("License_PackagesToInstall", License_PackagesToInstall, "Remove", Aux_Item)
        Next

        ' Packages ignored during inventory are removed from both the install and reinstall lists.
        For Each Aux_Item In Split_List(License_PackagesToIgnoreDuringInventory, ";")
            Manage_List("License_PackagesToInstall", License_PackagesToInstall, "Remove", Aux_Item)
            Manage_List("License_PackagesToReInstall", License_PackagesToReInstall, "Remove", Aux_Item)
        Next

        ' Combine New_Install_Detection_Exceptions from this service and license
        Manage_List("New_Install_Detection_Exceptions", New_Install_Detection_Exceptions, "Add", License_NewInstallDetectionExceptions)

    End Sub

#End Region

End Module
