Partial Class frmOptions
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents inpMain As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents tbxFilename As System.Windows.Forms.TextBox
    Friend WithEvents lblDecimalPlaces As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents nudDecimalPlaces As System.Windows.Forms.NumericUpDown
    Friend WithEvents cbxNumberFormat As System.Windows.Forms.ComboBox
    Friend WithEvents cbxAngleFormat As System.Windows.Forms.ComboBox
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents lblLayout As System.Windows.Forms.Label
    Friend WithEvents ckbUseLayoutFile As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblTitle = New System.Windows.Forms.Label
        Me.tbxFilename = New System.Windows.Forms.TextBox
        Me.btnOpen = New System.Windows.Forms.Button
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.inpMain = New Microsoft.WindowsCE.Forms.InputPanel
        Me.Label3 = New System.Windows.Forms.Label
        Me.lblDecimalPlaces = New System.Windows.Forms.Label
        Me.btnReset = New System.Windows.Forms.Button
        Me.nudDecimalPlaces = New System.Windows.Forms.NumericUpDown
        Me.cbxNumberFormat = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cbxAngleFormat = New System.Windows.Forms.ComboBox
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.Label6 = New System.Windows.Forms.Label
        Me.ckbUseLayoutFile = New System.Windows.Forms.CheckBox
        Me.lblLayout = New System.Windows.Forms.Label
        Me.Panel1.BackColor = System.Drawing.Color.Black
        Me.Panel1.Location = New System.Drawing.Point(0, 24)
        Me.Panel1.Size = New System.Drawing.Size(240, 1)
        Me.lblTitle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(156, Byte), Integer))
        Me.lblTitle.Location = New System.Drawing.Point(4, 6)
        Me.lblTitle.Size = New System.Drawing.Size(132, 20)
        Me.lblTitle.Text = "Options"
        Me.tbxFilename.Enabled = False
        Me.tbxFilename.Location = New System.Drawing.Point(24, 68)
        Me.tbxFilename.Size = New System.Drawing.Size(180, 22)
        Me.tbxFilename.Text = ""
        Me.btnOpen.Enabled = False
        Me.btnOpen.Location = New System.Drawing.Point(204, 68)
        Me.btnOpen.Size = New System.Drawing.Size(28, 22)
        Me.btnOpen.Text = "..."
        Me.Label3.Location = New System.Drawing.Point(4, 100)
        Me.Label3.Size = New System.Drawing.Size(100, 16)
        Me.Label3.Text = "Number format:"
        Me.lblDecimalPlaces.Location = New System.Drawing.Point(4, 120)
        Me.lblDecimalPlaces.Size = New System.Drawing.Size(92, 16)
        Me.lblDecimalPlaces.Text = "Decimal places:"
        Me.btnReset.Location = New System.Drawing.Point(168, 216)
        Me.btnReset.Size = New System.Drawing.Size(64, 20)
        Me.btnReset.Text = "Reset"
        Me.nudDecimalPlaces.Location = New System.Drawing.Point(108, 120)
        Me.nudDecimalPlaces.Size = New System.Drawing.Size(56, 20)
        Me.cbxNumberFormat.Items.Add("Normal")
        Me.cbxNumberFormat.Items.Add("Fixed")
        Me.cbxNumberFormat.Items.Add("Scientific")
        Me.cbxNumberFormat.Location = New System.Drawing.Point(108, 96)
        Me.cbxNumberFormat.Size = New System.Drawing.Size(92, 22)
        Me.Label2.Location = New System.Drawing.Point(4, 148)
        Me.Label2.Size = New System.Drawing.Size(92, 16)
        Me.Label2.Text = "Angle format:"
        Me.cbxAngleFormat.Items.Add("Degree")
        Me.cbxAngleFormat.Items.Add("Radian")
        Me.cbxAngleFormat.Items.Add("Gradients")
        Me.cbxAngleFormat.Location = New System.Drawing.Point(108, 144)
        Me.cbxAngleFormat.Size = New System.Drawing.Size(92, 22)
        Me.Panel2.BackColor = System.Drawing.Color.Black
        Me.Panel2.Location = New System.Drawing.Point(0, 172)
        Me.Panel2.Size = New System.Drawing.Size(240, 1)
        Me.Label6.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular)
        Me.Label6.Location = New System.Drawing.Point(4, 180)
        Me.Label6.Size = New System.Drawing.Size(228, 32)
        Me.Label6.Text = "Tap Reset button if you want to restore default categories."
        Me.ckbUseLayoutFile.Location = New System.Drawing.Point(8, 32)
        Me.ckbUseLayoutFile.Size = New System.Drawing.Size(164, 16)
        Me.ckbUseLayoutFile.Text = "Load layout from file"
        Me.lblLayout.Enabled = False
        Me.lblLayout.Location = New System.Drawing.Point(24, 52)
        Me.lblLayout.Size = New System.Drawing.Size(100, 16)
        Me.lblLayout.Text = "Layout file name:"
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.Controls.Add(Me.lblLayout)
        Me.Controls.Add(Me.ckbUseLayoutFile)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.cbxAngleFormat)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cbxNumberFormat)
        Me.Controls.Add(Me.nudDecimalPlaces)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.lblDecimalPlaces)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnOpen)
        Me.Controls.Add(Me.tbxFilename)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblTitle)
        Me.Menu = Me.mnuMain

    End Sub

#End Region

End Class
