' Output folder paths for the CS, GB and WG results.
Namespace objects
Public Class PathOut
    Public PathDirCS As String
    Public PathDirGB As String
    Public PathDirWG As String

End Class
End Namespace
