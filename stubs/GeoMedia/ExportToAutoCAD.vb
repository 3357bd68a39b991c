' Stand-in for the GeoMedia AutoCAD export (Intergraph.GeoMedia.ExportToAutoCAD.ExportToAutoCADService):
' writes the geometries of the input recordset's rows into a plain ASCII DXF (an ENTITIES section only), on
' the layer LayerName with colour Color and, when set, line type LineTypeName. Append adds to the file that
' an earlier Execute wrote. Text heights are 1 drawing unit (the stored text has no size).
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Intergraph.GeoMedia.PClient

Namespace Intergraph.GeoMedia.ExportToAutoCAD

    <ProgId("GeoMedia.ExportToAutoCADService")> Public Class ExportToAutoCADService

        Private Const Ending As String = "0" & vbCrLf & "ENDSEC" & vbCrLf & "0" & vbCrLf & "EOF" & vbCrLf

        ''' <summary>Kept, not read: only the line type's name goes into the DXF.</summary>
        Public Property LineTypesFileName As String
        Public Property LineTypeName As String
        Public Property InputRecordset As GRecordset
        Public Property OutputFileName As String
        Public Property InputGeometryFieldName As String
        ''' <summary>Kept, not used: the output is always DXF.</summary>
        Public Property OutputFileType As Integer
        Public Property LayerName As String
        Public Property Color As Integer
        Public Property Append As Boolean

        Public Sub Execute()
            Dim path As String = Sql.LocalPath(OutputFileName)
            Dim encoding As Encoding = Encoding.GetEncoding(28591)
            Dim dxf As New StringBuilder
            If Append AndAlso File.Exists(path) Then
                Dim existing As String = File.ReadAllText(path, encoding)
                If Not existing.EndsWith(Ending) Then Throw New InvalidDataException("Not a DXF this export wrote: " & OutputFileName)
                dxf.Append(existing.Substring(0, existing.Length - Ending.Length))
            Else
                Pair(dxf, 0, "SECTION")
                Pair(dxf, 2, "ENTITIES")
            End If
            Dim column As Integer = InputRecordset.GFields.IndexOf(InputGeometryFieldName)
            For Each row As Object() In InputRecordset.AllRows()
                If TypeOf row(column) Is Byte() Then WriteEntity(dxf, GeometryText.Decode(row(column)))
            Next
            dxf.Append(Ending)
            File.WriteAllText(path, dxf.ToString(), encoding)
        End Sub

        Private Sub WriteEntity(ByVal dxf As StringBuilder, ByVal g As StoredGeometry)
            Select Case g.Kind
                Case "POINT", "ORIENTEDPOINT"
                    Header(dxf, "POINT")
                    Vertex(dxf, g.Parts(0), 0, 10)
                Case "TEXT"
                    Header(dxf, "TEXT")
                    Vertex(dxf, g.Parts(0), 0, 10)
                    Pair(dxf, 40, Number(1))
                    Pair(dxf, 1, g.Text)
                    Pair(dxf, 50, Number(g.Angle))
                Case "LINE"
                    Header(dxf, "LINE")
                    Vertex(dxf, g.Parts(0), 0, 10)
                    Vertex(dxf, g.Parts(0), 1, 11)
                Case Else
                    ' POLYLINE, POLYGON, BOUNDARY: one polyline per part, closed for rings.
                    For Each part As Double() In g.Parts
                        Header(dxf, "POLYLINE")
                        Pair(dxf, 66, "1")
                        Vertex(dxf, New Double() {0, 0}, 0, 10)
                        Pair(dxf, 70, If(g.Kind = "POLYLINE", "0", "1"))
                        For k As Integer = 0 To part.Length \ 2 - 1
                            Pair(dxf, 0, "VERTEX")
                            Pair(dxf, 8, LayerName)
                            Vertex(dxf, part, k, 10)
                        Next
                        Pair(dxf, 0, "SEQEND")
                        Pair(dxf, 8, LayerName)
                    Next
            End Select
        End Sub

        Private Sub Header(ByVal dxf As StringBuilder, ByVal entity As String)
            Pair(dxf, 0, entity)
            Pair(dxf, 8, LayerName)
            If Not String.IsNullOrEmpty(LineTypeName) Then Pair(dxf, 6, LineTypeName)
            Pair(dxf, 62, Color.ToString(CultureInfo.InvariantCulture))
        End Sub

        ''' <summary>Vertex k of coordinates as the group codes code (x), code + 10 (y), code + 20 (z = 0).</summary>
        Private Sub Vertex(ByVal dxf As StringBuilder, ByVal coordinates As Double(), ByVal k As Integer, ByVal code As Integer)
            Pair(dxf, code, Number(coordinates(2 * k)))
            Pair(dxf, code + 10, Number(coordinates(2 * k + 1)))
            Pair(dxf, code + 20, Number(0))
        End Sub

        Private Sub Pair(ByVal dxf As StringBuilder, ByVal code As Integer, ByVal value As String)
            dxf.Append(code.ToString(CultureInfo.InvariantCulture)).Append(vbCrLf).Append(value).Append(vbCrLf)
        End Sub

        Private Function Number(ByVal d As Double) As String
            Return d.ToString("R", CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
