' Exports the feature tables of an Access geodatabase (.mdb) into one DXF file next to it, using
' the GeoMedia ExportToAutoCAD service over a PClient connection. CreazioneDxf builds the output
' path and writes the sheet-boundary layer first without appending. It then reconnects once per
' sheet code to append that sheet's filtered layers, and finally appends the other tables whole.
' The two export helpers read a table through an originating pipe, skip tables with no records,
' and take the line-type file from pathLin. They log failures to filelogcomune and rethrow, so
' pathLin and filelogcomune must be set before CreazioneDxf is called.
Imports Intergraph.GeoMedia.PClient
Imports Intergraph.GeoMedia.ExportToAutoCAD

Namespace business
Public Class gestioneDXF

#Region "variab globali"
    ''' <summary>
    ''' file log comune a tutti
    ''' </summary>
    Public filelogcomune As Integer
    ''' <summary>
    ''' path file Lin contenente i tipi di linea
    ''' </summary>
    Public pathLin As String
#End Region

#Region "Procedure di creazione dxf"

    ''' <summary>
    ''' Crea i file .DXF che verranno poi convertiti automaticamente in .DWG
    ''' </summary>
    ''' <param name="pathDBdef">Path del database .MDB che contiene il foglio da convertire in DXF</param>
    Public Sub CreazioneDxf(ByVal ElencoFogli As String(), ByVal pathDBdef As String)

        Dim ObjdxfService As Intergraph.GeoMedia.ExportToAutoCAD.ExportToAutoCADService = Nothing
        Dim oggetto As Object
        ' Created at declaration, so the Finally block always has a connection to disconnect and
        ' release, even when CreateObject fails first.
        Dim GeoConnection As Intergraph.GeoMedia.PClient.Connection = New ConnectionClass
        Dim pathdxf As String
        Dim pathdxfok As String
        Dim pathdxfboth As String


        Try
            ' Example: "C:\dati\A123.mdb " becomes "C:\dati\A123.dxf " after Replace, then
            ' "C:\dati\A123.dxf" after Trim, and "C:\dati\A123" after cutting the last four
            ' characters; ".dxf" is added back at each export. Because the tail is cut anyway, an
            ' upper-case ".MDB" name still yields a .dxf path. A path shorter than four characters
            ' makes Remove throw, which the Catch below logs.
            pathdxf = pathDBdef.Replace(".mdb", ".dxf")
            pathdxfok = pathdxf.Trim(" "c)
            pathdxfboth = pathdxfok.Remove(pathdxfok.Length - 4, 4)


            ' Late-bound creation by ProgID; if the service is not registered this throws and the
            ' whole export ends in the Catch.
            ObjdxfService = CType(CreateObject("GeoMedia.ExportToAutoCADService"), Intergraph.GeoMedia.ExportToAutoCAD.ExportToAutoCADService)


            With GeoConnection
                .Location = pathDBdef
                .Mode = 0
                .Type = "Access.GDatabase"
                .Connect()
            End With

            ' Append is False only in this call, so the sheet-boundary layer must be written
            ' first, before any appending export.
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_FOGLIO", "CONFINI_FOGLIO", "Geometry1", 1, True, False)
            GeoConnection.Disconnect()

            ' The connection is closed and there is a one-second (1000 ms) pause before each batch
            ' of exports; the same disconnect, pause and reconnect pattern is repeated around
            ' every sheet.
            System.Threading.Thread.Sleep(1000)

            ' ElencoFogli must not be Nothing, or UBound throws and nothing after this point is
            ' exported. An empty array gives UBound -1, so the loop is skipped and only the
            ' non-sheet layers follow.
            For indfogl As Integer = 0 To UBound(ElencoFogli)
                Dim foglio As String = ElencoFogli(indfogl)
                GeoConnection.Connect()
                'Export delle singole feature di primo livello non legate mappa
                ExportSingolaFeaturePerFoglio(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_ACQUA", "ACQUE_" & foglio, "Geometry1", 5, foglio, True)
                ExportSingolaFeaturePerFoglio(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_EDIFICIO", "EDIFICI_" & foglio, "Geometry1", 2, foglio, True)
                ExportSingolaFeaturePerFoglio(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_PARTICELLA", "PARTICELLE_" & foglio, "Geometry1", 3, foglio, True)
                ExportSingolaFeaturePerFoglio(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_STRADA", "STRADE_" & foglio, "Geometry1", 9, foglio, True)
                ' Building texts read their geometry from the "Offset" column rather than
                ' "Geometry1"; text layers pass False so no line type is set.
                ExportSingolaFeaturePerFoglio(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOEDIFICIO", "TESTO_EDIFICIO_" & foglio, "Offset", 4, foglio, False)
                ExportSingolaFeaturePerFoglio(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOPARTICELLA", "TESTO_PARTIC_" & foglio, "Geometry1", 3, foglio, False)
                GeoConnection.Disconnect()
                System.Threading.Thread.Sleep(1000)
            Next

            System.Threading.Thread.Sleep(1000)
            GeoConnection.Connect()
            ' From here on every table is exported whole, without a sheet filter, and appended to
            ' the same file.
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_LIBRETTO", "LIBRETTO", "Geometry1", 4, True, True)

            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_LINEA", "LINEA", "Geometry2", 4, True, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_LINEACOLLACQUA", "LINEA_COLL_ACQUA", "Geometry1", 7, True, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_LINEACOLLEDIFICIO", "LINEA_COLL_EDIFICIO", "Geometry1", 7, True, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_LINEACOLLFOGLIO", "LINEA_COLL_FOGLIO", "Geometry1", 7, True, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_LINEACOLLPARTICELLA", "LINEA_COLL_PARTICELLA", "Geometry1", 7, True, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_LINEACOLLSTRADA", "LINEA_COLL_STRADA", "Geometry1", 7, True, True)
            ' Points, symbols and texts pass ConLinetype False, so they keep whatever line-type
            ' settings the shared service object already holds from earlier calls.
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_PUNTOFIDUCIALE", "PUNTO_FIDUCIALE", "Geometry1", 1, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_RASTER", "RIFERIMENTO_RASTER", "Geometry1", 4, True, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GC_SIMBOLO", "SIMBOLO", "Geometry1", 6, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOFOGLIO", "TESTO_FOGLIO", "Geometry1", 30, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOACQUA", "TESTO_ACQUE", "Geometry1", 5, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOACQUAAT", "TESTO_ACQUEAT", "Geometry1", 132, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOSTRADA", "TESTO_STRADE", "Geometry1", 254, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOSTRADAAT", "TESTO_STRADEAT", "Geometry1", 253, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_DIRITTODISUPERFICIE", "DIRITTO_SUPERFICIE", "Geometry1", 6, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_CENTPARTRASTER", "CENTROIDE_PARTICRASTER", "Geometry1", 241, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTO", "TESTO", "Geometry1", 7, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOEDIFICIOAT", "TESTO_EDIFICIOAT", "Offset", 82, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOPARTICELLAAT", "TESTO_PARTICELLA_AT", "Geometry1", 2, False, True)
            ExportSingolaFeature(ObjdxfService, GeoConnection, pathdxfboth & ".dxf", "GCN_TESTOPUNTOFIDUCIALE", "TESTO_PUNTOFIDUCIALE", "Geometry1", 31, False, True)

            GeoConnection.Disconnect()

            ' Setting both variables to Nothing right after release makes the IsNot Nothing checks
            ' in Finally skip a second Disconnect and release on the success path.
            If System.Runtime.InteropServices.Marshal.IsComObject(ObjdxfService) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjdxfService)
            If System.Runtime.InteropServices.Marshal.IsComObject(GeoConnection) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(GeoConnection)
            GeoConnection = Nothing
            ObjdxfService = Nothing
            System.Threading.Thread.Sleep(1000)

        Catch ex As Exception
            ' Helper failures arrive here as a bare Exception, so the table name and the real
            ' message are only in the line the helper already logged. Return swallows the error,
            ' so the caller gets no sign that the export stopped part-way.
            PrintLine(filelogcomune, "Errore: nella creazione del dxf: " & ex.Message)
            Return
        Finally
            If GeoConnection IsNot Nothing Then
                GeoConnection.Disconnect()
                If System.Runtime.InteropServices.Marshal.IsComObject(GeoConnection) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(GeoConnection)
                GeoConnection = Nothing
            End If
            If ObjdxfService IsNot Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(ObjdxfService) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjdxfService)
                ObjdxfService = Nothing
            End If
            pathdxf = vbNullString
            pathdxfok = vbNullString
            pathdxfboth = vbNullString
            oggetto = Nothing
            GeoConnection = Nothing
            ObjdxfService = Nothing

        End Try
    End Sub

    ''' <summary>
    ''' Export della singola feature del db
    ''' </summary>
    ''' <param name="AcadObject">variabile che punta al servizio dell'export acad</param>
    ''' <param name="ConnectionObj">variaile che punta alla gConection </param>
    ''' <param name="path">path del dxf</param>
    ''' <param name="NomeTabella">nome della tabella da esportare</param>
    ''' <param name="NomeLayer">nome del layer assegnato alla tabella esportata</param>
    ''' <param name="CampoGeom">nome della colonna che contiene i valore della geometria</param>
    Private Sub ExportSingolaFeature(ByVal AcadObject As Object, ByVal ConnectionObj As Intergraph.GeoMedia.PClient.Connection, _
                                         ByVal path As String, ByVal NomeTabella As String, ByVal NomeLayer As String, ByVal CampoGeom As String, _
                                         ByVal colore As Integer, ByVal ConLinetype As Boolean, ByVal appendere As Boolean)
        Dim grs As Intergraph.GeoMedia.PClient.GRecordset
        Dim opp As Intergraph.GeoMedia.PClient.OriginatingPipe

        
        Try
            ' The pipe is returned through the argument; setting Table afterwards selects the
            ' whole table as the pipe's output.
            ConnectionObj.CreateOriginatingPipe(opp)
            opp.Table = NomeTabella
            grs = opp.OutputRecordset

            ' Tables with no records add no layer and leave the DXF untouched.
            If grs.RecordCount <> 0 Then
                With AcadObject
                    If ConLinetype Then
                        ' The line-type file comes from the shared pathLin field, which must point
                        ' to an existing .lin file before any export with ConLinetype True.
                        .LineTypesFileName = pathLin
                        .LineTypeName = "CONTINUOUS"
                    End If
                    .InputRecordset = grs
                    .OutputFileName = path
                    .InputGeometryFieldName = CampoGeom
                    .OutputFileType = 1
                    .LayerName = NomeLayer
                    .Color = colore
                    ' Append False replaces any existing file content with this layer; True adds
                    ' the layer to the file.
                    .Append = appendere
                    .Execute()
                End With
            End If

            grs.Close()
        Catch ex As Exception
            ' grs is still Nothing if the pipe or its recordset failed, so it is only closed when
            ' it was actually obtained.
            If grs IsNot Nothing Then grs.Close()
            PrintLine(filelogcomune, "Errore: nell'export di " & NomeTabella & " : " & ex.Message)
            ' Rethrowing stops CreazioneDxf at this table; every layer not yet exported is left
            ' out of the DXF.
            Throw New Exception
        Finally
            grs = Nothing
            opp = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Export della singola feature del db con prima una applicazione di filtro sul valore id del foglio e quindi 
    ''' </summary>
    ''' <param name="AcadObject">variabile che punta al servizio dell'export acad</param>
    ''' <param name="ConnectionObj">variaile che punta alla gConection </param>
    ''' <param name="path">path del dxf</param>
    ''' <param name="NomeTabella">nome della tabella da esportare</param>
    ''' <param name="NomeLayer">nome del layer assegnato alla tabella esportata</param>
    ''' <param name="CampoGeom">nome della colonna che contiene i valore della geometria</param>
    Private Sub ExportSingolaFeaturePerFoglio(ByVal AcadObject As Object, ByVal ConnectionObj As Intergraph.GeoMedia.PClient.Connection, _
                                         ByVal path As String, ByVal NomeTabella As String, ByVal NomeLayer As String, ByVal CampoGeom As String, _
                                         ByVal colore As Integer, ByVal foglio As String, ByVal ConLinetype As Boolean)
        Dim grs As Intergraph.GeoMedia.PClient.GRecordset
        Dim opp As Intergraph.GeoMedia.PClient.OriginatingPipe

        Try
            ConnectionObj.CreateOriginatingPipe(opp)
            opp.Table = NomeTabella
            ' The sheet code is quoted as a string literal with single quotes doubled, e.g. foglio
            ' "D'A1" gives CODICEMAPPA='D''A1'.
            opp.Filter = "CODICEMAPPA='" + Replace(foglio, "'", "''") + "'"
            grs = opp.OutputRecordset

            If grs.RecordCount <> 0 Then
                With AcadObject
                    If ConLinetype Then
                        .LineTypesFileName = pathLin
                        .LineTypeName = "CONTINUOUS"
                    End If
                    .InputRecordset = grs
                    .OutputFileName = path
                    .InputGeometryFieldName = CampoGeom
                    .OutputFileType = 1
                    .LayerName = NomeLayer
                    .Color = colore
                    ' Always appends, so per-sheet layers depend on the file having been started
                    ' by the boundary export in CreazioneDxf.
                    .Append = True
                    .Execute()
                End With
            End If

            grs.Close()
        Catch ex As Exception
            If grs IsNot Nothing Then grs.Close()
            PrintLine(filelogcomune, "Errore: nell'export di " & NomeTabella & " : " & ex.Message)
            Throw New Exception
        Finally
            grs = Nothing
            opp = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fornisce l'elenco dei layer ce devinino la chiusura del Dxf 
    ''' </summary>
    ''' <returns>l'array di stringhe</returns>
    Private Function DefLayerChiusura() As String()
        ' Bound 5 gives six entries, indices 0 to 5. Entries ending in "_" are the prefixes of the
        ' per-sheet layer names built in CreazioneDxf, without the sheet code.
        Dim arrayLayer(5) As String

        arrayLayer(0) = "CONFINI_FOGLIO"
        arrayLayer(1) = "ACQUE_"
        arrayLayer(2) = "EDIFICI_"
        arrayLayer(3) = "PARTICELLE_"
        arrayLayer(4) = "STRADE_"
        arrayLayer(5) = "RIFERIMENTO_RASTER"

        Return arrayLayer

    End Function
#End Region

End Class
End Namespace
