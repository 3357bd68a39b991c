Imports System.IO

Namespace utilities
Public Class GestioneFileReport

    ''' <summary>
    ''' Apre un file di report con il filehandle nella sub
    ''' </summary>
    ''' <param name="pathLog"></param>
    ''' <returns>il numero di filehandle da utilizzare nella stampa</returns>
    ''' <remarks></remarks>
    Public Function aprifileLogComune(ByVal pathLog As String) As Integer
        Dim filelogcomune As Integer
        filelogcomune = FreeFile()

        Try
            ' OpenMode.Output creates the file, or truncates it if it already exists.
            FileOpen(filelogcomune, pathLog, OpenMode.Output, OpenAccess.Default, OpenShare.Default)

            Return filelogcomune
        Catch ex As Exception
            ' Zero signals failure. FreeFile never hands out 0, so callers can test for it.
            Return 0
        Finally
            ' This runs after the return value is taken, so the caller still gets the handle.
            filelogcomune = 0
        End Try
    End Function

    ''' <summary>
    ''' Apre un file csv embrionale per processare anche il report nei file csv
    ''' </summary>
    ''' <param name="pathCsv"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function apriCsv(ByVal pathCsv As String) As Integer
        Dim fileCsv As Integer
        fileCsv = FreeFile()
        Try
            FileOpen(fileCsv, pathCsv, OpenMode.Output, OpenAccess.Default, OpenShare.Default)
            Return fileCsv
        Catch ex As Exception
            ' After logging, execution reaches End Function, which returns 0, the Integer default.
            logger.Error("Problema apertura del file csv " & pathCsv & " (funzione apriCsv)" & " errore=" & ex.Message)
        Finally
            fileCsv = 0
        End Try
    End Function

    ''' <summary>
    ''' inserisce i dati di aprtura per il csv
    ''' </summary>
    ''' <param name="FileCsvComune"></param>
    ''' <remarks></remarks>
    Public Sub preparoCsv(ByVal FileCsvComune As Integer)
        Dim intestazione As String
        ' There are 27 columns. Each data row must supply its values in this same order to line
        ' up.
        intestazione = "NOME_FILE,SCALA,RECORD_LETTI,BORDO,BORDO_MAPPA,BORDO_STRADA,BORDO_ACQUA,BORDO_EDIFICIO,BORDO_PARTICELLA,TESTO_INTERNO,TESTO_ESTERNO,SIMBOLO_INTERNO,SIMBOLO_ESTERNO,FIDUCIALE_INTERNO,FIDUCIALE_ESTERNO,LINEA_INTERNA,LINEA_ESTERNA,RIFERIMENTO_RASTER,LIBRETTO,DIRITTI_SUPERFICIE,FONDIARIO,QUADRO_UNIONE,TRASFORMAZIONE,DEF_PERC_X, DEF_PERC_Y,DEF_AREA,DATA_GENERAZIONE"
        PrintLine(FileCsvComune, intestazione)
    End Sub

End Class
End Namespace
