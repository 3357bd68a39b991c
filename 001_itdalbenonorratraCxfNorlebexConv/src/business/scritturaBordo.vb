' Writes one border element from a CXF source into GeoMedia feature recordsets. The caller first
' sets datiCXF, GeneralComune and log. It then calls ScriviElementoBordo once per element and
' reads ReturnRettangoloIngombro afterwards. Each call builds the element's polygon and, when its
' text is written, a text point, an oriented point and a leader segment, and keeps their storage
' values in class fields. It then computes bounding rectangles and hands off by Tipo to one
' Archivia method, which adds rows, derives keys from the element code and file name, and clears
' the fields and COM polygons in its Finally block.
Imports log4net


Namespace business
''' <summary>
''' Carries per-element state from one private step to the next. ScriviElementoBordo fills the
''' geometry and rectangle fields, and the Archivia method chosen for the element reads them and
''' then sets them to Nothing. One instance therefore handles one element at a time.
''' </summary>
Public Class ScritturaBordo
  ''' <summary>
  ''' File number handed to PrintLine for the plain-text log, so it has to refer to a file the
  ''' caller already opened for output. It is also passed on to DefinizioneRettangoloIngombro as
  ''' filelogcomune.
  ''' </summary>
  Public log As Integer
  ''' <summary>
  ''' Set by the caller and read by the road, water, building and parcel writers. Its counters
  ''' iLen6, i_codS and i_codA are only ever incremented here, so they keep rising across calls made
  ''' with the same object. Its flags TutteTab and Censuario add extra text tables and change the
  ''' FOGLIO_MAPPALE layout.
  ''' </summary>
  Public GeneralComune As objects.DatiPerComune
  ''' <summary>
  ''' Source for the file being written: recordsets through MdbCXF.listaFeature, the file name used
  ''' in keys and IDs, the element counters and IDmappa. ArchiviaMappa sets IDmappa, and the other
  ''' writers copy it into their IDMAPPA columns.
  ''' </summary>
  Private datiCXF As objects.InfoCXF
  ''' <summary>
  ''' Storage value of the element polygon, produced by GeometryToStorage in PredisponeGeometria and
  ''' written to Geometry1 of the area row.
  ''' </summary>
  Private pol As Object
  ''' <summary>
  ''' Storage value of the leader segment from P_Esterno to P_Interno. It is filled only when text
  ''' is written and the two points differ, the same case in which a leader-line row is added.
  ''' </summary>
  Private lin As Object
  ''' <summary>
  ''' txt holds the text placed at P_Esterno and txt1 the same text placed at P_Interno. txt1 is
  ''' filled only for external text, and the full text tables use it in place of txt in that case.
  ''' </summary>
  Private txt As Object
  Private txt1 As Object
  ''' <summary>
  ''' orPnt holds the oriented point at P_Esterno with angle A_Car. orPnt1 holds the one at
  ''' P_Interno and is filled only for external text, where the full oriented-text tables use it.
  ''' </summary>
  Private orPnt As Object
  Private orPnt1 As Object
  ''' <summary>
  ''' Result of the latest ScriviElementoBordo call. It maps each table name that received a row to
  ''' a rectangle whose numRecord holds that table's RecordCount after the insert.
  ''' </summary>
  Private listRett As System.Collections.Specialized.ListDictionary
  ''' <summary>
  ''' Rectangles for the polygon, the text point and the leader line. CalcolaRettangoliIngombro
  ''' rebuilds them for every element, because every Archivia method sets them to Nothing when it
  ''' finishes.
  ''' </summary>
  Private rett_geom As objects.DatiRettangoloIngombro
  Private rett_txt As objects.DatiRettangoloIngombro
  Private rett_lin As objects.DatiRettangoloIngombro

  ''' <summary>
  ''' Live COM polygon kept after PredisponeGeometria so ArchiviaParticella can measure its area. It
  ''' is used when N_Isole is 0, and each Archivia method releases it in its Finally block.
  ''' </summary>
  Private BordoGeom As Intergraph.GeoMedia.PBasic.PolygonGeometry
  ''' <summary>
  ''' Live COM boundary with islands, built when N_Isole is not 0. It is kept and released the same
  ''' way as BordoGeom.
  ''' </summary>
  Private BordoConIsoleGeom As Intergraph.GeoMedia.PBasic.BoundaryGeometry

  ''' <summary>
  ''' Must be called before ScriviElementoBordo, since every Archivia method reads recordsets,
  ''' counters and the file name from this object.
  ''' </summary>
  Public Sub SetDatiCXF(ByVal odati As objects.InfoCXF)
    datiCXF = odati
  End Sub

  ''' <summary>
  ''' Returns the object given to SetDatiCXF, so the caller sees the counters and IDmappa as the
  ''' Archivia methods left them.
  ''' </summary>
  Public Function getDatiCXF() As objects.InfoCXF
    Return datiCXF
  End Function

  ''' <summary>
  ''' Steps run in a fixed order. Geometry comes first, then the rectangles, because the Archivia
  ''' method sets numRecord on those rectangles and then clears both. A Tipo outside 1 to 5 matches
  ''' no case, so nothing is stored and listRett stays empty.
  ''' </summary>
  Public Sub ScriviElementoBordo(ByVal bordo As objects.Caratt_bordo)
    'Inizializzo dictionary
    listRett = New System.Collections.Specialized.ListDictionary()

    ' listRett is rebuilt on every call, so ReturnRettangoloIngombro reports only this element and
    ' must be read before the next call.
    Try
      'Predispone la geometria
      PredisponeGeometria(bordo)
      'Calcola rettangolo ingombro
      CalcolaRettangoliIngombro(bordo)

      ' Tipo picks the writer and its table family: 1 ArchiviaMappa, 2 ArchiviaStrada, 3
      ' ArchiviaAcqua, 4 ArchiviaEdificio, 5 ArchiviaParticella. Errors raised while rows are
      ' written are caught inside each writer. Only failures before a writer's Try, such as a
      ' recordset lookup, reach the handler below.
      Select Case bordo.Tipo
        Case 1
          ArchiviaMappa(bordo)
        Case 2
          ArchiviaStrada(bordo)
        Case 3
          ArchiviaAcqua(bordo)
        Case 4
          ArchiviaEdificio(bordo)
        Case 5
          ArchiviaParticella(bordo)
      End Select

    Catch ex As Exception
      ' The exception is logged to log4net and to the text file and is not rethrown, so the caller
      ' gets no other signal that the element failed.
      logger.Error("Errore nella scrittura bordo " & bordo.Cod_Bordo & " (funzione ScriviElementoBordo): " + ex.Message & "; " & ex.StackTrace)
      PrintLine(log, "Errore: scrittura bordo " & bordo.Cod_Bordo & "; " & ex.Message)
    End Try

  End Sub

  'Legge i dati dalla struttura dati; crea la geometria e la archivia nelle variabiel globali pol, lin, txt etc
  Private Sub PredisponeGeometria(ByVal bordo As objects.Caratt_bordo)
    ' PredisponeGeometria logs its own errors and passes them on, so ScriviElementoBordo stores
    ' nothing for an element whose geometry failed, not the storage values of an earlier element.
    Dim txtG As Intergraph.GeoMedia.PBasic.TextPointGeometry = Nothing
    ' linG stays Nothing when the text sits on P_Interno, and the storage step for the leader
    ' segment is skipped in that same case.
    Dim linG As Intergraph.GeoMedia.PBasic.LineGeometry = Nothing
    Dim gss As Intergraph.GeoMedia.PClient.GeometryStorageService = Nothing
    Dim CrGeom As utilities.CreazioneGeometrieGeomedia = New utilities.CreazioneGeometrieGeomedia()
    Dim txtOrP As Intergraph.GeoMedia.PBasic.OrientedPointGeometry = Nothing

    Try

      'Crea le geometrie
      If bordo.N_Isole = 0 Then
        ' N_Isole selects the geometry kind. 0 gives a plain polygon in BordoGeom, 1 gives a
        ' boundary with one island from Coord_BordoIsola, and any other value, negative ones
        ' included, gives a boundary with several islands from Coord_BordoIsole.
        BordoGeom = CrGeom.Poligono_G(bordo.Coord_Bordo)
      ElseIf bordo.N_Isole = 1 Then
        BordoConIsoleGeom = CrGeom.Poligono_con_isola_G(bordo.Coord_Bordo, bordo.Coord_BordoIsola)
      Else
        BordoConIsoleGeom = CrGeom.Poligono_con_isole_G(bordo.Coord_Bordo, bordo.Coord_BordoIsole)
      End If

      ' Text geometry is built only when ScrivereText is set. The text and its oriented point
      ' start at P_Esterno with angle A_Car. The segment is added only when P_Esterno and
      ' P_Interno differ in x or y, which is the same test the Archivia methods use to write E in
      ' ESTERNOINTERNO.
      If bordo.ScrivereText Then
        txtG = CrGeom.Testo_G(bordo.Cod_Bordo, bordo.A_Car, bordo.P_Esterno)
        txtOrP = CrGeom.OrPunto_G(bordo.P_Esterno, bordo.A_Car)

        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          linG = CrGeom.Segmento_G(bordo.P_Esterno, bordo.P_Interno)
        End If
      End If

      ' Late-bound COM service that converts geometry objects into the storage values written to
      ' Geometry1 or Offset. It is created once per element and released in Finally.
      gss = CreateObject("Geomedia.GeometryStorageService")
      'GEOMETRIA POL
      If bordo.N_Isole = 0 Then
        ' pol takes the geometry built above, chosen by the same N_Isole test, so a count of 1 or
        ' more always stores BordoConIsoleGeom.
        gss.GeometryToStorage(BordoGeom, pol)
      Else
        gss.GeometryToStorage(BordoConIsoleGeom, pol)
      End If

      If bordo.ScrivereText Then
        'GEOMETRIA TXT etc
        gss.GeometryToStorage(txtG, txt)
        gss.GeometryToStorage(txtOrP, orPnt)

        ' For external text, a second text and oriented point are built at P_Interno and stored in
        ' txt1 and orPnt1. The attribute text tables keep the P_Esterno copies, and the full text
        ' tables switch to these.
        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          gss.GeometryToStorage(linG, lin)
          txtG = CrGeom.Testo_G(bordo.Cod_Bordo, bordo.A_Car, bordo.P_Interno)
          gss.GeometryToStorage(txtG, txt1)
          txtOrP = CrGeom.OrPunto_G(bordo.P_Interno, bordo.A_Car)
          gss.GeometryToStorage(txtOrP, orPnt1)
        End If
      End If


    Catch ex As Exception
      PrintLine(log, "Errore: nel predisporre la geometria del bordo " & bordo.Cod_Bordo & " ;" & ex.Message)
      logger.Error("Errore nella predisposizione geometria del bordo " & bordo.Cod_Bordo & " (funzione PredisponeGeometria): " + ex.Message & "; " & ex.StackTrace)
      ' A bare Throw keeps the original stack trace for the log entry written by
      ' ScriviElementoBordo.
      Throw
    Finally
      ' Only the local COM objects are released here. BordoGeom and BordoConIsoleGeom must stay
      ' alive until the Archivia method has used them, since ArchiviaParticella measures the area
      ' on them.
      If txtG IsNot Nothing Then
        If System.Runtime.InteropServices.Marshal.IsComObject(txtG) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(txtG)
        txtG = Nothing
      End If

      If linG IsNot Nothing Then
        If System.Runtime.InteropServices.Marshal.IsComObject(linG) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(linG)
        linG = Nothing
      End If

      If txtOrP IsNot Nothing Then
        If System.Runtime.InteropServices.Marshal.IsComObject(txtOrP) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(txtOrP)
        txtOrP = Nothing
      End If

      If gss IsNot Nothing Then
        If System.Runtime.InteropServices.Marshal.IsComObject(gss) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(gss)
        gss = Nothing
      End If

      CrGeom = Nothing
    End Try

  End Sub

  ''' <summary>
  ''' Builds the three rectangles before storage. Errors are logged and swallowed, so the Archivia
  ''' method still runs, at worst with the empty rectangles created first.
  ''' </summary>
  Private Sub CalcolaRettangoliIngombro(ByVal bordo As objects.Caratt_bordo)
    rett_geom = New objects.DatiRettangoloIngombro()
    rett_txt = New objects.DatiRettangoloIngombro()
    rett_lin = New objects.DatiRettangoloIngombro()

    'Prepara la geometria
    Dim rettIngomb As DefinizioneRettangoloIngombro = New DefinizioneRettangoloIngombro()
    rettIngomb.filelogcomune = log
    Dim coord(,) As Double

    Try
      rett_geom = rettIngomb.DefiniscoRettangoloIngombro(bordo.Coord_Bordo)

      If bordo.ScrivereText = True Then
        ' The text rectangle collapses to a single point. For P_Esterno at (100, 200) it gets Xmin
        ' = Xmax = 100 and Ymin = Ymax = 200.
        rett_txt.Xmax = bordo.P_Esterno(0)
        rett_txt.Xmin = bordo.P_Esterno(0)
        rett_txt.Ymax = bordo.P_Esterno(1)
        rett_txt.Ymin = bordo.P_Esterno(1)

        ' Rows hold points and columns hold x and y: row 0 is P_Esterno and row 1 is P_Interno,
        ' the two ends of the leader segment. The line rectangle is computed even when both points
        ' match and no line row will be written.
        ReDim coord(1, 1)
        coord(0, 0) = bordo.P_Esterno(0)
        coord(0, 1) = bordo.P_Esterno(1)
        coord(1, 0) = bordo.P_Interno(0)
        coord(1, 1) = bordo.P_Interno(1)

        rett_lin = rettIngomb.DefiniscoRettangoloIngombro(coord)

      End If
    Catch ex As Exception
      logger.Error("Errore nel calcolo rettangolo ingombro del bordo " & bordo.Cod_Bordo & " (funzione CalcolaRettangoliIngombro): " + ex.Message & "; " & ex.StackTrace)
      PrintLine(log, "Errore: nel calcolo rettangolo ingombro del bordo " & bordo.Cod_Bordo & " ;" & ex.Message)
    Finally
      rettIngomb = Nothing
    End Try

  End Sub

  ''' <summary>
  ''' Keys are table names. The text rectangle is one object added under every text table key, so
  ''' all of those entries show the numRecord from the last text Update.
  ''' </summary>
  Public Function ReturnRettangoloIngombro() As System.Collections.Specialized.ListDictionary
    Return listRett
  End Function

  ''' <summary>
  ''' Writes a map-sheet element into GC_FOGLIO, or into GC_QUADRO_UNIONE when datiCXF.QuadroUnione
  ''' is set, plus its text tables and leader line. It also sets datiCXF.IDmappa, which the other
  ''' writers later copy into IDMAPPA.
  ''' </summary>
  Private Sub ArchiviaMappa(ByVal bordo As objects.Caratt_bordo)
    'Variabili archiviazione
    Dim recGeomMap As Intergraph.GeoMedia.PClient.GRecordset
    ' The leader-line recordset is fetched before the Try and is shared by both branches, so a
    ' failed lookup reaches ScriviElementoBordo's handler. The sheet and text recordsets are
    ' chosen later by QuadroUnione.
    Dim recLineaColl As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GC_LINEACOLLFOGLIO").RecSet
    Dim recTxt As Intergraph.GeoMedia.PClient.GRecordset
    Dim recOrPnt As Intergraph.GeoMedia.PClient.GRecordset

    'Variabili contenuto
    Dim allegatoS As String, codFoglio As String, codSez As String, codComune As String, codMappa As String
    Dim foglio As Integer
    Dim nomeSez As String
    Dim nomeFile As String

    Try
      ' Fixed positions split an 11-character code: 0-3 comune, 4 section, 6-8 sheet, 9-10
      ' allegato. For XXXX_001200: codFoglio is XXXX_0012, codSez XXXX_, codComune XXXX, foglio 12
      ' (the Integer drops the zero), nomeSez _ and allegatoS 00. A shorter string makes Substring
      ' throw before any row is added.
      If InStr(bordo.Cod_Bordo, "NLL") = 0 Then
        nomeFile = bordo.NomeFile
        allegatoS = bordo.Cod_Bordo.Substring(9, 2)
        codFoglio = bordo.Cod_Bordo.Substring(0, 9)
        codSez = bordo.Cod_Bordo.Substring(0, 5)
        codComune = bordo.Cod_Bordo.Substring(0, 4)
        foglio = bordo.Cod_Bordo.Substring(6, 3)
        nomeSez = bordo.Cod_Bordo.Substring(4, 1)
        codMappa = bordo.Cod_Bordo
      Else
        ' When the code contains NLL, the same positions are read from NomeFile instead, and
        ' codMappa becomes the whole file name.
        logger.Warn("Elemento Bordo Mappa del file nullo: " + bordo.NomeFile)
        PrintLine(log, "Attenzione: Elemento Bordo Mappa del file nullo: " + bordo.NomeFile)
        nomeFile = bordo.NomeFile
        allegatoS = bordo.NomeFile.Substring(9, 2)
        codFoglio = bordo.NomeFile.Substring(0, 9)
        codSez = bordo.NomeFile.Substring(0, 5)
        codComune = bordo.NomeFile.Substring(0, 4)
        foglio = bordo.NomeFile.Substring(6, 3)
        nomeSez = bordo.NomeFile.Substring(4, 1)
        codMappa = bordo.NomeFile
      End If

      ' QuadroUnione chooses between two table families with the same layout. The branches differ
      ' in the table names, in whether the text recordsets are checked for Nothing, and in the
      ' text column that holds the sheet ID: IDMAPPA or IDMAPPAQU.
      If datiCXF.QuadroUnione = False Then
        recGeomMap = datiCXF.MdbCXF.listaFeature.Item("GC_FOGLIO").RecSet
        recTxt = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOFOGLIO").RecSet
        recOrPnt = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOFOGLIO").RecSet

        'Riempie il recordset
        If recGeomMap IsNot Nothing Then
          recGeomMap.AddNew()
          recGeomMap.GFields("Geometry1").Value = pol
          recGeomMap.GFields("ALLEGATOSVILUPPO").Value = allegatoS
          recGeomMap.GFields("CODFOGLIO").Value = codFoglio
          recGeomMap.GFields("CODSEZIONE").Value = codSez
          recGeomMap.GFields("COMUNE").Value = codComune
          recGeomMap.GFields("FOGLIO").Value = foglio
          recGeomMap.GFields("SEZIONECENSUARIA").Value = nomeSez
          recGeomMap.GFields("CODICEMAPPA").Value = codMappa

          'Imposta il nome del foglio
          If nomeSez = "_" Then
            ' NOME_FOGLIO omits the section when it is _ and the allegato when it is 00. With
            ' foglio 12: section _ and 00 gives 12, allegato A0 gives 12A0, section B and 00 gives
            ' B_12, and section B with A0 gives B_12A0.
            If allegatoS = "00" Then
              recGeomMap.GFields("NOME_FOGLIO").Value = foglio
            Else
              recGeomMap.GFields("NOME_FOGLIO").Value = foglio & allegatoS
            End If
          Else
            If allegatoS = "00" Then
              recGeomMap.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio
            Else
              recGeomMap.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio & allegatoS
            End If
          End If

          ' IDmappa is the map code plus Nmappa padded to six digits, so Nmappa 7 gives codMappa
          ' followed by 000007. It is stored in datiCXF, so rows the other writers add later carry
          ' it in IDMAPPA. It is only set when the sheet recordset exists.
          datiCXF.IDmappa = codMappa & Format(datiCXF.Nmappa, "000000")
          recGeomMap.GFields("ID").Value = datiCXF.IDmappa
          recGeomMap.Update()
          ' RecordCount is read after Update, so the rectangle reports the table's row count
          ' including the new row.
          rett_geom.numRecord = recGeomMap.RecordCount
          listRett.Add("GC_FOGLIO", rett_geom)

        End If ' --- if recGeomMap IsNot Nothing

        If bordo.ScrivereText = True Then
          If recTxt IsNot Nothing Then
            recTxt.AddNew()
            recTxt.GFields("Geometry1").Value = txt
            recTxt.GFields("CODICEMAPPA").Value = bordo.Cod_Bordo
            recTxt.GFields("DIMENSIONE").Value = bordo.D_Car

            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recTxt.GFields("ESTERNOINTERNO").Value = "E"
            Else
              recTxt.GFields("ESTERNOINTERNO").Value = "I"
            End If

            'Imposta il nome del foglio
            If nomeSez = "_" Then
              If allegatoS = "00" Then
                recTxt.GFields("NOME_FOGLIO").Value = foglio
              Else
                recTxt.GFields("NOME_FOGLIO").Value = foglio & allegatoS
              End If
            Else
              If allegatoS = "00" Then
                recTxt.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio
              Else
                recTxt.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio & allegatoS
              End If
            End If

            recTxt.GFields("IDMAPPA").Value = datiCXF.IDmappa
            recTxt.GFields("VALORETESTO").Value = bordo.Cod_Bordo

            ' The text row's ID is IDmappa itself, so sheet and text rows share the same ID value.
            recTxt.GFields("ID").Value = datiCXF.IDmappa
            recTxt.Update()
            rett_txt.numRecord = recTxt.RecordCount
            ' rett_txt is one object for both text tables, so each Add stores the same instance
            ' under another key and numRecord ends with the latest count.
            listRett.Add("GCN_TESTOFOGLIO", rett_txt)
          End If

          If recOrPnt IsNot Nothing Then
            recOrPnt.AddNew()
            recOrPnt.GFields("Geometry1").Value = orPnt
            recOrPnt.GFields("CODICEMAPPA").Value = bordo.Cod_Bordo
            recOrPnt.GFields("DIMENSIONE").Value = bordo.D_Car
            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recOrPnt.GFields("ESTERNOINTERNO").Value = "E"
            Else
              recOrPnt.GFields("ESTERNOINTERNO").Value = "I"
            End If

            'Imposta il nome del foglio
            If nomeSez = "_" Then
              If allegatoS = "00" Then
                recOrPnt.GFields("NOME_FOGLIO").Value = foglio
              Else
                recOrPnt.GFields("NOME_FOGLIO").Value = foglio & allegatoS
              End If
            Else
              If allegatoS = "00" Then
                recOrPnt.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio
              Else
                recOrPnt.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio & allegatoS
              End If
            End If

            recOrPnt.GFields("IDMAPPA").Value = datiCXF.IDmappa
            recOrPnt.GFields("VALORETESTO").Value = bordo.Cod_Bordo
            recOrPnt.GFields("ROTAZIONE").Value = bordo.A_Car
            recOrPnt.GFields("ID").Value = datiCXF.IDmappa
            recOrPnt.Update()
            rett_txt.numRecord = recOrPnt.RecordCount
            listRett.Add("GC_TESTOFOGLIO", rett_txt)
          End If

        End If
      ElseIf datiCXF.QuadroUnione = True Then
        ' Same sheet fields and NOME_FOGLIO rules as the GC_FOGLIO branch, written to the
        ' union-table family.
        recGeomMap = datiCXF.MdbCXF.listaFeature.Item("GC_QUADRO_UNIONE").RecSet
        recTxt = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOQUADRO_UNIONE").RecSet
        recOrPnt = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOQUADRO_UNIONE").RecSet

        'Riempie il recordset
        If recGeomMap IsNot Nothing Then
          recGeomMap.AddNew()
          recGeomMap.GFields("Geometry1").Value = pol
          recGeomMap.GFields("ALLEGATOSVILUPPO").Value = allegatoS
          recGeomMap.GFields("CODFOGLIO").Value = codFoglio
          recGeomMap.GFields("CODSEZIONE").Value = codSez
          recGeomMap.GFields("COMUNE").Value = codComune
          recGeomMap.GFields("FOGLIO").Value = foglio
          recGeomMap.GFields("SEZIONECENSUARIA").Value = nomeSez
          recGeomMap.GFields("CODICEMAPPA").Value = codMappa

          'Imposta il nome del foglio
          If nomeSez = "_" Then
            If allegatoS = "00" Then
              recGeomMap.GFields("NOME_FOGLIO").Value = foglio
            Else
              recGeomMap.GFields("NOME_FOGLIO").Value = foglio & allegatoS
            End If
          Else
            If allegatoS = "00" Then
              recGeomMap.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio
            Else
              recGeomMap.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio & allegatoS
            End If
          End If

          datiCXF.IDmappa = codMappa & Format(datiCXF.Nmappa, "000000")
          recGeomMap.GFields("ID").Value = datiCXF.IDmappa
          recGeomMap.Update()
          rett_geom.numRecord = recGeomMap.RecordCount
          listRett.Add("GC_QUADRO_UNIONE", rett_geom)
        End If ' --- IF recGeomMap

        ' Text rows in the union family store the sheet ID in IDMAPPAQU and also reuse IDmappa as
        ' their own ID.
        If bordo.ScrivereText = True Then
          'modifica 22/03
          recTxt.AddNew()
          recTxt.GFields("Geometry1").Value = txt
          recTxt.GFields("CODICEMAPPA").Value = bordo.Cod_Bordo
          recTxt.GFields("DIMENSIONE").Value = bordo.D_Car

          If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
            recTxt.GFields("ESTERNOINTERNO").Value = "E"
          Else
            recTxt.GFields("ESTERNOINTERNO").Value = "I"
          End If

          'Imposta il nome del foglio
          If nomeSez = "_" Then
            If allegatoS = "00" Then
              recTxt.GFields("NOME_FOGLIO").Value = foglio
            Else
              recTxt.GFields("NOME_FOGLIO").Value = foglio & allegatoS
            End If
          Else
            If allegatoS = "00" Then
              recTxt.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio
            Else
              recTxt.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio & allegatoS
            End If
          End If

          recTxt.GFields("IDMAPPAQU").Value = datiCXF.IDmappa
          recTxt.GFields("VALORETESTO").Value = bordo.Cod_Bordo

          recTxt.GFields("ID").Value = datiCXF.IDmappa
          recTxt.Update()
          rett_txt.numRecord = recTxt.RecordCount
          listRett.Add("GCN_TESTOQUADRO_UNIONE", rett_txt)

          recOrPnt.AddNew()
          recOrPnt.GFields("Geometry1").Value = orPnt
          recOrPnt.GFields("CODICEMAPPA").Value = bordo.Cod_Bordo
          recOrPnt.GFields("ROTAZIONE").Value = bordo.A_Car
          recOrPnt.GFields("DIMENSIONE").Value = bordo.D_Car

          If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
            recOrPnt.GFields("ESTERNOINTERNO").Value = "E"
          Else
            recOrPnt.GFields("ESTERNOINTERNO").Value = "I"
          End If

          'Imposta il nome del foglio
          If nomeSez = "_" Then
            If allegatoS = "00" Then
              recOrPnt.GFields("NOME_FOGLIO").Value = foglio
            Else
              recOrPnt.GFields("NOME_FOGLIO").Value = foglio & allegatoS
            End If
          Else
            If allegatoS = "00" Then
              recOrPnt.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio
            Else
              recOrPnt.GFields("NOME_FOGLIO").Value = nomeSez & "_" & foglio & allegatoS
            End If
          End If

          'modifica 22/03
          recOrPnt.GFields("IDMAPPAQU").Value = datiCXF.IDmappa
          recOrPnt.GFields("VALORETESTO").Value = bordo.Cod_Bordo
          recOrPnt.GFields("ID").Value = datiCXF.IDmappa
          recOrPnt.Update()
          rett_txt.numRecord = recOrPnt.RecordCount
          listRett.Add("GC_TESTOQUADRO_UNIONE", rett_txt)
        End If ' --- IF bordo.ScrivereText
      End If ' -- QUADRO UNIONE

      If bordo.ScrivereText = True Then
        ' The leader line goes to GC_LINEACOLLFOGLIO after either branch. Nlineacollmappa is
        ' raised before use, so a counter starting at 0 gives codMappa followed by 000001. The
        ' row's IDMAPPA is the IDmappa set above.
        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          datiCXF.Nlineacollmappa = datiCXF.Nlineacollmappa + 1

          'Geometria
          recLineaColl.AddNew()
          recLineaColl.GFields("Geometry1").Value = lin
          recLineaColl.GFields("CODICEMAPPA").Value = bordo.Cod_Bordo
          recLineaColl.GFields("IDMAPPA").Value = datiCXF.IDmappa
          recLineaColl.GFields("ID").Value = codMappa & Format(datiCXF.Nlineacollmappa, "000000")
          recLineaColl.Update()
          rett_lin.numRecord = recLineaColl.RecordCount
          listRett.Add("GC_LINEACOLLFOGLIO", rett_lin)
        End If
      End If


    Catch ex As Exception
      logger.Error("Errore nella scrittura dell'elemento Bordo Mappa " & bordo.Cod_Bordo & " (funzione ArchiviaMappa): " + ex.Message & "; " & ex.StackTrace)
      PrintLine(log, "Errore: nella scrittura dell'elemento Bordo Mappa " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " " & ex.Message)
    Finally
      ' Finally runs on success and on error alike. pol, lin, txt, txt1 and the rectangles are
      ' cleared and the COM polygons released, so the next element cannot reuse them.
      nomeFile = Nothing
      allegatoS = Nothing
      codFoglio = Nothing
      codSez = Nothing
      codComune = Nothing
      foglio = Nothing
      nomeSez = Nothing
      codMappa = Nothing

      pol = Nothing
      lin = Nothing
      txt = Nothing
      txt1 = Nothing

      rett_geom = Nothing
      rett_txt = Nothing
      rett_lin = Nothing

      recGeomMap = Nothing
      recTxt = Nothing

      recLineaColl = Nothing

      recOrPnt = Nothing

      If BordoGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoGeom)
        BordoGeom = Nothing
      End If

      If BordoConIsoleGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoConIsoleGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoConIsoleGeom)
        BordoConIsoleGeom = Nothing
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Writes a road element to GC_STRADA, the attribute text tables, the full text tables when
  ''' TutteTab is set, and the leader line. Every row carries the road code codZ and, for fondiario
  ''' data, codStradaF. When an update collides, codZ is renumbered, and the new value flows into
  ''' every row written after it.
  ''' </summary>
  Private Sub ArchiviaStrada(ByVal bordo As objects.Caratt_bordo)

    'Variabili archiviazione
    Dim recGeomS As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GC_STRADA").RecSet
    Dim recLineaColl As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GC_LINEACOLLSTRADA").RecSet
    Dim recTxtS As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOSTRADA").RecSet
    Dim recTxtAtt As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOSTRADAAT").RecSet
    Dim recTxtOrS As Intergraph.GeoMedia.PClient.GRecordset
    Dim recTxtOrAtt As Intergraph.GeoMedia.PClient.GRecordset
    recTxtOrS = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOSTRADA").RecSet
    recTxtOrAtt = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOSTRADAAT").RecSet

    'Variabili contenuto
    Dim nomecorto As String, codNome As String, codMappa As String, codNome1 As String
    Dim pos1 As Integer, pos2 As Integer
    Dim cod As String, codZ As String, codStradaF As String
    Dim lung As Integer
    Dim pref As String
    Dim prefCod As String

    Try
      Dim codiceMappa As String
      Dim idStrada As String
      Dim prefLng As String

      ' nomecorto is the first 11 characters of NomeFile. codStradaF below drops the last four of
      ' those characters.
      nomecorto = Left(bordo.NomeFile, 11)
      ' Non-fondiario files, and fondiario elements named exactly STRADA, get a sequential code
      ' built from Nstrada and leave codStradaF Nothing. Every other fondiario element derives its
      ' code from Cod_Bordo.
      If datiCXF.Fondiario = False Then
        ' The road counter is padded to 5 digits, and six zeros are appended. For example, Nstrada
        ' = 42 gives nomecorto & "S00042000000", 23 characters. A counter with more than 5 digits
        ' makes StrDup throw, and nothing is written for the road.
        pref = StrDup(5 - CStr(datiCXF.Nstrada).Length, "0")
        codZ = nomecorto & "S" & pref & CStr(datiCXF.Nstrada) & "000000"
        codStradaF = Nothing
      Else
        If bordo.Cod_Bordo = "STRADA" Then
          pref = StrDup(5 - CStr(datiCXF.Nstrada).Length, "0")
          codZ = nomecorto & "S" & pref & CStr(datiCXF.Nstrada) & "000000"
          codStradaF = Nothing
        Else
          ' The denominator is split at the first slash or, if there is none, at the first
          ' backslash, which is also logged as a warning. cod keeps the part before the mark and
          ' codNome1 the part after. Without either mark, codNome1 is empty.
          pos1 = bordo.Cod_Bordo.IndexOf("/")
          pos2 = bordo.Cod_Bordo.IndexOf("\")
          If pos1 <> -1 Then
            cod = bordo.Cod_Bordo.Substring(0, pos1)
            codNome1 = bordo.Cod_Bordo.Substring(pos1 + 1)
          ElseIf pos2 <> -1 Then
            If logger.IsInfoEnabled Then
              logger.Info("Denominatore indicato con \ nella strada di " & datiCXF.NomeFile)
            End If
            PrintLine(log, "Attenzione: Denominatore indicato con \")
            cod = bordo.Cod_Bordo.Substring(0, pos2)
            codNome1 = bordo.Cod_Bordo.Substring(pos2 + 1)
          Else
            cod = bordo.Cod_Bordo
            codNome1 = ""
          End If

          ' With a denominator, cod is padded to 5 characters and the denominator to 4. A
          ' denominator longer than 4 is replaced by D plus the next iLen6: iLen6 reaching 3 gives
          ' D3, padded to 00D3. A denominator of exactly 4 characters is kept unpadded.
          If codNome1 <> "" Then
            lung = cod.Length
            If cod.Length < 5 Then
              prefCod = StrDup(5 - cod.Length, "0")
            Else
              prefCod = ""
            End If
            If codNome1 <> "" Then
              If codNome1.Length < 4 Then
                codNome = StrDup(4 - codNome1.Length, "0")
              ElseIf codNome1.Length > 4 And codNome1 <> "" Then
                GeneralComune.iLen6 = GeneralComune.iLen6 + 1
                codNome1 = "D" & GeneralComune.iLen6
                codNome = StrDup(4 - codNome1.Length, "0")
              Else
                codNome = ""
              End If
            Else
              codNome1 = "0000"
              codNome = ""
            End If
            codMappa = Replace(cod, "S", "0")
            ' Example with a denominator: Cod_Bordo "S12/3" gives cod "S12", prefCod "00",
            ' codMappa "012", codNome "000" and codNome1 "3". So codZ is nomecorto & "S0001200030"
            ' & "0" & "0", which is 11 + 1 + 2 + 3 + 3 + 1 + 2 = 23 characters. codStradaF uses
            ' nomecorto without its last four characters, so it is 4 characters shorter.
            codZ = nomecorto & "S" & prefCod & codMappa & codNome & codNome1 & "00"
            codStradaF = nomecorto.Substring(0, nomecorto.Length - 4) & "S" & prefCod & codMappa & codNome & codNome1 & "00"
          Else
            ' Without a denominator, only leading "S" characters are stripped, and the number is
            ' padded to 9 digits. For example, "S12" becomes "12", which gives nomecorto & "S" &
            ' "0000000" & "12" & "00", 23 characters in total. A number longer than 9 characters
            ' makes StrDup throw, and the outer handler logs it.
            cod = cod.TrimStart("S"c)
            prefCod = StrDup(9 - cod.Length, "0")
            codZ = nomecorto & "S" & prefCod & cod & "00"
            codStradaF = nomecorto.Substring(0, nomecorto.Length - 4) & "S" & prefCod & cod & "00"
          End If
        End If
      End If

      'Controllo lunghezza nome fondiario
      If codZ.Length > 23 Then
        GeneralComune.iLen6 = GeneralComune.iLen6 + 1
        codZ = nomecorto & "SLNG" & GeneralComune.iLen6
        prefLng = StrDup(23 - codZ.Length, "0")
        codZ = nomecorto & "S" & prefLng & "LNG" & GeneralComune.iLen6
      End If

      'Aggiorna la tabella
      codiceMappa = Left(bordo.NomeFile, 11)
      recGeomS.AddNew()
      'Geometria
      recGeomS.GFields("Geometry1").Value = pol
      recGeomS.GFields("CODICEMAPPA").Value = codiceMappa
      recGeomS.GFields("IDMAPPA").Value = datiCXF.IDmappa
      recGeomS.GFields("CODSTRADAF").Value = codStradaF
      recGeomS.GFields("NOME").Value = bordo.Cod_Bordo
      ' The row ID is datiCXF.NomeFile without its last four characters plus Nstrada padded to six
      ' digits; Nstrada 42 appends 000042. The text rows below build the same ID.
      recGeomS.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000")
      idStrada = recGeomS.GFields("ID").Value
      'DATO codZ
      Try
        recGeomS.GFields("CODSTRADA").Value = codZ
        recGeomS.Update()
      Catch ex As Exception When Err.Number = -2147218482
        GeneralComune.i_codS = GeneralComune.i_codS + 1
        codZ = cambiacod(GeneralComune.i_codS, codZ)
        recGeomS.GFields("CODSTRADA").Value = codZ
        recGeomS.Update()
      Catch ex As Exception
        PrintLine(log, "Errore: nella strada " & ex.Message & " numero err: " & Err.Number)
      End Try

      rett_geom.numRecord = recGeomS.RecordCount
      ' ListDictionary.Add throws on an existing key. Each road table key is added once per call,
      ' and listRett is new for every element.
      listRett.Add("GC_STRADA", rett_geom)

      ' The attribute text tables always take the text at P_Esterno, txt and orPnt. Only the
      ' TutteTab tables below switch to the P_Interno copies for external text.
      If bordo.ScrivereText = True Then
        recTxtAtt.AddNew()
        recTxtAtt.GFields("Geometry1").Value = txt
        recTxtAtt.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
        recTxtAtt.GFields("DIMENSIONE").Value = bordo.D_Car
        recTxtAtt.GFields("IDMAPPA").Value = datiCXF.IDmappa
        recTxtAtt.GFields("VALORETESTO").Value = bordo.Cod_Bordo
        recTxtAtt.GFields("CODSTRADAF").Value = codStradaF
        recTxtAtt.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000")
        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          recTxtAtt.GFields("ESTERNOINTERNO").Value = "E"
        Else
          recTxtAtt.GFields("ESTERNOINTERNO").Value = "I"
        End If
        'MODIFICA DEL CODSTRADA
        Try
          ' Same single retry through cambiacod as the road row. i_codS is shared by all road
          ' tables, so every collision uses up one counter value.
          recTxtAtt.GFields("CODSTRADA").Value = codZ
          recTxtAtt.Update()
        Catch ex As Exception When Err.Number = -2147218482
          GeneralComune.i_codS = GeneralComune.i_codS + 1
          codZ = cambiacod(GeneralComune.i_codS, codZ)
          recTxtAtt.GFields("CODSTRADA").Value = codZ
          recTxtAtt.Update()
        Catch ex As Exception
          PrintLine(log, "Errore: nella strada " & ex.Message & "Err num " & Err.Number)
        End Try
        'MODIFICA DEL CODSTRADA
        rett_txt.numRecord = recTxtAtt.RecordCount
        listRett.Add("GCN_TESTOSTRADAAT", rett_txt)

        ' The oriented-point row adds ROTAZIONE from A_Car; its geometry is orPnt at P_Esterno.
        recTxtOrAtt.AddNew()
        recTxtOrAtt.GFields("Geometry1").Value = orPnt
        recTxtOrAtt.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
        recTxtOrAtt.GFields("DIMENSIONE").Value = bordo.D_Car
        recTxtOrAtt.GFields("IDMAPPA").Value = datiCXF.IDmappa
        recTxtOrAtt.GFields("VALORETESTO").Value = bordo.Cod_Bordo
        recTxtOrAtt.GFields("CODSTRADAF").Value = codStradaF
        recTxtOrAtt.GFields("ROTAZIONE").Value = bordo.A_Car
        recTxtOrAtt.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000")
        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          recTxtOrAtt.GFields("ESTERNOINTERNO").Value = "E"
        Else
          recTxtOrAtt.GFields("ESTERNOINTERNO").Value = "I"
        End If

        'MODIFICA DEL CODSTRADA
        Try
          recTxtOrAtt.GFields("CODSTRADA").Value = codZ
          recTxtOrAtt.Update()
        Catch ex As Exception When Err.Number = -2147218482
          GeneralComune.i_codS = GeneralComune.i_codS + 1
          codZ = cambiacod(GeneralComune.i_codS, codZ)
          recTxtOrAtt.GFields("CODSTRADA").Value = codZ
          recTxtOrAtt.Update()
        Catch ex As Exception
          PrintLine(log, "Errore: nella strada " & ex.Message & "Err num " & Err.Number)
        End Try
        'MODIFICA DEL CODSTRADA
        rett_txt.numRecord = recTxtOrAtt.RecordCount
        listRett.Add("GC_TESTOSTRADAAT", rett_txt)

        ' TutteTab adds the full text tables. For external text they store txt1 and orPnt1, the
        ' copies at P_Interno, and for internal text the same P_Esterno geometry as the attribute
        ' tables. Their handlers set ID, ESTERNOINTERNO and geometry again before the second
        ' Update.
        If GeneralComune.TutteTab = True Then
          recTxtS.AddNew()
          recTxtS.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recTxtS.GFields("DIMENSIONE").Value = bordo.D_Car
          recTxtS.GFields("IDMAPPA").Value = datiCXF.IDmappa
          recTxtS.GFields("VALORETESTO").Value = bordo.Cod_Bordo
          recTxtS.GFields("CODSTRADAF").Value = codStradaF
          Try
            recTxtS.GFields("CODSTRADA").Value = codZ
            recTxtS.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000")
            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recTxtS.GFields("ESTERNOINTERNO").Value = "E"
              recTxtS.GFields("Geometry1").Value = txt1
            Else
              recTxtS.GFields("ESTERNOINTERNO").Value = "I"
              recTxtS.GFields("Geometry1").Value = txt
            End If
            recTxtS.Update()
          Catch ex As Exception When Err.Number = -2147218482 Or Err.Number = -2147218443 ' MODIFICA PER CHIAVE DUPLICATA
            ' The handler checks two error numbers, both duplicate-key errors. The renumbering is
            ' done inline with the same digits-over-tail rule as cambiacod, and the row is then
            ' rewritten and updated once more.
            Dim lungCod As Integer
            GeneralComune.i_codS = GeneralComune.i_codS + 1
            If CStr(GeneralComune.i_codS).Length = 1 Then
              codZ = codZ.Substring(0, codZ.Length - 1) & CStr(GeneralComune.i_codS)
            Else
              lungCod = CStr(GeneralComune.i_codS).Length
              codZ = codZ.Substring(0, codZ.Length - lungCod) & CStr(GeneralComune.i_codS)
            End If
            recTxtS.GFields("CODSTRADA").Value = codZ
            recTxtS.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000")
            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recTxtS.GFields("ESTERNOINTERNO").Value = "E"
              recTxtS.GFields("Geometry1").Value = txt1
            Else
              recTxtS.GFields("ESTERNOINTERNO").Value = "I"
              recTxtS.GFields("Geometry1").Value = txt
            End If
            recTxtS.Update()
          Catch ex As Exception
            PrintLine(log, "Errore: nella strada " & ex.Message & " err num " & Err.Number)
          End Try
          rett_txt.numRecord = recTxtS.RecordCount
          listRett.Add("GCN_TESTOSTRADA", rett_txt)

          'Orientamento di testo
          recTxtOrS.AddNew()

          recTxtOrS.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recTxtOrS.GFields("DIMENSIONE").Value = bordo.D_Car
          recTxtOrS.GFields("ROTAZIONE").Value = bordo.A_Car
          recTxtOrS.GFields("IDMAPPA").Value = datiCXF.IDmappa
          recTxtOrS.GFields("VALORETESTO").Value = bordo.Cod_Bordo
          recTxtOrS.GFields("CODSTRADAF").Value = codStradaF

          Try
            recTxtOrS.GFields("CODSTRADA").Value = codZ
            recTxtOrS.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000")
            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recTxtOrS.GFields("ESTERNOINTERNO").Value = "E"
              recTxtOrS.GFields("Geometry1").Value = orPnt1
            Else
              recTxtOrS.GFields("ESTERNOINTERNO").Value = "I"
              recTxtOrS.GFields("Geometry1").Value = orPnt
            End If
            recTxtOrS.Update()
          Catch ex As Exception When Err.Number = -2147218482 Or Err.Number = -2147218443
            Dim lungCod As Integer
            GeneralComune.i_codS = GeneralComune.i_codS + 1
            If CStr(GeneralComune.i_codS).Length = 1 Then
              codZ = codZ.Substring(0, codZ.Length - 1) & CStr(GeneralComune.i_codS)
            Else
              lungCod = CStr(GeneralComune.i_codS).Length
              codZ = codZ.Substring(0, codZ.Length - lungCod) & CStr(GeneralComune.i_codS)
            End If
            recTxtOrS.GFields("CODSTRADA").Value = codZ
            recTxtOrS.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nstrada, "000000")
            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recTxtOrS.GFields("ESTERNOINTERNO").Value = "E"
              recTxtOrS.GFields("Geometry1").Value = orPnt1
            Else
              recTxtOrS.GFields("ESTERNOINTERNO").Value = "I"
              recTxtOrS.GFields("Geometry1").Value = orPnt
            End If
            recTxtOrS.Update()
          Catch ex As Exception
            PrintLine(log, "Errore: nella strada " & ex.Message & " err num " & Err.Number)
          End Try
          rett_txt.numRecord = recTxtOrS.RecordCount
          listRett.Add("GC_TESTOSTRADA", rett_txt)

        End If '--- IF GeneralComune.TutteTab 

        ' The leader line is written only for external text. Nlineacollstrada is raised before
        ' use, so a counter starting at 0 gives an ID ending in 000001. This handler renumbers
        ' CODSTRADA but keeps the ID already set.
        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          datiCXF.Nlineacollstrada = datiCXF.Nlineacollstrada + 1

          'Geometria
          recLineaColl.AddNew()
          recLineaColl.GFields("Geometry1").Value = lin
          recLineaColl.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recLineaColl.GFields("CODSTRADAF").Value = codStradaF

          Try
            recLineaColl.GFields("CODSTRADA").Value = codZ
            recLineaColl.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nlineacollstrada, "000000")
            recLineaColl.Update()
          Catch ex As Exception When Err.Number = -2147218482
            Dim lungCod As Integer
            GeneralComune.i_codS = GeneralComune.i_codS + 1
            If CStr(GeneralComune.i_codS).Length = 1 Then
              codZ = codZ.Substring(0, codZ.Length - 1) & CStr(GeneralComune.i_codS)
            Else
              lungCod = CStr(GeneralComune.i_codS).Length
              codZ = codZ.Substring(0, codZ.Length - lungCod) & CStr(GeneralComune.i_codS)
            End If
            recLineaColl.GFields("CODSTRADA").Value = codZ
            recLineaColl.Update()
          Catch ex As Exception
            PrintLine(log, "Errore: nella strada " & ex.Message & " err num " & Err.Number)
          End Try

          rett_lin.numRecord = recLineaColl.RecordCount
          listRett.Add("GC_LINEACOLLSTRADA", rett_lin)
        End If '--- IF (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False
      End If '--- If bordo.ScrivereText = True

    Catch ex As Exception
      logger.Error("Errore nella scrittura dell'elemento Bordo Strada " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " (funzione ArchiviaStrada): " + ex.Message & "; " & ex.StackTrace)
      PrintLine(log, "Errore: nella scrittura dell'elemento Bordo Strada " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " " & ex.Message)

    Finally
      ' Unlike the other writers, road cleanup also clears orPnt and orPnt1. The COM polygons are
      ' released whether or not the writes succeeded.
      pol = Nothing
      lin = Nothing
      txt = Nothing
      txt1 = Nothing
      orPnt = Nothing
      orPnt1 = Nothing
      codZ = Nothing
      nomecorto = Nothing
      pref = Nothing
      pos1 = 0
      pos2 = 0
      cod = Nothing
      codNome1 = Nothing
      lung = 0
      codMappa = Nothing
      rett_geom = Nothing
      rett_txt = Nothing
      rett_lin = Nothing
      recGeomS = Nothing
      recTxtS = Nothing
      recLineaColl = Nothing
      recTxtAtt = Nothing
      recTxtOrS = Nothing
      recTxtOrAtt = Nothing

      If BordoGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoGeom)
        BordoGeom = Nothing
      End If

      If BordoConIsoleGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoConIsoleGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoConIsoleGeom)
        BordoConIsoleGeom = Nothing
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Writes a water element in the same way ArchiviaStrada writes a road, using prefix A, counter
  ''' Nacqua, retry counter i_codA and the CODACQUA and CODACQUAF columns. Renumbering after a
  ''' collision is written inline with the same digits-over-tail rule as cambiacod, and every
  ''' handler here matches only the single error number.
  ''' </summary>
  Private Sub ArchiviaAcqua(ByVal bordo As objects.Caratt_bordo)

    'Variabili contenuto
    Dim codZ As String, codAcquaF As String
    Dim nomecorto As String = ""
    Dim pos1 As Integer, pos2 As Integer
    Dim pref As String = ""
    Dim cod As String = ""
    Dim codNome1 As String = ""
    Dim prefLng As String = ""
    Dim codMappa As String = ""
    Dim codiceMappa As String = ""
    Dim idAcqua As String = ""
    Dim codAlung As String = ""
    Dim codAnome As String = ""

    'Variabili archiviazione
    Dim recGeomA As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GC_ACQUA").RecSet
    Dim recLineaColl As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GC_LINEACOLLACQUA").RecSet
    Dim recTxtOrA As Intergraph.GeoMedia.PClient.GRecordset
    Dim recTxtA As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOACQUA").RecSet
    Dim recTxtAtt As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOACQUAAT").RecSet
    Dim recTxtOrAtt As Intergraph.GeoMedia.PClient.GRecordset
    recTxtOrA = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOACQUA").RecSet
    recTxtOrAtt = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOACQUAAT").RecSet

    Try
      'Variabili contenuto
      nomecorto = Left(bordo.NomeFile, 11)

      ' Example: Nacqua = 3 gives nomecorto & "A00003000000", 23 characters.
      If datiCXF.Fondiario = False Then
        pref = StrDup(5 - CStr(datiCXF.Nacqua).Length, "0")
        codZ = nomecorto & "A" & pref & CStr(datiCXF.Nacqua) & "000000"
        codAcquaF = Nothing
      Else
        ' Fondiario elements named exactly ACQUA still get the sequential code from Nacqua. Any
        ' other name is parsed like a road number, with A in place of S.
        If bordo.Cod_Bordo = "ACQUA" Then
          pref = StrDup(5 - CStr(datiCXF.Nacqua).Length, "0")
          codZ = nomecorto & "A" & pref & CStr(datiCXF.Nacqua) & "000000"
          codAcquaF = Nothing
        Else ' ACQUA IN SERVIZIO 
          ' Split at the first slash, or the first backslash if there is none. A backslash is
          ' reported in the text log with the file name and code, and in log4net when Info is
          ' enabled.
          pos1 = bordo.Cod_Bordo.IndexOf("/")
          pos2 = bordo.Cod_Bordo.IndexOf("\")
          If pos1 <> -1 Then
            cod = bordo.Cod_Bordo.Substring(0, pos1)
            codNome1 = bordo.Cod_Bordo.Substring(pos1 + 1)
          ElseIf pos2 <> -1 Then
            PrintLine(log, "Attenzione: " & datiCXF.NomeFile & " Denominatore indicato con \ : " & bordo.Cod_Bordo)

            If logger.IsInfoEnabled Then
              logger.Info("Denominatore indicato con \ nell'acqua di " & datiCXF.NomeFile)
            End If
            cod = bordo.Cod_Bordo.Substring(0, pos2)
            codNome1 = bordo.Cod_Bordo.Substring(pos2 + 1)
          Else
            cod = bordo.Cod_Bordo
            codNome1 = ""
          End If

          If codNome1 <> "" Then
            ' Example: A7/12 gives cod A7 padded with 000, codMappa 07 (every A becomes 0),
            ' codAnome 00 and codNome1 12. codZ is then nomecorto followed by A00007001200, 23
            ' characters. A denominator longer than 4 is kept, which pushes codZ past 23 so the
            ' cap below replaces it.
            If cod.Length <= 5 Then
              codAlung = StrDup(5 - cod.Length, "0")
            Else
              codAlung = ""
            End If
            If codNome1 <> "" Then
              If codNome1.Length < 4 Then
                codAnome = StrDup(4 - codNome1.Length, "0")
              Else
                codAnome = ""
              End If
            Else
              codNome1 = "0000"
            End If
            codMappa = Replace(cod, "A", "0")
            codZ = nomecorto & "A" & codAlung & codMappa & codAnome & codNome1 & "00"
            codAcquaF = nomecorto.Substring(0, nomecorto.Length - 4) & "A" & codAlung & codMappa & codAnome & codNome1 & "00"
          Else
            ' Without a denominator, leading A characters are stripped and the number is padded to
            ' 9 digits, so A7 gives nomecorto followed by A00000000700, 23 characters. A number
            ' longer than 9 characters makes StrDup throw, and the outer handler logs it.
            cod = cod.TrimStart("A"c)
            codAlung = StrDup(9 - cod.Length, "0")
            codZ = nomecorto & "A" & codAlung & cod & "00"
            codAcquaF = nomecorto.Substring(0, nomecorto.Length - 4) & "A" & codAlung & cod & "00"
          End If
        End If
      End If

      'Controllo lunghezza nome acqua
      If codZ.Length > 23 Then
        ' Same 23-character cap as the road code, using ALNG. iLen6 reaching 12 gives nomecorto
        ' followed by A, six zeros and LNG12, 23 characters in total.
        GeneralComune.iLen6 = GeneralComune.iLen6 + 1
        codZ = nomecorto & "ALNG" & GeneralComune.iLen6
        prefLng = StrDup(23 - codZ.Length, "0")
        codZ = nomecorto & "A" & prefLng & "LNG" & GeneralComune.iLen6
      End If

      'Archiviazione
      codiceMappa = Left(datiCXF.NomeFile, 11)
      recGeomA.AddNew()
      'Geometria
      recGeomA.GFields("Geometry1").Value = pol
      'Altre colonne della tabella
      recGeomA.GFields("CODICEMAPPA").Value = codiceMappa
      recGeomA.GFields("IDMAPPA").Value = datiCXF.IDmappa
      recGeomA.GFields("NOME").Value = bordo.Cod_Bordo
      recGeomA.GFields("CODACQUAF").Value = codAcquaF
      'MODIFICATO IL 03/01/2006 LA CHIAVE È MERGE VALORE DI CODACQUA CON UNA STRINGA DI 6 CARATTERI CHE IN GENERALE è 000000, MA NEL CASO DI UPLOAD POTREBBE ESSERE 005046
      Try
        ' CODACQUA and ID are set inside the Try. On error -2147218482, i_codA is raised and its
        ' digits overwrite the tail of codZ, so i_codA 3 turns a tail of 000000 into 000003, and
        ' one more Update follows. Every later row of this element gets the renumbered codZ.
        recGeomA.GFields("CODACQUA").Value = codZ
        recGeomA.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000")
        idAcqua = recGeomA.GFields("ID").Value
        recGeomA.Update()
      Catch ex As Exception When Err.Number = -2147218482
        Dim lung As Integer
        GeneralComune.i_codA = GeneralComune.i_codA + 1
        If CStr(GeneralComune.i_codA).Length = 1 Then
          codZ = codZ.Substring(0, codZ.Length - 1) & CStr(GeneralComune.i_codA)
        Else
          lung = CStr(GeneralComune.i_codA).Length
          codZ = codZ.Substring(0, codZ.Length - lung) & CStr(GeneralComune.i_codA)
        End If
        recGeomA.GFields("CODACQUA").Value = codZ
        recGeomA.Update()
      Catch ex As Exception
        PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
      End Try
      rett_geom.numRecord = recGeomA.RecordCount
      listRett.Add("GC_ACQUA", rett_geom)

      If bordo.ScrivereText = True Then
        ' Text rows follow the road writer: the attribute tables use P_Esterno geometry, and the
        ' full tables use the P_Interno copies for external text. Each row has its own single
        ' retry on i_codA.
        recTxtAtt.AddNew()
        'Geometria
        recTxtAtt.GFields("Geometry1").Value = txt
        'Altre colonne della tabella
        recTxtAtt.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
        recTxtAtt.GFields("DIMENSIONE").Value = bordo.D_Car
        recTxtAtt.GFields("IDMAPPA").Value = datiCXF.IDmappa
        recTxtAtt.GFields("VALORETESTO").Value = bordo.Cod_Bordo
        recTxtAtt.GFields("CODACQUAF").Value = codAcquaF
        Try
          recTxtAtt.GFields("CODACQUA").Value = codZ
          recTxtAtt.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000")
          If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
            recTxtAtt.GFields("ESTERNOINTERNO").Value = "E"
          Else
            recTxtAtt.GFields("ESTERNOINTERNO").Value = "I"
          End If
          recTxtAtt.Update()
        Catch ex As Exception When Err.Number = -2147218482
          Dim lung As Integer
          GeneralComune.i_codA = GeneralComune.i_codA + 1
          If CStr(GeneralComune.i_codA).Length = 1 Then
            codZ = codZ.Substring(0, codZ.Length - 1) & CStr(GeneralComune.i_codA)
          Else
            lung = CStr(GeneralComune.i_codA).Length
            codZ = codZ.Substring(0, codZ.Length - lung) & CStr(GeneralComune.i_codA)
          End If
          recTxtAtt.GFields("CODACQUA").Value = codZ
          recTxtAtt.Update()
        Catch ex As Exception
          PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
        End Try
        rett_txt.numRecord = recTxtAtt.RecordCount
        listRett.Add("GCN_TESTOACQUAAT", rett_txt)

        recTxtOrAtt.AddNew()
        'Geometria
        recTxtOrAtt.GFields("Geometry1").Value = orPnt
        'Altre colonne della tabella
        recTxtOrAtt.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
        recTxtOrAtt.GFields("DIMENSIONE").Value = bordo.D_Car
        recTxtOrAtt.GFields("ROTAZIONE").Value = bordo.A_Car
        recTxtOrAtt.GFields("IDMAPPA").Value = datiCXF.IDmappa
        recTxtOrAtt.GFields("VALORETESTO").Value = bordo.Cod_Bordo
        recTxtOrAtt.GFields("CODACQUAF").Value = codAcquaF
        Try
          recTxtOrAtt.GFields("CODACQUA").Value = codZ
          recTxtOrAtt.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000")
          If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
            recTxtOrAtt.GFields("ESTERNOINTERNO").Value = "E"
          Else
            recTxtOrAtt.GFields("ESTERNOINTERNO").Value = "I"
          End If
          recTxtOrAtt.Update()
        Catch ex As Exception When Err.Number = -2147218482
          Dim lung As Integer
          GeneralComune.i_codA = GeneralComune.i_codA + 1
          If CStr(GeneralComune.i_codA).Length = 1 Then
            codZ = codZ.Substring(0, codZ.Length - 1) & CStr(GeneralComune.i_codA)
          Else
            lung = CStr(GeneralComune.i_codA).Length
            codZ = codZ.Substring(0, codZ.Length - lung) & CStr(GeneralComune.i_codA)
          End If
          recTxtOrAtt.GFields("CODACQUA").Value = codZ
          recTxtOrAtt.Update()
        Catch ex As Exception
          PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
        End Try

        rett_txt.numRecord = recTxtOrAtt.RecordCount
        listRett.Add("GC_TESTOACQUAAT", rett_txt)

        If GeneralComune.TutteTab = True Then
          recTxtA.AddNew()
          recTxtA.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recTxtA.GFields("DIMENSIONE").Value = bordo.D_Car
          recTxtA.GFields("IDMAPPA").Value = datiCXF.IDmappa
          recTxtA.GFields("VALORETESTO").Value = bordo.Cod_Bordo
          recTxtA.GFields("CODACQUAF").Value = codAcquaF
          Try
            recTxtA.GFields("CODACQUA").Value = codZ
            recTxtA.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000")
            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recTxtA.GFields("ESTERNOINTERNO").Value = "E"
              recTxtA.GFields("Geometry1").Value = txt1
            Else
              recTxtA.GFields("ESTERNOINTERNO").Value = "I"
              recTxtA.GFields("Geometry1").Value = txt
            End If
            recTxtA.Update()
          Catch ex As Exception When Err.Number = -2147218482
            Dim lung As Integer
            GeneralComune.i_codA = GeneralComune.i_codA + 1
            If CStr(GeneralComune.i_codA).Length = 1 Then
              codZ = codZ.Substring(0, codZ.Length - 1) & CStr(GeneralComune.i_codA)
            Else
              lung = CStr(GeneralComune.i_codA).Length
              codZ = codZ.Substring(0, codZ.Length - lung) & CStr(GeneralComune.i_codA)
            End If
            recTxtA.GFields("CODACQUA").Value = codZ
            recTxtA.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000")
            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recTxtA.GFields("ESTERNOINTERNO").Value = "E"
              recTxtA.GFields("Geometry1").Value = txt1
            Else
              recTxtA.GFields("ESTERNOINTERNO").Value = "I"
              recTxtA.GFields("Geometry1").Value = txt
            End If
            recTxtA.Update()
          Catch ex As Exception
            PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
          End Try
          rett_txt.numRecord = recTxtA.RecordCount
          listRett.Add("GCN_TESTOACQUA", rett_txt)

          recTxtOrA.AddNew()
          'Altre colonne della tabella
          recTxtOrA.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recTxtOrA.GFields("DIMENSIONE").Value = bordo.D_Car
          recTxtOrA.GFields("ROTAZIONE").Value = bordo.A_Car
          recTxtOrA.GFields("IDMAPPA").Value = datiCXF.IDmappa
          recTxtOrA.GFields("VALORETESTO").Value = bordo.Cod_Bordo
          recTxtOrA.GFields("CODACQUAF").Value = codAcquaF
          Try
            recTxtOrA.GFields("CODACQUA").Value = codZ
            recTxtOrA.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000")
            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recTxtOrA.GFields("ESTERNOINTERNO").Value = "E"
              recTxtOrA.GFields("Geometry1").Value = orPnt1
            Else
              recTxtOrA.GFields("ESTERNOINTERNO").Value = "I"
              recTxtOrA.GFields("Geometry1").Value = orPnt
            End If
            recTxtOrA.Update()
          Catch ex As Exception When Err.Number = -2147218482
            Dim lung As Integer
            GeneralComune.i_codA = GeneralComune.i_codA + 1
            If CStr(GeneralComune.i_codA).Length = 1 Then
              codZ = codZ.Substring(0, codZ.Length - 1) & CStr(GeneralComune.i_codA)
            Else
              lung = CStr(GeneralComune.i_codA).Length
              codZ = codZ.Substring(0, codZ.Length - lung) & CStr(GeneralComune.i_codA)
            End If
            recTxtOrA.GFields("CODACQUA").Value = codZ
            recTxtOrA.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nacqua, "000000")
            If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
              recTxtOrA.GFields("ESTERNOINTERNO").Value = "E"
              recTxtOrA.GFields("Geometry1").Value = orPnt1
            Else
              recTxtOrA.GFields("ESTERNOINTERNO").Value = "I"
              recTxtOrA.GFields("Geometry1").Value = orPnt
            End If
            recTxtOrA.Update()
          Catch ex As Exception
            PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
          End Try
          rett_txt.numRecord = recTxtOrA.RecordCount
          listRett.Add("GC_TESTOACQUA", rett_txt)
        End If 'GeneralComune.TutteTab = True

        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          ' nlineacollacqua is raised before use, so a counter starting at 0 gives an ID ending in
          ' 000001. The line row takes CODACQUA from codZ as it stands after any renumbering.
          datiCXF.nlineacollacqua = datiCXF.nlineacollacqua + 1

          'Geometria
          recLineaColl.AddNew()
          recLineaColl.GFields("Geometry1").Value = lin
          recLineaColl.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recLineaColl.GFields("CODACQUAF").Value = codAcquaF
          Try
            recLineaColl.GFields("CODACQUA").Value = codZ
            recLineaColl.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.nlineacollacqua, "000000")
            recLineaColl.Update()
          Catch ex As Exception When Err.Number = -2147218482
            Dim lung As Integer
            GeneralComune.i_codA = GeneralComune.i_codA + 1
            If CStr(GeneralComune.i_codA).Length = 1 Then
              codZ = codZ.Substring(0, codZ.Length - 1) & CStr(GeneralComune.i_codA)
            Else
              lung = CStr(GeneralComune.i_codA).Length
              codZ = codZ.Substring(0, codZ.Length - lung) & CStr(GeneralComune.i_codA)
            End If
            recLineaColl.GFields("CODACQUA").Value = codZ
            recLineaColl.Update()
          Catch ex As Exception
            PrintLine(log, "Errore: acqua " & ex.Message & Err.Number)
          End Try

          rett_lin.numRecord = recLineaColl.RecordCount
          listRett.Add("GC_LINEACOLLACQUA", rett_lin)
        End If
      End If 'bordo.ScrivereText

    Catch ex As Exception
      logger.Error("Errore nella scrittura dell'elemento Bordo Acqua " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " (funzione ArchiviaAcqua): " + ex.Message & "; " & ex.StackTrace)
      PrintLine(log, "Errore: nella scrittura dell'elemento Bordo Acqua " & bordo.Cod_Bordo & " del file: " & datiCXF.NomeFile & ex.Message)
    Finally
      ' Finally clears pol, lin, txt and txt1 and releases the COM polygons, whatever happened
      ' above.
      pol = Nothing
      lin = Nothing
      txt = Nothing
      txt1 = Nothing
      codZ = Nothing
      nomecorto = Nothing
      pref = Nothing
      pos1 = 0
      pos2 = 0
      cod = Nothing
      codNome1 = Nothing
      prefLng = Nothing
      codMappa = Nothing
      codiceMappa = Nothing
      idAcqua = Nothing

      rett_geom = Nothing
      rett_txt = Nothing
      rett_lin = Nothing
      recGeomA = Nothing
      recTxtA = Nothing
      recLineaColl = Nothing
      recTxtAtt = Nothing
      recTxtOrA = Nothing
      recTxtOrAtt = Nothing

      If BordoGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoGeom)
        BordoGeom = Nothing
      End If

      If BordoConIsoleGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoConIsoleGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoConIsoleGeom)
        BordoConIsoleGeom = Nothing
      End If

    End Try
  End Sub

  ''' <summary>
  ''' Writes a building element. It derives a CODPARTICELLA key from the file name and the element
  ''' code, stores the polygon in GC_EDIFICIO with sheet and mappale labels, then adds text rows and
  ''' a leader line that link back through IDEDIFICIO. Text geometry goes to a column named Offset,
  ''' and no update here is retried.
  ''' </summary>
  Private Sub ArchiviaEdificio(ByVal bordo As objects.Caratt_bordo)

    'Variabili archiviazione
    Dim recGeomE As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GC_EDIFICIO").RecSet
    Dim recLineaColl As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GC_LINEACOLLEDIFICIO").RecSet
    Dim recTxtE As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOEDIFICIO").RecSet
    Dim recTxtAtt As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOEDIFICIOAT").RecSet
    Dim recTxtOrE As Intergraph.GeoMedia.PClient.GRecordset
    Dim recTxtOrAtt As Intergraph.GeoMedia.PClient.GRecordset
    recTxtOrAtt = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOEDIFICIOAT").RecSet
    recTxtOrE = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOEDIFICIO").RecSet

    'Variabili contenuto
    Dim nomecorto As String, allegatoSV As String, codComune As String, codPart As String, codPartF As String, codNa As String
    Dim foglio As Integer, pos1 As Integer, pos2 As Integer
    Dim mappaleE As String, cod As String, codNb As String, pref As String, codAlung As String, contatoreFab As String
    Dim nomeSez As String
    Dim contatoreEdif As String

    Try
      Dim idEdificio As String
      Dim suffisso As String

      ' File-name positions: 0-3 comune, 4 section, 6-8 sheet (read into an Integer, so 012
      ' becomes 12) and 9-10 allegato. A name shorter than 11 characters makes Substring throw
      ' before any row is added.
      nomecorto = Left(datiCXF.NomeFile, 11)
      ' mappaleE is the element code without its last character. An empty code passes -1 to Left,
      ' which throws, and the handler logs it.
      mappaleE = Left(bordo.Cod_Bordo, Len(bordo.Cod_Bordo) - 1)
      allegatoSV = datiCXF.NomeFile.Substring(9, 2)
      codComune = datiCXF.NomeFile.Substring(0, 4)
      foglio = datiCXF.NomeFile.Substring(6, 3)
      nomeSez = datiCXF.NomeFile.Substring(4, 1)
      '***************************** TOKEN EDIFICIO
      pos1 = mappaleE.IndexOf("/")
      pos2 = mappaleE.IndexOf("\")
      If pos1 <> -1 Then
        cod = mappaleE.Substring(0, pos1)
        codNa = mappaleE.Substring(pos1 + 1)
      ElseIf pos2 <> -1 Then
        PrintLine(log, "Attenzione: " & datiCXF.NomeFile & " Denominatore indicato con \ : " & bordo.Cod_Bordo)
        If logger.IsInfoEnabled Then
          logger.Info("Denominatore indicato con \ nell'edificio " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
        End If
        cod = mappaleE.Substring(0, pos2)
        codNa = mappaleE.Substring(pos2 + 1)
      Else
        codNa = ""
        cod = mappaleE
      End If

      suffisso = mappaleE.Substring(mappaleE.Length - 1)

      If (Asc(suffisso) <= 48 And Asc(suffisso) >= 57) = True Then
        contatoreEdif = suffisso
      Else
        contatoreEdif = ""
      End If
      '***************************** TOKEN EDIFICIO
      If cod.Length = 5 And cod.IndexOf(".") = -1 And (InStr(bordo.Cod_Bordo, "NLL") = 0) Then
        ' A 5-character number without a dot is accepted but logged, unless the code contains NLL.
        ' Longer numbers are replaced just below.
        PrintLine(log, "Attenzione: Edificio con 5 caratteri " & cod & " in: " & nomecorto)
        If logger.IsInfoEnabled Then
          logger.Info("Edificio con 5 caratteri " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
        End If
      End If
      ' Numbers longer than 5 characters become LNG plus the next iLen6, and mappaleE follows, so
      ' the labels show the substitute too. iLen6 4 gives LNG4, padded to 0LNG4 in the key.
      If cod.Length > 5 Then
        PrintLine(log, "Attenzione: Edificio con più di 5 caratteri " & cod & " in: " & nomecorto)
        If logger.IsInfoEnabled Then
          logger.Info("Edificio con più di 5 caratteri " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
        End If
        GeneralComune.iLen6 = GeneralComune.iLen6 + 1
        cod = "LNG" & GeneralComune.iLen6
        mappaleE = "LNG" & GeneralComune.iLen6
      End If
      If cod.Length < 5 Then
        pref = StrDup(5 - cod.Length, "0")
      Else
        pref = ""
      End If
      ' Denominators are padded to 4 characters, and an empty one becomes 0000. A denominator
      ' longer than 4 is replaced by D and the next iLen6; one of exactly 4 characters is kept as
      ' it is.
      If codNa <> "" Then
        If codNa.Length < 4 And codNa <> "" Then
          codNb = StrDup(4 - codNa.Length, "0")
        ElseIf codNa.Length > 4 And codNa <> "" Then
          GeneralComune.iLen6 = GeneralComune.iLen6 + 1
          codNa = "D" & GeneralComune.iLen6
          codNb = StrDup(4 - codNa.Length, "0")
        Else
          codNb = ""
        End If
      Else
        codNb = "0000"
      End If

      If contatoreEdif <> "" Then
        If contatoreEdif.Length < 4 And contatoreEdif <> "" Then
          contatoreFab = StrDup(4 - contatoreEdif.Length, "0")
        Else
          contatoreFab = ""
        End If
      Else
        contatoreFab = "0000"
      End If

      ' With no denominator, codPart is 9 + 5 + 4 + 4 = 22 characters. For example, cod "123"
      ' gives Left(nomecorto, 9) & "00123" & "0000" & "0000". A denominator "5" takes the place of
      ' one padding zero: "000" & "5".
      codPart = Left(nomecorto, 9) & pref & cod & codNb & codNa & contatoreFab & contatoreEdif

      ' codPartF drops characters 5 to 8 of the key, the end of the 9-character file prefix, so a
      ' 22-character key gives an 18-character fondiario key. Non-fondiario data stores Nothing.
      If datiCXF.Fondiario = True Then
        codPartF = codPart.Substring(0, 5) & codPart.Substring(9)
      Else
        codPartF = Nothing
      End If

      ' Caps the building key at 22 characters. For example, with iLen6 = 8, Left(nomecorto, 9) &
      ' "LNG8" is 13 characters, so nine zeros are inserted and the key becomes 9 + 9 + 4 = 22
      ' characters.
      If codPart.Length > 22 Then
        GeneralComune.iLen6 = GeneralComune.iLen6 + 1
        codPart = Left(nomecorto, 9) & "LNG" & GeneralComune.iLen6

        codAlung = StrDup(22 - codPart.Length, "0")

        codPart = Left(nomecorto, 9) & codAlung & "LNG" & GeneralComune.iLen6
      End If

      recGeomE.AddNew()

      recGeomE.GFields("Geometry1").Value = pol
      recGeomE.GFields("ALLEGATOSVILUPPO").Value = allegatoSV
      recGeomE.GFields("CODPARTICELLA").Value = codPart
      recGeomE.GFields("CODPARTICELLAF").Value = codPartF
      recGeomE.GFields("COMUNE").Value = codComune
      recGeomE.GFields("FOGLIO").Value = foglio
      recGeomE.GFields("IDMAPPA").Value = datiCXF.IDmappa
      recGeomE.GFields("NOME").Value = Left(bordo.Cod_Bordo, Len(bordo.Cod_Bordo) - 1)
      recGeomE.GFields("SEZIONECENSUARIA").Value = nomeSez
      'Correzione effettuata il 29/6/2005
      If GeneralComune.Censuario = False Then
        ' With foglio 12 and mappale 123, the non-censuario label is 12-123, or B_12-123 for
        ' section B. The censuario label puts the comune code first: XXXX_12-123, or XXXXB_12-123
        ' for section B.
        If nomeSez = "_" Then
          recGeomE.GFields("FOGLIO_MAPPALE").Value = foglio & "-" & mappaleE
        Else
          recGeomE.GFields("FOGLIO_MAPPALE").Value = nomeSez & "_" & foglio & "-" & mappaleE
        End If
      Else
        If nomeSez = "_" Then
          recGeomE.GFields("FOGLIO_MAPPALE").Value = codComune & "_" & foglio & "-" & mappaleE
        Else
          recGeomE.GFields("FOGLIO_MAPPALE").Value = codComune & nomeSez & "_" & foglio & "-" & mappaleE
        End If
      End If

      'Correzione effettuata il 01/02/2007
      If datiCXF.Fondiario = False Then
        ' Mappale and MappaleAlice always get the same value. Non-fondiario data uses the
        ' sheet-mappale form above; fondiario data uses the mappale alone, prefixed with B_ for
        ' section B.
        If nomeSez = "_" Then
          recGeomE.GFields("Mappale").Value = foglio & "-" & mappaleE
          recGeomE.GFields("MappaleAlice").Value = foglio & "-" & mappaleE
        Else
          recGeomE.GFields("Mappale").Value = nomeSez & "_" & foglio & "-" & mappaleE
          recGeomE.GFields("MappaleAlice").Value = nomeSez & "_" & foglio & "-" & mappaleE
        End If
      Else
        If nomeSez = "_" Then
          recGeomE.GFields("Mappale").Value = mappaleE
          recGeomE.GFields("MappaleAlice").Value = mappaleE
        Else
          recGeomE.GFields("Mappale").Value = nomeSez & "_" & mappaleE
          recGeomE.GFields("MappaleAlice").Value = nomeSez & "_" & mappaleE
        End If
      End If

      recGeomE.GFields("CODICEMAPPA").Value = nomecorto
      'MODIFICA DEL 24/02/2012
      recGeomE.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000")
      idEdificio = recGeomE.GFields("ID").Value
      ' A failed Update here jumps to the outer Catch, so no text or line rows are written for
      ' this building.
      recGeomE.Update()
      rett_geom.numRecord = recGeomE.RecordCount
      listRett.Add("GC_EDIFICIO", rett_geom)

      If bordo.ScrivereText = True Then
        ' The attribute text row stores txt in Offset. Under TutteTab, the full text row stores
        ' txt1 for external text and txt otherwise.
        recTxtAtt.AddNew()
        recTxtAtt.GFields("Offset").Value = txt
        recTxtAtt.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
        recTxtAtt.GFields("DIMENSIONE").Value = bordo.D_Car
        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          recTxtAtt.GFields("ESTERNOINTERNO").Value = "E"
        Else
          recTxtAtt.GFields("ESTERNOINTERNO").Value = "I"
        End If
        recTxtAtt.GFields("IDMAPPA").Value = datiCXF.IDmappa
        recTxtAtt.GFields("VALORETESTO").Value = bordo.Cod_Bordo
        recTxtAtt.GFields("CODPARTICELLA").Value = codPart
        recTxtAtt.GFields("CODPARTICELLAF").Value = codPartF
        recTxtAtt.GFields("IDEDIFICIO").Value = idEdificio
        recTxtAtt.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000")
        recTxtAtt.Update()
        rett_txt.numRecord = recTxtAtt.RecordCount
        listRett.Add("GCN_TESTOEDIFICIOAT", rett_txt)

        recTxtOrAtt.AddNew()
        recTxtOrAtt.GFields("Offset").Value = orPnt
        recTxtOrAtt.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
        recTxtOrAtt.GFields("DIMENSIONE").Value = bordo.D_Car
        recTxtOrAtt.GFields("ROTAZIONE").Value = bordo.A_Car
        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          recTxtOrAtt.GFields("ESTERNOINTERNO").Value = "E"
        Else
          recTxtOrAtt.GFields("ESTERNOINTERNO").Value = "I"
        End If
        recTxtOrAtt.GFields("IDMAPPA").Value = datiCXF.IDmappa
        recTxtOrAtt.GFields("VALORETESTO").Value = bordo.Cod_Bordo
        recTxtOrAtt.GFields("CODPARTICELLA").Value = codPart
        recTxtOrAtt.GFields("CODPARTICELLAF").Value = codPartF
        recTxtOrAtt.GFields("IDEDIFICIO").Value = idEdificio
        recTxtOrAtt.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000")
        recTxtOrAtt.Update()
        rett_txt.numRecord = recTxtOrAtt.RecordCount
        listRett.Add("GC_TESTOEDIFICIOAT", rett_txt)


        'aggiunto il 11/02/2010
        If GeneralComune.TutteTab = True Then
          recTxtE.AddNew()
          recTxtE.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recTxtE.GFields("DIMENSIONE").Value = bordo.D_Car
          If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
            recTxtE.GFields("ESTERNOINTERNO").Value = "E"
            recTxtE.GFields("Offset").Value = txt1
          Else
            recTxtE.GFields("ESTERNOINTERNO").Value = "I"
            recTxtE.GFields("Offset").Value = txt
          End If
          recTxtE.GFields("IDmappa").Value = datiCXF.IDmappa
          recTxtE.GFields("VALORETESTO").Value = bordo.Cod_Bordo
          recTxtE.GFields("CODPARTICELLA").Value = codPart
          recTxtE.GFields("CODPARTICELLAF").Value = codPartF
          recTxtE.GFields("IDEDIFICIO").Value = idEdificio
          recTxtE.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000")
          recTxtE.Update()
          rett_txt.numRecord = recTxtE.RecordCount
          listRett.Add("GCN_TESTOEDIFICIO", rett_txt)

          recTxtOrE.AddNew()
          recTxtOrE.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recTxtOrE.GFields("DIMENSIONE").Value = bordo.D_Car
          recTxtOrE.GFields("ROTAZIONE").Value = bordo.A_Car
          If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
            recTxtOrE.GFields("ESTERNOINTERNO").Value = "E"
            recTxtOrE.GFields("Offset").Value = orPnt1
          Else
            recTxtOrE.GFields("ESTERNOINTERNO").Value = "I"
            recTxtOrE.GFields("Offset").Value = orPnt
          End If
          recTxtOrE.GFields("IDmappa").Value = datiCXF.IDmappa
          recTxtOrE.GFields("VALORETESTO").Value = bordo.Cod_Bordo
          recTxtOrE.GFields("CODPARTICELLA").Value = codPart
          recTxtOrE.GFields("CODPARTICELLAF").Value = codPartF
          recTxtOrE.GFields("IDEDIFICIO").Value = idEdificio
          recTxtOrE.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nedificio, "000000")
          recTxtOrE.Update()
          rett_txt.numRecord = recTxtOrE.RecordCount
          listRett.Add("GC_TESTOEDIFICIO", rett_txt)

        End If  'GeneralComune.TutteTab = True Then

        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          ' The leader line is written only for external text. nlineacolledificio is raised first,
          ' so a counter starting at 0 gives an ID ending in 000001, and the row links back
          ' through IDEDIFICIO and CODPARTICELLA.
          datiCXF.nlineacolledificio = datiCXF.nlineacolledificio + 1

          'Geometria
          recLineaColl.AddNew()
          recLineaColl.GFields("Geometry1").Value = lin
          recLineaColl.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recLineaColl.GFields("IDEDIFICIO").Value = idEdificio
          recLineaColl.GFields("CODPARTICELLA").Value = codPart
          recLineaColl.GFields("CODPARTICELLAF").Value = codPartF
          recLineaColl.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.nlineacolledificio, "000000")
          recLineaColl.Update()
          rett_lin.numRecord = recLineaColl.RecordCount
          listRett.Add("GC_LINEACOLLEDIFICIO", rett_lin)
        End If
      End If 'bordo.ScrivereText

    Catch ex As Exception
      logger.Error("Errore nella scrittura dell'elemento Bordo Edificio " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " (funzione ArchiviaEdificio): " + ex.Message & "; " & ex.StackTrace)
      PrintLine(log, "Errore: nella scrittura dell'elemento Bordo Edificio " & bordo.Cod_Bordo & " del file: " & datiCXF.NomeFile & " " & ex.Message)
    Finally
      nomecorto = Nothing
      mappaleE = Nothing
      allegatoSV = Nothing
      codComune = Nothing
      foglio = Nothing
      nomeSez = Nothing
      pos1 = 0
      pos2 = 0
      cod = Nothing
      codNa = Nothing
      contatoreEdif = Nothing
      pref = Nothing
      codNb = Nothing
      contatoreFab = Nothing
      codPart = Nothing
      codAlung = Nothing

      pol = Nothing
      lin = Nothing
      txt = Nothing
      txt1 = Nothing

      rett_geom = Nothing
      rett_txt = Nothing
      rett_lin = Nothing

      recGeomE = Nothing
      recTxtE = Nothing

      recLineaColl = Nothing

      recTxtAtt = Nothing
      recTxtOrE = Nothing
      recTxtOrAtt = Nothing

      If BordoGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoGeom)
        BordoGeom = Nothing
      End If

      If BordoConIsoleGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoConIsoleGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoConIsoleGeom)
        BordoConIsoleGeom = Nothing
      End If

      recTxtOrE = Nothing
      recTxtOrAtt = Nothing

    End Try
  End Sub

  ''' <summary>
  ''' Writes a parcel element. It builds a 22-character key, measures the polygon's area for
  ''' SUPERFICIE and writes GC_PARTICELLA, then adds text tables and a leader line that link back
  ''' through IDPARTICELLA. The area must be measured before Finally releases the COM polygons.
  ''' </summary>
  Private Sub ArchiviaParticella(ByVal bordo As objects.Caratt_bordo)
    'variabili locali

    Dim nomecorto As String = ""
    Dim codMappa As String = ""
    Dim codNome1 As String = ""
    Dim allegatoSV As String = ""
    Dim comune As String = ""
    Dim nomeSez As String = ""
    Dim cod As String = ""
    Dim codNome As String = ""
    Dim codSub As String = ""
    Dim esponente As String = ""
    Dim codNome2 As String = ""
    Dim codNome1sub As String = ""
    Dim suffissoP As String = ""
    Dim codPart As String
    Dim codPartF As String
    Dim codAlung As String
    Dim area As Double
    Dim foglio As Integer
    Dim pos1 As Integer, pos2 As Integer

    'GEOMETRIE
    Dim recGeomP As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GC_PARTICELLA").RecSet
    Dim recLineaColl As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GC_LINEACOLLPARTICELLA").RecSet
    Dim recTxtP As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOPARTICELLA").RecSet
    Dim RecTxtA As Intergraph.GeoMedia.PClient.GRecordset = datiCXF.MdbCXF.listaFeature.Item("GCN_TESTOPARTICELLAAT").RecSet
    Dim recTxtOrP As Intergraph.GeoMedia.PClient.GRecordset
    Dim recOrPntAtt As Intergraph.GeoMedia.PClient.GRecordset
    recTxtOrP = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOPARTICELLA").RecSet
    recOrPntAtt = datiCXF.MdbCXF.listaFeature.Item("GC_TESTOPARTICELLAAT").RecSet

    Try
      Dim valTxt As String
      Dim estInt As String
      Dim IDPart As String

      ' codMappa is the first 9 characters of the file name and starts every key. codNome1 keeps
      ' the whole element code for the FOGLIO_MAPPALE and Mappale labels, unless it is replaced by
      ' an LNG name below.
      nomecorto = Left(datiCXF.NomeFile, 11)
      codMappa = Left(datiCXF.NomeFile, 9)
      codNome1 = bordo.Cod_Bordo
      allegatoSV = datiCXF.NomeFile.Substring(9, 2)
      comune = datiCXF.NomeFile.Substring(0, 4)
      foglio = datiCXF.NomeFile.Substring(6, 3)
      nomeSez = datiCXF.NomeFile.Substring(4, 1)


      '        PER LE SUBALTERNE SI FA IL CONTROLLO E SI SCRIVE VUOTO 00
      pos1 = bordo.Cod_Bordo.IndexOf("/")
      pos2 = bordo.Cod_Bordo.IndexOf("\")

      ' Split at the first slash or, if there is none, at the backslash. With neither mark,
      ' codNome stays empty and the key gets 0000 in its place.
      If pos1 <> -1 Then
        cod = bordo.Cod_Bordo.Substring(0, pos1)
        codNome = bordo.Cod_Bordo.Substring(pos1 + 1)
      ElseIf pos2 <> -1 Then
        PrintLine(log, "Attenzione: " & datiCXF.NomeFile & " Denominatore indicato con \ : " & bordo.Cod_Bordo)
        If logger.IsInfoEnabled Then
          logger.Info("Denominatore indicato con \ nella particella " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
        End If
        cod = codNome1.Substring(0, pos2)
        codNome = codNome1.Substring(pos2 + 1)
      Else
        cod = bordo.Cod_Bordo
      End If

      esponente = bordo.Cod_Bordo.Substring(bordo.Cod_Bordo.Length - 1)

      If (InStr(bordo.Cod_Bordo, "NLL")) = 0 Then
        If (Asc(esponente) <= 48 And Asc(esponente) >= 57) = True Then
          codSub = esponente
        Else
          codSub = ""
        End If
      End If


      ' Five-character numbers without a dot are only logged, and never for NLL codes. Longer
      ' numbers become LNG plus the next iLen6 in both cod and codNome1.
      If cod.Length = 5 And cod.IndexOf(".") = -1 And (InStr(bordo.Cod_Bordo, "NLL")) = 0 Then  'AGGIUNTA LA FUNZIONE PER NON CONTROLLARE LE NLL
        PrintLine(log, "Attenzione: Particella con 5 caratteri " & cod & " in: " & nomecorto)
        If logger.IsInfoEnabled Then
          logger.Info("Particella con 5 caratteri  " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
        End If
      End If
      If cod.Length > 5 Then
        PrintLine(log, "Attenzione: Particella con più di 5 caratteri " & cod & " in: " & nomecorto)
        If logger.IsInfoEnabled Then
          logger.Info("Particella con più di 5 caratteri  " & bordo.Cod_Bordo & " di " & datiCXF.NomeFile)
        End If
        GeneralComune.iLen6 = GeneralComune.iLen6 + 1
        cod = "LNG" & GeneralComune.iLen6
        codNome1 = "LNG" & GeneralComune.iLen6
      End If

      If cod.Length < 5 Then
        codNome2 = StrDup(5 - cod.Length, "0")
      Else
        codNome2 = ""
      End If

      ' Denominators are padded to 4 characters; longer ones are replaced by D and the next iLen6,
      ' and an empty one becomes 0000. The suffix part is also padded to 4 characters and becomes
      ' 0000 when codSub is empty.
      If codNome <> "" Then
        If codNome.Length < 4 And codNome <> "" Then
          codNome1sub = StrDup(4 - codNome.Length, "0")
        ElseIf codNome.Length > 4 And codNome <> "" Then
          GeneralComune.iLen6 = GeneralComune.iLen6 + 1
          codNome = "D" & GeneralComune.iLen6
          codNome1sub = StrDup(4 - codNome.Length, "0")
        Else
          codNome1sub = ""
        End If
      Else
        codNome1sub = "0000"
      End If

      If codSub <> "" Then
        If codSub.Length < 4 And codSub <> "" Then
          suffissoP = StrDup(4 - codSub.Length, "0")
        Else
          suffissoP = ""
        End If
      Else
        suffissoP = "0000"
      End If

      ' Example with codSub empty and a file name starting ABCDEFGHI. Code 45/2 gives ABCDEFGHI,
      ' 000, 45, 000, 2 and 0000, 22 characters. Code 45 gives ABCDEFGHI, 00045, 0000 and 0000,
      ' also 22 characters.
      codPart = codMappa & codNome2 & cod & codNome1sub & codNome & suffissoP & codSub

      ' The cap runs before codPartF, so the fondiario key follows the capped value. iLen6
      ' reaching 12 gives the 9-character prefix, eight zeros and LNG12, 22 characters.
      If codPart.Length > 22 Then
        GeneralComune.iLen6 = GeneralComune.iLen6 + 1
        codPart = Left(nomecorto, 9) & "LNG" & GeneralComune.iLen6
        codAlung = StrDup(22 - codPart.Length, "0")
        codPart = Left(nomecorto, 9) & codAlung & "LNG" & GeneralComune.iLen6
      End If

      ' codPartF removes characters 5 to 8, so a 22-character key becomes an 18-character one.
      If datiCXF.Fondiario = True Then
        codPartF = codPart.Substring(0, 5) & codPart.Substring(9)
      Else
        codPartF = Nothing
      End If


      'Geometria
      recGeomP.AddNew()
      recGeomP.GFields("Geometry1").Value = pol
      recGeomP.GFields("ALLEGATOSVILUPPO").Value = allegatoSV
      recGeomP.GFields("CODFOGLIO").Value = codMappa
      recGeomP.GFields("CODPARTICELLA").Value = codPart
      recGeomP.GFields("CODPARTICELLAF").Value = codPartF
      recGeomP.GFields("DUPLICATI").Value = "N"
      recGeomP.GFields("COMUNE").Value = comune
      recGeomP.GFields("FOGLIO").Value = foglio
      recGeomP.GFields("IDmappa").Value = datiCXF.IDmappa
      recGeomP.GFields("NUMERO").Value = cod
      recGeomP.GFields("NOME").Value = bordo.Cod_Bordo
      recGeomP.GFields("SEZIONECENSUARIA").Value = nomeSez

      If GeneralComune.Censuario = False Then
        ' The labels follow the building layout but use codNome1, the whole element code including
        ' any denominator. With foglio 12, code 45/2 gives 12-45/2.
        If nomeSez = "_" Then
          recGeomP.GFields("FOGLIO_MAPPALE").Value = foglio & "-" & codNome1
        Else
          recGeomP.GFields("FOGLIO_MAPPALE").Value = nomeSez & "_" & foglio & "-" & codNome1
        End If
      Else
        'Correzione effettuata il 18/4/2008 (Modifica su codice in sezione censuaria)
        If nomeSez = "_" Then
          recGeomP.GFields("FOGLIO_MAPPALE").Value = comune & "_" & foglio & "-" & codNome1
        Else
          recGeomP.GFields("FOGLIO_MAPPALE").Value = comune & nomeSez & "_" & foglio & "-" & codNome1
        End If
      End If


      'Correzione effettuata il 01/02/2007
      If datiCXF.Fondiario = False Then
        If nomeSez = "_" Then
          recGeomP.GFields("Mappale").Value = foglio & "-" & codNome1
          recGeomP.GFields("MappaleAlice").Value = foglio & "-" & codNome1
        Else
          recGeomP.GFields("Mappale").Value = nomeSez & "_" & foglio & "-" & codNome1
          recGeomP.GFields("MappaleAlice").Value = nomeSez & "_" & foglio & "-" & codNome1
        End If
      Else
        If nomeSez = "_" Then
          recGeomP.GFields("Mappale").Value = codNome1
          recGeomP.GFields("MappaleAlice").Value = codNome1
        Else
          recGeomP.GFields("Mappale").Value = nomeSez & "_" & codNome1
          recGeomP.GFields("MappaleAlice").Value = nomeSez & "_" & codNome1
        End If

      End If

      'Correzione effettuata il 10/05/2012
      If bordo.N_Isole = 0 Then
        ' The area is measured on the live COM geometry, not on the storage value in pol.
        ' BordoGeom is used for 0 islands and BordoConIsoleGeom otherwise, matching
        ' PredisponeGeometria.
        area = calcolaAreaGeomedia(BordoGeom, bordo.Cod_Bordo)
      Else
        area = calcolaAreaGeomedia(BordoConIsoleGeom, bordo.Cod_Bordo)
      End If

      ' Math.Round rounds halves to the even neighbour, so 12.5 is stored as 12 and 13.5 as 14. An
      ' area of 0, including the 0 returned after a measurement error, is stored as 0.
      If area <> 0 Then
        recGeomP.GFields("SUPERFICIE").Value = Math.Round(area)
      Else
        recGeomP.GFields("SUPERFICIE").Value = 0
      End If

      recGeomP.GFields("CODICEMAPPA").Value = nomecorto
      If codNome Is Nothing Then
        recGeomP.GFields("DENOMINATORE").Value = ""
      Else
        recGeomP.GFields("DENOMINATORE").Value = codNome
      End If

      recGeomP.GFields("SUBALTERNO").Value = codSub
      recGeomP.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000")
      ' IDPart repeats the row ID, the file name without its last four characters plus Nparticella
      ' padded to six digits. Text and line rows store it as IDPARTICELLA.
      IDPart = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000")
      recGeomP.Update()
      rett_geom.numRecord = recGeomP.RecordCount
      listRett.Add("GC_PARTICELLA", rett_geom)

      'COSTRUZIONE TESTO IMMISSIONE
      valTxt = Left(nomecorto, 9) & codNome2 & cod & codNome1sub & codNome & suffissoP & codSub
      'TABELLE DEL TESTO

      If bordo.ScrivereText = True Then
        ' The attribute text rows repeat the parcel's Mappale labels and take txt or orPnt at
        ' P_Esterno as geometry.
        RecTxtA.AddNew()
        RecTxtA.GFields("Geometry1").Value = txt
        RecTxtA.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
        RecTxtA.GFields("DIMENSIONE").Value = bordo.D_Car

        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          RecTxtA.GFields("ESTERNOINTERNO").Value = "E"
          estInt = "E"
        Else
          RecTxtA.GFields("ESTERNOINTERNO").Value = "I"
          estInt = "I"
        End If

        If datiCXF.Fondiario = False Then
          If nomeSez = "_" Then
            RecTxtA.GFields("Mappale").Value = foglio & "-" & codNome1
            RecTxtA.GFields("MappaleAlice").Value = foglio & "-" & codNome1
          Else
            RecTxtA.GFields("Mappale").Value = nomeSez & "_" & foglio & "-" & codNome1
            RecTxtA.GFields("MappaleAlice").Value = nomeSez & "_" & foglio & "-" & codNome1
          End If
        Else
          If nomeSez = "_" Then
            RecTxtA.GFields("Mappale").Value = codNome1
            RecTxtA.GFields("MappaleAlice").Value = codNome1
          Else
            RecTxtA.GFields("Mappale").Value = nomeSez & "_" & codNome1
            RecTxtA.GFields("MappaleAlice").Value = nomeSez & "_" & codNome1
          End If
        End If

        RecTxtA.GFields("IDmappa").Value = datiCXF.IDmappa
        RecTxtA.GFields("IDPARTICELLA").Value = IDPart
        RecTxtA.GFields("VALORETESTO").Value = bordo.Cod_Bordo
        RecTxtA.GFields("CODPARTICELLA").Value = codPart
        RecTxtA.GFields("CODPARTICELLAF").Value = codPartF
        RecTxtA.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000")
        RecTxtA.Update()

        rett_txt.numRecord = RecTxtA.RecordCount
        listRett.Add("GCN_TESTOPARTICELLAAT", rett_txt)

        recOrPntAtt.AddNew()
        recOrPntAtt.GFields("Geometry1").Value = orPnt
        recOrPntAtt.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
        recOrPntAtt.GFields("DIMENSIONE").Value = bordo.D_Car
        recOrPntAtt.GFields("ROTAZIONE").Value = bordo.A_Car

        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          recOrPntAtt.GFields("ESTERNOINTERNO").Value = "E"
          estInt = "E"
        Else
          recOrPntAtt.GFields("ESTERNOINTERNO").Value = "I"
          estInt = "I"
        End If

        If datiCXF.Fondiario = False Then
          If nomeSez = "_" Then
            recOrPntAtt.GFields("Mappale").Value = foglio & "-" & codNome1
            recOrPntAtt.GFields("MappaleAlice").Value = foglio & "-" & codNome1
          Else
            recOrPntAtt.GFields("Mappale").Value = nomeSez & "_" & foglio & "-" & codNome1
            recOrPntAtt.GFields("MappaleAlice").Value = nomeSez & "_" & foglio & "-" & codNome1
          End If
        Else
          If nomeSez = "_" Then
            recOrPntAtt.GFields("Mappale").Value = codNome1
            recOrPntAtt.GFields("MappaleAlice").Value = codNome1
          Else
            recOrPntAtt.GFields("Mappale").Value = nomeSez & "_" & codNome1
            recOrPntAtt.GFields("MappaleAlice").Value = nomeSez & "_" & codNome1
          End If
        End If

        recOrPntAtt.GFields("IDmappa").Value = datiCXF.IDmappa
        recOrPntAtt.GFields("IDPARTICELLA").Value = IDPart
        recOrPntAtt.GFields("VALORETESTO").Value = bordo.Cod_Bordo
        recOrPntAtt.GFields("CODPARTICELLA").Value = codPart
        recOrPntAtt.GFields("CODPARTICELLAF").Value = codPartF
        recOrPntAtt.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000")
        recOrPntAtt.Update()

        rett_txt.numRecord = recOrPntAtt.RecordCount
        listRett.Add("GC_TESTOPARTICELLAAT", rett_txt)

        ' Under TutteTab, the full text tables store txt1 and orPnt1 for external text and txt and
        ' orPnt otherwise. No update in this writer is retried, so a failure ends the element in
        ' the outer Catch.
        If GeneralComune.TutteTab = True Then
          recTxtP.AddNew()
          recTxtP.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recTxtP.GFields("CODPARTICELLA").Value = codPart
          recTxtP.GFields("CODPARTICELLAF").Value = codPartF
          recTxtP.GFields("DIMENSIONE").Value = bordo.D_Car

          If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
            recTxtP.GFields("ESTERNOINTERNO").Value = "E"
            recTxtP.GFields("Geometry1").Value = txt1
          Else
            recTxtP.GFields("ESTERNOINTERNO").Value = "I"
            recTxtP.GFields("Geometry1").Value = txt
          End If

          recTxtP.GFields("IDMAPPA").Value = datiCXF.IDmappa
          recTxtP.GFields("IDPARTICELLA").Value = IDPart
          recTxtP.GFields("VALORETESTO").Value = bordo.Cod_Bordo
          recTxtP.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000")
          recTxtP.Update()
          rett_txt.numRecord = recTxtP.RecordCount
          listRett.Add("GCN_TESTOPARTICELLA", rett_txt)

          recTxtOrP.AddNew()
          recTxtOrP.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recTxtOrP.GFields("CODPARTICELLA").Value = codPart
          recTxtOrP.GFields("CODPARTICELLAF").Value = codPartF
          recTxtOrP.GFields("DIMENSIONE").Value = bordo.D_Car
          recTxtOrP.GFields("ROTAZIONE").Value = bordo.A_Car

          If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
            recTxtOrP.GFields("ESTERNOINTERNO").Value = "E"
            recTxtOrP.GFields("Geometry1").Value = orPnt1
          Else
            recTxtOrP.GFields("ESTERNOINTERNO").Value = "I"
            recTxtOrP.GFields("Geometry1").Value = orPnt
          End If
          recTxtOrP.GFields("IDMAPPA").Value = datiCXF.IDmappa
          recTxtOrP.GFields("IDPARTICELLA").Value = IDPart
          recTxtOrP.GFields("VALORETESTO").Value = bordo.Cod_Bordo
          recTxtOrP.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nparticella, "000000")
          recTxtOrP.Update()

          rett_txt.numRecord = recTxtOrP.RecordCount
          listRett.Add("GC_TESTOPARTICELLA", rett_txt)
        End If '--- IF GeneralComune.TutteTab = True

        If (bordo.P_Esterno(0) = bordo.P_Interno(0) And bordo.P_Esterno(1) = bordo.P_Interno(1)) = False Then
          ' Nlineacollparticella is raised first, so a counter starting at 0 gives an ID ending in
          ' 000001. The line row links back through CODPARTICELLA and IDPARTICELLA.
          datiCXF.Nlineacollparticella = datiCXF.Nlineacollparticella + 1

          'Geometria
          recLineaColl.AddNew()
          recLineaColl.GFields("Geometry1").Value = lin
          recLineaColl.GFields("CODICEMAPPA").Value = Left(datiCXF.NomeFile, 11)
          recLineaColl.GFields("CODPARTICELLA").Value = codPart
          recLineaColl.GFields("CODPARTICELLAF").Value = codPartF
          recLineaColl.GFields("ID").Value = datiCXF.NomeFile.Substring(0, datiCXF.NomeFile.Length - 4) & Format(datiCXF.Nlineacollparticella, "000000")
          recLineaColl.GFields("IDPARTICELLA").Value = IDPart
          recLineaColl.Update()
          rett_lin.numRecord = recLineaColl.RecordCount
          listRett.Add("GC_LINEACOLLPARTICELLA", rett_lin)
        End If
      End If ' --- If bordo.ScrivereText = True

    Catch ex As Exception
      logger.Error("Errore nella scrittura dell'elemento Bordo Particella " & bordo.Cod_Bordo & " del file: " & bordo.NomeFile & " (funzione ArchiviaParticella): " + ex.Message & "; " & ex.StackTrace)

      PrintLine(log, "Errore:  nella scrittura dell'elemento Bordo Particella " & bordo.Cod_Bordo & " del file: " & datiCXF.NomeFile & " " & ex.Message)
    Finally
      ' Finally runs after any error too: it clears pol, lin, txt and txt1 and releases the COM
      ' polygons measured above.
      nomecorto = Nothing
      codMappa = Nothing
      codNome1 = Nothing
      allegatoSV = Nothing
      comune = Nothing
      foglio = 0
      nomeSez = Nothing
      pos1 = 0
      pos2 = 0
      cod = Nothing
      codNome = Nothing
      codSub = Nothing
      esponente = Nothing
      codPart = Nothing
      codAlung = Nothing

      pol = Nothing
      lin = Nothing
      txt = Nothing
      txt1 = Nothing

      rett_geom = Nothing
      rett_txt = Nothing
      rett_lin = Nothing

      recGeomP = Nothing
      recTxtP = Nothing
      recLineaColl = Nothing
      RecTxtA = Nothing
      recTxtOrP = Nothing
      recOrPntAtt = Nothing

      If BordoGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoGeom)
        BordoGeom = Nothing
      End If

      If BordoConIsoleGeom IsNot Nothing Then
        If Runtime.InteropServices.Marshal.IsComObject(BordoConIsoleGeom) Then Runtime.InteropServices.Marshal.ReleaseComObject(BordoConIsoleGeom)
        BordoConIsoleGeom = Nothing
      End If

      recTxtOrP = Nothing
      recOrPntAtt = Nothing

    End Try
  End Sub

  ''' <summary>
  ''' Overwrites the last n characters of cod with the decimal digits of i, where n is the number of
  ''' digits, so the length stays the same. i 7 turns ABC000000 into ABC000007, and i 123 turns it
  ''' into ABC000123. A cod shorter than the digit count makes Substring throw.
  ''' </summary>
  Private Function cambiacod(ByVal i As Integer, ByVal cod As String) As String
    If CStr(i).Length = 1 Then
      cod = cod.Substring(0, cod.Length - 1) & CStr(i)
    Else
      Dim lung As Integer = CStr(i).Length
      cod = cod.Substring(0, cod.Length - lung) & CStr(i)
    End If
    Return cod
  End Function

  ''' <summary>
  ''' Measures the area of a GeoMedia geometry with a late-bound MeasurementService in the
  ''' coordinate system of MdbCXF. On any error it logs to both logs and returns 0, which
  ''' ArchiviaParticella stores as SUPERFICIE 0.
  ''' </summary>
  Private Function calcolaAreaGeomedia(ByVal Geom As Object, ByVal codbordo As String) As Double
    Dim Area As Double
    Dim ms As Intergraph.GeoMedia.PClient.MeasurementService

    Try
      ms = CreateObject("GeoMedia.MeasurementService")
      ms.ReferenceSpace = CType(1, Intergraph.GeoMedia.PCSS.CSSReferenceSpaceConstants)
      ms.Geometry = Geom
      ms.CoordSystem = datiCXF.MdbCXF.SistemaCoord
      Area = ms.Area
      If System.Runtime.InteropServices.Marshal.IsComObject(ms) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ms)
      ' Setting ms to Nothing right after the release keeps the Finally block from releasing it a
      ' second time.
      ms = Nothing

      calcolaAreaGeomedia = Area

    Catch ex As Exception
      logger.Error("Errore nel calcolo dell'area dell'elemento " & codbordo & " del file: " & datiCXF.NomeFile & " (funzione calcolaAreaGeomedia): " & ex.Message & "; " & ex.StackTrace)
      PrintLine(log, "Errore: calcolo area dell'elemento: " & codbordo & "; File: " & datiCXF.NomeFile & "; " + ex.Message)
      calcolaAreaGeomedia = 0
    Finally
      Area = 0
      If ms IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(ms) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ms)
      ms = Nothing
    End Try
  End Function


End Class
End Namespace
