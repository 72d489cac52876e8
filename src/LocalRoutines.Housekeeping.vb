' Inventories enabled Internet Explorer add-ons and cleans up files and folders for the current
' user. Review_IE_Addons_Aux walks the add-on subkeys under one registry key and resolves each
' CLSID to a name. It appends each enabled add-on to the shared Installed_IE_Addons array as a
' tab-separated record and, when licensed, sets Flags to 1 on listed add-ons.
' Housekeeping_Files_And_Folders expands placeholders in the license file and folder lists,
' deletes what exists, reports unexpected AppData subfolders and, for some requested functions,
' empties temporary and cache folders. Both routines balance their log indentation and advance the
' progress bar by 5.
Partial Module LocalRoutines

    Public Sub Review_IE_Addons_Aux(Aux_SubKey)

        Dim IEAddon_Name
        Dim IEAddon_Flags As Object, Index As Object

        Log_Message("Normal", "Analyzing " & Aux_SubKey)
        Log_Indent("+")

        ' Index starts at the array's upper bound, so records from earlier calls are kept. Each
        ' append resizes to Index + 1 and fills slot Index, so the top slot stays empty until the
        ' next record: one add-on gives slots 0..1 with slot 1 empty, and a later call starts at
        ' 1.
        If Is_Empty(Installed_IE_Addons) Then
            Index = 0
        Else
            Index = UBound(Installed_IE_Addons)
        End If
        
        ' Caution! Read next line carefully!!!
        For Each IEAddon_Subkey In Enumerate_Registry("Subkeys", Aux_SubKey)
            ' Gets the CLSID of the IE Addon
            Log_Message("Debug", IEAddon_Subkey)
            ' The CLSID key's default value serves as the add-on name. "NotFound" is the value
            ' this code checks for a missing key, and on a 64-bit OS the lookup is retried under
            ' Wow6432Node.
            IEAddon_Name = Registry_Read_Silent("HKEY_CLASSES_ROOT\CLSID\" & IEAddon_Subkey & "\")

            If IEAddon_Name = "NotFound" Then
                If InStr(OS_Architecture, "64") Then
                    IEAddon_Name = Registry_Read_Silent("HKEY_CLASSES_ROOT\Wow6432Node\CLSID\" & IEAddon_Subkey & "\")
                End If
            End If
            If Not Is_Empty(IEAddon_Name) Then
                ' Any HKEY_CURRENT_USER\ prefix is stripped and then added back, so Aux_SubKey
                ' works with or without the hive: "HKEY_CURRENT_USER\Software\X" and "{id}" give
                ' "HKEY_CURRENT_USER\Software\X\{id}\Flags".
                Dim IEAddon_Flags_Path = "HKEY_CURRENT_USER\" & Replace(Aux_SubKey & "\" & IEAddon_Subkey, "HKEY_CURRENT_USER\", "") & "\Flags"

                IEAddon_Flags = Registry_Read_Silent(IEAddon_Flags_Path)

                ' Only a Flags value equal to "1" counts as disabled, so an add-on with no Flags
                ' value is treated as enabled.
                Dim IEAddon_Enabled = IEAddon_Flags <> "1"

                Dim IEAddon_Tracked = Is_On_List(License_PackagesToTrack, IEAddon_Name, "<>")
                Log_Message("Normal", IEAddon_Name & " - Enabled: " & IEAddon_Enabled & " - " & IEAddon_Flags)

                ' Check if this IE Add-On is on the package of such add-ons that should be tracked 
                ' Also checks if the IE Addon is enabled
                If IEAddon_Enabled Then
                    ReDim Preserve Installed_IE_Addons(Index + 1)
                    ' Fields in order: tag, display name, type, registry path, "N/A", "False" and
                    ' the tracked flag.
                    Installed_IE_Addons(Index) = "SoftInv:" & vbTab & "IEAddOn: " & IEAddon_Name & vbTab & "IEAddon" & vbTab & Aux_SubKey & "\" & IEAddon_Subkey & vbTab & "N/A" & vbTab & "False" & vbTab & IEAddon_Tracked
                    Index += 1

                    If Is_Licensed Then
                        If Is_On_List(License_IEAddOnsToDisable, IEAddon_Name, "<>") Then
                            Log_Message("Normal", "Disabling " & IEAddon_Name & " - " & Aux_SubKey & "\" & IEAddon_Subkey)
                            Log_Indent("+")
                            ' Writing DWORD 1 produces the state that the Enabled test treats as
                            ' disabled, so later runs skip this add-on. The record for this run
                            ' has already been added.
                            Registry_Write("HKEY_CURRENT_USER", Replace(Aux_SubKey & "\" & IEAddon_Subkey, "HKEY_CURRENT_USER\", ""), "Flags", 1, "DWord")

                            Log_Indent("-")
                        End If
                    End If
                End If
            End If
        Next IEAddon_Subkey

        Advance_ProgressBar(5)
        Log_Indent("-")
    End Sub

    Public Sub Housekeeping_Files_And_Folders()

        Log_Separator()
        Detail_Feedback(Get_Text("Housekeeping Files and Folders"))
        Log_Indent("+")

        Dim FILE_NAME As Object, FOLDER_NAME As Object
        Dim AppData_Folder = System_Folder_Path("ApplicationData")
        Dim LocalAppData_Folder = System_Folder_Path("LocalApplicationData")

        ' Work on Files

        Log_Message("Normal", "Files")

        Log_Indent("+")

        For Each FILE_NAME In Split_List(License_FilesToDelete, ";")
            ' Uppercasing the entry and every placeholder makes placeholder matching
            ' case-insensitive.
            FILE_NAME = UCase(FILE_NAME)

            ' Replace environment variables

            FILE_NAME = Replace(FILE_NAME, UCase("%OS_Folder%"), UCase(OS_Folder))
            ' %AppData% maps to the parent of Roaming, so "...\AppData\Roaming" becomes
            ' "...\APPDATA".
            FILE_NAME = Replace(FILE_NAME, UCase("%AppData%"), UCase(Replace(AppData_Folder, "\Roaming", "")))
            FILE_NAME = Replace(FILE_NAME, UCase("%Program_Files_Current%"), UCase(Program_Files_Current))
            FILE_NAME = Replace(FILE_NAME, UCase("%Program_Files_32%"), UCase(Program_Files_32))
            FILE_NAME = Replace(FILE_NAME, UCase("%Program_Files_64%"), UCase(Program_Files_64))
            FILE_NAME = Replace(FILE_NAME, UCase("%CommonDesktop%"), UCase(System_Folder_Path("CommonDesktop")))
            FILE_NAME = Replace(FILE_NAME, UCase("%Desktop%"), UCase(System_Folder_Path("Desktop")))

            If File_Exists(FILE_NAME) Then
                ' A process named after the file's base name is terminated before deletion, so
                ' "...\FOO.EXE" ends "FOO" first.
                Terminate_Process(IO.Path.GetFileNameWithoutExtension(FILE_NAME))
                Delete_File(FILE_NAME)
            End If

        Next FILE_NAME

        ' These two folders are pruned on every run, regardless of the license lists.
        Delete_Older_Files(System_Folder_Path("Downloads"), "", "", 30)
        Delete_Older_Files(System_Folder_Path("UserProfile") & "\AppData\Roaming\Apple Computer\Logs", "", "", 30)

        Log_Indent("-")

        ' Work on Folders

        Log_Message("Normal", "Folders")

        Log_Indent("+")

        For Each FOLDER_NAME In Split_List(License_FoldersToDelete, ";")
            FOLDER_NAME = UCase(FOLDER_NAME)

            ' Replace environment variables

            FOLDER_NAME = Replace(FOLDER_NAME, UCase("%OS_Folder%"), UCase(OS_Folder))
            ' Unlike the file list, the desktop placeholders are not expanded here, so folder
            ' entries that use them stay literal.
            FOLDER_NAME = Replace(FOLDER_NAME, UCase("%AppData%"), UCase(Replace(AppData_Folder, "\Roaming", "")))
            FOLDER_NAME = Replace(FOLDER_NAME, UCase("%Program_Files_Current%"), UCase(Program_Files_Current))
            FOLDER_NAME = Replace(FOLDER_NAME, UCase("%Program_Files_32%"), UCase(Program_Files_32))
            FOLDER_NAME = Replace(FOLDER_NAME, UCase("%Program_Files_64%"), UCase(Program_Files_64))

            If Folder_Exists(FOLDER_NAME) Then
                Delete_Folder(FOLDER_NAME)
            End If

        Next FOLDER_NAME

        Try
            If Folder_Exists(System_Folder_Path("UserProfile") & "\AppData") Then
                For Each SubFold In Aux_FSO.GetFolder(System_Folder_Path("UserProfile") & "\AppData").SubFolders
                    ' Only Local, Roaming and LocalLow are expected, and the name comparison is
                    ' case-sensitive. Any failure while enumerating is swallowed by the empty
                    ' Catch.
                    If SubFold.Name <> "Local" And SubFold.Name <> "Roaming" And SubFold.Name <> "LocalLow" Then
                        Log_Error_Message("Unexpected folder found: " & SubFold.Path, 0, 0)
                        Add_Package_To_Report(SubFold.Path, "Unexpected folder found: " & SubFold.Path)
                    End If
                Next

            End If
        Catch
            ' Nothing to do here
        End Try

        ' Delete temporary folder contents
        Log_Indent("-")

        Dim Should_Empty_Cache As Object = False

        ' The caches are emptied on Idle runs on a Tuesday, or on any requested function whose
        ' name contains "Backup", with case ignored.
        Should_Empty_Cache = Should_Empty_Cache Or (UCase(Requested_Function) = UCase("Idle") And (Weekday(Now) = vbTuesday))
        Should_Empty_Cache = Should_Empty_Cache Or (InStr(UCase(Requested_Function), UCase("Backup")) <> 0)

        If Should_Empty_Cache Then
            Log_Message("Normal", "Temporary Folders")

            Log_Indent("+")

            ' The command processor call runs before the cache folders below are emptied.
            Launch_External_Command(Command_Processor, " /C RunDll32.exe InetCpl.cpl,ClearMyTracksByProcess 8", True, True, False)

            Empty_Folder(System_Folder_Path("InternetCache"))
            Empty_Folder(LocalAppData_Folder & "\Google\Chrome\User Data\Default\Cache")
            Empty_Folder(LocalAppData_Folder & "\Mozilla\Firefox\Profiles")
            Empty_Folder(LocalAppData_Folder & "\CrashDumps")
            Empty_Folder(LocalAppData_Folder & "\Temp")
            Empty_Folder(LocalAppData_Folder & "\Tmp")
            Empty_Folder(OS_System_Folder_Current & "\Temp")
            Empty_Folder(OS_System_Folder_Current & "\Temp")
            Empty_Folder(Environment.ExpandEnvironmentVariables("%Temp%"))
            Empty_Folder(Environment.ExpandEnvironmentVariables("%Tmp%"))

            Log_Indent("-")

        End If

        Advance_ProgressBar(5)

        ' This closes the indentation opened at the start, after the progress bar has advanced by
        ' 5.
        Log_Indent("-")

    End Sub

End Module
