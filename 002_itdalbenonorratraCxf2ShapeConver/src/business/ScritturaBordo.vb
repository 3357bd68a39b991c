Option Explicit On
Imports MapTools
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities


Namespace business
''' <summary>
''' Writes one boundary element per ScriviElementoBordo call into the shapefile layers held in
''' datiCXF.DatShape. It also lists, by layer name, the bounding rectangle and record count of each
''' record written. Per-element state lives in fields, so calls on one instance must not overlap.
''' </summary>
Public Class ScritturaBordo

#Region "#Members"
    ''--Scrive codice in Log...
    Public log As Integer
    ''' <summary>
    ''' Shared across elements. Its counters iLen6, i_codS and i_codA keep growing across calls, so
    ''' each substitute code built from them gets a new number. TutteTab and Censuario choose the
    ''' optional label layers and the FG_MAPPALE format. Roads, water, buildings and parcels need it
    ''' set.
    ''' </summary>
    Public GeneralComune As DatiPerComune
    ''' <summary>
    ''' Holds the InfoCXF given to SetDatiCXF. Every Archivia method reads its state here: the layer
    ''' table DatShape, the sequence numbers Nmappa, Nstrada, Nacqua, Nedificio and Nparticella, the
    ''' Fondiario and QuadroUnione flags, NomeFile, and IDmappa, which the sheet step sets and the
    ''' other element types copy. The methods also raise each layer's maxID and the leader-line
    ''' counters on it. getDatiCXF hands it back after the writes.
    ''' </summary>
    Private datiCXF As InfoCXF
    ''' <summary>
    ''' Rebuilt for every element. Keys are layer names and values are the rectangles below with
    ''' numRecord filled in. ListDictionary.Add throws on a repeated key.
    ''' </summary>
    Private listRett As Collections.Specialized.ListDictionary
    ''' <summary>
    ''' Extent of the element's own vertices.
    ''' </summary>
    Private rett_geom As DatiRettangoloIngombro
    ''' <summary>
    ''' Degenerate rectangle at the label point P_Esterno.
    ''' </summary>
    Private rett_txt As DatiRettangoloIngombro
    ''' <summary>
    ''' Extent of the segment from P_Esterno to P_Interno, stored for leader lines.
    ''' </summary>
    Private rett_lin As DatiRettangoloIngombro
    ''' <summary>
    ''' Geometry builder, replaced at the start of each ScriviElementoBordo call. For each layer the
    ''' Archivia methods call CostrusciPoligono, CostruisciTestoPuntiforme_perBordo or
    ''' CostruisciLineaColl on it and test the Boolean result. True leads to the attribute writes
    ''' and the listRett entry, and False skips both. Its ReturnIdField supplies the field index for
    ''' every DBF attribute write in this class.
    ''' </summary>
    Private Clasgeom As GeneraGeomShp
#End Region


#Region "#Settings"

    ''' <summary>
    ''' Must be called before ScriviElementoBordo. Every Archivia method reads layers, counters,
    ''' flags and the file name from this object.
    ''' </summary>
    Public Sub SetDatiCXF(ByVal odati As InfoCXF)
        ' Nothing is checked here. The Archivia methods use datiCXF without testing it, so this
        ' call has to come before the first ScriviElementoBordo.
        datiCXF = odati
    End Sub

    ''' <summary>
    ''' Returns datiCXF with the maxID values, leader-line counters and IDmappa left by the elements
    ''' written so far, so the caller can read them after a batch of ScriviElementoBordo calls.
    ''' </summary>
    Public Function getDatiCXF() As InfoCXF
        Return datiCXF
    End Function

#End Region

#Region "#Comportamenti"
    ''' <summary>
    ''' Handles one element. Rectangles are computed first because each Archivia method stores them
    ''' into listRett; then the method dispatches on Tipo 1 to 5. Any other Tipo writes nothing and
    ''' leaves listRett empty.
    ''' </summary>
    Public Sub ScriviElementoBordo(ByVal bordo As Caratt_bordo)
        '--Scrive elemento bordo...
        listRett = New Collections.Specialized.ListDictionary
        ' A new geometry builder for each element, sharing the same log file number.
        Clasgeom = New GeneraGeomShp
        ' log is the VB file number that PrintLine writes to, so the builder reports into the same
        ' conversion log as this class. It has to refer to an open file before the first element,
        ' because the Catch blocks in this class write to it.
        Clasgeom.log = log


        Try
            ' Must run before the dispatch, because the Archivia methods store rett_geom, rett_txt
            ' and rett_lin and then set those fields to Nothing in their Finally blocks.
            CalcolaRettangoliIngombro(bordo)
            ' Each case hands the element to one Archivia method. That method writes the polygon
            ' record and, depending on the element's flags and label position, label and
            ' leader-line records into further layers. All of them share the rectangle fields and
            ' listRett, so only one runs per call.
            Select Case bordo.Tipo
                Case 1 '--Bordo MAPPA
                    ArchiviaMappa(bordo)
                Case 2 '--Bordo STRADA
                    ArchiviaStrada(bordo)
                Case 3 '--Bordo ACQUA
                    ArchiviaAcqua(bordo)
                Case 4 '--Bordo EDIFICIO
                    ArchiviaEdificio(bordo)
                Case 5 '--Bordo PARTICELLA
                    ArchiviaParticella(bordo)
            End Select
        Catch ex As Exception
            ' Failures are reported to both log4net and the conversion log file and are not
            ' rethrown. Records written before the failure stay in their layers.
            logger.Error("Errore nella scrittura bordo " & bordo.Cod_Bordo & " (funzione ScriviElementoBordo): " & ex.Message & "; " & ex.StackTrace)
            ' The log4net line above also carries the stack trace, while the conversion log file
            ' receives only the element code and the message.
            PrintLine(log, "Errore: scrittura bordo " & bordo.Cod_Bordo & "; " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds all three rectangles for the element. When ScrivereText is False, rett_txt and
    ''' rett_lin stay as empty new objects. If the calculation throws, the error is only logged and
    ''' the Archivia step still runs with whatever rectangles were set.
    ''' </summary>
    Private Sub CalcolaRettangoliIngombro(ByVal bordo As Caratt_bordo)
        Dim rettIngombro As DefinizioneRettangoloIngombro
        ' All three rectangles are replaced before the Try. Even when the helper throws, each
        ' Archivia method therefore finds a non-Nothing object on which to set numRecord before
        ' adding it to listRett.
        rett_geom = New DatiRettangoloIngombro
        rett_txt = New DatiRettangoloIngombro
        rett_lin = New DatiRettangoloIngombro
        rettIngombro = New DefinizioneRettangoloIngombro
        ' The rectangle helper gets the same log file number as this class.
        rettIngombro.filelogcomune = log
        Try
            ' The helper's result replaces the empty object just made. If it throws here,
            ' rett_geom stays the empty object and rett_txt and rett_lin are never filled.
            rett_geom = rettIngombro.DefiniscoRettangoloIngombro(bordo.Coord_Bordo)
            If bordo.ScrivereText = True Then
                ' All four bounds come from the single label point: with P_Esterno (10, 20), Xmin
                ' and Xmax are 10 and Ymin and Ymax are 20. Index 0 is read as X and index 1 as Y,
                ' the same layout the EST_INT tests use.
                rett_txt.Xmax = bordo.P_Esterno(0)
                rett_txt.Xmin = bordo.P_Esterno(0)
                rett_txt.Ymax = bordo.P_Esterno(1)
                rett_txt.Ymin = bordo.P_Esterno(1)
                ' Two-point array: row 0 holds the label point and row 1 the inner point, so the
                ' extent covers both ends of the leader line.
                Dim rettIngombro_n(1, 1) As Double
                rettIngombro_n(0, 0) = bordo.P_Esterno(0)
                rettIngombro_n(0, 1) = bordo.P_Esterno(1)
                rettIngombro_n(1, 0) = bordo.P_Interno(0)
                rettIngombro_n(1, 1) = bordo.P_Interno(1)
                rett_lin = rettIngombro.DefiniscoRettangoloIngombro(rettIngombro_n)
            End If
        Catch ex As Exception
            logger.Error("Errore nel calcolo rettangolo ingombro del bordo " & bordo.Cod_Bordo & " (funzione CalcolaRettangoliIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel calcolo rettangolo ingombro del bordo " & bordo.Cod_Bordo & " ;" & ex.Message)
        Finally
            rettIngombro = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Holds only the records written for the latest element. The next ScriviElementoBordo call
    ''' replaces it.
    ''' </summary>
    Public Function ReturnRettangoloIngombro() As Collections.Specialized.ListDictionary
        ' Returns the field itself, not a copy. The next ScriviElementoBordo assigns a new
        ' ListDictionary to the field instead of clearing this one, so a caller may keep the
        ' returned object. Before the first call the field is Nothing.
        Return listRett
    End Function

    ''' <summary>
    ''' Sheet boundary. Codes are cut by position from Cod_Bordo, or from the file name when
    ''' Cod_Bordo contains "NLL". The source needs at least 11 characters, or Substring throws and
    ''' nothing is written. For "ABCDE012300": cod_Mappa "ABCD", cod_quadro "ABCDE", sezcens "E",
    ''' num_foglio 123, cod_foglio "ABCDE0123", cod_comune "00".
    ''' </summary>
    Private Sub ArchiviaMappa(ByVal bordo As Caratt_bordo)
        Dim cod_allegato As String
        Dim cod_foglio As String
        Dim cod_sezione As String
        Dim cod_comune As String
        Dim nome_file As String
        Dim num_foglio As Integer
        Dim sezcens As String
        Dim nomecorto As String
        Dim numVal As Integer
        Dim infoPoligono As InfoShape = Nothing
        Dim infoTesto As InfoShape
        Dim infoLinColl As InfoShape

        Try
            'GESTIONE IN ASSENZA DEL NOME FILE
            If InStr(bordo.Cod_Bordo, "NLL") = 0 Then
                nome_file = bordo.NomeFile
                ' These are fixed positions: 0-3 cod_comune, 4 sezcens, 6-8 num_foglio, 9-10
                ' cod_allegato, with 0-4 giving cod_sezione and 0-8 cod_foglio. Position 5 appears
                ' only inside those two prefixes. The building and parcel methods read the same
                ' 0-3, 4, 6-8 and 9-10 positions from datiCXF.NomeFile.
                cod_allegato = bordo.Cod_Bordo.Substring(9, 2)
                cod_foglio = bordo.Cod_Bordo.Substring(0, 9)
                cod_sezione = bordo.Cod_Bordo.Substring(0, 5)
                cod_comune = bordo.Cod_Bordo.Substring(0, 4)
                ' Implicit string-to-Integer conversion. Leading zeros vanish, so "012" becomes
                ' 12, and non-digits throw, which skips the whole element.
                num_foglio = bordo.Cod_Bordo.Substring(6, 3)
                ' A sezcens of "_" makes every NOMEFOGLIO, FG_MAPPALE and Mappale branch in this
                ' class leave sezcens itself out of the value. Any other character is placed in
                ' front of the sheet number.
                sezcens = bordo.Cod_Bordo.Substring(4, 1)
                ' nomecorto is the whole Cod_Bordo, not a fixed 11 characters. CODMAPPA and every
                ' ID built from it keep any extra characters, so a 13-character code gives a
                ' 19-character ID.
                nomecorto = bordo.Cod_Bordo
            Else
                ' An "NLL" anywhere in Cod_Bordo sends parsing to bordo.NomeFile. The warning is
                ' logged before the Substring calls, so it appears even when the file name then
                ' proves too short and the element is skipped.
                logger.Warn("Elemento Bordo Mappa del file nullo: " & bordo.NomeFile)
                PrintLine(log, "Attenzione: Elemento Bordo Mappa del file nullo: " & bordo.NomeFile)
                nome_file = bordo.NomeFile
                ' The same positions are read here from bordo.NomeFile. nomecorto then becomes the
                ' whole bordo.NomeFile, so CODMAPPA and the IDs carry every character of it.
                cod_allegato = bordo.NomeFile.Substring(9, 2)
                cod_foglio = bordo.NomeFile.Substring(0, 9)
                cod_sezione = bordo.NomeFile.Substring(0, 5)
                cod_comune = bordo.NomeFile.Substring(0, 4)
                num_foglio = bordo.NomeFile.Substring(6, 3)
                sezcens = bordo.NomeFile.Substring(4, 1)
                nomecorto = bordo.NomeFile
            End If
            ' QuadroUnione chooses between the sheet layers and the union-sheet layers. The leader
            ' line after them goes to GC_LINEACOLLFOGLIO in either case.
            If datiCXF.QuadroUnione = False Then
                '--GC_FOGLIO
                If datiCXF.DatShape("GC_FOGLIO") IsNot Nothing Then
                    ' Shapelib record indexes are zero-based, so after the increment maxID - 1 is
                    ' the record written by the builder call below. The counter is raised even
                    ' when the builder returns False.
                    datiCXF.DatShape("GC_FOGLIO").maxID = datiCXF.DatShape("GC_FOGLIO").maxID + 1
                    ' DirectCast throws InvalidCastException when the entry is not an InfoShape.
                    ' The method's Catch logs it, and the rest of the element is skipped.
                    infoPoligono = DirectCast(datiCXF.DatShape("GC_FOGLIO"), InfoShape)
                    ' On False nothing more is done for GC_FOGLIO, not even the IDmappa update.
                    ' The label and leader-line steps are separate Ifs and still run.
                    If Clasgeom.CostrusciPoligono(bordo, infoPoligono) Then
                        ' DBFWriteStringAttribute takes ReturnIdField's result as its field index.
                        ' numVal only carries it from one call to the next here; the later writes
                        ' pass the lookup inline with the same effect.
                        numVal = Clasgeom.ReturnIdField(infoPoligono.FilDbf, "ALL_SVI")
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, numVal, cod_allegato)
                        numVal = Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODFOGLIO")
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, numVal, cod_foglio)
                        ''--Aggiungo valori nel DBF del poligono
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODSEZIONE"), cod_sezione)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "COMUNE"), cod_comune)
                        ' FOGLIO is written as an integer, so the "012" at positions 6-8 is stored
                        ' as 12. The NOMEFOGLIO strings below also use 12 without leading zeros.
                        ShapeLib.DBFWriteIntegerAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FOGLIO"), num_foglio)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "SEZCENS"), sezcens)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODMAPPA"), nomecorto)
                        ' The ID is the code followed by Nmappa padded to six digits: Nmappa 7
                        ' gives "ABCDE012300000007". Values above 999999 add digits.
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "ID"), nomecorto & Format(datiCXF.Nmappa, "000000"))

                        ' NOMEFOGLIO drops the section when sezcens is "_" and drops cod_allegato
                        ' when it is "00". With num_foglio 12 this gives "12", or "1201" with
                        ' cod_allegato "01", or "E_12" with sezcens "E", or "E_1201" with both.
                        If sezcens = "_" Then
                            If cod_allegato = "00" Then
                                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOMEFOGLIO"), num_foglio)
                            Else
                                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOMEFOGLIO"), num_foglio & cod_allegato)
                            End If
                        Else
                            If cod_allegato = "00" Then
                                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOMEFOGLIO"), sezcens & "_" & num_foglio)
                            Else
                                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOMEFOGLIO"), sezcens & "_" & num_foglio & cod_allegato)
                            End If

                        End If

                        ''--Memor
                        datiCXF.IDmappa = nomecorto & Format(datiCXF.Nmappa, "000000")
                        ' numRecord gets the record count, one more than the zero-based index used
                        ' for the attributes. IDmappa, set just above, is what later road, water,
                        ' building and parcel records copy into IDMAPPA, so they carry the last
                        ' sheet written.
                        rett_geom.numRecord = infoPoligono.maxID
                        ' Every listRett.Add in this class sits inside the branch where that
                        ' layer's builder returned True. A missing key therefore means no record
                        ' was kept for the layer, even though its maxID may have been raised.
                        listRett.Add("GC_FOGLIO", rett_geom)
                    End If
                End If
                '--GC_TESTOFOGLIO
                If bordo.ScrivereText = True Then
                    ' The sheet label is written only when ScrivereText is set and the layer is
                    ' present.
                    If datiCXF.DatShape("GC_TESTOFOGLIO") IsNot Nothing Then
                        datiCXF.DatShape("GC_TESTOFOGLIO").maxID = datiCXF.DatShape("GC_TESTOFOGLIO").maxID + 1
                        infoTesto = DirectCast(datiCXF.DatShape("GC_TESTOFOGLIO"), InfoShape)
                        ' False is the third argument for every label layer in this method. Only
                        ' the building and parcel layers written under TutteTab pass True, and
                        ' only for a label away from its element.
                        If Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, infoTesto, False) Then
                            ShapeLib.DBFWriteDoubleAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "ANGOLO"), bordo.A_Car)
                            ' The label's CODMAPPA is the raw Cod_Bordo, while the polygon's is
                            ' nomecorto. The two differ when Cod_Bordo contains "NLL" and the file
                            ' name was parsed instead.
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "CODMAPPA"), bordo.Cod_Bordo)
                            ShapeLib.DBFWriteIntegerAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "DIMENSIONE"), bordo.D_Car)
                            ' The label ID is built exactly like the polygon's ID, from nomecorto
                            ' and Nmappa. This method reads Nmappa but does not change it.
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "ID"), nomecorto & Format(datiCXF.Nmappa, "000000"))
                            ' EST_INT is "E" when the label point differs from the inner point in
                            ' either coordinate, so the label sits away from the element;
                            ' otherwise it is "I". Every label layer in this class uses the same
                            ' test.
                            If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or _
                                bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                                ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "EST_INT"), "E")
                            Else
                                ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "EST_INT"), "I")
                            End If

                            ' This repeats the polygon's four-way NOMEFOGLIO choice. The format is
                            ' written out four times in this method (sheet, sheet label, union
                            ' sheet, union label), so a change must be made in each copy.
                            If sezcens = "_" Then
                                If cod_allegato = "00" Then
                                    ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "NOMEFOGLIO"), num_foglio)
                                Else
                                    ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "NOMEFOGLIO"), num_foglio & cod_allegato)
                                End If
                            Else
                                If cod_allegato = "00" Then
                                    ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "NOMEFOGLIO"), sezcens & "_" & num_foglio)
                                Else
                                    ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "NOMEFOGLIO"), sezcens & "_" & num_foglio & cod_allegato)
                                End If
                            End If
                            ' IDMAPPA takes the value set by the polygon step above. If that step
                            ' did not run, the value from an earlier sheet remains.
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                            ' VALTESTO holds Cod_Bordo as received, "NLL" included when the
                            ' file-name branch ran.
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                            rett_txt.numRecord = infoTesto.maxID
                            listRett.Add("GC_TESTOFOGLIO", rett_txt)
                        End If

                    End If
                End If
            ElseIf datiCXF.QuadroUnione = True Then
                ' The same attributes as GC_FOGLIO, written to the union-sheet layer.
                If datiCXF.DatShape("GC_QUADRO_UNIONE") IsNot Nothing Then
                    ' When DatShape gives Nothing for this layer, the union polygon and the
                    ' IDmappa update are skipped, while the union label below can still be
                    ' written.
                    datiCXF.DatShape("GC_QUADRO_UNIONE").maxID = datiCXF.DatShape("GC_QUADRO_UNIONE").maxID + 1
                    infoPoligono = DirectCast(datiCXF.DatShape("GC_QUADRO_UNIONE"), InfoShape)
                    If Clasgeom.CostrusciPoligono(bordo, infoPoligono) Then
                        ''--Aggiungo valori nel DBF del poligono
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "ALL_SVI"), cod_allegato)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODFOGLIO"), cod_foglio)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODSEZIONE"), cod_sezione)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "COMUNE"), cod_comune)

                        ShapeLib.DBFWriteIntegerAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FOGLIO"), num_foglio)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "SEZCENS"), sezcens)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODMAPPA"), nomecorto)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "ID"), nomecorto & Format(datiCXF.Nmappa, "000000"))
                        If sezcens = "_" Then
                            If cod_allegato = "00" Then
                                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOMEFOGLIO"), num_foglio)
                            Else
                                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOMEFOGLIO"), num_foglio & cod_allegato)
                            End If
                        Else
                            If cod_allegato = "00" Then
                                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOMEFOGLIO"), sezcens & "_" & num_foglio)
                            Else
                                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOMEFOGLIO"), sezcens & "_" & num_foglio & cod_allegato)
                            End If
                        End If
                        ''--Memor
                        datiCXF.IDmappa = nomecorto & Format(datiCXF.Nmappa, "000000")
                        rett_geom.numRecord = infoPoligono.maxID
                        ' QuadroUnione selects a single branch, so one element can list GC_FOGLIO
                        ' or GC_QUADRO_UNIONE but not both.
                        listRett.Add("GC_QUADRO_UNIONE", rett_geom)
                    End If
                End If
                If bordo.ScrivereText = True Then
                    If datiCXF.DatShape("GC_TESTOQUADRO_UNIONE") IsNot Nothing Then
                        datiCXF.DatShape("GC_TESTOQUADRO_UNIONE").maxID = datiCXF.DatShape("GC_TESTOQUADRO_UNIONE").maxID + 1
                        infoTesto = DirectCast(datiCXF.DatShape("GC_TESTOQUADRO_UNIONE"), InfoShape)
                        If Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, infoTesto, False) Then
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "CODMAPPA"), bordo.Cod_Bordo)
                            ShapeLib.DBFWriteIntegerAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "DIMENSIONE"), bordo.D_Car)
                            ShapeLib.DBFWriteDoubleAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "ANGOLO"), bordo.A_Car)
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "ID"), nomecorto & Format(datiCXF.Nmappa, "000000"))
                            If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or _
                                bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                                ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "EST_INT"), "E")
                            Else
                                ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "EST_INT"), "I")
                            End If

                            If sezcens = "_" Then
                                If cod_allegato = "00" Then
                                    ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "NOMEFOGLIO"), num_foglio)
                                Else
                                    ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "NOMEFOGLIO"), num_foglio & cod_allegato)
                                End If
                            Else
                                If cod_allegato = "00" Then
                                    ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "NOMEFOGLIO"), sezcens & "_" & num_foglio)
                                Else
                                    ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "NOMEFOGLIO"), sezcens & "_" & num_foglio & cod_allegato)
                                End If
                            End If

                            ' The union-sheet label stores the map ID in field IDMAPPAQU, not
                            ' IDMAPPA.
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "IDMAPPAQU"), datiCXF.IDmappa)
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                            rett_txt.numRecord = infoTesto.maxID
                            listRett.Add("GC_TESTOQUADRO_UNIONE", rett_txt)
                        End If


                    End If
                End If
            End If
            If bordo.ScrivereText = True Then
                ' A leader line is written only when the label is away from the element.
                ' Nlineacollmappa numbers these lines and is raised before the builder runs.
                If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or _
                        bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                    If datiCXF.DatShape("GC_LINEACOLLFOGLIO") IsNot Nothing Then
                        datiCXF.Nlineacollmappa += 1
                        datiCXF.DatShape("GC_LINEACOLLFOGLIO").maxID = datiCXF.DatShape("GC_LINEACOLLFOGLIO").maxID + 1
                        infoLinColl = DirectCast(datiCXF.DatShape("GC_LINEACOLLFOGLIO"), InfoShape)
                        ' Here the layer comes first and the element second, the reverse of the
                        ' argument order used by CostrusciPoligono and
                        ' CostruisciTestoPuntiforme_perBordo.
                        If Clasgeom.CostruisciLineaColl(infoLinColl, bordo) Then

                            ' The leader line refers back through IDMAPPA. Its CODMAPPA is the raw
                            ' Cod_Bordo, as on the sheet label, not nomecorto as on the polygon.
                            ShapeLib.DBFWriteStringAttribute(infoLinColl.FilDbf, infoLinColl.maxID - 1, Clasgeom.ReturnIdField(infoLinColl.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                            ShapeLib.DBFWriteStringAttribute(infoLinColl.FilDbf, infoLinColl.maxID - 1, Clasgeom.ReturnIdField(infoLinColl.FilDbf, "CODMAPPA"), bordo.Cod_Bordo)
                            ' The line ID uses Nlineacollmappa, not Nmappa: a count of 3 gives
                            ' nomecorto followed by "000003".
                            ShapeLib.DBFWriteStringAttribute(infoLinColl.FilDbf, infoLinColl.maxID - 1, Clasgeom.ReturnIdField(infoLinColl.FilDbf, "ID"), nomecorto & Format(datiCXF.Nlineacollmappa, "000000"))
                            rett_lin.numRecord = infoLinColl.maxID
                            listRett.Add("GC_LINEACOLLFOGLIO", rett_lin)
                        End If
                    End If
                End If
            End If


        Catch ex As Exception
            ' Failures at any step end up here. A label error therefore leaves the polygon written
            ' and listed in listRett, while the leader line is not written.
            logger.Error("Errore nella scrittura dell'elemento Bordo Mappa " & bordo.Cod_Bordo & " (funzione ArchiviaMappa): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Bordo Mappa " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " " & ex.Message)
        Finally
            nome_file = Nothing
            cod_allegato = Nothing
            cod_foglio = Nothing
            cod_sezione = Nothing
            cod_comune = Nothing
            num_foglio = Nothing
            sezcens = Nothing
            nomecorto = Nothing
            ' Clearing these fields does not touch listRett, which keeps its own references to the
            ' rectangle objects.
            rett_geom = Nothing
            rett_txt = Nothing
            rett_lin = Nothing
            infoPoligono = Nothing
            infoLinColl = Nothing
            infoTesto = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Road boundary. CODSTRADA is a 23-character code built on the first 11 characters of the file
    ''' name. CODSTRADAF is set only for Fondiario roads with a name, and it drops characters 7 to
    ''' 10 of that prefix. Any exception before the polygon step skips the whole element.
    ''' </summary>
    Private Sub ArchiviaStrada(ByVal bordo As Caratt_bordo)

        Dim c_str As String
        Dim cod_str As String
        Dim cod_strada_f As String
        Dim denominatore As String
        Dim Pos_Slash As Integer
        Dim Pos_Backslash As Integer
        Dim num_foglio As String
        Dim cod_foglio As String
        Dim lung As Integer
        Dim x_denominatore As String
        Dim cod_str1 As String
        Dim x_res As String
        Dim nomecorto As String
        Dim zeri As String
        Dim InfoPoligono As InfoShape
        Dim Infolinecol As InfoShape
        Dim InfoTesto As InfoShape, infotestoA As InfoShape

        Try
            ' Left does not throw on a short name: a 9-character bordo.NomeFile gives a
            ' 9-character prefix, and every code below shrinks by two. Road codes take this prefix
            ' from bordo.NomeFile, while every ID and the CODMAPPA of the labels and leader line
            ' use datiCXF.NomeFile.
            c_str = Left(bordo.NomeFile, 11)
            If datiCXF.Fondiario = False Then
                ' Five-digit zero-padded sequence: Nstrada 42 with prefix "ABCDE012300" gives
                ' "ABCDE012300S00042000000", 23 characters. An Nstrada above 99999 makes the
                ' StrDup count negative, which throws.
                x_res = StrDup(5 - CStr(datiCXF.Nstrada).Length, "0")
                ' Nstrada is read but never changed in this method, so two roads written with the
                ' same Nstrada get the same code and the same ID.
                cod_str = c_str & "S" & x_res & datiCXF.Nstrada & "000000"
                ' cod_strada_f stays Nothing and is passed that way to every CODSTRADAF write
                ' below.
                cod_strada_f = Nothing
            Else
                ' A Fondiario road whose name is literally "STRADA" gets the sequence code, as
                ' non-Fondiario files do.
                If bordo.Cod_Bordo = "STRADA" Then
                    x_res = StrDup(5 - CStr(datiCXF.Nstrada).Length, "0")
                    cod_str = c_str & "S" & x_res & datiCXF.Nstrada & "000000"
                    cod_strada_f = Nothing
                Else
                    ' The name is split at "/" (a "\" is also accepted and logged) into cod_foglio
                    ' before it and denominatore after it. Without either separator the whole name
                    ' goes to cod_foglio.
                    Pos_Slash = bordo.Cod_Bordo.IndexOf("/")
                    Pos_Backslash = bordo.Cod_Bordo.IndexOf("\")
                    ' A "/" is looked for before a "\", and only the first occurrence is split on.
                    ' "12/3/4" gives cod_foglio "12" and denominatore "3/4", which is padded to
                    ' "03/4" and kept in the code.
                    If Pos_Slash <> -1 Then
                        cod_foglio = bordo.Cod_Bordo.Substring(0, Pos_Slash)
                        denominatore = bordo.Cod_Bordo.Substring(Pos_Slash + 1)
                    ElseIf Pos_Backslash <> -1 Then
                        If logger.IsInfoEnabled Then logger.Info("Denominatore indicato con \ nella strada di " & datiCXF.NomeFile)
                        PrintLine(log, "Attenzione: Denominatore indicato con \")
                        cod_foglio = bordo.Cod_Bordo.Substring(0, Pos_Backslash)
                        denominatore = bordo.Cod_Bordo.Substring(Pos_Backslash + 1)
                    Else
                        ' Without a separator denominatore is "", which sends the name to the
                        ' nine-character branch below.
                        cod_foglio = bordo.Cod_Bordo
                        denominatore = ""
                    End If

                    ' With a denominator, cod_foglio is padded to 5 with "S" replaced by "0", the
                    ' denominator is padded to 4, and "00" is appended. For "12/3" CODSTRADA is
                    ' "ABCDE012300S00012000300" and CODSTRADAF is "ABCDE01S00012000300".
                    If denominatore <> "" Then
                        lung = cod_foglio.Length
                        If cod_foglio.Length < 5 Then
                            ' Five or more characters get no padding. A seven-character cod_foglio
                            ' with a denominator therefore yields 11 + 1 + 7 + 4 + 2 = 25
                            ' characters, and the LNG fallback below replaces the code.
                            cod_str1 = StrDup(5 - cod_foglio.Length, "0")
                        Else
                            cod_str1 = ""
                        End If
                        If denominatore <> "" Then
                            If denominatore.Length < 4 Then
                                x_denominatore = StrDup(4 - denominatore.Length, "0")
                            ElseIf denominatore.Length > 4 And denominatore <> "" Then
                                ' A denominator longer than four characters becomes "D" plus the
                                ' next iLen6 and is then padded: iLen6 moving from 6 to 7 gives
                                ' "D7" and then "00D7". iLen6 also numbers the LNG fallbacks of
                                ' roads, water, buildings and parcels, so D and LNG codes draw
                                ' from one sequence.
                                GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                                denominatore = "D" & GeneralComune.iLen6
                                x_denominatore = StrDup(4 - denominatore.Length, "0")
                            Else
                                ' A denominator of exactly four characters is used as it is.
                                x_denominatore = ""
                            End If
                        Else
                            denominatore = "0000"
                            x_denominatore = ""
                        End If
                        ' Every "S" in cod_foglio becomes "0", not only leading ones: "S1S" gives
                        ' "010".
                        num_foglio = Replace(cod_foglio, "S", "0")
                        cod_str = c_str & "S" & cod_str1 & num_foglio & x_denominatore & denominatore & "00"
                        ' c_str needs at least four characters, or this Substring throws and the
                        ' outer handler skips the element.
                        cod_strada_f = c_str.Substring(0, c_str.Length - 4) & "S" & cod_str1 & num_foglio & x_denominatore & denominatore & "00"
                    Else
                        ' Without a denominator, leading "S" characters are stripped and the rest
                        ' is padded to 9: "S12" gives "ABCDE012300S00000001200". A name longer
                        ' than 9 characters makes StrDup throw.
                        cod_foglio = cod_foglio.TrimStart("S"c)
                        cod_str1 = StrDup(9 - cod_foglio.Length, "0")
                        ' A name made only of "S" characters trims to "" and is padded to nine
                        ' zeros: "SS" gives "ABCDE012300S00000000000".
                        cod_str = c_str & "S" & cod_str1 & cod_foglio & "00"
                        cod_strada_f = c_str.Substring(0, c_str.Length - 4) & "S" & cod_str1 & cod_foglio & "00"
                    End If
                End If
            End If

            ' Codes over 23 characters become the prefix, "S", zero fill, and "LNG" plus the next
            ' iLen6, always 23 long: iLen6 5 gives "ABCDE012300S0000000LNG5".
            If cod_str.Length > 23 Then
                GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                cod_str = c_str & "SLNG" & GeneralComune.iLen6
                ' The first assignment only measures the length. With an 11-character prefix the
                ' fill is 8 minus the digit count of iLen6, so iLen6 can have at most eight digits
                ' before StrDup gets a negative count.
                zeri = StrDup(23 - cod_str.Length, "0")
                cod_str = c_str & "S" & zeri & "LNG" & GeneralComune.iLen6
            End If
            ' This is the same value as c_str and is used only for the polygon's CODMAPPA. The
            ' labels and the leader line take Left(datiCXF.NomeFile, 11) instead.
            nomecorto = Left(bordo.NomeFile, 11)
            ' There is no Nothing check here, unlike the sheet layers. GC_STRADA must be present
            ' in DatShape, or the outer handler skips the element.
            datiCXF.DatShape("GC_STRADA").maxID = datiCXF.DatShape("GC_STRADA").maxID + 1

            InfoPoligono = DirectCast(datiCXF.DatShape("GC_STRADA"), InfoShape)
            ' On False the labels and leader line below still run, but GC_STRADA is left out of
            ' listRett. The polygon's CODSTRADA retry never happens, so cod_str reaches the labels
            ' unaltered.
            If Clasgeom.CostrusciPoligono(bordo, InfoPoligono) Then

                '--Aggiungo valori nel DBF del poligono
                ShapeLib.DBFWriteStringAttribute(InfoPoligono.FilDbf, InfoPoligono.maxID - 1, Clasgeom.ReturnIdField(InfoPoligono.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                ShapeLib.DBFWriteStringAttribute(InfoPoligono.FilDbf, InfoPoligono.maxID - 1, Clasgeom.ReturnIdField(InfoPoligono.FilDbf, "CODMAPPA"), nomecorto)
                ShapeLib.DBFWriteStringAttribute(InfoPoligono.FilDbf, InfoPoligono.maxID - 1, Clasgeom.ReturnIdField(InfoPoligono.FilDbf, "CODSTRADAF"), cod_strada_f)
                ' The ID is the file name minus its last four characters, plus Nstrada padded to
                ' six digits. The file name needs at least four characters.
                ShapeLib.DBFWriteStringAttribute(InfoPoligono.FilDbf, InfoPoligono.maxID - 1, Clasgeom.ReturnIdField(InfoPoligono.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000"))
                ' NOME holds Cod_Bordo as received, separator and denominator included, while the
                ' codes above hold the padded parts.
                ShapeLib.DBFWriteStringAttribute(InfoPoligono.FilDbf, InfoPoligono.maxID - 1, Clasgeom.ReturnIdField(InfoPoligono.FilDbf, "NOME"), bordo.Cod_Bordo)

                Try

                    ' If this write fails with the error number tested below, GeneralComune.i_codS
                    ' is raised and its digits overwrite the tail of cod_str, then the write is
                    ' tried once more. A second failure inside the Catch escapes to the outer
                    ' handler, which skips the rest of the element. Any other exception is only
                    ' written to the log file.
                    ShapeLib.DBFWriteStringAttribute(InfoPoligono.FilDbf, InfoPoligono.maxID - 1, Clasgeom.ReturnIdField(InfoPoligono.FilDbf, "CODSTRADA"), cod_str)
                Catch ex As Exception When Err.Number = -2147218482
                    GeneralComune.i_codS = GeneralComune.i_codS + 1
                    ' cod_str keeps the altered value. The label and leader-line records written
                    ' afterwards therefore carry the same altered code, and any later retry alters
                    ' it again.
                    cod_str = cambiacod(GeneralComune.i_codS, cod_str)
                    ShapeLib.DBFWriteStringAttribute(InfoPoligono.FilDbf, InfoPoligono.maxID - 1, Clasgeom.ReturnIdField(InfoPoligono.FilDbf, "CODSTRADA"), cod_str)
                Catch ex As Exception
                    ' Any other error leaves CODSTRADA unwritten for this record. The method goes
                    ' on to the rectangle, the labels and the leader line.
                    PrintLine(log, "Errore: nella strada " & ex.Message & " numero err: " & Err.Number)
                End Try

                rett_geom.numRecord = InfoPoligono.maxID
                listRett.Add("GC_STRADA", rett_geom)

            End If

            ' The label always goes to GC_TESTOSTRADAAT, and also to GC_TESTOSTRADA when TutteTab
            ' is set. Both layers receive the same attributes.
            If bordo.ScrivereText = True Then
                ' This layer has no Nothing check, so it must be in DatShape whenever a road has
                ' ScrivereText set. Otherwise the lookup or the maxID access throws after the
                ' polygon was written, and the outer handler skips the rest.
                datiCXF.DatShape("GC_TESTOSTRADAAT").maxID = datiCXF.DatShape("GC_TESTOSTRADAAT").maxID + 1

                infotestoA = DirectCast(datiCXF.DatShape("GC_TESTOSTRADAAT"), InfoShape)
                If Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, infotestoA, False) Then

                    ShapeLib.DBFWriteStringAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                    ShapeLib.DBFWriteStringAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                    ShapeLib.DBFWriteIntegerAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "DIMENSIONE"), bordo.D_Car)
                    ShapeLib.DBFWriteStringAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                    ShapeLib.DBFWriteStringAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "CODSTRADAF"), cod_strada_f)
                    ShapeLib.DBFWriteDoubleAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "ANGOLO"), bordo.A_Car)
                    ' The label ID is the same value as the road polygon's ID.
                    ShapeLib.DBFWriteStringAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000"))

                    If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                        ShapeLib.DBFWriteStringAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "EST_INT"), "E")
                    Else
                        ShapeLib.DBFWriteStringAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "EST_INT"), "I")
                    End If

                    Try
                        ShapeLib.DBFWriteStringAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "CODSTRADA"), cod_str)
                    Catch ex As Exception When Err.Number = -2147218482
                        GeneralComune.i_codS = GeneralComune.i_codS + 1
                        cod_str = cambiacod(GeneralComune.i_codS, cod_str)
                        ShapeLib.DBFWriteStringAttribute(infotestoA.FilDbf, infotestoA.maxID - 1, Clasgeom.ReturnIdField(infotestoA.FilDbf, "CODSTRADA"), cod_str)
                    Catch ex As Exception
                        PrintLine(log, "Errore: nella strada " & ex.Message & "Err num " & Err.Number)
                    End Try

                    rett_txt.numRecord = infotestoA.maxID
                    listRett.Add("GC_TESTOSTRADAAT", rett_txt)

                End If


                If GeneralComune.TutteTab = True Then
                    datiCXF.DatShape("GC_TESTOSTRADA").maxID = datiCXF.DatShape("GC_TESTOSTRADA").maxID + 1

                    InfoTesto = DirectCast(datiCXF.DatShape("GC_TESTOSTRADA"), InfoShape)
                    ' The road full label passes False in every case, unlike the building and
                    ' parcel full labels.
                    If Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, InfoTesto, False) Then

                        ShapeLib.DBFWriteDoubleAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "ANGOLO"), bordo.A_Car)
                        ShapeLib.DBFWriteStringAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                        ShapeLib.DBFWriteStringAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                        ShapeLib.DBFWriteIntegerAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "DIMENSIONE"), bordo.D_Car)
                        ShapeLib.DBFWriteStringAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                        ShapeLib.DBFWriteStringAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "CODSTRADAF"), cod_strada_f)
                        ShapeLib.DBFWriteStringAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000"))

                        If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                            ShapeLib.DBFWriteStringAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "EST_INT"), "E")
                        Else
                            ShapeLib.DBFWriteStringAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "EST_INT"), "I")
                        End If

                        Try
                            ShapeLib.DBFWriteStringAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "CODSTRADA"), cod_str)
                        Catch ex As Exception When Err.Number = -2147218482 Or Err.Number = -2147218443
                            ' Same tail overwrite as cambiacod, written inline. Unlike the polygon
                            ' write, this Catch also accepts a second error number.
                            GeneralComune.i_codS = GeneralComune.i_codS + 1
                            ' This overwrites as many trailing characters as i_codS has digits and
                            ' keeps the length: 5 replaces the last character, 12 the last two.
                            If CStr(GeneralComune.i_codS).Length = 1 Then
                                cod_str = cod_str.Substring(0, cod_str.Length - 1) & GeneralComune.i_codS
                            Else
                                Dim len As Integer = CStr(GeneralComune.i_codS).Length
                                cod_str = cod_str.Substring(0, cod_str.Length - len) & GeneralComune.i_codS
                            End If
                            ShapeLib.DBFWriteStringAttribute(InfoTesto.FilDbf, InfoTesto.maxID - 1, Clasgeom.ReturnIdField(InfoTesto.FilDbf, "CODSTRADA"), cod_str)
                        Catch ex As Exception
                            PrintLine(log, "Errore: nella strada " & ex.Message & " err num " & Err.Number)
                        End Try


                        rett_txt.numRecord = InfoTesto.maxID
                        listRett.Add("GC_TESTOSTRADA", rett_txt)

                    End If
                End If

                ' This check sits inside the ScrivereText block, so a road without a label never
                ' gets a leader line.
                If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                    ' Nlineacollstrada numbers the road leader lines and supplies the line ID. It
                    ' is raised before the builder runs.
                    datiCXF.Nlineacollstrada = datiCXF.Nlineacollstrada + 1
                    ' This layer also has no Nothing check. It is needed whenever a road label
                    ' sits away from its element.
                    datiCXF.DatShape("GC_LINEACOLLSTRADA").maxID = datiCXF.DatShape("GC_LINEACOLLSTRADA").maxID + 1

                    Infolinecol = DirectCast(datiCXF.DatShape("GC_LINEACOLLSTRADA"), InfoShape)
                    If Clasgeom.CostruisciLineaColl(Infolinecol, bordo) Then

                        ShapeLib.DBFWriteStringAttribute(Infolinecol.FilDbf, Infolinecol.maxID - 1, Clasgeom.ReturnIdField(Infolinecol.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nlineacollstrada, "000000"))
                        ShapeLib.DBFWriteStringAttribute(Infolinecol.FilDbf, Infolinecol.maxID - 1, Clasgeom.ReturnIdField(Infolinecol.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                        ShapeLib.DBFWriteStringAttribute(Infolinecol.FilDbf, Infolinecol.maxID - 1, Clasgeom.ReturnIdField(Infolinecol.FilDbf, "CODSTRADAF"), cod_strada_f)

                        Try

                            ShapeLib.DBFWriteStringAttribute(Infolinecol.FilDbf, Infolinecol.maxID - 1, Clasgeom.ReturnIdField(Infolinecol.FilDbf, "CODSTRADA"), cod_str)
                        Catch ex As Exception When Err.Number = -2147218482
                            ' Only the first error number is caught here, as in the polygon write.
                            ' The second number is accepted only for GC_TESTOSTRADA.
                            GeneralComune.i_codS = GeneralComune.i_codS + 1
                            If CStr(GeneralComune.i_codS).Length = 1 Then
                                cod_str = cod_str.Substring(0, cod_str.Length - 1) & GeneralComune.i_codS
                            Else
                                Dim len As Integer = CStr(GeneralComune.i_codS).Length
                                cod_str = cod_str.Substring(0, cod_str.Length - len) & GeneralComune.i_codS
                            End If
                            ShapeLib.DBFWriteStringAttribute(Infolinecol.FilDbf, Infolinecol.maxID - 1, Clasgeom.ReturnIdField(Infolinecol.FilDbf, "CODSTRADA"), cod_str)
                        Catch ex As Exception
                            PrintLine(log, "Errore: nella strada " & ex.Message & " err num " & Err.Number)
                        End Try


                        rett_lin.numRecord = Infolinecol.maxID
                        listRett.Add("GC_LINEACOLLSTRADA", rett_lin)


                    End If
                End If
            End If

        Catch ex As Exception
            ' listRett keeps the entries added before the failure, so ReturnRettangoloIngombro may
            ' list GC_STRADA without its label layers.
            logger.Error("Errore nella scrittura dell'elemento Bordo Strada " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " (funzione ArchiviaStrada): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Bordo Strada " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " " & ex.Message)
        Finally
            cod_str = Nothing
            c_str = Nothing
            x_res = Nothing
            Pos_Slash = Nothing
            Pos_Backslash = Nothing
            cod_foglio = Nothing
            denominatore = Nothing
            lung = Nothing
            num_foglio = Nothing
            rett_geom = Nothing
            rett_txt = Nothing
            rett_lin = Nothing
            InfoPoligono = Nothing
            Infolinecol = Nothing
            InfoTesto = Nothing
            infotestoA = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Water boundary, coded like roads but with "A" in place of "S", the counter Nacqua, and
    ''' i_codA for retries. Unlike roads, a denominator of 4 or more characters is kept as it is, so
    ''' an over-long one only shortens through the 23-character fallback.
    ''' </summary>
    Private Sub ArchiviaAcqua(ByVal bordo As Caratt_bordo)

        Dim cod_acqua As String
        Dim cod_acqua_f As String
        Dim Pos_Slash As Integer
        Dim Pos_Backslash As Integer
        Dim nome_acqua As String = ""
        Dim x_acqua As String = ""
        Dim cod_foglio As String = ""
        Dim denominatore As String = ""
        Dim x_res As String = ""
        Dim base As String = ""
        Dim nomecorto As String = ""
        Dim id_acqua As String = ""
        Dim cod_str1 As String = ""
        Dim x_denominatore As String = ""
        Dim infoPoligono As InfoShape
        Dim infoLinea As InfoShape
        Dim infoTesto As InfoShape
        Dim info_txt As InfoShape

        Try
            ' Water codes take their prefix from bordo.NomeFile, while every CODMAPPA and ID in
            ' this method comes from datiCXF.NomeFile.
            nome_acqua = Left(bordo.NomeFile, 11)
            If datiCXF.Fondiario = False Then
                ' Nacqua is only read here, so the sequence code and the IDs repeat for water
                ' elements written with the same Nacqua. Above 99999, StrDup gets a negative count
                ' and throws.
                x_acqua = StrDup(5 - CStr(datiCXF.Nacqua).Length, "0")
                cod_acqua = nome_acqua & "A" & x_acqua & datiCXF.Nacqua & "000000"
                cod_acqua_f = Nothing
            Else
                If bordo.Cod_Bordo = "ACQUA" Then
                    x_acqua = StrDup(5 - CStr(datiCXF.Nacqua).Length, "0")
                    cod_acqua = nome_acqua & "A" & x_acqua & datiCXF.Nacqua & "000000"
                    cod_acqua_f = Nothing
                Else
                    ' The split follows the road rules. The first "/" is used if present,
                    ' otherwise the first "\" with a warning in both logs, otherwise the whole
                    ' name goes to cod_foglio.
                    Pos_Slash = bordo.Cod_Bordo.IndexOf("/")
                    Pos_Backslash = bordo.Cod_Bordo.IndexOf("\")
                    If Pos_Slash <> -1 Then
                        cod_foglio = bordo.Cod_Bordo.Substring(0, Pos_Slash)
                        denominatore = bordo.Cod_Bordo.Substring(Pos_Slash + 1)
                    ElseIf Pos_Backslash <> -1 Then
                        PrintLine(log, "Attenzione: " & datiCXF.NomeFile & " Denominatore indicato con \ : " & bordo.Cod_Bordo)
                        If logger.IsInfoEnabled Then logger.Info("Denominatore indicato con \ nell'acqua di " & datiCXF.NomeFile)
                        cod_foglio = bordo.Cod_Bordo.Substring(0, Pos_Backslash)
                        denominatore = bordo.Cod_Bordo.Substring(Pos_Backslash + 1)
                    Else
                        cod_foglio = bordo.Cod_Bordo
                        denominatore = ""
                    End If
                    If denominatore <> "" Then
                        ' Exactly five characters give StrDup(0, "0"), an empty string, so the
                        ' result matches the road rule that uses less-than.
                        If cod_foglio.Length <= 5 Then
                            cod_str1 = StrDup(5 - cod_foglio.Length, "0")
                        Else
                            cod_str1 = ""
                        End If

                        If denominatore <> "" Then
                            If denominatore.Length < 4 Then
                                x_denominatore = StrDup(4 - denominatore.Length, "0")
                            Else
                                ' Four or more characters are kept. "12345" with a cod_foglio of
                                ' up to five characters gives 11 + 1 + 5 + 5 + 2 = 24 characters,
                                ' so the LNG fallback replaces the code and the denominator is
                                ' lost from it.
                                x_denominatore = ""
                            End If
                        Else
                            denominatore = "0000"
                        End If
                        ' With "7/12" the code is "ABCDE012300" & "A" & "00007" & "0012" & "00" =
                        ' "ABCDE012300A00007001200".
                        base = Replace(cod_foglio, "A", "0")

                        ' base has every "A" of cod_foglio turned into "0". Other letters stay as
                        ' they are, since only the road method replaces "S".
                        cod_acqua = nome_acqua & "A" & cod_str1 & base & x_denominatore & denominatore & "00"

                        ' cod_acqua_f is four characters shorter than cod_acqua: the "7/12"
                        ' example gives "ABCDE01A00007001200".
                        cod_acqua_f = nome_acqua.Substring(0, nome_acqua.Length - 4) & "A" & cod_str1 & base & x_denominatore & denominatore & "00"
                    Else
                        ' Leading "A" characters are stripped and the rest is padded to 9. A name
                        ' longer than 9 characters makes StrDup throw.
                        cod_foglio = cod_foglio.TrimStart("A"c)
                        cod_str1 = StrDup(9 - cod_foglio.Length, "0")
                        ' A name made only of "A" characters trims to "" and is padded to nine
                        ' zeros: "AA" gives "ABCDE012300A00000000000".
                        cod_acqua = nome_acqua & "A" & cod_str1 & cod_foglio & "00"
                        cod_acqua_f = nome_acqua.Substring(0, nome_acqua.Length - 4) & "A" & cod_str1 & cod_foglio & "00"
                    End If

                End If

            End If


            ' The same fallback as roads: iLen6 3 gives "ABCDE012300A0000000LNG3".
            If cod_acqua.Length > 23 Then
                GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                cod_acqua = nome_acqua & "ALNG" & GeneralComune.iLen6
                x_res = StrDup(23 - cod_acqua.Length, "0")
                cod_acqua = nome_acqua & "A" & x_res & "LNG" & GeneralComune.iLen6
            End If

            ' Unlike the road method, the polygon's CODMAPPA here comes from datiCXF.NomeFile.
            nomecorto = Left(datiCXF.NomeFile, 11)
            ' GC_ACQUA must be present in DatShape; there is no Nothing check.
            datiCXF.DatShape("GC_ACQUA").maxID = datiCXF.DatShape("GC_ACQUA").maxID + 1

            infoPoligono = DirectCast(datiCXF.DatShape("GC_ACQUA"), InfoShape)
            ' On False the labels and leader line still run with cod_acqua unaltered, and GC_ACQUA
            ' is left out of listRett.
            If Clasgeom.CostrusciPoligono(bordo, infoPoligono) Then

                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODMAPPA"), nomecorto)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODACQUAF"), cod_acqua_f)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOME"), bordo.Cod_Bordo)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000"))
                Try
                    ' If the write fails with the tested error number, i_codA is raised and its
                    ' digits overwrite the tail of cod_acqua, so i_codA 12 turns a code ending
                    ' "00" into one ending "12". The altered code is kept for the labels and
                    ' leader line written later. A second failure leaves through the outer
                    ' handler.
                    ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODACQUA"), cod_acqua)
                    id_acqua = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000")
                Catch ex As Exception When Err.Number = -2147218482
                    ' The water retries write the suffix inline instead of calling cambiacod. Both
                    ' forms overwrite as many trailing characters as the counter has digits, so
                    ' i_codA 3 turns a final "0" into "3".
                    GeneralComune.i_codA = GeneralComune.i_codA + 1
                    If CStr(GeneralComune.i_codA).Length = 1 Then
                        cod_acqua = cod_acqua.Substring(0, cod_acqua.Length - 1) & GeneralComune.i_codA
                    Else
                        Dim len As Integer = CStr(GeneralComune.i_codA).Length
                        cod_acqua = cod_acqua.Substring(0, cod_acqua.Length - len) & GeneralComune.i_codA
                    End If
                    ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODACQUA"), cod_acqua)
                Catch ex As Exception
                    ' Any other error leaves CODACQUA unwritten for this record, and the method
                    ' continues with the rectangle and the labels.
                    PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
                End Try

                rett_geom.numRecord = infoPoligono.maxID
                listRett.Add("GC_ACQUA", rett_geom)

            End If
            ' The label always goes to GC_TESTOACQUAAT, and also to GC_TESTOACQUA when TutteTab is
            ' set.
            If bordo.ScrivereText = True Then
                ' There is no Nothing check, so GC_TESTOACQUAAT must be in DatShape whenever a
                ' water element has ScrivereText set.
                datiCXF.DatShape("GC_TESTOACQUAAT").maxID = datiCXF.DatShape("GC_TESTOACQUAAT").maxID + 1
                info_txt = DirectCast(datiCXF.DatShape("GC_TESTOACQUAAT"), InfoShape)

                If Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, info_txt, False) Then
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                    ShapeLib.DBFWriteIntegerAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "DIMENSIONE"), bordo.D_Car)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODACQUAF"), cod_acqua_f)
                    ShapeLib.DBFWriteDoubleAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "ANGOLO"), bordo.A_Car)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000"))
                    If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                        ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "EST_INT"), "E")
                    Else

                        ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "EST_INT"), "I")

                    End If
                    Try
                        ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODACQUA"), cod_acqua)

                    Catch ex As Exception When Err.Number = -2147218482
                        GeneralComune.i_codA = GeneralComune.i_codA + 1
                        If CStr(GeneralComune.i_codA).Length = 1 Then
                            cod_acqua = cod_acqua.Substring(0, cod_acqua.Length - 1) & GeneralComune.i_codA
                        Else
                            Dim len As Integer = CStr(GeneralComune.i_codA).Length
                            cod_acqua = cod_acqua.Substring(0, cod_acqua.Length - len) & GeneralComune.i_codA
                        End If
                        ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODACQUA"), cod_acqua)
                    Catch ex As Exception
                        PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
                    End Try


                    rett_txt.numRecord = info_txt.maxID
                    listRett.Add("GC_TESTOACQUAAT", rett_txt)

                End If

                If GeneralComune.TutteTab = True Then
                    datiCXF.DatShape("GC_TESTOACQUA").maxID = datiCXF.DatShape("GC_TESTOACQUA").maxID + 1
                    infoTesto = DirectCast(datiCXF.DatShape("GC_TESTOACQUA"), InfoShape)

                    ' The water full label passes False in every case, like the road one.
                    If Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, infoTesto, False) Then
                        ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                        ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                        ShapeLib.DBFWriteIntegerAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "DIMENSIONE"), bordo.D_Car)
                        ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                        ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "CODACQUAF"), cod_acqua_f)
                        ShapeLib.DBFWriteDoubleAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "ANGOLO"), bordo.A_Car)
                        ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000"))
                        If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "EST_INT"), "E")
                        Else

                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "EST_INT"), "I")
                        End If
                        Try
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "CODACQUA"), cod_acqua)
                        Catch ex As Exception When Err.Number = -2147218482 Or Err.Number = -2147218443
                            ' Like the one in GC_TESTOSTRADA, this retry also accepts the second
                            ' error number. The AT label and the leader line accept only the
                            ' first.
                            GeneralComune.i_codA = GeneralComune.i_codA + 1
                            If CStr(GeneralComune.i_codA).Length = 1 Then
                                cod_acqua = cod_acqua.Substring(0, cod_acqua.Length - 1) & GeneralComune.i_codA
                            Else
                                Dim len As Integer = CStr(GeneralComune.i_codA).Length
                                cod_acqua = cod_acqua.Substring(0, cod_acqua.Length - len) & GeneralComune.i_codA
                            End If
                            ShapeLib.DBFWriteStringAttribute(infoTesto.FilDbf, infoTesto.maxID - 1, Clasgeom.ReturnIdField(infoTesto.FilDbf, "CODACQUA"), cod_acqua)
                        Catch ex As Exception

                            PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
                        End Try


                        rett_txt.numRecord = infoTesto.maxID
                        listRett.Add("GC_TESTOACQUA", rett_txt)

                    End If
                End If
            End If
            ' Unlike roads, this leader line sits outside the ScrivereText block. It is written
            ' whenever the label point differs from the inner point, with nlineacollacqua giving
            ' its ID.
            If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then

                ' nlineacollacqua is raised before the layer's maxID and the builder. It therefore
                ' moves on even when the builder returns False, and the ID of the next written
                ' line skips that number.
                datiCXF.nlineacollacqua = datiCXF.nlineacollacqua + 1
                ' There is no Nothing check, and this runs even without ScrivereText.
                ' GC_LINEACOLLACQUA must therefore exist whenever any water element has distinct
                ' P_Esterno and P_Interno.
                datiCXF.DatShape("GC_LINEACOLLACQUA").maxID = datiCXF.DatShape("GC_LINEACOLLACQUA").maxID + 1
                infoLinea = DirectCast(datiCXF.DatShape("GC_LINEACOLLACQUA"), InfoShape)
                If Clasgeom.CostruisciLineaColl(infoLinea, bordo) Then

                    ShapeLib.DBFWriteStringAttribute(infoLinea.FilDbf, infoLinea.maxID - 1, Clasgeom.ReturnIdField(infoLinea.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                    ShapeLib.DBFWriteStringAttribute(infoLinea.FilDbf, infoLinea.maxID - 1, Clasgeom.ReturnIdField(infoLinea.FilDbf, "CODACQUAF"), cod_acqua_f)
                    ShapeLib.DBFWriteStringAttribute(infoLinea.FilDbf, infoLinea.maxID - 1, Clasgeom.ReturnIdField(infoLinea.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.nlineacollacqua, "000000"))
                    Try
                        ShapeLib.DBFWriteStringAttribute(infoLinea.FilDbf, infoLinea.maxID - 1, Clasgeom.ReturnIdField(infoLinea.FilDbf, "CODACQUA"), cod_acqua)
                    Catch ex As Exception When Err.Number = -2147218482
                        GeneralComune.i_codA = GeneralComune.i_codA + 1
                        If CStr(GeneralComune.i_codA).Length = 1 Then
                            cod_acqua = cod_acqua.Substring(0, cod_acqua.Length - 1) & GeneralComune.i_codA
                        Else
                            Dim len As Integer = CStr(GeneralComune.i_codA).Length
                            cod_acqua = cod_acqua.Substring(0, cod_acqua.Length - len) & GeneralComune.i_codA
                        End If
                        ShapeLib.DBFWriteStringAttribute(infoLinea.FilDbf, infoLinea.maxID - 1, Clasgeom.ReturnIdField(infoLinea.FilDbf, "CODACQUA"), cod_acqua)
                    Catch ex As Exception
                        PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
                    End Try


                    rett_lin.numRecord = infoLinea.maxID
                    listRett.Add("GC_LINEACOLLACQUA", rett_lin)
                End If
            End If

        Catch ex As Exception
            ' This handler is reached by failures outside the CODACQUA Try blocks and by a second
            ' failure inside a retry. Entries already in listRett stay there.
            logger.Error("Errore nella scrittura dell'elemento Bordo Acqua " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " (funzione ArchiviaAcqua): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Bordo Acqua " & bordo.Cod_Bordo & " del file: " & datiCXF.NomeFile & ex.Message)

        Finally
            cod_acqua = Nothing
            nome_acqua = Nothing
            x_acqua = Nothing
            Pos_Slash = Nothing
            Pos_Backslash = Nothing
            cod_foglio = Nothing
            denominatore = Nothing
            x_res = Nothing
            base = Nothing
            nomecorto = Nothing
            id_acqua = Nothing
            rett_geom = Nothing
            rett_txt = Nothing
            rett_lin = Nothing
            infoPoligono = Nothing
            infoLinea = Nothing
            infoTesto = Nothing
            info_txt = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' Building boundary. File codes come from datiCXF.NomeFile, which needs at least 11
    ''' characters. The building code is 22 characters long, with a shortened CODPARTICF for
    ''' Fondiario files.
    ''' </summary>
    Private Sub ArchiviaEdificio(ByVal bordo As Caratt_bordo)

        Dim cod_allegato As String
        Dim nomecorto As String
        Dim cod_comune As String
        Dim cod_bordo_edificio As String
        Dim cod_bordo_edificio_f As String
        Dim code_edificio As String
        Dim pos_slash As Integer
        Dim pos_backslash As Integer
        Dim num_foglio As Integer
        Dim id_edificio As String
        Dim nome_edificio_Cod_b As String
        Dim nome_edificio As String
        Dim mapp As String
        Dim d As String
        Dim zeri As String
        Dim x_contatore As String
        Dim sezcens As String
        Dim contatore_edif As String
        Dim suffisso As String
        Dim b As Boolean
        Dim infoPoligono As InfoShape, infoLine As InfoShape, infotesto As InfoShape
        Dim info_txt As InfoShape, infoLinea As InfoShape, infoTestoBordo As InfoShape

        Try
            ' Building and parcel codes take their 11-character prefix from datiCXF.NomeFile,
            ' while road and water codes use bordo.NomeFile.
            nomecorto = Left(datiCXF.NomeFile, 11)

            ' The last character of Cod_Bordo is dropped before parsing. Left with Len - 1 throws
            ' on an empty Cod_Bordo, which skips the element.
            nome_edificio_Cod_b = Left(bordo.Cod_Bordo, Len(bordo.Cod_Bordo) - 1)
            ' A datiCXF.NomeFile under 11 characters throws here, before any layer's maxID is
            ' touched, so nothing is written for the building.
            cod_allegato = datiCXF.NomeFile.Substring(9, 2)
            cod_comune = datiCXF.NomeFile.Substring(0, 4)
            ' num_foglio is an Integer, so "012" becomes 12 in FOGLIO, FG_MAPPALE and Mappale,
            ' while cod_bordo_edificio keeps "012" through Left(nomecorto, 9).
            num_foglio = datiCXF.NomeFile.Substring(6, 3)
            sezcens = datiCXF.NomeFile.Substring(4, 1)

            ' The name is split at "/" (a "\" is also accepted and logged) into nome_edificio and
            ' code_edificio. Without a separator, code_edificio is empty.
            pos_slash = nome_edificio_Cod_b.IndexOf("/")
            pos_backslash = nome_edificio_Cod_b.IndexOf("\")
            ' Cod_Bordo "12/3X" has become "12/3" above and splits here into nome_edificio "12"
            ' and code_edificio "3". Only the first "/" or, failing that, the first "\" counts.
            If pos_slash <> -1 Then
                nome_edificio = nome_edificio_Cod_b.Substring(0, pos_slash)
                code_edificio = nome_edificio_Cod_b.Substring(pos_slash + 1)
            ElseIf pos_backslash <> -1 Then
                PrintLine(log, "Attenzione: " & datiCXF.NomeFile & " Denominatore indicato con \ : " & bordo.Cod_Bordo)
                If logger.IsInfoEnabled Then logger.Info("Denominatore indicato con \ nell'edificio " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
                nome_edificio = nome_edificio_Cod_b.Substring(0, pos_backslash)
                code_edificio = nome_edificio_Cod_b.Substring(pos_backslash + 1)
            Else
                code_edificio = ""
                nome_edificio = nome_edificio_Cod_b
            End If

            suffisso = nome_edificio_Cod_b.Substring(nome_edificio_Cod_b.Length - 1)
            If Asc(suffisso) <= 48 And Asc(suffisso) >= 57 Then
                contatore_edif = suffisso
            Else
                contatore_edif = ""

            End If

            ' A 5-character name without a dot is only logged; it fills the 5-character slot
            ' exactly.
            If nome_edificio.Length = 5 And nome_edificio.IndexOf(".") = -1 Then
                PrintLine(log, "Attenzione: Edificio con 5 caratteri " & nome_edificio & " in: " & nomecorto)
                If logger.IsInfoEnabled Then logger.Info("Edificio con 5 caratteri " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
            End If
            ' Longer names become "LNG" plus the next iLen6 in both nome_edificio and
            ' nome_edificio_Cod_b. FG_MAPPALE and Mappale then show the replacement, while NOME
            ' keeps the original name.
            If nome_edificio.Length > 5 Then

                PrintLine(log, "Attenzione: Particella con più di 5 caratteri " & nome_edificio & " in: " & nomecorto)
                If logger.IsInfoEnabled Then logger.Info("Edificio con più di 5 caratteri " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
                GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                nome_edificio = "LNG" & GeneralComune.iLen6
                nome_edificio_Cod_b = "LNG" & GeneralComune.iLen6

            End If


            ' Exactly five characters get no padding. An "LNG" name such as "LNG7" has four
            ' characters and gets one zero.
            If nome_edificio.Length < 5 Then
                d = StrDup(5 - nome_edificio.Length, "0")
            Else
                d = ""
            End If
            ' The denominator rules match the road ones. Under four characters are padded with
            ' zeros, exactly four are kept, and over four are replaced by "D" plus the next iLen6.
            ' No denominator gives the filler "0000".
            If code_edificio <> "" Then
                If code_edificio.Length < 4 And code_edificio <> "" Then
                    mapp = StrDup(4 - code_edificio.Length, "0")
                ElseIf code_edificio.Length > 4 And code_edificio <> "" Then
                    GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                    code_edificio = "D" & GeneralComune.iLen6
                    mapp = StrDup(4 - code_edificio.Length, "0")
                Else
                    mapp = ""
                End If
            Else
                mapp = "0000"
            End If
            If contatore_edif <> "" Then
                If contatore_edif.Length < 4 And contatore_edif <> "" Then
                    x_contatore = StrDup(4 - contatore_edif.Length, "0")
                Else
                    x_contatore = ""
                End If
            Else
                x_contatore = "0000"


            End If
            ' Layout: 9-character sheet prefix, name padded to 5, denominator padded to 4 ("0000"
            ' when absent), then 4 more characters. Name "12" with no denominator and an empty
            ' contatore_edif gives "ABCDE0123" & "00012" & "0000" & "0000", 22 characters.
            cod_bordo_edificio = Left(nomecorto, 9) & d & nome_edificio & mapp & code_edificio & x_contatore & contatore_edif
            If datiCXF.Fondiario = True Then
                ' Removes characters 5 to 8: "ABCDE01230001200000000" becomes
                ' "ABCDE0001200000000".
                cod_bordo_edificio_f = cod_bordo_edificio.Substring(0, 5) & cod_bordo_edificio.Substring(9)
            Else
                ' Non-Fondiario buildings pass Nothing to every CODPARTICF write below.
                cod_bordo_edificio_f = Nothing
            End If
            ' Over 22 characters the code becomes the prefix, zero fill, and "LNG" plus iLen6, 22
            ' long: iLen6 3 gives "ABCDE0123000000000LNG3".
            If cod_bordo_edificio.Length > 22 Then
                GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                cod_bordo_edificio = Left(nomecorto, 9) & "LNG" & GeneralComune.iLen6
                ' With the nine-character prefix, the fill is 10 minus the digit count of iLen6.
                zeri = StrDup(22 - cod_bordo_edificio.Length, "0")
                cod_bordo_edificio = Left(nomecorto, 9) & zeri & "LNG" & GeneralComune.iLen6

            End If


            ' GC_EDIFICIO has no Nothing check and must be in DatShape for every building.
            datiCXF.DatShape("GC_EDIFICIO").maxID = datiCXF.DatShape("GC_EDIFICIO").maxID + 1

            infoPoligono = DirectCast(datiCXF.DatShape("GC_EDIFICIO"), InfoShape)
            If Clasgeom.CostrusciPoligono(bordo, infoPoligono) Then

                ' Nedificio is only read in this method. The polygon ID, both label IDs and
                ' IDEDIFICIO all use its current value.
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000"))

                '--Aggiungo valori nel DBF del poligono
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "ALL_SVI"), cod_allegato)
                ' Buildings store their code in CODPARTIC and CODPARTICF, the same field names the
                ' parcel layers use.
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODPARTIC"), cod_bordo_edificio)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODPARTICF"), cod_bordo_edificio_f)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "COMUNE"), cod_comune)
                ShapeLib.DBFWriteIntegerAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FOGLIO"), num_foglio)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                ' NOME is recomputed from Cod_Bordo, so the LNG replacement does not reach it:
                ' "12/3X" is stored as "12/3".
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOME"), Left(bordo.Cod_Bordo, Len(bordo.Cod_Bordo) - 1))
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "SEZCENS"), sezcens)

                ' FG_MAPPALE for sheet 123 and name "12" is "123-12", or "E_123-12" with section
                ' "E". Censuario puts the first four file-name characters in front: "ABCD_123-12"
                ' or "ABCDE_123-12".
                If GeneralComune.Censuario = False Then
                    If sezcens = "_" Then
                        ' nome_edificio_Cod_b still holds the denominator, so "12/3" on sheet 123
                        ' gives "123-12/3".
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FG_MAPPALE"), num_foglio & "-" & nome_edificio_Cod_b)
                    Else
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FG_MAPPALE"), sezcens & "_" & num_foglio & "-" & nome_edificio_Cod_b)
                    End If
                Else
                    If sezcens = "_" Then
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FG_MAPPALE"), cod_comune & "_" & num_foglio & "-" & nome_edificio_Cod_b)
                    Else
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FG_MAPPALE"), cod_comune & sezcens & "_" & num_foglio & "-" & nome_edificio_Cod_b)
                    End If
                End If
                ' Mappale and MappAlice always receive the same value. Fondiario files leave the
                ' sheet number out.
                If datiCXF.Fondiario = False Then
                    If sezcens = "_" Then

                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "Mappale"), num_foglio & "-" & nome_edificio_Cod_b)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "MappAlice"), num_foglio & "-" & nome_edificio_Cod_b)
                    Else
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "Mappale"), sezcens & "_" & num_foglio & "-" & nome_edificio_Cod_b)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "MappAlice"), sezcens & "_" & num_foglio & "-" & nome_edificio_Cod_b)
                    End If
                Else
                    If sezcens = "_" Then

                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "Mappale"), nome_edificio_Cod_b)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "MappAlice"), nome_edificio_Cod_b)
                    Else
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "Mappale"), sezcens & "_" & nome_edificio_Cod_b)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "MappAlice"), sezcens & "_" & nome_edificio_Cod_b)
                    End If
                End If

                ' CODMAPPA is the 11-character file prefix, the same value every label and leader
                ' line of the building writes.
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODMAPPA"), nomecorto)
                ' id_edificio is set only when the polygon is written. The label and leader-line
                ' records below read it for IDEDIFICIO.
                id_edificio = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000")


                rett_geom.numRecord = infoPoligono.maxID
                listRett.Add("GC_EDIFICIO", rett_geom)
            End If
            ' The label always goes to GC_TESTOEDIFICIOAT, and also to GC_TESTOEDIFICIO when
            ' TutteTab is set.
            If bordo.ScrivereText = True Then
                ' There is no Nothing check, so GC_TESTOEDIFICIOAT must be in DatShape whenever a
                ' building has ScrivereText set.
                datiCXF.DatShape("GC_TESTOEDIFICIOAT").maxID = datiCXF.DatShape("GC_TESTOEDIFICIOAT").maxID + 1

                info_txt = DirectCast(datiCXF.DatShape("GC_TESTOEDIFICIOAT"), InfoShape)
                If Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, info_txt, False) Then

                    ShapeLib.DBFWriteDoubleAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "ANGOLO"), bordo.A_Car)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                    ShapeLib.DBFWriteIntegerAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "DIMENSIONE"), bordo.D_Car)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                    ' The label carries the same CODPARTIC and CODPARTICF values as the polygon.
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODPARTIC"), cod_bordo_edificio)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODPARTICF"), cod_bordo_edificio_f)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000"))

                    If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                        ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "EST_INT"), "E")
                    Else
                        ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "EST_INT"), "I")
                    End If
                    ' Here IDEDIFICIO is built inline from NomeFile and Nedificio rather than read
                    ' from id_edificio, so its value does not depend on the polygon step. The full
                    ' label and the leader line read id_edificio.
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "IDEDIFICIO"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000"))
                    rett_txt.numRecord = info_txt.maxID
                    listRett.Add("GC_TESTOEDIFICIOAT", rett_txt)
                End If


                If GeneralComune.TutteTab = True Then
                    datiCXF.DatShape("GC_TESTOEDIFICIO").maxID = datiCXF.DatShape("GC_TESTOEDIFICIO").maxID + 1
                    infotesto = DirectCast(datiCXF.DatShape("GC_TESTOEDIFICIO"), InfoShape)


                    ' The third argument is True only when the label is away from the element.
                    If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                        b = Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, infotesto, True)
                    Else

                        b = Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, infotesto, False)
                    End If

                    If b = True Then

                        ShapeLib.DBFWriteDoubleAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "ANGOLO"), bordo.A_Car)

                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "IDMAPPA"), datiCXF.IDmappa)

                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))

                        ShapeLib.DBFWriteIntegerAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "DIMENSIONE"), bordo.D_Car)
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "CODPARTIC"), cod_bordo_edificio)
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "CODPARTICF"), cod_bordo_edificio_f)

                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000"))
                        If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                            ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "EST_INT"), "E")
                        Else
                            ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "EST_INT"), "I")
                        End If
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "IDEDIFICIO"), id_edificio)

                        rett_txt.numRecord = infotesto.maxID
                        listRett.Add("GC_TESTOEDIFICIO", rett_txt)
                    End If
                End If
                ' This leader line is inside the ScrivereText block and numbered by
                ' nlineacolledificio.
                If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                    ' nlineacolledificio is raised before the builder, so a line whose builder
                    ' returns False still uses up a number.
                    datiCXF.nlineacolledificio = datiCXF.nlineacolledificio + 1
                    datiCXF.DatShape("GC_LINEACOLLEDIFICIO").maxID = datiCXF.DatShape("GC_LINEACOLLEDIFICIO").maxID + 1
                    infoLine = DirectCast(datiCXF.DatShape("GC_LINEACOLLEDIFICIO"), InfoShape)
                    If Clasgeom.CostruisciLineaColl(infoLine, bordo) Then

                        ShapeLib.DBFWriteStringAttribute(infoLine.FilDbf, infoLine.maxID - 1, Clasgeom.ReturnIdField(infoLine.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                        ShapeLib.DBFWriteStringAttribute(infoLine.FilDbf, infoLine.maxID - 1, Clasgeom.ReturnIdField(infoLine.FilDbf, "IDEDIFICIO"), id_edificio)
                        ShapeLib.DBFWriteStringAttribute(infoLine.FilDbf, infoLine.maxID - 1, Clasgeom.ReturnIdField(infoLine.FilDbf, "CODPARTIC"), cod_bordo_edificio)
                        ShapeLib.DBFWriteStringAttribute(infoLine.FilDbf, infoLine.maxID - 1, Clasgeom.ReturnIdField(infoLine.FilDbf, "CODPARTICF"), cod_bordo_edificio_f)
                        ' The leader-line ID uses nlineacolledificio, so it differs from the
                        ' polygon and label IDs, which use Nedificio.
                        ShapeLib.DBFWriteStringAttribute(infoLine.FilDbf, infoLine.maxID - 1, Clasgeom.ReturnIdField(infoLine.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.nlineacolledificio, "000000"))

                        rett_lin.numRecord = infoLine.maxID
                        listRett.Add("GC_LINEACOLLEDIFICIO", rett_lin)
                    End If
                End If


            End If

        Catch ex As Exception
            logger.Error("Errore nella scrittura dell'elemento Bordo Edificio " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " (funzione ArchiviaEdificio): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura dell'elemento Bordo Edificio " & bordo.Cod_Bordo & " del file: " & datiCXF.NomeFile & " " & ex.Message)

        Finally
            nomecorto = Nothing
            nome_edificio_Cod_b = Nothing
            cod_allegato = Nothing
            cod_comune = Nothing
            num_foglio = Nothing
            sezcens = Nothing
            pos_slash = Nothing
            pos_backslash = Nothing
            nome_edificio = Nothing
            code_edificio = Nothing
            contatore_edif = Nothing
            d = Nothing
            mapp = Nothing
            x_contatore = Nothing
            cod_bordo_edificio = Nothing
            zeri = Nothing
            rett_geom = Nothing
            rett_txt = Nothing
            rett_lin = Nothing
            infoPoligono = Nothing
            infoLinea = Nothing
            infoLine = Nothing
            infoTestoBordo = Nothing
            infotesto = Nothing
            info_txt = Nothing
            infotesto = Nothing
            info_txt = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Parcel boundary. It uses the same code layout as buildings, but Cod_Bordo is parsed whole,
    ''' and the polygon also gets SUPERFICIE computed from its vertices.
    ''' </summary>
    Private Sub ArchiviaParticella(ByVal bordo As Caratt_bordo)

        Dim nomecorto As String = ""
        Dim nome_foglio As String = ""
        Dim cod_particella As String
        Dim cod_particella_f As String
        Dim area As Double
        Dim num_foglio As Integer
        Dim Pos_Slash As Integer
        Dim Pos_Backslash As Integer
        Dim id_particella As String
        Dim num_bordo As String = ""
        Dim cod_allegato As String = ""
        Dim cod_comune As String = ""
        Dim zeri As String
        Dim sezcens As String = ""
        Dim num_particella As String = ""
        Dim denominatore As String = ""
        Dim subalterno As String = ""
        Dim esponente As String = ""
        Dim x_particella As String = ""
        Dim x_denominatore As String = ""
        Dim x_subalterno As String = ""
        Dim particella As String
        Dim est_int As String
        Dim b As Boolean
        Dim infoPoligono As InfoShape
        Dim infoLinea As InfoShape
        Dim infolinecol As InfoShape
        Dim infoTestoBordo As InfoShape
        Dim infotesto As InfoShape
        Dim info_txt As InfoShape


        Try
            ' nome_foglio is the nine-character sheet prefix that starts cod_particella and fills
            ' CODFOGLIO. It is the same text as the Left(nomecorto, 9) used by the fallback.
            nomecorto = Left(datiCXF.NomeFile, 11)
            nome_foglio = Left(datiCXF.NomeFile, 9)
            ' num_bordo starts as the whole Cod_Bordo, separator and denominator included, and
            ' feeds FG_MAPPALE and Mappale: "45/2" on sheet 123 with sezcens "_" gives "123-45/2".
            num_bordo = bordo.Cod_Bordo
            ' The same file-name positions as the sheet, so datiCXF.NomeFile needs at least 11
            ' characters.
            cod_allegato = datiCXF.NomeFile.Substring(9, 2)
            cod_comune = datiCXF.NomeFile.Substring(0, 4)
            ' num_foglio is an Integer here too: "012" becomes 12 in FOGLIO, FG_MAPPALE and
            ' Mappale, while cod_particella keeps "012" through nome_foglio.
            num_foglio = datiCXF.NomeFile.Substring(6, 3)
            sezcens = datiCXF.NomeFile.Substring(4, 1)

            ' The name is split at "/" (a "\" is also accepted and logged): num_particella takes the
            ' part before, denominatore the part after. Without a separator, denominatore
            ' stays empty.
            Pos_Slash = bordo.Cod_Bordo.IndexOf("/")
            Pos_Backslash = bordo.Cod_Bordo.IndexOf("\")
            ' "/" is tried before "\", and only the first occurrence counts. "45/2/1" gives
            ' num_particella "45" and denominatore "2/1".
            If Pos_Slash <> -1 Then
                num_particella = bordo.Cod_Bordo.Substring(0, Pos_Slash)
                denominatore = bordo.Cod_Bordo.Substring(Pos_Slash + 1)
            ElseIf Pos_Backslash <> -1 Then
                PrintLine(log, "Attenzione: " & datiCXF.NomeFile & " Denominatore indicato con \ : " & bordo.Cod_Bordo)
                If logger.IsInfoEnabled Then logger.Info("Denominatore indicato con \ nella particella " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
                ' num_bordo still equals Cod_Bordo at this point, so this gives the same parts a
                ' slash split would.
                num_particella = num_bordo.Substring(0, Pos_Backslash)
                denominatore = num_bordo.Substring(Pos_Backslash + 1)
            Else
                ' Without a separator num_particella is the whole Cod_Bordo, so a name longer than
                ' five characters goes to the LNG replacement below.
                num_particella = bordo.Cod_Bordo
            End If
            ' Last character of Cod_Bordo. An empty Cod_Bordo throws here and skips the parcel.
            esponente = bordo.Cod_Bordo.Substring(bordo.Cod_Bordo.Length - 1)

            If InStr(bordo.Cod_Bordo, "NLL") = 0 Then 'se il comune è senza il codice della particella non assegno l'esponente.

                If Asc(esponente) <= 48 And Asc(esponente) >= 57 Then
                    subalterno = esponente
                Else
                    subalterno = ""
                End If
            End If

            ' The 5-character warning is not raised for names containing "NLL".
            If num_particella.Length = 5 And num_particella.IndexOf(".") = -1 And InStr(bordo.Cod_Bordo, "NLL") = 0 Then
                PrintLine(log, "Attenzione: Particella con 5 caratteri " & num_particella & " in: " & nomecorto)
                If logger.IsInfoEnabled Then logger.Info("Particella con 5 caratteri  " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
            End If
            ' num_particella and num_bordo become "LNG" plus the next iLen6. NUMERO, FG_MAPPALE and
            ' Mappale then show the replacement, while NOME and VALTESTO keep Cod_Bordo.
            If num_particella.Length > 5 Then
                PrintLine(log, "Attenzione: Particella con più di 5 caratteri " & num_particella & " in: " & nomecorto)
                If logger.IsInfoEnabled Then logger.Info("Particella con più di 5 caratteri  " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
                GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                num_particella = "LNG" & GeneralComune.iLen6
                ' num_bordo is replaced too, so FG_MAPPALE and Mappale lose any denominator.
                ' "123456/2" with iLen6 moving to 8 gives "123-LNG8", while cod_particella and
                ' DENOMIN still carry the "2".
                num_bordo = "LNG" & GeneralComune.iLen6
            End If

            ' This is the same five-character padding as for buildings: "45" gets "000", and
            ' "LNG8" gets one zero.
            If num_particella.Length < 5 Then
                x_particella = StrDup(5 - num_particella.Length, "0")
            Else
                x_particella = ""
            End If

            ' The denominator rules are the same as for buildings. A "D" replacement shows in
            ' cod_particella and DENOMIN but not in num_bordo, unless num_bordo was itself
            ' replaced above.
            If denominatore <> "" Then

                If denominatore.Length < 4 And denominatore <> "" Then
                    x_denominatore = StrDup(4 - denominatore.Length, "0")
                ElseIf denominatore.Length > 4 And denominatore <> "" Then
                    GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                    denominatore = "D" & GeneralComune.iLen6
                    x_denominatore = StrDup(4 - denominatore.Length, "0")
                Else
                    x_denominatore = ""
                End If
            Else
                x_denominatore = "0000"

            End If

            If subalterno <> "" Then

                If subalterno.Length < 4 And subalterno <> "" Then
                    x_subalterno = StrDup(4 - subalterno.Length, "0")
                Else
                    x_subalterno = ""
                End If
            Else
                x_subalterno = "0000"

            End If
            ' With sheet prefix "ABCDE0123" and "45/2": "ABCDE0123" & "00045" & "0002" & "0000" =
            ' "ABCDE01230004500020000", 22 characters.
            cod_particella = nome_foglio & x_particella & num_particella & x_denominatore & denominatore & x_subalterno & subalterno


            ' The same 22-character "LNG" fallback as buildings.
            If cod_particella.Length > 22 Then
                GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                cod_particella = Left(nomecorto, 9) & "LNG" & GeneralComune.iLen6
                zeri = StrDup(22 - cod_particella.Length, "0")
                cod_particella = Left(nomecorto, 9) & zeri & "LNG" & GeneralComune.iLen6
            End If

            If datiCXF.Fondiario = True Then
                ' Taken after the fallback, removing characters 5 to 8: the example becomes
                ' "ABCDE0004500020000".
                cod_particella_f = cod_particella.Substring(0, 5) & cod_particella.Substring(9)
            Else
                ' Non-Fondiario parcels pass Nothing to every CODPARTICF write below.
                cod_particella_f = Nothing
            End If

            ' An N_Isole of 0 means the whole vertex list is treated as a single ring.
            If bordo.N_Isole = 0 Then
                ' The area uses CoordVerticiX and CoordVerticiY, separate from the Coord_Bordo
                ' array that CalcolaRettangoliIngombro reads for the extent.
                area = CalcoloArea(bordo.CoordVerticiX, bordo.CoordVerticiY)
            Else
                ' NverticiBordo gives the outer ring's vertex count, NverticiIsolaSingola the
                ' island's count when N_Isole is 1, and NverticiIsole one count per island
                ' otherwise.
                area = CalcoloAreaIsole(bordo.CoordVerticiX, bordo.CoordVerticiY, bordo.N_Isole, bordo.NverticiBordo, bordo.NverticiIsole, bordo.NverticiIsolaSingola)
            End If


            ' GC_PARTICELLA has no Nothing check and must be in DatShape for every parcel. The
            ' area above is computed first and is discarded if the builder returns False.
            datiCXF.DatShape("GC_PARTICELLA").maxID = datiCXF.DatShape("GC_PARTICELLA").maxID + 1
            infoPoligono = DirectCast(datiCXF.DatShape("GC_PARTICELLA"), InfoShape)

            If Clasgeom.CostrusciPoligono(bordo, infoPoligono) Then

                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "ALL_SVI"), cod_allegato)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODFOGLIO"), nome_foglio)
                ' Math.Round defaults to banker's rounding: 96.5 becomes 96 and 97.5 becomes 98.
                ' The area is in the square of the coordinate unit.
                ShapeLib.DBFWriteDoubleAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "SUPERFICIE"), Math.Round(area))
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODPARTIC"), cod_particella)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODPARTICF"), cod_particella_f)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "COMUNE"), cod_comune)
                ShapeLib.DBFWriteIntegerAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FOGLIO"), num_foglio)
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                ' NOME keeps the whole Cod_Bordo, last character included, whereas the building
                ' NOME drops that character.
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NOME"), bordo.Cod_Bordo)
                ' NUMERO holds the unpadded part before the separator, for example "45" rather
                ' than "00045".
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "NUMERO"), num_particella)

                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "SEZCENS"), sezcens)
                ' Nparticella is only read here. The polygon and label IDs and IDPARTIC all use
                ' its current value.
                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000"))

                ' These are the same FG_MAPPALE rules as for buildings, with num_bordo in place of
                ' the building name.
                If GeneralComune.Censuario = False Then
                    If sezcens = "_" Then
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FG_MAPPALE"), num_foglio & "-" & num_bordo)
                    Else
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FG_MAPPALE"), sezcens & "_" & num_foglio & "-" & num_bordo)
                    End If
                Else
                    If sezcens = "_" Then
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FG_MAPPALE"), cod_comune & "_" & num_foglio & "-" & num_bordo)
                    Else
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "FG_MAPPALE"), cod_comune & sezcens & "_" & num_foglio & "-" & num_bordo)
                    End If
                End If

                If datiCXF.Fondiario = False Then
                    If sezcens = "_" Then
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "Mappale"), num_foglio & "-" & num_bordo)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "MappAlice"), num_foglio & "-" & num_bordo)
                    Else
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "Mappale"), sezcens & "_" & num_foglio & "-" & num_bordo)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "MappAlice"), sezcens & "_" & num_foglio & "-" & num_bordo)
                    End If
                Else
                    If sezcens = "_" Then
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "Mappale"), num_bordo)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "MappAlice"), num_bordo)
                    Else
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "Mappale"), sezcens & "_" & num_bordo)
                        ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "MappAlice"), sezcens & "_" & num_bordo)
                    End If
                End If


                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "CODMAPPA"), nomecorto)

                If denominatore Is Nothing Then
                    ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "DENOMIN"), "")
                Else
                    ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "DENOMIN"), denominatore)
                End If


                ShapeLib.DBFWriteStringAttribute(infoPoligono.FilDbf, infoPoligono.maxID - 1, Clasgeom.ReturnIdField(infoPoligono.FilDbf, "SUBALTERNO"), subalterno)


                ' id_particella is set only when the polygon is written. The labels and the leader
                ' line read it for IDPARTIC.
                id_particella = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000")
                rett_geom.numRecord = infoPoligono.maxID
                listRett.Add("GC_PARTICELLA", rett_geom)

            End If

            ' The label always goes to GC_TESTOPARTICELLAAT, and also to GC_TESTOPARTICELLA when
            ' TutteTab is set.
            If bordo.ScrivereText = True Then

                ' There is no Nothing check, so GC_TESTOPARTICELLAAT must be in DatShape whenever
                ' a parcel has ScrivereText set.
                datiCXF.DatShape("GC_TESTOPARTICELLAAT").maxID = datiCXF.DatShape("GC_TESTOPARTICELLAAT").maxID + 1
                info_txt = DirectCast(datiCXF.DatShape("GC_TESTOPARTICELLAAT"), InfoShape)
                If Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, info_txt, False) Then
                    particella = Left(nomecorto, 9) & x_particella & num_particella & x_denominatore & denominatore & x_subalterno & subalterno

                    ShapeLib.DBFWriteDoubleAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "ANGOLO"), bordo.A_Car)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                    ShapeLib.DBFWriteIntegerAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "DIMENSIONE"), bordo.D_Car)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODPARTIC"), cod_particella)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "CODPARTICF"), cod_particella_f)
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000"))


                    If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                        ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "EST_INT"), "E")
                        est_int = "E"
                    Else
                        ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "EST_INT"), "I")
                        est_int = "I"
                    End If

                    ' The AT label also carries Mappale and MappAlice with the polygon's Fondiario
                    ' rule, but no FG_MAPPALE. The full label below carries neither.
                    If datiCXF.Fondiario = False Then
                        If sezcens = "_" Then
                            ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "Mappale"), num_foglio & "-" & num_bordo)
                            ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "MappAlice"), num_foglio & "-" & num_bordo)
                        Else
                            ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "Mappale"), sezcens & "_" & num_foglio & "-" & num_bordo)
                            ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "MappAlice"), sezcens & "_" & num_foglio & "-" & num_bordo)
                        End If
                    Else
                        If sezcens = "_" Then
                            ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "Mappale"), num_bordo)
                            ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "MappAlice"), num_bordo)
                        Else
                            ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "Mappale"), sezcens & "_" & num_bordo)
                            ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "MappAlice"), sezcens & "_" & num_bordo)
                        End If
                    End If
                    ShapeLib.DBFWriteStringAttribute(info_txt.FilDbf, info_txt.maxID - 1, Clasgeom.ReturnIdField(info_txt.FilDbf, "IDPARTIC"), id_particella)
                    rett_txt.numRecord = info_txt.maxID
                    listRett.Add("GC_TESTOPARTICELLAAT", rett_txt)
                End If

                If GeneralComune.TutteTab = True Then

                    datiCXF.DatShape("GC_TESTOPARTICELLA").maxID = datiCXF.DatShape("GC_TESTOPARTICELLA").maxID + 1
                    infotesto = DirectCast(datiCXF.DatShape("GC_TESTOPARTICELLA"), InfoShape)

                    If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                        b = Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, infotesto, True)
                    Else

                        b = Clasgeom.CostruisciTestoPuntiforme_perBordo(bordo, infotesto, False)
                    End If

                    If b = True Then
                        ShapeLib.DBFWriteDoubleAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "ANGOLO"), bordo.A_Car)
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "IDMAPPA"), datiCXF.IDmappa)
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                        ShapeLib.DBFWriteIntegerAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "DIMENSIONE"), bordo.D_Car)
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "VALTESTO"), bordo.Cod_Bordo)
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "CODPARTIC"), cod_particella)
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "CODPARTICF"), cod_particella_f)
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000"))
                        If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then

                            ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "EST_INT"), "E")
                        Else

                            ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "EST_INT"), "I")
                        End If
                        ShapeLib.DBFWriteStringAttribute(infotesto.FilDbf, infotesto.maxID - 1, Clasgeom.ReturnIdField(infotesto.FilDbf, "IDPARTIC"), id_particella)

                        rett_txt.numRecord = infotesto.maxID
                        listRett.Add("GC_TESTOPARTICELLA", rett_txt)

                    End If
                End If
            End If
            ' This leader line is outside the ScrivereText block. It is written whenever the label
            ' point differs from the inner point.
            If bordo.P_Esterno(0) <> bordo.P_Interno(0) Or bordo.P_Esterno(1) <> bordo.P_Interno(1) Then
                ' This counter is raised before the builder, like the other leader-line counters,
                ' so a line whose builder returns False still uses up a number.
                datiCXF.Nlineacollparticella = datiCXF.Nlineacollparticella + 1
                ' There is no Nothing check, and this runs even without ScrivereText.
                ' GC_LINEACOLLPARTICELLA must therefore exist whenever any parcel has distinct
                ' P_Esterno and P_Interno.
                datiCXF.DatShape("GC_LINEACOLLPARTICELLA").maxID = datiCXF.DatShape("GC_LINEACOLLPARTICELLA").maxID + 1
                infolinecol = DirectCast(datiCXF.DatShape("GC_LINEACOLLPARTICELLA"), InfoShape)
                If Clasgeom.CostruisciLineaColl(infolinecol, bordo) Then

                    ShapeLib.DBFWriteStringAttribute(infolinecol.FilDbf, infolinecol.maxID - 1, Clasgeom.ReturnIdField(infolinecol.FilDbf, "CODMAPPA"), Left(datiCXF.NomeFile, 11))
                    ShapeLib.DBFWriteStringAttribute(infolinecol.FilDbf, infolinecol.maxID - 1, Clasgeom.ReturnIdField(infolinecol.FilDbf, "IDPARTIC"), id_particella)
                    ShapeLib.DBFWriteStringAttribute(infolinecol.FilDbf, infolinecol.maxID - 1, Clasgeom.ReturnIdField(infolinecol.FilDbf, "CODPARTIC"), cod_particella)
                    ShapeLib.DBFWriteStringAttribute(infolinecol.FilDbf, infolinecol.maxID - 1, Clasgeom.ReturnIdField(infolinecol.FilDbf, "CODPARTICF"), cod_particella_f)

                    ' The ID uses Nlineacollparticella after its increment, so with the counter
                    ' starting at 0 the first parcel leader line ends in "000001".
                    ShapeLib.DBFWriteStringAttribute(infolinecol.FilDbf, infolinecol.maxID - 1, Clasgeom.ReturnIdField(infolinecol.FilDbf, "ID"), datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nlineacollparticella, "000000"))
                    rett_lin.numRecord = infolinecol.maxID
                    listRett.Add("GC_LINEACOLLPARTICELLA", rett_lin)
                End If
            End If


        Catch ex As Exception
            ' Parsing failures, such as an empty Cod_Bordo or a datiCXF.NomeFile under 11
            ' characters, land here before anything is written. Later failures leave the earlier
            ' records and listRett entries in place.
            logger.Error("Errore nella scrittura dell'elemento Bordo Particella " & bordo.Cod_Bordo & " del file: " & datiCXF.NomeFile & " (funzione ArchiviaParticella): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: " & " nella scrittura dell'elemento Bordo Particella " & bordo.Cod_Bordo & " del file: " & datiCXF.NomeFile & " " & ex.Message)
        Finally
            nomecorto = Nothing
            nome_foglio = Nothing
            num_bordo = Nothing
            cod_allegato = Nothing
            cod_comune = Nothing
            num_foglio = Nothing
            sezcens = Nothing
            Pos_Slash = Nothing
            Pos_Backslash = Nothing
            num_particella = Nothing
            denominatore = Nothing
            subalterno = Nothing
            esponente = Nothing
            cod_particella = Nothing
            zeri = Nothing
            rett_geom = Nothing
            rett_txt = Nothing
            rett_lin = Nothing
            infoPoligono = Nothing
            infoLinea = Nothing
            infolinecol = Nothing
            infoTestoBordo = Nothing
            infotesto = Nothing
            info_txt = Nothing
            infotesto = Nothing
            info_txt = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Trapezoid (shoelace) sum over consecutive vertex pairs. The result is taken as an absolute
    ''' value, so ring direction does not matter. The closing edge counts only if the last vertex
    ''' repeats the first: (0,0),(0,1),(1,1),(1,0),(0,0) gives 1. Fewer than two vertices give 0,
    ''' and any exception, such as y shorter than x, also returns 0.
    ''' </summary>
    Function CalcoloArea(ByVal x() As Double, ByVal y() As Double) As Double

        Dim area, areares As Double

        Dim i As Integer
        Try
            area = 0
            For i = 0 To UBound(x) - 1
                ' Each term is the signed trapezoid under one edge. For (0,0),(2,0),(0,2),(0,0)
                ' the terms are 0, -2 and 0, so the area is 2.
                area = area + ((y(i + 1) + y(i)) * (x(i + 1) - x(i))) / 2
            Next i
            areares = Math.Abs(area)
            Return areares
        Catch ex As Exception
            areares = 0
            Return areares
        Finally
            area = Nothing
        End Try
    End Function
    ''' <summary>
    ''' x and y hold the outer ring first, then each island ring back to back. With exactly one
    ''' island its vertex count is numvertisola; otherwise NumVertIsole(t) gives the count of island
    ''' t. Island areas are subtracted from the outer area: outer 100 with islands 4 and 6 gives 90.
    ''' Any exception, such as counts running past the arrays, returns 0.
    ''' </summary>
    Function CalcoloAreaIsole(ByVal x() As Double, ByVal y() As Double, ByVal numIsole As Double, ByVal numBordoEsterno As Long, ByVal NumVertIsole() As Long, ByVal numvertisola As Long) As Double
        Dim AreaTot, area_bordo, areaIsola, areaResidua As Double

        ' j is the read position in x and y for the multi-island branch. It moves past the outer
        ' ring and then past each island in turn.
        Dim j As Integer = 0
        ' A numBordoEsterno of 0 gives zero-length arrays and an outer area of 0.
        Dim Xbordo(numBordoEsterno - 1) As Double : Dim Ybordo(numBordoEsterno - 1) As Double
        Dim XIsola() As Double, YIsola() As Double, k As Integer, t As Integer, v As Integer

        Try
            ' numIsole is a Double compared with 1. The one-island path takes the island's vertex
            ' count from numvertisola and ignores NumVertIsole.
            If numIsole = 1 Then
                For k = 0 To numBordoEsterno - 1
                    Xbordo(k) = x(k) : Ybordo(k) = y(k)
                Next
                'torna 1 Isola
                area_bordo = CalcoloArea(Xbordo, Ybordo)
                ' The island follows the outer ring directly: with 5 outer and 4 island vertices,
                ' it is read from indexes 5 to 8.
                ReDim XIsola(numvertisola - 1) : ReDim YIsola(numvertisola - 1)
                For t = numBordoEsterno To numBordoEsterno + numvertisola - 1
                    XIsola(t - numBordoEsterno) = x(t)
                    YIsola(t - numBordoEsterno) = y(t)
                Next
                'torna 1 Isola
                areaIsola = CalcoloArea(XIsola, YIsola)
                ' Both ring areas come back from CalcoloArea as absolute values, so the
                ' subtraction does not depend on ring direction.
                AreaTot = area_bordo - areaIsola
                Return AreaTot
            Else
                ' This branch handles every numIsole except 1. For two or more islands,
                ' NumVertIsole needs at least numIsole entries.
                For k = 0 To numBordoEsterno - 1
                    ' j walks x and y only once, so the rings must be stored in this order with no
                    ' gaps between them.
                    Xbordo(k) = x(j) : Ybordo(k) = y(j) : j = j + 1
                Next
                'torna piu Isole
                areaResidua = CalcoloArea(Xbordo, Ybordo)
                ' With numIsole 0 this loop does not run and only the outer area is returned.
                For t = 0 To numIsole - 1
                    ' With 5 outer vertices and island counts 4 and 3, the islands are read from
                    ' indexes 5 to 8 and 9 to 11.
                    ReDim XIsola(NumVertIsole(t) - 1) : ReDim YIsola(NumVertIsole(t) - 1)
                    For v = 0 To NumVertIsole(t) - 1
                        XIsola(v) = x(j) : YIsola(v) = y(j) : j = j + 1
                    Next
                    'torna piu Isole
                    areaIsola = CalcoloArea(XIsola, YIsola)
                    ' Each island area is subtracted as soon as it is computed, so areaResidua
                    ' goes from the outer area down to the final result.
                    areaResidua = areaResidua - areaIsola
                Next
                AreaTot = areaResidua
                Return AreaTot
            End If
        Catch ex As Exception
            AreaTot = 0
            Return AreaTot
        Finally
            areaResidua = Nothing
            area_bordo = Nothing
            areaIsola = Nothing
            Xbordo = Nothing
            Ybordo = Nothing
            XIsola = Nothing
            YIsola = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the last digits of cod with i and keeps the length. For example, i = 7 turns
    ''' "ABC000" into "ABC007" and i = 12 turns it into "ABC012". cod needs at least as many
    ''' characters as i has digits, or Substring throws.
    ''' </summary>
    Private Function cambiacod(ByVal i As Integer, ByVal cod As String) As String
        If CStr(i).Length = 1 Then
            cod = cod.Substring(0, cod.Length - 1) & i
        Else
            Dim len As Integer = CStr(i).Length
            ' A counter with more digits than the code's trailing zeros cuts into the code itself:
            ' 123 on "...000300" gives "...000123", dropping the "3".
            cod = cod.Substring(0, cod.Length - len) & i
        End If
        Return cod
    End Function

#End Region

End Class
End Namespace
