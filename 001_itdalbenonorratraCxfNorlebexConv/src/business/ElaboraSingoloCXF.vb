' Processes one CXF file for a municipality. It picks the Access database (InfoMDB) whose feature
' tables receive the data and reads the generation date from the SUP file. It then opens the CXF
' by VB file number and, when requested outside the Cassini system, also opens an empty GB copy to
' write into. Unless the conversion setting is off or the system is Cassini, it looks up the
' conversion origin and returns Nothing for a map that has none and is neither a quadro unione nor
' already GB. LetturaCXF does the reading, conversion and writing between ApriTab and ChiudiTab,
' and the per-file and overall CSV reports are appended afterwards. setDatiComune must run first,
' since most steps read datiInput, and the file-number fields carry state between the helper
' methods of one call.
Imports System.IO
Imports it.dalbeno.NORLEBEX.norratra.library.Scrittura
Imports log4net
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects

Namespace business
    Partial Public Class ElaboraSingoloCXF
        ''' <summary>
        ''' Per-municipality settings and shared outputs: database list, XML paths, CSV paths,
        ''' metadata hashes and report list. It is set through setDatiComune and used by
        ''' ElaboraSingoloCXF and its helpers without a check for Nothing.
        ''' </summary>
        Dim datiInput As DatiPerComune
        ''' <summary>
        ''' VB file number of the municipality log; PrintLine writes to it and it is handed to the
        ''' helper objects.
        ''' </summary>
        Public log As Integer
        Public csvComplessivo As Integer

        ''' <summary>
        ''' VB file numbers of the input CXF and of the GB output copy. 0 means not open, which is
        ''' what apriFile and GeneraCXFGBvuoto return on failure and what the error handler tests
        ''' before closing.
        ''' </summary>
        Private fileC As Integer
        Private fileC_GB As Integer
        ''' <summary>
        ''' Result for the current file, recreated at the start of each ElaboraSingoloCXF call and
        ''' replaced by the reader's copy after a successful read.
        ''' </summary>
        Private DatiCXF As InfoCXF

        Public Sub setDatiComune(ByVal datiAgg As DatiPerComune)
            datiInput = datiAgg
        End Sub

        Public Function GetDatiComune() As DatiPerComune
            Return datiInput
        End Function

        ''' <summary>
        ''' Returns the filled InfoCXF on success and the partly filled InfoCXF when the input
        ''' cannot be opened. It returns Nothing when the map has no origin or any step throws, so
        ''' callers must tell these cases apart.
        ''' </summary>
        Public Function ElaboraSingoloCXF(ByVal pathcxf As String, ByVal CreaCXF_new As Boolean, ByVal sistema As talsatorEnums.TipoSistemaRiferimento, ByVal DatiAreeOmog As ListDictionary) As InfoCXF
            Try

                If logger.IsInfoEnabled() Then logger.Info("Inizio elaborazione cxf " + pathcxf + "; " + Format(Now, "d MMM, yyyy"))

                DatiCXF = New InfoCXF

                ' The name is the text after the last directory separator: "C:\in\X.CXF" gives
                ' "X.CXF".
                DatiCXF.MdbCXF = DeterminoQualeMdbPerCxf(pathcxf.Substring(pathcxf.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1), sistema, DatiAreeOmog)

                DatiCXF.QuadroUnione = False
                DatiCXF.NomeFile = pathcxf.Substring(pathcxf.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1) ' il nome del cxf

                DatiCXF.dataGeneraz = LetturaSup(pathcxf)

                ' apre il file
                fileC = apriFile(pathcxf)
                If fileC = 0 Then
                    logger.Error("Il cxf " + pathcxf + " non verrà elaborato ")
                    PrintLine(log, "Il cxf " + pathcxf + " non verrà elaborato ")
                    Return DatiCXF
                End If

                ' Cassini maps never get a GB copy, so fileC_GB stays 0 and the reader receives 0
                ' as its output number.
                If CreaCXF_new And Not (sistema = talsatorEnums.TipoSistemaRiferimento.eCassini) Then ' crea il cxf vuoto
                    fileC_GB = GeneraCXFGBvuoto(datiInput.PathDirCXFnew, pathcxf.Substring(pathcxf.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1).Trim)
                Else
                    fileC_GB = 0
                End If

                ' With conversion off, every map is treated as already GB with no origin, so the
                ' origin check below never returns Nothing.
                If Not My.Settings.EseguireConversione Then
                    DatiCXF.Origine = Nothing
                    DatiCXF.MappaGiàGB = True
                Else
                    If Not (sistema = talsatorEnums.TipoSistemaRiferimento.eCassini) Then
                        OriginePerConversione(pathcxf.Substring(pathcxf.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1), sistema) ' per SDO solo le magie di GB vengono convertite
                        ' A missing origin skips the file only if it is neither a quadro unione
                        ' nor already GB. Both handles are closed here, as in the Catch below,
                        ' because the Finally block only resets the numbers.
                        If Not DatiCXF.QuadroUnione And DatiCXF.Origine Is Nothing And Not DatiCXF.MappaGiàGB Then
                            FileClose(fileC)
                            If fileC_GB <> 0 Then FileClose(fileC_GB)
                            Return Nothing
                        End If
                    End If
                End If


                ' The tables must be open before the reader writes features into their recordsets,
                ' and they are closed only after both files.
                ApriTab(DatiCXF.MdbCXF)
                LetturaConversioneScrittura(CreaCXF_new, sistema) ' legge il file di input
                FileClose(fileC)
                If CreaCXF_new And Not (sistema = talsatorEnums.TipoSistemaRiferimento.eCassini) Then
                    FileClose(fileC_GB)
                End If
                ChiudiTab(DatiCXF.MdbCXF)
                If logger.IsInfoEnabled() Then logger.Info("Fine elaborazione cxf " + pathcxf + "; " + Now)
                Return DatiCXF

            Catch ex As Exception

                logger.Error("Errore elaborazione cxf " + pathcxf + " (funzione ElaboraSingoloCXF): " + ex.Message + "; " + ex.StackTrace)
                PrintLine(log, "Errore: elaborazione cxf " + pathcxf + "; " + ex.Message)
                ' The Finally block zeroes both numbers at the end of every call, so these checks
                ' see only handles opened during this call.
                If fileC <> 0 Then FileClose(fileC)
                If fileC_GB <> 0 Then FileClose(fileC_GB)
                If DatiCXF.MdbCXF IsNot Nothing Then ChiudiTab(DatiCXF.MdbCXF)
                Return Nothing

            Finally

                ' Nothing assigned to an Integer is 0, so both fields end every call as not open,
                ' whether it succeeded or failed.
                fileC = Nothing
                fileC_GB = Nothing

            End Try
        End Function

        ''' <summary>
        ''' Opens one recordset per key of listaFeature and stores it on that feature. An error is
        ''' logged and not raised, so the tables after the failing one stay unopened while
        ''' processing goes on.
        ''' </summary>
        Private Sub ApriTab(ByVal DataB As InfoMDB)
            Try
                If logger.IsInfoEnabled() Then logger.Info("Apertura delle tabelle " + DataB.PathMdb + "; " + Now)
                For Each nomeTab As String In DataB.listaFeature.Keys
                    DataB.listaFeature.Item(nomeTab).recset = DataB.warehouse.OpenRecordset(nomeTab)
                    If logger.IsInfoEnabled() Then logger.Info("Aperta tabella " + nomeTab + "; " + Now)
                Next
            Catch ex As Exception
                logger.Error("Errore apertura delle tabelle " + DataB.PathMdb + " (funzione ApriTab): " + ex.Message + "; " + ex.StackTrace)
                PrintLine(log, "Errore: nell'apertura delle tabelle " + DataB.PathMdb + "; " + ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Closes and clears each recordset in key order; the first failure ends the loop and is
        ''' only logged.
        ''' </summary>
        Private Sub ChiudiTab(ByVal DataB As InfoMDB)
            Try
                For Each nomeTab As String In DataB.listaFeature.Keys
                    DataB.listaFeature.Item(nomeTab).recset.Close()
                    DataB.listaFeature.Item(nomeTab).recset = Nothing
                    If logger.IsInfoEnabled() Then logger.Info("Chiusa tabella " + nomeTab + "; " + Now)
                Next
            Catch ex As Exception
                logger.Error("Errore chiusura delle tabelle " + DataB.PathMdb + " (funzione ChiudiTab): " + ex.Message + "; " + ex.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' Sets QuadroUnione, MappaGiàGB and Origine on DatiCXF, which ElaboraSingoloCXF reads
        ''' right after this call to decide whether to go on.
        ''' </summary>
        Private Sub OriginePerConversione(ByVal NomeFileCXF As String, ByVal sistRif As talsatorEnums.TipoSistemaRiferimento)
            Dim NomeFile As String
            Dim oConv As New Conversione

            oConv.filelog = log

            If logger.IsInfoEnabled() Then logger.Info("Ricerca Origine per  " + NomeFileCXF + "; " + Now)
            Try
                ' Both upper and lower case extensions are removed: "A123QU.cxf" becomes "A123QU",
                ' whose last two characters "QU" mark a quadro unione that needs no origin.
                NomeFile = NomeFileCXF.Replace(".CXF", "").Trim
                NomeFile = NomeFile.Replace(".cxf", "").Trim
                If NomeFile.Substring(NomeFile.Length - 2) = "QU" Then
                    DatiCXF.QuadroUnione = True
                    DatiCXF.Origine = Nothing
                    Exit Sub
                End If

                DatiCXF.QuadroUnione = False

                ' Only maps that ControllaMappaGB does not report as GB, checked against
                ' XmlFogliGB, look up an origin.
                DatiCXF.MappaGiàGB = oConv.ControllaMappaGB(NomeFile, datiInput.XmlFogliGB) ' verifica se la mappa è GB

                If Not DatiCXF.MappaGiàGB Then
                    DatiCXF.Origine = oConv.RecuperaParametriOrigini(NomeFile, datiInput.XmlOriginiComune, sistRif) ' acquisisce i parametri dell'origine per la conversione

                    ' A missing origin is only reported here; the caller decides what to do with
                    ' the file.
                    If DatiCXF.Origine Is Nothing Then
                        logger.Warn("Non è stata tovata l'Origine per la conversione " + NomeFile + " (funzione OriginePerConversione) ")
                        PrintLine(log, "Attenzione1: " + NomeFile + " non è stata tovata l'Origine per la conversione")
                    End If
                End If


            Catch oExc As Exception
                ' An exception, such as a name shorter than two characters reaching the Substring,
                ' is logged and leaves DatiCXF's fields as they were set up to that point.
                logger.Error("Errore ricerca origine per conversione: " + NomeFileCXF + " (funzione OriginePerConversione): " + oExc.Message + "; " + oExc.StackTrace)
                PrintLine(log, "Errore: ricerca origine per conversione: " + NomeFileCXF + "; " + oExc.Message)
            Finally
                oConv = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Returns the generation date from AnalisiSup, or Nothing on error; the value is appended
        ''' to each CSV row and report entry for this file.
        ''' </summary>
        Private Function LetturaSup(ByVal pathcxf As String) As String
            Dim sup As New GestioneSUP
            sup.fileLogComune = log
            Try
                If logger.IsInfoEnabled() Then logger.Info("Lettura file SUP: " + pathcxf + "; " + Now)
                ' This overwrites the log number set above, so the helper logs to
                ' datiInput.FileLOG.
                sup.fileLogComune = datiInput.FileLOG

                Return sup.AnalisiSup(pathcxf)
            Catch oExc As Exception
                logger.Error("Errore lettura file SUP: " + pathcxf + " (funzione LetturaSup): " + oExc.Message + "; " + oExc.StackTrace)
                Return Nothing
            Finally
                sup = Nothing
            End Try
        End Function

        Private Function apriFile(ByVal path As String) As Integer
            '
            ' apertura del file sorgente
            '
            Dim numFile As Integer

            ' FreeFile gives the next unused file number, which FileOpen below then claims.
            numFile = FreeFile()

            Try
                If logger.IsInfoEnabled() Then logger.Info("Apertura file: " + path + "; " + Now)
                FileOpen(numFile, path, OpenMode.Input)
                Return numFile
            Catch ex As Exception
                logger.Error("Errore apertura: " + path + " (funzione apriFile): " + ex.Message + "; " + ex.StackTrace)
                PrintLine(log, "Errore: apertura file: " + path)
                ' Nothing converts to 0 for an Integer, the value the caller treats as failure.
                ' Zeroing numFile in Finally does not change a return value that has already been
                ' evaluated.
                Return Nothing
            Finally
                numFile = Nothing
            End Try
        End Function

        Private Function GeneraCXFGBvuoto(ByVal pathDir As String, ByVal nomefile As String) As Integer
            Dim newCXF As New CreazioneCXFconvertito
            newCXF.log = log

            Try
                ' Returns the file number of the created empty file; the Catch returns 0.
                Return newCXF.CreoCXFVuoto(pathDir, nomefile)

            Catch ex As Exception
                logger.Error("Errore generazione cxf vuoto: " + nomefile + " (funzione GeneraCXFGBvuoto): " + ex.Message + "; " + ex.StackTrace)
                Return Nothing
            Finally
                newCXF = Nothing
            End Try
        End Function

        Private Sub LetturaConversioneScrittura(ByVal CreaCXF_GB As Boolean, ByVal sistRif As talsatorEnums.TipoSistemaRiferimento)
            '
            ' lettura del file cxf e conversione e scrittura delle feature
            '
            Dim leggifile As LetturaCXF
            Dim repocsv As String

            Try
                ' The reader gets the output number first and the input number second.
                leggifile = New LetturaCXF(fileC_GB, fileC, DatiCXF.NomeFile, sistRif)

                leggifile.filelogcomune = log

                leggifile.SetDatiCXF(DatiCXF)
                ' The metadata hash for the chosen database is keyed by its PathMdb. After a good
                ' read the updated hash is stored back under the same key, so the next CXF using
                ' the same database continues from it.
                leggifile.SetHash(datiInput.ListMetadata.Item(DatiCXF.MdbCXF.PathMdb))
                leggifile.CreaCXFGB = CreaCXF_GB
                leggifile.General = datiInput
                leggifile.filelogcomune = log

                If leggifile.LeggiCXF() Then

                    DatiCXF = leggifile.getDatiCXF()

                    datiInput.ListMetadata.Item(DatiCXF.MdbCXF.PathMdb) = leggifile.getHash()

                    repocsv = leggifile.returnReport()

                    ' Called even when the report is Nothing, so the per-municipality CSV still
                    ' gets its header.
                    ScriviCSV(datiInput.PathCsv, repocsv) ' file csv per ogni file cxf

                    If repocsv IsNot Nothing Then
                        ScriviCSV(datiInput.pathcsvCompless, repocsv) ' unico file csv per tutti i cxf

                        ' Unlike the CSV rows, this entry keeps the whole report line, with the
                        ' date appended.
                        datiInput.ListaReportCsv.Add(DatiCXF.NomeFile, repocsv + DatiCXF.dataGeneraz)
                    End If
                Else
                    ' This throw and the rethrow below make the caller's Catch close the files and
                    ' tables and return Nothing.
                    Throw New Exception("lettura del cxf non riuscita")
                End If

            Catch ex As Exception
                logger.Error("Errore lettura e scrittura del cxf " + DatiCXF.NomeFile + " (funzione LetturaConversioneScrittura): " + ex.Message + "; " + ex.StackTrace)
                PrintLine(log, "Errore: lettura e scrittura del cxf " + DatiCXF.NomeFile + "; " + ex.Message)
                Throw
            Finally
                leggifile = Nothing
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
            ' Existence must be checked before FileOpen, because opening in Append mode creates
            ' the file.
            Dim nuovo As Boolean = Not File.Exists(path)
            Dim fileCsv As Integer = FreeFile()
            FileOpen(fileCsv, path, OpenMode.Append)
            Try
                If nuovo Then
                    Dim report As New GestioneFileReport
                    report.preparoCsv(fileCsv)
                End If
                ' Split with a limit of 3 keeps later commas in the third part, so "A,B,X.CXF,5,7"
                ' gives "X.CXF,5,7". A line with fewer than two commas throws here, and Finally
                ' still closes the file.
                If riga IsNot Nothing Then PrintLine(fileCsv, riga.Split(New Char() {","c}, 3)(2) & DatiCXF.dataGeneraz)
            Finally
                FileClose(fileCsv)
            End Try
        End Sub

        Private Function DeterminoQualeMdbPerCxf(ByVal nomeCxf As String, ByVal SistRif As talsatorEnums.TipoSistemaRiferimento, ByVal DatiAreeOmogenee As ListDictionary) As InfoMDB
            Dim cod As String

            ' The first four characters form the key into DatiAreeOmogenee. A shorter name throws
            ' here, before the Try, so the exception reaches the caller's handler.
            cod = nomeCxf.Substring(0, 4)

            If logger.IsInfoEnabled() Then logger.Info("Determinazione file mdb per : " + nomeCxf + "; " + Now)
            Try
                ' Only Cassini maps choose among several databases; every other system, missing
                ' area data or an unknown code gets MDb(0).
                If SistRif = talsatorEnums.TipoSistemaRiferimento.eCassini Then

                    If DatiAreeOmogenee Is Nothing Then
                        If logger.IsInfoEnabled() Then logger.Info("Dati aree omogenee nulli. Scelto " + datiInput.MDb(0).PathMdb + "; " + Now)
                        Return datiInput.MDb(0)
                    End If

                    If DatiAreeOmogenee.Contains(cod) Then
                        ' First pass: areas that list their CXF names explicitly. A match compares
                        ' against the name with ".CXF" removed, and only the upper case extension
                        ' is removed here.
                        For Each infoAreaOmogenea As InfoAreaOmogeneaCS In DatiAreeOmogenee(cod)
                            If Not infoAreaOmogenea.ListaCXF Is Nothing Then
                                For Each nome As String In infoAreaOmogenea.ListaCXF
                                    If nome = nomeCxf.Replace(".CXF", "") Then
                                        For Each mdb As InfoMDB In datiInput.MDb
                                            ' The chosen database is the one whose path contains
                                            ' "_" plus the area name plus ".mdb": area "NORD"
                                            ' matches "A123_NORD.mdb". InStr's position is nonzero
                                            ' when the text is found.
                                            If InStr(mdb.PathMdb, "_" + infoAreaOmogenea.NomeArea + ".mdb") Then
                                                If logger.IsInfoEnabled() Then logger.Info("Scelto " + mdb.PathMdb + "; " + Now)
                                                Return mdb
                                            End If
                                        Next mdb
                                    End If
                                Next nome
                            End If
                        Next infoAreaOmogenea

                        ' Second pass: areas with no list serve every CXF of that code not matched
                        ' above. If none matches here either, the function ends and returns
                        ' Nothing.
                        For Each infoAreaOmogenea As InfoAreaOmogeneaCS In DatiAreeOmogenee(cod)
                            If infoAreaOmogenea.ListaCXF Is Nothing Then
                                For Each mdb As InfoMDB In datiInput.MDb
                                    If InStr(mdb.PathMdb, "_" + infoAreaOmogenea.NomeArea + ".mdb") Then
                                        If logger.IsInfoEnabled() Then logger.Info("Scelto " + mdb.PathMdb + "; " + Now)
                                        Return mdb
                                    End If
                                Next
                            End If
                        Next infoAreaOmogenea
                    Else
                        If logger.IsInfoEnabled() Then logger.Info("Scelto " + datiInput.MDb(0).PathMdb + "; " + Now)
                        Return datiInput.MDb(0)
                    End If
                Else
                    If logger.IsInfoEnabled() Then logger.Info("Scelto " + datiInput.MDb(0).PathMdb + "; " + Now)
                    Return datiInput.MDb(0)
                End If

            Catch ex As Exception
                logger.Error("Errore Determinazione file mdb per : " + nomeCxf + " (funzione DeterminoQualeMdbPerCxf): " + ex.Message + "; " + ex.StackTrace)
                Return Nothing
            Finally
            End Try
        End Function
    End Class
End Namespace
