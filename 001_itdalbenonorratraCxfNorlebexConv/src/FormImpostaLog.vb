''' <summary>
''' A two-option dialog for the logging level: on load, DEBUG or INFO (matched case-sensitively)
''' selects the detailed option and any other level selects basic; Apply stores WARN or DEBUG and
''' closes with OK, while Cancel closes with Abort.
''' </summary>
Public Class FormImpostaLog

    Private Sub Applica_Click(sender As System.Object, e As System.EventArgs) Handles Applica.Click
        If (rbBase.Checked) Then
            talsatorLog.impostaLivelloDiLog("WARN")
        Else
            ' An INFO level shown as detailed is saved back as DEBUG, so opening the dialog and
            ' pressing Apply changes INFO to DEBUG.
            talsatorLog.impostaLivelloDiLog("DEBUG")
        End If

        Me.DialogResult = DialogResult.OK

    End Sub
    Private Sub FormImpostaLog_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim livLog As String
        livLog = talsatorLog.getLivelloDiLog()

        If livLog.Equals("DEBUG") Or livLog.Equals("INFO") Then
            rbDettagliate.Checked = True
        Else
            rbBase.Checked = True
        End If

        livLog = Nothing

    End Sub
    Private Sub Annulla_Click(sender As System.Object, e As System.EventArgs) Handles Annulla.Click
        Me.DialogResult = DialogResult.Abort
    End Sub
End Class
