' Writes single geometries into an already open shapefile through the MapTools ShapeLib wrapper:
' polygons with optional island rings, points, two-point connecting lines, free polylines and
' five-vertex raster frames. Each method follows the same sequence. It builds a native shape
' object from coordinate arrays, writes it at record index DatiShape.maxID - 1, then destroys the
' native object. The caller owns the shapefile handle and sets maxID before each call, so the
' record slot is chosen outside this class. On an exception a method logs through logger.Error and
' through PrintLine on the file number in log, then returns False.
Imports System.Text.Encoding
Imports it.dalbeno.norratra.Cxf2ShapeConverter.objects
Imports MapTools
Imports Microsoft.VisualBasic
Imports System.IO


Namespace utilities
Public Class GeneraGeomShp
    ''' <summary>
    ''' File number used by PrintLine in every error path. It must refer to a file opened for
    ''' output, such as the number CreafilePerScrivere returns.
    ''' </summary>
    Public log As Integer
    ''' <summary>
    ''' crea la geometria poligonale usando la libreria MapTools
    ''' </summary>
    Public Function CostrusciPoligono(ByVal bordo As Caratt_bordo, ByVal DatiShape As InfoShape) As Boolean
        Dim Oggetto As IntPtr
        Try
            'creazione del poligono
            If (bordo.N_Isole = 0) Then
                'Poligono semplice
                Oggetto = ShapeLib.SHPCreateSimpleObject(ShapeLib.ShapeType.Polygon, bordo.NverticiTot, bordo.CoordVerticiX, bordo.CoordVerticiY, Nothing) 'Creo forma
                ' maxID - 1 turns the one-based count kept by the caller into a zero-based record
                ' index. For example, maxID 3 writes record 2.
                ShapeLib.SHPWriteObject(DatiShape.FileShp, DatiShape.maxID - 1, Oggetto) 'Scrivo forma
                ShapeLib.SHPDestroyObject(Oggetto) 'distruggo forma
            Else
                If (bordo.N_Isole = 1) Then
                    'Poligono con un buco
                    Dim paramStart(1) As Integer
                    Dim typeStart(1) As ShapeLib.PartType
                    paramStart(0) = 0
                    ' The two rings share the flat coordinate arrays. The outer boundary occupies
                    ' vertices 0 to NverticiBordo - 1, and the single island runs from
                    ' NverticiBordo to NverticiTot - 1.
                    paramStart(1) = bordo.NverticiBordo
                    typeStart(0) = ShapeLib.PartType.Ring
                    typeStart(1) = ShapeLib.PartType.FirstRing
                    Oggetto = ShapeLib.SHPCreateObject(ShapeLib.ShapeType.Polygon, DatiShape.maxID - 1, 2, paramStart, Nothing, bordo.NverticiTot, bordo.CoordVerticiX, bordo.CoordVerticiY, Nothing, Nothing) 'Creo forma
                    ShapeLib.SHPWriteObject(DatiShape.FileShp, DatiShape.maxID - 1, Oggetto) 'Scrivo forma
                    ShapeLib.SHPDestroyObject(Oggetto) 'distruggo forma
                Else
                    'Poligono con più buchi
                    Dim paramStart(bordo.N_Isole) As Integer
                    Dim typeStart(bordo.N_Isole) As ShapeLib.PartType
                    ' paramStart holds one start offset per ring, N_Isole + 1 in all. The outer
                    ' boundary comes first, then each island in the order its vertices follow in
                    ' CoordVerticiX and CoordVerticiY.
                    paramStart(0) = 0
                    paramStart(1) = bordo.NverticiBordo
                    typeStart(0) = ShapeLib.PartType.OuterRing
                    typeStart(1) = ShapeLib.PartType.InnerRing
                    Dim num As Integer
                    ' Each island starts at the previous start plus the previous ring's vertex
                    ' count. The loop stops at N_Isole - 2 because the last island's length is not
                    ' needed: it ends at NverticiTot. For example, a border of 10 vertices with
                    ' islands of 5, 6 and 4 gives starts 0, 10, 15 and 21.
                    For num = 0 To bordo.N_Isole - 2
                        paramStart(num + 2) = paramStart(num + 1) + bordo.NverticiIsole(num)
                        typeStart(num + 2) = ShapeLib.PartType.InnerRing
                    Next
                    ' The part count passed is N_Isole + 1, matching the length of paramStart, so
                    ' the library reads every computed start offset.
                    Oggetto = ShapeLib.SHPCreateObject(ShapeLib.ShapeType.Polygon, DatiShape.maxID - 1, bordo.N_Isole + 1, paramStart, Nothing, bordo.NverticiTot, bordo.CoordVerticiX, bordo.CoordVerticiY, Nothing, Nothing) 'Creo forma
                    ShapeLib.SHPWriteObject(DatiShape.FileShp, DatiShape.maxID - 1, Oggetto) 'Scrivo forma
                    ShapeLib.SHPDestroyObject(Oggetto) 'distruggo forma
                End If
            End If
            Return True
        Catch ex As Exception
            logger.Error("Errore nella geometria " & bordo.Cod_Bordo & " del file: " & DatiShape.PathShp & " (funzione CostrusciPoligono): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella geometria " & bordo.Cod_Bordo & " del file: " & DatiShape.PathShp & " (funzione CostrusciPoligono) " & ex.Message)
            Return False
        Finally
            Oggetto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' crea la geometria puntuale usando la libreria MapTools
    ''' </summary>
    Public Function CostruisciTestoPuntiforme_perBordo(ByVal bordo As Caratt_bordo, ByVal DatiShape As InfoShape, sempreinterno As Boolean) As Boolean
        Dim Oggetto As IntPtr
        Dim Xpoint(0), Ypoint(0) As Double
        Try
            ' Uses the interior point when sempreinterno is set, otherwise the exterior point.
            ' Both arrays are read as X at index 0 and Y at index 1.
            If sempreinterno = True Then
                Xpoint(0) = bordo.P_Interno(0)
                Ypoint(0) = bordo.P_Interno(1)
            Else
                Xpoint(0) = bordo.P_Esterno(0)
                Ypoint(0) = bordo.P_Esterno(1)
            End If

            ' A point shape carries exactly one vertex, hence the count of 1 and the one-element
            ' arrays.
            Oggetto = ShapeLib.SHPCreateSimpleObject(ShapeLib.ShapeType.Point, 1, Xpoint, Ypoint, Nothing) 'Creo forma
            ShapeLib.SHPWriteObject(DatiShape.FileShp, DatiShape.maxID - 1, Oggetto) 'Scrivo forma
            ShapeLib.SHPDestroyObject(Oggetto) 'distruggo forma
            Return True
        Catch ex As Exception
            logger.Error("Errore nella geometria " & bordo.Cod_Bordo & " del file: " & DatiShape.PathShp & " (funzione CostruisciTestoPuntiforme_perBordo): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella geometria " & bordo.Cod_Bordo & " del file: " & DatiShape.PathShp & " (funzione CostruisciTestoPuntiforme_perBordo); " & ex.Message)
            Return False
        Finally
            Oggetto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' crea la geometria puntuale usando la libreria MapTools
    ''' </summary>
    Public Function CostruisciTestoPuntiforme(ByVal coord_testo As Double(), ByVal DatiShape As InfoShape) As Boolean
        Dim Oggetto As IntPtr
        Dim Xpoint(0), Ypoint(0) As Double
        Try
            ' coord_testo must hold at least two values, X then Y. A shorter array raises an
            ' exception that is logged and turns into False.
            Xpoint(0) = coord_testo(0)
            Ypoint(0) = coord_testo(1)

            Oggetto = ShapeLib.SHPCreateSimpleObject(ShapeLib.ShapeType.Point, 1, Xpoint, Ypoint, Nothing) 'Creo forma
            ShapeLib.SHPWriteObject(DatiShape.FileShp, DatiShape.maxID - 1, Oggetto) 'Scrivo forma
            ShapeLib.SHPDestroyObject(Oggetto) 'distruggo forma
            Return True
        Catch ex As Exception
            logger.Error("Errore nella geometria del file: " & DatiShape.PathShp & " (funzione CostruisciTestoPuntiforme): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: nella geometria del file: " & DatiShape.PathShp & " (funzione CostruisciTestoPuntiforme); " & ex.Message)
            Return False
        Finally
            Oggetto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' crea la geometria lineare usando la libreria MapTools
    ''' </summary>
    Public Function CostruisciLineaColl(ByVal datiShape As InfoShape, ByVal bordo As Caratt_bordo) As Boolean
        Dim Oggetto As IntPtr
        Try
            ' This early False writes nothing and logs nothing, unlike the error path. Callers can
            ' only tell a skipped line from a failure through the log.
            If (bordo.P_Esterno(0) = bordo.P_Interno(0)) And (bordo.P_Esterno(1) = bordo.P_Interno(1)) Then
                'SE IL PUNTO CENTRALE È AL CENTRO DELLA CIRCONFERENZA SI RISCHIA DI AVERE DUE PUNTI UGUALI
                'LA COSA DA FARE È NON SCRIVERE LA GEOMETRIA QUANDO SI HA QUESTO PROBLEMA
                Return False
            Else
                Dim Xpoint(1), Ypoint(1) As Double
                Xpoint(0) = bordo.P_Esterno(0)
                Ypoint(0) = bordo.P_Esterno(1)
                Xpoint(1) = bordo.P_Interno(0)
                Ypoint(1) = bordo.P_Interno(1)
                ' The line runs from the exterior point to the interior point as a two-vertex
                ' polyline.
                Oggetto = ShapeLib.SHPCreateSimpleObject(ShapeLib.ShapeType.PolyLine, 2, Xpoint, Ypoint, Nothing) 'Creo forma
                ShapeLib.SHPWriteObject(datiShape.FileShp, datiShape.maxID - 1, Oggetto) 'Scrivo forma
                ShapeLib.SHPDestroyObject(Oggetto) 'distruggo forma
                Return True
            End If
        Catch ex As Exception
            logger.Error("Errore nel linea di collegamento per " & bordo.Cod_Bordo & " del file: " & datiShape.PathShp & " (funzione CostruisciLineaColl): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: linea di collegamento per " & bordo.Cod_Bordo & " del file: " & datiShape.PathShp & " (funzione CostruisciLineaColl)  " & ex.Message)
            Return False
        Finally
            Oggetto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' crea la geometria lineare usando la libreria MapTools
    ''' </summary>
    Public Function CostruisciLinea(ByVal datiShape As InfoShape, ByVal Coord_Polilinea(,) As Double) As Boolean
        ' UBound on a two-dimensional array gives the upper bound of the first dimension, so num
        ' is the row count. A (3,1) array gives 4 vertices, with column 0 as X and column 1 as Y.
        Dim num As Long = UBound(Coord_Polilinea) + 1
        Dim xPoint(num - 1) As Double
        Dim yPoint(num - 1) As Double
        Dim Oggetto As IntPtr
        Try
            Dim i As Integer
            For i = 0 To num - 1
                xPoint(i) = Coord_Polilinea(i, 0)
                yPoint(i) = Coord_Polilinea(i, 1)
            Next
            Oggetto = ShapeLib.SHPCreateSimpleObject(ShapeLib.ShapeType.PolyLine, num, xPoint, yPoint, Nothing) 'Creo forma
            ShapeLib.SHPWriteObject(datiShape.FileShp, datiShape.maxID - 1, Oggetto) 'Scrivo forma
            ShapeLib.SHPDestroyObject(Oggetto) 'distruggo forma
            Return True
        Catch ex As Exception
            logger.Error("Errore nella costruzione della linea del file: " & datiShape.PathShp & " (funzione CostruisciLinea): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: linea del file: " & datiShape.PathShp & " (funzione CostruisciLinea)  " & ex.Message)
            Return False
        Finally
            Oggetto = Nothing
            xPoint = Nothing
            yPoint = Nothing
        End Try
    End Function

    ''' <summary>
    ''' crea la geometria lineare usando la libreria MapTools
    ''' </summary>
    Public Function CostruisciRiferimRaster(ByVal datiShape As InfoShape, ByVal Coord_Polig(,) As Double) As Boolean
        ' num is the row count: rows 0..4 give the 5 vertices of the closed rectangle.
        Dim num As Long = UBound(Coord_Polig) + 1
        Dim xPoint(num - 1) As Double
        Dim yPoint(num - 1) As Double
        Dim Oggetto As IntPtr
        Try
            Dim i As Integer
            For i = 0 To num - 1
                xPoint(i) = Coord_Polig(i, 0)
                yPoint(i) = Coord_Polig(i, 1)
            Next
            ' The vertex count passed is fixed at 5 rather than num, so the shape keeps only the
            ' first five copied vertices.
            Oggetto = ShapeLib.SHPCreateSimpleObject(ShapeLib.ShapeType.Polygon, 5, xPoint, yPoint, Nothing) 'Creo forma
            ShapeLib.SHPWriteObject(datiShape.FileShp, datiShape.maxID - 1, Oggetto) 'Scrivo forma
            ShapeLib.SHPDestroyObject(Oggetto) 'distruggo forma
            Return True
        Catch ex As Exception
            logger.Error("Errore nella costruzione del riferimento raster del file: " & datiShape.PathShp & " (funzione CostruisciRiferimRaster): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(log, "Errore: riferimento raster del file: " & datiShape.PathShp & " (funzione CostruisciRiferimRaster)  " & ex.Message)
            Return False
        Finally
            Oggetto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a column index by name in an open DBF handle. Shapelib returns -1 when no field has
    ''' that name.
    ''' </summary>
    Public Function ReturnIdField(ByVal file As IntPtr, ByVal NomeCampo As String) As Integer
        Return ShapeLib.DBFGetFieldIndex(file, NomeCampo)
    End Function

End Class
End Namespace
