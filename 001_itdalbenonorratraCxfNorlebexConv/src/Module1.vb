' Program entry point and shared globals. Main forces the thread culture to en-US, configures
' log4net and stores a first-of-month setting, then shows the start form. Only if that form
' returns OK does it clear the log, load the input parameters and run the processing. Each helper
' logs and swallows its own errors, returning Nothing or False. The module-level talsatorLog and
' logger are also used by the log viewer form, so Inizializzo4net must run before anything logs.
Imports System.Runtime.CompilerServices

Imports log4net

Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.loggers
Imports it.dalbeno.norratra.CxfNorlebexConverter.controllers

Module Module1
    Public C_gestoreForm As GestioneFormElaboraz 'Classe unica che prende in carico la gestione delle schermate di interfaccia

    Public talsatorLog As TALSATORNetLogger 'Classe che gestisce la generazione del file log4net
    Public logger As ILog = Nothing 'Variabile che identifica il logger

    <STAThread()> _
    Public Sub Main()
        ' Imposto il cultureinfo
        Dim BU_culture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture

        Dim culture As System.Globalization.CultureInfo
        culture = New System.Globalization.CultureInfo("en-US")
        ' From here on, number and date formatting on this thread follows en-US. BU_culture holds
        ' the previous culture only until Finally clears it.
        System.Threading.Thread.CurrentThread.CurrentCulture = culture

        Inizializzo4net()
        ' Builds a month/day/year string with day fixed to 01 and no zero padding, so month 3 of
        ' year Y gives "3/01/Y".
        My.Settings.DataScarico = Now.Month & "/01/" & Now.Year
        My.Settings.Save()
        Dim info As InfoInput

        Try
            If VisualizzoFormInizio() Then
                ' The log is cleared only after the user confirms, so a cancelled run leaves the
                ' previous log intact.
                Cancella4net()
                If logger.IsInfoEnabled Then logger.Info("Inizio procedura " & Now)
                info = RecuperaInput()
                ' RecuperaInput already logged the cause before returning Nothing; this logs the
                ' failure again at Main level.
                If Not info Is Nothing Then
                    Elabora_main(info)
                Else
                    logger.Error("Impossibile elaborare per mancato caricamento parametri di ingresso(funzione Main)")
                End If

            End If
        Catch ex As Exception
            logger.Error("Errore errore nell'elaborazione(funzione Main): " & ex.Message & "; " & ex.StackTrace)
            MsgBox("Si è verificato un errore nell'elaborazione: " & ex.Message)
        Finally
            If logger.IsInfoEnabled Then logger.Info("Termine procedura " & Now)
            BU_culture = Nothing
            culture = Nothing
            info = Nothing
        End Try
        ' Kill ends the process at once, so no code or normal shutdown runs after this point.
        System.Diagnostics.Process.GetCurrentProcess.Kill()
    End Sub
    Private Sub Inizializzo4net()
        talsatorLog = New TALSATORNetLogger()


        ' Location is the full path of the running assembly file; the next call keeps only its
        ' folder.
        Dim m_strAppPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location

        ' The config file is expected at <exe folder>\conf\CxfNorlebexConverter.log4net.
        logger = talsatorLog.configureLogger(m_strAppPath.Substring(0, m_strAppPath.LastIndexOf(IO.Path.DirectorySeparatorChar)) & "\conf\CxfNorlebexConverter.log4net", "CxfNorlebexConverter")
    End Sub
    Private Sub Cancella4net()
        Call talsatorLog.CancellaFileLog()
    End Sub
    Private Function RecuperaInput() As InfoInput
        Dim recInput As New dataInput.recuperoInfoInput

        Try
            If logger.IsInfoEnabled Then logger.Info("Recupero impostazioni iniziali " & Now)

            ' Any exception while loading becomes Nothing, which Main treats as missing
            ' parameters.
            Return recInput.CaricaInfoInput
        Catch ex As Exception
            logger.Error("Errore errore nel recupero impostazioni iniziali (funzione RecuperaInput): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            recInput = Nothing
        End Try
    End Function
    Private Function VisualizzoFormInizio() As Boolean
        Dim form As FormGenerale

        Try
            If logger.IsInfoEnabled Then logger.Info("Visualizzazione form iniziale " & Now)

            form = New FormGenerale()
            ' FormGenerale doubles as the start screen: the progress and count groups are hidden,
            ' leaving the run and cancel buttons and the menu.
            form.GroupTempi.Visible = False
            form.GroupOperaz.Visible = False
            form.GroupImpostazioni.Visible = False
            form.GroupConteggi.Visible = False
            form.Btn_Annulla.Visible = True
            form.Btn_esegui.Visible = True
            form.MenuStrip1.Visible = True
            form.ShowDialog()

            ' Only OK lets Main continue; any other way of closing the dialog returns False.
            If form.DialogResult = Windows.Forms.DialogResult.OK Then
                form.Close()
                Return True
            Else
                form.Close()
                Return False
            End If
        Catch ex As Exception
            logger.Error("Errore visualizzazione form iniziale (funzione VisualizzoFormInizio): " & ex.Message & "; " & ex.StackTrace)
            Return False
        Finally
            form = Nothing
        End Try
    End Function
    Private Function Elabora_main(ByVal datiInput As InfoInput) As Boolean
        Dim elabora As business.Elaborazione

        Try
            If logger.IsInfoEnabled Then logger.Info("Inizio elaborazione " & Now)

            elabora = New business.Elaborazione(datiInput)
            ' The Boolean from Elabora is returned, but Main ignores it, so failures show up only
            ' in the log.
            Return elabora.Elabora
        Catch ex As Exception
            logger.Error("Errore elaborazione (funzione Elabora_main): " & ex.Message & "; " & ex.StackTrace)
            Return False
        Finally
            elabora = Nothing
        End Try
    End Function
End Module
