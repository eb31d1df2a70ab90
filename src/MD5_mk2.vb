Imports System.Text
''' <summary>
''' Returns the lowercase hex MD5 of the UTF-8 bytes of Str: all 32 characters, or, when Bits is 16,
''' the 16 characters starting at the ninth.
''' </summary>
Module MD5_mk2
    '//
    '//MD5 摘要 (16 位取 32 位摘要的第 9-24 位)
    '//
    Public Function MD5(ByVal Str As String, ByVal Bits As Integer) As String
        Dim h() As Byte = System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(Str))
        Dim s As String = BitConverter.ToString(h).Replace("-", "").ToLower()
        If Bits = 16 Then Return Mid(s, 9, 16)
        Return s
    End Function
End Module
