''' <summary>
''' Copies the database file that sits beside the running Excel workbook into a chosen folder under
''' a time-stamped name, then logs the backup.
''' </summary>
Public Class B_数据备份

    Private Sub 关闭_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    '选择备份文件夹
    Private Sub Button3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button3.Click
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then TextBox1.Text = FolderBrowserDialog1.SelectedPath
    End Sub

    '备份:data.mdb 复制为 data年月日时分秒.mdb
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        If TextBox1.Text = "" Then
            MsgBox("请选择备份文件夹！", vbExclamation)
            Exit Sub
        End If
        ' A missing Excel instance and a failed copy both end in the failure message.
        On Error GoTo 123
        Dim vbt = GetObject(, "Excel.Application")
        ' The name is "data" plus 14 digits of year, month, day, hour, minute and second, so
        ' backups made in different seconds do not overwrite each other.
        Dim MstPath As String = TextBox1.Text & "\data" & Format(Now(), "yyyyMMddHHmmss") & ".mdb"
        FileCopy(vbt.ThisWorkbook.Path & "\Data\data.mdb", MstPath)
        SQL_mk.Journal("数据备份")
        MsgBox("数据备份成功！" & vbLf & MstPath, vbInformation)
        Me.Close()
        Exit Sub
123:
        MsgBox("数据备份失败！", vbExclamation)
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
