' Keeps unit-conversion categories and program options in an XML config file, and recalculates the
' values of a category's units after one of them changes. KeyFilter sees key-down messages before
' they are dispatched and turns Up and Down pressed in one text box into an event. Config reads
' categories and options from the config file beside the program, or from an embedded default. It
' saves or exports categories as text in the same layout that readCategory parses. Category is a
' list of Unit objects that tracks its base unit and a count of date-formula units, and
' UpdateUnits spreads a new value through it with a Calc symbol table.
#Region "Imports"

Imports System.Reflection

Imports Microsoft.WindowsCE.Forms

Imports System.Xml

#End Region

''' <summary>
''' Once registered as a message filter, it sees each message before dispatch, and returning True
''' from PreFilterMessage stops the message from reaching the control.
''' </summary>
Public Class KeyFilter
    Implements Microsoft.WindowsCE.Forms.IMessageFilter

    ''' <summary>
    ''' This is the Windows WM_KEYDOWN message, whose WParam holds the virtual key code of the
    ''' pressed key.
    ''' </summary>
    Private Const KEY_PRESSED As Int32 = &H100

    ''' <summary>
    ''' upKey is True for the Up arrow and False for the Down arrow.
    ''' </summary>
    Public Event ArrowKey_Pressed(ByVal upKey As Boolean)

    Private ctl As TextBox

    Public Sub New(ByVal tbx As TextBox)
        Me.ctl = tbx
    End Sub

    Public Function PreFilterMessage(ByRef m As Microsoft.WindowsCE.Forms.Message) As Boolean Implements Microsoft.WindowsCE.Forms.IMessageFilter.PreFilterMessage
        Dim key As Integer = m.WParam.ToInt32
        'select the key that was pressed and simulate the click event.
        If m.Msg = KEY_PRESSED Then
            Select Case key
                Case Keys.Up
                    ' The arrow is taken only while the text box has focus, so arrow keys keep
                    ' their normal behaviour in other controls.
                    If ctl.Focused Then
                        RaiseEvent ArrowKey_Pressed(True)
                        Return True
                    End If
                Case Keys.Down
                    If ctl.Focused Then
                        RaiseEvent ArrowKey_Pressed(False)
                        Return True
                    End If
            End Select
        End If
        ' Other messages, other keys, and arrows pressed while the text box lacks focus all return
        ' False, so normal processing continues.
        Return False
    End Function
End Class

#Region "Config File"

''' <summary>
''' Holds the loaded categories, the memory strings and the units-view column widths, and writes
''' option values into the shared Options.
''' </summary>
Public Class Config

    Private Const defLabelTextSmall As Single = 8
    Private Const defLabelTextLarge As Single = 10
    Private Const defLayoutHeight As Integer = 70
    Private Const defMemoryWidth As Integer = 200
    Private Const XML_VERSION_TAG As String = "<?xml version=""1.0"" encoding=""utf-8""?>"

    Private _categories As Categories
    ''' <summary>
    ''' Starts as eight Nothing entries, but LoadOptions replaces it with the split memory
    ''' attribute, so its length then follows the file.
    ''' </summary>
    Private _memories() As String = New String(7) {} '8 memories
    Private _unitsViewColumnWidths() As String = New String(2) {} 'units view column widths
    Private Shared ConfigFile As String = System.IO.Path.Combine([Const].STARTUP_PATH, [Const].APP_NAME & ".config")

    Public Sub New()

    End Sub

#Region "Load CALConvert.config"

    ''' <summary>
    ''' Builds a new Categories on every call, so earlier contents are dropped. When useDefault is
    ''' True, the user file is ignored and the embedded resource is read instead.
    ''' </summary>
    Public Sub LoadCategories(ByVal useDefault As Boolean)
        _categories = New Categories()
        Dim xmlread As XmlTextReader
        If Not useDefault AndAlso System.IO.File.Exists(ConfigFile) Then '=> default resource
            xmlread = New XmlTextReader(ConfigFile)
        Else
            xmlread = New XmlTextReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("CALConvert.CALConvert.config"))
        End If
        ' With None, whitespace nodes are not reported, so Read moves from element to element.
        xmlread.WhitespaceHandling = WhitespaceHandling.None
        ' With no resolver, the reader does not fetch external DTDs or entities named in the file.
        xmlread.XmlResolver = Nothing
        Dim doLoop As Boolean
        Do
            doLoop = True
            Do While xmlread.Read
                If xmlread.NodeType = XmlNodeType.Element Then
                    Select Case xmlread.Name
                        Case "category"
                            ' readCategory reads up to the category's end tag, so the outer loop
                            ' resumes after that category.
                            _categories.Add(readCategory(xmlread))
                    End Select
                End If
            Loop
            xmlread.Close()
            If Not doLoop Then
                xmlread = New XmlTextReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("BF_Converter.BF Converter.config"))
            End If
        Loop While Not doLoop
        xmlread = Nothing
    End Sub

    ''' <summary>
    ''' Reads the attributes of the options element by position, not by name, in the order
    ''' SaveConfigFile writes them: layout, dp, numberFormat, angleFormat, currency, memory, then
    ''' unitsViewColumnWidths. A file whose attributes are reordered would load the wrong values.
    ''' </summary>
    Public Sub LoadOptions()
        Dim xmlread As XmlTextReader
        If System.IO.File.Exists(ConfigFile) Then
            xmlread = New XmlTextReader(ConfigFile)
        Else
            xmlread = New XmlTextReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("CALConvert.CALConvert.config"))
        End If
        xmlread.WhitespaceHandling = WhitespaceHandling.None
        xmlread.XmlResolver = Nothing
        Dim doLoop As Boolean
        Dim decimalPlaces As Integer
        Do
            Try
                doLoop = True
                Do While xmlread.Read
                    If xmlread.NodeType = XmlNodeType.Element Then
                        Select Case xmlread.Name
                            Case "options"
                                ' ReadAttributeValue moves onto the attribute's text node, and
                                ' Value then returns that text.
                                xmlread.MoveToFirstAttribute()
                                xmlread.ReadAttributeValue()
                                Options.LayoutFile = xmlread.Value
                                xmlread.MoveToNextAttribute()
                                xmlread.ReadAttributeValue()
                                decimalPlaces = Integer.Parse(xmlread.Value)
                                ' The dp value must lie between 0 and 10 inclusive; 11 or -1
                                ' throws and is handled by the Catch below.
                                If decimalPlaces < 0 OrElse decimalPlaces > 10 Then
                                    Throw New Exception("dp value less than 0, or greater than " & 10 & " value allowed.")
                                End If
                                Options.DecimalPlaces = Integer.Parse(xmlread.Value)
                                xmlread.MoveToNextAttribute()
                                xmlread.ReadAttributeValue()
                                ' The stored integers are cast to the enums, matching the numeric
                                ' values SaveConfigFile writes through string concatenation.
                                Options.ResultFormat = CType(Integer.Parse(xmlread.Value), ResultFormat)
                                xmlread.MoveToNextAttribute()
                                xmlread.ReadAttributeValue()
                                Options.AngleFormat = CType(Integer.Parse(xmlread.Value), AngleFormat)
                                xmlread.MoveToNextAttribute()
                                xmlread.ReadAttributeValue()
                                Options.CurrencyCat = xmlread.Value
                                xmlread.MoveToNextAttribute()
                                xmlread.ReadAttributeValue()
                                ' The memory attribute is split on the bar, so "1|2|3" gives three
                                ' entries.
                                _memories = xmlread.Value.Split("|"c)
                                xmlread.MoveToNextAttribute()
                                xmlread.ReadAttributeValue()
                                _unitsViewColumnWidths = xmlread.Value.Split("|"c)
                        End Select
                    End If
                Loop
            Catch ex As Exception
                ' Any failure, such as a missing attribute, bad number or out-of-range dp, clears
                ' the categories and marks the pass for a retry.
                doLoop = False
                If _categories IsNot Nothing Then
                    _categories.Clear()
                End If
            Finally
                xmlread.Close()
            End Try
            If Not doLoop Then
                Try
                    ' The user file is deleted so the next start falls back to the embedded
                    ' default. An IOException during deletion is ignored, and the retry reads the
                    ' embedded resource.
                    IO.File.Delete(ConfigFile)
                Catch ex As System.IO.IOException

                End Try
                xmlread = New XmlTextReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("CALConvert.CALConvert.config"))
            End If
        Loop While Not doLoop
        xmlread = Nothing
    End Sub

    ''' <summary>
    ''' Overwrites the config file with the options and every category. The memories and
    ''' unitsViewColumnWidths strings are written unescaped and are expected already joined with
    ''' bars, since LoadOptions splits them on that character.
    ''' </summary>
    Public Shared Sub SaveConfigFile(ByVal categories As Categories, ByVal memories As String, ByVal unitsViewColumnWidths As String)
        Dim version As String = "1.00"
        Dim lang As String = [Const].LANG
        ' CreateText creates the file, or truncates an existing one, and writes UTF-8, which
        ' matches the declared encoding.
        Dim stw As System.IO.StreamWriter = System.IO.File.CreateText(ConfigFile)
        With stw
            .WriteLine(XML_VERSION_TAG)
            .WriteLine("<CALConvert version=""" & version & """ lang=""" & lang & """>")
            .Write("<options ")
            .Write("layout=""" & Security.SecurityElement.Escape(Options.LayoutFile) & """ ")
            .Write("dp=""" & Options.DecimalPlaces & """ ")
            .Write("numberFormat=""" & Options.ResultFormat & """ ")
            .Write("angleFormat=""" & Options.AngleFormat & """ ")
            ' WriteLine breaks the options tag across lines between attributes, which XML allows
            ' as whitespace inside a start tag.
            .WriteLine("currency=""" & Security.SecurityElement.Escape(Options.CurrencyCat) & """ ")
            .WriteLine("memory=""" & memories & """ ")
            .WriteLine("unitsViewColumnWidths=""" & unitsViewColumnWidths & """/>")
            .WriteLine("<categories>")
            For Each category As Category In categories
                writeCategory(category, stw)
            Next
            .WriteLine("</categories>")
            .WriteLine("</CALConvert>")
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' The reader must sit on a category element, with n as the name and i as the information. Each
    ''' unit's text is split on bars into fields: 0 type, 1 date flag, 2 name, 3 precision, 4
    ''' prefix, 5 suffix, and 6 onward type-specific. For example, "0||Metre|2|||0.001|Kilometre|1"
    ''' gives a Conversion named Metre with precision 2, factor 0.001, source Kilometre and value 1.
    ''' </summary>
    Private Shared Function readCategory(ByVal xmlr As XmlTextReader) As Category
        Dim category As New Category(xmlr.GetAttribute("n"), xmlr.GetAttribute("i"))
        ' An empty category element has no end tag, so reading further would run into the next
        ' category.
        If xmlr.IsEmptyElement Then Return category
        Do While xmlr.Read
            If xmlr.NodeType = XmlNodeType.EndElement AndAlso xmlr.Name = "category" Then Return category
            If xmlr.Name = "unit" Then
                ' ReadString returns the element text with entities resolved, which reverses the
                ' Escape calls in writeCategory.
                Dim ns() As String = xmlr.ReadString.Split("|"c)
                ' The numbers follow writeCategory: 0 Conversion, 1 ConversionFormula, 2 Constant,
                ' 3 Result, 4 Variable.
                Dim newunit As New Unit(CType(Integer.Parse(ns(0)), UnitType), ns(2))
                ' Any non-empty field 1 marks a date formula, and writeCategory writes it as "1".
                newunit.DateFormula = (ns(1) <> "")
                If ns(3) <> "" Then
                    ' A blank precision field leaves the unit's own default precision in place.
                    newunit.Precision = Integer.Parse(ns(3))
                End If
                newunit.Prefix = ns(4)
                newunit.Suffix = ns(5)
                Select Case newunit.Type
                    Case UnitType.Conversion
                        newunit.StrFactor = ns(6)
                        newunit.ConvertFrom = ns(7)
                        If ns(8) <> "" Then
                            ' The value is parsed with the same NFI provider that writeCategory
                            ' uses for ToString, so the decimal separator round-trips whatever the
                            ' device culture.
                            newunit.Value = Double.Parse(ns(8), NFI)
                        End If
                    ' These three types carry only an expression, in field 6.
                    Case UnitType.Constant, UnitType.Result, UnitType.Variable
                        newunit.Expression = ns(6)
                    Case UnitType.ConversionFormula
                        newunit.FormulaTo = ns(6)
                        newunit.FormulaFrom = ns(7)
                        newunit.ConvertFrom = ns(8)
                End Select
                category.Add(newunit)
            End If
        Loop
        Return category
    End Function

    Public Property Categories() As Categories
        Get
            Return _categories
        End Get
        Set(ByVal Value As Categories)
            _categories = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes one category inside the root element without an options element, and Import reads
    ''' such a file back.
    ''' </summary>
    Public Shared Sub Export(ByVal filename As String, ByVal c As Category)
        Dim version As String = "1.00"
        Dim lang As String = [Const].LANG

        Dim stw As System.IO.StreamWriter = System.IO.File.CreateText(filename)
        stw.WriteLine(XML_VERSION_TAG)
        stw.WriteLine("<CALConvert version=""" & version & """ lang=""" & lang & """>")
        writeCategory(c, stw)
        stw.WriteLine("</CALConvert>")
        stw.Close()
    End Sub

    ''' <summary>
    ''' Returns the last category element in the file, or Nothing if the file has none. The reader
    ''' is closed in Finally even when readCategory throws.
    ''' </summary>
    Public Shared Function Import(ByVal filename As String) As Category
        Dim category As Category
        Dim xmlreader As New XmlTextReader(filename)
        ' Unlike the config loaders, this reader keeps significant whitespace; unit text is still
        ' read whole by ReadString.
        xmlreader.WhitespaceHandling = WhitespaceHandling.Significant
        xmlreader.XmlResolver = Nothing
        Try
            Do While xmlreader.Read()
                If xmlreader.NodeType = XmlNodeType.Element Then
                    Select Case xmlreader.Name
                        Case "category"
                            category = readCategory(xmlreader)
                    End Select
                End If
            Loop
        Finally
            xmlreader.Close()
        End Try
        Return category
    End Function

    ''' <summary>
    ''' Writes the bar-separated fields in the order readCategory expects. Every text field is
    ''' escaped so that angle brackets, ampersands or quotes cannot break the XML.
    ''' </summary>
    Private Shared Sub writeCategory(ByVal category As Category, ByVal stw As System.IO.StreamWriter)
        With stw
            .WriteLine("<category n=""" & Security.SecurityElement.Escape(category.Name) & """ i=""" & Security.SecurityElement.Escape(category.Information) & """>")
            For Each u As Unit In category
                .Write("<unit>")
                Select Case u.Type
                    Case UnitType.Conversion
                        .Write("0|")
                    Case UnitType.ConversionFormula
                        .Write("1|")
                    Case UnitType.Constant
                        .Write("2|")
                    Case UnitType.Result
                        .Write("3|")
                    Case UnitType.Variable
                        .Write("4|")
                End Select
                If u.DateFormula Then
                    ' The date flag is written as "1" or left empty, which is what readCategory
                    ' tests.
                    .Write("1|{0}|", Security.SecurityElement.Escape(u.Name))
                Else
                    .Write("|{0}|", Security.SecurityElement.Escape(u.Name))
                End If
                .Write("{0}|{1}|{2}|", u.Precision, Security.SecurityElement.Escape(u.Prefix), Security.SecurityElement.Escape(u.Suffix))
                Select Case u.Type
                    Case UnitType.Constant, UnitType.Result
                        .Write(Security.SecurityElement.Escape(u.Expression))
                    Case UnitType.Conversion
                        ' Conversion units get factor string, source name and value as fields 6 to
                        ' 8. The value is formatted with NFI to match the parse.
                        .Write("{0}|{1}|{2}", Security.SecurityElement.Escape(u.StrFactor), Security.SecurityElement.Escape(u.ConvertFrom), u.Value.ToString(NFI))
                    Case UnitType.ConversionFormula
                        .Write("{0}|{1}|{2}", Security.SecurityElement.Escape(u.FormulaTo), Security.SecurityElement.Escape(u.FormulaFrom), Security.SecurityElement.Escape(u.ConvertFrom))
                    Case UnitType.Variable
                        .Write(Security.SecurityElement.Escape(u.Expression))
                End Select
                .WriteLine("</unit>")
            Next
            .WriteLine("</category>")
        End With
    End Sub

    ''' <summary>
    ''' Being the default property, it lets a Config instance be indexed directly to get memory slot
    ''' index. An index beyond the loaded array throws.
    ''' </summary>
    Default Public ReadOnly Property Memories(ByVal index As Integer) As String
        Get
            Return _memories(index)
        End Get
    End Property

    Public ReadOnly Property UnitsViewColumnWidths(ByVal index As Integer) As Integer
        Get
            ' The width is parsed on every read, so non-numeric text in the file throws
            ' FormatException here rather than at load time.
            Return Integer.Parse(_unitsViewColumnWidths(index))
        End Get
    End Property

#End Region

End Class

''' <summary>
''' A list of Unit objects. Add and Insert note the base unit and count date-formula units, and
''' OnRemove undoes both when a unit leaves.
''' </summary>
Public Class Category
    Inherits CollectionBase
    Implements IComparable, ICloneable

    Public Const NAME_LENGTH_MAX As Integer = 20
    Public Const INFO_LENGTH_MAX As Integer = 225

#Region "Local Variables"

    ''' <summary>
    ''' Name of the unit that conversion chains lead back to. It becomes Nothing when that unit is
    ''' removed.
    ''' </summary>
    Private baseUnit As String
    Private _name As String = ""
#End Region

#Region "Constructor"

    Public Sub New(ByVal name As String, ByVal information As String)
        MyBase.New()
        Me.Name = name
        Me.Information = information
    End Sub

#End Region

#Region "Code"

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property Information() As String
        Get
            ' A Nothing value is turned into an empty string, so callers always receive a string.
            If _information Is Nothing Then _information = ""
            Return _information
        End Get
        Set(ByVal Value As String)
            _information = Value
        End Set
    End Property

    Default Public Property Item(ByVal index As Integer) As Unit
        Get
            Return CType(Me.List(index), Unit)
        End Get
        Set(ByVal Value As Unit)
            List(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' A Conversion unit with an empty source name becomes the base unit; if several qualify, the
    ''' last one added wins.
    ''' </summary>
    Public Overloads Function Add(ByVal value As Unit) As Integer
        If value.Type = UnitType.Conversion AndAlso value.ConvertFrom = "" Then
            baseUnit = value.Name
        End If
        If value.DateFormula Then
            formulas += 1 'add value to formula counter, so that check for formulas of category ist really fast
        End If
        Return MyBase.List.Add(value)
    End Function

    Public Function IndexOf(ByVal value As Object) As Integer
        Return Me.List.IndexOf(value)
    End Function

    ''' <summary>
    ''' Compares names after upper-casing both, so "metre" finds "Metre". It returns -1 when no unit
    ''' matches.
    ''' </summary>
    Public Function IndexOf(ByVal name As String) As Integer
        Dim index As Integer = 0
        While index <= Me.List.Count - 1
            If CType(List(index), Unit).Name.ToUpper = name.ToUpper Then
                Return index
            End If
            index += 1
        End While
        Return -1
    End Function

    Public Shadows Sub Insert(ByVal index As Integer, ByVal value As Unit)
        ' Here the base unit is recognised by an empty factor string rather than by an empty
        ' source name.
        If value.Type = UnitType.Conversion AndAlso value.StrFactor = "" Then
            baseUnit = value.Name
        End If
        If value.DateFormula Then
            formulas += 1
        End If
        MyBase.List.Insert(index, value)
    End Sub

#End Region

    ''' <summary>
    ''' Orders units by type name then name, by name, or by value. Descending order swaps the signs.
    ''' </summary>
    Private Class UnitComparer : Implements System.Collections.IComparer
        Private _ascending As Boolean
        Private _sortField As UnitSortField

        Friend Sub New(ByVal ascending As Boolean, ByVal fieldToSort As UnitSortField)
            _ascending = ascending
            _sortField = fieldToSort
        End Sub

        Private Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim s1, s2 As String
            Dim d1, d2 As Double
            Select Case _sortField
                Case UnitSortField.Type
                    ' Type.ToString gives the enum member name, so sorting by type is alphabetical
                    ' by that name, with upper-cased unit names breaking ties.
                    s1 = CType(x, Unit).Type.ToString() + CType(x, Unit).Name.ToUpper
                    s2 = CType(y, Unit).Type.ToString() + CType(y, Unit).Name.ToUpper
                    If _ascending Then
                        If s1 > s2 Then Return 1
                        If s1 < s2 Then Return -1
                        If s1 = s2 Then Return 0
                    Else
                        If s1 < s2 Then Return 1
                        If s1 > s2 Then Return -1
                        If s1 = s2 Then Return 0
                    End If
                Case UnitSortField.Name
                    s1 = CType(x, Unit).Name.ToUpper
                    s2 = CType(y, Unit).Name.ToUpper
                    If _ascending Then
                        If s1 > s2 Then Return 1
                        If s1 < s2 Then Return -1
                        If s1 = s2 Then Return 0
                    Else
                        If s1 < s2 Then Return 1
                        If s1 > s2 Then Return -1
                        If s1 = s2 Then Return 0
                    End If
                Case UnitSortField.Value
                    d1 = CType(x, Unit).Value
                    d2 = CType(y, Unit).Value
                    If _ascending Then
                        If d1 > d2 Then Return 1
                        If d1 < d2 Then Return -1
                        If d1 = d2 Then Return 0
                    Else
                        If d1 < d2 Then Return 1
                        If d1 > d2 Then Return -1
                        If d1 = d2 Then Return 0
                    End If
            End Select
        End Function
    End Class

    ''' <summary>
    ''' A sorter of 0 sorts by type, 1 by name and 2 by value; any other number leaves the order
    ''' unchanged. Sorting InnerList directly skips the collection hooks, so baseUnit and the
    ''' formula count stay as they are.
    ''' </summary>
    Friend Sub SortUnits(ByVal ascending As Boolean, ByVal sorter As Integer)
        Select Case sorter
            Case 0 'sort by type
                Me.InnerList.Sort(New UnitComparer(ascending, UnitSortField.Type))
            Case 1 'sort by name
                Me.InnerList.Sort(New UnitComparer(ascending, UnitSortField.Name))
            Case 2 'sort by value
                Me.InnerList.Sort(New UnitComparer(ascending, UnitSortField.Value))
        End Select
    End Sub

#Region "IComparable"

    Public Overrides Function ToString() As String
        Return name
    End Function

    ''' <summary>
    ''' obj may be a Category or any object whose ToString gives a name. The comparison ignores
    ''' case, which is what Categories.Sort relies on.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If name.ToUpper > obj.ToString.ToUpper Then Return 1
        If name.ToUpper < obj.ToString.ToUpper Then Return -1
        If name.ToUpper = obj.ToString.ToUpper Then Return 0
    End Function
#End Region

    ''' <summary>
    ''' Units go through Add, so the copy rebuilds its own base unit and formula count from them.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim c As New Category(Name, Information)
        For Each u As Unit In List
            c.Add(u)
        Next
        Return c
    End Function

    ''' <summary>
    ''' Recalculates from the base unit's stored value, or from the first unit when there is no
    ''' base. An empty category with no base throws at List(0).
    ''' </summary>
    Public Sub UpdateUnits()
        Dim u As Unit, i As Integer
        If baseUnit <> "" Then
            i = 0
            While i <= List.Count - 1
                u = CType(List(i), Unit)
                If u.Name = baseUnit Then
                    UpdateUnits(i, u.Value)
                    Exit While
                Else
                    i += 1
                End If
            End While
        Else
            u = CType(List(0), Unit)
            UpdateUnits(0, u.Value)
        End If
    End Sub

    ''' <summary>
    ''' Works on a clone so that units can be removed as they are placed. Constants, variables and
    ''' results are pulled out first. Next, the selected unit's value is carried down its source
    ''' chain to the base unit: a Conversion divides by its factor, and a ConversionFormula applies
    ''' FormulaFrom. For example, typing 5 into Kilometre with factor 0.001 from Metre gives 5000
    ''' for Metre. The remaining units are then worked out from sources already in the symbol table,
    ''' and results are evaluated last.
    ''' </summary>
    Public Sub UpdateUnits(ByVal selectedUnit As Integer, ByVal value As Double)
        Dim calc As New Calc
        Dim u As Unit
        Dim expressions As New ArrayList
        Dim vars As New ArrayList
        Dim update As Unit = CType(List(selectedUnit), Unit)
        Dim category As Category = CType(Me.Clone, Category)
        ' The units are gathered in their new order in updated, and this list takes them only once
        ' every value is worked out, so a unit that fails to evaluate leaves the category whole.
        Dim updated As New ArrayList
        'seperate variables and expressions from conversion units
        Dim i As Integer = category.Count - 1
        ' Walking backward means RemoveAt only shifts indexes that have already been visited.
        Do While i >= 0
            u = category.Item(i)
            Select Case u.Type
                Case UnitType.Constant
                    If u.DateFormula Then
                        u.Value = calc.Expression(u.Expression)
                    End If
                    updated.Add(u)
                    calc.Symbols.Add(u.Name, u.Value)
                    category.RemoveAt(i)
                Case UnitType.Variable
                    vars.Add(u)
                    category.RemoveAt(i)
                Case UnitType.Result
                    expressions.Add(u)
                    category.RemoveAt(i)
            End Select
            i -= 1
        Loop
        If vars.Count > 0 Then
            For Each u In vars
                If update.Name = u.Name Then
                    u.Value = value
                Else
                    ' Variables other than the selected one are re-evaluated only if they are date
                    ' formulas or their expression contains "[". Otherwise they keep their stored
                    ' value.
                    If u.DateFormula Then
                        u.Value = calc.Expression(u.Expression)
                    ElseIf u.Expression.IndexOf("["c) <> -1 Then
                        u.Value = calc.Expression(u.Expression)
                    End If
                End If
                updated.Add(u)
                calc.Symbols.Add(u.Name, u.Value)
            Next
        End If

        If update.Type = UnitType.Conversion OrElse update.Type = UnitType.ConversionFormula Then
            ' Each step records the current unit's value, then moves to its source. If the
            ' selected unit is already the base, the loop is skipped.
            Do While update.Name <> baseUnit
                calc.Symbols.Add(update.Name, value)
                update.Value = value
                updated.Add(update)
                If update.Type = UnitType.Conversion Then
                    If update.FactorHasTokens Then
                        value = value / calc.Expression(update.StrFactor)
                    Else
                        value = value / update.Factor
                    End If
                Else
                    ' The "@" placeholder is replaced by the value's text, so a value of 212 turns
                    ' "@-32" into "212-32" before evaluation.
                    value = calc.Expression(update.FormulaFrom.Replace("@", value.ToString))
                End If
                ' The source is looked up by name before the current unit is removed. If no unit
                ' has that name, IndexOf returns -1 and Item throws.
                u = category.Item(category.IndexOf(update.ConvertFrom))
                category.RemoveAt(category.IndexOf(update))
                update = u
            Loop
            ' After the loop, update is the base unit, and it takes the final converted value.
            update.Value = value
            calc.Symbols.Add(update.Name, value)
            updated.Add(update)
            category.RemoveAt(category.IndexOf(update))
        Else
            ' In Visual Basic, comparing a string to Nothing treats Nothing as empty, so this
            ' holds only for a non-empty base name. The base then seeds the symbols with its
            ' stored value.
            If baseUnit <> Nothing Then
                i = category.IndexOf(baseUnit)
                u = category.Item(i)
                calc.Symbols.Add(u.Name, u.Value)
                updated.Add(u)
                category.RemoveAt(i)
            End If
        End If

        'now we convert the rest of the units
        Dim count As Integer = -1
        Do
            ' A pass that places no unit leaves only units whose source is missing or is a result;
            ' the next pass places them as they are, as it does units with no source.
            Dim stuck As Boolean = (category.Count = count)
            count = category.Count
            For i = category.Count - 1 To 0 Step -1
                u = category.Item(i)
                ' A unit is computed once its source has a value in the symbol table. Since passes
                ' repeat, chains of any depth resolve one link per pass.
                If calc.Symbols.Contains(u.ConvertFrom) Then
                    If u.Type = UnitType.Conversion Then
                        If u.FactorHasTokens Then
                            ' A factor with tokens is evaluated as an expression each time;
                            ' otherwise the numeric Factor is used. Either way, the source value
                            ' is multiplied by it.
                            u.Value = calc.Expression(u.StrFactor) * CDbl(calc.Symbols.Item(u.ConvertFrom))
                        Else
                            u.Value = u.Factor * CDbl(calc.Symbols.Item(u.ConvertFrom))
                        End If
                    Else
                        u.Value = calc.Expression(u.FormulaTo.Replace("@", CDbl(calc.Symbols.Item(u.ConvertFrom)).ToString))
                    End If
                    ' The list takes the units without the Add overload, so the base unit and
                    ' formula count are not touched again.
                    updated.Add(category.Item(i))
                    calc.Symbols.Add(u.Name, u.Value)
                    category.RemoveAt(i)
                ElseIf u.ConvertFrom = "" OrElse stuck Then
                    updated.Add(category.Item(i))
                    calc.Symbols.Add(u.Name, u.Value)
                    category.RemoveAt(i)
                End If
                u = Nothing
            Next
        Loop While category.Count <> 0
        'calculate expressions within category
        If expressions.Count > 0 Then
            ' Results are evaluated only after every other unit has placed its value in the symbol
            ' table, so their expressions can refer to any of them.
            For Each u In expressions
                u.Value = calc.Expression(u.Expression)
                updated.Add(u)
            Next
        End If
        ' Clear goes through OnClear, not OnRemove, so baseUnit and the formula counter keep their
        ' values while the list is refilled.
        Me.List.Clear()
        ' The new order is constants, in reverse of their original order, then variables, then the
        ' chain from the selected unit to the base, then the other units in the order their passes
        ' placed them, and finally the results.
        Me.InnerList.AddRange(updated)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the category has no base unit or its base unit was removed.
    ''' </summary>
    Public ReadOnly Property BaseName() As String
        Get
            Return baseUnit
        End Get
    End Property

    ''' <summary>
    ''' Reads the counter kept by Add, Insert and OnRemove instead of scanning the units.
    ''' </summary>
    Public Function ContainsDateFormula() As Boolean
        Return formulas > 0
    End Function

#Region "Variables"
    Private _information As String = ""

    Private formulas As Integer
#End Region

    ''' <summary>
    ''' CollectionBase calls this before the item is taken out, so List(index) still returns the
    ''' unit being removed.
    ''' </summary>
    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        Dim u As Unit = CType(List(index), Unit)
        If u.DateFormula Then
            formulas -= 1
        End If
        If u.Name = baseUnit Then
            baseUnit = Nothing
        End If
    End Sub

End Class

''' <summary>
''' A list of Category objects that can be sorted by name and deep-copied.
''' </summary>
Public Class Categories
    Inherits CollectionBase
    Implements ICloneable

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Each category is rebuilt with its name and information, and each unit is cloned through
    ''' Unit.Clone and re-added with Category.Add, so the copy recomputes its base unit and formula
    ''' count.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim c As New Categories
        For Each category As Category In List
            ' Categories and their units are copied, so changes to the copy leave the original as
            ' it was.
            Dim copy As New Category(category.Name, category.Information)
            For Each u As Unit In category
                copy.Add(CType(u.Clone, Unit))
            Next
            c.Add(copy)
        Next
        Return c
    End Function

    Public Overloads Sub Add(ByVal category As Category)
        MyBase.List.Add(category)
    End Sub

    Public Sub Sort()
        ' With no comparer given, Sort uses each Category's CompareTo, giving case-insensitive
        ' name order.
        InnerList.Sort()
    End Sub

    ''' <summary>
    ''' The name match ignores case, and -1 means no category has that name.
    ''' </summary>
    Public Function IndexOf(ByVal name As String) As Integer
        Dim index As Integer = 0
        While index <= List.Count - 1
            If CType(List(index), Category).Name.ToUpper = name.ToUpper Then
                Return index
            End If
            index += 1
        End While
        Return -1
    End Function

#Region "Code"

    Default Public Property Item(ByVal index As Integer) As Category
        Get
            Return CType(List(index), Category)
        End Get
        Set(ByVal Value As Category)
            List(index) = Value
        End Set
    End Property

#End Region

End Class
#End Region

''' <summary>
''' Carries the start position and length of the part of an expression that failed, next to the
''' message.
''' </summary>
Public Class CalcExpressionException
    Inherits System.ApplicationException

    ''' <summary>
    ''' Length defaults to 0 when only a start position is known.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal start As Integer, Optional ByVal length As Integer = 0)
        MyBase.New(message)
        Me.m_start = start
        Me.m_length = length
    End Sub

    Public ReadOnly Property Start() As Integer
        Get
            Return Me.m_start
        End Get
    End Property

    Public ReadOnly Property Length() As Integer
        Get
            Return Me.m_length
        End Get
    End Property

    Private m_start As Integer
    Private m_length As Integer

End Class
