' Data holder for one symbol: code, angle, point coordinates, flags.
Namespace objects

Public Class Caratt_Simbolo
    Public Codice As Integer
    Public angoloSim As Double
    Public interno As Boolean
    Public Coord_Punto() As Double
    Public Scrivere As Boolean
End Class
End Namespace
