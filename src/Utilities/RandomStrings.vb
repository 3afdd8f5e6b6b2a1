Imports System.Security.Cryptography

Namespace Utilities
    ''' <summary>
    ''' Random letters and digits, such as a new password.
    ''' </summary>
    Public Class RandomStrings
        Private Const Chars As String = "abcdefghijkmnpqrstuvwxyzABCDEFGHJKLMNPQRSTUVWXYZ23456789"

        Public Function GenerateRandomString(ByVal length As Integer) As String
            ' A length of 0 gives an empty array and so an empty string.
            Dim bytes(length - 1) As Byte
            Using rng As New RNGCryptoServiceProvider()
                rng.GetBytes(bytes)
            End Using
            Dim s As New System.Text.StringBuilder(length)
            For Each b As Byte In bytes
                ' Each random byte picks one of the 56 characters by remainder; for example, byte
                ' 200 gives 200 Mod 56 = 32, which is "J".
                s.Append(Chars(b Mod Chars.Length))
            Next
            Return s.ToString()
        End Function
    End Class
End Namespace
