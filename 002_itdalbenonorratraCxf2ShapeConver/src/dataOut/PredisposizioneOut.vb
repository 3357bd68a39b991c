' Builds the output folder tree: a root folder from creaCartellaOutputData, then a CS, GB or WG
' folder for each selected reference system, each with DATI and INFO inside, and returns their
' paths in a PathOut.
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports it.dalbeno.norratra.Cxf2ShapeConverter.utilities
Imports it.dalbeno.norratra.Cxf2ShapeConverter.talsatorEnums

Namespace dataOut
Public Class PredisposizioneOut
  Public Sub New()

  End Sub

  ''' <summary>
  ''' Systems missing from sistemiRif leave their PathOut entry unset; any exception returns
  ''' Nothing.
  ''' </summary>
  Public Function PredisponeDirectoryOUT(pathOut As String, sistemiRif As ArrayList) As PathOut
    Dim oCartelle As New Generazione_File_Cartelle
    Dim paths As New PathOut
    Try
      Dim pathMadre As String
      'crea cartella di output
      pathMadre = oCartelle.creaCartellaOutputData(pathOut)

      ' ArrayList.Contains compares boxed values and the settings controller stores the systems
      ' as Integers, so the enum goes through CInt.
      If sistemiRif.Contains(CInt(TipoSistemaRiferimento.eCassini)) Then
        ' Only the system folder path is kept; DATI and INFO match the subpaths that
        ' PredisposizioneFile appends to its pathOut.
        paths.PathDirCS = oCartelle.CreaCartella(pathMadre & "\" & "CS")
        oCartelle.CreaCartella(paths.PathDirCS & "\" & "DATI")
        oCartelle.CreaCartella(paths.PathDirCS & "\" & "INFO")
      End If
      If sistemiRif.Contains(CInt(TipoSistemaRiferimento.eGaussBoaga)) Then
        paths.PathDirGB = oCartelle.CreaCartella(pathMadre & "\" & "GB")
        oCartelle.CreaCartella(paths.PathDirGB & "\" & "DATI")
        oCartelle.CreaCartella(paths.PathDirGB & "\" & "INFO")
      End If
      If sistemiRif.Contains(CInt(TipoSistemaRiferimento.eWGS84)) Then
        paths.PathDirWG = oCartelle.CreaCartella(pathMadre & "\" & "WG")
        oCartelle.CreaCartella(paths.PathDirWG & "\" & "DATI")
        oCartelle.CreaCartella(paths.PathDirWG & "\" & "INFO")
      End If

      Return paths

    Catch ex As Exception
      Return Nothing
    Finally
      oCartelle = Nothing
      ' Clearing paths after Return does not affect the object the caller receives.
      paths = Nothing
    End Try
  End Function
End Class
End Namespace
