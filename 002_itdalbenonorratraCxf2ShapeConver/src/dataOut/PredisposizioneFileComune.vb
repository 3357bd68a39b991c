' Prepares everything one municipality's conversion needs and keeps it in a DatiPerComune that
' callers read back through returnDat. PredisposizioneFile runs the steps in a fixed order. It
' opens the municipality log first, then, outside Cassini, locates and loads the origins XML and
' the sheets XML, then builds the feature metadata, and finally creates shapefile and DBF handles
' from that metadata. Cassini municipalities with homogeneous areas get one metadata set and one
' shape set per area, keyed by area name; every other case uses a single set keyed "U". Failures
' are logged and come back as False or Nothing instead of exceptions.
Imports System.Xml
Imports log4net
Imports it.dalbeno.norratra.Cxf2ShapeConverter.business
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities
Imports it.dalbeno.norratra.Cxf2ShapeConverter.talsatorEnums
Imports MapTools

Namespace dataOut
Public Class PredisposizioneFileComune
  ''' <summary>
  ''' Set by TrovaPathOrigini and read by CaricoXml, so the lookup must run before the load.
  ''' </summary>
  Dim pathOrig As String
  ''' <summary>
  ''' Set by TrovaPathFogliGB and read by CaricoXmlFogliGB, with the same ordering rule as pathOrig.
  ''' </summary>
  Dim pathFogliGB As String
  ''' <summary>
  ''' Replaced by a new instance on each PredisposizioneFile call, so returnDat only reflects the
  ''' latest municipality.
  ''' </summary>
  Dim o_datiPerAgg As DatiPerComune


  Public Sub New()

  End Sub

  ''' <summary>
  ''' Returns True once the shape step has been reached, because errors inside the metadata and
  ''' shape steps are logged by those methods and do not turn the result to False. A missing
  ''' municipality name stops early with False, and so does a missing origins file for Gauss-Boaga
  ''' or WGS84.
  ''' </summary>
  Public Function PredisposizioneFile(ByVal codice As String, ByVal pathOut As String, ByVal SisRif As talsatorEnums.TipoSistemaRiferimento, ByVal Nomefile As String, ByVal DatiAreeOmogenee As Specialized.ListDictionary) As Boolean
    Try
      ''predispongo  oggetto Dati che contiene tutte le info necessarie all'elaborazione del singolo comune
      o_datiPerAgg = New DatiPerComune()
      ' Without a name, the log is opened under DATI using the code as the file name, because the
      ' INFO log name depends on Nomefile.
      If Nomefile Is Nothing Then
        crea_Log_csv(pathOut & "\DATI\" & codice, True)
        PrintLine(o_datiPerAgg.FileLOG, "Attenzione1: non identificato il nome del Comune " & codice & " impossibile elaborare")
        Return False
      End If

      o_datiPerAgg.Censuario = My.Settings.Censuario
      o_datiPerAgg.TutteTab = My.Settings.TutteTab

      ' The log must be open before the later steps, because they write to o_datiPerAgg.FileLOG.
      crea_Log_csv(pathOut & "\INFO\" & Nomefile, True)
      o_datiPerAgg.PathCsv = pathOut & "\INFO\" & Nomefile & ".csv"

      ' Cassini output needs no origins file, no sheets file and no converted CXF folder.
      If SisRif <> TipoSistemaRiferimento.eCassini Then
        ' For WGS84 a missing per-municipality file gives Nothing and ends the call here; for
        ' Gauss-Boaga a general fallback file path is returned instead.
        pathOrig = TrovaPathOrigini(codice, SisRif, o_datiPerAgg.FileLOG)
        If pathOrig Is Nothing And SisRif <> TipoSistemaRiferimento.eCassini Then
          PrintLine(o_datiPerAgg.FileLOG, "Non trovata l'origine per " & codice)
          Return False
        End If
        o_datiPerAgg.XmlOriginiComune = CaricoXml()

        pathFogliGB = TrovaPathFogliGB(SisRif)
        ' A missing sheets file is only logged; XmlFogliGB then stays unset and processing
        ' continues.
        If pathFogliGB Is Nothing And SisRif <> TipoSistemaRiferimento.eCassini Then
          PrintLine(o_datiPerAgg.FileLOG, "Non identificato file FogliGB.xml/FogliWG.xml")
        Else
          o_datiPerAgg.XmlFogliGB = CaricoXmlFogliGB()
        End If

        ' With the CXF_convertiti setting on, a folder with the suffix _CXF_GB or _CXF_WG is
        ' created in DATI; for example, Nomefile X in Gauss-Boaga gives DATI\X_CXF_GB.
        If (My.Settings.CXF_convertiti) Then
          If SisRif = TipoSistemaRiferimento.eGaussBoaga Then
            o_datiPerAgg.PathDirCXFnew = CreaCartella(pathOut & "\DATI\" & Nomefile & "_CXF_GB")
          ElseIf SisRif = TipoSistemaRiferimento.eWGS84 Then
            o_datiPerAgg.PathDirCXFnew = CreaCartella(pathOut & "\DATI\" & Nomefile & "_CXF_WG")
          End If
        End If
      End If
      'CARICA HASHTABLE PER TABELLA originiCatastali PER SERIALIZZAZIONE METADATA
      o_datiPerAgg.ListMetadata = PredisponeHashMetadata(Nomefile, pathOut, SisRif, DatiAreeOmogenee, codice)

      '***CREO I FILE SHAPE COMPRENDENTI MODELLO DATI***
      CreaShape(Nomefile, pathOut, SisRif, DatiAreeOmogenee, codice)

      Return True
    Catch ex As Exception
      ' Exceptions that escape the steps above are logged with the municipality code and reported
      ' as False.
      logger.Error("Errore predisposizione file per " & codice & " (funzione PredisposizioneFile): " & ex.Message & "; " & ex.StackTrace)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Opens the overall CSV at pathFile plus ".csv", lets GestioneFileReport write its preparation
  ''' into it, and returns the file handle; on an exception the function returns 0.
  ''' </summary>
  Public Function CreaCSVComplessivo(ByVal pathFile As String) As Integer
    Dim OpFile As New GestioneFileReport
    Dim log As Integer
    Try
      If logger.IsInfoEnabled Then logger.Info("Creazione Csv complessivo " & pathFile & "; " & Now)
      log = OpFile.apriCsv(pathFile & ".csv")
      OpFile.preparoCsv(log)

      Return log
    Catch ex As Exception
      ' Stampo il messaggio di errore a video
      logger.Error("Errore creazione csv complessivo " & pathFile & "  (funzione CreaCSVComplessivo): " & ex.Message & "; " & ex.StackTrace)

    Finally
      ' Clearing the locals here does not change the handle already chosen by Return, because VB
      ' evaluates the return value before Finally runs.
      OpFile = Nothing
      log = 0

    End Try
  End Function

  ''' <summary>
  ''' Maps a reference system to its output folder in PathOut; a system other than the three handled
  ''' gives Nothing.
  ''' </summary>
  Private Function SelezionaCartellaOut(sistema As talsatorEnums.TipoSistemaRiferimento, paths As PathOut) As String
    Dim pathSceltoOut As String = Nothing
    Try
      If sistema = TipoSistemaRiferimento.eCassini Then
        pathSceltoOut = paths.PathDirCS
      ElseIf sistema = TipoSistemaRiferimento.eGaussBoaga Then
        pathSceltoOut = paths.PathDirGB
      ElseIf sistema = TipoSistemaRiferimento.eWGS84 Then
        pathSceltoOut = paths.PathDirWG
      End If
      Return pathSceltoOut
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Gives Nothing until PredisposizioneFile has run at least once.
  ''' </summary>
  Public Function returnDat() As DatiPerComune

    Return o_datiPerAgg

  End Function


#Region "metodi privati"

  ''' <summary>
  ''' Keys in ListeShape mirror those built by PredisponeHashMetadata (area name or "U"), and each
  ''' lookup into ListMetadata relies on that match. A repeated area name makes Add throw; the error
  ''' is logged here and the areas already added stay in place.
  ''' </summary>
  Private Sub CreaShape(Nomefile As String, pathOut As String, sisRif As TipoSistemaRiferimento, datiAreeOmogenee As Specialized.ListDictionary, codComune As String)
    o_datiPerAgg.ListeShape = New Specialized.ListDictionary

    Try
      If sisRif = TipoSistemaRiferimento.eCassini Then
        'VANNO CREATI TANTI FILE SHAPE QUANTI SONO LE AREE OMOGENEE

        If datiAreeOmogenee.Contains(codComune) Then
          For Each area As InfoAreaOmogeneaCS In datiAreeOmogenee(codComune)
            ' Each area gets its own folder under DATI, named Nomefile_SHAPE_ followed by the area
            ' name.
            Dim path As String = CreaCartella(pathOut & "\DATI\" & Nomefile & "_SHAPE_" & area.NomeArea)
            o_datiPerAgg.ListeShape.Add(area.NomeArea, CreaFileShape(o_datiPerAgg.ListMetadata(area.NomeArea), path))
          Next
        Else
          'NEL CASO IN CUI PER UN COMUNE CASSINI NON CI SIA NESSUNA AREA OMOGENEA DEVE ESSERE ELABORATO COME TUTTE GLI ALTRI COMUNI
          Dim path As String = CreaCartella(pathOut & "\DATI\" & Nomefile & "_SHAPE")
          o_datiPerAgg.ListeShape.Add("U", CreaFileShape(o_datiPerAgg.ListMetadata("U"), path))
        End If
      Else
        'PER GB;WG si crea un unico csv contenente tutti gli oggetti
        Dim path As String = CreaCartella(pathOut & "\DATI\" & Nomefile & "_SHAPE")
        o_datiPerAgg.ListeShape.Add("U", CreaFileShape(o_datiPerAgg.ListMetadata("U"), path))
      End If

    Catch ex As Exception
      logger.Error("Errore creazione shape per " & Nomefile & " (funzione CreaShape): " & ex.Message & "; " & ex.StackTrace)
    End Try
  End Sub

  ''' <summary>
  ''' Creates one SHP and one DBF for each feature in the metadata table, both using NomeFeature as
  ''' the base name inside path. Returns InfoShape entries keyed by that name, with maxID starting
  ''' at 0, or Nothing on any failure.
  ''' </summary>
  Private Function CreaFileShape(hfeature As Hashtable, path As String) As Hashtable
    Dim global_shape_type As ShapeLib.ShapeType
    Dim hshapeDatiFeature As New Hashtable
    Try
      For Each DatiFeature As DatiXmlMetadato In hfeature.Values
        Dim Datishape As New InfoShape()
        ' The geometry label picks the shape type: Area maps to Polygon, Linea to Arc, and Punto
        ' and Testo to Point.
        If DatiFeature.TipoGeom = "Area" Then
          global_shape_type = ShapeLib.ShapeType.Polygon
        ElseIf DatiFeature.TipoGeom = "Linea" Then
          global_shape_type = ShapeLib.ShapeType.Arc
        ElseIf DatiFeature.TipoGeom = "Punto" Or DatiFeature.TipoGeom = "Testo" Then
          global_shape_type = ShapeLib.ShapeType.Point
        End If
        Dim fileShape As IntPtr = ShapeLib.SHPCreate(path & "\" & DatiFeature.NomeFeature, global_shape_type)
        Datishape.FileShp = fileShape
        Datishape.FilDbf = CreaFileDBF(DatiFeature, path)
        Datishape.maxID = 0
        Datishape.PathShp = path & "\" & DatiFeature.NomeFeature
        hshapeDatiFeature.Add(DatiFeature.NomeFeature, Datishape)
        ' Because of this reset, a label matching none of the cases creates the file with the
        ' enum's zero value rather than the previous feature's type.
        global_shape_type = Nothing
        fileShape = IntPtr.Zero
      Next
      Return hshapeDatiFeature
    Catch ex As Exception
      logger.Error("Errore creazione shape in " & path & " (funzione CreaFileShape): " & ex.Message & "; " & ex.StackTrace)
      Return Nothing
    Finally

    End Try
  End Function

  ''' <summary>
  ''' Campi and TipoDatoCampi are read as parallel arrays by index; an empty Campi (UBound -1)
  ''' creates a DBF with no fields. On an exception the default IntPtr.Zero is returned.
  ''' </summary>
  Private Function CreaFileDBF(Datifeature As DatiXmlMetadato, path As String) As IntPtr
    Dim fileDbf As IntPtr
    Try
      Dim dBFTypeAss As ShapeLib.DBFFieldType
      Dim dBFWidth As Integer
      fileDbf = ShapeLib.DBFCreate(path & "\" & Datifeature.NomeFeature)
      Dim dDecimal As Integer

      For ii As Integer = 0 To UBound(Datifeature.Campi)
        ' Decimal fields get width 12 with 2 decimals, integers get width 10, and strings get
        ' width 255; each label is matched in two capitalisations. A label matching none of these
        ' keeps the type, width and decimals of the previous field, because these variables are
        ' not reset between iterations.
        If Datifeature.TipoDatoCampi(ii) = "Numero Decimale" Or Datifeature.TipoDatoCampi(ii) = "Numero decimale" Then
          dBFTypeAss = ShapeLib.DBFFieldType.FTDouble
          dBFWidth = 12
          dDecimal = 2
        ElseIf Datifeature.TipoDatoCampi(ii) = "Numero Intero" Or Datifeature.TipoDatoCampi(ii) = "Numero intero" Then
          dBFTypeAss = ShapeLib.DBFFieldType.FTInteger
          dBFWidth = 10
          dDecimal = 0
        ElseIf Datifeature.TipoDatoCampi(ii) = "Stringa" Or Datifeature.TipoDatoCampi(ii) = "stringa" Then
          dBFTypeAss = ShapeLib.DBFFieldType.FTString
          dBFWidth = 255
          dDecimal = 0
        End If
        ShapeLib.DBFAddField(fileDbf, Datifeature.Campi(ii), dBFTypeAss, dBFWidth, dDecimal)
      Next

      Return fileDbf
    Catch ex As Exception
      logger.Error("Errore creazione dbf " & Datifeature.NomeFeature & " (funzione CreaFileDbf): " & ex.Message & "; " & ex.StackTrace)
    Finally
      fileDbf = IntPtr.Zero
    End Try
  End Function

  ''' <summary>
  ''' Opens the log at pathFile plus ".log" and stores the handle in o_datiPerAgg.FileLOG, which the
  ''' later PrintLine calls use as a file number; o_datiPerAgg must already exist.
  ''' </summary>
  Private Sub crea_Log_csv(ByVal pathFile As String, ByVal SoloLog As Boolean)

    Dim oFileLog As New GestioneFileReport

    Try
      o_datiPerAgg.FileLOG = oFileLog.aprifileLogComune(pathFile & ".log")
    Catch ex As Exception
      ' Stampo il messaggio di errore a video
      logger.Error("Errore creazione log e csv per " & pathFile & " (funzione Crea_Log_csv): " & ex.Message & "; " & ex.StackTrace)
    Finally
      oFileLog = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Looks under the common application data folder. Gauss-Boaga prefers the municipality code plus
  ''' .xml in OriginiGB; otherwise it returns OriginiCatastali.xml there without checking that the
  ''' file exists. WGS84 needs the code plus _W.xml in OriginiWG or returns Nothing, and any other
  ''' system falls through to Nothing.
  ''' </summary>
  Private Function TrovaPathOrigini(codComune As String, sisRif As talsatorEnums.TipoSistemaRiferimento, log As Integer) As String
    Dim pathCompleto As String
    Dim dirAllUsersProfile As String
    Try
      dirAllUsersProfile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
      If sisRif = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then
        pathCompleto = dirAllUsersProfile & "\Dalbeno\Cxf2ShapeConverter\OriginiGB"
        If System.IO.File.Exists(pathCompleto & "\" & codComune & ".xml") Then
          Return pathCompleto & "\" & codComune & ".xml"
        Else
          PrintLine(log, "Per ricavare i parametri delle origini verrà utilizzato il file OriginiCatastali.xml perchè non è stato trovato il file relativo al Comune " & codComune)
          logger.Error("Per ricavare i parametri delle origini verrà utilizzato il file OriginiCatastali.xml perchè non è stato trovato il file relativo al Comune " & codComune)
          Return pathCompleto & "\OriginiCatastali.xml"
        End If

      ElseIf sisRif = talsatorEnums.TipoSistemaRiferimento.eWGS84 Then
        pathCompleto = dirAllUsersProfile & "\Dalbeno\Cxf2ShapeConverter\OriginiWG"

        If System.IO.File.Exists(pathCompleto & "\" & codComune & "_W.xml") Then
          Return pathCompleto & "\" & codComune & "_W.xml"
        Else
          Return Nothing
        End If
      End If
    Catch ex As Exception
      logger.Error("Errore ricerca path origini per " & codComune & " (funzione TrovaPathOrigini): " & ex.Message & "; " & ex.StackTrace)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Gauss-Boaga maps to FogliGB.xml and every other system maps to FogliWG.xml in the application
  ''' folder; a missing file gives Nothing.
  ''' </summary>
  Private Function TrovaPathFogliGB(sistema As TipoSistemaRiferimento) As String
    Dim pathCompleto As String
    Dim dirAllUsersProfile As String

    Try
      dirAllUsersProfile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
      pathCompleto = dirAllUsersProfile & "\Dalbeno\Cxf2ShapeConverter"
      If sistema = TipoSistemaRiferimento.eGaussBoaga Then
        If System.IO.File.Exists(pathCompleto & "\FogliGB.xml") Then
          Return pathCompleto & "\FogliGB.xml"
        Else
          Return Nothing
        End If
      Else
        If System.IO.File.Exists(pathCompleto & "\FogliWG.xml") Then
          Return pathCompleto & "\FogliWG.xml"
        Else
          Return Nothing
        End If
      End If
    Catch ex As Exception
      logger.Error("Errore ricerca path FogliGB (funzione TrovaPathFogliGB): " & ex.Message & "; " & ex.StackTrace)
      Return Nothing
    End Try
  End Function

  Private Function CaricoXml() As XmlDocument
    Dim doc As New XmlDocument
    Try
      ' With no resolver, the loader does not fetch external DTDs or entities that the file
      ' references.
      doc.XmlResolver = Nothing
      doc.Load(pathOrig)
      Return doc
    Catch ex As Exception
      logger.Error("Errore caricamento xml origini (funzione CaricoXml): " & ex.Message & "; " & ex.StackTrace)
      Return Nothing
    Finally
      ' Clearing doc after Return still hands the loaded document to the caller.
      doc = Nothing
    End Try
  End Function

  Private Function CaricoXmlFogliGB() As XmlDocument
    Dim doc As New XmlDocument
    Try
      doc.XmlResolver = Nothing
      doc.Load(pathFogliGB)
      Return doc
    Catch ex As Exception
      logger.Error("Errore caricamento FogliGB.xml (funzione CaricoXmlFogliGB): " & ex.Message & "; " & ex.StackTrace)
      Return Nothing
    Finally
      doc = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Wraps Generazione_File_Cartelle.CreaCartella and returns its result, or logs the failure and
  ''' returns Nothing.
  ''' </summary>
  Private Function CreaCartella(path As String) As String
    Dim oCartelle As New Generazione_File_Cartelle
    Try
      Return oCartelle.CreaCartella(path)
    Catch ex As Exception
      logger.Error("Errore creazione cartella " & path & " (funzione CreaCartella): " & ex.Message & "; " & ex.StackTrace)
      Return Nothing
    Finally
      oCartelle = Nothing
    End Try
  End Function

  ''' <summary>
  ''' Builds the metadata tables with MetadataXML, which reads CampiFeature.xml and Feature.xml from
  ''' the application folder, producing one table per shape set. The branching matches CreaShape so
  ''' both produce the same keys. For example, a Cassini code with areas A and B gives keys A and B
  ''' with shape names Nomefile_SHAPE_A and Nomefile_SHAPE_B; every other case gives a single "U"
  ''' for Nomefile_SHAPE.
  ''' </summary>
  Private Function PredisponeHashMetadata(Nomefile As String, pathOut As String, sisRif As talsatorEnums.TipoSistemaRiferimento, datiAreeOmogenee As Specialized.ListDictionary, codComune As String) As Specialized.ListDictionary
    Dim oMetaData As New MetadataXML
    oMetaData.log = o_datiPerAgg.FileLOG
    Dim hshapeDatiFeature As Hashtable
    Dim listDatiMetadata As New Specialized.ListDictionary
    Try
      Dim dirAllUsersProfile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
      Dim pathCompleto As String = dirAllUsersProfile & "\Dalbeno\Cxf2ShapeConverter"
      oMetaData.log = o_datiPerAgg.FileLOG
      oMetaData.pathXmlCampi = pathCompleto & "\CampiFeature.xml"
      oMetaData.pathXmlfeature = pathCompleto & "\Feature.xml"
      If sisRif = TipoSistemaRiferimento.eCassini Then
        If datiAreeOmogenee.Contains(codComune) Then
          For Each area As InfoAreaOmogeneaCS In datiAreeOmogenee(codComune)
            'PER OGNI AREA SI INSERISCONO IN UNA HASHTABLE I DATI PER LA SERIALIZZAZIONE DELL'XML CONTENENTE I METADATI
            hshapeDatiFeature = oMetaData.PredispongoHash(Nomefile & "_SHAPE_" & area.NomeArea)
            listDatiMetadata.Add(area.NomeArea, hshapeDatiFeature)
          Next
        Else
          'NEL CASO IN CUI PER UN COMUNE CASSINI NON CI SIA NESSUNA AREA OMOGENEA DEVE ESSERE ELABORATO COME TUTTE GLI ALTRI COMUNI
          hshapeDatiFeature = oMetaData.PredispongoHash(Nomefile & "_SHAPE")
          listDatiMetadata.Add("U", hshapeDatiFeature)
        End If
      Else
        'PER GB;WG ESISTE UNA SOLA AREA OMOGENEA CHE RACCHIUDE TUTTI GLI OGGETTI
        hshapeDatiFeature = oMetaData.PredispongoHash(Nomefile & "_SHAPE")
        listDatiMetadata.Add("U", hshapeDatiFeature)
      End If

      Return listDatiMetadata
    Catch ex As Exception
      logger.Error("Errore predisposizione metadata xml per " & Nomefile & " (funzione PredisponeHashMetadata): " & ex.Message & "; " & ex.StackTrace)
      Return Nothing
    Finally
      ' The list reference was captured by Return before these assignments, so the caller still
      ' receives it.
      oMetaData = Nothing
      hshapeDatiFeature = Nothing
      listDatiMetadata = Nothing
    End Try
  End Function
#End Region
End Class
End Namespace
