'选择窗口: 业务仓库、出入类别、货物信息、出入库单据共用 (模糊搜索、列表、确定/关闭); 各窗口给出查询与结果列
Public Class A_选择
    ''' <summary>
    ''' SQL must end in a WHERE clause, because TJ appends "and (...)" to it; HZ is appended last.
    ''' </summary>
    Protected SQL As String, HZ As String = ""   '查询 (where 之后可接条件) 与其后的 group/order
    Protected CX() As String = {}                 '模糊搜索匹配的字段
    Protected GL As String = "", GX() As String = {}  '调用方给的过滤值与其字段
    Protected JG() As String = {}                 '结果字段, 多个以 | 连接

    Private Sub A_xz_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' DoubleBuffered is not public on DataGridView, so it is set through reflection.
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

    '模态显示, 返回所选 (关闭则为 "")
    Protected Function Xuan() As String
        On Error Resume Next
        ZDY_mk.shDx = ""
        ShowDialog()
        Return ZDY_mk.shDx
    End Function

    Sub XZ() '确定
        On Error Resume Next
        If DataGridView1.Rows.Count = 0 Then
            MsgBox("无操作信息！", vbExclamation)
            Exit Sub
        End If
        ' The JG fields of the current row are joined. For example, JG {"ID","仓库名称"} with values 3
        ' and A gives "|3|A", and Mid from position 2 leaves "3|A".
        Dim R As DataGridViewRow = DataGridView1.Rows(DataGridView1.CurrentCell.RowIndex), c As String, v As String = ""
        For Each c In JG
            v = v & "|" & R.Cells(c).Value
        Next
        ZDY_mk.shDx = Mid(v, 2)
        Me.Close()
    End Sub

    '条件: 值 v 模糊匹配字段 c 之一
    Private Sub TJ(cmd As ADODB.Command, v As String, c() As String)
        ' A blank or spaces-only value adds no condition and no parameters.
        If Len(LTrim(RTrim(v))) = 0 Then Exit Sub
        ' For c {"a","b"} this appends " and (a like ? or b like ?)". It then adds one "%v%"
        ' parameter per field, in the same order as the placeholders.
        cmd.CommandText = cmd.CommandText & "  and  (" & Join(c, " like ? or ") & " like ?) "
        For Each k In c
            cmd.Parameters.Append(cmd.CreateParameter(k, ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, "%" & v & "%"))
        Next
    End Sub

    Sub Shuaxin()
        Dim I, J As Integer, rs As ADODB.Recordset, cmd As New ADODB.Command, a As Object
        On Error GoTo ErrorHandler
        ' The shared SQL_mk.cn is opened here and closed on both the normal and the error path, so
        ' each refresh starts from a closed connection.
        SQL_mk.cn.Open(SQL_mk.strCn)
        cmd.ActiveConnection = SQL_mk.cn
        cmd.CommandText = SQL
        ' The caller's filter comes before the search text, so the parameters follow the order of
        ' the clauses.
        TJ(cmd, GL, GX)
        TJ(cmd, TextBox1.Text, CX)
        cmd.CommandText = cmd.CommandText & HZ
        rs = cmd.Execute()
        With DataGridView1
            ' Columns are rebuilt from the recordset on every refresh.
            .Columns.Clear()
            .Rows.Clear()
            For I = 0 To rs.Fields.Count - 1
                .Columns.Add(rs.Fields(I).Name, rs.Fields(I).Name)
            Next
            ' The ID column stays in the grid, only hidden, so XZ can still read it.
            If .Columns.Contains("ID") Then .Columns("ID").Visible = False
            If Not rs.EOF Then
                ' GetRows returns a fields-by-rows array, so UBound(a, 2) + 1 is the row count.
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
        If SQL_mk.cn.State = ADODB.ObjectStateEnum.adStateOpen Then SQL_mk.cn.Close()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        XZ()
    End Sub

    Private Sub DataGridView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGridView1.DoubleClick
        XZ()
    End Sub

    ''' <summary>
    ''' Every keystroke in the search box runs the query again.
    ''' </summary>
    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged
        Shuaxin()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
