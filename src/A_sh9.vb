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
    ''' COM creation requires a public parameterless constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    '按钮状态  添加/复单/修改 编辑  保存/反审/待审核  审核/已审核  作废/已作废
    Public Sub ANN(ByVal A As String)
        vbt = GetObject(, "Excel.Application")
        Dim T As String = Replace(Replace(A, "<%", ""), "%>", ""), Zt As String = "编辑状态", Ky As String = "|添加|查询|"
        Select Case T
            Case "添加", "复单", "修改" : Ky &= "保存|往来单位|经手人|单据日期|增加行数|删除无用行|批量导入明细|扫描条码|入库仓库|入库类别|"
            Case "保存", "反审", "待审核" : Zt = "待审核" : Ky &= "修改|审核|作废|删除|打印|复单|"
            Case "审核", "已审核" : Zt = "已审核" : Ky &= "反审|作废|打印|复单|"
            Case "作废", "已作废" : Zt = "已作废" : Ky &= "审核|反审|打印|复单|"
            Case Else : Exit Sub
        End Select
        Dim Bj As Boolean = InStr(Ky, "|保存|") > 0, Cz As String = vbt.Sheets("Sheet3").Range("C1").Value, Sj As String = Strings.Format(Now, "yyyy-MM-dd HH:mm:ss")
        vbt.EnableEvents = False
        SQL_mk.J()
        With vbt.ActiveSheet
            Dim w As Integer = .Range("B65300").End(3).Row, i As Integer
            If T = "添加" Then
                For Each c As String In {"D3:D6", "H3:H5", "L3:L6", "D9:M" & w - 2}
                    .Range(c).ClearContents()
                Next
            End If
            If T = "添加" Or T = "复单" Then .Range("M2").Value = "系统自动生成" : .Range("L5").Value = ""
            If Not Bj Then .Range("L5").Value = Zt
            If InStr("添加复单保存", T) Then .Range("D" & w).Value = IIf(T = "保存", Cz, "") : .Range("F" & w).Value = IIf(T = "保存", Sj, "")
            If InStr("添加复单保存审核反审作废", T) Then .Range("K" & w).Value = IIf(T = "审核" Or T = "作废", Cz, "") : .Range("M" & w).Value = IIf(T = "审核" Or T = "作废", Sj, "")
            For Each c As String In {"D4", "D6", "H5", "D9:M" & w - 2}
                .Range(c).Locked = Not Bj
            Next
            .Shapes("单据状态").TextFrame.Characters.Text = Zt
            For i = 1 To .Shapes.Count
                If .Shapes(i).Name Like "<%*%>" Then .Shapes(i).Fill.ForeColor.RGB = IIf(InStr(Ky, "|" & Mid(.Shapes(i).Name, 3, Len(.Shapes(i).Name) - 4) & "|"), RGB(68, 114, 196), RGB(139, 139, 122))
            Next
        End With
        SQL_mk.s()
        If T = "添加" Then SC_H() Else vbt.EnableEvents = True
    End Sub
End Class
