' Run options gathered at start: input and output folders, censuario and all-tables flags, which
' outputs to create, line and type filters, and target reference systems.
Namespace objects

Public Class InfoInput
    Public PathDirCXF As String
    Public PathDirOut As String
    Public censuario As Boolean
    Public tuttetab As Boolean
    Public CreaDXF As Boolean
    Public CreaShape As Boolean
    Public CreaCXFnew As Boolean
    Public TipoLinea() As Integer
    Public TipoTratto() As Integer

    Public SistemiRif As List(Of talsatorEnums.TipoSistemaRiferimento)
End Class
End Namespace
