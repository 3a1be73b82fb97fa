' Reads and writes effect rows (dt_scad_eff) and payment rows (dt_scad_pag) of the payment
' schedule over ODBC. The overloads without a connection open one from Login.DBAziendaString and
' pass it on. The write wrappers also begin a transaction, delegate, then commit or roll back. The
' read wrappers pass Nothing as the transaction. Every method catches its own exceptions, logs
' them with Utility.LogRecord and Login.Utente, and returns False, Nothing or -1 instead of
' throwing. Every query accepts rows whose DITTA is null, empty or equal to Login.Azienda.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniScadenziari

#Region "Gestione Effetti"

    ''' <summary>
    ''' Sets the INVIATO column of one dt_scad_eff row through Utility.SetFlag, inside the caller's
    ''' connection and transaction. It never commits or rolls back, so on a False result the caller
    ''' decides whether to undo the transaction.
    ''' </summary>
    Public Function SettaFlagInviatoEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveEffetto As Integer, ByVal FlagSentContabilita As StatoInvioContabilita) As Boolean
        Try
            Dim FiltriRec As New Collections.Specialized.StringCollection
            FiltriRec.Add("CHIAVE=" & ChiaveEffetto)
            Dim SentConta As Integer = Integer.Parse(FlagSentContabilita)
            ' Anything other than exactly one affected row counts as failure: zero means no effect
            ' has this key. The thrown exception is caught below, so the caller only sees False.
            If Me.Utility.SetFlag(DBdata, DBdataTran, "dt_scad_eff", SentConta, "INVIATO", FiltriRec) <> 1 Then Throw New Exception("er_update_dt_scad_eff_INVIATO_" & ChiaveEffetto)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the four-argument overload in its own transaction. Chiave is a String here and is
    ''' converted to Integer for that call; a value that cannot be converted throws and ends in the
    ''' rollback path.
    ''' </summary>
    Public Function LegaRegistrazioneAEffetto(ByVal Chiave As String, ByVal KRegCont As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not Me.LegaRegistrazioneAEffetto(DBdata, DBdataTran, Chiave, KRegCont) Then Throw New Exception("er_LegaRegistrazioneAEffetto_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so the rollback is
            ' attempted only once a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' On success the connection is already closed; this catches the failure paths so the
            ' connection is never left open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores KRegCont on the effect and stamps the audit columns PWDATA, PWUTENTE and PWPROGRAMMA.
    ''' With a Nothing transaction the command runs outside any transaction on DBdata.
    ''' </summary>
    Public Function LegaRegistrazioneAEffetto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal KRegCont As Integer) As Boolean
        Try
            Dim QUERY As String = "UPDATE dt_scad_eff SET"
            QUERY &= " PWDATA=CURRENT_TIMESTAMP,"
            QUERY &= " PWUTENTE=?,"
            QUERY &= " PWPROGRAMMA=?,"
            ' Chiave and KRegCont are typed integers and are concatenated into the text. Only the
            ' user and program values go through the two ? placeholders.
            QUERY &= " KREGCONT=" & KRegCont
            QUERY &= " WHERE CHIAVE=" & Chiave
            Dim dbcommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbcommand = New OdbcCommand(QUERY, DBdata)
            Else
                dbcommand = New OdbcCommand(QUERY, DBdata, DBdataTran)
            End If
            ' ODBC binds ? placeholders by position, so these two AddWithValue calls must stay in
            ' the same order as PWUTENTE and PWPROGRAMMA in the query. Appending "" turns a
            ' Nothing value into an empty string.
            dbcommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            dbcommand.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' The update must hit exactly one row; a missing key gives 0 and makes the method
            ' return False.
            If dbcommand.ExecuteNonQuery() <> 1 Then Throw New Exception("er_LegaRegistrazioneAEffetto_" & Chiave)
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes an effect and everything tied to it as one unit. Any failing step in the inner
    ''' overload rolls back all earlier deletions.
    ''' </summary>
    Public Function EliminaEffetto(ByVal Chiave As Integer, ByVal EliminaRegContabilita As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not Me.EliminaEffetto(DBdata, DBdataTran, Chiave, EliminaRegContabilita) Then Throw New Exception("er_EliminaEffetto_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes an effect inside the caller's transaction. The steps are: load it, delete its
    ''' payment header, optionally delete its accounting entry, delete the effect row, collect the
    ''' invoices of its installments, unlink those installments, then recompute each invoice's
    ''' payment state. Any failure throws, is logged, and returns False without rolling back.
    ''' </summary>
    Public Function EliminaEffetto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal EliminaRegContabilita As Boolean) As Boolean
        Try
            Dim FunzCont As New FunzioniContabilita(Me.Login)
            Dim Sql As String = ""
            Dim Cmd As OdbcCommand = Nothing
            Dim ef As Effetto = PrelevaEffetto(DBData, DBDataTran, Chiave)
            ' A loaded effect with Chiave of zero or less is treated as not found, and nothing is
            ' deleted.
            If ef.Chiave <= 0 Then Throw New Exception("er_PrelevaEffetto_" & Chiave)
            ' The payment header is removed first, and only when the effect is linked to one (key
            ' above zero).
            If ef.ChiaveTestataPagamento > 0 Then
                If Not EliminaTestataPagamento(DBData, DBDataTran, ef.ChiaveTestataPagamento, True) Then Throw New Exception("er_EliminaTestataPagamento_" & ef.ChiaveTestataPagamento)
            End If
            ' The accounting entry is deleted only when the caller asks for it and the effect has
            ' one. The Boolean arguments are passed unchanged to
            ' FunzioniContabilita.EliminaRegistrazione.
            If ef.KRegCont > 0 AndAlso EliminaRegContabilita Then
                If Not FunzCont.EliminaRegistrazione(DBData, DBDataTran, ef.KRegCont, True, False, False, False, False, True, False, False, False) Then Throw New Exception("er_EliminaRegistrazionePagamento_" & Chiave)
            End If
            Dim FiltriRec As New Collections.Specialized.StringCollection
            FiltriRec.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave)
            ' Exactly one row must be deleted; the company filter above lets the row through when
            ' DITTA is null, empty or the current company.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_scad_eff", FiltriRec, True) <> 1 Then Throw New Exception("er_EliminaEffetto_" & Chiave)
            Dim FattureToUPDATE As String = ""
            Dim Fatture() As String
            ' The invoice keys must be read before the UPDATE below. That update sets
            ' CHIAVEEFFETTO to 0, after which these installments can no longer be found by effect
            ' key.
            Sql = "SELECT DISTINCT CHIAVEFATTURA FROM dt_scad WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEEFFETTO=" & Chiave
            Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' The reader is closed before the next command runs on the same connection and
            ' transaction.
            Dim RDR As OdbcDataReader = Cmd.ExecuteReader
            While RDR.Read
                FattureToUPDATE &= RDR("CHIAVEFATTURA") & ","
            End While
            RDR.Close()
            ' Drops the trailing separator, e.g. "12,15," becomes "12,15", so Split does not yield
            ' an empty last element.
            If FattureToUPDATE.EndsWith(",") Then FattureToUPDATE = FattureToUPDATE.Substring(0, FattureToUPDATE.Length - 1)
            Sql = "UPDATE dt_scad SET "
            Sql &= " PWDATA=CURRENT_TIMESTAMP,"
            Sql &= " PWUTENTE=?,"
            Sql &= " PWPROGRAMMA=?,"
            ' Unlinks every installment of this effect and marks it as unpaid (PAGAMENTO='N'). The
            ' three ? placeholders are bound by position: user, program, company.
            Sql &= " CHIAVEEFFETTO=0,PAGAMENTO='N' WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEEFFETTO=" & Chiave
            Cmd = New OdbcCommand(Sql, DBData, DBDataTran)
            Cmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Cmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' At least one installment must have pointed at the effect. An effect with no linked
            ' dt_scad rows makes the whole delete fail.
            If Cmd.ExecuteNonQuery <= 0 Then Throw New Exception("er_Update_dt_scad_" & Chiave)
            If Trim(FattureToUPDATE) <> String.Empty Then
                Fatture = FattureToUPDATE.Split(","c)
                For Each Fattura As String In Fatture
                    ' Empty keys and "0" are skipped, since installments with CHIAVEFATTURA 0 have
                    ' no invoice to update.
                    If Trim(Fattura) <> String.Empty AndAlso Trim(Fattura) <> "0" Then
                        ' Each invoice's payment state is recomputed as a customer schedule now
                        ' that its installments are unlinked. A failure here aborts the method and
                        ' leaves the rollback to the caller.
                        If Not AggiornaPagamentoFattura(DBData, DBDataTran, CInt(Trim(Fattura)), True, TipoScadenziario.Cliente) Then Throw New Exception("er_AggiornaPagamentoFattura")
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Gestione Pagamenti"
    ''' <summary>
    ''' Copies the current row of a DataRow enumerator into a new Pagamento, relying on implicit
    ''' conversion of each column value to its property type. If a column is missing or cannot be
    ''' converted, the error is logged and Nothing is returned. The list-building callers then add
    ''' that Nothing as an element.
    ''' </summary>
    Private Function RiempiStrutturaPagamento(ByVal RigheDati As IEnumerator) As Pagamento
        Try
            Return New Pagamento With _
            {
                .Stato = RigheDati.Current("STATO"),
                .Chiave = RigheDati.Current("CHIAVE"),
                .ChiaveScadenza = RigheDati.Current("CHIAVESCADENZA"),
                .ValorePagato = RigheDati.Current("VALOREPAGATO"),
                .DataPagamento = RigheDati.Current("DATAPAGAMENTO"),
                .LegameScadenza = RigheDati.Current("LEGAMESCADENZA"),
                .ChiavePagamento = RigheDati.Current("CHIAVEPAGAMENTO"),
                .DiffCambi = RigheDati.Current("DIFFCAMBI"),
                .KregContDiffCambi = RigheDati.Current("KREGCONTDIFFCAMBI")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads one payment on a fresh connection without a transaction.
    ''' </summary>
    Public Function RecuperaPagamento(ByVal ChiavePagamento As Integer) As Pagamento
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim Pagamento As Pagamento = RecuperaPagamento(DBdata, Nothing, ChiavePagamento)
            DBdata.Close()
            Return Pagamento
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaPagamento(ByRef DBdata As OdbcConnection, ByVal ChiavePagamento As Integer) As Pagamento
        Try
            Return RecuperaPagamento(DBdata, Nothing, ChiavePagamento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads a payment row by its CHIAVE. When no row matches, the result is an empty new Pagamento
    ''' rather than Nothing. Nothing means an error was logged.
    ''' </summary>
    Public Function RecuperaPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiavePagamento As Integer) As Pagamento
        Try
            Dim Pagamento As Pagamento = New Pagamento
            Dim Sql As String = "SELECT * FROM dt_scad_pag WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVE=" & ChiavePagamento
            Dim Dbcommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Dbcommand = New OdbcCommand(Sql, DBdata)
            Else
                Dbcommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dbcommand.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
            Dim Da As New OdbcDataAdapter(Dbcommand)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            Dim RigheDati As IEnumerator = Dt.Rows.GetEnumerator
            ' If several rows matched, each overwrites the previous one and the last row read is
            ' returned.
            While RigheDati.MoveNext
                Pagamento = RiempiStrutturaPagamento(RigheDati)
            End While
            Return Pagamento
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the payments of one installment on a fresh connection. OrderBy is passed through
    ''' unchanged, and an empty value leaves the order to the database.
    ''' </summary>
    Public Function RecuperaPagamentiDaChiaveScadenza(ByVal ChiaveScadenza As Integer, Optional ByVal OrderBy As String = "") As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim Pagamenti As ArrayList = RecuperaPagamentiDaChiaveScadenza(DBdata, Nothing, ChiaveScadenza, OrderBy)
            DBdata.Close()
            Return Pagamenti
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaPagamentiDaChiaveScadenza(ByRef DBdata As OdbcConnection, ByVal ChiaveScadenza As Integer, Optional ByVal OrderBy As String = "") As ArrayList
        Try
            Return RecuperaPagamentiDaChiaveScadenza(DBdata, Nothing, ChiaveScadenza, OrderBy)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Collects every dt_scad_pag row of an installment into an ArrayList of Pagamento. An empty
    ''' list means none were found; Nothing means an error.
    ''' </summary>
    Public Function RecuperaPagamentiDaChiaveScadenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScadenza As Integer, Optional ByVal OrderBy As String = "") As ArrayList
        Try
            Dim Pagamenti As ArrayList = New ArrayList
            Dim Sql As String = "SELECT * FROM dt_scad_pag WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVESCADENZA=" & ChiaveScadenza
            ' OrderBy is appended as raw SQL text, e.g. "DATAPAGAMENTO DESC". It must be a valid
            ' ORDER BY clause for the table, or the query fails and the method returns Nothing.
            If Trim(OrderBy) <> String.Empty Then Sql &= " ORDER BY " & OrderBy
            Dim Dbcommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Dbcommand = New OdbcCommand(Sql, DBdata)
            Else
                Dbcommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dbcommand.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
            Dim Da As New OdbcDataAdapter(Dbcommand)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            Dim RigheDati As IEnumerator = Dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                Pagamenti.Add(RiempiStrutturaPagamento(RigheDati))
            End While
            Return Pagamenti
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the latest payment or adjustment date of an installment: 0 when there are none, -1
    ''' on error.
    ''' </summary>
    Public Function RecuperaDataUltimoPagDaChiaveScadenza(ByVal ChiaveScadenza As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim Pagamenti As Integer = RecuperaDataUltimoPagDaChiaveScadenza(DBdata, Nothing, ChiaveScadenza)
            DBdata.Close()
            Return Pagamenti
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaDataUltimoPagDaChiaveScadenza(ByRef DBdata As OdbcConnection, ByVal ChiaveScadenza As Integer) As Integer
        Try
            Return RecuperaDataUltimoPagDaChiaveScadenza(DBdata, Nothing, ChiaveScadenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Takes the larger of the highest DATAPAGAMENTO in dt_scad_pag and the highest DATAREG in
    ''' dt_scad_abb for the installment. Example: payments max 150 and dt_scad_abb max 170 give 170;
    ''' no rows in either table gives 0.
    ''' </summary>
    Public Function RecuperaDataUltimoPagDaChiaveScadenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveScadenza As Integer) As Integer
        Try
            Dim DataMaxPag As Integer = 0
            Dim Sql As String = "SELECT COALESCE(MAX(DATAPAGAMENTO),0) FROM dt_scad_pag WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVESCADENZA=" & ChiaveScadenza
            ' Unlike the sibling methods, the transaction is handed to the command as is, even
            ' when it is Nothing.
            Dim Dbcommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            Dbcommand.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
            ' COALESCE yields 0 when no rows match. Appending "" also turns a null scalar into an
            ' empty string, which leaves DataMaxPag unchanged.
            Dim result As String = Dbcommand.ExecuteScalar() & ""
            If result <> "" Then DataMaxPag = Integer.Parse(result)
            Sql = "SELECT COALESCE(MAX(DATAREG),0) FROM dt_scad_abb WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVESCAD=" & ChiaveScadenza
            Dbcommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            Dbcommand.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
            result = Dbcommand.ExecuteScalar() & ""
            If result <> "" Then
                ' The adjustment date replaces the payment date only when it is strictly later.
                If DataMaxPag < Integer.Parse(result) Then
                    DataMaxPag = Integer.Parse(result)
                End If
            End If
            Return DataMaxPag
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns the payment rows of one payment header on a fresh connection, without a transaction.
    ''' </summary>
    Public Function RecuperaListaPagamentiDaChiaveTestata(ByVal ChiaveTestataPagamento As Integer) As Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim Pagamenti As Collections.ArrayList = RecuperaListaPagamentiDaChiaveTestata(DBdata, Nothing, ChiaveTestataPagamento)
            DBdata.Close()
            Return Pagamenti
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaListaPagamentiDaChiaveTestata(ByRef DBdata As OdbcConnection, ByVal ChiaveTestataPagamento As Integer) As Collections.ArrayList
        Try
            Return RecuperaListaPagamentiDaChiaveTestata(DBdata, Nothing, ChiaveTestataPagamento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects the rows whose CHIAVEPAGAMENTO equals the header key, the same link EliminaEffetto
    ''' follows through ChiaveTestataPagamento. An empty list means no rows; Nothing means an error.
    ''' </summary>
    Public Function RecuperaListaPagamentiDaChiaveTestata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTestataPagamento As Integer) As Collections.ArrayList
        Try
            Dim Pagamenti As Collections.ArrayList = New Collections.ArrayList
            Dim Sql As String = "SELECT * FROM dt_scad_pag WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEPAGAMENTO=" & ChiaveTestataPagamento
            Dim Dbcommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Dbcommand = New OdbcCommand(Sql, DBdata)
            Else
                Dbcommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dbcommand.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
            Dim Da As New OdbcDataAdapter(Dbcommand)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            Dim RigheDati As IEnumerator = Dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                Pagamenti.Add(RiempiStrutturaPagamento(RigheDati))
            End While
            Return Pagamenti
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the payments posted by one accounting registration on a fresh connection, without a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaPagamentiDaKregCont(ByVal KRegCont As Integer) As Collections.ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            Dim Pagamenti As Collections.ArrayList = RecuperaPagamentiDaKregCont(DBdata, Nothing, KRegCont)
            DBdata.Close()
            Return Pagamenti
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaPagamentiDaKregCont(ByRef DBdata As OdbcConnection, ByVal KRegCont As Integer) As Collections.ArrayList
        Try
            Return RecuperaPagamentiDaKregCont(DBdata, Nothing, KRegCont)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds payment rows through their headers: the subquery picks the dt_scad_pagh keys carrying
    ''' this KREGCONT, and the outer query returns the dt_scad_pag rows whose CHIAVEPAGAMENTO is
    ''' among them. Both levels apply the same company filter.
    ''' </summary>
    Public Function RecuperaPagamentiDaKregCont(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer) As Collections.ArrayList
        Try
            Dim Pagamenti As Collections.ArrayList = New Collections.ArrayList
            Dim Sql As String = "SELECT * FROM dt_scad_pag WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEPAGAMENTO IN"
            Sql &= " (SELECT CHIAVE FROM dt_scad_pagh WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KREGCONT=" & KRegCont & ")"
            Dim Dbcommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Dbcommand = New OdbcCommand(Sql, DBdata)
            Else
                Dbcommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Two ? placeholders, one in the outer query and one in the subquery. They are bound
            ' by position, so the different names DITTA and DITTAH do not matter, only their
            ' order.
            Dbcommand.Parameters.AddWithValue("DITTA", Me.Login.Azienda & "")
            Dbcommand.Parameters.AddWithValue("DITTAH", Me.Login.Azienda & "")
            Dim Da As New OdbcDataAdapter(Dbcommand)
            Dim Dt As New DataTable
            Da.Fill(Dt)
            Dim RigheDati As IEnumerator = Dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                Pagamenti.Add(RiempiStrutturaPagamento(RigheDati))
            End While
            Return Pagamenti
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
