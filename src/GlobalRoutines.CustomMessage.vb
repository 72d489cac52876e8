' Shows a modal multi-purpose dialog chosen by a mode string and returns the user's answer, or the
' caller's default answer when running as a background session. Custom_Message first hides every
' optional part of FormMultiPurposeReport, then switches on only what the mode needs: a text box
' for messages, forms, licenses and history; a checklist built from package-definition sections;
' or an account panel filled from license values. The answer travels through the shared
' FormMultiPurposeReport_Response variable, which is seeded with the default before ShowDialog and
' read back after the dialog closes. Every call logs its response and balances its log indent, and
' each displayed dialog also appends its message and answer to the history log.
Imports System.ComponentModel
Imports System.IO
Imports System.Management
Imports Microsoft.Win32

Partial Module GlobalRoutines

#Region "User Interface"

#Region "Forms"

    ''' <summary>
    ''' Parameters are untyped Objects. Aux_Mode is matched case-insensitively against the mode
    ''' names below, and Aux_Timeout is in seconds, with 0 meaning 180. Aux_Default_Answer must be
    ''' convertible by CBool because it picks the Enter-key button. The result is assigned by name,
    ''' first to the default and later to the form's response, so every path returns one or the
    ''' other.
    ''' </summary>
    Public Function Custom_Message(ByVal Aux_Message, ByVal Aux_Mode, ByVal Aux_Timeout, ByVal Aux_Default_Answer)
        Log_Message("Normal", "Custom_Message: " & Left(Aux_Message, 200))
        ' The matching Log_Indent("-") at the end keeps nested log lines aligned, and both paths
        ' reach it because there is no early return.
        Log_Indent("+")

        ' This is the default result; in a background session nothing else changes it.
        Custom_Message = Aux_Default_Answer
        If Background_Session Then
            Log_Message("Normal", "Background session. Exiting with default answer")
        Else
            Show_MainForm()
            Dim f As New FormMultiPurposeReport
            f.LabelSystemName.Text = System_Name
            f.LabelCorporation.Text = Legal_Corporation
            ' Starts from a blank dialog with every button, panel and timer hidden or disabled.
            ' Each mode below only has to switch on what it uses, and an unrecognised mode opens a
            ' dialog with no content and no buttons.
            f.ButtonTrue.Enabled = False
            f.ButtonTrue.Visible = False
            f.ButtonFalse.Enabled = False
            f.ButtonFalse.Visible = False
            f.TextBoxMain.Visible = False
            f.TextBoxMain.Enabled = False
            f.TextBoxMain.SendToBack()
            f.ApplicationsCheckedListBox.Visible = False
            f.ApplicationsCheckedListBox.Enabled = False
            f.ApplicationsCheckedListBox.SendToBack()
            f.GroupBoxMyAccount.Visible = False
            f.GroupBoxMyAccount.Enabled = False
            f.GroupBoxMyAccount.SendToBack()
            f.TimerCountDown.Enabled = False
            f.TimerTimeOut.Enabled = False
            f.LabelTimeOut.Visible = False
            ' Seeded with the default so that, unless the form sets it while open, the value read
            ' back after ShowDialog is the caller's default.
            FormMultiPurposeReport_Response = Aux_Default_Answer
            ' Enter presses ButtonTrue when the default is true and ButtonFalse otherwise.
            If CBool(Aux_Default_Answer) Then f.AcceptButton = f.ButtonTrue Else f.AcceptButton = f.ButtonFalse
            ' Both sides are upper-cased, so "question", "QUESTION" and "Question" all select the
            ' same branch.
            Select Case UCase(Aux_Mode)
                Case UCase("Question")
                    f.Text = System_Name & ": " & "Question"
                    f.TextBoxMain.Text = Aux_Message
                    f.TextBoxMain.Visible = True
                    f.TextBoxMain.Enabled = True
                    f.TextBoxMain.BringToFront()
                    f.ButtonTrue.Text = Get_Text("Yes")
                    f.ButtonTrue.Visible = True
                    f.ButtonTrue.Enabled = True
                    f.ButtonFalse.Text = Get_Text("No")
                    f.ButtonFalse.Visible = True
                    f.ButtonFalse.Enabled = True
                ' Stop and Info differ only in the caption; each shows the message with a single
                ' Close button on ButtonTrue.
                Case UCase("Stop")
                    f.Text = System_Name & ": " & "Stop"
                    f.TextBoxMain.Text = Aux_Message
                    f.TextBoxMain.Visible = True
                    f.TextBoxMain.Enabled = True
                    f.TextBoxMain.BringToFront()
                    f.ButtonTrue.Text = Get_Text("Close")
                    f.ButtonTrue.Enabled = True
                    f.ButtonTrue.Visible = True
                Case UCase("Info")
                    f.Text = System_Name & ": " & "Info"
                    f.TextBoxMain.Text = Aux_Message
                    f.TextBoxMain.Visible = True
                    f.TextBoxMain.Enabled = True
                    f.TextBoxMain.BringToFront()
                    f.ButtonTrue.Text = Get_Text("Close")
                    f.ButtonTrue.Enabled = True
                    f.ButtonTrue.Visible = True
                Case UCase("Form")
                    f.Text = System_Name & ": " & "Form"
                    f.TextBoxMain.Text = Aux_Message
                    f.TextBoxMain.Visible = True
                    f.TextBoxMain.Enabled = True
                    f.TextBoxMain.BringToFront()
                    f.ButtonTrue.Visible = True
                    f.ButtonTrue.Text = Get_Text("Send")
                    f.ButtonTrue.Enabled = True
                    f.ButtonFalse.Visible = True
                    f.ButtonFalse.Text = Get_Text("Close")
                    f.ButtonFalse.Enabled = True
                    ' Only Form mode makes the text box editable and wraps its lines, and it lets
                    ' Tab insert a tab instead of moving focus, so the user can write into it.
                    f.TextBoxMain.ReadOnly = False
                    f.TextBoxMain.WordWrap = True
                    f.TextBoxMain.AcceptsTab = True
                Case UCase("License")
                    f.Text = System_Name & ": " & Get_Text("License Agreement")
                    f.TextBoxMain.Text = Aux_Message
                    f.TextBoxMain.Visible = True
                    f.TextBoxMain.Enabled = True
                    f.TextBoxMain.BringToFront()
                    f.ButtonTrue.Text = Get_Text("I Accept")
                    f.ButtonTrue.Visible = True
                    f.ButtonTrue.Enabled = True
                    f.ButtonFalse.Text = Get_Text("I don't accept")
                    f.ButtonFalse.Visible = True
                    f.ButtonFalse.Enabled = True
                ' Both modes share one list-building path; only the caption differs.
                Case UCase("ApplicationsRequest"), UCase("PackageSelection")
                    Select Case UCase(Aux_Mode)
                        Case UCase("ApplicationsRequest")
                            f.Text = System_Name & ": " & Get_Text("Applications")
                        Case Else
                            f.Text = System_Name & ": " & "Packages"
                    End Select
                    f.ApplicationsCheckedListBox.Visible = True
                    f.ApplicationsCheckedListBox.Enabled = True
                    f.ApplicationsCheckedListBox.BringToFront()
                    f.ButtonTrue.Text = Get_Text("Request")
                    f.ButtonTrue.Visible = True
                    f.ButtonTrue.Enabled = True
                    f.ButtonFalse.Text = Get_Text("Close")
                    f.ButtonFalse.Visible = True
                    f.ButtonFalse.Enabled = True
                    ' Works on a local copy so the scan below does not consume the shared
                    ' Package_Definitions_Contents.
                    Dim Aux_Package_Definitions_Contents = Package_Definitions_Contents
                    Dim Aux_Index_Start, Aux_Index_End, Aux_Section
                    ' Scans section headers from left to right. Each pass takes the text between
                    ' the first "[" and the first "]" as a section name and drops everything up to
                    ' that "]". For example, "[Foo]x=1[Bar]" yields Foo, the remainder "x=1[Bar]"
                    ' then yields Bar, and the empty remainder stops the loop. When no bracket
                    ' pair is left, the copy is cleared, which ends the loop; an empty input stops
                    ' after one pass.
                    Do
                        Aux_Index_Start = InStr(1, Aux_Package_Definitions_Contents, "[")
                        Aux_Index_End = InStr(1, Aux_Package_Definitions_Contents, "]")
                        If Aux_Index_Start = 0 Or Aux_Index_End = 0 Then
                            Aux_Package_Definitions_Contents = ""
                        Else
                            Aux_Section = Mid(Aux_Package_Definitions_Contents, Aux_Index_Start + 1, Aux_Index_End - Aux_Index_Start - 1)
                            Aux_Package_Definitions_Contents = Mid(Aux_Package_Definitions_Contents, Aux_Index_End + 1, Len(Aux_Package_Definitions_Contents))
                            ' A section is listed, unchecked, as "Name (Minimum_Version)" only
                            ' when it is not flagged Hide_From_User and names an Install_File. For
                            ' example, Foo with Minimum_Version 2.1 appears as "Foo (2.1)".
                            If Not Convert_To_Boolean(Get_Package_Definition_Value(Aux_Section, "Hide_From_User", "")) And Get_Package_Definition_Value(Aux_Section, "Install_File", "") <> "" Then
                                f.ApplicationsCheckedListBox.Items.Add(Aux_Section & " (" & Get_Package_Definition_Value(Aux_Section, "Minimum_Version", "") & ")", False)
                            End If
                        End If
                    Loop Until Len(Aux_Package_Definitions_Contents) = 0
                ' Shows a settings panel prefilled from the loaded license when there is one, and
                ' from built-in defaults otherwise.
                Case UCase("MyAccount")
                    f.Text = System_Name & ": " & Get_Text("My Account")
                    f.GroupBoxMyAccount.Visible = True
                    f.GroupBoxMyAccount.Enabled = True
                    f.GroupBoxMyAccount.BringToFront()
                    f.ButtonTrue.Text = Get_Text("Close")
                    f.ButtonTrue.Visible = True
                    f.ButtonTrue.Enabled = True

                    Log_Message("Hidden", Get_Text("Accepting preferences from user"))

                    f.LabelSystemName.Text = System_Name
                    f.LabelCorporation.Text = Legal_Corporation
                    f.LabelAdminGroup.Text = Get_Text("Admin Group")
                    f.LabelSubscriber.Text = Get_Text("Subscriber Name")
                    f.LabelEmail.Text = Get_Text("Email")
                    f.LabelPhone.Text = Get_Text("Phone")
                    f.LabelLanguage.Text = Get_Text("Language")
                    f.LabelConfirmations.Text = Get_Text("Update Confirmations")
                    f.LabelAlerts.Text = Get_Text("Email Alerts")
                    ' The drive letters appended here are fixed label text, not values read from
                    ' the license.
                    f.LabelSource.Text = Get_Text("Backup Source") & " C:;H:"
                    f.LabelTarget.Text = Get_Text("Backup Target") & " Z:"
                    f.LabelCopiesToKeep.Text = Get_Text("Backups to Keep")
                    f.LabelActionAfter.Text = Get_Text("After Backup")
                    f.LabelSchedule.Text = Get_Text("Backup Schedule")
                    f.LabelWarning.Text = Get_Text("Warning")
                    f.GroupBoxPurchaseLicense.Text = Get_Text("Purchase license online")

                    ' User fields come from the License section and backup settings from the
                    ' Backup section; a blank language falls back to License_Language.
                    If License_Contents <> "" Then
                        'We have a valid license file
                        f.AdminGroupTextBox.Text = Get_License_Value(License_Contents, "License", "AdminGroup")
                        f.SubscriberTextBox.Text = Get_License_Value(License_Contents, "License", "Subscriber")
                        f.EmailTextBox.Text = Get_License_Value(License_Contents, "License", "Email")
                        f.PhoneTextBox.Text = Get_License_Value(License_Contents, "License", "Phone")
                        Dim Aux_Language = Get_License_Value(License_Contents, "License", "Language")
                        If Aux_Language = "" Then Aux_Language = License_Language
                        f.LanguageComboBox.Text = Aux_Language
                        ' The combo boxes receive the Boolean from Convert_To_Boolean, shown in
                        ' its string form.
                        f.ConfirmationsComboBox.Text = Convert_To_Boolean(Get_License_Value(License_Contents, "License", "RequestUpdateConfirmation"))
                        f.AlertsComboBox.Text = Convert_To_Boolean(Get_License_Value(License_Contents, "License", "ReceiveEmailAlerts"))
                        f.SourceTextBox.Text = Get_License_Value(License_Contents, "Backup", "BackupSource")
                        f.TargetTextBox.Text = Get_License_Value(License_Contents, "Backup", "BackupTarget")
                        f.CopiesToKeepUpDown.Text = Get_License_Value(License_Contents, "Backup", "BackupsToKeep")
                        f.WarningUpDown.Text = Get_License_Value(License_Contents, "Backup", "BackupWarning")
                        f.ComboBoxAfterAction.Text = Get_License_Value(License_Contents, "Backup", "BackupAfterAction")
                        f.ScheduleTextBox.Text = Get_License_Value(License_Contents, "Backup", "BackupSchedule")
                    Else
                        'License file is missing the Home edition
                        f.AdminGroupTextBox.Text = License_AdminGroup
                        f.SubscriberTextBox.Text = ""
                        f.EmailTextBox.Text = ""
                        f.PhoneTextBox.Text = ""
                        f.LanguageComboBox.Text = License_Language
                        f.ConfirmationsComboBox.Text = False
                        f.AlertsComboBox.Text = True
                        f.SourceTextBox.Text = ""
                        f.TargetTextBox.Text = ""
                        f.CopiesToKeepUpDown.Text = ""
                        f.WarningUpDown.Text = 21
                        f.ComboBoxAfterAction.Text = ""
                        f.ScheduleTextBox.Text = ""
                    End If

                    f.ComboBoxPCType.Items.Add(Get_Text("Main Computer"))
                    f.ComboBoxPCType.Items.Add(Get_Text("Other Computers"))
                    f.ComboBoxPCType.Text = Get_Text("Main Computer")

                    ' Runs after both branches, so the schedule box always ends up with
                    ' Get_License_Value's result for BackupSchedule, even when License_Contents is
                    ' empty.
                    f.ScheduleTextBox.Text = Get_License_Value(License_Contents, "Backup", "BackupSchedule")

                    ' Last-resort defaults for fields left blank: admin group "Home", and language
                    ' License_Language.
                    If f.AdminGroupTextBox.Text = "" Then f.AdminGroupTextBox.Text = "Home"
                    If f.LanguageComboBox.Text = "" Then f.LanguageComboBox.Text = License_Language
                Case UCase("ShowHistory")
                    ' The history text replaces the caller's message, so it is also what the
                    ' closing history-log entry records.
                    Aux_Message = ""
                    If File_Exists(History_Log) Then
                        ' FileSystemObject mode 1 opens the file for reading, and True creates it
                        ' if it is missing.
                        Dim Aux_File = Aux_FSO.OpenTextFile(History_Log, 1, True, Is_Unicode(History_Log))
                        Do While Not Aux_File.AtEndOfStream = True
                            ' Any line that fails to parse, such as one with fewer than three
                            ' fields or a non-numeric month, raises inside the Try and is skipped
                            ' by the empty Catch.
                            Try
                                ' Each line is split on " - ". Field 0 holds the month in
                                ' characters 5–6 and the day in characters 7–8, field 2 is the
                                ' entry text, and fields 3 and 4 are optional extras.
                                Dim Aux_Array As Object = Split(Aux_File.ReadLine(), " - ")
                                ' Entries whose entry text mentions Error or System, in any letter
                                ' case, are left out.
                                If InStr(UCase(Aux_Array(2)), UCase("Error")) = 0 And InStr(UCase(Aux_Array(2)), UCase("System")) = 0 Then

                                    ' When characters 5–6 of field 0 are "03" and characters 7–8
                                    ' are "15", the prefix is "March, 15: ". MonthName follows the
                                    ' current culture.
                                    Dim Aux_History_Entry = MonthName(CInt(Mid(Aux_Array(0), 5, 2))) & ", " & Mid(Aux_Array(0), 7, 2) & ": "
                                    Aux_History_Entry = Aux_History_Entry & Aux_Array(2)
                                    If UBound(Aux_Array) >= 3 Then Aux_History_Entry &= " " & Aux_Array(3)
                                    If UBound(Aux_Array) >= 4 Then Aux_History_Entry &= " " & Aux_Array(4)

                                    ' Prepending puts the last line of the file at the top, with a
                                    ' blank line between entries.
                                    Aux_Message = Aux_History_Entry & vbCrLf & vbCrLf & Aux_Message
                                End If
                            Catch
                            End Try
                        Loop
                        ' Closed only after the whole file has been read, because per-line errors
                        ' never leave the loop early.
                        Aux_File.Close()
                    End If
                    f.Text = System_Name & ": " & Get_Text("History")
                    f.TextBoxMain.Text = Aux_Message
                    f.TextBoxMain.Visible = True
                    f.TextBoxMain.Enabled = True
                    f.TextBoxMain.BringToFront()
                    f.ButtonTrue.Text = Get_Text("Close")
                    f.ButtonTrue.Enabled = True
                    f.ButtonTrue.Visible = True
            End Select

            ' A timeout of 0 means 180 seconds. The Interval is in milliseconds, so 180 becomes
            ' 180000, and the label starts at the same number of seconds.
            If Aux_Timeout = 0 Then Aux_Timeout = 180
            f.TimerTimeOut.Interval = Aux_Timeout * 1000
            f.TimerTimeOut.Enabled = True
            f.LabelTimeOut.Text = Aux_Timeout.ToString()
            ' The timers are switched on only after the content is built, so they run just while
            ' the dialog is visible.
            f.TimerCountDown.Enabled = True

            f.ShowDialog()

            ' Reads the answer from the shared variable rather than from the dialog's
            ' DialogResult.
            Custom_Message = FormMultiPurposeReport_Response
            f.TimerTimeOut.Enabled = False
            f.TimerCountDown.Enabled = False
            f.Dispose()

            ' Tabs and line breaks are flattened to spaces so the entry stays on one line. This
            ' matters because the history view reads the log line by line and splits each line on
            ' " - ".
            Add_History_Log("System", ("Custom message: " & Replace(Replace(Aux_Message, vbCrLf, " "), vbTab, " ") & " - ") & Custom_Message)
        End If

        ' Logged on both paths, so background calls also record the default they returned.
        Log_Message("Normal", "Response: " & Custom_Message)
        Log_Indent("-")
    End Function

#End Region

#End Region

End Module
