' Takes a scanned barcode or item number and writes the matching item into a worksheet of the
' already running Excel instance. DX must be called first, because it sets the sheet name that TM
' opens. TM looks the input up in 货物信息 through XSQL. With one hit it adds one to the quantity of a
' row already holding that item, or otherwise appends a new row via A_sh9 or C_sh17. With several
' hits it hands the input to A_货物信息.
Imports ADODB
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports System.Math
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.FileIO.FileSystem  '导入检查文件是否存在的命名空间

Public Class A_扫码窗口
    Dim GZB As String
    ''' <summary>
    ''' Stores the sheet name used by TM; only "Sheet9" and "Sheet17" lead to a row being added or a
    ''' picker being opened.
    ''' </summary>
    Function DX(A As String)
        On Error Resume Next
        GZB = A
    End Function
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
    Private Sub TextBox1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            With TextBox1
                .Focus()
                .SelectionStart = 0
                ' Selecting the whole text lets the next scan replace it.
                .SelectionLength = Len(.Text)
                TM(.Text)
            End With
        End If
    End Sub
    Sub TM(ByVal A As String)
        Dim i, ROW As Integer, off As Boolean
        Dim myAPP As Microsoft.Office.Interop.Excel.Application = GetObject(, "Excel.Application")
        off = False
        Dim sheet = myAPP.Sheets(GZB)
        ' Doubling single quotes keeps the input inside the literal; either column matching as a
        ' substring is enough.
        Dim SQL As String = " SELECT ID,货物编号,条码 FROM 货物信息 where 条码 like '%" & Replace(A, "'", "''") & "%' or 货物编号 like '%" & Replace(A, "'", "''") & "%'"
        If XSQL(SQL, False, Nothing) = False Then Exit Sub
        If TypeName(arr) = "Nothing" Then
            MsgBox("该条形码或编号不存在！", MsgBoxStyle.Exclamation, )
        Else
            ' Goes up from the last filled B cell minus two rows in column E; the row below that
            ' hit is where a new item is written.
            ROW = sheet.range("E" & sheet.Range("B65300").End(3).Row - 2).end(3).row + 1
            Dim H As String = arr(ZSQL("货物编号"), 0)
            If count = 1 Then
                ' Checks rows 9 through two above the last used B row; column D must equal the
                ' input, or column L must contain it ignoring case.
                For i = 9 To sheet.Range("B65300").End(3).Row - 2
                    If sheet.cells(i, "D").Value = A Or UCase(sheet.cells(i, "L").Value) Like "*" & UCase(A) & "*" Then
                        J()
                        sheet.cells(i, "I").Value = Val(sheet.cells(i, "I").Value) + 1
                        ' For example, I = 3 and H = 2.5 give 7.50 in J.
                        sheet.Cells(i, "J").Value = Format(Val(sheet.Cells(i, "I").Value) * Val(sheet.Cells(i, "H").Value), "0.00")
                        s()
                        off = True
                        Exit For
                    End If
                Next
                If off = False Then
                    Select Case GZB
                        Case = "Sheet9"
                            Dim S_sh9 As New A_sh9
                            S_sh9.xuanru(H, ROW, "货物编号")
                            S_sh9.XH()
                        Case = "Sheet17"
                            Dim S_sh17 As New C_sh17
                            S_sh17.xuanru(H, ROW, "货物编号")
                            S_sh17.XH()
                    End Select
                End If
            Else
                If count > 1 Then
                    Dim SC As New A_货物信息
                    Select Case GZB
                        Case = "Sheet9"
                            SC.DX("入库单", ROW, A)
                        Case = "Sheet17"
                            SC.DX("出库单", ROW, A)
                    End Select
                End If
            End If
            Me.TextBox1.Clear()
            sheet = Nothing
        End If
    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        TM(Me.TextBox1.Text)
    End Sub
End Class
