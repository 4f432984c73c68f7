''' <summary>
''' One unit of a category: a conversion (by factor or by formula), a constant, a result or a
''' variable. Names of other units appear in factors, formulas and expressions as [name].
''' </summary>
Public Class Unit
    Implements ICloneable

    Private _strFactor As String = ""
    Private _expression As String = ""

    Friend Sub New(ByVal type As UnitType, ByVal name As String)
        Me.Type = type
        Me.Name = name
    End Sub

    Friend Property Type As UnitType
    Public Property Name As String = ""
    Public Property DateFormula As Boolean
    Public Property Precision As Integer = [Const].DEFAULT_DP
    Public Property Prefix As String = ""
    Public Property Suffix As String = ""
    Public Property ConvertFrom As String = ""
    Public Property Value As Double
    ''' <summary>
    ''' Formulas with "@" standing for the value converted: to this unit, and back from it.
    ''' </summary>
    Public Property FormulaTo As String = ""
    Public Property FormulaFrom As String = ""
    Public Property Factor As Double
    ''' <summary>
    ''' True when the factor refers to other units, so it is worked out each time the category is.
    ''' </summary>
    Public Property FactorHasTokens As Boolean

    ''' <summary>
    ''' Setting the factor works it out at once where it stands alone; bad text throws
    ''' CalcExpressionException.
    ''' </summary>
    Public Property StrFactor As String
        Get
            Return _strFactor
        End Get
        Set(ByVal value As String)
            FactorHasTokens = (value.IndexOf("["c) <> -1)
            If Not FactorHasTokens Then Factor = New Calc().Expression(value)
            _strFactor = value
        End Set
    End Property

    ''' <summary>
    ''' Setting the expression of a constant, result or variable gives the unit its value at once
    ''' where it refers to no other unit; bad text throws CalcExpressionException.
    ''' </summary>
    Public Property Expression As String
        Get
            Return _expression
        End Get
        Set(ByVal value As String)
            If value.IndexOf("["c) = -1 Then Me.Value = New Calc().Expression(value)
            _expression = value
        End Set
    End Property

    ''' <summary>
    ''' The text of the units view's type column; conversions and variables take a typed value.
    ''' </summary>
    Public ReadOnly Property TypeAbb As String
        Get
            Select Case Type
                Case UnitType.Constant
                    Return "C"
                Case UnitType.Result
                    Return "R"
                Case UnitType.Variable
                    Return "V"
                Case Else
                    Return "X"
            End Select
        End Get
    End Property

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
