' Loads a stored outbound document, selected by number A, into the active sheet. The query is run
' through SQL_mk, whose arr holds one record per second index. The first record fills the header
' cells and the footer row. Every record then fills one detail row from row 9 down. Detail columns
' are placed by matching field names against the header captions read from D8 onward.
Imports Microsoft.Office.Interop

Partial Public Class C_sh17

    Public Sub DJ(ByVal A As String)

        vbt = GetObject(, "Excel.Application")
        Dim Z, L As Object
        Dim BGBH As String
        Dim SQL As String
        Dim nk As Integer
        ' Nothing is loaded while Sheet3!C1 is empty; Sheet1 is brought to the front instead.
        If (vbt.Sheets("Sheet3").range("C1").Value = "") Then

            vbt.Sheets("sheet1").Activate

            Exit Sub
        End If
        With vbt.ActiveSheet

            ' The header captions run from D8 to column M, ending two rows above the last filled
            ' row in column B.
            L = .Range("D8:M" & .Range("B65300").End(3).Row - 2).Value

            BGBH = ZDY_mk.HBt(L)

            ' Single quotes in A are doubled so the number stays one SQL string literal.
            SQL = SQL & " SELECT  *  FROM   出库明细  where  单据编号='" & Replace(A, "'", "''") & "'"

            If (SQL_mk.XSQL(SQL, False, Nothing) = False) Then Exit Sub
            If (TypeName(SQL_mk.arr) = "Nothing") Then Exit Sub


            ANN("<%添加%>")

            ANN(SQL_mk.arr(SQL_mk.ZSQL("单据状态"), 0))

            ' Events stay off while the cells are written, until after SQL_mk.s().
            vbt.EnableEvents = False

            SQL_mk.J()

            .range("D3").Value = SQL_mk.arr(SQL_mk.ZSQL("往来单位"), 0)
            .range("D4").Value = SQL_mk.arr(SQL_mk.ZSQL("供货人"), 0)
            .range("D5").Value = SQL_mk.arr(SQL_mk.ZSQL("单位地址"), 0)
            .range("D6").Value = SQL_mk.arr(SQL_mk.ZSQL("单据批注"), 0)

            .range("H3").Value = SQL_mk.arr(SQL_mk.ZSQL("出库类别"), 0)
            .range("H4").Value = SQL_mk.arr(SQL_mk.ZSQL("联系电话"), 0)
            .range("H5").Value = SQL_mk.arr(SQL_mk.ZSQL("订单号"), 0)

            .range("L3").Value = SQL_mk.arr(SQL_mk.ZSQL("出库仓库"), 0)
            .range("L4").Value = SQL_mk.arr(SQL_mk.ZSQL("经手人"), 0)
            .range("L5").Value = SQL_mk.arr(SQL_mk.ZSQL("单据状态"), 0)

            .range("L6").Value = SQL_mk.arr(SQL_mk.ZSQL("单据日期"), 0)

            .range("m2").Value = SQL_mk.arr(SQL_mk.ZSQL("单据编号"), 0)


            ' The footer row is the last filled row in column B, so it is looked up again on each
            ' write.
            .Range("D" & .Range("B65300").End(3).Row).Value = SQL_mk.arr(SQL_mk.ZSQL("制单人"), 0)


            .Range("F" & .Range("B65300").End(3).Row).Value = SQL_mk.arr(SQL_mk.ZSQL("制单时间"), 0)

            .Range("K" & .Range("B65300").End(3).Row).Value = SQL_mk.arr(SQL_mk.ZSQL("审核人"), 0)

            .Range("M" & .Range("B65300").End(3).Row).Value = SQL_mk.arr(SQL_mk.ZSQL("审核时间"), 0)

            For nk = 0 To UBound(SQL_mk.arr, 2)

                ' A row is inserted when the detail row reaches two rows above the footer, pushing
                ' the footer down. For a footer at row 20, nk = 9 writes row 18, so row 19 is
                ' inserted and the footer moves to 21.
                If (nk + 9 = .Range("B65300").End(3).Row - 2) Then .Rows(nk + 9 + 1).Insert

                ' The column is the Zbt position in BGBH plus 3, matching the header block that
                ' begins at column D.
                .Cells(nk + 9, ZDY_mk.Zbt("货物编号", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("货物编号"), nk)

                .Cells(nk + 9, ZDY_mk.Zbt("货物名称", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("货物名称"), nk)

                .Cells(nk + 9, ZDY_mk.Zbt("规格型号", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("规格型号"), nk)

                .Cells(nk + 9, ZDY_mk.Zbt("单位", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("单位"), nk)

                .Cells(nk + 9, ZDY_mk.Zbt("单价", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("单价"), nk)

                .Cells(nk + 9, ZDY_mk.Zbt("数量", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("数量"), nk)

                .Cells(nk + 9, ZDY_mk.Zbt("金额", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("金额"), nk)


                .Cells(nk + 9, ZDY_mk.Zbt("货物分类", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("货物分类"), nk)

                .Cells(nk + 9, ZDY_mk.Zbt("条码", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("条码"), nk)

                .Cells(nk + 9, ZDY_mk.Zbt("备注", BGBH) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("备注"), nk)

            Next

            SQL_mk.s()

            vbt.EnableEvents = True

            Call XH()


        End With
    End Sub
End Class
