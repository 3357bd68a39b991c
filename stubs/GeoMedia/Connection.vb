' Stand-in for the GeoMedia connection and pipe objects (Intergraph.GeoMedia.PClient.Connection,
' ConnectionClass, OriginatingPipe): a connection opens the warehouse file named by Location; a pipe gives
' the rows of one table, filtered by a WHERE text.
Namespace Intergraph.GeoMedia.PClient

    Public Class Connection

        Private database As GDatabase

        Public Property Location As String
        Public Property Mode As Integer
        ''' <summary>Only "Access.GDatabase" warehouses exist here.</summary>
        Public Property [Type] As String

        Public Sub Connect()
            If database IsNot Nothing Then Return
            Dim opened As New GDatabase
            opened.OpenDatabase(Location)
            database = opened
        End Sub

        Public Sub Disconnect()
            If database IsNot Nothing Then database.Close()
            database = Nothing
        End Sub

        Public Sub CreateOriginatingPipe(ByRef pipe As OriginatingPipe)
            If database Is Nothing Then Throw New InvalidOperationException("The connection is not connected.")
            pipe = New OriginatingPipe(database)
        End Sub

    End Class

    Public Class ConnectionClass
        Inherits Connection
    End Class

    Public Class OriginatingPipe

        Private ReadOnly database As GDatabase

        Public Property Table As String
        ''' <summary>A WHERE text, such as CODICEMAPPA='x'; empty for every row.</summary>
        Public Property Filter As String

        Friend Sub New(ByVal database As GDatabase)
            Me.database = database
        End Sub

        Public ReadOnly Property OutputRecordset As GRecordset
            Get
                Return New GRecordset(database, Table, Filter)
            End Get
        End Property

    End Class

End Namespace
