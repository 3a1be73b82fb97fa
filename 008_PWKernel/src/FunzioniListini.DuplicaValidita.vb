' Copies price-list rows from one validity period into a new one, checks beforehand whether the
' target period is already taken, and moves validity in bulk across many price lists. The
' parameterless-connection entry points open the system database (`DBSys`) and the company
' database (`DBData`). They start a transaction on the company database and hand both to the
' overloads that do the work, then commit or roll back. Both the copy and the check select the
' same rows from `vl_listin_prod`: the rows of one list that are active at `Validita`, narrowed by
' product filters. When `ChiaveTask` is positive, progress is written to the job monitor on
' `DBSys`, and the caller-owned `Count` keeps growing across calls. Failures are logged and
' surface as `False` or as an `er_` code string, never as an exception.
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniProsp
Imports PWKernel.FunzioniGenerali
Imports PWKernel.FunzioniTurni
Imports Ionic.Zip
Imports CommonFunction
Imports PWKernel.FunzioniPegasoWeb
Imports PWKernel.FunzioniFatturaPASmart
Imports PWKernel.FunzioniFatturaPALibera
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.GestioneProvvigioni

Partial Public Class FunzioniListini

    ''' <summary>
    ''' Runs `SpostaValidita` on every list head that matches the element filters, all inside the
    ''' caller's connections and transaction. The method never commits or rolls back, so the caller
    ''' decides what happens to the changes made before a failure. Returns `False` as soon as any
    ''' list fails.
    ''' </summary>
    Function SpostaValiditaMassa( _
ByRef DBSys As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
ByVal TipoElemento As String, ByVal Magazzino As String, ByVal ClieFatt As String, ByVal Elemento As String, ByVal CateEle As String, ByVal CodAssoc As String, ByVal CodCons As String, _
ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As TipoVariazionePrezzo, _
ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, _
ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal, ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As TipoVariazioneSconti, _
ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim ST As String
            ST = "SELECT CHIAVE FROM dt_listin_head "
            ' Lists with a null or empty `DITTA` are shared and match any logged-in company. Only
            ' heads with no `STATO` value are processed.
            ST = ST & "WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' Appending `""` turns `Nothing` into an empty string, so a missing filter is skipped.
            ' Filters use `LIKE`, so callers may pass `%` patterns as well as exact codes.
            If (TipoElemento & "").Trim <> "" Then
                ST = ST & " AND TIPOELEMENTO LIKE '" & Utility.ValidateString(TipoElemento) & "'"
            End If
            If (Magazzino & "").Trim <> "" Then
                ST = ST & " AND MAGAZZINO LIKE '" & Utility.ValidateString(Magazzino) & "'"
            End If
            If (ClieFatt & "").Trim <> "" Then
                ' The billing-client filter keeps lists whose element code belongs to an entity in
                ' `an_enti` that has that billing client.
                ST = ST & " AND CODICEELEMENTO IN (SELECT CODICE FROM an_enti WHERE CLIENTEFATTURAZIONE='" & Utility.ValidateString(ClieFatt) & "')"
            End If
            If (Elemento & "").Trim <> "" Then
                ST = ST & " AND CODICEELEMENTO LIKE '" & Utility.ValidateString(Elemento) & "'"
            End If
            If (CateEle & "").Trim <> "" Then
                ST = ST & " AND CATEGORIAELEMENTO LIKE '" & Utility.ValidateString(CateEle) & "'"
            End If
            If (CodAssoc & "").Trim <> "" Then
                ST = ST & " AND ASSOCIAZIONE LIKE '" & Utility.ValidateString(CodAssoc) & "'"
            End If
            If (CodCons & "").Trim <> "" Then
                ST = ST & " AND CONSORZIO LIKE '" & Utility.ValidateString(CodCons) & "'"
            End If
            Dim DTCmd As Odbc.OdbcCommand
            ' When the connection holds a pending transaction, the command must be enlisted in it,
            ' or ADO.NET refuses to run it. The same query therefore works with or without a
            ' transaction.
            If DBDataTran Is Nothing Then
                DTCmd = New Odbc.OdbcCommand(ST, DBData)
            Else
                DTCmd = New Odbc.OdbcCommand(ST, DBData, DBDataTran)
            End If
            Dim DTAdp As New Odbc.OdbcDataAdapter(DTCmd)
            Dim DTRows As New DataTable
            ' `Fill` loads every key before the loop starts. That makes the row count known for
            ' progress, and it leaves no open reader on `DBData` while `SpostaValidita` runs its
            ' own commands on the same connection.
            DTAdp.Fill(DTRows)
            Dim DTEnum As IEnumerator = DTRows.Rows.GetEnumerator()
            ' Reused across rows. If `TryParse` fails it resets to 0, but that row is skipped
            ' anyway.
            Dim Chiave As Integer = 0
            While DTEnum.MoveNext
                If ChiaveTask > 0 Then
                    Count = Count + 1
                    ' The progress text is "count-total", with the total set to twice the number
                    ' of heads. For example, with 5 heads and `Count` entering at 0, the third
                    ' head reports "3-10". A failed monitor update aborts the whole run.
                    If Not FunzioniPW.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & (DTRows.Rows.Count * 2), "") Then
                        Throw New Exception("er_aggJobMonitorState_" & ChiaveTask)
                    End If
                End If
                ' Progress is counted before this parse, so a head whose `CHIAVE` is not an
                ' integer still advances `Count` but is otherwise skipped silently.
                If Integer.TryParse(DTEnum.Current("CHIAVE") & "", Chiave) Then
                    ' Trailing zeros are passed here instead of `ChiaveTask` and `Count`, so only
                    ' this loop reports progress, once per list head.
                    If Not SpostaValidita( _
    DBSys, DBData, DBDataTran, Chiave, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, _
    ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, CodiciProdotti, _
    VarSconto1, VarSconto2, VarSconto3, TipoVarSconto, 0, 0) Then
                        Throw New Exception("er_spostavalidita_" & Chiave)
                    End If
                End If
            End While
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for the overlap check. It opens both databases and runs the check
    ''' inside a transaction, which it commits even though the check only reads. The result is `""`
    ''' when the new period is free, `at_validitaspostavalidita` when at least one product already
    ''' has validity there, and `er_ControllaDuplicaValidita` on any error.
    ''' </summary>
    Function ControllaDuplicaValidita( _
    ByVal ChiaveListino As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
    ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, _
    ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Dim DBSys As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is started only after both connections open. If opening fails,
            ' `DBDataTran` stays `Nothing` and the rollback below is skipped.
            DBDataTran = DBData.BeginTransaction
            Dim ret As String = ControllaDuplicaValidita(DBSys, DBData, DBDataTran, ChiaveListino, Validita, NuovaValiditaDa, NuovaValiditaA, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, CodiciProdotti, ChiaveTask, Count)
            DBDataTran.Commit()
            DBData.Close()
            DBSys.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rolls back only if the transaction was actually begun. The `Finally` block then
            ' closes whichever connections are still open, whether the method returned normally or
            ' took this path.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return "er_ControllaDuplicaValidita"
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
    ''' Checks, inside the caller's connections, whether any row that `DuplicaValidita` would copy
    ''' already has validity between `NuovaValiditaDa` and `NuovaValiditaA`. It stops at the first
    ''' product that conflicts. Any other outcome yields `""`, including a filter set that selects
    ''' no rows.
    ''' </summary>
    Function ControllaDuplicaValidita( _
ByRef DBSys As odbc.OdbcConnection, ByRef DBdata As odbc.OdbcConnection, ByRef DBDataTran As odbc.OdbcTransaction, _
    ByVal ChiaveListino As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
    ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, _
                                    ByVal chiaveTask As Integer, ByRef Count As Integer) As String
        Try
            Dim FunzioniGen As New FunzioniProdotti(Login)
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim ST As String = ""
            ' Same selection as the copy below: rows of one list whose inclusive range
            ' `VALIDITADA`..`VALIDITAA` contains `Validita`. Keeping the two queries identical
            ' makes the check cover exactly the rows that would be duplicated.
            ST = "SELECT * FROM vl_listin_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVELISTINO=" & ChiaveListino
            ST = ST & " AND VALIDITADA<=" & Validita
            ST = ST & " AND VALIDITAA>=" & Validita

            If (ClasseMerceologica & "").Trim <> "" Then
                ST = ST & " AND CLASSEMERCEOLOGICA='" & Utility.ValidateString((ClasseMerceologica & "").Trim) & "'"
            End If
            If (Marca & "").Trim <> "" Then
                ST = ST & " AND MARCA='" & Utility.ValidateString((Marca & "").Trim) & "'"
            End If
            If (FamigliaProd & "").Trim <> "" Then
                ST = ST & " AND FAMIGLIA='" & Utility.ValidateString((FamigliaProd & "").Trim) & "'"
            End If
            If (GruppoProd & "").Trim <> "" Then
                ST = ST & " AND GRUPPO='" & Utility.ValidateString((GruppoProd & "").Trim) & "'"
            End If
            If (DescProdotto & "").Trim <> "" Then
                ' The description filter is a substring match. Trimmed "vite" matches any
                ' description containing it.
                ST = ST & " AND DESCPROD like '%" & Utility.ValidateString((DescProdotto & "").Trim) & "%'"
            End If
            If (CodiciProdotti & "").Trim <> "" Then
                ' `CodiciProdotti` is a comma-separated list. "A1,B2" becomes `PRODOTTO IN
                ' ('A1','B2')`. Spaces are not trimmed, so "A1, B2" looks for " B2".
                ST = ST & " AND PRODOTTO IN ('" & CodiciProdotti.Replace("'", "''").Replace(",", "','") & "')"
            End If
            Dim DTCmd As odbc.OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DTCmd = New odbc.OdbcCommand(ST, DBdata)
            Else
                DTCmd = New odbc.OdbcCommand(ST, DBdata, DBDataTran)
            End If
            Dim DTAdp As New odbc.OdbcDataAdapter(DTCmd)
            Dim DTRows As New DataTable
            DTAdp.Fill(DTRows)
            Dim DTEnum As IEnumerator = DTRows.Rows.GetEnumerator()
            While DTEnum.MoveNext

                If chiaveTask > 0 Then
                    Count = Count + 1
                    ' Here the total is the plain row count, so 4 rows starting from `Count` 0
                    ' report "1-4" through "4-4" if no conflict stops the loop earlier.
                    If Not FunzioniPW.aggJobMonitorState(DBSys, chiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & DTRows.Rows.Count, "") Then
                        Throw New Exception("er_aggJobMonitorState_" & chiaveTask)
                    End If
                End If
                ' Controllo se c'è una validita nel periodo interessato
                If (ControllaValidita(DBdata, DBDataTran, ChiaveListino, DTEnum.Current("PRODOTTO"), NuovaValiditaDa, NuovaValiditaA, DTEnum.Current("UNITAMISURA"), 0, False) & "").Trim <> "" Then
                    Return "at_validitaspostavalidita"
                End If
            End While
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDuplicaValidita"
        End Try
    End Function

    ''' <summary>
    ''' Standalone duplication. It opens both databases, runs the copy in one transaction, and
    ''' commits only if every row was inserted. Any failure rolls everything back, so the new period
    ''' gets either all selected rows or none of them.
    ''' </summary>
    Function DuplicaValidita(ByVal ChiaveListino As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
    ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
    ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, _
    ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal, ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As TipoVariazioneSconti, _
    ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Dim DBSys As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner method reports failure by returning `False` rather than throwing.
            ' Converting that into an exception sends it through the same rollback path as real
            ' errors.
            If Not DuplicaValidita(DBSys, DBData, DBDataTran, ChiaveListino, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, CodiciProdotti, VarSconto1, VarSconto2, VarSconto3, TipoVarSconto, ChiaveTask, Count) Then
                Throw New Exception("er_DuplicaValidita_" & ChiaveListino)
            End If
            DBDataTran.Commit()
            DBData.Close()
            DBSys.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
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
    ''' Variant for callers that already hold open connections. It starts and owns its own
    ''' transaction on `DBdata`, so `DBdata` must be open with no transaction pending, because ODBC
    ''' connections do not allow a second one. The connections are left open for the caller.
    ''' </summary>
    Function DuplicaValidita(ByRef DBSys As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveListino As Integer, ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
    ByVal VariazionePrezzo As Decimal, ByVal TipoVariazione As TipoVariazionePrezzo, ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
    ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, _
    ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal, ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As TipoVariazioneSconti, _
    ByVal ChiaveTask As Integer, ByRef Count As Integer) As Boolean
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBDataTran = DBdata.BeginTransaction
            If Not DuplicaValidita(DBSys, DBdata, DBDataTran, ChiaveListino, Validita, NuovaValiditaDa, NuovaValiditaA, VariazionePrezzo, TipoVariazione, Arrotondamento, PosizioneDecimaleArrotondamento, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, CodiciProdotti, VarSconto1, VarSconto2, VarSconto3, TipoVarSconto, ChiaveTask, Count) Then
                Throw New Exception("er_DuplicaValidita_" & ChiaveListino)
            End If
            DBDataTran.Commit()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Core copy. It selects the same rows as the check, then inserts one new row per selected row
    ''' for the period `NuovaValiditaDa`..`NuovaValiditaA`. The unit price is recalculated, and
    ''' discounts are either added to or replaced. Scale, quantity, commissions and
    ''' unconditional-discount fields are copied unchanged. It neither commits nor rolls back: the
    ''' caller's transaction decides.
    ''' </summary>
    Function DuplicaValidita(ByRef DBSys As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, _
                             ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveListino As Integer, _
                             ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, _
                             ByVal NuovaValiditaA As Integer, ByVal VariazionePrezzo As Decimal, _
                             ByVal TipoVariazione As TipoVariazionePrezzo, _
                             ByVal Arrotondamento As Arrotondamento, ByVal PosizioneDecimaleArrotondamento As Integer, _
                             ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, _
                             ByVal VarSconto1 As Decimal, ByVal VarSconto2 As Decimal, ByVal VarSconto3 As Decimal, ByVal TipoVarSconto As TipoVariazioneSconti, _
                             ByVal chiaveTask As Integer, ByRef Count As Integer) As Boolean
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim NuovoPrezzoUnitario As Decimal = 0
            Dim NuovoSconto1 As Decimal = 0
            Dim NuovoSconto2 As Decimal = 0
            Dim NuovoSconto3 As Decimal = 0

            Dim ST As String = ""
            ST = "SELECT * FROM vl_listin_prod WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVELISTINO=" & ChiaveListino
            ST = ST & " AND VALIDITADA<=" & Validita
            ST = ST & " AND VALIDITAA>=" & Validita

            If (ClasseMerceologica & "").Trim <> "" Then
                ST = ST & " AND CLASSEMERCEOLOGICA='" & Utility.ValidateString((ClasseMerceologica & "").Trim) & "'"
            End If
            If (Marca & "").Trim <> "" Then
                ST = ST & " AND MARCA='" & Utility.ValidateString((Marca & "").Trim) & "'"
            End If
            If (FamigliaProd & "").Trim <> "" Then
                ST = ST & " AND FAMIGLIA='" & Utility.ValidateString((FamigliaProd & "").Trim) & "'"
            End If
            If (GruppoProd & "").Trim <> "" Then
                ST = ST & " AND GRUPPO='" & Utility.ValidateString((GruppoProd & "").Trim) & "'"
            End If
            If (DescProdotto & "").Trim <> "" Then
                ST = ST & " AND DESCPROD like '%" & Utility.ValidateString((DescProdotto & "").Trim) & "%'"
            End If
            If (CodiciProdotti & "").Trim <> "" Then
                ST = ST & " AND PRODOTTO IN ('" & CodiciProdotti.Replace("'", "''").Replace(",", "','") & "')"
            End If

            ' The command is always bound to `DBdataTran`, so this overload expects to run inside
            ' the transaction the wrappers opened.
            Dim DTCmd = New odbc.OdbcCommand(ST, DBdata, DBdataTran)
            Dim DTAdp As New odbc.OdbcDataAdapter(DTCmd)
            Dim DTRows As New DataTable
            DTAdp.Fill(DTRows)
            Dim DTEnum As IEnumerator = DTRows.Rows.GetEnumerator()
            While DTEnum.MoveNext

                If chiaveTask > 0 Then
                    Count = Count + 1
                    If Not FunzioniPW.aggJobMonitorState(DBSys, chiaveTask, FunzioniPegasoWeb.jobsState.inCorso, Count & "-" & DTRows.Rows.Count, "") Then
                        Throw New Exception("er_aggJobMonitorState_" & chiaveTask)
                    End If
                End If
                ' `CalcolaVariazionePrezzo` receives the stored unit price together with the
                ' variation type, amount and rounding settings. A result of exactly -1 is treated
                ' as failure and aborts the copy.
                NuovoPrezzoUnitario = CalcolaVariazionePrezzo(TipoVariazione, Arrotondamento, DTEnum.Current("PREZZOUNITARIO"), VariazionePrezzo, PosizioneDecimaleArrotondamento)
                If (NuovoPrezzoUnitario = -1) Then
                    Throw New Exception("er_CalcolaVariazionePrezzo")
                End If
                ' Discounts are reset on every row, so a `TipoVarSconto` that matches neither case
                ' writes zero discounts instead of the previous row's values.
                NuovoSconto1 = 0
                NuovoSconto2 = 0
                NuovoSconto3 = 0
                Select Case TipoVarSconto
                    Case TipoVariazioneSconti.Aggiungi
                        ' Adding applies the change to each discount separately. A stored
                        ' `SCONTO1` of 10 with `VarSconto1` 5 becomes 15. A null discount column
                        ' cannot be converted to a string for `Decimal.Parse`, so the conversion
                        ' throws and the whole copy stops.
                        NuovoSconto1 = Decimal.Parse(DTEnum.Current("SCONTO1")) + VarSconto1
                        NuovoSconto2 = Decimal.Parse(DTEnum.Current("SCONTO2")) + VarSconto2
                        NuovoSconto3 = Decimal.Parse(DTEnum.Current("SCONTO3")) + VarSconto3
                    Case TipoVariazioneSconti.Sostituisci
                        ' Replacing ignores the stored discounts and writes the three given values
                        ' as they are, including zeros.
                        NuovoSconto1 = VarSconto1
                        NuovoSconto2 = VarSconto2
                        NuovoSconto3 = VarSconto3
                End Select
                ' The new row keeps the source list key, product, unit and scale data and changes
                ' only the period, price and discounts. A return value of zero or less is treated
                ' as a failed insert.
                If InserisciRiga_Dati(DBdata, DBdataTran, DTEnum.Current("CHIAVELISTINO"), DTEnum.Current("PRODOTTO"), NuovaValiditaDa, NuovaValiditaA,
                                      DTEnum.Current("UNITAMISURA"), DTEnum.Current("NUMEROSCAGLIONE"), DTEnum.Current("QUANTITASCAGLIONE"), NuovoPrezzoUnitario,
                                      NuovoSconto1, NuovoSconto2, NuovoSconto3, DTEnum.Current("PROVVIGIONEAGENTE"), DTEnum.Current("PROVVIGIONECAPOZONA"),
                                      DTEnum.Current("PROVVIGIONENEGOZIO"), DTEnum.Current("SCONTOINCONDIZIONATO"), DTEnum.Current("NONCONSIDERARESCONTOINCONDIZIONATO")) <= 0 Then
                    Throw New Exception("er_InserisciRiga_Dati")
                End If
            End While
            ' Reached only after every selected row was inserted. No matching rows also returns
            ' `True`, with nothing inserted.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone entry point for the bulk overlap check. It passes the element filters and product
    ''' filters to the overload that takes connections, inside one transaction that it commits
    ''' afterward. On error it rolls back and returns `er_ControllaDuplicaValidita`, the same code
    ''' the single-list check uses.
    ''' </summary>
    Function ControllaDuplicaValiditaMassa(ByVal TipoElemento As String, ByVal Magazzino As String, ByVal ClieFatt As String, ByVal Elemento As String, ByVal CateEle As String, ByVal CodAssoc As String, ByVal CodCons As String, _
    ByVal Validita As Integer, ByVal NuovaValiditaDa As Integer, ByVal NuovaValiditaA As Integer, _
    ByVal ClasseMerceologica As String, ByVal Marca As String, ByVal FamigliaProd As String, ByVal GruppoProd As String, ByVal DescProdotto As String, ByVal CodiciProdotti As String, _
    ByVal ChiaveTask As Integer, ByRef Count As Integer) As String
        Dim DBSys As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The result string from the inner call is returned unchanged after the commit, so
            ' callers see the same `""` or `at_` and `er_` codes as from the single-list check.
            Dim ret As String = ControllaDuplicaValiditaMassa(DBSys, DBData, DBDataTran, TipoElemento, Magazzino, ClieFatt, Elemento, CateEle, CodAssoc, CodCons, Validita, NuovaValiditaDa, NuovaValiditaA, ClasseMerceologica, Marca, FamigliaProd, GruppoProd, DescProdotto, CodiciProdotti, ChiaveTask, Count)
            DBDataTran.Commit()
            DBSys.Close()
            DBData.Close()
            Return ret
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return "er_ControllaDuplicaValidita"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBSys.State <> ConnectionState.Closed Then
                DBSys.Close()
            End If
        End Try
    End Function

End Class
