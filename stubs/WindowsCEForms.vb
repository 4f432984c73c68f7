' Stands in for the phone's Microsoft.WindowsCE.Forms: InputPanel (the soft keyboard),
' IMessageFilter and Message, as the forms and KeyFilter use them.
Namespace Microsoft.WindowsCE.Forms

    ''' <summary>The soft input panel; there is none here, so Enabled is only remembered.</summary>
    Public Class InputPanel
        Inherits System.ComponentModel.Component
        Public Property Enabled As Boolean
    End Class

    Public Interface IMessageFilter
        Function PreFilterMessage(ByRef m As Message) As Boolean
    End Interface

    Public Structure Message
        Public Msg As Integer
        Public WParam As System.IntPtr
    End Structure

End Namespace
