' Manages two tables tied to production order phases: variant rows in dt_ordprz_fasi_variant,
' which carry quantities, and specification rows in dt_ordprz_fasi_spec, which carry a code, a
' value and a sequence. Most operations come as paired overloads. The outer one opens its own
' connection from Login.DBAziendaString, and for writes also a transaction. It delegates to the
' overload that takes the caller's connection and transaction, commits only when that succeeds,
' and rolls back otherwise. Read overloads without a transaction argument pass Nothing through.
' Errors are logged with the current user and surface as return values (-1, False or Nothing),
' never as exceptions.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Partial Public Class FunzioniOrdiniProduzione

#Region "Varianti Fasi"

#Region "Inserimento"
    ''' <summary>
    ''' Esegue l'inserimento di una variante di fase
    ''' </summary>
    ''' <returns>chiave variante se ok, minore di zero se errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciVarianteFaseDiProduzione(ByRef DBdata As OdbcConnection,
                                                      ByRef DBdataTran As OdbcTransaction,
                                                      ByVal ChiaveOrdine As String,
                                                      ByVal KFase As String,
                                                      ByVal Variante As String,
                                                      ByVal Quantita As Double,
                                                      ByVal QtaScarti As Decimal,
                                                      ByVal QtaVers As Decimal,
                                                      ByVal Stoccaggio As Boolean) As Integer
        ' There is no self-contained overload here, so the caller must supply an open connection
        ' and transaction, and must commit or roll back itself.
        Try

            ' The column list and the VALUES list must stay in the same order. INUSE is always
            ' written as 0, and PRGINUSE and STATO as empty strings.
            Dim strSQL As String = "INSERT INTO dt_ordprz_fasi_variant (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            strSQL = strSQL & "KFASE,KORDINE,VARIANTE,QUANTITA,QUANTITASCARTI,QUANTITAVERSATA,STOCCAGGIO)"
            ' ODBC binds "?" markers by position, not by name. The five parameters added below
            ' must therefore be added in exactly this order: USERINUSE, PWUTENTE, PWPROGRAMMA,
            ' KFASE, KORDINE.
            strSQL = strSQL & " VALUES(0,?,'',"
            strSQL = strSQL & "CURRENT_TIMESTAMP,?,?,"
            strSQL = strSQL & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Password) & "','',"
            ' The new key is computed inside the INSERT as the highest existing CHIAVE plus one.
            ' On an empty table MAX is NULL, so COALESCE yields 1. Example: an existing maximum of
            ' 41 gives 42.
            strSQL = strSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordprz_fasi_variant AS NEWK),"
            strSQL = strSQL & "?,"
            strSQL = strSQL & "?,"
            strSQL = strSQL & "'" & Utility.ValidateString(Variante, TelnoVan.TelnoVan.MatchType.Password) & "',"
            ' ToString follows the current culture, so under a comma-decimal culture 12.3456789
            ' becomes "12,345679" after rounding. The Replace turns it into the SQL literal
            ' 12.345679.
            strSQL = strSQL & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & Math.Round(QtaScarti, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & Math.Round(QtaVers, 6).ToString.Replace(",", ".") & ","
            ' Stoccaggio is stored as the integer returned by Utility.Convert_BooleanToInt, not as
            ' a quoted value.
            strSQL = strSQL & Utility.Convert_BooleanToInt(Stoccaggio)
            strSQL = strSQL & ")"

            Dim DBcommand As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' If(x, "") substitutes an empty string when a login value is Nothing, so no parameter
            ' is ever bound as Nothing.
            DBcommand.Parameters.AddWithValue("USERINUSE", If(Login.SessionID, ""))
            DBcommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            DBcommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            DBcommand.Parameters.AddWithValue("KFASE", If(KFase, ""))
            DBcommand.Parameters.AddWithValue("KORDINE", If(ChiaveOrdine, ""))
            Dim Ris As Int32 = DBcommand.ExecuteNonQuery()
            ' Anything other than exactly one inserted row is turned into an exception, which the
            ' Catch converts into -1.
            If Ris <> 1 Then
                Throw New Exception("InserisciVarianteFaseDiProduzione")
            End If

            ''recupero la chiave appena inserita
            Dim ChiaveCreata As Integer = 0
            ' The key is read back as the highest CHIAVE among rows stamped with this session's
            ' ID. The query runs in the same transaction, so it sees the row just inserted.
            strSQL = "SELECT MAX(CHIAVE) FROM dt_ordprz_fasi_variant WHERE USERINUSE=?"
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("USERINUSE", If(Login.SessionID, ""))
            Dim NuovaChiave As String = DBcommand.ExecuteScalar() & ""
            ' If the scalar comes back as an empty string, ChiaveCreata stays 0. Callers that
            ' treat only negative values as errors would accept that 0.
            If NuovaChiave <> "" Then ChiaveCreata = Integer.Parse(NuovaChiave)

            Return ChiaveCreata
        Catch ex As Exception
            ' The caller's transaction is left untouched here, so rolling it back after -1 is the
            ' caller's responsibility.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#End Region

#Region "Eliminazione"
    ''' <summary>
    ''' Deletes one variant row in its own connection and transaction. It commits only when the
    ''' inner overload reports success.
    ''' </summary>
    Public Function EliminaVarianteFaseDiProduzione(ByVal Chiave As Integer) As Boolean
        Dim DbDataGen As New OdbcConnection
        Dim DbDataGenTran As OdbcTransaction = Nothing
        Try

            DbDataGen.ConnectionString = Login.DBAziendaString
            DbDataGen.Open()
            DbDataGenTran = DbDataGen.BeginTransaction()

            'elimina i dati generali
            If EliminaVarianteFaseDiProduzione(DbDataGen, DbDataGenTran, Chiave) = False Then
                Throw New Exception("er_EliminaVarianteFaseDiProduzione_" & Chiave)
            End If
            DbDataGenTran.Commit()
            DbDataGen.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing when Open or BeginTransaction failed, so Rollback
            ' is attempted only if a transaction was actually begun.
            If Not (DbDataGenTran Is Nothing) Then DbDataGenTran.Rollback()

            Return False
        Finally
            ' Runs on every path, closing the connection when an exception skipped the explicit
            ' Close.
            If Not DbDataGen.State = ConnectionState.Closed Then DbDataGen.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by key through Utility.DeleteRecord, passing the WHERE conditions as a string
    ''' collection.
    ''' </summary>
    Public Function EliminaVarianteFaseDiProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim listaWhere As New Specialized.StringCollection
            listaWhere.Add("CHIAVE=" & Chiave)
            ' A count other than 1 means failure. For example, a key that no longer exists returns
            ' 0 rows and the method returns False.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_fasi_variant", listaWhere, True) <> 1 Then
                Throw New Exception("er_EliminaVarianteFaseDiProduzione_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Aggiornamento"

    ''' <summary>
    ''' Self-contained wrapper: opens a connection and transaction, runs the update, and commits
    ''' only on success.
    ''' </summary>
    Public Function AggiornaQuantitaVarianteFaseDiProduzione(ByVal Chiave As Integer,
                                                             ByVal Versamento As Decimal,
                                                             ByVal Scarto As Decimal) As Boolean
        Dim DbDataGen As New OdbcConnection
        Dim DbDataGenTran As OdbcTransaction = Nothing
        Try

            DbDataGen.ConnectionString = Login.DBAziendaString
            DbDataGen.Open()
            DbDataGenTran = DbDataGen.BeginTransaction()

            If AggiornaQuantitaVarianteFaseDiProduzione(DbDataGen, DbDataGenTran, Chiave, Versamento, Scarto) = False Then
                Throw New Exception("er_AggiornaQuantitaVarianteFaseDiProduzione_" & Chiave)
            End If
            DbDataGenTran.Commit()
            DbDataGen.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DbDataGenTran Is Nothing) Then DbDataGenTran.Rollback()

            Return False
        Finally
            If Not DbDataGen.State = ConnectionState.Closed Then DbDataGen.Close()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the scrap and delivered quantities with the given values rather than adding to
    ''' them, and refreshes the audit columns PWDATA, PWUTENTE and PWPROGRAMMA.
    ''' </summary>
    Public Function AggiornaQuantitaVarianteFaseDiProduzione(ByRef DBdata As OdbcConnection,
                                                             ByRef DBdataTran As OdbcTransaction,
                                                             ByVal Chiave As Integer,
                                                             ByVal Versamento As Decimal,
                                                             ByVal Scarto As Decimal) As Boolean
        Try

            Dim strSQL As String = "UPDATE dt_ordprz_fasi_variant SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            ' Uses the same six-decimal rounding and comma-to-dot rewrite as the insert, so the
            ' literal is valid SQL in any culture.
            strSQL = strSQL & " QUANTITASCARTI=" & Math.Round(Scarto, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " QUANTITAVERSATA=" & Math.Round(Versamento, 6).ToString.Replace(",", ".")
            strSQL = strSQL & " WHERE CHIAVE = " & Chiave
            Dim DBcommand As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Only two "?" markers exist in this statement, bound in order as PWUTENTE then
            ' PWPROGRAMMA. The key and quantities are inlined.
            DBcommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            DBcommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim Ris As Integer = DBcommand.ExecuteNonQuery()

            ' Exactly one row must change. A missing key gives 0 and the method returns False.
            If Ris <> 1 Then
                Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione_Dati")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Struttura"
    ''' <summary>
    ''' Copies the enumerator's current row into a new SpecificaProduzione, so the caller must
    ''' already have called MoveNext. A column value that cannot be converted to its property raises
    ''' an error, which is logged, and the method returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaSpecificaProduzione(ByVal RigheDati As IEnumerator(Of DataRow)) As SpecificaProduzione
        Try
            Dim newSpecifica As New SpecificaProduzione
            newSpecifica.Chiave = RigheDati.Current("CHIAVE")
            newSpecifica.ChiaveFase = RigheDati.Current("CHIAVEFASE")
            newSpecifica.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            newSpecifica.CodiceSpecifica = RigheDati.Current("CODICESPECIFICA")
            newSpecifica.Valore = RigheDati.Current("VALORE")
            newSpecifica.Sequenza = RigheDati.Current("SEQUENZA")

            Return newSpecifica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Recupero e conteggio"
    ''' <summary>
    ''' Read-only wrapper: it opens a connection but no transaction.
    ''' </summary>
    Public Function RecuperaSpecificaProduzione(ByVal Chiave As Integer) As SpecificaProduzione
        Dim DbDataGen As New OdbcConnection
        Try

            DbDataGen.ConnectionString = Login.DBAziendaString
            DbDataGen.Open()

            'restituisce i dati
            Dim dato As SpecificaProduzione = RecuperaSpecificaProduzione(DbDataGen, Chiave)

            DbDataGen.Close()

            Return dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbDataGen.State = ConnectionState.Closed Then DbDataGen.Close()
        End Try
    End Function
    Public Function RecuperaSpecificaProduzione(ByRef DBdata As OdbcConnection,
                                                ByVal Chiave As Integer) As SpecificaProduzione
        Try

            ' Passes Nothing as the transaction, so the command runs outside any transaction.
            Dim dato As SpecificaProduzione = RecuperaSpecificaProduzione(DBdata, Nothing, Chiave)

            Return dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Rows match when DITTA is NULL, empty or equal to the current company, and the key matches.
    ''' </summary>
    Public Function RecuperaSpecificaProduzione(ByRef DBdata As OdbcConnection,
                                                ByRef DBdataTran As OdbcTransaction,
                                                ByVal Chiave As Integer) As SpecificaProduzione
        Try
            ' Dato starts as an empty object. When no row matches, the method returns an empty
            ' SpecificaProduzione rather than Nothing, so callers cannot tell "not found" from a
            ' blank record this way.
            Dim Dato As New SpecificaProduzione

            Dim strSQL As String = "SELECT * FROM dt_ordprz_fasi_spec WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strSQL = strSQL & " AND CHIAVE=" & Chiave
            Dim dbComando As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            dbComando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DbAdapter As New OdbcDataAdapter(dbComando)
            Dim RigheDati As IEnumerator(Of DataRow)
            Dim Tabella As New DataTable
            DbAdapter.Fill(Tabella)
            RigheDati = Tabella.Rows.GetEnumerator
            Do While RigheDati.MoveNext()
                ' Each row overwrites Dato, so if several rows matched only the last one read
                ' would be returned.
                Dato = RiempiStrutturaSpecificaProduzione(RigheDati)
            Loop

            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Recupero lista"
    ''' <summary>
    ''' Wrapper that opens a read-only connection and returns every specification for the given
    ''' phase key.
    ''' </summary>
    Public Function RecuperaSpecificheProduzioneFase(ByVal ChiaveFase As Integer) As List(Of SpecificaProduzione)
        Dim DbDataGen As New OdbcConnection
        Try

            DbDataGen.ConnectionString = Login.DBAziendaString
            DbDataGen.Open()

            'restituisce i dati
            Dim dato As List(Of SpecificaProduzione) = RecuperaSpecificheProduzioneFase(DbDataGen, ChiaveFase)

            DbDataGen.Close()

            Return dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbDataGen.State = ConnectionState.Closed Then DbDataGen.Close()
        End Try
    End Function
    Public Function RecuperaSpecificheProduzioneFase(ByRef DBdata As OdbcConnection,
                                                     ByVal ChiaveFase As Integer) As List(Of SpecificaProduzione)
        Try

            Dim dato As List(Of SpecificaProduzione) = RecuperaSpecificheProduzioneFase(DBdata, Nothing, ChiaveFase)

            Return dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty list when nothing matches, and Nothing only when the query itself fails.
    ''' </summary>
    Public Function RecuperaSpecificheProduzioneFase(ByRef DBdata As OdbcConnection,
                                                     ByRef DBdataTran As OdbcTransaction,
                                                     ByVal ChiaveFase As Integer) As List(Of SpecificaProduzione)
        Try
            Dim Dato As New List(Of SpecificaProduzione)

            Dim strSQL As String = "SELECT * FROM dt_ordprz_fasi_spec WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strSQL = strSQL & " AND CHIAVEFASE=" & ChiaveFase
            Dim dbComando As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            dbComando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim DbAdapter As New OdbcDataAdapter(dbComando)
            Dim RigheDati As IEnumerator(Of DataRow)
            Dim Tabella As New DataTable
            DbAdapter.Fill(Tabella)
            RigheDati = Tabella.Rows.GetEnumerator
            Do While RigheDati.MoveNext()
                ' A row that fails to map adds a Nothing element instead of aborting, so the list
                ' can contain Nothing entries.
                Dato.Add(RiempiStrutturaSpecificaProduzione(RigheDati))
            Loop

            Return Dato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

#Region "Specifiche di produzione"

#Region "Conteggio specifiche associate ad uno specifico ordine di produzione"
    ''' <summary>
    ''' Reports whether the order has at least one specification on any of its phases, using its own
    ''' connection.
    ''' </summary>
    Public Function ControllaPresenzaSpecifiche(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DbDataGen As New OdbcConnection
        Try

            DbDataGen.ConnectionString = Login.DBAziendaString
            DbDataGen.Open()

            Dim esito As Boolean = ControllaPresenzaSpecifiche(DbDataGen, ChiaveOrdine)

            DbDataGen.Close()

            Return esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' In a Boolean function, Return Nothing yields False, so a database error looks the
            ' same as "no specifications".
            Return Nothing
        Finally
            If Not DbDataGen.State = ConnectionState.Closed Then DbDataGen.Close()
        End Try
    End Function
    Public Function ControllaPresenzaSpecifiche(ByRef DBdata As OdbcConnection,
                                                 ByVal ChiaveOrdine As Integer) As Boolean
        Try

            Dim esito As Boolean = ControllaPresenzaSpecifiche(DBdata, Nothing, ChiaveOrdine)

            Return esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function ControllaPresenzaSpecifiche(ByRef DBdata As OdbcConnection,
                                                ByRef DBdataTran As OdbcTransaction,
                                                ByVal ChiaveOrdine As Integer) As Boolean
        Try

            ' Counts by CHIAVEORDINE rather than by phase, applying the same company filter as the
            ' reads.
            Dim strSQL As String = "SELECT COUNT(*) FROM dt_ordprz_fasi_spec WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            strSQL = strSQL & " AND CHIAVEORDINE=" & ChiaveOrdine
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            DbCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' Compares the COUNT(*) scalar with zero. For example, 3 gives True and 0 gives False.
            Return DbCmd.ExecuteScalar > 0

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

#Region "Inserimento"
    ''' <summary>
    ''' Esegue l'inserimento di una specifica
    ''' </summary>
    ''' <returns>chiave specifica se ok, minore di zero se errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciSpecificaProduzione(ByVal ChiaveOrdine As Integer, ByVal Chiavefase As Integer, ByVal CodiceSpecifica As String, ByVal Valore As String, ByVal Sequenza As Integer) As Integer
        ' Self-contained insert. It returns the new key, or -1 after rolling back.
        Dim DbDataGen As New OdbcConnection
        Dim DbDataGenTran As OdbcTransaction = Nothing
        Try

            DbDataGen.ConnectionString = Login.DBAziendaString
            DbDataGen.Open()
            DbDataGenTran = DbDataGen.BeginTransaction

            'esegue l'inserimento dati
            Dim chiaveSpec As Integer = InserisciSpecificaProduzione(DbDataGen, DbDataGenTran, ChiaveOrdine, Chiavefase, CodiceSpecifica, Valore, Sequenza)
            ' A key of 0 is also treated as failure here, which covers an empty read-back from the
            ' inner overload.
            If chiaveSpec <= 0 Then Throw New Exception("er_InserisciSpecificaProduzione")

            DbDataGenTran.Commit()
            DbDataGen.Close()

            Return chiaveSpec
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DbDataGenTran Is Nothing) Then DbDataGenTran.Rollback()

            Return -1
        Finally
            If Not DbDataGen.State = ConnectionState.Closed Then DbDataGen.Close()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as the variant insert. Here the phase and order keys and the
    ''' sequence are inlined as integers, and only USERINUSE, PWUTENTE and PWPROGRAMMA are bound
    ''' through "?".
    ''' </summary>
    Public Function InserisciSpecificaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal Chiavefase As Integer, ByVal CodiceSpecifica As String, ByVal Valore As String, ByVal Sequenza As Integer) As Integer
        Try

            Dim strSQL As String = "INSERT INTO dt_ordprz_fasi_spec (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,"
            strSQL = strSQL & "CHIAVEFASE,CHIAVEORDINE,CODICESPECIFICA,VALORE,SEQUENZA)"
            strSQL = strSQL & " VALUES(0,?,'',"
            strSQL = strSQL & "CURRENT_TIMESTAMP,?,?,"
            strSQL = strSQL & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.Password) & "','',"
            ' The key is taken as MAX(CHIAVE)+1 on this table, or 1 when the table is empty.
            strSQL = strSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordprz_fasi_spec AS NEWK),"
            strSQL = strSQL & Chiavefase & ","
            strSQL = strSQL & ChiaveOrdine & ","
            ' CodiceSpecifica and Valore pass through Utility.ValidateString before being placed
            ' between single quotes.
            strSQL = strSQL & "'" & Utility.ValidateString(CodiceSpecifica, TelnoVan.TelnoVan.MatchType.Password) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(Valore, TelnoVan.TelnoVan.MatchType.Password) & "',"
            strSQL = strSQL & Sequenza
            strSQL = strSQL & ")"

            Dim DBcommand As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("USERINUSE", If(Login.SessionID, ""))
            DBcommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            DBcommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim Ris As Int32 = DBcommand.ExecuteNonQuery()
            If Ris <> 1 Then
                Throw New Exception("InserisciSpecificaProduzione")
            End If

            ''recupero la chiave appena inserita
            Dim ChiaveCreata As Integer = 0
            ' Reads back the highest key stamped with this session ID, inside the same
            ' transaction.
            strSQL = "SELECT MAX(CHIAVE) FROM dt_ordprz_fasi_spec WHERE USERINUSE=?"
            DBcommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("USERINUSE", If(Login.SessionID, ""))
            Dim NuovaChiave As String = DBcommand.ExecuteScalar() & ""
            If NuovaChiave <> "" Then ChiaveCreata = Integer.Parse(NuovaChiave)

            Return ChiaveCreata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

#End Region

#Region "Eliminazione"
    ''' <summary>
    ''' Deletes one specification row in its own connection and transaction, with rollback on any
    ''' failure.
    ''' </summary>
    Public Function EliminaSpecificaProduzione(ByVal Chiave As Integer) As Boolean
        Dim DbDataGen As New OdbcConnection
        Dim DbDataGenTran As OdbcTransaction = Nothing
        Try

            DbDataGen.ConnectionString = Login.DBAziendaString
            DbDataGen.Open()
            DbDataGenTran = DbDataGen.BeginTransaction()

            'elimina i dati generali
            If EliminaSpecificaProduzione(DbDataGen, DbDataGenTran, Chiave) = False Then
                Throw New Exception("er_EliminaSpecificaProduzione_" & Chiave)
            End If
            DbDataGenTran.Commit()
            DbDataGen.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DbDataGenTran Is Nothing) Then DbDataGenTran.Rollback()

            Return False
        Finally
            If Not DbDataGen.State = ConnectionState.Closed Then DbDataGen.Close()
        End Try
    End Function
    ''' <summary>
    ''' Succeeds only when Utility.DeleteRecord reports exactly one row removed for this key.
    ''' </summary>
    Public Function EliminaSpecificaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try

            Dim listaWhere As New Specialized.StringCollection
            listaWhere.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ordprz_fasi_spec", listaWhere, True) <> 1 Then
                Throw New Exception("er_EliminaSpecificaProduzione_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Modifica"

    ''' <summary>
    ''' Self-contained wrapper for changing a specification's value and sequence.
    ''' </summary>
    Public Function AggiornaValoreSpecificaProduzione(ByVal Chiave As Integer, ByVal Valore As String, ByVal Sequenza As Integer) As Boolean
        Dim DbDataGen As New OdbcConnection
        Dim DbDataGenTran As OdbcTransaction = Nothing
        Try

            DbDataGen.ConnectionString = Login.DBAziendaString
            DbDataGen.Open()
            DbDataGenTran = DbDataGen.BeginTransaction()

            If AggiornaValoreSpecificaProduzione(DbDataGen, DbDataGenTran, Chiave, Valore, Sequenza) = False Then
                Throw New Exception("er_AggiornaValoreSpecificaProduzione_" & Chiave)
            End If
            DbDataGenTran.Commit()
            DbDataGen.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not (DbDataGenTran Is Nothing) Then DbDataGenTran.Rollback()

            Return False
        Finally
            If Not DbDataGen.State = ConnectionState.Closed Then DbDataGen.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates only VALORE and SEQUENZA plus the audit columns. CODICESPECIFICA, the phase key and
    ''' the order key are left as they are.
    ''' </summary>
    Public Function AggiornaValoreSpecificaProduzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Valore As String, ByVal Sequenza As Integer) As Boolean
        Try

            Dim strSQL As String = "UPDATE dt_ordprz_fasi_spec SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE=?,"
            strSQL = strSQL & " PWPROGRAMMA=?,"
            strSQL = strSQL & " VALORE='" & Utility.ValidateString(Valore, TelnoVan.TelnoVan.MatchType.Password) & "',"
            strSQL = strSQL & " SEQUENZA=" & Sequenza
            strSQL = strSQL & " WHERE CHIAVE = " & Chiave
            Dim DBcommand As OdbcCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            DBcommand.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            Dim Ris As Integer = DBcommand.ExecuteNonQuery()

            ' A missing key affects 0 rows, so the method returns False and the outer wrapper
            ' rolls back.
            If Ris <> 1 Then
                Throw New Exception("er_AggiornaValoreSpecificaProduzione_Dati")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
