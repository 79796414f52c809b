Namespace Passwordstate

    Public Module Crypto

        ' Reads a value that another page encoded for a URL: each character XORed with the key's characters in turn, as two hex digits
        Public Function XORDecryption(ByVal Key As String, ByVal Value As String) As String
            Dim Result As New System.Text.StringBuilder
            For i As Integer = 0 To Value.Length \ 2 - 1
                Result.Append(ChrW(Convert.ToInt32(Value.Substring(i * 2, 2), 16) Xor AscW(Key(i Mod Key.Length))))
            Next
            Return Result.ToString
        End Function

    End Module

End Namespace
