' Stands in for the Windows Script Host's WScript.Network and the Scripting run-time's FileSystemObject (CreateObject).
Imports System.Runtime.InteropServices

<ProgId("WScript.Network")>
Public Class WshNetwork
    ' Pairs port, printer name for each printer of this machine (the port is not known here: "").
    Public Function EnumPrinterConnections() As Object
        Dim l As New List(Of String)
        For Each p As String In Drawing.Printing.PrinterSettings.InstalledPrinters
            l.Add("") : l.Add(p)
        Next
        Return l
    End Function
End Class

<ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
    ' A destination ending in "\" is a folder: the file keeps its name there.
    Public Sub CopyFile(Source As String, Destination As String, Optional OverWriteFiles As Boolean = True)
        Source = Source.Replace("\", "/") : Destination = Destination.Replace("\", "/")
        If Destination.EndsWith("/") Then Destination &= IO.Path.GetFileName(Source)
        IO.File.Copy(Find(Source), Find(Destination), OverWriteFiles)
    End Sub

    ' Finds each existing folder and file of the path without regard to case, as the Windows file system does.
    Private Function Find(p As String) As String
        Dim d As String = If(p.StartsWith("/"), "/", "")
        For Each n As String In p.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim f As String = If(d = "", ".", d), m As String = Nothing
            If IO.Directory.Exists(f) Then m = IO.Directory.GetFileSystemEntries(f).Select(AddressOf IO.Path.GetFileName).
                OrderBy(Function(e) e <> n).FirstOrDefault(Function(e) String.Equals(e, n, StringComparison.OrdinalIgnoreCase))
            d = IO.Path.Combine(d, If(m, n))
        Next
        Return d
    End Function
End Class
