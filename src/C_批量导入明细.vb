''' <summary>
''' A form that lists the rows of a two-dimensional array in a grid with a tick column, lets the
''' user tick rows one at a time or all at once, and writes each ticked row into the active sheet of
''' a running Excel instance. DX must run first, because it builds the columns, fills the rows and
''' stores the form name in shname. Button1_Click walks the ticked rows, picks a sheet row, and
''' writes the code, the price and the quantity scaled by NumericUpDown1. It then calls Dxuanru,
''' which uses shname to pick a lookup and fills in the remaining cells from it. Excel events stay
''' off while the cells are written and are turned back on at the end or on an early exit.
''' </summary>
Public Class C_批量导入明细
    Dim CTCSH As Boolean
    Dim shname As String
    Dim Shhs As String
    ''' <summary>
    ''' Late-bound Excel.Application that GetObject returns, shared by Button1_Click and Dxuanru.
    ''' </summary>
    Private vbt
    Dim DJHS As Integer

    ''' <summary>
    ''' The grid is set ReadOnly in DX, so a tick cell does not toggle itself; this handler flips
    ''' the value and colours the row to match.
    ''' </summary>
    Private Sub XIA_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick


        If e.RowIndex >= 0 And DataGridView1.Columns(e.ColumnIndex).HeaderText = "勾选" Then
            With DataGridView1

                ' A new row's empty value compares as not True, so the first click on it ticks the
                ' box.
                If .Rows(e.RowIndex).Cells(e.ColumnIndex).Value = True Then
                    .Rows(e.RowIndex).Cells(e.ColumnIndex).Value = False
                    .Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.White

                Else
                    .Rows(e.RowIndex).Cells(e.ColumnIndex).Value = True
                    .Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.Pink


                End If
            End With
        End If

    End Sub
    ''' <summary>
    ''' arr_1 is indexed from 1 in both dimensions, with columns 1 to 6 holding code, name, spec,
    ''' unit, price and quantity. For example, with UBound 3 and a DBNull code in row 2, the grid
    ''' gets 2 rows.
    ''' </summary>
    Public Sub DX(arr_1 As Object, form_name As String)   '导入的内容，导入的窗体
        Dim dgv = Me.DataGridView1

        Dim dgvType As Type = DataGridView1.GetType

        ' DoubleBuffered is not public on DataGridView, so reflection is used to set it and cut
        ' flicker when many rows are drawn.
        Dim pi As Reflection.PropertyInfo = dgvType.GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

        pi.SetValue(DataGridView1, True, Nothing)


        With dgv

            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AlternatingRowsDefaultCellStyle.BackColor = Color.Azure
            .RowTemplate.Height = 25
            .ReadOnly = True
            .AllowUserToAddRows = False 'true可以再加一行信息  FALSE
            Dim DS4 As New DataGridViewCheckBoxColumn
            With DS4
                .FlatStyle = FlatStyle.Standard
                .Name = "com1"
                .HeaderText = "勾选"
                .Width = 50
            End With
            ' The column is named com1, while other handlers ask for "COM1"; DataGridView
            ' column-name lookup ignores case, so both find it.
            .Columns.Insert(0, DS4)
            .Columns.Add("货物编号", "货物编号")
            .Columns.Add("货物名称", "货物名称")
            .Columns.Add("规格型号", "规格型号")
            .Columns.Add("单位", "单位")
            .Columns.Add("单价", "单价")
            .Columns.Add("数量", "数量")
            .DefaultCellStyle.WrapMode = DataGridViewTriState.True
        End With

        ' Dxuanru switches on this value, and only "出库单" or "入库单" lead it to write anything.
        shname = form_name
        dgv.Rows.Clear()
        For I As Single = 1 To UBound(arr_1)
            If IsDBNull(arr_1(I, 1)) = False Then
                Dim STRX As Integer = dgv.Rows.Add
                dgv.Rows(STRX).Cells("货物编号").Value = arr_1(I, 1)
                dgv.Rows(STRX).Cells("货物名称").Value = arr_1(I, 2)
                dgv.Rows(STRX).Cells("规格型号").Value = arr_1(I, 3)
                dgv.Rows(STRX).Cells("单位").Value = arr_1(I, 4)
                dgv.Rows(STRX).Cells("单价").Value = arr_1(I, 5)
                dgv.Rows(STRX).Cells("数量").Value = arr_1(I, 6)
            End If
        Next
    End Sub
    Private Sub CommandButton2_Click()
        Me.Close()
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        ' With errors resumed, a missing Excel instance or a failed cell write does not stop the
        ' loop; the statement simply has no effect.
        On Error Resume Next
        If DataGridView1.Rows.Count = 0 Then
            MsgBox("无操作信息！", vbExclamation)
            Exit Sub
        End If
        vbt = GetObject(, "Excel.Application")
        vbt.EnableEvents = False
        Dim BThs As Integer = DataGridView1.CurrentCell.RowIndex
        With DataGridView1
            For BCX = 0 To .Rows.Count - 1
                ' EditedFormattedValue reads the tick as shown, including an edit not yet
                ' committed.
                If .Rows(BCX).Cells("COM1").EditedFormattedValue = True Then
                    Dim shengys As String = .Rows(BCX).Cells("货物编号").Value
                    With vbt.ActiveSheet
                        J()
                        ' Worked example: if End(3) from B65300 reaches row 30, the lookup starts
                        ' at E28; if End(3) from there lands on row 20, Shhs becomes 21.
                        Shhs = .range("E" & (.Range("B65300").End(3).Row - 2)).end(3).row + 1

                        If IsNothing(Shhs) Then
                            Shhs = 9
                        End If
                        ' When the target equals the row two above column B's end, a sheet row is
                        ' inserted below it, so later rows move down and leave room for the next
                        ' pass.
                        If Shhs = .Range("B65300").End(3).Row - 2 Then
                            .Rows(Shhs + 1).Insert()
                        End If

                        .Cells(Shhs, "D").Value = DataGridView1.Rows(BCX).Cells("货物编号").Value
                        .Cells(Shhs, "H").Value = DataGridView1.Rows(BCX).Cells("单价").Value
                        ' For example, 数量 4 and NumericUpDown1 at 3 give I = 12, and with 单价 2.5
                        ' that makes J = 30.
                        .Cells(Shhs, "I").Value = DataGridView1.Rows(BCX).Cells("数量").Value * NumericUpDown1.Value
                        .Cells(Shhs, "J").Value = Val(.Cells(Shhs, "H").Value) * Val(.Cells(Shhs, "I").Value)

                        If shengys <> "" Then
                            ' A False result stops the whole loop, so later ticked rows are not
                            ' written; an empty code skips the lookup but still writes the row.
                            If Dxuanru(shengys, Val(DataGridView1.Rows(BCX).Cells("数量").Value), Shhs) = False Then
                                s()
                                vbt.EnableEvents = True
                                Exit Sub
                            End If
                        End If
                        .Cells(Shhs, "D").Select()
                        s()
                    End With
                End If

            Next
        End With
        vbt.EnableEvents = True

    End Sub

    ''' <summary>
    ''' Looks up ID in 货物信息, doubling single quotes so the code stays inside the string literal. It
    ''' fills columns E to L of sheet row Shhs and returns True once a record is used; a failed
    ''' query returns False.
    ''' </summary>
    Public Function Dxuanru(ID As String, SL As Single, Shhs As Integer) As Boolean
        On Error Resume Next

        vbt = GetObject(, "Excel.Application")

        Dim Strsql As String
        Dim i As Long
        With vbt.ActivesHEET()
            Select Case shname
                Case "出库单"
                    Strsql = " SELECT  *     FROM   货物信息  where   货物编号='" & Replace(ID, "'", "''") & "'"
                    If XSQL(Strsql, False, Nothing) = False Then
                        Return Nothing
                    Else
                        J()

                        For i = 0 To UBound(arr, 2)

                            ' The jump after the first pass means only the first returned record
                            ' is written.
                            ID = arr(ZSQL("货物编号"), 0)

                            .Cells(Shhs, "E").Value = arr(ZSQL("货物名称"), i)
                            .Cells(Shhs, "F").Value = arr(ZSQL("规格型号"), i)
                            .Cells(Shhs, "G").Value = arr(ZSQL("单位"), i)

                            .Cells(Shhs, "K").Value = arr(ZSQL("货物分类"), i)
                            .Cells(Shhs, "L") = arr(ZSQL("条码"), i)

                            If Val(.Cells(Shhs, "H").Value) = 0 Then
                                .Cells(Shhs, "H").Value = arr(ZSQL("出库价"), i)
                                .Cells(Shhs, "I").Value = SL * Convert.ToSingle(Me.NumericUpDown1.Value)
                                .Cells(Shhs, "J").Value = Val(.Cells(Shhs, "I").Value) * Val(.Cells(Shhs, "H").Value)

                            End If
                            Dxuanru = True
                            GoTo 1


                        Next i
1:
                        s()
                        Dim K = New C_sh17
                        K.XH()
                    End If

                ' Same as the branch above, except that D is overwritten with the stored code and
                ' the price comes from 入库价.
                Case "入库单"
                    Strsql = " SELECT  *     FROM   货物信息  where   货物编号='" & Replace(ID, "'", "''") & "'"
                    If XSQL(Strsql, False, Nothing) = False Then
                        Return Nothing
                    Else
                        J()
                        For i = 0 To UBound(arr, 2)

                            ID = arr(ZSQL("货物编号"), 0)

                            .Cells(Shhs, "D").Value = arr(ZSQL("货物编号"), i)
                            .Cells(Shhs, "E").Value = arr(ZSQL("货物名称"), i)
                            .Cells(Shhs, "F").Value = arr(ZSQL("规格型号"), i)
                            .Cells(Shhs, "G").Value = arr(ZSQL("单位"), i)
                            .Cells(Shhs, "K").Value = arr(ZSQL("货物分类"), i)
                            .Cells(Shhs, "L") = arr(ZSQL("条码"), i)

                            If Val(.Cells(Shhs, "H").Value) = 0 Then
                                .Cells(Shhs, "H").Value = arr(ZSQL("入库价"), i)
                                .Cells(Shhs, "I").Value = SL * Convert.ToSingle(Me.NumericUpDown1.Value)
                                .Cells(Shhs, "J").Value = Val(.Cells(Shhs, "I").Value) * Val(.Cells(Shhs, "H").Value)

                            End If
                            Dxuanru = True
                            GoTo 2


                        Next i
2:
                        s()
                        Dim K = New A_sh9
                        K.XH()

                    End If
            End Select
        End With

    End Function


    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' The form is disposed on close, so a new instance is needed to open it again.
    ''' </summary>
    Private Sub 关闭_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Sets every row's tick and colour at once, using the same pink and white scheme as the
    ''' single-cell handler so the two stay consistent.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBox1.CheckedChanged
        With DataGridView1
            If CheckBox1.Checked Then

                For i = 0 To .Rows.Count - 1

                    .Rows(i).Cells("COM1").Value = True
                    .Rows(i).DefaultCellStyle.BackColor = Color.Pink
                Next

            Else

                For i = 0 To .Rows.Count - 1

                    .Rows(i).Cells("COM1").Value = False
                    .Rows(i).DefaultCellStyle.BackColor = Color.White

                Next

            End If
        End With
    End Sub


End Class
