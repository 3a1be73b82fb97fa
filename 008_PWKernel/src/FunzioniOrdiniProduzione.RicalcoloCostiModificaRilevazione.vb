' Recomputes labour and machine costs, hours, pause totals and defect totals on dt_ordprz_ril
' rows, and rewrites them in place. A bulk pass rewrites costs for rows starting on or after a
' given day. An edit path takes either integer date and time parts or DateTime values and funnels
' both into one worker, which then calls a single-row UPDATE. Wrapper overloads open their own
' ODBC connections and commit, while the inner overloads work inside the caller's transaction.
' Every method reports failure by logging the exception with Login.Utente and returning False (or
' -1 for the cost calculation), never by rethrowing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web
Imports PWKernel.FunzioniAnagrafiche
Imports System.Math

Partial Public Class FunzioniOrdiniProduzione

#Region "Ricalcola da tasto disponibile in operazioni da eseguire"
    ''' <summary>
    ''' Walks the matching rows and recomputes each one's cost, updating only rows whose stored
    ''' total differs. Plants are looked up first in HashImpiantiPrz and, on a miss, loaded and
    ''' added to it, so the caller's dictionary grows and can be reused across calls. Any failure
    ''' throws inside the loop and returns False. Updates already issued on DBDataTran are left for
    ''' the caller to commit or roll back.
    ''' </summary>
    Public Function RicalcolaCostiRilevazioneOre(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, DataRicalcolo As DateTime, HashImpiantiPrz As Dictionary(Of String, ImpiantoProduzione)) As Boolean
        Try
            Dim ClsFunzioniAnagrafe As New FunzioniAnagrafiche(Login)
            Dim imppdr As ImpiantoProduzione = Nothing
            Dim Rilevazione As RilevazioneOre = Nothing
            ' The time part is fixed to 00:00:00 so every row of DataRicalcolo itself is included.
            ' Apostrophes in the company code are doubled before being placed inside the quoted
            ' literal. Rows with a null or empty DITTA match any company.
            Dim Comando As String = "SELECT * FROM dt_ordprz_ril WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & If(Login.Azienda, "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '') AND DATAORAINIZIO >= '" & DataRicalcolo.ToString("yyyy-MM-dd 00:00:00", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Dim MyIEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Comando, Nothing)
            ' A Nothing enumerator is treated as a query failure rather than as an empty result;
            ' an empty result simply skips the loop and returns True.
            If MyIEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & Comando)
            End If
            While MyIEnum.MoveNext
                Rilevazione = RiempiStrutturaRilevazioneOre(MyIEnum)
                If HashImpiantiPrz.ContainsKey(Rilevazione.CentroDiLavoro) Then
                    imppdr = HashImpiantiPrz.Item(Rilevazione.CentroDiLavoro)
                Else
                    imppdr = ClsFunzioniAnagrafe.RecuperaImpiantoProduzione(DBDataRead, Rilevazione.CentroDiLavoro)
                    HashImpiantiPrz.Add(Rilevazione.CentroDiLavoro, imppdr)
                End If
                ' A plant with a blank Codice counts as not found. It has already been cached at
                ' this point, but the exception ends the whole pass.
                If If(imppdr.Codice, "").Trim = "" Then
                    Throw New Exception("er_impiantoPrz_" & Rilevazione.CentroDiLavoro)
                End If
                Dim CostoOrarioManodopera As Decimal = 0
                If CalcolaCostoOrarioManodoperaRilevazione(DBData, DBDataTran, DBDataRead, Rilevazione.NumDipendenti, Rilevazione.CodiceDipendente, imppdr, CostoOrarioManodopera) = False Then
                    Throw New Exception("er_CalcolaCostoOrarioManodoperaRilevazione_" & Rilevazione.Chiave)
                End If
                ' The counts are passed ByRef to Integer parameters, so after the call they hold
                ' the value CalcolaCostiRilevazione may have raised from 0 to 1. That adjusted
                ' count is what the update below writes back.
                Dim ValoreTotale As Decimal = CalcolaCostiRilevazione(Rilevazione.TotaleOre, imppdr.CostoOrarioMacchina, Rilevazione.NumeroMacchine, CostoOrarioManodopera, Rilevazione.NumDipendenti)
                If ValoreTotale = -1 Then
                    Throw New Exception("er_CalcolaCostiRilevazione_" & Rilevazione.Chiave)
                End If
                ' Skipping unchanged rows leaves their PWDATA, PWUTENTE and PWPROGRAMMA stamps
                ' untouched.
                If Rilevazione.ValoreTotale <> ValoreTotale Then
                    If Not RicalcolaCostiRilevazioneOre_Dati(DBData, DBDataTran, Rilevazione.Chiave, Rilevazione.NumeroMacchine, imppdr.CostoOrarioMacchina, Rilevazione.NumDipendenti, CostoOrarioManodopera, ValoreTotale) Then
                        Throw New Exception("er_RicalcolaCostiRilevazioneOre_Dati_" & Rilevazione.Chiave)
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
    ''' Numbers are inlined as SQL literals: counts rounded to 2 decimals, costs and totals to 6. A
    ''' decimal comma is replaced by a dot, so a culture such as Italian still yields a valid
    ''' literal. Only the two ? placeholders are parameters; ODBC binds by position, so the
    ''' AddWithValue order must match the order of the ? marks, and the @ names are not used for
    ''' matching.
    ''' </summary>
    Private Function RicalcolaCostiRilevazioneOre_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRilevazione As Integer, NumeroMacchine As Decimal, CostoOrarioMacchina As Decimal, NumDipendenti As Decimal, CostoOrarioManodopera As Decimal, ValoreTotale As Decimal) As Boolean
        Try
            Dim comm As String = "UPDATE dt_ordprz_ril"
            comm = comm & " SET PWDATA=CURRENT_TIMESTAMP,"
            comm = comm & " PWUTENTE=?,"
            comm = comm & " PWPROGRAMMA=?,"
            ' Example: 1.5 machines formats as "1,5" under an Italian culture and is sent as 1.5.
            comm = comm & " NUMEROMACCHINE=" & Round(NumeroMacchine, 2).ToString.Replace(",", ".") & ","
            comm = comm & " COSTOORARIO=" & Round(CostoOrarioMacchina, 6).ToString.Replace(",", ".") & ","
            comm = comm & " NUMDIPENDENTI=" & Round(NumDipendenti, 2).ToString.Replace(",", ".") & ","
            comm = comm & " COSTOORARIOMANODOPERA=" & Round(CostoOrarioManodopera, 6).ToString.Replace(",", ".") & ","
            comm = comm & " VALORETOTALE=" & Round(ValoreTotale, 6).ToString.Replace(",", ".")
            comm = comm & " WHERE CHIAVE=" & ChiaveRilevazione
            Dim cmd As OdbcCommand = New OdbcCommand(comm, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Anything other than exactly one affected row, including a missing CHIAVE, is treated
            ' as failure.
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_RicalcolaCostiRilevazioneOre_Dati_" & ChiaveRilevazione)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Cost is rate × count × hours for machines plus rate × count × hours for labour. A zero count
    ''' with a nonzero rate is raised to 1, and because the counts are ByRef the caller sees the
    ''' raised value. Example: 2.5 hours, machine rate 40 with 0 machines (becomes 1), labour rate
    ''' 20 with 2 workers gives 40×1×2.5 + 20×2×2.5 = 200. A zero rate leaves its count at 0. Zero
    ''' hours gives 0.
    ''' </summary>
    Public Function CalcolaCostiRilevazione(TotaleOre As Decimal, CostoOrarioMacchina As Decimal, ByRef NumeroMacchine As Integer, CostoOrarioManodopera As Decimal, ByRef NumeroDipendenti As Integer) As Decimal
        Try
            If NumeroMacchine = 0 AndAlso CostoOrarioMacchina <> 0 Then
                NumeroMacchine = 1
            End If
            If NumeroDipendenti = 0 AndAlso CostoOrarioManodopera <> 0 Then
                NumeroDipendenti = 1
            End If
            Return CostoOrarioMacchina * NumeroMacchine * TotaleOre + CostoOrarioManodopera * NumeroDipendenti * TotaleOre
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the failure sentinel that callers test for.
            Return -1
        End Try
    End Function
#End Region

#Region "Modifica - Fase 2 (blocco riponi / blocco macchina)"
    ''' <summary>
    ''' Owns its connections: a write connection with a transaction and a second read connection on
    ''' the same connection string. The commit happens only when the inner overload succeeds. On
    ''' failure no Commit is issued, and Finally closes both connections either way.
    ''' </summary>
    Public Function ModificaRilevazioneOreConDifettositaEPause(ChiaveRilevazione As Integer, DataInizio As Integer, OraInizio As Integer, MinutiInizio As Integer, DataFine As Integer, OraFine As Integer, MinutiFine As Integer, NumeroDipendenti As Decimal, CodiciDipendenti As String, Quantita As Decimal, QuantitaSpecifica As Decimal, QuantitaControllata As Decimal, Nota As String, NumeroMacchine As Decimal, AggProgrammaProduzione As Boolean, AggFasediProduzione As Boolean, AggOrdine As Boolean, Peso As Decimal) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing, dbDataRead As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()
            If Not ModificaRilevazioneOreConDifettositaEPause(dbDataRead, DBData, DBDataTran, ChiaveRilevazione, DataInizio, OraInizio, MinutiInizio, DataFine, OraFine, MinutiFine, NumeroDipendenti, CodiciDipendenti, Quantita, QuantitaSpecifica, QuantitaControllata, Nota, NumeroMacchine, AggProgrammaProduzione, AggFasediProduzione, AggOrdine, Peso) Then
                Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")
            End If
            DBDataTran.Commit()
            DBData.Close()
            dbDataRead.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If dbDataRead.State <> ConnectionState.Closed Then
                dbDataRead.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds the start and end values from a yyyyMMdd integer plus hour and minute. For example,
    ''' hour 7 and minute 5 are padded into "yyyyMMdd 07:05:00". A date that does not parse in this
    ''' exact form throws, so a zero or missing end date fails here instead of reaching the
    ''' default-date handling further on.
    ''' </summary>
    Public Function ModificaRilevazioneOreConDifettositaEPause(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRilevazione As Integer, DataInizio As Integer, OraInizio As Integer, MinutiInizio As Integer, DataFine As Integer, OraFine As Integer, MinutiFine As Integer, NumeroDipendenti As Decimal, CodiciDipendenti As String, Quantita As Decimal, QuantitaSpecifica As Decimal, QuantitaControllata As Decimal, Nota As String, NumeroMacchine As Decimal, AggProgrammaProduzione As Boolean, AggFasediProduzione As Boolean, AggOrdine As Boolean, Peso As Decimal) As Boolean
        Try
            Dim DataOraInizio As DateTime = DateTime.ParseExact(DataInizio & " " & OraInizio.ToString.PadLeft(2, "0"c) & ":" & MinutiInizio.ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo())
            Dim DataOraFine As DateTime = DateTime.ParseExact(DataFine & " " & OraFine.ToString.PadLeft(2, "0"c) & ":" & MinutiFine.ToString.PadLeft(2, "0"c) & ":00", "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo())
            If Not ModificaRilevazioneOreConDifettositaEPause(dbDataRead, DBdata, DBdataTran, ChiaveRilevazione, DataOraInizio, DataOraFine, NumeroDipendenti, CodiciDipendenti, Quantita, QuantitaSpecifica, QuantitaControllata, Nota, NumeroMacchine, AggProgrammaProduzione, AggFasediProduzione, AggOrdine, Peso) Then
                Throw New Exception("er_ModificaRilevazioneOre")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs every step inside the caller's transaction. It loads the stored row and its plant,
    ''' splits the row's pauses into ordinary and extraordinary hours, derives worked hours and
    ''' cost, and sums the defect records. It then rewrites the row and, as the flags request,
    ''' refreshes progress for the programme, then the phase, then the order. Any failing step
    ''' throws, so the later steps do not run.
    ''' </summary>
    Public Function ModificaRilevazioneOreConDifettositaEPause(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRilevazione As Integer, DataOraInizio As DateTime, DataOraFine As DateTime, NumeroDipendenti As Decimal, CodiciDipendenti As String, Quantita As Decimal, QuantitaSpecifica As Decimal, QuantitaControllata As Decimal, Nota As String, NumeroMacchine As Decimal, AggProgrammaProduzione As Boolean, AggFasediProduzione As Boolean, AggOrdine As Boolean, Peso As Decimal) As Boolean
        Try
            Dim ClsFunzioniAnagrafe As New FunzioniAnagrafiche(Login)
            Dim Rilevazione As RilevazioneOre = RecuperaRilevazioneOre(DBdata, DBdataTran, ChiaveRilevazione)
            ' A key of zero or less is taken to mean the row was not found.
            If Rilevazione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRilevazioneOre")
            End If
            Dim impPdr As ImpiantoProduzione = ClsFunzioniAnagrafe.RecuperaImpiantoProduzione(dbDataRead, Rilevazione.CentroDiLavoro)
            If If(impPdr.Codice, "").Trim = "" Then
                Throw New Exception("er_RecuperaImpiantoProduzione_" & Rilevazione.CentroDiLavoro)
            End If
            Dim ValorePausaOrdinaria As Decimal = 0
            Dim ValorePausaStraordinaria As Decimal = 0
            Dim HashMotivazioniPausa As SortedList = ClsFunzioniAnagrafe.RecuperaHashPauseProduzione(DBdata, DBdataTran)
            Dim PauseRilevazione As ArrayList = RecuperaPauseRilevazioniDaChiaveRilevazione(DBdata, DBdataTran, Rilevazione.Chiave)
            ' A pause whose Motivazione is not in the lookup counts as extraordinary. A known
            ' motivation whose type is neither Ordinaria nor Straordinaria is counted in neither
            ' total.
            For Each Pausa As PausaRilevazioneOre In PauseRilevazione
                If HashMotivazioniPausa.ContainsKey(Pausa.Motivazione) Then
                    If HashMotivazioniPausa.Item(Pausa.Motivazione).TipoPausa = TipoPausaProduzione.Ordinaria Then
                        ValorePausaOrdinaria += Pausa.TotaleOre
                    ElseIf HashMotivazioniPausa.Item(Pausa.Motivazione).TipoPausa = TipoPausaProduzione.Straordinaria Then
                        ValorePausaStraordinaria += Pausa.TotaleOre
                    End If
                Else
                    ValorePausaStraordinaria += Pausa.TotaleOre
                End If
            Next
            Dim TotaleOre As Decimal = 0
            'Non ricalcolo le ore se da operazioni del rapportino mi viene passata la data fuori progammazione
            'Su applicativi separati in c# accade che viene passato il default mentre variabile da ricalcolare
            'Il ricalcolo delle ore determina una incongruenza dei dati
            If Utility.IsDate(DataOraFine.ToString("yyyyMMdd")) AndAlso DataOraFine.Year > 1 Then
                ' TotalHours is a Double converted to Decimal. Example: 08:00 to 16:30 is 8.5
                ' hours; with 0.5 ordinary pause hours the result is 8.0. Extraordinary pauses are
                ' stored but not subtracted. With a default end date TotaleOre stays 0, so the
                ' cost below also comes out as 0.
                TotaleOre = DataOraFine.Subtract(DataOraInizio).TotalHours 'Ore Totali
                'Sottraggo all'ora lavorativa totale le pause ordinarie
                TotaleOre -= ValorePausaOrdinaria
            End If
            Dim CostoOrarioManodopera As Decimal = 0
            ' Labour cost uses the employee count and codes passed in, not the ones stored on the
            ' row.
            If CalcolaCostoOrarioManodoperaRilevazione(DBdata, DBdataTran, dbDataRead, NumeroDipendenti, CodiciDipendenti, impPdr, CostoOrarioManodopera) = False Then
                Throw New Exception("er_CalcolaCostoOrarioManodoperaRilevazione_" & Rilevazione.Chiave)
            End If
            ' NumeroMacchine and NumeroDipendenti are Decimal but bound ByRef to Integer
            ' parameters. The value is converted going in and copied back after the call, so a
            ' fraction such as 1.5 is rounded (banker's rounding gives 2) and a 0 may come back as
            ' 1. These converted values are what the update writes.
            Dim ValoreTotale As Decimal = CalcolaCostiRilevazione(TotaleOre, impPdr.CostoOrarioMacchina, NumeroMacchine, CostoOrarioManodopera, NumeroDipendenti)
            If ValoreTotale = -1 Then
                Throw New Exception("er_CalcolaCostiRilevazione_" & ChiaveRilevazione)
            End If
            ' The defect totals are recomputed from the defect records each time, so the row
            ' always reflects their current sum.
            Dim NumeroTotScarti As Decimal = 0, TotaleQtaRecuperata As Decimal = 0, TotaleNonRecuperate As Decimal = 0
            Dim ArrDifettositaRilevazione As ArrayList = RecuperaDifettositaRilevazione(DBdata, DBdataTran, Rilevazione.Chiave)
            For Each Difettosita As Difettosita In ArrDifettositaRilevazione
                NumeroTotScarti += Difettosita.NumeroDifettosita
                TotaleQtaRecuperata += Difettosita.QtaRecuperata
                TotaleNonRecuperate += Difettosita.NumeroNonRecuperate
            Next
            ' QuantitaVersata is taken from the stored row, so an edit never changes it.
            If Not ModificaRilevazioneOre_Dati(DBdata, DBdataTran, ChiaveRilevazione, DataOraInizio, DataOraFine, TotaleOre, ValoreTotale, NumeroDipendenti, CodiciDipendenti, NumeroTotScarti, TotaleQtaRecuperata, TotaleNonRecuperate, ValorePausaOrdinaria, ValorePausaStraordinaria, Quantita, QuantitaSpecifica, QuantitaControllata, Rilevazione.QuantitaVersata, Nota, NumeroMacchine, Peso, impPdr.CostoOrarioMacchina, CostoOrarioManodopera) Then
                Throw New Exception("er_ModificaRilevazioneOre_Dati")
            End If
            If AggProgrammaProduzione = True Then
                If Not AggiornaAvanzamentoProgrammaProduzione(DBdata, DBdataTran, Rilevazione.ChiaveProgramma) Then
                    Throw New Exception("er_AggiornaAvanzamentoProgrammaProduzione")
                End If
            End If
            If AggFasediProduzione = True Then
                If Not AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, Rilevazione.ChiaveFase) Then
                    Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
                End If
            End If
            If AggOrdine = True Then
                If AggiornaAvanzamentoOrdineProduzione(dbDataRead, DBdata, DBdataTran, Rilevazione.ChiaveOrdine, False) = False Then
                    Throw New Exception("er_AggiornaAvanzamentoOrdineProduzione")
                End If
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Modifica - Fase 3 (modifica dati su tabella ordprzril)"
    ''' <summary>
    ''' Rewrites the editable columns of one row. Dates are formatted with the invariant culture and
    ''' numbers inlined like the cost-only update. Four ? placeholders (user, program, employee
    ''' codes, note) are bound by position, so the AddWithValue calls below must stay in that same
    ''' order.
    ''' </summary>
    Private Function ModificaRilevazioneOre_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRilevazione As Integer, DataOraInizio As DateTime, DataOraFine As DateTime, TotaleOre As Decimal, ValoreTotale As Decimal, NumDipendenti As Decimal, CodiciDipendenti As String, TotScarti As Decimal, TotRec As Decimal, TotNotRec As Decimal, TotOrePausaOr As Decimal, TotOrePausaSt As Decimal, Quantita As Decimal, QuantitaSpecifica As Decimal, QuantitaControllata As Decimal, QtaVersata As Decimal, Nota As String, NumeroMacchine As Decimal, Peso As Decimal, CostoOrarioMacchina As Decimal, CostoOrarioManodopera As Decimal) As Boolean
        Try
            Dim comm As String = "UPDATE dt_ordprz_ril"
            comm = comm & " SET PWDATA=CURRENT_TIMESTAMP,"
            comm = comm & " PWUTENTE=?,"
            comm = comm & " PWPROGRAMMA=?,"
            comm = comm & " DATAORAINIZIO='" & DataOraInizio.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            'Aggiunta gestione data fine default, non accetta 0000-00-00 00:00:00 ma accetta null
            If DataOraFine.Year = 1 AndAlso DataOraFine.Month = 1 AndAlso DataOraFine.Day = 1 Then
                comm = comm & " DATAORAFINE=null,"
            Else
                comm = comm & " DATAORAFINE='" & DataOraFine.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            comm = comm & " TOTALEORE=" & Round(TotaleOre, 6).ToString.Replace(",", ".") & ","
            comm = comm & " VALORETOTALE=" & Round(ValoreTotale, 6).ToString.Replace(",", ".") & ","
            comm = comm & " NUMDIPENDENTI=" & Round(NumDipendenti, 2).ToString.Replace(",", ".") & ","
            comm = comm & " CODICEDIPENDENTE=?,"
            comm = comm & " TOTALEDIFETTOSITA=" & Round(TotScarti, 6).ToString.Replace(",", ".") & ","
            comm = comm & " QTARECUPERATA=" & Round(TotRec, 6).ToString.Replace(",", ".") & ","
            comm = comm & " TOTALENONRECUPERATI=" & Round(TotNotRec, 6).ToString.Replace(",", ".") & ","
            comm = comm & " TOTOREPAUSAOR=" & Round(TotOrePausaOr, 6).ToString.Replace(",", ".") & ","
            comm = comm & " TOTOREPAUSAST=" & Round(TotOrePausaSt, 6).ToString.Replace(",", ".") & ","
            comm = comm & " QUANTITA=" & Round(Quantita, 6).ToString.Replace(",", ".") & ","
            comm = comm & " QUANTITASPECIFICA=" & Round(QuantitaSpecifica, 6).ToString.Replace(",", ".") & ","
            comm = comm & " QUANTITACONTROLLATA=" & Round(QuantitaControllata, 6).ToString.Replace(",", ".") & ","
            comm = comm & " QUANTITAVERSATA=" & Round(QtaVersata, 6).ToString.Replace(",", ".") & ","
            comm = comm & " NOTA=?,"
            comm = comm & " NUMEROMACCHINE=" & Round(NumeroMacchine, 2).ToString.Replace(",", ".") & ","
            comm = comm & " PESO=" & Round(Peso, 6).ToString.Replace(",", ".") & ","
            comm = comm & " COSTOORARIO=" & Round(CostoOrarioMacchina, 6).ToString.Replace(",", ".") & ","
            comm = comm & " COSTOORARIOMANODOPERA=" & Round(CostoOrarioManodopera, 6).ToString.Replace(",", ".")
            comm = comm & " WHERE CHIAVE=" & ChiaveRilevazione
            Dim cmd As OdbcCommand = New OdbcCommand(comm, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' When ValidateString returns Nothing, If(...) substitutes an empty string, so the
            ' column is never bound to a null value.
            cmd.Parameters.AddWithValue("@CODICEDIPENDENTE", If(Utility.ValidateString(CodiciDipendenti, MatchType.AlphaNumeric), ""))
            cmd.Parameters.AddWithValue("@NOTA", If(Utility.ValidateString(Nota, MatchType.AlphaNumeric), ""))
            If cmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaMovimentoMagazzino_Dati_" & ChiaveRilevazione)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Elimina - fase 2"
    ''' <summary>
    ''' Uses three connections: company data with a transaction, the archive database with its own
    ''' transaction, and a read connection without a transaction. Both transactions commit only
    ''' after the inner overload succeeds, and Finally closes all three connections on every path.
    ''' </summary>
    Public Function EliminaRilevazioneOreCYVINOR(ChiaveRilevazione As Integer, AggiornaGiacenzaInOrdine As Boolean) As Boolean
        Dim DBData As New OdbcConnection, DBDataTran As OdbcTransaction = Nothing, DBDataArchivio As New OdbcConnection, DBDataArchivioTran As OdbcTransaction = Nothing, DBDataRO As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            DBDataArchivio.ConnectionString = Login.DBArchivioString
            DBDataArchivio.Open()
            DBDataArchivioTran = DBDataArchivio.BeginTransaction
            DBDataRO.ConnectionString = Login.DBAziendaString
            DBDataRO.Open()
            If Not EliminaRilevazioneOreCYVINOR(DBDataRO, DBData, DBDataTran, DBDataArchivio, DBDataArchivioTran, ChiaveRilevazione, AggiornaGiacenzaInOrdine) Then
                Throw New Exception("er_EliminaRilevazioneOreCYVINOR")
            End If
            DBDataTran.Commit()
            ' Clearing the reference after the first commit means that, if the archive commit then
            ' throws, the handler rolls back only the archive transaction and does not call
            ' Rollback on one already committed.
            DBDataTran = Nothing
            DBDataArchivioTran.Commit()
            DBData.Close()
            DBDataArchivio.Close()
            DBDataRO.Close()
            Return True
        Catch ex As Exception
            ' Each transaction still open is rolled back before logging, and before Finally closes
            ' its connection.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            If DBDataArchivioTran IsNot Nothing Then
                DBDataArchivioTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBDataArchivio.State <> ConnectionState.Closed Then
                DBDataArchivio.Close()
            End If
            If DBDataRO.State <> ConnectionState.Closed Then
                DBDataRO.Close()
            End If
        End Try
    End Function
#End Region

End Class
