' On double-click in column 4 of a data row, opens that row's goods details for the outbound
' document, refusing when D9 is locked; returns True when handled.
Partial Public Class C_sh17

    Function sheets_BeforeDoubleClick(ByVal TargetColumn As Integer, ByVal TargetAddress As String, ByVal TargetText As String, ByVal TargetRow As Integer) As Boolean
        On Error GoTo 1
        vbt = GetObject(, "Excel.Application")
        Dim vbt1 As Object = vbt.ActiveSheet
        ' Data rows run from 9 to two above column B's last filled cell; a last filled B30 gives
        ' rows 9–28.
        If (TargetRow >= 9) And (TargetRow <= vbt1.Range("B65300").End(3).Row - 2) Then
            Select Case TargetColumn

                Case 4
                    If vbt1.Range("D9").Locked = True Then
                        MsgBox("若要修改单据请点击修改按钮，切换成编辑状态！", MsgBoxStyle.Exclamation)
                        sheets_BeforeDoubleClick = True
                        Exit Function
                    End If
                    ' gzbiao is True only during DX; the error path clears it too.
                    gzbiao = True
                    Dim 货物信息 As New A_货物信息
                    货物信息.DX("出库单", TargetRow, "")
                    gzbiao = False
                    sheets_BeforeDoubleClick = True
            End Select
        End If
        vbt1 = Nothing
Exit Function
1:   SQL_mk.s()
 MsgBox(" 系统错误 " & Err.Number & " ： " & Err.Description, MsgBoxStyle.Exclamation)
gzbiao = False
    End Function
End Class
