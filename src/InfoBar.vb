''' <summary>
''' The bar over the lower half of the display: the angle format indicator, which a tap turns to
''' the next format, the shift indicator and the result or error message.
''' </summary>
Public Class InfoBar
    Inherits Control

    Public Event AngleFormatChanged()

    ' Width of the indicators at the left of the bar
    Private Const INDICATOR_WIDTH As Integer = 30
    Private Shared ReadOnly ANGLE_TEXT() As String = {"DEG", "RAD", "GRAD"}
    Private m_result As Double
    Private m_resultDisplayed As Boolean
    Private m_angleFormat As AngleFormat = AngleFormat.Degree
    Private m_shift As Boolean
    Private m_indicatorFont As New Font(FontFamily.GenericSansSerif, 6.0!, FontStyle.Regular)

    Public Sub New()
        SetStyle(ControlStyles.Selectable, False)
    End Sub

    Public Property ResultFont As Font

    Public ReadOnly Property ResultDisplayed As Boolean
        Get
            Return m_resultDisplayed
        End Get
    End Property

    Friend Property AngleFormat As AngleFormat
        Get
            Return m_angleFormat
        End Get
        Set(ByVal value As AngleFormat)
            m_angleFormat = value
            Invalidate()
        End Set
    End Property

    Public Property Shift As Boolean
        Get
            Return m_shift
        End Get
        Set(ByVal value As Boolean)
            m_shift = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Shows the result in the number format and decimal places of the options, in as many
    ''' characters as fit beside the indicators.
    ''' </summary>
    Public Sub SetResult(ByVal result As Double)
        m_result = result
        m_resultDisplayed = True
        Dim maxChars As Integer
        Using g As Graphics = CreateGraphics()
            maxChars = CInt(Math.Floor((Width - INDICATOR_WIDTH) / g.MeasureString("0", ResultFont).Width))
        End Using
        ShowText(FormattedResult(result, Options.DecimalPlaces, Math.Max(maxChars, 7)))
    End Sub

    ''' <summary>
    ''' Shows an error message in place of a result. It is no result: ResultDisplayed stays False,
    ''' since the display holds an expression that the history did not take.
    ''' </summary>
    Public Sub SetResult(ByVal message As String)
        ShowText(message)
    End Sub

    Public Function GetResult() As Double
        Return m_result
    End Function

    Public Sub ClearResult()
        m_resultDisplayed = False
        Text = ""
        Invalidate()
    End Sub

    Private Sub ShowText(ByVal s As String)
        Text = s
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        Using brush As New SolidBrush(Color.Gray)
            e.Graphics.DrawString(ANGLE_TEXT(m_angleFormat), m_indicatorFont, brush, 1, 0)
            If m_shift Then e.Graphics.DrawString("SHIFT", m_indicatorFont, brush, 1, Height \ 2)
        End Using
        If Text <> "" Then
            Using format As New StringFormat, brush As New SolidBrush(ForeColor)
                format.Alignment = StringAlignment.Far
                format.LineAlignment = StringAlignment.Center
                e.Graphics.DrawString(Text, ResultFont, brush, New RectangleF(INDICATOR_WIDTH, 0, Width - INDICATOR_WIDTH, Height), format)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A tap on the angle indicator turns it to the next format: Degree, Radian, Gradients.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.X < INDICATOR_WIDTH Then
            AngleFormat = CType((m_angleFormat + 1) Mod 3, AngleFormat)
            RaiseEvent AngleFormatChanged()
        End If
    End Sub

End Class
