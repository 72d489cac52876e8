Partial Module LocalRoutines

    ''' <summary>
    ''' Returns the path wrapped in double quotes when the folder exists on the source, or "" when
    ''' it does not.
    ''' </summary>
    Function Backup_Exclude_Folder(
        Aux_Temp_Folder,
        Aux_Source,
        Aux_Target_SubFolder)

        Log_Message("Normal", "Excluding folder: " & Aux_Temp_Folder)
        Log_Indent("+")

        Dim Aux_Exclusion_Temp As Object = ""

        If Folder_Exists(Aux_Temp_Folder) = True Then
            Aux_Exclusion_Temp = Chr(34) & Aux_Temp_Folder & Chr(34)
            Log_Message("Normal", "Folder found on source. Excluding it")
            'When getting to here, there is a folder
            'The folder has been selected to be ignored
            'It is on the source, and any matching already existing
            'backup on the target needs to be deleted

            Dim Aux_Exclusion_Temp_Target As Object = Replace(Aux_Temp_Folder, Aux_Source, Aux_Target_SubFolder)

            If Folder_Exists(Aux_Exclusion_Temp_Target) = True Then
                Log_Message("Normal", "Folder found on target. Deleting it")
                Delete_Folder(Aux_Exclusion_Temp_Target)
            End If

        Else
            Log_Message("Normal", "Folder not on source. Skipping it")
            Aux_Exclusion_Temp = ""
        End If

        Log_Indent("-")

        Return Aux_Exclusion_Temp
    End Function

    Sub Report_Existing_Backups(ByVal Aux_Root_Target_Folder)
        Log_Message("Normal", "Available backups on " & Aux_Root_Target_Folder)
        Log_Indent("+")
        Single_Folder_Analysis(Aux_Root_Target_Folder, 1)
        Log_Indent("-")
    End Sub

    Function Identify_Root_Backup_Folder(ByRef Aux_Target_Drive, Aux_Create)
        Log_Message("Normal", "Identifying root target folder on " & Aux_Target_Drive)
        Log_Indent("+")

        Dim Aux_Root_Target_Folder As Object = ""
        ' The folder name depends on System_Name and this computer's identifier, so each machine
        ' gets its own root folder on a shared drive.
        Dim Aux_Target_Folder As Object = Trim(System_Name & "_Backups_" & Computer_Identifier(Computer_Name, Computer_Serial_Number))

        If Folder_Exists(Aux_Target_Drive) = True Then
            Log_Message("Normal", "Target drive found: " & Aux_Target_Drive)
            Aux_Root_Target_Folder = Aux_Target_Drive & "\" & Aux_Target_Folder

            If Aux_Create Then
                Create_Folder(Aux_Root_Target_Folder)
                Set_Folder_Time_Stamp(Aux_Root_Target_Folder)
            End If

            ' Checked even after Create_Folder, so the result is "" whenever the folder is still
            ' missing. Callers must treat "" as no usable target.
            If Folder_Exists(Aux_Root_Target_Folder) = False Then
                Log_Message("Normal", "Target folder could not be found: " & Aux_Root_Target_Folder)
                Aux_Root_Target_Folder = ""
            End If
        Else
            Log_Message("Normal", "Target drive could not be found: " & Aux_Target_Drive)
        End If
        Log_Message("Normal", "Root target folder: " & Aux_Root_Target_Folder)

        Log_Indent("-")
        Return Aux_Root_Target_Folder
    End Function


    Function Single_Backup_Size()
        Log_Message("Normal", "Calculating Single Backup Requirements")
        Log_Indent("+")

        Dim Aux_Size_Total As Object = 0
        Dim Aux_Size_Invalid As Object = False

        'We determine the size of each single source folder
        For Each Aux_Source As Object In Split_List(License_BackupSource, ";")
            Dim Aux_Source_Size As Object = Get_Size(Aux_Source, True)
            Aux_Size_Total += Aux_Source_Size

            'If we could not get the size of any source folder, the whole result is considered invalid
            If Aux_Source_Size = 0 Then
                Aux_Size_Invalid = True
            End If
        Next

        If Aux_Size_Invalid Then
            'If we do not get a valid result of the source size
            'Then we attempt to check the history of any previous backups
            Log_Message("Normal", "Could not calculate single backup size")
            Aux_Size_Total = Read_Value_From_Log(History_Log, "Internal Backup: ", "Last", "After")

            If Aux_Size_Total = "" Then
                'If not available either, we assume 1 Gb
                Aux_Size_Total = Aux_Gb
            Else
                'A successful backup has been found
                'So we get that size
                Aux_Size_Total = Size_Bytes(Split(Aux_Size_Total, " - ")(1))
            End If

        End If

        Log_Message("Normal", "Single_Backup_Size: " & Format_Size(Aux_Size_Total))

        Log_Indent("-")

        Return Aux_Size_Total
    End Function

    Function Backups_To_Keep(
        Aux_Target_Drive,
        Aux_Backup_Folder,
        Aux_Single_Backup_Size,
        Aux_Force_Number)

        Log_Message("Normal", "Analyzing space on " & Aux_Target_Drive & " - " & Aux_Backup_Folder)
        Log_Indent("+")

        Dim Aux_Calculated_Backups_To_Keep As Object = 0

        'The following section defines the source of the free space
        'that can be used by the backups
        Dim Aux_Free_Disk_Space As Object = Get_Free_Space(Aux_Target_Drive)

        'For the system drive, only half is allocated
        If InStr(UCase(Aux_Target_Drive), UCase("C:")) Then
            Aux_Free_Disk_Space *= 0.5
        End If

        Log_Message("Normal", "Free disk space on " & Aux_Target_Drive & ":  " & Format_Size(Aux_Free_Disk_Space))

        'Now, we calculate how much space is already used by backups of this computer
        Dim Aux_Backup_Folder_Size As Object = Get_Size(Aux_Backup_Folder, True)

        'Note that the Aux_Backup_Folder var is current on the target
        'Not the root backup folder, but the specific backup for this exact machine

        Log_Message("Normal", "Already used by this computer on " & Aux_Backup_Folder & ": " & Format_Size(Aux_Backup_Folder_Size))

        'Now, we calculate how many backups could actually be kept
        'We simply add the used amount of backups and the free space
        'and divide them by the caculated size of a single backup
        Dim Aux_Backups_That_Could_Be_Kept As Object = Int((Aux_Free_Disk_Space + Aux_Backup_Folder_Size) / Aux_Single_Backup_Size)
        Log_Message("Normal", "Number of backups that could be kept: " & Aux_Backups_That_Could_Be_Kept)

        Log_Message("Normal", "License backups to keep: " & License_BackupsToKeep)

        Log_Message("Normal", "Forced backups to keep: " & Aux_Force_Number)

        'We initially set the number of backups to keep to our max assumption
        'And then we decide if we are using a different number, based on
        '- Our physical assumption (the avaiable space)
        '- Our license restriction
        '- A sent parameter
        Aux_Calculated_Backups_To_Keep = Aux_Backups_That_Could_Be_Kept

        ' An empty Aux_Force_Number means not forced. A forced number can only lower the
        ' space-based count, never raise it, and the license limit is then ignored.
        If Aux_Force_Number <> "" Then
            If CInt(Aux_Force_Number) < Aux_Backups_That_Could_Be_Kept Then
                'By forcing the number of backups, we restricting the
                'initial assumption due to physical space
                Aux_Calculated_Backups_To_Keep = CInt(Aux_Force_Number)
            End If
        Else
            If License_BackupsToKeep <> "" AndAlso License_BackupsToKeep < Aux_Backups_That_Could_Be_Kept Then
                'If there is no forcing scenario (manual backup command)
                'Then if the lciense backups to keep restricts how many
                'backups we would allow taking account of physical space
                Aux_Calculated_Backups_To_Keep = License_BackupsToKeep
            End If
        End If

        Log_Message("Normal", "Number of backups to keep: " & Aux_Calculated_Backups_To_Keep)

        ' A result below 1 is only logged and still returned, so the caller decides whether to
        ' skip the backup.
        If Aux_Calculated_Backups_To_Keep < 1 Then
            Log_Message("Normal", "Not enough free space to run a backup: " & Aux_Target_Drive & " - " & Format_Size(Aux_Single_Backup_Size) & " - " & Format_Size(Aux_Free_Disk_Space))
        End If

        Log_Indent("-")

        Return Aux_Calculated_Backups_To_Keep
    End Function

End Module
