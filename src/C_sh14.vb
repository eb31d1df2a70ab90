Imports ADODB

''' <summary>
''' COM-visible class whose CZ routine carries out the toolbar commands of an operator-list sheet in
''' the running Excel instance, and whose double-click handler toggles rows between locked and
''' editable states.
''' </summary>
<Microsoft.VisualBasic.ComClass(C_sh14.ClassId, C_sh14.InterfaceId, C_sh14.EventsId)> Public Class C_sh14
    Public Const ClassId As String = "204f892b-8a64-4920-a3c1-98ed74ccbb74"
    Public Const InterfaceId As String = "3830b863-c17b-4612-85b3-5f21dddf8616"
    Public Const EventsId As String = "add63ca7-82c1-457f-b6bb-d11f78345e6b"
    ''' <summary>
    ''' vbt holds the Excel application found by GetObject; DCSQL keeps the SELECT built by the last
    ''' refresh so that the export command can rerun the same filter.
    ''' </summary>
    Private vbt As Object, DCSQL As String
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' A is a command tag such as "&lt;%保存%&gt;". The routine first snapshots the sheet grid and
    ''' then runs only the matching branch.
    ''' </summary>
    Sub CZ(ByVal A As String)
        Dim SQL, TJ, QX, A2, X, TexT, IDS As String
        Dim editxls, Rng As Object
        Dim i As Integer
        vbt = GetObject(, "Excel.Application")
        ' When Sheet3!C1 is empty, sheet1 is activated and no command runs.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then vbt.Sheets("sheet1").Activate() : Exit Sub
        With vbt.ActiveSheet
            ' Reads D5:H through five rows past the last filled D cell into a 2-D array. Array row
            ' 1 is the header row 5, so array row i is sheet row i+4; for example, editxls(2,…) is
            ' row 6. Columns 1 and 2 are the tick mark (D) and the ID (E).
            editxls = .Range("D5:H" & .Range("D65300").End(3).Row + 5).Value
            TexT = ZDY_mk.HBt(editxls)
        End With
        Select Case A
            Case "返回"
            Case "<%设置权限%>"
                If QuanXian(sheetname(vbt.ActiveSheet.Name), "修改") = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                With vbt.ActiveSheet
                    ' The selection must start at row 6 or below, and column E must be non-empty
                    ' for that row.
                    If vbt.Selection.Row < 6 Or CStr(.Range("E" & vbt.Selection.Row).Value) = "" Then MsgBox("请选择需要设置权限的操作员！" & vbLf & vbLf & "注:该功能无需勾选,请用鼠标点击需要修改的单据行即可。", vbExclamation) : Exit Sub
                    X = .Range("F" & vbt.Selection.Row).Value
                    Call DKsheet("权限设置") : Dim Q As New C_sh15 : Q.CZY(X)
                End With
            Case "<%批量勾选%>"
                With vbt.ActiveSheet
                    ' Each selected row flips its tick. A selection starting above row 6 leaves
                    ' the whole procedure before any row changes.
                    For i = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1
                        If i < 6 Then Exit Sub
                        J()
                        ' Column G holds the encrypted password while a row is unticked and the
                        ' decrypted text while it is ticked. Each toggle therefore pairs tick
                        ' removal with EncriptStr and ticking with DecriptStr, both using key
                        ' "10".
                        If .Cells(i, "D") = "√" Then
                            .Range("D" & i & ":H" & i).Interior.ColorIndex = 0
                            .Range("D" & i & ":H" & i).Locked = True
                            .Cells(i, "D") = ""
                            .Cells(i, "G") = EncriptStr(.Cells(i, "G").Value, "10")
                        Else
                            .Range("D" & i & ":H" & i).Interior.ColorIndex = 37
                            .Range("F" & i & ":H" & i).Locked = False
                            ' After F:H are unlocked, an "admin" row has its operator name in F
                            ' locked again, so only its password and description stay editable.
                            If .Range("F" & i) = "admin" Then .Range("F" & i).Locked = True
                            .Cells(i, "D") = "√"
                            .Cells(i, "G") = DecriptStr(.Cells(i, "G").Value, "10")
                        End If
                        s()
                    Next
                End With
            Case "<%刷新%>"
                With vbt.ActiveSheet
                    TJ = "  where  ID>0  "
                    ' The B6 filter is matched as a substring, and single quotes are doubled
                    ' before the text is placed inside the SQL literal.
                    If .range("B6").Value <> "" Then TJ = TJ & "  and  操作员  like '%" & Replace(CStr(.range("B6").Value), "'", "''") & "%' "
                    SQL = "SELECT null as ' ', iD, 操作员,密码,描述说明"
                    SQL = SQL & "  FROM      操作员 " & TJ & " order by  ID "
                    DCSQL = SQL
                    J()
                    .range("D5") = "全选"
                    ' Clears data rows from row 6 through seven rows past the used range, so that
                    ' rows left from a longer previous result do not remain under the new one.
                    .Range("D6:H" & .UsedRange.Rows.count + 7).Delete()
                    ' XSQL writes the query result starting at D6. On False the command stops
                    ' without formatting the rows.
                    If XSQL(SQL, True, .range("D6")) = False Then s() : Exit Sub
                    With .Range("D5:H" & .Range("E65000").End(3).Row)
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
                    ' Any ticked row in the snapshot may hold unsaved edits, so the user confirms
                    ' once before the refresh overwrites them.
                    If A = "<%查询%>" Then
                        For i = 2 To UBound(editxls)
                            If editxls(i, 1) = "√" Then
                                If MsgBox("系统检测到您正在编辑内容,如查询刷新已编辑的内容会被清空,是否继续？", vbYesNo) = vbNo Then Exit Sub
                                Exit For
                            End If
                        Next
                    End If
                    CZ("<%刷新%>")
                    MsgBox("查询完成！", vbOKOnly + vbInformation)
                End With
            Case "<%添加%>"
                With vbt.ActiveSheet
                    ' The permission name is taken from the tag: Split("<%添加%>","<%")(1) gives
                    ' "添加%>", and splitting that on "%>" leaves "添加".
                    If QuanXian(sheetname(vbt.ActiveSheet.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    ' Val turns a cancelled or non-numeric answer into 0, which ends the command.
                    A2 = Val(InputBox("请输入添加行数(您大概要输入多少行)", "提示", 1))
                    If A2 = 0 Then Exit Sub
                    ' New rows go below the last filled F cell. For example, with F last filled at
                    ' row 10 and an answer of 3, rows 11–13 are ticked and unlocked, and D13 is
                    ' selected.
                    i = .Range("F65300").End(3).Row + 1
                    J()
                    .Range("D" & i & ":D" & i + A2 - 1) = "√"
                    Rng = .Range("D" & i & ":H" & i + A2 - 1)
                    Rng.Borders.LineStyle = 1
                    Rng.HorizontalAlignment = 3
                    Rng.Interior.ColorIndex = 37
                    Rng.RowHeight = 20
                    Rng.Borders.ColorIndex = 15
                    Rng.NumberFormatLocal = "@"
                    .Range("F" & i & ":H" & i + A2 - 1).Locked = False
                    .Range("D" & i + A2 - 1).Select()
                    s()
                End With
            Case "<%保存%>"
                With vbt.ActiveSheet
                    If QuanXian(sheetname(vbt.ActiveSheet.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    Dim SQLTXT As String
                    ' Any runtime error after this point jumps to ERROR11, where the transaction
                    ' is rolled back.
                    On Error GoTo ERROR11
                    Dim cnnConnection As New Connection
                    If cnnConnection.State = ObjectStateEnum.adStateClosed Then cnnConnection.Open(SQL_mk.strCn)
                    cnnConnection.BeginTrans()
                    For i = 2 To UBound(editxls)
                        If editxls(i, 1) = "√" Then
                            ' Zbt gives the header's position within D:H, and adding 3 turns it
                            ' into the sheet column number; for example, position 3 becomes column
                            ' 6 (F). When the operator is empty, the cursor moves to the missing
                            ' cell and nothing is written.
                            If CStr(editxls(i, ZDY_mk.Zbt("操作员", TexT))) = "" Then MsgBox("第" & i + 4 & "行操作员是必填项！") : .Cells(i + 4, ZDY_mk.Zbt("操作员", TexT) + 3).Select() : cnnConnection.RollbackTrans() : cnnConnection.Close() : Exit Sub
                            SQLTXT = ""
                            ' Each field is packed as name{Wvalue}| for SQL_CHISHENGLONG. Because
                            ' the ticked row shows the plain password, it is encrypted again
                            ' before being stored.
                            SQLTXT = SQLTXT & "操作员{W" & editxls(i, ZDY_mk.Zbt("操作员", TexT)) & "}|"
                            SQLTXT = SQLTXT & "密码{W" & EncriptStr(editxls(i, ZDY_mk.Zbt("密码", TexT)), "10") & "}|"
                            SQLTXT = SQLTXT & "描述说明{W" & editxls(i, ZDY_mk.Zbt("描述说明", TexT)) & "}|"
                            ' A row with no numeric ID in E is inserted. A row with an ID is
                            ' updated through a WHERE clause on that ID.
                            If Val(editxls(i, 2)) = 0 Then
                                SQL = SQL_CHISHENGLONG("插入", SQLTXT, "操作员")
                            Else
                                SQL = SQL_CHISHENGLONG("更新", SQLTXT, "操作员") & "where  ID=" & Val(editxls(i, 2))
                            End If
                            If SQL = "Error" Then cnnConnection.RollbackTrans() : cnnConnection.Close() : Exit Sub
                            cnnConnection.Execute(SQL)
                        End If
                    Next
                    ' SQL is set only inside the loop, so it stays empty when no row was ticked.
                    If SQL = "" Then
                        MsgBox("暂无数据可保存！", vbExclamation) : cnnConnection.RollbackTrans() : cnnConnection.Close() : Exit Sub
                    End If
' The success path also falls through to this label. A commit happens only when both the ADODB
' error collection and Err report no error.
ERROR11:
                    If cnnConnection.Errors.Count = 0 And Err.Number = 0 Then
                        cnnConnection.CommitTrans()
                        cnnConnection.Close()
                        RZ = "操作员编辑保存操作"
                        Journal(RZ)
                        MsgBox("保存操作成功！", vbOKOnly + vbInformation)
                        ' Refreshing reloads the rows from the table, so the saved rows show their
                        ' new IDs and return to the unticked, encrypted state.
                        Call CZ("<%刷新%>")
                    Else
                        If cnnConnection.State = ObjectStateEnum.adStateOpen Then cnnConnection.RollbackTrans()
                        If cnnConnection.State = ObjectStateEnum.adStateOpen Then cnnConnection.Close()
                        ' One specific error number is reported as a lost database link; every
                        ' other error shows its number and description.
                        If Err.Number = -2147467259 Then
                            MsgBox(" 与数据库失去链接！无法获取数据", vbExclamation)
                        Else
                            MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
                        End If
                    End If
                End With
            Case "<%删除%>"
                With vbt.ActiveSheet
                    If QuanXian(sheetname(vbt.ActiveSheet.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    If MsgBox("是否要删除勾选的内容行？", vbYesNo) = vbNo Then Exit Sub
                    For i = 2 To UBound(editxls)
                        If editxls(i, 1) = "√" Then
                            ' Only saved rows, those with a non-zero ID, go into the DELETE list.
                            ' QX marks that at least one row was ticked, so unsaved new rows can
                            ' still be removed from the sheet.
                            If Val(editxls(i, 2)) <> 0 Then IDS = IDS & Val(editxls(i, 2)) & ","
                            QX = "true"
                            With vbt.ActiveSheet
                                If Rng Is Nothing Then
                                    Rng = .range("D" & i + 4 & ":H" & i + 4)
                                Else
                                    Rng = vbt.Union(Rng, .range("D" & i + 4 & ":H" & i + 4))
                                End If
                            End With
                        End If
                    Next
                    ' The trailing comma is trimmed before the IN list is built. If SSQL fails,
                    ' the sheet rows are left in place.
                    If IDS <> "" Then IDS = Mid(IDS, 1, Len(IDS) - 1) : SQL = "  delete from 操作员 where ID in (" & IDS & ") " : If SSQL(SQL) = False Then Exit Sub
                    If QX = "" Then MsgBox("暂无可删除数据！", vbExclamation) : Exit Sub
                    With vbt.ActiveSheet
                        J()
                        ' All ticked rows are removed in one call on their union, and the rows
                        ' below move up.
                        Rng.delete()
                        .Range("D6:H" & i - 1).Locked = True
                        s()
                    End With
                    MsgBox("删除成功！", vbOKOnly + vbInformation)
                End With
            Case "<%导出%>"
                With vbt.ActiveSheet
                    If QuanXian(sheetname(vbt.ActiveSheet.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation) : Exit Sub
                    ' DCSQL comes from the most recent refresh in this instance, so the export
                    ' follows the filter that was last applied.
                    DaoCexcel(DCSQL, "操作员")
                    RZ = "导出操作员信息"
                    Journal(RZ)
                End With
        End Select
        editxls = Nothing : arr = Nothing : brr = Nothing
    End Sub
    ''' <summary>
    ''' The handler acts only on column D. It returns True when it has handled the double-click
    ''' itself.
    ''' </summary>
    Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String, ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        Dim i As Integer
        On Error GoTo ERROR1
        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            If TargetColumn = 4 Then
                ' Double-clicking the D5 header unticks every row from 6 to the last filled E cell
                ' and relabels the header as "全选".
                If TargetAddress = "$D$5" And TargetText = "反选" Then
                    J()
                    .range("D5").Value = "全选"
                    For i = 6 To .Range("E65300").End(3).Row
                        .Range("D" & i & ":H" & i).Interior.ColorIndex = 0
                        .Range("D" & i & ":H" & i).Locked = True
                        ' Only rows that were ticked are encrypted, so a G value that is already
                        ' encrypted is not encrypted a second time.
                        If .Cells(i, "D").Value = "√" Then .Cells(i, "G").Value = EncriptStr(.Cells(i, "G").Value, "10")
                        .Cells(i, "D").Value = ""
                    Next
                    s()
                    sheets_BeforeDoubleClick = True
                ElseIf TargetAddress = "$D$5" And TargetText = "全选" Then
                    J()
                    .range("D5").Value = "反选"
                    For i = 6 To .Range("E65300").End(3).Row
                        .Range("D" & i & ":H" & i).Interior.ColorIndex = 37
                        .Range("F" & i & ":H" & i).Locked = False
                        ' Only rows that were unticked are decrypted, which keeps G in step with
                        ' the tick rule used in CZ.
                        If .Cells(i, "D").Value <> "√" Then .Cells(i, "G").Value = DecriptStr(.Cells(i, "G").Value, "10")
                        .Cells(i, "D").Value = "√"
                        If .Range("F" & i).Value = "admin" Then .Range("F" & i).Locked = True
                    Next
                    s()
                    sheets_BeforeDoubleClick = True
                End If
            ' A header double-click also reaches this point, but row 5 is below the row-6 limit,
            ' so the function exits.
            i = TargetRow
            If i < 6 Then Exit Function
            J()
            If TargetText = "√" Then
                .Range("D" & i & ":H" & i).Interior.ColorIndex = 0
                .Range("D" & i & ":H" & i).Locked = True
                .Cells(i, "D") = ""
                .Cells(i, "G") = EncriptStr(.Cells(i, "G").Value, "10")
                sheets_BeforeDoubleClick = True
            Else
                .Range("D" & i & ":H" & i).Interior.ColorIndex = 37
                .Range("F" & i & ":H" & i).Locked = False
                .Cells(i, "D") = "√"
                If .Range("F" & i).Value = "admin" Then .Range("F" & i).Locked = True
                .Cells(i, "G") = DecriptStr(.Cells(i, "G").Value, "10")
                sheets_BeforeDoubleClick = True
            End If
            s()
            End If
        End With
        Exit Function
' On any error the sheet step s() still runs before the error message appears.
ERROR1:
        s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation, "提示")
    End Function
End Class
