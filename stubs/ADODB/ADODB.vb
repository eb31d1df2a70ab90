' Stands in for ADO (ADODB) on an Access file: the SQL goes to SQLite (Mono.Data.Sqlite) on the file that Data Source
' names, with Access's #date# literals and now() rewritten for SQLite.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ADODB
    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum
    Public Enum DataTypeEnum
        adInteger = 3
        adDouble = 5
        adVarWChar = 202
    End Enum
    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Class Connection
        Private db As SqliteConnection
        Private Shared ReadOnly Acc As New Regex("'[^']*'|#(\d{4}[-/]\d{1,2}[-/]\d{1,2})( \d{1,2}:\d{2}(:\d{2})?)?#|\bnow\(\)", RegexOptions.IgnoreCase)
        Public ReadOnly Property Errors As New List(Of Exception)
        Public ReadOnly Property State As ObjectStateEnum
            Get
                Return If(db Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
            End Get
        End Property

        ''' <summary>
        ''' UserID and Password are ignored here; ADO passes them to the provider.
        ''' </summary>
        Public Sub Open(ConnectionString As String, Optional UserID As String = "", Optional Password As String = "")
            Errors.Clear()
            If db IsNot Nothing Then Throw Fail(-2146824583, "Operation is not allowed when the object is open.")
            Dim f = Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value.Replace("\", "/")
            If Not IO.File.Exists(f) Then Throw Fail(-2147467259, "Could not find file '" & f & "'.")
            db = New SqliteConnection("Data Source=" & f)
            db.Open()
        End Sub

        ''' <summary>
        ''' Closing a closed connection does nothing here, while ADO raises an error.
        ''' </summary>
        Public Sub Close()
            db?.Dispose()
            db = Nothing
        End Sub

        Public Function Execute(CommandText As String) As Recordset
            Return Run(CommandText, Nothing)
        End Function
        Public Sub BeginTrans()
            Run("BEGIN", Nothing)
        End Sub
        Public Sub CommitTrans()
            Run("COMMIT", Nothing)
        End Sub
        Public Sub RollbackTrans()
            Run("ROLLBACK", Nothing)
        End Sub

        Friend Function Run(sql As String, ps As Parameters) As Recordset
            If db Is Nothing Then Throw Fail(-2146824584, "Operation is not allowed when the object is closed.")
            Try
                Using c As New SqliteCommand(Acc.Replace(sql, AddressOf ToSqlite), db)
                    If ps IsNot Nothing Then c.Parameters.AddRange(ps.Select(Function(p) New SqliteParameter With {.Value = p.Value}).ToArray())
                    Using r = c.ExecuteReader()
                        Return New Recordset(r)
                    End Using
                End Using
            Catch e As Exception
                Throw Fail(-2147217900, e.Message)
            End Try
        End Function

        Private Shared Function ToSqlite(m As Match) As String
            If m.Value.StartsWith("'") Then Return m.Value
            If Not m.Groups(1).Success Then Return "datetime('now','localtime')"
            Return Format(Date.Parse(m.Value.Trim("#"c), Globalization.CultureInfo.InvariantCulture), If(m.Groups(2).Success, "\'yyyy-MM-dd HH:mm:ss\'", "\'yyyy-MM-dd\'"))
        End Function

        Private Function Fail(n As Integer, msg As String) As Exception
            Fail = New COMException(msg, n)
            Errors.Add(Fail)
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly rows As New List(Of Object())
        Private pos As Integer
        Public ReadOnly Property Fields As New Fields

        Public Sub New()
        End Sub
        Friend Sub New(r As SqliteDataReader)
            For i = 0 To r.FieldCount - 1
                Fields.Add(New Field(Me, i, r.GetName(i)))
            Next
            While r.Read()
                Dim v(r.FieldCount - 1) As Object
                For i = 0 To r.FieldCount - 1 ' a declared REAL comes as Single: read it as the Double SQLite holds
                    v(i) = If(r.IsDBNull(i), DBNull.Value, If(r.GetFieldType(i) Is GetType(Single), Real(r, i), r.GetValue(i)))
                Next
                rows.Add(v)
            End While
        End Sub

        Private Shared Function Real(r As SqliteDataReader, i As Integer) As Object
            Try
                Return r.GetDouble(i)
            Catch ex As InvalidCastException ' text held in a REAL column comes back as text, as in Access
                Return r.GetString(i)
            End Try
        End Function

        Public ReadOnly Property BOF As Boolean
            Get
                Return rows.Count = 0
            End Get
        End Property
        Public ReadOnly Property EOF As Boolean
            Get
                Return pos >= rows.Count
            End Get
        End Property
        Public Sub MoveFirst()
            pos = 0
        End Sub
        ''' <summary>
        ''' At EOF this only moves further past the end; ADO raises an error there.
        ''' </summary>
        Public Sub MoveNext()
            pos += 1
        End Sub
        Friend Function Value(i As Integer) As Object
            Return rows(pos)(i)
        End Function

        ' Fields × rows from the current row on, as ADO gives them; leaves the recordset at EOF.
        Public Function GetRows() As Object
            Dim a(Fields.Count - 1, rows.Count - pos - 1) As Object
            For j = pos To rows.Count - 1
                For i = 0 To Fields.Count - 1
                    a(i, j - pos) = rows(j)(i)
                Next
            Next
            pos = rows.Count
            Return a
        End Function
    End Class

    Public Class Fields
        Inherits List(Of Field)
    End Class

    Public Class Field
        Private ReadOnly rs As Recordset, i As Integer
        Public ReadOnly Property Name As String
        Friend Sub New(rs As Recordset, i As Integer, name As String)
            Me.rs = rs : Me.i = i : Me.Name = name
        End Sub
        Public ReadOnly Property Value As Object
            Get
                Return rs.Value(i)
            End Get
        End Property
    End Class

    ' New SQL: CommandText with positional ? placeholders, bound in the order of Parameters.Append.
    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New Parameters
        ''' <summary>
        ''' Name, Direction and Size are dropped, and parameters bind by position only; ADO keeps
        ''' them on the Parameter.
        ''' </summary>
        Public Function CreateParameter(Name As String, Type As DataTypeEnum, Direction As ParameterDirectionEnum, Size As Integer, Value As Object) As Parameter
            Return New Parameter With {.Value = If(Type = DataTypeEnum.adVarWChar AndAlso Value IsNot Nothing AndAlso Not IsDBNull(Value), CStr(Value), Value)}
        End Function
        Public Function Execute() As Recordset
            Return ActiveConnection.Run(CommandText, Parameters)
        End Function
    End Class

    Public Class Parameters
        Inherits List(Of Parameter)
        Public Sub Append(p As Parameter)
            Add(p)
        End Sub
    End Class

    Public Class Parameter
        Public Property Value As Object
    End Class
End Namespace
