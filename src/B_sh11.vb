' Drives an Excel worksheet that lists warehouse records from table 仓库信息 in columns D to J, with a
' check mark in D and the record ID in E. CZ attaches to the running Excel, reads the grid into
' arr, and then runs the action named by its argument: refresh or query, add rows, save, delete or
' export. Save and delete work only on rows marked "√". A checked row gets color index 37 and
' unlocked cells F:J, and an unchecked row gets color 0 and locked cells. CZ and the double-click
' handler both keep this pairing.
Imports Microsoft.Office.Interop

''' <summary>
''' The three GUIDs in the attribute repeat ClassId, InterfaceId and EventsId below, so a change to
''' one must be made in both places.
''' </summary>
<Microsoft.VisualBasic.ComClass("7efe26aa-ea16-4de4-a89f-69378549676b", "66f1c51d-9c5c-42df-908b-2836b64d0b34", "e9cb5c74-4338-41e2-a3c8-1a05ce59784c")> _
Public Class B_sh11

    Public Const ClassId As String = "7efe26aa-ea16-4de4-a89f-69378549676b"
    Public Const InterfaceId As String = "66f1c51d-9c5c-42df-908b-2836b64d0b34"
    Public Const EventsId As String = "e9cb5c74-4338-41e2-a3c8-1a05ce59784c"

    ''' <summary>
    ''' Reassigned from the running Excel instance each time CZ or the double-click handler is
    ''' entered.
    ''' </summary>
    Dim vbt As Excel.Application
    Dim VbSht As Excel.Worksheet
    ''' <summary>
    ''' Holds the SELECT built by the last refresh; the export action passes whatever is stored
    ''' here.
    ''' </summary>
    Dim DCSQL As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A is an action label such as "&lt;%保存%&gt;"; "返回" and unmatched labels do only the shared
    ''' setup and cleanup.
    ''' </summary>
    Public Sub CZ(A As String)

        vbt = GetObject(, "Excel.Application")
        ' Every action first needs Sheet3!C1 to be non-empty; otherwise sheet1 is activated and
        ' nothing else runs.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        End If
        Dim sh As Object
        sh = vbt.ActiveSheet
        Dim arr As Object
        ' The last filled row in D is found by moving up from row 65300, plus 5 spare rows; e.g.
        ' last row 20 gives D5:J25. arr row 1 is header row 5, so arr row i is sheet row i+4 and
        ' loops start at 2.
        arr = sh.Range("D5:J" & sh.Range("D65300").End(3).Row + 5).Value
        Dim d As String
        Dim i As Integer
        ' d is built from the whole grid and later passed with a header name to Zbt, whose result
        ' is used as arr's column index.
        d = HBt(arr)
        sh = Nothing
        Select Case A

            Case "返回"

            Case "<%批量勾选%>"
                Dim t As Object
                t = vbt.ActiveSheet
                ' Toggles the mark on each selected row; a selection starting above row 6 leaves
                ' the sub at its first row.
                For i = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1
                    If i >= 6 Then

                        Call J()
                        With t.Cells(i, "D")
                            If .Value = "√" Then
                                ' Unchecking recolors and relocks the whole row, including F:J.
                                t.Range("D" & i & ":J" & i).Interior.ColorIndex = 0
                                t.Range("D" & i & ":J" & i).Locked = True
                                With t.Cells(i, "D")
                                    .Value = ""
                                End With

                            Else
                                ' Checking unlocks only F:J, so the mark column D and the ID
                                ' column E stay protected.
                                t.Range("D" & i & ":J" & i).Interior.ColorIndex = 37
                                t.Range("F" & i & ":J" & i).Locked = False
                                With t.Cells(i, "D")
                                    .Value = "√"
                                End With

                            End If
                        End With
                        Call s()
                    Else
                        Exit Sub
                    End If


                Next
                t = Nothing
            Case "<%刷新%>"

                Dim 查询条件信息 As String
                Dim SHt As Object
                SHt = vbt.ActiveSheet
                查询条件信息 = 查询条件信息 & "  where  ID>0  "
                If Not SHt.range("B6").Value = "" Then
                    查询条件信息 = 查询条件信息 & "  and  仓库名称  like '%" & Replace(SHt.range("B6").Value, "'", "''") & "%' "
                End If
                If Not SHt.range("B7").Value = "" Then
                    查询条件信息 = 查询条件信息 & "  and  联系人  like '%" & Replace(SHt.range("B7").Value, "'", "''") & "%' "
                End If
                If Not SHt.range("B8").Value = "" Then
                    查询条件信息 = 查询条件信息 & "  and  联系电话  like '%" & Replace(SHt.range("B8").Value, "'", "''") & "%' "
                End If
                If Not SHt.range("B9").Value = "" Then
                    查询条件信息 = 查询条件信息 & "  and  仓库地址  like '%" & Replace(SHt.range("B9").Value, "'", "''") & "%' "
                End If

                If Not SHt.range("B10").Value = "" Then
                    查询条件信息 = 查询条件信息 & "  and  备注  like '%" & Replace(SHt.range("B10").Value, "'", "''") & "%' "
                End If


                Dim strssql As String
                ' The selected columns land in order in D to J: a blank mark column, then ID in E,
                ' then the five fields in F to J.
                strssql = "SELECT null as ' ', iD,  仓库名称,联系人,联系电话,仓库地址,备注"

                strssql = strssql & "  FROM      仓库信息 " & 查询条件信息 & " order by  仓库名称,ID  "

                ' Stored before the query runs, so export later repeats the same filters.
                DCSQL = strssql
                Call J()

                SHt.range("D5").Value = "全选"
                ' Clears old result rows, reaching past the used range so that no stale rows
                ' remain.
                SHt.Range("D6:J" & SHt.UsedRange.Rows.count + 7).Delete()

                ' On False, s() is still called before leaving, as on the normal path.
                If XSQL(strssql, True, SHt.range("D6")) = False Then
                    s()
                    Exit Sub
                End If

                Dim WC As Object
                ' Formatting stops at the last filled row in E, the ID column.
                WC = SHt.Range("D5:J" & SHt.Range("E65000").End(3).Row)
                WC.Borders.LineStyle = 1
                WC.HorizontalAlignment = 3
                WC.Locked = True
                WC.RowHeight = 20
                WC.Borders.ColorIndex = 15
                WC.NumberFormatLocal = "@"
                WC = Nothing
                SHt.Range("A3") = "共查询到" & count & "条记录。"

                Call s()

                SHt.Range("F6").Select()

                SHt = Nothing


            Case "<%查询%>"
                If A = "<%查询%>" Then
                    ' Any checked row counts as unsaved work, and the user must confirm before the
                    ' refresh discards it.
                    For i = 2 To UBound(arr)

                        If arr(i, 1) = "√" Then
                            If MsgBox("系统检测到您正在编辑内容,如查询刷新已编辑的内容会被清空,是否继续？", vbYesNo) = vbYes Then
                                Exit For
                            Else
                                Exit Sub
                            End If
                        End If
                    Next
                End If
                Call Me.CZ("<%刷新%>")
                MsgBox("查询完成！", vbInformation)

            Case "<%添加%>"

                Dim SHt As Object
                SHt = vbt.ActiveSheet
                ' Strips the label to its bare word for the permission check, e.g. "<%添加%>"
                ' becomes "添加".
                If Not QuanXian(sheetname(SHt.Name), Split(Split(A, "<%")(1), "%>")(0)) Then
                    MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                    Exit Sub
                End If

                SHt = Nothing
                Dim DG As Object
                Dim XZKJ As String
                Dim 起始行 As Integer
                DG = vbt.ActiveSheet
                ' Val returns 0 for a cancelled or non-numeric reply, which ends the action.
                XZKJ = Val(InputBox("请输入添加行数(您大概要输入多少行)", "提示", 1))

                If XZKJ = 0 Then
                    Exit Sub
                End If

                起始行 = DG.Range("F65300").End(3).Row + 1
                Call J()
                ' New rows start below the last filled F cell; e.g. last row 12 with input 3
                ' checks rows 13 to 15 and selects D15.
                DG.Range("D" & 起始行 & ":D" & 起始行 + XZKJ - 1) = "√"

                With DG.Range("D" & 起始行 & ":J" & 起始行 + XZKJ - 1)
                    .Borders.LineStyle = 1
                    .HorizontalAlignment = 3
                    .Interior.ColorIndex = 37
                    .RowHeight = 20
                    .Borders.ColorIndex = 15
                    .NumberFormatLocal = "@"
                End With
                ' Only F:J is editable, as for rows checked by hand.
                DG.Range("F" & 起始行 & ":J" & 起始行 + XZKJ - 1).Locked = False
                DG.Range("D" & 起始行 + XZKJ - 1).Select()
                DG = Nothing
                Call s()

            Case "<%保存%>"
                Dim SHt As Object
                SHt = vbt.ActiveSheet

                If Not QuanXian(sheetname(SHt.Name), Split(Split(A, "<%")(1), "%>")(0)) Then
                    MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                    Exit Sub
                End If

                SHt = Nothing
                Dim SQL As String
                Dim sqlIX As String

                Dim Conn As New ADODB.Connection '创建Connection对象

                sh = vbt.ActiveSheet
                ' Any runtime error jumps to the shared handler, which rolls back the open
                ' transaction.
                On Error GoTo Err_Handle
                If Conn.State = ADODB.ObjectStateEnum.adStateClosed Then Conn.Open(strCn())               ' 连接数据库
                ' All inserts and updates go into one transaction, so a failure on any row leaves
                ' the table unchanged.
                Conn.BeginTrans()   '事务开始


                Dim T As Integer
                T = UBound(arr)
                For i = 2 To T

                    If arr(i, 1) = "√" Then

                        SQL = ""

                        ' A blank name aborts the whole save; e.g. arr row 3 is reported as sheet
                        ' row 7.
                        If CStr(arr(i, Zbt("仓库名称", d))) = "" Then
                            MsgBox("第" & i + 4 & "行仓库名称是必填项！")
                            ' Adding 3 turns an arr column into a sheet column, because arr column
                            ' 1 is sheet column D (4).
                            sh.Cells(i + 4, Zbt("仓库名称", d) + 3).Select()
                            Conn.RollbackTrans()   ' 回滚
                            Conn.Close()
                            Exit Sub
                        End If
                        sqlIX = ""
                        ' Each field is passed to SQL_CHISHENGLONG as "column{Wvalue}|", for example
                        ' "联系人{Wabc}|".
                        sqlIX = sqlIX & "仓库名称{W" & arr(i, Zbt("仓库名称", d)) & "}|"

                        sqlIX = sqlIX & "联系人{W" & arr(i, Zbt("联系人", d)) & "}|"
                        sqlIX = sqlIX & "联系电话{W" & arr(i, Zbt("联系电话", d)) & "}|"
                        sqlIX = sqlIX & "仓库地址{W" & arr(i, Zbt("仓库地址", d)) & "}|"


                        sqlIX = sqlIX & "备注{W" & arr(i, Zbt("备注", d)) & "}|"
                        '以下是插入数据代码
                        If Val(arr(i, 2)) = 0 Then

                            ' A row with no numeric ID in E is new and is inserted.
                            SQL = SQL_CHISHENGLONG("插入", sqlIX, "仓库信息")

                        Else

                            ' An existing row is updated by its ID; E = 15 appends "where  ID=15"
                            ' to the generated statement.
                            SQL = SQL_CHISHENGLONG("更新", sqlIX, "仓库信息") & "where  ID=" & Val(arr(i, 2))
                        End If
                        ' SQL_CHISHENGLONG returning "Error" cancels everything done so far in
                        ' this save.
                        If SQL = "Error" Then
                            Conn.RollbackTrans()
                            Conn.Close()
                            Exit Sub
                        Else
                            Conn.Execute(SQL)
                        End If

                    End If

                Next
                ' SQL is set only for checked rows, so an empty value here means nothing was
                ' checked.
                If SQL = "" Then
                    MsgBox("暂无数据可保存！", vbExclamation)
                    Conn.RollbackTrans()   ' 回滚
                    Conn.Close()
                    Exit Sub
                End If
' The success path falls through into this label too, so commit and failure handling share one
' block.
Err_Handle:
                '1.若有多个错误发生只处理第一个错误，所以使用rs.CommitTrans语句处理时要加上.Errors.Count=0条件
                '2.第二个条件Err.Number=0使用Err只处理第一个。
                If Conn.Errors.Count = 0 And Err.Number = 0 Then
                    ' The refresh afterwards reloads the grid, so new rows show their database IDs
                    ' and checks are cleared.
                    Conn.CommitTrans()   ' 提交
                    Conn.Close()
                    RZ = "仓库信息编辑保存操作"
                    Call Journal(RZ)
                    MsgBox("保存操作成功！", vbInformation)
                    Call CZ("<%刷新%>")

                Else
                    If Conn.State = ADODB.ObjectStateEnum.adStateOpen Then Conn.RollbackTrans()   ' 回滚
                    '此处代码用来回滚事务，实现数据恢复到初始状态
                    If Conn.State = ADODB.ObjectStateEnum.adStateOpen Then Conn.Close()
                    ' This one error number gets a lost-connection message; any other error shows
                    ' its number and description.
                    If Err.Number = -2147467259 Then MsgBox(" 与数据库失去链接！无法获取数据", vbExclamation) Else MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
                End If
                sh = Nothing

            Case "<%删除%>"
                Dim WL As String
                Dim Sps As String
                Dim SHt As Object
                SHt = vbt.ActiveSheet
                If Not QuanXian(sheetname(SHt.Name), Split(Split(A, "<%")(1), "%>")(0)) Then
                    MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                    Exit Sub
                End If

                SHt = Nothing
                If MsgBox("是否要删除勾选的内容行？", vbYesNo) = vbYes Then
                    Dim T As Integer
                    Dim SqlShanChu As String
                    Dim HanShu As Object
                    T = UBound(arr)
                    For i = 2 To T

                        If arr(i, 1) = "√" Then
                            ' Rows without an ID have never been saved; they are removed from the
                            ' sheet but add nothing to the SQL list.
                            If arr(i, 2) <> 0 Then
                                WL = WL & Val(arr(i, 2)) & ","
                            End If
                            Sps = "true"
                            SHt = vbt.ActiveSheet
                            ' Every checked row is merged into one range, so one Delete call
                            ' removes them all.
                            If HanShu Is Nothing Then
                                HanShu = SHt.range("D" & i + 4 & ":J" & i + 4)
                            Else
                                HanShu = vbt.Union(HanShu, SHt.range("D" & i + 4 & ":J" & i + 4))
                            End If

                            SHt = Nothing
                        End If

                    Next

                    If Not WL = "" Then
                        ' The trailing comma is dropped; IDs 3 and 8 give "3,8," and then "in
                        ' (3,8)".
                        WL = Mid(WL, 1, Len(WL) - 1)
                        SqlShanChu = "  delete from 仓库信息 where ID in (" & WL & ") "
                        ' The database delete runs before any sheet change, so a failure leaves
                        ' the grid intact.
                        If SSQL(SqlShanChu) = False Then
                            Exit Sub
                        End If
                    End If

                    ' Sps is set only when some row was checked, even if none of those rows had an
                    ' ID.
                    If Sps = "" Then
                        MsgBox("暂无可删除数据！", vbExclamation)
                        Exit Sub
                    End If
                    SHt = vbt.ActiveSheet

                    Call J()
                    ' Deleting the merged rows shifts the rows below them upward.
                    HanShu.Delete()
                    ' After the loop, i is UBound(arr)+1, so i-1 is the last arr index.
                    SHt.Range("D6:J" & i - 1).Locked = True
                    Call s()
                    SHt = Nothing


                    RZ = "仓库信息删除操作"

                    Call Journal(RZ)

                    MsgBox("删除成功！", vbInformation)

                Else
                    Exit Sub
                End If
            Case "<%导出%>"
                Dim SHt As Object
                SHt = vbt.ActiveSheet
                If Not QuanXian(sheetname(SHt.Name), Split(Split(A, "<%")(1), "%>")(0)) Then
                    MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                    Exit Sub
                End If

                SHt = Nothing

                ' Exports with the query saved by the last refresh, not a new one.
                Call DaoCexcel(DCSQL, "仓库信息")


                RZ = "导出仓库信息"

                Call Journal(RZ)
        End Select


        ' Reached only by actions that do not leave early through Exit Sub.
        arr = Nothing
        SQL_mk.arr = Nothing
        SQL_mk.brr = Nothing

    End Sub


    '事件按钮区代码
    Public Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String, ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        ' Handles double-clicks in column D: the D5 header checks or clears all rows, and any row
        ' from 6 down toggles its own mark. The result is True when a toggle was done.
        On Error GoTo Err_Handle
        vbt = GetObject(, "Excel.Application")

        Dim I As Integer

        Dim sh As Object
        sh = vbt.ActiveSheet
        ' Column 4 is D, the mark column; double-clicks elsewhere change nothing and return False.
        If TargetColumn = 4 Then

            ' The header text works as a switch: "反选" clears every row and shows "全选", and "全选"
            ' checks every row and shows "反选". Rows are counted to the last filled cell in E.
            If TargetAddress = "$D$5" And TargetText = "反选" Then
                Call J()
                sh.range("D5").Value = "全选"
                For I = 6 To sh.Range("E65300").End(3).Row

                    sh.Range("D" & I & ":J" & I).Interior.ColorIndex = 0
                    sh.Range("D" & I & ":J" & I).Locked = True
                    sh.Cells(I, "D") = ""
                Next
                Call s()
                sheets_BeforeDoubleClick = True
            ElseIf TargetAddress = "$D$5" And TargetText = "全选" Then
                Call J()
                sh.range("D5").Value = "反选"
                For I = 6 To sh.Range("E65300").End(3).Row

                    sh.Range("D" & I & ":J" & I).Interior.ColorIndex = 37
                    sh.Range("F" & I & ":J" & I).Locked = False
                    sh.Cells(I, "D") = "√"
                Next
                Call s()
                sheets_BeforeDoubleClick = True
            End If
            '--->>>勾选区<<<---
            If TargetRow < 6 Then Exit Function   '排除简述板块

            ' A header double-click never gets here, because row 5 fails the row check above;
            ' other rows flip only their own mark.
            Call J()
            If TargetText = "√" Then

                sh.Range("D" & TargetRow & ":J" & TargetRow).Interior.ColorIndex = 0
                sh.Range("D" & TargetRow & ":J" & TargetRow).Locked = True
                sh.Cells(TargetRow, "D") = ""
                sheets_BeforeDoubleClick = True
            Else
                sh.Range("D" & TargetRow & ":J" & TargetRow).Interior.ColorIndex = 37
                sh.Range("F" & TargetRow & ":J" & TargetRow).Locked = False
                sh.Cells(TargetRow, "D") = "√"
                sheets_BeforeDoubleClick = True
            End If

            Call s()
        End If
        sh = Nothing
        Exit Function

' s() is called again here, so an error between J() and s() does not skip it.
Err_Handle:
        Call s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)


    End Function
End Class
