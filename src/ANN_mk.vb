''' <summary>
''' Puts a document sheet into the state a button implies. The button name, with or without &lt;%
''' %&gt;, picks a status text and a |-delimited list of allowed buttons. Then, with events off, it
''' clears or stamps cells, locks or unlocks the editable ranges and paints every &lt;%name%&gt;
''' shape blue if allowed or grey if not.
''' </summary>
Module ANN_mk
    '入库单/出库单 (LX 入库/出库) 按钮状态  添加/复单/修改 编辑  保存/反审/待审核  审核/已审核  作废/已作废
    '返回 True 时 (添加) 由页面 SC_H 恢复明细行, 事件随后开启
    Function ANN(ByVal A As String, ByVal LX As String) As Boolean
        Dim vbt As Object
        vbt = GetObject(, "Excel.Application")
        Dim T As String = Replace(Replace(A, "<%", ""), "%>", ""), Zt As String = "编辑状态", Ky As String = "|添加|查询|"
        Select Case T
            Case "添加", "复单", "修改" : Ky &= "保存|往来单位|经手人|单据日期|增加行数|删除无用行|批量导入明细|扫描条码|" & LX & "仓库|" & LX & "类别|"
            Case "保存", "反审", "待审核" : Zt = "待审核" : Ky &= "修改|审核|作废|删除|打印|复单|"
            Case "审核", "已审核" : Zt = "已审核" : Ky &= "反审|作废|打印|复单|"
            Case "作废", "已作废" : Zt = "已作废" : Ky &= "审核|反审|打印|复单|"
            Case Else : Return False
        End Select
        Dim Bj As Boolean = InStr(Ky, "|保存|") > 0, Cz As String = vbt.Sheets("Sheet3").Range("C1").Value, Sj As String = Strings.Format(Now, "yyyy-MM-dd HH:mm:ss")
        vbt.EnableEvents = False
        SQL_mk.J()
        With vbt.ActiveSheet
            ' End(3) searches up from B65300, so w is the footer row; item rows end at w - 2.
            Dim w As Integer = .Range("B65300").End(3).Row, i As Integer
            If T = "添加" Then
                For Each c As String In {"D3:D6", "H3:H5", "L3:L6", "D9:M" & w - 2}
                    .Range(c).ClearContents()
                Next
            End If
            If T = "添加" Or T = "复单" Then .Range("M2").Value = "系统自动生成" : .Range("L5").Value = ""
            If Not Bj Then .Range("L5").Value = Zt
            ' InStr tests whether T is a substring of the list. Status names such as 已审核, passed
            ' in from a loaded record, therefore leave the footer untouched.
            If InStr("添加复单保存", T) Then .Range("D" & w).Value = IIf(T = "保存", Cz, "") : .Range("F" & w).Value = IIf(T = "保存", Sj, "")
            If InStr("添加复单保存审核反审作废", T) Then .Range("K" & w).Value = IIf(T = "审核" Or T = "作废", Cz, "") : .Range("M" & w).Value = IIf(T = "审核" Or T = "作废", Sj, "")
            For Each c As String In {"D4", "D6", "H5", "D9:M" & w - 2}
                .Range(c).Locked = Not Bj
            Next
            .Shapes("单据状态").TextFrame.Characters.Text = Zt
            For i = 1 To .Shapes.Count
                ' Mid drops the two marker characters on each side, e.g. <%打印%> becomes 打印, which
                ' is then looked up as |打印| in Ky.
                If .Shapes(i).Name Like "<%*%>" Then .Shapes(i).Fill.ForeColor.RGB = IIf(InStr(Ky, "|" & Mid(.Shapes(i).Name, 3, Len(.Shapes(i).Name) - 4) & "|"), RGB(68, 114, 196), RGB(139, 139, 122))
            Next
        End With
        SQL_mk.s()
        If T = "添加" Then Return True
        vbt.EnableEvents = True
    End Function
End Module
