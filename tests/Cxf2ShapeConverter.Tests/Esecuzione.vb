Imports it.dalbeno.norratra.Cxf2ShapeConverter

''' <summary>
''' One run of Elaborazione.Elabora over the samples, for Cassini-Soldner, Gauss-Boaga and
''' ETRS89-TM33n with "CXF convertiti", as Esegui starts it.
''' </summary>
Public Class Esecuzione
    Implements IDisposable

    ''' <summary>The run's dated output folder, &lt;PathOUT&gt;/&lt;MM-dd-yyyy&gt;.</summary>
    Public ReadOnly Uscita As String

    Public Sub New()
        AvviaLog()
        Dim cartellaOut = Path.Combine(Path.GetTempPath(), "cxf2shape-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(cartellaOut)
        Impostazioni.PathCXF = CartellaCampioni
        Impostazioni.PathOUT = cartellaOut
        Impostazioni.SistemiRif = New ArrayList From {1, 2, 3}
        Impostazioni.CXF_convertiti = True
        ChiudendoFinestreModali(Sub() Assert.True(New business.Elaborazione().Elabora()))
        Uscita = Directory.GetDirectories(cartellaOut).Single()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Path.GetDirectoryName(Uscita), True)
    End Sub

    Function Dati(sistema As String, ParamArray parti() As String) As String
        Return Path.Combine({Uscita, sistema, "DATI"}.Concat(parti).ToArray())
    End Function

    Function Info(sistema As String, nome As String) As String
        Return Path.Combine(Uscita, sistema, "INFO", nome)
    End Function

End Class
