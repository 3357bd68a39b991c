' Turns a municipality code into a name usable in folder and file names, looking it up either in
' an .mdb database through OleDb or in an XML file. Both files sit in the configuration folder
' returned by getPathCartellaConfig. Each lookup replaces spaces, slashes and backslashes with
' underscores and appends "_" plus the code, so "Villa Nuova/Borgo" with code "X999" gives
' "Villa_Nuova_Borgo_X999". Failures are logged and return Nothing. The XML lookup needs
' RicavaNomeCOMUNExml to set the path field before it calls ApriXmlCodici and CercoComuneXML.
Imports System.Collections
Imports System.Data.OleDb
Imports System
Imports System.Data.OleDb.OleDbDataAdapter
Imports System.Xml
Imports System.IO

Imports log4net
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities

Namespace business
Public Class RicercaNomeComune

    ''' <summary>
    ''' Set by RicavaNomeCOMUNExml and read by ApriXmlCodici and CercoComuneXML for loading and
    ''' logging, so those two depend on it having been set first.
    ''' </summary>
    Private PathXMLCodiciComuni As String

    ''' <summary>
    ''' Takes the COMUNE value of the first row returned for the code, skipping rows whose
    ''' ANNOTAZION is filled. The code is embedded as a SQL literal, with each apostrophe doubled.
    ''' </summary>
    Public Function RicavaNomeCOMUNEmdb(ByRef codcomune As String) As String
        Dim gestAdo As GestioneAdo = New GestioneAdo()
        Dim connCod As OleDbConnection
        Dim listaResQ As ArrayList
        Dim nomecom As String
        Dim PathMDBCodiciComuni As String
        Dim sSql As String
        Try
            PathMDBCodiciComuni = getPathCartellaConfig() & "\CodiciComuni.mdb"

            sSql = "SELECT COMUNE FROM FRIULI WHERE NAZIONALE='" & Replace(codcomune, "'", "''") & "' AND ANNOTAZION IS NULL"

            connCod = gestAdo.openAdo(PathMDBCodiciComuni)
            listaResQ = gestAdo.LetturaDato(sSql, connCod, "COMUNE")
            If listaResQ.Count > 1 Then
            End If
            ' The results are already in the ArrayList, so the connection can be closed before
            ' they are used.
            connCod.Close()

            ' When no row matched, indexing an empty ArrayList throws ArgumentOutOfRangeException,
            ' and the catch returns Nothing.
            nomecom = listaResQ(0)
            nomecom = nomecom.Replace(" ", "_")
            nomecom = nomecom.Replace("/", "_")
            nomecom = nomecom.Replace("\", "_")
            nomecom = nomecom & "_" & codcomune
            Return nomecom
        Catch ex As Exception
            ' connCod is still Nothing if openAdo itself threw, hence the check before closing.
            If connCod IsNot Nothing Then connCod.Close()
            logger.Error("Errore nella definizione del nome esteso del comune (funzione RicavaNomeCOMUNE): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            gestAdo = Nothing
            connCod = Nothing
            listaResQ = Nothing
        End Try
    End Function

    Public Function RicavaNomeCOMUNExml(ByRef codcomune As String) As String
        Dim XmlCodici As XmlDocument
        Dim nomecom As String
        Try
            ' Must be assigned before the helpers run, because both of them read this field.
            PathXMLCodiciComuni = getPathCartellaConfig() & "\CodiciComuni.xml"
            ' Apro il file xml CodiciComuni
            XmlCodici = ApriXmlCodici()
            If XmlCodici Is Nothing Then
                Return Nothing
            End If
            nomecom = CercoComuneXML(XmlCodici, codcomune)
            ' When the code is not found, nomecom stays Nothing and is returned unchanged, with no
            ' suffix added.
            If Not (nomecom Is Nothing) Then
                nomecom = nomecom.Replace(" ", "_")
                nomecom = nomecom.Replace("/", "_")
                nomecom = nomecom.Replace("\", "_")
                nomecom = nomecom & "_" & codcomune
            End If

            Return nomecom
        Catch ex As Exception
            logger.Error("Errore nella definizione del nome esteso del comune (funzione RicavaNomeCOMUNExml): " & ex.Message & "; " & ex.StackTrace)

            Return Nothing
        Finally
            XmlCodici = Nothing
            nomecom = Nothing
        End Try
    End Function

    Private Function ApriXmlCodici() As XmlDocument
        Dim strappo As String
        Dim xmlCodici As XmlDocument
        If logger.IsInfoEnabled Then logger.Info("Apertura file codici comuni " & PathXMLCodiciComuni & "; " & Now())

        Try
            xmlCodici = New XmlDocument()
            xmlCodici.XmlResolver = Nothing
            strappo = "file:///" & PathXMLCodiciComuni
            xmlCodici.Load(strappo)
            Return xmlCodici
        Catch ex As Exception
            logger.Error("Errore Apertura file xml CodiciComuni" & PathXMLCodiciComuni & " (funzione ApriXmlCodici): " & ex.Message & "; " & ex.StackTrace)


            Return Nothing
        End Try
    End Function

    Private Function CercoComuneXML(ByVal file As XmlDocument, ByVal codcomune As String) As String
        Dim maincatNode As XmlElement
        Dim detailNode As XmlNode
        Dim appoggio As String
        If logger.IsInfoEnabled Then logger.Info("Ricerca codice comune in xml " & PathXMLCodiciComuni & "; " & Now())

        maincatNode = file.DocumentElement

        Try
            ' The descendant axis matches COMUNE elements at any depth below the root whose CODICE
            ' child equals the code exactly. Only the first match in document order is used.
            detailNode = maincatNode.SelectSingleNode("descendant::COMUNE[CODICE='" & codcomune & "']")
            If detailNode Is Nothing Then
                logger.Warn("Non trovato il nome del comune " & codcomune & " nel file CodiciComuni.xml " & Now())
                Return Nothing
            End If
            appoggio = detailNode("NOME").InnerText
            Return appoggio
        Catch ex As Exception
            logger.Error("Errore caricamento ricerca codice comune " & codcomune & " (funzione CercoComuneXML): " & ex.Message & "; " & ex.StackTrace)

            Return Nothing
        Finally
            detailNode = Nothing
            maincatNode = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Joins the common application-data folder with a fixed two-level subfolder and adds no
    ''' trailing separator, so callers add "\" plus the file name. It does not check whether the
    ''' folder exists.
    ''' </summary>
    Public Function getPathCartellaConfig() As String
        Dim pathCartellaConfig As String
        Dim cartellaDati As String
        Dim cartellaDocumenti As String
        Try
            'prendo cartella common dati e documenti.
            cartellaDati = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            cartellaDocumenti = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            pathCartellaConfig = cartellaDati & "\Dalbeno\Cxf2ShapeConverter"
            Return pathCartellaConfig
        Catch ex As Exception
            Return Nothing
        Finally
            cartellaDati = Nothing
            cartellaDocumenti = Nothing
            pathCartellaConfig = Nothing
        End Try
    End Function



End Class
End Namespace
