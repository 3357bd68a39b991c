Imports System.Xml
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects

Namespace business
Public Class GestioneAreeOmogeneeCS

    ''' <summary>
    ''' Set on every call to RicavaAreeOmogenee. ApriAreeOmog and DeterminaAree read it, so they
    ''' must run after that assignment.
    ''' </summary>
    Private path_AreeOmog As String '<appDataFolder>\Dalbeno\CxfNorlebexConverter\GestioneAreeOmogenee.xml

    ''' <summary>
    ''' Ricava la lista delle aree omogenee da analizzare
    ''' la lettura del file xml che contiene le aree omogenee da prendere in esame avviene solo uan volta
    ''' </summary>
    ''' <returns>ListDictionary(key:comune, value:List(Of InfoAreaOmogeneaCS))</returns>
    Public Function RicavaAreeOmogenee() As ListDictionary

        Dim file As XmlDocument
        Dim appoAree As ListDictionary = Nothing

        Try
            'recupera il path della lista del file che contiene l'elenco delle aree omogenee
            path_AreeOmog = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) _
                  & "\Dalbeno\CxfNorlebexConverter\GestioneAreeOmogenee.xml"


            'apre il file xml
            file = ApriAreeOmog()
            ' When the file cannot be opened the result is Nothing, as for a parse error, not an
            ' empty dictionary.
            If Not file Is Nothing Then
                appoAree = DeterminaAree(file)
            End If

            Return appoAree

        Catch ex As Exception
            logger.Error("Errore caricamento dati aree omogenee (funzione RicavaAreeOmogenee): " & ex.Message() & "; " & ex.StackTrace())
            Return Nothing
        Finally
            appoAree = Nothing
            file = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Apre il file da prendere in esame effettuandone il caricamento sull'oggetto
    ''' XmlDocument.
    ''' La gestione dei possibili errori, quali permessi di accesso insufficienti o simili, è effettuata
    ''' dalle funzioni chiamanti.
    ''' </summary>
    ''' <returns>L'XmlDocument relativo al file aperto o NULL in caso di errore.</returns>
    Private Function ApriAreeOmog() As XmlDocument
        Dim fileAreeOmog As XmlDocument
        Dim percorsoFile As String

        If (logger.IsInfoEnabled) Then logger.Info("Apertura file Aree omogenee " & path_AreeOmog & "; " & Now)

        Try
            fileAreeOmog = New XmlDocument()
            ' The local path is passed to Load as a file URI.
            percorsoFile = "file:///" + path_AreeOmog
            fileAreeOmog.Load(percorsoFile)
            Return fileAreeOmog

        Catch ex As Exception
            logger.Error("Errore Apertura file Aree omogenee " & path_AreeOmog & " (funzione ApriAreeOmog): " & ex.Message() & "; " & ex.StackTrace())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Determina le aree omogenee di ogni comune.
    ''' </summary>
    ''' <param name="file">L'XmlDocument nel quale si stanno cercando le aree</param>
    ''' <returns>Il valore di ListDictionary(key "COMUNE", value List(Of InfoAreaOmogeneaCS)" oppure "null" nel caso di errore</returns>
    Private Function DeterminaAree(ByVal file As XmlDocument) As ListDictionary

        Dim nodoFoglioXML As XmlNode
        Dim areeXML As XmlNodeList
        Dim fogliXML As XmlNodeList
        Dim nodoParteXML As XmlNodeList

        If (logger.IsInfoEnabled) Then logger.Info("Caricamento dati Aree omogenee " & path_AreeOmog & "; " & Now)

        Dim indice As Integer = 0

        Dim aree As New ListDictionary

        'Recupera l'elemento document (root node) dell'xml
        Dim root As XmlElement = file.DocumentElement

        Try

            'Restituisce tutti i nodi COMUNE
            areeXML = root.SelectNodes("descendant::Comune")

            'Verifica se ci sono aree omogenee
            If (areeXML IsNot Nothing) Then

                'Esaminiamo tutte le aree contenute in nodi parte

                For Each nodoAreaXML As XmlNode In areeXML
                    ' A Comune without Parte nodes is still stored, with an empty list.
                    Dim listaArea As New List(Of objects.InfoAreaOmogeneaCS) 'Lista che conterrà il risultato

                    'recuper i nodi PARTE
                    nodoParteXML = nodoAreaXML.SelectNodes("Parte")
                    ' Numero_Parti must exist and be an integer, otherwise the conversion throws
                    ' and the whole load returns Nothing. Its value does not limit how many Parte
                    ' nodes are read.
                    Dim mumeroParti As Integer = CType(nodoAreaXML.Item("Numero_Parti").InnerText, Integer)
                    ' Codice is the dictionary key. If it is missing, or the same code appears in
                    ' another Comune, this step or the Add below throws and the whole load returns
                    ' Nothing.
                    Dim codice As String = nodoAreaXML.Item("Codice").InnerText
                    For Each nodoParXML As XmlNode In nodoParteXML
                        Dim infoAreaOmogenea As New objects.InfoAreaOmogeneaCS

                        ' Numero and CSF are required in every Parte. If either is missing, the
                        ' load throws.
                        infoAreaOmogenea.NomeArea = nodoParXML.Item("Numero").InnerText
                        infoAreaOmogenea.nomeCSF = nodoParXML.Item("CSF").InnerText

                        'recupera i nomi dei fogli
                        nodoFoglioXML = nodoParXML.Item("Fogli")
                        ' Fogli is optional. Without it ListaCXF keeps its default.
                        If nodoFoglioXML IsNot Nothing Then

                            Dim listaFoglio As New ArrayList

                            'Processa tutti i fogli contenuti nell'area omogenea
                            fogliXML = nodoFoglioXML.ChildNodes
                            ' Every child counts as a sheet, whatever its element name.
                            For Each nodoFogliXML As XmlNode In fogliXML
                                listaFoglio.Add(nodoFogliXML.InnerText)
                            Next
                            infoAreaOmogenea.ListaCXF = listaFoglio
                        End If

                        listaArea.Add(infoAreaOmogenea)
                    Next

                    'Inserisce l'elenco delle aree omogenee nel dizionario sulla base del comune
                    aree.Add(codice, listaArea)
                Next
            End If

            Return aree

        Catch ex As Exception
            logger.Error("Errore caricamento dati Aree omogenee " & path_AreeOmog & " (funzione ApriAreeOmog): " & ex.Message() & "; " & ex.StackTrace())
            Return Nothing
        Finally
            fogliXML = Nothing
            nodoFoglioXML = Nothing
            indice = Nothing
            aree = Nothing
            areeXML = Nothing
            nodoParteXML = Nothing
            root = Nothing
        End Try
    End Function

End Class
End Namespace
