' Runs the converter in a fixed order. It sets the thread culture to en-US, configures log4net
' from a conf file beside the executable, and shows the start form. Only when the user confirms
' with OK does it reset the log file and run Elaborazione.Elabora. The module-level logger and
' talsatorLog are shared with the forms. Errors are logged and shown to the user, and the process
' always ends with Kill.
Imports it.dalbeno.norratra.Cxf2ShapeConverter.controllers
Imports System.Globalization
Imports it.dalbeno.norratra.Cxf2ShapeConverter.business
Imports it.dalbeno.norratra.Cxf2ShapeConverter.loggers
Imports log4net
Module Module1
    ''' <summary>
    ''' This stays Nothing until Inizializzo4net runs. Every routine here dereferences it without a
    ''' check, so configuration must come first.
    ''' </summary>
    Public logger As ILog = Nothing
    ''' <summary>
    ''' FormLog uses this same instance to reset the report file.
    ''' </summary>
    Public talsatorLog As TALSATORNetLogger
    Public C_gestoreForm As GestioneFormElaboraz


    Sub Main()
        InizializzoCulture()
        Inizializzo4net()
        Try

            Dim esito As Boolean
            esito = VisualizzoFormInizio()

            If esito Then
                ' CancellaFileLog deletes and recreates the log file, so each confirmed run starts
                ' with an empty log. The entry written while the start form was shown is lost at
                ' this point.
                Cancella4net()
                If logger.IsInfoEnabled Then
                    logger.Info("Inizio procedura " & Now)
                End If
                Elabora_main()
            End If

        Catch ex As Exception
            ' Both called functions catch their own exceptions, so this handler sees only errors
            ' raised outside them.
            logger.Error("Errore errore nell'elaborazione(funzione Main): " & ex.Message & "; " & ex.StackTrace)
            MsgBox("Si è verificato un errore nell'elaborazione: " & ex.Message)
        Finally
            If logger.IsInfoEnabled Then
                logger.Info("Termine procedura " & Now())
            End If

        End Try
        ' Kill ends the process at once instead of returning from Main, after the closing log entry.
        Process.GetCurrentProcess.Kill()
    End Sub
    Private Sub InizializzoCulture()
        Dim culturaCorrente As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Dim culturaNecessaria As New CultureInfo("en-US")
        ' The en-US culture makes number formatting and parsing on this thread use a point as the
        ' decimal separator, whatever the machine's settings are.
        Threading.Thread.CurrentThread.CurrentCulture = culturaNecessaria
        culturaCorrente = Nothing
        culturaNecessaria = Nothing
    End Sub
    Private Sub Inizializzo4net()
        talsatorLog = New TALSATORNetLogger
        Dim m_strAppPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location

        ' The path is the assembly directory plus \conf\. An executable in C:\App gives
        ' C:\App\conf\Cxf2ShapeConverter.log4net. The location is split at the system's own
        ' directory separator.
        logger = talsatorLog.configureLogger(m_strAppPath.Substring(0, m_strAppPath.LastIndexOf(IO.Path.DirectorySeparatorChar)) & "\conf\" & "Cxf2ShapeConverter.log4net", "CxfNorlebexConverter")

    End Sub
    Private Sub Cancella4net()
        talsatorLog.CancellaFileLog()
    End Sub
    ''' <summary>
    ''' Hides the timing, operation, settings and count groups so the form shows only its entry
    ''' controls and action buttons. Returns True only on DialogResult OK, and False on cancel or an
    ''' exception.
    ''' </summary>
    Private Function VisualizzoFormInizio() As Boolean
        Dim FormIniziale As FormGenerale
        Try

            If logger.IsInfoEnabled Then
                logger.Info("Visualizzazione form iniziale " & Now)
            End If
            FormIniziale = New FormGenerale

            FormIniziale.GroupTempi.Visible = False
            FormIniziale.GroupOperaz.Visible = False
            FormIniziale.GroupImpostazioni.Visible = False
            FormIniziale.GroupConteggi.Visible = False
            FormIniziale.Btn_Annulla.Visible = True
            FormIniziale.Btn_esegui.Visible = True
            FormIniziale.MenuStrip1.Visible = True
            FormIniziale.ShowDialog()

            If FormIniziale.DialogResult = DialogResult.OK Then

                FormIniziale.Close()
                Return True
            Else
                FormIniziale.Close()
                Return False
            End If
        Catch ex As Exception
            logger.Error("Errore visualizzazione form iniziale (funzione VisualizzoFormInizio): " & ex.Message & "; " & ex.StackTrace)
            Return False
        Finally
            FormIniziale = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of Elabora, or False after logging an exception. Main ignores this return
    ''' value.
    ''' </summary>
    Private Function Elabora_main() As Boolean
        Dim elab As Elaborazione
        Try

            If logger.IsInfoEnabled Then
                logger.Info("Inizio elaborazione " & Now)
            End If
            elab = New Elaborazione
            Return elab.Elabora()

        Catch ex As Exception
            logger.Error("Errore elaborazione (funzione Elabora_main): " & ex.Message & "; " & ex.StackTrace)
            Return False
        Finally
            elab = Nothing
        End Try
    End Function

End Module
