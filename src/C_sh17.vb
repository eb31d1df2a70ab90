' Exposes a COM-creatable class whose ANN method passes a string to ANN_mk.ANN and runs SC_H only
' when that returns True.
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.AccessControl
<ComClass(C_sh17.ClassId, C_sh17.InterfaceId, C_sh17.EventsId)>
Partial Public Class C_sh17

    ''' <summary>
    ''' COM clients bind to these GUIDs, so changing them breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "71f02500-884e-428f-a7bf-680e34c7889d"
    Public Const InterfaceId As String = "5ccd228e-97d8-4bad-a69c-91d2433b40b6"
    Public Const EventsId As String = "3991a794-c1d7-4eb3-aee5-90d547d974a8"

    Private vbt As Microsoft.Office.Interop.Excel.Application
    Private VbSht As Microsoft.Office.Interop.Excel.Worksheet
    Private gzbiao As Boolean

    ''' <summary>
    ''' COM creation needs this public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    '按钮状态 (ANN_mk.ANN)
    Public Sub ANN(ByVal A As String)
        If ANN_mk.ANN(A, "出库") Then SC_H()
    End Sub
End Class
