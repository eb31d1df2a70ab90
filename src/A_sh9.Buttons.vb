Imports Microsoft.Office.Interop

Partial Public Class A_sh9
#Region "传值函数"
    ''' <summary>
    ''' Runs the action for a clicked button named &lt;%name%&gt; on the inbound document sheet.
    ''' Most actions first ask SQL_mk.QuanXian whether the operator may do that action on 入库单.
    ''' Status-changing actions write 入库明细, then call ANN so the sheet shows the new state, and log
    ''' through SQL_mk.Journal.
    ''' </summary>
    Public Sub CZ(ByVal A As String)
        vbt = GetObject(, "Excel.Application")
        ' Sheet3!C1 holds the operator name that later fills 审核人 and 制单人; when it is empty,
        ' nothing runs and sheet1 is shown instead.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        End If
        Dim cy As Object
        Dim Axr As String
        With vbt.ActiveSheet
            ' This applies only to buttons that exist as shapes. A grey fill, the colour ANN_mk
            ' gives to buttons not allowed in the current state, makes the click do nothing.
            If ZDY_mk.Duixian(.name, A) Then
                If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
            End If
            ' cy holds D8 down to the last item row. Its row 1 is the column-title row 8, so array
            ' row i is sheet row i + 7. Axr, built from it by ZDY_mk.HBt, is passed with a title
            ' to ZDY_mk.Zbt to find that column's index in cy.
            cy = .Range("D8:M" & .Range("B65300").End(3).Row - 2).Value
            Axr = ZDY_mk.HBt(cy)
        End With
        Dim SQL As String = ""
        ZDY_mk.shDx = ""
        Select Case A
            Case "<%删除无用行%>"
                With vbt.ActiveSheet
                    ' Removing rows, adding rows, import, copy and scanning all require the 添加
                    ' right rather than a right of their own.
                    If Not SQL_mk.QuanXian("入库单", "添加") Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                SC_H()
            Case "<%增加行数%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", "添加") Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                Dim i As String
                ' Cancel or non-numeric input gives Val 0 and stops here; entering 3 inserts three
                ' rows.
                i = Val(InputBox("请输入添加行数", "提示", 1))
                If i = 0 Then Exit Sub
                Dim y As Integer
                With vbt.ActiveSheet
                    ' y is the last item row, two above the footer row found by End(3).
                    y = .Range("B65300").End(3).Row - 2
                    SQL_mk.J()
                    ' Rows go in above the last item row, so the footer moves down and the new
                    ' blank rows stay inside the item range D9 to footer - 2.
                    .Rows(y).EntireRow.Resize(i).Insert()
                    SQL_mk.s()
                End With
                XH()
            Case "<%批量导入明细%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", "添加") Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                Dim file As System.Windows.Forms.OpenFileDialog
                file = New System.Windows.Forms.OpenFileDialog
                file.Filter = "Excel " & "|" & "*.xlsx;*.xls;*.xlsm"
                file.Title = "请选择导入表格"
                file.ShowDialog()
                ' A cancelled dialog leaves FileName empty, so nothing is imported.
                If file.FileName IsNot "" Then
                    ' A separate Excel instance opens the file, so the user's workbook is not
                    ' disturbed. That instance is closed without saving and quit before the form
                    ' opens.
                    Dim xls As New Excel.Application
                    If (xls Is Nothing) Then
                        System.Windows.Forms.MessageBox.Show("Excel获取失败!")
                    Else
                        Dim objWorkBook As Excel.Workbook = xls.Workbooks.Open(file.FileName)
                        Dim ZC = objWorkBook.Sheets(1)
                        ' This reads columns A to F from row 2 down to the last filled column-B
                        ' row of the first sheet; row 1 is taken as titles and skipped.
                        Dim arr(,) As Object = ZC.range("A2:F" & ZC.range("B65300").End(3).Row).Value
                        ZC = Nothing
                        objWorkBook.Close(False)
                        xls.Quit()
                        Dim C As New C_批量导入明细
                        With C
                            ' The 2D array and the document type go to C_批量导入明细, which is then
                            ' shown modally.
                            .DX(arr, "入库单")
                            .ShowDialog()
                        End With
                    End If
                End If
            Case "<%复单%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", "添加") Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                ANN(A)
            Case "<%扫描条码%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", "添加") Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                Dim 扫码窗口 As New A_扫码窗口
                With 扫码窗口
                    .DX(vbt.ActiveSheet.name)
                    .ShowDialog()
                End With
            Case "<%打印%>"
                With vbt.ActiveSheet
                    ' The right is named after the button: splitting on <% and then %> turns
                    ' <%打印%> into 打印.
                    If Not SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                With vbt.ActiveSheet
                    If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                    Dim P票据模板 As New A_票据模板
                    P票据模板.DX("入库单", .range("m2").Value)
                End With
            Case "<%审核%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                With vbt.ActiveSheet
                    If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                    ' Nothing changes in the database until the user confirms with Yes.
                    If MsgBox("是否要审核单据[" & .range("m2").Value & "]？", MsgBoxStyle.YesNo) <> vbYes Then Exit Sub
                    ' The fields form a |-separated list of 字段{letter value} items, which
                    ' SQL_mk.SQL_CHISHENGLONG turns into an UPDATE on 入库明细. The auditor comes from
                    ' Sheet3!C1 and the time from SQL_mk.QRf.
                    SQL &= "审核人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"
                    SQL &= "审核时间{X" & SQL_mk.QRf("系统时间") & "}|"
                    SQL &= "单据状态{W已审核}|"
                    ' The WHERE uses the number in M2 with quotes doubled. Every item row of a
                    ' document carries the same 单据编号, so all of its rows change together.
                    Dim str As String = SQL_mk.SQL_CHISHENGLONG("更新", SQL, "入库明细") & " where 单据编号='" & Replace(CStr(.range("m2").Value), "'", "''") & "'"
                    ' If the update fails, the sheet keeps its old state and nothing is logged.
                    If SQL_mk.SSQL(str) = False Then Exit Sub
                    ' ANN runs only after the update succeeded, so the buttons shown match what is
                    ' stored.
                    ANN("<%审核%>")
                    ZDY_mk.RZ = "审核入库单[" & .range("m2").Value & "]"
                    SQL_mk.Journal(ZDY_mk.RZ)
                    MsgBox("审核成功！", MsgBoxStyle.Information)
                End With
            Case "<%反审%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                With vbt.ActiveSheet
                    If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                    If MsgBox("是否要反审单据[" & .range("m2").Value & "]？", MsgBoxStyle.YesNo) <> vbYes Then Exit Sub
                    ' Undoing an audit blanks the auditor and time and returns the status to 待审核.
                    SQL &= "审核人{W }|"
                    SQL &= "审核时间{X}|"
                    SQL &= "单据状态{W待审核}|"
                    Dim str As String = SQL_mk.SQL_CHISHENGLONG("更新", SQL, "入库明细") & " where 单据编号='" & Replace(CStr(.range("m2").Value), "'", "''") & "'"
                    If SQL_mk.SSQL(str) = False Then Exit Sub
                    ANN("<%反审%>")
                    ZDY_mk.RZ = "反审入库单[" & .range("m2").Value & "]"
                    SQL_mk.Journal(ZDY_mk.RZ)
                    MsgBox("反审成功！", MsgBoxStyle.Information)
                End With
            Case "<%作废%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                With vbt.ActiveSheet
                    If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                    If MsgBox("是否要作废单据[" & .range("m2").Value & "]？", MsgBoxStyle.YesNo) <> vbYes Then Exit Sub
                    ' Voiding records the operator and time in the audit fields, the same way
                    ' auditing does.
                    SQL &= "审核人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"
                    SQL &= "审核时间{X" & SQL_mk.QRf("系统时间") & "}|"
                    SQL &= "单据状态{W已作废}|"
                    Dim str As String = SQL_mk.SQL_CHISHENGLONG("更新", SQL, "入库明细") & " where 单据编号='" & Replace(CStr(.range("m2").Value), "'", "''") & "'"
                    If SQL_mk.SSQL(str) = False Then Exit Sub
                    ANN("<%作废%>")
                    ZDY_mk.RZ = "作废入库单[" & .range("m2").Value & "]"
                    SQL_mk.Journal(ZDY_mk.RZ)
                    MsgBox("作废成功！", MsgBoxStyle.Information)
                End With
            Case "<%删除%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                With vbt.ActiveSheet
                    If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                    If MsgBox("是否要删除单据[" & .range("m2").Value & "],删除无法恢复？", MsgBoxStyle.YesNo) <> vbYes Then Exit Sub
                    ' Deletes every item row with the document number in M2, which removes the
                    ' whole document.
                    SQL = " " & " delete from 入库明细 where 单据编号 in ('" & Replace(CStr(.range("m2").Value), "'", "''") & "') "
                    If SQL_mk.SSQL(SQL) = False Then Exit Sub
                    ' The log text reads M2 before ANN is called for 添加.
                    ZDY_mk.RZ = "删除入库单[" & .range("m2").Value & "]"
                    ANN("<%添加%>")
                    SQL_mk.Journal(ZDY_mk.RZ)
                    MsgBox("删除成功！", MsgBoxStyle.Information)
                End With
            Case "<%查询%>"
                Dim C As New A_入库单据
                ' The picker returns the chosen document number, or an empty string when nothing
                ' is chosen.
                Dim DH As String = C.DX()
                If DH = "" Then Exit Sub
                ' 编辑状态 is the status text shown while adding, copying or modifying, so loading
                ' would overwrite unsaved edits; the user must confirm first.
                If vbt.ActiveSheet.Shapes("单据状态").TextFrame.Characters.Text = "编辑状态" Then
                    If MsgBox("当前您正在编辑状态！,是否继续打开单据[" & DH & "]" & vbLf & "继续系统将清空您当前已经编辑的内容？", MsgBoxStyle.YesNo) <> vbYes Then Exit Sub
                End If
                ' The sheet is reset as for a new document before DJ writes the chosen document
                ' into it.
                ANN("<%添加%>")
                DJ(DH)
            Case "<%经手人%>"
                ' D9, the first item cell, is locked outside edit states, so it serves as the test
                ' for whether header pickers may write.
                If vbt.ActiveSheet.Range("D9").Locked = True Then
                    MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                Dim C As New A_职员信息
                Dim gxdw As String = C.DX()
                If gxdw = "" Then Exit Sub
                SQL_mk.J()
                ' The picker returns |-separated text; the second part goes into the cell.
                vbt.ActiveSheet.range("L4").Value = Split(gxdw, "|")(1)
                SQL_mk.s()
            Case "<%入库仓库%>"
                If vbt.ActiveSheet.Range("D9").Locked = True Then
                    MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                Dim C As New A_业务仓库
                Dim gxdw As String = C.DX()
                If gxdw = "" Then Exit Sub
                SQL_mk.J()
                vbt.ActiveSheet.range("L3").Value = Split(gxdw, "|")(1)
                SQL_mk.s()
            Case "<%入库类别%>"
                If vbt.ActiveSheet.Range("D9").Locked = True Then
                    MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                Dim C As New A_出入类别
                Dim gxdw As String = C.DX()
                If gxdw = "" Then Exit Sub
                SQL_mk.J()
                ' The category picker's result is written as returned, without splitting.
                vbt.ActiveSheet.range("H3").Value = gxdw
                SQL_mk.s()
            Case "<%往来单位%>"
                If vbt.ActiveSheet.Range("D9").Locked = True Then
                    MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                Dim C As New A_往来单位
                Dim gxdw As String = C.DX()
                If gxdw = "" Then Exit Sub
                SQL_mk.J()
                SQL &= "SELECT *  FROM ( "
                SQL &= " SELECT  ID, '供货' as 类型,供货单位 as 往来单位,联系人,联系电话,单位地址  FROM   供货单位  "
                SQL &= " union all "
                SQL &= " SELECT  ID, '出货' as 类型,出货单位 as 往来单位 ,联系人,联系电话,单位地址  FROM   出货单位  "
                ' Two tables are unioned and each row is tagged with 类型, so the ID alone does not
                ' say which table it came from. The picker's ID|类型 result selects one row; for
                ' example, 12|供货 gives ID=12 and 类型='供货'.
                SQL &= "  ) A where ID=" & Val(Split(gxdw, "|")(0)) & " and 类型='" & Replace(Split(gxdw, "|")(1), "'", "''") & "'"
                ' SQL_mk.XSQL fills SQL_mk.arr, indexed as arr(column, row), with ZSQL giving the
                ' column number for a name.
                If SQL_mk.XSQL(SQL, False, Nothing) = False Then Exit Sub
                If TypeName(SQL_mk.arr) = "Nothing" Then Exit Sub
                ' Each result row writes the same four cells, so with several matches the last one
                ' stays.
                For i As Integer = 0 To UBound(SQL_mk.arr, 2)
                    vbt.ActiveSheet.range("D3").Value = SQL_mk.arr(SQL_mk.ZSQL("往来单位"), i)
                    vbt.ActiveSheet.range("D4").Value = SQL_mk.arr(SQL_mk.ZSQL("联系人"), i)
                    vbt.ActiveSheet.range("H4").Value = SQL_mk.arr(SQL_mk.ZSQL("联系电话"), i)
                    vbt.ActiveSheet.range("D5").Value = SQL_mk.arr(SQL_mk.ZSQL("单位地址"), i)
                Next
                SQL_mk.s()
            Case "<%单据日期%>"
                If vbt.ActiveSheet.Range("D9").Locked = True Then
                    MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                Dim C As New Z_选择日期
                ' The date picker starts from the date already in L6.
                Dim gxdw As String = C.DX(vbt.ActiveSheet.range("L6").Value)
                If gxdw = "" Then Exit Sub
                SQL_mk.J()
                vbt.ActiveSheet.range("L6").Value = gxdw
                SQL_mk.s()
            Case "<%添加%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                ANN(A)
            Case "<%修改%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                ANN(A)
            Case "<%保存%>"
                With vbt.ActiveSheet
                    If Not SQL_mk.QuanXian("入库单", Split(Split(A, "<%")(1), "%>")(0)) Then
                        MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                End With
                With vbt.ActiveSheet
                    cy = .Range("D8:M" & .Range("B65300").End(3).Row - 2).Value
                    ' Counterparty D3, category H3, warehouse L3 and date L6 must all be non-blank
                    ' before anything touches the database.
                    If Len(LTrim(RTrim(.range("D3").Value))) = 0 Then
                        MsgBox("请选择往来单位！", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                    If Len(LTrim(RTrim(.range("H3").Value))) = 0 Then
                        MsgBox("请选择入库类别！", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                    If Len(LTrim(RTrim(.range("L3").Value))) = 0 Then
                        MsgBox("请选择入库仓库！", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                    If Len(LTrim(RTrim(.range("L6").Value))) = 0 Then
                        MsgBox("请选择单据日期！", MsgBoxStyle.Exclamation)
                        Exit Sub
                    End If
                    ' From here any runtime error jumps to CW. CW is also reached normally after
                    ' the loop, and there the transaction is either committed or rolled back.
                    On Error GoTo CW
                    Dim cnn As New ADODB.Connection
                    If cnn.State = ADODB.ObjectStateEnum.adStateClosed Then
                        cnn.Open(SQL_mk.strCn())
                    End If
                    ' One transaction covers both the removal of the old rows and the inserts, so
                    ' a failure leaves the stored document as it was.
                    cnn.BeginTrans()
                    Dim dh As String
                    ' M2 holds 系统自动生成 for a new or copied document, so a new number is drawn from
                    ' SQL_mk.BiaoHao for today's date; the text Error means it failed.
                    If .range("m2").Value = "系统自动生成" Then
                        dh = SQL_mk.BiaoHao("入库单据", Format(Date.Now.Date, "yyyy-MM-dd"))
                        If dh = "Error" Then
                            MsgBox("单据编号生成失败！", MsgBoxStyle.Exclamation)
                            cnn.RollbackTrans()
                            cnn.Close()
                            Exit Sub
                        End If
                    Else
                        dh = .range("m2").Value
                        ' An existing document is saved by deleting all its rows and inserting
                        ' them again from the sheet.
                        SQL = "  " & " delete from 入库明细 where 单据编号 in ('" & Replace(dh, "'", "''") & "') "
                        cnn.Execute(SQL)
                        SQL = ""
                    End If
                    ' Every inserted row shares this one timestamp.
                    Dim 时间 = Format(Date.Now(), "yyyy-MM-dd HH:mm:ss")
                    ' Index 1 is the title row, so items start at 2. Rows with an empty first
                    ' column (D) are skipped. A row whose 数量 is 0 or not a number aborts the whole
                    ' save; for example, i = 2 reports and selects sheet row 9.
                    For i As Integer = 2 To UBound(cy, 1)
                        If Len(LTrim(RTrim(cy(i, 1)))) = 0 Then
                        ElseIf Val(cy(i, ZDY_mk.Zbt("数量", Axr))) = 0 Then
                            MsgBox("第" & i + 7 & "行数量等于0！", MsgBoxStyle.OkOnly)
                            .Cells(i + 7, "I").Select()
                            cnn.RollbackTrans()
                            cnn.Close()
                            Exit Sub
                        Else
                            ' SQL is reset for each inserted row, so after the loop it is empty
                            ' only if no row was inserted, which the check below relies on.
                            SQL = ""
                            ' Header fields are repeated on every item row; each item is stored as
                            ' one 入库明细 record.
                            SQL &= "往来单位{W" & .range("D3").Value & "}|"
                            SQL &= "供货人{W" & .range("D4").Value & "}|"
                            SQL &= "单位地址{W" & .range("D5").Value & "}|"
                            SQL &= "单据批注{W" & .range("D6").Value & "}|"
                            SQL &= "入库类别{W" & .range("H3").Value & "}|"
                            SQL &= "联系电话{W" & .range("H4").Value & "}|"
                            SQL &= "单据编号{W" & dh & "}|"
                            SQL &= "订单号{W" & .range("H5").Value & "}|"
                            SQL &= "入库仓库{W" & .range("L3").Value & "}|"
                            SQL &= "经手人{W" & .range("L4").Value & "}|"
                            SQL &= "单据状态{W待审核}|"
                            SQL &= "单据日期{D" & .range("L6").Value & "}|"
                            SQL &= "制单人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"
                            SQL &= "制单时间{D" & 时间 & "}|"
                            SQL &= "审核人{W }|"
                            SQL &= "审核时间{D}|"
                            SQL &= "货物编号{W" & cy(i, ZDY_mk.Zbt("货物编号", Axr)) & "}|"
                            SQL &= "货物名称{W" & cy(i, ZDY_mk.Zbt("货物名称", Axr)) & "}|"
                            SQL &= "规格型号{W" & cy(i, ZDY_mk.Zbt("规格型号", Axr)) & "}|"
                            SQL &= "单位{W" & cy(i, ZDY_mk.Zbt("单位", Axr)) & "}|"
                            ' Val turns a blank or non-numeric price, quantity or amount into 0.
                            SQL &= "单价{S" & Val(cy(i, ZDY_mk.Zbt("单价", Axr))) & "}|"
                            SQL &= "数量{S" & Val(cy(i, ZDY_mk.Zbt("数量", Axr))) & "}|"
                            SQL &= "金额{S" & Val(cy(i, ZDY_mk.Zbt("金额", Axr))) & "}|"
                            SQL &= "货物分类{W" & cy(i, ZDY_mk.Zbt("货物分类", Axr)) & "}|"
                            SQL &= "条码{W" & cy(i, ZDY_mk.Zbt("条码", Axr)) & "}|"
                            SQL &= "备注{W" & cy(i, ZDY_mk.Zbt("备注", Axr)) & "}|"
                            Dim str As String = SQL_mk.SQL_CHISHENGLONG("插入", SQL, "入库明细")
                            ' If the builder returns Error, the save is abandoned and rolled back.
                            If str = "Error" Then cnn.RollbackTrans() : cnn.Close() : Exit Sub
                            cnn.Execute(str)
                        End If
                    Next
                    If SQL = "" Then
                        MsgBox("暂无数据可保存！", MsgBoxStyle.Exclamation)
                        cnn.RollbackTrans()
                        cnn.Close()
                        Exit Sub
                    End If
                    SQL_mk.J()
                    ' M2 gets the number before the commit, so a new document shows its number on
                    ' screen.
                    .range("m2").Value = dh
                    SQL_mk.s()
CW:
                    ' The transaction commits only if ADO and VB report no error; after the
                    ' commit, the sheet moves to the saved state and the save is logged.
                    If cnn.Errors.Count = 0 And Err.Number = 0 Then
                        cnn.CommitTrans()
                        cnn.Close()
                        ANN(A)
                        ZDY_mk.RZ = "保存入库单[" & .range("m2").Value & "]"
                        SQL_mk.Journal(ZDY_mk.RZ)
                        MsgBox("单据[" & dh & "]保存成功!", MsgBoxStyle.Information)
                    ElseIf Err.Number = -2147467259 Then
                        If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then cnn.RollbackTrans()
                        If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then cnn.Close()
                        MsgBox(" 与数据库失去链接！无法获取数据", MsgBoxStyle.Exclamation)
                    Else
                        If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then cnn.RollbackTrans()
                        If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then cnn.Close()
                        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
                    End If
                End With
        End Select
        ' The shared result arrays are cleared after any action that reaches here; actions that
        ' leave through Exit Sub skip this.
        cy = Nothing
        SQL_mk.arr = Nothing
        SQL_mk.brr = Nothing
        Exit Sub
    End Sub
#End Region
End Class
