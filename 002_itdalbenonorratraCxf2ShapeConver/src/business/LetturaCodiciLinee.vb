' Loads pairs of line codes from an XML file into two parallel integer arrays. pathXml must be set
' before CaricoCodLinee, which opens the document and fills the arrays. ReturnCodLinee and
' ReturnTratti then hand out the arrays, where index i of each comes from the same Linea element.
Imports System.Xml

Namespace business
Public Class LetturaCodiciLinee
    Public pathXml As String
    Private TipoLinea() As Integer
    Private TipoTratto() As Integer

    Public Function CaricoCodLinee() As Boolean
        Dim FileLinee As XmlDocument
        Try
            FileLinee = ApriXml()

            ' If loading failed, FileLinee is Nothing and PrelevoDati returns False from its own
            ' Catch.
            If PrelevoDati(FileLinee) Then
                Return True
            Else
                Return False
            End If

        Catch ex As System.Exception
            Return False
        Finally
            FileLinee = Nothing
        End Try
    End Function
    Public Function ReturnCodLinee() As Integer()
        Return TipoLinea
    End Function
    Public Function ReturnTratti() As Integer()
        Return TipoTratto
    End Function
    Private Function ApriXml() As XmlDocument
        Dim FileLinee As XmlDocument
        FileLinee = New XmlDocument

        Try
            FileLinee.XmlResolver = Nothing
            FileLinee.Load(pathXml)

            Return FileLinee
        Catch ex As System.Exception
            Return Nothing
        Finally
            FileLinee = Nothing
        End Try
    End Function
    Private Function PrelevoDati(ByVal FileLinee As XmlDocument) As Boolean
        Dim nodList As XmlNodeList
        Dim nod As XmlNode
        Dim i As Integer = 0
        Dim contenutoFile As XmlElement

        Try
            contenutoFile = FileLinee.DocumentElement
            nodList = contenutoFile.SelectNodes("Linea")
            ' Sized from the Linea count before filling. With no Linea elements both arrays become
            ' empty and the load still succeeds.
            ReDim TipoLinea(nodList.Count - 1)
            ReDim TipoTratto(nodList.Count - 1)

            For Each nod In nodList
                ' InnerText is converted implicitly to Integer. Non-numeric text or a missing
                ' child element throws and makes the result False, leaving later entries at 0.
                TipoLinea(i) = nod.Item("TipoLinea").InnerText
                TipoTratto(i) = nod.Item("TipoTratto").InnerText
                i = i + 1
            Next
            Return True
        Catch ex As System.Exception
            Return False
        Finally
            nodList = Nothing
            contenutoFile = Nothing
        End Try
    End Function
End Class
End Namespace
