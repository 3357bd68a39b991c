' Parameter set for one origin and its transformation. It holds many numeric coefficients plus a
' method string, an origin code, a transformation name and a folder path. All fields are public
' and unvalidated, and every Double stays zero until set.
Namespace objects
Public Class DatiOrigini
    Public N As Double
    Public E As Double
    Public fiB As Double
    Public loB As Double
    Public fiH As Double
    Public loH As Double
    Public RoB As Double
    Public RoH As Double
    Public T1 As Double
    Public T2 As Double
    Public T3 As Double
    Public S As Double
    Public R1 As Double
    Public R2 As Double
    Public R3 As Double
    Public r As Double
    Public t As Double
    Public sigma As Double
    Public T1e As Double
    Public T2e As Double
    Public Se As Double
    Public R1e As Double
    Public R2e As Double
    Public l2B As Double
    Public da As Double
    Public metodo As String
    Public SeX As Double
    Public SeY As Double
    Public Sband As Double
    Public codiceOrigine As String
    Public nomeTrasformazione As String

    Public pathFogliGB As String
End Class
End Namespace
