''' <summary>
''' Settings dialog that collects a folder of CXF files, an output folder, a date and at least one
''' reference system, and closes with OK only when every check passes. The browse buttons fill the
''' two path boxes through RicercaDirectory. Esegui runs the file checks and the reference-system
''' check, while Annulla closes the dialog with Abort.
''' </summary>
Public Class FormImpostazioni

    Private Sub Btn_cercaCxf_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_cercaCxf.Click
        ' A cancelled dialog returns Nothing, which leaves the text box empty, so validafile later
        ' reports the folder as not selected.
        Txt_pathCXF.Text = RicercaDirectory()
    End Sub

    Private Sub Btn_CercaOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_CercaOut.Click
        Txt_cartellaOut.Text = RicercaDirectory()
    End Sub

    ''' <summary>
    ''' Returns the chosen folder, or Nothing when the user cancels, no path is picked, or showing
    ''' the dialog throws.
    ''' </summary>
    Private Function RicercaDirectory() As String
        Try

            ' SelectedPath keeps the last chosen folder, so it is taken only when the user
            ' confirms the dialog.
            If FolderBrowserDialog1.ShowDialog() = DialogResult.OK And FolderBrowserDialog1.SelectedPath <> "" Then
                Return FolderBrowserDialog1.SelectedPath
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub Btn_Annulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Annulla.Click
        ' Setting DialogResult closes the modal dialog and hands Abort back to the code that
        ' showed it.
        Me.DialogResult = System.Windows.Forms.DialogResult.Abort
    End Sub

    Private Sub Btn_esegui_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_esegui.Click
        ' And does not short-circuit, so both checks run and each can show its own error box
        ' before OK is set.
        If validafile() = True And ValidaSistRif() = True Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK

        End If

    End Sub

    Private Function validafile() As Boolean

        ' The checks run in order and stop at the first failure, so at most one message is shown,
        ' and the result becomes True only when all pass.
        validafile = False

        If Txt_pathCXF.Text = "" Then
            MsgBox("Non è stata selezionata la directory contenente i cxf", MsgBoxStyle.Critical, "Cxf Norlebex Converter")
        ElseIf System.IO.Directory.Exists(Txt_pathCXF.Text) = False Then
            MsgBox("La directory con i cxf non esiste", MsgBoxStyle.Critical, "Cxf Norlebex Converter")
        ElseIf Txt_cartellaOut.Text = "" Then
            MsgBox("Non è stata selezionata la directory di output", MsgBoxStyle.Critical, "Cxf Norlebex Converter")
        ElseIf System.IO.Directory.Exists(Txt_cartellaOut.Text) = False Then
            MsgBox("La directory di output non esiste", MsgBoxStyle.Critical, "Cxf Norlebex Converter")
        ElseIf System.DateTime.TryParse(DateTimePicker1.Value, Nothing) = False Then
            MsgBox("La data di scarico non è corretta", MsgBoxStyle.Critical, "Cxf Norlebex Converter")
        Else
            validafile = True
        End If

    End Function

    Private Function ValidaSistRif() As Boolean
        ' Counts the ticked systems, and any count from one to three passes. For example, only UTM
        ' ticked gives 1 and True, while none ticked gives 0 and an error.
        Dim numSist As Integer = 0
        Try
            If CheckCassini.Checked = True Then
                numSist = numSist + 1
            End If
            If CheckGaussBoaga.Checked = True Then
                numSist = numSist + 1
            End If
            If CheckUTM.Checked = True Then
                numSist = numSist + 1
            End If
            If numSist = 0 Then
                MsgBox("Indicare almeno un sistema di riferimento", MsgBoxStyle.Critical, "Cxf Norlebex Converter")
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
