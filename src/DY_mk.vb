Imports gregn6Lib
''' <summary>
''' Previews or prints one voucher through a GridppReport template. One parameterised query reads
''' every line of the voucher, header columns first and detail columns after, from the table named
''' by the first two characters of LX plus 明细. The first line's header fields become report
''' parameters, and each line becomes one detail row.
''' </summary>
Module DY_mk
    '单据打印  DH 单据编号  LX 入库单/出库单  MS 预览/打印  MB 模板路径  DYJ 打印机
    Sub TYDJ_DY(DH As String, LX As String, MS As String, MB As String, DYJ As String)
        Dim cn As New ADODB.Connection, rs As ADODB.Recordset
        Dim Rp As New GridppReport, brr As Object, i As Integer, j As Integer
        ' For LX "出库单", "#类别" becomes "出库类别".
        Dim BT() As String = Split(Replace("单据编号,单据日期,往来单位,供货人,单位地址,联系电话,订单号,#类别,#仓库,经手人,单据批注,单据状态,制单人,制单时间,审核人,审核时间", "#", Left(LX, 2)), ",")
        Dim MX() As String = Split("货物编号,货物名称,规格型号,单位,单价,数量,金额,货物分类,条码,备注", ",")
        On Error GoTo ErrorHandler
        If Not Rp.LoadFromFile(MB) Then
            MsgBox("打印模板[" & MB & "]不存在！", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        cn.Open(SQL_mk.strCn)
        rs = ML(cn, "SELECT " & Join(BT, ",") & "," & Join(MX, ",") & " FROM " & Left(LX, 2) & "明细 WHERE 单据编号=?", DH)
        If rs.EOF Then
            cn.Close()
            MsgBox("单据[" & DH & "]不存在！", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        brr = rs.GetRows()
        cn.Close()
        With Rp
            .Title = LX
            .Printer.PrinterName = DYJ
            For i = 0 To UBound(BT)
                ' Concatenating with "" turns a null header field into an empty string.
                .Parameters(BT(i)) = "" & brr(i, 0)
            Next
            For i = 0 To UBound(MX)
                .DetailGrid.Columns.Add(MX(i))
            Next
            For j = 0 To UBound(brr, 2)
                Dim R = .DetailGrid.NewRow()
                For i = 0 To UBound(MX)
                    ' Detail columns follow the 16 header columns, so detail field i is query
                    ' column 16 + i.
                    R(i) = brr(UBound(BT) + 1 + i, j)
                Next
                .DetailGrid.Rows.Add(R)
            Next
            ' Any MS other than "预览" prints.
            If MS = "预览" Then .PrintPreview(True) Else .Print(False)
        End With
        Exit Sub
ErrorHandler:
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
