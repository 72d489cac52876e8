' Works out the version of a package's version file, loads supported package names from the
' package definitions text, and runs the license and IE add-on review steps. Get_Version_File
' reads the package's Version_File definition and upper-cases it. It swaps placeholder tokens for
' registry values and system folders, then reads the version of the resulting path.
' Collect_Supported_Package_Details fills two parallel arrays, one slot per package section. The
' review subs log their step, skip the work when not licensed, and advance the progress bar either
' way.
Imports System.IO
Partial Module LocalRoutines

    Function Get_Version_File(Aux_Product_Name, Aux_Registered_Key)

        Log_Message("Debug", "Get_Version_File")

        Log_Indent("+")

        ' Returned unchanged when the package defines no Version_File.
        Get_Version_File = "NotFound"

        Dim File_Name_File_Version = Get_Package_Definition_Value(Aux_Product_Name, "Version_File", "")

        ' Every token below is compared in upper case, so matching ignores case, and the final
        ' path is upper case too.
        File_Name_File_Version = UCase(File_Name_File_Version)

        If Not File_Name_File_Version = "" Then


            ' Registry tokens are resolved only when a registered key is given, and only the first
            ' matching token in the chain is replaced.
            If Not Is_Empty(Aux_Registered_Key) Then
                If InStr(File_Name_File_Version, UCase("RegistryDisplayIcon")) Then

                    File_Name_File_Version = Replace(File_Name_File_Version, UCase("RegistryDisplayIcon"), UCase(Registry_Read(Aux_Registered_Key & "\DisplayIcon")))

                ElseIf InStr(File_Name_File_Version, UCase("RegistryUninstallStringFolder")) Then
                    Dim Uninstaller = Registry_Read(Aux_Registered_Key & "\UninstallString")

                    ' Quotes are removed first so the ".EXE" search and the cut work on the bare
                    ' path; a dot in a folder name does not end it.
                    Uninstaller = Replace(Uninstaller, """", "")
                    Uninstaller = Left(Uninstaller, InStr(UCase(Uninstaller), ".EXE") + 3)
                    Uninstaller = Path.GetDirectoryName(Uninstaller)
                    ' The trailing backslash may double against one in the definition; the
                    ' doubling is collapsed further down.
                    File_Name_File_Version = Replace(File_Name_File_Version, UCase("RegistryUninstallStringFolder"), UCase(Uninstaller) & "\")

                ElseIf InStr(File_Name_File_Version, UCase("RegistryInstallLocation")) Then
                    File_Name_File_Version = Replace(File_Name_File_Version, UCase("RegistryInstallLocation"), UCase(Registry_Read(Aux_Registered_Key & "\InstallLocation")))

                End If


            End If


            ' ProgramFiles32 and ProgramFiles64 must be tested before ProgramFiles, because
            ' "PROGRAMFILES" is a prefix of both and would otherwise be replaced first, leaving
            ' "32" or "64" behind.
            If InStr(File_Name_File_Version, UCase("OSSystemFolderCurrent")) Then
                File_Name_File_Version = Replace(File_Name_File_Version, UCase("OSSystemFolderCurrent"), UCase(OS_System_Folder_Current))

            ElseIf InStr(File_Name_File_Version, UCase("ProgramFiles32")) Then
                File_Name_File_Version = Replace(File_Name_File_Version, UCase("ProgramFiles32"), UCase(Program_Files_32))

            ElseIf InStr(File_Name_File_Version, UCase("ProgramFiles64")) Then
                File_Name_File_Version = Replace(File_Name_File_Version, UCase("ProgramFiles64"), UCase(Program_Files_64))

            ElseIf InStr(File_Name_File_Version, UCase("ProgramFiles")) Then
                Dim Aux_File_Name

                ' A trial path with the current Program Files folder, cleaned the same way as the
                ' final path, decides whether to use it or fall back to the 32-bit folder.
                Aux_File_Name = File_Name_File_Version
                Aux_File_Name = Replace(Aux_File_Name, UCase("ProgramFiles"), UCase(Program_Files_Current))
                Aux_File_Name = Replace(Aux_File_Name, "\\", "\")
                Aux_File_Name = Replace(Aux_File_Name, """", "")

                If File_Exists(Aux_File_Name) Then
                    File_Name_File_Version = Replace(File_Name_File_Version, UCase("ProgramFiles"), UCase(Program_Files_Current))

                Else
                    File_Name_File_Version = Replace(File_Name_File_Version, UCase("ProgramFiles"), UCase(Program_Files_32))

                End If

            End If


            ' Joining a folder value to a token can leave "\\", and definitions may quote paths;
            ' both are normalised before the file is read.
            File_Name_File_Version = Replace(File_Name_File_Version, "\\", "\")
            File_Name_File_Version = Replace(File_Name_File_Version, """", "")

            Log_Message("Debug", "File to check: " & File_Name_File_Version)

            Get_Version_File = File_Version(File_Name_File_Version)


            If (File_Exists(File_Name_File_Version) And (Get_Version_File = "NotFound")) Then
                Get_Version_File = "0.0.0.0"

            End If


        Else
            Log_Message("Debug", "File not defined. Skipping process")

        End If

        Log_Indent("-")

    End Function


    Sub Review_License_Agreement()

        Log_Separator()
        Detail_Feedback(Get_Text("Reviewing License Agreement"))
        Log_Indent("+")

        Dim History_Message_License = "User has approved the installation and accepted the terms and conditions in the license agreement"

        If Is_Licensed Then

            ' Only the Main process prompts for the license.
            If Process_Name = "Main" Then

                ' The prompt appears only while the history log lacks the acceptance message; once
                ' it has been written, later runs skip the prompt.
                If Found_Text_On_File(History_Log, History_Message_License) = 0 Then

                    If Accept_License_Agreement("License") Then
                        Add_History_Log("Normal", History_Message_License)
                    Else
                        Log_Error_Message("User has not accepted the terms of the license agreement", 0, 0)
                    End If

                End If

            End If

        Else
            Log_Message("Normal", "Not licensed. Skipping process")

        End If

        ' The bar advances even when the step was skipped, keeping the total progress consistent.
        Advance_ProgressBar(5)
        Log_Indent("-")

    End Sub

    Sub Collect_Supported_Package_Details()

        Log_Message("Normal", "Collecting supported package details")
        Log_Indent("+")

        Dim Aux_Package_Name
        Dim Aux_Other_Names

        Dim Aux_Package_Index = -1
        Dim Aux_Line

        ' Lines holding the end marker or "ByteCounts" are ignored, matched case-insensitively.
        For Each Aux_Line In Split_List(Package_Definitions_Contents, vbCrLf)
            If (InStr(UCase(Aux_Line), UCase("That's All Folks")) = 0) And (InStr(UCase(Aux_Line), UCase("ByteCounts")) = 0) Then

                ' A line with both brackets is taken as a section header; "[ Name ]" becomes
                ' "Name".
                If InStr(Aux_Line, "[") <> 0 And InStr(Aux_Line, "]") <> 0 Then
                    Aux_Package_Name = Aux_Line
                    Aux_Package_Name = Replace(Aux_Package_Name, "[", "")
                    Aux_Package_Name = Replace(Aux_Package_Name, "]", "")
                    Aux_Package_Name = Trim(Aux_Package_Name)

                    If Not Is_Empty(Aux_Package_Name) Then
                        ' Aux_Package_Index starts at -1, so the first package goes to index 0.
                        Aux_Package_Index += 1

                        ' Both arrays grow together, so a package's names and other names share
                        ' one index.
                        ReDim Preserve Supported_Package_Names(UBound(Supported_Package_Names) + 1)
                        ReDim Preserve Supported_Package_Other_Names(UBound(Supported_Package_Other_Names) + 1)

                        Supported_Package_Names(Aux_Package_Index) = Aux_Package_Name
                        Supported_Package_Other_Names(Aux_Package_Index) = ""

                        ' Each package name is added to New_Install_Detection_Exceptions.
                        Call Manage_List("New_Install_Detection_Exceptions", New_Install_Detection_Exceptions, "Add", Aux_Package_Name)

                    End If


                Else

                    ' Applies to the most recent section header, through Aux_Package_Index.
                    If InStr(Aux_Line, "Other_Registration_Names") Then
                        Aux_Other_Names = Aux_Line
                        Aux_Other_Names = Replace(Aux_Other_Names, "Other_Registration_Names", "")
                        ' Every "=" in the line is removed, not just the one after the key, before
                        ' the list is cleaned with ";" as separator.
                        Aux_Other_Names = Replace(Aux_Other_Names, "=", "")

                        Aux_Other_Names = Clean_List(Aux_Other_Names, ";")

                        If Not Is_Empty(Aux_Other_Names) Then
                            Supported_Package_Other_Names(Aux_Package_Index) = Aux_Other_Names

                            ' The cleaned other names are added to the exceptions list as a single
                            ' item.
                            Call Manage_List("New_Install_Detection_Exceptions", New_Install_Detection_Exceptions, "Add", Aux_Other_Names)

                        End If

                    End If

                End If

            End If

        Next

        Advance_ProgressBar(1)
        Log_Indent("-")

    End Sub

    Sub Review_IE_Addons()

        Log_Separator()
        Detail_Feedback(Get_Text("Reviewing IE AddOns"))
        Log_Indent("+")

        ' Clears results from any earlier review before the registry is read.
        ReDim Installed_IE_Addons(0)

        If Is_Licensed Then
            ' Only the current user's Ext\Settings key is examined.
            Call Review_IE_Addons_Aux("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Ext\Settings")

        Else
            Log_Message("Normal", "Not licensed. Skipping process")

        End If

        Advance_ProgressBar(1)
        Log_Indent("-")

    End Sub

End Module
