' Opens one Complessivo CSV report for each reference system enabled in the settings and returns
' their file numbers keyed by system. DefinisciFile decides which systems apply and builds the
' table. CreaCSVComplessivo opens each file through GestioneFileReport and passes the number to
' preparoCsv before returning it.
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities
Imports System.Collections.Specialized
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.talsatorEnums

Namespace business
Public Class GestioneCSVcomplessivo
#Region "variabili"

#End Region
#Region "funzioni e sub"

    ''' <summary>
    ''' definisco i file csv
    ''' </summary>
    ''' <returns>tabella dei file CSV per sistema di riferimento</returns>
    Public Function DefinisciFile(ByVal ConfigurazioniOut As PathOut) As ListDictionary
        Dim TabellaCSVcomplessivo As New ListDictionary
        Try


            'verifico quali sistemi sono definiti in configurazione principale
            'creo i CSV
            If My.Settings.SistemiRif.Contains(CInt(TipoSistemaRiferimento.eCassini)) Then
                ' The key is the enum and the value is the file number from apriCsv. The file is
                ' INFO\Complessivo.csv under that system's output directory.
                TabellaCSVcomplessivo.Add(TipoSistemaRiferimento.eCassini, CreaCSVComplessivo(ConfigurazioniOut.PathDirCS & "\INFO\Complessivo"))
            End If
            ' Each system is tested on its own, so any subset of the three may be enabled. A
            ' system absent from SistemiRif gets no entry and no file.
            If My.Settings.SistemiRif.Contains(CInt(TipoSistemaRiferimento.eGaussBoaga)) Then
                TabellaCSVcomplessivo.Add(TipoSistemaRiferimento.eGaussBoaga, CreaCSVComplessivo(ConfigurazioniOut.PathDirGB & "\INFO\Complessivo"))
            End If
            If My.Settings.SistemiRif.Contains(CInt(TipoSistemaRiferimento.eWGS84)) Then
                TabellaCSVcomplessivo.Add(TipoSistemaRiferimento.eWGS84, CreaCSVComplessivo(ConfigurazioniOut.PathDirWG & "\INFO\Complessivo"))
            End If

            Return TabellaCSVcomplessivo
        Catch ex As System.Exception
            logger.Error("Errore creazione CSV complessivi (funzione DefinisciFile): " & ex.Message & "; " & ex.StackTrace)
            ' An exception here yields Nothing rather than the partly filled table.
            Return Nothing
        Finally
            ' Clearing the local does not affect the table already passed to Return.
            TabellaCSVcomplessivo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Receives the path without extension: a PathDirGB of D:\out\GB gives
    ''' D:\out\GB\INFO\Complessivo, which is opened as D:\out\GB\INFO\Complessivo.csv.
    ''' </summary>
    Private Function CreaCSVComplessivo(ByVal pathFile As String) As Integer
        Dim gestioneFileReport As New GestioneFileReport
        Dim csvComplessivo As Integer

        Try
            If logger.IsInfoEnabled Then
                logger.Info("Creazione Csv complessivo " & pathFile & "; " & Now)
            End If
            csvComplessivo = gestioneFileReport.apriCsv(pathFile & ".csv")

            gestioneFileReport.preparoCsv(csvComplessivo)
            Return csvComplessivo

        Catch ex As System.Exception
            ' On an exception the function logs the error and ends without a Return, so the caller
            ' gets the Integer default 0 as the file number.
            logger.Error("Errore creazione csv complessivo " & pathFile & "  (funzione CreaCSVComplessivo): " & ex.Message & "; " & ex.StackTrace)
        Finally
            gestioneFileReport = Nothing
            csvComplessivo = Nothing
        End Try
    End Function
#End Region
End Class
End Namespace
