' Drives an already-running Excel instance through a COM class: CZ dispatches a command string,
' and the login command checks the credential cells on the active sheet, queries the operator
' table, stores and logs the operator, then moves to sheet2. CHUSHIHUA prepares the workbook at
' start-up. Both methods fetch Excel through GetObject, so Excel must already be open.
Imports Microsoft.Office.Interop

<ComClass(A_sh1.ClassId, A_sh1.InterfaceId, A_sh1.EventsId)>
Public Class A_sh1
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "1daaf92f-47f8-40cc-9d32-e6e12016440a"
    Public Const InterfaceId As String = "1f1e877c-8ef5-4ecc-92fe-80788fced930"
    Public Const EventsId As String = "74274d05-2c0d-4c9a-919b-727b9a429d9e"
#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub New()
        MyBase.New()
    End Sub

    Dim vbt As Excel.Application
    Public Sub CZ(A As String)

        Select Case A

            ' Only this exact string triggers login; any other command does nothing.
            Case "<%登录%>"

                Call DenLu()

        End Select

    End Sub

    Sub DenLu()
        Dim SQL$
        On Error GoTo ErrInfo
        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            ' Trimming both sides means a username of only spaces counts as empty.
            If Len(LTrim(RTrim(.Range("I9").Value))) = 0 Then
                MsgBox("用户名不能为空！", vbExclamation)
                Exit Sub
            End If
            If Len(LTrim(RTrim(.Range("I11").Value))) = 0 Then
                MsgBox("密码不能为空！", vbExclamation)
                Exit Sub
            End If

            SQL &= " SELECT ID,操作员  FROM  操作员"
            ' Doubling single quotes keeps a name such as O'Neil inside the SQL literal.
            SQL &= "  where  操作员='" & Replace(LTrim(RTrim(.Range("I9").Value)), "'", "''") & "'"
            ' The typed password is encrypted before comparison, so the stored passwords are
            ' matched in encrypted form.
            SQL &= "  and 密码='" & Replace(LTrim(RTrim(AES_MIM.EncriptStr(.Range("I11").Value, 10))), "'", "''") & "'"
            If XSQL(SQL, False, Nothing) = False Then Exit Sub
            If count = 0 Then
                MsgBox("登录失败！请检查账号是否正确", vbExclamation)
                Exit Sub
            End If
            If TypeName(arr) = "Nothing" Then Exit Sub
            Dim jcz$ = "登录系统"
            ' Sheet3!C1 holds the current operator; CHUSHIHUA blanks it again.
            vbt.Sheets("sheet3").Range("C1").Value = CStr(.Range("I9").Value)
            Call Journal(jcz)
            Call J()
            .Range("i11").Value = ""
            Call s()
            vbt.Sheets("sheet2").Select
            Call J()
            vbt.Sheets("sheet2").Range("B1").Value = "当前操作员：" & .Range("I9").Value
            Call s()

        End With
Exit Sub
ErrInfo:
        MsgBox(" 系统错误 " & Err().Number & " ： " & Err().Description, vbExclamation)

    End Sub

    Sub CHUSHIHUA()
        ' Any failing step is skipped silently and the remaining steps still run.
        On Error Resume Next
        vbt = GetObject(, "Excel.Application")
        CType(vbt, Object).DisplayWorkbookTabs = False
        vbt.StatusBar = If(YZM_mk.YZMJC(vbt.Sheets("sheet3").range("C2").Value), "已授权正式版", "未授权试用版")
        vbt.Sheets("sheet3").Range("C1").Value = ""
        Dim i As Integer, j As Integer, m$, ai
        For i = 1 To vbt.Sheets.count
            With vbt.Sheets(i)
                For j = 1 To .Shapes.count
                    ai = .CodeName & ".An"
                    m = .Shapes(j).Name
                    ' A shape named, for example, "<%登录%>" gets OnAction "CodeName.An" of its own
                    ' sheet.
                    If .Shapes(j).Name Like "*<%*" And .Shapes(j).Name Like "*%>*" Then .Shapes(j).OnAction = ai
                Next j
            End With
        Next i
        vbt.Sheets("Sheet3").Range("C1").Value = ""
        vbt.Sheets("Sheet1").Select
    End Sub

End Class
