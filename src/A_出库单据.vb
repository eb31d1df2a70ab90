''' <summary>
''' The same document list as its base, built for 出库 and 出库明细.
''' </summary>
Public Class A_出库单据
    Inherits A_入库单据
    Public Sub New()
        MyBase.New("出库")
    End Sub
End Class
