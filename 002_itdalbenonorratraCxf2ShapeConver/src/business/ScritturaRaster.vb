' Writes one raster reference into the GC_RASTER shapefile and its DBF table, and records its
' bounding box. ScriviElementoRaster computes the box from the raster's vertex coordinates.
' ArchiviaRaster then raises the shared maxID counter in InfoCXF and asks GeneraGeomShp to build
' the shape. DbfRaster writes the attributes only when that build returns True. SetDatiCXF must be
' called first. Errors are written to the PrintLine file and the logger rather than rethrown.
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities
Imports MapTools
Imports MapTools.ShapeLib
Imports System.IO
Namespace business
Public Class ScritturaRaster
    Public log As Integer
    Public GeneralComune As DatiPerComune
    Private listRett As ListDictionary
    Private rett_geom As DatiRettangoloIngombro
    Private datiCXF As InfoCXF
    Private Clasgeom As GeneraGeomShp

    Public Sub SetDatiCXF(odati As InfoCXF)
        datiCXF = odati
    End Sub

    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function
    ''' <summary>
    ''' A fresh list on each call means ReturnRettangoloIngombro gives only this raster's entry, or
    ''' an empty list when the shape or attribute write failed.
    ''' </summary>
    Public Sub ScriviElementoRaster(rast As Caratt_Raster)
        listRett = New ListDictionary()

        Clasgeom = New GeneraGeomShp()
        Clasgeom.log = log
        Try
            CalcolaRettangoliIngombro(rast)
            ArchiviaRaster(rast)
        Catch ex As Exception
            logger.Error("Errore nella scrittura dell'elemento raster " & rast.NomeR & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoRaster): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: scrittura raster " & rast.NomeR & "; " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' A failure here is only logged, so rett_geom stays the empty box created above and can still
    ''' be stored by DbfRaster.
    ''' </summary>
    Private Sub CalcolaRettangoliIngombro(raster As Caratt_Raster)
        rett_geom = New DatiRettangoloIngombro
        Dim clasRett As DefinizioneRettangoloIngombro
        clasRett = New DefinizioneRettangoloIngombro
        clasRett.filelogcomune = log
        Try
            rett_geom = clasRett.DefiniscoRettangoloIngombro(raster.Coord_VerticiRaster)
        Catch ex As Exception
            logger.Error("Errore nel calcolo rettangolo ingombro  dell'elemento raster " & raster.NomeR & " del file: " & datiCXF.NomeFile & " (funzione CalcolaRettangoliIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro del riferimento raster " & raster.NomeR & " ;" & ex.Message)
        Finally
            clasRett = Nothing
        End Try
    End Sub
    Public Function ReturnRettangoloIngombro() As ListDictionary
        Return listRett
    End Function
    Private Sub ArchiviaRaster(raster As Caratt_Raster)
        Dim tab_rastr As InfoShape
        Try
            ' Incrementing first makes maxID the one-based number of the new record; DbfRaster
            ' addresses zero-based row maxID - 1.
            datiCXF.DatShape.Item("GC_RASTER").maxID = datiCXF.DatShape.Item("GC_RASTER").maxID + 1
            tab_rastr = datiCXF.DatShape.Item("GC_RASTER")
            If Clasgeom.CostruisciRiferimRaster(tab_rastr, raster.Coord_VerticiRaster) Then
                DbfRaster(tab_rastr, raster)
            Else
            End If
        Catch ex As Exception
            logger.Error("Errore nella scrittura  dell'elemento raster " & raster.NomeR & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaRaster): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Raster " & raster.NomeR & " del file: " & datiCXF.NomeFile & " " & ex.Message)
        Finally
            tab_rastr = Nothing
            rett_geom = Nothing
        End Try
    End Sub
    Private Sub DbfRaster(tabGeom As InfoShape, raster As Caratt_Raster)
        Try
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "NOMERASTER"), raster.NomeR)
            ' ID is the file name without its last four characters plus NriferimentoRaster padded
            ' to six digits, e.g. "F01.CXF" and 3 give "F01000003".
            DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.NriferimentoRaster, "000000"))
            ' The box is added under GC_RASTER only after every attribute write succeeded,
            ' carrying the one-based record number.
            rett_geom.numRecord = tabGeom.maxID
            listRett.Add("GC_RASTER", rett_geom)
        Catch ex As Exception
            logger.Error("Errore nella scrittura dbf  dell'elemento raster " & raster.NomeR & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaRaster): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dbf dell'elemento Raster " & raster.NomeR & " del file: " & datiCXF.NomeFile & " " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
