' Gathers machine facts for the log: mapped network drives, hosts files, Windows user folders,
' chosen data folders and Outlook profiles, plus helpers to format the current error and to
' compress a folder through WMI. The Outlook path runs Review_Outlook_Profiles to Analize_Profile,
' which asks Is_PST and PST_Registry_Key about each entry and hands matches to Document_PST_File.
' Every section raises the shared log indent with Log_Indent("+") and must lower it again with
' Log_Indent("-"), so nesting stays balanced.
Imports System.Management
Imports System.IO
Imports Microsoft.Win32

Partial Module GlobalRoutines

    Public Function Enumerate_Mapped_Drives(ByVal Aux_Section) As Object
        Dim objWMIService As Object
        Dim MappedDrive As Object
        Dim Aux_Drives As Object

        Aux_Drives = ""

        ' A true Aux_Section starts a separate log section with a separator; otherwise the heading
        ' is an ordinary line under the current section.
        If Aux_Section Then
            Log_Separator()
            Detail_Feedback("Mapped drives")
        Else
            Log_Message("Normal", "Mapped drives")
        End If
        Log_Indent("+")

        objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & Computer_Name & "\root\cimv2")

        For Each MappedDrive In objWMIService.ExecQuery("Select * from Win32_MappedLogicalDisk")
            Log_Message("Normal", MappedDrive.DeviceID & " - " & MappedDrive.ProviderName)

            ' Each drive adds ";provider|device", so the result begins with ";" (e.g.
            ' ";\\srv\share|Z:") and stays "" when no drive is mapped.
            Aux_Drives = Aux_Drives & ";" & Trim(MappedDrive.ProviderName) & "|" & Trim(MappedDrive.DeviceID)
        Next MappedDrive

        Log_Indent("-")

        Return Aux_Drives
    End Function

    Public Sub Review_Hosts_Files()

        Log_Separator()
        Detail_Feedback("Revieweing Hosts files")
        Log_Indent("+")

        ' Only the paths are built here; reading and logging the file contents is left to
        ' Append_To_Log.
        Append_To_Log(OS_Folder & "\System32\Drivers\ETC\Hosts.", "")
        Append_To_Log(OS_Folder & "\System32\Drivers\ETC\LMHosts.", "")

        Log_Indent("-")

    End Sub

    Function Error_Message() As Object
        Dim Aux_error As Object

        ' Gives text such as "53 - File not found"; CR-LF pairs are removed first, then any CR
        ' left over, so the message fits on one log line.
        Aux_error = CStr(Err.Number) & " - " & Err.Description
        Aux_error = Trim(Replace(Aux_error, vbNewLine, ""))
        Aux_error = Trim(Replace(Aux_error, vbCr, ""))

        Return Aux_error
    End Function

    Sub Compress_Folder(ByVal Aux_Folder_Name)
        Dim WMI As Object
        Dim Query_DIR As Object
        Dim Folder As Object

        ' Backslashes and quotes are escaped for the WQL string literal, so C:\Data becomes
        ' C:\\Data; the backslash step must come first or the quote's escape would be doubled.
        Aux_Folder_Name = Replace(Aux_Folder_Name, "\", "\\")
        Aux_Folder_Name = Replace(Aux_Folder_Name, "'", "\'")

        WMI = GetObject("WINMGMTS:{ImpersonationLevel=Impersonate}!\\" & Computer_Name & "\root\cimv2")
        Query_DIR = WMI.ExecQuery("Select * from Win32_Directory where name = '" & Aux_Folder_Name & "'")

        For Each Folder In Query_DIR
            ' Folders already compressed are skipped, so repeated calls only act on new ones.
            If Not Folder.Compressed Then
                Folder.Compress
            End If
        Next
    End Sub

    Sub Review_Outlook_Profiles()
        Dim List_Of_Versions As Object
        Dim Version As Object
        Dim Key As Object

        Log_Separator()
        Detail_Feedback("Reviewing Outlook Profiles")
        Log_Indent("+")

        ' Each entry is a profiles root under HKEY_CURRENT_USER; the last one is outside the
        ' Office tree. Every subkey of a root is taken as one profile name.
        List_Of_Versions = "Software\Microsoft\Office\" & "18.0" & "\Outlook\Profiles" & ";" & _
                           "Software\Microsoft\Office\" & "17.0" & "\Outlook\Profiles" & ";" & _
                           "Software\Microsoft\Office\" & "16.0" & "\Outlook\Profiles" & ";" & _
                           "Software\Microsoft\Office\" & "15.0" & "\Outlook\Profiles" & ";" & _
                           "Software\Microsoft\Office\" & "14.0" & "\Outlook\Profiles" & ";" & _
                           "Software\Microsoft\Office\" & "13.0" & "\Outlook\Profiles" & ";" & _
                           "Software\Microsoft\Office\" & "12.0" & "\Outlook\Profiles" & ";" & _
                           "Software\Microsoft\Office\" & "11.0" & "\Outlook\Profiles" & ";" & _
                           "Software\Microsoft\Office\" & "10.0" & "\Outlook\Profiles" & ";" & _
                           "Software\Microsoft\Windows NT\CurrentVersion\Windows Messaging Subsystem\Profiles"

        For Each Version In Split_List(List_Of_Versions, ";")
            For Each Key In Enumerate_Registry("Subkeys", "HKEY_CURRENT_USER\" & Version)
                ' The root goes along with the name because Analize_Profile builds every later key
                ' path from it.
                Call Analize_Profile(Key, Version)
            Next Key
        Next Version

        Log_Indent("-")
    End Sub

    Sub Review_Windows_Profiles()
        Dim Folder As Object

        Log_Separator()
        Detail_Feedback("Reviewing Windows Profiles")
        Log_Indent("+")

        ' Any failure, such as C:\Users being absent, is swallowed, leaving just the heading.
        Try
            For Each Folder In Aux_FSO.GetFolder("C:\Users").SubFolders
                Log_Message("Normal", Folder.Name)
            Next
        Catch
        End Try

        Log_Indent("-")

    End Sub

    Sub Analize_Profile(ByVal Aux_Profile_Name As Object, ByVal ProfilesRoot As Object)
        Dim Aux_Byte As Object
        Dim Profile_Key As Microsoft.Win32.RegistryKey = Nothing
        Dim GUID_Word_1 As String = "9207f3e0a3b11019908b08002b2a56c2"
        Dim GUID_Word_2 As String = "01023d0e"
        Dim Aux_Word As String = ""
        Dim Aux_GUID As String = ""

        Log_Message("Normal", "Profile: " & Aux_Profile_Name)
        Log_Indent("+")

        Dim Aux_Bytes As Object

        Try
            Profile_Key = Registry.CurrentUser.OpenSubKey(ProfilesRoot & "\" & Aux_Profile_Name & "\" & GUID_Word_1)
            ' The value is read as a byte array and cut into 16-byte ids; a missing key leaves
            ' Profile_Key as Nothing, so the next line throws and the catch logs it.
            Aux_Bytes = Profile_Key.GetValue(GUID_Word_2, 0)
            Profile_Key.Close()

            For Each Aux_Byte In Aux_Bytes
                ' Hex drops the leading zero, so byte 10 gives "A" and is padded to "0A"; every
                ' byte must give exactly two characters for the 32-character split to line up.
                If Len(Hex(Aux_Byte)) = 1 Then
                    Aux_Word = "0" & Hex(Aux_Byte)
                Else
                    Aux_Word = Hex(Aux_Byte)
                End If

                Aux_GUID = Aux_GUID & Aux_Word

                ' Each 16 bytes (32 hex characters) name one subkey of the profile; bytes left
                ' over at the end, fewer than 16, are ignored.
                If Len(Aux_GUID) = 32 Then
                    If Is_PST(ProfilesRoot & "\" & Aux_Profile_Name & "\" & Aux_GUID) Then
                        Call Document_PST_File(ProfilesRoot & "\" & Aux_Profile_Name & "\" & PST_Registry_Key(ProfilesRoot & "\" & Aux_Profile_Name & "\" & Aux_GUID))
                    End If
                    ' Cleared after each id so the next 16 bytes start a new name.
                    Aux_GUID = ""
                End If
            Next Aux_Byte
        Catch
            ' Aux_GUID holds the partial id at failure, which shows how far the scan got.
            Log_Error_Message("Analize_Profile: " & Aux_Profile_Name & " - " & Aux_GUID & " - " & Error_Message, 0, 0)
        End Try

        Log_Indent("-")

    End Sub

    ''' <summary>
    ''' Aux_GUID is a full registry path under HKEY_CURRENT_USER, not a bare id.
    ''' </summary>
    Sub Document_PST_File(ByVal Aux_GUID As Object)
        Dim PST_File As String = ""
        Dim SubKey As Object
        Dim PST_Display_Name As String = ""
        Dim Aux_Word_1 As Object = ""
        Dim Aux_Word_2 As Object = ""
        Dim Aux_Bytes As Object
        Dim ProfileKey As Microsoft.Win32.RegistryKey = Nothing
        Dim Aux_Indent = Current_Log_Indent

        Try
            'Identify PST file path and name
            ProfileKey = Registry.CurrentUser.OpenSubKey(Aux_GUID)
            Aux_Bytes = ProfileKey.GetValue("001f6700", 0)

            For Each SubKey In Aux_Bytes
                ' Zero bytes are dropped and the rest become characters, so two-byte text such as
                ' "C",0,":",0 reads as "C:".
                If SubKey > 0 Then
                    PST_File = PST_File & Chr(SubKey)
                End If
            Next SubKey

            Log_Message("Normal", "PST File: " & PST_File)
            Log_Indent("+")

            Aux_Word_1 = ProfileKey.GetValue("001e3001", 0)
            Aux_Word_2 = ProfileKey.GetValue("001f3001", 0)
            ' A missing value comes back as the default 0, which equals "0" here, so the second
            ' value is read as bytes with zeros dropped, as for the file path.
            If Aux_Word_1 = "0" Then
                For SubKey = LBound(Aux_Word_2) To UBound(Aux_Word_2)
                    If Aux_Word_2(SubKey) <> 0 Then
                        PST_Display_Name = PST_Display_Name & Chr(Aux_Word_2(SubKey))
                    End If
                Next SubKey
                Log_Message("Normal", "Format: Outlook 2003/2007")
            Else
                PST_Display_Name = Aux_Word_1
                Log_Message("Normal", "Format: Outlook 97-2002")
            End If

            Log_Message("Normal", "Display name:  " & PST_Display_Name)

            'Document PST size, creation and updated dates
            If File_Exists(PST_File) Then
                Log_Message("Normal", "Size: " & Format_Size(Aux_FSO.GetFile(PST_File).Size))
                Log_Message("Normal", "Created: " & Aux_FSO.GetFile(PST_File).DateCreated)
                Log_Message("Normal", "Updated: " & Aux_FSO.GetFile(PST_File).DateLastModified)
            End If

        Catch
            Log_Error_Message("Document_PST_File: " & PST_File & " - " & Aux_GUID & " - " & PST_Display_Name & " - " & Error_Message, 0, 0)
        Finally
            If Not ProfileKey Is Nothing Then ProfileKey.Close()
        End Try

        ' The indent is undone only if it was raised, which a failure before the PST file line
        ' skips.
        If Current_Log_Indent > Aux_Indent Then Log_Indent("-")

    End Sub

    Function Is_PST(ByVal Aux_GUID As Object) As Object
        Dim Aux_word As Object
        Dim Total As Short = 0
        Dim ProfileKey As Microsoft.Win32.RegistryKey = Nothing

        ' False is the result for every failure path as well as for a non-matching total.
        Is_PST = False

        Try

            ProfileKey = Registry.CurrentUser.OpenSubKey(Aux_GUID)

            For Each Aux_word In ProfileKey.GetValue("00033009", 0)
                ' The hex text of each byte is added back as a decimal number, so bytes 20 00 00
                ' 00 give "20","0","0","0" and a total of 20; text with letter digits cannot
                ' convert, which lands in the catch.
                Total = Total + Hex(Aux_word)
            Next Aux_word

            If Total = 20 Then
                Is_PST = True
            End If
        Catch
            ' Failures are logged as normal lines, not errors, because many entries are expected
            ' not to carry this value.
            Log_Message("Normal", "Is_PST: " & Aux_GUID & " - " & Total & " - " & Error_Message)
            Is_PST = False
        Finally
            If Not ProfileKey Is Nothing Then ProfileKey.Close()
        End Try

    End Function

    Function PST_Registry_Key(ByVal Aux_GUID As Object) As Object
        Dim Aux_Byte As Object
        Dim ProfileKey As Microsoft.Win32.RegistryKey = Nothing

        PST_Registry_Key = ""

        Try
            ProfileKey = Registry.CurrentUser.OpenSubKey(Aux_GUID)

            ' Built with the same two-digits-per-byte rule as in Analize_Profile, so the result is
            ' a key name under the same profile.
            For Each Aux_Byte In ProfileKey.GetValue("01023d00", 0)
                If Len(Hex(Aux_Byte)) = 1 Then
                    PST_Registry_Key = PST_Registry_Key & "0" & Hex(Aux_Byte)
                Else
                    PST_Registry_Key = PST_Registry_Key & Hex(Aux_Byte)
                End If
            Next Aux_Byte
        Catch
            Log_Error_Message("PST_Registry_Key: " & Aux_GUID & " - " & PST_Registry_Key & " - " & Error_Message, 0, 0)
            ' On any failure the caller gets "" rather than a partial name.
            PST_Registry_Key = ""
        Finally
            If Not ProfileKey Is Nothing Then ProfileKey.Close()
        End Try

    End Function

    Sub Folders_Analysis(ByVal Aux_Folders As Object)
        Dim Aux_Folder As Object

        Log_Separator()
        Detail_Feedback("Folders Analysis")
        Log_Indent("+")

        ' An empty list selects a built-in set of personal, common and all-users folders;
        ' otherwise each ";"-separated entry is analysed with flag 1.
        If Aux_Folders = "" Then
            Log_Message("Normal", "Personal Folders")
            Log_Indent("+")
            Call Single_Folder_Analysis(System_Folder_Path("MyDocuments"), 1)
            Call Single_Folder_Analysis(System_Folder_Path("MyMusic"), 0)
            Call Single_Folder_Analysis(System_Folder_Path("MyPictures"), 0)
            Call Single_Folder_Analysis(System_Folder_Path("MyVideos"), 0)
            Call Single_Folder_Analysis(System_Folder_Path("Desktop"), 0)
            Log_Indent("-")

            Log_Message("Normal", "Common Folders")
            Log_Indent("+")
            Call Single_Folder_Analysis(System_Folder_Path("CommonDocuments"), 1)
            Call Single_Folder_Analysis(System_Folder_Path("CommonMusic"), 0)
            Call Single_Folder_Analysis(System_Folder_Path("CommonPictures"), 0)
            Call Single_Folder_Analysis(System_Folder_Path("CommonVideos"), 0)
            Call Single_Folder_Analysis(System_Folder_Path("CommonDesktop"), 0)
            Log_Indent("-")

            Log_Message("Normal", "All Users")
            Log_Indent("+")
            Aux_Folder = "C:\Users"
            If Not Folder_Exists(Aux_Folder) Then
                Aux_Folder = System_Folder_Path("MyDocuments")
                ' Without C:\Users, the root is taken from the documents path:
                ' "D:\Users\bob\Documents" has its first "\" from position 4 at 9, giving
                ' "D:\Users". Starting at 4 skips the backslash after the drive letter.
                If InStr(4, Aux_Folder, "\") <> 0 Then
                    Aux_Folder = Microsoft.VisualBasic.Left(Aux_Folder, InStr(4, Aux_Folder, "\") - 1)
                End If
            End If

            If Folder_Exists(Aux_Folder) Then
                Call Single_Folder_Analysis(Aux_Folder, 1)
            End If
            Log_Indent("-")

        Else
            For Each Aux_Folder In Split_List(Aux_Folders, ";")
                Call Single_Folder_Analysis(Aux_Folder, 1)
            Next
        End If

        Log_Indent("-")

    End Sub


End Module
