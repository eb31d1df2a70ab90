''' <summary>
''' Lets the user pick a trading partner from the supplier table (供货单位), the shipping table (出货单位),
''' or both, and hands the choice back to the caller. DX opens a fresh copy of the form modally and
''' returns shDx once the dialog closes. Shuaxin rebuilds the grid whenever the radio buttons or the
''' name filter change. XZ writes the chosen row to shDx as "ID|类型" and closes the form.
''' </summary>
Public Class A_往来单位
   
    Private Sub A_ckxuanze_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '设置DataGridView双缓冲属性DoubleBuffered为True,防止闪屏
        Dim dgvType As Type = DataGridView1.GetType()
        ' DoubleBuffered is a protected property, so it can only be reached through reflection
        ' with the NonPublic flag.
        Dim pi As System.Reflection.PropertyInfo = dgvType.GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        pi.SetValue(DataGridView1, True, Nothing)
        With DataGridView1
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AlternatingRowsDefaultCellStyle.BackColor = Color.Azure
            .RowTemplate.Height = 25                   '设置行的高度为25
            .ReadOnly = True                            '设置DataGridView不可编辑
            .AllowUserToAddRows = False                 '不允许用户手动添加行.

        End With
        ' The first fill uses whichever radio button the designer left checked.
        Call Shuaxin()
    End Sub

    Private Sub 关闭_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose() '这里释放窗体所有资源（包括控件）
    End Sub
    ''' <summary>
    ''' If the dialog is closed without XZ running, DX returns whatever shDx held beforehand.
    ''' </summary>
    Public Function DX()
        On Error Resume Next
        Dim f1 As New A_往来单位()
        f1.ShowDialog()
        DX = shDx
    End Function

    '关闭窗体
    Private Sub CommandButton2_Click()
        Me.Close()
    End Sub
    '确定选择
    Public Sub XZ()
        On Error Resume Next
        ' With no rows there is nothing to pick, so shDx is left unchanged.
        If Me.DataGridView1.Rows.Count = 0 Then
            MsgBox("无操作信息！", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Dim ji As Integer
        ' If CurrentCell is Nothing, On Error Resume Next skips this line, so ji stays 0 and row 0
        ' is taken.
        ji = DataGridView1.CurrentCell.RowIndex
        ' The result pairs the ID with the source tag, e.g. "12|供货". The tag tells the caller
        ' which table the ID belongs to.
        shDx = DataGridView1.Rows(ji).Cells("ID").Value & "|" & DataGridView1.Rows(ji).Cells("类型").Value
        Me.Close() '关闭窗体

    End Sub

    Private Sub TextBox1_Change()
        Call Shuaxin()
    End Sub

    Private Sub UserForm_Initialize()
        Call Shuaxin()
    End Sub

    Public Sub Shuaxin()  'DataGridView中显示更新记录
        Dim z1 As String
        Dim R, c As Integer
        Dim ZHI3 As String

        ' The filter is only added when the trimmed text is non-empty. Single quotes are doubled,
        ' so O'Neil becomes O''Neil inside the LIKE literal.
        If Len(LTrim(RTrim(TextBox1.Text))) <> 0 Then
            ZHI3 = ZHI3 & "  and  往来单位  like '%" & Replace(TextBox1.Text, "'", "''") & "%' "
        End If
        '*************************************************************************************************************
        If RadioButton1.Checked = True Then
            ' In the "both" mode, a UNION ALL stacks the two tables and tags each row as '供货' or
            ' '出货', so equal IDs from different tables stay distinguishable.
            z1 = z1 & "SELECT ID, 类型,往来单位,联系人,联系电话,单位地址 FROM ( "
            z1 = z1 & " SELECT  ID, '供货' as 类型,供货单位 as 往来单位,联系人,联系电话,单位地址  FROM   供货单位  "
            z1 = z1 & " union all "
            z1 = z1 & " SELECT  ID, '出货' as 类型,出货单位 as 往来单位 ,联系人,联系电话,单位地址  FROM   出货单位  "
            z1 = z1 & "  ) A where ID>0 " & ZHI3
        End If

        '*************************************************************************************************************
        If RadioButton2.Checked = True Then
            z1 = z1 & "SELECT ID, 类型,往来单位,联系人,联系电话,单位地址  FROM ( "
            z1 = z1 & " SELECT  ID, '供货' as 类型,供货单位 as 往来单位,联系人,联系电话,单位地址  FROM   供货单位  "

            z1 = z1 & "  ) A where ID>0 " & ZHI3
        End If
        '*************************************************************************************************************
        If RadioButton3.Checked = True Then
            z1 = z1 & "SELECT ID, 类型,往来单位,联系人,联系电话,单位地址 FROM ( "
            z1 = z1 & " SELECT  ID, '出货' as 类型,出货单位 as 往来单位 ,联系人,联系电话,单位地址  FROM   出货单位  "

            z1 = z1 & "  ) A where ID>0 " & ZHI3
        End If
        '*************************************************************************************************************
        If XSQL(z1, False, Nothing) = False Then Exit Sub
        With DataGridView1
            .Rows.Clear()
            .Columns.Clear()
            ' Columns are recreated from row 0 of brr, which the code reads as column names.
            For c = 0 To UBound(brr, 2)
                .Columns.Add(brr(0, c), brr(0, c))
            Next c
            ' ID is hidden but kept in the grid, because XZ reads it by name.
            .Columns("ID").Visible = 0
            If TypeName(arr) = "Nothing" Then

                Exit Sub

            End If
            ' arr is indexed column first, then row. If UBound(arr, 2) is 4, five rows are added.
            .Rows.Add(UBound(arr, 2) + 1)
            For R = 0 To UBound(arr, 2) ' 记录大循环R=每一行记录 C列号
                For c = 0 To UBound(brr, 2)
                    .Rows(R).Cells(c).Value = arr(c, R)
                Next c
            Next R
        End With
 
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Call XZ()
    End Sub

    Private Sub DataGridView1_DoubleClick(sender As Object, e As EventArgs) Handles DataGridView1.DoubleClick
        Call XZ()
    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        Call Shuaxin()
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Call CommandButton2_Click()
    End Sub

    ''' <summary>
    ''' CheckedChanged fires on both the button losing its check and the one gaining it, so a switch
    ''' refreshes twice.
    ''' </summary>
    Private Sub RadioButton2_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton2.CheckedChanged
        Call Shuaxin()
    End Sub

    Private Sub RadioButton1_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton1.CheckedChanged
        Call Shuaxin()
    End Sub

    Private Sub RadioButton3_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton3.CheckedChanged
        Call Shuaxin()
    End Sub
End Class
