Imports System.Management

Partial Module GlobalRoutines
	Function Get_OS_Language() As Object

		' The "NotFound" default never reaches the caller, because the Select Case always
		' overwrites it.
		Get_OS_Language = "NotFound"
		' Holds the raw OSLanguage value, and stays "NotFound" if WMI returns no rows or fails.
		Dim intOriginalLanguage As Object = "NotFound"

		' Any error from GetObject or ExecQuery is skipped silently, so a failed lookup leaves the
		' variable at "NotFound".
		On Error Resume Next
		Dim objWMIService As Object
		Dim objItems As Object
		Dim objItem As Object

		objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\cimv2")

		objItems = objWMIService.ExecQuery("Select * from Win32_OperatingSystem")
		' If the query returned several rows, the last row's value wins.
		For Each objItem In objItems
			intOriginalLanguage = objItem.OSLanguage
		Next
		' Normal error handling is restored here, so errors after this point are raised again.
		On Error GoTo 0

		' Val converts the raw code to a number, so 1033 gives English and 2052 gives Chinese,
		' while "NotFound" becomes 0.
		Select Case Val(intOriginalLanguage)
			Case 1, 1025
				Get_OS_Language = "Arabic"
			Case 9, 1033, 2057, 3081, 4105, 5129 '0x0009 0x0409 0x0809 0x0c09 0x1009 0x1409
				Get_OS_Language = "English"
			Case 4, 2052, 1028, 3076, 4100 '0x0004    0x0804 0x0404 0x0c04 0x1004
				Get_OS_Language = "Chinese"
			Case 1029
				Get_OS_Language = "Czech"
			Case 1030
				Get_OS_Language = "Danish"
			Case 1043, 2067
				Get_OS_Language = "Dutch"
			Case 1035
				Get_OS_Language = "Finnish"
			Case 1036, 2060, 3084, 4108 '0x040c 0x080c 0x0c0c 0x100c
				Get_OS_Language = "French"
			Case 1031, 2055, 3079, 4103, 5127 '0x0407 0x0807 0x0c07 0x1007 0x1407
				Get_OS_Language = "German"
			Case 1032 '0x0408
				Get_OS_Language = "Greek"
			Case 1081 '0x0439
				Get_OS_Language = "Hindi"
			Case 1038 '0x040e
				Get_OS_Language = "Hungarian"
			Case 1039 '0x040f
				Get_OS_Language = "Icelandic"
			Case 1057 '0x0421
				Get_OS_Language = "Indonesian"
			Case 1040, 2064 '0x0410 0x0810
				Get_OS_Language = "Italian"
			Case 1041 '0411
				Get_OS_Language = "Japanese"
			Case 1042 '0412
				Get_OS_Language = "Korean"
			Case 1086 '0x043e
				Get_OS_Language = "Malay"
			Case 1044, 2068 '0414 0x 0814
				Get_OS_Language = "Norwegian"
			Case 1045 '0415
				Get_OS_Language = "Polish"
			Case 1046, 2070 '0416 Portugese 0816
				Get_OS_Language = "Portuguese"
			Case 1049, 2073 '0x0419 Russian
				Get_OS_Language = "Russian"
			Case 1034, 2058, 3082 '0x040a 0x080a 0x0c0a
				Get_OS_Language = "Spanish"
			Case 1053, 2077 '0x041d 0x081d
				Get_OS_Language = "Swedish"
			Case 1054 '0x041e
				Get_OS_Language = "Thai"
			' Unlisted codes, and the 0 from a failed lookup, both fall back to English.
			Case Else
				Get_OS_Language = "English"
		End Select

		' The raw value is logged next to the name, so a failed lookup shows as "English -
		' NotFound".
		Log_Message("Debug", "Get_OS_Language: " & Get_OS_Language & " - " & intOriginalLanguage)

	End Function

End Module
