' One database: path, GeoMedia GDatabase, feature dictionary and an untyped SistemaCoord.
Namespace objects
Public Class InfoMDB
    Public SistemaCoord
    Public warehouse As Intergraph.GeoMedia.PClient.GDatabase
    Public PathMdb As String
    Public listaFeature As System.Collections.Specialized.ListDictionary

End Class
End Namespace
