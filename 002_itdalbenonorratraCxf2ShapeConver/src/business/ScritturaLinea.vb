' Writes one line feature into the GC_LINEA shapefile and its DBF table, and records the line's
' bounding box. ScriviElementoLinea first computes the box from the polyline. ArchiviaLinea then
' raises the shared record counter in InfoCXF and builds the geometry. Only when that build
' returns True does DbfLinea fill the attribute row and store the box. SetDatiCXF must be called
' first, because every step reads datiCXF, and the counter stored there carries over from one call
' to the next.
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities
Imports MapTools
Imports MapTools.ShapeLib
Imports System.IO
Namespace business
Public Class ScritturaLinea
    ''' <summary>
    ''' Visual Basic file number used by PrintLine for error messages; it is also passed to the
    ''' geometry and bounding-box helpers.
    ''' </summary>
    Public log As Integer
    Public GeneralComune As DatiPerComune
    Private Clasgeom As GeneraGeomShp
    Private listRett As ListDictionary
    Private rett_lin As DatiRettangoloIngombro
    Private datiCXF As InfoCXF
    Public Sub SetDatiCXF(odati As InfoCXF)
        datiCXF = odati
    End Sub

    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function
    Public Sub ScriviElementoLinea(line As Caratt_Linea)
        ' The list is recreated on every call, so ReturnRettangoloIngombro reflects only the
        ' latest line: one GC_LINEA entry, or none if the geometry or DBF write failed.
        listRett = New ListDictionary()
        Clasgeom = New GeneraGeomShp()
        Clasgeom.log = log

        Try

            Call CalcolaRettangoliIngombro(line)
            ArchiviaLinea(line)
        Catch ex As Exception
            PrintLine(log, "Errore: scrittura linea di tratto " & line.Tratto & "; " & ex.Message)
            logger.Error("Errore nella scrittura dell'elemento linea di tratto " & line.Tratto & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoLinea): " & ex.Message & "; " & ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' rett_lin is replaced before the Try. If DefiniscoRettangoloIngombro throws, the error is
    ''' only logged, and the empty box still reaches DbfLinea.
    ''' </summary>
    Private Sub CalcolaRettangoliIngombro(line As Caratt_Linea)
        rett_lin = New DatiRettangoloIngombro
        Dim clasRett As DefinizioneRettangoloIngombro
        clasRett = New DefinizioneRettangoloIngombro
        clasRett.filelogcomune = log
        Try
            rett_lin = clasRett.DefiniscoRettangoloIngombro(line.Coord_Polilinea)
        Catch ex As Exception
            logger.Error("Errore nel calcolo rettangolo ingombro dell'elemento linea di tratto " & line.Tratto & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro della linea " & line.Tratto & " ;" & ex.Message)
        Finally
            clasRett = Nothing
        End Try
    End Sub
    Public Function ReturnRettangoloIngombro() As ListDictionary
        Return listRett
    End Function
    Private Sub ArchiviaLinea(line As Caratt_Linea)
        Dim tab_lin As InfoShape
        Try
            ' Raising the counter first makes maxID the one-based number of the new record, and
            ' the attributes go to zero-based row maxID - 1; e.g. maxID 7 becomes 8 and row 7 is
            ' written.
            datiCXF.DatShape.Item("GC_LINEA").maxID = datiCXF.DatShape.Item("GC_LINEA").maxID + 1
            tab_lin = datiCXF.DatShape.Item("GC_LINEA")
            If Clasgeom.CostruisciLinea(tab_lin, line.Coord_Polilinea) Then
                DbfLinea(tab_lin, line)
            Else
            End If
        Catch ex As Exception
            logger.Error("Errore nella scrittura dell'elemento linea di tratto " & line.Tratto & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaLinea): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Linea del file: " & datiCXF.NomeFile & " " & ex.Message)
        Finally
            tab_lin = Nothing
            rett_lin = Nothing
        End Try
    End Sub
    Private Sub DbfLinea(tabGeom As InfoShape, line As Caratt_Linea)
        Try
            ' CODMAPPA takes the first 11 characters of the file name. ID drops the file name's
            ' last four characters and appends Nlinea padded to six digits, so "A12.CXF" with
            ' Nlinea 42 gives "A12000042".
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nlinea, "000000"))

            If line.interno = True Then
                DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "E")
            Else
                DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "I")
            End If
            DBFWriteIntegerAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "TIPOTRATTO"), line.Tratto)
            DBFWriteIntegerAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "TIPOLINEA"), line.linea)

            ' Storing the one-based record number ties the box to the shape just written.
            rett_lin.numRecord = tabGeom.maxID
            listRett.Add("GC_LINEA", rett_lin)
        Catch ex As Exception
            logger.Error("Errore nella scrittura dbf dell'elemento linea di tratto " & line.Tratto & " del file: " & datiCXF.NomeFile & " (funzione DbfLinea): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dbf dell'elemento Linea del file: " & datiCXF.NomeFile & " " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
