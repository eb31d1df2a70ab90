' Handles a double-click on the active Excel sheet: a click in column 4 of a data row, while the
' sheet is unlocked, opens A_货物信息 through DX for that row, with gzbiao set only during that call.
Partial Public Class A_sh9
    Public Function sheets_BeforeDoubleClick(TargetColumn As Integer, TargetAddress As String, TargetText As String, TargetRow As Integer) As Boolean
        On Error GoTo err1

        vbt = GetObject(, "Excel.Application")
        With vbt.ActiveSheet
            ' Row 9 is the first data row, and the last is two above column B's last filled cell
            ' (End(3) searches upward), so a last filled row of 30 allows 9–28.
            If TargetRow >= 9 And (TargetRow <= .Range("B65300").End(3).Row - 2) Then
                If TargetColumn = 4 Then
                    ' A locked D9 marks read-only mode, so the user is told to switch to editing
                    ' and nothing opens.
                    If .Range("D9").Locked = True Then
                        MsgBox("若要修改单据请点击修改按钮，切换成编辑状态！", MsgBoxStyle.Exclamation)
                        Return True
                    End If
                    gzbiao = True
                    Dim D As New A_货物信息
                    D.DX("入库单", TargetRow, "")
                    gzbiao = False
                    sheets_BeforeDoubleClick = True
                End If
            End If
        End With
        Exit Function
err1:
        SQL_mk.s()
        MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
        ' Clearing gzbiao here keeps it from staying set if DX raised an error.
        gzbiao = False
    End Function

End Class
