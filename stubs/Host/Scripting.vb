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
        IO.File.Copy(Source, Destination, OverWriteFiles)
    End Sub
End Class
