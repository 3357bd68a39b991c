Namespace business
''' <summary>
''' CxfNorlebexConverter's call form of the shared MetadataXML (Cxf2ShapeConverter's business\MetadataXML.vb).
''' </summary>
Partial Public Class MetadataXML

    ''' <summary>
    ''' Writes the metadata into the folder &lt;nomeMdb&gt;_METADATA beside the warehouse pathMdb.
    ''' </summary>
    Public Sub generaMetadata(ByVal pathMdb As String, ByVal datiXml As Hashtable, ByVal nomeMdb As String)
        generaMetadata(datiXml, pathMdb.Substring(0, pathMdb.LastIndexOf("\") + 1) & nomeMdb & "_METADATA")
    End Sub

End Class
End Namespace
