Imports System.Reflection

''' <summary>
''' Helpers both test projects share: the sample folder, calls to the handlers a click would reach,
''' and running a job while a window it opens modally is closed as the user would.
''' </summary>
Module Aiuti

    ''' <summary>The sample CXF/SUP folder, tests/samples.</summary>
    ReadOnly Property CartellaCampioni As String
        Get
            Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Aiuti).Assembly.Location), "..", "..", "..", "..", "samples"))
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

    Function Invoca(tipo As Type, oggetto As Object, metodo As String, argomenti() As Object) As Object
        Dim m = tipo.GetMethod(metodo, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Try
            Return m.Invoke(oggetto, argomenti)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

End Module
