Imports System.IO
Imports log4net
Imports log4net.Config
Imports log4net.Core
Imports log4net.Appender
Imports log4net.Repository.Hierarchy

Namespace loggers
''' <summary>
''' Classe che realizza i metodi per l'inizializzazione e la configurazione dei logger.
''' </summary>
''' <remarks></remarks>
Public Class TALSATORNetLogger
    Dim m_XmlPath As String = ""
    Dim m_nomeLogger As String = ""
    Dim m_logger As log4net.ILog
    '
    ''' <summary>
    ''' Effettua la configurazione del logger a partire dal file XML passato in argomento e restituisce
    ''' l'oggetto logger da utilizzare.
    ''' </summary>
    ''' <param name="XmlPath"></param>
    ''' <param name="nomeLogger"></param>
    ''' <remarks></remarks>
    Public Function configureLogger(ByVal XmlPath As String, ByVal nomeLogger As String) As ILog
        ' The path and the name are kept so that CancellaFileLog can run this again with the same
        ' arguments.
        XmlConfigurator.Configure(New System.IO.FileInfo(XmlPath))
        m_XmlPath = XmlPath
        m_nomeLogger = nomeLogger
        m_logger = LogManager.GetLogger(nomeLogger)
        Return m_logger
    End Function
    ''' <summary>
    ''' Restituisce il nome del file di log scritto dal RollingFileAppender configurato.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function nomeFileDiLog() As String
        ' Only the first RollingFileAppender counts. A plain FileAppender is not matched, and with
        ' no match the result is Nothing.
        Dim appenders() As IAppender = m_logger.Logger.Repository.GetAppenders
        Dim aApp As IAppender
        Dim i As Integer
        For i = 0 To appenders.Length - 1
            aApp = appenders(i)
            If TypeOf aApp Is RollingFileAppender Then
                'o FileAppender
                Dim myApp As RollingFileAppender
                myApp = CType(aApp, RollingFileAppender)
                Return myApp.File
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Errors are only shown in a message box, never rethrown. With no RollingFileAppender the path
    ''' is Nothing, so File.Delete throws and ends up in that message.
    ''' </summary>
    Public Sub CancellaFileLog()
        Dim path As String
        Dim livello As String
        'Mi salvo tutte le info importanti prima di cancellare il file di log
        Try
            ' Path and level are saved first. The close must come before File.Delete to release
            ' the file, and reconfiguring resets the root level to the one in the XML.
            path = nomeFileDiLog()
            livello = getLivelloDiLog()
            'Chiudo il file di log
            m_chiudiFileDiLog()
            'Cancella il file
            File.Delete(path)
            'Ricreo tutto
            configureLogger(m_XmlPath, m_nomeLogger)
            ' Puts back the level that was in force before the reset.
            impostaLivelloDiLog(livello)

        Catch ex As Exception
            'Non mi froappio in segnalazioni
            MsgBox("Errore durante l'operazione di cancellazione del file" & vbCrLf & vbCrLf & _
                    "Motivo: " & ex.Message & vbCrLf & vbCrLf, MsgBoxStyle.Critical, "Visualizzazione report")

        End Try

    End Sub
    ''' <summary>
    ''' Closes the same appender that nomeFileDiLog returns, so the deleted file is the one that was
    ''' released.
    ''' </summary>
    Private Sub m_chiudiFileDiLog()
        Dim appenders() As IAppender = m_logger.Logger.Repository.GetAppenders
        Dim aApp As IAppender
        Dim i As Integer
        For i = 0 To appenders.Length - 1
            aApp = appenders(i)
            If TypeOf aApp Is RollingFileAppender Then
                'o FileAppender
                Dim myApp As RollingFileAppender
                myApp = CType(aApp, RollingFileAppender)
                myApp.Close()
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Restituisce il nome del file di configurazione del logger
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property fileXmlConfig() As String
        Get
            Return m_XmlPath
        End Get
    End Property

    Public Function getLivelloDiLog() As String
        Dim h As Hierarchy = LogManager.GetRepository
        getLivelloDiLog = h.Root.Level.Name

    End Function

    Public Sub impostaLivelloDiLog(ByVal livello As String)
        Dim h As Hierarchy = LogManager.GetRepository
        ' livello must be a name present in the repository LevelMap, such as one returned by
        ' getLivelloDiLog.
        h.Root.Level = h.LevelMap(livello)

    End Sub
End Class
End Namespace
