' Stands in for OpenNETCF.Windows.Forms.ApplicationEx: Run and AddMessageFilter on Mono's
' Windows Forms message loop.
Namespace OpenNETCF.Windows.Forms

    Public NotInheritable Class ApplicationEx

        ''' <summary>Lets libcoredll.so reach the window system, then runs the form.</summary>
        Public Shared Sub Run(ByVal form As Global.System.Windows.Forms.Form)
            Global.Stubs.CoreDllHost.Register()
            Global.System.Windows.Forms.Application.Run(form)
        End Sub

        ''' <summary>Mono's loop calls its filters; each message is handed on converted.</summary>
        Public Shared Sub AddMessageFilter(ByVal filter As Global.Microsoft.WindowsCE.Forms.IMessageFilter)
            Global.System.Windows.Forms.Application.AddMessageFilter(New Adapter(filter))
        End Sub

        Private Class Adapter
            Implements Global.System.Windows.Forms.IMessageFilter
            Private ReadOnly _filter As Global.Microsoft.WindowsCE.Forms.IMessageFilter

            Public Sub New(ByVal filter As Global.Microsoft.WindowsCE.Forms.IMessageFilter)
                _filter = filter
            End Sub

            Public Function PreFilterMessage(ByRef m As Global.System.Windows.Forms.Message) As Boolean _
                Implements Global.System.Windows.Forms.IMessageFilter.PreFilterMessage
                Dim ce As New Global.Microsoft.WindowsCE.Forms.Message With {.Msg = m.Msg, .WParam = m.WParam}
                Return _filter.PreFilterMessage(ce)
            End Function
        End Class

    End Class

End Namespace
