' Builds the run's input settings from the saved application settings: folders, chosen reference
' systems, output types, and the line and segment codes read from an XML file under the common
' application data folder. CaricaInfoInput fills the info field, calls CaricoTipiLinee to add the
' codes to that same object, then checks the conversion setting before returning it.
Imports System.IO
Imports it.dalbeno.norratra.CxfNorlebexConverter.talsatorEnums
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports log4net

Namespace dataInput
Public Class recuperoInfoInput

    Dim info As New InfoInput

    ''' <summary>
    ''' Richiamo i Codici Linee,  dichiarati nell'xml , legati al BD
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CaricoTipiLinee() As Boolean

        Dim linee As New LetturaCodiciLinee

        Try
            Dim path As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
            linee.pathXml = path & "\Dalbeno\CxfNorlebexConverter\CodiceLinee.xml"
            ' If the code file cannot be loaded, both lists stay Nothing and the method still
            ' returns True; only an exception gives False.
            If linee.CaricoCodLinee Then
                info.TipoLinea = linee.ReturnCodLinee
                info.TipoTratto = linee.ReturnTratti
            Else
                info.TipoLinea = Nothing
                info.TipoTratto = Nothing
            End If

            Return True

        Catch ex As Exception

            Return False

        Finally
            linee = Nothing
        End Try

    End Function

    Function CaricaInfoInput() As InfoInput

        Dim listaSisteRif As New List(Of TipoSistemaRiferimento)
        Try
            info.PathDirCXF = My.Settings.PathCXF
            info.PathDirOut = My.Settings.PathOUT
            If My.Settings.CassiniSoldner = True Then listaSisteRif.Add(TipoSistemaRiferimento.eCassini)
            If My.Settings.GaussBoaga = True Then listaSisteRif.Add(TipoSistemaRiferimento.eGaussBoaga)
            If My.Settings.UTMETRF2000 = True Then listaSisteRif.Add(TipoSistemaRiferimento.eWGS84)

            info.SistemiRif = listaSisteRif
            info.CreaDXF = My.Settings.DXF
            info.CreaShape = My.Settings.SHAPE
            info.CreaCXFnew = My.Settings.CXF_convertiti
            info.censuario = My.Settings.CensuarioComune
            info.tuttetab = My.Settings.tab_senza_AT

            CaricoTipiLinee()

            ' Without conversion only one reference system is allowed: for example Gauss-Boaga
            ' plus UTM gives Count 2, so the user is warned and Nothing is returned.
            If My.Settings.EseguireConversione = False Then
                If listaSisteRif.Count > 1 Then
                    MsgBox("Attenzione: se non si desidera eseguire la conversione indicare solo un sistema di riferimento", MsgBoxStyle.Critical, "CxfNorlebexConverter")
                    Return Nothing
                End If
            End If

            Return info
        Catch ex As Exception
            Return Nothing
        Finally
            ' The Return value is taken before Finally runs, so the caller still gets the filled
            ' object although the field is cleared here.
            info = Nothing
            listaSisteRif = Nothing
        End Try

    End Function

End Class
End Namespace
