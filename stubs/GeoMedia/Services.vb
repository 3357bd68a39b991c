' Stand-in for the GeoMedia geometry services (Intergraph.GeoMedia.PClient.GeometryStorageService and
' MeasurementService), plus the stand-in's own storage form of a geometry, which only its exporters read back.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports Intergraph.GeoMedia.PBasic

Namespace Intergraph.GeoMedia.PClient

    <ProgId("Geomedia.GeometryStorageService")> Public Class GeometryStorageService

        ''' <summary>
        ''' Stores any PBasic geometry as the bytes of one ASCII line (see GeometryText).
        ''' </summary>
        Public Sub GeometryToStorage(ByVal geometry As Object, ByRef storage As Object)
            storage = GeometryText.Encode(geometry)
        End Sub

    End Class

    <ProgId("GeoMedia.MeasurementService")> Public Class MeasurementService

        Public Property ReferenceSpace As PCSS.CSSReferenceSpaceConstants
        Public Property Geometry As Object
        ''' <summary>Kept, not used: the area is planar, in the coordinates' own units.</summary>
        Public Property CoordSystem As Object

        ''' <summary>
        ''' Planar area of a PolygonGeometry, or of a BoundaryGeometry's exterior minus its holes.
        ''' </summary>
        Public ReadOnly Property Area As Double
            Get
                Dim rings As List(Of Double()) = GeometryText.Rings(Geometry)
                Dim result As Double = Math.Abs(GeometryText.SignedArea(rings(0)))
                For i As Integer = 1 To rings.Count - 1
                    result -= Math.Abs(GeometryText.SignedArea(rings(i)))
                Next
                Return result
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A stored geometry read back: Kind is the first word of the storage line; each part holds x0 y0 x1 y1 ...
    ''' (one part for a point, line or polyline, one per ring for a polygon, exterior first).
    ''' </summary>
    Friend Class StoredGeometry
        Public Kind As String
        Public ReadOnly Parts As New List(Of Double())
        ''' <summary>Degrees: text rotation, or the direction of an oriented point.</summary>
        Public Angle As Double
        Public Alignment As Integer
        Public Text As String
    End Class

    ''' <summary>
    ''' Storage form: ASCII text, numbers in invariant culture, words separated by one space:
    '''   POINT x y | ORIENTEDPOINT x y i j | TEXT x y rotation alignment text...
    '''   LINE x1 y1 x2 y2 | POLYLINE n x1 y1 ... | POLYGON n x1 y1 ... | BOUNDARY rings n1 x y ... n2 x y ...
    ''' </summary>
    Friend Module GeometryText

        Friend Function Encode(ByVal geometry As Object) As Byte()
            Dim s As New StringBuilder
            If TypeOf geometry Is PointGeometry Then
                s.Append("POINT")
                AddNumbers(s, geometry.Origin.X, geometry.Origin.Y)
            ElseIf TypeOf geometry Is OrientedPointGeometry Then
                s.Append("ORIENTEDPOINT")
                AddNumbers(s, geometry.Origin.X, geometry.Origin.Y, geometry.Orientation.I, geometry.Orientation.J)
            ElseIf TypeOf geometry Is TextPointGeometry Then
                Dim t As TextPointGeometry = geometry
                s.Append("TEXT")
                AddNumbers(s, t.Origin.X, t.Origin.Y, t.Rotation, t.Alignment)
                s.Append(" ").Append(If(t.Text, "").Replace(vbCr, " ").Replace(vbLf, " "))
            ElseIf TypeOf geometry Is LineGeometry Then
                s.Append("LINE")
                AddNumbers(s, geometry.Start.X, geometry.Start.Y, geometry.End.X, geometry.End.Y)
            ElseIf TypeOf geometry Is PolylineGeometry Then
                s.Append("POLYLINE")
                AddRing(s, Coordinates(geometry.Points))
            ElseIf TypeOf geometry Is PolygonGeometry Then
                s.Append("POLYGON")
                AddRing(s, Coordinates(geometry.Points))
            ElseIf TypeOf geometry Is BoundaryGeometry Then
                Dim rings As List(Of Double()) = GeometryText.Rings(geometry)
                s.Append("BOUNDARY")
                AddNumbers(s, rings.Count)
                For Each ring As Double() In rings
                    AddRing(s, ring)
                Next
            Else
                Throw New ArgumentException("Geometry not supported by the storage service.")
            End If
            Return Encoding.UTF8.GetBytes(s.ToString())
        End Function

        Friend Function Decode(ByVal storage As Byte()) As StoredGeometry
            Dim line As String = Encoding.UTF8.GetString(storage)
            Dim words As String() = line.Split(" "c)
            Dim g As New StoredGeometry With {.Kind = words(0)}
            Select Case g.Kind
                Case "POINT"
                    g.Parts.Add(New Double() {Number(words(1)), Number(words(2))})
                Case "ORIENTEDPOINT"
                    g.Parts.Add(New Double() {Number(words(1)), Number(words(2))})
                    g.Angle = Math.Atan2(Number(words(4)), Number(words(3))) * 180.0 / Math.PI
                Case "TEXT"
                    words = line.Split(New Char() {" "c}, 6)
                    g.Parts.Add(New Double() {Number(words(1)), Number(words(2))})
                    g.Angle = Number(words(3))
                    g.Alignment = CInt(Number(words(4)))
                    g.Text = words(5)
                Case "LINE"
                    g.Parts.Add(New Double() {Number(words(1)), Number(words(2)), Number(words(3)), Number(words(4))})
                Case "POLYLINE", "POLYGON"
                    ReadRing(words, 1, g.Parts)
                Case "BOUNDARY"
                    Dim position As Integer = 2
                    For r As Integer = 1 To CInt(words(1))
                        position = ReadRing(words, position, g.Parts)
                    Next
                Case Else
                    Throw New InvalidOperationException("Not a geometry stored by this storage service.")
            End Select
            Return g
        End Function

        ''' <summary>
        ''' The rings of a PolygonGeometry or BoundaryGeometry: exterior first, then each hole.
        ''' </summary>
        Friend Function Rings(ByVal geometry As Object) As List(Of Double())
            Dim result As New List(Of Double())
            If TypeOf geometry Is PolygonGeometry Then
                result.Add(Coordinates(geometry.Points))
            ElseIf TypeOf geometry Is BoundaryGeometry Then
                result.AddRange(Rings(geometry.Exterior))
                For Each hole As Object In DirectCast(geometry, BoundaryGeometry).Holes.Items
                    result.Add(Coordinates(hole.Points))
                Next
            Else
                Throw New ArgumentException("Not an area geometry.")
            End If
            Return result
        End Function

        ''' <summary>Shoelace formula: positive for a counter-clockwise ring.</summary>
        Friend Function SignedArea(ByVal ring As Double()) As Double
            Dim n As Integer = ring.Length \ 2
            Dim sum As Double = 0
            For k As Integer = 0 To n - 1
                Dim nxt As Integer = (k + 1) Mod n
                sum += ring(2 * k) * ring(2 * nxt + 1) - ring(2 * nxt) * ring(2 * k + 1)
            Next
            Return sum / 2
        End Function

        Private Function Coordinates(ByVal points As Points) As Double()
            Dim result(2 * points.Items.Count - 1) As Double
            For k As Integer = 0 To points.Items.Count - 1
                result(2 * k) = points.Items(k).X
                result(2 * k + 1) = points.Items(k).Y
            Next
            Return result
        End Function

        Private Sub AddNumbers(ByVal s As StringBuilder, ByVal ParamArray numbers As Double())
            For Each d As Double In numbers
                s.Append(" ").Append(d.ToString("R", CultureInfo.InvariantCulture))
            Next
        End Sub

        Private Sub AddRing(ByVal s As StringBuilder, ByVal ring As Double())
            AddNumbers(s, ring.Length \ 2)
            AddNumbers(s, ring)
        End Sub

        Private Function ReadRing(ByVal words As String(), ByVal position As Integer, ByVal parts As List(Of Double())) As Integer
            Dim n As Integer = CInt(words(position))
            Dim ring(2 * n - 1) As Double
            For k As Integer = 0 To 2 * n - 1
                ring(k) = Number(words(position + 1 + k))
            Next
            parts.Add(ring)
            Return position + 1 + 2 * n
        End Function

        Private Function Number(ByVal word As String) As Double
            Return Double.Parse(word, CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
