' Reads, inserts, updates and deletes inventory accounting-situation rows in dt_invent_scon and
' their per-location counterparts in dt_invent_scubi. Each operation is layered as overloads. An
' outer overload opens a connection from Login.DBAziendaString and, for writes, a transaction that
' it commits or rolls back. A middle overload passes a Nothing transaction. The innermost overload
' runs the SQL on whatever connection and transaction it receives, so callers can enlist several
' operations in one transaction. Every method catches its own exceptions, logs them with
' Utility.LogRecord and reports failure by returning Nothing, -1 or False instead of throwing.
Imports System.IO
Imports System.Web
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

    'aggiunto per gestione situazione contabile inventario
#Region " RigaInventario_SituazioneContabile "

    ''' <summary>
    ''' Overload with no transaction that delegates to the transactional one, which already returns
    ''' Nothing on any error.
    ''' </summary>
    Public Function RecuperaRigaInventario_SituazioneContabile(ByRef DBdata As OdbcConnection, ByVal Chiave As String) As RigaInventario_SituazioneContabile
        Try
            Return RecuperaRigaInventario_SituazioneContabile(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches the row with the given CHIAVE, or Nothing when none matches or the read fails. The
    ''' command is enlisted in DBdataTran only when one is given, because ADO.NET rejects a command
    ''' that runs on a connection with a pending transaction without carrying it.
    ''' </summary>
    Public Function RecuperaRigaInventario_SituazioneContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As RigaInventario_SituazioneContabile
        Dim RecDati As RigaInventario_SituazioneContabile
        Try
            RecDati = Nothing
            Dim Query As String
            Query = "SELECT * " &
                    "FROM dt_invent_scon " &
                    "WHERE CHIAVE=?"
            Dim Comm As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                Comm = New Odbc.OdbcCommand(Query, DBdata)
            Else
                Comm = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' A Nothing key is bound as an empty string, so the parameter always has a value.
            Comm.Parameters.AddWithValue("CHIAVE", If(Chiave, ""))
            Dim Adapter As New Odbc.OdbcDataAdapter(Comm)
            Dim Tabella As New Data.DataTable
            Adapter.Fill(Tabella)
            Dim RigheDati As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator
            ' Each row overwrites RecDati, so if several rows share the key the last one read is
            ' returned; with no rows the result stays Nothing.
            While RigheDati.MoveNext
                RecDati = RiempiStrutturaRigaInventario_SituazioneContabile(RigheDati)
            End While
            Return RecDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for a one-off read of all rows of one inventory and closes it once
    ''' the list is built.
    ''' </summary>
    Public Function RecuperaRigheInventario_SituazioneContabile(ByVal ChiaveInventario As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim lista As ArrayList = RecuperaRigheInventario_SituazioneContabile(DBdata, ChiaveInventario)
            DBdata.Close()
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigheInventario_SituazioneContabile(ByRef DBdata As OdbcConnection, ByVal ChiaveInventario As String) As ArrayList
        Try
            Return RecuperaRigheInventario_SituazioneContabile(DBdata, Nothing, ChiaveInventario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every row of one inventory as an ArrayList of mapped objects. An inventory with no
    ''' rows gives an empty list, while Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaRigheInventario_SituazioneContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveInventario As String) As ArrayList
        Try
            Dim rec_Lista As New ArrayList
            Dim Query As String = "SELECT * FROM dt_invent_scon WHERE CHIAVEINVENTARIO=?"
            Dim Comm As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                Comm = New Odbc.OdbcCommand(Query, DBdata)
            Else
                Comm = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Comm.Parameters.AddWithValue("CHIAVEINVENTARIO", If(ChiaveInventario, ""))
            Dim Adapter As New Odbc.OdbcDataAdapter(Comm)
            Dim Tabella As New Data.DataTable
            Adapter.Fill(Tabella)
            Dim RigheDati As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' No ORDER BY is given, so the list follows whatever order the database returns.
                rec_Lista.Add(RiempiStrutturaRigaInventario_SituazioneContabile(RigheDati))
            End While
            Return rec_Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stand-alone insert that returns the new key or -1. It runs the transactional overload inside
    ''' its own transaction, so the insert and the key read-back see the same uncommitted data, and
    ''' commits only when a positive key came back.
    ''' </summary>
    Public Function InserisciRigaInventario_SituazioneContabile(ByVal ChiaveInventario As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal LottoFittizio As Boolean, ByVal TipoLotto As String,
                                                                ByVal CodiceLottoInterno As String, ByVal CodiceLottoEsterno As String, ByVal DataLotto As Integer, ByVal DataScadenzaLotto As Integer, ByVal Fornitore As String, ByVal Quantita As Decimal, ByVal QuantitaReale As Decimal, ByVal ChiaveRigheInventario As String, ByVal valUnitario As Decimal, ByVal Segnalazione As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            'scrittura
            Dim newK As Integer = 0
            newK = InserisciRigaInventario_SituazioneContabile(DBdata, DBdataTran, ChiaveInventario, CodiceProdotto, CodiceMagazzino, ChiaveLotto, ChiaveTestataLotto, LottoFittizio, TipoLotto, CodiceLottoInterno,
                                                               CodiceLottoEsterno, DataLotto, DataScadenzaLotto, Fornitore, Quantita, QuantitaReale, ChiaveRigheInventario, valUnitario, Segnalazione)

            ' The inner overload returns -1 on an exception and 0 when no key could be read back.
            ' Both become an exception here, so the catch rolls the insert back.
            If newK <= 0 Then
                Throw New Exception("er_InserisciRigaInventario_SituazioneContabile")
            End If
            'commit
            DBdataTran.Commit()
            DBdata.Close()
            Return newK
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            DBdata.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds one INSERT with most values embedded in the SQL text and returns the new CHIAVE, or
    ''' -1 on failure. The caller owns DBdata and DBdataTran and decides whether to commit.
    ''' </summary>
    Public Function InserisciRigaInventario_SituazioneContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveInventario As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal LottoFittizio As Boolean, ByVal TipoLotto As String,
                                                                ByVal CodiceLottoInterno As String, ByVal CodiceLottoEsterno As String, ByVal DataLotto As Integer, ByVal DataScadenzaLotto As Integer, ByVal Fornitore As String, ByVal Quantita As Decimal, ByVal QuantitaReale As Decimal, ByVal ChiaveRigheInventario As String, ByVal valUnitario As Decimal, ByVal Segnalazione As String) As Integer
        Try
            'scrittura
            Dim Query As String
            Query = "INSERT INTO dt_invent_scon (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEINVENTARIO,CODICEPRODOTTO,CODICEMAGAZZINO,CHIAVELOTTO,CHIAVETESTATALOTTO,FITTIZIO," &
                                                "TIPOLOTTO,CODICELOTTOINTERNO,CODICELOTTOESTERNO,DATALOTTO,DATASCADENZALOTTO,FORNITORE,QUANTITA,QUANTITAREALE,DIFFERENZA,CHIAVIRIGAINVENTARIO,VATOT,VATOTREALE,VATOTDIFF,SEGNALAZIONE)"
            ' INUSE is written as 0 and USERINUSE as the session ID. The session ID is what the
            ' read-back query below uses to find this row's key.
            Query += " VALUES(0,'" & Login.SessionID & "','',"
            Query += "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            Query += "'" & Login.Azienda & "','',"
            ' The new CHIAVE is one more than the current maximum, computed inside the same
            ' statement. On an empty table MAX is NULL, so COALESCE makes the first key 1.
            Query += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_invent_scon AS NEWK),"
            ' Each text or integer value passes through Utility.ValidateString with
            ' MatchType.NoSymbols_Numeric before being quoted into the SQL.
            Query += "'" & Utility.ValidateString(ChiaveInventario, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(CodiceProdotto, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(CodiceMagazzino, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(ChiaveLotto, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(ChiaveTestataLotto, MatchType.NoSymbols_Numeric) & "',"
            ' The flag is stored as the text true or false, which is the form Boolean.Parse reads
            ' back in the mapping function.
            Query += "'" & Utility.ValidateString(LottoFittizio.ToString.ToLower, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(TipoLotto, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(CodiceLottoInterno, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(CodiceLottoEsterno, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(DataLotto, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(DataScadenzaLotto, MatchType.NoSymbols_Numeric) & "',"
            Query += "'" & Utility.ValidateString(Fornitore, MatchType.NoSymbols_Numeric) & "',"
            ' Decimals are rounded to six places. Any comma decimal separator from the current
            ' culture becomes a dot for the SQL literal, so 12,5 is written as 12.5.
            Query += Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            Query += Math.Round(QuantitaReale, 6).ToString.Replace(",", ".") & ","
            ' DIFFERENZA is real quantity minus book quantity: book 10 and real 8 give -2.
            Query += Math.Round(QuantitaReale - Quantita, 6).ToString.Replace(",", ".") & ","
            ' The inventory-row keys and the note go in as ? markers. ODBC binds these by
            ' position, so the two AddWithValue calls below must stay in the same order as the
            ' markers.
            Query += "?,"
            ' Each value column is a quantity times valUnitario. With Quantita 10, QuantitaReale 8
            ' and valUnitario 2.5, this writes VATOT 25, VATOTREALE 20 and VATOTDIFF -5.
            Query += Math.Round(Quantita * valUnitario, 6).ToString.Replace(",", ".") & ","
            Query += Math.Round(QuantitaReale * valUnitario, 6).ToString.Replace(",", ".") & ","
            Query += Math.Round((QuantitaReale - Quantita) * valUnitario, 6).ToString.Replace(",", ".") & ","
            Query += "?)"
            Dim Comm As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Comm.Parameters.AddWithValue("CHIAVIRIGAINVENTARIO", If(ChiaveRigheInventario, ""))
            Comm.Parameters.AddWithValue("SEGNALAZIONE", If(Segnalazione, ""))
            ' Anything other than exactly one inserted row counts as a failure.
            If Comm.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciRigaInventario_SituazioneContabile")
            End If
            'letturq chiave appena inserita
            Dim newK As Integer = 0
            ' Reads the key back as the highest CHIAVE written under this session ID. The query
            ' runs in the same transaction, so the uncommitted row is visible.
            Query = "SELECT MAX(CHIAVE) FROM dt_invent_scon WHERE USERINUSE='" & Login.SessionID & "'"
            Comm = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            ' Concatenating with an empty string turns a missing or NULL result into an empty
            ' string. That leaves newK at 0, which the stand-alone wrapper treats as a failure.
            Dim tmp As String = Comm.ExecuteScalar & ""
            If tmp <> "" Then
                newK = Integer.Parse(tmp)
            End If
            Return newK
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Updates an existing row's counted quantity, the values derived from it, the inventory-row
    ''' keys and the note. Quantita and VATOT are left unchanged, so the difference is recomputed
    ''' against the stored book quantity. The method runs only on the caller's connection and
    ''' transaction.
    ''' </summary>
    Public Function ModificaRigaInventario_SituazioneContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaviRigheInventario As String, ByVal QuantitaReale As Decimal, ByVal valUnitario As Decimal, ByVal Segnalazione As String) As Boolean
        Try
            ' The stored row is read first to get its book Quantita. If no row has this key,
            ' recDati is Nothing, the access below throws and the method returns False.
            Dim recDati As RigaInventario_SituazioneContabile = RecuperaRigaInventario_SituazioneContabile(DBdata, DBdataTran, Chiave)
            Dim Query As String
            Query = "UPDATE dt_invent_scon set QUANTITAREALE=" & Math.Round(QuantitaReale, 6).ToString.Replace(",", ".") & ","
            ' With a stored Quantita of 10, a new QuantitaReale of 12 and valUnitario 3, this
            ' writes DIFFERENZA 2, VATOTREALE 36 and VATOTDIFF 6.
            Query += " DIFFERENZA=" & Math.Round(QuantitaReale - recDati.Quantita, 6).ToString.Replace(",", ".") & ","
            Query += " VATOTREALE=" & Math.Round(QuantitaReale * valUnitario, 6).ToString.Replace(",", ".") & ","
            Query += " VATOTDIFF=" & Math.Round((QuantitaReale - recDati.Quantita) * valUnitario, 6).ToString.Replace(",", ".") & ","
            ' As in the insert, the two ? markers are bound by position: the keys first, then the
            ' note.
            Query += " CHIAVIRIGAINVENTARIO=?,"
            Query += " SEGNALAZIONE=?"
            Query += " WHERE CHIAVE=" & Chiave
            Dim Comm As New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            Comm.Parameters.AddWithValue("CHIAVIRIGAINVENTARIO", If(ChiaviRigheInventario, ""))
            Comm.Parameters.AddWithValue("SEGNALAZIONE", If(Segnalazione, ""))
            Dim nrec As Integer = Comm.ExecuteNonQuery
            ' Zero rows or more than one updated row count as a failure, so a caller holding the
            ' transaction can roll back.
            If nrec <> 1 Then
                Throw New Exception("er_ModificaRigaInventario_SituazioneContabile")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the delete in its own transaction, so the two deletes and the status update are
    ''' committed together or not at all.
    ''' </summary>
    Public Function Elimina_SituazioneContabile(ByVal ChiaveInventario As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim esito As Boolean = Elimina_SituazioneContabile(DBdata, DBdataTran, ChiaveInventario)
            If Not esito Then
                Throw New Exception("er_Elimina_SituazioneContabile")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return esito
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            DBdata.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes all accounting rows and all location rows of one inventory, then sets the inventory
    ''' header's STATOINVENTARIO to 'A', all on the caller's transaction. Deleting zero rows is not
    ''' an error; the method returns False only when a statement throws.
    ''' </summary>
    Public Function Elimina_SituazioneContabile(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveInventario As Integer) As Boolean
        Try
            Dim query As String = "DELETE FROM dt_invent_scon "
            query += " WHERE CHIAVEINVENTARIO=" & ChiaveInventario
            Dim comm As New Odbc.OdbcCommand(query, DBdata, DBdataTran)
            comm.ExecuteNonQuery()
            'Ubicazioni
            query = "DELETE FROM dt_invent_scubi "
            query += " WHERE CHIAVEINVENTARIO=" & ChiaveInventario
            comm = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
            comm.ExecuteNonQuery()
            ' The header status is updated after both deletes. In the stand-alone wrapper, a
            ' failure at any of the three steps rolls back all of them.
            query = "UPDATE dt_invent SET STATOINVENTARIO='A' WHERE CHIAVE=" & ChiaveInventario
            comm = New Odbc.OdbcCommand(query, DBdata, DBdataTran)
            comm.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " RigaInventario_SituazioneContabileUbicazioni "

    ''' <summary>
    ''' Copies the current row of a DataTable enumerator into a RigaInventario_SitContUbi. The
    ''' caller must already have advanced the enumerator with MoveNext. FITTIZIO is parsed from the
    ''' true/false text written on insert. A column value that cannot be converted to its field's
    ''' type throws, and the method then returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaInventario_SitContUbi(ByVal RigheDati As System.Collections.IEnumerator) As RigaInventario_SitContUbi
        Try
            Dim Valore As New RigaInventario_SitContUbi
            Valore.Chiave = RigheDati.Current("CHIAVE")
            Valore.ChiaveInventario = RigheDati.Current("CHIAVEINVENTARIO")
            Valore.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            Valore.CodiceMagazzino = RigheDati.Current("CODICEMAGAZZINO")
            Valore.ChiaveLotto = RigheDati.Current("CHIAVELOTTO")
            Valore.ChiaveTestataLotto = RigheDati.Current("CHIAVETESTATALOTTO")
            Valore.Fittizio = Boolean.Parse(RigheDati.Current("FITTIZIO"))
            Valore.TipoLotto = RigheDati.Current("TIPOLOTTO")
            Valore.CodiceLottoInterno = RigheDati.Current("CODICELOTTOINTERNO")
            Valore.CodiceLottoEsterno = RigheDati.Current("CODICELOTTOESTERNO")
            Valore.DataLotto = RigheDati.Current("DATALOTTO")
            Valore.DataScadenzaLotto = RigheDati.Current("DATASCADENZALOTTO")
            Valore.Fornitore = RigheDati.Current("FORNITORE")
            Valore.Quantita = RigheDati.Current("QUANTITA")
            Valore.QuantitaReale = RigheDati.Current("QUANTITAREALE")
            Valore.Differenza = RigheDati.Current("DIFFERENZA")
            Valore.ChiaviRigheInventario = RigheDati.Current("CHIAVIRIGAINVENTARIO")
            Valore.Ubicazione = RigheDati.Current("UBICAZIONE")
            Return Valore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to read one location row by key, and closes it after the read.
    ''' </summary>
    Public Function RecuperaRigaInventario_SitContUbi(ByVal Chiave As String) As RigaInventario_SitContUbi
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim dato As RigaInventario_SitContUbi = RecuperaRigaInventario_SitContUbi(DBdata, Chiave)
            DBdata.Close()
            Return dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigaInventario_SitContUbi(ByRef DBdata As OdbcConnection, ByVal Chiave As String) As RigaInventario_SitContUbi
        Try
            Return RecuperaRigaInventario_SitContUbi(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches the location row with the given CHIAVE, enlisting the command in DBdataTran only
    ''' when one is given. If several rows match, the last one read wins; with none, the result is
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaRigaInventario_SitContUbi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As String) As RigaInventario_SitContUbi
        Dim RecDati As RigaInventario_SitContUbi
        Try
            RecDati = Nothing
            Dim Query As String
            Query = "SELECT * " &
                    "FROM dt_invent_scubi " &
                    "WHERE CHIAVE=?"
            Dim Comm As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                Comm = New Odbc.OdbcCommand(Query, DBdata)
            Else
                Comm = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Comm.Parameters.AddWithValue("CHIAVE", If(Chiave, ""))
            Dim Adapter As New Odbc.OdbcDataAdapter(Comm)
            Dim Tabella As New Data.DataTable
            Adapter.Fill(Tabella)
            Dim RigheDati As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator
            While RigheDati.MoveNext
                RecDati = RiempiStrutturaRigaInventario_SitContUbi(RigheDati)
            End While
            Return RecDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to read all location rows of one inventory.
    ''' </summary>
    Public Function RecuperaRigheInventario_SitContUbi(ByVal ChiaveInventario As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim lista As ArrayList = RecuperaRigheInventario_SitContUbi(DBdata, ChiaveInventario)
            DBdata.Close()
            Return lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaRigheInventario_SitContUbi(ByRef DBdata As OdbcConnection, ByVal ChiaveInventario As String) As ArrayList
        Try
            Return RecuperaRigheInventario_SitContUbi(DBdata, Nothing, ChiaveInventario)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every location row of one inventory as an ArrayList. The list is empty when there
    ''' are no rows and Nothing when the query fails.
    ''' </summary>
    Public Function RecuperaRigheInventario_SitContUbi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveInventario As String) As ArrayList
        Try
            Dim rec_Lista As New ArrayList
            Dim Query As String = "SELECT * FROM dt_invent_scubi WHERE CHIAVEINVENTARIO=?"
            Dim Comm As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                Comm = New Odbc.OdbcCommand(Query, DBdata)
            Else
                Comm = New Odbc.OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Comm.Parameters.AddWithValue("CHIAVEINVENTARIO", If(ChiaveInventario, ""))
            Dim Adapter As New Odbc.OdbcDataAdapter(Comm)
            Dim Tabella As New Data.DataTable
            Adapter.Fill(Tabella)
            Dim RigheDati As System.Collections.IEnumerator = Tabella.Rows.GetEnumerator
            While RigheDati.MoveNext
                ' A row the mapper cannot convert is added as Nothing, so callers walking the list
                ' can meet Nothing entries.
                rec_Lista.Add(RiempiStrutturaRigaInventario_SitContUbi(RigheDati))
            End While
            Return rec_Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stand-alone insert of a location row inside its own transaction, returning the new key or
    ''' -1. Unlike the accounting insert, it takes an Ubicazione and no unit value.
    ''' </summary>
    Public Function InserisciRigaInventario_SitContUbi(ByVal ChiaveInventario As Integer, ByVal CodiceProdotto As String, ByVal CodiceMagazzino As String, ByVal Ubicazione As String, ByVal ChiaveLotto As Integer,
                                                ByVal ChiaveTestataLotto As Integer, ByVal LottoFittizio As Boolean, ByVal TipoLotto As String, ByVal CodiceLottoInterno As String, ByVal CodiceLottoEsterno As String, ByVal DataLotto As Integer, ByVal DataScadenzaLotto As Integer,
                                                ByVal Fornitore As String, ByVal Quantita As Decimal, ByVal QuantitaReale As Decimal, ByVal ChiaveRigheInventario As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            'scrittura
            Dim newK As Integer = 0
            newK = InserisciRigaInventario_SitContUbi(DBdata, DBdataTran, ChiaveInventario, CodiceProdotto, CodiceMagazzino, Ubicazione, ChiaveLotto, ChiaveTestataLotto, LottoFittizio, TipoLotto, CodiceLottoInterno,
                                                        CodiceLottoEsterno, DataLotto, DataScadenzaLotto, Fornitore, Quantita, QuantitaReale, ChiaveRigheInventario)
            ' A zero or negative key from the transactional overload is turned into an exception,
            ' so the catch rolls the insert back.
            If newK <= 0 Then
                Throw New Exception("er_InserisciRigaInventario_SitContUbi")
            End If
            'commit
            DBdataTran.Commit()
            DBdata.Close()
            Return newK
        Catch ex As Exception
            ' The rollback happens only if BeginTransaction succeeded, since before that
            ' DBdataTran is still Nothing.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            DBdata.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
