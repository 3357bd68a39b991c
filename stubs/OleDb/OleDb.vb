' Stand-in for System.Data.OleDb with the Jet provider (OleDbConnection, OleDbCommand, OleDbDataReader,
' OleDbParameterCollection, OleDbParameter, OleDbType), only the members CxfNorlebexConverter calls. Each SQL
' text goes unchanged to the SQLite file named by "Data Source=" in the connection string, through
' Mono.Data.Sqlite; "?" parameters are bound by position. No System.Data type appears in the public members,
' so callers need no reference to System.Data.
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection

        Private connection As SqliteConnection

        ''' <summary>Such as "Provider=...;Data Source=path;Persist Security Info=False": only Data Source is used.</summary>
        Public Property ConnectionString As String

        Public Sub Open()
            Dim path As String = Nothing
            For Each part As String In ConnectionString.Split(";"c)
                Dim equals As Integer = part.IndexOf("="c)
                If equals > 0 AndAlso part.Substring(0, equals).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then
                    path = part.Substring(equals + 1).Trim()
                End If
            Next
            If String.IsNullOrEmpty(path) Then Throw New InvalidOperationException("No Data Source in the connection string.")
            Dim builder As New SqliteConnectionStringBuilder()
            ' The callers build paths with a backslash: SQLite gets them with this system's separator.
            builder.DataSource = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            builder("FailIfMissing") = True
            connection = New SqliteConnection(builder.ConnectionString)
            connection.Open()
        End Sub

        Public Sub Close()
            If connection IsNot Nothing Then connection.Close()
            connection = Nothing
        End Sub

        Friend ReadOnly Property Db As SqliteConnection
            Get
                If connection Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
                Return connection
            End Get
        End Property

    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Function ExecuteReader() As OleDbDataReader
            Dim cmd As SqliteCommand = Prepare()
            Return New OleDbDataReader(cmd, cmd.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Parameters.Clear()
        End Sub

        ''' <summary>The text as given; each parameter, in order, fills the next "?".</summary>
        Private Function Prepare() As SqliteCommand
            If Connection Is Nothing Then Throw New InvalidOperationException("The command has no connection.")
            Dim cmd As SqliteCommand = Connection.Db.CreateCommand()
            cmd.CommandText = CommandText
            For Each p As OleDbParameter In Parameters.Items
                Dim positional As New SqliteParameter()
                positional.Value = If(p.Value, DBNull.Value)
                cmd.Parameters.Add(positional)
            Next
            Return cmd
        End Function

    End Class

    Public Class OleDbParameterCollection

        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Function Add(ByVal parameter As OleDbParameter) As OleDbParameter
            Items.Add(parameter)
            Return parameter
        End Function

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Return Add(New OleDbParameter With {.ParameterName = parameterName, .Value = value})
        End Function

    End Class

    Public Enum OleDbType
        [Integer] = 3
        [Double] = 5
    End Enum

    ''' <summary>Bound by its position only; OleDbType is kept, the value's own type is what SQLite stores.</summary>
    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property OleDbType As OleDbType
        Public Property Value As Object
    End Class

    Public Class OleDbDataReader

        Private ReadOnly command As SqliteCommand
        Private ReadOnly reader As SqliteDataReader

        Friend Sub New(ByVal command As SqliteCommand, ByVal reader As SqliteDataReader)
            Me.command = command
            Me.reader = reader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return reader.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return reader.FieldCount
            End Get
        End Property

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        ''' <summary>The current row's value of the named column (any case); DBNull for a null.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                For i As Integer = 0 To reader.FieldCount - 1
                    If String.Equals(reader.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then Return reader.GetValue(i)
                Next
                Throw New IndexOutOfRangeException(name)
            End Get
        End Property

        Public Function GetName(ByVal ordinal As Integer) As String
            Return reader.GetName(ordinal)
        End Function

        Public Sub Close()
            reader.Close()
            command.Dispose()
        End Sub

    End Class

End Namespace
