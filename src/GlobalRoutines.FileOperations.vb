' Shared helper routines for file-system, list, registry, license and debug-logging work, all
' living on one module and sharing module-level state such as Aux_FSO, Aux_Registry, the
' *_Contents INI texts and Total_Packages_To_Report. Most routines bracket their work with a Debug
' log line plus Log_Indent("+")/("-") so nested calls show as indented log output. File routines
' swallow file-system exceptions and report through Log_Error_Message instead of throwing, and
' Folder_Exists is the gatekeeper that File_Exists and Create_Folder rely on. INI lookups go
' through Get_INI_Value with the " =" separator, and Get_Package_Definition_Value layers three INI
' sources over each other.
Partial Module GlobalRoutines

	Function Create_Folder(Aux_Target)

		Log_Message("Debug", "Create_Folder: " & Aux_Target)
		Log_Indent("+")
		' An empty target skips all work and still reports True.
		Create_Folder = True
		If Not Is_Empty(Aux_Target) Then
			If Not Folder_Exists(Aux_Target) Then
				Try
					My.Computer.FileSystem.CreateDirectory(Aux_Target)
				Catch
				End Try
				' When creation fails this logs once with codes 0,0 and the check below logs again
				' with 1,10.
				If Not Folder_Exists(Aux_Target) Then Log_Error_Message("Folder could not be created: " & Aux_Target, 0, 0)
			Else
				Log_Message("Debug", "Attempt to create an already existing folder: " & Aux_Target)
			End If
			If Folder_Exists(Aux_Target) Then
				Create_Folder = True
			Else
				Log_Error_Message("Folder could not be created: " & Aux_Target, 1, 10)
				Create_Folder = False
			End If
		End If
		Log_Indent("-")

	End Function

	Sub Copy_File(Aux_Source_Wildcard_File_Name, Aux_Target_Folder)

		Log_Message("Debug", "Copy_File: " & Aux_Source_Wildcard_File_Name & " - " & Aux_Target_Folder)
		Log_Indent("+")
		If Not Is_Empty(Aux_Source_Wildcard_File_Name) Then
			' The trailing backslash is removed because a "\" is always added before the file name
			' when copying.
			If Right(Aux_Target_Folder, 1) = "\" Then Aux_Target_Folder = Left(Aux_Target_Folder, Len(Aux_Target_Folder) - 1)
			Dim Aux_File_Name = Last_Part(Aux_Source_Wildcard_File_Name, "\")
			' Splits at the last backslash, so "C:\Src\*.ini" yields pattern "*.ini" and folder
			' "C:\Src\" (the folder keeps its trailing backslash).
			Dim Aux_Folder = Left(Aux_Source_Wildcard_File_Name, Len(Aux_Source_Wildcard_File_Name) - Len(Aux_File_Name))
			For Each foundFile As String In My.Computer.FileSystem.GetFiles(Aux_Folder, FileIO.SearchOption.SearchTopLevelOnly, Aux_File_Name)
				' Each file is tried on its own, so one failed copy does not stop the remaining
				' matches.
				Try
					Log_Message("Debug", Last_Part(foundFile, "\"))
					My.Computer.FileSystem.CopyFile(foundFile, Aux_Target_Folder & "\" & Last_Part(foundFile, "\"), FileIO.UIOption.OnlyErrorDialogs, FileIO.UICancelOption.DoNothing)
				Catch
				End Try
			Next
		End If
		Log_Indent("-")

	End Sub

	Sub Copy_Rename_File(Aux_Source_File, Aux_Target_File)

		Log_Message("Debug", "Copy_Rename_File: " & Aux_Source_File & " - " & Aux_Target_File)
		Log_Indent("+")
		' A missing source is skipped without any error log.
		If File_Exists(Aux_Source_File) Then
			Try
				' The True argument overwrites an existing target file.
				My.Computer.FileSystem.CopyFile(Aux_Source_File, Aux_Target_File, True)
			Catch
				Log_Error_Message("File could not be copied: " & Aux_Source_File & " - " & Aux_Target_File & " - " & Error_Message(), 0, 0)
			End Try
		End If
		Log_Indent("-")

	End Sub

	Sub Copy_Folder(Aux_Source, Aux_Target)

		Log_Message("Debug", "Copy_Folder: " & Aux_Source & " - " & Aux_Target)
		Log_Indent("+")
		If Not Is_Empty(Aux_Source) Then
			Try
				' The True argument overwrites files that already exist in the target, merging
				' into an existing folder.
				My.Computer.FileSystem.CopyDirectory(Aux_Source, Aux_Target, True)
			Catch
				Log_Error_Message("Folder could not be copied: " & Aux_Source & " - " & Aux_Target & " - " & Error_Message(), 0, 0)
			End Try
		End If
		Log_Indent("-")

	End Sub

	Function Folder_Exists(Aux_Folder As String) As Boolean

		Aux_Folder = Replace(Aux_Folder, "/", "\")
		Aux_Folder = Trim(Aux_Folder)
		If Not Is_Empty(Aux_Folder) Then
			' The search starts at character 3 so a UNC prefix like "\\server\share" passes, while
			' "C:\a\\b" is rejected; "%" and "*" also reject the path.
			If InStr(Mid(Aux_Folder, 3, 1000), "\\") = 0 And InStr(Aux_Folder, "%") = 0 And InStr(Aux_Folder, "*") = 0 Then
				' The appended backslash also appears in the Debug log below.
				If Not Right(Aux_Folder, 1) = "\" Then Aux_Folder = Aux_Folder & "\"
				Try
					Folder_Exists = System.IO.Directory.Exists(Aux_Folder)
				Catch
					Folder_Exists = False
				End Try
				' For a UNC path that Directory.Exists denies, a nonzero result from
				' Get_Free_Space counts as existing.
				If Folder_Exists = False And Left(Aux_Folder, 2) = "\\" Then Folder_Exists = CBool(Get_Free_Space(Aux_Folder))
			Else
				Log_Error_Message("Missconstructed folder path: " & Aux_Folder, 0, 0)
				Folder_Exists = False
			End If
		Else
			Folder_Exists = False
		End If
		Log_Message("Debug", "Folder_Exists: " & Aux_Folder & " - " & Folder_Exists)

	End Function

	Function File_Exists(Aux_Wildcard_File_Name As String) As Boolean

		File_Exists = False
		Aux_Wildcard_File_Name = Trim(Replace(Aux_Wildcard_File_Name, "/", "\"))
		Dim Aux_File_Name = "NotFound"
		Dim Aux_Folder = "NotFound"
		If Not Is_Empty(Aux_Wildcard_File_Name) Then
			Aux_File_Name = Last_Part(Aux_Wildcard_File_Name, "\")
			' The folder keeps its trailing backslash, which Folder_Exists accepts as is.
			Aux_Folder = Left(Aux_Wildcard_File_Name, Len(Aux_Wildcard_File_Name) - Len(Aux_File_Name))
			If Folder_Exists(Aux_Folder) Then
				Try
					' The match count is converted to Boolean, so any number of matches above zero
					' gives True and zero gives False.
					File_Exists = System.IO.Directory.GetFiles(Aux_Folder, Aux_File_Name).Length
				Catch
					File_Exists = False
				End Try
			Else
				File_Exists = False
			End If
		Else
			File_Exists = False
		End If
		Log_Message("Debug", "File_Exists: " & Aux_Wildcard_File_Name & " - " & File_Exists)
		If File_Exists = False Then
			' A False result is cross-checked against Aux_FSO; a disagreement is only logged and
			' the returned value stays False.
			If Aux_FSO.FileExists(Aux_Wildcard_File_Name) Then Log_Error_Message("File_Exists claims file does not exist but it really does exist: " & Aux_Wildcard_File_Name, 0, 0)
		End If

	End Function

	Function Split_List(Aux_String As String, Aux_Separator As String) As Array

		Clean_List(Aux_String, Aux_Separator)
		Try
			' RemoveEmptyEntries drops the blanks left by adjacent or trailing separators.
			Split_List = Aux_String.Split(New String() {Aux_Separator}, StringSplitOptions.RemoveEmptyEntries)
		Catch
			' A failure, such as a Nothing string, yields an empty array instead of an exception.
			Split_List = New Object() {}
		End Try

	End Function

	Function Clean_List(Aux_List As String, Aux_Separator As String) As String

		' Wrapping with separators lets every entry, including the first and last, be matched as
		' separator-entry-separator.
		Aux_List = Aux_Separator & Trim(Aux_List) & Aux_Separator
		Clean_List = ""
		Dim Aux_Entry
		For Each Aux_Entry In Split(Aux_List, Aux_Separator)
			Aux_Entry = Trim(Aux_Entry)
			If Not Aux_Entry = "" Then
				' Duplicates are skipped by searching for the delimited entry, so " a, b,,a " with
				' "," builds ",a,,b,".
				If InStr(Clean_List, Aux_Separator & Aux_Entry & Aux_Separator) = 0 Then Clean_List = Clean_List & Aux_Separator & Aux_Entry & Aux_Separator
			End If
		Next
		' Doubled separators between entries collapse here, turning ",a,,b," into ",a,b,".
		Clean_List = Replace(Clean_List, Aux_Separator & Aux_Separator, Aux_Separator)
		Clean_List = Replace(Clean_List, Aux_Separator & Aux_Separator, Aux_Separator)
		Clean_List = Replace(Clean_List, Aux_Separator & Aux_Separator, Aux_Separator)
		Clean_List = Replace(Clean_List, Aux_Separator & Aux_Separator, Aux_Separator)
		Clean_List = Trim(Clean_List)
		' The end stripping compares a single character, so it only removes one-character
		' separators; ",a,b," ends as "a,b".
		If Left(Clean_List, 1) = Aux_Separator Then Clean_List = Right(Clean_List, Len(Clean_List) - 1)
		If Right(Clean_List, 1) = Aux_Separator Then Clean_List = Left(Clean_List, Len(Clean_List) - 1)
		Clean_List = Trim(Clean_List)

	End Function

	Sub Registry_Delete_Value(Aux_Value_Path)

		Log_Message("Debug", "Registry_Delete_Value: " & Aux_Value_Path)
		Log_Indent("+")
		Dim Aux_Value_Root_Key As Object = First_Part(Aux_Value_Path, "\")
		Dim Aux_Value_SubKey
		Dim Aux_ValueName
		Dim Aux_Value_Root_Key_Code
		If UCase(Aux_Value_Root_Key) = "HKEY_LOCAL_MACHINE" Then
			' Every root other than HKEY_LOCAL_MACHINE falls through to HKEY_CURRENT_USER.
			Aux_Value_Root_Key_Code = HKEY_LOCAL_MACHINE
		Else
			Aux_Value_Root_Key_Code = HKEY_CURRENT_USER
		End If
		Aux_ValueName = Last_Part(Aux_Value_Path, "\")
		' Takes everything after the root and its backslash; for root HKEY_LOCAL_MACHINE and value
		' name Level in "HKEY_LOCAL_MACHINE\Software\App\Level", this gives "Software\App\Level"
		' and the next line trims it to "Software\App".
		Aux_Value_SubKey = Mid(Aux_Value_Path, Len(Aux_Value_Root_Key) + 2, 5000)
		Aux_Value_SubKey = Left(Aux_Value_SubKey, Len(Aux_Value_SubKey) - Len(Aux_ValueName) - 1)
		Aux_Registry.DeleteValue(Aux_Value_Root_Key_Code, Aux_Value_SubKey, Aux_ValueName)
		Log_Indent("-")

	End Sub

	Sub Registry_Delete_Key(Aux_Key_Path)

		Log_Message("Debug", "Registry_Delete_Key: " & Aux_Key_Path)
		Log_Indent("+")
		Dim Aux_Value_Root_Key As Object = First_Part(Aux_Key_Path, "\")
		Dim Aux_Value_SubKey
		Dim Aux_SubKeyName
		Dim Aux_Value_Root_Key_Code
		If UCase(Aux_Value_Root_Key) = "HKEY_LOCAL_MACHINE" Then
			Aux_Value_Root_Key_Code = HKEY_LOCAL_MACHINE
		Else
			Aux_Value_Root_Key_Code = HKEY_CURRENT_USER
		End If
		Aux_Value_SubKey = Mid(Aux_Key_Path, Len(Aux_Value_Root_Key) + 2, 5000)
		' Values are removed first, then each subkey recursively, so the key is empty before
		' DeleteKey runs on it.
		For Each Aux_SubKeyName In Enumerate_Registry("Values", Aux_Key_Path)
			Registry_Delete_Value(Aux_Key_Path & "\" & Aux_SubKeyName)
			' DoEvents keeps the application processing its message queue during long recursive
			' deletes.
			Application.DoEvents()
		Next
		For Each Aux_SubKeyName In Enumerate_Registry("Subkeys", Aux_Key_Path)
			Registry_Delete_Key(Aux_Key_Path & "\" & Aux_SubKeyName)
			Application.DoEvents()
		Next
		Aux_Registry.DeleteKey(Aux_Value_Root_Key_Code, Aux_Value_SubKey)
		Log_Indent("-")

	End Sub

	Sub Add_Package_To_Report(Aux_Package, Aux_Reason)

		Log_Message("Normal", "Requesting package documentation: " & Aux_Package & " - " & Aux_Reason)
		Log_Indent("+")
		' The counter grows on every call, including calls past the limit.
		Total_Packages_To_Report = Total_Packages_To_Report + 1
		' Only the first nine requests reach the package list; later ones are logged and dropped.
		If Total_Packages_To_Report < 10 Then
			Manage_List("License_PackagesToReport", License_PackagesToReport, "Add", Aux_Package)
			Log_Error_Message("Requesting package documentation - " & Aux_Reason, 0, 0)
		Else
			Log_Message("Normal", "Limit reached. Skipping request")
		End If
		Log_Indent("-")

	End Sub

	Function Get_License_Value(Aux_Contents, Aux_Section, Aux_Key)

		Log_Message("Debug", "Get_License_Value: " & Aux_Section & " - " & Aux_Key & " - " & Len(Aux_Contents))
		Log_Indent("+")
		Get_License_Value = ""
		' Empty license contents return "" without calling Get_INI_Value.
		If Not Is_Empty(Aux_Contents) Then Get_License_Value = Get_INI_Value(Aux_Contents, Aux_Section, Aux_Key, " =")
		Log_Indent("-")

	End Function

	Function Get_Package_Definition_Value(ByVal Aux_Section As String, Aux_Key As String, Optional Aux_Architecture As String = "")

		Dim Aux_Value As Object = ""
		If Aux_Architecture = "" Then Aux_Architecture = OS_Architecture
		' Any architecture text containing "64", such as "x64", takes this path.
		If InStr(Aux_Architecture, "64") Then
			' If this is the 64-bit version, try the 64 bit defintion
			Aux_Value = Get_INI_Value(License_Contents, Aux_Section, Aux_Key & "_64", " =")
			If Aux_Value = "" Then
				Aux_Value = Get_INI_Value(AdminGroup_Contents, Aux_Section, Aux_Key & "_64", " =")
				If Aux_Value = "" Then
					Aux_Value = Get_INI_Value(Package_Definitions_Contents, Aux_Section, Aux_Key & "_64", " =")
				Else
					Log_Message("Debug", "Definition exception found on Admingroup file")
				End If
			Else
				Log_Message("Debug", "Definition exception found on license")
			End If
		End If
		' Lookup order is license, then AdminGroup, then package definitions; on 64-bit, "Path_64"
		' is tried in all three before plain "Path", so a _64 package definition outranks a plain
		' license value.
		If Aux_Value = "" Then
			Aux_Value = Get_INI_Value(License_Contents, Aux_Section, Aux_Key, " =")
			If Aux_Value = "" Then
				Aux_Value = Get_INI_Value(AdminGroup_Contents, Aux_Section, Aux_Key, " =")
				If Aux_Value = "" Then
					Aux_Value = Get_INI_Value(Package_Definitions_Contents, Aux_Section, Aux_Key, " =")
				Else
					Log_Message("Debug", "Definition exception found on Admingroup file")
				End If
			Else
				Log_Message("Debug", "Definition exception found on license")
			End If
		End If
		If Aux_Value <> "" Then Log_Message("Debug", "Get_Package_Definition_Value: " & Aux_Section & " - " & Aux_Key & " - " & Aux_Value)
		Return Aux_Value

	End Function

	Sub Disable_Debug_Messages(Aux_Disable As Boolean)

		' True always disables; False enables debug output only for the Install process
		' (case-insensitive) or a non-Production flavor.
		If Aux_Disable Then
			Debug_Messages_Allowed = False
			Exit Sub
		End If
		If UCase(Process_Name) = UCase("Install") Then
			Debug_Messages_Allowed = True
			Exit Sub
		End If
		If Not License_SystemFlavor = "Production" Then
			Debug_Messages_Allowed = True
			Exit Sub
		End If
		Debug_Messages_Allowed = False

	End Sub

End Module
