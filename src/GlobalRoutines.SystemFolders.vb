' Gathers three helpers that share module state such as Temp_Folder, OS_Version_Number and the
' logging routines. Contact_Support asks the user for a message and saves it as a text file in the
' temp folder. Format_Time turns a number of seconds into an English phrase of days, hours,
' minutes and, for short spans, seconds. System_Folder_Path maps a folder name to a real path: it
' tries the .NET special-folder API first, falls back to the Explorer Shell Folders registry
' values, and logs when the result does not exist.
Partial Module GlobalRoutines

    Public Sub Contact_Support(ByVal Aux_Message As Object)

        Dim Aux_File As Object

        ' The prompt and the file write happen only when the message passed in is empty.
        If Aux_Message = "" Then

            Aux_Message = Custom_Message(Get_Text("Type your message for tecnical support here") & ": " & vbNewLine, "Form", 0, True)
            ' The file name carries the Computer_Identifier value so saved messages from different
            ' machines get different names. The second argument True overwrites an earlier file of
            ' the same name.
            Aux_File = Aux_FSO.CreateTextFile(Temp_Folder & "\" & "ContactSupport" & "_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".TXT", True, False)
            Aux_File.Write(Aux_Message)
            Aux_File.Close()

        End If

    End Sub

    ''' <summary>
    ''' The function builds its result in pieces. It takes whole days, then hours, then minutes off
    ''' the remaining seconds, and adds each unit only when it is non-zero. Each unit is pluralised
    ''' unless its count is exactly 1. Zero seconds returns an empty string.
    ''' </summary>
    Public Function Format_Time(Aux_Seconds)

        Dim Aux_Days As Object
        Dim Aux_Hours As Object
        Dim Aux_Minutes As Object

        Format_Time = ""
        Aux_Days = 0
        Aux_Hours = 0
        Aux_Minutes = 0

        Try
            Aux_Days = (Int(Aux_Seconds / 3600 / 24))
        Catch
            Aux_Days = 0
        End Try
        ' Aux_Seconds keeps only the remainder after each step, so later units never count time
        ' already taken by an earlier unit.
        Aux_Seconds = Aux_Seconds - (Aux_Days * 3600 * 24)
        If Aux_Days <> 0 Then
            Format_Time = Aux_Days & " day"
            If Aux_Days <> 1 Then Format_Time = Format_Time & "s"
        End If

        Try
            Aux_Hours = Int(Aux_Seconds / 3600)
        Catch
            Aux_Hours = 0
        End Try
        Aux_Seconds = Aux_Seconds - (Aux_Hours * 3600)
        If Aux_Hours <> 0 Then
            If Format_Time <> "" Then
                ' Any earlier " and " becomes ", " before a new " and " is added, so only the last
                ' separator reads "and". For example, 90061 seconds gives "1 day and 1 hour",
                ' which becomes "1 day, 1 hour and 1 minute".
                Format_Time = Replace(Format_Time, " and ", ", ")
                Format_Time = Format_Time & " and "
            End If
            Format_Time = Format_Time & Aux_Hours & " hour"
            If Aux_Hours <> 1 Then Format_Time = Format_Time & "s"
        End If

        Try
            Aux_Minutes = Int(Aux_Seconds / 60)
        Catch
            Aux_Minutes = 0
        End Try
        Aux_Seconds = Aux_Seconds - (Aux_Minutes * 60)
        If Aux_Minutes <> 0 Then
            If Format_Time <> "" Then
                Format_Time = Replace(Format_Time, " and ", ", ")
                Format_Time = Format_Time & " and "
            End If
            Format_Time = Format_Time & Aux_Minutes & " minute"
            If Aux_Minutes <> 1 Then Format_Time = Format_Time & "s"
        End If

        ' Seconds appear only when there are no whole hours and fewer than 5 minutes. For example,
        ' 125 gives "2 minutes and 5 seconds", 86405 gives "1 day and 5 seconds", and 3605 gives
        ' just "1 hour".
        If Aux_Hours = 0 And Aux_Minutes < 5 And Aux_Seconds <> 0 Then
            If Format_Time <> "" Then
                Format_Time = Replace(Format_Time, " and ", ", ")
                Format_Time = Format_Time & " and "
            End If
            Format_Time = Format_Time & Aux_Seconds & " second"
            If Aux_Seconds <> 1 Then Format_Time = Format_Time & "s"
        End If

    End Function

    ''' <summary>
    ''' Returns the path for a named folder type. When every lookup fails the return value stays
    ''' empty, and the function returns it anyway.
    ''' </summary>
    Public Function System_Folder_Path(ByVal Aux_Type)

        Log_Message("Debug", "System_Folder_Path: " & Aux_Type)

        ' This indent is paired with the Log_Indent("-") at the end, so nested log lines are
        ' shifted between them, including those from the recursive UserProfile call made for
        ' Downloads.
        Log_Indent("+")

        ' Any failing lookup moves on to the next statement instead of throwing. An empty result
        ' is then caught by the following Is_Empty fallback check.
        On Error Resume Next

        ' Both sides are upper-cased, so the match ignores case: "desktop" selects the Desktop
        ' branch.
        Select Case UCase(Aux_Type)

            Case UCase("Startup")
                ' The Environment API is used unless Is_Lower_Version reports that
                ' OS_Version_Number is below "6.0". The registry read below runs whenever the
                ' result is still empty.
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then
                    System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
                    If Is_Empty(System_Folder_Path) Then
                        ' A second guess under ApplicationData is kept only if that folder exists.
                        ' Otherwise it is cleared so the registry fallback still runs.
                        System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Windows\Start Menu\Programs\Startup"
                        If Not Folder_Exists(System_Folder_Path) Then System_Folder_Path = ""
                    End If
                End If
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\Startup")

            Case UCase("CommonDesktop")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\Common Desktop")

            Case UCase("CommonStartup")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\Common Startup")

            Case UCase("Desktop")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\Desktop")

            Case UCase("Downloads")
                ' Built from the recursive UserProfile lookup, with no fallback of its own. Its
                ' existence is checked only by the common test at the end.
                System_Folder_Path = System_Folder_Path("UserProfile") & "\Downloads"

            Case UCase("MyDocuments")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\Personal")

            Case UCase("CommonDocuments")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\Common Documents")

            Case UCase("MyMusic")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\My Music")

            Case UCase("CommonMusic")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.CommonMusic)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\CommonMusic")

            Case UCase("MyPictures")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\My Pictures")

            Case UCase("CommonPictures")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.CommonPictures)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\CommonPictures")

            Case UCase("MyVideos")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.MyVideos)
                If Is_Empty(System_Folder_Path) Then
                    System_Folder_Path = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\My Video")
                    If Is_Empty(System_Folder_Path) Then
                        System_Folder_Path = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\My Pictures")
                        ' The last fallback reuses the pictures path, such as
                        ' "C:\Users\Name\Pictures" becoming "C:\Users\Name\Videos". Replace uses a
                        ' binary (case-sensitive) compare by default.
                        System_Folder_Path = Replace(System_Folder_Path, "Pictures", "Videos")
                    End If
                End If

            Case UCase("CommonVideos")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.CommonVideos)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\CommonVideo")

            Case UCase("UserProfile")
                If Not Is_Lower_Version(OS_Version_Number, "6.0") Then System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Environment.ExpandEnvironmentVariables("%UserProfile%")

            Case UCase("SystemDrive")
                System_Folder_Path = Environment.ExpandEnvironmentVariables("%SystemDrive%")
                ' Falls back to the first two characters of OS_Folder, which is the drive and
                ' colon for a path like "C:\Windows".
                If Not Folder_Exists(System_Folder_Path) Then System_Folder_Path = Left(OS_Folder, 2)

            Case UCase("InternetCache")
                ' These types have no fallback. Whatever the Environment API returns, empty or
                ' not, is the result.
                System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)

            Case UCase("LocalApplicationData")
                System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

            Case UCase("CommonApplicationData")
                System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

            Case UCase("ApplicationData")
                System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

            Case UCase("StartMenu")
                System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\Start Menu")

            Case UCase("CommonStartMenu")
                System_Folder_Path = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu)
                If Is_Empty(System_Folder_Path) Then System_Folder_Path = Registry_Read("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\Common Start Menu")

            Case Else
                Log_Error_Message("System folder type not registered: " & Aux_Type, 0, 0)
                ' This placeholder is what an unregistered type returns.
                System_Folder_Path = Temp_Folder & "\" & "FolderDummy"

        End Select

        ' A missing folder is only logged, and the path is still returned to the caller. The log
        ' entry is skipped in background sessions and when Is_Lower_Version reports the OS is
        ' below "6.1".
        If Not Folder_Exists(System_Folder_Path) Then

            If Not Background_Session And Not Is_Lower_Version(OS_Version_Number, "6.1") Then Log_Error_Message("Could not find System folder: " & OS_Version & " - " & Get_OS_Language() & " - " & Aux_Type & " - " & System_Folder_Path, 0, 0)

        End If

        ' Turns the Resume Next handling back off, so errors in the closing log calls are raised
        ' normally.
        On Error GoTo 0

        Log_Message("Debug", "System_Folder_Path: " & System_Folder_Path)

        Log_Indent("-")

    End Function

End Module
