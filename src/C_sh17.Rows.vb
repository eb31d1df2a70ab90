' Deletes surplus blank rows from the list on the active Excel sheet, which starts at row 9, then
' rewrites the totals row and renumbers column C. SC_H calls XH before turning Excel events back
' on, so XH's writes also run with events off.
Imports Microsoft.Office.Interop

Partial Public Class C_sh17

    Public Sub SC_H()
        SQL_mk.J()

        vbt = GetObject(, "Excel.Application")

        vbt.EnableEvents = False
        Dim i As Integer
        Dim a1, j As Object
        a1 = vbt.ActiveSheet
        Dim su As Integer, su2 As Integer
        For i = 9 To a1.Range("B65300").End(3).Row - 2 - su
            '备品名
            If CStr(a1.Cells(i, 3).Value) = "合计数量：" Then Exit For
            '数量
            If a1.Cells(i, 4).Value = "" Then
                su2 = su2 + 1
                ' Rows 9 to 19 are only 11 rows, so su2 cannot pass 12 there, and in effect only
                ' empty rows from row 20 on are gathered.
                If su2 > 12 Or i > 19 Then
                    If j Is Nothing Then
                        j = a1.Rows(i)
                    Else
                        ' Gathering the rows with Union and deleting them in one call keeps the
                        ' row numbers the loop still reads from shifting.
                        j = vbt.Union(j, a1.Rows(i))
                    End If
                End If
            End If
        Next
        If Not j Is Nothing Then
            j.delete()
        End If
        ' The totals are placed one row above the last filled cell in column B, which is looked up
        ' again after the deletion.
        a1.Range("C" & a1.Range("B65300").End(3).Row - 1) = "合计数量："
        a1.Range("D" & a1.Range("B65300").End(3).Row - 1) = "=SUM(I9:I" & a1.Range("B65300").End(3).Row - 2 & ")"
        a1.Range("G" & a1.Range("B65300").End(3).Row - 1) = "=SUM(J9:J" & a1.Range("B65300").End(3).Row - 2 & ")"
        a1.Range("C9:M" & a1.Range("B65300").End(3).Row - 2).Borders.ColorIndex = 15
        a1 = Nothing

        SQL_mk.s()

        XH()
        vbt.EnableEvents = True
    End Sub

    Public Sub XH()

        SQL_mk.J()
        vbt = GetObject(, "Excel.Application")

        Dim i As Integer
        Dim a1 As Object
        a1 = vbt.ActiveSheet
        Dim su2 As Integer
        For i = 9 To a1.Range("B65300").End(3).Row - 2 - su2
            '备品名
            If CStr(a1.Cells(i, 3).Value) = "合计数量：" Then Exit For
            ' Row 9 gets 1, row 10 gets 2, and so on up to the row holding the totals label.
            a1.Range("C" & i).Value = i - 8
        Next
        a1.Range("C" & a1.Range("B65300").End(3).Row - 1) = "合计数量："
        a1.Range("D" & a1.Range("B65300").End(3).Row - 1) = "=SUM(I9:I" & a1.Range("B65300").End(3).Row - 2 & ")"
        a1.Range("G" & a1.Range("B65300").End(3).Row - 1) = "=SUM(J9:J" & a1.Range("B65300").End(3).Row - 2 & ")"
        a1.Range("C9:M" & a1.Range("B65300").End(3).Row - 2).Borders.ColorIndex = 15
        a1 = Nothing
        SQL_mk.s()
    End Sub

End Class
