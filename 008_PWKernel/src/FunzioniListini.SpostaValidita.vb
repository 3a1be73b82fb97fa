' Checks and performs moving price-list rows out of the validity range that contains a given value
' and into a new range. It works either on one list or on every list header with an empty STATO
' that matches the header filters, and can optionally change each row's unit price and its three
' discounts. Each operation comes in up to three overloads: a self-contained one that opens the
' system and company connections from Login, one that takes open connections and manages its own
' transaction, and a worker that runs inside a caller's transaction. Checks return an empty string
' or a code string, and moves return Boolean. Progress goes to a job monitor over the system
' connection through a ByRef counter shared across calls.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Partial Public Class FunzioniListini

    ''' <summary>
    ''' Session data read by every method: Azienda scopes the queries and updates by DITTA, Utente
    ''' goes into PWUTENTE and the error log, and DBString and DBAziendaString open the system and
    ''' company connections.
    ''' </summary>
    Private Login As StrutturaLogin
    ''' <summary>
    ''' Used for error logging and for ValidateString, which every free-text filter passes through
    ''' before it is concatenated into the SQL text.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Non-transactional entry point: passes Nothing as the transaction so the worker builds its
    ''' select on DBData alone. The result codes are those of the worker.
    ''' </summary>
    Public Function ControllaSpostaValidita(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, _
                                    ByVal ChiaveListino As Integer, _
                                    ByVal Validita As Integer, _
                                    ByVal NuovaValiditaDa As Integer, _
                                    ByVal NuovaValiditaA As Integer, _
                                    ByVal ClasseMerceologica As String, _
                                    ByVal Marca As String, _
                                    ByVal FamigliaProd As String, _
                                    ByVal GruppoProd As String, _
                                    ByVal DescProdotto As String, _
                                    ByVal CodiciProdotti As String, ByVal ChiaveTask As Integer, ByRef Count As Integer) As String

        Try
            ' Count is passed ByRef through to the worker, so the progress it reaches comes back
            ' to this caller.
            Return ControllaSpostaValidita(DBSys, DBData, Nothing, ChiaveListino, Validita, _
                                               NuovaValiditaDa, NuovaValiditaA, _
                                               ClasseMerceologica, Marca, FamigliaProd, _
                                               GruppoProd, DescProdotto, CodiciProdotti, ChiaveTask, Count)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaSpostaValidita"
        End Try

    End Function

    ''' <summary>
    ''' Metodo che controlla la possibilità di spostare una validità di un listino in un’altra esistente
    ''' </summary>
    ''' <param name="ChiaveListino"></param>
    ''' <param name="Validita"></param>
    ''' <param name="NuovaValiditaDa"></param>
    ''' <param name="NuovaValiditaA"></param>
    ''' <param name="ClasseMerceologica"></param>
    ''' <param name="Marca"></param>
    ''' <param name="FamigliaProd"></param>
    ''' <param name="GruppoProd"></param>
    ''' <param name="DescProdotto"></param>
    ''' <param name="CodiciProdotti"></param>
    ''' <returns>Se non ritorna errori è possibile spostare i prezzi validi nella validità indicata</returns>
    ''' <remarks></remarks>
    Public Function ControllaSpostaValidita(ByRef DBSys As OdbcConnection, _
                                            ByRef DBdata As OdbcConnection, _
                                            ByRef DBDataTran As OdbcTransaction, _
                                            ByVal ChiaveListino As Integer, _
                                            ByVal Validita As Integer, _
                                            ByVal NuovaValiditaDa As Integer, _
                                            ByVal NuovaValiditaA As Integer, _
                                            ByVal ClasseMerceologica As String, _
                                            ByVal Marca As String, _
                                            ByVal FamigliaProd As String, _
                                            ByVal GruppoProd As String, _
                                            ByVal DescProdotto As String, _
                                            ByVal CodiciProdotti As String, ByVal ChiaveTask As Integer, ByRef Count As Integer) As String

        ' Check pass: selects the price-list rows matched by the filters and asks
        ' ControllaValidita whether each row's product and unit of measure can take the range
        ' NuovaValiditaDa..NuovaValiditaA. DBDataTran may be Nothing. Any exception, including a
        ' failed progress write, is logged and turned into "er_ControllaSpostaValidita".
        Try
            Dim gSQL As String
            ' Starts empty so the binding loop below adds no parameters when no product codes are
            ' given.
            Dim CodiciParam() As String = New String() {}

            ' Used only for job-monitor progress writes over DBSys.
            Dim funzPWeb As New FunzioniPegasoWeb(Login)

            ' Rows with NULL or empty DITTA are shared and match together with the rows of the
            ' logged-in company.
            gSQL = "SELECT * FROM vl_listin_prod WHERE " _
                 & "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " _
                 & "CHIAVELISTINO=" & ChiaveListino
            ' Together with the next line, this keeps only rows whose range contains Validita. For
            ' example, Validita 20 matches a row running 10 to 30 but not one running 21 to 30.
            gSQL = gSQL & " AND VALIDITADA<=" & Validita
            gSQL = gSQL & " AND VALIDITAA>=" & Validita
            ' Each optional filter applies only when its trimmed value is non-empty. Appending ""
            ' first turns a Nothing argument into an empty string, so Trim cannot fail.
            If (ClasseMerceologica & "").Trim <> "" Then gSQL = gSQL & " AND CLASSEMERCEOLOGICA='" & Utility.ValidateString((ClasseMerceologica & "").Trim, MatchType.ALL) & "'"
            If (Marca & "").Trim <> "" Then gSQL = gSQL & " AND MARCA='" & Utility.ValidateString((Marca & "").Trim, MatchType.ALL) & "'"
            If (FamigliaProd & "").Trim <> "" Then gSQL = gSQL & " AND FAMIGLIA='" & Utility.ValidateString((FamigliaProd & "").Trim, MatchType.ALL) & "'"
            If (GruppoProd & "").Trim <> "" Then gSQL = gSQL & " AND GRUPPO='" & Utility.ValidateString((GruppoProd & "").Trim, MatchType.ALL) & "'"
            ' Substring match: the value is wrapped in % on both sides, so any description
            ' containing it anywhere is selected.
            If (DescProdotto & "").Trim <> "" Then gSQL = gSQL & " AND DESCPROD like '%" & Utility.ValidateString((DescProdotto & "").Trim, MatchType.ALL) & "%'"
            If (CodiciProdotti & "").Trim <> "" Then
                ' Codes are split on commas without trimming, so "A1, B2" binds "A1" and " B2". A
                ' trailing comma adds an empty code.
                CodiciParam = CodiciProdotti.Split(","c)
                ' One positional marker per code, so three codes give PRODOTTO IN (?,?,?). The
                ' markers and the parameters added below must stay equal in number and in the same
                ' order.
                gSQL = gSQL & " AND PRODOTTO IN (" & String.Join(",", Enumerable.Repeat("?", CodiciParam.Length)) & ")"
            End If

            Dim DBCmd As OdbcCommand = Nothing
            ' When a transaction is given it must be attached, because an ODBC command on a
            ' connection with a pending local transaction cannot run without it.
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(gSQL, DBdata)
            Else
                DBCmd = New OdbcCommand(gSQL, DBdata, DBDataTran)
            End If
            For Each Codice As String In CodiciParam
                ' ODBC ignores the "?" name and binds by position, so only the order of these
                ' calls matters.
                DBCmd.Parameters.AddWithValue("?", Codice)
            Next
            Dim DAd As New OdbcDataAdapter(DBCmd)
            Dim DTb As New DataTable

            ' The whole result is loaded before the loop, so the row count is known for the
            ' progress total.
            DAd.Fill(DTb)
            Dim DRow As DataRow
            For Each DRow In DTb.Rows
                ' Progress is written only when a task key is given. Because Count is ByRef,
                ' successive calls keep counting from where the previous call stopped.
                If ChiaveTask > 0 Then
                    Count = Count + 1
                    ' The text is Count, a dash and twice the row count, since * binds before &.
                    ' With 4 rows the third reports "3-8". A check pass and then a move pass over
                    ' the same rows, sharing one Count that starts at 0, end at "8-8".
                    If funzPWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & DTb.Rows.Count * 2, "") = False Then
#If DEBUG Then
                        ' In debug builds execution breaks into the debugger here, before the
                        ' failure is raised.
                        Stop
#End If
                        ' A failed progress write aborts the whole check through the catch below,
                        ' which returns the generic error code rather than a conflict code.
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If
                ' The row's own product, unit of measure and key are passed. A non-empty result
                ' means the row cannot move; a Nothing result counts as empty because of the
                ' appended "".
                If (ControllaValidita(DBdata, DBDataTran, _
                                      ChiaveListino, DRow.Item("PRODOTTO"), _
                                      NuovaValiditaDa, NuovaValiditaA, _
                                      DRow.Item("UNITAMISURA"), _
                                      DRow.Item("CHIAVE"), False) & "").Trim <> "" Then
#If DEBUG Then
                    Stop
#End If
                    ' Stops at the first conflicting row. Later rows are neither checked nor
                    ' counted.
                    Return "at_validitaspostavalidita"
                End If
            Next
            ' An empty string means every matched row passed, which includes the case where no row
            ' matched at all.
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaSpostaValidita"
        End Try
    End Function

    ''' <summary>
    '''Metodo che sposta la validità di un listino in un’altra esistente con variazione opzionale del prezzo o degli sconti delle righe.
    ''' </summary>
    ''' <param name="ChiaveListino"></param>
    ''' <param name="Validita"></param>
    ''' <param name="NuovaValiditaDa"></param>
    ''' <param name="NuovaValiditaA"></param>
    ''' <param name="VariazionePrezzo"></param>
    ''' <param name="TipoVariazione"></param>
    ''' <param name="Arrotondamento"></param>
    ''' <param name="PosizioneDecimaleArrotondamento"></param>
    ''' <param name="ClasseMerceologica"></param>
    ''' <param name="Marca"></param>
    ''' <param name="FamigliaProd"></param>
    ''' <param name="GruppoProd"></param>
    ''' <param name="DescProdotto"></param>
    ''' <param name="CodiciProdotti"></param>
    ''' <param name="VarSconto1"></param>
    ''' <param name="VarSconto2"></param>
    ''' <param name="VarSconto3"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SpostaValidita(ByVal ChiaveListino As Integer, _
                                   ByVal Validita As Integer, _
                                   ByVal NuovaValiditaDa As Integer, _
                                   ByVal NuovaValiditaA As Integer, _
                                   ByVal VariazionePrezzo As Decimal, _
                                   ByVal TipoVariazione As TipoVariazionePrezzo, _
                                   ByVal Arrotondamento As Arrotondamento, _
                                   ByVal PosizioneDecimaleArrotondamento As Integer, _
                                   ByVal ClasseMerceologica As String, _
                                   ByVal Marca As String, _
                                   ByVal FamigliaProd As String, _
                                   ByVal GruppoProd As String, _
                                   ByVal DescProdotto As String, _
                                   ByVal CodiciProdotti As String, _
                                   ByVal VarSconto1 As Decimal, _
                                   ByVal VarSconto2 As Decimal, _
                                   ByVal VarSconto3 As Decimal, _
                                   ByVal TipoVarSconto As TipoVariazioneSconti, _
                                   ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        ' Self-contained move. It opens both connections and wraps only the company connection in
        ' a transaction, so the price changes are all-or-nothing while DBSys is used outside this
        ' transaction.
        Dim DBSys As New OdbcConnection
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The worker never rolls back. A False result is turned into an exception here so that
            ' the catch rolls back every row already updated.
            If Not SpostaValidita(DBSys, DBdata, DBdataTran, ChiaveListino, Validita, _
                                  NuovaValiditaDa, NuovaValiditaA, _
                                  VariazionePrezzo, TipoVariazione, _
                                  Arrotondamento, PosizioneDecimaleArrotondamento, _
                                  ClasseMerceologica, Marca, FamigliaProd, GruppoProd, _
                                  DescProdotto, CodiciProdotti, VarSconto1, VarSconto2, _
                                  VarSconto3, TipoVarSconto, ChiaveTask, Count) Then
                Throw New Exception("er_SpostaValidita_" & ChiaveListino)
            End If
            ' Reached only after every selected row was updated exactly once.
            DBdataTran.Commit()
            DBSys.Close()
            DBdata.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if the failure came before BeginTransaction, for example
            ' when a connection could not be opened, so there is nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
#If DEBUG Then
            Stop
#End If
            Return False
        Finally
            ' Closes whichever connection is still open on any failure path. After a successful
            ' return both are already closed and these checks do nothing.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    '''Metodo che sposta la validità di un listino in un’altra esistente con variazione opzionale del prezzo o degli sconti delle righe.
    ''' </summary>
    ''' <param name="ChiaveListino"></param>
    ''' <param name="Validita"></param>
    ''' <param name="NuovaValiditaDa"></param>
    ''' <param name="NuovaValiditaA"></param>
    ''' <param name="VariazionePrezzo"></param>
    ''' <param name="TipoVariazione"></param>
    ''' <param name="Arrotondamento"></param>
    ''' <param name="PosizioneDecimaleArrotondamento"></param>
    ''' <param name="ClasseMerceologica"></param>
    ''' <param name="Marca"></param>
    ''' <param name="FamigliaProd"></param>
    ''' <param name="GruppoProd"></param>
    ''' <param name="DescProdotto"></param>
    ''' <param name="CodiciProdotti"></param>
    ''' <param name="VarSconto1"></param>
    ''' <param name="VarSconto2"></param>
    ''' <param name="VarSconto3"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SpostaValidita(ByRef DBSys As OdbcConnection, _
                                   ByRef DBdata As OdbcConnection, _
                                   ByVal ChiaveListino As Integer, _
                                   ByVal Validita As Integer, _
                                   ByVal NuovaValiditaDa As Integer, _
                                   ByVal NuovaValiditaA As Integer, _
                                   ByVal VariazionePrezzo As Decimal, _
                                   ByVal TipoVariazione As TipoVariazionePrezzo, _
                                   ByVal Arrotondamento As Arrotondamento, _
                                   ByVal PosizioneDecimaleArrotondamento As Integer, _
                                   ByVal ClasseMerceologica As String, _
                                   ByVal Marca As String, _
                                   ByVal FamigliaProd As String, _
                                   ByVal GruppoProd As String, _
                                   ByVal DescProdotto As String, _
                                   ByVal CodiciProdotti As String, _
                                   ByVal VarSconto1 As Decimal, _
                                   ByVal VarSconto2 As Decimal, _
                                   ByVal VarSconto3 As Decimal, _
                                    ByVal TipoVarSconto As TipoVariazioneSconti, _
                                   ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean

        ' Variant for callers that own the connections. DBdata must already be open with no
        ' pending transaction, because ODBC does not allow parallel transactions. This method
        ' begins and ends its own transaction but never closes either connection.
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdataTran = DBdata.BeginTransaction()

            If Not SpostaValidita(DBSys, DBdata, DBdataTran, ChiaveListino, Validita, _
                                  NuovaValiditaDa, NuovaValiditaA, _
                                  VariazionePrezzo, TipoVariazione, _
                                  Arrotondamento, PosizioneDecimaleArrotondamento, _
                                  ClasseMerceologica, Marca, FamigliaProd, GruppoProd, _
                                  DescProdotto, CodiciProdotti, VarSconto1, VarSconto2, _
                                VarSconto3, TipoVarSconto, ChiaveTask, Count) Then
                ' The worker reports failure only through False, so throwing here routes it to the
                ' rollback below.
                Throw New Exception("er_SpostaValidita_" & ChiaveListino)
            End If

            DBdataTran.Commit()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Undoes every row the worker updated before it failed. The connections stay open for
            ' the caller.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        End Try
    End Function

    ''' <summary>
    '''Metodo che sposta la validità di un listino in un’altra esistente con variazione opzionale del prezzo o degli sconti delle righe.
    ''' </summary>
    ''' <param name="ChiaveListino"></param>
    ''' <param name="Validita"></param>
    ''' <param name="NuovaValiditaDa"></param>
    ''' <param name="NuovaValiditaA"></param>
    ''' <param name="VariazionePrezzo"></param>
    ''' <param name="TipoVariazione"></param>
    ''' <param name="Arrotondamento"></param>
    ''' <param name="PosizioneDecimaleArrotondamento"></param>
    ''' <param name="ClasseMerceologica"></param>
    ''' <param name="Marca"></param>
    ''' <param name="FamigliaProd"></param>
    ''' <param name="GruppoProd"></param>
    ''' <param name="DescProdotto"></param>
    ''' <param name="CodiciProdotti"></param>
    ''' <param name="VarSconto1"></param>
    ''' <param name="VarSconto2"></param>
    ''' <param name="VarSconto3"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SpostaValidita(ByRef DBSys As OdbcConnection, _
                                   ByRef DBdata As OdbcConnection, _
                                   ByRef DBdataTran As OdbcTransaction, _
                                   ByVal ChiaveListino As Integer, _
                                   ByVal Validita As Integer, _
                                   ByVal NuovaValiditaDa As Integer, _
                                   ByVal NuovaValiditaA As Integer, _
                                   ByVal VariazionePrezzo As Decimal, _
                                   ByVal TipoVariazione As TipoVariazionePrezzo, _
                                   ByVal Arrotondamento As Arrotondamento, _
                                   ByVal PosizioneDecimaleArrotondamento As Integer, _
                                   ByVal ClasseMerceologica As String, _
                                   ByVal Marca As String, _
                                   ByVal FamigliaProd As String, _
                                   ByVal GruppoProd As String, _
                                   ByVal DescProdotto As String, _
                                   ByVal CodiciProdotti As String, _
                                   ByVal VarSconto1 As Decimal, _
                                   ByVal VarSconto2 As Decimal, _
                                   ByVal VarSconto3 As Decimal, _
                                    ByVal TipoVarSconto As TipoVariazioneSconti, _
                                   ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        ' Worker for the move. For each matched row it recomputes the unit price, derives the
        ' three discounts and rewrites the row with the new range. It does not call
        ' ControllaValidita, so overlap checking belongs to ControllaSpostaValidita. It neither
        ' commits nor rolls back, and on any failure it logs and returns False, leaving the
        ' transaction to the caller.
        Try
            Dim funzPWeb As New FunzioniPegasoWeb(Login)

            Dim gSQL As String
            Dim CodiciParam() As String = New String() {}

            Dim Sconto1 As Decimal = 0
            Dim Sconto2 As Decimal = 0
            Dim Sconto3 As Decimal = 0
            Dim PrezzoUnitario As Decimal = 0

            ' Same selection as in ControllaSpostaValidita. The two must stay identical so that
            ' the rows moved are exactly the rows checked.
            gSQL = "SELECT * FROM vl_listin_prod WHERE " _
                 & "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND " _
                 & "CHIAVELISTINO=" & ChiaveListino
            gSQL = gSQL & " AND VALIDITADA<=" & Validita
            gSQL = gSQL & " AND VALIDITAA>=" & Validita
            If (ClasseMerceologica & "").Trim <> "" Then gSQL = gSQL & " AND CLASSEMERCEOLOGICA='" & Utility.ValidateString((ClasseMerceologica & "").Trim, MatchType.ALL) & "'"
            If (Marca & "").Trim <> "" Then gSQL = gSQL & " AND MARCA='" & Utility.ValidateString((Marca & "").Trim, MatchType.ALL) & "'"
            If (FamigliaProd & "").Trim <> "" Then gSQL = gSQL & " AND FAMIGLIA='" & Utility.ValidateString((FamigliaProd & "").Trim, MatchType.ALL) & "'"
            If (GruppoProd & "").Trim <> "" Then gSQL = gSQL & " AND GRUPPO='" & Utility.ValidateString((GruppoProd & "").Trim, MatchType.ALL) & "'"
            If (DescProdotto & "").Trim <> "" Then gSQL = gSQL & " AND DESCPROD like '%" & Utility.ValidateString((DescProdotto & "").Trim, MatchType.ALL) & "%'"
            If (CodiciProdotti & "").Trim <> "" Then
                ' Same unrestricted split as in the check: spaces after commas stay part of each
                ' code.
                CodiciParam = CodiciProdotti.Split(","c)
                gSQL = gSQL & " AND PRODOTTO IN (" & String.Join(",", Enumerable.Repeat("?", CodiciParam.Length)) & ")"
            End If

            ' Unlike the check, this always passes the given transaction, and the update commands
            ' below reuse it.
            Dim DBCmd As New OdbcCommand(gSQL, DBdata, DBdataTran)
            For Each Codice As String In CodiciParam
                DBCmd.Parameters.AddWithValue("?", Codice)
            Next
            Dim DAd As New OdbcDataAdapter(DBCmd)
            Dim DTb As New DataTable

            DAd.Fill(DTb)
            Dim DRow As DataRow
            For Each DRow In DTb.Rows
                ' Same progress scheme as the check pass: Count continues from its incoming value
                ' against a total of twice this row count.
                If ChiaveTask > 0 Then
                    Count = Count + 1
                    If funzPWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & DTb.Rows.Count * 2, "") = False Then
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If

                ' The row's current unit price is passed together with the change, its type, the
                ' rounding mode and the rounding position.
                PrezzoUnitario = CalcolaVariazionePrezzo(TipoVariazione, _
                                                             Arrotondamento, _
                                                             DRow.Item("PREZZOUNITARIO"), _
                                                             VariazionePrezzo, _
                                                             PosizioneDecimaleArrotondamento)
                ' A result of -1 is treated as failure, so -1 can never be written as a price.
                If PrezzoUnitario = -1 Then
#If DEBUG Then
                    Stop
#End If
                    Throw New Exception("er_CalcolaVariazionePrezzo")
                End If

                ' Reset for each row, so a TipoVarSconto other than Aggiungi or Sostituisci writes
                ' 0 to all three discounts instead of carrying values over from the previous row.
                Sconto1 = 0
                Sconto2 = 0
                Sconto3 = 0
                Select Case TipoVarSconto
                    Case TipoVariazioneSconti.Aggiungi
                        ' Aggiungi adds the given amounts to the stored discounts: a stored
                        ' SCONTO1 of 10 with VarSconto1 5 becomes 15. The column is read through
                        ' its string form, so a NULL discount makes the conversion throw and the
                        ' move fail.
                        Sconto1 = Decimal.Parse(DRow.Item("SCONTO1")) + VarSconto1
                        Sconto2 = Decimal.Parse(DRow.Item("SCONTO2")) + VarSconto2
                        Sconto3 = Decimal.Parse(DRow.Item("SCONTO3")) + VarSconto3
                    Case TipoVariazioneSconti.Sostituisci
                        ' Sostituisci overwrites the stored discounts with the given values,
                        ' whatever was there.
                        Sconto1 = VarSconto1
                        Sconto2 = VarSconto2
                        Sconto3 = VarSconto3
                End Select

                ' Rows are read from vl_listin_prod but written to dt_listin_rows, matched by the
                ' row's CHIAVE and the logged-in company.
                gSQL = "UPDATE dt_listin_rows"
                gSQL = gSQL & " SET "
                ' The change time is taken on the database side and the user comes from
                ' Login.Utente.
                gSQL = gSQL & " PWDATA = CURRENT_TIMESTAMP, "
                gSQL = gSQL & " PWUTENTE = '" & Login.Utente & "',"
                ' A NuovaValiditaDa of 0 or less keeps each row's start, while VALIDITAA is always
                ' overwritten. A row running 10 to 30 with 0 and 50 becomes 10 to 50.
                If NuovaValiditaDa > 0 Then gSQL = gSQL & "VALIDITADA=" & NuovaValiditaDa & ","
                gSQL = gSQL & " VALIDITAA=" & NuovaValiditaA & ","
                ' Values are rendered in the current culture and any comma is swapped for a dot so
                ' the SQL literal uses a dot: under an Italian culture 12,5 becomes 12.5.
                ' Decimal's default ToString adds no group separators, so only the decimal comma
                ' is affected.
                gSQL = gSQL & " PREZZOUNITARIO=" & Decimal.Parse(PrezzoUnitario).ToString.Replace(",", ".") & ","
                gSQL = gSQL & " SCONTO1=" & Decimal.Parse(Sconto1).ToString.Replace(",", ".") & ","
                gSQL = gSQL & " SCONTO2=" & Decimal.Parse(Sconto2).ToString.Replace(",", ".") & ","
                gSQL = gSQL & " SCONTO3=" & Decimal.Parse(Sconto3).ToString.Replace(",", ".")
                gSQL = gSQL & " WHERE DITTA='" & Login.Azienda & "'"
                gSQL = gSQL & " AND CHIAVE='" & DRow.Item("CHIAVE") & "'"
                DBCmd = New OdbcCommand(gSQL, DBdata, DBdataTran)
                ' Exactly one row must change. Zero or several rows abort the loop, and the
                ' wrapper overloads then roll back rows already updated in this transaction.
                If DBCmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_spostavalidita")
            Next
            ' Also True when no row matched, in which case nothing was updated.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Metodo che controlla la possibilità di spostare una validità di un listino in un’altra esistente
    ''' </summary>
    ''' <param name="TipoElemento"></param>
    ''' <param name="Magazzino"></param>
    ''' <param name="ClieFatt"></param>
    ''' <param name="Elemento"></param>
    ''' <param name="CateEle"></param>
    ''' <param name="CodAssoc"></param>
    ''' <param name="CodCons"></param>
    ''' <param name="Validita"></param>
    ''' <param name="NuovaValiditaDa"></param>
    ''' <param name="NuovaValiditaA"></param>
    ''' <param name="ClasseMerceologica"></param>
    ''' <param name="Marca"></param>
    ''' <param name="FamigliaProd"></param>
    ''' <param name="GruppoProd"></param>
    ''' <param name="DescProdotto"></param>
    ''' <param name="CodiciProdotti"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaSpostaValiditaMassa(ByVal TipoElemento As String _
                                                 , ByVal Magazzino As String _
                                                 , ByVal ClieFatt As String _
                                                 , ByVal Elemento As String _
                                                 , ByVal CateEle As String _
                                                 , ByVal CodAssoc As String _
                                                 , ByVal CodCons As String _
                                                 , ByVal Validita As Integer _
                                                 , ByVal NuovaValiditaDa As Integer _
                                                 , ByVal NuovaValiditaA As Integer _
                                                 , ByVal ClasseMerceologica As String _
                                                 , ByVal Marca As String _
                                                 , ByVal FamigliaProd As String _
                                                 , ByVal GruppoProd As String _
                                                 , ByVal DescProdotto As String _
                                                 , ByVal CodiciProdotti As String _
                                                 , ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        ' Self-contained bulk check. It opens both connections and a company transaction, then
        ' commits whether the returned string is empty or a code. Only an exception rolls back and
        ' yields "er_ControllaDuplicaValidita".
        Dim DBSys As New OdbcConnection
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim ritorno As String = ControllaSpostaValiditaMassa(DBSys, DBdata, DBdataTran, _
                                                                 TipoElemento, _
                                                                 Magazzino, _
                                                                 ClieFatt, _
                                                                 Elemento, _
                                                                 CateEle, _
                                                                 CodAssoc, _
                                                                 CodCons, _
                                                                 Validita, _
                                                                 NuovaValiditaDa, _
                                                                 NuovaValiditaA, _
                                                                 ClasseMerceologica, _
                                                                 Marca, _
                                                                 FamigliaProd, _
                                                                 GruppoProd, _
                                                                 DescProdotto, _
                                                                 CodiciProdotti, _
                                                                 ChiaveTask, Count)
            ' Commit is reached for any non-throwing return, including a non-empty code from the
            ' check.
            DBdataTran.Commit()
            DBdata.Close()
            DBSys.Close()
            Return ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return "er_ControllaDuplicaValidita"
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the single-list check, with the same product filters, on every price-list header of the
    ''' company (or with no company) whose STATO is NULL or empty and which matches the header
    ''' filters. It returns "" when every list passes, the first failing list's code, or an error
    ''' message.
    ''' </summary>
    Public Function ControllaSpostaValiditaMassa(ByRef DBSys As OdbcConnection _
                                                 , ByRef DBdata As OdbcConnection _
                                                 , ByRef DBDataTran As OdbcTransaction _
                                                 , ByVal TipoElemento As String _
                                                 , ByVal Magazzino As String _
                                                 , ByVal ClieFatt As String _
                                                 , ByVal Elemento As String _
                                                 , ByVal CateEle As String _
                                                 , ByVal CodAssoc As String _
                                                 , ByVal CodCons As String _
                                                 , ByVal Validita As Integer _
                                                 , ByVal NuovaValiditaDa As Integer _
                                                 , ByVal NuovaValiditaA As Integer _
                                                 , ByVal ClasseMerceologica As String _
                                                 , ByVal Marca As String _
                                                 , ByVal FamigliaProd As String _
                                                 , ByVal GruppoProd As String _
                                                 , ByVal DescProdotto As String _
                                                 , ByVal CodiciProdotti As String _
                                                 , ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Try
            Dim gSQL As String
            Dim funzPWeb As New FunzioniPegasoWeb(Login)

            gSQL = "SELECT CHIAVE FROM dt_listin_head "
            gSQL = gSQL _
                  & "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND " _
                  & "(STATO IS NULL OR STATO = '')"
            ' Header filters use LIKE, so any wildcard that reaches the SQL acts as a pattern;
            ' without one, LIKE behaves as equality. Unlike the product filters, these values are
            ' not trimmed before ValidateString.
            If (TipoElemento & "").Trim <> "" Then gSQL = gSQL & " AND TIPOELEMENTO LIKE '" & Utility.ValidateString(TipoElemento, MatchType.ALL) & "'"
            If (Magazzino & "").Trim <> "" Then gSQL = gSQL & " AND MAGAZZINO LIKE '" & Utility.ValidateString(Magazzino, MatchType.ALL) & "'"
            ' Keeps headers whose CODICEELEMENTO is among the an_enti codes whose
            ' CLIENTEFATTURAZIONE equals ClieFatt.
            If (ClieFatt & "").Trim <> "" Then gSQL = gSQL & " AND CODICEELEMENTO IN (SELECT CODICE FROM an_enti WHERE CLIENTEFATTURAZIONE='" & Utility.ValidateString(ClieFatt, MatchType.ALL) & "')"
            If (Elemento & "").Trim <> "" Then gSQL = gSQL & " AND CODICEELEMENTO LIKE '" & Utility.ValidateString(Elemento, MatchType.ALL) & "'"
            If (CateEle & "").Trim <> "" Then gSQL = gSQL & " AND CATEGORIAELEMENTO LIKE '" & Utility.ValidateString(CateEle, MatchType.ALL) & "'"
            If (CodAssoc & "").Trim <> "" Then gSQL = gSQL & " AND ASSOCIAZIONE LIKE '" & Utility.ValidateString(CodAssoc, MatchType.ALL) & "'"
            If (CodCons & "").Trim <> "" Then gSQL = gSQL & " AND CONSORZIO LIKE '" & Utility.ValidateString(CodCons, MatchType.ALL) & "'"

            Dim DBCmd As OdbcCommand
            ' The transaction is optional here just as in the single-list check, and is attached
            ' when given.
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(gSQL, DBdata)
            Else
                DBCmd = New OdbcCommand(gSQL, DBdata, DBDataTran)
            End If
            Dim DAd As New OdbcDataAdapter(DBCmd)
            Dim DTb As New DataTable
            DAd.Fill(DTb)

            Dim DRow As DataRow
            Dim Chiave As Integer = 0
            Dim RitornoControlla As String = ""
            For Each DRow In DTb.Rows
                ' Progress here counts list headers, not price rows: the total is twice the header
                ' count.
                If ChiaveTask > 0 Then
                    Count = Count + 1
                    If funzPWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & DTb.Rows.Count * 2, "") = False Then
#If DEBUG Then
                        Stop
#End If
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If
                ' A header whose CHIAVE is not an integer is skipped without a check. A NULL
                ' becomes "" through the appended "" and is skipped too.
                If Integer.TryParse(DRow.Item("CHIAVE") & "", Chiave) Then
                    ' A task key of 0 disables per-row progress inside the single-list check. The
                    ' literal 0 given for the ByRef Count is a temporary, so the header counter
                    ' here is unaffected.
                    RitornoControlla = ControllaSpostaValidita(DBSys, DBdata, DBDataTran, _
                                                               Chiave, _
                                                               Validita, _
                                                               NuovaValiditaDa, _
                                                               NuovaValiditaA, _
                                                               ClasseMerceologica, _
                                                               Marca, _
                                                               FamigliaProd, _
                                                               GruppoProd, _
                                                               DescProdotto, _
                                                               CodiciProdotti, _
                                                               0, 0)
                    ' The first failing list stops the scan. Its code is thrown so the catch logs
                    ' it and returns it, for example "at_validitaspostavalidita".
                    If RitornoControlla <> "" Then
                        Throw New Exception(RitornoControlla)
                    End If
                End If
            Next

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returns the exception message, which is a code from the single-list check, a
            ' job-monitor code, or a runtime error message.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Metodo che sposta la validità di un listino in un’altra esistente con variazione opzionale del prezzo o degli sconti delle righe.
    ''' </summary>
    ''' <param name="TipoElemento"></param>
    ''' <param name="Magazzino"></param>
    ''' <param name="ClieFatt"></param>
    ''' <param name="Elemento"></param>
    ''' <param name="CateEle"></param>
    ''' <param name="CodAssoc"></param>
    ''' <param name="CodCons"></param>
    ''' <param name="Validita"></param>
    ''' <param name="NuovaValiditaDa"></param>
    ''' <param name="NuovaValiditaA"></param>
    ''' <param name="VariazionePrezzo"></param>
    ''' <param name="TipoVariazione"></param>
    ''' <param name="Arrotondamento"></param>
    ''' <param name="PosizioneDecimaleArrotondamento"></param>
    ''' <param name="ClasseMerceologica"></param>
    ''' <param name="Marca"></param>
    ''' <param name="FamigliaProd"></param>
    ''' <param name="GruppoProd"></param>
    ''' <param name="DescProdotto"></param>
    ''' <param name="CodiciProdotti"></param>
    ''' <param name="VarSconto1"></param>
    ''' <param name="VarSconto2"></param>
    ''' <param name="VarSconto3"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SpostaValiditaMassa(ByVal TipoElemento As String, _
                               ByVal Magazzino As String, _
                               ByVal ClieFatt As String, _
                               ByVal Elemento As String, _
                               ByVal CateEle As String, _
                               ByVal CodAssoc As String, _
                               ByVal CodCons As String, _
                               ByVal Validita As Integer, _
                               ByVal NuovaValiditaDa As Integer, _
                               ByVal NuovaValiditaA As Integer, _
                               ByVal VariazionePrezzo As Decimal, _
                               ByVal TipoVariazione As TipoVariazionePrezzo, _
                               ByVal Arrotondamento As Arrotondamento, _
                               ByVal PosizioneDecimaleArrotondamento As Integer, _
                               ByVal ClasseMerceologica As String, _
                               ByVal Marca As String, _
                               ByVal FamigliaProd As String, _
                               ByVal GruppoProd As String, _
                               ByVal DescProdotto As String, _
                               ByVal CodiciProdotti As String, _
                               ByVal VarSconto1 As Decimal, _
                               ByVal VarSconto2 As Decimal, _
                               ByVal VarSconto3 As Decimal, _
                                ByVal TipoVarSconto As TipoVariazioneSconti, _
                               ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean

        ' Self-contained bulk move. It opens both connections from Login, begins the company
        ' transaction and hands all three to the overload that takes a transaction.
        Dim DBSys As New OdbcConnection
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim retvalue = SpostaValiditaMassa(DBSys, DBData, DBDataTran, _
                                               TipoElemento, _
                                               Magazzino, _
                                               ClieFatt, _
                                               Elemento, _
                                               CateEle, _
                                               CodAssoc, _
                                               CodCons, _
                                               Validita, _
                                               NuovaValiditaDa, _
                                               NuovaValiditaA, _
                                               VariazionePrezzo, _
                                               TipoVariazione, _
                                               Arrotondamento, _
                                               PosizioneDecimaleArrotondamento, _
                                               ClasseMerceologica, _
                                               Marca, _
                                               FamigliaProd, _
                                               GruppoProd, _
                                               DescProdotto, _
                                               CodiciProdotti, _
                                               VarSconto1, _
                                               VarSconto2, _
                                               VarSconto3, _
                                               TipoVarSconto, _
                                               ChiaveTask, Count)
            ' The commit happens whenever the delegated call returns without throwing, whatever
            ' value it returns. Only an exception leads to the rollback below.
            DBDataTran.Commit()
            DBData.Close()
            DBSys.Close()
            Return retvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
#If DEBUG Then
            Stop
#End If
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Variant for callers with open connections. It begins its own transaction on DBData, which
    ''' must be open with none pending, delegates, then commits or rolls back, leaving both
    ''' connections open.
    ''' </summary>
    Public Function SpostaValiditaMassa(ByRef DBSys As OdbcConnection, ByRef DBData As OdbcConnection, _
                            ByVal TipoElemento As String, _
                            ByVal Magazzino As String, _
                            ByVal ClieFatt As String, _
                            ByVal Elemento As String, _
                            ByVal CateEle As String, _
                            ByVal CodAssoc As String, _
                            ByVal CodCons As String, _
                            ByVal Validita As Integer, _
                            ByVal NuovaValiditaDa As Integer, _
                            ByVal NuovaValiditaA As Integer, _
                            ByVal VariazionePrezzo As Decimal, _
                            ByVal TipoVariazione As TipoVariazionePrezzo, _
                            ByVal Arrotondamento As Arrotondamento, _
                            ByVal PosizioneDecimaleArrotondamento As Integer, _
                            ByVal ClasseMerceologica As String, _
                            ByVal Marca As String, _
                            ByVal FamigliaProd As String, _
                            ByVal GruppoProd As String, _
                            ByVal DescProdotto As String, _
                            ByVal CodiciProdotti As String, _
                            ByVal VarSconto1 As Decimal, _
                            ByVal VarSconto2 As Decimal, _
                            ByVal VarSconto3 As Decimal, _
                            ByVal TipoVarSconto As TipoVariazioneSconti, _
                            ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean

        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBDataTran = DBData.BeginTransaction
            Dim retvalue = SpostaValiditaMassa(DBSys, DBData, DBDataTran, _
                                               TipoElemento, _
                                               Magazzino, _
                                               ClieFatt, _
                                               Elemento, _
                                               CateEle, _
                                               CodAssoc, _
                                               CodCons, _
                                               Validita, _
                                               NuovaValiditaDa, _
                                               NuovaValiditaA, _
                                               VariazionePrezzo, _
                                               TipoVariazione, _
                                               Arrotondamento, _
                                               PosizioneDecimaleArrotondamento, _
                                               ClasseMerceologica, _
                                               Marca, _
                                               FamigliaProd, _
                                               GruppoProd, _
                                               DescProdotto, _
                                               CodiciProdotti, _
                                               VarSconto1, _
                                               VarSconto2, _
                                               VarSconto3, TipoVarSconto, ChiaveTask, Count)
            ' As in the self-contained variant, any non-throwing return of the delegated call is
            ' committed.
            DBDataTran.Commit()
            Return retvalue

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback applies only when an exception escaped the delegated call or the commit
            ' itself.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Return False
        End Try
    End Function

End Class
