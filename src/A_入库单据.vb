''' <summary>
''' Lists 入库 documents from 入库明细, one row per distinct header combination, newest number first. The
''' search matches 单据编号 or 往来单位, and the window returns 单据编号.
''' </summary>
Public Class A_入库单据
    Inherits A_选择
    Public Sub New()
        Me.New("入库")
    End Sub
    Protected Sub New(LX As String) '入库/出库 (A_出库单据)
        Dim Sssr As String = " 单据编号, 单据日期, 往来单位, " & LX & "类别, " & LX & "仓库, 经手人, 单据状态 "
        Text = LX & "单据"
        SQL = " SELECT " & Sssr & " FROM   " & LX & "明细  where 单据编号 is not null "
        HZ = " group by " & Sssr & " order by 单据编号 desc "
        CX = {"单据编号", "往来单位"}
        JG = {"单据编号"}
    End Sub

    Public Function DX()
        ' Creating Me.GetType() lets an A_出库单据 instance list 出库 documents.
        Return CType(Activator.CreateInstance(Me.GetType()), A_入库单据).Xuan()
    End Function
End Class
