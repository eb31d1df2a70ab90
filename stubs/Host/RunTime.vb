' Stands in for the Visual Basic run-time's GetObject and Dir where they fail under Mono: being in the global namespace,
' this module takes every unqualified call in the projects that reference it.
Public Module RunTimeShadows
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If PathName = "" AndAlso [Class] = "Excel.Application" Then Return Microsoft.Office.Interop.Excel.Application.Running
        Return Interaction.GetObject(PathName, [Class])
    End Function

    ' An existing folder asked for with vbDirectory gives ".", as on Windows, even when it is empty.
    Public Function Dir(PathName As String, Optional Attributes As FileAttribute = FileAttribute.Normal) As String
        If (Attributes And FileAttribute.Directory) <> 0 AndAlso PathName Like "*[\/]" AndAlso IO.Directory.Exists(PathName.Replace("\", "/")) Then Return "."
        Return FileSystem.Dir(PathName, Attributes)
    End Function
    Public Function Dir() As String
        Return FileSystem.Dir()
    End Function
End Module
