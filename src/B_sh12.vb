''' <summary>
''' Exposed to COM, the class drives an Excel worksheet that lists goods-receipt documents (入库单)
''' read from the 入库明细 table, and it reacts to toolbar actions and double-clicks on that sheet. CZ
''' takes an action string such as "&lt;%刷新%&gt;", first reads the sheet's D5:R block into A1 and
''' derives r from it, then branches on the action. Refresh builds a grouped query from the filter
''' cells in column B, writes the result from D6 and formats it. Review, un-review, void and delete
''' act on rows ticked with √ in column D and then rerun the refresh. The double-click handler ticks
''' or clears single rows or all rows, and opens a date picker for B6 and B7, while both entry
''' points fetch the running Excel instance into the shared field vbt and DCSQL keeps the last
''' refresh query for export.
''' </summary>
<ComClass("96aa4d9d-21e9-4d61-abcf-70c9ba7f09e8", "e2711142-8bf5-45c6-8b93-99f95ec09403", "e8e2d28d-3ccd-458f-a838-99a29ddb0391")>
Public Class B_sh12

    Public Const ClassId As String = "96aa4d9d-21e9-4d61-abcf-70c9ba7f09e8"
    Public Const InterfaceId As String = "e2711142-8bf5-45c6-8b93-99f95ec09403"
    Public Const EventsId As String = "e8e2d28d-3ccd-458f-a838-99a29ddb0391"

    ''' <summary>
    ''' Late-bound handle to the running Excel application; each entry point reassigns it with
    ''' GetObject before touching any sheet.
    ''' </summary>
    Dim vbt
    ''' <summary>
    ''' SQL text of the most recent &lt;%刷新%&gt; run on this instance, reused by &lt;%导出%&gt;; until
    ''' a refresh has run here it is Nothing.
    ''' </summary>
    Dim DCSQL As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A is either a bare word such as 返回 or a name wrapped as &lt;%名称%&gt;; a value no branch
    ''' matches still reads the sheet but does nothing else.
    ''' </summary>
    Public Sub CZ(ByVal A As String)
        Dim s1 As String, s2 As String, s3 As String, s4 As String, s5 As String, ss1 As String, ss2 As String, ss3 As String
        ' GetObject with no path attaches to an Excel that is already running; without one it
        ' raises an error, and CZ has no handler, so the error goes to the caller.
        vbt = GetObject(, "Excel.Application")

        ' Sheet3!C1 holds the name later written into 审核人; when it is blank nothing else runs and
        ' sheet1 is activated instead.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
        Else
            Dim A1 As Object, r As String, i As Integer, xsb As Object

            xsb = vbt.ActiveSheet

            ' Reads header row 5 and the data rows from D to R into one array, down to the row
            ' End(3) reaches from D65300 plus five spare rows. A1(1, …) is the header, so array
            ' row i maps to sheet row i + 4, column 1 is the tick in D and column 2 the document
            ' number in E.
            A1 = xsb.Range("D5:R" & xsb.Range("D65300").End(3).Row + 5).Value

            '-----从函数库文件（ZDY_mk）中获取 HBt函数 的代码
            r = HBt(A1)

            xsb = Nothing

            ' Branches that look up a column use Zbt(name, r) as a 1-based index into the D..R
            ' block, so adding 3 gives the sheet column number: index 1 is D, column 4. r is built
            ' before any rows change, so it reflects header row 5 as it stood at the call.
            Select Case A
                ' 返回 only performs the shared read above; the branch itself is empty.
                Case "返回"

                Case "<%批量勾选%>"
                    Dim q As Object

                    q = vbt.ActiveSheet
                    ' Walks the selected rows top to bottom, flipping each between ticked and
                    ' cleared; the first row above 6 ends the whole Sub, so a selection starting
                    ' in the header toggles nothing.
                    For i = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1 '行数是根据指定好的坐标
                        If i < 6 Then
                            Exit Sub
                        End If
                        ' J and s bracket each row's change; the same pair surrounds the bulk
                        ' sheet edits elsewhere in this class.
                        Call SQL_mk.J()
                        If q.Cells(i, "D").Value = "√" Then
                            q.Range("D" & i & ":R" & i).Interior.ColorIndex = 0 '设置单元格背景颜色为白色
                            q.Cells(i, "D").Value = ""

                        Else
                            q.Range("D" & i & ":R" & i).Interior.ColorIndex = 37 '设置单元格背景颜色为蓝色
                            q.Cells(i, "D").Value = "√"
                        End If
                        Call SQL_mk.s()
                    Next
                    q = Nothing
                Case "<%查看%>"
                    ' The inner Split pair pulls the bare action name out of A, e.g. "<%查看%>"
                    ' split on "<%" gives "查看%>", then split on "%>" gives "查看", which is checked
                    ' as a right on 入库单.
                    If SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then  '权限验证
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    Dim q As Object
                    q = vbt.ActiveSheet
                    ' Uses the active cell's row rather than the ticks; the row must be a data row
                    ' (6 or below) with a document number in E.
                    If vbt.Selection.Row < 6 Or CStr(q.Range("E" & vbt.Selection.Row).Value) = "" Then
                        MsgBox("请选择需要修改的单据信息！" & vbLf & vbLf & "注:该功能无需勾选,请用鼠标点击需要修改的单据行即可。", vbExclamation)
                        Exit Sub
                    End If
                    Dim 单号 As String
                    单号 = q.Range("E" & vbt.Selection.Row).Value
                    ' DKsheet is called with 入库单 before a new A_sh9 is handed the document number
                    ' through DJ.
                    Call SQL_mk.DKsheet("入库单")
                    Dim pp As A_sh9
                    pp = New A_sh9
                    pp.DJ(单号)
                    q = Nothing
                Case "<%刷新%>"
                    Dim sheet As Object
                    sheet = vbt.ActiveSheet
                    ' Len of the trimmed text serves as a truth value: any non-blank B6 adds a
                    ' lower date bound, and a value that is not a date stops the refresh before
                    ' any SQL runs.
                    If Len(LTrim(RTrim(sheet.range("B6").Value))) Then
                        If IsDate(sheet.range("B6").Value) Then
                            s1 = s1 & " and  单据日期>=" & SQL_mk.QRf("日期") & Format(CDate(sheet.range("B6").Value), "yyyy-MM-dd") & SQL_mk.QRf("日期") '其中（QRf是单引号  日期是括号内的数值）
                        Else
                            MsgBox("起始日期输入格式有误！", vbExclamation)
                            Exit Sub
                        End If
                    End If
                    If Len(LTrim(RTrim(sheet.range("B7").Value))) Then
                        If IsDate(sheet.range("B7").Value) Then
                            s1 = s1 & " and 单据日期<=" & SQL_mk.QRf("日期") & Format(CDate(sheet.range("B7").Value), "yyyy-MM-dd") & SQL_mk.QRf("日期") '其中（QRf是单引号  日期是括号内的数值）
                        Else
                            MsgBox("结束日期输入格式有误！", vbExclamation)
                            Exit Sub
                        End If
                    End If
                    ' Each non-blank filter cell from B8 down adds a LIKE '%text%' term; doubling
                    ' single quotes keeps a value such as a'b inside one quoted literal. B18 is
                    ' skipped when it reads 全部.
                    If sheet.range("B8").Value <> "" Then s1 = s1 & "  and  单据编号  like '%" & Replace(sheet.range("B8").Value, "'", "''") & "%' "
                    If sheet.range("B9").Value <> "" Then s1 = s1 & "  and  往来单位  like '%" & Replace(sheet.range("B9").Value, "'", "''") & "%' "
                    If sheet.range("B10").Value <> "" Then s1 = s1 & "  and  经手人  like '%" & Replace(sheet.range("B10").Value, "'", "''") & "%' "
                    If sheet.range("B11").Value <> "" Then s1 = s1 & "  and   制单人   like '%" & Replace(sheet.range("B11").Value, "'", "''") & "%' "
                    If sheet.range("B12").Value <> "" Then s1 = s1 & "  and   审核人  like '%" & Replace(sheet.range("B12").Value, "'", "''") & "%' "
                    If sheet.range("B13").Value <> "" Then s1 = s1 & "  and  经手人  like '%" & Replace(sheet.range("B13").Value, "'", "''") & "%' "
                    If sheet.range("B14").Value <> "" Then s1 = s1 & "  and  入库仓库  like '%" & Replace(sheet.range("B14").Value, "'", "''") & "%' "
                    If sheet.range("B15").Value <> "" Then s1 = s1 & "  and  入库类别  like '%" & Replace(sheet.range("B15").Value, "'", "''") & "%' "
                    If sheet.range("B16").Value <> "" Then s1 = s1 & "  and   订单号  like '%" & Replace(sheet.range("B16").Value, "'", "''") & "%' "
                    If sheet.range("B17").Value <> "" Then s1 = s1 & "  and   单据批注  like '%" & Replace(sheet.range("B17").Value, "'", "''") & "%' "
                    If sheet.range("B18").Value <> "" And sheet.range("B18").Value <> "全部" Then s1 = s1 & "  and   单据状态  like '%" & Replace(sheet.range("B18").Value, "'", "''") & "%' "

                    Dim Gg As String
                    With sheet.range("B20")
                        If .Value <> "" Then s1 = s1 & "  and   货物编号  like '%" & Replace(.Value, "'", "''") & "%' "
                    End With
                    With sheet.range("B21")
                        If .Value <> "" Then s1 = s1 & "  and   货物名称  like '%" & Replace(.Value, "'", "''") & "%' "
                    End With
                    With sheet.range("B22")
                        If .Value <> "" Then s1 = s1 & "  and   规格型号  like '%" & Replace(.Value, "'", "''") & "%' "
                    End With
                    With sheet.range("B23")
                        If .Value <> "" Then s1 = s1 & "  and   单位  like '%" & Replace(.Value, "'", "''") & "%' "
                    End With
                    With sheet.range("B30")
                        If .Value <> "" Then s1 = s1 & "  and   货物分类  like '%" & Replace(.Value, "'", "''") & "%' "
                    End With
                    ' Gg names the column that the next three range cells compare on, first 数量 and
                    ' later 金额.
                    Gg = "数量"
                    With sheet.range("B24")
                        ' Each bound feeds two strings: s4 compares the group SUM for the HAVING
                        ' clause of the per-document rows, s3 compares single detail rows for the
                        ' 合计 row. Val gives the leading number of the text and 0 when there is
                        ' none, e.g. 10abc gives 10, abc gives 0.
                        If .Value <> "" Then s4 = s4 + "  and  sum(" & Gg & ") > " & Val(.Value) : s3 = s3 + "  and  " & Gg & " > " & Val(.Value)
                    End With
                    With sheet.range("B25")
                        If .Value <> "" Then s4 = s4 + "  and  sum(" & Gg & ") < " & Val(.Value) : s3 = s3 + "  and  " & Gg & " < " & Val(.Value)
                    End With
                    With sheet.range("B26")
                        If .Value <> "" Then s4 = s4 + "  and  sum(" & Gg & ") = " & Val(.Value) : s3 = s3 + "  and  " & Gg & " = " & Val(.Value)
                    End With
                    Gg = "金额"
                    With sheet.range("B27")
                        If .Value <> "" Then s4 = s4 + "  and  sum(" & Gg & ") > " & Val(.Value) : s3 = s3 + "  and  " & Gg & " > " & Val(.Value)
                    End With
                    With sheet.range("B28")
                        If .Value <> "" Then s4 = s4 + "  and  sum(" & Gg & ") < " & Val(.Value) : s3 = s3 + "  and  " & Gg & " < " & Val(.Value)
                    End With
                    With sheet.range("B29")
                        If .Value <> "" Then s4 = s4 + "  and  sum(" & Gg & ") = " & Val(.Value) : s3 = s3 + "  and  " & Gg & " = " & Val(.Value)
                    End With
                    ' Mid from position 6 drops the leading two spaces and "and" (5 characters),
                    ' e.g. "  and  sum(数量) > 5" becomes " Having   sum(数量) > 5".
                    If s4 <> "" Then s4 = " Having " & Mid(s4, 6, Len(s4)) : s5 = s5 & s4
                    ' The empty first column lines up with the tick column D, so 单据编号 lands in E,
                    ' the column the other branches read as the document number.
                    s2 = s2 & " SELECT      null as ' ', 单据编号, 单据日期, 往来单位,入库类别,入库仓库, SUM(数量) AS 总数量, SUM(金额) AS 总金额, 经手人, 制单人,制单时间,审核人,审核时间,单据批注, 单据状态 "
                    s2 = s2 & " FROM  入库明细  where  单据编号 is  not null  " & s1
                    s2 = s2 & " GROUP BY 单据日期, 单据编号, 单据状态, 往来单位,入库类别, 入库仓库, 经手人, 单据批注, 制单人, 审核人,制单时间,审核时间"
                    s2 = s2 & s5 '条件
                    ' UNION ALL appends one 合计 row summing all filtered detail lines, with 合计：
                    ' placed in the 入库仓库 column.
                    s2 = s2 & " Union ALL"
                    s2 = s2 & " SELECT      null as ' ', null, null, null,null,'合计：', SUM(数量) AS 总数量, SUM(金额) AS 总金额, null, null,null,null,null,null, null "
                    s2 = s2 & " FROM  入库明细  where  单据编号 is  not null  " & s1
                    s2 = s2 & s3  '合计的条件
                    DCSQL = s2

                    ' D5 is reset to 全选 because the fresh rows come back unticked, then the old
                    ' result rows are deleted with seven rows to spare beyond UsedRange.
                    Call SQL_mk.J()
                    sheet.range("D5") = "全选"  '替换表头勾选栏
                    sheet.Range("D6:R" & sheet.UsedRange.Rows.count + 7).Delete()

                    ' If XSQL fails, s is still called before leaving, and the sheet stays cleared
                    ' with no results.
                    If SQL_mk.XSQL(s2, True, sheet.range("D6")) = False Then SQL_mk.s() : Exit Sub '显示查询的清单
                    ' Borders and alignment cover header row 5 through one row past the last
                    ' filled E row.
                    With sheet.Range("D5:R" & sheet.Range("E65000").End(3).Row + 1)
                        .Borders.LineStyle = 1
                        .HorizontalAlignment = 3
                        .RowHeight = 20
                        .Borders.ColorIndex = 15
                    End With
                    ' SQL_mk.count minus one is reported, leaving out the 合计 row that the UNION
                    ' adds.
                    sheet.Range("A3") = "共查询到" & SQL_mk.count - 1 & "条记录。"
                    ' Number formats go on whole columns located by header name, so they follow
                    ' the columns if the header order changes.
                    sheet.Columns(SQL_mk.CNtoW(Zbt("单据日期", r) + 3) & ":" & SQL_mk.CNtoW(Zbt("单据日期", r) + 3)).NumberFormatLocal = "YYYY-MM-DD"
                    sheet.Columns(SQL_mk.CNtoW(Zbt("制单时间", r) + 3) & ":" & SQL_mk.CNtoW(Zbt("制单时间", r) + 3)).NumberFormatLocal = "yyyy-MM-dd HH:mm:ss"
                    sheet.Columns(SQL_mk.CNtoW(Zbt("审核时间", r) + 3) & ":" & SQL_mk.CNtoW(Zbt("审核时间", r) + 3)).NumberFormatLocal = "yyyy-MM-dd HH:mm:ss"
                    sheet.Columns(SQL_mk.CNtoW(Zbt("总数量", r) + 3) & ":" & SQL_mk.CNtoW(Zbt("总数量", r) + 3)).NumberFormatLocal = "0.000"
                    sheet.Columns(SQL_mk.CNtoW(Zbt("总金额", r) + 3) & ":" & SQL_mk.CNtoW(Zbt("总金额", r) + 3)).NumberFormatLocal = "0.00"
                    ' Marks 待审核 status cells; after SetFirstPriority the newly added rule is
                    ' FormatConditions(1), which is why the Interior settings address index 1.
                    With sheet.Range(SQL_mk.CNtoW(Zbt("单据状态", r) + 3) & "6:" & SQL_mk.CNtoW(Zbt("单据状态", r) + 3) & SQL_mk.count + 6)
                        .FormatConditions.Add(Type:=1, Operator:=3, Formula1:="=""待审核""")
                        .FormatConditions(.FormatConditions.count).SetFirstPriority()
                        With .FormatConditions(1).Interior
                            .PatternColorIndex = 1
                            .ColorIndex = 33
                            .TintAndShade = 0
                        End With
                    End With
                    ' Same pattern for 已作废: added last and moved first, it takes index 1 and the
                    ' 待审核 rule moves to index 2.
                    With sheet.Range(SQL_mk.CNtoW(Zbt("单据状态", r) + 3) & "6:" & SQL_mk.CNtoW(Zbt("单据状态", r) + 3) & SQL_mk.count + 6)
                        .FormatConditions.Add(Type:=1, Operator:=3, Formula1:="=""已作废""")
                        .FormatConditions(.FormatConditions.count).SetFirstPriority()
                        With .FormatConditions(1).Interior
                            .PatternColorIndex = 1
                            .ColorIndex = 3
                            .TintAndShade = 0
                        End With
                    End With
                    Call SQL_mk.s()
                    sheet.Range("F6").Select()
                    sheet = Nothing
                Case "<%查询%>"
                    ' 查询 reruns 刷新 through a recursive call and only adds a completion message.
                    CZ("<%刷新%>")
                    MsgBox("查询完成！", vbInformation)
                Case "<%添加%>"
                    If SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then  '权限验证
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    Call SQL_mk.DKsheet("入库单")
                    Dim p As A_sh9
                    p = New A_sh9
                    p.ANN("<%添加%>")
                Case "<%打印%>"
                    If SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then  '权限验证
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    Dim q As Object
                    q = vbt.ActiveSheet
                    ' Like 查看, printing takes the active row's document number in E, not the
                    ' ticks.
                    If vbt.Selection.Row < 6 Or q.Range("E" & vbt.Selection.Row).Value = "" Then
                        MsgBox("请选择需要打印的单据信息！" & vbLf & vbLf & "注:该功能无需勾选,请用鼠标点击需要打印的单据行即可。", vbExclamation)
                        Exit Sub
                    End If
                    Dim ppp As A_票据模板
                    ppp = New A_票据模板
                    ppp.DX("入库单", q.Range("E" & vbt.Selection.Row).Value)
                    q = Nothing
                Case "<%作废%>"
                    If SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then  '权限验证
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    ' Any answer other than Yes cancels before the array is scanned.
                    If MsgBox("是否要作废勾选的单据？" & vbLf & "注：该操作系统只能作废【单据状态为已审核与待审核】的单据" & vbLf & vbLf & "是否继续！", vbYesNo) <> vbYes Then Exit Sub
                    ' Starts at 2 to skip the header row in A1. Qualifying rows are ticked and in
                    ' 已审核 or 待审核; their numbers collect in ss1 as quoted, comma-terminated items,
                    ' e.g. 'R1','R2',.
                    For i = 2 To UBound(A1)
                        If A1(i, 1) = "√" And (A1(i, Zbt("单据状态", r)) = "已审核" Or A1(i, Zbt("单据状态", r)) = "待审核") Then
                            If A1(i, 2) <> "" Then ss1 = ss1 & "'" & Replace(A1(i, 2), "'", "''") & "'" & ","
                            ss2 = ss2 & "D" & i + 4 & ":" & "R" & i + 4 & ","
                        End If
                    Next
                    If ss1 = "" Then MsgBox("暂无可作废数据！", vbExclamation) : Exit Sub
                    If ss1 <> "" Then
                        ' Drops the trailing comma: 'R1','R2', becomes 'R1','R2'.
                        ss1 = Mid(ss1, 1, Len(ss1) - 1)

                        ' ss3 is a list of field{…}| segments passed to SQL_CHISHENGLONG, which
                        ' returns the UPDATE text; here 审核人 takes the Sheet3!C1 name and 审核时间 the
                        ' QRf("系统时间") value.
                        ss3 = ss3 & "审核人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"

                        ss3 = ss3 & "审核时间{X" & SQL_mk.QRf("系统时间") & "}|"

                        ss3 = ss3 & "单据状态{W已作废}|"
                        ' The WHERE repeats the status test, so a document whose status in the
                        ' table no longer matches is left alone.
                        s2 = SQL_mk.SQL_CHISHENGLONG("更新", ss3, "入库明细") & " where 单据编号 in (" & ss1 & ")  and (单据状态='已审核' or 单据状态='待审核')"
                        If SQL_mk.SSQL(s2) = False Then Exit Sub
                        ' The journal text strips the quotes, e.g. 'R1','R2' gives 作废入库单[R1,R2].
                        RZ = "作废入库单[" & Replace(Replace(ss1, "or", ","), "'", "") & "]"
                        Call SQL_mk.Journal(RZ)
                    End If
                    ' The refresh shows the new statuses; a failed SSQL exits earlier, with no
                    ' journal entry and no refresh.
                    CZ("<%刷新%>")
                    MsgBox("作废成功！", vbInformation)
                Case "<%反审%>"
                    If SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then  '权限验证
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If

                    If MsgBox("是否要反审勾选的单据？" & vbLf & "注：该操作系统只能反审【单据状态为已审核与已作废】的单据" & vbLf & vbLf & "是否继续！", vbYesNo) <> vbYes Then Exit Sub
                    For i = 2 To UBound(A1)
                        ' Un-review accepts ticked 已审核 and 已作废 rows and sets them back to 待审核,
                        ' with 审核人 and 审核时间 given blank segment values below.
                        If A1(i, 1) = "√" And (A1(i, Zbt("单据状态", r)) = "已审核" Or A1(i, Zbt("单据状态", r)) = "已作废") Then
                            If A1(i, 2) <> "" Then ss1 = ss1 & "'" & Replace(A1(i, 2), "'", "''") & "'" & ","
                            ss2 = ss2 & "D" & i + 4 & ":" & "R" & i + 4 & ","
                        End If
                    Next
                    If ss1 = "" Then MsgBox("暂无可反审数据！", vbExclamation) : Exit Sub
                    If ss1 <> "" Then
                        ss1 = Mid(ss1, 1, Len(ss1) - 1)

                        ss3 = ss3 & "审核人{W }|"

                        ss3 = ss3 & "审核时间{X}|"

                        ss3 = ss3 & "单据状态{W待审核}|"
                        s2 = SQL_mk.SQL_CHISHENGLONG("更新", ss3, "入库明细") & " where 单据编号 in (" & ss1 & ")  and (单据状态='已审核' or 单据状态='已作废')"
                        If SQL_mk.SSQL(s2) = False Then Exit Sub
                    End If
                    CZ("<%刷新%>")
                    ' Unlike 作废 and 审核, the journal entry here is written after the refresh.
                    RZ = "反审入库单[" & Replace(Replace(ss1, "or", ","), "'", "") & "]"
                    Call SQL_mk.Journal(RZ)
                    MsgBox("反审成功！", vbInformation)
                Case "<%审核%>"
                    If SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then  '权限验证
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If

                    If MsgBox("是否要审核勾选的单据？" & vbLf & "注：该操作系统只能审核【单据状态为待审核与已作废】的单据" & vbLf & vbLf & "是否继续！", vbYesNo) <> vbYes Then Exit Sub
                    For i = 2 To UBound(A1)
                        ' Review accepts ticked 待审核 and 已作废 rows.
                        If A1(i, 1) = "√" And (A1(i, Zbt("单据状态", r)) = "待审核" Or A1(i, Zbt("单据状态", r)) = "已作废") Then
                            If A1(i, 2) <> "" Then ss1 = ss1 & "'" & Replace(A1(i, 2), "'", "''") & "'" & ","
                            ss2 = ss2 & "D" & i + 4 & ":" & "R" & i + 4 & ","
                        End If
                    Next
                    If ss1 = "" Then MsgBox("暂无可审核数据！", vbExclamation) : Exit Sub
                    If ss1 <> "" Then
                        ss1 = Mid(ss1, 1, Len(ss1) - 1)

                        ss3 = ss3 & "审核人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"

                        ss3 = ss3 & "审核时间{X" & SQL_mk.QRf("系统时间") & "}|"

                        ss3 = ss3 & "单据状态{W已审核}|"
                        s2 = SQL_mk.SQL_CHISHENGLONG("更新", ss3, "入库明细") & " where 单据编号 in (" & ss1 & ")  and (单据状态='待审核' or 单据状态='已作废')"
                        If SQL_mk.SSQL(s2) = False Then Exit Sub
                        RZ = "审核入库单[" & Replace(Replace(ss1, "or", ","), "'", "") & "]"
                        Call SQL_mk.Journal(RZ)
                    End If
                    CZ("<%刷新%>")
                    MsgBox("审核成功！", vbInformation)
                Case "<%删除%>"
                    If SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then  '权限验证
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    If MsgBox("是否要删除勾选的单据？" & vbLf & "注：该操作系统只能删除【单据状态为待审核】的单据且无法恢复" & vbLf & vbLf & "是否继续！", vbYesNo) <> vbYes Then Exit Sub
                    Dim rng As Object, rng1 As Object
                    For i = 2 To UBound(A1)
                        ' Only ticked 待审核 rows qualify. ss2 becomes true for any of them, and rng1
                        ' gathers their D:R sheet rows through Union so they can be removed
                        ' together.
                        If A1(i, 1) = "√" And A1(i, Zbt("单据状态", r)) = "待审核" Then
                            If A1(i, 2) <> "" Then ss1 = ss1 & "'" & Replace(A1(i, 2), "'", "''") & "'" & ","
                            ss2 = "true"

                            rng = vbt.ActiveSheet
                            If rng1 Is Nothing Then
                                rng1 = rng.range("D" & i + 4 & ":" & "R" & i + 4)
                            Else
                                rng1 = vbt.Union(rng1, rng.range("D" & i + 4 & ":" & "R" & i + 4))
                            End If
                            rng = Nothing
                        End If
                    Next
                    If ss1 <> "" Then
                        ss1 = Mid(ss1, 1, Len(ss1) - 1)
                        ' The table delete runs first; if SSQL fails the sheet rows stay in place.
                        s2 = "  delete from 入库明细 where 单据编号 in (" & ss1 & ")  and 单据状态='待审核'"
                        If SQL_mk.SSQL(s2) = False Then Exit Sub
                    End If
                    ' ss2 rather than ss1 decides the message, so a ticked 待审核 row with an empty
                    ' number still counts as found.
                    If ss2 = "" Then MsgBox("暂无可删除数据！", vbExclamation) : Exit Sub

                    With vbt.ActiveSheet
                        Call SQL_mk.J()
                        ' Deleting the gathered ranges in one call avoids the row shifts that
                        ' deleting inside the loop would cause, which would misalign the i + 4 row
                        ' mapping.
                        rng1.delete()
                        Call SQL_mk.s()
                    End With

                    RZ = "删除入库单[" & Replace(Replace(ss1, "or", ","), "'", "") & "]"
                    Call SQL_mk.Journal(RZ)
                    MsgBox("删除成功！", vbInformation)
                Case "<%导出%>"
                    If SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then  '权限验证
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    ' Exports with DCSQL, so the output follows the last refresh on this instance
                    ' rather than the current filter cells.
                    Call SQL_mk.DaoCexcel(DCSQL, "入库单据")
                    RZ = "导出入库单列表"
                    Call SQL_mk.Journal(RZ)
            End Select

            A1 = Nothing
            arr = Nothing
            brr = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles a double-click at TargetAddress, an absolute address such as $D$5. Returns True for
    ''' clicks in column D or to its right, except D cells above row 6 other than the D5 toggle;
    ''' returns False for columns A to C and after an error.
    ''' </summary>
    Public Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String, ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        On Error GoTo ErrHandler
        Dim i As Integer
        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet

            ' B6 and B7 take their value from the Z_选择日期 picker, seeded with the cell's current
            ' value; the code then goes on and returns False, since column B is left of D.
            If TargetAddress = "$B$6" Or TargetAddress = "$B$7" Then
                With vbt.ActiveSheet
                    .range(TargetAddress) = New Z_选择日期().DX(.range(TargetAddress).Value)
                End With
            End If
            ' D5 is a toggle whose text names the next action: 反选 clears every row, 全选 ticks every
            ' row, and each swaps the label.
            If TargetColumn = 4 Then '选择列
                If TargetAddress = "$D$5" And TargetText = "反选" Then
                    Call SQL_mk.J()
                    .range("D5") = "全选"
                    ' Rows run from 6 to the last filled E row; with no data rows the loop does
                    ' not run.
                    For i = 6 To .Range("E65300").End(3).Row
                        .Range("D" & i & ":" & "R" & i).Interior.ColorIndex = 0 '设置单元格背景颜色为白色
                        .Cells(i, "D") = ""
                    Next
                    Call SQL_mk.s()
                    sheets_BeforeDoubleClick = True
                    Exit Function
                ElseIf TargetAddress = "$D$5" And TargetText = "全选" Then

                    Call SQL_mk.J()
                    .range("D5") = "反选"
                    For i = 6 To .Range("E65300").End(3).Row
                        .Range("D" & i & ":" & "R" & i).Interior.ColorIndex = 37 '设置单元格背景颜色为蓝色
                        .Cells(i, "D") = "√"
                    Next
                    Call SQL_mk.s()
                    sheets_BeforeDoubleClick = True
                    Exit Function
                End If
                ' Any other D cell toggles just that row, the same per-row logic as <%批量勾选%> in
                ' CZ.
                i = TargetRow
                If i < 6 Then Exit Function
                Call SQL_mk.J()
                If TargetText = "√" Then
                    .Range("D" & i & ":" & "R" & i).Interior.ColorIndex = 0 '设置单元格背景颜色为白色
                    .Cells(i, "D") = ""
                    sheets_BeforeDoubleClick = True
                Else
                    .Range("D" & i & ":" & "R" & i).Interior.ColorIndex = 37 '设置单元格背景颜色为蓝色
                    .Cells(i, "D") = "√"
                    sheets_BeforeDoubleClick = True
                End If
                Call SQL_mk.s()
                Exit Function

            End If
            ' Double-clicks right of D are also reported as handled.
            If TargetColumn >= 4 Then
                sheets_BeforeDoubleClick = True
            End If

        End With
        Exit Function

' s is called here so that an error raised after J still reaches s before the message is shown.
ErrHandler:

        Call SQL_mk.s()

        MsgBox(" 系统错误 " & Err().Number & " ： " & Err().Description, vbExclamation)

    End Function
End Class
