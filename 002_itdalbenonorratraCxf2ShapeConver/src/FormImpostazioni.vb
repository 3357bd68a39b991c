Public Class FormImpostazioni


    Private Sub Btn_cercaCxf_Click(sender As System.Object, e As System.EventArgs) Handles Btn_cercaCxf.Click
        ' ricerca della cartella
        Txt_pathCXF.Text = RicercaDirectory()
    End Sub

    Private Sub Btn_CercaOut_Click(sender As System.Object, e As System.EventArgs) Handles Btn_CercaOut.Click
        ' ricerca della cartella 
        Txt_cartellaOut.Text = RicercaDirectory()
    End Sub

    ''' <summary>
    ''' Shared by both Cerca buttons; returns Nothing when the dialog is cancelled, no path is set
    ''' or the dialog throws, which leaves the text box empty.
    ''' </summary>
    Private Function RicercaDirectory() As String
        Try
            'Apertura folder browser dialog
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK And FolderBrowserDialog1.SelectedPath <> "" Then
                Return FolderBrowserDialog1.SelectedPath
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Setting DialogResult closes the modal form; callers get Abort, not Cancel.
    ''' </summary>
    Private Sub Btn_Annulla_Click(sender As System.Object, e As System.EventArgs) Handles Btn_Annulla.Click
        ' uscita
        Me.DialogResult = DialogResult.Abort
    End Sub

    ''' <summary>
    ''' Closes the form with OK.
    ''' </summary>
    Private Sub Btn_esegui_Click(sender As System.Object, e As System.EventArgs) Handles Btn_esegui.Click
        ' applica
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub FormImpostazioni_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
