' Shared helper routines for the main form, package version rules, semicolon lists, hardware
' detection, a registry setting and backup checks. Action_Buttons shows or hides five buttons on
' FormMain, depending on the license state and the caller's flag. Get_Package_Minimum_Version
' turns a free-text OS name into a short key and passes it to Get_Package_Minimum_Version_OS,
' which looks up package definitions from most to least specific. Is_Laptop builds on
' Computer_Chassis, which queries WMI. The remaining routines use registry reads and writes,
' logging and a backup helper.
Partial Module GlobalRoutines
    Public Sub Action_Buttons(ByVal Aux_Enable As Object)
        ' The logging calls are paired: Log_Indent("+") here and Log_Indent("-") at the end must
        ' stay balanced so later log lines keep the right indentation.
        Log_Message("Debug", "Action_Buttons: " & Aux_Enable)
        Log_Indent("+")

        ' The buttons appear only when the program is licensed and the caller passes True. Their
        ' captions are refreshed through Get_Text only on this path, so a hidden button keeps
        ' whatever caption it had before.
        If Is_Licensed And Aux_Enable Then
            FormMain.ButtonApplications.Text = Get_Text("Applications")
            FormMain.ButtonLicense.Text = Get_Text("License")
            FormMain.ButtonMyAccount.Text = Get_Text("My Account")
            FormMain.ButtonHistory.Text = Get_Text("History")
            FormMain.ButtonContact.Text = Get_Text("Contact Support")

            FormMain.ButtonApplications.Visible = True
            FormMain.ButtonLicense.Visible = True
            FormMain.ButtonMyAccount.Visible = True
            FormMain.ButtonHistory.Visible = True
            FormMain.ButtonContact.Visible = True
        Else
            FormMain.ButtonApplications.Visible = False
            FormMain.ButtonLicense.Visible = False
            FormMain.ButtonMyAccount.Visible = False
            FormMain.ButtonHistory.Visible = False
            FormMain.ButtonContact.Visible = False
        End If

        Log_Indent("-")
    End Sub

    Public Function Get_Package_Minimum_Version(ByVal Aux_OS_Version As Object, ByVal Aux_Product_Name As Object, ByVal Aux_Architecture As Object)
        ' The checks run in order and the first substring match wins, without regard to case, so
        ' the order decides ties. For example, "Windows Server 2008 R2" matches none of the
        ' desktop names and maps to "2008". Any text that matches nothing maps to "Dummy", whose
        ' keys are looked up like any other.
        If InStr(UCase(Aux_OS_Version), UCase("XP")) <> 0 Then
            Return Get_Package_Minimum_Version_OS(Aux_Product_Name, "XP", Aux_Architecture)
        ElseIf InStr(UCase(Aux_OS_Version), UCase("Vista")) <> 0 Then
            Return Get_Package_Minimum_Version_OS(Aux_Product_Name, "Vista", Aux_Architecture)
        ElseIf InStr(UCase(Aux_OS_Version), UCase("Windows 7")) <> 0 Then
            Return Get_Package_Minimum_Version_OS(Aux_Product_Name, "Windows7", Aux_Architecture)
        ElseIf InStr(UCase(Aux_OS_Version), UCase("Windows 8")) <> 0 Then
            Return Get_Package_Minimum_Version_OS(Aux_Product_Name, "Windows8", Aux_Architecture)
        ElseIf InStr(UCase(Aux_OS_Version), UCase("Windows 10")) <> 0 Then
            Return Get_Package_Minimum_Version_OS(Aux_Product_Name, "Windows10", Aux_Architecture)
        ElseIf InStr(UCase(Aux_OS_Version), UCase("2008")) <> 0 Then
            Return Get_Package_Minimum_Version_OS(Aux_Product_Name, "2008", Aux_Architecture)
        ElseIf InStr(UCase(Aux_OS_Version), UCase("2012")) <> 0 Then
            Return Get_Package_Minimum_Version_OS(Aux_Product_Name, "2012", Aux_Architecture)
        Else
            Return Get_Package_Minimum_Version_OS(Aux_Product_Name, "Dummy", Aux_Architecture)
        End If
    End Function

    Public Function Get_Package_Minimum_Version_OS(ByVal Aux_Product_Name As Object, ByVal Aux_OS As Object, ByVal Aux_Architecture As Object)
        ' Lookups go from most to least specific and stop at the first non-empty value. For a
        ' 64-bit architecture with OS key "Windows7", the order is Minimum_Version_Windows7_64,
        ' Minimum_Version_Windows7, Minimum_Version_64 and then Minimum_Version. The 64-bit keys
        ' are tried only when the architecture text contains "64".
        Get_Package_Minimum_Version_OS = ""

        If InStr(Aux_Architecture, "64") <> 0 Then
            If Get_Package_Minimum_Version_OS = "" Then
                Get_Package_Minimum_Version_OS = Get_Package_Definition_Value(Aux_Product_Name, "Minimum_Version_" & Aux_OS & "_64", "")
            End If
        End If
        If Get_Package_Minimum_Version_OS = "" Then
            Get_Package_Minimum_Version_OS = Get_Package_Definition_Value(Aux_Product_Name, "Minimum_Version_" & Aux_OS, "")
        End If

        If InStr(Aux_Architecture, "64") <> 0 Then
            If Get_Package_Minimum_Version_OS = "" Then
                Get_Package_Minimum_Version_OS = Get_Package_Definition_Value(Aux_Product_Name, "Minimum_Version_64", "")
            End If
        End If
        If Get_Package_Minimum_Version_OS = "" Then
            Get_Package_Minimum_Version_OS = Get_Package_Definition_Value(Aux_Product_Name, "Minimum_Version", "")
        End If

        ' Clean_Version is applied to whatever was found, including an empty result when no key is
        ' defined.
        Get_Package_Minimum_Version_OS = Clean_Version(Get_Package_Minimum_Version_OS)
    End Function

    Public Sub Manage_List(ByVal Aux_List_Name As Object, ByRef Aux_List As Object, ByVal Aux_Action As Object, ByVal Aux_Value As Object)
        ' Aux_Value is ByVal, so trimming it does not change the caller's value. Aux_List is ByRef
        ' and is updated in place.
        Aux_Value = Trim(Aux_Value)
        If Aux_Value <> "" Then
            ' Non-blank values shorter than three characters are logged as errors, and the list is
            ' left unchanged.
            If Len(Aux_Value) < 3 Then
                Log_Error_Message("Manage_List: Too short value added to list " & Aux_List_Name & " - " & Aux_Action & " - " & Aux_Value, 0, 0)
            Else
                ' "ADD" in any letter case appends the value without checking for an existing
                ' copy. Every other action is treated as a removal.
                If UCase(Aux_Action) = "ADD" Then
                    Aux_List = Aux_List & ";" & Aux_Value
                Else
                    ' Wrapping both the list and the value in semicolons ensures that only whole
                    ' entries match. For example, removing "abc" from "abc;abcd" turns
                    ' ";abc;abcd;" into ";abcd;", and "abcd" is not touched.
                    Aux_List = Replace(";" & Aux_List & ";", ";" & Aux_Value & ";", ";")
                End If
            End If
        End If
        ' Clean_List runs on every call, even when the value was blank or rejected.
        Aux_List = Clean_List(Aux_List, ";")
    End Sub

    Public Function Computer_Chassis()
        Computer_Chassis = "NotFound"
        Dim Aux_Chassis_Type
        Dim Aux_Item
        Dim Aux_Query As String
        Dim Aux_WMIService
        Dim Aux_Collection
        Try
            Aux_Query = "Select * from Win32_SystemEnclosure"
            Aux_WMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\cimv2")
            Aux_Collection = Aux_WMIService.ExecQuery(Aux_Query)
            ' Every item and every chassis type in it overwrites the result, so the last value in
            ' the enumeration wins. A code outside the listed cases resets the result to
            ' "NotFound".
            For Each Aux_Item In Aux_Collection
                For Each Aux_Chassis_Type In Aux_Item.ChassisTypes
                    Select Case Aux_Chassis_Type
                        Case 1 : Computer_Chassis = "Other"
                        Case 2 : Computer_Chassis = "NotFound"
                        Case 3 : Computer_Chassis = "Desktop"
                        Case 4 : Computer_Chassis = "LowProfileDesktop"
                        Case 5 : Computer_Chassis = "PizzaBox"
                        Case 6 : Computer_Chassis = "MiniTower"
                        Case 7 : Computer_Chassis = "Tower"
                        Case 8 : Computer_Chassis = "Portable"
                        Case 9 : Computer_Chassis = "Laptop"
                        Case 10 : Computer_Chassis = "Notebook"
                        Case 11 : Computer_Chassis = "Handheld"
                        Case 12 : Computer_Chassis = "DockingStation"
                        Case 13 : Computer_Chassis = "AllinOne"
                        Case 14 : Computer_Chassis = "SubNotebook"
                        Case 15 : Computer_Chassis = "SpaceSaving"
                        Case 16 : Computer_Chassis = "LunchBox"
                        Case 17 : Computer_Chassis = "MainSystemChassis"
                        Case 18 : Computer_Chassis = "ExpansionChassis"
                        Case 19 : Computer_Chassis = "SubChassis"
                        Case 20 : Computer_Chassis = "BusExpansionChassis"
                        Case 21 : Computer_Chassis = "PeripheralChassis"
                        Case 22 : Computer_Chassis = "StorageChassis"
                        Case 23 : Computer_Chassis = "RackMountChassis"
                        Case 24 : Computer_Chassis = "SealedCasePC"
                        Case Else : Computer_Chassis = "NotFound"
                    End Select
                Next
            Next
        Catch
            Log_Error_Message("WMI Problem identyfying computer chassis", 0, 0)
            Computer_Chassis = "NotFound"
        End Try
        Log_Message("Debug", "Computer_Chassis: " & Computer_Chassis)
    End Function

    Public Function Is_Laptop()
        ' Each call runs a new WMI query through Computer_Chassis. Only four chassis names count
        ' as a laptop, and any other result, including "NotFound", gives False.
        Dim Aux_Computer_Chassis = Computer_Chassis()
        Is_Laptop = Aux_Computer_Chassis = "Portable" Or Aux_Computer_Chassis = "Laptop" Or Aux_Computer_Chassis = "Notebook" Or Aux_Computer_Chassis = "SubNotebook"
        Log_Message("Debug", "Is_Laptop: " & Is_Laptop)
    End Function

    Public Sub Verify_AdminGroup_Change()
        ' The stored value sits under the 32-bit uninstall registry key, in the subkey named by
        ' System_Name.
        Dim Aux_Reg_Path As String = "HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\AdminGroup"
        ' When the stored value differs from License_AdminGroup, the old and new values are logged
        ' before the registry is overwritten. The registry is read again for the log, so the
        ' message shows the value from before the write.
        If Registry_Read(Aux_Reg_Path) <> License_AdminGroup Then
            Dim Aux_Type As String = "Normal"
            Dim Aux_Text As String = "Detected change in Admingroup. From "
            Log_Message(Aux_Type, Aux_Text & Registry_Read(Aux_Reg_Path) & " To " & License_AdminGroup)

            Registry_Write("HKEY_LOCAL_MACHINE", Registry_Uninstall_32 & "\" & System_Name, "AdminGroup", License_AdminGroup, "String")
        End If
    End Sub

    Public Sub Verify_Outlook_PST_Backup(ByVal Aux_Source_Folder As Object, ByVal Aux_Target_Folder As Object)
        Dim Aux_Backup As Object
        Dim Aux_Verification As Object

        Log_Message("Normal", "Verifying Outlook Backups")
        Log_Indent("+")

        ' The helper runs on the source folder with True and on the target folder with False. The
        ' backup counts as correct only when both calls return equal values.
        Aux_Backup = Verify_Outlook_PST_Backup_Aux(Aux_Source_Folder, True)
        Aux_Verification = Verify_Outlook_PST_Backup_Aux(Aux_Target_Folder, False)

        If Aux_Backup = Aux_Verification Then
            Log_Message("Normal", "Outlook PST files have been correctly backed up")
        Else
            Log_Error_Message("Outlook PST files have not been correctly backed up", 0, 0)
        End If

        Log_Indent("-")
    End Sub

End Module
