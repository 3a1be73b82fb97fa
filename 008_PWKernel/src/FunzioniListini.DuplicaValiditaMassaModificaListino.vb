' Holds the bulk and single-list maintenance routines for price lists stored in dt_listin_head and
' dt_listin_rows. The bulk routines build one header query from optional filters and then call
' ControllaDuplicaValidita or DuplicaValidita for each matching header. When ChiaveTask is
' positive they report progress to the job monitor through the ByRef Count. Overloads without
' connection arguments open the company database, start a transaction, call the overload that
' takes connection and transaction, commit on success and roll back on failure. The inner
' overloads log exceptions and turn them into a False or message return instead of rethrowing, so
' the outer wrapper decides whether to commit.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Returns "" when every matching header passes ControllaDuplicaValidita, otherwise the message
    ''' of the first failure, since that message is thrown and then returned by the Catch. Count is
    ''' only incremented, never reset, so a caller can keep a running tally across calls: entering
    ''' with Count 5 and three headers reports "6-3", "7-3" and "8-3". The total after the dash is
    ''' only this query's row count.
    ''' </summary>
    Public Function ControllaDuplicaValiditaMassa(ByRef DBSys As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal TipoElemento As String, ByVal Magazzino As String, ByVal ClieFatt As String, ByVal Elemento As String, ByVal CateEle As String, ByVal CodAssoc As String, ByVal CodCons As String, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Try
            ' This instance is used only to push progress to the job monitor over DBSys.
            Dim FP As New PWKernel.FunzioniPegasoWeb(Login)

            Dim SQLstring As String = "SELECT CHIAVE FROM dt_listin_head "
            ' Headers qualify when they have no company or the logged company, and when STATO is
            ' null or empty; each filter below is then ANDed on.
            SQLstring += "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + Login.Azienda + "') AND (STATO IS NULL OR STATO = '')"
            ' Each filter is added only when its argument is non-blank after trimming; If(x, "")
            ' lets Nothing count as blank, so passing Nothing for every filter selects all
            ' qualifying headers.
            If (If(TipoElemento, "")).Trim <> "" Then SQLstring += " AND TIPOELEMENTO LIKE '" + Utility.ValidateString(TipoElemento, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            If (If(Magazzino, "")).Trim <> "" Then SQLstring += " AND MAGAZZINO LIKE '" + Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            ' Unlike the other filters, the billing customer is matched with equality inside a
            ' subquery on an_enti, which selects headers whose element code belongs to an entity
            ' with that billing customer.
            If (If(ClieFatt, "")).Trim <> "" Then SQLstring += " AND CODICEELEMENTO IN (SELECT CODICE FROM an_enti WHERE CLIENTEFATTURAZIONE='" + Utility.ValidateString(ClieFatt, TelnoVan.TelnoVan.MatchType.allwaysLike) + "')"
            If (If(Elemento, "")).Trim <> "" Then SQLstring += " AND CODICEELEMENTO LIKE '" + Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            If (If(CateEle, "")).Trim <> "" Then SQLstring += " AND CATEGORIAELEMENTO LIKE '" + Utility.ValidateString(CateEle, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            If (If(CodAssoc, "")).Trim <> "" Then SQLstring += " AND ASSOCIAZIONE LIKE '" + Utility.ValidateString(CodAssoc, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            If (If(CodCons, "")).Trim <> "" Then SQLstring += " AND CONSORZIO LIKE '" + Utility.ValidateString(CodCons, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"

            Dim sqlComm As Odbc.OdbcCommand = Nothing
            ' An ODBC command on a connection with a pending local transaction must carry that
            ' transaction, so the command is enlisted whenever one is supplied.
            If DBDataTran Is Nothing Then
                sqlComm = New Odbc.OdbcCommand(SQLstring, DBdata)
            Else
                sqlComm = New Odbc.OdbcCommand(SQLstring, DBdata, DBDataTran)
            End If

            Dim Dap As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(sqlComm)
            Dim Dt As DataTable = New DataTable
            ' All keys are read into memory before any header is processed, so work done in the
            ' loop does not disturb the enumeration.
            Dap.Fill(Dt)
            Dim en As IEnumerator = Dt.Rows.GetEnumerator()
            Dim ChiaveIntero As Integer = 0
            Dim ret As String = ""
            Do While en.MoveNext()
                If ChiaveTask > 0 Then
                    Count += 1
                    ' A failed progress update is treated like a processing error and stops the
                    ' loop.
                    If Not FP.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & Dt.Rows.Count, "") Then Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                End If
                ' Appending "" turns a DBNull key into an empty string, so TryParse fails and that
                ' row is skipped instead of aborting the batch.
                If Integer.TryParse(en.Current("CHIAVE") & "", ChiaveIntero) Then
                    ret = ControllaDuplicaValidita(DBSys, DBdata, DBDataTran, ChiaveIntero, Validita, NuovaValiditaDa, NuovaValiditaA, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, CodiciProdotti, 0, 0)
                    ' Any non-empty message stops the scan at this header; the remaining headers
                    ' are not checked.
                    If Not ret = "" Then Throw New Exception(ret)
                End If
            Loop

            Return ""
        Catch ex As Exception
            ' The logged exception's message is the returned value, so callers can only tell
            ' success from failure by comparing against "".
            Utility.LogRecord(ex, Login.Utente)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' This overload owns both connections. It opens DBdata and runs the whole batch in one
    ''' transaction, so either every header is updated or none is. DBSys only receives its
    ''' connection string here and is passed on unopened.
    ''' </summary>
    Public Function DuplicaValiditaMassa(ByVal TipoElemento As String, ByVal Magazzino As String, ByVal ClieFatt As String, ByVal Elemento As String, ByVal CateEle As String, ByVal CodAssoc As String, ByVal CodCons As String,
                                        ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo,
                                        ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, ByVal ClasseMerceologica As String, ByVal Marca As String,
                                        ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal,
                                        ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As TipoVariazioneSconti, ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Dim DBSys As New Odbc.OdbcConnection
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction()

            Dim ris As Boolean = DuplicaValiditaMassa(DBSys, DBdata, DBDataTran, TipoElemento, Magazzino, ClieFatt, Elemento, CateEle, CodAssoc, CodCons,
                                                      Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento,
                                                      PosizioneDecimaleArrotondamento, ClasseMerceologica, Marca, FamigliaProd, GruppoProd,
                                                      DescProdotto, CodiciProdotti, VarSconto1, VarSconto2, VarSconto3, TipoVarSconto, ChiaveTask, Count)

            ' The inner overload reports failure as False rather than throwing, so it is turned
            ' into an exception here to reach the rollback.
            If Not ris Then Throw New Exception("er_DuplicaValiditaMassa")
            DBDataTran.Commit()

            DBdata.Close()
            DBSys.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A null transaction means the failure happened before BeginTransaction, so there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            ' These closes matter on the failure path; after a successful Close the state check
            ' skips them.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses connections the caller owns and leaves them open. DBData must already be open, because
    ''' BeginTransaction is called on it directly. Commit or rollback still happens here, so the
    ''' caller must not have its own transaction pending on DBData.
    ''' </summary>
    Public Function DuplicaValiditaMassa(ByRef DBSys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByVal TipoElemento As String, ByVal Magazzino As String, ByVal ClieFatt As String, ByVal Elemento As String, ByVal CateEle As String, ByVal CodAssoc As String, ByVal CodCons As String,
                                        ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo,
                                        ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, ByVal ClasseMerceologica As String, ByVal Marca As String,
                                        ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal,
                                        ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As TipoVariazioneSconti, ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean

        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDataTran = DBData.BeginTransaction()
            Dim ris As Boolean = DuplicaValiditaMassa(DBSys, DBData, DBDataTran, TipoElemento, Magazzino, ClieFatt, Elemento, CateEle, CodAssoc, CodCons,
                                                      Validita,
                                                      NuovaValiditaDa, NuovaValiditaA,
                                                      VariazionePrezzo, TipoVariazione,
                                                      Arrotondamento, PosizioneDecimaleArrotondamento, ClasseMerceologica, Marca, FamigliaProd, GruppoProd,
                                                      DescProdotto, CodiciProdotti, VarSconto1, VarSconto2, VarSconto3, TipoVarSconto, ChiaveTask, Count)
            If Not ris Then Throw New Exception("er_DuplicaValiditaMassa")
            DBDataTran.Commit()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Core bulk loop. It selects headers with the same filters as ControllaDuplicaValiditaMassa
    ''' and calls DuplicaValidita for each, passing price variation, rounding and discount variation
    ''' through unchanged. It never commits or rolls back: on the first failing header it returns
    ''' False and leaves earlier headers' changes inside DBDataTran for the caller to discard.
    ''' </summary>
    Public Function DuplicaValiditaMassa(ByRef DBSys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal TipoElemento As String, ByVal Magazzino As String, ByVal ClieFatt As String, ByVal Elemento As String, ByVal CateEle As String, ByVal CodAssoc As String, ByVal CodCons As String,
                                        ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As FunzioniListini.TipoVariazionePrezzo,
                                        ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, ByVal ClasseMerceologica As String, ByVal Marca As String,
                                        ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal,
                                        ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As TipoVariazioneSconti, ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Try

            Dim FP As New PWKernel.FunzioniPegasoWeb(Login)

            Dim SQLstring As String = "SELECT CHIAVE FROM dt_listin_head "
            SQLstring += "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" + Login.Azienda + "') AND (STATO IS NULL OR STATO = '')"
            If (If(TipoElemento, "")).Trim <> "" Then SQLstring += " AND TIPOELEMENTO LIKE '" + Utility.ValidateString(TipoElemento, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            If (If(Magazzino, "")).Trim <> "" Then SQLstring += " AND MAGAZZINO LIKE '" + Utility.ValidateString(Magazzino, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            If (If(ClieFatt, "")).Trim <> "" Then SQLstring += " AND CODICEELEMENTO IN (SELECT CODICE FROM an_enti WHERE CLIENTEFATTURAZIONE='" + Utility.ValidateString(ClieFatt, TelnoVan.TelnoVan.MatchType.allwaysLike) + "')"
            If (If(Elemento, "")).Trim <> "" Then SQLstring += " AND CODICEELEMENTO LIKE '" + Utility.ValidateString(Elemento, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            If (If(CateEle, "")).Trim <> "" Then SQLstring += " AND CATEGORIAELEMENTO LIKE '" + Utility.ValidateString(CateEle, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            If (If(CodAssoc, "")).Trim <> "" Then SQLstring += " AND ASSOCIAZIONE LIKE '" + Utility.ValidateString(CodAssoc, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"
            If (If(CodCons, "")).Trim <> "" Then SQLstring += " AND CONSORZIO LIKE '" + Utility.ValidateString(CodCons, TelnoVan.TelnoVan.MatchType.allwaysLike) + "'"

            ' The command is created with or without DBDataTran for the same reason as in
            ' ControllaDuplicaValiditaMassa.
            Dim sqlComm As Odbc.OdbcCommand
            If DBDataTran Is Nothing Then
                sqlComm = New Odbc.OdbcCommand(SQLstring, DBData)
            Else
                sqlComm = New Odbc.OdbcCommand(SQLstring, DBData, DBDataTran)
            End If

            Dim Dap As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(sqlComm)
            Dim Dt As DataTable = New DataTable
            Dap.Fill(Dt)
            Dim en As IEnumerator = Dt.Rows.GetEnumerator()
            Dim ChiaveIntero As Integer = 0

            Do While en.MoveNext()
                ' Progress is reported before the header is processed, so a failure leaves the
                ' monitor showing the count of the header that failed.
                If ChiaveTask > 0 Then
                    Count += 1
                    If Not FP.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & Dt.Rows.Count, "") Then Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                End If
                If Integer.TryParse(en.Current("CHIAVE") & "", ChiaveIntero) Then
                    ' The header key is put in the exception text, so the log shows which list
                    ' stopped the batch.
                    If Not DuplicaValidita(DBSys, DBData, DBDataTran, ChiaveIntero, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, CodiciProdotti, VarSconto1, VarSconto2, VarSconto3, TipoVarSconto, 0, 0) Then Throw New Exception("er_spostavalidita_" & ChiaveIntero)
                End If
            Loop

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the transactional overload in its own connection and transaction; the header update
    ''' and any row discount folding commit or roll back together.
    ''' </summary>
    Public Function ModificaListino(ByVal ChiaveListino As Integer, ByVal Descrizione As String, ByVal CodiceListino As String, ByVal speciale As Boolean, ByVal PMV As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DataTran = DBdata.BeginTransaction()
            If Not ModificaListino(DBdata, DataTran, ChiaveListino, Descrizione, CodiceListino, speciale, PMV) Then Throw New Exception("er_CreaListino")
            DataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DataTran IsNot Nothing Then DataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates a header's description, code and flags inside the caller's transaction and stamps
    ''' PWDATA, PWUTENTE and PWPROGRAMMA with the current time, user and program.
    ''' </summary>
    Public Function ModificaListino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveListino As Integer, ByVal Descrizione As String, ByVal CodiceListino As String, ByVal speciale As Boolean, ByVal PMV As Boolean) As Boolean
        Try

            Dim L As Listino = RecuperaInformazioniListino(DBdata, DBdataTran, ChiaveListino)
            ' A key that is not positive means no header was found for ChiaveListino.
            If Not L.Chiave > 0 Then Throw New Exception("er_recuperaInformazioniListino")
            ' Rows are rewritten only when PMV goes from off to on: the discounts are folded into
            ' the prices before the flag is saved. Turning the flag off, or keeping it on, leaves
            ' the rows untouched.
            If Not L.PrezzoMinimoVendita AndAlso PMV Then
                If Not ApplicaScontiRighe(DBdata, DBdataTran, ChiaveListino) Then Throw New Exception("er_applicaSconti_" & ChiaveListino)
            End If

            Dim SQLstring = "UPDATE dt_listin_head"
            SQLstring += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLstring += " PWUTENTE='" + Login.Utente + "',"
            SQLstring += " PWPROGRAMMA='" + Login.ApplicazioneDelTab + "',"
            SQLstring += " DESCRIZIONE='" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.allwaysLike) & "',"
            SQLstring += " CODICE='" & Utility.ValidateString(CodiceListino, TelnoVan.TelnoVan.MatchType.allwaysLike) & "',"
            ' The boolean flags are stored as integers through Utility.Convert_BooleanToInt.
            SQLstring += " SPECIALE=" & Utility.Convert_BooleanToInt(speciale) & ","
            SQLstring += " PREZZOMINIMOVENDITA=" & Utility.Convert_BooleanToInt(PMV)
            SQLstring += " WHERE CHIAVE=" & ChiaveListino
            Dim Comm As New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            ' Exactly one header must be updated, so a missing key fails the edit here.
            If Not Comm.ExecuteNonQuery() = 1 Then Throw New Exception("er_update_dt_listin_head_" & ChiaveListino)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Folds each row's three discounts into its unit price and then zeroes them. The discounts
    ''' compound: a price of 100 with SCONTO1 10 and SCONTO2 5 becomes 100 × 0.90 × 0.95 = 85.50.
    ''' </summary>
    Private Function ApplicaScontiRighe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveListino As Integer) As Boolean
        Try
            Dim SQLstring = "UPDATE dt_listin_rows"
            SQLstring += " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLstring += " PWUTENTE='" + Login.Utente + "',"
            SQLstring += " PWPROGRAMMA='" + Login.ApplicazioneDelTab + "',"
            ' The price is assigned before the discounts are reset in the same SET list, so even
            ' engines that apply assignments left to right compute it from the original discounts.
            SQLstring += " PREZZOUNITARIO=PREZZOUNITARIO*(1-(SCONTO1/100))*(1-(SCONTO2/100))*(1-(SCONTO3/100)),"
            SQLstring += " SCONTO1=0,"
            SQLstring += " SCONTO2=0,"
            SQLstring += " SCONTO3=0"
            SQLstring += " WHERE CHIAVELISTINO=" & ChiaveListino
            Dim Comm As New Odbc.OdbcCommand(SQLstring, DBdata, DBdataTran)
            ' Zero affected rows is accepted, so a list without rows passes.
            If Comm.ExecuteNonQuery() < 0 Then Throw New Exception("er_update_dt_listin_rows_" & ChiaveListino)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, so all row deletions and the header deletion
    ''' commit or roll back together.
    ''' </summary>
    Public Function EliminaListino(ByVal ChiaveListino As Integer, ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal Famiglia As String, ByVal Gruppo As String, ByVal DescProdotto As String, ByVal Validita As Integer, ByVal RiallineaLisitniProdDaGriglia As Boolean) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DataTran = DBdata.BeginTransaction()
            If Not EliminaListino(DBdata, DataTran, ChiaveListino, ClasseMerceologica, Marca, Famiglia, Gruppo, DescProdotto, Validita, RiallineaLisitniProdDaGriglia) Then Throw New Exception("er_EliminaListino_" & ChiaveListino)
            DataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DataTran IsNot Nothing Then DataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a list's rows, filtered by product attributes and a validity value, and deletes the
    ''' header only when no filter is given and Validita is 0. Deletion goes row by row through
    ''' EliminaRiga, and any failed row aborts with False, leaving the caller's transaction to be
    ''' rolled back.
    ''' </summary>
    Public Function EliminaListino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveListino As Integer, ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal Famiglia As String, ByVal Gruppo As String, ByVal DescProdotto As String, ByVal Validita As Integer, ByVal RiallineaLisitniProdDaGriglia As Boolean) As Boolean
        Try

            ' This local FP is the product helper, unlike the job-monitor helper of the same name
            ' in the bulk methods.
            Dim FP As New FunzioniProdotti(Login)

            ' righe listino
            Dim Righe As ArrayList = RecuperaRighe(DBdata, DBdataTran, ChiaveListino, False)

            ' Each row is first marked for deletion or keeping, then deleted immediately if
            ' marked.
            For Each R As Scaglione In Righe
                Dim delRow As Boolean = False
                If (If(ClasseMerceologica, "")).Trim = "" AndAlso (If(Marca, "")).Trim = "" AndAlso (If(Famiglia, "")).Trim = "" AndAlso (If(Gruppo, "")).Trim = "" AndAlso (If(DescProdotto, "")).Trim = "" Then
                    ' With no product filters, Validita 0 deletes every row; otherwise a row goes
                    ' only if its range contains Validita. With Validita 5, a row valid 1–10 is
                    ' deleted and a row valid 6–10 is kept.
                    delRow = If(Validita > 0, R.ValiditaDa <= Validita AndAlso R.ValiditaA >= Validita, True)
                Else
                    ' With product filters, the row starts as deletable and every filter that
                    ' fails to match clears the flag, so all given filters must match.
                    delRow = True
                    ' The product is loaded per row; a blank Codice on the result is treated as
                    ' "not found", and such rows are always kept.
                    Dim P As FunzioniProdotti.Prodotto = FP.PrelevaProdotto(DBdata, DBdataTran, R.Prodotto, False, False)
                    If (If(P.Codice, "")).Trim <> "" Then
                        ' Attribute filters compare trimmed values exactly and are case-sensitive.
                        If (If(ClasseMerceologica, "")).Trim <> "" AndAlso ((If(ClasseMerceologica, "")).Trim <> (If(P.ClasseMerceologica, "")).Trim) Then delRow = False
                        If (If(Marca, "")).Trim <> "" AndAlso ((If(Marca, "")).Trim <> (If(P.Marca, "")).Trim) Then delRow = False
                        If (If(Famiglia, "")).Trim <> "" AndAlso ((If(Famiglia, "")).Trim <> (If(P.Famiglia, "")).Trim) Then delRow = False
                        If (If(Gruppo, "")).Trim <> "" AndAlso ((If(Gruppo, "")).Trim <> (If(P.Gruppo, "")).Trim) Then delRow = False
                        ' The description filter is a case-insensitive substring test: "bolt"
                        ' matches "Hex Bolt M8".
                        If (If(DescProdotto, "")).Trim <> "" AndAlso Not P.Descrizione.ToLower.Contains(DescProdotto.ToLower) Then delRow = False
                    Else
                        delRow = False
                    End If
                    ' The validity range test applies on top of the product filters, with the same
                    ' rule as the unfiltered branch.
                    If Validita > 0 Then
                        If R.ValiditaDa > Validita OrElse R.ValiditaA < Validita Then
                            delRow = False
                        End If
                    End If
                End If
                If delRow Then
                    ' RiallineaLisitniProdDaGriglia is passed through unchanged to each row
                    ' deletion.
                    If Not EliminaRiga(DBdata, DBdataTran, R.Chiave, RiallineaLisitniProdDaGriglia) Then Throw New Exception("er_EliminaRiga_" & R.Chiave)
                End If
            Next

            ' The header is removed only on an unfiltered, unrestricted delete; a filtered delete
            ' keeps the header even if it removes every row.
            If (If(ClasseMerceologica, "")).Trim = "" AndAlso (If(Marca, "")).Trim = "" AndAlso (If(Famiglia, "")).Trim = "" AndAlso (If(Gruppo, "")).Trim = "" AndAlso (If(DescProdotto, "")).Trim = "" AndAlso Validita = 0 Then
                ' testata listino
                Dim WhereClause As New System.Collections.Specialized.StringCollection
                WhereClause.Add("CHIAVE=" & ChiaveListino)
                ' DeleteRecord must report exactly one deleted header, or the whole operation
                ' fails.
                If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_listin_head", WhereClause, True) = 1 Then Throw New Exception("er_DeleteRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and delegates to the nine-argument overload with
    ''' Nothing and False. The check's message is returned as is, and "er_controllovalidita" is
    ''' returned only when an exception escapes.
    ''' </summary>
    Public Function ControllaValidita(ByVal ChiaveListino As Integer, ByVal Prodotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal UnitaMisura As String, Optional ByVal ChiaveRiga As Integer = 0) As String
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ret As String = ControllaValidita(DBdata, Nothing, ChiaveListino, Prodotto, ValiditaDa, ValiditaA, UnitaMisura, ChiaveRiga, False)
            DBdata.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllovalidita"
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same check on a connection the caller has already opened, still without a transaction. The
    ''' connection is left open, and exceptions are logged and mapped to "er_controllovalidita".
    ''' </summary>
    Public Function ControllaValidita(ByRef DBData As Odbc.OdbcConnection, ByVal ChiaveListino As Integer, ByVal Prodotto As String, ByVal ValiditaDa As Integer, ByVal ValiditaA As Integer, ByVal UnitaMisura As String, Optional ByVal ChiaveRiga As Integer = 0) As String
        Try
            Return ControllaValidita(DBData, Nothing, ChiaveListino, Prodotto, ValiditaDa, ValiditaA, UnitaMisura, ChiaveRiga, False)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllovalidita"
        End Try
    End Function

End Class
