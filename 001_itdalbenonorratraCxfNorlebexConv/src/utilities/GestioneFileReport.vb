' Opens numbered VB file channels for a run log and a CSV report, then writes the CSV header line;
' the returned numbers are used by later PrintLine calls.
Namespace utilities
Public Class GestioneFileReport
    ''' <summary>
    ''' Output mode truncates any existing file. On failure it returns 0, a number FreeFile never
    ''' hands out.
    ''' </summary>
    Public Function aprifileLogComune(ByVal pathLog As String) As Integer
        Dim fileLog As Integer = FreeFile()
        Try
            FileOpen(fileLog, pathLog, OpenMode.Output)
            aprifileLogComune = fileLog
        Catch e As Exception
            aprifileLogComune = 0
        Finally
            fileLog = Nothing

        End Try
    End Function
    Public Function apriCsv(ByVal pathCsv As String) As Integer
        Dim fileLog As Integer = FreeFile()
        Try
            ' Append mode keeps existing rows. On failure the function returns its default value,
            ' 0.
            FileOpen(fileLog, pathCsv, OpenMode.Append)
            apriCsv = fileLog
        Catch e As Exception
            logger.Error("Problema apertura del file csv " & pathCsv & " (funzione apriCsv) errore=" & e.Message)
        Finally
            fileLog = Nothing

        End Try
    End Function
    Public Sub preparoCsv(ByVal FileCsvComune As Integer)
        Dim intestazione As String
        ' The header has 27 columns, and on an appended file each call adds another header line.
        intestazione = "NOME_FILE,SCALA,RECORD_LETTI,BORDO,BORDO_MAPPA,BORDO_STRADA,BORDO_ACQUA,BORDO_EDIFICIO,BORDO_PARTICELLA,TESTO_INTERNO,TESTO_ESTERNO,SIMBOLO_INTERNO,SIMBOLO_ESTERNO,FIDUCIALE_INTERNO,FIDUCIALE_ESTERNO,LINEA_INTERNA,LINEA_ESTERNA,RIFERIMENTO_RASTER,LIBRETTO,DIRITTI_SUPERFICIE,FONDIARIO,QUADRO_UNIONE,TRASFORMAZIONE,DEF_PERC_X, DEF_PERC_Y,DEF_AREA,DATA_GENERAZIONE"
        PrintLine(FileCsvComune, intestazione)
    End Sub

End Class
End Namespace
