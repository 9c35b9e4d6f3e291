''' <summary>
''' Hashes text for comparison: its UTF-8 bytes go through the framework's MD5, and the 16-byte
''' digest comes back as 32 lowercase hex digits with no separators.
''' </summary>
Class MD5
    '****************************************************************************************
    'Lower-case hex MD5 of the text's bytes
    '****************************************************************************************
    Public Function DigestStrToHexStr(ByVal text As String) As String
        Dim hash As Byte() = System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))
        Return BitConverter.ToString(hash).Replace("-", "").ToLower()
    End Function
End Class
