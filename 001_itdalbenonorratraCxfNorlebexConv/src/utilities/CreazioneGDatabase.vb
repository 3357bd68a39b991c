' Builds a new GeoMedia Access warehouse for one conversion run. creaGDB creates the .mdb under
' the DATI subfolder of the output folder and writes one coordinate system row read from a .csf
' file. It then copies the feature tables of Template.mdb from the configuration folder through
' CreazioneFeatureDaVuoto. The coordinate system has to go in first because the copied geometry
' fields take its GUID. The feature list from that copy is kept for ReturnListaFeature and can be
' passed to CreateMeta, which reopens the closed warehouse to fill its GFeatures table.
Imports System.IO
Imports System.Data.OleDb
Imports Intergraph.GeoMedia.PClient
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities

Namespace utilities
Public Class CreazioneGDatabase

    Public Function ReturnListaFeature() As Collections.Specialized.ListDictionary
        Return ListaFeature
    End Function

    ''' <summary>
    ''' Set only by AggiungiFeature after a successful copy; it is Nothing before that and keeps its
    ''' earlier value when a copy fails.
    ''' </summary>
    Private ListaFeature As Collections.Specialized.ListDictionary

    ''' <summary>
    ''' Creates pathOut\DATI\name.mdb with the coordinate system of pathCsf and the feature classes
    ''' of the template warehouse Template.mdb in the configuration folder. Returns the path of the
    ''' new warehouse, closed, or Nothing on failure.
    ''' </summary>
    Public Function creaGDB(ByVal name As String, ByVal pathOut As String, ByVal pathCsf As String) As String

        ' For example, name RUN1 and pathOut C:\out give C:\out\DATI\RUN1.mdb.
        Dim path As String = pathOut & "\DATI\" & name & ".mdb"

        Try

            Dim db As GDatabase = CreaGDatabaseNuovo(path)
            If db Is Nothing Then Return Nothing

            ' AndAlso keeps the order: when the coordinate system cannot be written, the feature
            ' copy is skipped, since geometry fields need that row. The warehouse is closed either
            ' way before the result is checked.
            Dim esito As Boolean = AssocioSistemaCoord(pathCsf, db) AndAlso AggiungiFeature(db, getPathCartellaConfig() & "\Template.mdb") IsNot Nothing
            db.Close()

            If esito Then Return path
            Return Nothing

        Catch ex As Exception
            logger.Error("Errore nella creazione database " + path + " (funzione creaGDB): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The feature classes are copied without their metadata: each feature of listaFeature is
    ''' registered here in the GFeatures table of the warehouse at pathMdb, with its primary
    ''' geometry field and geometry type, as the template holds them.
    ''' </summary>
    Public Sub CreateMeta(ByVal pathMdb As String, ByVal listaFeature As Collections.Specialized.ListDictionary)

        Dim db As GDatabase = Nothing
        Dim rs As GRecordset

        Try

            db = CType(CreateObject("Access.GDatabase"), GDatabase)
            db.OpenDatabase(pathMdb)
            rs = db.OpenRecordset("GFeatures")

            ' Each InfoFeature gives one new GFeatures row with its name, primary geometry field
            ' and geometry type.
            For Each feature As InfoFeature In listaFeature.Values
                rs.AddNew()
                rs.GFields("FeatureName").Value = feature.FeatureName
                rs.GFields("PrimaryGeometryFieldName").Value = feature.GeometryName
                rs.GFields("GeometryType").Value = feature.GeometryType
                rs.Update()
            Next

            rs.Close()

        Catch ex As Exception
            logger.Error("Errore nella registrazione delle feature in " + pathMdb + " (funzione CreateMeta): " + ex.Message + "; " + ex.StackTrace)
        Finally
            ' Errors are only logged, so the caller gets no signal of a partial write; the
            ' database is closed in every case.
            If db IsNot Nothing Then db.Close()
            rs = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Creates the file and opens it on the same object. The open database is returned for the
    ''' caller to close; on failure the error is logged and Nothing is returned.
    ''' </summary>
    Private Function CreaGDatabaseNuovo(ByVal path As String) As GDatabase

        Dim db As GDatabase = Nothing

        Try

            db = CType(CreateObject("Access.GDatabase"), GDatabase)
            db.CreateDatabase(path, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            db.OpenDatabase(path)

            Return db

        Catch ex As Exception
            logger.Error("Errore nella creazione database " + path + " (funzione CreaGDatabaseNuovo): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            db = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Appends a fixed subfolder to the common application data folder; creaGDB looks for
    ''' Template.mdb there.
    ''' </summary>
    Public Function getPathCartellaConfig() As String

        Dim pathcommonconfig As String
        Dim pathUsercofnig As String

        Dim pathacc As String
        Dim pathaccout As String

        Try

            pathcommonconfig = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            pathUsercofnig = Environment.GetFolderPath(Environment.SpecialFolder.Personal)

            pathacc = pathcommonconfig & "\Dalbeno\CxfNorlebexConverter"
            pathaccout = pathacc

            Return pathaccout

        Catch ex As Exception
            logger.Error("Errore nella creazione database (funzione getPathCartellaConfig): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            pathcommonconfig = Nothing
            pathUsercofnig = Nothing
            pathacc = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns False when the .csf file is missing or any step fails. The coordinate system table's
    ''' name is looked up in the warehouse's alias table, by its GCoordSystemTable type, rather than
    ''' assumed. One new row is then filled from the loaded CoordSystem object.
    ''' </summary>
    Private Function AssocioSistemaCoord(ByVal indirizzoCsf As String, ByVal warehouse As GDatabase) As Boolean

        Dim strAliastable As String
        Dim strQuery As String
        Dim rsCoordsys As GRecordset
        Dim strCoordSystable As String
        Dim objCoordSys As Object
        Dim myArray() As Object
        Dim numcampi As Integer

        Try

            If Not File.Exists(indirizzoCsf) Then
                Return False
            End If

            objCoordSys = CreateObject("CoordSystem")

            objCoordSys.loadfromfile(indirizzoCsf)
            strAliastable = warehouse.GAliasTable

            ' Create query for GCoordSystemTable.
            strQuery = "SELECT TableName From " + strAliastable

            strQuery = strQuery + " WHERE TableType = "

            strQuery = strQuery + "'GCoordSystemTable'"

            ' Get name of coordinate system table.

            rsCoordsys = warehouse.OpenRecordset(strQuery, 4)

            strCoordSystable = rsCoordsys.GFields(0).Value

            rsCoordsys.Close()

            rsCoordsys = Nothing

            rsCoordsys = warehouse.OpenRecordset(strCoordSystable, 2)

            ' Create object array and populate with coordinate system data.

            numcampi = rsCoordsys.GFields.Count

            ReDim myArray(numcampi - 1)

            rsCoordsys.AddNew()

            objCoordSys.FormatGCoordSystemTableRow(myArray)

            For I = 0 To numcampi - 1
                rsCoordsys.GFields(I).Value = myArray(I)
            Next

            ' Add GCoordSystem table row to GCoordSystem.

            rsCoordsys.Update()

            rsCoordsys.MoveFirst()

            rsCoordsys.Close()
            rsCoordsys = Nothing

            objCoordSys = Nothing

            Return True

        Catch ex As Exception
            logger.Error("Errore nella creazione database - definizione sistema di coordinate (funzione AssocioSistemaCoord): " + ex.Message + "; " + ex.StackTrace)
            Return False
        Finally
            rsCoordsys = Nothing
            numcampi = Nothing
            myArray = Nothing
            objCoordSys = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the same GDatabase it was given when the copy succeeds, and Nothing otherwise;
    ''' creaGDB only tests the result against Nothing.
    ''' </summary>
    Private Function AggiungiFeature(ByVal GDB As GDatabase, ByVal pathvuoto As String) As GDatabase

        Dim objFeaGen As New CreazioneFeatureDaVuoto

        Try

            objFeaGen.DbNuovo = GDB

            If objFeaGen.CreaFeatures(pathvuoto) = True Then
                ListaFeature = objFeaGen.ReturnListaFeature
                Return objFeaGen.DbNuovo
            Else
                Return Nothing
            End If

        Catch ex As Exception
            logger.Error("Errore nella creazione database " + GDB.Name + " (funzione AggiungiFeature): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            objFeaGen = Nothing
        End Try

    End Function

End Class
End Namespace
