' Data holder for one fiducial point: code, value, coordinates and write flags.
Namespace objects

Public Class Caratt_Fiduciale
    Public CodiceSim As Integer
    Public valore As String
    Public interno As Boolean
    Public Coord_FIduciale() As Double
    Public Coord_TestoFid() As Double
    Public Scrivere As Boolean
    Public ScrivereText As Boolean
End Class

End Namespace
