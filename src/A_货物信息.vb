''' <summary>
''' Lists goods, with GX filtering on 条码 or 货物编号. When an item is picked, DX has the 入库单 or 出库单
''' sheet class fill row b from the chosen 货物编号.
''' </summary>
Public Class A_货物信息
    Inherits A_选择
    Public Sub New()
        Text = "货物信息"
        SQL = " SELECT  货物编号,货物名称,规格型号,单位,条码,货物分类  FROM   货物信息  where ID>0 "
        GX = {"条码", "货物编号"}
        CX = {"货物编号", "货物名称", "条码"}
        JG = {"货物编号"}
    End Sub

    '页面 A 入库单/出库单, 从第 b 行带入所选货物; c 为过滤 (条码或货物编号)
    Public Function DX(ByVal A As String, ByVal b As Integer, ByVal c As String)
        Dim mk = New A_货物信息
        mk.GL = c
        ' shDx holds the chosen 货物编号; it is empty when the window was closed without a pick.
        If mk.Xuan() <> "" Then
            Select Case A
                Case "入库单"
                    Dim K As New A_sh9
                    K.xuanru(ZDY_mk.shDx, b, "货物编号")
                Case "出库单"
                    Dim K As New C_sh17
                    K.xuanru(ZDY_mk.shDx, b, "货物编号")
            End Select
        End If
        Return ZDY_mk.shDx
    End Function
End Class
