' Looks up goods records by goods number (exact match) or barcode (substring match) and writes
' each returned row into consecutive rows of the active Excel sheet, starting at a given row.
' Excel events stay off while writing and are switched back on at both early exits and at the end.
Imports ADODB
Imports Microsoft.VisualBasic.CallType
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Office.Interop

Partial Public Class C_sh17
    Public Sub xuanru(ID As String, Shhs As Integer, lX As String)

        vbt = GetObject(, "Excel.Application")
        vbt.EnableEvents = False
            dim sShs As String

            Dim SheetsN As Object
            SheetsN = vbt.ActiveSheet
            
            ' A start row outside 9 to two rows above column B's last filled row is ignored,
            ' though events are still restored.
            If Shhs >= 9 And Shhs <= SheetsN.Range("B65300").End(3).Row - 2  Then

                ' Doubling single quotes keeps ID inside the SQL literal; any other lX leaves sShs
                ' empty.
                If lX = "货物编号" Then sShs = " SELECT  *     FROM   货物信息  where 货物编号='" & Replace(ID, "'", "''") & "'"

                If lX = "条码" Then sShs = " SELECT  *     FROM   货物信息  where 条码 like '%" & Replace(ID, "'", "''") & "%'"

                If SQL_mk.XSQL(sShs, False, Nothing) = False Then vbt.EnableEvents = True : Exit Sub

                If TypeName(SQL_mk.arr) = "Nothing" Then vbt.EnableEvents = True : Exit Sub

                Call SQL_mk.J

                Dim Hs As Long
                Dim H As Long

                Dim Shs As String
                Hs = UBound(SQL_mk.arr, 2)
        
                For H = 0 To Hs
                    ' Reaching that boundary inserts a row below, so filling never passes it; e.g.
                    ' start row 10 with boundary 11 inserts row 12 when H is 1.
                    If Shhs + H = SheetsN.Range("B65300").End(3).Row - 2 Then
                        '向下增加与上面一行的格式相同的行
                        SheetsN.Rows(Shhs + H + 1).Insert()
                    End If            
                    SheetsN.Cells(Shhs + H, "D").Value = SQL_mk.arr(SQL_mk.ZSQL("货物编号"), H)
                    SheetsN.Cells(Shhs + H, "E").Value = SQL_mk.arr(SQL_mk.ZSQL("货物名称"), H)
                    SheetsN.Cells(Shhs + H, "F").Value = SQL_mk.arr(SQL_mk.ZSQL("规格型号"), H)
                    SheetsN.Cells(Shhs + H, "G").Value = SQL_mk.arr(SQL_mk.ZSQL("单位"), H)
                    SheetsN.Cells(Shhs + H, "K").Value = SQL_mk.arr(SQL_mk.ZSQL("货物分类"), H)
                    SheetsN.Cells(Shhs + H, "L") = SQL_mk.arr(SQL_mk.ZSQL("条码"), H)
                    SheetsN.Cells(Shhs + H, "I") = 1
                    SheetsN.Cells(Shhs + H, "H").Value = SQL_mk.arr(SQL_mk.ZSQL("出库价"), H)
                    SheetsN.Cells(Shhs + H, "J").Value = SQL_mk.arr(SQL_mk.ZSQL("出库价"), H)
                    SheetsN.Cells(Shhs + H, "M").Value = SQL_mk.arr(SQL_mk.ZSQL("备注信息"), H)
                Next     H
     
            End If
            vbt.EnableEvents = True
            SQL_mk.s()
 
        XH()
        SheetsN = Nothing
    End Sub

End Class
