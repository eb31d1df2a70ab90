' Staff-picker dialog: DX opens a fresh modal copy, and the caller reads the chosen row back
' through the shared ZDY_mk.shDx string. Shuaxin runs a name query through SQL_mk.XSQL, builds
' grid columns from the header row in SQL_mk.brr, then fills the rows from SQL_mk.arr. XZ writes
' "ID|姓名" for the current row into shDx and closes, so DX returns it.
Imports System.Windows.Forms
Imports ADODB

Public Class A_职员信息

    Private Sub A_zyxuanze_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' DoubleBuffered is non-public on DataGridView, so reflection sets it to cut flicker when
        ' the grid refills on each keystroke.
        Dim dgvType As Type = DataGridView1.GetType()
        Dim pi As System.Reflection.PropertyInfo = dgvType.GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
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

    Function DX()
        On Error Resume Next
        Dim mk = New A_职员信息
        mk.ShowDialog()
        ' shDx is not cleared first, so closing without a choice returns whatever shDx already
        ' held.
        Return ZDY_mk.shDx
    End Function

    Private Sub CommandButton2_Click() '关闭
        Me.Close()
    End Sub

    Sub XZ() '确定
        On Error Resume Next
        If DataGridView1.Rows.Count = 0 Then
            MsgBox("无操作信息！", vbExclamation)
            Exit Sub
        End If
        Dim a As Int32 = DataGridView1.CurrentCell.RowIndex
        ' An ID of 7 with name X stores "7|X".
        ZDY_mk.shDx = DataGridView1.Rows(a).Cells("ID").Value & "|" & DataGridView1.Rows(a).Cells("姓名").Value
        Me.Close()
    End Sub

    Private Sub TextBox1_Change()
        Shuaxin()
    End Sub

    Private Sub UserForm_Initialize()
        Shuaxin()
    End Sub

    Sub Shuaxin()
        Dim Sssr As String, I, J As Int64, sTJssr As String
        ' Text that is only spaces adds no name filter.
        If Len(LTrim(RTrim(TextBox1.Text))) <> 0 Then
            ' Doubling single quotes keeps an apostrophe inside the LIKE literal: typing O'N gives
            ' like '%O''N%'.
            sTJssr = sTJssr & "  and  姓名  like '%" & Replace(TextBox1.Text, "'", "''") & "%' "
        End If
        ' ID>0 gives a base WHERE clause so the optional filter can be appended with "and".
        Sssr = Sssr & " SELECT  ID, 姓名  FROM   职员信息  where ID>0 " & sTJssr

        If SQL_mk.XSQL(Sssr, False, Nothing) = False Then Exit Sub
        With DataGridView1
            ' Columns are rebuilt on every refresh from the header names in brr.
            .Columns.Clear()
            .Rows.Clear()

            For I = 0 To UBound(SQL_mk.brr, 2)
                .Columns.Add(SQL_mk.brr(0, I), SQL_mk.brr(0, I))
            Next
            ' ID stays in a hidden column so XZ can still read it.
            .Columns("ID").Visible = False

            If TypeName(SQL_mk.arr) = "Nothing" Then Exit Sub
            ' Bounds are zero-based, so an upper bound of 2 adds 3 rows.
            .Rows.Add(UBound(SQL_mk.arr, 2) + 1)
            For J = 0 To UBound(SQL_mk.arr, 2)
                .Rows(J).Cells("ID").Value = SQL_mk.arr(SQL_mk.ZSQL("ID"), J)
                .Rows(J).Cells("姓名").Value = SQL_mk.arr(SQL_mk.ZSQL("姓名"), J)
            Next
        End With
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
