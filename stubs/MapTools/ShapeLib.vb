' Stand-in for the MapTools shapelib wrapper (MapTools.ShapeLib): only the members the programs call,
' each handing on to Debian's shapelib (libshp.so.2).
Imports System.Runtime.InteropServices

Namespace MapTools

    Public Class ShapeLib

        Private Const LIB_SHP As String = "libshp.so.2"

        Public Enum ShapeType
            Point = 1
            Arc = 3
            PolyLine = 3
            Polygon = 5
        End Enum

        Public Enum PartType
            OuterRing = 2
            InnerRing = 3
            FirstRing = 4
            Ring = 5
        End Enum

        Public Enum DBFFieldType
            FTString = 0
            FTInteger = 1
            FTDouble = 2
        End Enum

        <DllImport(LIB_SHP, EntryPoint:="SHPCreate")> Private Shared Function SHPCreateNative(ByVal pszShapeFile As String, ByVal nShapeType As ShapeType) As IntPtr
        End Function

        ' The callers build paths with a backslash: the native library gets them with this system's separator.
        Public Shared Function SHPCreate(ByVal pszShapeFile As String, ByVal nShapeType As ShapeType) As IntPtr
            Return SHPCreateNative(pszShapeFile.Replace("\"c, IO.Path.DirectorySeparatorChar), nShapeType)
        End Function

        <DllImport(LIB_SHP)> Public Shared Sub SHPClose(ByVal hSHP As IntPtr)
        End Sub

        <DllImport(LIB_SHP)> Private Shared Sub SHPGetInfo(ByVal hSHP As IntPtr, ByRef pnEntities As Integer, ByRef pnShapeType As Integer, ByVal padfMinBound As Double(), ByVal padfMaxBound As Double())
        End Sub

        <DllImport(LIB_SHP)> Public Shared Function SHPCreateSimpleObject(ByVal nSHPType As ShapeType, ByVal nVertices As Integer, ByVal padfX As Double(), ByVal padfY As Double(), ByVal padfZ As Double()) As IntPtr
        End Function

        <DllImport(LIB_SHP)> Public Shared Function SHPCreateObject(ByVal nSHPType As ShapeType, ByVal nShapeId As Integer, ByVal nParts As Integer, ByVal panPartStart As Integer(), ByVal panPartType As PartType(), ByVal nVertices As Integer, ByVal padfX As Double(), ByVal padfY As Double(), ByVal padfZ As Double(), ByVal padfM As Double()) As IntPtr
        End Function

        <DllImport(LIB_SHP, EntryPoint:="SHPWriteObject")> Private Shared Function SHPWriteObjectNative(ByVal hSHP As IntPtr, ByVal iShape As Integer, ByVal psObject As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' Writes the object at iShape; an index at or past the record count appends (-1), as a release
        ''' build of shapelib does.
        ''' </summary>
        Public Shared Function SHPWriteObject(ByVal hSHP As IntPtr, ByVal iShape As Integer, ByVal psObject As IntPtr) As Integer
            Dim nEntities, nShapeType As Integer
            SHPGetInfo(hSHP, nEntities, nShapeType, New Double(3) {}, New Double(3) {})
            If iShape >= nEntities Then iShape = -1
            Return SHPWriteObjectNative(hSHP, iShape, psObject)
        End Function

        <DllImport(LIB_SHP)> Public Shared Sub SHPDestroyObject(ByVal psObject As IntPtr)
        End Sub

        <DllImport(LIB_SHP, EntryPoint:="DBFCreate")> Private Shared Function DBFCreateNative(ByVal pszDBFFile As String) As IntPtr
        End Function

        ''' <summary>
        ''' Like SHPCreate, this turns backslashes in the path into this system's separator before
        ''' the native call, whereas the public wrapper hands the path on unchanged.
        ''' </summary>
        Public Shared Function DBFCreate(ByVal pszDBFFile As String) As IntPtr
            Return DBFCreateNative(pszDBFFile.Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Function

        <DllImport(LIB_SHP)> Public Shared Sub DBFClose(ByVal hDBF As IntPtr)
        End Sub

        <DllImport(LIB_SHP)> Public Shared Function DBFAddField(ByVal hDBF As IntPtr, ByVal pszFieldName As String, ByVal eType As DBFFieldType, ByVal nWidth As Integer, ByVal nDecimals As Integer) As Integer
        End Function

        <DllImport(LIB_SHP)> Public Shared Function DBFGetFieldIndex(ByVal hDBF As IntPtr, ByVal pszFieldName As String) As Integer
        End Function

        <DllImport(LIB_SHP)> Public Shared Function DBFWriteStringAttribute(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer, ByVal pszFieldValue As String) As Integer
        End Function

        <DllImport(LIB_SHP)> Public Shared Function DBFWriteIntegerAttribute(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer, ByVal nFieldValue As Integer) As Integer
        End Function

        <DllImport(LIB_SHP)> Public Shared Function DBFWriteDoubleAttribute(ByVal hDBF As IntPtr, ByVal iShape As Integer, ByVal iField As Integer, ByVal dFieldValue As Double) As Integer
        End Function

    End Class

End Namespace
