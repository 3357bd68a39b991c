Imports log4net
Imports System.Xml
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects

Namespace business
''' <summary>
''' Loads each municipality's homogeneous areas and sheets from GestioneAreeOmogenee.xml in the
''' common application data folder.
''' </summary>
Public Class GestioneAreeOmogeneeCS
#Region "parametri"

    Dim path_AreeOmog As String

#End Region
#Region "funzioni e sub"
    Public Function RicavaAreeOmogenee() As ListDictionary
        Dim fileComuneAreeOmog As XmlDocument
        Dim listaAreeOmogenee As ListDictionary = Nothing
        Try
            path_AreeOmog = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Dalbeno\Cxf2ShapeConverter\GestioneAreeOmogenee.xml"

            fileComuneAreeOmog = ApriAreeOmog()

            ' A missing or unreadable file returns Nothing, the same result as a parse error.
            If fileComuneAreeOmog IsNot Nothing Then
                listaAreeOmogenee = DeterminaAree(fileComuneAreeOmog)
            End If

            Return listaAreeOmogenee

        Catch ex As System.Exception
            logger.Error("Errore caricamento dati aree omogenee (funzione RicavaAreeOmogenee): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            listaAreeOmogenee = Nothing
            fileComuneAreeOmog = Nothing
        End Try
    End Function
    Private Function ApriAreeOmog() As XmlDocument
        Dim fileAreeOmog As XmlDocument
        Dim xmlSrc As String

        If logger.IsInfoEnabled Then
            logger.Info("Apertura file Aree omogenee " & path_AreeOmog & "; " & Now)
        End If
        Try
            fileAreeOmog = New XmlDocument()
            fileAreeOmog.XmlResolver = Nothing
            ' Loaded as a file URI. With XmlResolver set to Nothing, external DTDs and entities
            ' are not fetched.
            xmlSrc = "file:///" & path_AreeOmog
            fileAreeOmog.Load(xmlSrc)
            Return fileAreeOmog
        Catch ex As System.Exception
            logger.Error("Errore Apertura file Aree omogenee " & path_AreeOmog & " (funzione ApriAreeOmog): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a map from Codice to a List(Of InfoAreaOmogeneaCS), with one entry per Parte in
    ''' document order.
    ''' </summary>
    Private Function DeterminaAree(ByVal file As XmlDocument) As ListDictionary
        Dim fileComune As XmlElement
        Dim listaAree As XmlNodeList
        Dim infoAreaRoot As XmlNode
        Dim comune As XmlNode
        Dim SingoloArea As XmlNode
        Dim listaFogli As XmlNodeList
        Dim foglio As XmlNode
        Dim i As Integer = 0
        Dim codiceComune As String
        Dim infoAreaOmogenea As InfoAreaOmogeneaCS
        Dim listaPartiPerComune As ListDictionary
        Dim listaInfoAreeOmog As List(Of InfoAreaOmogeneaCS)
        Dim numeroMaxParti As Integer

        If logger.IsInfoEnabled Then
            logger.Info("Caricamento dati Aree omogenee " & path_AreeOmog & "; " & Now)
        End If
        'definisco lista aree raggruppate
        listaPartiPerComune = New ListDictionary
        fileComune = file.DocumentElement
        Try

            ' descendant:: finds Comune elements at any depth under the root.
            listaAree = fileComune.SelectNodes("descendant::Comune")

            If listaAree IsNot Nothing Then

                For Each comune In listaAree
                    listaInfoAreeOmog = New List(Of InfoAreaOmogeneaCS)

                    ' listaAree is reused for the Parte nodes. The outer For Each already took its
                    ' collection when it started, so every Comune is still visited.
                    listaAree = comune.SelectNodes("Parte")
                    'ottiene il numero di parti del comune
                    numeroMaxParti = comune.Item("Numero_Parti").InnerText
                    'ricava il codice comune
                    codiceComune = comune.Item("Codice").InnerText
                    'ottiene tutte le parti del comune
                    For Each SingoloArea In listaAree
                        infoAreaOmogenea = New InfoAreaOmogeneaCS

                        ' Numero and CSF are required. If either element is missing, a null
                        ' reference ends the whole load with Nothing.
                        infoAreaOmogenea.NomeArea = SingoloArea.Item("Numero").InnerText

                        infoAreaOmogenea.nomeCSF = SingoloArea.Item("CSF").InnerText

                        'ottiene lista fogli esportati
                        infoAreaRoot = SingoloArea.Item("Fogli")

                        'solo se sono stati esportati fogli
                        If infoAreaRoot IsNot Nothing Then

                            Dim fogliRiferiti As New ArrayList

                            'recupera elenco dei fogli del comune
                            listaFogli = infoAreaRoot.ChildNodes
                            For Each foglio In listaFogli
                                ' The text of every child of Fogli is taken as a sheet, whatever
                                ' the child element is called.
                                fogliRiferiti.Add(foglio.InnerText)
                            Next
                            'inserisco le info dell'area omogenea rispetto ad uno specifico sistema di riferimento (queste sono tutte e 2 le info che mi servono 
                            'ad assegnare le parti comunali giuste nelle tratte varchi). Inoltre un comune, in ogni sistema di riferimento, DEVE essere univocamente conosciuto 
                            infoAreaOmogenea.ListaCXF = fogliRiferiti
                        End If

                        listaInfoAreeOmog.Add(infoAreaOmogenea)

                    Next
                    'popolo una mappa sulla cui chiave è il codice comune e sul cui valore c'è tt la lista di aree in cui è divisa.
                    listaPartiPerComune.Add(codiceComune, listaInfoAreeOmog)
                Next
            End If

            Return listaPartiPerComune

        Catch ex As System.Exception
            logger.Error("Errore caricamento dati Aree omogenee " & path_AreeOmog & " (funzione ApriAreeOmog): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            listaFogli = Nothing
            foglio = Nothing
            infoAreaRoot = Nothing
            comune = Nothing
            listaAree = Nothing
            SingoloArea = Nothing
            i = Nothing
            infoAreaOmogenea = Nothing
            fileComune = Nothing
            numeroMaxParti = Nothing
        End Try
    End Function
#End Region
End Class
End Namespace
