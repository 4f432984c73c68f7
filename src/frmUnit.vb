' A six-page wizard dialog that creates a unit in a category or edits an existing one. It steps
' through category, name, type with its convert-from unit, value or formulas, prefix and suffix,
' and decimal places. Each page is a panel built in the Load handler, and btnNext_Click and
' btnBack_Click show or hide these panels while tracking the page in iPage. Work is done on
' copies: in edit mode oCategories is cloned, page 2 builds mNewCategories from it with the unit
' added and renamed references rewritten, and page 4 validates and evaluates the expressions
' there. The caller reads the outcome through the Categories and Name properties once the dialog
' returns OK.
Imports System.Text.RegularExpressions

Public Class frmUnit

    ''' <summary>
    ''' Characters refused in a unit name on page 2; the error message lists all of them, and square
    ''' brackets are also the delimiters of unit references in expressions.
    ''' </summary>
    Private ReadOnly FORMULA_CHARS() As Char = {"!"c, "@"c, "#"c, "$"c, "%"c, "^"c, "&"c, "*"c, "["c, "]"c, ","c, "."c, "'"c, """"c}
    ''' <summary>
    ''' Same characters as the symbol list in mnuEditInsertSymbol_Click; btnInsertInsert_Click
    ''' compares the insert list's first item with the first character here to tell symbols from
    ''' unit names.
    ''' </summary>
    Private Const SUFFIX As String = "°²³$£€¥"
    Private Const MAX_UNIT_PAGES As Integer = 4
    ''' <summary>
    ''' Characters that may stand next to an x for ReplaceX to treat it as the formula variable;
    ''' ReplaceX adds "(" as a left neighbour and ")" as a right neighbour to this set.
    ''' </summary>
    Private Const UNIT_CHARS As String = " ,.+-/÷\*^!<>=%"

    ''' <summary>
    ''' One panel per page (pnlFirst, pnlName, pnlType, pnlExpre, pnlPrefSuff, pnlDP for pages 1 to
    ''' 6), each positioned, captioned and parented in frmUnit_Load.
    ''' </summary>
    Private pnlFirst As New System.Windows.Forms.Panel
    Private lblCategory As New System.Windows.Forms.Label
    Public WithEvents lbxCategory As New System.Windows.Forms.ListBox
    Private pnlName As New System.Windows.Forms.Panel
    Private lblName As New System.Windows.Forms.Label
    Private WithEvents tbxName As New System.Windows.Forms.TextBox
    Private pnlType As New System.Windows.Forms.Panel
    Private lblDescription As New System.Windows.Forms.Label
    Private WithEvents cbxType As New System.Windows.Forms.ComboBox
    Private lblConvertUsing As New System.Windows.Forms.Label
    Private WithEvents cbxConvertFrom As New System.Windows.Forms.ComboBox
    Private pnlPrefSuff As New System.Windows.Forms.Panel
    Private lblPrefix As New System.Windows.Forms.Label
    Private WithEvents tbxPrefix As New System.Windows.Forms.TextBox
    Private lblSuffix As New System.Windows.Forms.Label
    Private WithEvents tbxSuffix As New System.Windows.Forms.TextBox
    Private pnlExpre As New System.Windows.Forms.Panel
    Private lblExpression As New System.Windows.Forms.Label
    Private WithEvents tbxExpression1 As New System.Windows.Forms.TextBox
    Private lblConvertFrom As New System.Windows.Forms.Label
    Private WithEvents tbxExpression2 As New System.Windows.Forms.TextBox
    Private WithEvents ckbIsFormula As New System.Windows.Forms.CheckBox
    Private pnlDP As New System.Windows.Forms.Panel
    Private lblDP As New System.Windows.Forms.Label
    Private WithEvents nudDP As New System.Windows.Forms.NumericUpDown
    Private lblType As System.Windows.Forms.Label
    Private TextBox1 As System.Windows.Forms.TextBox
    Private alItems As New ArrayList
    Private mUnit As Unit
    ''' <summary>
    ''' True when the unit is a conversion unit with nothing to convert from, so the expression page
    ''' asks for an initial value instead of a factor; set in Load and in
    ''' lbxCategory_SelectedIndexChanged.
    ''' </summary>
    Private bInitialValue As Boolean
    ''' <summary>
    ''' Current wizard page, 1 to 6; drives btnNext_Click, btnBack_Click, the "(n/6)" page title and
    ''' the help anchor.
    ''' </summary>
    Private iPage As Integer = 1
    ''' <summary>
    ''' Prompt of the expression page, kept so btnBack_Click can restore the panel title when
    ''' returning to page 4.
    ''' </summary>
    Private sExpressionPromt As String
    ''' <summary>
    ''' Formulas after ReplaceX: index 0 is FormulaTo (this unit, with x standing for the
    ''' convert-from unit) and index 1 is FormulaFrom (the convert-from unit, with x standing for
    ''' this unit).
    ''' </summary>
    Private asFormulas(1) As String
    ''' <summary>
    ''' Working copy built on page 2 from oCategories with the unit added; the caller receives it
    ''' through the Categories property.
    ''' </summary>
    Private mNewCategories As Categories
    ''' <summary>
    ''' The unit being built: a clone of mActualUnit when editing, otherwise a new Constant with an
    ''' empty name.
    ''' </summary>
    Private mNewUnit As Unit
    ''' <summary>
    ''' The unit being edited, taken from the caller's categories; Nothing when a new unit is
    ''' created.
    ''' </summary>
    Private mActualUnit As Unit
    ''' <summary>
    ''' The caller's categories; in edit mode Load replaces this with a clone from which the edited
    ''' unit is removed, so lookups in its starting category no longer see it.
    ''' </summary>
    Private oCategories As Categories
    Private mCurrentCategory As Integer
    ''' <summary>
    ''' Text box that edit commands and insertions act on, chosen when the Edit menu or context menu
    ''' opens.
    ''' </summary>
    Private oTextBox As TextBox

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Opens the wizard for a new unit; -1 means no existing unit is edited.
    ''' </summary>
    Public Sub New(ByVal categories As Categories, ByVal currentCategory As Integer)
        Me.New(categories, currentCategory, -1)
    End Sub

    ''' <summary>
    ''' A currentUnit of 0 or more selects edit mode by storing that unit of the given category in
    ''' mActualUnit.
    ''' </summary>
    Public Sub New(ByVal categories As Categories, ByVal currentCategory As Integer, ByVal currentUnit As Integer)
        Me.New()
        oCategories = categories
        mCurrentCategory = currentCategory
        If currentUnit > -1 Then
            mActualUnit = categories.Item(currentCategory).Item(currentUnit)
        End If
    End Sub

    ''' <summary>
    ''' Targets the focused text box, falling back to tbxExpression2 when none of the other four has
    ''' focus, then enables each command from that box's undo state, selection, length and the
    ''' clipboard. The Insert caption names what will be inserted, and cmuMainInsert_Click reads it
    ''' back.
    ''' </summary>
    Private Sub cmuMain_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmuMain.Popup
        If tbxName.Focused Then
            oTextBox = tbxName
        ElseIf tbxPrefix.Focused Then
            oTextBox = tbxPrefix
        ElseIf tbxSuffix.Focused Then
            oTextBox = tbxSuffix
        ElseIf tbxExpression1.Focused Then
            oTextBox = tbxExpression1
        Else
            oTextBox = tbxExpression2
        End If
        cmuMainUndo.Enabled = TextBoxCanUndo()
        cmuMainCut.Enabled = oTextBox.SelectionLength > 0
        cmuMainCopy.Enabled = oTextBox.SelectionLength > 0
        cmuMainPaste.Enabled = IsDataAvailable
        cmuMainSelectAll.Enabled = oTextBox.TextLength > 0
        cmuMainClear.Enabled = oTextBox.SelectionLength > 0
        If tbxExpression1.Focused OrElse tbxExpression2.Focused Then
            cmuMainInsert.Text = "Insert Unit…"
        Else
            cmuMainInsert.Text = "Insert Symbol…"
        End If
    End Sub

    Private Sub cmuMainInsert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmuMainInsert.Click
        ' Character 7 of the caption is "U" in "Insert Unit…" and "S" in "Insert Symbol…", so the
        ' caption set in cmuMain_Popup picks the action.
        If DirectCast(sender, MenuItem).Text(7) = "U"c Then
            mnuEditInsertUnit_Click(Nothing, Nothing)
        Else
            mnuEditInsertSymbol_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the target as the context menu does, but disables every command when no text field
    ''' has focus. Insert Unit is offered only in the expression boxes and not for Constant units;
    ''' Insert Symbol only in the name, prefix and suffix boxes.
    ''' </summary>
    Private Sub mnuEdit_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEdit.Popup
        If tbxName.Focused OrElse tbxPrefix.Focused OrElse tbxSuffix.Focused OrElse tbxExpression1.Focused OrElse tbxExpression2.Focused Then
            If tbxName.Focused Then
                oTextBox = tbxName
            ElseIf tbxPrefix.Focused Then
                oTextBox = tbxPrefix
            ElseIf tbxSuffix.Focused Then
                oTextBox = tbxSuffix
            ElseIf tbxExpression1.Focused Then
                oTextBox = tbxExpression1
            Else
                oTextBox = tbxExpression2
            End If
            mnuEditUndo.Enabled = TextBoxCanUndo()
            mnuEditCut.Enabled = oTextBox.SelectionLength > 0
            mnuEditCopy.Enabled = oTextBox.SelectionLength > 0
            mnuEditPaste.Enabled = IsDataAvailable
            mnuEditSelectAll.Enabled = oTextBox.TextLength > 0
            mnuEditClear.Enabled = oTextBox.SelectionLength > 0
            If tbxExpression1.Focused OrElse tbxExpression2.Focused Then
                mnuEditInsertUnit.Enabled = Not (CType(cbxType.SelectedItem, UnitType) = UnitType.Constant)
                mnuEditInsertSymbol.Enabled = False
            Else
                mnuEditInsertUnit.Enabled = False
                mnuEditInsertSymbol.Enabled = True
            End If
        Else
            mnuEditUndo.Enabled = False
            mnuEditCut.Enabled = False
            mnuEditCopy.Enabled = False
            mnuEditPaste.Enabled = False
            mnuEditSelectAll.Enabled = False
            mnuEditClear.Enabled = False
            mnuEditInsertUnit.Enabled = False
            mnuEditInsertSymbol.Enabled = False
        End If
    End Sub

    Private Sub mnuEditUndo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditUndo.Click, cmuMainUndo.Click
        TextBoxUndo()
    End Sub

    Private Sub mnuEditCut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditCut.Click, cmuMainCut.Click
        TextBoxCut()
    End Sub

    Private Sub mnuEditCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditCopy.Click, cmuMainCopy.Click
        TextBoxCopy()
    End Sub

    Private Sub mnuEditPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditPaste.Click, cmuMainPaste.Click
        TextBoxPaste()
    End Sub

    Private Sub mnuEditClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditClear.Click, cmuMainClear.Click
        TextBoxClear()
    End Sub

    Private Sub mnuEditSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditSelectAll.Click, cmuMainSelectAll.Click
        oTextBox.SelectAll()
    End Sub

    ''' <summary>
    ''' Lists the units of the selected category in mNewCategories that the chosen type may
    ''' reference, sorted by name, and opens the insert panel; mNewCategories exists only once page
    ''' 2 has been passed.
    ''' </summary>
    Private Sub mnuEditInsertUnit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditInsertUnit.Click
        lvwInsertItems.Items.Clear()
        Dim Constants As New ArrayList
        Dim Conversions As New ArrayList
        Dim Variables As New ArrayList
        Dim units As Unit
        For Each units In mNewCategories.Item(lbxCategory.SelectedIndex)
            ' ConversionFormula units are grouped with plain Conversion units; Result units are
            ' never collected.
            Select Case units.Type
                Case UnitType.Constant
                    Constants.Add(units.Name)
                Case UnitType.Conversion, UnitType.ConversionFormula
                    Conversions.Add(units.Name)
                Case UnitType.Variable
                    Variables.Add(units.Name)
            End Select
        Next
        Dim names As New ArrayList
        ' Variable units may insert constants, conversion units constants and variables, and
        ' result units all three groups; a Constant unit gets an empty list.
        Select Case CType(cbxType.SelectedItem, UnitType)
            Case UnitType.Variable
                names.AddRange(Constants)
            Case UnitType.Conversion, UnitType.ConversionFormula
                names.AddRange(Constants)
                names.AddRange(Variables)
            Case UnitType.Result
                names.AddRange(Constants)
                names.AddRange(Variables)
                names.AddRange(Conversions)
        End Select
        ' With nothing to offer, focus returns to the text box and the insert panel stays hidden.
        If names.Count = 0 Then
            MsgBox("There are no units available to insert.", MsgBoxStyle.Exclamation)
            oTextBox.Focus()
            Return
        End If
        names.Sort()
        Dim unitName As String
        For Each unitName In names
            lvwInsertItems.Items.Add(New ListViewItem(unitName))
        Next
        pnlInsert.Visible = True
    End Sub

    Private Sub mnuEditInsertSymbol_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEditInsertSymbol.Click
        Const Symbols As String = "°²³$£€¥"
        ' The symbol list is rebuilt and its first symbol selected unless the list already has the
        ' first symbol selected, in which case list and selection are left as they are.
        If lvwInsertItems.Items.Count = 0 OrElse lvwInsertItems.SelectedIndices.Count = 0 OrElse _
            lvwInsertItems.Items(lvwInsertItems.SelectedIndices(0)).Text <> _
            Symbols.Chars(0) Then

            lvwInsertItems.Items.Clear()
            ' Iterating a String yields each Char, converted here to a one-character String.
            For Each symbol As String In Symbols
                lvwInsertItems.Items.Add(New ListViewItem(symbol))
            Next
            lvwInsertItems.Items(0).Selected = True
            lvwInsertItems.Focus()
        End If
        pnlInsert.Visible = True
    End Sub

    Private Sub frmUnit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        pbxHelp.Image = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("CALConvert.Help.png"))
        Dim requiredIn As String = Nothing
        ' In edit mode the usage check runs on the caller's categories before cloning; the unit is
        ' then removed from the clone, so the name check and the convert-from list see only the
        ' other units.
        If mActualUnit IsNot Nothing Then
            lblPageTitle.Text = "Edit Unit (1/6)"
            lblPanelTitle.Text = "Select category for unit"
            mNewUnit = mActualUnit.Clone
            ' requiredIn names where the unit is used, or is Nothing; when set, changing category
            ' and type is blocked further down.
            requiredIn = CheckIfUnitIsUsed(Me.oCategories.Item(Me.mCurrentCategory), oCategories.Item(Me.mCurrentCategory).IndexOf(mActualUnit.Name))
            Me.oCategories = oCategories.Clone
            Me.oCategories.Item(Me.mCurrentCategory).RemoveAt(oCategories.Item(Me.mCurrentCategory).IndexOf(mNewUnit.Name))
        Else
            lblPageTitle.Text = "New Unit (1/6)"
            lblPanelTitle.Text = "Select category for new unit"
            mNewUnit = New Unit(UnitType.Constant, "")
        End If

        ' Every page panel gets the same top-left corner below the title area, and only the
        ' current page's panel is meant to be visible.
        pnlFirst.Bounds = New System.Drawing.Rectangle(0, 40, 240, 112)
        pnlFirst.BackColor = [Const].BACK_COLOUR
        pnlFirst.Parent = Me

        lblCategory.Bounds = New System.Drawing.Rectangle(4, 10, 64, 16)
        lblCategory.Parent = pnlFirst

        lbxCategory.Visible = False
        lbxCategory.Bounds = New System.Drawing.Rectangle(64, 8, 168, 93)
        lbxCategory.Parent = pnlFirst
        lbxCategory.BringToFront()

        Dim oCategory As Category
        For Each oCategory In oCategories
            lbxCategory.Items.Add(oCategory.Name)
        Next oCategory

        ' Setting the index raises lbxCategory_SelectedIndexChanged, which fills the convert-from
        ' list and may set bInitialValue before the type page is built.
        lbxCategory.SelectedIndex = Me.mCurrentCategory

        ' Comparing a String with Nothing treats Nothing as an empty string, so an empty
        ' requiredIn also counts as not required. When it is required, the explanation replaces
        ' the label and the category list stays hidden.
        If requiredIn <> Nothing Then
            lblCategory.Size = New Size(224, 50)
            lblCategory.Text = "Option to change category is not available for " & mActualUnit.Name & " because it is required in " & requiredIn & "."
        Else
            lblCategory.Text = "Category:"
            lbxCategory.Visible = True
        End If

        pnlName.Bounds = New System.Drawing.Rectangle(0, 40, 240, 88)
        pnlName.BackColor = [Const].BACK_COLOUR
        pnlName.Parent = Me
        pnlName.Visible = False

        lblName.Bounds = New System.Drawing.Rectangle(22, 10, 48, 16)
        lblName.Text = "Name:"
        lblName.Parent = pnlName

        tbxName.Bounds = New System.Drawing.Rectangle(64, 8, 168, 20)
        tbxName.MaxLength = 25
        tbxName.Parent = pnlName
        tbxName.BringToFront()
        tbxName.Text = mNewUnit.Name
        tbxName.ContextMenu = Me.cmuMain

        pnlType.Bounds = New System.Drawing.Rectangle(0, 40, 240, 112)
        pnlType.BackColor = [Const].BACK_COLOUR
        pnlType.Parent = Me
        pnlType.Visible = False

        lblDescription.Bounds = New System.Drawing.Rectangle(50, 10, 40, 16)
        lblDescription.Parent = pnlType

        cbxType.Bounds = New System.Drawing.Rectangle(84, 8, 148, 20)
        cbxType.Parent = pnlType
        cbxType.Items.Add(UnitType.Constant)
        cbxType.Items.Add(UnitType.Conversion)
        cbxType.Items.Add(UnitType.Result)
        cbxType.Items.Add(UnitType.Variable)
        ' ConversionFormula is not offered as a type; such units show as Conversion, and the Use
        ' formula box is checked further down.
        If mNewUnit.Type = UnitType.ConversionFormula Then
            cbxType.SelectedItem = UnitType.Conversion
        Else
            cbxType.SelectedItem = mNewUnit.Type
        End If
        cbxType.BringToFront()

        lblConvertUsing.Bounds = New System.Drawing.Rectangle(4, 34, 88, 32)
        lblConvertUsing.Font = New System.Drawing.Font("Tahoma", 9, System.Drawing.FontStyle.Regular)
        lblConvertUsing.Text = "Convert from:"
        lblConvertUsing.Parent = pnlType

        cbxConvertFrom.Bounds = New System.Drawing.Rectangle(84, 32, 148, 20)
        cbxConvertFrom.Parent = pnlType
        cbxConvertFrom.BringToFront()

        If requiredIn <> Nothing Then
            lblDescription.Bounds = New System.Drawing.Rectangle(4, 10, 232, 50)
            lblDescription.Text = "Option to change unit type is not available for this unit because it is required in " & requiredIn & "."
            cbxType.Visible = False
            lblConvertUsing.Visible = False
            cbxConvertFrom.Visible = False
        Else
            lblDescription.Text = "Type:"
        End If

        pnlPrefSuff.Bounds = New System.Drawing.Rectangle(0, 40, 240, 112)
        pnlPrefSuff.BackColor = [Const].BACK_COLOUR
        pnlPrefSuff.Parent = Me
        pnlPrefSuff.Visible = False

        lblPrefix.Bounds = New System.Drawing.Rectangle(22, 10, 40, 16)
        lblPrefix.Text = "Prefix:"
        lblPrefix.Parent = pnlPrefSuff

        tbxPrefix.Bounds = New System.Drawing.Rectangle(64, 8, 168, 20)
        tbxPrefix.MaxLength = 8
        tbxPrefix.Parent = pnlPrefSuff
        tbxPrefix.Text = mNewUnit.Prefix
        tbxPrefix.ContextMenu = Me.cmuMain

        lblSuffix.Bounds = New System.Drawing.Rectangle(22, 34, 40, 16)
        lblSuffix.Text = "Suffix:"
        tbxSuffix.MaxLength = 8
        lblSuffix.Parent = pnlPrefSuff

        tbxSuffix.Bounds = New System.Drawing.Rectangle(64, 32, 168, 20)
        tbxSuffix.Parent = pnlPrefSuff
        tbxSuffix.Text = mNewUnit.Suffix
        tbxSuffix.ContextMenu = Me.cmuMain

        pnlExpre.Bounds = New System.Drawing.Rectangle(0, 40, 240, 112)
        pnlExpre.BackColor = [Const].BACK_COLOUR
        pnlExpre.Parent = Me
        pnlExpre.Visible = False

        lblExpression.Bounds = New System.Drawing.Rectangle(4, 10, 232, 16)
        lblExpression.Parent = pnlExpre

        tbxExpression1.Bounds = New System.Drawing.Rectangle(4, 28, 232, 20)
        tbxExpression1.WordWrap = True
        tbxExpression1.MaxLength = 100
        tbxExpression1.Parent = pnlExpre
        tbxExpression1.ContextMenu = Me.cmuMain

        ckbIsFormula.Bounds = New System.Drawing.Rectangle(4, 52, 90, 16)
        ckbIsFormula.Text = "Use formula"
        ckbIsFormula.Parent = pnlExpre

        lblConvertFrom.Bounds = New System.Drawing.Rectangle(4, 72, 232, 16)
        lblConvertFrom.Parent = pnlExpre

        tbxExpression2.MaxLength = 100
        tbxExpression2.Bounds = New System.Drawing.Rectangle(4, 90, 232, 18)
        tbxExpression2.Parent = pnlExpre
        tbxExpression2.ContextMenu = Me.cmuMain

        pnlDP.Bounds = New System.Drawing.Rectangle(0, 40, 240, 112)
        pnlDP.BackColor = [Const].BACK_COLOUR
        pnlDP.Parent = Me
        pnlDP.Visible = False

        lblDP.Bounds = New System.Drawing.Rectangle(35, 10, 20, 16)
        lblDP.Text = "DP:"
        lblDP.Parent = pnlDP

        nudDP.Bounds = New System.Drawing.Rectangle(64, 8, 48, 20)
        nudDP.Minimum = 0D
        nudDP.Maximum = 10D
        nudDP.Parent = pnlDP
        ' Precision must lie in the 0 to 10 range set just above, since NumericUpDown throws for a
        ' Value outside Minimum and Maximum.
        nudDP.Value = mNewUnit.Precision

        ' Edit mode fills the expression page from the unit. A conversion unit with no
        ' convert-from unit is a base unit: it shows its value and is marked as an initial value.
        ' Other conversion units show their factor, and formula units show "@" as "x" while
        ' keeping the stored formulas in asFormulas.
        If mActualUnit IsNot Nothing Then
            Select Case mNewUnit.Type
                Case UnitType.Conversion
                    If mNewUnit.ConvertFrom = "" Then
                        cbxConvertFrom.Items.Clear()
                        tbxExpression1.Text = mNewUnit.Value.ToString
                        bInitialValue = True
                    Else
                        tbxExpression1.Text = mNewUnit.StrFactor
                    End If
                    cbxType.SelectedItem = UnitType.Conversion
                Case UnitType.ConversionFormula
                    tbxExpression1.Text = mNewUnit.FormulaTo.Replace("@", "x")
                    asFormulas(0) = mNewUnit.FormulaTo
                    tbxExpression2.Text = mNewUnit.FormulaFrom.Replace("@", "x")
                    asFormulas(1) = mNewUnit.FormulaFrom
                    ckbIsFormula.Checked = True
                    cbxType.SelectedItem = UnitType.Conversion
                Case Else
                    tbxExpression1.Text = mNewUnit.Expression
                    cbxType.SelectedItem = mNewUnit.Type
            End Select
        Else
            ' A new unit starts as Constant, the first type in the list.
            cbxType.SelectedIndex = 0
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Steps back one page and undoes what later pages changed. Page 1 disables Back, pages 1 and 3
    ''' re-enable Next because the name and expression checks may have disabled it, and page 5 turns
    ''' Finish back into Next.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        iPage -= 1
        Select Case iPage
            Case 1
                Me.lblPanelTitle.Text = "Select category for the unit"
                pnlFirst.Visible = True
                Me.btnBack.Enabled = False
                Me.btnNext.Enabled = True
                Me.lbxCategory.Focus()
            Case 2
                Me.lblPanelTitle.Text = "Enter a name for the unit"
                Me.pnlName.Visible = True
                Me.tbxName.Focus()
            Case 3
                Me.lblPanelTitle.Text = "Select unit type"
                Me.pnlType.Visible = True
                Me.btnNext.Enabled = True
                Me.cbxType.Focus()
            Case 4
                Me.lblPanelTitle.Text = sExpressionPromt
                Me.pnlExpre.Visible = True
                Me.pnlPrefSuff.Visible = False
                Me.tbxExpression1.Focus()
            Case 5
                Me.lblPanelTitle.Text = "Enter prefix and suffix for the unit"
                pnlPrefSuff.Visible = True
                Me.btnNext.Text = "Next"
                Me.tbxPrefix.Focus()
        End Select
        ' Drops the last five characters, the "(n/6)" suffix, and appends the new page, so "Edit
        ' Unit (4/6)" becomes "Edit Unit (3/6)". This relies on the page number having one digit.
        lblPageTitle.Text = Strings.Left(lblPageTitle.Text, lblPageTitle.Text.Length - 5) & "(" & iPage & "/6)"
    End Sub

    ''' <summary>
    ''' Moves forward one page. Pages 2 and 4 validate first and leave iPage unchanged on failure;
    ''' page 6 writes the last settings and closes with OK.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNext.Click
        Select Case iPage
            Case 1
                Me.lblPanelTitle.Text = "Enter a name for the unit"
                Me.pnlFirst.Visible = False
                Me.pnlName.Visible = True
                Me.btnBack.Enabled = True
                ' Next stays disabled on the name page until tbxName_TextChanged sees a name.
                If tbxName.Text = "" Then
                    Me.btnNext.Enabled = False
                End If
                Me.tbxName.Focus()
                iPage += 1
            Case 2
                Dim oUnit As Unit
                Dim j As Integer
                Dim invalidChars As String
                ' The message lists every character of FORMULA_CHARS, not just the offending one;
                ' invalidChars starts as Nothing, which &= treats as an empty string.
                If tbxName.Text.IndexOfAny(FORMULA_CHARS) > -1 Then
                    Dim i As Integer
                    For i = 0 To FORMULA_CHARS.Length - 1
                        invalidChars &= FORMULA_CHARS(i)
                    Next i
                    MsgBox("Unit name cannot contain '" & invalidChars & "'.", MsgBoxStyle.Exclamation, "Invalid Unit Name")
                    Exit Sub
                End If
                ' The lookup uses oCategories, which in edit mode no longer holds the edited unit
                ' in its starting category.
                If oCategories.Item(lbxCategory.SelectedIndex).IndexOf(tbxName.Text) > -1 Then
                    ' A clash is allowed only with the unit being edited, compared ignoring case,
                    ' so changing just the case of the name is accepted. In another category the
                    ' unit of that name is another unit.
                    If mActualUnit Is Nothing OrElse mCurrentCategory <> lbxCategory.SelectedIndex OrElse (mActualUnit IsNot Nothing AndAlso mActualUnit.Name.ToUpper <> tbxName.Text.ToUpper) Then
                        MsgBox("Another unit has the same name as " & Me.tbxName.Text & ".", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End If
                ' mNewCategories is rebuilt from oCategories each time page 2 is passed, so going
                ' back and forward again adds the unit to a fresh copy rather than a second time.
                mNewUnit.Name = tbxName.Text
                mNewCategories = oCategories.Clone
                ' When an edited unit is renamed within its own category, references to the old
                ' name in the other units are rewritten, matched ignoring case: convert-from
                ' names, and "[old]" in factors, formulas and expressions. Regex.Escape stops
                ' characters in the old name from acting as pattern syntax. Renaming Ft to Foot
                ' turns "[Ft]*12" into "[Foot]*12".
                If mActualUnit IsNot Nothing AndAlso mActualUnit.Name.ToUpper <> tbxName.Text.ToUpper AndAlso Me.mCurrentCategory = Me.lbxCategory.SelectedIndex Then
                    Dim oldName As String = Regex.Escape(mActualUnit.Name)
                    For j = 0 To mNewCategories.Item(lbxCategory.SelectedIndex).Count - 1
                        oUnit = mNewCategories.Item(lbxCategory.SelectedIndex).Item(j)
                        If oUnit.Name.ToUpper <> mActualUnit.Name.ToUpper Then
                            If oUnit.ConvertFrom.ToUpper = mActualUnit.Name.ToUpper Then oUnit.ConvertFrom = tbxName.Text
                            Dim s As String = oUnit.StrFactor
                            oUnit.StrFactor = Regex.Replace(s, "\[" & oldName & "\]", "[" & tbxName.Text & "]", RegexOptions.IgnoreCase)
                            If oUnit.Type = UnitType.ConversionFormula Then
                                s = oUnit.FormulaTo
                                oUnit.FormulaTo = Regex.Replace(s, "\[" & oldName & "\]", "[" & tbxName.Text & "]", RegexOptions.IgnoreCase)
                                s = oUnit.FormulaFrom
                                oUnit.FormulaFrom = Regex.Replace(s, "\[" & oldName & "\]", "[" & tbxName.Text & "]", RegexOptions.IgnoreCase)
                            End If
                            ' An expression is rewritten only when it contains a bracket, since a
                            ' reference needs one.
                            If oUnit.Expression.IndexOf("["c) <> -1 Then oUnit.Expression = Regex.Replace(oUnit.Expression, "\[" & oldName & "\]", "[" & tbxName.Text & "]", RegexOptions.IgnoreCase)
                        Else
                            oUnit.Name = tbxName.Text
                        End If
                        oUnit = Nothing
                    Next
                End If
                ' The unit goes into the selected category; later pages find it again by name with
                ' IndexOf.
                mNewCategories.Item(lbxCategory.SelectedIndex).Add(mNewUnit)
                Me.lblPanelTitle.Text = "Unit type"
                Me.pnlName.Visible = False
                Me.pnlType.Visible = True
                Me.cbxType.Focus()
                iPage += 1
            Case 3
                ' Next's enabled state is recomputed from the expression boxes, and
                ' SetUnitExpressionText then sets the labels and prompt for the chosen type.
                tbxExpression1_TextChanged(Nothing, Nothing)
                Me.pnlType.Visible = False
                pnlExpre.Visible = True
                tbxExpression1.Focus()
                iPage += 1
                Me.SetUnitExpressionText()
            Case 4
                ' Constants may not reference other units. For a conversion formula both boxes
                ' pass through ReplaceX, and each result must contain "@", meaning a standalone x:
                ' "x*1.8+32" passes while "1.8+32" does not.
                Select Case CType(cbxType.SelectedItem, UnitType)
                    Case UnitType.Constant
                        If tbxExpression1.Text.IndexOf("["c) <> -1 Then
                            MsgBox("Constant units cannot contain references to other units.", MsgBoxStyle.Exclamation)
                            Exit Sub
                        End If
                    Case UnitType.Conversion
                        If ckbIsFormula.Checked Then
                            asFormulas(0) = ReplaceX(tbxExpression1.Text)
                            If asFormulas(0).IndexOf("@") = -1 Then
                                MsgBox("Error in " & Me.lblExpression.Text.TrimEnd(":"c) & " field, not a formula. Enter 'x' to represent the unit. ", MsgBoxStyle.Exclamation)
                                Me.tbxExpression1.Focus()
                                Exit Sub
                            End If
                            asFormulas(1) = ReplaceX(tbxExpression2.Text)
                            If asFormulas(1).IndexOf("@") = -1 Then
                                MsgBox("Error in " & Me.lblConvertFrom.Text.TrimEnd(":"c) & " field, not a formula. Enter 'x' to represent the unit. ", MsgBoxStyle.Exclamation)
                                Me.tbxExpression2.Focus()
                                Exit Sub
                            End If
                        End If
                End Select
                ' The unit's type is stored before ValidateExpressions runs; a visible and checked
                ' Use formula box makes it ConversionFormula. The unit is found by the entered
                ' name in the selected category.
                If ckbIsFormula.Visible AndAlso ckbIsFormula.Checked Then
                    mNewCategories.Item(lbxCategory.SelectedIndex).Item(Me.mNewCategories.Item(lbxCategory.SelectedIndex).IndexOf(tbxName.Text)).Type = UnitType.ConversionFormula
                Else
                    mNewCategories.Item(lbxCategory.SelectedIndex).Item(Me.mNewCategories.Item(lbxCategory.SelectedIndex).IndexOf(tbxName.Text)).Type = CType(cbxType.SelectedItem, UnitType)
                End If
                ' If validation fails, the wizard stays on page 4 and focus is on the box that
                ' caused the error.
                If Me.ValidateExpressions = False Then Exit Sub
                Me.lblPanelTitle.Text = "Enter prefix and suffix for the unit"
                pnlExpre.Visible = False
                pnlPrefSuff.Visible = True
                tbxPrefix.Focus()
                iPage += 1
            Case 5
                Me.lblPanelTitle.Text = "Select number of decimal places to use"
                pnlPrefSuff.Visible = False
                pnlDP.Visible = True
                ' The last page turns Next into Finish; btnBack_Click restores the caption.
                btnNext.Text = "Finish"
                nudDP.Focus()
                iPage += 1
            Case 6
                Me.DialogResult = DialogResult.OK

                ' Prefix, suffix and decimal places go onto the unit found by name in
                ' mNewCategories, which the caller then reads through Categories.
                Dim Index As Integer = mNewCategories.Item(lbxCategory.SelectedIndex).IndexOf(tbxName.Text)
                Dim atUnit As Unit = mNewCategories.Item(lbxCategory.SelectedIndex).Item(Index)

                atUnit.Prefix = tbxPrefix.Text
                atUnit.Suffix = tbxSuffix.Text
                atUnit.Precision = Decimal.ToInt32(Me.nudDP.Value)

                atUnit = Nothing

                Me.Close()
        End Select
        lblPageTitle.Text = Strings.Left(lblPageTitle.Text, lblPageTitle.Text.Length - 5) & "(" & iPage & "/6)"
    End Sub

    ''' <summary>
    ''' Sets the expression page's prompt and labels from the selected type. A conversion unit with
    ''' bInitialValue asks for one initial value; any other conversion unit is offered Use formula,
    ''' and ckbIsFormula_CheckStateChanged writes its labels. The second box is shown only when its
    ''' label is.
    ''' </summary>
    Private Sub SetUnitExpressionText()
        Select Case CType(cbxType.SelectedItem, UnitType)
            Case UnitType.Conversion
                If bInitialValue Then
                    sExpressionPromt = "Enter initial value for the base unit"
                    lblExpression.Text = "Initial value:"
                    Me.ckbIsFormula.Visible = False
                    Me.lblConvertFrom.Visible = False
                Else
                    sExpressionPromt = "Enter conversion factor/formula"
                    ckbIsFormula.Visible = True
                    lblConvertFrom.Visible = ckbIsFormula.Checked
                    ckbIsFormula_CheckStateChanged(Nothing, Nothing)
                End If
            Case UnitType.Constant
                sExpressionPromt = "Enter a number/equation"
                lblExpression.Text = "Number/equation:"
                Me.ckbIsFormula.Visible = False
                Me.lblConvertFrom.Visible = False
            Case UnitType.Result
                sExpressionPromt = "Enter formula for the unit"
                lblExpression.Text = "Formula:"
                Me.ckbIsFormula.Visible = False
                Me.lblConvertFrom.Visible = False
            Case UnitType.Variable
                sExpressionPromt = "Enter initial value/equation"
                lblExpression.Text = "Initial value/equation:"
                Me.ckbIsFormula.Visible = False
                Me.lblConvertFrom.Visible = False
        End Select
        lblPanelTitle.Text = sExpressionPromt
        Me.tbxExpression2.Visible = Me.lblConvertFrom.Visible
    End Sub

    ''' <summary>
    ''' The convert-from controls are enabled only for a Conversion unit that is not a base unit.
    ''' </summary>
    Private Sub cbxType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbxType.SelectedIndexChanged
        If CType(cbxType.SelectedItem, UnitType) = UnitType.Conversion Then
            Me.lblConvertUsing.Enabled = Not bInitialValue
        Else
            Me.lblConvertUsing.Enabled = False
        End If
        Me.cbxConvertFrom.Enabled = Me.lblConvertUsing.Enabled
    End Sub

    ''' <summary>
    ''' Next is enabled exactly when the name is non-empty; the property is written only when it has
    ''' to change.
    ''' </summary>
    Private Sub tbxName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxName.TextChanged
        If tbxName.TextLength = 0 AndAlso btnNext.Enabled Then
            btnNext.Enabled = False
        ElseIf tbxName.TextLength > 0 AndAlso btnNext.Enabled = False Then
            btnNext.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' inpMain is enabled while a typing field or the decimal places box has focus and disabled
    ''' again when focus leaves.
    ''' </summary>
    Private Sub TextBoxGotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxName.GotFocus, tbxExpression1.GotFocus, tbxExpression2.GotFocus, tbxPrefix.GotFocus, nudDP.GotFocus, tbxSuffix.GotFocus
        inpMain.Enabled = True
    End Sub

    Private Sub TextBoxLostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxName.LostFocus, tbxExpression1.LostFocus, tbxExpression2.LostFocus, tbxPrefix.LostFocus, nudDP.LostFocus, tbxSuffix.LostFocus
        inpMain.Enabled = False
    End Sub

    ''' <summary>
    ''' Shows the second box only in formula mode and relabels both from the unit name and the
    ''' convert-from unit. Unit Fahrenheit from Celsius gives "Fahrenheit formula (x=Celsius):" and
    ''' "Celsius formula (x=Fahrenheit):", or "Celsius to Fahrenheit factor:" without formula. It
    ''' calls SelectedItem.ToString, so a convert-from unit must be selected.
    ''' </summary>
    Private Sub ckbIsFormula_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ckbIsFormula.CheckStateChanged
        Me.lblConvertFrom.Visible = ckbIsFormula.Checked
        Me.tbxExpression2.Visible = lblConvertFrom.Visible
        If ckbIsFormula.Checked Then
            lblExpression.Text = tbxName.Text & " formula (x=" & cbxConvertFrom.SelectedItem.ToString & "):"
            lblConvertFrom.Text = cbxConvertFrom.SelectedItem.ToString & " formula (x=" & tbxName.Text & "):"
        Else
            lblExpression.Text = cbxConvertFrom.SelectedItem.ToString & " to " & tbxName.Text & " factor:"
        End If
        tbxExpression1_TextChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Handles both expression boxes: Next needs text in the first box, and also in the second when
    ''' that box is visible.
    ''' </summary>
    Private Sub tbxExpression1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbxExpression1.TextChanged, tbxExpression2.TextChanged
        If tbxExpression2.Visible Then
            btnNext.Enabled = (tbxExpression2.TextLength > 0 AndAlso tbxExpression1.TextLength > 0)
        Else
            btnNext.Enabled = (tbxExpression1.TextLength > 0)
        End If
    End Sub

    ''' <summary>
    ''' Checks each [name] reference in the first expression, or in both formulas in formula mode.
    ''' It then records the convert-from and date-formula flags on the unit in mNewCategories,
    ''' assigns the expression and recomputes the category with UpdateUnits. It reports the first
    ''' problem to the user and returns False.
    ''' </summary>
    Private Function ValidateExpressions() As Boolean
        Dim upperBound As Integer
        Dim formulas(1) As String
        formulas(0) = ""
        formulas(1) = ""
        ' The texts are upper-cased, so IndexOf receives upper-case names and the date-name search
        ' sees upper-case text.
        If ckbIsFormula.Visible AndAlso ckbIsFormula.Checked Then
            upperBound = 1
            formulas(0) = asFormulas(0).ToUpper
            formulas(1) = asFormulas(1).ToUpper
        Else
            upperBound = 0
            formulas(0) = tbxExpression1.Text.ToUpper
        End If
        Dim i As Integer
        For i = 0 To upperBound
            If formulas(i).IndexOf("["c) <> -1 Then
                ' Group 1 captures the text between a pair of brackets: "[FOOT]*12+[INCH]" yields
                ' FOOT, then INCH.
                Dim oRegex As New Regex("\[([^\]]*)\]")
                Dim oMatch As Match = oRegex.Match(formulas(i))
                Dim index As Integer
                While oMatch.Success
                    ' Names are looked up in oCategories, which holds neither a new unit nor, in
                    ' its starting category, the edited one, so a unit that references its own
                    ' name is reported as missing.
                    index = oCategories.Item(lbxCategory.SelectedIndex).IndexOf(oMatch.Groups(1).Value)
                    If index = -1 Then
                        If i = 0 Then
                            MsgBox("Unit '" & oMatch.Groups(1).Value & "' in " & Me.lblExpression.Text.TrimEnd(":"c) & " field does not exist.", MsgBoxStyle.Exclamation)
                            Me.tbxExpression1.Focus()
                        Else
                            MsgBox("Unit '" & oMatch.Groups(1).Value & "' in " & Me.lblConvertFrom.Text.TrimEnd(":"c) & " field does not exist.", MsgBoxStyle.Exclamation)
                            Me.tbxExpression2.Focus()
                        End If
                        Return False
                    End If
                    ' Indexes follow the order in which types were added in Load: 1 is Conversion,
                    ' 2 is Result, and the rest are Constant or Variable. Constant text has no
                    ' references by this point, so the last branch applies to Variable units.
                    If cbxType.SelectedIndex = 1 Then
                        If oCategories.Item(Me.lbxCategory.SelectedIndex).Item(index).Type <> UnitType.Constant AndAlso oCategories.Item(Me.lbxCategory.SelectedIndex).Item(index).Type <> UnitType.Variable Then
                            MsgBox("Conversion units can only reference constant and variable units.", MsgBoxStyle.Exclamation)
                            If i = 0 Then
                                Me.tbxExpression1.Focus()
                            Else
                                Me.tbxExpression2.Focus()
                            End If
                            Return False
                        End If
                    ElseIf cbxType.SelectedIndex = 2 Then
                        If oCategories.Item(Me.lbxCategory.SelectedIndex).Item(index).Type = UnitType.Result Then
                            MsgBox("Result units cannot reference other result units.", MsgBoxStyle.Exclamation)
                            If i = 0 Then
                                Me.tbxExpression1.Focus()
                            Else
                                Me.tbxExpression2.Focus()
                            End If
                            Return False
                        End If
                    Else
                        If oCategories.Item(Me.lbxCategory.SelectedIndex).Item(index).Type <> UnitType.Constant Then
                            MsgBox("Variable units can only reference constant units.", MsgBoxStyle.Exclamation)
                            If i = 0 Then
                                Me.tbxExpression1.Focus()
                            Else
                                Me.tbxExpression2.Focus()
                            End If
                            Return False
                        End If
                    End If

                    oMatch = oMatch.NextMatch
                End While
                oMatch = Nothing
            End If
        Next
        Dim c As New Calc
        Dim iUnit As Integer = mNewCategories.Item(lbxCategory.SelectedIndex).IndexOf(tbxName.Text)

        ' When no convert-from unit is selected, CStr gives Nothing and If stores an empty string
        ' instead.
        mNewCategories.Item(lbxCategory.SelectedIndex).Item(iUnit).ConvertFrom = If(CStr(cbxConvertFrom.SelectedItem), "")
        ' The flag is cleared first so that it ends up True only if the current text uses a date
        ' or time name; Variable units always keep it False.
        mNewCategories.Item(lbxCategory.SelectedIndex).Item(iUnit).DateFormula = False

        If CType(cbxType.SelectedItem, UnitType) <> UnitType.Variable Then
            ' Any of these date and time names marks the unit as a date formula. The pattern needs
            ' a non-word character or the end of the text after the name, so "YEAR(@)" and "NOW"
            ' match but "YEARS" does not.
            Dim formulaNames As String() = "SECOND,MINUTE,HOUR,DAY,DATE,MONTH,NOW,TIME,YEAR,DATESERIAL,TIMESERIAL,WEEK".Split(","c)
            Dim index As Integer
            For i = 0 To 1
                ' The second formula is searched only when formula mode filled it.
                If i = 1 AndAlso formulas(1) = "" Then Exit For
                For index = 0 To formulaNames.Length - 1
                    If Regex.IsMatch(formulas(i), "\b" & formulaNames(index) & "(\W|$)", RegexOptions.IgnoreCase) Then
                        mNewCategories.Item(lbxCategory.SelectedIndex).Item(iUnit).DateFormula = True
                        Exit For
                    End If
                Next
            Next
        End If

        ' The category copy is taken before the new expression is assigned. Each assignment and
        ' each UpdateUnits call can throw CalcExpressionException, which is reported against the
        ' box it came from. Only when all of them succeed does backup replace the category in
        ' mNewCategories.
        Dim backup As Category = mNewCategories.Item(lbxCategory.SelectedIndex).Clone

        Select Case CType(cbxType.SelectedItem, UnitType)
            Case UnitType.Conversion
                If ckbIsFormula.Visible AndAlso ckbIsFormula.Checked Then
                    mNewCategories.Item(lbxCategory.SelectedIndex).Item(iUnit).FormulaTo = asFormulas(0)
                    mNewCategories.Item(lbxCategory.SelectedIndex).Item(iUnit).FormulaFrom = asFormulas(1)
                    ' The value read before recalculation goes to the second UpdateUnits call with
                    ' the unit's index, and errors from that call are reported against the second
                    ' formula box.
                    Dim oldUnitValue As Double = mNewCategories.Item(lbxCategory.SelectedIndex).Item(iUnit).Value
                    Try
                        backup.UpdateUnits()
                    Catch ex As CalcExpressionException
                        DisplayExpressionException(ex, lblExpression, tbxExpression1)
                        Return False
                    End Try
                    Try
                        backup.UpdateUnits(backup.IndexOf(tbxName.Text), oldUnitValue)
                    Catch ex As CalcExpressionException
                        DisplayExpressionException(ex, lblConvertFrom, tbxExpression2)
                        Return False
                    End Try
                Else
                    ' A base unit's initial value is evaluated at once with Calc; other conversion
                    ' units store the factor text, and that assignment can also raise a
                    ' calculation error.
                    If bInitialValue Then
                        Try
                            mNewCategories.Item(lbxCategory.SelectedIndex).Item(iUnit).Value = c.Expression(tbxExpression1.Text)
                        Catch ex As CalcExpressionException
                            DisplayExpressionException(ex, lblExpression, tbxExpression1)
                            Return False
                        End Try
                    Else
                        Try
                            mNewCategories.Item(lbxCategory.SelectedIndex).Item(iUnit).StrFactor = tbxExpression1.Text
                        Catch ex As CalcExpressionException
                            DisplayExpressionException(ex, lblExpression, tbxExpression1)
                            Return False
                        End Try
                    End If
                    Try
                        backup.UpdateUnits()
                    Catch ex As CalcExpressionException
                        DisplayExpressionException(ex, lblExpression, tbxExpression1)
                        Return False
                    End Try
                End If
            ' Constant, Result and Variable units store the text as their expression.
            Case Else
                Try
                    mNewCategories.Item(lbxCategory.SelectedIndex).Item(iUnit).Expression = tbxExpression1.Text
                Catch ex As CalcExpressionException
                    DisplayExpressionException(ex, lblExpression, tbxExpression1)
                    Return False
                End Try
                Try
                    backup.UpdateUnits()
                Catch ex As CalcExpressionException
                    DisplayExpressionException(ex, lblExpression, tbxExpression1)
                    Return False
                End Try
        End Select
        mNewCategories.Item(lbxCategory.SelectedIndex) = backup
        Return True
    End Function

    ''' <summary>
    ''' Names the field by its label without the trailing colon, then puts the caret at the error's
    ''' start. When the error has a length it selects that span: Start 4 with Length 3 highlights
    ''' the fifth to seventh characters.
    ''' </summary>
    Private Sub DisplayExpressionException(ByVal ex As CalcExpressionException, ByVal lblField As Label, ByVal tbxField As TextBox)
        MsgBox("Error in " & lblField.Text.TrimEnd(":"c) & " field. " & ex.Message, MsgBoxStyle.Exclamation)
        tbxField.SelectionStart = ex.Start
        If ex.Length > 0 Then
            tbxField.Focus()
            tbxField.SelectionStart = ex.Start
            tbxField.SelectionLength = ex.Length
        End If
        tbxField.Focus()
    End Sub

    ''' <summary>
    ''' Nothing until page 2 has been passed at least once; meaningful after the dialog returns OK.
    ''' </summary>
    Public ReadOnly Property Categories() As Categories
        Get
            Return Me.mNewCategories
        End Get
    End Property

    ''' <summary>
    ''' Shadows Form.Name to give the unit name typed on page 2.
    ''' </summary>
    Public Shadows ReadOnly Property Name() As String
        Get
            Return tbxName.Text
        End Get
    End Property

    ''' <summary>
    ''' Replaces each x or X standing alone as a variable with "@". The first character counts when
    ''' followed by ")" or a UNIT_CHARS character; any other counts when preceded by "(" or
    ''' UNIT_CHARS and is either last or followed by ")" or UNIT_CHARS. A lone "x" becomes "@",
    ''' "(x-32)/1.8" becomes "(@-32)/1.8", "exp(2)" and "max" keep their x, and empty text is
    ''' returned unchanged.
    ''' </summary>
    Public Function ReplaceX(ByVal [formula] As String) As String
        Dim sb As New System.Text.StringBuilder([formula])
        If sb.Length = 1 AndAlso (sb.ToString() = "X" OrElse sb.ToString() = "x") Then
            Return "@"
        End If
        Dim strChar As String
        Dim i As Integer
        For i = 0 To [formula].Length - 1
            ' Replacing one character keeps the length, so indexes into sb and formula stay
            ' aligned; an "@" already written is not in UNIT_CHARS, so it does not count as a
            ' delimiter for a following x.
            strChar = sb(i)
            If strChar = "X" OrElse strChar = "x" Then
                If i = 0 Then
                    If (")" & UNIT_CHARS).IndexOf(sb.ToString().Substring(i + 1, 1)) > -1 Then
                        sb(i) = "@"c
                    End If
                Else
                    If ("(" & UNIT_CHARS).IndexOf(sb.ToString().Substring(i - 1, 1)) > -1 Then
                        If i = sb.Length - 1 OrElse (")" & UNIT_CHARS).IndexOf(sb.ToString().Substring(i + 1, 1)) > -1 Then
                            sb(i) = "@"c
                        End If
                    End If
                End If
            End If
        Next i

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Rebuilds the convert-from choices from the conversion units of the chosen category in
    ''' oCategories, sorted by name, and decides whether the unit is a base unit.
    ''' </summary>
    Private Sub lbxCategory_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbxCategory.SelectedIndexChanged
        cbxConvertFrom.Items.Clear()
        Dim items As New ArrayList
        Dim units As Unit
        For Each units In oCategories.Item(lbxCategory.SelectedIndex)
            If units.Type = UnitType.Conversion OrElse units.Type = UnitType.ConversionFormula Then
                items.Add(units.Name)
            End If
        Next units
        ' If conversion units exist and the category changed, a base unit stops being one: its
        ' factor becomes "1" and the first choice is selected. Moving a base unit into a category
        ' that holds Inch and Foot selects Foot with factor 1.
        If items.Count > 0 Then
            items.Sort()
            Dim i As Integer
            For i = 0 To items.Count - 1
                cbxConvertFrom.Items.Add(items(i))
            Next
            If mCurrentCategory <> Me.lbxCategory.SelectedIndex Then
                If bInitialValue Then
                    bInitialValue = False
                    tbxExpression1.Text = "1"
                    mNewUnit.StrFactor = "1"
                End If
                cbxConvertFrom.SelectedIndex = 0
            Else
                ' In the starting category an edited unit keeps its existing convert-from unit, a
                ' new unit takes the first choice, and a base unit gets no selection.
                If bInitialValue = False Then
                    If mActualUnit IsNot Nothing Then
                        For i = 0 To cbxConvertFrom.Items.Count - 1
                            If mActualUnit.ConvertFrom = CStr(cbxConvertFrom.Items(i)) Then
                                cbxConvertFrom.SelectedIndex = i
                                Exit For
                            End If
                        Next
                    Else
                        cbxConvertFrom.SelectedIndex = 0
                    End If
                End If
            End If
        Else
            ' A category with no conversion units makes this unit its base unit and clears its
            ' convert-from name.
            bInitialValue = True
            If mNewUnit.ConvertFrom <> "" Then
                mNewUnit.ConvertFrom = ""
            End If
        End If
        ' The second expression box is enabled only when the unit has something to convert from.
        Me.lblConvertUsing.Enabled = Not bInitialValue
        tbxExpression2.Enabled = Me.lblConvertUsing.Enabled
    End Sub

    Private Sub mnuInsClose_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.pnlInsert.Visible = False
    End Sub

    Private Sub btnInsertCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInsertCancel.Click
        Me.pnlInsert.Visible = False
        Me.oTextBox.Focus()
    End Sub

    Private Sub btnInsertInsert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInsertInsert.Click
        ' Nothing is inserted until an item is selected.
        If lvwInsertItems.SelectedIndices.Count = 0 Then Exit Sub
        ' Replaces the selection in oTextBox with the chosen item. Unit names are wrapped as
        ' "[name]", symbols go in unchanged, and the caret lands after the insertion. Text "2*"
        ' with the caret at 2 and unit Foot gives "2*[Foot]" with the caret at 8.
        Dim pos As Integer = oTextBox.SelectionStart
        Dim s As String = lvwInsertItems.Items.Item(lvwInsertItems.SelectedIndices(0)).Text
        ' The list holds symbols when its first item is the first SUFFIX character, as
        ' mnuEditInsertSymbol_Click fills it.
        If lvwInsertItems.Items(0).Text <> SUFFIX.Chars(0) Then
            s = "[" & s & "]"
        End If
        With oTextBox
            .Text = Strings.Left(.Text, .SelectionStart) & s & Strings.Right(.Text, .TextLength - (.SelectionStart + .SelectionLength))
            .SelectionStart = pos + s.Length
        End With
        pnlInsert.Visible = False
        oTextBox.Focus()
    End Sub

    Private Sub pbxHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pbxHelp.Click
        ' Opens the help at the current page's anchor, such as "#Unit_Page3" on the type page.
        CreateProcess.Call("peghelp.exe", [Const].HELP_FILE & "#Unit_Page" & iPage)
    End Sub

    Private Sub lvwInsertItems_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwInsertItems.ItemActivate
        ' Activating an item inserts it just as the Insert button does.
        btnInsertInsert_Click(Nothing, Nothing)
    End Sub

End Class
