' Writes one text label from a CXF conversion into GeoMedia feature recordsets. A caller sets the
' shared InfoCXF with SetDatiCXF, then calls ScriviElementoTesto for each label. That call builds
' the label geometry and an oriented point, serialises both into the txt and orPnt fields, records
' a bounding rectangle at the insertion point, and appends a pair of records chosen by the label's
' kind. The first record of each pair stores the text geometry, and the second stores the oriented
' point with its rotation. After each call, ReturnRettangoloIngombro gives the rectangles keyed by
' the feature names just written.
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing.Drawing2D
Imports Intergraph.GeoMedia.PBasic

Namespace business
Public Class ScritturaTesto
    ''' <summary>
    ''' File number handed to PrintLine, so it must refer to a file already open for output before
    ''' any error is logged.
    ''' </summary>
    Public log As Integer
    Public GeneralComune As DatiPerComune
    ''' <summary>
    ''' Rebuilt empty at the start of each ScriviElementoTesto call, with the names of the features
    ''' written for that label as keys, so it only ever reflects the latest label.
    ''' </summary>
    Private listRett As ListDictionary
    Private rett_txt As DatiRettangoloIngombro
    ''' <summary>
    ''' Storage-format forms of the text geometry and the oriented point, filled by
    ''' PredisponeGeometria and read by ArchiviaTesto within the same call; they are the only link
    ''' carrying geometry between those two steps.
    ''' </summary>
    Private txt, orPnt As Object
    ''' <summary>
    ''' Per-file conversion state: file name, map id, feature recordsets and running counters used
    ''' to build IDs. It must be set through SetDatiCXF before ScriviElementoTesto, since every step
    ''' reads it, error logging included.
    ''' </summary>
    Private datiCXF As InfoCXF
    '-----------------------------------------------------------------------------------------------------
    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        datiCXF = odati
    End Sub

    '-----------------------------------------------------------------------------------------------------
    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function
    '-----------------------------------------------------------------------------------------------------
    Public Sub ScriviElementoTesto(ByVal testo As Caratt_Testo)
        listRett = New ListDictionary
        ' Each step below catches and logs its own errors. A failed geometry step is passed on, so
        ' the label is not stored without its geometry; a later failed step does not stop the next.
        Try
            'predispone la geometria
            PredisponeGeometria(testo)
            'calcolo i rettangoli di ingombro
            CalcolaRettangoliIngombro(testo)
            'archivia le feature
            ArchiviaTesto(testo)
        Catch ex As Exception
            PrintLine(log, "Errore: scrittura Testo " & testo.contenuto & "; " & ex.Message)
            logger.Error("Errore nella scrittura  dell'elemento testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoTesto): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub
    '-----------------------------------------------------------------------------------------------------
    Private Sub PredisponeGeometria(ByVal testo As Caratt_Testo)
        ' The COM objects created here are released in Finally whether or not serialisation
        ' succeeds; only the serialised txt and orPnt outlive the method.
        Dim geometriaTesto As TextPointGeometry = Nothing
        Dim GeoStorageService As Intergraph.GeoMedia.PClient.GeometryStorageService = Nothing
        Dim crea_g As New CreazioneGeometrieGeomedia
        Dim orPunto As OrientedPointGeometry = Nothing
        Try
            'creo la geometria del testo
            geometriaTesto = crea_g.Testo_G(testo.contenuto, testo.angolo, testo.coord_testo)
            'creo l'oriented point del testo
            'a cui faccio coincidere il centro del baso linea
            orPunto = crea_g.OrPunto_G(testo.coord_testo, testo.angolo)
            'creo lo storage service
            GeoStorageService = CreateObject("Geomedia.GeometryStorageService")
            'converto la geometria in stringa
            GeoStorageService.GeometryToStorage(geometriaTesto, txt)
            GeoStorageService.GeometryToStorage(orPunto, orPnt)

        Catch ex As Exception
            PrintLine(log, "Errore: nel predisporre la geometria del testo " & testo.contenuto & " ;" & ex.Message)
            logger.Error("Errore nel predisporre la geometria dell'elemento testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " (funzione PredisponeGeometria): " & ex.Message & "; " & ex.StackTrace)
            Throw
        Finally
            If Not geometriaTesto Is Nothing Then
                If IsComObject(geometriaTesto) Then ReleaseComObject(geometriaTesto)
                geometriaTesto = Nothing
            End If
            If Not GeoStorageService Is Nothing Then
                If IsComObject(GeoStorageService) Then ReleaseComObject(GeoStorageService)
                GeoStorageService = Nothing
            End If
            If Not orPunto Is Nothing Then
                If IsComObject(orPunto) Then ReleaseComObject(orPunto)
                orPunto = Nothing
            End If
            crea_g = Nothing
        End Try
    End Sub
    '-----------------------------------------------------------------------------------------------------
    Private Sub CalcolaRettangoliIngombro(ByVal testo As Caratt_Testo)
        'creo il rettangolo d'ingombro del testo
        rett_txt = New DatiRettangoloIngombro
        Try
            ' The rectangle collapses to the insertion point, with coord_testo(0) as X and
            ' coord_testo(1) as Y. For (1500.0, 3200.0), Xmin and Xmax are both 1500.0 and Ymin
            ' and Ymax are both 3200.0, giving zero width and height.
            rett_txt.Xmax = testo.coord_testo(0)
            rett_txt.Xmin = testo.coord_testo(0)
            rett_txt.Ymax = testo.coord_testo(1)
            rett_txt.Ymin = testo.coord_testo(1)

        Catch ex As Exception
            logger.Error("Errore nel predisporre la geometria dell'elemento testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro del testo " & testo.contenuto & " ;" & ex.Message)
        Finally

        End Try
    End Sub
    '-----------------------------------------------------------------------------------------------------

    Public Function ReturnRettangoloIngombro() As ListDictionary
        ' Nothing before the first ScriviElementoTesto call; afterwards it holds the rectangles of
        ' the most recent label only.
        Return listRett
    End Function
    '-----------------------------------------------------------------------------------------------------
    Private Sub ArchiviaTesto(ByVal testo As Caratt_Testo)
        Dim rst, rst1 As Intergraph.GeoMedia.PClient.GRecordset

        ' Picks one of three pairs of features. Dir_sup is tested first; otherwise a nonzero
        ' dimensione sends the label to the text features, and a dimensione of 0 sends it to the
        ' raster-centroid features. Each pair takes its ID suffix from a different counter in
        ' datiCXF.
        Try
            'La feature rapp testo deve essere relativa agli elementi Testo, 
            'Annotazioni delle parcelline e alle etichette delle parcelle in Dir di superficie
            If testo.Dir_sup Then
                'faccio comunque la GCN_DIRITTODISUPERFICIE
                rst = datiCXF.MdbCXF.listaFeature.Item("GCN_DIRITTODISUPERFICIE").recSet
                ' AddNew, the field assignments and then Update append one record; RecordCount
                ' read right after Update is stored as a string in the rectangle's numRecord.
                rst.AddNew()
                rst.GFields.Item("Geometry1").Value = txt
                ' CODICEMAPPA takes the first 11 characters of the file name, while ID drops the
                ' last 4 characters and appends the counter as six digits. For file name
                ' ABCDEFGHIJK.cxf and counter 42, the ID is ABCDEFGHIJK000042.
                rst.GFields.Item("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
                rst.GFields.Item("DIMENSIONE").Value = testo.dimensione
                'se il testo e' interno alla superficie il testo viene archiviato al suo interno
                If testo.interno Then
                    rst.GFields.Item("ESTERNOINTERNO").Value = "E"
                Else
                    rst.GFields.Item("ESTERNOINTERNO").Value = "I"
                End If
                rst.GFields.Item("IDMAPPA").Value = datiCXF.IDmappa
                rst.GFields.Item("VALORETESTO").Value = testo.contenuto
                ' NdirittiSuperficie is only read here and is not advanced in this branch.
                rst.GFields.Item("ID").Value = datiCXF.NomeFile.Substring(0, (datiCXF.NomeFile.Length - 4)) & Format(datiCXF.NdirittiSuperficie, "000000")
                rst.Update()
                rett_txt.numRecord = CType(rst.RecordCount, String)
                ' ListDictionary.Add throws on a duplicate key; the keys stay unique because
                ' listRett is new for each label and each branch adds two distinct names.
                listRett.Add("GCN_DIRITTODISUPERFICIE", rett_txt)

                ' The companion record holds the oriented point plus ROTAZIONE from testo.angolo,
                ' and gets the same ID as the record just written.
                rst1 = datiCXF.MdbCXF.listaFeature.Item("GC_DIRITTODISUPERFICIE").recSet
                rst1.AddNew()
                rst1.GFields.Item("Geometry1").Value = orPnt
                rst1.GFields.Item("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
                rst1.GFields.Item("DIMENSIONE").Value = testo.dimensione
                rst1.GFields.Item("ROTAZIONE").Value = testo.angolo
                If testo.interno Then
                    rst1.GFields.Item("ESTERNOINTERNO").Value = "E"
                Else
                    rst1.GFields.Item("ESTERNOINTERNO").Value = "I"
                End If
                rst1.GFields.Item("IDMAPPA").Value = datiCXF.IDmappa
                rst1.GFields.Item("VALORETESTO").Value = testo.contenuto
                rst1.GFields.Item("ID").Value = datiCXF.NomeFile.Substring(0, (datiCXF.NomeFile.Length - 4)) & Format(datiCXF.NdirittiSuperficie, "000000")
                rst1.Update()
                rett_txt.numRecord = CType(rst1.RecordCount, String)
                listRett.Add("GC_DIRITTODISUPERFICIE", rett_txt)
            Else
                'Se non è un testo noto allora si scrive GCN_CENTPARTRASTER(p)
                If testo.dimensione <> 0 Then
                    'scrivo il record nella GCN_TESTO
                    rst = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTO").recSet
                    rst.AddNew()
                    rst.GFields.Item("Geometry1").Value = txt
                    rst.GFields.Item("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
                    rst.GFields.Item("DIMENSIONE").Value = testo.dimensione
                    'se il testo e' interno alla superficie il testo viene archiviato al suo interno
                    If testo.interno Then
                        rst.GFields.Item("ESTERNOINTERNO").Value = "E"
                    Else
                        rst.GFields.Item("ESTERNOINTERNO").Value = "I"
                    End If
                    rst.GFields.Item("IDMAPPA").Value = datiCXF.IDmappa
                    rst.GFields.Item("VALORETESTO").Value = testo.contenuto
                    ' Ntesto supplies the suffix here and is not changed in this branch.
                    rst.GFields.Item("ID").Value = datiCXF.NomeFile.Substring(0, (datiCXF.NomeFile.Length - 4)) & Format(datiCXF.Ntesto, "000000")
                    rst.Update()
                    rett_txt.numRecord = CType(rst.RecordCount, String)
                    listRett.Add("GCN_TESTO", rett_txt)

                    'scrivo il record nella GC_TESTO
                    rst1 = datiCXF.MdbCXF.listaFeature.Item("GC_TESTO").recSet
                    rst1.AddNew()
                    rst1.GFields.Item("Geometry1").Value = orPnt
                    rst1.GFields.Item("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
                    rst1.GFields.Item("DIMENSIONE").Value = testo.dimensione
                    rst1.GFields.Item("ROTAZIONE").Value = testo.angolo
                    If testo.interno Then
                        rst1.GFields.Item("ESTERNOINTERNO").Value = "E"
                    Else
                        rst1.GFields.Item("ESTERNOINTERNO").Value = "I"
                    End If
                    rst1.GFields.Item("IDMAPPA").Value = datiCXF.IDmappa
                    rst1.GFields.Item("VALORETESTO").Value = testo.contenuto
                    rst1.GFields.Item("ID").Value = datiCXF.NomeFile.Substring(0, (datiCXF.NomeFile.Length - 4)) & Format(datiCXF.Ntesto, "000000")
                    rst1.Update()
                    rett_txt.numRecord = CType(rst1.RecordCount, String)
                    listRett.Add("GC_TESTO", rett_txt)

                Else
                    'scrivo il record nella GCN_CENTPARTRASTER
                    rst = datiCXF.MdbCXF.listaFeature.Item("GCN_CENTPARTRASTER").recSet

                    ' The centroid counter is advanced before both IDs are built, and Ntesto is
                    ' lowered by one. For NcentroideParticRaster 4, both records get suffix
                    ' 000005, and Ntesto ends one lower than before this label.
                    datiCXF.NcentroideParticRaster = datiCXF.NcentroideParticRaster + 1
                    datiCXF.Ntesto = datiCXF.Ntesto - 1

                    ' Unlike the other branches, no DIMENSIONE field is set on either centroid
                    ' record.
                    rst.AddNew()
                    rst.GFields.Item("Geometry1").Value = txt
                    rst.GFields.Item("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)

                    'se il testo e' interno alla superficie il testo viene archiviato al suo interno
                    If testo.interno Then
                        rst.GFields.Item("ESTERNOINTERNO").Value = "E"
                    Else
                        rst.GFields.Item("ESTERNOINTERNO").Value = "I"
                    End If
                    rst.GFields.Item("IDMAPPA").Value = datiCXF.IDmappa
                    rst.GFields.Item("VALORETESTO").Value = testo.contenuto
                    rst.GFields.Item("ID").Value = datiCXF.NomeFile.Substring(0, (datiCXF.NomeFile.Length - 4)) & Format(datiCXF.NcentroideParticRaster, "000000")
                    rst.Update()
                    rett_txt.numRecord = CType(rst.RecordCount, String)
                    listRett.Add("GCN_CENTPARTRASTER", rett_txt)

                    'scrivo il record relativo nella rappresentazione GC_CENTPARTRASTER
                    'recuperare il recordset
                    rst1 = datiCXF.MdbCXF.listaFeature.Item("GC_CENTPARTRASTER").recSet
                    rst1.AddNew()
                    rst1.GFields.Item("Geometry1").Value = orPnt
                    rst1.GFields.Item("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
                    'se il testo e' interno alla superficie il testo viene archiviato al suo interno
                    If testo.interno Then
                        rst1.GFields.Item("ESTERNOINTERNO").Value = "E"
                    Else
                        rst1.GFields.Item("ESTERNOINTERNO").Value = "I"
                    End If
                    rst1.GFields.Item("IDMAPPA").Value = datiCXF.IDmappa
                    rst1.GFields.Item("VALORETESTO").Value = testo.contenuto
                    rst1.GFields.Item("ROTAZIONE").Value = testo.angolo
                    rst1.GFields.Item("ID").Value = datiCXF.NomeFile.Substring(0, (datiCXF.NomeFile.Length - 4)) & Format(datiCXF.NcentroideParticRaster, "000000")
                    rst1.Update()
                    rett_txt.numRecord = CType(rst1.RecordCount, String)
                    listRett.Add("GC_CENTPARTRASTER", rett_txt)
                End If
            End If

        Catch ex As Exception
            ' Records already updated before the failure stay in their recordsets; only the X
            ' coordinate is logged to locate the label.
            PrintLine(log, "Errore: nella scrittura dell'elemento Testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & CType(testo.coord_testo(0), String) & " Errore: " & ex.Message)
            logger.Error("Errore nella scrittura dell'elemento Testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & CType(testo.coord_testo(0), String) & " (funzione ArchiviTesto): " & ex.Message & "; " & ex.StackTrace)
        Finally
                ' txt and rett_txt are cleared here, while orPnt keeps its value until the next
                ' PredisponeGeometria overwrites it; rectangles already added remain reachable
                ' through listRett.
                txt = Nothing
                rett_txt = Nothing
                rst = Nothing
                rst1 = Nothing
        End Try
    End Sub
    '-----------------------------------------------------------------------------------------------------
End Class
End Namespace
