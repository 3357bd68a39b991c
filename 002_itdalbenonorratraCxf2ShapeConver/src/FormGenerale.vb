' Main dialog of the converter, driven entirely by button and menu events. The execute button
' closes the form with OK only when the settings validation succeeds, and cancel closes it with
' Abort. Menu items open the log viewer, the log settings form, the general settings editor, an
' about box and a help PDF. Setting DialogResult to anything but None closes a form shown with
' ShowDialog.
Imports System.IO
Imports it.dalbeno.norratra.Cxf2ShapeConverter.log4net
Imports System.Diagnostics

Public Class FormGenerale

    Private Sub Btn_esegui_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Btn_esegui.Click
        ' If validation fails, DialogResult is left unchanged, so the form stays open and the user
        ' can correct the settings.
        If Valida() = True Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    Private Sub Btn_Annulla_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Btn_Annulla.Click
        ' Abort is set without any validation.
        Me.DialogResult = DialogResult.Abort
    End Sub

    Private Sub LinkLog_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLog.LinkClicked
        Dim FormLog As New FormLog
        ' The file name is assigned before ShowDialog, because the modal call blocks until the log
        ' form is closed.
        FormLog.nomeFileDaVisualizzare = talsatorLog.nomeFileDiLog()
        FormLog.ShowDialog()
        ' A form closed after ShowDialog is hidden, not disposed, so it is disposed explicitly
        ' here.
        FormLog.Dispose()
        FormLog = Nothing
    End Sub

    Private Sub ImpostazioniGeneraliToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImpostazioniGeneraliToolStripMenuItem.Click
        ModificaIni()
    End Sub

    Private Sub ImpostazioniLogToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImpostazioniLogToolStripMenuItem.Click
        Dim impostaLog As New FormImpostaLog
        impostaLog.ShowDialog()
        impostaLog.Dispose()
        impostaLog = Nothing
    End Sub

    Private Sub InformazioniSuCxf2ShapeConverterToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InformazioniSuCxf2ShapeConverterToolStripMenuItem.Click
        CaricaInfoVersione()
    End Sub

    Private Sub HelpToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpToolStripMenuItem.Click
        CaricaHelp()
    End Sub

    Private Sub CaricaHelp()
        Dim CommonApplicationData As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
        ' The help file is looked up under the shared all-users application data folder, in a
        ' fixed subfolder.
        Dim pathHelp As String = CommonApplicationData & "\Dalbeno\Cxf2ShapeConverter\Help.pdf"
        Try
            ' A missing file does nothing and shows no message, and any exception from starting
            ' the viewer is swallowed by the empty Catch.
            If File.Exists(pathHelp) = True Then
                If Environment.OSVersion.Platform = PlatformID.Unix Then
                    ' Mono's Process.Start tries to run a document: the desktop's opener shows it.
                    Process.Start("xdg-open", New FileInfo(pathHelp).FullName)
                Else
                    ' On Windows, the PDF opens with whatever program is associated with that file
                    ' type.
                    Process.Start(pathHelp)
                End If
            End If
        Catch ex As Exception

        Finally

        End Try
    End Sub

    Private Sub CaricaInfoVersione()
        'prendo le info sulla versione del dll
        Dim VersioneMajor As Integer = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMajorPart
        Dim VersioneMinor As Integer = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileMinorPart
        Dim VersioneBuild As Integer = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FileBuildPart
        Dim VersionePrivate As Integer = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FilePrivatePart
        Dim versioneCxf2 As String = VersioneMajor.ToString & "." & VersioneMinor.ToString & "." & VersioneBuild.ToString & "." & VersionePrivate.ToString

        Dim messaggio As String = "Cxf2ShapeConverter" + vbCrLf + "VERSIONE: " + versioneCxf2 + vbCrLf + vbCrLf + "Esempio S.r.l. - Reparto Cartografia" + vbCrLf + "via Esempio 1 - CITTA"
        MsgBox(messaggio, MsgBoxStyle.OkOnly, "Informazioni su Cxf2ShapeConverter")
    End Sub

    Private Sub ModificaIni()
        Dim modificaValoriIni As New it.dalbeno.norratra.Cxf2ShapeConverter.controllers.GestioneFormImpostazioni
        modificaValoriIni.VisualizzoFormImpostazioni()
        modificaValoriIni = Nothing
    End Sub

    Private Function Valida() As Boolean

        Dim risultato As Boolean
        Dim controlli As New business.ValidaSettings

        Try
            ' If Controlla throws, the exception is swallowed and the function ends without a
            ' Return, so VB returns the default False and the form stays open.
            risultato = controlli.Controlla
            Return risultato
        Catch ex As Exception

        Finally
            controlli = Nothing
        End Try

    End Function

End Class
