' Connectivity and housekeeping helpers for the shared module: status-line feedback, age-based
' file pruning, ping checks over a configured host list, an external IP location lookup, versioned
' file naming and a free-space reading taken from a directory listing. Most routines wrap their
' work in Log_Indent("+") and Log_Indent("-") so their log lines nest, and each "+" needs its
' matching "-" on every path. Run_Ping_Validations calls Is_Reachable once per host, and
' Get_Geo_Location_Data runs the downloaded page through Get_Value_From_Location_Stream once per
' field. Network, file and parsing failures are caught and become log entries and neutral results
' (False, "N/A" or 0) instead of exceptions.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Devices
Imports System.Security.Cryptography
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing
Imports System.Text.Encoding
Imports System.Drawing.Color
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Math
Imports System.Net
Imports Microsoft.Win32
Imports System.Net.Sockets
Imports System.Diagnostics
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic.ErrObject
Imports Microsoft.VisualBasic.FileIO
Imports System.Management
Imports System.Net.NetworkInformation


Partial Module GlobalRoutines


    ''' <summary>
    ''' Shows a message on the main form's transfer label and logs it, or clears the label when the
    ''' text is blank; the indent stored here ties the label text to the log depth it was written
    ''' at.
    ''' </summary>
    Public Sub Detail_Feedback(ByVal Aux_Text)

        'Trim text to avoid false "" values
        Aux_Text = Trim(Aux_Text)

        ' Whitespace-only input counts as blank after the Trim above, so it hides the label
        ' instead of showing an empty one.
        If Not Aux_Text = "" Then
            Log_Message("Normal", Aux_Text)
            FormMain.Transfer_Label.Text = Aux_Text
            FormMain.Transfer_Label.Visible = True
            ' Records the log depth of the message now shown, and the Else branch resets it to 0
            ' once the label is cleared.
            Detail_Feedback_Indent = Current_Log_Indent
        Else
            FormMain.Transfer_Label.Text = ""
            FormMain.Transfer_Label.Visible = False
            Detail_Feedback_Indent = 0
        End If


    End Sub


    ''' <summary>
    ''' Deletes files directly in the folder whose last-modified time is more than Aux_Days_to_Save
    ''' days old. For example, with 7 days a file edited 8 days ago qualifies, but it is kept if an
    ''' include string is given and absent from its name, or an exclude string is present in it.
    ''' </summary>
    Public Sub Delete_Older_Files(ByVal Aux_Folder_Path, ByVal Aux_Include_String, ByVal Aux_Exclude_String, ByVal Aux_Days_to_Save)

        Log_Message("Normal", "Delete_older_Files - " & Aux_Folder_Path & " - " & Aux_Include_String & " - " & Aux_Exclude_String & " - " & Aux_Days_to_Save)
        Log_Indent("+")

        If Folder_Exists(Aux_Folder_Path) Then

            Dim Aux_Compare_Date As Object
            Dim Aux_Object As Object
            Dim Aux_Delete_Status As Object

            ' One Try covers the whole loop, so the first failure ends the scan and the remaining
            ' files are left alone.
            Try

                'Find files older than defined days
                Aux_Compare_Date = DateAdd(DateInterval.Day, -1 * Aux_Days_to_Save, Date.Now())

                'Loop through all files, check date
                For Each Aux_Object In GlobalVariables.Aux_FSO.GetFolder(Aux_Folder_Path).Files
                    ' The comparison is strict, so a file modified exactly at the cutoff instant
                    ' is kept.
                    Aux_Delete_Status = Aux_Object.DateLastModified < Aux_Compare_Date

                    'Filter - include
                    If Aux_Delete_Status Then
                        If Not Aux_Include_String = "" Then
                            ' Both sides are upper-cased, so matching ignores case; an empty
                            ' include string applies no filter.
                            If Not InStr(UCase(Aux_Object.Name), UCase(Aux_Include_String)) <> 0 Then
                                Aux_Delete_Status = False
                            End If
                        End If
                    End If

                    'Filter - Exclude
                    If Aux_Delete_Status Then
                        If Not Aux_Exclude_String = "" Then
                            ' The exclude filter is applied after the include filter and wins over
                            ' it, so a name matching both is kept.
                            If InStr(UCase(Aux_Object.Name), UCase(Aux_Exclude_String)) <> 0 Then
                                Aux_Delete_Status = False
                            End If
                        End If
                    End If

                    'Delete files
                    If Aux_Delete_Status Then Delete_File(Aux_Object.Path)

                Next Aux_Object

            Catch
                Log_Error_Message("Problem deleting old files: " & Aux_Folder_Path & " - " & Aux_Days_to_Save & " - " & Error_Message(), 0, 0)
            End Try

        Else
            Log_Message("Debug", "Folder does not exist: " & Aux_Folder_Path)
        End If

        Log_Indent("-")

    End Sub


    ''' <summary>
    ''' Sends one ping with a 1000 ms timeout and returns True only for IPStatus.Success. Timeouts
    ''' and other statuses give False. A Send that throws, for instance on a name that cannot be
    ''' resolved, also gives False.
    ''' </summary>
    Public Function Is_Reachable(ByVal Aux_Remote_Host) As Object
        Dim Aux_Return As Object
        Dim Aux_Return_Value As Object
        Dim Aux_Return_IP_Adress As Object

        Aux_Return = False
        Aux_Return_Value = ""
        Aux_Return_IP_Adress = ""

        Try
            'Pings the remote host 1 time (only one).
            Dim Ping_Request As New Ping()
            Dim Ping_Answer As PingReply = Ping_Request.Send(Aux_Remote_Host, 1000)

            Aux_Return_Value = Ping_Answer.Status.ToString
            Aux_Return_IP_Adress = Ping_Answer.Address.ToString()

            ' Reached only if reading Status and Address did not throw; the log below then shows
            ' the status text and replying address.
            Aux_Return = Ping_Answer.Status = IPStatus.Success
        Catch
            Aux_Return = False
        End Try

        Log_Message("Normal", "Is_Reachable: " & Aux_Remote_Host & " - " & Aux_Return_Value & " - " & Aux_Return_IP_Adress)
        Is_Reachable = Aux_Return

    End Function


    Public Sub Run_Ping_Validations()
        Log_Separator()
        Detail_Feedback("Running Connectivity Validations")
        Log_Indent("+")
        Dim Aux_Server
        Log_Message("Normal", "Hosts: " & License_Ping)
        ' License_Ping holds hosts separated by ";". Each unreachable host is logged as an error
        ' and the loop continues, so one bad host does not hide results for the others.
        For Each Aux_Server In Split_List(License_Ping, ";")
            If Not Is_Reachable(Aux_Server) Then Log_Error_Message("Failed to ping " & Aux_Server, 0, 0)
        Next Aux_Server
        Log_Indent("-")
    End Sub


    ''' <summary>
    ''' Downloads a public IP location page, upper-cases it and strips tags, then reads six labelled
    ''' fields. Returns them joined as "IP - State - City - Country - Zip - Hostname", or "N/A" if
    ''' the download or read fails.
    ''' </summary>
    Function Get_Geo_Location_Data()
        Log_Message("Normal", "Physical Location")
        Dim Aux_File_Contents
        Dim Aux_Country
        Log_Indent("+")
        Get_Geo_Location_Data = "N/A"

        Try

            Dim Aux_Client As New Net.WebClient

            Dim Aux_Location_Stream As System.IO.Stream

            'Choose location page by weekday (Mon, Wed, Fri)
            If VB.Weekday(Date.Now) = vbMonday Or VB.Weekday(Date.Now) = vbWednesday Or VB.Weekday(Date.Now) = vbFriday Then
                Aux_Location_Stream = Aux_Client.OpenRead("http://ipinfodb.com/ip_locator.php")
            Else
                Aux_Location_Stream = Aux_Client.OpenRead("http://ipinfodb.com/my_ip_location.php")
            End If

            Pause_Execution(3)
            Using Aux_Location_Stream_Reader As New StreamReader(Aux_Location_Stream)

                'Read the stream
                Aux_File_Contents = Aux_Location_Stream_Reader.ReadToEnd
            End Using
            Aux_Client.Dispose()

            Pause_Execution(2)

            'File to Upper Case
            Aux_File_Contents = UCase(Aux_File_Contents)

            'Clean format
            Aux_File_Contents = Replace(Aux_File_Contents, "<STRONG>", "")
            Aux_File_Contents = Replace(Aux_File_Contents, "</STRONG>", "")

            ' The content was upper-cased above, so only upper-case tag forms need removing, and
            ' field labels are upper-cased in the lookup to match.
            Aux_File_Contents = Replace(Aux_File_Contents, "</LI>", "")

            'IP address
            'State/Province
            'City
            'Country
            'Zip or postal code
            Dim Aux_IP_Address = Get_Value_From_Location_Stream(Aux_File_Contents, "IP address")
            Dim Aux_State = Get_Value_From_Location_Stream(Aux_File_Contents, "State/Province")
            Dim Aux_City = Get_Value_From_Location_Stream(Aux_File_Contents, "City")
            Aux_Country = Get_Value_From_Location_Stream(Aux_File_Contents, "Country")
            Dim Aux_Zip = Get_Value_From_Location_Stream(Aux_File_Contents, "Zip or postal code")
            Dim Aux_Host_Name = Get_Value_From_Location_Stream(Aux_File_Contents, "Hostname")

            ' Fields that could not be found are empty strings here, so the joined result keeps
            ' its shape with blank slots.
            Get_Geo_Location_Data = Aux_IP_Address & " - " & Aux_State & " - " & Aux_City & " - " & Aux_Country & " - " & Aux_Zip & " - " & Aux_Host_Name
            Log_Message("Normal", "External IP: " & Aux_IP_Address)
            Log_Message("Normal", "Region: " & Aux_State)
            Log_Message("Normal", "City: " & Aux_City)
            Log_Message("Normal", "Country: " & Aux_Country)
            Log_Message("Normal", "Postal Code: " & Aux_Zip)
            Log_Message("Normal", "Hostname: " & Aux_Host_Name)

        Catch
            Log_Message("Normal", "Could not get IP location details")
        End Try

        Log_Indent("-")
    End Function


    ''' <summary>
    ''' Reads the value after a label using the " :" separator through Get_INI_Value. It cuts the
    ''' value at the first "&lt;", so "US&lt;BR&gt;REST" becomes "US", then trims it. An empty
    ''' result is logged as an error and returned as "".
    ''' </summary>
    Function Get_Value_From_Location_Stream(ByVal Aux_File_Contents, ByVal Aux_Value)
        Get_Value_From_Location_Stream = Get_INI_Value(Aux_File_Contents, "", UCase(Aux_Value), " :")

        'Remove additional data
        If InStr(Get_Value_From_Location_Stream, "<") <> 0 Then
            Get_Value_From_Location_Stream = Left(Get_Value_From_Location_Stream, InStr(Get_Value_From_Location_Stream, "<") - 1)
        End If

        'Clean extra spaces
        Get_Value_From_Location_Stream = Trim(Get_Value_From_Location_Stream)

        If Get_Value_From_Location_Stream = "" Then
            Log_Error_Message("Could not identify '" & Trim(Aux_Value) & "' from IP location details", 0, 0)
        End If

    End Function


    ''' <summary>
    ''' Builds "name[_SUFFIX]_Ver_x_y_z.ext" from the bare file name, dropping any folder part. For
    ''' example, "C:\Out\Setup.exe" with "1.2.3" and the architecture flag set, and a suffix of
    ''' "x64", gives "Setup_X64_Ver_1_2_3.exe".
    ''' </summary>
    Public Function Add_Version_To_File_Name(ByVal Aux_File_Name As String, ByVal Aux_Version As String, ByVal Aux_Architecture As Boolean) As Object
        Dim Aux_Return_File_Name_Without_Ext As Object
        Dim Aux_Return_File_Name_Ext As Object

        'Aux_version - Remove all "." and replace by "_" char

        Add_Version_To_File_Name = ""
        ' An empty name returns "" at once instead of producing a name that is only a version.
        If Aux_File_Name = "" Then Exit Function
        Aux_Return_File_Name_Without_Ext = Path.GetFileNameWithoutExtension(Aux_File_Name)
        Aux_Return_File_Name_Ext = Path.GetExtension(Aux_File_Name)

        Add_Version_To_File_Name = Aux_Return_File_Name_Without_Ext

        If Aux_Architecture Then
            Add_Version_To_File_Name = Add_Version_To_File_Name & "_" & UCase(OS_Architecture_Sufix)
        End If

        Add_Version_To_File_Name = Add_Version_To_File_Name & "_Ver_" & Replace(Aux_Version, ".", "_") & Aux_Return_File_Name_Ext
        ' Collapses each "__" pair, so a name like "Tool_" gives "Tool_Ver_1_0.zip" and not
        ' "Tool__Ver_1_0.zip".
        Add_Version_To_File_Name = Replace(Add_Version_To_File_Name, "__", "_")
    End Function


    ''' <summary>
    ''' Reads free bytes by redirecting a Dir listing of the path to a temp file and parsing the
    ''' last non-empty line. Any failure, including a number CLng cannot convert, returns 0.
    ''' </summary>
    Function Get_Free_Space(ByVal Aux_Path As String) As Long

        Dim MyFile
        Dim Aux_Return As Long
        Dim Aux_Line As Object
        Dim Aux_File_Line_Final As Object

        Log_Message("Debug", "Get_Free_Space: " & Aux_Path)
        Log_Indent("+")

        Aux_Return = 0
        MyFile = Temp_Folder & "\GFS.TXT"
        Aux_File_Line_Final = ""
        ' Removes any leftover file first, so a failed Dir cannot leave stale output from an
        ' earlier call to be parsed.
        Delete_File(MyFile)

        ' Quotes in the path are stripped before the path is wrapped in quotes, which keeps the
        ' command line well-formed.
        Call Launch_External_Command(Command_Processor, " /C Dir """ & Replace(Aux_Path, """", "") & """ > """ & MyFile & """", True, True, False)

        Try

            'Prepare file to read its content
            Dim My_File_Instance As Object = GlobalVariables.Aux_FSO.OpenTextFile(MyFile, 1, True, Is_Unicode(MyFile))

            'Read till the end of the file
            While Not My_File_Instance.AtEndOfStream = True
                Aux_Line = Trim(My_File_Instance.ReadLine)
                ' Only the last non-blank line is kept, and that is the summary line holding the
                ' free-byte count.
                If Not Aux_Line = "" Then Aux_File_Line_Final = Aux_Line
            End While

            My_File_Instance.Close()

            If Not Aux_File_Line_Final = "" Then

                'last line example = 5.641.584.640 bytes free
                If InStr(Aux_File_Line_Final, ")") <> 0 Then
                    Aux_File_Line_Final = Trim(Mid(Aux_File_Line_Final, InStr(Aux_File_Line_Final, ")") + 1, 1000))
                End If
                If InStr(Aux_File_Line_Final, "dirs") <> 0 Then
                    ' The other summary form is handled here: "2 dirs 5,641,584,640 bytes free" is
                    ' cut after "dirs" to leave "5,641,584,640 bytes free".
                    Aux_File_Line_Final = Trim(Mid(Aux_File_Line_Final, InStr(Aux_File_Line_Final, "dirs") + 4, 1000))
                End If
                'At this point Aux_File_Line_Final = 5.641.584.640 bytes free

                If InStr(Aux_File_Line_Final, " ") <> 0 Then
                    Aux_File_Line_Final = Trim(Left(Aux_File_Line_Final, InStr(Aux_File_Line_Final, " ")))
                End If
                'Aux_File_Line_Final: 5.641.584.640
                Aux_File_Line_Final = Replace(Aux_File_Line_Final, ".", "")
                'Aux_File_Line_Final: 5641584640
                Aux_File_Line_Final = Replace(Aux_File_Line_Final, ",", "")
                ' Both "." and "," group separators are removed before this, so either locale
                ' format reaches here as plain digits.
                Aux_Return = CLng(Aux_File_Line_Final)

            Else
                Aux_Return = 0

            End If

        Catch
            Aux_Return = 0
        End Try

        ' The temp file is deleted on both the success and failure paths, because the Catch falls
        ' through to this line.
        Delete_File(MyFile)

        Log_Message("Debug", "Get_Free_Space: " & Format_Size(Aux_Return))
        Log_Indent("-")
        Get_Free_Space = Aux_Return

    End Function


End Module
