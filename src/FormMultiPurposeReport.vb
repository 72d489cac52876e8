''' <summary>
''' A multi-purpose dialog whose title picks its job: a yes/no question, a text prompt, a checklist
''' of applications or packages, or an account-preferences editor. Answers go back through the
''' shared FormMultiPurposeReport_Response variable, and the caller is expected to preset it,
''' because a timeout closes the form without touching it. While the dialog is open, a countdown
''' timer shows the remaining seconds on whichever button matches that preset answer. On close, the
''' handler compares the title case-insensitively and then, for that mode, collects checked items or
''' saves and pushes changed preferences. It always stops both timers.
''' </summary>
Public Class FormMultiPurposeReport

    Private Sub TimerTimeOut_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTimeOut.Tick
        ' The response is left as the caller set it, so the timeout answer is the default.
        Log_Message("Hidden", "Timeout")
        Me.Close()
    End Sub

    Private Sub ButtonTrue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTrue.Click
        ' Both buttons are hidden before closing so that a second click cannot change the answer.
        ButtonFalse.Visible = False
        ButtonTrue.Visible = False
        ' A title of System_Name followed by ": Form" marks text-entry mode, so the typed text is
        ' returned. Every other mode returns True.
        If Me.Text = System_Name & ": " & "Form" Then
            FormMultiPurposeReport_Response = TextBoxMain.Text
        Else
            FormMultiPurposeReport_Response = True
        End If
        Me.Close()
    End Sub

    Private Sub ButtonFalse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFalse.Click
        FormMultiPurposeReport_Response = False
        ButtonFalse.Visible = False
        ButtonTrue.Visible = False
        Me.Close()
    End Sub

    Private Sub FormMultiPurposeReport_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Select Case UCase(Me.Text)
            Case UCase(System_Name & ": " & Get_Text("Applications"))
                Log_Message("Normal", "Applications Requested")
                Log_Indent("+")
                Dim Value As Object
                For Each Value In ApplicationsCheckedListBox.CheckedItems
                    Value = Value.ToString
                    ' Each item's text is cut before its first " (". For example, "Editor (2.1)"
                    ' gives InStr 7 and Left 6, which is "Editor".
                    Value = Microsoft.VisualBasic.Left(Value, InStr(Value, " (") - 1)
                    ' Names are added onto whatever the re-install list already held, each with a
                    ' leading ";", and the result is then passed to Clean_List with ";".
                    License_PackagesToReInstall = License_PackagesToReInstall & ";" & Value
                Next
                License_PackagesToReInstall = Clean_List(License_PackagesToReInstall, ";")
                If Not Is_Empty(License_PackagesToReInstall) Then
                    Log_Message("Normal", "Package names: " & License_PackagesToReInstall)
                    ' The helper request is prepared only when the cleaned list holds something.
                    Call Prepare_Helper("AppRequest")
                End If
                Log_Indent("-")

            Case UCase(System_Name & ": " & "Packages")
                Log_Message("Normal", "Package Selection")
                Log_Indent("+")
                ' The response is reset first, so it holds only the names checked now and not the
                ' earlier True/False default.
                FormMultiPurposeReport_Response = ""
                Dim Value As Object
                For Each Value In ApplicationsCheckedListBox.CheckedItems
                    Value = Value.ToString
                    Value = Microsoft.VisualBasic.Left(Value, InStr(Value, " (") - 1)
                    FormMultiPurposeReport_Response = FormMultiPurposeReport_Response & ";" & Value
                Next
                FormMultiPurposeReport_Response = Clean_List(FormMultiPurposeReport_Response, ";")
                Log_Indent("-")

            Case UCase(System_Name & ": " & Get_Text("My Account"))
                ' The license file is written under Temp_Folder instead of Home_Folder. It
                ' combines the edited boxes with the License_ values currently held for everything
                ' the form does not show.
                Call Create_License_File(Replace(License_File, Home_Folder, Temp_Folder), License_Affiliate, AdminGroupTextBox.Text, Computer_Name, Computer_Serial_Number, SubscriberTextBox.Text, EmailTextBox.Text, PhoneTextBox.Text, License_Comments, License_Purchase_Date, LanguageComboBox.Text, ConfirmationsComboBox.Text, False, AlertsComboBox.Text, True, License_DNSProtection, License_SystemFlavor, License_TerminateEnabled, License_SilentMode, SourceTextBox.Text, TargetTextBox.Text, CStr(CopiesToKeepUpDown.Text), ComboBoxAfterAction.Text, ScheduleTextBox.Text, WarningUpDown.Text, License_TasksToDelete, License_PackagesToRemove, License_PackagesToReport, License_PackagesToInstall, License_PackagesToReInstall, License_AutoStartUpServicesReviewExceptions, License_AutoStartUpServicesToSetManual, License_PackagesToIgnoreDuringInventory, License_ShortcutsToRemoveFromDesktop, License_NewInstallDetectionExceptions, License_IEAddOnsToDisable, License_FoldersToDelete, License_FilesToDelete, License_Other, License_Ping, License_PackagesToTrack, "User preferences changed")
                ' What the user left in the boxes also goes into every request written later in
                ' the run.
                License_AdminGroup = AdminGroupTextBox.Text
                License_Subscriber = SubscriberTextBox.Text
                License_Email = EmailTextBox.Text
                License_Phone = PhoneTextBox.Text
                License_Language = LanguageComboBox.Text
                License_RequestUpdateConfirmation = Convert_To_Boolean(ConfirmationsComboBox.Text)
                License_ReceiveEmailAlerts = Convert_To_Boolean(AlertsComboBox.Text)
                License_BackupSource = SourceTextBox.Text
                License_BackupTarget = TargetTextBox.Text
                License_BackupsToKeep = CopiesToKeepUpDown.Text
                License_BackupAfterAction = ComboBoxAfterAction.Text
                License_BackupSchedule = ScheduleTextBox.Text
                License_BackupWarning = WarningUpDown.Text
                ' This runs after the globals are updated, so the forced update sees the new
                ' preferences.
                Call Force_Auto_Update("Preferences changed", True, True)
        End Select
        TimerTimeOut.Enabled = False
        TimerCountDown.Enabled = False
    End Sub

    Private Sub ApplicationsCheckedListBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplicationsCheckedListBox.SelectedIndexChanged
        Dim Value As Object
        Value = ApplicationsCheckedListBox.SelectedItem.ToString
        Value = Microsoft.VisualBasic.Left(Value, InStr(Value, " (") - 1)
    End Sub

    Private Sub PictureBoxPurchase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBoxPurchase.Click
        ' The first name is everything up to the first space. "Ann Lee" gives InStr 4, so the
        ' first name is "Ann" and the last name is "Lee". With no space, the first name is "" and
        ' the whole string becomes the last name.
        Dim FirstName As Object = Trim(Microsoft.VisualBasic.Left(License_Subscriber, InStr(License_Subscriber, " ")))
        Dim LastName As Object = Trim(Replace(License_Subscriber, CStr(FirstName), ""))
        Dim CountryCode As Object = "US"
        ' Spanish is the only language that switches the country and locale code, which otherwise
        ' stays US.
        If License_Language = "Spanish" Then
            CountryCode = "ES"
        End If
        Dim CurrencyCode As Object = "USD"
        ' The purchase type chosen in ComboBoxPCType picks which payment button the page opens
        ' with.
        If ComboBoxPCType.Text = Get_Text("Main Computer") Then
            Process.Start("https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=MAIN_COMPUTER_BUTTON_ID&email=" & License_Email & "&first_name=" & FirstName & "&last_name=" & LastName & "&country=" & CountryCode & "&lc=" & CountryCode & "&no_shipping=0" & "&currency_code=" & CurrencyCode)
        Else
            Process.Start("https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=ADDITIONAL_COMPUTER_BUTTON_ID&email=" & License_Email & "&first_name=" & FirstName & "&last_name=" & LastName & "&country=" & CountryCode & "&lc=" & CountryCode & "&no_shipping=0" & "&currency_code=" & CurrencyCode)
        End If
        Me.Close()
    End Sub

    Private Sub TimerCountDown_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerCountDown.Tick

        ' The label text is converted to a number, decremented, and written back. "10" becomes
        ' "9".
        LabelTimeOut.Text = CStr(CInt(LabelTimeOut.Text - 1))
        ' The countdown is shown on the button that matches the preset default answer.
        If CBool(FormMultiPurposeReport_Response) = True Then
            ' Mid keeps the text up to and including the space before "(". "Yes (9)" becomes "Yes
            ' ", which is then trimmed and re-suffixed as "Yes (8)".
            If InStr(ButtonTrue.Text, " (") <> 0 Then ButtonTrue.Text = Mid(ButtonTrue.Text, 1, InStr(ButtonTrue.Text, " ("))
            ButtonTrue.Text = Trim(ButtonTrue.Text)
            ButtonTrue.Text = ButtonTrue.Text & " " & "(" & LabelTimeOut.Text & ")"
        Else
            If InStr(ButtonFalse.Text, " (") <> 0 Then ButtonFalse.Text = Mid(ButtonFalse.Text, 1, InStr(ButtonFalse.Text, " ("))
            ButtonFalse.Text = Trim(ButtonFalse.Text)
            ButtonFalse.Text = ButtonFalse.Text & " " & "(" & LabelTimeOut.Text & ")"
        End If
    End Sub
End Class
