' Picks the rotating backup slot folder that the next backup is written into, and prepares it.
' Identify_Target_Backup_Folder splits the requested number of backups into yearly, quarterly,
' monthly, weekly and daily slots. Each slot is a folder named by a prefix letter and an index,
' such as Y1, M2 or D3. It passes each tier to Housekeeping_Backup_Folders, then asks
' Scan_Backup_Folder tier by tier, coarsest first, for an obsolete or missing slot. The first tier
' that reports one supplies the target, which is created, time-stamped and cleared of files and of
' subfolders that don't match License_BackupSource. An empty result means no slot was chosen.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Diagnostics
Imports System.IO
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Net.Mail

Partial Module LocalRoutines

    ''' <summary>
    ''' Returns the full path of the chosen slot, or "" when no slot qualifies or the folder cannot
    ''' be created. Depends on the module-level Requested_Function, Background_Session and
    ''' License_BackupSource.
    ''' </summary>
    Function Identify_Target_Backup_Folder(Aux_Backup_Folder, Aux_Backups_To_Keep)
        '-----------------------------------------------------------------------
        ' Identify target backup folder
        '-----------------------------------------------------------------------

        Dim Aux_Target_Backup_Folder, Aux_Folder
        Dim Aux_Req_Yearly_Backups, Aux_Req_Quarterly_Backups, Aux_Req_Monthly_Backups, Aux_Req_Weekly_Backups, Aux_Req_Daily_Backups

        Log_Message("Normal", "Identifying target backup folder: " & Aux_Backup_Folder & " - " & Aux_Backups_To_Keep)
        Log_Indent("+")


        ' -------------------------------------------
        ' Calculate the diferent backups to keep
        ' -------------------------------------------

        Log_Message("Normal", "Keeping just required folders")
        Log_Indent("+")

        ' The Temp folder under the backup root is removed on every run, before any slot is
        ' chosen.
        Delete_Folder(Aux_Backup_Folder & "\Temp")

        ' These defaults are always overwritten, because every branch of the If below assigns all
        ' five counts.
        Aux_Req_Yearly_Backups = 0
        Aux_Req_Quarterly_Backups = 0
        Aux_Req_Monthly_Backups = 0
        Aux_Req_Weekly_Backups = 0
        Aux_Req_Daily_Backups = 1


        ' For inputs 1 to 6 the five counts add up to exactly the requested number, with coarser
        ' tiers added as the number grows.
        If Aux_Backups_To_Keep = 1 Then
            Aux_Req_Yearly_Backups = 0
            Aux_Req_Quarterly_Backups = 0
            Aux_Req_Monthly_Backups = 0
            Aux_Req_Weekly_Backups = 0
            Aux_Req_Daily_Backups = 1
        ElseIf Aux_Backups_To_Keep = 2 Then
            Aux_Req_Yearly_Backups = 0
            Aux_Req_Quarterly_Backups = 0
            Aux_Req_Monthly_Backups = 0
            Aux_Req_Weekly_Backups = 1
            Aux_Req_Daily_Backups = 1
        ElseIf Aux_Backups_To_Keep = 3 Then
            Aux_Req_Yearly_Backups = 0
            Aux_Req_Quarterly_Backups = 0
            Aux_Req_Monthly_Backups = 1
            Aux_Req_Weekly_Backups = 1
            Aux_Req_Daily_Backups = 1
        ElseIf Aux_Backups_To_Keep = 4 Then
            Aux_Req_Yearly_Backups = 0
            Aux_Req_Quarterly_Backups = 0
            Aux_Req_Monthly_Backups = 1
            Aux_Req_Weekly_Backups = 1
            Aux_Req_Daily_Backups = 2
        ElseIf Aux_Backups_To_Keep = 5 Then
            Aux_Req_Yearly_Backups = 0
            Aux_Req_Quarterly_Backups = 0
            Aux_Req_Monthly_Backups = 1
            Aux_Req_Weekly_Backups = 2
            Aux_Req_Daily_Backups = 2
        ElseIf Aux_Backups_To_Keep = 6 Then
            Aux_Req_Yearly_Backups = 0
            Aux_Req_Quarterly_Backups = 1
            Aux_Req_Monthly_Backups = 1
            Aux_Req_Weekly_Backups = 2
            Aux_Req_Daily_Backups = 2
        Else
            Aux_Req_Yearly_Backups = 1
            Aux_Req_Quarterly_Backups = 1
            Aux_Req_Monthly_Backups = 2
            Aux_Req_Weekly_Backups = 2
            ' Any other value falls here, and the daily count takes whatever remains after the six
            ' fixed slots. For example, 10 gives Y1, Q1, M2, W2 and D4, and 7 gives a single daily
            ' slot.
            Aux_Req_Daily_Backups = Aux_Backups_To_Keep - Aux_Req_Yearly_Backups - Aux_Req_Quarterly_Backups - Aux_Req_Monthly_Backups - Aux_Req_Weekly_Backups
        End If

        Log_Message("Normal", "Yearly backups to keep: " & Aux_Req_Yearly_Backups)
        Log_Message("Normal", "Quarterly backups to keep: " & Aux_Req_Quarterly_Backups)
        Log_Message("Normal", "Monthly backups to keep: " & Aux_Req_Monthly_Backups)
        Log_Message("Normal", "Weekly backups to keep: " & Aux_Req_Weekly_Backups)
        Log_Message("Normal", "Daily backups to keep: " & Aux_Req_Daily_Backups)


        ' -------------------------------------------
        ' Keep just obsolete folder required
        ' -------------------------------------------

        Housekeeping_Backup_Folders(Aux_Backup_Folder, "Y", Aux_Req_Yearly_Backups + 1)
        ' Like the yearly call above, each tier is passed its required count plus one.
        Housekeeping_Backup_Folders(Aux_Backup_Folder, "Q", Aux_Req_Quarterly_Backups + 1)
        Housekeeping_Backup_Folders(Aux_Backup_Folder, "M", Aux_Req_Monthly_Backups + 1)
        Housekeeping_Backup_Folders(Aux_Backup_Folder, "W", Aux_Req_Weekly_Backups + 1)
        Housekeeping_Backup_Folders(Aux_Backup_Folder, "D", Aux_Req_Daily_Backups + 1)

        Log_Indent("-")


        ' -------------------------------------------
        ' Scan current folders
        ' -------------------------------------------

        Log_Message("Normal", "Analyzing existing folders")
        Log_Indent("+")

        Dim Aux_Oldest_Yearly_Backup_Index, Aux_Oldest_Quarterly_Backup_Index, Aux_Oldest_Monthly_Backup_Index, Aux_Oldest_Weekly_Backup_Index, Aux_Oldest_Daily_Backup_Index
        Aux_Oldest_Yearly_Backup_Index = 0
        Aux_Oldest_Quarterly_Backup_Index = 0
        Aux_Oldest_Monthly_Backup_Index = 0
        Aux_Oldest_Weekly_Backup_Index = 0
        Aux_Oldest_Daily_Backup_Index = 0

        ' Tiers are scanned coarsest first, and a finer tier is scanned only when every coarser
        ' tier reported index 0. The factors 365, 90, 31, 7 and 1 are the days each slot index is
        ' worth in that tier.
        Scan_Backup_Folder(Aux_Backup_Folder, "Yearly", "Y", Aux_Req_Yearly_Backups, Aux_Oldest_Yearly_Backup_Index, 365)
        If Aux_Oldest_Yearly_Backup_Index = 0 Then
            Scan_Backup_Folder(Aux_Backup_Folder, "Quarterly", "Q", Aux_Req_Quarterly_Backups, Aux_Oldest_Quarterly_Backup_Index, 90)
            If Aux_Oldest_Quarterly_Backup_Index = 0 Then
                Scan_Backup_Folder(Aux_Backup_Folder, "Monthly", "M", Aux_Req_Monthly_Backups, Aux_Oldest_Monthly_Backup_Index, 31)
                If Aux_Oldest_Monthly_Backup_Index = 0 Then
                    Scan_Backup_Folder(Aux_Backup_Folder, "Weekly", "W", Aux_Req_Weekly_Backups, Aux_Oldest_Weekly_Backup_Index, 7)
                    If Aux_Oldest_Weekly_Backup_Index = 0 Then
                        Scan_Backup_Folder(Aux_Backup_Folder, "Daily", "D", Aux_Req_Daily_Backups, Aux_Oldest_Daily_Backup_Index, 1)
                    End If
                End If
            End If
        End If

        Log_Indent("-")


        Aux_Target_Backup_Folder = ""

        ' Only one index can be non-zero here, because the nested scans stop at the first tier
        ' that finds a candidate.
        If Aux_Oldest_Yearly_Backup_Index <> 0 Then
            Aux_Target_Backup_Folder = Aux_Backup_Folder & "\" & "Y" & Aux_Oldest_Yearly_Backup_Index
        ElseIf Aux_Oldest_Quarterly_Backup_Index <> 0 Then
            Aux_Target_Backup_Folder = Aux_Backup_Folder & "\" & "Q" & Aux_Oldest_Quarterly_Backup_Index
        ElseIf Aux_Oldest_Monthly_Backup_Index <> 0 Then
            Aux_Target_Backup_Folder = Aux_Backup_Folder & "\" & "M" & Aux_Oldest_Monthly_Backup_Index
        ElseIf Aux_Oldest_Weekly_Backup_Index <> 0 Then
            Aux_Target_Backup_Folder = Aux_Backup_Folder & "\" & "W" & Aux_Oldest_Weekly_Backup_Index
        ElseIf Aux_Oldest_Daily_Backup_Index <> 0 Then
            Aux_Target_Backup_Folder = Aux_Backup_Folder & "\" & "D" & Aux_Oldest_Daily_Backup_Index
        Else
            ' The comparison ignores case. A foreground FullBackup always gets a target and
            ' overwrites D1 even though it is not obsolete, while any other request skips the
            ' backup by returning "".
            If UCase(Requested_Function) = UCase("FullBackup") And Background_Session = False Then
                Log_Message("Normal", "No obsolete backup folder found. Forcing D1 as this is a manually requested backup")
                Aux_Oldest_Daily_Backup_Index = 1
                Aux_Target_Backup_Folder = Aux_Backup_Folder & "\" & "D" & Aux_Oldest_Daily_Backup_Index
            Else
                Log_Message("Normal", "No obsolete backup folder found. Skipping process as this is an scheduled backup")
                Aux_Target_Backup_Folder = ""
            End If
        End If


        ' -----------------------------------------------
        ' Delete content and set the correspondent date
        ' -----------------------------------------------


        If Aux_Target_Backup_Folder <> "" Then

            ' If the folder cannot be created, the function returns "" exactly as if no slot had
            ' been found.
            If Create_Folder(Aux_Target_Backup_Folder) Then

                ' The slot is stamped before its contents are cleared. Scan_Backup_Folder judges
                ' every slot's age through Get_Folder_Time_Stamp.
                Set_Folder_Time_Stamp(Aux_Target_Backup_Folder)

                ' This targets a sibling folder whose name is the slot path with "Temp" appended,
                ' for example "...\D1Temp", not a subfolder of the slot.
                If Folder_Exists(Aux_Target_Backup_Folder & "Temp") Then
                    Delete_Folder(Aux_Target_Backup_Folder & "Temp")
                End If

                If Folder_Exists(Aux_Target_Backup_Folder) Then
                    ' All files directly inside the slot are deleted, while subfolders are handled
                    ' by the loops that follow.
                    Delete_File(Aux_Target_Backup_Folder & "\" & "*.*")
                    For Each Aux_Folder In GlobalVariables.Aux_FSO.GetFolder(Aux_Target_Backup_Folder).SubFolders
                        ' A subfolder is kept only if its upper-cased name is contained in the
                        ' source path. The source first has colons removed, backslashes and slashes
                        ' turned into underscores and spaces removed. For example, "C:\My Data" becomes
                        ' "C_MYDATA", so "C_MYDATA" and also "C" survive.
                        If InStr(UCase(Trim(Replace(Replace(Replace(Replace(License_BackupSource, ":", ""), "\", "_"), "/", "_"), " ", ""))), UCase(Aux_Folder.Name)) = 0 Then
                            Delete_Folder(Aux_Folder.Path)
                        End If
                    Next
                End If

                ' This second pass applies the same test, but it also normalizes the subfolder
                ' name by removing colons and spaces and turning backslashes into underscores. A
                ' name such as "C DATA" is compared as "CDATA".
                For Each Aux_Folder In GlobalVariables.Aux_FSO.GetFolder(Aux_Target_Backup_Folder).Subfolders
                    If InStr(UCase(Trim(Replace(Replace(Replace(Replace(License_BackupSource, ":", ""), "\", "_"), "/", "_"), " ", ""))), UCase(Trim(Replace(Replace(Replace(Aux_Folder.Name, ":", ""), "\", "_"), " ", "")))) = 0 Then
                        Delete_Folder(Aux_Folder.Path)
                    End If
                Next
            Else
                Aux_Target_Backup_Folder = ""
            End If
        End If

        Log_Message("Normal", "Target backup folder: " & Aux_Target_Backup_Folder)
        Log_Indent("-")

        ' Returns the prepared slot path, or "" when there is nothing to back up into.
        Identify_Target_Backup_Folder = Aux_Target_Backup_Folder
    End Function


    ''' <summary>
    ''' Walks the slots of one tier from the highest index down to 1 and returns through
    ''' Aux_Oldest_Index the slot to reuse, or 0 if there is none. When Aux_To_Keep is 0 the loop
    ''' never runs, so the result is 0.
    ''' </summary>
    Sub Scan_Backup_Folder(Aux_Backup_Folder, Aux_Type, Aux_Prefix, Aux_To_Keep, ByRef Aux_Oldest_Index, Aux_Days_Factor)
        '-----------------------------------------------------------------------
        ' Scan backup folder
        '-----------------------------------------------------------------------

        Dim Aux_Index, Aux_Folder, Aux_Folder_Date, Aux_Folder_Age, Aux_Days_To_Keep
        Dim Aux_Oldest_Backup_Date, Aux_Oldest_Backup_Days, Aux_Previous_Backup_Date

        Log_Message("Normal", "Scan Backup Folder: " & Aux_Type & " - " & Aux_To_Keep)
        Log_Indent("+")

        ' Starting at Now lets the first obsolete folder with an earlier stamp become the
        ' candidate.
        Aux_Oldest_Backup_Date = Now()
        Aux_Oldest_Index = 0
        Aux_Oldest_Backup_Days = 0
        ' Setting the previous date 200 years back ensures the first folder examined is never
        ' judged too close to a previous one.
        Aux_Previous_Backup_Date = DateAdd(DateInterval.Year, -200, Now())

        For Aux_Index = Aux_To_Keep To 1 Step -1

            Aux_Folder = Aux_Backup_Folder & "\" & Aux_Prefix & Aux_Index
            Log_Message("Normal", "Verifying folder: " & Aux_Folder)
            Log_Indent("+")

            If Folder_Exists(Aux_Folder) = True Then
                Aux_Folder_Date = Get_Folder_Time_Stamp(Aux_Folder)
                Aux_Folder_Age = DateDiff("d", Aux_Folder_Date, Now())

                ' A slot may be as old as its index times the tier factor. For example, monthly
                ' slot M2 with factor 31 stays valid for 62 days, and an age of 70 makes it
                ' obsolete.
                Aux_Days_To_Keep = Aux_Index * Aux_Days_Factor

                Log_Message("Normal", "Folder Date:" & Aux_Folder_Date & " - Folder age: " & Aux_Folder_Age & " - Days to keep: " & Aux_Days_To_Keep)

                If Aux_Folder_Age > Aux_Days_To_Keep Then

                    Log_Message("Normal", "Folder is obsolete")

                    ' This compares the previously visited, higher-index folder's date with today,
                    ' not with this folder's date. For example, with weekly factor 7, if W2 is 3
                    ' days old then an obsolete W1 is skipped.
                    If Math.Abs(DateDiff("d", Now(), Aux_Previous_Backup_Date)) < Aux_Days_Factor Then
                        Log_Message("Normal", "Too close to previous folder. Skipping it.")
                    Else
                        ' Among obsolete folders that were not skipped, the one with the earliest
                        ' stamp wins, whatever its index.
                        If Aux_Folder_Date < Aux_Oldest_Backup_Date Then
                            Log_Message("Normal", "This is the oldest obsolete folder found for now")
                            Aux_Oldest_Backup_Date = Aux_Folder_Date
                            Aux_Oldest_Index = Aux_Index
                            Aux_Oldest_Backup_Days = Aux_Folder_Age
                        End If
                    End If
                Else
                    Log_Message("Debug", "Folder is NOT obsolete")
                End If

                ' This date feeds the "too close" check for the next, lower index.
                Aux_Previous_Backup_Date = Aux_Folder_Date
            Else
                ' A missing slot always becomes the candidate, replacing any earlier one. Setting
                ' the previous date to Now then makes the next obsolete folder too close, since
                ' the gap of 0 days is below any factor of 1 or more. So if W2 is missing and W1
                ' is obsolete, the result is 2.
                Log_Message("Normal", "Foler can not be found. Marking as the oldest obsolete folder for now")
                Aux_Oldest_Index = Aux_Index
                Aux_Oldest_Backup_Date = DateAdd(DateInterval.Year, -100, Now())
                Aux_Oldest_Backup_Days = 1000
                Aux_Previous_Backup_Date = Now()
            End If

            Log_Indent("-")

        Next

        ' A non-zero index means a candidate was found, and Identify_Target_Backup_Folder then
        ' stops scanning finer tiers.
        If Aux_Oldest_Index <> 0 Then
            Log_Message("Normal", "Oldest " & Aux_Type & " obsolete backup date: " & Aux_Oldest_Backup_Date)
            Log_Message("Normal", "Oldest " & Aux_Type & " obsolete backup age: " & Aux_Oldest_Backup_Days)
            Log_Message("Normal", "Oldest " & Aux_Type & " obsolete backup index: " & Aux_Oldest_Index)
        Else
            Log_Message("Normal", "No obsolete " & Aux_Type & " backup folder found")
        End If

        Log_Indent("-")

    End Sub

End Module
