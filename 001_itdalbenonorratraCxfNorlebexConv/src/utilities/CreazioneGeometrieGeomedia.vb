' Builds GeoMedia geometry objects (polygons, polygons with holes, text, points, oriented points,
' segments and polylines) from Double coordinate arrays in which row i holds X in column 0 and Y
' in column 1. Each function creates its objects with CreateObject or New, copies the coordinates
' into them and returns the result. If anything throws, it writes the message and stack trace to
' logger and returns Nothing. Angles come in as radians. Clearing locals in Finally does not
' affect the caller, because the return value is already evaluated before Finally runs.
Imports System.Math
Imports Intergraph.GeoMedia.PBasic

Namespace utilities
Public Class CreazioneGeometrieGeomedia

#Region "Geometrie"


    ''' <summary>
    ''' Builds a single ring whose vertices follow the rows of C_V in order. One Point object is
    ''' refilled with each row's X and Y and passed to Points.Add.
    ''' </summary>
    Public Function Poligono_G(ByVal C_V(,) As Double) As PolygonGeometry
        Dim P As PolygonGeometry
        Dim V As point

        Try
            P = CreateObject("GeoMedia.PolygonGeometry")
            V = CreateObject("GeoMedia.Point")
            ' UBound on a two-dimensional array gives the last row index. A 3×2 array therefore
            ' yields i = 0, 1, 2. An array with zero rows gives -1, so the polygon is returned
            ' empty. A Nothing array makes UBound throw, which is logged, and the function returns
            ' Nothing.
            For i = 0 To UBound(C_V)
                V.X = C_V(i, 0)
                V.Y = C_V(i, 1)
                P.Points.Add(V)
            Next
            Return P
        Catch ex As Exception
            logger.Error("Errore nella creazione geometria (funzione Poligono_G): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            P = Nothing
            V = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a boundary with one exterior ring from C_VB and exactly one hole from C_VI. Both
    ''' arrays use the same row layout as Poligono_G, and the same Point object is refilled for
    ''' every vertex of both rings.
    ''' </summary>
    Public Function Poligono_con_isola_G(ByVal C_VB(,) As Double, ByVal C_VI(,) As Double) As BoundaryGeometry
        Dim P, V As PolygonGeometry
        Dim B As BoundaryGeometry
        Dim p0 As point
        Try
            P = CreateObject("GeoMedia.PolygonGeometry")
            V = CreateObject("GeoMedia.PolygonGeometry")
            B = CreateObject("GeoMedia.BoundaryGeometry")
            p0 = CreateObject("GeoMedia.Point")


            'esterno
            For i = 0 To UBound(C_VB)
                p0.X = C_VB(i, 0)
                p0.Y = C_VB(i, 1)
                P.Points.Add(p0)
            Next

            'interno
            For i = 0 To UBound(C_VI)
                p0.X = C_VI(i, 0)
                p0.Y = C_VI(i, 1)
                V.Points.Add(p0)
            Next

            ' The outer ring becomes Exterior and the inner ring is the only entry added to Holes.
            B.Exterior = P
            B.Holes.Add(V)

            Return B

        Catch ex As Exception
            logger.Error("Errore nella creazione geometria (funzione Poligono_con_isola_G): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            B = Nothing
            P = Nothing
            V = Nothing
            p0 = Nothing

        End Try

    End Function

    ''' <summary>
    ''' C_VI holds one n×2 Double array per hole, laid out like C_VB. Each hole is added to Holes
    ''' as its own polygon, so an empty list adds no hole.
    ''' </summary>
    Public Function Poligono_con_isole_G(ByVal C_VB(,) As Double, ByVal C_VI As ArrayList) As BoundaryGeometry
        Dim P, V As PolygonGeometry
        Dim p0 As point
        Dim B As BoundaryGeometry
        Try
            P = CreateObject("GeoMedia.PolygonGeometry")
            V = CreateObject("GeoMedia.PolygonGeometry")

            B = CreateObject("GeoMedia.BoundaryGeometry")
            p0 = CreateObject("GeoMedia.Point")

            'esterno
            For i = 0 To UBound(C_VB)
                p0.X = C_VB(i, 0)
                p0.Y = C_VB(i, 1)
                P.Points.Add(p0)
            Next


            'interno
            For j = 0 To C_VI.Count - 1
                ' C_VI(j) comes out of the ArrayList as Object, so UBound and the (i, 0) indexing
                ' are late-bound. An element that is not a two-dimensional array throws here, and
                ' the whole call returns Nothing.
                For i = 0 To UBound(C_VI(j))
                    p0.X = C_VI(j)(i, 0)
                    p0.Y = C_VI(j)(i, 1)
                    V.Points.Add(p0)
                Next

                B.Holes.Add(V)
                ' A fresh polygon for each hole keeps the next hole's vertices out of the one just
                ' added to Holes.
                V = Nothing
                V = CreateObject("GeoMedia.PolygonGeometry")

            Next
            B.Exterior = P

            p0 = Nothing
            Return B

        Catch ex As Exception
            logger.Error("Errore nella creazione geometria (funzione Poligono_con_isole_G): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            P = Nothing
            p0 = Nothing
            B = Nothing
            V = Nothing

        End Try


    End Function

    ''' <summary>
    ''' Places Txt with its origin at C_T(0), C_T(1) and rotates it by Ang, which is given in
    ''' radians. C_T needs at least two elements. A shorter array throws, is logged, and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function Testo_G(ByVal Txt As String, ByVal Ang As Double, ByVal C_T() As Double) As TextPointGeometry
        Dim G As New TextPointGeometry

        Try
            G.text = Txt

            G.Origin.X = C_T(0)
            G.Origin.Y = C_T(1)

            G.Alignment = 9
            ' Rotation is set in degrees, so an Ang of PI/2 becomes 90.
            G.Rotation = AngInGra(Ang)
            Return G
        Catch ex As Exception
            logger.Error("Errore nella creazione geometria (funzione Testo_G): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            G = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Only the first two elements of C_P are read, as X and Y. Any further elements are ignored.
    ''' </summary>
    Public Function Punto_G(ByVal C_P() As Double) As PointGeometry
        Dim P As New PointGeometry
        Try
            P.Origin.X = C_P(0)
            P.Origin.Y = C_P(1)
            Return P
        Catch ex As Exception
            logger.Error("Errore nella creazione geometria (funzione Punto_G): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            P = Nothing
        End Try

    End Function

    Public Function OrPunto_G(ByVal C_P() As Double, ByVal A_P As Double) As OrientedPointGeometry
        Dim P As New OrientedPointGeometry
        Dim V As Vector

        Try
            V = CreateObject("GeoMedia.Vector")
            ' The orientation is the unit vector at angle A_P radians. A_P = 0 gives (1, 0), and
            ' A_P = PI/2 gives roughly (0, 1). The Vector object only carries these two values
            ' into Orientation.
            V.I = Cos(A_P)
            V.J = Sin(A_P)
            P.Origin.X = C_P(0)
            P.Origin.Y = C_P(1)
            P.Orientation.I = V.I
            P.Orientation.J = V.J
            V = Nothing
            Return P
        Catch ex As Exception
            logger.Error("Errore nella creazione geometria (funzione OrPunto_G): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            P = Nothing
            V = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Sets the start point from P_I and the end point from P_F, each taken from elements 0 and 1.
    ''' </summary>
    Public Function Segmento_G(ByVal P_I() As Double, ByVal P_F() As Double) As LineGeometry
        Dim S As LineGeometry
        Try
            S = CreateObject("GeoMedia.LineGeometry")
            S.Start.X = P_I(0)
            S.Start.Y = P_I(1)
            S.End.X = P_F(0)
            S.End.Y = P_F(1)
            Return S
        Catch ex As Exception
            logger.Error("Errore nella creazione geometria (funzione Segmento_G): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            S = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds an open polyline through the rows of C_VL in order, using the same row layout and
    ''' Point reuse as Poligono_G. An array with zero rows returns a polyline with no points.
    ''' </summary>
    Public Function Polilinea_G(ByVal C_VL(,) As Double) As PolylineGeometry
        Dim PL As New PolylineGeometry
        Dim V As point


        Try
            V = CreateObject("GeoMedia.Point")


            For i = 0 To UBound(C_VL)
                V.X = C_VL(i, 0)
                V.Y = C_VL(i, 1)
                PL.Points.Add(V)
            Next
            V = Nothing
            Return PL
        Catch ex As Exception
            logger.Error("Errore nella creazione geometria (funzione Polilinea_G): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            PL = Nothing
            V = Nothing
        End Try

    End Function

#End Region

#Region "Geometrie - utility"

    Private Function AngInGra(ByVal rad As Double) As Double
        ' Converts radians to degrees. For example, PI gives 180.
        AngInGra = 180.0# / PI * rad
    End Function

#End Region

End Class
End Namespace
