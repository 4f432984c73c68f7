' Checks a 20-character code against the check characters it carries. IsValid strips dashes and
' spaces, upper-cases the text and maps each character through GetCINValue: digits become 26 to
' 35, letters A to Z become 0 to 25, and anything else becomes 10. It then combines values at
' fixed positions into one integer.
Imports System
''' <summary>
''' Classe per il controllo della validità di IBAN
''' </summary>
Public Structure IBANChecker
  Private _iban As String
  Public Function IsValid(ByVal iban As String) As Boolean
    iban = iban.Replace("-", "")
    iban = iban.Replace(" ", "")

    If iban.Length <> 20 Then
      Return False
    End If

    iban = iban.ToUpper()

    Dim v As Integer() = New Integer(19) {}

    For i As Integer = 0 To 19
      If Not Char.IsLetterOrDigit(iban(i)) Then
        Return False
      End If
      v(i) = GetCINValue(iban(i))
    Next

    Dim checksum As Integer = (v(1) + v(3)) * (v(15) + v(10)) - (v(6) + v(8)) * (v(0) + v(3)) + (v(11) + v(13)) * (v(4) + v(14)) + (v(16) + v(9)) * (v(18) + v(9))

    Dim iban_cin As String = iban(17) & iban(12) & iban(7) & iban(2)

    ' The expected text is the last four hex digits of "3986" followed by the checksum in hex. For
    ' a checksum of 26, Hex gives "1A", the string is "39861A", and "861A" is compared with the
    ' characters at positions 17, 12, 7 and 2.
    Dim iban_check As String = "3986" + Hex(checksum)
    iban_check = iban_check.ToUpper().Substring(iban_check.Length - 4)

    Return (iban_check = iban_cin)

  End Function

  Private Function GetCINValue(ByVal c As Char) As Integer
    c = Char.ToUpper(c)

    Dim a As Integer = Asc(c)

    If a >= 48 AndAlso a <= 57 Then
      '0-9
      Return a - 48 + 26
    ElseIf a >= 65 AndAlso a <= 90 Then
      'A - Z
      Return a - 65
    End If

    Return 10
  End Function
End Structure
