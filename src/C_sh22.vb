' Builds an inventory summary report inside the running Excel instance, driven by the command
' string passed to CZ. The refresh command reads date, goods and warehouse filters from column B
' of the active sheet. It assembles one UNION ALL query over approved inbound and outbound detail
' rows, writes the result to D6 with headers at D5, and keeps the query text in a field. The query
' command reruns refresh, and the export command checks permission and exports the stored query,
' so an export only reflects a refresh done earlier on the same instance.
Option Explicit On
<ComClass(C_sh22.ClassId, C_sh22.InterfaceId, C_sh22.EventsId)> _
Public Class C_sh22

#Region "COM GUID"
    Public Const ClassId As String = "ee2e2daf-687a-4aa8-989e-e2626f4a7448"
    Public Const InterfaceId As String = "d1eba7e7-075f-44b7-b019-5017e5d980ba"
    Public Const EventsId As String = "72e8c7ca-78b7-4bbf-ab29-b0be9c19e897"
#End Region

    ''' <summary>
    ''' Late-bound Excel application object, fetched again at the start of every CZ call, so it
    ''' points to whichever Excel instance GetObject finds at that moment.
    ''' </summary>
    Dim vbt
    ''' <summary>
    ''' Query text of the most recent refresh, kept between calls so the export command can reuse
    ''' it; it stays empty until a refresh has built a query.
    ''' </summary>
    Dim DCSQL As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Dispatches on the exact command text in A; any other text matches no Case and only runs the
    ''' shared setup and the final cleanup.
    ''' </summary>
    Public Sub CZ(ByVal A As String)
        ' GetObject with an empty path attaches to an Excel that is already open; nothing here
        ' starts one.
        vbt = GetObject(, "Excel.Application")
        '如果C1为空则表示还没有插入数据，这时激活sheet1
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        End If
        Dim Arn
        Dim Zhb, sql0, sql1, sql2, sql, sql3, str, result As String
        With vbt.ActiveSheet
            ' Reads the block from D5 down to five rows below the row that End reports from
            ' D65300, so the array covers the header row and the current data plus a small margin.
            Arn = .Range("D5:R" & .Range("D65300").End(3).Row + 5).Value '设置单据区域
            Zhb = ZDY_mk.HBt(Arn)
        End With
        Select Case A '根据传入的参数判断当前是那个事务在调用
            Case "<%刷新%>" '==================================================================================刷新开始
                With vbt.ActiveSheet
                    '获取时间范围
                    With .Range("B6")
                        ' LTrim(RTrim()) makes a cell holding only spaces count as blank, so no
                        ' date bound is added for it.
                        If Len(LTrim(RTrim(.Text))) <> 0 Then
                            If Not IsDate(.Text) Then MsgBox("起始日期输入格式有误！", vbExclamation) : Exit Sub
                            ' One start date feeds two filters: sql1 keeps rows before it for the
                            ' opening balance, and sql2 keeps rows from it onward for the period
                            ' columns.
                            sql1 = " and  单据日期<" & SQL_mk.QRf("日期") & Format(CDate(.Text), "yyyy-MM-dd") & SQL_mk.QRf("日期")
                            sql2 = " and  单据日期>=" & SQL_mk.QRf("日期") & Format(CDate(.Text), "yyyy-MM-dd") & SQL_mk.QRf("日期")
                        End If
                    End With
                    With .Range("B7")
                        If Len(LTrim(RTrim(.Text))) <> 0 Then
                            If Not IsDate(.Text) Then MsgBox("结束日期输入格式有误！", vbExclamation) : Exit Sub
                            sql2 = sql2 & " and  单据日期<=" & SQL_mk.QRf("日期") & Format(CDate(.Text), "yyyy-MM-dd") & SQL_mk.QRf("日期")
                            ' The end date closes the period range in sql2 and alone forms sql3,
                            ' the bound for closing balances, which therefore have no lower bound.
                            sql3 = " and  单据日期<=" & SQL_mk.QRf("日期") & Format(CDate(.Text), "yyyy-MM-dd") & SQL_mk.QRf("日期")
                        End If
                    End With


                    '获取货物条件
                    With .Range("B9")
                        If .Text <> "" Then
                            ' Each filled goods cell adds a substring LIKE match, with single
                            ' quotes doubled so they stay inside the string literal; filled cells
                            ' in B9 to B13 combine with AND, so every one must match.
                            sql0 = sql0 & "  and   货物编号  like '%" & Replace(.Text, "'", "''") & "%' "
                        End If
                    End With

                    With .Range("B10")
                        If .Text <> "" Then
                            sql0 = sql0 & "  and   货物名称  like '%" & Replace(.Text, "'", "''") & "%' "
                        End If
                    End With

                    With .Range("B11")
                        If .Text <> "" Then
                            sql0 = sql0 & "  and   规格型号  like '%" & Replace(.Text, "'", "''") & "%' "
                        End If
                    End With

                    With .Range("B12")
                        If .Text <> "" Then
                            sql0 = sql0 & "  and   单位  like '%" & Replace(.Text, "'", "''") & "%' "
                        End If
                    End With

                    With .Range("B13")
                        If .Text <> "" Then
                            sql0 = sql0 & "  and   货物分类  like '%" & Replace(.Text, "'", "''") & "%' "
                        End If
                    End With

                    '获取其他条件,判断是否有明细
                    With .Range("B8")
                        ' A value in B8 selects the per-warehouse layout. An empty B8 reports all
                        ' warehouses together under one name.
                        If .Text <> "" Then
                            '-----------------------------------------以下是期初结存-----------------------------------------------------------
                            sql = sql & " SELECT        '2' as 序号, 入库仓库 as 仓库名称 ,货物编号,sum(数量) as 当前库存, sum(金额) /sum(数量) as 单价,sum(金额) as 库存金额"
                            ' Current stock per warehouse and goods is inbound totals plus negated
                            ' outbound totals; neither part uses sql1, sql2 or sql3, so B6 and B7
                            ' do not affect this layout.
                            sql = sql & " FROM  入库明细  where  单据状态='已审核' " & sql0 & " and  入库仓库  like '%" & Replace(.Text, "'", "''") & "%' "
                            sql = sql & " GROUP BY 入库仓库,货物编号 "
                            sql = sql & "  Union ALL"

                            sql = sql & " SELECT       '3' as 序号, 出库仓库,货物编号,sum(-数量) as 库存, sum(金额) /sum(数量) as 单价, sum(-金额) as 库存金额"
                            sql = sql & " FROM  出库明细  where  单据状态='已审核'  " & sql0 & " and  出库仓库  like '%" & Replace(.Text, "'", "''") & "%' "
                            sql = sql & " GROUP BY 出库仓库,货物编号 "
                            '------------------------------------------以上是期初结存----------------------------------------
                            result = " SELECT   null as ' ',A.仓库名称,A.货物编号,货物信息.货物名称,货物信息.规格型号,货物信息.单位,货物信息.货物分类,货物信息.最低库存,货物信息.最高库存,sum(当前库存) as 当前库存,sum(库存金额) as 库存金额 "
                            result &= str
                            result = result & "  FROM( " & sql
                            result = result & " ) A  LEFT  JOIN  货物信息 ON"
                            result = result & "   货物信息.货物编号 = A.货物编号 "
                            result = result & "  GROUP BY A.仓库名称,A.货物编号,货物信息.货物名称,货物信息.规格型号,货物信息.单位,货物信息.货物分类,货物信息.最低库存,货物信息.最高库存 "
                            result = result & "   Union ALL "
                            ' The totals row reruns the same inner query and puts its label in the
                            ' ninth column, so its two sums line up under 当前库存 and 库存金额.
                            result = result & " SELECT   null,null,null,null,null,null,null,null,'合计：',sum(当前库存) as 当前库存,sum(库存金额) as 库存金额 FROM( " & sql
                            result = result & " ) A    "
                        Else
                            ' The opening balance block is added only when a start date was
                            ' entered; without it the opening columns sum to zero from the literal
                            ' zeros of the other blocks.
                            If sql1 <> "" Then
                                '-----------------------------------------以下是期初结存-----------------------------------------------------------
                                sql = sql & " SELECT        '2' as 序号, '所有仓库' as 仓库名称,货物编号,sum(数量) as 期初结存数量, sum(金额) as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额" '入库数量

                                ' Each inner select fills one pair of quantity and amount columns
                                ' and puts literal zeros in the rest, so all share one column list
                                ' and the outer SUM merges them per goods.
                                sql = sql & " FROM  入库明细  where  单据状态='已审核' " & sql0 & sql1

                                sql = sql & " GROUP BY 货物编号 "
                                sql = sql & "  Union ALL"

                                ' Outbound quantity and amount are negated for opening and closing
                                ' balances, so a balance equals inbound minus outbound.
                                sql = sql & " SELECT       '3' as 序号, '所有仓库' as 仓库名称,货物编号,sum(-数量) as 期初结存数量, sum(-金额) as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额" ''出库数量
                                sql = sql & " FROM  出库明细  where  单据状态='已审核'  " & sql0 & sql1

                                sql = sql & " GROUP BY 货物编号 "

                                '------------------------------------------以上是期初结存----------------------------------------
                                sql = sql & "  Union ALL"
                            End If
                            '入库加上区间
                            sql = sql & " SELECT        '2' as 序号, '所有仓库' as 仓库名称,货物编号,0 as 期初结存数量,0 as 期初结存金额 ,sum(数量) as 本期入库数量, sum(金额) as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额" '入库数量
                            sql = sql & " FROM  入库明细  where  单据状态='已审核' " & sql0 & sql2

                            sql = sql & " GROUP BY 货物编号 "
                            sql = sql & "  Union ALL"
                            '出库加上区间
                            sql = sql & " SELECT       '3' as 序号, '所有仓库' as 仓库名称,货物编号,0 as 期初结存数量 ,0 as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,sum(数量) as 本期出库数量, sum(金额) as 本期出库金额,0 as 期末结存数量,0 as 期末结存金额" ''出库数量
                            ' Period outbound is summed without negation, so it is reported as a
                            ' positive figure beside the period inbound.
                            sql = sql & " FROM  出库明细  where  单据状态='已审核'  " & sql0 & sql2

                            sql = sql & " GROUP BY 货物编号 "
                            sql = sql & "  Union ALL"

                            sql = sql & " SELECT        '2' as 序号, '所有仓库' as 仓库名称,货物编号,0 as 期初结存数量, 0 as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额 ,sum(数量) as 期末结存数量, sum(金额) as 期末结存金额" '入库数量
                            ' Closing balance uses sql3 only: everything up to the end date, or
                            ' all approved rows when B7 is blank. Inbound 10 and outbound 4 up to
                            ' that date give a closing quantity of 6.
                            sql = sql & " FROM  入库明细  where  单据状态='已审核' " & sql0 & sql3

                            sql = sql & " GROUP BY 货物编号 "
                            sql = sql & "  Union ALL"

                            sql = sql & " SELECT       '3' as 序号, '所有仓库' as 仓库名称,货物编号,0 as 期初结存数量, 0  as 期初结存金额,0 as 本期入库数量,0 as 本期入库金额,0 as 本期出库数量,0 as 本期出库金额 ,sum(-数量) as 期末结存数量, sum(-金额) as 期末结存金额" ''出库数量
                            sql = sql & " FROM  出库明细  where  单据状态='已审核'  " & sql0 & sql3

                            sql = sql & " GROUP BY 货物编号 "
                            result = " SELECT   null as ' ','所有仓库' as 仓库名称,A.货物编号,货物信息.货物名称,货物信息.规格型号,货物信息.单位,货物信息.货物分类,sum(期初结存数量) as 期初结存数量,sum(期初结存金额) as 期初结存金额  "
                            result = result & " ,sum(本期入库数量) as 本期入库数量,sum(本期入库金额) as 本期入库金额"
                            result = result & " ,sum(本期出库数量) as 本期出库数量,sum(本期出库金额) as 本期出库金额 "
                            result = result & " ,sum(期末结存数量) as 期末结存数量,sum(期末结存金额) as 期末结存金额 "
                            result = result & "  FROM( " & sql
                            result = result & " ) A  LEFT  JOIN  货物信息 ON"
                            result = result & "   货物信息.货物编号 = A.货物编号 "
                            result = result & "  GROUP BY A.货物编号,货物信息.货物名称,货物信息.规格型号,货物信息.单位,货物信息.货物分类"
                            result = result & "   Union ALL "
                            ' The totals row puts '合计：' in the seventh column, the last
                            ' descriptive one, and sums each of the eight figure columns over the
                            ' same inner query.
                            result = result & " SELECT   null,null,null,null,null,null,'合计：',sum(期初结存数量) ,sum(期初结存金额) "
                            result = result & " ,sum(本期入库数量) as 本期入库数量,sum(本期入库金额) as 本期入库金额 "
                            result = result & " ,sum(本期出库数量) as 本期出库数量,sum(本期出库金额) as 本期出库金额 "
                            result = result & " ,sum(期末结存数量) as 期末结存数量,sum(期末结存金额) as 期末结存金额 "
                            result = result & " FROM( " & sql
                            result = result & " ) A    "
                        End If
                    End With


                    ' Stored before the sheet is touched, so a failed load still leaves this query
                    ' available for export.
                    DCSQL = result
                    SQL_mk.J()
                    ' Clears the previous results from row 6 down; the end row is the used row
                    ' count plus 7, so the cleared block extends beyond the rows counted as used.
                    .Range("D6:R" & .UsedRange.Rows.count + 7).Delete()
                    '------------------读取数据到工作表----------------------------------
                    If SQL_mk.XSQL(result, True, .range("D6")) = False Then SQL_mk.s() : Exit Sub
                    ' Header names come from SQL_mk.brr; the upper bound of its second dimension
                    ' plus one gives the column count, so that dimension is read as zero-based.
                    .range("D5").Resize(1, UBound(SQL_mk.brr, 2) + 1) = SQL_mk.brr   '写入标题行
                    ' Formats from the header down to one row below the last row that End reports
                    ' from column E.
                    With .Range("D5:R" & .Range("E65000").End(3).Row + 1)
                        .Borders.LineStyle = 1
                        .HorizontalAlignment = 3 '设置单元格对齐方式
                        .RowHeight = 20
                        .Borders.ColorIndex = 15
                    End With
                    ' Shows SQL_mk.count minus one as the number of records.
                    .Range("A3") = "共查询到" & SQL_mk.count - 1 & "条记录。"
                    ' Only the all-warehouse layout gets fixed number formats: three decimals for
                    ' the column found for "期初结存" and two for "期初结存金额".
                    If .Range("B8").Text = "" Then
                        Zhb = ZDY_mk.HBt(.Range("D5:R5").Value)
                        ' Zbt gives a position inside the D:R header, which starts at column D;
                        ' adding 3 turns it into a sheet column number, which CNtoW turns into the
                        ' text for a single-column "X:X" address.
                        .Columns(SQL_mk.CNtoW(ZDY_mk.Zbt("期初结存", Zhb) + 3) & ":" & SQL_mk.CNtoW(ZDY_mk.Zbt("期初结存", Zhb) + 3)).NumberFormatLocal = "0.000"
                        .Columns(SQL_mk.CNtoW(ZDY_mk.Zbt("期初结存金额", Zhb) + 3) & ":" & SQL_mk.CNtoW(ZDY_mk.Zbt("期初结存金额", Zhb) + 3)).NumberFormatLocal = "0.00"
                    End If
                    SQL_mk.s()
                    '-------------------------------------------------------------------------------
                    '选择第一个单元格
                    .Range("F6").Select()
                End With
            Case "<%查询%>" '==================================================================================查询开始
                ' Reuses the refresh path and only adds a message; the message also appears when
                ' refresh returned early on a bad date or a failed load.
                CZ("<%刷新%>")
                MsgBox("查询完成！", vbInformation)
            Case "<%导出%>" '==============================================================================导出开始
                '检查权限,按照出库单的权限判断,因为没找到自定义报表所属的功能模块名称
                With vbt.ActiveSheet
                    ' The action name is the text between "<%" and "%>" in A, so "<%导出%>" checks
                    ' 导出 under 出库单; a denied check returns before anything is exported.
                    If SQL_mk.QuanXian("出库单", Split(Split(A, "<%", -1, CompareMethod.Binary)(1), "%>", -1, CompareMethod.Binary)(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                End With
                ' Exports DCSQL as built by the last refresh in this instance, under the name
                ' 库存汇总.
                SQL_mk.DaoCexcel(DCSQL, "库存汇总")
        End Select

        ' Releases the sheet array and SQL_mk's arrays; the early Exit Sub paths return before
        ' reaching this.
        Arn = Nothing
        SQL_mk.arr = Nothing
        SQL_mk.brr = Nothing
    End Sub
End Class
