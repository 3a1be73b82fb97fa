' Rebuilds the cost figures of one job, or of every job when no job is selected, by clearing
' earlier results and then turning supplier documents into cost records. The function reads five
' groups of rows through dbDataRead: product purchase-order lines, conto-visione purchase lines,
' product conto-lavoro order lines, conto-visione conto-lavoro lines, and conto-visione supplier
' invoice rows with no order. Each group becomes calls to InserisciCostoStatistico_CYVINOR, which
' receives CalcoloTemp so the same code serves the temporary and the final calculation. In final
' mode the two quantity-based groups also pass each component's share to
' CYVINOR_CalCosti_CostiComm_AggCostoComponente. All deletes, updates and inserts run on DBdata
' inside DBdataTran, and any exception ends the run with a logged error and False.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports ConvalidateSerialKey.SerialKey

Imports Siberix.ReportWriter.Report
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

Partial Public Class FunzioniCommessa

#Region "Calcolo Costi Commessa"

    ''' <summary>
    ''' Recalculates job costs for CommessaSel within an optional date window and returns True on
    ''' success. FiltroDataInzio and FiltroDataFine are integer dates compared directly with the
    ''' integer date columns; comparing an Integer with Nothing in VB means comparing it with 0, so
    ''' a zero start or end disables that bound. CalcoloTemp picks the clearing step and is
    ''' forwarded to every InserisciCostoStatistico_CYVINOR call. Callers must supply an open DBdata
    ''' with an active DBdataTran, because every write is bound to that transaction.
    ''' </summary>
    Public Function CYVINOR_CalCosti_CostiComm(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByRef dbDataRead As System.Data.Odbc.OdbcConnection, ByVal CalcoloTemp As Boolean, ByVal CommessaSel As String, ByVal FiltroDataInzio As Integer, ByVal FiltroDataFine As Integer) As Boolean
        Try
            ' Both helpers are built from the current Login and are used only to apply the nine
            ' row discounts to an order price: the first for purchase lines, the second for
            ' conto-lavoro lines.
            Dim FOrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim FOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)

            ' One table, created before any section runs, is handed to every cost-item lookup done
            ' with TipoProdotto.Prodotto, in both the purchase and the conto-lavoro sections.
            ' Whatever the lookup stores in it therefore stays available for the rest of the run.
            Dim htCYVINOR_CalCosti_CostiComm_CostiComM_VociDiCosto_Prodotto As New Hashtable 'Key ArticoloDiMagazzino Value CodiceVoceDiCosto
            ' Counterpart of the table above for lookups done with TipoProdotto.VoceDiSpesa. It is
            ' shared by the two conto-visione sections and the section for invoices without an
            ' order.
            Dim htCYVINOR_CalCosti_CostiComm_CostiComM_VociDiCosto_VoceDiSpesa As New Hashtable 'Key VoceDiSpesa Value CodiceVoceDiCosto

            'Azzeramento dell'eventuale precedente Calcolo
            Dim stm As String = ""
            Dim cmd As Odbc.OdbcCommand = Nothing
            Dim nRecord As Integer = 0

            ' Temporary mode clears only tm_comm_costi. Final mode clears dt_commes_costi and
            ' zeroes the cost columns of dt_commes_detail. Both use the same job filter as the
            ' reads below, so the scope cleared matches the scope recalculated.
            If CalcoloTemp = True Then
                stm = "DELETE FROM tm_comm_costi"
                If CommessaSel <> "" Then stm &= " WHERE COMMESSA=?"
                cmd = New Odbc.OdbcCommand(stm, DBdata, DBdataTran)
                ' An empty or Nothing selection deletes the rows of every job. It
                ' acts as a wildcard.
                If CommessaSel <> "" Then cmd.Parameters.AddWithValue("COMMESSA", CommessaSel)
                nRecord = cmd.ExecuteNonQuery()
            Else
                stm = "DELETE FROM dt_commes_costi"
                If CommessaSel <> "" Then stm &= " WHERE COMMESSA=?"
                cmd = New Odbc.OdbcCommand(stm, DBdata, DBdataTran)
                If CommessaSel <> "" Then cmd.Parameters.AddWithValue("COMMESSA", CommessaSel)
                nRecord = cmd.ExecuteNonQuery()

                ' Sixteen cost columns are reset: own, derived, to-confirm own and to-confirm
                ' derived totals. This includes production and material costs, which this function
                ' never books again. The detail table is filtered on CODICECOMMESSA, while the
                ' cost table above uses COMMESSA.
                stm = "UPDATE dt_commes_detail SET "
                stm &= " COSTOACQUISTI=0,COSTOCONTOLAVORO=0,COSTOPRODUZIONE=0,COSTOMATERIALE=0,TOTALECOSTOPROPRIO=0,"
                stm &= " COSTODERIVATOACQUISTI=0,COSTODERIVATOCONTOLAVORO=0,COSTODERIVATOPRODUZIONE=0,COSTODERIVATOMATERIALE=0,TOTALECOSTODERIVATO=0,"
                stm &= " COSTOACQUISTIDACONF=0,COSTOCONTOLAVORODACONF=0,TOTALECOSTOPROPRIODACONF=0,"
                stm &= " COSTODERIVATOACQUISTIDACONF=0,COSTODERIVATOCONTOLAVORODACONF=0,TOTALECOSTODERIVATODACONF=0"
                If CommessaSel <> "" Then stm &= " WHERE CODICECOMMESSA=?"
                cmd = New Odbc.OdbcCommand(stm, DBdata, DBdataTran)
                If CommessaSel <> "" Then cmd.Parameters.AddWithValue("CODICECOMMESSA", CommessaSel)
                nRecord = cmd.ExecuteNonQuery()
            End If

            'Calcolo acquisti (acquisti in quantità secondo la competenza, acquisti in valore secondo il prezzo)
            stm = "SELECT * FROM dt_ordacq_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND " & _
                  "TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoGestioneScarichiAResiduo & "')"
            ' Purchase product lines must match the selected job exactly. The conto-visione
            ' sections below use LIKE instead, because their job column can hold a comma-separated
            ' list.
            If CommessaSel <> "" Then stm &= " AND CODICECOMMESSA=?"
            'se c'è solo la query sulla data di emissione, significa che alla data di emissione c'era ancora tutto mentre se ho anche quella sulla data di fattura è importante che quella riga effettivamente presente in fattura
            '(tiene conto delle date di fatturazione passate per parametro e della evadibilita
            If FiltroDataInzio <> Nothing Then stm &= " AND (SELECT COALESCE(MAX(DATAFATTURA), " & FiltroDataInzio & ") FROM dt_fatfor_rows WHERE TIPOORDINE= 'A' and CHIAVERIGAORDINE= dt_ordacq_rows.CHIAVE) >=" & FiltroDataInzio
            ' Document reads use dbDataRead without the transaction, while detail lookups and all
            ' writes go through DBdata and DBdataTran.
            cmd = New Odbc.OdbcCommand(stm, dbDataRead)
            ' ODBC parameters are positional, so they must be added in the same order as the ?
            ' marks: DITTA first, then the job code only when the job filter was appended. A
            ' Nothing company becomes an empty string, which still matches rows whose DITTA is
            ' NULL or empty.
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            If CommessaSel <> "" Then cmd.Parameters.AddWithValue("CODICECOMMESSA", CommessaSel)
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim ds As New DataTable
            da.Fill(ds)
            ' Each purchase order line goes through up to three phases: invoiced quantity,
            ' received but uninvoiced quantity, and open remainder. Each phase spreads its
            ' quantity over the job components linked to the line.
            For Each d As DataRow In ds.Rows

                Dim EvaditoQ As Boolean = False  'devo controllare se per la riga fatto acquisti, sia stata messa a saldo a zero e gestire anche gli scarichi a residuo
                Dim Chiave As Integer = d("CHIAVE")
                Dim CodiceCommessaOV As String = d("CODICECOMMESSA")
                Dim codiceProdottoOV As String = d("CODICEPRODOTTO")
                ' DATAORDINE is read as text, with the year in the first four characters and the
                ' month in the next two. For example, 20230415 gives yyyyOV 2023 and mmOV 4. A
                ' value shorter than six characters throws, which aborts the whole run.
                Dim mmOV As Integer = d("DATAORDINE").ToString.Substring(4, 2)
                Dim yyyyOV As Integer = d("DATAORDINE").ToString.Substring(0, 4)
                ' QuantitaOV starts as the ordered quantity and is reduced by each invoice row and
                ' each uninvoiced delivery note row. What remains is the open quantity booked at
                ' the end. It can go below zero when the documents exceed the order.
                Dim QuantitaOV As Decimal = d("QUANTITA")
                ' The price-confirmation state is forwarded with the delivery-note and open-order
                ' bookings. Invoice bookings pass StatoConfermaPrezzo.PrezzoConfermato instead.
                Dim statoAvanz As StatoConfermaPrezzo = d("PREZZODADEFINIRE")

                Dim CYVINOR_CalCosti_CostiComm_CodiceTipoCosto As String = "FORNITORE"
                Dim CYVINOR_CalCosti_CostiComm_CodiceElemento As String = d("CODICEFORNITORE")
                Dim CYVINOR_CalCosti_CostiComm_CodiceVoceCosto As String = d("VOCEDICOSTO")

                ' A blank or null cost item on the row is resolved from the product code through
                ' the Prodotto cache.
                If If(CYVINOR_CalCosti_CostiComm_CodiceVoceCosto, "").Trim = "" Then
                    'Recupero la voce di costo, dal codice di articolo di magazzino manageriale
                    CYVINOR_CalCosti_CostiComm_CodiceVoceCosto = CYVINOR_CalCosti_CostiComm_CostiComM_RecVoceDiCosto(dbDataRead, TipoProdotto.Prodotto, codiceProdottoOV, htCYVINOR_CalCosti_CostiComm_CostiComM_VociDiCosto_Prodotto)
                    ' A missing cost item stops the whole calculation. The exception is caught at
                    ' the end, logged, and turned into a False result, with the order key carried
                    ' in the message.
                    If CYVINOR_CalCosti_CostiComm_CodiceVoceCosto Is Nothing Then Throw New Exception("er_VoceDiCosto_kro_" & Chiave)
                End If

                'Scalo le percentuali di sconto sul prezzizzo e traduco il prezzo
                Dim PrezzoValuta As Decimal = FOrdiniAcquisto.CalcolaPrezzoScontatoRigaOrdine(d("PREZZO"), d("SCONTO1"), d("SCONTO2"), d("SCONTO3"), d("SCONTO4"), d("SCONTO5"), d("SCONTO6"), d("SCONTO7"), d("SCONTO8"), d("SCONTO9"))
                Dim PrezzoEuro As Decimal = PrezzoValuta
                ' Conversion to company currency uses the order date as the exchange date.
                ' PrezzoEuro is used only for the open-remainder bookings.
                If Login.ValutaAzienda <> d("VALUTA") Then
                    Dim cambioApplicato As Decimal = 0
                    PrezzoEuro = Utility.CambioValuta(dbDataRead, Login.ValutaAzienda, d("VALUTA"), d("DATAORDINE"), PrezzoValuta, cambioApplicato)
                    ' A zero applied rate left by Utility.CambioValuta is treated as failure to
                    ' find a rate, and the run is aborted.
                    If cambioApplicato = 0 Then Throw New Exception("er_CambioUtilizzato") 'Si è verificato un errore durante il recupero del cambio 
                End If

                'Recupero le variabili utilizzate nella formula
                Dim QuantitaEvasaOV As String = d("QUANTITAEVASA")
                Dim QuantitaRicevutaRTV As String = d("QUANTITARICEVUTA")

                'Verifico eventuale legame competenziale con un altra commessa se non c'è assume quella padre
                Dim ArrayCompetenze As New ArrayList
                ' Each link row ties this purchase line (TIPOORDINE 'A') to a request with a
                ' competence quantity. The request in turn points to a job detail row.
                stm = "SELECT * FROM dt_rich_leg WHERE " & _
                      " CHIAVERIGAORDINE=" & Chiave & " AND TIPOORDINE='A'"
                cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                da = New Odbc.OdbcDataAdapter(cmd)
                Dim dati As New DataTable
                da.Fill(dati)
                For Each dr As DataRow In dati.Rows
                    Dim KeyCompetenza As Decimal = dr("COMPETENZA")
                    Dim KeyRichiesta As String = dr("CHIAVERICHIESTA")
                    stm = "SELECT CHIAVEDETTAGLIORIGACOMMESSA FROM dt_rich WHERE CHIAVE=" & KeyRichiesta
                    cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                    ' Appending "" turns a missing request row (Nothing from ExecuteScalar) into
                    ' an empty detail key.
                    Dim KeyComponente As String = cmd.ExecuteScalar() & ""
                    Dim DettaglioComponente As PWKernel.FunzioniCommessa.DettaglioRigaCommessa
                    ' The detail is read through DBdata inside the transaction, not through
                    ' dbDataRead.
                    DettaglioComponente = Me.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, KeyComponente)

                    ' Links whose detail has no full code are dropped. Their competence quantity
                    ' then ends up in the residual booked on the order's own job.
                    If If(DettaglioComponente.CodiceCompleto, "") <> "" Then
                        Dim codiceComponente As String = DettaglioComponente.CodiceCompleto
                        'tolgo il codice della commessa padre
                        If codiceComponente.StartsWith(CodiceCommessaOV & "-") Then
                            codiceComponente = codiceComponente.Substring(CodiceCommessaOV.Length + 1)
                        End If
                        ' Only codes of at least 18 characters keep a component code, truncated to
                        ' 18. Shorter codes keep the entry but with an empty component code.
                        If codiceComponente.Length >= 18 Then
                            codiceComponente = codiceComponente.Substring(0, 18)
                        Else
                            codiceComponente = ""
                        End If
                        ' The decimal is turned into text with the current culture, and
                        ' Decimal.Parse later reads it back with the same culture, so the quantity
                        ' round-trips within one run.
                        Dim stringaComponente As String = KeyCompetenza & ";" & KeyComponente & ";" & codiceComponente
                        ArrayCompetenze.Add(stringaComponente)
                    End If
                Next

                'PARTE QUANTITATIVA EVASIONE
                If QuantitaEvasaOV > 0 Then
                    'Prendo le fatture di acquisto collegate
                    stm = "SELECT * FROM dt_fatfor_rows WHERE TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoGestioneScarichiAResiduo & "') AND CHIAVERIGAORDINE=" & Chiave
                    ' Invoice rows are those of product type linked to this purchase line. They
                    ' are filtered on the row's competence date, not on the invoice date used in
                    ' the outer query.
                    stm &= " AND TIPOORDINE='A'"
                    If FiltroDataInzio <> Nothing Then stm &= " AND DATACOMPETENZARIGA >=" & FiltroDataInzio
                    If FiltroDataFine <> Nothing Then stm &= " AND DATACOMPETENZARIGA <=" & FiltroDataFine
                    cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                    da = New OdbcDataAdapter(cmd)
                    dati = New DataTable
                    da.Fill(dati)

                    ' Competence entries still usable after invoicing are collected here across
                    ' every invoice row of this line. The list then replaces ArrayCompetenze for
                    ' the next phases.
                    Dim tempArrayCompForEvasa As New ArrayList
                    For Each dr As DataRow In dati.Rows
                        ' Any invoice row found marks the line as moved, which later allows the
                        ' open remainder to be booked regardless of the order date.
                        EvaditoQ = True

                        Dim QtaFattura As Decimal = dr("QUANTITA")
                        Dim QuantitaResiduaf As Decimal = dr("QUANTITA")
                        Dim PrezzoFattura As Decimal = dr("PREZZO")

                        ' Invoice quantity is spread over entries in list order, each taking at
                        ' most its competence quantity. Example: entries 5 for K1 and 3 for K2,
                        ' invoice quantity 6 at price 10. K1 gets 5 (50), K2 gets 1 (10), and the
                        ' residual becomes 0.
                        For Each voceComp As String In ArrayCompetenze
                            Dim qtaCompetenza As Decimal = Decimal.Parse(voceComp.Split(";")(0))
                            Dim kComponente As String = voceComp.Split(";")(1)
                            Dim codComponente As String = voceComp.Split(";")(2)

                            If QuantitaResiduaf > 0 Then
                                Dim QtaDaEvadereFaV As Decimal = Math.Min(qtaCompetenza, QuantitaResiduaf)

                                ' The cost booked is quantity share times invoice price, under the
                                ' component code of the entry and the order's job.
                                If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.FaVers, CodiceCommessaOV, codComponente, TipoProdotto.Prodotto, codiceProdottoOV, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mmOV, yyyyOV, QtaDaEvadereFaV * PrezzoFattura, QtaDaEvadereFaV, , , CYVINOR_CalCosti_CostiComm_CodiceVoceCosto) Then
                                    Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_FATTACQ")
                                End If

                                'devo inserire il costo delle fatture, anche nella tabella dei costi consuntivi (dt_commes_costi)
                                If CalcoloTemp = False Then
                                    ' Only the final calculation also adds the share to the job
                                    ' detail of the component, as a purchase cost with confirmed
                                    ' price.
                                    If Not CYVINOR_CalCosti_CostiComm_AggCostoComponente(DBdata, DBdataTran, kComponente, QtaDaEvadereFaV * PrezzoFattura, CYVINOR_TipoCostoXCalcolo.Acquisto, StatoConfermaPrezzo.PrezzoConfermato) Then
                                        Throw New Exception("er_CYVINOR_CalcoloCostiCommessa_AggCostoComponente_ADD_FATTACQ")
                                    End If
                                End If

                                ' An entry survives only if it was not fully exceeded, that is,
                                ' its quantity was at least the residual before this share. It is
                                ' carried forward as its original string, with its original
                                ' quantity. In the example above, K1 (5 < 6) is dropped and K2 (3
                                ' >= 1) is kept as "3;K2;…".
                                If qtaCompetenza >= QuantitaResiduaf Then
                                    Dim stringaComp As String = QuantitaResiduaf & ";" & kComponente & ";" & codComponente
                                    tempArrayCompForEvasa.Add(voceComp)
                                End If
                                QuantitaResiduaf = QuantitaResiduaf - QtaDaEvadereFaV
                            Else
                                Dim stringaComp As String = qtaCompetenza & ";" & kComponente & ";" & codComponente
                                tempArrayCompForEvasa.Add(voceComp)
                            End If
                        Next
                        ' Quantity beyond all linked competences is booked without a component
                        ' code and without a job detail update. Example: invoice quantity 10
                        ' against entries totalling 8 leaves 2 booked as residual.
                        If QuantitaResiduaf > 0 Then
                            'recupero il codice commessa a cui mettere il residuo
                            Dim commessaPerResiduoa As String
                            If If(CodiceCommessaOV, "").Trim <> "" Then
                                commessaPerResiduoa = CodiceCommessaOV
                            Else
                                ' Order lines with a blank job code send their residual to job
                                ' code 01.
                                commessaPerResiduoa = "01"
                            End If

                            'se avanza della quantità soprasfatturata
                            If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.FaVers, commessaPerResiduoa, "", TipoProdotto.Prodotto, codiceProdottoOV, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mmOV, yyyyOV, QuantitaResiduaf * PrezzoFattura, QuantitaResiduaf, , , CYVINOR_CalCosti_CostiComm_CodiceVoceCosto) Then
                                Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_FATTACQ_QR")
                            End If
                        End If
                        ' The whole invoice quantity is subtracted, including the part booked as
                        ' residual. For example, ordered 10 and invoiced 6 leaves 4 for the next
                        ' phases.
                        QuantitaOV = QuantitaOV - QtaFattura
                    Next
                    ' If no invoice row passed the date filter, the collected list is empty. The
                    ' next phases then find no competence entries and book everything on the
                    ' residual job.
                    ArrayCompetenze = tempArrayCompForEvasa.Clone
                End If

                'PARTE QUANTITATIVA RICEVIMENTO
                If QuantitaRicevutaRTV > 0 Then
                    'Prendo i ddt del fornitore
                    stm = "SELECT * FROM dt_ddtfor_rows WHERE " & _
                          "CHIAVERIGAORDINE=" & Chiave & " AND TIPOORDINE='A'"
                    ' Without an end date, delivery-note rows whose AVANZAMETOFATTURAZIONE is 'C'
                    ' are left out. With an end date they are read and left to the invoice check
                    ' below.
                    If FiltroDataFine = Nothing Then stm &= " AND AVANZAMETOFATTURAZIONE<>'C'"
                    If FiltroDataInzio <> Nothing Then stm &= " AND DATADDT>=" & FiltroDataInzio
                    If FiltroDataFine <> Nothing Then stm &= " AND DATADDT <=" & FiltroDataFine
                    cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                    da = New Odbc.OdbcDataAdapter(cmd)
                    dati = New DataTable
                    da.Fill(dati)

                    Dim tempArrayCompForRic As New ArrayList
                    For Each dr As DataRow In dati.Rows
                        'Se esiste una fattura ad esso collegata lo considero gia' evaso 
                        stm = "SELECT COUNT(CHIAVE) FROM dt_fatfor_rows WHERE TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoGestioneScarichiAResiduo & "') AND CHIAVERIGADDT=" & dr("CHIAVE")
                        ' The invoice count uses the same competence window as the invoice phase,
                        ' so an invoice outside the window does not mark the delivery note as
                        ' invoiced.
                        If FiltroDataInzio <> Nothing Then stm &= " AND DATACOMPETENZARIGA >=" & FiltroDataInzio
                        If FiltroDataFine <> Nothing Then stm &= " AND DATACOMPETENZARIGA <=" & FiltroDataFine
                        Dim cmdFatt As New Odbc.OdbcCommand(stm, dbDataRead)
                        Dim VerificaInFattura As Object = cmdFatt.ExecuteScalar
                        ' A null, missing or zero count means the delivery note has no invoice in
                        ' range, so its quantity is booked as received. Short-circuiting keeps the
                        ' numeric comparison away from null values. Delivery notes with an invoice
                        ' are skipped and do not reduce QuantitaOV.
                        If Not (VerificaInFattura IsNot DBNull.Value AndAlso VerificaInFattura IsNot Nothing) OrElse VerificaInFattura <= 0 Then
                            EvaditoQ = True

                            ' The delivery-note quantity is valued at the delivery note's own
                            ' PREZZO, with the same spreading over competence entries as the
                            ' invoice phase.
                            Dim QtaDDT As Decimal = dr("QUANTITA")
                            Dim QuantitaResiduare As Decimal = dr("QUANTITA")
                            Dim PrezzoDDT As Decimal = dr("PREZZO")

                            For Each voceComp As String In ArrayCompetenze
                                Dim qtaCompetenza As Decimal = Decimal.Parse(voceComp.Split(";")(0))
                                Dim kComponente As String = voceComp.Split(";")(1)
                                Dim codComponente As String = voceComp.Split(";")(2)

                                If QuantitaResiduare > 0 Then
                                    Dim QtaDaEvadereRiV As Decimal = Math.Min(qtaCompetenza, QuantitaResiduare)

                                    ' Received quantities carry the order's price-confirmation
                                    ' state, both in the statistic and, in final mode, in the
                                    ' component cost.
                                    If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.RicVers, CodiceCommessaOV, codComponente, TipoProdotto.Prodotto, codiceProdottoOV, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mmOV, yyyyOV, QtaDaEvadereRiV * PrezzoDDT, QtaDaEvadereRiV, , , CYVINOR_CalCosti_CostiComm_CodiceVoceCosto, statoAvanz) Then
                                        Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_DDT")
                                    End If

                                    'devo inserire il costo dei ddt, anche nella tabella dei costi consuntivi (dt_commes_costi)
                                    If CalcoloTemp = False Then
                                        If Not CYVINOR_CalCosti_CostiComm_AggCostoComponente(DBdata, DBdataTran, kComponente, QtaDaEvadereRiV * PrezzoDDT, CYVINOR_TipoCostoXCalcolo.Acquisto, statoAvanz) Then
                                            Throw New Exception("er_CYVINOR_CalcoloCostiCommessa_AggCostoComponente_ADD_DDT")
                                        End If
                                    End If

                                    'devo tenere per il successivo passaggio solo la parte di competenza del'ordine non ancora evasa/ricevuta
                                    If qtaCompetenza >= QuantitaResiduare Then
                                        Dim stringaComp As String = QuantitaResiduare & ";" & kComponente & ";" & codComponente
                                        tempArrayCompForRic.Add(voceComp)
                                    End If
                                    ' Entries keep their original quantity string here too. A
                                    ' later delivery note of the same line is spread again over
                                    ' the list as it stood before this phase.
                                    QuantitaResiduare = QuantitaResiduare - QtaDaEvadereRiV

                                Else
                                    Dim stringaComp As String = qtaCompetenza & ";" & kComponente & ";" & codComponente
                                    tempArrayCompForRic.Add(voceComp)
                                End If
                            Next
                            If QuantitaResiduare > 0 Then
                                'recupero il codice commessa a cui mettere il residuo
                                Dim commessaPerResiduoa As String
                                If If(CodiceCommessaOV, "").Trim <> "" Then
                                    commessaPerResiduoa = CodiceCommessaOV
                                Else
                                    commessaPerResiduoa = "01"
                                End If
                                'se avanza della quantità ricevuta in eccesso
                                If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.RicVers, commessaPerResiduoa, "", TipoProdotto.Prodotto, codiceProdottoOV, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mmOV, yyyyOV, QuantitaResiduare * PrezzoDDT, QuantitaResiduare, , , CYVINOR_CalCosti_CostiComm_CodiceVoceCosto, statoAvanz) Then
                                    Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_DDT_QR")
                                End If
                            End If
                            ' Only uninvoiced delivery notes reach this subtraction. For example,
                            ' ordered 10, invoiced 6 and an uninvoiced delivery note of 3 leave an
                            ' open quantity of 1.
                            QuantitaOV = QuantitaOV - QtaDDT
                        End If
                    Next
                    ' As after invoicing, no qualifying delivery-note row means an empty list for
                    ' the open phase.
                    ArrayCompetenze = tempArrayCompForRic.Clone
                End If

                ' A line with no invoice or delivery-note booking is treated as moved only when
                ' its order date lies inside the filter window. A line that had bookings books its
                ' open remainder whatever its order date.
                If EvaditoQ = False Then
                    EvaditoQ = True

                    ' Example with start 20230101 and end 20230630: an order dated 20230715 fails
                    ' the end check and books nothing, while 20230301 passes. A zero bound skips
                    ' its own check.
                    If Not (FiltroDataInzio = Nothing OrElse d("DATAORDINE") >= FiltroDataInzio) OrElse (Not (FiltroDataFine = Nothing) AndAlso d("DATAORDINE") > FiltroDataFine) Then
                        EvaditoQ = False
                    End If
                End If

                If EvaditoQ = True Then
                    ' A line marked as closed books no open remainder. The flag is compared as
                    ' text, so only a value reading true in any case counts, and a null value
                    ' reads as not closed.
                    If QuantitaOV > 0 AndAlso (d("SALDARIGAORDINE") & "").ToString.Trim.ToLower <> "true" Then
                        ' The open remainder is spread over the surviving entries in the same way
                        ' as the earlier phases. It is valued at the discounted, converted order
                        ' price.
                        For Each voceComp As String In ArrayCompetenze
                            Dim qtaCompetenza As Decimal = Decimal.Parse(voceComp.Split(";")(0))
                            Dim kComponente As String = voceComp.Split(";")(1)
                            Dim codCoomponente As String = voceComp.Split(";")(2)

                            If QuantitaOV > 0 Then
                                Dim QtaDaEvadereOV As Decimal = Math.Min(qtaCompetenza, QuantitaOV)

                                If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.OrdineAcquisto, CodiceCommessaOV, codCoomponente, TipoProdotto.Prodotto, codiceProdottoOV, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mmOV, yyyyOV, QtaDaEvadereOV * PrezzoEuro, QtaDaEvadereOV, , , CYVINOR_CalCosti_CostiComm_CodiceVoceCosto, statoAvanz) Then
                                    Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_OA")
                                End If

                                'devo inserire il costo dell'ordine, anche nella tabella dei costi consuntivi (dt_commes_costi)
                                If CalcoloTemp = False Then
                                    If Not CYVINOR_CalCosti_CostiComm_AggCostoComponente(DBdata, DBdataTran, kComponente, QtaDaEvadereOV * PrezzoEuro, CYVINOR_TipoCostoXCalcolo.Acquisto, statoAvanz) Then
                                        Throw New Exception("er_CYVINOR_CalcoloCostiCommessa_AggCostoComponente_ADD_OA")
                                    End If

                                End If
                                QuantitaOV = QuantitaOV - QtaDaEvadereOV
                            End If
                        Next

                        ' Open quantity beyond the linked competences goes to the order's job, or
                        ' to 01, with no component code.
                        If QuantitaOV > 0 Then
                            'recupero il codice commessa a cui mettere il residuo
                            Dim commessaPerResiduoa As String
                            If If(CodiceCommessaOV, "").Trim <> "" Then
                                commessaPerResiduoa = CodiceCommessaOV
                            Else
                                commessaPerResiduoa = "01"
                            End If
                            If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.OrdineAcquisto, commessaPerResiduoa, "", TipoProdotto.Prodotto, codiceProdottoOV, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mmOV, yyyyOV, QuantitaOV * PrezzoEuro, QuantitaOV, , , CYVINOR_CalCosti_CostiComm_CodiceVoceCosto, statoAvanz) Then
                                Throw New Exception("er_InserisciCostoStatistico_CYVINOR_ADD_OA_QR")
                            End If
                        End If
                    End If
                End If
            Next

            'Calcolo acquisti in conto visione
            stm = "SELECT * FROM dt_ordacq_rows WHERE  (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND " & _
                  "TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ContoVisione & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.RientroDaContoVisione & "')"
            ' The job column of conto-visione lines can list several jobs separated by commas, so
            ' the read matches the selection as a substring. The exact match is checked per job
            ' later.
            If CommessaSel <> "" Then stm &= " AND CODICECOMMESSA LIKE ?"
            'se c'è solo la query sulla data di emissione, significa che alla data di emissione c'era ancora tutto mentre se ho anche quella sulla data di fattura è importante che quella riga effettivamente presente in fattura
            '(tiene conto delle date di fatturazione passate per parametro e della evadibilita
            If FiltroDataInzio <> Nothing Then stm &= " AND (SELECT COALESCE(MAX(DATAFATTURA), " & FiltroDataInzio & ") FROM dt_fatfor_rows WHERE TIPOORDINE= 'A' and CHIAVERIGAORDINE= dt_ordacq_rows.CHIAVE) >=" & FiltroDataInzio
            cmd = New Odbc.OdbcCommand(stm, dbDataRead)
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            ' The wildcards are added to the value, not to the SQL text. The parameter order is
            ' the same as in the first read.
            If CommessaSel <> "" Then cmd.Parameters.AddWithValue("CODICECOMMESSA", "%" & CommessaSel & "%")
            da = New OdbcDataAdapter(cmd)
            ds = New DataTable
            da.Fill(ds)
            ' Conto-visione purchase lines are costed by value only: no quantities, no competence
            ' links, and no job detail updates.
            For Each d As DataRow In ds.Rows
                Dim chiaveOrdine As Integer = d("CHIAVE")
                Dim codCommessa As String = d("CODICECOMMESSA")
                Dim codProdotto As String = d("CODICEPRODOTTO")
                Dim mm As Integer = d("DATAORDINE").ToString.Substring(4, 2)
                Dim yyyy As Integer = d("DATAORDINE").ToString.Substring(0, 4)
                Dim statoAvanzamento As StatoConfermaPrezzo = d("PREZZODADEFINIRE")

                Dim codiceTipoCosto As String = "FORNITORE"
                Dim codiceElemento As String = d("CODICEFORNITORE")
                Dim vocedicosto As String = d("VOCEDICOSTO")
                If If(vocedicosto, "").Trim = "" Then
                    ' Here the cost item comes from the VoceDiSpesa lookup, using the line's
                    ' product code as the expense code.
                    vocedicosto = CYVINOR_CalCosti_CostiComm_CostiComM_RecVoceDiCosto(dbDataRead, TipoProdotto.VoceDiSpesa, codProdotto, htCYVINOR_CalCosti_CostiComm_CostiComM_VociDiCosto_VoceDiSpesa)
                    If vocedicosto Is Nothing Then Throw New Exception("er_VoceDiCosto_kro_" & chiaveOrdine)
                End If


                'Scalo le percentuali di sconto sul prezzizzo
                'totale
                Dim PrezzoScontato As Decimal = FOrdiniAcquisto.CalcolaPrezzoScontatoRigaOrdine(d("PREZZO"), d("SCONTO1"), d("SCONTO2"), d("SCONTO3"), d("SCONTO4"), d("SCONTO5"), d("SCONTO6"), d("SCONTO7"), d("SCONTO8"), d("SCONTO9"))

                ' Only a line whose value is C has its invoices read. For every other value the
                ' order amount is booked as if nothing were invoiced.
                Dim AvanzamentoFatturazione As String = d("AVANZAMETOFATTURAZIONE")

                Dim valuta As String = d("VALUTA")
                ' A blank currency aborts the run instead of defaulting to the company currency.
                If If(valuta, "").Trim = "" Then Throw New Exception("er_VALUTA_KO_" & d("CHIAVEORDINE")) 'Errore Valuta non definita

                'Converto per l'importo da scaricare, se il saldo non e' automatico 
                Dim PrezzoScontatoEuro As Decimal = PrezzoScontato
                If Login.ValutaAzienda <> valuta Then
                    Dim cambioApplicato As Decimal = 0
                    PrezzoScontatoEuro = Utility.CambioValuta(dbDataRead, Login.ValutaAzienda, valuta, d("DATAORDINE"), PrezzoScontato, cambioApplicato)
                    If cambioApplicato = 0 Then Throw New Exception("er_CambioUtilizzato") 'Si è verificato un errore durante il recupero del cambio 
                End If

                Dim EvaditoOC As Boolean = False  'devo controllare se per la riga fatto acquisti, sia stata messa a saldo a zero
                'Caso conto visione, lo evado completamente solo se GIA' CONSEGNATO
                If AvanzamentoFatturazione = "C" Then
                    'Prendo le fatture collegate allo stesso ordine
                    stm = "SELECT * FROM dt_fatfor_rows WHERE TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ContoVisione & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.RientroDaContoVisione & "') AND CHIAVERIGAORDINE=" & chiaveOrdine
                    stm &= " AND TIPOORDINE='A'"
                    If FiltroDataInzio <> Nothing Then stm &= " AND DATACOMPETENZARIGA >=" & FiltroDataInzio
                    If FiltroDataFine <> Nothing Then stm &= " AND DATACOMPETENZARIGA <=" & FiltroDataFine
                    cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                    da = New OdbcDataAdapter(cmd)
                    ' ds is reused for the invoice rows, but the enclosing For Each keeps walking
                    ' the table it started with, because VB evaluates ds.Rows once when the loop
                    ' begins.
                    ds = New DataTable
                    da.Fill(ds)
                    Dim htContoVisioneEvaso As New ArrayList
                    For Each dv As DataRow In ds.Rows
                        EvaditoOC = True

                        ' The number of jobs is the count of comma-separated codes. An empty code
                        ' leaves it at 1, and Split then yields a single empty code.
                        Dim nComm As Integer = 1
                        If codCommessa <> "" Then nComm = codCommessa.Split(",").Count
                        ' The invoice row's PREZZO is divided evenly among the listed jobs. For
                        ' example, 300 over C1,C2,C3 gives 100 each.
                        Dim prezzoFA As Decimal = dv("PREZZO") / nComm
                        'Ammortizzatore aggiunto per partizionare la commessa
                        'esempio se ho 3 commesse il valore della fattura e' suddiviso in tre parti
                        'qui è la riga di acquisto che provoca un costo e passo il codice voceDiCosto
                        For Each CodiceCommessa As String In codCommessa.Split(",")
                            ' Codes are compared exactly as split, without trimming. With
                            ' selection C1, a list C10,C2 matches the LIKE but books nothing, and
                            ' a list C2, C1 would need " C1" to equal C1.
                            If CommessaSel = "" OrElse CodiceCommessa = CommessaSel OrElse CommessaSel = "" Then
                                ' Each share is booked with quantity 0 under
                                ' TipoProdotto.VoceDiSpesa, since only the amount matters here.
                                If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.ContoLavorazione, CodiceCommessa, "", TipoProdotto.VoceDiSpesa, codProdotto, codiceTipoCosto, codiceElemento, mm, yyyy, prezzoFA, 0, , , vocedicosto) Then
                                    Throw New Exception("InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_FATVS")
                                End If
                            End If
                        Next
                    Next
                End If

                'Mi basta che un fattura sia stata inserita per togliere tutto 
                'Totale dell' ordine e' legato alle fatture, creo un costo del fornitore
                If EvaditoOC = False AndAlso (d("SALDARIGAORDINE") & "").ToString.Trim.ToLower <> "true" Then
                    ' A closed line books nothing. Otherwise the discounted, converted unit price
                    ' is split over the jobs; the line quantity is not used.
                    Dim nComm As Integer = 1
                    If codCommessa <> "" Then nComm = codCommessa.Split(",").Count
                    Dim prezzoOA As Decimal = PrezzoScontatoEuro / nComm
                    'Ammortizzatore aggiunto per partizionare la commessa
                    'esempio se ho 3 commesse il valore della fattura e' suddiviso in tre parti
                    For Each CodiceCommessa As String In codCommessa.Split(",")
                        If CommessaSel = "" OrElse CodiceCommessa = CommessaSel OrElse CommessaSel = "" Then
                            ' The order booking carries the price-confirmation state, unlike the
                            ' invoice booking above.
                            If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.OrdineAcquistoVisione, CodiceCommessa, "", TipoProdotto.VoceDiSpesa, codProdotto, codiceTipoCosto, codiceElemento, mm, yyyy, prezzoOA, 0, , , vocedicosto, statoAvanzamento) Then
                                Throw New Exception("InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_OAVS") 'Errore durante l'inserimento del costo in dt_commes_costi a seguito del collegamento con l'ordine fornitore
                            End If
                        End If
                    Next
                End If
            Next

            'Calcolo costi diretti di lavorazioni esterne legati ad ordini di conto lavoro
            stm = "SELECT * FROM dt_ordter_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND " & _
                  "TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoGestioneScarichiAResiduo & "')"
            ' Conto-lavoro product lines follow the purchase-line phases. The differences are
            ' noted where they occur.
            If CommessaSel <> "" Then stm &= " AND CODICECOMMESSA=?"
            'se c'è solo la query sulla data di emissione, significa che alla data di emissione c'era ancora tutto mentre se ho anche quella sulla data di fattura è importante che quella riga effettivamente presente in fattura
            '(tiene conto delle date di fatturazione passate per parametro e della evadibilita
            If FiltroDataInzio <> Nothing Then stm &= " AND (SELECT COALESCE(MAX(DATAFATTURA), " & FiltroDataInzio & ") FROM dt_fatfor_rows WHERE TIPOORDINE= 'C' and CHIAVERIGAORDINE= dt_ordter_rows.CHIAVE) >=" & FiltroDataInzio
            cmd = New Odbc.OdbcCommand(stm, dbDataRead)
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            If CommessaSel <> "" Then cmd.Parameters.AddWithValue("CODICECOMMESSA", CommessaSel)
            da = New OdbcDataAdapter(cmd)
            ds = New DataTable
            da.Fill(ds)
            For Each d As DataRow In ds.Rows
                Dim chiaveOrdine As Integer = d("CHIAVE")
                Dim codCommessa As String = d("CODICECOMMESSA")
                Dim codProdotto As String = d("CODICEPRODOTTO")
                Dim statoAvanzamento As StatoConfermaPrezzo = d("PREZZODADEFINIRE")
                Dim quantitaFattura As Decimal = 0
                ' The booking period starts from the order date and is replaced by the confirmed
                ' delivery date, or failing that by the requested one. For example, order 20230110
                ' with confirmed delivery 20230305 is booked in 3/2023.
                Dim mm As Integer = d("DATAORDINE").ToString.Substring(4, 2)
                Dim yyyy As Integer = d("DATAORDINE").ToString.Substring(0, 4)

                'Se presente la data di consegna confermata uso quella per inserire le movimentazioni
                If Utility.IsDate(d("DATACONSEGNACONFERMATA")) Then
                    mm = d("DATACONSEGNACONFERMATA").ToString.Substring(4, 2)
                    yyyy = d("DATACONSEGNACONFERMATA").ToString.Substring(0, 4)
                    'Se non conosco la consegna confermata uso quella richiesta
                ElseIf Utility.IsDate(d("DATACONSEGNARICHIESTA")) Then
                    mm = d("DATACONSEGNARICHIESTA").ToString.Substring(4, 2)
                    yyyy = d("DATACONSEGNARICHIESTA").ToString.Substring(0, 4)
                End If
                Dim quantita As Decimal = d("QUANTITA")

                'Trovo il tipo di costo 
                Dim CYVINOR_CalCosti_CostiComm_CodiceTipoCosto As String = "FORNITORE"
                Dim CYVINOR_CalCosti_CostiComm_CodiceElemento As String = d("CODICEFORNITORE")
                Dim CYVINOR_CalCosti_CostiComm_VoceDiCosto As String = d("VOCEDICOSTO")

                If If(CYVINOR_CalCosti_CostiComm_VoceDiCosto, "").Trim = "" Then
                    'Recupero la voce di costo, dal codice di articolo di magazzino manageriale
                    CYVINOR_CalCosti_CostiComm_VoceDiCosto = CYVINOR_CalCosti_CostiComm_CostiComM_RecVoceDiCosto(dbDataRead, TipoProdotto.Prodotto, codProdotto, htCYVINOR_CalCosti_CostiComm_CostiComM_VociDiCosto_Prodotto)
                    If CYVINOR_CalCosti_CostiComm_VoceDiCosto Is Nothing Then Throw New Exception("er_VoceDiCosto_kro_" & chiaveOrdine)
                End If

                'Scalo le percentuali di sconto sul prezzizzo
                'totale
                Dim prezzoScontato As Decimal = FOrdiniContoLavoro.CalcolaPrezzoScontatoRigaOrdine(d("PREZZO"), d("SCONTO1"), d("SCONTO2"), d("SCONTO3"), d("SCONTO4"), d("SCONTO5"), d("SCONTO6"), d("SCONTO7"), d("SCONTO8"), d("SCONTO9"))

                'Converto il prezzo nella valuta aziendale
                Dim prezzoEuro As Decimal = prezzoScontato
                If Login.ValutaAzienda <> d("VALUTA") Then
                    Dim cambioApplicato As Decimal = 0
                    ' Conversion still uses the order date, even when the period comes from a
                    ' delivery date.
                    prezzoEuro = Utility.CambioValuta(dbDataRead, Login.ValutaAzienda, d("VALUTA"), d("DATAORDINE"), prezzoScontato, cambioApplicato)
                    If cambioApplicato = 0 Then Throw New Exception("er_CambioUtilizzato") 'Si è verificato un errore durante il recupero del cambio 
                End If

                'Recupero le variabili utilizzate nella formula
                Dim QuantitaEvasaOC As String = d("QUANTITAEVASA")
                Dim QuantitaRicevutaOC As String = d("QUANTITARICEVUTA")

                'Verifico eventuale legame competenziale con un altra commessa
                Dim ArrayCompetenze As New ArrayList
                ' Links are read for TIPOORDINE C and built into the same "quantity;detail
                ' key;component code" entries as for purchases.
                stm = "SELECT * FROM dt_rich_leg WHERE CHIAVERIGAORDINE=" & chiaveOrdine & " AND TIPOORDINE='C'"
                cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                da = New Odbc.OdbcDataAdapter(cmd)
                Dim dati As New DataTable
                da.Fill(dati)
                For Each dr As DataRow In dati.Rows
                    Dim KeyCompetenza As Decimal = dr("COMPETENZA")
                    Dim KeyRichiesta As String = dr("CHIAVERICHIESTA")
                    stm = "SELECT CHIAVEDETTAGLIORIGACOMMESSA FROM dt_rich WHERE CHIAVE=" & KeyRichiesta
                    cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                    Dim KeyComponente As String = cmd.ExecuteScalar() & ""
                    Dim DettaglioComponente As PWKernel.FunzioniCommessa.DettaglioRigaCommessa
                    DettaglioComponente = Me.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, KeyComponente)

                    If If(DettaglioComponente.CodiceCompleto, "") <> "" Then
                        Dim codiceComponente As String = DettaglioComponente.CodiceCompleto
                        'tolgo il codice della commessa padre
                        If codiceComponente.StartsWith(codCommessa & "-") Then
                            codiceComponente = codiceComponente.Substring(codCommessa.Length + 1)
                        End If
                        If codiceComponente.Length >= 18 Then
                            codiceComponente = codiceComponente.Substring(0, 18)
                        Else
                            codiceComponente = ""
                        End If
                        Dim stringaComponente As String = KeyCompetenza & ";" & KeyComponente & ";" & codiceComponente
                        ArrayCompetenze.Add(stringaComponente)
                    End If
                Next

                'PARTE QUANTITATIVA EVASIONE
                If QuantitaEvasaOC > 0 Then
                    'Prendo le fatture di conto lavoro collegate
                    stm = "SELECT * FROM dt_fatfor_rows WHERE TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoGestioneScarichiAResiduo & "') AND CHIAVERIGAORDINE=" & chiaveOrdine
                    ' Only invoice rows attached to conto-lavoro orders are read, within the
                    ' competence window.
                    stm &= " AND TIPOORDINE='C'"
                    If FiltroDataInzio <> Nothing Then stm &= " AND DATACOMPETENZARIGA >=" & FiltroDataInzio
                    If FiltroDataFine <> Nothing Then stm &= " AND DATACOMPETENZARIGA <=" & FiltroDataFine
                    cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                    da = New OdbcDataAdapter(cmd)
                    dati = New DataTable
                    da.Fill(dati)

                    Dim tempArrayCompForEvasa As New ArrayList
                    ' No moved flag is kept in this section, so the open remainder below does not
                    ' depend on the order date.
                    For Each dr As DataRow In dati.Rows
                        Dim QtaFattura As Decimal = dr("QUANTITA")
                        Dim QuantitaResiduaf As Decimal = dr("QUANTITA")
                        Dim PrezzoFattura As Decimal = dr("PREZZO")

                        For Each voceComp As String In ArrayCompetenze
                            Dim qtaCompetenza As Decimal = Decimal.Parse(voceComp.Split(";")(0))
                            Dim kComponente As String = voceComp.Split(";")(1)
                            Dim codComponente As String = voceComp.Split(";")(2)

                            If QuantitaResiduaf > 0 Then
                                Dim QtaDaEvadereFaC As Decimal = Math.Min(qtaCompetenza, QuantitaResiduaf)

                                If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.FaContoLavoro, codCommessa, codComponente, TipoProdotto.Prodotto, codProdotto, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mm, yyyy, QtaDaEvadereFaC * PrezzoFattura, QtaDaEvadereFaC, , , CYVINOR_CalCosti_CostiComm_VoceDiCosto) Then
                                    Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_OCL")
                                End If

                                'devo inserire il costo delle fatture, anche nella tabella dei costi consuntivi (dt_commes_costi)
                                If CalcoloTemp = False Then
                                    ' In final mode the share is recorded as a conto-lavoro cost
                                    ' with confirmed price.
                                    If Not CYVINOR_CalCosti_CostiComm_AggCostoComponente(DBdata, DBdataTran, kComponente, QtaDaEvadereFaC * PrezzoFattura, CYVINOR_TipoCostoXCalcolo.ContoLavoro, StatoConfermaPrezzo.PrezzoConfermato) Then
                                        Throw New Exception("er_CYVINOR_CalcoloCostiCommessa_AggCostoComponente_ADD_OCL")
                                    End If
                                End If

                                If qtaCompetenza >= QuantitaResiduaf Then
                                    Dim stringaComp As String = QuantitaResiduaf & ";" & kComponente & ";" & codComponente
                                    tempArrayCompForEvasa.Add(voceComp)
                                End If
                                QuantitaResiduaf = QuantitaResiduaf - QtaDaEvadereFaC
                            Else
                                Dim stringaComp As String = qtaCompetenza & ";" & kComponente & ";" & codComponente
                                tempArrayCompForEvasa.Add(voceComp)
                            End If
                        Next
                        If QuantitaResiduaf > 0 Then
                            'recupero il codice commessa a cui mettere il residuo
                            Dim commessaPerResiduoa As String
                            If If(codCommessa, "").Trim <> "" Then
                                commessaPerResiduoa = codCommessa
                            Else
                                commessaPerResiduoa = "01"
                            End If

                            'se avanza della quantità soprasfatturata
                            If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.FaContoLavoro, commessaPerResiduoa, "", TipoProdotto.Prodotto, codProdotto, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mm, yyyy, QuantitaResiduaf * PrezzoFattura, QuantitaResiduaf, , , CYVINOR_CalCosti_CostiComm_VoceDiCosto) Then
                                Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_OCL_QR")
                            End If
                        End If
                        ' As with purchases, the full invoice quantity reduces the open quantity,
                        ' residual part included.
                        quantita = quantita - QtaFattura
                    Next
                    ArrayCompetenze = tempArrayCompForEvasa.Clone
                End If

                'PARTE QUANTITATIVA RICEVIMENTO
                If QuantitaRicevutaOC > 0 Then
                    'Prendo i ddt del terzista
                    stm = "SELECT * FROM dt_ddtfor_rows WHERE CHIAVERIGAORDINE=" & chiaveOrdine & " AND TIPOORDINE='C'"
                    ' The same rule as for purchase delivery notes: with no end date, rows whose
                    ' AVANZAMETOFATTURAZIONE is C are excluded.
                    If FiltroDataFine = Nothing Then stm &= " AND AVANZAMETOFATTURAZIONE<>'C'"
                    If FiltroDataInzio <> Nothing Then stm &= " AND DATADDT >=" & FiltroDataInzio
                    If FiltroDataFine <> Nothing Then stm &= " AND DATADDT <=" & FiltroDataFine
                    cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                    da = New Odbc.OdbcDataAdapter(cmd)
                    dati = New DataTable
                    da.Fill(dati)

                    Dim tempArrayCompForRic As New ArrayList
                    For Each dr As DataRow In dati.Rows
                        'Se esiste una fattura ad esso collegata lo considero gia' evaso 
                        stm = "SELECT COUNT(CHIAVE) FROM dt_fatfor_rows WHERE TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoGestioneScarichiAResiduo & "') AND CHIAVERIGADDT=" & dr("CHIAVE")
                        If FiltroDataInzio <> Nothing Then stm &= " AND DATACOMPETENZARIGA >=" & FiltroDataInzio
                        If FiltroDataFine <> Nothing Then stm &= " AND DATACOMPETENZARIGA <=" & FiltroDataFine
                        Dim cmdFatt As New Odbc.OdbcCommand(stm, dbDataRead)
                        Dim VerificaInFattura As Object = cmdFatt.ExecuteScalar
                        ' Only delivery notes with no invoice in range are booked. They carry the
                        ' line's price-confirmation state, and only their quantities reduce the
                        ' open quantity.
                        If Not (VerificaInFattura IsNot DBNull.Value AndAlso VerificaInFattura IsNot Nothing) OrElse VerificaInFattura <= 0 Then
                            Dim QtaDDT As Decimal = dr("QUANTITA")
                            Dim QuantitaResiduare As Decimal = dr("QUANTITA")
                            Dim PrezzoDDT As Decimal = dr("PREZZO")

                            For Each voceComp As String In ArrayCompetenze
                                Dim qtaCompetenza As Decimal = Decimal.Parse(voceComp.Split(";")(0))
                                Dim kComponente As String = voceComp.Split(";")(1)
                                Dim codComponente As String = voceComp.Split(";")(2)

                                If QuantitaResiduare > 0 Then
                                    Dim QtaDaEvadereRiC As Decimal = Math.Min(qtaCompetenza, QuantitaResiduare)

                                    If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.RicContoLavoro, codCommessa, codComponente, TipoProdotto.Prodotto, codProdotto, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mm, yyyy, QtaDaEvadereRiC * PrezzoDDT, QtaDaEvadereRiC, , , CYVINOR_CalCosti_CostiComm_VoceDiCosto, statoAvanzamento) Then
                                        Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_DDTCL")
                                    End If

                                    'devo inserire il costo dei ddt, anche nella tabella dei costi consuntivi (dt_commes_costi)
                                    If CalcoloTemp = False Then
                                        If Not CYVINOR_CalCosti_CostiComm_AggCostoComponente(DBdata, DBdataTran, kComponente, QtaDaEvadereRiC * PrezzoDDT, CYVINOR_TipoCostoXCalcolo.ContoLavoro, statoAvanzamento) Then
                                            Throw New Exception("er_CYVINOR_CalcoloCostiCommessa_AggCostoComponente_ADD_DDT")
                                        End If
                                    End If

                                    'devo tenere per il successivo passaggio solo la parte di competenza del'ordine non ancora evasa/ricevuta
                                    If qtaCompetenza >= QuantitaResiduare Then
                                        Dim stringaComp As String = QuantitaResiduare & ";" & kComponente & ";" & codComponente
                                        tempArrayCompForRic.Add(voceComp)
                                    End If
                                    QuantitaResiduare = QuantitaResiduare - QtaDaEvadereRiC

                                Else
                                    Dim stringaComp As String = qtaCompetenza & ";" & kComponente & ";" & codComponente
                                    tempArrayCompForRic.Add(voceComp)
                                End If
                            Next
                            If QuantitaResiduare > 0 Then
                                'recupero il codice commessa a cui mettere il residuo
                                Dim commessaPerResiduoa As String
                                If If(codCommessa, "").Trim <> "" Then
                                    commessaPerResiduoa = codCommessa
                                Else
                                    commessaPerResiduoa = "01"
                                End If
                                'se avanza della quantità ricevuta in eccesso
                                If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.RicContoLavoro, commessaPerResiduoa, "", TipoProdotto.Prodotto, codProdotto, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mm, yyyy, QuantitaResiduare * PrezzoDDT, QuantitaResiduare, , , CYVINOR_CalCosti_CostiComm_VoceDiCosto, statoAvanzamento) Then
                                    Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_DDTCL_QR")
                                End If
                            End If
                            quantita = quantita - QtaDDT
                        End If
                    Next
                    ' No qualifying delivery note leaves an empty competence list, so the open
                    ' remainder goes entirely to the residual job.
                    ArrayCompetenze = tempArrayCompForRic.Clone
                End If

                'Quantita' dell'ordine non ancora evasa ne' ricevuta
                If quantita > 0 AndAlso (d("SALDARIGAORDINE") & "").ToString.Trim.ToLower <> "true" Then
                    ' The open remainder is booked for every line that is not closed and still has
                    ' quantity, valued at the converted order price.
                    For Each voceComp As String In ArrayCompetenze
                        Dim qtaCompetenza As Decimal = Decimal.Parse(voceComp.Split(";")(0))
                        Dim kComponente As String = voceComp.Split(";")(1)
                        Dim codComponente As String = voceComp.Split(";")(2)

                        If quantita > 0 Then
                            Dim QtaDaEvadereOC As Decimal = Math.Min(qtaCompetenza, quantita)

                            If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.OrdineContoLavoro, codCommessa, codComponente, TipoProdotto.Prodotto, codProdotto, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mm, yyyy, QtaDaEvadereOC * prezzoEuro, QtaDaEvadereOC, , , CYVINOR_CalCosti_CostiComm_VoceDiCosto, statoAvanzamento) Then
                                Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_OCL")
                            End If

                            'devo inserire il costo dell'ordine, anche nella tabella dei costi consuntivi (dt_commes_costi)
                            If CalcoloTemp = False Then
                                If Not CYVINOR_CalCosti_CostiComm_AggCostoComponente(DBdata, DBdataTran, kComponente, QtaDaEvadereOC * prezzoEuro, CYVINOR_TipoCostoXCalcolo.ContoLavoro, statoAvanzamento) Then
                                    Throw New Exception("er_CYVINOR_CalcoloCostiCommessa_AggCostoComponente_ADD_ORDINE")
                                End If
                            End If
                            ' The whole entry quantity is subtracted, not just the share booked.
                            ' For example, with 4 open and entries 2 and 5, the first books 2
                            ' (leaving 2), the second books 2, and quantita becomes -3, so no
                            ' residual follows.
                            quantita = quantita - qtaCompetenza
                        End If
                    Next

                    If quantita > 0 Then
                        'recupero il codice commessa a cui mettere il residuo
                        Dim commessaPerResiduoa As String
                        If If(codCommessa, "").Trim <> "" Then
                            commessaPerResiduoa = codCommessa
                        Else
                            commessaPerResiduoa = "01"
                        End If
                        ' Any remainder beyond the linked competences goes to the order's job, or
                        ' to 01, with no component code.
                        If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.OrdineContoLavoro, commessaPerResiduoa, "", TipoProdotto.Prodotto, codProdotto, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mm, yyyy, quantita * prezzoEuro, quantita, , , CYVINOR_CalCosti_CostiComm_VoceDiCosto, statoAvanzamento) Then
                            Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_OCL_QR")
                        End If
                    End If
                End If
            Next

            'Calcolo costi di conto visione legati ad ordini di conto lavoro
            stm = "SELECT * FROM dt_ordter_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND " & _
                  "TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ContoVisione & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.RientroDaContoVisione & "')"
            ' As with conto-visione purchases, the job column may list several jobs, so the
            ' selection is matched as a substring first.
            If CommessaSel <> "" Then stm &= " AND CODICECOMMESSA LIKE ?"
            '(tiene conto delle date di fatturazione passate per parametro e della evadibilita
            If FiltroDataInzio <> Nothing Then stm &= " AND (SELECT COALESCE(MAX(DATAFATTURA), " & FiltroDataInzio & ") FROM dt_fatfor_rows WHERE TIPOORDINE= 'C' and CHIAVERIGAORDINE= dt_ordter_rows.CHIAVE) >=" & FiltroDataInzio
            cmd = New Odbc.OdbcCommand(stm, dbDataRead)
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            If CommessaSel <> "" Then cmd.Parameters.AddWithValue("CODICECOMMESSA", "%" & CommessaSel & "%")
            da = New OdbcDataAdapter(cmd)
            ds = New DataTable
            da.Fill(ds)
            ' Conto-visione conto-lavoro lines follow the conto-visione purchase logic, with the
            ' conto-visione statistic row types.
            For Each d As DataRow In ds.Rows
                Dim chiaveOrdine As Integer = d("CHIAVE")
                Dim codCommessa As String = d("CODICECOMMESSA")
                Dim codProdotto As String = d("CODICEPRODOTTO")
                Dim statoAvanzamento As StatoConfermaPrezzo = d("PREZZODADEFINIRE")
                Dim mm As Integer = d("DATAORDINE").ToString.Substring(4, 2)
                Dim yyyy As Integer = d("DATAORDINE").ToString.Substring(0, 4)

                'Trovo il tipo di costo 
                Dim CYVINOR_CalCosti_CostiComm_CodiceTipoCosto As String = "FORNITORE"
                Dim CYVINOR_CalCosti_CostiComm_CodiceElemento As String = d("CODICEFORNITORE")
                Dim CYVINOR_CalCosti_CostiComm_VoceDiCosto As String = d("VOCEDICOSTO")

                If If(CYVINOR_CalCosti_CostiComm_VoceDiCosto, "").Trim = "" Then
                    CYVINOR_CalCosti_CostiComm_VoceDiCosto = CYVINOR_CalCosti_CostiComm_CostiComM_RecVoceDiCosto(dbDataRead, TipoProdotto.VoceDiSpesa, codProdotto, htCYVINOR_CalCosti_CostiComm_CostiComM_VociDiCosto_VoceDiSpesa)
                    If CYVINOR_CalCosti_CostiComm_VoceDiCosto Is Nothing Then Throw New Exception("er_VoceDiCosto_kro_" & chiaveOrdine)
                End If

                'Scalo le percentuali di sconto sul prezzizzo
                'totale
                Dim prezzoScontato As Decimal = FOrdiniContoLavoro.CalcolaPrezzoScontatoRigaOrdine(d("PREZZO"), d("SCONTO1"), d("SCONTO2"), d("SCONTO3"), d("SCONTO4"), d("SCONTO5"), d("SCONTO6"), d("SCONTO7"), d("SCONTO8"), d("SCONTO9"))

                Dim valuta As String = d("VALUTA")
                ' A blank currency aborts the run, with its own error prefix.
                If If(valuta, "").Trim = "" Then Throw New Exception("er_VALUTA_KOCT_" & d("CHIAVEORDINE")) 'Errore Valuta non definita

                'Converto per l'importo da scaricare, se il saldo non e' automatico 
                Dim prezzoEuro As Decimal = prezzoScontato
                If Login.ValutaAzienda <> valuta Then
                    Dim cambioApplicato As Decimal = 0
                    prezzoEuro = Utility.CambioValuta(dbDataRead, Login.ValutaAzienda, valuta, d("DATAORDINE"), prezzoScontato, cambioApplicato)
                    If cambioApplicato = 0 Then Throw New Exception("er_CambioUtilizzato") 'Si è verificato un errore durante il recupero del cambio 
                End If

                Dim AvanzamentoFatturazione As String = d("AVANZAMETOFATTURAZIONE")

                Dim EvaditoOC As Boolean = False
                'Caso conto visione, lo evado completamente solo se GIA' CONSEGNATO
                If AvanzamentoFatturazione = "C" Then
                    'Prendo le fatture collegate allo stesso ordine
                    stm = "SELECT * FROM dt_fatfor_rows WHERE TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ContoVisione & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.RientroDaContoVisione & "') AND CHIAVERIGAORDINE=" & chiaveOrdine
                    stm &= " AND TIPOORDINE='C'"
                    If FiltroDataInzio <> Nothing Then stm &= " AND DATACOMPETENZARIGA >=" & FiltroDataInzio
                    If FiltroDataFine <> Nothing Then stm &= " AND DATACOMPETENZARIGA <=" & FiltroDataFine
                    cmd = New Odbc.OdbcCommand(stm, dbDataRead)
                    da = New OdbcDataAdapter(cmd)
                    ' ds is reused again for the invoice rows. The enclosing loop keeps
                    ' enumerating the original table of order lines.
                    ds = New DataTable
                    da.Fill(ds)
                    Dim htcontovisione As New ArrayList
                    For Each dt As DataRow In ds.Rows
                        EvaditoOC = True

                        Dim nComm As Integer = 1
                        If codCommessa <> "" Then nComm = codCommessa.Split(",").Count
                        ' The invoice PREZZO is split evenly over the comma-separated jobs, as in
                        ' the purchase conto-visione section.
                        Dim prezzoFA As Decimal = dt("PREZZO") / nComm
                        'Ammortizzatore aggiunto per partizionare la commessa
                        'esempio se ho 3 commesse il valore della fattura e' suddiviso in tre parti
                        For Each CodiceCommessa As String In codCommessa.Split(",")
                            If CommessaSel = "" OrElse CodiceCommessa = CommessaSel OrElse CommessaSel = "" Then
                                ' Each share is booked with quantity 0 as a conto-visione invoice,
                                ' under the line's expense code.
                                If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.FaContoVisione, CodiceCommessa, "", TipoProdotto.VoceDiSpesa, codProdotto, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mm, yyyy, prezzoFA, 0, , , CYVINOR_CalCosti_CostiComm_VoceDiCosto) Then
                                    Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_OCLVSFAT")
                                End If

                            End If
                        Next
                    Next
                End If

                'Mi basta che una fattura sia stata inserita per togliere tutto 
                'Totale dell' ordine e' legato alle fatture, creo un costo del fornitore
                If EvaditoOC = False AndAlso (d("SALDARIGAORDINE") & "").ToString.Trim.ToLower <> "true" Then
                    Dim nComm As Integer = 1
                    If codCommessa <> "" Then nComm = codCommessa.Split(",").Count
                    ' Without an invoice, and unless the line is closed, the converted unit price
                    ' is split over the listed jobs.
                    Dim prezzoOC As Decimal = prezzoEuro / nComm

                    'Ammortizzatore aggiunto per partizionare la commessa
                    'esempio se ho 3 commesse il valore della fattura e' suddiviso in tre parti
                    For Each CodiceCommessa As String In codCommessa.Split(",")
                        If CommessaSel = "" OrElse CodiceCommessa = CommessaSel OrElse CommessaSel = "" Then

                            ' The order-side booking carries the price-confirmation state and uses
                            ' the conto-visione row type.
                            If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.ContoVisione, CodiceCommessa, "", TipoProdotto.VoceDiSpesa, codProdotto, CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mm, yyyy, prezzoOC, 0, , , CYVINOR_CalCosti_CostiComm_VoceDiCosto, statoAvanzamento) Then
                                Throw New Exception("InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_OCLVS") 'Errore durante l'inserimento del costo in dt_commes_costi a seguito del collegamento con l'ordine di conto lavoro
                            End If
                        End If
                    Next
                End If
            Next


            'Fatture fornitore non collegate ad un ordine: l'importo e' considerato a costo
            stm = "SELECT * FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND " & _
                  "TIPORIGA IN ('" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.ContoVisione & "','" & TelnoVan.TelnoVan.TipoRigaCicloAttivo.RientroDaContoVisione & "') AND CHIAVERIGAORDINE=0"
            ' The SQL limits this pass to conto-visione rows whose CHIAVERIGAORDINE is 0, so
            ' invoice rows tied to an order are costed only through the order sections above.
            If CommessaSel <> "" Then stm &= " AND CODICECOMMESSA LIKE ?"
            ' Here the window applies directly to the row's competence date, with no subquery.
            If FiltroDataInzio <> Nothing Then stm &= " AND DATACOMPETENZARIGA >=" & FiltroDataInzio
            If FiltroDataFine <> Nothing Then stm &= " AND DATACOMPETENZARIGA <=" & FiltroDataFine
            cmd = New Odbc.OdbcCommand(stm, dbDataRead)
            cmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            If CommessaSel <> "" Then cmd.Parameters.AddWithValue("CODICECOMMESSA", "%" & CommessaSel & "%")
            da = New OdbcDataAdapter(cmd)
            ds = New DataTable
            da.Fill(ds)
            For Each d As DataRow In ds.Rows
                Dim KeyFattura As Integer = d("CHIAVE")
                ' These invoice rows keep the product in a column named PRODOTTO, unlike the order
                ' tables.
                Dim codProdotto As String = d("PRODOTTO")
                Dim codCommessa As String = d("CODICECOMMESSA")
                Dim quantitaFattura As Decimal = 0
                ' The period comes from the invoice date and is replaced by the competence date
                ' when that is a valid date.
                Dim mm As Integer = d("DATAFATTURA").ToString.Substring(4, 2)
                Dim yyyy As Integer = d("DATAFATTURA").ToString.Substring(0, 4)

                If Utility.IsDate(d("DATACOMPETENZARIGA")) Then
                    'Questo caso e' impossibile, ma per logica
                    mm = d("DATACOMPETENZARIGA").ToString.Substring(4, 2)
                    yyyy = d("DATACOMPETENZARIGA").ToString.Substring(0, 4)
                End If


                'Trovo il tipo di costo 
                Dim CYVINOR_CalCosti_CostiComm_CodiceTipoCosto As String = "FORNITORE"
                ' The supplier element comes from CODICEELEMENTO, since these rows have no order
                ' supplier.
                Dim CYVINOR_CalCosti_CostiComm_CodiceElemento As String = d("CODICEELEMENTO")

                Dim CYVINOR_CalCosti_CostiComm_VoceDiCosto As String = d("VOCEDICOSTO")
                If If(CYVINOR_CalCosti_CostiComm_VoceDiCosto, "").Trim = "" Then
                    CYVINOR_CalCosti_CostiComm_VoceDiCosto = CYVINOR_CalCosti_CostiComm_CostiComM_RecVoceDiCosto(dbDataRead, TipoProdotto.VoceDiSpesa, codProdotto, htCYVINOR_CalCosti_CostiComm_CostiComM_VociDiCosto_VoceDiSpesa)
                    If CYVINOR_CalCosti_CostiComm_VoceDiCosto Is Nothing Then Throw New Exception("er_VoceDiCosto_kRigaFatFor_" & KeyFattura)
                End If

                Dim nComm As Integer = 1
                If codCommessa <> "" Then nComm = codCommessa.Split(",").Count
                ' The invoice PREZZO is split evenly over the listed jobs. For example, 90 over
                ' two jobs books 45 on each.
                Dim PrezzoFattura As Decimal = d("PREZZO") / nComm

                'Ammortizzatore aggiunto per partizionare la commessa
                'esempio se ho 3 commesse il valore della fattura e' suddiviso in tre parti
                For Each CodiceCommessa As String In codCommessa.Split(",")
                    If CommessaSel = "" OrElse CodiceCommessa = CommessaSel OrElse CommessaSel = "" Then
                        ' Rows are booked under TipoProdotto.VoceDiCosto with an empty product
                        ' code and quantity 0, so only the cost item and amount identify them.
                        If Not InserisciCostoStatistico_CYVINOR(DBdata, DBdataTran, CalcoloTemp, AzioneSuiCosti.Aggiunta, TipoRigaStatistiche.FaSenzaValore, CodiceCommessa, "", TipoProdotto.VoceDiCosto, "", CYVINOR_CalCosti_CostiComm_CodiceTipoCosto, CYVINOR_CalCosti_CostiComm_CodiceElemento, mm, yyyy, PrezzoFattura, 0, , , CYVINOR_CalCosti_CostiComm_VoceDiCosto) Then
                            Throw New Exception("er_InserisciCostoStatistico_CYVINOR_Temporaneo_ADD_FaSValNoOrd")
                        End If
                    End If
                Next

            Next

            ' Reaching here means every section ran without an exception. The transaction is left
            ' open for the caller to commit.
            Return True
        Catch ex As Exception
            ' Every failure, including the deliberate throws above, is logged with the current
            ' user and reported as False. The function neither commits nor rolls back DBdataTran,
            ' so writes already made stay pending in the caller's transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
