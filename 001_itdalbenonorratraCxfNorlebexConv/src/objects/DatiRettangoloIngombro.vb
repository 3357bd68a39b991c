' Bounding rectangle as minimum and maximum X and Y, plus numRecord.
Namespace objects

Public Class DatiRettangoloIngombro
    Public Xmin, Ymin, Xmax, Ymax As Double
    Public numRecord As String
End Class
End Namespace
