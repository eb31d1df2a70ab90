' Jobs of the main page (Sheet2, A_sh2) and its dialogs, and the workbook's opening and closing.

Public Class MainTests
    ''' <summary>
    ''' Refused is the message shown when an operator lacks the view right for a page, and Free is
    ''' the message the licence-gated jobs show instead of running.
    ''' </summary>
    Const Refused = "对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", Free = "免费版不能使用此功能，仅供学习、演示。请获取正版授权"

    ''' <summary>
    ''' First throws when no button carries exactly this caption, so a misspelt step fails the test
    ''' instead of being skipped silently.
    ''' </summary>
    Private Shared Sub Press(f As Form, text As String)
        f.Controls.OfType(Of Button)().First(Function(b) b.Text = text).PerformClick()
    End Sub

    ' steps: "TextBoxN=text" fills a box, any other text presses that button.
    Private Shared Function Fill(ParamArray steps() As String) As Action(Of Form)
        ' The steps run in order against one form, so a single Fill can script several attempts in
        ' one dialog session, as the wrong-password test does before pressing 关闭.
        Return Sub(f)
                   For Each s In steps
                       ' The control name is the text before the first "=" and the value is
                       ' everything after it, so "TextBox3=" sets an empty string and a folder
                       ' path may itself contain "=".
                       If s.StartsWith("TextBox") Then f.Controls(Split(s, "=")(0)).Text = Mid(s, InStr(s, "=") + 1) Else Press(f, s)
                   Next
               End Sub
    End Function

    ' A grid picker: the first row, then 确定 (the date picker: today).
    Private Shared ReadOnly Pick As Action(Of Form) = Sub(f)
                                                          ' A form without a grid skips the selection. With a
                                                          ' grid, row 0 must exist, and the first visible cell
                                                          ' is chosen because DataGridView rejects a hidden
                                                          ' cell as CurrentCell.
                                                          Dim g = f.Controls.OfType(Of DataGridView)().FirstOrDefault()
                                                          If g IsNot Nothing Then g.CurrentCell = g.Rows(0).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                                                          Fill("确定")(f)
                                                      End Sub

    ''' <summary>
    ''' Switching to Sheet1 first lets a login follow any earlier step, such as a logout from
    ''' Sheet2.
    ''' </summary>
    Private Sub LogIn(user As String, pw As String)
        Run("sheet Sheet1", "type I9 " & user, "type I11 " & pw, "click <%登录%>")
    End Sub

    ''' <summary>
    ''' An item shape is named from its group shape plus "_B_" and the item, so the group must be
    ''' clicked first to show it.
    ''' </summary>
    Private Sub Menu(item As String)
        Run("sheet Sheet2", "click <%系统管理_A%>", "click <%系统管理_B_" & item & "%>")
    End Sub

    Private Function Active() As String
        Return Host.App.ActiveSheet.Name
    End Function

    <Fact>
    Public Sub OpeningTheWorkbookWiresEveryButtonAndShowsTheLogin()
        ' Fresh(False) opens the workbook without logging in, so no operator is stored in Sheet3
        ' C1 and the login sheet is active.
        Fresh(False)
        Assert.Equal("未授权试用版", Host.App.StatusBar)
        Assert.True(String.IsNullOrEmpty(Cell("Sheet3", "C1")))
        Assert.Equal("Sheet1", Active())
        Dim n = 0
        For i = 1 To Host.App.Sheets.Count
            Dim sh = Host.App.Sheets(i)
            For j = 1 To sh.Shapes.Count
                Dim s = sh.Shapes(j)
                ' A shape whose name holds the <%...%> marker must call An in its own sheet's code
                ' module, and any other shape must have no macro at all; n counts the marked
                ' shapes.
                If s.Name Like "*<%*%>*" Then Assert.Equal(sh.CodeName & ".An", s.OnAction) : n += 1 Else Assert.Equal("", s.OnAction)
            Next
        Next
        ' The lower bound keeps the loop from passing when almost no buttons are found.
        Assert.True(n > 100)
    End Sub

    <Fact>
    Public Sub AGroupShowsItsItemsAndAnItemOpensItsPage()
        Fresh()
        ' Opening one group shows its items, hides those of the other groups and gives the open
        ' group a different fill from the rest.
        Run("click <%基础资料_A%>")
        Dim sh = Host.App.Sheets("Sheet2").Shapes
        Assert.True(sh("<%基础资料_B_货物信息%>").Visible)
        Assert.False(sh("<%系统提醒_B_提醒刷新%>").Visible)
        Assert.False(sh("<%系统提醒_B入库单待审核").Visible)
        Assert.Equal(RGB(255, 140, 0), sh("<%基础资料_A%>").Fill.ForeColor.RGB)
        Assert.Equal(RGB(31, 78, 120), sh("<%系统提醒_A%>").Fill.ForeColor.RGB)
        Run("click <%基础资料_B_货物信息%>")
        Assert.Equal("Sheet5", Active())
    End Sub

    <Fact>
    Public Sub ViewRightDecidesForOthersNotForAdminAndLoggedOutGoesToLogin()
        Fresh()
        ' bob gets a copy of admin's password, so he logs in with "admin". In the first flag
        ' column he has √ for 出货单位 and × for 供货单位.
        Exec("INSERT INTO 操作员 (操作员, 密码) SELECT 'bob', 密码 FROM 操作员 WHERE 操作员='admin'",
             "INSERT INTO 权限设置 VALUES ('bob', '出货单位', '√', '×', '×', '×', '×', '×', '×', '×', '×'), ('bob', '供货单位', '×', '√', '√', '√', '×', '×', '×', '√', '×')")
        ' admin has no rights rows at all and still opens 供货单位, so the rights table is not
        ' consulted for admin.
        Run("click <%基础资料_A%>", "click <%基础资料_B_供货单位%>")
        Assert.Equal("Sheet4", Active())
        Menu("注销")
        LogIn("bob", "admin")
        Run("click <%基础资料_A%>", "click <%基础资料_B_供货单位%>")
        ' bob's × keeps him on Sheet2 and produces the single Refused message. The √ on 出货单位 then
        ' opens Sheet10 without a message.
        Assert.Equal("Sheet2", Active())
        Run("click <%基础资料_B_出货单位%>")
        Assert.Equal("Sheet10", Active())
        Assert.Equal({Refused}, Said)
        Menu("注销")
        ' With nobody logged in, a group click on Sheet2 goes back to the login sheet instead of
        ' opening the group.
        Run("sheet Sheet2", "click <%基础资料_A%>")
        Assert.Equal("Sheet1", Active())
    End Sub

    ' Goods G1 too low, G3 too high, G2 and G4 normal; only approved lines count toward stock.
    <Fact>
    Public Sub RemindersCountTheDataAndOpenTheirListsFiltered()
        Fresh()
        Exec("INSERT INTO 货物信息 (货物编号, 货物名称, 最低库存, 最高库存) VALUES ('G1','甲',10,100), ('G2','乙',0,0), ('G3','丙',1,5), ('G4','丁',10,100)",
             "INSERT INTO 入库明细 (单据编号, 单据日期, 单据状态, 货物编号, 数量, 金额) VALUES ('R1','2024-01-02','已审核','G1',5,5), ('R1','2024-01-02','已审核','G3',50,50), ('R1','2024-01-02','已审核','G4',50,50), " &
             "('R2','2024-01-03','待审核','G2',7,7), ('R2','2024-01-03','待审核','G1',100,100), ('R3','2024-01-04','待审核','G2',1,1), ('R4','2024-01-04','已作废','G1',1000,1)",
             "INSERT INTO 出库明细 (单据编号, 单据日期, 单据状态, 货物编号, 数量, 金额) VALUES ('C1','2024-01-05','已审核','G3',10,10), ('C2','2024-01-05','待审核','G4',45,45)")
        ' The expected counts follow from the seed: G1 has 5 approved and is below 10, and G3 has
        ' 50−10=40 and is above 5. Pending docs R2 and R3 count once each, though R2 has two
        ' lines, and C2 is the only pending outbound document.
        Run("click <%基础资料_A%>", "click <%系统提醒_A%>")
        Dim sh = Host.App.Sheets("Sheet2").Shapes
        Assert.Equal({"2", "2", "1"}, {"库存报警", "入库单待审核", "出库单待审核"}.Select(Function(x) CStr(sh("<%系统提醒_B_" & x & "%>").TextFrame.Characters.Text)))
        Run("click <%系统提醒_B_库存报警%>")
        ' The alarm list filters its status cell B18 on "过", which matches both flagged states,
        ' and row 8 stays empty after the two flagged goods.
        Assert.Equal({"Sheet20", "过", "G1", "G3", Nothing}, {Active(), Cell("Sheet20", "B18"), Cell("Sheet20", "E6"), Cell("Sheet20", "E7"), Cell("Sheet20", "E8")})
        Run("sheet Sheet2", "click <%系统提醒_B_入库单待审核%>")
        Assert.Equal({"Sheet12", "待审核", "R2", "R3", "共查询到2条记录。"}, {Active(), Cell("Sheet12", "B18"), Cell("Sheet12", "E6"), Cell("Sheet12", "E7"), Cell("Sheet12", "A3")})
        Run("sheet Sheet2", "click <%系统提醒_B_出库单待审核%>")
        Assert.Equal({"Sheet18", "C2", "共查询到1条记录。"}, {Active(), Cell("Sheet18", "E6"), Cell("Sheet18", "A3")})
        ' R5 is added after the counts are drawn, so only 提醒刷新 can raise the pending inbound count
        ' from 2 to 3.
        Exec("INSERT INTO 入库明细 (单据编号, 单据状态) VALUES ('R5','待审核')")
        Run("sheet Sheet2", "click <%系统提醒_B_提醒刷新%>")
        Assert.Equal("3", sh("<%系统提醒_B_入库单待审核%>").TextFrame.Characters.Text)
        ' This is the only message, so none of the reminder clicks above showed one.
        Assert.Equal({"状态已刷新！"}, Said)
    End Sub

    <Fact>
    Public Sub ChangedPasswordLogsInAndTheOldOneNoLonger()
        Fresh()
        ' Reply queues the dialog script before Menu opens the dialog; TextBox1 takes the old
        ' password and TextBox2 and TextBox3 take the new one twice.
        Reply(Fill("TextBox1=admin", "TextBox2=neu", "TextBox3=neu", "确定"))
        Menu("修改密码")
        Menu("注销")
        LogIn("admin", "admin")
        Assert.Equal("Sheet1", Active())
        LogIn("admin", "neu")
        Assert.Equal("Sheet2", Active())
        Assert.Equal({"修改成功！", "登录失败！请检查账号是否正确"}, Said)
    End Sub

    <Fact>
    Public Sub WrongOldPasswordOrMismatchChangesNothing()
        Fresh()
        ' Only one operator row exists here, so this reads admin's stored password for the final
        ' comparison.
        Dim old = Q("SELECT 密码 FROM 操作员")
        ' One dialog session tries a wrong old password, then mismatched new ones, then blank new
        ' ones, and finally closes. Each attempt adds its own message in that order.
        Reply(Fill("TextBox1=nope", "TextBox2=neu", "TextBox3=neu", "确定", "TextBox1=admin", "TextBox3=new", "确定", "TextBox3=", "TextBox2=", "确定", "关闭"))
        Menu("账号管理")
        Assert.Equal({"原密码错误！", "两次输入的新密码不一致！", "新密码不能为空！"}, Said)
        Assert.Equal(old, Q("SELECT 密码 FROM 操作员"))
    End Sub

    <Fact>
    Public Sub ActivationShowsTheMachineCodeAndRefusesAWrongCode()
        Fresh()
        ' The expected machine code is the MD5 of the disk Identifier value read from the
        ' registry, as upper-case hex with the dashes removed, keeping the 16 characters from
        ' index 8.
        Dim id = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\Scsi\Scsi Port 0\Scsi Bus 0\Target Id 0\Logical Unit Id 0").GetValue("Identifier")
        Dim md5 = BitConverter.ToString(Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(id))).Replace("-", "").Substring(8, 16)
        Dim shown = ""
        Reply(New Action(Of Form)(Sub(f)
                                      shown = f.Controls("TextBox1").Text
                                      ' The machine code itself is entered as the activation code,
                                      ' so it must be refused, leaving Sheet3 C2 empty and the
                                      ' status bar unchanged.
                                      Fill("TextBox2=" & md5, "激活", "关闭")(f)
                                  End Sub))
        Menu("正版授权")
        Assert.Equal(md5, shown)
        Assert.Equal({"激活码错误！"}, Said)
        Assert.True(String.IsNullOrEmpty(Cell("Sheet3", "C2")))
        Assert.Equal("未授权试用版", Host.App.StatusBar)
    End Sub

    <Fact>
    Public Sub InitializationClearsDocumentsSerialsAndJournalOnlyAfterYes()
        Fresh()
        Exec("INSERT INTO 入库明细 (单据编号) VALUES ('R1')", "INSERT INTO 出库明细 (单据编号) VALUES ('C1')", "INSERT INTO 流水号 VALUES ('2024-01-02','入库单据',3)",
             "INSERT INTO 货物信息 (货物编号) VALUES ('G1')")
        ' Each table holds at most one row here, so the concatenated counts form one digit per
        ' table. The journal starts at 1 because of the login entry.
        Const Counts = "SELECT (SELECT count(*) FROM 入库明细) || (SELECT count(*) FROM 出库明细) || (SELECT count(*) FROM 流水号) || (SELECT count(*) FROM 系统日志) || (SELECT count(*) FROM 货物信息)"
        ' Answering No keeps every table. After Yes, the documents and serials are cleared, the
        ' journal keeps only the initialization entry, and the goods are kept, giving "00011".
        Reply(Fill("初始化", "关闭"), "No")
        Menu("系统初始化")
        Assert.Equal("11111", Q(Counts))
        Reply(Fill("初始化"), "Yes")
        Menu("系统初始化")
        Assert.Equal("00011", Q(Counts))
        Assert.Equal("系统初始化", Q("SELECT 日志内容 FROM 系统日志"))
        ' The three messages are the two confirmation prompts and the final success message.
        Assert.Equal({3, "系统初始化成功！"}, {Said.Count, Said.Last()})
    End Sub

    <Fact>
    Public Sub SettingsSaveThePrefixesAndTheNextDocumentUsesThem()
        Fresh()
        Exec("INSERT INTO 供货单位 (供货单位) VALUES ('甲')", "INSERT INTO 入库类别 (类别名称) VALUES ('采购')", "INSERT INTO 仓库信息 (仓库名称) VALUES ('一号库')",
             "INSERT INTO 货物信息 (货物编号, 货物名称, 入库价) VALUES ('G1','甲',2)")
        Dim loaded = ""
        Reply(New Action(Of Form)(Sub(f)
                                      loaded = f.Controls("TextBox1").Text & f.Controls("TextBox2").Text
                                      Fill("TextBox1=JH", "TextBox2=FH", "保存")(f)
                                  End Sub))
        Menu("系统设置")
        ' The dialog first shows the stored prefixes RK and CK, then saves JH and FH.
        Assert.Equal("RKCK", loaded)
        Assert.Equal("JH|FH", Q("SELECT (SELECT 前缀 FROM 单据前缀 WHERE 单据名称='入库单据') || '|' || (SELECT 前缀 FROM 单据前缀 WHERE 单据名称='出库单据')"))
        ' Each Pick answers one picker in click order: partner, category and warehouse each take
        ' the only seeded row, and the date picker takes today.
        Reply(Pick, Pick, Pick, Pick)
        Run("sheet Sheet9", "click <%往来单位%>", "click <%入库类别%>", "click <%入库仓库%>", "click <%单据日期%>", "type D9 G1", "type I9 3", "click <%保存%>")
        ' A new document number is the prefix, a dot, today as yyyyMMdd and a three-digit serial,
        ' which is 001 for the first inbound document of the day.
        Assert.Equal("JH." & Format(Now, "yyyyMMdd") & "-001", Cell("Sheet9", "M2"))
        Assert.Equal(1L, Q("SELECT count(*) FROM 入库明细 WHERE 单据编号 LIKE 'JH.%' AND 入库仓库='一号库'"))
    End Sub

    <Fact>
    Public Sub BackupAndRestoreNeedALicenceThatNoCodePasses()
        Fresh()
        ' A value in Sheet3 C2, the cell a successful activation would fill, is not enough: both
        ' jobs still show the free-version message and journal nothing.
        Host.App.Sheets("Sheet3").Range("C2").Value = "0123456789ABCDEF"
        Menu("数据备份")
        Run("click <%系统管理_B_数据还原%>")
        Assert.Equal({Free, Free}, Said)
        Assert.Equal(0L, Q("SELECT count(*) FROM 系统日志 WHERE 日志内容 LIKE '数据%'"))
    End Sub

    <Fact>
    Public Sub BackupDialogCopiesTheDatabaseIntoTheChosenFolder()
        Fresh()
        Dim dir = IO.Path.Combine(Folder, "bak")
        IO.Directory.CreateDirectory(dir)
        ' The first 备份 press with no folder set only prompts. The script then fills the folder and
        ' presses again.
        Reply(Fill("备份", "TextBox1=" & dir, "备份"))
        ' The form is built and shown modally here, without the menu, so the queued script runs
        ' against it.
        Using f As New elvivo.B_数据备份
            f.ShowDialog()
        End Using
        Assert.Equal("请选择备份文件夹！", Said(0))
        Dim copy = IO.Directory.GetFiles(dir).Single()
        ' The copy is named "data" plus 14 digits and must match the live database file in size.
        Assert.Matches("data\d{14}\.mdb$", copy)
        Assert.Equal(New IO.FileInfo(IO.Path.Combine(Folder, "Data", "data.mdb")).Length, New IO.FileInfo(copy).Length)
        Assert.Equal(1L, Q("SELECT count(*) FROM 系统日志 WHERE 日志内容='数据备份'"))
    End Sub

    <Fact>
    Public Sub LogOutClearsTheListPagesAndJournalsIt()
        Fresh()
        Exec("INSERT INTO 供货单位 (供货单位) VALUES ('甲')")
        ' A filter typed into B6 and refreshed fills F6, so the logout can be seen clearing both
        ' cells.
        Run("sheet Sheet4", "type B6 甲", "click <%刷新%>")
        Assert.Equal("甲", Cell("Sheet4", "F6"))
        Menu("注销")
        Assert.Equal({"Sheet1", Nothing, Nothing, Nothing}, {Active(), Cell("Sheet4", "B6"), Cell("Sheet4", "F6"), Cell("Sheet3", "C1")})
        Assert.Equal(1L, Q("SELECT count(*) FROM 系统日志 WHERE 日志内容='退出系统'"))
    End Sub

    <Fact>
    Public Sub QuitAnsweredNoKeepsRunningAndYesLogsOut()
        Fresh()
        Reply("No")
        ' Run returns a value when the quit is cancelled and Nothing when it goes ahead, and the
        ' same question is asked both times.
        Assert.NotNull(Run("quit"))
        Assert.Equal({"Sheet2", "admin"}, {Active(), Cell("Sheet3", "C1")})
        Reply("Yes")
        Assert.Null(Run("quit"))
        Assert.Equal("Sheet1", Active())
        Assert.True(String.IsNullOrEmpty(Cell("Sheet3", "C1")))
        Assert.Equal({"是否要退出系统？", "是否要退出系统？"}, Said)
    End Sub
End Class
