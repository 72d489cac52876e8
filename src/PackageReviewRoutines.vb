''' <summary>
''' Holds the product-specific steps run around a package check, plus the generic uninstall path.
''' Pre_Verification_Tasks and Post_Verification_Tasks each choose a branch by comparing the
''' upper-cased product name with upper-cased literals, and send results back through ByRef
''' parameters. The post step changes registry values, services or preference files, and for virus
''' scanners it finds the definitions, reads their last-modified time and passes it to
''' Definitions_Update_Process. Standard_Uninstall collects the registry keys for a product and
''' calls Standard_Single_Uninstall on each one. That method rewrites the stored uninstall command
''' into a quiet, quoted form, runs it, optionally calls Run_MSI_Uninstall, then re-reads the key to
''' judge success. Each Log_Indent("+") here is matched by a Log_Indent("-") later in the same
''' block, which keeps the log nesting balanced.
''' </summary>
Module PackageReviewRoutines

    ''' <summary>
    ''' Runs before the version check. Only one product group has a branch, so every other name
    ''' falls through the Select and changes nothing. The only value changed is Aux_Current_Version,
    ''' and because it is ByRef the caller sees the change.
    ''' </summary>
    Public Sub Pre_Verification_Tasks(ByRef Aux_Product_Name, ByRef Aux_Minimum_Version, ByRef Aux_Current_Version, ByRef Aux_Registration_Names, ByRef Aux_Install_File, ByRef Aux_Uninstall_Before_Update)

        ' UCase on both sides makes the match case-insensitive. The two literals in the Case list
        ' are two spellings of the same product, each matched exactly as written.
        Select Case UCase(Aux_Product_Name)

            Case UCase("Compatibility Pack for the 2007 Office system"), UCase("Microsoft Office Compatiblity Pack")

                ' -----------------------------------------------------------------------------
                ' Compatibility Pack: only update if Microsoft Office is installed
                ' -----------------------------------------------------------------------------

                Log_Message("Normal", "Pre-verification tasks")
                Log_Indent("+")

                ' Looks up the installed version of the standard suite edition. That edition's
                ' package-definition values supply extra registration names and exceptions to
                ' Get_Registered_Key, and the key it returns is passed on to
                ' Get_Registered_Version.
                Dim Aux_Office_Version = Get_Registered_Version("Microsoft Office Standard", "Microsoft Office Standard", Get_Registered_Key("Microsoft Office Standard", Get_Package_Definition_Value("Microsoft Office Standard", "Other_Registration_Names", ""), Get_Package_Definition_Value("Microsoft Office Standard", "Registration_Exceptions", ""), False), True)
                ' The professional edition is queried only when the standard one gave an empty
                ' version, so the first edition found wins.
                If Is_Empty(Aux_Office_Version) Then Aux_Office_Version = Get_Registered_Version("Microsoft Office Professional", "Microsoft Office Professional", Get_Registered_Key("Microsoft Office Professional", Get_Package_Definition_Value("Microsoft Office Professional", "Other_Registration_Names", ""), Get_Package_Definition_Value("Microsoft Office Professional", "Registration_Exceptions", ""), False), True)
                ' When neither edition is found, the current version becomes the literal NotFound
                ' and is written back through the ByRef parameter. When one is found,
                ' Aux_Current_Version keeps the value the caller passed.
                If Is_Empty(Aux_Office_Version) Then Aux_Current_Version = "NotFound"

                Log_Indent("-")

        End Select

    End Sub

    ''' <summary>
    ''' Runs after a package has been verified. Aux_Just_Installed is the only parameter taken by
    ''' value. All definition-update branches except one skip their work when it is true, while the
    ''' configuration branches always run. Aux_Registered_Key is a registry key path; values such as
    ''' DisplayIcon, InstallLocation and UninstallString are read by appending "\" and the value
    ''' name to it.
    ''' </summary>
    Public Sub Post_Verification_Tasks(ByRef Aux_Product_Name, ByRef Aux_Minimum_Version, ByRef Aux_Install_File, ByRef Aux_Install_Command, ByRef Aux_Current_Version, ByRef Aux_Uninstall_Before_Update, ByRef Aux_Registered_Key, Aux_Just_Installed)

        ' These are declared without As, so each one is an Object that holds whatever is assigned
        ' to it. Aux_Output_File is a COM stream in one branch and a text file in another.
        ' Aux_Increment is a loop counter in one branch and a command-line argument string in
        ' another.
        Dim Aux_Definitions_Folder, Aux_Current_Definitions_Date, Aux_Output_File, Aux_Increment, Aux_Executable
        Dim Aux_Path As String
        ' Package identifier for the definition updates: the name and version joined by a space.
        ' Trim drops the trailing space when the version is empty, so name X with an empty version
        ' gives X.
        Dim Aux_PackageID = Trim(Aux_Product_Name & " " & Aux_Current_Version)

        ' Branches match on the upper-cased name. A name with no Case does nothing.
        Select Case UCase(Aux_Product_Name)

            Case UCase("Adobe Flash Player Active X")

                ' -----------------------------------------------------------------------------
                ' Adobe Flash Player Active X: disable auto-updates
                ' -----------------------------------------------------------------------------

                Try
                    ' ADODB.Stream in text mode (Type 2) with the utf-8 charset writes the
                    ' one-line setting to a temp file. An error here is swallowed, and the copy
                    ' steps below then fail inside their own Try blocks.
                    Aux_Output_File = CreateObject("ADODB.Stream")
                    Aux_Output_File.Type = 2
                    Aux_Output_File.Charset = "utf-8"
                    Aux_Output_File.Open()
                    Aux_Output_File.WriteText("AutoUpdateDisable=1")
                    Aux_Output_File.SaveToFile(Temp_Folder & "\mms.cfg")
                    Aux_Output_File.Close()
                Catch
                End Try
                Try
                    ' Each target folder gets its own Try, so a failure for one system folder does
                    ' not stop the copies to the others. CopyFile with a trailing backslash on the
                    ' destination copies into that folder, and True overwrites any existing file.
                    If Folder_Exists(OS_System_Folder_32 & "\Macromed\Flash") Then Aux_FSO.CopyFile(Temp_Folder & "\mms.cfg", OS_System_Folder_32 & "\Macromed\Flash\", True)
                Catch
                End Try
                Try
                    If Folder_Exists(OS_System_Folder_64 & "\Macromed\Flash") Then Aux_FSO.CopyFile(Temp_Folder & "\mms.cfg", OS_System_Folder_64 & "\Macromed\Flash\", True)
                Catch
                End Try
                Try
                    If Folder_Exists(OS_System_Folder_Current & "\Macromed\Flash") Then Aux_FSO.CopyFile(Temp_Folder & "\mms.cfg", OS_System_Folder_Current & "\Macromed\Flash\", True)
                Catch
                End Try
                ' The temp file is deleted after all three targets have been tried, whether or not
                ' any copy succeeded.
                Call Delete_File(Temp_Folder & "\mms.cfg")

            Case UCase("Adobe Reader")

                ' -----------------------------------------------------------------------------
                ' Adobe Reader: disable auto-updates
                ' -----------------------------------------------------------------------------

                Log_Message("Normal", "Post-Verification tasks")
                Log_Indent("+")

                ' The first two values go under the current user's hive and the next two under the
                ' machine hive. Registry_Software_32 gives the software root prefix for both.
                ' Values are passed as the string "1" or the number 0, both typed as DWORD.
                Registry_Write("HKEY_CURRENT_USER", Registry_Software_32 & "\Adobe\Acrobat Reader\10.0\AdobeViewer", "EULA", "1", "DWORD")
                Registry_Write("HKEY_CURRENT_USER", Registry_Software_32 & "\Adobe\Acrobat Reader\10.0\AdobeViewer", "Launched", "1", "DWORD")

                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_32 & "\Adobe\Adobe ARM\1.0\ARM", "iCheckReader", 0, "DWORD")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_32 & "\Adobe\Adobe ARM\1.0\ARM", "iCheck", 0, "DWORD")
                ' bProtectedMode is written under the current-user hive, unlike the two check
                ' values above it.
                Registry_Write("HKEY_CURRENT_USER", Registry_Software_32 & "\Adobe\Adobe ARM\1.0\ARM", "bProtectedMode", 0, "DWORD")

                ' The update service is disabled as well as the registry switches being set.
                Call Service_Management("Adobe Acrobat Update Service", "Disable")

                Log_Indent("-")

            Case UCase("Avast")

                ' -----------------------------------------------------------------------------
                ' Avast!: update definitions
                ' -----------------------------------------------------------------------------
                If Not Aux_Just_Installed Then
                    ' The whole block is skipped right after an install. Only existing installs
                    ' get their services checked and their definitions refreshed.
                    Log_Message("Normal", "Post-Verification tasks")
                    Log_Indent("+")

                    Verify_Auto_StartUp_Services("avast")

                    Log_Message("Normal", "Verifying definitions")
                    Log_Indent("+")

                    Aux_Path = Aux_Registered_Key & "\DisplayIcon"
                    Aux_Definitions_Folder = Registry_Read(Aux_Path)
                    Aux_Definitions_Folder = IO.Path.GetDirectoryName(Aux_Definitions_Folder) & "\Defs"

                    ' Freshness is the last-modified time of one INI file, and that file path, not
                    ' the folder, is passed to Definitions_Update_Process. No updater executable
                    ' is given, so both command arguments are empty strings.
                    If File_Exists(Aux_Definitions_Folder & "\aswdefs.INI") Then
                        Aux_Current_Definitions_Date = Aux_FSO.GetFile(Aux_Definitions_Folder & "\aswdefs.INI").DateLastModified
                        Definitions_Update_Process(Aux_PackageID, "", "", Aux_Current_Definitions_Date, Aux_Definitions_Folder & "\aswdefs.INI", 5)
                    Else
                        ' A missing definitions source is both logged as an error and added to the
                        ' report. Every scanner branch below ends with the same pair of calls when
                        ' nothing is found.
                        Log_Error_Message(Aux_Product_Name & ": " & Get_Text("Can not find virus definitions folder") & ": " & Aux_Definitions_Folder, 3, 0)
                        Add_Package_To_Report(Aux_Product_Name, "Can not find virus definitions folder: " & Aux_Definitions_Folder)
                    End If

                    Log_Indent("-")

                    ' The folder at this path is removed under both the 32-bit and 64-bit
                    ' program-file roots. This runs whether or not the definitions were found.
                    Call Delete_Folder(Program_Files_32 & "\Alwil Software\Avast4")
                    Call Delete_Folder(Program_Files_64 & "\Alwil Software\Avast4")

                    Log_Indent("-")
                End If

            Case UCase("AVG Antivirus"), UCase("AVG Business Security")

                ' -----------------------------------------------------------------------------
                ' AVG: update definitions
                ' -----------------------------------------------------------------------------
                If Not Aux_Just_Installed Then
                    Log_Message("Normal", "Post-Verification tasks")
                    Log_Indent("+")

                    Verify_Auto_StartUp_Services("AVG")

                    Log_Message("Normal", "Verifying definitions")
                    Log_Indent("+")

                    ' Search order: the fixed defs folder under 32-bit program files, then under
                    ' 64-bit program files, then AvgAllUsersDir plus avi from the current and then
                    ' the 32-bit software root, then the year-named keys. The first folder that
                    ' exists is kept.
                    Aux_Definitions_Folder = Program_Files_32 & "\AVG\Antivirus\defs"
                    If Not Folder_Exists(Aux_Definitions_Folder) Then
                        Aux_Definitions_Folder = Program_Files_64 & "\AVG\Antivirus\defs"
                        If Not Folder_Exists(Aux_Definitions_Folder) Then

                            Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\AVG\AV\AvgAllUsersDir"
                            ' The registry value is joined to avi with no separator, so the value
                            ' must already end in a backslash to form a usable path.
                            Aux_Definitions_Folder = Registry_Read(Aux_Path) & "avi"
                            If Not Folder_Exists(Aux_Definitions_Folder) Then

                                Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\AVG\AV\AvgAllUsersDir"
                                Aux_Definitions_Folder = Registry_Read(Aux_Path) & "avi"
                                If Not Folder_Exists(Aux_Definitions_Folder) Then

                                    ' Tries year-named keys from next year back to five years ago.
                                    ' With current year Y, Aux_Increment from -1 to 5 gives Y+1,
                                    ' Y, Y-1 down to Y-5, seven years in all, each checked under
                                    ' the current root and then the 32-bit root. Exit For stops at
                                    ' the first folder that exists. Otherwise
                                    ' Aux_Definitions_Folder keeps the last candidate tried, which
                                    ' the error message then shows.
                                    For Aux_Increment = -1 To 5
                                        Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\AVG\AVG" & (Year(Now) - Aux_Increment) & "\AvgAllUsersDir"
                                        Aux_Definitions_Folder = Registry_Read(Aux_Path) & "avi"
                                        If Folder_Exists(Aux_Definitions_Folder) Then Exit For

                                        Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\AVG\AVG" & (Year(Now) - Aux_Increment) & "\AvgAllUsersDir"
                                        Aux_Definitions_Folder = Registry_Read(Aux_Path) & "avi"
                                        If Folder_Exists(Aux_Definitions_Folder) Then Exit For
                                    Next

                                End If

                            End If

                        End If
                    End If

                    ' The folder's own last-modified time serves as the definitions date. The
                    ' updater is chosen in this order: AVEmUpdate.EXE in 32-bit program files,
                    ' then in 64-bit program files, then under install_base_path, and finally
                    ' avgmfapx.exe with /AppMode=UPDATE under AvgDir.
                    If Folder_Exists(Aux_Definitions_Folder) Then
                        Aux_Current_Definitions_Date = Aux_FSO.GetFolder(Aux_Definitions_Folder).DateLastModified
                        If File_Exists(Program_Files_32 & "\AVG\Antivirus\AVEmUpdate.EXE") Then
                            Definitions_Update_Process(Aux_PackageID, Program_Files_32 & "\AVG\Antivirus\AVEmUpdate.EXE", "", Aux_Current_Definitions_Date, Aux_Definitions_Folder, 5)
                        ElseIf File_Exists(Program_Files_64 & "\AVG\Antivirus\AVEmUpdate.EXE") Then
                            Definitions_Update_Process(Aux_PackageID, Program_Files_64 & "\AVG\Antivirus\AVEmUpdate.EXE", "", Aux_Current_Definitions_Date, Aux_Definitions_Folder, 5)
                        Else
                            Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\AVG\Setup\install_base_path"
                            If File_Exists(Registry_Read(Aux_Path) & "\Antivirus\AVEmUpdate.EXE") Then
                                ' Registry_Read is called twice on the same path, once for the
                                ' existence test and once to build the command.
                                Definitions_Update_Process(Aux_PackageID, Registry_Read(Aux_Path) & "\Antivirus\AVEmUpdate.EXE", "", Aux_Current_Definitions_Date, Aux_Definitions_Folder, 5)
                            Else
                                Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\AVG\AV\AvgDir"
                                Definitions_Update_Process(Aux_PackageID, Registry_Read(Aux_Path) & "\avgmfapx.exe", "/AppMode=UPDATE", Aux_Current_Definitions_Date, Aux_Definitions_Folder, 5)
                            End If
                        End If
                    Else
                        Log_Error_Message(Aux_Product_Name & ": " & Get_Text("Can not find virus definitions folder") & ": " & Aux_Definitions_Folder, 3, 0)
                        Add_Package_To_Report(Aux_Product_Name, "Can not find virus definitions folder: " & Aux_Definitions_Folder)
                    End If

                    Log_Indent("-")

                    Log_Indent("-")
                End If

            Case UCase("BlueCoat K9")

                ' -----------------------------------------------------------------------------
                ' K9: enable auto-start services
                ' -----------------------------------------------------------------------------

                Log_Message("Normal", "Post-Verification tasks")
                Log_Indent("+")

                ' This branch only runs the service check. It does no definitions work and has no
                ' Aux_Just_Installed test.
                Verify_Auto_StartUp_Services("Blue Coat")

                Log_Indent("-")

            Case UCase("Freemake Video Converter")

                ' -----------------------------------------------------------------------------
                ' Freemake: disable auto-updates (Improver service)
                ' -----------------------------------------------------------------------------

                Log_Message("Normal", "Post-Verification tasks")
                Log_Indent("+")

                ' The update service is switched off through Service_Management. Nothing else is
                ' changed for this product.
                Call Service_Management("Freemake Improver", "Disable")

                Log_Indent("-")

            Case UCase("Java")

                ' -----------------------------------------------------------------------------
                ' Java: disable automatic updates
                ' -----------------------------------------------------------------------------

                Log_Message("Normal", "Post-Verification tasks")
                Log_Indent("+")

                ' Each of the three policy values is set to DWORD 0 under the current software
                ' root, and again under the explicit 32-bit and 64-bit roots below, so both
                ' registry views carry them.
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_Current & "\JavaSoft\Java Update\Policy", "EnableJavaUpdate", 0, "DWord")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_Current & "\JavaSoft\Java Update\Policy", "NotifyDownload", 0, "DWord")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_Current & "\JavaSoft\Java Update\Policy", "NotifyInstall", 0, "DWord")

                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_Current & "\JavaSoft\Java Update\Policy", "EnableJavaUpdate", 0, "DWord")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_Current & "\JavaSoft\Java Update\Policy", "NotifyDownload", 0, "DWord")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_Current & "\JavaSoft\Java Update\Policy", "NotifyInstall", 0, "DWord")

                ' SPONSORS is a string value. It is written only under the current root and the
                ' 32-bit root, not the 64-bit root.
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_Current & "\JavaSoft", "SPONSORS", "DISABLE", "String")

                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_32 & "\JavaSoft\Java Update\Policy", "EnableJavaUpdate", 0, "DWord")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_32 & "\JavaSoft\Java Update\Policy", "NotifyDownload", 0, "DWord")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_32 & "\JavaSoft\Java Update\Policy", "NotifyInstall", 0, "DWord")

                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_64 & "\JavaSoft\Java Update\Policy", "EnableJavaUpdate", 0, "DWord")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_64 & "\JavaSoft\Java Update\Policy", "NotifyDownload", 0, "DWord")
                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_64 & "\JavaSoft\Java Update\Policy", "NotifyInstall", 0, "DWord")

                Registry_Write("HKEY_LOCAL_MACHINE", Registry_Software_32 & "\JavaSoft", "SPONSORS", "DISABLE", "String")

                Log_Indent("-")

            Case UCase("Kaspersky Internet Security"), UCase("Kaspersky Anti-Virus")

                ' -----------------------------------------------------------------------------
                ' Kaspersky: update definitions
                ' -----------------------------------------------------------------------------
                If Not Aux_Just_Installed Then
                    Log_Message("Normal", "Post-Verification tasks")
                    Log_Indent("+")

                    Verify_Auto_StartUp_Services("Kaspersky")

                    Log_Message("Normal", "Verifying definitions")
                    Log_Indent("+")

                    Dim Aux_Folder_Name

                    ' Probes the DataRoot of each listed version, newest first. Aux_Folder_Name is
                    ' kept in step with the folder found because the same name builds the
                    ' ProductRoot path for AVP.COM further down.
                    Aux_Folder_Name = "AVP15.0.2"
                    Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\KasperskyLab\" & Aux_Folder_Name & "\environment\DataRoot"
                    Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Data"
                    If Not Folder_Exists(Aux_Definitions_Folder) Then
                        Aux_Folder_Name = "protected\AVP14"
                        Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\KasperskyLab\" & Aux_Folder_Name & "\environment\DataRoot"
                        Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Data"
                        If Not Folder_Exists(Aux_Definitions_Folder) Then
                            Aux_Folder_Name = "protected\AVP13"
                            Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\KasperskyLab\" & Aux_Folder_Name & "\environment\DataRoot"
                            Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Data"
                            If Not Folder_Exists(Aux_Definitions_Folder) Then
                                Aux_Folder_Name = "protected\AVP12"
                                Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\KasperskyLab\" & Aux_Folder_Name & "\environment\DataRoot"
                                Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Data"
                                If Not Folder_Exists(Aux_Definitions_Folder) Then
                                    Aux_Folder_Name = "protected\AVP11"
                                    Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\KasperskyLab\" & Aux_Folder_Name & "\environment\DataRoot"
                                    Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Data"
                                    If Not Folder_Exists(Aux_Definitions_Folder) Then
                                        ' When no version matches, both variables are set to
                                        ' NotFound. The report then shows that literal instead of
                                        ' the last probed path.
                                        Aux_Definitions_Folder = "NotFound"
                                        Aux_Folder_Name = "NotFound"
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Folder_Exists(Aux_Definitions_Folder) Then
                        Aux_Current_Definitions_Date = Aux_FSO.GetFolder(Aux_Definitions_Folder).DateLastModified
                        ' ProductRoot is read from the same version key as the matched DataRoot,
                        ' and AVP.COM is run with the argument Update.
                        Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\KasperskyLab\" & Aux_Folder_Name & "\environment\ProductRoot"
                        Definitions_Update_Process(Aux_PackageID, Registry_Read(Aux_Path) & "\AVP.COM", "Update", Aux_Current_Definitions_Date, Aux_Definitions_Folder, 5)
                    Else
                        Log_Error_Message(Aux_Product_Name & ": " & Get_Text("Can not find virus definitions folder") & ": " & Aux_Definitions_Folder, 3, 0)
                        Add_Package_To_Report(Aux_Product_Name, "Can not find virus definitions folder: " & Aux_Definitions_Folder)
                    End If

                    Log_Indent("-")

                    Log_Indent("-")
                End If

            Case UCase("McAfee Antivirus")

                ' -----------------------------------------------------------------------------
                ' McAfee: update definitions
                ' -----------------------------------------------------------------------------
                If Not Aux_Just_Installed Then
                    Log_Message("Normal", "Post-Verification tasks")
                    Log_Indent("+")

                    Verify_Auto_StartUp_Services("McAfee")

                    Log_Message("Normal", "Verifying definitions")
                    Log_Indent("+")

                    ' Candidates are a fixed ProgramData path, then the DAT folder under 64-bit
                    ' program files, then the one under 32-bit program files. The folder's
                    ' last-modified time is the date, and no updater command is passed.
                    Aux_Definitions_Folder = "C:\ProgramData\McAfee\VirusScan\DATA"
                    If Not Folder_Exists(Aux_Definitions_Folder) Then
                        Aux_Definitions_Folder = Program_Files_64 & "\McAfee\VirusScan\DAT"
                        If Not Folder_Exists(Aux_Definitions_Folder) Then
                            Aux_Definitions_Folder = Program_Files_32 & "\McAfee\VirusScan\DAT"
                            If Not Folder_Exists(Aux_Definitions_Folder) Then Aux_Definitions_Folder = "NotFound"
                        End If
                    End If

                    If Folder_Exists(Aux_Definitions_Folder) Then
                        Aux_Current_Definitions_Date = Aux_FSO.GetFolder(Aux_Definitions_Folder).DateLastModified
                        Definitions_Update_Process(Aux_PackageID, "", "", Aux_Current_Definitions_Date, Aux_Definitions_Folder, 5)
                    Else
                        Log_Error_Message(Aux_Product_Name & ": " & Get_Text("Can not find virus definitions folder") & ": " & Aux_Definitions_Folder, 3, 0)
                        Add_Package_To_Report(Aux_Product_Name, "Can not find virus definitions folder: " & Aux_Definitions_Folder)
                    End If

                    Log_Indent("-")

                    Log_Indent("-")
                End If

            Case UCase("Microsoft Security Client")

                ' -----------------------------------------------------------------------------
                ' Microsoft Security Client: update definitions and scan
                ' -----------------------------------------------------------------------------
                If Not Aux_Just_Installed Then
                    Log_Message("Normal", "Post-Verification tasks")
                    Log_Indent("+")

                    Verify_Auto_StartUp_Services("Microsoft Antimalware Service")
                    Verify_Auto_StartUp_Services("Windows Defender")

                    Log_Message("Normal", "Verifying definitions")
                    Log_Indent("+")

                    ' The signature location is read from the Antimalware key first. The Windows
                    ' Defender key is read only when that folder does not exist.
                    Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Microsoft Antimalware\Signature Updates\SignatureLocation"
                    Aux_Definitions_Folder = Registry_Read(Aux_Path)
                    If Not Folder_Exists(Aux_Definitions_Folder) Then
                        Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows Defender\Signature Updates\SignatureLocation"
                        Aux_Definitions_Folder = Registry_Read(Aux_Path)
                    End If
                    ' Scanner executable: MPCmdRun.EXE in the Windows Defender folder of
                    ' Program_Files_Current, else under InstallLocation\Antimalware, else directly
                    ' under InstallLocation. The last candidate is kept even if it is missing,
                    ' because it is also used for the scans below.
                    Aux_Executable = Program_Files_Current & "\Windows Defender\MPCmdRun.EXE"
                    If Not File_Exists(Aux_Executable) Then
                        Aux_Path = Aux_Registered_Key & "\InstallLocation"
                        Aux_Executable = Registry_Read(Aux_Path) & "\Antimalware\MPCmdRun.EXE"
                        If Not File_Exists(Aux_Executable) Then
                            Aux_Path = Aux_Registered_Key & "\InstallLocation"
                            Aux_Executable = Registry_Read(Aux_Path) & "\MPCmdRun.EXE"
                        End If
                    End If

                    ' The date comes from whichever delta file exists first, mpavdlta.vdm before
                    ' mpasdlta.vdm. That file's path is passed along with -SignatureUpdate.
                    If File_Exists(Aux_Definitions_Folder & "\mpavdlta.vdm") Then
                        Aux_Current_Definitions_Date = Aux_FSO.GetFile(Aux_Definitions_Folder & "\mpavdlta.vdm").DateLastModified
                        Definitions_Update_Process(Aux_PackageID, Aux_Executable, "-SignatureUpdate", Aux_Current_Definitions_Date, Aux_Definitions_Folder & "\mpavdlta.vdm", 5)
                    ElseIf File_Exists(Aux_Definitions_Folder & "\mpasdlta.vdm") Then
                        Aux_Current_Definitions_Date = Aux_FSO.GetFile(Aux_Definitions_Folder & "\mpasdlta.vdm").DateLastModified
                        Definitions_Update_Process(Aux_PackageID, Aux_Executable, "-SignatureUpdate", Aux_Current_Definitions_Date, Aux_Definitions_Folder & "\mpasdlta.vdm", 5)
                    Else
                        Log_Error_Message(Aux_Product_Name & ": " & Get_Text("Can not find virus definitions folder") & ": " & Aux_Definitions_Folder, 3, 0)
                        Add_Package_To_Report(Aux_Product_Name, "Can not find virus definitions folder: " & Aux_Definitions_Folder)
                    End If
                    ' The monthly full scan is keyed on a history-log line that contains the
                    ' current month's name. When Found_Text_On_File returns 0, the line is written
                    ' first and then the full scan (-Scan -2) is launched, so a later run in the
                    ' same month finds the marker and skips it.
                    If Found_Text_On_File(History_Log, "Endpoint Protection Full Scan - " & MonthName(Month(Now))) = 0 Then
                        Call Add_History_Log("System", "Scan: Endpoint Protection Full Scan - " & MonthName(Month(Now)))
                        Call Launch_External_Command(Aux_Executable, " -Scan -2", False, False, False)
                    Else
                        ' Once the month's full scan is logged, a quick scan (-Scan -1) runs only
                        ' on Tuesdays and Sundays. Its third Launch_External_Command argument is
                        ' True, where the full scan passes False.
                        If Now.DayOfWeek = DayOfWeek.Tuesday Or Now.DayOfWeek = DayOfWeek.Sunday Then
                            Log_Message("Normal", "Running a quick scan")
                            Call Launch_External_Command(Aux_Executable, " -Scan -1", True, False, False)
                        End If
                    End If

                    Log_Indent("-")

                    Log_Indent("-")
                End If

            Case UCase("Mozilla Firefox")

                ' -----------------------------------------------------------------------------
                ' Firefox: disable auto-updates in the profile preferences
                ' -----------------------------------------------------------------------------

                Log_Message("Normal", "Post-Verification tasks")
                Log_Indent("+")

                ' Works only in the current user's roaming application-data profiles folder. If
                ' that folder is absent, nothing is done. Each profile subfolder is handled
                ' separately.
                If Folder_Exists(System_Folder_Path("ApplicationData") & "\Mozilla\Firefox\Profiles") Then
                    Dim Aux_SubFolder, Aux_Input_File, Aux_Input_File_Name, Aux_Output_File_Name
                    Dim Aux_Line
                    For Each Aux_SubFolder In Aux_FSO.GetFolder(System_Folder_Path("ApplicationData") & "\Mozilla\Firefox\Profiles").SubFolders
                        If File_Exists(Aux_SubFolder.Path & "\Prefs.js") Then
                            Try
                                ' A Prefs.js larger than ten times Aux_Mb is deleted instead of
                                ' being rewritten. Errors while reading its size or deleting it
                                ' are ignored, and the File_Exists test that follows skips the
                                ' profile if the file is gone.
                                If Aux_FSO.GetFile(Aux_SubFolder.Path & "\Prefs.js").Size > 10 * Aux_Mb Then Delete_File(Aux_SubFolder.Path & "\Prefs.js")
                            Catch
                            End Try
                        End If
                        If File_Exists(Aux_SubFolder.Path & "\Prefs.js") Then
                            Aux_Input_File_Name = Aux_SubFolder.Path & "\Prefs.js"
                            Aux_Output_File_Name = Aux_SubFolder.Path & "\Prefs.jsnew"
                            ' OpenTextFile mode 1 opens for reading and mode 2 for writing. Both
                            ' use the Unicode flag that Is_Unicode returned for the input, so the
                            ' rewritten file keeps the input's encoding.
                            Aux_Input_File = Aux_FSO.OpenTextFile(Aux_Input_File_Name, 1, True, Is_Unicode(Aux_Input_File_Name))
                            Aux_Output_File = Aux_FSO.OpenTextFile(Aux_Output_File_Name, 2, True, Is_Unicode(Aux_Input_File_Name))

                            ' Copies the file line by line. Any line containing one of four update
                            ' keys is replaced with a fixed user_pref line. The ElseIf order
                            ' decides which replacement wins when a line matches several keys.
                            ' Keys not already present in the file are not added.
                            Do While Aux_Input_File.AtEndOfStream <> True
                                Aux_Line = Aux_Input_File.ReadLine
                                If InStr(Aux_Line, "app.update.channel") Then
                                    Aux_Output_File.WriteLine("user_pref(""app.update.channel"", ""default"");")
                                ElseIf InStr(Aux_Line, "app.update.auto") Then
                                    Aux_Output_File.WriteLine("user_pref(""app.update.auto"", ""false"");")
                                ElseIf InStr(Aux_Line, "app.update.enabled") Then
                                    Aux_Output_File.WriteLine("user_pref(""app.update.enabled"", ""false"");")
                                ElseIf InStr(Aux_Line, "app.update.silent") Then
                                    Aux_Output_File.WriteLine("user_pref(""app.update.silent"", ""false"");")
                                Else
                                    Aux_Output_File.WriteLine(Aux_Line)
                                End If
                            Loop

                            ' Both files must be closed before the delete and rename below, or
                            ' those file operations would meet open handles.
                            Aux_Input_File.Close()
                            Aux_Output_File.Close()

                            ' The original is deleted before the new file is renamed to Prefs.js.
                            ' If either step throws, the Catch leaves the files as they are at
                            ' that point.
                            Try
                                Delete_File(Aux_SubFolder.Path & "\Prefs.js")
                                Aux_FSO.GetFile(Aux_SubFolder.Path & "\Prefs.jsnew").Name = "Prefs.js"
                            Catch
                            End Try

                        End If
                    Next
                End If

                Log_Indent("-")

            Case UCase("PDF Creator")

                ' -----------------------------------------------------------------------------
                ' PDFCreator: disable auto-update
                ' -----------------------------------------------------------------------------

                Log_Message("Normal", "Post-Verification tasks")
                Log_Indent("+")

                ' The printer temp folder and the autosave folder are both set to the running
                ' user's expanded %Temp% path under the current-user hive. These keys use a plain
                ' Software path rather than a Registry_Software_* prefix.
                Registry_Write("HKEY_CURRENT_USER", "Software\PDFCreator\Program", "PrinterTemppath", Environment.ExpandEnvironmentVariables("%Temp%"), "String")
                Registry_Write("HKEY_CURRENT_USER", "Software\PDFCreator\Program", "AutosaveDirectory", Environment.ExpandEnvironmentVariables("%Temp%"), "String")

                ' UpdateInterval is written as the string 0, not as a DWORD, under the machine
                ' hive.
                Registry_Write("HKEY_LOCAL_MACHINE", "Software\PDFCreator\Program", "UpdateInterval", "0", "String")

                Log_Indent("-")

            Case UCase("Smart Defrag")

                ' -----------------------------------------------------------------------------
                ' Smart Defrag: start the application if not running
                ' -----------------------------------------------------------------------------

                Log_Message("Normal", "Post-Verification tasks")
                Log_Indent("+")

                ' The application-data folder at this path is deleted every time this branch runs,
                ' before the launch check.
                Call Delete_Folder(System_Folder_Path("ApplicationData") & "\IObit\IObit SmartDefrag")

                ' The program is started only with admin rights and only when Running_Tasks
                ' reports 0 matching processes. The DisplayIcon value is used as the executable
                ' path and launched with /STARTUP.
                If Local_Admin_Rights Then
                    If Running_Tasks("Smartdefrag") = 0 Then
                        Aux_Path = Aux_Registered_Key & "\DisplayIcon"
                        Call Launch_External_Command(Registry_Read(Aux_Path), " /STARTUP", True, False, False)
                    End If
                End If

                Log_Indent("-")

            Case UCase("Panda Free Antivirus")

                ' -----------------------------------------------------------------------------
                ' Panda Free Antivirus: update definitions
                ' -----------------------------------------------------------------------------

                Log_Message("Normal", "Post-Verification tasks")
                Log_Indent("+")

                ' This branch has no Aux_Just_Installed check, so it also runs straight after an
                ' install.
                Verify_Auto_StartUp_Services("Panda")

                Log_Message("Normal", "Verifying definitions")
                Log_Indent("+")

                ' The download folder is read from the current software root, then the 32-bit
                ' root, and finally a fixed ProgramData path is used.
                Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Panda Security\Nano Av\Live\DownloadFolder"
                Aux_Definitions_Folder = Registry_Read(Aux_Path)
                If Not Folder_Exists(Aux_Definitions_Folder) Then
                    Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\Panda Security\Nano Av\Live\DownloadFolder"
                    Aux_Definitions_Folder = Registry_Read(Aux_Path)
                End If
                If Not Folder_Exists(Aux_Definitions_Folder) Then Aux_Definitions_Folder = "C:\\ProgramData\\Panda Security\\Panda Security Protection\\Download"

                If Folder_Exists(Aux_Definitions_Folder) Then
                    Dim Aux_SubFolder
                    ' The newest-subfolder search starts from a floor 1000 days back. Each
                    ' subfolder newer than the running value replaces it. With no subfolders, or
                    ' only older ones, the date passed on is 1000 days before now.
                    Aux_Current_Definitions_Date = DateAdd(DateInterval.Day, -1000, Now())
                    For Each Aux_SubFolder In Aux_FSO.GetFolder(Aux_Definitions_Folder).Subfolders
                        If Aux_SubFolder.DateLastModified > Aux_Current_Definitions_Date Then Aux_Current_Definitions_Date = Aux_SubFolder.DateLastModified
                    Next
                    Definitions_Update_Process(Aux_PackageID, "", "", Aux_Current_Definitions_Date, Aux_Definitions_Folder, 5)
                Else
                    Log_Error_Message(Aux_Product_Name & ": " & Get_Text("Can not find virus definitions folder") & ": " & Aux_Definitions_Folder, 3, 0)
                    Add_Package_To_Report(Aux_Product_Name, "Can not find virus definitions folder: " & Aux_Definitions_Folder)
                End If

                Log_Indent("-")

                Log_Indent("-")

            Case UCase("Norton Antivirus")

                ' -----------------------------------------------------------------------------
                ' Norton: update definitions
                ' -----------------------------------------------------------------------------
                If Not Aux_Just_Installed Then
                    Log_Message("Normal", "Post-Verification tasks")
                    Log_Indent("+")

                    Verify_Auto_StartUp_Services("Symantec")
                    Verify_Auto_StartUp_Services("LiveUpdate")
                    Verify_Auto_StartUp_Services("Norton")

                    Log_Message("Normal", "Verifying definitions")
                    Log_Indent("+")

                    ' Floor for the newest-subfolder search below. If no subfolder is newer than
                    ' 365 days ago, this value is what Definitions_Update_Process receives.
                    Aux_Current_Definitions_Date = Now.AddDays(-365)

                    ' The first candidate joins InstallLocation, a fixed data subfolder,
                    ' DisplayVersion and the WebProtectionDefs subpath. A literal %PROGRAMFILES%
                    ' token in the stored value is then replaced by the 32-bit program-files path.
                    Aux_Path = Aux_Registered_Key & "\InstallLocation"
                    Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\NortonData\"
                    Aux_Path = Aux_Registered_Key & "\DisplayVersion"
                    Aux_Definitions_Folder = Aux_Definitions_Folder & Registry_Read(Aux_Path) & "\Definitions\WebProtectionDefs"
                    Aux_Definitions_Folder = Replace(Aux_Definitions_Folder, "%PROGRAMFILES%", Program_Files_32)

                    If Not Folder_Exists(Aux_Definitions_Folder) Then

                        ' Each fallback below is tried only when the previous folder does not
                        ' exist. The common application-data locations come before the
                        ' CommonFilesDir registry values.
                        Aux_Definitions_Folder = System_Folder_Path("CommonApplicationData") & "\Symantec\Symantec Endpoint Protection\CurrentVersion\Data\Definitions\VirusDefs"
                        If Not Folder_Exists(Aux_Definitions_Folder) Then

                            Aux_Definitions_Folder = System_Folder_Path("CommonApplicationData") & "\Symantec\Definitions\VirusDefs"
                            If Not Folder_Exists(Aux_Definitions_Folder) Then

                                Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows\CurrentVersion\CommonFilesDir"
                                Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Symantec Shared\VirusDefs"
                                If Not Folder_Exists(Aux_Definitions_Folder) Then

                                    Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows\CurrentVersion\CommonFilesDir (x86)"
                                    Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Symantec Shared\VirusDefs"
                                    If Not Folder_Exists(Aux_Definitions_Folder) Then

                                        Aux_Path = Aux_Registered_Key & "\UninstallString"
                                        Aux_Definitions_Folder = Registry_Read(Aux_Path)
                                        ' Pulls the first {...} token out of UninstallString.
                                        ' Appending { to the searched text makes InStr return one
                                        ' past the end when no brace exists, so Mid yields an
                                        ' empty string instead of failing. For example,
                                        ' MsiExec.exe /X{AB-12} gives {AB-12}, which then names a
                                        ' subkey under the vendor key.
                                        Aux_Definitions_Folder = Mid(Aux_Definitions_Folder, InStr(Aux_Definitions_Folder & "{", "{"), 1000)
                                        Aux_Definitions_Folder = Left(Aux_Definitions_Folder, InStr(Aux_Definitions_Folder, "}"))
                                        Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Norton\" & Aux_Definitions_Folder & "\APPDATA"
                                        Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Definitions\VirusDefs"
                                        If Not Folder_Exists(Aux_Definitions_Folder) Then

                                            ' Same token extraction, now looked up under the
                                            ' 32-bit software root instead of the current root.
                                            Aux_Path = Aux_Registered_Key & "\UninstallString"
                                            Aux_Definitions_Folder = Registry_Read(Aux_Path)
                                            Aux_Definitions_Folder = Mid(Aux_Definitions_Folder, InStr(Aux_Definitions_Folder & "{", "{"), 1000)
                                            Aux_Definitions_Folder = Left(Aux_Definitions_Folder, InStr(Aux_Definitions_Folder, "}"))
                                            Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\Norton\" & Aux_Definitions_Folder & "\APPDATA"
                                            Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Definitions\VirusDefs"
                                            If Not Folder_Exists(Aux_Definitions_Folder) Then

                                                ' The InstalledApps value gets Definitions appended,
                                                ' and every Engine in the path is replaced by the
                                                ' data folder name. The last fallback reads
                                                ' LastUsedDefs from a service's Parameters key under
                                                ' ControlSet001.
                                                Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\Symantec\InstalledApps\NAV"
                                                Aux_Definitions_Folder = Registry_Read(Aux_Path) & "\Definitions"
                                                Aux_Definitions_Folder = Replace(Aux_Definitions_Folder, "Engine", "NortonData")
                                                If Not Folder_Exists(Aux_Definitions_Folder) Then

                                                    Aux_Path = "HKEY_LOCAL_MACHINE\SYSTEM\ControlSet001\services\eeCtrl\Parameters\LastUsedDefs"
                                                    Aux_Definitions_Folder = Registry_Read(Aux_Path)
                                                    If Not Folder_Exists(Aux_Definitions_Folder) Then Aux_Definitions_Folder = "NotFound"
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Trims one trailing backslash so the paths built below, such as the folder
                    ' plus \*.tmp, get a single separator.
                    If Right(Aux_Definitions_Folder, 1) = "\" Then Aux_Definitions_Folder = Left(Aux_Definitions_Folder, Len(Aux_Definitions_Folder) - 1)

                    If Folder_Exists(Aux_Definitions_Folder) Then
                        ' .tmp files directly inside the definitions folder are deleted before the
                        ' subfolder dates are read.
                        Call Delete_File(Aux_Definitions_Folder & "\*.tmp")

                        Dim Aux_SubFolder
                        ' Each subfolder's name and date go to the debug log. The newest date
                        ' above the 365-day floor becomes the definitions date.
                        For Each Aux_SubFolder In Aux_FSO.GetFolder(Aux_Definitions_Folder).Subfolders
                            Log_Message("Debug", Aux_SubFolder.Name & " - " & Aux_SubFolder.DateLastModified)
                            If Aux_SubFolder.DateLastModified > Aux_Current_Definitions_Date Then Aux_Current_Definitions_Date = Aux_SubFolder.DateLastModified
                        Next

                        ' Updater search: LUALL.EXE under the SharedUsage path with -S, else
                        ' uistub.exe from SDKPath64 and then SDKPath, else uistub.exe under
                        ' InstallLocation\Engine, Engine32 or Engine64 plus DisplayVersion, all
                        ' with /lu. Aux_Increment holds the argument. Each step runs only if the
                        ' previous candidate is missing, so the last one tried is passed even if
                        ' it is absent.
                        Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\Symantec\SharedUsage\LiveUpdate"
                        Aux_Executable = Registry_Read(Aux_Path) & "\LUALL.EXE"
                        Aux_Increment = "-S"
                        If Not File_Exists(Aux_Executable) Then
                            Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Norton\SecurityStatusSDK\SDKPath64"
                            Aux_Executable = Replace(Registry_Read(Aux_Path), "\SDKCmn.dll", "\uistub.exe")
                            Aux_Increment = "/lu"
                        End If

                        If Not File_Exists(Aux_Executable) Then
                            Aux_Path = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Norton\SecurityStatusSDK\SDKPath"
                            Aux_Executable = Replace(Registry_Read(Aux_Path), "\SDKCmn.dll", "\uistub.exe")
                            Aux_Increment = "/lu"
                        End If

                        If Not File_Exists(Aux_Executable) Then
                            Aux_Path = Aux_Registered_Key & "\InstallLocation"
                            Aux_Executable = Registry_Read(Aux_Path) & "\Engine\"
                            Aux_Path = Aux_Registered_Key & "\DisplayVersion"
                            Aux_Executable = Aux_Executable & Registry_Read(Aux_Path) & "\uistub.exe"
                            Aux_Increment = "/lu"
                        End If

                        If Not File_Exists(Aux_Executable) Then
                            Aux_Path = Aux_Registered_Key & "\InstallLocation"
                            Aux_Executable = Registry_Read(Aux_Path) & "\Engine32\"
                            Aux_Path = Aux_Registered_Key & "\DisplayVersion"
                            Aux_Executable = Aux_Executable & Registry_Read(Aux_Path) & "\uistub.exe"
                            Aux_Increment = "/lu"
                        End If

                        If Not File_Exists(Aux_Executable) Then
                            Aux_Path = Aux_Registered_Key & "\InstallLocation"
                            Aux_Executable = Registry_Read(Aux_Path) & "\Engine64\"
                            Aux_Path = Aux_Registered_Key & "\DisplayVersion"
                            Aux_Executable = Aux_Executable & Registry_Read(Aux_Path) & "\uistub.exe"
                            Aux_Increment = "/lu"
                        End If

                        Call Definitions_Update_Process(Aux_PackageID, Aux_Executable, Aux_Increment, Aux_Current_Definitions_Date, Aux_Definitions_Folder, 5)
                    Else
                        Log_Error_Message(Aux_Product_Name & ": " & Get_Text("Can not find virus definitions folder") & ": " & Aux_Definitions_Folder, 3, 0)
                        Add_Package_To_Report(Aux_Product_Name, "Can not find virus definitions folder: " & Aux_Definitions_Folder)
                    End If

                    Log_Indent("-")

                    Log_Indent("-")
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Returns True when a final Get_Registered_Key lookup, using the same names and exceptions,
    ''' finds nothing left. The result is Is_Empty of that lookup. The product name is always added
    ''' to the registration names, so keys match on it as well as on any extra names.
    ''' </summary>
    Public Function Standard_Uninstall(Aux_Product_Name, Aux_Registration_Names, Aux_Registration_Exceptions, Aux_Install_File)

        Log_Message("Normal", "Standard Uninstall: " & Aux_Product_Name)
        Log_Indent("+")
        Log_Message("Debug", Aux_Product_Name & " - " & Aux_Registration_Names & " - " & Aux_Registration_Exceptions & " - " & Aux_Install_File)

        ' Both lists are passed through Clean_List with ; as the separator before any lookup. For
        ' example, product P with names A;B gives the cleaned form of P;A;B.
        Aux_Registration_Names = Clean_List(Aux_Product_Name & ";" & Aux_Registration_Names, ";")
        Aux_Registration_Exceptions = Clean_List(Aux_Registration_Exceptions, ";")

        Dim Aux_Key
        Dim Aux_Success, Aux_Registration_Key

        ' The key list is fetched here only for the log line. The loop then does a fresh lookup
        ' with the same arguments and uninstalls each key it returns, in order.
        Aux_Registration_Key = Get_Registered_Key(Aux_Product_Name, Aux_Registration_Names, Aux_Registration_Exceptions, True)
        Aux_Registration_Key = Clean_List(Aux_Registration_Key, ";")

        Log_Message("Normal", "Identified keys to uninstall: " & Aux_Registration_Key)
        For Each Aux_Key In Split_List(Get_Registered_Key(Aux_Product_Name, Aux_Registration_Names, Aux_Registration_Exceptions, True), ";")
            Call Standard_Single_Uninstall(Aux_Product_Name, Aux_Key, Aux_Install_File)
        Next

        ' Success is judged by a third lookup after every key has been processed, so a key that
        ' survives any single uninstall makes the result False.
        Aux_Success = Is_Empty(Get_Registered_Key(Aux_Product_Name, Aux_Registration_Names, Aux_Registration_Exceptions, True))

        Log_Indent("-")

        Standard_Uninstall = Aux_Success

    End Function

    ''' <summary>
    ''' Uninstalls one registry key, but only with local admin rights and when Is_Licensed is true;
    ''' otherwise it just logs the skip. It reads the quiet or normal uninstall string, rewrites it
    ''' to a silent quoted command, runs it, runs any cached MSI, does extra cleanup for some
    ''' products, then re-reads the key. If the package is still registered, it is reported and the
    ''' unmodified command is launched once more.
    ''' </summary>
    Public Sub Standard_Single_Uninstall(Aux_Product_Name, Aux_Key, Aux_Install_File)

        Dim Aux_Uninstall_Command, Aux_Install_Folder, Aux_Display_Name, Aux_Display_Version, Aux_Registered_Key
        Dim Aux_Processes_To_Terminate, Aux_Uninstall_Command_Line
        Dim Aux_Path As String

        Aux_Display_Name = ""
        ' Aux_Registered_Key holds only the value Last_Part returns for the key path. It is used
        ' for the display-name lookup and the damage report.
        Aux_Registered_Key = Last_Part(Aux_Key, "\")
        Aux_Display_Version = ""
        Aux_Uninstall_Command_Line = ""

        If Local_Admin_Rights Then

            If Is_Licensed Then

                Log_Message("Normal", "Standard Package Uninstall: " & Aux_Product_Name & " - " & Aux_Key)
                Log_Indent("+")

                If Not Is_Empty(Aux_Key) Then

                    ' QuietUninstallString is preferred. UninstallString is read only when the
                    ' quiet one is empty.
                    Aux_Path = Aux_Key & "\QuietUninstallString"
                    Aux_Uninstall_Command = Registry_Read(Aux_Path)
                    If Is_Empty(Aux_Uninstall_Command) Then
                        Aux_Path = Aux_Key & "\UninstallString"
                        Aux_Uninstall_Command = Registry_Read(Aux_Path)
                    End If
                    ' The unmodified command is kept in Aux_Uninstall_Command_Line for the second
                    ' attempt made when the post-check still finds the package.
                    Aux_Uninstall_Command_Line = Aux_Uninstall_Command
                    Log_Message("Normal", "Original uninstall command: " & Aux_Uninstall_Command_Line)

                    ' With no uninstall command, an empty key is simply deleted. Otherwise the
                    ' package is reported, and the key is deleted when its DisplayIcon file is
                    ' missing, and again when its InstallLocation folder is missing. A file or
                    ' folder that does exist is added to the report by its path.
                    If Is_Empty(Aux_Uninstall_Command) Then
                        If Registry_Key_Empty(Aux_Key) Then
                            Log_Message("Normal", "Deleting empty key: " & Aux_Key)
                            Call Registry_Delete_Key(Aux_Key)
                        Else
                            Add_Package_To_Report(Aux_Product_Name, "Failed to locate uninstall command: " & Aux_Product_Name & " - " & Aux_Key)
                            Dim Aux_Package_To_Report
                            Aux_Path = Aux_Key & "\DisplayIcon"
                            Aux_Package_To_Report = Registry_Read(Aux_Path)
                            If File_Exists(Aux_Package_To_Report) Then
                                Aux_Package_To_Report = Aux_FSO.GetFile(Aux_Package_To_Report).ParentFolder.Path
                                Add_Package_To_Report(Aux_Package_To_Report, "Failed to locate uninstall command: " & Aux_Product_Name & " - " & Aux_Package_To_Report)
                            Else
                                Log_Message("Normal", "Deleting garbage key: " & Aux_Key)
                                Call Registry_Delete_Key(Aux_Key)
                            End If
                            Aux_Path = Aux_Key & "\InstallLocation"
                            Aux_Package_To_Report = Registry_Read(Aux_Path)
                            If Folder_Exists(Aux_Package_To_Report) Then
                                Add_Package_To_Report(Aux_Package_To_Report, "Failed to locate uninstall command: " & Aux_Product_Name & " - " & Aux_Package_To_Report)
                            Else
                                Log_Message("Normal", "Deleting garbage key: " & Aux_Key)
                                Call Registry_Delete_Key(Aux_Key)
                            End If
                        End If
                    Else

                        ' Compute_Time is not declared in this method. It is set to False before
                        ' any process is ended or launched.
                        Compute_Time = False

                        ' Processes listed under Processes_To_Terminate in the package definition
                        ' are ended before the command runs. An empty value skips this step.
                        Aux_Processes_To_Terminate = Get_Package_Definition_Value(Aux_Product_Name, "Processes_To_Terminate", "")

                        If Aux_Processes_To_Terminate <> "" Then Call Terminate_Required_Processes(Aux_Processes_To_Terminate)

                        ' The ElseIf chain applies only the first rule that matches, so order
                        ' matters. A command matching several patterns, such as one that contains
                        ' both a browser path and MsiExec.EXE, gets only the earlier rule. Some
                        ' tests use case-sensitive InStr; others compare UCase forms.
                        If InStr(Aux_Uninstall_Command, "DriveImage") Then
                            ' Keeps only the first quoted executable and appends -s. For
                            ' "C:\x.exe" "y", InStr finds the closing quote at 10, Left takes 11
                            ' characters including the space, and Trim leaves "C:\x.exe".
                            Aux_Uninstall_Command = Trim(Left(Aux_Uninstall_Command, InStr(Aux_Uninstall_Command, Chr(34) + " " + Chr(34)) + 1)) + " -s"
                        ElseIf InStr(Aux_Uninstall_Command, "Mozilla Firefox") Then
                            Aux_Uninstall_Command = Aux_Uninstall_Command & " /s"
                        ElseIf InStr(Aux_Uninstall_Command, "Dropbox\Client") Then
                            Aux_Uninstall_Command = Aux_Uninstall_Command & " /s"
                        ElseIf InStr(UCase(Aux_Uninstall_Command), "GOOGLE\CHROME") Then
                            Aux_Uninstall_Command = Aux_Uninstall_Command & " --force-uninstall"
                        ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("\Yahoo")) Then
                            If InStr(Aux_Uninstall_Command, "/S") = 0 And InStr(Aux_Uninstall_Command, "/s") = 0 Then Aux_Uninstall_Command = Aux_Uninstall_Command & " /S"
                        ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("VLC")) Then
                            ' When there is no /S or /s, the whole command is wrapped in quotes
                            ' and /S is appended directly after the closing quote.
                            If InStr(Aux_Uninstall_Command, "/S") = 0 And InStr(Aux_Uninstall_Command, "/s") = 0 Then Aux_Uninstall_Command = Chr(34) & Aux_Uninstall_Command & Chr(34) & "/S"
                        ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("\Google Desktop Search")) Then
                            ' Any -uninstall is removed, the rest is trimmed and quoted, then
                            ' -uninstall -silent is appended. For example, C:\x\d.exe -uninstall
                            ' becomes "C:\x\d.exe" -uninstall -silent.
                            Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, "-uninstall", "")
                            Aux_Uninstall_Command = Trim(Aux_Uninstall_Command)
                            Aux_Uninstall_Command = Chr(34) & Aux_Uninstall_Command & Chr(34) & " -uninstall -silent"
                        ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("TheWeatherChannelCustomUninstall")) Then
                            Aux_Uninstall_Command = Chr(34) & Aux_Uninstall_Command & Chr(34)
                        ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("PDFCreator")) Then
                            If Folder_Exists("C:\Archivos de programa") Then Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, "\Program Files\", "\Archivos de programa\")
                            If InStr(Aux_Uninstall_Command, "/SILENT") = 0 And InStr(Aux_Uninstall_Command, "/silent") = 0 Then
                                Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, ".EXE", ".EXE /SILENT")
                                Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, ".exe", ".EXE /SILENT")
                                Aux_Uninstall_Command = Chr(34) & Replace(Aux_Uninstall_Command, ".EXE /SILENT", ".EXE" & Chr(34) & " /SILENT")
                            End If
                        ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("Bing Bar Installer")) <> 0 And InStr(UCase(Aux_Uninstall_Command), UCase("/SILENT")) = 0 Then
                            Aux_Uninstall_Command = Aux_Uninstall_Command & " /SILENT"
                        ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("Crawler")) <> 0 And InStr(UCase(Aux_Uninstall_Command), UCase("/SILENT")) = 0 Then
                            Aux_Uninstall_Command = Aux_Uninstall_Command & " /SILENT"
                        ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("Microsoft Security Client")) Then
                            Aux_Uninstall_Command = Aux_Uninstall_Command & " /S"
                        ElseIf InStr(Aux_Uninstall_Command, "\UNWISE.EXE") Or InStr(Aux_Uninstall_Command, "\unwise.EXE") Then
                            If InStr(Aux_Uninstall_Command, "/S") = 0 And InStr(Aux_Uninstall_Command, "/s") = 0 Then
                                Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, "\UNWISE.EXE", "\UNWISE.EXE /S")
                                Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, "\unwise.EXE", "\UNWISE.EXE /S")
                            End If
                        ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("MsiExec.EXE")) Then
                            ' Installer commands are turned into removals with a progress-only UI.
                            ' For example, MsiExec.exe /I{AB} becomes MsiExec.exe /X{AB} /Passive
                            ' /NoRestart. Each switch is appended only if no form of it is already
                            ' present in any case.
                            If InStr(UCase(Aux_Uninstall_Command), "/I") Then
                                Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, "/I", "/X")
                                Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, "/i", "/X")
                            End If
                            If InStr(UCase(Aux_Uninstall_Command), "/PASSIVE") = 0 Then
                                Aux_Uninstall_Command = Aux_Uninstall_Command & " /Passive"
                            End If
                            If InStr(UCase(Aux_Uninstall_Command), "/NORESTART") = 0 Then
                                Aux_Uninstall_Command = Aux_Uninstall_Command & " /NoRestart"
                            End If
                        Else
                            ' The generic fallbacks start here. uninstall.EXE, uninst.EXE and
                            ' OEMSetup.EXE get /S unless the product name contains DriveImage or
                            ' /S already appears in any case.
                            If InStr(UCase(Aux_Uninstall_Command), UCase("\uninstall.EXE")) Or InStr(UCase(Aux_Uninstall_Command), UCase("\uninst.EXE")) Or InStr(UCase(Aux_Uninstall_Command), UCase("\OEMSetup.EXE")) Then
                                If InStr(UCase(Aux_Product_Name), UCase("DriveImage")) = 0 Then
                                    If InStr(UCase(Aux_Uninstall_Command), "/S") = 0 Then Aux_Uninstall_Command = Aux_Uninstall_Command & " /S"
                                End If
                            ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("\mtbs.EXE c")) Then
                                ' For example, C:\t\mtbs.exe c becomes "C:\t\mtbs.exe" t. The text
                                ' up to .EXE, found case-insensitively with +3 covering EXE, is
                                ' quoted, and the trailing argument is replaced with t.
                                Aux_Uninstall_Command = Chr(34) & Left(Aux_Uninstall_Command, InStr(UCase(Aux_Uninstall_Command), ".EXE") + 3) & Chr(34) & " t"
                            ElseIf InStr(UCase(Aux_Uninstall_Command), UCase("Setup.exe /repair")) Then
                                ' A repair-style Setup.exe command becomes a removal by swapping
                                ' /repair for /uninstall /passive /norestart.
                                Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, "/repair", "/uninstall /passive /norestart")
                            ElseIf InStr(Aux_Uninstall_Command, ":\") = 0 Then
                                Aux_Path = Aux_Key & "\InstallLocation"
                                Aux_Install_Folder = Registry_Read(Aux_Path)
                                If Is_Empty(Aux_Install_Folder) Then
                                    Aux_Path = Aux_Key & "\DisplayIcon"
                                    Aux_Install_Folder = Registry_Read(Aux_Path)
                                    If Not Is_Empty(Aux_Install_Folder) Then Aux_Install_Folder = Replace(Aux_Install_Folder, Last_Part(Aux_Install_Folder, "\"), "")
                                End If
                                If Not Is_Empty(Aux_Install_Folder) Then
                                    Aux_Install_Folder = Trim(Aux_Install_Folder)
                                    If Right(Aux_Install_Folder, 1) <> "\" Then Aux_Install_Folder = Aux_Install_Folder & "\"
                                End If
                                If Not Is_Empty(Aux_Install_Folder) Then Aux_Uninstall_Command = Aux_Install_Folder & Aux_Uninstall_Command
                            End If
                        End If

                        If InStr(Aux_Uninstall_Command, Chr(34)) = 0 And InStr(UCase(Aux_Uninstall_Command), ".EXE") <> 0 Then
                            Aux_Uninstall_Command = Chr(34) & Left(Aux_Uninstall_Command, InStr(UCase(Aux_Uninstall_Command), ".EXE") + 3) & Chr(34) & " " & Mid(Aux_Uninstall_Command, InStr(UCase(Aux_Uninstall_Command), ".EXE") + 4, 1000)
                        End If

                        ' " /PROMPT" is removed case-sensitively after all the rewrites, wherever
                        ' it ended up.
                        Aux_Uninstall_Command = Replace(Aux_Uninstall_Command, " /PROMPT", "")

                        Call Show_MainForm()

                        ' The parent key path is found by removing \ plus the last segment from
                        ' the full key. The resulting name and version feed the history entry and
                        ' any later damage report.
                        Aux_Display_Name = Get_Key_Display_Name(Replace(Aux_Key, "\" & Aux_Registered_Key, ""), Aux_Registered_Key)
                        Aux_Display_Version = Get_Registered_Version(Aux_Product_Name, Aux_Display_Name, Aux_Key, False)
                        Call Add_History_Log("Normal", Get_Text("Removed") & ": " & Aux_Display_Name & " (" & Aux_Display_Version & ")")
                        Log_Message("Normal", "Adjusted uninstall command: " & Aux_Uninstall_Command)
                        ' The command runs through Command_Processor with /C, so the shell parses
                        ' the quoting and arguments built above.
                        Call Launch_External_Command(Command_Processor, " /C " & Aux_Uninstall_Command, False, True, False)
                        Call Pause_Execution(5)
                    End If
                Else
                    Log_Message("Debug", "Key not found")
                End If

                ' Run MSI uninstall
                If Aux_Install_File <> "" Then

                    ' When the install file name contains _ plus OS_Architecture_Sufix in any
                    ' case, that part is removed and the result is uninstalled first. Because
                    ' Replace works on the UCase form, app_S.msi with suffix S becomes APP.MSI.
                    ' The name as given is tried afterwards in every case.
                    If InStr(UCase(Aux_Install_File), "_" & UCase(OS_Architecture_Sufix)) Then
                        Call Run_MSI_Uninstall(Replace(UCase(Aux_Install_File), "_" & UCase(OS_Architecture_Sufix), ""))
                    End If
                    Call Run_MSI_Uninstall(Aux_Install_File)

                End If

                ' Additional Adobe Flash Player actions
                If Aux_Product_Name = "Adobe Flash Player Active X" Then
                    Dim Aux_Item
                    Log_Message("Normal", "Additional actions")
                    Log_Indent("+")
                    ' Besides the standard uninstall, the standalone uninstaller is run through
                    ' Generic_Uninstall with -uninstall.
                    Call Generic_Uninstall("Uninstall_Flash_Player.EXE", "-uninstall")
                    Try
                        ' Every file in the folder is unregistered silently with regsvr32 if it is
                        ' an .OCX, then has its attributes reset to normal and is deleted. The Try
                        ' ends the loop at the first error, such as a missing folder. The wildcard
                        ' deletes and the folder delete after it act as a second pass.
                        For Each Aux_Item In Aux_FSO.GetFolder(OS_System_Folder_32 & "\Macromed\Flash").Files
                            If UCase(IO.Path.GetExtension(Aux_Item.Name)) = ".OCX" Then Call Launch_External_Command(OS_RegSvr32_Path, " /u /s """ & Aux_Item.Path & """", True, True, False)
                            Call Set_Attributes(Aux_Item.Path, vbNormal)
                            Call Delete_File(Aux_Item.Path)
                        Next
                    Catch
                    End Try
                    Call Delete_File(OS_System_Folder_32 & "\Macromed\Flash\*.OCX")
                    Call Delete_File(OS_System_Folder_32 & "\Macromed\Flash\*.*")
                    Call Delete_Folder(OS_System_Folder_32 & "\Macromed\Flash")
                    Log_Indent("-")
                End If

                ' Additional Adobe Shockwave actions
                If InStr(UCase(Aux_Product_Name), UCase("Adobe Shockwave")) Then
                    Log_Message("Normal", "Additional actions")
                    Log_Indent("+")
                    ' Shockwave-named products also run their standalone uninstaller through
                    ' Generic_Uninstall with /Silent.
                    Call Generic_Uninstall("ShockWaveUninstall.EXE", "/Silent")
                    Log_Indent("-")
                End If

                ' Additional Searchs Protect actions
                If InStr(UCase(Aux_Product_Name), UCase("SearchProtect")) Or InStr(UCase(Aux_Product_Name), UCase("Search Protect")) Then
                    ' Product names containing either spelling get their service deleted and both
                    ' program-file folders removed. The key is deleted only if its DisplayIcon
                    ' file no longer exists.
                    Log_Message("Normal", "Additional actions")
                    Log_Indent("+")
                    Call Service_Management("CltMngSvc", "Delete")
                    Call Delete_Folder("C:\Program Files\SearchProtect")
                    Call Delete_Folder("C:\Program Files (x86)\SearchProtect")
                    Aux_Path = Aux_Key & "\DisplayIcon"
                    If Not File_Exists(Registry_Read(Aux_Path)) Then
                        Call Registry_Delete_Key(Aux_Key)
                    End If
                    Log_Indent("-")
                End If

                Log_Message("Debug", "Verifying if the uninstall process was succesful")
                Log_Indent("+")

                ' Post-check: the uninstall strings are re-read from the same key. A blank key
                ' gets the NotFound literal instead.
                If Not Is_Empty(Aux_Key) Then

                    Aux_Path = Aux_Key & "\QuietUninstallString"
                    Aux_Uninstall_Command = Registry_Read(Aux_Path)
                    If Is_Empty(Aux_Uninstall_Command) Then
                        Aux_Path = Aux_Key & "\UninstallString"
                        Aux_Uninstall_Command = Registry_Read(Aux_Path)
                    End If

                Else
                    Aux_Uninstall_Command = "NotFound"
                End If

                ' If a command is still registered but the recorded InstallLocation folder is
                ' gone, the key is deleted and the command is set to NotFound.
                If Not Is_Empty(Aux_Uninstall_Command) Then
                    Aux_Path = Aux_Key & "\InstallLocation"
                    Aux_Install_Folder = Registry_Read(Aux_Path)
                    If Not Is_Empty(Aux_Install_Folder) Then

                        If Not Folder_Exists(Aux_Install_Folder) Then

                            Call Registry_Delete_Key(Aux_Key)

                            Aux_Uninstall_Command = "NotFound"

                        End If

                    End If
                End If

                ' A key left with no uninstall command is removed only when Registry_Key_Empty
                ' reports it empty.
                If Not Is_Empty(Aux_Key) And Is_Empty(Aux_Uninstall_Command) Then
                    If Registry_Key_Empty(Aux_Key) Then
                        Call Registry_Delete_Key(Aux_Key)
                    End If
                End If

                ' A command that is still present here means the package is reported as damaged.
                ' The original command line, if one was read, is then launched once more.
                If Not Is_Empty(Aux_Uninstall_Command) Then
                    Add_Package_To_Report(Aux_Product_Name, "Damaged package can not be uninstalled: " & Aux_Display_Name & " - " & Aux_Display_Version & " - " & Aux_Registered_Key)
                    If Aux_Uninstall_Command_Line <> "" Then
                        Call Launch_External_Command(Command_Processor, " /C " & Aux_Uninstall_Command_Line, False, True, False)
                    End If
                Else
                    Log_Message("Debug", "Uninstall successful")
                End If


                Log_Indent("-")

                Log_Indent("-")

            Else

                Log_Message("Normal", "Not licensed. Skipping process")

            End If

        Else

            Log_Message("Normal", "Missing local admin rights. Skipping process")

        End If

    End Sub

    ''' <summary>
    ''' Acts only when the name contains .MSI in any case and the file exists in Media_Cache_Folder;
    ''' otherwise it does nothing and logs nothing. The cached path is quoted and passed to
    ''' MSIExec.EXE from OS_System_Folder_Current with /Uninstall /Passive /NoRestart.
    ''' </summary>
    Public Sub Run_MSI_Uninstall(Aux_Install_File)

        If InStr(UCase(Aux_Install_File), ".MSI") <> 0 And File_Exists(Media_Cache_Folder & "\" & Aux_Install_File) Then
            Log_Message("Normal", "Running MSI uninstall: " & Aux_Install_File)
            Log_Indent("+")

            Call Launch_External_Command(OS_System_Folder_Current & "\MSIExec.EXE", " /Uninstall """ & Media_Cache_Folder & "\" & Aux_Install_File & """ /Passive /NoRestart", False, True, False)

            Log_Indent("-")
        End If

    End Sub

End Module
