''' <summary>
''' Lists 出库类别 when the active Excel sheet is named Sheet17, otherwise 入库类别, and returns only the
''' chosen 类别名称.
''' </summary>
Public Class A_出入类别
    Inherits A_选择
    Public Sub New()
        Dim LB As String = IIf(GetObject(, "Excel.Application").ActiveSheet.Name = "Sheet17", "出库类别", "入库类别")
        Text = LB
        SQL = " SELECT  ID, 类别名称  FROM   " & LB & "  where ID>0 "
        CX = {"类别名称"}
        JG = {"类别名称"}
    End Sub

    Public Function DX()
        Return New A_出入类别().Xuan()
    End Function
End Class
