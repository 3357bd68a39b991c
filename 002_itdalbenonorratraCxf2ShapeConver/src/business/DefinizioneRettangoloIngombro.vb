' Computes the axis-aligned bounding rectangle of a geometry whose vertices are rows of a
' two-column matrix, with x in column 0 and y in column 1. On any error it writes to the logger
' and to the shared text log, then returns Nothing.
Imports MapTools.Plugins


Namespace business
Public Class DefinizioneRettangoloIngombro
''' <summary>
''' File number of the shared text log used by PrintLine in the error path; it must name an open
''' file for that line to be written.
''' </summary>
Public filelogcomune As Integer
    Function DefiniscoRettangoloIngombro(ByVal Vert_Geom(,) As Double) As objects.DatiRettangoloIngombro
        '----------------------------------------------------------------------------------------
        'Scopo:
        '   definizione del rettanglo di ingombro che contiene la geomentria
        '----------------------------------------------------------------------------------------
        'chiamante:
        '   manipolalibellule
        '
        'Parametri:
        '  in: Vert_Geom = matrice con le coppie di coordinate
        '----------------------------------------------------------------------------------------
        Dim pos As Integer
        Dim x As Double
        Dim y As Double
        Dim dati As New objects.DatiRettangoloIngombro
        Try


            ' When the first dimension is empty the loop is skipped, and the rectangle is returned
            ' as New left it.
            For pos = 0 To UBound(Vert_Geom, 1)

                If pos = 0 Then
                    dati.Xmin = Vert_Geom(pos, 0)
                    dati.Ymin = Vert_Geom(pos, 1)
                    dati.Xmax = Vert_Geom(pos, 0)
                    dati.Ymax = Vert_Geom(pos, 1)

                Else
                    x = Vert_Geom(pos, 0)
                    y = Vert_Geom(pos, 1)
                    ' For vertices (2,5), (-1,7), (4,3) the result is Xmin -1, Xmax 4, Ymin 3,
                    ' Ymax 7.
                    If x < dati.Xmin Then
                        dati.Xmin = x
                    ElseIf x > dati.Xmax Then
                        dati.Xmax = x
                    End If
                    If y < dati.Ymin Then
                        dati.Ymin = y
                    ElseIf y > dati.Ymax Then
                        dati.Ymax = y
                    End If
                End If

            Next


            Return dati

        Catch ex As Exception
            Logger.Error("Errore calcolo del rettangolo d'ingombro (funzione DefiniscoRettangoloIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo del rettangolo d'ingombro della geometria: " & ex.Message)
            Return Nothing

        Finally
            ' Return has already taken the object, so clearing the local here does not affect what
            ' the caller receives.
            dati = Nothing
            x = Nothing
            y = Nothing
        End Try
    End Function
End Class
End Namespace
