Imports it.dalbeno.norratra.CxfNorlebexConverter

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the program's own start-up pieces for the tests: the logger of Module1 and its settings.
''' </summary>
Module Programma

    ReadOnly Property Impostazioni As Global.it.dalbeno.norratra.CxfNorlebexConverter.My.MySettings
        Get
            Return Global.it.dalbeno.norratra.CxfNorlebexConverter.My.MySettings.Default
        End Get
    End Property

    ''' <summary>Runs Module1.Inizializzo4net once, as Main does first.</summary>
    Sub AvviaLog()
        If Module1.logger Is Nothing Then Invoca(GetType(Module1), Nothing, "Inizializzo4net", {})
    End Sub

End Module
