' Stand-in for the GeoMedia basic geometry objects (Intergraph.GeoMedia.PBasic): plain classes that hold
' coordinates, with only the members CxfNorlebexConverter calls.
Imports System.Runtime.InteropServices

Namespace Intergraph.GeoMedia.PBasic

    <ProgId("GeoMedia.Point")> Public Class Point
        Public Property X As Double
        Public Property Y As Double
    End Class

    <ProgId("GeoMedia.Vector")> Public Class Vector
        Public Property I As Double
        Public Property J As Double
    End Class

    ''' <summary>
    ''' Vertices of a polygon or polyline. Add copies the coordinates, so one Point can be changed and added again.
    ''' </summary>
    Public Class Points
        Friend ReadOnly Items As New List(Of Point)

        Public Sub Add(ByVal point As Point)
            Items.Add(New Point With {.X = point.X, .Y = point.Y})
        End Sub
    End Class

    <ProgId("GeoMedia.PolygonGeometry")> Public Class PolygonGeometry
        Public ReadOnly Property Points As New Points
    End Class

    Public Class PolylineGeometry
        Public ReadOnly Property Points As New Points
    End Class

    <ProgId("GeoMedia.LineGeometry")> Public Class LineGeometry
        Public ReadOnly Property Start As New Point
        Public ReadOnly Property [End] As New Point
    End Class

    Public Class PointGeometry
        Public ReadOnly Property Origin As New Point
    End Class

    Public Class OrientedPointGeometry
        Public ReadOnly Property Origin As New Point
        Public ReadOnly Property Orientation As New Vector
    End Class

    Public Class TextPointGeometry
        Public Property Text As String
        Public ReadOnly Property Origin As New Point
        Public Property Alignment As Integer
        ''' <summary>Degrees.</summary>
        Public Property Rotation As Double
    End Class

    Public Class GeometryCollection
        Friend ReadOnly Items As New List(Of Object)

        Public Sub Add(ByVal geometry As Object)
            Items.Add(geometry)
        End Sub
    End Class

    ''' <summary>
    ''' A polygon with holes: each entry of Holes is a PolygonGeometry.
    ''' </summary>
    <ProgId("GeoMedia.BoundaryGeometry")> Public Class BoundaryGeometry
        Public Property Exterior As Object
        Public ReadOnly Property Holes As New GeometryCollection
    End Class

End Namespace
