Partial Module LocalRoutines
    'Lauches DefragmentationTask
    Public Sub Launch_Defrag()
        ' Defragmentation runs only when Requested_Function is "Idle" (compared without regard to
        ' case) and today is Wednesday or Sunday; in any other mode or on any other day this sub
        ' does nothing.
        If UCase(Requested_Function) = UCase("Idle") Then
            If Weekday(Now()) = vbWednesday Or Weekday(Now()) = vbSunday Then
                Detail_Feedback(Get_Text("Defragmenting Disk"))
                Log_Indent("+")
                ' The path is built from OS_Folder, so with OS_Folder "C:\Windows" the command is
                ' "C:\Windows\System32\Defrag.EXE" with the argument " C:".
                Launch_External_Command(OS_Folder & "\System32\Defrag.EXE", " C:", True, False, False)
                Log_Indent("-")
            End If
        End If
    End Sub
    'Checks that Synology Data Replicator is running and syncing, and attempts a recovery otherwise
    Public Sub Review_Synology_Data_Replicator_Backups()
        Dim VErrorMessage As Object = ""
        Dim VEExecutable = Program_Files_32 & "\Synology Data Replicator  3\Backup.exe"
        ' The whole review is skipped when this executable is absent, so machines without the
        ' application log nothing here.
        If File_Exists(VEExecutable) Then
            Detail_Feedback("Reviewing Data Replicator")
            Log_Indent("+")
            VErrorMessage = Review_Synology_Data_Replicator_Sync()
            ' Recovery ends the "Backup" process, waits, relaunches it, then downloads and starts
            ' the helper and waits a minute. It then re-checks, and only that second result is
            ' kept.
            If VErrorMessage <> "" Then
                Log_Message("Normal", "Attempting Recovery")
                Log_Indent("+")
                Terminate_Process("Backup")
                Pause_Execution(10)
                Launch_External_Command(VEExecutable, "", False, False, False)
                Download_Required_Media("Helper_DataReplicator.EXE", "SoftwareLibrary", Home_Folder)
                Launch_External_Command(Home_Folder & "\" & "Helper_DataReplicator.EXE", "", False, False, False)
                Log_Indent("-")
                Pause_Execution(60)
                VErrorMessage = Review_Synology_Data_Replicator_Sync()
            End If
            ' The service check runs whatever the sync result was. A failure is appended after " -
            ' ", so even with a healthy sync the message becomes " - Services not runnning" and is
            ' still reported as an error.
            If Verify_Auto_StartUp_Services("SynoDrService") Then
                Log_Message("Normal", "Services running normally")
            Else
                VErrorMessage = VErrorMessage & " - " & "Services not runnning"
            End If
            If VErrorMessage <> "" Then
                Log_Error_Message("Data Replicator " & Get_Text("not working") & ". " & VErrorMessage, 1, 20)
            Else
                Log_Message("Normal", "Sync process working normally")
            End If
            Log_Indent("-")
        End If
    End Sub
    'Synology Data Replicator specific rutine to verify if the app is working appropriately
    Public Function Review_Synology_Data_Replicator_Sync()
        Log_Message("Normal", "Validating Operations")
        Log_Indent("+")
        ' The function's own result holds the first error found, and each later stage runs only
        ' while it is still empty. An empty result therefore means every stage passed; otherwise
        ' it is the message of the first stage that failed.
        Review_Synology_Data_Replicator_Sync = ""
        If Review_Synology_Data_Replicator_Sync = "" Then
            Log_Message("Normal", "Application")
            Log_Indent("+")
            ' Exactly one running "Backup" process is required, so both zero and two instances
            ' count as "Application not running".
            If Running_Tasks("Backup") <> 1 Then
                Review_Synology_Data_Replicator_Sync = "Application not running"
            Else
                Log_Message("Normal", "No problems found")
            End If
            Log_Indent("-")
        End If
        If Review_Synology_Data_Replicator_Sync = "" Then
            Log_Message("Normal", "Registry")
            Log_Indent("+")
            Dim VTimeStamp
            Try
                Dim VRegistry As String = "HKEY_CURRENT_USER\Software\Synology\Data Replicator 3\SyncMailTimestamp"
                ' A "NotFound" result, a value of 0, or an exception while reading all leave
                ' VTimeStamp at 0, which is reported as "Sync Disabled". Any other value passes
                ' this stage.
                VTimeStamp = Registry_Read(VRegistry)
                If VTimeStamp = "NotFound" Then
                    VTimeStamp = 0
                End If
                If VTimeStamp = 0 Then
                    VTimeStamp = 0
                End If
            Catch ex As Exception
                VTimeStamp = 0
            End Try
            If VTimeStamp = 0 Then
                Review_Synology_Data_Replicator_Sync = "Sync Disabled"
            Else
                Log_Message("Normal", "No problems found")
            End If
            Log_Indent("-")
        End If
        If Review_Synology_Data_Replicator_Sync = "" Then
            Log_Message("Normal", "Log file")
            Log_Indent("+")
            ' The log is looked for in the parent of the Desktop folder: "C:\Users\X\Desktop"
            ' gives "C:\Users\X\drlog.txt".
            Dim VLogFile = System_Folder_Path("Desktop")
            If Folder_Exists(VLogFile) = False Then
                VLogFile = "C:\DummyFile.TXT"
            Else
                VLogFile = Left(VLogFile, InStrRev(VLogFile, "\") - 1) & "\drlog.txt"
            End If
            Dim VLine1 As Object = ""
            Dim VLine2 As Object = ""
            Dim VLine3 As Object = ""
            Dim VLine4 As Object = ""
            Dim VRecordLine
            Dim VLastTimeStamp
            If File_Exists(VLogFile) Then
                Dim VTextFile
                VTextFile = Aux_FSO.OpenTextFile(VLogFile, 1, True, True)
                ' Only non-blank lines are kept, in a four-slot window where VLine1 is the newest.
                ' With fewer than four such lines, the older slots stay "".
                Do Until VTextFile.AtEndOfStream = True
                    VRecordLine = Trim(VTextFile.ReadLine)
                    If VRecordLine <> "" Then
                        VLine4 = VLine3
                        VLine3 = VLine2
                        VLine2 = VLine1
                        VLine1 = VRecordLine
                    End If
                Loop
                VTextFile.Close()
                Log_Message("Normal", "Log details")
                Log_Indent("+")
                Log_Message("Normal", VLine4)
                Log_Message("Normal", VLine3)
                Log_Message("Normal", VLine2)
                Log_Message("Normal", VLine1)
                ' The timestamp is taken from the first 16 characters of the newest line, as in a
                ' "yyyy-MM-dd HH:mm" prefix. If that text is not a date, VLastTimeStamp stays
                ' unset and the "No timestamp" branch is taken.
                If IsDate(Left(VLine1, 16)) Then VLastTimeStamp = CDate(Left(VLine1, 16))
                Log_Message("Normal", "Log timestamp: " & VLastTimeStamp)
                Log_Indent("-")
                If Not IsDate(VLastTimeStamp) Then
                    Review_Synology_Data_Replicator_Sync = "No timestamp in log " & VLogFile
                ElseIf DateDiff("d", VLastTimeStamp, Now, vbSunday, vbFirstJan1) > 1 Then
                    Review_Synology_Data_Replicator_Sync = "No recent activity: " & VLastTimeStamp
                Else
                    Log_Message("Normal", "No problems found")
                End If
            Else
                Review_Synology_Data_Replicator_Sync = "Missing log " & VLogFile
            End If
            Log_Indent("-")
        End If
        Log_Message("Normal", "Results: " & Review_Synology_Data_Replicator_Sync)
        Log_Indent("-")
    End Function
    Public Sub Review_Endpoint_Protection()
        Detail_Feedback(Get_Text("Verifying Endpoint Protection"))
        Log_Indent("+")
        ' Windows Defender is counted only when no other package was found, the machine is not a
        ' server, and the OS version is at least 6.1.
        If Endpoint_Protection_Found = 0 Then
            If Not Is_Server() Then
                If Not Is_Lower_Version(OS_Version_Number, "6.1") Then
                    Log_Message("Normal", "Windows Defender")
                    Log_Indent("+")
                    Endpoint_Protection_Found = Endpoint_Protection_Found + 1
                    Endpoint_Protection_Packages = Endpoint_Protection_Packages & ";Windows Defender"
                    Post_Verification_Tasks("Microsoft Security Client", "", "", "", "", "", "", False)
                    Log_Indent("-")
                End If
            End If
        End If
        Log_Message("Normal", "EndPoint packages: " & Endpoint_Protection_Found & " - " & Endpoint_Protection_Packages)
        ' This flag separates workstations with no protection, which get an install below, from
        ' servers, where the missing protection is only logged.
        Dim VMissingPackageError As Object = False
        If Endpoint_Protection_Found = 0 Then
            If Not Is_Server() Then
                Log_Error_Message(Get_Text("No protection software found"), 0, 0)
                VMissingPackageError = True
            Else
                Log_Message("Normal", "No protection software found")
            End If
        Else
            ' When more than one package is found, the default package is the one queued for
            ' removal, and the license values are revalidated.
            If Endpoint_Protection_Found > 1 Then
                Log_Error_Message("Multiple Endpoint Protection packages installed: " & Endpoint_Protection_Packages & ". Removing " & Default_Endpoint_Protection_Package & " now", 0, 0)
                Manage_List("License_PackagesToRemove", License_PackagesToRemove, "Add", Default_Endpoint_Protection_Package)
                Validate_License_Values()
            End If
        End If
        If VMissingPackageError Then
            ' The install is skipped if the current process log already contains
            ' "Installed/Updated: " plus the package name, so one run does not install it twice.
            If InStr(Current_Process_Log_Contents, "Installed/Updated: " & Default_Endpoint_Protection_Package) = 0 Then
                Manage_List("License_PackagesToInstall", License_PackagesToInstall, "Add", Default_Endpoint_Protection_Package)
                Validate_License_Values()
                Package_Review_Process(Default_Endpoint_Protection_Package)
            End If
        End If
    End Sub
    ' This function validates the installed .NET Framework versions and installs a current one when missing
    Public Sub Review_Framework()
        ' The review applies only from OS version 6.0 upward.
        If Not Is_Lower_Version(OS_Version_Number, "6.0") Then
            Log_Separator()
            Log_Message("Normal", "Reviewing framework versions")
            Log_Indent("+")
            Log_Message("Normal", "Currently installed versions: " & Framework_Versions)
            Dim VPackage As Object = "ndp48-x86-x64-allos-enu.exe"
            ' Matching is by substring, so "4.6.2" or "4.8.1" in Framework_Versions counts as
            ' present. The install starts only when none of 4.6, 4.7 or 4.8 appears.
            If InStr(Framework_Versions, "4.6") = 0 And InStr(Framework_Versions, "4.7") = 0 And InStr(Framework_Versions, "4.8") = 0 Then
                Log_Error_Message("Installing Framework now", 0, 0)
                WinSCP_FTP("Receive", "SoftwareLibrary", Temp_Folder, VPackage)
                ' Download success is judged only by whether the file exists in Temp_Folder
                ' afterward.
                If File_Exists(Temp_Folder & "\" & VPackage) Then
                    Launch_External_Command(Temp_Folder & "\" & VPackage, "/passive", True, True, False)
                Else
                    Log_Error_Message("Problems downloading framework media: " & VPackage, 0, 0)
                End If
            End If
            Log_Indent("-")
        End If
    End Sub
End Module
