' Groups a list of CXF entries under an area name and CSF name.
Namespace objects
Public Class InfoAreaOmogeneaCS
    Public nomeCSF As String
    Public ListaCXF As ArrayList
    Public NomeArea As String
End Class
End Namespace
