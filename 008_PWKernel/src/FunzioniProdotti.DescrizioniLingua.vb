' Updates, flags, unflags and deletes surcharge rows in pw_calcoststpr, and reads and inserts
' per-language product descriptions, all over ODBC. Most operations come as a set of overloads.
' The outer overload opens its own connection from Login.DBAziendaString, usually starts a
' transaction, delegates, and then commits or rolls back. The inner overload works on a connection
' and transaction the caller already holds and never commits. Every method catches its own
' exceptions, logs them through Utility.LogRecord with Login.Utente, and reports failure as False
' or Nothing instead of throwing. Description rows are limited to the current company through
' DITTA, and RiempiStrutturaDescrizione maps each fetched row to a DescrizioneProdotto.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniProdotti

#Region "Maggiorazioni"

#Region "Inserimento"

    ''' <summary>
    ''' Modifica una maggiorazione per quella classe merceologica. Se la classe merceologica non è specificata funziona globalmente per ogni prodotto.
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <returns></returns>
    ''' <remarks>0706211544</remarks>
    Public Function ModificaMaggiorazione( _
                                            ByRef DBData As OdbcConnection, _
                                            ByRef DBDataTran As OdbcTransaction, _
                                            ByVal Chiave As Integer, _
                                            ByVal Descrizione As String, _
                                            ByVal TipoCost As TipoCosto, _
                                            ByVal ClsMerc As String, _
                                            ByVal Famiglia As String, _
                                            ByVal LivProd As LivelloProdotto, _
                                            ByVal Rae As UtilizzareRae, _
                                            ByVal Conai As Utilizzare, _
                                            ByVal Tipo As TipoValore, _
                                            ByVal Valore As Decimal, _
                                            ByVal Aggiunta As DoveAggiungere, _
                                            ByVal Maggiorare As CosaMaggiorare _
                                           ) As Boolean

        ' Any exception raised below, including the deliberate ones, is logged here and turned
        ' into a False return. The caller's transaction is left open, so the caller decides
        ' whether to roll back.
        Try

            ' Without a valid license the update is never sent, and the method returns False.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Sql As String

            ' The text columns go in as positional ODBC placeholders. The enum and integer values
            ' are concatenated straight into the SQL, so they appear as their underlying numbers,
            ' for example LIVELLOPROD = 2.
            Sql = "UPDATE pw_calcoststpr SET"
            ' PWDATA comes from the database clock, not the client. The first two placeholders are
            ' filled with the current user and application.
            Sql &= " PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            Sql &= " DESCRIZIONE = ?,"
            Sql &= " CLSMERC = ?,"
            Sql &= " FAMIGLIA = ?,"
            ' In Visual Basic, concatenating an enum with & gives its numeric value, not its
            ' member name, so the column receives an integer.
            Sql &= " LIVELLOPROD = " & LivProd & ","
            Sql &= " RAE = " & Rae & ","
            Sql &= " CONAI = " & Conai & ","
            Sql &= " TIPOVAL = " & Tipo & ","
            ' Rounds to 6 decimals away from zero and builds the SQL literal by hand with the
            ' invariant culture, so the decimal mark is always a dot whatever the current culture.
            ' For example, 2.1234565 becomes 2.123457 and is sent as 2.123457.
            Sql &= " VALORE = " & Math.Round(Valore, 6, MidpointRounding.AwayFromZero).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            ' AGGIUNTA, MAGGIORARE and TIPOCOSTO follow the same rule as the enums above: each
            ' enum value is written as its integer.
            Sql &= " AGGIUNTA = " & Aggiunta & ","
            Sql &= " MAGGIORARE = " & Maggiorare & ","
            Sql &= " TIPOCOSTO = " & TipoCost
            ' Exactly one row is targeted, by its integer key. Every listed column is overwritten,
            ' so the caller must pass all current values and not only the changed ones.
            Sql &= " WHERE CHIAVE = " & Chiave

            ' The command joins the caller's transaction, so nothing is committed here. Commit or
            ' rollback stays with whoever opened DBDataTran.
            Dim SqlCmd As New OdbcCommand(Sql, DBData, DBDataTran)
            ' ODBC binds parameters by position, not by name, so these five AddWithValue calls
            ' must stay in the same order as the ? marks above. Appending "" turns a Nothing user
            ' or program into an empty string.
            SqlCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            SqlCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Each text value is trimmed, and Nothing is sent as an empty string, so a Nothing
            ' ClsMerc is stored as "".
            SqlCmd.Parameters.AddWithValue("DESCRIZIONE", (Descrizione & "").Trim)
            SqlCmd.Parameters.AddWithValue("CLSMERC", (ClsMerc & "").Trim)
            SqlCmd.Parameters.AddWithValue("FAMIGLIA", (Famiglia & "").Trim)

            ' Zero affected rows means no row has this CHIAVE. That is treated as failure, and the
            ' logged message includes the SQL text.
            If SqlCmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_ModificaMaggiorazione " & Sql)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region "Annullamento/Ripristini"

    ''' <summary>
    ''' Outer overload. It opens a dedicated connection, begins a transaction and calls the inner
    ''' overload. It commits only if the inner overload reports success; otherwise it rolls back and
    ''' returns False.
    ''' </summary>
    Public Function AnnullaMaggiorazione(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' The inner overload never throws, so its False return is converted into an exception
            ' here to reach the rollback path.
            If AnnullaMaggiorazione(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_AnnullaMaggiorazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only after the transaction really started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            ' Covers the failure path, where the connection was not closed in the Try block. On
            ' success it is already closed and nothing happens here.
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Inner overload that runs inside the caller's transaction and does not commit.
    ''' Utility.SetFlag is given the value "A" for column STATO of pw_calcoststpr, limited to the
    ''' row whose CHIAVE matches.
    ''' </summary>
    Public Function AnnullaMaggiorazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            ' The WHERE clause is passed as a collection of condition strings. Here it holds a
            ' single condition, built from the integer key.
            Dim Where As New Specialized.StringCollection : Where.Add("CHIAVE = " & Chiave)
            ' A SetFlag result other than exactly 1 counts as failure. The outer overload then
            ' rolls back, so a key that matches nothing leaves the table unchanged.
            If Utility.SetFlag(DBData, DBDataTran, "pw_calcoststpr", "A", "STATO", Where) <> 1 Then Throw New Exception("er_AnnullaMaggiorazione_" & Chiave)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Outer overload, with the same connection, transaction, commit and rollback pattern as the
    ''' outer AnnullaMaggiorazione.
    ''' </summary>
    Public Function RipristinaMaggiorazione(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If RipristinaMaggiorazione(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_RipristinaMaggiorazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Mirror of the inner AnnullaMaggiorazione. It passes an empty string for STATO instead of
    ''' "A".
    ''' </summary>
    Public Function RipristinaMaggiorazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Where As New Specialized.StringCollection : Where.Add("CHIAVE = " & Chiave)
            ' Here too, a result other than 1 is treated as failure.
            If Utility.SetFlag(DBData, DBDataTran, "pw_calcoststpr", "", "STATO", Where) <> 1 Then Throw New Exception("er_RipristinaMaggiorazione_" & Chiave)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Outer overload, with the same open, transaction, commit-or-rollback and close pattern as the
    ''' other outer overloads above.
    ''' </summary>
    Public Function EliminaMaggiorazione(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If EliminaMaggiorazione(DBData, DBDataTran, Chiave) = False Then Throw New Exception("er_EliminaMaggiorazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' Inner overload that removes the pw_calcoststpr row for CHIAVE through Utility.DeleteRecord,
    ''' within the caller's transaction.
    ''' </summary>
    Public Function EliminaMaggiorazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim Where As New Specialized.StringCollection : Where.Add("CHIAVE = " & Chiave)
            ' A result other than exactly 1 is treated as failure, which makes the outer overload
            ' roll back.
            If Utility.DeleteRecord(DBData, DBDataTran, "pw_calcoststpr", Where, True) <> 1 Then Throw New Exception("er_EliminaMaggiorazione_" & Chiave)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#End Region

#Region "Descrizione Prodotti"

#Region "Strutture"

    ''' <summary>
    ''' Builds one DescrizioneProdotto from the row the enumerator currently points at. The caller
    ''' must already have called MoveNext. The row needs CODICE, LINGUA, VALORE and TIPODESC
    ''' columns. A DBNull in any of them makes CStr or CInt throw, and the method then returns
    ''' Nothing for that row.
    ''' </summary>
    Public Function RiempiStrutturaDescrizione(ByVal RigheDati As IEnumerator(Of Data.DataRow)) As DescrizioneProdotto

        Try

            Return New DescrizioneProdotto With {.Codice = CStr(RigheDati.Current("CODICE")),
                                                 .Lingua = CStr(RigheDati.Current("LINGUA")),
                                                 .Valore = CStr(RigheDati.Current("VALORE")),
                                                 .TipoDescrizione = CInt(RigheDati.Current("TIPODESC"))}

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

#Region "Estrai tutto"

    ''' <summary>
    ''' estrae il valore della traduzione per il ruolo tradotto
    ''' </summary>
    ''' <param name="Tabella">tabella di riferimento</param>
    ''' <param name="Codice">chiave di stringcollection</param>
    ''' <param name="Lingua">parametro condizionale</param>
    ''' <returns>stringa con nome del ruolo tradotto nella lingua del record</returns>
    ''' <remarks>0606211548</remarks>
    Public Function RecuperaSingoloValoreDescrizione(ByVal Tabella As String, ByVal Codice As String, ByVal Lingua As String, ByVal TipoDescrizione As TipoDesc) As String

        ' Opens a connection only for this read and uses no transaction.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Nothing is passed as the transaction, so the inner overload builds its command
            ' without one.
            Dim Risultato As String = RecuperaSingoloValoreDescrizione(DBData, Nothing, Tabella, Codice, Lingua, TipoDescrizione)
            DBData.Close()
            Return Risultato

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            ' Closes the connection only if the failure happened while it was still open.
            If DBData.State = Data.ConnectionState.Open Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' estrae il valore della traduzione per il ruolo tradotto
    ''' </summary>
    ''' <param name="Tabella">tabella di riferimento</param>
    ''' <param name="Codice">chiave di stringcollection</param>
    ''' <param name="Lingua">parametro condizionale</param>
    ''' <returns>stringa con nome del ruolo tradotto nella lingua del record</returns>
    ''' <remarks>0606211548</remarks>
    Public Function RecuperaSingoloValoreDescrizione(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal Codice As String, ByVal Lingua As String, ByVal TipoDescrizione As TipoDesc) As String

        ' Uses the caller's connection, which must already be open. The caller keeps ownership and
        ' must close it.
        Try

            Return RecuperaSingoloValoreDescrizione(DBdata, Nothing, Tabella, Codice, Lingua, TipoDescrizione)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' estrae il valore della traduzione per il ruolo tradotto
    ''' </summary>
    ''' <param name="Tabella">tabella di riferimento</param>
    ''' <param name="Codice">chiave di stringcollection</param>
    ''' <param name="Lingua">parametro condizionale</param>
    ''' <returns>stringa con nome del ruolo tradotto nella lingua del record</returns>
    ''' <remarks>0606211548</remarks>
    Public Function RecuperaSingoloValoreDescrizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Codice As String, ByVal Lingua As String, ByVal TipoDescrizione As TipoDesc) As String

        ' On success it returns the first VALORE found, or "" when no row matches or the value is
        ' NULL. It returns Nothing only when an exception occurred, so callers can tell the two
        ' cases apart.
        Try

            Dim RetVal As String = ""

            ' Tabella and TipoDescrizione are concatenated into the text, while the code and
            ' language are bound. The DITTA condition accepts rows with no company as well as rows
            ' for Login.Azienda.
            Dim SQL As String = "SELECT VALORE FROM " & Tabella & " WHERE CODICE=? AND LINGUA=? AND TIPODESC=" & TipoDescrizione
            ' There is no ORDER BY. When both a company-less row and a company row match, the
            ' database decides which row ExecuteScalar returns.
            SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Dim SqlCmd As OdbcCommand
            ' A transaction is attached only when one is supplied, so the same code serves both
            ' the plain and the transactional callers.
            If DBdataTran Is Nothing Then
                SqlCmd = New OdbcCommand(SQL, DBdata)

            Else
                SqlCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' If(Codice, "") binds an empty string in place of Nothing. The order CODICE, LINGUA,
            ' DITTA must match the three ? marks.
            SqlCmd.Parameters.AddWithValue("CODICE", If(Codice, ""))
            SqlCmd.Parameters.AddWithValue("LINGUA", If(Lingua, ""))
            SqlCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' ExecuteScalar gives Nothing when no row matches and DBNull.Value when the column is
            ' NULL. Both cases leave RetVal as "".
            Dim RisVal As Object = SqlCmd.ExecuteScalar
            If RisVal IsNot Nothing Then
                If RisVal IsNot DBNull.Value Then
                    RetVal = CType(RisVal, String)
                End If

            End If

            Return RetVal

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' estrae il valore della traduzione per il ruolo tradotto
    ''' </summary>
    ''' <param name="Tabella">tabella di riferimento</param>
    ''' <param name="Codice">chiave di stringcollection</param>
    ''' <param name="Lingua">parametro condizionale</param>
    ''' <returns>stringa con nome del ruolo tradotto nella lingua del record</returns>
    ''' <remarks>0606211548</remarks>
    Public Function RecuperaDescrizioneLingua(ByVal Tabella As String, ByVal Codice As String, ByVal Lingua As String, ByVal TipoDescrizione As TipoDesc) As DescrizioneProdotto

        ' Outer overload that opens a connection for this single read and uses no transaction.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Nothing is passed as the transaction to the inner overload.
            Dim Risultato As DescrizioneProdotto = RecuperaDescrizioneLingua(DBData, Nothing, Tabella, Codice, Lingua, TipoDescrizione)
            DBData.Close()
            Return Risultato

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            ' Closes the connection if it is still open after an exception.
            If DBData.State = Data.ConnectionState.Open Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' estrae il valore della traduzione per il ruolo tradotto
    ''' </summary>
    ''' <param name="Tabella">tabella di riferimento</param>
    ''' <param name="Codice">chiave di stringcollection</param>
    ''' <param name="Lingua">parametro condizionale</param>
    ''' <returns>stringa con nome del ruolo tradotto nella lingua del record</returns>
    ''' <remarks>0606211548</remarks>
    Public Function RecuperaDescrizioneLingua(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal Codice As String, ByVal Lingua As String, ByVal TipoDescrizione As TipoDesc) As DescrizioneProdotto

        ' Uses the caller's connection, which must already be open, and passes no transaction.
        Try

            Return RecuperaDescrizioneLingua(DBdata, Nothing, Tabella, Codice, Lingua, TipoDescrizione)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' estrae il valore della traduzione per il ruolo tradotto
    ''' </summary>
    ''' <param name="Tabella">tabella di riferimento</param>
    ''' <param name="Codice">chiave di stringcollection</param>
    ''' <param name="Lingua">parametro condizionale</param>
    ''' <returns>stringa con nome del ruolo tradotto nella lingua del record</returns>
    ''' <remarks>0606211548</remarks>
    Public Function RecuperaDescrizioneLingua(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Codice As String, ByVal Lingua As String, ByVal TipoDescrizione As TipoDesc) As DescrizioneProdotto

        ' Returns an empty DescrizioneProdotto when no row matches, and Nothing only on an
        ' exception.
        Try

            Dim DescProd As New DescrizioneProdotto

            ' Uses the same filter as RecuperaSingoloValoreDescrizione but fetches whole rows, so
            ' RiempiStrutturaDescrizione can read all four columns.
            Dim SQL As String = "SELECT * FROM " & Tabella & " WHERE CODICE=? AND LINGUA=? AND TIPODESC=" & TipoDescrizione
            SQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Dim SqlCmd As OdbcCommand
            If DBdataTran Is Nothing Then
                SqlCmd = New OdbcCommand(SQL, DBdata)

            Else
                SqlCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' Parameters are bound by position, in the order CODICE, LINGUA, DITTA.
            SqlCmd.Parameters.AddWithValue("CODICE", If(Codice, ""))
            SqlCmd.Parameters.AddWithValue("LINGUA", If(Lingua, ""))
            SqlCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim MyDataAdapter As New OdbcDataAdapter(SqlCmd)
            Dim MyData As New Data.DataTable

            MyDataAdapter.Fill(MyData)
            Dim Righe As IEnumerator(Of Data.DataRow) = MyData.Rows.GetEnumerator
            ' Each row overwrites DescProd, so when several rows match, the last one in table
            ' order wins. If a row fails to map, DescProd becomes Nothing unless a later row
            ' replaces it.
            While Righe.MoveNext
                DescProd = RiempiStrutturaDescrizione(Righe)
            End While

            Return DescProd

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' estrae i valori della traduzione per il ruolo tradotto
    ''' </summary>
    ''' <param name="Tabella">tabella di riferimento</param>
    ''' <param name="Codice">chiave di stringcollection</param>
    ''' <returns>stringa con nome del ruolo tradotto nella lingua del record</returns>
    ''' <remarks>0606211548</remarks>
    Public Function RecuperaListaDescrizioneLingue(ByVal Tabella As String, ByVal Codice As String, Optional ByVal TipoDescrizione As String = "") As ArrayList

        ' Outer overload that opens a connection for the list read and uses no transaction.
        Dim DBData As New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Nothing is passed as the transaction.
            Dim Risultato As ArrayList = RecuperaListaDescrizioneLingue(DBData, Nothing, Tabella, Codice, TipoDescrizione)
            DBData.Close()
            Return Risultato

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally

            ' Closes the connection if it is still open after an exception.
            If DBData.State = Data.ConnectionState.Open Then DBData.Close()

        End Try

    End Function

    ''' <summary>
    ''' estrae i valori della traduzione per il ruolo tradotto
    ''' </summary>
    ''' <param name="Tabella">tabella di riferimento</param>
    ''' <param name="Codice">chiave di stringcollection</param>
    ''' <returns>stringa con nome del ruolo tradotto nella lingua del record</returns>
    ''' <remarks>0606211548</remarks>
    Public Function RecuperaListaDescrizioneLingue(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal Codice As String, Optional ByVal TipoDescrizione As String = "") As ArrayList

        Try

            ' Uses the caller's connection, which must already be open, and passes no transaction.
            Return RecuperaListaDescrizioneLingue(DBdata, Nothing, Tabella, Codice, TipoDescrizione)

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' estrae i valori della traduzione per il ruolo tradotto
    ''' </summary>
    ''' <param name="Tabella">tabella di riferimento</param>
    ''' <param name="Codice">chiave di stringcollection</param>
    ''' <returns>stringa con nome del ruolo tradotto nella lingua del record</returns>
    ''' <remarks>0606211548</remarks>
    Public Function RecuperaListaDescrizioneLingue(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Codice As String, Optional ByVal TipoDescrizione As String = "") As ArrayList

        ' Returns every description row for the code, current company or company-less, optionally
        ' limited to one TIPODESC. With no match it returns an empty list, and it returns Nothing
        ' on an exception.
        Try

            Dim List As New ArrayList

            Dim SQL As String = "SELECT * FROM " & Tabella & " WHERE CODICE=?"
            SQL = SQL & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' Reads as ((trimmed = "") = False), which means TipoDescrizione is not blank. Only
            ' then is the type filter added. For example, "2" appends " AND TIPODESC=2". A
            ' non-numeric value makes CInt throw, and the method returns Nothing.
            If (TipoDescrizione & "").Trim = "" = False Then
                SQL = SQL & " AND TIPODESC=" & CInt(TipoDescrizione)
            End If
            ' Rows come back with the highest TIPODESC first. Rows with the same type keep an
            ' order the database chooses.
            SQL = SQL & " ORDER BY TIPODESC DESC"
            Dim SqlCmd As OdbcCommand
            If DBdataTran Is Nothing Then
                SqlCmd = New OdbcCommand(SQL, DBdata)

            Else
                SqlCmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' Only two placeholders remain, because any type filter is a literal. The bind order
            ' is CODICE, then DITTA.
            SqlCmd.Parameters.AddWithValue("CODICE", Codice & "")
            SqlCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim MyDataAdapter As New OdbcDataAdapter(SqlCmd)
            Dim MyData As New Data.DataTable
            Dim DescProd As DescrizioneProdotto
            MyDataAdapter.Fill(MyData)
            Dim Righe As IEnumerator(Of Data.DataRow) = MyData.Rows.GetEnumerator
            ' Every row adds one entry. A row that fails to map adds Nothing, so callers may find
            ' Nothing elements in the list.
            While Righe.MoveNext
                DescProd = RiempiStrutturaDescrizione(Righe)
                List.Add(DescProd)
            End While
            ' The adapter and table are disposed only on the success path.
            MyDataAdapter.Dispose()
            MyData.Dispose()

            Return List

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try

    End Function

#End Region

#Region "Inserimento"

    ''' <summary>
    ''' Modifica nella tabella tradotta il valore desiderato per tutte le righe.
    ''' </summary>
    ''' <param name="tabella">la tabella di riferimento</param>
    ''' <param name="ArrayValori">l'array con tutte le descrizioni </param>
    ''' <returns>0607210920</returns>
    Public Function InserisciDescrizione(ByVal Tabella As String, ByVal ArrayValori As ArrayList) As Boolean

        ' Outer overload. All rows in ArrayValori are inserted in one transaction, so either every
        ' insert is committed or, after any failure, none is.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' The inner overload returns False instead of throwing. That False is turned into an
            ' exception here so that the rollback below runs.
            If InserisciDescrizione(DBData, DBDataTran, Tabella, ArrayValori) = False Then Throw New Exception("er_inserisciDescrizione")
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' A rollback is attempted only if BeginTransaction succeeded.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            ' Closes the connection if it is still open after an exception.
            If DBData.State = Data.ConnectionState.Open Then DBData.Close()

        End Try

    End Function


    ''' <summary>
    ''' Modifica i valori da tradurre nella tabella tradotta
    ''' </summary>
    ''' <param name="tabella">la tabella di riferimento</param>
    ''' <param name="ArrayValori">l'array con tutte le descrizioni </param>
    ''' <returns>0607210920</returns>
    Public Function InserisciDescrizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal ArrayValori As ArrayList) As Boolean

        ' Stops at the first failed insert and returns False. Earlier inserts stay pending in the
        ' caller's transaction until the caller commits or rolls back. An empty list returns True
        ' and inserts nothing.
        Try

            Dim DescProd As DescrizioneProdotto

            ' Each ArrayList element is cast to DescrizioneProdotto as the loop reads it. An
            ' element of another type throws, and the method returns False.
            For Each DescProd In ArrayValori

                If InserisciDescrizione(DBdata, DBdataTran, Tabella, DescProd.Codice, DescProd.Lingua, DescProd.Valore, DescProd.TipoDescrizione) = False Then Throw New Exception("er_IInserisciDescrizione_" & DescProd.Codice)

            Next

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Always inserts. Nothing here looks for an existing row with the same code, language and
    ''' type. The row's DITTA is taken from Login.Azienda, not from the DescrizioneProdotto.
    ''' </summary>
    Private Function InserisciDescrizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Codice As String, ByVal Lingua As String, ByVal Valore As String, ByVal TipoDescrizione As TipoDesc) As Boolean

        Try

            Dim UPDATE As String = " INSERT INTO " & Tabella & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,LINGUA,VALORE,TIPODESC) VALUES "
            ' INUSE starts at 0 and USERINUSE, PRGINUSE and STATO start empty. PWDATA comes from
            ' the database clock.
            UPDATE = UPDATE & " (0,'','',CURRENT_TIMESTAMP,?,?,"
            UPDATE = UPDATE & "?,'',"
            UPDATE = UPDATE & "?,"
            UPDATE = UPDATE & "?,"
            UPDATE = UPDATE & "?,"
            ' TipoDescrizione is an enum, so it is concatenated as its integer value and closes
            ' the VALUES list.
            UPDATE = UPDATE & TipoDescrizione & ")"
            Dim SqlCmd As New OdbcCommand(UPDATE, DBdata, DBdataTran)
            ' Six positional parameters fill the six ? marks in column order: PWUTENTE,
            ' PWPROGRAMMA, DITTA, CODICE, LINGUA, VALORE. Appending "" stores Nothing as an empty
            ' string.
            SqlCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            SqlCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            SqlCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            SqlCmd.Parameters.AddWithValue("CODICE", Codice & "")
            SqlCmd.Parameters.AddWithValue("LINGUA", Lingua & "")
            SqlCmd.Parameters.AddWithValue("VALORE", Valore & "")
            ' Exactly one inserted row is required. Any other count becomes an exception, and the
            ' method returns False.
            If SqlCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_" & Tabella)
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function

#End Region

#Region "Modifica"

    ''' <summary>
    ''' Modifica i valori da tradurre nella tabella tradotta
    ''' </summary>
    ''' <param name="Tabella">la tabella di riferimento</param>
    ''' <param name="ArrayValori">l'array con tutte le descrizioni </param>
    ''' <returns>0607210920</returns>
    Public Function ModificaDescrizione(ByVal Tabella As String, ByVal CodiceProdotto As String, ByVal ArrayValori As ArrayList, ByVal ParametriDaCopiareGriglia As ParametriDaCopiareConGriglia) As Boolean

        ' Outer overload. It loads the product and applies the description changes inside one
        ' transaction, and commits only if the whole chain succeeds.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' A False result from the inner overload becomes an exception, so the transaction is
            ' rolled back.
            If ModificaDescrizione(DBData, DBDataTran, Tabella, CodiceProdotto, ArrayValori, ParametriDaCopiareGriglia) = False Then Throw New Exception("er_ModificaDescrizione_" & CodiceProdotto)
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' A rollback is attempted only if the transaction was started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally

            If DBData.State = Data.ConnectionState.Open Then DBData.Close()

        End Try

    End Function


    ''' <summary>
    ''' Modifica i valori da tradurre nella tabella tradotta
    ''' </summary>
    ''' <param name="Tabella">la tabella di riferimento</param>
    ''' <param name="CodiceProdotto">Codice Prodotto da modificare</param>
    ''' <param name="ArrayValori">l'array con tutte le descrizioni </param>
    ''' <returns>0607210920</returns>
    Public Function ModificaDescrizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal CodiceProdotto As String, ByVal ArrayValori As ArrayList, ByVal ParametriDaCopiareGriglia As ParametriDaCopiareConGriglia) As Boolean

        ' Any exception, including the two raised below, is logged and returned as False. The
        ' caller's transaction stays open.
        Try

            ' The product is read through the caller's connection and transaction, so it sees any
            ' changes the transaction has not yet committed.
            Dim Prodot As Prodotto = PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, True, True)

            ' A blank product code is treated as "product not found". The method then stops before
            ' any description is touched.
            If (Prodot.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            ' Hands the loaded Prodotto to the overload that takes a product object. Its False
            ' result is turned into an exception, which is logged and reported as False.
            If ModificaDescrizione(DBdata, DBdataTran, Tabella, Prodot, ArrayValori, ParametriDaCopiareGriglia) = False Then Throw New Exception("er_ModificaDescrizione_" & Prodot.Codice)

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function
#End Region

#End Region

End Class
