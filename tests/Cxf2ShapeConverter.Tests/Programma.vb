Imports System.Reflection
Imports it.dalbeno.norratra.Cxf2ShapeConverter

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Joins the program's own start-up pieces for the tests: the logger of Module1, its settings and
''' calls to the handlers that a click would reach.
''' </summary>
Module Programma

    ReadOnly Property Impostazioni As Global.it.dalbeno.norratra.Cxf2ShapeConverter.My.MySettings
        Get
            Return Global.it.dalbeno.norratra.Cxf2ShapeConverter.My.MySettings.Default
        End Get
    End Property

    ''' <summary>Runs Module1.Inizializzo4net once, as Main does first.</summary>
    Sub AvviaLog()
        If Module1.logger Is Nothing Then Invoca(GetType(Module1), Nothing, "Inizializzo4net", {})
    End Sub

    ''' <summary>The sample CXF/SUP folder, tests/samples.</summary>
    ReadOnly Property CartellaCampioni As String
        Get
            Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Programma).Assembly.Location), "..", "..", "..", "..", "samples"))
        End Get
    End Property

    ''' <summary>
    ''' Runs azione as the user would sit through it: a window opened modally on the way (the end
    ''' of a run) is closed as soon as it shows.
    ''' </summary>
    Sub ChiudendoFinestreModali(azione As Action)
        Dim chiudi = Sub(stato As Object)
                         For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                             If f.Modal AndAlso f.IsHandleCreated Then f.BeginInvoke(New Windows.Forms.MethodInvoker(Sub() f.DialogResult = Windows.Forms.DialogResult.Cancel))
                         Next
                     End Sub
        Using timer As New Threading.Timer(chiudi, Nothing, 200, 200)
            azione()
        End Using
    End Sub

    Function Chiama(oggetto As Object, metodo As String, ParamArray argomenti() As Object) As Object
        Return Invoca(oggetto.GetType(), oggetto, metodo, argomenti)
    End Function

    Private Function Invoca(tipo As Type, oggetto As Object, metodo As String, argomenti() As Object) As Object
        Dim m = tipo.GetMethod(metodo, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Try
            Return m.Invoke(oggetto, argomenti)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

End Module
