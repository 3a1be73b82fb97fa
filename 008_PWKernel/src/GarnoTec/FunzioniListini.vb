' Reads and maintains the alternative commission tiers of price-list rows stored in
' dt_listin_rows_prov, checks tier discounts and the validity ranges of category discounts, and
' deletes row notes. Most operations come in overloads: one opens its own connection from
' Login.DBAziendaString (and, for writes, its own transaction, committed on success and rolled
' back on failure), then delegates to an overload that takes the caller's connection and optional
' transaction and runs the SQL. Errors are logged through Utility.LogRecord with Login.Utente and
' turned into a sentinel result (Nothing, -1, False or a message key) rather than rethrown. Each
' tier has a tier number within its row and a discount threshold: ControllaScontoProvvigioneRiga
' keeps thresholds rising with tier number, and the ChiaveRiga/TotSconto lookup picks the tier
' that applies.
Imports PWKernel
Imports System.Data.Odbc
Imports System.Collections.Specialized

Namespace Global.PWKernel
Partial Public Class FunzioniListini


#Region " Funzioni note di riga "

    ''' <summary>
    ''' Deletes a row note from dt_listin_rows_note by its CHIAVE through FunzioniCommenti, inside
    ''' the caller's connection and transaction. Failure is only logged and reported as False;
    ''' committing or rolling back is left to whoever owns the transaction.
    ''' </summary>
    Public Function EliminaNotaRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                    ByVal ChiaveNota As Integer) As Boolean
        Try

            Dim Commenti As New FunzioniCommenti(Login)
            Dim Chiavi As New StringCollection
            Chiavi.Add("CHIAVE=" & ChiaveNota)
            If Not Commenti.EliminaCommento(DBdata, DBdataTran, "dt_listin_rows_note", Chiavi) Then
                Throw New Exception("er_EliminaNota")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


#Region " Provvigioni alternative "

    ''' <summary>
    ''' Maps the row the enumerator currently points at onto a ProvvigioneRiga, so the caller must
    ''' have called MoveNext first. Current is read late-bound by column name, and any failed column
    ''' conversion is caught and yields Nothing instead of a partial object.
    ''' </summary>
    Private Function RiempiStrutturaProvvigioneRiga(ByVal RigheDati As IEnumerator) As ProvvigioneRiga
        Dim Provv As ProvvigioneRiga
        Try
            Provv = New ProvvigioneRiga With _
                   {.Chiave = RigheDati.Current("CHIAVE"), .ChiaveRiga = RigheDati.Current("CHIAVERIGA"), _
                    .ChiaveListino = RigheDati.Current("CHIAVELISTINO"), .NumeroScaglione = RigheDati.Current("NUMEROSCAGLIONE"), _
                    .Sconto = RigheDati.Current("SCONTO"), .ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE"), _
                    .ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA"), .ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")}
            Return Provv
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload that opens and closes its own connection for a read-only lookup by tier
    ''' key; the Finally block closes the connection even when the inner call fails.
    ''' </summary>
    Public Function RecuperaProvvigioneAlternativa(ByVal Chiave As Integer) As ProvvigioneRiga
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Provvigione As ProvvigioneRiga = RecuperaProvvigioneAlternativa(DBdata, Nothing, Chiave)

            DBdata.Close() : Return Provvigione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup on the caller's open connection, without a transaction.
    ''' </summary>
    Public Function RecuperaProvvigioneAlternativa(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As ProvvigioneRiga
        Try
            Return RecuperaProvvigioneAlternativa(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a tier by its primary key. The loop keeps the last row read. When no row matches, the
    ''' freshly constructed object is returned; ControllaScontoProvvigioneRiga treats Chiave &lt;= 0
    ''' on it as not found.
    ''' </summary>
    Public Function RecuperaProvvigioneAlternativa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal Chiave As Integer) As ProvvigioneRiga
        Try
            Dim Provvigione As New ProvvigioneRiga
            Dim Query As String
            Query = "SELECT * FROM dt_listin_rows_prov WHERE CHIAVE=" & Chiave

            Dim DBCommand As OdbcCommand = Nothing
            ' A command bound to a transaction must be created with it, so the transaction is
            ' passed only when the caller supplied one.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim Adapter As OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBCommand)
            Dim Data As DataTable = New DataTable
            Dim RecordTemp As IEnumerator
            Adapter.Fill(Data)

            RecordTemp = Data.Rows.GetEnumerator()
            While RecordTemp.MoveNext()
                Provvigione = RiempiStrutturaProvvigioneRiga(RecordTemp)
            End While

            Return Provvigione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns every tier of a price-list row, or Nothing if anything
    ''' fails.
    ''' </summary>
    Public Function RecuperaProvvigioniAlternative(ByVal ChiaveRiga As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Provvigioni As ArrayList = RecuperaProvvigioniAlternative(DBdata, Nothing, ChiaveRiga)

            DBdata.Close() : Return Provvigioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaProvvigioniAlternative(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Return RecuperaProvvigioniAlternative(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all tiers of one price-list row, ordered by CHIAVE, which is insertion order because
    ''' keys come from MAX(CHIAVE)+1. An unknown row gives an empty list, not Nothing.
    ''' </summary>
    Public Function RecuperaProvvigioniAlternative(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal ChiaveRiga As Integer) As ArrayList
        Try
            Dim Provvigioni As New ArrayList
            Dim Query As String
            Query = "SELECT * FROM dt_listin_rows_prov WHERE CHIAVERIGA=" & ChiaveRiga
            Query &= " ORDER BY CHIAVE"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim Adapter As OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBCommand)
            Dim Data As DataTable = New DataTable
            Dim RecordTemp As IEnumerator
            Adapter.Fill(Data)

            RecordTemp = Data.Rows.GetEnumerator()
            While RecordTemp.MoveNext()
                Provvigioni.Add(RiempiStrutturaProvvigioneRiga(RecordTemp))
            End While

            Return Provvigioni

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to find the tier that applies to a total discount on a row.
    ''' </summary>
    Public Function RecuperaProvvigioneAlternativa(ByVal ChiaveRiga As Integer, ByVal TotSconto As Decimal) As ProvvigioneRiga
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Provvigione As ProvvigioneRiga = RecuperaProvvigioneAlternativa(DBdata, Nothing, ChiaveRiga, TotSconto)

            DBdata.Close() : Return Provvigione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaProvvigioneAlternativa(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal TotSconto As Decimal) As ProvvigioneRiga
        Try
            Return RecuperaProvvigioneAlternativa(DBdata, Nothing, ChiaveRiga, TotSconto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks the applicable tier for a total discount: the tier with the largest threshold not
    ''' above TotSconto. For example, with thresholds 5, 10 and 15 and TotSconto 12, rows 10 and 5
    ''' come back in that order and 10 is taken. If every threshold exceeds the total, the empty new
    ''' object is returned.
    ''' </summary>
    Public Function RecuperaProvvigioneAlternativa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal ChiaveRiga As Integer, ByVal TotSconto As Decimal) As ProvvigioneRiga
        Try
            Dim Provvigione As New ProvvigioneRiga
            Dim Query As String
            Query = "SELECT * FROM dt_listin_rows_prov WHERE CHIAVERIGA=" & ChiaveRiga
            ' The decimal is written with the current culture and any comma is swapped for a dot,
            ' so the SQL literal reads 12.5 rather than 12,5.
            Query &= " AND SCONTO<=" & TotSconto.ToString.Replace(",", ".") & " ORDER BY SCONTO DESC"

            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim Adapter As OdbcDataAdapter = New Odbc.OdbcDataAdapter(DBCommand)
            Dim Data As DataTable = New DataTable
            Dim RecordTemp As IEnumerator
            Adapter.Fill(Data)

            RecordTemp = Data.Rows.GetEnumerator()
            If RecordTemp.MoveNext() Then
                Provvigione = RiempiStrutturaProvvigioneRiga(RecordTemp)
            End If

            Return Provvigione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction around the insert, so the key and tier number computed
    ''' inside it and the INSERT commit or roll back together. Returns the new key or -1.
    ''' </summary>
    Public Function InserisciProvvigioneRiga(ByVal ChiaveListino As Integer, ByVal ChiaveRiga As Integer, _
                                            ByVal Sconto As Decimal, ByVal ProvvigioneAgente As Decimal, _
                                            ByVal ProvvigioneCapozona As Decimal, ByVal ProvvigioneNegozio As Decimal) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim Chiave As Integer = InserisciProvvigioneRiga(DBdata, DBdataTran, ChiaveListino, ChiaveRiga, Sconto, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio)
            ' The inner overload reports failure as -1, so any non-positive key is treated as an
            ' error and rolled back.
            If Chiave <= 0 Then Throw New Exception("er_InserisciProvvigioneRiga")

            DBdataTran.Commit()
            DBdata.Close() : Return Chiave
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new tier on the caller's transaction and returns its key, or -1 on failure. Both
    ''' the key and the tier number are computed by MAX+1 queries on that same transaction before
    ''' the INSERT.
    ''' </summary>
    Public Function InserisciProvvigioneRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                             ByVal ChiaveListino As Integer, ByVal ChiaveRiga As Integer, _
                                            ByVal Sconto As Decimal, ByVal ProvvigioneAgente As Decimal, _
                                            ByVal ProvvigioneCapozona As Decimal, ByVal ProvvigioneNegozio As Decimal) As Integer
        Try
            '-- Calcola la chiave
            Dim Chiave As Integer = 1
            Dim Query As String = "SELECT MAX(CHIAVE) FROM dt_listin_rows_prov"
            Dim cmd As OdbcCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            ' The scalar is turned into text. When the table is empty it is blank and the default
            ' key 1 stays; otherwise, for example, a maximum of 41 gives key 42.
            Dim tmpChiave As String = cmd.ExecuteScalar & ""
            If tmpChiave.Trim <> "" Then Chiave = Integer.Parse(tmpChiave) + 1

            '-- Calcola il numero scaglione
            Dim Scaglione As Integer = 1
            ' The tier number is counted per price-list row, not globally. A row with tiers 1 and
            ' 2 gets tier 3, and the first tier of a row gets 1.
            Query = "SELECT MAX(NUMEROSCAGLIONE) FROM dt_listin_rows_prov"
            Query &= " WHERE CHIAVERIGA=" & ChiaveRiga
            cmd = New OdbcCommand(Query, DBdata, DBdataTran)
            Dim tmpScaglione As String = cmd.ExecuteScalar & ""
            If tmpScaglione.Trim <> "" Then Scaglione = Integer.Parse(tmpScaglione) + 1

            '-- Compone la stringa INSERT 
            Query = "INSERT INTO dt_listin_rows_prov (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Query &= "CHIAVE,CHIAVELISTINO,CHIAVERIGA,NUMEROSCAGLIONE,SCONTO,PROVVIGIONEAGENTE,PROVVIGIONECAPOZONA,PROVVIGIONENEGOZIO)"
            ' The in-use columns are reset to 0 and empty strings, and PWDATA takes the database
            ' clock. The two ? markers stand for PWUTENTE and PWPROGRAMMA and are bound in order
            ' further down.
            Query &= " VALUES(0,'','',"
            Query &= "CURRENT_TIMESTAMP,?,?,"
            ' The company code goes through Utility.ValidateString with the alphanumeric match
            ' type before it is quoted into the statement. STATO is written as an empty string.
            Query &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Alfanumerico) & "',''," ' STATO (usato solo in aggiunta)
            Query &= Chiave & ","
            Query &= ChiaveListino & ","
            Query &= ChiaveRiga & ","
            Query &= Scaglione & ","
            ' Values are rounded to six decimals with Math.Round's default to-even rule, then
            ' written with a dot separator. For example, 3.1234567 becomes 3.123457.
            Query &= Math.Round(Sconto, 6).ToString.Replace(",", ".") & ","
            Query &= Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            Query &= Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            Query &= Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".") & ")"

            '-- Aggiorna il database 
            cmd = New OdbcCommand(Query, DBdata, DBdataTran)
            ' ODBC binds ? markers by position, so these parameter names carry no meaning and the
            ' order of the AddWithValue calls must match the order of the markers.
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            Dim ret As Integer = cmd.ExecuteNonQuery()

            ' Exactly one inserted row counts as success; anything else is logged and reported as
            ' -1.
            If ret <> 1 Then Throw New Exception("er_InserisciProvvigioneRiga")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction, updates the tier and commits, or rolls back and
    ''' returns False.
    ''' </summary>
    Public Function ModificaProvvigioneRiga(ByVal ChiaveProvvigione As Integer, _
                                            ByVal Sconto As Decimal, ByVal ProvvigioneAgente As Decimal, _
                                            ByVal ProvvigioneCapozona As Decimal, ByVal ProvvigioneNegozio As Decimal) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaProvvigioneRiga(DBdata, DBdataTran, ChiaveProvvigione, Sconto, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio) Then Throw New Exception("er_ModificaProvvigioneRiga")

            DBdataTran.Commit()
            DBdata.Close() : Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the discount threshold and the three commission percentages of one tier, stamping
    ''' user, program and time. The row, price list and tier number stay unchanged. An unknown key
    ''' updates zero rows and is reported as False.
    ''' </summary>
    Public Function ModificaProvvigioneRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                            ByVal ChiaveProvvigione As Integer, _
                                            ByVal Sconto As Decimal, ByVal ProvvigioneAgente As Decimal, _
                                            ByVal ProvvigioneCapozona As Decimal, ByVal ProvvigioneNegozio As Decimal) As Boolean
        Try
            '-- Compone la stringa UPDATE
            Dim Query As String = "UPDATE dt_listin_rows_prov"
            Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE=?,"
            Query &= " PWPROGRAMMA=?,"
            Query &= " SCONTO=" & Math.Round(Sconto, 6).ToString.Replace(",", ".") & ","
            Query &= " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 6).ToString.Replace(",", ".") & ","
            Query &= " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 6).ToString.Replace(",", ".") & ","
            Query &= " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 6).ToString.Replace(",", ".")
            Query &= " WHERE CHIAVE=" & ChiaveProvvigione

            '-- Esegue l'aggiornamento sul database
            Dim cmd As New OdbcCommand(Query, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente)
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab)
            If cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaProvvigioneRiga")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and a transaction around the delete, committing only when exactly one row
    ''' went away.
    ''' </summary>
    Public Function EliminaProvvigioneRiga(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaProvvigioneRiga(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaProvvigioneRiga")

            DBdataTran.Commit()
            DBdata.Close() : Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one tier by key through Utility.DeleteRecord on the caller's transaction. Any count
    ''' other than one, including zero for a missing key, becomes False.
    ''' </summary>
    Public Function EliminaProvvigioneRiga(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                              ByVal Chiave As Integer) As Boolean
        Try
            Dim Chiavi As New StringCollection
            Chiavi.Add("CHIAVE=" & Chiave)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_listin_rows_prov", Chiavi, True) <> 1 Then _
                Throw New Exception("er_EliminaProvvigioneRiga")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for the discount check. A ChiaveProvvigione of 0 means a new tier is
    ''' being validated rather than an existing one edited.
    ''' </summary>
    Public Function ControllaScontoProvvigioneRiga(ByVal ChiaveRiga As Integer, _
                                                  ByVal Sconto As Decimal, _
                                                  Optional ByVal ChiaveProvvigione As Integer = 0) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ris As String = ControllaScontoProvvigioneRiga(DBdata, ChiaveRiga, Sconto, ChiaveProvvigione)
            DBdata.Close() : Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Tells whether a discount threshold keeps a row's tiers strictly increasing by tier number.
    ''' When editing, the new value must stay below every later tier and above the nearest earlier
    ''' one. For example, with tiers 5, 10 and 15, changing the middle one to 12 passes, while 16
    ''' fails on the later 15 and 4 fails on the earlier 5.
    ''' </summary>
    Public Function ControllaScontoProvvigioneRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer, _
                                                  ByVal Sconto As Decimal, _
                                                  Optional ByVal ChiaveProvvigione As Integer = 0) As Boolean
        Try
            Dim ScaglioneProv As Integer = 0
            If ChiaveProvvigione > 0 Then
                Dim Prov As ProvvigioneRiga = RecuperaProvvigioneAlternativa(DBdata, ChiaveProvvigione)
                If Prov.Chiave <= 0 Then Throw New Exception("er_RecuperaProvvigioneAlternativa")
                ' Keeping the edited tier's current discount cannot break the order, so it is
                ' accepted without further queries.
                If Prov.Sconto = Sconto Then Return True '-- Può essere identico
                ScaglioneProv = Prov.NumeroScaglione
                Dim cmdSucc As OdbcCommand = New OdbcCommand("SELECT MIN(SCONTO) FROM dt_listin_rows_prov WHERE CHIAVERIGA=? AND NUMEROSCAGLIONE>?", DBdata)
                cmdSucc.Parameters.AddWithValue("@CHIAVERIGA", ChiaveRiga)
                cmdSucc.Parameters.AddWithValue("@NUMEROSCAGLIONE", ScaglioneProv)
                Dim scontoSucc As Object = cmdSucc.ExecuteScalar
                ' MIN over no rows gives NULL, so when the edited tier is the last one the
                ' later-tier check is skipped.
                If scontoSucc IsNot Nothing AndAlso Not IsDBNull(scontoSucc) AndAlso CDec(scontoSucc) <= Sconto Then Return False
            End If

            ' ExecuteScalar reads only the first row, which is the discount of the
            ' highest-numbered tier, or when editing the highest tier below the edited one. A new discount must be
            ' strictly greater than it, so tiers grow in discount as their number grows. Example:
            ' last tier at 10 rejects 10 and accepts 12.
            Dim Query As String = "SELECT SCONTO FROM dt_listin_rows_prov WHERE CHIAVERIGA=" & ChiaveRiga
            ' The edited row itself is left out of the comparison. A positive key also limits it
            ' to earlier tiers; a negative key only excludes that row.
            If ChiaveProvvigione <> 0 Then Query &= " AND CHIAVE<>" & ChiaveProvvigione
            If ChiaveProvvigione > 0 Then Query &= " AND NUMEROSCAGLIONE<" & ScaglioneProv
            Query &= " ORDER BY NUMEROSCAGLIONE DESC"

            Dim cmd As OdbcCommand = New OdbcCommand(Query, DBdata)
            ' With no matching row the scalar is Nothing, which converts to 0, so any positive
            ' discount passes while 0 or a negative one is rejected.
            Dim scontomax As Decimal = cmd.ExecuteScalar
            If scontomax >= Sconto Then Return False
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for the validity check and returns its message key, or
    ''' er_controllovalidita if the connection or check fails.
    ''' </summary>
    Public Function ControllaValiditaScontiCategorieProdotti(ByVal ChiaveListino As Integer, _
                                                             ByVal Categorie As String, _
                                                             ByVal ValiditaDa As Integer, _
                                                             ByVal ValiditaA As Integer, _
                                                             Optional ByVal ChiaveRiga As Integer = 0) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Ris As String = ControllaValiditaScontiCategorieProdotti(DBdata, ChiaveListino, Categorie, ValiditaDa, ValiditaA, ChiaveRiga)
            DBdata.Close() : Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllovalidita"
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Validates a category-discount validity range for a price list. It returns an empty string
    ''' when the range is acceptable, at_validitaerrata when the bounds are reversed,
    ''' at_sovvrapposizionevalidita when a matching range overlaps, and er_controllovalidita on
    ''' errors.
    ''' </summary>
    Public Function ControllaValiditaScontiCategorieProdotti(ByRef DBdata As OdbcConnection, _
                                                             ByVal ChiaveListino As Integer, _
                                                             ByVal Categorie As String, _
                                                             ByVal ValiditaDa As Integer, _
                                                             ByVal ValiditaA As Integer, _
                                                             Optional ByVal ChiaveRiga As Integer = 0) As String
        Try
            '-- Controlla che "Da" sia minore o uguale ad "A"
            If ValiditaDa > ValiditaA Then Return "at_validitaerrata"

            '-- Recupera Listino, Categorie, ValiditaDa e ValiditaA originali
            Dim Sconto As ScaglioneScontiCategorieProdotti = RecuperaScaglioneScontiCategorieProdotti(DBdata, ChiaveRiga)

            '-- Controlla sovvrapposizione validita
            Dim Query As String = "SELECT COUNT(*) FROM dt_scoxcatpr WHERE CHIAVELISTINO=" & ChiaveListino
            Query &= " AND CATEGORIEPRODOTTO=?"
            ' Two closed ranges overlap when each starts no later than the other ends. For
            ' example, an existing range 10-20 and a new 15-25 satisfy 10<=25 and 20>=15. Touching
            ' ends, such as 20-30 against 10-20, also count.
            Query &= " AND ( (VALIDITADA<=" & ValiditaA & " AND VALIDITAA>=" & ValiditaDa & ")"
            Query &= " )"

            ' When a row key is given, the count is further limited to rows that are on a
            ' different price list than the one read for that key and that have exactly the same
            ' categories and bounds.
            If ChiaveRiga <> 0 Then
                Query &= " AND ("
                Query &= " CHIAVELISTINO<>" & Sconto.ChiaveListino
                Query &= " AND CATEGORIEPRODOTTO=?"
                Query &= " AND VALIDITADA=" & ValiditaDa
                Query &= " AND VALIDITAA=" & ValiditaA
                Query &= " )"
            End If

            Dim cmd As OdbcCommand = New OdbcCommand(Query, DBdata)
            ' The second category parameter is added only when the second ? marker exists, because
            ' ODBC fills markers by position and the number of parameters must match them.
            cmd.Parameters.AddWithValue("@CATEGORIE", Categorie)
            If ChiaveRiga <> 0 Then cmd.Parameters.AddWithValue("@CATEGORIE2", Categorie)
            ' Any counted row means the range conflicts; COUNT(*) always returns a number, so zero
            ' lets the check pass.
            If cmd.ExecuteScalar > 0 Then Return "at_sovvrapposizionevalidita"

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllovalidita"
        End Try
    End Function

#End Region

End Class
End Namespace
