' Shows the settings dialog pre-filled from My.Settings and, only when the user confirms with OK,
' copies every field back and saves. VisualizzoFormImpostazioni owns the dialog instance. It
' passes the instance to VisualizzoFormIni, which fills it through configuroForm and shows it
' modally, then to AggiornoConfig, and disposes it in Finally. Each checkbox mirrors one boolean
' setting in both directions, so a new option must be added to both configuroForm and
' AggiornoConfig.
Namespace controllers
Public Class GestioneFormImpostazioni

    Public Sub VisualizzoFormImpostazioni()

        Dim frmIn As FormImpostazioni
        Try

            frmIn = New FormImpostazioni
            If VisualizzoFormIni(frmIn) Then AggiornoConfig(frmIn)

        Catch ex As System.Exception
            logger.Error("Errore nella visualizzione interfaccia impostazioni (funzione VisualizzoFormImpostazioni): " & ex.Message & "; " & ex.StackTrace)
        Finally
            ' ShowDialog does not dispose a modal form when it closes, so the instance is disposed
            ' here whatever the outcome.
            If frmIn IsNot Nothing Then frmIn.Dispose()
            frmIn = Nothing

        End Try
    End Sub


    ''' <summary>
    ''' Returns True only for an OK result; Abort and Cancel give False. Any other result shows the
    ''' dialog once more and then returns False, the Boolean default, however that second showing
    ''' ends. An exception is logged and also gives False.
    ''' </summary>
    Private Function VisualizzoFormIni(ByVal frmIn As FormImpostazioni) As Boolean

        Try

            configuroForm(frmIn)

            frmIn.ShowDialog()

            If frmIn.DialogResult = DialogResult.Abort Then
                Return False
            ElseIf frmIn.DialogResult = DialogResult.OK Then
                Return True
            ElseIf frmIn.DialogResult = DialogResult.Cancel Then

                Return False
            End If

            frmIn.ShowDialog()

        Catch ex As System.Exception
            logger.Error("Errore nella visualizzione interfaccia impostazioni (funzione VisualizzoFormIni): " & ex.Message & "; " & ex.StackTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Paths and download date are copied as they are. Assigning DateTimePicker1.Value throws when
    ''' the saved date lies outside the picker's MinDate to MaxDate range, and that exception
    ''' reaches the handler in VisualizzoFormIni.
    ''' </summary>
    Private Sub configuroForm(ByVal frmIn As FormImpostazioni)
        frmIn.Txt_pathCXF.Text = My.Settings.PathCXF
        frmIn.Txt_cartellaOut.Text = My.Settings.PathOUT
        frmIn.DateTimePicker1.Format = DateTimePickerFormat.Custom
        frmIn.DateTimePicker1.CustomFormat = "dd/MM/yyyy"
        frmIn.DateTimePicker1.Value = My.Settings.DataScarico

        If My.Settings.CassiniSoldner = True Then
            frmIn.CheckCassini.Checked = True
        Else
            frmIn.CheckCassini.Checked = False
        End If
        If My.Settings.GaussBoaga = True Then
            frmIn.CheckGaussBoaga.Checked = True
        Else
            frmIn.CheckGaussBoaga.Checked = False
        End If
        If My.Settings.UTMETRF2000 = True Then
            frmIn.CheckUTM.Checked = True
        Else
            frmIn.CheckUTM.Checked = False
        End If
        If My.Settings.DXF = True Then
            frmIn.CheckDXF.Checked = True
        Else
            frmIn.CheckDXF.Checked = False
        End If
        If My.Settings.SHAPE = True Then
            frmIn.CheckShape.Checked = True
        Else
            frmIn.CheckShape.Checked = False
        End If

        If My.Settings.CXF_convertiti = True Then
            frmIn.CheckCXFGB.Checked = True
        Else
            frmIn.CheckCXFGB.Checked = False
        End If

        If My.Settings.CensuarioComune = True Then
            frmIn.CheckCensuario.Checked = True
        Else
            frmIn.CheckCensuario.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' Values are assigned in memory and persisted only by Save at the end. If something throws
    ''' before Save, settings already assigned stay changed in memory for this session, but this
    ''' call does not write them.
    ''' </summary>
    Private Sub AggiornoConfig(ByVal frmIn As FormImpostazioni)
        Try
            My.Settings.PathCXF = frmIn.Txt_pathCXF.Text
            My.Settings.PathOUT = frmIn.Txt_cartellaOut.Text
            My.Settings.DataScarico = frmIn.DateTimePicker1.Value

            If frmIn.CheckCassini.Checked = True Then
                My.Settings.CassiniSoldner = True
            Else
                My.Settings.CassiniSoldner = False
            End If


            If frmIn.CheckGaussBoaga.Checked = True Then
                My.Settings.GaussBoaga = True
            Else
                My.Settings.GaussBoaga = False
            End If

            If frmIn.CheckUTM.Checked = True Then
                My.Settings.UTMETRF2000 = True
            Else
                My.Settings.UTMETRF2000 = False
            End If

            If frmIn.CheckDXF.Checked = True Then
                My.Settings.DXF = True
            Else
                My.Settings.DXF = False
            End If

            If frmIn.CheckShape.Checked = True Then
                My.Settings.SHAPE = True
            Else
                My.Settings.SHAPE = False
            End If


            If frmIn.CheckCXFGB.Checked = True Then
                My.Settings.CXF_convertiti = True
            Else
                My.Settings.CXF_convertiti = False
            End If

            If frmIn.CheckCensuario.Checked = True Then
                My.Settings.CensuarioComune = True
            Else
                My.Settings.CensuarioComune = False
            End If

            My.Settings.Save()
        Catch ex As System.Exception
            logger.Error("Errore nell'aggiornamento file di configurazione (funzione AggiornoConfig): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

End Class
End Namespace
