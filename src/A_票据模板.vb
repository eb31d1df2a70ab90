''' <summary>
''' A dialog for choosing a .grf print template and a printer for one document, then previewing or
''' printing it, or importing and deleting templates. It attaches to a running Excel instance: the
''' workbook's folder locates the template directory, and cell E4 of sheet3 holds the last chosen
''' printer. DX opens a new instance with the document kind and number. Load fills the printer list
''' and then calls miaomiaodymb, which sets PathStr and fills the template grid. Preview, print,
''' import and delete each write a log entry through SQL_mk.Journal, and import and delete refill
''' the grid.
''' </summary>
Public Class A_票据模板
    Dim PathStr As String
    Dim vbt
    Dim shname, DH As String

    ''' <summary>
    ''' Works on a fresh form rather than on the instance it is called on: A becomes the document
    ''' kind (shname) and b the document number (DH), and ShowDialog blocks until the user closes
    ''' the form.
    ''' </summary>
    Public Function DX(ByVal A As String, ByVal b As String)
        Dim Fom As New A_票据模板
        With Fom
            .shname = A
            .DH = b
            .ShowDialog()
        End With
    End Function

    Private Sub 关闭_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        MyBase.Dispose()
    End Sub

    '无闪烁::
    Private Sub A_Dy_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim Type As System.Type = Me.DataGridView1.GetType
        ' DoubleBuffered is not public on DataGridView, so it is switched on through reflection
        ' with the NonPublic binding flag.
        Dim PropInfo As System.Reflection.PropertyInfo = Type.GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        PropInfo.SetValue(Me.DataGridView1, True, Nothing)


        With DataGridView1
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .AlternatingRowsDefaultCellStyle.BackColor = Color.Azure
            .RowTemplate.Height = 25
            .ReadOnly = True
            .AllowUserToAddRows = False
        End With

        Dim objNetwork, objPrinters As Object
        Dim i As Integer
        objNetwork = CreateObject("WScript.Network")
        objPrinters = objNetwork.EnumPrinterConnections
        ' EnumPrinterConnections returns port and printer name as alternating entries, so stepping
        ' by 2 and reading i + 1 takes only names; a count of 4 adds entries 1 and 3.
        For i = 0 To objPrinters.count - 1 Step 2
            ComboBox1.Items.Add(objPrinters(i + 1))
        Next
        ' With an empty path, GetObject attaches to an Excel that is already running and raises an
        ' error if there is none.
        vbt = GetObject(, "Excel.Application")
        Dim Sheets_b = vbt.Sheets("sheet3")
        ' Restores the printer saved by ComboBox1_SelectedIndexChanged.
        ComboBox1.Text = Sheets_b.range("E4").Value
        Sheets_b = Nothing

        miaomiaodymb(shname)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If ComboBox1.Text.Trim = "" Then
            MsgBox("请选择打印机！", vbExclamation)
            Exit Sub
        End If

        If DataGridView1.Rows.Count = 0 Then
            MsgBox("请选择打印模板！", vbExclamation)
            Exit Sub
        End If

        Dim a As Integer
        ' The row-count check above ensures a row exists to read the hidden path from.
        a = DataGridView1.CurrentCell.RowIndex
        DY_mk.TYDJ_DY(DH, shname, "预览", DataGridView1.Rows(a).Cells("路径").Value, ComboBox1.Text)
        RZ = "预览" & shname & "[" & DH & "]"
        SQL_mk.Journal(RZ)
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If ComboBox1.Text.Trim = "" Then
            MsgBox("请选择打印机！", vbExclamation)
            Exit Sub
        End If

        If DataGridView1.Rows.Count = 0 Then
            MsgBox("请选择打印模板！", vbExclamation)
            Exit Sub
        End If

        Dim a As Integer
        a = DataGridView1.CurrentCell.RowIndex
        ' Same path as Button1 except for the mode string passed to TYDJ_DY and the log text.
        DY_mk.TYDJ_DY(DH, shname, "打印", DataGridView1.Rows(a).Cells("路径").Value, ComboBox1.Text)
        RZ = "打印" & shname & "[" & DH & "]"
        SQL_mk.Journal(RZ)
        Me.Close()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Call Daogrf(PathStr, shname)
    End Sub

    Private Sub Daogrf(ByVal DRLj, ByVal NName)
        ' Any error, including no running Excel or a failed copy, falls through to the failure
        ' message.
        On Error GoTo 1

        Dim FilePathStr As String
        vbt = GetObject(, "Excel.Application")
        Dim dlg = vbt.FileDialog(3)
        With dlg
            .Filters.Clear()
            .Filters.Add("芯宇宙通用仓库管理系统单据模板", "*.grf") '过滤文件类型
            If .Show = -1 Then '-1 表示单击“打开”按钮
                FilePathStr = .SelectedItems(1) '获取选中的第一个文件路径赋值给变量
                Dim FSO
                FSO = CreateObject("Scripting.FileSystemObject")
                ' The trailing separator makes CopyFile treat the target as a folder, so the file
                ' keeps its own name.
                FSO.CopyFile(FilePathStr, PathStr & "\")
                FSO = Nothing

                ' Refills the grid so the imported template appears.
                miaomiaodymb(shname)

                RZ = "导入" & shname & "打印模板"
                SQL_mk.Journal(RZ)

                MsgBox("模板导入成功！", vbInformation)
            End If
        End With
        Exit Sub
1:
        MsgBox("模板导入失败！", vbExclamation)
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        On Error GoTo 1
        Dim MBName, MBName1 As String

        If DataGridView1.Rows.Count = 0 Then
            MsgBox("请选择需要删除的模板！", vbExclamation)
            Exit Sub
        End If

        Dim a As Integer
        a = DataGridView1.CurrentCell.RowIndex
        MBName = DataGridView1.Rows(a).Cells("模板名称").Value
        If MsgBox("是否要删除单据模板[" & MBName & "]？", vbYesNo) <> vbYes Then
            Exit Sub
        End If
        ' The file is deleted only while a .grf with the selected name is still listed in the
        ' folder, and it is removed through the full path stored in the hidden column.
        MBName1 = Dir(PathStr & "*.grf") '注意加上目录中所有的文件格式（这里是*.grf）
        While (MBName1 <> "") ' 开始循环。
            If MBName1 = MBName Then
                Kill(DataGridView1.Rows(a).Cells("路径").Value) '删除文件
            End If
            MBName1 = Dir() ' 调用 Dir 函数。
        End While

        miaomiaodymb(shname)

        RZ = "删除" & shname & MBName & "打印模板"
        SQL_mk.Journal(RZ)

        MsgBox("模板删除成功！", vbInformation)
        Exit Sub
1:
        MsgBox("模板删除失败！", vbExclamation)
    End Sub

    Public Sub miaomiaodymb(ByVal A As String)
        Dim FileName, FileName1 As String
        Dim i As Integer

        vbt = GetObject(, "Excel.Application")
        PathStr = vbt.ThisWorkbook.Path
        ' Only these two kinds get a subfolder; any other kind leaves PathStr as the workbook
        ' folder.
        Select Case A
            Case "入库单"
                PathStr = PathStr & "\Dy\rkmb\"
            Case "出库单"
                PathStr = PathStr & "\Dy\ckmb\"
        End Select

        If FileFolderExists(PathStr) = False Then
            MkDir(PathStr)
        End If

        FileName1 = Dir(PathStr & "*.grf") '注意加上目录中所有的文件格式（这里是*.grf）
        While (FileName1 <> "")
            ' Names are joined with a trailing separator, e.g. "a.grf|b.grf|".
            FileName = FileName & FileName1 & "|"
            FileName1 = Dir()
        End While

        ' An empty folder clears the rows but leaves the columns in place.
        If FileName = "" Then
            DataGridView1.Rows.Clear()
            Exit Sub
        End If

        With DataGridView1
            .Rows.Clear()
            .Columns.Clear()
            .Columns.Add("模板名称", "模板名称")
            .Columns.Add("路径", "路径")
            ' The trailing "|" yields an empty last element, so UBound equals the number of names:
            ' "a.grf|b.grf|" splits into 3 parts, UBound is 2, and 2 rows are added for indexes 0
            ' and 1.
            .Rows.Add(UBound(Split(FileName, "|")))
            For i = 0 To UBound(Split(FileName, "|")) - 1
                .Rows(i).Cells("模板名称").Value = Split(FileName, "|")(i)
                .Rows(i).Cells("路径").Value = PathStr & Split(FileName, "|")(i)
            Next
            ' The path stays hidden but is still read by preview, print and delete.
            .Columns("路径").Visible = False
        End With
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        vbt = GetObject(, "Excel.Application")
        Dim Sheets_b = vbt.Sheets("sheet3")
        ' Saves the choice to E4 so the next Load preselects it.
        Sheets_b.range("E4").Value = ComboBox1.Text
        Sheets_b = Nothing
    End Sub
End Class
