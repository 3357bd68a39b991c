' Data holder for a raster reference: name, vertex coordinates, write flag.
Namespace objects

Public Class Caratt_Raster
    Public NomeR As String
    Public Coord_VerticiRaster(,) As Double
    Public Scrivere As Boolean
End Class
End Namespace
