' Reads one cadastral CXF text file line by line and turns each record it recognises into a typed
' object, which a matching writer class then stores in MapInfo tables. LeggiCXF first calls
' Gestione_Header for the three header lines. It then scans for keyword lines (BORDO, TESTO,
' SIMBOLO, FIDUCIALE and LINEA, each also with a trailing backslash for external elements, plus
' RIFERIMENTO_RASTER and LIBRETTO) and passes each one to a Lettura reader that consumes the
' record's own lines and to a Scrivi method that writes it. Coordinates go through Conversione
' with datiCXF.Origine unless the map is already in the target system or the output is Cassini.
' When CreaCXFGB is set, a parallel copy of the file with converted coordinates goes to fileC_GB.
' The shared datiCXF object collects counters and flags across all calls, hashMetadata collects
' scales and bounding boxes per table, and ScriviReport turns the counters into one CSV line once
' reading is done.
Imports MapInfo
Imports System.Math
Imports log4net
Imports System.Xml
Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities

Namespace business
''' <summary>
''' One instance serves one CXF file. The file numbers, the line counter contalinee, the placeholder
''' counter inull and the external-element flags live in fields and are carried from one method to
''' the next, and contalinee and inull only ever grow after the constructor. Callers set General,
''' CreaCXFGB, the metadata table and datiCXF, then call LeggiCXF and finally returnReport.
''' </summary>
Public Class LetturaCXF

    ''' <summary>
    ''' Must be set before LeggiCXF. When it is True and the output system is not Cassini, every
    ''' line read from fileC is also written to fileC_GB. Non-coordinate lines are copied as read;
    ''' coordinate lines are replaced by their converted values, or by empty lines when they could
    ''' not be read, so the copy keeps one line for each source line.
    ''' </summary>
    Public CreaCXFGB As Boolean

    '------------------------------------------------------------------
    'General
    '   nome:General
    '   tipo:DatiPerComune
    '   utilizzo: super classe contenente le informazioni comuni che 
    '             servono a questa classe
    '------------------------------------------------------------------
    Public General As objects.DatiPerComune

    '------------------------------------------------------------------
    'filelogcomune
    '   nome:filelogcomune
    '   tipo:integer
    '   utilizzo: variabile intera per la scrittura in file log
    '------------------------------------------------------------------
    Public filelogcomune As Integer

    '------------------------------------------------------------------
    'IDmappa
    '   nome:IDmappa
    '   tipo:string
    '   utilizzo: variabile per memorizzare l'ID MAPPA
    '------------------------------------------------------------------
    Private IDmappa As String


    '------------------------------------------------------------------
    'NomeMappa
    '   nome:NomeMappa
    '   tipo:string
    '   utilizzo: variabile per memorizzare il nome della Mappa
    '------------------------------------------------------------------
    Private NomeMappa As String


    '------------------------------------------------------------------
    'Testo_Esterno
    '   nome:Testo_Esterno
    '   tipo:boolean
    '   utilizzo: variabile per identificare i testi interni ed 
    '             esterni
    '------------------------------------------------------------------
    Private Testo_Esterno As Boolean

    '------------------------------------------------------------------
    'Simbolo_Esterno
    '   nome:Simbolo_Esterno
    '   tipo:boolean
    '   utilizzo: variabile per identificare i simboli interni ed 
    '             esterni
    '------------------------------------------------------------------
    Private Simbolo_Esterno As Boolean

    '------------------------------------------------------------------
    'Fiduciale_Esterno
    '   nome:Fiduciale_Esterno
    '   tipo:boolean
    '   utilizzo: variabile per identificare i fiduciali interni ed 
    '             esterni
    '------------------------------------------------------------------
    Private Fiduciale_Esterno As Boolean

    '------------------------------------------------------------------
    'Linea_Esterno
    '   nome:Linea_Esterno
    '   tipo:boolean
    '   utilizzo: variabile per identificare le linee interne ed 
    '             esterne
    '------------------------------------------------------------------
    Private Linea_Esterno As Boolean


    '------------------------------------------------------------------
    'fileC
    '   nome:fileC
    '   tipo:Integer
    '   utilizzo: file cxf in lettura
    '------------------------------------------------------------------
    Private fileC As Integer

    '------------------------------------------------------------------
    'fileC_GB
    '   nome:fileC_GB
    '   tipo:Integer
    '   utilizzo: file che contiene il file cxf nel sistema di riferimento convertito
    '------------------------------------------------------------------
    Private fileC_GB As Integer

    '------------------------------------------------------------------
    'contalinee
    '   nome:contalinee
    '   tipo:long
    '   utilizzo: contatore delle linee lette
    '------------------------------------------------------------------
    Private contalinee As Long

    '------------------------------------------------------------------
    'nomefile
    '   nome:nomefile
    '   tipo:string
    '   utilizzo: Variabile contenente il nome del file cxf letto
    '------------------------------------------------------------------
    Private Nomefile As String

    '------------------------------------------------------------------
    'Conversione
    '   nome:Conversione
    '   tipo:oggetto
    '   utilizzo: oggetto di tipo conversione
    '------------------------------------------------------------------
    Private Conversione As utilities.Conversione

    '------------------------------------------------------------------
    'impostazioniOrigini
    '   nome:impostazioniOrigini
    '   tipo:XmlDocument
    '   utilizzo: Documento XML contenente la lista dei trasformazioni
    '------------------------------------------------------------------
    Private impostazioniOrigini As XmlDocument

    '------------------------------------------------------------------
    'FileFogliGB
    '   nome:fileFogliGB
    '   tipo:XmlDocument
    '   utilizzo: Documento XML contenente la lista dei fogli Gauss
    '------------------------------------------------------------------
    Private fileFogliGB As XmlDocument


    '------------------------------------------------------------------
    'HashMetadata
    '   nome:hashMetadata
    '   tipo:Hashtable
    '   utilizzo: Tabella di HASH contenente tutti i metadata delle mappe da
    '             importare
    '------------------------------------------------------------------
    Private hashMetadata As Hashtable

    '------------------------------------------------------------------
    'DatiCxf
    '   nome:datiCXF
    '   tipo:InfoCXF
    '   utilizzo:Oggetto contenente le info legate al file CXF
    '------------------------------------------------------------------
    Private datiCXF As objects.InfoCXF

    '------------------------------------------------------------------
    'PathCXFVecchi
    '   nome:PathCXFVecchi
    '   tipo:String
    '   utilizzo:Stringa contenente il percorso dove verranno archiviate 
    '            le tabelle, le mappe, ecc.
    '------------------------------------------------------------------
    Private PathCXFvecchi As String

    '------------------------------------------------------------------
    'INull
    '   nome:INull
    '   tipo:Integer
    '   utilizzo:variabile intera per la gestione dei nomi null del cxf
    '------------------------------------------------------------------
    Private inull As Integer

    '------------------------------------------------------------------
    'RiferimentoOut
    '   nome:RiferimentoOut
    '   tipo:TipoSistemaRiferimento (enumerazione)
    '   utilizzo:Variabile per la definizione da che tipo di sistema di riferimento
    '            a che tipo di sistema di riferimento bisogna convertire
    '------------------------------------------------------------------
    Private RiferimentoOut As talsatorEnums.TipoSistemaRiferimento


#Region " Property "

    ''' <summary>
    ''' Proprietà che imposta l'hash dei metadata
    ''' </summary>
    Sub SetHash(ByVal ohash As Hashtable)
        ' Must be called before LeggiCXF. Gestione_Header appends the scale to every entry, and
        ' each writer's bounding box is merged into the entries in place. The table keeps the
        ' reference passed in here.
        hashMetadata = ohash
    End Sub

    ''' <summary>
    ''' Funzione che ritorna l'hash dei metadata
    ''' </summary>
    Function getHash() As Hashtable
        ' Returns the same Hashtable reference held by the field. After LeggiCXF its entries carry
        ' the scale list built by AggiornoScalaMetadata and the extents and record counts merged
        ' by RettangoloIngombro.
        getHash = hashMetadata
    End Function

    ''' <summary>
    ''' Proprietà che imposta i dati di cxf
    ''' </summary>
    Sub SetDatiCXF(ByVal odati As objects.InfoCXF)
        ' Must be set before LeggiCXF, because the header, every reader and the report read and
        ' change this object. Each writer hands back its own datiCXF, which then replaces the
        ' field.
        datiCXF = odati
    End Sub

    ''' <summary>
    ''' Funzione che ritorna i dati del cxf
    ''' </summary>
    Function getDatiCXF() As objects.InfoCXF
        ' After LeggiCXF and returnReport this holds the final counters, including the internal
        ' counts that ScriviReport derives as total minus external.
        getDatiCXF = datiCXF
    End Function

#End Region

    ''' <summary>
    ''' Costruttore della classe di estrazione dei dati da CXF
    ''' </summary>
    Sub New(ByVal _fileCGB As Integer, ByVal _fileC As Integer, ByVal namefile As String, ByVal RiferimOut As talsatorEnums.TipoSistemaRiferimento)
        ' Both file numbers must already be open: fileC for input and, when CreaCXFGB will be set,
        ' fileC_GB for output. namefile is compared with the map name in the second header line
        ' and appears in every log message.
        fileC = _fileC
        fileC_GB = _fileCGB
        Conversione = New utilities.Conversione
        Nomefile = namefile
        ' inull numbers the placeholder names given to empty border codes, texts, raster names and
        ' libretto protocols. It is shared by all of them and keeps growing for the whole file.
        inull = 0
        ' With eCassini as output no coordinate is converted and the copy file is never written;
        ' every Converti call and every PrintLine to fileC_GB tests this value.
        RiferimentoOut = RiferimOut
    End Sub

    ''' <summary>
    ''' Procedura pubblica che richiama le procedure di lettura del cxf
    ''' </summary>
    ''' <remarks></remarks>
    Public Function LeggiCXF() As Boolean
        ' General must be assigned before this call, because the log file number and both XML
        ' documents are taken from it here. Since these lines sit outside the Try block, a missing
        ' General raises an exception to the caller instead of returning False.
        filelogcomune = General.FileLOG
        impostazioniOrigini = General.XmlOriginiComune
        fileFogliGB = General.XmlFogliGB

        ' The converter writes its messages to the same log file as this reader.
        Conversione.filelog = filelogcomune
        ' The header must be read first. It consumes the first three lines and sets NomeMappa, the
        ' Fondiario and QuadroUnione flags and the scale, which the BORDO classification and the
        ' report depend on. Its result is always True, so reading goes on even after a bad header.
        Gestione_Header()

        Dim strLineaLetta As String
        Dim _scr As String
        Dim myBordo As objects.Caratt_bordo
        Dim myTesto As objects.Caratt_Testo
        Dim mytestoEst As objects.Caratt_Testo
        Dim mySimbolo As objects.Caratt_Simbolo
        Dim mySimboloEst As objects.Caratt_Simbolo
        Dim myFiduciale As objects.Caratt_Fiduciale
        Dim myFiduciale_Est As objects.Caratt_Fiduciale
        Dim myLinea As objects.Caratt_Linea
        Dim myLineaEst As objects.Caratt_Linea
        Dim myRifRaster As objects.Caratt_Raster
        Dim Mylibretto As objects.Caratt_libretto

        Try
            'ciclo la lettura del file per riga
            While (Not EOF(fileC))

                'Acquisizione linea in input
                strLineaLetta = LineInput(fileC)
                ' contalinee counts every physical line read, here and in each reader. Log
                ' messages use it to point at a line, LetturaBordo uses it to spot the first
                ' border, and it appears in the report as the file's line count.
                contalinee = contalinee + 1

                'Trim della linea letta
                _scr = strLineaLetta.Trim

                ' The main loop copies every line it reads unchanged into the copy file, including
                ' keyword lines and lines that match no keyword. The readers copy their own lines
                ' and swap coordinates for converted values.
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, strLineaLetta)
                End If

                ' Matching is done on the whole trimmed line. A line carrying extra text after a
                ' keyword matches no case and is skipped. Each reader consumes exactly the lines
                ' its record layout defines, so the next line read here is expected to be the
                ' following keyword.
                Select Case _scr
                    'BORDO
                    Case "BORDO"
                        ' LetturaBordo returns Nothing when an exception occurred while reading,
                        ' or when a quadro d'unione border has no conversion origin; in both cases
                        ' nothing is written for it.
                        myBordo = LetturaBordo()

                        If Not IsNothing(myBordo) Then
                            ' ScritturaBORDO checks the Scrivere flag itself, so a border with a
                            ' missing count or vertex coordinate is read but not stored.
                            ScritturaBORDO(myBordo)

                            'caso particolare solo per i bordi di tipo 1 che sono i confini foglio
                            'se riferimento in uscita è gaussbaoga vado a fare il confronto tra le
                            'aree
                            If myBordo.Tipo = 1 And RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then
                                ' Type 1 borders are sheet boundaries. For Gauss-Boaga output the
                                ' percentage difference between their converted and original areas
                                ' is stored for the report. With several type 1 borders in one
                                ' file, each one overwrites the value and the last one is
                                ' reported.
                                datiCXF.rapportoAree = ConfrontoAreeCSGB(myBordo)
                            End If

                        End If
                        'TESTO
                    Case "TESTO"
                        ' The flag is a field that LetturaTESTO copies into the text object, so it
                        ' must be set before the reader runs.
                        Testo_Esterno = False
                        myTesto = LetturaTESTO()

                        If Not IsNothing(myTesto) Then
                            ScriviTesto(myTesto)
                        End If

                        'TESTO ESTERNO
                    Case "TESTO\"
                        Testo_Esterno = True
                        ' Only external elements are counted here, because each reader increments
                        ' the total for both kinds. ScriviReport later takes the internal count as
                        ' total minus external.
                        datiCXF.NtestiEsterni = datiCXF.NtestiEsterni + 1
                        mytestoEst = LetturaTESTO()

                        If Not IsNothing(mytestoEst) Then
                            ScriviTesto(mytestoEst)
                        End If
                        'SIMBOLO 
                    Case "SIMBOLO"
                        Simbolo_Esterno = False
                        mySimbolo = LetturaSIMBOLO()

                        If Not IsNothing(mySimbolo) Then
                            ScriviSimbolo(mySimbolo)
                        End If
                        'SIMBOLO ESTERNO
                    Case "SIMBOLO\"
                        ' LetturaSIMBOLO resets Simbolo_Esterno to False in its Finally block, so
                        ' this value lasts for one symbol only.
                        Simbolo_Esterno = True
                        datiCXF.NsimboliEsterni = datiCXF.NsimboliEsterni + 1
                        mySimboloEst = LetturaSIMBOLO()

                        If Not IsNothing(mySimboloEst) Then
                            ScriviSimbolo(mySimboloEst)
                        End If
                        'PUNTO FIDUCIALE
                    Case "FIDUCIALE"
                        Fiduciale_Esterno = False
                        myFiduciale = LetturaFIDUCIALE()

                        If Not IsNothing(myFiduciale) Then
                            ScriviFiduciale(myFiduciale)
                        End If
                        'PUNTO FIDUCIALE
                    Case "FIDUCIALE\"
                        Fiduciale_Esterno = True
                        ' External fiducials are counted before reading, so a fiducial whose
                        ' record fails is still included in NfiducialiEsterni.
                        datiCXF.NfiducialiEsterni = datiCXF.NfiducialiEsterni + 1
                        myFiduciale_Est = LetturaFIDUCIALE()

                        If Not IsNothing(myFiduciale_Est) Then
                            ScriviFiduciale(myFiduciale_Est)
                        End If
                        'LINEA
                    Case "LINEA"
                        Linea_Esterno = False
                        myLinea = LetturaLINEA()

                        If Not IsNothing(myLinea) Then
                            ScriviLinea(myLinea)
                        End If
                        'LINEA 
                    Case "LINEA\"
                        Linea_Esterno = True
                        ' As for the other external elements, this counter only grows, and
                        ' ScriviReport subtracts it from the total Nlinea to get the internal
                        ' lines.
                        datiCXF.NlineeEsterne = datiCXF.NlineeEsterne + 1
                        myLineaEst = LetturaLINEA()

                        If Not IsNothing(myLineaEst) Then
                            ScriviLinea(myLineaEst)
                        End If

                        'LINEA RIFERIMENTO_RASTER
                    Case "RIFERIMENTO_RASTER"
                        ' A raster reference always consumes nine lines: the name line plus four
                        ' corner pairs.
                        myRifRaster = LetturaRIF_RASTER()
                        If Not IsNothing(myRifRaster) Then
                            ScriviRaster(myRifRaster)
                        End If

                        'LIBRETTO
                    Case "LIBRETTO"
                        ' A libretto is read and written like a line record, but it starts with a
                        ' protocol line.
                        Mylibretto = LetturaLIBRETTO()
                        If Not IsNothing(Mylibretto) Then
                            ScriviLibretto(Mylibretto)
                        End If
                End Select
            End While
            ' Reaching end of file is the only normal way out of the loop. Readers and writers
            ' catch their own exceptions, so a failing element is logged and the loop moves on.
            ' False comes back only when an exception is raised directly in this method, for
            ' example by EOF or LineInput on an unusable fileC, or by a missing datiCXF when an
            ' external counter is incremented.
            Return True
        Catch ex As Exception
            ' As in every handler of this class, the error goes both to log4net and to the log
            ' file number taken from General.
            logger.Error("Errore lettura del file cxf " & Nomefile & " (funzione LeggiCXF): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nella lettura del file cxf " & Nomefile & _
                      ";" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funzione che determina se il nome della mappa, i geometri o la particella sono già wgs84
    ''' serve per non fare le trasformazioni come Pregeo4Web
    ''' ritorna TRUE se la mappa non è convertita nel formato wgs84 e quindi è necessaro
    ''' effettuare la ricerca del parametro di trasformazione da utilizzare
    ''' </summary>
    Private Function OriginePerConversione(ByVal codmap As String) As Boolean
        Try
            ' True means conversion can go ahead: either the map is already in the target system
            ' and needs no origin, or an origin was found and stored in datiCXF.Origine. False
            ' makes LetturaBordo drop the border.
            OriginePerConversione = False
            'qui verifico se devo fare la conversione
            If datiCXF.MappaGiàGB = False Then
                'definisco l'origine da cui partire per tutte le conversioni
                '(sempre all'interno del comune) - CALCOLO ORIGINE PER MAPPA
                If logger.IsInfoEnabled = True Then
                    logger.Info("Ricerca paramentri origine per " & codmap & "; " & Now)
                End If
                ' The border code is the lookup key in the XML origin list for the requested
                ' output system. Every later Converti call in this file uses the Origine stored
                ' here until the next border of a quadro d'unione replaces it.
                datiCXF.Origine = Conversione.RecuperaParametriOrigini(codmap, impostazioniOrigini, RiferimentoOut)
                'se non ho trovato nessun parametro devo scrivere il log
                If datiCXF.Origine Is Nothing Then
                    PrintLine(filelogcomune, "Attenzione1: non è stata tovata l'origine per la conversione di " & codmap & " del file " & Nomefile & "")
                    logger.Warn(" non è stata tovata l'origine per la conversione di " & codmap & " del file " & Nomefile & "")
                    ' A missing origin is logged as a warning rather than an error. Only this
                    ' border is dropped and the rest of the file is still read.
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            logger.Error("Errore recupero origine per " & codmap & " (funzione OriginePerConversione): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: recupero origine per " & codmap & "; " & ex.Message)
            ' Any exception during the lookup is treated like a missing origin, so the border is
            ' dropped.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gestione della lettura delle 3 righe di testata
    ''' </summary>
    ''' <remarks>
    ''' Prima riga del cxf:
    '''     'strLineaLetta(0)=nome mappa 'MAPPA' oppure 'MAPPA FONDIARIO' o 'QUADRO D'UNIONE'
    '''     'strLineaLetta(1)=nome della mappa(MAPPA A000,....,etc) mappe M000,...M999 nord, 
    '''                        nord  L000;L999 Centro, centro Z000;Z999 sud 
    '''     'strLineaLetta(2)=scala mappa; per i quadri d'unione ci sono due decimali dopo il punto
    '''                        ed hanno scale generalmente di valore: 1 2000, 1 4000, questi numeri
    '''                        indicano il fattore moltiplicativo per ridurre il formato delle mappe 
    '''                        sviluppate (composte da piu'sezioni) da 1 mm sul supporto a 2000 o 4000
    '''                        mm a terra a seconda della scala del disegno 
    ''' </remarks>
    Private Function Gestione_Header() As Boolean
        ' strLineaLetta keeps the raw line for the copy file, while the trimmed text goes into
        ' strLineaLettaTrim for the checks.
        Dim strLineaLetta As String
        Dim strLineaLettaTrim(2) As String
        Dim cont As Integer
        Dim separatore As String
        Dim posizionedecimale As Integer
        Dim DaScrivereIntestazione As Boolean
        Dim DaScN As Boolean
        Dim DaSca As Boolean
        Dim NomeFileAtteso As String
        Dim NomeMapatemp As String

        ' All three header lines are read before any check. If a read fails, the remaining array
        ' entries stay Nothing; the later blocks each have their own Try, so they log their
        ' problem instead of stopping.
        Try
            'leggo e salvo le tre righe iniziali del cxf
            For cont = 0 To 2
                ' Acquisizione linea in input come stringa di lunghezza fissa
                strLineaLetta = LineInput(fileC)
                strLineaLettaTrim(cont) = strLineaLetta.Trim
                contalinee = contalinee + 1

                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    ' Header lines go to the copy file unchanged, because they hold no
                    ' coordinates.
                    PrintLine(fileC_GB, strLineaLetta)
                End If
            Next
        Catch ex As Exception
            logger.Error("Errore caricamento header " & Nomefile & " (funzione Gestione_Header): " & _
                ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: caricamento header " & Nomefile)
        End Try

        Gestione_Header = False
        DaScN = False
        DaSca = False
        DaScrivereIntestazione = False

        Try
            ' Only these three first-line values are accepted. Anything else is logged, but the
            ' file is still read, and Fondiario and QuadroUnione keep whatever values datiCXF
            ' already had.
            If strLineaLettaTrim(0) = "MAPPA" Or strLineaLettaTrim(0) = "MAPPA FONDIARIO" Or _
                strLineaLettaTrim(0) = "QUADRO D'UNIONE" Then
                DaScN = True
                If strLineaLettaTrim(0) = "MAPPA FONDIARIO" Then
                    ' Fondiario changes the BORDO classification: codes starting with S or A count
                    ' as roads or water only on this kind of map.
                    datiCXF.Fondiario = True
                Else
                    datiCXF.Fondiario = False
                End If
                If strLineaLettaTrim(0) = "QUADRO D'UNIONE" Then
                    ' QuadroUnione makes LetturaBordo look up a conversion origin for each border
                    ' code, and it changes how the scale line below is parsed.
                    datiCXF.QuadroUnione = True
                Else
                    datiCXF.QuadroUnione = False
                End If
            Else
                PrintLine(filelogcomune, "Attenzione: Prima riga dell'header ha nome non valido " & Nomefile)
            End If
        Catch ex As Exception
            logger.Error("Errore nome non valido in prima riga header " & Nomefile & " (funzione Gestione_Header): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: Prima riga dell'header ha nome non valido " & Nomefile)
        End Try

        Try
            'Memorizzazione del nome della mappa contenuto nella prima parte della
            '2a riga dell'header del cxf
            NomeMappa = strLineaLettaTrim(1)
            'definisco il nome atteso del file
            'Verificò che il nome del file corrisponda con quello letto nella seconda riga del cxf
            NomeFileAtteso = (strLineaLettaTrim(1) & ".CXF")
            NomeMapatemp = (strLineaLettaTrim(1) & ".cxf")
            ' The map name in the second line has to equal the file name with an upper-case or
            ' lower-case extension. For example, a map named MAP matches MAP.CXF and MAP.cxf but
            ' not MAP.Cxf. NomeMappa is set in any case, and LetturaBordo uses it to recognise the
            ' sheet boundary.
            If (NomeFileAtteso = Nomefile) Or NomeMapatemp = Nomefile Then
                DaSca = True
            End If
        Catch ex As Exception
            logger.Error("Errore nome mappa non valido in seconda riga header " & Nomefile & " (funzione Gestione_Header): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nome mappa nella seconda riga dell'header non valida " & Nomefile & "; " & ex.Message)
        Finally
            NomeFileAtteso = Nothing
        End Try
        Try
            'Memorizzazione della scala mappa dalla terza riga dell'header del cxf
            If datiCXF.QuadroUnione = False Then
                ' For ordinary maps only the part before the first dot is kept, so 1000.00 gives
                ' 1000. A value with no dot, or with the dot in first position, is converted
                ' whole.
                posizionedecimale = strLineaLettaTrim(2).IndexOf(".")
                If posizionedecimale > 0 Then
                    datiCXF.Scala = CInt(strLineaLettaTrim(2).Substring(0, posizionedecimale))
                Else
                    datiCXF.Scala = CInt(strLineaLettaTrim(2))
                End If
            Else
                ' For a quadro d'unione the whole string, decimals included, goes to CInt, which
                ' rounds to an integer.
                datiCXF.Scala = CInt(strLineaLettaTrim(2)) 'Mod. del 22/09/2011
            End If

            ' The scale is appended to the metadata of every table, so SetHash must have been
            ' called already. If the conversion above throws, this call is skipped together with
            ' the rest of the block.
            AggiornoScalaMetadata(datiCXF.Scala.ToString.Trim)
        Catch ex As Exception
            logger.Error("Errore scala non valida in terza riga  header " & Nomefile & " (funzione Gestione_Header): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: scala della mappa cartacea, indicata nella Terza riga dell'header, non valida " & _
                Nomefile & "; " & ex.Message)
        Finally
            separatore = Nothing
            posizionedecimale = 0
            strLineaLetta = Nothing
            strLineaLettaTrim = Nothing
            DaScN = False
            DaSca = False
            DaScrivereIntestazione = False
            NomeMapatemp = Nothing
        End Try

        ' Always True. Header problems show up only in the logs and never stop LeggiCXF.
        Return True
    End Function

    ''' <summary>
    ''' Funzione che consente di leggere un elemento di tipo Bordo.
    ''' dal file cxf
    ''' </summary>
    ''' <remarks></remarks>
    Private Function LetturaBordo() As objects.Caratt_bordo
        ' A BORDO record has these lines in order: code, text size, text angle, external text X
        ' and Y, internal text X and Y, number of islands, total number of vertices, one vertex
        ' count per island when there are islands, then X and Y for each outer vertex, followed by
        ' the vertices of each island in turn.
        Dim codice_Bordo As String
        Dim codBordo0, codBordoN As String
        Dim angolo As Double
        Dim d_car As Integer
        ' Pesterno and Pinterno are two-element arrays [X, Y]. Conversione.Converti takes and
        ' returns points in the same shape.
        Dim Pesterno(1) As Double
        Dim Pinterno(1) As Double
        Dim nisole As Long
        Dim nverticibordo, nvertIsoaSing As Long
        ' verticiBordo holds the outer ring as rows of [X, Y]. For example, 4 vertices give a 4 by
        ' 2 array.
        Dim verticiBordo(,) As Double
        Dim Coord_VerticiIsole As ArrayList
        Dim nvertIsole(), LunghezzaID As Long
        Dim strLineaLetta As String
        Dim index As Integer
        Dim myIsola(,) As Double
        Dim nvertIsoletot As Long
        Dim maxNvertIsole As Long
        Dim statofunzione As Boolean = True
        Dim mybordo As New objects.Caratt_bordo
        ' scriviTestoEst guards only the label positions. A missing text coordinate leaves the
        ' polygon writable but marks the label as unusable through ScrivereText.
        Dim scriviTestoEst As Boolean = True
        Dim tipobordo As Integer
        Dim nverticicont As Long
        Dim contaLineaBordo As Integer

        Dim coordVerticiX_CS(), coordVerticiY_CS() As Double
        Dim coordVerticiX() As Double
        Dim coordverticiY() As Double

        'Bloco di controllo e messa da parte degli errori
        Try
            ' The border is counted before any line is read, so one that fails later is still
            ' included in NBordo.
            datiCXF.NBordo = datiCXF.NBordo + 1
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If

            ' The code line goes to the copy file as read, before any classification.
            codice_Bordo = strLineaLetta.Trim

            ' An empty code leaves codBordo0 and codBordoN as Nothing, so the first-letter and
            ' last-letter tests below never match. The code itself is replaced by an NLL
            ' placeholder only in the branches that test for an empty code.
            If Not codice_Bordo = Nothing Then
                codBordo0 = codice_Bordo.Substring(0, 1)
                LunghezzaID = codice_Bordo.Length
                ' codBordo0 is the first character and codBordoN the last; a code such as 123+
                ' gives + as the last character.
                codBordoN = codice_Bordo.Substring(LunghezzaID - 1, 1)
            Else
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & "; Nome bordo non presente; " & Now)
                End If
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & "; Nome bordo non presente")
                ' inull is shared with texts, rasters and libretti, so the placeholder number
                ' reflects every empty name met so far in the file.
                inull = inull + 1
            End If
            'memorizzazione dell'angolo in gradi sessadecimali 
            'ed il numero del codice carattere
            'Qui verifico se in input ci sono già le wgs84, se si non faccio la conversione e verifica
            If datiCXF.QuadroUnione = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                ' The origin is looked up per border only for a quadro d'unione, with the border
                ' code as key. Every later conversion in the file uses the origin found for the
                ' most recent border.
                If OriginePerConversione(codice_Bordo) = False Then
                    LetturaBordo = Nothing
                    Exit Function
                End If
            End If
            'aggiorno le statistiche di lettura del file
            If codice_Bordo = NomeMappa Then
                datiCXF.Nmappa = datiCXF.Nmappa + 1
                tipobordo = 1
                ' IDmappa is the file name in upper case without .CXF, followed by the sheet count
                ' in six digits. For example, file X.cxf with Nmappa 2 gives X000002.
                IDmappa = datiCXF.NomeFile.ToUpper.Replace(".CXF", "") + Format(datiCXF.Nmappa, "000000")
            ElseIf LunghezzaID = 11 And Not codice_Bordo = NomeMappa Then
                datiCXF.Nmappa = datiCXF.Nmappa + 1
                tipobordo = 1
                IDmappa = datiCXF.NomeFile.ToUpper.Replace(".CXF", "") + Format(datiCXF.Nmappa, "000000")

            ElseIf contalinee = 5 And codice_Bordo = Nothing Then
                ' contalinee is 5 only for the code line of the first record right after the three
                ' header lines and its BORDO keyword. An empty code there becomes NLL plus the
                ' counter without the map name, e.g. NLL1.
                codice_Bordo = "NLL" & inull
                datiCXF.Nmappa = datiCXF.Nmappa + 1
                tipobordo = 1
                IDmappa = datiCXF.NomeFile.ToUpper.Replace(".CXF", "") + Format(datiCXF.Nmappa, "000000")
            ElseIf codice_Bordo = "STRADA" Then
                ' A road or water border is only counted; it gets no IDmappa.
                datiCXF.Nstrada = datiCXF.Nstrada + 1
                tipobordo = 2
            ElseIf codice_Bordo = "ACQUA" Then
                datiCXF.Nacqua = datiCXF.Nacqua + 1
                tipobordo = 3
            ElseIf codBordo0 = "S" And datiCXF.Fondiario = True Then
                ' The first-letter rule applies only to fondiario maps. On an ordinary map a code
                ' such as S12 falls through to the parcel branch.
                datiCXF.Nstrada = datiCXF.Nstrada + 1
                tipobordo = 2
            ElseIf codBordo0 = "A" And datiCXF.Fondiario = True Then
                datiCXF.Nacqua = datiCXF.Nacqua + 1
                tipobordo = 3

            ElseIf codBordoN = "+" Then
                ' The last-character test comes after the road and water tests, so on a fondiario
                ' map a code such as S1+ counts as a road, not a building.
                datiCXF.Nedificio = datiCXF.Nedificio + 1
                tipobordo = 4
            ElseIf codice_Bordo = Nothing Then
                codice_Bordo = "NLL" & inull
                datiCXF.Nparticella = datiCXF.Nparticella + 1
                tipobordo = 5
            Else
                datiCXF.Nparticella = datiCXF.Nparticella + 1
                tipobordo = 5
            End If

            'leggo al tipo di carattere
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If

            If Not strLineaLetta.Trim = "" Then
                ' The assignment converts the text to a number implicitly. A non-numeric value
                ' throws, and the Catch below drops the whole border.
                d_car = strLineaLetta.Trim
            Else
                ' A missing size or angle is only logged and replaced by 0; it never stops the
                ' border from being written.
                d_car = 0
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";  Dimensione del testo non presente nel Bordo: " & _
                                codice_Bordo & "; " & Now)
                End If
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                            "; Dimensione del testo non presente nel Bordo: " & codice_Bordo)
            End If

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)

            End If

            'leggo gli angoli
            If Not strLineaLetta.Trim = "" Then
                angolo = strLineaLetta.Trim
            Else
                angolo = 0.0#
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";  angolo del testo non presente nel Bordo: " & _
                                codice_Bordo & "; " & Now)
                End If
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                           "; Angolo del testo non presente nel Bordo: " & codice_Bordo)
            End If

            'leggo la x esterna posizione del testo
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            ' The external coordinate lines are not copied as read. They are copied together
            ' further on, after an optional conversion, as one point.
            If Not strLineaLetta.Trim = "" Then
                Pesterno(0) = strLineaLetta.Trim
            Else
                Pesterno(0) = 0.0
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";  posizione esterna del testo non presente nel Bordo: " & _
                                codice_Bordo & "; " & Now)
                End If
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Posizione Esterna del testo non presente nel Bordo: " & codice_Bordo)
                ' A missing external coordinate clears scriviTestoEst. That blocks conversion of
                ' this point and of the internal point, because the same flag guards both.
                scriviTestoEst = False
            End If

            'leggo la yy esterna posizione del testo
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1
            If Not strLineaLetta.Trim = "" Then
                Pesterno(1) = strLineaLetta.Trim
            Else
                Pesterno(1) = 0.0
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";  posizione esterna del testo non presente nel Bordo: " & _
                                codice_Bordo & "; " & Now)
                End If
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Posizione Esterna del testo non presente nel Bordo: " & codice_Bordo)
                scriviTestoEst = False
            End If

            'Vado a convertire le coordinate se è richiesto
            If scriviTestoEst = True Then
                ' Conversion happens only when both coordinates of the point were read. Otherwise
                ' two empty lines go to the copy so that it keeps the source's line count.
                If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    ' datiCXF.Origine must be set whenever the map is not already in the target
                    ' system and the output is not Cassini. Otherwise this line throws, and the
                    ' border is dropped by the Catch below.
                    Pesterno = Conversione.Converti(datiCXF.Origine.metodo, Pesterno, datiCXF.Origine)
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    ' The format {0:00.000} keeps three decimals and at least two integer digits,
                    ' so 5.5 becomes 05.500. String.Format with no culture argument uses the
                    ' current culture for the decimal separator.
                    PrintLine(fileC_GB, String.Format("{0:00.000}", Pesterno(0)))
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, String.Format("{0:00.000}", Pesterno(1)))
                End If
            Else
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, "")
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, "")
                End If
            End If
            'leggo la x interna posizione del testo
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1


            ' Because scriviTestoEst is shared, a missing external coordinate also leaves the
            ' internal point unconverted and copied as two empty lines, even when both internal
            ' lines are present.
            If Not strLineaLetta.Trim = "" Then
                Pinterno(0) = strLineaLetta.Trim
            Else
                Pinterno(0) = 0.0#
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";  posizione interna del testo non presente nel Bordo: " & _
                                codice_Bordo & "; " & Now)
                End If
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Posizione interna del testo non presente nel Bordo: " & codice_Bordo)
                scriviTestoEst = False

            End If

            'leggo la y interna posizione del testo
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                Pinterno(1) = strLineaLetta.Trim
            Else
                Pinterno(1) = 0.0#
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";  posizione interna del testo non presente nel Bordo: " & _
                                codice_Bordo & "; " & Now)
                End If
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Posizione interna del testo non presente nel Bordo: " & codice_Bordo)
                scriviTestoEst = False

            End If

            'Vado a convertire le coordinate se è richiesto
            If scriviTestoEst = True Then
                ' The internal point, if usable, is converted and copied exactly like the external
                ' one.
                If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    Pinterno = Conversione.Converti(datiCXF.Origine.metodo, Pinterno, datiCXF.Origine)
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, String.Format("{0:00.000}", Pinterno(0)))
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, String.Format("{0:00.000}", Pinterno(1)))
                End If
            Else
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, "")
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, "")
                End If
            End If
            'memorizzo il numero delle linee che definiscono il numero di isole
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            ' A missing island count is fatal for the polygon. statofunzione becomes False, no
            ' vertex is converted and the border is not written, although with 0 islands its
            ' vertex lines are still read.
            If Not strLineaLetta.Trim = "" Then
                nisole = strLineaLetta.Trim
            Else
                nisole = 0
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Numero di isole non presente nel Bordo: " & codice_Bordo)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";  numero isole non presente nel Bordo: " & _
                                codice_Bordo & "; " & Now)
                End If
                ' statofunzione starts True and can only become False, so one missing value
                ' anywhere in the record disables everything that follows it.
                statofunzione = False
            End If


            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If
            'memorizzo il numero delle linee che definiscono la poligonale del Bordo
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                ' nverticibordo counts every vertex in the record, outer ring and islands
                ' together. The outer count is derived from it in each branch below.
                nverticibordo = strLineaLetta.Trim
            Else
                nverticibordo = 0
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";  numero vertici non presente nel Bordo: " & _
                                codice_Bordo & "; " & Now)
                End If
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Numero vertici non presente nel Bordo: " & codice_Bordo)

                ' A missing total gives 0, so no vertex line is read in the island-free branch.
                statofunzione = False
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If
            ' Three layouts follow: no islands; exactly one island, with one count line; and
            ' several islands, with one count line each.
            If nisole = 0 Then
                'carico le coordinate delle linee che definiscono la poligonale del Bordo
                'imposto la dimensione delle matrici
                'poligonale bordo
                nverticicont = nverticibordo

                ' iii advances only after a vertex has been converted. While every coordinate is
                ' present it equals contaLineaBordo.
                Dim iii As Integer = 0
                ' The four one-dimensional arrays keep X and Y separately. The _CS ones hold the
                ' values as read and the others hold the converted values, so ConfrontoAreeCSGB
                ' can compare the same ring in both systems.
                ReDim verticiBordo(CInt(nverticibordo - 1), 1)
                ReDim coordVerticiX(nverticibordo - 1)
                ReDim coordverticiY(nverticibordo - 1)
                ReDim coordVerticiX_CS(nverticibordo - 1) 'dopo CS
                ReDim coordVerticiY_CS(nverticibordo - 1) 'dopo CS
                For contaLineaBordo = 0 To nverticibordo - 1
                    'leggo la x della linea
                    strLineaLetta = LineInput(fileC)
                    contalinee = contalinee + 1

                    If Not strLineaLetta.Trim = "" Then
                        verticiBordo(contaLineaBordo, 0) = strLineaLetta.Trim
                        ' The original value is stored before conversion. Without it the area
                        ' comparison would have nothing to compare the converted ring with.
                        coordVerticiX_CS(iii) = strLineaLetta.Trim ' CS
                    Else
                        verticiBordo(contaLineaBordo, 0) = 0.0
                        PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                                      "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                        If logger.IsInfoEnabled = True Then
                            logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                        codice_Bordo & "; " & Now)
                        End If
                        statofunzione = False
                    End If
                    'leggo la y della linea
                    strLineaLetta = LineInput(fileC)
                    contalinee = contalinee + 1

                    If Not strLineaLetta.Trim = "" Then
                        verticiBordo(contaLineaBordo, 1) = strLineaLetta.Trim
                        coordVerticiY_CS(iii) = strLineaLetta.Trim ' CS
                    Else
                        verticiBordo(contaLineaBordo, 1) = 0.0
                        PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                                      "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                        If logger.IsInfoEnabled = True Then
                            logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                        codice_Bordo & "; " & Now)
                        End If
                        statofunzione = False
                    End If
                    ' Once a value is missing, every later vertex keeps its raw value in
                    ' verticiBordo, is not copied into the converted arrays, and is written to the
                    ' copy as two empty lines.
                    If statofunzione = True Then
                        Dim tmp_Vertici(1) As Double
                        tmp_Vertici(0) = verticiBordo(contaLineaBordo, 0)
                        tmp_Vertici(1) = verticiBordo(contaLineaBordo, 1)

                        If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            ' Converti receives a fresh two-element array for each vertex, and its
                            ' result replaces tmp_Vertici.
                            tmp_Vertici = Conversione.Converti(datiCXF.Origine.metodo, tmp_Vertici, datiCXF.Origine)
                        End If

                        'memorizzo le coordiante convertite
                        verticiBordo(contaLineaBordo, 0) = tmp_Vertici(0)
                        ' The converted point overwrites the raw one in verticiBordo, so the
                        ' returned polygon is in the output system.
                        verticiBordo(contaLineaBordo, 1) = tmp_Vertici(1)
                        coordVerticiX(iii) = tmp_Vertici(0)
                        coordverticiY(iii) = tmp_Vertici(1)

                        If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(0)))
                            PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(1)))
                        End If
                        tmp_Vertici = Nothing
                        iii = iii + 1
                    Else
                        If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            ' Empty lines keep the copy aligned with the source, one line for each
                            ' coordinate line read.
                            PrintLine(fileC_GB, "")
                            PrintLine(fileC_GB, "")
                        End If
                    End If
                Next
            ElseIf nisole = 1 Then
                'memorizzo il vertice 1 per correggere il conteggio degli array
                strLineaLetta = LineInput(fileC)
                ' With one island, the line after the total count is the island's vertex count. It
                ' is read before any coordinate.
                contalinee = contalinee + 1

                If Not strLineaLetta.Trim = "" Then
                    ' The count is copied to the copy file as read, because it is not a
                    ' coordinate.
                    nvertIsoaSing = strLineaLetta.Trim
                Else
                    nvertIsoaSing = 0
                    PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                                 "; Numero vertici isola non presente nel Bordo: " & codice_Bordo)
                    If logger.IsInfoEnabled = True Then
                        logger.Info(Nomefile & " Linea: " & contalinee & ";  numero vertici isola non presente nel Bordo: " & _
                                    codice_Bordo & "; " & Now)
                    End If
                    statofunzione = False
                End If

                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, strLineaLetta)
                End If
                '---------
                nverticicont = nverticibordo - nvertIsoaSing

                ' The outer ring holds the total minus the island vertices. For example, a total
                ' of 12 with a 5-vertex island leaves 7 outer vertices. The flat arrays keep all
                ' 12, outer vertices first and then the island, with yyy running across both
                ' loops.
                Dim yyy As Integer = 0
                ' verticiBordo is sized for the outer ring only. The island goes into myIsola.
                ReDim verticiBordo(CInt(nverticibordo - nvertIsoaSing - 1), 1)
                ReDim coordVerticiX(nverticibordo - 1)
                ReDim coordverticiY(nverticibordo - 1)
                ReDim coordVerticiX_CS(nverticibordo - 1)
                ReDim coordVerticiY_CS(nverticibordo - 1)

                For contaLineaBordo = 0 To nverticibordo - nvertIsoaSing - 1
                    'leggo la x della linea
                    strLineaLetta = LineInput(fileC)
                    contalinee = contalinee + 1

                    If Not strLineaLetta.Trim = "" Then
                        verticiBordo(contaLineaBordo, 0) = strLineaLetta.Trim
                        ' The _CS arrays receive the raw value at yyy. Because yyy advances only
                        ' after a conversion, the outer and island vertices follow each other
                        ' without gaps while all values are present.
                        coordVerticiX_CS(yyy) = strLineaLetta.Trim
                    Else
                        verticiBordo(contaLineaBordo, 0) = 0.0#
                        PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                           "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                        If logger.IsInfoEnabled = True Then
                            logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                        codice_Bordo & "; " & Now)
                        End If
                        statofunzione = False
                    End If

                    'leggo la y della linea
                    strLineaLetta = LineInput(fileC)
                    contalinee = contalinee + 1

                    If Not strLineaLetta.Trim = "" Then
                        verticiBordo(contaLineaBordo, 1) = strLineaLetta.Trim
                        coordVerticiY_CS(yyy) = strLineaLetta.Trim
                    Else
                        verticiBordo(contaLineaBordo, 1) = 0.0#
                        PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                          "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                        If logger.IsInfoEnabled = True Then
                            logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                        codice_Bordo & "; " & Now)
                        End If
                        statofunzione = False
                    End If
                    If statofunzione = True Then
                        Dim tmp_Vertici(1) As Double
                        tmp_Vertici(0) = verticiBordo(contaLineaBordo, 0)
                        tmp_Vertici(1) = verticiBordo(contaLineaBordo, 1)

                        If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            tmp_Vertici = Conversione.Converti(datiCXF.Origine.metodo, tmp_Vertici, datiCXF.Origine)
                        End If

                        'memorizzo le coordiante convertite
                        verticiBordo(contaLineaBordo, 0) = tmp_Vertici(0)
                        verticiBordo(contaLineaBordo, 1) = tmp_Vertici(1)
                        coordVerticiX(yyy) = tmp_Vertici(0)
                        coordverticiY(yyy) = tmp_Vertici(1)

                        If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(0)))
                            PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(1)))
                        End If
                        tmp_Vertici = Nothing
                        yyy = yyy + 1
                    Else
                        If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            PrintLine(fileC_GB, "")
                            PrintLine(fileC_GB, "")
                        End If
                    End If
                Next


                'carico le coordinate delle linee che definiscono la poligonale dell'isola
                'reimposto la dimensione delle matrici 
                ReDim myIsola(CInt(nvertIsoaSing - 1), 1)
                ' The island loop continues filling the flat arrays from where the outer loop
                ' stopped. ConfrontoAreeCSGB relies on this order, outer vertices first and then
                ' the island.
                For contaLineaBordo = 0 To nvertIsoaSing - 1
                    'leggo la x della linea
                    strLineaLetta = LineInput(fileC)
                    contalinee = contalinee + 1

                    If Not strLineaLetta.Trim = "" Then
                        myIsola(contaLineaBordo, 0) = strLineaLetta.Trim
                        ' The island's raw coordinates are appended to the _CS arrays right after
                        ' the outer ring.
                        coordVerticiX_CS(yyy) = strLineaLetta.Trim
                    Else
                        myIsola(contaLineaBordo, 0) = 0.0#
                        PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                           "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                        If logger.IsInfoEnabled = True Then
                            logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                        codice_Bordo & "; " & Now)
                        End If
                        statofunzione = False
                    End If

                    'leggo la y della linea
                    strLineaLetta = LineInput(fileC)
                    contalinee = contalinee + 1

                    If Not strLineaLetta.Trim = "" Then
                        myIsola(contaLineaBordo, 1) = strLineaLetta.Trim
                        coordVerticiY_CS(yyy) = strLineaLetta.Trim
                    Else
                        myIsola(contaLineaBordo, 1) = 0.0#

                        PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                          "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                        If logger.IsInfoEnabled = True Then
                            logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                        codice_Bordo & "; " & Now)
                        End If
                        statofunzione = False
                    End If
                    If statofunzione = True Then

                        Dim tmp_Vertici(1) As Double
                        tmp_Vertici(0) = myIsola(contaLineaBordo, 0)
                        tmp_Vertici(1) = myIsola(contaLineaBordo, 1)

                        If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            tmp_Vertici = Conversione.Converti(datiCXF.Origine.metodo, tmp_Vertici, datiCXF.Origine)
                        End If

                        'memorizzo le coordiante convertite
                        myIsola(contaLineaBordo, 0) = tmp_Vertici(0)
                        myIsola(contaLineaBordo, 1) = tmp_Vertici(1)
                        coordVerticiX(yyy) = tmp_Vertici(0)
                        coordverticiY(yyy) = tmp_Vertici(1)

                        If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(0)))
                            PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(1)))
                        End If
                        tmp_Vertici = Nothing
                        yyy = yyy + 1

                    Else
                        If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            PrintLine(fileC_GB, "")
                            PrintLine(fileC_GB, "")
                        End If
                    End If
                Next
            Else
                ' With several islands, all their vertex counts come first, one per line, before
                ' any coordinate. For example, counts 4 and 6 with a total of 20 leave 10 outer
                ' vertices.
                ReDim nvertIsole(nisole - 1)
                'ricerco il massimo numero dei vertici delle isole
                nvertIsoletot = 0
                ' maxNvertIsole keeps the largest island size seen; a count equal to the current
                ' maximum also replaces it.
                maxNvertIsole = 0
                For contaLineaBordo = 0 To nisole - 1
                    strLineaLetta = LineInput(fileC)
                    contalinee = contalinee + 1

                    If Not strLineaLetta.Trim = "" Then
                        ' A missing island count becomes 0 and disables the polygon, but the loop
                        ' still reads one line for each island.
                        nvertIsole(contaLineaBordo) = strLineaLetta.Trim
                    Else
                        nvertIsole(contaLineaBordo) = 0
                        PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                           "; Numero vertici isola non presente nel Bordo: " & codice_Bordo)
                        If logger.IsInfoEnabled = True Then
                            logger.Info(Nomefile & " Linea: " & contalinee & ";  numero vertici isola non presente nel Bordo: " & _
                                        codice_Bordo & "; " & Now)
                        End If
                        statofunzione = False
                    End If

                    If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        PrintLine(fileC_GB, strLineaLetta)
                    End If
                    ' nvertIsoletot sums the island sizes, so the outer ring ends where the island
                    ' vertices begin.
                    nvertIsoletot = nvertIsoletot + nvertIsole(contaLineaBordo)
                    If nvertIsole(contaLineaBordo) >= maxNvertIsole Then
                        maxNvertIsole = nvertIsole(contaLineaBordo)
                    End If
                Next

                ' nverticicont becomes NverticiBordo, the outer vertex count that CalcoloAreaIsole
                ' uses to split the flat arrays.
                nverticicont = nverticibordo - nvertIsoletot

                Dim zzz As Integer = 0
                ' The flat arrays are sized for the total, outer ring plus all islands, and zzz
                ' fills them in file order across the outer loop and every island loop.
                ReDim verticiBordo(CInt(nverticibordo - nvertIsoletot - 1), 1)
                ReDim coordVerticiX_CS(nverticibordo - 1)
                ReDim coordVerticiY_CS(nverticibordo - 1)
                ReDim coordVerticiX(nverticibordo - 1)
                ReDim coordverticiY(nverticibordo - 1)

                For contaLineaBordo = 0 To nverticibordo - nvertIsoletot - 1
                    'leggo la x della linea
                    strLineaLetta = LineInput(fileC)
                    contalinee = contalinee + 1

                    If Not strLineaLetta.Trim = "" Then

                        verticiBordo(contaLineaBordo, 0) = strLineaLetta.Trim

                        ' As in the other branches, the raw values go to the _CS arrays at the
                        ' shared index before conversion.
                        coordVerticiX_CS(zzz) = strLineaLetta.Trim

                    Else
                        verticiBordo(contaLineaBordo, 0) = 0.0#
                        PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                           "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                        If logger.IsInfoEnabled = True Then
                            logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                        codice_Bordo & "; " & Now)
                        End If
                        statofunzione = False
                    End If

                    'leggo la y della linea
                    strLineaLetta = LineInput(fileC)
                    contalinee = contalinee + 1
                    If Not strLineaLetta.Trim = "" Then

                        verticiBordo(contaLineaBordo, 1) = strLineaLetta.Trim

                        coordVerticiY_CS(zzz) = strLineaLetta.Trim

                    Else
                        verticiBordo(contaLineaBordo, 1) = 0.0#
                        PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                           "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                        If logger.IsInfoEnabled = True Then
                            logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                        codice_Bordo & "; " & Now)
                        End If
                        statofunzione = False
                    End If
                    If statofunzione = True Then

                        Dim tmp_Vertici(1) As Double
                        tmp_Vertici(0) = verticiBordo(contaLineaBordo, 0)
                        tmp_Vertici(1) = verticiBordo(contaLineaBordo, 1)

                        If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            tmp_Vertici = Conversione.Converti(datiCXF.Origine.metodo, tmp_Vertici, datiCXF.Origine)
                        End If

                        'memorizzo le coordiante convertite
                        verticiBordo(contaLineaBordo, 0) = tmp_Vertici(0)
                        verticiBordo(contaLineaBordo, 1) = tmp_Vertici(1)
                        coordVerticiX(zzz) = tmp_Vertici(0)
                        coordverticiY(zzz) = tmp_Vertici(1)

                        If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(0)))
                            PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(1)))
                        End If
                        tmp_Vertici = Nothing
                        zzz = zzz + 1
                    Else
                        If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            PrintLine(fileC_GB, "")
                            PrintLine(fileC_GB, "")
                        End If
                    End If
                Next

                'alloco le isole
                Coord_VerticiIsole = New ArrayList

                'carico le coordinate delle linee che definiscono le poligonali delle isole
                For index = 0 To nisole - 1
                    'reimposto la dimensione delle matrici per contenere le coordinate delle
                    'isole ad ogni ciclo di lettura 
                    ReDim myIsola(CInt(nvertIsole(index) - 1), 1)

                    ' Each island gets a fresh myIsola array, which is added to Coord_VerticiIsole
                    ' when the island is complete. The list therefore holds one n by 2 array per
                    ' island in file order, and myIsola is left holding the last island.
                    For contaLineaBordo = 0 To nvertIsole(index) - 1
                        'leggo la x della linea
                        strLineaLetta = LineInput(fileC)
                        contalinee = contalinee + 1

                        If Not strLineaLetta.Trim = "" Then

                            myIsola(contaLineaBordo, 0) = strLineaLetta.Trim

                            ' Island vertices continue the flat arrays after the outer ring and
                            ' the earlier islands.
                            coordVerticiX_CS(zzz) = strLineaLetta.Trim
                        Else
                            myIsola(contaLineaBordo, 0) = 0.0#
                            PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                           "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                            If logger.IsInfoEnabled = True Then
                                logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                            codice_Bordo & "; " & Now)
                            End If
                            statofunzione = False
                        End If

                        'leggo la y della linea
                        strLineaLetta = LineInput(fileC)
                        contalinee = contalinee + 1

                        If Not strLineaLetta.Trim = "" Then

                            myIsola(contaLineaBordo, 1) = strLineaLetta.Trim

                            coordVerticiY_CS(zzz) = strLineaLetta.Trim
                        Else
                            myIsola(contaLineaBordo, 1) = 0.0#

                            PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                           "; Coordinata vertice non presente nel Bordo: " & codice_Bordo)
                            If logger.IsInfoEnabled = True Then
                                logger.Info(Nomefile & " Linea: " & contalinee & ";  coordinata vertice non presente nel Bordo: " & _
                                            codice_Bordo & "; " & Now)
                            End If
                            statofunzione = False
                        End If
                        If statofunzione = True Then

                            Dim tmp_Vertici(1) As Double
                            tmp_Vertici(0) = myIsola(contaLineaBordo, 0)
                            tmp_Vertici(1) = myIsola(contaLineaBordo, 1)

                            If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                                tmp_Vertici = Conversione.Converti(datiCXF.Origine.metodo, tmp_Vertici, datiCXF.Origine)
                            End If

                            'memorizzo le coordiante convertite
                            myIsola(contaLineaBordo, 0) = tmp_Vertici(0)
                            myIsola(contaLineaBordo, 1) = tmp_Vertici(1)
                            coordVerticiX(zzz) = tmp_Vertici(0)
                            coordverticiY(zzz) = tmp_Vertici(1)

                            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                                PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(0)))
                                PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(1)))
                            End If
                            tmp_Vertici = Nothing
                            zzz = zzz + 1

                        Else
                            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                                PrintLine(fileC_GB, "")
                                PrintLine(fileC_GB, "")
                            End If
                        End If
                    Next
                    'memorizzo all'interno del vettore di Double perchè ho il caso che ci sono più isole
                    Coord_VerticiIsole.Add(myIsola)
                Next
            End If
            'valorizzo l'oggetto dei parametri estratti
            mybordo.D_Car = d_car
            ' The object carries the border in several forms: verticiBordo for the outer ring,
            ' myIsola or Coord_VerticiIsole for the islands, and the flat X and Y arrays, both
            ' converted and original, for the area calculation.
            mybordo.Tipo = tipobordo
            mybordo.Cod_Bordo = codice_Bordo
            mybordo.A_Car = angolo
            mybordo.P_Esterno = Pesterno
            mybordo.P_Interno = Pinterno
            ' N_Isole is the number of islands, 0 for a simple polygon. ConfrontoAreeCSGB uses it
            ' to choose between CalcoloArea and CalcoloAreaIsole.
            mybordo.N_Isole = nisole
            mybordo.Coord_Bordo = verticiBordo
            ' With several islands, Coord_BordoIsola holds only the last one, and Coord_BordoIsole
            ' holds them all.
            mybordo.Coord_BordoIsola = myIsola
            mybordo.Coord_BordoIsole = Coord_VerticiIsole
            mybordo.NomeFile = datiCXF.NomeFile
            ' Scrivere decides whether ScritturaBORDO stores the polygon at all. ScrivereText
            ' separately tells whether the label positions are usable.
            mybordo.Scrivere = statofunzione
            mybordo.ScrivereText = scriviTestoEst
            mybordo.CoordVerticiX = coordVerticiX
            mybordo.CoordVerticiX_CS = coordVerticiX_CS
            mybordo.CoordVerticiY = coordverticiY
            mybordo.CoordVerticiY_CS = coordVerticiY_CS
            ' NverticiBordo is the outer ring count and NverticiTot the total including islands.
            ' With no islands the two are equal.
            mybordo.NverticiBordo = nverticicont
            mybordo.NverticiIsole = nvertIsole
            mybordo.NverticiIsolaSingola = nvertIsoaSing
            mybordo.NverticiTot = nverticibordo

            ' Return evaluates mybordo before the Finally block runs, so clearing the locals there
            ' does not change the returned object.
            Return mybordo

            'gestione error
        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & "; " & _
                            "Errore nella lettura dell'Elemento Bordo " & codice_Bordo & " (funzione LetturaBordo): " & _
                ex.Message & "; " & ex.StackTrace)

            PrintLine(filelogcomune, "Errore: " & Nomefile & " Linea: " & contalinee & _
                      "; Errore nella lettura dell'Elemento Bordo " & codice_Bordo & _
                       " " & ex.Message)
            ' Any exception drops the whole border, including a failed number conversion or
            ' LineInput reading past end of file.
            Return Nothing
        Finally
            ' The cleanup runs on both the normal and the error path; it only clears locals.
            codice_Bordo = Nothing
            codBordo0 = Nothing
            codBordoN = Nothing
            d_car = 0
            tipobordo = 0
            angolo = 0.0
            Pesterno = Nothing
            Pinterno = Nothing
            verticiBordo = Nothing
            myIsola = Nothing
            Coord_VerticiIsole = Nothing
            nisole = 0
            nverticibordo = 0
            nverticicont = 0
            nvertIsoaSing = 0
            nvertIsole = Nothing
            nvertIsoletot = 0
            maxNvertIsole = 0
            LunghezzaID = 0
            statofunzione = False

            coordVerticiX_CS = Nothing
            coordVerticiY_CS = Nothing
            coordVerticiX = Nothing
            coordverticiY = Nothing

            mybordo = Nothing
            Coord_VerticiIsole = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che scrive i dati del Bordo nei file tab di Mapinfo
    ''' </summary>
    Private Sub ScritturaBORDO(ByVal datibordo As objects.Caratt_bordo)
        ' A new writer is created for each border and receives the current datiCXF and General.
        ' The writer's log number is assigned both here and inside the Try.
        Dim scrittoreBordo As New business.ScritturaBordo
        scrittoreBordo.log = filelogcomune

        'Gestione degli errori
        Try
            ' Only borders whose counts and vertices were all read are written; the others are
            ' dropped here without a message.
            If datibordo.Scrivere = True Then

                scrittoreBordo.SetDatiCXF(datiCXF)
                scrittoreBordo.GeneralComune = General

                scrittoreBordo.log = filelogcomune
                ' The writer stores the border in the MapInfo tables and records the extent of
                ' what it wrote.
                scrittoreBordo.ScriviElementoBordo(datibordo)

                ' Taking back the writer's datiCXF must happen before the next element is read,
                ' because the next writer starts from this object and would otherwise lose any
                ' counters this writer updated.
                datiCXF = scrittoreBordo.getDatiCXF
                ' The writer's bounding box is merged into hashMetadata, so each table's extent
                ' grows with every element written.
                RettangoloIngombro(scrittoreBordo.ReturnRettangoloIngombro)

            End If
        Catch ex As Exception
            ' A failed write is logged and the main loop goes on with the next record.
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & "; " & "Errore nella scrittura dell'Elemento Bordo " & _
            datibordo.Cod_Bordo & " (funzione ScritturaBORDO): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " Linea: " & contalinee & _
                    "; Errore nella scrittura dell'Elemento Bordo " & datibordo.Cod_Bordo & _
                    " " & ex.Message)
        Finally
            scrittoreBordo = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Funzione che consente di calcolare e confrontare le aree in sistema GaussBoaga e Cassini Soldner:
    ''' la funzione verrà attivata solo per i poligoni di tipo=1 (confini foglio);
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ConfrontoAreeCSGB(ByVal bordo As objects.Caratt_bordo) As Double
        ' Compares the area of a sheet boundary computed from converted coordinates with the area
        ' from the original ones. The result goes to datiCXF.rapportoAree.
        Dim areaGB As Double
        Dim areaCS As Double

        Try
            ' The result is the percentage by which the converted area differs from the original
            ' one. For example, areaGB 1,000,500 and areaCS 1,000,000 give (1.0005 - 1) * 100 =
            ' 0.05. For borders of any other type nothing is assigned and 0 is returned. An areaCS
            ' of 0 yields Infinity or NaN, since Double division does not throw.
            If bordo.Tipo = 1 Then

                'CASO NORMALE
                If bordo.N_Isole = 0 Then
                    ' Without islands, the whole flat arrays form one ring.
                    areaGB = CalcoloArea(bordo.CoordVerticiX, bordo.CoordVerticiY)
                    areaCS = CalcoloArea(bordo.CoordVerticiX_CS, bordo.CoordVerticiY_CS)
                    'CASO DI ISOLA
                Else
                    ' With islands, the island areas are subtracted from the outer area in both
                    ' systems. The same counts split the converted and the original arrays
                    ' identically.
                    areaGB = CalcoloAreaIsole(bordo.CoordVerticiX, bordo.CoordVerticiY, bordo.N_Isole, bordo.NverticiBordo, _
                              bordo.NverticiIsole, bordo.NverticiIsolaSingola)

                    areaCS = CalcoloAreaIsole(bordo.CoordVerticiX_CS, bordo.CoordVerticiY_CS, bordo.N_Isole, bordo.NverticiBordo, _
                              bordo.NverticiIsole, bordo.NverticiIsolaSingola)
                End If

                'Calcolo del rapporto di aree:
                '(A_gb-A_cs)/A_cs 

                ConfrontoAreeCSGB = (areaGB / areaCS - 1) * 100
            End If
        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & _
                        "; Errore nelrapporto aree CS e GB del confine foglio (funzione ConfrontoAreeCSGB): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " Linea: " & contalinee & _
                    "; Errore nel rapporto aree CS e GB del confine foglio " & ex.Message)
            ' On any exception the ratio is reported as 0.
            ConfrontoAreeCSGB = 0.0#
        Finally
            ' The Finally block only resets the local areas; the result is already held in the
            ' function's return variable.
            areaCS = 0.0#
            areaGB = 0.0#
        End Try
        Return ConfrontoAreeCSGB
    End Function


    ''' <summary>
    ''' Funzione che consente di leggere gli oggetti testo li classifica in testi interni ed esterni
    ''' in base a dove sono sampati nel file cxf
    ''' </summary>
    ''' <remarks></remarks>
    Private Function LetturaTESTO() As objects.Caratt_Testo

        ' A TESTO record has five lines: content, text size, angle, X and Y.
        Dim angolot As Double
        Dim dimensioneT As Integer
        Dim PosT(1) As Double
        Dim contenuto, first_c, last_c As String
        Dim strLineaLetta As String
        Dim leng As Long
        Dim statoFunzione As Boolean = True
        Dim myTesto As New objects.Caratt_Testo
        Dim DirittiSuperficie As Boolean

        'ciclo per rimandare gli errori
        Try
            ' The text is counted before reading. For a text in parentheses the count is taken
            ' back below, so that it is counted as a surface right instead.
            datiCXF.Ntesto = datiCXF.Ntesto + 1
            ' DirittiSuperficie is a local, reset for every text.
            DirittiSuperficie = False
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            ' The content line goes to the copy as read, even when it is empty.
            contenuto = strLineaLetta.Trim

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If

            ' An empty content is replaced by the map name, NLL and the shared counter. For
            ' example, map MAP with inull 3 gives MAPNLL3. The text is still written.
            If contenuto = Nothing Then

                inull = inull + 1
                contenuto = NomeMappa & "NLL" & inull
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & "; Testo non presente")
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";  testo non presente; " & Now)
                End If
            Else
                ' leng is at least 1 here, so taking the first and last characters is always
                ' possible.
                leng = contenuto.Length
                last_c = contenuto.Substring(leng - 1, 1)
                first_c = contenuto.Substring(0, 1)
                ' Content wrapped in parentheses, such as (12), marks a surface right. It is
                ' counted in NdirittiSuperficie instead of Ntesto and flagged with Dir_sup; it is
                ' still passed to the writer.
                If first_c = "(" And last_c = ")" Then
                    DirittiSuperficie = True
                    datiCXF.NdirittiSuperficie = datiCXF.NdirittiSuperficie + 1
                    datiCXF.Ntesto = datiCXF.Ntesto - 1
                End If
            End If

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            ' A missing size stops the text from being written. A missing angle, further on, is
            ' only logged and replaced by 0.
            If Not strLineaLetta.Trim = "" Then
                dimensioneT = strLineaLetta.Trim
            Else
                dimensioneT = 0
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Dimensione testo non presente: " & contenuto)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";dimensione  testo non presente; " & Now)
                End If
                statoFunzione = False
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            ' The angle is stored as read; it is never converted between coordinate systems.
            If Not strLineaLetta.Trim = "" Then
                angolot = strLineaLetta.Trim
            Else
                angolot = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Angolo testo non presente: " & contenuto)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";angolo  testo non presente; " & Now)
                End If
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)


            End If
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            ' The position lines are not copied as read. Both are copied together after the
            ' optional conversion.
            If Not strLineaLetta.Trim = "" Then
                PosT(0) = strLineaLetta.Trim
            Else
                PosT(0) = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Coordinata posizione testo non presente: " & contenuto)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";coordinata posizione  testo non presente; " & Now)
                End If
                statoFunzione = False
            End If

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                PosT(1) = strLineaLetta.Trim
            Else
                PosT(1) = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Coordinata posizione testo non presente: " & contenuto)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";coordinata posizione  testo non presente; " & Now)
                End If
                statoFunzione = False
            End If

            'Vado a convertire le coordinate se è richiesto
            If statoFunzione = True Then
                ' The text position is converted only when both coordinates and the size were
                ' read; otherwise the copy receives two empty lines.
                If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PosT = Conversione.Converti(datiCXF.Origine.metodo, PosT, datiCXF.Origine)
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    ' Converted coordinates are written with three decimals in the current
                    ' culture, like every other coordinate in the copy.
                    PrintLine(fileC_GB, String.Format("{0:00.000}", PosT(0)))
                    PrintLine(fileC_GB, String.Format("{0:00.000}", PosT(1)))
                End If
            Else
                'inserisco scrittura riga vuota su file echo
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, "")
                    PrintLine(fileC_GB, "")
                End If
            End If

            myTesto.Dir_sup = DirittiSuperficie
            myTesto.angolo = angolot
            myTesto.contenuto = contenuto
            myTesto.coord_testo = PosT
            myTesto.dimensione = dimensioneT
            ' interno receives Testo_Esterno, which the main loop sets to True for records under
            ' TESTO\.
            myTesto.interno = Testo_Esterno
            myTesto.Scrivere = statoFunzione
            ' The object is returned before the Finally block clears the locals, so the caller
            ' gets it intact.
            Return myTesto

            'gestione dell'errore 
        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & "; Errore nella lettura dell'Elemento Testo (funzione LetturaTESTO): " & _
                ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " Linea: " & contalinee & _
                      "; Errore nella lettura dell'Elemento Testo " & ex.Message)
            ' Nothing makes the main loop skip this text.
            Return Nothing
        Finally
            contenuto = Nothing
            last_c = Nothing
            first_c = Nothing
            dimensioneT = 0
            angolot = 0.0
            PosT = Nothing
            DirittiSuperficie = False
            leng = 0
            statoFunzione = False
        End Try
    End Function

    ''' <summary>
    ''' Sottoprocedura di scrittura dei testi sui file spaziali di mapinfo
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ScriviTesto(ByVal testo As objects.Caratt_Testo)

        ' Same pattern as the other writers: a new writer per element, the current datiCXF handed
        ' in and taken back, and its bounding box merged into hashMetadata.
        Dim scrittoreTesto As New business.ScritturaTesto
        scrittoreTesto.log = filelogcomune

        'gestione errore
        Try
            ' Texts with a missing size or coordinate are not written.
            If testo.Scrivere = True Then

                scrittoreTesto.GeneralComune = General
                scrittoreTesto.log = filelogcomune
                scrittoreTesto.SetDatiCXF(datiCXF)

                scrittoreTesto.ScriviElementoTesto(testo)

                ' The writer's datiCXF replaces this one before the next record is read.
                datiCXF = scrittoreTesto.getDatiCXF
                RettangoloIngombro(scrittoreTesto.ReturnRettangoloIngombro)
            End If
        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & "; Errore nella scrittura Testo (funzione ScriviTesto): " & _
            ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " scrittura testo: " & testo.contenuto & ";" & ex.Message)
        Finally
            scrittoreTesto = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Funzione che consente di leggere gli oggetti simboli li classifica in simboli interni ed esterni
    ''' in base a dove sono sampati nel file cxf
    ''' </summary>
    ''' <remarks></remarks>
    Private Function LetturaSIMBOLO() As objects.Caratt_Simbolo

        ' A SIMBOLO record has four lines: symbol code, angle, X and Y.
        Dim codiceSimbolo As Integer
        Dim angolosimb As Double
        Dim pts(1) As Double
        Dim strLineaLetta As String
        Dim statoFunzione As Boolean = True
        Dim myPunto As New objects.Caratt_Simbolo

        ' The symbol is counted outside the Try, so NSimbolo grows even when reading fails.
        datiCXF.NSimbolo = datiCXF.NSimbolo + 1

        Try

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            ' A missing code or angle is only logged and replaced by 0. Only a missing coordinate
            ' stops the symbol from being written.
            If Not strLineaLetta.Trim = "" Then
                codiceSimbolo = strLineaLetta.Trim
            Else
                codiceSimbolo = 0
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Codice simbolo non presente")
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";codice simbolo non presente; " & Now)
                End If
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                angolosimb = strLineaLetta.Trim
            Else
                angolosimb = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Angolo Simbolo non presente: " & codiceSimbolo)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";angolo simbolo non presente; " & Now)
                End If
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)

            End If

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                ' As with texts, the coordinates are copied together after conversion, or as two
                ' empty lines when one is missing.
                pts(0) = strLineaLetta.Trim
            Else
                pts(0) = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Coordinata posizione simbolo non presente: " & codiceSimbolo)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";coordinata posizione simbolo non presente; " & Now)
                End If
                statoFunzione = False
            End If

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                pts(1) = strLineaLetta.Trim
            Else
                pts(1) = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Coordinata posizione simbolo non presente: " & codiceSimbolo)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";coordinata posizione simbolo non presente; " & Now)
                End If
                statoFunzione = False
            End If

            'Vado a convertire le coordinate se è richiesto
            If statoFunzione = True Then
                If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    pts = Conversione.Converti(datiCXF.Origine.metodo, pts, datiCXF.Origine)
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, String.Format("{0:00.000}", pts(0)))
                    PrintLine(fileC_GB, String.Format("{0:00.000}", pts(1)))
                End If
            Else
                'inserisco scrittura riga vuota su file echo
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, "")
                    PrintLine(fileC_GB, "")
                End If

            End If
            myPunto.Codice = codiceSimbolo
            myPunto.angoloSim = angolosimb
            ' interno receives Simbolo_Esterno, which is True for records under SIMBOLO\.
            myPunto.interno = Simbolo_Esterno
            myPunto.Coord_Punto = pts
            myPunto.Scrivere = statoFunzione
            Return myPunto

            'gestione errore
        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & "; Errore nella lettura elemento simbolo (funzione LetturaSIMBOLO): " & _
                ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " Linea: " & contalinee & _
                      "; Errore nella lettura dell'Elemento Simbolo " & ex.Message)
            Return Nothing
        Finally
            codiceSimbolo = 0
            angolosimb = 0.0
            pts = Nothing
            statoFunzione = False
            ' Resetting the shared flag here means the main loop has to set it again for every
            ' symbol; it does so in both SIMBOLO cases.
            Simbolo_Esterno = False
            myPunto = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sottoprocedura di scrittura dei simboli su mapinfo
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ScriviSimbolo(ByVal simbolo As objects.Caratt_Simbolo)

        Dim scrittoreSimbolo As New business.ScritturaSimbolo
        scrittoreSimbolo.log = filelogcomune
        'gestione dell'errore
        Try
            ' Symbols with a missing coordinate are not written.
            If simbolo.Scrivere = True Then

                scrittoreSimbolo.GeneralComune = General
                scrittoreSimbolo.log = filelogcomune
                scrittoreSimbolo.SetDatiCXF(datiCXF)

                scrittoreSimbolo.ScriviElementoSimbolo(simbolo)

                ' The writer's datiCXF replaces this one so its updates carry over to the next
                ' record.
                datiCXF = scrittoreSimbolo.getDatiCXF
                RettangoloIngombro(scrittoreSimbolo.ReturnRettangoloIngombro)
            End If
        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & "; Errore nella scrittura elemento simbolo (funzione ScriviSimbolo): " & _
                ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " scrittura simbolo: " & simbolo.Codice & "; " & ex.Message)
        Finally
            scrittoreSimbolo = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Funzione che consente di leggere gli oggetti Fiduciali( Mire) in.cxf
    ''' classificandoli in interni ed esterni in base a dove li trova
    ''' </summary>
    ''' <remarks></remarks>
    Private Function LetturaFIDUCIALE() As objects.Caratt_Fiduciale

        ' A FIDUCIALE record has six lines: point code, symbol code, point X and Y, then label X
        ' and Y.
        Dim CodiceSimboloFid As Integer
        Dim CodPuntoFid As String
        Dim strLineaLetta As String
        Dim PuntoFid(1) As Double
        Dim TestoFid(1) As Double
        Dim statoFunzione As Boolean = True
        ' There are two flags. statoFunzione guards the point itself; statoFunzioneTesto guards
        ' its label. An empty point code or a missing label coordinate only disables the label.
        Dim statoFunzioneTesto As Boolean = True
        Dim myFid As New objects.Caratt_Fiduciale

        'gestione dell'errore
        Try
            ' The fiducial is counted inside the Try but before any read, so a fiducial that fails
            ' is still counted.
            datiCXF.Nfiduciale = datiCXF.Nfiduciale + 1

            'memorizzo il codice del punto fiduciale
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            ' The point code is kept as text and becomes the valore of the object.
            CodPuntoFid = strLineaLetta.Trim

            If CodPuntoFid = Nothing Then
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                          "; Numero di fiduciale non presente")
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";numero di fiduciale non presente; " & Now)
                End If
                statoFunzioneTesto = False
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If

            'memorizzo il codice del simbolo disegnato sulla carta
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                ' A missing symbol code is only logged and replaced by 0.
                CodiceSimboloFid = strLineaLetta.Trim
            Else
                CodiceSimboloFid = 0
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Codice Punto Fiduciale non presente")
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & ";codice punto fiduciale non presente; " & Now)
                End If

            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then

                PrintLine(fileC_GB, strLineaLetta)
            End If
            'memorizzo la x della posizione esterna del fiduciale
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1
            If Not strLineaLetta.Trim = "" Then
                PuntoFid(0) = strLineaLetta.Trim
            Else
                PuntoFid(0) = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Coordinata posizione Fiduciale non presente: " & CodiceSimboloFid)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & _
                                "; Coordinata posizione Fiduciale non presente: " & CodiceSimboloFid)
                End If
                statoFunzione = False
            End If
            'memorizzo la y della posizione esterna del fiduciale
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1
            If Not strLineaLetta.Trim = "" Then
                PuntoFid(1) = strLineaLetta.Trim
            Else
                PuntoFid(1) = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Coordinata posizione Fiduciale non presente: " & CodiceSimboloFid)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & _
                                "; Coordinata posizione Fiduciale non presente: " & CodiceSimboloFid)
                End If
                statoFunzione = False
            End If


            'Vado a convertire le coordinate se è richiesto
            If statoFunzione = True Then
                ' The point is converted only when both of its coordinates were read,
                ' independently of the label.
                If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PuntoFid = Conversione.Converti(datiCXF.Origine.metodo, PuntoFid, datiCXF.Origine)
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, String.Format("{0:00.000}", PuntoFid(0)))
                    PrintLine(fileC_GB, String.Format("{0:00.000}", PuntoFid(1)))
                End If
            Else
                'inserisco scrittura riga vuota su file echo
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, "")
                    PrintLine(fileC_GB, "")
                End If
            End If

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1
            If Not strLineaLetta.Trim = "" Then
                TestoFid(0) = strLineaLetta.Trim
            Else
                TestoFid(0) = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Coordinata posizione Numero del Fiduciale non presente: " & CodiceSimboloFid)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & "; Coordinata posizione numero Fiduciale non presente: " & _
                                CodiceSimboloFid)
                End If
                statoFunzioneTesto = False
            End If

            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1
            If Not strLineaLetta.Trim = "" Then
                TestoFid(1) = strLineaLetta.Trim
            Else
                TestoFid(1) = 0.0#
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             ";Coordinata posizione Numero del Fiduciale non presente: " & CodiceSimboloFid)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & "; Coordinata posizione numero Fiduciale non presente: " & _
                                CodiceSimboloFid)
                End If

                statoFunzioneTesto = False
            End If

            'Vado a convertire le coordinate se è richiesto
            If statoFunzioneTesto = True Then
                ' The label position is converted separately, and only when the code and both
                ' label coordinates are present.
                If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    TestoFid = Conversione.Converti(datiCXF.Origine.metodo, TestoFid, datiCXF.Origine)
                End If
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, String.Format("{0:00.000}", TestoFid(0)))
                    PrintLine(fileC_GB, String.Format("{0:00.000}", TestoFid(1)))
                End If
            Else
                'inserisco scrittura riga vuota su file echo
                If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    PrintLine(fileC_GB, "")
                    PrintLine(fileC_GB, "")
                End If
            End If


            myFid.CodiceSim = CodiceSimboloFid
            ' valore may be empty; unlike texts and rasters, fiducials get no placeholder name.
            myFid.valore = CodPuntoFid
            myFid.interno = Fiduciale_Esterno
            myFid.Coord_FIduciale = PuntoFid
            myFid.Coord_TestoFid = TestoFid
            ' Scrivere follows only the point coordinates; ScrivereText follows the label.
            myFid.Scrivere = statoFunzione
            myFid.ScrivereText = statoFunzioneTesto
            Return myFid

            'gestione errori
        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & "; Errore nella lettura elemento fiduciale (funzione LetturaFIDUCIALE): " & _
                 ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " Linea: " & contalinee & _
                      "; Errore nella lettura dell'Elemento Fiduciale " & ex.Message)
            Return Nothing

        Finally
            CodPuntoFid = Nothing
            CodiceSimboloFid = 0
            PuntoFid = Nothing
            TestoFid = Nothing
            ' The external flag is not reset here; the main loop sets it before every fiducial.
            statoFunzione = False
            myFid = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sottoprocedura di scrittura dei fiduciali letti su mapinfo
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ScriviFiduciale(ByVal PF As objects.Caratt_Fiduciale)
        Dim ScrivoPuntoFid As New business.ScritturaFiduciale
        ScrivoPuntoFid.log = filelogcomune

        Try
            ' Only the point flag decides whether anything is written. The label flag travels
            ' inside the object for the writer to use.
            If PF.Scrivere = True Then

                ScrivoPuntoFid.GeneralComune = General
                ScrivoPuntoFid.log = filelogcomune
                ScrivoPuntoFid.SetDatiCXF(datiCXF)
                ScrivoPuntoFid.ScriviElementoFiduciale(PF)

                ' The writer's datiCXF replaces this one before the next record.
                datiCXF = ScrivoPuntoFid.getDatiCXF
                RettangoloIngombro(ScrivoPuntoFid.ReturnRettangoloIngombro)
            End If
        Catch ex As Exception
            PrintLine(filelogcomune, "Errore: " & Nomefile & " scrittura pf: " & PF.valore & "; " & ex.Message)
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & "; Errore nella scrittura elemento fiduciale (funzione ScriviFIDUCIALE): " & _
                ex.Message & "; " & ex.StackTrace)
        Finally
            ScrivoPuntoFid = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Funzione che legge le linee interne ed esterne e le classifica in base a dove le trova
    ''' sul cxf
    ''' </summary>
    Private Function LetturaLINEA() As objects.Caratt_Linea
        ' A LINEA record has a stroke type line, a vertex count line, then X and Y for each
        ' vertex.
        Dim numVertLinea As Long
        Dim coord_pol(,) As Double
        Dim TrattoL As Integer
        Dim strLineaLetta As String
        Dim statoFunzione As Boolean = True
        Dim cont As Integer
        Dim codLinea As Integer
        Dim myLinea As New objects.Caratt_Linea

        ' The line is counted outside the Try, so Nlinea also counts lines whose reading fails.
        datiCXF.Nlinea = datiCXF.Nlinea + 1

        Try

            'leggo il tratto della linea
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                ' A missing stroke type becomes 0, which later maps to line code 0 without a table
                ' lookup.
                TrattoL = strLineaLetta.Trim
            Else
                TrattoL = 0
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Tipo di tratto della linea non presente")
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & "; Tipo di tratto della linea non presente ")
                End If
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If


            'leggo il numero dei vertici della linea
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                ' A missing vertex count stops the line from being written, and no vertex line is
                ' read, since the loop runs from 0 to -1.
                numVertLinea = strLineaLetta.Trim
            Else
                numVertLinea = 0

                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Numero vertici della linea non presente: " & TrattoL)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & "; Numero vertici della linea non presente: " & TrattoL)
                End If
                statoFunzione = False
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If


            'carico le coordinate dei vertici della linea
            'reimposto la dimensione delle matrici 
            ReDim coord_pol(numVertLinea - 1, 1)
            ' coord_pol holds one row [X, Y] per vertex, converted in place when the record is
            ' complete so far.
            For cont = 0 To numVertLinea - 1
                'leggo la x della linea
                strLineaLetta = LineInput(fileC)
                contalinee = contalinee + 1
                If Not strLineaLetta.Trim = "" Then
                    coord_pol(cont, 0) = strLineaLetta.Trim
                Else
                    coord_pol(cont, 0) = 0.0#
                    PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                       "; Coordinata vertici della linea non presente: " & TrattoL)
                    If logger.IsInfoEnabled = True Then
                        logger.Info(Nomefile & " Linea: " & contalinee & "; coordinata vertici della linea non presente: " & TrattoL)
                    End If
                    statoFunzione = False
                End If

                'leggo la y della linea
                strLineaLetta = LineInput(fileC)
                contalinee = contalinee + 1

                If Not strLineaLetta.Trim = "" Then
                    coord_pol(cont, 1) = strLineaLetta.Trim
                Else
                    coord_pol(cont, 1) = 0.0#
                    PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                          "; Coordinata vertici della linea non presente: " & TrattoL)
                    If logger.IsInfoEnabled = True Then
                        logger.Info(Nomefile & " Linea: " & contalinee & "; coordinata vertici della linea non presente: " & TrattoL)
                    End If
                    statoFunzione = False
                End If
                ' As in the other readers, a missing coordinate disables conversion and writing
                ' for every vertex that follows.
                If statoFunzione = True Then

                    Dim tmp_Vertici(1) As Double
                    tmp_Vertici(0) = coord_pol(cont, 0)
                    tmp_Vertici(1) = coord_pol(cont, 1)

                    If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        ' Each vertex is converted on its own with the current Origine.
                        tmp_Vertici = Conversione.Converti(datiCXF.Origine.metodo, tmp_Vertici, datiCXF.Origine)
                    End If

                    'memorizzo le coordiante convertite

                    coord_pol(cont, 0) = tmp_Vertici(0)
                    coord_pol(cont, 1) = tmp_Vertici(1)

                    If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(0)))
                        PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(1)))
                    End If
                    tmp_Vertici = Nothing

                Else
                    If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        PrintLine(fileC_GB, "")
                        PrintLine(fileC_GB, "")
                    End If
                End If

            Next
            ' RicavaCodLinea maps the stroke type to a line code through the tables in General; 0
            ' skips the lookup.
            If TrattoL <> 0 Then
                codLinea = RicavaCodLinea(TrattoL)
            Else
                codLinea = 0
            End If
            myLinea.Tratto = TrattoL
            myLinea.linea = codLinea
            myLinea.N_VerticiLinea = numVertLinea
            myLinea.Coord_Polilinea = coord_pol
            ' interno receives Linea_Esterno, which is True for records under LINEA\.
            myLinea.interno = Linea_Esterno
            ' Only scrittura decides whether ScriviLinea stores the line.
            myLinea.scrittura = statoFunzione

            Return myLinea
            'gestione dell'errore
        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Linea: " & contalinee & "; Errore nella lettura elemento Linea (funzione LetturaLINEA): " & _
                ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " Linea: " & contalinee & _
                      "; Errore nella lettura dell'Elemento Linea " & ex.Message)
            ' Nothing makes the main loop skip this line.
            Return Nothing
        Finally
            codLinea = 0
            TrattoL = 0
            numVertLinea = 0
            coord_pol = Nothing
            statoFunzione = False
            strLineaLetta = Nothing
            myLinea = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Funzione che restituisce il codice linea associato al tipo di tratto
    ''' </summary>
    ''' <remarks></remarks>
    Private Function RicavaCodLinea(ByVal tratto As Integer) As Integer
        Dim codicetratto As Integer
        Try
            Dim i As Integer
            ' TipiTratto and TipiLinea are parallel arrays. The first index whose stroke equals
            ' tratto gives the code at the same index in TipiLinea, so a match at TipiTratto(2)
            ' returns TipiLinea(2). With no match the result stays 0.
            For i = 0 To UBound(General.TipiTratto)
                If General.TipiTratto(i) = tratto Then
                    codicetratto = General.TipiLinea(i)
                    Exit For
                End If
            Next i

            ' The return value is taken before Finally clears codicetratto, so the reset does not
            ' change it.
            Return codicetratto

        Catch ex As Exception
            PrintLine(filelogcomune, "Errore: " & Nomefile & " ricerca cod linea: " & tratto & "; " & ex.Message)
            logger.Error("Errore " & Nomefile & " ricerca cod linea: " & tratto & "; (funzione RicavaCodLinea): " & _
                ex.Message & "; " & ex.StackTrace)
            ' Errors, for example TipiTratto not set in General, give code 0 and are logged.
            Return 0
        Finally
            codicetratto = 0
        End Try
    End Function

    ''' <summary>
    ''' Sottoprocedura che scrive l'ennesima linea letta dal cxf
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ScriviLinea(ByVal linea As objects.Caratt_Linea)
        Dim scrittoreLinea As New business.ScritturaLinea
        scrittoreLinea.log = filelogcomune

        'gestione errore
        Try
            ' Lines with a missing count or coordinate are not written.
            If linea.scrittura = True Then

                scrittoreLinea.GeneralComune = General
                scrittoreLinea.log = filelogcomune
                scrittoreLinea.SetDatiCXF(datiCXF)

                scrittoreLinea.ScriviElementoLinea(linea)

                ' The writer's datiCXF replaces this one before the next record.
                datiCXF = scrittoreLinea.getDatiCXF
                RettangoloIngombro(scrittoreLinea.ReturnRettangoloIngombro)
            End If
        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Scrittura Linea con tratto: " & linea.Tratto & "; (funzione ScriviLinea): " & _
                ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " Scrittura Linea con tratto: " & linea.Tratto & "; " & ex.Message)
        Finally
            scrittoreLinea = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Funzione pubblica che restituisce la riga del report finale
    ''' </summary>
    Public Function returnReport() As String
        ' Call it after LeggiCXF. Each call recomputes the internal counts from the totals, so
        ' calling it twice gives the same line.
        Return ScriviReport()
    End Function

    ''' <summary>
    ''' Sottoprocedura che legge il riferimento raster dal file cxf
    ''' </summary>
    Private Function LetturaRIF_RASTER() As objects.Caratt_Raster
        ' Five rows of [X, Y]: the four corners read from the file and a fifth that repeats the
        ' first to close the frame.
        Dim CoordRaster(4, 1) As Double
        Dim raster As New objects.Caratt_Raster
        Dim lettura, contenutoTrim As String
        Dim statoFunzione As Boolean = True
        Dim i As Integer

        ' The raster is counted outside the Try, so it counts even when reading fails.
        datiCXF.NriferimentoRaster = datiCXF.NriferimentoRaster + 1

        Try
            lettura = LineInput(fileC)
            contalinee = contalinee + 1

            contenutoTrim = lettura.Trim
            ' An empty raster name gets a placeholder built like the text one: map name, NLL and
            ' the shared counter.
            If contenutoTrim = Nothing Then

                inull = inull + 1
                contenutoTrim = NomeMappa & "NLL" & inull
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                              "; Nome file raster non presente")
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & "; Nome file raster non presente")
                End If
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, lettura)
            End If

            ' Exactly four corners are read, eight lines, whatever the file holds.
            For i = 0 To 3
                lettura = LineInput(fileC)
                contalinee = contalinee + 1

                If Not lettura.Trim = "" Then
                    CoordRaster(i, 0) = lettura.Trim
                Else
                    CoordRaster(i, 0) = 0.0#
                    PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                   "; Coordinata vertici del riferimento raster non presente: " & contenutoTrim)
                    If logger.IsInfoEnabled = True Then
                        logger.Info(Nomefile & " Linea: " & contalinee & "; Coordinata vertici del riferimento raster non presente: " & _
                                     contenutoTrim)
                    End If
                    ' statoFunzione is not reset between corners. Once a corner is incomplete, the
                    ' later corners stay unconverted, go to the copy as empty lines, and the frame
                    ' is not written.
                    statoFunzione = False
                End If

                lettura = LineInput(fileC)
                contalinee = contalinee + 1

                If Not lettura.Trim = "" Then
                    CoordRaster(i, 1) = lettura.Trim
                Else
                    CoordRaster(i, 1) = 0.0#
                    PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                      "; Coordinata vertici del riferimento raster non presente: " & contenutoTrim)
                    If logger.IsInfoEnabled = True Then
                        logger.Info(Nomefile & " Linea: " & contalinee & "; Coordinata vertici del riferimento raster non presente: " & _
                                     contenutoTrim)
                    End If
                    statoFunzione = False
                End If

                'Vado a convertire le coordinate se è richiesto
                If statoFunzione = True Then

                    ' Each corner is converted on its own as a two-element point, like a polygon
                    ' vertex.
                    Dim temp(1) As Double
                    temp(0) = CoordRaster(i, 0)
                    temp(1) = CoordRaster(i, 1)

                    If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        temp = Conversione.Converti(datiCXF.Origine.metodo, temp, datiCXF.Origine)
                    End If

                    CoordRaster(i, 0) = temp(0)
                    CoordRaster(i, 1) = temp(1)

                    If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        PrintLine(fileC_GB, String.Format("{0:00.000}", temp(0)))
                        PrintLine(fileC_GB, String.Format("{0:00.000}", temp(1)))
                    End If
                    temp = Nothing
                Else
                    If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        PrintLine(fileC_GB, "")
                        PrintLine(fileC_GB, "")
                    End If
                End If
            Next

            ' The closing row copies the first corner after conversion, so the frame is a closed
            ' ring in the output system.
            CoordRaster(4, 0) = CoordRaster(0, 0)
            CoordRaster(4, 1) = CoordRaster(0, 1)

            raster.Coord_VerticiRaster = CoordRaster
            raster.NomeR = contenutoTrim
            ' Scrivere is False if any of the eight coordinate lines was empty.
            raster.Scrivere = statoFunzione
            Return raster

        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Errore nella lettura dell'Elemento Riferimento Raster (funzione LetturaRIF_RASTER): " & _
                ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: " & Nomefile & " Linea: " & contalinee & _
                       "; Errore nella lettura dell'Elemento Riferimento Raster " & ex.Message)
            Return Nothing
        Finally
            contenutoTrim = Nothing
            CoordRaster = Nothing
            statoFunzione = False
            lettura = Nothing
            raster = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sottoprocedura che scrive lo ennesimo riferimento raster letto dal file cxf
    ''' </summary>
    Private Sub ScriviRaster(ByVal raster As objects.Caratt_Raster)
        Dim scrittoreRaster As New business.ScritturaRaster
        scrittoreRaster.log = filelogcomune

        Try
            ' Raster references with a missing corner are not written.
            If raster.Scrivere = True Then
                scrittoreRaster.GeneralComune = General
                scrittoreRaster.log = filelogcomune
                scrittoreRaster.SetDatiCXF(datiCXF)

                scrittoreRaster.ScriviElementoRaster(raster)

                ' The writer's datiCXF replaces this one before the next record.
                datiCXF = scrittoreRaster.getDatiCXF
                RettangoloIngombro(scrittoreRaster.ReturnRettangoloIngombro)

            End If
        Catch ex As Exception
            PrintLine(filelogcomune, "Errore: " & Nomefile & " raster: " & raster.NomeR & "; " & ex.Message)
            logger.Error("Errore " & Nomefile & " Errore nella scrittura dell'Elemento Riferimento Raster " & raster.NomeR & _
                    " (funzione ScriviRaster): " & ex.Message & "; " & ex.StackTrace)
        Finally
            scrittoreRaster = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Funzione che legge i libretti dei punti trigonometrici
    ''' </summary>
    Private Function LetturaLIBRETTO() As objects.Caratt_libretto
        ' A LIBRETTO record has a protocol line, a stroke type line, a vertex count line, then X
        ' and Y per vertex.
        Dim numVertLib As Long
        Dim TrattoLib As Integer
        Dim Cordinate(,) As Double
        Dim strLineaLetta, protocollo As String
        Dim statoFunzione As Boolean = True
        Dim libretto As New objects.Caratt_libretto
        Dim i As Integer

        Try
            ' The libretto is counted inside the Try but before any read, so failed libretti are
            ' counted too.
            datiCXF.Nlibretto = datiCXF.Nlibretto + 1

            'carico il protocollo del libretto
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            ' The protocol line goes to the copy as read, even when empty.
            protocollo = strLineaLetta.Trim
            If protocollo = Nothing Then

                inull = inull + 1
                ' An empty protocol gets the same placeholder pattern as texts and rasters.
                protocollo = NomeMappa & "NLL" & inull

                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                              "; Numero di Protocollo per Libretto non presente")
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & "; Numero di Protocollo per Libretto non presente")
                End If
            End If
            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If
            'leggo il tratto dell'elemento libretto
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                ' A missing stroke type is only logged. Unlike LetturaLINEA, no line code is
                ' derived here.
                TrattoLib = strLineaLetta.Trim
            Else
                TrattoLib = 0
                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Tipo tratto dell'elemento Libretto non presente: " & protocollo)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & "; Tipo tratto dell'elemento Libretto non presente: " & protocollo)
                End If
            End If

            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If


            'leggo il numero dei vertici della linea
            strLineaLetta = LineInput(fileC)
            contalinee = contalinee + 1

            If Not strLineaLetta.Trim = "" Then
                ' A missing vertex count disables the libretto, and no vertex line is read.
                numVertLib = strLineaLetta.Trim
            Else
                numVertLib = 0

                PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                             "; Numero vertici linea dell'elemento Libretto non presente: " & protocollo)
                If logger.IsInfoEnabled = True Then
                    logger.Info(Nomefile & " Linea: " & contalinee & "; Numero vertici linea dell'elemento Libretto non presente: " & _
                                protocollo)
                End If
                statoFunzione = False
            End If
            If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                PrintLine(fileC_GB, strLineaLetta)
            End If

            'dimensiono la matrice che conterra le coordinate dei vertici delle linee
            ReDim Cordinate(numVertLib - 1, 1)
            ' Cordinate is sized for the declared count, and each vertex is converted in place
            ' while all values are present.
            For i = 0 To numVertLib - 1
                'leggo la x della linea
                strLineaLetta = LineInput(fileC)
                contalinee = contalinee + 1

                If Not strLineaLetta.Trim = "" Then
                    Cordinate(i, 0) = strLineaLetta.Trim
                Else
                    Cordinate(i, 0) = 0.0#
                    PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                       "; Coordinata vertici linea dell'elemento Libretto non presente: " & protocollo)
                    If logger.IsInfoEnabled = True Then
                        logger.Info(Nomefile & " Linea: " & contalinee & "; Coordinata vertici linea dell'elemento Libretto non presente: " & _
                                     protocollo)
                    End If
                    statoFunzione = False
                End If

                'leggo la y della linea
                strLineaLetta = LineInput(fileC)
                contalinee = contalinee + 1

                If Not strLineaLetta.Trim = "" Then
                    Cordinate(i, 1) = strLineaLetta.Trim
                Else
                    Cordinate(i, 1) = 0.0#
                    PrintLine(filelogcomune, "Attenzione: " & Nomefile & " Linea: " & contalinee & _
                          "; Coordinata vertici linea dell'elemento Libretto non presente: " & protocollo)
                    If logger.IsInfoEnabled = True Then
                        logger.Info(Nomefile & " Linea: " & contalinee & "; Coordinata vertici linea dell'elemento Libretto non presente: " & _
                                     protocollo)
                    End If
                    statoFunzione = False
                End If

                'Vado a convertire le coordinate se è richiesto
                If statoFunzione = True Then

                    Dim tmp_Vertici(1) As Double
                    tmp_Vertici(0) = Cordinate(i, 0)
                    tmp_Vertici(1) = Cordinate(i, 1)

                    If datiCXF.MappaGiàGB = False And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        ' Each vertex is converted with the current Origine, as in the other
                        ' readers.
                        tmp_Vertici = Conversione.Converti(datiCXF.Origine.metodo, tmp_Vertici, datiCXF.Origine)
                    End If

                    'memorizzo le coordiante convertite
                    Cordinate(i, 0) = tmp_Vertici(0)
                    Cordinate(i, 1) = tmp_Vertici(1)

                    If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(0)))
                        PrintLine(fileC_GB, String.Format("{0:00.000}", tmp_Vertici(1)))
                    End If
                    tmp_Vertici = Nothing
                Else
                    If CreaCXFGB = True And Not RiferimentoOut = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        PrintLine(fileC_GB, "")
                        PrintLine(fileC_GB, "")
                    End If
                End If

            Next
            libretto.Prot = protocollo
            libretto.Tratto = TrattoLib
            libretto.N_VerticiLib = numVertLib
            libretto.CoordVerticiLib = Cordinate
            ' Only this flag decides whether ScriviLibretto stores the libretto.
            libretto.scrivere = statoFunzione
            Return libretto

        Catch ex As Exception
            PrintLine(filelogcomune, "Errore: " & Nomefile & " Linea: " & contalinee & _
                      "; Errore nella lettura dell'Elemento Libretto " & ex.Message)
            logger.Error("Errore " & Nomefile & " Errore nella LETTURA dell'Elemento Libretto (funzione LetturaLIBRETTO): " & _
                ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            protocollo = Nothing
            TrattoLib = 0
            numVertLib = 0
            Cordinate = Nothing
            statoFunzione = False
            strLineaLetta = Nothing
            libretto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sottoprocedura che scrive i libretti sui coorispondenti file
    ''' </summary>
    Private Sub ScriviLibretto(ByVal libr As objects.Caratt_libretto)
        Dim scrittoreLibretto As New business.ScritturaLibretto
        scrittoreLibretto.log = filelogcomune
        Try
            ' Libretti with a missing count or coordinate are not written.
            If libr.scrivere = True Then
                scrittoreLibretto.GeneralComune = General
                scrittoreLibretto.log = filelogcomune
                scrittoreLibretto.SetDatiCXF(datiCXF)

                scrittoreLibretto.ScriviElementoLibretto(libr)

                ' The writer's datiCXF replaces this one and its extent is merged, as for every
                ' other element.
                datiCXF = scrittoreLibretto.getDatiCXF
                RettangoloIngombro(scrittoreLibretto.ReturnRettangoloIngombro)

            End If
        Catch ex As Exception
            PrintLine(filelogcomune, "Errore: " & Nomefile & " scrittura libretto: " & libr.Prot & "; " & ex.Message)
            logger.Error("Errore " & Nomefile & " Errore nella scrittura dell'Elemento Libretto " & libr.Prot & _
                    " (funzione ScriviLibretto): " & ex.Message & "; " & ex.StackTrace)

        Finally
            scrittoreLibretto = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Funzione di scrittura del report finale
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ScriviReport() As String
        ' Builds a single CSV line from datiCXF, the file name and contalinee. It writes the
        ' derived internal counts back into datiCXF along the way.
        Dim stringaReport As String
        Dim rigacomp As String = vbNewLine
        Dim key As String
        Dim keyprin As String
        Dim tipoTrasformazione, Fondiario, QuadroUnione As String
        Dim spostamMetric_X, spostamMetric_Y As Double
        Try
            'costruisco il report finale
            keyprin = datiCXF.NomeFile.Substring(0, 4)
            ' keyprin is the first 4 characters of datiCXF.NomeFile and key the first 11. Left
            ' returns the whole name when it is shorter, while Substring throws for names under 4
            ' characters, which makes the report Nothing.
            key = Left(datiCXF.NomeFile, 11)

            'correggo i dati
            datiCXF.NsimboliInterni = datiCXF.NSimbolo - datiCXF.NsimboliEsterni
            ' Internal counts are totals minus external ones. For example, 120 texts with 20
            ' external give 100 internal; texts in parentheses have already been taken out of
            ' Ntesto.
            datiCXF.NtestiInterni = datiCXF.Ntesto - datiCXF.NtestiEsterni
            datiCXF.NfiducialiInterni = datiCXF.Nfiduciale - datiCXF.NfiducialiEsterni
            datiCXF.NlineeInterne = datiCXF.Nlinea - datiCXF.NlineeEsterne

            ' Booleans are written as SI or NO.
            If datiCXF.Fondiario = True Then
                Fondiario = "SI"
            Else
                Fondiario = "NO"
            End If

            If datiCXF.QuadroUnione = True Then
                QuadroUnione = "SI"
            Else
                QuadroUnione = "NO"
            End If

            ' With no origin, the transformation column is empty and both shifts are 0. This is
            ' the case for maps already in the target system, and for any run where no origin was
            ' set.
            If datiCXF.Origine Is Nothing Then
                tipoTrasformazione = Nothing
                spostamMetric_X = 0.0
                spostamMetric_Y = 0.0
            Else
                tipoTrasformazione = datiCXF.Origine.nomeTrasformazione
                ' Only for Ricomposizione-affine are the scale factors reported, as percentage
                ' deviation from 1. For example, SeX 1.0002 gives (1.0002 - 1) * 100 = 0.02.
                If tipoTrasformazione = "Ricomposizione-affine" Then
                    spostamMetric_X = (datiCXF.Origine.SeX - 1) * 100
                    spostamMetric_Y = (datiCXF.Origine.SeY - 1) * 100
                Else
                    spostamMetric_X = 0.0
                    spostamMetric_Y = 0.0
                End If
            End If

            ' The line holds 28 values in a fixed order and ends with a trailing comma. Numbers
            ' become text by string concatenation, which follows the current culture.
            stringaReport = key & "," & _
            keyprin & "," & _
            Nomefile & "," & _
            datiCXF.Scala & "," & _
            contalinee & "," & _
            datiCXF.NBordo & "," & _
            datiCXF.Nmappa & "," & _
            datiCXF.Nstrada & "," & _
            datiCXF.Nacqua & "," & _
            datiCXF.Nedificio & "," & _
            datiCXF.Nparticella & "," & _
            datiCXF.NtestiInterni & "," & _
            datiCXF.NtestiEsterni & "," & _
            datiCXF.NsimboliInterni & "," & _
            datiCXF.NsimboliEsterni & "," & _
            datiCXF.NfiducialiInterni & "," & _
            datiCXF.NfiducialiEsterni & "," & _
            datiCXF.NlineeInterne & "," & _
            datiCXF.NlineeEsterne & "," & _
            datiCXF.NriferimentoRaster & "," & _
            datiCXF.Nlibretto & "," & _
            datiCXF.NdirittiSuperficie & "," & _
            Fondiario & "," & _
            QuadroUnione & "," & _
            tipoTrasformazione & "," & _
            spostamMetric_X & "," & _
            spostamMetric_Y & "," & _
            datiCXF.rapportoAree & ","


            ' The string is returned before the Finally block clears the local.
            Return stringaReport
        Catch ex As Exception
            PrintLine(filelogcomune, "Errore: " & Nomefile & "; Errore nella scrittura del report " & ex.Message)
            logger.Error("Errore " & Nomefile & " Errore nella scrittura del report " & datiCXF.NomeFile & _
                    " (funzione ScriviLibretto): " & ex.Message & "; " & ex.StackTrace)
            ' On error the caller receives Nothing instead of a report line.
            Return Nothing
        Finally
            QuadroUnione = Nothing
            stringaReport = Nothing
            rigacomp = Nothing
            tipoTrasformazione = Nothing
            spostamMetric_X = 0.0
            spostamMetric_Y = 0.0
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna per ogni record del file tabella che rappresenta il metadata anche il valore della scala.
    ''' </summary>
    ''' <param name="scala">Valore della scala</param>
    ''' <remarks></remarks>
    Private Sub AggiornoScalaMetadata(ByVal scala As String)
        ' The metadata values are used through late binding, so each entry must expose a scala
        ' member.
        Dim o As Object

        For Each o In hashMetadata.Values
            ' An empty scala takes the new value. Otherwise the value is appended only if it is
            ' not already in the comma list: 1000 then 2000 gives 1000,2000, and another 1000
            ' leaves it unchanged.
            If o.scala = Nothing Then
                o.scala = scala
            ElseIf Array.IndexOf(CStr(o.scala).Split(","c), scala.Trim) = -1 Then
                o.scala = o.scala & "," & scala
            End If
        Next

    End Sub


    ''' <summary>
    ''' Controlla il rettangolo di ingombro con le coordinate che sono state ricampionate
    ''' </summary>
    ''' <param name="nuoveCoord">Nuove coordinate del rettangolo d'ingombro</param>
    ''' <remarks></remarks>
    Private Sub RettangoloIngombro(ByVal nuoveCoord As ListDictionary)
        ' Each key of nuoveCoord names a table that must exist in hashMetadata. That table's
        ' extent is widened to include the writer's box, and a side still at 0 counts as unset.
        Try
            Dim nomeTab As String
            Dim Y_max, Y_min As Double
            Dim X_max, X_min As Double

            For Each nomeTab In nuoveCoord.Keys
                ' The current extents are read first so each side can be compared with the new
                ' box.
                Y_max = hashMetadata.Item(nomeTab).Nord
                Y_min = hashMetadata.Item(nomeTab).Sud
                X_max = hashMetadata.Item(nomeTab).Est
                X_min = hashMetadata.Item(nomeTab).Ovest

                ' For example, Nord 0 and ymax 5000 give 5000, and a later ymax of 4800 leaves
                ' 5000. Sud, Est and Ovest follow the same rule in their direction.
                If Y_max = 0 Or nuoveCoord(nomeTab).ymax > Y_max Then
                    hashMetadata.Item(nomeTab).Nord = nuoveCoord(nomeTab).ymax
                End If

                If Y_min = 0 Or nuoveCoord(nomeTab).ymin < Y_min Then
                    hashMetadata.Item(nomeTab).Sud = nuoveCoord(nomeTab).ymin
                End If

                If X_max = 0 Or nuoveCoord(nomeTab).Xmax > X_max Then
                    hashMetadata.Item(nomeTab).Est = nuoveCoord(nomeTab).xmax
                End If

                If X_min = 0 Or nuoveCoord(nomeTab).xmin < X_min Then
                    hashMetadata.Item(nomeTab).Ovest = nuoveCoord(nomeTab).xmin
                End If

                ' numrecord is replaced with the writer's count, not added to it.
                hashMetadata.Item(nomeTab).numrecord = nuoveCoord(nomeTab).NumRecord
            Next

        Catch ex As Exception
            ' A missing table key or member makes the late-bound access throw. The error is logged
            ' and the remaining tables of this call are skipped.
            logger.Error("Errore " & Nomefile & " Errore nel calcolo del rettangolo d'ingombro " & datiCXF.NomeFile & _
                    " (funzione RettangoloIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo del rettangolo d'ingombro " & Nomefile & "; " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Funzione che calcola l'Area del poligono.
    ''' L'Area viene calcolata chiudendo il poligono alla prima coordinata.
    ''' </summary>
    Function CalcoloArea(ByVal x() As Double, ByVal y() As Double) As Double

        'Modifica del 20/02/2012
        Dim AreaReverse As Double

        ' Uses the trapezoid formula over consecutive vertices and returns the absolute value, so
        ' the ring's orientation does not matter.
        Try
            Dim index As Integer
            ' Only consecutive pairs are summed, so the ring is closed only when the last vertex
            ' repeats the first. A single vertex gives 0.
            For index = 0 To UBound(x) - 1
                ' Worked example: the square (0,0), (0,10), (10,10), (10,0), (0,0) gives terms 0,
                ' 100, 0 and 0, so the area is 100.
                AreaReverse = AreaReverse + ((y(index + 1) + y(index)) * (x(index + 1) - x(index))) / 2.0
            Next

            ' The absolute value is taken before Finally resets AreaReverse, so the reset does not
            ' affect the result.
            Return Math.Abs(AreaReverse)

        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Errore nel calcolo area " & datiCXF.NomeFile & _
                    " (funzione CalcoloArea): " & ex.Message & "; " & ex.StackTrace)
            ' An error, for example y shorter than x, returns 0 and is logged.
            Return 0.0
        Finally
            AreaReverse = 0.0

        End Try
    End Function

    ''' <summary>
    ''' Funzione che calcola l'Area del poligono in presenza di isole.
    ''' </summary>
    Function CalcoloAreaIsole(ByVal x() As Double, ByVal y() As Double, ByVal numIsole As Double, _
                        ByVal numBordoEsterno As Long, _
                        ByVal NumVertIsole() As Long, ByVal numvertisola As Long) As Double

        ' x and y hold the outer ring first, then each island in order, exactly as LetturaBordo
        ' fills the flat arrays. numBordoEsterno is the outer vertex count, not the total.
        Dim AreaBordoEst, AreaIsola, AreaTotBordo As Double
        Dim indice As Integer = 0

        ' The outer ring is copied from the front of x and y into arrays of exactly
        ' numBordoEsterno elements.
        Dim xesterni() As Double = New Double(numBordoEsterno - 1) {}
        Dim xIsola() As Double
        Dim yesterni() As Double = New Double(numBordoEsterno - 1) {}
        Dim yIsola() As Double

        Try
            Dim k, h, i As Integer

            'fase 1 calcolo dell'area del bordo 
            If numIsole = 1 Then
                ' The one-island branch uses numvertisola and leaves NumVertIsole unused.
                For k = 0 To numBordoEsterno - 1
                    xesterni(k) = x(k)
                    yesterni(k) = y(k)
                Next

                AreaBordoEst = CalcoloArea(xesterni, yesterni)

                'fase 2 calcolo dell'area dell'isola singola del bordo
                ReDim xIsola(numvertisola - 1)
                ReDim yIsola(numvertisola - 1)

                ' The island starts right after the outer ring. For example, with 7 outer and 5
                ' island vertices it is x(7) to x(11).
                For h = CInt(numBordoEsterno) To (numBordoEsterno + numvertisola - 1)
                    xIsola(h - numBordoEsterno) = x(h)
                    yIsola(h - numBordoEsterno) = y(h)
                Next

                AreaIsola = CalcoloArea(xIsola, yIsola)

                'fase 3 calcolo dell'area netta del bordo togliendo le aree dell'isola 
                AreaTotBordo = AreaBordoEst - AreaIsola

                ' Net area is the outer area minus the island area.
                Return AreaTotBordo

            Else

                'fase 1 calcolo dell'area del bordo 
                For k = 0 To numBordoEsterno - 1
                    ' indice runs through the arrays continuously, so after the outer ring it
                    ' points at the first vertex of the first island.
                    xesterni(k) = x(indice)

                    yesterni(k) = y(indice)

                    indice = indice + 1
                Next

                AreaBordoEst = CalcoloArea(xesterni, yesterni)

                'fase 2 calcolo delle aree delle isole da togliere all'area del bordo

                For i = 0 To numIsole - 1

                    ' Each island gets arrays of its own size, taken from NumVertIsole.
                    ReDim xIsola(NumVertIsole(i) - 1)
                    ReDim yIsola(NumVertIsole(i) - 1)

                    For h = 0 To (NumVertIsole(i) - 1)

                        xIsola(h) = x(indice)

                        yIsola(h) = y(indice)

                        indice = indice + 1
                    Next

                    ' Each island's area is computed as its own ring, closed only if its last
                    ' vertex repeats its first.
                    AreaIsola = CalcoloArea(xIsola, yIsola)

                    ' Islands are subtracted one at a time. For example, an outer area of 1000
                    ' with islands of 100 and 50 gives 850.
                    AreaBordoEst = AreaBordoEst - AreaIsola

                Next

                'fase 3 calcolo dell'area netta del bordo togliendo le aree dell'isola 
                AreaTotBordo = AreaBordoEst

                Return AreaTotBordo

            End If

        Catch ex As Exception
            logger.Error("Errore " & Nomefile & " Errore nel calcolo area con isole " & datiCXF.NomeFile & _
                    " (funzione CalcoloAreaIsole): " & ex.Message & "; " & ex.StackTrace)
            ' If the counts do not match the array lengths, the index error is caught and 0 is
            ' returned.
            Return 0.0
        Finally
            AreaTotBordo = 0.0
            AreaBordoEst = 0.0
            AreaIsola = 0.0
            xesterni = Nothing
            yesterni = Nothing
            xIsola = Nothing
            yIsola = Nothing
        End Try

    End Function

End Class
End Namespace
