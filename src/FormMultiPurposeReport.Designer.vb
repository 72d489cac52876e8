<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMultiPurposeReport
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private  Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMultiPurposeReport))
        Me.ButtonTrue = New System.Windows.Forms.Button()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.TimerTimeOut = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonFalse = New System.Windows.Forms.Button()
        Me.LabelCorporation = New System.Windows.Forms.Label()
        Me.LabelSystemName = New System.Windows.Forms.Label()
        Me.TextBoxMain = New System.Windows.Forms.RichTextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.GroupBoxMyAccount = New System.Windows.Forms.GroupBox()
        Me.GroupBoxGeneral = New System.Windows.Forms.GroupBox()
        Me.AlertsComboBox = New System.Windows.Forms.ComboBox()
        Me.LabelAlerts = New System.Windows.Forms.Label()
        Me.PhoneTextBox = New System.Windows.Forms.TextBox()
        Me.LabelPhone = New System.Windows.Forms.Label()
        Me.AdminGroupTextBox = New System.Windows.Forms.TextBox()
        Me.LabelAdminGroup = New System.Windows.Forms.Label()
        Me.ConfirmationsComboBox = New System.Windows.Forms.ComboBox()
        Me.LanguageComboBox = New System.Windows.Forms.ComboBox()
        Me.LabelLanguage = New System.Windows.Forms.Label()
        Me.LabelSubscriber = New System.Windows.Forms.Label()
        Me.SubscriberTextBox = New System.Windows.Forms.TextBox()
        Me.LabelEmail = New System.Windows.Forms.Label()
        Me.EmailTextBox = New System.Windows.Forms.TextBox()
        Me.LabelConfirmations = New System.Windows.Forms.Label()
        Me.GroupBoxBackup = New System.Windows.Forms.GroupBox()
        Me.WarningUpDown = New System.Windows.Forms.NumericUpDown()
        Me.LabelWarning = New System.Windows.Forms.Label()
        Me.CopiesToKeepUpDown = New System.Windows.Forms.NumericUpDown()
        Me.ScheduleTextBox = New System.Windows.Forms.MaskedTextBox()
        Me.ComboBoxAfterAction = New System.Windows.Forms.ComboBox()
        Me.LabelSchedule = New System.Windows.Forms.Label()
        Me.SourceTextBox = New System.Windows.Forms.TextBox()
        Me.LabelSource = New System.Windows.Forms.Label()
        Me.LabelActionAfter = New System.Windows.Forms.Label()
        Me.TargetTextBox = New System.Windows.Forms.TextBox()
        Me.LabelTarget = New System.Windows.Forms.Label()
        Me.LabelCopiesToKeep = New System.Windows.Forms.Label()
        Me.GroupBoxPurchaseLicense = New System.Windows.Forms.GroupBox()
        Me.ComboBoxPCType = New System.Windows.Forms.ComboBox()
        Me.PictureBoxPurchase = New System.Windows.Forms.PictureBox()
        Me.ApplicationsCheckedListBox = New System.Windows.Forms.CheckedListBox()
        Me.TimerCountDown = New System.Windows.Forms.Timer(Me.components)
        Me.LabelTimeOut = New System.Windows.Forms.Label()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.GroupBoxMyAccount.SuspendLayout()
        Me.GroupBoxGeneral.SuspendLayout()
        Me.GroupBoxBackup.SuspendLayout()
        CType(Me.WarningUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CopiesToKeepUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxPurchaseLicense.SuspendLayout()
        CType(Me.PictureBoxPurchase, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonTrue
        '
        Me.ButtonTrue.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonTrue.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ButtonTrue.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ButtonTrue.Location = New System.Drawing.Point(12, 456)
        Me.ButtonTrue.Name = "ButtonTrue"
        Me.ButtonTrue.Size = New System.Drawing.Size(117, 23)
        Me.ButtonTrue.TabIndex = 30
        Me.ButtonTrue.UseVisualStyleBackColor = False
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBox2.Image = My.Resources.Resources.MainLogo
        Me.PictureBox2.Location = New System.Drawing.Point(29, 71)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(79, 101)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox2.TabIndex = 27
        Me.PictureBox2.TabStop = False
        '
        'TimerTimeOut
        '
        '
        'ButtonFalse
        '
        Me.ButtonFalse.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonFalse.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ButtonFalse.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ButtonFalse.Location = New System.Drawing.Point(12, 433)
        Me.ButtonFalse.Name = "ButtonFalse"
        Me.ButtonFalse.Size = New System.Drawing.Size(117, 23)
        Me.ButtonFalse.TabIndex = 20
        Me.ButtonFalse.UseVisualStyleBackColor = False
        '
        'LabelCorporation
        '
        Me.LabelCorporation.BackColor = System.Drawing.Color.Transparent
        Me.LabelCorporation.Font = New System.Drawing.Font("Trebuchet MS", 7.0!)
        Me.LabelCorporation.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelCorporation.Location = New System.Drawing.Point(56, 38)
        Me.LabelCorporation.Name = "LabelCorporation"
        Me.LabelCorporation.Size = New System.Drawing.Size(83, 17)
        Me.LabelCorporation.TabIndex = 32
        Me.LabelCorporation.Text = "Corp"
        Me.LabelCorporation.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabelSystemName
        '
        Me.LabelSystemName.BackColor = System.Drawing.Color.Transparent
        Me.LabelSystemName.Font = New System.Drawing.Font("Trebuchet MS", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSystemName.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelSystemName.Location = New System.Drawing.Point(6, 15)
        Me.LabelSystemName.Name = "LabelSystemName"
        Me.LabelSystemName.Size = New System.Drawing.Size(125, 20)
        Me.LabelSystemName.TabIndex = 31
        Me.LabelSystemName.Text = "Name"
        '
        'TextBoxMain
        '
        Me.TextBoxMain.BackColor = System.Drawing.Color.Honeydew
        Me.TextBoxMain.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.TextBoxMain.Location = New System.Drawing.Point(3, 4)
        Me.TextBoxMain.Name = "TextBoxMain"
        Me.TextBoxMain.ReadOnly = True
        Me.TextBoxMain.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedVertical
        Me.TextBoxMain.Size = New System.Drawing.Size(388, 437)
        Me.TextBoxMain.TabIndex = 10
        Me.TextBoxMain.Text = ""
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Honeydew
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.GroupBoxMyAccount)
        Me.Panel1.Controls.Add(Me.ApplicationsCheckedListBox)
        Me.Panel1.Controls.Add(Me.TextBoxMain)
        Me.Panel1.Location = New System.Drawing.Point(144, 6)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(400, 475)
        Me.Panel1.TabIndex = 33
        '
        'GroupBoxMyAccount
        '
        Me.GroupBoxMyAccount.Controls.Add(Me.GroupBoxGeneral)
        Me.GroupBoxMyAccount.Controls.Add(Me.GroupBoxBackup)
        Me.GroupBoxMyAccount.Controls.Add(Me.GroupBoxPurchaseLicense)
        Me.GroupBoxMyAccount.Location = New System.Drawing.Point(3, 3)
        Me.GroupBoxMyAccount.Name = "GroupBoxMyAccount"
        Me.GroupBoxMyAccount.Size = New System.Drawing.Size(362, 460)
        Me.GroupBoxMyAccount.TabIndex = 12
        Me.GroupBoxMyAccount.TabStop = False
        '
        'GroupBoxGeneral
        '
        Me.GroupBoxGeneral.BackColor = System.Drawing.Color.Honeydew
        Me.GroupBoxGeneral.Controls.Add(Me.AlertsComboBox)
        Me.GroupBoxGeneral.Controls.Add(Me.LabelAlerts)
        Me.GroupBoxGeneral.Controls.Add(Me.PhoneTextBox)
        Me.GroupBoxGeneral.Controls.Add(Me.LabelPhone)
        Me.GroupBoxGeneral.Controls.Add(Me.AdminGroupTextBox)
        Me.GroupBoxGeneral.Controls.Add(Me.LabelAdminGroup)
        Me.GroupBoxGeneral.Controls.Add(Me.ConfirmationsComboBox)
        Me.GroupBoxGeneral.Controls.Add(Me.LanguageComboBox)
        Me.GroupBoxGeneral.Controls.Add(Me.LabelLanguage)
        Me.GroupBoxGeneral.Controls.Add(Me.LabelSubscriber)
        Me.GroupBoxGeneral.Controls.Add(Me.SubscriberTextBox)
        Me.GroupBoxGeneral.Controls.Add(Me.LabelEmail)
        Me.GroupBoxGeneral.Controls.Add(Me.EmailTextBox)
        Me.GroupBoxGeneral.Controls.Add(Me.LabelConfirmations)
        Me.GroupBoxGeneral.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.GroupBoxGeneral.Location = New System.Drawing.Point(6, 8)
        Me.GroupBoxGeneral.Name = "GroupBoxGeneral"
        Me.GroupBoxGeneral.Size = New System.Drawing.Size(353, 189)
        Me.GroupBoxGeneral.TabIndex = 0
        Me.GroupBoxGeneral.TabStop = False
        Me.GroupBoxGeneral.Text = "General"
        '
        'AlertsComboBox
        '
        Me.AlertsComboBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.AlertsComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.AlertsComboBox.ForeColor = System.Drawing.Color.Blue
        Me.AlertsComboBox.FormattingEnabled = True
        Me.AlertsComboBox.Items.AddRange(New Object() {"True", "False"})
        Me.AlertsComboBox.Location = New System.Drawing.Point(167, 135)
        Me.AlertsComboBox.Name = "AlertsComboBox"
        Me.AlertsComboBox.Size = New System.Drawing.Size(77, 21)
        Me.AlertsComboBox.TabIndex = 62
        '
        'LabelAlerts
        '
        Me.LabelAlerts.AutoSize = True
        Me.LabelAlerts.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelAlerts.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelAlerts.Location = New System.Drawing.Point(25, 137)
        Me.LabelAlerts.Name = "LabelAlerts"
        Me.LabelAlerts.Size = New System.Drawing.Size(37, 16)
        Me.LabelAlerts.TabIndex = 61
        Me.LabelAlerts.Text = "Alerts"
        '
        'PhoneTextBox
        '
        Me.PhoneTextBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.PhoneTextBox.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.PhoneTextBox.ForeColor = System.Drawing.Color.Blue
        Me.PhoneTextBox.Location = New System.Drawing.Point(168, 85)
        Me.PhoneTextBox.Name = "PhoneTextBox"
        Me.PhoneTextBox.Size = New System.Drawing.Size(120, 20)
        Me.PhoneTextBox.TabIndex = 40
        '
        'LabelPhone
        '
        Me.LabelPhone.AutoSize = True
        Me.LabelPhone.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelPhone.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelPhone.Location = New System.Drawing.Point(26, 87)
        Me.LabelPhone.Name = "LabelPhone"
        Me.LabelPhone.Size = New System.Drawing.Size(37, 16)
        Me.LabelPhone.TabIndex = 51
        Me.LabelPhone.Text = "Phone"
        '
        'AdminGroupTextBox
        '
        Me.AdminGroupTextBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.AdminGroupTextBox.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.AdminGroupTextBox.ForeColor = System.Drawing.Color.Blue
        Me.AdminGroupTextBox.Location = New System.Drawing.Point(167, 13)
        Me.AdminGroupTextBox.Name = "AdminGroupTextBox"
        Me.AdminGroupTextBox.Size = New System.Drawing.Size(97, 20)
        Me.AdminGroupTextBox.TabIndex = 10
        '
        'LabelAdminGroup
        '
        Me.LabelAdminGroup.AutoSize = True
        Me.LabelAdminGroup.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelAdminGroup.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelAdminGroup.Location = New System.Drawing.Point(25, 15)
        Me.LabelAdminGroup.Name = "LabelAdminGroup"
        Me.LabelAdminGroup.Size = New System.Drawing.Size(70, 16)
        Me.LabelAdminGroup.TabIndex = 48
        Me.LabelAdminGroup.Text = "Admin Group"
        '
        'ConfirmationsComboBox
        '
        Me.ConfirmationsComboBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.ConfirmationsComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ConfirmationsComboBox.ForeColor = System.Drawing.Color.Blue
        Me.ConfirmationsComboBox.FormattingEnabled = True
        Me.ConfirmationsComboBox.Items.AddRange(New Object() {"True", "False"})
        Me.ConfirmationsComboBox.Location = New System.Drawing.Point(167, 110)
        Me.ConfirmationsComboBox.Name = "ConfirmationsComboBox"
        Me.ConfirmationsComboBox.Size = New System.Drawing.Size(77, 21)
        Me.ConfirmationsComboBox.TabIndex = 50
        '
        'LanguageComboBox
        '
        Me.LanguageComboBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.LanguageComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.LanguageComboBox.ForeColor = System.Drawing.Color.Blue
        Me.LanguageComboBox.FormattingEnabled = True
        Me.LanguageComboBox.Items.AddRange(New Object() {"English", "Spanish"})
        Me.LanguageComboBox.Location = New System.Drawing.Point(167, 160)
        Me.LanguageComboBox.Name = "LanguageComboBox"
        Me.LanguageComboBox.Size = New System.Drawing.Size(121, 21)
        Me.LanguageComboBox.TabIndex = 60
        '
        'LabelLanguage
        '
        Me.LabelLanguage.AutoSize = True
        Me.LabelLanguage.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelLanguage.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelLanguage.Location = New System.Drawing.Point(25, 162)
        Me.LabelLanguage.Name = "LabelLanguage"
        Me.LabelLanguage.Size = New System.Drawing.Size(56, 16)
        Me.LabelLanguage.TabIndex = 45
        Me.LabelLanguage.Text = "Language"
        '
        'LabelSubscriber
        '
        Me.LabelSubscriber.AutoSize = True
        Me.LabelSubscriber.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelSubscriber.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelSubscriber.Location = New System.Drawing.Point(25, 39)
        Me.LabelSubscriber.Name = "LabelSubscriber"
        Me.LabelSubscriber.Size = New System.Drawing.Size(61, 16)
        Me.LabelSubscriber.TabIndex = 31
        Me.LabelSubscriber.Text = "Subscriber"
        '
        'SubscriberTextBox
        '
        Me.SubscriberTextBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.SubscriberTextBox.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.SubscriberTextBox.ForeColor = System.Drawing.Color.Blue
        Me.SubscriberTextBox.Location = New System.Drawing.Point(167, 37)
        Me.SubscriberTextBox.Name = "SubscriberTextBox"
        Me.SubscriberTextBox.Size = New System.Drawing.Size(136, 20)
        Me.SubscriberTextBox.TabIndex = 20
        '
        'LabelEmail
        '
        Me.LabelEmail.AutoSize = True
        Me.LabelEmail.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelEmail.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelEmail.Location = New System.Drawing.Point(25, 63)
        Me.LabelEmail.Name = "LabelEmail"
        Me.LabelEmail.Size = New System.Drawing.Size(33, 16)
        Me.LabelEmail.TabIndex = 43
        Me.LabelEmail.Text = "Email"
        '
        'EmailTextBox
        '
        Me.EmailTextBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.EmailTextBox.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.EmailTextBox.ForeColor = System.Drawing.Color.Blue
        Me.EmailTextBox.Location = New System.Drawing.Point(167, 61)
        Me.EmailTextBox.Name = "EmailTextBox"
        Me.EmailTextBox.Size = New System.Drawing.Size(180, 20)
        Me.EmailTextBox.TabIndex = 30
        '
        'LabelConfirmations
        '
        Me.LabelConfirmations.AutoSize = True
        Me.LabelConfirmations.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelConfirmations.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelConfirmations.Location = New System.Drawing.Point(25, 112)
        Me.LabelConfirmations.Name = "LabelConfirmations"
        Me.LabelConfirmations.Size = New System.Drawing.Size(78, 16)
        Me.LabelConfirmations.TabIndex = 41
        Me.LabelConfirmations.Text = "Confirmations"
        '
        'GroupBoxBackup
        '
        Me.GroupBoxBackup.BackColor = System.Drawing.Color.Honeydew
        Me.GroupBoxBackup.Controls.Add(Me.WarningUpDown)
        Me.GroupBoxBackup.Controls.Add(Me.LabelWarning)
        Me.GroupBoxBackup.Controls.Add(Me.CopiesToKeepUpDown)
        Me.GroupBoxBackup.Controls.Add(Me.ScheduleTextBox)
        Me.GroupBoxBackup.Controls.Add(Me.ComboBoxAfterAction)
        Me.GroupBoxBackup.Controls.Add(Me.LabelSchedule)
        Me.GroupBoxBackup.Controls.Add(Me.SourceTextBox)
        Me.GroupBoxBackup.Controls.Add(Me.LabelSource)
        Me.GroupBoxBackup.Controls.Add(Me.LabelActionAfter)
        Me.GroupBoxBackup.Controls.Add(Me.TargetTextBox)
        Me.GroupBoxBackup.Controls.Add(Me.LabelTarget)
        Me.GroupBoxBackup.Controls.Add(Me.LabelCopiesToKeep)
        Me.GroupBoxBackup.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.GroupBoxBackup.Location = New System.Drawing.Point(6, 203)
        Me.GroupBoxBackup.Name = "GroupBoxBackup"
        Me.GroupBoxBackup.Size = New System.Drawing.Size(353, 167)
        Me.GroupBoxBackup.TabIndex = 1
        Me.GroupBoxBackup.TabStop = False
        Me.GroupBoxBackup.Text = "Backup"
        '
        'WarningUpDown
        '
        Me.WarningUpDown.BackColor = System.Drawing.SystemColors.HighlightText
        Me.WarningUpDown.ForeColor = System.Drawing.Color.Blue
        Me.WarningUpDown.Location = New System.Drawing.Point(169, 134)
        Me.WarningUpDown.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me.WarningUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.WarningUpDown.Name = "WarningUpDown"
        Me.WarningUpDown.Size = New System.Drawing.Size(37, 20)
        Me.WarningUpDown.TabIndex = 122
        Me.WarningUpDown.Value = New Decimal(New Integer() {7, 0, 0, 0})
        '
        'LabelWarning
        '
        Me.LabelWarning.AutoSize = True
        Me.LabelWarning.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelWarning.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelWarning.Location = New System.Drawing.Point(27, 134)
        Me.LabelWarning.Name = "LabelWarning"
        Me.LabelWarning.Size = New System.Drawing.Size(49, 16)
        Me.LabelWarning.TabIndex = 121
        Me.LabelWarning.Text = "Warning"
        '
        'CopiesToKeepUpDown
        '
        Me.CopiesToKeepUpDown.BackColor = System.Drawing.SystemColors.HighlightText
        Me.CopiesToKeepUpDown.ForeColor = System.Drawing.Color.Blue
        Me.CopiesToKeepUpDown.Location = New System.Drawing.Point(167, 65)
        Me.CopiesToKeepUpDown.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        Me.CopiesToKeepUpDown.Minimum = New Decimal(New Integer() {3, 0, 0, 0})
        Me.CopiesToKeepUpDown.Name = "CopiesToKeepUpDown"
        Me.CopiesToKeepUpDown.Size = New System.Drawing.Size(37, 20)
        Me.CopiesToKeepUpDown.TabIndex = 100
        Me.CopiesToKeepUpDown.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'ScheduleTextBox
        '
        Me.ScheduleTextBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.ScheduleTextBox.ForeColor = System.Drawing.Color.Blue
        Me.ScheduleTextBox.Location = New System.Drawing.Point(167, 111)
        Me.ScheduleTextBox.Mask = "00:00"
        Me.ScheduleTextBox.Name = "ScheduleTextBox"
        Me.ScheduleTextBox.Size = New System.Drawing.Size(49, 20)
        Me.ScheduleTextBox.TabIndex = 120
        Me.ScheduleTextBox.ValidatingType = GetType(Date)
        '
        'ComboBoxAfterAction
        '
        Me.ComboBoxAfterAction.BackColor = System.Drawing.SystemColors.HighlightText
        Me.ComboBoxAfterAction.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxAfterAction.ForeColor = System.Drawing.Color.Blue
        Me.ComboBoxAfterAction.FormattingEnabled = True
        Me.ComboBoxAfterAction.Items.AddRange(New Object() {"Shutdown", "Restart", "Nothing"})
        Me.ComboBoxAfterAction.Location = New System.Drawing.Point(167, 88)
        Me.ComboBoxAfterAction.Name = "ComboBoxAfterAction"
        Me.ComboBoxAfterAction.Size = New System.Drawing.Size(121, 21)
        Me.ComboBoxAfterAction.TabIndex = 110
        '
        'LabelSchedule
        '
        Me.LabelSchedule.AutoSize = True
        Me.LabelSchedule.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelSchedule.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelSchedule.Location = New System.Drawing.Point(25, 112)
        Me.LabelSchedule.Name = "LabelSchedule"
        Me.LabelSchedule.Size = New System.Drawing.Size(51, 16)
        Me.LabelSchedule.TabIndex = 47
        Me.LabelSchedule.Text = "Schedule"
        '
        'SourceTextBox
        '
        Me.SourceTextBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.SourceTextBox.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.SourceTextBox.ForeColor = System.Drawing.Color.Blue
        Me.SourceTextBox.Location = New System.Drawing.Point(167, 19)
        Me.SourceTextBox.Name = "SourceTextBox"
        Me.SourceTextBox.Size = New System.Drawing.Size(61, 20)
        Me.SourceTextBox.TabIndex = 80
        '
        'LabelSource
        '
        Me.LabelSource.AutoSize = True
        Me.LabelSource.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelSource.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelSource.Location = New System.Drawing.Point(25, 19)
        Me.LabelSource.Name = "LabelSource"
        Me.LabelSource.Size = New System.Drawing.Size(42, 16)
        Me.LabelSource.TabIndex = 35
        Me.LabelSource.Text = "Source"
        '
        'LabelActionAfter
        '
        Me.LabelActionAfter.AutoSize = True
        Me.LabelActionAfter.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelActionAfter.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelActionAfter.Location = New System.Drawing.Point(25, 88)
        Me.LabelActionAfter.Name = "LabelActionAfter"
        Me.LabelActionAfter.Size = New System.Drawing.Size(69, 16)
        Me.LabelActionAfter.TabIndex = 45
        Me.LabelActionAfter.Text = "Action after"
        '
        'TargetTextBox
        '
        Me.TargetTextBox.BackColor = System.Drawing.SystemColors.HighlightText
        Me.TargetTextBox.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.TargetTextBox.ForeColor = System.Drawing.Color.Blue
        Me.TargetTextBox.Location = New System.Drawing.Point(167, 42)
        Me.TargetTextBox.Name = "TargetTextBox"
        Me.TargetTextBox.Size = New System.Drawing.Size(61, 20)
        Me.TargetTextBox.TabIndex = 90
        '
        'LabelTarget
        '
        Me.LabelTarget.AutoSize = True
        Me.LabelTarget.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelTarget.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelTarget.Location = New System.Drawing.Point(25, 42)
        Me.LabelTarget.Name = "LabelTarget"
        Me.LabelTarget.Size = New System.Drawing.Size(41, 16)
        Me.LabelTarget.TabIndex = 37
        Me.LabelTarget.Text = "Target"
        '
        'LabelCopiesToKeep
        '
        Me.LabelCopiesToKeep.AutoSize = True
        Me.LabelCopiesToKeep.Font = New System.Drawing.Font("Trebuchet MS", 8.25!)
        Me.LabelCopiesToKeep.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelCopiesToKeep.Location = New System.Drawing.Point(25, 65)
        Me.LabelCopiesToKeep.Name = "LabelCopiesToKeep"
        Me.LabelCopiesToKeep.Size = New System.Drawing.Size(46, 16)
        Me.LabelCopiesToKeep.TabIndex = 39
        Me.LabelCopiesToKeep.Text = "To Keep"
        '
        'GroupBoxPurchaseLicense
        '
        Me.GroupBoxPurchaseLicense.BackColor = System.Drawing.Color.Honeydew
        Me.GroupBoxPurchaseLicense.Controls.Add(Me.ComboBoxPCType)
        Me.GroupBoxPurchaseLicense.Controls.Add(Me.PictureBoxPurchase)
        Me.GroupBoxPurchaseLicense.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.GroupBoxPurchaseLicense.Location = New System.Drawing.Point(6, 374)
        Me.GroupBoxPurchaseLicense.Name = "GroupBoxPurchaseLicense"
        Me.GroupBoxPurchaseLicense.Size = New System.Drawing.Size(353, 78)
        Me.GroupBoxPurchaseLicense.TabIndex = 2
        Me.GroupBoxPurchaseLicense.TabStop = False
        Me.GroupBoxPurchaseLicense.Text = "License"
        '
        'ComboBoxPCType
        '
        Me.ComboBoxPCType.BackColor = System.Drawing.SystemColors.HighlightText
        Me.ComboBoxPCType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxPCType.ForeColor = System.Drawing.Color.Blue
        Me.ComboBoxPCType.FormattingEnabled = True
        Me.ComboBoxPCType.Location = New System.Drawing.Point(25, 20)
        Me.ComboBoxPCType.Name = "ComboBoxPCType"
        Me.ComboBoxPCType.Size = New System.Drawing.Size(191, 21)
        Me.ComboBoxPCType.TabIndex = 142
        '
        'PictureBoxPurchase
        '
        Me.PictureBoxPurchase.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBoxPurchase.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PictureBoxPurchase.Image = My.Resources.Resources.Purchase
        Me.PictureBoxPurchase.Location = New System.Drawing.Point(228, 20)
        Me.PictureBoxPurchase.Name = "PictureBoxPurchase"
        Me.PictureBoxPurchase.Size = New System.Drawing.Size(119, 51)
        Me.PictureBoxPurchase.TabIndex = 141
        Me.PictureBoxPurchase.TabStop = False
        '
        'ApplicationsCheckedListBox
        '
        Me.ApplicationsCheckedListBox.BackColor = System.Drawing.Color.Honeydew
        Me.ApplicationsCheckedListBox.CheckOnClick = True
        Me.ApplicationsCheckedListBox.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ApplicationsCheckedListBox.FormattingEnabled = True
        Me.ApplicationsCheckedListBox.Location = New System.Drawing.Point(3, 4)
        Me.ApplicationsCheckedListBox.Name = "ApplicationsCheckedListBox"
        Me.ApplicationsCheckedListBox.Size = New System.Drawing.Size(373, 439)
        Me.ApplicationsCheckedListBox.TabIndex = 11
        Me.ApplicationsCheckedListBox.Tag = ""
        '
        'TimerCountDown
        '
        Me.TimerCountDown.Interval = 1000
        '
        'LabelTimeOut
        '
        Me.LabelTimeOut.BackColor = System.Drawing.Color.Transparent
        Me.LabelTimeOut.Font = New System.Drawing.Font("Trebuchet MS", 6.0!)
        Me.LabelTimeOut.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelTimeOut.Location = New System.Drawing.Point(46, 413)
        Me.LabelTimeOut.Name = "LabelTimeOut"
        Me.LabelTimeOut.Size = New System.Drawing.Size(83, 17)
        Me.LabelTimeOut.TabIndex = 34
        Me.LabelTimeOut.Text = "TimeOut"
        Me.LabelTimeOut.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'FormMultiPurposeReport
        '
        Me.AcceptButton = Me.ButtonTrue
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.DarkGray
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(557, 494)
        Me.Controls.Add(Me.LabelTimeOut)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.LabelCorporation)
        Me.Controls.Add(Me.LabelSystemName)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.ButtonFalse)
        Me.Controls.Add(Me.ButtonTrue)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormMultiPurposeReport"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "MultiPurposeReportForm"
        Me.TopMost = True
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.GroupBoxMyAccount.ResumeLayout(False)
        Me.GroupBoxGeneral.ResumeLayout(False)
        Me.GroupBoxGeneral.PerformLayout()
        Me.GroupBoxBackup.ResumeLayout(False)
        Me.GroupBoxBackup.PerformLayout()
        CType(Me.WarningUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CopiesToKeepUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxPurchaseLicense.ResumeLayout(False)
        CType(Me.PictureBoxPurchase, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonTrue As System.Windows.Forms.Button
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents TimerTimeOut As System.Windows.Forms.Timer
    Friend WithEvents ButtonFalse As System.Windows.Forms.Button
    Friend WithEvents LabelCorporation As System.Windows.Forms.Label
    Friend WithEvents LabelSystemName As System.Windows.Forms.Label
    Friend WithEvents TextBoxMain As System.Windows.Forms.RichTextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ApplicationsCheckedListBox As System.Windows.Forms.CheckedListBox
    Friend WithEvents GroupBoxMyAccount As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxGeneral As System.Windows.Forms.GroupBox
    Friend WithEvents PhoneTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LabelPhone As System.Windows.Forms.Label
    Friend WithEvents AdminGroupTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LabelAdminGroup As System.Windows.Forms.Label
    Friend WithEvents ConfirmationsComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents LanguageComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents LabelLanguage As System.Windows.Forms.Label
    Friend WithEvents LabelSubscriber As System.Windows.Forms.Label
    Friend WithEvents SubscriberTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LabelEmail As System.Windows.Forms.Label
    Friend WithEvents EmailTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LabelConfirmations As System.Windows.Forms.Label
    Friend WithEvents GroupBoxBackup As System.Windows.Forms.GroupBox
    Friend WithEvents WarningUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents LabelWarning As System.Windows.Forms.Label
    Friend WithEvents CopiesToKeepUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents ScheduleTextBox As System.Windows.Forms.MaskedTextBox
    Friend WithEvents ComboBoxAfterAction As System.Windows.Forms.ComboBox
    Friend WithEvents LabelSchedule As System.Windows.Forms.Label
    Friend WithEvents SourceTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LabelSource As System.Windows.Forms.Label
    Friend WithEvents LabelActionAfter As System.Windows.Forms.Label
    Friend WithEvents TargetTextBox As System.Windows.Forms.TextBox
    Friend WithEvents LabelTarget As System.Windows.Forms.Label
    Friend WithEvents LabelCopiesToKeep As System.Windows.Forms.Label
    Friend WithEvents GroupBoxPurchaseLicense As System.Windows.Forms.GroupBox
    Friend WithEvents ComboBoxPCType As System.Windows.Forms.ComboBox
    Friend WithEvents PictureBoxPurchase As System.Windows.Forms.PictureBox
    Friend WithEvents AlertsComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents LabelAlerts As System.Windows.Forms.Label
    Friend WithEvents TimerCountDown As System.Windows.Forms.Timer
    Friend WithEvents LabelTimeOut As System.Windows.Forms.Label
End Class
