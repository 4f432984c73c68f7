''' <summary>
''' A label that raises Click and whose text is aligned as a HorizontalAlignment.
''' </summary>
Public Class AlignAndClickableLabel
    Inherits Label

    Public Shadows WriteOnly Property TextAlign As HorizontalAlignment
        Set(ByVal value As HorizontalAlignment)
            Select Case value
                Case HorizontalAlignment.Center
                    MyBase.TextAlign = ContentAlignment.TopCenter
                Case HorizontalAlignment.Right
                    MyBase.TextAlign = ContentAlignment.TopRight
                Case Else
                    MyBase.TextAlign = ContentAlignment.TopLeft
            End Select
        End Set
    End Property
End Class
