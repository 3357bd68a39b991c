' Computes the axis-aligned bounding rectangle of a vertex array whose rows hold X in column 0 and
' Y in column 1. The first row seeds all four bounds and each later row can only widen them. On
' any error, the message goes to the logger and to the file number in filelogcomune, and Nothing
' is returned.
Namespace business
Public Class DefinizioneRettangoloIngombro
    ''' <summary>
    ''' Must hold an open file number before the call, because PrintLine writes errors to it.
    ''' </summary>
    Public filelogcomune As Integer
    Public Function DefiniscoRettangoloIngombro(ByVal Vert_Geom(,) As Double) As objects.DatiRettangoloIngombro
        Dim DatiCornice As New objects.DatiRettangoloIngombro
        Dim x As Double
        Dim y As Double
        Try
            ' UBound gives the last row index, so an array with no rows skips the loop and returns
            ' the object exactly as constructed.
            For indice As Integer = 0 To UBound(Vert_Geom)
                If indice = 0 Then
                    DatiCornice.Xmin = Vert_Geom(indice, 0)
                    DatiCornice.Ymin = Vert_Geom(indice, 1)
                    DatiCornice.Xmax = Vert_Geom(indice, 0)
                    DatiCornice.Ymax = Vert_Geom(indice, 1)
                Else
                    x = Vert_Geom(indice, 0)
                    y = Vert_Geom(indice, 1)
                    ' ElseIf is enough because Xmin never exceeds Xmax; for rows (2,5),(1,7),(4,3)
                    ' the result is X 1..4 and Y 3..7.
                    If (x < DatiCornice.Xmin) Then
                        DatiCornice.Xmin = x
                    ElseIf x > DatiCornice.Xmax Then
                        DatiCornice.Xmax = x
                    End If
                    If (y < DatiCornice.Ymin) Then
                        DatiCornice.Ymin = y
                    ElseIf y > DatiCornice.Ymax Then
                        DatiCornice.Ymax = y
                    End If
                End If
            Next indice
            Return DatiCornice
        Catch ex As Exception
            logger.Error("Errore calcolo del rettangolo d'ingombro (funzione DefiniscoRettangoloIngombro): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(filelogcomune, "Errore: nel calcolo del rettangolo d'ingombro della geometria: " & ex.Message)
            Return Nothing
        Finally
            ' The Return value is already taken, so clearing the local here does not affect what
            ' the caller receives.
            DatiCornice = Nothing
            x = Nothing
            y = Nothing
        End Try
    End Function
End Class
End Namespace
