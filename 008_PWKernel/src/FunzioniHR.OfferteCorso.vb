' Counts and clears rows of a course-scheduling work table, and reads, inserts, updates, deletes
' and confirms course offer rows in an_hr_corsi_off. Most operations come as overload sets: a
' parameterless or key-only version opens its own connection from Login.DBAziendaString and
' delegates to a version that takes the caller's connection and transaction. The self-opening
' count and delete versions also wrap the call in a transaction, committing on success and rolling
' back on failure. Failures are logged through Utility.LogRecord and reported as sentinel returns
' (-1, False, Nothing or an empty string) rather than thrown. Offers added during a session carry
' Login.SessionID in USERINUSE and CHIAVEANAGRAFICA 0 until ConfermaOfferteCorso assigns the real
' anagrafica key, so inserts must come before the confirm, under the same session id.
#Region "Imports"
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.IO
Imports System.Linq
#End Region

Partial Public Class FunzioniHR

    'Login dell'utente
    'Utility per scrivere i log

#Region " Corsi Schedulazione Temporanea "

    ''' <summary>
    ''' Opens its own connection and transaction, delegates to the overload below, and commits only
    ''' when that overload returns a non-negative count. The result is the count, or -1 after any
    ''' failure.
    ''' </summary>
    Public Function ContaCorsiSenzaSchedulazione() As Integer
        ' ---------------------------------------------------------------
        ' Conta le schedulazioni non ancora inserite tra i corsi schedulati
        ' ---------------------------------------------------------------
        Dim DBData As OdbcConnection = New OdbcConnection()
        ' Starts as Nothing so the Catch can tell whether BeginTransaction was reached before it
        ' tries to roll back.
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload already logs and returns -1 on failure. Throwing here sends
            ' control to the Catch, so the transaction is rolled back and a second log entry is
            ' written.
            Dim NumCorsi As Integer = ContaCorsiSenzaSchedulazione(DBData, DBDataTran)
            If (NumCorsi < 0) Then Throw New Exception("er_ContaCorsiSenzaSchedulazione")

            DBDataTran.Commit()
            DBData.Close()
            Return NumCorsi
        Catch ex As Exception
            ' Rollback comes before logging here. The deletion wrappers further down log first and
            ' then roll back, and the returned value is the same either way.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' A State of 0 is ConnectionState.Closed. This closes a connection that an exception
            ' left open; after the normal Close on the success path the state is already 0, so
            ' nothing is closed twice.
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection and attaches the command to the transaction only when one is
    ''' given. Counts course rows for the current company, or with no company, that have no row in
    ''' the schedule table and are not marked completed.
    ''' </summary>
    Public Function ContaCorsiSenzaSchedulazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As Integer
        ' ---------------------------------------------------------------
        ' Conta le schedulazioni non ancora inserite tra i corsi schedulati
        ' ---------------------------------------------------------------
        Try
            Dim Quer As String = "SELECT COUNT(CHIAVEANAGRAFICA) FROM dt_hr_dip_corsi"
            ' Rows whose DITTA is NULL or empty match for every company, so they are counted
            ' alongside the current company's own rows.
            Quer &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Quer &= " AND CHIAVE NOT IN (SELECT DISTINCT CHIAVECORSO FROM dt_hr_dip_corsi_sched)"
            ' The & operator turns the Integer 1 into the text "1", so the query compares
            ' COMPLETATO with the literal 1.
            Quer &= " AND COMPLETATO <> " & 1  '1 = TRUE PRESO DA PARAMETRO MYSQL

            Dim OcCmd As OdbcCommand = If(DBdataTran Is Nothing,
                                      New OdbcCommand(Quer, DBdata),
                                      New OdbcCommand(Quer, DBdata, DBdataTran))
            ' ExecuteScalar returns an Object that is converted implicitly to String. The TryParse
            ' below then checks it, so a result of 5 becomes "5" and then the Integer 5.
            Dim Results As String = OcCmd.ExecuteScalar()
            Dim NR As Integer
            ' A result that does not parse is thrown into the Catch, so -1 is the only failure
            ' signal and callers test for a value below 0.
            If Integer.TryParse(Results, NR) = False Then Throw New Exception("er_ContaCorsiSenzaSchedulazione")
            Return NR

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same open-delegate-commit pattern as ContaCorsiSenzaSchedulazione, but it counts rows in the
    ''' tm_hr_dip_corsi_sched work table.
    ''' </summary>
    Public Function ContaCorsiTemporanea() As Integer
        ' ---------------------------------------------------------------
        ' Conta le schedulazioni inserite nella TM dei corsi schedulati
        ' ---------------------------------------------------------------
        Dim DBData As OdbcConnection = New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim NumCorsi As Integer = ContaCorsiTemporanea(DBData, DBDataTran)
            ' Uses the same error text as the other count, so log entries from the two counts
            ' cannot be told apart by message.
            If (NumCorsi < 0) Then Throw New Exception("er_ContaCorsiSenzaSchedulazione")

            DBDataTran.Commit()
            DBData.Close()
            Return NumCorsi
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts every row of tm_hr_dip_corsi_sched that passes the company condition
    ''' Utility.SQL_DittaStato builds on the DITTA column. COUNT(*) counts rows whatever their
    ''' column values.
    ''' </summary>
    Public Function ContaCorsiTemporanea(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction) As Integer
        ' ---------------------------------------------------------------
        ' Conta le schedulazioni inserite nella TM dei corsi schedulati
        ' ---------------------------------------------------------------
        Try
            Dim Quer As String = "SELECT COUNT(*) FROM tm_hr_dip_corsi_sched"
            Quer &= " WHERE " & Utility.SQL_DittaStato(True, False, "DITTA", "")

            Dim OcCmd As OdbcCommand = If(DBdataTran Is Nothing,
                                      New OdbcCommand(Quer, DBdata),
                                      New OdbcCommand(Quer, DBdata, DBdataTran))
            Dim Results As String = OcCmd.ExecuteScalar()
            Dim NR As Integer
            ' COUNT always yields a number, so in practice this throw is reached only if the
            ' scalar cannot be turned into an Integer.
            If Integer.TryParse(Results, NR) = False Then Throw New Exception("er_ContaCorsiSenzaSchedulazione")
            Return NR

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes one anagrafica's rows from the work table inside a transaction of its own. It
    ''' returns True after a commit, or False after a rollback.
    ''' </summary>
    Public Function EliminaSchedulazioniTemporanea(ByVal ChiaveAnag As Integer) As Boolean
        ' ---------------------------------------------------------------
        ' Elimina le schedulazioni inserite in TM per una anagrafica
        ' ---------------------------------------------------------------
        Dim DBdata As OdbcConnection = New OdbcConnection()
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'Effettuo la modifica
            Dim Rv As Boolean = EliminaSchedulazioniTemporanea(DBdata, DBdataTran, ChiaveAnag)
            ' The key is added to the message so the log shows which anagrafica failed.
            If Rv = False Then Throw New Exception("er_EliminaSchedulazione_" & ChiaveAnag)
            'ok, tutto fatto
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds a single where-clause fragment and passes it to Utility.DeleteRecord as a
    ''' StringCollection. Any non-negative deleted count is success, so an anagrafica with no rows
    ''' in the table still returns True.
    ''' </summary>
    Public Function EliminaSchedulazioniTemporanea(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAnag As Integer) As Boolean
        ' ---------------------------------------------------------------
        ' Elimina le schedulazioni inserite in TM per una anagrafica
        ' ---------------------------------------------------------------
        Try
            Dim Campiwhere As New System.Collections.Specialized.StringCollection
            ' ChiaveAnag is an Integer, so it is written into the fragment unquoted, for example
            ' "CHIAVEANAG = 12".
            Campiwhere.Add("CHIAVEANAG = " & ChiaveAnag)
            Dim Quanti As Integer = Utility.DeleteRecord(DBData, DBDataTran, "tm_hr_dip_corsi_sched", Campiwhere, True)
            If Quanti < 0 Then Throw New Exception("er_EliminaSchedulazioniTemporanea_" & ChiaveAnag)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Clears the work table inside a transaction of its own, following the same commit and
    ''' rollback pattern as EliminaSchedulazioniTemporanea.
    ''' </summary>
    Public Function SvuotaSchedulazioniTemporanea() As Boolean
        ' ---------------------------------------------------------------
        ' Svuota le schedulazioni inserite in TM
        ' ---------------------------------------------------------------
        Dim DBData As OdbcConnection = New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            'Effettuo la modifica
            Dim Rv As Boolean = SvuotaSchedulazioniTemporanea(DBData, DBDataTran)
            If Rv = False Then Throw New Exception("er_SvuotaSchedulazioniTemporanea")
            'ok, tutto fatto
            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try
    End Function

    Public Function SvuotaSchedulazioniTemporanea(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction) As Boolean
        ' ---------------------------------------------------------------
        ' Svuota le schedulazioni inserite in TM
        ' ---------------------------------------------------------------
        Try

            ' Passes Nothing instead of a where collection, so unlike the per-anagrafica delete no
            ' CHIAVEANAG filter is applied. A count of 0 or more counts as success.
            Dim Quanti As Integer = Utility.DeleteRecord(DBData, DBDataTran, "tm_hr_dip_corsi_sched", Nothing, True)
            If Quanti < 0 Then Throw New Exception("er_SvuotaSchedulazioniTemporanea")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "Offerte Corsi"
    ''' <summary>
    ''' Holds one row of an_hr_corsi_off. The first eight fields are bookkeeping columns (in-use
    ''' flag, session, program, last write time, user, program, state, company), and the rest are
    ''' the offer data. Because this is a value type, Return Nothing gives a default instance with
    ''' Chiave 0 and Nothing strings, not a null reference.
    ''' </summary>
    Public Structure OffertaCorso
        Dim Inuse As Boolean
        Dim UserInuse As String
        Dim PrgInuse As String
        Dim PWData As Date
        Dim PWUtente As String
        Dim PWProgramma As String
        Dim Stato As String
        Dim Ditta As String

        Dim Chiave As Integer
        Dim ChiaveAnagrafica As Integer
        Dim EnteErogatore As Integer
        Dim ModalitaErogazione As String '"Interno, in House, Esterno"
        Dim ModalitaFinanziamento As String
        ''' <summary>
        ''' Stored as an Integer rather than a Date, so the value is compared and sorted
        ''' numerically.
        ''' </summary>
        Dim DataFineOfferta As Integer 'YYYYMMDD
        Dim Valutazione As String
    End Structure

    ''' <summary>
    ''' Reads the enumerator's Current row by column name, so the caller must already have called
    ''' MoveNext and got True. Each value is converted late-bound to its field type. A value that
    ''' cannot be converted, such as a database NULL in a String or Integer column, goes to the
    ''' Catch.
    ''' </summary>
    Private Function RiempiStrutturaOffertaCorso(ByVal RigheDati As IEnumerator) As OffertaCorso
        ' ---------------------------------------------------------------
        ' Data la riga proveniente dal database, popola la struttura
        ' OffertaCorso
        ' ---------------------------------------------------------------
        Try

            Dim OffertaCorso As OffertaCorso
            ' Column names do not always match field names: MODEROGAZIONE, MODFINANZIAMENTO and
            ' VALUTAZIONECORSOENTE fill ModalitaErogazione, ModalitaFinanziamento and Valutazione.
            OffertaCorso = New OffertaCorso() With {
            .Inuse = RigheDati.Current("INUSE"),
            .UserInuse = RigheDati.Current("USERINUSE"),
            .PrgInuse = RigheDati.Current("PRGINUSE"),
            .PWData = RigheDati.Current("PWDATA"),
            .PWUtente = RigheDati.Current("PWUTENTE"),
            .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
            .Stato = RigheDati.Current("STATO"),
            .Ditta = RigheDati.Current("DITTA"),
            .Chiave = RigheDati.Current("CHIAVE"),
            .ChiaveAnagrafica = RigheDati.Current("CHIAVEANAGRAFICA"),
            .EnteErogatore = RigheDati.Current("ENTEEROGATORE"),
            .ModalitaErogazione = RigheDati.Current("MODEROGAZIONE"),
            .ModalitaFinanziamento = RigheDati.Current("MODFINANZIAMENTO"),
            .DataFineOfferta = RigheDati.Current("DATAFINEOFFERTA"),
            .Valutazione = RigheDati.Current("VALUTAZIONECORSOENTE")
        }
            Return OffertaCorso

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' For this structure Nothing means the default value, so a failed row appears to the
            ' caller as an offer with Chiave 0.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and reads through the three-argument overload. A
    ''' missing key and an error both show up as a default structure with Chiave 0.
    ''' </summary>
    Public Function RecuperaOffertaCorso(ByVal Chiave As Integer) As OffertaCorso
        ' ---------------------------------------------------------------
        ' Data la chiave di una offerta corso, la recupera e la ritorna
        ' ---------------------------------------------------------------
        Dim DBData As OdbcConnection = New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim oDitta As OffertaCorso = RecuperaOffertaCorso(DBData, Nothing, Chiave)
            DBData.Close()

            Return oDitta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's open connection without a transaction. The compiler tells this overload
    ''' apart from the next one only by its parameter count.
    ''' </summary>
    Public Function RecuperaOffertaCorso(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As OffertaCorso
        ' ---------------------------------------------------------------
        ' Data la chiave di una offerta corso, la recupera e la ritorna
        ' ---------------------------------------------------------------
        Try
            Dim oDitta As OffertaCorso = RecuperaOffertaCorso(DBdata, Nothing, Chiave)
            Return oDitta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaOffertaCorso(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         ByVal Chiave As Integer) As OffertaCorso
        ' ---------------------------------------------------------------
        ' Data la chiave di una offerta corso, la recupera e la ritorna
        ' ---------------------------------------------------------------
        Try
            ' Matches by CHIAVE and also requires the row to belong to the current company or to
            ' have no company, so another company's key returns the default structure.
            Dim Oggetto As String = "SELECT * FROM an_hr_corsi_off WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave

            'Recupero tutti gli oggetti
            Dim RigheTrovate As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Oggetto, Nothing)
            ' Utility.GetIEnumerator returns Nothing to report failure, and the query text is
            ' added to the message so it appears in the log.
            If RigheTrovate Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Oggetto)

            'Se siamo arrivati qua senza errori, leggo la struttura degli oggetti trovati
            Dim RapportoTrovato As OffertaCorso = Nothing
            ' Each matching row overwrites the previous one, so the last row is the one kept. With
            ' no match the loop never runs and the Nothing-initialised default, with Chiave 0, is
            ' returned.
            Do While RigheTrovate.MoveNext()
                RapportoTrovato = RiempiStrutturaOffertaCorso(RigheTrovate)
            Loop

            Return RapportoTrovato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction. On success it returns a list that may be empty,
    ''' and on failure it returns Nothing, so callers can tell "no offers" from an error.
    ''' </summary>
    Public Function RecuperaListaOfferteCorsoDaAnagrafica(ByVal ChiaveAnagrafica As Integer) As List(Of OffertaCorso)
        ' ---------------------------------------------------------------
        ' Recupera la lista offerte corso di un anagrafica
        ' ---------------------------------------------------------------
        Dim DBData As OdbcConnection = New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Recupero la lista offerte corso e la ritorno
            Dim ListaOfferteCorso As List(Of OffertaCorso) = RecuperaListaOfferteCorsoDaAnagrafica(DBData, Nothing, ChiaveAnagrafica)
            DBData.Close()
            Return ListaOfferteCorso

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's connection without a transaction and delegates to the three-argument
    ''' overload.
    ''' </summary>
    Public Function RecuperaListaOfferteCorsoDaAnagrafica(ByRef DBdata As OdbcConnection, ByVal ChiaveAnagrafica As Integer) As List(Of OffertaCorso)
        ' ---------------------------------------------------------------
        ' Recupera la lista offerte corso di una anagrafica
        ' ---------------------------------------------------------------
        Try
            'Recupero la lista offerte corso e la ritorno
            Dim ListaOfferteCorso As List(Of OffertaCorso) = RecuperaListaOfferteCorsoDaAnagrafica(DBdata, Nothing, ChiaveAnagrafica)
            Return ListaOfferteCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    Public Function RecuperaListaOfferteCorsoDaAnagrafica(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction,
                                         ByVal ChiaveAnagrafica As Integer) As List(Of OffertaCorso)
        ' ---------------------------------------------------------------
        ' Recupera la lista offerte corso di una anagrafica
        ' ---------------------------------------------------------------
        Try
            ' Selects every offer linked to the anagrafica for the current company or with no
            ' company. A ChiaveAnagrafica of 0 would also return rows still waiting for
            ' confirmation.
            Dim Oggetto As String = "SELECT * FROM an_hr_corsi_off WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVEANAGRAFICA=" & ChiaveAnagrafica

            'Recupero tutti gli oggetti
            Dim RigheTrovate As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Oggetto, Nothing)
            If RigheTrovate Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Oggetto)

            'Se siamo arrivati qua senza errori, leggo la struttura degli oggetti trovati
            Dim ListaOfferteCorso As New List(Of OffertaCorso)
            Do While RigheTrovate.MoveNext()
                Dim OffertaCorso As OffertaCorso = RiempiStrutturaOffertaCorso(RigheTrovate)
                ListaOfferteCorso.Add(OffertaCorso)
            Loop

            Return ListaOfferteCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opens a connection and returns the offers this session has inserted but not yet confirmed.
    ''' The list is empty when there are none and Nothing after an error.
    ''' </summary>
    Public Function RecuperaListaOfferteCorsoDaSessione() As List(Of OffertaCorso)
        ' ---------------------------------------------------------------
        ' Recupera la lista delle offerte corso inserite ma non salvate
        ' ---------------------------------------------------------------
        Dim DBData As OdbcConnection = New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Recupero la lista offerte corso e la ritorno
            Dim ListaOfferteCorso As List(Of OffertaCorso) = RecuperaListaOfferteCorsoDaSessione(DBData, Nothing)
            DBData.Close()
            Return ListaOfferteCorso

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> 0 Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reuses the caller's connection without a transaction, which matters when it is called before
    ''' the inserting transaction has committed and from a different connection.
    ''' </summary>
    Public Function RecuperaListaOfferteCorsoDaSessione(ByRef DBdata As OdbcConnection) As List(Of OffertaCorso)
        ' ---------------------------------------------------------------
        ' Restituisce la lista offerte corso in stato modifica per la sessione
        ' ---------------------------------------------------------------
        Try
            'Recupero la lista offerte corso e la ritorno
            Dim ListaOfferteCorso As List(Of OffertaCorso) = RecuperaListaOfferteCorsoDaSessione(DBdata, Nothing)
            Return ListaOfferteCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    Public Function RecuperaListaOfferteCorsoDaSessione(ByRef DBdata As OdbcConnection,
                                         ByRef DBdataTran As OdbcTransaction) As List(Of OffertaCorso)
        ' ---------------------------------------------------------------
        ' Restituisce la lista offerte corso in stato modifica per la sessione
        ' ---------------------------------------------------------------
        Try
            Dim Oggetto As String = "SELECT * FROM an_hr_corsi_off WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            ' Rows are matched to the session through USERINUSE, which InserisciOffertaCorso fills
            ' with Login.SessionID. A new session id therefore no longer sees rows left by an
            ' earlier session.
            Oggetto &= " AND USERINUSE = '" & Login.SessionID & "'"
            ' CHIAVEANAGRAFICA 0 marks an offer that has not been confirmed. ConfermaOfferteCorso
            ' replaces it with the real key, and the row then drops out of this list.
            Oggetto &= " AND CHIAVEANAGRAFICA = 0"

            'Recupero tutti gli oggetti
            Dim RigheTrovate As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Oggetto, Nothing)
            If RigheTrovate Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Oggetto)

            'Se siamo arrivati qua senza errori, leggo la struttura degli oggetti trovati
            Dim ListaOfferteCorso As New List(Of OffertaCorso)
            Do While RigheTrovate.MoveNext()
                Dim OffertaCorso As OffertaCorso = RiempiStrutturaOffertaCorso(RigheTrovate)
                ListaOfferteCorso.Add(OffertaCorso)
            Loop

            Return ListaOfferteCorso
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Requires the caller's connection and transaction. It inserts one offer with INUSE 0, the
    ''' session id, the current user, program and company, and an empty STATO, and returns the new
    ''' CHIAVE, or -1 on failure.
    ''' </summary>
    Public Function InserisciOffertaCorso(ByRef DBData As Odbc.OdbcConnection,
                                          ByRef DBDataTran As OdbcTransaction,
                                          ByVal ChiaveAnagrafica As Integer,
                                          ByVal EnteErogatore As Integer,
                                          ByVal ModErogazione As String,
                                          ByVal ModFinanziamento As String,
                                          ByVal DataFineOff As Integer,
                                          ByVal Valutazione As String) As Integer
        ' ---------------------------------------------------------------
        ' Inserisce una offerta corso nella tabella delle offerte corsi
        ' ---------------------------------------------------------------
        Try
            Dim Sql As String
            Sql = "INSERT INTO an_hr_corsi_off (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEANAGRAFICA, ENTEEROGATORE, MODEROGAZIONE, MODFINANZIAMENTO, DATAFINEOFFERTA, VALUTAZIONECORSOENTE) VALUES "
            Sql &= " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', ''," &
                " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_hr_corsi_off AS NEWK)," &
                " " & ChiaveAnagrafica & "," &
                " " & EnteErogatore & "," &
                " '" & Utility.ValidateString((If(ModErogazione, "")).Trim(), MatchType.Sql) & "'," &
                " '" & Utility.ValidateString((If(ModFinanziamento, "")).Trim(), MatchType.Sql) & "'," &
                " " & DataFineOff & "," &
                " '" & Utility.ValidateString((If(Valutazione, "")).Trim(), MatchType.Sql) & "'" &
                ");"

            'Eseguo la query
            Dim Comando As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            Dim Rv As Int32 = Comando.ExecuteNonQuery()

            'Se ho inserito solamente 1 record
            If Rv = 1 Then
                Dim Chiave As Integer = 0
                ' Because the key was MAX+1 when the row was inserted, the largest CHIAVE that
                ' carries this session's USERINUSE is taken to be the row just added.
                Sql = "SELECT MAX(CHIAVE) FROM an_hr_corsi_off WHERE USERINUSE = '" & Login.SessionID & "'"
                Comando = New OdbcCommand(Sql, DBData, DBDataTran)
                ' The scalar is converted implicitly to Integer. A result that cannot be converted
                ' goes to the Catch and -1 is returned.
                Chiave = Comando.ExecuteScalar
                Return Chiave
            Else
                '..altrimenti errore!
                Throw New Exception("er_InserisciCategoriaCorso")
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Rewrites only the two modes, the end date and the evaluation of one offer. It identifies the
    ''' offer by CHIAVE alone, with no company filter, and leaves the bookkeeping columns, the
    ''' anagrafica and the provider unchanged.
    ''' </summary>
    Public Function ModificaOffertaCorso(ByRef DBData As Odbc.OdbcConnection,
                                          ByRef DBDataTran As OdbcTransaction,
                                          ByVal ChiaveOfferta As Integer,
                                          ByVal ModErogazione As String,
                                          ByVal ModFinanziamento As String,
                                          ByVal DataFineOff As Integer,
                                          ByVal Valutazione As String) As Boolean
        ' ---------------------------------------------------------------
        ' Modifica una offerta corso nella tabella delle offerte corsi
        ' ---------------------------------------------------------------
        Try
            Dim Sql As String
            Sql = "UPDATE an_hr_corsi_off SET "
            Sql &= " MODEROGAZIONE = '" & Utility.ValidateString((If(ModErogazione, "")).Trim(), MatchType.Sql) & "',"
            Sql &= " MODFINANZIAMENTO = '" & Utility.ValidateString((If(ModFinanziamento, "")).Trim(), MatchType.Sql) & "',"
            Sql &= " DATAFINEOFFERTA = " & DataFineOff & ","
            Sql &= " VALUTAZIONECORSOENTE = '" & Utility.ValidateString((If(Valutazione, "")).Trim(), MatchType.Sql) & "'"

            Sql &= " WHERE CHIAVE = " & ChiaveOfferta

            'Eseguo la query
            Dim Comando As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            Dim Rv As Int32 = Comando.ExecuteNonQuery()

            'Se ho modificato solamente 1 record
            If Rv = 1 Then Return True

            '..altrimenti errore!
            Throw New Exception("er_ModificaCategoriaCorso_" & ChiaveOfferta)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaOffertaCorso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        ' ---------------------------------------------------------------
        ' Elimina un oggetto dal Database
        ' ---------------------------------------------------------------
        Try
            Dim Campiwhere As New System.Collections.Specialized.StringCollection
            ' The key is written between quotes, for example "CHIAVE = '5'", so comparing it with
            ' the column's type is left to the database.
            Campiwhere.Add("CHIAVE = '" & Chiave & "'")
            Dim Quanti As Integer = Utility.DeleteRecord(DBData, DBDataTran, "an_hr_corsi_off", Campiwhere, True)
            ' A negative count or more than one deleted row is an error. Removing nothing, as with
            ' an unknown key, still returns True.
            If Quanti < 0 OrElse Quanti > 1 Then Throw New Exception("er_EliminaOffertaCorso_" & Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Assigns the given anagrafica key to every pending offer of the current session, within the
    ''' caller's transaction. It should be called after the inserts, under the same Login.SessionID.
    ''' </summary>
    Public Function ConfermaOfferteCorso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAnagrafica As Integer) As Boolean
        ' ---------------------------------------------------------------
        ' Conferma offerte corso dalla sessione e valorizza con la chiave
        ' anagrafica fornita
        ' ---------------------------------------------------------------
        Try
            Dim Sql As String
            Sql = "UPDATE an_hr_corsi_off SET "
            Sql &= " CHIAVEANAGRAFICA = " & ChiaveAnagrafica
            ' Only rows still at 0 and tagged with this session are changed, so offers that are
            ' already confirmed and other sessions' rows stay as they are.
            Sql &= " WHERE CHIAVEANAGRAFICA = 0 AND USERINUSE = '" & Login.SessionID & "'"

            'Eseguo la query
            Dim Comando As System.Data.Odbc.OdbcCommand = New System.Data.Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            Dim Rv As Int32 = Comando.ExecuteNonQuery()

            'Se la query è andata a buon fine
            If Rv >= 0 Then Return True

            '..altrimenti errore!
            Throw New Exception("er_ConfermaOfferteCorso_" & Login.SessionID)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Builds a comma-separated key list for an IN clause with Chiave first. For example, Chiave 7
    ''' with Lista {3, 9} gives "7,3,9", and an empty Lista gives "7", converted implicitly from
    ''' Integer. A Nothing Lista ends in the Catch and returns "".
    ''' </summary>
    Private Function SQL_ChiaviCorsiIniziali(ByVal Lista As List(Of Integer), ByVal Chiave As Integer) As String
        ' ---------------------------------------------------------------
        ' Restituisce la chiave del corso seguita dalla lista di chiavi corsi,
        ' separate da virgola, da usare in una select
        ' ---------------------------------------------------------------
        Try
            If Lista.Count = 0 Then Return Chiave
            Return Chiave & "," & String.Join(",", Lista.ToArray)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Splits decimal hours into whole hours and minutes through the ByRef Ore and Minuti. Decimale
    ''' is ByRef but never assigned.
    ''' </summary>
    Public Sub ConvertHHCC_To_HM(ByRef Decimale As Decimal, ByRef Ore As Integer, ByRef Minuti As Integer)
        ' ---------------------------------------------------------------
        'Converte ore decimali in ore minuti
        ' ---------------------------------------------------------------
        Try
            ' Math.Floor rounds toward negative infinity, so -1.5 gives Ore -2, and the remainder
            ' (-1.5 + 2) × 60 = 30 gives Minuti 30.
            Ore = Convert.ToInt32(Math.Floor(Decimale))
            Dim RemainingMinutes As Decimal = (Decimale - Ore) * 60
            ' Convert.ToInt32 rounds to the nearest whole minute, with midpoints going to even; a
            ' rounded 60 is carried into the next hour. For example, 1.999 gives 59.94 minutes,
            ' which becomes Ore 2 and Minuti 0. 1.75 gives Ore 1 and Minuti 45.
            Minuti = Convert.ToInt32(RemainingMinutes)
            If Minuti = 60 Then Ore += 1 : Minuti = 0

        Catch ex As Exception
            ' An input outside the Int32 range makes Convert.ToInt32 throw. The exception is
            ' logged, and Ore and Minuti keep whatever values they had before the failing step.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
