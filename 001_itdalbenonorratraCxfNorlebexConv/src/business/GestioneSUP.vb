Imports System.IO


Namespace business
Public Class GestioneSUP
    ''' <summary>
    ''' Must be an open file number before AnalisiSup runs, because warnings and errors are written
    ''' to it with PrintLine.
    ''' </summary>
    Public fileLogComune As Integer
#Region "fileSUP"


    ''' <summary>
    ''' Esegue il parsing del file SUP (o SUP__) associato al file cxf e restituisce la data di generazione letta nel file
    ''' </summary>
    ''' <param name="pathcxf">path del file cxf</param>
    Public Function AnalisiSup(ByVal pathcxf As String) As String
        Dim result As String
        Dim fileSUP As Integer
        Dim pathSUP As String

        Try

            ' Drops the last four characters, the .cxf extension, and appends .SUP, so
            ' C:\dati\A001.cxf gives C:\dati\A001.SUP. A path shorter than four characters throws
            ' and ends in the handler below.
            pathSUP = pathcxf.Trim.Substring(0, pathcxf.Trim.Length - 4) & ".SUP"
            If Not File.Exists(pathSUP) Then
                PrintLine(fileLogComune, "Attenzione1: Non esiste il file SUP di : " & pathcxf)
                logger.Warn("Non esiste il file SUP di : " & pathcxf)
                ' The .SUP__ variant is tried only when the plain .SUP file is missing.
                pathSUP = pathcxf.Trim.Substring(0, pathcxf.Trim.Length - 4) & ".SUP__"
                If Not File.Exists(pathSUP) Then
                    PrintLine(fileLogComune, "Attenzione1: Non esiste il file SUP__ di : " & pathcxf)
                    logger.Warn("Non esiste il file SUP__ di : " & pathcxf)
                    ' A missing file gives an empty string, while an exception gives Nothing, so
                    ' callers can tell the two cases apart.
                    Return ""
                End If
    
            End If

            If File.Exists(pathSUP) Then
                fileSUP = apriFileSup(pathSUP)
                result = RecuperaDataGeneraz(fileSUP)
                FileClose(fileSUP)


                Return result
            Else
                logger.Warn("Non esiste il file SUP di : " & pathcxf)
                Return ""
            End If


        Catch ex As Exception
            If fileSUP <> 0 Then FileClose(fileSUP)
            logger.Error("Errore analisi file SUP per " & pathcxf & " (funzione AnalisiSup): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(fileLogComune, "Errore: nel file SUP di: " & pathcxf & "; " & ex.Message)
            Return Nothing
        Finally
            ' These assignments do not change the value already returned.
            result = vbNullString
            fileSUP = Nothing
            pathSUP = vbNullString

        End Try

    End Function

    ''' <summary>
    ''' Apre il file SUP e restituisce il riferimento
    ''' </summary>
    ''' <param name="path">path del file SUP</param>
    ''' <returns>ritona l'identificativo del file SUP da passare alle funzioni di MS Access per la lettura del file</returns>
    Private Function apriFileSup(ByVal path As String) As Integer
        Dim fileSUP As Integer
        fileSUP = FreeFile()
        Try
            If (logger.IsInfoEnabled) Then
                logger.Info("Apertura file sup " & path & "; " & Now)
            End If
            FileOpen(fileSUP, path, OpenMode.Input)

            Return fileSUP

        Catch ex As Exception
            logger.Error("Errore apertura file SUP per " & path & " (funzione apriFileSup): " & ex.Message & "; " & ex.StackTrace)

            ' On failure the Integer result is 0, which is not a valid file number, so the read in
            ' RecuperaDataGeneraz throws and AnalisiSup logs it.
            Return Nothing
        Finally
            fileSUP = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la data di generazione letta nella prima riga del file SUP
    ''' </summary>
    ''' <param name="filesup">identificativo del file SUP aperto</param>
    ''' <returns>La data di generazione</returns>
    Private Function RecuperaDataGeneraz(ByVal filesup As Integer) As String
        Dim riga As String

        If (logger.IsInfoEnabled) Then
            logger.Info("recupero data nel sup; " & Now)
        End If

        riga = LineInput(filesup)
        ' The date is the first line minus its first 12 characters, trimmed. An empty file, or a
        ' first line shorter than 12 characters, throws and is handled by AnalisiSup.
        Return riga.Substring(12).Trim

    End Function

#End Region

End Class
End Namespace
