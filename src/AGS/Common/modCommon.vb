Imports System.Security.Cryptography
Imports System.Text


Namespace AGS.Common
Module modCommon
    ''' <summary>
    ''' Returns the MD5 of the input's UTF-8 bytes as 32 lowercase hex digits; a Nothing input
    ''' throws.
    ''' </summary>
    Public Function GetMd5Hash(ByVal input As String) As String
        ' Create a new instance of the MD5CryptoServiceProvider object.
        Dim md5Hasher As MD5 = MD5.Create()

        ' Convert the input string to a byte array and compute the hash.
        Dim hash As Byte() = md5Hasher.ComputeHash(Encoding.UTF8.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To hash.Length - 1
            ' "x2" pads each byte, so 10 becomes "0a".
            sBuilder.Append(hash(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Return sBuilder.ToString()
    End Function


    ' Verify a hash against a string.
    Public Function VerifyMd5Hash(ByVal input As String, ByVal hash As String) As Boolean
        ' Hash the input.
        Dim hashOfInput As String = GetMd5Hash(input)

        ' Create a StringComparer an comare the hashes.
        Dim comparer As StringComparer = StringComparer.OrdinalIgnoreCase

        ' Case is ignored, so uppercase hex matches; a Nothing hash never does.
        If 0 = comparer.Compare(hashOfInput, hash) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ReverseString(ByVal Value As String) As String
        Dim sb As New StringBuilder()
        ' Reverses UTF-16 code units: "abc" gives "cba", but surrogate pairs split.
        For i As Integer = Value.Length - 1 To 0 Step -1
            sb.Append(Value(i))
        Next
        Return sb.ToString

    End Function

End Module
End Namespace
