' Helpers shared across the program: starting an external process and normalizing its exit code,
' turning version strings into four numbers, converting byte counts to and from unit strings,
' querying Windows services through WMI, deleting entries from user and common shell folders, and
' mapping a bar number to FormMain progress controls. Launch_External_Command and
' Delete_From_System_Folder wrap their work between Log_Indent("+") and Log_Indent("-"), so both
' must reach the closing call to keep log indentation balanced. Format_Size and Size_Bytes share
' the Aux_Kb to Aux_Tb unit constants and convert in opposite directions, apart from one-decimal
' rounding.
Partial Module GlobalRoutines

    ''' <summary>
    ''' Returns the process exit code after normalization, 0 when not waiting, or 99 when the
    ''' process cannot be started. Aux_No_Log keeps the command line out of the log, for example
    ''' when the arguments must not be recorded.
    ''' </summary>
    Function Launch_External_Command(ByVal Aux_Command As String, ByVal Aux_Arguments As String, ByVal Aux_Hidden As Boolean, ByVal Aux_Wait As Boolean, ByVal Aux_No_Log As Boolean)
        Dim Aux_File, ReturnCode

        Aux_File = ""
        ReturnCode = ""

        ' With no separate arguments, a combined command line is split by keeping four characters
        ' after the first dot as the file part. For "app.exe" -x in quotes, the dot is at position
        ' 5, so Left takes 9 characters, the arguments become " -x", and the quotes are stripped
        ' to leave app.exe.
        If Is_Empty(Aux_Arguments) And InStr(Aux_Command, ".") <> 0 Then
            Aux_File = Aux_Command
            Aux_File = Left(Aux_File, InStr(Aux_File, ".") + 4)
            Aux_Arguments = Replace(Aux_Command, Aux_File, "")
            Aux_Command = Replace(Aux_File, Chr(34), "")
        End If

        If Aux_No_Log Then
            Log_Message("Normal", "Launching external command")
        Else
            Log_Message("Normal", "Launching external command: " & Aux_Command & " " & Aux_Arguments)
        End If
        Log_Indent("+")

        'TSPREADD-1707
        If InStr(UCase(Aux_Arguments), UCase("/FO TABLE")) Then
            ' Rewrites the table output switch only on an OS version below 6.0 where that program
            ' folder exists, so the argument matches what the tool accepts on such systems.
            If Is_Lower_Version(OS_Version_Number, "6.0") And Folder_Exists("C:\Archivos de programa") Then Aux_Arguments = Replace(Aux_Arguments, "/FO TABLE", "/FO TABLA")
        End If

        Dim RunMaximized = False 'TSPREADD-1532
        ' @Maximized@ is a marker inside the arguments, not a real argument, so it is removed
        ' before the process sees it.
        If InStr(Aux_Arguments, "@Maximized@") Then
            RunMaximized = True
            Aux_Arguments = Replace(Aux_Arguments, "@Maximized@", "")
        End If

        Try
            Dim oProc As New System.Diagnostics.Process()

            oProc.StartInfo.FileName = Aux_Command
            oProc.StartInfo.Arguments = Aux_Arguments

            ' Hidden takes priority over the maximized marker, and the default for a visible
            ' window is minimized.
            If Aux_Hidden Then
                oProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                oProc.StartInfo.CreateNoWindow = True

            ElseIf RunMaximized Then
                'TSPREADD-1532
                oProc.StartInfo.WindowStyle = ProcessWindowStyle.Maximized
            Else
                oProc.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            End If

            oProc.Start()

            oProc.StartInfo.WindowStyle = ProcessWindowStyle.Minimized

            ' An exit code can only be read after waiting, so a process that is not awaited is
            ' reported as 0.
            If Aux_Wait Then
                oProc.WaitForExit()
                ReturnCode = oProc.ExitCode
            Else
                ReturnCode = 0
            End If
            oProc.Dispose()

        Catch
            ' Any failure to create or start the process lands here and is mapped to 99, which the
            ' normalization below leaves unchanged.
            Log_Error_Message("Problem running external command: " & Aux_Command & " - " & Error_Message, 0, 0)
            ReturnCode = 99

        End Try

        ' Exit codes 1 and -1, RoboCopy's success codes (below 8) and MsiExec's success with
        ' reboot (3010 and 1641) are reported as 0. The 99 from a failed start is kept.
        If ReturnCode = 1 Or ReturnCode = -1 Or (InStr(UCase(Aux_Command), UCase("RoboCopy")) <> 0 And ReturnCode < 8) Or (InStr(UCase(Aux_Command), UCase("MsiExec")) <> 0 And (ReturnCode = 3010 Or ReturnCode = 1641)) Then
            ReturnCode = 0
        End If

        Log_Message("Debug", "Command completed: " & ReturnCode)

        Log_Indent("-")

        Launch_External_Command = ReturnCode

    End Function

    ''' <summary>
    ''' Returns five slots: four numeric parts and a trailing empty one, with missing or non-numeric
    ''' parts set to 0. An empty input is passed back unchanged instead of as an array.
    ''' </summary>
    Function Version_Parts(ByVal Aux_Version)
        Dim Aux_Array, I

        If Not Is_Empty(Aux_Version) Then
            ' Padding with zeros guarantees at least four parts. For "1.2" the split gives 1, 2,
            ' 0, 0, 0, 0, and trimming to indexes 0 to 3 leaves 1, 2, 0, 0.
            Aux_Version = Aux_Version & ".0.0.0.0"

            ' A leading dot would make the first part empty, so ".5" becomes "5.0.0.0.0" and
            ' parses as 5, 0, 0, 0.
            If Left(Aux_Version, 1) = "." Then Aux_Version = Mid(Aux_Version, 2, 1000)

            Aux_Array = Split(Aux_Version, ".")
            ReDim Preserve Aux_Array(3)
            For I = 0 To 3
                If Is_Empty(Aux_Array(I)) Or Aux_Array(I) = "" Or Not (IsNumeric(Aux_Array(I))) Then
                    Aux_Array(I) = 0
                Else
                    Aux_Array(I) = CLng_Aux(Aux_Array(I))
                End If
            Next

            Version_Parts = Aux_Array
            ReDim Preserve Version_Parts(4)

        Else
            Version_Parts = Aux_Version

        End If

    End Function

    ''' <summary>
    ''' A count of zero or less leaves the loop unrun and returns an empty string.
    ''' </summary>
    Function Repeat_String(ByVal Aux_Number_Of_Characters, ByVal Aux_Character)
        Dim I As Integer
        Repeat_String = ""

        For I = 1 To Aux_Number_Of_Characters
            Repeat_String = Repeat_String & Aux_Character
        Next I

    End Function

    Function Get_System_Time_Stamp()

        ' Eight date digits, a hyphen and six 24-hour time digits, so stamps sort in time order as
        ' plain text.
        Get_System_Time_Stamp = Now.ToString("yyyyMMdd-HHmmss")

    End Function

    Function Get_Current_ProgressBar(ByVal Aux_Bar As Integer)
        Dim Aux_PGB As Object

        ' An unknown bar number returns an empty string here, while the label lookup below returns
        ' Nothing, so callers must check each case differently.
        Aux_PGB = ""
        Select Case Aux_Bar
            Case 1 : Aux_PGB = FormMain.ProgressBar1
            Case 2 : Aux_PGB = FormMain.ProgressBar2
            Case 3 : Aux_PGB = FormMain.ProgressBar3
            Case 4 : Aux_PGB = FormMain.ProgressBar4
            Case 5 : Aux_PGB = FormMain.ProgressBar5
        End Select
        Get_Current_ProgressBar = Aux_PGB
    End Function


    Function Get_Current_ProgressBar_Label(ByVal Aux_Bar As Integer)
        Dim Aux_PGB As Object

        Aux_PGB = Nothing
        Select Case Aux_Bar
            Case 1 : Aux_PGB = FormMain.ProgressBarLabel1
            Case 2 : Aux_PGB = FormMain.ProgressBarLabel2
            Case 3 : Aux_PGB = FormMain.ProgressBarLabel3
            Case 4 : Aux_PGB = FormMain.ProgressBarLabel4
            Case 5 : Aux_PGB = FormMain.ProgressBarLabel5
        End Select
        Get_Current_ProgressBar_Label = Aux_PGB
    End Function


    'TSPREADD-1623
    Function Friendly_File_Name(ByVal Aux_File)
        Dim Aux_Name
        Aux_Name = Main_File_Name(Aux_File)

        ' Only these three casings are removed, so a mixed form such as "SeTup" stays in the name.
        Aux_Name = Replace(Aux_Name, "Setup", "")
        Aux_Name = Replace(Aux_Name, "SETUP", "")
        Aux_Name = Replace(Aux_Name, "setup", "")
        Friendly_File_Name = Aux_Name
    End Function

    Function Format_Size(ByVal Aux_Size)

        ' Non-numeric input is returned unchanged and empty input gives an empty string. Each unit
        ' is chosen as the largest one the size reaches, so 1.5 times Aux_Mb gives "1.5 Mb".
        If Not (Is_Empty(Aux_Size)) Then
            If IsNumeric(Aux_Size) Then
                Aux_Size = CDbl(Aux_Size)

                If Aux_Size < Aux_Mb Then
                    Format_Size = Math.Round((Aux_Size / Aux_Kb), 1) & " Kb"

                ElseIf Aux_Size < Aux_Gb Then
                    Format_Size = Math.Round(Aux_Size / Aux_Mb, 1) & " Mb"

                ElseIf Aux_Size < Aux_Tb Then
                    Format_Size = Math.Round(Aux_Size / Aux_Gb, 1) & " Gb"

                Else
                    Format_Size = Math.Round(Aux_Size / Aux_Tb, 1) & " Tb"

                End If

            Else
                Format_Size = Aux_Size

            End If

        Else
            Format_Size = ""

        End If

    End Function

    ''' <summary>
    ''' Reverses Format_Size by multiplying the number by the unit constant. Text without a unit, or
    ''' empty input, gives 0, and precision lost to rounding is not recovered.
    ''' </summary>
    Function Size_Bytes(ByVal Aux_Size)

        If Not (Is_Empty(Aux_Size)) Then

            If InStr(Aux_Size, "Kb") Then
                Size_Bytes = CDbl(Replace(Aux_Size, " Kb", "")) * Aux_Kb

            ElseIf InStr(Aux_Size, "Mb") Then
                Size_Bytes = CDbl(Replace(Aux_Size, " Mb", "")) * Aux_Mb

            ElseIf InStr(Aux_Size, "Gb") Then
                Size_Bytes = CDbl(Replace(Aux_Size, " Gb", "")) * Aux_Gb

            ElseIf InStr(Aux_Size, "Tb") Then
                Size_Bytes = CDbl(Replace(Aux_Size, " Tb", "")) * Aux_Tb

            Else
                Size_Bytes = 0

            End If
        Else
            Size_Bytes = 0

        End If

    End Function

    ''' <summary>
    ''' Returns the State of the last service whose Caption or Name contains the given text, or
    ''' "All" when every service is listed.
    ''' </summary>
    Function Service_Status(ByVal Aux_Name)
        Dim strQuery, objItem, objService, objWMIService, Aux_Query_Name
        Dim s_Startup, s_Name, s_Description, s_Path_Name 'TSPREADD-1526
        Service_Status = "Service Can Not Be Found"

        Try
            strQuery = "Select * from win32_service"
            If UCase(Aux_Name) <> UCase("All") Then
                ' Backslashes and single quotes are escaped so the name can sit inside a quoted
                ' WQL Like pattern. The percent signs make the match a substring search.
                Aux_Query_Name = Replace(Replace(Aux_Name, "\", "\\"), "'", "\'")
                strQuery = strQuery & " Where ((Caption Like '%" & Aux_Query_Name & "%') Or (Name Like '%" & Aux_Query_Name & "%'))"
            End If

            objWMIService = GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name)
            objService = objWMIService.ExecQuery(strQuery)

            ' When nothing matches, the loop does not run and the initial not-found text is
            ' returned.
            For Each objItem In objService
                s_Name = objItem.Name
                s_Description = objItem.Caption
                s_Path_Name = objItem.PathName '** TSP-233 v4.38 : 2012 SEP 11
                Service_Status = objItem.State
                s_Startup = objItem.StartMode

                Log_Message("Normal", "Service_Status: " & s_Name & " [" & s_Description & "]: " & s_Startup & " - " & Service_Status & " - " & s_Path_Name) 'TSPREADD-1526

                ' In "All" mode each service is also passed to Is_Newly_Detected, keyed by name
                ' and caption, with its path name as the last argument.
                If UCase(Aux_Name) = UCase("All") Then Is_Newly_Detected("Service_Status: " & s_Name & " [" & s_Description & "]: ", Get_Text("New service detected") & ": " & s_Name & " [" & s_Description & "]: " & s_Startup & " - " & Service_Status & " - " & s_Path_Name, "Revieweing Services", s_Path_Name)

            Next

        Catch
            Service_Status = "Service Can Not Be Found"

        End Try

        If UCase(Aux_Name) = UCase("All") Then Service_Status = "All"

    End Function

    Sub Delete_From_System_Folder(ByVal Aux_Type, ByVal Aux_File)
        Dim Aux_Folder, Aux_Common_Folder, Aux_Wildcard

        Log_Message("Debug", "Delete_From_System_Folder: " & Aux_Type & " - " & Aux_File)
        Log_Indent("+")
        ' Each known type maps to both the per-user folder and the all-users folder, so a shortcut
        ' is removed from both places.
        Select Case UCase(Aux_Type)
            Case UCase("Startup")
                Aux_Folder = System_Folder_Path("Startup")
                Aux_Common_Folder = System_Folder_Path("CommonStartup")
            Case UCase("Desktop")
                Aux_Folder = System_Folder_Path("Desktop")
                Aux_Common_Folder = System_Folder_Path("CommonDesktop")
            Case UCase("StartMenu")
                Aux_Folder = System_Folder_Path("StartMenu")
                Aux_Common_Folder = System_Folder_Path("CommonStartMenu")
            Case Else
                Log_Error_Message("Attempting to delete from an undefined system folder: " & Aux_Type, 0, 0)
                ' An unknown type is logged and both targets point into a folder under
                ' Temp_Folder, so the deletes below do not reach a shell folder.
                Aux_Folder = Temp_Folder & "\FolderDummy"
                Aux_Common_Folder = Temp_Folder & "\FolderDummy"
        End Select

        'TSPREADD-494
        If InStr(Aux_File, ".") = 0 Then
            Aux_Wildcard = "*.*"
        Else
            Aux_Wildcard = ""
        End If
        Delete_File(Aux_Folder & "\" & Aux_File & Aux_Wildcard)
        Delete_File(Aux_Common_Folder & "\" & Aux_File & Aux_Wildcard)

        Log_Indent("-")

    End Sub


End Module
