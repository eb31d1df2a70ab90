''' <summary>
''' Refreshes a stock report on the active sheet when CZ gets "&lt;%刷新%&gt;"; any other value does
''' nothing. Approved inbound quantities add and approved outbound ones subtract per goods code. The
''' totals join onto every goods record with an alarm status, and the rows are written from D6 under
''' headers in row 5, through the connection cn.
''' </summary>
<ComClass(C_sh20.ClassId, C_sh20.InterfaceId, C_sh20.EventsId)> _
Public Class C_sh20
    Public Const ClassId As String = "2e3687e8-7b53-428f-b357-7d29e62da1bf"
    Public Const InterfaceId As String = "ad8659a1-9bba-4291-9956-121654bbf415"
    Public Const EventsId As String = "f1d665f1-d953-493c-a2a0-6475ab512757"
    Dim vbt

    Public Sub New()
        MyBase.New()
    End Sub

    ' "<%刷新%>" lists every good with its current stock and 库存报警 (rule of A_sh2.XTtx), B18 filtering 库存报警.
    Sub CZ(ByVal A As String)
        Dim S1$, S2$, FS$, i%, n%
        vbt = GetObject(, "Excel.Application")
        ' An empty Sheet3!C1 skips the report and activates sheet1.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        End If
        Select Case A
            Case ("<%刷新%>")
                With vbt.ActiveSheet
                    If .range("B18").Value <> "" Then FS = " where 库存报警 like ? "
                    S1 = " SELECT 货物编号,sum(数量) as 当前库存, sum(金额) as 库存金额 FROM 入库明细 where 单据状态='已审核' GROUP BY 货物编号"
                    ' Outbound sums are negated so that the outer sum nets them: 100 in and 30 out
                    ' give 当前库存 70.
                    S1 = S1 & " Union ALL SELECT 货物编号,sum(-数量), sum(-金额) FROM 出库明细 where 单据状态='已审核' GROUP BY 货物编号"
                    S2 = " SELECT null as ' ',货物编号,货物名称,规格型号,单位,货物分类,最低库存,最高库存,当前库存,库存金额,库存报警 FROM ("
                    S2 = S2 & " SELECT HW.货物编号,HW.货物名称,HW.规格型号,HW.单位,HW.货物分类,HW.最低库存,HW.最高库存,sum(当前库存) as 当前库存,sum(库存金额) as 库存金额"
                    ' Stock equal to a positive limit gets null: with minimum 10, maximum 50 and
                    ' stock 10, no branch matches.
                    S2 = S2 & " ,IIf((sum(当前库存) < 最高库存 AND sum(当前库存) > 最低库存) OR (最高库存 = 0 AND 最低库存 = 0), '正常', IIF(sum(当前库存) > 最高库存 AND 最高库存 > 0, '过高', IIF(sum(当前库存) < 最低库存 AND 最低库存 > 0, '过低', null))) AS 库存报警"
                    S2 = S2 & " FROM 货物信息 HW LEFT JOIN (" & S1 & ") A ON HW.货物编号 = A.货物编号"
                    S2 = S2 & " GROUP BY HW.货物编号,HW.货物名称,HW.规格型号,HW.单位,HW.货物分类,HW.最低库存,HW.最高库存) F " & FS & " order by 货物编号"
                    J()
                    .Range("D6:N" & .UsedRange.Rows.count + 7).Delete()
                    On Error GoTo ErrorHandler
                    cn.Open(strCn)
                    rs = If(FS = "", ML(cn, S2), ML(cn, S2, "%" & .range("B18").Value & "%"))
                    ' The eleven selected columns fill the headers from D5 to N5.
                    For i = 0 To rs.Fields.Count - 1
                        .Cells(5, i + 4) = rs.Fields(i).Name
                    Next
                    If Not rs.BOF Then
                        ' GetRows is used only to count here, and it leaves the recordset at its
                        ' end, so MoveFirst is needed before CopyFromRecordset; n stays 0 when
                        ' there are no rows.
                        n = UBound(rs.GetRows(), 2) + 1
                        rs.MoveFirst()
                        .range("D6").CopyFromRecordset(rs)
                    End If
                    cn.Close()
                    With .Range("D5:N" & .Range("E65000").End(3).Row + 1)
                        .Borders.LineStyle = 1
                        .HorizontalAlignment = 3
                        .RowHeight = 20
                        .Borders.ColorIndex = 15
                    End With
                    .Range("A3") = "共查询到" & n & "条记录。"
                    s()
                    .Range("F6").Select()
                End With
        End Select
        Exit Sub
ErrorHandler:
        ' The connection is closed only when it is open, because the error may come before Open or
        ' after Close.
        If cn.State = ADODB.ObjectStateEnum.adStateOpen Then cn.Close()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Class
