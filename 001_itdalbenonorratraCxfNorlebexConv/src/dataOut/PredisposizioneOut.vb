' Creates the output folder tree for a run: a main data folder under the chosen output path, then
' a CS, GB or WG subfolder for each selected reference system, each holding DATI and INFO. The
' returned PathOut carries only the subfolders that were created, so unselected systems leave
' their path unset.
Imports it.dalbeno.norratra.CxfNorlebexConverter.talsatorEnums
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities
Imports log4net

Namespace dataOut
Public Class PredisposizioneOut

    Public Function PredisponeDirectoryOUT(pathOut As String, sistemiRif As List(Of TipoSistemaRiferimento)) As PathOut

        Dim geneCartelle As New Generazione_File_Cartelle
        Dim paths As New PathOut

        Try

            ' The system folders are created under the folder returned here, not directly under
            ' pathOut.
            Dim pathPrincipale As String = geneCartelle.creaCartellaOutputData(pathOut)

            If sistemiRif.Contains(TipoSistemaRiferimento.eCassini) = True Then
                paths.PathDirCS = geneCartelle.CreaCartella(pathPrincipale & "\CS")
                geneCartelle.CreaCartella(paths.PathDirCS & "\DATI")
                geneCartelle.CreaCartella(paths.PathDirCS & "\INFO")
            End If

            If sistemiRif.Contains(TipoSistemaRiferimento.eGaussBoaga) = True Then
                paths.PathDirGB = geneCartelle.CreaCartella(pathPrincipale & "\GB")
                geneCartelle.CreaCartella(paths.PathDirGB & "\DATI")
                geneCartelle.CreaCartella(paths.PathDirGB & "\INFO")
            End If

            If sistemiRif.Contains(TipoSistemaRiferimento.eWGS84) = True Then
                paths.PathDirWG = geneCartelle.CreaCartella(pathPrincipale & "\WG")
                geneCartelle.CreaCartella(paths.PathDirWG & "\DATI")
                geneCartelle.CreaCartella(paths.PathDirWG & "\INFO")
            End If

            Return paths

        Catch ex As Exception
            ' Any failure while creating the folders returns Nothing instead of a partly filled
            ' PathOut.
            Return Nothing
        Finally
            geneCartelle = Nothing
            paths = Nothing

        End Try

    End Function

End Class
End Namespace
