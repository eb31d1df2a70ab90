Module YZM_mk
    '//
    '//验证码
    '//
    Public Function YZMJC(ByVal A As String) As Boolean
        '//
        '//检测YZM正确输入的认证码生成是否正确
        '//
        Dim ypStr As String
        Dim YZMS As String
        ypStr = UCase(MD5_mk2.MD5(ZDY_mk.key(), 16))
        YZMS = UCase(MD5_mk2.MD5(ypStr & "LINHAOYU", 16))
        ' A is compared without UCase, so a lowercase code never matches and the result stays
        ' False.
        If A = YZMS Then YZMJC = True
    End Function
    '//
End Module
'//
