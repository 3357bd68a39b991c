Imports System.Collections.Specialized
Imports System.Xml
Imports it.dalbeno.norratra.Cxf2ShapeConverter
Imports it.dalbeno.norratra.Cxf2ShapeConverter.talsatorEnums

''' <summary>The rules the run rests on: origins, transformations, Cassini areas.</summary>
Public Class RegoleTests

    ''' <summary>
    ''' The program's origin, sheet and feature files are read from the common application data
    ''' folder, as a run reads them.
    ''' </summary>
    Private Shared ReadOnly CartellaDati As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "/Dalbeno/Cxf2ShapeConverter/"

    Public Sub New()
        AvviaLog()
    End Sub

    Private Shared Function Xml(nome As String) As XmlDocument
        Dim documento As New XmlDocument
        documento.Load(CartellaDati & nome)
        Return documento
    End Function

    <Fact>
    Public Sub OrigineDalFoglioPoiDalComuneSaltandoLeNonEseguite()
        Dim conv As New utilities.Conversione
        Dim origini = Xml("OriginiGB/A001.xml")
        ' A001_000200 has its own sheet entry, so its origin and method come from that entry.
        Dim delFoglio = conv.RecuperaParametriOrigini("A001_000200", origini, TipoSistemaRiferimento.eGaussBoaga)
        Assert.Equal({"GB_A001_F2", "e"}, {delFoglio.codiceOrigine, delFoglio.metodo})
        ' A001_000100 has no sheet entry and falls back to the municipality's origin, with method
        ' "o".
        Dim delComune = conv.RecuperaParametriOrigini("A001_000100", origini, TipoSistemaRiferimento.eGaussBoaga)
        Assert.Equal({"GB_A001", "o"}, {delComune.codiceOrigine, delComune.metodo})
        ' The municipality origin's parameters come along with it, compared to 7 decimal places.
        Assert.Equal(0.8039, delComune.fiB, 7)

        ' ETRS89-TM33n reads its own file layout: origin and method under the municipality.
        Dim etrs = conv.RecuperaParametriOrigini("B002_000100", Xml("OriginiWG/B002_W.xml"), TipoSistemaRiferimento.eWGS84)
        Assert.Equal({"WG_B002", "eAf"}, {etrs.codiceOrigine, etrs.metodo})

        ' The probabilistic method takes t and sigma from the elements of the same name.
        Dim probabilistico As New XmlDocument
        ' A built-in document: municipality C003 has a special sheet C003_000100 whose entry,
        ' marked for execution with "S", uses origin P and method "p"; P sets t = 2 and sigma = 7.
        probabilistico.LoadXml("<DatiOriginiCatastali><Comune><codice>C003</codice><fogliSpeciali><f><numero>C003_000100</numero><o><eseguire>S</eseguire><origine>P</origine><metodo>p</metodo></o></f></fogliSpeciali></Comune>" &
                               "<Origine><codice>P</codice><Nord>0</Nord><Est>0</Est><r>1</r><s>0</s><t>2</t><sigma>7</sigma><T1>0</T1><T2>0</T2><RoB>1</RoB><RoH>1</RoH></Origine></DatiOriginiCatastali>")
        Dim p = conv.RecuperaParametriOrigini("C003_000100", probabilistico, TipoSistemaRiferimento.eGaussBoaga)
        Assert.Equal({2.0, 7.0}, {p.t, p.sigma})
    End Sub

    <Fact>
    Public Sub MappaElencataInFogliGBNonSiConverte()
        Dim conv As New utilities.Conversione
        Assert.True(conv.ControllaMappaGB("B002_000100", Xml("FogliGB.xml")))
        Assert.False(conv.ControllaMappaGB("A001_000100", Xml("FogliGB.xml")))
    End Sub

    <Fact>
    Public Sub TrasformazioniDiSimilitudineEAffine()
        Dim conv As New utilities.Conversione
        ' Rotation by 90 degrees, scale 2: x' = (x*R1e + y*R2e)*Se + T1e, y' = (-x*R2e + y*R1e)*Se + T2e.
        Dim e As New objects.DatiOrigini With {.T1e = 1000, .T2e = 2000, .Se = 2, .R1e = 0, .R2e = 1}
        ' Traced: x' = (3*0 + 4*1)*2 + 1000 = 1008, y' = (-3*1 + 4*0)*2 + 2000 = 1994.
        Assert.Equal({1008.0, 1994.0}, conv.Converti("e", {3.0, 4.0}, e))
        ' Scales 2 and 3 on the two axes, shear 0.5: x' = 10 + 2x + 1y, y' = 20 + 3y.
        Dim eAf As New objects.DatiOrigini With {.T1e = 10, .T2e = 20, .SeX = 2, .SeY = 3, .Sband = 0.5, .R1e = 1, .R2e = 0}
        ' Traced: x' = 10 + 2*3 + 1*4 = 20, y' = 20 + 3*4 = 32; the shear term is 0.5 times SeX.
        Assert.Equal({20.0, 32.0}, conv.Converti("eAf", {3.0, 4.0}, eAf))
    End Sub

    <Fact>
    Public Sub AreaCassiniDalleListeDeiFogli()
        Dim aree As ListDictionary = New business.GestioneAreeOmogeneeCS().RicavaAreeOmogenee()
        Dim singolo As New business.ElaboraSingoloCXF
        ' DeterminoAreaOmogeneaPerCxf is not public and is reached by reflection with the areas
        ' read once above.
        Dim area = Function(nome As String, sistema As TipoSistemaRiferimento) Chiama(singolo, "DeterminoAreaOmogeneaPerCxf", nome, sistema, aree)
        Assert.Equal("1", area("A001_000100.CXF", TipoSistemaRiferimento.eCassini))
        Assert.Equal("2", area("A001_000900.CXF", TipoSistemaRiferimento.eCassini))
        ' B002's sheet falls in no numbered area and gets "U".
        Assert.Equal("U", area("B002_000100.CXF", TipoSistemaRiferimento.eCassini))
        ' Outside Cassini, every sheet gets "U", even one that Cassini places in area 1.
        Assert.Equal("U", area("A001_000100.CXF", TipoSistemaRiferimento.eGaussBoaga))
    End Sub

End Class
