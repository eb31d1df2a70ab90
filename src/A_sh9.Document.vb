' Loads one stored receipt's records from the 入库明细 table into the active sheet of a running Excel
' instance. DJ queries the rows matching the given 单据编号 and writes the header fields into fixed
' cells. It writes the footer fields into the last used row of column B. It then writes each
' result row as a line item from row 9 down, with Excel events switched off during the writes.
Partial Public Class A_sh9
    Public Sub DJ(ByVal A As String)
        vbt = GetObject(, "Excel.Application")
        Dim J
        ' When Sheet3 C1 is empty, nothing is loaded and sheet1 is activated instead.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        End If

        Dim JMP
        JMP = vbt.ActiveSheet
        ' Takes D8 through column M, ending two rows above the last filled cell in column B
        ' (End(3) is xlUp). HBt turns it into BT, which Zbt later uses to place each field's
        ' column.
        J = JMP.Range("D8:M" & JMP.Range("B65300").End(3).Row - 2).Value
        Dim BT As String
        BT = ZDY_mk.HBt(J)
        JMP = Nothing
        Dim G
        G = vbt.ActiveSheet
        Dim SQLmp As String
        ' Doubling single quotes keeps the document number inside the SQL string literal.
        SQLmp = SQLmp & " SELECT  *  FROM   入库明细  where  单据编号='" & Replace(A, "'", "''") & "'"
        If SQL_mk.XSQL(SQLmp, False, Nothing) = False Then Exit Sub
        If TypeName(SQL_mk.arr) = "Nothing" Then Exit Sub
        ANN("<%添加%>")
        ANN(SQL_mk.arr(SQL_mk.ZSQL("单据状态"), 0))
        vbt.EnableEvents = False
        SQL_mk.J()
        G.range("D3").Value = SQL_mk.arr(SQL_mk.ZSQL("往来单位"), 0)
        G.range("D4").Value = SQL_mk.arr(SQL_mk.ZSQL("供货人"), 0)
        G.range("D5").Value = SQL_mk.arr(SQL_mk.ZSQL("单位地址"), 0)
        G.range("D6").Value = SQL_mk.arr(SQL_mk.ZSQL("单据批注"), 0)
        G.range("H3").Value = SQL_mk.arr(SQL_mk.ZSQL("入库类别"), 0)
        G.range("H4").Value = SQL_mk.arr(SQL_mk.ZSQL("联系电话"), 0)
        G.range("H5").Value = SQL_mk.arr(SQL_mk.ZSQL("订单号"), 0)
        G.range("L3").Value = SQL_mk.arr(SQL_mk.ZSQL("入库仓库"), 0)
        G.range("L4").Value = SQL_mk.arr(SQL_mk.ZSQL("经手人"), 0)
        G.range("L5").Value = SQL_mk.arr(SQL_mk.ZSQL("单据状态"), 0)
        G.range("L6").Value = SQL_mk.arr(SQL_mk.ZSQL("单据日期"), 0)
        G.range("m2").Value = SQL_mk.arr(SQL_mk.ZSQL("单据编号"), 0)


        ' The footer row is the last filled row in column B.
        G.Range("D" & G.Range("B65300").End(3).Row).Value = SQL_mk.arr(SQL_mk.ZSQL("制单人"), 0)
        G.Range("F" & G.Range("B65300").End(3).Row).Value = SQL_mk.arr(SQL_mk.ZSQL("制单时间"), 0)
        G.Range("K" & G.Range("B65300").End(3).Row).Value = SQL_mk.arr(SQL_mk.ZSQL("审核人"), 0)
        G.Range("M" & G.Range("B65300").End(3).Row).Value = SQL_mk.arr(SQL_mk.ZSQL("审核时间"), 0)

        Dim I As Integer
        ' arr is indexed field-then-row, so its second dimension counts result rows.
        For I = 0 To UBound(SQL_mk.arr, 2)
            ' Example: with the footer at row 14, item I=3 lands on row 12, so a row is inserted
            ' at 13. This pushes the footer down and leaves space for later items.
            If I + 9 = G.Range("B65300").End(3).Row - 2 Then
                G.Rows(I + 9 + 1).Insert()
            End If

            G.Cells(I + 9, ZDY_mk.Zbt("货物编号", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("货物编号"), I)
            G.Cells(I + 9, ZDY_mk.Zbt("货物名称", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("货物名称"), I)
            G.Cells(I + 9, ZDY_mk.Zbt("规格型号", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("规格型号"), I)
            G.Cells(I + 9, ZDY_mk.Zbt("单位", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("单位"), I)
            G.Cells(I + 9, ZDY_mk.Zbt("单价", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("单价"), I)
            G.Cells(I + 9, ZDY_mk.Zbt("数量", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("数量"), I)
            G.Cells(I + 9, ZDY_mk.Zbt("金额", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("金额"), I)
            G.Cells(I + 9, ZDY_mk.Zbt("货物分类", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("货物分类"), I)
            G.Cells(I + 9, ZDY_mk.Zbt("条码", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("条码"), I)
            G.Cells(I + 9, ZDY_mk.Zbt("备注", BT) + 3).Value = SQL_mk.arr(SQL_mk.ZSQL("备注"), I)
        Next
        SQL_mk.s()
        ' Events are restored here; the early exits above happen before they were disabled.
        vbt.EnableEvents = True
        XH()
        G = Nothing
    End Sub


End Class
