Partial Class frmCategory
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
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.tbxInformation = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.tbxName = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblTitle = New System.Windows.Forms.Label
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.inpMain = New Microsoft.WindowsCE.Forms.InputPanel
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(160, 160)
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(80, 160)
        Me.btnOK.Text = "OK"
        '
        'tbxInformation
        '
        Me.tbxInformation.Location = New System.Drawing.Point(80, 52)
        Me.tbxInformation.MaxLength = 255
        Me.tbxInformation.Multiline = True
        Me.tbxInformation.Size = New System.Drawing.Size(152, 104)
        Me.tbxInformation.Text = ""
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(0, 52)
        Me.Label2.Size = New System.Drawing.Size(80, 16)
        Me.Label2.Text = "Information:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'tbxName
        '
        Me.tbxName.Location = New System.Drawing.Point(80, 28)
        Me.tbxName.MaxLength = 30
        Me.tbxName.Size = New System.Drawing.Size(152, 22)
        Me.tbxName.Text = ""
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 32)
        Me.Label1.Size = New System.Drawing.Size(72, 14)
        Me.Label1.Text = "Name:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Black
        Me.Panel1.Location = New System.Drawing.Point(0, 20)
        Me.Panel1.Size = New System.Drawing.Size(240, 1)
        '
        'lblTitle
        '
        Me.lblTitle.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(156, Byte), Integer))
        Me.lblTitle.Location = New System.Drawing.Point(4, 4)
        Me.lblTitle.Size = New System.Drawing.Size(132, 20)
        Me.lblTitle.Text = " Category"
        '
        'frmCategory
        '
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.ControlBox = False
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.tbxInformation)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbxName)
        Me.Controls.Add(Me.Label1)
        Me.Menu = Me.mnuMain
        Me.Text = "frmCategory"

    End Sub
    Friend WithEvents tbxName As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents inpMain As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents tbxInformation As System.Windows.Forms.TextBox

End Class
