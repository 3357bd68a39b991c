' Drives the progress window shown during a batch conversion of CXF files. PredisposizioneIniziale
' must run first, because it creates the form that every other method uses. Counters are kept only
' as "label: number" text in the ListView items. AggiornoNumCxfElaborati and AggiornoTempo parse
' those texts, and the start-time label, back into numbers, so the texts written here and the
' parsing must keep the same layout. The progress bar, the log lines in the RichTextBox and the
' time estimate are updated by the caller during the run, and Termine reopens the same form
' modally at the end.
Imports System.IO

Namespace controllers
Public Class GestioneFormElaboraz

    ''' <summary>
    ''' Created by PredisposizioneIniziale; any call made before it fails on a null form.
    ''' </summary>
    Private frm As FormGenerale
    ''' <summary>
    ''' Estimated total duration as "hh:mm" (or "x ore, y min e z sec" from tempoTotale), shown by
    ''' AggiornoTempo.
    ''' </summary>
    Private MinTotali As String
    Private MinResidui As String
    ''' <summary>
    ''' Character offset where the most recently appended log line begins, so the next
    ''' CaricaLineaRich call can re-select that line and grey it.
    ''' </summary>
    Private start As Integer
    Private numFile As Integer

    Public Sub PredisposizioneIniziale()
        Try
            'setting iniziali form
            frm = New FormGenerale
            frm.ImpostazioniToolStripMenuItem.Visible = False
            frm.MenuStrip1.Visible = False
            frm.GroupConteggi.Visible = True
            frm.GroupImpostazioni.Visible = True
            frm.GroupOperaz.Visible = True
            frm.GroupTempi.Visible = True

            ' AggiornoTempo parses this text back into a Date with the current culture after
            ' removing the label prefix. Changing the format or the prefix breaks the estimate.
            ' Seconds are dropped, so the elapsed time is counted from the start of the minute.
            Dim inizioOra As String = Format(Date.Now, "d MMM yyyy, HH:mm")
            frm.Lbl_inizioElab.Visible = True
            frm.Lbl_inizioElab.Text = "Inizio elaborazione: " & inizioOra
            frm.LblTempoTot.Visible = False

            frm.ProgBarDurata.Visible = False
            frm.Btn_Annulla.Visible = False
            frm.Btn_esegui.Visible = False
            frm.LinkLog.Visible = False

            'settaggio intestazione finale
            frm.RichOperazioni.Clear()
            frm.RichOperazioni.SelectionBullet = True
            ' Written as "Inizializzazione " with a trailing space. CaricaLineaRich trims the
            ' previous line and compares it with this title so that it is greyed like a data line.
            CaricaLineaRich("Inizializzazione", "", True, False, True)


            'settaggio conteggi e imp sistemi di riferimento
            numFile = contafileCXF(My.Settings.PathCXF)
            ' Items 0 to 3 must already exist in the ListView. The number after the colon in items
            ' 0 and 1 is parsed again later.
            frm.ListViewConteggi.Items(0).Text = "CXF elaborati: " & "0"
            frm.ListViewConteggi.Items(1).Text = "CXF totali: " & numFile
            frm.ListViewConteggi.Items(2).Text = "Comuni eseguiti: " & "0"
            frm.ListViewConteggi.Items(3).Text = "Comuni totali: "
            'barra di avanzamento

            SettaProgBar(numFile * My.Settings.SistemiRif.Count)
            frm.PictureBoxCS.Visible = True
            frm.PictureBoxGB.Visible = True
            frm.PictureBoxWG.Visible = True
            ' The settings list holds integers, as written by
            ' GestioneFormImpostazioni.AggiornoConfig, and each one is converted to the enum here.
            ' A system that is not selected keeps its picture box's original image.
            For Each val As talsatorEnums.TipoSistemaRiferimento In My.Settings.SistemiRif
                If val = talsatorEnums.TipoSistemaRiferimento.eCassini Then
                    frm.PictureBoxCS.Image = My.Resources.checkdc
                ElseIf val = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then
                    frm.PictureBoxGB.Image = My.Resources.checkdc
                ElseIf val = talsatorEnums.TipoSistemaRiferimento.eWGS84 Then
                    frm.PictureBoxWG.Image = My.Resources.checkdc
                End If
            Next

            'avvio form
            frm.ToolStripMenuItem1.Enabled = False
            frm.Show()
            frm.Update()
            frm.Refresh()

        Catch ex As Exception
            logger.Error("Errore nella predisposizione interfaccia grafica di elaborazione (funzione PredisposizioneIniziale): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Effettua i primi settaggi della barra di avanzamento.
    ''' (visibile, min, max e step)
    ''' </summary>
    Private Sub SettaProgBar(ByVal numero As Integer)
        ' The bar stays hidden until the first AggiornoBarra call makes it visible.
        Try
            frm.ProgBarDurata.Visible = False
            frm.ProgBarDurata.Minimum = 0
            frm.ProgBarDurata.Maximum = numero
            frm.ProgBarDurata.Value = 0
            frm.ProgBarDurata.Step = 1
        Catch ex As Exception
            logger.Error("Errore nel settaggio della barra dell'interfaccia grafica di elaborazione (funzione SettaProgBar): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Carica nella Rich di log una linea.
    ''' </summary>
    ''' <param name="Titolonero">TRUE per impostare titolo nero altrimenti viene impostato blu</param>
    ''' <param name="TitoloGrosso">TRUE per impostare titolo grassetto altrimenti viene impostato normale</param>
    Public Sub CaricaLineaRich(ByVal titolo As String, ByVal dato As String, ByVal Titolonero As Boolean, ByVal TitoloGrosso As Boolean, ByVal doppioCapo As Boolean)
        frm.RichOperazioni.SelectionBullet = False

        ' Re-selects the previous line, from start to the end of the text. A data line (indent 7),
        ' or the initial "Inizializzazione" title, turns gray, so only the newest entry and the
        ' later titles keep their colour.
        If frm.RichOperazioni.TextLength <> 0 Then
            frm.RichOperazioni.Select(start, frm.RichOperazioni.TextLength)
            If frm.RichOperazioni.SelectionIndent <> 1 Or frm.RichOperazioni.SelectedText.Trim = "Inizializzazione" Then
                frm.RichOperazioni.SelectionColor = Color.Gray
            End If
        End If

        If frm.RichOperazioni.TextLength <> 0 Then
            frm.RichOperazioni.AppendText(vbNewLine)
        End If

        ' Taken before the append, so it marks the first character of the new line.
        start = frm.RichOperazioni.TextLength
        ' When titolo is Nothing, VB string concatenation treats it as empty, so the line is a
        ' space followed by dato.
        frm.RichOperazioni.AppendText(titolo & " " & dato)

        'formattazione del testo
        If titolo IsNot Nothing Then
            frm.RichOperazioni.Select(start, titolo.Length)
            If TitoloGrosso Then
                frm.RichOperazioni.SelectionFont = New Font(frm.RichOperazioni.SelectionFont, FontStyle.Bold)
            End If
            If Titolonero = False Then
                frm.RichOperazioni.SelectionColor = Color.RoyalBlue
            End If
            frm.RichOperazioni.SelectionIndent = 1
            frm.RichOperazioni.SelectionHangingIndent = 1
        Else
            frm.RichOperazioni.Select(start, dato.Length + 2)
            frm.RichOperazioni.SelectionIndent = 7
            frm.RichOperazioni.SelectionHangingIndent = 1
            frm.RichOperazioni.SelectionRightIndent = 1

        End If
        If doppioCapo Then
            ' Raises the text still selected (the title, or the data line) 10 units above the
            ' baseline.
            frm.RichOperazioni.SelectionCharOffset += 10
        End If
        frm.RichOperazioni.ScrollToCaret()
        frm.RichOperazioni.DeselectAll()

        frm.RichOperazioni.Refresh()

        frm.Update()
        frm.Refresh()
    End Sub

    Public Function contafileCXF(ByVal pathInput As String) As Integer
        ' Built outside the Try, so a path the constructor rejects throws to the caller instead of
        ' returning 0.
        Dim f As New DirectoryInfo(pathInput)
        Dim numeroFile As Integer = 0
        Try
            numeroFile = f.GetFiles("*.CXF").Length
            Return numeroFile
        Catch ex As Exception
            logger.Error("Errore nel conteggio file cxf (funzione contafileCXF): " & ex.Message & "; " & ex.StackTrace)
        Finally
            f = Nothing
            ' The Return value is already evaluated, so clearing it here does not change the
            ' result. On an exception, control continues to the Return 0 below.
            numeroFile = 0
        End Try
        Return 0
    End Function

    Public Function contafileMDB(ByVal pathInput As String) As Integer
        Dim f As New DirectoryInfo(pathInput)
        Dim numeroFile As Integer = 0
        Dim cartella As DirectoryInfo

        Try
            ' Starts with the number of CXF files in the folder. When a subfolder named exactly
            ' "DATI" exists, this count is replaced by the number of *.mdb files in the same top
            ' folder.
            numeroFile = f.GetFiles("*.CXF").Length
            Dim dirs() As DirectoryInfo = f.GetDirectories()

            For Each cartella In dirs
                If cartella.Name = "DATI" Then
                    numeroFile = f.GetFiles("*.mdb").Length
                    Exit For
                End If
            Next
            Return numeroFile
        Catch ex As Exception
            logger.Error("Errore nel conteggio file mdb (funzione contafileMDB): " & ex.Message & "; " & ex.StackTrace)
        Finally
            f = Nothing
            numeroFile = 0
        End Try
        Return 0
    End Function

    Public Sub AggiornoNumCxfElaborati()
        ' Parses the number after the first colon and adds 1, for example "CXF elaborati: 3"
        ' becomes "CXF elaborati:4". The missing space is harmless because Trim is applied on the
        ' next parse.
        Dim str As String = frm.ListViewConteggi.Items(0).Text
        str = str.Substring(str.IndexOf(":") + 1)
        Dim val As Integer = CType(str.Trim, Integer) + 1
        frm.ListViewConteggi.Items(0).Text = "CXF elaborati:" + CStr(val)
        frm.Update()
        ' Makes the form visible again if it was hidden.
        frm.Visible = True
        frm.Refresh()
    End Sub
    Public Sub AggiornoNumComuniEseguiti(ByVal numComuni As String)
        ' The value is shown as passed, with no parsing or check.
        frm.ListViewConteggi.Items(2).Text = "Comuni eseguiti: " & numComuni
        frm.Update()
        frm.Visible = True
        frm.Refresh()
    End Sub
    Public Sub AggiornoNumComuniTotali(ByVal numComuni As String)
        frm.ListViewConteggi.Items(3).Text = "Comuni totali: " & numComuni
        frm.Update()
        frm.Visible = True
        frm.Refresh()
    End Sub

    ''' <summary>
    ''' Aggiorna la barra di progresso incrementandola.
    ''' </summary>
    Public Sub AggiornoBarra()
        Try
            frm.ProgBarDurata.Visible = True
            ' ProgressBar.Increment stops at Maximum, so calls beyond files × systems leave the
            ' bar full.
            frm.ProgBarDurata.Increment(1)

            frm.Update()
            frm.Visible = True
            frm.Refresh()
        Catch ex As Exception
            logger.Error("Errore nell'aggiornamento della barra (funzione AggiornoBarra): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

    Public Sub AggiornoTempo()
        Try
            Dim OraInizioElab As Date
            Dim numCxfTot As String
            Dim numCxfElab As Integer
            OraInizioElab = CType(frm.Lbl_inizioElab.Text.Replace("Inizio elaborazione:", ""), Date)
            ' Keeps the text after the colon, for example " 12" from "CXF totali: 12". The index
            ' comes from the untrimmed text, which matches only while the label has no leading
            ' spaces.
            numCxfTot = frm.ListViewConteggi.Items(1).Text.Trim.Substring(frm.ListViewConteggi.Items(1).Text.IndexOf(":") + 1)
            numCxfElab = CType(frm.ListViewConteggi.Items(0).Text.Trim.Substring(frm.ListViewConteggi.Items(0).Text.IndexOf(":") + 1), Integer)

            ' Comparing with Nothing tests for the default Date value.
            If numCxfTot = "" Or OraInizioElab = Nothing Then Exit Sub

            ' With zero processed files the division gives Infinity or NaN, and the conversion in
            ' Calcolatempi throws and is logged.
            Calcolatempi(numCxfElab, OraInizioElab, CType(numCxfTot, Long), My.Settings.SistemiRif.Count)
            frm.LblTempoTot.Text = "Durata totale: " & MinTotali
            frm.LblTempoTot.Visible = True
            frm.Update()
            frm.Refresh()
        Catch ex As Exception
            logger.Error("Errore nel calcolo delle tempistiche per interfaccia grafica di elaborazione (funzione AggiornoTempo): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

    Public Sub Termine()
        Try
            ' A blue, bold title line. The previous entry is greyed by CaricaLineaRich.
            CaricaLineaRich("ELABORAZIONE TERMINATA!", "", False, True, False)
            frm.Btn_Annulla.Text = "Chiudi"
            frm.Btn_Annulla.TextAlign = ContentAlignment.MiddleCenter
            frm.Btn_Annulla.Visible = True
            frm.LinkLog.Visible = True
            frm.ProgBarDurata.Value = frm.ProgBarDurata.Maximum
            ' ShowDialog cannot be called on a form that is already visible, so the form is hidden
            ' first and then reopened modally.
            frm.Visible = False
            ' Mono's ShowDialog takes the window that was active, this same hidden form, as its
            ' owner and disables it: it is enabled again as it shows, so Chiudi answers.
            AddHandler frm.VisibleChanged, Sub() frm.Enabled = True
            ' Blocks until the user closes the window.
            frm.ShowDialog()
            frm.Refresh()

        Catch ex As Exception
            logger.Error("Errore nell' interfaccia grafica di elaborazione (funzione Termine): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Works on time-of-day strings converted to seconds since midnight. For example, a start of
    ''' 10:00:00 gives 36000 s, and a current time of 10:05:00 gives 36300 s. With 5 of 20 files
    ''' done, 300/5×20 = 1200 s gives a total of "20 min e 0 sec", and 300/5×15 = 900 s gives a
    ''' remaining time of "15 min e 0 sec".
    ''' </summary>
    Private Sub tempoTotale(ByVal numcxf As Integer, ByVal OraInizioElab As String, ByVal numeroTotFile As Long)
        Dim OraFinale As String = TimeString

        Dim secOrafin As Integer
        Dim secOraIn As Integer

        Dim secTot As Long
        Dim secTotFile As Long

        Dim oreTotali As Long
        Dim oreResidue As Long
        Dim minutiTotali As Long
        Dim minutiResidui As Long
        Dim secondiTotali As Double
        Dim secondiResidui As Double

        secOraIn = calcoloSecondi(OraInizioElab)
        secOrafin = calcoloSecondi(OraFinale)

        secTot = CLng(((secOrafin - secOraIn) / numcxf) * numeroTotFile)

        oreTotali = secTot \ 3600
        minutiTotali = (secTot - (oreTotali * 3600)) \ 60
        secondiTotali = (secTot Mod 60)

        If oreTotali = 0 Then
            Me.MinTotali = minutiTotali & " min e " & secondiTotali & " sec"
        Else
            MinTotali = oreTotali & " ore, " & minutiTotali & " min e " & secondiTotali & " sec"
        End If

        secTotFile = CLng(((secOrafin - secOraIn) / numcxf) * (numeroTotFile - numcxf))

        oreResidue = secTotFile \ 3600
        minutiResidui = (secTotFile - (oreResidue * 3600)) \ 60
        secondiResidui = (secTotFile Mod 60)

        If oreResidue = 0 Then
            Me.MinResidui = minutiResidui & " min e " & secondiResidui & " sec"
        Else
            MinResidui = oreResidue & " ore, " & minutiResidui & " min e " & secondiResidui & " sec"
        End If
    End Sub

    Private Function calcoloSecondi(ByVal orario As String) As Integer
        ' The string is converted to a DateTime with the current culture, and only hour, minute
        ' and second are kept. For example, "01:02:03" gives 3600 + 120 + 3 = 3723.
        Dim ore As Integer = Hour(CType(orario, DateTime))
        Dim minuti As Integer = Minute(CType(orario, DateTime))
        Dim sec As Integer = Second(CType(orario, DateTime))

        Dim secondi As Integer = (ore * 3600) + (minuti * 60) + sec

        Return secondi
    End Function

    Private Sub Calcolatempi(ByVal numcxf As Integer, ByVal OraInizioElab As Date, ByVal numeroTotFile As Long, ByVal NumSistemi As Integer)
        Try
            Dim OraCorrente As Date = Now
            Dim DurataInizioFine As TimeSpan = OraCorrente.Subtract(OraInizioElab)
            'Calcola i totali
            Dim secondiTotali As Long = CLng(((DurataInizioFine.TotalSeconds) / numcxf) * numeroTotFile * NumSistemi)
            Dim OreTotali As Long = secondiTotali \ 3600
            Dim MinutiTotali As Long = ((secondiTotali - (OreTotali * 3600))) \ 60
            ' CInt throws when the total exceeds the Integer range, and the exception is logged
            ' below.
            Dim DurataTotali As New TimeSpan(0, 0, CInt(secondiTotali))
            'calcola residui
            Dim DurataRimanente As TimeSpan = DurataTotali.Subtract(DurataInizioFine)
            ' Only the Hours and Minutes components of the TimeSpan are shown, so whole days are
            ' dropped. For example, 600 s gives "00:10", and 600 − 120 = 480 s remaining gives
            ' "00:08".
            MinTotali = String.Format("{0:00}:{1:00}", DurataTotali.Hours, DurataTotali.Minutes)
            MinResidui = String.Format("{0:00}:{1:00}", DurataRimanente.Hours, DurataRimanente.Minutes)
        Catch ex As Exception
            logger.Error("Errore nel calcolo tempistiche per interfaccia grafica di elaborazione (funzione Calcolatempi): " & ex.Message & "; " & ex.StackTrace)
        End Try
    End Sub

End Class
End Namespace
