Partial Class frmNag
    Inherits System.Windows.Forms.Form

    Friend WithEvents btnCode As System.Windows.Forms.Button
    Friend WithEvents btnPlay As System.Windows.Forms.Button
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents inpMain As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents lblNag As System.Windows.Forms.Label
    Friend WithEvents pbxIcon As System.Windows.Forms.PictureBox

    'Form overrides dispose to clean up the component list.
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)

    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblNag = New System.Windows.Forms.Label()
        Me.btnCode = New System.Windows.Forms.Button()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.inpMain = New Microsoft.WindowsCE.Forms.InputPanel()
        Me.mnuMain = New System.Windows.Forms.MainMenu()
        Me.pbxIcon = New System.Windows.Forms.PictureBox()
        '
        'lblNag
        '
        Me.lblNag.Location = New System.Drawing.Point(48, 12)
        Me.lblNag.Size = New System.Drawing.Size(184, 220)
        '
        'btnCode
        '
        Me.btnCode.Location = New System.Drawing.Point(44, 240)
        Me.btnCode.Size = New System.Drawing.Size(60, 20)
        Me.btnCode.Text = "Code…"
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(108, 240)
        Me.btnHelp.Size = New System.Drawing.Size(60, 20)
        Me.btnHelp.Text = "Help"
        '
        'btnPlay
        '
        Me.btnPlay.Location = New System.Drawing.Point(172, 240)
        Me.btnPlay.Size = New System.Drawing.Size(60, 20)
        Me.btnPlay.Text = "OK"
        '
        'pbxIcon
        '
        Me.pbxIcon.Location = New System.Drawing.Point(8, 12)
        Me.pbxIcon.Size = New System.Drawing.Size(32, 32)
        '
        'frmNag
        '
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.ControlBox = False
        Me.Controls.Add(Me.pbxIcon)
        Me.Controls.Add(Me.btnPlay)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnCode)
        Me.Controls.Add(Me.lblNag)
        Me.Menu = Me.mnuMain

    End Sub

End Class
