Imports it.dalbeno.norratra.CxfNorlebexConverter

''' <summary>
''' One run over the samples with the settings the settings form saves (Cassini-Soldner,
''' Gauss-Boaga and UTM ETRF2000, DXF, SHAPE, "CXF convertiti"), as Main starts it after Esegui.
''' </summary>
Public Class Esecuzione
    Implements IDisposable

    ''' <summary>The run's dated output folder, &lt;PathOUT&gt;/&lt;MM-dd-yyyy&gt;.</summary>
    Public ReadOnly Uscita As String

    Public Sub New()
        Uscita = Esegui(CartellaCampioni, True)
    End Sub

    ''' <summary>
    ''' Saves the settings and runs Elaborazione.Elabora on cartellaCxf: every system with DXF,
    ''' SHAPE and "CXF convertiti", or Cassini-Soldner alone. Returns the dated output folder.
    ''' </summary>
    Shared Function Esegui(cartellaCxf As String, tutto As Boolean) As String
        AvviaLog()
        Dim cartellaOut = Path.Combine(Path.GetTempPath(), "norlebex-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(cartellaOut)
        Impostazioni.PathCXF = cartellaCxf
        Impostazioni.PathOUT = cartellaOut
        Impostazioni.CassiniSoldner = True
        Impostazioni.GaussBoaga = tutto
        Impostazioni.UTMETRF2000 = tutto
        Impostazioni.DXF = tutto
        Impostazioni.SHAPE = tutto
        Impostazioni.CXF_convertiti = tutto
        Impostazioni.DataScarico = New Date(2011, 3, 1)
        Dim input = New dataInput.recuperoInfoInput().CaricaInfoInput()
        ChiudendoFinestreModali(Sub() Assert.True(New business.Elaborazione(input).Elabora()))
        Return Directory.GetDirectories(cartellaOut).Single()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Path.GetDirectoryName(Uscita), True)
    End Sub

    Function Dati(sistema As String, ParamArray parti() As String) As String
        Return Path.Combine({Uscita, sistema, "DATI"}.Concat(parti).ToArray())
    End Function

    ''' <summary>The rows a query gives on a warehouse, read through OleDb as the program reads it.</summary>
    Shared Function Righe(pathMdb As String, sql As String) As List(Of Dictionary(Of String, Object))
        Dim connessione = New utilities.GestioneAdo().openAdo(pathMdb)
        Dim comando As New Data.OleDb.OleDbCommand With {.Connection = connessione, .CommandText = sql}
        Dim lettore = comando.ExecuteReader()
        Dim risultato As New List(Of Dictionary(Of String, Object))
        While lettore.Read()
            Dim riga As New Dictionary(Of String, Object)
            For i = 0 To lettore.FieldCount - 1
                riga(lettore.GetName(i)) = lettore(lettore.GetName(i))
            Next
            risultato.Add(riga)
        End While
        lettore.Close()
        connessione.Close()
        Return risultato
    End Function

    Function Info(sistema As String, nome As String) As String
        Return Path.Combine(Uscita, sistema, "INFO", nome)
    End Function

End Class
