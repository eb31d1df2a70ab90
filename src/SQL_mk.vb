Imports ADODB
Module SQL_mk
    Public mdbFile As String
    ''' <summary>
    ''' Shared connection used by XSQL and SSQL. Each call opens it and closes it again, so it is
    ''' never left open between calls; Journal declares its own local connection instead.
    ''' </summary>
    Public cn As New ADODB.Connection
    ''' <summary>
    ''' Holds the last recordset produced by XSQL or SSQL.
    ''' </summary>
    Public rs As New ADODB.Recordset
    Public username
    Public password
    Public ZdC As String, arr As Object, brr As Object, count As Integer '   数据库字段全称
    ''' <summary>
    ''' Late-bound Excel Application, fetched again with GetObject by every routine that uses it.
    ''' </summary>
    Private vbt

    ''' <summary>
    ''' Chooses the backend for QRf, strCn and BiaoHao; it returns the constant "access", so only
    ''' the access branches run.
    ''' </summary>
    Function SJK()
        Return "access"
    End Function

    ''' <summary>
    ''' Returns the date-literal delimiter ("日期") or the current-time SQL expression ("系统时间") for
    ''' the active backend; any other argument leaves the result unset.
    ''' </summary>
    Function QRf(A As String) As String   '判断引用日期还是系统时间 字段
        If SJK() = "access" Then
            Select Case A
                Case "日期"
                    QRf = "#"
                Case "系统时间"
                    QRf = ("now()")
            End Select
        End If
        If SJK() = "SQL2008" Then
            Select Case A
                Case "日期"
                    QRf = ("'")
                Case "系统时间"
                    QRf = ("getDate()")
            End Select
        End If
        If SJK() = "SQLite3" Then
            Select Case A
                Case "日期"
                    QRf = ("'")
                Case "系统时间"
                    QRf = ("datetime('now','localtime')")
            End Select
        End If
    End Function

    ''' <summary>
    ''' Builds the connection string from the folder of the running workbook plus "\Data\". Errors
    ''' are suppressed, so a failure here only shows up when cn.Open runs.
    ''' </summary>
    Function strCn()    'SQL2008
        On Error Resume Next
        Dim sPath As String
        ' An empty first argument attaches to an already running Excel instance rather than
        ' starting one.
        vbt = GetObject(, "Excel.Application")
        sPath = vbt.ThisWorkbook.Path
        Select Case SJK()
            Case "SQLite3"
                strCn = "Driver={SQLite3 ODBC Driver};Database=" & sPath & "\Data\data.db"
            Case "access"
                ' Version is text such as "16.0"; multiplying by 1 makes it numeric, so 16 picks
                ' the ACE provider and 11 picks Jet 4.0.
                Select Case vbt.Version * 1
                    Case Is <= 11
                        strCn = "Provider=Microsoft.Jet.Oledb.4.0;Data Source=" & sPath & "\Data\data.mdb;Jet OLEDB:Database Password=<database-password>"
                    Case Is >= 12
                        strCn = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & sPath & "\Data\data.mdb;Jet OLEDB:Database Password=<database-password>"
                End Select
            Case "SQL2008"
                ' Only dataBrr is typed String; server, user and pass are Object.
                Dim server, user, pass, dataBrr As String

                server = "localhost"
                user = "sa"
                pass = "<password>"
                dataBrr = "EXCEL_SQL"
                strCn = "Provider=SQLOLEDB.1;Initial Catalog=" & server & ";Integrated Security=SSPI;Data Source=" & dataBrr & ""
        End Select
    End Function

    ''' <summary>
    ''' Scans sheet3 from row 3 to the last used row of column A. It selects the sheet named in
    ''' column A of the first row whose column B equals A, and does nothing if no row matches.
    ''' </summary>
    Sub DKsheet(A As String)
        vbt = GetObject(, "Excel.Application")
        Dim i As Long
        With vbt.Sheets("sheet3")
            ' End(3) moves up from row 65300 to the last non-empty cell in column A.
            For i = 3 To .Range("A65300").End(3).Row
                If .Cells(i, "B").Value = A Then
                    vbt.Sheets(CStr(.Cells(i, "A").Value)).Select()
                    Exit For
                End If
            Next
        End With
    End Sub

    '获取工作表名称
    Function sheetname(A As String)
        ' Reverse of DKsheet: returns column B of the first sheet3 row whose column A matches A.
        ' Both sides are trimmed and uppercased, so " abc" matches "ABC". No match leaves the
        ' result unset.
        vbt = GetObject(, "Excel.Application")
        Dim i As Long
        With vbt.Sheets("sheet3")
            For i = 3 To .Range("A65300").End(3).Row
                If UCase(LTrim(RTrim(.Cells(i, "A").Value))) = UCase(LTrim(RTrim(A))) Then
                    sheetname = .Cells(i, "B").Value
                    Exit For
                End If
            Next
        End With
    End Function

    ''' <summary>
    ''' Opens cn, runs SQL and refreshes the shared brr, ZdC, arr and count. When s is True it also
    ''' copies the rows into the Excel range DX. Returns True on success; on any error it closes cn,
    ''' shows a message and returns False.
    ''' </summary>
    Function XSQL(SQL As String, s As Boolean, DX As Object) As Object
        Dim i As Integer
        XSQL = False
        ZdC = ""
        On Error GoTo ErrorHandler
        cn.Open(strCn)
        rs = cn.Execute(SQL)
        ' brr has a single row with one slot per field.
        ReDim brr(0, rs.Fields.Count - 1)
        For i = 0 To rs.Fields.Count - 1
            brr(0, i) = rs.Fields(i).Name
            ZdC = ZdC & "{" & i & "}@" & rs.Fields(i).Name & "@"
        Next
        ' An empty result has BOF set, so arr becomes Nothing and count 0; callers test
        ' TypeName(arr) for this.
        If Not rs.BOF Then
            ' GetRows returns (field, row), so the row count is the upper bound of dimension 2
            ' plus 1: three rows give 2 + 1 = 3. GetRows leaves the cursor at the end, which is
            ' why MoveFirst must precede CopyFromRecordset.
            arr = rs.GetRows()
            count = UBound(arr, 2) + 1
            If s = True Then
                rs.MoveFirst()
                DX.CopyFromRecordset(rs)
            End If
        Else
            arr = Nothing
            count = 0
        End If
        cn.Close()
        XSQL = True
        Exit Function
        '如果连接数据库出现错误，则弹出错误代码和错误描述。
ErrorHandler:
        ' Closing here lets the next cn.Open succeed on the shared connection.
        If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()
        ' This one error code gets the "connection lost" text; every other error shows its number
        ' and description.
        If Err.Number = -2147467259 Then
            MsgBox(" 与数据库失去链接！无法获取数据", MsgBoxStyle.Exclamation)
        Else
            MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
        End If
    End Function

    ''' <summary>
    ''' Runs a statement without reading rows, using the same open/close and error handling as XSQL.
    ''' Returns True once Execute succeeds.
    ''' </summary>
    Function SSQL(SQL As String) As Object     '执行的SQL语句
        SSQL = False
        On Error GoTo ErrorHandler
        cn.Open(strCn)
        rs = cn.Execute(SQL)
        SSQL = True
        cn.Close()
        Exit Function
        '如果连接数据库出现错误，则弹出错误代码和错误描述。
ErrorHandler:
        If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()
        If Err.Number = -2147467259 Then
            MsgBox(" 与数据库失去链接！无法获取数据", MsgBoxStyle.Exclamation)
        Else
            MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
        End If
    End Function

    ''' <summary>
    ''' Returns the column index of field ZD in the last XSQL result. Wrapping the name in @ keeps
    ''' "名" from matching inside "名称". An unknown field shows a message and returns 0.
    ''' </summary>
    Function ZSQL(ZD As String) As Integer
        ZD = "@" & ZD & "@"
        If ZdC Like "*" & ZD & "*" Then
            ' Example: with ZdC "{0}@编号@{1}@名称@" and ZD "@名称@", the text before the match is
            ' "{0}@编号@{1}". Its last "{" piece is "1}", and cutting at "}" gives 1.
            ZSQL = Split(Split(Split(ZdC, ZD)(0), "{")(UBound(Split(Split(ZdC, ZD)(0), "{"))), "}")(0)   '字段 取 列号 第几列
        Else
            MsgBox("[" & ZD & "]字段不存在！", MsgBoxStyle.Exclamation)
        End If
    End Function

    'SQL分解语句
    'Str为  内容   内容case为xinzeng   xingeng  结果Sstr 
    '表名称Tablle  
    '字段名称Fieldgs   
    '内容狠陪Neirong    
    Function SQL_CHISHENGLONG(A As String, b As String, c As String) As Object   '字段 、内容 、执行的SQL语句
        ' b is a run of segments "字段{T值}|". T is W (text), S (number), D (date) or X (raw
        ' expression). A "插入" gives an INSERT; A "更新" gives an UPDATE ending at the SET list, so
        ' any condition must be appended by the caller. Any other A returns "".
        Dim Zdgs As String     '字段名称Fieldgs   
        Dim Fee      '内容狠陪Neirong  
        Dim chi As String      '内容狠陪Neirong  
        SQL_CHISHENGLONG = ""   '结果Sstr 
        Dim i As Integer, FE As Object, Sj As String
        ' The trailing "}|" leaves an empty last piece that the loop skips: "a{W1}|b{S2}|" splits
        ' into three pieces, and i runs 0 to 1.
        For i = 0 To UBound(Split(b, "}|")) - 1
            FE = Split(Split(b, "}|")(i), "{")(0)
            Fee = ""
            '内容狠陪Neirong    
            If Split(b, "}|")(i) Like "*{W*" Then
                ' Single quotes are doubled and the value is quoted, so O'Neil becomes 'O''Neil'.
                Fee = "'" & Replace(Split(Split(b, "}|")(i), "{W")(1), "'", "''") & "'"
            ElseIf Split(b, "}|")(i) Like "*{S*" Then
                ' A non-numeric S value returns "Error", which callers must check before
                ' executing.
                If Not IsNumeric(Split(Split(b, "}|")(i), "{S")(1)) Then
                    MsgBox("请检查！" & Split(Split(b, "}|")(i), "{S")(0) & "内容中存在非数字格式", MsgBoxStyle.Exclamation)
                    SQL_CHISHENGLONG = "Error"
                    Exit Function
                End If
                Fee = Split(Split(b, "}|")(i), "{S")(1)
            ElseIf Split(b, "}|")(i) Like "*{D*" Then
                ' A blank D value becomes an unquoted NULL. Otherwise the value must pass IsDate
                ' and is wrapped in single quotes, not the QRf delimiter.
                If Len(LTrim(RTrim(Split(Split(b, "}|")(i), "{D")(1)))) = 0 Then
                    Fee = "NUll"
                Else
                    If Not IsDate(Split(Split(b, "}|")(i), "{D")(1)) Then
                        MsgBox("请检查！" & Split(Split(b, "}|")(i), "{D")(0) & "内容中存在非日期格式", MsgBoxStyle.Exclamation)
                        SQL_CHISHENGLONG = "Error"
                        Exit Function
                    End If
                    Fee = "'" & Split(Split(b, "}|")(i), "{D")(1) & "'"
                End If
            ElseIf Split(b, "}|")(i) Like "*{X*" Then
                ' An X value is inserted verbatim, so expressions such as now() stay unquoted.
                If Len(LTrim(RTrim(Split(Split(b, "}|")(i), "{X")(1)))) = 0 Then
                    Fee = "NUll"
                Else
                    Fee = Split(Split(b, "}|")(i), "{X")(1)
                End If
            Else
                ' A segment with no recognised tag ends the function with the initial "" result.
                Exit Function
            End If
            Zdgs = Zdgs & FE & ","
            chi = chi & Fee & ","
            Sj = Sj & FE & "=" & Fee & ","
        Next

        ' Drops the trailing comma. With no segments at all, Left receives length -1 and raises an
        ' error.
        Zdgs = Left(Zdgs, Len(Zdgs) - 1)
        chi = Left(chi, Len(chi) - 1)
        Sj = Left(Sj, Len(Sj) - 1)
        Select Case A
            Case "插入"
                SQL_CHISHENGLONG = "INSERT INTO " & c & " ( " & Zdgs & ")VALUES (" & chi & ")"
            Case "更新"
                SQL_CHISHENGLONG = "update " & c & " SET " & Sj
        End Select
    End Function

    ''' <summary>
    ''' Turns a column number into letters: 28 gives address "AB60000", and removing "60000" leaves
    ''' "AB".
    ''' </summary>
    Function CNtoW(Num As Long) As String
        vbt = GetObject(, "Excel.Application")
        CNtoW = Replace(vbt.Cells(60000, Num).Address(False, False), "60000", "")
    End Function


    ''' <summary>
    ''' Unprotects the active sheet and clears AutoFilter. s below re-protects it while still
    ''' allowing formatting and filtering.
    ''' </summary>
    Sub J()
        vbt = GetObject(, "Excel.Application")
        vbt.ActiveSheet.Unprotect("*")
        vbt.ActiveSheet.AutoFilterMode = False
    End Sub
    Sub s()
        vbt = GetObject(, "Excel.Application")
        vbt.ActiveSheet.Protect(password:="*", DrawingObjects:=True, Contents:=True, Scenarios:=False _
        , AllowFormattingColumns:=True, AllowFormattingRows:=True, AllowFiltering:=True)
    End Sub
    ''' <summary>
    ''' Same unprotect as J, but for the sheet object passed in.
    ''' </summary>
    Sub J2(A)
        With A
            .Unprotect("*")
        End With
    End Sub
    ''' <summary>
    ''' Same protection settings as s, applied to the sheet object passed in.
    ''' </summary>
    Sub s2(A)
        With A
            .Protect(password:="*", DrawingObjects:=True, Contents:=True, Scenarios:=False _
            , AllowFormattingColumns:=True, AllowFormattingRows:=True, AllowFiltering:=True)
        End With

    End Sub
    '导出EXCEL
    Function DaoCexcel(DCSQL, NName)
        ' An empty query means nothing has been listed yet, so the export stops before any dialog
        ' opens.
        If DCSQL = "" Then
            MsgBox("请重新刷新或者查询再导出！", MsgBoxStyle.Exclamation)
            Exit Function
        End If
        '点击导出后 导出 SQL获取的内容
        '选择文件目录
        '新建sheet  表名称为当前页面标题名称
        vbt = GetObject(, "Excel.Application")
        Dim FileDialog
        Dim Path As String, SS As String, KJ As String
        Dim i As Long
        ' Type 4 is the folder picker.
        FileDialog = vbt.FileDialog(4)  '打开文件夹选择框，可选择单个文件夹
        With FileDialog
            If .Show = -1 Then  '文件选择框弹出后，点确定的返回值为-1,当为0时,点了取消
                '将文件路径放入变量Path，选择一个文件路径时，
                Dim XLAppWB
                ' The workbook is created only after a folder is chosen, and it is closed unsaved
                ' if the query fails.
                XLAppWB = vbt.Workbooks.Add

                Path = .SelectedItems(1)
                With XLAppWB
                    .Sheets(1).Name = NName

                    With .Sheets(1)
                        ' Rows land from A3: row 1 holds the title and row 2 the headers.
                        If XSQL(DCSQL, True, .Range("A3")) = False Then
                            MsgBox("与数据库请求失败,请重新操作一次！", MsgBoxStyle.Exclamation)
                            XLAppWB.Close(False)
                            Exit Function
                        End If
                        '数据库导出
                        For i = 0 To UBound(brr, 2)
                            .Cells(2, i + 1) = brr(0, i)   '标题数组
                        Next
                        ' SS is the last data column letter, so five fields give "E".
                        SS = CNtoW(UBound(brr, 2) + 1)
                        .Range("B1:" & SS & "1").Merge()    '标题
                        .Range("B1").Value = NName    '标题
                        .Range("B1").Font.Size = 22    '标题
                        .Range("B1:" & SS & "2").Font.Bold = True    '标题字体加粗
                        vbt.ActiveWindow.DisplayGridlines = False      '取消网格线
                        ' The data ends at row count + 2; for example, 10 rows fill rows 3 to 12.
                        .Range("A1:" & SS & (count + 2)).HorizontalAlignment = 3       '居中
                        .Range("B2:" & SS & (count + 2)).Borders.LineStyle = 1   '加边框
                        .Range("B2:" & SS & (count + 2)).Columns.AutoFit() '设置行列宽度为自动
                        .Cells.RowHeight = 18     '行高
                        .Rows(1).RowHeight = 30     '行高
                    End With
                    ' A timestamp to the second prefixes the name, so repeated exports to one
                    ' folder do not collide.
                    KJ = Path & "\" & Format(Now(), "yyyyMMddHHmmss") & NName & ".xlsx"
                    .SaveAs(KJ)
                    .Close(False)
                End With
                MsgBox(KJ & "导出成功！", MsgBoxStyle.Information)
            End If
        End With
    End Function

    '获取单号
    '1  传入 当前列表类型名
    Function BiaoHao(LB As String, D As String)
        ' Produces a number "前缀.yyyyMMdd-NNN" for document type LB on date D, using the 流水号 table.
        ' An existing row is incremented and a missing one is inserted with 1.
        Dim sql, date_ As String
        If D <> "" Then
            ' With access this appends " and 日期=#D#".
            date_ = " and  日期=" & QRf("日期") & D & QRf("日期")
        End If
        Dim qianzhui As String
        ' BiaoHao_qz runs XSQL, which overwrites arr and ZdC, so it must run before the 流水号 query
        ' below.
        qianzhui = BiaoHao_qz(LB)
        Dim riqi As String
        riqi = Format(CDate(D), "yyyyMMdd")
        sql = "SELECT * FROM  流水号  where  类型='" & Replace(LB, "'", "''") & "' " & date_
        If XSQL(sql, False, Nothing) = False Then
            BiaoHao = "Error"
            Exit Function
        End If
        sql = ""
        If TypeName(arr) <> "Nothing" Then
            sql = sql & " update  流水号  SET "
            sql = sql & " 流水号=流水号+1"
            sql = sql & " where   类型='" & Replace(LB, "'", "''") & "'" & date_
            ' The current counter plus one, padded to three digits: a counter of 7 gives "008".
            BiaoHao = qianzhui & "." & riqi & "-" & Format(arr(ZSQL("流水号"), 0) + 1, "000")
            Dim sslsh As Integer
            sslsh = arr(ZSQL("流水号"), 0) + 1
            ' Above 5 numbers for the same key, on any backend but SQL2008, YZM_mk.YZMJC must
            ' return True for sheet3 C2; otherwise "Error" is returned and the counter is not
            ' updated.
            If sslsh > 5 And SJK() <> "SQL2008" Then
                If YZM_mk.YZMJC(vbt.Sheets("sheet3").range("C2").Value) = False Then
                    MsgBox("未获取正版授权一天开单数不能超过5单，仅供学习、演示。请联系作者获取正版软件 QQ10000000", MsgBoxStyle.Exclamation)
                    BiaoHao = "Error"
                    Exit Function
                End If
            End If
        Else
            sql = ""
            sql = sql & " INSERT INTO 流水号 ( 日期,类型,流水号) VALUES ("
            ' D is quoted with single quotes here rather than the QRf delimiter.
            sql = sql & "'" & D & "',"
            sql = sql & "'" & Replace(LB, "'", "''") & "',"
            sql = sql & CStr(1) & ")"
            BiaoHao = qianzhui & "." & riqi & "-" & Format(1, "000")
        End If
        ' Executes either the UPDATE or the INSERT built above; a failure replaces the number with
        ' "Error".
        If SSQL(sql) = False Then
            BiaoHao = "Error"
            Exit Function
        End If
    End Function

    '获取前缀 qianzhui
    Function BiaoHao_qz(A As String)
        ' Returns 前缀 from the first 单据前缀 row for A. A missing row or a failed query leaves the
        ' result unset. It also replaces the shared arr, ZdC and count.
        Dim SQL As String
        SQL = "SELECT * FROM  单据前缀  where  单据名称='" & Replace(A, "'", "''") & "' "
        If XSQL(SQL, False, Nothing) = False Then
            Exit Function
        End If
        SQL = ""
        If TypeName(arr) <> "Nothing" Then
            BiaoHao_qz = arr(ZSQL("前缀"), 0)
        End If
    End Function

    ''' <summary>
    ''' Writes one 系统日志 row for the operator in sheet3 C1. With no operator it activates sheet1 and
    ''' logs nothing. It uses its own local connection inside a transaction.
    ''' </summary>
    Sub Journal(A As String)   '日志
        vbt = GetObject(, "Excel.Application")
        If vbt.Sheets("Sheet3").Range("C1").Value = "" Then
            vbt.Sheets("sheet1").Activate()
            Exit Sub
        End If
        On Error GoTo ErrorHandler  '启用错误
        Dim cn As New ADODB.Connection
        Dim SQL, DZ As String
        If cn.State = ADODB.ObjectStateEnum.adStateClosed Then
            cn.Open(strCn)
        End If
        cn.BeginTrans()  '开始事物
        DZ = "操作员{W" & vbt.Sheets("Sheet3").Range("C1").Value & "}|"
        DZ = DZ & "日志内容{W" & A & "}|"
        ' The X tag keeps the time expression unquoted, while the W fields above have their quotes
        ' escaped.
        DZ = DZ & "操作时间{X" & QRf("系统时间") & "}|"
        SQL = SQL_CHISHENGLONG("插入", DZ, "系统日志")
        cn.Execute(SQL)
' The success path also falls through here, so commit happens only when both ADO and VB report no
' error.
ErrorHandler:   '错误捕捉

        If cn.Errors.Count = 0 And Err.Number = 0 Then
            cn.CommitTrans()
            cn.Close()
        Else
            If cn.State = ObjectStateEnum.adStateOpen Then cn.RollbackTrans()   '执行失败 事物 返回
            If cn.State = ObjectStateEnum.adStateOpen Then cn.Close()
            If Err.Number = -2147467259 Then
                MsgBox(" 与数据库失去链接！无法获取数据", MsgBoxStyle.Exclamation)
            Else
                MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
            End If
        End If
    End Sub
    ''' <summary>
    ''' "保存" is checked as "修改". Anniu is used as a column name that must hold '√' for this operator
    ''' and page. Rows found, or operator "admin", give True; a failed query returns False.
    ''' </summary>
    Function QuanXian(MKname As String, Anniu As String) As Boolean
        If Anniu = "保存" Then Anniu = "修改"
        vbt = GetObject(, "Excel.Application")
        Dim sql As String
        sql = " SELECT * FROM  权限设置  where 操作员='" & Replace(vbt.Sheets("Sheet3").Range("C1").Value, "'", "''") & "' and 页面名称='" & Replace(MKname, "'", "''") & "' and " & Anniu & "='√'"
        If XSQL(sql, False, vbt.Sheets("Sheet3").Range("C1").Value) = False Then
            Exit Function
        End If

        If count > 0 Or vbt.Sheets("Sheet3").Range("C1").Value = "admin" Then
            QuanXian = True
        Else
            QuanXian = False
        End If
    End Function

    '带参数执行SQL (v 依次对应 ?)
    Function ML(ByVal cn As ADODB.Connection, ByVal SQL As String, ByVal ParamArray v() As Object)
        ' Binds each value in v, in order, to a ? placeholder as input text of size 255. The
        ' caller supplies and opens cn, and the command's result is returned.
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = SQL
        For Each p In v
            cmd.Parameters.Append(cmd.CreateParameter("p", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, p))
        Next
        Return cmd.Execute()
    End Function
End Module
