' Drives a menu sheet of a workbook open in a running Excel instance, entered through CZ with the
' name of a clicked shape. Names containing "A" recolour the group buttons and show only the
' matching "_B" items. Other names are cut down to the command between "B_" and "%>" and sent to a
' sheet refresh, a dialog, a logout, a database restore or DKsheet. Sheet3!C1 is the shared
' logged-in flag: CZ ignores clicks while it is empty, and TUIxt and Tuichu clear it. XTtx counts
' stock alarms and pending documents and writes them onto the reminder shapes.
Imports elvivo.SQL_mk
Imports elvivo.ZDY_mk
Imports elvivo.YZM_mk

''' <summary>
''' The three GUIDs must stay equal to the constants below, because they fix the class, interface
''' and event identities that COM clients bind to.
''' </summary>
<ComClass("4c215276-6b9d-4f18-80ac-6a5a9ee837ac", "1cf352ed-d38e-4fe5-bbfc-2448e2f388fa", "a63abd1d-d6cd-4cea-a4d7-1856cdb36241")> _
Public Class A_sh2
    Public Const ClassId As String = "4c215276-6b9d-4f18-80ac-6a5a9ee837ac"
    Public Const InterfaceId As String = "1cf352ed-d38e-4fe5-bbfc-2448e2f388fa"
    Public Const EventsId As String = "a63abd1d-d6cd-4cea-a4d7-1856cdb36241"

    ''' <summary>
    ''' Each public entry point reattaches this to Excel except XTtx, which needs a caller to have
    ''' set it first.
    ''' </summary>
    Private vbt As Object '操作Excel的变量

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub CZ(ByVal A As String)
        ' GetObject with no path attaches to the running Excel instance and raises an error if
        ' none is open.
        vbt = GetObject(, "Excel.Application")
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate
            Exit Sub '启动时候不检查
        End If
        ' Like compares case-sensitively under the default binary compare, so only an uppercase A
        ' routes to Zhuanniu.
        If A Like "*A*" Then
            Call Zhuanniu(A)

        Else
            Call ZHixing(A)
        End If

    End Sub
    Public Sub Zhuanniu(ByVal F As String)
        On Error Resume Next

        ' Only the text before the first "_B" is tested, so clicking the reminder group button
        ' refreshes the counts before its items are shown.
        If Split(F, "_B")(0) Like "*系统提醒*" Then Call XTtx()

        Dim sht As String 'sheet名称
        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            Dim i As Integer
            For i = 1 To .Shapes.count
                sht = .Shapes.Item(i).Name
                ' Every "_A" button goes back to dark blue, and only the clicked one, whose name
                ' equals F, turns orange.
                If sht Like "*_A*" Then
                    If sht <> F Then


                        .Shapes(sht).Fill.ForeColor.RGB = RGB(31, 78, 120)
                    Else
                        .Shapes(sht).Fill.ForeColor.RGB = RGB(255, 140, 0)
                    End If
                End If
                If sht Like "*_B*" Then
                    ' An item belongs to the button with the same prefix: for F "<%系统提醒_A%>" the
                    ' prefix is "<%系统提醒", so "<%系统提醒_B_库存报警%>" is shown and items of other groups
                    ' are hidden.
                    If Split(sht, "_B")(0) = Split(F, "_A")(0) Then
                        .Shapes(sht).Visible = True
                    Else
                        .Shapes(sht).Visible = False
                    End If
                End If
            Next

        End With
    End Sub
    Public Sub ZHixing(ByVal F As String) '对应form窗口

        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet

            If Not F Like "*%>*" Then Exit Sub
            ' Example: "<%系统提醒_B_库存报警%>" splits on "B_" into "<%系统提醒_" and "库存报警%>", and the text
            ' before "%>" gives "库存报警".
            F = Split(Split(F, "B_")(1), "%>")(0)
            ' Each of these three commands opens its sheet, clears the criteria in B6:B30, writes
            ' a status filter into B18 and then has that sheet's class rebuild it with "<%刷新%>".
            If F = "入库单待审核" Then
                With vbt.sheets("sheet12")
                    .Select
                    J
                    .Range("B6:B30").ClearContents
                    s

                    .range("B18") = "待审核"

                End With
                Dim A As New B_sh12

                A.CZ("<%刷新%>")
                Exit Sub
            End If
            If F = "出库单待审核" Then
                With vbt.sheets("sheet18")
                    .Select
                    J
                    .Range("B6:B30").ClearContents
                    s

                    .range("B18") = "待审核"

                End With
                Dim A As New C_sh18

                A.CZ("<%刷新%>")
                Exit Sub
            End If
            If F = "库存报警" Then
                With vbt.sheets("sheet20")
                    .Select
                    J
                    .Range("B6:B30").ClearContents
                    s
                    .range("B18") = "过"

                End With
                Dim A As New C_sh20
                A.CZ("<%刷新%>")
                Exit Sub
            End If
            If F = "提醒刷新" Then
                XTtx()
                MsgBox("状态已刷新！", vbInformation)
                Exit Sub
            End If

            ' These dialogs and 注销 return before the QuanXian check below, so they need no 查看
            ' permission.
            If F = "修改密码" Or F = "账号管理" Then
                On Error Resume Next
                Dim A As New A_修改密码
                A.ShowDialog()
                Exit Sub
            End If
            If F = "正版授权" Then
                On Error Resume Next
                Dim A As New C_软件激活
                A.ShowDialog()
                Exit Sub
            End If
            If F = "注销" Then
                Call Tuichu()
                Exit Sub
            End If
            ' Managing operators on SQL2008 is refused unless the code in Sheet3!C2 passes YZMJC.
            If (F = "操作员" Or F = "修改密码" Or F = "账号管理") And YZMJC(vbt.Sheets("sheet3").range("C2").Value) = False Then
                If SJK() = "SQL2008" Then
                    MsgBox("sql server演示版不能设置操作员或密码,除非已获取正版授权！", vbExclamation)
                    Exit Sub
                End If

            End If

            ' Every command from here on needs the 查看 right for its own name.
            If QuanXian(F, "查看") = False Then
                MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", vbExclamation)
                Exit Sub
            End If

            If F = "系统初始化" Then '弹出窗体
                On Error Resume Next
                Dim A As B_系统初始化

                A = New B_系统初始化
                A.ShowDialog()
                Exit Sub
            End If
            If F = "系统设置" Then '弹出窗体
                On Error Resume Next
                Dim A As A_系统设置
                A = New A_系统设置
                A.ShowDialog()
                Exit Sub
            End If
            If F = "数据备份" Then '弹出窗体
                If YZMJC(vbt.Sheets("sheet3").range("C2").Value) = False Then
                    MsgBox("免费版不能使用此功能，仅供学习、演示。请获取正版授权", vbExclamation)
                    Exit Sub
                End If
                Dim A As B_数据备份
                A = New B_数据备份
                A.ShowDialog()
                Exit Sub
            End If
            If F = "数据还原" Then
                If YZMJC(vbt.Sheets("sheet3").range("C2").Value) = False Then
                    MsgBox("免费版不能使用此功能，仅供学习、演示。请获取正版授权", vbExclamation)
                    Exit Sub
                End If
                If MsgBox("是否进行数据还原操作？" & vbLf & "请慎重操作,建议先进行数据备份,一旦执行将无法恢复！", vbYesNo) <> vbYes Then
                    Exit Sub
                End If
                Dim SrcPath As String, MstPath As String
                Dim objFSO As Object = CreateObject("Scripting.FileSystemObject")
                ' The restore target is the live database file in the workbook's data folder,
                ' chosen by database type.
                Select Case SQL_mk.SJK()
                    Case "access"
                        MstPath = vbt.ThisWorkbook.Path & "\data\data.mdb"
                    Case "SQLite3"
                        MstPath = vbt.ThisWorkbook.Path & "\data\data.db"
                End Select

                ' Any error from here on, including in the dialog or the copy, jumps to label 123
                ' and reports the failure.
                On Error GoTo 123
                vbt = GetObject(, "Excel.Application")
                ' FileDialog(3) is the file picker, and Show returns -1 only when the user
                ' confirms a selection.
                With vbt.FileDialog(3)
                    .Filters.Clear
                    Select Case SQL_mk.SJK()
                        Case "access"
                            .Filters.Add("芯宇宙通用仓库管理系统备份文件", "*.mdb")
                        Case "SQLite3"
                            .Filters.Add("芯宇宙通用仓库管理系统数备份文件", "*.db")
                    End Select

                    If .Show() = -1 Then
                        SrcPath = .SelectedItems(1)

                        objFSO = CreateObject("Scripting.FileSystemObject")
                        ' CopyFile overwrites an existing file by default, so the chosen backup
                        ' replaces the database in place.
                        objFSO.CopyFile(SrcPath, MstPath)

                        SQL_mk.Journal("数据还原")
                        MsgBox("数据还原成功！,系统重新退出登录", vbInformation)
                        ' After the data has been replaced the user is logged out, so the next
                        ' login works with the restored data.
                        Dim A As New A_sh2
                        A.Tuichu()
                    End If
                End With
                Exit Sub
123:

                MsgBox("数据还原失败！", vbExclamation)
                Exit Sub
            End If
            ' Any other permitted command name is handed to DKsheet.
            Call DKsheet(F)
        End With
    End Sub
    ''' <summary>
    ''' Returns True only when the user confirms. Otherwise the function returns its default False
    ''' and the flag in Sheet3!C1 is left set.
    ''' </summary>
    Public Function TUIxt(ByVal A As Boolean) As Boolean
        If MsgBox("是否要退出系统？", vbYesNo) = vbYes Then
            On Error Resume Next
            vbt = GetObject(, "Excel.Application")
            vbt.Sheets("Sheet3").range("C1").Value = ""
            vbt.Sheets("sheet1").Activate
            Return True
        End If

    End Function
    Public Sub Tuichu()
        On Error GoTo 123
        vbt = GetObject(, "Excel.Application")
        ' The error handler at 123 turns screen updating back on, so a failure does not leave
        ' Excel frozen.
        vbt.ScreenUpdating = False
        Dim sht As String, i As Integer
        For i = 1 To vbt.Sheets.count
            sht = sheetname(vbt.Sheets(i).Name)
            ' The listed sheets keep their contents. Every other sheet has its criteria cleared
            ' and its result area deleted.
            If sht <> "登录" And sht <> "用户问题" And sht <> "主页面" And sht <> "入库单" And sht <> "出库单" And sht <> "数据库" Then
                vbt.Sheets(i).Activate
                J2(vbt.Sheets(i))
                vbt.Sheets(i).Range("B6:B30").ClearContents
                ' Example: with 20 used rows the range D6:BB27 is deleted, and the extra 7 rows
                ' cover results below the used range.
                vbt.Sheets(i).Range("D6:BB" & vbt.Sheets(i).UsedRange.Rows.count + 7).Delete

                s2(vbt.Sheets(i))
            End If
        Next
        RZ = "退出系统"
        Journal(RZ)
        vbt.ScreenUpdating = True
        ' Clearing C1 last marks the session as logged out, and CZ then ignores clicks.
        vbt.Sheets("Sheet3").range("C1").Value = ""
        vbt.Sheets("sheet1").Activate
        Exit Sub
123:
        vbt.ScreenUpdating = True
        MsgBox(" 系统错误 " & Err().Number & " ： " & Err().Description, vbExclamation)
    End Sub
    Public Sub XTtx()
        Dim HW0 As String = "", HW01 As String = "", SQL As String = "", HW1, HW2, HW3 As String
        Select Case SQL_mk.SJK()
            Case "access"

                ' Alarm rule with minimum 10 and maximum 100: a stock of 50 is 正常, 120 is 过高 and 5
                ' is 过低. A stock of exactly 100 or 10 matches no branch and gives null, so it is
                ' not counted.
                HW1 &= "  ,IIf((sum(当前库存) < 最高库存 AND"
                HW1 &= " sum(当前库存)  > 最低库存) OR "
                HW1 &= " (最高库存 = 0 AND 最低库存 = 0) , '正常' ,IIF( sum(当前库存)  > 最高库存 AND 最高库存 > 0 , '过高' ,IIF( sum(当前库存)  < 最低库存 AND"
                HW1 &= " 最低库存 > 0 , '过低' ,null)) ) AS  库存报警 "
            Case "SQL2008", "SQLite3"
                HW1 &= " , (CASE WHEN (sum(当前库存)  < 最高库存 AND"
                HW1 &= " sum(当前库存)  > 最低库存) OR"
                HW1 &= " (最高库存 = 0 AND 最低库存 = 0) THEN '正常' WHEN sum(当前库存)  > 最高库存 AND 最高库存 > 0 THEN '过高' WHEN sum(当前库存)  < 最低库存 AND"
                HW1 &= " 最低库存 > 0 THEN '过低' END) AS   库存报警"
        End Select
        ' Outbound quantities are negated, so summing both parts gives stock: 10 in and 4 out
        ' gives 6. UNION ALL takes its column names from the first SELECT, so 库存 lands in 当前库存.
        HW0 &= " SELECT        '2' as 序号, '所有仓库' as 仓库名称,货物编号,sum(数量) as 当前库存, sum(金额) as 库存金额"
        HW0 &= " FROM  入库明细  where  单据状态='已审核' "
        HW0 &= " GROUP BY 货物编号 "
        HW0 &= "  Union ALL"
        HW0 &= " SELECT       '3' as 序号, '所有仓库' as 仓库名称,货物编号,sum(-数量) as 库存, sum(金额) as 库存金额"
        HW0 &= " FROM  出库明细  where  单据状态='已审核'  "
        HW0 &= " GROUP BY 货物编号 "

        HW01 &= " SELECT    HW.货物编号,HW.货物名称,HW.规格型号,HW.单位,HW.货物分类,HW.最低库存,HW.最高库存,sum(当前库存) as 当前库存,sum(库存金额) as 库存金额 "
        HW01 &= HW1

        ' The LEFT JOIN keeps goods with no approved movements in the result.
        HW01 &= "  FROM 货物信息 HW LEFT JOIN ( " & HW0
        HW01 &= " ) A    ON"
        HW01 &= "   HW.货物编号 = A.货物编号 "

        HW01 &= "  GROUP BY HW.货物编号,HW.货物名称,HW.规格型号,HW.单位,HW.货物分类,HW.最低库存,HW.最高库存 "
        HW2 = ""
        ' Grouping by 单据编号 counts each pending document once, however many detail lines it has.
        HW2 &= " SELECT      null as ' ', 单据编号 "
        HW2 &= " FROM  入库明细  where  单据编号 is  not null and 单据状态='待审核' "
        HW2 &= " GROUP BY   单据编号 "
        HW3 = ""
        HW3 &= " SELECT      null as ' ', 单据编号 "
        HW3 &= " FROM  出库明细  where  单据编号 is  not null and 单据状态='待审核' "
        HW3 &= " GROUP BY   单据编号 "
        ' The result has one row per type (库存报警, 入库单待审核, 出库单待审核) with its count.
        SQL &= " SELECT     '库存报警' AS 类型, COUNT(*) AS 报警数"
        SQL &= "  FROM(" & HW01 & ") F  where  库存报警='过高' or 库存报警 ='过低'"
        SQL &= " UNION ALL"
        SQL &= " SELECT     '入库单待审核' AS 类型, COUNT(*) AS 报警数"
        SQL &= "  FROM(" & HW2 & ") F   "
        SQL &= " UNION ALL"
        SQL &= " SELECT     '出库单待审核' AS 类型, COUNT(*) AS 报警数"
        SQL &= "  FROM(" & HW3 & ") F   "

        ' Stops without touching the shapes if the query fails or returns no array.
        If XSQL(SQL, False, Nothing) = False Then Exit Sub
        If TypeName(arr) = "Nothing" Then Exit Sub
        With vbt.ActiveSheet
            J
            ' arr is indexed as (column, row), and ZSQL turns a column name into its column index.
            For i As Integer = 0 To UBound(arr, 2)
                Select Case arr(ZSQL("类型"), i)
                    Case "库存报警"

                        .Shapes("<%系统提醒_B_库存报警%>").TextFrame.Characters.Text = arr(ZSQL("报警数"), i)
                    Case "入库单待审核"

                        .Shapes("<%系统提醒_B_入库单待审核%>").TextFrame.Characters.Text = arr(ZSQL("报警数"), i)

                    Case "出库单待审核"


                        .Shapes("<%系统提醒_B_出库单待审核%>").TextFrame.Characters.Text = arr(ZSQL("报警数"), i)

                End Select
            Next
            s
        End With
    End Sub
End Class
