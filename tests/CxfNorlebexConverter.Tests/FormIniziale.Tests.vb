Imports it.dalbeno.norratra.CxfNorlebexConverter
Imports it.dalbeno.norratra.CxfNorlebexConverter.controllers
Imports it.dalbeno.norratra.CxfNorlebexConverter.talsatorEnums

''' <summary>The jobs of the start form: settings, log level, log viewer.</summary>
Public Class FormInizialeTests

    Public Sub New()
        AvviaLog()
    End Sub

    ''' <summary>
    ''' Each test reads or changes the log level and log file, so AvviaLog must run first; it only
    ''' sets up the logger when Module1.logger is still Nothing.
    ''' </summary>
    <Fact>
    Public Sub ApplicaSalvaLeImpostazioniCheDiventanoLInputDellaRun()
        ' Main sets the download date before the settings form opens.
        Impostazioni.DataScarico = Now.Month & "/01/" & Now.Year
        Dim frm As New FormImpostazioni
        ' The form is configured first, and then every field below is set explicitly, so the saved
        ' values do not depend on what configuroForm loaded.
        Chiama(New GestioneFormImpostazioni, "configuroForm", frm)
        frm.Txt_pathCXF.Text = "/dati/cxf"
        frm.Txt_cartellaOut.Text = "/dati/out"
        frm.DateTimePicker1.Value = New Date(2011, 3, 1)
        frm.CheckCassini.Checked = True
        frm.CheckGaussBoaga.Checked = False
        frm.CheckUTM.Checked = True
        frm.CheckDXF.Checked = True
        frm.CheckShape.Checked = False
        frm.CheckCXFGB.Checked = True
        frm.CheckCensuario.Checked = False
        Chiama(New GestioneFormImpostazioni, "AggiornoConfig", frm)

        ' Reload rereads the stored settings, so CaricaInfoInput builds its input from what
        ' AggiornoConfig saved rather than from values still held in memory.
        Impostazioni.Reload()
        Dim input = New dataInput.recuperoInfoInput().CaricaInfoInput()
        Assert.Equal("/dati/cxf", input.PathDirCXF)
        Assert.Equal("/dati/out", input.PathDirOut)
        ' Only Cassini and UTM were checked, so the expected systems are eCassini then eWGS84,
        ' with Gauss-Boaga absent.
        Assert.Equal({CInt(TipoSistemaRiferimento.eCassini), CInt(TipoSistemaRiferimento.eWGS84)}, input.SistemiRif.Select(Function(s) CInt(s)))
        ' The flags line up with the boxes: CheckDXF on, CheckShape off, CheckCXFGB on
        ' (CreaCXFnew), CheckCensuario off.
        Assert.Equal({True, False, True, False}, {input.CreaDXF, input.CreaShape, input.CreaCXFnew, input.censuario})
        Assert.Equal(New Date(2011, 3, 1), Impostazioni.DataScarico)
        ' The line codes come from CodiceLinee.xml: tratto 2 is line type 102.
        Assert.Equal(102, input.TipoLinea(Array.IndexOf(input.TipoTratto, 2)))

        ' Cerca for the output folder, cancelled: the folder picked before for the CXF is not taken.
        frm.FolderBrowserDialog1.SelectedPath = "/dati/cxf"
        ' The dialog is cancelled rather than confirmed, so the SelectedPath left over from the
        ' CXF search must not be copied into the output box.
        ChiudendoFinestreModali(Sub() Chiama(frm, "Btn_CercaOut_Click", frm, EventArgs.Empty))
        Assert.NotEqual("/dati/cxf", frm.Txt_cartellaOut.Text)
    End Sub

    <Fact>
    Public Sub ImpostaLogApplicaIlLivelloScelto()
        ' Each Applica_Click reads the radio buttons: rbBase gives WARN and rbDettagliate gives
        ' DEBUG.
        Dim frm As New FormImpostaLog
        frm.rbBase.Checked = True
        Chiama(frm, "Applica_Click", frm, EventArgs.Empty)
        Assert.Equal("WARN", talsatorLog.getLivelloDiLog())
        frm.rbDettagliate.Checked = True
        Chiama(frm, "Applica_Click", frm, EventArgs.Empty)
        Assert.Equal("DEBUG", talsatorLog.getLivelloDiLog())
    End Sub

    <Fact>
    Public Sub VisualizzaLogMostraIlLogEReinizializzaLoSvuota()
        ' The line is logged at Error, which passes both the WARN and DEBUG levels that the other
        ' test may leave set.
        logger.Error("riga di prova del visualizzatore")
        Dim frm As New FormLog4net
        frm.nomeFileDaVisualizzare = talsatorLog.nomeFileDiLog()
        Chiama(frm, "FormLog4net_Load", frm, EventArgs.Empty)
        Assert.Contains("riga di prova del visualizzatore", frm.rtbLogger.Text)

        ' CancellaFileLog empties the log without deleting it, because the file is read again
        ' straight after.
        talsatorLog.CancellaFileLog()
        Assert.DoesNotContain("riga di prova del visualizzatore", File.ReadAllText(talsatorLog.nomeFileDiLog()))
    End Sub

End Class
