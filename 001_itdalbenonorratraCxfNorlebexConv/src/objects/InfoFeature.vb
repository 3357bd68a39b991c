' Describes one GeoMedia feature: names, geometry type, primary key name, attribute list and its
' GRecordset.
Imports Intergraph.GeoMedia.PClient
Namespace objects

    Public Class InfoFeature
        Public FeatureName As String
        Public GeometryName As String
        Public GeometryType As String
        Public NomeChiavePrimaria As String
        Public attributi As ArrayList
        Public RecSet As GRecordset
    End Class
End Namespace
