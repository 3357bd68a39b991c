Namespace business
Public Class CreazioneCXFconvertito
    Public log As Integer

    'File cxf da convertire
    Function CreoCXFVuoto(ByVal pathCrtella As String, ByVal nome As String) As Integer
        ' File cxf vuoto da convertire
        Dim file As Integer
        Dim pathFileCXFVuoto As String
        file = FreeFile()
        pathFileCXFVuoto = pathCrtella & "\" & nome
        Try
            If logger.IsInfoEnabled Then logger.Info("Creazione file cxf : " & pathCrtella & "\" & nome & " " & Now)
            ' Output mode creates the file, or empties it if it already exists.
            FileOpen(file, pathFileCXFVuoto, OpenMode.Output)

        Catch ex As Exception
            logger.Error("Errore creazione file cxf : " & pathCrtella & "\" & nome & " (funzione CreoCXFVuoto): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: creazione file cxf : " & pathCrtella & "\" & nome & " " & ex.Message)
            file = 0
        End Try

        ' When FileOpen failed the number is 0, which the caller reads as no converted copy; later
        ' writes to it end up in the Catch of ScrivoTesto.
        Return file
    End Function

    Sub ScrivoTesto(ByVal file As Integer, ByVal testo As String)

        Try

            PrintLine(file, testo)
        Catch ex As Exception
            ' Write errors are logged and not rethrown, so the caller carries on with the next
            ' line.
            PrintLine(log, "Errore: scrittura file cxf: " & ex.Message)

            logger.Error("Errore creazione file cxf : " & testo & " (funzione ScrivoTesto): " & ex.Message & "; " & ex.StackTrace)

        End Try
    End Sub

End Class
End Namespace
