' Reads the device owner's name from the registry through coredll's wide-character registry
' functions. Name opens the \ControlPanel\Owner key under HKEY_CURRENT_USER and reads the Owner
' value into a 1024-byte buffer. It decodes the start of that buffer as UTF-16, closes the key,
' and trims the text at the first null character.
Imports System

Public Class OwnerInformation

    '  The Win32 REG_ constants.
    Private Const REG_NONE As Integer = 0
    Private Const REG_SZ As Integer = 1
    Private Const REG_EXPAND_SZ As Integer = 2
    Private Const REG_BINARY As Integer = 3
    Private Const REG_DWORD As Integer = 4
    Private Const REG_DWORD_LITTLE_ENDIAN As Integer = 4
    Private Const REG_DWORD_BIG_ENDIAN As Integer = 5
    Private Const REG_LINK As Integer = 6
    Private Const REG_MULTI_SZ As Integer = 7
    Private Const REG_RESOURCE_LIST As Integer = 8
    Private Const REG_FULL_RESOURCE_DESCRIPTOR As Integer = 9
    Private Const REG_RESOURCE_REQUIREMENTS_LIST As Integer = 10

    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Private Const HKEY_CURRENT_USER As Integer = &H80000001
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const HKEY_USERS As Integer = &H80000003

    ' Win32 API error codes. 
    Private Const ERROR_SUCCESS As Integer = 0
    Private Const ERROR_BADDB As Integer = 1009
    Private Const ERROR_BADKEY As Integer = 1010
    Private Const ERROR_CANTOPEN As Integer = 1011
    Private Const ERROR_CANTREAD As Integer = 1012
    Private Const ERROR_CANTWRITE As Integer = 1013
    Private Const ERROR_OUTOFMEMORY As Integer = 14
    Private Const ERROR_INVALID_PARAMETER As Integer = 87
    Private Const ERROR_ACCESS_DENIED As Integer = 5
    Private Const ERROR_MORE_DATA As Integer = 234
    Private Const ERROR_NO_MORE_ITEMS As Integer = 259
    Private Const KEY_RESERVED As Integer = 0

    Public Shared Function Name() As String
        Dim hOpenKey As Integer
        Dim hRegType As Integer

        ' Only ERROR_INVALID_PARAMETER from the open returns an empty string at once. Any other
        ' failure still goes on to the query with hOpenKey left at 0. Unless that query writes
        ' into it, the zero-filled buffer decodes to nulls, and the trim also gives an empty
        ' string.
        Dim Ret As Integer = RegOpenKeyEx(HKEY_CURRENT_USER, "\ControlPanel\Owner".ToCharArray(), 0, KEY_RESERVED, hOpenKey)

        If Ret = ERROR_INVALID_PARAMETER Then
            Return ""
        Else
            Dim RegVal(1023) As Byte
            RegQueryValueEx(hOpenKey, "Owner".ToCharArray(), 0, hRegType, RegVal, 1024)
            ' Only 72 bytes, or 36 UTF-16 characters, are decoded, so a longer owner name is cut
            ' to its first 36 characters. The query's return code and the length it reports are
            ' not used.
            Dim s As String = System.Text.Encoding.Unicode.GetString(RegVal, 0, 72)
            RegCloseKey(hOpenKey)
            Dim index As Integer = s.IndexOf(ControlChars.NullChar)

            If index > -1 Then s = s.Substring(0, index)

            Return s
        End If
    End Function

    Private Declare Function RegOpenKeyEx Lib "coredll" Alias "RegOpenKeyExW" (ByVal hKey As Integer, ByVal lpSubKey As Char(), ByVal ulOptions As Integer,
                                                        ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer

    Private Declare Function RegQueryValueEx Lib "coredll" Alias "RegQueryValueExW" (ByVal hKey As Integer, ByVal lpValueName As Char(), ByVal Reserved As Integer,
                                                           ByRef dwType As Integer, ByVal lpValue As Byte(), ByRef cbData As Integer) As Integer

    Private Declare Function RegCloseKey Lib "coredll" (ByVal hKey As Integer) As Integer

End Class
