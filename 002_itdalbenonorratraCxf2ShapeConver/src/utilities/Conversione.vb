' Turns a cadastral map code into transformation parameters read from an XML settings document,
' then applies the chosen transformation to a single point. RecuperaParametriOrigini takes the
' comune code from the first four characters of the map code and calls one of two lookups, chosen
' by reference system. The lookup returns an origin code and leaves a method code in the shared
' field metodo. The origin's parameters are then copied into a DatiOrigini. Converti routes on the
' same method codes ("o", "p", "h", "e", "eAf") to a wrapper that feeds the point and parameters
' to a new MetodiTrasformaz, so the code passed to Converti must match the parameters that were
' loaded.
Imports System.Math
Imports MapTools
Imports MapTools.Tools
Imports MapTools.Forms
Imports MapTools.Layers
Imports MapTools.Commands
Imports System.Xml

Namespace utilities
Public Class Conversione
    ''' <summary>
    ''' Shared state between the lookups and RecuperaParametriOrigini: each lookup first clears it,
    ''' then sets it from the chosen XML node, and RecuperaParametriOrigini reads it straight after
    ''' the lookup returns, so it holds only the method of the most recent lookup.
    ''' </summary>
    Dim metodo As String
    ''' <summary>
    ''' File per il log relativo a tutto il comune
    ''' </summary>
    ''' <remarks></remarks>
    Public filelog As Integer

    ''' <summary>
    ''' P must have at least two elements; only P(0) and P(1) are read, and the result is a
    ''' two-element array produced by the selected transformation.
    ''' </summary>
    Public Function Converti(ByVal metodoDaUsare As String, ByVal P() As Double, ByVal Orig As objects.DatiOrigini) As Double()
        Dim X, Y As Double
        ' Coordinate starts as two zeros, so a method code outside the five handled values returns
        ' {0, 0} instead of raising an error.
        Dim Coordinate(1) As Double

        ' Each branch below passes Y (P(1)) as the first argument and X (P(0)) as the second, so
        ' the wrappers' X parameter, and MetTras.Xp, receive P(1).
        X = P(0) : Y = P(1) 'coordinate da SDI senza correzioni per riallineamenti

        'recupera le coordinate trasformate usando il metodo scelto

        If metodoDaUsare = "o" Then
            'sferoidici per elementi lineari
            Coordinate = sferoidiciCB(Y, X, Orig)
        ElseIf metodoDaUsare = "p" Then
            'trasformazione probabilistica
            Coordinate = probabilisticoCB(Y, X, Orig)
        ElseIf metodoDaUsare = "h" Then
            'trasformazione helmert
            Coordinate = helmert(Y, X, Orig)
        ElseIf metodoDaUsare = "e" Then
            'trasformazione emiliana
            Coordinate = emil(Y, X, Orig)
        ElseIf metodoDaUsare = "eAf" Then
            'trasformazione emiliana
            Coordinate = emilAffine(Y, X, Orig)
        End If

        ' The comparisons above are case-sensitive and exact, so "E" or "eaf" falls through to the
        ' zero result.
        Return Coordinate
    End Function

    ''' <summary>
    ''' Associa il codice mappa alla relativa origine per i comuni delle PA,  FE, PC, RA
    ''' </summary>
    ''' <param name="codMap"></param>
    ''' <param name="ImpostazioniOrigini"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Associo_codmappa_origine(ByVal codMap As String, ByVal ImpostazioniOrigini As XmlDocument) As String
        Dim codOrigine As String = Nothing
        ' Cleared so that a comune with no enabled transformation leaves metodo as Nothing and
        ' does not keep the previous map's method.
        metodo = Nothing
        Dim codice_comune As String
        Dim fogliSpeciali As XmlNode
        Dim elencoFogli As XmlNodeList
        Dim elNodi As XmlNodeList
        Dim listaTrasf As XmlNodeList
        Dim nomeComune As XmlNode
        Dim codMapDaCommonDaFoglio As String
        Dim root As XmlElement
        Dim trovato As Boolean
        Dim almenoUnaTr As Boolean

        Try

            ' A map code shorter than four characters makes Substring throw, which the Catch turns
            ' into a logged error and a Nothing result.
            codice_comune = codMap.Substring(0, 4)

            root = ImpostazioniOrigini.DocumentElement
            ' The descendant axis finds the first Comune element at any depth whose codice child
            ' equals the four-character prefix.
            nomeComune = root.SelectSingleNode("descendant::Comune[codice='" & codice_comune & "']")
            ' A missing comune is reported as a warning rather than an error and returns Nothing,
            ' which RecuperaParametriOrigini treats as having no indications.
            If nomeComune Is Nothing Then
                logger.Warn("Non trovato il nome del comune " & codice_comune & " nel file delle origini " & Now)
                PrintLine(filelog, "Non trovato il nome del comune " & codice_comune & " nel file delle origini ")
                Return Nothing
            End If

            ' Selects the first direct child element named fogliSpeciali, or Nothing when there is
            ' none; its presence decides between per-sheet and comune-wide lookup.
            fogliSpeciali = nomeComune("fogliSpeciali")


            If fogliSpeciali Is Nothing Then
                'allora non ci sono fogli speciali bensi le origini per trasformazione (elementi lineari o poligonali)
                listaTrasf = nomeComune.SelectNodes("/DatiOriginiCatastali/Comune[codice='" & codice_comune & "']/trasformazione")
                ' The XPath above is absolute, so it matches only when the document element is
                ' DatiOriginiCatastali, whatever the context node; otherwise the list is empty and
                ' codOrigine stays Nothing.
                almenoUnaTr = False
                ' The first trasformazione marked eseguire = "S" wins, and its codOrigine child,
                ' not origine, gives the origin code; later enabled entries are ignored.
                For Each trasf As XmlNode In listaTrasf
                    ' A trasformazione without an eseguire child throws here and the whole lookup
                    ' returns Nothing through the Catch.
                    If trasf("eseguire").InnerText = "S" Then
                        codOrigine = trasf("codOrigine").InnerText
                        metodo = trasf("metodo").InnerText
                        almenoUnaTr = True
                        logger.Warn("Per il Comune " & codice_comune & " non sono state identificate origini per foglio. Verrà usata l'origine " & codOrigine & "; " & Now)
                        PrintLine(filelog, "Per il Comune " & codice_comune & " non sono state identificate origini per foglio. Verrà usata l'origine " & codOrigine & "; " & Now)
                        Exit For
                    End If
                    almenoUnaTr = False
                Next
            Else
                trovato = False
                almenoUnaTr = False
                ' Each child of fogliSpeciali is treated as a sheet and must have a numero child,
                ' otherwise the lookup throws and returns Nothing.
                elencoFogli = fogliSpeciali.ChildNodes

                For Each foglio As XmlNode In elencoFogli
                    codMapDaCommonDaFoglio = foglio("numero").InnerText
                    ' The sheet number is compared with the whole map code, not the comune prefix,
                    ' using an ordinal, case-sensitive comparison.
                    If codMapDaCommonDaFoglio.Equals(codMap) Then
                        elNodi = foglio.ChildNodes
                        For Each trasf As XmlNode In elNodi
                            ' Unlike the comune-wide loops, children without eseguire are skipped
                            ' here, which lets a sheet mix its numero element with its
                            ' transformation entries.
                            If trasf("eseguire") Is Nothing Then
                                Continue For
                            Else
                                If trasf("eseguire").InnerText = "S" Then
                                    ' Sheet-level entries keep the origin code in an origine
                                    ' child, while comune-level trasformazione entries use
                                    ' codOrigine.
                                    codOrigine = trasf("origine").InnerText
                                    metodo = trasf("metodo").InnerText
                                    trovato = True
                                    Exit For
                                Else
                                    trovato = False
                                    Continue For
                                End If
                            End If
                        Next
                        ' Only the first sheet whose numero matches is examined; if none of its
                        ' entries is enabled, the search stops and falls back to the comune-wide
                        ' entries below.
                        Exit For
                    End If
                Next

                'verifica se sono presenti indicazioni per le trasfromazioni (elementi lineari o poligonali)
                If Not trovato Then
                    ' Fallback used both when no sheet matches and when the matching sheet has no
                    ' enabled entry; it picks the first enabled trasformazione exactly as in the
                    ' branch without special sheets.
                    listaTrasf = nomeComune.SelectNodes("/DatiOriginiCatastali/Comune[codice='" & codice_comune & "']/trasformazione")
                    almenoUnaTr = False
                    For Each trasf As XmlNode In listaTrasf
                        If trasf("eseguire").InnerText = "S" Then
                            codOrigine = trasf("codOrigine").InnerText
                            metodo = trasf("metodo").InnerText
                            almenoUnaTr = True
                            Exit For
                        Else
                            almenoUnaTr = False
                            Continue For
                        End If
                    Next
                End If


            End If

            If logger.IsInfoEnabled Then logger.Info("Origine: " & codOrigine)
            ' The return value is taken here, before Finally runs, so resetting codOrigine in
            ' Finally does not change what the caller receives.
            Return codOrigine
        Catch ex As Exception
            logger.Error("Errore nell'elaborazione del file origini, non trovato il nome dell'origine (funzione Associo_codmappa_origineGB): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelog, "Errore: nell'elaborazione del file origini, non trovato il nome dell'origine: " & ex.Message)
            Return Nothing
        Finally
            ' Clearing locals in Finally affects only this call; metodo is a field and is not
            ' reset, so it keeps the value found above.
            codice_comune = Nothing
            nomeComune = Nothing
            root = Nothing
            fogliSpeciali = Nothing
            codMapDaCommonDaFoglio = Nothing
            codOrigine = Nothing
            trovato = Nothing
            almenoUnaTr = Nothing
            elencoFogli = Nothing
            listaTrasf = Nothing
            elNodi = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Associa il codice mappa alla relativa origine per i comuni della PC in ETRS89/TM33n
    ''' </summary>
    ''' <param name="codMap"></param>
    ''' <param name="ImpostazioniOrigini"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Associo_codmappa_origineWG(ByVal codMap As String, ByVal ImpostazioniOrigini As XmlDocument) As String
        Dim codOrigine As String = Nothing
        ' Cleared for the same reason as in the Gauss-Boaga lookup, so a failure leaves no method
        ' from an earlier map.
        metodo = Nothing
        Dim codice_comune As String
        Dim fogliSpeciali As XmlNode
        Dim elencoFogli As XmlNodeList
        Dim nomeComune As XmlNode
        Dim codMapDaCommonDaFoglio As String
        Dim root As XmlElement
        Dim trovato As Boolean
        Dim origineComune As Boolean

        Try

            ' The comune is again the first four characters of the map code; a shorter code is
            ' handled by the Catch.
            codice_comune = codMap.Substring(0, 4)

            root = ImpostazioniOrigini.DocumentElement
            nomeComune = root.SelectSingleNode("descendant::Comune[codice='" & codice_comune & "']")

            ' There is no check for a missing comune here, so an unknown code makes this line
            ' throw and the Catch logs it as an error and returns Nothing.
            fogliSpeciali = nomeComune("fogliSpeciali")

            ' Without special sheets the origin and method come directly from the comune's own
            ' codOrigine and metodo children, with no eseguire flag involved.
            If fogliSpeciali Is Nothing Then
                codOrigine = nomeComune("codOrigine").InnerText
                metodo = nomeComune("metodo").InnerText
                origineComune = True
            Else
                trovato = False
                origineComune = False
                elencoFogli = fogliSpeciali.ChildNodes

                ' In this layout each sheet carries origine and metodo directly, and the first
                ' sheet whose numero equals the full map code is used.
                For Each foglio As XmlNode In elencoFogli
                    codMapDaCommonDaFoglio = foglio("numero").InnerText
                    If codMapDaCommonDaFoglio.Equals(codMap) Then
                        codOrigine = foglio("origine").InnerText
                        metodo = foglio("metodo").InnerText
                        trovato = True
                        Exit For
                    End If
                Next

                ' When no sheet matches, the comune-wide origin and method apply; a comune lacking
                ' those children throws and ends in the Catch.
                If Not trovato Then
                    codOrigine = nomeComune("codOrigine").InnerText
                    metodo = nomeComune("metodo").InnerText
                    origineComune = True
                End If
            End If

            ' As in the other lookup, Finally runs after the return value is fixed, so the origin
            ' code still reaches the caller.
            Return codOrigine
        Catch ex As Exception
            logger.Error("Errore nell'elaborazione del file origini ETRS89-TM33n per " & codMap & ", non trovato il nome dell'origine (funzione Associo_codmappa_origineWG): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelog, "Errore: nell'elaborazione del file origini ETRS89-TM33n per " & codMap & ", non trovato il nome dell'origine: " & ex.Message)
            Return Nothing
        Finally
            codice_comune = Nothing
            nomeComune = Nothing
            root = Nothing
            fogliSpeciali = Nothing
            codMapDaCommonDaFoglio = Nothing
            codOrigine = Nothing
            trovato = Nothing
            origineComune = Nothing
            elencoFogli = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Controlla che il codice mappa sia presente nelle origini per la GB
    ''' </summary>
    ''' <param name="codMap"></param>
    ''' <param name="File"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaMappaGB(ByVal codMap As String, ByVal File As XmlDocument) As Boolean
        Dim nomeMappa As XmlNode
        Dim root As XmlElement

        Try
            root = File.DocumentElement
            ' Matches a Mappa element anywhere in the document whose codice child equals the full
            ' map code; finding at least one is enough to return True.
            nomeMappa = root.SelectSingleNode("descendant::Mappa[codice='" & codMap & "']")
            ' Both an absent map and a failed query give False, so callers cannot tell the two
            ' apart from the result alone.
            If nomeMappa Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            logger.Error("Errore controllo codice mappa " & codMap & " (funzione ControllaMappaGB): " & ex.Message & "; " & ex.StackTrace)
            Return False
        Finally
            nomeMappa = Nothing
            root = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera i parametri dell'origine associata al codice mappa per la traformazione dalla GB
    ''' </summary>
    ''' <param name="codMap"></param>
    ''' <param name="ImpostazioniOrigini"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaParametriOrigini(ByVal codMap As String, ByVal ImpostazioniOrigini As XmlDocument, ByVal sistRif As talsatorEnums.TipoSistemaRiferimento) As objects.DatiOrigini
        Dim nomeTraf As String
        Dim origine As XmlNode
        Dim Info As New objects.DatiOrigini
        Dim sceltoMetodo As String
        Dim codOrigine As String
        Dim root As XmlElement
        Dim origineValida As Boolean
        Try

            ' Starting from Nothing lets a reference system with no lookup fall through to the
            ' no-indications warning.
            codOrigine = Nothing
            ' Each reference system has its own lookup. Any other sistRif leaves codOrigine
            ' Nothing and falls through to the warning branch.
            If sistRif = talsatorEnums.TipoSistemaRiferimento.eGaussBoaga Then
                codOrigine = Associo_codmappa_origine(codMap, ImpostazioniOrigini)
            ElseIf sistRif = talsatorEnums.TipoSistemaRiferimento.eWGS84 Then
                codOrigine = Associo_codmappa_origineWG(codMap, ImpostazioniOrigini)
            End If

            'in trasformaz inserisce il codice metodo ma anche nella variabile metodo memorizza il codice
            sceltoMetodo = metodo
            ' metodo is read right after the lookup, so the two calls must stay in this order; a
            ' failed lookup sets it to Nothing.
            Info.metodo = metodo

            'Apre il file per assegnare i parametri della trasformazione

            If codOrigine = Nothing Then
                ' In Visual Basic, comparing a String with Nothing using = is also True for an
                ' empty string, so an empty origin code counts as invalid too.
                origineValida = False
            Else
                origineValida = True
            End If

            If origineValida Then
                root = ImpostazioniOrigini.DocumentElement
                ' The origin code selects an Origine element anywhere in the document; a code with
                ' no matching element gives the "Attenzione1" warning and Nothing.
                origine = root.SelectSingleNode("descendant::Origine[codice='" & codOrigine & "']")
                If origine Is Nothing Then
                    'se entra qua il comune non è nell'elenco delle origini
                    logger.Warn(" Impossibile identificare il codice dell'origine con i parametri di trasformazione " & codMap)
                    PrintLine(filelog, "Attenzione1: Impossibile identificare il codice dell'origine con i parametri di trasformazione: controllare xml")
                    Return Nothing
                Else
                    ' The method code decides which child elements of the origin are read. Any
                    ' missing element throws, and the Catch returns Nothing instead of a
                    ' half-filled object.
                    If sceltoMetodo = "o" Then
                        'metodo sferoidici Di Filippo per elementi lineari
                        nomeTraf = "Di Filippo attraverso elementi sferoidici"
                        ' The XML names lauB and lauH are stored in loB and loH.
                        Info.N = origine("Nord").InnerText
                        Info.E = origine("Est").InnerText
                        Info.fiB = origine("fiB").InnerText
                        Info.loB = origine("lauB").InnerText
                        Info.fiH = origine("fiH").InnerText
                        Info.loH = origine("lauH").InnerText
                        Info.RoB = origine("RoB").InnerText
                        Info.RoH = origine("RoH").InnerText
                    ElseIf sceltoMetodo = "p" Then
                        'metodo di Di Filippo per elementi poligonali con regressione
                        nomeTraf = "Di Filippo attraverso procedure probabilistiche"
                        Info.N = origine("Nord").InnerText
                        Info.E = origine("Est").InnerText
                        Info.r = origine("r").InnerText
                        Info.S = origine("s").InnerText
                        Info.t = origine("t").InnerText
                        Info.sigma = origine("sigma").InnerText
                        Info.T1 = origine("T1").InnerText
                        Info.T2 = origine("T2").InnerText
                        Info.RoB = origine("RoB").InnerText
                        Info.RoH = origine("RoH").InnerText
                    ElseIf sceltoMetodo = "h" Then
                        nomeTraf = "Helmert"
                        ' For Helmert, the shared fields N, E, fiB, loB, fiH, loH, RoB and RoH are
                        ' read from elements with an _Origine suffix, alongside the seven
                        ' parameters T1 to T3, S and R1 to R3.
                        Info.N = origine("Nord_Origine").InnerText
                        Info.E = origine("Est_Origine").InnerText
                        Info.fiB = origine("fiB_Origine").InnerText
                        Info.loB = origine("lauB_Origine").InnerText
                        Info.fiH = origine("fiH_Origine").InnerText
                        Info.loH = origine("lauH_Origine").InnerText
                        Info.RoB = origine("RoB_Origine").InnerText
                        Info.RoH = origine("RoH_Origine").InnerText
                        Info.T1 = origine("T1").InnerText
                        Info.T2 = origine("T2").InnerText
                        Info.T3 = origine("T3").InnerText
                        Info.S = origine("S").InnerText
                        Info.R1 = origine("R1").InnerText
                        Info.R2 = origine("R2").InnerText
                        Info.R3 = origine("R3").InnerText
                    ElseIf sceltoMetodo = "e" Then
                        'metodo ricomposizione emiliana conforme
                        nomeTraf = "Ricomposizione-conforme"
                        Info.T1e = origine("T1e").InnerText
                        Info.T2e = origine("T2e").InnerText
                        Info.Se = origine("Se").InnerText
                        Info.R1e = origine("R1e").InnerText
                        Info.R2e = origine("R2e").InnerText
                    ElseIf sceltoMetodo = "eAf" Then
                        nomeTraf = "Ricomposizione-affine"
                        Info.T1e = origine("T1e").InnerText
                        Info.T2e = origine("T2e").InnerText
                        Info.SeX = origine("SeX").InnerText
                        Info.SeY = origine("SeY").InnerText
                        Info.Sband = origine("Sband").InnerText
                        Info.R1e = origine("R1e").InnerText
                        Info.R2e = origine("R2e").InnerText
                    End If

                    ' With a method code not handled above, nomeTraf stays Nothing and only the
                    ' method, origin code, l2B and da are set, yet the object is still returned.
                    Info.nomeTrasformazione = nomeTraf
                    Info.codiceOrigine = codOrigine
                    'la latitudine punto B rispetto al meridiano di Greenwich è comune a tutte le origini 
                    Info.l2B = convesgradi(6, 4, 44.208)

                    Info.da = convesgradi(0, 0, 5.067)

                    ' Returning Info fixes the reference before Finally sets the local to Nothing,
                    ' so the caller still gets the filled object.
                    Return Info
                End If

            Else
                logger.Warn("Impossibile identificare i parametri della trasformazione " & codMap & "per mancanza di indicazioni")
                PrintLine(filelog, "Attenzione1: Impossibile identificare i parametri della trasformazione " & codMap & " per mancanza di indicazioni")
                Return Nothing
            End If

        Catch ex As Exception
            logger.Error("Errore nell'elaborazione del file origini, non trovati i parametri della trasformazione " & codMap & " (funzione RecuperaParametriOrigini): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelog, "Errore: nell'elaborazione del file origini, non trovati i parametri della trasformazione " & codMap & " " & ex.Message)
            Return Nothing
        Finally
            Info = Nothing
            sceltoMetodo = Nothing
            origineValida = Nothing
            codOrigine = Nothing
            nomeTraf = Nothing
            origine = Nothing
            root = Nothing
        End Try
    End Function

#Region "Metodi di trasformazione da Gauss Boaga a WGS84Est con metodo diretto"
    ''' <summary>
    ''' Metodo di trasformazione Sferoidici
    ''' </summary>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    ''' <param name="InfoOrigini"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function sferoidiciCB(ByVal X As Double, ByVal Y As Double, ByVal InfoOrigini As objects.DatiOrigini) As Double()
        ' A new MetodiTrasformaz is created for each point, so no state from a previous conversion
        ' carries over; it also gets the comune log file number.
        Dim MetTras As New MetodiTrasformaz
        MetTras.filelogcomune = Me.filelog
        ' X here holds P(1) from Converti and Y holds P(0), because of the argument order used
        ' there.
        MetTras.Xp = X : MetTras.Yp = Y
        MetTras.InfoOrigini = InfoOrigini

        Return MetTras.Conversione_sferoidiciCB
    End Function

    ''' <summary>
    ''' Metodo di trasformazioneProbabilistico
    ''' </summary>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    ''' <param name="InfoOrigini"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function probabilisticoCB(ByVal X As Double, ByVal Y As Double, ByVal InfoOrigini As objects.DatiOrigini) As Double()
        Dim MetTras As New MetodiTrasformaz
        MetTras.filelogcomune = Me.filelog
        MetTras.Xp = X : MetTras.Yp = Y
        MetTras.InfoOrigini = InfoOrigini

        Return MetTras.Conversione_probabilisticoCB
    End Function

    ''' <summary>
    ''' Metodo di trasformazioneHelmert
    ''' </summary>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    ''' <param name="InfoOrigini"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function helmert(ByVal X As Double, ByVal Y As Double, ByVal InfoOrigini As objects.DatiOrigini) As Double()
        ' Unlike the other wrappers, this one does not assign filelogcomune before converting.
        Dim MetTras As New MetodiTrasformaz
        MetTras.Xp = X : MetTras.Yp = Y
        MetTras.InfoOrigini = InfoOrigini

        Return MetTras.Conversione_helmert
    End Function

    ''' <summary>
    ''' Trasformazione emiliana
    ''' </summary>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    ''' <param name="InfoOrigini"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function emil(ByVal X As Double, ByVal Y As Double, ByVal InfoOrigini As objects.DatiOrigini) As Double()
        Dim MetTras As New MetodiTrasformaz
        MetTras.filelogcomune = Me.filelog
        MetTras.Xp = X : MetTras.Yp = Y
        MetTras.InfoOrigini = InfoOrigini

        Return MetTras.Conversione_emiliano
    End Function

    ''' <summary>
    ''' Trasformazione emiliana Affine
    ''' </summary>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    ''' <param name="InfoOrigini"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function emilAffine(ByVal X As Double, ByVal Y As Double, ByVal InfoOrigini As objects.DatiOrigini) As Double()
        Dim MetTras As New MetodiTrasformaz
        MetTras.filelogcomune = Me.filelog
        MetTras.Xp = X : MetTras.Yp = Y
        MetTras.InfoOrigini = InfoOrigini

        Return MetTras.Conversione_emiliano_Affine
    End Function
#End Region

    'FUNZIONI PER CONVERSIONI SEXAGESIMALI

    Private Function convesgradi(ByVal gradi As Integer, ByVal primi As Integer, ByVal secondi As Double) As Double
        ' For example, (0, 30, 0) gives 0.5 degrees.
        convesgradi = gradi + primi / 60 + secondi / 3600
        ' Acos(-1) is π, so the degree total becomes radians; for example (1, 30, 36) gives 1 +
        ' 0.5 + 0.01 = 1.51 degrees, about 0.026354 radians.
        convesgradi = convesgradi * Acos(-1) / 180
    End Function

End Class
End Namespace
