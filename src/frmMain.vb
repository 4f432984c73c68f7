Imports System.Threading
Imports System.IO
Imports System.Reflection.Assembly

Public Class frmMain

#Region " Private Structures "

    ''' <summary>
    ''' Tracks the owner-drawn button under the stylus from mouse down to mouse up.
    ''' </summary>
    Private Structure CLICK_STATE
        Private m_btnButton As CALConvert.Button
        Private m_bolClicked As Boolean
        Private m_bolWithinBounds As Boolean

        Public Property Button() As CALConvert.Button
            Get
                Return m_btnButton
            End Get
            Set(ByVal Value As CALConvert.Button)
                m_btnButton = Value
            End Set
        End Property

        Public Property Clicked() As Boolean
            Get
                Return m_bolClicked
            End Get
            Set(ByVal Value As Boolean)
                m_bolClicked = Value
                ' A new press always starts inside the bounds, and clearing Clicked also clears
                ' WithinBounds.
                m_bolWithinBounds = m_bolClicked
            End Set
        End Property

        Public Property WithinBounds() As Boolean
            Get
                Return m_bolWithinBounds
            End Get
            Set(ByVal Value As Boolean)
                m_bolWithinBounds = Value
            End Set
        End Property
    End Structure

#End Region

#Region " Private Constants "

    ''' <summary>
    ''' Interval in milliseconds for refreshing date-formula units.
    ''' </summary>
    Const TIMEOUT As Integer = 60000                    ' 60 second

    ' Name of text file containing basic 4 function definitions
    Const _4F_DEF_FILE As String = "Basic 4 Function.txt"

#End Region

#Region " Public Shared Constants "

    ''' <summary>
    ''' Flat list of pairs: the text inserted for a function, then its shortcut letter, with ""
    ''' meaning no shortcut. The length must stay even because InitializeOwnerDraw reads index + 1.
    ''' Letters must be unique, since HybridDictionary.Add throws on a duplicate key. A "(" in the
    ''' text puts the cursor just after it, so "Abs()" leaves the cursor between the parentheses.
    ''' </summary>
    Public Shared ReadOnly FUNTIONS() As String = {"Abs()", "", "ACos()", "V", "ASin()", "Y", "ATan()", "Z", _
            "And ", "B", "Ans ", "A", "Cos()", "C", "CosH()", "", "Deg()", "", "Date ", "", "DateSerial(,,)", "D", _
            "Day ", "", "Day()", "", "e ", "", "Exp()", "E", "Fact()", "", "Frac()", "F", "Hour ", "", "Hour()", "H", _
            "Int()", "I", "Ln()", "", "Log()", "L", "Minute ", "", "Minute()", "M", "Month ", "", "Month()", "J", _
            "Now ", "N", "Or ", "O", "Pi ", "P", "Rad()", "", "Rnd ", "R", "Round()", "Q", "Second ", "", "Second()", "U", _
            "Sign()", "", "Sin()", "S", "SinH()", "", "Sqrt()", "", "Tan()", "T", "TanH()", "", "Time ", "K", _
            "TimeSerial(,,)", "G", "Week(,,)", "W", "Xor()", "X", "Year ", "", "Year()", ""}

#End Region

#Region " Private Variables "

    ' Set while the memory menu is shown to store the result into a memory
    Dim m_bolMemoryIn As Boolean = False

    ' Holds historic results that can be retrieved with the arrow keys
    Dim m_resultsHistory As New ResultsHistory

    ' The display textbox
    Private WithEvents m_tbxDisplay As New System.Windows.Forms.TextBox
    ' The unit display
    Private WithEvents m_lvwUnits As New ListViewWithHeaderSortSelecter
    ' The unit display category box
    Private WithEvents m_cbxCategories As New System.Windows.Forms.ComboBox
    ' Information bar control
    Private WithEvents m_infoBar As New InfoBar
    ' Unit Display Timer
    Private WithEvents m_tmrDateFormula As New System.Windows.Forms.Timer

    ' Holds a reference to the categorys that contain the units
    ' and information in the program
    Dim m_categories As New Categories

    ' We are going to draw all background objects onto a bitmap, 
    ' when we paint we will simply draw this bitmap onto Me
    Dim m_bmpBackground As Drawing.Bitmap

    ' Hold the reference to the buttons
    Dim m_buttons As ButtonCollection

    Dim m_functionShortCuts As New System.Collections.Specialized.HybridDictionary(26)

    ' Holds information about the current button being pressed
    Dim m_clickState As CLICK_STATE

    Dim m_imlToolbar As System.Windows.Forms.ImageList

    Dim m_ofdImport As System.Windows.Forms.OpenFileDialog
    Dim m_sfdExport As System.Windows.Forms.SaveFileDialog

    Dim m_calc As Calc

    ' Used for activate and deactivate, holds if the unit timer was running at deactivation
    Dim m_bolTimerEnabled As Boolean = False

    Private WithEvents m_keyFilter As KeyFilter
    Private WithEvents cmuMemory As System.Windows.Forms.ContextMenu
    Private WithEvents m_shortCutsListView As ShortCutsListView
    Private WithEvents m_mnuToolsRegister As System.Windows.Forms.MenuItem

#End Region

#Region " Window Functions "

    ''' <summary>
    ''' With a Nothing class name, the window is matched by title only.
    ''' </summary>
    Private Declare Ansi Function FindWindow Lib "CoreDll.dll" ( _
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpClassName As String, _
    ByVal lpWindowName As String _
    ) As IntPtr

    Private Declare Ansi Function SetForegroundWindow Lib "CoreDll.dll" ( _
    ByVal hWnd As IntPtr _
    ) As Boolean

    Public Sub Activate( _
    ByVal formTitle As String _
   )
        Dim className As String = Nothing
        Dim windowHandle As IntPtr = _
          FindWindow(className, formTitle)

        ' Nothing happens when no window has that title.
        If (windowHandle.Equals(IntPtr.Zero) = False) Then
            SetForegroundWindow(windowHandle)
        End If
    End Sub 'Activate

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        InitializeOwnerDraw()
    End Sub

#End Region

#Region " Menu Handlers "

    Private Sub mnuEdit_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEdit.Popup
        If Not m_shortCutsListView Is Nothing Then
            If m_shortCutsListView.Visible Then
                m_shortCutsListView.Visible = False
            End If
        End If
        ' Cut, Copy and Clear need selected text.
        mnuEditCut.Enabled = Convert.ToBoolean(m_tbxDisplay.SelectionLength)
        mnuEditCopy.Enabled = mnuEditCut.Enabled
        mnuEditPaste.Enabled = ClipboardEx.IsDataAvailable
        mnuEditClear.Enabled = mnuEditCut.Enabled
        mnuEditSelectAll.Enabled = Convert.ToBoolean(m_tbxDisplay.TextLength)
        ' Follows the toolbar copy button, which is disabled once the result is copied or cleared.
        mnuEditCopyResult.Enabled = tbbCopy.Enabled
    End Sub

    Private Sub cmuDisplay_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmuDisplay.Popup
        cmuDisplayPaste.Enabled = ClipboardEx.IsDataAvailable
        cmuDisplayCut.Enabled = Convert.ToBoolean(m_tbxDisplay.SelectionLength)
        cmuDisplayCopy.Enabled = cmuDisplayCut.Enabled
        cmuDisplayClear.Enabled = cmuDisplayCut.Enabled
        cmuDisplaySelectAll.Enabled = Convert.ToBoolean(m_tbxDisplay.TextLength)
    End Sub

    Private Sub mnuEditUndo_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ClipboardEx.TextBoxUndo()
    End Sub

    Private Sub mnuEditCut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditCut.Click, cmuDisplayCut.Click
        m_tbxDisplay.Focus()
        ClipboardEx.TextBoxCut()
    End Sub

    Private Sub mnuEditCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditCopy.Click, cmuDisplayCopy.Click
        m_tbxDisplay.Focus()
        ClipboardEx.TextBoxCopy()
    End Sub

    Private Sub mnuEditPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditPaste.Click, cmuDisplayPaste.Click
        m_tbxDisplay.Focus()
        ClipboardEx.TextBoxPaste()
    End Sub

    Private Sub mnuEditClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditClear.Click, cmuDisplayClear.Click
        m_tbxDisplay.Focus()
        ClipboardEx.TextBoxClear()
    End Sub

    Private Sub mnuEditClearMemories_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditClearMemories.Click
        Dim c As Integer
        For c = 0 To cmuMemory.MenuItems.Count - 1
            ' The first four characters are the "Mn: " label, which holds only for one-digit
            ' memory numbers; the load loop creates eight.
            cmuMemory.MenuItems(c).Text = cmuMemory.MenuItems(c).Text.Substring(0, 4) & "0"
        Next
    End Sub

    Private Sub mnuEditSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditSelectAll.Click, cmuDisplaySelectAll.Click
        m_tbxDisplay.Focus()
        m_tbxDisplay.SelectAll()
    End Sub

    Private Sub mnuEditCopyResult_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditCopyResult.Click
        ClipboardEx.SetData(m_infoBar.Text)
        tbbCopy.Enabled = False
    End Sub

    ''' <summary>
    ''' New and Edit share this handler and are told apart by the first letter of the menu text ("N"
    ''' for new), so renaming the items changes the behaviour. Edit reads SelectedIndices(0) and
    ''' needs a selected unit.
    ''' </summary>
    Private Sub cmuUnitsNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuItemsNewUnit.Click, mnuItemsEditUnit.Click, cmuUnitsEdit.Click, cmuUnitsNew.Click
        Dim frmUnit As CALConvert.frmUnit

        If CType(sender, System.Windows.Forms.MenuItem).Text.Chars(0) = "N"c Then
            ' Open form for new unit
            If Not CheckEDTimeUnit() Then Exit Sub
            frmUnit = New frmUnit(m_categories, m_cbxCategories.SelectedIndex)
        Else
            ' Open form for holding information of the unit currently selected
            frmUnit = New frmUnit(m_categories, m_cbxCategories.SelectedIndex, m_lvwUnits.SelectedIndices(0))
        End If
        frmUnit.Text = Me.Text
        ' The title is moved to the dialog and restored afterwards, so only one window has it at a
        ' time.
        Me.Text = ""

        If frmUnit.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Get the new category list from the unit form
            m_categories = frmUnit.Categories

            ' Set the selected index to the category that the unit was added to
            m_cbxCategories.SelectedIndex = frmUnit.lbxCategory.SelectedIndex

            ' If no items are selected default to the base unit,
            ' Else recalculate from the currently selected unit
            If m_lvwUnits.SelectedIndices.Count = 0 Then
                PopulateUnitsView()
            Else
                ' Recalculates from the selected unit's stored value so the other units follow it.
                ResetUnitsView(m_lvwUnits.SelectedIndices(0), m_categories(m_cbxCategories.SelectedIndex)(m_lvwUnits.SelectedIndices(0)).Value)
            End If

            ' Ensure the new or edited unit is visible
            UnitsViewEnsureVisible(frmUnit.Name)
        End If

        Me.Text = frmUnit.Text
        frmUnit.Dispose()
        frmUnit = Nothing

        ' If focus cannot be taken, the window is found by its restored title and brought to the
        ' front.
        If Not Me.Focus Then Activate(Me.Text)
        m_tbxDisplay.Focus()
    End Sub

    Private Sub cmuUnitsDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmuUnitsDelete.Click, mnuItemsDeleteUnit.Click
        Dim sUnit As String

        ' Returns the name of a unit that depends on this one, or Nothing.
        sUnit = CheckIfUnitIsUsed(m_categories(m_cbxCategories.SelectedIndex), m_lvwUnits.SelectedIndices(0))

        If sUnit <> Nothing Then
            MsgBox("Cannot delete unit. '" & m_lvwUnits.Items(m_lvwUnits.SelectedIndices(0)).SubItems(1).Text & _
                    "' is required in unit '" & sUnit & "'.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly)
        Else
            If MsgBox("This option cannot be undone. Are you sure you want to delete unit '" & m_lvwUnits.Items(m_lvwUnits.SelectedIndices(0)).SubItems(1).Text & "'.", _
                     MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The category and the view are removed at the same index, which relies on rows
                ' matching category order.
                m_categories(m_cbxCategories.SelectedIndex).RemoveAt(m_lvwUnits.SelectedIndices(0))
                m_lvwUnits.Items.RemoveAt(m_lvwUnits.SelectedIndices(0))
            End If
        End If
    End Sub

    Private Sub mnuItemsCategoryInformation_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuItemsCategoryInformation.Click
        If m_categories(m_cbxCategories.SelectedIndex).Information = "" Then
            MsgBox("No information available for category '" & m_categories(m_cbxCategories.SelectedIndex).Name & "'.", MsgBoxStyle.Information)
        Else
            MsgBox(m_categories(m_cbxCategories.SelectedIndex).Information, MsgBoxStyle.OKOnly, m_cbxCategories.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' The first letter of the menu text ("E") picks Edit; anything else is treated as New.
    ''' </summary>
    Private Sub mnuItemsCategoryNewEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuItemsCategoryEdit.Click, mnuItemsCategoryNew.Click
        ' Edit
        '       Category selected for edit
        ' New
        '       Call CheckEDTimeUnit to check the registration state

        Dim mnuItem As System.Windows.Forms.MenuItem = CType(sender, System.Windows.Forms.MenuItem)

        ' Read before the branch, so a category must be selected even for New.
        Dim category As Category = m_categories(m_cbxCategories.SelectedIndex)
        Dim frmCategory As New frmCategory
        frmCategory.Categories = m_categories

        ' Set up window for required actions
        If mnuItem.Text.Chars(0) = "E" Then
            frmCategory.tbxName.Text = category.Name
            frmCategory.tbxInformation.Text = category.Information
        Else
            ' Add action
            If Not CheckEDTimeUnit() Then Exit Sub
        End If

        frmCategory.Text = Me.Text
        If frmCategory.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Get the new category list from the category form
            m_categories = frmCategory.Categories

            ' Update the category combo box
            Dim strSelectedUnit As String
            Dim intLoop As Integer
            Dim intIndex As Integer

            If frmCategory.ActionType = CALConvert.frmCategory.Action.Edit Then
                If frmCategory.tbxName.Text <> frmCategory.OriginalName Then
                    strSelectedUnit = ""
                    If m_lvwUnits.SelectedIndices.Count = 1 Then strSelectedUnit = m_lvwUnits.Items(m_lvwUnits.SelectedIndices(0)).SubItems(1).Text
                    m_cbxCategories.Items.Clear()
                    For intLoop = 0 To m_categories.Count - 1
                        m_cbxCategories.Items.Add(m_categories(intLoop).Name)
                        If m_categories(intLoop).Name = frmCategory.tbxName.Text Then
                            ' If no name matches, intIndex stays 0 and the first category is
                            ' selected.
                            intIndex = intLoop
                        End If
                    Next

                    ' Changing SelectedIndex refills the units view through SelectedIndexChanged.
                    m_cbxCategories.SelectedIndex = intIndex

                    If strSelectedUnit <> "" Then UnitsViewEnsureVisible(strSelectedUnit)
                End If

            Else
                m_cbxCategories.Items.Clear()
                For intLoop = 0 To m_categories.Count - 1
                    m_cbxCategories.Items.Add(m_categories(intLoop).Name)
                    If m_categories(intLoop).Name = frmCategory.tbxName.Text Then
                        intIndex = intLoop
                    End If
                Next

                m_cbxCategories.SelectedIndex = intIndex

            End If
        End If

        Me.Text = frmCategory.Text
        frmCategory.Dispose()
        frmCategory = Nothing

        If Not Me.Focus Then Activate(Me.Text)
        m_tbxDisplay.Focus()
    End Sub

    Private Sub mnuItemsCategoryDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuItemsCategoryDelete.Click
        Dim intResult As Integer
        intResult = MsgBox("Deleting " & m_categories(m_cbxCategories.SelectedIndex).Name & _
                    " will delete all units in it too. Are you sure you want to delete the category?", _
                    MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, [Const].APP_NAME)

        If intResult = MsgBoxResult.No Then Return

        Dim intSelected As Integer = m_cbxCategories.SelectedIndex

        ' Remove the category
        m_categories.RemoveAt(m_cbxCategories.SelectedIndex)
        m_cbxCategories.Items.RemoveAt(m_cbxCategories.SelectedIndex)

        ' When the last category was deleted, the new last one is selected. For example, deleting
        ' index 4 of 5 selects index 3.
        If intSelected = m_cbxCategories.Items.Count Then
            m_cbxCategories.SelectedIndex = m_cbxCategories.Items.Count - 1
        Else
            m_cbxCategories.SelectedIndex = intSelected
        End If
    End Sub

    Private Sub mnuItemsCategoryImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuItemsCategoryImport.Click
        If Not CheckEDTimeUnit() Then Exit Sub

        ' Created on first use and kept for later imports.
        If m_ofdImport Is Nothing Then
            If Not Directory.Exists([Const].MY_DOCUMENTS_APP_FOLDER) Then Directory.CreateDirectory([Const].MY_DOCUMENTS_APP_FOLDER)
            m_ofdImport = New System.Windows.Forms.OpenFileDialog
            m_ofdImport.InitialDirectory = [Const].MY_DOCUMENTS_APP_FOLDER
            m_ofdImport.Filter = "Category Files (*" & [Const].CALCONVERT_CATEGORY_EXTENSION & ")|" & "*" & [Const].CALCONVERT_CATEGORY_EXTENSION
        End If

        If m_ofdImport.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' A Nothing result is ignored.
            Dim ctgNew As Category = Config.Import(m_ofdImport.FileName)
            If Not ctgNew Is Nothing Then
                If m_categories.IndexOf(ctgNew.Name) > -1 Then
                    ' Both No and Cancel abort the import.
                    If MsgBox(ctgNew.Name & " already exists. Do you want to replace the category?", _
                               MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then Exit Sub
                    m_categories.RemoveAt(m_categories.IndexOf(ctgNew.Name))
                End If

                m_categories.Add(ctgNew)
                m_categories.Sort()

                ' The combo is rebuilt from the sorted list so its indices match m_categories.
                m_cbxCategories.Items.Clear()

                Dim category As Category

                For Each category In m_categories
                    m_cbxCategories.Items.Add(category.Name)
                Next

                ' The imported category is found by name because sorting may have moved it.
                m_cbxCategories.SelectedIndex = m_categories.IndexOf(ctgNew.Name)
            End If
        End If
    End Sub

    Private Sub mnuItemsCategoryExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuItemsCategoryExport.Click
        If m_sfdExport Is Nothing Then
            If Not Directory.Exists([Const].MY_DOCUMENTS_APP_FOLDER) Then Directory.CreateDirectory([Const].MY_DOCUMENTS_APP_FOLDER)
            m_sfdExport = New System.Windows.Forms.SaveFileDialog
            m_sfdExport.InitialDirectory = [Const].MY_DOCUMENTS_APP_FOLDER
            m_sfdExport.Filter = "Category Files (*" & [Const].CALCONVERT_CATEGORY_EXTENSION & ")|" & "*" & [Const].CALCONVERT_CATEGORY_EXTENSION
        End If

        ' The suggested file name is the category name.
        m_sfdExport.FileName = DirectCast(m_cbxCategories.SelectedItem, String)

        If m_sfdExport.ShowDialog = Windows.Forms.DialogResult.OK Then
            Config.Export(m_sfdExport.FileName, m_categories(m_cbxCategories.SelectedIndex))
        End If
    End Sub

    Private Sub mnuTools_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTools.Popup
        If Not m_shortCutsListView Is Nothing Then
            If m_shortCutsListView.Visible Then
                m_shortCutsListView.Visible = False
            End If
        End If
    End Sub

    Private Sub mnuToolsOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuToolsOptions.Click
        Dim frmOptions As New frmOptions(m_categories)
        frmOptions.Text = Me.Text
        Me.Text = ""

        Dim angleFormat As AngleFormat
        ' Upper-cased so a layout path differing only in case does not reload the layout.
        Dim layoutFile As String = Options.LayoutFile.ToUpper
        angleFormat = Options.AngleFormat
        Dim sort As UnitSortField = Options.Sort

        frmOptions.ShowDialog()

        ' Choosing the default layout clears any stored layout file.
        If Not frmOptions.ckbUseLayoutFile.Checked AndAlso Options.LayoutFile <> "" Then Options.LayoutFile = ""

        If layoutFile <> Options.LayoutFile.ToUpper Then
            ' Dispose of current layout
            Dim button As CALConvert.Button
            ' Old buttons are disposed before the new layout replaces m_buttons.
            For Each button In m_buttons
                button.Dispose()
                button = Nothing
            Next
            m_buttons = Nothing

            ' Set up new layout for app
            Dim layout As CALConvert.Layout = New CALConvert.Layout
            If Options.LayoutFile = "" Then
                layout.UseDefault()
            Else
                layout.Load()
            End If

            ' Draw layout
            ObjectLayout(layout)
        End If

        If frmOptions.Reset Then
            m_categories.Clear()
            m_cbxCategories.Items.Clear()

            Dim cfg As New Config
            ' True reloads the categories for the reset; GetCategories passes False.
            cfg.LoadCategories(True)
            m_categories = cfg.Categories

            Dim category As Category
            For Each category In cfg.Categories
                m_cbxCategories.Items.Add(category.Name)
            Next
            m_cbxCategories.SelectedIndex = 0
        End If

        ' If angle format changed just update angle format
        If angleFormat <> Options.AngleFormat Then
            m_infoBar.AngleFormat = Options.AngleFormat
            m_calc.AngleType = Options.AngleFormat

            ' Re-evaluates a displayed trig expression under the new angle format.
            AngleFormatCheck()
        Else
            ' No need to update angle format
            If m_infoBar.ResultDisplayed AndAlso sort <> Options.Sort Then
                ' if sort changed and result displayed recalculate
                DisplayInput("[ENTER]")
            End If
        End If

        Me.Text = frmOptions.Text
        frmOptions.Dispose()

        If Not Me.Focus Then Activate(Me.Text)
        m_tbxDisplay.Focus()
    End Sub

    Private Sub mnuToolsHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuToolsHelp.Click
        ' Opens the help file at the Main_Contents anchor.
        CreateProcess.Call("peghelp.exe", [Const].HELP_FILE & "#Main_Contents")
    End Sub

    Private Sub mnuToolsAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuToolsAbout.Click
        Dim frmAbout As frmAbout = New frmAbout
        frmAbout.Text = Me.Text
        Me.Text = ""
        frmAbout.ShowDialog()
        Me.Text = frmAbout.Text
        frmAbout.Dispose()

        If Not Me.Focus Then Activate(Me.Text)
    End Sub

    Private Sub mnuToolsRegister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_mnuToolsRegister.Click
        Dim frm As New frmRegister
        frm.Text = Me.Text
        Me.Text = ""
        frm.ShowDialog()

        If frm.DialogResult = Windows.Forms.DialogResult.OK Then
            ' On OK the register item is removed; 488 is the same value tested at load and in
            ' CheckEDTimeUnit.
            BFR = 488
            mnuTools.MenuItems.Remove(m_mnuToolsRegister)
        End If

        Me.Text = frm.Text
        frm.Dispose()

        If Not Me.Focus Then Activate(Me.Text)
    End Sub

    ''' <summary>
    ''' Shared by Memory In and Memory Out. m_bolMemoryIn is cleared as soon as cmuMemory.Show
    ''' returns, so this handler only sees True if it runs before Show returns.
    ''' </summary>
    Private Sub mnuMemories_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim popupMenu As System.Windows.Forms.MenuItem = CType(sender, System.Windows.Forms.MenuItem)

        If m_bolMemoryIn Then
            ' Keeps the four character "Mn: " label and replaces the value with the current result
            ' text.
            popupMenu.Text = popupMenu.Text.Substring(0, 4) & m_infoBar.Text
        Else
            m_tbxDisplay.Focus()
            ' Display the memory in the textbox
            DisplayInput(popupMenu.Text.Substring(4))
        End If
    End Sub

#End Region

#Region " Context Menu Handlers "

    Private Sub cmuUnits_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmuUnits.Popup
        ' Copy value is only available when the units view has a selected unit
        cmuUnitsCopyValue.Enabled = m_lvwUnits.Focus AndAlso (m_lvwUnits.SelectedIndices.Count > 0)
        ' Editing and deleting a unit needs a selected unit
        cmuUnitsEdit.Enabled = m_lvwUnits.SelectedIndices.Count > 0
        cmuUnitsDelete.Enabled = cmuUnitsEdit.Enabled
    End Sub

    Private Sub cmuUnitsCopyValue_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmuUnitsCopyValue.Click
        Dim udtUnit As CALConvert.Unit = m_categories(m_cbxCategories.SelectedIndex)(m_lvwUnits.SelectedIndices(0))
        ClipboardEx.SetData(FormattedResult(udtUnit.Value, udtUnit.Precision, 12))
    End Sub

#End Region

#Region " Public Shared Methods "

    Public Shared Sub Main()
        ' ApplicationEx.Run drives the message loop that the filter added with
        ' ApplicationEx.AddMessageFilter relies on.
        ApplicationEx.Run(New frmMain)
    End Sub

#End Region

#Region " Private Methods "

#Region " Drawing Methods "

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set before any value is formatted or parsed with NFI.
        NFI.NumberDecimalSeparator = "."
        ' Check the orientation - if landscape then exit app
        If Not OrientationCheck(Me.Width) Then
            ' Mono sets the form's menu after Load, on the window that Close has destroyed.
            Me.Menu = Nothing
            Me.Close()
            Exit Sub
        End If

        ' If we have old legacy files in the exe directory then move
        ' or delete them so that we don't leave junk on the system
        If System.IO.File.Exists(Path.Combine([Const].STARTUP_PATH, _4F_DEF_FILE)) Then
            If Not Directory.Exists([Const].MY_DOCUMENTS_APP_FOLDER) Then Directory.CreateDirectory([Const].MY_DOCUMENTS_APP_FOLDER)
            If Not System.IO.File.Exists(Path.Combine([Const].MY_DOCUMENTS_APP_FOLDER, _4F_DEF_FILE)) Then
                System.IO.File.Move(Path.Combine([Const].STARTUP_PATH, _4F_DEF_FILE), Path.Combine([Const].MY_DOCUMENTS_APP_FOLDER, _4F_DEF_FILE))
            Else
                System.IO.File.Delete(Path.Combine([Const].STARTUP_PATH, _4F_DEF_FILE))
            End If
            If Not System.IO.File.Exists(Path.Combine([Const].MY_DOCUMENTS_APP_FOLDER, "HL-820V.txt")) Then
                System.IO.File.Move(Path.Combine([Const].STARTUP_PATH, "HL-820V.txt"), Path.Combine([Const].MY_DOCUMENTS_APP_FOLDER, "HL-820V.txt"))
            Else
                System.IO.File.Delete(Path.Combine([Const].STARTUP_PATH, "HL-820V.txt"))
            End If
        End If

        ' Check registration state
        If Not Directory.Exists([Const].MY_DOCUMENTS_APP_FOLDER) Then Directory.CreateDirectory([Const].MY_DOCUMENTS_APP_FOLDER)
        ' The registration file is read only if it exists.
        If System.IO.File.Exists([Const].REG_FILE) Then
            Dim streamRegFile As New FileStream([Const].REG_FILE, FileMode.Open)
            ' Only a file of exactly 100 bytes is decrypted.
            If streamRegFile.Length() = 100 Then
                Dim bBuffer(99) As Byte
                streamRegFile.Read(bBuffer, 0, Convert.ToInt32(streamRegFile.Length))
                bBuffer = RC4Crypto.Decrypt(bBuffer)
                With New IBANChecker
                    ' The key text is read as the last 20 bytes, from offset 80, as ASCII.
                    If .IsValid(System.Text.Encoding.ASCII.GetString(bBuffer, 80, 20)) Then BFR = 488
                End With
            End If
            ' The stream is closed before the delete below, so the file is not held open.
            streamRegFile.Close()
            streamRegFile = Nothing
            ' A file that fails the check is deleted, and a failed delete is ignored.
            If BFR <> 488 Then
                Try
                    System.IO.File.Delete([Const].REG_FILE)
                Catch ex As Exception
                End Try
            End If
        End If

        ' If unregistered then display nag screen
        If BFR <> 488 Then
            m_mnuToolsRegister = New System.Windows.Forms.MenuItem
            m_mnuToolsRegister.Text = "Register " & [Const].APP_NAME & "…"
            mnuTools.MenuItems.Add(m_mnuToolsRegister)

            With New frmNag
                .ShowDialog()
                .Dispose()
            End With

            If Not Me.Focus Then Activate(Me.Text)
        End If

        ' Set up display update timer
        m_tmrDateFormula.Interval = TIMEOUT

        ' Set up textbox
        m_tbxDisplay = New System.Windows.Forms.TextBox

        ' Set up keyfilter
        m_keyFilter = New KeyFilter(m_tbxDisplay)
        ' The filter raises ArrowKey_Pressed, handled by ProcessKeyFilter.
        ApplicationEx.AddMessageFilter(m_keyFilter)

        ' Set parent of the display
        m_tbxDisplay.Parent = Me

        m_tbxDisplay.ContextMenu = cmuDisplay

        ' Set parent of infobar
        m_infoBar.Parent = Me

        ' Set parent of caterogy combobox
        m_cbxCategories.Parent = Me

        ' Set parent of items list
        m_lvwUnits.Parent = Me

        ' Set display to detailed view
        m_lvwUnits.View = Windows.Forms.View.Details
        ' Set full row select
        m_lvwUnits.FullRowSelect = True
        ' Set the context menu for the units view
        m_lvwUnits.ContextMenu = cmuUnits

        ' Set up calc object with answer register
        m_calc = New Calc
        ' "ANS" must exist before the first evaluation, because an operator typed on an empty
        ' display becomes "Ans" followed by that operator.
        m_calc.Symbols.Add("ANS", 0.0)

        Dim cfg As New Config

        ' Load the options
        cfg.LoadOptions()

        ' Hand the saved angle format on to the calculator and the info bar
        m_calc.AngleType = Options.AngleFormat
        m_infoBar.AngleFormat = Options.AngleFormat

        ' If layout not default then needs to be loaded from disk.
        Dim layout As CALConvert.Layout = New CALConvert.Layout
        If Options.LayoutFile <> "" Then
            layout.Load()
        Else
            layout.UseDefault()
        End If

        ' Display layout
        ObjectLayout(layout)

        ' Column 0 holds the type abbreviation, column 1 the unit name and column 2 the value.
        ' SubItems(1) is used as the unit name for reselection everywhere, so the column order
        ' must not change.
        m_lvwUnits.Columns.Add("T", cfg.UnitsViewColumnWidths(0), HorizontalAlignment.Left)
        m_lvwUnits.Columns.Add("Unit", cfg.UnitsViewColumnWidths(1), HorizontalAlignment.Left)
        m_lvwUnits.Columns.Add("Value", cfg.UnitsViewColumnWidths(2), HorizontalAlignment.Right)

        ' Set up menu for memories
        cmuMemory = New System.Windows.Forms.ContextMenu
        Dim intIndex As Integer, mt As System.Windows.Forms.MenuItem
        For intIndex = 0 To 7
            mt = New System.Windows.Forms.MenuItem
            ' Each label is exactly four characters ("M1: " to "M8: "). The memory handlers, Clear
            ' Memories and OnClosing all cut at index 4.
            mt.Text = "M" & (intIndex + 1) & ": " & cfg(intIndex)
            AddHandler mt.Click, AddressOf mnuMemories_Click
            cmuMemory.MenuItems.Add(mt)
        Next

        ' Disable categories and items until categories loaded
        m_cbxCategories.Enabled = False
        m_lvwUnits.Enabled = False

        ' Load categories, here on the GUI thread: Mono's Invoke from a loading thread can run the
        ' callback on that thread, against the window as it is being shown.
        GetCategories()

        ' Display does not seem to show border on startup.
        ' Setting focus to the display fixes this.
        m_tbxDisplay.Focus()

        ' Paints the background bitmap for the first time.
        Invalidate()

    End Sub

    ''' <summary>
    ''' Runs from the constructor, so the background bitmap takes the form's size at construction.
    ''' </summary>
    Private Sub InitializeOwnerDraw()
        ' Set up the function shortcut keys

        Dim intStep As Integer
        For intStep = 0 To FUNTIONS.Length - 1 Step 2
            ' Make sure the function has associated shortcut
            If FUNTIONS(intStep + 1) <> "" Then
                ' The key is a Char, so lookups in Display_KeyPress must use the KeyChar itself,
                ' not a String.
                m_functionShortCuts.Add(FUNTIONS(intStep + 1).Chars(0), FUNTIONS(intStep))
            End If
        Next

        ' Set size of bitmap
        m_bmpBackground = New Drawing.Bitmap(Me.Width, Me.Height)

        ' Set up images for toolbar
        m_imlToolbar = New ImageList
        ' The image order defines the ImageIndex values that tbrMain_ButtonClick switches on: 0
        ' copy, 1 memory in, 2 memory out, 3 shortcut list.
        m_imlToolbar.Images.Add(New Icon(GetExecutingAssembly.GetManifestResourceStream("CALConvert.ToolbarCopy.ico")))
        m_imlToolbar.Images.Add(New Icon(GetExecutingAssembly.GetManifestResourceStream("CALConvert.ToolbarMIn.ico")))
        m_imlToolbar.Images.Add(New Icon(GetExecutingAssembly.GetManifestResourceStream("CALConvert.ToolbarMOut.ico")))
        m_imlToolbar.Images.Add(New Icon(GetExecutingAssembly.GetManifestResourceStream("CALConvert.ToolbarShortCutList.ico")))
        tbrMain.ImageList = m_imlToolbar
        tbbCopy.ImageIndex = 0
        tbbMemoryIn.ImageIndex = 1
        tbbMemoryOut.ImageIndex = 2
        tbbShortCutList.ImageIndex = 3
    End Sub

    ' Loads the categories
    Private Sub GetCategories()
        ' Local definitions
        Dim udtCategory As CALConvert.Category
        Dim cfg As New Config

        ' Load the categories with configuration class
        cfg.LoadCategories(False)

        ' Set the global category variable from the configuration class
        m_categories = cfg.Categories

        ' Add the name of the categories to the combobox in order
        For Each udtCategory In cfg.Categories
            m_cbxCategories.Items.Add(udtCategory.Name)
        Next

        ' Finish on the GUI thread
        Me.Invoke(New EventHandler(AddressOf GetCategoriesCallback))
    End Sub

    ' Enable ui components disabled for category load, setting the default index
    Private Sub GetCategoriesCallback(ByVal sender As Object, ByVal e As System.EventArgs)
        mnuItems.Enabled = True
        ' Setting the index raises SelectedIndexChanged, which fills the units view; at least one
        ' category must exist.
        m_cbxCategories.SelectedIndex = 0
        m_cbxCategories.Enabled = True
        m_lvwUnits.Enabled = True
    End Sub

    Private Sub RetrieveHistory(ByVal enm As ResultsHistory.Retreive)
        ' An empty string means there is nothing to retrieve.
        Dim strResult As String = m_resultsHistory.Retrieve(enm, m_infoBar.ResultDisplayed)

        If strResult <> "" Then
            ' Save location of any cursor
            Dim intLocation As Integer = m_tbxDisplay.SelectionStart

            ' Select the user input so it is replaced
            m_tbxDisplay.SelectAll()

            ' Display results
            DisplayInput(strResult)

            ' Place the cursor at the end of the input
            m_tbxDisplay.SelectionStart = m_tbxDisplay.TextLength
            m_tbxDisplay.Focus()
        End If
    End Sub

#Region " Graphic Functions "

    ''' <summary>
    ''' Left empty so the background is never erased; OnPaint covers the whole area from the bitmap.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The bitmap and the form share coordinates, so only the clip rectangle is copied.
        e.Graphics.DrawImage(m_bmpBackground, e.ClipRectangle, e.ClipRectangle, GraphicsUnit.Pixel)
    End Sub

#End Region

#End Region

#Region " Mouse Handlers "

    ' Processes a button press if the mouse is clicked inside the bounds
    ' of the button, also manages the animation of a button click
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' While the shortcut list is visible, a tap only hides it and presses no button.
        If Not m_shortCutsListView Is Nothing Then
            If m_shortCutsListView.Visible Then
                m_shortCutsListView.Visible = False
                Exit Sub
            End If
        End If
        Dim rectButton As Rectangle

        ' Loop through all buttons until we find what was pressed
        Dim intLoop As Integer
        For intLoop = 0 To m_buttons.Count - 1
            rectButton = m_buttons(intLoop).Bounds

            ' If the press is within the button bound save click state information
            If rectButton.Contains(e.X, e.Y) Then
                ' Set click initialisation
                m_clickState.Clicked = True
                m_clickState.Button = m_buttons(intLoop)

                ' Reverse the button state
                m_clickState.Button.ClickState = CType((m_clickState.Button.ClickState + 1) Mod 2, Button.State)

                ' Redraw the button
                Dim G As Graphics = Graphics.FromImage(m_bmpBackground)
                ' The pressed image goes into the bitmap first so later repaints keep it, then
                ' only the button's rectangle is copied to the screen.
                G.DrawImage(m_clickState.Button.Bitmap, m_clickState.Button.X, m_clickState.Button.Y)
                G.Dispose()

                ' Update form
                G = Me.CreateGraphics
                G.DrawImage(m_bmpBackground, m_clickState.Button.Bounds, m_clickState.Button.Bounds, GraphicsUnit.Pixel)
                G.Dispose()
            End If
        Next

    End Sub

    ' Manages the maintance and display of the animation state
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Process only if a button is clicked
        If m_clickState.Clicked Then
            ' Dragging back inside the pressed button shows it pressed again.
            If m_clickState.Button.Bounds.Contains(e.X, e.Y) AndAlso Not m_clickState.WithinBounds Then
                ' Set click within bounds
                m_clickState.WithinBounds = True

                ' Reverse the button state
                m_clickState.Button.ClickState = CType((m_clickState.Button.ClickState + 1) Mod 2, Button.State)

                ' Redraw the button
                Dim G As Graphics = Graphics.FromImage(m_bmpBackground)
                G.DrawImage(m_clickState.Button.Bitmap, m_clickState.Button.X, m_clickState.Button.Y)
                G.Dispose()

                ' Update form
                G = Me.CreateGraphics
                G.DrawImage(m_bmpBackground, m_clickState.Button.Bounds, m_clickState.Button.Bounds, GraphicsUnit.Pixel)
                G.Dispose()
            ElseIf Not m_clickState.Button.Bounds.Contains(e.X, e.Y) AndAlso m_clickState.WithinBounds Then
                ' Reverse the button state
                m_clickState.Button.ClickState = CType((m_clickState.Button.ClickState + 1) Mod 2, Button.State)

                ' Set click within bounds
                m_clickState.WithinBounds = False

                ' Set Button State to Raised
                m_clickState.Button.ClickState = Button.State.Raised

                ' Redraw the button
                Dim G As Graphics = Graphics.FromImage(m_bmpBackground)
                G.DrawImage(m_clickState.Button.Bitmap, m_clickState.Button.X, m_clickState.Button.Y)
                G.Dispose()

                ' Update form
                G = Me.CreateGraphics
                G.DrawImage(m_bmpBackground, m_clickState.Button.Bounds, m_clickState.Button.Bounds, GraphicsUnit.Pixel)
                G.Dispose()
            End If
        End If
    End Sub

    ' Executes a click routine if the button is released within the bounds of a button
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If m_clickState.Clicked Then
            ' The button's function runs only if the release happens inside its bounds.
            If m_clickState.WithinBounds Then
                ' Reverse the button state
                m_clickState.Button.ClickState = CType((m_clickState.Button.ClickState + 1) Mod 2, Button.State)

                ' Redraw the button
                Dim G As Graphics = Graphics.FromImage(m_bmpBackground)
                G.DrawImage(m_clickState.Button.Bitmap, m_clickState.Button.X, m_clickState.Button.Y)
                G.Dispose()

                ' Update form
                G = Me.CreateGraphics
                G.DrawImage(m_bmpBackground, m_clickState.Button.Bounds, m_clickState.Button.Bounds, GraphicsUnit.Pixel)
                G.Dispose()

                ' Process button function
                DisplayInput(m_clickState.Button.Function)
            End If

            ' Zero
            m_clickState.Clicked = False
        End If
    End Sub

#End Region

#Region " Unit Display Handlers "

    Private Sub UnitsView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles m_lvwUnits.ColumnClick
        Dim strSelectedUnit As String
        ' The unit is remembered by name because PopulateUnitsView rebuilds every row.
        If m_lvwUnits.SelectedIndices.Count = 1 Then strSelectedUnit = m_lvwUnits.Items(m_lvwUnits.SelectedIndices(0)).SubItems(1).Text
        ' Change sort order if column clicked is currently sortcolumn
        ' Reset to ascending sort if user clicks on another column
        If e.Column = m_lvwUnits.SortColumn Then
            m_lvwUnits.ColumnSortAscending = Not m_lvwUnits.ColumnSortAscending
        Else
            m_lvwUnits.ColumnSortAscending = True
        End If
        m_lvwUnits.SortColumn = e.Column

        ' Sort the units according to the clicked column
        m_categories(m_cbxCategories.SelectedIndex).SortUnits(m_lvwUnits.ColumnSortAscending, e.Column)

        ' Refill the units view
        PopulateUnitsView()

        ' If an unit was selected then select it again
        If Not strSelectedUnit Is Nothing Then
            Dim intIndex As Integer
            For intIndex = 0 To m_lvwUnits.Items.Count - 1
                If m_lvwUnits.Items(intIndex).SubItems(1).Text = strSelectedUnit Then
                    m_lvwUnits.Items(intIndex).Selected = True
                    m_lvwUnits.EnsureVisible(intIndex)
                    Exit For
                End If
            Next
        End If
    End Sub

#End Region

#Region " Display Handlers "

#Region " Toolbar Handlers "

    Private Sub tbrMain_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) _
    Handles tbrMain.ButtonClick
        ' Actions are chosen by image index, not by button object, so they follow the image order
        ' in InitializeOwnerDraw.
        Select Case e.Button.ImageIndex
            Case 0 'Copy
                ' Copy the result to the clipboard
                If m_infoBar.ResultDisplayed Then
                    ClipboardEx.SetData(m_infoBar.Text)
                    tbbCopy.Enabled = False
                End If
            Case 1 'Memory In
                ' Show memories
                m_bolMemoryIn = True
                ' m_bolMemoryIn is True only while the menu is shown.
                cmuMemory.Show(Me, New Point(110, 122))
                m_bolMemoryIn = False
            Case 2 'Memory Out
                ' Show memories
                If Not m_shortCutsListView Is Nothing Then
                    If m_shortCutsListView.Visible Then
                        m_shortCutsListView.Visible = False
                    End If
                End If
                cmuMemory.Show(Me, New Point(110, 122))
            Case 3 ' Display function shortcut list
                ' Created on first use and then only shown again.
                If m_shortCutsListView Is Nothing Then
                    m_shortCutsListView = New ShortCutsListView
                    m_shortCutsListView.Parent = Me
                    m_shortCutsListView.BringToFront()
                    m_shortCutsListView.Show()
                    m_shortCutsListView.lvwShortCuts.Focus()
                Else
                    m_shortCutsListView.Show()
                    m_shortCutsListView.lvwShortCuts.Focus()
                End If
        End Select

    End Sub

#End Region

#Region " Buttons Handler "

    Private Sub Display_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles m_tbxDisplay.KeyDown
        ' Calling Focus also moves focus to the display.
        If m_tbxDisplay.Focus Then
            Select Case e.KeyCode
                Case Windows.Forms.Keys.Enter
                    ' Marked handled, and its key press suppressed, so the TextBox does not process Enter itself.
                    e.SuppressKeyPress = True
                    DisplayInput("[ENTER]")
                Case Else
                    If e.Control AndAlso e.KeyCode = Windows.Forms.Keys.Q Then
                        Me.Close()
                        e.Handled = True
                    End If
            End Select
        ElseIf Me.Focused Then
            m_tbxDisplay.Focus()
        End If
    End Sub

    Private Sub Display_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles m_tbxDisplay.KeyPress
        ' Handle shift + key press to insert the associated function
        If Char.IsUpper(e.KeyChar) AndAlso m_functionShortCuts.Contains(e.KeyChar) Then
            e.Handled = True
            DisplayInput(DirectCast(m_functionShortCuts(e.KeyChar), String))
        End If
    End Sub

#End Region

#Region " Category and Unit ListBox Handling "

    ' Handles the changing of a category
    Private Sub CategoryCobo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_cbxCategories.SelectedIndexChanged
        ' Here removing the selected item raises this with no selection; the delete selects another.
        If m_cbxCategories.SelectedIndex = -1 Then Exit Sub
        ' Refill the units view
        PopulateUnitsView()

        ' Set or cancel the timer for the categories if it has a time unit; while the form is
        ' inactive there is no timer, so the choice is kept for Activated
        If m_tmrDateFormula Is Nothing Then
            m_bolTimerEnabled = m_categories(m_cbxCategories.SelectedIndex).ContainsDateFormula()
        Else
            m_tmrDateFormula.Enabled = m_categories(m_cbxCategories.SelectedIndex).ContainsDateFormula()
        End If
    End Sub

    ' Sets up the unit display
    Private Sub PopulateUnitsView()
        ' Clear the units view if the category is empty
        If m_categories(m_cbxCategories.SelectedIndex).Count = 0 Then
            If m_lvwUnits.Items.Count > 0 Then m_lvwUnits.Items.Clear()
        Else
            ' With no base name, values are computed from the first unit.
            Dim strBaseName As String = m_categories(m_cbxCategories.SelectedIndex).BaseName

            ' Get the result
            If strBaseName Is Nothing Then
                ' If base name is nothing then default to the first unit
                ResetUnitsView(0, m_categories(m_cbxCategories.SelectedIndex)(0).Value)
            Else
                Dim intIndex As Integer = m_categories(m_cbxCategories.SelectedIndex).IndexOf(strBaseName)
                ResetUnitsView(intIndex, m_categories(m_cbxCategories.SelectedIndex)(intIndex).Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recalculates every unit from the unit at intIndex holding dblValue, sorts the category, then
    ''' rebuilds the view in category order. Row i of the list therefore always matches unit i of
    ''' the category, which delete, copy value and edit all rely on when they index the category
    ''' with SelectedIndices(0).
    ''' </summary>
    Private Sub ResetUnitsView(ByVal intIndex As Integer, ByVal dblValue As Double)
        ' Update the unit values
        Dim lvwListViewItem As System.Windows.Forms.ListViewItem
        Dim strResult As String
        Dim dblResult As Double

        With m_categories(m_cbxCategories.SelectedIndex)
            ' Units are updated before the sort because intIndex is a position in the unsorted
            ' order.
            .UpdateUnits(intIndex, dblValue)

            ' Sort the units
            .SortUnits(m_lvwUnits.ColumnSortAscending, m_lvwUnits.SortColumn)
        End With

        ' Disable redraw updating while adding units
        m_lvwUnits.BeginUpdate()

        ' Clear the units view
        m_lvwUnits.Items.Clear()

        Dim udtUnit As Unit

        For Each udtUnit In m_categories(m_cbxCategories.SelectedIndex)
            With udtUnit
                lvwListViewItem = New System.Windows.Forms.ListViewItem(.TypeAbb)
                lvwListViewItem.SubItems.Add(.Name)

                ' Check to make sure result is ok, if not use general formatting
                dblResult = .Value
                ' NFI uses "." as the decimal separator from frmMain_Load, so Double.Parse on the
                ' next line reads back the same text.
                strResult = dblResult.ToString("n" & .Precision, NFI)
                ' A value that needs more than 11 characters, or that rounds to zero, falls back
                ' to general format with Precision + 1 significant digits. For example, 0.0004
                ' with precision 2 gives "0.00", which parses to 0, so "G3" shows "0.0004". And
                ' 12345678.5 with precision 4 gives "12345678.5000" or longer, so "G5" shows
                ' "1.2346E+07".
                If strResult.Length > [Const].LISTVIEW_VALUE_MAX_CHARS OrElse Double.Parse(strResult, NFI) = 0 Then
                    dblResult = .Value
                    strResult = dblResult.ToString("G" & (.Precision + 1), NFI)
                End If

                lvwListViewItem.SubItems.Add(.Prefix & strResult & .Suffix)

                ' Add the item
                m_lvwUnits.Items.Add(lvwListViewItem)
            End With
        Next

        ' enable redraw and draw now
        m_lvwUnits.EndUpdate()
    End Sub

    Private Sub mnuItems_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuItems.Popup
        If Not m_shortCutsListView Is Nothing Then
            If m_shortCutsListView.Visible Then
                m_shortCutsListView.Visible = False
            End If
        End If

        ' Editing and deleting a unit needs a selected unit
        If m_lvwUnits.SelectedIndices.Count > 0 Then
            mnuItemsEditUnit.Enabled = True
        Else
            mnuItemsEditUnit.Enabled = False
        End If

        mnuItemsDeleteUnit.Enabled = mnuItemsEditUnit.Enabled
    End Sub

    Private Sub UnitsView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles m_cbxCategories.KeyDown, m_lvwUnits.KeyDown
        If e.Control AndAlso e.KeyCode = Windows.Forms.Keys.Q Then
            Me.Close()
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.Control AndAlso e.KeyCode = Windows.Forms.Keys.Q Then
            Me.Close()
        Else
            Select Case e.KeyCode
                Case Windows.Forms.Keys.Up, Windows.Forms.Keys.Down
                    e.Handled = True

                    ' Up retrieves Next and Down retrieves Previous; ProcessKeyFilter uses the
                    ' same mapping.
                    If e.KeyCode = Windows.Forms.Keys.Up Then
                        RetrieveHistory(ResultsHistory.Retreive.Next)
                    Else
                        RetrieveHistory(ResultsHistory.Retreive.Previous)
                    End If
            End Select
        End If
    End Sub

    Private Sub ProcessKeyFilter(ByVal up As Boolean) Handles m_keyFilter.ArrowKey_Pressed
        If up Then
            RetrieveHistory(ResultsHistory.Retreive.Next)
        Else
            RetrieveHistory(ResultsHistory.Retreive.Previous)
        End If
    End Sub

    Private Sub Function_Clicked(ByVal func As String) Handles m_shortCutsListView.FunctionList_clicked
        'Gets called whenever someone clicks on a function from the function
        ' shortcut panel
        m_tbxDisplay.Focus()
        DisplayInput(func)
    End Sub

#End Region

#End Region

#Region " Form Closing "

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Closed by the orientation check before Load made the memories: nothing to save.
        If cmuMemory Is Nothing Then Exit Sub
        ' Save all memories
        Dim strMemories As String = Nothing, mnuItem As System.Windows.Forms.MenuItem
        For Each mnuItem In cmuMemory.MenuItems
            ' Saved as "v1|v2|…|v8" in menu order; strMemories starts as Nothing, which VB
            ' concatenation treats as "".
            strMemories += mnuItem.Text.Substring(4) & "|"
        Next
        strMemories = strMemories.TrimEnd("|"c)

        ' Save the configuration file
        Config.SaveConfigFile(m_categories, strMemories, m_lvwUnits.Columns(0).Width.ToString & "|" & m_lvwUnits.Columns(1).Width.ToString & "|" & m_lvwUnits.Columns(2).Width.ToString)
    End Sub

#End Region

#Region " Tool Functions "

    ' Inserts the value of the activated unit into the display
    Private Sub ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_lvwUnits.ItemActivate
        ' The value is inserted if a result is displayed, text is selected, the cursor
        ' is at the start of the display or the character before the cursor is an operator

        ' Flag used to mark when to insert the unit value
        Dim bolCopy As Boolean = False

        ' If a result is displayed then clear the display
        If m_infoBar.ResultDisplayed AndAlso Not m_tbxDisplay.Focused Then
            m_tbxDisplay.Text = ""
            ' Flag it up
            bolCopy = True
        End If

        If Not bolCopy AndAlso m_tbxDisplay.SelectionLength > 0 Then bolCopy = True

        ' Check if cursor is at the start of the input textbox
        If Not bolCopy AndAlso m_tbxDisplay.SelectionStart = 0 Then bolCopy = True

        ' Check if an operator is before the cursor
        If Not bolCopy AndAlso "÷(+-/*^".IndexOf(m_tbxDisplay.Text.Chars(m_tbxDisplay.SelectionStart - 1)) > -1 Then bolCopy = True

        If bolCopy Then
            Dim udtUnit As CALConvert.Unit = m_categories(m_cbxCategories.SelectedIndex)(m_lvwUnits.SelectedIndices(0))
            With Me
                .DisplayInput(FormattedResult(udtUnit.Value, udtUnit.Precision, 12))
            End With
        End If
    End Sub

    Private Sub ObjectLayout(ByVal layout As CALConvert.Layout)
        ' Position and style the display
        With m_tbxDisplay
            ' Only a multiline text box takes the layout's height here; one line is sized to its font.
            .Multiline = True
            .Bounds = layout.Display.Bounds
            .BackColor = layout.Display.BackColor
            .ForeColor = layout.Display.ForeColor
            ' The previous font is not disposed: until a layout is set it is the form's own.
            .Font = layout.Display.Font
        End With

        ' Place the information bar at the bottom of the display
        With m_infoBar
            .BackColor = m_tbxDisplay.BackColor
            .ResultFont = m_tbxDisplay.Font
            ' Covers the lower half of the display, inset by 1 pixel. A display at Left 5, Top 10,
            ' Width 200, Height 40 gives Left 6, Top 10 + 40 - 1 - 20 + 2 = 31, Width 198, Height
            ' 18.
            .Bounds = New Rectangle(m_tbxDisplay.Left + 1, m_tbxDisplay.Top + m_tbxDisplay.Height - 1 - m_tbxDisplay.Height \ 2 + 2, m_tbxDisplay.Width - 2, m_tbxDisplay.Height \ 2 - 2)
            .BringToFront()
        End With

        ' Position the category combobox
        With m_cbxCategories
            .Bounds = layout.Category.Bounds
            .Font = layout.Category.Font
        End With

        ' Position the units view
        With m_lvwUnits
            .Bounds = layout.UnitsView.bounds
            .Font = layout.UnitsView.Font
        End With

        ' Buttons are drawn onto the background bitmap; OnPaint copies from it and never draws the
        ' buttons directly.
        Dim G As Graphics = Graphics.FromImage(m_bmpBackground)
        With G
            ' Clear bitmap to background color
            .Clear(Color.AliceBlue)

            ' Draw all buttons to the bitmap
            m_buttons = layout.Buttons
            Dim intLoop As Integer
            For intLoop = 0 To m_buttons.Count - 1
                .DrawImage(m_buttons(intLoop).Bitmap, m_buttons(intLoop).X, m_buttons(intLoop).Y)
            Next
            .Dispose()
        End With
    End Sub

    ' Enables the user to enter a function into the display and evaluate it
    Private Sub DisplayInput(ByVal strInput As String)
        ' Empty input is ignored, which also protects the Chars(0) reads below.
        If strInput.Length = 0 Then Exit Sub

        ' Command or function
        If strInput.Chars(0) = "[" Then
            ' A command has been sent through, the display needs processing
            Select Case strInput.ToUpper
                Case "[AC]"
                    ' Clear
                    m_tbxDisplay.Focus()
                    m_tbxDisplay.SelectAll()
                    ClipboardEx.TextBoxClear()
                    Exit Sub
                Case "[DEL]"
                    ' Clear the last key press or erase the selected text
                    KeyboardEx.SendKey(CByte(Windows.Forms.Keys.Back))
                    Exit Sub
                Case "[ENTER]"
                    ' Execute the expression and display the result
                    Dim dblResult As Double
                    Dim bolEvaluate As Boolean = False

                    Try
                        ' Only CalcExpressionException is caught here, and it supplies the message
                        ' plus the Start and Length of the bad part; any other exception
                        ' propagates.
                        dblResult = m_calc.Expression(m_tbxDisplay.Text)

                        ' Expression evaluated correctly
                        bolEvaluate = True
                    Catch cee As CalcExpressionException
                        m_infoBar.SetResult(cee.Message)

                        ' Position selection on error
                        m_tbxDisplay.SelectionStart = cee.Start
                        ' A zero Length only moves the cursor to the error position.
                        If cee.Length > 0 Then m_tbxDisplay.SelectionLength = cee.Length
                    End Try

                    If bolEvaluate Then
                        m_infoBar.SetResult(dblResult)

                        ' Enable the copy result and memory in buttons
                        tbbCopy.Enabled = True
                        tbbMemoryIn.Enabled = True

                        ' Add result to results history so it can be retreived
                        ' from the arrow keys
                        m_resultsHistory.Add(m_tbxDisplay.Text)

                        ' Update answer register
                        m_calc.Symbols.Item("ANS") = m_infoBar.GetResult()

                        ' If unit selected update it
                        If m_lvwUnits.SelectedIndices.Count > 0 Then
                            ' Only units whose type column is "X" or "V" take the new result as
                            ' their value.
                            If m_lvwUnits.Items(m_lvwUnits.SelectedIndices(0)).Text = "X" OrElse _
                                    m_lvwUnits.Items(m_lvwUnits.SelectedIndices(0)).Text = "V" Then

                                Dim strUnit As String = m_lvwUnits.Items(m_lvwUnits.SelectedIndices(0)).SubItems(1).Text
                                ResetUnitsView(m_lvwUnits.SelectedIndices(0), m_infoBar.GetResult)

                                ' Reselect the unit
                                UnitsViewEnsureVisible(strUnit)
                                m_lvwUnits.EndUpdate()
                            End If
                        End If

                        ' Select the expression so new input replaces it
                        m_tbxDisplay.SelectAll()
                    End If

                    Exit Sub
                Case "[OFF]"
                    Close()
                    Exit Sub
                Case "[SHIFT]"
                    ' Let the button collection handle this for us.
                    If m_buttons.State = ButtonCollection.ButtonState.Shift Then
                        m_buttons.State = ButtonCollection.ButtonState.None
                    Else
                        m_buttons.State = ButtonCollection.ButtonState.Shift
                    End If

                    ' Redraw the buttons
                    SetUpShift()
                    Exit Sub
                Case "[SHIFTLOCK]"
                    ' Let the button collection handle this for us.
                    If m_buttons.State = ButtonCollection.ButtonState.ShiftLock Then
                        m_buttons.State = ButtonCollection.ButtonState.None
                    Else
                        m_buttons.State = ButtonCollection.ButtonState.ShiftLock
                    End If


                    ' Redraw the buttons
                    SetUpShift()
                    Exit Sub
            End Select
        Else
            ' Add number or function to textbox

            ' Delete text if result is displayed
            Dim bolSetFocus As Boolean = False
            ' Clearing the display only applies when it is not focused; the result is cleared
            ' either way below.
            If m_infoBar.ResultDisplayed And Not m_tbxDisplay.Focused Then
                m_tbxDisplay.Text = ""
                bolSetFocus = True
            End If

            If m_infoBar.ResultDisplayed Then
                m_infoBar.ClearResult()
                tbbCopy.Enabled = False
                tbbMemoryIn.Enabled = False
            End If

            ' If whole display selected then delete
            If m_tbxDisplay.TextLength > 0 AndAlso m_tbxDisplay.SelectionLength = m_tbxDisplay.TextLength Then
                ' Text that is entirely selected is replaced, so RetrieveHistory's SelectAll makes
                ' the history entry replace the input.
                m_tbxDisplay.Text = ""
            End If

            ' An operator on an empty display works on the last answer
            If m_tbxDisplay.Text = "" And _
                   "+-/÷\*^!<>=%".IndexOf(strInput.Chars(0)) > -1 Then
                m_tbxDisplay.Text = "Ans" & strInput
                m_tbxDisplay.SelectionStart = m_tbxDisplay.TextLength
                m_tbxDisplay.Focus()
                Exit Sub
            ElseIf strInput = "-" AndAlso m_tbxDisplay.Text.ToUpper = "ANS-" Then
                ' special case: Ans- take the negation
                m_tbxDisplay.Text = "-"
                m_tbxDisplay.SelectionStart = m_tbxDisplay.TextLength
                m_tbxDisplay.Focus()
                Exit Sub
            Else
                m_tbxDisplay.Focus()
            End If
        End If

        ' Is the text a function
        Dim intFunctionPosition As Integer
        ' The cursor goes just after the first "(". Inserting "Sin()" at position 3 puts it at 3 +
        ' 3 + 1 = 7, inside the parentheses.
        intFunctionPosition = strInput.IndexOf("("c)

        ' Get the user's cursor position
        Dim intUserSelection As Integer
        intUserSelection = m_tbxDisplay.SelectionStart

        ' Now insert the text at the users cursor
        If m_tbxDisplay.SelectionLength > 0 Then
            ' With a selection, the inserted text replaces it; otherwise it goes in at the cursor.
            m_tbxDisplay.Text = m_tbxDisplay.Text.Substring(0, intUserSelection) & _
                strInput & m_tbxDisplay.Text.Substring(intUserSelection + m_tbxDisplay.SelectionLength, _
                m_tbxDisplay.TextLength - (intUserSelection + m_tbxDisplay.SelectionLength))
        Else
            m_tbxDisplay.Text = m_tbxDisplay.Text.Substring(0, intUserSelection) & _
                strInput & m_tbxDisplay.Text.Substring(intUserSelection, m_tbxDisplay.TextLength - intUserSelection)
        End If

        'Set User Selection
        If intFunctionPosition > -1 Then
            ' If a function has been inserted then position the cursor 
            ' after the opening parenthesis
            m_tbxDisplay.SelectionStart = intUserSelection + intFunctionPosition + 1
        Else
            ' Else place the cursor to the end of the inserted text
            m_tbxDisplay.SelectionStart = intUserSelection + strInput.Length
        End If
    End Sub

    ' Selects the named unit and scrolls it into view
    Private Sub UnitsViewEnsureVisible(ByVal unit As String)
        Dim intIndex As Integer
        For intIndex = 0 To m_lvwUnits.Items.Count - 1
            If m_lvwUnits.Items(intIndex).SubItems(1).Text = unit Then
                m_lvwUnits.Items(intIndex).Selected = True
                m_lvwUnits.EnsureVisible(intIndex)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Any edit clears the displayed result and disables copy and memory in.
    ''' </summary>
    Private Sub Display_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tbxDisplay.TextChanged
        If m_infoBar.ResultDisplayed Then
            m_infoBar.ClearResult()
            tbbCopy.Enabled = False
            tbbMemoryIn.Enabled = False
        End If
    End Sub

#End Region

#Region " Shift Key Handler "

    ''' <summary>
    ''' State None turns off every shifted button; Shift or ShiftLock turns them on. Each change is
    ''' drawn to the bitmap and to the screen.
    ''' </summary>
    Private Sub SetUpShift()
        Dim G As Graphics
        Dim intLoop As Integer
        Dim bt As CALConvert.Button

        If m_buttons.State = ButtonCollection.ButtonState.None Then
            ' Reverse each shift button
            For intLoop = 0 To m_buttons.Count - 1
                bt = m_buttons(intLoop)
                With bt
                    ' Does the button have a shift state, and is shift on
                    If .IsShiftAvailable AndAlso .Shift Then
                        ' Set button state to shift off
                        .Shift = False
                        m_infoBar.Shift = False

                        ' Save button back to bitmap
                        G = Graphics.FromImage(m_bmpBackground)
                        G.DrawImage(.Bitmap, .X, .Y)
                        G.Dispose()

                        ' Redraw button to screen
                        G = Me.CreateGraphics
                        G.DrawImage(.Bitmap, .X, .Y)
                        G.Dispose()
                    End If
                End With
            Next
        Else
            ' Reverse each shift button
            For intLoop = 0 To m_buttons.Count - 1
                bt = m_buttons(intLoop)
                With bt
                    ' Does the button have a shift state, and is shift off
                    If .IsShiftAvailable AndAlso Not .Shift Then

                        ' Set button state to shift on
                        .Shift = True
                        m_infoBar.Shift = True

                        ' Save button back to bitmap
                        G = Graphics.FromImage(m_bmpBackground)
                        G.DrawImage(.Bitmap, .X, .Y)
                        G.Dispose()

                        ' Redraw button to screen
                        G = Me.CreateGraphics
                        G.DrawImage(.Bitmap, .X, .Y)
                        G.Dispose()
                    End If
                End With
            Next
        End If
    End Sub

#End Region

#Region " Category Functions "

    ''' <summary>
    ''' The timer is stopped while the view is rebuilt and restarted afterwards. The selected unit
    ''' is kept by name because every row is recreated.
    ''' </summary>
    Private Sub TickTimeout(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_tmrDateFormula.Tick
        ' Stop the timer
        m_tmrDateFormula.Enabled = False

        ' Store selected unit
        Dim strUnit As String = Nothing
        If m_lvwUnits.SelectedIndices.Count > 0 Then strUnit = m_lvwUnits.Items(m_lvwUnits.SelectedIndices(0)).SubItems(1).Text

        ' Refresh units view
        PopulateUnitsView()

        ' Reselect the previously selected unit
        If Not strUnit Is Nothing Then UnitsViewEnsureVisible(strUnit)

        ' Restart the timer
        m_tmrDateFormula.Enabled = True
    End Sub

#End Region

#Region " Events from infobar "

    ''' <summary>
    ''' Keeps Options, the calculator and any displayed trig result in step with the info bar's
    ''' angle format.
    ''' </summary>
    Private Sub AngleFormatChange() Handles m_infoBar.AngleFormatChanged
        ' Save state of new angle format
        Options.AngleFormat = m_infoBar.AngleFormat

        ' Update calculator
        m_calc.AngleType = Options.AngleFormat

        ' Recalculate anywhere necessary
        AngleFormatCheck()
    End Sub

#End Region

#Region " Angle Format & Calc "

    Private Sub AngleFormatCheck()
        Dim strFunction As String = m_tbxDisplay.Text.ToUpper
        If m_infoBar.ResultDisplayed Then
            ' Now find out if there is a trig function
            If strFunction.IndexOf("SIN ") > -1 OrElse strFunction.IndexOf("SIN(") > -1 OrElse _
            strFunction.IndexOf("COS ") > -1 OrElse strFunction.IndexOf("COS(") > -1 OrElse _
            strFunction.IndexOf("TAN ") > -1 OrElse strFunction.IndexOf("TAN(") > -1 Then

                ' Put the cursor at the end of the equation
                m_tbxDisplay.SelectionStart = m_tbxDisplay.TextLength

                ' Recalculate
                DisplayInput("[ENTER]")
            End If
        End If
    End Sub

#End Region

#Region " Timer Activation Handlers "

    Private Sub frmMain_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        ' Stop the unit display timer while the form is inactive
        m_bolTimerEnabled = m_tmrDateFormula.Enabled
        ' The timer is disposed while the form is inactive; m_bolTimerEnabled records whether to
        ' start it again.
        If m_tmrDateFormula.Enabled Then
            m_tmrDateFormula.Enabled = False
            m_tmrDateFormula.Dispose()
            m_tmrDateFormula = Nothing
        End If
    End Sub

    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Restart the unit display timer if it was running
        If m_tmrDateFormula Is Nothing Then
            ' Assigning the WithEvents field re-wires TickTimeout to the new timer. The direct
            ' call refreshes at once and enables the timer.
            m_tmrDateFormula = New System.Windows.Forms.Timer
            m_tmrDateFormula.Interval = TIMEOUT
            If m_bolTimerEnabled Then TickTimeout(Nothing, Nothing)
        End If
    End Sub

#End Region

#Region " Registration functions "

    ''' <summary>
    ''' Returns True only when BFR is already 488. It returns False even if the user completes the
    ''' nag form, so the action has to be chosen again.
    ''' </summary>
    Private Function CheckEDTimeUnit() As Boolean
        ' Returns True if the program is registered. Otherwise shows the nag screen,
        ' removes the register menu item if the user registers, and returns False.
        If BFR <> 488 Then
            Dim frm As New frmNag
            frm.Text = Me.Text
            Me.Text = ""
            If frm.ShowDialog = Windows.Forms.DialogResult.OK Then
                BFR = 488
                mnuTools.MenuItems.Remove(m_mnuToolsRegister)
            End If
            Me.Text = frm.Text

            If Not Me.Focus Then Activate(Me.Text)

            frm.Dispose()
            frm = Nothing
            Return False
        End If
        Return True
    End Function

#End Region

#End Region

End Class
