' Stands in for the window-system side of coredll.dll: libcoredll.so hands GetFocus,
' SendMessage, keybd_event and the clipboard calls here, to be done with Mono's Windows Forms.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Stubs

    Public NotInheritable Class CoreDllHost

        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Private Delegate Function HostCall(ByVal op As Integer, ByVal a As IntPtr, ByVal b As IntPtr) As IntPtr

        ' Kept here so the collector leaves the delegate that native code calls.
        Private Shared _host As HostCall

        <DllImport("coredll.dll")>
        Private Shared Sub RegisterHost(ByVal host As HostCall)
        End Sub

        ''' <summary>Hands libcoredll.so the callback (ApplicationEx.Run does this).</summary>
        Public Shared Sub Register()
            If _host Is Nothing Then _host = AddressOf Handle
            RegisterHost(_host)
        End Sub

        ' op: 1 GetFocus, 2 SendMessage(hWnd, msg), 3 keybd_event(vk, flags),
        ' 4 IsClipboardFormatAvailable(format), 5 SetClipboardData(format, hMem), 6 EmptyClipboard.
        Private Shared Function Handle(ByVal op As Integer, ByVal a As IntPtr, ByVal b As IntPtr) As IntPtr
            Try
                Select Case op
                    Case 1
                        Dim c As Control = FocusedControl()
                        If c IsNot Nothing Then Return c.Handle
                    Case 2
                        Return New IntPtr(Edit(TryCast(Control.FromHandle(a), TextBoxBase), b.ToInt32()))
                    Case 3
                        If a.ToInt32() = 8 AndAlso (b.ToInt32() And 2) = 0 Then Backspace(TryCast(FocusedControl(), TextBoxBase))
                    Case 4
                        If a.ToInt32() = 13 AndAlso Clipboard.ContainsText() Then Return New IntPtr(1)
                    Case 5
                        If a.ToInt32() = 13 AndAlso b <> IntPtr.Zero Then
                            Dim s As String = Marshal.PtrToStringUni(b)
                            If s.Length = 0 Then Clipboard.Clear() Else Clipboard.SetText(s)
                            Return b
                        End If
                    Case 6
                        Clipboard.Clear()
                End Select
            Catch ex As Exception
                ' An exception must not cross back into native code.
                Console.Error.WriteLine("coredll host: " & ex.Message)
            End Try
            Return IntPtr.Zero
        End Function

        ''' <summary>The focused control of the open forms, else the active control of the last one.</summary>
        Private Shared Function FocusedControl() As Control
            Dim forms As FormCollection = Application.OpenForms
            For i As Integer = forms.Count - 1 To 0 Step -1
                Dim c As Control = Focused(forms(i))
                If c IsNot Nothing Then Return c
            Next
            Dim f As Control = Form.ActiveForm
            If f Is Nothing AndAlso forms.Count > 0 Then f = forms(forms.Count - 1)
            Do While TypeOf f Is ContainerControl AndAlso DirectCast(f, ContainerControl).ActiveControl IsNot Nothing
                f = DirectCast(f, ContainerControl).ActiveControl
            Loop
            Return f
        End Function

        Private Shared Function Focused(ByVal parent As Control) As Control
            If parent.Focused Then Return parent
            For Each c As Control In parent.Controls
                Dim found As Control = Focused(c)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        ' WM_CUT, WM_COPY, WM_PASTE, WM_CLEAR, WM_UNDO and EM_CANUNDO on a text box.
        Private Shared Function Edit(ByVal tb As TextBoxBase, ByVal msg As Integer) As Integer
            If tb Is Nothing Then Return 0
            Select Case msg
                Case &H300 : tb.Cut()
                Case &H301 : tb.Copy()
                Case &H302 : tb.Paste()
                Case &H303 : tb.SelectedText = ""
                Case &H304, &HC6
                    Dim can As Boolean = tb.CanUndo
                    If msg = &H304 AndAlso can Then tb.Undo()
                    Return If(can, 1, 0)
            End Select
            Return 0
        End Function

        ' As Backspace: the selection, else the character before the cursor.
        Private Shared Sub Backspace(ByVal tb As TextBoxBase)
            If tb Is Nothing Then Return
            If tb.SelectionLength = 0 AndAlso tb.SelectionStart > 0 Then tb.Select(tb.SelectionStart - 1, 1)
            tb.SelectedText = ""
        End Sub

    End Class

End Namespace
