' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel), kept on ClosedXML: only the members elvivo calls.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Core
    Public Enum MsoTriState
        msoFalse = 0
        msoTrue = -1
    End Enum
End Namespace

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlDVType
        xlValidateList = 3
    End Enum
    Public Enum XlDVAlertStyle
        xlValidAlertStop = 1
    End Enum
    Public Enum XlFormatConditionOperator
        xlBetween = 1
    End Enum
    Public Enum XlChartType
        xlLine = 4
    End Enum

    Friend Module Addr
        Friend Const MaxRow = 1048576, MaxCol = 16384
        ' "D5", "$D$5:$F$7", "D:F", "5:7" -> {row1, col1, row2, col2}
        Friend Function Parse(a As String) As Integer()
            Dim p = a.Replace("$", "").Trim().ToUpperInvariant().Split(":"c)
            Dim x = Cell(p(0), True), y = Cell(p(p.Length - 1), False)
            Return {Math.Min(x(0), y(0)), Math.Min(x(1), y(1)), Math.Max(x(0), y(0)), Math.Max(x(1), y(1))}
        End Function

        Private Function Cell(s As String, first As Boolean) As Integer()
            Dim i = 0
            While i < s.Length AndAlso Char.IsLetter(s(i))
                i += 1
            End While
            If i = 0 And s = "" Then Fail("Bad address")
            Dim col = If(i = 0, If(first, 1, MaxCol), ColNum(s.Substring(0, i)))
            Dim row = If(i = s.Length, If(first, 1, MaxRow), CInt(s.Substring(i)))
            Return {row, col}
        End Function

        Friend Function ColNum(s As String) As Integer
            Dim n = 0
            For Each ch In s.ToUpperInvariant()
                n = n * 26 + AscW(ch) - 64
            Next
            Return n
        End Function

        Friend Function ColName(n As Integer) As String
            Dim s = ""
            While n > 0
                s = ChrW(65 + (n - 1) Mod 26) & s
                n = (n - 1) \ 26
            End While
            Return s
        End Function

        Friend Sub Fail(msg As String)
            Throw New COMException(msg, &H800A03EC)
        End Sub
    End Module

    Public Class Application
        Private Shared _running As Application
        Public Event SheetChange(Sh As Object, Target As Object)
        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property ActiveWindow As New Window
        Public Property EnableEvents As Boolean = True
        ''' <summary>
        ''' ScreenUpdating and DisplayWorkbookTabs only hold the value in this stub, and nothing
        ''' reads them; Excel acts on both.
        ''' </summary>
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayWorkbookTabs As Boolean = True
        Public Property StatusBar As Object = False
        Public ReadOnly Property Version As String = "16.0"
        Public ReadOnly Property ThisWorkbook As Workbook

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public Shared ReadOnly Property Running As Application
            Get
                Return _running
            End Get
        End Property

        ' Loads folder/workbook.txt as the running workbook and makes this the instance GetObject reaches.
        Public Shared Function Start(folder As String) As Application
            Dim app As New Application
            app._ThisWorkbook = Workbook.Load(app, folder)
            app.Workbooks.List.Add(app.ThisWorkbook)
            _running = app
            Return app
        End Function

        Friend Sub Changed(target As Range)
            ' Only edits to ThisWorkbook raise SheetChange here; Excel raises it for a change in
            ' any open workbook.
            If EnableEvents AndAlso target.Sheet.Book Is ThisWorkbook Then RaiseEvent SheetChange(target.Sheet, target)
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                ' The workbook added last counts as active here; Excel takes the one in the active
                ' window.
                Return Workbooks.List.LastOrDefault()
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As Object
            Get
                Return ActiveWorkbook.ActiveSheet
            End Get
        End Property
        Public ReadOnly Property Sheets As Sheets
            Get
                Return ActiveWorkbook.Sheets
            End Get
        End Property
        Public ReadOnly Property Selection As Object
            Get
                Return ActiveWorkbook.ActiveSheet.Sel
            End Get
        End Property
        Public ReadOnly Property Cells As Range
            Get
                Return ActiveWorkbook.ActiveSheet.Cells
            End Get
        End Property

        Public Function Union(Arg1 As Range, Arg2 As Range) As Range
            ' Areas are joined even when they come from different sheets; Excel's Union raises an
            ' error for ranges on different sheets.
            Return New Range(Arg1.Sheet, Arg1.Areas.Concat(Arg2.Areas))
        End Function

        Public ReadOnly Property FileDialog(fileDialogType As Integer) As FileDialog
            Get
                Return New FileDialog(fileDialogType)
            End Get
        End Property

        Public Sub Quit()
            Workbooks.List.Clear()
        End Sub
    End Class

    Public Class Window
        ''' <summary>
        ''' One shared window whose DisplayGridlines is only stored; Excel hides the gridlines when
        ''' it is False.
        ''' </summary>
        Public Property DisplayGridlines As Boolean = True
    End Class

    Public Class Workbooks
        Friend ReadOnly List As New List(Of Workbook)
        Private ReadOnly App As Application
        Friend Sub New(app As Application)
            Me.App = app
        End Sub
        Public Function Add() As Workbook
            Dim x As New XLWorkbook
            x.AddWorksheet("Sheet1")
            Dim wb As New Workbook(App, x, "")
            List.Add(wb)
            Return wb
        End Function
        Public Function Open(Filename As String) As Workbook
            Dim wb As New Workbook(App, New XLWorkbook(Filename), IO.Path.GetDirectoryName(IO.Path.GetFullPath(Filename)))
            List.Add(wb)
            Return wb
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly App As Application
        Friend ReadOnly X As XLWorkbook
        Public ReadOnly Property Path As String
        Public ReadOnly Property Sheets As New Sheets
        Friend ActiveSheet As Worksheet

        Friend Sub New(app As Application, x As XLWorkbook, path As String)
            Me.App = app
            Me.X = x
            Me.Path = path
            For Each ws In x.Worksheets
                Sheets.List.Add(New Worksheet(Me, ws))
            Next
            If Sheets.List.Count > 0 Then ActiveSheet = Sheets.List(0)
        End Sub

        Public Sub SaveAs(Filename As String)
            X.SaveAs(Filename)
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
            ' SaveChanges is ignored, and nothing is saved or asked; Excel prompts when a changed
            ' workbook is closed without it.
            App.Workbooks.List.Remove(Me)
            X.Dispose()
        End Sub

        ' The layout file of the brief: sheet/format/unlock/value/width/shape/protect directives, TAB-separated.
        Friend Shared Function Load(app As Application, folder As String) As Workbook
            Dim wb As New Workbook(app, New XLWorkbook, folder)
            Dim sh As Worksheet = Nothing, prot As Boolean
            For Each line In IO.File.ReadAllLines(IO.Path.Combine(folder, "workbook.txt"))
                If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
                Dim f = line.Split(ControlChars.Tab)
                Select Case f(0).Trim()
                    Case "sheet"
                        If prot Then sh.Protect("*")
                        prot = False
                        sh = New Worksheet(wb, wb.X.AddWorksheet(f(1)))
                        wb.Sheets.List.Add(sh)
                    Case "format" : sh.GetRange(f(1)).NumberFormat = f(2)
                    Case "unlock" : sh.GetRange(f(1)).Locked = False
                    Case "value" : sh.GetRange(f(1)).Value = If(f.Length > 2, f(2), "")
                    Case "width" : sh.X.Columns(If(f(1).Contains(":"), f(1), f(1) & ":" & f(1))).Width = Val(f(2))
                    Case "shape"
                        Dim s As New Shape With {.Name = f(1)}
                        s.TextFrame.Characters.Text = If(f.Length > 2, f(2), "")
                        For Each o In f.Skip(3)
                            If o = "hidden" Then
                                s.Visible = False
                            ElseIf o <> "" Then
                                Dim c = o.Split(","c)
                                s.Fill.ForeColor.RGB = RGB(CInt(c(0)), CInt(c(1)), CInt(c(2)))
                            End If
                        Next
                        sh.Shapes.List.Add(s)
                    Case "protect" : prot = True
                    Case Else : Throw New FormatException("workbook.txt: " & line)
                End Select
            Next
            If prot Then sh.Protect("*")
            wb.ActiveSheet = wb.Sheets.List(0)
            Return wb
        End Function
    End Class

    Public Class Sheets
        Friend ReadOnly List As New List(Of Worksheet)
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Dim s = If(TypeOf Index Is String, List.FirstOrDefault(Function(w) String.Equals(w.Name, CStr(Index), StringComparison.OrdinalIgnoreCase)), List.ElementAtOrDefault(CInt(Index) - 1))
                ' A missing name or index throws IndexOutOfRangeException here; Excel raises a COM
                ' error.
                If s Is Nothing Then Throw New IndexOutOfRangeException()
                Return s
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
    End Class

    Public Class Worksheet
        Friend ReadOnly Book As Workbook
        Friend ReadOnly X As IXLWorksheet
        Friend Sel As Range
        Friend Prot As Dictionary(Of String, Object)
        Friend ReadOnly Valid As New Dictionary(Of String, String)
        Friend ReadOnly Conds As New List(Of FormatCondition)
        Public ReadOnly Property Shapes As New Shapes
        Public ReadOnly Property CodeName As String
        ''' <summary>
        ''' A plain flag here; in Excel, setting it False removes the sheet's AutoFilter.
        ''' </summary>
        Public Property AutoFilterMode As Boolean

        Friend Sub New(book As Workbook, x As IXLWorksheet)
            Me.Book = book
            Me.X = x
            ' The code name is the tab name at creation; Excel keeps it in the VBA project, where
            ' it may differ from the tab name.
            CodeName = x.Name
            Sel = GetRange("A1")
        End Sub

        Public Property Name As String
            Get
                Return X.Name
            End Get
            Set(value As String)
                X.Name = value
            End Set
        End Property

        Friend Function GetRange(address As String) As Range
            Return New Range(Me, address.Split(","c).Select(Function(a) Parse(a)))
        End Function

        Friend Function Rect(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As Range
            Return New Range(Me, {New Integer() {r1, c1, r2, c2}})
        End Function

        Public Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Object
            Get
                Dim r = GetRange(CStr(If(TypeOf Cell1 Is Range, Cell1.Address, Cell1)))
                If Cell2 Is Nothing Then Return r
                Dim a = r.Areas(0), b = GetRange(CStr(If(TypeOf Cell2 Is Range, Cell2.Address, Cell2))).Areas(0)
                Return Rect(Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(2), b(2)), Math.Max(a(3), b(3)))
            End Get
            Set(value As Object)
                CType(Range(Cell1, Cell2), Range).Value = value
            End Set
        End Property

        Public Property Cells(Optional RowIndex As Object = Nothing, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Dim all = Rect(1, 1, MaxRow, MaxCol)
                If RowIndex Is Nothing Then Return all
                Return all.Item(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                CType(Cells(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        Public ReadOnly Property Rows(Optional RowIndex As Object = Nothing) As Range
            Get
                Return Rect(1, 1, MaxRow, MaxCol).Rows(RowIndex)
            End Get
        End Property

        Public ReadOnly Property Columns(Optional ColumnIndex As Object = Nothing) As Range
            Get
                Return Rect(1, 1, MaxRow, MaxCol).Columns(ColumnIndex)
            End Get
        End Property

        Public ReadOnly Property UsedRange As Range
            Get
                Dim u = X.RangeUsed(XLCellsUsedOptions.All)
                If u Is Nothing Then Return Rect(1, 1, 1, 1)
                Return Rect(u.FirstRow().RowNumber(), u.FirstColumn().ColumnNumber(), u.LastRow().RowNumber(), u.LastColumn().ColumnNumber())
            End Get
        End Property

        Public Sub Activate()
            Book.ActiveSheet = Me
        End Sub

        Public Sub [Select](Optional Replace As Object = Nothing)
            Book.ActiveSheet = Me
        End Sub

        Public Sub Protect(Optional Password As Object = Nothing, Optional DrawingObjects As Object = True, Optional Contents As Object = True,
                           Optional Scenarios As Object = True, Optional UserInterfaceOnly As Object = False, Optional AllowFormattingCells As Object = False,
                           Optional AllowFormattingColumns As Object = False, Optional AllowFormattingRows As Object = False,
                           Optional AllowInsertingColumns As Object = False, Optional AllowInsertingRows As Object = False,
                           Optional AllowInsertingHyperlinks As Object = False, Optional AllowDeletingColumns As Object = False,
                           Optional AllowDeletingRows As Object = False, Optional AllowSorting As Object = False,
                           Optional AllowFiltering As Object = False, Optional AllowUsingPivotTables As Object = False)
            ' UserInterfaceOnly and the options not listed are not kept, so code is blocked just
            ' as the user is; Excel lets macros change a sheet protected with UserInterfaceOnly
            ' True.
            Prot = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"Password", If(Password, "")}, {"Contents", Contents}, {"DrawingObjects", DrawingObjects},
                {"AllowFormattingCells", AllowFormattingCells}, {"AllowFormattingColumns", AllowFormattingColumns},
                {"AllowFormattingRows", AllowFormattingRows}, {"AllowInsertingRows", AllowInsertingRows}, {"AllowDeletingRows", AllowDeletingRows}}
        End Sub

        Public Sub Unprotect(Optional Password As Object = Nothing)
            If Prot IsNot Nothing AndAlso CStr(Prot("Password")) <> "" AndAlso CStr(Prot("Password")) <> CStr(If(Password, "")) Then Fail("The password you supplied is not correct.")
            Prot = Nothing
        End Sub

        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return Prot IsNot Nothing AndAlso CBool(Prot("Contents"))
            End Get
        End Property

        ' Throws Excel's run-time error 1004 when a protected sheet forbids the change (allow = the Protect option that permits it).
        Friend Sub Guard(Optional allow As String = Nothing)
            If ProtectContents AndAlso (allow Is Nothing OrElse Not CBool(Prot(allow))) Then Fail("The cell or chart you're trying to change is on a protected sheet.")
        End Sub
    End Class

    Public Class Shapes
        Friend ReadOnly List As New List(Of Shape)
        Default Public ReadOnly Property Item(Index As Object) As Shape
            Get
                If TypeOf Index Is String Then
                    Dim s = List.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If s Is Nothing Then Throw New ArgumentException("The item with the specified name wasn't found.")
                    Return s
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
    End Class

    Public Class Shape
        Public Property Name As String
        Public Property Visible As Boolean = True
        Public Property OnAction As String = ""
        Public ReadOnly Property TextFrame As New TextFrame
        Public ReadOnly Property Fill As New FillFormat
    End Class

    Public Class TextFrame
        Public ReadOnly Property Characters As New Characters
    End Class

    Public Class Characters
        Public Property Text As String = ""
    End Class

    Public Class FillFormat
        Public ReadOnly Property ForeColor As New ColorFormat
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer = &HFFFFFF
    End Class

    Public Class FileDialog
        Private ReadOnly Kind As Integer
        Public ReadOnly Property Filters As New FileDialogFilters
        Public ReadOnly Property SelectedItems As New FileDialogSelectedItems
        Friend Sub New(kind As Integer)
            Me.Kind = kind
        End Sub
        ' 3 = file picker (OpenFileDialog), 4 = folder picker (FolderBrowserDialog); -1 on OK, 0 on cancel.
        Public Function Show() As Integer
            SelectedItems.List.Clear()
            If Kind = 4 Then
                Using d As New Windows.Forms.FolderBrowserDialog
                    If d.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return 0
                    SelectedItems.List.Add(d.SelectedPath)
                End Using
            Else
                ' Every kind but 4 opens a single-file open dialog; Excel gives a save dialog for
                ' kind 2 and can allow several files.
                Using d As New Windows.Forms.OpenFileDialog
                    d.Filter = String.Join("|", Filters.List.Select(Function(f) f.Key & "|" & f.Value))
                    If d.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return 0
                    SelectedItems.List.Add(d.FileName)
                End Using
            End If
            Return -1
        End Function
    End Class

    Public Class FileDialogFilters
        Friend ReadOnly List As New List(Of KeyValuePair(Of String, String))
        Public Sub Clear()
            List.Clear()
        End Sub
        Public Sub Add(Description As String, Extensions As String)
            List.Add(New KeyValuePair(Of String, String)(Description, Extensions.Replace(",", ";")))
        End Sub
    End Class

    Public Class FileDialogSelectedItems
        Friend ReadOnly List As New List(Of String)
        Default Public ReadOnly Property Item(Index As Integer) As String
            Get
                Return List(Index - 1)
            End Get
        End Property
    End Class

    Public Class Validation
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Public Sub Delete()
            R.Sheet.Guard()
            R.Sheet.Valid.Remove(R.Address)
        End Sub
        Public Sub Add(Type As Object, Optional AlertStyle As Object = Nothing, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing)
            R.Sheet.Guard()
            ' Only Formula1 is kept, and nothing is checked on entry. Adding over an existing rule
            ' replaces it here, while Excel raises error 1004 until the old rule is deleted.
            R.Sheet.Valid(R.Address) = CStr(Formula1)
        End Sub
    End Class

    ' Conditional formats are kept as rules on the sheet, not painted: nothing reads them back from the cells.
    Public Class FormatConditions
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Private ReadOnly Property Mine As List(Of FormatCondition)
            Get
                ' Rules are seen only when they are stored under exactly this address, so a rule
                ' for A1:B2 is not seen from A1; Excel's collection for a cell includes rules
                ' whose range covers it.
                Return R.Sheet.Conds.Where(Function(c) c.Address = R.Address).ToList()
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As FormatCondition
            Get
                Return Mine(Index - 1)
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Mine.Count
            End Get
        End Property
        Public Function Add(Type As Object, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing) As FormatCondition
            R.Sheet.Guard("AllowFormattingCells")
            ' Type, Operator and Formula2 are dropped; only Formula1 is kept, together with the
            ' address.
            Dim c As New FormatCondition With {.Sheet = R.Sheet, .Address = R.Address, .Formula1 = CStr(Formula1)}
            R.Sheet.Conds.Add(c)
            Return c
        End Function
        Public Sub Delete()
            R.Sheet.Guard("AllowFormattingCells")
            R.Sheet.Conds.RemoveAll(Function(c) c.Address = R.Address)
        End Sub
    End Class

    Public Class FormatCondition
        Friend Sheet As Worksheet
        Friend Address As String
        Friend Formula1 As String
        Public ReadOnly Property Interior As New Interior(Nothing)
        Public Sub SetFirstPriority()
            Sheet.Conds.Remove(Me)
            Sheet.Conds.Insert(0, Me)
        End Sub
    End Class

    Public Class Interior
        Private ReadOnly R As Range
        ''' <summary>
        ''' TintAndShade and PatternColorIndex are only stored and change no cell here.
        ''' </summary>
        Public Property TintAndShade As Object = 0
        Public Property PatternColorIndex As Object = 1
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Public WriteOnly Property Color As Object
            Set(value As Object)
                If R IsNot Nothing Then R.Styles(Sub(s) s.Fill.BackgroundColor = XLColor.FromColor(FromRgb(CInt(value))))
            End Set
        End Property
        Public WriteOnly Property ColorIndex As Object
            Set(value As Object)
                If R IsNot Nothing Then R.Styles(Sub(s) s.Fill.BackgroundColor = Palette(CInt(value)))
            End Set
        End Property
        Friend Shared Function Palette(i As Integer) As XLColor
            If i <= 0 Then Return XLColor.NoColor
            Return XLColor.FromIndex(i + 7)
        End Function
        Friend Shared Function FromRgb(v As Integer) As Drawing.Color
            Return Drawing.Color.FromArgb(v And 255, (v >> 8) And 255, (v >> 16) And 255)
        End Function
    End Class

    Public Class Borders
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Public WriteOnly Property LineStyle As Object
            Set(value As Object)
                ' Only 1 (continuous) draws a line, and that line is thin; any other style, such
                ' as a dash, removes the borders here.
                Dim st = If(CInt(value) = 1, XLBorderStyleValues.Thin, XLBorderStyleValues.None)
                R.Styles(Sub(s) s.Border.SetTopBorder(st).Border.SetBottomBorder(st).Border.SetLeftBorder(st).Border.SetRightBorder(st))
            End Set
        End Property
        Public WriteOnly Property ColorIndex As Object
            Set(value As Object)
                Dim c = Interior.Palette(CInt(value))
                R.Styles(Sub(s) s.Border.SetTopBorderColor(c).Border.SetBottomBorderColor(c).Border.SetLeftBorderColor(c).Border.SetRightBorderColor(c))
            End Set
        End Property
    End Class

    Public Class Font
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Public WriteOnly Property Size As Object
            Set(value As Object)
                R.Styles(Sub(s) s.Font.FontSize = CDbl(value))
            End Set
        End Property
        Public WriteOnly Property Bold As Object
            Set(value As Object)
                R.Styles(Sub(s) s.Font.Bold = CBool(value))
            End Set
        End Property
    End Class

    Public Class Range
        Implements IConvertible
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Areas As List(Of Integer())
        Private ReadOnly Kind As Integer ' 0 cells, 1 rows, 2 columns: what Count counts

        Friend Sub New(sheet As Worksheet, areas As IEnumerable(Of Integer()), Optional kind As Integer = 0)
            Me.Sheet = sheet
            Me.Areas = areas.ToList()
            Me.Kind = kind
        End Sub

        Private ReadOnly Property A0 As Integer()
            Get
                Return Areas(0)
            End Get
        End Property

        Friend Function First() As IXLCell
            Return Sheet.X.Cell(A0(0), A0(1))
        End Function

        Friend Iterator Function Coords() As IEnumerable(Of Integer())
            For Each a In Areas
                For r = a(0) To a(2)
                    For c = a(1) To a(3)
                        Yield {r, c}
                    Next
                Next
            Next
        End Function

        Private Function XRange(a As Integer()) As IXLRange
            Return Sheet.X.Range(a(0), a(1), a(2), a(3))
        End Function

        ' Applies a style change to every area (whole columns / rows through the column / row style).
        Friend Sub Styles(f As Action(Of IXLStyle), Optional allow As String = "AllowFormattingCells")
            Sheet.Guard(allow)
            For Each a In Areas
                If a(0) = 1 And a(2) = MaxRow Then
                    f(Sheet.X.Columns(a(1), a(3)).Style)
                ElseIf a(1) = 1 And a(3) = MaxCol Then
                    f(Sheet.X.Rows(a(0), a(2)).Style)
                Else
                    f(XRange(a).Style)
                End If
            Next
        End Sub

        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                If ColumnIndex Is Nothing Then
                    Dim n = CInt(RowIndex) - 1, w = A0(3) - A0(1) + 1
                    Return Sheet.Rect(A0(0) + n \ w, A0(1) + n Mod w, A0(0) + n \ w, A0(1) + n Mod w)
                End If
                Dim c = If(TypeOf ColumnIndex Is String, ColNum(CStr(ColumnIndex)), CInt(ColumnIndex))
                Dim r = A0(0) + CInt(RowIndex) - 1
                c += A0(1) - 1
                Return Sheet.Rect(r, c, r, c)
            End Get
            Set(value As Object)
                CType(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        Public Property Cells(Optional RowIndex As Object = Nothing, Optional ColumnIndex As Object = Nothing) As Object
            Get
                If RowIndex Is Nothing Then Return Me
                Return Item(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                CType(Cells(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        Public ReadOnly Property Rows(Optional RowIndex As Object = Nothing) As Range
            Get
                If RowIndex Is Nothing Then Return New Range(Sheet, {A0}, 1)
                Dim r = A0(0) + CInt(RowIndex) - 1
                Return Sheet.Rect(r, A0(1), r, A0(3))
            End Get
        End Property

        Public ReadOnly Property Columns(Optional ColumnIndex As Object = Nothing) As Range
            Get
                If ColumnIndex Is Nothing Then Return New Range(Sheet, {A0}, 2)
                If TypeOf ColumnIndex Is String Then
                    Dim p = CStr(ColumnIndex).Split(":"c)
                    Return Sheet.Rect(A0(0), A0(1) + ColNum(p(0)) - 1, A0(2), A0(1) + ColNum(p(p.Length - 1)) - 1)
                End If
                Dim c = A0(1) + CInt(ColumnIndex) - 1
                Return Sheet.Rect(A0(0), c, A0(2), c)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Areas.Sum(Function(a) If(Kind = 2, 1, a(2) - a(0) + 1) * If(Kind = 1, 1, a(3) - a(1) + 1))
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return A0(0)
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return A0(1)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return Sheet.Rect(A0(0), 1, A0(2), MaxCol)
            End Get
        End Property

        Public Property Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Object
            Get
                Dim h = If(RowSize Is Nothing, A0(2) - A0(0) + 1, CInt(RowSize)), w = If(ColumnSize Is Nothing, A0(3) - A0(1) + 1, CInt(ColumnSize))
                Return Sheet.Rect(A0(0), A0(1), A0(0) + h - 1, A0(1) + w - 1)
            End Get
            Set(value As Object)
                CType(Resize(RowSize, ColumnSize), Range).Value = value
            End Set
        End Property

        Public ReadOnly Property Address(Optional RowAbsolute As Object = True, Optional ColumnAbsolute As Object = True) As String
            Get
                Dim rd = If(CBool(RowAbsolute), "$", ""), cd = If(CBool(ColumnAbsolute), "$", "")
                Dim one = Function(r As Integer, c As Integer) cd & ColName(c) & rd & r
                Return String.Join(",", Areas.Select(Function(a)
                                                         If a(0) = 1 And a(2) = MaxRow Then Return cd & ColName(a(1)) & ":" & cd & ColName(a(3))
                                                         If a(1) = 1 And a(3) = MaxCol Then Return rd & a(0) & ":" & rd & a(2)
                                                         If a(0) = a(2) And a(1) = a(3) Then Return one(a(0), a(1))
                                                         Return one(a(0), a(1)) & ":" & one(a(2), a(3))
                                                     End Function))
            End Get
        End Property

        ' xlUp = -4162 (also 3 as the code passes it), xlDown = -4121, xlToLeft = -4159, xlToRight = -4161
        Public ReadOnly Property [End](Direction As Object) As Range
            Get
                Dim d = CInt(Direction)
                Dim dr = If(d = 3 Or d = -4162, -1, If(d = 4 Or d = -4121, 1, 0)), dc = If(dr <> 0, 0, If(d = 1 Or d = -4159, -1, 1))
                Dim r = A0(0), c = A0(1)
                Dim full = Function(rr As Integer, cc As Integer) Not Sheet.X.Cell(rr, cc).IsEmpty(XLCellsUsedOptions.Contents)
                Dim inside = Function(rr As Integer, cc As Integer) rr >= 1 And rr <= MaxRow And cc >= 1 And cc <= MaxCol
                If Not inside(r + dr, c + dc) Then Return Sheet.Rect(r, c, r, c)
                If full(r, c) AndAlso full(r + dr, c + dc) Then
                    While inside(r + dr, c + dc) AndAlso full(r + dr, c + dc)
                        r += dr : c += dc
                    End While
                ElseIf dr = -1 AndAlso Not full(r, c) Then
                    Dim used = Sheet.X.Column(c).CellsUsed(XLCellsUsedOptions.Contents).Select(Function(x) x.Address.RowNumber).Where(Function(x) x < r)
                    r = If(used.Any(), used.Max(), 1)
                Else
                    r += dr : c += dc
                    While inside(r + dr, c + dc) AndAlso Not full(r, c)
                        r += dr : c += dc
                    End While
                End If
                Return Sheet.Rect(r, c, r, c)
            End Get
        End Property

        ' Excel's Value: a single cell gives its value (Nothing when empty), a block a 1-based 2-D array.
        Public Property Value As Object
            Get
                Dim a = A0
                If a(0) = a(2) And a(1) = a(3) Then Return CellValue(First())
                Dim arr = Array.CreateInstance(GetType(Object), {a(2) - a(0) + 1, a(3) - a(1) + 1}, {1, 1})
                For r = a(0) To a(2)
                    For c = a(1) To a(3)
                        arr.SetValue(CellValue(Sheet.X.Cell(r, c)), r - a(0) + 1, c - a(1) + 1)
                    Next
                Next
                Return arr
            End Get
            Set(value As Object)
                Write(value, False)
            End Set
        End Property

        Private Sub Write(value As Object, raw As Boolean)
            Dim arr = TryCast(value, Array)
            For Each p In Coords()
                If Sheet.ProtectContents AndAlso Sheet.X.Cell(p(0), p(1)).Style.Protection.Locked Then Fail("The cell or chart you're trying to change is on a protected sheet.")
            Next
            For Each a In Areas
                For r = a(0) To a(2)
                    For c = a(1) To a(3)
                        If arr Is Nothing Then
                            Typed(Sheet.X.Cell(r, c), value, raw)
                        ElseIf arr.Rank = 1 Then
                            ' Cells beyond a smaller array keep their old contents; Excel fills
                            ' them with #N/A.
                            If c - a(1) < arr.Length Then Typed(Sheet.X.Cell(r, c), arr.GetValue(arr.GetLowerBound(0) + c - a(1)), raw)
                        ElseIf r - a(0) < arr.GetLength(0) AndAlso c - a(1) < arr.GetLength(1) Then
                            Typed(Sheet.X.Cell(r, c), arr.GetValue(arr.GetLowerBound(0) + r - a(0), arr.GetLowerBound(1) + c - a(1)), raw)
                        End If
                    Next
                Next
            Next
            Sheet.Book.App.Changed(Me)
        End Sub

        Private Shared Function CellValue(c As IXLCell) As Object
            If c.IsEmpty(XLCellsUsedOptions.Contents) Then Return Nothing
            Dim v As Object
            Try
                v = c.Value
            Catch
                ' Any read failure gives the text "#VALUE!"; Excel returns cell errors as integer
                ' error codes.
                Return "#VALUE!"
            End Try
            Return v
        End Function

        ' As typing in Excel: "=..." is a formula, text stays text in an "@" cell, else numeric text becomes a Double.
        Private Shared Sub Typed(c As IXLCell, v As Object, raw As Boolean)
            If TypeOf v Is Range Then v = v.Value
            If v Is Nothing OrElse IsDBNull(v) OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then
                c.Clear(XLClearOptions.Contents)
                Return
            End If
            Dim text = raw OrElse c.Style.NumberFormat.Format = "@" OrElse c.Style.NumberFormat.NumberFormatId = 49
            If TypeOf v Is String Then
                Dim s = CStr(v), d As Double
                If text Then
                    c.SetValue(s)
                    c.DataType = XLDataType.Text
                ElseIf s.StartsWith("=") AndAlso s.Length > 1 Then
                    c.FormulaA1 = s.Substring(1)
                ElseIf Double.TryParse(s.Trim(), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, d) AndAlso Not Double.IsNaN(d) AndAlso Not Double.IsInfinity(d) Then
                    c.SetValue(d)
                Else
                    c.SetValue(s)
                    c.DataType = XLDataType.Text
                End If
            ElseIf TypeOf v Is Date Then
                c.SetValue(CDate(v))
            ElseIf TypeOf v Is Boolean Then
                c.SetValue(CBool(v))
            Else
                c.SetValue(CDbl(v))
            End If
        End Sub

        Public ReadOnly Property Text As String
            Get
                Dim v = CellValue(First())
                If v Is Nothing Then Return ""
                ' The format is applied however narrow the column is; Excel's Text gives "####"
                ' when the value does not fit.
                Return New ExcelNumberFormat.NumberFormat(CStr(NumberFormat)).Format(v, Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property

        Public Sub ClearContents()
            Value = Nothing
        End Sub

        Public Property Locked As Object
            Get
                Dim ls = Coords().Select(Function(p) Sheet.X.Cell(p(0), p(1)).Style.Protection.Locked).Distinct().ToList()
                ' Mixed locking gives Nothing here; Excel returns Null.
                Return If(ls.Count = 1, CObj(ls(0)), Nothing)
            End Get
            Set(value As Object)
                Styles(Sub(s) s.Protection.Locked = CBool(value), Nothing)
            End Set
        End Property

        Public Property NumberFormat As Object
            Get
                ' Only the first cell is read; Excel returns Null when the cells' formats differ.
                Dim f = First().Style.NumberFormat
                Return If(f.Format <> "", f.Format, If(f.NumberFormatId = 49, "@", "General"))
            End Get
            Set(value As Object)
                Styles(Sub(s) s.NumberFormat.Format = If(CStr(value) = "General", "", CStr(value)))
            End Set
        End Property

        Public WriteOnly Property NumberFormatLocal As Object
            Set(value As Object)
                ' The format code is stored as given, with no translation from local separators as
                ' Excel does.
                NumberFormat = value
            End Set
        End Property

        ' 1 general, 2 left, 3 centre, 4 right (old and xlHAlign values)
        Public WriteOnly Property HorizontalAlignment As Object
            Set(value As Object)
                Dim h = XLAlignmentHorizontalValues.General
                ' Justify, fill, distributed and the other styles fall back to General here.
                Select Case CInt(value)
                    Case 2, -4131 : h = XLAlignmentHorizontalValues.Left
                    Case 3, -4108 : h = XLAlignmentHorizontalValues.Center
                    Case 4, -4152 : h = XLAlignmentHorizontalValues.Right
                End Select
                Styles(Sub(s) s.Alignment.Horizontal = h)
            End Set
        End Property

        Public WriteOnly Property RowHeight As Object
            Set(value As Object)
                Sheet.Guard("AllowFormattingRows")
                For Each a In Areas
                    If a(0) = 1 And a(2) = MaxRow Then
                        Sheet.X.RowHeight = CDbl(value)
                        For Each r In Sheet.X.RowsUsed(XLCellsUsedOptions.All)
                            r.Height = CDbl(value)
                        Next
                    Else
                        Sheet.X.Rows(a(0), a(2)).Height = CDbl(value)
                    End If
                Next
            End Set
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Validation As Validation
            Get
                Return New Validation(Me)
            End Get
        End Property

        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return New FormatConditions(Me)
            End Get
        End Property

        Public Sub AutoFit()
            Sheet.Guard("AllowFormattingColumns")
            For Each a In Areas
                Sheet.X.Range(a(0), a(1), Math.Min(a(2), If(Sheet.X.LastRowUsed()?.RowNumber(), 1)), a(3)).Columns().ToList().ForEach(Sub(c) c.WorksheetColumn().AdjustToContents())
            Next
        End Sub

        Public Sub Merge(Optional Across As Object = Nothing)
            Sheet.Guard("AllowFormattingCells")
            ' Only the first area is merged, and Across is ignored; Excel with Across True merges
            ' each row separately.
            XRange(A0).Merge()
        End Sub

        Public Sub [Select]()
            ' The sheet is neither activated nor checked; Excel raises error 1004 when selecting
            ' on a sheet that is not active.
            Sheet.Sel = Me
        End Sub

        ' Shifts cells up (whole rows are deleted as rows); areas go bottom first so the others keep their place.
        Public Sub Delete(Optional Shift As Object = Nothing)
            ' Shift is ignored, so partial ranges always move up, and no SheetChange is raised;
            ' Excel shifts left on xlShiftToLeft and raises Change for deleted rows.
            Dim whole = Areas.All(Function(a) a(1) = 1 And a(3) = MaxCol)
            Sheet.Guard(If(whole, "AllowDeletingRows", Nothing))
            For Each a In Areas.OrderByDescending(Function(x) x(0))
                If a(1) = 1 And a(3) = MaxCol Then
                    Sheet.X.Rows(a(0), a(2)).Delete()
                Else
                    XRange(a).Delete(XLShiftDeletedCells.ShiftCellsUp)
                End If
            Next
        End Sub

        ' Inserts whole rows above (cells: shifts them down); the new rows take the format of the row above, as Excel does.
        Public Sub Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing)
            ' Shift and CopyOrigin are ignored: cells always move down and formats always come
            ' from above, even where Excel would copy from below, and no SheetChange is raised.
            Dim a = A0, n = a(2) - a(0) + 1
            If a(1) = 1 And a(3) = MaxCol Then
                Sheet.Guard("AllowInsertingRows")
                Sheet.X.Row(a(0)).InsertRowsAbove(n)
            Else
                Sheet.Guard()
                XRange(a).InsertRowsAbove(n)
            End If
            If a(0) > 1 Then
                Dim above = Sheet.X.Row(a(0) - 1)
                For r = a(0) To a(2)
                    Sheet.X.Row(r).Style = above.Style
                    Sheet.X.Row(r).Height = above.Height
                    For Each c In above.CellsUsed(XLCellsUsedOptions.All).Where(Function(x) x.Address.ColumnNumber >= a(1) And x.Address.ColumnNumber <= a(3))
                        Sheet.X.Cell(r, c.Address.ColumnNumber).Style = c.Style
                    Next
                Next
            End If
        End Sub

        ' Writes a recordset from this cell on, values as they come (late-bound: Fields.Count, Fields(i).Value, EOF, MoveNext).
        Public Function CopyFromRecordset(Data As Object, Optional MaxRows As Object = Nothing, Optional MaxColumns As Object = Nothing) As Integer
            ' MaxColumns is ignored, so every field is copied.
            Dim rows As New List(Of Object()), fc As Integer = Data.Fields.Count
            While Not CBool(Data.EOF) AndAlso (MaxRows Is Nothing OrElse rows.Count < CInt(MaxRows))
                rows.Add(Enumerable.Range(0, fc).Select(Function(i) Data.Fields(i).Value).ToArray())
                Data.MoveNext()
            End While
            If rows.Count = 0 Then Return 0
            Dim arr(rows.Count - 1, fc - 1) As Object
            For r = 0 To rows.Count - 1
                For c = 0 To fc - 1
                    arr(r, c) = rows(r)(c)
                Next
            Next
            Sheet.Rect(A0(0), A0(1), A0(0) + rows.Count - 1, A0(1) + fc - 1).Write(arr, True)
            Return rows.Count
        End Function

        Private Shared Function V(o As Object) As Object
            Return If(TypeOf o Is Range, CType(o, Range).Value, o)
        End Function
        Public Shared Operator =(a As Range, b As Object) As Boolean
            Return CompilerServices.Operators.ConditionalCompareObjectEqual(a.Value, V(b), False)
        End Operator
        Public Shared Operator <>(a As Range, b As Object) As Boolean
            Return Not CompilerServices.Operators.ConditionalCompareObjectEqual(a.Value, V(b), False)
        End Operator
        Public Shared Operator =(a As Object, b As Range) As Boolean
            Return CompilerServices.Operators.ConditionalCompareObjectEqual(V(a), b.Value, False)
        End Operator
        Public Shared Operator <>(a As Object, b As Range) As Boolean
            Return Not CompilerServices.Operators.ConditionalCompareObjectEqual(V(a), b.Value, False)
        End Operator

        ' IConvertible over the value, so CStr(rng), Val(rng), Len(rng) see the cell's value.
        Private ReadOnly Property Conv As IConvertible
            Get
                Return If(TryCast(Value, IConvertible), "")
            End Get
        End Property
        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return Conv.GetTypeCode()
        End Function
        Public Function ToBoolean(p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return Conv.ToBoolean(p)
        End Function
        Public Function ToChar(p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Conv.ToChar(p)
        End Function
        Public Function ToSByte(p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return Conv.ToSByte(p)
        End Function
        Public Function ToByte(p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return Conv.ToByte(p)
        End Function
        Public Function ToInt16(p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return Conv.ToInt16(p)
        End Function
        Public Function ToUInt16(p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return Conv.ToUInt16(p)
        End Function
        Public Function ToInt32(p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return Conv.ToInt32(p)
        End Function
        Public Function ToUInt32(p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return Conv.ToUInt32(p)
        End Function
        Public Function ToInt64(p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Conv.ToInt64(p)
        End Function
        Public Function ToUInt64(p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return Conv.ToUInt64(p)
        End Function
        Public Function ToSingle(p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Conv.ToSingle(p)
        End Function
        Public Function ToDouble(p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Conv.ToDouble(p)
        End Function
        Public Function ToDecimal(p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Conv.ToDecimal(p)
        End Function
        Public Function ToDateTime(p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return Conv.ToDateTime(p)
        End Function
        Public Overloads Function ToString(p As IFormatProvider) As String Implements IConvertible.ToString
            Return Conv.ToString(p)
        End Function
        Public Overrides Function ToString() As String
            Return Conv.ToString(Nothing)
        End Function
        Public Function ToType(t As Type, p As IFormatProvider) As Object Implements IConvertible.ToType
            Return Conv.ToType(t, p)
        End Function
    End Class
End Namespace
