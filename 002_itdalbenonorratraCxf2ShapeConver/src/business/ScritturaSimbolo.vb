' Writes one point symbol into the GC_SIMBOLO shapefile and its DBF table, and records its
' bounding box. ScriviElementoSimbolo builds the box directly from the point. ArchiviaSimbolo then
' raises the shared maxID counter in InfoCXF and asks GeneraGeomShp for the point shape. Only when
' that returns True does DbfSimbolo write the ID, symbol code, angle, map identifiers and EST_INT
' flag. SetDatiCXF must be called before writing, since each step reads datiCXF.
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities
Imports MapTools
Imports MapTools.ShapeLib
Imports System.IO
Namespace business
Public Class ScritturaSimbolo
    ''' <summary>
    ''' File number for PrintLine error output, shared with the geometry helper.
    ''' </summary>
    Public log As Integer
    Public GeneralComune As DatiPerComune
    Private listRett As ListDictionary
    Private rett_PTO As DatiRettangoloIngombro
    Private datiCXF As InfoCXF
    Private Clasgeom As GeneraGeomShp
    Public Sub SetDatiCXF(odati As InfoCXF)
        datiCXF = odati
    End Sub

    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function
    Public Sub ScriviElementoSimbolo(simb As Caratt_Simbolo)
        ' The list is recreated on every call, so it reports only the latest symbol.
        listRett = New ListDictionary()
        Clasgeom = New GeneraGeomShp()
        Clasgeom.log = log
        Try

            CalcolaRettangoliIngombro(simb)
            ArchiviaSimbolo(simb)

        Catch ex As Exception
            PrintLine(log, "Errore: scrittura simbolo " & simb.Codice & "; " & ex.Message)
            logger.Error("Errore nella scrittura  dell'elemento simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoSimbolo): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' A point gives a zero-size box: both X bounds take Coord_Punto(0) and both Y bounds take
    ''' Coord_Punto(1), so (1500.5, 300.0) yields Xmin = Xmax = 1500.5 and Ymin = Ymax = 300.0. A
    ''' coordinate array with fewer than two values is only logged, and the box is left partly
    ''' filled.
    ''' </summary>
    Private Sub CalcolaRettangoliIngombro(simb As Caratt_Simbolo)
        rett_PTO = New DatiRettangoloIngombro
        Try
            rett_PTO.Xmax = simb.Coord_Punto(0)
            rett_PTO.Xmin = simb.Coord_Punto(0)
            rett_PTO.Ymax = simb.Coord_Punto(1)
            rett_PTO.Ymin = simb.Coord_Punto(1)
        Catch ex As Exception
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro del simbolo " & simb.Codice & " ;" & ex.Message)
            logger.Error("Errore nel calcolo rettangolo ingombro  dell'elemento simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & ex.Message & "; " & ex.StackTrace)
        Finally
        End Try
    End Sub
    Public Function ReturnRettangoloIngombro() As ListDictionary
        Return listRett
    End Function
    Private Sub ArchiviaSimbolo(simb As Caratt_Simbolo)
        Dim tab_pto As InfoShape
        Try

            ' Raising maxID before the build makes it the one-based number of the new record;
            ' DbfSimbolo writes to zero-based row maxID - 1.
            datiCXF.DatShape.Item("GC_SIMBOLO").maxID = datiCXF.DatShape.Item("GC_SIMBOLO").maxID + 1
            tab_pto = datiCXF.DatShape.Item("GC_SIMBOLO")
            If Clasgeom.CostruisciTestoPuntiforme(simb.Coord_Punto, tab_pto) Then
                DbfSimbolo(tab_pto, simb)
            Else

            End If
        Catch ex As Exception
            logger.Error("Errore nella scrittura  dell'elemento simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaSimbolo): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento  Simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " " & ex.Message)

        Finally
            rett_PTO = Nothing
            tab_pto = Nothing
            rett_PTO = Nothing
        End Try
    End Sub
    Private Sub DbfSimbolo(tabGeom As InfoShape, simb As Caratt_Simbolo)
        Try
            ' ID is the file name minus its last four characters followed by NSimbolo padded to
            ' six digits, e.g. "M09.CXF" and 12 give "M09000012".
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.NSimbolo, "000000"))
            DBFWriteIntegerAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "TIPOSIMBOL"), simb.Codice)
            DBFWriteDoubleAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ANGOLO"), simb.angoloSim)
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDMAPPA"), datiCXF.IDmappa)


            If simb.interno = True Then
                DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "E")
            Else
                DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "I")
            End If

            ' The box is stored with its one-based record number only if all attribute writes
            ' succeeded; otherwise the list stays empty.
            rett_PTO.numRecord = tabGeom.maxID
            listRett.Add("GC_SIMBOLO", rett_PTO)
        Catch ex As Exception
            logger.Error("Errore nella scrittura Dbf  dell'elemento simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaSimbolo): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dbf dell'elemento  Simbolo " & simb.Codice & " del file: " & datiCXF.NomeFile & " " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
