' Builds metadata records for cadastral features from two configuration XML files, then writes one
' metadata XML document for each feature. PredispongoHash loads the feature file and the field
' file. It calls FormazioneHash, which walks every Feature node and uses CaricaDatiCampi to gather
' that feature's Campo nodes. It returns the records in a Hashtable keyed by feature name, each
' stamped with the database name and today's date. generaMetadata takes such a table, creates a
' new output folder and passes every record to GeneroXml. The two path fields must be set before
' PredispongoHash runs, and GeneroXml also writes record values that nothing in this class
' assigns.
Imports System
Imports log4net
Imports System.Xml
Imports System.Collections
Imports System.IO
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects

Namespace business
Public Class MetadataXML

    ''' <summary>
    ''' File number used by PrintLine for the plain-text log. Every error path writes here as well
    ''' as to the log4net logger, so it must refer to a file already open for output.
    ''' </summary>
    Public log As Integer
    ''' <summary>
    ''' Path of the feature configuration file, read by CaricoXmlFeature. It must be set before
    ''' PredispongoHash is called.
    ''' </summary>
    Public pathXmlfeature As String
    ''' <summary>
    ''' Path of the field configuration file, read by CaricoXmlCampi. It must be set before
    ''' PredispongoHash is called.
    ''' </summary>
    Public pathXmlCampi As String

    ''' <summary>
    ''' Returns the feature-name-to-record table, or Nothing if either file fails to load or any
    ''' step throws. The caller gets either a complete table or none.
    ''' </summary>
    Public Function PredispongoHash(ByVal nomedb As String) As Hashtable
        Dim xmlFeature As XmlDocument
        Dim xmlCampi As XmlDocument
        Dim DatiMetadato As Hashtable
        Dim obj As Object
        Try
            xmlFeature = CaricoXmlFeature()
            xmlCampi = CaricoXmlCampi()
            ' The loaders have already logged the specific load error, so this only adds a warning
            ' and stops with Nothing.
            If xmlFeature Is Nothing Then
                logger.Warn(" Errore nel caricamento xml feature di configurazione")
                PrintLine(log, "Attenzione1: Errore nel caricamento xml feature di configurazione")
                Return Nothing
            ElseIf xmlCampi Is Nothing Then
                logger.Warn(" Errore nel caricamento xml campi di configurazione")
                PrintLine(log, "Attenzione1: Errore nel caricamento xml campi di configurazione")
                Return Nothing
            End If
            DatiMetadato = FormazioneHash(xmlFeature, xmlCampi)
            ' obj is declared as Object, so comune and DataCreazionemdb are resolved by late
            ' binding at run time. If FormazioneHash returned Nothing, reading .Values throws and
            ' the catch returns Nothing.
            For Each obj In DatiMetadato.Values
                obj.comune = nomedb
                ' Gives an eight-digit year-month-day string. GeneroXml writes it as both the
                ' creation date and the publication date.
                obj.DataCreazionemdb = Format(Date.Today, "yyyyMMdd")
            Next
            PredispongoHash = DatiMetadato
        Catch ex As Exception
            logger.Error("Predisposizione xml metadata (funzione PredispongoHash): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally

            ' Runs after the return value has been captured, so clearing the local does not affect
            ' what the caller receives.
            DatiMetadato = Nothing
            xmlFeature = Nothing
            xmlCampi = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns each Feature node into a DatiXmlMetadato record that also holds its field lists. Any
    ''' missing child element, unmatched feature or duplicate name makes the whole call return
    ''' Nothing.
    ''' </summary>
    Private Function FormazioneHash(ByVal xmlFeature As XmlDocument, ByVal xmlCampi As XmlDocument) As Hashtable
        Dim DatiMetadato As New Hashtable()
        Dim datiXmlMetadato As DatiXmlMetadato
        Dim mainnode As XmlElement
        Dim FeaturesNodes As XmlNodeList
        Dim node As XmlNode
        Dim FeatureNode As XmlNode
        Dim Datinodi(,) As String
        Dim K As Integer
        Try
            mainnode = xmlFeature.DocumentElement
            ' Absolute path: the root must be DatiFeatureCatastali, and only its direct Feature
            ' children are read.
            FeaturesNodes = mainnode.SelectNodes("/DatiFeatureCatastali/Feature")
            For Each node In FeaturesNodes
                datiXmlMetadato = New DatiXmlMetadato
                ' node("Nome") is the first child element with that name. If the element is
                ' absent, InnerText is read on Nothing and the whole load fails.
                datiXmlMetadato.NomeFeature = node("Nome").InnerText
                datiXmlMetadato.SpiegazioneFeature = node("Descrizione").InnerText
                datiXmlMetadato.Abstract = node("Abstract").InnerText
                datiXmlMetadato.TipoGeom = node("Tipo_Geometria").InnerText
                ' Splits on commas without trimming, so "strade, confini" gives "strade" and "
                ' confini" with its leading space.
                datiXmlMetadato.ParoleChiave = node("Parole_chiave").InnerText.Split(","c)
                Datinodi = CaricaDatiCampi(xmlCampi, datiXmlMetadato.NomeFeature)
                ' UBound on the second dimension is the index of the last field, so all five
                ' parallel arrays get the same size: 3 fields give an upper bound of 2. If no
                ' Campo matched, Datinodi is Nothing, UBound throws, and the catch returns Nothing
                ' for the whole table.
                ReDim datiXmlMetadato.Campi(UBound(Datinodi, 2))
                ReDim datiXmlMetadato.TipoDatoCampi(UBound(Datinodi, 2))
                ReDim datiXmlMetadato.UnitaMisuraCampi(UBound(Datinodi, 2))
                ReDim datiXmlMetadato.DominioCampi(UBound(Datinodi, 2))
                ReDim datiXmlMetadato.DescrizioneCampi(UBound(Datinodi, 2))
                For K = 0 To UBound(Datinodi, 2)
                    datiXmlMetadato.Campi(K) = Datinodi(0, K)
                    datiXmlMetadato.TipoDatoCampi(K) = Datinodi(1, K)
                    datiXmlMetadato.UnitaMisuraCampi(K) = Datinodi(2, K)
                    ' Row indices follow the order CaricaDatiCampi fills them, where row 3 is the
                    ' description and row 4 the domain. That is why these two lines cross.
                    datiXmlMetadato.DominioCampi(K) = Datinodi(4, K)
                    datiXmlMetadato.DescrizioneCampi(K) = Datinodi(3, K)
                Next
                ' Hashtable.Add throws on a repeated feature name, so two Feature nodes with the
                ' same Nome make the whole load fail.
                DatiMetadato.Add(datiXmlMetadato.NomeFeature, datiXmlMetadato)
            Next
            FormazioneHash = DatiMetadato
        Catch ex As Exception
            logger.Error("Errore: nel caricamento dei dati delle feature per i metadata (funzione FormazioneHash): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel caricamento dei dati delle feature per i metadata: " & ex.Message)
            Return Nothing
        Finally
            DatiMetadato = Nothing
            FeaturesNodes = Nothing
            mainnode = Nothing
            Datinodi = Nothing
        End Try
    End Function

    'carica dati x ciascun cartolare xml
    Private Function CaricaDatiCampi(ByVal xmlC As XmlDocument, ByVal NomeF As String) As String(,)


        ' Counts the matched fields and serves as the column index of the next one.
        Dim i As Integer = 0

        Dim mainnode As XmlElement

        Dim tempArray(,) As String

        Dim CampiNodes As XmlNodeList
        Dim node As XmlNode

        Try
            mainnode = xmlC.DocumentElement
            ' Selects Campo elements directly under the DatiCampiFeatureCatastali root whose
            ' NomeFeature child equals the feature name. The name is placed inside single quotes
            ' in the expression.
            CampiNodes = mainnode.SelectNodes("/DatiCampiFeatureCatastali/Campo[NomeFeature='" & NomeF & "']")
            For Each node In CampiNodes
                ' ReDim Preserve can only grow the last dimension. So the five attributes are rows
                ' (0 name, 1 type, 2 unit, 3 description, 4 domain) and each field is a column;
                ' after the third field the array is (4, 2).
                ReDim Preserve tempArray(4, i)
                tempArray(0, i) = node("NomeCampo").InnerText
                tempArray(1, i) = node("TipoDato").InnerText
                tempArray(2, i) = node("UnitàMisura").InnerText
                tempArray(3, i) = node("Descrizione").InnerText
                tempArray(4, i) = node("Dominio").InnerText
                i = i + 1
            Next
            ' The array is returned before Finally clears the local. With no matching nodes it is
            ' still Nothing at this point.
            Return tempArray
        Catch ex As Exception
            logger.Error("Errore: nella ricerca (per i metadata) dei campi della feature: " & NomeF & ";  (funzione CaricaDatiCampi): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella ricerca (per i metadata) dei campi della feature: " & NomeF & "; " & ex.Message)
            Return Nothing
        Finally
            tempArray = Nothing
            CampiNodes = Nothing
            mainnode = Nothing
        End Try

    End Function


    Private Function CaricoXmlFeature() As XmlDocument
        Dim xmlfile As XmlDocument

        xmlfile = New XmlDocument()
        ' With no resolver, Load does not fetch external DTDs or entities referenced by the file.
        xmlfile.XmlResolver = Nothing
        Try
            xmlfile.Load(pathXmlfeature)
            Return xmlfile
        Catch ex As Exception
            logger.Error("Errore: nel caricamento del file xml con le Feature  (funzione CaricoXmlFeature): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel caricamento del file xml con le Feature: " & ex.Message)
            Return Nothing
        Finally
            xmlfile = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same loading pattern as CaricoXmlFeature, applied to the field file; it returns Nothing
    ''' after logging on any failure.
    ''' </summary>
    Private Function CaricoXmlCampi() As XmlDocument
        Dim xmlfile As XmlDocument

        xmlfile = New XmlDocument()
        xmlfile.XmlResolver = Nothing
        Try
            xmlfile.Load(pathXmlCampi)
            Return xmlfile
        Catch ex As Exception
            logger.Error("Errore: nel caricamento del file xml coi dati dei Campi (funzione CaricoXmlCampi): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nel caricamento del file xml coi dati dei Campi: " & ex.Message)
            Return Nothing
        Finally
            xmlfile = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates a new folder under the given path, then writes one file per key in the Hashtable's
    ''' own enumeration order. The parameter is passed by reference to creaCartellaMeta, so it ends
    ''' up holding the suffixed name. An exception escaping GeneroXml, such as failing to create the
    ''' file, stops the loop, and later features are not written.
    ''' </summary>
    Public Sub generaMetadata(ByVal datiXml As Hashtable, ByVal ParthPerCartM As String)
        Dim nome As String
        Dim iter As IEnumerator

        Try
            creaCartellaMeta(ParthPerCartM)

            iter = datiXml.Keys.GetEnumerator()
            While iter.MoveNext
                nome = iter.Current
                ' Item returns Object, which is converted implicitly to DatiXmlMetadato for
                ' GeneroXml.
                GeneroXml(datiXml.Item(nome), ParthPerCartM)

            End While
        Catch ex As Exception
            logger.Error("Errore: nella creazione metadata xml (funzione generaMetadata): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella creazione dei Metadata: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' On failure it only logs, so generaMetadata still goes on and tries to write into a folder
    ''' that may not exist.
    ''' </summary>
    Private Sub creaCartellaMeta(ByRef pathsh As String)
        Dim Dir As DirectoryInfo
        Dim cont As Int32 = 0

        Try
            ' The suffix accumulates because pathsh is reassigned: "Meta" becomes "Meta_1", then
            ' "Meta_1_2", then "Meta_1_2_3". The caller writes into the folder finally created.
            If System.IO.Directory.Exists(pathsh) Then
                Do
                    cont = cont + 1
                    pathsh = pathsh & "_" & cont
                Loop Until Not System.IO.Directory.Exists(pathsh)
            End If
            ' CreateDirectory also creates any missing parent folders on the path.
            Dir = IO.Directory.CreateDirectory(pathsh)
        Catch ex As Exception
            logger.Error("Errore: nella creazione cartella per metadata xml (funzione creaCartellaMeta): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella creazione cartella Metadata: " & ex.Message)
        Finally
            Dir = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Writes the record as an indented XML document with a fixed layout. Literal texts are mixed
    ''' with the record's values, and several sections are nested and then closed by runs of
    ''' WriteEndElement.
    ''' </summary>
    Private Sub GeneroXml(ByVal dati As DatiXmlMetadato, ByVal pathCartella As String)
        Dim k As Integer
        ' The file name is the feature name plus ".xml". Names are unique as Hashtable keys, but
        ' they must also be valid as file names.
        Dim fileToGen As String = pathCartella & "\" & dati.NomeFeature & ".xml"
        ' Constructed outside the Try, so an error opening the file reaches generaMetadata's
        ' handler. A Nothing encoding makes XmlTextWriter write UTF-8.
        Dim swXml As New XmlTextWriter(fileToGen, Nothing)
        Dim dirittiUso As String
        Dim cessioneUso As String
        Try
            swXml.Formatting = Formatting.Indented
            swXml.WriteStartDocument()
            swXml.WriteStartElement("DatiFeature")
            swXml.WriteStartElement("Identificazione")
            swXml.WriteStartElement("Titolo")
            swXml.WriteString(dati.NomeFeature)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Titolo_Alternativo")
            swXml.WriteString(dati.SpiegazioneFeature)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Collezione")
            swXml.WriteString("Cartografia catastale")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Abstract")
            swXml.WriteString(dati.Abstract)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Tipologia")
            swXml.WriteString("Dato cartografico con componente alfanumerica")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Lingua")
            swXml.WriteString("italiano")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Sistema_di_Riferimento")
            ' The same reference-system value is written again under Coordinate.
            swXml.WriteString(dati.SistRiferim)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Stato_di_Avanzamento")
            swXml.WriteString("Completo")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Soggetti_Coinvolti")
            swXml.WriteStartElement("Soggetto")
            swXml.WriteStartElement("Nome")
            swXml.WriteString("Regione Autonoma Friuli Venezia Giulia")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Ruolo")
            swXml.WriteString("Distribuzione del dato")
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            swXml.WriteStartElement("Soggetto")
            swXml.WriteStartElement("Nome")
            swXml.WriteString("Agenzia del Territorio")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Ruolo")
            swXml.WriteString("Proprietà e produzione del dato")
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            swXml.WriteStartElement("Soggetto")
            swXml.WriteStartElement("Nome")
            swXml.WriteString("Dalbeno S.p.A.")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Ruolo")
            swXml.WriteString("Produzione della banca dati e conversione del sistema di riferimento cartografico")
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            ' These two lines close Soggetti_Coinvolti and then Identificazione, so Parole_chiave
            ' becomes a direct child of DatiFeature.
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            swXml.WriteStartElement("Parole_chiave")
            ' Writes one Parola_Chiave per element produced by the comma split in FormazioneHash,
            ' keeping any surrounding spaces.
            For k = 0 To UBound(dati.ParoleChiave)
                swXml.WriteStartElement("Parola_Chiave")
                swXml.WriteString(dati.ParoleChiave(k))
                swXml.WriteEndElement()
            Next
            swXml.WriteEndElement()
            swXml.WriteStartElement("Rappresentazione_spaziale")
            swXml.WriteStartElement("Tipologia")
            swXml.WriteString("Vettoriale")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Scala")
            ' Scala and NumRecord, like the coordinates and dataScaricoCXF below, are not assigned
            ' anywhere in this class.
            swXml.WriteString(dati.Scala)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Tipologia_spaziale")
            swXml.WriteString(dati.TipoGeom)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Numero_di_geometrie")
            swXml.WriteString(dati.NumRecord)
            swXml.WriteEndElement()
            ' Closes Rappresentazione_spaziale.
            swXml.WriteEndElement()
            swXml.WriteStartElement("Metadati")
            swXml.WriteStartElement("Lingua")
            swXml.WriteString("Italiano")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Data")
            swXml.WriteString("20091010")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Soggetti_coinvolti")
            swXml.WriteStartElement("Soggetti")
            swXml.WriteStartElement("Nome")
            swXml.WriteString("Dalbeno S.p.A.")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Ruolo")
            swXml.WriteString("Autore")
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            ' Together with the two lines above, this closes Soggetti, Soggetti_coinvolti and
            ' Metadati in that order.
            swXml.WriteEndElement()
            swXml.WriteStartElement("Vincoli")
            dirittiUso = "In base a quanto stabilito nella Circolare n.7 del 15.12.2006 del Direttore Generale dell'Agenzia del Territorio  l'utilizzo, anche parziale, delle informazioni catastali, è consentito esclusivamente in relazione agli scopi istituzionali degli Enti richiedenti, nel rispetto di quanto previsto dalla normativa vigente in materia di protezione dei dati personali, nonchè in materia di riutilizzazione dei dati e delle informazioni catastali"
            cessioneUso = "Le informazioni catastali devono essere conservate e custodite in conformità a quanto stabilito  dagli art.51 e 71 del decreto legislativo del 7 marzo 2005 n. 82 e successive modificazioni e nel rispetto delle regole di cui al 'Disciplinare tecnico in materia di misure minime di sicurezza' pubblicato in allegato al D.L.196/03. I dati catastali vanno utilizzati in conformità agli scopi istituzionali per i quali sono forniti e nel rispetto della normativa vigente. L'Ente non può consentire l'accesso o l'utilizzo diretto o indiretto delle informazioni da parte di altri soggetti."
            swXml.WriteStartElement("Classificazione")
            swXml.WriteString(dirittiUso)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Indicazioni_per_utilizzo")
            swXml.WriteString(cessioneUso)
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            swXml.WriteStartElement("Distribuzione_e_formati")
            swXml.WriteStartElement("Formato_di_distribuzione")
            swXml.WriteString("Geomedia Access (.mdb), AutoCAD DXF (.dxf), Shapefile (.shp, .shx, .dbf)")
            swXml.WriteEndElement()
            swXml.WriteStartElement("Frequenza_di_aggiornamento")
            ' Writes the element with empty text content.
            swXml.WriteString("")
            swXml.WriteEndElement()

            swXml.WriteEndElement()
            swXml.WriteStartElement("Attributi")
            ' Iterates the five parallel field arrays, which FormazioneHash sized identically, so
            ' k is valid in each of them.
            For k = 0 To UBound(dati.Campi)
                swXml.WriteStartElement("Attributo")
                swXml.WriteStartElement("Nome")
                swXml.WriteString(dati.Campi(k))
                swXml.WriteEndElement()
                swXml.WriteStartElement("Tipo_di_dato")
                swXml.WriteString(dati.TipoDatoCampi(k))
                swXml.WriteEndElement()
                swXml.WriteStartElement("Unità_di_misura")
                swXml.WriteString(dati.UnitaMisuraCampi(k))
                swXml.WriteEndElement()
                swXml.WriteStartElement("Dominio")
                swXml.WriteString(dati.DominioCampi(k))
                swXml.WriteEndElement()
                swXml.WriteStartElement("Descrizione")
                swXml.WriteString(dati.DescrizioneCampi(k))
                swXml.WriteEndElement()
                swXml.WriteEndElement()
            Next
            swXml.WriteEndElement()
            swXml.WriteStartElement("Estensione_temporale")
            swXml.WriteStartElement("Validità")
            ' The value is prefixed with "Al ", which gives text of the form "Al " followed by the
            ' date.
            swXml.WriteString("Al " & dati.dataScaricoCXF)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Creazione")
            swXml.WriteString(dati.DataCreazionemdb)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Pubblicazione")
            swXml.WriteString(dati.DataCreazionemdb)
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            swXml.WriteStartElement("Estensione_Geografica")
            swXml.WriteStartElement("Ambito_Territoriale")
            swXml.WriteString(dati.Comune)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Coordinate")
            swXml.WriteStartElement("Sistema_di_Riferimento")
            swXml.WriteString(dati.SistRiferim)
            swXml.WriteEndElement()
            swXml.WriteStartElement("Nord")
            ' CInt rounds to the nearest integer with halves going to the even one: 1234.5 gives
            ' "1234" and 1235.5 gives "1236". A value outside the Integer range throws
            ' OverflowException, which is caught, and the file is left unfinished.
            swXml.WriteString(CStr(CInt(dati.Nord)))
            swXml.WriteEndElement()
            swXml.WriteStartElement("Sud")
            swXml.WriteString(CStr(CInt(dati.Sud)))
            swXml.WriteEndElement()
            swXml.WriteStartElement("Est")
            swXml.WriteString(CStr(CInt(dati.Est)))
            swXml.WriteEndElement()
            swXml.WriteStartElement("Ovest")
            swXml.WriteString(CStr(CInt(dati.Ovest)))
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            swXml.WriteEndElement()
            ' Closes the DatiFeature root, so WriteEndDocument finds nothing left open.
            swXml.WriteEndElement()
            swXml.WriteEndDocument()
            swXml.Flush()
            swXml.Close()
        Catch ex As Exception
            logger.Error("Errore: nella scrittura del metadato xml: " & dati.NomeFeature & " (funzione GeneroXml): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella scrittura del metadato xml: " & dati.NomeFeature & ex.Message)
        Finally
            ' Also runs after a failure partway through, so the file handle is released. Any
            ' partially written file stays on disk.
            swXml.Close()
            fileToGen = Nothing
            swXml = Nothing
        End Try
    End Sub
End Class
End Namespace
