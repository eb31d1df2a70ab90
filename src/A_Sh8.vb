' Maintains the 出库类别 table from the active Excel worksheet. CZ takes a command string and
' refreshes, queries, bulk-ticks, adds, saves, deletes or exports rows. sheets_BeforeDoubleClick
' toggles the tick mark in column D. Both attach to the running Excel instance through GetObject
' and share one sheet layout: a header in row 5, then from row 6 the tick in D, the ID in E and
' the category name in F. A row is marked by putting √ in D, colouring D:F with index 37 and
' unlocking F; unmarking reverses all three, and each sheet change sits between calls to J() and
' s().
Imports gregn6Lib
Imports Excel = Microsoft.Office.Interop.Excel
Imports ADODB
Imports Microsoft.Office
Imports System.Windows.Forms

''' <summary>
''' The three GUIDs below fix the COM identity of the class, so changing them detaches clients
''' registered against the current values.
''' </summary>
<ComClass(A_Sh8.ClassId, A_Sh8.InterfaceId, A_Sh8.EventsId)>
Public Class A_Sh8

#Region "COM GUID"
    Public Const ClassId As String = "34a8c71e-f588-484e-aa7c-f67f57b5c0c9"
    Public Const InterfaceId As String = "cde2fba7-b32e-43c3-b5b2-e6a84d0ac7fe"
    Public Const EventsId As String = "87a4b149-af09-426d-9898-252b11e92d71"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Dim vbt As Excel.Application
    Dim VbSht As Excel.Worksheet
    ''' <summary>
    ''' Holds the SELECT built by the last refresh in this instance; export reuses it, so it stays
    ''' empty until a refresh has run.
    ''' </summary>
    Dim DCSQL As String
    Public Sub CZ(ByVal A As String)
        vbt = GetObject(, "Excel.Application")
        ' When Sheet3!C1 is empty, no command runs; the user is just sent to sheet1.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then vbt.Sheets("sheet1").Activate() : Exit Sub
        Dim shts1 As Object = vbt.ActiveSheet
        Dim crr = shts1.Range("D5" & ":" & "F" & shts1.Range("D65300").End(3).Row + 5).Value
        ' X1 is derived from the snapshot and passed to Zbt later to locate the name column.
        Dim X1 As String = HBt(crr)
        Dim I As Integer
        shts1 = Nothing
        Select Case A
            ' Does nothing apart from the common cleanup at the end.
            Case "返回"
            Case "<%批量勾选%>"
                Dim shts2 As Object = vbt.ActiveSheet
                For I = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1
                    ' Rows are visited in ascending order, so this can only trigger on the first
                    ' row; a selection starting above row 6 changes nothing.
                    If I < 6 Then Exit Sub
                    J()
                    With shts2.Cells(I, "D")
                        ' Toggles the row: a ticked row loses colour, tick and the F unlock; an
                        ' unticked row gains all three.
                        If .Value = "√" Then
                            shts2.Range("D" & I & ":" & "F" & I).Interior.ColorIndex = 0
                            shts2.Range("D" & I & ":" & "F" & I).Locked = True
                            With shts2.Cells(I, "D")
                                .Value = ""
                            End With
                        Else
                            shts2.Range("D" & I & ":" & "F" & I).Interior.ColorIndex = 37
                            shts2.Range("F" & I & ":" & "F" & I).Locked = False
                            With shts2.Cells(I, "D")
                                .Value = "√"
                            End With
                        End If
                    End With
                    s()
                Next I
                shts2 = Nothing
            Case "<%刷新%>"
                Dim Sqlstr As String
                Dim strWhere As String
                Dim shts As Object = vbt.ActiveSheet
                ' The always-true ID>0 condition lets every later filter start with "and".
                strWhere = strWhere & "  where  ID>0  "
                If shts.range("B6").Value <> "" Then
                    ' Single quotes are doubled so B6 stays inside the literal; for example, a'b
                    ' becomes like '%a''b%'.
                    strWhere = strWhere & "  and  类别名称  like '%" & Replace(CStr(shts.range("B6").Value), "'", "''") & "%' "
                End If
                ' The null first column lands in D, so every refreshed row starts unticked, with
                ' the ID in E and the name in F.
                Sqlstr = "SELECT null as ' ', iD, 类别名称"
                Sqlstr = Sqlstr & "  FROM      出库类别 " & strWhere & " order by  类别名称,ID "
                DCSQL = Sqlstr
                J()
                shts.range("D5").Value = "全选"
                ' Old rows are removed down to the used-range row count plus 7 before the new
                ' result is written from D6.
                shts.Range("D6" & ":" & "F" & shts.UsedRange.Rows.count + 7).Delete()
                ' If the query fails, s() is still called before leaving.
                If XSQL(Sqlstr, True, shts.range("D6")) = False Then s() : Exit Sub
                With shts.Range("D5" & ":" & "F" & shts.Range("E65000").End(3).Row)
                    .Borders.LineStyle = 1
                    .HorizontalAlignment = 3
                    .Locked = True
                    .RowHeight = 20
                    .Borders.ColorIndex = 15
                    .NumberFormatLocal = "@"
                End With
                ' Row A3 reports how many records SQL_mk counted for this query.
                shts.Range("A3") = "共查询到" & SQL_mk.count & "条记录。"
                s()
                shts.Range("F6").Select()
                shts = Nothing
            Case "<%查询%>"
                Dim shts As Object = vbt.ActiveSheet
                Select Case A
                    Case "<%查询%>"
                        ' Any ticked row is treated as unsaved editing. Answering No aborts; Yes
                        ' stops the scan and the refresh discards the edits.
                        For I = 2 To UBound(crr)
                            If crr(I, 1) = "√" Then
                                If MsgBox("系统检测到您正在编辑内容,如查询刷新已编辑的内容会被清空,是否继续？", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                                    Exit Sub
                                Else
                                    Exit For
                                End If
                            End If
                        Next I
                End Select
                CZ("<%刷新%>")
                MsgBox("查询完成！", MsgBoxStyle.Information)
                shts = Nothing
            Case "<%添加%>"
                Dim qxSht As Object = vbt.ActiveSheet
                ' The permission key is the text between the markers: "<%添加%>" splits on "<%" into
                ' "添加%>", then on "%>" into "添加".
                If QuanXian(sheetname(qxSht.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation) : Exit Sub
                qxSht = Nothing
                Dim shts As Object = vbt.ActiveSheet
                ' Val turns a cancelled or non-numeric answer into 0, which ends the command.
                Dim iCount As String = Val(InputBox("请输入添加行数(您大概要输入多少行)", "提示", 1))
                If iCount = 0 Then Exit Sub
                ' New rows go below the last filled F cell. For example, if that cell is F10 and
                ' iCount is 3, rows 11–13 are ticked, styled and unlocked, and D13 is selected.
                Dim iRow As Integer = shts.Range("F65300").End(3).Row + 1
                J()
                shts.Range("D" & iRow & ":D" & (iRow + iCount - 1)) = "√"
                With shts.Range("D" & iRow & ":F" & (iRow + iCount - 1))
                    .Borders.LineStyle = 1
                    .HorizontalAlignment = 3
                    .Interior.ColorIndex = 37
                    .RowHeight = 20
                    .Borders.ColorIndex = 15
                    .NumberFormatLocal = "@"
                End With
                shts.Range("F" & iRow & ":" & "F" & (iRow + iCount - 1)).Locked = False
                shts.Range("D" & (iRow + iCount - 1)).Select()
                shts = Nothing
                s()
            Case "<%保存%>"
                Dim qxSht As Object = vbt.ActiveSheet
                If QuanXian(sheetname(qxSht.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation) : Exit Sub
                qxSht = Nothing
                Dim shts As Object = vbt.ActiveSheet
                ' Any runtime error in the loop jumps to er. The normal path also reaches er after
                ' the loop, where the outcome is decided.
                On Error GoTo er
                Dim Sqlstr As String
                Dim strJ As String
                Dim cn As ADODB.Connection = New ADODB.Connection
                If cn.State = ObjectStateEnum.adStateClosed Then cn.Open(strCn)
                cn.BeginTrans()
                For I = 2 To UBound(crr)
                    If crr(I, 1) = "√" Then
                        strJ = ""
                        ' An empty name aborts the whole save and rolls back. The +3 turns the
                        ' array column into the sheet column, because array column 1 is D.
                        If CStr(crr(I, Zbt("类别名称", X1))) = "" Then
                            MsgBox("第" & I + 4 & "行类别名称是必填项！") : shts.Cells(I + 4, Zbt("类别名称", X1) + 3).Select() : cn.RollbackTrans() : cn.Close() : Exit Sub
                        End If
                        Sqlstr = ""
                        ' The field list is passed in the form 类别名称{W<value>}|.
                        Sqlstr = Sqlstr & "类别名称{W" & crr(I, Zbt("类别名称", X1)) & "}|"
                        ' A zero or empty ID means the row has not been saved yet, so it is
                        ' inserted; otherwise it is updated by its ID.
                        If Val(crr(I, 2)) = 0 Then
                            strJ = SQL_CHISHENGLONG("插入", Sqlstr, "出库类别")
                        Else
                            strJ = SQL_CHISHENGLONG("更新", Sqlstr, "出库类别") & "where  ID=" & Val(crr(I, 2))
                        End If
                        ' An "Error" result rolls back every statement already executed in this
                        ' transaction.
                        If strJ = "Error" Then
                            cn.RollbackTrans()
                            cn.Close()
                            Exit Sub
                        End If
                        cn.Execute(strJ)
                    End If
                Next
                ' strJ stays empty only when no row was ticked.
                If strJ = "" Then
                    MsgBox("暂无数据可保存！", MsgBoxStyle.Exclamation) : cn.RollbackTrans() : cn.Close() : Exit Sub
                End If
' Commit happens only when both the ADO error list and the VB error are clear. The refresh that
' follows reloads the sheet and drops all ticks.
er:             If cn.Errors.Count = 0 And Err.Number = 0 Then
                    cn.CommitTrans()
                    cn.Close()
                    RZ = "出库类别编辑保存操作" : SQL_mk.Journal(RZ)
                    MsgBox("保存操作成功！", MsgBoxStyle.Information)
                    CZ("<%刷新%>")
                Else
                    ' State is checked first because the error may have occurred before or after
                    ' the connection opened.
                    If cn.State = ObjectStateEnum.adStateOpen Then cn.RollbackTrans()
                    If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()
                    If Err.Number = -2147467259 Then
                        MsgBox(" 与数据库失去链接！无法获取数据", MsgBoxStyle.Exclamation)
                    Else
                        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
                    End If
                End If
                shts = Nothing
            Case "<%删除%>"
                Dim qxSht As Object = vbt.ActiveSheet
                If QuanXian(sheetname(qxSht.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation) : Exit Sub
                qxSht = Nothing
                Dim Sqlstr As String
                Dim delSql As String
                Dim dels As String
                Dim ifee As Object
                If MsgBox("是否要删除勾选的内容行？", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
                For I = 2 To UBound(crr)
                    If crr(I, 1) = "√" Then
                        ' Only rows with a nonzero ID exist in the table; ticked rows without one
                        ' are just removed from the sheet.
                        If crr(I, 2) <> 0 Then
                            Sqlstr = Sqlstr & Val(crr(I, 2)) & ","
                        End If
                        dels = "true"
                        With vbt.ActiveSheet
                            ' Union gathers every ticked row into one range, so all of them are
                            ' deleted in a single call after the database delete succeeds.
                            If ifee Is Nothing Then
                                ifee = .range("D" & I + 4 & ":" & "F" & I + 4)
                            Else
                                ifee = vbt.Union(ifee, .range("D" & I + 4 & ":" & "F" & I + 4))
                            End If
                        End With
                    End If
                Next
                If Sqlstr <> "" Then
                    ' The trailing comma is removed: "3,7," becomes "3,7", giving ID in (3,7).
                    Sqlstr = Mid(Sqlstr, 1, Len(Sqlstr) - 1)
                    delSql = "  delete from 出库类别 where ID in (" & Sqlstr & ") "
                    ' When the database delete fails, the sheet rows are left untouched.
                    If SSQL(delSql) = False Then Exit Sub
                End If
                If dels = "" Then MsgBox("暂无可删除数据！", MsgBoxStyle.Exclamation) : Exit Sub
                Dim shts As Object = vbt.ActiveSheet
                J()
                ifee.Delete()
                shts.Range("D6" & ":" & "F" & I - 1).Locked = True
                s()
                shts = Nothing
                RZ = "出库类别删除操作" : SQL_mk.Journal(RZ)
                MsgBox("删除成功！", MsgBoxStyle.Information)
            Case "<%导出%>"
                Dim qxSht As Object = vbt.ActiveSheet
                If QuanXian(sheetname(qxSht.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation) : Exit Sub
                qxSht = Nothing
                ' Exports whatever SELECT the last refresh stored, so its filter matches the rows
                ' last loaded.
                DaoCexcel(DCSQL, "出库类别")
                RZ = "导出出库类别信息" : SQL_mk.Journal(RZ)
        End Select
        ' Runs after every case that does not leave early, releasing the snapshot and the SQL_mk
        ' arrays.
        crr = Nothing : SQL_mk.arr = Nothing : SQL_mk.brr = Nothing
    End Sub
    ''' <summary>
    ''' Acts only on column D and returns True whenever it toggled something; otherwise it returns
    ''' False.
    ''' </summary>
    Public Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String,
ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        ' On an error, s() still runs before the message, and the function returns False.
        On Error GoTo 1
        vbt = GetObject(, "Excel.Application")
        Dim sht As Object = vbt.ActiveSheet
        If TargetColumn = 4 Then
            ' D5 works as a switch. When it shows 反选, all rows are cleared and it shows 全选 again;
            ' when it shows 全选, all rows are ticked and it shows 反选.
            If TargetAddress = "$D$5" And TargetText = "反选" Then
                J()
                sht.range("D5").Value = "全选"
                ' Rows run from 6 to the row End(3) returns from E65300, which covers the rows
                ' loaded by the last refresh.
                For I As Integer = 6 To sht.Range("E65300").End(3).Row
                    sht.Range("D" & I & ":" & "F" & I).Interior.ColorIndex = 0
                    sht.Range("D" & I & ":" & "F" & I).Locked = True
                    sht.Cells(I, "D") = ""
                Next I
                s()
                sheets_BeforeDoubleClick = True
            ElseIf TargetAddress = "$D$5" And TargetText = "全选" Then
                J()
                sht.range("D5").Value = "反选"
                For I As Integer = 6 To sht.Range("E65300").End(3).Row
                    sht.Range("D" & I & ":" & "F" & I).Interior.ColorIndex = 37
                    sht.Range("F" & I & ":" & "F" & I).Locked = False
                    sht.Cells(I, "D") = "√"
                Next I
                s()
                sheets_BeforeDoubleClick = True
            End If
            ' D5 is in row 5, so the switch above and this single-row toggle never both run for
            ' one double-click.
            If TargetRow >= 6 Then
                J()
                If TargetText = "√" Then
                    sht.Range("D" & TargetRow & ":" & "F" & TargetRow).Interior.ColorIndex = 0
                    sht.Range("D" & TargetRow & ":" & "F" & TargetRow).Locked = True
                    sht.Cells(TargetRow, "D") = ""
                    sheets_BeforeDoubleClick = True
                Else
                    sht.Range("D" & TargetRow & ":" & "F" & TargetRow).Interior.ColorIndex = 37
                    sht.Range("F" & TargetRow & ":" & "F" & TargetRow).Locked = False
                    sht.Cells(TargetRow, "D") = "√"
                    sheets_BeforeDoubleClick = True
                End If
                s()
            End If
        End If
        sht = Nothing
        Exit Function
1:      s() : MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
    End Function
End Class
