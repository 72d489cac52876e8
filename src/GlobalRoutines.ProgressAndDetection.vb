' Collects the operating system description into shared globals, advances the active progress bar
' while mirroring its state to the notify icon, and flags items that did not appear in an earlier
' process log. All three routines read GlobalVariables state set elsewhere, such as the computer
' name, architecture, license timestamp and old log contents, so that state must be filled before
' they are called. The version routine reads the service pack from the registry only when the WMI
' query throws.
Partial Module GlobalRoutines
        Public Sub Capture_OS_Version()
            Log_Message("Debug", "Identifying OS version")
            Log_Indent("+")

            '-------------------------------------------------------------
            ' GET OS VERSION FROM WMI
            '-------------------------------------------------------------
            GlobalVariables.OS_Version = ""
            GlobalVariables.OS_SP_Level = ""
            GlobalVariables.OS_Version_Number = ""
            Try
                ' Each returned operating system row overwrites the three values, so the last row
                ' wins; a WMI failure jumps to the Catch with whatever values were already set.
                For Each objItem In GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & GlobalVariables.Computer_Name & "\root\cimv2").ExecQuery("Select * from Win32_OperatingSystem")
                    GlobalVariables.OS_Version = Trim(objItem.Caption)
                    GlobalVariables.OS_Version_Number = objItem.Version
                    GlobalVariables.OS_SP_Level = Trim(objItem.CSDVersion)
                Next
            Catch
                'READ FROM REGISTRY
                Dim Aux_Registry_Key As String
                ' Only the service pack level has a fallback source; caption and version number
                ' stay as they were.
                Aux_Registry_Key = "HKEY_LOCAL_MACHINE\" & GlobalVariables.Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\CSDVersion"

                GlobalVariables.OS_SP_Level = Registry_Read(Aux_Registry_Key)

            End Try

            ' An empty level from either source becomes "NoSP", so later text never carries a
            ' blank service pack.
            If Is_Empty(GlobalVariables.OS_SP_Level) Then
                GlobalVariables.OS_SP_Level = "NoSP"
            End If

            ' A caption containing "Windows 8.1" is reported as Service Pack 1; plain Windows 8
            ' keeps the level already read.
            If InStr(UCase(GlobalVariables.OS_Version), UCase("Windows 8")) Then
                If InStr(UCase(GlobalVariables.OS_Version), UCase("Windows 8.1")) Then
                    GlobalVariables.OS_SP_Level = "Service Pack 1"
                End If
            End If
            GlobalVariables.OS_Version = Trim(GlobalVariables.OS_Version)


            ' Any architecture other than exactly "x86", including an empty one, appends " (x64)"
            ' to the caption.
            If GlobalVariables.OS_Architecture <> "x86" Then
                GlobalVariables.OS_Version = GlobalVariables.OS_Version & " (x64)"
            End If

            Log_Indent("-")
        End Sub

        Public Sub Advance_ProgressBar(ByVal Aux_Step)

            Dim Aux_Progress_Bar
            Dim Aux_Current_Message As Object = ""
            Dim Aux_Current_Progress As Object = 0

            ' Any failure, such as a missing bar or label, is ignored, so progress reporting never
            ' stops the caller.
            Try
                Aux_Progress_Bar = Get_Current_ProgressBar(GlobalVariables.Current_ProgressBar)

                Aux_Current_Message = Get_Current_ProgressBar_Label(GlobalVariables.Current_ProgressBar).Text

                ' The parameter is reused as the loop counter, so a step of 3 calls PerformStep
                ' three times, and zero or a negative step calls it none.
                For Aux_Step = Aux_Step To 1 Step -1
                    Aux_Progress_Bar.PerformStep() 'increase progress bar by 1
                Next

                Aux_Current_Progress = Aux_Progress_Bar.Value

                Set_NotifyIcon_Text(Aux_Current_Message, Aux_Current_Progress)

            Catch
                'nothing here - simply continue skipping progress bar
            End Try
        End Sub


        Public Sub Is_Newly_Detected(ByVal Aux_Value, ByVal Aux_Message, ByVal Aux_Section, ByVal Aux_Report)
            ' Debug messages stay suppressed for the whole check and are turned back on at the
            ' end.
            Disable_Debug_Messages(True)
            Aux_Value = Trim(Clean_String(Aux_Value))

            If GlobalVariables.Is_Licensed Then

                ' Reporting needs a licensed run more than three days after the license timestamp,
                ' a value not on the exception list, and an old log from the same system version
                ' that mentions the section.
                If DateDiff("d", GlobalVariables.License_Timestamp, Now) > 3 Then

                    If Not Is_On_List(GlobalVariables.New_Install_Detection_Exceptions, Aux_Value, "<>") Then

                        If InStr(GlobalVariables.Old_Process_Log_Contents, "System Version: " & GlobalVariables.System_Version) Then

                            If InStr(UCase(GlobalVariables.Old_Process_Log_Contents), UCase(Aux_Section)) Then
                                'If is cached, there is something missing

                                If InStr(UCase(GlobalVariables.Old_Process_Log_Contents), UCase(Aux_Value)) = 0 Then
                                    'If not on last verified install, it is newly detected

                                    GlobalVariables.Total_New_Detections = GlobalVariables.Total_New_Detections + 1
                                    ' The counter keeps growing past the limit, so only the first
                                    ' nine new detections are logged.
                                    If GlobalVariables.Total_New_Detections < 10 Then

                                        Log_Error_Message(Aux_Message, 0, 2)
                                        ' An empty report name logs the detection without adding
                                        ' it to a report.
                                        If Aux_Report <> "" Then
                                            Add_Package_To_Report(Aux_Report, Aux_Message)
                                        End If

                                    Else
                                        Log_Message("Normal", "Limit reached. Skipping request to report new detection")
                                    End If

                                End If

                            End If

                        End If
                    End If

                End If

            End If
            Disable_Debug_Messages(False)
        End Sub


End Module
