' Drives a worksheet for the 出货单位 database table, in which column D marks rows with "√", column E
' holds the record ID and F:J hold editable fields. CZ runs an action chosen by a command string:
' batch marking, refresh or query with filters from B6:B10, adding rows, saving marked rows in one
' transaction, deleting, and exporting. sheets_BeforeDoubleClick toggles marks one row or all rows
' at a time. Both attach to the running Excel instance through the shared vbt field. Export reuses
' the query that the most recent refresh stored in DCSQL, so it depends on a refresh having run
' first in the same instance.
Imports Microsoft.Office.Interop

<Microsoft.VisualBasic.ComClass("34386b04-5a2f-46a9-b890-5b12eb21820b", "730383b4-1247-485c-a8f8-e768cadd30bf", "21503aaa-7ad1-4844-8579-a573db45561c")>
Public Class B_Sh10
    Public Const ClassId As String = "34386b04-5a2f-46a9-b890-5b12eb21820b"
    Public Const InterfaceId As String = "730383b4-1247-485c-a8f8-e768cadd30bf"
    Public Const EventsId As String = "21503aaa-7ad1-4844-8579-a573db45561c"
    Dim vbt As Excel.Application
    Dim VbSht As Excel.Worksheet
    ''' <summary>
    ''' Set only by the refresh branch and read by the export branch; it stays empty until a refresh
    ''' has run.
    ''' </summary>
    Dim DCSQL As String
    ''' <summary>
    ''' A selects the action, and the permission-checked actions take the text between "&lt;%" and
    ''' "%&gt;" as the permission name. For example, "&lt;%保存%&gt;" is checked as 保存. An unmatched A
    ''' only snapshots the sheet and clears the arrays.
    ''' </summary>
    Sub CZ(ByVal A As String)
        Dim SQL$, Flag$, EXCELH, A0$, i%
        Dim B0$, G1$, ZD
        vbt = GetObject(, "Excel.Application")
        ' When Sheet3!C1 is empty, no action runs: sheet1 is activated and the method returns.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        End If
        With vbt.ActiveSheet
            ' Snapshots D5:J down to five rows past the last filled D cell, as a 1-based 2-D
            ' array. Row 1 is the header row 5, so array row i is sheet row i+4 (i=2 is row 6).
            ' Column 1 is D (the mark) and column 2 is E (the ID).
            EXCELH = .Range("D5:J" & .Range("D65300").End(3).Row + 5).Value
            A0 = HBt(EXCELH)
        End With
        Select Case A
            Case "返回"

            Case "<%批量勾选%>"

                With vbt.ActiveSheet
                    ' Toggles every row of the current selection. It stops as soon as a row above
                    ' 6 is reached, so a selection that starts in the header area changes nothing.
                    For i = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1
                        If i < 6 Then
                            Exit Sub
                        End If
                        J()
                        ' A marked row is unmarked, cleared to colour index 0 and fully locked. An
                        ' unmarked row gets "√", colour index 37, and F:J unlocked so only the
                        ' data fields become editable.
                        If .Cells(i, "D").Value = "√" Then
                            .Range("D" & i & ":J" & i).Interior.ColorIndex = 0
                            .Range("D" & i & ":J" & i).Locked = True
                            .Cells(i, "D").Value = ""
                        Else
                            .Range("D" & i & ":J" & i).Interior.ColorIndex = 37
                            .Range("F" & i & ":J" & i).Locked = False
                            .Cells(i, "D").Value = "√"
                        End If
                        s()
                    Next
                End With
            Case "<%刷新%>"

                With vbt.ActiveSheet
                    ' The filter always starts from ID>0, so each optional condition can simply
                    ' append "and ...". Single quotes in the filter cells are doubled before they
                    ' go inside the LIKE pattern.
                    SQL = SQL & "  where  ID>0  "
                    If .range("B6").Value <> "" Then
                        SQL = SQL & "  and  出货单位  like '%" & Replace(CStr(.range("B6").Value), "'", "''") & "%' "
                    End If
                    If .range("B7").Value <> "" Then
                        SQL = SQL & "  and  联系人  like '%" & Replace(CStr(.range("B7").Value), "'", "''") & "%' "
                    End If
                    If .range("B8").Value <> "" Then
                        SQL = SQL & "  and  联系电话  like '%" & Replace(CStr(.range("B8").Value), "'", "''") & "%' "
                    End If
                    If .range("B9").Value <> "" Then
                        SQL = SQL & "  and  单位地址  like '%" & Replace(CStr(.range("B9").Value), "'", "''") & "%' "
                    End If
                    If .range("B10").Value <> "" Then
                        SQL = SQL & "  and  备注  like '%" & Replace(CStr(.range("B10").Value), "'", "''") & "%' "
                    End If
                    ' The leading null column lands in D so that the ID lands in E. This is the
                    ' column layout that save and delete read back through EXCELH.
                    B0 = "SELECT null as ' ', iD,  出货单位,联系人,联系电话,单位地址,备注"
                    B0 = B0 & "  FROM      出货单位 " & SQL & " order by  出货单位,ID  "
                    DCSQL = B0
                    J()
                    .range("D5").Value = "全选"
                    ' Old results are removed before the new rows are written from D6 down. This
                    ' is why the query action warns when marked rows would be lost.
                    .Range("D6:J" & .UsedRange.Rows.count + 7).Delete()
                    If XSQL(B0, True, .range("D6")) = False Then
                        s()
                        Exit Sub
                    End If
                    ' Formats the header plus every returned row, measured by the last filled E
                    ' cell. The text number format keeps entered values from being converted.
                    With .Range("D5:J" & .Range("E65000").End(3).Row)
                        .Borders.LineStyle = 1
                        .HorizontalAlignment = 3
                        .Locked = True
                        .RowHeight = 20
                        .Borders.ColorIndex = 15
                        .NumberFormatLocal = "@"
                    End With
                    .Range("A3") = "共查询到" & count & "条记录。"
                    s()
                    .Range("F6").Select()
                End With
            Case "<%查询%>"

                With vbt.ActiveSheet
                    If A = "<%查询%>" Then
                        ' Starts at 2 to skip the header. The loop stops at the first marked row,
                        ' so the warning appears at most once.
                        For i = 2 To UBound(EXCELH)
                            If EXCELH(i, 1) = "√" Then
                                If MsgBox("系统检测到您正在编辑内容,如查询刷新已编辑的内容会被清空,是否继续？", vbYesNo) <> vbYes Then
                                    Exit Sub
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    CZ("<%刷新%>")
                    MsgBox("查询完成！", vbInformation)
                End With
            Case "<%添加%>"

                With vbt.ActiveSheet
                    ' When QuanXian returns False for this sheet and action, the user is told and
                    ' nothing changes. The same guard precedes save, delete and export.
                    If QuanXian(sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    Dim I0$
                    ' Cancel or non-numeric input gives 0 and ends the action. Otherwise new rows
                    ' start below the last filled F cell: for a last row of 12 and an input of 3,
                    ' rows 13 to 15 are marked and formatted.
                    I0 = Val(InputBox("请输入添加行数(您大概要输入多少行)", "提示", 1))
                    If I0 = 0 Then Exit Sub
                    Dim A2%
                    A2 = .Range("F65300").End(3).Row + 1
                    J()
                    .Range("D" & A2 & ":D" & A2 + I0 - 1) = "√"
                    With .Range("D" & A2 & ":J" & A2 + I0 - 1)
                        .Borders.LineStyle = 1
                        .HorizontalAlignment = 3
                        .Interior.ColorIndex = 37
                        .RowHeight = 20
                        .Borders.ColorIndex = 15
                        .NumberFormatLocal = "@"
                    End With
                    ' Only F:J are unlocked, leaving the new rows' E cells empty. Save relies on
                    ' that empty ID to insert.
                    .Range("F" & A2 & ":J" & A2 + I0 - 1).Locked = False
                    .Range("D" & A2 + I0 - 1).Select()
                    s()
                End With
            Case "<%保存%>"

                With vbt.ActiveSheet
                    If QuanXian(sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                    ' Any runtime error jumps to Errpro with Err.Number set, where the open
                    ' transaction is rolled back instead of committed.
                    On Error GoTo Errpro
                    Dim A3$, A4$
                    Dim ADOCMD As New ADODB.Connection
                    If ADOCMD.State = ADODB.ObjectStateEnum.adStateClosed Then ADOCMD.Open(strCn)
                    ADOCMD.BeginTrans()
                    ' All marked rows go through one transaction. A marked row with an empty 出货单位
                    ' rolls everything back, then selects that cell at sheet row i+4 and column
                    ' Zbt+3 (index 3 gives F).
                    For i = 2 To UBound(EXCELH)
                        If EXCELH(i, 1) = "√" Then
                            A3 = ""
                            If CStr(EXCELH(i, Zbt("出货单位", A0))) = "" Then
                                MsgBox("第" & i + 4 & "行出货单位是必填项！")
                                .Cells(i + 4, Zbt("出货单位", A0) + 3).Select()
                                ADOCMD.RollbackTrans()
                                ADOCMD.Close()
                                Exit Sub
                            End If
                            A4 = ""
                            ' Builds a "name{W value}|" list of the five fields, which
                            ' SQL_CHISHENGLONG turns into a statement for the 出货单位 table.
                            A4 = A4 & "出货单位{W" & EXCELH(i, Zbt("出货单位", A0)) & "}|"
                            A4 = A4 & "联系人{W" & EXCELH(i, Zbt("联系人", A0)) & "}|"
                            A4 = A4 & "联系电话{W" & EXCELH(i, Zbt("联系电话", A0)) & "}|"
                            A4 = A4 & "单位地址{W" & EXCELH(i, Zbt("单位地址", A0)) & "}|"
                            A4 = A4 & "备注{W" & EXCELH(i, Zbt("备注", A0)) & "}|"
                            ' An empty or zero ID means the row was added on the sheet and is
                            ' inserted. Otherwise the row is updated by its ID.
                            If Val(EXCELH(i, 2)) = 0 Then
                                A3 = SQL_CHISHENGLONG("插入", A4, "出货单位")
                            Else
                                A3 = SQL_CHISHENGLONG("更新", A4, "出货单位") & "where  ID=" & Val(EXCELH(i, 2))
                            End If
                            ' An "Error" result stops the save and discards the statements already
                            ' run in this transaction.
                            If A3 = "Error" Then ADOCMD.RollbackTrans() : ADOCMD.Close() : Exit Sub
                            ADOCMD.Execute(A3)
                        End If
                    Next
                    ' A3 is reset for every marked row, so it is still empty here only when no row
                    ' was marked.
                    If A3 = "" Then
                        MsgBox("暂无数据可保存！", vbExclamation)
                        ADOCMD.RollbackTrans()
                        ADOCMD.Close()
                        Exit Sub
                    End If
Errpro:
                    ' Reached both by falling through after the loop and by an error jump. It
                    ' commits, logs and refreshes only when neither ADO nor VB reported an error.
                    If ADOCMD.Errors.Count = 0 And Err.Number = 0 Then
                        ADOCMD.CommitTrans() : ADOCMD.Close()
                        RZ = "出货单位编辑保存操作"
                        Journal(RZ)
                        MsgBox("保存操作成功！", vbInformation)
                        CZ("<%刷新%>")
                    Else
                        If ADOCMD.State = ADODB.ObjectStateEnum.adStateOpen Then ADOCMD.RollbackTrans()
                        If ADOCMD.State = ADODB.ObjectStateEnum.adStateOpen Then ADOCMD.Close()
                        ' This error number gets the lost-connection message; any other error
                        ' shows its number and description.
                        If Err.Number = -2147467259 Then
                            MsgBox(" 与数据库失去链接！无法获取数据", vbExclamation)
                        Else
                            MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
                        End If
                    End If
                End With
            Case "<%删除%>"

                With vbt.ActiveSheet
                    If QuanXian(sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                End With
                If MsgBox("是否要删除勾选的内容行？", vbYesNo) <> vbYes Then Exit Sub
                ' Marked rows with a nonzero ID are collected for the database delete. Every
                ' marked row, saved or new, is gathered into one range ZD so the sheet rows can be
                ' removed together.
                For i = 2 To UBound(EXCELH)
                    If EXCELH(i, 1) = "√" Then
                        If EXCELH(i, 2) <> 0 Then
                            G1 = G1 & Val(EXCELH(i, 2)) & ","
                        End If
                        Flag = "true"
                        If ZD Is Nothing Then
                            ZD = vbt.ActiveSheet.range("D" & i + 4 & ":J" & i + 4)
                        Else
                            ZD = vbt.Union(ZD, vbt.ActiveSheet.range("D" & i + 4 & ":J" & i + 4))
                        End If
                    End If
                Next
                If G1 <> "" Then
                    ' Drops the trailing comma, so IDs 3 and 7 give "3,7" for the IN list.
                    G1 = Mid(G1, 1, Len(G1) - 1)
                    Dim A5$
                    A5 = "  delete from 出货单位 where ID in (" & G1 & ") "
                    ' If the database delete fails, the sheet rows are left in place.
                    If SSQL(A5) = False Then
                        Exit Sub
                    End If
                End If
                ' Flag is set only by a marked row, so with no marks nothing is deleted and the
                ' user is told.
                If Flag = "" Then MsgBox("暂无可删除数据！", vbExclamation) : Exit Sub
                With vbt.ActiveSheet
                    J()
                    ZD.delete()
                    .Range("D6:J" & i - 1).Locked = True
                    s()
                End With
                RZ = "出货单位删除操作"
                Journal(RZ)
                MsgBox("删除成功！", vbInformation)
            Case "<%导出%>"

                With vbt.ActiveSheet
                    If QuanXian(sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                End With
                ' Exports with the query from the last refresh, which keeps its filters and order.
                DaoCexcel(DCSQL, "出货单位")
                RZ = "导出出货单位信息"
                Journal(RZ)
        End Select
        ' Releases the snapshot and the arr/brr arrays after every action that reaches the end.
        Erase EXCELH
        Erase arr
        Erase brr
    End Sub

    ''' <summary>
    ''' The caller passes the double-clicked cell's column, absolute address, text and row. The
    ''' function returns True only when it toggled something, and only column D is handled. Errors
    ''' are reported and the flow continues through s().
    ''' </summary>
    Public Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String, ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        On Error GoTo Errpro
        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            If TargetColumn = 4 Then
                ' The D5 header flips between 全选 and 反选. 反选 unmarks and locks every row from 6 to
                ' the last filled E cell, while 全选 marks them all and unlocks F:J.
                If TargetAddress = "$D$5" And TargetText = "反选" Then
                    J()
                    .range("D5").Value = "全选"
                    Dim i%
                    For i = 6 To .Range("E65300").End(3).Row
                        .Range("D" & i & ":J" & i).Interior.ColorIndex = 0
                        .Range("D" & i & ":J" & i).Locked = True
                        .Cells(i, "D") = ""
                    Next
                    s()
                    sheets_BeforeDoubleClick = True
                ElseIf TargetAddress = "$D$5" And TargetText = "全选" Then
                    J()
                    .range("D5").Value = "反选"
                    Dim i%
                    For i = 6 To .Range("E65300").End(3).Row
                        .Range("D" & i & ":J" & i).Interior.ColorIndex = 37
                        .Range("F" & i & ":J" & i).Locked = False
                        .Cells(i, "D") = "√"
                    Next
                    s()
                    sheets_BeforeDoubleClick = True
                End If
                Dim A0%
                A0 = TargetRow
                ' Header clicks have TargetRow 5 and end here. Only data rows from 6 down are
                ' toggled one at a time.
                If A0 < 6 Then
                    Exit Function
                End If
                J()
                ' The clicked cell's text decides the direction: "√" unmarks and locks the row,
                ' and anything else marks it and unlocks F:J, matching the batch toggle in CZ.
                If TargetText = "√" Then
                    .Range("D" & A0 & ":J" & A0).Interior.ColorIndex = 0
                    .Range("D" & A0 & ":J" & A0).Locked = True
                    .Cells(A0, "D") = ""
                    sheets_BeforeDoubleClick = True
                Else
                    .Range("D" & A0 & ":J" & A0).Interior.ColorIndex = 37
                    .Range("F" & A0 & ":J" & A0).Locked = False
                    .Cells(A0, "D") = "√"
                    sheets_BeforeDoubleClick = True
                End If
                s()
            End If
        End With
        Exit Function
Errpro:
        s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
    End Function
End Class
