' Manages the monthly closing state in dt_timbr_mesi, rebuilds or deletes the recalculated
' effective-hours rows in dt_timbr_eff_ric from the month's recap rows, and reads rounding rules
' from dt_timbr_regarr. Each self-contained public method opens its own connection, and for writes
' its own transaction, then delegates to the overload that receives the connection and
' transaction; it commits only if that overload returns True. The receiving overloads never open,
' close, commit or roll back, so a caller can chain several of them inside one transaction.
' Failures are logged through Utility.LogRecord and reported as False or Nothing instead of being
' rethrown. The queries keep rows whose DITTA is null, empty or Login.Azienda and whose STATO is
' null or empty.
Imports System.Data.Odbc
Partial Public Class FunzioniHR

#Region "Chiusura Mese"
    ''' <summary>
    ''' For each closed month of the current company, returns a text fragment suited to a SQL
    ''' condition on yyyyMMdd integer dates. The day range is always 01 to 31, whatever the real
    ''' month length: ANNO 2023 and MESE 2 give "BETWEEN 20230201 AND 20230231", which still covers
    ''' every February date. If no month is closed the list is empty. If anything fails, the result
    ''' is Nothing.
    ''' </summary>
    Public Function RecuperaListaMesiChiusiPerContoAnomalie(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As ArrayList
        Try
            ' The concatenation of 1 yields the literal condition CLOSED = 1.
            Dim StrSQL As String = "SELECT * FROM dt_timbr_mesi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CLOSED = " & 1
            Dim RecordsetMese As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrSQL, Nothing)
            ' When Utility.GetIEnumerator returns Nothing, that counts as failure. The exception
            ' carries the SQL text to the log and sends control to the catch, which returns
            ' Nothing.
            If RecordsetMese Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSQL)
            Dim Risultato As New ArrayList
            Dim DataAppoStr As String = ""
            While RecordsetMese.MoveNext()
                ' The padding fixes the width, so year 2023 and month 3 become the prefix
                ' "202303".
                DataAppoStr = RecordsetMese.Current.Item("ANNO").ToString.PadLeft(4, "0"c) & RecordsetMese.Current.Item("MESE").ToString.PadLeft(2, "0"c)
                Risultato.Add("BETWEEN " & DataAppoStr & "01 AND " & DataAppoStr & "31")
            End While
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the month write and the recap-note cleanup in one transaction, so a failure in either
    ''' one rolls back both.
    ''' </summary>
    Public Function CambiaStatoChiusuraMese(Anno As Integer, Mese As Integer, Chiusura As Closed) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            ' The inner overload reports failure as False rather than throwing, so this throw is
            ' what routes a failure to the rollback.
            If Not CambiaStatoChiusuraMese(DBData, DBDataTran, Anno, Mese, Chiusura) Then Throw New Exception("er_CambiaStatoChiusuraMese_" & Anno & "_" & Mese & "_" & Chiusura)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on the failure path; on success it was already closed after
            ' the commit.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Performs an upsert on the month row: RecuperaStatoMese decides between UPDATE and INSERT.
    ''' When the month is being closed, it then clears the recalculation notes of that month's
    ''' dt_timbr_recap rows.
    ''' </summary>
    Public Function CambiaStatoChiusuraMese(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Anno As Integer, Mese As Integer, Chiusura As Closed) As Boolean
        'ATTENZIONE: Questa routine può essere chiamata all'interno di una Transaction
        '            quindi, non deve mai aprire, chiudere, committare o fare il rollback della connessione
        Dim Sqlstr As String = ""
        Try
            'Recupero MESI
            Dim Mesi As StatoMese = RecuperaStatoMese(DBData, DBDataTran, Anno, Mese)
            ' An Anno greater than zero in the returned state is taken as the sign that a row for
            ' this month already exists.
            If Mesi.Anno > 0 Then
                'Se esiste già il mese allora faccio l'UPDATE
                Sqlstr = "UPDATE dt_timbr_mesi SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?, CLOSED = " & CInt(Chiusura)
                Sqlstr &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                Sqlstr &= " AND ANNO = " & Anno & " AND MESE = " & Mese
            Else
                'Altrimenti faccio l'INSERT
                Sqlstr = "INSERT INTO dt_timbr_mesi(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, ANNO, MESE, CLOSED) VALUES"
                ' The inserted row gets an empty STATO and the current company, so the UPDATE
                ' branch and RecuperaListaMesiChiusiPerContoAnomalie will match it later.
                Sqlstr &= " (0, '' ,'', CURRENT_TIMESTAMP, ?, ?, ?, '', " & Anno & " ," & Mese & ", " & CInt(Chiusura) & ");"
            End If
            Dim Inserimento As New OdbcCommand(Sqlstr, DBData, DBDataTran)
            ' ODBC binds parameters by position, so user, program and company must be added in
            ' exactly this sequence.
            AggiungiParametroTesto(Inserimento, Login.Utente)
            AggiungiParametroTesto(Inserimento, Login.ApplicazioneDelTab)
            AggiungiParametroTesto(Inserimento, Login.Azienda)
            Dim NumRecord As Integer = Inserimento.ExecuteNonQuery
            ' Zero affected rows counts as failure, for example an UPDATE that matched nothing.
            ' The catch then logs the exception together with the SQL text.
            If NumRecord <= 0 Then Throw New Exception("er_CambiaStatoChiusuraMese_" & Anno & "_" & Mese & "_" & Chiusura)
            'Se il record e' stato impostato come chiuso, elimino tutte le note di ricalcolo
            If Chiusura = FunzioniHR.Closed.Chiuso Then
                Sqlstr = "UPDATE dt_timbr_recap SET NOTARICALCOLO = ''"
                Sqlstr &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                ' NOTARICALCOLO <> '' limits the update to rows that actually carry a note. Rows
                ' where the note is NULL do not satisfy the comparison.
                Sqlstr &= " AND ANNO = " & Anno & " AND MESE = " & Mese & " AND NOTARICALCOLO <> ''"
                Inserimento = New OdbcCommand(Sqlstr, DBData, DBDataTran)
                AggiungiParametroTesto(Inserimento, Login.Azienda)
                NumRecord = Inserimento.ExecuteNonQuery
                ' Here zero rows is acceptable, because the month may have no notes; only a
                ' negative count is treated as an error.
                If NumRecord < 0 Then Throw New Exception("er_PulisciNotaRicalcolo_" & Anno & "_" & Mese)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Logs the last SQL text built at Debug level. If the cleanup statement had already
            ' been built when the failure happened, that is the text logged.
            Utility.LogRecord("CambiaStatoChiusuraMese - SQL", Sqlstr, TelnoVan.TelnoVan.LogLevel.Debug, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "EFF_RIC"
    ''' <summary>
    ''' Runs all inserts for the month in one transaction, so either every recap row produces its
    ''' eff_ric row or none is kept.
    ''' </summary>
    Public Function InserisciEffettiviRicalcolati(Anno As Integer, Mese As Integer, Optional RicalcoloOrari As Boolean = False) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not InserisciEffettiviRicalcolati(DBData, DBDataTran, Anno, Mese, RicalcoloOrari) Then Throw New Exception("er_InserisciEffettiviRicalcolati_" & Anno & "_" & Mese)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the month's recap rows and inserts one dt_timbr_eff_ric row for each. The first
    ''' failure stops the loop and returns False, which makes the self-contained wrapper roll back.
    ''' Existing rows for the month are not removed here; EliminaEffettiviRicalcolati does that
    ''' separately.
    ''' </summary>
    Public Function InserisciEffettiviRicalcolati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Anno As Integer, Mese As Integer, Optional RicalcoloOrari As Boolean = False) As Boolean
        Try
            Dim ListaTimbrRecapMese As ArrayList = RecuperaListaTimbrRecapMese(DBData, DBDataTran, Anno, Mese, "")
            If ListaTimbrRecapMese Is Nothing Then Throw New Exception("er_RecuperaListaTimbrRecapMese_" & Anno & "_" & Mese)
            For Each CTimbrRecap As FunzioniHR.TimbrRecap In ListaTimbrRecapMese
                If Not InserisciEffettiviRicalcolati_Dati(DBData, DBDataTran, CTimbrRecap.Dipendente, CTimbrRecap.Data, CTimbrRecap.OreTeoriche, CTimbrRecap.OreEffettive, CTimbrRecap.ListaGiustif, CTimbrRecap.Alert, CTimbrRecap.Osservazioni) Then Throw New Exception("er_InserisciEffettiviRicalcolati_Dati_" & CTimbrRecap.Dipendente & "_" & CTimbrRecap.Data)
            Next CTimbrRecap
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts exactly one dt_timbr_eff_ric row. The text values are bound as positional
    ''' parameters; the date, the hours and the alert flag are written into the SQL text. The six
    ''' AggiungiParametroTesto calls follow the order of the '?' markers: user, program, company,
    ''' employee, justification list, observations.
    ''' </summary>
    Private Function InserisciEffettiviRicalcolati_Dati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, Data As Integer, OreTeoriche As Double, OreEffettive As Double, ListaGiustif As String, Alert As Boolean, Osservazioni As String) As Boolean
        Try
            Dim Sqlstr As String = ""
            Sqlstr = "INSERT INTO dt_timbr_eff_ric(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, DIPENDENTE, DATA, ORETEORICHE, OREEFFETTIVE, LISTAGIUSTIF, ALERT, OSSERVAZIONI) VALUES"
            Sqlstr &= "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            Sqlstr &= "?," 'Dipendente
            Sqlstr &= Data & "," 'Data
            ' Hours are rounded to 6 decimals and written with the current culture's formatting.
            ' Replacing the comma gives a SQL decimal literal: 7.5 formatted as "7,5" under an
            ' Italian culture becomes "7.5". The default format writes no thousands separator, so
            ' only the decimal comma needs replacing.
            Sqlstr &= Math.Round(OreTeoriche, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Sqlstr &= Math.Round(OreEffettive, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Sqlstr &= "?," 'ListaGiustif
            ' The Boolean is written inline as the integer that Utility.Convert_BooleanToInt
            ' returns.
            Sqlstr &= Utility.Convert_BooleanToInt(Alert) & "," 'Alert
            Sqlstr &= "?" 'Osservazioni
            Sqlstr &= ");"
            Dim Inserimento As New OdbcCommand(Sqlstr, DBData, DBDataTran)
            AggiungiParametroTesto(Inserimento, Login.Utente)
            AggiungiParametroTesto(Inserimento, Login.ApplicazioneDelTab)
            AggiungiParametroTesto(Inserimento, Login.Azienda)
            ' If(x, "") turns Nothing into an empty string before Trim, so a missing value is
            ' stored as '' rather than raising an exception.
            AggiungiParametroTesto(Inserimento, If(Dipendente, "").Trim)
            AggiungiParametroTesto(Inserimento, If(ListaGiustif, "").Trim)
            ' Observations are passed through Utility.ValidateString with AnyLetterOrNumber before
            ' binding, so the stored text is the validated form.
            AggiungiParametroTesto(Inserimento, Utility.ValidateString(If(Osservazioni, "").Trim, TelnoVan.TelnoVan.MatchType.AnyLetterOrNumber))
            Dim NumRecord As Integer = Inserimento.ExecuteNonQuery
            ' Any count other than exactly one inserted row is treated as failure.
            If NumRecord <> 1 Then Throw New Exception("er_InserisciEffettiviRicalcolati_Dati")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained wrapper: it opens its own connection and transaction, and commits the
    ''' deletion only when the inner overload succeeds.
    ''' </summary>
    Public Function EliminaEffettiviRicalcolati(Anno As Integer, Mese As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not EliminaEffettiviRicalcolati(DBData, DBDataTran, Anno, Mese) Then Throw New Exception("er_EliminaEffettiviRicalcolati_" & Anno & "_" & Mese)
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the company's eff_ric rows whose integer DATA falls in the month. For Anno 2024 and
    ''' Mese 2 the bounds are 20240201 and 20240229, because Date.DaysInMonth accounts for leap
    ''' years. An invalid month such as 13 makes the Date constructor throw, and the result is
    ''' False.
    ''' </summary>
    Public Function EliminaEffettiviRicalcolati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Anno As Integer, Mese As Integer) As Boolean
        Try
            Dim DataInizioMese As New Date(Anno, Mese, 1)
            Dim DataFineMese As New Date(Anno, Mese, Date.DaysInMonth(Anno, Mese))
            Dim WHERE As New Specialized.StringCollection
            WHERE.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')") 'Non imposto la PWKEY visto che e' sufficiente filtrare per DataInizioCalcolo/DataFineCalcolo
            WHERE.Add("(STATO IS NULL OR STATO = '')")
            WHERE.Add("DATA >= " & DataInizioMese.ToString("yyyyMMdd"))
            WHERE.Add("DATA <= " & DataFineMese.ToString("yyyyMMdd"))
            ' A negative result from Utility.DeleteRecord is a failure; deleting zero rows is fine
            ' for a month that has no data.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_eff_ric", WHERE, True) < 0 Then Throw New Exception("er_DeleteRecord_" & Anno & "_" & Mese)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Utility"
    ''' <summary>
    '''     Trasforma il valore attuale dell'current di un IEnumerator(Of DataRow) di una riga in un valore di tipo RegolaArrotondamento
    ''' NOTA: Non esegue il MoveNext sull'IEnumerator e bisogna SEMPRE verificare che il chiamante esegua anche un MoveNext
    ''' </summary>
    ''' <param name="Righe">IEnumerator con Cursore posizionato sulla Riga da trasformare</param>
    ''' <returns>Regola di arrotondamento letta dalla riga corrente</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaRegolaArrotondamento(ByVal Righe As IEnumerator) As FunzioniHR.RegolaArrotondamento
        ' Every column is cast directly with CType. A DBNull or a value of an incompatible type
        ' makes the cast throw, and the catch then returns Nothing instead of a partly filled
        ' rule.
        Try
            Dim Risultato As New RegolaArrotondamento
            Risultato.Chiave = CType(Righe.Current("CHIAVE"), Integer)
            Risultato.Descrizione = CType(Righe.Current("DESCRIZIONE"), String)
            Risultato.EntrUsc = CType(Righe.Current("ENTRUSC"), Integer)
            Risultato.AntRit = CType(Righe.Current("ANTRIT"), Integer)
            Risultato.Utilizzo = CType(Righe.Current("UTILIZZO"), Integer)
            Risultato.Limite = CType(Righe.Current("LIMITE"), Integer)
            Risultato.MinArrot = CType(Righe.Current("MINARROT"), Integer)
            Risultato.UsaMultiplo = CType(Righe.Current("USAMULTIPLO"), Boolean)
            Risultato.MinMultiplo = CType(Righe.Current("MINMULTIPLO"), Integer)
            Risultato.CodGiustif = CType(Righe.Current("CODGIUSTIF"), String)
            Risultato.CodGiustifFe = CType(Righe.Current("CODGIUSTIFFE"), String)
            Risultato.ListaDipendenti = CType(Righe.Current("LISTADIPENDENTI"), String)
            Risultato.ListaSquadre = CType(Righe.Current("LISTASQUADRE"), String)
            Risultato.GiorniAppl = CType(Righe.Current("GIORNIAPPL"), String)
            Risultato.Abbuono = CType(Righe.Current("ABBUONO"), Boolean)
            Risultato.TipoOraBase = CType(Righe.Current("TIPOORABASE"), Integer)
            Risultato.AvvisoTolleranza = CType(Righe.Current("MINAVVISOTOLL"), Integer)
            ' The stored integer is cast to the RichiediApprovazione enum without any range check.
            Risultato.Approvazione = CType(Righe.Current("APPROVAZIONE"), RichiediApprovazione)
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and no transaction, then delegates to the overload that takes both,
    ''' passing Nothing as the transaction.
    ''' </summary>
    Public Function RiempiDBTableRegoleArr() As DataTable
        'Apro la connessione
        Dim DBConn As New OdbcConnection
        Try
            DBConn.ConnectionString = Login.DBAziendaString
            DBConn.Open()
            Dim Risultato As DataTable = RiempiDBTableRegoleArr(DBConn, Nothing)
            DBConn.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'Se la connessione e' ancora aperta la chiudo
            If DBConn.State <> ConnectionState.Closed Then DBConn.Close()
        End Try
    End Function
    Public Function RiempiDBTableRegoleArr(ByRef DBData As OdbcConnection) As DataTable
        Try
            Return RiempiDBTableRegoleArr(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RiempiDBTableRegoleArr(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As DataTable
        Try
            Dim StrSql As String = "SELECT * FROM dt_timbr_regarr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"

            Dim DbCommand As OdbcCommand = Nothing
            ' Picks the constructor so that the command is enlisted in the transaction when one is
            ' supplied, and runs without one otherwise.
            If DBDataTran Is Nothing Then
                DbCommand = New OdbcCommand(StrSql, DBData)
            Else
                DbCommand = New OdbcCommand(StrSql, DBData, DBDataTran)
            End If
            AggiungiParametroTesto(DbCommand, Login.Azienda)

            ' Fill loads every rule of the current company into memory. The resulting table has
            ' the columns that CalcolaRegolaArrotondamento_DBTABLE filters with DataTable.Select.
            Dim DbAdapter As New OdbcDataAdapter(DbCommand)
            Dim DbTable As New DataTable
            DbAdapter.Fill(DbTable)
            Return DbTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Get"
    ''' <summary>
    ''' Self-contained read: it opens its own connection, runs the query without a transaction, and
    ''' closes the connection in every case.
    ''' </summary>
    Public Function RecuperaRegolaArrotondamento(Chiave As Integer) As RegolaArrotondamento
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Risultato As RegolaArrotondamento = RecuperaRegolaArrotondamento(DBData, Nothing, Chiave)
            DBData.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaRegolaArrotondamento(ByRef DBData As OdbcConnection, Chiave As Integer) As RegolaArrotondamento
        Try
            Return RecuperaRegolaArrotondamento(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters on CHIAVE only, with no company or state condition. With several matching rows the
    ''' loop overwrites the result each time, so the last row wins. With no match it returns an
    ''' empty new RegolaArrotondamento rather than Nothing.
    ''' </summary>
    Public Function RecuperaRegolaArrotondamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As RegolaArrotondamento
        Try
            Dim StrSQL As String = "SELECT * FROM dt_timbr_regarr WHERE CHIAVE = " & Chiave
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrSQL, Nothing)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSQL)
            Dim RegolaArrotondamento As New FunzioniHR.RegolaArrotondamento
            While Righe.MoveNext()
                RegolaArrotondamento = RiempiStrutturaRegolaArrotondamento(Righe)
            End While
            Return RegolaArrotondamento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Selects the single rounding rule that applies, by filtering the in-memory table with a
    ''' DataColumn expression and taking the first sorted row. A rule matches when its LIMITE does
    ''' not exceed the absolute difference: a Differenza of -12 allows limits up to 12. An empty or
    ''' Nothing table yields an empty new RegolaArrotondamento.
    ''' </summary>
    Private Function CalcolaRegolaArrotondamento_DBTABLE(ByVal DBTable As DataTable, ByVal GiornoSett As DayOfWeek, Dipendente As String, Squadra As String, EntrUsc As FunzioniHR.TipoTimbratura, AntRit As FunzioniHR.TipoArrotondamento, Utilizzo As FunzioniHR.TipoUsoRegola, Differenza As Integer) As RegolaArrotondamento
        Try
            'FORMATTO I PARAMETRI
            Dim Dipendente_Val As String = Utility.ValidateString(If(Dipendente, "").Trim, TelnoVan.TelnoVan.MatchType.Anything)
            Dim Squadra_Val As String = Utility.ValidateString(If(Squadra, "").Trim, TelnoVan.TelnoVan.MatchType.Anything)
            'Ricerco le regole di arrotondamento applicabili al dipendente
            Dim WHERE As String = ""
            WHERE = "(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' For NoTurno only rules marked exactly NoTurno qualify. Otherwise the entry/exit type
            ' and the early/late type must match, and UTILIZZO may be either Nessuno or the
            ' requested use. The enums are concatenated as their numeric values.
            If Utilizzo <> TipoUsoRegola.NoTurno Then
                WHERE &= " AND ENTRUSC = " & EntrUsc
                WHERE &= " AND ANTRIT = " & AntRit
                WHERE &= " AND (UTILIZZO = " & TipoUsoRegola.Nessuno & " OR UTILIZZO = " & Utilizzo & ")" 'Ai fini del numero di minuti valgono REGOLE CON USOPERMESSI/USOSTRAORD = nessuno e USOPERMESSI/USOSTRAORD = TipoImplicito
            Else
                WHERE &= " AND UTILIZZO = " & Utilizzo
            End If
            WHERE &= " AND LIMITE <= " & Math.Abs(Differenza)
            'Imposto il dipendente oppure la squadra o eventuali parametri generici
            WHERE &= " AND ("
            WHERE &= " (LISTADIPENDENTI = '" & Dipendente_Val & "' OR LISTADIPENDENTI LIKE '%," & Dipendente_Val & "' OR LISTADIPENDENTI LIKE '" & Dipendente_Val & ",%' OR LISTADIPENDENTI LIKE '%," & Dipendente_Val & ",%')"
            WHERE &= " OR (LISTASQUADRE = '" & Squadra_Val & "' OR LISTASQUADRE LIKE '%," & Squadra_Val & "' OR LISTASQUADRE LIKE '" & Squadra_Val & ",%' OR LISTASQUADRE LIKE '%," & Squadra_Val & ",%')"
            WHERE &= " OR (LISTADIPENDENTI = '' AND LISTASQUADRE = '')"
            WHERE &= ")"
            'Cerco solo le regole valide per il giorno
            WHERE &= " AND GIORNIAPPL LIKE '%" & GiornoSett & "%'"
            'Eseguo la ricerca
            'LE REGOLE MAGGIORMENTE SELETTIVE DEVONO ESSERE ORDINATE PER PRIMA, PER ESSERE SCELTE
            'Ordino utilizzando in questo ordine il Dip -> Squadra -> Limite Descrescente
            Dim Sort As String = "LISTADIPENDENTI DESC, LISTASQUADRE DESC, LIMITE DESC"
            Dim Righe As IEnumerator = Nothing
            ' Righe stays Nothing when the table is Nothing or empty, which skips the loop and
            ' returns the empty rule.
            If Not DBTable Is Nothing AndAlso DBTable.Rows.Count > 0 Then Righe = DBTable.Select(WHERE, Sort).GetEnumerator()
            Dim Risultato As New RegolaArrotondamento
            If Not Righe Is Nothing Then
                ' The sort order sets priority. In descending order any non-empty employee list
                ' sorts before an empty one, then squad lists do the same, then the higher LIMITE
                ' comes first. With generic rules of limit 5 and 10 and a difference of 12, the
                ' rule with limit 10 is chosen.
                While Righe.MoveNext()
                    Risultato = RiempiStrutturaRegolaArrotondamento(Righe)
                    ' Only the first sorted row is used; all other matching rules are ignored.
                    Exit While
                End While
            End If
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
