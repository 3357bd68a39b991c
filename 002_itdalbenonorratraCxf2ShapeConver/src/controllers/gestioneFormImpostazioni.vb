' Edits the persisted application settings through a modal dialog. VisualizzoFormImpostazioni
' creates the form, and VisualizzoFormIni fills it from My.Settings through configuroForm and
' shows it. AggiornoConfig writes the fields back and saves, but only when the dialog ends with
' OK. The form is disposed in every case. Reference systems are stored as integer enum values in
' an ArrayList, and the progress window reads that list's count and contents.
Imports log4net

Namespace controllers
Public Class GestioneFormImpostazioni
    Public Sub VisualizzoFormImpostazioni()
        Dim frmImp As FormImpostazioni
        Try
            frmImp = New FormImpostazioni()
            ' Settings change only on an OK result. Abort, Cancel or an error leaves them
            ' untouched.
            If VisualizzoFormIni(frmImp) = True Then AggiornoConfig(frmImp)
        Catch ex As Exception
            logger.Error("Errore nella visualizzione interfaccia impostazioni (funzione VisualizzoFormImpostazioni): " & ex.Message & "; " & ex.StackTrace)
        Finally
            If frmImp IsNot Nothing Then frmImp.Dispose()
            frmImp = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Maps the dialog result: OK gives True, and Abort or Cancel gives False.
    ''' </summary>
    Private Function VisualizzoFormIni(ByVal frmIn As FormImpostazioni) As Boolean
        Try
            configuroForm(frmIn)
            frmIn.ShowDialog()
            If frmIn.DialogResult = Windows.Forms.DialogResult.Abort Then
                Return False
            ElseIf frmIn.DialogResult = Windows.Forms.DialogResult.OK Then
                Return True
            ElseIf frmIn.DialogResult = Windows.Forms.DialogResult.Cancel Then
                Return False
            End If
            ' Reached only for a result other than Abort, OK or Cancel. After this second showing,
            ' the function ends without a Return and yields the default False.
            frmIn.ShowDialog()
        Catch ex As Exception
            logger.Error("Errore nella visualizzione interfaccia impostazioni (funzione VisualizzoFormIni): " & ex.Message & "; " & ex.StackTrace)
            Return False
        End Try
    End Function

    Private Sub configuroForm(ByVal frmIn As FormImpostazioni)
        Try
            frmIn.Txt_pathCXF.Text = My.Settings.PathCXF
            frmIn.Txt_cartellaOut.Text = My.Settings.PathOUT
            ' A missing list and an empty list are treated the same, and all three boxes are
            ' cleared.
            If My.Settings.SistemiRif Is Nothing Then
                frmIn.CheckCassini.Checked = False
                frmIn.CheckGaussBoaga.Checked = False
                frmIn.CheckUTM.Checked = False
            ElseIf My.Settings.SistemiRif.Count = 0 Then
                frmIn.CheckCassini.Checked = False
                frmIn.CheckGaussBoaga.Checked = False
                frmIn.CheckUTM.Checked = False
            Else
                ' The list holds Integer values, so the enum is converted before Contains.
                ' Comparing the enum directly would not match the boxed integers.
                If My.Settings.SistemiRif.Contains(CInt(talsatorEnums.TipoSistemaRiferimento.eCassini)) Then
                    frmIn.CheckCassini.Checked = True
                Else : frmIn.CheckCassini.Checked = False
                End If
                If My.Settings.SistemiRif.Contains(CInt(talsatorEnums.TipoSistemaRiferimento.eGaussBoaga)) Then
                    frmIn.CheckGaussBoaga.Checked = True
                Else : frmIn.CheckGaussBoaga.Checked = False
                End If
                ' The UTM check box stands for the eWGS84 value.
                If My.Settings.SistemiRif.Contains(CInt(talsatorEnums.TipoSistemaRiferimento.eWGS84)) Then
                    frmIn.CheckUTM.Checked = True
                Else : frmIn.CheckUTM.Checked = False
                End If
            End If
            If My.Settings.CXF_convertiti Then
                frmIn.CheckCXFGB.Checked = True
            Else : frmIn.CheckCXFGB.Checked = False
            End If

        Catch ex As Exception
            ' An error here is not logged, and any fields not yet set keep their designer values.
            Exit Sub
        End Try

    End Sub
    Private Sub AggiornoConfig(ByVal frmIn As FormImpostazioni)
        Try
            My.Settings.PathCXF = frmIn.Txt_pathCXF.Text
            My.Settings.PathOUT = frmIn.Txt_cartellaOut.Text
            If My.Settings.SistemiRif Is Nothing Then
                ' Created when the setting has never been stored. Otherwise the same list is
                ' emptied and refilled in the fixed order Cassini, Gauss-Boaga, WGS84.
                My.Settings.SistemiRif = New ArrayList
            Else : My.Settings.SistemiRif.Clear()
            End If
            If frmIn.CheckCassini.Checked Then
                My.Settings.SistemiRif.Add(CInt(talsatorEnums.TipoSistemaRiferimento.eCassini))
            End If
            If frmIn.CheckGaussBoaga.Checked Then
                My.Settings.SistemiRif.Add(CInt(talsatorEnums.TipoSistemaRiferimento.eGaussBoaga))
            End If
            If frmIn.CheckUTM.Checked Then
                My.Settings.SistemiRif.Add(CInt(talsatorEnums.TipoSistemaRiferimento.eWGS84))
            End If
            If frmIn.CheckCXFGB.Checked Then
                My.Settings.CXF_convertiti = True
            Else : My.Settings.CXF_convertiti = False
            End If
            ' Persists the values. The progress window later reads PathCXF and SistemiRif from
            ' these settings.
            My.Settings.Save()

        Catch ex As Exception
            logger.Error("Errore nell'aggiornamento file di configurazione (funzione AggiornoConfig): " & ex.Message & "; " & ex.StackTrace)
        End Try

    End Sub
End Class
End Namespace
