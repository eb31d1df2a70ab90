Option Strict Off
Option Explicit On
Partial Public Class A_sh9
	
	Function sheets_BWorksheet_Change(ByVal Targets As Object) As Boolean
        On Error Resume Next
        Dim zhong, xz, I, m, charu As Integer
        vbt = GetObject(, "Excel.Application")
        Dim t As Integer
        Dim qianq As String
		' The trailing comma leaves an empty last item after Split, so "$H$10:$H$12" gives the
		' items "$H$10:$H$12" and "" and only index 0 is read.
		qianq = vbt.Selection.Address & ","
        Dim sheet As Object
        sheet = vbt.ActiveSheet
		If gzbiao = True Then Exit Function
		If Targets.Row >= 9 And Targets.Row <= sheet.Range("B65300").End(3).Row - 2 Then
			
			If Targets.Column = 8 Or Targets.Column = 9 Then
				
				' Events stay off while the cells are written, so these writes do not run this
				' handler again.
				vbt.EnableEvents = False
				
				SQL_mk.J()
				
				For i = UBound(Split(qianq, ",")) - 1 To 0 Step -1
					xz = sheet.Range(Split(qianq, ",")(i)).Row
					' zhong is the last row of the area, for example 3 + 10 - 1 = 12 for the area
					' $H$10:$H$12.
					zhong = sheet.Range(Split(qianq, ",")(i)).Rows.count + xz - 1
					For m = zhong To xz Step -1
						If sheet.Cells(Targets.Row, 4).Value <> "" And zhong - xz <= 1 Then
							' The product is written as text with two decimals, so I = 3 and H =
							' 2.5 give "7.50".
							sheet.Cells(Targets.Row, "J") = Format(Val(sheet.Cells(Targets.Row, "I").Value) * Val(sheet.Cells(Targets.Row, "H").Value), "0.00")
						End If
						If sheet.Cells(m, 4).Value <> "" Then
							sheet.Cells(m, "J").Value = Format(Val(sheet.Cells(m, "I").Value) * Val(sheet.Cells(m, "H").Value), "0.00")
						End If
					Next
				Next
				
				SQL_mk.s()
				vbt.EnableEvents = True
				
			End If
			
			If Targets.Column = 10 Then
				
				vbt.EnableEvents = False
				
				SQL_mk.J()
				
				For i = UBound(Split(qianq, ",")) - 1 To 0 Step -1
					xz = sheet.Range(Split(qianq, ",")(i)).Row
					zhong = sheet.Range(Split(qianq, ",")(i)).Rows.count + xz - 1
					For m = zhong To xz Step -1
						If sheet.Cells(Targets.Row, 4).Value <> "" And zhong - xz <= 1 And Val(sheet.Cells(Targets.Row, "I").Value) <> 0 Then
							sheet.Cells(Targets.Row, "H").Value = Val(sheet.Cells(Targets.Row, "J").Value) / Val(sheet.Cells(Targets.Row, "I").Value)
						End If
						If sheet.Cells(m, 4).Value <> "" And Val(sheet.Cells(m, "I").Value) <> 0 Then
							sheet.Cells(m, "H").Value = Val(sheet.Cells(m, "J").Value) / Val(sheet.Cells(m, "I").Value)
						End If
					Next
				Next
				
				SQL_mk.s()
				vbt.EnableEvents = True
				
			End If
			
			If Targets.Column = 4 Then
				
				vbt.EnableEvents = False
				
				SQL_mk.J()
				
				For i = UBound(Split(qianq, ",")) - 1 To 0 Step -1
					xz = sheet.Range(Split(qianq, ",")(i)).Row
					zhong = sheet.Range(Split(qianq, ",")(i)).Rows.count + xz - 1
					' Rows are walked from the bottom up, so deleting row m does not shift the
					' rows still to be visited.
					For m = zhong To xz Step -1
						If sheet.Cells(Targets.Row, 4).Value <> "" And zhong - xz <= 1 Then xuanru(sheet.Cells(Targets.Row, 4).Value, Targets.Row, "货物编号")
						If sheet.Cells(m, 4).Value = "" Then
							' A blank row is inserted at the block's end for each deleted row, so
							' the block keeps the same number of rows.
							charu = sheet.Range("B65300").End(3).Row - 2
							sheet.Rows(m).Delete()
							sheet.Rows(charu).Insert()
							t = t + 1
						Else
							xuanru(sheet.Cells(m, 4).Value, m, "货物编号")
						End If
					Next
				Next ' 选行环
				
				vbt.EnableEvents = True
				SQL_mk.s()
				Call XH() '  序号
			End If
			
		End If
		
		sheet = Nothing

	End Function
	
End Class
