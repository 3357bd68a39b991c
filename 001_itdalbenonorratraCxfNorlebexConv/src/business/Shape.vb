' Exports the feature classes of a GeoMedia Access warehouse into a new folder beside the .mdb.
' CreaShape derives and creates that folder, opens one connection for text features, then walks
' the parallel arrays FeatureName, GeomName and GeomType, which must already be filled, for
' example by RicavaFeatureGeom reading GFeatures. Rows of type "33" are appended into a single
' TESTI.dxf through ExportTesti. Any other type except "-1" goes to EseguiExport, which opens its
' own connection per feature and writes a shapefile. Failures are written to file number
' fileLogComune and to logger, and COM objects are released in Finally blocks.
Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.ExportToAutoCAD
Imports System.IO

Namespace business
Public Class Shape
    ''' <summary>
    ''' Parallel arrays: index i in FeatureName, GeomName and GeomType all describe the same
    ''' GFeatures row.
    ''' </summary>
    Public FeatureName() As String
    Public GeomName() As String
    Public GeomType() As String
    ''' <summary>
    ''' File number used by PrintLine; it must refer to an open file before any method here runs, or
    ''' the error logging itself throws.
    ''' </summary>
    Public fileLogComune As Integer

    Public Sub CreaShape(ByVal pathMdb As String)
        Dim pathSh As String
        Dim AcadObject As Intergraph.GeoMedia.ExportToAutoCAD.ExportToAutoCADService = Nothing
        Dim AutoCADConn As Intergraph.GeoMedia.PClient.Connection = Nothing
        Dim i As Integer

        Try
            ' Example: "C:\dati\Comune.mdb" gives nomeMdb "Comune" and pathSh
            ' "C:\dati\Comune_SHAPE". A path with no backslash makes Substring(0, -1) throw, and
            ' the error is logged by the Catch below.
            Dim nomeMdb As String = pathMdb.Substring(pathMdb.LastIndexOf("\") + 1)
            nomeMdb = nomeMdb.Replace(".mdb", "")
            pathSh = pathMdb.Substring(0, pathMdb.LastIndexOf("\"))
            pathSh &= "\" + nomeMdb + "_SHAPE"
            ' pathSh is passed ByRef, so after this call it holds the folder actually created,
            ' which may carry a numeric suffix.
            creaCartellaShape(pathSh)

            AcadObject = CreateObject("GeoMedia.ExportToAutoCADService")

            AutoCADConn = AproConnAutocad(pathMdb)
            ' Without this connection nothing is exported, not even the shapefiles, but the
            ' Finally block still releases the export service.
            If AutoCADConn Is Nothing Then Exit Sub

            ' Counts successful text exports so that the first one creates TESTI.dxf and every
            ' later one appends to it.
            Dim iii As Integer = 0
            ' UBound fails on an array that was never filled, and the Catch then ends the whole
            ' loop.
            For i = 0 To UBound(FeatureName)
                If GeomType(i).Trim = "33" Then
                    ' An empty primary geometry field name falls back to "Geometry1" for text
                    ' features only.
                    If GeomName(i) = "" Then GeomName(i) = "Geometry1"
                    If ExportTesti(iii, FeatureName(i), GeomName(i), GeomType(i), pathSh + "\TESTI.dxf", AcadObject, AutoCADConn) Then iii += 1
                ElseIf GeomType(i).Trim <> "33" And GeomType(i).Trim <> "-1" Then
                    ' The table name is trimmed but the output file name is not. The GeomType
                    ' string is converted implicitly to Integer, so a non-numeric value throws and
                    ' stops the remaining features.
                    EseguiExport(pathMdb, FeatureName(i).Trim(), pathSh & "\" & FeatureName(i), GeomName(i), GeomType(i))
                End If
            Next
        Catch ex As Exception
            PrintLine(fileLogComune, "Errore: nella creazione dello Shape: " & ex.Message)
            logger.Error("Errore nella creazione dello Shape " + pathMdb + " (funzione CreaShape): " + ex.Message + "; " + ex.StackTrace)
        Finally
            If Not AutoCADConn Is Nothing Then
                AutoCADConn.Disconnect()
                If System.Runtime.InteropServices.Marshal.IsComObject(AutoCADConn) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(AutoCADConn)
                AutoCADConn = Nothing
            End If

            If Not AcadObject Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(AcadObject) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(AcadObject)
                AcadObject = Nothing
            End If
            i = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the table had records and the DXF export ran. i is the number of
    ''' earlier successes: 0 leaves Append unset so a new file is written, and any other value
    ''' appends.
    ''' </summary>
    Private Function ExportTesti(ByVal i As Integer, ByVal nomeTab As String, ByVal NomeGeom As String, ByVal TypeGeom As Integer, ByVal path As String, ByVal AcadObject As Object, ByVal ConnectionObj As Intergraph.GeoMedia.PClient.Connection) As Boolean
        Dim OriginatingPipeObj As Intergraph.GeoMedia.PClient.OriginatingPipe
        Dim ListaTesti As Intergraph.GeoMedia.PClient.GRecordset
        Dim nomeTab_1 As String
        ' Layer names are cut to 24 characters: a 24-character name stays whole, while a
        ' 30-character name keeps its first 24.
        If nomeTab.Length >= 25 Then
            nomeTab_1 = nomeTab.Substring(0, 24)
        Else
            nomeTab_1 = nomeTab
        End If
        Dim ret As Boolean = False

        Try
            ConnectionObj.CreateOriginatingPipe(OriginatingPipeObj)
            OriginatingPipeObj.Table = nomeTab
            ListaTesti = OriginatingPipeObj.OutputRecordset

            If ListaTesti.RecordCount <> 0 Then
                With AcadObject
                    .InputRecordset = ListaTesti
                    .OutputFileName = path
                    .InputGeometryFieldName = NomeGeom
                    .OutputFileType = 1
                    .LayerName = nomeTab_1
                    .Color = 7
                    ' Append is set only for later calls; the first write relies on the service's
                    ' own setting.
                    If i <> 0 Then .Append = True
                    .Execute()
                End With
                ret = True
            Else
                ret = False
            End If

            ListaTesti.Close()
            ' ListaTesti is closed only on this success path; the Finally block just drops the
            ' references.
            Return ret
        Catch ex As Exception
            PrintLine(fileLogComune, "Errore: nella creazione dello Shape (esportazione testi): " & nomeTab & "; " & ex.Message)
            logger.Error("Errore nella creazione dello Shape (esportazione testi) " + nomeTab + " (funzione ExportTesti): " + ex.Message + "; " + ex.StackTrace)
            Return False
        Finally
            ListaTesti = Nothing
            OriginatingPipeObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a connected GeoMedia Access connection, or Nothing after logging a failure. The
    ''' Return value is taken before Finally runs, so clearing the local there does not affect the
    ''' caller's reference.
    ''' </summary>
    Private Function AproConnAutocad(ByVal pathDBdef As String) As Intergraph.GeoMedia.PClient.Connection
        Dim ConnectionObj As Intergraph.GeoMedia.PClient.Connection

        ConnectionObj = New Intergraph.GeoMedia.PClient.Connection
        Try
            ConnectionObj.Location = pathDBdef
            ConnectionObj.Mode = 0
            ConnectionObj.Type = "Access.GDatabase"
            ConnectionObj.Connect()
            Return ConnectionObj
        Catch ex As Exception
            PrintLine(fileLogComune, "Errore: nella connessione autocad per testi Shape: " & ex.Message)
            logger.Error("Errore nella connessione autocad per testi shape (funzione AproConnAutocad): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            ConnectionObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads every GFeatures row through Jet OLE DB and grows the three arrays by one element per
    ''' row. With no rows, the arrays keep whatever they held before.
    ''' </summary>
    Private Sub RicavaFeatureGeom(ByVal pathDb As String)
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        Dim connection As OleDb.OleDbConnection
        Dim oleDbReader As OleDb.OleDbDataReader

        Try
            Dim i As Integer = 0

            Dim connectionString As String = _
                "Provider=Microsoft.Jet.OLEDB.4.0;" _
                    & "Data Source=" + pathDb + ";" _
                    & "Persist Security Info=False"

            connection = New OleDb.OleDbConnection()
            connection.ConnectionString = connectionString
            connection.Open()
            cmd.Connection = connection
            cmd.CommandText = "SELECT * FROM GFeatures"

            oleDbReader = cmd.ExecuteReader()

            If Not oleDbReader Is Nothing AndAlso oleDbReader.HasRows Then
                While oleDbReader.Read()
                    ' ReDim Preserve keeps earlier entries, so after n rows each array has indices
                    ' 0 to n-1.
                    ReDim Preserve FeatureName(i)
                    ReDim Preserve GeomName(i)
                    ReDim Preserve GeomType(i)
                    FeatureName(i) = CStr(oleDbReader("FeatureName"))
                    ' ToString turns a null geometry field name into an empty string, which
                    ' CreaShape later handles. CStr on a null FeatureName or GeometryType throws
                    ' instead.
                    GeomName(i) = oleDbReader("PrimaryGeometryFieldName").ToString()
                    GeomType(i) = CStr(oleDbReader("GeometryType"))
                    i += 1
                End While
            End If

            oleDbReader.Close()
            connection.Close()

        Catch ex As Exception
            If connection IsNot Nothing Then connection.Close()
            logger.Error("Errore nella creazione dello Shape " + pathDb + " (funzione RicavaFeatureGeom): " + ex.Message + "; " + ex.StackTrace)
            ' The original message and stack trace reach only the logger. The caller receives a
            ' plain exception without them.
            Throw New System.Exception
        Finally
            connection = Nothing
            cmd = Nothing
            oleDbReader = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' If the folder exists, suffixes accumulate. For example, X_SHAPE is tried, then X_SHAPE_1,
    ''' then X_SHAPE_1_2, and the caller's pathsh becomes the folder created. Errors are logged and
    ''' not rethrown.
    ''' </summary>
    Private Sub creaCartellaShape(ByRef pathsh As String)
        Dim dir As System.IO.DirectoryInfo
        Try
            Dim cont As Integer = 0
            If Directory.Exists(pathsh) Then
                Do
                    cont += 1
                    pathsh = pathsh & "_" & cont
                Loop While Directory.Exists(pathsh)
            End If
            ' If creation fails, pathsh keeps the attempted path and CreaShape carries on, so each
            ' later export fails and logs on its own.
            dir = Directory.CreateDirectory(pathsh)
        Catch ex As Exception
            PrintLine(fileLogComune, "Errore: nella creazione cartella Shape: " & ex.Message)
            logger.Error("Errore nella creazione della cartella per lo Shape " + pathsh + " (funzione creaCartellaShape): " + ex.Message + "; " + ex.StackTrace)
        Finally
            dir = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Exports a whole feature table to a shapefile at pathSh, which is the output folder plus the
    ''' feature name, with Append False. GeometrySubtype receives the GFeatures geometry type
    ''' unchanged. An empty table produces no file.
    ''' </summary>
    Public Sub EseguiExport(ByVal pathMdb As String, ByVal NomeTab As String, ByVal pathSh As String, ByVal CampoGeom As String, ByVal GeometrySubtype As Integer)
        Dim ShapeExporter As Object = Nothing
        Dim oCon As Intergraph.GeoMedia.PClient.Connection = New Intergraph.GeoMedia.PClient.Connection
        Dim ListaFeaFiltro As Intergraph.GeoMedia.PClient.GRecordset
        Dim OutPipe As Intergraph.GeoMedia.PClient.OriginatingPipe

        Try
            ShapeExporter = CreateObject("GeoMedia.ExportToShapeFileService")

            oCon.Location = pathMdb
            oCon.Mode = 0
            oCon.Type = "Access.GDatabase"
            oCon.Connect()

            oCon.CreateOriginatingPipe(OutPipe)
            OutPipe.Table = NomeTab
            ListaFeaFiltro = OutPipe.OutputRecordset

            If ListaFeaFiltro.RecordCount <> 0 Then
                With ShapeExporter
                    .InputRecordset = ListaFeaFiltro
                    .OutputFileName = pathSh
                    .InputGeometryFieldName = CampoGeom
                    .OutputGeometrySubtype = GeometrySubtype
                    .Append = False
                    .Execute()
                End With
            End If

        Catch ex As Exception
            PrintLine(fileLogComune, "Errore: nella creazione dello Shape: " & NomeTab & "; " & ex.Message)
            logger.Error("Errore nella creazione dello Shape " + NomeTab + " (funzione EseguiExport): " + ex.Message + "; " + ex.StackTrace)
        Finally
            ' Disconnect and the COM releases run whether the export succeeded, failed or found no
            ' records, because each call opens its own connection.
            oCon.Disconnect()
            If ShapeExporter IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(ShapeExporter) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ShapeExporter)
            If System.Runtime.InteropServices.Marshal.IsComObject(oCon) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oCon)
            ListaFeaFiltro = Nothing
            OutPipe = Nothing
            oCon = Nothing
            ShapeExporter = Nothing
        End Try
    End Sub

End Class
End Namespace
