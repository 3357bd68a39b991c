Imports it.dalbeno.norratra.Cxf2ShapeConverter
Imports it.dalbeno.norratra.Cxf2ShapeConverter.controllers

''' <summary>The jobs of the start form: settings, log level, log viewer.</summary>
Public Class FormInizialeTests

    ''' <summary>
    ''' Every test instance starts the logger first, since the form handlers write to it.
    ''' </summary>
    Public Sub New()
        AvviaLog()
    End Sub

    <Fact>
    Public Sub ApplicaSalvaLeImpostazioniCheIlFormRileggeAlProssimoAvvio()
        Dim frm As New FormImpostazioni
        frm.Txt_pathCXF.Text = "/dati/cxf"
        frm.Txt_cartellaOut.Text = "/dati/out"
        frm.CheckCassini.Checked = True
        frm.CheckGaussBoaga.Checked = False
        frm.CheckUTM.Checked = True
        frm.CheckCXFGB.Checked = True
        ' AggiornoConfig is not public, so it is reached by reflection, as a click on Applica
        ' would reach it.
        Chiama(New GestioneFormImpostazioni, "AggiornoConfig", frm)

        ' Reload discards the values held in memory, so the checks below see only what was saved.
        Impostazioni.Reload()
        Dim riletto As New FormImpostazioni
        Chiama(New GestioneFormImpostazioni, "configuroForm", riletto)
        Assert.Equal("/dati/cxf", riletto.Txt_pathCXF.Text)
        Assert.Equal("/dati/out", riletto.Txt_cartellaOut.Text)
        Assert.Equal({True, False, True, True}, {riletto.CheckCassini.Checked, riletto.CheckGaussBoaga.Checked, riletto.CheckUTM.Checked, riletto.CheckCXFGB.Checked})
        ' Cassini and UTM are checked and Gauss-Boaga is not, so the saved systems are 1 and 3,
        ' without 2.
        Assert.Equal(New Object() {1, 3}, Impostazioni.SistemiRif.ToArray())

        ' Cerca for the output folder, cancelled: the folder picked before for the CXF is not taken.
        riletto.FolderBrowserDialog1.SelectedPath = "/dati/cxf"
        ' The folder dialog is closed with Cancel as soon as it shows.
        ChiudendoFinestreModali(Sub() Chiama(riletto, "Btn_CercaOut_Click", riletto, EventArgs.Empty))
        Assert.NotEqual("/dati/cxf", riletto.Txt_cartellaOut.Text)
    End Sub

    <Fact>
    Public Sub ImpostaLogApplicaIlLivelloScelto()
        Dim frm As New FormImpostaLog
        frm.rbBase.Checked = True
        Chiama(frm, "Applica_Click", frm, EventArgs.Empty)
        ' The basic choice sets the level to WARN, and the detailed one sets it to DEBUG.
        Assert.Equal("WARN", talsatorLog.getLivelloDiLog())
        frm.rbDettagliate.Checked = True
        Chiama(frm, "Applica_Click", frm, EventArgs.Empty)
        Assert.Equal("DEBUG", talsatorLog.getLivelloDiLog())
    End Sub

    <Fact>
    Public Sub VisualizzaLogMostraIlLogEReinizializzaLoSvuota()
        logger.Error("riga di prova del visualizzatore")
        Dim frm As New FormLog
        frm.nomeFileDaVisualizzare = talsatorLog.nomeFileDiLog()
        ' The viewer fills rtbLogger from the file named in nomeFileDaVisualizzare when it loads.
        Chiama(frm, "FormLog_Load", frm, EventArgs.Empty)
        Assert.Contains("riga di prova del visualizzatore", frm.rtbLogger.Text)

        talsatorLog.CancellaFileLog()
        ' Resetting leaves the log file in place but drops the earlier line.
        Assert.DoesNotContain("riga di prova del visualizzatore", File.ReadAllText(talsatorLog.nomeFileDiLog()))
    End Sub

End Class
