' Shared file-handling routines for the process: keeping the previous run's log as an .OLD copy,
' reading text files, requesting or performing a shutdown, and deleting files and folders behind a
' protected-path check. Capture_Old_Log sets Previous_Process_Log_Complete and
' Old_Process_Log_Contents, and it copies, reads and deletes through Delete_File, Copy_Rename_File
' and Read_File. Delete_Folder and Empty_Folder call Is_Protected before Empty_Folder_Aux clears a
' tree with RoboCopy. Request_Computer_Shutdown only records the wish in Shutdown_Request, while
' Shutdown_Computer asks the user and then runs Shutdown.EXE.
Imports System.IO
Imports Microsoft.VisualBasic.Devices
Imports System.Security.AccessControl
Imports System.Media
Imports Microsoft.Win32
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Environment
Imports Microsoft.Win32.Registry

Partial Module GlobalRoutines

    ''' <summary>
    ''' The .OLD path is made by replacing ".LOG" in Process_Log_Path, and Replace compares
    ''' case-sensitively by default, so the current log path must carry an upper-case .LOG extension
    ''' for the copy, read and delete steps to hit a different file.
    ''' </summary>
    Public Sub Capture_Old_Log()
        Log_Message("Normal", "Capture main log")
        Log_Indent("+")

        Dim Aux_Date As Object
        Dim Copy_Flag As Object

        'Archive OLD log file
        Copy_Flag = False
        If File_Exists(Process_Log_Path) = True Then
            ' Only a log containing the completion text counts as finished. An unfinished log is
            ' never copied over the .OLD file, so the last complete run stays archived.
            If Found_Text_On_File(Process_Log_Path, "Process completed successfully") <> 0 Then
                Log_Message("Normal", "Complete previous log found")
                Previous_Process_Log_Complete = True
                If File_Exists(Replace(Process_Log_Path, ".LOG", ".OLD")) = True Then
                    Aux_Date = Aux_FSO.GetFile(Replace(Process_Log_Path, ".LOG", ".OLD")).DateLastModified
                    Log_Message("Normal", "OLD log file date: " & Aux_Date & " - " & DateDiff("d", Aux_Date, Now) & " days")
                    ' DateDiff with "d" counts calendar-day boundaries, not 24-hour spans: a file
                    ' modified yesterday at 23:00 gives 1 at 01:00 today and is kept, and one from
                    ' two dates back gives 2 and is replaced.
                    If DateDiff("d", Aux_Date, Now) >= 2 Then
                        Log_Message("Normal", "OLD log file is obsolete. Archiving it: " & Aux_Date)
                        Copy_Flag = True
                    Else
                        Log_Message("Normal", "OLD log file is is still valid. Keeping it: " & Aux_Date)
                        Copy_Flag = False
                    End If
                Else
                    Log_Message("Normal", "Can not find OLD log file")
                    Copy_Flag = True
                End If
            Else
                Log_Message("Normal", "Incomplete previous log found")
                'We can not distinguish if the previous process did end complete, so we assume it was not and keep the current log
                Previous_Process_Log_Complete = False
                Copy_Flag = False
            End If
        Else
            Log_Message("Normal", "Can not find current log file")
            Previous_Process_Log_Complete = False
            Copy_Flag = False

            'In case it still exists be can not find a current log, we remove the OLD log to avoid future confussions
            Delete_File(Replace(Process_Log_Path, ".LOG", ".OLD"))
        End If

        If Copy_Flag Then
            Log_Message("Normal", "Copying current log")
            Log_Indent("+")

            'We prepare to capture the OLD log file
            Delete_File(Replace(Process_Log_Path, ".LOG", ".OLD"))

            'We copy the current log file as OLD
            Copy_Rename_File(Process_Log_Path, Replace(Process_Log_Path, ".LOG", ".OLD"))

            Log_Indent("-")
        End If

        'Default values
        Old_Process_Log_Contents = "NotFound"

        'If we are in BigRepair and no previous BOOT log is found, this avoids a circular function with Read_Settings_File 
        If UCase(Process_Name) <> UCase("Support") Then

            ' The .OLD contents are read whether or not they were just copied. If no .OLD exists,
            ' or the process is Support, Old_Process_Log_Contents keeps the "NotFound" default.
            If File_Exists(Replace(Process_Log_Path, ".LOG", ".OLD")) = True Then
                Log_Message("Normal", "Reading OLD log contents")
                Log_Indent("+")
                Old_Process_Log_Contents = Read_File(Replace(Process_Log_Path, ".LOG", ".OLD"), True)
                Log_Message("Normal", "Contents size: " & Len(Old_Process_Log_Contents))
                Log_Indent("-")
            End If

        End If

        'Delete old MoveFiles lists if present
        If InStr(Process_Log_Path, "FullBackup_") = 0 Then
            ' The FullBackup_ file is removed only when it is empty (zero bytes). A file with
            ' content is left for later use.
            If File_Exists(Replace(Process_Log_Path, "Main_", "FullBackup_")) Then
                If Aux_FSO.GetFile(Replace(Process_Log_Path, "Main_", "FullBackup_")).Size = 0 Then
                    Delete_File(Replace(Process_Log_Path, "Main_", "FullBackup_"))
                End If
            End If
        End If

        'Update progress bar
        Call Advance_ProgressBar(1)

        Log_Indent("-")
    End Sub   'Capture_Old_Log


    ''' <summary>
    ''' Returns the file's lines joined by vbCrLf, with no trailing break, or "" when the file is
    ''' missing. With Aux_Clean, each line goes through Clean_String first. A separator is added
    ''' only once the result is non-empty, so blank lines at the start of the file add nothing.
    ''' </summary>
    Public Function Read_File(Aux_File_Input, Aux_Clean)
        Log_Message("Debug", "Read_File: " & Aux_File_Input)
        Log_Indent("+")

        Dim File

        'Initialize variables
        Read_File = ""

        If File_Exists(Aux_File_Input) = True Then
            ' Mode 1 opens the file for reading. Is_Unicode supplies the format argument, so the
            ' encoding is picked per file.
            File = Aux_FSO.OpenTextFile(Aux_File_Input, 1, True, Is_Unicode(Aux_File_Input))

            Do While File.AtEndOfStream <> True
                If Read_File <> "" Then
                    Read_File = Read_File & vbCrLf
                End If

                If Aux_Clean Then
                    Read_File = Read_File & Clean_String(File.ReadLine)
                Else
                    Read_File = Read_File & File.ReadLine
                End If
            Loop

            File.Close()
        End If

        Log_Indent("-")
    End Function


    ''' <summary>
    ''' Replaces each character with code below 32 (tab, CR, LF and other control characters) with a
    ''' space, so the length is unchanged: "A" &amp; vbTab &amp; "B" becomes "A B".
    ''' </summary>
    Public Function Clean_String(Aux_String)
        Clean_String = ""

        Dim Aux_Item
        Dim i

        For i = 1 To Len(Aux_String)
            Aux_Item = Mid(Aux_String, i, 1)
            If Asc(Aux_Item) < 32 Then
                Aux_Item = " "
            End If
            Clean_String = Clean_String & Aux_Item
        Next i
    End Function


    'Request reboot
    Public Sub Request_Computer_Shutdown(Aux_Message, Aux_Action)
        'Update variables
        If UCase(Aux_Action) <> UCase("Shutdown") Then
            ' Any action other than "Shutdown", including an empty one, becomes "Restart". The
            ' actual shutdown happens later, from whatever reads Shutdown_Request.
            Aux_Action = "Restart"
        End If

        'Logmessage
        Log_Message("Normal", "Requesting computer shutdown: " & Aux_Message & " - " & Aux_Action)

        'Ask the computer to shut down
        Shutdown_Request = Aux_Action
    End Sub   'Request_Computer_Shutdown

    'Shut down computer
    Public Sub Shutdown_Computer(Aux_Action)
        Log_Message("Normal", "Shutdown Computer: " & Aux_Action)
        Log_Indent("+")

        Dim Aux_Cadena
        Dim User_Answer

        'Initialize variables
        User_Answer = True

        ' The delay, in seconds, passed to Shutdown.EXE with -t, so users have five minutes to
        ' save their work.
        Dim Aux_Timeout = 300

        If UCase(Aux_Action) = UCase("Shutdown") Then
            Aux_Cadena = Get_Text("Shutting down") & " "
            Aux_Action = "s"
        Else
            Aux_Cadena = Get_Text("Restarting") & " "
            Aux_Action = "r"
        End If

        ' The word "Shutdown" maps to the switch letter "s", and anything else maps to "r". The
        ' 120 is passed to Custom_Message along with the question. A false answer skips the
        ' command entirely.
        User_Answer = Custom_Message(Aux_Cadena & Get_Text("computer") & "." & vbCrLf & Get_Text("Do you want to proceed now?"), "Question", 120, True)

        If Not User_Answer Then
            Log_Message("Normal", "Skipping shutdown: User choice")
        End If

        If User_Answer Then
            Add_History_Log("System", "Shutdown command: " & Aux_Action)

            ' This builds a line such as -r -f -t 300 -c "…": -f forces applications to close, and
            ' the quoted comment names the system and process.
            Launch_External_Command(OS_System_Folder_Current & "\Shutdown.EXE", "-" & Aux_Action & " -f -t " & Aux_Timeout & " -c """ & Get_Text("Computer shutdown initiated by") & " " & System_Name & " - " & Process_Name & " - " & Get_Text("Please save all work and close all the applications") & """", True, False, False)
        End If

        Log_Indent("-")
    End Sub    'Shutdown_Computer


    ''' <summary>
    ''' A missing file or an empty path only logs a debug line. The last path segment is used as a
    ''' GetFiles pattern in the folder part, so a single name deletes one file and a wildcard
    ''' deletes each top-level match.
    ''' </summary>
    Public Sub Delete_File(ByVal Aux_Wildcard_File_Path As String)
        Log_Message("Debug", "Delete_File: " & Aux_Wildcard_File_Path)
        Log_Indent("+")

        Dim Aux_Path
        Dim Aux_Wildcard
        Dim File_Path

        Dim Is_Temp_File
        Dim Mode
        Dim Deletion_Authorized

        Dim Aux_Wildcard_File_Path_Upper As String
        Aux_Wildcard_File_Path_Upper = UCase(Aux_Wildcard_File_Path)

        ' The temp-folder test is a case-insensitive substring match. Temp files are deleted
        ' permanently, and everything else goes to the Recycle Bin.
        Is_Temp_File = InStr(Aux_Wildcard_File_Path_Upper, UCase(Temp_Folder)) <> 0
        If Not Is_Temp_File Then
            Mode = FileIO.RecycleOption.SendToRecycleBin
        Else
            Mode = FileIO.RecycleOption.DeletePermanently
        End If

        If Not Is_Empty(Aux_Wildcard_File_Path) Then
            If File_Exists(Aux_Wildcard_File_Path) = True Then

                'We calculate the file location and the wildcard
                Aux_Wildcard = Last_Part(Aux_Wildcard_File_Path, "\")
                ' The folder part keeps its trailing backslash. For "C:\Data\*.tmp" the pattern is
                ' "*.tmp" and the folder is "C:\Data\". Is_Protected strips that backslash before
                ' comparing.
                Aux_Path = Left(Aux_Wildcard_File_Path, Len(Aux_Wildcard_File_Path) - Len(Aux_Wildcard))

                'Check if we have a protected folder
                Deletion_Authorized = False
                ' Only the full "*.*" pattern is checked against protected paths. Single files and
                ' narrower wildcards are deleted without that check.
                If Aux_Wildcard <> "*.*" Then
                    Deletion_Authorized = True
                Else
                    If Is_Protected("Delete_File", Aux_Path) Then
                        Deletion_Authorized = False
                    Else
                        Deletion_Authorized = True
                    End If
                End If

                If Deletion_Authorized Then
                    'We expand the files
                    Try
                        For Each File_Path In My.Computer.FileSystem.GetFiles(Aux_Path, FileIO.SearchOption.SearchTopLevelOnly, Aux_Wildcard)
                            My.Computer.FileSystem.DeleteFile(File_Path, FileIO.UIOption.OnlyErrorDialogs, Mode)
                        Next
                    Catch
                    End Try

                Else
                    Call Log_Error_Message("Can not delete all files in protected folder: " & Aux_Wildcard_File_Path, 0, 0)
                End If

                'We report an error is at leat one file remains
                If Not Is_Temp_File Then
                    If File_Exists(Aux_Wildcard_File_Path) = True Then
                        Call Log_Error_Message("File could not be deleted: " & Aux_Wildcard_File_Path, 0, 0)
                    End If
                End If
            Else
                Log_Message("Debug", "File to delete could not be found: " & Aux_Wildcard_File_Path)
            End If
        End If

        Log_Indent("-")
    End Sub   'Delete_File

    ''' <summary>
    ''' The tree is first emptied by RoboCopy and then removed as a directory. Both steps run only
    ''' after Is_Protected clears the path. The final existence check logs an error if anything
    ''' remains.
    ''' </summary>
    Public Sub Delete_Folder(ByVal Aux_Target As String)
        If Not Is_Empty(Aux_Target) Then
            Log_Message("Debug", "Delete_Folder: " & Aux_Target)
            Log_Indent("+")

            If Folder_Exists(Aux_Target) = True Then
                If Not Is_Protected("Delete_Folder", Aux_Target) Then
                    Call Empty_Folder_Aux(Aux_Target)

                    Try
                        ' Unlike Delete_File, this temp test is case-sensitive, so the path must
                        ' match Temp_Folder's exact casing to be deleted permanently instead of
                        ' recycled.
                        If InStr(Aux_Target, Temp_Folder) = 0 Then
                            ' ThrowException turns a cancelled deletion into an exception, so the
                            ' Catch below logs it too.
                            My.Computer.FileSystem.DeleteDirectory(Aux_Target, FileIO.UIOption.OnlyErrorDialogs,
                        FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.ThrowException)
                        Else
                            My.Computer.FileSystem.DeleteDirectory(Aux_Target, FileIO.UIOption.OnlyErrorDialogs,
                        FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.ThrowException)
                        End If
                    Catch
                        Call Log_Error_Message("Problem deleting folder: " & Aux_Target, 0, 0)
                    End Try

                    If Folder_Exists(Aux_Target) = True Then
                        Call Log_Error_Message("Folder could not be deleted: " & Aux_Target, 0, 0)
                    Else
                        Log_Message("Debug", "Folder succesfully deleted")
                    End If
                Else
                    Call Log_Error_Message("Attempt to delete protected folder: " & Aux_Target, 0, 0)
                End If
            Else
                Log_Message("Debug", "Folder did not exist in the first place")
            End If
            Log_Indent("-")
        End If
    End Sub   'Delete_Folder

    ''' <summary>
    ''' Unlike Delete_Folder, a missing folder logs nothing, and the folder itself is kept.
    ''' </summary>
    Public Sub Empty_Folder(ByVal Aux_Target As String)
        If Not Is_Empty(Aux_Target) Then
            If Folder_Exists(Aux_Target) = True Then
                Log_Message("Debug", "Empty_Folder: " & Aux_Target)
                Log_Indent("+")

                If Not Is_Protected("Empty_Folder", Aux_Target) Then
                    Call Empty_Folder_Aux(Aux_Target)
                Else
                    Call Log_Error_Message("Attempt to empty protected folder: " & Aux_Target, 0, 0)
                End If

                Log_Indent("-")
            End If
        End If
    End Sub   'Empty_Folder

    'Helper to empty folders recursively without checking for protected paths
    Public Sub Empty_Folder_Aux(ByVal Aux_Target As String)
        'Remove the tree for the path (faster)
        Launch_External_Command(RoboCopy_Path, Chr(34) & Home_Folder & "\EmptyFolder" & Chr(34) & " " & Chr(34) & Aux_Target & Chr(34) & " /MIR", True, True, False)
    End Sub


    ''' <summary>
    ''' Returns True and logs an error when the path, without its trailing backslash, appears in the
    ''' semicolon-separated Protected_Paths_List (compared case-insensitively), is shorter than 5
    ''' characters, or contains "\\" after its first two characters, "%" or "*".
    ''' </summary>
    Public Function Is_Protected(Aux_Caller, Aux_Path)
        If Right(Aux_Path, 1) = "\" Then
            Aux_Path = Left(Aux_Path, Len(Aux_Path) - 1)
        End If

        Dim Is_Protected_Flag
        Is_Protected_Flag = False

        ' Wrapping both sides in semicolons matches whole entries only: "C:\Data" matches
        ' ";C:\Data;" but not ";C:\Data2;".
        Is_Protected_Flag = InStr(UCase(";" & Protected_Paths_List & ";"), UCase(";" & Aux_Path & ";")) <> 0
        If Is_Protected_Flag Then
            Call Log_Error_Message(Aux_Caller & " - Attempt to manage protected path: " & Aux_Path, 0, 0)
        Else
            ' This catches roots and drive letters: "C:\" becomes "C:", whose length of 2 is below
            ' 5.
            If Len(Aux_Path) < 5 Then
                Call Log_Error_Message(Aux_Caller & " - Attempt to manage too short path: " & Aux_Path, 0, 0)
                Is_Protected_Flag = True
            End If

            ' Skipping the first two characters lets UNC paths such as "\\server\share" pass,
            ' while a doubled separator later in the path, an unexpanded %variable% or a wildcard
            ' marks the path as protected.
            If InStr(Mid(Aux_Path, 3, 1000), "\\") <> 0 Or InStr(Aux_Path, "%") <> 0 Or InStr(Aux_Path, "*") <> 0 Then
                Call Log_Error_Message(Aux_Caller & " - Attempt to manage a missconstructed path: " & Aux_Path, 0, 0)
                Is_Protected_Flag = True
            End If
        End If

        Log_Message("Debug", "Is_Protected: " & Aux_Path & " - " & Is_Protected_Flag)

        Is_Protected = Is_Protected_Flag
    End Function  'Is_Protected

End Module
