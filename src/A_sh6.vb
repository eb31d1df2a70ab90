''' <summary>
''' Drives an Excel worksheet of staff records held in the 职员信息 table, exposed to COM clients as a
''' class. CZ carries out one sheet command named by its argument: marking rows for editing,
''' refreshing or querying with the filter cells B6:B11, adding blank rows, saving marked rows in
''' one ADO transaction, deleting, or exporting. Data rows start at row 6 in columns D:K. Column D
''' holds a "√" mark that flags a row as being edited, column E holds the ID, and marked rows are
''' coloured index 37 with F:K unlocked. sheets_BeforeDoubleClick toggles the same marks when column
''' D is double-clicked, and the D5 header marks or unmarks every row at once. Each public call
''' first re-binds vbt to the running Excel instance, and DCSQL keeps the last refresh query so a
''' later export reuses it.
''' </summary>
<ComClass(A_sh6.ClassId, A_sh6.InterfaceId, A_sh6.EventsId)>
Public Class A_sh6

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs feed the ComClass attribute and fix the class, interface and event identities
    ''' COM clients see, so changing them breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "0af379ba-2b48-4dd0-b294-978e544f199f"
    Public Const InterfaceId As String = "301b9b67-0a63-4855-9f48-704b57a8fbc4"
    Public Const EventsId As String = "57fecdf3-8bfc-4f25-ba90-156b0e775d78"
#End Region

    '当前事件表
    Dim vbt As Microsoft.Office.Interop.Excel.Application
    Dim VbSht As Microsoft.Office.Interop.Excel.Worksheet
    ''' <summary>
    ''' Set only by the refresh command and read only by export, so an export in a fresh instance
    ''' passes a query that was never assigned.
    ''' </summary>
    Dim DCSQL As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Every command works from one snapshot of the sheet read before the Select Case. When
    ''' Sheet3!C1 is empty, the only action is activating sheet1.
    ''' </summary>
    Public Sub CZ(A As String)
        Dim wsql, bcsql, agsql, azsql As String
        Dim rng As Object

        ' GetObject with no path attaches to the Excel instance that is already running, and
        ' raises an error if none is running.
        vbt = GetObject(, "Excel.Application")
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
        Else
            Dim aryVal As Object
            Dim sheetname As String
            Dim i As Integer
            With vbt.ActiveSheet
                ' End(3) is xlUp, so the snapshot runs from D5 to five rows past the last filled D
                ' cell; for example, a last mark at row 20 reads D5:K25. aryVal row 1 is header
                ' row 5, aryVal row i is sheet row i+4, column 1 is D (the mark) and column 2 is E
                ' (the ID).
                aryVal = .Range("D5:K" & .Range("D65300").End(3).Row + 5).Value
                ' The value kept here is later passed with a field title to ZDY_mk.Zbt, whose
                ' result is used as an aryVal column index.
                sheetname = ZDY_mk.HBt(aryVal)
            End With

            Select Case A

                ' "Return" does nothing beyond the cleanup after the Select.
                Case "返回"

                Case "<%批量勾选%>"
                    With vbt.ActiveSheet
                        ' Walks each row of the current selection. The first row above 6 ends the
                        ' whole command, so the rows after it are not toggled and the cleanup is
                        ' skipped.
                        For i = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1
                            If i < 6 Then Exit Sub
                            Call SQL_mk.J()

                            ' Toggling keeps D and E locked in both states, so only the field
                            ' columns F:K ever become editable.
                            If .Cells(i, "D").Value = "√" Then '解锁备注
                                .Range("D" & i & ":K" & i).Interior.ColorIndex = 0
                                .Range("D" & i & ":K" & i).Locked = True
                                .Cells(i, "D").Value = ""

                            Else
                                '锁定一行
                                .Range("D" & i & ":K" & i).Interior.ColorIndex = 37
                                .Range("F" & i & ":K" & i).Locked = False
                                .Cells(i, "D").Value = "√"  '锁定备注
                            End If


                            Call SQL_mk.s()

                        Next
                    End With
                Case "<%刷新%>"
                    Dim cxsql As String
                    With vbt.ActiveSheet
                        ' wsql starts empty, so the WHERE always opens with ID>0. Each non-empty
                        ' filter cell adds a LIKE '%value%' clause, and doubling quotes turns a'b
                        ' into 'a''b' so the value stays inside the literal.
                        wsql = wsql + "  where  ID>0  "
                        If .range("B6").Value <> "" Then
                            wsql = wsql & "  and  工号  like '%" & Replace(.range("B6").Value, "'", "''") & "%' "
                        End If
                        If .range("B7").Value <> "" Then
                            wsql = wsql & "  and   姓名  like '%" & Replace(.range("B7").Value, "'", "''") & "%' "
                        End If
                        If .range("B8").Value <> "" Then
                            wsql = wsql & "  and  性别  like '%" & Replace(.range("B8").Value, "'", "''") & "%' "
                        End If
                        If .range("B9").Value <> "" Then
                            wsql = wsql & "  and  联系电话  like '%" & Replace(.range("B9").Value, "'", "''") & "%' "
                        End If
                        If .range("B10").Value <> "" Then
                            wsql = wsql & "  and  职务  like '%" & Replace(.range("B10").Value, "'", "''") & "%' "
                        End If
                        If .range("B11").Value <> "" Then
                            wsql = wsql & "  and  部门  like '%" & Replace(.range("B11").Value, "'", "''") & "%' "
                        End If

                        ' The blank first column makes the result land with D empty and the ID in
                        ' E, which matches the D:K layout that save, delete and the snapshot read.
                        cxsql = "SELECT null as ' ', iD,  工号,姓名,性别,联系电话,职务,部门"
                        cxsql = cxsql & "  FROM      职员信息 " & wsql & " order by  工号,姓名,ID "
                        DCSQL = cxsql
                        Call SQL_mk.J()

                        .range("D5").Value = "全选"

                        ' Old data rows are removed before the new result is written; the +7
                        ' margin reaches past the used area.
                        .Range("D6:K" & .UsedRange.Rows.count + 7).Delete()


                        ' If the query fails, the closing SQL_mk.s call still runs before leaving,
                        ' and no formatting is applied.
                        If SQL_mk.XSQL(cxsql, True, .range("D6")) = False Then SQL_mk.s() : Exit Sub

                        ' Formatting stops at the last filled E cell, so it covers the header and
                        ' the returned rows; "@" keeps values such as employee numbers as text.
                        With .Range("D5:K" & .Range("E65000").End(3).Row)
                            .Borders.LineStyle = 1
                            .HorizontalAlignment = 3
                            .Locked = True
                            .RowHeight = 20
                            .Borders.ColorIndex = 15
                            .NumberFormatLocal = "@"
                        End With
                        .Range("A3") = "共查询到" & SQL_mk.count & "条记录。"


                        Call SQL_mk.s()

                        .Range("F6").Select()

                    End With
                Case "<%查询%>"
                    With vbt.ActiveSheet
                        'arr(i, 1)数组中第1列
                        'aryVal(i, 1)Excel表中第1列
                        If A = "<%查询%>" Then
                            ' Scanning starts at 2 to skip the header. The first marked row asks
                            ' once whether unsaved edits may be discarded: No ends the command,
                            ' Yes stops the scan.
                            For i = 2 To UBound(aryVal)
                                If aryVal(i, 1) = "√" Then '解锁备注
                                    If vbYes <> MsgBox("系统检测到您正在编辑内容,如查询刷新已编辑的内容会被清空,是否继续？", vbYesNo) Then
                                        Exit Sub
                                    Else
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        ' The recursive call reattaches to Excel and takes a fresh snapshot before
                        ' running the refresh.
                        CZ("<%刷新%>")
                        MsgBox("查询完成！", vbInformation)
                    End With
                Case "<%添加%>"
                    '权限控制
                    With vbt.ActiveSheet
                        ' The permission key is the command name without its markers: splitting
                        ' "<%添加%>" on "<%" and then "%>" gives "添加".
                        If SQL_mk.QuanXian(SQL_mk.sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                            MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                            Exit Sub
                        End If
                    End With
                    With vbt.ActiveSheet
                        ' Val yields 0 for empty or non-numeric input, and that cancels the add.
                        Dim shu As String = Val(InputBox("请输入添加行数(您大概要输入多少行)", "提示", 1))
                        If shu = 0 Then Exit Sub
                        Dim bb As Integer
                        ' New rows go directly under the last filled F cell. With the last F at
                        ' row 12 and 3 requested, rows 13–15 are marked, coloured and unlocked in
                        ' F:K, and D15 is selected.
                        bb = .Range("F65300").End(3).Row + 1

                        Call SQL_mk.J()
                        .Range("D" & bb & ":D" & bb + shu - 1) = "√"
                        With .Range("D" & bb & ":K" & bb + shu - 1)
                            .Borders.LineStyle = 1
                            .HorizontalAlignment = 3
                            .Interior.ColorIndex = 37
                            .RowHeight = 20
                            .Borders.ColorIndex = 15
                            .NumberFormatLocal = "@"
                        End With
                        .Range("F" & bb & ":K" & bb + shu - 1).Locked = False
                        .Range("D" & bb + shu - 1).Select()
                    End With
                    Call SQL_mk.s()

                Case "<%保存%>"
                    '权限控制
                    With vbt.ActiveSheet
                        If SQL_mk.QuanXian(SQL_mk.sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                            MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                            Exit Sub
                        End If
                    End With
                    With vbt.ActiveSheet
                        On Error GoTo ET
                        Dim zdsql As String
                        ' All marked rows are written in one transaction, so a missing name, a
                        ' builder failure or a runtime error rolls back every statement already
                        ' run.
                        Dim conn As New ADODB.Connection '写
                        If conn.State = ADODB.ObjectStateEnum.adStateClosed Then
                            conn.Open(SQL_mk.strCn())
                        End If
                        conn.BeginTrans() '事务开始

                        For i = 2 To UBound(aryVal)
                            If aryVal(i, 1) = "√" Then '解锁


                                '定义SQL语句


                                bcsql = ""
                                ' Name is the only field checked before building. i+4 turns the
                                ' snapshot row back into the sheet row, and Zbt(...)+3 turns the
                                ' snapshot column into a sheet column because column 1 is D, the
                                ' fourth.
                                If CStr(aryVal(i, ZDY_mk.Zbt("姓名", sheetname))) = "" Then
                                    MsgBox("第" & i + 4 & "行姓名是必填项！")
                                    .Cells(i + 4, ZDY_mk.Zbt("姓名", sheetname) + 3).Select()
                                    conn.RollbackTrans() '事务回滚
                                    conn.Close()
                                    Exit Sub
                                End If
                                zdsql = ""
                                zdsql = zdsql & "工号{W" & aryVal(i, ZDY_mk.Zbt("工号", sheetname)) & "}|" '选填项。  要加{W}当值作为字符串插入的时候
                                zdsql = zdsql & "姓名{W" & aryVal(i, ZDY_mk.Zbt("姓名", sheetname)) & "}|"  '必填项并且是独立的（不含任何||）
                                zdsql = zdsql & "性别{W" & aryVal(i, ZDY_mk.Zbt("性别", sheetname)) & "}|" '选填项。  要加{W}当值作为字符串插入的时候
                                zdsql = zdsql & "联系电话{W" & aryVal(i, ZDY_mk.Zbt("联系电话", sheetname)) & "}|" '选填项。  要加{W}当值作为字符串插入的时候
                                zdsql = zdsql & "职务{W" & aryVal(i, ZDY_mk.Zbt("职务", sheetname)) & "}|" '选填项。  要加{W}当值作为字符串插入的时候
                                zdsql = zdsql & "部门{W" & aryVal(i, ZDY_mk.Zbt("部门", sheetname)) & "}|" '选填项。  要加{W}当值作为字符串插入的时候


                                ' An empty or zero ID in column E means the row was added on the
                                ' sheet and is inserted; any other ID updates that record.
                                If Val(aryVal(i, 2)) = 0 Then
                                    bcsql = SQL_mk.SQL_CHISHENGLONG("插入", zdsql, "职员信息")
                                Else

                                    bcsql = SQL_mk.SQL_CHISHENGLONG("更新", zdsql, "职员信息") & "where  ID=" & Val(aryVal(i, 2)) '更新的时候多了一个where  ID=   &  ID
                                End If


                                ' The builder signals failure with the literal "Error", which
                                ' abandons the whole save.
                                If bcsql = "Error" Then
                                    conn.RollbackTrans()
                                    conn.Close()
                                    Exit Sub
                                Else
                                    conn.Execute(bcsql) '执行SQL语句
                                End If

                            End If
                        Next

                        ' When no row was marked, bcsql is still empty here, and the transaction
                        ' is rolled back without writing anything.
                        If bcsql = "" Then
                            MsgBox("暂无数据可保存！", vbExclamation)
                            conn.RollbackTrans() '事务回滚
                            conn.Close()
                            Exit Sub
                        End If

' This label is reached both by falling through after the loop and through On Error; the ADO error
' count and Err decide between commit and rollback.
ET:
                        If conn.Errors.Count = 0 And Err.Number = 0 Then

                            conn.CommitTrans()  '提交成功，更新数据库
                            conn.Close()
                            ZDY_mk.RZ = "职员信息编辑保存操作"
                            Call SQL_mk.Journal(ZDY_mk.RZ)
                            ' Refreshing after the commit reloads the rows, which gives new
                            ' records their IDs and clears every mark.
                            CZ("<%刷新%>") '保存成功后刷新内容
                            MsgBox("保存操作成功！", vbInformation)



                        Else
                            ' The state checks cover errors raised before the connection finished
                            ' opening.
                            If conn.State = ADODB.ObjectStateEnum.adStateOpen Then conn.RollbackTrans() '事务回滚


                            If conn.State = ADODB.ObjectStateEnum.adStateOpen Then '判断链接是否关闭（关闭为0，打开为1）
                                conn.Close()
                            End If
                            If Err.Number = -2147467259 Then
                                MsgBox(" 与数据库失去链接！无法获取数据", vbExclamation)
                            Else
                                MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
                            End If
                        End If

                    End With

                Case "<%删除%>"
                    Dim dsql As String
                    '权限控制
                    With vbt.ActiveSheet
                        If SQL_mk.QuanXian(SQL_mk.sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                            MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                            Exit Sub
                        End If
                    End With


                    If vbYes <> MsgBox("是否要删除勾选的内容行？", vbYesNo) Then Exit Sub
                    ' Collects the IDs of marked rows into a comma list and gathers their sheet
                    ' rows into one union range.
                    For i = 2 To UBound(aryVal)
                        If aryVal(i, 1) = "√" Then

                            ' Marked rows with no ID exist only on the sheet, so they are removed
                            ' from the sheet without a database statement.
                            If aryVal(i, 2) <> 0 Then agsql = agsql & Val(aryVal(i, 2)) & ","
                            ' azsql only records that at least one row was marked, including rows
                            ' that have no ID.
                            azsql = "true"
                            '删除行数据   In
                            With vbt.ActiveSheet
                                If rng Is Nothing Then
                                    rng = .range("D" & i + 4 & ":K" & i + 4)
                                Else
                                    rng = vbt.Union(rng, .range("D" & i + 4 & ":K" & i + 4))
                                End If
                            End With
                        End If
                    Next

                    If agsql <> "" Then
                        ' Drops the trailing comma, so "12,15," becomes "12,15" for the IN list.
                        agsql = Mid(agsql, 1, Len(agsql) - 1)

                        dsql = "  delete from 职员信息 where ID in (" & agsql & ") "
                        ' If the delete statement fails, the command stops before any sheet rows
                        ' are removed, so the sheet still shows the records.
                        If SQL_mk.SSQL(dsql) = False Then Exit Sub
                    End If
                    If azsql = "" Then MsgBox("暂无可删除数据！", vbExclamation) : Exit Sub

                    With vbt.ActiveSheet

                        Call SQL_mk.J()
                        ' Deleting the whole union in one call avoids the row shifts that deleting
                        ' rows one at a time would cause to the later addresses.
                        rng.delete()

                        '删除完成标题内容被设置为解锁，需要重新锁定
                        '改写锁定备注
                        .Range("D6:K" & i - 1).Locked = True
                        Call SQL_mk.s()
                    End With
                    ZDY_mk.RZ = "职员信息删除操作"
                    Call SQL_mk.Journal(ZDY_mk.RZ)
                    MsgBox("删除成功！", vbInformation)

                Case "<%导出%>"
                    '权限控制
                    With vbt.ActiveSheet
                        If SQL_mk.QuanXian(SQL_mk.sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                            MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                            Exit Sub
                        End If
                    End With
                    ' Exports with the query from the most recent refresh, so the file matches the
                    ' filters last applied.
                    Call SQL_mk.DaoCexcel(DCSQL, "职员信息")

                    ZDY_mk.RZ = "导出职员信息"
                    Call SQL_mk.Journal(ZDY_mk.RZ)

            End Select

            ' The snapshot and SQL_mk's arrays are released only when a case finishes without an
            ' early Exit Sub.
            aryVal = Nothing
            SQL_mk.arr = Nothing
            SQL_mk.brr = Nothing
        End If
    End Sub
    Public Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, _
ByVal TargetAddress As String, _
ByVal TargetText As String, _
ByVal TargetRow As Integer) As Boolean

        '记得：
        'sheets_BeforeDoubleClick 是函数、CZ 是过程
        'sheets_BeforeDoubleClick 要调用CZ事件，比如在sheets_BeforeDoubleClick里面 调用CZ 添加行等

        '调试发现知识点：End if 不要漏写、"sheets_BeforeDoubleClick"第一行就不能写Application.EnableEvents = False不然连锁定不成功锁定事件直接不行。方法2 sheets_BeforeDoubleClick = True
        '方法1在所有语句的最后最后一行="sheets_BeforeDoubleClick = True"
        On Error GoTo ET
        vbt = GetObject(, "Excel.Application")
        Dim i As Integer
        With vbt.ActiveSheet
            If TargetColumn = 4 Then
                If TargetAddress = "$D$5" And TargetText = "反选" Then
                    Call SQL_mk.J()
                    .range("D5").Value = "全选"
                    ' Both header loops stop at the last filled E cell, so they cover rows that
                    ' have an ID.
                    For i = 6 To .Range("E65300").End(3).Row
                        .Range("D" & i & ":K" & i).Interior.ColorIndex = 0
                        .Range("D" & i & ":K" & i).Locked = True
                        .Cells(i, "D") = ""
                    Next
                    Call SQL_mk.s()
                    sheets_BeforeDoubleClick = True
                ElseIf TargetAddress = "$D$5" And TargetText = "全选" Then
                    Call SQL_mk.J()
                    .range("D5").Value = "反选"
                    For I = 6 To .Range("E65300").End(3).Row
                        .Range("D" & I & ":K" & I).Interior.ColorIndex = 37
                        .Range("F" & I & ":K" & I).Locked = False
                        .Cells(I, "D") = "√"
                    Next
                    Call SQL_mk.s()
                    sheets_BeforeDoubleClick = True
                End If
                ' TargetText is taken as the clicked cell's current content, which decides whether
                ' the row is being unmarked or marked.
                I = TargetRow
                If I < 6 Then Exit Function
                Call SQL_mk.J()
                If TargetText = "√" Then '解锁
                    .Range("D" & I & ":K" & I).Interior.ColorIndex = 0
                    .Range("D" & I & ":K" & I).Locked = True
                    .Cells(I, "D") = ""
                    sheets_BeforeDoubleClick = True
                Else       '锁定
                    .Range("D" & I & ":K" & I).Interior.ColorIndex = 37
                    .Range("F" & I & ":K" & I).Locked = False
                    .Cells(I, "D") = "√"
                    sheets_BeforeDoubleClick = True
                End If
                Call SQL_mk.s()
            End If
        End With
        Exit Function
ET:
        ' The error path also calls SQL_mk.s, matching the call that closes each normal edit
        ' block.
        Call SQL_mk.s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
        sheets_BeforeDoubleClick = Nothing
    End Function


End Class
