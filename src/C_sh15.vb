' Maintains an operator permission grid on the active sheet of a running Excel instance. For the
' operator in B6, it reads the module template from 权限模块 and that operator's saved rows from 权限设置,
' then merges them into a √/× grid starting at F6. Saving replaces the operator's rows inside one
' ADO transaction. CZ dispatches on a command string, sheets_BWorksheet_Change re-runs the refresh
' when B6 changes, and sheets_BeforeDoubleClick ticks rows in column D to unlock them. The field
' vbt and the shared arrays arr and brr are the state these methods share, and sheet edits are
' bracketed by J() and s().
Imports Microsoft.Office.Interop
Imports ADODB
Imports System.Data.OleDb
<ComClass(C_sh15.ClassId, C_sh15.InterfaceId, C_sh15.EventsId)>
Public Class C_sh15

#Region "COM GUID"
    Public Const ClassId As String = "fd19931a-9796-48f3-a1e1-8c826ce3a985"
    Public Const InterfaceId As String = "32bb2ac8-bafb-49f4-8915-e3093f88f7c3"
    Public Const EventsId As String = "110f32d7-db58-4419-9d69-70c981b9f925"
#End Region

    ''' <summary>
    ''' Each entry point rebinds this with GetObject on the already running Excel, so the class
    ''' never starts Excel itself.
    ''' </summary>
    Dim vbt As Object
    Dim DCSQL As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Puts the operator name A into B6 after CZYXL has been given the cell; reloading the grid is
    ''' left to whatever reacts to the B6 change, as sheets_BWorksheet_Change does.
    ''' </summary>
    Sub CZY(ByVal A As String) '采用触发式更新数据结构
        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            CZYXL(.range("B6"))
            J()
            .range("B6").Value = A
            s()
        End With
    End Sub
    Sub CZ(ByVal A As String)
        Dim SQLSTR As String
        Dim ZDSTR As String
        Dim p As String
        Dim d As String
        Dim Sarr As Object
        Dim I As Integer
        Dim K As Integer
        Dim L As Integer
        vbt = GetObject(, "Excel.Application")
        ' An empty Sheet3!C1 stops every command and sends the user to sheet1.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate
            Exit Sub
        End If

        With vbt.ActiveSheet
            ' Snapshot taken before any command runs; End(3) is xlUp, and the range runs five rows
            ' past the last filled F cell, so a last row of 20 gives D5:P25. Row 1 of Sarr is
            ' header row 5, which is why later loops start at 2. Zbt(name, d) serves both as a
            ' column index into Sarr and, plus 3, as a sheet column, because Sarr column 1 is
            ' sheet column D.
            Sarr = .Range("D5:P" & .Range("F65300").End(3).Row + 5).Value
            d = HBt(Sarr)
        End With
        Select Case A
            ' Does nothing beyond the array cleanup at the end of the Sub.
            Case "返回"
            Case "<%批量勾选%>"
                With vbt.ActiveSheet
                ' Rows are walked downward from the top of the selection, so a selection that
                ' starts above row 6 exits before touching anything.
                For I = vbt.Selection.Row To vbt.Selection.Row + vbt.Selection.Rows.count - 1
                    If I < 6 Then
                        Exit Sub
                    End If
                    J()
                    ' A ticked row is cleared and relocked. An unticked row is tinted, and only
                    ' its non-empty cells in H..P (columns 8 to 16) are unlocked, so permissions
                    ' the module does not offer stay locked.
                    If .Cells(I, "D").Value = "√" Then
                        .Range("D" & I & ":" & "P" & I).Interior.ColorIndex = 0
                        .Range("D" & I & ":" & "P" & I).Locked = True
                        .Cells(I, "D") = "" '删除√
                    Else
                        .Range("D" & I & ":" & "P" & I).Interior.ColorIndex = 37
                        For K = 8 To 16
                            If .Cells(I, K).Value <> "" Then
                                .Cells(I, K).Locked = False
                            End If
                        Next
                        .Cells(I, "D") = "√"
                    End If
                    s()
                Next
                End With
            Case "<%刷新%>"
                With vbt.ActiveSheet
                    ' A refresh needs an operator; without one the 操作员 sheet is opened instead.
                    If .range("B6").Value = "" Then
                        MsgBox("请选择操作员！", vbExclamation)
                        DKsheet("操作员")
                        Exit Sub
                    End If
                ' Single quotes are doubled so the operator name stays one SQL literal.
                p = p & "  where  操作员='" & Replace(.range("B6").Value, "'", "''") & "'  "

                Dim DCSQL As String
                ' The template query yields arr indexed as (field, row): 2 is 模块名称, 3 is 页面名称, and
                ' 4..12 are the nine permission flags.
                DCSQL = "SELECT  null as ' ',ID,模块名称,页面名称,查看,添加,修改,删除,审核,反审,作废,导出,打印 "
                DCSQL = DCSQL & "  FROM      权限模块 order by  模块名称,排序码"
                '查询权限模块用于模板
                If XSQL(DCSQL, False, .range("D6")) = False Then Exit Sub
                Dim MKarr As Object = arr
                ' One row per template module. Columns 0 and 1 go to F and G, and flag K lands in
                ' column K-2, which is sheet column K+4 (H..P).
                Dim arr2(UBound(MKarr, 2), 13)

                J()
                .range("D5").Value = "全选"
                ' Wipes the previous grid, including whatever XSQL placed from D6 for the template
                ' query.
                .Range("D6:P" & .UsedRange.Rows.count + 7).Delete
                DCSQL = "SELECT 页面名称,查看,添加,修改,删除,审核,反审,作废,导出,打印 "
                ' This second query replaces arr with the operator's saved rows: field 0 is 页面名称
                ' and fields 1..9 are the flags, hence arr(K-3, L).
                DCSQL = DCSQL & "  FROM      权限设置 " & p & " order by  页面名称"

                If XSQL(DCSQL, False, .range("D6")) = False Then s() : Exit Sub
                Dim isXZ As Byte
                ' Merge rule: a template "√" offers the permission and gets a √/× dropdown, taking
                ' the saved value for the matching 页面名称. A blank saved value, no matching row or
                ' no saved rows all give "×". For example, template 查看 = √ with saved 查看 = ""
                ' gives "×". A non-√ template value gives "", and DBNull leaves the cell empty.
                For I = 0 To UBound(MKarr, 2)
                    arr2(I, 0) = MKarr(2, I) '模块名称
                    arr2(I, 1) = MKarr(3, I) '页面名称
                    For K = 4 To 12
                        If IsDBNull(MKarr(K, I)) = False Then
                        If MKarr(K, I) = "√" Then
                            With .Cells(I + 6, K + 4).Validation
                                .Delete()
                                .Add(Type:=Excel.XlDVType.xlValidateList, AlertStyle:=Excel.XlDVAlertStyle.xlValidAlertStop, Operator:=Excel.XlFormatConditionOperator.xlBetween, Formula1:="√,×")
                            End With
                            If TypeName(arr) <> "Nothing" Then
                                For L = 0 To UBound(arr, 2)
                                If MKarr(3, I) = arr(ZSQL("页面名称"), L) Then
                                    If arr(K - 3, L) <> "" Then
                                        arr2(I, K - 2) = arr(K - 3, L) '查数据库的√、×
                                    Else
                                        arr2(I, K - 2) = "×"
                                    End If
                                    ' isXZ marks that a saved row matched; it is reset after each
                                    ' flag so the next K starts unmatched.
                                    isXZ = 1
                                    Exit For
                                End If
                                Next
                                If isXZ = 0 Then
                                    arr2(I, K - 2) = "×"
                                End If
                                isXZ = 0
                            Else
                                arr2(I, K - 2) = "×"
                            End If
                        Else
                            arr2(I, K - 2) = ""
                        End If
                        End If
                    Next

                Next

                .range("F6").Resize(UBound(arr2, 1) + 1, 12) = arr2

                ' The text format keeps √ and × stored as plain text; the formatting runs from
                ' header row 5 to the last filled F row.
                With .Range("D5:P" & .Range("F65000").End(3).Row)
                    .Borders.LineStyle = 1
                    .HorizontalAlignment = 3
                    .Locked = True
                    .RowHeight = 20
                    .Borders.ColorIndex = 15
                    .NumberFormatLocal = "@"
                End With

                ' Type 1 and Operator 3 are cell-value-equals; this rule greys blank flag cells.
                ' SetFirstPriority moves the new rule to the front, which is why
                ' FormatConditions(1) refers to it.
                With .Range(CNtoW(Zbt("查看", d) + 3) & "6:" & CNtoW(Zbt("打印", d) + 3) & UBound(arr2, 1) + 6)
                    .FormatConditions.Add(Type:=1, Operator:=3, Formula1:="=""""")
                    .FormatConditions(.FormatConditions.count).SetFirstPriority()
                    With .FormatConditions(1).Interior
                        .PatternColorIndex = 1
                        .ColorIndex = 15
                        .TintAndShade = 0
                    End With
                End With

                ' Added second and also moved to the front, so the √ colouring ends up taking
                ' precedence over the blank rule.
                With .Range(CNtoW(Zbt("查看", d) + 3) & "6:" & CNtoW(Zbt("打印", d) + 3) & UBound(arr2, 1) + 6)
                    .FormatConditions.Add(Type:=1, Operator:=3, Formula1:="=""√""")
                    .FormatConditions(.FormatConditions.count).SetFirstPriority()
                    With .FormatConditions(1).Interior
                        .PatternColorIndex = 1
                        .ColorIndex = 33
                        .TintAndShade = 0
                    End With
                End With
                s()
                .Range("F6").Select()

                End With
            Case "<%查询%>"
                With vbt.ActiveSheet
                    '查询时，将删除已更新的数据
                    If A = "<%查询%>" Then
                        '添加√的就一点提示
                        For I = 2 To UBound(Sarr)
                            If Sarr(I, 1) = "√" Then
                                If MsgBox("系统检测到您正在编辑内容,如查询刷新已编辑的内容会被清空,是否继续？", vbYesNo) = vbYes Then
                                    Exit For
                                Else
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If
                    CZ("<%刷新%>")
                    MsgBox("查询完成！", vbInformation)
                End With
            Case "<%保存%>"
                '按钮事件
                With vbt.ActiveSheet
                '触发事件
                    If QuanXian(sheetname(.Name), Split(Split(A, "<%")(1), "%>")(0)) = False Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                        Exit Sub
                    End If
                End With


                With vbt.ActiveSheet
                    If .range("B6").Value = "" Then
                        MsgBox("请选择操作员！", vbExclamation)
                        DKsheet("操作员")
                        Exit Sub
                    End If
                    '开启事务处理
                    On Error GoTo dal
                    Dim cnn As New Connection
                    ' A new Connection starts closed, so this always opens it on strCn().
                    If cnn.State = ObjectStateEnum.adStateClosed Then
                        cnn.Open(strCn(), "", "")
                    End If

                    cnn.BeginTrans()

                    ' Delete-then-insert inside one transaction replaces the operator's rows
                    ' wholesale; a rollback leaves the old rows intact.
                    SQLSTR = "  delete from 权限设置 where 操作员 in ('" & Replace(.range("B6").Value, "'", "''") & "') "
                    cnn.Execute(SQLSTR)

                    ' Every grid row is written, ticked in D or not, as name{Wvalue}| pairs that
                    ' SQL_CHISHENGLONG turns into an insert. A result of "Error" rolls everything
                    ' back.
                    For I = 2 To UBound(Sarr)
                        ZDSTR = ""

                        ZDSTR = ZDSTR & "页面名称{W" & Sarr(I, Zbt("页面名称", d)) & "}|"
                        ZDSTR = ZDSTR & "查看{W" & Sarr(I, Zbt("查看", d)) & "}|"
                        ZDSTR = ZDSTR & "添加{W" & Sarr(I, Zbt("添加", d)) & "}|"
                        ZDSTR = ZDSTR & "修改{W" & Sarr(I, Zbt("修改", d)) & "}|"
                        ZDSTR = ZDSTR & "删除{W" & Sarr(I, Zbt("删除", d)) & "}|"
                        ZDSTR = ZDSTR & "审核{W" & Sarr(I, Zbt("审核", d)) & "}|"
                        ZDSTR = ZDSTR & "反审{W" & Sarr(I, Zbt("反审", d)) & "}|"
                        ZDSTR = ZDSTR & "作废{W" & Sarr(I, Zbt("作废", d)) & "}|"
                        ZDSTR = ZDSTR & "导出{W" & Sarr(I, Zbt("导出", d)) & "}|"
                        ZDSTR = ZDSTR & "打印{W" & Sarr(I, Zbt("打印", d)) & "}|"
                        ZDSTR = ZDSTR & "操作员{W" & .range("B6").Value & "}|"

                        SQLSTR = SQL_CHISHENGLONG("插入", ZDSTR, "权限设置")
                        If SQLSTR = "Error" Then cnn.RollbackTrans() : cnn.Close() : Exit Sub
                        cnn.Execute(SQLSTR)
                    Next

                    ' With no rows SQLSTR still holds the delete text, so this branch is reached
                    ' only when SQL_CHISHENGLONG returns an empty string for the last row; the
                    ' delete is then undone.
                    If SQLSTR = "" Then
                        MsgBox("暂无数据可保存！", vbExclamation)
                        cnn.RollbackTrans()
                        cnn.Close()
                        Exit Sub
                    End If
dal:
                    ' Success needs both the ADO error list and Err to be clear. It commits, logs
                    ' through Journal and reloads the grid from the database.
                    If cnn.Errors.Count = 0 And Err.Number = 0 Then '如果没有错误 则默认提交事务
                        cnn.CommitTrans()
                        cnn.Close()
                        RZ = "权限编辑保存操作"
                        Journal(RZ)
                        MsgBox("保存操作成功！", vbInformation)
                        CZ("<%刷新%>")
                    Else '出错回滚
                        ' The open fails before any transaction starts, so rollback and close run
                        ' only on an open connection.
                        If cnn.State = ObjectStateEnum.adStateOpen Then cnn.RollbackTrans()
                        If cnn.State = ObjectStateEnum.adStateOpen Then
                            cnn.Close()
                        End If
                        ' This is the one error code given its own message; any other error shows
                        ' its number and description.
                        If Err.Number = -2147467259 Then
                            MsgBox(" 与数据库失去链接！无法获取数据", vbExclamation)
                        Else
                            MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
                        End If
                    End If

                End With
        End Select
        ' Clears the snapshot and the shared arrays; an early Exit Sub skips this cleanup.
        Erase Sarr
        Erase arr
        Erase brr

    End Sub
    ''' <summary>
    ''' Handles double-clicks in column D only and returns True when it changed the sheet.
    ''' Double-clicking D5 toggles all rows between 全选 and 反选; the code then falls through to the
    ''' row section, where row 5 exits at the I &lt; 6 check.
    ''' </summary>
    Function sheets_BeforeDoubleClick(TargetColumn As Integer, TargetAddress As String, TargetText As String, TargetRow As Integer) As Boolean
        Dim I As Integer
        Dim K As Integer
        On Error GoTo 100
        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            If TargetColumn = 4 Then
                If TargetAddress = "$D$5" And TargetText = "反选" Then
                    J()
                    '使全不选
                    .range("D5").Value = "全选"
                    For I = 6 To .Range("F65300").End(3).Row
                        '背景
                        .Range("D" & I & ":" & "P" & I).Interior.ColorIndex = 0
                        .Range("D" & I & ":" & "P" & I).Locked = True
                        .Cells(I, "D").Value = "" '删除√
                    Next
                    s()
                    sheets_BeforeDoubleClick = True
                Else
                    If TargetAddress = "$D$5" And TargetText = "全选" Then
                        J()
                        '全选
                        .range("D5").Value = "反选"
                        For I = 6 To .Range("F65300").End(3).Row
                            '背景
                            .Range("D" & I & ":" & "P" & I).Interior.ColorIndex = 37
                            For K = 8 To 16
                                If .Cells(I, K).Value <> "" Then
                                    .Cells(I, K).Locked = False
                                End If
                            Next
                            .Cells(I, "D").Value = "√"
                        Next
                        s()
                        sheets_BeforeDoubleClick = True
                    End If
                End If
                With vbt.ActiveSheet

                    I = TargetRow
                    If I < 6 Then
                        Exit Function
                    End If
                    J()
                    ' TargetText is the clicked cell's text before the toggle, so "√" means the
                    ' row is being unticked.
                    If TargetText = "√" Then
                        .Range("D" & I & ":" & "P" & I).Interior.ColorIndex = 0
                        .Range("D" & I & ":" & "P" & I).Locked = True
                        .Cells(I, "D").Value = "" '删除√
                        sheets_BeforeDoubleClick = True
                    Else
                        .Range("D" & I & ":" & "P" & I).Interior.ColorIndex = 37
                        For K = 8 To 16
                            If .Cells(I, K).Value <> "" Then
                                .Cells(I, K).Locked = False
                            End If
                        Next
                        .Cells(I, "D").Value = "√"
                        sheets_BeforeDoubleClick = True
                    End If
                    s()
                End With
            End If
        End With

        Exit Function
' Both labels mark the same handler: any error runs s() and shows the message, and the function
' returns False.
IFERROR:
100:
        s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
    End Function

    ''' <summary>
    ''' Errors are ignored here. Only a change to B6 triggers a refresh and returns True.
    ''' </summary>
    Function sheets_BWorksheet_Change(Targets) As Boolean
        On Error Resume Next
        Dim addres As String
        addres = vbt.Selection.Address & ","

        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            '查询
            If Targets.Address = "$B$6" Then
                CZ("<%刷新%>")
                sheets_BWorksheet_Change = True
            End If
        End With
    End Function

End Class
