' Writes one libretto line of a CXF file into the GC_LIBRETTO shapefile layer and records its
' bounding rectangle. After SetDatiCXF supplies the shared per-file InfoCXF,
' ScriviElementoLibretto resets the per-element state, computes the rectangle from the vertex
' list, builds the line and fills its DBF row. ReturnRettangoloIngombro then gives a dictionary
' holding the rectangle under GC_LIBRETTO, or an empty one when the line or its attributes were
' not written. Each method catches and logs its own errors.
Imports System.Collections.Specialized
Imports System.IO
Imports MapTools
Imports System.Data.OleDb
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities

Namespace business
Public Class ScritturaLibretto
    ''' <summary>
    ''' File number used by PrintLine; handed to the geometry builder and the rectangle calculator
    ''' so all three log to the same file.
    ''' </summary>
    Public log As Integer

    Public GeneralComune As DatiPerComune 'Il record di intestazione dei files

    Private listRett As ListDictionary
    Private rett_geom As DatiRettangoloIngombro
    Private Clasgeom As GeneraGeomShp

    ''' <summary>
    ''' Per-file state shared with the caller; GC_LIBRETTO's maxID is advanced in place here.
    ''' </summary>
    Private datiCXF As InfoCXF

    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        datiCXF = odati
    End Sub
    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function

    ''' <summary>
    ''' Rectangle first, then geometry: DbfLibretto stamps numRecord onto rett_geom, which the
    ''' previous element left as Nothing, so reversing the calls would send the DBF step into its
    ''' catch.
    ''' </summary>
    Public Sub ScriviElementoLibretto(ByVal libr As Caratt_libretto)

        ' Recreated per element, so ReturnRettangoloIngombro reports only this line.
        listRett = New ListDictionary
        Clasgeom = New GeneraGeomShp()
        Clasgeom.log = log
        Try
            CalcolaRettangoliIngombro(libr)
            ArchiviaLibretto(libr)

        Catch ex As Exception
            PrintLine(log, "Errore: scrittura libretto " & libr.Prot & "; " & ex.Message)
            logger.Error("Errore nella scrittura del libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoLibretto): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub
    Private Sub CalcolaRettangoliIngombro(ByVal libr As Caratt_libretto)
        ' If DefiniscoRettangoloIngombro throws, this empty rectangle stays in place, so the
        ' record is still written and reported with default bounds.
        rett_geom = New DatiRettangoloIngombro

        Dim DefRing As New DefinizioneRettangoloIngombro
        DefRing.filelogcomune = log
        Try
            rett_geom = DefRing.DefiniscoRettangoloIngombro(libr.CoordVerticiLib)
        Catch ex As Exception
            logger.Error("Errore nel calcolo rettangolo ingombro del libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro del libretto " & libr.Prot & " ;" & ex.Message)
        Finally
            DefRing = Nothing
        End Try
    End Sub
    Public Function ReturnRettangoloIngombro() As ListDictionary
        Return listRett
    End Function
    Private Sub ArchiviaLibretto(ByVal libr As Caratt_libretto)
        Dim tabGeom As InfoShape
        Try
            ' Incremented before building, making maxID the one-based record count; DbfLibretto
            ' fills row maxID - 1, e.g. maxID 9 becomes 10 and row 9 is written.
            datiCXF.DatShape("GC_LIBRETTO").maxID += 1
            tabGeom = CType(datiCXF.DatShape("GC_LIBRETTO"), InfoShape)

            ' Attributes are written only when CostruisciLinea reports the line was stored.
            If Clasgeom.CostruisciLinea(tabGeom, libr.CoordVerticiLib) Then
                Me.DbfLibretto(tabGeom, libr)
            End If

        Catch ex As Exception
            PrintLine(log, "Errore: nella scrittura dell'elemento Libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " " & ex.Message)
            logger.Error("Errore nella scrittura dell'elemento libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaLibretto): " & ex.Message & "; " & ex.StackTrace)

        Finally
            tabGeom = Nothing
            ' Clearing the field leaves the rectangle already placed in listRett intact.
            rett_geom = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' The ID is the file name minus its last four characters plus Nlibretto padded to six digits,
    ''' e.g. "A123_B.CXF" with Nlibretto 7 gives "A123_B000007"; Nlibretto is only read here.
    ''' </summary>
    Private Sub DbfLibretto(ByVal tabGeom As InfoShape, ByVal libr As Caratt_libretto)
        Try
            'codice mappa = char(11)
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
            'id Mappa
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDMAPPA"), datiCXF.IDmappa)

            'dati di identificativo del contenuto
            'Prot
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "PROTOCOLLO"), libr.Prot)
            'Tratto
            ShapeLib.DBFWriteIntegerAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "TIPOTRATTO"), libr.Tratto)

            'campo ID
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, (tabGeom.maxID - 1), Clasgeom.ReturnIdField(tabGeom.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nlibretto, "000000"))


            ' numRecord keeps the one-based record number as text so the rectangle can be matched
            ' to its row; it is added only after every attribute above succeeded.
            rett_geom.numRecord = CType(tabGeom.maxID, String)
            listRett.Add("GC_LIBRETTO", rett_geom)

        Catch ex As Exception
            PrintLine(log, "Errore: nella scrittura dbf dell'elemento Libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " " & ex.Message)
            logger.Error("Errore nella scrittura dbf dell'elemento libretto " & libr.Prot & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaLibretto): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub
End Class
End Namespace
