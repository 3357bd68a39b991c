' Stand-in for the GeoMedia coordinate-system services (Intergraph.GeoMedia.PCSS and the "CoordSystem" object).
' A coordinate-system file (.csf) is plain text of Key=Value lines (blank lines and lines starting with ";"
' ignored), its keys the columns of the warehouse's GCoordSystem table (CoordSystem.Columns).
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Intergraph.GeoMedia.PCSS

    Public Enum CSSReferenceSpaceConstants
        ProjectionSpace = 1
    End Enum

    <ProgId("CoordSystem")> Public Class CoordSystem

        ''' <summary>The columns of GCoordSystem, in table order.</summary>
        Friend Shared ReadOnly Columns As String() = {"CSGUID", "Name", "Projection", "Ellipsoid", "SemiMajorAxis",
            "InverseFlattening", "OriginLatitude", "CentralMeridian", "ScaleFactor", "FalseEasting", "FalseNorthing"}

        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub LoadFromFile(ByVal fileName As String)
            values.Clear()
            For Each line As String In File.ReadAllLines(PClient.Sql.LocalPath(fileName))
                line = line.Trim()
                If line = "" OrElse line.StartsWith(";") Then Continue For
                Dim equals As Integer = line.IndexOf("="c)
                If equals < 1 OrElse Array.IndexOf(Columns, line.Substring(0, equals).Trim()) < 0 Then
                    Throw New InvalidDataException("Not a coordinate-system line: " & line)
                End If
                values(line.Substring(0, equals).Trim()) = line.Substring(equals + 1).Trim()
            Next
            If Not values.ContainsKey("CSGUID") Then Throw New InvalidDataException("No CSGUID in " & fileName)
        End Sub

        ''' <summary>Fills row in place, one value per GCoordSystem column (Nothing for a key the file lacks).</summary>
        Public Sub FormatGCoordSystemTableRow(ByVal row As Object())
            For i As Integer = 0 To Math.Min(row.Length, Columns.Length) - 1
                row(i) = If(values.ContainsKey(Columns(i)), values(Columns(i)), Nothing)
            Next
        End Sub

        Public Sub LoadFromGCoordSystemTableRowFormat(ByVal row As Object())
            values.Clear()
            For i As Integer = 0 To Math.Min(row.Length, Columns.Length) - 1
                If row(i) IsNot Nothing AndAlso Not IsDBNull(row(i)) Then values(Columns(i)) = row(i)
            Next
        End Sub

    End Class

End Namespace
