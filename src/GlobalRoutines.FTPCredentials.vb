' Picks the credentials used to reach the central server by running IPConfig through the command
' processor, saving its output to IPConfig.TXT in Temp_Folder and searching that file for a fixed
' value. The result decides between an FTP account and an SFTP account. Either way, Central_Key,
' Central_Account and Central_Password are set for later routines.
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.AccessControl
Imports System.Management

Partial Module GlobalRoutines
#Region "Auxiliary Programs"

    Public Sub Set_FTP_Credentials()

        Dim Aux_Random As Object

        Aux_Random = Get_Random(1, 2)

        Launch_External_Command(Command_Processor, " /C IPConfig.EXE > """ & Temp_Folder & "\IPConfig.TXT""", True, True, False)

        ' A zero result selects FTP mode and any other result selects SFTP, so IPConfig.TXT must
        ' already hold fresh output from the line above.
        If Found_Text_On_File(Temp_Folder & "\IPConfig.TXT", "10.0.1.254") = 0 Then
            Log_Message("Normal", "FTP mode set")
            ' FTP mode clears Central_Key, so a host key from an earlier SFTP run does not carry
            ' over.
            Central_Key = ""
            Central_Account = "pcau" & Aux_Random & "@mail.example"
            Central_Password = "<FTP_PASSWORD>" & Aux_Random
        Else
            Log_Message("Normal", "SFTP mode set")
            Central_Key = "ssh-ed25519 255 <SERVER_HOST_KEY>"
            Central_Account = "sftpuser"
            Central_Password = "<SFTP_PASSWORD>"
        End If

    End Sub
    ''' <summary>
    ''' Random.Next excludes Aux_Max, so results run from Aux_Min to Aux_Max - 1; Get_Random(1, 2)
    ''' always returns 1.
    ''' </summary>
    Public Function Get_Random(ByVal Aux_Min As Integer, ByVal Aux_Max As Integer) As Integer

        Dim AuxRandomClass As New Random()
        Return AuxRandomClass.Next(Aux_Min, Aux_Max)

    End Function

#End Region

End Module
