''' <summary>
''' Edits the two document-number prefixes. The form loads them through BiaoHao_qz and saves each
''' with an UPDATE of the 单据前缀 row for 入库单据 or 出库单据, then logs the change.
''' </summary>
Public Class A_系统设置

    Private Sub 关闭_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    '读取单据前缀
    Private Sub A_xtsz_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        TextBox1.Text = BiaoHao_qz("入库单据")
        TextBox2.Text = BiaoHao_qz("出库单据")
    End Sub

    '保存单据前缀
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim cn As New ADODB.Connection, i As Integer
        On Error GoTo ErrInfo
        cn.Open(strCn)
        ' Pass 0 writes TextBox1 to 入库单据 and pass 1 writes TextBox2 to 出库单据. An UPDATE that
        ' matches no row adds nothing.
        For i = 0 To 1
            ML(cn, "UPDATE 单据前缀 SET 前缀=? WHERE 单据名称=?", If(i = 0, TextBox1.Text, TextBox2.Text), If(i = 0, "入库单据", "出库单据"))
        Next
        cn.Close()
        SQL_mk.Journal("系统设置")
        MsgBox("保存成功！", vbInformation)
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
