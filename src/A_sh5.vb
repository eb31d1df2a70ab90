' Drives an Excel goods-information sheet over COM: CZ takes a command string such as "<%刷新%>" and
' queries, edits, saves, deletes or exports rows of the 货物信息 table, while sheets_BeforeDoubleClick
' toggles row check marks. Both attach to the running Excel instance and work on the active sheet.
' On that sheet row 5 is the header, data starts at row 6, column D holds the "√" check mark and
' column E holds the record ID. A checked row is colored and has F:P unlocked for editing, and
' save and delete act only on checked rows. Refresh stores its SELECT in DCSQL so that a later
' export through the same object reuses it.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Data.OleDb
Imports ADODB

<ComClass(A_sh5.ClassId, A_sh5.InterfaceId, A_sh5.EventsId)> _
Public Class A_sh5

    Public Const ClassId As String = "700deb7e-f2a7-440b-8919-aa40d80ec906" '类的GUID
    Public Const InterfaceId As String = "7a50e758-cd10-42c0-b3a4-47583b0e001a" '接口的GUID
    Public Const EventsId As String = "ee44e74e-7e2d-4b9c-b1b1-a2cdc25ca166"  '事件的GUID
    ''' <summary>
    ''' Reassigned by GetObject on each call, so every call works on whichever Excel instance is
    ''' running at that moment.
    ''' </summary>
    Dim vbt As Excel.Application '用于寻址Excel
    Dim VbSht As Excel.Worksheet '用于存放工作簿的指定工作表
    ''' <summary>
    ''' Holds the last SELECT built by refresh; export reads it, so an export reflects the filters
    ''' of the most recent refresh made through this object.
    ''' </summary>
    Dim DCSQL As String
    '过程
    Public Sub CZ(ByVal A As String)
        Dim SQLtext As String
        Dim Int_biao, A_MessageBox_text As String
        '查询
        Dim RowCount, ColumnCount As Integer
        Dim bgbh_ZD, ABCD As String
        Dim count_jilu As String


        Dim Dcell, bj_temp 'temp为用于更新行背景色或字体等的临时变量

        ' r is a 1-based two-dimensional array from Range.Value; its row 1 is sheet row 5, so
        ' array row i maps to sheet row i + 4, column 1 is D (check mark) and column 2 is E (ID).
        Dim r 'VB不允许动态数组设置类型，所以每行用到的变量数组用不设置类型的动态数组Object
        Dim i_temp As Integer '定义一个用于循环的行

        Dim SQL_temp As String

        Dim i_Row, i_Rowend_Int As Integer
        ' GetObject with no path binds to an Excel instance that is already running and raises an
        ' error if there is none.
        vbt = GetObject(, "Excel.Application")
        ' An empty C1 on Sheet3 turns every command into a jump to sheet1 with no other work.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate '当被关闭时，会跳到该表

        Else


            Dcell = vbt.ActiveSheet
            ' The snapshot runs from D5 to five rows past the last filled D cell; e.g. last value
            ' in D20 gives D5:P25, a 21-row array whose trailing blank rows fail every "√" test.
            r = Dcell.Range("D5:P" & Dcell.Range("D65300").End(3).Row + 5).Value
            ' bgbh_ZD comes from the snapshot and is passed to ZDY_mk.Zbt in the save branch to
            ' turn a column title into an array column index.
            bgbh_ZD = ZDY_mk.HBt(r)
            Dcell = Nothing

            Select Case A
                Case "返回"
                ' Toggles each row of the current selection top-down; a selection starting above
                ' row 6 exits at once without toggling anything.
                Case "<%批量勾选%>"
                    Dcell = vbt.ActiveSheet
                    For i_temp = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1
                        If i_temp < 6 Then
                            Exit Sub
                        End If
                        SQL_mk.J()
                        With Dcell.Cells(i_temp, "D")
                            ' A checked row goes back to no fill and is fully locked; an unchecked
                            ' row gets fill 37 and F:P unlocked, keeping the ID cell in E locked.
                            If .Value = "√" Then
                                '有勾
                                Dcell.Range("D" & i_temp & ":P" & i_temp).Interior.ColorIndex = 0
                                Dcell.Range("D" & i_temp & ":P" & i_temp).Locked = True
                                With Dcell.Cells(i_temp, "D")
                                    .Value = ""
                                End With
                            Else
                                '无勾
                                Dcell.Range("D" & i_temp & ":P" & i_temp).Interior.ColorIndex = 37
                                Dcell.Range("F" & i_temp & ":P" & i_temp).Locked = False
                                With Dcell.Cells(i_temp, "D")
                                    .Value = "√"
                                End With
                            End If
                        End With
                        SQL_mk.s()
                    Next
                    Dcell = Nothing
                Case "<%刷新%>"
                    Dcell = vbt.ActiveSheet


                    ' The WHERE clause starts with ID>0, and each non-empty filter cell B6:B11
                    ' adds a LIKE '%text%' condition on one column with single quotes doubled;
                    ' e.g. B7 = O'Neil adds 货物名称 like '%O''Neil%'.
                    SQLtext = SQLtext & "  where  ID>0  "

                    If Dcell.Range("B6").Value <> "" Then
                        SQLtext = SQLtext & "  and  货物编号  like '%" & Replace(CStr(Dcell.Range("B6").Value), "'", "''") & "%' "
                    End If
                    If Dcell.Range("B7").Value <> "" Then
                        SQLtext = SQLtext & "  and   货物名称  like '%" & Replace(CStr(Dcell.Range("B7").Value), "'", "''") & "%' "
                    End If
                    If Dcell.Range("B8").Value <> "" Then
                        SQLtext = SQLtext & "  and  规格型号  like '%" & Replace(CStr(Dcell.Range("B8").Value), "'", "''") & "%' "
                    End If
                    If Dcell.Range("B9").Value <> "" Then
                        SQLtext = SQLtext & "  and  条码  like '%" & Replace(CStr(Dcell.Range("B9").Value), "'", "''") & "%' "
                    End If
                    If Dcell.Range("B10").Value <> "" Then
                        SQLtext = SQLtext & "  and  货物分类  like '%" & Replace(CStr(Dcell.Range("B10").Value), "'", "''") & "%' "
                    End If
                    If Dcell.Range("B11").Value <> "" Then
                        SQLtext = SQLtext & "  and  备注信息  like '%" & Replace(CStr(Dcell.Range("B11").Value), "'", "''") & "%' "
                    End If

                    ' The leading null column named ' ' lands in column D, so freshly loaded rows
                    ' start with an empty check-mark cell and iD lands in E.
                    Int_biao = "SELECT null as ' ', iD,  货物编号,货物名称,规格型号,单位,条码,入库价,出库价 ,货物分类,最低库存,最高库存,备注信息"


                    Int_biao = Int_biao + "  FROM      货物信息 " + SQLtext + " order by 货物名称,规格型号,货物编号,ID "

                    ' Kept for the export branch, which passes it to SQL_mk.DaoCexcel.
                    DCSQL = Int_biao

                    SQL_mk.J()

                    Dcell.range("D5").Value = "全选"
                    ' Clears from row 6 to seven rows past the used-range row count, so old rows
                    ' and their formatting do not survive the reload.
                    Dcell.Range("D6:P" & Dcell.UsedRange.Rows.count + 7).Delete

                    ' XSQL writes the result starting at D6; on False the refresh stops with the
                    ' old rows already cleared.
                    If SQL_mk.XSQL(Int_biao, True, Dcell.range("D6")) = False Then
                        SQL_mk.s()
                        Exit Sub
                    End If
                    ' Formatting covers D5 down to the last row with an ID in E, so every loaded
                    ' row is locked, bordered and set to text format "@".
                    With Dcell.Range("D5:P" & Dcell.Range("E65000").End(3).Row)
                        .Borders.LineStyle = 1
                        .HorizontalAlignment = 3
                        .Locked = True
                        .RowHeight = 20
                        .Borders.ColorIndex = 15
                        .NumberFormatLocal = "@"
                    End With
                    ' SQL_mk.count is read after XSQL and gives the record total shown in A3.
                    Dcell.Range("A3") = "共查询到" & SQL_mk.count & "条记录。"
                    SQL_mk.s()
                    Dcell.Range("F6").Select
                    Dcell = Nothing
                ' Warns before re-querying if any row is checked, because the refresh clears the
                ' sheet and its unsaved edits; one Yes covers all checked rows, since the loop
                ' stops at the first.
                Case "<%查询%>"
                    '16，1检测编辑内容算法：
                    If A = "<%查询%>" Then
                        For i_temp = 2 To UBound(r, 1)
                            If r(i_temp, 1) = "√" Then
                                If MsgBox("系统检测到您正在编辑内容,如查询刷新已编辑的内容会被清空,是否继续？", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                                    Exit Sub
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    '16，1检测编辑内容算法结束


                    CZ("<%刷新%>")
                    ' Shown after the nested refresh returns, including when that refresh stopped
                    ' early.
                    MsgBox("查询完成！", vbInformation)
                Case "<%添加%>"
                    Dcell = vbt.ActiveSheet
                    '权限相关
                    If SQL_mk.QuanXian(SQL_mk.sheetname(Dcell.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    Dcell = Nothing
                    Dcell = vbt.ActiveSheet
                    ' Val turns a cancelled or non-numeric answer into 0, which exits without
                    ' changes.
                    Dim ADDRowCount As String = Val(InputBox("请输入添加行数(您大概要输入多少行)", "提示", 1))
                    If ADDRowCount = 0 Then
                        Exit Sub
                    End If
                    ' New rows start below the last filled F cell; e.g. last F value in row 20 and
                    ' input 3 gives rows 21 to 23 checked, formatted and unlocked in F:P, with D23
                    ' selected.
                    i_Row = Dcell.Range("F65300").End(3).Row + 1
                    SQL_mk.J()
                    Dcell.Range("D" & i_Row & ":D" & i_Row + ADDRowCount - 1) = "√"
                    With Dcell.Range("D" & i_Row & ":P" & i_Row + ADDRowCount - 1)
                        .Borders.LineStyle = 1
                        .HorizontalAlignment = 3
                        .Interior.ColorIndex = 37
                        .RowHeight = 20
                        .Borders.ColorIndex = 15
                        .NumberFormatLocal = "@"
                    End With
                    Dcell.Range("F" & i_Row & ":P" & i_Row + ADDRowCount - 1).Locked = False
                    Dcell.Range("D" & i_Row + ADDRowCount - 1).Select
                    Dcell = Nothing
                    SQL_mk.s()
                Case "<%保存%>"
                    Dcell = vbt.ActiveSheet
                    '权限相关
                    If SQL_mk.QuanXian(SQL_mk.sheetname(Dcell.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    'End（权限相关）
                    Dcell = Nothing
                    Dcell = vbt.ActiveSheet
                    ' Any runtime error from here jumps to label 445445, where the transaction is
                    ' rolled back if the connection is still open.
                    On Error GoTo 445445
                    Dim RS As New ADODB.Connection
                    If RS.State = ObjectStateEnum.adStateClosed Then
                        RS.Open(SQL_mk.strCn)
                    End If
                    ' All inserts and updates of one save share this transaction, so a missing
                    ' 货物编号 or an "Error" result rolls back the rows already executed.
                    RS.BeginTrans() '事务开始
                    For i_temp = 2 To UBound(r, 1) '从内容行开始
                        If r(i_temp, 1) = "√" Then '检查有控件列是否选中(有选中)
                            SQLtext = ""
                            ' Zbt gives an array column; adding 3 converts it to a sheet column,
                            ' since array column 1 is D (column 4). The reported row is i_temp +
                            ' 4, e.g. array row 2 is sheet row 6.
                            If CStr(r(i_temp, ZDY_mk.Zbt("货物编号", bgbh_ZD))) = "" Then
                                MsgBox("第" & i_temp + 4 & "行货物编号是必填项！")
                                Dcell.Cells(i_temp + 4, ZDY_mk.Zbt("货物编号", bgbh_ZD) + 3).Select
                                RS.RollbackTrans()
                                RS.Close()
                                Exit Sub
                            End If
                            SQL_temp = ""
                            ' Each field is encoded as name{W...}| for text or name{S...}| for
                            ' numbers passed through Val, so blank or non-numeric numbers become
                            ' 0; SQL_CHISHENGLONG turns this list into the statement.
                            SQL_temp = SQL_temp & "货物编号{W" & r(i_temp, ZDY_mk.Zbt("货物编号", bgbh_ZD)) & "}|"
                            SQL_temp = SQL_temp & "货物名称{W" & r(i_temp, ZDY_mk.Zbt("货物名称", bgbh_ZD)) & "}|"
                            SQL_temp = SQL_temp & "规格型号{W" & r(i_temp, ZDY_mk.Zbt("规格型号", bgbh_ZD)) & "}|"
                            SQL_temp = SQL_temp & "单位{W" & r(i_temp, ZDY_mk.Zbt("单位", bgbh_ZD)) & "}|"
                            SQL_temp = SQL_temp & "条码{W" & r(i_temp, ZDY_mk.Zbt("条码", bgbh_ZD)) & "}|"

                            SQL_temp = SQL_temp & "入库价{S" & Val(r(i_temp, ZDY_mk.Zbt("入库价", bgbh_ZD))) & "}|"
                            SQL_temp = SQL_temp & "出库价{S" & Val(r(i_temp, ZDY_mk.Zbt("出库价", bgbh_ZD))) & "}|"
                            SQL_temp = SQL_temp & "货物分类{W" & r(i_temp, ZDY_mk.Zbt("货物分类", bgbh_ZD)) & "}|"

                            SQL_temp = SQL_temp & "最低库存{S" & Val(r(i_temp, ZDY_mk.Zbt("最低库存", bgbh_ZD))) & "}|"
                            SQL_temp = SQL_temp & "最高库存{S" & Val(r(i_temp, ZDY_mk.Zbt("最高库存", bgbh_ZD))) & "}|"
                            SQL_temp = SQL_temp & "备注信息{W" & r(i_temp, ZDY_mk.Zbt("备注信息", bgbh_ZD)) & "}|"

                            ' A row whose E value gives Val 0, such as a newly added row, is
                            ' inserted; any other ID is updated with a WHERE on that ID.
                            If Val(r(i_temp, 2)) = 0 Then
                                SQLtext = SQL_mk.SQL_CHISHENGLONG("插入", SQL_temp, "货物信息")
                            Else
                                SQLtext = SQL_mk.SQL_CHISHENGLONG("更新", SQL_temp, "货物信息") & "where  ID=" & Val(r(i_temp, 2))
                            End If

                            If SQLtext = "Error" Then
                                RS.RollbackTrans()
                                RS.Close()
                                Exit Sub
                            Else
                                RS.Execute(SQLtext)
                            End If
                        End If
                    Next i_temp
                    ' SQLtext is set only for checked rows, so staying empty means nothing was
                    ' checked and the transaction is discarded.
                    If SQLtext = "" Then
                        MsgBox("暂无数据可保存！", vbExclamation)
                        RS.RollbackTrans() ' 滚消事物
                        RS.Close()
                        Exit Sub
                    End If
445445:
                    ' Reached both by falling through after the loop and by an error jump; the
                    ' commit, journal entry and reloading refresh happen only when neither ADO nor
                    ' VB reported an error.
                    If RS.Errors.Count = 0 And Err.Number = 0 Then
                        RS.CommitTrans()  '  使更新生效
                        RS.Close()
                        ZDY_mk.RZ = "货物信息编辑保存操作"
                        SQL_mk.Journal(ZDY_mk.RZ)
                        MsgBox("保存操作成功！", vbInformation)
                        CZ("<%刷新%>")
                    Else
                        If RS.State = ObjectStateEnum.adStateOpen Then RS.RollbackTrans()  '出现错误回滚
                        If RS.State = ObjectStateEnum.adStateOpen Then
                            RS.Close()
                        End If
                        ' This error number gets the lost-connection message; other errors show
                        ' their number and description.
                        If Err.Number = -2147467259 Then
                            MsgBox(" 与数据库失去链接！无法获取数据", vbExclamation)
                        Else
                            MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
                        End If
                    End If

                    Dcell = Nothing
                Case "<%删除%>"
                    Dcell = vbt.ActiveSheet
                    '权限相关
                    If SQL_mk.QuanXian(SQL_mk.sheetname(Dcell.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    Dcell = Nothing
                    If MsgBox("是否要删除勾选的内容行？", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                        Exit Sub
                    End If

                    Dim SQL_IDshu, SQL_TempID, SQL_TempGSID As String
                    Dim HJ_d_temp 'D列勾选的集合

                    ' Collects the IDs of checked rows for one DELETE ... WHERE ID IN (...) and
                    ' unions the D:P ranges of every checked row, including rows with no ID that
                    ' exist only on the sheet.
                    For i_temp = 2 To UBound(r, 1)
                        If r(i_temp, 1) = "√" Then
                            If Val(r(i_temp, 2)) <> 0 Then
                                SQL_IDshu = SQL_IDshu & Val(r(i_temp, 2)) & ","

                            End If
                            ' Marks that at least one row was checked, whether or not it had an
                            ' ID.
                            SQL_TempGSID = "true"
                            Dcell = vbt.ActiveSheet
                            If HJ_d_temp Is Nothing Then
                                HJ_d_temp = Dcell.range("D" & i_temp + 4 & ":P" & i_temp + 4)
                            Else
                                HJ_d_temp = vbt.Union(HJ_d_temp, Dcell.range("D" & i_temp + 4 & ":P" & i_temp + 4))
                            End If
                            Dcell = Nothing

                        End If
                    Next
                    If SQL_IDshu <> "" Then
                        ' Drops the trailing comma, e.g. "12,15," becomes "12,15".
                        SQL_IDshu = Mid(SQL_IDshu, 1, Len(SQL_IDshu) - 1)
                        SQL_TempID = "  delete from 货物信息 where ID in (" & SQL_IDshu & ") "
                        ' A failed database delete exits before any sheet rows are removed.
                        If SQL_mk.SSQL(SQL_TempID) = False Then
                            Exit Sub
                        End If
                    End If

                    If SQL_TempGSID = "" Then
                        MsgBox("暂无可删除数据！", vbExclamation)
                        Exit Sub
                    End If
                    SQL_TempGSID = Mid(SQL_TempGSID, 1, Len(SQL_TempGSID) - 1)
                    '行删除
                    Dcell = vbt.ActiveSheet
                    SQL_mk.J()
                    ' Deleting the union removes all checked rows in one step, so no deletion
                    ' shifts the rows still to be removed.
                    HJ_d_temp.Delete()
                    ' After the loop i_temp equals UBound(r) + 1, so the relocked range ends at
                    ' row UBound(r).
                    Dcell.Range("D6:P" & i_temp - 1).Locked = True
                    SQL_mk.s()
                    Dcell = Nothing
                    ZDY_mk.RZ = "货物信息删除操作"
                    SQL_mk.Journal(ZDY_mk.RZ)
                    MsgBox("删除成功！", vbInformation)
                Case "<%导出%>"

                    Dcell = vbt.ActiveSheet
                    '权限相关
                    If SQL_mk.QuanXian(SQL_mk.sheetname(Dcell.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    Dcell = Nothing

                    ' Exports with the query stored by the last refresh of this object.
                    SQL_mk.DaoCexcel(DCSQL, "货物信息")
                    ZDY_mk.RZ = "导出货物信息"
                    SQL_mk.Journal(ZDY_mk.RZ)

            End Select
            ' Clears the snapshot and the shared SQL_mk arrays after a command finishes; branches
            ' that exit early return before this.
            r = Nothing '返回事件时清空内存中的数值



            SQL_mk.arr = Nothing
            SQL_mk.brr = Nothing

        End If

    End Sub


    '双击事件
    Public Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String, ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        ' Only double-clicks in column D react; the function returns True when it changed check
        ' marks, and any error calls SQL_mk.s() before showing the message.
        On Error GoTo Errmsg

        vbt = GetObject(, "Excel.Application")
        Dim ABCD, quanxuan '用于表头全选，取消全选设置使用
        Dim DoubleClick_col As String '用于记录统一外部表头双击的列。
        Dim i_temp As Integer
        With vbt.ActiveSheet
            If TargetColumn = 4 Then '在应用表中判断双击的列是D列
                '表头控制（start）
                If TargetAddress = "$D$5" And TargetText = "反选" Then
                    SQL_mk.J()
                    .range("D5").Value = "全选"
                    ' The last row comes from column E, so rows below the last ID are left
                    ' unchanged.
                    quanxuan = .Range("E65300").End(3).Row '检测D列有值的行数
                    For i_temp = 6 To quanxuan
                        .Range("D" & i_temp & ":P" & i_temp).Interior.ColorIndex = 0
                        .Range("D" & i_temp & ":P" & i_temp).Locked = True
                        .Cells(i_temp, "D") = ""
                    Next
                    SQL_mk.s()
                    sheets_BeforeDoubleClick = True
                ElseIf TargetAddress = "$D$5" And TargetText = "全选" Then
                    SQL_mk.J()
                    .range("D5").Value = "反选"
                    quanxuan = .Range("E65300").End(3).Row '检测D列有值的行数
                    For i_temp = 6 To quanxuan
                        .Range("D" & i_temp & ":P" & i_temp).Interior.ColorIndex = 37
                        .Range("F" & i_temp & ":P" & i_temp).Locked = False
                        .Cells(i_temp, "D") = "√"
                    Next
                    SQL_mk.s()
                    sheets_BeforeDoubleClick = True
                End If
                '表头控制（end）


                '行控制（start）
                i_temp = TargetRow '双击的所在行

                ' Header clicks also reach this point with TargetRow 5 and leave here, so only
                ' data rows run the per-row toggle.
                If i_temp < 6 Then Exit Function
                SQL_mk.J()
                ' Same rule as the batch command: a "√" row is cleared and locked, and any other
                ' row is checked and colored with F:P unlocked.
                If TargetText = "√" Then
                    .Range("D" & i_temp & ":P" & i_temp).Interior.ColorIndex = 0
                    .Range("D" & i_temp & ":P" & i_temp).Locked = True
                    .Cells(i_temp, "D") = ""
                    sheets_BeforeDoubleClick = True
                Else
                    .Range("D" & i_temp & ":P" & i_temp).Interior.ColorIndex = 37
                    .Range("F" & i_temp & ":P" & i_temp).Locked = False
                    .Cells(i_temp, "D") = "√"
                    sheets_BeforeDoubleClick = True
                End If
                '行控制（end）
                SQL_mk.s()
            End If
        End With
        Exit Function
Errmsg:
        SQL_mk.s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
        Exit Function
    End Function

End Class  'End 类
