' Stand-in for the GeoMedia shapefile export (the "GeoMedia.ExportToShapeFileService" object): writes the
' input recordset's rows as OutputFileName .shp/.shx/.dbf through shapelib (MapTools.ShapeLib). The shape
' type follows OutputGeometrySubtype, the feature's GeometryType: 1 line (arc), 2 area (polygon), 10 point.
' Every non-geometry field becomes a DBF field (names cut to 10 characters, made unique); nulls stay blank.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Intergraph.GeoMedia.PClient
Imports MapTools

Namespace Intergraph.GeoMedia.ExportToShapeFile

    <ProgId("GeoMedia.ExportToShapeFileService")> Public Class ExportToShapeFileService

        Public Property InputRecordset As GRecordset
        ''' <summary>Path without extension.</summary>
        Public Property OutputFileName As String
        Public Property InputGeometryFieldName As String
        Public Property OutputGeometrySubtype As Integer
        ''' <summary>Only False (a new shapefile) is supported.</summary>
        Public Property Append As Boolean

        Public Sub Execute()
            If Append Then Throw New NotSupportedException("Appending to a shapefile is not supported.")
            Dim shapeType As ShapeLib.ShapeType
            Select Case OutputGeometrySubtype
                Case 1 : shapeType = ShapeLib.ShapeType.Arc
                Case 2 : shapeType = ShapeLib.ShapeType.Polygon
                Case 10 : shapeType = ShapeLib.ShapeType.Point
                Case Else : Throw New NotSupportedException("Geometry subtype not supported: " & OutputGeometrySubtype)
            End Select
            Dim fields As GFields = InputRecordset.GFields
            Dim geometryColumn As Integer = fields.IndexOf(InputGeometryFieldName)
            Dim shp As IntPtr = ShapeLib.SHPCreate(OutputFileName, shapeType)
            If shp = IntPtr.Zero Then Throw New IOException("Cannot create " & OutputFileName & ".shp")
            Dim dbf As IntPtr = ShapeLib.DBFCreate(OutputFileName)
            Try
                If dbf = IntPtr.Zero Then Throw New IOException("Cannot create " & OutputFileName & ".dbf")
                Dim columns As New List(Of Integer)
                Dim dbfFields As New List(Of Integer)
                Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To fields.Count - 1
                    Dim field As GField = fields(i)
                    If i = geometryColumn OrElse field.Type = 32 Then Continue For
                    Dim added As Integer
                    Select Case field.Type
                        Case 1, 3, 4
                            added = ShapeLib.DBFAddField(dbf, DbfName(field.Name, names), ShapeLib.DBFFieldType.FTInteger, 10, 0)
                        Case 7
                            added = ShapeLib.DBFAddField(dbf, DbfName(field.Name, names), ShapeLib.DBFFieldType.FTDouble, 19, 8)
                        Case Else
                            added = ShapeLib.DBFAddField(dbf, DbfName(field.Name, names), ShapeLib.DBFFieldType.FTString, If(field.Size > 0 AndAlso field.Size < 254, field.Size, 254), 0)
                    End Select
                    If added < 0 Then Throw New IOException("Cannot add the field " & field.Name & " to " & OutputFileName & ".dbf")
                    columns.Add(i)
                    dbfFields.Add(added)
                Next
                For Each row As Object() In InputRecordset.AllRows()
                    If Not TypeOf row(geometryColumn) Is Byte() Then Continue For
                    Dim shape As IntPtr = MakeShape(shapeType, GeometryText.Decode(row(geometryColumn)))
                    Dim record As Integer = ShapeLib.SHPWriteObject(shp, -1, shape)
                    ShapeLib.SHPDestroyObject(shape)
                    If record < 0 Then Throw New IOException("Cannot write a shape to " & OutputFileName & ".shp")
                    For k As Integer = 0 To columns.Count - 1
                        Dim value As Object = row(columns(k))
                        If value Is Nothing OrElse IsDBNull(value) Then Continue For
                        Select Case fields(columns(k)).Type
                            Case 1, 3, 4 : ShapeLib.DBFWriteIntegerAttribute(dbf, record, dbfFields(k), CInt(value))
                            Case 7 : ShapeLib.DBFWriteDoubleAttribute(dbf, record, dbfFields(k), CDbl(value))
                            Case Else : ShapeLib.DBFWriteStringAttribute(dbf, record, dbfFields(k), CStr(value))
                        End Select
                    Next
                Next
            Finally
                ShapeLib.SHPClose(shp)
                If dbf <> IntPtr.Zero Then ShapeLib.DBFClose(dbf)
            End Try
        End Sub

        ''' <summary>
        ''' A point from the first coordinate; an arc with one part per stored part; a polygon with its rings closed,
        ''' the exterior clockwise and the holes counter-clockwise.
        ''' </summary>
        Private Function MakeShape(ByVal shapeType As ShapeLib.ShapeType, ByVal g As StoredGeometry) As IntPtr
            If shapeType = ShapeLib.ShapeType.Point Then
                Return ShapeLib.SHPCreateSimpleObject(shapeType, 1, New Double() {g.Parts(0)(0)}, New Double() {g.Parts(0)(1)}, Nothing)
            End If
            Dim xs As New List(Of Double)
            Dim ys As New List(Of Double)
            Dim starts As New List(Of Integer)
            For p As Integer = 0 To g.Parts.Count - 1
                Dim part As Double() = g.Parts(p)
                Dim n As Integer = part.Length \ 2
                Dim order As New List(Of Integer)
                For k As Integer = 0 To n - 1
                    order.Add(k)
                Next
                If shapeType = ShapeLib.ShapeType.Polygon Then
                    If part(0) <> part(2 * n - 2) OrElse part(1) <> part(2 * n - 1) Then order.Add(0)
                    Dim area As Double = GeometryText.SignedArea(part)
                    If (p = 0 AndAlso area > 0) OrElse (p > 0 AndAlso area < 0) Then order.Reverse()
                End If
                starts.Add(xs.Count)
                For Each k As Integer In order
                    xs.Add(part(2 * k))
                    ys.Add(part(2 * k + 1))
                Next
            Next
            Return ShapeLib.SHPCreateObject(shapeType, -1, starts.Count, starts.ToArray(), Nothing, xs.Count, xs.ToArray(), ys.ToArray(), Nothing, Nothing)
        End Function

        ''' <summary>The name cut to the DBF's 10 characters; a repeated one gets a number at its end.</summary>
        Private Function DbfName(ByVal name As String, ByVal used As HashSet(Of String)) As String
            Dim result As String = If(name.Length > 10, name.Substring(0, 10), name)
            Dim counter As Integer = 1
            While used.Contains(result)
                Dim suffix As String = counter.ToString()
                result = If(name.Length > 10 - suffix.Length, name.Substring(0, 10 - suffix.Length), name) & suffix
                counter += 1
            End While
            used.Add(result)
            Return result
        End Function

    End Class

End Namespace
