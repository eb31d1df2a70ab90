Public Class A_出库单据
    Inherits A_入库单据
    Public Sub New()
        MyBase.New()
        LX = "出库"
        Text = "出库单据"
    End Sub
End Class
