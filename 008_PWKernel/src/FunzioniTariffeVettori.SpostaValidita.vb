' Checks and applies moves of the validity window (VALIDITADA to VALIDITAA) on carrier tariff
' rows, optionally changing each row's price. The check functions return an empty string on
' success and a message key otherwise; the move functions return True or False. Overloads without
' connections open Login.DBString and Login.DBAziendaString themselves. Overloads without a
' transaction begin one on the company data connection and commit it only when the
' transaction-taking overload succeeds, otherwise they roll it back. When ChiaveTask is positive,
' each processed row is reported through aggJobMonitorState on the system connection, using the
' ByRef Count that callers share across calls.
Imports System.Data.Odbc

Partial Public Class FunzioniTariffeVettori

    ''' <summary>
    ''' Opens its own pair of connections and delegates to the transaction-taking check with no
    ''' transaction, so the row query runs outside any transaction. Returns what that check returns,
    ''' or "er_ControllaSpostaValidita" if opening a connection throws.
    ''' </summary>
    Public Function ControllaSpostaValidita(ByVal Chiave As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Dim dbDati As New OdbcConnection
        Dim dbDati2 As New OdbcConnection
        Try
            ' The first connection, from Login.DBString, only carries job-monitor progress
            ' updates. The second, from Login.DBAziendaString, is queried for the tariff rows.
            dbDati.ConnectionString = Login.DBString
            dbDati.Open()
            dbDati2.ConnectionString = Login.DBAziendaString
            dbDati2.Open()

            Dim ris As String
            ' Passing Nothing as the transaction makes the inner check build its command on the
            ' connection alone.
            ris = ControllaSpostaValidita(dbDati, dbDati2, Nothing, _
                                     Chiave, Validita, NuovaValiditaDa, NuovaValiditaA, _
                                     TipoDest, CodDest, TipoContr, _
                                     ChiaveTask, Count)

            ' Closing on the success path is repeated in Finally, which also closes the
            ' connections after an exception; the State test there avoids closing twice.
            dbDati2.Close()
            dbDati.Close()
            Return ris
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' Message keys starting with "er_" mark exceptions, while "at_" keys mark a rejected
            ' move.
            Return "er_ControllaSpostaValidita"
        Finally
            If dbDati2.State <> ConnectionState.Closed Then
                dbDati2.Close()
            End If
            If dbDati.State <> ConnectionState.Closed Then
                dbDati.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Meant for callers that already hold open connections but no transaction on DBData. The
    ''' connections are left open for the caller, and Count is passed through so progress numbering
    ''' continues across calls.
    ''' </summary>
    Public Function ControllaSpostaValidita(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, _
                                            ByVal Chiave As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                            ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, _
                                            ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Try
            ' Nothing as the transaction selects the plain command constructor inside the check.
            Return ControllaSpostaValidita(DBSys, DBData, Nothing, _
                                     Chiave, Validita, NuovaValiditaDa, NuovaValiditaA, _
                                     TipoDest, CodDest, TipoContr, _
                                     ChiaveTask, Count)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return "er_ControllaSpostaValidita"
        End Try
    End Function
    ''' <summary>
    ''' controllo se la modifica della validita può essere fatta
    ''' </summary>
    Public Function ControllaSpostaValidita(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                            ByVal ChiaveTariffa As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                            ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, _
                                            ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        ' Used only for job-monitor progress updates.
        Dim BLL As FunzioniPegasoWeb
        Try
            ' Cheap rejection before any database work. NuovaValiditaDa 0 passes whenever
            ' NuovaValiditaA is not negative, and that value is what asks to keep each row's
            ' start.
            If NuovaValiditaDa > NuovaValiditaA Then
                Return "at_validitaspostavaliditainversa"
            End If

            BLL = New FunzioniPegasoWeb(Login)
            ' The single ? placeholder is bound to the company code below. Rows with a null or
            ' empty DITTA match every company. Only rows of this tariff whose window contains
            ' Validita are selected: with Validita 150, a row from 100 to 200 matches, but a row
            ' from 160 to 200 does not.
            Dim SQLQuery As String = "SELECT * FROM vl_tarifvett_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & _
                                     "CHIAVETARIFFA=" & ChiaveTariffa
            SQLQuery = SQLQuery & " AND VALIDITADA<=" & Validita
            SQLQuery = SQLQuery & " AND VALIDITAA>=" & Validita
            ' A Nessuno destination type, an empty or blank CodDest and a Nessuno control type
            ' each leave that column unfiltered, so the move covers every row of the tariff valid
            ' at Validita.
            If TipoDest <> TipoDestinazione.Nessuno Then
                SQLQuery = SQLQuery & " AND TIPODESTINAZIONE=" & CInt(TipoDest)
            End If
            ' CodDest is trimmed and passed through Utility.ValidateString before it is written
            ' into the quoted literal.
            If (CodDest Is Nothing OrElse CodDest.Trim = "") = False Then
                SQLQuery = SQLQuery & " AND CODDESTINAZIONE='" & Utility.ValidateString(If(CodDest Is Nothing, "", CodDest).Trim, 4) & "'"
            End If
            If TipoContr <> TipoControllo.Nessuno Then
                SQLQuery = SQLQuery & " AND TIPOCONTROLLO=" & CInt(TipoContr)
            End If


            Dim Dbcommand As OdbcCommand = Nothing
            ' The command must be enlisted in the transaction when one is open on the connection;
            ' with Nothing the plain constructor is used.
            If DBDataTran Is Nothing Then
                Dbcommand = New OdbcCommand(SQLQuery, DBdata)
            Else
                Dbcommand = New OdbcCommand(SQLQuery, DBdata, DBDataTran)
            End If
            ' ODBC binds parameters by position, so this single value fills the single ? in the
            ' WHERE clause. Appending "" turns a Nothing company code into an empty string.
            Dbcommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DbAdapter As New OdbcDataAdapter(Dbcommand)
            Dim DbTable As New DataTable
            ' With no matching rows the loop does nothing and the check returns "", so a move that
            ' touches nothing is accepted.
            DbAdapter.Fill(DbTable)

            For Each Riga As DataRow In DbTable.Rows
                'controllo che le date siano coerenti
                If NuovaValiditaDa <= 0 AndAlso Riga("VALIDITADA") > NuovaValiditaA Then
                    Return "at_validitaspostavaliditainversa"
                End If

                ' Progress is reported only for a positive task key. With 3 rows and Count
                ' starting at 0, the messages are "1-6", "2-6" and "3-6", because the total sent
                ' is twice the row count.
                If ChiaveTask > 0 Then
                    Count = Count + 1
                    ' A failed progress update is turned into an exception, which the Catch below
                    ' maps to "er_ControllaSpostaValidita".
                    If BLL.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, _
                                              Count & "-" & DbTable.Rows.Count * 2, "") = False Then
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If
                'controllo i periodi di validita
                If ControllaUnivocoRigaTariffa(ChiaveTariffa, TipoDest, CodDest, NuovaValiditaDa, NuovaValiditaA, _
                                               TipoContr, CInt(Riga("CHIAVE")), False) <> "" Then
                    ' Reached when ControllaUnivocoRigaTariffa returns any non-empty text for the
                    ' new window on this tariff, destination and control type, given the current
                    ' row's CHIAVE. The first conflicting row ends the check.
                    Return "at_validitaspostavalidita"
                End If
            Next

            ' Every selected row passed both the date test and the uniqueness test.
            Return ""
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' Any exception, including a failed progress update, is logged for Login.Utente and
            ' reported with the same key.
            Return "er_ControllaSpostaValidita"
        End Try
    End Function
    ''' <summary>
    ''' sposta la validita (senza aver dichiarato una transazione)
    ''' </summary>
    ''' <param name="Chiave">chiave della tariffa da modificare</param>
    ''' <param name="Validita">vecchia data di validita (compresa) entro la quale è compresa la tariffa</param>
    ''' <param name="NuovaValiditaDa">Nuova data di validita</param>
    ''' <param name="VariazionePrezzo">prezzo di scontro</param>
    ''' <param name="TipoVariazione">tipo variazione prezzo (valore o percentuale)</param>
    ''' <param name="Arrotondamento">Arrotondamento prezzo</param>
    ''' <param name="PosizioneDecimaleArrotondamento">numero di decimali in cui arrotondare il prezzo</param>
    ''' <param name="ChiaveTask">progressivo del monitor in db</param>
    ''' <param name="Count">progressivo di riga elaborata</param>
    Public Function SpostaValidita(ByVal Chiave As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                              ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, _
                              ByVal PosizioneDecimaleArrotondamento As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, _
                              ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        ' Owns both connections for the duration of the call and closes them in Finally.
        Dim dbServizi As New OdbcConnection
        Dim dbDati As New OdbcConnection
        Dim DBTransaction As OdbcTransaction = Nothing

        Try
            dbServizi.ConnectionString = Login.DBString
            dbServizi.Open()
            dbDati.ConnectionString = Login.DBAziendaString
            dbDati.Open()

            ' The transaction covers only the company data connection, so all row updates made by
            ' the inner call are committed or rolled back together.
            DBTransaction = dbDati.BeginTransaction()
            ' A False result becomes an exception so that the single Catch path logs it and rolls
            ' back.
            If SpostaValidita(dbServizi, dbDati, DBTransaction, _
                               Chiave, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, _
                               Arrotondamento, PosizioneDecimaleArrotondamento, TipoDest, CodDest, TipoContr, ChiaveTask, Count) = False Then
                Throw New Exception("er_SpostaValidita_" & Chiave)
            End If
            ' Commit is reached only when every selected row was updated by exactly one statement.
            DBTransaction.Commit()
            dbServizi.Close()
            dbDati.Close()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' DBTransaction is still Nothing when opening a connection or BeginTransaction threw,
            ' and then there is nothing to roll back.
            If DBTransaction Is Nothing = False Then
                DBTransaction.Rollback()
            End If
            Return False
        Finally
            ' Runs after both Return paths. The State test skips connections that were already
            ' closed or never opened.
            If dbServizi.State <> ConnectionState.Closed Then
                dbServizi.Close()
            End If
            If dbDati.State <> ConnectionState.Closed Then
                dbDati.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' sposta la validita (usando una transazione già inizializzata su DBData)
    ''' </summary>
    ''' <param name="Chiave">chiave della tariffa da modificare</param>
    ''' <param name="Validita">vecchia data di validita (compresa) entro la quale è compresa la tariffa</param>
    ''' <param name="NuovaValiditaDa">Nuova data di validita</param>
    ''' <param name="VariazionePrezzo">prezzo di scontro</param>
    ''' <param name="TipoVariazione">tipo variazione prezzo (valore o percentuale)</param>
    ''' <param name="Arrotondamento">Arrotondamento prezzo</param>
    ''' <param name="PosizioneDecimaleArrotondamento">numero di decimali in cui arrotondare il prezzo</param>
    ''' <param name="ChiaveTask">progressivo del monitor in db</param>
    ''' <param name="Count">progressivo di riga elaborata</param>
    Public Function SpostaValidita(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal Validita As Integer, _
                              ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                              ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, _
                              ByVal PosizioneDecimaleArrotondamento As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, _
                              ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        ' The caller owns both connections and keeps them open. This overload begins its own
        ' transaction on DBdata, so a transaction the caller already has open there makes
        ' BeginTransaction throw, and the method returns False.
        Dim DBTransaction As OdbcTransaction = Nothing

        Try
            ' Begins the transaction here and commits or rolls it back before returning, so the
            ' caller never sees it.
            DBTransaction = DBdata.BeginTransaction()
            If SpostaValidita(DBSys, DBdata, DBTransaction, _
                               Chiave, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, _
                               Arrotondamento, PosizioneDecimaleArrotondamento, TipoDest, CodDest, TipoContr, ChiaveTask, Count) = False Then
                ' The exception carries the tariff key so the log shows which tariff failed.
                Throw New Exception("er_SpostaValidita_" & Chiave)
            End If
            DBTransaction.Commit()
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' After a failure all updates made through this transaction are undone, while the
            ' connections stay open for the caller.
            If DBTransaction Is Nothing = False Then
                DBTransaction.Rollback()
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' sposta la validità su una riga (usando una transazione già inizializzata su DBData)
    ''' </summary>
    ''' <param name="DBdataTran">transazione da utilizzare su DBdata</param>
    ''' <param name="Chiave">chiave della tariffa da modificare</param>
    ''' <param name="Validita">vecchia data di validita (compresa) entro la quale è compresa la tariffa</param>
    ''' <param name="NuovaValiditaDa">Nuova data di validita</param>
    ''' <param name="VariazionePrezzo">prezzo di scontro</param>
    ''' <param name="TipoVariazione">tipo variazione prezzo (valore o percentuale)</param>
    ''' <param name="Arrotondamento">Arrotondamento prezzo</param>
    ''' <param name="PosizioneDecimaleArrotondamento">numero di decimali in cui arrotondare il prezzo</param>
    ''' <param name="ChiaveTask">progressivo del monitor in db</param>
    ''' <param name="Count">progressivo di riga elaborata</param>
    Public Function SpostaValidita(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                               ByVal Chiave As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                              ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, _
                              ByVal PosizioneDecimaleArrotondamento As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, _
                              ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        ' Used only for job-monitor progress updates on DBSys.
        Dim BLL As FunzioniPegasoWeb
        Try
            BLL = New FunzioniPegasoWeb(Login)
            ' Reassigned from each row's VALORE before any variation is applied.
            Dim ValoreCalcolato As Decimal = 0

            ' Selects the same rows that ControllaSpostaValidita checks for the same arguments,
            ' using the same filters. The window itself is not validated here.
            Dim SQLQuery As String = "SELECT * FROM vl_tarifvett_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND " & _
                                     "CHIAVETARIFFA=" & Chiave
            SQLQuery = SQLQuery & " AND VALIDITADA<=" & Validita
            SQLQuery = SQLQuery & " AND VALIDITAA>=" & Validita
            If TipoDest <> TipoDestinazione.Nessuno Then
                SQLQuery = SQLQuery & " AND TIPODESTINAZIONE=" & CInt(TipoDest)
            End If
            If (CodDest Is Nothing OrElse CodDest.Trim = "") = False Then
                SQLQuery = SQLQuery & " AND CODDESTINAZIONE='" & Utility.ValidateString(If(CodDest Is Nothing, "", CodDest).Trim, 4) & "'"
            End If
            If TipoContr <> TipoControllo.Nessuno Then
                SQLQuery = SQLQuery & " AND TIPOCONTROLLO=" & CInt(TipoContr)
            End If

            ' DBdataTran must be the active transaction on DBdata, because the ODBC provider
            ' rejects commands that are not enlisted in the connection's open transaction.
            Dim Dbcommand As New OdbcCommand(SQLQuery, DBdata, DBdataTran)
            ' Appending "" turns a Nothing company code into an empty string for the single ?
            ' placeholder.
            Dbcommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DbAdapter As New OdbcDataAdapter(Dbcommand)
            Dim DbTable As New DataTable
            DbAdapter.Fill(DbTable)

            ' The rows are first read into a DataTable, so the updates issued inside the loop do
            ' not interfere with an open reader on the same connection.
            For Each Riga As DataRow In DbTable.Rows
                If ChiaveTask > 0 Then
                    Count = Count + 1
                    ' Shares Count with the caller. With 4 rows and Count coming in as 4 from an
                    ' earlier check pass, the messages are "5-8" through "8-8".
                    If BLL.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, _
                                              Count & "-" & DbTable.Rows.Count * 2, "") = False Then
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If

                ' Starting from the stored price means that a TipoVariazione or Arrotondamento
                ' value matching no branch below leaves VALORE unchanged, while the dates are
                ' still moved.
                ValoreCalcolato = Riga("VALORE")
                'calcolo la variazione
                If TipoVariazione = PWKernel.FunzioniListini.TipoVariazionePrezzo.Percentuale Then
                    If Arrotondamento = PWKernel.FunzioniTariffeVettori.Arrotondamento.Classico Then
                        ' Classico rounds a midpoint to the even digit and PerDifetto rounds it
                        ' toward zero. With 2 decimals, 10.135 becomes 10.14 under Classico and
                        ' 10.13 under PerDifetto. In percent mode, VALORE 80 with VariazionePrezzo
                        ' 12.5 gives 80 + 80 / 100 * 12.5 = 90, and a negative percentage lowers
                        ' the price. A decimal count outside the range Math.Round accepts throws,
                        ' and the call then ends with False.
                        ValoreCalcolato = Math.Round(Riga("VALORE") + (Riga("VALORE") / 100 * VariazionePrezzo), PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                    ElseIf Arrotondamento = PWKernel.FunzioniTariffeVettori.Arrotondamento.PerDifetto Then
                        ' Same percentage formula as the Classico branch, but rounded with
                        ' FunzioniListini.ArrotondaMetaVersoZero.
                        ValoreCalcolato = FunzioniListini.ArrotondaMetaVersoZero(Riga("VALORE") + (Riga("VALORE") / 100 * VariazionePrezzo), PosizioneDecimaleArrotondamento)
                    End If
                ElseIf TipoVariazione = PWKernel.FunzioniListini.TipoVariazionePrezzo.Valore Then
                    If Arrotondamento = PWKernel.FunzioniTariffeVettori.Arrotondamento.Classico Then
                        ' Value mode adds the amount directly: VALORE 80 with VariazionePrezzo 5
                        ' gives 85, and -5 gives 75, before rounding to
                        ' PosizioneDecimaleArrotondamento decimals.
                        ValoreCalcolato = Math.Round(Riga("VALORE") + VariazionePrezzo, PosizioneDecimaleArrotondamento, MidpointRounding.ToEven)
                    ElseIf Arrotondamento = PWKernel.FunzioniTariffeVettori.Arrotondamento.PerDifetto Then
                        ValoreCalcolato = FunzioniListini.ArrotondaMetaVersoZero(Riga("VALORE") + VariazionePrezzo, PosizioneDecimaleArrotondamento)
                    End If
                End If

                '
                ' modifico la riga
                '
                SQLQuery = "UPDATE dt_tarifvett_rows"
                ' The update targets dt_tarifvett_rows, while the rows were read from
                ' vl_tarifvett_rows, so each row is matched back by its CHIAVE.
                SQLQuery &= " SET PWDATA = CURRENT_TIMESTAMP, "
                SQLQuery &= " PWUTENTE = ?,"
                ' A NuovaValiditaDa of 0 or less keeps the row's current start and changes only
                ' the end. A positive value replaces the start as well.
                If NuovaValiditaDa > 0 Then
                    SQLQuery &= "VALIDITADA=" & NuovaValiditaDa & ","
                End If
                ' The end is always overwritten, so NuovaValiditaA must always be supplied.
                SQLQuery &= " VALIDITAA=" & NuovaValiditaA & ","
                ' The price is written as a literal, not as a parameter. Any comma from the
                ' current culture is replaced by a dot, so a value shown as "90,5" is written as
                ' 90.5.
                SQLQuery &= " VALORE=" & Decimal.Parse(ValoreCalcolato).ToString.Replace(",", ".")
                SQLQuery &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)"
                ' The three ? placeholders are bound by position. PWUTENTE, DITTA and CHIAVE must
                ' therefore be added in that same order.
                SQLQuery &= " AND CHIAVE=?"
                Dbcommand = New OdbcCommand(SQLQuery, DBdata, DBdataTran)
                ' Appending "" turns a Nothing user or company into an empty string.
                Dbcommand.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
                Dbcommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                Dbcommand.Parameters.AddWithValue("CHIAVE", Riga("CHIAVE"))
                ' Exactly one row must change. Zero rows, for example after a company mismatch, or
                ' more than one row makes the whole call return False, and the caller's rollback
                ' then undoes the earlier rows too.
                If Dbcommand.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_spostavalidita")
                End If
            Next

            ' Also returned when no row matched, in which case nothing was updated.
            Return True
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return False
        End Try
    End Function
    ''' <param name="descrizione">descrizione tariffa</param>
    ''' <param name="valuta">valuta tariffa</param>
    ''' <param name="magazzino">magazzino tariffa</param>
    ''' <param name="codicefornitore">codice del fornitore per le tariffe colelgate a fornitori</param>
    ''' <param name="codiceprodotto">codice del prodotto</param>
    ''' <param name="tiporiga">tipo della riga (prodotto/categoria - tariffa/commissione)</param>
    Public Function ControllaSpostaValiditaMassa(ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, ByVal codicefornitore As String, ByVal codiceprodotto As String, ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                             ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                             ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, _
                                             ByVal ChiaveTask As Integer, ByRef Count As Integer) As String


        ' The bulk check opens its own connections and a transaction on the company data
        ' connection, which the inner check uses for its reads.
        Dim dbServizi As New OdbcConnection
        Dim dbDati As New OdbcConnection
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            dbServizi.ConnectionString = Login.DBString
            dbServizi.Open()
            dbDati.ConnectionString = Login.DBAziendaString
            dbDati.Open()
            ' The inner bulk check only reads. The transaction is committed whatever text it
            ' returns.
            DBTransaction = dbDati.BeginTransaction()

            ' The inner overload catches its own exceptions and returns their message, so this
            ' line does not throw on a failed check.
            Dim risultato As String = ControllaSpostaValiditaMassa(dbServizi, dbDati, DBTransaction, descrizione, valuta, magazzino, codicefornitore, codiceprodotto, tiporiga, Validita, NuovaValiditaDa, NuovaValiditaA, TipoDest, CodDest, TipoContr, ChiaveTask, Count)
            ' Committing after a failed check is harmless here because only SELECT statements ran.
            DBTransaction.Commit()

            dbDati.Close()
            dbServizi.Close()

            Return risultato

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBTransaction Is Nothing = False Then
                DBTransaction.Rollback()
            End If
            ' Returned only when opening the connections, beginning, committing or rolling back
            ' the transaction throws.
            Return "er_ControllaDuplicaValidita"
        Finally
            If dbDati.State <> ConnectionState.Closed Then
                dbDati.Close()
            End If
            If dbServizi.State <> ConnectionState.Closed Then
                dbServizi.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks, one by one, every active tariff head matching the filters, stopping at the first
    ''' failure. Returns "" when all pass, otherwise the failing tariff's message key or the text of
    ''' any other exception.
    ''' </summary>
    Public Function ControllaSpostaValiditaMassa(ByRef DBSys As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, ByVal codicefornitore As String, ByVal codiceprodotto As String, ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                             ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                             ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, _
                                             ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Dim BLL As FunzioniPegasoWeb

        Try
            ' Rejected once for the whole batch, before any query runs.
            If NuovaValiditaDa > NuovaValiditaA Then
                Return "at_validitaspostavaliditainversa"
            End If

            BLL = New FunzioniPegasoWeb(Login)


            ' Only the key of each tariff head is needed, because the row-level checks are
            ' delegated to the single-tariff check.
            Dim SQLQuery As String = "SELECT CHIAVE FROM vl_tarifvett_head"
            ' Only heads with a null or empty STATO are selected. DITTA follows the same rule as
            ' the row queries: a blank company matches every company.
            SQLQuery = SQLQuery & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            ' Each non-blank filter value is passed through Utility.ValidateString and compared
            ' for exact equality. Blank or Nothing values add no condition.
            If (descrizione Is Nothing OrElse descrizione.Trim = "") = False Then
                SQLQuery = SQLQuery & " AND DESCRIZIONE = '" & Utility.ValidateString(descrizione, 4) & "'"
            End If
            If (valuta Is Nothing OrElse valuta.Trim = "") = False Then
                SQLQuery = SQLQuery & " AND VALUTA = '" & Utility.ValidateString(valuta, 4) & "'"
            End If
            If (magazzino Is Nothing OrElse magazzino.Trim = "") = False Then
                SQLQuery = SQLQuery & " AND MAGAZZINO  ='" & Utility.ValidateString(magazzino, 4) & "'"
            End If
            If (codicefornitore Is Nothing OrElse codicefornitore.Trim = "") = False Then
                SQLQuery = SQLQuery & " AND CODICEFORNITORE ='" & Utility.ValidateString(codicefornitore, 4) & "'"
            End If
            If (codiceprodotto Is Nothing OrElse codiceprodotto.Trim = "") = False Then
                SQLQuery = SQLQuery & " AND CODICEPRODOTTO = '" & Utility.ValidateString(codiceprodotto, 4) & "'"
            End If
            ' Only the values 1 and 2 filter on TIPORIGA. Any other value leaves the row type
            ' unfiltered.
            If tiporiga = 1 OrElse tiporiga = 2 Then
                SQLQuery = SQLQuery & " AND TIPORIGA =" & CInt(tiporiga)
            End If

            ' The check works both inside and outside a transaction, depending on whether
            ' DBDataTran is Nothing.
            Dim Dbcommand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                Dbcommand = New OdbcCommand(SQLQuery, DBdata)
            Else
                Dbcommand = New OdbcCommand(SQLQuery, DBdata, DBDataTran)
            End If
            ' Binds the company code to the single ? placeholder.
            Dbcommand.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DbAdapter As New OdbcDataAdapter(Dbcommand)
            Dim DbTable As New DataTable
            DbAdapter.Fill(DbTable)


            Dim texRes As String = ""
            'tiro fuori la lista delle tariffe asosciate alle righe
            Dim i As Integer = 0
            ' One step per tariff head, not per row. With 5 heads the total in the progress
            ' messages is 10.
            For Each row As DataRow In DbTable.Rows

                'progressivi in database
                If ChiaveTask > 0 Then
                    Count = Count + 1
                    ' A failed progress update throws. Its message, "er_aggJobMonitorState_"
                    ' followed by the task key, becomes the return value.
                    If BLL.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, _
                                              Count & "-" & DbTable.Rows.Count * 2, "") = False Then
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If

                ' CHIAVE is read as text and parsed, so a null or non-numeric key skips that head
                ' silently instead of failing.
                If Int32.TryParse(row("CHIAVE") & "", i) Then
                    ' ChiaveTask 0 turns off per-row progress in the single check, so only the
                    ' head-level counter above advances. The literal 0 passed for the ByRef Count
                    ' leaves this method's Count untouched.
                    texRes = ControllaSpostaValidita(DBSys, DBdata, DBDataTran, i, Validita, NuovaValiditaDa, NuovaValiditaA, TipoDest, CodDest, TipoContr, 0, 0)
                    If texRes <> "" Then
                        ' Throwing routes the first failing tariff's message key through the
                        ' Catch, which logs it and returns it as the result.
                        Throw New Exception(texRes)
                    End If
                End If
            Next

            ' Every head either passed its check or was skipped because its key was not numeric.
            Return ""
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' Returns the exception text itself, so callers receive either an "at_" or "er_" key
            ' from a failed check or the message of any other exception.
            Return Err.Message
        End Try
    End Function

    ''' <summary>
    ''' modifica la validità delle tariffe che hanno:
    ''' il formato delle descrizione, valuta, magazzino, codicefornitore, codiceprodotto
    ''' e il tipo della riga selezionato
    ''' e le righe sono valide alla data Validita
    ''' e dipendentemente dal tipo di destinazione e dal tipo di controllo scelti
    ''' la validità ricade tra la nuovaValiditaDa e la vecchia ValiditaDa 
    ''' </summary>
    ''' <param name="descrizione">descrizione tariffa</param>
    ''' <param name="valuta">valuta tariffa</param>
    ''' <param name="magazzino">magazzino tariffa</param>
    ''' <param name="codicefornitore">codice del fornitore per le tariffe colelgate a fornitori</param>
    ''' <param name="codiceprodotto">codice del prodotto</param>
    ''' <param name="tiporiga">tipo della riga (prodotto/categoria - tariffa/commissione)</param>
    ''' <param name="Validita">vecchia data di validita (compresa) entro la quale è compresa la tariffa</param>
    ''' <param name="NuovaValiditaDa">Nuova data di validita</param>
    ''' <param name="VariazionePrezzo">prezzo di scontro</param>
    ''' <param name="TipoVariazione">tipo variazione prezzo (valore o percentuale)</param>
    ''' <param name="Arrotondamento">Arrotondamento prezzo</param>
    ''' <param name="PosizioneDecimaleArrotondamento">numero di decimali in cui arrotondare il prezzo</param>
    ''' <param name="ChiaveTask">progressivo del monitor in db</param>
    ''' <param name="Count">progressivo di riga elaborata</param>
    Public Function SpostaValiditaMassa(ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, ByVal codicefornitore As String, ByVal codiceprodotto As String, ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                     ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                     ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, _
                                     ByVal PosizioneDecimaleArrotondamento As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, _
                                     ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        ' Owns both connections. The bulk move runs inside one transaction on the company data
        ' connection, so every tariff's rows are changed together or not at all.
        Dim dbServizi As New OdbcConnection
        Dim dbDati As New OdbcConnection
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            dbServizi.ConnectionString = Login.DBString
            dbServizi.Open()
            dbDati.ConnectionString = Login.DBAziendaString
            dbDati.Open()
            ' The transaction is handed to the transaction-taking bulk overload, which receives it
            ' as DBDataTran.
            DBTransaction = dbDati.BeginTransaction()

            ' A False result becomes an exception, so that logging and rollback share one path.
            If SpostaValiditaMassa(dbServizi, dbDati, DBTransaction, descrizione, valuta, magazzino, codicefornitore, codiceprodotto, tiporiga, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, TipoDest, CodDest, TipoContr, ChiaveTask, Count) = False Then
                Throw New Exception("er_SpostaValiditaMassa")
            End If
            ' Committed only when the inner bulk move reported success for the whole batch.
            DBTransaction.Commit()

            dbDati.Close()
            dbServizi.Close()

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBTransaction Is Nothing = False Then
                ' Skipped when the failure happened before BeginTransaction returned.
                DBTransaction.Rollback()
            End If
            Return False
        Finally
            If dbDati.State <> ConnectionState.Closed Then
                dbDati.Close()
            End If
            If dbServizi.State <> ConnectionState.Closed Then
                dbServizi.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold open connections but no transaction on DBData. The connections
    ''' stay open for the caller afterwards.
    ''' </summary>
    Public Function SpostaValiditaMassa(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, ByVal descrizione As String, ByVal valuta As String, ByVal magazzino As String, ByVal codicefornitore As String, ByVal codiceprodotto As String, ByVal tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                     ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
                                     ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, _
                                     ByVal PosizioneDecimaleArrotondamento As Integer, ByVal TipoDest As TipoDestinazione, ByVal CodDest As String, ByVal TipoContr As TipoControllo, _
                                     ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        ' Created and finished inside this call. An already open transaction on DBData makes
        ' BeginTransaction throw, and the method returns False.
        Dim DBTransaction As OdbcTransaction = Nothing
        Try
            ' All updates of the batch go through this one transaction.
            DBTransaction = DBData.BeginTransaction()
            ' Count is passed by reference, so progress numbering continues from the caller's
            ' value.
            If SpostaValiditaMassa(DBSys, DBData, DBTransaction, descrizione, valuta, magazzino, codicefornitore, codiceprodotto, tiporiga, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, TipoDest, CodDest, TipoContr, ChiaveTask, Count) = False Then
                Throw New Exception("er_SpostaValiditaMassa")
            End If
            ' Commit is reached only on success. Any exception, including one raised by a False
            ' result, rolls back every update of the batch.
            DBTransaction.Commit()

            Return True

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            If DBTransaction Is Nothing = False Then
                DBTransaction.Rollback()
            End If
            Return False
        End Try
    End Function

End Class
