' Data holder for one boundary and its islands. Coordinates are kept in several forms: matrices,
' an ArrayList of islands, and separate X and Y arrays, with a second _CS pair.
Namespace objects

    Public Class Caratt_bordo

        Public NomeFile As String ' contiene il nomefile dell'origineBDMAP a cui appartiene l'oggetto
        Public Tipo As Integer
        Public Cod_Bordo As String
        Public D_Car As Integer
        Public A_Car As Double
        Public P_Esterno() As Double
        Public P_Interno() As Double
        Public N_Isole As Long
        Public Coord_Bordo(,) As Double
        Public Coord_BordoIsola(,) As Double
        Public Coord_BordoIsole As ArrayList
        Public Scrivere As Boolean
        Public ScrivereText As Boolean
        Public CoordVerticiX() As Double
        Public CoordVerticiY() As Double
        Public CoordVerticiX_CS() As Double
        Public CoordVerticiY_CS() As Double
        ''' <summary>
        ''' The vertex counts are separate from the arrays, so whoever fills the arrays must also
        ''' set the counts.
        ''' </summary>
        Public NverticiBordo As Long
        Public NverticiIsole() As Long
        Public NverticiIsolaSingola As Long
        Public NverticiTot As Long


    End Class
End Namespace
