''' <summary>
''' Changes the logged-in operator's password after checking the old one against the 操作员 table. The
''' check and the update both use the form produced by AES_MIM.EncriptStr with 10.
''' </summary>
Public Class A_修改密码

    Private Sub 关闭_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    '确定修改
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim cn As New ADODB.Connection
        On Error GoTo ErrInfo
        If TextBox2.Text = "" Then
            MsgBox("新密码不能为空！", vbExclamation)
            Exit Sub
        End If
        If TextBox2.Text <> TextBox3.Text Then
            MsgBox("两次输入的新密码不一致！", vbExclamation)
            Exit Sub
        End If
        ' The operator name comes from Sheet3 C1 of the running Excel instance. If no Excel
        ' instance is running, GetObject fails and the error branch shows the message.
        Dim vbt = GetObject(, "Excel.Application")
        Dim czy As String = vbt.Sheets("Sheet3").Range("C1").Value
        cn.Open(strCn)
        ' EOF means no row matched both the name and the encrypted old password.
        If ML(cn, "SELECT ID FROM 操作员 WHERE 操作员=? AND 密码=?", czy, AES_MIM.EncriptStr(TextBox1.Text, 10)).EOF Then
            cn.Close()
            MsgBox("原密码错误！", vbExclamation)
            Exit Sub
        End If
        ML(cn, "UPDATE 操作员 SET 密码=? WHERE 操作员=?", AES_MIM.EncriptStr(TextBox2.Text, 10), czy)
        cn.Close()
        SQL_mk.Journal("修改密码")
        MsgBox("修改成功！", vbInformation)
        Me.Close()
        Exit Sub
ErrInfo:
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
        MsgBox(" 系统错误 " & Err().Number & " ： " & Err().Description, vbExclamation)
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
