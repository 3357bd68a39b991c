' Data holder with a Prot string, type code, vertex coordinates and write flag.
Namespace objects

Public Class Caratt_libretto
    Public Prot As String
    Public Tratto As Integer
    Public N_VerticiLib As Long
    Public CoordVerticiLib(,) As Double
    Public scrivere As Boolean
End Class
End Namespace
