Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.IO
Imports System.Math
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Modifica i dati di una riga del finanziamento.
    ''' </summary>
    ''' <param name="DBData">Connessione al database dell'azienda.</param>
    ''' <param name="DBDataTran">Transazione associata alla connessione al database dell'azienda.</param>
    ''' <param name="ChiaveRiga">Chiave della riga da modificare.</param>
    ''' <param name="DataScad">Data di scadenza della rata.</param>
    ''' <param name="Conto">Conto della rata.</param>
    ''' <param name="Valuta">Valuta della rata.</param>
    ''' <param name="Cambio">Cambio della rata.</param>
    ''' <param name="ImportoTot">Importo totale della rata.</param>
    ''' <param name="PercInter">Percentuale degli interessi.</param>
    ''' <param name="ValInter">Valore degli interessi.</param>
    Public Function ModificaRigaFinanziamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal DataScad As Integer _
                                            , ByVal Conto As String, ByVal Valuta As String, ByVal Cambio As Decimal _
                                            , ByVal ImportoTot As Decimal, ByVal PercInter As Decimal, ByVal ValInter As Decimal) As Boolean
        Try
            Dim ImportoVal As Decimal = ImportoTot
            ' The amount in the row's own currency is derived only for a currency other than the
            ' company's and a positive rate. Otherwise it equals the company amount. Example:
            ' ImportoTot 1000 with Cambio 1.25 gives ImportoVal 800.
            If Trim(Valuta) <> Login.ValutaAzienda AndAlso Cambio > 0 Then
                ImportoVal = Math.Round(ImportoTot / Cambio, 6, MidpointRounding.AwayFromZero)
            End If

            ' Every write stamps the time, user and program of the change on the row.
            Dim SQL As String = "UPDATE dt_finan_rows SET PWDATA = CURRENT_TIMESTAMP,  PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            SQL &= " DATASCAD = " & CStr(DataScad) & ","
            SQL &= " CONTO = '" & Utility.ValidateString(Trim(Conto), MatchType.SQL) & "',"
            SQL &= " VALUTA = '" & Utility.ValidateString(Trim(Valuta), MatchType.SQL) & "',"
            ' Decimal.ToString follows the current culture, which may write a comma as the decimal
            ' separator. The comma is swapped for a dot so the SQL literal parses, after rounding
            ' to 6 places with halves away from zero.
            SQL &= " CAMBIO = " & Round(Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQL &= " IMPORTOTOT = " & Round(ImportoTot, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQL &= " IMPORTOTOTVA = " & Round(ImportoVal, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQL &= " PERCINTER = " & Round(PercInter, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQL &= " TOTINTERESSI = " & Round(ValInter, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            ' Only rows of the current company, or rows with no company, are touched. Rows
            ' carrying any STATO (such as 'A' for cancelled) are excluded, so cancelled
            ' installments cannot be edited.
            SQL &= " WHERE " & _
                   " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND" & _
                   " (STATO IS NULL OR STATO = '') AND" & _
                   " CHIAVE =" & CStr(ChiaveRiga)
            Dim CMDWrite As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' Zero rows affected means the key is missing, belongs to another company or is
            ' cancelled. This is reported as a failure and the function returns False.
            If CMDWrite.ExecuteNonQuery <= 0 Then Throw New Exception("er_UPDATE dt_finan_rows")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    Public Function EliminaRigheFinanziamento(ByVal KFinan As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' All writes of the inner call share this transaction. The connection is closed in
            ' Finally even when Open or the commit fails.
            DBDataTran = DBData.BeginTransaction

            Dim Risposta As Boolean = EliminaRigheFinanziamento(DBData, DBDataTran, KFinan)

            DBDataTran.Commit()
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A rollback is attempted only if the transaction was actually started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function EliminaRigheFinanziamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFinan As Integer) As Boolean
        Try
            Dim CondSQL As New StringCollection
            CondSQL.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            CondSQL.Add("KFINAN = " & CStr(KFinan))

            ' Deleting no rows counts as a failure, so a plan with no installments yields False.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_finan_rows", CondSQL, True) <= 0 Then Throw New Exception("er_Utility.DeleteRecord KFINAN = " & CStr(KFinan))

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Segna come saldata una rata del finanziamento. Se le altre rate del finanziamento risultano pagate verrà pagato anche il finanziamento.
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga del finanziamento.</param>
    ''' <param name="DataPag">Data di pagamento.</param>
    ''' <param name="TotalePag">Totale pagato.</param>
    ''' <param name="DaSaldaFinanziamento">Indica se il pagamento è relativo al pagamento del finanziamento conseguente al pagamento della rata.</param>
    ''' <param name="ModificaSaldo">Indica se il saldo della rata può essere impostato più volte o se deve essere pagato all'interno della transazione.</param>
    Public Function SaldaRata(ByVal Chiave As Integer, ByVal DataPag As Integer, ByVal TotalePag As Decimal _
                              , ByVal DaSaldaFinanziamento As Boolean, ByVal ModificaSaldo As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim Risposta As Boolean = SaldaRata(DBData, DBDataTran, Chiave, DataPag, TotalePag, DaSaldaFinanziamento, ModificaSaldo)
            If Not Risposta Then Throw New Exception("er_SaldaRata_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Segna come saldata una rata del finanziamento. Se le altre rate del finanziamento risultano pagate verrà pagato anche il finanziamento.
    ''' </summary>
    ''' <param name="DBData">Connessione al database dell'azienda.</param>
    ''' <param name="DBDataTran">Transazione associata alla connessione al database dell'azienda.</param>
    ''' <param name="Chiave">Chiave della riga del finanziamento.</param>
    ''' <param name="DataPag">Data di pagamento.</param>
    ''' <param name="TotalePag">Totale pagato.</param>
    ''' <param name="DaSaldaFinanziamento">Indica se il pagamento è relativo al pagamento del finanziamento conseguente al pagamento della rata.</param>
    ''' <param name="ModificaSaldo">Indica se il saldo della rata può essere impostato più volte o se deve essere pagato all'interno della transazione.</param>
    Public Function SaldaRata(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DataPag As Integer, ByVal TotalePag As Decimal _
                              , ByVal DaSaldaFinanziamento As Boolean, ByVal ModificaSaldo As Boolean) As Boolean
        Try
            Dim RigaFinan As RigaFinanziamento = RecuperaRigaFinanziamento(DBData, DBDataTran, Chiave)
            ' A key not greater than zero in the returned structure is treated as installment not
            ' found.
            If Not RigaFinan.Chiave > 0 Then Throw New Exception("er_RecuperaRigaFinanziamento_" & Chiave)
            ' With ModificaSaldo set, an installment already paid can be paid again, overwriting
            ' its date and amounts. Without it, a second payment is refused.
            If Not ModificaSaldo AndAlso RigaFinan.Saldato Then Throw New Exception("er_RigaGiaSaldata_" & RigaFinan.Chiave)

            Dim SQL As String = "UPDATE dt_finan_rows"
            SQL &= " SET PWDATA = CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE = '" & Login.Utente & "',"
            SQL &= " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            SQL &= " SALDATO = 1,"
            SQL &= " DATAPAG = " & CStr(DataPag) & ","
            SQL &= " TOTALEPAG = " & Round(TotalePag, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' The paid amount in the row's currency is always divided by the rate stored on the
            ' row, even for the company currency. Example: 500 paid at Cambio 2 stores 250. A zero
            ' stored rate raises a division error, so the function logs it and returns False.
            SQL &= " TOTALEPAGVA = " & Round(TotalePag / RigaFinan.Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            SQL &= " WHERE" & _
                   " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND" & _
                   " (STATO IS NULL OR STATO = '') AND" & _
                   " CHIAVE =" & CStr(Chiave)
            Dim CMDWrite As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            ' Exactly one row must change. If it does not, the payment is refused before the plan
            ' status is evaluated.
            If CMDWrite.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE dt_finan_rows SaldaRata")

            ' The plan status is checked here only when this payment was not itself triggered by
            ' settling the plan. This keeps the plan from being settled again from inside its own
            ' settlement.
            If Not DaSaldaFinanziamento Then
                Dim ListaRate As ArrayList = RecuperaListaRateDaFinanziamento(DBData, DBDataTran, RigaFinan.KFinan, True, True, False)
                If ListaRate Is Nothing Then Throw New Exception("er_RecuperaListaRateDaFinanziamento_" & RigaFinan.KFinan)

                ' An empty list is the condition for settling the whole plan. The plan's payment
                ' date is the latest payment date among its installments.
                If ListaRate.Count = 0 Then
                    Dim PagamentoMax As Integer = RecuperaMAXDataPagRateFinanziamento(DBData, DBDataTran, RigaFinan.KFinan)
                    ' A latest payment date of zero or less is treated as a failure rather than
                    ' settling the plan with no date.
                    If PagamentoMax <= 0 Then Throw New Exception("er_RecuperaMAXDataPagRateFinanziamento_" & RigaFinan.KFinan)

                    If Not SaldaFinanziamento(DBData, DBDataTran, RigaFinan.KFinan, PagamentoMax) Then Throw New Exception("er_SaldaFinanziamento_DaSaldaRiga_" & RigaFinan.KFinan)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Riapre una rata saldata
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga del finanziamento da riaprire.</param>
    ''' <param name="DaSaldaFinanziamento">Indica se la procedura di riapertura della rata scaturisce dalla riapertura del finanziamento.</param>
    Public Function RiapriRata(ByVal Chiave As Integer, ByVal DaSaldaFinanziamento As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim Risposta As Boolean = RiapriRata(DBData, DBDataTran, Chiave, DaSaldaFinanziamento)
            If Not Risposta Then Throw New Exception("er_RiapriRata_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Riapre una rata saldata
    ''' </summary>
    ''' <param name="DBData">Connessione al database dell'azienda.</param>
    ''' <param name="DBDataTran">Transazione associata alla connessione al database dell'azienda.</param>
    ''' <param name="Chiave">Chiave della riga del finanziamento da riaprire.</param>
    ''' <param name="DaSaldaFinanziamento">Indica se la procedura di riapertura della rata scaturisce dalla riapertura del finanziamento.</param>
    Public Function RiapriRata(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal DaSaldaFinanziamento As Boolean) As Boolean
        Try
            Dim RigaFinan As RigaFinanziamento = RecuperaRigaFinanziamento(DBData, DBDataTran, Chiave)
            If Not RigaFinan.Chiave > 0 Then Throw New Exception("er_RecuperaRigaFinanziamento_" & Chiave)
            ' Only a paid installment can be reopened. Its payment date and both paid amounts are
            ' reset to zero.
            If Not RigaFinan.Saldato Then Throw New Exception("er_RigaNonSaldata_" & RigaFinan.Chiave)

            Dim SQL As String = "UPDATE dt_finan_rows"
            SQL &= " SET PWDATA = CURRENT_TIMESTAMP,"
            SQL &= " PWUTENTE = '" & Login.Utente & "',"
            SQL &= " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            SQL &= " SALDATO = 0,"
            SQL &= " DATAPAG = 0,"
            SQL &= " TOTALEPAG = 0,"
            SQL &= " TOTALEPAGVA = 0"
            SQL &= " WHERE" & _
                   " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND" & _
                   " (STATO IS NULL OR STATO = '') AND" & _
                   " CHIAVE =" & CStr(Chiave)
            Dim CMDWrite As New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            If CMDWrite.ExecuteNonQuery <> 1 Then Throw New Exception("er_UPDATE dt_finan_rows RiapriRata")

            ' The flag is set when the reopening comes from the plan itself. In that case the plan
            ' is not reopened again from here.
            If Not DaSaldaFinanziamento Then
                ' Reopening any installment reopens the plan, so a plan is never left settled with
                ' an unpaid installment.
                If Not RiapriFinanziamento(DBData, DBDataTran, RigaFinan.KFinan, True) Then Throw New Exception("er_RiapriFinanziamento_" & RigaFinan.KFinan)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Accoda al finanziamento una nuova rata, con scadenza successiva all'ultima scadenza, e annulla la riga di riferimento.
    ''' </summary>
    ''' <param name="ChiaveRigaOrigine">Chiave della riga da cui verranno desunti i dati base per la ripianificazione.</param>
    Public Function AccodaRata(ByVal ChiaveRigaOrigine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim Risposta As Boolean = AccodaRata(DBData, DBDataTran, ChiaveRigaOrigine)
            If Not Risposta Then Throw New Exception("er_AccodaRata_" & ChiaveRigaOrigine)

            DBDataTran.Commit()
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Accoda al finanziamento una nuova rata, con scadenza successiva all'ultima scadenza, e annulla la riga di riferimento.
    ''' </summary>
    ''' <param name="DBData">Connessione al database dell'azienda.</param>
    ''' <param name="DBDataTran">Transazione associata alla connessione al database dell'azienda.</param>
    ''' <param name="ChiaveRigaOrigine">Chiave della riga da cui verranno desunti i dati base per la ripianificazione.</param>
    Public Function AccodaRata(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRigaOrigine As Integer) As Boolean
        Try
            Dim RigaFinan As RigaFinanziamento = RecuperaRigaFinanziamento(DBData, DBDataTran, ChiaveRigaOrigine)
            If Not RigaFinan.Chiave > 0 Then Throw New Exception("er_RecuperaRigaFinanziamento_" & ChiaveRigaOrigine)
            ' A paid installment cannot be moved to the end of the plan.
            If RigaFinan.Saldato Then Throw New Exception("er_RigaGiaSaldata_" & RigaFinan.Chiave)

            Dim TestataFinan As TestataFinanziamento = RecuperaTestataFinanziamento(DBData, DBDataTran, RigaFinan.KFinan)
            ' The plan header supplies the schedule rules for the new due date, so a missing
            ' header stops the postponement.
            If Not TestataFinan.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFinanziamento_" & RigaFinan.KFinan)

            Dim UltimaScadenza As Integer = RecuperaUltimaDataScadenzaFinanziamento(DBData, DBDataTran, TestataFinan.Chiave, True)
            ' The integer date is checked before ParseExact, which would throw on a value that is
            ' not a valid yyyyMMdd date.
            If Not Utility.IsDate(CStr(UltimaScadenza)) Then Throw New Exception("er_RecuperaUltimaDataScadenzaFinanziamento_" & TestataFinan.Chiave)
            Dim DataUltimaScadenza As Date = DateTime.ParseExact(CStr(UltimaScadenza), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())

            ' The new due date is one period after the last due date, following the plan's payment
            ' day, end-of-month rule and frequency. The result is a string and is validated as a
            ' date before being converted to an integer.
            Dim ScadenzaRata As String = CalcolaScadenzaRata(1, DataUltimaScadenza, TestataFinan.GGPag, TestataFinan.PagFineMese, 0, TestataFinan.Cadenza)
            If Trim(ScadenzaRata) = "" OrElse Not Utility.IsDate(Trim(ScadenzaRata)) Then Throw New Exception("er_CalcolaScadenzaRata")

            ' The new installment copies account, currency, rate, amount and interest from the
            ' source row. Only the due date changes.
            If InserisciRigaFinanziamento(DBData, DBDataTran, TestataFinan.Chiave, TestataFinan.Numero, TestataFinan.DataContratto _
                                          , RigaFinan.Conto, CInt(ScadenzaRata), RigaFinan.Valuta, RigaFinan.Cambio, RigaFinan.ImportoTot, RigaFinan.PercInteressi, RigaFinan.TotInteressi) <= 0 Then _
                Throw New Exception("er_InserisciRigaFinanziamento_" & ScadenzaRata)

            Dim CondSQL As New StringCollection
            CondSQL.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            CondSQL.Add("(STATO IS NULL OR STATO = '')")
            CondSQL.Add("CHIAVE = " & CStr(RigaFinan.Chiave))
            ' The source row is cancelled only after the new row exists. The update matches only
            ' while the source row is still active, and exactly one row must change. Both steps
            ' share the caller's transaction.
            If Utility.SetFlag(DBData, DBDataTran, "dt_finan_rows", "A", "STATO", CondSQL) <> 1 Then Throw New Exception("er_Utility.SetFlag_STATO " & RigaFinan.Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Annulla la rata del finanziamento.
    ''' </summary>
    ''' <param name="KFinan">Chiave della testata del finanziamento.</param>
    ''' <param name="Chiave">Chiave della rata da annullare.</param>
    Public Function AnnullaRata(ByVal KFinan As Integer, ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' A False result is turned into an exception so the cancellation and any plan
            ' settlement are rolled back together.
            If Not AnnullaRata(DBData, DBDataTran, KFinan, Chiave) Then Throw New Exception("er_AnnullaRata_" & Chiave)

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
    ''' Annulla la rata del finanziamento.
    ''' </summary>
    ''' <param name="DBData">Connessione al database dell'azienda.</param>
    ''' <param name="DBDataTran">Transazione associata alla connessione al database dell'azienda.</param>
    ''' <param name="KFinan">Chiave della testata del finanziamento.</param>
    ''' <param name="Chiave">Chiave della rata da annullare.</param>
    Public Function AnnullaRata(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFinan As Integer, ByVal Chiave As Integer) As Boolean
        Try
            Dim CondSQL As New StringCollection
            CondSQL.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            CondSQL.Add("(STATO IS NULL OR STATO = '')")
            CondSQL.Add("CHIAVE = " & CStr(Chiave))
            ' Only an active installment can be cancelled. An already cancelled or missing key
            ' affects no row and fails here.
            If Utility.SetFlag(DBData, DBDataTran, "dt_finan_rows", "A", "STATO", CondSQL) <> 1 Then Throw New Exception("er_Utility.SetFlag_" & Chiave)

            Dim ListaRate As ArrayList = RecuperaListaRateDaFinanziamento(DBData, DBDataTran, KFinan, True, True, False)
            If ListaRate Is Nothing Then Throw New Exception("er_RecuperaListaRateDaFinanziamento_" & KFinan)

            ' Cancelling the last open installment settles the plan with the latest payment date.
            ' If that date comes back as zero or less, the whole cancellation fails.
            If ListaRate.Count = 0 Then
                Dim PagamentoMax As Integer = RecuperaMAXDataPagRateFinanziamento(DBData, DBDataTran, KFinan)
                If PagamentoMax <= 0 Then Throw New Exception("er_RecuperaMAXDataPagRateFinanziamento_" & KFinan)

                If Not SaldaFinanziamento(DBData, DBDataTran, KFinan, PagamentoMax) Then Throw New Exception("er_SaldaFinanziamento_" & KFinan)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Ripristina l'annullamento della rata del finanziamento.
    ''' </summary>
    ''' <param name="KFinan">Chiave della testata del finanziamento.</param>
    ''' <param name="Chiave">Chiave della rata da ripristinare.</param>
    Public Function RipristinaRata(ByVal KFinan As Integer, ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' A False result is turned into an exception so the restore and any plan reopening are
            ' rolled back together.
            If Not RipristinaRata(DBData, DBDataTran, KFinan, Chiave) Then Throw New Exception("er_RipristinaRata_" & Chiave)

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
    ''' Ripristina l'annullamento della rata del finanziamento.
    ''' </summary>
    ''' <param name="DBData">Connessione al database dell'azienda.</param>
    ''' <param name="DBDataTran">Transazione associata alla connessione al database dell'azienda.</param>
    ''' <param name="KFinan">Chiave della testata del finanziamento.</param>
    ''' <param name="Chiave">Chiave della rata da ripristinare.</param>
    Public Function RipristinaRata(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFinan As Integer, ByVal Chiave As Integer) As Boolean
        Try
            Dim CondSQL As New StringCollection
            CondSQL.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            ' Only a row currently flagged as cancelled can be restored. Its STATO is cleared to
            ' empty, which the other routines treat as active.
            CondSQL.Add("STATO = 'A'")
            CondSQL.Add("CHIAVE = " & CStr(Chiave))
            If Utility.SetFlag(DBData, DBDataTran, "dt_finan_rows", "", "STATO", CondSQL) <> 1 Then Throw New Exception("er_Utility.SetFlag_" & Chiave)

            Dim ListaRate As ArrayList = RecuperaListaRateDaFinanziamento(DBData, DBDataTran, KFinan, True, True, False)
            If ListaRate Is Nothing Then Throw New Exception("er_RecuperaListaRateDaFinanziamento_" & KFinan)

            ' If the list is not empty after the restore, the plan is reopened.
            If ListaRate.Count > 0 Then
                If Not RiapriFinanziamento(DBData, DBDataTran, KFinan, True) Then Throw New Exception("er_RiapriFinanziamento_" & KFinan)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Elimina una rata.
    ''' </summary>
    ''' <param name="Chiave">Chiave della rata da eliminare.</param>
    Public Function EliminaRata(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim Risposta As Boolean = EliminaRata(DBData, DBDataTran, Chiave)

            DBDataTran.Commit()
            DBData.Close()
            Return Risposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Elimina una rata.
    ''' </summary>
    ''' <param name="DBData">Connessione al database dell'azienda.</param>
    ''' <param name="DBDataTran">Transazione associata alla connessione al database dell'azienda.</param>
    ''' <param name="Chiave">Chiave della rata da eliminare.</param>
    Public Function EliminaRata(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim CondSQL As New StringCollection
            CondSQL.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            CondSQL.Add("CHIAVE = " & CStr(Chiave))
            ' The row is deleted whatever its STATO or paid state. Exactly one row must be
            ' removed, otherwise the function returns False.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_finan_rows", CondSQL, True) <> 1 Then Throw New Exception("er_Utility.DeleteRecord CHIAVE = " & CStr(Chiave))

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Private Function RiempiStrutturaAllegatoFinanziamento(ByRef DBRead As OdbcDataReader) As AllegatoFinanziamento
        Dim ReturnObj As AllegatoFinanziamento

        Try
            ReturnObj = New AllegatoFinanziamento
            ' CInt and CStr raise on a NULL column. One NULL field makes the whole attachment come
            ' back as Nothing.
            ReturnObj.Chiave = CInt(DBRead("CHIAVE"))
            ReturnObj.KFinan = CInt(DBRead("KFINAN"))
            ReturnObj.CodiceDocumento = CInt(DBRead("CODICEDOCUMENTO"))
            ReturnObj.Descrizione = CStr(DBRead("DESCRIZIONE"))
            ReturnObj.TipoDocumento = CStr(DBRead("TIPODOCUMENTO"))

            Return ReturnObj
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegatoFinanziamento(ByVal Chiave As Integer) As AllegatoFinanziamento
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The connection is opened only for this read and no transaction is started.
            Dim Risposta As AllegatoFinanziamento = RecuperaAllegatoFinanziamento(DBData, Nothing, Chiave)
            DBData.Close()

            Return Risposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    Public Function RecuperaAllegatoFinanziamento(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoFinanziamento
        Try
            ' Nothing is passed as the transaction, so the read runs outside any transaction open
            ' on the connection.
            Return RecuperaAllegatoFinanziamento(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function RecuperaAllegatoFinanziamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As AllegatoFinanziamento
        Try
            Dim ReturnObj As AllegatoFinanziamento = Nothing

            Dim SQL As String = "SELECT * FROM dt_finan_all WHERE CHIAVE=" & CStr(Chiave)
            Dim CMD As OdbcCommand = Nothing
            ' A null transaction builds the command on the bare connection, which is how the
            ' connection-only overloads call this routine.
            If DBdataTran Is Nothing Then
                CMD = New OdbcCommand(SQL, DBdata)
            Else
                CMD = New OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim DBRead As OdbcDataReader = CMD.ExecuteReader()
            ' If several rows match, the last one read is returned. If none match, the result is
            ' Nothing.
            While DBRead.Read
                ReturnObj = RiempiStrutturaAllegatoFinanziamento(DBRead)
            End While
            DBRead.Close()

            Return ReturnObj
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
