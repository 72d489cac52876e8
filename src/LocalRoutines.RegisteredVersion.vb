' Provides installer support routines: expanding placeholder tokens in an install command, ending
' listed processes and deciding whether that needs confirmation, finding a product's installed
' version, and starting a definitions update when a pattern date is too old.
' Get_Registered_Version reads a preferred version method from package definitions, tries it
' first, then falls back through the other methods in a fixed order until one gives a non-empty
' result. Both process routines take the same semicolon-separated list, so a caller can ask
' Processes_To_Terminate_Require_Confirmation before calling Terminate_Required_Processes. The
' routines that log raise the log indent on entry and lower it on exit.
Partial Module LocalRoutines

    ''' <summary>
    ''' Swaps literal tokens for real paths, in order, with the case-sensitive default of Replace.
    ''' Folder tokens match only when followed by a backslash, so a bare token name is left as is.
    ''' Because "Install_File" is replaced first, any folder token inside the install file value is
    ''' expanded too. Example: "Home_Folder\setup.exe /S" with Home_Folder "C:\Tools" gives
    ''' "C:\Tools\setup.exe /S".
    ''' </summary>
    Public Function Adjust_Install_Command(Aux_Install_Command, Aux_Install_File)

        Adjust_Install_Command = Aux_Install_Command
        Adjust_Install_Command = Replace(Adjust_Install_Command, "Install_File", Aux_Install_File)
        Adjust_Install_Command = Replace(Adjust_Install_Command, "Home_Folder\", Home_Folder & "\")
        Adjust_Install_Command = Replace(Adjust_Install_Command, "Media_Cache_Folder\", Media_Cache_Folder & "\")
        Adjust_Install_Command = Replace(Adjust_Install_Command, "OS_System_Folder_Current\", OS_System_Folder_Current & "\")
        Adjust_Install_Command = Replace(Adjust_Install_Command, "OS_Folder\", OS_Folder & "\")

    End Function

    Public Sub Terminate_Required_Processes(Aux_Processes_To_Terminate)

        Log_Message("Normal", "Terminating related processes")
        Log_Indent("+")
        ' Each semicolon-separated entry is passed to Terminate_Process in list order.
        For Each aux_value In Split_List(Aux_Processes_To_Terminate, ";")
            Terminate_Process(aux_value)
        Next
        Log_Indent("-")

    End Sub

    ''' <summary>
    ''' Returns True only when at least one listed name has a nonzero Running_Tasks count and the
    ''' list has no "NoConfirmation" text in any letter case. An empty list gives False. Example:
    ''' with "setup.exe;NoConfirmation" and setup.exe running, the loop gives True and the final
    ''' check turns it to False.
    ''' </summary>
    Public Function Processes_To_Terminate_Require_Confirmation(Aux_Processes_To_Terminate)

        Processes_To_Terminate_Require_Confirmation = False

        ' The "NoConfirmation" marker is itself split out and checked as a process name here.
        For Each aux_value In Split_List(Aux_Processes_To_Terminate, ";")
            Processes_To_Terminate_Require_Confirmation = Processes_To_Terminate_Require_Confirmation Or (Running_Tasks(aux_value) <> 0)
        Next

        Processes_To_Terminate_Require_Confirmation = Processes_To_Terminate_Require_Confirmation And InStr(UCase(Aux_Processes_To_Terminate), UCase("NoConfirmation")) = 0

    End Function

    Public Function Get_Registered_Version(Aux_Product_Name, Aux_Probable_Names, Aux_Registered_Key, Aux_Is_Supported)

        Log_Message("Debug", "Get_Registered_Version: " & Aux_Product_Name & " - " & Aux_Probable_Names & " - " & Aux_Registered_Key)
        Log_Indent("+")

        Get_Registered_Version = "NotFound"

        ' The product name goes first, and each later name with a defined value overwrites the
        ' earlier one. So the last name in the list that defines a setting decides it.
        Aux_Probable_Names = Clean_List(Aux_Product_Name & ";" & Aux_Probable_Names, ";")
        Aux_Registered_Key = Clean_List(Aux_Registered_Key, ";")

        Dim aux_value_method = "NotFound"
        Dim aux_value_file = "NotFound"
        Dim aux_definition_value
        For Each aux_name In Split_List(Aux_Probable_Names, ";")

            aux_definition_value = Get_Package_Definition_Value(aux_name, "Version_Method", "")
            If Not Is_Empty(aux_definition_value) Then aux_value_method = aux_definition_value

            aux_definition_value = Get_Package_Definition_Value(aux_name, "Version_File", "")
            If Not Is_Empty(aux_definition_value) Then aux_value_file = aux_definition_value

        Next
        If aux_value_method = "" Then aux_value_method = "NotFound"

        Log_Message("Debug", "Version Method: " & aux_value_method)

        ' Individual and File run even without a registry key. The registry-based methods below
        ' run only when a key is given.
        If UCase(aux_value_method) = UCase("Individual") Then

            Get_Registered_Version = Get_Version_Individual(Aux_Product_Name, Aux_Registered_Key)
        Else

            If UCase(aux_value_method) = UCase("File") Then

                Get_Registered_Version = Get_Version_File(Aux_Product_Name, Aux_Registered_Key)
            End If

        End If

        If Not Is_Empty(Aux_Registered_Key) Then

            If UCase(aux_value_method) = UCase("DisplayVersion") Then

                Get_Registered_Version = Get_Version_Display_Version(Aux_Registered_Key)
            Else

                If UCase(aux_value_method) = UCase("DisplayName") Then

                    Get_Registered_Version = Get_Version_Display_Name(Aux_Product_Name, Aux_Probable_Names, Aux_Registered_Key)
                Else

                    If UCase(aux_value_method) = UCase("DisplayIcon") Then

                        Get_Registered_Version = Get_Version_Display_Icon(Aux_Registered_Key)
                    Else

                        If UCase(aux_value_method) = UCase("InnoVersion") Then

                            Get_Registered_Version = Get_Version_Inno_Version(Aux_Registered_Key)
                        End If

                    End If

                End If

            End If

        End If

        ' Fallback chain for an empty result, in this order: Individual, DisplayVersion,
        ' DisplayName, DisplayIcon, InnoVersion, File. Each step is skipped when it was the
        ' preferred method already tried. Example: with method DisplayName giving nothing, the
        ' steps tried are Individual, DisplayVersion, DisplayIcon, InnoVersion, then File.
        If Is_Empty(Get_Registered_Version) And UCase(aux_value_method) <> UCase("Individual") Then

            Get_Registered_Version = Get_Version_Individual(Aux_Product_Name, Aux_Registered_Key)

        End If

        If (Is_Empty(Get_Registered_Version) And (Not (Is_Empty(Aux_Registered_Key)))) And (UCase(aux_value_method) <> UCase("DisplayVersion")) Then

            Get_Registered_Version = Get_Version_Display_Version(Aux_Registered_Key)

        End If

        If (Is_Empty(Get_Registered_Version) And (Not (Is_Empty(Aux_Registered_Key)))) And (UCase(aux_value_method) <> UCase("DisplayName")) Then

            Get_Registered_Version = Get_Version_Display_Name(Aux_Product_Name, Aux_Probable_Names, Aux_Registered_Key)

        End If

        If (Is_Empty(Get_Registered_Version) And (Not (Is_Empty(Aux_Registered_Key)))) And (UCase(aux_value_method) <> UCase("DisplayIcon")) Then

            Get_Registered_Version = Get_Version_Display_Icon(Aux_Registered_Key)

        End If

        If (Is_Empty(Get_Registered_Version) And (Not (Is_Empty(Aux_Registered_Key)))) And (UCase(aux_value_method) <> UCase("InnoVersion")) Then

            Get_Registered_Version = Get_Version_Inno_Version(Aux_Registered_Key)

        End If

        If Is_Empty(Get_Registered_Version) And (UCase(aux_value_method) <> UCase("File")) Then

            Get_Registered_Version = Get_Version_File(Aux_Product_Name, Aux_Registered_Key)

        End If

        ' A report entry is written only for supported packages that still have no version and do
        ' have a key. The entry is named by the key's last backslash-separated segment.
        If Aux_Is_Supported And Is_Empty(Get_Registered_Version) And (Not (Is_Empty(Aux_Registered_Key))) Then

            Add_Package_To_Report(Last_Part(Aux_Registered_Key, "\"), "Could not find version for supported package: " & Aux_Product_Name & " - " & Aux_Registered_Key)

        End If

        Log_Message("Debug", "Get_Registered_Version: " & Get_Registered_Version)

        Log_Indent("-")

    End Function

    Public Sub Definitions_Update_Process(Aux_Product_Name, Aux_Executable, Aux_Commands, Aux_Pattern_Date, Aux_Pattern_Location, Aux_Days_Update)

        ' One trailing backslash is removed so the folder and file existence checks both apply to
        ' the same path.
        If Right(Aux_Pattern_Location, 1) = "\" Then

            Aux_Pattern_Location = Left(Aux_Pattern_Location, Len(Aux_Pattern_Location) - 1)

        End If

        Log_Message("Normal", "Definitions Update Process:" & Aux_Product_Name)
        Log_Indent("+")

        If Folder_Exists(Aux_Pattern_Location) Or File_Exists(Aux_Pattern_Location) Then

            Log_Message("Normal", "Pattern location: " & Aux_Pattern_Location)
            Log_Message("Normal", "Auto Update: " & Aux_Executable)
            Log_Message("Normal", "Current Pattern:" & Aux_Pattern_Date & " - " & DateDiff("d", Aux_Pattern_Date, Now))
            Dim aux_definitions_status
            ' The update is launched after more than Aux_Days_Update days, but the error is logged
            ' only after 10 more days. Example: with Aux_Days_Update 7, a pattern 12 days old is
            ' reported OK yet still launches the update. At 20 days it is Outdated and also
            ' launches the update.
            If DateDiff("d", Aux_Pattern_Date, Now) > (Aux_Days_Update + 10) Then

                aux_definitions_status = "Outdated"
                Log_Error_Message(Aux_Product_Name & " " & Get_Text("is outdated. The current definitions are from") & " " & Aux_Pattern_Date, 1, 25)
            Else

                aux_definitions_status = "OK"
                Log_Message("Normal", Aux_Product_Name & " " & "definitions are current (" & Aux_Pattern_Date & ")")

            End If

            Log_Message("Normal", "Result: " & aux_definitions_status)

            If DateDiff("d", Aux_Pattern_Date, Now) > Aux_Days_Update Then

                BalloonTip_Feedback(Aux_Product_Name & " " & Get_Text("Updating definitions"), "Info", True)
                ' With an empty executable, the balloon tip is still shown, but nothing is
                ' launched and no error is logged.
                If Aux_Executable <> "" Then

                    If File_Exists(Aux_Executable) Then

                        Launch_External_Command(Aux_Executable, Aux_Commands, False, False, False)
                    Else

                        Log_Error_Message(Get_Text("Can not find auto update executable") & ": " & Aux_Executable, 0, 0)

                    End If

                End If

            End If

        Else

            Log_Error_Message("Could not find antivirus pattern location: " & Aux_Pattern_Location, 0, 0)

        End If

        Log_Indent("-")

    End Sub

End Module
