Public Class A_入库单据
    Protected LX As String = "入库" '入库/出库 (A_出库单据)

    Private Sub A_rkdj_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim pi As System.Reflection.PropertyInfo = DataGridView1.GetType().GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        pi.SetValue(DataGridView1, True, Nothing)
        With DataGridView1
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AlternatingRowsDefaultCellStyle.BackColor = Color.Azure
            .RowTemplate.Height = 25
            .ReadOnly = True
            .AllowUserToAddRows = False
        End With
        Shuaxin()
    End Sub

    Private Sub 关闭_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Me.Dispose()
    End Sub

    Public Function DX()
        On Error Resume Next
        Dim mk As A_入库单据 = Activator.CreateInstance(Me.GetType())
        ZDY_mk.shDx = ""
        mk.ShowDialog()
        Return ZDY_mk.shDx
    End Function

    Sub XZ() '确定
        On Error Resume Next
        If DataGridView1.Rows.Count = 0 Then
            MsgBox("无操作信息！", vbExclamation)
            Exit Sub
        End If
        Dim a As Int32 = DataGridView1.CurrentCell.RowIndex
        ZDY_mk.shDx = DataGridView1.Rows(a).Cells("单据编号").Value
        Me.Close()
    End Sub

    Sub Shuaxin()
        Dim I, J As Integer, rs As ADODB.Recordset, cmd As New ADODB.Command, a As Object
        On Error GoTo ErrorHandler
        SQL_mk.cn.Open(SQL_mk.strCn)
        cmd.ActiveConnection = SQL_mk.cn
        Dim Sssr As String = " 单据编号, 单据日期, 往来单位, " & LX & "类别, " & LX & "仓库, 经手人, 单据状态 "
        cmd.CommandText = " SELECT " & Sssr & " FROM   " & LX & "明细  where 单据编号 is not null "
        If Len(LTrim(RTrim(TextBox1.Text))) <> 0 Then
            cmd.CommandText = cmd.CommandText & "  and  (单据编号  like ? or 往来单位  like ?) "
            For I = 1 To 2
                cmd.Parameters.Append(cmd.CreateParameter("p" & I, ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, "%" & TextBox1.Text & "%"))
            Next
        End If
        cmd.CommandText = cmd.CommandText & " group by " & Sssr & " order by 单据编号 desc "
        rs = cmd.Execute()
        With DataGridView1
            .Columns.Clear()
            .Rows.Clear()
            For I = 0 To rs.Fields.Count - 1
                .Columns.Add(rs.Fields(I).Name, rs.Fields(I).Name)
            Next
            If Not rs.EOF Then
                a = rs.GetRows()
                .Rows.Add(UBound(a, 2) + 1)
                For J = 0 To UBound(a, 2)
                    For I = 0 To UBound(a, 1)
                        .Rows(J).Cells(I).Value = a(I, J)
                    Next
                Next
            End If
        End With
        SQL_mk.cn.Close()
        Exit Sub
ErrorHandler:
        If SQL_mk.cn.State = 1 Then SQL_mk.cn.Close()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        XZ()
    End Sub

    Private Sub DataGridView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGridView1.DoubleClick
        XZ()
    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        Shuaxin()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
