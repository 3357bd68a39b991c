' Wraps OLE DB access to Jet database files, and every method takes an open connection such as the
' one openAdo returns. CompletaCampi first copies each GC_PARTICELLA ID into the GC_EDIFICIO rows
' that share its CODPARTICELLA, then flags GC_PARTICELLA rows whose CODPARTICELLA repeats. Other
' methods delete or append rows against a second database file, count rows, read columns into
' lists or dictionaries, and list tables, fields or map sheets. SQL is mostly built by
' concatenating caller-supplied table, field and path names. Each method catches its own errors,
' logs them through logger and, except AggiornoCampo, through PrintLine on fileLogReport, then
' returns Nothing, 0 or simply stops, so callers must check results.
Imports System.Data.OleDb
Imports log4net

Namespace utilities
Public Class GestioneAdo
    ''' <summary>
    ''' VB file number that PrintLine writes the text report to. It must refer to an open file
    ''' before any method hits an error, otherwise PrintLine throws from inside the Catch.
    ''' </summary>
    Public fileLogReport As Integer
    ''' <summary>
    ''' Returns an open connection that the caller owns and must close, or Nothing after logging any
    ''' failure. Clearing cn in Finally does not affect the result, because the returned reference
    ''' is taken before Finally runs.
    ''' </summary>
    Public Function openAdo(ByVal path As String) As OleDb.OleDbConnection
        Dim cn As OleDb.OleDbConnection
        Dim connectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & path & ";Persist Security Info=False"

        Try
            cn = New OleDb.OleDbConnection
            cn.ConnectionString = connectionString
            cn.Open()
            Return cn
        Catch ex As Exception
            logger.Error("Errore nella connessione  a" & path & " (funzione openAdo): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(fileLogReport, "Errore: di apertura del DataBase " + path + "; " + ex.Message)
            Return Nothing
        Finally
            cn = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Order matters: buildings are linked first, then duplicates are flagged. Both callees catch,
    ''' log and return normally, so a failure in the first does not stop the second.
    ''' </summary>
    Public Sub CompletaCampi(ByVal cn As OleDb.OleDbConnection)
        ' lista per le duplicazioni
        Try
            ID_PARTICELLAdiEdifici(cn)
            DUPLICATI_PARTICELLA(cn)
        Catch ex As Exception
            logger.Error("Errore nel riempire i campi ID_PARTICELLA e DUPLICATI_PARTICELLA (funzione CompletaCampi): " & ex.Message & "; " & ex.StackTrace)
            PrintLine(fileLogReport, "Errore: nel riempire i campi ID_PARTICELLA e DUPLICATI_PARTICELLA: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Works in two passes. It reads every distinct (ID, CODPARTICELLA) pair of particelle that
    ''' have at least one building, then writes that ID into each GC_EDIFICIO row with the same
    ''' code. E.g. particella ID 12 with code A sets IDPARTICELLA = 12 on every building whose
    ''' CODPARTICELLA is A.
    ''' </summary>
    Private Sub ID_PARTICELLAdiEdifici(ByVal cnCxfDb As OleDb.OleDbConnection)
        ' 1° STEP: GC_EDIFICIO si crea una lista, dove nel FirstValue ci va l'ID di GC_PARTICELLA e il secondoValue è il il CODPARTICELLA di GC_PARTICELLA e GC_EDIFICIO
        Dim cmd As New OleDb.OleDbCommand
        Dim objParamArrayList As New System.Collections.Specialized.ListDictionary
        Dim reader As OleDb.OleDbDataReader
        Dim IdParticella As String
        Dim e As Exception

        Try
            cmd.Connection = cnCxfDb
            cmd.CommandText = "SELECT distinct P.CODPARTICELLA,P.ID FROM GC_PARTICELLA P,GC_EDIFICIO E WHERE E.CODPARTICELLA=P.CODPARTICELLA"
            reader = cmd.ExecuteReader()
            If Not reader Is Nothing Then
                If reader.HasRows Then
                    While reader.Read()
                        ' Keyed by ID. A repeated ID makes Add throw, which reaches the Catch
                        ' before any update runs.
                        objParamArrayList.Add(reader.Item("ID"), reader.Item("CODPARTICELLA"))
                    End While
                End If
            End If
            ' The reader must be closed here because the same command cannot execute the updates
            ' while its reader is still open.
            reader.Close()

            'AGGIORNARE GC_EDIFICIO
            For Each IdParticella In objParamArrayList.Keys
                ' OLE DB binds parameters by position and ignores the '?' names, so the ID must be
                ' added before the code.
                cmd.CommandText = "update GC_EDIFICIO set IDPARTICELLA = ? WHERE GC_EDIFICIO.CODPARTICELLA= ?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", IdParticella)
                cmd.Parameters.AddWithValue("?", "" & objParamArrayList.Item(IdParticella))
                cmd.ExecuteNonQuery()
            Next

        Catch e
            logger.Error("Errore nella scrittura dell'IDPARTICELLA dell'elemento Edificio (funzione ID_PARTICELLAdiEdifici): " & e.Message & "; " & e.StackTrace)
            PrintLine(fileLogReport, "Errore: nella scrittura dell'IDPARTICELLA dell'elemento Edificio: " & e.Message)
            Return
        Finally
            cmd = Nothing
            reader = Nothing
            objParamArrayList = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sets DUPLICATI = 'S' on every GC_PARTICELLA row whose CODPARTICELLA occurs more than once;
    ''' rows with a unique code are never reset. E.g. codes A, A, B: both A rows are read, the
    ''' update for A runs once per row (twice), and B is untouched.
    ''' </summary>
    Public Sub DUPLICATI_PARTICELLA(ByVal cCxfDb As OleDb.OleDbConnection)
        ' 1° STEP: GC_PARTICELLA si crea una lista, dove nel FirstValue ci va l'ID e il secondoValue è il CODPARTICELLA 
        Dim cmd As New OleDb.OleDbCommand
        Dim objParamArrayList As New System.Collections.Specialized.ListDictionary
        Dim reader As OleDb.OleDbDataReader
        Dim strSQL As String
        Dim IdParticella As String
        Dim e As Exception

        Try
            strSQL = "SELECT GC_PARTICELLA.CODPARTICELLA, GC_PARTICELLA.ID"
            strSQL = strSQL & " FROM(GC_PARTICELLA)"
            ' The subquery groups by code and keeps only codes with Count(*) > 1, so only repeated
            ' codes are selected.
            strSQL = strSQL & " WHERE (((GC_PARTICELLA.CODPARTICELLA) In (SELECT [CODPARTICELLA] FROM [GC_PARTICELLA] As Tmp GROUP BY [CODPARTICELLA] HAVING Count(*)>1 )))"
            strSQL = strSQL & " ORDER BY GC_PARTICELLA.CODPARTICELLA"

            cmd.Connection = cCxfDb
            cmd.CommandText = strSQL
            reader = cmd.ExecuteReader()
            If Not reader Is Nothing Then
                If reader.HasRows Then
                    While reader.Read()
                        objParamArrayList.Add(reader.Item("ID"), reader.Item("CODPARTICELLA"))
                    End While
                End If
            End If
            reader.Close()


            'AGGIORNARE GC_PARTICELLA
            Dim OkDup As String
            OkDup = "S"
            For Each IdParticella In objParamArrayList.Keys
                ' The flag value is a literal in the SQL text, so only the code is passed as a
                ' parameter.
                cmd.CommandText = "update GC_PARTICELLA set DUPLICATI = '" + OkDup + "' WHERE GC_PARTICELLA.CODPARTICELLA= ?"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", "" & objParamArrayList.Item(IdParticella))
                cmd.ExecuteNonQuery()
            Next

        Catch e
            logger.Error("Errore nella scrittura dei DUPLICATI in GC_PARTICELLA (funzione DUPLICATI_PARTICELLA): " & e.Message & "; " & e.StackTrace)
            PrintLine(fileLogReport, "Errore: nella scrittura dei DUPLICATI in GC_PARTICELLA " & e.Message)
            Return
        Finally
            strSQL = Nothing
            cmd = Nothing
            reader = Nothing
            objParamArrayList = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' For each key of indici, converted to Integer and matched against ID_POLY, writes the key's
    ''' value converted to Double into field campo of table tab. E.g. {7: 2.5} runs an update
    ''' setting campo = 2.5 where ID_POLY = 7. The updates run one at a time without a transaction,
    ''' so after a failure the earlier rows stay written and the rest are skipped.
    ''' </summary>
    Public Sub AggiornoCampo(ByVal indici As Hashtable, ByVal campo As String, ByVal con As OleDb.OleDbConnection, ByVal tab As String)
        Dim comm As New OleDb.OleDbCommand
        Dim param As OleDb.OleDbParameter
        Dim comando As String
        Dim indice As Integer
        Dim ee As Exception

        comm.Connection = con
        Try
            For Each indice In indici.Keys
                comando = "update " & tab & " set " & campo & " = ?  WHERE ID_POLY= ?"
                comm.CommandText = comando
                param = New OleDb.OleDbParameter
                param.OleDbType = OleDb.OleDbType.Double
                param.Value = CDbl(indici(indice))
                ' The value parameter goes first and the ID second, matching the order of the '?'
                ' markers.
                comm.Parameters.Add(param)
                param = Nothing
                param = New OleDb.OleDbParameter
                param.OleDbType = OleDb.OleDbType.Integer
                param.Value = indice
                comm.Parameters.Add(param)
                param = Nothing
                comm.ExecuteNonQuery()
                ' Cleared so that each iteration starts again with exactly two parameters.
                comm.Parameters.Clear()
            Next
        Catch ee
            logger.Error("Errore nell'aggiornamento di " & campo & " (funzione AggiornoCampo): " & ee.Message & "; " & ee.StackTrace)
        Finally
            If Not comm Is Nothing Then
                comm.Dispose()
                comm = Nothing
            End If
            param = Nothing
            comando = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Deletes from nometab every row whose campoComune value also appears in the same-named table
    ''' of the Jet file at pathAltroDb. That file is reached through the [;database=path] prefix
    ''' inside the join. Table, field and path are spliced into the SQL, so they must form valid Jet
    ''' syntax.
    ''' </summary>
    Public Sub CancRecord(ByVal nometab As String, ByVal con As OleDb.OleDbConnection, ByVal pathAltroDb As String, ByVal campoComune As String)
        Dim comm As New OleDb.OleDbCommand
        Dim com As String
        Dim e As Exception

        comm.Connection = con
        Try
            com = "DELETE * FROM " & nometab & " AS a WHERE a." & campoComune & " in (SELECT a." & campoComune & " FROM " & nometab & " AS a INNER JOIN " & "  [;database=" & pathAltroDb & "]." & nometab & " as B  ON A." & campoComune & "=  B." & campoComune & ")"
            comm.CommandText = com
            comm.ExecuteNonQuery()
        Catch e
            PrintLine(fileLogReport, "Errore: nella cancellazione record della tabella " & nometab)
            logger.Error("Errore nella cancellazione record di " & nometab & " (funzione CancRecord): " & e.Message & "; " & e.StackTrace)
        Finally
            If Not comm Is Nothing Then
                comm.Dispose()
                comm = Nothing
            End If
            com = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends every row of the same-named table in the file pathDbconAggiornamenti, read through
    ''' the IN 'path' clause. The field list serves as both target and source columns, so values map
    ''' by position; no rows are filtered.
    ''' </summary>
    Public Sub AggiungiRecord(ByVal nometab As String, ByVal con As OleDb.OleDbConnection, ByVal pathDbconAggiornamenti As String, ByVal elencocampi As String)
        Dim comm As New OleDb.OleDbCommand
        Dim com As String
        Dim e As Exception

        comm.Connection = con
        Try
            com = "insert into " & nometab & " (" & elencocampi.Trim & ")  select " & elencocampi.Trim & " from " & nometab & " IN '" & pathDbconAggiornamenti & "'"
            comm.CommandText = com
            comm.ExecuteNonQuery()
        Catch e
            PrintLine(fileLogReport, "Errore: nell'aggiornamento della tabella " & nometab & e.Message)
            logger.Error("Errore nell'aggiornamento di " & nometab & " (funzione AggiungiRecord): " & e.Message & "; " & e.StackTrace)
        Finally
            If Not comm Is Nothing Then
                comm.Dispose()
                comm = Nothing

            End If
            com = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Counts all rows of nometab. It also returns 0 when the query fails, so a 0 does not prove
    ''' the table is empty.
    ''' </summary>
    Public Function ContaRecord(ByVal nometab As String, ByVal con As OleDb.OleDbConnection, ByVal NomeId As String) As Integer
        Dim comm As New OleDb.OleDbCommand
        Dim lcnt As Integer
        Dim com As String
        Dim e As Exception

        comm.Connection = con
        Try
            com = "Select count (*)   from " & nometab
            comm.CommandText = com
            ' ExecuteScalar returns an Object, which is converted implicitly to Integer here.
            lcnt = comm.ExecuteScalar
            Return lcnt
        Catch e
            PrintLine(fileLogReport, "Errore: nel conteggio record della tabella " & nometab)
            logger.Error("Errore nel conteggio record di " & nometab & " (funzione ContaRecord): " & e.Message & "; " & e.StackTrace)
            Return 0
        Finally
            If Not comm Is Nothing Then
                comm.Dispose()
                comm = Nothing
            End If
            com = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the caller's SELECT and maps campochiave to CampoVal for each row, in read order. No
    ''' rows gives an empty dictionary; a repeated key or a missing column makes the method return
    ''' Nothing.
    ''' </summary>
    Public Function Lettura2Dati(ByVal strSelect As String, ByVal con As OleDb.OleDbConnection, ByVal CampoVal As String, ByVal campochiave As String) As Specialized.ListDictionary

        Dim dreader As OleDb.OleDbDataReader
        Dim cmd As New OleDb.OleDbCommand
        Dim objDati As New System.Collections.Specialized.ListDictionary
        Dim i As Integer = 0

        Dim e As Exception
        Try
            cmd.Connection = con
            cmd.CommandText = strSelect
            dreader = cmd.ExecuteReader()
            If Not dreader Is Nothing Then
                If dreader.HasRows Then
                    While dreader.Read()
                        objDati.Add(dreader.Item(campochiave), dreader.Item(CampoVal))
                    End While
                End If
            End If
            dreader.Close()

            Return objDati

        Catch e
            ' The reader is closed on failure too, so the connection can run its next command.
            If dreader IsNot Nothing Then dreader.Close()
            logger.Error("Errore nel caricamento di " & CampoVal & " (funzione Lettura2Dati): " & e.Message & "; " & e.StackTrace)
            PrintLine(fileLogReport, "Errore: nel caricamento di " & CampoVal & "; " & e.Message)
            Return Nothing
        Finally

            cmd = Nothing
            dreader = Nothing
            ' The caller still receives the dictionary, because the return value was taken before
            ' Finally ran.
            objDati = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one column's values in row order, with NULLs kept as DBNull.Value. No rows gives an
    ''' empty list; any error gives Nothing.
    ''' </summary>
    Public Function LetturaDato(ByVal strSelect As String, ByVal con As OleDb.OleDbConnection, ByVal CampoVal As String) As ArrayList
        Dim dreader As OleDb.OleDbDataReader
        Dim cmd As New OleDb.OleDbCommand
        Dim lDati As New ArrayList

        Dim e As Exception

        Try
            cmd.Connection = con
            cmd.CommandText = strSelect
            dreader = cmd.ExecuteReader()
            If Not dreader Is Nothing Then
                If dreader.HasRows Then
                    While dreader.Read()

                        lDati.Add(dreader.Item(CampoVal))
                    End While
                End If
            End If
            dreader.Close()

            Return lDati

        Catch e
            logger.Error("Errore nel caricamento di " & CampoVal & " (funzione LetturaDato): " & e.Message & "; " & e.StackTrace)
            PrintLine(fileLogReport, "Errore: nel caricamento di " & CampoVal & "; " & e.Message)
            Return Nothing
        Finally
            cmd = Nothing
            dreader = Nothing
            lDati = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Reads the GFeatures table and maps each FeatureName to its PrimaryGeometryFieldName. nomedb
    ''' appears only in error messages.
    ''' </summary>
    Public Function ElencoTabelle(ByVal conn As OleDb.OleDbConnection, ByVal nomedb As String) As System.Collections.Specialized.ListDictionary
        Dim cmd As New OleDb.OleDbCommand
        Dim dict As New System.Collections.Specialized.ListDictionary
        Dim reader As OleDb.OleDbDataReader
        Dim e As Exception

        Try

            cmd.Connection = conn
            cmd.CommandText = "SELECT * FROM GFeatures"
            reader = cmd.ExecuteReader()
            If Not reader Is Nothing Then
                If reader.HasRows Then
                    While reader.Read()
                        dict.Add(reader.Item("FeatureName"), reader.Item("PrimaryGeometryFieldName"))
                    End While
                End If
            End If
            reader.Close()
            Return dict
        Catch e
            logger.Error("Errore nel caricamento dati di GFeatures di " & nomedb & " (funzione ElencoTabelle): " & e.Message & "; " & e.StackTrace)
            PrintLine(fileLogReport, "Errore: nel caricamento dati di GFeatures di " & nomedb & "; " & e.Message)
            Return Nothing
        Finally
            reader = Nothing
            cmd = Nothing
            dict = Nothing
        End Try
    End Function

    Public Function CampiTabella(ByVal nomeTab As String, ByVal conn As OleDb.OleDbConnection) As ArrayList
        Dim cmd As New OleDb.OleDbCommand
        Dim Temp As New ArrayList
        Dim reader As OleDb.OleDbDataReader
        Dim i As Integer
        Dim e As Exception
        Try

            cmd.Connection = conn
            ' WHERE 1=0 returns no rows, but the reader still exposes every column's name.
            cmd.CommandText = "SELECT * FROM " & nomeTab & " WHERE 1=0"
            reader = cmd.ExecuteReader()
            For i = 0 To reader.FieldCount - 1
                ' Names come back uppercased, e.g. CodParticella becomes CODPARTICELLA.
                Temp.Add(reader.GetName(i).ToUpper)
            Next
            reader.Close()
            Return Temp
        Catch e
            logger.Error("Errore nella lettura dei campi della tabella " & nomeTab & " (funzione CampiTabella): " & e.Message & "; " & e.StackTrace)
            PrintLine(fileLogReport, "Errore: nella lettura dei campi della tabella " & nomeTab & ": " & e.Message)
            Return Nothing
        Finally
            reader = Nothing
            cmd = Nothing
            Temp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns those fields of nomiCampo that hold no value other than NULL or 0 in nomeTab. E.g. a
    ''' column holding NULL, 0, NULL is listed, while one with a 3 anywhere is not.
    ''' </summary>
    Public Function CampiNulli(ByVal nomeTab As String, ByVal nomiCampo As ArrayList, ByVal conn As OleDb.OleDbConnection) As ArrayList
        Dim cmd As New OleDb.OleDbCommand
        Dim Temp As New ArrayList
        Dim reader As OleDb.OleDbDataReader
        Dim strCampo As String
        Dim e As Exception
        Try

            cmd.Connection = conn
            For Each strCampo In nomiCampo
                cmd.CommandText = "SELECT " & strCampo & " FROM " & nomeTab & " WHERE " & strCampo & " IS NOT NULL AND " & strCampo & "<>0"
                ' An exception from ExecuteReader on any field jumps to the Catch, so the method
                ' returns Nothing rather than a partial list.
                reader = cmd.ExecuteReader()
                If Not reader Is Nothing Then
                    If Not reader.HasRows Then
                        Temp.Add(strCampo)
                    End If
                Else
                    ' la Query ha generato un errore, quindi il campo è nullo
                    Temp.Add(strCampo)
                End If
                ' The reader is closed before the next field's query reuses the same command.
                reader.Close()
            Next
            Return Temp
        Catch e
            logger.Error("Errore nella lettura dei campi della tabella " & nomeTab & " (funzione CampiNulli): " & e.Message & "; " & e.StackTrace)
            PrintLine(fileLogReport, "Errore: nella lettura dei campi della tabella " & nomeTab & ": " & e.Message)
            Return Nothing
        Finally
            reader = Nothing
            cmd = Nothing
            Temp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs any SQL text on conn. A failure is logged together with the full command text, and the
    ''' method returns normally.
    ''' </summary>
    Public Sub ExecuteNonQuery(ByVal conn As OleDb.OleDbConnection, ByVal textCommand As String)
        Dim cmd As New OleDb.OleDbCommand
        Dim e As Exception

        Try
            cmd.Connection = conn
            cmd.CommandText = textCommand
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        Catch e
            logger.Error("Errore in" & textCommand & " (funzione ExecuteNonQuery): " & e.Message & "; " & e.StackTrace)
            PrintLine(fileLogReport, "Errore: in" & textCommand & "; " & e.Message)
        Finally
            cmd = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Returns the distinct CODICEMAPPA values of GC_FOGLIO as an array. No rows returns Nothing
    ''' rather than an empty array, so callers must test for Nothing before reading Length.
    ''' </summary>
    Public Function Elenco_Fogli(ByVal cnCxfDb As OleDb.OleDbConnection) As String()

        Dim cmd As New OleDb.OleDbCommand
        Dim Elenco() As String = Nothing
        Dim reader As OleDb.OleDbDataReader
        Dim i As Integer = 0
        Dim e As Exception
        Try
            cmd.Connection = cnCxfDb
            cmd.CommandText = "SELECT distinct P.CODICEMAPPA FROM GC_FOGLIO P"
            reader = cmd.ExecuteReader()
            If Not reader Is Nothing Then
                If reader.HasRows Then
                    While reader.Read()
                        ' The array grows by one element per row. E.g. three codes fill indexes 0,
                        ' 1 and 2, giving length 3.
                        ReDim Preserve Elenco(i)
                        Elenco(i) = reader.Item("CODICEMAPPA")
                        i = i + 1
                    End While
                End If
            End If

            reader.Close()

            Return Elenco


        Catch e
            If reader IsNot Nothing Then reader.Close()
            PrintLine(fileLogReport, "Errore: caricamento elenco fogli; " + e.Message)
            logger.Error("Problema nell'elenco fogli (funzione Elenco_Fogli) ; errore=" + e.Message)
            Return Nothing
        Finally
            Elenco = Nothing
            cmd = Nothing
            i = Nothing
            reader = Nothing
        End Try

    End Function

End Class
End Namespace
