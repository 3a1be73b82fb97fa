' Reads and changes exclusions of cash-flow records, each exclusion valid over a range of integer
' dates. Every operation has a public wrapper that opens a connection from Login.DBAziendaString
' and calls an overload taking that connection and an optional transaction. A middle overload
' passes Nothing as the transaction. Failures are logged through Utility.LogRecord and come back
' as Nothing, stResult.ERROR or False rather than as exceptions. Exclude and include both look up
' the base record by key and then run the same toggle, IncludiEscludiRecordCashflow, inside one
' transaction that the outer wrapper commits or rolls back.
Imports System.Math
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCashflow

    ''' <summary> Recupera una lista di periodi di esclusione associata ad un record </summary>
    Public Function RecuperaListaPeriodiEsclusioneRecordDaRecord(ByVal ObjRecordEscl As EsclusioneRecordCashflow) As List(Of PeriodoEsclusione)
        ' The connection is created before the Try so that the Finally block can still inspect its
        ' state after an error.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' No transaction is started here, so the read runs directly on the open connection.
            Dim DBTran As Odbc.OdbcTransaction = Nothing
            'Wait all'inizio possibile commit
            Dim tmp_List As List(Of PeriodoEsclusione) = RecuperaListaPeriodiEsclusioneRecordDaRecord(DBData, DBTran, ObjRecordEscl)
            ' A Nothing result means the inner overload has already logged its error; throwing
            ' sends control to the Catch, which logs it again and returns Nothing.
            If tmp_List Is Nothing Then Throw New Exception("RecuperaListaPeriodiEsclusioneRecordDaRecord")
            ' Closing here covers the success path; the Finally check covers every exit that skips
            ' this line.
            DBData.Close()
            Return tmp_List
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closing only when the state is not Closed avoids a second Close after the success
            ' path has already closed the connection.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same query without a transaction: Nothing is passed as the transaction to the full overload.
    ''' </summary>
    Public Function RecuperaListaPeriodiEsclusioneRecordDaRecord(ByRef DBData As Odbc.OdbcConnection,
                                                ByVal ObjRecordEscl As EsclusioneRecordCashflow) As List(Of PeriodoEsclusione)
        Try
            Return RecuperaListaPeriodiEsclusioneRecordDaRecord(DBData, Nothing, ObjRecordEscl)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one PeriodoEsclusione per distinct ChiaveEsclusione among the dt_cashflow_escl rows
    ''' whose identifying columns all equal those of ObjRecordEscl. Rows that share a key are merged
    ''' so that missing start or end dates are filled in from later rows.
    ''' </summary>
    Public Function RecuperaListaPeriodiEsclusioneRecordDaRecord(ByRef DBData As Odbc.OdbcConnection,
                                                                 ByRef DBDataTran As Odbc.OdbcTransaction,
                                                                 ByVal ObjRecordEscl As EsclusioneRecordCashflow) As List(Of PeriodoEsclusione)
        Try
            Dim DicoTmp As New Dictionary(Of Integer, PeriodoEsclusione)
            ' String fields are trimmed, a Nothing value becomes an empty string, and each value
            ' passes through Utility.ValidateSQL before it is quoted. Decimals are rounded to 6
            ' places away from zero, and any comma in the text is replaced with a dot. For
            ' example, Cambio 1.23456789 becomes 1.234568, and a comma-decimal culture that prints
            ' "1,234568" still yields the literal 1.234568. ORDER BY CHIAVEESCLUSIONE makes rows
            ' with the same key arrive one after another.
            Dim sSQL As String = "SELECT * FROM dt_cashflow_escl" &
                                " WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") &
                                " AND ENTUSC = " & ObjRecordEscl.EntUsc &
                                " AND CONTO = '" & Utility.ValidateSQL(If(ObjRecordEscl.Conto, "").Trim) & "'" &
                                " AND TIPOCONTO = '" & Utility.ValidateSQL(If(ObjRecordEscl.TipoConto, "").Trim) & "'" &
                                " AND DATA = " & ObjRecordEscl.Data &
                                " AND SETTIMANA = " & ObjRecordEscl.Settimana &
                                " AND ANNO = " & ObjRecordEscl.Anno &
                                " AND MESE = " & ObjRecordEscl.Mese &
                                " AND TRIMESTRE = " & ObjRecordEscl.Trimestre &
                                " AND VALUTA = '" & Utility.ValidateSQL(If(ObjRecordEscl.Valuta, "").Trim) & "'" &
                                " AND CAMBIO = " & Round(ObjRecordEscl.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") &
                                " AND RESIDUO = " & Round(ObjRecordEscl.Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") &
                                " AND RESIDUOVA = " & Round(ObjRecordEscl.ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") &
                                " AND KDOC = " & ObjRecordEscl.KDoc &
                                " AND NUMDOC = '" & Utility.ValidateSQL(If(ObjRecordEscl.NumDoc, "").Trim) & "'" &
                                " AND DATADOC = " & ObjRecordEscl.DataDoc &
                                " AND NOTA = '" & Utility.ValidateSQL(If(ObjRecordEscl.Nota, "").Trim) & "'" &
                                " AND RATE = '" & Utility.ValidateSQL(If(ObjRecordEscl.Rate, "").Trim) & "'" &
                                " AND BANCAAPP = '" & Utility.ValidateSQL(If(ObjRecordEscl.BancaApp, "").Trim) & "'" &
                                " AND TIPOCALCOLO = " & ObjRecordEscl.TipoCalcolo &
                                " ORDER BY CHIAVEESCLUSIONE"
            Dim EnumDicoRows As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, sSQL, TimeSpan.Zero)
            ' A Nothing enumerator is treated as a failure, and the SQL text goes into the logged
            ' message.
            If EnumDicoRows Is Nothing Then Throw New Exception("er_GetIEnumerator " & sSQL)
            Do While EnumDicoRows.MoveNext
                ' Each row is turned into an exclusion record and then into a period, so the merge
                ' below works on period fields only.
                Dim ObjEsclusione As EsclusioneRecordCashflow = RiempiStrutturaEsclusioneRecordCashflow(EnumDicoRows)
                Dim PeriodoEsclusione As PeriodoEsclusione = PeriodoEsclusione.FromEsclusione(ObjEsclusione)
                ' The first row seen for a key is stored unchanged and becomes the base that later
                ' rows can only complete.
                If Not DicoTmp.ContainsKey(PeriodoEsclusione.ChiaveEsclusione) Then
                    DicoTmp.Add(PeriodoEsclusione.ChiaveEsclusione, PeriodoEsclusione)
                Else
                    Dim PeriodoEsclusioneExistent As PeriodoEsclusione = DicoTmp(PeriodoEsclusione.ChiaveEsclusione)
                    ' A later row never overwrites a valid date, it only fills one that is
                    ' missing. For example, if one row for key 5 carries only a start date and
                    ' another carries only an end date, the result for key 5 has both bounds.
                    If Not (Utility.IsDate(PeriodoEsclusioneExistent.DataInizioEsclusione)) _
                        AndAlso (Utility.IsDate(PeriodoEsclusione.DataInizioEsclusione)) Then
                        PeriodoEsclusioneExistent.DataInizioEsclusione = PeriodoEsclusione.DataInizioEsclusione
                    End If
                    If Not (Utility.IsDate(PeriodoEsclusioneExistent.DataFineEsclusione)) _
                        AndAlso (Utility.IsDate(PeriodoEsclusione.DataFineEsclusione)) Then
                        PeriodoEsclusioneExistent.DataFineEsclusione = PeriodoEsclusione.DataFineEsclusione
                    End If
                    ' Writing the merged value back keeps the change whether PeriodoEsclusione is
                    ' a class or a structure.
                    DicoTmp(PeriodoEsclusione.ChiaveEsclusione) = PeriodoEsclusioneExistent
                End If
            Loop

            ' When no rows match, the result is an empty list, not Nothing.
            Return DicoTmp.Values.ToList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals failure and so stays distinct from the empty list returned when
            ' nothing matches.
            Return Nothing
        End Try
    End Function

    ''' <summary> Verificare se un record di Info Primanota che viene inviato a cashflow è stato escluso. </summary>
    Public Function ControllaEsclusioneRecord(
                                ByVal EntUsc As InpOut, ByVal CodGruppo As String, ByVal Conto As String,
                                ByVal TipoConto As String, ByVal Data As Integer, ByVal Settimana As Integer,
                                ByVal Mese As Integer, ByVal Trimestre As Trimestre, ByVal Anno As Integer,
                                ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Residuo As Decimal,
                                ByVal ResiduoVA As Decimal, ByVal KDoc As Integer, ByVal NumDoc As String,
                                ByVal DataDoc As Integer, ByVal Nota As String, ByVal Rate As String,
                                ByVal BancaApp As String, ByVal TipoCalcolo As TipoCalc, ByVal CentroDiCosto As String,
                                ByVal VoceDiCosto As String, ByVal DataEsclusione As Integer) As stResult
        ' Same open/delegate/close pattern as the list reader: ERROR is logged and returned, while
        ' TROVATO or NON_TROVATO pass through unchanged.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBTran As Odbc.OdbcTransaction = Nothing
            'Wait all'inizio possibile commit
            Dim tmpRes As stResult = ControllaEsclusioneRecord(DBData, DBTran, EntUsc, CodGruppo, Conto, TipoConto, Data, Settimana, Mese, Trimestre,
                                                            Anno, Valuta, Cambio, Residuo, ResiduoVA, KDoc, NumDoc, DataDoc, Nota, Rate,
                                                            BancaApp, TipoCalcolo, CentroDiCosto, VoceDiCosto, DataEsclusione)
            ' Only ERROR is turned into an exception, so a normal not-found result is returned as
            ' a value.
            If tmpRes = stResult.ERROR Then Throw New Exception("er_ControllaEsclusioneRecord")
            DBData.Close()
            Return tmpRes
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ERROR
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary> Verificare se un record di Info Primanota che viene inviato a cashflow è stato escluso. </summary>
    Public Function ControllaEsclusioneRecord(ByRef DBData As Odbc.OdbcConnection,
                                ByVal EntUsc As InpOut, ByVal CodGruppo As String, ByVal Conto As String,
                                ByVal TipoConto As String, ByVal Data As Integer, ByVal Settimana As Integer,
                                ByVal Mese As Integer, ByVal Trimestre As Trimestre, ByVal Anno As Integer,
                                ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Residuo As Decimal,
                                ByVal ResiduoVA As Decimal, ByVal KDoc As Integer, ByVal NumDoc As String,
                                ByVal DataDoc As Integer, ByVal Nota As String, ByVal Rate As String,
                                ByVal BancaApp As String, ByVal TipoCalcolo As TipoCalc, ByVal CentroDiCosto As String,
                                ByVal VoceDiCosto As String, ByVal DataEsclusione As Integer) As stResult
        Try
            ' Runs the check without a transaction by passing Nothing.
            Return ControllaEsclusioneRecord(DBData, Nothing, EntUsc, CodGruppo, Conto, TipoConto, Data, Settimana, Mese, Trimestre,
                                                            Anno, Valuta, Cambio, Residuo, ResiduoVA, KDoc, NumDoc, DataDoc, Nota, Rate,
                                                            BancaApp, TipoCalcolo, CentroDiCosto, VoceDiCosto, DataEsclusione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ERROR
        End Try
    End Function

    ''' <summary> Verificare se un record di Info Primanota che viene inviato a cashflow è stato escluso. </summary>
    Public Function ControllaEsclusioneRecord(ByRef DBData As Odbc.OdbcConnection,
                                ByRef DBDataTran As Odbc.OdbcTransaction,
                                ByVal EntUsc As InpOut, ByVal CodGruppo As String, ByVal Conto As String,
                                ByVal TipoConto As String, ByVal Data As Integer, ByVal Settimana As Integer,
                                ByVal Mese As Integer, ByVal Trimestre As Trimestre, ByVal Anno As Integer,
                                ByVal Valuta As String, ByVal Cambio As Decimal, ByVal Residuo As Decimal,
                                ByVal ResiduoVA As Decimal, ByVal KDoc As Integer, ByVal NumDoc As String,
                                ByVal DataDoc As Integer, ByVal Nota As String, ByVal Rate As String,
                                ByVal BancaApp As String, ByVal TipoCalcolo As TipoCalc, ByVal CentroDiCosto As String,
                                ByVal VoceDiCosto As String, ByVal DataEsclusione As Integer) As stResult
        Try
            ' The loose parameters are packed into a RecordCashflow so that a single query builder
            ' serves both forms of the call. CodGruppo, CentroDiCosto and VoceDiCosto are copied
            ' in, but the query below does not filter on them.
            Dim ObjRecord As New RecordCashflow
            With ObjRecord
                .EntUsc = EntUsc
                .CodGruppo = CodGruppo
                .Conto = Conto
                .TipoConto = TipoConto
                .Data = Data
                .Settimana = Settimana
                .Mese = Mese
                .Trimestre = Trimestre
                .Anno = Anno
                .Valuta = Valuta
                .Cambio = Cambio
                .Residuo = Residuo
                .ResiduoVA = ResiduoVA
                .KDoc = KDoc
                .NumDoc = NumDoc
                .DataDoc = DataDoc
                .Nota = Nota
                .Rate = Rate
                .BancaApp = BancaApp
                .TipoCalcolo = TipoCalcolo
                .CentroDiCosto = CentroDiCosto
                .VoceDiCosto = VoceDiCosto
            End With
            Return ControllaEsclusioneRecord(DBData, DBDataTran, ObjRecord, DataEsclusione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ERROR
        End Try
    End Function

    ''' <summary> Verificare se un record di Info Primanota è stato escluso. </summary>
    Public Function ControllaEsclusioneRecord(ByVal ObjRecord As RecordCashflow, ByVal DataEsclusione As Integer) As stResult
        ' Record-based entry point; it opens and closes its own connection and reports failure as
        ' stResult.ERROR.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBTran As Odbc.OdbcTransaction = Nothing
            'Wait all'inizio possibile commit
            Dim tmpRes As stResult = ControllaEsclusioneRecord(DBData, DBTran, ObjRecord, DataEsclusione)
            ' ERROR goes to the Catch and is logged there, which keeps the error path identical to
            ' the other wrappers.
            If tmpRes = stResult.ERROR Then Throw New Exception("er_ControllaEsclusioneRecord")
            DBData.Close()
            Return tmpRes
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ERROR
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary> Verificare se un record di Info Primanota è stato escluso. </summary>
    Public Function ControllaEsclusioneRecord(ByRef DBData As Odbc.OdbcConnection,
                                              ByVal ObjRecord As RecordCashflow, ByVal DataEsclusione As Integer) As stResult
        Try
            ' Passes Nothing as the transaction to the full overload.
            Return ControllaEsclusioneRecord(DBData, Nothing, ObjRecord, DataEsclusione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ERROR
        End Try
    End Function

    ''' <summary> Verificare se un record di Info Primanota è stato escluso. </summary>
    Public Function ControllaEsclusioneRecord(ByRef DBData As Odbc.OdbcConnection,
                                             ByRef DBDataTran As Odbc.OdbcTransaction,
                                ByVal ObjRecord As RecordCashflow, ByVal DataEsclusione As Integer) As stResult
        Try
            ' Counts vl_cashflow_escl rows that match the record on the same columns as the list
            ' query and whose window covers DataEsclusione. The start bound is inclusive and the
            ' end bound exclusive, and a NULL bound leaves that side open. For example, with
            ' INIZIO 100 and FINE 200, DataEsclusione values 100 and 199 match but 200 does not.
            ' With a NULL start and FINE 200, the value 50 matches. A row whose bounds are both
            ' NULL fits none of the three branches and is not counted.
            Dim SQL As String = "SELECT COUNT(*)" &
                                " FROM vl_cashflow_escl WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") &
                                " AND ENTUSC = " & ObjRecord.EntUsc &
                                " AND CONTO = '" & Utility.ValidateSQL(If(ObjRecord.Conto, "").Trim) & "'" &
                                " AND TIPOCONTO = '" & Utility.ValidateSQL(If(ObjRecord.TipoConto, "").Trim) & "'" &
                                " AND DATA = " & ObjRecord.Data &
                                " AND SETTIMANA = " & ObjRecord.Settimana &
                                " AND ANNO = " & ObjRecord.Anno &
                                " AND MESE = " & ObjRecord.Mese &
                                " AND TRIMESTRE = " & ObjRecord.Trimestre &
                                " AND VALUTA = '" & Utility.ValidateSQL(If(ObjRecord.Valuta, "").Trim) & "'" &
                                " AND CAMBIO = " & Round(ObjRecord.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") &
                                " AND RESIDUO = " & Round(ObjRecord.Residuo, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") &
                                " AND RESIDUOVA = " & Round(ObjRecord.ResiduoVA, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") &
                                " AND KDOC = " & ObjRecord.KDoc &
                                " AND NUMDOC = '" & Utility.ValidateSQL(If(ObjRecord.NumDoc, "").Trim) & "'" &
                                " AND DATADOC = " & ObjRecord.DataDoc &
                                " AND NOTA = '" & Utility.ValidateSQL(If(ObjRecord.Nota, "").Trim) & "'" &
                                " AND RATE = '" & Utility.ValidateSQL(If(ObjRecord.Rate, "").Trim) & "'" &
                                " AND BANCAAPP = '" & Utility.ValidateSQL(If(ObjRecord.BancaApp, "").Trim) & "'" &
                                " AND TIPOCALCOLO = " & ObjRecord.TipoCalcolo &
                                " AND (" &
                                "     (INIZIOESCLUSIONE <= " & DataEsclusione & " AND FINEESCLUSIONE > " & DataEsclusione & ") " &
                                " OR (INIZIOESCLUSIONE IS NULL AND FINEESCLUSIONE > " & DataEsclusione & ") " &
                                " OR (INIZIOESCLUSIONE <= " & DataEsclusione & " AND FINEESCLUSIONE IS NULL) " &
                                ")"
            'Devo trovare quella con data di esclusione compresa in intervallo già presente
            'Oppure devo trovare quella che esclude in avanti dalla data di esclusione
            'Oppure quella che esclude fino alla data di esclusione
            Dim DBCommand As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' Any count above zero means the record is excluded on that date; zero gives
            ' NON_TROVATO.
            Dim MyRes As stResult = If(DBCommand.ExecuteScalar > 0, stResult.TROVATO, stResult.NON_TROVATO)
            Return MyRes
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.ERROR
        End Try
    End Function

    ''' <summary> Esclude un record di info primanota per un certo periodo di esclusione </summary>
    Public Function EscludiRecordCashflow(ByVal Chiave As Integer, ByVal DataEsclusione As Integer) As Boolean
        ' The connection and the transaction are declared outside the Try so that the Catch can
        ' roll back and the Finally can close.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' One transaction covers the lookup, the insert or delete, and the update made by the
            ' toggle, so these either all commit or all roll back.
            DBDataTran = DBData.BeginTransaction
            ' A False result from the inner overload becomes an exception that leads to the
            ' rollback.
            If EscludiRecordCashflow(DBData, DBDataTran, Chiave, DataEsclusione) = False Then
                Throw New Exception("er_EscludiRecordCashflow_" & Chiave & "_" & DataEsclusione)
            Else
                DBDataTran.Commit()
            End If
            DBData.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if Open failed before BeginTransaction, so the
            ' rollback is skipped in that case.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary> Esclude un record di info primanota per un certo periodo di esclusione </summary>
    Public Function EscludiRecordCashflow(ByRef DBData As Odbc.OdbcConnection,
                                          ByRef DBDataTran As Odbc.OdbcTransaction,
                                          ByVal Chiave As Integer, ByVal DataEsclusione As Integer) As Boolean
        Try
            ' The base record is loaded inside the caller's transaction, and a Chiave of zero or
            ' less is treated as not found.
            Dim ObjRecordBase As RecordCashflow = RecuperaRecordCashflow(DBData, DBDataTran, Chiave)
            If ObjRecordBase.Chiave <= 0 Then Throw New Exception("er_RecuperaRecordCashflow_" & Chiave)
            ' Escludi = True is passed to the shared toggle; only this flag distinguishes exclude
            ' from include.
            Return IncludiEscludiRecordCashflow(DBData, DBDataTran, ObjRecordBase, True, DataEsclusione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary> Includi di nuovo un record di info primanota per un certo periodo di esclusione </summary>
    Public Function IncludiRecordCashflow(ByVal Chiave As Integer, ByVal DataEsclusione As Integer) As Boolean
        ' Mirrors the exclude wrapper: it owns the connection and the transaction, commits on
        ' success and rolls back on any failure.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' A False result becomes an exception, which makes the Catch roll back everything
            ' written through this transaction.
            If IncludiRecordCashflow(DBData, DBDataTran, Chiave, DataEsclusione) = False Then
                Throw New Exception("er_IncludiRecordCashflow_" & Chiave & "_" & DataEsclusione)
            Else
                DBDataTran.Commit()
            End If
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary> Includi di nuovo un record di info primanota per un certo periodo di esclusione </summary>
    Public Function IncludiRecordCashflow(ByRef DBData As Odbc.OdbcConnection,
                                          ByRef DBDataTran As Odbc.OdbcTransaction,
                                          ByVal Chiave As Integer, ByVal DataEsclusione As Integer) As Boolean
        Try
            ' The same key lookup as the exclude path, with the same rule that a Chiave of zero or
            ' less means not found.
            Dim ObjRecordBase As RecordCashflow = RecuperaRecordCashflow(DBData, DBDataTran, Chiave)
            If ObjRecordBase.Chiave <= 0 Then Throw New Exception("er_RecuperaRecordCashflow_" & Chiave)
            ' Escludi = False goes to the same toggle used by the exclude path.
            Return IncludiEscludiRecordCashflow(DBData, DBDataTran, ObjRecordBase, False, DataEsclusione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary> Crea un record di esclusione in tutti i casi </summary>
    Private Function IncludiEscludiRecordCashflow(
                                            ByRef DBData As Odbc.OdbcConnection,
                                            ByRef DBDataTran As Odbc.OdbcTransaction,
                                            ByVal ObjRecord As RecordCashflow, ByVal Escludi As Boolean,
                                            ByVal DataEsclusione As Integer) As Boolean
        Try
            ' The exclusion object is built from the base record and stamped with DataEsclusione
            ' before the presence check, so the check and the write use the same values.
            Dim ObjEsclusioneRecord As EsclusioneRecordCashflow = EsclusioneRecordCashflow.FromRecord(ObjRecord)
            ObjEsclusioneRecord.DataEsclusione = DataEsclusione
            ' The existing entry decides the action. With none present, a new entry is inserted
            ' carrying the Escludi flag. With one present, that entry is deleted, whatever the
            ' value of Escludi.
            Select Case ControllaPresenzaEsclusioneRecord(DBData, DBDataTran, ObjEsclusioneRecord)
                Case stResult.ERROR
                    ' ERROR from the presence check stops the sequence before anything is written.
                    Throw New Exception("er_ControllaPresenzaEsclusioneRecord_" & ObjEsclusioneRecord.Chiave)

                Case stResult.NON_TROVATO
                    If InserisciInclEsclRecordCashflow(DBData, DBDataTran, ObjEsclusioneRecord, Escludi) = False Then
                        Throw New Exception("er_InserisciInclEsclRecordCashflow")
                    End If

                Case stResult.TROVATO
                    If EliminaInclEsclRecordCashflow(DBData, DBDataTran, ObjEsclusioneRecord) = False Then
                        Throw New Exception("er_EliminaInclEsclRecordCashflow")
                    End If

            End Select
            ' The update runs after both the insert branch and the delete branch. If it fails, the
            ' exception makes the caller roll back the insert or delete made just before.
            If AggiornaEsclusioneRecordCashflow(DBData, DBDataTran, ObjEsclusioneRecord) = False Then
                Throw New Exception("er_AggiornaEsclusioneRecordCashflow_RecordBase_" & ObjRecord.Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' False is returned without rolling back here; rollback is left to the caller that
            ' owns the transaction.
            Return False
        End Try
    End Function

End Class
