' Reads the generation date from the SUP file that sits beside a CXF file. AnalisiSup derives the
' SUP path, falling back to a .SUP__ name, then opens the file with apriFileSup, reads its first
' line with RecuperaDataGeneraz and closes it. Missing files are reported both to the log and to
' the caller's file fileLogComune.
Namespace business
Public Class GestioneSUP
    ''' <summary>
    ''' File number used by PrintLine; the caller must open it for output before calling AnalisiSup.
    ''' </summary>
    Public fileLogComune As Integer

    Public Function AnalisiSup(ByVal pathcxf As String) As String
        Dim filesup As Integer
        Dim DataGen As String
        Dim pathfilesup As String
        Try
            'ritorna path sup
            pathfilesup = pathcxf.Trim.Substring(0, pathcxf.Trim.Length - 4) & ".SUP"
            If Not System.IO.File.Exists(pathfilesup) Then
                'genero hit su log unico e continuo
                PrintLine(fileLogComune, "Attenzione1: Non esiste il file SUP di : " & pathcxf)
                logger.Warn("Non esiste il file SUP di : " & pathcxf)
                pathfilesup = pathcxf.Trim.Substring(0, pathcxf.Trim.Length - 4) & ".SUP__"
                'verifica esistenza file 
                If Not System.IO.File.Exists(pathfilesup) Then
                    'genero hit su log unico e continuo
                    PrintLine(fileLogComune, "Attenzione1: Non esiste il file SUP__ di : " & pathcxf)
                    logger.Warn("Non esiste il file SUP__ di : " & pathcxf)
                    ' When neither name exists, the empty string tells the caller there is no
                    ' date, whereas an exception returns Nothing.
                    Return ""
                End If
            End If
            If System.IO.File.Exists(pathfilesup) Then
                filesup = apriFileSup(pathfilesup)
                DataGen = RecuperaDataGeneraz(filesup)
                FileClose(filesup)
                Return DataGen
            Else
                logger.Warn("Non esiste il file SUP di : " & pathcxf)
                Return ""
            End If

        Catch ex As System.Exception
            ' filesup stays 0 unless a file number was obtained, so only an opened file is closed.
            If filesup <> 0 Then FileClose(filesup)
            logger.Error("Errore analisi file SUP per " & pathcxf & " (funzione AnalisiSup): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(fileLogComune, "Errore: nel file SUP di: " & pathcxf & "; " & ex.Message)
            Return Nothing
        Finally
            filesup = Nothing
            DataGen = Nothing
            pathfilesup = Nothing
        End Try
    End Function
    Private Function apriFileSup(ByVal path As String) As Integer
        Dim filesup As Integer
        filesup = FreeFile()
        Try
            If logger.IsInfoEnabled Then
                logger.Info("Apertura file sup " & path & "; " & Now)
            End If
            FileOpen(filesup, path, OpenMode.Input)
            Return filesup
        Catch ex As System.Exception
            logger.Error("Errore apertura file SUP per " & path & " (funzione apriFileSup): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            filesup = Nothing
        End Try
    End Function
    Private Function RecuperaDataGeneraz(ByVal filesup As Integer) As String
        Dim riga As String
        If logger.IsInfoEnabled Then
            logger.Info("recupero data nel sup; " & Now)
        End If
        riga = LineInput(filesup)
        ' Skips the first 12 characters of the first line and trims the rest. A line shorter than
        ' 12 characters throws, and AnalisiSup catches this and returns Nothing.
        RecuperaDataGeneraz = riga.Substring(12).Trim
    End Function
End Class
End Namespace
