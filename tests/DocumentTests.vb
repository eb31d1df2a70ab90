' Jobs 20 and 21: the inbound (Sheet9) and outbound (Sheet17) document pages, and the rules they rest on.

Public Class DocumentTests
    ''' <summary>
    ''' Compact date as it appears inside document numbers, so a number built from it reads
    ''' RK.&lt;yyyyMMdd&gt;-001.
    ''' </summary>
    Private ReadOnly Today As String = Format(Date.Now, "yyyyMMdd")

    ''' <summary>
    ''' The caller's statements run before the fixed master data, in one command joined by ";". This
    ''' lets a test set counters such as 流水号 before anything is saved. The goods rows give G01 an
    ''' inbound price of 2.5 and an outbound price of 4, and G02 1.5 and 3. These are the prices the
    ''' later assertions trace.
    ''' </summary>
    Private Sub Seed(ParamArray sql() As String)
        Exec(sql.Concat({"INSERT INTO 供货单位 (供货单位, 联系人, 联系电话, 单位地址) VALUES ('甲供货', '张三', '123', '北路')",
                "INSERT INTO 货物信息 (货物编号, 货物名称, 规格型号, 单位, 条码, 入库价, 出库价, 货物分类) VALUES ('G01', '螺丝', 'M3', '个', '690001', 2.5, 4, '五金'), ('G02', '螺母', 'M3', '个', '690002', 1.5, 3, '五金')",
                "INSERT INTO 仓库信息 (仓库名称) VALUES ('一号库')", "INSERT INTO 入库类别 (类别名称) VALUES ('采购入库')",
                "INSERT INTO 出库类别 (类别名称) VALUES ('销售出库')", "INSERT INTO 职员信息 (姓名) VALUES ('李四')"}).ToArray())
    End Sub

    Private Shared Function Ctl(f As Form, name As String) As Object
        ' Searches nested containers too and takes the first match; a missing name throws, so a
        ' renamed control fails the test at once.
        Return f.Controls.Find(name, True)(0)
    End Function

    ' A picker's answer: the grid row holding the text, then 确定.
    Private Shared Function Pick(text As String) As Action(Of Form)
        ' Returned as an Action so Reply can queue it; Harness starts it on the picker form
        ' itself.
        Return Sub(f)
                   Dim g As DataGridView = Ctl(f, "DataGridView1")
                   ' Takes the first row where any cell shows the text, with empty cells compared
                   ' as "". The current cell goes on that row's first visible cell, because
                   ' DataGridView refuses a hidden cell as current.
                   g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells.Cast(Of DataGridViewCell).Any(Function(c) CStr(c.Value & "") = text)).Cells.Cast(Of DataGridViewCell).First(Function(c) c.Visible)
                   Ctl(f, "Button1").PerformClick()
               End Sub
    End Function

    ' 添加 on a document page, then its header through the pickers (k = 入库 / 出库).
    Private Sub Header(sheet As String, k As String)
        ' The page must be active and a new document started before any header picker is clicked.
        Run("sheet " & sheet, "click <%添加%>")
        ' The answers are consumed strictly in dialog order, so they follow the five clicks below:
        ' supplier, category, warehouse, handler, then the date form.
        Reply(Pick("甲供货"), Pick(If(k = "入库", "采购入库", "销售出库")), Pick("一号库"), Pick("李四"),
              New Action(Of Form)(Sub(f)
                                      CType(Ctl(f, "DateTimePicker1"), DateTimePicker).Value = #2024-05-06#
                                      Ctl(f, "Button1").PerformClick()
                                  End Sub))
        ' Each click opens one picker; reordering these breaks the pairing with the queued
        ' answers.
        Run("click <%往来单位%>", "click <%" & k & "类别%>", "click <%" & k & "仓库%>", "click <%经手人%>", "click <%单据日期%>")
    End Sub

    ' A saved document of one line typed by code.
    Private Function Saved(sheet As String, k As String) As String
        Header(sheet, k)
        Run("type D9 G01", "click <%保存%>")
        ' M2 holds the new number, or "系统自动生成" when the save was refused, as the unlicensed test
        ' relies on.
        Return Cell(sheet, "M2")
    End Function

    <Fact>
    Public Sub InboundDocumentIsFilledAndSaved()
        Fresh() : Seed()
        ' Saving a blank document is refused before any header check passes.
        Run("sheet Sheet9", "click <%添加%>", "click <%保存%>")
        Assert.Equal("请选择往来单位！", Said.Last)
        Header("Sheet9", "入库")
        ' One supplier pick also fills its contact, address and phone from the seeded 供货单位 row.
        Assert.Equal({"甲供货", "张三", "北路", "采购入库", "123", "一号库", "李四", "2024-05-06"},
                     {"D3", "D4", "D5", "H3", "H4", "L3", "L4", "L6"}.Select(Function(a) CStr(Cell("Sheet9", a))))
        ' This answer is taken by the goods picker that the double-click on D9 opens.
        Reply(Pick("G01"))
        Run("dbl D9", "type I9 0", "type J9 6")
        ' With quantity 0, typing amount 6 does not change the price: H9 keeps G01's inbound price
        ' of 2.5.
        Assert.Equal(2.5, CDbl(Cell("Sheet9", "H9")))
        Run("type I9 3", "type H9 4", "type D10 G02")
        Assert.Equal({"螺丝", "螺母"}, {Cell("Sheet9", "E9"), Cell("Sheet9", "E10")})
        ' G02 typed into D10 arrives with quantity 1. J9 = 3 × 4 = 12 and J10 = 1 × 1.5 = 1.5. The
        ' footer sums give D20 = 3 + 1 = 4 and G20 = 12 + 1.5 = 13.5.
        Assert.Equal({12.0, 1.5, 4, 13.5}, {"J9", "J10", "D20", "G20"}.Select(Function(a) CDbl(Cell("Sheet9", a))))
        Run("click <%保存%>")
        Dim n = "RK." & Today & "-001"
        Assert.Equal(n, Cell("Sheet9", "M2"))
        Assert.Equal("单据[" & n & "]保存成功!", Said.Last)
        ' Every line row carries the header's number, date and supplier, and 12 + 1.5 sums to
        ' 13.5.
        Assert.Equal(13.5, Q("SELECT sum(金额) FROM 入库明细 WHERE 单据编号='" & n & "' AND 单据日期='2024-05-06' AND 往来单位='甲供货'"))
        Assert.Equal(2L, Q("SELECT count(*) FROM 入库明细"))
    End Sub

    <Fact>
    Public Sub OutboundDocumentIsFilledAndSaved()
        Fresh() : Seed()
        Header("Sheet17", "出库")
        Assert.Equal("销售出库", Cell("Sheet17", "H3"))
        Reply(Pick("G01"))
        Run("dbl D9")
        ' The outbound page prices a picked line at the outbound price: quantity 1 × 4 = 4.
        Assert.Equal(4.0, CDbl(Cell("Sheet17", "J9")))
        Run("type I9 0", "type J9 6")
        Assert.Equal(4.0, CDbl(Cell("Sheet17", "H9")))
        Run("type I9 3")
        ' 3 × 4 = 12, and with one line the footer totals equal that line's quantity and amount.
        Assert.Equal({12.0, 3, 12}, {"J9", "D20", "G20"}.Select(Function(a) CDbl(Cell("Sheet17", a))))
        Run("click <%保存%>")
        ' The outbound prefix is CK, with its own serial starting at 001.
        Dim n = "CK." & Today & "-001"
        Assert.Equal(n, Cell("Sheet17", "M2"))
        Assert.Equal(12.0, Q("SELECT 金额 FROM 出库明细 WHERE 单据编号='" & n & "' AND 货物名称='螺丝' AND 出库类别='销售出库'"))
    End Sub

    ' 待审核 → 审核 (保存 and 删除 grey and idle) → 反审 → 作废 → 复单 with a new number → 删除, journalled by number.
    <Fact>
    Public Sub DocumentStatesFollowItsStatus()
        Fresh() : Seed()
        Dim n = Saved("Sheet9", "入库")
        ' The status shows both in L5 and in the 单据状态 shape.
        Assert.Equal({"待审核", "待审核"}, {Cell("Sheet9", "L5"), Host.App.Sheets("Sheet9").Shapes("单据状态").TextFrame.Characters.Text})
        ' Line cells are locked once the document is saved.
        Assert.True(Host.App.Sheets("Sheet9").Range("D9").Locked)
        Reply("Yes")
        Run("click <%审核%>")
        Assert.Equal("已审核", Q("SELECT DISTINCT 单据状态 FROM 入库明细"))
        Dim k = Said.Count
        Run("click <%保存%>", "click <%删除%>", "click <%修改%>")
        ' An unchanged count shows that these three clicks on an approved document open no message
        ' box at all.
        Assert.Equal(k, Said.Count)
        Assert.Equal(New Object() {"已审核", 1L}, {Cell("Sheet9", "L5"), Q("SELECT count(*) FROM 入库明细")})
        ' These answers go, in order, to the dialogs that 反审 and then 作废 open.
        Reply("Yes", "OK", "Yes")
        Run("click <%反审%>", "click <%作废%>")
        Assert.Equal(New Object() {"已作废", "已作废"}, {Cell("Sheet9", "L5"), Q("SELECT DISTINCT 单据状态 FROM 入库明细")})
        Run("click <%复单%>")
        ' 复单 keeps the lines but resets the number to the placeholder, so the copy is saved as a
        ' new document.
        Assert.Equal({"系统自动生成", "螺丝"}, {Cell("Sheet9", "M2"), Cell("Sheet9", "E9")})
        Run("click <%保存%>")
        ' The same day's inbound serial moves on to 002.
        Dim m = "RK." & Today & "-002"
        Assert.Equal(m, Cell("Sheet9", "M2"))
        Reply("Yes")
        Run("click <%删除%>")
        ' Deleting the copy removes only its rows; the voided original stays, and the log entry
        ' names the deleted number.
        Assert.Equal(New Object() {0L, 1L, 1L}, {Q("SELECT count(*) FROM 入库明细 WHERE 单据编号='" & m & "'"),
                     Q("SELECT count(*) FROM 入库明细 WHERE 单据编号='" & n & "'"), Q("SELECT count(*) FROM 系统日志 WHERE 日志内容='删除入库单[" & m & "]'")})
        Assert.Equal("系统自动生成", Cell("Sheet9", "M2"))
    End Sub

    ' Numbers run per type per day; unlicensed, the 6th of a day is refused.
    <Fact>
    Public Sub NumbersRunPerTypeAndStopAtFiveADayUnlicensed()
        ' Today's inbound counter starts at 4; the outbound counter belongs to another day.
        Fresh() : Seed("INSERT INTO 流水号 VALUES ('" & Format(Date.Now, "yyyy-MM-dd") & "', '入库单据', 4), ('2000-01-01', '出库单据', 3)")
        Assert.Equal("RK." & Today & "-005", Saved("Sheet9", "入库"))
        ' The sixth inbound save of the day is refused, so no number is written.
        Assert.Equal("系统自动生成", Saved("Sheet9", "入库"))
        ' The refusal is the second-to-last message recorded.
        Assert.StartsWith("未获取正版授权一天开单数不能超过5单", Said(Said.Count - 2))
        Assert.Equal(1L, Q("SELECT count(*) FROM 入库明细"))
        ' A counter from an earlier day does not carry over: outbound starts again at 001.
        Assert.Equal("CK." & Today & "-001", Saved("Sheet17", "出库"))
    End Sub

    ' A code that several goods match opens A_货物信息 on either page; the pick fills the first free row.
    <Fact>
    Public Sub ScannedCodeFillsItsRowOnBothPages()
        Fresh() : Seed()
        For Each p In {"Sheet9", "Sheet17"}
            Run("sheet " & p, "click <%添加%>")
            Reply(New Action(Of Form)(Sub(f)
                                          ' "6900" matches both seeded barcodes, so a list of
                                          ' goods opens next instead of a direct fill.
                                          Ctl(f, "TextBox1").Text = "6900"
                                          Ctl(f, "Button1").PerformClick()
                                          f.Close()
                                      End Sub), Pick("G02"))
            Run("click <%扫描条码%>")
            ' The picked goods land in the first free row with quantity 1.
            Assert.Equal({"G02", "螺母", "1"}, {"D9", "E9", "I9"}.Select(Function(a) CStr(Cell(p, a))))
        Next
    End Sub

    ' An .xlsx of lines chosen in the open-file dialog; every ticked line gets its name, price and amount.
    <Fact>
    Public Sub BatchImportFillsEveryTickedRowOnBothPages()
        Fresh() : Seed()
        Dim x = IO.Path.Combine(Folder, "lines.xlsx")
        Using w As New ClosedXML.Excel.XLWorkbook()
            ' G01 has a blank name and G02 the name "x"; price and quantity come from the file.
            w.AddWorksheet("s").Cell("A1").InsertData({({"货物编号", "货物名称", "规格型号", "单位", "单价", "数量"}), ({"G01", "", "", "", "5", "2"}), ({"G02", "x", "", "", "2", "3"})})
            w.SaveAs(x)
        End Using
        For Each p In {"Sheet9", "Sheet17"}
            Run("sheet " & p, "click <%添加%>")
            Reply(New Action(Of Form)(Sub(f)
                                          ' The first empty combo box of the open-file dialog
                                          ' takes the file path.
                                          f.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "").Text = x
                                          f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                                      End Sub),
                  New Action(Of Form)(Sub(f)
                                          CType(Ctl(f, "CheckBox1"), CheckBox).Checked = True
                                          Ctl(f, "Button1").PerformClick()
                                          f.Close()
                                      End Sub))
            Run("click <%批量导入明细%>")
            ' Names come from 货物信息, so "x" becomes 螺母. Amount is price × quantity: 5 × 2 = 10 and
            ' 2 × 3 = 6.
            Assert.Equal({"螺丝", "5", "10", "螺母", "2", "6"}, {"E9", "H9", "J9", "E10", "H10", "J10"}.Select(Function(a) CStr(Cell(p, a))))
        Next
    End Sub

    ' 打印 in the template dialog writes the document's own lines to the printer's file.
    <Fact>
    Public Sub PrintWritesTheDocumentsLines()
        Fresh() : Seed()
        Dim d = IO.Path.Combine(Folder, "print")
        Environment.SetEnvironmentVariable("ELVIVO_PRINT_DIR", d)
        ' This value becomes the printer name, so the output lands in P1.txt.
        Host.App.Sheets("Sheet3").Range("E4").Value = "P1"
        Dim n = Saved("Sheet17", "出库")
        Reply(New Action(Of Form)(Sub(f) Ctl(f, "Button2").PerformClick()))
        Run("click <%打印%>")
        Dim t = IO.File.ReadAllText(IO.Path.Combine(d, "P1.txt"))
        Assert.Contains(n, t)
        ' Detail columns are tab-joined, so the code is followed by its name.
        Assert.Contains("G01" & vbTab & "螺丝", t)
        Assert.Equal(1L, Q("SELECT count(*) FROM 系统日志 WHERE 日志内容='打印出库单[" & n & "]'"))
    End Sub
End Class
