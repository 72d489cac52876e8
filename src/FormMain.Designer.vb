<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.BlinkLicenseTimer = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.BalloonTipTimer = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Transfer_Label = New System.Windows.Forms.Label()
        Me.Transfer_ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.ProgressBarLabel5 = New System.Windows.Forms.Label()
        Me.ProgressBar5 = New System.Windows.Forms.ProgressBar()
        Me.ProgressBar3 = New System.Windows.Forms.ProgressBar()
        Me.ProgressBarLabel1 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.ProgressBarLabel2 = New System.Windows.Forms.Label()
        Me.ProgressBarLabel4 = New System.Windows.Forms.Label()
        Me.ProgressBar2 = New System.Windows.Forms.ProgressBar()
        Me.ProgressBar4 = New System.Windows.Forms.ProgressBar()
        Me.ProgressBarLabel3 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Header_Version = New System.Windows.Forms.Label()
        Me.Header_Contact = New System.Windows.Forms.Label()
        Me.Header_License = New System.Windows.Forms.Label()
        Me.LabelSystemName = New System.Windows.Forms.Label()
        Me.LabelCorporation = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.ButtonApplications = New System.Windows.Forms.Button()
        Me.ButtonLicense = New System.Windows.Forms.Button()
        Me.ButtonMyAccount = New System.Windows.Forms.Button()
        Me.ButtonHistory = New System.Windows.Forms.Button()
        Me.ButtonContact = New System.Windows.Forms.Button()
        Me.PictureBoxLogo = New System.Windows.Forms.PictureBox()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'BlinkLicenseTimer
        '
        Me.BlinkLicenseTimer.Interval = 500
        '
        'NotifyIcon
        '
        Me.NotifyIcon.Icon = CType(resources.GetObject("NotifyIcon.Icon"), System.Drawing.Icon)
        Me.NotifyIcon.Visible = True
        '
        'BalloonTipTimer
        '
        Me.BalloonTipTimer.Interval = 10000
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Transfer_Label)
        Me.GroupBox3.Controls.Add(Me.Transfer_ProgressBar)
        Me.GroupBox3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.GroupBox3.Location = New System.Drawing.Point(8, 217)
        Me.GroupBox3.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox3.Size = New System.Drawing.Size(519, 42)
        Me.GroupBox3.TabIndex = 23
        Me.GroupBox3.TabStop = False
        '
        'Transfer_Label
        '
        Me.Transfer_Label.AutoSize = True
        Me.Transfer_Label.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.Transfer_Label.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.Transfer_Label.Location = New System.Drawing.Point(13, 12)
        Me.Transfer_Label.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Transfer_Label.Name = "Transfer_Label"
        Me.Transfer_Label.Size = New System.Drawing.Size(48, 18)
        Me.Transfer_Label.TabIndex = 38
        Me.Transfer_Label.Text = "Label6"
        '
        'Transfer_ProgressBar
        '
        Me.Transfer_ProgressBar.BackColor = System.Drawing.Color.DarkGreen
        Me.Transfer_ProgressBar.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Transfer_ProgressBar.Location = New System.Drawing.Point(325, 17)
        Me.Transfer_ProgressBar.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Transfer_ProgressBar.Name = "Transfer_ProgressBar"
        Me.Transfer_ProgressBar.Size = New System.Drawing.Size(183, 14)
        Me.Transfer_ProgressBar.TabIndex = 0
        Me.Transfer_ProgressBar.Visible = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ProgressBarLabel5)
        Me.GroupBox2.Controls.Add(Me.ProgressBar5)
        Me.GroupBox2.Controls.Add(Me.ProgressBar3)
        Me.GroupBox2.Controls.Add(Me.ProgressBarLabel1)
        Me.GroupBox2.Controls.Add(Me.ProgressBar1)
        Me.GroupBox2.Controls.Add(Me.ProgressBarLabel2)
        Me.GroupBox2.Controls.Add(Me.ProgressBarLabel4)
        Me.GroupBox2.Controls.Add(Me.ProgressBar2)
        Me.GroupBox2.Controls.Add(Me.ProgressBar4)
        Me.GroupBox2.Controls.Add(Me.ProgressBarLabel3)
        Me.GroupBox2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.GroupBox2.Location = New System.Drawing.Point(8, 96)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox2.Size = New System.Drawing.Size(519, 119)
        Me.GroupBox2.TabIndex = 22
        Me.GroupBox2.TabStop = False
        '
        'ProgressBarLabel5
        '
        Me.ProgressBarLabel5.AutoSize = True
        Me.ProgressBarLabel5.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ProgressBarLabel5.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ProgressBarLabel5.Location = New System.Drawing.Point(13, 95)
        Me.ProgressBarLabel5.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.ProgressBarLabel5.Name = "ProgressBarLabel5"
        Me.ProgressBarLabel5.Size = New System.Drawing.Size(48, 18)
        Me.ProgressBarLabel5.TabIndex = 37
        Me.ProgressBarLabel5.Text = "Label5"
        '
        'ProgressBar5
        '
        Me.ProgressBar5.BackColor = System.Drawing.Color.DarkGreen
        Me.ProgressBar5.ForeColor = System.Drawing.Color.DodgerBlue
        Me.ProgressBar5.Location = New System.Drawing.Point(197, 98)
        Me.ProgressBar5.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ProgressBar5.Name = "ProgressBar5"
        Me.ProgressBar5.Size = New System.Drawing.Size(311, 14)
        Me.ProgressBar5.Step = 1
        Me.ProgressBar5.TabIndex = 36
        '
        'ProgressBar3
        '
        Me.ProgressBar3.BackColor = System.Drawing.Color.DarkGreen
        Me.ProgressBar3.ForeColor = System.Drawing.Color.DodgerBlue
        Me.ProgressBar3.Location = New System.Drawing.Point(197, 59)
        Me.ProgressBar3.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ProgressBar3.Name = "ProgressBar3"
        Me.ProgressBar3.Size = New System.Drawing.Size(311, 14)
        Me.ProgressBar3.Step = 1
        Me.ProgressBar3.TabIndex = 30
        '
        'ProgressBarLabel1
        '
        Me.ProgressBarLabel1.AutoSize = True
        Me.ProgressBarLabel1.BackColor = System.Drawing.Color.Transparent
        Me.ProgressBarLabel1.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ProgressBarLabel1.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ProgressBarLabel1.Location = New System.Drawing.Point(13, 16)
        Me.ProgressBarLabel1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.ProgressBarLabel1.Name = "ProgressBarLabel1"
        Me.ProgressBarLabel1.Size = New System.Drawing.Size(48, 18)
        Me.ProgressBarLabel1.TabIndex = 27
        Me.ProgressBarLabel1.Text = "Label1"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.Color.DarkGreen
        Me.ProgressBar1.ForeColor = System.Drawing.Color.DodgerBlue
        Me.ProgressBar1.Location = New System.Drawing.Point(197, 20)
        Me.ProgressBar1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(311, 14)
        Me.ProgressBar1.Step = 1
        Me.ProgressBar1.TabIndex = 26
        '
        'ProgressBarLabel2
        '
        Me.ProgressBarLabel2.AutoSize = True
        Me.ProgressBarLabel2.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ProgressBarLabel2.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ProgressBarLabel2.Location = New System.Drawing.Point(13, 36)
        Me.ProgressBarLabel2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.ProgressBarLabel2.Name = "ProgressBarLabel2"
        Me.ProgressBarLabel2.Size = New System.Drawing.Size(48, 18)
        Me.ProgressBarLabel2.TabIndex = 29
        Me.ProgressBarLabel2.Text = "Label2"
        '
        'ProgressBarLabel4
        '
        Me.ProgressBarLabel4.AutoSize = True
        Me.ProgressBarLabel4.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ProgressBarLabel4.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ProgressBarLabel4.Location = New System.Drawing.Point(13, 75)
        Me.ProgressBarLabel4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.ProgressBarLabel4.Name = "ProgressBarLabel4"
        Me.ProgressBarLabel4.Size = New System.Drawing.Size(48, 18)
        Me.ProgressBarLabel4.TabIndex = 35
        Me.ProgressBarLabel4.Text = "Label4"
        '
        'ProgressBar2
        '
        Me.ProgressBar2.BackColor = System.Drawing.Color.DarkGreen
        Me.ProgressBar2.ForeColor = System.Drawing.Color.DodgerBlue
        Me.ProgressBar2.Location = New System.Drawing.Point(197, 39)
        Me.ProgressBar2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ProgressBar2.Name = "ProgressBar2"
        Me.ProgressBar2.Size = New System.Drawing.Size(311, 14)
        Me.ProgressBar2.Step = 1
        Me.ProgressBar2.TabIndex = 28
        '
        'ProgressBar4
        '
        Me.ProgressBar4.BackColor = System.Drawing.Color.DarkGreen
        Me.ProgressBar4.ForeColor = System.Drawing.Color.DodgerBlue
        Me.ProgressBar4.Location = New System.Drawing.Point(197, 79)
        Me.ProgressBar4.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ProgressBar4.Name = "ProgressBar4"
        Me.ProgressBar4.Size = New System.Drawing.Size(311, 14)
        Me.ProgressBar4.Step = 1
        Me.ProgressBar4.TabIndex = 34
        '
        'ProgressBarLabel3
        '
        Me.ProgressBarLabel3.AutoSize = True
        Me.ProgressBarLabel3.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ProgressBarLabel3.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ProgressBarLabel3.Location = New System.Drawing.Point(13, 55)
        Me.ProgressBarLabel3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.ProgressBarLabel3.Name = "ProgressBarLabel3"
        Me.ProgressBarLabel3.Size = New System.Drawing.Size(48, 18)
        Me.ProgressBarLabel3.TabIndex = 31
        Me.ProgressBarLabel3.Text = "Label3"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Header_Version)
        Me.GroupBox1.Controls.Add(Me.Header_Contact)
        Me.GroupBox1.Controls.Add(Me.Header_License)
        Me.GroupBox1.ForeColor = System.Drawing.Color.DarkKhaki
        Me.GroupBox1.Location = New System.Drawing.Point(8, 4)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.GroupBox1.Size = New System.Drawing.Size(519, 91)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'Header_Version
        '
        Me.Header_Version.BackColor = System.Drawing.Color.Transparent
        Me.Header_Version.Font = New System.Drawing.Font("Trebuchet MS", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Header_Version.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.Header_Version.Location = New System.Drawing.Point(23, 38)
        Me.Header_Version.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Header_Version.Name = "Header_Version"
        Me.Header_Version.Size = New System.Drawing.Size(485, 20)
        Me.Header_Version.TabIndex = 20
        Me.Header_Version.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Header_Contact
        '
        Me.Header_Contact.BackColor = System.Drawing.Color.Transparent
        Me.Header_Contact.Font = New System.Drawing.Font("Trebuchet MS", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Header_Contact.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.Header_Contact.Location = New System.Drawing.Point(23, 15)
        Me.Header_Contact.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Header_Contact.Name = "Header_Contact"
        Me.Header_Contact.Size = New System.Drawing.Size(485, 20)
        Me.Header_Contact.TabIndex = 16
        Me.Header_Contact.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Header_License
        '
        Me.Header_License.BackColor = System.Drawing.Color.Transparent
        Me.Header_License.Font = New System.Drawing.Font("Trebuchet MS", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Header_License.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.Header_License.Location = New System.Drawing.Point(23, 62)
        Me.Header_License.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Header_License.Name = "Header_License"
        Me.Header_License.Size = New System.Drawing.Size(485, 20)
        Me.Header_License.TabIndex = 17
        Me.Header_License.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabelSystemName
        '
        Me.LabelSystemName.BackColor = System.Drawing.Color.Transparent
        Me.LabelSystemName.Font = New System.Drawing.Font("Trebuchet MS", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSystemName.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelSystemName.Location = New System.Drawing.Point(11, 21)
        Me.LabelSystemName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LabelSystemName.Name = "LabelSystemName"
        Me.LabelSystemName.Size = New System.Drawing.Size(160, 25)
        Me.LabelSystemName.TabIndex = 19
        Me.LabelSystemName.Text = "Name"
        '
        'LabelCorporation
        '
        Me.LabelCorporation.BackColor = System.Drawing.Color.Transparent
        Me.LabelCorporation.Font = New System.Drawing.Font("Trebuchet MS", 7.0!)
        Me.LabelCorporation.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.LabelCorporation.Location = New System.Drawing.Point(35, 49)
        Me.LabelCorporation.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LabelCorporation.Name = "LabelCorporation"
        Me.LabelCorporation.Size = New System.Drawing.Size(137, 18)
        Me.LabelCorporation.TabIndex = 31
        Me.LabelCorporation.Text = "Corp"
        Me.LabelCorporation.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.Honeydew
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel2.Controls.Add(Me.GroupBox3)
        Me.Panel2.Controls.Add(Me.GroupBox2)
        Me.Panel2.Controls.Add(Me.GroupBox1)
        Me.Panel2.Location = New System.Drawing.Point(183, 9)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(536, 270)
        Me.Panel2.TabIndex = 5
        '
        'ButtonApplications
        '
        Me.ButtonApplications.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonApplications.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ButtonApplications.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ButtonApplications.Location = New System.Drawing.Point(180, 287)
        Me.ButtonApplications.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ButtonApplications.Name = "ButtonApplications"
        Me.ButtonApplications.Size = New System.Drawing.Size(107, 31)
        Me.ButtonApplications.TabIndex = 0
        Me.ButtonApplications.TabStop = False
        Me.ButtonApplications.UseVisualStyleBackColor = False
        Me.ButtonApplications.Visible = False
        '
        'ButtonLicense
        '
        Me.ButtonLicense.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonLicense.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ButtonLicense.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ButtonLicense.Location = New System.Drawing.Point(289, 287)
        Me.ButtonLicense.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ButtonLicense.Name = "ButtonLicense"
        Me.ButtonLicense.Size = New System.Drawing.Size(107, 31)
        Me.ButtonLicense.TabIndex = 0
        Me.ButtonLicense.TabStop = False
        Me.ButtonLicense.UseVisualStyleBackColor = False
        Me.ButtonLicense.Visible = False
        '
        'ButtonMyAccount
        '
        Me.ButtonMyAccount.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonMyAccount.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ButtonMyAccount.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ButtonMyAccount.Location = New System.Drawing.Point(399, 287)
        Me.ButtonMyAccount.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ButtonMyAccount.Name = "ButtonMyAccount"
        Me.ButtonMyAccount.Size = New System.Drawing.Size(107, 31)
        Me.ButtonMyAccount.TabIndex = 0
        Me.ButtonMyAccount.TabStop = False
        Me.ButtonMyAccount.UseVisualStyleBackColor = False
        Me.ButtonMyAccount.Visible = False
        '
        'ButtonHistory
        '
        Me.ButtonHistory.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonHistory.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ButtonHistory.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ButtonHistory.Location = New System.Drawing.Point(508, 287)
        Me.ButtonHistory.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ButtonHistory.Name = "ButtonHistory"
        Me.ButtonHistory.Size = New System.Drawing.Size(107, 31)
        Me.ButtonHistory.TabIndex = 0
        Me.ButtonHistory.TabStop = False
        Me.ButtonHistory.UseVisualStyleBackColor = False
        Me.ButtonHistory.Visible = False
        '
        'ButtonContact
        '
        Me.ButtonContact.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ButtonContact.Font = New System.Drawing.Font("Trebuchet MS", 8.0!)
        Me.ButtonContact.ForeColor = System.Drawing.Color.DarkSlateGray
        Me.ButtonContact.Location = New System.Drawing.Point(617, 287)
        Me.ButtonContact.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.ButtonContact.Name = "ButtonContact"
        Me.ButtonContact.Size = New System.Drawing.Size(107, 31)
        Me.ButtonContact.TabIndex = 0
        Me.ButtonContact.TabStop = False
        Me.ButtonContact.UseVisualStyleBackColor = False
        Me.ButtonContact.Visible = False
        '
        'PictureBoxLogo
        '
        Me.PictureBoxLogo.BackColor = System.Drawing.Color.Transparent
        Me.PictureBoxLogo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBoxLogo.Image = Global.PCAutoUpdate.My.Resources.Resources.MainLogo
        Me.PictureBoxLogo.InitialImage = CType(resources.GetObject("PictureBoxLogo.InitialImage"), System.Drawing.Image)
        Me.PictureBoxLogo.Location = New System.Drawing.Point(39, 127)
        Me.PictureBoxLogo.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.PictureBoxLogo.Name = "PictureBoxLogo"
        Me.PictureBoxLogo.Size = New System.Drawing.Size(112, 123)
        Me.PictureBoxLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBoxLogo.TabIndex = 8
        Me.PictureBoxLogo.TabStop = False
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.DarkGray
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(731, 324)
        Me.ControlBox = False
        Me.Controls.Add(Me.ButtonContact)
        Me.Controls.Add(Me.ButtonHistory)
        Me.Controls.Add(Me.ButtonMyAccount)
        Me.Controls.Add(Me.ButtonLicense)
        Me.Controls.Add(Me.ButtonApplications)
        Me.Controls.Add(Me.PictureBoxLogo)
        Me.Controls.Add(Me.LabelCorporation)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.LabelSystemName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(70, 40)
        Me.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormMain"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BlinkLicenseTimer As System.Windows.Forms.Timer
    Friend WithEvents NotifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents BalloonTipTimer As System.Windows.Forms.Timer
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents Transfer_Label As Label
    Friend WithEvents Transfer_ProgressBar As ProgressBar
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents ProgressBarLabel5 As Label
    Friend WithEvents ProgressBar5 As ProgressBar
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents ProgressBarLabel1 As Label
    Friend WithEvents ProgressBar2 As ProgressBar
    Friend WithEvents ProgressBarLabel4 As Label
    Friend WithEvents ProgressBarLabel2 As Label
    Friend WithEvents ProgressBar4 As ProgressBar
    Friend WithEvents ProgressBar3 As ProgressBar
    Friend WithEvents ProgressBarLabel3 As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents LabelSystemName As Label
    Friend WithEvents PictureBoxLogo As PictureBox
    Friend WithEvents LabelCorporation As Label
    Friend WithEvents Header_Version As Label
    Friend WithEvents Header_Contact As Label
    Friend WithEvents Header_License As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents ButtonApplications As Button
    Friend WithEvents ButtonLicense As Button
    Friend WithEvents ButtonMyAccount As Button
    Friend WithEvents ButtonHistory As Button
    Friend WithEvents ButtonContact As Button
End Class
