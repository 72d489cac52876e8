Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Security.AccessControl
Partial Module LocalRoutines

    ''' <summary>
    ''' Decides whether one package needs an install or upgrade, then carries it out. A series of
    ''' gates each may clear Found_Update, and a later gate never sets it back once cleared, except
    ''' the special-request block at 353, which runs only while it is False. Surviving packages are
    ''' downloaded, installed, verified and reported. Returns Exit_Command, which is True only when
    ''' the install block at 515 was entered. Calls itself at 576 for prerequisites, sharing every
    ''' global with the outer call.
    ''' </summary>
    Public Function Package_Review_Process(ByVal Aux_Product_Name As Object) As Object

        GlobalRoutines.Detail_Feedback(Aux_Product_Name)
        GlobalRoutines.Log_Indent("+")

        ' Passed back to the caller and set only at 528, once an install has actually begun.
        Dim Exit_Command As Object = False
        Dim Found_Update As Object = False
        Dim Confirmation_Timeout As Object
        Dim Results_Command As Object
        Dim Declined_Text As Object
        Dim Install_Result As Object = False

        ' Counts every package reviewed, whether or not it turns out to be installed.
        GlobalVariables.Total_Packages_Tested = GlobalVariables.Total_Packages_Tested + 1

        Dim History_Updated_Times As Object = 0
        Dim History_Text As Object = ""
        Dim Postpone_Upgrade As Object = False

        'Read package definition
        Dim PackageDefinition_New_Version As Object
        ' The target version for this OS version and architecture; every later comparison, history
        ' text and report uses it.
        PackageDefinition_New_Version = Get_Package_Minimum_Version(GlobalVariables.OS_Version, Aux_Product_Name, GlobalVariables.OS_Architecture)

        Dim PackageDefinition_InstallPath As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Install_File", "")
        Dim PackageDefinition_InstallCommand As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Install_Command", "")
        Dim PackageDefinition_RebootWarning As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Reboot_Warning", "")
        ' Read as a flag here but may still be forced to True at 358 for a reinstall request or at
        ' 414 after repeated failed attempts.
        Dim PackageDefinition_UnInstallBeforeUpdate As Object = Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "Uninstall_Before_Update", ""))

        Dim PackageDefinition_RegistrationNameList As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Other_Registration_Names", "")
        Dim PackageDefinition_RegistrationExeptionList As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Registration_Exceptions", "")

        Dim PackageDefinition_ArchitectureDependent As Object = Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "Architecture_Dependent", ""))
        Dim PackageDefinition_RequiredPackagesPrerequisites As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Prerequisites", "")
        Dim PackageDefinition_ProcessesToTerminate As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Processes_To_Terminate", "")

        Dim PackageDefinition_Endpoint_Protection As Object = Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "Endpoint_Protection", ""))
        Dim PackageDefinition_No_Admin_Execution As Object = Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "No_Admin_Execution", ""))
        Dim PackageDefinition_Ignore_Version_Change As Object = Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "Ignore_Version_Change", ""))
        Dim PackageDefinition_Exceptions As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "OS_Exceptions", "")
        Dim PackageDefinition_Mandatory As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "OS_Mandatory", "")
        Dim PackageDefinition_Patches As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Patches", "")
        Dim PackageDefinition_Last_Update As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Last_Update", "")

        'Detect registered key
        Dim Registered_Key_Actual As Object = "NotFound" 'Current package version key
        ' Both values start as "NotFound" and are replaced by the lookups below.
        Dim Registered_Version_Actual As Object = "NotFound" 'Current package version value

        'package version
        Registered_Key_Actual = Get_Registered_Key(Aux_Product_Name, PackageDefinition_RegistrationNameList, PackageDefinition_RegistrationExeptionList, False)

        Dim Version_File As Object = Get_Package_Definition_Value(CStr(Aux_Product_Name), "Version_File", "")
        ' Version lookup also runs when only a Version_File is defined, so a package with no
        ' matching uninstall entry can still be detected from a file's version.
        If Not Is_Empty(Registered_Key_Actual) Or Not Is_Empty(Version_File) Then Registered_Version_Actual = Get_Registered_Version(Aux_Product_Name, PackageDefinition_RegistrationNameList, Registered_Key_Actual, True)

        ' When a version was found without a key, a key path is built under the HKEY_LOCAL_MACHINE
        ' uninstall branch from the product name, so later steps always have a key to pass along.
        If Is_Empty(Registered_Key_Actual) Then If Not Is_Empty(Registered_Version_Actual) Then Registered_Key_Actual = "HKEY_LOCAL_MACHINE\" & GlobalVariables.Registry_Uninstall_Current & "\" & Aux_Product_Name


        ' Only a key with no readable version reaches the inner checks.
        If Not Is_Empty(Registered_Key_Actual) Then
            If Is_Empty(Registered_Version_Actual) Then
                ' An empty key is treated as a leftover and deleted.
                If Registry_Key_Empty(Registered_Key_Actual) Then
                    Log_Message("Normal", "Deleting empty key: " & Registered_Key_Actual)
                    Registry_Delete_Key(Registered_Key_Actual)
                Else
                    ' A non-empty key without a version is reported twice, under the product name
                    ' and under the key, so it shows up in either lookup.
                    Add_Package_To_Report(Aux_Product_Name, "Version not found for identified package key: " & Aux_Product_Name & " - " & Registered_Key_Actual)
                    Add_Package_To_Report(Registered_Key_Actual, "Version not found for identified package key: " & Aux_Product_Name & " - " & Registered_Key_Actual)
                End If
            End If
        End If

        'Pre Verification Tasks ---------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        PackageReviewRoutines.Pre_Verification_Tasks(Aux_Product_Name, PackageDefinition_New_Version, Registered_Version_Actual, PackageDefinition_RegistrationNameList, PackageDefinition_InstallPath, PackageDefinition_UnInstallBeforeUpdate)

        ' The install file name is rebuilt from the target version and the Architecture_Dependent
        ' flag. This happens after Pre_Verification_Tasks, which therefore receives the name as
        ' written in the definition.
        PackageDefinition_InstallPath = Add_Version_To_File_Name(PackageDefinition_InstallPath, PackageDefinition_New_Version, Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "Architecture_Dependent", "")))
        ' Must follow 309 so the command refers to the rebuilt file name.
        PackageDefinition_InstallCommand = Adjust_Install_Command(PackageDefinition_InstallCommand, PackageDefinition_InstallPath)

        'Verifications -------------------------------
        If Not Is_Empty(Registered_Version_Actual) Then 'package found
            ' An installed version lower than the target is an update, unless the definition sets
            ' Ignore_Version_Change.
            If Is_Lower_Version(Registered_Version_Actual, PackageDefinition_New_Version) Then 'Is Lower version
                If Not PackageDefinition_Ignore_Version_Change Then
                    Found_Update = True
                    Log_Message("Normal", Aux_Product_Name & ": " & "An upgrade from version " & Registered_Version_Actual & " to version " & PackageDefinition_New_Version & " is available")
                Else
                    Found_Update = False
                    Log_Message("Normal", Aux_Product_Name & ": " & "Ignoring possible upgrade from version " & Registered_Version_Actual & " to version " & PackageDefinition_New_Version)
                End If
            Else 'Package is up to date
                ' An installed version above the target is logged as an error only when version
                ' changes are not ignored; in every case of this branch no update is made.
                If Not PackageDefinition_Ignore_Version_Change Then If Is_Lower_Version(PackageDefinition_New_Version, Registered_Version_Actual) Then Log_Error_Message(Aux_Product_Name & " version is higher than supported: " & Registered_Version_Actual & " - " & PackageDefinition_New_Version, 0, 0)
                Found_Update = False
                Log_Message("Normal", Aux_Product_Name & " is up to date" & " (" & Registered_Version_Actual & ")")
            End If

            ' Counts installed packages, whether up to date or outdated.
            GlobalVariables.Total_Packages_Found = GlobalVariables.Total_Packages_Found + 1

        Else 'Package not installed
            Log_Message("Debug", "Package not installed")
            ' A package that is not installed is put in only when the current OS version partly
            ' matches an entry in OS_Mandatory.
            If Is_On_List(PackageDefinition_Mandatory, GlobalVariables.OS_Version, "Partial") Then 'Check if OS should have this package
                Log_Message("Normal", "OS Mandatory: " & PackageDefinition_Mandatory)
                Log_Message("Normal", Aux_Product_Name & ": " & "Package is mandatory for this OS (" & GlobalVariables.OS_Version & ")")
                Found_Update = True
            Else
                Found_Update = False
            End If
        End If

        'OS Exceptions verifications
        If Is_On_List(PackageDefinition_Exceptions, GlobalVariables.OS_Version, "Partial") Then
            ' OS exceptions override every earlier decision. The product is also removed from both
            ' special request lists so the request does not stay pending on an OS where it can
            ' never run.
            Log_Message("Normal", "OS Exceptions: " & PackageDefinition_Exceptions)
            Log_Message("Normal", Aux_Product_Name & ": " & "Package can not be managed in this OS (" & GlobalVariables.OS_Version & ")")
            Manage_List("License_PackagesToInstall", GlobalVariables.License_PackagesToInstall, "Remove", Aux_Product_Name)
            Manage_List("License_PackagesToReInstall", GlobalVariables.License_PackagesToReInstall, "Remove", Aux_Product_Name)
            Found_Update = False
        Else

            'Special packages handling
            If Not Found_Update Then
                'following lines will allow to manually control a reinstall of a incorrectly installed application from software center
                If Is_On_List(GlobalVariables.License_PackagesToReInstall, Aux_Product_Name, "Match") Then
                    Log_Message("Normal", "Special request: License_PackagesToReInstall " & Aux_Product_Name)
                    Manage_List("License_PackagesToReInstall", GlobalVariables.License_PackagesToReInstall, "Remove", Aux_Product_Name)
                    Found_Update = True
                    Registered_Version_Actual = "0.0.0.0"
                    PackageDefinition_UnInstallBeforeUpdate = True
                ElseIf Is_On_List(GlobalVariables.License_PackagesToInstall, Aux_Product_Name, "Match") Then
                    ' The install request is removed even when the package is already installed,
                    ' but it triggers an install only when no version was found.
                    Manage_List("License_PackagesToInstall", GlobalVariables.License_PackagesToInstall, "Remove", Aux_Product_Name)
                    'following lines will allow to manually control an install of an application not on hardware audit
                    If Is_Empty(Registered_Version_Actual) Then
                        Log_Message("Normal", "Special request: License_PackagesToInstall " & Aux_Product_Name)
                        Found_Update = True
                    End If
                End If
            End If

            'following lines keep some applications blocked for this endpoint
            If Found_Update Then
                ' The remove list blocks an update however it was decided above, including special
                ' requests and mandatory packages.
                If Is_On_List(GlobalVariables.License_PackagesToRemove, Aux_Product_Name, "Match") Then
                    Log_Message("Normal", "Special request: License_PackagesToRemove " & Aux_Product_Name)
                    Found_Update = False
                End If
            End If
        End If

        'Check licensing restrictions
        If Found_Update Then
            ' Unlicensed endpoints only log that an update is needed.
            If Not GlobalVariables.Is_Licensed Then
                Log_Missing_License(Aux_Product_Name & " " & Get_Text("requires an important update that can NOT be performed"))
                Found_Update = False
            End If
        End If

        If Found_Update Then
            ' Without local admin rights the upgrade is logged as an error and dropped.
            If Not GlobalVariables.Local_Admin_Rights Then
                Log_Error_Message("The " & Aux_Product_Name & " upgrade (from " & Registered_Version_Actual & " to " & PackageDefinition_New_Version & ") can not be done automatically" & ". User '" & GlobalVariables.User_Name & "' " & "does not have local admin rights", 0, 0)
                Found_Update = False
            End If
        End If

        If Found_Update Then
            ' Without an install file in the definition there is nothing to run, so the upgrade is
            ' left for manual review.
            If PackageDefinition_InstallPath = "" Then
                Log_Error_Message(Get_Text("The required upgrade of") & " " & Aux_Product_Name & " " & Get_Text("can not be performed automatically. Please review it manually"), 0, 0)
                Found_Update = False
            End If
        End If

        'Check history log
        If Found_Update Then
            ' The exact text, including both versions, is both the history entry written at 515
            ' and the key used to count earlier attempts of this same upgrade.
            History_Text = Get_Text("Installed/Updated") & ": " & Aux_Product_Name & " " & Get_Text("from version") & " " & Registered_Version_Actual & " " & Get_Text("to version") & " " & PackageDefinition_New_Version
            ' Number of times this exact from/to upgrade already appears in the history log.
            History_Updated_Times = Found_Text_On_File(GlobalVariables.History_Log, History_Text)
        End If

        If Found_Update Then
            ' Attempt thresholds: more than 10 skips the update; 7 to 10 forces an uninstall
            ' first; 4 to 6 only logs. For example, 8 earlier attempts proceed with
            ' Uninstall_Before_Update set and a report entry.
            If History_Updated_Times > 10 Then
                Found_Update = False
                Log_Error_Message("Ugrade attempted " & History_Updated_Times & " times: " & Aux_Product_Name & " - " & PackageDefinition_New_Version & ". Skipping update", 0, 0)
                Add_Package_To_Report(Aux_Product_Name, "Ugrade attempted " & History_Updated_Times & " times: " & Aux_Product_Name & " - " & PackageDefinition_New_Version)

            ElseIf History_Updated_Times > 6 Then
                Log_Error_Message("Ugrade attempted " & History_Updated_Times & " times: " & Aux_Product_Name & " - " & PackageDefinition_New_Version & ".  Forcing uninstall", 0, 0)
                PackageDefinition_UnInstallBeforeUpdate = True
                Add_Package_To_Report(Aux_Product_Name, "Ugrade attempted " & History_Updated_Times & " times: " & Aux_Product_Name & " - " & PackageDefinition_New_Version)

            ElseIf History_Updated_Times > 3 Then
                Log_Error_Message("Ugrade attempted " & History_Updated_Times & " times: " & Aux_Product_Name & " - " & PackageDefinition_New_Version & ". Reports required", 0, 0)
            End If
        End If

        'Get the last update date
        If Found_Update Then
            If Not Is_Empty(PackageDefinition_Last_Update) Then
                PackageDefinition_Last_Update = Convert_To_Local_Date(PackageDefinition_Last_Update)
                ' DateDiff with "d" counts midnight boundaries crossed, so a package published
                ' yesterday gives 1, which is not above 1 and goes to the policy checks below.
                If DateDiff("d", PackageDefinition_Last_Update, Now) > 1 Then
                    Found_Update = True
                    Log_Message("Debug", "Package was published " & DateDiff("d", PackageDefinition_Last_Update, Now) & " days ago")
                Else
                    ' For recent packages, only an Idle run, the Home or MT admin group, a server,
                    ' or license comments containing "Control" proceed. All others are postponed.
                    Select Case UCase(GlobalVariables.Requested_Function)
                        Case UCase("Idle")
                            Found_Update = True
                            Log_Message("Debug", "This is an idle process")

                        Case Else
                            'Allow upgrade only based on user policy
                            If UCase(GlobalVariables.License_AdminGroup) = UCase("Home") Or UCase(GlobalVariables.License_AdminGroup) = UCase("MT") Then
                                Log_Message("Debug", "This is a Home or MT computer")
                                Found_Update = True
                            ElseIf Is_Server() Then
                                Log_Message("Debug", "This is an server")
                                Found_Update = True
                            ElseIf InStr(UCase(GlobalVariables.License_Comments), UCase("Control")) Then
                                Log_Message("Debug", "This is an control computer")
                                Found_Update = True
                            Else
                                Log_Message("Normal", "Postponing updgrade on corporations for 2 days from release")
                                Found_Update = False
                                ' Marks this as a postponement rather than a failure; 698 then
                                ' clears the special lists as it does after a successful install.
                                Postpone_Upgrade = True
                            End If
                    End Select
                End If
            Else 'notify version change in newer packages anyway
                ' A definition without Last_Update still proceeds, so the version change is
                ' processed and reported, but the missing date is logged as an error.
                Found_Update = True 'Download package and process it to force the version change report
                Log_Error_Message("Package definition missing Last_Update date: " & Aux_Product_Name, 0, 0)
            End If
        End If

        'review the temporary ignore command reminder
        If Found_Update Then
            ' The user is asked only when the license requests confirmation and the processes to
            ' terminate require it.
            If GlobalVariables.License_RequestUpdateConfirmation And Processes_To_Terminate_Require_Confirmation(PackageDefinition_ProcessesToTerminate) Then

                Show_MainForm()
                ' Update_Confirmation_Choice is global and holds "TRUE" or "FALSE" from the first
                ' answer. Every later package in the run, including prerequisites reviewed through
                ' the recursion at 576, reuses that answer without asking again.
                If GlobalVariables.Update_Confirmation_Choice = "" Then
                    'Message
                    Results_Command = Aux_Product_Name & " " & Get_Text("requires an upgrade that can be performed automatically") & "." & vbCrLf & vbCrLf
                    If PackageDefinition_ProcessesToTerminate <> "" Then
                        Results_Command = Results_Command & Get_Text("Save any open documents before continuing as the following applications will be closed") & ": " & vbCrLf
                        Results_Command = Results_Command & vbTab & PackageDefinition_ProcessesToTerminate & vbCrLf & vbCrLf
                    End If
                    If PackageDefinition_RebootWarning <> "" Then Results_Command = Results_Command & Get_Text(PackageDefinition_RebootWarning) & "." & vbCrLf

                    Results_Command = Results_Command & vbCrLf & vbCrLf
                    Results_Command = Results_Command & Get_Text("Do you want to proceed now?")

                    ' The prompt waits 240 by default. It waits 30 when Computer_Up_Time()/60,
                    ' rounded to one decimal, is below 10; for example 540 gives 9.0 and so 30.
                    Confirmation_Timeout = 240
                    If Math.Round(Computer_Up_Time() / 60, 1) < 10 Then Confirmation_Timeout = 30

                    Declined_Text = "An important upgrade/install has been declined: " & Aux_Product_Name & " from version " & Registered_Version_Actual & " to version " & PackageDefinition_New_Version
                    ' The user is asked only while the history log holds fewer than 10 copies of
                    ' this exact declined text; from the tenth on, the upgrade is forced.
                    If Found_Text_On_File(GlobalVariables.History_Log, Declined_Text) < 10 Then
                        Found_Update = Custom_Message(Results_Command, "Question", Confirmation_Timeout, True)
                        ' Stored upper-cased so the comparison at 492 against "TRUE" matches
                        ' Boolean.ToString.
                        GlobalVariables.Update_Confirmation_Choice = UCase(Found_Update.ToString)
                    Else
                        Found_Update = True
                        Log_Message("Normal", "User has declined upgrade too many times. Forcing it now")
                    End If
                    If Not Found_Update Then
                        Log_Error_Message(Declined_Text, 0, 0)
                    End If
                Else
                    Log_Message("Debug", "A previous update has been already declined")
                    Found_Update = (GlobalVariables.Update_Confirmation_Choice = "TRUE")
                End If
            Else
                Log_Message("Normal", "No confirmation required")
            End If
        End If

        'request installer file(s)
        'Get required files
        If Found_Update Then

            'Delete undesired files
            Delete_File(GlobalVariables.Media_Cache_Folder & "\" & Replace(UCase(Main_File_Name(PackageDefinition_InstallPath)), "_X64", "") & "*.*")

            ' Before this, cached files starting with the main file name, with "_X64" removed, are
            ' deleted so stale media are not reused. A failed download clears Found_Update and
            ' stops the install.
            Found_Update = Download_Required_Media(PackageDefinition_InstallPath, "SoftwareLibrary", GlobalVariables.Media_Cache_Folder)

            '64bits: if not x64
            If Found_Update And InStr(GlobalVariables.OS_Architecture, "64") <> 0 And CBool(Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "Architecture_Dependent", ""))) And CBool(Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "Install_Both_Versions", ""))) Then
                ' On a 64-bit OS, a package marked both architecture dependent and
                ' Install_Both_Versions also needs the file without the architecture suffix. This
                ' result overwrites Found_Update, so either download failing stops the install.
                Found_Update = Download_Required_Media(Replace(PackageDefinition_InstallPath, "_" & UCase(GlobalVariables.OS_Architecture_Sufix), ""), "SoftwareLibrary", GlobalVariables.Media_Cache_Folder)
            End If
        End If


        ' The history entry is written before installing, so a failed install still counts toward
        ' the attempt thresholds at 407 on the next run.
        If Found_Update Then
            'Feedback on UI
            Detail_Feedback(Aux_Product_Name)

            'Add new installer files to date
            Add_History_Log("Normal", History_Text)

            ' Creates a restore point before anything is changed.
            Create_System_Restore_Point(False)

            'Install updated package
            Show_MainForm()
            BalloonTip_Feedback(Aux_Product_Name & ": " & Get_Text("Proceeding to install/upgrade now"), "Warning", True)
            Log_Indent("+")
            ' From here the caller is told an installation took place.
            Exit_Command = True

            'stop computime
            GlobalVariables.Compute_Time = False

            'Kill software required
            If PackageDefinition_ProcessesToTerminate <> "" Then
                Terminate_Required_Processes(PackageDefinition_ProcessesToTerminate)
            End If

            Results_Command = Trim(PackageDefinition_InstallCommand)
            Results_Command = Replace(Results_Command, Chr(34), "")
            Results_Command = Trim(Results_Command)
            ' Quotes are stripped so this test sees the bare command. A "." fourth from the end
            ' means the command ends in a three-letter extension with no arguments after it, and
            ' the user is warned that prompts may appear. For example, "C:\X\SETUP.EXE" has length
            ' 14 and position 11 is "."; "C:\X\SETUP.EXE /S" does not match.
            If Mid(Results_Command, Len(Results_Command) - 3, 1) = "." Then
                Custom_Message(Aux_Product_Name & ": " & Get_Text("Proceeding to install/upgrade now") & "." & vbCrLf & Get_Text("This upgrade may require your attention") & "." & vbCrLf & Get_Text("Please answer all prompts as needed") & ".", "Stop", 60, True)
            End If


            'installing/upgrading -----------------------------------------------------------------------------------------------------------------------------------------------------------------
            If Not PackageDefinition_No_Admin_Execution Or Is_Lower_Version(GlobalVariables.OS_Version_Number, "6.0") Then

                ' The normal install path runs unless No_Admin_Execution is set on an OS version
                ' number of at least 6.0. In that case the else branch at 679 hands the command to
                ' Launch_Without_Admin_Rights.
                Log_Message("Normal", "Proceeding with the upgrade")
                Log_Indent("+")

                ' The Internet Explorer search and start pages are read before installing and
                ' written back at 643, so an installer that changes them is undone.
                Dim DefaultPageSearch As Object = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\Main\Search Page")
                Dim DefaultPageStart As Object = Registry_Read("HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\Main\Start Page")

                'Uninstall previous version
                If PackageDefinition_UnInstallBeforeUpdate Then
                    ' Runs when the definition asks for it, for a reinstall request, or after 7 to
                    ' 10 prior attempts.
                    Log_Message("Normal", "Removing previous versions before proceeding to install")
                    Log_Indent("+")

                    'Uninstall previous installed packages before
                    PackageReviewRoutines.Standard_Uninstall(Aux_Product_Name, PackageDefinition_RegistrationNameList, PackageDefinition_RegistrationExeptionList, PackageDefinition_InstallPath)

                    Log_Indent("-")
                End If

                'Check and update as needed prerequisites
                If Not Is_Empty(PackageDefinition_RequiredPackagesPrerequisites) Then
                    ' Prerequisites are first added to License_PackagesToInstall, so the recursive
                    ' review at 576 installs each missing one through the special-request path
                    ' even when it is not mandatory.
                    Log_Message("Normal", Get_Text("Analyzing prerequisites"))
                    Log_Indent("+")

                    'Add prerequisites to install roster
                    Manage_List("License_PackagesToInstall", GlobalVariables.License_PackagesToInstall, "Add", PackageDefinition_RequiredPackagesPrerequisites)

                    'Review available updates
                    For Each Results_Command In Split_List(PackageDefinition_RequiredPackagesPrerequisites, ";")
                        ' Results_Command is reused as the loop variable; its earlier message and
                        ' command text are no longer needed at this point.
                        Package_Review_Process(Results_Command)
                    Next

                    Log_Indent("-")
                End If

                Log_Message("Normal", "Installing now")
                Log_Indent("+")

                Detail_Feedback(Aux_Product_Name)
                Show_MainForm()
                ' The main installer runs, and DoEvents lets the form repaint afterwards.
                Launch_External_Command(PackageDefinition_InstallCommand, "", False, True, False)
                System.Windows.Forms.Application.DoEvents()
                Log_Indent("-")

                'Patching if needed ----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                If Not Is_Empty(PackageDefinition_Patches) Then
                    Log_Message("Normal", "Applying required patches")
                    Log_Indent("+")
                    For Each Results_Command In Split_List(PackageDefinition_Patches, ";")
                        ' Only patch entries whose name contains "MSP" are fetched from
                        ' SoftwareLibrary into the temp folder. Each is applied with MSIExec
                        ' /Update, quietly and without restart, and only if the file arrived.
                        If InStr(UCase(Results_Command), "MSP") Then
                            Log_Message("Normal", Results_Command)
                            Log_Indent("+")
                            WinSCP_FTP("Receive", "SoftwareLibrary", GlobalVariables.Temp_Folder, Results_Command)
                            If File_Exists(GlobalVariables.Temp_Folder & "\" & Results_Command) Then
                                Launch_External_Command("MSIExec.EXE", "/Update """ & GlobalVariables.Temp_Folder & "\" & Results_Command & """ /NoRestart /quiet", False, True, False)
                            End If
                            Log_Indent("-")
                        End If
                    Next
                    Log_Indent("-")
                End If

                'Verify installation -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                Log_Message("Normal", "Verifying installation")
                Log_Indent("+")
                ' Kept for the reboot decision at 650, because Registered_Version_Actual is
                ' overwritten just below.
                Dim Registered_Version_Previous As Object = Registered_Version_Actual 'Package version before the upgrade
                Registered_Key_Actual = Get_Registered_Key(Aux_Product_Name, PackageDefinition_RegistrationNameList, PackageDefinition_RegistrationExeptionList, False)

                Registered_Version_Actual = Get_Registered_Version(Aux_Product_Name, PackageDefinition_RegistrationNameList, Registered_Key_Actual, True)
                ' The install counts as successful when the newly registered version is not lower
                ' than the target.
                If Not Is_Lower_Version(Registered_Version_Actual, PackageDefinition_New_Version) Then
                    Install_Result = True
                    BalloonTip_Feedback(Aux_Product_Name & " " & Get_Text("Installed version") & ": " & Registered_Version_Actual, "Info", True)
                Else
                    Install_Result = False
                    Log_Error_Message("Problem updating application (32 bits): " & Aux_Product_Name & " - " & Registered_Version_Actual & " - " & PackageDefinition_New_Version, 0, 0)
                End If

                '64bits: if not x64
                If InStr(GlobalVariables.OS_Architecture, "64") <> 0 And CBool(Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "Architecture_Dependent", ""))) And CBool(Convert_To_Boolean(Get_Package_Definition_Value(CStr(Aux_Product_Name), "Install_Both_Versions", ""))) Then
                    File_Exists(GlobalVariables.Media_Cache_Folder & "\" & Replace(PackageDefinition_InstallPath, "_" & UCase(GlobalVariables.OS_Architecture_Sufix), ""))
                    ' The second, suffix-free installer runs after the first. Its verification
                    ' overwrites Install_Result, so the final result reflects only this second
                    ' pass.
                    Launch_External_Command(Replace(PackageDefinition_InstallCommand, "_" & UCase(GlobalVariables.OS_Architecture_Sufix), ""), "", False, True, False)

                    Registered_Key_Actual = Get_Registered_Key(Aux_Product_Name, PackageDefinition_RegistrationNameList, PackageDefinition_RegistrationExeptionList, False)

                    Registered_Version_Actual = Get_Registered_Version(Aux_Product_Name, PackageDefinition_RegistrationNameList, Registered_Key_Actual, True)
                    If Not Is_Lower_Version(Registered_Version_Actual, PackageDefinition_New_Version) Then
                        Install_Result = True
                        BalloonTip_Feedback(Aux_Product_Name & " " & Get_Text("Installed version") & ": " & Registered_Version_Actual, "Info", True)
                    Else
                        Install_Result = False
                        Log_Error_Message("Problem updating application (64 bits): " & Aux_Product_Name & " - " & Registered_Version_Actual & " - " & PackageDefinition_New_Version, 0, 0)
                    End If
                End If

                Log_Indent("-")

                ' Restores the values saved at 552, written as strings.
                Registry_Write("HKEY_CURRENT_USER", "Software\Microsoft\Internet Explorer\Main", "Search Page", DefaultPageSearch, "String")
                Registry_Write("HKEY_CURRENT_USER", "Software\Microsoft\Internet Explorer\Main", "Start Page", DefaultPageStart, "String")

                'Reboots required
                Log_Message("Normal", "Rebooting")
                Log_Indent("+")

                ' With "Reboot required depending on versions", no restart happens for a fresh
                ' install or when Version_Level at level 1 matches between the previous and target
                ' versions. Otherwise a restart is requested, which the log text calls an older
                ' major version. "Reboot required" always requests one.
                Select Case UCase(PackageDefinition_RebootWarning)
                    Case UCase("Reboot required depending on versions")
                        If Is_Empty(Registered_Version_Previous) Or Version_Level(Registered_Version_Previous, 1) = Version_Level(PackageDefinition_New_Version, 1) Then
                            Log_Message("Normal", "Upgraded within the same major version: No reboot required")
                        Else
                            Request_Computer_Shutdown("Upgraded from a older major version", "Restart")
                        End If

                    Case UCase("Reboot required")
                        Request_Computer_Shutdown("Package requires a reboot", "Restart")

                    Case Else
                        Log_Message("Normal", "Not required")
                End Select
                Log_Indent("-")

                'Kill software required
                If Not Is_Empty(PackageDefinition_ProcessesToTerminate) Then
                    Log_Message("Normal", "Terminating related processes")
                    Log_Indent("+")
                    ' Waits 30 before terminating the listed processes again, so any that started
                    ' during or after the install are closed as well.
                    Pause_Execution(30)
                    Terminate_Required_Processes(PackageDefinition_ProcessesToTerminate)
                    Log_Indent("-")
                End If


                Log_Indent("-")
            Else

                ' The non-admin path launches the command without checking the result, so the
                ' install is recorded as successful here.
                Install_Result = True

                ' The task name is "SoftwareUpdate_" followed by the product name with spaces
                ' removed, for example "SoftwareUpdate_MyApp" for "My App".
                Launch_Without_Admin_Rights("SoftwareUpdate_" & Replace(Aux_Product_Name, " ", ""), PackageDefinition_InstallCommand, 60)
            End If
            Log_Indent("-")

        Else
            ' Every path that skipped the install ends here with no install result.
            Install_Result = False
        End If

        'Endpoint Protection registers -----------------------------------------------------------------------------------------------------------------------------------------------------------------
        If PackageDefinition_Endpoint_Protection And Not Is_Empty(Registered_Version_Actual) Then
            GlobalVariables.Endpoint_Protection_Found = GlobalVariables.Endpoint_Protection_Found + 1
            Manage_List("Endpoint_Protection_Packages", GlobalVariables.Endpoint_Protection_Packages, "Add", Aux_Product_Name)
        End If

        'Installation Summary
        If GlobalVariables.Is_Licensed And Not Is_Empty(Registered_Version_Actual) Then PackageReviewRoutines.Post_Verification_Tasks(Aux_Product_Name, PackageDefinition_New_Version, PackageDefinition_InstallPath, PackageDefinition_InstallCommand, Registered_Version_Actual, PackageDefinition_UnInstallBeforeUpdate, Registered_Key_Actual, Install_Result)

        ' Clears both special request lists after a successful install or a postponement, so the
        ' request is not carried into the next run.
        If Install_Result Or Postpone_Upgrade Then
            Log_Message("Normal", "Cleaning special lists after succesfull update")
            Log_Indent("+")
            Manage_List("License_PackagesToInstall", GlobalVariables.License_PackagesToInstall, "Remove", Aux_Product_Name)
            Manage_List("License_PackagesToReInstall", GlobalVariables.License_PackagesToReInstall, "Remove", Aux_Product_Name)
            Log_Indent("-")
        End If

        ' Clears the per-package detail line before moving on.
        Detail_Feedback("")
        Advance_ProgressBar(1)
        Log_Indent("-")

        ' True only when an install was started in this call; the result of any recursive
        ' prerequisite review is not included.
        Return Exit_Command 'exit application from the installation
    End Function


End Module
