' Runs an Excel worksheet that edits the 入库类别 (inbound category) table, exposed to COM. From D6
' down, each sheet row holds a tick "√" in D, the record ID in E and the category name in F. CZ
' takes an action tag such as "<%刷新%>" and does one of these: re-query the table into the sheet,
' toggle ticks, append blank rows, save ticked rows in one ADO transaction, delete ticked rows, or
' export. sheets_BeforeDoubleClick toggles single rows, or every row from the D5 header. Both
' methods attach to the running Excel on each call, and export reuses the SQL kept by the latest
' refresh.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

''' <summary>
''' The three GUIDs repeat ClassId, InterfaceId and EventsId below, so a change to one must be made
''' to both.
''' </summary>
<ComClass("9861077e-9197-4e6a-86f6-723652242030", "933f36d7-fd10-4cf6-89b8-e75a689a30ff", "ef4aa18d-e763-4cb8-a906-e34228796788")> _
Public Class A_sh7
    Public Const ClassId As String = "9861077e-9197-4e6a-86f6-723652242030"
    Public Const InterfaceId As String = "933f36d7-fd10-4cf6-89b8-e75a689a30ff"
    Public Const EventsId As String = "ef4aa18d-e763-4cb8-a906-e34228796788"

    Dim vbt As Excel.Application
    Dim VbSht As Excel.Worksheet
    ''' <summary>
    ''' Query text built by the last refresh and passed to export; it stays empty until a refresh
    ''' has run in this instance.
    ''' </summary>
    Private DCSQL As String

    ''' <summary>
    ''' A is an action tag. Its text between "&lt;%" and "%&gt;" is also the permission name checked
    ''' for add, save, delete and export.
    ''' </summary>
    Public Sub CZ(ByVal A As String)
        Dim kk1 As String
        Dim kk As String
        Dim kk2 As String
        Dim SQL As String
        Dim Shuju
        Dim Zd As String
        Dim LK As Boolean
        Dim i As Integer
        Dim YY As String
        Dim SC As Object
        vbt = GetObject(, "Excel.Application")
        ' When Sheet3!C1 is empty, no action runs; only sheet1 is activated.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
        Else
            With vbt.ActiveSheet
                ' Snapshot of D5:F down to five rows past the last filled D cell. Row 1 of the
                ' array is the D5 header, so array row i is sheet row i+4 (i=2 is row 6). Columns
                ' 1, 2 and 3 are D (tick), E (ID) and F (name).
                Shuju = .Range("D5:F" & .Range("D65300").End(3).Row + 5).Value
                Zd = ZDY_mk.HBt(Shuju)
            End With
            Select Case A
                ' Nothing is done for "返回" beyond the array release after the Select.
                Case "返回"
                Case "<%批量勾选%>"
                    With vbt.ActiveSheet
                        For i = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1
                            ' The whole Sub ends at the first selected row above 6, so a selection
                            ' that starts in the header area changes nothing.
                            If i < 6 Then Exit Sub
                            SQL_mk.J()
                            If .Cells(i, "D").Value = "√" Then
                                .Range("D" & i & ":F" & i).Interior.ColorIndex = 0
                                .Range("D" & i & ":F" & i).Locked = True
                                .Cells(i, "D").Value = ""
                            Else
                                .Range("D" & i & ":F" & i).Interior.ColorIndex = 37
                                .Range("F" & i & ":F" & i).Locked = False
                                .Cells(i, "D").Value = "√"
                            End If
                            SQL_mk.s()
                        Next
                    End With
                Case "<%刷新%>"
                    With vbt.ActiveSheet
                        ' The WHERE clause always starts with ID>0 so that the optional filter can
                        ' be appended with "and". A B6 value of O'Neil becomes like '%O''Neil%'
                        ' because quotes are doubled.
                        kk = kk & "  where  " & "ID>0  "
                        If .range("B6").Value <> "" Then kk = kk & "  and  " & "类别名称" & "  like '%" & _
                            Replace(CStr(.range("B6").Value), "'", "''") & "%' "
                        ' The blank first column lands in D as the empty tick cell, then ID in E
                        ' and the name in F.
                        kk1 = "SELECT null as ' ', iD, 类别名称"

                        kk1 = kk1 & "  FROM      入库类别 " & kk & " order by  类别名称,ID "
                        DCSQL = kk1
                        SQL_mk.J()
                        .range("D5").Value = "全选"
                        ' The delete runs two rows past the used-range row count, so old results
                        ' and appended rows are all removed before the new results are written.
                        .Range("D6:F" & .UsedRange.Rows.count + 7).Delete()
                        ' On a failed query, the sheet stays cleared and the Sub stops after
                        ' SQL_mk.s().
                        If SQL_mk.XSQL(kk1, True, .range("D6")) = False Then SQL_mk.s() : Exit Sub
                        ' Formatting covers the header plus every row down to the last filled E
                        ' cell, which is the ID column of the results.
                        With .Range("D5:F" & .Range("E65000").End(3).Row)
                            .Borders.LineStyle = 1
                            .HorizontalAlignment = 3
                            .Locked = True
                            .RowHeight = 20
                            .Borders.ColorIndex = 15
                            .NumberFormatLocal = "@"
                        End With
                        .Range("A3") = "共查询到" & SQL_mk.count & "条记录。"
                        SQL_mk.s()
                        .Range("F6").Select()
                    End With
                Case "<%查询%>"
                    With vbt.ActiveSheet
                        If A = "<%查询%>" Then
                            ' A single ticked row counts as unsaved editing. The user is asked
                            ' once; No cancels the whole query.
                            For i = 2 To UBound(Shuju)
                                If Shuju(i, 1) = "√" Then
                                    LK = (MsgBox("系统检测到您正在编辑内容,如查询刷新已编辑的内容会被清空,是否继续？", MsgBoxStyle.YesNo) = MsgBoxResult.Yes)
                                    If LK = False Then
                                        Exit Sub
                                    Else
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        ' The recursive refresh takes a fresh snapshot of the sheet and rebuilds
                        ' it.
                        CZ("<%刷新%>")
                        MsgBox("查询完成！", vbInformation)
                    End With
                Case "<%添加%>"
                    With vbt.ActiveSheet
                        ' For "<%添加%>", the nested Split yields "添加". That name and the sheet's
                        ' name decide whether the action is allowed.
                        If SQL_mk.QuanXian(SQL_mk.sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                            MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                            Exit Sub
                        End If
                    End With
                    With vbt.ActiveSheet
                        Dim HH As String
                        Dim SSS As Integer
                        ' Val turns blank or non-numeric input into 0, which cancels the add.
                        HH = Val(InputBox("请输入添加行数(您大概要输入多少行)", "提示", 1))
                        If HH = 0 Then Exit Sub
                        ' New rows start under the last filled F cell. With the last name in row
                        ' 10 and 3 requested, rows 11–13 are ticked, coloured and get an unlocked
                        ' F cell.
                        SSS = .Range("F65300").End(3).Row + 1 '寻找内容区最后一行
                        SQL_mk.J()
                        .Range("D" & SSS & ":D" & SSS + HH - 1) = "√"
                        With .Range("D" & SSS & ":F" & SSS + HH - 1)
                            .Borders.LineStyle = 1
                            .HorizontalAlignment = 3
                            .Interior.ColorIndex = 37
                            .RowHeight = 20
                            .Borders.ColorIndex = 15
                            .NumberFormatLocal = "@"
                        End With
                        .Range("F" & SSS & ":F" & SSS + HH - 1).Locked = False
                        .Range("D" & SSS + HH - 1).Select()
                    End With
                    SQL_mk.s()
                Case "<%保存%>"
                    With vbt.ActiveSheet
                        If SQL_mk.QuanXian(SQL_mk.sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                            MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                            Exit Sub
                        End If
                    End With
                    With vbt.ActiveSheet
                        ' Any runtime error from here jumps to BcCw. There the still-open
                        ' transaction is rolled back and the error is shown.
                        On Error GoTo BcCw
                        Dim ZDZ As String
                        Dim cnn As New ADODB.Connection
                        If cnn.State = ADODB.ObjectStateEnum.adStateClosed Then cnn.Open(SQL_mk.strCn)
                        cnn.BeginTrans()
                        For i = 2 To UBound(Shuju)
                            If Shuju(i, 1) = "√" Then
                                SQL = ""
                                ' The category name is required. The message gives the sheet row
                                ' (array row + 4), and the selected cell is column offset + 3,
                                ' which maps array column 3 to F.
                                If CStr(Shuju(i, ZDY_mk.Zbt("类别名称", Zd))) = "" Then
                                    MsgBox("第" & i + 4 & "行类别名称是必填项！")
                                    .Cells(i + 4, ZDY_mk.Zbt("类别名称", Zd) + 3).Select()
                                    cnn.RollbackTrans()
                                    cnn.Close()
                                    Exit Sub
                                End If
                                ZDZ = ""
                                ' The field list is passed to SQL_mk.SQL_CHISHENGLONG in a name{W
                                ' value}| form, together with the table name and the verb.
                                ZDZ = ZDZ & "类别名称{W" & Shuju(i, ZDY_mk.Zbt("类别名称", Zd)) & "}|"
                                ' A blank or zero ID marks a row never saved, so it is inserted;
                                ' otherwise the row with that ID is updated.
                                If Val(Shuju(i, 2)) = 0 Then
                                    SQL = SQL_mk.SQL_CHISHENGLONG("插入", ZDZ, "入库类别")
                                Else
                                    SQL = SQL_mk.SQL_CHISHENGLONG("更新", ZDZ, "入库类别") & "where  ID=" & Val(Shuju(i, 2))
                                End If
                                ' The literal "Error" from the SQL builder aborts every row
                                ' already executed in this transaction.
                                If SQL = "Error" Then cnn.RollbackTrans() : cnn.Close() : Exit Sub
                                cnn.Execute(SQL)
                            End If
                        Next
                        ' SQL is reset only inside a ticked row, so it is still empty here when no
                        ' row was ticked.
                        If SQL = "" Then
                            MsgBox("暂无数据可保存！", MsgBoxStyle.Exclamation)
                            cnn.RollbackTrans()
                            cnn.Close()
                            Exit Sub
                        End If
BcCw:
                        ' The label is reached by falling through after the loop or through On
                        ' Error. The commit happens only when neither ADO nor the runtime recorded
                        ' an error.
                        If cnn.Errors.Count = 0 And Err.Number = 0 Then
                            cnn.CommitTrans()
                            cnn.Close()
                            ZDY_mk.RZ = "入库类别编辑保存操作"
                            SQL_mk.Journal(ZDY_mk.RZ)
                            MsgBox("保存操作成功！", MsgBoxStyle.Information)
                            ' Refreshing after a commit reloads the sheet, so inserted rows show
                            ' their new IDs.
                            CZ("<%刷新%>")
                        Else
                            If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then cnn.RollbackTrans()
                            If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then cnn.Close()
                            ' This one error code is reported as a lost database connection; every
                            ' other code is shown with its description.
                            If Err.Number = -2147467259 Then
                                MsgBox(" 与数据库失去链接！无法获取数据", MsgBoxStyle.Exclamation)
                            Else
                                MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
                            End If
                        End If
                    End With
                Case "<%删除%>"
                    Dim SCSQL As String
                    With vbt.ActiveSheet
                        If SQL_mk.QuanXian(SQL_mk.sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                            MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                            Exit Sub
                        End If
                    End With
                    If MsgBox("是否要删除勾选的内容行？", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
                    For i = 2 To UBound(Shuju)
                        If Shuju(i, 1) = "√" Then
                            ' Only saved rows (non-zero ID) are collected for the database. Ticked
                            ' rows with no ID are removed from the sheet only.
                            If Shuju(i, 2) <> 0 Then kk2 = kk2 & Val(Shuju(i, 2)) & ","
                            YY = "true"
                            With vbt.ActiveSheet
                                If SC Is Nothing Then
                                    SC = .range("D" & i + 4 & ":F" & i + 4)
                                Else
                                    ' Each ticked row is added to one multi-area range, so all of
                                    ' them can be deleted in a single call.
                                    SC = vbt.Union(SC, .range("D" & i + 4 & ":F" & i + 4))
                                End If
                            End With
                        End If
                    Next
                    If kk2 <> "" Then
                        ' The trailing comma is dropped: IDs 3 and 7 build "3,7," and become "3,7"
                        ' for the IN list.
                        kk2 = Mid(kk2, 1, Len(kk2) - 1)
                        SCSQL = "  delete from 入库类别 where ID in (" & kk2 & ") "
                        ' When the database delete fails, the sheet rows are left in place.
                        If SQL_mk.SSQL(SCSQL) = False Then Exit Sub
                    End If
                    If YY = "" Then
                        MsgBox("暂无可删除数据！", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                    With vbt.ActiveSheet
                        SQL_mk.J()
                        ' The sheet rows are removed only after the database delete has succeeded,
                        ' or when there was nothing to delete there.
                        SC.delete()
                        .Range("D6:F" & i - 1).Locked = True
                        SQL_mk.s()
                    End With
                    ZDY_mk.RZ = "入库类别删除操作"
                    SQL_mk.Journal(ZDY_mk.RZ)
                    MsgBox("删除成功！", MsgBoxStyle.Information)
                Case "<%导出%>"
                    With vbt.ActiveSheet
                        If SQL_mk.QuanXian(SQL_mk.sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                            MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                            Exit Sub
                        End If
                    End With
                    ' Exports whatever DCSQL held from the last refresh, not what is on the sheet
                    ' now.
                    SQL_mk.DaoCexcel(DCSQL, "入库类别")
                    ZDY_mk.RZ = "导出入库类别信息"
                    SQL_mk.Journal(ZDY_mk.RZ)
            End Select
            ' Releases the snapshot and the shared arrays of SQL_mk after every action that did
            ' not exit early.
            Shuju = Nothing
            SQL_mk.arr = Nothing
            SQL_mk.brr = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles a double-click in column D: on the D5 header it ticks or clears every row, and on a
    ''' data row it toggles that row. It returns True when it changed the sheet and False otherwise,
    ''' including after an error.
    ''' </summary>
    Public Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String, ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        sheets_BeforeDoubleClick = False
        Dim DJH As Integer
        On Error GoTo Ts
        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            If TargetColumn = 4 Then
                ' The header text shows the next action. "反选" clears every row and flips the
                ' header back to "全选"; "全选" ticks every row and flips it to "反选".
                If TargetAddress = "$D$5" And TargetText = "反选" Then
                    SQL_mk.J()
                    .range("D5").Value = "全选"
                    Dim h As Integer
                    ' The loop runs to the last filled ID cell, so rows without an ID below that
                    ' are not touched.
                    h = .Range("E65300").End(3).Row '寻找内容区最后一行
                    For DJH = 6 To h
                        .Range("D" & DJH & ":F" & DJH).Interior.ColorIndex = 0
                        .Range("D" & DJH & ":F" & DJH).Locked = True
                        .Cells(DJH, "D") = ""
                    Next
                    SQL_mk.s()
                    sheets_BeforeDoubleClick = True
                ElseIf TargetAddress = "$D$5" And TargetText = "全选" Then
                    SQL_mk.J()
                    .range("D5").Value = "反选"
                    Dim h As Integer
                    h = .Range("E65300").End(3).Row '寻找内容区最后一行
                    For DJH = 6 To h
                        .Range("D" & DJH & ":F" & DJH).Interior.ColorIndex = 37
                        .Range("F" & DJH & ":F" & DJH).Locked = False
                        .Cells(DJH, "D") = "√"
                    Next
                    SQL_mk.s()
                    sheets_BeforeDoubleClick = True
                End If
                DJH = TargetRow
                ' A header double-click also reaches this point, but its row 5 exits here, so no
                ' single-row toggle follows.
                If DJH < 6 Then Exit Function
                SQL_mk.J()
                ' TargetText is the clicked cell's text, so a tick is cleared and anything else
                ' becomes ticked with its name cell unlocked.
                If TargetText = "√" Then
                    .Range("D" & DJH & ":F" & DJH).Interior.ColorIndex = 0
                    .Range("D" & DJH & ":F" & DJH).Locked = True
                    .Cells(DJH, "D") = ""
                    sheets_BeforeDoubleClick = True
                Else
                    .Range("D" & DJH & ":F" & DJH).Interior.ColorIndex = 37
                    .Range("F" & DJH & ":F" & DJH).Locked = False
                    .Cells(DJH, "D") = "√"
                    sheets_BeforeDoubleClick = True
                End If
                SQL_mk.s()
            End If
        End With
        Exit Function
Ts:
        ' SQL_mk.s() is called on error as well, so it follows the SQL_mk.J() calls in this
        ' function on both paths.
        SQL_mk.s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
    End Function

End Class
