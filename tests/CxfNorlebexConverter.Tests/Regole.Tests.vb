Imports System.Collections.Specialized
Imports it.dalbeno.norratra.CxfNorlebexConverter
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.talsatorEnums

''' <summary>The rules the warehouses rest on: which warehouse a file goes to, duplicate codes.</summary>
Public Class RegoleTests

    Public Sub New()
        AvviaLog()
    End Sub

    <Fact>
    Public Sub FileCassiniNelMagazzinoDellaSuaArea()
        ' These are the area data that DeterminoQualeMdbPerCxf uses to choose between the
        ' warehouses of a Cassini comune.
        Dim aree As ListDictionary = New business.GestioneAreeOmogeneeCS().RicavaAreeOmogenee()
        Dim magazzini = {"/o/CS/DATI/A_1.mdb", "/o/CS/DATI/A_2.mdb"}.Select(Function(p) New InfoMDB With {.PathMdb = p}).ToList()
        Dim singolo As New business.ElaboraSingoloCXF
        singolo.setDatiComune(New DatiPerComune With {.MDb = magazzini})
        ' The lambda calls DeterminoQualeMdbPerCxf on singolo, whose comune holds the two
        ' warehouses A_1 and A_2, and keeps only the PathMdb chosen.
        Dim magazzino = Function(nome As String, sistema As TipoSistemaRiferimento, datiAree As ListDictionary) CType(Chiama(singolo, "DeterminoQualeMdbPerCxf", nome, sistema, datiAree), InfoMDB).PathMdb
        Assert.Equal("/o/CS/DATI/A_1.mdb", magazzino("A001_000100.CXF", TipoSistemaRiferimento.eCassini, aree))
        Assert.Equal("/o/CS/DATI/A_2.mdb", magazzino("A001_000900.CXF", TipoSistemaRiferimento.eCassini, aree))
        ' A B002 file, a system other than Cassini, or Nothing in place of the area data each give
        ' the first warehouse in the list, A_1.
        Assert.Equal("/o/CS/DATI/A_1.mdb", magazzino("B002_000100.CXF", TipoSistemaRiferimento.eCassini, aree))
        Assert.Equal("/o/CS/DATI/A_1.mdb", magazzino("A001_000900.CXF", TipoSistemaRiferimento.eGaussBoaga, aree))
        Assert.Equal("/o/CS/DATI/A_1.mdb", magazzino("A001_000900.CXF", TipoSistemaRiferimento.eCassini, Nothing))
    End Sub

    ''' <summary>
    ''' Bordo emits one BORDO record as separate lines: the code, the centre point twice, then five
    ''' corners that close the rectangle. For example, ("S1", 0, 0, 100, 10) gives centre 50,5 and
    ''' corners (0,0) (0,10) (100,10) (100,0) (0,0).
    ''' </summary>
    Private Shared Function Bordo(codice As String, x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer) As String()
        Dim cx = (x0 + x1) / 2, cy = (y0 + y1) / 2
        Return {"BORDO", codice, "2", "0", cx, cy, cx, cy, "0", "5", x0, y0, x0, y1, x1, y1, x1, y0, x0, y0}
    End Function

    <Fact>
    Public Sub CodiciDoppiDiStradeEAcqueRinumeratiEParticelleDoppieSegnalate()
        Dim cartella = Path.Combine(Path.GetTempPath(), "norlebex-cxf-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(cartella)
        Dim righe As New List(Of String) From {"MAPPA FONDIARIO", "B002_000300", "1000"}
        ' The sheet spans 0–300 by 0–100. Roads S1 run along y 0–10, waters A1 along y 90–100, and
        ' parcels 5, 5 and 6 fill the band between them.
        righe.AddRange(Bordo("B002_000300", 0, 0, 300, 100))
        righe.AddRange(Bordo("S1", 0, 0, 100, 10))
        righe.AddRange(Bordo("S1", 100, 0, 200, 10))
        righe.AddRange(Bordo("A1", 0, 90, 100, 100))
        righe.AddRange(Bordo("A1", 100, 90, 200, 100))
        righe.AddRange(Bordo("5", 0, 10, 100, 90))
        righe.AddRange(Bordo("5", 100, 10, 200, 90))
        righe.AddRange(Bordo("6", 200, 10, 300, 90))
        righe.Add("EOF")
        File.WriteAllText(Path.Combine(cartella, "B002_000300.CXF"), String.Join(vbCrLf, righe) & vbCrLf)
        File.WriteAllText(Path.Combine(cartella, "B002_000300.SUP"), "DATA_ESTRAZ:20110311" & vbCrLf)

        ' Passing False runs Cassini-Soldner alone, so only the CS warehouse is filled.
        Dim uscita = Esecuzione.Esegui(cartella, False)
        Dim mdb = Path.Combine(uscita, "CS", "DATI", "Borgo_Piano_Ebenfeld_B002.mdb")
        ' The two borders sharing code S1 are expected as two distinct road codes, ending 100 and
        ' 101 in ID order.
        Assert.Equal({"B002_000300S00000000100", "B002_000300S00000000101"}, Esecuzione.Righe(mdb, "SELECT CODSTRADA FROM GC_STRADA ORDER BY ID").Select(Function(r) CStr(r("CODSTRADA"))))
        Assert.Equal(2, Esecuzione.Righe(mdb, "SELECT DISTINCT CODACQUA FROM GC_ACQUA").Count)
        ' Both parcels coded 5 are flagged S as duplicates, and parcel 6 is flagged N.
        Assert.Equal({"S", "S", "N"}, Esecuzione.Righe(mdb, "SELECT DUPLICATI FROM GC_PARTICELLA ORDER BY ID").Select(Function(r) CStr(r("DUPLICATI"))))
        Directory.Delete(cartella, True)
        ' The parent of the dated output folder is the temporary norlebex folder that Esegui
        ' created.
        Directory.Delete(Path.GetDirectoryName(uscita), True)
    End Sub

End Class
