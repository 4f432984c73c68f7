''' <summary>
''' RC4 stream cipher for the licence file. Encrypting and decrypting are the same operation, so a
''' file written with EncryptBytes reads back with Decrypt.
''' </summary>
Public Class RC4
    Private Shared ReadOnly KEY() As Byte = System.Text.Encoding.ASCII.GetBytes("CALConvert licence")

    Public Function EncryptBytes(ByVal data() As Byte) As Byte()
        Dim s(255) As Byte
        Dim i, j As Integer
        For i = 0 To 255
            s(i) = CByte(i)
        Next
        ' Key scheduling
        j = 0
        For i = 0 To 255
            j = (j + s(i) + KEY(i Mod KEY.Length)) Mod 256
            Swap(s, i, j)
        Next
        ' Keystream XORed over the data
        Dim result(data.Length - 1) As Byte
        i = 0
        j = 0
        For n As Integer = 0 To data.Length - 1
            i = (i + 1) Mod 256
            j = (j + s(i)) Mod 256
            Swap(s, i, j)
            result(n) = data(n) Xor s((CInt(s(i)) + s(j)) Mod 256)
        Next
        Return result
    End Function

    Public Function Decrypt(ByVal data() As Byte) As Byte()
        Return EncryptBytes(data)
    End Function

    Private Shared Sub Swap(ByVal s() As Byte, ByVal i As Integer, ByVal j As Integer)
        Dim t As Byte = s(i)
        s(i) = s(j)
        s(j) = t
    End Sub
End Class
