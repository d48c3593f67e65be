' Stand-in for the Microsoft.Data.SqlClient package, whose .NET Framework build needs Windows'
' native SNI and a SQL Server. It holds only the members that the program calls and hands the
' work on to SQLite through Mono.Data.Sqlite. The server name is a folder and each database a file
' <database>.db in it; a connection that names no database opens master.db. Only the T-SQL that the
' program sends and SQLite lacks is translated: TOP n, INFORMATION_SCHEMA.TABLES and .COLUMNS, and
' + between strings.
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Microsoft.Data.SqlClient

    Public Class SqlConnectionStringBuilder
        Inherits DbConnectionStringBuilder

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Friend Function Value(key As String) As String
            Dim v As Object = Nothing
            If TryGetValue(key, v) Then Return CStr(v)
            Return ""
        End Function
    End Class

    Public NotInheritable Class SqlException
        Inherits DbException

        Public ReadOnly Property Number As Integer

        Friend Sub New(number As Integer, message As String)
            MyBase.New(message)
            Me.Number = number
            HResult = -2146232060
        End Sub

        ' SQL Server's numbers for the errors that the program tells apart.
        Friend Shared Function FromSqlite(ex As SqliteException) As SqlException
            Dim m As Match = Regex.Match(ex.Message, "no such (column|table): (\S+)")
            ' Other SQLite errors keep SQLite's error code as Number, not the number SQL Server
            ' would give.
            If Not m.Success Then Return New SqlException(ex.ErrorCode, ex.Message)
            If m.Groups(1).Value = "column" Then Return New SqlException(207, $"Invalid column name '{m.Groups(2).Value}'.")
            Return New SqlException(208, $"Invalid object name '{m.Groups(2).Value}'.")
        End Function
    End Class

    Public Class SqlConnection
        Implements IDisposable

        Friend Inner As SqliteConnection
        Friend ReadOnly Readers As New List(Of SqlDataReader)

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String = ""

        Public ReadOnly Property DataSource As String
            Get
                Return New SqlConnectionStringBuilder(ConnectionString).Value("Data Source")
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Inner Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Open()
            Dim csb As New SqlConnectionStringBuilder(ConnectionString)
            Dim folder As String = csb.Value("Data Source").Replace("\"c, "/"c)
            If folder = "" OrElse Not Directory.Exists(folder) Then
                Throw New SqlException(53, "A network-related or instance-specific error occurred while establishing a connection to SQL Server. The server was not found or was not accessible.")
            End If
            Dim database As String = csb.Value("Initial Catalog")
            If database = "" Then database = "master"
            Dim file As String = Path.Combine(folder, database & ".db")
            If Not IO.File.Exists(file) Then
                Throw New SqlException(4060, $"Cannot open database ""{database}"" requested by the login. The login failed.")
            End If
            ' WAL lets several connections to one database read and write at the same time.
            Inner = New SqliteConnection("Data Source=" & file & ";Version=3;Journal Mode=WAL;Default Timeout=30")
            Inner.Open()
        End Sub

        ' As on SQL Server, closing a connection also closes its open readers.
        Public Sub Close()
            For Each r As SqlDataReader In Readers.ToArray()
                r.Close()
            Next
            If Inner IsNot Nothing Then Inner.Dispose()
            Inner = Nothing
        End Sub

        Public Function CreateCommand() As SqlCommand
            Return New SqlCommand("", Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class SqlParameter
        Public Property ParameterName As String
        Public Property SqlDbType As SqlDbType
        Public Property Value As Object

        ' Values as SQLite stores them: bit as 0 or 1, and a datetime as text that sorts and
        ' compares like SQL Server's datetime against a 'yyyy-MM-dd' literal.
        Friend Function SqliteValue() As Object
            Dim v As Object = Value
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If SqlDbType = SqlDbType.DateTime AndAlso TypeOf v Is String Then v = CDate(v)
            If TypeOf v Is Boolean Then Return If(CBool(v), 1, 0)
            If TypeOf v Is Date Then
                Dim d As Date = CDate(v)
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("yyyy-MM-dd"), d.ToString("yyyy-MM-dd HH:mm:ss"))
            End If
            Return v
        End Function
    End Class

    Public Class SqlParameterCollection
        Friend ReadOnly Items As New List(Of SqlParameter)

        Public Function Add(parameterName As String, sqlDbType As SqlDbType) As SqlParameter
            Dim p As New SqlParameter With {.ParameterName = parameterName, .SqlDbType = sqlDbType}
            Items.Add(p)
            Return p
        End Function

        ''' <summary>
        ''' The size is ignored, unlike SqlClient, which sets it on the parameter.
        ''' </summary>
        Public Function Add(parameterName As String, sqlDbType As SqlDbType, size As Integer) As SqlParameter
            Return Add(parameterName, sqlDbType)
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As SqlParameter
            ' Only a Date gets a type, DateTime; any other value becomes Variant, where SqlClient
            ' infers a type such as NVarChar from the value.
            Dim p As SqlParameter = Add(parameterName, If(TypeOf value Is Date, SqlDbType.DateTime, SqlDbType.Variant))
            p.Value = value
            Return p
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    Public Class SqlCommand
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(commandText As String, connection As SqlConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String = ""
        Public Property Connection As SqlConnection
        Public ReadOnly Property Parameters As New SqlParameterCollection

        Private Function Prepare() As SqliteCommand
            If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The command requires an open and available Connection. The connection's current state is closed.")
            End If
            ' As on SQL Server without MARS, a connection runs no command while a reader is open on it.
            If Connection.Readers.Count > 0 Then
                Throw New InvalidOperationException("There is already an open DataReader associated with this Connection which must be closed first.")
            End If
            Dim c As SqliteCommand = Connection.Inner.CreateCommand()
            ' Parameter names are matched without regard to case, as on SQL Server.
            c.CommandText = Regex.Replace(Translate(CommandText), "@\w+",
                Function(m)
                    Dim i As Integer = Parameters.Items.FindIndex(Function(p) String.Equals(p.ParameterName, m.Value, StringComparison.OrdinalIgnoreCase))
                    Return If(i < 0, m.Value, "@p" & i)
                End Function)
            For i As Integer = 0 To Parameters.Items.Count - 1
                c.Parameters.Add(New SqliteParameter("@p" & i, Parameters.Items(i).SqliteValue()))
            Next
            Return c
        End Function

        Private Shared Function Translate(sql As String) As String
            Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s", RegexOptions.IgnoreCase)
            ' TOP n is rewritten only when it starts the statement; a TOP further in goes to
            ' SQLite unchanged.
            If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
            sql = Regex.Replace(sql, "INFORMATION_SCHEMA\.TABLES",
                "(SELECT name COLLATE NOCASE AS TABLE_NAME, CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM sqlite_master WHERE type IN ('table','view') AND name NOT LIKE 'sqlite%')", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "INFORMATION_SCHEMA\.COLUMNS",
                "(SELECT m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table')", RegexOptions.IgnoreCase)
            ' A + becomes || only between a string literal and a parameter; any other + stays an
            ' arithmetic plus in SQLite.
            Return Regex.Replace(sql, "(?<=')\s*\+\s*(?=@)|(?<=@\w+)\s*\+\s*(?=')", " || ")
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Try
                Return New SqlDataReader(Prepare().ExecuteReader(), Connection)
            Catch ex As SqliteException
                Throw SqlException.FromSqlite(ex)
            End Try
        End Function

        Public Function ExecuteNonQuery() As Integer
            Try
                Using c As SqliteCommand = Prepare()
                    Return c.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw SqlException.FromSqlite(ex)
            End Try
        End Function

        Public Function ExecuteScalar() As Object
            Using r As SqlDataReader = ExecuteReader()
                If r.Read() Then Return r.Inner.GetValue(0)
                Return Nothing
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlDataReader
        Implements IDisposable

        Friend ReadOnly Inner As SqliteDataReader
        Private ReadOnly connection As SqlConnection

        Friend Sub New(inner As SqliteDataReader, connection As SqlConnection)
            Me.Inner = inner
            Me.connection = connection
            connection.Readers.Add(Me)
        End Sub

        Public Function Read() As Boolean
            Try
                Return Inner.Read()
            Catch ex As SqliteException
                Throw SqlException.FromSqlite(ex)
            End Try
        End Function

        Public ReadOnly Property HasRows As Boolean
            Get
                Return Inner.HasRows
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Return Inner(name)
            End Get
        End Property

        Public Function GetOrdinal(name As String) As Integer
            Return Inner.GetOrdinal(name)
        End Function

        Public Function IsDBNull(i As Integer) As Boolean
            Return Inner.IsDBNull(i)
        End Function

        Public Function GetString(i As Integer) As String
            Return Inner.GetString(i)
        End Function

        Public Function GetInt16(i As Integer) As Short
            Return Inner.GetInt16(i)
        End Function

        Public Function GetBoolean(i As Integer) As Boolean
            Return Inner.GetBoolean(i)
        End Function

        Public Sub Close()
            Inner.Close()
            connection.Readers.Remove(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class SqlDataAdapter
        Private ReadOnly command As SqlCommand

        Public Sub New(selectCommandText As String, selectConnection As SqlConnection)
            command = New SqlCommand(selectCommandText, selectConnection)
        End Sub

        Public Function Fill(dataSet As DataSet) As Integer
            Return Fill(dataSet, "Table")
        End Function

        ' Like SqlDataAdapter, opens a closed connection for the fill and closes it again.
        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Dim wasClosed As Boolean = command.Connection.State = ConnectionState.Closed
            If wasClosed Then command.Connection.Open()
            Try
                Using r As SqlDataReader = command.ExecuteReader()
                    Dim table As DataTable = If(dataSet.Tables.Contains(srcTable), dataSet.Tables(srcTable), dataSet.Tables.Add(srcTable))
                    ' When the table already has these columns, adding them again throws, where
                    ' SqlDataAdapter would reuse them and append the rows.
                    For i As Integer = 0 To r.Inner.FieldCount - 1
                        table.Columns.Add(r.Inner.GetName(i), r.Inner.GetFieldType(i))
                    Next
                    Dim values(r.Inner.FieldCount - 1) As Object
                    While r.Read()
                        r.Inner.GetValues(values)
                        table.Rows.Add(values)
                    End While
                    ' This counts every row of the table, not only the rows this fill added, as
                    ' SqlDataAdapter does.
                    Return table.Rows.Count
                End Using
            Finally
                If wasClosed Then command.Connection.Close()
            End Try
        End Function
    End Class

End Namespace
