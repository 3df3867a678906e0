Public Class clsCriptDes3

    ''' <summary>
    ''' Triple DES keyed from the MD5 hash of key. Encrypting gives Base64 text, which decrypting
    ''' turns back into the original string.
    ''' </summary>
    Public Shared Function CryptDesStrs(ByVal str As String, ByVal blnEncrypt As Boolean, ByVal key As String) As String
        Dim bytKey() As Byte = MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
        Dim bytIV(7) As Byte
        Array.Copy(bytKey, bytIV, 8)
        Dim des As TripleDES = TripleDES.Create()
        Dim xf As ICryptoTransform = If(blnEncrypt, des.CreateEncryptor(bytKey, bytIV), des.CreateDecryptor(bytKey, bytIV))
        Dim bytIn() As Byte = If(blnEncrypt, System.Text.Encoding.UTF8.GetBytes(str), Convert.FromBase64String(str))
        Dim bytOut() As Byte = xf.TransformFinalBlock(bytIn, 0, bytIn.Length)
        Return If(blnEncrypt, Convert.ToBase64String(bytOut), System.Text.Encoding.UTF8.GetString(bytOut))
    End Function

End Class
