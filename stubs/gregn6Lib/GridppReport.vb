' Stands in for Grid++Report (gregn6Lib), the report engine the print dialog drives: no renderer, the .grf
' template is only checked to exist. PrintPreview shows the title, parameters and detail lines in a window;
' Print appends them as text to <ELVIVO_PRINT_DIR or temp/elvivo-print>/<printer name>.txt.
Imports System.Windows.Forms
Namespace gregn6Lib
    Public Class GRPrinter
        Public PrinterName As String
    End Class

    Public Class GridppReport
        Public Title As String
        Public ReadOnly Printer As New GRPrinter
        Public ReadOnly Parameters As New Specialized.NameValueCollection
        Public ReadOnly DetailGrid As New Data.DataTable

        Public Function LoadFromFile(FileName As String) As Boolean
            Return IO.File.Exists(FileName)
        End Function

        Private Function Wb() As String
            Dim S As String = Title & vbCrLf
            For Each K As String In Parameters
                S &= K & "：" & Parameters(K) & vbCrLf
            Next
            Return S
        End Function

        Public Sub PrintPreview(ShowModal As Boolean)
            Dim F As New Form With {.Text = Title, .Width = 900, .Height = 600}
            Dim G As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .DataSource = DetailGrid}
            F.Controls.Add(G)
            F.Controls.Add(New TextBox With {.Dock = DockStyle.Top, .Height = 200, .Multiline = True, .ReadOnly = True, .Text = Wb()})
            If ShowModal Then F.ShowDialog() Else F.Show()
        End Sub

        Public Sub Print(ShowPrintDialog As Boolean)
            Dim D As String = Environ("ELVIVO_PRINT_DIR"), N As String = Printer.PrinterName
            If D = "" Then D = IO.Path.Combine(IO.Path.GetTempPath(), "elvivo-print")
            IO.Directory.CreateDirectory(D)
            For Each c In IO.Path.GetInvalidFileNameChars() & "\"
                N = N.Replace(c, "_")
            Next
            Dim S As String = Wb() & String.Join(vbTab, DetailGrid.Columns.Cast(Of Data.DataColumn)) & vbCrLf
            For Each R As Data.DataRow In DetailGrid.Rows
                S &= String.Join(vbTab, R.ItemArray) & vbCrLf
            Next
            IO.File.AppendAllText(IO.Path.Combine(D, N & ".txt"), S & vbCrLf)
        End Sub
    End Class
End Namespace
