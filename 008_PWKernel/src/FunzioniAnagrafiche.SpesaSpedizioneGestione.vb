' Manages shipping-cost rules in the an_paraSpeseSped table: it finds the rules that apply to a
' customer, and it inserts, edits, cancels, restores, deletes, checks for duplicates and reads the
' tier rows of a rule. Most operations come in pairs. A public overload opens its own connection
' from Login.DBAziendaString, starts a transaction and calls the same-named overload that takes a
' connection and transaction, then commits or rolls back based on the result. The
' connection-taking overloads log their own exceptions and return -1, False or Nothing, so the
' wrappers turn those values back into exceptions to reach the rollback. All rows of one rule
' share CHIAVEPADRE, which cancel, restore, delete and tier retrieval all target.
Imports System.Data.Odbc

Partial Public Class FunzioniAnagrafiche

    ''' <summary>
    ''' Returns every active rule for the company and country that fits the given customer. Each row
    ''' comes back as one entry built by RiempiStrutturaSpesaSpedizione. Works inside the caller's
    ''' transaction when one is given, otherwise on the connection alone.
    ''' </summary>
    Public Function RecuperaSpeseDiSpedizionePerCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ClienteFatt As String, ByVal ClienteSpedizione As String, ByVal Nazione As String, ByVal CategApp As String) As ArrayList
        Try
            Dim Query As String = ""
            ' A row with a null or blank DITTA applies to every company. STATO 'A' marks a
            ' cancelled rule (set by AnnullaSpesaSpedizione), so those rows are skipped, while
            ' null or blank STATO counts as active.
            Query = "SELECT * FROM an_paraSpeseSped WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO<>'A') AND NAZIONE=? AND "
            ' A row matches only if at most one of ship-to customer, billing customer and category
            ' is filled in and that one equals the argument. For example, with ship-to S1, billing
            ' C1 and a blank category, the generic rows, the rows for S1 alone and the rows for C1
            ' alone all match. A blank category makes the last branch the same as the generic one.
            ' A row holding both a customer and a ship-to customer matches no branch.
            Query &= "((CLIENTESPEDIZIONE='' AND CLIENTE='' AND CATEGORIAAPPARTENENZA='')" & _
                     " OR (CLIENTESPEDIZIONE=? AND CLIENTE='' AND CATEGORIAAPPARTENENZA='')" & _
                     " OR (CLIENTESPEDIZIONE='' AND CLIENTE=? AND CATEGORIAAPPARTENENZA='')" & _
                     " OR (CLIENTESPEDIZIONE='' AND CLIENTE='' AND CATEGORIAAPPARTENENZA=?))"
            ' DESC puts rows with a non-blank CLIENTE or category ahead of blank ones, so callers
            ' that walk the list in order meet the most specific rules first.
            Query &= " ORDER BY CLIENTE DESC, CATEGORIAAPPARTENENZA DESC, NAZIONE DESC, VOCESPESA DESC, CAUSALEVENDITA DESC, MODALITAPAGAMENTO DESC"
            Dim CMD As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(Query, DBdata)
            Else
                CMD = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name. These five must be added in the same
            ' order as the ? marks: company, country, ship-to customer, billing customer, category. A null
            ' argument becomes blank, so it matches the generic branch.
            CMD.Parameters.AddWithValue("@Ditta", If(Me.Login.Azienda, ""))
            CMD.Parameters.AddWithValue("@Nazione", If(Nazione, ""))
            CMD.Parameters.AddWithValue("@ClienteSpedizione", If(ClienteSpedizione, ""))
            CMD.Parameters.AddWithValue("@ClienteFatt", If(ClienteFatt, ""))
            CMD.Parameters.AddWithValue("@CategApp", If(CategApp, ""))
            ' Fill reads every matching row into a detached DataTable, so the list built below
            ' does not depend on the reader staying open.
            Dim RDA As New OdbcDataAdapter(CMD)
            Dim DSP As New DataTable

            RDA.Fill(DSP)
            ' RiempiStrutturaSpesaSpedizione is handed the enumerator itself, so it must read the
            ' row the enumerator is currently on. MoveNext has to run first, as the loop does.
            Dim DRIEnumerator As IEnumerator = DSP.Rows.GetEnumerator()
            Dim CursorePrezzi As New ArrayList
            Do While (DRIEnumerator.MoveNext)
                CursorePrezzi.Add(RiempiStrutturaSpesaSpedizione(DRIEnumerator))
            Loop

            ' When nothing matches, the result is an empty list. Nothing is returned only after an
            ' exception, which lets callers tell "no rule" apart from "lookup failed".
            RecuperaSpeseDiSpedizionePerCliente = CursorePrezzi
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' The error is logged here and not rethrown, so a caller inside a larger transaction
            ' must check for Nothing itself.
            RecuperaSpeseDiSpedizionePerCliente = Nothing
        End Try
    End Function


#Region "spese di spedizione"
#Region "Modificate"


    ''' <summary>
    ''' Creates a new rule in its own transaction and returns the new key. The work is done by the
    ''' connection-taking overload.
    ''' </summary>
    Public Function InserisciSpesaSpedizione(ByVal Nazione As String, ByVal CategApp As String, ByVal Cliente As String, _
                                                       ByVal ClienteSpedizione As String, ByVal CausaleVendita As String, _
                                                       ByVal ModPag As String, ByVal ModConsegna As String, _
                                                       ByVal ValOrdine As Decimal, ByVal ValSpeseFisso As Decimal, _
                                                       ByVal ValSpesePerc As Decimal, ByVal VoceSpesa As String, _
                                                       ByVal EscLivSup As Boolean, ByVal ProporzionaValoreSuFatt As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            ' The key computation and the insert in the overload both run in this one transaction,
            ' so a failure in either leaves nothing behind after the rollback.
            DBdataTran = DBdata.BeginTransaction
            Dim Chiave As Integer = InserisciSpesaSpedizione(DBdata, DBdataTran, _
                                                             Nazione, CategApp, Cliente, ClienteSpedizione, _
                                                             CausaleVendita, ModPag, ModConsegna, _
                                                             ValOrdine, ValSpeseFisso, ValSpesePerc, _
                                                             VoceSpesa, EscLivSup, ProporzionaValoreSuFatt)
            ' The overload returns -1 after logging instead of throwing. Throwing here is what
            ' routes a failure into the Catch and its rollback, and the error then gets logged a
            ' second time.
            If Chiave <= 0 Then Throw New Exception("er_InserisciSpesaSpedizione")
            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            ' Runs on every path. It closes the connection left open when an exception is raised
            ' before the explicit Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one rule row and returns its key, or -1 on any error. The new key is the current
    ''' highest CHIAVE plus one. The same value goes into CHIAVEPADRE, so a new rule starts as the
    ''' parent of its own tier group. For example, with MAX(CHIAVE)=41 the row gets CHIAVE=42 and
    ''' CHIAVEPADRE=42.
    ''' </summary>
    Public Function InserisciSpesaSpedizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal Nazione As String, ByVal CategApp As String, ByVal Cliente As String, _
                                                       ByVal ClienteSpedizione As String, ByVal CausaleVendita As String, _
                                                       ByVal ModPag As String, ByVal ModConsegna As String, _
                                                       ByVal ValOrdine As Decimal, ByVal ValSpeseFisso As Decimal, _
                                                       ByVal ValSpesePerc As Decimal, ByVal VoceSpesa As String, _
                                                       ByVal EscLivSup As Boolean, ByVal ProporzionaValoreSuFatt As Boolean) As Integer
        Try
            Dim CMD As New OdbcCommand("SELECT MAX(CHIAVE) FROM an_paraspesesped", DBdata, DBdataTran)
            Dim Chiave As Integer = 0
            ' MAX over an empty table returns NULL, which arrives as DBNull. Chiave then stays 0
            ' and the first row gets key 1.
            If CMD.ExecuteScalar() IsNot DBNull.Value Then Chiave = CMD.ExecuteScalar Else Chiave = 0
            Dim Query As String
            Query = "INSERT INTO an_paraspesesped (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,CHIAVEPADRE,NAZIONE,CATEGORIAAPPARTENENZA,CLIENTE,CLIENTESPEDIZIONE,CAUSALEVENDITA,MODALITAPAGAMENTO,VALOREORDINE,VALSPESEFISSO,VALSPESEPERC,VOCESPESA,ESCLUDILIVELLISUP,PROPORZIONAVALORESUFATT,MODCONSEGNA)"
            ' STATO is written as blank, so the new rule is active for the lookup in
            ' RecuperaSpeseDiSpedizionePerCliente. DITTA is the logged-in company, and the audit
            ' columns record the current user and program.
            Query &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & _
                    Me.Login.Utente & "','" & _
                    Me.Login.ApplicazioneDelTab & "','','" & _
                    Me.Login.Azienda & "'," & (Chiave + 1) & "," & (Chiave + 1) & "," & _
                     "?,"
            ' A category and a customer are mutually exclusive. A non-blank category blanks both
            ' customer columns, otherwise the category is blanked and the customer values are
            ' stored. This keeps each row within one branch of the lookup's WHERE clause, though
            ' both customer fields can still be written together here.
            If Not String.Compare(CategApp, "") = 0 Then
                Query &= "'" & Me.Utility.ValidateString(CategApp) & "',"
                Query &= "'',"
                Query &= "'',"
            Else
                Query &= "'',"
                Query &= "'" & Me.Utility.ValidateString(Cliente) & "',"
                Query &= "'" & Me.Utility.ValidateString(ClienteSpedizione) & "',"
            End If
            Query &= "'" & Me.Utility.ValidateString(CausaleVendita) & "',"
            Query &= "'" & Me.Utility.ValidateString(ModPag) & "',"
            ' The decimal is rounded to 6 places and any comma is turned into a dot, so the
            ' literal also parses under cultures that use a comma as the decimal separator. For
            ' example, 12.5 formatted as "12,5" becomes 12.5 in the SQL.
            Query &= System.Math.Round(ValOrdine, 6).ToString.Replace(",", ".") & ","
            Query &= System.Math.Round(ValSpeseFisso, 6).ToString.Replace(",", ".") & ","
            Query &= System.Math.Round(ValSpesePerc, 6).ToString.Replace(",", ".") & ","
            Query &= "'" & Me.Utility.ValidateString(VoceSpesa) & "',"
            ' Booleans are stored as integers through Convert_BooleanToInt.
            Query &= Me.Utility.Convert_BooleanToInt(EscLivSup) & ","
            Query &= Me.Utility.Convert_BooleanToInt(ProporzionaValoreSuFatt) & ","
            Query &= "'" & Me.Utility.ValidateString(ModConsegna) & "'"
            Query &= ")"

            CMD = New OdbcCommand(Query, DBdata, DBdataTran)
            CMD.Parameters.AddWithValue("@Nazione", If(Nazione, ""))
            ' Exactly one inserted row is required. Any other count raises an exception that is
            ' caught below and reported as -1.
            If CMD.ExecuteNonQuery() <> 1 Then Throw New System.Exception

            ' The key is re-read from the table after the insert instead of reusing Chiave+1. It
            ' is the highest key visible inside this transaction.
            CMD = New OdbcCommand("SELECT MAX(CHIAVE) FROM an_paraSpeseSPed", DBdata, DBdataTran)
            Chiave = CMD.ExecuteScalar()


            Return Chiave
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Updates rule Chiave in its own transaction. Returns Chiave on success or -1 on failure.
    ''' </summary>
    Public Function ModificaSpesaSpedizione(ByVal Chiave As Integer, ByVal Nazione As String, ByVal CategApp As String, ByVal Cliente As String, _
                                                       ByVal ClienteSpedizione As String, ByVal CausaleVendita As String, _
                                                       ByVal ModPag As String, ByVal ModConsegna As String, _
                                                       ByVal ValOrdine As Decimal, ByVal ValSpeseFisso As Decimal, _
                                                       ByVal ValSpesePerc As Decimal, ByVal VoceSpesa As String, _
                                                       ByVal EscLivSup As String, _
                                                       ByVal ProporzionaValoreSuFatt As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Ris As Integer = ModificaSpesaSpedizione(DBdata, DBdataTran, Chiave, Nazione, CategApp, Cliente, ClienteSpedizione, _
                                                             CausaleVendita, ModPag, ModConsegna, ValOrdine, ValSpeseFisso, ValSpesePerc, _
                                                       VoceSpesa, EscLivSup, ProporzionaValoreSuFatt)
            ' A result of zero or less means the overload failed and has already logged. Throwing
            ' sends control to the rollback.
            If Ris <= 0 Then Throw New Exception("er_ModificaSpesaSpedizione")
            DBdataTran.Commit()
            DBdata.Close()

            Return Ris
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the editable columns of the single row whose CHIAVE equals Chiave. Returns Chiave,
    ''' or -1 if the update does not touch exactly one row or any error occurs.
    ''' </summary>
    Public Function ModificaSpesaSpedizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Nazione As String, ByVal CategApp As String, ByVal Cliente As String, _
                                                       ByVal ClienteSpedizione As String, ByVal CausaleVendita As String, _
                                                       ByVal ModPag As String, ByVal ModConsegna As String, _
                                                       ByVal ValOrdine As Decimal, ByVal ValSpeseFisso As Decimal, _
                                                       ByVal ValSpesePerc As Decimal, ByVal VoceSpesa As String, _
                                                       ByVal EscLivSup As String, ByVal ProporzionaValoreSuFatt As Boolean) As Integer

        Try
            ' Reads the current row for this key through the same transaction before the update is
            ' built.
            Dim CMD As OdbcCommand = New OdbcCommand("SELECT * FROM an_paraspesesped where CHIAVE=" & Chiave, DBdata, DBdataTran)
            Dim RDA As New OdbcDataAdapter(CMD)
            Dim DSP As New DataTable
            RDA.Fill(DSP)
            Dim CursoreScansione As IEnumerator = DSP.Rows.GetEnumerator()
            Dim SpeseSped As New SpesaSpedizione
            Do While (CursoreScansione.MoveNext())
                SpeseSped = RiempiStrutturaSpesaSpedizione(CursoreScansione)
            Loop

            ' Modifico l'occorrenza 
            Dim Query As String = "UPDATE an_paraspesesped SET"
            ' The audit columns are refreshed on every edit with the current timestamp, user and
            ' program.
            Query &= " PWDATA=CURRENT_TIMESTAMP,"
            Query &= " PWUTENTE='" & Me.Login.Utente & "',"
            Query &= " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
            Query &= " NAZIONE=?,"
            ' The same exclusivity as in the insert applies: a category clears both customer
            ' columns, and no category clears the category column.
            If Not String.Compare(CategApp, "") = 0 Then
                Query &= " CATEGORIAAPPARTENENZA='" & Me.Utility.ValidateString(CategApp) & "',"
                Query &= "CLIENTE='',"
                Query &= "CLIENTESPEDIZIONE='',"
            Else
                Query &= "CATEGORIAAPPARTENENZA='',"
                Query &= " CLIENTE='" & Me.Utility.ValidateString(Cliente) & "',"
                Query &= " CLIENTESPEDIZIONE='" & Me.Utility.ValidateString(ClienteSpedizione) & "',"
            End If
            Query &= " CAUSALEVENDITA='" & Me.Utility.ValidateString(CausaleVendita) & "',"
            Query &= " MODALITAPAGAMENTO='" & Me.Utility.ValidateString(ModPag) & "',"
            ' The three amount columns are rewritten only when ValOrdine is 0. In that case a
            ' non-zero fixed amount zeroes the percentage, and a zero fixed amount stores the
            ' percentage. For example, ValSpeseFisso=5 gives VALSPESEFISSO=5 and VALSPESEPERC=0.
            ' With any other ValOrdine the stored amounts stay as they are.
            If ValOrdine = 0 Then
                Query &= " VALOREORDINE=" & System.Math.Round(ValOrdine, 6).ToString.Replace(",", ".") & ","
                If ValSpeseFisso = 0 Then
                    Query &= " VALSPESEFISSO=0,"
                    Query &= " VALSPESEPERC=" & System.Math.Round(ValSpesePerc, 6).ToString.Replace(",", ".") & ","
                Else
                    Query &= " VALSPESEFISSO=" & System.Math.Round(ValSpeseFisso, 6).ToString.Replace(",", ".") & ","
                    Query &= " VALSPESEPERC=0,"
                End If
            End If
            Query &= " VOCESPESA='" & Me.Utility.ValidateString(VoceSpesa) & "',"
            Query &= " ESCLUDILIVELLISUP=" & Me.Utility.Convert_BooleanToInt(EscLivSup) & ","
            Query &= " PROPORZIONAVALORESUFATT=" & Me.Utility.Convert_BooleanToInt(ProporzionaValoreSuFatt) & ","
            Query &= " MODCONSEGNA='" & Me.Utility.ValidateString(ModConsegna) & "'"
            ' The update targets one row by CHIAVE, not the whole CHIAVEPADRE group, so the other
            ' tiers of the rule are left untouched.
            Query &= " WHERE CHIAVE=" & Chiave
            CMD = New OdbcCommand(Query, DBdata, DBdataTran)
            ' This binds the single ? for NAZIONE. A null country is stored as blank.
            CMD.Parameters.AddWithValue("@Nazione", If(Nazione, ""))
            If CMD.ExecuteNonQuery() <> 1 Then Throw New Exception("Er_Update_Chiave_" & Chiave)
            Return Chiave

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Cancels every row of rule group ChiavePadre in its own transaction. Returns True only if the
    ''' group update succeeded and was committed.
    ''' </summary>
    Public Function AnnullaSpesaSpedizione(ByVal ChiavePadre As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not AnnullaSpesaSpedizione(DBdata, DBdataTran, ChiavePadre) Then Throw New Exception("er_AnnullaSpesaSpedizione_" & ChiavePadre)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sets STATO to 'A' on all rows with this CHIAVEPADRE through Utility.SetFlag. The rows stay
    ''' in the table but drop out of RecuperaSpeseDiSpedizionePerCliente. Fewer than one affected
    ''' row counts as failure, so an unknown group returns False.
    ''' </summary>
    Public Function AnnullaSpesaSpedizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePadre As Integer) As Boolean
        Try
            Dim CondizioneWhere As New Specialized.StringCollection
            CondizioneWhere.Add("CHIAVEPADRE=" & ChiavePadre)
            If Me.Utility.SetFlag(DBdata, DBdataTran, "an_paraspesesped", "A", "STATO", CondizioneWhere) < 1 Then
                Throw New Exception("er_AnnullaSpesaSpedizione_" & ChiavePadre)
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Undoes a cancellation for rule group ChiavePadre in its own transaction, committing only on
    ''' success.
    ''' </summary>
    Public Function RipristinaSpesaSpedizione(ByVal ChiavePadre As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not RipristinaSpesaSpedizione(DBdata, DBdataTran, ChiavePadre) Then Throw New Exception("er_RipristinaSpesaSpedizione_" & ChiavePadre)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes a blank STATO back to every row of the group, which makes them match the lookup's
    ''' active filter again. As with cancelling, no affected rows means failure.
    ''' </summary>
    Public Function RipristinaSpesaSpedizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePadre As Integer) As Boolean
        Try
            Dim CondizioneWhere As New Specialized.StringCollection
            CondizioneWhere.Add("CHIAVEPADRE=" & ChiavePadre)
            If Me.Utility.SetFlag(DBdata, DBdataTran, "an_paraspesesped", "", "STATO", CondizioneWhere) < 1 Then
                Throw New Exception("er_RipristinaSpesaSpedizione_" & ChiavePadre)
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Physically removes a whole rule group in its own transaction. A rollback restores the rows
    ''' if the delete reports failure.
    ''' </summary>
    Public Function EliminaSpesaSpedizione(ByVal ChiavePadre As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not EliminaSpesaSpedizione(DBdata, DBdataTran, ChiavePadre) Then Throw New Exception("er_EliminaSpesaSpedizione")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes every row with this CHIAVEPADRE, so the parent row and all its tiers go together.
    ''' Fewer than one deleted row is treated as failure.
    ''' </summary>
    Public Function EliminaSpesaSpedizione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePadre As Integer) As Boolean
        Try
            Dim CondizioneWhere As New Specialized.StringCollection
            CondizioneWhere.Add("CHIAVEPADRE=" & ChiavePadre)
            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "an_paraSpeseSped", CondizioneWhere, True) < 1 Then
                Throw New Exception("ErrDelete_CHIAVEPADRE=" & ChiavePadre)
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Wraps the duplicate check in its own connection and transaction. Returns True when the
    ''' combination is unique, and False when a duplicate exists or the check fails.
    ''' </summary>
    Public Function ControllaUnivocoSpesaSped(ByVal Nazione As String, ByVal Cliente As String, _
                                              ByVal ClienteSpedizione As String, ByVal Causale As String, ByVal ValoreOrdine As Decimal, ByVal VoceSpesa As String, _
                                              ByVal CategApp As String, ByVal ModPag As String, ByVal ChiaveModifica As Integer, ByVal ModConsegna As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not ControllaUnivocoSpesaSped(DBdata, DBdataTran, Nazione, Cliente, ClienteSpedizione, Causale, ValoreOrdine, VoceSpesa, CategApp, ModPag, ChiaveModifica, ModConsegna) Then Throw New Exception("erroreControlloUnivoceSpesaSped")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Counts rows with exactly the same country, customers, causal, order value, cost item,
    ''' category, payment and delivery mode. Returns False if any exist. The filter has no DITTA or
    ''' STATO condition, so rows of other companies and cancelled rules also count as duplicates.
    ''' </summary>
    Public Function ControllaUnivocoSpesaSped(ByRef DBdata As OdbcConnection, ByRef DBtran As Odbc.OdbcTransaction, _
                                              ByVal Nazione As String, ByVal Cliente As String, ByVal ClienteSpedizione As String, ByVal Causale As String, _
                                              ByVal ValoreOrdine As Decimal, ByVal VoceSpesa As String, ByVal CategApp As String, ByVal ModPag As String, ByVal chiaveModifica As Integer, ByVal ModConsegna As String) As Boolean
        Try
            Dim Query As String = "SELECT COUNT(*) FROM an_paraSpeseSped WHERE NAZIONE=?"
            Query &= " AND CLIENTE='" & Me.Utility.ValidateString(Cliente) & "'"
            Query &= " AND CLIENTESPEDIZIONE='" & Me.Utility.ValidateString(ClienteSpedizione) & "'"
            Query &= " AND CAUSALEVENDITA='" & Me.Utility.ValidateString(Causale) & "'"
            ' ValoreOrdine is rounded and dot-formatted the same way as in the insert, so an equal
            ' stored value compares equal here.
            Query &= " AND VALOREORDINE=" & System.Math.Round(ValoreOrdine, 6).ToString.Replace(",", ".")
            Query &= " AND VOCESPESA='" & Me.Utility.ValidateString(VoceSpesa) & "'"
            Query &= " AND CATEGORIAAPPARTENENZA='" & Me.Utility.ValidateString(CategApp) & "'"
            Query &= " AND MODALITAPAGAMENTO='" & Me.Utility.ValidateString(ModPag) & "'"
            Query &= " AND MODCONSEGNA='" & Me.Utility.ValidateString(ModConsegna) & "'"
            ' When an existing rule is being edited, its own group is excluded so the rule does
            ' not clash with itself. For example, editing group 42 adds CHIAVEPADRE<>42. A value
            ' of 0 or less checks against every row.
            If chiaveModifica > 0 Then
                Query &= " AND CHIAVEPADRE<>" & chiaveModifica
            End If
            Dim CMD As OdbcCommand = New OdbcCommand(Query, DBdata, DBtran)
            CMD.Parameters.AddWithValue("@Nazione", If(Nazione, ""))
            ' A duplicate is signalled by throwing, so it is logged like any other error before
            ' False is returned.
            If CMD.ExecuteScalar > 0 Then Throw New Exception("Er_ValoreNonUnivoci")
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the tier rows of rule group ChiavePadre in its own transaction. Returns Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaScaglioniSpesaSped(ByVal ChiavePadre As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Ris As ArrayList = RecuperaScaglioniSpesaSped(DBdata, DBdataTran, ChiavePadre)
            DBdataTran.Commit()
            DBdata.Close()
            Return Ris
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns every row of the group for the logged-in company, ordered by ascending VALOREORDINE,
    ''' so the tiers come out from the lowest order-value threshold upward.
    ''' </summary>
    Public Function RecuperaScaglioniSpesaSped(ByRef DBdata As OdbcConnection, ByRef DBTran As OdbcTransaction, ByVal ChiavePadre As Integer) As ArrayList
        Try
            Dim CursorePrezzi As New ArrayList
            ' Unlike the customer lookup, this filter matches DITTA exactly, so rows with a null
            ' or blank company are not returned. STATO is not filtered, so cancelled tiers are
            ' included.
            Dim Query As String = "SELECT * FROM an_paraspesesped WHERE DITTA='" & Me.Login.Azienda & "' AND CHIAVEPADRE=" & ChiavePadre & " ORDER BY VALOREORDINE"
            Dim CMD As New OdbcCommand(Query, DBdata, DBTran)
            Dim RDA As New OdbcDataAdapter(CMD)
            Dim DSP As New DataTable

            RDA.Fill(DSP)
            Dim DRIEnumerator As IEnumerator = DSP.Rows.GetEnumerator()
            Dim SpeseSped As New SpesaSpedizione

            Do While (DRIEnumerator.MoveNext)
                CursorePrezzi.Add(RiempiStrutturaSpesaSpedizione(DRIEnumerator))
            Loop

            ' A group with no rows yields an empty list, while Nothing signals an error.
            RecuperaScaglioniSpesaSped = CursorePrezzi
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaScaglioniSpesaSped = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Adds a tier to an existing rule group in its own transaction and returns the new key. The
    ''' group is identified by ChiavePadre.
    ''' </summary>
    Public Function InserisciScaglioneSpesaSped(ByVal ChiavePadre As Integer, ByVal Nazione As String, _
                                                       ByVal CategApp As String, ByVal Cliente As String, _
                                                       ByVal ClienteSpedizione As String, ByVal CausaleVendita As String, _
                                                       ByVal ModPag As String, ByVal ModConsegna As String, _
                                                       ByVal ValOrdine As Decimal, ByVal ValSpeseFisso As Decimal, _
                                                       ByVal ValSpesePerc As Decimal, ByVal VoceSpesa As String, _
                                                       ByVal EscLivSup As Boolean, ByVal ProporzionaValoreSuFatt As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Chiave As Integer = InserisciScaglioneSpesaSped(DBdata, DBdataTran, ChiavePadre, Nazione, _
                                                                CategApp, Cliente, ClienteSpedizione, CausaleVendita, ModPag, ModConsegna, _
                                                                ValOrdine, ValSpeseFisso, ValSpesePerc, VoceSpesa, _
                                                                EscLivSup, ProporzionaValoreSuFatt)
            ' A key of zero or less is treated as failure, which triggers the rollback in the
            ' Catch.
            If Chiave <= 0 Then Throw New Exception("Er_Insert")
            DBdataTran.Commit()
            DBdata.Close()
            Return Chiave
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

#End Region
#End Region

End Class
