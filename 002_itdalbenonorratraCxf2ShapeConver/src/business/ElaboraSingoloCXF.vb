' Converts a single CXF file. ElaboraSingoloCXF chooses the shape data for the file's homogeneous
' area, gets a generation date through GestioneSUP and opens the CXF for input. For non-Cassini
' systems, when requested, it also creates an empty converted copy, then decides whether the file
' can be converted. LetturaConversioneScrittura passes both file numbers, the InfoCXF record and
' the area metadata to LetturaCXF, stores the updated metadata back and appends the report to the
' CSV files. The file numbers and the record are fields shared by these methods, so setDatiComune
' must run first and each call overwrites them; any failure yields Nothing.
Imports System.IO
Imports log4net
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.talsatorEnums
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities

Namespace business

    Public Class ElaboraSingoloCXF
        ''' <summary>
        ''' Municipality data set by setDatiComune: shape lists and metadata per area, XML lookups,
        ''' CSV paths and the report list; this class reads it and also writes into its metadata and
        ''' report list.
        ''' </summary>
        Dim datiInput As DatiPerComune
        ''' <summary>
        ''' File number of the text log that PrintLine writes to; it is also handed to every helper
        ''' object created here.
        ''' </summary>
        Public log As Integer

        ''' <summary>
        ''' VB file number of the open input CXF, or 0 when opening failed.
        ''' </summary>
        Private fileC As Integer
        ''' <summary>
        ''' VB file number of the converted copy, or 0 when none is created or its creation failed.
        ''' </summary>
        Private fileC_GB As Integer
        ''' <summary>
        ''' Record built for the current file; LetturaCXF receives it and returns the updated record
        ''' that replaces it.
        ''' </summary>
        Private DatiCXF As objects.InfoCXF

        Public Sub setDatiComune(ByVal datiAgg As DatiPerComune)
            datiInput = datiAgg
        End Sub
        Public Function GetDatiComune() As DatiPerComune
            Return datiInput
        End Function

        ''' <summary>
        ''' Returns the filled InfoCXF, or Nothing when the file cannot be opened, cannot be
        ''' converted, or any step throws; in every Nothing case the open file numbers are closed.
        ''' </summary>
        Function ElaboraSingoloCXF(ByVal pathcxf As String, ByVal CreaCXF_new As Boolean, ByVal sistema As talsatorEnums.TipoSistemaRiferimento, ByVal DatiAreeOmog As ListDictionary) As InfoCXF

            Try

                If logger.IsInfoEnabled Then logger.Info("Inizio elaborazione cxf " + pathcxf + "; " + Format(Now, "d MMM, yyyy"))

                DatiCXF = New objects.InfoCXF

                ' The file name is the text after the last directory separator. A non-Cassini
                ' system always gets area "U".
                Dim NomeArea As String = DeterminoAreaOmogeneaPerCxf(pathcxf.Substring(pathcxf.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1), sistema, DatiAreeOmog)

                ' The chosen area name, including the default "U", must be a key of ListeShape.
                DatiCXF.DatShape = datiInput.ListeShape.Item(NomeArea)

                DatiCXF.QuadroUnione = False
                DatiCXF.NomeFile = pathcxf.Substring(pathcxf.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)

                '********LETTURA FILE SUP************
                DatiCXF.dataGeneraz = LetturaSup(pathcxf)

                '***********APERTURA FILE************
                fileC = apriFile(pathcxf)
                ' apriFile reports failure as 0, so nothing is open yet and no converted copy has
                ' been created.
                If fileC = 0 Then Return Nothing

                '***********CREAZIONE FILE************
                If CreaCXF_new = True And sistema <> talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    ' The empty copy takes the input file name, trimmed, inside PathDirCXFnew;
                    ' Cassini files never get a copy.
                    fileC_GB = GeneraCXFGBvuoto(datiInput.PathDirCXFnew, pathcxf.Substring(pathcxf.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1).Trim)
                Else
                    fileC_GB = 0
                End If

                ' With conversion switched off, no origin is looked up and the file is marked as
                ' already converted, so it is only read and written.
                If Not My.Settings.EseguireConversione Then

                    DatiCXF.Origine = Nothing
                    DatiCXF.MappaGiàGB = True

                ElseIf sistema <> talsatorEnums.TipoSistemaRiferimento.eCassini Then

                    '*******ANALISI QU GIÀ GB**********
                    OriginePerConversione(pathcxf.Substring(pathcxf.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1), sistema)
                    ' Without a union sheet, an origin or an already converted map, the file
                    ' cannot be converted and is abandoned, its input and converted copy closed.
                    If DatiCXF.QuadroUnione = False And DatiCXF.Origine Is Nothing And Not DatiCXF.MappaGiàGB Then
                        ' Both files must be closed here, because returning skips the closing
                        ' steps further down.
                        FileClose(fileC)
                        If fileC_GB <> 0 Then FileClose(fileC_GB)
                        Return Nothing
                    End If

                End If
                '********LETTURA FILE************
                LetturaConversioneScrittura(CreaCXF_new, sistema, NomeArea)

                ' Reached only when LetturaConversioneScrittura did not throw; otherwise the
                ' handler below closes the files.
                FileClose(fileC)

                ' Same test that decided whether the copy was created, so the copy is closed only
                ' when one was attempted.
                If CreaCXF_new = True And sistema <> talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    FileClose(fileC_GB)
                End If

                If logger.IsInfoEnabled Then logger.Info("Fine elaborazione cxf " + pathcxf + "; " + Now)
                ' Pauses the thread for one second before handing back the result.
                System.Threading.Thread.Sleep(1000)
                Return DatiCXF

            Catch ex As Exception
                logger.Error("Errore elaborazione cxf " + pathcxf + " (funzione ElaboraSingoloCXF): " + ex.Message + "; " + ex.StackTrace)
                PrintLine(log, "Errore: elaborazione cxf " + pathcxf + "; " + ex.Message)
                ' Fields are checked for 0 so only numbers actually opened are closed.
                If fileC <> 0 Then FileClose(fileC)
                If fileC_GB <> 0 Then FileClose(fileC_GB)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Sets QuadroUnione, MappaGiàGB and Origine on DatiCXF. Errors are logged and swallowed,
        ''' so the caller judges the outcome only from those fields.
        ''' </summary>
        Private Sub OriginePerConversione(ByVal NomeFileCXF As String, ByVal sistRif As TipoSistemaRiferimento)

            Dim Ident As String

            Dim oConv As New utilities.Conversione
            oConv.filelog = log
            If logger.IsInfoEnabled Then logger.Info("Ricerca Origine per  " + NomeFileCXF + "; " + Now)

            Try

                'Calcolo identificativo Comune:
                Ident = NomeFileCXF.Replace(".CXF", "").Trim
                ' Only the exact ".CXF" and ".cxf" spellings are stripped. For example,
                ' "A123QU.CXF" becomes "A123QU".
                Ident = Ident.Replace(".cxf", "").Trim

                ' A name ending in "QU" is a union sheet, for example "A123QU"; a name shorter
                ' than two characters throws here and is caught below.
                If Ident.Substring(Ident.Length - 2) = "QU" Then
                    DatiCXF.QuadroUnione = True
                    DatiCXF.Origine = Nothing
                Else
                    DatiCXF.QuadroUnione = False

                    ' The already-converted check comes first; the origin is searched only for
                    ' maps not yet listed in XmlFogliGB.
                    DatiCXF.MappaGiàGB = oConv.ControllaMappaGB(Ident, datiInput.XmlFogliGB)
                    If DatiCXF.MappaGiàGB = False Then
                        DatiCXF.Origine = oConv.RecuperaParametriOrigini(Ident, datiInput.XmlOriginiComune, sistRif)
                        If DatiCXF.Origine Is Nothing Then
                            logger.Warn("Non è stata tovata l'Origine per la conversione " + Ident + " (funzione OriginePerConversione) ")
                            PrintLine(log, "Attenzione1: " + Ident + " non è stata tovata l'Origine per la conversione")
                        End If

                    End If

                End If

            Catch ex As Exception
                logger.Error("Errore ricerca origine per conversione: " + NomeFileCXF + " (funzione OriginePerConversione): " + ex.Message + "; " + ex.StackTrace)
                PrintLine(log, "Errore: ricerca origine per conversione: " + NomeFileCXF + "; " + ex.Message)
                Exit Sub
            Finally
                oConv = Nothing
            End Try


        End Sub

        ''' <summary>
        ''' Returns the generation date string from GestioneSUP, or Nothing on error; the failure is
        ''' only logged, so processing goes on without a date.
        ''' </summary>
        Private Function LetturaSup(ByVal pathcxf As String) As String

            Dim LetSu As New GestioneSUP
            LetSu.fileLogComune = log
            Try

                If logger.IsInfoEnabled Then logger.Info("Lettura file SUP: " + pathcxf + "; " + Now)

                ' This replaces the log number assigned just before the Try with the
                ' municipality's own log file.
                LetSu.fileLogComune = datiInput.FileLOG

                Return LetSu.AnalisiSup(pathcxf)

            Catch ex As Exception
                logger.Error("Errore lettura file SUP: " + pathcxf + " (funzione LetturaSup): " + ex.Message + "; " + ex.StackTrace)
                Return Nothing
            Finally
                LetSu = Nothing

            End Try

        End Function

        Private Function apriFile(ByVal path As String) As Integer
            ' FreeFile hands out numbers starting at 1, so 0 can serve as the failure value.
            Dim numFile As Integer = FreeFile()
            Try

                If logger.IsInfoEnabled Then logger.Info("Apertura file: " + path + "; " + Now)
                FileOpen(numFile, path, OpenMode.Input)
                Return numFile

            Catch ex As Exception
                logger.Error("Errore apertura: " + path + " (funzione apriFile): " + ex.Message + "; " + ex.StackTrace)
                PrintLine(log, "Errore: apertura file: " + path)
                Return 0

            Finally
                ' Return evaluates numFile before Finally runs, so clearing it here does not
                ' change the value returned.
                numFile = 0
            End Try

        End Function

        ''' <summary>
        ''' Returns the file number of the new empty converted file from CreazioneCXFconvertito, or
        ''' 0 if creation throws.
        ''' </summary>
        Private Function GeneraCXFGBvuoto(ByVal pathDir As String, ByVal nomefile As String) As Integer

            Dim CreazioneCxfGB As New CreazioneCXFconvertito
            CreazioneCxfGB.log = log

            Try
                Return CreazioneCxfGB.CreoCXFVuoto(pathDir, nomefile)

            Catch ex As Exception
                logger.Error("Errore generazione cxf vuoto: " + nomefile + " (funzione GeneraCXFGBvuoto): " + ex.Message + "; " + ex.StackTrace)
                Return 0
            Finally
                CreazioneCxfGB = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Reads the open CXF through LetturaCXF, which also writes the converted copy when
        ''' CreaCXF_GB is set. On success it stores the results and writes the report; on failure it
        ''' logs and rethrows so ElaboraSingoloCXF returns Nothing.
        ''' </summary>
        Private Sub LetturaConversioneScrittura(ByVal CreaCXF_GB As Boolean, ByVal sistRif As talsatorEnums.TipoSistemaRiferimento, ByVal NomeArea As String)

            Dim Lettura As LetturaCXF
            Dim repocsv As String
            Try
                Lettura = New LetturaCXF(fileC_GB, fileC, DatiCXF.NomeFile, sistRif)
                Lettura.filelogcomune = log
                Lettura.SetDatiCXF(DatiCXF)

                ' The area's metadata goes in and is written back after a successful read, so
                ' later files of the same area build on it.
                Lettura.SetHash(datiInput.ListMetadata.Item(NomeArea))
                Lettura.CreaCXFGB = CreaCXF_GB
                Lettura.General = datiInput

                Lettura.filelogcomune = log
                If Lettura.LeggiCXF Then

                    DatiCXF = Lettura.getDatiCXF()

                    datiInput.ListMetadata.Item(NomeArea) = Lettura.getHash()

                    repocsv = Lettura.returnReport
                    ' Runs even when the report is Nothing, which still creates the municipality
                    ' CSV with its header.
                    ScriviCSV(datiInput.PathCsv, repocsv)
                    If repocsv IsNot Nothing Then
                        ScriviCSV(datiInput.pathcsvCompless, repocsv)
                        datiInput.ListaReportCsv.Add(DatiCXF.NomeFile, repocsv + DatiCXF.dataGeneraz)
                    End If

                Else
                    ' A False from LeggiCXF is turned into an exception so it takes the same
                    ' log-and-rethrow path as other errors.
                    Throw New Exception("lettura del cxf non riuscita")
                End If


            Catch ex As Exception
                logger.Error("Errore lettura e scrittura del cxf " + DatiCXF.NomeFile + " (funzione LetturaConversioneScrittura): " + ex.Message + "; " + ex.StackTrace)
                PrintLine(log, "Errore: lettura e scrittura del cxf " + DatiCXF.NomeFile + "; " + ex.Message)
                Throw
            Finally
                Lettura = Nothing
                repocsv = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Appends riga to the CSV report at path. A new file first gets the header of
        ''' GestioneFileReport.preparoCsv; a Nothing riga adds no line. The row goes under the header
        ''' from its NOME_FILE field on (after the keys map name and municipality code), followed by
        ''' the survey date, DATA_GENERAZIONE.
        ''' </summary>
        Private Sub ScriviCSV(ByVal path As String, ByVal riga As String)
            ' Checked before opening, because opening in Append mode creates a missing file.
            Dim nuovo As Boolean = Not File.Exists(path)
            Dim fileCsv As Integer = FreeFile()
            FileOpen(fileCsv, path, OpenMode.Append)
            Try
                If nuovo Then
                    Dim report As New GestioneFileReport
                    report.preparoCsv(fileCsv)
                End If
                ' Split with a limit of 3 keeps everything after the second comma in one piece.
                ' For example, "F12,A123,x.CXF,5" yields "x.CXF,5", and then the generation date
                ' is appended.
                If riga IsNot Nothing Then PrintLine(fileCsv, riga.Split(New Char() {","c}, 3)(2) & DatiCXF.dataGeneraz)
            Finally
                FileClose(fileCsv)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the homogeneous area name for a file, "U" when the system is not Cassini or no
        ''' area data applies, or Nothing on error.
        ''' </summary>
        Private Function DeterminoAreaOmogeneaPerCxf(ByVal nomeCxf As String, ByVal SistRif As TipoSistemaRiferimento, ByVal DatiAreeOmogenee As ListDictionary) As String

            ' The first four characters of the file name are the key into the area data; a shorter
            ' name throws here, outside the Try, so the error reaches ElaboraSingoloCXF.
            Dim chiave As String = nomeCxf.Substring(0, 4)

            If logger.IsInfoEnabled Then logger.Info("Determinazione file mdb per : " + nomeCxf + "; " + Now)

            Try
                If SistRif = TipoSistemaRiferimento.eCassini Then

                    If DatiAreeOmogenee Is Nothing Then
                        If logger.IsInfoEnabled Then logger.Info("Dati aree omogenee nulli. " + Now)
                        Return "U"

                    End If

                    If DatiAreeOmogenee.Contains(chiave) Then
                        For Each infoAreaOmogenea As InfoAreaOmogeneaCS In DatiAreeOmogenee(chiave)
                            ' First pass looks for an area whose file list names this file; only
                            ' an upper-case ".CXF" suffix is removed before the lookup.
                            If infoAreaOmogenea.ListaCXF IsNot Nothing AndAlso infoAreaOmogenea.ListaCXF.Contains(nomeCxf.Replace(".CXF", "")) Then
                                Return infoAreaOmogenea.NomeArea
                            End If
                        Next

                        'Se non ho trovato un area omogeneo associato al cxf specifico:
                        'Cerco il cxf di qualsiasi area omogenea in cui c'è lo stesso comune
                        'senza considerare l'elenco dei cxf

                        For Each infoAreaOmogenea As InfoAreaOmogeneaCS In DatiAreeOmogenee(chiave)
                            ' Second pass takes the first area with no file list or an empty one.
                            ' For example, for "A123_02.CXF", areas X ["A123_01"] and Y [] give Y.
                            ' If neither pass returns, the function returns Nothing.
                            If infoAreaOmogenea.ListaCXF Is Nothing Then
                                Return infoAreaOmogenea.NomeArea
                            Else
                                If infoAreaOmogenea.ListaCXF.Count = 0 Then
                                    Return infoAreaOmogenea.NomeArea
                                End If
                            End If
                        Next

                    Else
                        Return "U"
                    End If

                Else
                    Return "U"
                End If


            Catch ex As Exception
                logger.Error("Errore Determinazione cartella shape per : " + nomeCxf + " (funzione DeterminoAreaOmogeneaPerCxf): " + ex.Message + "; " + ex.StackTrace)
                PrintLine(log, "Errore: Determinazione cartella shape per : " + nomeCxf + "; " + ex.Message)
                Return Nothing

            Finally

            End Try
        End Function

    End Class

End Namespace
