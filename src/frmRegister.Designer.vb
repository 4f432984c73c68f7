Partial Class frmRegister
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents inpMain As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents btnRegister As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbxRegCode As System.Windows.Forms.TextBox
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents pnlLine As System.Windows.Forms.Panel
    Friend WithEvents cmuRegCode As System.Windows.Forms.ContextMenu
    Friend WithEvents cmuRegCodeUndo As System.Windows.Forms.MenuItem
    Friend WithEvents cmuTemplateLine1 As System.Windows.Forms.MenuItem
    Friend WithEvents cmuRegCodeCut As System.Windows.Forms.MenuItem
    Friend WithEvents cmuRegCodeCopy As System.Windows.Forms.MenuItem
    Friend WithEvents cmuRegCodePaste As System.Windows.Forms.MenuItem
    Friend WithEvents cmuRegCodeClear As System.Windows.Forms.MenuItem
    Friend WithEvents cmuTemplateLine2 As System.Windows.Forms.MenuItem
    Friend WithEvents cmuRegCodeSelectAll As System.Windows.Forms.MenuItem

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.pnlLine = New System.Windows.Forms.Panel
        Me.lblTitle = New System.Windows.Forms.Label
        Me.tbxRegCode = New System.Windows.Forms.TextBox
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.inpMain = New Microsoft.WindowsCE.Forms.InputPanel
        Me.btnRegister = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.lblInfo = New System.Windows.Forms.Label
        Me.btnHelp = New System.Windows.Forms.Button
        Me.cmuRegCode = New System.Windows.Forms.ContextMenu
        Me.cmuRegCodeUndo = New System.Windows.Forms.MenuItem
        Me.cmuTemplateLine1 = New System.Windows.Forms.MenuItem
        Me.cmuRegCodeCut = New System.Windows.Forms.MenuItem
        Me.cmuRegCodeCopy = New System.Windows.Forms.MenuItem
        Me.cmuRegCodePaste = New System.Windows.Forms.MenuItem
        Me.cmuRegCodeClear = New System.Windows.Forms.MenuItem
        Me.cmuTemplateLine2 = New System.Windows.Forms.MenuItem
        Me.cmuRegCodeSelectAll = New System.Windows.Forms.MenuItem
        Me.pnlLine.BackColor = System.Drawing.Color.Black
        Me.pnlLine.Location = New System.Drawing.Point(0, 24)
        Me.pnlLine.Size = New System.Drawing.Size(240, 1)
        Me.lblTitle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(156, Byte), Integer))
        Me.lblTitle.Location = New System.Drawing.Point(8, 4)
        Me.lblTitle.Size = New System.Drawing.Size(208, 16)
        Me.lblTitle.Text = "Register Mobile Crossword"
        Me.tbxRegCode.Location = New System.Drawing.Point(8, 52)
        Me.tbxRegCode.MaxLength = 30
        Me.tbxRegCode.Size = New System.Drawing.Size(224, 22)
        Me.tbxRegCode.Text = ""
        Me.btnRegister.Location = New System.Drawing.Point(172, 160)
        Me.btnRegister.Size = New System.Drawing.Size(60, 20)
        Me.btnRegister.Text = "Register"
        Me.btnCancel.Location = New System.Drawing.Point(36, 160)
        Me.btnCancel.Size = New System.Drawing.Size(60, 20)
        Me.btnCancel.Text = "Cancel"
        Me.Label2.Location = New System.Drawing.Point(8, 36)
        Me.Label2.Size = New System.Drawing.Size(116, 16)
        Me.Label2.Text = "Registration code:"
        Me.lblInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular)
        Me.lblInfo.Location = New System.Drawing.Point(8, 80)
        Me.lblInfo.Size = New System.Drawing.Size(224, 64)
        Me.lblInfo.Text = "You will need to purchase CALConvert to obtain a registration code. Tap Help but" & _
            "ton for more information."
        Me.btnHelp.Location = New System.Drawing.Point(104, 160)
        Me.btnHelp.Size = New System.Drawing.Size(60, 20)
        Me.btnHelp.Text = "Help"
        Me.cmuRegCode.MenuItems.Add(Me.cmuRegCodeUndo)
        Me.cmuRegCode.MenuItems.Add(Me.cmuTemplateLine1)
        Me.cmuRegCode.MenuItems.Add(Me.cmuRegCodeCut)
        Me.cmuRegCode.MenuItems.Add(Me.cmuRegCodeCopy)
        Me.cmuRegCode.MenuItems.Add(Me.cmuRegCodePaste)
        Me.cmuRegCode.MenuItems.Add(Me.cmuRegCodeClear)
        Me.cmuRegCode.MenuItems.Add(Me.cmuTemplateLine2)
        Me.cmuRegCode.MenuItems.Add(Me.cmuRegCodeSelectAll)
        Me.cmuRegCodeUndo.Text = "Undo"
        Me.cmuTemplateLine1.Text = "-"
        Me.cmuRegCodeCut.Text = "Cut"
        Me.cmuRegCodeCopy.Text = "Copy"
        Me.cmuRegCodePaste.Text = "Paste"
        Me.cmuRegCodeClear.Text = "Clear"
        Me.cmuTemplateLine2.Text = "-"
        Me.cmuRegCodeSelectAll.Text = "Select All"
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.ControlBox = False
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnRegister)
        Me.Controls.Add(Me.tbxRegCode)
        Me.Controls.Add(Me.pnlLine)
        Me.Controls.Add(Me.lblTitle)
        Me.Menu = Me.mnuMain
        Me.Text = "frmRegister"

    End Sub

End Class
