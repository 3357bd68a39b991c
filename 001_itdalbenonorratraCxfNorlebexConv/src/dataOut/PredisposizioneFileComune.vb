' Prepares one municipality's output for one reference system: it opens the municipality log, sets
' the CSV report path, creates and opens GeoMedia Access warehouses from coordinate system files,
' loads the origin and sheet XML files used for Gauss-Boaga and UTM, and builds a metadata table
' for each warehouse. PredisposizioneFile runs this sequence and stores the results in
' o_datiPerAgg, which returnDat passes to the caller afterwards. Several helpers write to
' o_datiPerAgg.FileLOG, so the log must be opened before they run. CaricoXml and CaricoXmlFogliGB
' read the pathOrig and pathFogliGB fields, which are set just before those calls.
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.talsatorEnums
Imports System.Xml
Imports System.IO
Imports Intergraph.GeoMedia.PClient

Namespace dataOut
Public Class PredisposizioneFileComune

    ''' <summary>
    ''' Set by TrovaPathOrigini and read by CaricoXml; it keeps its value from the last non-Cassini
    ''' call.
    ''' </summary>
    Dim pathOrig As String
    Dim pathFogliGB As String
    ''' <summary>
    ''' Rebuilt on each PredisposizioneFile call; helpers use its FileLOG as their log file number.
    ''' </summary>
    Dim o_datiPerAgg As DatiPerComune

    ''' <summary>
    ''' Set-up file per comuni e geomedia
    ''' </summary>
    ''' <param name="codice">Codice comune</param>
    ''' <param name="pathOut">cartella di output del sistema di riferimento</param>
    ''' <param name="InfoIn">impostazioni di input</param>
    ''' <param name="SisRif">sistema riferimento</param>
    ''' <param name="Nomefile">nome file</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function PredisposizioneFile(ByVal codice As String, ByVal pathOut As String, ByVal InfoIn As InfoInput, _
                                         ByVal SisRif As TipoSistemaRiferimento, ByVal Nomefile As String, _
                                        DatiAreeOmogenee As Collections.Specialized.ListDictionary) As Boolean
        ' Any exception in the sequence gives False. If warehouse creation threw, MDb is Nothing
        ' and the metadata loop raises, which also ends in False.
        Try

            o_datiPerAgg = New DatiPerComune

            ' Without a file name the log can only be keyed by the code, so it goes under DATI
            ' instead of INFO.
            If Nomefile Is Nothing Then
                crea_Log_csv(pathOut & "\DATI\" & codice, True)
                PrintLine(o_datiPerAgg.FileLOG, "Attenzione1: non identificato il nome del Comune " & codice & " impossibile elaborare")
                Return False
            End If

            o_datiPerAgg.Censuario = InfoIn.censuario
            o_datiPerAgg.TutteTab = InfoIn.tuttetab

            ' Opened before CreaDatabaseGeomedia and RicavoPathCSF, which print their errors to
            ' this log.
            crea_Log_csv(pathOut & "\INFO\" & Nomefile, True)
            'crea file csv per report
            o_datiPerAgg.PathCsv = pathOut & "\INFO\" & Nomefile & ".csv"

            'Creo il file MDb mediante il quale, eventualmente, poi creo lo SHP, DXF
            o_datiPerAgg.MDb = CreaDatabaseGeomedia(Nomefile, pathOut, SisRif, DatiAreeOmogenee, codice)
            '_____________________END - creazione file mdb_______

            'Scrivo lo XML delle feature le cui informazioni vegnono poi scritte su CSV dopo averel etttr
            'ovviamente le origini non sono rilevante se non in caso di Gauss-Boaga o WGS84
            If SisRif <> TipoSistemaRiferimento.eCassini Then  'Cassini
                ' For Gauss-Boaga a path is always returned, falling back to the general file. For
                ' UTM it is Nothing when the municipality file is missing, which stops the run
                ' here.
                pathOrig = TrovaPathOrigini(codice, SisRif, o_datiPerAgg.FileLOG)
                If pathOrig Is Nothing And SisRif <> TipoSistemaRiferimento.eCassini Then
                    PrintLine(o_datiPerAgg.FileLOG, "Non trovata l'origine per " & codice)
                    Return False
                End If

                o_datiPerAgg.XmlOriginiComune = CaricoXml() 'apri file origini comune
                pathFogliGB = TrovaPathFogliGB(SisRif)
                ' A missing sheet file is only logged, and XmlFogliGB stays unset; the run
                ' continues.
                If pathFogliGB Is Nothing And SisRif <> TipoSistemaRiferimento.eCassini Then
                    PrintLine(o_datiPerAgg.FileLOG, "Non identificato file FogliGB.xml/FogliWG.xml")
                Else
                    o_datiPerAgg.XmlFogliGB = CaricoXmlFogliGB() 'apri file FogliGB
                End If

                'Creo cartella eventuali output in CXFnew
                If InfoIn.CreaCXFnew Then
                    ' The folder suffix follows the system: _CXF_GB or _CXF_WG under DATI.
                    If SisRif = TipoSistemaRiferimento.eGaussBoaga Then
                        o_datiPerAgg.PathDirCXFnew = CreaCartella(pathOut & "\DATI\" & Nomefile & "_CXF_GB")
                    ElseIf SisRif = TipoSistemaRiferimento.eWGS84 Then
                        o_datiPerAgg.PathDirCXFnew = CreaCartella(pathOut & "\DATI\" & Nomefile & "_CXF_WG")
                    End If
                End If

            End If

            o_datiPerAgg.ListMetadata = New Collections.Specialized.ListDictionary
            Dim hmeta As Collections.Hashtable
            ' One metadata table per warehouse, keyed by its mdb path, all built from the same
            ' Nomefile. A table that cannot be built is skipped rather than stored as Nothing.
            For Each db As InfoMDB In o_datiPerAgg.MDb
                hmeta = Me.PredisponeHashMetadata(Nomefile)
                If hmeta IsNot Nothing Then
                    o_datiPerAgg.ListMetadata.Add(db.PathMdb, hmeta)
                End If
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Opens the combined CSV, with .csv appended to pathFile, and writes its header through
    ''' GestioneFileReport. It returns the file number. On error the exception is logged and the
    ''' function ends without a Return, so the caller gets 0.
    ''' </summary>
    Function CreaCSVComplessivo(pathFile As String) As Integer
        Dim gestioneCsv As New GestioneFileReport
        Dim fileLog As Integer
        Try

            If logger.IsInfoEnabled = True Then logger.Info("Creazione Csv complessivo " & pathFile & "; " & Now())

            fileLog = gestioneCsv.apriCsv(pathFile & ".csv")
            gestioneCsv.preparoCsv(fileLog)

            Return fileLog
        Catch ex As Exception
            logger.Error("Errore creazione csv complessivo " & pathFile & "  (funzione CreaCSVComplessivo): " & ex.Message & "; " & ex.StackTrace)
        Finally
            gestioneCsv = Nothing
            fileLog = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Maps the system to its output folder. For any other enum value the variable stays unassigned
    ''' and Nothing is returned.
    ''' </summary>
    Private Function SelezionaCartellaOut(sistema As TipoSistemaRiferimento, paths As PathOut) As String
        Dim cartellaOUT As String
        Try
            If sistema = TipoSistemaRiferimento.eCassini Then
                cartellaOUT = paths.PathDirCS
            ElseIf sistema = TipoSistemaRiferimento.eGaussBoaga Then
                cartellaOUT = paths.PathDirGB
            ElseIf sistema = TipoSistemaRiferimento.eWGS84 Then
                cartellaOUT = paths.PathDirWG
            End If

            Return cartellaOUT
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function returnDat() As DatiPerComune
        Return Me.o_datiPerAgg
    End Function


    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="Nomefile"></param>
    ''' <param name="pathOut"></param>
    ''' <param name="sisRif"></param>
    ''' <param name="datiAreeOmogenee"></param>
    ''' <param name="codComune"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreaDatabaseGeomedia(Nomefile As String, pathOut As String, sisRif As TipoSistemaRiferimento, datiAreeOmogenee As Collections.Specialized.ListDictionary, codComune As String) As List(Of InfoMDB)

        ' Each warehouse created here is also opened, so the returned items carry a live GDatabase
        ' and its coordinate system. A warehouse that fails to be created is logged and left out,
        ' so the list can be empty. An exception returns Nothing instead.
        Dim creaGDB As New CreazioneGDatabase
        Dim listaInfoMDB As New List(Of InfoMDB)
        Dim itemmdb As InfoMDB
        Try

            If sisRif = TipoSistemaRiferimento.eCassini Then 'sistema di riferimento cassini
                ' Cassini municipalities listed in the homogeneous areas get one warehouse per
                ' area, each with its own CSF file. For example, Nomefile X with areas A1 and A2
                ' gives X_A1 and X_A2.
                If datiAreeOmogenee.Contains(codComune) = True Then
                    Dim aO As InfoAreaOmogeneaCS
                    For Each aO In datiAreeOmogenee.Item(codComune)
                        Dim pathMDb As String = creaGDB.creaGDB(Nomefile & "_" & aO.NomeArea, pathOut, RicavoPathCSF(TipoSistemaRiferimento.eCassini, aO.nomeCSF))
                        If pathMDb Is Nothing Then
                            PrintLine(o_datiPerAgg.FileLOG, "Errore: nella creazione del file mdb " & Nomefile)
                        Else
                            itemmdb = New InfoMDB
                            itemmdb.PathMdb = pathMDb
                            itemmdb.warehouse = apriGDB(pathMDb)
                            itemmdb.SistemaCoord = CaricaSistCoord(itemmdb.warehouse)
                            itemmdb.listaFeature = creaGDB.ReturnListaFeature()
                            listaInfoMDB.Add(itemmdb)
                        End If
                    Next
                Else

                    ' A Cassini municipality without areas uses a CSF file named after its code.
                    Dim pathMDb As String = creaGDB.creaGDB(Nomefile, pathOut, RicavoPathCSF(TipoSistemaRiferimento.eCassini, codComune))
                    If pathMDb Is Nothing Then
                        PrintLine(o_datiPerAgg.FileLOG, "Errore: nella creazione del file mdb " & Nomefile)
                    Else
                        itemmdb = New InfoMDB
                        itemmdb.PathMdb = pathMDb
                        itemmdb.warehouse = apriGDB(pathMDb)
                        itemmdb.SistemaCoord = CaricaSistCoord(itemmdb.warehouse)
                        itemmdb.listaFeature = creaGDB.ReturnListaFeature()
                        listaInfoMDB.Add(itemmdb)
                    End If
                End If
            Else 'UTM

                ' Gauss-Boaga and UTM use one fixed CSF file for all municipalities, so the code
                ' plays no part in the name.
                Dim pathMDb As String = creaGDB.creaGDB(Nomefile, pathOut, RicavoPathCSF(sisRif, codComune))
                If pathMDb Is Nothing Then
                    PrintLine(o_datiPerAgg.FileLOG, "Errore: nella creazione del file mdb " & Nomefile)
                Else
                    itemmdb = New InfoMDB
                    itemmdb.PathMdb = pathMDb
                    itemmdb.warehouse = apriGDB(pathMDb)
                    itemmdb.SistemaCoord = CaricaSistCoord(itemmdb.warehouse)
                    itemmdb.listaFeature = creaGDB.ReturnListaFeature()
                    listaInfoMDB.Add(itemmdb)
                End If
            End If

            Return listaInfoMDB

        Catch ex As Exception
            Return Nothing
        Finally
            creaGDB = Nothing
            listaInfoMDB = Nothing
            itemmdb = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the coordinate system file path in the program's CSF folder. For Cassini the name is
    ''' the given code plus .csf; for the other systems it is a fixed name. It returns Nothing, and
    ''' logs the path, when the file does not exist.
    ''' </summary>
    Private Function RicavoPathCSF(sistema As TipoSistemaRiferimento, codcsf As String) As String

        Dim pathCSF As String
        Try

            pathCSF = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Dalbeno\CxfNorlebexConverter\CSF\"

            If sistema = TipoSistemaRiferimento.eCassini Then
                pathCSF += codcsf & ".csf"
            ElseIf sistema = TipoSistemaRiferimento.eGaussBoaga Then
                pathCSF += "Gauss-Boaga.csf"
            ElseIf sistema = TipoSistemaRiferimento.eWGS84 Then
                pathCSF += "ETRS89-TM33n.csf"
            End If
            If System.IO.File.Exists(pathCSF) Then
                Return pathCSF
            Else
                PrintLine(o_datiPerAgg.FileLOG, "Non trovato il file " & pathCSF)
                Return Nothing

            End If

        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Only the .log file is opened here, and its number replaces FileLOG. Errors are swallowed,
    ''' leaving FileLOG as it was.
    ''' </summary>
    Private Sub crea_Log_csv(pathFile As String, Optional SoloLog As Boolean = False)
        Dim gestioneFile As New GestioneFileReport

        Try
            o_datiPerAgg.FileLOG = gestioneFile.aprifileLogComune(pathFile & ".log")

            Return

        Catch ex As Exception
        Finally
            gestioneFile = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Gauss-Boaga looks for OriginiGB\&lt;code&gt;.xml and otherwise returns OriginiCatastali.xml
    ''' without checking that it exists. UTM looks only for OriginiWG\&lt;code&gt;_W.xml. Cassini
    ''' matches neither branch and yields Nothing.
    ''' </summary>
    Private Function TrovaPathOrigini(codComune As String, sisRif As TipoSistemaRiferimento, log As Integer) As String

        Try

            Dim pathalldata As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            'Trovo path file XmlOriginiComune

            If sisRif = TipoSistemaRiferimento.eGaussBoaga Then
                Dim pathOrigini As String = pathalldata & "\Dalbeno\CxfNorlebexConverter\OriginiGB"
                If System.IO.File.Exists(pathOrigini & "\" & codComune & ".xml") Then
                    Return pathOrigini & "\" & codComune & ".xml"
                Else
                    PrintLine(log, "Per ricavare i parametri delle origini verrà utilizzato il file OriginiCatastali.xml perchè non è stato trovato il file relativo al Comune " & codComune)
                    logger.Error("Per ricavare i parametri delle origini verrà utilizzato il file OriginiCatastali.xml perchè non è stato trovato il file relativo al Comune " & codComune)
                    Return pathOrigini & "\" & "OriginiCatastali.xml"
                End If
            ElseIf sisRif = TipoSistemaRiferimento.eWGS84 Then
                Dim pathOrigini As String = pathalldata & "\Dalbeno\CxfNorlebexConverter\OriginiWG"
                If System.IO.File.Exists(pathOrigini & "\" & codComune & "_W.xml") Then
                    Return pathOrigini & "\" & codComune & "_W.xml"
                Else
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Any system other than Gauss-Boaga is treated as UTM and gets FogliWG.xml.
    ''' </summary>
    Private Function TrovaPathFogliGB(sistema As TipoSistemaRiferimento) As String

        Dim pathCompleto As String
        Try
            Dim pathalldata As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

            pathCompleto = pathalldata & "\Dalbeno\CxfNorlebexConverter"

            If sistema = TipoSistemaRiferimento.eGaussBoaga Then
                If System.IO.File.Exists(pathCompleto & "\" & "FogliGB.xml") Then
                    Return pathCompleto & "\" & "FogliGB.xml"
                Else
                    Return Nothing
                End If
            Else
                If System.IO.File.Exists(pathCompleto & "\" & "FogliWG.xml") Then
                    Return pathCompleto & "\" & "FogliWG.xml"
                Else
                    Return Nothing
                End If
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Function CaricoXml() As XmlDocument

        Dim XnodeOri As New XmlDocument

        Try
            ' With no resolver, external DTDs and entities referenced by the file are not fetched
            ' during Load.
            XnodeOri.XmlResolver = Nothing
            ' Depends on pathOrig being set by TrovaPathOrigini first. A load failure returns
            ' Nothing.
            XnodeOri.Load(pathOrig) 'carico file origini
            Return XnodeOri

        Catch ex As Exception
            Return Nothing
        Finally
            XnodeOri = Nothing
        End Try

    End Function

    Private Function CaricoXmlFogliGB() As XmlDocument

        Dim XnodeGB As New XmlDocument

        Try
            XnodeGB.XmlResolver = Nothing
            ' Depends on pathFogliGB from TrovaPathFogliGB; returns Nothing if loading fails.
            XnodeGB.Load(pathFogliGB) 'carico file FogliGb.xml
            Return XnodeGB

        Catch ex As Exception
            Return Nothing
        Finally
            XnodeGB = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the GCoordSystem table one row at a time and copies each row into arValFields. After
    ''' the loop the array holds the last row, and a CoordSystem COM object is loaded from it. The
    ''' return type is Object because none is declared.
    ''' </summary>
    Private Function CaricaSistCoord(warehouse As Intergraph.GeoMedia.PClient.GDatabase)

        Dim recsort As Intergraph.GeoMedia.PClient.GRecordset
        Dim ValField As Object
        Dim arValFields() As Object
        Dim NoEOF As Boolean
        Dim ValCoordSystemName As String

        Try

            recsort = warehouse.OpenRecordset("Select * from GCoordSystem")
            ReDim arValFields(recsort.GFields.Count - 1)
            Dim index As Integer
            While recsort.EOF = False
                ' GetRows(1) returns a two-dimensional array of fields by one row, so the first
                ' index chooses the field and the second is always 0.
                ValField = recsort.GetRows(1)  ' restituisce un array bidimensionale array(0 to marker, 0 to 0)
                For index = 0 To recsort.GFields.Count - 1
                    'legge l'array bidimensionale (valFields)
                    arValFields(index) = ValField(index, 0)
                Next index
                ValCoordSystemName = arValFields(0)
            End While

            ' If the table had no rows, the array still has one slot per field, all Nothing, and
            ' that array is what gets loaded.
            Dim SistemaCoord As Object = CreateObject("CoordSystem")
            SistemaCoord.LoadFromGCoordSystemTableRowFormat(arValFields)
            recsort.Close()
            Return SistemaCoord

        Catch ex As Exception
            ' The recordset is closed on both paths so the warehouse is not left with an open
            ' cursor.
            If recsort IsNot Nothing Then recsort.Close()
            Return Nothing
        Finally
            recsort = Nothing
            ValField = Nothing
            arValFields = Nothing
            NoEOF = Nothing
            ValCoordSystemName = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Late-bound creation of the GeoMedia Access warehouse. It is left open for later use through
    ''' InfoMDB, and Nothing is returned if creation or opening fails.
    ''' </summary>
    Function apriGDB(pathDbDef As String) As GDatabase

        Dim warehouse As Intergraph.GeoMedia.PClient.GDatabase

        Try
            warehouse = CreateObject("Access.GDatabase")
            warehouse.OpenDatabase(pathDbDef)
            Return warehouse

        Catch ex As Exception
            Return Nothing
        Finally
            warehouse = Nothing
        End Try

    End Function

    Private Function CreaCartella(path As String) As String
        Dim crea As New Generazione_File_Cartelle

        Try
            Return crea.CreaCartella(path)
        Catch ex As Exception
            Return Nothing
        Finally
            crea = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Points MetadataXML at CampiFeature.xml and Feature.xml in the program data folder and at the
    ''' municipality log, then returns its table for NomeDB. Nothing on error lets the caller skip
    ''' that warehouse.
    ''' </summary>
    Private Function PredisponeHashMetadata(NomeDB As String) As Collections.Hashtable
        Dim metadata As New Business.MetadataXML
        metadata.log = o_datiPerAgg.FileLOG
        Try
            Dim pathalldata As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim pathCompleto As String = pathalldata & "\Dalbeno\CxfNorlebexConverter"
            metadata.log = o_datiPerAgg.FileLOG
            metadata.pathXmlCampi = pathCompleto & "\CampiFeature.xml"
            metadata.pathXmlfeature = pathCompleto & "\Feature.xml"
            Return metadata.PredispongoHash(NomeDB)


        Catch ex As Exception
            Return Nothing
        Finally
            metadata = Nothing
        End Try
    End Function

End Class
End Namespace
