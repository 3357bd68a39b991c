Imports System.Runtime.CompilerServices

Imports log4net

Namespace loggers
    ''' <summary>
    ''' Wraps one named log4net logger. It keeps the config path and logger name so the logger can
    ''' be set up again after its log file is deleted.
    ''' </summary>
    Public Class TALSATORNetLogger
        Private m_XmlPath As String = "" 'Contiene il percorso del file xml di configurazione di Log4net
        Private m_nomeLogger As String = "" 'Contiene il nome del logger istanziato
        Private m_logger As ILog 'Puntatore al logger istanziato

        ''' <summary>
        ''' Inizializza il logger e lo restituisce
        ''' </summary>
        ''' <param name="XmlPath">Percorso file xml di configurazione di Log4net</param>
        ''' <param name="nomeLogger">Nome del logger da istanziare</param>
        ''' <returns>Puntatore alla classe logger istanziata con il nome richiesto</returns>
        Public Function configureLogger(ByVal XmlPath As String, ByVal nomeLogger As String) As log4net.ILog
            'Carico il file xml di configurazione
            log4net.Config.XmlConfigurator.Configure(New System.IO.FileInfo(XmlPath))

            'Salvo il percorso e il nome del logger
            Me.m_XmlPath = XmlPath
            ' These two values are reused by CancellaFileLog to reconfigure from the same file
            ' under the same name.
            Me.m_nomeLogger = nomeLogger

            'Istanzio il logger
            Me.m_logger = LogManager.GetLogger(nomeLogger)

            Return Me.m_logger
        End Function

        ''' <summary>
        ''' Restituisce il nome e relativo percorso del file di log generato in fase di esecuzione
        ''' </summary>
        ''' <returns>Stringa con il nome a percorso del file di log associato al logger</returns>
        Public Function nomeFileDiLog() As String
            'Ciclo tutti gli appender configurati
            For Each aApp As log4net.Appender.IAppender In m_logger.Logger.Repository.GetAppenders()
                'Se l'appender è un RollingFileAppender restituisco il nome del file aperto
                If TypeOf aApp Is log4net.Appender.RollingFileAppender Then
                    ' Only the first RollingFileAppender is used. The same one is closed by
                    ' m_chiudiFileDiLog.
                    Dim myApp As log4net.Appender.RollingFileAppender = CType(aApp, log4net.Appender.RollingFileAppender)
                    Return myApp.File
                End If
            Next
            ' Nothing when no RollingFileAppender is configured, so callers must handle a missing
            ' file name.
            Return Nothing
        End Function
        ''' <summary>
        ''' Deletes the log file and starts logging again. Name and level are read first, the file
        ''' is closed so the delete can succeed, then the logger is reconfigured.
        ''' </summary>
        Public Sub CancellaFileLog()
            Try
                Dim nomeFile As String = nomeFileDiLog()
                ' The level is saved because reconfiguring reloads the root level from the XML and
                ' would lose a level set at run time.
                Dim livello As String = getLivelloDiLog()

                'Chiudo il file di log(se aperto)
                m_chiudiFileDiLog()

                'Cancello il file di log
                System.IO.File.Delete(nomeFile)

                'Reinizializzo il logger
                configureLogger(m_XmlPath, m_nomeLogger)
                ' Puts back the level saved before the reconfigure.
                impostaLivelloDiLog(livello)

            Catch ex As Exception
                ' Errors are shown to the user, not rethrown. If the delete fails, the appender
                ' stays closed until configureLogger runs again.
                MsgBox("Errore durante l'operazione di cancellazione del file" & vbNewLine & vbNewLine & _
                        "Motivo: " & ex.Message & vbNewLine & vbNewLine, MsgBoxStyle.Critical, "Visualizzazione report")
            End Try
        End Sub
        Private Sub m_chiudiFileDiLog()
            'Ciclo tutti gli appender configurati
            For Each aApp As log4net.Appender.IAppender In m_logger.Logger.Repository.GetAppenders()
                'Se l'appender è un RollingFileAppender chiudo il file aperto
                If TypeOf aApp Is log4net.Appender.RollingFileAppender Then
                    Dim myApp As log4net.Appender.RollingFileAppender = CType(aApp, log4net.Appender.RollingFileAppender)
                    myApp.Close()
                    ' Stops after the first match, the same appender nomeFileDiLog returns.
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Restituisce il percorso completo del file di configurazione di Log4net
        ''' </summary>
        Public ReadOnly Property fileXmlConfig() As String
            Get
                Return Me.m_XmlPath
            End Get
        End Property

        ''' <summary>
        ''' Restituisce una stringa con il nome del livello impostato per il logger Root corrente
        ''' </summary>
        Public Function getLivelloDiLog() As String
            ' Reads the default repository, the one configureLogger loaded, not a repository tied
            ' to m_logger.
            Dim h As log4net.Repository.Hierarchy.Hierarchy = CType(LogManager.GetRepository(), log4net.Repository.Hierarchy.Hierarchy)

            Return h.Root.Level.Name
        End Function

        ''' <summary>
        ''' Imposta il livello di log per il logger Root corrente
        ''' </summary>
        ''' <param name="livello">Stringa contentente il nome del livello da impostare (INFO, DEBUG, WARNING, ...)</param>
        Public Sub impostaLivelloDiLog(ByVal livello As String)
            Dim h As log4net.Repository.Hierarchy.Hierarchy = CType(LogManager.GetRepository(), log4net.Repository.Hierarchy.Hierarchy)
            ' The name must be a level known to the repository's level map.
            h.Root.Level = h.LevelMap(livello)
        End Sub

    End Class
End Namespace
