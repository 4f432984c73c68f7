Option Strict On
Option Explicit On 
Imports System.Runtime.InteropServices

'This module is for handling clipboard data.
'Probably this functionality will be built into the framework in the future.
Friend Module ClipboardEx

    'Flags for SendMessage documented in MSDN - select Platform SDK
    Private Const WM_CUT As Integer = &H300

    Private Const WM_COPY As Integer = &H301

    Private Const WM_PASTE As Integer = &H302

    Private Const WM_CLEAR As Integer = &H303

    Private Const WM_UNDO As Integer = &H304

    Private Const EM_CANUNDO As Integer = &HC6

    'From winuser.h
    Public Const CF_UNICODETEXT As Integer = 13

    ''' <summary>
    ''' GetFocus returns the focused window of the calling thread, which the text box helpers below
    ''' act on.
    ''' </summary>
    Public Declare Function GetFocus Lib "Coredll" () As IntPtr

    Private Declare Function SendMessage Lib "Coredll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr

    '*** Private clipboard constants, functions, and allocation/deallocation code.

    'These functions all work with *file handles* to the clipboard file.
    'More accurately, this is an anonomous file handle, which is nonsense to
    'anyone other than clipboard management code.
    Private Declare Function OpenClipboard Lib "Coredll" (ByVal hWndNewOwner As IntPtr) As Boolean
    Private Declare Function CloseClipboard Lib "Coredll" () As Boolean
    Private Declare Function EmptyClipboard Lib "Coredll" () As Boolean

    'Returns true if the requested data is present in the clipboard. I wish
    'the name was IsDataFormatAvailable.
    Private Declare Function IsClipboardFormatAvailable Lib "Coredll" (ByVal format As Integer) As Boolean

    'Gets a hMem to a buffer containing clipboard data on success, zero on failure.
    Private Declare Function GetClipboardData Lib "Coredll" (ByVal format As Integer) As IntPtr

    'Returns the seq number of the clipboard data on success, zero on failure.
    Private Declare Function SetClipboardData Lib "Coredll" (ByVal format As Integer, ByVal hMem As IntPtr) As IntPtr

    'Returns a global handle to the allocated spaces
    Private Declare Function LocalAlloc Lib "Coredll" (ByVal flags As Integer, ByVal bytes As Integer) As IntPtr

    'Always returns the pass handle.
    Private Declare Function LocalFree Lib "Coredll" (ByVal hMem As IntPtr) As IntPtr

    'returns true if the clipboard contains data the system can convert to "hDataFormat".
    Public ReadOnly Property IsDataAvailable() As Boolean
        Get
            ' Only Unicode text is checked for; other formats count as no data.
            Return IsClipboardFormatAvailable(CF_UNICODETEXT)
        End Get
    End Property

    'Sets text to the requested static block of text.
    Public Function SetData(ByVal strText As String) As Boolean
        'Open the file for editing.
        If OpenClipboard(System.IntPtr.Zero) = False Then
            ' A zero owner opens the clipboard without tying it to any window.
            Return False
        End If

        'Must be a null-terminated string.
        strText += vbNullChar

        'Allocate global memory for copying.
        Dim hMem As IntPtr = LocalAlloc(0, 2 * strText.Length)
        ' The size is two bytes per UTF-16 char, terminator included: "abc" becomes 4 chars, 8
        ' bytes. A zero handle means the allocation failed.
        If hMem.Equals(System.IntPtr.Zero) Then
            Return False
        End If

        'Copy the string to the allocated memory.
        Marshal.Copy(strText.ToCharArray(), 0, hMem, strText.Length)

        'Clear all previous content from the clipboard.
        EmptyClipboard()

        'Call SetClipboardData.
        Dim hData As IntPtr = SetClipboardData(CF_UNICODETEXT, hMem)

        'Close the clipboard.
        CloseClipboard()

        'Free the memory only when the clipboard did not take it: once taken, the clipboard owns it.
        If hData.Equals(System.IntPtr.Zero) Then LocalFree(hMem)

        ' True means only that the clipboard opened and the memory was allocated.
        Return True
    End Function

    'Gets clipboard data in hData.
    Public Function GetData() As String
        'Check the CF_UNICODETEXT format.
        If Not IsDataAvailable Then
            ' Nothing means no Unicode text was present, which callers can tell apart from an
            ' empty string.
            Return Nothing
        End If

        'Open the clipboard.
        If OpenClipboard(System.IntPtr.Zero) = False Then
            ' Nothing is also returned when another window holds the clipboard open.
            Return Nothing
        End If

        Dim IntHandle As IntPtr = GetClipboardData(CF_UNICODETEXT)
        If IntHandle.Equals(System.IntPtr.Zero) Then
            CloseClipboard()
            Return ""
        End If

        ' PtrToStringUni stops at the terminating null, so the text comes back whole.
        Dim strClipped As String = Marshal.PtrToStringUni(IntHandle)

        ' PtrToStringUni has already copied the text into managed memory, so the clipboard-owned
        ' buffer is no longer read after closing.
        CloseClipboard()

        Return strClipped
    End Function

    ''' <summary>
    ''' Each edit helper sends its message to whatever window has focus, so call it while the target
    ''' text box is focused. The message's own reply is returned, and -1 marks a failed interop
    ''' call.
    ''' </summary>
    Public Function TextBoxCut() As IntPtr
        Try
            Dim hwnd As IntPtr = GetFocus()
            Return SendMessage(hwnd, WM_CUT, 0, 0)
        Catch ex As Exception
            Return New IntPtr(-1)
        End Try
    End Function


    Public Function TextBoxCopy() As IntPtr
        Try
            Dim hwnd As IntPtr = GetFocus()
            Return SendMessage(hwnd, WM_COPY, 0, 0)
        Catch ex As Exception
            Return New IntPtr(-1)
        End Try
    End Function

    Public Function TextBoxPaste() As IntPtr
        Try
            Dim hwnd As IntPtr = GetFocus()
            Return SendMessage(hwnd, WM_PASTE, 0, 0)
        Catch ex As Exception
            Return New IntPtr(-1)
        End Try
    End Function

    Public Function TextBoxClear() As IntPtr
        Try
            Dim hwnd As IntPtr = GetFocus()
            Return SendMessage(hwnd, WM_CLEAR, 0, 0)
        Catch ex As Exception
            Return New IntPtr(-1)
        End Try
    End Function

    Public Function TextBoxUndo() As IntPtr
        Try
            Dim hwnd As IntPtr = GetFocus()
            Return SendMessage(hwnd, WM_UNDO, 0, 0)
        Catch ex As Exception
            Return New IntPtr(-1)
        End Try
    End Function

    ''' <summary>
    ''' False covers both undo being unavailable and the call failing.
    ''' </summary>
    Public Function TextBoxCanUndo() As Boolean
        Try
            Dim hwnd As IntPtr = GetFocus()
            ' A nonzero reply means the control can undo.
            Return (SendMessage(hwnd, EM_CANUNDO, 0, 0) <> System.IntPtr.Zero)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
