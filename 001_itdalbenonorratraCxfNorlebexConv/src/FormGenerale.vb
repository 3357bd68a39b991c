' Main dialog form that closes with DialogResult.OK only when the saved reference-system settings
' pass a consistency check, or with Abort when cancelled. Menu items and a link open the help PDF,
' a version box, the settings editor, the log viewer and the log settings dialog. Each dialog is
' shown modally and then released. The check reads three reference-system flags and
' EseguireConversione from My.Settings, so those values must be saved before the run button is
' pressed.
Imports System.IO

Public Class FormGenerale

    Private Sub Btn_esegui_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_esegui.Click
        ' Setting DialogResult closes the modal form; when the check fails the form stays open so
        ' the user can correct the settings.
        If ControlloSeEseguireConversione() Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub Btn_Annulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Annulla.Click
        Me.DialogResult = DialogResult.Abort
    End Sub

    Private Sub HelpToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripMenuItem.Click
        'Eseguo la form di aiuto
        Call CaricaHelp()
    End Sub

    Private Sub InformazioniSuCxfNorlebexCoverterToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InformazioniSuCxfNorlebexCoverterToolStripMenuItem.Click
        'Stampo informazioni relative al programma e alla sua versione
        Call CaricaInfoVersione()
    End Sub

    Private Sub ModificaImpostazioniToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ModificaImpostazioniToolStripMenuItem.Click
        'Carico la form di modifica ini
        Call ModificaIni()
    End Sub


#Region " FUNZIONI "

    ''' <summary>
    ''' Looks for the help PDF under the machine-wide CommonApplicationData folder. If the file is
    ''' missing or the launch throws, it returns silently with no message.
    ''' </summary>
    Private Sub CaricaHelp()
        Dim CommonApplicationData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        'Creo il percorso relativo al file di aiuto del programma
        Dim strPercorsoAiuto As String = CommonApplicationData + "\Dalbeno\CxfNorlebexConverter\Help.pdf"

        Try
            'Cerco un help con cui aiutare l'utente
            If System.IO.File.Exists(strPercorsoAiuto) Then
                If Environment.OSVersion.Platform = PlatformID.Unix Then
                    ' Mono's Process.Start tries to run a document: the desktop's opener shows it.
                    System.Diagnostics.Process.Start("xdg-open", New System.IO.FileInfo(strPercorsoAiuto).FullName)
                Else
                    ' On Windows, Process.Start on a document path opens it with the program
                    ' associated with its extension.
                    System.Diagnostics.Process.Start(strPercorsoAiuto)
                End If
            Else
                Exit Sub
            End If

        Catch ex As Exception
            Exit Sub
        Finally

        End Try
    End Sub

    Private Sub CaricaInfoVersione()

        'Stampo informazioni lette dalle caratteristiche del file.
        Dim version As String = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart.ToString() _
                  & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart.ToString() _
                  & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart.ToString() _
                  & "." & System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FilePrivatePart.ToString()

        Dim risultato As String = "CxfNorlebexConverter" + vbCrLf + "VERSIONE: " + version + vbCrLf + vbCrLf + _
        "Dalbeno S.p.A. - Divisione Esempio" + vbCrLf + "via Esempio 1 - CITTA"
        MsgBox(risultato, MsgBoxStyle.OkOnly, "Informazioni su CxfNorlebexConverter")

    End Sub

    ''' <summary>
    ''' The settings form is shown through the controller, whose VisualizzoFormImpostazioni call
    ''' returns only when the user has finished with it.
    ''' </summary>
    Private Sub ModificaIni()
        'Carico la form dove si possono modificare le impostazioni
        Dim oggettoGestoreImpostazioni As New controllers.GestioneFormImpostazioni
        oggettoGestoreImpostazioni.VisualizzoFormImpostazioni()
        oggettoGestoreImpostazioni = Nothing
    End Sub

#End Region


    Private Sub FormGenerale_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub LinkLog_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLog.LinkClicked
        ' The viewer is given the current log file name before it is shown. It is disposed
        ' explicitly because a form closed after ShowDialog is hidden rather than disposed.
        Dim frmLog As New FormLog4net()
        ' Set data bound property
        frmLog.nomeFileDaVisualizzare = talsatorLog.nomeFileDiLog()
        frmLog.ShowDialog()
        frmLog.Dispose()
        frmLog = Nothing

    End Sub

    Private Sub ImpostazioniLogToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImpostazioniLogToolStripMenuItem.Click
        ' The log settings form is shown modally, then disposed here for the same reason as the
        ' log viewer.
        Dim formImpostaLog As New FormImpostaLog
        formImpostaLog.ShowDialog()
        formImpostaLog.Dispose()
        formImpostaLog = Nothing
    End Sub

    ''' <summary>
    ''' Counts how many of the three reference systems are selected. When EseguireConversione is
    ''' False, exactly one must be chosen: GaussBoaga alone gives True, two flags or none show a
    ''' message and give False. When EseguireConversione is True, any count passes, including zero.
    ''' </summary>
    Private Function ControlloSeEseguireConversione() As Boolean
        Dim result As Boolean = True
        Dim i As Integer = 0
        Try
            If My.Settings.CassiniSoldner = True Then
                i += 1
            End If
            If My.Settings.GaussBoaga = True Then
                i += 1
            End If

            If My.Settings.UTMETRF2000 = True Then
                i += 1
            End If

            ' Without a conversion the output keeps a single system, so the count must be exactly
            ' one.
            If My.Settings.EseguireConversione = False Then
                If i > 1 Then
                    MsgBox("Attenzione: se non si desidera eseguire la conversione indicare solo un sistema di riferimento", MsgBoxStyle.Critical, "CxfNorlebexConverter")
                    result = False
                Else
                    If i = 1 Then
                        result = True
                    Else
                        MsgBox("Attenzione: se non si desidera eseguire la conversione indicare un sistema di riferimento", MsgBoxStyle.Critical, "CxfNorlebexConverter")
                        result = False
                    End If

                End If
            Else
                result = True
            End If
        Catch ex As Exception
            ' Any exception while reading the settings blocks the run, without showing a message.
            result = False
        End Try
        Return result

    End Function


End Class
