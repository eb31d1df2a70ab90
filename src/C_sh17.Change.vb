Partial Public Class C_sh17

    ''' <summary>
    ''' Handles a cell change on the active sheet, and On Error Resume Next lets any failing step be
    ''' skipped without stopping the handler.
    ''' </summary>
    Public Function sheets_BWorksheet_Change(ByVal Targets As Object) As Boolean
        On Error Resume Next


        ' Attaches to the Excel instance that is already running rather than starting a new one.
        vbt = GetObject(, "Excel.Application")

        Dim arrRes As String
        ' The trailing comma makes Split return an empty last element, which the loops skip by
        ' starting at UBound minus one; for example "$H$10:$H$12,$H$15," splits into three parts,
        ' and only indices 1 and 0 are processed.
        arrRes = vbt.Selection.Address & ","



        Dim sh_line As Integer
        Dim sh_line_min As Integer
        Dim n_last As Integer, n_del As Integer, i As Integer, sh_next As Integer


        Dim sh As Object


        With vbt
            sh = .ActiveSheet

            ' When gzbiao is set, all recalculation is skipped.
            If gzbiao = True Then GoTo 1000


            '数量改变，则金额改变
            If Targets.Row >= 9 And Targets.Row <= sh.Range("B65300").End(3).Row - 2 Then

                If (Targets.Column = 8 Or Targets.Column = 9) Then

                    ' Events are off so that writing to cells does not fire this handler again.
                    vbt.EnableEvents = False
                    SQL_mk.J()
                    ' Selection areas are visited in reverse order.
                    For i = UBound(Split(arrRes, ",")) - 1 To 0 Step -1

                        sh_line_min = sh.Range(Split(arrRes, ",")(i)).Row

                        ' This is the last row of the area, for example 10 plus 3 rows minus 1
                        ' gives 12.
                        sh_line = sh_line_min + sh.Range(Split(arrRes, ",")(i)).Rows.count - 1
                        For sh_next = sh_line To sh_line_min Step -1
                            ' For a selection of one or two rows, the changed row is recalculated
                            ' as well, but only when column D is filled.
                            If sh.Cells(Targets.Row, 4).Value <> "" And sh_line - sh_line_min <= 1 Then
                                ' Val turns non-numeric text into 0, so I=3 and H=2.5 give "7.50".
                                sh.Cells(Targets.Row, "J") = Format(Val(sh.Cells(Targets.Row, "I").Value) * Val(sh.Cells(Targets.Row, "H").Value), "0.00")
                            End If
                            If sh.Cells(sh_next, 4).Value <> "" Then
                                sh.Cells(sh_next, "J").Value = Format(Val(sh.Cells(sh_next, "I").Value) * Val(sh.Cells(sh_next, "H").Value), "0.00")
                            End If

                        Next sh_next

                    Next
                    SQL_mk.s()
                    vbt.EnableEvents = True
                End If

                If Targets.Column = 10 Then 'J列
                    vbt.EnableEvents = False
                    SQL_mk.J()
                    For i = UBound(Split(arrRes, ",")) - 1 To 0 Step -1

                        sh_line_min = sh.Range(Split(arrRes, ",")(i)).Row
                        sh_line = sh_line_min + sh.Range(Split(arrRes, ",")(i)).Rows.count - 1
                        For sh_next = sh_line To sh_line_min Step -1
                            If sh.Cells(Targets.Row, 4).Value <> "" And sh_line - sh_line_min <= 1 And Val(sh.Cells(Targets.Row, "I").Value) <> 0 Then
                                sh.Cells(Targets.Row, "H").Value = Val(sh.Cells(Targets.Row, "J").Value) / Val(sh.Cells(Targets.Row, "I").Value)
                            End If
                            If sh.Cells(sh_next, 4).Value <> "" And Val(sh.Cells(sh_next, "I").Value) <> 0 Then
                                sh.Cells(sh_next, "H").Value = Val(sh.Cells(sh_next, "J").Value) / Val(sh.Cells(sh_next, "I").Value)
                            End If

                        Next sh_next

                    Next
                    SQL_mk.s()
                    vbt.EnableEvents = True
                End If


                If Targets.Column = 4 Then  '货物编号 D列
                    vbt.EnableEvents = False

                    SQL_mk.J()
                    For i = UBound(Split(arrRes, ",")) - 1 To 0 Step -1

                        sh_line_min = sh.Range(Split(arrRes, ",")(i)).Row
                        sh_line = sh_line_min + sh.Range(Split(arrRes, ",")(i)).Rows.count - 1
                        ' Rows are walked bottom-up so that deleting one does not shift rows still
                        ' to be visited.
                        For sh_next = sh_line To sh_line_min Step -1
                            If sh.Cells(Targets.Row, 4).Value <> "" And sh_line - sh_line_min <= 1 Then

                                xuanru(sh.Cells(Targets.Row, 4).Value, Targets.Row, "货物编号")
                            End If
                            If sh.Cells(sh_next, 4).Value = "" Then
                                ' The insert position is measured before the delete, and a blank
                                ' row goes in there, so the table keeps its row count.
                                n_last = sh.Range("B65300").End(3).Row - 2
                                sh.Rows(sh_next).Delete()
                                sh.Rows(n_last).Insert()
                                n_del = n_del + 1
                            Else
                                xuanru(sh.Cells(sh_next, 4).Value, sh_next, "货物编号")
                            End If

                        Next sh_next

                    Next

                    vbt.EnableEvents = True
                    SQL_mk.s()

                    XH()

                End If

            End If


        End With
        sh = Nothing


1000:

    End Function



End Class
