Option Explicit On

Partial Public Class C_sh17

    ''' <summary>
    ''' Runs the sheet action named by A, a string such as "&lt;%保存%&gt;". For most actions, the
    ''' text between "&lt;%" and "%&gt;" is also the right checked by SQL_mk.QuanXian; for example,
    ''' "&lt;%审核%&gt;" gives "审核".
    ''' </summary>
    Sub CZ(A As String)
        Dim DHT As String, G As String

        vbt = GetObject(, "Excel.Application")

        ' An empty operator name in Sheet3 C1 sends the user to sheet1 and does nothing.
        If vbt.Sheets("Sheet3").range("C1").Value = "" Then vbt.Sheets("sheet1").Activate() : Exit Sub
        With vbt.ActiveSheet
            ' When the active sheet has a shape named A and its fill is RGB(139, 139, 122), the
            ' button counts as disabled and the action is dropped.
            If ZDY_mk.Duixian(.name, A) Then

                If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
            End If

            ' ARR covers columns D to M from sheet row 8 down to two rows above the row that
            ' End(3) finds from B65300, so ARR(I, ...) is sheet row I + 7. a_rr is built from it
            ' by ZDY_mk.HBt, and ZDY_mk.Zbt uses a_rr to find a column by its header name.
            Dim ARR As Object = .Range("D8:M" & (.Range("B65300").End(3).Row - 2)).Value, a_rr As String = ZDY_mk.HBt(ARR)

            ' Cleared so that a value left by an earlier window is not taken as this action's
            ' selection.
            ZDY_mk.shDx = ""
            Select Case A
                Case "<%删除无用行%>"
                    ' Removing rows, adding rows, importing, copying and scanning all check the 添加
                    ' right rather than their own name.
                    If SQL_mk.QuanXian("出库单", "添加") = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub
                    SC_H()
                Case "<%增加行数%>"
                    If SQL_mk.QuanXian("出库单", "添加") = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub

                    Dim a1 As String, a2 As Integer
                    ' A blank or non-numeric answer gives 0 and cancels.
                    a1 = Val(InputBox("请输入添加行数", "提示", 1))

                    If a1 = 0 Then Exit Sub

                    With vbt.ActiveSheet
                        ' a2 is the last list row. For example, if End(3) finds row 30, a2 is 28,
                        ' and 3 new rows are inserted at rows 28 to 30; the old row 28 and
                        ' everything below it move down.
                        a2 = .Range("B65300").End(3).Row - 2
                        ' Every write to the sheet in this method sits between SQL_mk.J and
                        ' SQL_mk.s.
                        Call SQL_mk.J()

                        .Rows(a2).EntireRow.Resize(a1).Insert()

                        Call SQL_mk.s()
                    End With
                    Call XH()
                Case "<%批量导入明细%>"

                    If SQL_mk.QuanXian("出库单", "添加") = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub
                    Dim openFD As New System.Windows.Forms.OpenFileDialog
                    openFD.Filter = "Excel |*.xlsx;*.xls;*.xlsm"
                    openFD.Title = "请选择导入表格"
                    openFD.ShowDialog()
                    If openFD.FileName IsNot "" Then
                        '创建Excel对象
                        Dim ExcelObj As Microsoft.Office.Interop.Excel.Application = New Microsoft.Office.Interop.Excel.Application
                        If ExcelObj Is Nothing Then
                            MessageBox.Show("Excel获取失败!")
                        Else
                            Dim brr(,) As Object '定义数组，存放数据
                            '定义工作薄
                            Dim xlBook As Microsoft.Office.Interop.Excel.Workbook
                            xlBook = ExcelObj.Workbooks.Open(openFD.FileName)    '获取工作薄 
                            With xlBook.Sheets(1)
                                ' Columns A to F, from row 2 down to the row End(3) finds from
                                ' B65300, go to C_批量导入明细 together with "出库单"; row 1 is skipped.
                                brr = .range("A2:F" & .range("B65300").End(3).Row).Value
                            End With

                            '关闭excel
                            xlBook.Close(False)
                            ExcelObj.Quit()
                            Dim CPJCSL As New C_批量导入明细


                            With CPJCSL

                                .DX(brr, "出库单")
                                .ShowDialog()
                            End With
                        End If
                    End If
                Case "<%复单%>"
                    If SQL_mk.QuanXian("出库单", "添加") = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub
                    ' 复单 only passes its own name to ANN.
                    ANN(A)
                Case "<%扫描条码%>"
                    If SQL_mk.QuanXian("出库单", "添加") = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub
                    Dim Dy As New A_扫码窗口
                    With Dy
                        ' The scan window receives the name of the active sheet.
                        .DX(vbt.ActiveSheet.name)
                        .ShowDialog()
                    End With
                Case "<%打印%>"
                    If SQL_mk.QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub
                    With vbt.ActiveSheet
                        ' This repeats the disabled-button check from the top, as each document
                        ' action below does.
                        If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                        Dim Dy As New A_票据模板
                        ' The template prints the document whose number is in M2.
                        Call Dy.DX("出库单", .range("m2").Value)
                    End With
                Case "<%审核%>"
                    If SQL_mk.QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub
                    With vbt.ActiveSheet
                        If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                        If MsgBox("是否要审核单据[" & .range("m2").Value & "]？", MsgBoxStyle.YesNo) <> vbYes Then Exit Sub


                        ' G is a list of entries in the form field{letter value}|.
                        ' SQL_mk.SQL_CHISHENGLONG turns it into a statement for 出库明细, with "更新" or
                        ' "插入".
                        G &= "审核人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"
                        G &= "审核时间{X" & SQL_mk.QRf("系统时间") & "}|"
                        G &= "单据状态{W已审核}|"

                        ' The update covers every line of the document. Quotes in M2 are doubled,
                        ' so CK'1 becomes 'CK''1'.
                        DHT = SQL_mk.SQL_CHISHENGLONG("更新", G, "出库明细") & " where 单据编号='" & Replace(.range("m2").Value, "'", "''") & "'"
                        ' If the update fails, the buttons, the log and the message are all left
                        ' unchanged.
                        If SQL_mk.SSQL(DHT) = False Then Return
                        ' ANN gets the action name only after the database change has succeeded.
                        Call ANN("<%审核%>")
                        ZDY_mk.RZ = "审核出库单[" & .range("m2").Value & "]"
                        SQL_mk.Journal(ZDY_mk.RZ)
                        MsgBox("审核成功！", vbInformation)
                    End With
                Case "<%反审%>"

                    If SQL_mk.QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub
                    With vbt.ActiveSheet
                        If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                        If MsgBox("是否要反审单据[" & .range("m2").Value & "]？", MsgBoxStyle.YesNo) <> vbYes Then Exit Sub

                        ' Reversal blanks the reviewer and the review time and sets the status
                        ' back to 待审核.
                        G &= "审核人{W }|"
                        G &= "审核时间{X}|"
                        G &= "单据状态{W待审核}|"
                        DHT = SQL_mk.SQL_CHISHENGLONG("更新", G, "出库明细") & " where 单据编号='" & Replace(.range("m2").Value, "'", "''") & "'"
                        If SQL_mk.SSQL(DHT) = False Then Return
                        Call ANN("<%反审%>")
                        ZDY_mk.RZ = "反审出库单[" & .range("m2").Value & "]"
                        SQL_mk.Journal(ZDY_mk.RZ)
                        MsgBox("反审成功！", vbInformation)
                    End With
                Case "<%作废%>"
                    If SQL_mk.QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub
                    With vbt.ActiveSheet
                        If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                        If MsgBox("是否要作废单据[" & .range("m2").Value & "]？", MsgBoxStyle.YesNo) <> vbYes Then Exit Sub

                        ' Voiding stamps the reviewer and the time just as review does, but sets
                        ' the status to 已作废.
                        G &= "审核人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"
                        G &= "审核时间{X" & SQL_mk.QRf("系统时间") & "}|"
                        G &= "单据状态{W已作废}|"
                        DHT = SQL_mk.SQL_CHISHENGLONG("更新", G, "出库明细") & " where 单据编号='" & Replace(.range("m2").Value, "'", "''") & "'"
                        If SQL_mk.SSQL(DHT) = False Then Return
                        Call ANN("<%作废%>")
                        ZDY_mk.RZ = "作废出库单[" & .range("m2").Value & "]"
                        SQL_mk.Journal(ZDY_mk.RZ)
                        MsgBox("作废成功！", vbInformation)
                    End With
                Case "<%删除%>"
                    If SQL_mk.QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub
                    With vbt.ActiveSheet
                        If .Shapes(A).Fill.ForeColor.RGB = RGB(139, 139, 122) Then Exit Sub
                        If MsgBox("是否要删除单据[" & .range("m2").Value & "],删除无法恢复？", MsgBoxStyle.YesNo) <> vbYes Then Exit Sub
                        ' All lines of the document are removed. Afterwards ANN gets "<%添加%>", as
                        ' it does before a document is loaded in 查询.
                        DHT = "  delete from 出库明细 where 单据编号 in ('" & Replace(.range("m2").Value, "'", "''") & "') "
                        If SQL_mk.SSQL(DHT) = False Then Return
                        ZDY_mk.RZ = "删除出库单[" & .range("m2").Value & "]"
                        Call ANN("<%添加%>")
                        SQL_mk.Journal(ZDY_mk.RZ)
                        MsgBox("删除成功！", vbInformation)
                    End With

                Case "<%查询%>"
                    Dim Dy As New A_出库单据
                    ' A_出库单据 returns only 单据编号, so G is the number itself, with no "|".
                    G = Dy.DX()
                    If G = "" Then Exit Sub
                    With vbt.ActiveSheet
                        ' When the 单据状态 shape reads 编辑状态, loading would discard the current edits,
                        ' so the user must confirm.
                        If .Shapes("单据状态").TextFrame.Characters.Text = "编辑状态" Then
                            If MsgBox("当前您正在编辑状态！,是否继续打开单据[" & G & "]" & vbLf & "继续系统将清空您当前已经编辑的内容？", vbYesNo) <> vbYes Then Exit Sub
                        End If
                    End With

                    ' The sheet goes through ANN("<%添加%>") first, and then DJ loads the chosen
                    ' number.
                    Call ANN("<%添加%>")
                    DJ(G)
                Case "<%经手人%>"
                    With vbt.ActiveSheet
                        ' A locked D9 marks the sheet as not in edit mode. Each header picker
                        ' below checks this first.
                        If .Range("D9").Locked = True Then MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", vbExclamation) : Exit Sub
                        Dim Dy As New A_职员信息
                        G = Dy.DX()
                        If G = "" Then Exit Sub
                        Call SQL_mk.J()

                        .range("L4").Value = Split(G, "|")(1)


                        Call SQL_mk.s()
                    End With
                Case "<%出库仓库%>"
                    With vbt.ActiveSheet
                        If .Range("D9").Locked = True Then MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", vbExclamation) : Exit Sub
                        Dim Dy As New A_业务仓库
                        G = Dy.DX()
                        If G = "" Then Exit Sub
                        Call SQL_mk.J()

                        ' A_业务仓库 returns "ID|仓库名称", so a pick of "3|Main" writes Main into L3.
                        .range("L3").Value = Split(G, "|")(1)

                        Call SQL_mk.s()

                    End With
                Case "<%出库类别%>"
                    With vbt.ActiveSheet
                        If .Range("D9").Locked = True Then MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", vbExclamation) : Exit Sub
                        Dim Dy As New A_出入类别
                        G = Dy.DX()
                        If G = "" Then Exit Sub
                        Call SQL_mk.J()
                        ' A_出入类别 returns the name alone, so no split is needed. It lists 出库类别 only
                        ' when the active sheet is named Sheet17.
                        .range("H3").Value = G

                        Call SQL_mk.s()

                    End With
                Case "<%往来单位%>"
                    With vbt.ActiveSheet
                        If .Range("D9").Locked = True Then MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", vbExclamation) : Exit Sub
                        Dim Dy As New A_往来单位
                        G = Dy.DX()
                        If G = "" Then Exit Sub
                        Call SQL_mk.J()
                        ' The two partner tables are merged with a 类型 tag, because the same ID can
                        ' occur in both. Part 0 of G selects the ID and part 1 selects the table.
                        DHT &= "SELECT *  FROM ( "
                        DHT &= " SELECT  ID, '供货' as 类型,供货单位 as 往来单位,联系人,联系电话,单位地址  FROM   供货单位  "
                        DHT &= " union all "
                        DHT &= " SELECT  ID, '出货' as 类型,出货单位 as 往来单位 ,联系人,联系电话,单位地址  FROM   出货单位  "
                        ' Val turns a non-numeric ID into 0, and the 类型 value has its quotes
                        ' doubled.
                        DHT &= "  ) A where ID=" & Val(Split(G, "|")(0)) & " and 类型='" & Replace(Split(G, "|")(1), "'", "''") & "'"

                        If SQL_mk.XSQL(DHT, False, Nothing) = False Then Return
                        ' SQL_mk.arr is Nothing when no row matched.
                        If TypeName(SQL_mk.arr) = "Nothing" Then Return
                        ' Each matching row writes the same cells, so the last row read is what
                        ' remains.
                        For I = 0 To UBound(SQL_mk.arr, 2)
                            .range("D3").Value = SQL_mk.arr(SQL_mk.ZSQL("往来单位"), I)
                            .range("D4").Value = SQL_mk.arr(SQL_mk.ZSQL("联系人"), I)
                            .range("H4").Value = SQL_mk.arr(SQL_mk.ZSQL("联系电话"), I)
                            .range("D5").Value = SQL_mk.arr(SQL_mk.ZSQL("单位地址"), I)
                        Next
                        Call SQL_mk.s()

                    End With
                Case "<%单据日期%>"

                    With vbt.ActiveSheet
                        If .Range("D9").Locked = True Then MsgBox("如要编辑请点击【修改】按钮,切换到编辑状态！", vbExclamation) : Exit Sub

                        Dim Dy As Z_选择日期
                        Dy = New Z_选择日期
                        ' The picker starts from the current L6 value; an empty result means the
                        ' user cancelled.
                        G = Dy.DX(.range("L6").Value)
                        If G = "" Then Exit Sub
                        Call SQL_mk.J()

                        .range("L6").Value = G
                        Call SQL_mk.s()
                    End With

                Case "<%添加%>"
                    With vbt.ActiveSheet
                        ' 添加 and 修改 only check the right and then pass A to ANN.
                        If SQL_mk.QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub

                        Call ANN(A)
                    End With
                Case "<%修改%>"
                    With vbt.ActiveSheet
                        If SQL_mk.QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub

                        Call ANN(A)
                    End With
                Case "<%保存%>"
                    With vbt.ActiveSheet
                        If SQL_mk.QuanXian("出库单", Split(Split(A, "<%")(1), "%>")(0)) = False Then MsgBox("对不起,您暂无权限操作此事务！如有疑问请联系系统管理员。", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation) : Exit Sub

                        ARR = .Range("D8:M" & (.Range("B65300").End(3).Row - 2)).Value


                        ' D3, H3, L3 and L6 must each hold more than spaces before anything is
                        ' written.
                        If Len(LTrim(RTrim(.range("D3").Value))) = 0 Then MsgBox("请选择往来单位！", MsgBoxStyle.Exclamation) : Exit Sub
                        If Len(LTrim(RTrim(.range("H3").Value))) = 0 Then MsgBox("请选择出库类别！", MsgBoxStyle.Exclamation) : Exit Sub
                        If Len(LTrim(RTrim(.range("L3").Value))) = 0 Then MsgBox("请选择出库仓库！", MsgBoxStyle.Exclamation) : Exit Sub
                        If Len(LTrim(RTrim(.range("L6").Value))) = 0 Then MsgBox("请选择单据日期！", MsgBoxStyle.Exclamation) : Exit Sub

                        ' From here on, any error jumps to 结束, where the transaction is committed
                        ' only if no error occurred.
                        On Error GoTo 结束

                        ' cnn is new here, so it is always opened.
                        Dim cnn As New ADODB.Connection
                        If cnn.State = ADODB.ObjectStateEnum.adStateClosed Then
                            cnn.Open(SQL_mk.strCn)
                        End If
                        ' The delete of the old lines and every insert share one transaction, so a
                        ' failure part way through is rolled back at 结束.
                        cnn.BeginTrans() ' 开始事务
                        Dim BD As String
                        ' "系统自动生成" in M2 marks a new document, which gets a number from
                        ' SQL_mk.BiaoHao with today's date. Any other value is an existing number,
                        ' whose lines are deleted and then written again in full.
                        If .range("m2").Value = "系统自动生成" Then
                            BD = SQL_mk.BiaoHao("出库单据", Format(Date.Now.Date, "yyyy-MM-dd"))
                            If BD = "Error" Then MsgBox("单据编号生成失败！", MsgBoxStyle.Exclamation) : cnn.RollbackTrans() : cnn.Close() : Exit Sub
                        Else

                            BD = .range("m2").Value
                            DHT = "  delete from 出库明细 where 单据编号 in ('" & Replace(BD, "'", "''") & "') "
                            cnn.Execute(DHT)
                            ' Reset so that the empty check after the loop only sees inserts.
                            DHT = ""
                        End If

                        ' One timestamp serves as 制单时间 for every line.
                        Dim DATIM As String = Format(Date.Now, "yyyy-MM-dd HH:mm:ss")

                        For I = 2 To UBound(ARR)


                            If Len(LTrim(RTrim(ARR(I, 1)))) = 0 Then GoTo 下一步

                            If Val(ARR(I, ZDY_mk.Zbt("数量", a_rr))) = 0 Then

                                MsgBox("第" & I + 7 & "行数量对于0！")
                                .Cells(I + 7, "I").Select() : cnn.RollbackTrans() : cnn.Close() : Exit Sub

                            End If


                            G = ""

                            ' The header cells are repeated on each line, so every 出库明细 row
                            ' carries the whole document header.
                            G &= "往来单位{W" & .range("D3").Value & "}|"
                            G &= "供货人{W" & .range("D4").Value & "}|"
                            G &= "单位地址{W" & .range("D5").Value & "}|"
                            G &= "单据批注{W" & .range("D6").Value & "}|"
                            G &= "出库类别{W" & .range("H3").Value & "}|"
                            G &= "联系电话{W" & .range("H4").Value & "}|"
                            G &= "单据编号{W" & BD & "}|"
                            G &= "订单号{W" & .range("H5").Value & "}|"
                            G &= "出库仓库{W" & .range("L3").Value & "}|"
                            G &= "经手人{W" & .range("L4").Value & "}|"
                            G &= "单据状态{W待审核}|"
                            G &= "单据日期{D" & .range("L6").Value & "}|"
                            G &= "制单人{W" & vbt.Sheets("Sheet3").range("C1").Value & "}|"
                            G &= "制单时间{D" & DATIM & "}|"
                            G &= "审核人{W }|"
                            G &= "审核时间{D}|"
                            G &= "货物编号{W" & ARR(I, ZDY_mk.Zbt("货物编号", a_rr)) & "}|"

                            G &= "货物名称{W" & ARR(I, ZDY_mk.Zbt("货物名称", a_rr)) & "}|"

                            G &= "规格型号{W" & ARR(I, ZDY_mk.Zbt("规格型号", a_rr)) & "}|"


                            G &= "单位{W" & ARR(I, ZDY_mk.Zbt("单位", a_rr)) & "}|"
                            ' Val turns blank numbers into 0.
                            G &= "单价{S" & Val(ARR(I, ZDY_mk.Zbt("单价", a_rr))) & "}|"

                            G &= "数量{S" & Val(ARR(I, ZDY_mk.Zbt("数量", a_rr))) & "}|"

                            G &= "金额{S" & Val(ARR(I, ZDY_mk.Zbt("金额", a_rr))) & "}|"

                            G &= "货物分类{W" & ARR(I, ZDY_mk.Zbt("货物分类", a_rr)) & "}|"
                            G &= "条码{W" & ARR(I, ZDY_mk.Zbt("条码", a_rr)) & "}|"

                            G &= "备注{W" & ARR(I, ZDY_mk.Zbt("备注", a_rr)) & "}|"

                            DHT = SQL_mk.SQL_CHISHENGLONG("插入", G, "出库明细")
                            ' An "Error" result rolls back the whole save.
                            If DHT = "Error" Then cnn.RollbackTrans() : cnn.Close() : Exit Sub
                            cnn.Execute(DHT)
下一步:
                        Next


                        ' DHT is still empty only when every line was skipped. The rollback then
                        ' also restores any lines deleted for an existing number.
                        If DHT = "" Then
                            MsgBox("暂无数据可保存！", vbExclamation)
                            cnn.RollbackTrans()
                            cnn.Close()
                            Exit Sub
                        End If

                        Call SQL_mk.J()


                        ' The new number goes into M2 before the commit, so the log entry and
                        ' later actions use it.
                        .range("m2").Value = BD

                        Call SQL_mk.s()

结束:

                        ' This point is reached both by falling through and by the error jump. A
                        ' commit needs no ADO errors on cnn and Err.Number equal to 0.
                        If cnn.Errors.Count = 0 And Err.Number = 0 Then

                            cnn.CommitTrans()
                            cnn.Close()
                            ' ANN gets "<%保存%>" only after the commit.
                            ANN(A)
                            ZDY_mk.RZ = "保存出库单[" & .range("m2").Value & "]"
                            SQL_mk.Journal(ZDY_mk.RZ)
                            MsgBox("单据[" & BD & "]保存成功!", vbInformation)

                        Else
                            If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then cnn.RollbackTrans()
                            If cnn.State = ADODB.ObjectStateEnum.adStateOpen Then
                                cnn.Close()
                            End If

                            If Err.Number = -2147467259 Then  ' -2147467259,表示输入语句无法与后台数据库建立链接！
                                MsgBox(" 与数据库失去链接！无法获取数据", vbExclamation)
                            Else
                                MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, vbExclamation)
                            End If


                        End If

                    End With


            End Select
            ' These resets run after any case that finishes normally; the Exit Sub and Return
            ' paths skip them.
            ARR = Nothing
            SQL_mk.arr = Nothing
            SQL_mk.brr = Nothing
        End With
    End Sub

End Class
