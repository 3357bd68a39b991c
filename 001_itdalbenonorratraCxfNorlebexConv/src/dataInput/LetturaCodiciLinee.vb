' Loads line codes from the XML file at pathXml. Each Linea child of the root supplies an integer
' TipoLinea and TipoTratto, stored at the same index in two parallel arrays. ReturnCodLinee and
' ReturnTratti hand out those arrays after CaricoCodLinee returns True. Any failure, from a
' missing file to a non-numeric value, ends in False rather than an exception.
Imports System.Xml

Namespace dataInput
Public Class LetturaCodiciLinee

    Public pathXml As String
    Private TipoLinea() As Integer
    Private TipoTratto() As Integer

    Public Function CaricoCodLinee() As Boolean
        Dim xDoc As XmlDocument
        Try
            xDoc = ApriXml()
            If PrelevoDati(xDoc) Then
                Return True
            Else
                Return False
            End If
        Catch ex As System.Exception
            Return False
        Finally
            xDoc = Nothing
        End Try

    End Function
    Public Function ReturnCodLinee() As Integer()
        Return TipoLinea
    End Function
    Public Function ReturnTratti() As Integer()
        Return TipoTratto
    End Function

    Private Function ApriXml() As XmlDocument

        Dim xDoc As XmlDocument
        xDoc = New XmlDocument
        ' With no resolver, external DTDs and entities are not fetched while loading.
        xDoc.XmlResolver = Nothing
        Try
            xDoc.Load(pathXml)
            Return xDoc
        Catch ex As System.Exception
            Return Nothing
        Finally
            xDoc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' A Nothing document from ApriXml fails on DocumentElement and returns False. No Linea nodes
    ''' give empty arrays and True; three nodes give arrays indexed 0 to 2. A Linea missing either
    ''' child throws and returns False, leaving the arrays already resized and partly filled.
    ''' </summary>
    Private Function PrelevoDati(ByVal FileLinee As XmlDocument) As Boolean
        Dim Nodi As XmlNodeList
        Dim ndx As Integer = 0

        Dim contenutoFile As XmlElement
        Try
            contenutoFile = FileLinee.DocumentElement
            Nodi = contenutoFile.SelectNodes("Linea")
            ReDim TipoLinea(Nodi.Count - 1)
            ReDim TipoTratto(Nodi.Count - 1)
            For Each nodo As XmlNode In Nodi
                TipoLinea(ndx) = CInt(nodo("TipoLinea").InnerText)
                TipoTratto(ndx) = CInt(nodo("TipoTratto").InnerText)
                ndx += 1

            Next
            Return True
        Catch ex As System.Exception
            Return False
        Finally
            Nodi = Nothing
            contenutoFile = Nothing
        End Try
    End Function

End Class
End Namespace
