' Helpers for an Excel-based application. key reads a disk identifier from the registry to serve
' as a machine key. HBt packs a row of names into a "{i}@name" string, and Zbt looks up a name's
' index in that string. CZYXL and CKYXL build list dropdowns from query results: they attach to
' the running Excel through vbt, let XSQL fill arr, then read it through ZSQL.
Imports Microsoft.Win32
Imports Microsoft.Office.Interop
Module ZDY_mk
    '//
    '//软件加密
    '//
    Public PubSelDate As Date
    Public shDx As String '入库选择日期
    Dim vbt
    Public RZ As String
    ''' <summary>
    ''' Returns the Identifier value of the first SCSI logical unit under HKLM, as the untyped
    ''' object that GetValue yields.
    ''' </summary>
    Public Function key()
        '获取硬盘序列号

        Dim myHI, mySubLogical As RegistryKey
        myHI = Registry.LocalMachine
        mySubLogical = myHI.OpenSubKey("HARDWARE\DEVICEMAP\Scsi\Scsi Port 0\Scsi Bus 0\Target Id 0\Logical Unit Id 0")
        key = mySubLogical.GetValue("Identifier")
    End Function
    Public Function HBt(ByVal A)
        '保存数组为STRING
        Dim i As Integer
        Dim B As String
        For i = 1 To UBound(A, 2)
            B = B & "{" & i & "}@" & A(1, i)
        Next
        HBt = B
    End Function
    Public Function Zbt(ByVal ZD As String, ByVal ZdC As String) As Integer
        Dim ua As String
        ZD = "@" & ZD
        If ZdC Like "*" & ZD & "*" Then
            ua = Split(Split(Split(ZdC, ZD)(0), "{")(UBound(Split(Split(ZdC, ZD)(0), "{"))), "}")(0)
            Zbt = ua
        Else
            MsgBox("[" & ZD & "]字段不存在！", vbExclamation)
            Exit Function
        End If
    End Function
    Public Function xzDateTime(ByVal A As String)
    End Function
    Public Function FileFolderExists(ByVal strFullPath As String) As Boolean
        '//
        '//判断文件是否存在
        '//
        On Error GoTo Err_Handle
        ' Dir with vbDirectory returns a non-empty name for an existing file or folder; any error
        ' skips to the handler and leaves False.
        If Dir(strFullPath, vbDirectory) <> vbNullString Then FileFolderExists = True
Err_Handle:
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' GetObject with an empty path attaches to an already running Excel instance rather than
    ''' starting one.
    ''' </summary>
    Public Sub CZYXL(ByVal ranges As Object)
        '//
        '//操作员下拉菜单
        '//
        vbt = GetObject(, "Excel.Application")
        vbt = GetObject(, "Excel.Application")
        Dim NR As String, W As String
        Dim d As Integer
        Dim shts As Object
        shts = vbt.ActiveSheet
        NR = "SELECT 操作员  FROM   操作员 order by  操作员,ID "
        ' Stops early when XSQL reports failure; otherwise arr holds the rows read below.
        If XSQL(NR, False, shts.Range("D6")) = False Then Exit Sub
        If TypeName(arr) = "Nothing" Then Exit Sub
        For d = 0 To UBound(arr, 2)
            ' Each name is followed by a comma, so the list keeps a trailing separator.
            W = W & arr(ZSQL("操作员"), d) & ","
        Next
        J()
        With ranges.Validation
            ' Excel's Validation.Add fails if the range already has validation, so the old rule is
            ' removed first.
            .Delete()
            .Add(Type:=Excel.XlDVType.xlValidateList, _
                       AlertStyle:=Excel.XlDVAlertStyle.xlValidAlertStop, _
                      Operator:=Excel.XlFormatConditionOperator.xlBetween, _
                      Formula1:=W)
        End With
        s()
        shts = Nothing
    End Sub
    Public Sub CKYXL(ByVal ranges As Object)
        '//
        '//仓库下拉菜单
        '//
        vbt = GetObject(, "Excel.Application")
        vbt = GetObject(, "Excel.Application")
        Dim NR As String, W As String
        Dim d As Integer
        Dim shts As Object
        shts = vbt.ActiveSheet
        ' Same flow as CZYXL, but it lists warehouse names from 仓库信息.
        NR = "SELECT 仓库名称  FROM   仓库信息 order by  仓库名称,ID "
        If XSQL(NR, False, shts.Range("D6")) = False Then Exit Sub
        If TypeName(arr) = "Nothing" Then Exit Sub
        For d = 0 To UBound(arr, 2)
            W = W & arr(ZSQL("仓库名称"), d) & ","
        Next
        J()
        With ranges.Validation
            .Delete()
            .Add(Type:=Excel.XlDVType.xlValidateList, _
                       AlertStyle:=Excel.XlDVAlertStyle.xlValidAlertStop, _
                      Operator:=Excel.XlFormatConditionOperator.xlBetween, _
                      Formula1:=W)
        End With
        s()
        shts = Nothing
    End Sub
    Public Function Duixian(sheetsname, Shapesname) As Boolean
        vbt = GetObject(, "Excel.Application")
        Dim sht, iters, iti
        sht = vbt.sheets(sheetsname)
        ' Shapes are 1-based; it returns True at the first name match and otherwise falls through
        ' as False.
        For iti = 1 To sht.Shapes.count
            If sht.Shapes(iti).Name = Shapesname Then
                Duixian = True
                Exit Function
            End If
        Next
        sht = Nothing
    End Function
    Public Sub ClearText(ByVal container As Control)
        Dim cntrl As Control

        ' Only direct children are cleared; text boxes inside nested containers keep their text.
        For Each cntrl In container.Controls
            If TypeOf cntrl Is TextBox Then
                cntrl.Text = ""
            End If
        Next cntrl
    End Sub
End Module
'//
