' Reads, inserts, updates, deletes, locks and unlocks rows of table an_camp_mod_det, where each
' row is a detail of a model (CHIAVEMODELLO) placed by SEZIONE and ORDINE. Most operations come in
' two or three overloads. The outer one opens its own ODBC connection from Login.DBAziendaString,
' and for writes also a transaction that it commits on success and rolls back on failure. It then
' delegates to an overload that takes an open connection and a transaction, so several operations
' can share one transaction. Every level catches errors, hands them to Utility.LogRecord and
' returns Nothing, -1 or False instead. Insert, modify and delete shift the ORDINE of the other
' rows in the same model and section before writing, which frees a slot or closes a gap.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel
Partial Public Class FunzioniCampionature

    ''' <summary>
    ''' Copies the seven named columns of the enumerator's current row into a new DettaglioModello,
    ''' so the caller must already have called MoveNext. A missing column, or a value that cannot
    ''' convert to its field, goes to the Catch, and the method then returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaDettaglioModello(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of Data.DataRow)) As DettaglioModello
        Try
            Return New DettaglioModello() With {.Chiave = RigheDati.Current("CHIAVE"), .ChiaveModello = RigheDati.Current("CHIAVEMODELLO"), .Sezione = RigheDati.Current("SEZIONE"), .Tipo = RigheDati.Current("TIPO"), .Oggetto = RigheDati.Current("OGGETTO"), .DefValore = RigheDati.Current("DEFVALORE"), .Ordine = RigheDati.Current("ORDINE")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works alone: it opens its own connection, reads with no transaction and closes it again. The
    ''' Finally closes the connection when an exception left it open, and any error returns Nothing.
    ''' </summary>
    Public Function RecuperaDettaglioModello(ByVal Chiave As Integer) As DettaglioModello
        Dim DBdata As New Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Dettaglio As DettaglioModello
            ' Passing a Nothing transaction makes the three-argument overload run its query
            ' outside any transaction.
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Dettaglio = RecuperaDettaglioModello(DBdata, DBdataTran, Chiave)
            DBdata.Close()
            Return Dettaglio
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    '	Restituisce (nel DBdata passato) il record ottenuto
    Public Function RecuperaDettaglioModello(ByRef DBdata As Data.Odbc.OdbcConnection, ByVal Chiave As Integer) As DettaglioModello
        Try
            ' Delegates with a Nothing transaction and neither opens nor closes DBdata, so the
            ' connection stays as the caller left it.
            Return RecuperaDettaglioModello(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the row whose CHIAVE equals Chiave. If no row matches, the loop never runs and the
    ''' freshly constructed DettaglioModello comes back instead of Nothing. ModificaDettaglioModello
    ''' and EliminaDettaglioModello rely on this and check its Chiave to detect a missing row.
    ''' </summary>
    Public Function RecuperaDettaglioModello(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal Chiave As Integer) As DettaglioModello
        Try
            Dim Sql As String = "SELECT * FROM an_camp_mod_det WHERE CHIAVE=" & Chiave
            Dim PTRData As System.Collections.Generic.IEnumerator(Of Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            ' A Nothing enumerator becomes an exception that carries the SQL text, so control
            ' reaches the Catch and the method returns Nothing.
            If PTRData Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)
            Dim DettaglioModello As New DettaglioModello
            ' If several rows shared the key, each pass overwrites the result, so the last row
            ' read is returned.
            Do While PTRData.MoveNext
                DettaglioModello = RiempiStrutturaDettaglioModello(PTRData)
            Loop
            Return DettaglioModello
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works alone with its own connection. It returns a Hashtable keyed by CHIAVE that holds a
    ''' DettaglioModello for each row of the model, or Nothing on any error.
    ''' </summary>
    Public Function RecuperaDettagli_DaModello(ByVal ChiaveModello As Integer) As Collections.Hashtable
        Dim DBdata As New Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Dati As Collections.Hashtable
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Dati = RecuperaDettagli_DaModello(DBdata, DBdataTran, ChiaveModello)
            DBdata.Close()
            Return Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The Integer ChiaveModello is passed into the String parameter of the three-argument
    ''' overload, which converts it back with CLng.
    ''' </summary>
    Public Function RecuperaDettagli_DaModello(ByRef DBdata As Data.Odbc.OdbcConnection, ByVal ChiaveModello As Integer) As Collections.Hashtable
        Try
            Return RecuperaDettagli_DaModello(DBdata, Nothing, ChiaveModello)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' CLng makes a non-numeric ChiaveModello throw, and the method then returns Nothing. A model
    ''' with no rows gives an empty Hashtable, not Nothing. A row that fails to map is stored with a
    ''' Nothing value under its key.
    ''' </summary>
    Public Function RecuperaDettagli_DaModello(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal ChiaveModello As String) As Collections.Hashtable
        Try
            Dim Sql As String = "SELECT * FROM an_camp_mod_det WHERE CHIAVEMODELLO=" & CLng(ChiaveModello)
            Dim PTRData As System.Collections.Generic.IEnumerator(Of Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql, Nothing)
            If PTRData Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Sql)
            Dim Dati As New Collections.Hashtable
            Do While PTRData.MoveNext
                ' Hashtable.Add throws on a key it already holds, so a repeated CHIAVE aborts the
                ' whole read and the method returns Nothing.
                Dati.Add(PTRData.Current("CHIAVE"), RiempiStrutturaDettaglioModello(PTRData))
            Loop
            Return Dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works alone with its own connection and returns the next free ORDINE for the model and
    ''' section, or -1 on error.
    ''' </summary>
    Public Function RecuperaMaxOrdineDettaglio(ByVal ChiaveModello As Integer, ByVal Sezione As Sezione) As Integer
        Dim DBdata As New Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ordine As Integer
            Dim DBdataTran As System.Data.Odbc.OdbcTransaction = Nothing
            Ordine = RecuperaMaxOrdineDettaglio(DBdata, DBdataTran, ChiaveModello, Sezione)
            DBdata.Close()
            Return Ordine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaMaxOrdineDettaglio(ByRef DBdata As Data.Odbc.OdbcConnection, ByVal ChiaveModello As Integer, ByVal Sezione As Sezione) As Integer
        Try
            Return RecuperaMaxOrdineDettaglio(DBdata, Nothing, ChiaveModello, Sezione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Computes the next position as MAX(ORDINE)+1 within the model and section. For example, rows
    ''' at 1, 2 and 5 give 6. With no rows MAX returns NULL, which leads to 1.
    ''' </summary>
    Public Function RecuperaMaxOrdineDettaglio(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal ChiaveModello As String, ByVal Sezione As Sezione) As Integer
        Try
            Dim Ordine As Integer = 0
            ' CInt(Sezione) writes the numeric value of Sezione into the SQL text.
            Dim Sql As String = "SELECT MAX(ORDINE) FROM an_camp_mod_det where CHIAVEMODELLO=" & CLng(ChiaveModello) & " and SEZIONE=" & CInt(Sezione)
            Dim MyCommand As Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New Data.Odbc.OdbcCommand(Sql, DBdata)
            Else
                MyCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Concatenating with an empty string turns a Nothing or DBNull result into an empty
            ' string, so Trim can run and the empty case falls to Ordine = 1.
            Dim res As String = MyCommand.ExecuteScalar & ""
            If res.Trim <> "" Then
                Ordine = Integer.Parse(res) + 1
            Else
                Ordine = 1
            End If
            Return Ordine
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Works alone inside its own transaction. An inner result of zero or below is turned into an
    ''' exception so that the shift and the insert both roll back. Returns the new CHIAVE, or -1.
    ''' </summary>
    Public Function InserisciDettaglioModello(ByVal ChiaveModello As Integer, ByVal Sezione As Sezione, ByVal Tipo As TipoCampoModello, ByVal Oggetto As String, ByVal DefValore As String, ByVal Ordine As Integer) As Integer
        Dim DBdata As New Data.Odbc.OdbcConnection
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()
            Dim SavedKey As Integer = InserisciDettaglioModello(DBdata, DBTran, ChiaveModello, Sezione, Tipo, Oggetto, DefValore, Ordine)
            If SavedKey <= 0 Then Throw New Exception("Er_Insert")
            DBTran.Commit()
            DBdata.Close()
            Return SavedKey
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts at position Ordine and first moves rows at that position or after on by one when the
    ''' slot is taken. With rows at 1, 2 and 3, inserting at 2 turns 2 and 3 into 3 and 4, and the
    ''' new row takes 2. Inserting at 4 finds the slot free and shifts nothing.
    ''' </summary>
    Public Function InserisciDettaglioModello(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                       ByVal ChiaveModello As Integer, ByVal Sezione As Sezione, ByVal Tipo As TipoCampoModello, ByVal Oggetto As String, ByVal DefValore As String, ByVal Ordine As Integer) As Integer
        Try
            'Controllo se ho già registrazioni in quella possizione, nel caso aggiora gli altri elementi
            Dim Sql As String = "SELECT COUNT(*) FROM an_camp_mod_det WHERE CHIAVEMODELLO=" & ChiaveModello  ' recupero il numero di elementi già esistenti in quella posizone
            Sql += " AND SEZIONE=" & Sezione & " AND ORDINE=" & Ordine
            Dim MyCommand As Data.Odbc.OdbcCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

            ' ExecuteScalar returns an Object, and the comparison with 1 converts it at run time.
            If MyCommand.ExecuteScalar >= 1 Then
                Sql = "UPDATE an_camp_mod_det SET ORDINE=ORDINE+1 WHERE CHIAVEMODELLO=" & ChiaveModello    ' In quella posizione esistono già dei dati, aggiorno gli altri
                Sql += " AND sezione=" & Sezione & " AND ORDINE>=" & Ordine
                MyCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                ' The count showed at least one row at Ordine, so an update that moves no row is
                ' treated as a failure.
                If MyCommand.ExecuteNonQuery < 1 Then Throw New Exception("ER_UpdateDettaglioModelloOridneElementi")
            End If

            Sql = "INSERT INTO an_camp_mod_det (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEMODELLO,SEZIONE,TIPO,OGGETTO,DEFVALORE,ORDINE)"
            ' ODBC placeholders bind by position, so the four AddWithValue calls below must stay
            ' in this order: USERINUSE is SessionID, PWUTENTE is Utente, PWPROGRAMMA is
            ' ApplicazioneDelTab and DITTA is Azienda.
            Sql += " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The new CHIAVE is computed inside the statement as the table's highest CHIAVE plus
            ' one, or 1 when the table is empty.
            Sql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_camp_mod_det AS NEWK),"
            Sql += ChiaveModello & ","
            Sql += Sezione & ","
            Sql += Tipo & ","
            ' A Nothing Oggetto or DefValore is passed to Utility.ValidateString as an empty
            ' string, and the result is embedded between single quotes. Unlike the update, the
            ' insert does not trim these values.
            Sql += "'" & Utility.ValidateString(If(Oggetto, ""), TelnoVan.TelnoVan.MatchType.All) & "',"
            Sql += "'" & Utility.ValidateString(If(DefValore, ""), TelnoVan.TelnoVan.MatchType.All) & "',"
            Sql &= Ordine
            Sql += ")"
            MyCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("?", Login.SessionID & "")
            MyCommand.Parameters.AddWithValue("?", Login.Utente & "")
            MyCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            MyCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            ' The insert must report exactly one affected row; any other count becomes an
            ' exception.
            If MyCommand.ExecuteNonQuery <> 1 Then Throw New Exception("Er_InserisciDettaglioModello")

            ' Reads the new key back as the highest CHIAVE whose USERINUSE equals the session ID
            ' that the insert just wrote. If nothing is found, k stays 0, and the outer overload
            ' treats that as a failure.
            Dim k As Integer = 0
            Sql = "SELECT MAX(CHIAVE) FROM an_camp_mod_det WHERE USERINUSE = ?"
            MyCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("?", Login.SessionID & "")
            Dim res As String = MyCommand.ExecuteScalar & ""
            If res.Trim <> "" Then k = Integer.Parse(res)
            Return k
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Works alone inside its own transaction. A False result from the inner overload becomes an
    ''' exception so that every reorder and the update roll back together.
    ''' </summary>
    Public Function ModificaDettaglioModello(ByVal Chiave As Integer, ByVal ChiaveModello As Integer, ByVal Sezione As Sezione, 
                                              ByVal Tipo As TipoCampoModello, ByVal Oggetto As String, ByVal DefValore As String, ByVal OrdineNuovo As Integer, ByVal OrdineAttuale As Integer) As Boolean
        Dim DBdata As New Data.Odbc.OdbcConnection
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBTran = DBdata.BeginTransaction()
            If ModificaDettaglioModello(DBdata, DBTran, Chiave, ChiaveModello, Sezione, Tipo, Oggetto, DefValore, OrdineNuovo, OrdineAttuale) = False Then Throw New Exception("er_ModificaDettaglioModello_" & Chiave)
            DBTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Return False
        Finally
            If DBdata.State <> Data.ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' First checks through RecuperaDettaglioModello that the row exists. It then shifts the other
    ''' rows, but only when the position changes and the target slot is taken. Finally it rewrites
    ''' every field, setting ORDINE to OrdineNuovo.
    ''' </summary>
    Public Function ModificaDettaglioModello(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal ChiaveModello As String,
                                              ByVal Sezione As Sezione, ByVal Tipo As TipoCampoModello, ByVal Oggetto As String, ByVal DefValore As String, ByVal OrdineNuovo As Integer, ByVal OrdineAttuale As Integer) As Boolean
        Try
            ' Recupero il dettaglio da modificare
            If RecuperaDettaglioModello(DBdata, DBdataTran, Chiave).Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioModello_" & Chiave)
            ' Controllo se ho già registrazioni in quella possizione, nel caso aggiora gli altri elementi
            Dim Sql As String = "SELECT COUNT(*) FROM an_camp_mod_det WHERE CHIAVEMODELLO=" & CLng(ChiaveModello)     ' recupero il numero di elementi già esistenti in quella posizone
            Sql += " AND SEZIONE=" & Sezione & " AND ORDINE=" & OrdineNuovo
            Dim MyCommand As Data.Odbc.OdbcCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            ' Rows after the old position, up to and including the new one, move back by one. For
            ' example, moving an item from 2 to 5 turns 3,4,5 into 2,3,4, and the final UPDATE
            ' then puts the item at 5.
            ' Moving up, rows from the new position up to the old one, excluded, move on by one.
            If OrdineNuovo <> OrdineAttuale AndAlso MyCommand.ExecuteScalar >= 1 Then
                ' The row being moved sits at OrdineAttuale, which both ranges exclude
                ' (ORDINE>OrdineAttuale here, ORDINE<OrdineAttuale on the next line), so the shift
                ' never touches it.
                Sql = "UPDATE an_camp_mod_det SET ORDINE=ORDINE-1  WHERE CHIAVEMODELLO=" & CLng(ChiaveModello)     ' In quella posizione esistono già dei dati, aggiorno gli altri
                Sql = Sql & " AND SEZIONE=" & Sezione & " AND ORDINE>" & OrdineAttuale & " AND ORDINE<=" & OrdineNuovo
                ' When OrdineNuovo is smaller, this statement replaces the one built above. For
                ' example, moving an item from 5 to 2 turns 2, 3 and 4 into 3, 4 and 5.
                If OrdineNuovo < OrdineAttuale Then Sql = "UPDATE an_camp_mod_det SET ORDINE=ORDINE+1  WHERE CHIAVEMODELLO=" & CLng(ChiaveModello) & " AND SEZIONE=" & Sezione & " AND ORDINE>=" & OrdineNuovo & " AND ORDINE<" & OrdineAttuale
                MyCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                If MyCommand.ExecuteNonQuery < 1 Then Throw New Exception("er_ModificaDettaglioModello_OrdineElementi")
            End If

            Sql = "UPDATE an_camp_mod_det SET"
            Sql += " PWDATA=CURRENT_TIMESTAMP,"
            ' The two placeholders bind by position: first Login.Utente, then
            ' Login.ApplicazioneDelTab.
            Sql += " PWUTENTE=?,"
            Sql += " PWPROGRAMMA=?,"
            Sql += " CHIAVEMODELLO=" & CLng(ChiaveModello) & ","
            Sql += " SEZIONE=" & Sezione & ","
            Sql += " TIPO=" & Tipo & ","
            Sql += " OGGETTO='" & Utility.ValidateString((If(Oggetto, "")).Trim, TelnoVan.TelnoVan.MatchType.All) & "',"
            Sql += " DEFVALORE='" & Utility.ValidateString((If(DefValore, "")).Trim, TelnoVan.TelnoVan.MatchType.All) & "',"
            Sql += " ORDINE=" & OrdineNuovo
            Sql += " WHERE CHIAVE=" & Chiave
            MyCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("?", Login.Utente & "")
            MyCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            ' The CHIAVE condition must match exactly one row, or the method fails and returns
            ' False.
            If MyCommand.ExecuteNonQuery <> 1 Then Throw New Exception("ER_UpdateDettaglioModello_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works alone inside its own transaction. A False result from the inner overload rolls back
    ''' both the reorder and the delete.
    ''' </summary>
    Public Function EliminaDettaglioModello(ByVal ChiaveDettaglio As Integer) As Boolean
        Dim DBData As New Data.Odbc.OdbcConnection
        Dim DBTran As System.Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If EliminaDettaglioModello(DBData, DBTran, ChiaveDettaglio) = False Then Throw New Exception("er_EliminaDettaglioModello_" & ChiaveDettaglio)
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the row first to learn its model, section and position. It then closes the gap by
    ''' moving later rows in that model and section back by one, and deletes the row through
    ''' Utility.DeleteRecord. For example, deleting position 2 out of 1 to 4 turns 3 and 4 into 2
    ''' and 3.
    ''' </summary>
    Public Function EliminaDettaglioModello(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                            ByRef ChiaveDettaglio As Integer) As Boolean
        Try
            Dim Dettaglio As DettaglioModello = RecuperaDettaglioModello(DBdata, DBdataTran, ChiaveDettaglio)
            ' A missing row is detected from the returned object's Chiave, because
            ' RecuperaDettaglioModello returns an empty object rather than Nothing when no row
            ' matches.
            If Dettaglio.Chiave <= 0 Then Throw New Exception("er_recuperaDettaglio_" & ChiaveDettaglio)

            Dim Sql = "SELECT COUNT(*) FROM an_camp_mod_det WHERE CHIAVEMODELLO=" & Dettaglio.ChiaveModello & " AND SEZIONE=" & CInt(Dettaglio.Sezione) & " AND ORDINE>" & Dettaglio.Ordine      ' riordino i dati successivi a quello eliminato
            Dim MyCommand As Data.Odbc.OdbcCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)

            If MyCommand.ExecuteScalar >= 1 Then
                Sql = "UPDATE an_camp_mod_det SET ORDINE=ORDINE-1 WHERE CHIAVEMODELLO=" & Dettaglio.ChiaveModello & " AND SEZIONE=" & CInt(Dettaglio.Sezione) & " AND ORDINE>" & Dettaglio.Ordine
                MyCommand = New Data.Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
                ' Only a negative count fails here, while the insert path requires at least one
                ' moved row.
                If MyCommand.ExecuteNonQuery < 0 Then Throw New Exception("ER_ModificaDettaglioModelloOrdineElementi")
            End If

            Dim oWC As New Collections.Specialized.StringCollection
            oWC.Add("CHIAVE=" & ChiaveDettaglio)
            ' The condition list holds the single text CHIAVE=n, and exactly one deleted row
            ' counts as success.
            Dim Deleted As Integer = Utility.DeleteRecord(DBdata, DBdataTran, "an_camp_mod_det", oWC, True)
            If Deleted <> 1 Then Throw New Exception("er_EliminaDettaglioModello_" & ChiaveDettaglio)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works alone inside its own transaction and commits only when the inner lock succeeds.
    ''' </summary>
    Public Function BloccaRecordDettaglioModello(ByVal ChiaveDettaglio As Integer) As Boolean
        Dim DBData As New Data.Odbc.OdbcConnection
        Dim DBTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If BloccaRecordDettaglioModello(DBData, DBTran, ChiaveDettaglio) = False Then Throw New Exception("er_BloccaRecordDettaglioModello")
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Locks the row only when Utility.IsDBRecordLock reports it unlocked. The lock is taken under
    ''' Login.SessionID and the program name GestioneCampionature. A row that is already locked
    ''' returns True without a new lock call.
    ''' </summary>
    Public Function BloccaRecordDettaglioModello(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal ChiaveDettaglio As Integer) As Boolean
        Try
            Dim oWc As New Collections.Specialized.StringCollection
            oWc.Add("CHIAVE=" & ChiaveDettaglio)
            If Utility.IsDBRecordLock(DBdata, DBdataTran, oWc, "an_camp_mod_det", True).isLock = False Then
                If Utility.DBRecordLock(DBdata, DBdataTran, "an_camp_mod_det", oWc, True, Login.SessionID, "GestioneCampionature", True) = False Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The default value SessionID is a marker that makes the inner overload use Login.SessionID.
    ''' </summary>
    Public Function SbloccaRecordDettaglioModello(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New Data.Odbc.OdbcConnection
        Dim DBTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTran = DBData.BeginTransaction
            If SbloccaRecordDettaglioModello(DBData, DBTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordDettaglioModello")
            DBTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the conditions that select which locks to release. It then calls Utility.DBRecordLock
    ''' on the table with False in the position where the lock call passes True.
    ''' </summary>
    Public Function SbloccaRecordDettaglioModello(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                         ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim oWc As New Collections.Specialized.StringCollection
        Try
            ' Releasing by login selects every USERINUSE that begins with Login.IDLogin, so all
            ' sessions of that login are covered. Single quotes are doubled before the value goes
            ' into the SQL literal.
            If SbloccaInteroLogin = True Then
                oWc.Add("USERINUSE LIKE'" & Replace(Login.IDLogin, "'", "''") & "%'")
            Else
                ' A SessionID equal to the literal text SessionID means no value was given, so the
                ' current Login.SessionID is used; any other value is matched exactly.
                If SessionID = "SessionID" Then
                    oWc.Add("USERINUSE='" & Replace(Login.SessionID, "'", "''") & "'")
                Else
                    oWc.Add("USERINUSE='" & Replace(SessionID, "'", "''") & "'")
                End If
            End If
            ' Limits the release to rows whose PRGINUSE is GestioneCampionature, the program name
            ' that BloccaRecordDettaglioModello passes when it locks.
            oWc.Add("PRGINUSE='GestioneCampionature'")
            If Utility.DBRecordLock(DBdata, DBdataTran, "an_camp_mod_det", oWc, False, "SessionID", "GestioneCampionature", True) = False Then Throw New Exception("er_DBRecordLock")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class

End Namespace
