' Uninstalls the program on this computer, but only when the process has local administrator
' rights. It logs and confirms the uninstall, then makes a restore point. It then cleans up in a
' fixed order: the license and error-log files on the central server, the uninstall registry
' entry, shortcuts, scheduled tasks and two named applications. Last, it calls the helper and
' shows a farewell message. Log_Indent calls wrap each stage, and every "+" has a matching "-", so
' the log nesting returns to its starting level.
Imports Microsoft.Win32
Imports System.Threading
Imports System.Security

Partial Module LocalRoutines

	''' <summary>
	''' When the argument is True, a Question dialog decides whether anything is removed. When it is
	''' False, the user only sees a notice and the uninstall goes ahead.
	''' </summary>
	Public Sub UnInstall_Process(Aux_Confirm_Uninstall As Boolean)

		Dim Aux_Confirmed As Object = Nothing

		Log_Message("Normal", "UnInstalling " & System_Name)
		Log_Indent("+")

		Log_Message("Normal", "Confirm uninstall: " & Aux_Confirm_Uninstall)

		' The farewell text is built here but is shown only at the end, after a completed
		' uninstall.
		Dim Aux_Msg As Object = Get_Text("We are sorry you uninstalled") & " " & System_Name & ". " & Get_Text("Remember to maintain your computer up to date and protected, and always take good backups")

		' These two assignments happen before the rights check, so they take effect even when
		' nothing is uninstalled.
		License_SystemFlavor = "Beta"
		Is_Licensed = True

		If Local_Admin_Rights Then

			' The default is True, so only the Question dialog's result can cancel the uninstall.
			Aux_Confirmed = True

			If Aux_Confirm_Uninstall = True Then

				Aux_Confirmed = Custom_Message(Get_Text("Are you sure yo want to uninstall") & " " & System_Name & "?", "Question", 0, False)

			Else

				' The result of this notice is ignored, and the uninstall continues whatever it
				' returns.
				Custom_Message(System_Name & " " & Get_Text("will be uninstalled now"), "Info", 30, True)
				Aux_Confirmed = True

			End If

			' Aux_Confirmed is an Object, so the dialog result is converted to Boolean at run time.
			If Aux_Confirmed Then

				' The restore point is made before any deletion, so it records the system as it
				' was before cleanup.
				Create_System_Restore_Point(True)

				Add_History_Log("Normal", System_Name & " uninstalled")

				Log_Message("Normal", "Cleaning central server")
				Log_Indent("+")

				' The license file name is taken from the local path and used as the remote name
				' in each server folder.
				WinSCP_FTP("Delete", "LicenseRequests", "", Aux_FSO.GetFileName(License_File))

				Copy_File(License_File, Temp_Folder)

				Decrypt_File(Temp_Folder & "\" & Aux_FSO.GetFileName(License_File))

				WinSCP_FTP("Send", "OldLicenseFiles", Temp_Folder, Aux_FSO.GetFileName(License_File))

				' The decrypted temporary copy is deleted right after it is sent.
				Delete_File(Temp_Folder & "\" & Aux_FSO.GetFileName(License_File))

				WinSCP_FTP("Delete", "LicenseFiles", "", Aux_FSO.GetFileName(License_File))
				' The error-log name depends on Computer_Identifier, so it matches only this
				' machine's log.
				WinSCP_FTP("Delete", "ProcessLogs", "", "Errors_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG")

				Log_Indent("-")

				Log_Message("Normal", "Cleaning registry")
				Log_Indent("+")

				' Registry Cleanup
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\AdministrationFolder")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\DevelopmentFolder")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\DisplayIcon")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\DisplayName")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\DisplayVersion")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\AdminGroup")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\SystemFlavor")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\HelpLink")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\HelpTelephone")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\Publisher")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\UninstallString")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\URLInfoAbout")
				Registry_Delete_Value("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\URLUpdateInfo")
				Registry_Delete_Key("HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name)

				Log_Indent("-")

				Log_Message("Normal", "Removing program shortcuts")
				Log_Indent("+")

				' Removing program shortcuts
				Delete_From_System_Folder("StartMenu", System_Name & "\*.*")
				' StartMenu uses "\*.*", which means files inside a System_Name subfolder. Startup
				' and Desktop use a name prefix, so they match files whose names start with
				' System_Name.
				Delete_From_System_Folder("Startup", System_Name & "*.*")
				Delete_From_System_Folder("Desktop", System_Name & "*.*")
				Delete_From_System_Folder("Desktop", Get_Text("Remote Support") & "*.*")
				Delete_From_System_Folder("Desktop", "Quick Assist*.*")

				' The files are deleted first, so the folder is empty when it is removed.
				Delete_File(System_Folder_Path("CommonStartMenu") & "\" & System_Name & "\*.*")
				Delete_Folder(System_Folder_Path("CommonStartMenu") & "\" & System_Name)

				Log_Indent("-")

				Log_Message("Normal", "Removing system tasks")
				Log_Indent("+")

				' Task names follow the pattern System_Name & "_" & suffix, which gives four fixed
				' tasks.
				Delete_Scheduled_Task(System_Name & "_" & "FullBackup")
				Delete_Scheduled_Task(System_Name & "_" & "Startup")
				Delete_Scheduled_Task(System_Name & "_" & "Download")
				Delete_Scheduled_Task(System_Name & "_" & "Idle")

				Log_Indent("-")

				Log_Message("Normal", "Removing Applications")
				Log_Indent("+")

				Standard_Uninstall("TeamViewer", "TeamViewer", "", "")
				Standard_Uninstall("Zoho Assist Unattended Agent", "Zoho Assist Unattended Agent", "", "")

				Log_Indent("-")

				' The helper is prepared only after every cleanup stage has run.
				Prepare_Helper("Uninstall")

				Custom_Message(Aux_Msg, "Info", 0, True)

			End If

		Else

			' Without admin rights nothing is removed, and only an error is logged.
			Log_Error_Message(Get_Text("You do not have enough rights to uninstall") & " " & System_Name & ". " & Get_Text("Please log on with an administrator account"), 0, 0)

		End If

		' This closes the indent opened at the start, on both branches.
		Log_Indent("-")

	End Sub
End Module
