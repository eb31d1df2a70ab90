' Jobs 22-26: the inbound and outbound lists (Sheet12, Sheet18), stock query (Sheet20), stock movement (Sheet21) and
' stock summary (Sheet22), on documents of several days, warehouses and statuses seeded by SQL.

Public Class ReportTests
    ' Goods G1..G4 (min/max 10/100, 0/0, 5/20, 0/10) and documents "入|no|date|warehouse|status|code,qty,amount;...".
    Private Shared Sub Seed()
        ' All inserts are appended to one string of statements separated by ";" and sent in a
        ' single Exec.
        Dim sql = "INSERT INTO 货物信息 (货物编号,货物名称,单位,货物分类,最低库存,最高库存) VALUES ('G1','N1','个','五金',10,100),('G2','N2','个','五金',0,0),('G3','N3','瓶','辅料',5,20),('G4','N4','把','工具',0,10);"
        For Each d In {"入|RK.20240101-001|2024-01-01|甲仓|已审核|G1,50,100;G3,30,30", "入|RK.20240105-001|2024-01-05|乙仓|已审核|G1,20,40;G4,20,60",
                       "入|RK.20240110-001|2024-01-10|甲仓|待审核|G1,100,200", "入|RK.20240110-002|2024-01-10|甲仓|已作废|G2,7,7",
                       "出|CK.20240103-001|2024-01-03|甲仓|已审核|G1,10,30", "出|CK.20240105-001|2024-01-05|甲仓|已审核|G3,28,28",
                       "出|CK.20240107-001|2024-01-07|乙仓|待审核|G1,5,15", "出|CK.20240108-001|2024-01-08|甲仓|已审核|G1,5,15"}
            ' t is "入库" or "出库", and it selects both the detail table and its category and
            ' warehouse columns.
            Dim f = d.Split("|"c), t = f(0) & "库"
            For Each l In f(5).Split(";"c)
                Dim v = l.Split(","c)
                ' Name, unit and category are copied from the goods row, and unit price is
                ' amount/quantity computed in SQL; for example, G4 gives 60/20=3.
                sql &= $"INSERT INTO {t}明细 (单据编号,单据日期,往来单位,{t}类别,{t}仓库,经手人,单据状态,制单人,审核人,货物编号,货物名称,单位,货物分类,单价,数量,金额) SELECT '{f(1)}','{f(2)}','某公司','采购','{f(3)}','张三','{f(4)}','admin',' ',货物编号,货物名称,单位,货物分类,{v(2)}/{v(1)},{v(1)},{v(2)} FROM 货物信息 WHERE 货物编号='{v(0)}';"
            Next
        Next
        Exec(sql)
    End Sub

    ' Columns (letters) of rows r1..r2 of a sheet: "a,b | a,b".
    Private Shared Function Rows(sheet$, cols$, r1%, r2%) As String
        ' Each character of cols is one column, so only single-letter columns work. Empty cells
        ' come out as "" through CStr, as in the totals row ",227,437".
        Return String.Join(" | ", Enumerable.Range(r1, r2 - r1 + 1).Select(Function(r) String.Join(",", cols.Select(Function(c) CStr(Cell(sheet, c & r))))))
    End Function

    <Fact>
    Public Sub InboundListShowsMatchingDocumentsWithTotals()
        Fresh() : Seed()
        Run("sheet Sheet12", "click <%刷新%>")
        Assert.Equal("共查询到4条记录。", Cell("Sheet12", "A3"))
        ' There is one row per document with its lines summed: 50+30=80 and 100+30=130. The totals
        ' row adds all four, including pending and voided ones: 80+40+100+7=227.
        Assert.Equal("RK.20240101-001,80,130 | RK.20240105-001,40,100 | RK.20240110-001,100,200 | RK.20240110-002,7,7 | ,227,437", Rows("Sheet12", "EJK", 6, 10))
        Assert.Equal("合计：", Cell("Sheet12", "I10"))
        ' The status filter "审核" matches both 已审核 and 待审核 but not 已作废, so the voided document
        ' drops out.
        Run("type B6 2024-01-05", "type B18 审核", "type B24 30", "click <%查询%>")
        Assert.Equal("RK.20240105-001,已审核 | RK.20240110-001,待审核 | ,", Rows("Sheet12", "ER", 6, 8))
        Assert.Equal("共查询到2条记录。", Cell("Sheet12", "A3"))
        Run("type B6 abc", "click <%刷新%>")
        ' 刷新 shows no message and 查询 shows 查询完成. A malformed date only warns and leaves the
        ' previous result in place.
        Assert.Equal({"查询完成！", "起始日期输入格式有误！"}, Said)
        Assert.Equal("共查询到2条记录。", Cell("Sheet12", "A3"))
    End Sub

    <Fact>
    Public Sub InboundListStatusChangesApplyOnlyWhereAllowed()
        Fresh() : Seed()
        ' Each Yes answers a confirmation and each OK acknowledges the result that follows it.
        Reply("Yes", "OK", "Yes", "OK", "Yes", "OK", "Yes")
        Run("sheet Sheet12", "click <%刷新%>", "dbl D5", "click <%删除%>", "click <%审核%>", "dbl D5", "click <%反审%>", "dbl D6", "click <%作废%>")
        ' The journal shows what each action touched: delete only the pending document, audit only
        ' the one not yet approved, unaudit all three remaining, and void only RK.20240101-001.
        Assert.Equal("删除入库单[RK.20240110-001]|审核入库单[RK.20240110-002]|反审入库单[RK.20240101-001,RK.20240105-001,RK.20240110-002]|作废入库单[RK.20240101-001]",
                     Q("SELECT group_concat(日志内容,'|') FROM 系统日志 WHERE 日志内容 LIKE '%入库单[%'"))
        Assert.Equal("RK.20240101-001,已作废 | RK.20240105-001,待审核 | RK.20240110-002,待审核", Rows("Sheet12", "ER", 6, 8))
        ' Voiding keeps the auditor recorded by the earlier audit.
        Assert.Equal("已作废,admin", Q("SELECT DISTINCT 单据状态||','||审核人 FROM 入库明细 WHERE 单据编号='RK.20240101-001'"))
        Assert.StartsWith("是否要作废勾选的单据？", Said(6))
    End Sub

    <Fact>
    Public Sub InboundListOpensAndAddsDocuments()
        Fresh() : Seed()
        Run("sheet Sheet12", "click <%刷新%>", "select E7", "click <%查看%>")
        Assert.Equal("Sheet9", Host.App.ActiveSheet.Name)
        Assert.Equal({"RK.20240105-001", "已审核", "乙仓"}, {Cell("Sheet9", "M2"), Cell("Sheet9", "L5"), Cell("Sheet9", "L3")})
        Run("sheet Sheet12", "click <%添加%>")
        Assert.Equal("Sheet9", Host.App.ActiveSheet.Name)
        Assert.Equal({"系统自动生成", "编辑状态"}, {Cell("Sheet9", "M2"), Host.App.Sheets("Sheet9").Shapes("单据状态").TextFrame.Characters.Text})
        Assert.Empty(Said)
    End Sub

    <Fact>
    Public Sub OutboundListDeletesPendingVoidsTheRestAndOpensOne()
        Fresh() : Seed()
        Run("sheet Sheet18", "click <%刷新%>")
        Assert.Equal("共查询到4条记录。", Cell("Sheet18", "A3"))
        ' Outbound totals: 10+28+5+5=48 and 30+28+15+15=88.
        Assert.Equal("CK.20240103-001,10,30 | CK.20240105-001,28,28 | CK.20240107-001,5,15 | CK.20240108-001,5,15 | ,48,88", Rows("Sheet18", "EJK", 6, 10))
        Reply("Yes", "OK", "Yes")
        Run("dbl D5", "click <%删除%>", "click <%作废%>")
        Assert.StartsWith("是否要作废勾选的单据？", Said(2))
        ' Delete removes the pending CK.20240107-001, and the void then covers the three remaining
        ' documents.
        Assert.Equal("已作废,已作废,已作废", Q("SELECT group_concat(单据状态) FROM 出库明细"))
        Run("dbl D6")
        Assert.True(Host.App.Sheets("Sheet18").ProtectContents)
        Run("select E6", "click <%查看%>")
        Assert.Equal({"CK.20240103-001", "已作废"}, {Cell("Sheet17", "M2"), Cell("Sheet17", "L5")})
    End Sub

    <Fact>
    Public Sub StockQueryFlagsEveryGoodAndTheReminderCountsItsAlarms()
        Fresh() : Seed()
        Run("sheet Sheet20", "click <%刷新%>")
        ' Only approved lines count. G1 is 50+20−10−5=55 and 100+40−30−15=95, G3 falls to 2 below
        ' its minimum of 5, G4 reaches 20 above its maximum of 10, and G2 has only a voided line,
        ' so it is blank.
        Assert.Equal("G1,55,95,正常 | G2,,,正常 | G3,2,2,过低 | G4,20,60,过高", Rows("Sheet20", "ELMN", 6, 9))
        Assert.Equal("共查询到4条记录。", Cell("Sheet20", "A3"))
        Run("sheet Sheet2", "click <%系统提醒_A%>")
        Assert.Equal("2", Host.App.Sheets("Sheet2").Shapes("<%系统提醒_B_库存报警%>").TextFrame.Characters.Text)
        Run("click <%系统提醒_B_库存报警%>")
        Assert.Equal({"Sheet20", "过", "共查询到2条记录。"}, {Host.App.ActiveSheet.Name, Cell("Sheet20", "B18"), Cell("Sheet20", "A3")})
        Assert.Equal("G3,过低 | G4,过高 | ,", Rows("Sheet20", "EN", 6, 8))
    End Sub

    <Fact>
    Public Sub StockMovementReconcilesOverThePeriod()
        Fresh() : Seed()
        Run("sheet Sheet21", "type B6 2024-01-03", "type B7 2024-01-07", "click <%刷新%>")
        ' Opening is approved stock before the period and closing is opening+in−out. For G1 this
        ' is 50+20−10=60 and 100+40−30=110; the pending outbound is ignored and G2 does not
        ' appear.
        Assert.Equal("G1,50,100,20,40,10,30,60,110 | G3,30,30,0,0,28,28,2,2 | G4,0,0,20,60,0,0,20,60 | ,80,130,40,100,38,58,82,172", Rows("Sheet21", "FKLMNOPQR", 6, 9))
        Assert.Equal({"共查询到3条记录。", "合计："}, {Cell("Sheet21", "A3"), Cell("Sheet21", "J9")})
        Assert.Empty(Said)
    End Sub

    <Fact>
    Public Sub StockSummaryPerWarehouseAndByPeriod()
        Fresh() : Seed()
        Run("sheet Sheet22", "type B8 甲仓", "click <%刷新%>")
        ' Only 甲仓 lines count: G1 is 50−10−5=35 and 100−30−15=55, G3 is 30−28=2, and G4 is left
        ' out because it was received in 乙仓.
        Assert.Equal("甲仓,G1,35,55 | 甲仓,G3,2,2 | ,,37,57", Rows("Sheet22", "EFMN", 6, 8))
        Assert.Equal({"共查询到2条记录。", "合计："}, {Cell("Sheet22", "A3"), Cell("Sheet22", "L8")})
        Run("type B8 ", "type B6 2024-01-03", "type B7 2024-01-07", "click <%查询%>")
        Assert.Equal("G1,50,20,10,60 | G3,30,0,28,2 | G4,0,20,0,20 | ,80,40,38,82", Rows("Sheet22", "FKMOQ", 6, 9))
        For r = 6 To 9
            ' In every row, including the totals row, the closing amount equals opening plus
            ' inbound minus outbound amounts.
            Assert.Equal(Cell("Sheet22", "R" & r), Cell("Sheet22", "L" & r) + Cell("Sheet22", "N" & r) - Cell("Sheet22", "P" & r))
        Next
        Assert.Equal({"查询完成！"}, Said)
    End Sub
End Class
