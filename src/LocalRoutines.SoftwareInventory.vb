' Builds the software inventory as an array of tab-separated "SoftInv:" lines, and can also log it
' and raise upgrade and new-program alerts. Software_Inventory starts the shared
' Installed_Packages array with an OS line and any IE add-on entries. It then calls
' Software_Inventory_Aux for the machine Uninstall key, for the 32-bit machine key when the
' architecture contains "64", and for the current-user key. Each Aux call adds one line per
' accepted subkey, starting at the array's last index. The caller then sorts the array, logs it
' and joins it with "|" into Installed_Packages_Contents.
Partial Module LocalRoutines

    '*****************************************************************************
    '*
    '*   Name:           Software_Inventory()
    '*
    '*   Description:    This section reports the current software inventory.
    '*
    '*****************************************************************************
    Public Sub Software_Inventory(Aux_Log_Results_And_Send_Alerts As Boolean)
        If Aux_Log_Results_And_Send_Alerts = True Then Log_Separator()
        Detail_Feedback(Get_Text("Software Inventory"))
        Log_Indent("+")
        ' Debug output is suppressed for the whole scan and turned back on just before the
        ' progress bar advances.
        Disable_Debug_Messages(True)

        'Reset results
        'These entries must be present on all PCs:
        ReDim Installed_Packages(1)
        ' Index 1 is left empty as a spare slot, and Software_Inventory_Aux fills that slot first.
        ' The OS line uses the same seven tab-separated fields as package lines, with N/A for the
        ' key and display name and False for both flags.
        Installed_Packages(0) = "SoftInv:" & vbTab & "OS: " & OS_Version & vbTab & OS_Version_Number & vbTab & "N/A" & vbTab & "N/A" & vbTab & "False" & vbTab & "False"

        If IsArray(Installed_IE_Addons) Then
            ' The add-ons are merged by joining both arrays with the ";|;" marker and splitting
            ' the result back into one array. The ReDim that follows adds back an empty trailing
            ' slot for Software_Inventory_Aux to fill.
            Installed_Packages = Split_List(Join(Installed_Packages, ";|;") & ";|;" & Join(Installed_IE_Addons, ";|;"), ";|;")
            ReDim Preserve Installed_Packages(UBound(Installed_Packages) + 1)
        End If

        'Search Uninstall registry keys: Current OS and Active User and current user
        Software_Inventory_Aux("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_Current, Aux_Log_Results_And_Send_Alerts)
        ' The 32-bit Uninstall key is read only when OS_Architecture contains "64"; otherwise only
        ' the machine key and the user key are scanned.
        If InStr(OS_Architecture, "64") <> 0 Then Software_Inventory_Aux("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32, Aux_Log_Results_And_Send_Alerts)
        Software_Inventory_Aux("HKEY_CURRENT_USER\" & Registry_Uninstall_Current, Aux_Log_Results_And_Send_Alerts)

        ' After sorting, the empty spare slots sit ahead of the package lines, so the logging loop
        ' below skips empty entries.
        Array.Sort(Installed_Packages)
        If Aux_Log_Results_And_Send_Alerts = True Then
            For i = 0 To UBound(Installed_Packages)
                If Installed_Packages(i) <> "" Then Log_Message("Normal", Installed_Packages(i))
            Next i
            ' The reported count is UBound, not a count of non-empty lines. For example, the OS
            ' line plus three packages plus the trailing spare slot gives UBound 4, and the OS
            ' line is counted.
            If UBound(Installed_Packages) > 0 Then Log_Message("Normal", "Packages found: " & UBound(Installed_Packages))
        End If

        ' The sorted lines are stored as one "|"-separated string, and any empty slots are
        ' included.
        Installed_Packages_Contents = Join(Installed_Packages, "|")

        Disable_Debug_Messages(False)
        Advance_ProgressBar(1)
        Log_Indent("-")
    End Sub


    '*****************************************************************************
    '*
    '*   Name:           Software_Inventory_Aux(Aux_Uninstall_Key, Aux_Send_EndUser_Alerts)
    '*
    '*   Parameters:     (1) Aux_Uninstall_Key
    '*                   (2) Aux_Send_EndUser_Alerts
    '
    '*   Description:    This routine builds a list of packages listed on the uninstall section
    '*                   of the registry.
    '*
    '*****************************************************************************
    Public Sub Software_Inventory_Aux(ByVal Aux_Uninstall_Key As String, ByVal Aux_Send_EndUser_Alerts As Boolean)
        'In the Windows registry, each software application is listed as a separate subkey of a key named something like this:
        'HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall
        '>>> Note: QFEs will not be included in this list, that's why we need to "Add_QFEs_To_Inventory()"
        '*******************************************************************************************************************
        Dim j, DisplayName_Found, Package_Line, Selected_Package_Name, Registration_Exceptions, Selected_Version, Package_On_Exception_List, Version_Found, Package_Tracking
        Dim Other_Names, Minimum_Required_Version, Ignore_Version_Change, OS_Exception, Selected_Version_Parts, Package_Inventory_Line
        Log_Message("Debug", "Analyzing key: " & Aux_Uninstall_Key)
        Log_Indent("+")
        ' j points at the trailing empty slot left by the caller or by an earlier call, so the
        ' first accepted package overwrites that slot instead of leaving a gap.
        If Is_Empty(Installed_Packages) Then j = 0 Else j = UBound(Installed_Packages)
        For Each sSubKey In Enumerate_Registry("Subkeys", Aux_Uninstall_Key)
            ' Every per-package variable is reset here because they are declared once outside the
            ' loop and would otherwise keep the previous subkey's values.
            DisplayName_Found = ""
            Package_Line = ""
            Selected_Package_Name = ""
            Registration_Exceptions = ""
            Selected_Version = "N/A"
            Package_On_Exception_List = False
            Version_Found = False
            Package_Tracking = ""
            '>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>
            '##### To get the version use this format under HKEY_LOCAL_MACHINE #####
            DisplayName_Found = Get_Key_Display_Name(Aux_Uninstall_Key, sSubKey)
            Log_Message("Debug", DisplayName_Found)
            ' This indent is undone at the end of every iteration, including for excluded subkeys,
            ' so the log depth stays balanced.
            Log_Indent("+")

            'Entries to exclude (empty names, updates and GUID-like names)
            Package_On_Exception_List = Package_On_Exception_List _
                    Or DisplayName_Found = "" _
                    Or DisplayName_Found = "NotFound" _
                    Or Left(DisplayName_Found, 2) = "KB" _
                    Or Left(DisplayName_Found, 2) = "WT" _
                    Or (InStr(DisplayName_Found, "{") <> 0 And InStr(DisplayName_Found, "}") <> 0)
            'Plugins to Exclude
            If Not Package_On_Exception_List Then Package_On_Exception_List = Package_On_Exception_List Or _
                    Is_On_List(License_PackagesToIgnoreDuringInventory, DisplayName_Found, "<>")

            ' Entries are excluded when the name is empty or "NotFound", begins with "KB" or "WT",
            ' contains both braces, or is on License_PackagesToIgnoreDuringInventory. Excluded
            ' entries get no inventory line.
            If Not Package_On_Exception_List Then
                Package_Line = DisplayName_Found
                'Get Package Registered Name
                For i = 0 To UBound(Supported_Package_Other_Names)
                    ' Supported_Package_Names is indexed with the bounds of
                    ' Supported_Package_Other_Names, so the two arrays must line up. The display
                    ' name is matched against the canonical name and its alternatives, joined with
                    ' ";".
                    Selected_Package_Name = Supported_Package_Names(i) & ";" & Supported_Package_Other_Names(i)
                    If Is_On_List(Selected_Package_Name, DisplayName_Found, "<>") Then
                        Registration_Exceptions = Get_Package_Definition_Value(Supported_Package_Names(i), "Registration_Exceptions", "")
                        ' A match found in the package's Registration_Exceptions keeps the raw
                        ' display name and leaves Version_Found False, so the entry is handled
                        ' like an unrecognised program.
                        If Is_Exception(DisplayName_Found, sSubKey, Registration_Exceptions, "Match") = False Then
                            Package_Line = Supported_Package_Names(i)
                            Version_Found = True
                        End If
                        ' The search stops at the first matching entry even when the exception
                        ' applied, so no later supported package can claim this name.
                        Exit For
                    End If
                Next i
            End If


            'Get Package Versions
            If Not Package_On_Exception_List Then
                ' The program's own entry takes its version from System_Version instead of the
                ' registry, and it skips the minimum-version checks below.
                If Package_Line = System_Name Then
                    Selected_Version = System_Version
                Else
                    Other_Names = Get_Package_Definition_Value(Package_Line, "Other_Registration_Names", "")
                    ' The lookup receives the package's Other_Registration_Names and the full path
                    ' of this subkey, and Clean_Version then normalises the result.
                    Selected_Version = Get_Registered_Version(Package_Line, Other_Names, Aux_Uninstall_Key & "\" & sSubKey, Version_Found)
                    Selected_Version = Clean_Version(Selected_Version)
                End If
                'Add attention to list
                If Package_Line <> System_Name Then
                    If Version_Found = True Then
                        Minimum_Required_Version = Get_Package_Minimum_Version(OS_Version, Package_Line, OS_Architecture)
                        Ignore_Version_Change = Convert_To_Boolean(Get_Package_Definition_Value(Package_Line, "Ignore_Version_Change", ""))
                        ' This exact version string turns off the minimum-version check for the
                        ' package.
                        If Selected_Version = "99999.99999.99999.99999" Then Ignore_Version_Change = True
                        OS_Exception = Get_Package_Definition_Value(Package_Line, "OS_Exceptions", "")
                        ' OS_Exceptions is matched against OS_Version in "Partial" mode, so an OS
                        ' listed there skips the check.
                        If Not Ignore_Version_Change And Not Is_On_List(OS_Exception, OS_Version, "Partial") Then
                            ' Version alerts are raised only when the caller asked for them and
                            ' Auxiliary_Tasks_To_Delete is empty.
                            If Aux_Send_EndUser_Alerts = True And Is_Empty(Auxiliary_Tasks_To_Delete) Then
                                If Is_Lower_Version(Selected_Version, Minimum_Required_Version) = True Then
                                    ' A lower version is not acted on when the current process log
                                    ' already contains the postponement message.
                                    If InStr(Current_Process_Log_Contents, "Postponing updgrade on corporations for 2 days from release") = 0 Then
                                        Log_Error_Message("Requesting reinstall: " & Package_Line & " - " & Selected_Version & " - " & Minimum_Required_Version & " - Older version", 0, 0)
                                        ' The package is queued for reinstall and also added to
                                        ' the report.
                                        Manage_List("License_PackagesToReInstall", License_PackagesToReInstall, "Add", Package_Line)
                                        Add_Package_To_Report(Package_Line, "Old version: " & Package_Line & " - " & Selected_Version & " - " & Minimum_Required_Version)
                                    End If
                                ElseIf Selected_Version <> Minimum_Required_Version Then
                                    ' A version that is not lower but still differs from the
                                    ' minimum, such as a newer one, is only reported as unverified
                                    ' and is not queued.
                                    Add_Package_To_Report(Package_Line, "Package version not verified: " & Package_Line & " - " & Selected_Version & " - " & Minimum_Required_Version)
                                End If
                            End If
                        End If
                    End If
                End If

                If Version_Found = False Then
                    'Detects Standalone version under standard uninstall entry
                    Selected_Version_Parts = Version_Parts(Selected_Version)
                    If Not Is_Empty(Selected_Version) Then
                        If InStr(Package_Line, Selected_Version) <> 0 Then
                            Package_Line = Left(Package_Line, InStr(Package_Line, Selected_Version) - 1)
                        End If
                        If InStr(Package_Line, Selected_Version_Parts(0) & "." & Selected_Version_Parts(1) & "." & Selected_Version_Parts(2)) <> 0 Then
                            Package_Line = Left(Package_Line, InStr(Package_Line, Selected_Version_Parts(0) & "." & Selected_Version_Parts(1) & "." & Selected_Version_Parts(2)) - 1)
                        End If
                        If InStr(Package_Line, Selected_Version_Parts(0) & "." & Selected_Version_Parts(1)) <> 0 Then
                            Package_Line = Left(Package_Line, InStr(Package_Line, Selected_Version_Parts(0) & "." & Selected_Version_Parts(1)) - 1)
                        End If
                    End If

                    'Clean additional characters
                    Package_Line = Replace(Package_Line, Selected_Version, "")
                    ' Leftover empty brackets and " v " markers are removed before trimming.
                    Package_Line = Replace(Package_Line, "()", "")
                    Package_Line = Replace(Package_Line, " v ", "")
                    Package_Line = Trim(Package_Line)
                    ' The word "Error" in these three casings becomes "Err0r", so inventory lines
                    ' do not carry it in those forms.
                    Package_Line = Replace(Package_Line, "Error", "Err0r")
                    Package_Line = Replace(Package_Line, "ERROR", "Err0r")
                    Package_Line = Replace(Package_Line, "error", "Err0r")
                    Package_Line = Trim(Package_Line)
                End If

                'Track packages/plugins
                Package_Tracking = Is_On_List(License_PackagesToTrack, Package_Line, "<>")

                'Add to list of installed packages
                ReDim Preserve Installed_Packages(j + 1)
                ' The seven fields are: the marker, the name, the version, the full registry path,
                ' the raw display name, whether the package was recognised, and whether it is
                ' tracked.
                Package_Inventory_Line = "SoftInv:" & vbTab & Package_Line & vbTab &
                    Selected_Version & vbTab &
                    Aux_Uninstall_Key & "\" & sSubKey & vbTab &
                    DisplayName_Found & vbTab &
                    Version_Found & vbTab &
                    Package_Tracking
                ' Writing at j after growing the array to j+1 leaves index j+1 empty, which keeps
                ' a spare slot for the next key's call.
                Installed_Packages(j) = Package_Inventory_Line
                j = j + 1
                'Report new package detected
                If Not Version_Found And Aux_Send_EndUser_Alerts = True Then _
                Is_Newly_Detected("SoftInv:" & vbTab & Package_Line, Get_Text("New program detected") & ": " & Package_Line & " - " & Selected_Version & " - " & DisplayName_Found, "Software Inventory", DisplayName_Found)
            End If
            Log_Indent("-")
        Next
        ' This closes the indent opened when the key's analysis started.
        Log_Indent("-")
    End Sub

End Module
