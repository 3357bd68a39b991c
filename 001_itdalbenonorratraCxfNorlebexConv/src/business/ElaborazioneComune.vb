' Processes one municipality code end to end. It resolves a display name, then makes one pass for
' each reference system chosen in the input. Each pass prepares the output databases, loads every
' CXF file into them and writes the GeoMedia and XML metadata, then optionally exports DXF and
' shapefiles. The field DatiPerAgg carries state between steps: PredisposizioneFile sets it,
' ElaboraCXF replaces it after each file, and every later step reads it. Within a pass the order
' is fixed: prepare, load the CXF files (with periodic warehouse reopening, the XCF_AAA_DATIAGG
' row, metadata, closing and ADO field completion), XML metadata, DXF, shape, then close the file
' numbers.
Imports System.IO
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities

Namespace business
	Public Class ElaborazioneComune
        ''' <summary>
        ''' File number of the municipality log opened through the VB FileSystem functions. It is
        ''' reloaded from DatiPerAgg.FileLOG on every reference-system pass, handed to each helper
        ''' object and used directly by PrintLine in the error handlers.
        ''' </summary>
        Public log As Integer
        ''' <summary>
        ''' Set by the caller and cleared in the Finally of ElaboraSingoloComune, so a reused
        ''' instance needs it assigned again before each call.
        ''' </summary>
        Public Frm As FormGenerale
        Public GestioneForm As controllers.GestioneFormElaboraz
        ''' <summary>
        ''' Is Nothing until PredisposizioneFile succeeds. Every later step reads MDb, ListMetadata
        ''' or FileLOG from it, including the error handlers that build messages from MDb(0).
        ''' </summary>
        Private DatiPerAgg As objects.DatiPerComune
        ''' <summary>
        ''' Display name of the municipality. It holds the looked-up name or, if the lookup yields
        ''' Nothing, the raw code. It is used in log messages and by the XML, DXF and shape steps.
        ''' </summary>
        Private nomeFile As String

        ''' <summary>
        ''' Returns True once the loop over reference systems completes. Errors inside a single pass
        ''' are caught and logged in ElaboraComune_SistemaRif, so they do not change this result.
        ''' Only an exception raised here gives False.
        ''' </summary>
        Public Function ElaboraSingoloComune(ByVal codice As String, ByVal ElencoFileCXF As IEnumerable, ByVal pathsOut As PathOut, ByVal datiInput As InfoInput, ByVal DatiAreeOmogenee As Specialized.ListDictionary) As Boolean
            ' One-based position of the current system in datiInput.SistemiRif. Downstream, the
            ' value 1 is the only one that advances the processed-CXF counter.
            Dim numsisRif As Integer = 0
            Try
                'trova nome file dati da comune
                nomeFile = RicavaNomeFile(codice)
                ' RicavaNomeFile returns Nothing when the lookup throws, so the code itself
                ' becomes the name.
                If nomeFile Is Nothing Then
                    nomeFile = codice
                End If
                ' Underscores in the name are shown as spaces in the progress display only;
                ' nomeFile keeps them.
                C_gestoreForm.CaricaLineaRich(nomeFile.Replace("_", " "), "", False, True, True)

                ' The counter increments before the system is checked. For example, with
                ' SistemiRif = [GaussBoaga, WGS84], Gauss-Boaga is pass 1 and WGS84 is pass 2. A
                ' value matching none of the three branches still consumes a number but runs no
                ' pass.
                For Each sistRif As talsatorEnums.TipoSistemaRiferimento In datiInput.SistemiRif
                    'per tutti i sistemi di rif
                    numsisRif = numsisRif + 1
                    If sistRif = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        ' Each system writes to its own output directory. Its cumulative CSV base
                        ' path is that directory plus \INFO\Complessivo, and ".csv" is appended in
                        ' the callee.
                        ElaboraComune_SistemaRif(codice, ElencoFileCXF, pathsOut.PathDirCS, datiInput, sistRif, nomeFile, DatiAreeOmogenee, pathsOut.PathDirCS & "\INFO\Complessivo", numsisRif)
                    ElseIf sistRif = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then
                        ElaboraComune_SistemaRif(codice, ElencoFileCXF, pathsOut.PathDirGB, datiInput, sistRif, nomeFile, DatiAreeOmogenee, pathsOut.PathDirGB & "\INFO\Complessivo", numsisRif)
                    ElseIf sistRif = talsatorEnums.TipoSistemaRiferimento.eWGS84 Then
                        ElaboraComune_SistemaRif(codice, ElencoFileCXF, pathsOut.PathDirWG, datiInput, sistRif, nomeFile, DatiAreeOmogenee, pathsOut.PathDirWG & "\INFO\Complessivo", numsisRif)
                    End If
                Next
                C_gestoreForm.CaricaLineaRich(Nothing, "Termine elaborazione Comune", True, False, True)
                Return True
            Catch ex As Exception
                logger.Error("Errore Elaborazione comune " & codice & " (funzione ElaboraSingoloComune): " & ex.Message & "; " & ex.StackTrace)
                Return False
            Finally
                ' Runs on success as well as on failure, so the form references never outlive one
                ' municipality.
                DatiPerAgg = Nothing
                GestioneForm = Nothing
                Frm = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs one reference-system pass. If preparation fails it returns False at once. Otherwise
        ''' every stage logs its own errors and the next stage still runs, so one failed stage does
        ''' not stop the exports that follow.
        ''' </summary>
        Private Function ElaboraComune_SistemaRif(ByVal codice As String, ByVal ElencoFileCXF As IEnumerable, ByVal pathsOut As String, ByVal datiInput As InfoInput, ByVal Sistema As talsatorEnums.TipoSistemaRiferimento, ByVal NomeFile As String, ByVal DatiAreeOmog As Specialized.ListDictionary, ByVal PathexcelCompl As String, ByVal NumSisRif As Integer) As Boolean
            Dim ComplCSV As Integer
            ' Label used only in messages. It is Nothing for an unrecognised system, which
            ' concatenates as empty text.
            Dim nomeSisRif As String = RicavNomeSisRif(Sistema)
            If logger.IsInfoEnabled() Then logger.Info("Elaborazione comune " & NomeFile & " " & nomeSisRif & "; " & Now())
            Try
                'provvedo a predisporre i file mdb e csv
                C_gestoreForm.CaricaLineaRich(Nothing, "Predisposizione file mdb " & nomeSisRif, True, False, False)
                ' Must run first: it creates DatiPerAgg, which every following line dereferences.
                Dim Puliti As Boolean = PredisposizioneFile(codice, pathsOut, datiInput, Sistema, DatiAreeOmog, NomeFile)
                If Puliti = False Then
                    Return False
                End If

                DatiPerAgg.pathcsvCompless = PathexcelCompl & ".csv"
                ' Must be set before the CXF stage, because ElaboraCXF copies this number into
                ' each ElaboraSingoloCXF instance.
                log = DatiPerAgg.FileLOG

                'carico file cxf nel db
                If Sistema = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    C_gestoreForm.CaricaLineaRich(Nothing, "Caricamento mdb " & nomeSisRif, True, False, False)
                Else
                    C_gestoreForm.CaricaLineaRich(Nothing, "Conversione CXF e caricamento mdb " & nomeSisRif, True, False, False)
                End If
                ' When this returns, the warehouses are closed and the ADO fields completed. The
                ' metadata, DXF and shape stages below therefore work on the finished mdb files.
                ElaborazioneParteCXF(ElencoFileCXF, datiInput, Sistema, DatiAreeOmog, ComplCSV, NumSisRif)

                'crea metadata per  geomedia
                C_gestoreForm.CaricaLineaRich(Nothing, "Creazione metadata " & nomeSisRif, True, False, False)
                ' Relies on ElaborazioneParteCXF having already stamped each ListMetadata entry
                ' with the download date and the reference-system label.
                CreaMetadata()
                If datiInput.CreaDXF Then
                    C_gestoreForm.CaricaLineaRich(Nothing, "Creazione DXF " & nomeSisRif, True, False, False)
                    ' One DXF export for each database listed in DatiPerAgg.MDb.
                    For Each mdb As InfoMDB In DatiPerAgg.MDb
                        CreaDXF(mdb.PathMdb)
                    Next
                    C_gestoreForm.AggiornoBarra()
                End If
                System.Threading.Thread.Sleep(5000)

                If datiInput.CreaShape Then
                    C_gestoreForm.CaricaLineaRich(Nothing, "Creazione Shape " & nomeSisRif, True, False, False)
                    For Each mdb As InfoMDB In DatiPerAgg.MDb
                        CreaShape(mdb)
                    Next
                    C_gestoreForm.AggiornoBarra()
                End If

                'metstto qua perche non si chiuda subito
                FileSystem.FileClose(DatiPerAgg.FileLOG)
                'metstto qua perche non si chiuda subito
                FileSystem.FileClose(ComplCSV)
                ' FileSystem.Reset closes every file the process opened with FileOpen, not just
                ' the two file numbers closed above.
                FileSystem.Reset()

            Catch ex As Exception
                logger.Error("Errore Elaborazione comune " & NomeFile & " " & nomeSisRif & " (funzione ElaboraComune_SistemaRif): " & ex.Message & "; " & ex.StackTrace)
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Returns the name found by RicercaNomeComune. Any exception is logged and turned into
        ''' Nothing, which ElaboraSingoloComune treats as "use the code".
        ''' </summary>
        Private Function RicavaNomeFile(ByVal CodComune As String) As String
            Dim cercaNomeC As New RicercaNomeComune
            If logger.IsInfoEnabled() Then logger.Info("Ricerca nome comune di " & CodComune & "; " & Now())

            Try
                Return cercaNomeC.RicavaNomeCOMUNExml(CodComune)

            Catch ex As Exception
                logger.Error("Errore Ricerca nome comune di " & CodComune & " (funzione RicavaNomeFile): " & ex.Message & "; " & ex.StackTrace)
                Return Nothing
            Finally
                cercaNomeC = Nothing
            End Try

        End Function

        ''' <summary>
        ''' On success it adopts the data object built by PredisposizioneFileComune and copies the
        ''' line and stroke types from the input. It gives ListaConfronti and ListaReportCsv fresh
        ''' empty collections, so nothing carries over between reference-system passes. A False from
        ''' the helper or an exception both yield False.
        ''' </summary>
        Private Function PredisposizioneFile(ByVal codice As String, ByVal pathsOut As String, ByVal datiInput As InfoInput, ByVal sistema As talsatorEnums.TipoSistemaRiferimento, ByVal DatiAreeOmog As Specialized.ListDictionary, ByVal NomeFile As String) As Boolean
            Dim predisp As New dataOut.PredisposizioneFileComune
            If logger.IsInfoEnabled() Then logger.Info("Predisposizione file di " & NomeFile & "; " & Now())
            Try
                Dim entrato As Boolean
                entrato = predisp.PredisposizioneFile(codice, pathsOut, datiInput, sistema, NomeFile, DatiAreeOmog)
                If entrato Then
                    DatiPerAgg = predisp.returnDat
                    DatiPerAgg.TipiLinea = datiInput.TipoLinea
                    DatiPerAgg.TipiTratto = datiInput.TipoTratto
                    DatiPerAgg.ListaConfronti = New ArrayList
                    DatiPerAgg.ListaReportCsv = New Specialized.ListDictionary
                    Return True
                Else
                    Return False

                End If
            Catch ex As Exception
                logger.Error("Errore Predisposizione file di " & NomeFile & " (funzione PredisposizioneFile): " & ex.Message & "; " & ex.StackTrace)
                Return False
            Finally
                predisp = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Takes a base path without extension. It appends to path.csv when that file exists and
        ''' otherwise creates it, returning the file number. On an exception the error is logged and
        ''' the Integer default 0 is returned.
        ''' </summary>
        Private Function ExcelCompl_apriCrea(ByVal path As String) As Integer
            Dim ges As GestioneFileReport
            Dim predisp As dataOut.PredisposizioneFileComune
            Dim ComplCSV As Integer
            Try
                If File.Exists(path & ".csv") Then
                    ges = New GestioneFileReport
                    ComplCSV = ges.apriCsv(path & ".csv")
                Else
                    predisp = New dataOut.PredisposizioneFileComune
                    ComplCSV = predisp.CreaCSVComplessivo(path)
                End If

                Return ComplCSV
            Catch ex As Exception
                logger.Error("Errore apertura file excel complessivo " & path & "; " & ex.Message)
            Finally
                predisp = Nothing
                ges = Nothing
                ' The return value is already evaluated when Finally runs, so clearing the local
                ' does not change what the caller receives.
                ComplCSV = Nothing
            End Try
        End Function

        ''' <summary>
        ''' ElaboraSingoloCXF works on a copy handed over by setDatiComune. DatiPerAgg is replaced
        ''' only when ElaboraSingoloCXF returns normally. On an exception the function returns Nothing and the log
        ''' gets an error line.
        ''' </summary>
        Private Function ElaboraCXF(ByVal pathcxf As String, ByVal CreaCXFGB As Boolean, ByVal csvTotale As Integer, ByVal sistema As talsatorEnums.TipoSistemaRiferimento, ByVal datiareeOmog As Specialized.ListDictionary) As InfoCXF
            Dim singoloCXF As New ElaboraSingoloCXF
            Dim datiorigcxf As objects.InfoCXF
            Try
                If logger.IsInfoEnabled() Then logger.Info("elaborazione cxf " & pathcxf & "; " & Now())
                ''csvtotale rappresenta il file excel complessivo
                singoloCXF.csvComplessivo = csvTotale
                singoloCXF.log = log
                singoloCXF.setDatiComune(DatiPerAgg)
                datiorigcxf = singoloCXF.ElaboraSingoloCXF(pathcxf, CreaCXFGB, sistema, datiareeOmog)
                DatiPerAgg = singoloCXF.GetDatiComune()
                Return datiorigcxf

            Catch ex As Exception
                logger.Error("Errore elaborazione cxf " & pathcxf & " (funzione ElaboraCXF): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(log, "Errore: elaborazione cxf " & pathcxf & "; " & ex.Message)

            Finally
                singoloCXF = Nothing
                ' Clearing the local here does not affect the value already returned by the Try
                ' block.
                datiorigcxf = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Loads each CXF file in turn and collects two things: the origin records, and the most
        ''' recent generation date. It then writes the summary row, stamps the metadata, creates the
        ''' GeoMedia metadata, closes and releases every warehouse and finally completes fields
        ''' through ADO. An exception anywhere skips every remaining step.
        ''' </summary>
        Private Function ElaborazioneParteCXF(ByVal ElencoCXF As IEnumerable, ByVal datiinput As InfoInput, ByVal sisRif As talsatorEnums.TipoSistemaRiferimento, ByVal datiAreeOmogenee As Specialized.ListDictionary, ByVal csvTot As String, ByVal NumSisRif As Integer) As Boolean
            '    'per ogni file cxf,se NON devono essere unificati,li inserisce nel suo DB creando anche uno
            '    'DB complessivo che raccolga tutti i Dati dei cxf creati
            Dim cont As Integer = 0
            Dim DatiOrigCXF As InfoCXF = Nothing
            Dim listaOrigini As New Generic.List(Of DatiOrigini)
            ' Ends up as the largest dataGeneraz seen across all files, or Nothing if no file
            ' supplied one.
            Dim DatiAgg As String = Nothing

            Try
                ' Each item in ElencoCXF must be a FileInfo, because For Each casts it on every
                ' iteration.
                For Each cxf As System.IO.FileInfo In ElencoCXF

                    If logger.IsInfoEnabled() Then logger.Info("elaborazione cxf " & cxf.Name & "; " & Now())
                    Dim nomecfx As String = cxf.Name
                    cont = cont + 1

                    ' Gets Nothing when ElaboraCXF caught an exception, so a failed file adds no
                    ' origin or date but the loop continues.
                    DatiOrigCXF = ElaboraCXF(cxf.FullName, datiinput.CreaCXFnew, csvTot, sisRif, datiAreeOmogenee)
                    'questo controllo non può essere messo nella funzione senno 
                    ' i dati sulla OD verrebbero inseriti in modo fisso nelle righe
                    If DatiOrigCXF IsNot Nothing Then
                        If DatiOrigCXF.Origine IsNot Nothing Then
                            listaOrigini.Add(DatiOrigCXF.Origine)
                        End If

                        If DatiOrigCXF.dataGeneraz IsNot Nothing AndAlso DatiOrigCXF.dataGeneraz <> "" Then
                            If DatiAgg Is Nothing Then
                                DatiAgg = DatiOrigCXF.dataGeneraz
                            Else
                                ' Dates are compared as whole numbers. For example, "20190301"
                                ' beats "20181231" because 20190301 > 20181231. A non-numeric
                                ' value makes CLng throw, and the outer handler then ends
                                ' processing of all remaining files.
                                If CLng(DatiOrigCXF.dataGeneraz) > CLng(DatiAgg) Then
                                    DatiAgg = DatiOrigCXF.dataGeneraz
                                End If
                            End If
                        End If
                    End If
                    'ricordati che io elaboro un cxf per volta perciò non potrò mai avere 
                    ' l'array di feature pieno
                    If cont = 10 Then
                        If logger.IsInfoEnabled() Then logger.Info("Chiudo e riapro mdb; " & Now())
                        ChiudiRiapri()
                        cont = 0
                    End If

                    System.Threading.Thread.Sleep(500)
                    ' Only the first reference-system pass advances the processed-file count, so
                    ' each CXF is counted once however many systems are chosen.
                    If NumSisRif = 1 Then

                        C_gestoreForm.AggiornoNumCxfElaborati()

                    End If
                    C_gestoreForm.AggiornoTempo()
                    C_gestoreForm.AggiornoBarra()
                Next

                If logger.IsInfoEnabled() Then logger.Info("Riempimento XCF_AAA_DATIAGG; " & Now())
                ' Runs once after all files, writing one summary row per database with the newest
                ' generation date and the list of origins.
                ScriviXCF(DatiAgg, listaOrigini, sisRif)

                'devo provvedere a fare l'ultimo controllo pulitura  geometrie uguali xa e chiusura gdb
                If logger.IsInfoEnabled() Then logger.Info("Creazione metadata geomedia; " & Now())
                ' Each value is a Hashtable of metadata objects. Members are late-bound on Object,
                ' so every entry must expose dataScaricoCXF and SistRiferim at run time. These
                ' stamped values are what CreaMetadata later writes to XML.
                For Each Table As Hashtable In DatiPerAgg.ListMetadata.Values
                    'I dati che arrivano sono i seguenti 
                    '   ListMetadata ---com--->table--->Hms
                    '                               --->Hnx
                    Dim hMsFeat As Object
                    For Each hMsFeat In Table.Values
                        hMsFeat.dataScaricoCXF = DatiAgg
                        'ricava dalla NORLEBEX_sistemi_riferimento

                        hMsFeat.SistRiferim = RicavaSistemaRifMetadata(sisRif)
                    Next
                Next

                ' Runs while the warehouses are still open; they are closed only in the loop that
                ' follows.
                CreateMetaGeomedia()

                'chiude db
                For Each mdb As InfoMDB In DatiPerAgg.MDb
                    If logger.IsInfoEnabled() Then logger.Info("Chiusura " & mdb.PathMdb & "; " & Now())
                    mdb.warehouse.Close()
                    ' The warehouse is closed first and then its COM reference released, so the
                    ' mdb is no longer held by the COM side.
                    If Runtime.InteropServices.Marshal.IsComObject(mdb.warehouse) Then Runtime.InteropServices.Marshal.ReleaseComObject(mdb.warehouse)

                Next
                ' Forces a collection and waits for finalizers so the released COM wrappers are
                ' finalized before RiempiCampiADO opens the same mdb files through OleDb.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

                'completa i dati della feature noxml
                ' e altri campi ricavandoli
                ' in modo solo ADO
                RiempiCampiADO()

            Catch ex As Exception
                ' Builds the message from the file name of MDb(0), which assumes at least one
                ' database is listed.
                logger.Error("Errore elaborazione dei cxf per " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & " (funzione ElaborazioneParteCXF): " & ex.Message & "; " & ex.StackTrace)

                PrintLine(log, "Errore: elaborazione dei cxf per " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & "; " & ex.Message)
            Finally
                cont = Nothing

                DatiOrigCXF = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Label written into each metadata entry. For Cassini it differs from RicavNomeSisRif, and
        ''' it is an empty string for an unrecognised system.
        ''' </summary>
        Private Function RicavaSistemaRifMetadata(ByVal sistema As talsatorEnums.TipoSistemaRiferimento) As String
            Select Case sistema
                Case talsatorEnums.TipoSistemaRiferimento.eCassini
                    Return "Originale Agenzia del Territorio"
                Case talsatorEnums.TipoSistemaRiferimento.eGaussBoaga
                    Return "Gauss-Boaga"
                Case talsatorEnums.TipoSistemaRiferimento.eWGS84
                    Return "ETRS89-TM33n"
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Opens each closed database through OleDb, completes the derived fields and closes it
        ''' again. The first failure is logged once and stops the databases that follow.
        ''' </summary>
        Private Sub RiempiCampiADO()
            Dim gestAdo As New GestioneAdo
            gestAdo.fileLogReport = log
            Dim connessione As New System.Data.OleDb.OleDbConnection
            Try
                gestAdo.fileLogReport = log
                For Each mdb As InfoMDB In DatiPerAgg.MDb
                    If logger.IsInfoEnabled() Then logger.Info("Riempimento IDPARTICELLA della tabella GC_EDIFICIO e  DUPLICATI in GC_PARTICELLA per " & mdb.PathMdb & "; " & Now())
                    connessione = gestAdo.openAdo(mdb.PathMdb)
                    gestAdo.CompletaCampi(connessione)
                    connessione.Close()
                Next
            Catch ex As Exception
                logger.Error("Errore riempimento campi ID_PARTICELLA e DUPLICATI per " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & " (funzione RiempiCampiADO): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(log, "Errore: riempimento campi ID_PARTICELLA e DUPLICATI per " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & "; " & ex.Message)

            Finally
                ' Calling Close on an OleDbConnection that is already closed does nothing, so this
                ' repeat after the loop's own Close does no harm.
                If connessione IsNot Nothing Then connessione.Close()
                gestAdo = Nothing
                connessione = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Closes a GeoMedia database, then releases its COM reference when it is a COM object.
        ''' </summary>
        Private Sub ChiudiGDB(ByVal datab As Intergraph.GeoMedia.PClient.GDatabase)
            datab.Close()
            If System.Runtime.InteropServices.Marshal.IsComObject(datab) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(datab)
        End Sub

        ''' <summary>
        ''' Creates GeoMedia metadata for each database from its feature list. An exception is
        ''' logged once and stops the databases that follow.
        ''' </summary>
        Private Sub CreateMetaGeomedia()
            Dim creaGG As New utilities.CreazioneGDatabase
            Try
                For Each mdb As InfoMDB In DatiPerAgg.MDb
                    If logger.IsInfoEnabled() Then logger.Info("Creazione metadata geomedia per " & mdb.PathMdb & "; " & Now())
                    creaGG.CreateMeta(mdb.PathMdb, mdb.listaFeature)
                Next
            Catch ex As Exception
                logger.Error("Errore generazione metadata geomedia per  " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & " (funzione CreateMetaGeomedia): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(log, "Errore: generazione metadata geomedia per " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & "; " & ex.Message)
            Finally
                creaGG = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Computes the recomposition flag from the collected origins and adds one XCF_AAA_DATIAGG
        ''' row per database. An empty origin list gives "N" and, unless the system is Cassini, a
        ''' warning.
        ''' </summary>
        Private Sub ScriviXCF(ByVal datageneraz As String, ByVal ListaOrigini As Generic.List(Of DatiOrigini), ByVal sistRif As talsatorEnums.TipoSistemaRiferimento)
            Dim Ricomposizione As String = ""
            Dim nomeComune As String = ""
            Dim dataScarico As String = ""
            Dim locGR As Intergraph.GeoMedia.PClient.GRecordset
            Try
                'ricerca della ricomposizione per le origini
                If ListaOrigini Is Nothing Then
                    'vedi se sistema è cassini
                    If sistRif <> talsatorEnums.TipoSistemaRiferimento.eCassini Then
                        logger.Warn("Attenzione: nessuna origine da riportare su XCF_AAA_DATIAGG per " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & "; ")
                        PrintLine(log, "Attenzione1: nessuna origine da riportare su XCF_AAA_DATIAGG per " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & "; ")
                    End If
                    Ricomposizione = "N"
                Else
                    If ListaOrigini.Count = 0 Then
                        'vedi se sistema è cassini
                        If sistRif <> talsatorEnums.TipoSistemaRiferimento.eCassini Then
                            logger.Warn("Attenzione: nessuna origine da riportare su XCF_AAA_DATIAGG")
                            PrintLine(log, "Attenzione1: nessuna origine da riportare su XCF_AAA_DATIAGG per " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & "; ")
                        End If
                        Ricomposizione = "N"
                    Else
                        For Each dato As DatiOrigini In ListaOrigini
                            ' Comparing a String with Nothing in VB treats Nothing as "", so an
                            ' empty method is skipped just like a missing one. If every method is
                            ' skipped, Ricomposizione stays "".
                            If dato.metodo <> Nothing Then
                                'se il metodo è "e" o "eAf" allora la  ricomposizione è si altrimenti è no
                                If dato.metodo.Trim = "e" Or dato.metodo.Trim = "eAf" Then
                                    Ricomposizione = "S"
                                    Exit For
                                Else
                                    Ricomposizione = "N"

                                End If
                            End If
                        Next
                    End If

                End If
                ' The download date comes from the application settings, formatted as yyyyMMdd. It
                ' is separate from datageneraz, which is the newest date taken from the CXF files.
                dataScarico = Format(My.Settings.DataScarico, "yyyyMMdd")

                For Each mdb As InfoMDB In DatiPerAgg.MDb
                    If logger.IsInfoEnabled() Then logger.Info("Riempimento XCF_AAA_DATIAGG per " & mdb.PathMdb & "; " & Now())

                    ' The name is the mdb file name with every ".mdb" removed, for example
                    ' "...\A123.mdb" gives "A123".
                    nomeComune = mdb.PathMdb.Substring(mdb.PathMdb.LastIndexOf("\") + 1).Replace(".mdb", "")
                    ' A new row is always appended; rows already in the table are neither checked
                    ' nor replaced.
                    locGR = mdb.warehouse.OpenRecordset("XCF_AAA_DATIAGG")
                    locGR.AddNew()
                    locGR.GFields("Comune").Value = nomeComune
                    locGR.GFields("DataAggiornamento").Value = datageneraz
                    locGR.GFields("DataScarico").Value = dataScarico
                    locGR.GFields("Ricomposizione").Value = Ricomposizione
                    locGR.Update()
                    locGR.Close()
                Next
            Catch ex As Exception
                ' nomeComune here is the last database reached, or empty if the failure came
                ' before the loop.
                logger.Error("Errore riempimento di XCF_AAA_DATIAGG per " & nomeComune & " (funzione ScriviData): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(log, "Errore: nel riempimento di XCF_AAA_DATIAGG per " & nomeComune & "; " & ex.Message)

            Finally
                locGR = Nothing
                dataScarico = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Closes each open warehouse and stores a freshly opened one in the same InfoMDB. The
        ''' first failure is logged and leaves the databases after it untouched.
        ''' </summary>
        Private Sub ChiudiRiapri()
            Dim predisp As New dataOut.PredisposizioneFileComune
            Try
                For Each mdb As InfoMDB In DatiPerAgg.MDb
                    mdb.warehouse.Close()
                    mdb.warehouse = predisp.apriGDB(mdb.PathMdb)
                Next

            Catch ex As Exception
                logger.Error("Errore chiusura e riapertura warehouse " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & " (funzione ChiudiRiapri): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(log, "Errore: chiusura e riapertura warehouse " & DatiPerAgg.MDb(0).PathMdb.Substring(DatiPerAgg.MDb(0).PathMdb.LastIndexOf("\") + 1) & "; " & ex.Message)

            Finally
                predisp = Nothing

            End Try
        End Sub

        ''' <summary>
        ''' Reads the field and feature definitions from two XML files under the common application
        ''' data folder. It then generates one metadata set per ListMetadata key, naming it after
        ''' the mdb file without extension, so "...\A123.mdb" gives "A123".
        ''' </summary>
        Private Sub CreaMetadata()
            Dim MetXML As New MetadataXML
            MetXML.log = log
            If logger.IsInfoEnabled() Then logger.Info("Creazione metadata xml per " & nomeFile & "; " & Now())
            Dim nomeMdb As String
            Dim appPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim camp As String = appPath & "\Dalbeno\CxfNorlebexConverter\CampiFeature.xml"
            Dim feat As String = appPath & "\Dalbeno\CxfNorlebexConverter\Feature.xml"
            Try
                MetXML.log = log
                MetXML.pathXmlCampi = camp
                MetXML.pathXmlfeature = feat
                For Each pathmdb As String In DatiPerAgg.ListMetadata.Keys
                    nomeMdb = pathmdb.Substring(pathmdb.LastIndexOf("\") + 1)
                    nomeMdb = nomeMdb.Replace(".mdb", "")
                    MetXML.generaMetadata(pathmdb, DatiPerAgg.ListMetadata.Item(pathmdb), nomeMdb)
                Next

            Catch ex As Exception
                logger.Error("Errore creazione metadata xml per " & nomeFile & " (funzione CreaMetadata): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(log, "Errore: creazione metadata xml per " & nomeFile & "; " & ex.Message)
            Finally
                MetXML = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Reads the sheet list through ADO and closes the connection before building the DXF,
        ''' using the acad.lin linetype file from the common application data folder. A Nothing list
        ''' produces no DXF and raises no error.
        ''' </summary>
        Private Sub CreaDXF(ByVal pathdbdef As String)
            Dim gestAdo As New GestioneAdo
            gestAdo.fileLogReport = log
            Dim connessione As System.Data.OleDb.OleDbConnection
            Dim creadxf As New gestioneDXF
            creadxf.filelogcomune = log
            Dim appPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim pathlin As String = appPath & "\Dalbeno\CxfNorlebexConverter\acad.lin"
            If logger.IsInfoEnabled() Then logger.Info("Creazione DXF per " & pathdbdef & "; " & Now())
            Try
                connessione = gestAdo.openAdo(pathdbdef)
                Dim lista() As String = gestAdo.Elenco_Fogli(connessione)
                connessione.Close()
                creadxf.pathLin = pathlin
                creadxf.filelogcomune = log

                If Not lista Is Nothing Then
                    creadxf.CreazioneDxf(lista, pathdbdef)
                End If

            Catch ex As Exception
                PrintLine(log, "Errore: creazione dxf per " & nomeFile & "; " & ex.Message)
                logger.Error("Errore creazione DXF per " & nomeFile & " (funzione CreaDXF): " & ex.Message & "; " & ex.StackTrace)
            Finally
                If connessione IsNot Nothing Then connessione.Close()
                connessione = Nothing
                gestAdo = Nothing
                creadxf = Nothing
                pathlin = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Fills three parallel arrays from the database's feature list, so that index i in each
        ''' one describes the same feature, in the order of the dictionary keys. It then exports the
        ''' shapefiles for that database. An empty feature list gives three zero-length arrays.
        ''' </summary>
        Private Sub CreaShape(ByVal Mdb As InfoMDB)
            Dim creashape As New Shape
            creashape.fileLogComune = log
            ' Sizing by Count - 1 gives exactly Count slots, and contfeat fills them from 0
            ' upward.
            Dim FeatName(Mdb.listaFeature.Count - 1) As String
            Dim GeomName(Mdb.listaFeature.Count - 1) As String
            Dim GeomType(Mdb.listaFeature.Count - 1) As String

            Dim contfeat As Integer = 0
            If logger.IsInfoEnabled() Then logger.Info("Creazione Shape per " & Mdb.PathMdb & "; " & Now())
            Try
                Dim infof As InfoFeature
                For Each nomechiave As String In Mdb.listaFeature.Keys
                    'ricolta dati feature
                    infof = Mdb.listaFeature.Item(nomechiave)

                    FeatName(contfeat) = infof.FeatureName
                    GeomName(contfeat) = infof.GeometryName
                    GeomType(contfeat) = infof.GeometryType
                    infof = Nothing
                    contfeat = contfeat + 1
                Next
                creashape.FeatureName = FeatName
                creashape.GeomName = GeomName
                creashape.GeomType = GeomType
                creashape.fileLogComune = log
                creashape.CreaShape(Mdb.PathMdb)
            Catch ex As Exception
                logger.Error("Errore creazione shape per " & nomeFile & " (funzione CreaShape): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(log, "Errore: creazione shape per " & nomeFile & "; " & ex.Message)
            Finally
                creashape = Nothing

            End Try

        End Sub

        ''' <summary>
        ''' Opens or creates pathFile.log through GestioneFileReport and returns its file number. On
        ''' an exception the error is logged and the function returns the Integer default 0.
        ''' </summary>
        Private Function crea_Log_completo(ByVal pathFile As String) As Integer
            Dim gestReport As New GestioneFileReport
            Try
                crea_Log_completo = gestReport.aprifileLogComune(pathFile & ".log")
            Catch ex As Exception
                logger.Error("Errore creazione log complessivo per " & pathFile & " (funzione crea_Log_completo): " & ex.Message & "; " & ex.StackTrace)
            Finally
                gestReport = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Maps the three supported systems to their display labels and returns Nothing for any
        ''' other value.
        ''' </summary>
        Private Function RicavNomeSisRif(ByVal sistema As talsatorEnums.TipoSistemaRiferimento) As String
            Dim nomeSis As String = Nothing
            Try
                If sistema = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    nomeSis = "CASSINI"
                ElseIf sistema = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then
                    nomeSis = "GAUSS-BOAGA"
                ElseIf sistema = talsatorEnums.TipoSistemaRiferimento.eWGS84 Then
                    nomeSis = "ETRS89-TM33n"
                Else
                    Return Nothing
                End If
                Return nomeSis
            Catch ex As Exception
                logger.Error("Errore ricerca nome sistema di riferimento (funzione RicavNomeSisRif): " & ex.Message & "; " & ex.StackTrace)
                Return Nothing
            End Try
        End Function



    End Class

End Namespace
