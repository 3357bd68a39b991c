' Stand-in for the GeoMedia recordset (Intergraph.GeoMedia.PClient.GRecordset) over a warehouse table or a
' SELECT text. Rows are read from the SQLite file when first needed; AddNew/Update inserts one row.
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

Namespace Intergraph.GeoMedia.PClient

    Public Class GRecordset

        ''' <summary>The error an Update raises when it breaks a unique index.</summary>
        Friend Const DuplicateKeyError As Integer = -2147218482

        Private ReadOnly database As GDatabase
        Private ReadOnly table As String
        Private ReadOnly query As String
        Private rows As List(Of Object())
        Private position As Integer
        Private pending As Object()
        Private pendingSet As Boolean()

        Public ReadOnly Property GFields As New GFields

        ''' <summary>source is a table name (filter: an optional WHERE text) or a SELECT text.</summary>
        Friend Sub New(ByVal database As GDatabase, ByVal source As String, ByVal filter As String)
            Me.database = database
            Dim names As New List(Of String)
            If source.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                query = source
                rows = Sql.Read(database.Db, query, names)
                For Each name As String In names
                    GFields.Append(New GField With {.Name = name})
                Next
            Else
                table = source
                query = "SELECT * FROM " & Sql.Quote(source) & If(String.IsNullOrEmpty(filter), "", " WHERE " & filter)
                For Each field As GField In Sql.Fields(database.Db, source)
                    GFields.Append(field)
                Next
                If GFields.Count = 0 Then Throw New ArgumentException("Table not found: " & source)
            End If
            Dim i As Integer = 0
            For Each field As GField In GFields
                field.Recordset = Me
                field.Ordinal = i
                i += 1
            Next
        End Sub

        ''' <summary>Starts a new row; a row still pending from an earlier AddNew is dropped.</summary>
        Public Sub AddNew()
            pending = New Object(GFields.Count - 1) {}
            pendingSet = New Boolean(GFields.Count - 1) {}
        End Sub

        ''' <summary>
        ''' Inserts the pending row. If it breaks a unique index, a COMException with DuplicateKeyError is thrown
        ''' and the row stays pending with its values.
        ''' </summary>
        Public Sub Update(Optional ByVal type As Object = Nothing, Optional ByVal force As Object = Nothing)
            If pending Is Nothing Then Throw New InvalidOperationException("Update without AddNew.")
            If table Is Nothing Then Throw New InvalidOperationException("The recordset is not updatable.")
            Dim columns As New List(Of String)
            Dim marks As New List(Of String)
            Dim values As New List(Of Object)
            For i As Integer = 0 To pending.Length - 1
                If pendingSet(i) Then
                    columns.Add(Sql.Quote(GFields(i).Name))
                    marks.Add("?")
                    values.Add(pending(i))
                End If
            Next
            Dim text As String = "INSERT INTO " & Sql.Quote(table) &
                If(columns.Count = 0, " DEFAULT VALUES", " (" & String.Join(", ", columns) & ") VALUES (" & String.Join(", ", marks) & ")")
            Try
                Sql.Execute(database.Db, text, values.ToArray())
            Catch ex As SqliteException When ex.Message.Contains("UNIQUE constraint failed")
                Throw New COMException(ex.Message, DuplicateKeyError)
            End Try
            pending = Nothing
            rows = Nothing
        End Sub

        ''' <summary>Rows the source gives now (a pending AddNew not counted).</summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return CInt(Sql.Scalar(database.Db, "SELECT COUNT(*) FROM (" & query & ")"))
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return position >= AllRows().Count
            End Get
        End Property

        ''' <summary>Reads the source again and stands on its first row.</summary>
        Public Sub MoveFirst()
            rows = Nothing
            position = 0
        End Sub

        ''' <summary>Up to numRows rows from the current one as array(field, row); the cursor moves past them.</summary>
        Public Function GetRows(Optional ByVal numRows As Integer = 1) As Object
            Dim n As Integer = Math.Max(0, Math.Min(numRows, AllRows().Count - position))
            Dim result(GFields.Count - 1, n - 1) As Object
            For r As Integer = 0 To n - 1
                For f As Integer = 0 To GFields.Count - 1
                    result(f, r) = rows(position + r)(f)
                Next
            Next
            position += n
            Return result
        End Function

        Public Sub Close()
            pending = Nothing
            rows = Nothing
        End Sub

        Friend Function AllRows() As List(Of Object())
            If rows Is Nothing Then rows = Sql.Read(database.Db, query, Nothing)
            Return rows
        End Function

        Friend Function GetValue(ByVal ordinal As Integer) As Object
            If pending IsNot Nothing Then Return pending(ordinal)
            If position >= AllRows().Count Then Throw New InvalidOperationException("No current record.")
            Return rows(position)(ordinal)
        End Function

        Friend Sub SetValue(ByVal ordinal As Integer, ByVal value As Object)
            If pending Is Nothing Then Throw New InvalidOperationException("Update or CancelUpdate without AddNew.")
            pending(ordinal) = value
            pendingSet(ordinal) = True
        End Sub

    End Class

End Namespace
