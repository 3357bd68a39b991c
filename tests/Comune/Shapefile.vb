''' <summary>
''' Reads back what a run wrote: the records of a .shp (parts and points) and of its .dbf.
''' </summary>
Public Class Shapefile

    ''' <summary>
    ''' One record of the .shp: its shape type, the index in Punti where each part starts, and its
    ''' points as {x, y} pairs; a null shape (type 0) leaves both lists empty.
    ''' </summary>
    Public Class Forma
        Public Tipo As Integer
        Public Parti As New List(Of Integer)
        Public Punti As New List(Of Double())
    End Class

    ''' <summary>
    ''' Both are filled in file order, so Forme(i) and Righe(i) belong to the same record, as the
    ''' .shp and .dbf of one layer list their records alike.
    ''' </summary>
    Public ReadOnly Forme As New List(Of Forma)
    Public ReadOnly Righe As New List(Of Dictionary(Of String, String))

    ''' <summary>The shape of the record whose field campo holds valore.</summary>
    Public Function FormaDi(campo As String, valore As String) As Forma
        ' If no row holds valore, FindIndex gives -1 and Forme(-1) throws; a field name missing
        ' from the rows throws KeyNotFoundException.
        Return Forme(Righe.FindIndex(Function(r) r(campo) = valore))
    End Function

    Public Sub New(percorsoSenzaEstensione As String)
        Using r As New BinaryReader(File.OpenRead(percorsoSenzaEstensione & ".shp"))
            ' Records begin after the fixed 100-byte main header of the shapefile format.
            r.BaseStream.Position = 100
            While r.BaseStream.Position < r.BaseStream.Length
                ' Skips the 8-byte record header (record number and content length), since each
                ' record is read by its type instead.
                r.ReadBytes(8)
                Dim f As New Forma With {.Tipo = r.ReadInt32()}
                If f.Tipo = 1 Then
                    f.Punti.Add({r.ReadDouble(), r.ReadDouble()})
                ElseIf f.Tipo <> 0 Then
                    ' Any other non-null type is read in the polyline/polygon layout: a 32-byte
                    ' bounding box, skipped here, then the counts, the part starts and the points.
                    r.ReadBytes(32)
                    Dim nParti = r.ReadInt32(), nPunti = r.ReadInt32()
                    For i = 1 To nParti : f.Parti.Add(r.ReadInt32()) : Next
                    For i = 1 To nPunti : f.Punti.Add({r.ReadDouble(), r.ReadDouble()}) : Next
                End If
                Forme.Add(f)
            End While
        End Using
        Using r As New BinaryReader(File.OpenRead(percorsoSenzaEstensione & ".dbf"))
            r.ReadBytes(4)
            ' dBASE header: record count at byte 4, header length at byte 8, record length at byte
            ' 10.
            Dim nRighe = r.ReadInt32(), lungIntestazione = r.ReadInt16(), lungRiga = r.ReadInt16()
            Dim campi As New List(Of KeyValuePair(Of String, Integer))
            r.BaseStream.Position = 32
            ' Field descriptors of 32 bytes each run from byte 32 to the 0x0D terminator; the name
            ' is the first 11 bytes, zero-padded, and the field length is byte 16.
            While r.PeekChar() <> &HD
                Dim descrittore = r.ReadBytes(32)
                campi.Add(New KeyValuePair(Of String, Integer)(Text.Encoding.ASCII.GetString(descrittore, 0, 11).TrimEnd(ChrW(0)), descrittore(16)))
            End While
            r.BaseStream.Position = lungIntestazione
            For i = 1 To nRighe
                ' Each row starts with a deletion flag byte that is not field data.
                r.ReadByte()
                Dim riga As New Dictionary(Of String, String)
                For Each c In campi
                    ' Fields are fixed-width text, so every value comes back as a trimmed string,
                    ' such as "43200.00" for a numeric field.
                    riga(c.Key) = Text.Encoding.UTF8.GetString(r.ReadBytes(c.Value)).Trim()
                Next
                Righe.Add(riga)
            Next
        End Using
    End Sub

End Class
