' Exposes this partial class to COM under the fixed IDs below, and holds an Excel application, a
' worksheet and a Boolean flag as private state.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel.XlChartType
Imports adodb
Imports gregn6Lib

<ComClass(A_sh9.ClassId, A_sh9.InterfaceId, A_sh9.EventsId)>
Partial Public Class A_sh9

    ''' <summary>
    ''' Changing any of these IDs breaks existing COM registrations and clients.
    ''' </summary>
    Public Const ClassId As String = "35e7d250-8e7b-44f6-bed2-8f9d866abd02"
    Public Const InterfaceId As String = "6928be37-6886-405e-913f-08c05aa4340e"
    Public Const EventsId As String = "56b56f6e-0feb-4e6d-89e4-96c7c820cb06"

    Private vbt As Excel.Application
    Private VbSht As Excel.Worksheet
    Private gzbiao As Boolean

    ''' <summary>
    ''' COM clients can only create the class through a public parameterless constructor, so keep
    ''' this one.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    '按钮状态 (ANN_mk.ANN)
    Public Sub ANN(ByVal A As String)
        ' SC_H runs only when ANN_mk.ANN returns True for A paired with the fixed text "入库".
        If ANN_mk.ANN(A, "入库") Then SC_H()
    End Sub
End Class
