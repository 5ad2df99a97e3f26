' MD5 digest of a text, as 32 lowercase hex digits.
Class MD5
    Public Function DigestStrToHexStr(ByVal str As String) As String
        Using md5 = Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(str))).Replace("-", "").ToLower()
        End Using
    End Function
End Class
