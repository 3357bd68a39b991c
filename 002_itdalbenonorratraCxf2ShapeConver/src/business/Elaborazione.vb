' Drives a whole conversion run. Elabora sets up the progress form, prepares the output folders
' and loads Cassini homogeneous-area data when Cassini is configured, then hands control to
' ElaboraFile. ElaboraFile groups the CXF files by municipality and processes each group through
' ElaborazioneComune. The progress form held in C_gestoreForm and the output paths in
' ConfigurazioniOut are shared by later steps, so InizializzaForm and PredisponeCartelleOut must
' run before the files are processed.
Imports log4net
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.dataOut
Imports it.dalbeno.norratra.Cxf2ShapeConverter.business
Imports it.dalbeno.norratra.Cxf2ShapeConverter.controllers

Namespace business

    Public Class Elaborazione

        ''' <summary>
        ''' Output folder paths prepared by PredisponeCartelleOut and passed to every municipality;
        ''' Nothing when preparation failed.
        ''' </summary>
        Private ConfigurazioniOut As PathOut

        ''' <summary>
        ''' Returns False only if an exception escapes to this level. Folder failures show a message
        ''' and skip processing, and file errors are caught further down, so both still return True.
        ''' </summary>
        Public Function Elabora() As Boolean

            Dim DatiCassini As ListDictionary = Nothing
            Dim index As Integer = 0

            Try
                If logger.IsInfoEnabled Then logger.Info("Inizio elaborazione; " + Now)
                InizializzaForm()

                ConfigurazioniOut = PredisponeCartelleOut()

                If Not ConfigurazioniOut Is Nothing Then

                    ' Homogeneous areas are loaded only when SistemiRif contains Cassini. Otherwise
                    ' Nothing is passed and every file gets area "U".
                    If My.Settings.SistemiRif.Contains(CInt(talsatorEnums.TipoSistemaRiferimento.eCassini)) Then
                        ' A Nothing result from a failed load gives the same outcome as the Else
                        ' branch: every file gets area "U".
                        DatiCassini = RicavaInfoMoltiDbCassini()
                    Else
                        DatiCassini = Nothing
                    End If

                    ElaboraFile(DatiCassini, My.Settings.CXF_convertiti)

                Else
                    MsgBox("Impossibile elaborare per errata creazione cartelle iniziali", MsgBoxStyle.Critical, "Cxf Norlebex Converter")
                End If

                ' Runs whether or not files were processed, so the progress form is always closed
                ' off.
                C_gestoreForm.Termine()

                If logger.IsInfoEnabled Then logger.Info("Termine elaborazione; " + Now)
                Return True
            Catch ex As Exception
                logger.Error("Errore elaborazione (funzione Elabora): " + ex.Message + "; " + ex.StackTrace)
                Return False
            Finally
                DatiCassini = Nothing
                index = 0

            End Try

        End Function

        Private Sub InizializzaForm()
            If logger.IsInfoEnabled Then logger.Info("Inizializzazione form avanzamento lavori; " + Now)

            ' Later steps update this form's counters, so it has to exist before ElaboraFile runs.
            C_gestoreForm = New controllers.GestioneFormElaboraz
            C_gestoreForm.PredisposizioneIniziale()

        End Sub

        ''' <summary>
        ''' Has no declared return type; it returns the ListDictionary of areas from
        ''' GestioneAreeOmogeneeCS, or Nothing on error.
        ''' </summary>
        Private Function RicavaInfoMoltiDbCassini()

            Dim areeomo As New GestioneAreeOmogeneeCS
            Try

                If logger.IsInfoEnabled Then logger.Info("Gestione aree omogenee; " + Now)

                Return areeomo.RicavaAreeOmogenee()

            Catch ex As Exception
                logger.Error("Errore gestione aree omogenee (funzione RicavaInfoMoltiDbCassini): " + ex.Message + "; " + ex.StackTrace)
                Return Nothing
            Finally
                areeomo = Nothing

            End Try

        End Function

        Private Function PredisponeCartelleOut() As PathOut

            Dim PredisponeOUT As New PredisposizioneOut
            Dim PathOut As PathOut
            Try
                If logger.IsInfoEnabled Then logger.Info("Predisposizione cartelle output; " + Now)

                ' The configured reference systems decide which output folders are prepared.
                PathOut = PredisponeOUT.PredisponeDirectoryOUT(My.Settings.PathOUT, My.Settings.SistemiRif)

                Return PathOut

            Catch ex As Exception
                logger.Error("Errore predisposizione cartelle output (funzione PredisponeCartelleOut): " + ex.Message + "; " + ex.StackTrace)
                Return Nothing
            Finally
                PredisponeOUT = Nothing
                PathOut = Nothing

            End Try

        End Function

        Private Function CreaCSVtotali() As ListDictionary

            Dim GestCSVtotali As New GestioneCSVcomplessivo

            Try

                ' Builds the overall CSV files from ConfigurazioniOut, so that field must already
                ' be set; returns Nothing on error.
                Return GestCSVtotali.DefinisciFile(ConfigurazioniOut)

            Catch ex As Exception
                logger.Error("Errore creazione CSV complessivi (funzione CreaCSVtotali): " + ex.Message + "; " + ex.StackTrace)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Each item of the grouping is read late-bound through its cod and fileGroup members. The
        ''' grouping is enumerated twice, once for the total count and once for the processing.
        ''' </summary>
        Private Sub ElaboraFile(ByVal DatiAreeOmog As ListDictionary, ByVal CreaCxfNew As Boolean)

            Dim tempNumEseg As Integer = 0
            Dim query As System.Collections.IEnumerable
            Dim tempCodComune As String

            Try

                query = RaggruppaPerCodice()

                If query Is Nothing Then
                    logger.Error("Errore nella suddivisione dei cxf per Comune (funzione ElaboraFile)")
                    Exit Sub
                End If

                C_gestoreForm.AggiornoNumComuniTotali(CalcolaNumComuni(query))

                ' Errors for one municipality are caught inside ElaboraComune, so the loop moves
                ' on and the executed counter still advances.
                For Each objComune In query

                    tempCodComune = objComune.cod

                    ElaboraComune(tempCodComune, objComune.fileGroup, DatiAreeOmog, CreaCxfNew)

                    tempNumEseg += 1
                    C_gestoreForm.AggiornoNumComuniEseguiti(tempNumEseg)

                Next


            Catch ex As Exception
                logger.Error("Errore elaborazione file cxf (funzione ElaboraFile): " + ex.Message + "; " + ex.StackTrace)
            Finally
                query = Nothing
                tempNumEseg = 0
            End Try


        End Sub

        ''' <summary>
        ''' Counts the groups by walking the sequence; returns 0 if enumeration throws.
        ''' </summary>
        Private Function CalcolaNumComuni(ByVal query As System.Collections.IEnumerable) As Integer

            Dim counter As Integer = 0

            Try
                If logger.IsInfoEnabled Then logger.Info("Calcolo numero comuni da elaborare; " + Now)

                For Each objComune In query
                    counter += 1
                Next

                Return counter

            Catch ex As Exception
                logger.Error("Errore calcolo numero comuni da elaborare (funzione CalcolaNumComuni): " + ex.Message + "; " + ex.StackTrace)
                Return 0
            End Try

        End Function

        Private Function RaggruppaPerCodice() As System.Collections.IEnumerable

            Dim GestCartFile As New utilities.Generazione_File_Cartelle
            Try
                If logger.IsInfoEnabled Then logger.Info("Raggruppamento cxf per codice; " + Now)

                ' Groups the files with extension "CXF" found under PathCXF by code; returns
                ' Nothing on error, which makes ElaboraFile stop.
                Return GestCartFile.RaggruppaFile(My.Settings.PathCXF, "CXF")

            Catch ex As Exception
                logger.Error("Errore Raggruppamento cxf per codice (funzione RaggruppaPerCodice): " + ex.Message + "; " + ex.StackTrace)
                Return Nothing
            Finally
                GestCartFile = Nothing

            End Try

        End Function

        ''' <summary>
        ''' Handles one municipality's files with the shared output paths; any exception is logged
        ''' here and not rethrown.
        ''' </summary>
        Private Sub ElaboraComune(ByVal codiceComune As String, ByVal ElencoCXF As System.Collections.IEnumerable, ByVal DatiAreeOmogenee As ListDictionary, ByVal CreaCxfNuovi As Boolean)

            Dim ElaboraComune As New ElaborazioneComune
            If logger.IsInfoEnabled Then logger.Info("Elaborazione comune " + codiceComune + "; " + Now)
            Try

                ElaboraComune.ElaboraSingoloComune(codiceComune, ElencoCXF, ConfigurazioniOut, DatiAreeOmogenee, CreaCxfNuovi)

            Catch ex As Exception
                logger.Error("Errore Elaborazione comune " + codiceComune + " (funzione ElaboraComune): " + ex.Message + "; " + ex.StackTrace)
            Finally
                ElaboraComune = Nothing
            End Try

        End Sub

    End Class

End Namespace
