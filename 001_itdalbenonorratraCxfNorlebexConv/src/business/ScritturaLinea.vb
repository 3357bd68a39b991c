' Writes one line element into the GC_LINEA feature table of the map database held by the InfoCXF
' object, which SetDatiCXF must supply before ScriviElementoLinea runs. For each line,
' ScriviElementoLinea turns the polyline coordinates into GeoMedia storage form in Plin and
' computes the bounding rectangle into rett_lin. It then adds the record and stores the rectangle,
' with the table's record count, in listRett. Plin and rett_lin carry state between these steps
' and are cleared after every write, so an instance handles lines one at a time and callers read
' the outcome through ReturnRettangoloIngombro.
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports Intergraph.GeoMedia.PClient
Namespace business
Public Class ScritturaLinea

    ''' <summary>
    ''' File number, opened by the caller, that PrintLine writes error messages to; it is also
    ''' passed to the rectangle calculator.
    ''' </summary>
    Public log As Integer

    Public GeneralComune As DatiPerComune

    ''' <summary>
    ''' Rebuilt on every ScriviElementoLinea call; it holds at most one entry, keyed "GC_LINEA", and
    ''' stays empty when the record was not written.
    ''' </summary>
    Private listRett As System.Collections.Specialized.ListDictionary

    Private rett_lin As DatiRettangoloIngombro

    Private Plin As Object

    Private datiCXF As InfoCXF

    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        datiCXF = odati
    End Sub

    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function

    Public Sub ScriviElementoLinea(ByVal line As Caratt_Linea)

        '***** Inizializzazione lista contenente il rettangolo di ingombro

        listRett = New System.Collections.Specialized.ListDictionary

        ' Plin must be filled before ArchiviaLinea writes it, and rett_lin must exist before its
        ' record count is set. Each step catches and logs its own errors; a failed geometry step is
        ' passed on, so the line is not stored without its geometry.
        Try
            '        ***** PredisponeGeometria
            PredisponeGeometria(line)

            '        ***** Rettangolo di ingombro
            Call CalcolaRettangoliIngombro(line)

            '        ***** Aggiorna Record in GC_LINEA
            Call ArchiviaLinea(line)
        Catch ex As Exception
            ' Reached only by errors rethrown from PredisponeGeometria, because the other two
            ' steps handle their own; ArchiviaLinea is then skipped and listRett stays empty.
            PrintLine(log, "Errore: scrittura linea di tratto " & line.Tratto & "; " & ex.Message)
            logger.Error("Errore nella scrittura dell'elemento linea di tratto " & line.Tratto & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoLinea): " & ex.Message & "; " & ex.StackTrace)
        End Try

    End Sub
    '***************************************************************************************

    '***************************************************************************************
    'Definizione della geometria della linea
    Private Sub PredisponeGeometria(ByVal line As Caratt_Linea)
        Dim vPLINEGEOM As Intergraph.GeoMedia.PBasic.PolylineGeometry = Nothing
        Dim objPLINEGEOMFACTORY As CreazioneGeometrieGeomedia = New CreazioneGeometrieGeomedia()

        Dim gssPolyline As Intergraph.GeoMedia.PClient.GeometryStorageService = Nothing

        Try
            ' The factory builds the polyline from the coordinate list, and a
            ' GeometryStorageService created by ProgID converts it into the storage value kept in
            ' Plin.
            vPLINEGEOM = objPLINEGEOMFACTORY.Polilinea_G(line.Coord_Polilinea)
            gssPolyline = CreateObject("Geomedia.GeometryStorageService")
            gssPolyline.GeometryToStorage(vPLINEGEOM, Plin)
        Catch exP As Exception
            logger.Error("Errore nel predisporre la geometria dell'elemento linea di tratto " & line.Tratto & " del file: " & datiCXF.NomeFile & " (funzione PredisponeGeometria): " & exP.Message & "; " & exP.StackTrace)
            PrintLine(log, "Errore: nel predisporre la geometria della linea " & line.Tratto & " ;" & exP.Message)
            Throw
        Finally
            ' Both COM objects are released on success and failure alike, so each line's geometry
            ' and service instances do not wait for garbage collection.
            If Not vPLINEGEOM Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(vPLINEGEOM) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(vPLINEGEOM)
                vPLINEGEOM = Nothing
            End If

            If Not gssPolyline Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(gssPolyline) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(gssPolyline)
                gssPolyline = Nothing
            End If

            objPLINEGEOMFACTORY = Nothing
        End Try

    End Sub

    Private Sub CalcolaRettangoliIngombro(ByVal line As Caratt_Linea)

        ' Created before the Try so that, if the calculation throws, ArchiviaLinea still receives
        ' an empty rectangle rather than Nothing, and the record is still written.
        rett_lin = New DatiRettangoloIngombro
        Dim objDefinizioneRettangolo As New DefinizioneRettangoloIngombro

        'settaggio interno del log
        objDefinizioneRettangolo.filelogcomune = log
        Try
            'recupero delle coordinate estreme riquadro dell'entità
            rett_lin = objDefinizioneRettangolo.DefiniscoRettangoloIngombro(line.Coord_Polilinea)
        Catch exc As Exception
            logger.Error("Errore nel calcolo rettangolo ingombro dell'elemento linea di tratto " & line.Tratto & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & exc.Message & "; " & exc.StackTrace)
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro della linea " & line.Tratto & " ;" & exc.Message)
            Exit Sub
        Finally
            objDefinizioneRettangolo = Nothing
        End Try

    End Sub

    '***************************************************************************************
    '*  Questa funzione restituisce la lista dei rettangoli di ingombro
    Public Function ReturnRettangoloIngombro() As System.Collections.Specialized.ListDictionary
        ' Returns the list from the latest ScriviElementoLinea call: Nothing before the first
        ' call, or empty if that write failed.
        Return listRett
    End Function

    '***************************************************************************************
    'funzione che si occupa della scrittura della feature polilinee nel database
    Private Sub ArchiviaLinea(ByVal line As Caratt_Linea)

        Dim rstLinea As Intergraph.GeoMedia.PClient.GRecordset
        rstLinea = datiCXF.MdbCXF.listaFeature.item("GC_LINEA").RecSet

        Try
            rstLinea.AddNew()
            rstLinea.GFields("Geometry2").Value = Plin
            rstLinea.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)

            If line.interno = True Then
                rstLinea.GFields("ESTERNOINTERNO").Value = "E"
            Else
                rstLinea.GFields("ESTERNOINTERNO").Value = "I"
            End If

            rstLinea.GFields("IDmappa").Value = datiCXF.IDmappa
            rstLinea.GFields("TIPOTRATTO").Value = line.Tratto
            rstLinea.GFields("TIPOLINEA").Value = line.linea
            ' The ID is the file name minus its last four characters followed by the line counter
            ' padded to six digits; for example, "A001_000100.CXF" with Nlinea 42 gives
            ' "A001_000100000042". The counter is only read here, so the caller must advance it.
            rstLinea.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nlinea, "000000")

            rstLinea.Update()

            ' Read after Update, so the count includes the new record.
            rett_lin.numRecord = rstLinea.RecordCount
            listRett.Add("GC_LINEA", rett_lin)

        Catch ex As Exception
            logger.Error("Errore nella scrittura dell'elemento linea di tratto " & line.Tratto & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaLinea): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Linea del file: " & datiCXF.NomeFile & " " & ex.Message)
        Finally
            ' Cleared whether or not the write succeeded, so the next line cannot reuse this
            ' line's geometry or rectangle.
            rstLinea = Nothing
            Plin = Nothing
            rett_lin = Nothing
        End Try

    End Sub
End Class
End Namespace
