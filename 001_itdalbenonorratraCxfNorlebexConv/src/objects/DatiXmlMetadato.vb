' Values for one feature's XML metadata: descriptive strings, reference system, scale, per-field
' arrays, dates, keywords and the Nord/Sud/Est/Ovest extent. The per-field arrays are separate, so
' nothing here keeps their lengths equal.
Namespace objects
    Public Class DatiXmlMetadato
        Public NomeFeature As String
        Public SpiegazioneFeature As String
        Public Abstract As String
        Public SistRiferim As String
        Public Scala As String
        Public TipoGeom As String
        Public NumRecord As String
        Public Campi() As String
        Public TipoDatoCampi() As String
        Public UnitaMisuraCampi() As String
        Public DominioCampi() As String
        Public DescrizioneCampi() As String
        Public dataScaricoCXF As String
        Public DataCreazionemdb As String
        Public Comune As String
        Public ParoleChiave() As String
        Public Nord As Double
        Public Sud As Double
        Public Est As Double
        Public Ovest As Double

    End Class

End Namespace
