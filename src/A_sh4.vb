' Drives a supplier-maintenance worksheet in a running Excel instance: buttons pass an action tag
' to CZ, and double-clicks go to sheets_BeforeDoubleClick. Rows from 6 down, columns D to J, hold
' one record each, with a tick in D, the database ID in E and editable fields in F to J. Ticking a
' row colours it, unlocks F:J and marks it for save or delete. Refresh rebuilds the grid from a
' filtered query and stores that query in DCSQL, which export reuses later, so export follows the
' last refresh made through the same instance.
Imports gregn6Lib
Imports System.Windows.Forms
''' <summary>
''' Exposed to COM under these fixed GUIDs so Excel-side code can create it and call its public
''' members by name.
''' </summary>
<ComClass(A_sh4.ClassId, A_sh4.InterfaceId, A_sh4.EventsId)>
Public Class A_sh4
    Public Const ClassId As String = "86ad3a5f-60e0-47ec-a561-62d46dc51b3d"
    Public Const InterfaceId As String = "c5663a8c-e726-49c2-9bbd-8e8d8d284a18"
    Public Const EventsId As String = "236b8764-969b-406c-a811-7b3a66329387"
    ''' <summary>
    ''' Re-bound to the running Excel on every public call, so no workbook state is held between
    ''' calls except DCSQL.
    ''' </summary>
    Dim vbt As Microsoft.Office.Interop.Excel.Application
    Dim VbSht As Microsoft.Office.Interop.Excel.Worksheet
    ''' <summary>
    ''' Set only by the refresh branch and read only by export.
    ''' </summary>
    Dim DCSQL As String
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Dispatches on the action tag A. Before any branch it snapshots D5:J(last used D row + 5)
    ''' into BJ, so BJ(1,·) is the header row and BJ(I,·) is sheet row I+4: BJ(2,1) is D6. Column 1
    ''' of BJ is the tick and column 2 is the ID.
    ''' </summary>
    Public Sub CZ(ByVal A As String)
        Dim I As Integer
        vbt = GetObject(, "Excel.Application")
        ' Acts as a gate: with Sheet3!C1 empty, no action runs and the user is sent to sheet1.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        End If
        Dim ShtS As Object = vbt.ActiveSheet
        ' End(3) searches upward from D65300 to the last filled D cell. The five extra rows only
        ' add blank rows to BJ, and those are never ticked.
        Dim BJ As Object = ShtS.Range("D5:J" & ShtS.Range("D65300").End(3).Row + 5).Value
        Dim SC As String = HBt(BJ)
        ShtS = Nothing
        Select Case A
            Case "返回"
            Case "<%批量勾选%>"
                Dim sht As Object
                sht = vbt.ActiveSheet
                ' Toggles each row of the current selection. It stops at the first row above 6, so
                ' a selection that starts in the header does nothing.
                For I = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1
                    If I < 6 Then
                        Exit Sub
                    End If
                    J()
                    ' A ticked row is cleared and fully locked. An unticked row gets colour 37 and
                    ' a tick, and only F:J are unlocked, so D and E (the tick and ID) stay
                    ' protected.
                    If sht.Cells(I, "D").Value = "√" Then
                        sht.Range("D" & I & ":J" & I).Interior.ColorIndex = 0
                        sht.Range("D" & I & ":J" & I).Locked = True
                        sht.Cells(I, "D").Value = ""
                    Else
                        sht.Range("D" & I & ":J" & I).Interior.ColorIndex = 37
                        sht.Range("F" & I & ":J" & I).Locked = False
                        sht.Cells(I, "D").Value = "√"
                    End If
                    s()
                Next
                sht = Nothing
            Case "<%刷新%>"
                Dim WT As String
                Dim SHT2 As Object
                Dim SSQL As String
                SHT2 = vbt.ActiveSheet
                ' Starting the filter with ID>0 lets every optional criterion be appended with
                ' "and" whatever combination of B6:B10 is filled.
                WT = WT & "  where  ID>0  "
                If SHT2.range("B6").Value <> "" Then
                    ' Single quotes are doubled so the filter text stays inside the literal:
                    ' O'Neil becomes like '%O''Neil%'.
                    WT = WT & "  and  " & "供货单位" & "  like '%" & Replace(SHT2.range("B6").Value, "'", "''") & "%' "
                End If
                If SHT2.range("B7").Value <> "" Then
                    WT = WT & "  and  " & "联系人" & "  like '%" & Replace(SHT2.range("B7").Value, "'", "''") & "%' "
                End If
                If SHT2.range("B8").Value <> "" Then
                    WT = WT & "  and  " & "联系电话" & "  like '%" & Replace(SHT2.range("B8").Value, "'", "''") & "%' "
                End If
                If SHT2.range("B9").Value <> "" Then
                    WT = WT & "  and  " & "单位地址" & "  like '%" & Replace(SHT2.range("B9").Value, "'", "''") & "%' "
                End If
                If SHT2.range("B10").Value <> "" Then
                    WT = WT & "  and  " & "备注" & "  like '%" & Replace(SHT2.range("B10").Value, "'", "''") & "%' "
                End If
                ' The blank first column lines up with column D, so the query output fills D
                ' (tick), E (ID) and F:J (fields) in order.
                SSQL = "SELECT null as ' ', iD,  " & "供货单位" & "," & "联系人" & "," & "联系电话" & "," & "单位地址" & "," & "备注"
                SSQL = SSQL & "  FROM      " & "供货单位" & " " & WT & " order by  " & "供货单位" & ",ID  "
                ' Remembered so that export writes out exactly what the last refresh showed.
                DCSQL = SSQL
                J()
                SHT2.range("D5").Value = "全选"
                ' Clears old rows before the new result is written at D6. The +7 reaches past the
                ' used range so that no trailing records survive.
                SHT2.Range("D6:J" & SHT2.UsedRange.Rows.count + 7).Delete()
                If XSQL(SSQL, True, SHT2.range("D6")) = False Then
                    s()
                    Exit Sub
                End If
                ' Formats from the header down to the last filled E cell, which is the last
                ' returned ID.
                With SHT2.Range("D5:J" & SHT2.Range("E65000").End(3).Row)
                    .Borders.LineStyle = 1
                    .HorizontalAlignment = 3
                    .Locked = True
                    .RowHeight = 20
                    .Borders.ColorIndex = 15
                    .NumberFormatLocal = "@"
                End With
                SHT2.Range("A3") = "共查询到" & count & "条记录。"
                s()
                SHT2.Range("F6").Select()
                SHT2 = Nothing
            Case "<%查询%>"
                ' Before re-querying, any ticked row counts as unsaved editing. One confirmation
                ' covers all such rows, and refusing cancels the search.
                If A = "<%查询%>" Then
                    For I = 2 To UBound(BJ)
                        If BJ(I, 1) = "√" Then
                            If MsgBox("系统检测到您正在编辑内容,如查询刷新已编辑的内容会被清空,是否继续？", vbYesNo) = vbYes Then
                                Exit For
                            Else
                                Exit Sub
                            End If
                        End If
                    Next
                End If
                ' Calling CZ recursively re-reads Sheet3 and BJ from the current sheet before
                ' refreshing.
                CZ("<%刷新%>")
                MsgBox("查询完成！", vbInformation)
            Case "<%添加%>"
                '验证权限
                With vbt.ActiveSheet
                    ' The permission key is the text between <% and %>: "<%添加%>" yields "添加".
                    If QuanXian(sheetname(.Name), [Split]([Split](A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                End With
                Dim O As String
                Dim SHT1 As Object
                SHT1 = vbt.ActiveSheet
                ' Val turns blank, cancelled or non-numeric input into 0, and 0 aborts the add.
                O = Val(InputBox("请输入添加行数(您大概要输入多少行)", "提示", 1))
                If O = 0 Then
                    Exit Sub
                End If
                Dim SCHR As Integer
                ' New rows are appended under the last filled F cell. With F12 last and 3
                ' requested, rows 13 to 15 are added.
                SCHR = SHT1.Range("F65300").End(3).Row() + 1
                J()
                ' New rows are pre-ticked with an empty ID, so the next save inserts them.
                SHT1.Range("D" & SCHR & ":D" & SCHR + O - 1) = "√"
                With SHT1.Range("D" & SCHR & ":J" & SCHR + O - 1)
                    .Borders.LineStyle = 1
                    .HorizontalAlignment = 3
                    .Interior.ColorIndex = 37
                    .RowHeight = 20
                    .Borders.ColorIndex = 15
                    .NumberFormatLocal = "@"
                End With
                SHT1.Range("F" & SCHR & ":J" & SCHR + O - 1).Locked = False
                SHT1.Range("D" & SCHR + O - 1).Select()
                SHT1 = Nothing
                s()
            Case "<%保存%>"
                '验证权限
                With vbt.ActiveSheet
                    If QuanXian(sheetname(.Name), [Split]([Split](A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                End With
                Dim SHT3 As Object
                Dim MINGCHEN As String
                Dim WHER As String
                SHT3 = vbt.ActiveSheet
                ' Any runtime error jumps to cuowu, where rollback and the error message are
                ' handled. A normal pass falls through into the same label.
                On Error GoTo cuowu
                Dim VBcn As New ADODB.Connection
                If VBcn.State = ADODB.ObjectStateEnum.adStateClosed Then
                    VBcn.Open(strCn)
                End If
                ' All ticked rows are written in one transaction, so a failure on any row leaves
                ' the table unchanged.
                VBcn.BeginTrans()
                For I = 2 To UBound(BJ)
                    If BJ(I, 1) = "√" Then
                        WHER = ""
                        ' A blank supplier name stops the whole save. The message shows the sheet
                        ' row as I+4, and Zbt(...)+3 turns the BJ column into a sheet column (BJ
                        ' column 3 is F).
                        If CStr(BJ(I, Zbt("供货单位", SC))) = "" Then
                            MsgBox("第" & I + 4 & "行供货单位是必填项！")
                            SHT3.Cells(I + 4, Zbt("供货单位", SC) + 3).Select()
                            VBcn.RollbackTrans()
                            VBcn.Close()
                            Exit Sub
                        End If
                        MINGCHEN = ""
                        ' Each field is packed as name{Wvalue}| and handed to SQL_CHISHENGLONG,
                        ' which returns the statement text or "Error".
                        MINGCHEN = MINGCHEN & "供货单位{W" & BJ(I, Zbt("供货单位", SC)) & "}|"
                        MINGCHEN = MINGCHEN & "联系人{W" & BJ(I, Zbt("联系人", SC)) & "}|"
                        MINGCHEN = MINGCHEN & "联系电话{W" & BJ(I, Zbt("联系电话", SC)) & "}|"
                        MINGCHEN = MINGCHEN & "单位地址{W" & BJ(I, Zbt("单位地址", SC)) & "}|"
                        MINGCHEN = MINGCHEN & "备注{W" & BJ(I, Zbt("备注", SC)) & "}|"
                        ' An ID of 0 or blank means a row that is not yet stored, so it is
                        ' inserted. A stored ID such as 17 produces an update ending in where
                        ' ID=17.
                        If Val(BJ(I, 2)) = 0 Then
                            WHER = SQL_CHISHENGLONG("插入", MINGCHEN, "供货单位")
                        Else
                            WHER = SQL_CHISHENGLONG("更新", MINGCHEN, "供货单位") & "where  ID=" & Val(BJ(I, 2))
                        End If
                        If WHER = "Error" Then
                            VBcn.RollbackTrans()
                            VBcn.Close()
                            Exit Sub
                        End If
                        VBcn.Execute(WHER)
                    End If
                Next
                ' WHER is reset and then filled for every ticked row that gets this far, so it is
                ' still empty here only when no row was ticked.
                If WHER = "" Then
                    MsgBox("暂无数据可保存！", vbExclamation)
                    VBcn.RollbackTrans()
                    VBcn.Close()
                    Exit Sub
                End If
cuowu:
                ' Commits only when neither ADO nor VB reported an error. It then logs the action
                ' and refreshes, which clears the ticks.
                If VBcn.Errors.Count = 0 And Err.Number = 0 Then
                    VBcn.CommitTrans()
                    VBcn.Close()
                    RZ = "供货单位编辑保存操作"
                    Journal(RZ)
                    MsgBox("保存操作成功！", vbInformation)
                    CZ("<%刷新%>")
                Else
                    If VBcn.State = ADODB.ObjectStateEnum.adStateOpen Then VBcn.RollbackTrans()
                    If VBcn.State = ADODB.ObjectStateEnum.adStateOpen Then VBcn.Close()
                    ' The code reports this specific error number as a lost database connection
                    ' and shows any other error with its number and text.
                    If Err.Number = -2147467259 Then
                        MsgBox(" 与数据库失去链接！无法获取数据", vbExclamation)
                    Else
                        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
                    End If
                End If
                SHT3 = Nothing
            Case "<%删除%>"
                Dim ZDY_SHEET As Object
                Dim SSCHGU As String
                Dim DSQL As String
                Dim ZF As String
                Dim SC_Range As Object
                '验证权限
                ZDY_SHEET = vbt.ActiveSheet
                If QuanXian(sheetname(ZDY_SHEET.Name), [Split]([Split](A, "<%")(1), "%>")(0)) = False Then
                    MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                    Exit Sub
                End If
                ZDY_SHEET = Nothing
                If MsgBox("是否要删除勾选的内容行？", vbYesNo) <> vbYes Then
                    Exit Sub
                End If
                ' Collects the IDs of ticked rows for the database delete, and gathers all ticked
                ' rows into one range so the sheet deletes them in a single call. Ticked rows with
                ' ID 0 are only removed from the sheet.
                For I = 2 To UBound(BJ)
                    If BJ(I, 1) = "√" Then
                        If BJ(I, 2) <> 0 Then
                            SSCHGU = SSCHGU & Val(BJ(I, 2)) & ","
                        End If
                        ZF = "true"
                        With vbt.ActiveSheet
                            If SC_Range Is Nothing Then
                                SC_Range = .range("D" & I + 4 & ":J" & I + 4)
                            Else
                                SC_Range = vbt.Union(SC_Range, .range("D" & I + 4 & ":J" & I + 4))
                            End If
                        End With
                    End If
                Next
                If SSCHGU <> "" Then
                    ' Drops the trailing comma: IDs 3 and 8 build "3,8," and the statement gets
                    ' "3,8".
                    SSCHGU = Mid(SSCHGU, 1, Len(SSCHGU) - 1)
                    DSQL = "  delete from " & "供货单位" & " where ID in (" & SSCHGU & ") "
                    If SSQL(DSQL) = False Then
                        Exit Sub
                    End If
                End If
                ' ZF marks that at least one row was ticked, including rows that have no ID.
                If ZF = "" Then
                    MsgBox("暂无可删除数据！", vbExclamation)
                    Exit Sub
                End If
                Dim SSA As Object
                SSA = vbt.ActiveSheet
                J()
                SC_Range.delete()
                SSA.Range("D6:J" & I - 1).Locked = True
                s()
                SSA = Nothing
                RZ = "供货单位删除操作"
                Journal(RZ)
                MsgBox("删除成功！", vbInformation)
            Case "<%导出%>"
                '验证权限
                Dim ZDY_SHEET As Object
                ZDY_SHEET = vbt.ActiveSheet
                If QuanXian(sheetname(ZDY_SHEET.Name), [Split]([Split](A, "<%")(1), "%>")(0)) = False Then
                    MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                    Exit Sub
                End If
                ZDY_SHEET = Nothing
                ' Exports with the last refresh's query and the sheet title 供货单位.
                DaoCexcel(DCSQL, "供货单位")
                RZ = "导出供货单位信息"
                Journal(RZ)
        End Select
        ' Releases the snapshot array before returning.
        BJ = Nothing
        arr = Nothing
        brr = Nothing
    End Sub
    ''' <summary>
    ''' Handles double-clicks in column D. The D5 header flips all rows between ticked and unticked
    ''' and swaps its label between 全选 and 反选. The result is set to True whenever the sheet was
    ''' changed.
    ''' </summary>
    Public Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String, ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        On Error GoTo shibai
        vbt = GetObject(, "Excel.Application")
        Dim I As Integer
        With vbt.ActiveSheet
            If TargetColumn = 4 Then
                If TargetAddress = "$D$5" And TargetText = "反选" Then
                    J()
                    .range("D5").Value = "全选"
                    ' Ranges over rows 6 to the last filled E cell, so appended rows that have no
                    ' ID yet are not touched.
                    For I = 6 To .Range("E65300").End(3).Row
                        .Range("D" & I & ":J" & I).Interior.ColorIndex = 0
                        .Range("D" & I & ":J" & I).Locked = True
                        .Cells(I, "D") = ""
                    Next
                    s()
                    sheets_BeforeDoubleClick = True
                ElseIf TargetAddress = "$D$5" And TargetText = "全选" Then
                    J()
                    .range("D5").Value = "反选"
                    For I = 6 To .Range("E65300").End(3).Row
                        .Range("D" & I & ":J" & I).Interior.ColorIndex = 37
                        .Range("F" & I & ":J" & I).Locked = False
                        .Cells(I, "D") = "√"
                    Next
                    s()
                    sheets_BeforeDoubleClick = True
                End If
                ' After a header toggle, TargetRow is 5, so the check below exits and the header
                ' click is not also handled as a row click.
                I = TargetRow
                If I < 6 Then
                    Exit Function
                End If
                J()
                ' TargetText is the clicked D cell's content, so a ticked row is unticked and
                ' locked, and any other row is ticked and unlocked from F to J.
                If TargetText = "√" Then
                    .Range("D" & I & ":J" & I).Interior.ColorIndex = 0
                    .Range("D" & I & ":J" & I).Locked = True
                    .Cells(I, "D") = ""
                    sheets_BeforeDoubleClick = True
                Else
                    .Range("D" & I & ":J" & I).Interior.ColorIndex = 37
                    .Range("F" & I & ":J" & I).Locked = False
                    .Cells(I, "D") = "√"
                    sheets_BeforeDoubleClick = True
                End If
                s()
            End If
        End With
        Exit Function
shibai:
        ' s() is called first so the sheet is restored before the error message appears.
        s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
    End Function
End Class
