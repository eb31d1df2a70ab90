''' <summary>
''' A modal date picker. DX stores A in the shared ZDY_mk.shDx, presets the picker when A is a date,
''' and shows a new instance. OK overwrites shDx with the picked day as yyyy-MM-dd, so DX returns
''' that day, or A unchanged when the dialog is closed any other way.
''' </summary>
Public Class Z_选择日期

    Private Sub 关闭_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Me.Dispose()
    End Sub

    Public Function DX(ByVal A As String)
        On Error Resume Next
        Dim mk = New Z_选择日期
        ZDY_mk.shDx = A
        If IsDate(A) Then mk.DateTimePicker1.Value = CDate(A)
        mk.ShowDialog()
        Return ZDY_mk.shDx
    End Function

    Sub XZ() '确定
        ZDY_mk.shDx = Format(DateTimePicker1.Value, "yyyy-MM-dd")
        Me.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        XZ()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
