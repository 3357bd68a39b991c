Namespace business
Public Class CreazioneCXFconvertito
    Public log As Integer

    ''' <summary>
    ''' Returns the FreeFile number for later ScrivoTesto calls, or 0 when the file cannot be
    ''' created; log must already hold an open file number, since failures are written there.
    ''' </summary>
    Public Function CreoCXFVuoto(ByVal pathCrtella As String, ByVal nome As String) As Integer
        Dim file As Integer = FreeFile()
        Dim nomeCamplesso As String = pathCrtella & "\" & nome
        Try
            If logger.IsInfoEnabled Then logger.Info("Creazione file cxf : " & pathCrtella & "\" & nome & " " & Now)
            ' OpenMode.Output creates the file, or empties it if it already exists.
            FileOpen(file, nomeCamplesso, OpenMode.Output)
        Catch ex As Exception
            logger.Error("Errore creazione file cxf : " & pathCrtella & "\" & nome & " (funzione CreoCXFVuoto): " + ex.Message + "; " + ex.StackTrace)
            PrintLine(log, "Errore: creazione file cxf : " & pathCrtella & "\" & nome & " " + ex.Message)
            file = 0
        End Try
        Return file
    End Function
    Public Sub ScrivoTesto(ByVal file As Integer, ByVal testo As String)
        Try
            PrintLine(file, testo)
        Catch ex As Exception
            PrintLine(log, "Errore: scrittura file cxf: " + ex.Message)
            logger.Error("Errore creazione file cxf : " & testo & " (funzione ScrivoTesto): " + ex.Message + "; " + ex.StackTrace)
        End Try
    End Sub
End Class
End Namespace
