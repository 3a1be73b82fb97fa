' Spreads a purchase order's accruals and deferrals over the accounts of a supplier invoice, flags
' the invoice header for the accounting check, and reads and recalculates the invoice's customs
' tariff data. Most public methods come as overloads. The shorter ones open their own ODBC
' connections, and sometimes a transaction, and then delegate to the overload that takes
' connections and a transaction. Failures are logged through Utility.LogRecord and reported as
' False or Nothing rather than thrown. The full overloads never commit or roll back, so the
' caller's transaction decides whether their writes survive.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureFornitore

#Region "Impostazione controllo bit su fatture"

    ''' <summary>
    ''' Sums the order's invoice rows per standard account. Supplier invoices use VaTot minus any
    ''' reversed advance rows, and advance invoices use ValoreAssoluto. Each accrual of the order is
    ''' then allocated over those accounts in first-seen order, with one record inserted per account
    ''' per accrual. Any error returns False after logging, and the rows already inserted stay in
    ''' the caller's transaction. DBdataRead is only passed on to the flag and accounting-check
    ''' calls.
    ''' </summary>
    Public Function CalcolaRatRisDaOrdine(ByRef DBdataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                          ByVal ObjFatFor As TestataFatturaFornitore, _
                                          ByVal KOrdine As Integer) As Boolean
        Try
            Dim FunzioniOrd As New FunzioniOrdiniAcquisto(Login)
            ' Turns True after the first insert, even when the inserted amount is zero, so any
            ' order with at least one accrual and one account triggers the checks.
            Dim EseguiControlliContabili As Boolean = False
            Dim ListaRateiRisconti As ArrayList = FunzioniOrd.RecuperaListaRateiRiscontiDaKOrdine(DBData, DBDataTran, KOrdine)
            Dim ListaRighe As ArrayList = Nothing
            Dim ListaRigheStornate As ArrayList = Nothing
            ' For any other invoice type both lists stay Nothing, no account is built, nothing is
            ' inserted and the function still returns True.
            If ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                ListaRighe = RecuperaRigheFatturaFornitoreDaChiaveOrdine(DBData, DBDataTran, KOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                ' Reversed advance rows are loaded only for regular supplier invoices, so an
                ' advance invoice never has amounts subtracted.
                ListaRigheStornate = RecuperaRigheFatturaAccontoStornateDaChiaveOrdine(DBData, DBDataTran, KOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            ElseIf ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                ListaRighe = RecuperaRigheFatturaAccontoDaChiaveOrdine(DBData, DBDataTran, KOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, TelnoVan.TelnoVan.TipoOrdine.acquis)
            End If
            ' Maps each account to its amount not yet allocated; allocations below reduce these
            ' values in place across all accruals.
            Dim ArrayContoStandard As New Dictionary(Of String, Decimal)
            Dim RigheDaInserire As New ArrayList
            If Not ListaRighe Is Nothing AndAlso ListaRighe.Count > 0 Then
                ' Late-bound Object: ContoStandard, VaTot and ValoreAssoluto are resolved at run
                ' time, and a row lacking them throws and makes the function return False.
                Dim RigaFattura As Object

                For Each RigaFattura In ListaRighe
                    If Not ArrayContoStandard.ContainsKey(RigaFattura.ContoStandard) Then
                        'aggiunta dell'array per mantenere l'ordine di processamento delle imputazioni
                        RigheDaInserire.Add(RigaFattura.ContoStandard)
                        If ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                            ArrayContoStandard.Add(RigaFattura.ContoStandard, RigaFattura.VaTot)
                        ElseIf ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                            ArrayContoStandard.Add(RigaFattura.ContoStandard, RigaFattura.ValoreAssoluto)
                        End If
                    Else
                        If ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaFornitore Then
                            ArrayContoStandard(RigaFattura.ContoStandard) += RigaFattura.VaTot
                        ElseIf ObjFatFor.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                            ArrayContoStandard(RigaFattura.ContoStandard) += RigaFattura.ValoreAssoluto
                        End If
                    End If
                Next
            End If
            ' Reversed rows subtract from the same per-account totals, so an account can end up at
            ' zero or below.
            If Not ListaRigheStornate Is Nothing AndAlso ListaRigheStornate.Count > 0 Then

                For Each _RigaStornata As Object In ListaRigheStornate
                    Dim RigaStornata As RigaFatturaAccontoStornata = _RigaStornata
                    If Not ArrayContoStandard.ContainsKey(RigaStornata.ContoStandard) Then
                        RigheDaInserire.Add(RigaStornata.ContoStandard)
                        ' An account found only among reversed rows starts negative. For example,
                        ' a reversed 40 gives -40, and Math.Max later turns its allocation into 0.
                        ArrayContoStandard.Add(RigaStornata.ContoStandard, -RigaStornata.ValoreAssoluto)
                    Else
                        ArrayContoStandard(RigaStornata.ContoStandard) -= RigaStornata.ValoreAssoluto
                    End If
                Next
            End If
            If Not ListaRateiRisconti Is Nothing AndAlso ListaRateiRisconti.Count > 0 Then
                ' The cap is the amount of the accrual being allocated, set again for each
                ' accrual. It shrinks with every allocation made for that accrual.
                Dim MassimoImportoRatRis As Decimal = 0
                Dim i As Integer = 0
                For Each _RatRis As Object In ListaRateiRisconti
                    Dim RatRis As FunzioniOrdiniAcquisto.RateoRiscontoOrdAcq = _RatRis
                    ' Resets the cap to the full amount of this accrual before walking the
                    ' accounts again.
                    MassimoImportoRatRis = RatRis.Importo
                    For Each ContoStandard As String In RigheDaInserire
                        ' Reads what earlier accruals left on this account, not the original
                        ' total.
                        Dim ImportoImputazione As Decimal = ArrayContoStandard(ContoStandard)
                        Dim SaldoImputazione As Decimal = 0
                        ' Each allocation is the account's remaining amount. It is capped by what
                        ' is left of the current accrual amount and is never below zero. Example:
                        ' accruals of 100 and 50 with accounts A=120 and B=60: the first accrual
                        ' gives A 100 and B 0, because its cap is spent. The second accrual gives
                        ' A 20 and B 30.
                        If ImportoImputazione > MassimoImportoRatRis Then
                            SaldoImputazione = MassimoImportoRatRis
                        Else
                            SaldoImputazione = Math.Max(ImportoImputazione, 0)
                        End If
                        ' Amount in the second currency; it stays 0 when nothing is allocated.
                        Dim SaldoImputazioneM2 As Decimal = 0
                        If SaldoImputazione > 0 Then
                            ' Divides by the invoice exchange rate and rounds to 6 decimals away
                            ' from zero, e.g. 100 / 1.1 = 90.909091. Zero allocations skip the
                            ' division, so a zero Cambio only throws when an amount is positive.
                            SaldoImputazioneM2 = Math.Round(SaldoImputazione / ObjFatFor.Cambio, 6, MidpointRounding.AwayFromZero)
                        End If
                        ' Inserts a record for every account, including those whose allocation is
                        ' 0, carrying the accrual's type, competence dates and description. A
                        ' result of zero or less counts as failure.
                        i = InserisciRateoRiscontoFattFor(DBData, DBDataTran, ObjFatFor.Chiave, RatRis.Tipo, ContoStandard, RatRis.DataIniComp, RatRis.DataFineComp, ObjFatFor.Valuta, ObjFatFor.Cambio, SaldoImputazione, SaldoImputazioneM2, RatRis.Descrizione, False)
                        If i <= 0 Then
                            Throw New Exception("er_InserisciRateoRiscontoFattFor_" & ObjFatFor.Chiave & "_Ord_" & RatRis.KOrdine & "_Conto_" & ContoStandard)
                        End If
                        ' Both subtractions are needed: the first leaves the remainder for later
                        ' accruals, the second stops this accrual from exceeding its own amount.
                        ArrayContoStandard(ContoStandard) -= SaldoImputazione
                        MassimoImportoRatRis -= SaldoImputazione
                        EseguiControlliContabili = True
                    Next
                Next
            End If
            ' Skipped when nothing was inserted, so the header flag is left unchanged for orders
            ' without accruals.
            If EseguiControlliContabili Then
                'Settaggio del bit di controllo abilitazione per la contabilizzazione
                If Not ImpostaControlloRatRisFattura(DBdataRead, DBData, DBDataTran, ObjFatFor.Chiave, True) Then
                    Throw New Exception("er_ImpostaControlloRatRisFattura_" & ObjFatFor.Chiave)
                End If
                If Not ControllaErroriContabilita(DBdataRead, DBData, DBDataTran, ObjFatFor.Chiave) Then
                    Throw New Exception("er_ControllaErroriContabilita_" & ObjFatFor.Chiave)
                End If
            End If
            CalcolaRatRisDaOrdine = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CalcolaRatRisDaOrdine = False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained variant. It opens a read connection and a write connection with its own
    ''' transaction, delegates, and commits only on True. On False the transaction is neither
    ''' committed nor rolled back explicitly before the connections close in Finally.
    ''' </summary>
    Public Function ImpostaControlloRatRisFattura(ByVal Kfattura As Integer, ByVal Controlla As Boolean) As Boolean
        Dim CNSql As New OdbcConnection
        Dim CNSqlData As New OdbcConnection
        Dim DbTran As OdbcTransaction = Nothing
        Try
            CNSql.ConnectionString = Login.DBAziendaString
            CNSql.Open()
            CNSqlData.ConnectionString = Login.DBAziendaString
            CNSqlData.Open()
            DbTran = CNSqlData.BeginTransaction()
            Dim Result As Boolean = ImpostaControlloRatRisFattura(CNSql, CNSqlData, DbTran, Kfattura, Controlla)
            If Result Then
                DbTran.Commit()
            End If
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DbTran is Nothing if the failure happened while opening connections, so rollback is
            ' only attempted once a transaction exists.
            If Not DbTran Is Nothing Then
                DbTran.Rollback()
            End If
            Return False
        Finally
            If CNSqlData.State <> ConnectionState.Closed Then
                CNSqlData.Close()
            End If
            If CNSql.State <> ConnectionState.Closed Then
                CNSql.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's write connection and transaction but opens and always closes its own read
    ''' connection for the accounting check.
    ''' </summary>
    Public Function ImpostaControlloRatRisFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Kfattura As Integer, ByVal Controlla As Boolean) As Boolean
        Dim CnSql As New OdbcConnection
        Try
            CnSql.ConnectionString = Login.DBAziendaString
            CnSql.Open()
            Dim Result As Boolean = ImpostaControlloRatRisFattura(CnSql, DBData, DBDataTran, Kfattura, Controlla)
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If CnSql.State <> ConnectionState.Closed Then
                CnSql.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes the flag inside the caller's transaction, then runs the accounting error check for
    ''' the same invoice; either failing returns False. It does not commit.
    ''' </summary>
    Public Function ImpostaControlloRatRisFattura(ByRef DBDataread As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Kfattura As Integer, ByVal Controlla As Boolean) As Boolean
        Try
            Dim Condizione As New System.Collections.Specialized.StringCollection
            ' The key is an Integer, so concatenating it yields a plain numeric condition.
            Condizione.Add("CHIAVE = " & Kfattura)
            ' SetFlag's result is treated as an affected-row count: zero means no header with that
            ' key, which is reported as failure.
            If Utility.SetFlag(DBData, DBDataTran, "dt_fatfor_head", Controlla, "CONTROLLARATRIS", Condizione) <= 0 Then
                Throw New Exception("er_ImpostaControlloRatRisFattura_" & Kfattura)
            End If
            If Not ControllaErroriContabilita(DBDataread, DBData, DBDataTran, Kfattura) Then
                Throw New Exception("er_ControllaErroriContabilita_" & Kfattura)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Gestione tariffa doganale"

    ''' <summary>
    ''' Maps the current DataRow of an enumerator into a new TariffaDoganaleFtFo. The caller must
    ''' already have called MoveNext. A column that is missing or can't be converted to its field is
    ''' logged, and Nothing is returned instead of a partial object.
    ''' </summary>
    Private Function RiempiStrutturaTariffaDoganaleFtFo(ByVal RigheDati As System.Collections.IEnumerator) As TariffaDoganaleFtFo
        Try
            Dim TariffaFattForn As New TariffaDoganaleFtFo

            TariffaFattForn.Chiave = RigheDati.Current("CHIAVE")
            TariffaFattForn.ChiaveFattura = RigheDati.Current("CHIAVEFATTURA")
            TariffaFattForn.CodiceTariffa = RigheDati.Current("CODICETARIFFA")
            TariffaFattForn.Qta = RigheDati.Current("QTA")
            TariffaFattForn.PesoNetto = RigheDati.Current("PESONETTO")
            TariffaFattForn.PesoLordo = RigheDati.Current("PESOLORDO")
            TariffaFattForn.ValoreMerc = RigheDati.Current("VALOREMERC")
            TariffaFattForn.ValoreAgg = RigheDati.Current("VALOREAGG")
            TariffaFattForn.VaTot = RigheDati.Current("VATOT")
            TariffaFattForn.Valuta = RigheDati.Current("VALUTA")
            TariffaFattForn.Cambio = RigheDati.Current("CAMBIO")
            TariffaFattForn.ValoreMercVA = RigheDati.Current("VALOREMERCVA")
            TariffaFattForn.ValoreAggVa = RigheDati.Current("VALOREAGGVA")
            TariffaFattForn.VaTotVA = RigheDati.Current("VATOTVA")
            TariffaFattForn.MadeIn = RigheDati.Current("MADEIN")

            Return TariffaFattForn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction, reads, and closes it in both the normal and
    ''' failure paths.
    ''' </summary>
    Public Function RecuperaTariffaDoganaleFtFo(ByVal Chiave As Integer) As TariffaDoganaleFtFo
        Dim CNSql As New OdbcConnection
        Try
            CNSql.ConnectionString = Login.DBAziendaString
            CNSql.Open()
            Dim TarifaDoganale As TariffaDoganaleFtFo = RecuperaTariffaDoganaleFtFo(CNSql, Nothing, Chiave)
            CNSql.Close()
            Return TarifaDoganale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CNSql.State <> ConnectionState.Closed Then
                CNSql.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes a Nothing transaction so the full overload builds a plain command.
    ''' </summary>
    Public Function RecuperaTariffaDoganaleFtFo(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As TariffaDoganaleFtFo
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaTariffaDoganaleFtFo(DBdata, DBDataTran, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the tariff row with the given key. It returns Nothing when no row matches or mapping
    ''' fails; if several rows matched, the last one read wins.
    ''' </summary>
    Public Function RecuperaTariffaDoganaleFtFo(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As TariffaDoganaleFtFo
        Try
            Dim TariffaRecuperata As TariffaDoganaleFtFo = Nothing

            ' Unlike the invoice-level query below, this one applies no STATO or DITTA filter.
            Dim strQuery As String = "SELECT * FROM dt_fatfor_tarif WHERE CHIAVE=" & Chiave
            Dim dbAccess As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction,
            ' hence the two constructors.
            If DBdataTran Is Nothing Then
                dbAccess = New OdbcCommand(strQuery, DBdata)
            Else
                dbAccess = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            Dim AdpReader As New OdbcDataAdapter(dbAccess)
            Dim TariffaData As New DataTable
            AdpReader.Fill(TariffaData)
            Dim CurrTariffa As System.Collections.IEnumerator = TariffaData.Rows.GetEnumerator
            While CurrTariffa.MoveNext()
                TariffaRecuperata = RiempiStrutturaTariffaDoganaleFtFo(CurrTariffa)
            End While

            Return TariffaRecuperata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and returns the tariff rows of one invoice,
    ''' or Nothing on error.
    ''' </summary>
    Public Function RecuperaRigheTariffaDaKFattura(ByVal KFattura As Integer) As ArrayList
        Dim CNSql As New OdbcConnection
        Try
            CNSql.ConnectionString = Login.DBAziendaString
            CNSql.Open()
            Dim RigheTarifa As ArrayList = RecuperaRigheTariffaDaKFattura(CNSql, Nothing, KFattura)
            CNSql.Close()
            Return RigheTarifa
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CNSql.State <> ConnectionState.Closed Then
                CNSql.Close()
            End If
        End Try
    End Function
    Public Function RecuperaRigheTariffaDaKFattura(ByRef DBdata As OdbcConnection, ByVal KFattura As Integer) As ArrayList
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaRigheTariffaDaKFattura(DBdata, DBDataTran, KFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the invoice's tariff rows whose STATO is empty or NULL and whose DITTA is empty,
    ''' NULL or the current company. An empty list means no match. A row that fails mapping is added
    ''' as a Nothing entry.
    ''' </summary>
    Public Function RecuperaRigheTariffaDaKFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattura As Integer) As ArrayList
        Try
            Dim TestatafattforRecuperata As New ArrayList

            ' The company is bound through the ? placeholder while the integer invoice key is
            ' concatenated.
            Dim strQuery As String = "SELECT * FROM dt_fatfor_tarif WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) AND CHIAVEFATTURA=" & KFattura
            Dim dbAccess As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                dbAccess = New OdbcCommand(strQuery, DBdata)
            Else
                dbAccess = New OdbcCommand(strQuery, DBdata, DBdataTran)
            End If
            ' ODBC parameters are positional, so the name is ignored. A Nothing company becomes an
            ' empty string, which still matches rows with an empty DITTA.
            dbAccess.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim AdpReader As New OdbcDataAdapter(dbAccess)
            Dim FatturaData As New DataTable
            AdpReader.Fill(FatturaData)
            Dim CurrFattura As System.Collections.IEnumerator = FatturaData.Rows.GetEnumerator
            While CurrFattura.MoveNext()
                TestatafattforRecuperata.Add(RiempiStrutturaTariffaDoganaleFtFo(CurrFattura))
            End While

            Return TestatafattforRecuperata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaTotaliPerTariffaDoganale(ByVal ChiaveFattura As Integer) As Hashtable
        Dim CNSql As New OdbcConnection
        Try
            CNSql.ConnectionString = Login.DBAziendaString
            CNSql.Open()
            Dim RigheTotali As Hashtable = RecuperaTotaliPerTariffaDoganale(CNSql, Nothing, ChiaveFattura)
            CNSql.Close()
            Return RigheTotali
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CNSql.State <> ConnectionState.Closed Then
                CNSql.Close()
            End If
        End Try
    End Function
    Public Function RecuperaTotaliPerTariffaDoganale(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer) As Hashtable
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            Return RecuperaTotaliPerTariffaDoganale(DBdata, DBDataTran, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sums VATOT of the invoice rows per customs tariff code, applying the same company and state
    ''' filters as above. It returns a Hashtable of code to Decimal total, or Nothing on error.
    ''' </summary>
    Public Function RecuperaTotaliPerTariffaDoganale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFattura As Integer) As Hashtable
        Try
            Dim RigheRestituire As New Hashtable

            Dim SqlQuery As String = "SELECT TARIFFADOGANALE, SUM(VATOT) AS VATOT FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CHIAVEFATTURA=" & ChiaveFattura
            ' Rows with an empty tariff code are excluded; NULL codes are excluded too, since
            ' comparing NULL with '' is never true. The ORDER BY is lost once the results land in
            ' the Hashtable.
            SqlQuery += " AND TARIFFADOGANALE<>'' GROUP BY TARIFFADOGANALE ORDER BY TARIFFADOGANALE"

            Dim CommandTotale As New OdbcCommand(SqlQuery, DBdata)
            ' Rebuilds the command with the transaction when one is supplied, so it can run on a
            ' connection with pending writes.
            If DBdataTran Is Nothing = False Then CommandTotale = New OdbcCommand(SqlQuery, DBdata, DBdataTran)
            CommandTotale.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))

            Dim DtrTotali As OdbcDataReader = CommandTotale.ExecuteReader
            While DtrTotali.Read
                ' Each code appears once thanks to GROUP BY, so Hashtable.Add never meets a
                ' duplicate key.
                RigheRestituire.Add(DtrTotali.Item("TARIFFADOGANALE"), Decimal.Parse(DtrTotali.Item("VATOT")))
            End While
            DtrTotali.Close()

            Return RigheRestituire
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a read connection and a write connection with a transaction, runs the recalculation
    ''' overload and commits only if it succeeds; any failure rolls back and returns False.
    ''' </summary>
    Public Function RicalcolaTariffaDoganale(ByVal ChiaveFattura As Integer) As Boolean
        Dim CnData As New OdbcConnection
        Dim CnDataWrite As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            CnData.ConnectionString = Login.DBAziendaString
            CnData.Open()
            CnDataWrite.ConnectionString = Login.DBAziendaString
            CnDataWrite.Open()
            DBDataTran = CnDataWrite.BeginTransaction

            ' This overload takes the write connection and transaction first and the read
            ' connection last, unlike the read-first order of the flag methods above.
            If Not RicalcolaTariffaDoganale(CnDataWrite, DBDataTran, CnData, ChiaveFattura) Then
                Throw New Exception("er_InserisciTarifaDoganaleFattura")
            End If

            DBDataTran.Commit()
            CnDataWrite.Close()
            CnData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If CnDataWrite.State <> ConnectionState.Closed Then CnDataWrite.Close()
            If CnData.State <> ConnectionState.Closed Then CnData.Close()
        End Try
    End Function
#End Region

End Class
