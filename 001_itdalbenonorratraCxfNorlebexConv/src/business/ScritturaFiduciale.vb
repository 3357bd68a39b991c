' Writes one fiducial point read from a CXF file into up to three GeoMedia feature recordsets, and
' records a bounding rectangle and record count for each row written. ScriviElementoFiduciale runs
' three steps in order. PredisponeGeometria turns the point into storage form in Pnt; when text is
' requested it also does this for the label (txt) and an oriented point (orPnt).
' CalcolaRettangoliIngombro fills rett_PTO and rett_txt, and ArchiviaFiduciale reads all of these
' fields to add the rows. SetDatiCXF must be called first, because every step reads the file name,
' map ID, counter and open feature tables from datiCXF.
Imports System.Windows.Forms
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PClient

Namespace business
Public Class ScritturaFiduciale

    'VARIABILI RELATIVE AI DATI COMUNI
    Public log As Integer
    Public GeneralComune As DatiPerComune

    ''' <summary>
    ''' Rebuilt empty at the start of each ScriviElementoFiduciale call, so it holds only the latest
    ''' point's rectangles, keyed by feature table name.
    ''' </summary>
    Dim listRett As ListDictionary
    Dim rett_PTO As DatiRettangoloIngombro
    Dim rett_txt As DatiRettangoloIngombro

    ''' <summary>
    ''' These fields carry the storage-form geometries from PredisponeGeometria to
    ''' ArchiviaFiduciale, so both must run in that order on the same instance.
    ''' </summary>
    Dim Pnt As Object
    Dim txt As Object
    Dim orPnt As Object

    'VARIABILI RELATIVE ALLE GEOMETRIE
    Dim datiCXF As InfoCXF

    ''' <summary>
    ''' Must be called before ScriviElementoFiduciale, since every step and every error message
    ''' reads datiCXF.
    ''' </summary>
    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        datiCXF = odati
    End Sub


    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function

    'METODO CHE SCRIVE UN PUNTO FIDUCIALE
    Public Sub ScriviElementoFiduciale(ByVal Pf As Caratt_Fiduciale)
        ' A fresh list per point means each feature table key is added at most once per call, so
        ' ListDictionary.Add never meets a duplicate key here.
        listRett = New ListDictionary

        Try
            'predispongo la geometria
            PredisponeGeometria(Pf)
            ' Each step catches and logs its own errors; a failed geometry step is passed on, so the
            ' point is not stored without its geometry.
            CalcolaRettangoliIngombro(Pf)
            'archivio il punto fiduciale
            ArchiviaFiduciale(Pf)
        Catch ex As Exception
            logger.Error("Errore nella scrittura punto fiduciale " & Pf.valore & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoFiduciale): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: scrittura fiduciale " & Pf.valore & "; " & ex.Message)
        End Try


    End Sub

    Private Sub PredisponeGeometria(ByVal pf As Caratt_Fiduciale)
        Dim cCreaGeom As CreazioneGeometrieGeomedia
        Dim geom_PTO As PBasic.PointGeometry = Nothing
        Dim geom_txt As PBasic.TextPointGeometry = Nothing
        Dim gmstrg As PClient.GeometryStorageService = Nothing

        cCreaGeom = New CreazioneGeometrieGeomedia

        Dim geom_ortPOint As PBasic.OrientedPointGeometry = Nothing
        Try
            geom_PTO = cCreaGeom.Punto_G(pf.Coord_FIduciale)
            ' The label and the oriented point are built only when ScrivereText is set; otherwise
            ' geom_txt and geom_ortPOint stay Nothing.
            If pf.ScrivereText = True Then
                geom_txt = cCreaGeom.Testo_G(pf.valore, _
                                        0, _
                                        pf.Coord_TestoFid)

                geom_ortPOint = cCreaGeom.OrPunto_G(pf.Coord_TestoFid, 0)

            End If


            ' The storage service is created late-bound from its ProgID on every call and released
            ' in Finally.
            gmstrg = CreateObject("Geomedia.GeometryStorageService")

            gmstrg.GeometryToStorage(geom_PTO, Pnt)

            If pf.ScrivereText = True Then
                gmstrg.GeometryToStorage(geom_txt, txt)
                gmstrg.GeometryToStorage(geom_ortPOint, orPnt)
            End If

        Catch ex As Exception
            logger.Error("Errore nel predisporre la geometria del punto fiduciale " & pf.valore & " del file: " & datiCXF.NomeFile & " (funzione PredisponeGeometria): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel predisporre la geometria del fiduciale " & pf.valore & " ;" & ex.Message)
            Throw

        Finally
            ' The Finally block releases the built COM geometries and the service whether or not
            ' the conversion succeeded, and the IsComObject check avoids ReleaseComObject's error
            ' on a non-COM object. The storage forms in Pnt, txt and orPnt are not released here
            ' because ArchiviaFiduciale still needs them.
            If Not geom_PTO Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(geom_PTO) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(geom_PTO)
                geom_PTO = Nothing
            End If
            If Not geom_txt Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(geom_txt) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(geom_txt)
                geom_txt = Nothing
            End If
            If Not gmstrg Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(gmstrg) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(gmstrg)
                gmstrg = Nothing
            End If

            If Not geom_ortPOint Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(geom_ortPOint) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(geom_ortPOint)
                geom_ortPOint = Nothing
            End If


            cCreaGeom = Nothing

        End Try
    End Sub


    ''' <summary>
    ''' A single point's rectangle is degenerate. For coordinates (1000.5, 2000.25) the result is
    ''' Xmin = Xmax = 1000.5 and Ymin = Ymax = 2000.25.
    ''' </summary>
    Private Sub CalcolaRettangoliIngombro(ByVal PF As Caratt_Fiduciale)
        rett_PTO = New DatiRettangoloIngombro
        rett_txt = New DatiRettangoloIngombro
        Try
            rett_PTO.Xmax = PF.Coord_FIduciale(0)
            rett_PTO.Xmin = PF.Coord_FIduciale(0)
            rett_PTO.Ymax = PF.Coord_FIduciale(1)
            rett_PTO.Ymin = PF.Coord_FIduciale(1)

            ' Without text, rett_txt keeps its default values, and it is not added to listRett
            ' later.
            If PF.ScrivereText = True Then
                rett_txt.Xmax = PF.Coord_TestoFid(0)
                rett_txt.Xmin = PF.Coord_TestoFid(0)
                rett_txt.Ymax = PF.Coord_TestoFid(1)
                rett_txt.Ymin = PF.Coord_TestoFid(1)
            End If
        Catch ex As Exception
            logger.Error("Errore nel calcolo rettangolo d'ingombro del punto fiduciale " & PF.valore & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro del fiduciale " & PF.valore & " ;" & ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Returns the rectangles of the most recent ScriviElementoFiduciale call, which may be empty
    ''' or partial if that call failed. It returns Nothing if no point has been written yet.
    ''' </summary>
    Public Function ReturnRettangoloIngombro() As ListDictionary
        Return listRett
    End Function

    Private Sub ArchiviaFiduciale(ByVal PF As Caratt_Fiduciale)

        ' The tables are looked up before the Try, so any error here goes to
        ' ScriviElementoFiduciale's handler rather than the one below.
        Dim recset As PClient.GRecordset = datiCXF.MdbCXF.listaFeature("GC_PUNTOFIDUCIALE").RecSet
        Dim recsetTesto As PClient.GRecordset = datiCXF.MdbCXF.listaFeature("GCN_TESTOPUNTOFIDUCIALE").RecSet

        Dim recsetTestoLeader As PClient.GRecordset = datiCXF.MdbCXF.listaFeature("GC_TESTOPUNTOFIDUCIALE").RecSet

        Try
            recset.AddNew()
            recset.GFields("Geometry1").Value = Pnt
            ' VB's Left takes the first 11 characters, or the whole name if it is shorter.
            recset.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)


            If PF.interno = True Then
                recset.GFields("ESTERNOINTERNO").Value = "E"
            Else
                recset.GFields("ESTERNOINTERNO").Value = "I"
            End If


            recset.GFields("IDmappa").Value = datiCXF.IDmappa
            ' An empty name is stored in NOME as no value instead of an empty string. VALORETESTO
            ' below receives the raw value.
            If PF.valore = "" Then
                recset.GFields("NOME").Value = Nothing
            Else
                recset.GFields("NOME").Value = PF.valore
            End If

            recset.GFields("TIPOSIMBOLO").Value = PF.CodiceSim

            ' The ID is the file name minus its last 4 characters plus the six-digit counter. For
            ' example, "MAPPA01.cxf" with Nfiduciale 42 gives "MAPPA01000042". The counter is read
            ' but not advanced here. A name shorter than 4 characters makes Substring throw, and
            ' the Catch below handles it.
            recset.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nfiduciale, "000000")

            ' The same ID is kept so that the text and leader rows can point back to this point
            ' through IDPUNTOFIDUCIALE.
            Dim IDPUNTO As String = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nfiduciale, "000000")

            recset.Update()

            ' RecordCount is read after Update, so it includes the row just added.
            rett_PTO.numRecord = recset.RecordCount
            listRett.Add("GC_PUNTOFIDUCIALE", rett_PTO)

            If PF.ScrivereText Then

                recsetTesto.AddNew()
                recsetTesto.GFields("Geometry1").Value = txt
                recsetTesto.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
                recsetTesto.GFields("DIMENSIONE").Value = 0
                If PF.interno = True Then
                    recsetTesto.GFields("ESTERNOINTERNO").Value = "E"
                Else
                    recsetTesto.GFields("ESTERNOINTERNO").Value = "I"
                End If


                recsetTesto.GFields("IDmappa").Value = datiCXF.IDmappa

                recsetTesto.GFields("IDPUNTOFIDUCIALE").Value = IDPUNTO

                recsetTesto.GFields("VALORETESTO").Value = PF.valore
                recsetTesto.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nfiduciale, "000000")

                recsetTesto.Update()

                ' The rett_txt object is added to listRett under this key and again under
                ' GC_TESTOPUNTOFIDUCIALE below.
                rett_txt.numRecord = recsetTesto.RecordCount
                'SETTO IL RECORDSET E IL RETTANGOLO DI INGOMBRO RELATIVO AL PUNTO FIDUCIALE
                listRett.Add("GCN_TESTOPUNTOFIDUCIALE", rett_txt)

                '****************************AGGIUNGO IL RECORDSET DEL LEADER DEL PUNTO FIDUCIALE*********************

                recsetTestoLeader.AddNew()
                recsetTestoLeader.GFields("Geometry1").Value = orPnt

                recsetTestoLeader.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
                recsetTestoLeader.GFields("DIMENSIONE").Value = 0
                recsetTestoLeader.GFields("ROTAZIONE").Value = 0
                If PF.interno = True Then
                    recsetTestoLeader.GFields("ESTERNOINTERNO").Value = "E"
                Else
                    recsetTestoLeader.GFields("ESTERNOINTERNO").Value = "I"
                End If


                recsetTestoLeader.GFields("IDmappa").Value = datiCXF.IDmappa

                recsetTestoLeader.GFields("IDPUNTOFIDUCIALE").Value = IDPUNTO

                recsetTestoLeader.GFields("VALORETESTO").Value = PF.valore
                recsetTestoLeader.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nfiduciale, "000000")

                recsetTestoLeader.Update()

                ' Because the same rett_txt object sits under both text keys, after this line both
                ' entries show the leader recordset's count.
                rett_txt.numRecord = recsetTestoLeader.RecordCount
                'SETTO IL RECORDSET E IL RETTANGOLO DI INGOMBRO RELATIVO AL PUNTO FIDUCIALE
                listRett.Add("GC_TESTOPUNTOFIDUCIALE", rett_txt)


            End If

        Catch ex As Exception
            logger.Error("Errore nella scrittura del punto fiduciale " & PF.valore & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaFiduciale): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Punto Fiduciale " & PF.CodiceSim & " del file: " & datiCXF.NomeFile & " " & ex.Message)
        Finally
            ' Clearing the fields does not affect listRett, which still holds its own references
            ' to the rectangles.
            recset = Nothing
            recsetTesto = Nothing
            recsetTestoLeader = Nothing
            Pnt = Nothing
            txt = Nothing
            rett_txt = Nothing
            rett_PTO = Nothing
        End Try
    End Sub

End Class
End Namespace
