''' <summary>
''' Main window of a tray application: it starts hidden, and the tray icon, a balloon tip or clicks
''' on the form itself show, toggle or hide it. On load it hides the placeholder labels and progress
''' widgets, saves the licence header's colour, hides itself and calls System_Launch. Two timers
''' drive a one-shot tray icon refresh and a blinking licence header. Closing the form ends the
''' whole process unless Closing_Application is already set.
''' </summary>
Public Class FormMain

    Private Sub FormMain_Click(sender As Object, e As EventArgs) Handles Me.Click
        Hide_MainForm()
    End Sub

    Private Sub FormMain_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        Hide_MainForm()
    End Sub

    Private Sub FormMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        Me.TopMost = False
        ' When Closing_Application is True nothing more happens here; otherwise the close is
        ' logged as a user request and End stops the process at once, skipping any further form
        ' events.
        If Closing_Application = False Then
            Log_Message("Normal", "Application terminated by user request")
            End
        End If

    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        LabelCorporation.Visible = False    ' Used as a set-up "placeholder". Will be changed at Runtime to the proper text
        LabelSystemName.Visible = False     ' Used as a set-up "placeholder". Will be changed at Runtime to the proper text
        ' Make the ProgressBar and ProgressBarLabels Invisible
        ProgressBar1.Visible = False
        ProgressBar2.Visible = False
        ProgressBar3.Visible = False
        ProgressBar4.Visible = False
        ProgressBar5.Visible = False
        ProgressBarLabel1.Visible = False
        ProgressBarLabel2.Visible = False
        ProgressBarLabel3.Visible = False
        ProgressBarLabel4.Visible = False
        ProgressBarLabel5.Visible = False
        Transfer_Label.Visible = False
        Me.ControlBox = False
        Me.TopMost = False

        ' Text_Color must be captured here, before BlinkLicenseTimer can tint the header, so the
        ' blink can return to the original colour.
        Text_Color = Header_License.ForeColor
        Hide_MainForm()
        System_Launch()
    End Sub

    Private Sub BalloonTipTimer_Tick(sender As Object, e As EventArgs) Handles BalloonTipTimer.Tick
        ' Hiding and reshowing the icon happens once, because the timer disables itself on its
        ' first tick.
        NotifyIcon.Visible = False
        BalloonTipTimer.Enabled = False
        NotifyIcon.Visible = True
    End Sub

    Private Sub BlinkLicenseTimer_Tick(sender As Object, e As EventArgs) Handles BlinkLicenseTimer.Tick
        ' Each tick flips visibility, and the colour swaps only when the header reappears, so
        ' ticks cycle hidden, red, hidden, original colour.
        Header_License.Visible = Not Header_License.Visible
        If Header_License.Visible Then
            If Header_License.ForeColor = Text_Color Then
                Header_License.ForeColor = Color.Red
            Else
                Header_License.ForeColor = Text_Color
            End If
        End If
    End Sub

    Private Sub NotifyIcon_BalloonTipClicked(sender As Object, e As EventArgs) Handles NotifyIcon.BalloonTipClicked
        Show_MainForm()    ' Balloon Tip clicked on which caused Application start -- Show the MainForm
    End Sub

    Private Sub NotifyIcon_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon.MouseClick
        ' Only the left button toggles; other buttons fall through with no action.
        If e.Button = MouseButtons.Left Then Toogle_MainForm()   ' Left mouse click - Toggle the MainForm
    End Sub


    ''' <summary>
    ''' Clicks on Panel2 behave like clicks on the form, so either surface hides the window.
    ''' </summary>
    Private Sub Panel2_Click(sender As Object, e As EventArgs) Handles Panel2.Click
        Hide_MainForm()
    End Sub

    Private Sub Panel2_DoubleClick(sender As Object, e As EventArgs) Handles Panel2.DoubleClick
        Hide_MainForm()
    End Sub

    Private Sub ButtonApplications_Click(sender As Object, e As EventArgs) Handles ButtonApplications.Click
        Custom_Message("Applications Request", "ApplicationsRequest", 0, True)
    End Sub

    Private Sub ButtonLicense_Click(sender As Object, e As EventArgs) Handles ButtonLicense.Click
        Accept_License_Agreement("Info")
    End Sub

    Private Sub ButtonMyAccount_Click(sender As Object, e As EventArgs) Handles ButtonMyAccount.Click
        Custom_Message("My Account", "MyAccount", 0, True)
    End Sub

    Private Sub ButtonHistory_Click(sender As Object, e As EventArgs) Handles ButtonHistory.Click
        Custom_Message("Show History", "ShowHistory", 0, True)
    End Sub

    Private Sub ButtonContact_Click(sender As Object, e As EventArgs) Handles ButtonContact.Click
        Contact_Support("")
    End Sub

End Class
