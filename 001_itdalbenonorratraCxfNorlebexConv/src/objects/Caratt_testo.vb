' Data holder for one text label: content, size, angle, coordinates and flags.
Namespace objects
Public Class Caratt_Testo
    Public Dir_sup As Boolean
    Public contenuto As String
    Public dimensione As Integer
    Public angolo As Double
    Public interno As Boolean
    Public coord_testo() As Double
    Public Scrivere As Boolean
End Class
End Namespace
