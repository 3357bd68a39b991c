Imports System.Xml
Imports it.dalbeno.norratra.CxfNorlebexConverter

''' <summary>The conversion run over the samples, read back from the warehouses and files it writes.</summary>
Public Class ConversioneTests
    Implements IClassFixture(Of Esecuzione)

    Private Const A001 As String = "Alto_Monte_A001"
    Private Const B002 As String = "Borgo_Piano_Ebenfeld_B002"
    Private ReadOnly run As Esecuzione

    Public Sub New(esecuzione As Esecuzione)
        run = esecuzione
    End Sub

    ''' <summary>
    ''' Reads a query's rows from a warehouse in the run's DATI folder of the given system.
    ''' </summary>
    Private Function Righe(sistema As String, mdb As String, sql As String) As List(Of Dictionary(Of String, Object))
        Return Esecuzione.Righe(run.Dati(sistema, mdb & ".mdb"), sql)
    End Function

    Private Shared Sub PuntoUguale(x As Double, y As Double, punto As Double())
        Assert.Equal(x, punto(0), 3)
        Assert.Equal(y, punto(1), 3)
    End Sub

    <Fact>
    Public Sub CassiniScriveNelMagazzinoDellaSuaAreaOgniElementoConISuoiAttributi()
        ' Cassini warehouses take the area suffix, so A001's first area is Alto_Monte_A001_1.
        Dim particelle = Righe("CS", A001 & "_1", "SELECT * FROM GC_PARTICELLA ORDER BY ID")
        Assert.Equal({"101", "102", "103"}, particelle.Select(Function(r) CStr(r("NUMERO"))))
        Assert.Equal({43200.0, 3600.0, 46800.0}, particelle.Select(Function(r) CDbl(r("SUPERFICIE"))))
        ' No parcel is marked as a duplicate.
        Assert.All(particelle, Sub(r) Assert.Equal("N", r("DUPLICATI")))
        Dim edificio = Righe("CS", A001 & "_1", "SELECT * FROM GC_EDIFICIO").Single()
        ' The building points to the third parcel, 103, through its ID.
        Assert.Equal(particelle(2)("ID"), edificio("IDPARTICELLA"))
        ' The second area's warehouse holds the other sheet's parcels, 201 and 202.
        Assert.Equal({"201", "202"}, Righe("CS", A001 & "_2", "SELECT NUMERO FROM GC_PARTICELLA ORDER BY ID").Select(Function(r) CStr(r("NUMERO"))))

        For Each tabella In {"GC_FOGLIO", "GC_STRADA", "GC_ACQUA", "GC_TESTO", "GCN_TESTO", "GC_SIMBOLO", "GC_PUNTOFIDUCIALE", "GC_LINEA", "GC_RASTER", "GC_LIBRETTO", "GC_DIRITTODISUPERFICIE", "GC_CENTPARTRASTER", "GC_LINEACOLLSTRADA", "GC_LINEACOLLPARTICELLA"}
            ' Each of these tables must hold at least one element; the table name is the failure
            ' message.
            Assert.True(Righe("CS", A001 & "_1", "SELECT ID FROM " & tabella).Count > 0, tabella)
        Next
        Dim datiAgg = Righe("CS", A001 & "_1", "SELECT * FROM XCF_AAA_DATIAGG").Single()
        ' The additional-data row names the warehouse, with its area suffix, and the download
        ' date.
        Assert.Equal({A001 & "_1", "20110301"}, {datiAgg("Comune"), datiAgg("DataScarico")})
        Dim features = Righe("CS", A001 & "_1", "SELECT * FROM GFeatures")
        Assert.Contains(features, Function(r) CStr(r("FeatureName")) = "GC_PARTICELLA" AndAlso CStr(r("PrimaryGeometryFieldName")) = "Geometry1")
        ' GFeatures registers 45 feature classes, each with its geometry field, such as Geometry1
        ' for parcels.
        Assert.Equal(45, features.Count)

        Dim metadato As New XmlDocument
        ' Here the area suffix comes before METADATA, in A001_1_METADATA.
        metadato.Load(run.Dati("CS", A001 & "_1_METADATA", "GC_PARTICELLA.xml"))
        Assert.Equal("3", metadato.SelectSingleNode("//Numero_di_geometrie").InnerText)
    End Sub

    <Fact>
    Public Sub ShapeEsportaLeClassiGeometricheETestiDxfQuelleDiTesto()
        Dim particelle As New Shapefile(run.Dati("CS", A001 & "_1_SHAPE", "GC_PARTICELLA"))
        Assert.Equal({"101", "102", "103"}, particelle.Righe.Select(Function(r) r("NUMERO")))
        ' Parcel 101 is exported as a shape with two parts.
        Assert.Equal(2, particelle.FormaDi("NUMERO", "101").Parti.Count)
        ' The point with the smallest x + y is the lower-left corner of parcel 103.
        PuntoUguale(1180, 2040, particelle.FormaDi("NUMERO", "103").Punti.OrderBy(Function(p) p(0) + p(1)).First())
        ' Text classes are not written as shapefiles; their texts go into TESTI.dxf.
        Assert.False(File.Exists(run.Dati("CS", A001 & "_1_SHAPE", "GCN_TESTO.shp")))
        Dim testi = File.ReadAllText(run.Dati("CS", A001 & "_1_SHAPE", "TESTI.dxf"))
        Assert.Contains("GCN_TESTOPARTICELLA", testi)
        Assert.Contains("Strada comunale", testi)

        ' An export into a folder that already exists goes into the new suffixed folder.
        Dim cartella = Path.Combine(Path.GetTempPath(), "norlebex-shape-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(cartella, "Copia_SHAPE"))
        File.Copy(run.Dati("CS", A001 & "_1.mdb"), Path.Combine(cartella, "Copia.mdb"))
        Dim classi = Righe("CS", A001 & "_1", "SELECT * FROM GFeatures")
        ' Takes one column of GFeatures as an array, in the table's row order, so the three arrays
        ' line up class by class.
        Dim campo = Function(nome As String) classi.Select(Function(r) CStr(r(nome))).ToArray()
        Dim esporta As New business.Shape With {.FeatureName = campo("FeatureName"), .GeomName = campo("PrimaryGeometryFieldName"), .GeomType = campo("GeometryType")}
        ' The warehouse path is joined with a backslash, as the program joins its own paths.
        esporta.CreaShape(cartella & "\Copia.mdb")
        Assert.Empty(Directory.GetFiles(Path.Combine(cartella, "Copia_SHAPE")))
        Assert.True(File.Exists(Path.Combine(cartella, "Copia_SHAPE_1", "GC_PARTICELLA.shp")))
        Directory.Delete(cartella, True)
    End Sub

    <Fact>
    Public Sub CxfCheNonSiRiesceAScrivereNonRisultaElaborato()
        ' The overall report cannot be written: the file counts as failed, its tables closed.
        Dim uscita = Path.Combine(Path.GetTempPath(), "norlebex-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(uscita, "INFO"))
        Directory.CreateDirectory(Path.Combine(uscita, "DATI"))
        Dim aree = New business.GestioneAreeOmogeneeCS().RicavaAreeOmogenee()
        Dim predisposizione As New dataOut.PredisposizioneFileComune
        ' Preparing a Norlebex municipality also needs the input information loaded from its
        ' files.
        Assert.True(predisposizione.PredisposizioneFile("B002", uscita, New dataInput.recuperoInfoInput().CaricaInfoInput(), talsatorEnums.TipoSistemaRiferimento.eCassini, "B002", aree))
        Dim dati = predisposizione.returnDat()
        dati.pathcsvCompless = Path.Combine(uscita, "manca", "Complessivo.csv")
        dati.ListaReportCsv = New Specialized.ListDictionary
        Dim singolo As New business.ElaboraSingoloCXF With {.log = dati.FileLOG}
        singolo.setDatiComune(dati)
        Assert.Null(singolo.ElaboraSingoloCXF(Path.Combine(CartellaCampioni, "B002_000100.CXF"), False, talsatorEnums.TipoSistemaRiferimento.eCassini, aree))
        ' After the failure, every feature's recordset has been released.
        Assert.All(dati.MDb(0).listaFeature.Values.Cast(Of Object), Sub(f) Assert.Null(f.RecSet))
        ' The warehouse stays open and is closed here, before its folder is deleted.
        dati.MDb(0).warehouse.Close()
        Directory.Delete(uscita, True)
    End Sub

    <Fact>
    Public Sub DxfHaILivelliDiOgniFoglio()
        Dim dxf = File.ReadAllLines(run.Dati("CS", A001 & "_1.dxf")).Select(Function(r) r.Trim()).ToList()
        ' In DXF, the value after group code 8 is a layer name, so each line that follows a "8"
        ' line is collected, once per name.
        Dim livelli = dxf.Where(Function(r, i) i > 0 AndAlso dxf(i - 1) = "8").Distinct().ToList()
        Assert.Contains("CONFINI_FOGLIO", livelli)
        Assert.Contains("PARTICELLE_A001_000100", livelli)
        Assert.Contains("STRADE_A001_000100", livelli)
        ' Sheet A001_000200 is in the second area, so its layers do not appear in the first area's
        ' DXF.
        Assert.DoesNotContain("PARTICELLE_A001_000200", livelli)
    End Sub

    <Fact>
    Public Sub GaussBoagaEdEtrsConvertonoConLeOrigini()
        ' A001_000200's own sheet entry, method "e", worked out by hand from OriginiGB\A001.xml.
        Dim fogliGB As New Shapefile(run.Dati("GB", A001 & "_SHAPE", "GC_FOGLIO"))
        ' The dBASE field name here is CODICEMAPP, and any point of the shape may match within
        ' 0.001.
        Assert.Contains(fogliGB.FormaDi("CODICEMAPP", "A001_000200").Punti, Function(p) Math.Abs(p(0) - 2384944.2587) < 0.001 AndAlso Math.Abs(p(1) - 5104467.75637) < 0.001)
        ' B002's ETRS89 origin uses the affine method "eAf".
        Assert.Contains(New Shapefile(run.Dati("WG", B002 & "_SHAPE", "GC_FOGLIO")).Forme(0).Punti, Function(p) Math.Abs(p(0) - 374643.3582) < 0.001 AndAlso Math.Abs(p(1) - 5093239.28746) < 0.001)
        ' Outside Cassini, the warehouse has no area suffix; its additional data mark the sheets
        ' as recomposed with "S".
        Assert.Equal("S", Righe("GB", A001, "SELECT Ricomposizione FROM XCF_AAA_DATIAGG").Single()("Ricomposizione"))
    End Sub

    <Fact>
    Public Sub CsvECxfConvertiti()
        Dim comune = File.ReadAllLines(run.Info("GB", A001 & ".csv"))
        Assert.StartsWith("NOME_FILE,SCALA,", comune(0))
        Assert.Equal({"A001_000100.CXF", "A001_000200.CXF"}, comune.Skip(1).Select(Function(r) r.Split(","c)(0)).OrderBy(Function(n) n))
        ' A data row has the header's columns: NOME_FILE, SCALA, ... DATA_GENERAZIONE from the SUP file.
        Dim campi = comune.Skip(1).Select(Function(r) r.Split(","c)).Single(Function(c) c(0) = "A001_000200.CXF")
        Assert.Equal(comune(0).Split(","c).Length, campi.Length)
        ' The second sheet's SUP date differs from the first's.
        Assert.Equal({"2000", "20110415"}, {campi(1), campi.Last()})
        ' The Cassini overall report has the same five lines as in the other converter.
        Assert.Equal(5, File.ReadAllLines(run.Info("CS", "Complessivo.csv")).Length)

        Dim originale = File.ReadAllLines(Path.Combine(CartellaCampioni, "A001_000200.CXF"))
        Dim convertito = File.ReadAllLines(run.Dati("GB", A001 & "_CXF_GB", "A001_000200.CXF"))
        Assert.Equal(originale.Length, convertito.Length)
        ' The line "1400.00" is a coordinate in the original, and its converted value sits at the
        ' same index in the converted file.
        Dim riga = Array.IndexOf(originale, "1400.00")
        Assert.Equal(2384944.259, CDbl(convertito(riga)), 3)
    End Sub

End Class
