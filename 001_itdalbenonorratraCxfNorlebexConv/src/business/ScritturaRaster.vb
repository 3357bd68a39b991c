' Writes one raster reference into the GC_RASTER feature table of the map database held by the
' InfoCXF object given to SetDatiCXF. ScriviElementoRaster builds the polygon outlining the
' raster's vertices in storage form (Pol) and computes its bounding rectangle (rett_geom). It then
' adds the record and pairs the rectangle with the table's record count in listRett. Pol and
' rett_geom pass data between the steps and are reset after each write. Unlike lines and symbols,
' raster records carry no inside/outside flag.
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports Intergraph.GeoMedia.PClient
Namespace business
Public Class ScritturaRaster

    ''' <summary>
    ''' File number for PrintLine error messages; it is also handed to the rectangle calculator.
    ''' </summary>
    Public log As Integer

    Public GeneralComune As DatiPerComune

    ''' <summary>
    ''' New on each ScriviElementoRaster call; after a successful write it holds one entry under
    ''' "GC_RASTER".
    ''' </summary>
    Private listRett As System.Collections.Specialized.ListDictionary

    Private rett_geom As DatiRettangoloIngombro

    ''' <summary>
    ''' Polygon geometry in storage form, filled by PredisponeGeometria and written by
    ''' ArchiviaRaster into the Geometry1 field.
    ''' </summary>
    Private Pol As Object

    Private datiCXF As InfoCXF

    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        datiCXF = odati
    End Sub

    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function

    Public Sub ScriviElementoRaster(ByVal rast As Caratt_Raster)

        '***** Inizializzazione lista contenente il rettangolo di ingombro

        listRett = New System.Collections.Specialized.ListDictionary

        ' The order matters: Pol must be filled before ArchiviaRaster writes it, and rett_geom
        ' must exist before its record count is set. Each step catches and logs its own errors; a
        ' failed geometry step is passed on, so the raster is not stored without its geometry.
        Try
            '        ***** PredisponeGeometria
            PredisponeGeometria(rast)

            '        ***** Rettangolo di ingombro
            Call CalcolaRettangoliIngombro(rast)

            '        ***** Aggiorna Record in GC_RASTER
            Call ArchiviaRaster(rast)
        Catch ex As Exception
            ' Only errors rethrown by PredisponeGeometria arrive here; in that case no record is
            ' added and listRett remains empty.
            logger.Error("Errore nella scrittura dell'elemento raster " & rast.NomeR & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoRaster): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: scrittura raster " & rast.NomeR & "; " & ex.Message)
        End Try

    End Sub
    '***************************************************************************************

    '***************************************************************************************
    'Definizione della geometria del raster
    Private Sub PredisponeGeometria(ByVal raster As Caratt_Raster)
        Dim vPOLEGEOM As Intergraph.GeoMedia.PBasic.PolygonGeometry = Nothing
        Dim objPOLEGEOMFACTORY As CreazioneGeometrieGeomedia = New CreazioneGeometrieGeomedia()
        Dim gssPolygon As Intergraph.GeoMedia.PClient.GeometryStorageService = Nothing

        Try
            ' The polygon comes from the raster's vertex coordinates, and the storage service
            ' converts it into the value later written to Geometry1.
            vPOLEGEOM = objPOLEGEOMFACTORY.Poligono_G(raster.Coord_VerticiRaster)
            gssPolygon = CreateObject("Geomedia.GeometryStorageService")
            gssPolygon.GeometryToStorage(vPOLEGEOM, Pol)
        Catch exP As Exception
            logger.Error("Errore nel predisporre la geometria  dell'elemento raster " & raster.NomeR & " del file: " & datiCXF.NomeFile & " (funzione PredisponeGeometria): " & exP.Message & "; " & exP.StackTrace)
            PrintLine(log, "Errore: nel predisporre la geometria del riferimento raster " & raster.NomeR & " ;" & exP.Message)
            ' Rethrown so the caller does not go on to store a record whose geometry was never
            ' produced.
            Throw
        Finally
            If Not gssPolygon Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(gssPolygon) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(gssPolygon)
                gssPolygon = Nothing
            End If
            If Not vPOLEGEOM Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(vPOLEGEOM) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(vPOLEGEOM)
                vPOLEGEOM = Nothing
            End If
            objPOLEGEOMFACTORY = Nothing
        End Try


    End Sub

    Private Sub CalcolaRettangoliIngombro(ByVal raster As Caratt_Raster)

        ' Set before the Try, so a failed calculation leaves an empty rectangle that
        ' ArchiviaRaster can still fill with the record count.
        rett_geom = New DatiRettangoloIngombro
        Dim objDefinizioneRettangolo As New DefinizioneRettangoloIngombro

        'settaggio interno del log
        objDefinizioneRettangolo.filelogcomune = log
        Try
            'recupero delle coordinate estreme riquadro dell'entità
            rett_geom = objDefinizioneRettangolo.DefiniscoRettangoloIngombro(raster.Coord_VerticiRaster)
        Catch exd As Exception
            logger.Error("Errore nel calcolo rettangolo ingombro  dell'elemento raster " & raster.NomeR & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & exd.Message & "; " & exd.StackTrace)
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro del riferimento raster " & raster.NomeR & " ;" & exd.Message)
            Exit Sub
        Finally
            objDefinizioneRettangolo = Nothing
        End Try

    End Sub


    '***************************************************************************************
    '*  Questa funzione restituisce la lista dei rettangoli di ingombro
    Public Function ReturnRettangoloIngombro() As System.Collections.Specialized.ListDictionary
        ' Gives the caller the rectangle list from the most recent call; it is Nothing if no
        ' raster has been written yet.
        Return listRett
    End Function

    '***************************************************************************************
    'funzione che si occupa della scrittura della feature raster nel database
    Private Sub ArchiviaRaster(ByVal raster As Caratt_Raster)

        Dim rstRaster As Intergraph.GeoMedia.PClient.GRecordset
        rstRaster = datiCXF.MdbCXF.listaFeature.item("GC_RASTER").RecSet

        Try
            rstRaster.AddNew()
            rstRaster.GFields("Geometry1").Value = Pol

            ' CODICEMAPPA takes the first 11 characters of the file name, or the whole name if it
            ' is shorter.
            rstRaster.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
            rstRaster.GFields("IDMAPPA").Value = datiCXF.IDmappa
            rstRaster.GFields("NOMERASTER").Value = raster.NomeR
            ' The ID joins the file name without its four-character ending to the raster counter
            ' formatted as six digits; for example, NriferimentoRaster 7 adds "000007". The
            ' counter is read but not incremented here.
            rstRaster.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.NriferimentoRaster, "000000")
            rstRaster.Update()

            ' RecordCount is taken after Update, so it counts the record just added.
            rett_geom.numRecord = rstRaster.RecordCount
            listRett.Add("GC_RASTER", rett_geom)

        Catch ex As Exception
            logger.Error("Errore nella scrittura  dell'elemento raster " & raster.NomeR & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaRaster): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Raster " & raster.NomeR & " del file: " & datiCXF.NomeFile & " " & ex.Message)
        Finally
            ' Reset in every case, so the next raster starts without leftover geometry or
            ' rectangle.
            rstRaster = Nothing
            Pol = Nothing
            rett_geom = Nothing
        End Try

    End Sub

End Class
End Namespace
