Imports System.Xml
Imports it.dalbeno.norratra.Cxf2ShapeConverter

''' <summary>The conversion run over the samples, read back from the files it writes.</summary>
Public Class ConversioneTests
    Implements IClassFixture(Of Esecuzione)

    Private Const A001 As String = "Alto_Monte_A001"
    Private Const B002 As String = "Borgo_Piano_Ebenfeld_B002"
    Private ReadOnly run As Esecuzione

    ''' <summary>
    ''' xUnit hands every test in this class the same Esecuzione, so the whole conversion runs once
    ''' and the tests only read its output.
    ''' </summary>
    Public Sub New(esecuzione As Esecuzione)
        run = esecuzione
    End Sub

    ''' <summary>
    ''' Coordinates are compared to 3 decimal places.
    ''' </summary>
    Private Shared Sub PuntoUguale(x As Double, y As Double, punto As Double())
        Assert.Equal(x, punto(0), 3)
        Assert.Equal(y, punto(1), 3)
    End Sub

    <Fact>
    Public Sub CassiniScriveGliElementiConLeCoordinateDiOrigine()
        ' The path has no extension; Shapefile adds .shp and .dbf itself.
        Dim particelle As New Shapefile(run.Dati("CS", A001 & "_SHAPE_1", "GC_PARTICELLA"))
        Assert.Equal({"101", "102", "103"}, particelle.Righe.Select(Function(r) r("NUMERO")))
        Assert.Equal("43200.00", particelle.Righe(0)("SUPERFICIE"))
        Assert.Equal("A001_000100", particelle.Righe(0)("CODMAPPA"))
        ' The first parcel has two rings: the first starts at point 0 and the second at point 5.
        Assert.Equal({0, 5}, particelle.Forme(0).Parti)
        PuntoUguale(1000, 2040, particelle.Forme(0).Punti(0))
        PuntoUguale(1060, 2140, particelle.Forme(0).Punti(5))

        Dim metadato As New XmlDocument
        metadato.Load(run.Dati("CS", A001 & "_METADATA_1", "GC_PARTICELLA.xml"))
        Assert.Equal("3", metadato.SelectSingleNode("//Numero_di_geometrie").InnerText)
        Assert.Equal("2300", metadato.SelectSingleNode("//Nord").InnerText)

        ' Metadata for a folder that already exists go into the new suffixed folder.
        Dim dati = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "/Dalbeno/Cxf2ShapeConverter/"
        ' The generator reads the program's feature and field definitions from the common
        ' application data folder, the same files a run uses.
        Dim genera As New business.MetadataXML With {.pathXmlfeature = dati & "Feature.xml", .pathXmlCampi = dati & "CampiFeature.xml"}
        Dim esistente = run.Dati("CS", "Prova_METADATA")
        Directory.CreateDirectory(esistente)
        genera.generaMetadata(genera.PredispongoHash("Prova_SHAPE"), esistente)
        Assert.Empty(Directory.GetFiles(esistente))
        Assert.True(File.Exists(Path.Combine(esistente & "_1", "GC_PARTICELLA.xml")))
    End Sub

    <Fact>
    Public Sub OgniLivelloHaIRecordEGliAttributiDeiSuoiElementi()
        ' Returns the .dbf rows of a layer in A001's first sheet folder.
        Dim righe = Function(livello As String) New Shapefile(run.Dati("CS", A001 & "_SHAPE_1", livello)).Righe
        Assert.Equal("2010/000123", righe("GC_LIBRETTO").Single()("PROTOCOLLO"))
        Assert.Equal("A001_000100.TIF", righe("GC_RASTER").Single()("NOMERASTER"))
        Assert.Equal("1", righe("GC_TESTOFOGLIO").Single()("NOMEFOGLIO"))
        Assert.Equal("A001_000100000001", righe("GC_LINEACOLLPARTICELLA").Single()("ID"))
        Assert.Equal("A001_000100000001", righe("GC_CENTPARTRASTER").Single()("ID"))
        Assert.Empty(righe("GC_LINEACOLLFOGLIO"))
        ' A sheet whose label stands away from its border gets a leader line, as a union sheet does.
        Assert.Equal("A001_000200000001", New Shapefile(run.Dati("CS", A001 & "_SHAPE_2", "GC_LINEACOLLFOGLIO")).Righe.Single()("ID"))
        Dim geometrie = Function(livello As String)
                            Dim metadato As New XmlDocument
                            metadato.Load(run.Dati("CS", A001 & "_METADATA_1", livello & ".xml"))
                            Return metadato.SelectSingleNode("//Numero_di_geometrie").InnerText
                        End Function
        Assert.Equal("1", geometrie("GC_EDIFICIO"))
        ' A layer with no elements gets an empty Numero_di_geometrie, not "0".
        Assert.Equal("", geometrie("GC_LINEACOLLFOGLIO"))
    End Sub

    <Fact>
    Public Sub CassiniMetteOgniFoglioNellaCartellaDellaSuaArea()
        Dim fogli = Function(cartella As String) New Shapefile(run.Dati("CS", cartella, "GC_FOGLIO")).Righe.Select(Function(r) r("CODMAPPA"))
        ' Each of A001's sheets lands in its own suffixed folder, while B002's single folder has
        ' no suffix.
        Assert.Equal({"A001_000100"}, fogli(A001 & "_SHAPE_1"))
        Assert.Equal({"A001_000200"}, fogli(A001 & "_SHAPE_2"))
        Assert.Equal({"B002_000100"}, fogli(B002 & "_SHAPE"))
        ' No unsuffixed folder is left for A001 once its sheets are split.
        Assert.False(Directory.Exists(run.Dati("CS", A001 & "_SHAPE")))
    End Sub

    <Fact>
    Public Sub GaussBoagaConverteConLOrigineDiOgniFoglio()
        ' A001_000200 has its own sheet entry, method "e" (worked out by hand from OriginiGB\A001.xml).
        PuntoUguale(2384944.2587, 5104467.75637, New Shapefile(run.Dati("GB", A001 & "_SHAPE", "GC_FOGLIO")).FormaDi("CODMAPPA", "A001_000200").Punti(0))
        ' B002_000100 is listed in FogliGB.xml: already Gauss-Boaga, left as it is.
        PuntoUguale(-600, 3000, New Shapefile(run.Dati("GB", B002 & "_SHAPE", "GC_FOGLIO")).Forme(0).Punti(0))
        ' The union sheet takes the municipality's origin for each border (OriginiCatastali.xml, "e").
        PuntoUguale(2394660.20338, 5093310.91758, New Shapefile(run.Dati("GB", B002 & "_SHAPE", "GC_QUADRO_UNIONE")).Forme(0).Punti(0))
    End Sub

    <Fact>
    Public Sub EtrsConverteConLaTrasformazioneAffine()
        PuntoUguale(374643.35820, 5093239.28746, New Shapefile(run.Dati("WG", B002 & "_SHAPE", "GC_FOGLIO")).Forme(0).Punti(0))
    End Sub

    <Fact>
    Public Sub CsvHaIntestazioneEUnaRigaPerCxf()
        ' The same checks hold for each of the three reference systems.
        For Each sistema In {"CS", "GB", "WG"}
            Dim comune = File.ReadAllLines(run.Info(sistema, A001 & ".csv"))
            Assert.StartsWith("NOME_FILE,SCALA,", comune(0))
            ' Rows follow no set order, so the file names are sorted before comparing.
            Assert.Equal({"A001_000100.CXF", "A001_000200.CXF"}, comune.Skip(1).Select(Function(r) r.Split(","c)(0)).OrderBy(Function(n) n))
            Dim complessivo = File.ReadAllLines(run.Info(sistema, "Complessivo.csv"))
            ' The overall file has five lines, and the header appears in only one of them.
            Assert.Equal(5, complessivo.Length)
            Assert.Single(complessivo, Function(r) r.StartsWith("NOME_FILE"))
        Next
        ' A data row has the header's columns: NOME_FILE, SCALA, ... DATA_GENERAZIONE from the SUP file.
        Dim righe = File.ReadAllLines(run.Info("CS", A001 & ".csv"))
        Dim campi = righe.Skip(1).Select(Function(r) r.Split(","c)).Single(Function(c) c(0) = "A001_000100.CXF")
        Assert.Equal(righe(0).Split(","c).Length, campi.Length)
        ' Column 1 is the scale, and the last column is the generation date from the SUP file.
        Assert.Equal({"2000", "20110311"}, {campi(1), campi.Last()})
    End Sub

    <Fact>
    Public Sub CxfConvertitoRiportaLeCoordinateConvertite()
        Dim originale = File.ReadAllLines(Path.Combine(CartellaCampioni, "A001_000200.CXF"))
        Dim convertito = File.ReadAllLines(run.Dati("GB", A001 & "_CXF_GB", "A001_000200.CXF"))
        ' Same line count: the converted CXF is the original with coordinate lines rewritten in
        ' place.
        Assert.Equal(originale.Length, convertito.Length)
        ' The line "1400.00" holds a coordinate of the original; the converted file holds its
        ' converted pair at the same index and the line after it, matching the Gauss-Boaga sheet
        ' point checked above.
        Dim riga = Array.IndexOf(originale, "1400.00")
        Assert.Equal(2384944.259, CDbl(convertito(riga)), 3)
        Assert.Equal(5104467.756, CDbl(convertito(riga + 1)), 3)
        ' The first line, which is not a coordinate, is copied unchanged.
        Assert.Equal(originale(0), convertito(0))
        ' Only Gauss-Boaga output gets a converted-CXF folder here; Cassini has none.
        Assert.False(Directory.Exists(run.Dati("CS", A001 & "_CXF_CS")))
    End Sub

    <Fact>
    Public Sub CxfCheNonSiRiesceAScrivereNonRisultaElaborato()
        ' The overall report cannot be written: the file counts as failed, as a failed read does.
        Dim uscita = Path.Combine(Path.GetTempPath(), "cxf2shape-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(uscita, "INFO"))
        Directory.CreateDirectory(Path.Combine(uscita, "DATI"))
        Dim aree = New business.GestioneAreeOmogeneeCS().RicavaAreeOmogenee()
        Dim predisposizione As New dataOut.PredisposizioneFileComune
        ' Prepares B002's Cassini output in the temporary folder and yields the shared data the
        ' single-file step needs.
        Assert.True(predisposizione.PredisposizioneFile("B002", uscita, talsatorEnums.TipoSistemaRiferimento.eCassini, "B002", aree))
        Dim dati = predisposizione.returnDat()
        ' Points the overall report into a folder that does not exist, so writing it fails.
        dati.pathcsvCompless = Path.Combine(uscita, "manca", "Complessivo.csv")
        dati.ListaReportCsv = New Specialized.ListDictionary
        Dim singolo As New business.ElaboraSingoloCXF With {.log = dati.FileLOG}
        singolo.setDatiComune(dati)
        ' Nothing returned means the file is not counted as processed.
        Assert.Null(singolo.ElaboraSingoloCXF(Path.Combine(CartellaCampioni, "B002_000100.CXF"), False, talsatorEnums.TipoSistemaRiferimento.eCassini, aree))
        Directory.Delete(uscita, True)
    End Sub

    <Fact>
    Public Sub OgniBordoVaNelLivelloDelSuoCodice()
        Dim codici = Function(livello As String) New Shapefile(run.Dati("CS", B002 & "_SHAPE", livello)).Righe
        ' In a MAPPA FONDIARIO, S* and A* borders are roads and water; "+" marks a building.
        Assert.Equal("S1", codici("GC_STRADA").Single()("NOME"))
        Assert.Equal("A1", codici("GC_ACQUA").Single()("NOME"))
        ' Parcels keep their border codes as names, including the "2/1" form.
        Assert.Equal({"1", "2/1"}, codici("GC_PARTICELLA").Select(Function(r) r("NOME")))
        Assert.Single(codici("GC_EDIFICIO"))
        ' A001's first sheet also gets exactly one road and one building.
        Assert.Single(New Shapefile(run.Dati("CS", A001 & "_SHAPE_1", "GC_STRADA")).Righe)
        Assert.Single(New Shapefile(run.Dati("CS", A001 & "_SHAPE_1", "GC_EDIFICIO")).Righe)
    End Sub

End Class
