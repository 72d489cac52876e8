' Answers group-membership questions by expanding a WinNT group, recursively, into a ";"-joined
' list of Parent/Name entries, reads the date of the latest system restore point and the last boot
' time through WMI, and loads license settings from the registry with fallbacks. Is_Group_Member
' passes Enumerate_Group's flattened list to Is_On_List, and Computer_Up_Time derives seconds from
' Computer_Last_Boot. Initial_License_Values fills the module-level License_* fields. Most
' routines wrap their work in Log_Indent("+") and Log_Indent("-") so nested log lines are
' indented.
Option Strict Off
Option Explicit On

Imports System.Management

Partial Module GlobalRoutines
    ''' <summary>
    ''' Passes "" as the already-checked list, so each call expands the group from scratch.
    ''' Aux_Value is compared in Is_On_List's "Match" mode against entries built as Parent/Name,
    ''' such as "DOM/jane".
    ''' </summary>
    Public Function Is_Group_Member(ByVal Aux_Group_Name As Object, ByVal Aux_Value As Object) As Object

        Log_Message("Normal", "Is_Group_Member: " & Aux_Group_Name & " - " & Aux_Value)
        Log_Indent("+")

        Is_Group_Member = Is_On_List(Enumerate_Group(Aux_Group_Name, ""), Aux_Value, "Match")

        Log_Message("Normal", "Is_Group_Member: " & Is_Group_Member)
        Log_Indent("-")
    End Function

    Public Function Enumerate_Group(ByVal Aux_Group_Name As Object, ByRef Aux_Already_Checked As Object, Optional Aux_Verbose As Object = False) As Object

        Dim Aux_Temp_Result As Object : Aux_Temp_Result = ""
        Dim Temp_Member As Object
        Dim Aux_ADSI_Group As Object : Aux_ADSI_Group = ""
        Dim Temp_Member_Path As Object


        Aux_Group_Name = Replace(Trim(Aux_Group_Name), "\", "/")

        Log_Message("Normal", "Group: " & Aux_Group_Name)
        Log_Indent("+")

        Try
            ' An unknown or unreachable group makes GetObject throw. The error is swallowed and ""
            ' marks the group as not found, so the result is "".
            Aux_ADSI_Group = GetObject("WinNT://" & Aux_Group_Name & ",Group")
        Catch
            Aux_ADSI_Group = ""
        End Try

        If Not Is_Empty(Aux_ADSI_Group) Then
            For Each Temp_Member In Aux_ADSI_Group.Members
                Temp_Member_Path = Temp_Member.Parent

                ' Trims Parent only when it contains a "/" that is not its last character, keeping
                ' what Last_Part returns for the text after "/". The member then becomes that part
                ' plus "/Name".
                If InStr(StrReverse(Temp_Member_Path), "/") > 1 Then
                    Temp_Member_Path = Last_Part(Temp_Member_Path, "/")
                End If
                Temp_Member_Path = Temp_Member_Path & "/" & Temp_Member.Name
                If Temp_Member.Class = "Group" Then
                    ' Aux_Already_Checked is passed ByRef and grows across the whole recursion, so
                    ' a group nested in more than one place, or in a cycle, is expanded once. The
                    ' test is a case-insensitive match of a whole entry of the ";"-joined list.
                    If InStr(UCase(Aux_Already_Checked & ";"), UCase(";" & Temp_Member_Path & ";")) = 0 Then
                        Aux_Already_Checked = Aux_Already_Checked & ";" & Temp_Member_Path
                        ' The nested result already starts with ";", so it is appended as is.
                        Aux_Temp_Result = Aux_Temp_Result & Enumerate_Group(Temp_Member_Path, Aux_Already_Checked, Aux_Verbose)
                    End If
                Else
                    ' Each user entry gets a leading ";". For example, two users give
                    ' ";DOM/a;DOM/b".
                    Aux_Temp_Result = Aux_Temp_Result & ";" & Temp_Member_Path
                    If Aux_Verbose Then
                        Log_Message("Normal", Temp_Member_Path)
                    End If
                End If
                ' Lets the UI process messages during long enumerations of large or nested groups.
                System.Windows.Forms.Application.DoEvents()
            Next Temp_Member
        Else
            Log_Message("Debug", "Can not find group: WinNT://" & Aux_Group_Name)
        End If
        Log_Indent("-")

        Enumerate_Group = Aux_Temp_Result
    End Function

    Public Sub Create_System_Restore_Point(ByVal Aux_Force As Boolean)


    End Sub
    Public Function Review_System_Restore_Points(ByVal Aux_Verbose As Boolean) As Object

        Dim Temp_Restore_Point As Object

        If Not Is_Server() Then


            ' 1/1/2000 is returned if no restore point is found or the query fails.
            Review_System_Restore_Points = CDate("1/1/2000")


            If Aux_Verbose = True Then
                Call Log_Separator()
                Log_Message("Normal", "Reviewing restore points")
            End If
            Log_Indent("+")

            'Review restore points
            Try
                Dim Aux_WMIService As Object
                Dim Aux_Restore_Points As Object


                Aux_WMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & Computer_Name & "\root\default")
                ' The SystemRestore class lives in root\default, not root\cimv2.
                Aux_Restore_Points = Aux_WMIService.ExecQuery("Select * from SystemRestore")


                If Aux_Restore_Points.Count = 0 Then
                    Log_Message("Normal", "No system restore points found. Enable it running rstrui.exe")
                    If Aux_Verbose = True Then
                        Log_Message("Normal", "No restore points found")
                    End If
                Else

                    For Each Temp_Restore_Point In Aux_Restore_Points
                        If Aux_Verbose = True Then
                            ' CreationTime is a WMI datetime string starting yyyymmddHHMM. It is
                            ' shown here as yyyy/mm/dd HH:MM.
                            Log_Message("Normal", Temp_Restore_Point.Description & " - " & Temp_Restore_Point.RestorePointType & " - " & Left(Temp_Restore_Point.CreationTime, 4) & "/" & Mid(Temp_Restore_Point.CreationTime, 5, 2) & "/" & Mid(Temp_Restore_Point.CreationTime, 7, 2) & " " & Mid(Temp_Restore_Point.CreationTime, 9, 2) & ":" & Mid(Temp_Restore_Point.CreationTime, 11, 2))
                        End If
                        ' The value is overwritten on each pass, so the result is the date of the
                        ' last point enumerated, with the time dropped. For example, "20140315..."
                        ' becomes MonthName(3) & " 15, 2014", and DateValue turns that into a
                        ' date. Spelling out the month avoids depending on day/month order.
                        Review_System_Restore_Points = DateValue(MonthName(CInt(Mid(Temp_Restore_Point.CreationTime, 5, 2))) & " " & Mid(Temp_Restore_Point.CreationTime, 7, 2) & ", " & Left(Temp_Restore_Point.CreationTime, 4))
                    Next Temp_Restore_Point
                End If
            Catch
                ' On failure the function still returns the 1/1/2000 default.
                Log_Error_Message("Problem reviewing system restore points", 0, 0)
                Log_Error_Message("Problem reviewing system restore points: " & Error_Message(), 0, 0)
            End Try

            Log_Message("Normal", "Last system restore: " & Review_System_Restore_Points)
            Log_Indent("-")
        Else
            ' On servers no query is made and the current time is returned.
            Review_System_Restore_Points = Now()
        End If

    End Function
    Public Function Computer_Up_Time() As Object

        Log_Message("Debug", "Computer_Up_Time")

        Log_Indent("+")
        ' Uptime in seconds. If the boot time is unknown, the 1/1/1970 sentinel makes this the
        ' time elapsed since 1970.
        Computer_Up_Time = DateDiff("s", Computer_Last_Boot(), Now)
        Log_Message("Debug", "Computer_Up_Time: " & Format_Time(Computer_Up_Time))

        Log_Indent("-")
    End Function
    Public Function Computer_Last_Boot() As Object
        Dim Aux_WMIService As Object
        Dim Aux_OS_Items As Object
        Dim Aux_OS_Item As Object
        Dim Aux_LastBootUpTime As Object

        Log_Message("Debug", "Computer_Last_Boot")
        Log_Indent("+")

        ' 1/1/1970 is the "unknown" sentinel, tested again after the query.
        Computer_Last_Boot = CDate("1/1/1970")

        Try
            Aux_WMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & Computer_Name & "\root\cimv2")

            'DETERMINE OPERATING SYSTEM WMI LAST BOOTUP
            Aux_OS_Items = Aux_WMIService.ExecQuery("Select * from Win32_OperatingSystem")
            For Each Aux_OS_Item In Aux_OS_Items
                Aux_LastBootUpTime = Aux_OS_Item.LastBootUpTime
                Log_Message("Debug", "WMI LastBootTime: " & Aux_LastBootUpTime)
                ' LastBootUpTime has the form yyyymmddHHMMSS.ffffff followed by the UTC offset.
                ' Only the first six fields are passed to Convert_To_Local_Date_Time.
                Computer_Last_Boot = Convert_To_Local_Date_Time(Left(Aux_LastBootUpTime, 4), Mid(Aux_LastBootUpTime, 5, 2), Mid(Aux_LastBootUpTime, 7, 2), Mid(Aux_LastBootUpTime, 9, 2), Mid(Aux_LastBootUpTime, 11, 2), Mid(Aux_LastBootUpTime, 13, 2))
                Log_Message("Debug", "Processed boot : " & Computer_Last_Boot)
            Next
        Catch
            ' The sentinel is restored, because a partial loop may already have set a value.
            Computer_Last_Boot = CDate("1/1/1970")
        End Try

        If Computer_Last_Boot = CDate("1/1/1970") Then
            Log_Message("Normal", "Can not find computer last boot")
        End If

        Log_Message("Debug", "Computer_Last_Boot: " & Computer_Last_Boot)

        Log_Indent("-")

    End Function
    Public Sub Initial_License_Values()
        Dim Temp_Registry_Path As String

        Log_Message("Normal", "Initial license values")
        Log_Indent("+")

        License_SystemFlavor = ""
        License_AdminGroup = ""
        License_Affiliate = ""

        ' AdminGroup and SystemFlavor are read as values under this system's key in the 32-bit
        ' uninstall registry area.
        Temp_Registry_Path = "HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\AdminGroup"
        License_AdminGroup = Registry_Read(Temp_Registry_Path)

        Temp_Registry_Path = "HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\SystemFlavor"
        License_SystemFlavor = Registry_Read(Temp_Registry_Path)

        'GET DATA FROM LAST PROCESS REGISTRY ON APRIL 2014
        If Is_Empty(License_AdminGroup) Or Is_Empty(License_SystemFlavor) Then
            ' If either registry value is empty, both are re-read from the old process log,
            ' replacing even a value that was found.
            If Old_Process_Log_Contents <> "" Then
                License_SystemFlavor = Get_INI_Value(Old_Process_Log_Contents, "", "System Flavor", ":")
                License_AdminGroup = Get_INI_Value(Old_Process_Log_Contents, "", "Admin Group", ":")
            End If
        End If

        If Old_Process_Log_Contents <> "" Then
            ' Affiliate is read only from the old process log, never from the registry.
            License_Affiliate = Get_INI_Value(Old_Process_Log_Contents, "", "Affiliate", ":")
        End If

        ' Any setting still empty falls back to a fixed default: Production, Home or Main.
        If License_SystemFlavor = "" Then
            License_SystemFlavor = "Production"
        End If
        If License_AdminGroup = "" Then
            License_AdminGroup = "Home"
        End If
        If License_Affiliate = "" Then
            License_Affiliate = "Main"
        End If

        Disable_Debug_Messages(False)

        Log_Message("Normal", "SystemVersion: " & License_SystemFlavor)
        Log_Message("Normal", "AdminGroup: " & License_AdminGroup)
        Log_Message("Normal", "Affiliate: " & License_Affiliate)

        Log_Indent("-")
    End Sub
End Module
