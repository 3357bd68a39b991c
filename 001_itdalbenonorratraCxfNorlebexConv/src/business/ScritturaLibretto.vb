' Writes one libretto polyline read from a CXF file as a row of the GC_LIBRETTO feature table, and
' records its bounding rectangle together with the table's record count. ScriviElementoLibretto
' first runs PredisponeGeometria, which leaves the storage-form polyline in Plin. Next,
' CalcolaRettangoliIngombro sets rett_geom from the vertices, and then ArchiviaLibretto reads both
' fields. SetDatiCXF must be called first; afterwards ReturnRettangoloIngombro gives the rectangle
' under the key GC_LIBRETTO.
Imports System.Windows.Forms
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports Intergraph.GeoMedia
Imports Intergraph.GeoMedia.PClient

Namespace business
Public Class ScritturaLibretto

    'VARIABILI RELATIVE AI DATI COMUNI
    Public log As Integer
    Public GeneralComune As DatiPerComune
    ''' <summary>
    ''' Recreated on every ScriviElementoLibretto call, so it holds at most the one entry for the
    ''' latest libretto.
    ''' </summary>
    Dim listRett As ListDictionary
    Dim rett_geom As DatiRettangoloIngombro
    ''' <summary>
    ''' Storage-form polyline passed from PredisponeGeometria to ArchiviaLibretto; it is cleared
    ''' after each write.
    ''' </summary>
    Dim Plin As Object
    Dim datiCXF As InfoCXF

    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        datiCXF = odati
    End Sub

    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function

    Public Sub ScriviElementoLibretto(ByVal libr As Caratt_libretto)
        ' Only PredisponeGeometria rethrows, so a failed geometry stops the row from being
        ' written. Failures in the other two steps are logged and processing continues.
        listRett = New ListDictionary

        Try
            'predispongo la geometria
            PredisponeGeometria(libr)
            'calcolo il rettangolo d'ingombro
            CalcolaRettangoliIngombro(libr)
            'archivio il libretto
            ArchiviaLibretto(libr)
        Catch ex As Exception
            PrintLine(log, "Errore: scrittura libretto " & libr.Prot & "; " & ex.Message)
            logger.Error("Errore nella scrittura del libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoLibretto): " & ex.Message & "; " & ex.StackTrace)

        End Try


    End Sub
    'metodo che predispone le geometrie che verranno successivamente scritte nel file mdb
    Private Sub PredisponeGeometria(ByVal libr As Caratt_libretto)
        Dim cCreaGeom As CreazioneGeometrieGeomedia
        Dim geom_OBJ As PBasic.PolylineGeometry = Nothing
        Dim gmstrg As PClient.GeometryStorageService = Nothing

        cCreaGeom = New CreazioneGeometrieGeomedia

        Try
            'chiamo il metodo che penso a produrre le geometrie
            geom_OBJ = cCreaGeom.Polilinea_G(libr.CoordVerticiLib)

            ' The storage service is created late-bound on each call and released in Finally.
            gmstrg = CreateObject("Geomedia.GeometryStorageService")

            gmstrg.GeometryToStorage(geom_OBJ, Plin)


        Catch ex As Exception
            PrintLine(log, "Errore: nel predisporre la geometria del libretto " & libr.Prot & " ;" & ex.Message)
            logger.Error("Errore nel predisporre la geometria del libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " (funzione PredisponeGeometria): " & ex.Message & "; " & ex.StackTrace)
            Throw
        Finally

            ' The built polyline and the service are released on success and failure alike; Plin
            ' keeps the converted form for ArchiviaLibretto.
            If Not geom_OBJ Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(geom_OBJ) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(geom_OBJ)
                geom_OBJ = Nothing

            End If
            If Not gmstrg Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(gmstrg) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(gmstrg)
                gmstrg = Nothing
            End If
            cCreaGeom = Nothing
        End Try
    End Sub

    'metodo che calcola il rettangolo di ingombro del libretto
    Private Sub CalcolaRettangoliIngombro(ByVal libr As Caratt_libretto)
        ' This empty rectangle is replaced by DefiniscoRettangoloIngombro's result. If that call
        ' throws, the empty one remains and is still stored by ArchiviaLibretto.
        rett_geom = New DatiRettangoloIngombro
        Dim defRet As DefinizioneRettangoloIngombro
        defRet = New DefinizioneRettangoloIngombro()

        ' The helper receives the same open log file number, so its own messages go to the same
        ' log.
        defRet.filelogcomune = log

        Try
            'calcolo il rettangolo di ingombro del libretto
            rett_geom = defRet.DefiniscoRettangoloIngombro(libr.CoordVerticiLib)

        Catch ex As Exception
            logger.Error("Errore nel calcolo rettangolo ingombro del libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro del libretto " & libr.Prot & " ;" & ex.Message)
        Finally
            defRet = Nothing
        End Try
    End Sub

    'ritorna la lista dei rettangoli d'ingombro
    Public Function ReturnRettangoloIngombro() As ListDictionary

        ' Returns Nothing until the first ScriviElementoLibretto call. The list is empty if the
        ' write failed before the entry was added.
        Return listRett
    End Function

    'METODO CHE SCRIVE UN LIBRETTO
    Private Sub ArchiviaLibretto(ByVal libr As Caratt_libretto)
        ' The table is looked up before the Try, so a failure here reaches
        ' ScriviElementoLibretto's handler.
        Dim recset As PClient.GRecordset = datiCXF.MdbCXF.listaFeature("GC_LIBRETTO").RecSet
        Try
            recset.AddNew()
            recset.GFields("Geometry1").Value = Plin
            recset.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
            recset.GFields("PROTOCOLLO").Value = libr.Prot
            recset.GFields("IDMAPPA").Value = datiCXF.IDmappa
            recset.GFields("TIPOTRATTO").Value = libr.Tratto
            ' The ID is built like the fiducial IDs but uses the Nlibretto counter. For example,
            ' "MAPPA01.cxf" with counter 7 gives "MAPPA01000007".
            recset.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nlibretto, "000000")
            recset.Update()

            ' RecordCount is taken after Update, so it counts the new row.
            rett_geom.numRecord = recset.RecordCount

            listRett.Add("GC_LIBRETTO", rett_geom)

        Catch ex As Exception
            PrintLine(log, "Errore: nella scrittura dell'elemento Libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " " & ex.Message)
            logger.Error("Errore nella scrittura dell'elemento libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaLibretto): " & ex.Message & "; " & ex.StackTrace)
        Finally
            ' Resetting Plin and rett_geom means the next libretto cannot reuse this one's
            ' geometry or rectangle, while listRett keeps its reference.
            recset = Nothing
            Plin = Nothing
            rett_geom = Nothing
        End Try
    End Sub

End Class
End Namespace
