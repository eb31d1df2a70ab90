' The console host: does Excel's part for the workbook folder. It opens the folder as the running workbook, runs what
' the workbook's Open event runs, and routes typing, selection, double-clicks and shape clicks to the sheet classes
' (one object per sheet, as the sheet modules keep them).
Imports Microsoft.Office.Interop
Imports Mono.Data.Sqlite

Public Module Host
    Public App As Excel.Application
    Public Objs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Sub Open(folder As String)
        Dim db = IO.Path.Combine(folder, "Data", "data.mdb")
        If Not IO.File.Exists(db) Then
            Using cn As New SqliteConnection("Data Source=" & db), cmd As New SqliteCommand(IO.File.ReadAllText(IO.Path.Combine(folder, "Data", "data.sql")), cn)
                cn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End If
        Objs.Clear()
        For Each l In IO.File.ReadAllLines(IO.Path.Combine(folder, "workbook.txt"))
            Dim f = l.Split(ControlChars.Tab)
            If f(0) = "sheet" AndAlso f(2) <> "-" Then Objs(f(1)) = Activator.CreateInstance(Type.GetType(f(2) & ", elvivo", True))
        Next
        If App IsNot Nothing Then RemoveHandler App.SheetChange, AddressOf Change
        App = Excel.Application.Start(folder)
        AddHandler App.SheetChange, AddressOf Change
        Objs("Sheet1").CHUSHIHUA()
    End Sub

    Function Has(o As Object, member As String) As Boolean
        Return o IsNot Nothing AndAlso o.GetType().GetMethod(member) IsNot Nothing
    End Function

    Sub Change(Sh As Object, Target As Object)
        Dim o As Object = Nothing
        If Objs.TryGetValue(Sh.CodeName, o) AndAlso Has(o, "sheets_BWorksheet_Change") Then o.sheets_BWorksheet_Change(Target)
    End Sub

    ' One typed line: sheet SheetN | select D5 | type D5 text | dbl D5 | click <%tag%> | show D5:R10 | save out.xlsx | quit.
    ' Returns the active sheet as printed, or Nothing once quit is confirmed.
    Public Function Run(line As String) As String
        Dim p = line.Split(New Char() {" "c}, 3), sh As Object = App.ActiveSheet, o As Object = Nothing, r As Object
        ReDim Preserve p(2)
        Objs.TryGetValue(sh.CodeName, o)
        Try
            Select Case p(0)
                Case "sheet" : App.Sheets(p(1)).Select()
                Case "select" : sh.Range(p(1)).Select()
                Case "type"
                    r = sh.Range(p(1))
                    If sh.ProtectContents AndAlso r.Locked Then
                        MsgBox("您试图更改的单元格或图表位于受保护的工作表中。若要进行更改，请取消工作表保护。您可能需要输入密码。", vbExclamation)
                    Else
                        r.Select()
                        r.Value = If(p(2), "")
                    End If
                Case "dbl"
                    r = sh.Range(p(1))
                    r.Select()
                    If Has(o, "sheets_BeforeDoubleClick") Then o.sheets_BeforeDoubleClick(r.Column, r.Address, r.Text, r.Row)
                Case "click"
                    For i = 1 To sh.Shapes.Count
                        Dim s = sh.Shapes(i)
                        If s.Name = p(1) AndAlso CBool(s.Visible) AndAlso s.OnAction <> "" Then Objs(Split(s.OnAction, ".")(0)).CZ(s.Name) : Exit For
                    Next
                Case "show" : Return Cells(sh.Range(p(1))).TrimEnd()
                Case "save" : CType(App, Object).ActiveWorkbook.SaveAs(IO.Path.GetFullPath(p(1)))
                Case "quit" : If Objs("Sheet2").TUIxt(False) Then Return Nothing
            End Select
        Catch ex As Exception
            Return "! " & ex.Message
        End Try
        Return Print()
    End Function

    ' The non-empty cells of a range, a line per row ("D5=全选  E5=ID").
    Function Cells(rng As Object) As String
        Dim s As New Text.StringBuilder, v As Object = rng.Value, r0 As Integer = rng.Row, c0 As Integer = rng.Column
        If Not TypeOf v Is Array Then v = New Object(1, 1) {{Nothing, Nothing}, {Nothing, v}}
        For i = 1 To UBound(v, 1)
            Dim row = ""
            For j = 1 To UBound(v, 2)
                Dim t As String = If(v(i, j), "").ToString()
                If t <> "" Then row &= "  " & Col(c0 + j - 1) & (r0 + i - 1) & "=" & t
            Next
            If row <> "" Then s.AppendLine(row.Substring(2))
        Next
        Return s.ToString()
    End Function

    Function Col(c As Integer) As String
        Return If(c > 26, Col((c - 1) \ 26), "") & ChrW(65 + (c - 1) Mod 26)
    End Function

    ' The active sheet: name, status bar, non-empty cells of A1:Z30, visible shapes (name, or name=text).
    Public Function Print() As String
        Dim sh As Object = App.ActiveSheet, s As New Text.StringBuilder
        s.AppendLine("== " & sh.Name & "  [" & CStr(App.StatusBar) & "]").Append(Cells(sh.Range("A1:Z30")))
        For i = 1 To sh.Shapes.Count
            Dim p = sh.Shapes(i), t As String = CStr(p.TextFrame.Characters.Text)
            If CBool(p.Visible) Then s.Append(p.Name & If(p.Name = "<%" & t & "%>", "", "=" & t) & "  ")
        Next
        Return s.ToString().TrimEnd()
    End Function

    <STAThread>
    Sub Main(args As String())
        Open(IO.Path.GetFullPath(If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/workbook"))))
        Console.WriteLine(Print())
        Dim l = Console.ReadLine()
        Do While l IsNot Nothing
            Dim o = Run(l)
            If o Is Nothing Then Exit Do
            Console.WriteLine(o)
            l = Console.ReadLine()
        Loop
    End Sub
End Module
