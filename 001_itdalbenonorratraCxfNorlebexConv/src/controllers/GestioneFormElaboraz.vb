' Drives the progress window shown while CXF files are converted. PredisposizioneIniziale builds a
' fresh FormGenerale, fills its counters, progress bar and option icons from DatiInput, and shows
' it without blocking. Every other member works on frm, so that call must come first. During the
' run the caller writes log lines with CaricaLineaRich and updates counters, bar and time estimate
' with the Aggiorno methods, then calls Termine, which reopens the same form modally. Counters
' live only as row text in ListViewConteggi, and the number after each colon is parsed back out,
' so those label formats are part of how the methods cooperate.
Namespace controllers
Public Class GestioneFormElaboraz

    ''' <summary>
    ''' Created anew by each PredisposizioneIniziale call; the other members dereference it, so
    ''' calling them earlier raises NullReferenceException, which is logged only where a Try
    ''' surrounds the code.
    ''' </summary>
    Private frm As FormGenerale
    ''' <summary>
    ''' Duration text written by Calcolatempi as hh:mm or by tempoTotale as ore/min/sec;
    ''' AggiornoTempo displays MinTotali.
    ''' </summary>
    Private MinTotali As String
    Private MinResidui As String

    ''' <summary>
    ''' Offset in RichOperazioni where the line last appended by CaricaLineaRich begins; the next
    ''' call greys that line from here, and AddImage works from here to the end.
    ''' </summary>
    Private start As Integer
    ''' <summary>
    ''' Count of *.CXF files taken at setup; it is the base of every progress bar maximum.
    ''' </summary>
    Private numFile As Integer
    ''' <summary>
    ''' Must be assigned before PredisposizioneIniziale; its options decide the bar length and which
    ''' icons get a check mark.
    ''' </summary>
    Public DatiInput As objects.InfoInput

    Public Sub PredisposizioneIniziale()

        Try
            Dim oraInizioElab As String

            frm = New FormGenerale

            frm.ImpostazioniToolStripMenuItem.Visible = False
            frm.MenuStrip1.Visible = False
            frm.GroupConteggi.Visible = True
            frm.GroupImpostazioni.Visible = True
            frm.GroupOperaz.Visible = True
            frm.GroupTempi.Visible = True

            ' Only day, abbreviated month, year, hours and minutes are kept; AggiornoTempo parses
            ' this text back with CDate, so elapsed time counts from the start of the minute and
            ' parsing depends on the current culture.
            oraInizioElab = Format(DateTime.Now, "d MMM yyyy, HH:mm")
            frm.Lbl_inizioElab.Visible = True
            frm.Lbl_inizioElab.Text = "Inizio elaborazione: " & oraInizioElab
            frm.LblTempoTot.Visible = False
            ' The bar stays hidden until AggiornoBarra first increments it.
            frm.ProgBarDurata.Visible = False
            frm.Btn_Annulla.Visible = False
            frm.Btn_esegui.Visible = False
            frm.LinkLog.Visible = False

            frm.RichOperazioni.Clear()
            frm.RichOperazioni.SelectionBullet = True

            CaricaLineaRich("Inizializzazione", "", True, False, True)

            numFile = contafileCXF(DatiInput.PathDirCXF)

            ' ListViewConteggi must already hold at least four items; later methods read the value
            ' after each colon.
            frm.ListViewConteggi.Items(0).Text = "CXF elaborati: 0"
            frm.ListViewConteggi.Items(1).Text = "CXF totali: " & numFile
            frm.ListViewConteggi.Items(2).Text = "Comuni eseguiti: 0"
            frm.ListViewConteggi.Items(3).Text = "Comuni totali: "

            ' One step per CXF file per reference system, plus one per system for each of the DXF
            ' and Shape outputs: 10 files, both outputs and 3 systems give (10 + 2) * 3 = 36
            ' steps. AggiornoNumComuniTotali replaces this maximum once the number of comuni is
            ' known.
            If DatiInput.CreaDXF = True And DatiInput.CreaShape = True Then
                SettaProgBar((numFile + 2) * DatiInput.SistemiRif.Count)
            ElseIf DatiInput.CreaDXF = True Or DatiInput.CreaShape = True Then
                SettaProgBar((numFile + 1) * DatiInput.SistemiRif.Count)
            Else
                SettaProgBar(numFile * DatiInput.SistemiRif.Count)
            End If

            frm.PictureBoxCS.Visible = True
            frm.PictureBoxDXF.Visible = True
            frm.PictureBoxGB.Visible = True
            frm.PictureBoxCxf.Visible = True
            frm.PictureBoxSHP.Visible = True
            frm.PictureBoxWG.Visible = True

            ' Only Cassini, Gauss-Boaga and WGS84 map to an icon; any other system in the list
            ' changes no icon.
            For Each sist As talsatorEnums.TipoSistemaRiferimento In DatiInput.SistemiRif
                If sist = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    frm.PictureBoxCS.Image = My.Resources.checkdc
                ElseIf sist = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then
                    frm.PictureBoxGB.Image = My.Resources.checkdc
                ElseIf sist = talsatorEnums.TipoSistemaRiferimento.eWGS84 Then
                    frm.PictureBoxWG.Image = My.Resources.checkdc
                End If
            Next

            If DatiInput.CreaCXFnew = True Then
                frm.PictureBoxCxf.Image = My.Resources.checkdc
            End If

            If DatiInput.CreaDXF = True Then
                frm.PictureBoxDXF.Image = My.Resources.checkdc

            End If

            If DatiInput.CreaShape = True Then
                frm.PictureBoxSHP.Image = My.Resources.checkdc
            End If

            frm.ToolStripMenuItem1.Enabled = False

            ' Show is non-modal, so control returns to the caller at once; Update and Refresh
            ' force the window to paint now instead of waiting for the message loop.
            frm.Show()
            frm.Update()
            frm.Refresh()
        Catch ex As System.Exception
            logger.Error("Errore nella predisposizione interfaccia grafica di elaborazione (funzione PredisposizioneIniziale): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the bar to zero with the given maximum and hides it, so steps already counted are
    ''' discarded when it is called again during a run.
    ''' </summary>
    Private Sub SettaProgBar(ByVal numero As Integer)
        Try
            frm.ProgBarDurata.Visible = False
            frm.ProgBarDurata.Minimum = 0
            frm.ProgBarDurata.Maximum = numero
            frm.ProgBarDurata.Value = 0
            frm.ProgBarDurata.Step = 1

        Catch ex As System.Exception
            logger.Error("Errore nel settaggio della barra dell'interfaccia grafica di elaborazione (funzione SettaProgBar): " & ex.Message & "; " & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one log line made of titolo and dato, after first greying the previous line found
    ''' through start. Lines with a title get indent 1, bold if TitoloGrosso and royal blue unless
    ''' Titolonero; a Nothing title makes an indent-7 detail line. doppioCapo raises the character
    ''' offset of the still-selected new text by 10.
    ''' </summary>
    Public Sub CaricaLineaRich(ByVal titolo As String, ByVal dato As String, ByVal Titolonero As Boolean, ByVal TitoloGrosso As Boolean, ByVal doppioCapo As Boolean)

        frm.RichOperazioni.SelectionBullet = False

        If Not frm.RichOperazioni.TextLength = 0 Then
            ' A length past the end is clamped by the control, so this selects from start to the
            ' end, that is, the last appended line.
            frm.RichOperazioni.Select(start, frm.RichOperazioni.TextLength)
            ' Not binds tighter than Or: detail lines (indent other than 1) always turn grey,
            ' while title lines keep their colour except the one reading Inizializzazione.
            If Not frm.RichOperazioni.SelectionIndent = 1 Or frm.RichOperazioni.SelectedText.Trim = "Inizializzazione" Then
                frm.RichOperazioni.SelectionColor = System.Drawing.Color.Gray
            End If
        End If

        If Not frm.RichOperazioni.TextLength = 0 Then
            frm.RichOperazioni.AppendText(vbNewLine)
        End If

        ' Where the new line begins, after the separating newline; kept for the next call and for
        ' AddImage.
        start = frm.RichOperazioni.TextLength

        frm.RichOperazioni.AppendText(titolo & " " & dato)
        If Not titolo Is Nothing Then

            frm.RichOperazioni.Select(start, titolo.Length)
            If TitoloGrosso = True Then frm.RichOperazioni.SelectionFont = New System.Drawing.Font(frm.RichOperazioni.SelectionFont, Drawing.FontStyle.Bold)
            If Titolonero = False Then frm.RichOperazioni.SelectionColor = System.Drawing.Color.RoyalBlue
            frm.RichOperazioni.SelectionIndent = 1
            frm.RichOperazioni.SelectionHangingIndent = 1
        Else
            ' A Nothing title concatenates to one leading space, so the line is dato.Length + 1
            ' characters; the extra character is clamped at the end of the text.
            frm.RichOperazioni.Select(start, dato.Length + 2)
            frm.RichOperazioni.SelectionIndent = 7
            frm.RichOperazioni.SelectionHangingIndent = 1
            frm.RichOperazioni.SelectionRightIndent = 1
        End If

        If doppioCapo Then frm.RichOperazioni.SelectionCharOffset += 10

        frm.RichOperazioni.ScrollToCaret()
        frm.RichOperazioni.DeselectAll()


        frm.RichOperazioni.Refresh()
        frm.Update()
        frm.Refresh()
    End Sub

    ''' <summary>
    ''' Paste replaces the current selection, which runs from start to the end, with the check-mark
    ''' image unless that line is Blue. The image goes through the system clipboard, whose earlier
    ''' content is overwritten and then cleared.
    ''' </summary>
    Private Sub AddImage()
        frm.RichOperazioni.Select(start, (frm.RichOperazioni.TextLength - start))
        If frm.RichOperazioni.SelectionColor <> Drawing.Color.Blue Then
            Clipboard.SetImage(My.Resources.checkdc)
            frm.RichOperazioni.Paste()
            Clipboard.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Counts files matching *.CXF directly in pathInput, not in subfolders. On any error, such as
    ''' a missing folder, it logs and returns 0, the Integer default; the Finally assignments do not
    ''' change the value already returned.
    ''' </summary>
    Public Function contafileCXF(ByVal pathInput As String) As Integer

        Dim di As System.IO.DirectoryInfo
        Dim i As Integer = 0
        di = New System.IO.DirectoryInfo(pathInput)
        Try

            i = di.GetFiles("*.CXF").Length
            Return i

        Catch ex As System.Exception
            logger.Error("Errore nel conteggio file cxf (funzione contafileCXF): " & ex.Message & "; " & ex.StackTrace)
        Finally
            di = Nothing
            i = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Starts from the *.CXF count of pathInput. If a direct subfolder named exactly DATI exists,
    ''' that subfolder's *.mdb count replaces the result; without DATI the CXF count is returned.
    ''' Errors log and yield 0.
    ''' </summary>
    Public Function contafileMDB(ByVal pathInput As String) As Integer

        Dim di As System.IO.DirectoryInfo
        Dim di2 As System.IO.DirectoryInfo
        Dim i As Integer = 0
        di = New System.IO.DirectoryInfo(pathInput)
        Try

            i = di.GetFiles("*.CXF").Length

            For Each di2 In di.GetDirectories()
                If di2.Name = "DATI" Then

                    i = di2.GetFiles("*.mdb").Length
                    Exit For
                End If

            Next

            Return i

        Catch ex As System.Exception
            logger.Error("Errore nel conteggio file mdb (funzione contafileMDB): " & ex.Message & "; " & ex.StackTrace)
        Finally
            di = Nothing
            i = Nothing

        End Try
    End Function

    Public Sub AggiornoNumCxfElaborati()
        Dim stringa As String
        Dim integ As Integer
        ' The count is read back from the row text: 'CXF elaborati: 4' gives ' 4', trimmed to 4,
        ' written back as 'CXF elaborati:5'; the next call trims the number with or without the
        ' space.
        stringa = frm.ListViewConteggi.Items(0).Text
        stringa = stringa.Substring(stringa.IndexOf(":") + 1)
        integ = CInt(stringa.Trim) + 1
        frm.ListViewConteggi.Items(0).Text = "CXF elaborati:" & integ
        frm.Update()
        frm.Visible = True
        frm.Refresh()
    End Sub

    Public Sub AggiornoNumComuniEseguiti(ByVal numComuni As String)

        frm.ListViewConteggi.Items(2).Text = "Comuni eseguiti: " & numComuni
        frm.Update()
        frm.Visible = True
        frm.Refresh()
    End Sub

    Public Sub AggiornoNumComuniTotali(ByVal numComuni As String)

        frm.ListViewConteggi.Items(3).Text = "Comuni totali: " & numComuni
        If DatiInput.CreaDXF = True And DatiInput.CreaShape = True Then
            ' The maximum is recomputed with one step per comune for each output: 10 files, 4
            ' comuni, both outputs and 2 systems give (10 + 2 * 4) * 2 = 36. With neither output
            ' the maximum stays as is. SettaProgBar resets the bar to zero. Non-numeric numComuni
            ' makes CDbl throw to the caller, since no Try is here.
            Me.SettaProgBar(CInt((numFile + 2 * CDbl(numComuni)) * DatiInput.SistemiRif.Count))
        ElseIf DatiInput.CreaDXF = True Or DatiInput.CreaShape = True Then
            Me.SettaProgBar(CInt((numFile + 1 * CDbl(numComuni)) * DatiInput.SistemiRif.Count))
        End If
        frm.Update()
        frm.Visible = True
        frm.Refresh()
    End Sub

    Public Sub AggiornoBarra()
        Try
            frm.ProgBarDurata.Visible = True
            ' Increment stops at Maximum, so extra calls leave the bar full.
            frm.ProgBarDurata.Increment(1)
            frm.Update()
            frm.Visible = True
            frm.Refresh()
        Catch ex As System.Exception
            logger.Error("Errore nell'aggiornamento della barra (funzione AggiornoBarra): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

    Public Sub AggiornoTempo()
        Try
            Dim oraInizioElab As Date
            Dim numCxfTot As String
            Dim numcxf As Integer

            ' The start time is recovered from the label written by PredisposizioneIniziale, so
            ' that label must keep its prefix and date format.
            oraInizioElab = CDate(frm.Lbl_inizioElab.Text.Replace("Inizio elaborazione:", ""))
            ' Both counts are the text after the colon in their ListViewConteggi rows.
            numCxfTot = frm.ListViewConteggi.Items(1).Text.Trim.Substring(frm.ListViewConteggi.Items(1).Text.IndexOf(":") + 1)
            numcxf = CInt(frm.ListViewConteggi.Items(0).Text.Trim.Substring(frm.ListViewConteggi.Items(0).Text.IndexOf(":") + 1))

            If numCxfTot = "" Or oraInizioElab = Nothing Then Exit Sub
            ' A processed count of 0 makes the division in Calcolatempi throw; it is logged there,
            ' and the label then shows the earlier MinTotali.
            Calcolatempi(numcxf, oraInizioElab, CLng(numCxfTot), DatiInput.SistemiRif.Count)
            frm.LblTempoTot.Text = "Durata totale: " & MinTotali
            frm.LblTempoTot.Visible = True
            frm.Update()
            frm.Refresh()
        Catch ex As System.Exception
            logger.Error("Errore nel calcolo delle tempistiche per interfaccia grafica di elaborazione (funzione AggiornoTempo): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the closing line in bold royal blue, turns Btn_Annulla into a centred Chiudi button,
    ''' shows the log link and fills the bar. It then reopens the form modally, so this call returns
    ''' only once the window is closed.
    ''' </summary>
    Public Sub Termine()

        Try

            CaricaLineaRich("ELABORAZIONE TERMINATA!", "", False, True, False)

            frm.Btn_Annulla.Text = "Chiudi"
            frm.Btn_Annulla.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            frm.Btn_Annulla.Visible = True
            frm.LinkLog.Visible = True
            frm.ProgBarDurata.Value = frm.ProgBarDurata.Maximum
            ' ShowDialog refuses a form that is already visible, so it is hidden first.
            frm.Visible = False
            ' Mono's ShowDialog takes the window that was active, this same hidden form, as its
            ' owner and disables it: it is enabled again as it shows, so Chiudi answers.
            AddHandler frm.VisibleChanged, Sub() frm.Enabled = True
            frm.ShowDialog()
            frm.Refresh()
        Catch ex As System.Exception
            logger.Error("Errore nell' interfaccia grafica di elaborazione (funzione Termine): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Estimates from time-of-day strings as seconds per processed file times the total number of
    ''' files, without the reference systems. With 600 s elapsed, 5 files processed and 20 in total,
    ''' 120 * 20 = 2400 s gives '40 min e 0 sec'. The remaining 120 * 15 = 1800 s gives '30 min e 0
    ''' sec'.
    ''' </summary>
    Private Sub tempoTotale(ByVal numcxf As Integer, ByVal OraInizioElab As String, ByVal numeroTotFile As Long)

        'Legge l'orario iniziale (inizio programma) e quello attuale e confronta il numero dei cxf elaborati con quelli da elaborare.
        'Calcola cosi il tempo in secondi da segnare nella progress bar, e lo converte un ore, minuti e secondi.
        Dim TotSecnec As Long
        Dim TempoMin As Long
        Dim TempoOre As Long
        Dim TempoSecTot As Double
        Dim TempoSec As Double
        Dim TotSecTot As Long
        ' TimeString is the current time of day as text, which calcoloSecondi parses back.
        Dim OraAttuale As String = TimeString

        Dim secOraIn As Integer
        Dim secOrafin As Integer

        secOraIn = calcoloSecondi(OraInizioElab)
        secOrafin = calcoloSecondi(OraAttuale)

        TotSecnec = CLng(((secOrafin - secOraIn) / numcxf) * numeroTotFile)
        TempoOre = TotSecnec \ 3600
        TempoMin = (TotSecnec - TempoOre * 3600) \ 60
        TempoSecTot = TotSecnec Mod 60
        If TempoOre = 0 Then
            MinTotali = TempoMin & " min e " & TempoSecTot & " sec"
        Else
            MinTotali = TempoOre & " ore, " & TempoMin & " min e " & TempoSecTot & " sec"
        End If
        TotSecTot = CLng(((secOrafin - secOraIn) / numcxf) * (numeroTotFile - numcxf))
        TempoOre = TotSecTot \ 3600
        TempoMin = (TotSecTot - TempoOre * 3600) \ 60
        TempoSec = TotSecTot Mod 60
        If TempoOre = 0 Then
            MinResidui = TempoMin & " min e " & TempoSec & " sec"
        Else
            MinResidui = TempoOre & " ore, " & TempoMin & " min e " & TempoSec & " sec"
        End If

    End Sub
    ''' <summary>
    ''' Seconds since midnight of the time in orario, ignoring any date part: '01:02:03' gives 3600
    ''' + 120 + 3 = 3723.
    ''' </summary>
    Private Function calcoloSecondi(ByVal orario As String) As Integer
        Dim ore As Integer
        Dim min As Integer
        Dim sec As Integer
        Dim tot As Integer
        ore = Hour(CDate(orario))
        min = Minute(CDate(orario))
        sec = Second(CDate(orario))
        tot = ((ore * 3600) + (min * 60) + sec)
        Return tot
    End Function

    ''' <summary>
    ''' Extrapolates the time per processed file over every file and reference system. With 120 s
    ''' elapsed, 4 files done, 20 files and 2 systems, 30 * 20 * 2 = 1200 s makes MinTotali '00:20'.
    ''' MinResidui is 1200 - 120 = 1080 s, '00:18'. Errors, such as a zero numcxf, are logged and
    ''' leave both strings unchanged.
    ''' </summary>
    Private Sub Calcolatempi(ByVal numcxf As Integer, ByVal OraInizioElab As Date, ByVal numeroTotFile As Long, ByVal NumSistemi As Integer)

        Try
            'Legge l'orario iniziale (inizio programma) e quello attuale e confronta il numero dei cxf elaborati con quelli da elaborare.
            'Calcola cosi il tempo in secondi da segnare nella progress bar, e lo converte un ore, minuti e secondi.
            Dim OraAttuale As Date = Now
            Dim TempoImpiegato As TimeSpan = OraAttuale.Subtract(OraInizioElab)
            Dim TotSecnec As Long

            TotSecnec = CLng((TempoImpiegato.TotalSeconds / numcxf) * numeroTotFile * NumSistemi)
            Dim TempoOre As Long = TotSecnec \ 3600
            Dim TempoMin As Long = (TotSecnec - TempoOre * 3600) \ 60

            Dim DurataTotaleDate As TimeSpan
            Dim TempoResiduo As TimeSpan
            DurataTotaleDate = New TimeSpan(0, 0, CInt(TotSecnec))
            TempoResiduo = DurataTotaleDate.Subtract(TempoImpiegato)
            ' Hours is only the hour component, so whole days drop out: an estimate of 90000 s (25
            ' h) shows as '01:00'.
            MinTotali = String.Format("{0:00}:{1:00}", DurataTotaleDate.Hours, DurataTotaleDate.Minutes)
            MinResidui = String.Format("{0:00}:{1:00}", TempoResiduo.Hours, TempoResiduo.Minutes)
        Catch ex As System.Exception
            logger.Error("Errore nel calcolo tempistiche per interfaccia grafica di elaborazione (funzione Calcolatempi): " & ex.Message & "; " & ex.StackTrace)
        End Try


    End Sub

End Class
End Namespace
