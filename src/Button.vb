''' <summary>
''' A keypad button drawn by frmMain onto its background: a caption and the function it sends to
''' the display, and a shifted pair of them where the layout gives one.
''' </summary>
Public Class Button
    Implements IDisposable

    ''' <summary>
    ''' ClickState picks the face that Bitmap draws: Pressed gives a steel-blue fill with a white
    ''' caption and no bottom shadow line, while Raised gives a light fill with the shadow.
    ''' </summary>
    Public Enum State
        Raised
        Pressed
    End Enum

    Private m_bounds As Rectangle
    Private m_caption, m_function As String
    Private m_shiftCaption, m_shiftFunction As String
    Private m_font As Font
    ''' <summary>
    ''' One bitmap is made on the first Bitmap read and redrawn in place on each later read; Dispose
    ''' frees it, and the next read makes a new one.
    ''' </summary>
    Private m_bitmap As Bitmap

    Public Sub New(ByVal bounds As Rectangle, ByVal font As Font, ByVal caption As String, ByVal [function] As String, ByVal shiftCaption As String, ByVal shiftFunction As String)
        m_bounds = bounds
        m_font = font
        m_caption = caption
        m_function = [function]
        m_shiftCaption = shiftCaption
        m_shiftFunction = shiftFunction
    End Sub

    Public Property ClickState As State = State.Raised
    Public Property Shift As Boolean

    Public ReadOnly Property IsShiftAvailable As Boolean
        Get
            ' A layout button with fewer than nine fields gets "" here, so it keeps its plain
            ' caption, function and colour even while Shift is on.
            Return m_shiftFunction <> ""
        End Get
    End Property

    Public ReadOnly Property [Function] As String
        Get
            ' Shift only counts where a shift function exists, so an unshiftable key still sends
            ' its plain function in shift mode.
            If Shift AndAlso IsShiftAvailable Then Return m_shiftFunction
            Return m_function
        End Get
    End Property

    Public ReadOnly Property Bounds As Rectangle
        Get
            Return m_bounds
        End Get
    End Property

    Public ReadOnly Property X As Integer
        Get
            Return m_bounds.X
        End Get
    End Property

    Public ReadOnly Property Y As Integer
        Get
            Return m_bounds.Y
        End Get
    End Property

    ''' <summary>
    ''' The button's face for its state: raised or pressed, plain or shifted.
    ''' </summary>
    Public ReadOnly Property Bitmap As Bitmap
        Get
            ' The size comes from m_bounds, which nothing here changes after construction, so the
            ' first bitmap fits every later redraw.
            If m_bitmap Is Nothing Then m_bitmap = New Bitmap(m_bounds.Width, m_bounds.Height)
            Dim pressed As Boolean = (ClickState = State.Pressed)
            Dim caption As String = m_caption
            If Shift AndAlso IsShiftAvailable Then caption = m_shiftCaption
            Using g As Graphics = Graphics.FromImage(m_bitmap)
                g.Clear(If(pressed, Color.SteelBlue, Color.WhiteSmoke))
                ' Width - 1 and Height - 1 keep the one-pixel border inside the bitmap; for a
                ' 40-wide button it runs from 0 to 39.
                g.DrawRectangle(Pens.Gray, 0, 0, m_bounds.Width - 1, m_bounds.Height - 1)
                If Not pressed Then g.DrawLine(Pens.DimGray, 1, m_bounds.Height - 2, m_bounds.Width - 2, m_bounds.Height - 2)
                ' The caption colour is white when pressed, dark red when shifted with a shift
                ' function, and black otherwise.
                Using format As New StringFormat, brush As New SolidBrush(If(pressed, Color.White, If(Shift AndAlso IsShiftAvailable, Color.DarkRed, Color.Black)))
                    format.Alignment = StringAlignment.Center
                    format.LineAlignment = StringAlignment.Center
                    g.DrawString(caption, m_font, brush, New RectangleF(0, 0, m_bounds.Width, m_bounds.Height), format)
                End Using
            End Using
            ' The same instance comes back each time, so it stays owned by the button.
            Return m_bitmap
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_bitmap IsNot Nothing Then m_bitmap.Dispose()
        m_bitmap = Nothing
    End Sub

End Class

''' <summary>
''' The keypad's buttons, and whether shift is on.
''' </summary>
Public Class ButtonCollection
    Inherits CollectionBase

    Public Enum ButtonState
        None
        Shift
        ShiftLock
    End Enum

    Public Property State As ButtonState = ButtonState.None

    Public Sub Add(ByVal button As Button)
        List.Add(button)
    End Sub

    ''' <summary>
    ''' An index outside the list throws ArgumentOutOfRangeException from CollectionBase's list.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Button
        Get
            Return CType(List(index), Button)
        End Get
    End Property

End Class
