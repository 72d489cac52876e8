' Finishes a program run and provides two helpers: one for version strings and one for semicolon
' lists. Finalize_Process runs the closing steps in a fixed order: it settles a pending temporary
' license request, reviews the system for Main or FullBackup, and removes auxiliary scheduled
' tasks. It then logs totals, uploads logs, optionally shuts down, closes the process log, reports
' to the user and runs or clears the temp folder. It reads and changes module-wide state such as
' License_SystemFlavor and Process_Log_Handler. Version_Level keeps the leading parts of a
' version, and Is_On_List tests a value against a list in one of three modes.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports System.Management
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Reflection

Partial Module GlobalRoutines

'------------------------------------------------------------------------------------------------
	Public Sub Finalize_Process()

		Initialize_ProgressBar(Get_Text("Final Tasks"))
		Log_Indent("+")
		Action_Buttons(False)

		' The license review is skipped for Install, Uninstall and FullBackup, compared without
		' regard to case, and whenever a system uninstall was requested.
		If UCase(Process_Name) <> UCase("Install") And UCase(Process_Name) <> UCase("Uninstall") And UCase(Process_Name) <> UCase("FullBackup") And Not System_Uninstall_Requested Then

			'Review license changes requested during the process
			Log_Message("Normal", "Review License Requests")
			Log_Indent("+")
			Log_Message("Normal", "License_Temporary_Request: " & License_Temporary_Request)
			Log_Message("Normal", "Is_Licensed: " & Is_Licensed)
			Log_Message("Normal", "License_PackagesToInstall: " & License_PackagesToInstall)
			Log_Message("Normal", "License_PackagesToReInstall: " & License_PackagesToReInstall)
			Log_Message("Normal", "License_Autocomments: " & License_Autocomments)
			Dim Aux_Comment As String = "Processing packages to install/reinstall"
			' Only temporary requests whose autocomments contain this marker text are handled
			' here; the same text is passed to Create_License_File below.
			If License_Temporary_Request And InStr(License_Autocomments, Aux_Comment) <> 0 Then
				If Is_Empty(License_PackagesToInstall) And Is_Empty(License_PackagesToReInstall) Then
					Log_Message("Normal", "Nothing else to install/reinstall. Deleting temporary license request")
					' Both the remote copy in LicenseRequests and the local license file are
					' removed.
					WinSCP_FTP("Delete", "LicenseRequests", "", Aux_FSO.GetFileName(License_File))
					Delete_File(License_File)
				Else
					If Not Local_Admin_Rights Then
						Log_Message("Normal", "No local admin rights. Deleting temporary license request")
						WinSCP_FTP("Delete", "LicenseRequests", "", Aux_FSO.GetFileName(License_File))
						Delete_File(License_File)
					Else
						Log_Message("Normal", "Creating temporary license request")
						' This rewrites the module-wide flavor, not just the regenerated file, so
						' later code sees Beta too.
						If License_SystemFlavor = "Production" Then License_SystemFlavor = "Beta"
						' The request is written to Temp_Folder by swapping Home_Folder in the
						' path; that temp copy is what gets sent and then deleted.
						Create_License_File(Replace(License_File, Home_Folder, Temp_Folder), License_Affiliate, License_AdminGroup,
                                    License_ComputerName, License_ComputerSerialNumber, License_Subscriber, License_Email, License_Phone,
                                    License_Comments, License_Purchase_Date, License_Language, License_RequestUpdateConfirmation,
                                    License_NotFrequentlyUsed, License_ReceiveEmailAlerts, License_EnableWSUS, License_DNSProtection,
                                    License_SystemFlavor, License_TerminateEnabled, License_SilentMode,
                                    License_BackupSource, License_BackupTarget, License_BackupsToKeep, License_BackupAfterAction,
                                    License_BackupSchedule, License_BackupWarning, License_TasksToDelete, License_PackagesToRemove,
                                    License_PackagesToReport, License_PackagesToInstall, License_PackagesToReInstall,
                                    License_AutoStartUpServicesReviewExceptions, License_AutoStartUpServicesToSetManual,
                                    License_PackagesToIgnoreDuringInventory, License_ShortcutsToRemoveFromDesktop,
                                    License_NewInstallDetectionExceptions,
                                    License_IEAddOnsToDisable, License_FoldersToDelete, License_FilesToDelete, License_Other, License_Ping, License_PackagesToTrack, Aux_Comment)
						Log_License_Details(True)
						WinSCP_FTP("Send", "LicenseRequests", Temp_Folder, Aux_FSO.GetFileName(License_File))
						Delete_File(Replace(License_File, Home_Folder, Temp_Folder))
					End If
				End If
			End If
			Log_Indent("-")
		End If

		' Only Main and FullBackup trigger the admin group check and the system review.
		If UCase(Process_Name) = UCase("Main") Or UCase(Process_Name) = UCase("FullBackup") Then
			Verify_AdminGroup_Change()
			Review_System("Update")
			Log_Separator()
			Advance_ProgressBar(5)
		Else
			Log_Message("Normal", "No system review required: " & Process_Name & " - " & System_Uninstall_Requested & " - " & Application_Name)
		End If

		Log_Message("Normal", "Housekeeping auxiliary scheduled tasks")
		Log_Indent("+")
		' Auxiliary_Tasks_To_Delete is a semicolon-separated list, and each name in it is deleted
		' as a scheduled task.
		For Each aux_task In Split_List(Auxiliary_Tasks_To_Delete, ";")
			Delete_Scheduled_Task(aux_task)
		Next
		Log_Indent("-")

		' The elapsed time is counted in seconds from Process_Time_Stamp to now.
		Log_Message("Normal", "Total running time: " & Format_Time(DateDiff("s", Process_Time_Stamp, Now)))
		Log_Message("Normal", "Verified packages: " & Total_Packages_Tested)
		Log_Message("Normal", "Processed packages: " & Total_Packages_Found)
		Log_Message("Normal", "Problems: " & Current_Process_Errors)

		Log_Message("Normal", "Process completed successfully")


		' This is an exact, case-sensitive comparison, unlike the UCase checks above.
		If Process_Name <> "Support" Then
			Log_Separator()
			Log_Message("Normal", "Uploading logs to central server")
			Log_Indent("+")
			Advance_ProgressBar(5)
			If UCase(Process_Name) = UCase("FullBackup") And Not Is_Empty(Backup_Target_Folder) Then
				Copy_File(Process_Log_Path, Backup_Target_Folder & "\")
			End If
			' Logs are staged in Temp_Folder for FinalUpload and then removed from there once the
			' upload returns.
			Copy_File(Home_Folder & "\*.LOG", Temp_Folder)
			WinSCP_FTP("FinalUpload", "", "", "")
			Delete_File(Temp_Folder & "\*.LOG")
		End If

		Advance_ProgressBar(5)

		If Shutdown_Request <> "" Then
			Shutdown_Computer(Shutdown_Request)
		End If

		Log_Indent("-")

		If Not Is_Empty(Process_Log_Handler) Then
			Advance_ProgressBar(5)
			Log_Separator()
			' Three blank lines close off this run's section before the handle is closed; setting
			' it to Nothing makes later Is_Empty checks see no open log.
			Process_Log_Handler.Write(vbCrLf)
			Process_Log_Handler.Write(vbCrLf)
			Process_Log_Handler.Write(vbCrLf)
			Process_Log_Handler.Close()
			Process_Log_Handler = Nothing
		End If


		' Current_Process_Errors is used as a Boolean here, so any nonzero count gives the warning
		' balloon.
		If Current_Process_Errors Then
			BalloonTip_Feedback(System_Name & " " & Get_Text("Process completed with warnings"), "Warning", False)
		Else
			BalloonTip_Feedback(System_Name & " " & Get_Text("Process completed Successfully"), "Info", False)
		End If

		Advance_ProgressBar(5)

		' The helper task is stopped before Helper.BAT may run.
		Terminate_Process("Helper_Schtasks")

		' The helper batch runs only when no shutdown was requested.
		If Shutdown_Request = "" Then
			Advance_ProgressBar(5)
			If File_Exists(Temp_Folder & "\" & System_Name & "_Helper.BAT") Then
				Log_Message("Normal", "Executing Helper.BAT")
				Launch_External_Command(Temp_Folder & "\" & System_Name & "_Helper.BAT", "", True, False, False)
			End If
		End If

		' If a helper batch is present, the temp folder is left intact.
		If Not File_Exists(Temp_Folder & "\" & System_Name & "_Helper.BAT") Then
			Empty_Folder(Temp_Folder)
		End If

	End Sub

'------------------------------------------------------------------------------------------------
	Public Function Version_Level(ByVal Aux_Version, ByVal Aux_Level)

		' The array from Version_Parts must have at least Aux_Level entries when Aux_Level is 4 or
		' less.
		Dim Aux_Array : Aux_Array = Version_Parts(Aux_Version)
		Dim Aux_No
		Version_Level = ""
		For Aux_No = 1 To 4
			If Aux_No <= Aux_Level Then
				Version_Level = Version_Level & Aux_Array(Aux_No - 1) & "."
			Else
				Version_Level = Version_Level & "0."
			End If
		Next
		' This drops the trailing dot left by the loop.
		Version_Level = Left(Version_Level, Len(Version_Level) - 1)

	End Function

'------------------------------------------------------------------------------------------------
	Public Function Is_On_List(ByVal Aux_List As String, ByVal Aux_Value As String, ByVal Aux_Mode As String)

		' The list and the value are uppercased, so every mode ignores case. An empty list or
		' value returns False.
		Aux_List = Clean_List(UCase(Aux_List), ";")
		Aux_Value = UCase(Trim(Aux_Value))
		Aux_Mode = UCase(Aux_Mode)

		Is_On_List = False : Dim Aux_Item

		If Not Is_Empty(Aux_List) And Not Is_Empty(Aux_Value) Then
			If Aux_Mode = "MATCH" Then
				' Wrapping both in semicolons forces a whole-item match, so "AB" is not found in
				' "ABC;X".
				Is_On_List = InStr(";" & Aux_List & ";", ";" & Aux_Value & ";") <> 0
			ElseIf Aux_Mode = "<>" Then
				' In "<>" mode the value is first looked for anywhere in the joined list text, so
				' "DOB" is found in "ADOBE;X".
				Is_On_List = InStr(Aux_List, Aux_Value) <> 0
			End If
			' If that fails, or in PARTIAL mode, each item is tested as a substring of the value,
			' so item "ADOBE" matches value "ADOBE READER". Any other mode returns False.
			If (Aux_Mode = "<>" And Not Is_On_List) Or (Aux_Mode = "PARTIAL") Then
				For Each Aux_Item In Split_List(Aux_List, ";")
					Is_On_List = Is_On_List Or (InStr(Aux_Value, Aux_Item) <> 0)
					If Is_On_List Then Exit For
				Next
			End If
		End If

	End Function

End Module
