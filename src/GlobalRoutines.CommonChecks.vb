' Shared helper routines for the larger module: they build a machine identifier from a name and
' serial, test for blank values, read file attributes, encoding and version, update the tray icon
' and progress bars, detect local admin rights, and load definition files. Most of them work
' through module-level state such as Aux_FSO, Computer_Name, OS_Version and Current_ProgressBar.
' Paired Log_Indent("+") and Log_Indent("-") calls wrap each routine's work so that nested log
' output is indented. Get_Definitions builds the license file name with Computer_Identifier, so
' any change to that normalization changes which license file is read.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Management
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Security.Principal
Partial Module GlobalRoutines
    ''' <summary>
    ''' Strips underscores, hyphens, spaces and dots from each part, uppercases it, then joins the
    ''' parts with a single "_". Removing underscores first leaves the joining "_" as the only
    ''' separator. For example, "my-pc.local" and "ab 12" become "MYPCLOCAL_AB12". An empty name
    ''' with serial "X1" gives "_X1", and two empty parts give "". Because Is_Empty treats
    ''' "NotFound" as empty, a part with that value is skipped.
    ''' </summary>
    Public Function Computer_Identifier(Aux_Computer_Name, Aux_Computer_Serial_Number)
        Computer_Identifier = ""
        If Not Is_Empty(Aux_Computer_Name) Then
            Aux_Computer_Name = Replace(Aux_Computer_Name, "_", "")
            Aux_Computer_Name = Replace(Aux_Computer_Name, "-", "")
            Aux_Computer_Name = Replace(Aux_Computer_Name, " ", "")
            Aux_Computer_Name = Replace(Aux_Computer_Name, ".", "")
            Aux_Computer_Name = Trim(UCase(Aux_Computer_Name))
            Computer_Identifier = Trim(Aux_Computer_Name)
        End If
        If Not Is_Empty(Aux_Computer_Serial_Number) Then
            Aux_Computer_Serial_Number = Replace(Aux_Computer_Serial_Number, "_", "")
            Aux_Computer_Serial_Number = Replace(Aux_Computer_Serial_Number, "-", "")
            Aux_Computer_Serial_Number = Replace(Aux_Computer_Serial_Number, " ", "")
            Aux_Computer_Serial_Number = Replace(Aux_Computer_Serial_Number, ".", "")
            Aux_Computer_Serial_Number = Trim(UCase(Aux_Computer_Serial_Number))
            Computer_Identifier = Computer_Identifier & "_" & Trim(Aux_Computer_Serial_Number)
        End If
        Computer_Identifier = UCase(Trim(Computer_Identifier))
    End Function
    ''' <summary>
    ''' A missing file or a failed assignment is ignored without error, and the log indent is
    ''' restored in every case.
    ''' </summary>
    Public Sub Set_Attributes(ByVal Aux_Target, ByVal Aux_Attributes)
        Log_Message("Debug", "Setting attributes: " & Aux_Target & " - " & Aux_Attributes)
        Log_Indent("+")
        If File_Exists(Aux_Target) Then
            Try
                Aux_FSO.GetFile(Aux_Target).Attributes = Aux_Attributes
            Catch
            End Try
        End If
        Log_Indent("-")
    End Sub
    ''' <summary>
    ''' Runs the checks in sequence, each in its own Try, so a comparison that throws for some value
    ''' type just leaves the result False and the next check runs. Once one check succeeds, the
    ''' later ones are skipped. Nothing, "", the literal text "NotFound" and DBNull all count as
    ''' empty.
    ''' </summary>
    Public Function Is_Empty(ByVal Aux_Val)
        Is_Empty = False
        If Not Is_Empty Then
            Try
                Is_Empty = Is_Empty Or (Aux_Val = Nothing)
            Catch
            End Try
        End If
        If Not Is_Empty Then
            Try
                Is_Empty = Is_Empty Or IsNothing(Aux_Val)
            Catch
            End Try
        End If
        If Not Is_Empty Then
            Try
                Is_Empty = Is_Empty Or (Aux_Val = "")
            Catch
            End Try
        End If
        If Not Is_Empty Then
            Try
                Is_Empty = Is_Empty Or (Aux_Val = "NotFound")
            Catch
            End Try
        End If
        If Not Is_Empty Then
            Try
                Is_Empty = Is_Empty Or IsDBNull(Aux_Val)
            Catch
            End Try
        End If
    End Function
    ''' <summary>
    ''' An empty section leaves out both the section and the percentage, and a progress of 0 leaves
    ''' out only the percentage.
    ''' </summary>
    Public Sub Set_NotifyIcon_Text(ByVal Aux_Section, ByVal Aux_Progress)
        Dim Aux_Message
        Aux_Message = (Application_Name & " by " & Legal_Corporation & vbCrLf & License_SystemFlavor & " - ") & System_Version
        If Aux_Section <> "" Then
            Aux_Message = Aux_Message & vbCrLf & Aux_Section
            If Aux_Progress <> 0 Then Aux_Message = Aux_Message & " (" & Aux_Progress & "%)"
        End If
        ' The text is cut to 63 characters to stay within the length NotifyIcon.Text accepts.
        FormMain.NotifyIcon.Text = Left(Aux_Message, 63)
    End Sub
    Public Sub Initialize_ProgressBar(ByVal Aux_Title)
        Current_Log_Indent = 0
        Log_Separator()
        Log_Message("Debug", "Initialize_ProgressBar:" & Aux_Title)
        ' Completes the previous bar before moving to the next one.
        If Current_ProgressBar <> 0 Then Advance_ProgressBar(100)
        Pause_Execution(0.5)
        ' The counter increases on every call, but only bars 1 to 5 are shown. Later calls still
        ' log and advance the counter without displaying anything.
        Current_ProgressBar = Current_ProgressBar + 1
        If Current_ProgressBar < 6 Then
            Current_ProgressBar_Title = Aux_Title
            Dim Aux_ProgressBar
            Aux_ProgressBar = Get_Current_ProgressBar(Current_ProgressBar)
            Dim Aux_ProgressBar_Label
            Aux_ProgressBar_Label = Get_Current_ProgressBar_Label(Current_ProgressBar)
            Aux_ProgressBar.Visible = True
            Aux_ProgressBar_Label.Text = Aux_Title
            Aux_ProgressBar_Label.Visible = True
            Dim Aux_Balloon
            ' A balloon message is produced only for the Initialization stage in the Main process;
            ' every other call passes an empty message.
            If Aux_Title = Get_Text("Initialization") And Process_Name = "Main" Then
                Aux_Balloon = Application_Name & " (" & System_Version & ") " & Get_Text("is inspecting your system") & "..."
            Else
                Aux_Balloon = ""
            End If
            BalloonTip_Feedback(Aux_Balloon, "Info", True)
            Set_NotifyIcon_Text(Aux_Title, 0)
        End If
    End Sub
    Public Sub Open_Process_Log()
        If File_Exists(Process_Log_Path) Then
            ' The previous log's last-modified time is saved before the file is deleted, so the
            ' prior run's timestamp is kept.
            Previous_Process_Time_Stamp = Aux_FSO.GetFile(Process_Log_Path).DateLastModified
            Delete_File(Process_Log_Path)
        End If
        Try
            ' Mode 8 opens the file for appending, and True creates it if needed. Is_Unicode
            ' chooses the encoding; if opening fails, the handler is left as Nothing.
            Process_Log_Handler = Aux_FSO.OpenTextFile(Process_Log_Path, 8, True, Is_Unicode(Process_Log_Path))
        Catch
            Process_Log_Handler = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Opens the file for reading, creating it if it is missing, and checks whether the first
    ''' character is 255, the first byte of a UTF-16 little-endian byte-order mark. Empty files,
    ''' newly created files and any error all count as Unicode.
    ''' </summary>
    Public Function Is_Unicode(ByVal Aux_File_Name)
        Try
            Dim Aux_File_Handle
            Aux_File_Handle = Aux_FSO.OpenTextFile(Aux_File_Name, 1, True)
            If Aux_File_Handle.AtEndOfStream Then
                Is_Unicode = True
            Else
                If Asc(Aux_File_Handle.Read(1)) = 255 Then
                    Is_Unicode = True
                Else
                    Is_Unicode = False
                End If
            End If
            Aux_File_Handle.Close()
        Catch
            Is_Unicode = True
        End Try
    End Function
    Public Function Is_Local_Administrator()
        Log_Message("Normal", "Identifying local administration rights")
        Log_Indent("+")
        Try
            Is_Local_Administrator = False
            ' 65536 is the DELETE access right.
            Aux_Registry.CheckAccess(HKEY_LOCAL_MACHINE, "SYSTEM\CurrentControlSet", 65536, Is_Local_Administrator)
            ' Falls back to a group-membership check when an error number is set, or when the
            ' registry check says no on a 2008 R2 system. S-1-5-32-544 is the well-known SID of
            ' the built-in Administrators group. Any exception gives False.
            If Err.Number <> 0 Or (Not Is_Local_Administrator And InStr(UCase(OS_Version), UCase("2008 R2")) <> 0) Then
                Is_Local_Administrator = Is_Group_Member(Computer_Name & "/" & Local_Account_Name("Administrators", "S-1-5-32-544"), User_Domain & "/" & User_Name)
            End If
        Catch
            Is_Local_Administrator = False
        End Try
        Log_Message("Normal", "Local admin: " & Is_Local_Administrator)
        Log_Indent("-")
    End Function
    Public Function File_Version(ByVal Aux_File_Path)
        Log_Message("Debug", "File_Version: " & Aux_File_Path)
        Log_Indent("+")
        File_Version = ""
        Aux_File_Path = Replace(Aux_File_Path, Chr(34), "")
        Aux_File_Path = Replace(Aux_File_Path, "/", "\")
        ' A case-insensitive "_Ver_" marker in the path means the version is read from the text
        ' between the marker and the next dot. For example, "C:\x\Tool_Ver_123.exe" gives "123".
        If InStr(UCase(Aux_File_Path), UCase("_Ver_")) <> 0 Then
            Log_Message("Debug", "Reading version from file name")
            File_Version = Mid(Aux_File_Path, InStr(UCase(Aux_File_Path), UCase("_Ver_")) + 5)
            File_Version = Left(File_Version, InStr(File_Version, ".") - 1)
        Else
            If File_Exists(Aux_File_Path) Then
                Log_Message("Debug", "Reading version from file")
                Try
                    File_Version = FileVersionInfo.GetVersionInfo(Aux_File_Path).FileVersion
                Catch
                    File_Version = ""
                End Try
            Else
                Log_Message("Debug", "File does not exist")
                File_Version = ""
            End If
        End If
        ' Every branch, including the empty result, passes through Clean_Version.
        File_Version = Clean_Version(File_Version)
        Log_Message("Debug", "File_Version: " & File_Version)
        Log_Indent("-")
    End Function
    Public Sub Get_Definitions()
        Log_Message("Normal", "Getting definition files")
        Log_Indent("+")
        ' When All.INI is present but this machine has no license file, an archived license
        ' triggers an uninstall request.
        If File_Exists(Temp_Folder & "\All.INI") And Not File_Exists(Temp_Folder & "\" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LF") Then
            If Is_License_Archived() Then
                Log_Error_Message("License is archived: Forcing uninstall", 0, 0)
                System_Uninstall_Requested = True
            End If
        End If
        ' The definition files are processed in this fixed order, starting with the license file
        ' named by Computer_Identifier.
        Process_Definition_File(Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LF", License_Contents)
        Process_Definition_File("PackageDefinitions.INI", Package_Definitions_Contents)
        Process_Definition_File("All.INI", All_Admingroups_Contents)
        Process_Definition_File("Affiliates.INI", Affiliates_Contents)
        Process_Definition_File(License_AdminGroup & ".INI", AdminGroup_Contents)
        Log_Indent("-")
    End Sub
    Public Function Is_Server()
        ' The OS version test ignores case, but the computer name test matches only uppercase
        ' "SERVER", because Computer_Name is not uppercased.
        Is_Server = InStr(UCase(OS_Version), "SERVER") <> 0 Or InStr(Computer_Name, "SERVER") <> 0
        Log_Message("Debug", "Is_Server: " & Is_Server)
    End Function
End Module
