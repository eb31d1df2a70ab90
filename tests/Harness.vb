' Test helpers: a fresh copy of the shipped workbook folder with its database made anew, the host's typed lines,
' and an answerer for the dialogs a job opens (message boxes, input boxes, the project's forms), as a user would.
Imports System.Reflection
Imports Mono.Data.Sqlite

Public Module Harness
    Public Folder As String
    Public Said As New List(Of String)
    Private ReadOnly Replies As New Queue(Of Object)
    Private ReadOnly Seen As New HashSet(Of Form)
    Private WithEvents Tick As Timer

    ' Opens a copy of src/workbook through the host (Open makes Data/data.mdb from data.sql) and logs admin in.
    Public Sub Fresh(Optional login As Boolean = True)
        If Folder IsNot Nothing Then IO.Directory.Delete(Folder, True)
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "elvivo-test-" & Guid.NewGuid().ToString("N"))
        Copy(IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/workbook")), Folder)
        Said.Clear() : Replies.Clear() : Seen.Clear()
        If Tick IsNot Nothing Then Tick.Dispose()
        Tick = New Timer With {.Interval = 50}
        Tick.Start()
        Host.Open(Folder)
        If login Then Run("type I9 admin", "type I11 admin", "click <%登录%>")
    End Sub

    Private Sub Copy(src As String, dst As String)
        IO.Directory.CreateDirectory(dst)
        For Each f In IO.Directory.GetFiles(src)
            If IO.Path.GetFileName(f) <> "data.mdb" Then IO.File.Copy(f, IO.Path.Combine(dst, IO.Path.GetFileName(f)))
        Next
        For Each d In IO.Directory.GetDirectories(src)
            Copy(d, IO.Path.Combine(dst, IO.Path.GetFileName(d)))
        Next
    End Sub

    ' Typed lines as at the host's prompt; returns what the host printed for the last one.
    Public Function Run(ParamArray lines() As String) As String
        Dim o = ""
        For Each l In lines
            o = Host.Run(l)
            If o IsNot Nothing AndAlso o.StartsWith("! ") Then Throw New Exception(l & ": " & o)
        Next
        Return o
    End Function

    ' Answers for the next dialogs, in order: a button text ("Yes", "No", "OK") for a message box, a text for an input
    ' box, or an Action(Of Form) for a form (dialogs it opens get the next answers; a message box never takes an Action). A dialog with no answer left gets OK (else No), or is closed.
    Public Sub Reply(ParamArray r() As Object)
        For Each x In r
            Replies.Enqueue(x)
        Next
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles Tick.Tick
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible OrElse Seen.Contains(f) Then Continue For
            Seen.Add(f)
            Dim t = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim r As Object = If(Replies.Count > 0 AndAlso (t Is Nothing OrElse TypeOf Replies.Peek() Is String), Replies.Dequeue(), Nothing)
            Dim buttons = f.Controls.OfType(Of Button)().ToList()
            If t IsNot Nothing Then
                Said.Add(t.GetValue(f))
                Dim b = buttons.FirstOrDefault(Function(x) x.Text = If(r, "OK"))
                If b Is Nothing Then b = buttons.FirstOrDefault(Function(x) x.Text = "No")
                If b Is Nothing Then b = buttons.First()
                b.PerformClick()
            ElseIf TypeOf r Is Action(Of Form) Then ' from the form's own loop: the timer ticks on while it runs
                f.BeginInvoke(r, f)
            ElseIf TypeOf r Is String Then
                f.Controls.OfType(Of TextBox)().First().Text = r
                buttons.First(Function(x) x.Text = "OK").PerformClick()
            Else
                f.Close()
            End If
        Next
    End Sub

    ' Statements run on the test's database, for data that is only a precondition.
    Public Sub Exec(ParamArray sql() As String)
        Using cn As New SqliteConnection("Data Source=" & IO.Path.Combine(Folder, "Data", "data.mdb")), cmd As New SqliteCommand(String.Join(";", sql), cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' The first value a query gives on the test's database.
    Public Function Q(sql As String) As Object
        Using cn As New SqliteConnection("Data Source=" & IO.Path.Combine(Folder, "Data", "data.mdb")), cmd As New SqliteCommand(sql, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' A cell of a sheet of the running workbook.
    Public Function Cell(sheet As String, address As String) As Object
        Return Host.App.Sheets(sheet).Range(address).Value
    End Function
End Module
