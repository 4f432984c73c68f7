Option Strict On
Imports System.Runtime.InteropServices

''' <summary>
''' Synthesizes keyboard input on Windows CE through coredll.
''' </summary>
Friend Module KeyboardEx
    'These flags are used when
    '(a)Determining the state of the current key and
    '(b)Sending a keystroke
    'Set:
    'HI-BIT => the state of the key is toggled on
    'LO-BIT => is the key depressed or synthesized down
    Public Enum KeyStateFlags As Integer
        ''' <summary>
        ''' These are bit masks meant to be combined with Or; each value uses its own bit.
        ''' </summary>
        Toggled = 1
        AsyncDown = 2 'true if down status is due to a keybd_event
        PrevDown = &H40
        Down = &H80
        AnyCtrl = &H40000000
        AnyShift = &H20000000
        AnyAlt = &H10000000
        Capital = &H8000000
        LeftCtrl = &H4000000
        LeftShift = &H2000000
        LeftAlt = &H1000000 'alt is set to the VK_MENU modifier
        LeftWin = &H800000
        RightCtrl = &H400000
        RightShift = &H200000
        RightAlt = &H100000
        RightWin = &H80000
        Dead = &H20000 'Used in the translation of ascii characters not virtual keys
        NoCharacter = &H10000 'EN-only: used for action keys
        Language1 = &H8000 'current language is set to the input language being used to post keystrokes(Ime)
        NumLock = &H1000
    End Enum

    Private Enum KeyEventFlags
        KEYEVENTF_EXTENDEDKEY = &H1
        KEYEVENTF_KEYUP = &H2
        KEYEVENTF_SILENT = &H4
    End Enum

    'Used to fire off synthesized key-events
    <DllImport("coredll.dll")> _
    Private Sub keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    End Sub

    'Used to post key events
    <DllImport("coredll.dll")> _
    Private Function PostKeybdMessage(ByVal hwnd As IntPtr, ByVal vKey As Integer, ByVal flags As KeyStateFlags, ByVal cCharacters As Integer, ByVal pShiftStateBuffer() As KeyStateFlags, ByVal pCharacterBuffer() As Integer) As Boolean
    End Function


    Public Sub SendString(ByVal keys As String)
        ' The default sends the characters as key-down with a zero window handle.
        SendString(keys, KeyStateFlags.Down, IntPtr.Zero)
    End Sub

    Public Sub SendString(ByVal keys As String, ByVal flags As KeyStateFlags)
        SendString(keys, flags, IntPtr.Zero)
    End Sub

    Public Sub SendString(ByVal keys As String, ByVal flags As KeyStateFlags, ByVal hWnd As IntPtr)

        ' VB array bounds are inclusive, so these hold keys.Length + 1 items; only the first
        ' keys.Length are filled and posted.
        Dim CharSet(keys.Length) As Integer
        Dim ShiftStateBuffer(keys.Length) As KeyStateFlags

        Dim i As Integer

        'need this to clear previous state
        Dim noFlags(0) As KeyStateFlags
        noFlags(0) = KeyStateFlags.Dead

        ' An empty string skips the loop, but both posts still run, the second carrying code 0.
        For i = 0 To keys.Length - 1
            ShiftStateBuffer(i) = flags
            ' Asc converts through the current ANSI code page, so characters outside it do not
            ' keep their Unicode value.
            CharSet(i) = Asc(keys.Chars(i))
        Next

        'need this to clear previous state
        PostKeybdMessage(hWnd, 0, flags, keys.Length, ShiftStateBuffer, CharSet)
        PostKeybdMessage(hWnd, 0, noFlags(0), 1, noFlags, CharSet)

    End Sub

    Public Sub SendKey(ByVal virtualKey As Byte)
        SendKey(virtualKey, True)
    End Sub

    Public Sub SendKey(ByVal virtualKey As Byte, ByVal silent As Boolean)

        Dim cmd As Integer = 0
        ' silent adds KEYEVENTF_SILENT to the flags of both the press and the release.
        If silent = True Then cmd = KeyEventFlags.KEYEVENTF_SILENT

        ' The press is always followed by a release, so the key is not left held down.
        keybd_event(virtualKey, 0, cmd, 0)
        keybd_event(virtualKey, 0, KeyEventFlags.KEYEVENTF_KEYUP Or cmd, 0)

    End Sub

End Module
