''' <summary>
''' A form that shows a machine code, the uppercased 16-character MD5 of ZDY_mk.key(), and takes an
''' activation code; a code that passes YZM_mk.YZMJC is stored trimmed in Sheet3!C2 and is reported
''' on Excel's status bar.
''' </summary>
Public Class C_软件激活
    Dim vbt

    Private Sub 关闭_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    '显示机器码
    Private Sub C_jihuo_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        On Error GoTo ErrInfo
        TextBox1.Text = UCase(MD5_mk2.MD5(ZDY_mk.key(), 16))
        Exit Sub
ErrInfo:
        MsgBox(" 系统错误 " & Err().Number & " ： " & Err().Description, vbExclamation)
    End Sub

    '激活
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        ' A rejected code changes nothing and keeps the form open.
        If YZM_mk.YZMJC(Trim(TextBox2.Text)) = False Then
            MsgBox("激活码错误！", vbExclamation)
            Exit Sub
        End If
        vbt = GetObject(, "Excel.Application")
        vbt.Sheets("Sheet3").Range("C2").Value = Trim(TextBox2.Text)
        vbt.StatusBar = "已授权正式版"
        MsgBox("激活成功！", vbInformation)
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
