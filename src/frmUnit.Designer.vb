Partial Public Class frmUnit
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnBack As System.Windows.Forms.Button
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblPageTitle As System.Windows.Forms.Label
    Friend WithEvents lblPanelTitle As System.Windows.Forms.Label
    Friend WithEvents inpMain As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents mnuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditUndo As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditPaste As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditClear As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSelectAll As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditInsertUnit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditInsertSymbol As System.Windows.Forms.MenuItem
    Friend WithEvents pnlInsertFrame As System.Windows.Forms.Panel
    Friend WithEvents pnlInsert As System.Windows.Forms.Panel
    Friend WithEvents lvwInsertItems As System.Windows.Forms.ListView
    Friend WithEvents clhrName As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnInsertInsert As System.Windows.Forms.Button
    Friend WithEvents btnInsertCancel As System.Windows.Forms.Button
    Friend WithEvents pbxHelp As System.Windows.Forms.PictureBox
    Friend WithEvents cmuMain As System.Windows.Forms.ContextMenu
    Friend WithEvents cmuMainUndo As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents cmuMainCut As System.Windows.Forms.MenuItem
    Friend WithEvents cmuMainCopy As System.Windows.Forms.MenuItem
    Friend WithEvents cmuMainPaste As System.Windows.Forms.MenuItem
    Friend WithEvents cmuMainClear As System.Windows.Forms.MenuItem
    Friend WithEvents cmuMainSelectAll As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents cmuMainInsert As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.btnBack = New System.Windows.Forms.Button
        Me.btnNext = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblPageTitle = New System.Windows.Forms.Label
        Me.lblPanelTitle = New System.Windows.Forms.Label
        Me.inpMain = New Microsoft.WindowsCE.Forms.InputPanel
        Me.mnuMain = New System.Windows.Forms.MainMenu
        Me.mnuEdit = New System.Windows.Forms.MenuItem
        Me.mnuEditUndo = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.mnuEditCut = New System.Windows.Forms.MenuItem
        Me.mnuEditCopy = New System.Windows.Forms.MenuItem
        Me.mnuEditPaste = New System.Windows.Forms.MenuItem
        Me.mnuEditClear = New System.Windows.Forms.MenuItem
        Me.mnuEditSelectAll = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.mnuEditInsertUnit = New System.Windows.Forms.MenuItem
        Me.mnuEditInsertSymbol = New System.Windows.Forms.MenuItem
        Me.pnlInsertFrame = New System.Windows.Forms.Panel
        Me.lvwInsertItems = New System.Windows.Forms.ListView
        Me.clhrName = New System.Windows.Forms.ColumnHeader
        Me.btnInsertInsert = New System.Windows.Forms.Button
        Me.btnInsertCancel = New System.Windows.Forms.Button
        Me.pnlInsert = New System.Windows.Forms.Panel
        Me.cmuMain = New System.Windows.Forms.ContextMenu
        Me.cmuMainUndo = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.cmuMainCut = New System.Windows.Forms.MenuItem
        Me.cmuMainCopy = New System.Windows.Forms.MenuItem
        Me.cmuMainPaste = New System.Windows.Forms.MenuItem
        Me.cmuMainClear = New System.Windows.Forms.MenuItem
        Me.cmuMainSelectAll = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.cmuMainInsert = New System.Windows.Forms.MenuItem
        Me.pbxHelp = New System.Windows.Forms.PictureBox
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Black
        Me.Panel1.Location = New System.Drawing.Point(0, 24)
        Me.Panel1.Size = New System.Drawing.Size(240, 1)
        '
        'btnBack
        '
        Me.btnBack.Enabled = False
        Me.btnBack.Location = New System.Drawing.Point(100, 160)
        Me.btnBack.Size = New System.Drawing.Size(64, 20)
        Me.btnBack.Text = "< Back"
        '
        'btnNext
        '
        Me.btnNext.Location = New System.Drawing.Point(168, 160)
        Me.btnNext.Size = New System.Drawing.Size(64, 20)
        Me.btnNext.Text = "Next >"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(32, 160)
        Me.btnCancel.Size = New System.Drawing.Size(64, 20)
        Me.btnCancel.Text = "Cancel"
        '
        'lblPageTitle
        '
        Me.lblPageTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblPageTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(156, Byte), Integer))
        Me.lblPageTitle.Location = New System.Drawing.Point(4, 6)
        Me.lblPageTitle.Size = New System.Drawing.Size(172, 16)
        '
        'lblPanelTitle
        '
        Me.lblPanelTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblPanelTitle.Location = New System.Drawing.Point(4, 28)
        Me.lblPanelTitle.Size = New System.Drawing.Size(232, 16)
        '
        'mnuMain
        '
        Me.mnuMain.MenuItems.Add(Me.mnuEdit)
        '
        'mnuEdit
        '
        Me.mnuEdit.MenuItems.Add(Me.mnuEditUndo)
        Me.mnuEdit.MenuItems.Add(Me.MenuItem3)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditCut)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditCopy)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditPaste)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditClear)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditSelectAll)
        Me.mnuEdit.MenuItems.Add(Me.MenuItem10)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditInsertUnit)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditInsertSymbol)
        Me.mnuEdit.Text = "Edit"
        '
        'mnuEditUndo
        '
        Me.mnuEditUndo.Text = "Undo"
        '
        'MenuItem3
        '
        Me.MenuItem3.Text = "-"
        '
        'mnuEditCut
        '
        Me.mnuEditCut.Text = "Cut"
        '
        'mnuEditCopy
        '
        Me.mnuEditCopy.Text = "Copy"
        '
        'mnuEditPaste
        '
        Me.mnuEditPaste.Text = "Paste"
        '
        'mnuEditClear
        '
        Me.mnuEditClear.Text = "Clear"
        '
        'mnuEditSelectAll
        '
        Me.mnuEditSelectAll.Text = "Select All"
        '
        'MenuItem10
        '
        Me.MenuItem10.Text = "-"
        '
        'mnuEditInsertUnit
        '
        Me.mnuEditInsertUnit.Text = "Insert Unit…"
        '
        'mnuEditInsertSymbol
        '
        Me.mnuEditInsertSymbol.Text = "Insert Symbol…"
        '
        'pnlInsertFrame
        '
        Me.pnlInsertFrame.BackColor = System.Drawing.Color.White
        Me.pnlInsertFrame.Controls.Add(Me.lvwInsertItems)
        Me.pnlInsertFrame.Controls.Add(Me.btnInsertInsert)
        Me.pnlInsertFrame.Controls.Add(Me.btnInsertCancel)
        Me.pnlInsertFrame.Location = New System.Drawing.Point(2, 2)
        Me.pnlInsertFrame.Size = New System.Drawing.Size(188, 120)
        '
        'lvwInsertItems
        '
        Me.lvwInsertItems.Columns.Add(Me.clhrName)
        Me.lvwInsertItems.FullRowSelect = True
        Me.lvwInsertItems.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lvwInsertItems.Location = New System.Drawing.Point(4, 4)
        Me.lvwInsertItems.Size = New System.Drawing.Size(180, 88)
        Me.lvwInsertItems.View = System.Windows.Forms.View.Details
        '
        'clhrName
        '
        Me.clhrName.Text = "ColumnHeader"
        Me.clhrName.Width = 162
        '
        'btnInsertInsert
        '
        Me.btnInsertInsert.Location = New System.Drawing.Point(36, 96)
        Me.btnInsertInsert.Text = "Insert"
        '
        'btnInsertCancel
        '
        Me.btnInsertCancel.Location = New System.Drawing.Point(112, 96)
        Me.btnInsertCancel.Text = "Cancel"
        '
        'pnlInsert
        '
        Me.pnlInsert.BackColor = System.Drawing.Color.Black
        Me.pnlInsert.Controls.Add(Me.pnlInsertFrame)
        Me.pnlInsert.Location = New System.Drawing.Point(20, 56)
        Me.pnlInsert.Size = New System.Drawing.Size(192, 124)
        Me.pnlInsert.Visible = False
        '
        'cmuMain
        '
        Me.cmuMain.MenuItems.Add(Me.cmuMainUndo)
        Me.cmuMain.MenuItems.Add(Me.MenuItem2)
        Me.cmuMain.MenuItems.Add(Me.cmuMainCut)
        Me.cmuMain.MenuItems.Add(Me.cmuMainCopy)
        Me.cmuMain.MenuItems.Add(Me.cmuMainPaste)
        Me.cmuMain.MenuItems.Add(Me.cmuMainClear)
        Me.cmuMain.MenuItems.Add(Me.cmuMainSelectAll)
        Me.cmuMain.MenuItems.Add(Me.MenuItem7)
        Me.cmuMain.MenuItems.Add(Me.cmuMainInsert)
        '
        'cmuMainUndo
        '
        Me.cmuMainUndo.Text = "Undo"
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "-"
        '
        'cmuMainCut
        '
        Me.cmuMainCut.Text = "Cut"
        '
        'cmuMainCopy
        '
        Me.cmuMainCopy.Text = "Copy"
        '
        'cmuMainPaste
        '
        Me.cmuMainPaste.Text = "Paste"
        '
        'cmuMainClear
        '
        Me.cmuMainClear.Text = "Clear"
        '
        'cmuMainSelectAll
        '
        Me.cmuMainSelectAll.Text = "Select All"
        '
        'MenuItem7
        '
        Me.MenuItem7.Text = "-"
        '
        'cmuMainInsert
        '
        Me.cmuMainInsert.Text = "Insert "
        '
        'pbxHelp
        '
        Me.pbxHelp.Location = New System.Drawing.Point(220, 4)
        Me.pbxHelp.Size = New System.Drawing.Size(16, 16)
        '
        'frmUnit
        '
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(225, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.ControlBox = False
        Me.Controls.Add(Me.pbxHelp)
        Me.Controls.Add(Me.pnlInsert)
        Me.Controls.Add(Me.lblPanelTitle)
        Me.Controls.Add(Me.lblPageTitle)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.btnBack)
        Me.Controls.Add(Me.Panel1)
        Me.Menu = Me.mnuMain
        Me.Text = "frmUnit"

    End Sub

End Class
