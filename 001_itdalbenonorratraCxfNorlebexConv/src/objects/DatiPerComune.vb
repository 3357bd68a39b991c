' Working state for one municipality, passed across the processing. It holds CSV paths, the origin
' and grid XML documents, metadata and report dictionaries, the line and type filters, and the
' InfoMDB database list. Collection fields start as Nothing and must be created by whoever fills
' them.
Imports System.Collections.Specialized
Imports System.Xml

Namespace objects

    Public Class DatiPerComune

        Public FileLOG As Integer
        Public PathCsv As String
        Public pathcsvCompless As String
        Public XmlOriginiComune As XmlDocument
        Public XmlFogliGB As System.Xml.XmlDocument
        Public ListMetadata As System.Collections.Specialized.ListDictionary
        Public PathDirCXFnew As String
        Public Censuario As Boolean
        Public TutteTab As Boolean
        Public TipiTratto() As Integer
        Public TipiLinea() As Integer
        Public ListaConfronti As ArrayList

        Public ListaReportCsv As System.Collections.Specialized.ListDictionary

        Public MDb As System.Collections.Generic.List(Of InfoMDB)

        Public iLen6 As Integer
        Public i_codS As Integer
        Public i_codA As Integer
    End Class
End Namespace
