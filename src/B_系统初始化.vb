''' <summary>
''' After a confirmation, empties the document, serial-number and log tables through SSQL, then
''' writes a log entry.
''' </summary>
Public Class B_系统初始化

    Private Sub 关闭_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    '初始化:清空单据、流水号和日志
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        If MsgBox("是否进行系统初始化？" & vbLf & "请慎重操作,建议先进行数据备份,一旦执行将无法恢复！", vbYesNo) <> vbYes Then
            Exit Sub
        End If
        ' Tables are cleared in this order, and the first failure stops the rest. The entry
        ' written next is the first one in the emptied 系统日志.
        For Each T In Split("入库明细,出库明细,流水号,系统日志", ",")
            If SSQL("DELETE FROM " & T) = False Then Exit Sub
        Next
        SQL_mk.Journal("系统初始化")
        MsgBox("系统初始化成功！", vbInformation)
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
