' Tidies the item table on the active Excel sheet, which starts at row 9 above a total row. SC_H
' deletes blank rows, then XH renumbers column C and rewrites the totals and borders.
Imports Microsoft.Office.Interop

Partial Public Class A_sh9

    Sub SC_H()

        Call SQL_mk.J()

        vbt = GetObject(, "Excel.Application")

        ' Events stay off until XH finishes, so the deletions and writes below fire no sheet event
        ' handlers.
        vbt.EnableEvents = False

        With vbt.ActiveSheet
            Dim i As Integer
            Dim cell, hb As Object, mya As Integer, myb As Integer

            For i = 9 To .Range("B65300").End(3).Row() - 2 - myb '获取末尾行
                If CStr(.Cells(i, 3).Value) = "合计数量：" Then Exit For
                If .Cells(i, 4).Value = "" Then
                    mya = mya + 1 '找出未有数据的行数
                    ' At most 11 blanks can be counted by row 19, so rows 9–19 are always kept.
                    If mya > 12 Or i > 19 Then '又没有字符，又不是首行，标示需要删除的行
                        If hb Is Nothing Then
                            hb = .Rows(i)
                        Else
                            hb = vbt.Union(hb, .Rows(i))
                        End If
                    End If

                End If
            Next

            ' Rows are deleted together after the loop, so no deletion shifts rows still ahead of
            ' i.
            If Not hb Is Nothing Then
                hb.delete
            End If

            ' The last row is re-read after deletion; if it is 30, the label goes in C29 and the
            ' sums cover I9:I28.
            .Range("C" & .Range("B65300").End(3).Row() - 1) = "合计数量："

            .Range("D" & .Range("B65300").End(3).Row() - 1) = "=SUM(I9:I" & .Range("B65300").End(3).Row() - 2 & ")"
            .Range("G" & .Range("B65300").End(3).Row() - 1) = "=SUM(J9:J" & .Range("B65300").End(3).Row() - 2 & ")"

            .Range("C9:M" & .Range("B65300").End(3).Row() - 2).Borders.ColorIndex = 15
        End With
        Call SQL_mk.s()

        Call XH()
        vbt.EnableEvents = True
    End Sub

    Sub XH()
        Call SQL_mk.J()

        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            Dim i As Integer
            Dim mya As Integer, myb As Integer

            For i = 9 To .Range("B65300").End(3).Row() - 2 - myb '获取末尾行
                If CStr(.Cells(i, 3).Value) = "合计数量：" Then Exit For
                ' Row 9 gets 1, row 10 gets 2.
                .Range("C" & i).Value = i - 8
            Next

            .Range("C" & .Range("B65300").End(3).Row() - 1) = "合计数量："

            .Range("D" & .Range("B65300").End(3).Row() - 1) = "=SUM(I9:I" & .Range("B65300").End(3).Row() - 2 & ")"
            .Range("G" & .Range("B65300").End(3).Row() - 1) = "=SUM(J9:J" & .Range("B65300").End(3).Row() - 2 & ")"

            .Range("C9:M" & .Range("B65300").End(3).Row() - 2).Borders.ColorIndex = 15

        End With
        Call SQL_mk.s()
    End Sub

End Class
