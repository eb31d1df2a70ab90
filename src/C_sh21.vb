''' <summary>
''' Builds and runs an inventory ledger report for the active Excel sheet. CZ receives an action
''' token, reads date and text filters from column B, assembles a SQL query over audited inbound and
''' outbound detail rows, then writes the result from D5 downward and formats it. The refresh action
''' stores the final query in DCSQL, and export reads that field, so export reflects the last
''' refresh done on the same instance. The query action just runs refresh and then confirms. The
''' class is exposed to COM, and every CZ call re-attaches to the running Excel instance.
''' </summary>
<ComClass(C_sh21.ClassId, C_sh21.InterfaceId, C_sh21.EventsId)> _
Public Class C_sh21
    ''' <summary>
    ''' These three GUID constants feed the ComClass attribute above, so COM clients see fixed
    ''' class, interface and event identities.
    ''' </summary>
    Public Const ClassId As String = "e8c769b7-d885-4b92-b597-07e9226701ee"
    Public Const InterfaceId As String = "413b7a29-781c-403e-aec0-52a7d43f1f24"
    Public Const EventsId As String = "f77b6a6e-33a5-45f6-9f50-135592ed6c03"
    ''' <summary>
    ''' Late-bound handle to the Excel application, reassigned on each CZ call by GetObject.
    ''' </summary>
    Dim vbt
    ''' <summary>
    ''' Holds the report SQL from the most recent refresh so the export action can re-run exactly
    ''' the same query.
    ''' </summary>
    Dim DCSQL$

    ''' <summary>
    ''' COM-creatable classes need a public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A is an action token such as "&lt;%刷新%&gt;". For the export token, the text between "&lt;%"
    ''' and "%&gt;" also serves as the permission name.
    ''' </summary>
    Sub CZ(ByVal A As String)
        Dim S1$, S2$, rq2$, rq3$, rq4$, FS$, BT$
        Dim Row
        ' GetObject with an empty path attaches to an already running Excel and raises an error if
        ' none is running.
        vbt = GetObject(, "Excel.Application")
        ' An empty Sheet3!C1 stops every action and returns the user to sheet1 before any query is
        ' built.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        Else
            With vbt.ActiveSheet
                ' Reads the block from D5 down to five rows past the last filled cell found from
                ' D65300. HBt turns it into BT, which later supplies column positions for number
                ' formatting.
                Row = .Range("D5:R" & .Range("D65300").End(3).Row + 5).Value
                BT = HBt(Row)
            End With
            Select Case A
                Case ("<%刷新%>")
                    With vbt.ActiveSheet
                        With .range("B6")
                            ' A blank start date leaves rq2 and rq3 empty, so the report gets no
                            ' opening-balance rows. An invalid date aborts before any SQL is
                            ' built.
                            If Len(LTrim(RTrim(.Value))) <> 0 Then
                                If Not IsDate(.Value) Then
                                    MsgBox("起始日期输入格式有误！", vbExclamation)
                                    Exit Sub
                                End If
                                ' rq2 selects documents before the start date, which yield the
                                ' opening balance. rq3 starts the period range and must be set
                                ' here, before B7 appends the end bound to it.
                                rq2 = " and  单据日期<" & QRf("日期") & Format(CDate(.Value), "yyyy-MM-dd") & QRf("日期")
                                rq3 = " and  单据日期>=" & QRf("日期") & Format(CDate(.Value), "yyyy-MM-dd") & QRf("日期")
                            End If
                        End With
                        With .range("B7")
                            If Len(LTrim(RTrim(.Value))) <> 0 Then
                                If Not IsDate(.Value) Then
                                    MsgBox("结束日期输入格式有误！", vbExclamation)
                                    Exit Sub
                                Else
                                    ' rq4 bounds the closing balance only by the end date, so
                                    ' closing stock includes every document up to that day. With
                                    ' both dates blank, rq3 and rq4 stay empty and every audited
                                    ' document counts.
                                    rq3 = rq3 & " and  单据日期<=" & QRf("日期") & Format(CDate(.Value), "yyyy-MM-dd") & QRf("日期")
                                    rq4 = " and  单据日期<=" & QRf("日期") & Format(CDate(.Value), "yyyy-MM-dd") & QRf("日期")
                                End If
                            End If
                        End With
                        With .range("B9")
                            If .Value <> "" Then
                                ' Each filled text box in B9 to B13 adds a contains-match (LIKE
                                ' '%value%') to FS. Doubling single quotes keeps a quote in the
                                ' input from ending the SQL literal.
                                FS = FS & "  and   货物编号  like '%" & Replace(CStr(.Value), "'", "''") & "%' "
                            End If
                        End With
                        With .range("B10")
                            If .Value <> "" Then
                                FS = FS & "  and   货物名称  like '%" & Replace(CStr(.Value), "'", "''") & "%' "
                            End If
                        End With
                        With .range("B11")
                            If .Value <> "" Then
                                FS = FS & "  and   规格型号  like '%" & Replace(CStr(.Value), "'", "''") & "%' "
                            End If
                        End With
                        With .range("B12")
                            If .Value <> "" Then
                                FS = FS & "  and   单位  like '%" & Replace(CStr(.Value), "'", "''") & "%' "
                            End If
                        End With
                        With .range("B13")
                            If .Value <> "" Then
                                FS = FS & "  and   货物分类  like '%" & Replace(CStr(.Value), "'", "''") & "%' "
                            End If
                        End With
                        With .range("B8")
                            If .Value <> "" Then
                                ' With a warehouse filter in B8, rows are grouped per warehouse.
                                ' Opening stock is inbound minus outbound before the start date,
                                ' using sum(-数量) on the outbound side.
                                If rq2 <> "" Then
                                    S1 = S1 & " SELECT        '2' as 序号,  入库仓库 as 仓库名称,货物编号,sum(数量) as 期初结存数量, sum(金额) as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额"
                                    S1 = S1 & " FROM  入库明细  where  单据状态='已审核' and  入库仓库  like '%" & Replace(CStr(.value), "'", "''") & "%' " & FS & rq2
                                    S1 = S1 & " GROUP BY 入库仓库,货物编号 "
                                    S1 = S1 & "  Union ALL"
                                    S1 = S1 & " SELECT       '3' as 序号,  出库仓库,货物编号,sum(-数量) as 期初结存数量, sum(-金额) as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额"
                                    S1 = S1 & " FROM  出库明细  where  单据状态='已审核'  and  出库仓库  like '%" & Replace(CStr(.value), "'", "''") & "%' " & FS & rq2
                                    S1 = S1 & " GROUP BY 出库仓库,货物编号 "
                                    S1 = S1 & "  Union ALL"
                                End If
                                ' Period movements use rq3. Outbound rows here keep a positive sum
                                ' because they fill the separate outbound columns rather than a
                                ' balance.
                                S1 = S1 & " SELECT        '2' as 序号,  入库仓库 as 仓库名称,货物编号,0 as 期初结存数量,0 as 期初结存金额 ,sum(数量) as 本期入库数量, sum(金额) as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额"
                                S1 = S1 & " FROM  入库明细  where  单据状态='已审核' and  入库仓库  like '%" & Replace(CStr(.value), "'", "''") & "%' " & FS & rq3
                                S1 = S1 & " GROUP BY 货物编号 ,入库仓库"
                                S1 = S1 & "  Union ALL"
                                S1 = S1 & " SELECT       '3' as 序号,  出库仓库,货物编号,0 as 期初结存数量 ,0 as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,sum(数量) as 本期出库数量, sum(金额) as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额"
                                S1 = S1 & " FROM  出库明细  where  单据状态='已审核'  and  出库仓库  like '%" & Replace(CStr(.value), "'", "''") & "%' " & FS & rq3
                                S1 = S1 & " GROUP BY 货物编号 ,出库仓库"
                                S1 = S1 & "  Union ALL"
                                ' Closing stock is inbound minus outbound up to the end date. For
                                ' example, 120 in and 40 out by the end date gives 80, which
                                ' equals opening 70 plus period in 20 minus period out 10.
                                S1 = S1 & " SELECT        '2' as 序号, 入库仓库 as 仓库名称,货物编号,0 as 期初结存数量, 0 as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额 ,sum(数量) as 期末结存数量, sum(金额) as 期末结存金额"
                                S1 = S1 & " FROM  入库明细  where  单据状态='已审核' and  入库仓库  like '%" & Replace(CStr(.value), "'", "''") & "%' " & FS & rq4
                                S1 = S1 & " GROUP BY 入库仓库,货物编号 "
                                S1 = S1 & "  Union ALL"
                                S1 = S1 & " SELECT       '3' as 序号, 出库仓库,货物编号,0 as 期初结存数量, 0  as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额 ,sum(-数量) as 期末结存数量, sum(-金额) as 期末结存金额"
                                S1 = S1 & " FROM  出库明细  where  单据状态='已审核'  and  出库仓库  like '%" & Replace(CStr(.value), "'", "''") & "%' " & FS & rq4
                                S1 = S1 & " GROUP BY 货物编号,出库仓库 "
                                S2 = " SELECT   null as ' ', 仓库名称, 货物编号,货物名称,规格型号,单位,货物分类,期初结存, 期初金额 as 期初结存金额 "
                                S2 = S2 & " , 本期入库数量, 本期入库金额 "
                                S2 = S2 & " ,  本期出库数量, 本期出库金额 "
                                S2 = S2 & " ,期末结存数量,期末结存金额 "
                                S2 = S2 & "  FROM("
                                ' Each S1 branch fills only its own pair of columns and zeros the
                                ' rest. Summing per item and warehouse therefore merges the pieces
                                ' into one row per pair.
                                S2 = S2 & " SELECT   1 as 排序,A.仓库名称,A.货物编号,货物信息.货物名称,货物信息.规格型号,货物信息.单位,货物信息.货物分类,sum(期初结存数量) as 期初结存,sum(期初结存金额) as 期初金额 "
                                S2 = S2 & " ,sum(本期入库数量) as 本期入库数量,sum(本期入库金额) as 本期入库金额 "
                                S2 = S2 & " ,sum(本期出库数量) as 本期出库数量,sum(本期出库金额) as 本期出库金额 "
                                S2 = S2 & " ,sum(期末结存数量) as 期末结存数量,sum(期末结存金额) as 期末结存金额 "
                                S2 = S2 & "  FROM( " & S1
                                ' The LEFT JOIN keeps movement rows even when an item code has no
                                ' match in 货物信息; the descriptive columns then come back null.
                                S2 = S2 & " ) A  LEFT  JOIN  货物信息 ON"
                                S2 = S2 & "   货物信息.货物编号 = A.货物编号 "
                                S2 = S2 & "  GROUP BY A.货物编号,货物信息.货物名称,货物信息.规格型号,货物信息.单位,货物信息.货物分类,A.仓库名称 "
                                S2 = S2 & "   Union ALL "
                                ' The second half of the union sums the same S1 again into one
                                ' totals row. It puts '合计：' in the category column and 排序 = 2, so
                                ' the final order by puts it after all item rows.
                                S2 = S2 & " SELECT   2 as 排序,null,null,null,null,null,'合计：',sum(期初结存数量) ,sum(期初结存金额) "
                                S2 = S2 & " ,sum(本期入库数量) as 本期入库数量,sum(本期入库金额) as 本期入库金额 "
                                S2 = S2 & " ,sum(本期出库数量) as 本期出库数量,sum(本期出库金额) as 本期出库金额 "
                                S2 = S2 & " ,sum(期末结存数量) as 期末结存数量,sum(期末结存金额) as 期末结存金额 "
                                S2 = S2 & " FROM( " & S1
                                S2 = S2 & " ) B   "
                                S2 = S2 & " ) C     order by 排序,货物名称,规格型号,货物编号"
                            Else
                                ' Without a warehouse filter, every piece is labelled '所有仓库' and
                                ' grouped by item code only, so stock from all warehouses is
                                ' combined per item.
                                If rq2 <> "" Then
                                    S1 = S1 & " SELECT        '2' as 序号, '所有仓库' as 仓库名称,货物编号,sum(数量) as 期初结存数量, sum(金额) as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额"
                                    S1 = S1 & " FROM  入库明细  where  单据状态='已审核' " & FS & rq2
                                    S1 = S1 & " GROUP BY 货物编号 "
                                    S1 = S1 & "  Union ALL"
                                    S1 = S1 & " SELECT       '3' as 序号, '所有仓库' as 仓库名称,货物编号,sum(-数量) as 期初结存数量, sum(-金额) as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额"
                                    S1 = S1 & " FROM  出库明细  where  单据状态='已审核'  " & FS & rq2
                                    S1 = S1 & " GROUP BY 货物编号 "
                                    S1 = S1 & "  Union ALL"
                                End If
                                S1 = S1 & " SELECT        '2' as 序号, '所有仓库' as 仓库名称,货物编号,0 as 期初结存数量,0 as 期初结存金额 ,sum(数量) as 本期入库数量, sum(金额) as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额"
                                S1 = S1 & " FROM  入库明细  where  单据状态='已审核' " & FS & rq3
                                S1 = S1 & " GROUP BY 货物编号 "
                                S1 = S1 & "  Union ALL"
                                S1 = S1 & " SELECT       '3' as 序号, '所有仓库' as 仓库名称,货物编号,0 as 期初结存数量 ,0 as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,sum(数量) as 本期出库数量, sum(金额) as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额"
                                S1 = S1 & " FROM  出库明细  where  单据状态='已审核'  " & FS & rq3
                                S1 = S1 & " GROUP BY 货物编号 "
                                S1 = S1 & "  Union ALL"
                                S1 = S1 & " SELECT        '2' as 序号, '所有仓库' as 仓库名称,货物编号,0 as 期初结存数量, 0 as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额 ,sum(数量) as 期末结存数量, sum(金额) as 期末结存金额"
                                S1 = S1 & " FROM  入库明细  where  单据状态='已审核' " & FS & rq4
                                S1 = S1 & " GROUP BY 货物编号 "
                                S1 = S1 & "  Union ALL"
                                S1 = S1 & " SELECT       '3' as 序号, '所有仓库' as 仓库名称,货物编号,0 as 期初结存数量, 0  as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额 ,sum(-数量) as 期末结存数量, sum(-金额) as 期末结存金额"
                                S1 = S1 & " FROM  出库明细  where  单据状态='已审核'  " & FS & rq4
                                S1 = S1 & " GROUP BY 货物编号 "
                                S2 = " SELECT   null as ' ', 仓库名称, 货物编号,货物名称,规格型号,单位,货物分类,期初结存, 期初金额 as 期初结存金额 "
                                S2 = S2 & " , 本期入库数量, 本期入库金额 "
                                S2 = S2 & " ,  本期出库数量, 本期出库金额 "
                                S2 = S2 & " ,期末结存数量,期末结存金额 "
                                S2 = S2 & "  FROM("
                                ' The warehouse name is a constant here, so the outer GROUP BY
                                ' omits it, unlike the filtered branch.
                                S2 = S2 & " SELECT   1 as 排序,'所有仓库' as 仓库名称,A.货物编号,货物信息.货物名称,货物信息.规格型号,货物信息.单位,货物信息.货物分类,sum(期初结存数量) as 期初结存,sum(期初结存金额) as 期初金额 "
                                S2 = S2 & " ,sum(本期入库数量) as 本期入库数量,sum(本期入库金额) as 本期入库金额 "
                                S2 = S2 & " ,sum(本期出库数量) as 本期出库数量,sum(本期出库金额) as 本期出库金额 "
                                S2 = S2 & " ,sum(期末结存数量) as 期末结存数量,sum(期末结存金额) as 期末结存金额 "
                                S2 = S2 & "  FROM( " & S1
                                S2 = S2 & " ) A  LEFT  JOIN  货物信息 ON"
                                S2 = S2 & "   货物信息.货物编号 = A.货物编号 "
                                S2 = S2 & "  GROUP BY A.货物编号,货物信息.货物名称,货物信息.规格型号,货物信息.单位,货物信息.货物分类"
                                S2 = S2 & "   Union ALL "
                                S2 = S2 & " SELECT   2 as 排序,null,null,null,null,null,'合计：',sum(期初结存数量) ,sum(期初结存金额) "
                                S2 = S2 & " ,sum(本期入库数量) as 本期入库数量,sum(本期入库金额) as 本期入库金额 "
                                S2 = S2 & " ,sum(本期出库数量) as 本期出库数量,sum(本期出库金额) as 本期出库金额 "
                                S2 = S2 & " ,sum(期末结存数量) as 期末结存数量,sum(期末结存金额) as 期末结存金额 "
                                S2 = S2 & " FROM( " & S1
                                S2 = S2 & " ) B   "
                                S2 = S2 & " ) C     order by 排序,货物名称,规格型号,货物编号"
                            End If

                        End With
                        ' Saved before running, so export uses this query even if the refresh
                        ' below fails.
                        DCSQL = S2
                        J()
                        ' Clears earlier results from D6 down to seven rows past the used range
                        ' before new data is written.
                        .Range("D6:R" & .UsedRange.Rows.count + 7).Delete()
                        ' If XSQL reports failure, s() runs and the method returns before headers,
                        ' borders or counts are written.
                        If XSQL(S2, True, .range("D6")) = False Then s() : Exit Sub
                        ' Header row D5 is filled from brr. Its width is UBound(brr, 2) + 1, which
                        ' matches a second dimension starting at 0.
                        .range("D5").Resize(1, UBound(brr, 2) + 1) = brr

                        ' Formats D5:R down to one row past the last filled cell found from
                        ' E65000, giving borders, alignment, a row height of 20 and border colour
                        ' 15.
                        With .Range("D5:R" & .Range("E65000").End(3).Row + 1)
                            .Borders.LineStyle = 1
                            .HorizontalAlignment = 3
                            .RowHeight = 20
                            .Borders.ColorIndex = 15
                        End With
                        ' The message subtracts one from count before showing the number of
                        ' records found.
                        .Range("A3") = "共查询到" & count - 1 & "条记录。"
                        ' Column letters come from CNtoW applied to the header position Zbt finds
                        ' in BT, plus 3. The opening quantity column gets three decimals and the
                        ' opening amount column gets two.
                        .Columns(CNtoW(Zbt("期初结存", BT) + 3) & ":" & CNtoW(Zbt("期初结存", BT) + 3)).NumberFormatLocal = "0.000"
                        .Columns(CNtoW(Zbt("期初结存金额", BT) + 3) & ":" & CNtoW(Zbt("期初结存金额", BT) + 3)).NumberFormatLocal = "0.00"
                        s()
                        .Range("F6").Select()
                    End With
                Case "<%查询%>"
                    With vbt.ActiveSheet
                        ' Runs the full refresh path recursively with the refresh token, then
                        ' shows a completion message.
                        CZ("<%刷新%>")
                        MsgBox("查询完成！", vbInformation)
                    End With
                Case "<%导出%>"
                    With vbt.ActiveSheet
                        ' The permission name is cut from A. For example, Split("<%导出%>", "<%")(1)
                        ' is "导出%>", and splitting that on "%>" leaves "导出", which is checked
                        ' against "出库单".
                        If QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    End With
                    ' Exports with DCSQL as set by the latest refresh on this instance.
                    DaoCexcel(DCSQL, "进销存报表")
            End Select
            ' Drops the references to the sheet data and the shared arrays once any action
            ' finishes.
            Row = Nothing
            arr = Nothing
            brr = Nothing
        End If
    End Sub

End Class
