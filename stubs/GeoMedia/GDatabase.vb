' Stand-in for the GeoMedia Access warehouse objects (Intergraph.GeoMedia.PClient: GDatabase, GTableDefs,
' GTableDef, GFields, GField, GIndexes, GIndex). A warehouse is a SQLite file at the .mdb path; table
' definitions, fields and indexes are real SQLite tables, columns and indexes:
' - a column's declared type gives the field's Type: BIT 1, SMALLINT 3, INTEGER 4, DOUBLE 7, TEXT(size) 10,
'   LONGTEXT 12, GEOMETRY(subtype) 32 (subtype = the feature's GeometryType); NOT NULL is Required and
'   DEFAULT is DefaultValue (Attributes, AllowZeroLength and CoordSystemGUID are not kept in the file);
' - the index named Name of table T is stored as "T.Name", or "T.Name.primary" for a primary index.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Intergraph.GeoMedia.PClient

    <ProgId("Access.GDatabase")> Public Class GDatabase

        ''' <summary>The GeoMedia metadata tables every new warehouse holds (the same text opens data/Template.sql).</summary>
        Friend Const MetadataSql As String =
            "CREATE TABLE ""GAliasTable"" (""TableType"" TEXT(255) NOT NULL, ""TableName"" TEXT(255) NOT NULL);" & vbLf &
            "CREATE TABLE ""GCoordSystem"" (""CSGUID"" TEXT(38) NOT NULL, ""Name"" TEXT(255), ""Projection"" TEXT(255), ""Ellipsoid"" TEXT(255), ""SemiMajorAxis"" DOUBLE, ""InverseFlattening"" DOUBLE, ""OriginLatitude"" DOUBLE, ""CentralMeridian"" DOUBLE, ""ScaleFactor"" DOUBLE, ""FalseEasting"" DOUBLE, ""FalseNorthing"" DOUBLE);" & vbLf &
            "CREATE TABLE ""GSQLOperatorTable"" (""Operator"" TEXT(50) NOT NULL);" & vbLf &
            "CREATE TABLE ""ModificationLog"" (""ModificationNumber"" INTEGER NOT NULL, ""TableName"" TEXT(255), ""KeyValue"" TEXT(255), ""Type"" INTEGER);" & vbLf &
            "CREATE TABLE ""ModifiedTables"" (""TableName"" TEXT(255) NOT NULL);" & vbLf &
            "CREATE TABLE ""AttributeProperties"" (""IndexID"" INTEGER NOT NULL, ""IsKeyField"" BIT, ""FieldType"" INTEGER, ""FieldDescription"" TEXT(255));" & vbLf &
            "CREATE TABLE ""FieldLookup"" (""IndexID"" INTEGER NOT NULL, ""FeatureName"" TEXT(255) NOT NULL, ""FieldName"" TEXT(255) NOT NULL);" & vbLf &
            "CREATE TABLE ""GeometryProperties"" (""IndexID"" INTEGER NOT NULL, ""PrimaryGeometryFlag"" BIT, ""GeometryType"" INTEGER, ""GCoordSystemGUID"" TEXT(38));" & vbLf &
            "CREATE TABLE ""GFeatures"" (""FeatureName"" TEXT(255) NOT NULL, ""GeometryType"" INTEGER NOT NULL, ""PrimaryGeometryFieldName"" TEXT(255));"

        Private connection As SqliteConnection
        Private path As String

        ''' <summary>Makes the warehouse file with the metadata tables (locale is not used: SQLite text is Unicode).</summary>
        Public Sub CreateDatabase(ByVal name As String, ByVal locale As String, Optional ByVal options As Object = Nothing)
            If File.Exists(Sql.LocalPath(name)) Then Throw New IOException("Database already exists: " & name)
            Using cn As SqliteConnection = Sql.Open(name, False, False)
                Sql.Execute(cn, MetadataSql)
                Sql.Execute(cn, "INSERT INTO ""GAliasTable"" (""TableType"", ""TableName"") VALUES (?, ?)", "GCoordSystemTable", "GCoordSystem")
            End Using
        End Sub

        ''' <summary>
        ''' The exclusive and connect arguments are ignored in this stub, and only readOnlyMode
        ''' reaches SQLite. DAO and the Access GDatabase open the file for a single user when
        ''' exclusive is True.
        ''' </summary>
        Public Sub OpenDatabase(ByVal name As String, Optional ByVal exclusive As Object = Nothing, Optional ByVal readOnlyMode As Object = Nothing, Optional ByVal connect As Object = Nothing)
            Close()
            connection = Sql.Open(name, True, readOnlyMode IsNot Nothing AndAlso CBool(readOnlyMode))
            path = name
        End Sub

        Public Sub Close()
            If connection IsNot Nothing Then connection.Close()
            connection = Nothing
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return path
            End Get
        End Property

        Public ReadOnly Property GAliasTable As String
            Get
                Return "GAliasTable"
            End Get
        End Property

        Public ReadOnly Property GTableDefs As GTableDefs
            Get
                Return New GTableDefs(Me)
            End Get
        End Property

        Public Function CreateTableDef(Optional ByVal name As String = Nothing) As GTableDef
            Return New GTableDef(Me, name)
        End Function

        ''' <summary>source is a table name or a SELECT text; the type (dynaset, snapshot) is not used.</summary>
        Public Function OpenRecordset(ByVal source As String, Optional ByVal type As Object = Nothing, Optional ByVal options As Object = Nothing, Optional ByVal lockEdit As Object = Nothing) As GRecordset
            Return New GRecordset(Me, source, Nothing)
        End Function

        Friend ReadOnly Property Db As SqliteConnection
            Get
                If connection Is Nothing Then Throw New InvalidOperationException("The database is not open.")
                Return connection
            End Get
        End Property

    End Class

    ''' <summary>
    ''' This stub's collection offers only Append and enumeration. The DAO-style table definition
    ''' collection it imitates also has Count and Item by name or position.
    ''' </summary>
    Public Class GTableDefs
        Implements IEnumerable

        Private ReadOnly database As GDatabase

        Friend Sub New(ByVal database As GDatabase)
            Me.database = database
        End Sub

        ''' <summary>Creates the table with its fields, then its indexes.</summary>
        Public Sub Append(ByVal tableDef As GTableDef)
            tableDef.Create()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim result As New List(Of GTableDef)
            For Each row As Object() In Sql.Read(database.Db, "SELECT name FROM sqlite_master WHERE type = ? AND name NOT LIKE ? ORDER BY rowid", Nothing, "table", "sqlite%")
                result.Add(GTableDef.FromFile(database, CStr(row(0))))
            Next
            Return result.GetEnumerator()
        End Function

    End Class

    Public Class GTableDef

        Private ReadOnly database As GDatabase
        Friend Created As Boolean

        Public Property Name As String
        Public ReadOnly Property GFields As New GFields
        Public ReadOnly Property GIndexes As New GIndexes

        Friend Sub New(ByVal database As GDatabase, ByVal name As String)
            Me.database = database
            Me.Name = name
            GFields.Owner = Me
            GIndexes.Owner = Me
        End Sub

        Public Function CreateField(Optional ByVal name As String = Nothing, Optional ByVal type As Integer = 10, Optional ByVal size As Integer = 0) As GField
            Return New GField With {.Name = name, .Type = type, .Size = size}
        End Function

        Public Function CreateIndex(Optional ByVal name As String = Nothing) As GIndex
            Return New GIndex With {.Name = name}
        End Function

        Friend Sub Create()
            If Created Then Throw New InvalidOperationException("Table already exists: " & Name)
            Dim columns As New List(Of String)
            For Each field As GField In GFields
                columns.Add(field.ColumnSql())
            Next
            Sql.Execute(database.Db, "CREATE TABLE " & Sql.Quote(Name) & " (" & String.Join(", ", columns) & ")")
            Created = True
            For Each index As GIndex In GIndexes
                AddIndex(index)
            Next
        End Sub

        Friend Sub AddColumn(ByVal field As GField)
            Sql.Execute(database.Db, "ALTER TABLE " & Sql.Quote(Name) & " ADD COLUMN " & field.ColumnSql())
        End Sub

        Friend Sub AddIndex(ByVal index As GIndex)
            Dim columns As New List(Of String)
            For Each field As GField In index.GFields
                columns.Add(Sql.Quote(field.Name))
            Next
            ' A primary index becomes a plain unique index whose name ends in .primary, so its
            ' columns can still hold nulls here, while Access rejects a null in a primary key
            ' field.
            Sql.Execute(database.Db, "CREATE " & If(index.Unique Or index.Primary, "UNIQUE ", "") & "INDEX " &
                        Sql.Quote(Name & "." & index.Name & If(index.Primary, ".primary", "")) & " ON " & Sql.Quote(Name) &
                        " (" & String.Join(", ", columns) & ")")
        End Sub

        Friend Shared Function FromFile(ByVal database As GDatabase, ByVal name As String) As GTableDef
            Dim table As New GTableDef(database, name)
            For Each field As GField In Sql.Fields(database.Db, name)
                table.GFields.Append(field)
            Next
            Dim prefix As String = name & "."
            For Each row As Object() In Sql.Read(database.Db, "SELECT name, ""unique"" FROM pragma_index_list(?)", Nothing, name)
                Dim physical As String = CStr(row(0))
                If Not physical.StartsWith(prefix, StringComparison.Ordinal) Then Continue For
                Dim index As New GIndex With {.Name = physical.Substring(prefix.Length), .Unique = CLng(row(1)) = 1}
                If index.Name.EndsWith(".primary", StringComparison.Ordinal) Then
                    index.Primary = True
                    index.Name = index.Name.Substring(0, index.Name.Length - ".primary".Length)
                End If
                For Each column As Object() In Sql.Read(database.Db, "SELECT name FROM pragma_index_info(?) ORDER BY seqno", Nothing, physical)
                    index.GFields.Append(New GField With {.Name = CStr(column(0))})
                Next
                table.GIndexes.Append(index)
            Next
            table.Created = True
            Return table
        End Function

    End Class

    ''' <summary>Fields of a table definition, an index or a recordset: by name (any case) or by ordinal.</summary>
    Public Class GFields
        Implements IEnumerable

        Private ReadOnly items As New List(Of GField)
        Friend Owner As GTableDef

        Default Public ReadOnly Property Item(ByVal index As Object) As GField
            Get
                If TypeOf index Is String Then
                    For Each field As GField In items
                        If String.Equals(field.Name, CStr(index), StringComparison.OrdinalIgnoreCase) Then Return field
                    Next
                    Throw New ArgumentException("Item not found in this collection: " & CStr(index))
                End If
                Return items(CInt(index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        ''' <summary>On a table already in the warehouse, the column is added to it.</summary>
        Public Sub Append(ByVal field As GField)
            If Owner IsNot Nothing AndAlso Owner.Created Then Owner.AddColumn(field)
            items.Add(field)
        End Sub

        Friend Function IndexOf(ByVal name As String) As Integer
            Return items.IndexOf(Item(name))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function

    End Class

    Public Class GField

        Private ownValue As Object
        Friend Recordset As GRecordset
        Friend Ordinal As Integer

        Public Property Name As String
        Public Property [Type] As Integer
        Public Property Size As Integer
        Public Property Required As Boolean
        Public Property DefaultValue As String = ""
        Public Property Attributes As Integer
        Public Property AllowZeroLength As Boolean
        Public Property SubType As Integer
        Public Property CoordSystemGUID As Object

        ''' <summary>In a recordset: the pending AddNew value, else the current row's value.</summary>
        Public Property Value As Object
            Get
                If Recordset IsNot Nothing Then Return Recordset.GetValue(Ordinal)
                Return ownValue
            End Get
            Set(ByVal newValue As Object)
                If Recordset IsNot Nothing Then
                    Recordset.SetValue(Ordinal, newValue)
                Else
                    ownValue = newValue
                End If
            End Set
        End Property

        Friend Function ColumnSql() As String
            Dim declared As String
            Select Case [Type]
                Case 1 : declared = "BIT"
                Case 3 : declared = "SMALLINT"
                Case 4 : declared = "INTEGER"
                Case 7 : declared = "DOUBLE"
                ' SQLite does not enforce the length in TEXT(size), so a longer string is stored
                ' whole in this stub, while an Access text field rejects a value longer than its
                ' Size.
                Case 10 : declared = If(Size > 0, "TEXT(" & Size & ")", "TEXT")
                Case 12 : declared = "LONGTEXT"
                Case 32 : declared = "GEOMETRY(" & SubType & ")"
                ' Only the seven codes above map to a column here, and any other code throws. DAO
                ' and an Access warehouse also accept other field types, such as dates and
                ' binaries.
                Case Else : Throw New ArgumentException("Field type not supported: " & [Type])
            End Select
            Return Sql.Quote(Name) & " " & declared & If(Required, " NOT NULL", "") & If(DefaultValue <> "", " DEFAULT " & DefaultValue, "")
        End Function

        ''' <summary>A field from a column's declared type, NOT NULL flag and default text.</summary>
        Friend Shared Function FromColumn(ByVal name As String, ByVal declared As String, ByVal notNull As Boolean, ByVal defaultText As Object) As GField
            Dim field As New GField With {.Name = name, .Required = notNull}
            If defaultText IsNot Nothing AndAlso Not IsDBNull(defaultText) Then field.DefaultValue = CStr(defaultText)
            Dim m As Match = Regex.Match(declared, "^\s*(\w+)\s*(?:\(\s*(\d+)\s*\))?")
            Dim number As Integer = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0)
            Select Case m.Groups(1).Value.ToUpperInvariant()
                Case "BIT" : field.Type = 1
                Case "SMALLINT" : field.Type = 3
                Case "INTEGER" : field.Type = 4
                Case "DOUBLE" : field.Type = 7
                Case "TEXT" : field.Type = 10 : field.Size = number
                Case "LONGTEXT" : field.Type = 12
                Case "GEOMETRY" : field.Type = 32 : field.SubType = number
            End Select
            Return field
        End Function

    End Class

    Public Class GIndexes
        Implements IEnumerable

        Private ReadOnly items As New List(Of GIndex)
        Friend Owner As GTableDef

        Default Public ReadOnly Property Item(ByVal index As Object) As GIndex
            Get
                If TypeOf index Is String Then
                    For Each candidate As GIndex In items
                        If String.Equals(candidate.Name, CStr(index), StringComparison.OrdinalIgnoreCase) Then Return candidate
                    Next
                    Throw New ArgumentException("Item not found in this collection: " & CStr(index))
                End If
                Return items(CInt(index))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        ''' <summary>On a table already in the warehouse, the index is created at once.</summary>
        Public Sub Append(ByVal index As GIndex)
            If Owner IsNot Nothing AndAlso Owner.Created Then Owner.AddIndex(index)
            items.Add(index)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function

    End Class

    ''' <summary>Required and IgnoreNulls are kept but not enforced (SQLite's unique indexes already ignore nulls).</summary>
    Public Class GIndex
        Public Property Name As String
        Public Property IgnoreNulls As Boolean
        Public Property Primary As Boolean
        Public Property Unique As Boolean
        Public Property Required As Boolean
        Public ReadOnly Property GFields As New GFields

        Public Function CreateField(Optional ByVal name As String = Nothing) As GField
            Return New GField With {.Name = name}
        End Function
    End Class

    ''' <summary>The SQLite plumbing shared by the warehouse objects.</summary>
    Friend Module Sql

        ''' <summary>The callers build paths with a backslash: SQLite gets them with this system's separator.</summary>
        Friend Function LocalPath(ByVal name As String) As String
            Return name.Replace("\"c, IO.Path.DirectorySeparatorChar)
        End Function

        Friend Function Quote(ByVal identifier As String) As String
            Return """" & identifier.Replace("""", """""") & """"
        End Function

        Friend Function Open(ByVal name As String, ByVal mustExist As Boolean, ByVal readOnlyMode As Boolean) As SqliteConnection
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = LocalPath(name)
            builder("FailIfMissing") = mustExist
            builder("Read Only") = readOnlyMode
            builder("Synchronous") = "Off"
            Dim cn As New SqliteConnection(builder.ConnectionString)
            cn.Open()
            Return cn
        End Function

        ''' <summary>A command whose "?" placeholders take values by position (Nothing is NULL).</summary>
        Private Function Command(ByVal cn As SqliteConnection, ByVal text As String, ByVal values As Object()) As SqliteCommand
            Dim cmd As SqliteCommand = cn.CreateCommand()
            cmd.CommandText = text
            For Each v As Object In values
                Dim p As New SqliteParameter()
                p.Value = If(v, DBNull.Value)
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function

        Friend Sub Execute(ByVal cn As SqliteConnection, ByVal text As String, ByVal ParamArray values As Object())
            Using cmd As SqliteCommand = Command(cn, text, values)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Friend Function Scalar(ByVal cn As SqliteConnection, ByVal text As String, ByVal ParamArray values As Object()) As Object
            Using cmd As SqliteCommand = Command(cn, text, values)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>All rows of a query; names (when given) receives the column names.</summary>
        Friend Function Read(ByVal cn As SqliteConnection, ByVal text As String, ByVal names As List(Of String), ByVal ParamArray values As Object()) As List(Of Object())
            Dim rows As New List(Of Object())
            Using cmd As SqliteCommand = Command(cn, text, values)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    If names IsNot Nothing Then
                        For i As Integer = 0 To reader.FieldCount - 1
                            names.Add(reader.GetName(i))
                        Next
                    End If
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End Using
            Return rows
        End Function

        ''' <summary>The fields of a table, from its columns.</summary>
        Friend Function Fields(ByVal cn As SqliteConnection, ByVal table As String) As List(Of GField)
            Dim result As New List(Of GField)
            For Each row As Object() In Read(cn, "SELECT name, type, ""notnull"", dflt_value FROM pragma_table_info(?) ORDER BY cid", Nothing, table)
                result.Add(GField.FromColumn(CStr(row(0)), CStr(row(1)), CLng(row(2)) = 1, row(3)))
            Next
            Return result
        End Function

    End Module

End Namespace
