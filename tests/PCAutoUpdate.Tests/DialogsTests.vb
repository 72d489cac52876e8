' The shared dialog (FormMultiPurposeReport, shown by Custom_Message) and the main window's
' buttons that open it. These tests leave the background session so the dialogs really show,
' answer them from a timer ticking in the dialog's own message loop, and then look for what each
' dialog leaves behind.
Imports System.Linq
Imports System.Windows.Forms

Public Class DialogsTests

    Private Shared ReadOnly Property Main_Window As FormMain
        Get
            Return PCAutoUpdate.My.MyProject.Forms.FormMain
        End Get
    End Property

    <Fact>
    Public Sub Contact_Button_Saves_The_Message_Typed_In_The_Form()
        TestMachine.Prepare()
        Dim Message_File = Temp_Folder & "\ContactSupport_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".TXT"
        Try
            Show_Dialog(Sub(Dialog)
                            Dialog.TextBoxMain.Text = "The printer is offline"
                            Dialog.ButtonTrue.PerformClick()
                        End Sub,
                        Sub() Click(Main_Window.ButtonContact))
            Assert.Equal("The printer is offline", IO.File.ReadAllText(Message_File))
        Finally
            IO.File.Delete(Message_File)
        End Try
    End Sub

    <Fact>
    Public Sub My_Account_Button_Sends_A_Licence_Request_On_Close()
        TestMachine.Prepare()
        Using History As New Test_History
            Show_Dialog(Sub(Dialog) Dialog.ButtonTrue.PerformClick(),
                        Sub() Click(Main_Window.ButtonMyAccount))
            ' The request is written to Temp, sent, and then removed from Temp (only a request in
            ' Home is kept), so what stays of it is its line in the log and in the history.
            Dim Request = Temp_Folder & "\" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LF"
            Assert.Contains("License file created: User preferences changed - " & Request, Current_Process_Log_Contents)
            Assert.Contains("System - Create_License - User preferences changed", History.Text)
        End Using
    End Sub

    <Fact>
    Public Sub New_Licence_Request_Holds_What_Was_Typed_In_My_Account()
        TestMachine.Prepare()
        Try
            ' The agreement is accepted, then My Account is filled in and closed.
            Show_Dialog(Sub(Dialog)
                            If Dialog.GroupBoxMyAccount.Visible Then
                                Dialog.SubscriberTextBox.Text = "Ana Tester"
                                Dialog.EmailTextBox.Text = "ana.tester@example.org"
                                Dialog.ScheduleTextBox.Text = "02:30"
                            End If
                            Dialog.ButtonTrue.PerformClick()
                        End Sub,
                        Sub() Assert.True(Request_New_License()))
            Dim Request = Decrypt_String(Read_File(License_File, False))
            Assert.Contains("Subscriber = Ana Tester" & vbCrLf, Request)
            Assert.Contains("Email = ana.tester@example.org" & vbCrLf, Request)
            Assert.Contains("BackupSchedule = 02:30" & vbCrLf, Request)
        Finally
            ' The licence request must not license later runs.
            IO.File.Delete(License_File)
        End Try
    End Sub

    <Fact>
    Public Sub Applications_Button_Adds_The_Checked_Package_To_The_Reinstall_List()
        TestMachine.Prepare()
        Dim Saved_Definitions = Package_Definitions_Contents
        Dim Saved_Reinstall = License_PackagesToReInstall
        ' The request also prepares the helper batch, whose name every run shares.
        Dim Helper = Temp_Folder & "\" & System_Name & "_Helper.BAT"
        Dim Saved_Helper = If(IO.File.Exists(Helper), IO.File.ReadAllBytes(Helper), Nothing)
        Package_Definitions_Contents = "[Notepad Plus]" & vbCrLf & "Install_File = NotepadPlus.EXE" & vbCrLf & "Minimum_Version = 8.1" & vbCrLf &
                                       "[Hidden Tool]" & vbCrLf & "Install_File = Hidden.EXE" & vbCrLf & "Hide_From_User = True" & vbCrLf &
                                       "[No Installer]" & vbCrLf & "Minimum_Version = 1.0" & vbCrLf
        License_PackagesToReInstall = "7-Zip"
        Dim Listed As String() = Nothing
        Try
            Show_Dialog(Sub(Dialog)
                            Listed = Dialog.ApplicationsCheckedListBox.Items.Cast(Of Object).Select(Function(Item) Item.ToString()).ToArray()
                            Dialog.ApplicationsCheckedListBox.SetItemChecked(0, True)
                            Dialog.ButtonTrue.PerformClick()
                        End Sub,
                        Sub() Click(Main_Window.ButtonApplications))
            ' Only the packages with an installer that are not hidden are offered.
            Assert.Equal({"Notepad Plus (8.1)"}, Listed)
            Assert.Equal("7-Zip;Notepad Plus", License_PackagesToReInstall)
        Finally
            Package_Definitions_Contents = Saved_Definitions
            License_PackagesToReInstall = Saved_Reinstall
            If Saved_Helper Is Nothing Then IO.File.Delete(Helper) Else IO.File.WriteAllBytes(Helper, Saved_Helper)
        End Try
    End Sub

    <Fact>
    Public Sub History_Button_Lists_The_History_Newest_First_Without_Errors()
        TestMachine.Prepare()
        Using History As New Test_History
            Add_History_Log("Normal", "Updated Firefox")
            Add_History_Log("Error", "Disk is full")
            Add_History_Log("Normal", "Removed Toolbar")
            Dim Shown As String = Nothing
            Show_Dialog(Sub(Dialog)
                            Shown = Dialog.TextBoxMain.Text
                            Dialog.ButtonTrue.PerformClick()
                        End Sub,
                        Sub() Click(Main_Window.ButtonHistory))
            Assert.Contains("Updated Firefox", Shown)
            Assert.True(Shown.IndexOf("Removed Toolbar") < Shown.IndexOf("Updated Firefox"))
            Assert.DoesNotContain("Disk is full", Shown)
        End Using
    End Sub

    <Fact>
    Public Sub License_Button_Shows_The_Licence_Agreement()
        TestMachine.Prepare()
        Dim Agreement = Home_Folder & "\License_Agreement.TXT"
        Dim Previous = If(IO.File.Exists(Agreement), IO.File.ReadAllBytes(Agreement), Nothing)
        ' As a download leaves it: in Temp, to be moved to Home.
        IO.File.WriteAllText(Temp_Folder & "\License_Agreement.TXT", "TERMS OF USE" & vbCrLf & "Use it well.")
        Dim Shown As String = Nothing
        Try
            Show_Dialog(Sub(Dialog)
                            Shown = Dialog.TextBoxMain.Text
                            Dialog.ButtonTrue.PerformClick()
                        End Sub,
                        Sub() Click(Main_Window.ButtonLicense))
            Assert.Contains("TERMS OF USE", Shown)
        Finally
            IO.File.Delete(Temp_Folder & "\License_Agreement.TXT")
            If Previous Is Nothing Then IO.File.Delete(Agreement) Else IO.File.WriteAllBytes(Agreement, Previous)
        End Try
    End Sub

    <Fact>
    Public Sub Custom_Message_Returns_The_Default_Answer_On_Timeout()
        TestMachine.Prepare()
        ' What an earlier dialog left as its answer.
        FormMultiPurposeReport_Response = "Stale"
        Dim Answer As Object = Nothing
        Dim Started = Now
        Show_Dialog(Nothing, Sub() Answer = Custom_Message("Restart now?", "Question", 1, False))
        Assert.Equal(False, Answer)
        Assert.InRange((Now - Started).TotalSeconds, 0.5, 3)
    End Sub

    <Fact>
    Public Sub Custom_Message_Shows_Nothing_In_A_Background_Session()
        TestMachine.Prepare()
        Dim Answer As Object = Nothing
        ' Were the dialog shown, its No would be pressed.
        Show_Dialog(Sub(Dialog) Dialog.ButtonFalse.PerformClick(),
                    Sub() Answer = Custom_Message("Restart now?", "Question", 1, True),
                    In_Background:=True)
        Assert.Equal(True, Answer)
    End Sub

    ' Runs Body outside the background session (unless In_Background), so the dialogs show, and
    ' hands each dialog that opens to Answer. A dialog still open after 5 s is closed, so a
    ' broken rule fails the test instead of holding it for the dialog's own timeout.
    Private Shared Sub Show_Dialog(Answer As Action(Of FormMultiPurposeReport), Body As Action, Optional In_Background As Boolean = False)
        Dim Was_Background = Background_Session
        Dim Started = Now
        Dim Answered As FormMultiPurposeReport = Nothing
        Dim Watch As New Timer With {.Interval = 100}
        AddHandler Watch.Tick,
            Sub()
                Dim Dialog = Application.OpenForms.OfType(Of FormMultiPurposeReport)().FirstOrDefault()
                If Dialog Is Nothing Then Return
                If Dialog IsNot Answered AndAlso Answer IsNot Nothing Then
                    Answered = Dialog
                    Answer(Dialog)
                ElseIf (Now - Started).TotalSeconds > 5 Then
                    Dialog.Close()
                End If
            End Sub
        Background_Session = In_Background
        Watch.Start()
        Try
            Body()
        Finally
            Watch.Dispose()
            Background_Session = Was_Background
            Hide_MainForm()
        End Try
    End Sub

    ' The main window's buttons show only in a licensed run (Action_Buttons), and a click needs
    ' them on screen.
    Private Shared Sub Click(Button As Button)
        Dim Was_Licensed = Is_Licensed
        Is_Licensed = True
        Action_Buttons(True)
        Show_MainForm()
        Try
            Button.PerformClick()
        Finally
            Is_Licensed = Was_Licensed
            Action_Buttons(False)
        End Try
    End Sub

    ' The history log, moved to a file of the test's own in the machine's Temp folder while it
    ' runs: the one in Home is shared by every run on this computer.
    Private Class Test_History
        Implements IDisposable
        Private ReadOnly Shared_Log As String = History_Log

        Public Sub New()
            History_Log = Environment.ExpandEnvironmentVariables("%Temp%") & "\History_DialogsTests.LOG"
            IO.File.Delete(History_Log)
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return IO.File.ReadAllText(History_Log)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            IO.File.Delete(History_Log)
            History_Log = Shared_Log
        End Sub
    End Class

End Class
