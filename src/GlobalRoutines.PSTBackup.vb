Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Module GlobalRoutines
    Function Verify_Outlook_PST_Backup_Aux(ByVal Aux_Folder, ByVal Aux_Report_PST)

        Log_Message("Normal", "Searching PST files on folder: " & Aux_Folder)
        Log_Indent("+")

        Dim Dir_PST_File = Temp_Folder & "\Dir.TXT"
        Dim Folder_PST_File, Line_PST_File
        Dim PST_IsMultiline = False
        ' Stays empty when the listing file is missing or no line ends in ":".
        Verify_Outlook_PST_Backup_Aux = ""

        Launch_External_Command(Command_Processor, " /C Dir """ & Aux_Folder & "\*.pst"" /s > """ & Dir_PST_File & """", True, True, False)
        If File_Exists(Dir_PST_File) Then
            Folder_PST_File = Aux_FSO.OpenTextFile(Dir_PST_File, 1, True, Is_Unicode(Dir_PST_File))
            While Not (Folder_PST_File.AtEndOfStream = True)
                Line_PST_File = Replace(Folder_PST_File.ReadLine(), vbCrLf, "")
                Line_PST_File = Trim(Line_PST_File)
                'We have to check is this line is a file without path of note-wrap line on windows 7 CMD
                If PST_IsMultiline Then
                    ' Each line that follows one ending in ":" is appended, so the totals line
                    ' printed after the dir summary heading ends up in the return value.
                    Verify_Outlook_PST_Backup_Aux = Trim(Trim(Verify_Outlook_PST_Backup_Aux) & " " & Trim(Line_PST_File))
                    PST_IsMultiline = False
                End If
                'If is only a path, we will process on next pass. If is info on a file line, will process on next pass too.
                If Right(Line_PST_File, 1) = ":" Then PST_IsMultiline = True
            End While
            Folder_PST_File.Close()
        End If

        If Aux_Report_PST Then
            Log_Message("Normal", "Found PSTs")
            Log_Indent("+")

            ' The bare (/b) listing overwrites the same file, so the totals must be read before
            ' this runs.
            Launch_External_Command(Command_Processor, " /C Dir """ & Aux_Folder & "\*.pst"" /s /b > """ & Dir_PST_File & """", True, True, False)
            Log_External_File(Dir_PST_File)
            Log_Indent("-")
        End If

        Log_Message("Normal", "Totals: " & Verify_Outlook_PST_Backup_Aux)
        Log_Indent("-")

    End Function
End Module
