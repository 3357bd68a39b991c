' Validates the stored application settings before a conversion starts, and shows a critical
' message box for the first problem it finds. Controlla checks the input and output folders
' through validaDirectory, then requires at least one reference system.
Namespace business
    Public Class ValidaSettings
        ''' <summary>
        ''' Stops at the first failure, so only one message is shown per call.
        ''' </summary>
        Public Function Controlla() As Boolean
            If Not validaDirectory(My.Settings.PathCXF, "contenente i CXF") Then
                Return False
            End If
            If Not validaDirectory(My.Settings.PathOUT, "per l'output") Then
                Return False
            End If

            ' Nothing and an empty collection are tested separately because reading Count on
            ' Nothing would throw.
            If My.Settings.SistemiRif Is Nothing Then
                MsgBox("Indicare almeno un sistema di riferimento ", MsgBoxStyle.Critical, "cxf2ShapeConverter")
                Return False
            End If
            If My.Settings.SistemiRif.Count = 0 Then
                MsgBox("Indicare almeno un sistema di riferimento ", MsgBoxStyle.Critical, "cxf2ShapeConverter")
                Return False
            End If

            Return True
        End Function
        Public Function validaDirectory(ByVal path As String, ByVal mess As String) As Boolean
            ' With Option Compare Binary, = "" is also true for Nothing.
            If path = "" Then
                MsgBox("Non è stata rintracciata la directory " & mess, MsgBoxStyle.Critical, "cxf2ShapeConverter")
                Return False
            End If
            If Not System.IO.Directory.Exists(path) Then
                MsgBox("La directory " & mess & " non esiste", MsgBoxStyle.Critical, "cxf2ShapeConverter")
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Same pattern as validaDirectory but for a file; Controlla does not call it.
        ''' </summary>
        Public Function validaFile(ByVal path As String, ByVal mess As String) As Boolean
            If path = "" Then
                MsgBox("Non è stato rintracciato il file " & mess, MsgBoxStyle.Critical, "cxf2ShapeConverter")
                Return False
            End If
            If Not System.IO.File.Exists(path) Then
                MsgBox("Il file " & mess & " non esiste", MsgBoxStyle.Critical, "cxf2ShapeConverter")
                Return False
            End If
            Return True
        End Function
    End Class
End Namespace
