''' <summary>
''' The rules, branches and error paths the jobs rest on, below the windows.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Builds a new Calc for each expression, so the angle setting of one call never carries into
    ''' the next; degrees are used unless a test asks otherwise.
    ''' </summary>
    Private Shared Function Evaluate(ByVal expression As String, Optional ByVal angle As AngleFormat = AngleFormat.Degree) As Double
        Dim calc As New Calc
        calc.AngleType = angle
        Return calc.Expression(expression)
    End Function

    ''' <summary>
    ''' The expected values show precedence and grouping: 2^3^2 groups from the right as 2^9 = 512;
    ''' 10-2-3 groups from the left as 5; -2^2 gives 4, so the minus binds before the power; 5% is
    ''' 0.05, so 200*5% is 10; -7\2 gives -4, rounded down and not toward zero; and "1 or 2 and 4"
    ''' gives 0, because 1 or 2 = 3 comes first and 3 and 4 = 0.
    ''' </summary>
    <Theory>
    <InlineData("2^3^2", 512)>
    <InlineData("10-2-3", 5)>
    <InlineData("-2^2", 4)>
    <InlineData("200*5%", 10)>
    <InlineData("-7\2", -4)>
    <InlineData("7 mod 4", 3)>
    <InlineData("1+2<4", 1)>
    <InlineData("1<<3", 8)>
    <InlineData("6 and 3", 2)>
    <InlineData("1.5e-3*2", 0.003)>
    <InlineData("1e2-50", 50)>
    <InlineData("1 or 2 and 4", 0)>
    <InlineData("fact(4)+frac(-2.5)", 23.5)>
    <InlineData("hour(timeserial(18,30,0))", 18)>
    Public Sub CalcKeepsPrecedenceAssociativityAndFunctions(ByVal expression As String, ByVal expected As Double)
        Assert.Equal(expected, Evaluate(expression), 9)
    End Sub

    ''' <summary>
    ''' Start and Length are zero-based offsets into the expression: in "2*[Foot]" they cover "Foot"
    ''' (3 to 6), in "1+2)" the stray ")" at 3, and "dateserial(2024,13,1)" points at 16, where the
    ''' month 13 begins.
    ''' </summary>
    <Theory>
    <InlineData("1+", "Missing term", 2, 0)>
    <InlineData("(1+2", "Unbalanced parensis", 4, 0)>
    <InlineData("1.2.3", "Invalid number format", 0, 4)>
    <InlineData("2E+", "Invalid number format", 0, 4)>
    <InlineData("2*[Foot]", "Unknown symbol", 3, 4)>
    <InlineData("dateserial(2024,13,1)", "Greater than max. limit", 16, 0)>
    <InlineData("dateserial(2024,2,30)", "Year, Month, and Day parameters describe an un-representable DateTime.", 20, 0)>
    <InlineData("sin 1", "Missing '('", 3, 0)>
    <InlineData("1+2)", "Unbalanced parensis", 3, 1)>
    <InlineData("2 3", "Missing operator", 2, 1)>
    Public Sub CalcErrorsNameTheFaultyPart(ByVal expression As String, ByVal message As String, ByVal start As Integer, ByVal length As Integer)
        Dim ex As CalcExpressionException = Assert.Throws(Of CalcExpressionException)(Function() Evaluate(expression))
        Assert.Equal(message, ex.Message)
        Assert.Equal(start, ex.Start)
        Assert.Equal(length, ex.Length)
    End Sub

    ''' <summary>
    ''' In th-TH the default calendar is the Thai Buddhist one, so any step that read the year
    ''' through the current culture would give a different day.
    ''' </summary>
    <Fact> Public Sub DateSerialGivesTheSameDayWhateverTheCulture()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("th-TH")
        Try
            ' The expected value is the day count since 1 January of year 1, that is, the date's
            ' ticks divided by the ticks in one day.
            Assert.Equal(CDbl(New Date(2024, 3, 1).Ticks \ TimeSpan.TicksPerDay), Evaluate("dateserial(2024,3,1)"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact> Public Sub TrigFollowsTheAngleFormat()
        Assert.Equal(1.0, Evaluate("sin(90)"), 9)
        Assert.Equal(1.0, Evaluate("sin(pi/2)", AngleFormat.Radian), 9)
        ' In gradians 100 is a right angle, so the sine is 1, the same as 90 degrees.
        Assert.Equal(1.0, Evaluate("sin(100)", AngleFormat.Gradients), 9)
        ' Under the default degree setting asin(1) still gives pi/2, so this inverse is checked in
        ' radians.
        Assert.Equal(Math.PI / 2, Evaluate("asin(1)"), 9)
    End Sub

    <Fact> Public Sub UnitsWorkOutTheirTextWhenSet()
        Dim u As New Unit(UnitType.Conversion, "Inch")
        ' The factor text is parsed when set: 1/2.54 rounds to 0.3937 at four places.
        u.StrFactor = "1/2.54"
        Assert.False(u.FactorHasTokens)
        Assert.Equal(0.3937, u.Factor, 4)
        ' A bracketed name in the text is what sets FactorHasTokens.
        u.StrFactor = "[rate]*2"
        Assert.True(u.FactorHasTokens)
        ' Text that does not parse is refused at once, by the setter itself.
        Assert.Throws(Of CalcExpressionException)(Sub() u.StrFactor = "2*")
        Dim v As New Unit(UnitType.Variable, "t")
        ' For a variable the expression is worked out on assignment, so Value is 12 straight away.
        v.Expression = "3*4"
        Assert.Equal(12.0, v.Value)
        Assert.Equal("V", v.TypeAbb)
        Assert.Equal("X", New Unit(UnitType.ConversionFormula, "F").TypeAbb)
        Assert.Equal("C", New Unit(UnitType.Constant, "g").TypeAbb)
        Assert.Equal("R", New Unit(UnitType.Result, "d").TypeAbb)
    End Sub

    Private Shared Function Defaults() As Categories
        Dim cfg As New Config
        ' Every test that calls this gets its own Config, so the edits one test makes to its
        ' categories do not reach another.
        cfg.LoadCategories(True)
        Return cfg.Categories
    End Function

    Private Shared Function ValueOf(ByVal c As Category, ByVal unit As String) As Double
        Return c(c.IndexOf(unit)).Value
    End Function

    ''' <summary>
    ''' Mile = 1 gives 1609.344 metres and 5280 * 12 = 63360 inches; 233.15 K is -40, the point
    ''' where Celsius and Fahrenheit meet; with t = 2 the falling object's g*t^2/2 and g*t both come
    ''' to 19.6133.
    ''' </summary>
    <Fact> Public Sub UpdateUnitsWorksThroughFactorsFormulasAndReferences()
        Dim categories As Categories = Defaults()
        Dim length As Category = categories(categories.IndexOf("Length"))
        length.UpdateUnits(length.IndexOf("Mile"), 1)
        Assert.Equal(1609.344, ValueOf(length, "Metre"), 6)
        Assert.Equal(63360.0, ValueOf(length, "Inch"), 6)
        Dim temperature As Category = categories(categories.IndexOf("Temperature"))
        temperature.UpdateUnits(temperature.IndexOf("Kelvin"), 233.15)
        Assert.Equal(-40.0, ValueOf(temperature, "Celsius"), 9)
        Assert.Equal(-40.0, ValueOf(temperature, "Fahrenheit"), 9)
        Dim falling As Category = categories(categories.IndexOf("Falling Object"))
        falling.UpdateUnits(falling.IndexOf("t"), 2)
        Assert.Equal(19.6133, ValueOf(falling, "Distance"), 4)
        Assert.Equal(19.6133, ValueOf(falling, "Speed"), 4)
        ' A factor that refers to another unit is worked out with it each time.
        Dim money As New Category("Money", "")
        Dim rate As New Unit(UnitType.Variable, "rate")
        rate.Expression = "2"
        Dim euro As New Unit(UnitType.Conversion, "Euro")
        Dim pound As New Unit(UnitType.Conversion, "Pound")
        ' Pound refers to the variable rate, so its factor is worked out again on each update
        ' rather than fixed once.
        pound.StrFactor = "1/[rate]"
        pound.ConvertFrom = "Euro"
        money.Add(euro)
        money.Add(rate)
        money.Add(pound)
        ' With rate 2 the factor is 1/2, so 5 pounds gives 5 / 0.5 = 10 euros.
        money.UpdateUnits(money.IndexOf("Pound"), 5)
        Assert.Equal(10.0, ValueOf(money, "Euro"))
        ' Changing rate to 4 recomputes Pound from the stored 10 euros: 10 * 1/4 = 2.5.
        money.UpdateUnits(money.IndexOf("rate"), 4)
        Assert.Equal(2.5, ValueOf(money, "Pound"))
    End Sub

    ''' <summary>
    ''' A unit whose source is absent from its category must neither stall the update nor lose its
    ''' value, and a failing formula must not remove units.
    ''' </summary>
    <Fact> Public Sub UpdateUnitsEndsWithAMissingSourceAndKeepsTheUnitsWhenOneFails()
        Dim categories As Categories = Defaults()
        Dim length As Category = categories(categories.IndexOf("Length"))
        Dim yard As New Unit(UnitType.Conversion, "Yard")
        yard.StrFactor = "3"
        yard.ConvertFrom = "Fathom"
        yard.Value = 4
        length.Add(yard)
        ' Run on a task with a ten-second wait so an update that never ends fails the test and
        ' does not hang the run.
        Assert.True(Threading.Tasks.Task.Run(Sub() length.UpdateUnits(length.IndexOf("Mile"), 1)).Wait(10000), "UpdateUnits did not end")
        Assert.Equal(4.0, ValueOf(length, "Yard"))
        Assert.Equal(1609.344, ValueOf(length, "Metre"), 6)
        Dim falling As Category = categories(categories.IndexOf("Falling Object"))
        Dim height As New Unit(UnitType.Result, "Height")
        height.Expression = "[h]*2"
        falling.Add(height)
        ' Height refers to [h], which the category does not hold, so the update throws.
        Assert.Throws(Of CalcExpressionException)(Sub() falling.UpdateUnits(falling.IndexOf("t"), 2))
        ' The count is still 5 after the failure, so no unit was dropped.
        Assert.Equal(5, falling.Count)
    End Sub

    <Fact> Public Sub ACategoryKnowsItsBaseUnitDateFormulasAndSorts()
        Dim categories As Categories = Defaults()
        Dim length As Category = categories(categories.IndexOf("Length"))
        Assert.Equal("Metre", length.BaseName)
        Assert.False(length.ContainsDateFormula())
        Assert.True(categories(categories.IndexOf("Date")).ContainsDateFormula())
        ' With no arguments every unit is worked out, so the later sort by value has values to
        ' compare.
        length.UpdateUnits()
        ' In descending order of value Centimetre comes first, since one metre is the most
        ' centimetres; by ascending name it also comes first.
        length.SortUnits(False, UnitSortField.Value)
        Assert.Equal("Centimetre", length(0).Name)
        length.SortUnits(True, UnitSortField.Name)
        Assert.Equal("Centimetre", length(0).Name)
        ' The lower-case "metre" still finds Metre; once the base unit is gone BaseName gives
        ' Nothing.
        length.RemoveAt(length.IndexOf("metre"))
        Assert.Null(length.BaseName)
    End Sub

    <Fact> Public Sub AUnitInUseIsNamedByTheUnitThatUsesIt()
        Dim categories As Categories = Defaults()
        Dim length As Category = categories(categories.IndexOf("Length"))
        ' The result names the first unit whose factor or formula refers to the one asked about;
        ' Mile, which nothing uses, gives Nothing.
        Assert.Equal("Mile", CheckIfUnitIsUsed(length, length.IndexOf("Foot")))
        Assert.Null(CheckIfUnitIsUsed(length, length.IndexOf("Mile")))
        Dim falling As Category = categories(categories.IndexOf("Falling Object"))
        Assert.Equal("Distance", CheckIfUnitIsUsed(falling, falling.IndexOf("g")))
        Dim temperature As Category = categories(categories.IndexOf("Temperature"))
        Assert.Equal("Fahrenheit", CheckIfUnitIsUsed(temperature, temperature.IndexOf("Celsius")))
    End Sub

    ''' <summary>
    ''' Options and ConfigFile are shared state, so this test sets them itself and starts by
    ''' deleting any file left over.
    ''' </summary>
    <Fact> Public Sub SavedSettingsReadBackAndABadFileGivesTheDefaults()
        File.Delete(ConfigFile)
        ' The ampersand here and the quotes and angle brackets in Information check that special
        ' characters survive the round trip through the XML file.
        Options = New Settings.Options With {.LayoutFile = "/tmp/keys & more.ccl", .DecimalPlaces = 6, .ResultFormat = ResultFormat.Fixed, .AngleFormat = AngleFormat.Gradients, .CurrencyCat = "Money"}
        Dim categories As Categories = Defaults()
        Dim falling As Category = categories(categories.IndexOf("Falling Object"))
        falling(falling.IndexOf("t")).Expression = "[g]/2"
        falling.Information = "Distance <d> & ""time"""
        Config.SaveConfigFile(categories, "1|2|3|4|5|6|7|8", "10|20|30")
        ' Options is reset before reading, so every value checked below can only come from the
        ' file.
        Options = New Settings.Options
        Dim cfg As New Config
        cfg.LoadOptions()
        cfg.LoadCategories(False)
        Assert.Equal("/tmp/keys & more.ccl|6|Fixed|Gradients|Money", String.Join("|", Options.LayoutFile, Options.DecimalPlaces, Options.ResultFormat, Options.AngleFormat, Options.CurrencyCat))
        ' The eighth of the eight pipe-separated values saved above is read back by index 7, and
        ' the third width by index 2.
        Assert.Equal("8", cfg(7))
        Assert.Equal(30, cfg.UnitsViewColumnWidths(2))
        Assert.Equal(4, cfg.Categories.Count)
        Dim read As Category = cfg.Categories(cfg.Categories.IndexOf("Falling Object"))
        Assert.Equal("[g]/2", read(read.IndexOf("t")).Expression)
        Assert.Equal("Distance <d> & ""time""", read.Information)
        Assert.Equal("[g]*[t]^2/2", read(read.IndexOf("Distance")).Expression)
        Dim temperature As Category = cfg.Categories(cfg.Categories.IndexOf("Temperature"))
        Assert.Equal("(@-32)*5/9", temperature(temperature.IndexOf("Fahrenheit")).FormulaFrom)
        Assert.True(cfg.Categories(cfg.Categories.IndexOf("Date"))(0).DateFormula)

        ' A decimal place count of 99 is out of range, so loading deletes the file and falls back
        ' to the default of four places.
        File.WriteAllText(ConfigFile, "<CALConvert><options layout="""" dp=""99""/></CALConvert>")
        cfg.LoadOptions()
        Assert.False(File.Exists(ConfigFile))
        Assert.Equal(4, Options.DecimalPlaces)
    End Sub

    <Fact> Public Sub ExportThenImportGivesTheSameCategory()
        Dim categories As Categories = Defaults()
        Dim temperature As Category = categories(categories.IndexOf("Temperature"))
        Dim file As String = Path.Combine(Path.GetTempPath(), "Temperature.ccc")
        Config.Export(file, temperature)
        Dim read As Category = Config.Import(file)
        Assert.Equal(temperature.Name, read.Name)
        Assert.Equal(temperature.Information, read.Information)
        ' Each unit is joined into one string of name, formula, source and precision, so both the
        ' unit order and every field must match.
        Assert.Equal(String.Join(";", From u As Unit In temperature Select u.Name & u.FormulaTo & u.ConvertFrom & u.Precision),
                     String.Join(";", From u As Unit In read Select u.Name & u.FormulaTo & u.ConvertFrom & u.Precision))
        Assert.Equal("Celsius", read.BaseName)
    End Sub

    ''' <summary>
    ''' The buffer holds five copies of a 20-byte code, 100 bytes in all; the timestamp overwrites
    ''' only bytes 0 to 7, so bytes 80 to 99 still hold the code.
    ''' </summary>
    <Fact> Public Sub ALicenceFileAsRegisterWritesItDecryptsToTheCodeAtOffset80()
        Dim buffer(99) As Byte
        For index As Integer = 0 To 4
            Text.Encoding.ASCII.GetBytes("ABCDEFGHIJKLMNOPQRST").CopyTo(buffer, index * 20)
        Next
        BitConverter.GetBytes(Date.Now.Ticks).CopyTo(buffer, 0)
        Dim written As Byte() = RC4Crypto.EncryptBytes(buffer)
        ' The encrypted bytes at 80 must differ from the plain code, and decrypting them must give
        ' it back.
        Assert.NotEqual(Text.Encoding.ASCII.GetString(written, 80, 20), "ABCDEFGHIJKLMNOPQRST")
        Assert.Equal("ABCDEFGHIJKLMNOPQRST", Text.Encoding.ASCII.GetString(New RC4().Decrypt(written), 80, 20))
    End Sub

    ''' <summary>
    ''' Refused are an empty code, a last group one letter short, a stray character, and a code with
    ''' the full shape that still fails.
    ''' </summary>
    <Theory>
    <InlineData("")>
    <InlineData("ABCDE-FGHIJ-KLMNO-PQRS")>
    <InlineData("ABCDE-FGHIJ-KLMNO-PQRS!")>
    <InlineData("ABCDE-FGHIJ-KLMNO-PQRST")>
    Public Sub TheCodeCheckRefusesBadCodes(ByVal code As String)
        Assert.False(New IBANChecker().IsValid(code))
    End Sub

    <Fact> Public Sub TheHistoryWalksBackAndForthAndEndsWithNothing()
        Dim history As New ResultsHistory
        Assert.Equal("", history.Retrieve(ResultsHistory.Retreive.Next, False))
        history.Add("1")
        history.Add("2")
        history.Add("3")
        ' With True, the newest entry counts as already on display, so the first step back gives 2
        ' instead of 3.
        Assert.Equal("2", history.Retrieve(ResultsHistory.Retreive.Next, True))
        Assert.Equal("1", history.Retrieve(ResultsHistory.Retreive.Next, False))
        Assert.Equal("", history.Retrieve(ResultsHistory.Retreive.Next, False))
        Assert.Equal("2", history.Retrieve(ResultsHistory.Retreive.Previous, False))
        Assert.Equal("3", history.Retrieve(ResultsHistory.Retreive.Previous, False))
        Assert.Equal("", history.Retrieve(ResultsHistory.Retreive.Previous, False))
        history.Add("4")
        ' Adding an entry moves the position back to the newest, so the next step gives 4.
        Assert.Equal("4", history.Retrieve(ResultsHistory.Retreive.Next, False))
        ' An error message is no result: the display holds an expression the history did not take.
        history.Add("5")
        Dim bar As New InfoBar
        ' An error message does not count as a result, so ResultDisplayed is False and Next gives
        ' 5, the entry not yet shown.
        bar.SetResult("Missing term")
        Assert.Equal("5", history.Retrieve(ResultsHistory.Retreive.Next, bar.ResultDisplayed))
    End Sub

    <Fact> Public Sub ResultsFollowTheNumberFormatAndFallBackWhenTooLong()
        Options = New Settings.Options
        ' The last two arguments are four decimal places and a limit of 11 characters.
        Assert.Equal("1234.5", FormattedResult(1234.5, 4, 11))
        Options.ResultFormat = ResultFormat.Fixed
        Assert.Equal("1234.5000", FormattedResult(1234.5, 4, 11))
        Options.ResultFormat = ResultFormat.Scientific
        Assert.Equal("1.2345e+003", FormattedResult(1234.5, 4, 11))
        Options.ResultFormat = ResultFormat.Normal
        ' The 12 digits of 123456789012 do not fit in 11, so Normal falls back to exponent form
        ' with four decimals.
        Assert.Equal("1.2346e+11", FormattedResult(123456789012.0, 4, 11))
    End Sub

    <Fact> Public Sub ALayoutFileGivesTheItemsAndShiftedButtons()
        Options = New Settings.Options With {.LayoutFile = Path.Combine(Path.GetTempPath(), "keys.txt")}
        ' Fields are separated by pipes and a line starting with # is skipped; the first button
        ' has both a normal and a shifted caption and function, the second only the normal pair.
        File.WriteAllText(Options.LayoutFile, "# two keys" & vbLf & "display|1|2|3|4|Yellow|Blue|Tahoma|12" & vbLf & "keys|Tahoma|8" & vbLf &
                          "button|10|20|30|40|sin|Sin()|asin|ASin()" & vbLf & "button|50|20|30|40|AC|[AC]")
        Dim layout As New Layout
        layout.Load()
        Assert.Equal(New Rectangle(1, 2, 3, 4), layout.Display.Bounds)
        Assert.Equal(Color.Yellow.ToArgb(), layout.Display.BackColor.ToArgb())
        Assert.Equal(12.0F, layout.Display.Font.Size)
        Assert.Equal(2, layout.Buttons.Count)
        Dim sin As CALConvert.Button = layout.Buttons(0)
        Assert.True(sin.IsShiftAvailable)
        sin.Shift = True
        Assert.Equal("ASin()", sin.Function)
        Assert.False(layout.Buttons(1).IsShiftAvailable)
        ' A button without shifted values keeps its normal function even when Shift is set.
        layout.Buttons(1).Shift = True
        Assert.Equal("[AC]", layout.Buttons(1).Function)
    End Sub

End Class
