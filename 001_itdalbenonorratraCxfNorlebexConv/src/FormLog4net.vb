' Shows a log file and lets the user reset it. The caller sets the path through
' nomeFileDaVisualizzare before showing the form. Load copies that file to a sibling '.cpy' file
' and displays the copy, and Closing deletes the copy.
Imports System.ComponentModel

Public Class FormLog4net
    Private m_nomeFile As String

    Public WriteOnly Property nomeFileDaVisualizzare() As Object
        Set(ByVal value As Object)
            Me.m_nomeFile = value
        End Set
    End Property

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If MsgBox("Reinizializzare il file di report?", MsgBoxStyle.YesNo, "CxfNorlebexConverter") = MsgBoxResult.Yes Then
            ' Clears the file of the shared logger, not m_nomeFile, and the text box keeps showing
            ' the earlier copy.
            talsatorLog.CancellaFileLog()
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub FormLog4net_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'Copio il file per evitare l'accesso esclusivo da parte dell'applicazione in esecuzione
            If System.IO.File.Exists(m_nomeFile) Then
                ' Overwrite True replaces a copy left behind by an earlier session.
                System.IO.File.Copy(m_nomeFile, m_nomeFile & ".cpy", True)

                'Apro il file
                Me.rtbLogger.LoadFile(m_nomeFile & ".cpy", System.Windows.Forms.RichTextBoxStreamType.PlainText)
            Else
                MsgBox("Il file " & m_nomeFile & " non esiste, impossibile visualizzarne il contenuto!", MsgBoxStyle.Critical, "CxfNorlebexConverter")
            End If
        Catch ex As Exception
            ' On any failure only a message appears, and the form opens with an empty box.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "CxfNorlebexConverter")
        End Try

    End Sub

    Private Sub FormLog4net_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            'Cancello il file di copia
            If System.IO.File.Exists(m_nomeFile & ".cpy") Then
                System.IO.File.Delete(m_nomeFile & ".cpy")
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
