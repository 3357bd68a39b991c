' Writes one symbol, a point with an orientation angle, into the GC_SIMBOLO feature table of the
' map database taken from the InfoCXF object set by SetDatiCXF. ScriviElementoSimbolo turns the
' point and angle into GeoMedia storage form in OrPnt and builds a bounding rectangle that
' collapses to the point itself. It then adds the record and stores that rectangle, with the
' record count, in listRett for ReturnRettangoloIngombro. OrPnt and rett_PTO hold state between
' the steps and are cleared after each write.
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports Intergraph.GeoMedia.PClient
Namespace business
Public Class ScritturaSimbolo
    ''' <summary>
    ''' File number of the log that PrintLine writes error messages to.
    ''' </summary>
    Public log As Integer

    Public GeneralComune As DatiPerComune

    ''' <summary>
    ''' Recreated on each ScriviElementoSimbolo call; it holds one "GC_SIMBOLO" entry only after a
    ''' successful write.
    ''' </summary>
    Private listRett As System.Collections.Specialized.ListDictionary

    Private rett_PTO As DatiRettangoloIngombro

    ''' <summary>
    ''' Oriented point geometry in storage form, produced by PredisponeGeometria and written to
    ''' Geometry1.
    ''' </summary>
    Private OrPnt As Object

    Private datiCXF As InfoCXF

    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        datiCXF = odati
    End Sub

    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function

    Public Sub ScriviElementoSimbolo(ByVal simb As Caratt_Simbolo)

        '***** Inizializzazione lista contenente il rettangolo di ingombro

        listRett = New System.Collections.Specialized.ListDictionary

        ' OrPnt must be filled before ArchiviaSimbolo writes it, and rett_PTO must exist before
        ' its record count is set. Each step logs and catches its own errors; a failed geometry step
        ' is passed on, so the symbol is not stored without its geometry.
        Try
            '        ***** PredisponeGeometria
            PredisponeGeometria(simb)

            '        ***** Rettangolo di ingombro
            Call CalcolaRettangoliIngombro(simb)

            '        ***** Aggiorna Record in GC_SIMBOLO
            Call ArchiviaSimbolo(simb)
        Catch ex As Exception
            ' Catches only what PredisponeGeometria rethrows; the record is then not added.
            PrintLine(log, "Errore: scrittura simbolo " & simb.Codice & "; " & ex.Message)
            logger.Error("Errore nella scrittura  dell'elemento simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoSimbolo): " & ex.Message & "; " & ex.StackTrace)
        End Try

    End Sub

    Private Sub PredisponeGeometria(ByVal simb As Caratt_Simbolo)
        Dim objPuntoGeomFactory As CreazioneGeometrieGeomedia = New CreazioneGeometrieGeomedia()
        Dim vPTOGEOM As Intergraph.GeoMedia.PBasic.OrientedPointGeometry = Nothing
        Dim gssPTOGEOM As Intergraph.GeoMedia.PClient.GeometryStorageService = Nothing

        Try
            ' The angle goes into the geometry itself and is also stored separately in the ANGOLO
            ' field.
            vPTOGEOM = objPuntoGeomFactory.OrPunto_G(simb.Coord_Punto, simb.angoloSim)
            gssPTOGEOM = CreateObject("Geomedia.GeometryStorageService")
            gssPTOGEOM.GeometryToStorage(vPTOGEOM, OrPnt)
        Catch exP As Exception
            PrintLine(log, "Errore: nella scrittura  dell'elemento simbolo " & simb.Codice & " ;" & exP.Message)

            logger.Error("Errore nella scrittura  dell'elemento simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " (funzione PredisponeGeometria): " & exP.Message & "; " & exP.StackTrace)

            ' Rethrown so ArchiviaSimbolo does not run without geometry.
            Throw
        Finally
            If Not gssPTOGEOM Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(gssPTOGEOM) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(gssPTOGEOM)
                gssPTOGEOM = Nothing
            End If

            If Not vPTOGEOM Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(vPTOGEOM) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(vPTOGEOM)
                vPTOGEOM = Nothing
            End If

            objPuntoGeomFactory = Nothing
        End Try


    End Sub

    Private Sub CalcolaRettangoliIngombro(ByVal simb As Caratt_Simbolo)


        rett_PTO = New DatiRettangoloIngombro



        Try
            ' A point has no extent, so both corners are the point; for example, (10.5, 20.0)
            ' gives Xmin = Xmax = 10.5 and Ymin = Ymax = 20.0. With fewer than two coordinates the
            ' indexing throws, and the rectangle is left partly set.
            rett_PTO.Xmax = simb.Coord_Punto(0)
            rett_PTO.Xmin = simb.Coord_Punto(0)
            rett_PTO.Ymax = simb.Coord_Punto(1)
            rett_PTO.Ymin = simb.Coord_Punto(1)
        Catch exd As Exception
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro del simbolo " & simb.Codice & " ;" & exd.Message)
            logger.Error("Errore nel calcolo rettangolo ingombro  dell'elemento simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & exd.Message & "; " & exd.StackTrace)
            Exit Sub
        Finally
        End Try

    End Sub

    '***************************************************************************************
    '*  Questa funzione restituisce la lista dei rettangoli di ingombro
    Public Function ReturnRettangoloIngombro() As System.Collections.Specialized.ListDictionary
        ' Returns the list from the last ScriviElementoSimbolo call, or Nothing before any call.
        Return listRett
    End Function

    '***************************************************************************************
    'funzione che si occupa della scrittura della feature simboli nel database
    Private Sub ArchiviaSimbolo(ByVal simb As Caratt_Simbolo)
        Dim rstSimbolo As Intergraph.GeoMedia.PClient.GRecordset
        rstSimbolo = datiCXF.MdbCXF.listaFeature.item("GC_SIMBOLO").RecSet

        Try
            rstSimbolo.AddNew()
            rstSimbolo.GFields("Geometry1").Value = OrPnt

            rstSimbolo.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)

            If simb.interno = True Then
                rstSimbolo.GFields("ESTERNOINTERNO").Value = "E"
            Else
                rstSimbolo.GFields("ESTERNOINTERNO").Value = "I"
            End If

            rstSimbolo.GFields("IDMAPPA").Value = datiCXF.IDmappa
            rstSimbolo.GFields("TIPOSIMBOLO").Value = simb.Codice
            rstSimbolo.GFields("ANGOLO").Value = simb.angoloSim
            ' The ID is the file name minus its last four characters plus the symbol counter in
            ' six digits, for example NSimbolo 123 adds "000123"; a name shorter than four
            ' characters makes Substring throw, so Update is skipped.
            rstSimbolo.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.NSimbolo, "000000")
            rstSimbolo.Update()

            ' Taken after Update, so the new record is included in the count.
            rett_PTO.numRecord = rstSimbolo.RecordCount
            listRett.Add("GC_SIMBOLO", rett_PTO)

        Catch exa As Exception
            logger.Error("Errore nella scrittura  dell'elemento simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaSimbolo): " & exa.Message & "; " & exa.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento  Simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " " & exa.Message)
        Finally
            ' Cleared even on failure, so a later symbol cannot reuse this geometry or rectangle.
            OrPnt = Nothing
            rett_PTO = Nothing
            rstSimbolo = Nothing
            rett_PTO = Nothing
        End Try

    End Sub

End Class
End Namespace
