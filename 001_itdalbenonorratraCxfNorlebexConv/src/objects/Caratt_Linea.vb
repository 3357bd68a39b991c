' Data holder for one line: type codes, vertex count, coordinate matrix, flags.
Namespace objects

Public Class Caratt_Linea
    Public Tratto As Integer
    Public linea As Integer
    Public N_VerticiLinea As Long
    Public Coord_Polilinea(,) As Double
    Public interno As Boolean
    Public scrittura As Boolean
End Class
End Namespace
