Partial Class frmAbout
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Clean up any resources being used.
	''' </summary>
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.lblEmail = New System.Windows.Forms.Label
		Me.lblWebsite = New System.Windows.Forms.Label
		Me.lblStatus = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.pbxIcon = New System.Windows.Forms.PictureBox
		Me.lblTitle = New System.Windows.Forms.Label
		Me.mnuMain = New System.Windows.Forms.MainMenu
		Me.inpMain = New Microsoft.WindowsCE.Forms.InputPanel
		Me.Label2 = New System.Windows.Forms.Label
		'
		'lblEmail
		'
		Me.lblEmail.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
		Me.lblEmail.Location = New System.Drawing.Point(44, 192)
		Me.lblEmail.Size = New System.Drawing.Size(68, 16)
		Me.lblEmail.Text = "E-mail:"
		'
		'lblWebsite
		'
		Me.lblWebsite.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
		Me.lblWebsite.Location = New System.Drawing.Point(44, 152)
		Me.lblWebsite.Size = New System.Drawing.Size(68, 16)
		Me.lblWebsite.Text = "Web site:"
		'
		'lblStatus
		'
		Me.lblStatus.Location = New System.Drawing.Point(44, 36)
		Me.lblStatus.Size = New System.Drawing.Size(184, 16)
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(44, 60)
		Me.Label1.Size = New System.Drawing.Size(184, 20)
		Me.Label1.Text = "Copyright © 2004 JalleDex"
		'
		'pbxIcon
		'
		Me.pbxIcon.Location = New System.Drawing.Point(8, 20)
		Me.pbxIcon.Size = New System.Drawing.Size(32, 32)
		'
		'lblTitle
		'
		Me.lblTitle.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
		Me.lblTitle.Location = New System.Drawing.Point(44, 20)
		Me.lblTitle.Size = New System.Drawing.Size(184, 16)
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(44, 92)
		Me.Label2.Size = New System.Drawing.Size(184, 48)
		Me.Label2.Text = "Visit our Web site to download free categories to import into CALConvert."
		'
		'frmAbout
		'
		Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.lblTitle)
		Me.Controls.Add(Me.lblEmail)
		Me.Controls.Add(Me.lblWebsite)
		Me.Controls.Add(Me.lblStatus)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.pbxIcon)
		Me.Menu = Me.mnuMain
		Me.Text = "frmAbout"

	End Sub

	Friend WithEvents lblTitle As System.Windows.Forms.Label
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents lblEmail As System.Windows.Forms.Label
	Friend WithEvents pbxIcon As System.Windows.Forms.PictureBox
	Friend WithEvents lblStatus As System.Windows.Forms.Label
	Friend WithEvents lblWebsite As System.Windows.Forms.Label
	Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents inpMain As Microsoft.WindowsCE.Forms.InputPanel
End Class
