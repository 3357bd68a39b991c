' Converts the CXF files of one comune into shapefiles, metadata and reports for each reference
' system listed in the application settings. ElaboraSingoloComune resolves the output name and
' calls ElaboraComune_SistemaRif once per supported system. That method prepares output files,
' loads line types, converts every CXF, writes metadata and closes the log. All steps share the
' DatiPerAgg field, which PredisposizioneFile replaces for each system and which ElaboraCXF passes
' into and back out of the single-CXF processor. Progress goes to the form through C_gestoreForm,
' and errors go to the logger and, once the log file is open, to that file too.
Imports MapTools

Namespace business
Public Class ElaborazioneComune
    ''' <summary>
    ''' File number of the comune's text log, copied from DatiPerAgg.FileLOG for each reference
    ''' system and used by PrintLine and the single-CXF processor.
    ''' </summary>
    Public log As Integer
    Public Frm As FormGenerale
    Public GestioneForm As controllers.GestioneFormElaboraz
    ''' <summary>
    ''' Per-comune working data. It is replaced for each reference system by PredisposizioneFile and
    ''' set to Nothing when ElaboraSingoloComune ends.
    ''' </summary>
    Private DatiPerAgg As objects.DatiPerComune

    ''' <summary>
    ''' Output base name for the comune: the name found from the code, or the code itself when no
    ''' name is found.
    ''' </summary>
    Private nomeFile As String

    '-------------------------------------------------------------------------------------------
    'elabora il singolo comune
    '-------------------------------------------------------------------------------------------
    Public Function ElaboraSingoloComune(ByVal codice As String, ByVal ElencoFileCXF As IEnumerable, ByVal pathsOut As objects.PathOut, ByVal DatiAreeOmogenee As Specialized.ListDictionary, ByVal CreaCxfNew As Boolean) As Boolean

        Dim numsisRif As Integer

        Try

            'ricerco nome file dal codice
            nomeFile = RicavaNomeFile(codice)
            ' A failed or empty lookup falls back to the raw code, so later path building never
            ' concatenates Nothing.
            If nomeFile Is Nothing Then
                nomeFile = codice
            End If

            ' Underscores in the stored name become spaces only for display; the paths keep the
            ' original form.
            Call C_gestoreForm.CaricaLineaRich(nomeFile.Replace("_", " "), "", False, True, True)

            ' numsisRif is the 1-based position in the settings list and counts entries that match
            ' no known system too. A second list entry that is not supported would still advance
            ' the count.
            numsisRif = 0

            ' Each supported system writes under its own output directory, with the summary CSV
            ' base at <dir>\INFO\Complessivo. Return values are not checked, so a failed system
            ' does not stop the next one.
            For Each sisRif As Integer In My.Settings.SistemiRif
                numsisRif += 1
                If sisRif = talsatorEnums.TipoSistemaRiferimento.eCassini Then

                    ElaboraComune_SistemaRif(codice, ElencoFileCXF, pathsOut.PathDirCS, talsatorEnums.TipoSistemaRiferimento.eCassini, nomeFile, pathsOut.PathDirCS & "\INFO\Complessivo", numsisRif, DatiAreeOmogenee, CreaCxfNew)

                ElseIf sisRif = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then

                    ElaboraComune_SistemaRif(codice, ElencoFileCXF, pathsOut.PathDirGB, talsatorEnums.TipoSistemaRiferimento.eGaussBoaga, nomeFile, pathsOut.PathDirGB & "\INFO\Complessivo", numsisRif, DatiAreeOmogenee, CreaCxfNew)

                ElseIf sisRif = talsatorEnums.TipoSistemaRiferimento.eWGS84 Then

                    ElaboraComune_SistemaRif(codice, ElencoFileCXF, pathsOut.PathDirWG, talsatorEnums.TipoSistemaRiferimento.eWGS84, nomeFile, pathsOut.PathDirWG & "\INFO\Complessivo", numsisRif, DatiAreeOmogenee, CreaCxfNew)

                End If
            Next


            C_gestoreForm.CaricaLineaRich(Nothing, "Termine elaborazione Comune", True, False, True)


            ' True only means no exception escaped. The results of the individual systems are not
            ' reflected here.
            Return True

        Catch ex As Exception
            logger.Error("Errore Elaborazione comune " & codice & " (funzione ElaboraSingoloComune): " & ex.Message & "; " & ex.StackTrace)
            Return False
        Finally
            ' These fields are cleared after every run, so a caller reusing the instance must set
            ' Frm and GestioneForm again before the next comune.
            DatiPerAgg = Nothing
            GestioneForm = Nothing
            Frm = Nothing
        End Try

    End Function

    '-------------------------------------------------------------------------------------------
    ' funzione che effettua l'elaborazione richiesta ambr: conversione e/o caricamento
    '-------------------------------------------------------------------------------------------
    Private Function ElaboraComune_SistemaRif(ByVal codice As String, ByVal ElencoFileCXF As IEnumerable, ByVal pathsOut As String, ByVal Sistema As talsatorEnums.TipoSistemaRiferimento, ByVal NomeFile As String, ByVal PathexcelCompl As String, ByVal NumSisRif As Integer, ByVal DatiAreeOmogenee As Specialized.ListDictionary, ByVal creaCxfNew As Boolean) As Boolean

        Dim strNomeTipoSist As String

        ' The display name is Nothing for an unknown system; string concatenation treats it as
        ' empty in the messages below.
        strNomeTipoSist = RicavNomeSisRif(Sistema)

        If logger.IsInfoEnabled Then logger.Info("Elaborazione comune " & NomeFile & " " & strNomeTipoSist & "; " & Now)

        Try

            Call C_gestoreForm.CaricaLineaRich(Nothing, "Predisposizione file shape " & strNomeTipoSist, True, False, False)

            ' Must run first because it creates DatiPerAgg. CaricamentoTipiLinee and everything
            ' after it write into that object.
            If PredisposizioneFile(codice, pathsOut, Sistema, DatiAreeOmogenee, NomeFile) = False Then
                Return False
            End If


            ' Its Boolean is ignored. If the XML cannot be read, TipiLinea and TipiTratto are
            ' simply Nothing for this system.
            Call CaricamentoTipiLinee()

            '--------------------------------------
            'nome file complessivo e apertura log xml
            DatiPerAgg.pathcsvCompless = PathexcelCompl & ".csv"
            ' The log file number is taken only after DatiPerAgg exists. ElaboraCXF and
            ' CreaMetadata rely on it for PrintLine.
            log = DatiPerAgg.FileLOG

            C_gestoreForm.CaricaLineaRich(Nothing, "Conversione CXF e caricamento dati " & strNomeTipoSist, True, False, False)


            Call ElaborazioneParteCXF(ElencoFileCXF, creaCxfNew, Sistema, DatiAreeOmogenee, NumSisRif, NomeFile)


            C_gestoreForm.CaricaLineaRich(Nothing, "Creazione metadata " & strNomeTipoSist, True, False, False)

            Call CreaMetadata(pathsOut)

            ' Closes the comune log. Reset then closes every file still open through the VB
            ' file-number functions.
            FileClose(DatiPerAgg.FileLOG)
            Reset()

        Catch ex As Exception
            logger.Error("Errore Elaborazione comune " & NomeFile & " " & strNomeTipoSist & " (funzione ElaboraComune_SistemaRif): " & ex.Message & "; " & ex.StackTrace)
            Return False
        Finally

        End Try

    End Function
    '-------------------------------------------------------------------------------------------


    Private Sub ChiudoShape(ByVal shapefile As Hashtable)

        Dim infoShape As objects.InfoShape
        Try


            For Each infoShape In shapefile.Values

                ShapeLib.SHPClose(infoShape.FileShp)
                ShapeLib.DBFClose(infoShape.FilDbf)
            Next


        Catch ex As Exception
            logger.Error("Errore chiusura shape (funzione ChiudoShape): " & ex.Message & "; " & ex.StackTrace)
        End Try

    End Sub
    '-------------------------------------------------------------------------------------------

    Private Function RicavaNomeFile(ByVal CodComune As String) As String
        Dim RicercaNomeComune As New RicercaNomeComune

        If logger.IsInfoEnabled Then logger.Info("Ricerca nome comune di " & CodComune & "; " & Now)

        Try

            RicavaNomeFile = RicercaNomeComune.RicavaNomeCOMUNExml(CodComune)


        Catch ex As Exception
            logger.Error("Errore Ricerca nome comune di " & CodComune & " (funzione RicavaNomeFile): " & ex.Message & "; " & ex.StackTrace)
            RicavaNomeFile = Nothing
        Finally
            RicercaNomeComune = Nothing
        End Try
    End Function
    '-------------------------------------------------------------------------------------------------------------------

    '-------------------------------------------------------------------------------------------
    ' carico la funzione per la predisposizione dei file di output: eliminazione e copia
    '-------------------------------------------------------------------------------------------
    Private Function PredisposizioneFile(ByVal codice As String, ByVal pathsOut As String, ByVal sistema As talsatorEnums.TipoSistemaRiferimento, ByVal DatiAreeOmog As Specialized.ListDictionary, ByVal NomeFile As String) As Boolean

        Dim predisposizione As New it.dalbeno.norratra.Cxf2ShapeConverter.dataOut.PredisposizioneFileComune

        If logger.IsInfoEnabled Then logger.Info("Predisposizione file di " & NomeFile & "; " & Now)

        Try

            If predisposizione.PredisposizioneFile(codice, pathsOut, sistema, NomeFile, DatiAreeOmog) Then

                DatiPerAgg = predisposizione.returnDat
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
            predisposizione = Nothing
        End Try


    End Function
    '-------------------------------------------------------------------------------------------------------------

    '-------------------------------------------------------------------------------------------
    '- carico la classe che elabora il singolo cxf
    '-------------------------------------------------------------------------------------------
    Private Function ElaboraCXF(ByVal pathcxf As String, ByVal CreaCXFGB As Boolean, ByVal sistema As talsatorEnums.TipoSistemaRiferimento, ByVal datiareeOmog As Specialized.ListDictionary) As objects.InfoCXF

        Dim ElaboracxfSing As New ElaboraSingoloCXF
        Dim InfoCxf As objects.InfoCXF
        'dichiaro la classe che elabora il singolo cxf
        Try

            If logger.IsInfoEnabled Then logger.Info("elaborazione cxf " & pathcxf & "; " & Now)

            ElaboracxfSing.log = log
            ElaboracxfSing.setDatiComune(DatiPerAgg)
            InfoCxf = ElaboracxfSing.ElaboraSingoloCXF(pathcxf, CreaCXFGB, sistema, datiareeOmog)
            ' Without this reassignment the updates made by the single-CXF processor would not
            ' reach the metadata and shape-closing steps.
            DatiPerAgg = ElaboracxfSing.GetDatiComune

            Return InfoCxf

        Catch ex As Exception
            logger.Error("Errore elaborazione cxf " & pathcxf & " (funzione ElaboraCXF): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: elaborazione cxf " & pathcxf & "; " & ex.Message)
            Return Nothing
        Finally
            ElaboracxfSing = Nothing
            InfoCxf = Nothing
        End Try

    End Function
    '-------------------------------------------------------------------------------------------------------------


    '-------------------------------------------------------------------------------------------
    ' elaboro la parte relativa ai cxf, sia caricamento che conversione
    '-------------------------------------------------------------------------------------------
    Private Function ElaborazioneParteCXF(ByVal ElencoCXF As IEnumerable, ByVal CreaCXFnew As Boolean, ByVal sisRif As talsatorEnums.TipoSistemaRiferimento, ByVal datiAreeOmogenee As Specialized.ListDictionary, ByVal NumSisRif As Integer, ByVal NomeComune As String) As Boolean
        Dim file As System.IO.FileInfo
        Dim nomecxf As String
        Dim InfoCxf As objects.InfoCXF = Nothing
        Dim listaOrigini As New List(Of objects.DatiOrigini)
        Dim dataMassima As String
        Dim DatoCodFeature As Object
        Dim Chiave2 As String
        Dim listahash As Hashtable

        dataMassima = Nothing
        Try


            ' Every item must be a FileInfo; any other element type fails the implicit cast and
            ' ends the loop through the Catch.
            For Each file In ElencoCXF
                If logger.IsInfoEnabled Then logger.Info("elaborazione cxf " & file.Name & "; " & Now)

                nomecxf = file.Name
                InfoCxf = ElaboraCXF(file.FullName, CreaCXFnew, sisRif, datiAreeOmogenee)


                If InfoCxf IsNot Nothing Then

                    If InfoCxf.Origine IsNot Nothing Then listaOrigini.Add(InfoCxf.Origine)

                    ' Dates are compared as whole numbers, so they must be digit strings of the
                    ' same layout. For example, "20190301" beats "20181201". A non-numeric value
                    ' makes CLng throw and abandons the remaining files. Empty or Nothing dates
                    ' are ignored.
                    If InfoCxf.dataGeneraz IsNot Nothing Then

                        If InfoCxf.dataGeneraz <> "" Then
                            If dataMassima Is Nothing Then
                                dataMassima = InfoCxf.dataGeneraz
                            ElseIf CLng(InfoCxf.dataGeneraz) > CLng(dataMassima) Then
                                dataMassima = InfoCxf.dataGeneraz
                            End If
                        End If
                    End If

                End If

                System.Threading.Thread.Sleep(500) 'delay
                ' The processed-CXF counter moves only during the first position of the settings
                ' list, so each file is counted once however many systems run.
                If NumSisRif = 1 Then
                    C_gestoreForm.AggiornoNumCxfElaborati()
                End If

                C_gestoreForm.AggiornoTempo()
                C_gestoreForm.AggiornoBarra()

            Next

            ' Metadata entries are late-bound Objects. Every entry of every table gets the same
            ' maximum date, which stays Nothing if no file had a date.
            For Each listahash In DatiPerAgg.ListMetadata.Values
                For Each DatoCodFeature In listahash.Values
                    DatoCodFeature.dataScaricoCXF = dataMassima
                    DatoCodFeature.SistRiferim = RicavaSistemaRifMetadata(sisRif)
                Next
            Next

            ' Closing happens only after all files are converted, because the single-CXF processor
            ' keeps writing into the shared open shapefiles.
            For Each Chiave2 In DatiPerAgg.ListeShape.Keys

                Call ChiudoShape(DatiPerAgg.ListeShape.Item(Chiave2))
            Next

            ' Forces collection and runs pending finalizers after the native shapefile handles are
            ' closed.
            GC.Collect()
            GC.WaitForPendingFinalizers()


        Catch ex As Exception
            logger.Error("Errore elaborazione dei cxf per " & NomeComune & " (funzione ElaborazioneParteCXF): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: elaborazione dei cxf per " & NomeComune & "; " & ex.Message)
        Finally
            InfoCxf = Nothing
        End Try

    End Function
    '-------------------------------------------------------------------------------------------

    Private Function RicavaSistemaRifMetadata(ByVal sistema As talsatorEnums.TipoSistemaRiferimento) As String

        If sistema = talsatorEnums.TipoSistemaRiferimento.eCassini Then
            Return "Originale Agenzia del Territorio"
        ElseIf sistema = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then
            Return "Gauss-Boaga"
        ElseIf sistema = talsatorEnums.TipoSistemaRiferimento.eWGS84 Then
            Return "ETRS89-TM33n"
        Else
            Return ""
        End If

    End Function

    '-------------------------------------------------------------------------------------------
    ' creazione del metadata per il file shape del comune
    '-------------------------------------------------------------------------------------------
    Private Sub CreaMetadata(ByVal pathOut As String)
        Dim generatoreMetadata As New MetadataXML
        generatoreMetadata.log = log

        If logger.IsInfoEnabled Then logger.Info("Creazione metadata xml per " & nomeFile & "; " & Now)

        Dim pathFileMetadata As String
        Dim CommonAppData As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim pathcampi2 As String = CommonAppData & "\Dalbeno\Cxf2ShapeConverter\CampiFeature.xml"
        Dim pathfeature2 As String = CommonAppData & "\Dalbeno\Cxf2ShapeConverter\Feature.xml"
        Dim chiave As String

        Try

            generatoreMetadata.log = log
            generatoreMetadata.pathXmlCampi = pathcampi2
            generatoreMetadata.pathXmlfeature = pathfeature2


            For Each chiave In DatiPerAgg.ListMetadata.Keys

                If chiave = "U" Then
                    pathFileMetadata = pathOut & "\DATI\" & nomeFile & "_METADATA"
                Else
                    pathFileMetadata = pathOut & "\DATI\" & nomeFile & "_METADATA_" & chiave
                End If

                Call generatoreMetadata.generaMetadata(DatiPerAgg.ListMetadata.Item(chiave), pathFileMetadata)
            Next

        Catch ex As Exception
            logger.Error("Errore creazione metadata xml per " & nomeFile & " (funzione CreaMetadata): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: creazione metadata xml per " & nomeFile & "; " & ex.Message)
        Finally
            generatoreMetadata = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Opens &lt;pathFile&gt;.log through GestioneFileReport and returns its file number, or 0 if
    ''' opening throws.
    ''' </summary>
    Private Function crea_Log_completo(ByVal pathFile As String) As Integer
        Dim GestioneFileReport As New utilities.GestioneFileReport

        Try

            Return GestioneFileReport.aprifileLogComune(pathFile & ".log")

        Catch ex As Exception
            logger.Error("Errore creazione log complessivo per " & pathFile & " (funzione crea_Log_completo): " & ex.Message & "; " & ex.StackTrace)
            Return 0
        Finally
            GestioneFileReport = Nothing
        End Try
    End Function
    '----------------------------------------------------------------------------------------------------------------

    '----------------------------------------------------------------------------------------------------------------
    ' ricerca del nome del sistema di riferimento
    '----------------------------------------------------------------------------------------------------------------
    Private Function RicavNomeSisRif(ByVal sistema As talsatorEnums.TipoSistemaRiferimento) As String
        Dim strNomeTipoSist As String = Nothing

        Try


            If sistema = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                strNomeTipoSist = "CASSINI"
            ElseIf sistema = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then
                strNomeTipoSist = "GAUSS-BOAGA"
            ElseIf sistema = talsatorEnums.TipoSistemaRiferimento.eWGS84 Then
                strNomeTipoSist = "ETRS89-TM33n"

            Else
                Return Nothing
            End If

            Return strNomeTipoSist

        Catch ex As Exception
            logger.Error("Errore ricerca nome sistema di riferimento (funzione RicavNomeSisRif): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads line and stroke codes from CodiceLinee.xml in the common application data folder into
    ''' DatiPerAgg. It returns True even when the codes cannot be read, and False only when an
    ''' exception occurs, for example when DatiPerAgg has not been set yet.
    ''' </summary>
    Private Function CaricamentoTipiLinee() As Boolean
        Dim LetturaCodiciLinee As New LetturaCodiciLinee
        Dim pathXmlLineeTratti As String

        Try

            pathXmlLineeTratti = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Dalbeno\Cxf2ShapeConverter\CodiceLinee.xml"

            LetturaCodiciLinee.pathXml = pathXmlLineeTratti

            If LetturaCodiciLinee.CaricoCodLinee Then

                DatiPerAgg.TipiLinea = LetturaCodiciLinee.ReturnCodLinee
                DatiPerAgg.TipiTratto = LetturaCodiciLinee.ReturnTratti
            Else
                DatiPerAgg.TipiLinea = Nothing
                DatiPerAgg.TipiTratto = Nothing
            End If

            Return True
        Catch ex As Exception
            logger.Error("Errore caricameto tipi linee per " & nomeFile & " (funzione CaricamentoTipiLinee): " & ex.Message & "; " & ex.StackTrace)
            Return False
        Finally
            LetturaCodiciLinee = Nothing
        End Try
    End Function

End Class
End Namespace
