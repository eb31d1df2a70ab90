Imports System.Security.Cryptography
Imports System.Text
Module AES_MIM
    '//
    '//操作员密码加密 (AES, 密钥由 key 生成, 同一明文得同一密文)
    '//
    Private Function AesKey(ByVal key As Object) As Aes
        ' Key and IV both derive from the key text, so decryption needs the same key text that was
        ' used to encrypt.
        Dim A As Aes = Aes.Create()
        ' SHA-256 gives 32 bytes, so the key is always 256-bit.
        A.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(CStr(key)))
        ' MD5 gives 16 bytes, which is the AES block size an IV must have.
        A.IV = System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(CStr(key)))
        Return A
    End Function
    Public Function EncriptStr(ByVal Str As String, ByVal key As Object) As String
        ' Empty text maps to empty text in both directions without touching AES.
        If Str = "" Then Return ""
        Dim b() As Byte = Encoding.UTF8.GetBytes(Str)
        Return Convert.ToBase64String(AesKey(key).CreateEncryptor().TransformFinalBlock(b, 0, b.Length))
    End Function
    Public Function DecriptStr(ByVal Str As String, ByVal key As Object) As String
        If Str = "" Then Return ""
        Dim b() As Byte = Convert.FromBase64String(Str)
        Return Encoding.UTF8.GetString(AesKey(key).CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
    End Function
End Module
