' Fills rows of the active Excel sheet with goods records looked up by goods number or barcode,
' starting at a given row. Excel events are off while cells are written and back on at every exit.
Imports Microsoft.Office.Interop.Excel
Imports ADODB
Partial Public Class A_sh9
    '---06-06---窗体值带入库存查询
    Public Sub xuanru(ByVal ID As String, ByVal Shhs As Integer, ByVal lX As String)
        vbt = GetObject(, "Excel.Application")
        vbt.EnableEvents = False
        '-----2011-12-24---选择值入宏   
        Dim sql As String
        Dim I As Long
        Dim k As Long
        Dim Ky As Object
        KY = vbt.ActiveSheet
        ' Only rows from 9 to two above the last filled B row are accepted; with the last B value
        ' on row 30, rows 9 to 28 qualify.
        If Shhs >= 9 And Shhs <= KY.Range("B65300").End(3).Row - 2 Then
            ' Doubling single quotes keeps ID inside the SQL string literal.
            If lX = "货物编号" Then sql = " SELECT  *     FROM   货物信息  where 货物编号='" & Replace(ID, "'", "''") & "'"
            ' A barcode substring can match several goods, and each match fills the next row.
            If lX = "条码" Then sql = " SELECT  *     FROM   货物信息  where 条码 like '%" & Replace(ID, "'", "''") & "%'"

            If XSQL(sql, False, Nothing) = False Then vbt.EnableEvents = True : Exit Sub
            If TypeName(arr) = "Nothing" Then vbt.EnableEvents = True : Exit Sub
            J()
            ' The second dimension of arr runs over records.
            For I = 0 To UBound(arr, 2)
                ' Reaching the last allowed row inserts one below, so another match still fits.
                If Shhs = KY.Range("B65300").End(3).Row - 2 Then KY.Rows(Shhs + 1).Insert() '----如果当前在最后一行，则自动插入一行。
                '----插入值------
                '-------开始带入数据-------
                KY.Cells(Shhs, ("D")).Value = arr(ZSQL("货物编号"), I)
                KY.Cells(Shhs, ("E")).Value = arr(ZSQL("货物名称"), I)
                KY.Cells(Shhs, ("F")).Value = arr(ZSQL("规格型号"), I)
                KY.Cells(Shhs, ("G")).Value = arr(ZSQL("单位"), I)
                KY.Cells(Shhs, ("K")).Value = arr(ZSQL("货物分类"), I)
                KY.Cells(Shhs, "L") = arr(ZSQL("条码"), I)
                KY.Cells(Shhs, "I") = 1 '----先录入数量为1。
                KY.Cells(Shhs, ("H")).Value = arr(ZSQL("入库价"), I)
                KY.Cells(Shhs, ("J")).Value = arr(ZSQL("入库价"), I)
                KY.Cells(Shhs, ("M")).Value = arr(ZSQL("备注信息"), I)
                Shhs = Shhs + 1
            Next
        End If
        vbt.EnableEvents = True
        S()
        XH()
        KY = Nothing
    End Sub

End Class
