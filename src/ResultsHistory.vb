''' <summary>
''' The expressions evaluated so far, newest last, walked through with the arrow keys.
''' </summary>
Public Class ResultsHistory

    Public Enum Retreive
        ''' <summary>The expression before the one shown (Up).</summary>
        [Next]
        ''' <summary>The expression after the one shown (Down).</summary>
        Previous
    End Enum

    Private m_expressions As New ArrayList
    ' Index of the expression last retrieved; Count means none.
    Private m_position As Integer = 0

    Public Sub Add(ByVal expression As String)
        m_expressions.Add(expression)
        m_position = m_expressions.Count
    End Sub

    ''' <summary>
    ''' Returns "" where there is nothing more. While a result is displayed, the display already
    ''' holds the newest expression, so Up starts with the one before it.
    ''' </summary>
    Public Function Retrieve(ByVal direction As Retreive, ByVal resultDisplayed As Boolean) As String
        If direction = Retreive.Next Then
            If resultDisplayed AndAlso m_position = m_expressions.Count Then m_position -= 1
            If m_position <= 0 Then Return ""
            m_position -= 1
        Else
            If m_position >= m_expressions.Count - 1 Then Return ""
            m_position += 1
        End If
        Return CStr(m_expressions(m_position))
    End Function

End Class
