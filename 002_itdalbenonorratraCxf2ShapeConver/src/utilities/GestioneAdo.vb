' Opens OLE DB connections to database files and runs the reads, counts, copies, deletes and
' updates that the rest of the program needs on a connection the caller passes in. openAdo builds
' the connection from the provider in application settings, and CompletaCampi then fills building
' and parcel fields from the cadastral tables GC_PARTICELLA and GC_EDIFICIO. No method here closes
' a connection, so whoever obtains one from openAdo owns it. Each method catches its own
' exceptions and logs them through logger, most also writing a line to the report file numbered
' fileLogReport, then returns Nothing or 0 or just ends.
Imports System.Collections.Specialized
Imports System.Data.OleDb
Imports System.IO
Imports log4net


Namespace utilities
    Public Class GestioneAdo
        ''' <summary>
        ''' File number handed to PrintLine for the human-readable error report; the caller must
        ''' have opened a file under this number before any method here writes to it.
        ''' </summary>
        Public fileLogReport As Integer

        ''' <summary>
        ''' Returns an already opened connection to the database file at path, or Nothing if
        ''' building or opening it fails, so callers must test for Nothing before use.
        ''' </summary>
        Public Function openAdo(ByVal path As String) As OleDbConnection
            Dim cn As OleDbConnection
            Dim myProvider As String = My.Settings.MyProvider
            ' Persist Security Info=False keeps any password out of ConnectionString once the
            ' connection is open.
            Dim strCnn As String = "Provider=" + myProvider + ";Data Source=" + path + ";Persist Security Info=False"
            Dim ex As System.Exception

            Try
                cn = New OleDbConnection()
                cn.ConnectionString = strCnn
                cn.Open()
                Return cn
            Catch ex
                logger.Error("Errore nella connessione ADO a" + path + " (funzione openAdo): provider " + myProvider + "; " & ex.Message & "; " & ex.StackTrace)
                Return Nothing
            Finally
                ' The return value is evaluated before Finally runs, so clearing the local here
                ' does not affect the connection handed back to the caller.
                cn = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Runs the two fill steps in a fixed order, building parcel IDs first and duplicate flags
        ''' second. Each step catches its own exceptions, so a failure in the first still lets the
        ''' second run, and this outer handler only sees what escapes them.
        ''' </summary>
        Public Sub CompletaCampi(ByVal cn As OleDbConnection)
            Try
                ID_PARTICELLAdiEdifici(cn)
                DUPLICATI_PARTICELLA(cn)
            Catch ex As Exception
                logger.Error("Errore nel riempire i campi ID_PARTICELLA e DUPLICATI_PARTICELLA (funzione CompletaCampi): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(fileLogReport, "Errore: nel riempire i campi ID_PARTICELLA e DUPLICATI_PARTICELLA: " & ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Copies each parcel's ID onto the buildings that reference it by parcel code. The ID/code
        ''' pairs are read completely before any update runs, because the open reader would
        ''' otherwise hold the connection.
        ''' </summary>
        Private Sub ID_PARTICELLAdiEdifici(ByVal cnCxfDb As OleDbConnection)
            Dim cmd As OleDbCommand = New OleDbCommand()
            Dim dizio As ListDictionary = New ListDictionary()
            Dim dr As OleDbDataReader
            Dim chiave As Object
            Dim ex As System.Exception

            Try
                cmd.Connection = cnCxfDb

                ' The join keeps only parcels that have at least one building, and DISTINCT drops
                ' repeated pairs produced by parcels with several buildings.
                cmd.CommandText = "SELECT distinct P.CODPARTICELLA,P.ID FROM GC_PARTICELLA P,GC_EDIFICIO E WHERE E.CODPARTICELLA=P.CODPARTICELLA"

                dr = cmd.ExecuteReader

                If Not (dr Is Nothing) Then
                    If dr.HasRows Then
                        While dr.Read()
                            ' Keyed by parcel ID. ListDictionary.Add throws on a repeated ID,
                            ' which jumps to the handler before any update is made.
                            dizio.Add(dr("ID"), dr("CODPARTICELLA"))
                        End While
                    End If
                End If
                dr.Close()

                ' Example: a row with ID 7 and code A12 runs update GC_EDIFICIO set IDPARTICELLA =
                ' '7' WHERE CODPARTICELLA = 'A12'. If two IDs share one code, both updates run in
                ' read order and the later one is what remains.
                For Each chiave In dizio.Keys
                    cmd.CommandText = "update GC_EDIFICIO set IDPARTICELLA = ? WHERE GC_EDIFICIO.CODPARTICELLA= ?"
                    ' OLE DB parameters are positional, so they are cleared each pass and added in
                    ' the same order as the two ? marks: ID first, code second.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", chiave.ToString)
                    cmd.Parameters.AddWithValue("?", Convert.ToString(dizio(chiave)))
                    cmd.ExecuteNonQuery()
                Next

            Catch ex
                logger.Error("Errore nella scrittura dell'IDPARTICELLA dell'elemento Edificio (funzione ID_PARTICELLAdiEdifici): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(fileLogReport, "Errore: nella scrittura dell'IDPARTICELLA dell'elemento Edificio: " & ex.Message)
            Finally
                cmd = Nothing
                dr = Nothing
                dizio = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Marks with S the DUPLICATI field of every parcel whose code occurs more than once in
        ''' GC_PARTICELLA; parcels with unique codes are left untouched.
        ''' </summary>
        Public Sub DUPLICATI_PARTICELLA(ByVal cCxfDb As OleDbConnection)
            Dim cmd As OleDbCommand = New OleDbCommand()
            Dim dizio As ListDictionary = New ListDictionary()
            Dim dr As OleDbDataReader
            Dim cmdSelect As String
            Dim OkDup As String
            Dim chiave As Object
            Dim ex As System.Exception

            Try
                cmdSelect = "SELECT GC_PARTICELLA.CODPARTICELLA, GC_PARTICELLA.ID"
                cmdSelect += " FROM(GC_PARTICELLA)"
                ' The subquery groups all parcels by code and keeps codes with Count(*)>1, so the
                ' outer query returns every row belonging to a repeated code.
                cmdSelect += " WHERE (((GC_PARTICELLA.CODPARTICELLA) In (SELECT [CODPARTICELLA] FROM [GC_PARTICELLA] As Tmp GROUP BY [CODPARTICELLA] HAVING Count(*)>1 )))"
                cmdSelect += " ORDER BY GC_PARTICELLA.CODPARTICELLA"


                cmd.Connection = cCxfDb

                cmd.CommandText = cmdSelect

                dr = cmd.ExecuteReader

                If Not (dr Is Nothing) Then
                    If dr.HasRows Then
                        While dr.Read()
                            dizio.Add(dr("ID"), dr("CODPARTICELLA"))
                        End While
                    End If
                End If
                dr.Close()

                OkDup = "S"


                ' One update runs per selected row rather than per code. A code appearing three
                ' times gets the same S written three times, which leaves the same result as
                ' writing it once.
                For Each chiave In dizio.Keys
                    cmd.CommandText = "update GC_PARTICELLA set DUPLICATI = ? WHERE GC_PARTICELLA.CODPARTICELLA= ?"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", OkDup)
                    cmd.Parameters.AddWithValue("?", Convert.ToString(dizio(chiave)))
                    cmd.ExecuteNonQuery()
                Next

            Catch ex
                logger.Error("Errore nella scrittura dei DUPLICATI in GC_PARTICELLA (funzione DUPLICATI_PARTICELLA): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(fileLogReport, "Errore: nella scrittura dei DUPLICATI in GC_PARTICELLA " & ex.Message)
            Finally
                cmdSelect = Nothing
                cmd = Nothing
                dr = Nothing
                dizio = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Writes a numeric value into column campo of table tab for each ID_POLY listed in indici.
        ''' Keys must convert to Integer and values to Double. Table and column names are joined
        ''' straight into the SQL text, so they must be valid identifiers.
        ''' </summary>
        Public Sub AggiornoCampo(ByVal indici As Hashtable, ByVal campo As String, ByVal con As OleDbConnection, ByVal tab As String)
            Dim drCom As OleDbCommand = New OleDbCommand
            Dim cmdSkeleton As String
            Dim chiave As Integer
            Dim dP As OleDbParameter
            Dim ex As System.Exception

            drCom.Connection = con

            Try

                ' Example: an entry 15 → 3.5 runs update tab set campo = 3.5 WHERE ID_POLY = 15. A
                ' failure stops the loop, but rows already updated stay changed.
                For Each chiave In indici.Keys
                    cmdSkeleton = "update " + tab + " set " + campo + " = ?" + " " + " WHERE ID_POLY= ?"
                    drCom.CommandText = cmdSkeleton

                    dP = New OleDbParameter
                    dP.OleDbType = OleDbType.Double
                    dP.Value = CDbl(indici.Item(chiave))
                    ' The value parameter is added before the key parameter to match the order of
                    ' the two ? marks in the statement.
                    drCom.Parameters.Add(dP)
                    dP = Nothing

                    dP = New OleDbParameter
                    dP.OleDbType = OleDbType.Integer
                    dP.Value = chiave
                    drCom.Parameters.Add(dP)
                    dP = Nothing

                    drCom.ExecuteNonQuery()
                    ' Clearing after each run keeps exactly two parameters on the reused command;
                    ' without it the next pass would carry four.
                    drCom.Parameters.Clear()

                Next
            Catch ex
                logger.Error("Errore nell'aggiornamento di " + campo + " (funzione AggiornoCampo): " & ex.Message & "; " & ex.StackTrace)
            Finally
                If Not drCom Is Nothing Then
                    drCom.Dispose()
                    drCom = Nothing
                End If
                dP = Nothing
                cmdSkeleton = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the rows of nometab whose campoComune value also appears in the table of the
        ''' same name in the database file at pathAltroDb. Followed by AggiungiRecord with the same
        ''' table and file, this makes matching rows be replaced rather than duplicated.
        ''' </summary>
        Public Sub CancRecord(ByVal nometab As String, ByVal con As OleDbConnection, ByVal pathAltroDb As String, ByVal campoComune As String)
            Dim drCom As OleDbCommand = New OleDbCommand
            Dim cmdSkeleton As String
            Dim ex As System.Exception

            drCom.Connection = con

            Try
                ' The [;database=path].table form lets the Jet/ACE SQL engine join against a table
                ' in another file without a second connection.
                cmdSkeleton = "DELETE * FROM " + nometab + " AS a WHERE a." + campoComune + " in (SELECT a." + campoComune + " FROM " + nometab + " AS a INNER JOIN " + "  " + "[;database=" + pathAltroDb + "]." + nometab + " as B " + " ON A." + campoComune + "=" + "  B." + campoComune + ")"
                drCom.CommandText = cmdSkeleton
                drCom.ExecuteNonQuery()

            Catch ex
                PrintLine(fileLogReport, "Errore: nella cancellazione record della tabella " + nometab)
                logger.Error("Errore nella cancellazione record di " + nometab + " (funzione CancRecord): " & ex.Message & "; " & ex.StackTrace)
            Finally
                If Not drCom Is Nothing Then
                    drCom.Dispose()
                    drCom = Nothing
                End If
                cmdSkeleton = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Appends every row of nometab from the database file pathDbconAggiornamenti into the same
        ''' table on con. The comma-separated elencocampi is used on both sides, so columns line up
        ''' by position.
        ''' </summary>
        Public Sub AggiungiRecord(ByVal nometab As String, ByVal con As OleDbConnection, ByVal pathDbconAggiornamenti As String, ByVal elencocampi As String)
            Dim drCom As OleDbCommand = New OleDbCommand
            Dim cmdSkeleton As String
            Dim ex As System.Exception

            drCom.Connection = con

            Try
                ' The IN 'path' clause of Jet/ACE SQL reads the source table from the external
                ' file.
                cmdSkeleton = "insert into " + nometab + " (" + elencocampi.Trim + ") " + " select " + elencocampi.Trim + " from " + nometab + " IN '" + pathDbconAggiornamenti + "'"
                drCom.CommandText = cmdSkeleton
                drCom.ExecuteNonQuery()

            Catch ex
                PrintLine(fileLogReport, "Errore: nell'aggiornamento della tabella " + nometab + ex.Message)
                logger.Error("Errore nell'aggiornamento di " + nometab + " (funzione AggiungiRecord): " & ex.Message & "; " & ex.StackTrace)

            Finally
                If Not drCom Is Nothing Then
                    drCom.Dispose()
                    drCom = Nothing
                End If

                cmdSkeleton = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Returns the row count of nometab, or 0 if the query fails, so a failure cannot be told
        ''' apart from an empty table.
        ''' </summary>
        Public Function ContaRecord(ByVal nometab As String, ByVal con As OleDbConnection, ByVal NomeId As String) As Integer
            Dim drCom As OleDbCommand = New OleDbCommand
            Dim cmdSkeleton As String
            Dim numeroRecord As New Integer
            Dim ex As System.Exception

            drCom.Connection = con
            Try
                cmdSkeleton = "Select count (*)   from " + nometab
                drCom.CommandText = cmdSkeleton
                ' COUNT(*) always yields exactly one row, so ExecuteScalar returns a number
                ' whenever the query itself succeeds.
                numeroRecord = CInt(drCom.ExecuteScalar)
                Return numeroRecord
            Catch ex
                PrintLine(fileLogReport, "Errore: nel conteggio record della tabella " + nometab)
                logger.Error("Errore nel conteggio record di " + nometab + " (funzione ContaRecord): " & ex.Message & "; " & ex.StackTrace)
                Return 0
            Finally
                If Not drCom Is Nothing Then
                    drCom.Dispose()
                    drCom = Nothing
                End If

                cmdSkeleton = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs strSelect and returns its rows as pairs, with column campochiave as key and
        ''' CampoVal as value, in read order. It returns an empty dictionary when there are no rows
        ''' and Nothing on error, including when a key repeats.
        ''' </summary>
        Public Function Lettura2Dati(ByVal strSelect As String, ByVal con As OleDbConnection, ByVal CampoVal As String, ByVal campochiave As String) As ListDictionary
            Dim cmd As OleDbCommand = New OleDbCommand
            Dim dr As OleDbDataReader
            Dim dizioDati As New ListDictionary
            Dim i As New Integer
            Dim ex As System.Exception

            i = 0
            Try

                cmd.Connection = con
                cmd.CommandText = strSelect

                dr = cmd.ExecuteReader

                If Not dr Is Nothing Then
                    If dr.HasRows Then
                        While dr.Read()
                            dizioDati.Add(dr(campochiave), dr(CampoVal))
                        End While
                    End If
                End If
                dr.Close()

                Return dizioDati
            Catch ex
                ' The reader is closed on failure too, since it would otherwise keep the
                ' connection busy for the next command.
                If dr IsNot Nothing Then dr.Close()
                logger.Error("Errore nel caricamento di " + CampoVal + " (funzione Lettura2Dati): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(fileLogReport, "Errore: nel caricamento di " + CampoVal + "; " & ex.Message)
                Return Nothing
            Finally
                cmd = Nothing
                dr = Nothing
                ' The dictionary reference was already captured by Return, so clearing the local
                ' does not empty what the caller receives.
                dizioDati = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Returns the values of one column from strSelect in read order. The result is empty for
        ''' no rows and Nothing on error, so callers must tell the two cases apart.
        ''' </summary>
        Public Function LetturaDato(ByVal strSelect As String, ByVal con As OleDbConnection, ByVal CampoVal As String) As ArrayList
            Dim cmd As OleDbCommand = New OleDbCommand
            Dim dr As OleDbDataReader
            Dim caricoDati As New ArrayList
            Dim ex As System.Exception

            Try

                cmd.Connection = con

                cmd.CommandText = strSelect

                dr = cmd.ExecuteReader

                If Not dr Is Nothing Then
                    If dr.HasRows Then
                        While dr.Read()
                            caricoDati.Add(dr(CampoVal))
                        End While
                    End If
                End If
                dr.Close()

                Return caricoDati

            Catch ex
                logger.Error("Errore nel caricamento di " + CampoVal + " (funzione LetturaDato): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(fileLogReport, "Errore: nel caricamento di " + CampoVal + "; " & ex.Message)
                Return Nothing
            Finally
                cmd = Nothing
                dr = Nothing
                caricoDati = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reads the GFeatures table and maps each FeatureName to its PrimaryGeometryFieldName.
        ''' nomedb is used only to label error messages.
        ''' </summary>
        Public Function ElencoTabelle(ByVal conn As OleDbConnection, ByVal nomedb As String) As ListDictionary
            Dim cmd As OleDbCommand = New OleDbCommand
            Dim dr As OleDbDataReader
            Dim dizioDati As New ListDictionary
            Dim ex As System.Exception

            Try
                cmd.Connection = conn
                cmd.CommandText = "SELECT * FROM GFeatures"
                dr = cmd.ExecuteReader

                If Not (dr Is Nothing) Then
                    If dr.HasRows Then
                        While dr.Read()
                            dizioDati.Add(dr("FeatureName"), dr("PrimaryGeometryFieldName"))
                        End While
                    End If
                End If
                dr.Close()

                Return dizioDati

            Catch ex
                logger.Error("Errore nel caricamento dati di GFeatures di " + nomedb + " (funzione ElencoTabelle): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(fileLogReport, "Errore: nel caricamento dati di GFeatures di " + nomedb + "; " & ex.Message)
                Return Nothing
            Finally
                dr = Nothing
                cmd = Nothing
                dizioDati = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Lists the column names of nomeTab in upper case, so callers can compare them without
        ''' regard to case. It returns Nothing on error, for example when the table does not exist.
        ''' </summary>
        Public Function CampiTabella(ByVal nomeTab As String, ByVal conn As OleDbConnection) As ArrayList
            Dim cmd As OleDbCommand = New OleDbCommand
            Dim dr As OleDbDataReader
            Dim arrayCampi As New ArrayList
            Dim i As Integer
            Dim ex As System.Exception
            Try
                cmd.Connection = conn
                ' WHERE 1=0 returns no rows, but the reader still exposes the column schema, so
                ' names are read without transferring any data.
                cmd.CommandText = "SELECT * FROM " + nomeTab + " WHERE 1=0"
                dr = cmd.ExecuteReader

                For i = 0 To dr.FieldCount - 1
                    arrayCampi.Add(dr.GetName(i).ToUpper())
                Next

                dr.Close()
                Return arrayCampi
            Catch ex
                logger.Error("Errore nella lettura dei campi della tabella " + nomeTab + " (funzione CampiTabella): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(fileLogReport, "Errore: nella lettura dei campi della tabella " + nomeTab + ": " & ex.Message)
                Return Nothing
            Finally
                dr = Nothing
                cmd = Nothing
                arrayCampi = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns those names from nomiCampo for which no row of nomeTab has a value that is both
        ''' not NULL and not 0. Example: a column holding only NULLs and zeros is returned, while
        ''' one with any 5 in it is not.
        ''' </summary>
        Public Function CampiNulli(ByVal nomeTab As String, ByVal nomiCampo As ArrayList, ByVal conn As OleDbConnection) As ArrayList
            Dim cmd As OleDbCommand = New OleDbCommand
            Dim dr As OleDbDataReader
            Dim arrayCampi As New ArrayList
            Dim campo As String
            Dim ex As System.Exception
            Try
                cmd.Connection = conn
                For Each campo In nomiCampo
                    cmd.CommandText = "SELECT " & campo & " FROM " + nomeTab + " WHERE " + campo + " IS NOT NULL AND " + campo + "<>0"
                    dr = cmd.ExecuteReader

                    If Not dr Is Nothing Then
                        ' HasRows alone decides the outcome; no row is actually read.
                        If Not dr.HasRows Then
                            arrayCampi.Add(campo)
                        End If
                    Else
                        arrayCampi.Add(campo)
                    End If
                    ' Each reader is closed before the next column's query, because the shared
                    ' command cannot start a new reader while one is still open.
                    dr.Close()
                Next
                Return arrayCampi
            Catch ex
                logger.Error("Errore nella lettura dei campi della tabella " + nomeTab + " (funzione CampiNulli): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(fileLogReport, "Errore: nella lettura dei campi della tabella " + nomeTab + ": " & ex.Message)
                Return Nothing
            Finally
                dr = Nothing
                cmd = Nothing
                arrayCampi = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Runs any SQL statement that returns no rows. On failure the full command text goes into
        ''' both logs to show which statement failed.
        ''' </summary>
        Public Sub ExecuteNonQuery(ByVal conn As OleDbConnection, ByVal textCommand As String)
            Dim drCom As OleDbCommand = New OleDbCommand
            Dim ex As Exception
            Try
                drCom.Connection = conn
                drCom.CommandText = textCommand
                drCom.ExecuteNonQuery()
                drCom.Dispose()
            Catch ex
                logger.Error("Errore in" + textCommand + " (funzione ExecuteNonQuery): " & ex.Message & "; " & ex.StackTrace)
                PrintLine(fileLogReport, "Errore: in" + textCommand + "; " & ex.Message)
            Finally
                drCom = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Returns the distinct CODICEMAPPA values of GC_FOGLIO. The array stays Nothing when the
        ''' table has no rows, which is the same result as an error.
        ''' </summary>
        Public Function Elenco_Fogli(ByVal cnCxfDb As OleDbConnection) As String()
            Dim cmd As OleDbCommand
            Dim dr As OleDbDataReader
            Dim LStringa() As String = Nothing
            Dim indice As Integer
            Dim ex As System.Exception

            cmd = New OleDbCommand
            indice = 0
            Try
                cmd.Connection = cnCxfDb
                cmd.CommandText = "SELECT distinct P.CODICEMAPPA FROM GC_FOGLIO P"
                dr = cmd.ExecuteReader
                If Not (dr Is Nothing) Then
                    If dr.HasRows Then
                        While dr.Read()
                            ' The array grows by one slot per row. Example: three codes give ReDim
                            ' to sizes 0, 1 and 2, ending with indices 0 to 2 filled.
                            ReDim Preserve LStringa(indice)
                            LStringa(indice) = CStr(dr("CODICEMAPPA"))
                            indice += 1
                        End While
                    End If
                End If
                dr.Close()
                Return LStringa
            Catch ex

                PrintLine(fileLogReport, "Errore: caricamento elenco fogli; " & ex.Message)
                logger.Error("Problema nell'elenco fogli (funzione Elenco_Fogli) ; errore=" & ex.Message)
                Return Nothing
            Finally
                ' Return already holds the array reference, so clearing the local here does not
                ' affect the caller's copy.
                LStringa = Nothing
                cmd = Nothing
                indice = 0
                dr = Nothing
            End Try
        End Function

    End Class

End Namespace
