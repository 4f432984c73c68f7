Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents inpMain As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents mmuMain As System.Windows.Forms.MainMenu
    Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItems As System.Windows.Forms.MenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCut As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCopy As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditPaste As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditClear As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditClearMemories As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditSelectAll As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditCopyResult As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsOptions As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsHelp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuToolsAbout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItemsNewUnit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItemsEditUnit As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItemsCategoryInformation As System.Windows.Forms.MenuItem
    Friend WithEvents tbrMain As System.Windows.Forms.ToolBar
    Friend WithEvents tbbCopy As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbMemoryOut As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbMemoryIn As System.Windows.Forms.ToolBarButton
    Friend WithEvents mnuItemsCategory As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItemsCategoryDelete As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItemsCategoryEdit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItemsCategoryNew As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItemsCategoryImport As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItemsCategoryExport As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
    Friend WithEvents cmuDisplay As System.Windows.Forms.ContextMenu
    Friend WithEvents cmuDisplayCut As System.Windows.Forms.MenuItem
    Friend WithEvents cmuDisplayCopy As System.Windows.Forms.MenuItem
    Friend WithEvents cmuDisplayPaste As System.Windows.Forms.MenuItem
    Friend WithEvents cmuDisplayClear As System.Windows.Forms.MenuItem
    Friend WithEvents cmuDisplaySelectAll As System.Windows.Forms.MenuItem
    Friend WithEvents cmuUnits As System.Windows.Forms.ContextMenu
    Friend WithEvents cmuUnitsDelete As System.Windows.Forms.MenuItem
    Friend WithEvents cmuUnitsEdit As System.Windows.Forms.MenuItem
    Friend WithEvents cmuUnitsNew As System.Windows.Forms.MenuItem
    Friend WithEvents mnuItemsDeleteUnit As System.Windows.Forms.MenuItem
    Friend WithEvents clhrToken As System.Windows.Forms.ColumnHeader
    Friend WithEvents clhrShortCut As System.Windows.Forms.ColumnHeader
    Friend WithEvents tbbShortCutList As System.Windows.Forms.ToolBarButton
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents cmuUnitsCopyValue As System.Windows.Forms.MenuItem

    Private Sub InitializeComponent()
        Me.mmuMain = New System.Windows.Forms.MainMenu
        Me.mnuEdit = New System.Windows.Forms.MenuItem
        Me.mnuEditCut = New System.Windows.Forms.MenuItem
        Me.mnuEditCopy = New System.Windows.Forms.MenuItem
        Me.mnuEditPaste = New System.Windows.Forms.MenuItem
        Me.mnuEditClear = New System.Windows.Forms.MenuItem
        Me.mnuEditClearMemories = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.mnuEditSelectAll = New System.Windows.Forms.MenuItem
        Me.mnuEditCopyResult = New System.Windows.Forms.MenuItem
        Me.mnuItems = New System.Windows.Forms.MenuItem
        Me.mnuItemsNewUnit = New System.Windows.Forms.MenuItem
        Me.mnuItemsEditUnit = New System.Windows.Forms.MenuItem
        Me.mnuItemsDeleteUnit = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.mnuItemsCategoryInformation = New System.Windows.Forms.MenuItem
        Me.mnuItemsCategory = New System.Windows.Forms.MenuItem
        Me.mnuItemsCategoryNew = New System.Windows.Forms.MenuItem
        Me.mnuItemsCategoryEdit = New System.Windows.Forms.MenuItem
        Me.mnuItemsCategoryDelete = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuItemsCategoryImport = New System.Windows.Forms.MenuItem
        Me.mnuItemsCategoryExport = New System.Windows.Forms.MenuItem
        Me.mnuTools = New System.Windows.Forms.MenuItem
        Me.mnuToolsOptions = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.mnuToolsAbout = New System.Windows.Forms.MenuItem
        Me.mnuToolsHelp = New System.Windows.Forms.MenuItem
        Me.inpMain = New Microsoft.WindowsCE.Forms.InputPanel
        Me.tbrMain = New System.Windows.Forms.ToolBar
        Me.tbbCopy = New System.Windows.Forms.ToolBarButton
        Me.tbbMemoryIn = New System.Windows.Forms.ToolBarButton
        Me.tbbMemoryOut = New System.Windows.Forms.ToolBarButton
        Me.tbbShortCutList = New System.Windows.Forms.ToolBarButton
        Me.cmuDisplay = New System.Windows.Forms.ContextMenu
        Me.cmuDisplayCut = New System.Windows.Forms.MenuItem
        Me.cmuDisplayCopy = New System.Windows.Forms.MenuItem
        Me.cmuDisplayPaste = New System.Windows.Forms.MenuItem
        Me.cmuDisplayClear = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.cmuDisplaySelectAll = New System.Windows.Forms.MenuItem
        Me.cmuUnits = New System.Windows.Forms.ContextMenu
        Me.cmuUnitsCopyValue = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.cmuUnitsNew = New System.Windows.Forms.MenuItem
        Me.cmuUnitsEdit = New System.Windows.Forms.MenuItem
        Me.cmuUnitsDelete = New System.Windows.Forms.MenuItem
        '
        'mmuMain
        '
        Me.mmuMain.MenuItems.Add(Me.mnuEdit)
        Me.mmuMain.MenuItems.Add(Me.mnuItems)
        Me.mmuMain.MenuItems.Add(Me.mnuTools)
        '
        'mnuEdit
        '
        Me.mnuEdit.MenuItems.Add(Me.mnuEditCut)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditCopy)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditPaste)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditClear)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditClearMemories)
        Me.mnuEdit.MenuItems.Add(Me.MenuItem7)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditSelectAll)
        Me.mnuEdit.MenuItems.Add(Me.mnuEditCopyResult)
        Me.mnuEdit.Text = "Edit"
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
        'mnuEditClearMemories
        '
        Me.mnuEditClearMemories.Text = "Clear Memories"
        '
        'MenuItem7
        '
        Me.MenuItem7.Text = "-"
        '
        'mnuEditSelectAll
        '
        Me.mnuEditSelectAll.Text = "Select All"
        '
        'mnuEditCopyResult
        '
        Me.mnuEditCopyResult.Text = "Copy Result"
        '
        'mnuItems
        '
        Me.mnuItems.Enabled = False
        Me.mnuItems.MenuItems.Add(Me.mnuItemsNewUnit)
        Me.mnuItems.MenuItems.Add(Me.mnuItemsEditUnit)
        Me.mnuItems.MenuItems.Add(Me.mnuItemsDeleteUnit)
        Me.mnuItems.MenuItems.Add(Me.MenuItem6)
        Me.mnuItems.MenuItems.Add(Me.mnuItemsCategoryInformation)
        Me.mnuItems.MenuItems.Add(Me.mnuItemsCategory)
        Me.mnuItems.Text = "Items"
        '
        'mnuItemsNewUnit
        '
        Me.mnuItemsNewUnit.Text = "New Unit…"
        '
        'mnuItemsEditUnit
        '
        Me.mnuItemsEditUnit.Text = "Edit Unit…"
        '
        'mnuItemsDeleteUnit
        '
        Me.mnuItemsDeleteUnit.Text = "Delete Unit"
        '
        'MenuItem6
        '
        Me.MenuItem6.Text = "-"
        '
        'mnuItemsCategoryInformation
        '
        Me.mnuItemsCategoryInformation.Text = "Category Information…"
        '
        'mnuItemsCategory
        '
        Me.mnuItemsCategory.MenuItems.Add(Me.mnuItemsCategoryNew)
        Me.mnuItemsCategory.MenuItems.Add(Me.mnuItemsCategoryEdit)
        Me.mnuItemsCategory.MenuItems.Add(Me.mnuItemsCategoryDelete)
        Me.mnuItemsCategory.MenuItems.Add(Me.MenuItem1)
        Me.mnuItemsCategory.MenuItems.Add(Me.mnuItemsCategoryImport)
        Me.mnuItemsCategory.MenuItems.Add(Me.mnuItemsCategoryExport)
        Me.mnuItemsCategory.Text = "Category"
        '
        'mnuItemsCategoryNew
        '
        Me.mnuItemsCategoryNew.Text = "New Category…"
        '
        'mnuItemsCategoryEdit
        '
        Me.mnuItemsCategoryEdit.Text = "Edit Category…"
        '
        'mnuItemsCategoryDelete
        '
        Me.mnuItemsCategoryDelete.Text = "Delete Category"
        '
        'MenuItem1
        '
        Me.MenuItem1.Text = "-"
        '
        'mnuItemsCategoryImport
        '
        Me.mnuItemsCategoryImport.Text = "Import Category…"
        '
        'mnuItemsCategoryExport
        '
        Me.mnuItemsCategoryExport.Text = "Export Category…"
        '
        'mnuTools
        '
        Me.mnuTools.MenuItems.Add(Me.mnuToolsOptions)
        Me.mnuTools.MenuItems.Add(Me.MenuItem3)
        Me.mnuTools.MenuItems.Add(Me.mnuToolsAbout)
        Me.mnuTools.MenuItems.Add(Me.mnuToolsHelp)
        Me.mnuTools.Text = "Tools"
        '
        'mnuToolsOptions
        '
        Me.mnuToolsOptions.Text = "Options…"
        '
        'MenuItem3
        '
        Me.MenuItem3.Text = "-"
        '
        'mnuToolsAbout
        '
        Me.mnuToolsAbout.Text = "About CALConvert"
        '
        'mnuToolsHelp
        '
        Me.mnuToolsHelp.Text = "Help…"
        '
        'tbrMain
        '
        Me.tbrMain.Buttons.Add(Me.tbbCopy)
        Me.tbrMain.Buttons.Add(Me.tbbMemoryIn)
        Me.tbrMain.Buttons.Add(Me.tbbMemoryOut)
        Me.tbrMain.Buttons.Add(Me.tbbShortCutList)
        '
        'tbbCopy
        '
        Me.tbbCopy.Enabled = False
        '
        'tbbMemoryIn
        '
        Me.tbbMemoryIn.Enabled = False
        '
        'tbbShortCutList
        '
        Me.tbbShortCutList.ImageIndex = 3
        '
        'cmuDisplay
        '
        Me.cmuDisplay.MenuItems.Add(Me.cmuDisplayCut)
        Me.cmuDisplay.MenuItems.Add(Me.cmuDisplayCopy)
        Me.cmuDisplay.MenuItems.Add(Me.cmuDisplayPaste)
        Me.cmuDisplay.MenuItems.Add(Me.cmuDisplayClear)
        Me.cmuDisplay.MenuItems.Add(Me.MenuItem13)
        Me.cmuDisplay.MenuItems.Add(Me.cmuDisplaySelectAll)
        '
        'cmuDisplayCut
        '
        Me.cmuDisplayCut.Text = "Cut"
        '
        'cmuDisplayCopy
        '
        Me.cmuDisplayCopy.Text = "Copy"
        '
        'cmuDisplayPaste
        '
        Me.cmuDisplayPaste.Text = "Paste"
        '
        'cmuDisplayClear
        '
        Me.cmuDisplayClear.Text = "Clear"
        '
        'MenuItem13
        '
        Me.MenuItem13.Text = "-"
        '
        'cmuDisplaySelectAll
        '
        Me.cmuDisplaySelectAll.Text = "Select All"
        '
        'cmuUnits
        '
        Me.cmuUnits.MenuItems.Add(Me.cmuUnitsCopyValue)
        Me.cmuUnits.MenuItems.Add(Me.MenuItem2)
        Me.cmuUnits.MenuItems.Add(Me.cmuUnitsNew)
        Me.cmuUnits.MenuItems.Add(Me.cmuUnitsEdit)
        Me.cmuUnits.MenuItems.Add(Me.cmuUnitsDelete)
        '
        'cmuUnitsCopyValue
        '
        Me.cmuUnitsCopyValue.Text = "Copy Value"
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "-"
        '
        'cmuUnitsNew
        '
        Me.cmuUnitsNew.Text = "New Unit…"
        '
        'cmuUnitsEdit
        '
        Me.cmuUnitsEdit.Text = "Edit Unit…"
        '
        'cmuUnitsDelete
        '
        Me.cmuUnitsDelete.Text = "Delete Unit"
        '
        'frmMain
        '
        Me.BackColor = System.Drawing.Color.FromArgb(225, 225, 210)
        Me.Controls.Add(Me.tbrMain)
        Me.Menu = Me.mmuMain
        Me.Text = "CALConvert"

    End Sub

End Class
