' Evaluates a formula string to a Double with a recursive-descent parser: Expression uppercases
' the text, resets the cursor _index and calls AndOrXor, and each level calls the next tighter one
' in the order AND/OR/XOR, comparison, shift, + and -, * / \ MOD, ^ and %, unary sign and NOT,
' then terms. Every level reads _expression at _index and advances it past what it consumes, so
' one instance can evaluate only one formula at a time. Terms are numbers, parenthesized groups,
' bracketed or bare symbols from Symbols, and built-in functions whose arguments ParameterValues
' parses and range-checks. Dates are whole days counted from the start of year 1, with the time of
' day as the fraction, and errors are raised as CalcExpressionException carrying a position and
' length in the text.
Imports System.Collections.Specialized

Public Class Calc

  Public Const DATE_TOKENS As String = "SECOND,MINUE,HOUR,DAY,DATE,MONTH,NOW,TIME,YEAR," & _
      "DATESERIAL,TIMESERIAL,WEEK"

  Public Const OPERATORS As String = "+-/÷\*^!<>=%"
  ''' <summary>
  ''' The uppercased formula being parsed; set once per Expression call and read by every parsing
  ''' method.
  ''' </summary>
  Private _expression As String
  ''' <summary>
  ''' Used only in the "Missing ..." message; ParameterValues always splits arguments at the comma
  ''' constant.
  ''' </summary>
  Private _listSeparator As Char = ","c
  ''' <summary>
  ''' Shared cursor: each parsing method starts reading here and leaves it just past the text it
  ''' consumed.
  ''' </summary>
  Private _index As Integer = 0
  ''' <summary>
  ''' Case-insensitive (the True argument), so [rate], [RATE] and RATE find one entry; values are
  ''' read with DirectCast to Double, so each must be stored as a Double.
  ''' </summary>
  Private _symbols As New HybridDictionary(True)
  ''' <summary>
  ''' Chooses how SIN, COS and TAN read their argument; degrees until changed.
  ''' </summary>
  Private _angleType As AngleFormat = AngleFormat.Degree
  ''' <summary>
  ''' One generator for every RND, since generators made close together share their time seed.
  ''' </summary>
  Private Shared _random As New Random
  ''' <summary>
  ''' Radians per degree; multiplying degrees by it gives radians, as SIN and RAD do.
  ''' </summary>
  Private Const DEGRAD As Double = 0.01745329252
  ''' <summary>
  ''' Dividing a gradian angle by this gives radians, as SIN, COS and TAN do in Gradients mode.
  ''' </summary>
  Private Const GRADFACT As Double = 63.6619772368
  ''' <summary>
  ''' Time values are fractions of a day, so seconds are this constant times the fraction.
  ''' </summary>
  Private Const SECONDS_PER_DAY As Integer = 86400
  Private Const CULTURE_NEUTRAL_LIST_SEPARATOR As Char = ","c
  Private Const CULTURE_NEUTRAL_DECIMAL_MARK As Char = "."c

  ''' <summary>
  ''' Setting this swaps in the caller's dictionary, whose own case rule then governs lookups.
  ''' </summary>
  Public Property Symbols() As HybridDictionary
    Get
      Return _symbols
    End Get
    Set(ByVal Value As HybridDictionary)
      _symbols = Value
    End Set
  End Property

  ' Calculation functions

  Public Function Expression(ByVal equation As String) As Double

    Dim ret As Double = 0
    ' VB compares a Nothing string equal to "", so a null or empty formula returns 0 without
    ' parsing.
    If equation = Nothing Or equation = "" Then
      Return ret
    End If

    ' Uppercasing makes function names, operators and symbol names case-insensitive, and lets
    ' NumberValue test only for "E".
    _expression = equation.ToUpper
    ' Resetting the cursor lets the same instance evaluate formula after formula.
    _index = 0
    ret = AndOrXor()
    ' Text left over after the whole expression is an error, not ignored.
    If _index < _expression.Length Then Throw New CalcExpressionException(If(_expression.Chars(_index) = ")"c, "Unbalanced parensis", "Missing operator"), _index, _expression.Length - _index)
    Return ret

  End Function

  Friend Property AngleType() As AngleFormat
    Get
      Return _angleType
    End Get
    Set(ByVal Value As AngleFormat)
      _angleType = Value
    End Set
  End Property

  ' Parsing functions

  Private Function AndOrXor() As Double

    Dim x As Double = LogicExpr()
    Dim s As String

    ' Operands go through Convert.ToInt32, which rounds halves to even: 2.5 becomes 2 and 3.5
    ' becomes 4. Looping keeps AND, OR and XOR left-associative: 1 OR 2 AND 4 is 3 AND 4 = 0.
    Do While _index < _expression.Length
      s = [Operator]()
      If s Is Nothing Then Exit Do
      Select Case s
        Case "AND"
          _index += s.Length
          x = System.Convert.ToInt32(x) And System.Convert.ToInt32(LogicExpr())
        Case "OR"
          _index += s.Length
          x = System.Convert.ToInt32(x) Or System.Convert.ToInt32(LogicExpr())
        Case "XOR"
          _index += s.Length
          x = System.Convert.ToInt32(x) Xor System.Convert.ToInt32(LogicExpr())
        Case Else
          ' A word other than AND, OR or XOR here, as in 2 FOO 3, is an error at its first letter.
          Throw New CalcExpressionException("Unknown operator", _index, 0)
      End Select
    Loop

    Return x

  End Function

  Private Function LogicExpr() As Double

    Dim x As Double = ShiftExpr()
    ' LogicalOp reads Chars(_index) unchecked, so the end of text must be handled first.
    If _index = _expression.Length Then Return x

    ' Only one comparison is read, with a plain sum on its right, so 1<2<3 leaves "<3" unparsed
    ' and Expression reports Missing operator, while (1<2)<3 gives 1.
    Dim ops As String = LogicalOp()
    Select Case ops
      Case Is = "<"
        _index += 1
        If x < AddSubExpr() Then x = 1 Else x = 0
      Case Is = "<="
        _index += 2
        If x <= AddSubExpr() Then x = 1 Else x = 0
      Case Is = ">"
        _index += 1
        If x > AddSubExpr() Then x = 1 Else x = 0
      Case Is = ">="
        _index += 2
        If x >= AddSubExpr() Then x = 1 Else x = 0
      Case Is = "="
        _index += 1
        If x = AddSubExpr() Then x = 1 Else x = 0
      Case Is = "<>"
        _index += 2
        If x <> AddSubExpr() Then x = 1 Else x = 0
      Case Else
        ' An empty string means no comparison follows; a run such as "=>" or "==" is rejected over
        ' its full length.
        If ops.Length > 0 Then Throw New CalcExpressionException("Unknown logical op.", _index, ops.Length)
    End Select

    Return x

  End Function

  Private Function ShiftExpr() As Double

    Dim x As Double = AddSubExpr()
    If _index = _expression.Length Then Return x

    ' LogicalOp only peeks; runs such as "<=" fall through untouched for LogicExpr, and only one
    ' shift is read per level.
    Dim op As String = LogicalOp()

    Select Case op
      Case ">>"
        _index += 2
        ' Both sides are rounded to Int32 first: 1<<3 is 8 and 20>>2 is 5.
        x = System.Convert.ToInt32(x) >> System.Convert.ToInt32(AddSubExpr())
      Case "<<"
        _index += 2
        x = System.Convert.ToInt32(x) << System.Convert.ToInt32(AddSubExpr())
    End Select

    Return x

  End Function

  Private Function AddSubExpr() As Double

    ' Looping makes + and - left-associative: 10-4-3 is 3.
    Dim x As Double = MulDivExpr()
    While _index < _expression.Length
      Select Case _expression.Chars(_index)
        Case "+"c
          _index += 1
          x += MulDivExpr()
        Case "-"c
          _index += 1
          x -= MulDivExpr()
        Case Else
          Exit While
      End Select
    End While

    Return x

  End Function

  Private Function MulDivExpr() As Double

    Dim x As Double = PowerExpr()
    Dim t As Char

    While _index < _expression.Length

      t = _expression.Chars(_index)
      Select Case t
        Case "*"c
          _index += 1
          x *= PowerExpr()
        Case "/"c, "÷"c
          _index += 1
          x /= PowerExpr()
        Case "\"c
          _index += 1
          ' Division floored with Int: 7\2 is 3 and -7\2 is -4.
          x = Int(x / PowerExpr())
        Case Else
          ' MOD is a word, so it is found through Operator; any other word ends this level and is
          ' left for AND, OR or XOR.
          Dim s As String = [Operator]()
          If s = "MOD" Then
            _index += 3
            ' VB Mod on Doubles keeps the dividend's sign and fraction: -7 MOD 3 is -1 and 5.5 MOD
            ' 2 is 1.5.
            x = x Mod PowerExpr()
          Else
            Exit While
          End If
      End Select
    End While

    Return x

  End Function

  Private Function PowerExpr() As Double

    Dim x As Double = FactorExpr()
    Dim t As Char

    ' Skipping spaces after the factor lets the operator checks below, and in the levels above,
    ' see the next operator.
    While _index < _expression.Length AndAlso Char.IsWhiteSpace(_expression.Chars(_index))
      _index += 1
    End While

    While _index < _expression.Length

      t = _expression.Chars(_index)
      Select Case t
        Case "^"c
          _index += 1
          ' Recursing for the exponent makes ^ right-associative: 2^3^2 is 2^9 = 512.
          x = Math.Pow(x, PowerExpr())
        Case "%"c
          _index += 1
          ' Postfix % divides the value so far by 100: 50% is 0.5, and 200*5% is 200*0.05 = 10.
          x /= 100.0
        Case Else
          Exit While
      End Select

    End While

    Return x

  End Function

  Private Function FactorExpr() As Double

    While _index < _expression.Length AndAlso Char.IsWhiteSpace(_expression.Chars(_index))
      _index += 1
    End While
    ' Reached when an operator has nothing after it, as in "2+".
    If _index = _expression.Length Then Throw New CalcExpressionException("Missing term", _index, 0)
    Select Case _expression.Chars(_index)
      Case "+"c
        _index += 1
        Return FactorExpr()
      Case "-"c
        _index += 1
        ' The sign binds before ^, because PowerExpr receives the negated factor: -2^2 is (-2)^2 =
        ' 4.
        Return -FactorExpr()
      Case Else
        Dim s As String = [Operator]()
        If s Is Nothing Then
          ' A non-letter character; digits, brackets and parentheses are handled by TermValue.
          Return TermValue()
        ElseIf s = "NOT" Then
          _index += s.Length
          ' Bitwise complement of the rounded value, bound to one factor only: NOT 0 is -1, NOT 5
          ' is -6, and NOT 1+1 is -1.
          Return Not System.Convert.ToInt32(FactorExpr())
        Else
          Return TermValue()
        End If
    End Select

  End Function

  Private Function TermValue() As Double

    Dim x As Double
    Dim symbol As String = ""

    Select Case _expression.Chars(_index)
      Case "("c
        ' parenthesized expression
        _index += 1
        x = AndOrXor()

        While _index < _expression.Length AndAlso Char.IsWhiteSpace(_expression.Chars(_index))
          _index += 1
        End While
        ' A group may end at ")" or at ","; a comma is left in place, so ParameterValues can read
        ' it as the next separator.
        If _index = _expression.Length OrElse ((_expression.Chars(_index) <> ")") And (_expression.Chars(_index) <> ","c)) Then Throw New CalcExpressionException("Unbalanced parensis", _index, 0)
        If _expression.Chars(_index) = ")" Then _index += 1
      Case "["c
        ' symbol
        _index += 1
        Do While _index < _expression.Length
          If _expression.Chars(_index) = "]" Then
            _index += 1
            Exit Do
          Else
            symbol &= _expression.Chars(_index)
            _index += 1
          End If
        Loop
        ' Brackets allow names with any character except "]"; an empty [] yields 0.
        If symbol.Length > 0 Then
          If _symbols.Contains(symbol) Then
            x = DirectCast(_symbols.Item(symbol), Double)
          Else
            ' The position points at the name's first character: for [AB] at the start, the cursor
            ' is 4 after the "]", and 4-2-1 is 1.
            Throw New CalcExpressionException("Unknown symbol", _index - symbol.Length - 1, symbol.Length)
          End If
        End If
      Case Else
        ' A leading "." also starts a number, so .5 is read as 0.5.
        If Char.IsDigit(_expression.Chars(_index)) OrElse _expression.Chars(_index) = CULTURE_NEUTRAL_DECIMAL_MARK Then
          ' number
          x = NumberValue()
        ElseIf Char.IsLetter(_expression.Chars(_index)) Then
          ' function or symbol
          x = IdentifierValue()
        Else
          Throw New CalcExpressionException("Missing term", _index, 0)
        End If
    End Select

    Return x

  End Function

  ''' <summary>
  ''' Accepts at most one '.' and one E, with a sign only right after E, as in 1.5E-3. A lone '.', and
  ''' a number that ends in E or its sign, are rejected.
  ''' </summary>
  Private Function NumberValue() As Double

    Dim num As String
    Dim dotfound As Boolean
    Dim efound As Boolean
    Do While _index < _expression.Length
      If Char.IsDigit(_expression.Chars(_index)) Then
        num &= _expression.Chars(_index)
        _index += 1
      ElseIf _expression.Chars(_index) = CULTURE_NEUTRAL_DECIMAL_MARK Then
        ' The span runs from the number's start through the second dot: for "1.2." the cursor is
        ' 3, giving start 0 and length 4.
        If dotfound Then Throw New CalcExpressionException("Invalid number format", _index - num.Length, num.Length + 1)
        num &= CULTURE_NEUTRAL_DECIMAL_MARK
        dotfound = True
        _index += 1
      ElseIf _expression.Chars(_index) = "E"c Then
        If efound Then Throw New CalcExpressionException("Invalid number format", _index - num.Length, num.Length + 1)
        num &= "E"
        efound = True
        _index += 1
      ElseIf (_expression.Chars(_index) = "-"c OrElse _expression.Chars(_index) = "+"c) AndAlso efound Then
        ' A sign belongs to the number only directly after E, as in 1.5E-3.
        If _expression.Chars(_index - 1) = "E" Then
          num &= _expression.Chars(_index)
          _index += 1
        Else
          ' A sign after the exponent's digits is the next operator, as in 1E2-50.
          Exit Do
        End If
      Else
        Exit Do
      End If
    Loop

    ' num has at least one character here, because TermValue calls only on a digit or "."; ".",
    ' "2E" and "2E-" fail.
    If num = CULTURE_NEUTRAL_DECIMAL_MARK OrElse "E+-".IndexOf(num.Chars(num.Length - 1)) > -1 Then Throw New CalcExpressionException("Invalid number format", _index - num.Length, num.Length + 1)
    Return Double.Parse(num, NFI)

  End Function

  Private Function IdentifierValue() As Double

    Dim x As Double
    Dim s As String = [Operator]()
    ' Reached only on a letter, so the word is never empty.
    If s.Length > 0 Then
      _index += s.Length
      Dim values() As Double
      Dim topValues() As Integer
      Dim index As Integer

      Select Case s
        'Time functions
        Case "SECOND"
          ' Only a "(" directly after the name selects the argument form; otherwise the current
          ' clock is read.
          If _index < _expression.Length AndAlso _expression.Chars(_index) = "(" Then
            values = ParameterValues(1)
            ' Only the time-of-day fraction counts: SECOND(0.76) is 86400*0.76 = 65664 s, and
            ' 65664 mod 60 = 24.
            values(0) -= Int(values(0))
            If values(0) <> 0 Then
              x = (SECONDS_PER_DAY * values(0)) Mod 60
            Else
              x = 0
            End If
          Else
            x = Now.Second
          End If
        Case "MINUTE"
          If _index < _expression.Length AndAlso _expression.Chars(_index) = "(" Then
            values = ParameterValues(1)
            values(0) -= Fix(values(0))
            If values(0) <> 0 Then
              Dim l As Integer
              l = CInt(SECONDS_PER_DAY * values(0))
              ' For MINUTE(0.76), l = 65664; removing 18 whole hours leaves 864 s, and 864/60
              ' floors to 14.
              x = Int((l - Int(l / 3600.0) * 3600.0) / 60.0)
            Else
              x = 0
            End If
          Else
            x = Now.Minute
          End If
        Case "HOUR"
          If _index < _expression.Length AndAlso _expression.Chars(_index) = "(" Then
            values = ParameterValues(1)
            Dim dX As Double
            dX = values(0)
            dX -= Int(dX)
            If dX <> 0 Then
              ' HOUR(0.76) is 65664/3600 = 18.24, floored to 18, so 0.76 reads as 18:14:24.
              x = Int(SECONDS_PER_DAY * dX / 3600)
            Else
              x = 0
            End If
          Else
            x = Now.Hour
          End If
        Case "DAY"
          If _index < _expression.Length AndAlso _expression.Chars(_index) = "(" Then
            ' DAY(DATESERIAL(2020,3,15)) is 15, since both count whole days from the start of year
            ' 1.
            values = ParameterValues(1)
            ' Whole days times the ticks in a day turn the whole-day part back into a Date.
            x = New Date(Convert.ToInt32(Int(values(0))) * TimeSpan.TicksPerDay).Day
          Else
            x = Now.Day
          End If
        Case "DATE"
          ' Whole days since the start of year 1, the same scale that DATESERIAL returns.
          x = Fix(Now.Ticks / TimeSpan.TicksPerDay)
        Case "MONTH"
          If _index < _expression.Length AndAlso _expression.Chars(_index) = "(" Then
            values = ParameterValues(1)
            x = New Date(Convert.ToInt32(Int(values(0))) * TimeSpan.TicksPerDay).Month
          Else
            x = Now.Month
          End If
        Case "NOW"
          With Now
            ' Whole days plus the time-of-day fraction: at 18:00:00 the fraction is 0.75.
            x = Int(.Ticks / TimeSpan.TicksPerDay) + (.Hour * 3600 + .Minute * 60 + .Second) / SECONDS_PER_DAY
          End With
        Case "TIME"
          With Now
            ' Only the fraction: 06:00:00 is 21600/86400 = 0.25.
            x = (.Hour * 3600 + .Minute * 60 + .Second) / SECONDS_PER_DAY
          End With
        Case "YEAR"
          If _index < _expression.Length AndAlso _expression.Chars(_index) = "(" Then
            values = ParameterValues(1)
            x = New Date(Convert.ToInt32(Int(values(0))) * TimeSpan.TicksPerDay).Year
          Else
            x = Now.Year
          End If
        Case "DATESERIAL"
          ' Year 1-9999, month 1-12, day 1-31. A day inside 1-31 can still be invalid for its
          ' month, and that failure is rethrown with the same message at the closing ')'.
          topValues = New Integer() {1, 9999, 1, 12, 1, 31}
          ' Each pair in topValues is a minimum and maximum for one argument, checked before the
          ' Date is built.
          values = ParameterValues(3, topValues)
          Try
            ' Integer division of ticks by ticks per day gives the day count; Convert.ToInt32
            ' rounds halves to even, so a month of 2.5 becomes 2.
            x = New Date(Convert.ToInt32(values(0)), Convert.ToInt32(values(1)), Convert.ToInt32(values(2))).Ticks \ TimeSpan.TicksPerDay
          Catch e As Exception
            Throw New CalcExpressionException(e.Message, _index - 1, 0)
          End Try
        Case "TIMESERIAL"
          topValues = New Integer() {0, 23, 0, 59, 0, 59}
          values = ParameterValues(3, topValues)
          ' Limits keep the result inside one day: TIMESERIAL(12,0,0) is 43200/86400 = 0.5.
          x = (values(0) * 3600 + values(1) * 60 + values(2)) / SECONDS_PER_DAY
        Case "WEEK"
          topValues = New Integer() {1, 9999, 1, 12, 1, 31}
          values = ParameterValues(3, topValues)
          Dim cal As System.Globalization.Calendar
          cal = Globalization.CultureInfo.InvariantCulture.Calendar
          ' Week rule and first weekday come from the current culture, so one date can give
          ' different week numbers on differently set devices.
          ' A day inside 1-31 that its month lacks is reported as DATESERIAL reports it.
          Try
            x = cal.GetWeekOfYear(New Date(Convert.ToInt32(values(0)), Convert.ToInt32(values(1)), Convert.ToInt32(values(2))), Globalization.DateTimeFormatInfo.CurrentInfo.CalendarWeekRule, Globalization.DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek)
          Catch e As ArgumentOutOfRangeException
            Throw New CalcExpressionException(e.Message, _index - 1, 0)
          End Try
          cal = Nothing

          'Math functions
        Case "ACOS"
          ' ACOS, ASIN and ATAN return radians whatever AngleType is set to; DEG converts the
          ' result.
          values = ParameterValues(1)
          x = Math.Acos(values(0))
        Case "ASIN"
          values = ParameterValues(1)
          x = Math.Asin(values(0))
        Case "ATAN"
          values = ParameterValues(1)
          x = Math.Atan(values(0))
        Case "COS"
          values = ParameterValues(1)
          ' Degrees and gradians are turned into radians before calling Math; Radian mode passes
          ' the value unchanged.
          Select Case _angleType
            Case AngleFormat.Degree
              x = Math.Cos(values(0) * DEGRAD)
            Case AngleFormat.Radian
              x = Math.Cos(values(0))
            Case AngleFormat.Gradients
              x = Math.Cos(values(0) / GRADFACT)
          End Select
        Case "SIN"
          values = ParameterValues(1)
          Select Case _angleType
            Case AngleFormat.Degree
              x = Math.Sin(values(0) * DEGRAD)
            Case AngleFormat.Radian
              x = Math.Sin(values(0))
            Case AngleFormat.Gradients
              x = Math.Sin(values(0) / GRADFACT)
          End Select
        Case "TAN"
          values = ParameterValues(1)
          Select Case _angleType
            Case AngleFormat.Degree
              x = Math.Tan(values(0) * DEGRAD)
            Case AngleFormat.Radian
              x = Math.Tan(values(0))
            Case AngleFormat.Gradients
              x = Math.Tan(values(0) / GRADFACT)
          End Select
        Case "COSH"
          values = ParameterValues(1)
          x = CosH(values(0))
        Case "SINH"
          values = ParameterValues(1)
          x = SinH(values(0))
        Case "TANH"
          values = ParameterValues(1)
          x = TanH(values(0))
        Case "DEG"
          values = ParameterValues(1)
          ' Degrees per radian, the inverse of DEGRAD.
          x = values(0) * 57.295779513082
        Case "RAD"
          values = ParameterValues(1)
          x = values(0) * DEGRAD
        Case "ABS"
          values = ParameterValues(1)
          x = Math.Abs(values(0))
        Case "EXP"
          values = ParameterValues(1)
          x = Math.Exp(values(0))
        Case "FACT"
          values = ParameterValues(1)
          x = 1
          ' The argument is rounded to an integer and the loop is empty below 2: FACT(5) is 120,
          ' FACT(0) and FACT(-3) are 1, and FACT(3.5) rounds to 4, giving 24.
          For index = 2 To Convert.ToInt32(values(0))
            x *= index
          Next
        Case "FRAC"
          values = ParameterValues(1)
          ' Fix truncates toward zero, so FRAC(-1.5) is -0.5 while INT(-1.5) floors to -2.
          x = values(0) - Fix(values(0))
        Case "INT"
          values = ParameterValues(1)
          x = Int(values(0))
        Case "LN"
          values = ParameterValues(1)
          x = Math.Log(values(0))
        Case "LOG"
          values = ParameterValues(1)
          x = Math.Log10(values(0))
        Case "RND"
          ' Takes no argument list; returns a value from 0 up to, not including, 1.
          x = _random.NextDouble
        Case "ROUND"
          values = ParameterValues(1)
          ' Math.Round with no mode rounds halves to even: ROUND(2.5) is 2 and ROUND(3.5) is 4.
          x = Math.Round(values(0))
        Case "SIGN"
          values = ParameterValues(1)
          x = Math.Sign(values(0))
        Case "SQRT"
          values = ParameterValues(1)
          x = Math.Sqrt(values(0))
        ' Constants, read without parentheses.
        Case "E"
          x = Math.E
        Case "LN"
          values = ParameterValues(1)
          x = Math.Log(values(0))
        Case "PI"
          x = Math.PI
        Case Else          'Symbols
          ' Bare names are letters and digits only, and built-in names are matched first, so a
          ' symbol named PI is reachable only as [PI].
          If _symbols.Contains(s) Then
            x = DirectCast(_symbols.Item(s), Double)
          Else
            ' The position is the first letter of the name, since the cursor was already moved
            ' past it.
            Throw New CalcExpressionException("Unknown symbol", _index - s.Length, s.Length)
          End If
      End Select
    End If

    Return x

  End Function

  Private Function LogicalOp() As String

    Dim ops As String = ""
    Dim i As Integer = _index
    Do
      ' Peeks at a run of "<", ">" and "=" without moving the cursor; callers add its length
      ' themselves.
      If "<>=".IndexOf(_expression.Chars(i)) = -1 Then
        Exit Do
      Else
        ops &= _expression.Chars(i)
      End If
      i += 1
    Loop While i < _expression.Length

    Return ops

  End Function

  Private Function [Operator]() As String

    Dim op As String
    ' Returns Nothing on a non-letter and never moves the cursor; digits after letters join the
    ' word, so LOG10(x) reads as the name LOG10.
    If Not Char.IsLetter(_expression.Chars(_index)) Then Return Nothing
    Dim i As Integer = _index
    Do
      If Char.IsLetterOrDigit(_expression.Chars(i)) Then
        op &= _expression.Chars(i)
        i += 1
      Else
        Exit Do
      End If
    Loop While i < _expression.Length

    Return op

  End Function

  Private Function ParameterValues(ByVal numParameters As Integer, Optional ByVal topValues() As Integer = Nothing) As Double()

    ' The "(" must come next and must not be the last character.
    If _index + 1 = _expression.Length OrElse _expression.Chars(_index) <> "("c Then Throw New CalcExpressionException("Missing '('", _index, 0)
    _index += 1
    Dim values(numParameters - 1) As Double
    Dim parameterindex(numParameters - 1) As Integer
    parameterindex(0) = _index
    ' Each argument is a full expression, so SQRT(2+2) and DATESERIAL(2000+20,1,1) work.
    values(0) = AndOrXor()
    Dim l As Integer
    For l = 1 To numParameters - 1
      ' A separator counts only if more text follows it.
      If _index + 1 < _expression.Length AndAlso _expression.Chars(_index) = CULTURE_NEUTRAL_LIST_SEPARATOR Then
        _index += 1
      Else
        Throw New CalcExpressionException("Missing '" & _listSeparator & "'", _index - 1, 0)
      End If
      ' Each argument's start is kept so a range error can point at it.
      parameterindex(l) = _index
      values(l) = AndOrXor()
    Next l
    If _index = _expression.Length OrElse _expression.Chars(_index) <> ")"c Then Throw New CalcExpressionException("Missing ')'", _index, 0)
    If Not topValues Is Nothing Then
      For l = 0 To numParameters - 1
        ' For DATESERIAL(2020,13,1) the month 13 exceeds 12, and the error points at position 16,
        ' where "13" starts.
        If values(l) < topValues(l * 2) Then Throw New CalcExpressionException("Less than min. limit", parameterindex(l), 0)
        If values(l) > topValues(l * 2 + 1) Then Throw New CalcExpressionException("Greater than max. limit", parameterindex(l), 0)
      Next
    End If
    ' The ")" is consumed only after the range checks, so their errors leave the cursor on it.
    _index += 1
    Return values

  End Function

  ' Math functions

  Public Function ASinH(ByVal value As Double) As Double
    ' ln(x + sqrt(x²+1)), defined for every x.
    ASinH = Math.Log(value + Math.Sqrt(value * value + 1))
  End Function

  Public Function ACosH(ByVal value As Double) As Double
    ' ln(x + sqrt(x²-1)); below 1 the square root is NaN, so the result is NaN.
    ACosH = Math.Log(value + Math.Sqrt(value * value - 1))
  End Function

  Public Function ATanH(ByVal value As Double) As Double
    ' Half of ln((1+x)/(1-x)); at x = 1 the division gives infinity.
    ATanH = Math.Log((1 + value) / (1 - value)) / 2.0
  End Function

  Public Function ACotH(ByVal value As Double) As Double
    ' Half of ln((x+1)/(x-1)), the reciprocal form of ATanH's ratio.
    ACotH = Math.Log((value + 1) / (value - 1)) / 2.0
  End Function

  Public Function ASecH(ByVal value As Double) As Double
    ' ln((sqrt(1-x²)+1)/x); above 1 the square root gives NaN.
    ASecH = Math.Log((Math.Sqrt(1 - value * value) + 1) / value)
  End Function

  Public Function ACscH(ByVal value As Double) As Double
    ' The sign factor picks the branch that matches the argument's sign.
    ACscH = Math.Log((Math.Sign(value) * Math.Sqrt(1 + value * value) + 1) / value)
  End Function

  Public Function CosH(ByVal value As Double) As Double
    Dim ePowX As Double
    ePowX = Math.Exp(value)
    ' (e^x + e^-x)/2, with e^-x taken as the reciprocal so Exp is called once; SinH below does the
    ' same.
    CosH = (ePowX + 1.0 / ePowX) / 2.0
  End Function

  Public Function SinH(ByVal value As Double) As Double
    Dim ePowX As Double
    ePowX = Math.Exp(value)
    SinH = (ePowX - 1.0 / ePowX) / 2.0
  End Function

  Public Function TanH(ByVal value As Double) As Double
    Dim ePowX As Double
    ' e^-2|x| cannot overflow, so a large argument gives plus or minus 1.
    ePowX = Math.Exp(-2.0 * Math.Abs(value))
    TanH = Math.Sign(value) * (1.0 - ePowX) / (1.0 + ePowX)
  End Function

End Class
