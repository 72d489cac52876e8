' Gathers system details through WMI and the .NET registry classes, and splits backslash paths
' into their parts. The string splitters feed the registry helpers: Get_Registry_Key cuts a full
' path such as "HKEY_CURRENT_USER\Software\App" into a hive name and a subkey path, and the other
' registry functions build on it. Each function that receives a RegistryKey from Get_Registry_Key
' closes it before returning. Failures are mostly caught and turned into a result: Nothing,
' "NotFound", True or an empty array.
Imports Microsoft.Win32

Partial Module GlobalRoutines
    '###################################################################################################################################################
    'REVIEW_USB_PORTS
    '###################################################################################################################################################
    Public Sub Review_USB_Ports()

        Log_Separator()
        Detail_Feedback("Reviewing USB Ports")
        Log_Indent("+")

        ' Starts with two blank slots; after each ReDim there is one spare slot past the last
        ' entry, and the blank check below skips it. With no hubs, both original blanks are
        ' skipped and nothing is logged.
        Dim Aux_Message_Array() As Object = {"", ""}
        Dim i As Object = 0
        Dim objItem
        Dim objWMIService
        Try
            objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\cimv2")

            For Each objItem In objWMIService.ExecQuery("Select * from Win32_USBHub")
                i += 1
                ReDim Preserve Aux_Message_Array(i)
                Aux_Message_Array(i - 1) = objItem.Description & " - " & objItem.DeviceID & " - " & objItem.PNPDeviceID & " - " & objItem.NumberOfPorts & " - " & objItem.USBVersion
            Next

            ' The entries are sorted so that the hubs are logged alphabetically rather than in WMI
            ' enumeration order.
            Array.Sort(Aux_Message_Array)
            For i = 0 To UBound(Aux_Message_Array)
                ' Both "" and Nothing compare equal to "" in VB, so this skips the spare slot
                ' whether or not it was filled by ReDim Preserve.
                If Aux_Message_Array(i) <> "" Then
                    Log_Message("Normal", Aux_Message_Array(i))
                End If
            Next
        Catch
        End Try

        ' Sits outside the Try, so the indent opened above is closed even when the WMI call fails
        ' and the error is silently swallowed.
        Log_Indent("-")
    End Sub
    '#################################################################################################################################################################################
    'LAST_PART
    '#################################################################################################################################################################################
    Public Function Last_Part(ByVal Aux_String As String, Optional ByVal Aux_Separator As String = "\") As String

        Dim Aux_Result As String

        Aux_Result = Aux_String
        Try
            ' InStrRev gives 0 when the separator is absent, so Mid starts at 1 and returns the
            ' whole string. Example: "A\B\C" gives "C", and "A\B\" gives "". At most 1000
            ' characters are kept.
            Aux_Result = Mid(Aux_String, InStrRev(Aux_String, Aux_Separator) + 1, 1000)
        Catch
            Log_Error_Message("Problem finding last part: " & Error_Message() & " - " & Aux_String & " - " & Aux_Separator)
        End Try

        Last_Part = Aux_Result
    End Function

    Public Function First_Part(ByVal Aux_String As String, Optional ByVal Aux_Separator As String = "\") As String
        Dim Aux_Result As String

        Aux_Result = Aux_String

        Try
            ' InStr gives 0 when the separator is absent, which makes Left's length -1. Left then
            ' throws, and the catch logs the error and keeps the whole string. Example:
            ' "HKEY_USERS\S\X" gives "HKEY_USERS".
            Aux_Result = Left(Aux_String, InStr(Aux_String, Aux_Separator) - 1)
        Catch
            Log_Error_Message("Problem finding first part: " & Error_Message() & " - " & Aux_String & " - " & Aux_Separator)
        End Try

        First_Part = Aux_Result

    End Function

    Public Function Mid_Part(ByVal Aux_String As String, Optional ByVal Aux_Separator As String = "\") As String
        Dim Aux_Result As String

        Aux_Result = Aux_String

        If Not Is_Empty(Aux_Result) Then
            Try
                ' Drops everything up to and including the first separator:
                ' "HKEY_LOCAL_MACHINE\Software\App\" becomes "Software\App\".
                Aux_String = Mid(Aux_String, InStr(Aux_String, Aux_Separator) + 1, 5000)
                ' Drops the last separator and anything after it, giving "Software\App". If no
                ' separator remains, Left(-1) throws, and the catch returns the original input
                ' unchanged.
                Aux_String = Left(Aux_String, InStrRev(Aux_String, Aux_Separator) - 1)
                Aux_Result = Aux_String
            Catch
                Log_Error_Message("Problem finding mid part: " & Error_Message() & " - " & Aux_String & " - " & Aux_Separator)
            End Try
        End If

        Mid_Part = Aux_Result

    End Function


    '###################################################################################################################################################
    'GET_REGISTRY_KEY
    '###################################################################################################################################################
    Public Function Get_Registry_Key(ByVal Aux_Key As String, ByVal Aux_Writable As Boolean) As RegistryKey
        Dim Aux_Hive As Object
        Dim Rest_Of_Key As Object
        Dim Aux_Result As RegistryKey
        Aux_Result = Nothing

        ' Adds the trailing backslash that Mid_Part needs. Without it, Mid_Part would cut off the
        ' final segment, and "HKEY_CURRENT_USER\Software\App" would open "Software" instead of
        ' "Software\App".
        If Right(Aux_Key, 1) <> "\" Then Aux_Key = Aux_Key & "\"

        If Not Is_Empty(Aux_Key) Then
            Aux_Hive = First_Part(Aux_Key)
            Rest_Of_Key = Mid_Part(Aux_Key)
            Try
                ' Only the full hive names are recognised. Abbreviations such as "HKLM" fall
                ' through to the Else branch and return Nothing.
                If Aux_Hive = "HKEY_LOCAL_MACHINE" Then
                    ' OpenSubKey returns Nothing for a missing key. A thrown error, such as denied
                    ' access, is also turned into Nothing by the catch. The caller must Close a
                    ' non-Nothing result.
                    Aux_Result = Registry.LocalMachine.OpenSubKey(Rest_Of_Key, Aux_Writable)
                ElseIf Aux_Hive = "HKEY_CURRENT_USER" Then
                    Aux_Result = Registry.CurrentUser.OpenSubKey(Rest_Of_Key, Aux_Writable)
                ElseIf Aux_Hive = "HKEY_CLASSES_ROOT" Then
                    Aux_Result = Registry.ClassesRoot.OpenSubKey(Rest_Of_Key, Aux_Writable)
                ElseIf Aux_Hive = "HKEY_USERS" Then
                    Aux_Result = Registry.Users.OpenSubKey(Rest_Of_Key, Aux_Writable)
                ElseIf Aux_Hive = "HKEY_CURRENT_CONFIG" Then
                    Aux_Result = Registry.CurrentConfig.OpenSubKey(Rest_Of_Key, Aux_Writable)
                Else
                    Aux_Result = Nothing
                End If
            Catch
                Aux_Result = Nothing
            End Try
        End If
        Get_Registry_Key = Aux_Result
    End Function

    '###################################################################################################################################################
    'REGISTRY_KEY_EXISTS
    '###################################################################################################################################################
    Public Function Registry_Key_Exists(ByVal Aux_Key As String) As Boolean
        Dim Aux_Result As Boolean
        Aux_Result = False

        If Not Is_Empty(Aux_Key) Then
            Dim Aux_Registry_Key As RegistryKey = Get_Registry_Key(Aux_Key, False)
            If Aux_Registry_Key Is Nothing Then
                Aux_Result = False
            Else
                Aux_Result = True
                ' The key was opened only to test that it exists, so its handle is released at
                ' once.
                Aux_Registry_Key.Close()
            End If
        End If

        Registry_Key_Exists = Aux_Result
    End Function

    '###################################################################################################################################################
    'REGISTRY_READ
    '###################################################################################################################################################
    Public Function Registry_Read(ByRef Aux_Value As String)
        Dim Aux_Result

        Aux_Result = Registry_Read_Silent(Aux_Value)

        ' Logs the same outcome as the silent version, including the "NotFound" sentinel.
        Log_Message("Debug", "Registry_Read: " & Aux_Value & " - " & Convert.ToString(Aux_Result))
        Registry_Read = Aux_Result
    End Function

    Public Function Registry_Read_Silent(ByRef Aux_Value As String)
        Dim Aux_Result
        Dim Aux_Registry_Key
        Dim Aux_Entry

        Try
            ' "NotFound" is a sentinel string that callers compare against. A successful read
            ' returns GetValue's object, which is not necessarily a String.
            Aux_Result = "NotFound"
            If Not Is_Empty(Aux_Value) Then
                Aux_Entry = Last_Part(Aux_Value)
                ' Cuts the entry name and its separator off the end of the path. Example:
                ' "HKEY_LOCAL_MACHINE\Software\App\Version" gives entry "Version" and key
                ' "HKEY_LOCAL_MACHINE\Software\App". A path with no backslash makes Left's length
                ' -1, and that error ends as "NotFound".
                Aux_Registry_Key = Get_Registry_Key(Left(Aux_Value, Len(Aux_Value) - Len(Aux_Entry) - 1), False)

                If Aux_Registry_Key Is Nothing Then
                    Aux_Result = "NotFound"
                Else
                    ' A path that ends in "\" gives an empty entry name. That reads the key's
                    ' default value, with "" rather than "NotFound" when the default value is
                    ' unset.
                    If Aux_Entry <> "" Then
                        Aux_Result = Aux_Registry_Key.GetValue(Aux_Entry, "NotFound")
                    Else
                        Aux_Result = Aux_Registry_Key.GetValue(Aux_Entry, "")
                    End If
                    Aux_Registry_Key.Close()
                End If
            End If
        Catch
            Aux_Result = "NotFound"
        End Try

        Registry_Read_Silent = Aux_Result
    End Function

    '###################################################################################################################################################
    'REGISTRY_KEY_EMPTY
    '###################################################################################################################################################
    Public Function Registry_Key_Empty(ByVal Aux_Key) As Object
        Dim Aux_Result As Object = True
        Dim Aux_Registry_Key
        Dim Aux_Value_Elements As Object = 0
        Dim Aux_Subkey_Elements As Object = 0

        If Not Is_Empty(Aux_Key) Then
            Aux_Registry_Key = Get_Registry_Key(Aux_Key, False)
            If Aux_Registry_Key Is Nothing Then
                Aux_Result = True
            Else
                ' UBound of an empty array is -1, so each count here is the number of names minus
                ' one.
                Aux_Value_Elements = UBound(Aux_Registry_Key.GetValueNames)
                Aux_Subkey_Elements = UBound(Aux_Registry_Key.GetSubKeyNames)
                Aux_Registry_Key.Close()

                ' The sum is -2 only when there are no values and no subkeys. Example: one value
                ' and no subkeys gives 0 + -1 = -1, which is not below -1, so the key is not
                ' empty. A missing or unopenable key counts as empty.
                Aux_Result = (Aux_Value_Elements + Aux_Subkey_Elements < -1)

            End If
        End If

        Log_Message("Debug", "Registry_Key_Empty: " & Aux_Key & " - " & Aux_Result & " - " & Aux_Value_Elements & " - " & Aux_Subkey_Elements)
        Return Aux_Result

    End Function

    '###################################################################################################################################################
    'ENUMERATE_REGISTRY
    '###################################################################################################################################################
    Public Function Enumerate_Registry(ByVal Aux_Type, ByVal Aux_Key) As Object
        Dim Aux_Registry_Key
        Dim Aux_Result As Object = ""
        Dim Aux_Names
        Dim Aux_Counter As Object = 0

        If Not Is_Empty(Aux_Key) Then
            Aux_Registry_Key = Get_Registry_Key(Aux_Key, False)

            If Aux_Registry_Key Is Nothing Then
                Aux_Result = ""
            Else
                ' The match is case-insensitive, so "values" also works. Any other type string
                ' returns subkey names.
                If UCase(Aux_Type) = "VALUES" Then
                    Aux_Result = Aux_Registry_Key.GetValueNames
                Else
                    Aux_Result = Aux_Registry_Key.GetSubKeyNames
                End If
                Aux_Registry_Key.Close()

            End If
        Else
            Aux_Result = ""
        End If

        ' A missing key or an empty path leaves Aux_Result as "". The caller then gets an empty
        ' array, so it can always loop over the result. The counter is used only for the log line.
        If IsArray(Aux_Result) Then
            Aux_Names = Aux_Result
            Aux_Counter = UBound(Aux_Names) + 1
        Else
            Aux_Names = {}
            Aux_Counter = 0
        End If

        Log_Message("Debug", "Enumerate_Registry: " & Aux_Type & " - " & Aux_Key & ": " & Aux_Counter)

        Return Aux_Names
    End Function

    Public Sub Connect_Printer(ByVal Aux_Printer_UNC, ByVal Aux_Default)
        Log_Message("Normal", "Connect_Printer: " & Aux_Printer_UNC & " - " & Aux_Default)
        Log_Indent("+")

        Try

            ' A failed connection does not stop the attempt to make the printer the default below.
            ' Errors are left out of the log when Is_Laptop is true.
            Aux_Network.AddWindowsPrinterConnection(Aux_Printer_UNC)

        Catch
            If Not Is_Laptop() Then Log_Error_Message("Problem connecting printer: " & Error_Message() & " - " & Aux_Printer_UNC)
        End Try

        ' The value is tested as a Boolean, so it must convert to True or False.
        If Aux_Default Then
            Try

                Aux_Network.SetDefaultPrinter(Aux_Printer_UNC)

            Catch
                If Not Is_Laptop() Then Log_Error_Message("Problem setting default printer: " & Error_Message() & " - " & Aux_Printer_UNC)
            End Try

        End If

        Log_Indent("-")
    End Sub

    Public Sub Remove_Printers(ByVal Aux_Pattern)
        Dim objWMIService
        Dim objItems
        Dim objItem

        Log_Message("Removing Printers: " & Aux_Pattern, True)
        Log_Indent("+")

        Try
            ' Queries the printers on the machine named by Computer_Name rather than on ".".
            objWMIService = GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name & "\root\cimv2")
            objItems = objWMIService.ExecQuery("Select * from Win32_Printer")

            For Each objItem In objItems
                ' Only names containing "\\", meaning printer connections by UNC path, are
                ' candidates. Local printers are never removed.
                Dim PrinterIsUNC As Object = InStr(objItem.Name, "\\") <> 0
                ' Matches the pattern anywhere in the name, ignoring case. An empty pattern
                ' selects every UNC printer.
                If PrinterIsUNC And (InStr(UCase(objItem.Name), UCase(Aux_Pattern)) <> 0 Or Aux_Pattern = "") Then
                    Log_Message("Removing " & objItem.Name, False)
                    Log_Indent("+")
                    ' The single Try covers the whole loop, so one failed removal stops the
                    ' remaining removals and logs one error.
                    Aux_Network.RemovePrinterConnection(objItem.Name, True, True)
                    Log_Indent("-")

                End If
            Next

        Catch
            Log_Error_Message("Problem removing printer: " & Error_Message() & " - " & Aux_Pattern)
        End Try

        ' Outside the Try, so the indent is closed on both success and failure.
        Log_Indent("-")
    End Sub

End Module
