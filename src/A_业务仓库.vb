''' <summary>
''' Configures the shared selection window to list warehouses with ID above 0 and to return
''' "ID|仓库名称".
''' </summary>
Public Class A_业务仓库
    Inherits A_选择
    Public Sub New()
        Text = "业务仓库"
        SQL = " SELECT  ID, 仓库名称  FROM   仓库信息  where ID>0 "
        CX = {"仓库名称"}
        JG = {"ID", "仓库名称"}
    End Sub

    Public Function DX()
        Return New A_业务仓库().Xuan()
    End Function
End Class
