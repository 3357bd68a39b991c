' Runs a batch conversion of CXF files. Elabora first prepares the progress form and the output
' folders from the input settings. When the Cassini reference system is selected, it also loads
' homogeneous-area data. It then groups the CXF files by municipality code and hands each group to
' ElaborazioneComune, updating the progress form after each one. ConfigurazioniOut is assigned
' only in Elabora, so the per-municipality step depends on Elabora having run. Most methods log
' exceptions and return Nothing or False, so a single failure does not stop the run.
Imports System.IO

Namespace business
Public Class Elaborazione

    ''' <summary>
    ''' Set once by the constructor; supplies the CXF folder, the output folder and the selected
    ''' reference systems.
    ''' </summary>
    Private ConfigurazioniInput As objects.InfoInput
    ''' <summary>
    ''' Stays Nothing until Elabora assigns it; ElaboraComune passes it unchanged to each
    ''' municipality.
    ''' </summary>
    Private ConfigurazioniOut As objects.PathOut

    Public Sub New(ParamInput As objects.InfoInput)
        ConfigurazioniInput = ParamInput
    End Sub

    '*************************************************************************
    'Elabora tutti i file cxf
    Public Function Elabora() As Boolean

        Dim conta As Integer = 0
        ' Left as Nothing unless Cassini is among the reference systems, so in that case every
        ' municipality receives Nothing for the area data.
        Dim DatiAreeOmogenee As Specialized.ListDictionary = Nothing

        Try

            If logger.IsInfoEnabled Then
                logger.Info("Inizio elaborazione; " & Now)
            End If

            'inizializza form avanzamento
            InizializzaForm()

            'predispone cartelle output
            ConfigurazioniOut = PredisponeCartelleOut(ConfigurazioniInput)

            ' PredisponeCartelleOut returns Nothing after an exception, so a folder failure skips
            ' all files but still reaches Termine and returns True.
            If ConfigurazioniOut IsNot Nothing Then

                'recupera aree omogenee
                If ConfigurazioniInput.SistemiRif.Contains(talsatorEnums.TipoSistemaRiferimento.eCassini) Then
                    ' The helper returns Object, converted here to ListDictionary; if it fails, it
                    ' yields Nothing and processing continues without area data.
                    DatiAreeOmogenee = RicavaInfoMoltiDbCassini()
                End If

                ' Errors inside ElaboraFile are caught there, so Elabora still returns True when
                ' some municipalities fail.
                ElaboraFile(DatiAreeOmogenee)

            Else
                MsgBox("Impossibile elaborare per errata creazione cartelle iniziali", vbCritical, "Cxf Norlebex Converter")
            End If

            'termine elaborazione
            C_gestoreForm.Termine()

            If logger.IsInfoEnabled Then
                logger.Info("Termine elaborazione; " & Now)
            End If

            Return True

        Catch ex As Exception
            ' Only failures outside the guarded helpers reach this point, such as form setup or
            ' Termine.
            logger.Error("Errore elaborazione (funzione Elabora): " & ex.Message & "; " & ex.StackTrace)
            Return False

        Finally
            DatiAreeOmogenee = Nothing
            conta = 0
        End Try

    End Function

    '*************************************************************************
    'crea csv complessivo
    '14/10/2020 nuovo reperimento area omogenea
    Public Function CreaCSVComplessivo(pathFile As String) As Integer

        ' Opens pathFile with ".csv" appended and writes the header row; the returned handle is
        ' left open for the caller to fill and close.
        Dim GestCsv As New utilities.GestioneFileReport
        Dim fileCsv As Integer

        Try

            If logger.IsInfoEnabled Then
                logger.Info("Creazione Csv complessivo " & pathFile & "; " & Now)
            End If

            'imposta path completo
            Dim pathCSV As String = pathFile & ".csv"

            'apre file csv
            fileCsv = GestCsv.apriCsv(pathCSV)

            'inserisce header record csv
            GestCsv.preparoCsv(fileCsv)

            Return fileCsv

        Catch ex As Exception
            logger.Error("Errore creazione csv complessivo " & pathFile & "  (funzione CreaCSVComplessivo): " & ex.Message & "; " & ex.StackTrace)
            ' Nothing converts to 0 for an Integer return, so callers see 0 on failure.
            Return Nothing

        Finally
            GestCsv = Nothing
            ' Resetting fileCsv here does not change the value already returned, because Return
            ' evaluated it before Finally ran.
            fileCsv = 0
        End Try

    End Function

    '*************************************************************************
    'ricava area omogenea per moltimmobiliare
    Private Function RicavaInfoMoltiDbCassini() As Object

        '14/10/2020 nuovo reperimento area omogenea
        Dim GestCass As New GestioneAreeOmogeneeCS

        Try

            If logger.IsInfoEnabled Then
                logger.Info("Gestione aree omogenee; " & Now)
            End If

            'recupera coda e area
            Return GestCass.RicavaAreeOmogenee()

        Catch ex As Exception
            logger.Error("Errore gestione aree omogenee (funzione RicavaInfoMoltiDbCassini): " & ex.Message & "; " & ex.StackTrace)
            ' The caller treats Nothing as "no area data" and goes on.
            Return Nothing

        Finally
            GestCass = Nothing
        End Try

    End Function

    '*************************************************************************
    'predispone directory out
    Private Function PredisponeCartelleOut(DatiIni As objects.InfoInput) As objects.PathOut

        Dim PredCartelleOut As New dataOut.PredisposizioneOut
        Dim ClOutResult As objects.PathOut

        Try

            If logger.IsInfoEnabled Then
                logger.Info("Predisposizione cartelle output; " & Now)
            End If

            '-- directory di output ------------------------------------

            ClOutResult = PredCartelleOut.PredisponeDirectoryOUT(DatiIni.PathDirOut, DatiIni.SistemiRif)
            ' Receives both the output root and the reference systems, presumably creating one set
            ' of folders per system; the result is what ElaboraComune later writes into.
            Return ClOutResult

        Catch ex As Exception
            logger.Error("Errore predisposizione cartelle output (funzione PredisponeCartelleOut): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing

        Finally
            PredCartelleOut = Nothing
            ClOutResult = Nothing
        End Try

    End Function

    '*************************************************************************
    'inizializza form avanzamento
    Private Sub InizializzaForm()

        If logger.IsInfoEnabled Then
            logger.Info("Inizializzazione form avanzamento lavori; " & Now)
        End If
        ' A fresh handler is created on every run and must receive DatiInput before
        ' PredisposizioneIniziale is called.
        C_gestoreForm = New controllers.GestioneFormElaboraz
        C_gestoreForm.DatiInput = ConfigurazioniInput
        C_gestoreForm.PredisposizioneIniziale()

    End Sub

    '*************************************************************************
    'elabora file cxf
    Private Sub ElaboraFile(DatiAreeOmogenee As Specialized.ListDictionary)

        Dim conta As Integer = 0
        Dim query As System.Collections.IEnumerable
        Dim codComune As String
        Dim ItemGrouping As Object

        Try

            'suddivide i cxf per codice comune
            query = RaggruppaPerCodice()

            ' RaggruppaPerCodice returns Nothing after an exception, so the run ends with nothing
            ' processed.
            If query Is Nothing Then
                logger.Error("Errore nella suddivisione dei cxf per Comune (funzione ElaboraFile)")
                Exit Sub
            End If

            'calcola i file da elaborare e aggiorna videata lavorazione
            C_gestoreForm.AggiornoNumComuniTotali(CStr(CalcolaNumComuni(query)))

            For Each ItemGrouping In query

                ' ItemGrouping is typed Object, so cod and fileGroup are resolved late; each group
                ' from RaggruppaFile must expose both members, otherwise the exception ends the
                ' whole loop.
                codComune = CStr(ItemGrouping.cod)
                ' ElaboraComune catches its own errors, so conta counts attempted municipalities,
                ' not successful ones.
                ElaboraComune(codComune, CType(ItemGrouping.fileGroup, IEnumerable), DatiAreeOmogenee)
                conta += 1
                C_gestoreForm.AggiornoNumComuniEseguiti(CStr(conta))

            Next

        Catch ex As Exception
            logger.Error("Errore elaborazione file cxf (funzione ElaboraFile): " & ex.Message & "; " & ex.StackTrace)

        Finally
            query = Nothing
            conta = 0
        End Try

    End Sub

    '*************************************************************************
    'conta i documenti presenti in un gruppo
    Private Function CalcolaNumComuni(query As System.Collections.IEnumerable) As Integer

        Dim conta As Integer = 0

        Try

            If logger.IsInfoEnabled Then
                logger.Info("Calcolo numero comuni da elaborare; " & Now)
            End If

            ' Counts groups, not files; for example, five CXF files across codes A, A, B, C, C
            ' give 3.
            For Each documento As Object In query
                conta += 1
            Next

            Return conta

        Catch ex As Exception
            logger.Error("Errore calcolo numero comuni da elaborare (funzione CalcolaNumComuni): " & ex.Message & "; " & ex.StackTrace)
            ' Nothing becomes 0 here, so the form shows zero municipalities on error.
            Return Nothing
        End Try

    End Function

    '*************************************************************************
    'definisce il documento per code di elaborazione
    Private Function RaggruppaPerCodice() As System.Collections.IEnumerable

        Dim GesFileCxf As New utilities.Generazione_File_Cartelle

        Try

            If logger.IsInfoEnabled Then
                logger.Info("Raggruppamento cxf per codice; " & Now)
            End If

            'raggruppa per codice
            Return GesFileCxf.RaggruppaFile(ConfigurazioniInput.PathDirCXF, "CXF")

        Catch ex As Exception
            logger.Error("Errore Raggruppamento cxf per codice (funzione RaggruppaPerCodice): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing

        Finally
            GesFileCxf = Nothing
        End Try

    End Function

    '*************************************************************************
    'elabora singolo comune
    '13/10/2020 passa informazioni dati per strutture
    Private Sub ElaboraComune(codiceComune As String, ElencoCXF As IEnumerable, DatiAreeOmogenee As Specialized.ListDictionary)

        Dim ElabComune As New ElaborazioneComune

        If logger.IsInfoEnabled Then
            logger.Info("Elaborazione comune " & codiceComune & "; " & Now)
        End If

        Try
            ' Each call uses a new ElaborazioneComune with the shared output paths, the input
            ' settings and the area data, which may be Nothing.
            ElabComune.ElaboraSingoloComune(codiceComune, ElencoCXF, ConfigurazioniOut, ConfigurazioniInput, DatiAreeOmogenee)
        Catch ex As Exception
            logger.Error("Errore Elaborazione comune " & codiceComune & " (funzione ElaboraComune): " & ex.Message & "; " & ex.StackTrace)

        Finally
            ElabComune = Nothing
        End Try

    End Sub

End Class
End Namespace
