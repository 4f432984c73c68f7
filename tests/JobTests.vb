''' <summary>
''' One test a job of shared/JOBS.md, through the program's own windows as its user works them.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Returns the main window's expression box through its private field m_tbxDisplay, so the
    ''' tests can read and set its text, selection and focus directly.
    ''' </summary>
    Private Shared Function Display(ByVal main As frmMain) As TextBox
        Return Field(Of TextBox)(main, "m_tbxDisplay")
    End Function

    ''' <summary>
    ''' Returns the units list; each row carries the unit's name in sub-item 1, which SelectUnit and
    ''' the sorting test read.
    ''' </summary>
    Private Shared Function Units(ByVal main As frmMain) As ListView
        Return Field(Of ListView)(main, "m_lvwUnits")
    End Function

    ''' <summary>
    ''' Selects a category by its text in the combo box. A name that is not in the list gives
    ''' IndexOf -1, and that clears the selection rather than throwing.
    ''' </summary>
    Private Shared Sub ChooseCategory(ByVal main As frmMain, ByVal name As String)
        Dim box As ComboBox = Field(Of ComboBox)(main, "m_cbxCategories")
        box.SelectedIndex = box.Items.IndexOf(name)
    End Sub

    ''' <summary>
    ''' Selects the row whose sub-item 1 equals the name, deselects every other row and returns the
    ''' matching row. With no match it returns Nothing, and with several matches the last one wins.
    ''' </summary>
    Private Shared Function SelectUnit(ByVal main As frmMain, ByVal name As String) As ListViewItem
        For Each item As ListViewItem In Units(main).Items
            item.Selected = (item.SubItems(1).Text = name)
            If item.Selected Then SelectUnit = item
        Next
    End Function

    ''' <summary>
    ''' Reads a unit's current value straight from the main window's category list. The category is
    ''' found by name first, then the unit by name within that category.
    ''' </summary>
    Private Shared Function UnitValue(ByVal main As frmMain, ByVal category As String, ByVal unit As String) As Double
        Dim c As Category = Field(Of Categories)(main, "m_categories")(Field(Of Categories)(main, "m_categories").IndexOf(category))
        Return c(c.IndexOf(unit)).Value
    End Function

    ''' <summary>
    ''' Calls the main window's toolbar handler with event args for the given button, so a test can
    ''' drive a toolbar action without a real tap.
    ''' </summary>
    Private Shared Sub ClickToolbar(ByVal main As frmMain, ByVal button As ToolBarButton)
        Invoke(main, "tbrMain_ButtonClick", main.tbrMain, New ToolBarButtonClickEventArgs(button))
    End Sub

    ' 1
    <Fact> Public Sub StartShowsTheReminderThenTheMainWindow()
        ' Checks the startup order: the reminder form has already been seen when the body runs.
        ' The window opens on the Date category with three units, four toolbar buttons and the
        ' Edit, Items and Tools menus.
        RunMain(Sub(main)
                    Assert.Contains("frmNag", Seen)
                    Assert.True(Display(main).Visible)
                    Assert.True(Field(Of InfoBar)(main, "m_infoBar").Visible)
                    Assert.True(Field(Of ButtonCollection)(main, "m_buttons").Count > 20)
                    Assert.Equal("Date", Field(Of ComboBox)(main, "m_cbxCategories").Text)
                    Assert.Equal(3, Units(main).Items.Count)
                    Assert.Equal(4, main.tbrMain.Buttons.Count)
                    Assert.Equal("Edit Items Tools", String.Join(" ", From m As MenuItem In main.mmuMain.MenuItems Select m.Text))
                    Assert.Contains("Register CALConvert…", From m As MenuItem In main.mnuTools.MenuItems Select m.Text)
                End Sub)
    End Sub

    ' 2
    <Fact> Public Sub ALicenceFileThatFailsTheCheckIsDeletedAtStart()
        ' Builds a 100-byte licence with a readable text in bytes 80 to 99, encrypts it with RC4
        ' and writes it as the licence file. The run keeps files so that start-up reads this
        ' licence, rejects it and deletes it.
        Dim buffer(99) As Byte
        Text.Encoding.ASCII.GetBytes("ABCDEFGHIJKLMNOPQRST").CopyTo(buffer, 80)
        Directory.CreateDirectory([Const].STARTUP_PATH)
        ' Deleting the config file first means that no settings left by an earlier test take part
        ' in this start.
        File.Delete(ConfigFile)
        File.WriteAllBytes([Const].REG_FILE, New RC4().EncryptBytes(buffer))
        RunMain(Sub(main)
                    Assert.False(File.Exists([Const].REG_FILE))
                    Assert.NotEqual(488, BFR)
                    Assert.Contains("frmNag", Seen)
                End Sub, keepFiles:=True)
    End Sub

    ' 3
    <Fact> Public Sub RegisterRefusesABadCodeAndWritesNothing()
        ' The answer for the register form is set before the window starts. It readies OK for the
        ' coming message box, enters four five-letter groups, clicks Register and then Cancel so
        ' the dialog closes. Returning False for any other form leaves that form to other answers.
        Answer(Function(f)
                   If Not TypeOf f Is frmRegister Then Return False
                   Dim register As frmRegister = DirectCast(f, frmRegister)
                   AnswerMessage("OK")
                   register.tbxRegCode.Text = "AAAAA-BBBBB-CCCCC-DDDDD"
                   register.btnRegister.PerformClick()
                   register.btnCancel.PerformClick()
                   Return True
               End Function)
        RunMain(Sub(main)
                    ' After the refused code exactly one message was shown, no licence file
                    ' exists, and the Register item is still on the Tools menu.
                    Field(Of MenuItem)(main, "m_mnuToolsRegister").PerformClick()
                    Assert.StartsWith("Invalid registration code!", Messages.Single())
                    Assert.False(File.Exists([Const].REG_FILE))
                    Assert.Contains(Field(Of MenuItem)(main, "m_mnuToolsRegister"), main.mnuTools.MenuItems.Cast(Of MenuItem))
                End Sub)
    End Sub

    ' 4, 28 (the reminder's Help)
    <Fact> Public Sub TheReminderShowsBeforeNewUnitNewCategoryAndImportAndItsHelpOpensItsTopic()
        Dim output As String = ""
        RunMain(Sub(main)
                    ' The start-up reminder is cleared from Seen, so only the reminders shown by
                    ' the three menu actions are counted.
                    Seen.Clear()
                    Answer(Function(f)
                               If Not TypeOf f Is frmNag Then Return False
                               ' NativeOutput captures the native calls made while Help is
                               ' clicked; the final assertion finds the help viewer started at the
                               ' purchase topic. Play then closes the reminder so that the action
                               ' can go on.
                               output = NativeOutput(Sub() DirectCast(f, frmNag).btnHelp.PerformClick())
                               DirectCast(f, frmNag).btnPlay.PerformClick()
                               Return True
                           End Function)
                    main.mnuItemsNewUnit.PerformClick()
                    main.mnuItemsCategoryNew.PerformClick()
                    main.mnuItemsCategoryImport.PerformClick()
                    ' Each of new unit, new category and import shows one reminder, and the
                    ' category count is still four afterwards.
                    Assert.Equal(3, Seen.FindAll(Function(s) s = "frmNag").Count)
                    Assert.Equal(4, Field(Of Categories)(main, "m_categories").Count)
                End Sub)
        Assert.Contains("peghelp.exe \Windows\CALConvert.htm#buy_calconvert", output)
    End Sub

    ' 5
    <Fact> Public Sub EnterShowsTheResultAnsHoldsItAndAnErrorSelectsItsPlace()
        RunMain(Sub(main)
                    ' 1+2*3 gives 7, so multiplication binds before addition. Ans then holds 7,
                    ' and Ans*2 gives 14.
                    Evaluate(main, "1+2*3")
                    Assert.Equal("7", Result(main))
                    Evaluate(main, "Ans*2")
                    Assert.Equal("14", Result(main))
                    ' "2*(3+" is five characters long and ends without an operand. The error
                    ' therefore puts the cursor at 5, the end of the text, where the term is
                    ' missing.
                    Evaluate(main, "2*(3+")
                    Assert.Equal("Missing term", Result(main))
                    Assert.Equal(5, Display(main).SelectionStart)
                End Sub)
    End Sub

    ' 6
    <Fact> Public Sub TheKeypadInsertsAtTheCursor()
        RunMain(Sub(main)
                    ' Tapping the keypad builds 1+2*3, and [ENTER] evaluates it to 7.
                    For Each key As String In New String() {"1", "+", "2", "*", "3", "[ENTER]"}
                        Tap(main, key)
                    Next
                    Assert.Equal("7", Result(main))
                    ' An operator tapped straight after a result starts from Ans, which gives
                    ' "Ans+".
                    Tap(main, "+")
                    Assert.Equal("Ans+", Display(main).Text)
                    ' A function key inserts its name with both parentheses and leaves the cursor
                    ' between them. "Ans+Sin(" is eight characters, so SelectionStart is 8.
                    Tap(main, "Sin()")
                    Assert.Equal("Ans+Sin()", Display(main).Text)
                    Assert.Equal(8, Display(main).SelectionStart)
                End Sub)
    End Sub

    ' 7
    <Fact> Public Sub ACClearsTheDisplayAndDELDeletesBeforeTheCursorOrTheSelection()
        RunMain(Sub(main)
                    ' Focus is set first so that DEL acts on the box. With the cursor at 5 in
                    ' "12+34", DEL removes the character before it and gives "12+3". With the
                    ' first two characters selected, DEL removes the selection and gives "+3".
                    Display(main).Focus()
                    Display(main).Text = "12+34"
                    Display(main).SelectionStart = 5
                    Tap(main, "[DEL]")
                    Assert.Equal("12+3", Display(main).Text)
                    Display(main).Select(0, 2)
                    Tap(main, "[DEL]")
                    Assert.Equal("+3", Display(main).Text)
                    Tap(main, "[AC]")
                    Assert.Equal("", Display(main).Text)
                End Sub)
    End Sub

    ' 8
    <Fact> Public Sub ShiftSwitchesTheShiftedButtonsAndOffCloses()
        Dim closed As Boolean
        RunMain(Sub(main)
                    ' One SHIFT sets the info bar's shift mark so the shifted key can be tapped.
                    ' Each function lands between the previous one's parentheses, so ASin(), Sin()
                    ' and ACos() nest as "ASin(Sin(ACos()))". SHIFTLOCK puts the button collection
                    ' in its ShiftLock state.
                    Tap(main, "[SHIFT]")
                    Assert.True(Field(Of InfoBar)(main, "m_infoBar").Shift)
                    Tap(main, "ASin()")
                    Assert.Equal("ASin()", Display(main).Text)
                    Tap(main, "[SHIFT]")
                    Tap(main, "Sin()")
                    Tap(main, "[SHIFTLOCK]")
                    Assert.Equal(ButtonCollection.ButtonState.ShiftLock, Field(Of ButtonCollection)(main, "m_buttons").State)
                    Tap(main, "ACos()")
                    Assert.Equal("ASin(Sin(ACos()))", Display(main).Text)
                    ' The handler records that OFF closes the main window.
                    AddHandler main.FormClosed, Sub() closed = True
                    Tap(main, "[OFF]")
                    Assert.True(closed)
                End Sub)
    End Sub

    ' 9
    <Fact> Public Sub UpAndDownBringBackEarlierExpressions()
        RunMain(Sub(main)
                    ' Two evaluations fill the history. &H100 is the Windows key-down message. The
                    ' key filter consumes Up and shows the earlier expression 1+1, and Down brings
                    ' back 2+2.
                    Evaluate(main, "1+1")
                    Evaluate(main, "2+2")
                    Dim filter As KeyFilter = Field(Of KeyFilter)(main, "m_keyFilter")
                    Dim up As New Microsoft.WindowsCE.Forms.Message With {.Msg = &H100, .WParam = New IntPtr(Keys.Up)}
                    Dim down As New Microsoft.WindowsCE.Forms.Message With {.Msg = &H100, .WParam = New IntPtr(Keys.Down)}
                    Assert.True(filter.PreFilterMessage(up))
                    Assert.Equal("1+1", Display(main).Text)
                    filter.PreFilterMessage(down)
                    Assert.Equal("2+2", Display(main).Text)
                End Sub)
    End Sub

    ' 10
    <Fact> Public Sub ShortcutLettersAndTheShortcutListInsertFunctions()
        RunMain(Sub(main)
                    Display(main).Focus()
                    ' The letter S typed into the display inserts Sin() instead of the letter.
                    Invoke(Display(main), "OnKeyPress", New KeyPressEventArgs("S"c))
                    Assert.Equal("Sin()", Display(main).Text)
                    ClickToolbar(main, main.tbbShortCutList)
                    Dim list As ShortCutsListView = Field(Of ShortCutsListView)(main, "m_shortCutsListView")
                    ' The shortcut list has one row for every two entries of frmMain.FUNTIONS; the
                    ' integer division drops an odd last entry.
                    Assert.Equal(frmMain.FUNTIONS.Length \ 2, list.lvwShortCuts.Items.Count)
                    Dim sqrt As ListViewItem = list.lvwShortCuts.Items.Cast(Of ListViewItem).First(Function(i) i.Text = "Sqrt()")
                    sqrt.Selected = True
                    ' Activating Sqrt() hides the list and inserts Sqrt() at the cursor. The
                    ' cursor still sits inside Sin(), so the text becomes Sin(Sqrt()).
                    Invoke(list.lvwShortCuts, "OnItemActivate", EventArgs.Empty)
                    Assert.False(list.Visible)
                    Assert.Equal("Sin(Sqrt())", Display(main).Text)
                End Sub)
    End Sub

    ' 11
    <Fact> Public Sub MemoryInStoresTheResultAndMemoryOutInsertsIt()
        RunMain(Sub(main)
                    ' The memory menu's second item, index 1, is M2.
                    Dim memories As ContextMenu = Field(Of ContextMenu)(main, "cmuMemory")
                    Evaluate(main, "6*7")
                    ' The click on M2 and the menu close are handed to Later before the toolbar
                    ' click, so they are ready when that click shows the memory menu. Memory In
                    ' then stores 42, the result of 6*7, and the item reads "M2: 42".
                    Later(Sub()
                              memories.MenuItems(1).PerformClick()
                              CloseMenu(memories)
                          End Sub)
                    ClickToolbar(main, main.tbbMemoryIn)
                    Assert.Equal("M2: 42", memories.MenuItems(1).Text)
                    ' After AC empties the display, Memory Out with M2 inserts 42. Clear Memories
                    ' then resets the item to "M2: 0".
                    Tap(main, "[AC]")
                    Later(Sub()
                              memories.MenuItems(1).PerformClick()
                              CloseMenu(memories)
                          End Sub)
                    ClickToolbar(main, main.tbbMemoryOut)
                    Assert.Equal("42", Display(main).Text)
                    main.mnuEditClearMemories.PerformClick()
                    Assert.Equal("M2: 0", memories.MenuItems(1).Text)
                End Sub)
    End Sub

    ' 12
    <Fact> Public Sub CopyResultAndTheEditMenuWorkOnTheDisplay()
        RunMain(Sub(main)
                    Evaluate(main, "2+3")
                    ' Copy puts the result 5 on the clipboard and then disables the copy button.
                    ClickToolbar(main, main.tbbCopy)
                    Assert.Equal("5", Clipboard.GetText())
                    Assert.False(main.tbbCopy.Enabled)
                    Display(main).Text = "abc"
                    Display(main).Select(3, 0)
                    ' The Edit popup handler is called by hand because it sets the items' enabled
                    ' states. With an empty selection at the end of "abc", Cut is off and Select
                    ' All is on; selecting "ab" turns Cut on.
                    Invoke(main, "mnuEdit_Popup", main.mnuEdit, EventArgs.Empty)
                    Assert.False(main.mnuEditCut.Enabled)
                    Assert.True(main.mnuEditSelectAll.Enabled)
                    Display(main).Select(0, 2)
                    Invoke(main, "mnuEdit_Popup", main.mnuEdit, EventArgs.Empty)
                    Assert.True(main.mnuEditCut.Enabled)
                    ' Cutting "ab" leaves "c" and puts "ab" on the clipboard. Pasting at position
                    ' 1, after the "c", gives "cab".
                    main.mnuEditCut.PerformClick()
                    Assert.Equal("c", Display(main).Text)
                    Display(main).Select(1, 0)
                    main.mnuEditPaste.PerformClick()
                    Assert.Equal("cab", Display(main).Text)
                End Sub)
    End Sub

    ' 13
    <Fact> Public Sub TappingTheAngleIndicatorWorksATrigResultOutAgain()
        RunMain(Sub(main)
                    ' Sin(90) is 1 in degrees. A left mouse-up on the info bar at (5,5) switches
                    ' to radians and the result is worked out again; sin of 90 radians is about
                    ' 0.894.
                    Evaluate(main, "Sin(90)")
                    Assert.Equal("1", Result(main))
                    Invoke(Field(Of InfoBar)(main, "m_infoBar"), "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                    Assert.Equal(AngleFormat.Radian, Options.AngleFormat)
                    Assert.Equal("0.894", Result(main))
                End Sub)
    End Sub

    ' 14, 24
    <Fact> Public Sub OptionsSetTheNumberFormatDecimalPlacesAndAngleFormat()
        ' The options form is answered by choosing number format 1, two decimal places and angle
        ' format 2, then closing the form. The assertions show that the new settings have taken
        ' hold once it closes.
        Answer(Function(f)
                   If Not TypeOf f Is frmOptions Then Return False
                   Dim options As frmOptions = DirectCast(f, frmOptions)
                   options.cbxNumberFormat.SelectedIndex = 1
                   options.nudDecimalPlaces.Value = 2
                   options.cbxAngleFormat.SelectedIndex = 2
                   f.Close()
                   Return True
               End Function)
        RunMain(Sub(main)
                    main.mnuToolsOptions.PerformClick()
                    ' With two decimal places, 7 shows as 7.00. The scientific format keeps the
                    ' same places and adds a three-digit exponent: 7.00e+000.
                    Evaluate(main, "7")
                    Assert.Equal("7.00", Result(main))
                    Assert.Equal(AngleFormat.Gradients, Field(Of InfoBar)(main, "m_infoBar").AngleFormat)
                    Options.ResultFormat = ResultFormat.Scientific
                    Evaluate(main, "7")
                    Assert.Equal("7.00e+000", Result(main))
                End Sub)
    End Sub

    ' 15
    <Fact> Public Sub ChoosingACategoryFillsTheUnitsAndDateFormulasRefresh()
        RunMain(Sub(main)
                    ' The Date category shown at start keeps the date formula timer running, and
                    ' choosing Length stops it. Length has six units, and Centimetre's value times
                    ' ten equals 1000 to six places.
                    Assert.True(Field(Of Timer)(main, "m_tmrDateFormula").Enabled)
                    ChooseCategory(main, "Length")
                    Assert.Equal(6, Units(main).Items.Count)
                    Assert.Equal(1000.0, UnitValue(main, "Length", "Centimetre") * 10, 6)
                    Assert.False(Field(Of Timer)(main, "m_tmrDateFormula").Enabled)
                End Sub)
    End Sub

    ' 16
    <Fact> Public Sub EvaluatingWithAUnitSelectedConvertsEveryUnit()
        RunMain(Sub(main)
                    ' With Kilometre selected, evaluating 2 converts every unit: 2000 metres and
                    ' about 1.2427 miles, which is 2 divided by 1.609344. For Temperature the
                    ' offsets are kept too: 212 Fahrenheit gives 100 Celsius and 373.15 Kelvin.
                    ChooseCategory(main, "Length")
                    SelectUnit(main, "Kilometre")
                    Evaluate(main, "2")
                    Assert.Equal(2000.0, UnitValue(main, "Length", "Metre"), 6)
                    Assert.Equal(1.2427, UnitValue(main, "Length", "Mile"), 4)
                    ChooseCategory(main, "Temperature")
                    SelectUnit(main, "Fahrenheit")
                    Evaluate(main, "212")
                    Assert.Equal(100.0, UnitValue(main, "Temperature", "Celsius"), 6)
                    Assert.Equal(373.15, UnitValue(main, "Temperature", "Kelvin"), 6)
                End Sub)
    End Sub

    ' 17
    <Fact> Public Sub ActivatingAUnitPutsItsValueInTheDisplayAndCopyValueCopiesIt()
        RunMain(Sub(main)
                    ' Activating the Distance row of Falling Object puts its value, 44.13, into
                    ' the display. The units menu's Copy Value then copies the same text.
                    ChooseCategory(main, "Falling Object")
                    SelectUnit(main, "Distance")
                    Invoke(Units(main), "OnItemActivate", EventArgs.Empty)
                    Assert.Equal("44.13", Display(main).Text)
                    main.cmuUnitsCopyValue.PerformClick()
                    Assert.Equal("44.13", Clipboard.GetText())
                End Sub)
    End Sub

    ' 18
    <Fact> Public Sub AColumnHeaderSortsTheUnitsAndAgainReverses()
        RunMain(Sub(main)
                    ChooseCategory(main, "Length")
                    ' Clicking column 1 sorts by unit name ascending, so Centimetre comes first
                    ' among the six units. A second click on the same column reverses the order
                    ' and puts Mile first. A click on column 2 is checked only by its top row.
                    Invoke(Units(main), "OnColumnClick", New ColumnClickEventArgs(1))
                    Assert.Equal("Centimetre", Units(main).Items(0).SubItems(1).Text)
                    Invoke(Units(main), "OnColumnClick", New ColumnClickEventArgs(1))
                    Assert.Equal("Mile", Units(main).Items(0).SubItems(1).Text)
                    Invoke(Units(main), "OnColumnClick", New ColumnClickEventArgs(2))
                    Assert.Equal("Mile", Units(main).Items(0).SubItems(1).Text)
                End Sub)
    End Sub

    ' 21
    <Fact> Public Sub DeleteUnitIsRefusedWhileAnotherUsesItElseAskedAndDone()
        RunMain(Sub(main)
                    ChooseCategory(main, "Length")
                    ' The popup handler is called while no unit is selected, so Delete and Edit
                    ' are both off.
                    Invoke(main, "cmuUnits_Popup", main.cmuUnits, EventArgs.Empty)
                    Assert.False(main.cmuUnitsDelete.Enabled)
                    Assert.False(main.cmuUnitsEdit.Enabled)
                    SelectUnit(main, "Foot")
                    ' Foot cannot be deleted because Mile is built on it, and OK closes that
                    ' message. Deleting Mile after answering Yes leaves five units.
                    AnswerMessage("OK")
                    main.mnuItemsDeleteUnit.PerformClick()
                    Assert.Equal("Cannot delete unit. 'Foot' is required in unit 'Mile'.", Messages.Last())
                    SelectUnit(main, "Mile")
                    AnswerMessage("Yes")
                    main.mnuItemsDeleteUnit.PerformClick()
                    Assert.Equal(5, Units(main).Items.Count)
                    ' Categories are kept in name order, as the Area test below shows, so index 2
                    ' is Length among Date, Falling Object, Length and Temperature. Mile is no
                    ' longer in it.
                    Assert.Equal(-1, Field(Of Categories)(main, "m_categories")(2).IndexOf("Mile"))
                End Sub)
    End Sub

    ' 22
    <Fact> Public Sub CategoryInformationEditAndDelete()
        RunMain(Sub(main)
                    ChooseCategory(main, "Length")
                    ' Category Information shows the category's text in a message box, and OK
                    ' closes it.
                    AnswerMessage("OK")
                    main.mnuItemsCategoryInformation.PerformClick()
                    Assert.Equal("Metric and imperial lengths.", Messages.Last())
                    ' Changing the name to Distance in the edit dialog renames the current
                    ' category in the combo box. Deleting it after Yes leaves three categories.
                    Answer(Function(f)
                               If Not TypeOf f Is frmCategory Then Return False
                               DirectCast(f, frmCategory).tbxName.Text = "Distance"
                               DirectCast(f, frmCategory).btnOK.PerformClick()
                               Return True
                           End Function)
                    main.mnuItemsCategoryEdit.PerformClick()
                    Assert.Equal("Distance", Field(Of ComboBox)(main, "m_cbxCategories").Text)
                    AnswerMessage("Yes")
                    main.mnuItemsCategoryDelete.PerformClick()
                    Assert.Equal(-1, Field(Of Categories)(main, "m_categories").IndexOf("Distance"))
                    Assert.Equal(3, Field(Of ComboBox)(main, "m_cbxCategories").Items.Count)
                End Sub)
    End Sub

    ' 26, 11 (memories kept)
    <Fact> Public Sub SettingsAreWrittenAtCloseAndReadAtStart()
        RunMain(Sub(main)
                    ' Settings changed in the first run are written when that window closes, and
                    ' the second run keeps the files so it reads them back. With radians and three
                    ' places, Sin(Pi/2) gives 1, and the memory text and column width come back as
                    ' they were set.
                    Options.AngleFormat = AngleFormat.Radian
                    Options.DecimalPlaces = 3
                    Field(Of ContextMenu)(main, "cmuMemory").MenuItems(0).Text = "M1: 12.5"
                    Units(main).Columns(1).Width = 77
                End Sub)
        Assert.True(File.Exists(ConfigFile))
        RunMain(Sub(main)
                    Assert.Equal(3, Options.DecimalPlaces)
                    Assert.Equal(AngleFormat.Radian, Field(Of InfoBar)(main, "m_infoBar").AngleFormat)
                    Evaluate(main, "Sin(Pi/2)")
                    Assert.Equal("1", Result(main))
                    Assert.Equal("M1: 12.5", Field(Of ContextMenu)(main, "cmuMemory").MenuItems(0).Text)
                    Assert.Equal(77, Units(main).Columns(1).Width)
                End Sub, keepFiles:=True)
    End Sub

    ' 27
    <Fact> Public Sub AboutShowsTheVersionStatusAndLinks()
        Dim output As String = ""
        Dim status As String = ""
        ' The handler captures the about form's title and status, then invokes OnClick on both
        ' link labels. The captured native output shows the browser and the mail program being
        ' started.
        Answer(Function(f)
                   If Not TypeOf f Is frmAbout Then Return False
                   Dim about As frmAbout = DirectCast(f, frmAbout)
                   status = about.lblTitle.Text & "|" & about.lblStatus.Text
                   output = NativeOutput(Sub() Invoke(Field(Of Control)(about, "lblWebsitelink"), "OnClick", EventArgs.Empty))
                   output &= NativeOutput(Sub() Invoke(Field(Of Control)(about, "lblEmailLink"), "OnClick", EventArgs.Empty))
                   f.Close()
                   Return True
               End Function)
        RunMain(Sub(main) main.mnuToolsAbout.PerformClick())
        ' The title ends in a three-part version number and the status reads "Evaluation version".
        Assert.Matches("^CALConvert v\d+\.\d+\.\d+\|Evaluation version$", status)
        Assert.Contains("CreateProcess: iexplore.exe http://www.jalledex.com/", output)
        Assert.Contains("CreateProcess: tmail.exe mailto:support@jalledex.com?subject=CALConvert", output)
    End Sub

    ' 28
    <Fact> Public Sub ToolsHelpOpensTheContentsOfTheHelpFile()
        Dim output As String = ""
        ' Tools Help starts the help viewer at the Main_Contents anchor. The help file beside the
        ' program is checked to contain that anchor, so the link has a target.
        RunMain(Sub(main) output = NativeOutput(Sub() main.mnuToolsHelp.PerformClick()))
        Assert.Contains("CreateProcess: peghelp.exe \Windows\CALConvert.htm#Main_Contents", output)
        Assert.Contains("name=""Main_Contents""", File.ReadAllText(Path.Combine([Const].STARTUP_PATH, "CALConvert.htm")))
    End Sub

    ' 29
    <Fact> Public Sub ALandscapeScreenIsOfferedPortraitAndClosesWhenItCannotTurn()
        Dim output As String = ""
        ' A bare form hosts the check. The answers say Yes to the offer and OK to the error box
        ' that follows. OrientationCheck(320) calls ChangeDisplaySettingsEx and returns False,
        ' while OrientationCheck(240) returns True.
        RunDialog(Function() New Form, Sub(form)
                                AnswerMessage("Yes")
                                Answer(Function(f) ClickButton(f, "OK", f.GetType().Name = "MessageBoxForm"))
                                output = NativeOutput(Sub() Assert.False(OrientationCheck(320)))
                                Assert.True(OrientationCheck(240))
                            End Sub)
        Assert.StartsWith("Cannot change screen orientation.", Messages.Last())
        Assert.Contains("ChangeDisplaySettingsEx", output)
    End Sub

    ''' <summary>
    ''' Builds a category list from a new Config, so the dialog tests work on their own list. They
    ''' need no main window and none of the reminders it shows before these actions.
    ''' </summary>
    Private Shared Function DefaultCategories() As Categories
        Dim cfg As New Config
        cfg.LoadCategories(True)
        Return cfg.Categories
    End Function

    ' 19 (the wizard, as the test's own call behind the licence)
    <Fact> Public Sub TheNewUnitWizardAddsAConversionByFormula()
        ' The wizard runs over the defaults with Temperature preselected. Its pages take the name
        ' Rankine, the type Conversion from Celsius, one formula for each direction and the suffix
        ' " °R". Two more Next clicks finish it.
        Dim categories As Categories = DefaultCategories()
        Dim temperature As Integer = categories.IndexOf("Temperature")
        Dim wizard As frmUnit = RunDialog(Function() New frmUnit(categories, temperature), Sub(form)
                              form.btnNext.PerformClick()
                              Field(Of TextBox)(form, "tbxName").Text = "Rankine"
                              form.btnNext.PerformClick()
                              Field(Of ComboBox)(form, "cbxType").SelectedItem = UnitType.Conversion
                              Field(Of ComboBox)(form, "cbxConvertFrom").SelectedItem = "Celsius"
                              form.btnNext.PerformClick()
                              Field(Of CheckBox)(form, "ckbIsFormula").Checked = True
                              Field(Of TextBox)(form, "tbxExpression1").Text = "(x+273.15)*9/5"
                              Field(Of TextBox)(form, "tbxExpression2").Text = "x*5/9-273.15"
                              form.btnNext.PerformClick()
                              Field(Of TextBox)(form, "tbxSuffix").Text = " °R"
                              form.btnNext.PerformClick()
                              form.btnNext.PerformClick()
                          End Sub)
        Assert.Equal(DialogResult.OK, wizard.DialogResult)
        ' Setting Celsius to 100 and updating the category drives Rankine through its first
        ' formula: (100+273.15)*9/5 = 671.67.
        Dim c As Category = wizard.Categories(temperature)
        c.UpdateUnits(c.IndexOf("Celsius"), 100)
        Assert.Equal(" °R", c(c.IndexOf("Rankine")).Suffix)
        Assert.Equal(671.67, c(c.IndexOf("Rankine")).Value, 6)
    End Sub

    ' 20
    <Fact> Public Sub EditUnitRenamesTheUnitsThatUseItAndCancelLeavesThemAsTheyWere()
        ' The first run renames Centimetre to cm and then cancels, so Inch still names Centimetre
        ' as its source.
        Dim categories As Categories = DefaultCategories()
        Dim length As Integer = categories.IndexOf("Length")
        RunDialog(Function() New frmUnit(categories, length, categories(length).IndexOf("Centimetre")), Sub(form)
                      form.btnNext.PerformClick()
                      Field(Of TextBox)(form, "tbxName").Text = "cm"
                      form.btnNext.PerformClick()
                      form.btnCancel.PerformClick()
                  End Sub)
        Assert.Equal("Centimetre", categories(length)(categories(length).IndexOf("Inch")).ConvertFrom)
        Dim falling As Integer = categories.IndexOf("Falling Object")
        ' Renaming t to time and finishing the wizard rewrites Speed's expression to use [time];
        ' the loop clicks Next on pages 2 to 6. After setting time to 2 and updating the category,
        ' Distance comes out as 19.6133.
        Dim wizard As frmUnit = RunDialog(Function() New frmUnit(categories, falling, categories(falling).IndexOf("t")), Sub(form)
                              form.btnNext.PerformClick()
                              Field(Of TextBox)(form, "tbxName").Text = "time"
                              For page As Integer = 2 To 6
                                  form.btnNext.PerformClick()
                              Next
                          End Sub)
        Dim c As Category = wizard.Categories(falling)
        Assert.Equal("[g]*[time]", c(c.IndexOf("Speed")).Expression)
        c.UpdateUnits(c.IndexOf("time"), 2)
        Assert.Equal(19.6133, c(c.IndexOf("Distance")).Value, 4)
        ' Moved to a category that has a unit of its name, the unit is refused that name.
        categories(length).Add(New Unit(UnitType.Constant, "Kelvin"))
        Dim temperature As Integer = categories.IndexOf("Temperature")
        ' Kelvin is moved from Temperature to Length, which now holds a constant named Kelvin. The
        ' second Next therefore brings the refusal message, and Cancel closes the wizard.
        RunDialog(Function() New frmUnit(categories, temperature, categories(temperature).IndexOf("Kelvin")), Sub(form)
                      form.lbxCategory.SelectedIndex = length
                      form.btnNext.PerformClick()
                      AnswerMessage("OK")
                      form.btnNext.PerformClick()
                      form.btnCancel.PerformClick()
                  End Sub)
        Assert.Equal("Another unit has the same name as Kelvin.", Messages.Single())
    End Sub

    ' 19 (the wizard's lists of units and symbols to insert)
    <Fact> Public Sub TheWizardInsertsOnlyASelectedUnitOrSymbol()
        ' For a new Result unit's expression, the Insert list holds three items, and Insert with
        ' nothing selected leaves the expression empty. In the suffix box, the same Insert puts in
        ' "°".
        Dim categories As Categories = DefaultCategories()
        Dim falling As Integer = categories.IndexOf("Falling Object")
        RunDialog(Function() New frmUnit(categories, falling), Sub(form)
                      form.btnNext.PerformClick()
                      Field(Of TextBox)(form, "tbxName").Text = "Energy"
                      form.btnNext.PerformClick()
                      Field(Of ComboBox)(form, "cbxType").SelectedItem = UnitType.Result
                      form.btnNext.PerformClick()
                      Dim expression As TextBox = Field(Of TextBox)(form, "tbxExpression1")
                      expression.Focus()
                      Invoke(form, "cmuMain_Popup", form.cmuMain, EventArgs.Empty)
                      form.cmuMainInsert.PerformClick()
                      Assert.Equal(3, form.lvwInsertItems.Items.Count)
                      form.btnInsertInsert.PerformClick()
                      Assert.Equal("", expression.Text)
                      form.btnInsertCancel.PerformClick()
                      expression.Text = "[g]*2"
                      form.btnNext.PerformClick()
                      Dim suffix As TextBox = Field(Of TextBox)(form, "tbxSuffix")
                      suffix.Focus()
                      Invoke(form, "cmuMain_Popup", form.cmuMain, EventArgs.Empty)
                      form.cmuMainInsert.PerformClick()
                      form.btnInsertInsert.PerformClick()
                      Assert.Equal("°", suffix.Text)
                      form.btnCancel.PerformClick()
                  End Sub)
    End Sub

    ' 22 (New Category, as the test's own call behind the licence)
    <Fact> Public Sub NewCategoryAddsItInOrderAndRefusesATakenName()
        Dim categories As Categories = DefaultCategories()
        ' The duplicate check ignores case, so "length" is refused against Length. Area then goes
        ' in at index 0, ahead of the other names, with its information text.
        RunDialog(Function() New frmCategory With {.Categories = categories}, Sub(dialog)
                              AnswerMessage("OK")
                              dialog.tbxName.Text = "length"
                              dialog.btnOK.PerformClick()
                              dialog.tbxName.Text = "Area"
                              dialog.tbxInformation.Text = "Square units."
                              dialog.btnOK.PerformClick()
                          End Sub)
        Assert.Equal("Category with the name 'length' already exists.", Messages.Single())
        Assert.Equal(0, categories.IndexOf("Area"))
        Assert.Equal("Square units.", categories(0).Information)
    End Sub

    ' 25
    <Fact> Public Sub ALayoutFileChosenInOptionsLoadsAndUntickingBringsTheDefaultBack()
        ' The layout file has one line per part, with fields split by "|". It sets the display,
        ' category and units boxes and three buttons, and the second button also has a shifted
        ' label and value. The display's third number, 200, is the width the test later checks.
        Dim file As String = Path.Combine(Path.GetTempPath(), "Three keys.ccl")
        IO.File.WriteAllText(file, "display|2|30|200|40|White|Black|Tahoma|10" & vbLf & "category|2|74|100|21|Tahoma|9" & vbLf &
                             "units|2|98|100|100|Tahoma|8" & vbLf & "keys|Tahoma|8" & vbLf & "button|110|74|30|30|1|1" & vbLf &
                             "button|140|74|30|30|sin|Sin()|asin|ASin()" & vbLf & "button|170|74|30|30|=|[ENTER]")
        RunMain(Sub(main)
                    Answer(Function(f)
                               If Not TypeOf f Is frmOptions Then Return False
                               DirectCast(f, frmOptions).ckbUseLayoutFile.Checked = True
                               DirectCast(f, frmOptions).tbxFilename.Text = file
                               f.Close()
                               Return True
                           End Function)
                    main.mnuToolsOptions.PerformClick()
                    ' Loading the file leaves exactly its three buttons. Unticking the option
                    ' clears the file name and brings back the default 30 buttons.
                    Assert.Equal(3, Field(Of ButtonCollection)(main, "m_buttons").Count)
                    Assert.Equal(200, Display(main).Width)
                    Answer(Function(f)
                               If Not TypeOf f Is frmOptions Then Return False
                               DirectCast(f, frmOptions).ckbUseLayoutFile.Checked = False
                               f.Close()
                               Return True
                           End Function)
                    main.mnuToolsOptions.PerformClick()
                    Assert.Equal("", Options.LayoutFile)
                    Assert.Equal(30, Field(Of ButtonCollection)(main, "m_buttons").Count)
                End Sub)
    End Sub

End Class
