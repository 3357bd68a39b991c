' Turns one parsed text element into a point record in one of three shapefile layers and sets up
' the element's bounding rectangle. ScriviElementoTesto drives the process: it resets the
' per-element state, builds a rectangle from the text point, and then ArchiviaTesto picks the
' layer, adds the point geometry and hands off to one of the Dbf* writers. Each writer fills the
' new DBF row and records the rectangle under its layer key. SetDatiCXF must be called first,
' because every step reads the file name, map id, layer table and counters from datiCXF.
Imports MapTools
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities
Namespace business
Public Class ScritturaTesto
    ''' <summary>
    ''' File number passed to PrintLine for the text log; it is copied into each new GeneraGeomShp.
    ''' </summary>
    Public log As Integer
    Public GeneralComune As DatiPerComune
    ''' <summary>
    ''' Rectangles produced by the latest ScriviElementoTesto call, keyed by layer name; it holds at
    ''' most one entry because it is recreated on every call.
    ''' </summary>
    Private listRett As System.Collections.Specialized.ListDictionary
    Private rett_txt As DatiRettangoloIngombro
    Private datiCXF As InfoCXF
    Private Clasgeom As GeneraGeomShp
    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        datiCXF = odati
    End Sub
    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function

    ''' <summary>
    ''' Entry point for a single text element: geometry/attribute errors are caught and logged, so a
    ''' bad element never stops the caller's loop.
    ''' </summary>
    Public Sub ScriviElementoTesto(ByVal testo As Caratt_Testo)

        ' Fresh dictionary and geometry helper per element, so ReturnRettangoloIngombro only ever
        ' reflects the element just written.
        listRett = New System.Collections.Specialized.ListDictionary
        Clasgeom = New GeneraGeomShp
        Clasgeom.log = log
        Try
            CalcolaRettangoliIngombro(testo)
            ArchiviaTesto(testo)
        Catch ex As Exception
            PrintLine(log, "Errore: scrittura Testo " & testo.contenuto & "; " & ex.Message)
            logger.Error("Errore nella scrittura  dell'elemento testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " (funzione ScriviElementoTesto): " & ex.Message & "; " & ex.StackTrace)
        End Try


    End Sub

    ''' <summary>
    ''' A text is a single point, so the rectangle is degenerate: min and max are both set to the
    ''' point, e.g. (10.5, 20.0) gives Xmin=Xmax=10.5, Ymin=Ymax=20.0.
    ''' </summary>
    Private Sub CalcolaRettangoliIngombro(ByVal testo As Caratt_Testo)

        rett_txt = New DatiRettangoloIngombro
        Try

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

    ''' <summary>
    ''' Empty dictionary if the element failed before a Dbf* writer reached its Add; Nothing before
    ''' the first ScriviElementoTesto call.
    ''' </summary>
    Public Function ReturnRettangoloIngombro() As System.Collections.Specialized.ListDictionary
        Return listRett
    End Function

    ''' <summary>
    ''' Layer choice is ordered: the Dir_sup flag wins over everything, then a nonzero dimensione
    ''' means an ordinary text, and a zero dimensione falls through to the raster parcel centroid
    ''' layer.
    ''' </summary>
    Private Sub ArchiviaTesto(ByVal testo As Caratt_Testo)
        Dim mygeometria As InfoShape
        Try

            If testo.Dir_sup Then
                ' The layer counter is advanced before the point is built, so maxID-1 is the row
                ' index the writers use, e.g. maxID 4 becomes 5 and attributes go to row 4. The
                ' counter advances even when CostruisciTestoPuntiforme returns False.
                datiCXF.DatShape("GC_DIRITTODISUPERFICIE").maxID = datiCXF.DatShape("GC_DIRITTODISUPERFICIE").maxID + 1
                mygeometria = datiCXF.DatShape("GC_DIRITTODISUPERFICIE")
                If Clasgeom.CostruisciTestoPuntiforme(testo.coord_testo, mygeometria) Then
                    DbfDirittoSuperficie(mygeometria, testo)
                End If
            ElseIf testo.dimensione <> 0 Then
                datiCXF.DatShape("GC_TESTO").maxID = datiCXF.DatShape("GC_TESTO").maxID + 1
                mygeometria = datiCXF.DatShape("GC_TESTO")
                If Clasgeom.CostruisciTestoPuntiforme(testo.coord_testo, mygeometria) Then
                    DbfTesto(mygeometria, testo)
                End If

            Else
                datiCXF.DatShape("GC_CENTPARTRASTER").maxID = datiCXF.DatShape("GC_CENTPARTRASTER").maxID + 1
                ' Only this branch advances its own element counter; it feeds the ID suffix
                ' written in DbfCentPartRaster.
                datiCXF.NcentroideParticRaster = datiCXF.NcentroideParticRaster + 1
                mygeometria = datiCXF.DatShape("GC_CENTPARTRASTER")
                If Clasgeom.CostruisciTestoPuntiforme(testo.coord_testo, mygeometria) Then
                    DbfCentPartRaster(mygeometria, testo)
                End If

            End If

        Catch ex As Exception
            PrintLine(log, "Errore: nella scrittura dell'elemento Testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & testo.coord_testo(0) & " Errore: " & ex.Message)
            logger.Error("Errore nella scrittura dell'elemento Testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & testo.coord_testo(0) & " (funzione ArchiviTesto): " & ex.Message & "; " & ex.StackTrace)
        Finally
            ' Clearing the field does not affect the dictionary, which keeps its own reference to
            ' the rectangle already added by a Dbf* writer.
            rett_txt = Nothing
            mygeometria = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Field positions are looked up by name on every write, so column order in the DBF does not
    ''' matter, but each named field must exist.
    ''' </summary>
    Private Sub DbfDirittoSuperficie(ByVal tabGeom As InfoShape, ByVal testo As Caratt_Testo)
        Try
            ShapeLib.DBFWriteDoubleAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ANGOLO"), testo.angolo)
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
            ShapeLib.DBFWriteIntegerAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "DIMENSIONE"), testo.dimensione)
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "VALTESTO"), testo.contenuto)
            ' ID = file name minus its last four characters plus a six-digit counter, e.g.
            ' "ABCDEFG.CXF" with counter 7 gives "ABCDEFG000007"; NdirittiSuperficie is read here,
            ' not advanced.
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.NdirittiSuperficie, "000000"))

            ' EST_INT receives "E" when interno is True and "I" otherwise; the same mapping is
            ' used in all three writers.
            If testo.interno Then
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "E")
            Else
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "I")
            End If
            ' numRecord stores maxID (one above the row index just written), and the rectangle is
            ' registered only after every attribute write succeeded.
            rett_txt.numRecord = tabGeom.maxID
            listRett.Add("GC_DIRITTODISUPERFICIE", rett_txt)
        Catch ex As Exception
            PrintLine(log, "Errore: nella scrittura DBF dell'elemento diritto di superficie " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & testo.coord_testo(0) & " Errore: " & ex.Message)
            logger.Error("Errore nella scrittura DBF dell'elemento diritto di superficie " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & testo.coord_testo(0) & " (funzione ArchiviTesto): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Same attributes as DbfDirittoSuperficie for the GC_TESTO layer, with Ntesto supplying the ID
    ''' counter.
    ''' </summary>
    Private Sub DbfTesto(ByVal tabGeom As InfoShape, ByVal testo As Caratt_Testo)
        Try
            ShapeLib.DBFWriteDoubleAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ANGOLO"), testo.angolo)
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
            ShapeLib.DBFWriteIntegerAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "DIMENSIONE"), testo.dimensione)
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "VALTESTO"), testo.contenuto)

            If testo.interno = True Then
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "E")
            Else
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "I")
            End If
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Ntesto, "000000"))
            rett_txt.numRecord = tabGeom.maxID
            listRett.Add("GC_TESTO", rett_txt)
        Catch ex As Exception
            PrintLine(log, "Errore: nella scrittura DBF dell'elemento testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & testo.coord_testo(0) & " Errore: " & ex.Message)
            logger.Error("Errore nella scrittura DBF dell'elemento testo " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & testo.coord_testo(0) & " (funzione ArchiviTesto): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Centroid rows carry no DIMENSIONE field (it is zero on this path) and take their ID counter
    ''' from NcentroideParticRaster, which was already advanced in ArchiviaTesto.
    ''' </summary>
    Private Sub DbfCentPartRaster(ByVal tabGeom As InfoShape, ByVal testo As Caratt_Testo)
        Try

            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.NcentroideParticRaster, "000000"))
            ShapeLib.DBFWriteDoubleAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "ANGOLO"), testo.angolo)
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
            ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "VALTESTO"), testo.contenuto)

            If testo.interno = True Then
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "E")
            Else
                ShapeLib.DBFWriteStringAttribute(tabGeom.FilDbf, tabGeom.maxID - 1, Clasgeom.ReturnIdField(tabGeom.FilDbf, "EST_INT"), "I")
            End If
            rett_txt.numRecord = tabGeom.maxID
            listRett.Add("GC_CENTPARTRASTER", rett_txt)
        Catch ex As Exception
            PrintLine(log, "Errore: nella scrittura DBF dell'elemento centroide particella raster " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & testo.coord_testo(0) & " Errore: " & ex.Message)
            logger.Error("Errore nella scrittura DBF dell'elemento centroide particella raster " & testo.contenuto & " del file: " & datiCXF.NomeFile & " coord= " & testo.coord_testo(0) & " (funzione ArchiviTesto): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

End Class
End Namespace
