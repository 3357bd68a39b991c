' Rebuilds the feature tables of a template GeoMedia Access warehouse inside another warehouse
' that is already open. CreaFeatures first reads the template's GFeatures table through OleDb to
' learn each feature's geometry field and geometry type. It then opens the template as a GDatabase
' and, table by table, recreates the fields and indexes in the target held by DbNuovo. Geometry
' fields take the coordinate system GUID from the target's GCoordSystem table, so that table must
' already hold a row. The gathered feature info, with each table's list of non-key, non-geometry
' field names, is exposed by ReturnListaFeature.
Imports System.Data.OleDb
Imports Intergraph.GeoMedia.PClient
Imports it.dalbeno.norratra.CxfNorlebexConverter.objects
Imports it.dalbeno.norratra.CxfNorlebexConverter.utilities

Namespace utilities
Public Class CreazioneFeatureDaVuoto


    ''' <summary>
    ''' Target warehouse; it must be set through DbNuovo before CreaFeatures, since CreaTab and
    ''' InserisciCampoGeom read it. It is never opened or closed in this class.
    ''' </summary>
    Private GDB As GDatabase

    Public Property DbNuovo() As GDatabase
        Get
            Return GDB
        End Get
        Set(ByVal value As GDatabase)
            GDB = value
        End Set
    End Property

    ''' <summary>
    ''' Keyed by feature name as read from GFeatures, and ListDictionary lookups with table names
    ''' are case-sensitive. It holds Nothing until CreaFeatures runs.
    ''' </summary>
    Private ListaFeature As Collections.Specialized.ListDictionary

    ''' <summary>
    ''' Returns True only when every table was copied. On any failure it logs, closes the template
    ''' and returns False, but tables already appended to the target stay there.
    ''' </summary>
    Public Function CreaFeatures(ByVal pathDBvuoto As String) As Boolean

        CreaFeatures = False
        Dim db As GDatabase = Nothing

        Try

            'ricavo la lista delle feature con attributi geometrici
            ListaFeature = RicavaFeatureGeom(pathDBvuoto)

            'apro il db blu
            db = aproDBvuoto(pathDBvuoto)

            ' Tab is typed Object, so Name, GFields and the call to CercaChiavePrimaria are late
            ' bound.
            For Each Tab As Object In db.GTableDefs

                Dim nome As String = Tab.Name

                ' Warehouse metadata tables are not copied as features. Every other table needs an
                ' entry in GFeatures; without one objInfoFeature is Nothing, reading GeometryName
                ' throws and the whole run returns False.
                If nome = "GAliasTable" Or nome = "GCoordSystem" Or nome = "GSQLOperatorTable" Or nome = "ModificationLog" Or nome = "ModifiedTables" Or nome = "AttributeProperties" Or nome = "FieldLookup" Or nome = "GeometryProperties" Or nome = "GFeatures" Then
                    Continue For
                End If

                Dim objInfoFeature As InfoFeature
                objInfoFeature = ListaFeature.Item(nome)

                Dim NomeCampoGeometrico As String = objInfoFeature.GeometryName
                ' The key name is stored on the feature info for later use; it is Nothing when the
                ' template table has no primary index.
                Dim NomeCampoPartcolareChiave As String = CercaChiavePrimaria(Tab)
                objInfoFeature.NomeChiavePrimaria = NomeCampoPartcolareChiave

                Dim objTab As GTableDef

                objTab = CreaTab(nome, GDB)

                'scorro ogni campo
                objInfoFeature.attributi = New ArrayList

                ' Branch order matters: a field matching several tests is handled only by the
                ' first one, so a key field named CODACQUA gets the key treatment. The geometry
                ' and key fields are left out of attributi; every other field is added.
                For Each objCampo As GField In Tab.GFields

                    Dim campo As String = objCampo.Name

                    If campo = NomeCampoGeometrico Then
                        InserisciCampoGeom(objTab, objCampo)
                    ElseIf campo = NomeCampoPartcolareChiave Then
                        ' The key field gets a unique, required, non-primary index named after
                        ' itself; the primary index IDidx on the same field is added after the
                        ' table is appended.
                        GeneroCampoIndicizzato(objTab, objCampo, False, False, True, True)
                    ElseIf campo = "CODACQUA" Or campo = "CODSTRADA" Then
                        ' Unique but not required index, with nulls not ignored.
                        GeneroCampoIndicizzato(objTab, objCampo, False, False, True, False)
                        objInfoFeature.attributi.Add(campo)
                    ElseIf nome = "GC_PARTICELLA" And (campo = "CODPARTICELLA" Or campo = "DENOMINATORE" Or campo = "FOGLIO" Or campo = "NUMERO" Or campo = "SEZIONECENSUARIA" Or campo = "FOGLIO_MAPPALE" Or campo = "Mappale" Or campo = "MappaleAlice") Then
                        ' For these parcel fields the index ignores nulls and allows duplicates,
                        ' so it serves lookups only.
                        GeneroCampoIndicizzato(objTab, objCampo, True, False, False, False)
                        objInfoFeature.attributi.Add(campo)
                    ElseIf nome = "GC_EDIFICIO" And (campo = "CODPARTICELLA" Or campo = "FOGLIO_MAPPALE") Then
                        ' Same lookup-only index as for GC_PARTICELLA, limited to the two fields
                        ' the building table shares with it.
                        GeneroCampoIndicizzato(objTab, objCampo, True, False, False, False)
                        objInfoFeature.attributi.Add(campo)
                    Else
                        InserisciCampo(objTab, objCampo)
                        objInfoFeature.attributi.Add(campo)
                    End If

                Next

                'aggiorno il lista delle feature associando le feature come attributi
                ListaFeature.Item(nome) = objInfoFeature

                ' The primary index is added to objTab only after the table is in the target.
                GDB.GTableDefs.Append(objTab)

                NomeCampoGeometrico = Nothing
                'ora creo la chiave primaria sul campo indicizzato univoco
                GeneroChiavePrimaria(objTab, NomeCampoPartcolareChiave)

            Next

            ' Only the template is closed; the target stays open for the caller to close.
            db.Close()
            CreaFeatures = True

        Catch ex As Exception
            If db IsNot Nothing Then db.Close()
            logger.Error("Errore nella creazione features (funzione CreaFeatures): " + ex.Message + "; " + ex.StackTrace)
            CreaFeatures = False
        Finally
        End Try

        Return CreaFeatures

    End Function

    ''' <summary>
    ''' Any error is logged and replaced by a plain Exception carrying no message; CreaFeatures
    ''' catches it and returns False.
    ''' </summary>
    Private Function aproDBvuoto(ByVal pathDBvuoto As String) As GDatabase

        Dim db As GDatabase = Nothing

        Try


            db = CType(CreateObject("Access.GDatabase"), GDatabase)
            db.OpenDatabase(pathDBvuoto, , True)

            Return db

        Catch ex As Exception
            logger.Error("Errore nella apertura db di configurazione (funzione aproDBvuoto): " + ex.Message + "; " + ex.StackTrace)
            Dim e As New Exception
            Throw e
        Finally
            db = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The table is only created here, not appended; CreaFeatures appends it once all its fields
    ''' are in.
    ''' </summary>
    Private Function CreaTab(ByVal nome As String, ByVal db As GDatabase) As GTableDef

        Dim tab As GTableDef = Nothing
        Try

            tab = db.CreateTableDef(nome)
            tab.Name = nome

            Return tab

        Catch ex As Exception
            logger.Error("Errore nella creazione tabella " + nome + " (funzione CreaTab): " + ex.Message + "; " + ex.StackTrace)
            Dim e As New Exception
            Throw e
        Finally
            tab = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Reads GFeatures with OleDb before the template is opened as a warehouse. With no rows the
    ''' list is empty; on any error, including a repeated FeatureName that ListDictionary.Add
    ''' rejects, it returns Nothing. The Finally that clears Lista runs after the return value has
    ''' been taken, so the caller still gets the list.
    ''' </summary>
    Private Function RicavaFeatureGeom(ByVal pathDBvuoto As String) As Collections.Specialized.ListDictionary

        Dim oAdo As New GestioneAdo
        Dim cnn As OleDbConnection
        Dim cmd As OleDbCommand
        Dim Lista As New Collections.Specialized.ListDictionary
        Dim Rs As OleDbDataReader

        Try

            cnn = oAdo.openAdo(pathDBvuoto)

            cmd = New OleDbCommand

            cmd.Connection = cnn


            cmd.CommandText = "SELECT * FROM GFeatures"

            Rs = cmd.ExecuteReader()

            If Not Rs Is Nothing Then
                If Rs.HasRows Then
                    While Rs.Read()
                        Dim infFeat As New InfoFeature
                        infFeat.FeatureName = CType(Rs("FEATURENAME"), String)
                        ' ToString lets a DBNull geometry field name through, where the CType used
                        ' for the other two columns would throw.
                        infFeat.GeometryName = Rs("PrimaryGeometryFieldName").ToString()
                        infFeat.GeometryType = CType(Rs("GeometryType"), String)
                        Lista.Add(infFeat.FeatureName, infFeat)
                    End While
                End If
            End If

            Rs.Close()
            cnn.Close()

            Return Lista

        Catch ex As Exception
            If cnn IsNot Nothing Then cnn.Close()
            logger.Error("Errore nella creazione features (funzione RicavaFeatureGeom): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            cnn = Nothing
            cmd = Nothing
            Lista = Nothing
            Rs = Nothing
            oAdo = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Scans every index and, for a primary one, takes only its first field, because Exit For
    ''' leaves only the inner loop. With several primary indexes the last one wins; with none the
    ''' result is Nothing.
    ''' </summary>
    Private Function CercaChiavePrimaria(ByVal tab As GTableDef) As String

        Dim strcampochiave As String = Nothing

        Try
            For i = 0 To tab.GIndexes.Count - 1
                If tab.GIndexes(i).Primary Then
                    For j = 0 To tab.GIndexes(i).GFields.Count - 1
                        strcampochiave = tab.GIndexes(i).GFields(j).Name
                        Exit For
                    Next
                End If
            Next

            Return strcampochiave

        Catch ex As Exception
            logger.Error("Errore nella creazione features " + tab.Name + " (funzione CercaChiavePrimaria): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        End Try

    End Function

    Public Function ReturnListaFeature() As Collections.Specialized.ListDictionary
        Return ListaFeature
    End Function


#Region "Metodi per la gestione database"

    ''' <summary>
    ''' Copies a plain field's definition. AllowZeroLength is copied only when the source Type is
    ''' 10; errors are logged and rethrown as a plain Exception.
    ''' </summary>
    Private Sub InserisciCampo(ByVal objTbl As GTableDef, ByVal Campo As GField)

        Dim objField As GField

        Try
            ' Append field.
            objField = objTbl.CreateField(Campo.Name, Campo.Type)


            With objField
                .Attributes = Campo.Attributes
                .DefaultValue = Campo.DefaultValue
                .Name = Campo.Name
                .Required = Campo.Required
                .Size = Campo.Size
            End With


            If Campo.Type = 10 Then
                objField.AllowZeroLength = Campo.AllowZeroLength
            End If

            objTbl.GFields.Append(objField)

        Catch ex As Exception
            logger.Error("Errore nella creazione features " + objTbl.Name + " (funzione InserisciCampo): " + ex.Message + "; " + ex.StackTrace)
            Dim err As New Exception
            Throw err
        Finally
            objField = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' The GUID comes from the first row of the target's GCoordSystem table, so that row must
    ''' exist. CreazioneGDatabase.creaGDB runs AssocioSistemaCoord, which writes it, before the
    ''' feature copy.
    ''' </summary>
    Private Sub InserisciCampoGeom(ByVal objTbl As GTableDef, ByVal Campo As GField)

        Dim objField As GField
        Dim rs As GRecordset
        Dim CoordSysGuid As Object


        Try

            rs = GDB.OpenRecordset("GCoordSystem", 2)

            CoordSysGuid = rs.GFields("CSGUID").Value


            rs.Close()

            'Append geometry field.
            objField = objTbl.CreateField(Campo.Name, Campo.Type)

            With objField
                .Type = Campo.Type
                .SubType = Campo.SubType
                .Required = Campo.Required
                ' Every copied geometry field is tied to this one coordinate system, whatever the
                ' template field used, since only Type, SubType and Required are taken from it.
                .CoordSystemGUID = CoordSysGuid
            End With

            objTbl.GFields.Append(objField)

        Catch ex As Exception
            logger.Error("Errore nella creazione features " + objTbl.Name + " (funzione InserisciCampoGeom): " + ex.Message + "; " + ex.StackTrace)
            Dim err As New Exception
            Throw err
        Finally
            objField = Nothing
            rs = Nothing
            CoordSysGuid = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Appends a copy of the field, then an index on it named after the field. lunghZero sets
    ''' IgnoreNulls, chiave sets Primary, Noduplicati sets Unique and richiesto sets Required.
    ''' </summary>
    Private Sub GeneroCampoIndicizzato(ByVal objTbl As GTableDef, ByVal Campo As GField, ByVal lunghZero As Boolean, ByVal chiave As Boolean, ByVal Noduplicati As Boolean, ByVal richiesto As Boolean)

        Dim objField As GField
        Dim objIndex As GIndex
        Dim objIndexField As GField

        Try

            ' Append field.
            objField = objTbl.CreateField(Campo.Name, Campo.Type)

            With objField
                .Attributes = Campo.Attributes
                .DefaultValue = Campo.DefaultValue
                .Name = Campo.Name
                .Required = Campo.Required
                .Size = Campo.Size
            End With


            If Campo.Type = 10 Then
                objField.AllowZeroLength = Campo.AllowZeroLength
            End If

            objTbl.GFields.Append(objField)

            objField = Nothing

            'ora creo l'indice per il campo
            objIndex = objTbl.CreateIndex(Campo.Name)

            objIndexField = objIndex.CreateField(Campo.Name)

            objIndex.GFields.Append(objIndexField)

            objIndexField = Nothing

            With objIndex
                .Name = Campo.Name
                .IgnoreNulls = lunghZero
                .Primary = chiave
                .Unique = Noduplicati
                .Required = richiesto

            End With

            objTbl.GIndexes.Append(objIndex)


            objIndex = Nothing

        Catch ex As Exception
            logger.Error("Errore nella creazione features " + objTbl.Name + " (funzione GeneroCampoIndicizzato): " + ex.Message + "; " + ex.StackTrace)
            Dim err As New Exception
            Throw err
        Finally
            objField = Nothing
            objIndex = Nothing
            objIndexField = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Adds the primary index IDidx over nomecampo, unique and not ignoring nulls. nomecampo comes
    ''' from CercaChiavePrimaria, and GeneroCampoIndicizzato has already added that field to objTbl.
    ''' </summary>
    Private Sub GeneroChiavePrimaria(ByVal objTbl As GTableDef, ByVal nomecampo As String)

        Dim objIndex As GIndex
        Dim objIndexField As GField

        Try
            'ora creo l'indice per il campo
            objIndex = objTbl.CreateIndex("IDidx")

            objIndexField = objIndex.CreateField(nomecampo)

            objIndex.GFields.Append(objIndexField)

            objIndexField = Nothing

            With objIndex
                .Name = "IDidx"
                .IgnoreNulls = False
                .Primary = True
                .Unique = True
            End With

            objTbl.GIndexes.Append(objIndex)
            objIndex = Nothing

            objTbl = Nothing

        Catch ex As Exception
            logger.Error("Errore nella creazione features " + objTbl.Name + " (funzione GeneroChiavePrimaria): " + ex.Message + "; " + ex.StackTrace)
            Dim err As New Exception
            Throw err
        Finally
            objIndex = Nothing
            objIndexField = Nothing
        End Try


    End Sub

#End Region


End Class
End Namespace
