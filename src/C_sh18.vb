' Drives an Excel worksheet that lists documents from the 出库明细 table and runs batch actions on
' them. CZ takes a command tag such as "<%刷新%>", checks the right named between <% and %>, and
' then queries, opens, prints, changes status, deletes or exports. Rows are picked by a √ in
' column D, which CZ reads into the IL snapshot before any branch runs. sheets_BeforeDoubleClick
' toggles those marks and fills the date cells B6/B7. The two methods share the vbt field, and the
' query from the last refresh is kept in DCSQL for export.
Imports System.Drawing.Color
Imports System.Math
Imports System.Globalization.DateTimeFormatInfo
Imports ADODB
Imports System.Text.RegularExpressions
''' <summary>
''' The three GUID constants fix the COM identity of the class, so registered COM clients stop
''' finding it if they change.
''' </summary>
<ComClass(C_sh18.ClassId, C_sh18.InterfaceId, C_sh18.EventsId)> _
Public Class C_sh18

    Public Const ClassId As String = "a66273e8-9cbe-44f4-ae46-b4d5b61153a4"
    Public Const InterfaceId As String = "a4c33f1d-fdbf-4fc8-be1c-157f337f1117"
    Public Const EventsId As String = "778cc97b-22a9-47f7-bc51-2086d80058aa"

    ''' <summary>
    ''' Late-bound handle to the running Excel instance. Each public entry point fetches it again
    ''' with GetObject, so an Excel instance must already be open.
    ''' </summary>
    Dim vbt As Object
    ''' <summary>
    ''' Set only by the 刷新 branch and read by 导出, so an export exports whatever this instance last
    ''' refreshed, and nothing if no refresh has run.
    ''' </summary>
    Dim DCSQL As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' SQL literal, e.g. O'Neil becomes
    ''' O''Neil; all filter text and document numbers pass through here.
    ''' </summary>
    Private Function SqlStr(ByVal V As Object) As String
        Return Replace(CStr(V), "'", "''")
    End Function

    ''' <summary>
    ''' A blank Sheet3!C1 stops every command after switching to sheet1; the same cell later
    ''' supplies the 审核人 name written by 作废 and 审核.
    ''' </summary>
    Public Sub CZ(ByVal A As String)
        vbt = GetObject(, "Excel.Application")
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        End If
        Dim IL As Object, ll As String, i As Integer
        With vbt.ActiveSheet
            ' End(3) climbs from D65300 to the last filled row, and five spare rows are added. IL
            ' row 1 is header row 5, so IL(i, ·) is sheet row i+4, column 1 is D (the mark) and
            ' column 2 is E (the document number).
            IL = .Range("D5:R" & .Range("D65300").End(3).Row + 5).Value
            ll = HBt(IL)
        End With
        '******************************审核模块***********************************************'
        Dim PDA As String, WZA As String, SSA As String
        Dim Rn As Object
        Dim SQL As String
        Dim SQL3 As String
        Dim whereSum As String
        Dim whereSum2 As String
        Select Case A
            ' Does nothing beyond the cleanup after the Select.
            Case "返回"
            Case "<%批量勾选%>"
                With vbt.ActiveSheet
                    ' Flips the mark and highlight of every selected row: selecting rows 7–9 with
                    ' only row 8 marked leaves 7 and 9 marked and 8 cleared. ColorIndex 37 shows a
                    ' marked row and 0 an unmarked one.
                    For i = vbt.Selection.Row To (vbt.Selection.Row + vbt.Selection.Rows.count - 1)
                        ' A selection starting above row 6 leaves at once, so header rows are
                        ' never toggled and the cleanup at the end is skipped.
                        If i < 6 Then Exit Sub
                        J()
                        If .Cells(i, "D").Value = "√" Then
                            .Range("D" & i & ":R" & i).Interior.ColorIndex = 0
                            .Cells(i, "D").Value = ""
                        Else
                            .Range("D" & i & ":R" & i).Interior.ColorIndex = 37
                            .Cells(i, "D").Value = "√"
                        End If
                        s()
                    Next i
                End With
            Case "<%查看%>"
                With vbt.ActiveSheet
                    ' Split(Split(A,"<%")(1),"%>")(0) turns "<%查看%>" into "查看", so the right
                    ' checked under 出库单 always matches the command's own name.
                    If QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                End With
                With vbt.ActiveSheet
                    ' Works from the clicked row, not the √ marks; column E of that row must hold
                    ' a document number.
                    If vbt.Selection.Row < 6 Or CStr(.Range("E" & vbt.Selection.Row).Value) = "" Then MsgBox("请选择需要修改的单据信息！" & vbLf & vbLf & "注:该功能无需勾选,请用鼠标点击需要修改的单据行即可。", vbExclamation) : Exit Sub
                    Dim 单号 As String = .Range("E" & vbt.Selection.Row).Value
                    DKsheet("出库单")
                    Dim f As New C_sh17
                    f.DJ(单号)
                End With
            Case "<%刷新%>"
                With vbt.ActiveSheet
                    Dim su As String
                    ' A blank or whitespace-only date cell adds no bound, but a non-date value
                    ' stops the command before any query runs. Valid dates become yyyy-MM-dd,
                    ' wrapped on both sides in QRf("日期").
                    If Len(LTrim(RTrim(CStr(.range("B6").Value)))) <> 0 Then
                        If IsDate(.range("B6").Value) = False Then MsgBox("起始日期输入格式有误！", vbExclamation) : Exit Sub
                        su = su & " and  单据日期>=" & QRf("日期") & Format(CDate(.range("B6").Value), "yyyy-MM-dd") & QRf("日期")
                    End If
                    If Len(LTrim(RTrim(CStr(.range("B7").Value)))) <> 0 Then
                        If IsDate(.range("B7").Value) = False Then MsgBox("结束日期输入格式有误！", vbExclamation) : Exit Sub
                        su = su & " and 单据日期<=" & QRf("日期") & Format(CDate(.range("B7").Value), "yyyy-MM-dd") & QRf("日期")
                    End If
                    ' Each text filter is a substring LIKE match, and all the filters are joined
                    ' with and.
                    If .range("B8").Value <> "" Then su = su & "  and  单据编号  like '%" & SqlStr(.range("B8").Value) & "%' "
                    If .range("B9").Value <> "" Then su = su & "  and  往来单位  like '%" & SqlStr(.range("B9").Value) & "%' "
                    If .range("B10").Value <> "" Then su = su & "  and  经手人  like '%" & SqlStr(.range("B10").Value) & "%' "
                    If .range("B11").Value <> "" Then su = su & "  and   制单人   like '%" & SqlStr(.range("B11").Value) & "%' "
                    If .range("B12").Value <> "" Then su = su & "  and   审核人  like '%" & SqlStr(.range("B12").Value) & "%' "
                    ' B10 and B13 both filter 经手人, so a row must contain both texts.
                    If .range("B13").Value <> "" Then su = su & "  and  经手人  like '%" & SqlStr(.range("B13").Value) & "%' "
                    If .range("B14").Value <> "" Then su = su & "  and  出库仓库  like '%" & SqlStr(.range("B14").Value) & "%' "
                    If .range("B15").Value <> "" Then su = su & "  and  出库类别  like '%" & SqlStr(.range("B15").Value) & "%' "
                    If .range("B16").Value <> "" Then su = su & "  and   订单号  like '%" & SqlStr(.range("B16").Value) & "%' "
                    If .range("B17").Value <> "" Then su = su & "  and   单据批注  like '%" & SqlStr(.range("B17").Value) & "%' "
                    ' "全部" in B18 means no status filter.
                    If .range("B18").Value <> "" And .range("B18").Value <> "全部" Then su = su & "  and   单据状态  like '%" & SqlStr(.range("B18").Value) & "%' "
                    With .range("B20")
                        If .Value <> "" Then su = su & "  and   货物编号  like '%" & SqlStr(.Value) & "%' "
                    End With
                    With .range("B21")
                        If .Value <> "" Then su = su & "  and   货物名称  like '%" & SqlStr(.Value) & "%' "
                    End With
                    With .range("B22")
                        If .Value <> "" Then su = su & "  and   规格型号  like '%" & SqlStr(.Value) & "%' "
                    End With
                    With .range("B23")
                        If .Value <> "" Then su = su & "  and   单位  like '%" & SqlStr(.Value) & "%' "
                    End With
                    With .range("B30")
                        If .Value <> "" Then su = su & "  and   货物分类  like '%" & SqlStr(.Value) & "%' "
                    End With
                    ' This local Zbt holds a column name, first 数量 then 金额. Each threshold cell
                    ' adds a HAVING test on the per-document sum to whereSum and the same test on
                    ' single detail lines to whereSum2.
                    Dim Zbt As String = "数量"
                    With .range("B24")
                        If .Value <> "" Then
                            ' Val reads the leading number and gives 0 for text that is not
                            ' numeric: "12abc" filters sum(数量) > 12, and "abc" filters > 0.
                            whereSum = whereSum & "  and  sum(" & Zbt & ") > " & Val(.Value)
                            whereSum2 = whereSum2 & "  and  " & Zbt & " > " & Val(.Value)
                        End If
                    End With
                    With .range("B25")
                        If .Value <> "" Then
                            whereSum = whereSum & "  and  sum(" & Zbt & ") < " & Val(.Value)
                            whereSum2 = whereSum2 & "  and  " & Zbt & " < " & Val(.Value)
                        End If
                    End With
                    With .range("B26")
                        If .Value <> "" Then
                            whereSum = whereSum & "  and  sum(" & Zbt & ") = " & Val(.Value)
                            whereSum2 = whereSum2 & "  and  " & Zbt & " = " & Val(.Value)
                        End If
                    End With
                    Zbt = "金额"
                    With .range("B27")
                        If .Value <> "" Then
                            whereSum = whereSum & "  and  sum(" & Zbt & ") > " & Val(.Value)
                            whereSum2 = whereSum2 & "  and  " & Zbt & " > " & Val(.Value)
                        End If
                    End With
                    With .range("B28")
                        If .Value <> "" Then
                            whereSum = whereSum & "  and  sum(" & Zbt & ") < " & Val(.Value)
                            whereSum2 = whereSum2 & "  and  " & Zbt & " < " & Val(.Value)
                        End If
                    End With
                    With .range("B29")
                        If .Value <> "" Then
                            whereSum = whereSum & "  and  sum(" & Zbt & ") = " & Val(.Value)
                            whereSum2 = whereSum2 & "  and  " & Zbt & " = " & Val(.Value)
                        End If
                    End With
                    If whereSum <> "" Then
                        ' Mid from position 6 drops the leading "  and" (five characters), so "
                        ' and  sum(数量) > 5" becomes " Having   sum(数量) > 5".
                        whereSum = " Having " & Mid(whereSum, 6, Len(whereSum))
                        SQL3 = SQL3 & whereSum
                    End If
                    ' Grouped half: one row per document with its summed 数量 and 金额. The leading
                    ' null column lands in column D, leaving the mark column empty, and the
                    ' fifteen columns fill D through R.
                    SQL = SQL & " SELECT      null as ' ', 单据编号, 单据日期, 往来单位,出库类别,出库仓库, SUM(数量) AS 总数量, SUM(金额) AS 总金额, 经手人, 制单人,制单时间,审核人,审核时间,单据批注, 单据状态 "
                    SQL = SQL & " FROM  出库明细  where  单据编号 is  not null  " & su
                    SQL = SQL & " GROUP BY 单据日期, 单据编号, 单据状态, 往来单位,出库类别, 出库仓库, 经手人, 单据批注, 制单人, 审核人,制单时间,审核时间"
                    SQL = SQL & SQL3
                    SQL = SQL & " Union ALL"
                    ' Ungrouped half: one 合计 row over the same su filters. It uses whereSum2,
                    ' which tests each detail line rather than each document's sum.
                    SQL = SQL & " SELECT      null as ' ', null, null, null,null,'合计：', SUM(数量) AS 总数量, SUM(金额) AS 总金额, null, null,null,null,null,null, null "
                    SQL = SQL & " FROM  出库明细  where  单据编号 is  not null  " & su
                    SQL = SQL & whereSum2
                    ' Kept so 导出 can run the same query later.
                    DCSQL = SQL
                    J()
                    .range("D5") = "全选"
                    ' Clears the old result rows from D6 before the new rows are written from D6
                    ' down.
                    .Range("D6:R" & .UsedRange.Rows.count + 7).Delete()
                    ' If the query fails, s() still runs before leaving, so it is not skipped
                    ' after the J() above.
                    If XSQL(SQL, True, .range("D6")) = False Then s() : Exit Sub
                    ' Borders, centring and row height cover header row 5 through one row past the
                    ' last filled row in column E.
                    With .Range("D5:R" & .Range("E65000").End(3).Row + 1)
                        .Borders.LineStyle = 1
                        .HorizontalAlignment = 3
                        .RowHeight = 20
                        .Borders.ColorIndex = 15
                    End With
                    .Range("A3") = "共查询到" & count - 1 & "条记录。"
                    ' Zbt's result plus 3 is turned into a column reference by CNtoW. A result of
                    ' 1 therefore lands on column D, where the output starts.
                    .Columns(CNtoW(ZDY_mk.Zbt("单据日期", ll) + 3) & ":" & CNtoW(ZDY_mk.Zbt("单据日期", ll) + 3)).NumberFormatLocal = "YYYY-MM-DD"
                    .Columns(CNtoW(ZDY_mk.Zbt("制单时间", ll) + 3) & ":" & CNtoW(ZDY_mk.Zbt("制单时间", ll) + 3)).NumberFormatLocal = "yyyy-MM-dd HH:mm:ss"
                    .Columns(CNtoW(ZDY_mk.Zbt("审核时间", ll) + 3) & ":" & CNtoW(ZDY_mk.Zbt("审核时间", ll) + 3)).NumberFormatLocal = "yyyy-MM-dd HH:mm:ss"
                    .Columns(CNtoW(ZDY_mk.Zbt("总数量", ll) + 3) & ":" & CNtoW(ZDY_mk.Zbt("总数量", ll) + 3)).NumberFormatLocal = "0.000"
                    .Columns(CNtoW(ZDY_mk.Zbt("总金额", ll) + 3) & ":" & CNtoW(ZDY_mk.Zbt("总金额", ll) + 3)).NumberFormatLocal = "0.00"
                    With .Range(CNtoW(ZDY_mk.Zbt("单据状态", ll) + 3) & "6:" & CNtoW(ZDY_mk.Zbt("单据状态", ll) + 3) & count + 6)
                        ' Type 1 is a cell-value rule and operator 3 is equality. SetFirstPriority
                        ' moves the new rule to index 1, which is why FormatConditions(1) is the
                        ' rule just added.
                        .FormatConditions.Add(Type:=1, Operator:=3, Formula1:="=""待审核""")
                        .FormatConditions(.FormatConditions.count).SetFirstPriority()
                        With .FormatConditions(1).Interior
                            .PatternColorIndex = 1
                            .ColorIndex = 33
                            .TintAndShade = 0
                        End With
                    End With
                    With .Range(CNtoW(ZDY_mk.Zbt("单据状态", ll) + 3) & "6:" & CNtoW(ZDY_mk.Zbt("单据状态", ll) + 3) & count + 6)
                        ' Added after the 待审核 rule and moved to first priority, so the 已作废 rule is
                        ' evaluated first.
                        .FormatConditions.Add(Type:=1, Operator:=3, Formula1:="=""已作废""")
                        .FormatConditions(.FormatConditions.count).SetFirstPriority()
                        With .FormatConditions(1).Interior
                            .PatternColorIndex = 1
                            .ColorIndex = 3
                            .TintAndShade = 0
                        End With
                    End With
                    s()
                    .Range("F6").Select()
                End With
            Case "<%查询%>"
                With vbt.ActiveSheet
                    ' Reuses the 刷新 branch through a nested call, which fetches Excel and
                    ' snapshots the sheet again; the message shows only after it returns.
                    Call CZ("<%刷新%>")
                    MsgBox("查询完成！", vbInformation)
                End With
            Case "<%添加%>"
                Dim FC As C_sh17
                With vbt.ActiveSheet
                    If QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                End With
                DKsheet("出库单")
                FC = New C_sh17
                ' The 出库单 sheet is activated first, then C_sh17 is handed the add command.
                FC.ANN("<%添加%>")
            Case "<%打印%>"
                With vbt.ActiveSheet
                    If QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                End With
                With vbt.ActiveSheet
                    ' Like 查看, printing uses the clicked row's document number and ignores the
                    ' marks.
                    If (vbt.Selection.Row < 6 Or .Range("E" & vbt.Selection.Row).Value = "") Then MsgBox("请选择需要打印的单据信息！" & vbLf & vbLf & "注:该功能无需勾选,请用鼠标点击需要打印的单据行即可。", vbExclamation) : Exit Sub
                    Dim FM As New A_票据模板
                    FM.DX("出库单", .Range("E" & vbt.Selection.Row).Value)
                End With
            Case "<%作废%>"
                If True Then
                    With vbt.ActiveSheet
                        If QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    End With
                    If MsgBox("是否要作废勾选的单据？" & vbLf & "注：该操作系统只能作废【单据状态为已审核与待审核】的单据" & vbLf & vbLf & "是否继续！", vbYesNo) <> vbYes Then Exit Sub
                    ' Starts at 2 to skip the header row. Only marked rows in an allowed status
                    ' count; marked D00012 and D00015 give PDA = "'D00012','D00015',".
                    For i = 2 To UBound(IL)
                        If IL(i, 1) = "√" And (IL(i, Zbt("单据状态", ll)) = "已审核" Or IL(i, Zbt("单据状态", ll)) = "待审核") Then
                            If IL(i, 2) <> "" Then PDA = PDA & "'" & SqlStr(IL(i, 2)) & "'" & ","
                            WZA = WZA & "D" & i + 4 & ":R" & i + 4 & ","
                        End If
                    Next
                    If PDA = "" Then MsgBox("暂无可作废数据！", vbExclamation) : Exit Sub
                    If PDA <> "" Then
                        ' Drops the trailing comma so PDA is a valid IN list.
                        PDA = Mid(PDA, 1, Len(PDA) - 1)
                        ' SSA lists the columns to set, one name{...} entry each closed by "|",
                        ' for SQL_CHISHENGLONG.
                        SSA = SSA & "审核人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"
                        SSA = SSA & "审核时间{X" & QRf("系统时间") & "}|"
                        SSA = SSA & "单据状态{W已作废}|"
                        ' The WHERE repeats the status test, so a document whose status changed in
                        ' the database after the sheet was filled is left untouched.
                        SQL = SQL_CHISHENGLONG("更新", SSA, "出库明细") & " where 单据编号 in (" & PDA & ")  and (单据状态='已审核' or 单据状态='待审核')"
                        ' On failure nothing is journaled and the sheet is not refreshed.
                        If SSQL(SQL) = False Then Exit Sub
                        ' The journal text lists the numbers without quotes, e.g.
                        ' 作废出库单[D00012,D00015].
                        RZ = "作废出库单[" & Replace(Replace(PDA, "or", ","), "'", "") & "]"
                        Journal(RZ)
                    End If
                    ' Reloads the list from the current filter cells, which also clears all marks.
                    Call CZ("<%刷新%>")
                    MsgBox("作废成功！", vbInformation)
                End If
            Case "<%反审%>"
                If True Then
                    With vbt.ActiveSheet
                        If QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    End With
                    If MsgBox("是否要反审勾选的单据？" & vbLf & "注：该操作系统只能反审【单据状态为已审核与已作废】的单据" & vbLf & vbLf & "是否继续！", vbYesNo) <> vbYes Then Exit Sub
                    For i = 2 To UBound(IL)
                        If IL(i, 1) = "√" And (IL(i, Zbt("单据状态", ll)) = "已审核" Or IL(i, Zbt("单据状态", ll)) = "已作废") Then
                            If IL(i, 2) <> "" Then PDA = PDA & "'" & SqlStr(IL(i, 2)) & "'" & ","
                            WZA = WZA & "D" & i + 4 & ":R" & i + 4 & ","
                        End If
                    Next
                    If PDA = "" Then MsgBox("暂无可反审数据！", vbExclamation) : Exit Sub
                    If PDA <> "" Then
                        PDA = Mid(PDA, 1, Len(PDA) - 1)
                        ' Undoing an audit sets 审核人 to a single space, sets 审核时间 to an empty value
                        ' and returns the status to 待审核.
                        SSA = SSA & "审核人{W }|"
                        SSA = SSA & "审核时间{X}|"
                        SSA = SSA & "单据状态{W待审核}|"
                        SQL = SQL_CHISHENGLONG("更新", SSA, "出库明细") & " where 单据编号 in (" & PDA & ")  and (单据状态='已审核' or 单据状态='已作废')"
                        If SSQL(SQL) = False Then Exit Sub
                    End If
                    Call CZ("<%刷新%>")
                    RZ = "反审出库单[" & Replace(Replace(PDA, "or", ","), "'", "") & "]"
                    Journal(RZ)
                    MsgBox("反审成功！", vbInformation)
                End If

            Case "<%审核%>"
                If True Then
                    With vbt.ActiveSheet
                        If QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    End With
                    If MsgBox("是否要审核勾选的单据？" & vbLf & "注：该操作系统只能审核【单据状态为待审核与已作废】的单据" & vbLf & vbLf & "是否继续！", vbYesNo) <> vbYes Then Exit Sub
                    For i = 2 To UBound(IL)
                        ' Audit accepts 待审核 and 已作废 rows; the WHERE below repeats the same two
                        ' statuses.
                        If IL(i, 1) = "√" And (IL(i, Zbt("单据状态", ll)) = "待审核" Or IL(i, Zbt("单据状态", ll)) = "已作废") Then
                            If IL(i, 2) <> "" Then PDA = PDA & "'" & SqlStr(IL(i, 2)) & "'" & ","
                        End If
                    Next
                    If PDA = "" Then MsgBox("暂无可审核数据！", vbExclamation) : Exit Sub
                    If PDA <> "" Then
                        PDA = Mid(PDA, 1, Len(PDA) - 1)
                        SSA = SSA & "审核人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"
                        SSA = SSA & "审核时间{X" & QRf("系统时间") & "}|"
                        SSA = SSA & "单据状态{W已审核}|"
                        SQL = SQL_CHISHENGLONG("更新", SSA, "出库明细") & " where 单据编号 in (" & PDA & ")  and (单据状态='待审核' or 单据状态='已作废')"
                        If SSQL(SQL) = False Then Exit Sub
                        RZ = "审核出库单[" & Replace(Replace(PDA, "or", ","), "'", "") & "]"
                        Journal(RZ)
                    End If
                    Call CZ("<%刷新%>")
                    MsgBox("审核成功！", vbInformation)
                End If
            Case "<%删除%>"
                If True Then
                    With vbt.ActiveSheet
                        If QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    End With
                    If MsgBox("是否要删除勾选的单据？" & vbLf & "注：该操作系统只能删除【单据状态为待审核】的单据且无法恢复" & vbLf & vbLf & "是否继续！", vbYesNo) <> vbYes Then Exit Sub
                    For i = 2 To UBound(IL)
                        ' Only 待审核 rows may be deleted. WZA is set only as a flag that some row
                        ' matched, and Rn gathers the matching sheet rows so they can be removed
                        ' without running the query again.
                        If IL(i, 1) = "√" And (IL(i, Zbt("单据状态", ll)) = "待审核") Then
                            If IL(i, 2) <> "" Then PDA = PDA & "'" & SqlStr(IL(i, 2)) & "'" & ","
                            WZA = "true"
                            With vbt.ActiveSheet
                                If Rn Is Nothing Then
                                    Rn = .range("D" & i + 4 & ":R" & i + 4)
                                Else
                                    Rn = vbt.Union(Rn, .range("D" & i + 4 & ":R" & i + 4))
                                End If
                            End With
                        End If
                    Next
                    If PDA <> "" Then
                        PDA = Mid(PDA, 1, Len(PDA) - 1)
                        ' The delete repeats the status test, so a document audited meanwhile
                        ' survives in the database.
                        SQL = "  delete from 出库明细 where 单据编号 in (" & PDA & ")  and 单据状态='待审核'"
                        If SSQL(SQL) = False Then Exit Sub
                    End If
                    ' Checked after the delete; with no matching rows PDA is empty and no SQL has
                    ' run.
                    If WZA = "" Then MsgBox("暂无可删除数据！", vbExclamation) : Exit Sub
                    With vbt.ActiveSheet
                        J()
                        ' All gathered rows go in a single delete. Deleting them one by one would
                        ' shift the rows below and invalidate the addresses collected earlier.
                        Rn.delete()
                        s()
                    End With
                    RZ = "删除出库单[" & Replace(Replace(PDA, "or", ","), "'", "") & "]"
                    Journal(RZ)
                    MsgBox("删除成功！", vbInformation)
                End If
            Case "<%导出%>"
                If True Then
                    With vbt.ActiveSheet
                        If QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    End With
                    ' Exports the query saved by the last 刷新 in this instance.
                    DaoCexcel(DCSQL, "出库单据")
                    RZ = "导出出库单列表"
                    Journal(RZ)
                End If
        End Select
        ' Releases the sheet snapshot at the end of each command that reaches this point.
        IL = Nothing
        arr = Nothing
        brr = Nothing
    End Sub

    ''' <summary>
    ''' Returns True for clicks it treats as handled: the D5 header, marks in rows 6 and below, and
    ''' any column left of D. Other clicks, and errors, return False.
    ''' </summary>
    Public Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String, ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        ' Any runtime error jumps to label 1, which runs s() and shows the error number and text.
        On Error GoTo 1
        Dim i As Integer
        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            ' The date picker receives the current value and writes its result back into B6 or B7.
            If (TargetAddress = "$B$6") Or (TargetAddress = "$B$7") Then
                Dim B As New Z_选择日期
                .Range(TargetAddress) = B.DX(.Range(TargetAddress).Value)
            End If
            If TargetColumn = 4 Then
                ' The D5 header flips between 全选 and 反选 so the next double-click does the
                ' opposite. Either way every row from 6 to the last filled row in E is cleared or
                ' marked.
                If TargetAddress = "$D$5" And TargetText = "反选" Then
                    J()
                    .range("D5") = "全选"
                    For i = 6 To .Range("E65300").End(3).Row
                        .Range("D" & i & ":R" & i).Interior.ColorIndex = 0
                        .Cells(i, "D") = ""
                    Next
                    s()
                    Return True
                End If
                If TargetAddress = "$D$5" And TargetText = "全选" Then
                    J()
                    .range("D5") = "反选"
                    For i = 6 To .Range("E65300").End(3).Row
                        .Range("D" & i & ":R" & i).Interior.ColorIndex = 37
                        .Cells(i, "D") = "√"
                    Next
                    s()
                    Return True
                End If
                ' Any other column D cell toggles its own row, based on the text the cell showed
                ' before the click; rows above 6 are ignored.
                i = TargetRow
                If i < 6 Then Exit Function
                J()
                If TargetText = "√" Then
                    .Range("D" & i & ":R" & i).Interior.ColorIndex = 0
                    .Cells(i, "D") = ""
                    sheets_BeforeDoubleClick = True
                Else
                    .Range("D" & i & ":R" & i).Interior.ColorIndex = 37
                    .Cells(i, "D") = "√"
                    sheets_BeforeDoubleClick = True
                End If
                s()
            End If
        End With
        ' Covers the date cells in column B and every other column left of D.
        If TargetColumn < 4 Then Return True
        Exit Function
1:      s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
    End Function
End Class
