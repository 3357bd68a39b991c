' Writes one fiducial point of a CXF file into two shapefile layers: the point itself into
' GC_PUNTOFIDUCIALE and, when ScrivereText is set, its label into GC_TESTOPUNTOFIDUCIALE.
' SetDatiCXF is needed first, because every step reads the shared InfoCXF for the file name,
' counters, map id and open layer handles. ScriviElementoFiduciale resets the per-element state,
' derives the bounding rectangles, then builds each geometry and fills its DBF row.
' ReturnRettangoloIngombro then gives the rectangles of the records actually written, keyed by
' layer name and tagged with their record number. Each method catches and logs its own errors, so
' a skipped record shows up mainly as a missing key in the returned dictionary.
Imports System.Collections.Specialized
Imports System.IO
Imports MapTools
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities

Namespace business
Public Class ScritturaFiduciale
    ''' <summary>
    ''' File number passed to PrintLine for the text log; it is copied into the geometry builder on
    ''' each element so both write to the same log.
    ''' </summary>
    Public log As Integer 'log generico

    Public GeneralComune As DatiPerComune

    ''' <summary>
    ''' Rectangles of the records written for the current element, keyed by layer name; rebuilt on
    ''' every call, so each key is added at most once and ListDictionary.Add meets no duplicate.
    ''' </summary>
    Private listRett As ListDictionary
    ''' <summary>
    ''' Working rectangles for the point and its label; they live only between
    ''' CalcolaRettangoliIngombro and ArchiviaFiduciale, which clears them afterwards.
    ''' </summary>
    Private rett_PTO As DatiRettangoloIngombro
    Private rett_txt As DatiRettangoloIngombro

    ''' <summary>
    ''' Per-file state holding the file name, element counters, map id and the open layers in
    ''' DatShape; the layers' maxID counters are advanced in place here.
    ''' </summary>
    Private datiCXF As InfoCXF

    Private Clasgeom As GeneraGeomShp

    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        datiCXF = odati
    End Sub
    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function


    ''' <summary>
    ''' The order matters: the DBF writers reached from ArchiviaFiduciale stamp numRecord on the
    ''' rectangles that CalcolaRettangoliIngombro creates, and would fail on Nothing otherwise.
    ''' </summary>
    Public Sub ScriviElementoFiduciale(ByVal Pf As Caratt_Fiduciale)
        ' Fresh dictionary and builder per element, so ReturnRettangoloIngombro reflects only this
        ' fiducial.
        listRett = New ListDictionary
        Clasgeom = New GeneraGeomShp()
        Clasgeom.log = log
        Try
            CalcolaRettangoliIngombro(Pf)
            ArchiviaFiduciale(Pf)

        Catch ex As Exception
            logger.Error("Errore nella scrittura punto fiduciale " & Pf.valore & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoFiduciale): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: scrittura fiduciale " & Pf.valore & "; " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A point has no extent, so each rectangle collapses to its coordinate, with X at index 0 and
    ''' Y at index 1; e.g. a fiducial at (1500.2, 870.4) gives Xmin = Xmax = 1500.2 and Ymin = Ymax
    ''' = 870.4.
    ''' </summary>
    Private Sub CalcolaRettangoliIngombro(ByVal PF As Caratt_Fiduciale)
        rett_PTO = New DatiRettangoloIngombro
        rett_txt = New DatiRettangoloIngombro

        Try

            rett_PTO.Xmax = PF.Coord_FIduciale(0)
            rett_PTO.Xmin = PF.Coord_FIduciale(0)
            rett_PTO.Ymax = PF.Coord_FIduciale(1)
            rett_PTO.Ymin = PF.Coord_FIduciale(1)

            ' When no label is written, rett_txt keeps its default values and is never added to
            ' listRett.
            If PF.ScrivereText Then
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

    Public Function ReturnRettangoloIngombro() As ListDictionary
        Return listRett
    End Function


    Private Sub ArchiviaFiduciale(ByVal PF As Caratt_Fiduciale)
        Dim tabGeom As InfoShape
        Dim tabGeomtxt As InfoShape
        Dim IDPF As String
        Try
            ' Point identifier shared by the point and its label: the file name without its last
            ' four characters plus Nfiduciale padded to six digits, e.g. "A123_B.CXF" with
            ' Nfiduciale 42 gives "A123_B000042". Nfiduciale is only read, so the caller advances
            ' it, and a name shorter than four characters throws here.
            IDPF = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nfiduciale, "000000")

            ' Incremented before building, so maxID becomes the one-based record count and the DBF
            ' writers use maxID - 1 as the zero-based row; e.g. maxID 4 becomes 5 and row 4 is
            ' filled.
            datiCXF.DatShape("GC_PUNTOFIDUCIALE").maxID += 1
            tabGeom = CType(datiCXF.DatShape("GC_PUNTOFIDUCIALE"), InfoShape)
            ' Attributes are written only when the point shape is reported as stored.
            If Clasgeom.CostruisciTestoPuntiforme(PF.Coord_FIduciale, tabGeom) Then
                Me.DbfPuntoFiduciale(tabGeom, PF)
            End If

            ' The label is a second point at Coord_TestoFid in its own layer, with its own maxID
            ' counter, linked back to the point through IDPF.
            If PF.ScrivereText Then
                datiCXF.DatShape("GC_TESTOPUNTOFIDUCIALE").maxID += 1
                tabGeomtxt = CType(datiCXF.DatShape("GC_TESTOPUNTOFIDUCIALE"), InfoShape)
                If Clasgeom.CostruisciTestoPuntiforme(PF.Coord_TestoFid, tabGeomtxt) Then
                    Me.DbfTestoPuntoFiduciale(tabGeomtxt, PF, IDPF)
                End If
            End If

        Catch ex As Exception

            logger.Error("Errore nella scrittura del punto fiduciale " & PF.valore & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaFiduciale): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Punto Fiduciale " & PF.CodiceSim & " del file: " & datiCXF.NomeFile & " " & ex.Message)

        Finally
            ' Clearing the fields leaves listRett intact, since it already holds references to the
            ' same rectangle objects.
            tabGeom = Nothing
            rett_txt = Nothing
            rett_PTO = Nothing
        End Try
    End Sub

    Private Sub DbfPuntoFiduciale(ByVal tabGeom As InfoShape, ByVal pf As Caratt_Fiduciale)
        Try
            ' Recomputes the same value as IDPF, so the point's ID matches the label's IDPF field.
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nfiduciale, "000000"))
            ' CODMAPPA is the first 11 characters of the file name; Left returns the whole name
            ' when it is shorter.
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
            ShapeLib.DBFWriteIntegerAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "TIPOSIMBOL"), pf.CodiceSim)

            ' An empty valore stores NOME as 0; any other text must convert to Integer, otherwise
            ' the cast throws, the catch below logs it, and the point is left out of listRett
            ' although its geometry was stored.
            If (pf.valore = "") Then
                ShapeLib.DBFWriteIntegerAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "NOME"), 0)
            Else
                ShapeLib.DBFWriteIntegerAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "NOME"), CType(pf.valore, Integer))
            End If

            If pf.interno Then
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "E")
            Else
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "I")
            End If

            ' Stores the one-based record number (row index + 1) as text so the rectangle can be
            ' matched to its record.
            rett_PTO.numRecord = CType(tabGeom.maxID, String)
            listRett.Add("GC_PUNTOFIDUCIALE", rett_PTO)

        Catch ex As Exception
            logger.Error("Errore nella scrittura dbf del punto fiduciale " & pf.valore & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaFiduciale): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dbf dell'elemento Punto Fiduciale " & pf.CodiceSim & " del file: " & datiCXF.NomeFile & " " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' IDPF comes from ArchiviaFiduciale; writing it ties this label record to its point record.
    ''' </summary>
    Private Sub DbfTestoPuntoFiduciale(ByVal tabGeom As InfoShape, ByVal pf As Caratt_Fiduciale, ByVal IDPF As String)
        Try
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nfiduciale, "000000"))
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
            ' VALTESTO keeps valore as raw text, while the point layer stores it as the integer
            ' NOME.
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "VALTESTO"), pf.valore)
            ' Uses the same interno-to-EST_INT letters as the point record, so point and label
            ' agree.
            If pf.interno Then
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "E")
            Else
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "I")
            End If
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDPF"), IDPF)
            ShapeLib.DBFWriteIntegerAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "DIMENSIONE"), 0)

            ' Reached only when every attribute above was written, so a key in listRett means a
            ' complete record.
            rett_txt.numRecord = CType(tabGeom.maxID, String)
            listRett.Add("GC_TESTOPUNTOFIDUCIALE", rett_txt)

        Catch ex As Exception
            logger.Error("Errore nella scrittura dbf del testo punto fiduciale " & pf.valore & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaFiduciale): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dbf dell'elemento testo Punto Fiduciale " & pf.CodiceSim & " del file: " & datiCXF.NomeFile & " " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
