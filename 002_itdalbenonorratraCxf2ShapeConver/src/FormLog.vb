''' <summary>
''' Shows a log file in a rich text box. The caller sets the file name through
''' nomeFileDaVisualizzare before the form loads. On load the file is copied to a sibling with
''' ".cpy" added to its name, and that copy is loaded as plain text; on close the copy is deleted.
''' One button asks whether to reset the report file and, on Yes, calls CancellaFileLog on the
''' shared talsatorLog. Errors during load or close are swallowed silently.
''' </summary>
Public Class FormLog
    Private m_nomeFile As String

    Public WriteOnly Property nomeFileDaVisualizzare As Object
        Set(ByVal value As Object)
            m_nomeFile = value
        End Set

    End Property

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If MsgBox("Reinizializzare il file di report?", MsgBoxStyle.YesNo, "Cxf2ShapeConverter") = MsgBoxResult.Yes Then
            talsatorLog.CancellaFileLog()
        End If
    End Sub

    Private Sub FormLog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            If System.IO.File.Exists(m_nomeFile) Then
                System.IO.File.Copy(m_nomeFile, m_nomeFile + ".cpy", True)
                rtbLogger.LoadFile(m_nomeFile + ".cpy", RichTextBoxStreamType.PlainText)
            Else
                MsgBox("Il file " & m_nomeFile & " non esiste, impossibile visualizzarne il contenuto!", vbCritical, "Cxf2ShapeConverter")
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub FormLog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If System.IO.File.Exists(m_nomeFile + ".cpy") Then
                System.IO.File.Delete(m_nomeFile + ".cpy")
            End If
        Catch ex As Exception
        End Try

    End Sub
End Class
