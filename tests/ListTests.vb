' The tick list pages (jobs 11-18), the rights page (19) and the export of a list (27).
Imports System.Reflection

Public Class ListTests
    ''' <summary>
    ''' Reads n cells of column c from row 6 down as text, with empty cells as "". Col("Sheet7",
    ''' "F", 3) reads F6 to F8.
    ''' </summary>
    Private Shared Function Col(sheet As String, c As String, n As Integer) As String()
        Return Enumerable.Range(6, n).Select(Function(r) $"{Cell(sheet, c & r)}").ToArray()
    End Function

    <Fact>
    Public Sub SuppliersAddedRowsAreInsertedAndB6FiltersTheList()
        Fresh()
        ' This answers the input box that 添加 opens; two rows are then typed at 6 and 7.
        Reply("2")
        Run("sheet Sheet4", "click <%添加%>", "type F6 华东商贸", "type G6 张三", "type F7 北方物流", "type I7 天津", "click <%保存%>")
        Assert.Equal("天津", Q("SELECT 单位地址 FROM 供货单位 WHERE 供货单位='北方物流'"))
        Assert.Equal("共查询到2条记录。", Cell("Sheet4", "A3"))
        ' B6 filters by substring: "东商" matches 华东商贸 only, so row 7 is left empty.
        Run("type B6 东商", "click <%刷新%>")
        Assert.Equal("共查询到1条记录。", Cell("Sheet4", "A3"))
        Assert.Equal({"华东商贸", "张三", ""}, {Cell("Sheet4", "F6"), Cell("Sheet4", "G6"), "" & Cell("Sheet4", "F7")})
    End Sub

    <Fact>
    Public Sub GoodsPricesGoThroughValWhileThePackerRefusesText()
        Fresh()
        Reply("1")
        Run("sheet Sheet5", "click <%添加%>", "type F6 001", "type G6 螺丝", "type K6 abc", "type L6 2.5", "click <%保存%>")
        ' The text "abc" typed as a price is stored as 0, while 2.5 is kept.
        Assert.Equal({"001", "0", "2.5"}, {Q("SELECT 货物编号 FROM 货物信息"), CStr(Q("SELECT 入库价 FROM 货物信息")), CStr(Q("SELECT 出库价 FROM 货物信息"))})
        ' The packer is called directly through reflection, so its checks are tested apart from
        ' the page.
        Dim pack = Type.GetType("elvivo.SQL_mk, elvivo").GetMethod("SQL_CHISHENGLONG", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
        ' Pairs are written as field{Tvalue}|, where T is the type letter. An S value that is not
        ' numeric returns "Error" with a message.
        Assert.Equal("Error", pack.Invoke(Nothing, {"插入", "货物编号{W002}|入库价{Sabc}|", "货物信息"}))
        Assert.Equal("请检查！入库价内容中存在非数字格式", Said.Last())
        ' A D value with month 13 is not a date.
        Assert.Equal("Error", pack.Invoke(Nothing, {"更新", "单据日期{D2024-13-45}|", "入库明细"}))
        Assert.Equal("请检查！单据日期内容中存在非日期格式", Said.Last())
        ' W values are quoted with the single quote doubled; S values are written unquoted.
        Assert.Equal("INSERT INTO 货物信息 ( 货物编号,入库价)VALUES ('O''K',1.5)", pack.Invoke(Nothing, {"插入", "货物编号{WO'K}|入库价{S1.5}|", "货物信息"}))
    End Sub

    <Fact>
    Public Sub StaffBlankNameIsRefusedAtItsCellAndNothingIsSaved()
        Fresh()
        Reply("2")
        Run("sheet Sheet6", "click <%添加%>", "type F6 001", "type G6 李四", "type F7 002", "click <%保存%>")
        Assert.Equal("第7行姓名是必填项！", Said.Last())
        Assert.Equal("$G$7", Host.App.Selection.Address)
        ' One bad row stops the whole save: row 6 was complete but is not stored either.
        Assert.Equal(0L, Q("SELECT count(*) FROM 职员信息"))
    End Sub

    <Fact>
    Public Sub InboundCategoryTickedRowIsUpdated()
        Fresh()
        Exec("INSERT INTO 入库类别 (类别名称) VALUES ('采购'), ('退货')")
        ' Double-clicking D6 ticks that row; E6 holds its ID.
        Run("sheet Sheet7", "click <%刷新%>", "dbl D6")
        Dim id = Cell("Sheet7", "E6")
        Run("type F6 调拨", "click <%保存%>")
        ' After saving, the list shows the edited name in place, ahead of 采购.
        Assert.Equal({"调拨", "采购", ""}, Col("Sheet7", "F", 3))
        Assert.Equal("调拨", Q("SELECT 类别名称 FROM 入库类别 WHERE ID=" & id))
    End Sub

    <Fact>
    Public Sub OutboundCategoryBatchTickedRowsAreDeleted()
        Fresh()
        Exec("INSERT INTO 出库类别 (类别名称) VALUES ('A'), ('B'), ('C')")
        ' "1" is the number of rows for 添加, and "Yes" confirms 删除.
        Reply("1", "Yes")
        Run("sheet Sheet8", "click <%刷新%>", "select D6:D7", "click <%批量勾选%>", "click <%添加%>", "type F9 D", "click <%删除%>")
        ' Only the ticked rows A and B are deleted; the unsaved new row D is not stored.
        Assert.Equal("C", Q("SELECT group_concat(类别名称) FROM 出库类别"))
        Assert.Equal({"C", "", ""}, Col("Sheet8", "F", 3))
        ' Input boxes are not recorded in Said, so these are the only two message boxes.
        Assert.Equal({"是否要删除勾选的内容行？", "删除成功！"}, Said)
        Assert.Equal(1L, Q("SELECT count(*) FROM 系统日志 WHERE 日志内容='出库类别删除操作'"))
    End Sub

    <Fact>
    Public Sub CustomersSelectAllKeepsEditsOnNoAndSavesThemAll()
        Fresh()
        Exec("INSERT INTO 出货单位 (出货单位, 联系人) VALUES ('A', 'x'), ('B', 'y')")
        Reply("No")
        ' Double-clicking the D5 header ticks every row. 查询 then asks a question, and "No" keeps
        ' the typed edits.
        Run("sheet Sheet10", "click <%刷新%>", "dbl D5", "type G6 王五", "type G7 赵六", "click <%查询%>")
        Assert.Equal({"反选", "√", "√"}, {Cell("Sheet10", "D5"), Cell("Sheet10", "D6"), Cell("Sheet10", "D7")})
        Assert.Equal("王五", Cell("Sheet10", "G6"))
        Run("click <%保存%>")
        Assert.Equal("王五,赵六", Q("SELECT group_concat(联系人) FROM (SELECT 联系人 FROM 出货单位 ORDER BY ID)"))
        ' After saving, the header returns to 全选 and the ticks are cleared.
        Assert.Equal({"全选", ""}, {Cell("Sheet10", "D5"), "" & Cell("Sheet10", "D6")})
    End Sub

    <Fact>
    Public Sub WarehousesFilterByAddress()
        Fresh()
        Exec("INSERT INTO 仓库信息 (仓库名称, 仓库地址) VALUES ('一号库', '上海浦东'), ('二号库', '北京朝阳')")
        Run("sheet Sheet11", "type B9 朝阳", "click <%查询%>")
        ' Exactly one message, even though a filter was applied.
        Assert.Equal({"查询完成！"}, Said)
        Assert.Equal("共查询到1条记录。", Cell("Sheet11", "A3"))
        Assert.Equal({"二号库", ""}, Col("Sheet11", "F", 2))
    End Sub

    <Fact>
    Public Sub OperatorPasswordsShowOnlyWhileTickedAndTheNewOperatorLogsIn()
        Fresh()
        Reply("1")
        Run("sheet Sheet14", "click <%刷新%>", "click <%添加%>", "type F7 bob", "type G7 pw1", "dbl G7")
        Assert.Equal("pw1", Cell("Sheet14", "G7"))
        ' Revealing a password opens no message box.
        Assert.Empty(Said)
        Run("click <%保存%>")
        Dim stored = Q("SELECT 密码 FROM 操作员 WHERE 操作员='bob'")
        ' The password is stored in another form, and that stored form is what the cell shows once
        ' unticked.
        Assert.NotEqual("pw1", stored)
        Assert.Equal(stored, Cell("Sheet14", "G7"))
        Run("dbl D7")
        Assert.Equal("pw1", Cell("Sheet14", "G7"))
        Run("dbl D5")
        ' Selecting all reveals every row's password; no message is added after the save.
        Assert.Equal({"pw1", "admin", "保存操作成功！"}, {Cell("Sheet14", "G7"), Cell("Sheet14", "G6"), Said.Last})
        Run("dbl D7", "dbl D5")
        Assert.Equal(stored, Cell("Sheet14", "G7"))
        Run("sheet Sheet1", "type I9 bob", "type I11 pw1", "click <%登录%>")
        ' The new operator logs in with the plain password, and C1 of Sheet3 shows who is logged
        ' in.
        Assert.Equal("bob", Cell("Sheet3", "C1"))
        Run("sheet Sheet1", "type I9 admin", "type I11 admin", "click <%登录%>")
        Reply("Yes")
        Run("sheet Sheet14", "click <%刷新%>", "dbl D7", "click <%删除%>")
        Assert.Equal(0L, Q("SELECT count(*) FROM 操作员 WHERE 操作员='bob'"))
        Assert.Null(Cell("Sheet14", "F7"))
    End Sub

    <Fact>
    Public Sub RightsShowEveryModuleAndDecideWhatTheOperatorMayDo()
        Fresh()
        Run("sheet Sheet15", "click <%刷新%>")
        ' Without an operator chosen, the page sends the user to Sheet14.
        Assert.Equal({"请选择操作员！"}, Said)
        Assert.Equal("Sheet14", Host.App.ActiveSheet.Name)
        ' bob gets admin's stored password, so typing "admin" later logs him in.
        Exec("INSERT INTO 操作员 (操作员, 密码) SELECT 'bob', 密码 FROM 操作员 WHERE 操作员='admin'")
        Run("click <%刷新%>", "select F7", "click <%设置权限%>")
        Dim n = CInt(Q("SELECT count(*) FROM 权限模块"))
        Assert.Equal({"Sheet15", "bob"}, {Host.App.ActiveSheet.Name, Cell("Sheet15", "B6")})
        ' Every module is listed from G6 down, with a blank just after the last one.
        Assert.Equal(n, Col("Sheet15", "G", n + 1).TakeWhile(Function(g) g <> "").Count())
        Run("dbl D5")
        Assert.All(Col("Sheet15", "D", n), Sub(d) Assert.Equal("√", d))
        Dim r = 6 + Array.IndexOf(Col("Sheet15", "G", n), "供货单位")
        Run("type H" & r & " √", "click <%保存%>")
        ' The last module row lies at 5 + n, since the list starts at row 6.
        Dim last As String = Cell("Sheet15", "G" & (5 + n))
        Assert.Equal(1L, Q("SELECT count(*) FROM 权限设置 WHERE 操作员='bob' AND 页面名称='" & last & "'"))
        Said.Clear()
        Run("sheet Sheet1", "type I9 bob", "type I11 admin", "click <%登录%>", "click <%基础资料_A%>", "click <%基础资料_B_出货单位%>")
        Assert.Equal("Sheet2", Host.App.ActiveSheet.Name)
        Run("click <%基础资料_B_供货单位%>", "click <%添加%>")
        Assert.Equal("Sheet4", Host.App.ActiveSheet.Name)
        ' Two refusals: one for opening 出货单位, which leaves Sheet2 active, and one for 添加 on 供货单位.
        Assert.Equal(2, Said.Where(Function(s) s.StartsWith("对不起,您暂无权限")).Count())
    End Sub

    <Fact>
    Public Sub ExportWritesTheLastRefreshToAChosenFolder()
        Fresh()
        Exec("INSERT INTO 入库类别 (类别名称) VALUES ('采购'), ('退货')")
        Run("sheet Sheet7", "click <%导出%>")
        ' Export needs an earlier refresh or query.
        Assert.Equal({"请重新刷新或者查询再导出！"}, Said)
        Dim dir = IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "out")).FullName
        Reply(New Action(Of Form)(Sub(f)
                                      ' The folder dialog's form holds its FolderBrowserDialog in
                                      ' a private owner field. Setting DialogResult closes the
                                      ' form as OK.
                                      CType(f.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), FolderBrowserDialog).SelectedPath = dir
                                      f.DialogResult = DialogResult.OK
                                  End Sub))
        Run("type B6 采", "click <%刷新%>", "click <%导出%>")
        Dim file = IO.Directory.GetFiles(dir).Single()
        ' The name is 14 digits followed by the page's table name.
        Assert.Matches("^\d{14}入库类别\.xlsx$", IO.Path.GetFileName(file))
        Dim ws = New Microsoft.Office.Interop.Excel.Application().Workbooks.Open(file).Sheets(1)
        ' Only the filtered row 采购 is exported, so the row after it is empty.
        Assert.Equal({"入库类别", "类别名称", "采购", ""}, {ws.Range("B1").Value, ws.Range("C2").Value, ws.Range("C3").Value, "" & ws.Range("C4").Value})
    End Sub
End Class
