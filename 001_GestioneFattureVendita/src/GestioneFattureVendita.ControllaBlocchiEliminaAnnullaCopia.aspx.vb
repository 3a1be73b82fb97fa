' Before a sales invoice is changed, these methods work out how much its value will change, and
' hand that amount back through the ByRef ValoreDaAgg. There is one method each for deleting a
' row, removing a DDT's rows, cancelling the invoice and copying it. Each reads its keys from the
' page Request and reads the documents through the caller's connection and transaction. Each also
' opens its own connection from Login.DBAziendaString for the payment-discount and exchange-rate
' helpers, and closes it in Finally. Work is done only when TipiBlocDaAnaliz contains the quoted
' token 'FATVEN'; two methods also add order-row values when 'ORDVEN' is present. An empty return
' means success; otherwise it is a fixed error code.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Globalization
Imports System.Web.Mail
Imports GestioneFattureVendita.PopUpRicerca
Imports PWKernel
Imports Siberix.ReportWriter
Imports System.Drawing.Printing


Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl


    ''' <summary>
    ''' Computes the change in invoice value caused by deleting the row in Request("chiaveriga"). It
    ''' is the new net value after the payment discount, minus the current one, with the sign
    ''' flipped for credit notes. If 'FATVEN' is not in TipiBlocDaAnaliz, ValoreDaAgg is left
    ''' untouched and "" is returned.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_EliminaRiga(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String

        ControllaBlocchi_ValDaAgg_EliminaRiga = ""

        ' Second connection, used only by CalcolaScontoPagTotaleFattura; the invoice data itself
        ' is read through DBData/DBDataTran, inside the caller's transaction.
        Dim cn As New System.Data.Odbc.OdbcConnection

        Try

            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            ' The tokens are matched with their quotes, so a list such as 'FATVEN','ORDVEN' is
            ' expected; the 'ORDVEN' check further down sits inside this block, so it has no
            ' effect on its own.
            If TipiBlocDaAnaliz.Contains("'FATVEN'") = True Then

                Dim objTestata As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, Request("chiavefattura"))
                If objTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

                Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, objTestata.Causale)
                If (objCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen")

                ' A missing row comes back with Chiave <= 0 rather than as an exception, so each
                ' lookup is checked explicitly and turned into an exception that the Catch maps to
                ' the error code.
                Dim RigaDaElim As FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBData, DBDataTran, Request("chiaveriga"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                If RigaDaElim.Chiave <= 0 Then Throw New Exception("er_RigaOrigine")

                'Se la riga da eliminare è una riga di arrotondamento allora non verifico blocchi
                If RigaDaElim.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Arrotondamento Then Return ""

                Dim elencorighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, objTestata.Chiave, "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna, "", "")
                Dim elencorigheDaImponibile As New List(Of FunzioniFattureVendita.RigaFattura)

                Dim TotalePrezzoNettoRighe As Decimal = 0
                Dim TotalePrezzoNettoRighedaElim As Decimal = 0

                ' A single pass builds two totals over rows that are not gift rows (Omaggio):
                ' TotalePrezzoNettoRighe excludes the row being deleted, while
                ' TotalePrezzoNettoRighedaElim covers every row, so it is the invoice's current
                ' net total.
                For Each objRigaFatturaVendita As FunzioniFattureVendita.RigaFattura In elencorighe
                    If objRigaFatturaVendita.Chiave <> RigaDaElim.Chiave Then
                        ' Gift rows still go into the list, so the discount helper sees the same
                        ' set of rows the invoice will keep.
                        elencorigheDaImponibile.Add(objRigaFatturaVendita)
                        If objRigaFatturaVendita.Omaggio = False Then TotalePrezzoNettoRighe = TotalePrezzoNettoRighe + objRigaFatturaVendita.VaTotVa
                    End If
                    If objRigaFatturaVendita.Omaggio = False Then TotalePrezzoNettoRighedaElim = TotalePrezzoNettoRighedaElim + objRigaFatturaVendita.VaTotVa
                Next

                'devo ricalcolare l'imponibile, l'iva...
                Dim TotaleSconto As Decimal = 0
                ' Recomputes the payment discount as it would be on the remaining rows, using the
                ' header's discount settings and exchange rate, so the new value includes the
                ' discount change.
                If CalcolaScontoPagTotaleFattura(DBData, DBDataTran, cn, TotaleSconto, objTestata, elencorigheDaImponibile, False, objCausaleVen, objTestata.Cambio, objTestata.ScontoPagamento, objTestata.tipoScontoPag) = False Then
                    Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                End If

                ' The old discount vaScontoPag is divided by the exchange rate (0 treated as 1) to
                ' match VaTotVa. Example: rows 100 and 50, deleting the 50, old discount 3, new
                ' discount 2, rate 1: (100-2)-(150-3) = -49.
                ValoreDaAgg = (TotalePrezzoNettoRighe - TotaleSconto) - (TotalePrezzoNettoRighedaElim - (objTestata.vaScontoPag / If(objTestata.Cambio = 0, 1, objTestata.Cambio)))
                If objCausaleVen.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaCredito Then
                    ValoreDaAgg = -ValoreDaAgg
                End If

                ' The deleted row's value is given back to its order only if the row came straight
                ' from an order with no DDT in between; rows that went through a DDT are left out
                ' here.
                If TipiBlocDaAnaliz.Contains("'ORDVEN'") = True Then
                    'DEVO CONSIDERARE QUI SONO LE RIGHE PRESENTI IN FATTURA E NON ANCORA ASSOCIATE AI DDT
                    If RigaDaElim.ChiaveOrdine > 0 AndAlso RigaDaElim.ChiaveDDT = 0 Then
                        Dim objRigaOrdine As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, DBDataTran, RigaDaElim.ChiaveRigaOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                        If objRigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita " & RigaDaElim.ChiaveRigaOrdine)

                        Dim objTestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, DBDataTran, RigaDaElim.ChiaveOrdine)
                        If objTestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita " & RigaDaElim.ChiaveOrdine)

                        ' Order-row value net of the order header's payment discount percentage:
                        ' VaTotVA 50 with 2% gives 50-1 = 49, added on top of the invoice delta.
                        ValoreDaAgg = ValoreDaAgg + (objRigaOrdine.VaTotVA - (objRigaOrdine.VaTotVA * objTestataOrdine.ScontoPagamento / 100))
                    End If
                End If

            End If

        Catch ex As Exception
            ' Any failure, including the explicit lookup checks, is logged and reduced to a single
            ' error code; callers must test the returned string before relying on ValoreDaAgg.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi eliminariga"
        Finally
            ' Runs on every exit, including the early Return for rounding rows.
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Computes the change in invoice value caused by removing every invoice row linked to the DDT
    ''' in Request("chiaveddt"). The DDT rows' value, net of the DDT header's own payment-discount
    ''' percentage, is added back. No credit-note sign flip is applied in this path.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_EliminaRigheDDT(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String

        ControllaBlocchi_ValDaAgg_EliminaRigheDDT = ""

        Dim cn As New System.Data.Odbc.OdbcConnection

        Try

            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            If TipiBlocDaAnaliz.Contains("'FATVEN'") = True Then

                'recupera la testata della fattura interessata
                Dim objTestata As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, Request("chiavefattura"))
                If objTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))

                'recupera la causale fattura
                Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, objTestata.Causale)
                If (objCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen")

                ' An exchange rate of 0 is treated as 1, both for the discount helper and for
                ' dividing the stored header discount.
                Dim Cambio As Decimal = objTestata.Cambio
                If Cambio = 0 Then Cambio = 1

                Dim objTestataDDT As FunzioniDDTVendita.TestataDDTVendita = FunzioniDDTVendita.RecuperaTestataDDTVendita(DBData, DBDataTran, Request("chiaveddt"))
                If objTestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita " & Request("chiaveddt"))

                'ricalcolare imponibili e iva considerando solo le righe del ddt tolto
                Dim Imponibile As Decimal = 0
                Dim righeDaImponibile As New List(Of FunzioniFattureVendita.RigaFattura)
                Dim elencorighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, objTestata.Chiave, "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna, "", "")

                Dim TotalePrezzoNetto As Decimal = 0
                For Each objRigaFatturaVendita As FunzioniFattureVendita.RigaFattura In elencorighe
                    ' Rows are split by ChiaveDDT: rows kept on the invoice feed Imponibile and
                    ' the discount recalculation, and TotalePrezzoNetto sums every row that is not
                    ' a gift row.
                    If objRigaFatturaVendita.ChiaveDDT <> objTestataDDT.Chiave Then
                        righeDaImponibile.Add(objRigaFatturaVendita)
                        If objRigaFatturaVendita.Omaggio = False Then Imponibile = Imponibile + objRigaFatturaVendita.VaTotVa
                    End If
                    If objRigaFatturaVendita.Omaggio = False Then TotalePrezzoNetto = TotalePrezzoNetto + objRigaFatturaVendita.VaTotVa
                Next

                ' The difference is the non-gift value of the removed DDT's rows, found without
                ' summing them separately.
                Dim TotPrezzoNettoRigheDDT As Decimal = TotalePrezzoNetto - Imponibile

                'devo ricalcolare l'imponibile, l'iva...
                Dim TotaleSconto As Decimal = 0
                ' The result assigned next is (kept net - new discount) - (current net - old
                ' discount / rate) + (DDT rows - DDT discount %). Example: total 200, DDT rows 80,
                ' new discount 2.4, old 4, rate 1, DDT discount 5%: 117.6 - 196 + 76 = -2.4.
                If CalcolaScontoPagTotaleFattura(DBData, DBDataTran, cn, TotaleSconto, objTestata, righeDaImponibile, False, objCausaleVen, Cambio, objTestata.ScontoPagamento, objTestata.tipoScontoPag) = False Then
                    Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                End If

                'sia se il ddt è associato alla testata, che se è associato solo alla riga della fattura
                'considero il vasconto pagamento solo della riga ddt, è uno sconto a parte
                'considero il valore rispetto al tot prezzo netto della testata di fattura
                ValoreDaAgg = (Imponibile - TotaleSconto) - (TotalePrezzoNetto - (objTestata.vaScontoPag / Cambio)) + (TotPrezzoNettoRigheDDT - (TotPrezzoNettoRigheDDT * objTestataDDT.ScontoPagamento / 100))

            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi aggiungirighedachiaveddt"
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Computes the value change for cancelling the whole invoice, splitting the rows by whether
    ''' they come from a DDT, from an order only, or from neither. When 'ORDVEN' is requested, the
    ''' value of order rows without a DDT is also restored.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_AnnullaFattura(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String

        ControllaBlocchi_ValDaAgg_AnnullaFattura = ""

        Dim cn As New System.Data.Odbc.OdbcConnection

        Try

            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            If TipiBlocDaAnaliz.Contains("'FATVEN'") = True Then

                Dim objTestata As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, Request("chiavefattura"))
                If objTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

                Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, objTestata.Causale)
                If (objCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen")

                ' Two overlapping row sets: the "DDT" set holds rows with a DDT or without an
                ' order, and the "order" set holds rows with a DDT or with an order. A row with a
                ' DDT falls in both.
                Dim ImponibileDaDDT As New List(Of FunzioniFattureVendita.RigaFattura)
                Dim TotaleDaDDT As Decimal = 0
                Dim ImponibileDaOrdine As New List(Of FunzioniFattureVendita.RigaFattura)
                Dim TotaleDaOrdine As Decimal = 0

                Dim TotalePrezzoNetto As Decimal = 0
                Dim TotaleDaOrdineRigaDDT As Decimal = 0

                'recupera le righe con chiave ddt o , se senza ddt, chiave ordine
                'per ricalcolare il loro imponibile e verificare se la testata deve essere comunque libera o bloccata
                Dim elencorighe As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, objTestata.Chiave, "", False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna, "", "")
                ' Each row is classified by ChiaveDDT and ChiaveOrdine; gift rows join the sets
                ' but add nothing to the totals.
                For Each objRigaFatturaVendita As FunzioniFattureVendita.RigaFattura In elencorighe
                    If objRigaFatturaVendita.ChiaveDDT > 0 OrElse objRigaFatturaVendita.ChiaveOrdine <= 0 Then
                        ImponibileDaDDT.Add(objRigaFatturaVendita)
                        If objRigaFatturaVendita.Omaggio = False Then
                            TotaleDaDDT = TotaleDaDDT + objRigaFatturaVendita.VaTotVa
                        End If
                    End If

                    If objRigaFatturaVendita.ChiaveDDT > 0 OrElse objRigaFatturaVendita.ChiaveOrdine > 0 Then
                        ImponibileDaOrdine.Add(objRigaFatturaVendita)
                        If objRigaFatturaVendita.Omaggio = False Then
                            TotaleDaOrdine = TotaleDaOrdine + objRigaFatturaVendita.VaTotVa
                        End If
                    End If

                    If objRigaFatturaVendita.Omaggio = False Then TotalePrezzoNetto = TotalePrezzoNetto + objRigaFatturaVendita.VaTotVa

                    ' Order lookups happen per qualifying row inside the loop, and a missing order
                    ' row or header aborts the whole calculation.
                    If TipiBlocDaAnaliz.Contains("'ORDVEN'") = True Then
                        'valore per le righe dell'ordine e senza ddt collegato
                        If objRigaFatturaVendita.ChiaveOrdine > 0 AndAlso objRigaFatturaVendita.ChiaveDDT = 0 Then
                            Dim objRigaOrdine As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(DBData, DBDataTran, objRigaFatturaVendita.ChiaveRigaOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                            If objRigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita " & objRigaFatturaVendita.ChiaveRigaOrdine)

                            Dim objTestataOrdine As FunzioniOrdiniVendita.TestataOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(DBData, DBDataTran, objRigaFatturaVendita.ChiaveOrdine)
                            If objTestataOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita " & objRigaFatturaVendita.ChiaveOrdine)

                            ' Same per-row formula as in the delete-row path: order-row VaTotVA
                            ' less the order header's payment-discount percentage.
                            TotaleDaOrdineRigaDDT = TotaleDaOrdineRigaDDT + (objRigaOrdine.VaTotVA - (objRigaOrdine.VaTotVA * objTestataOrdine.ScontoPagamento / 100))
                        End If
                    End If

                Next

                'devo ricalcolare l'imponibile, l'iva...

                Dim TotaleScontoDaDDT As Decimal = 0
                ' The discount is computed twice, once on each row set, with the header's rate and
                ' discount settings, so each set's net value can be taken away from the current
                ' invoice total.
                If CalcolaScontoPagTotaleFattura(DBData, DBDataTran, cn, TotaleScontoDaDDT, objTestata, ImponibileDaDDT, False, objCausaleVen, objTestata.Cambio, objTestata.ScontoPagamento, objTestata.tipoScontoPag) = False Then
                    Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                End If

                Dim TotaleScontoSenzaDDT As Decimal = 0
                If CalcolaScontoPagTotaleFattura(DBData, DBDataTran, cn, TotaleScontoSenzaDDT, objTestata, ImponibileDaOrdine, False, objCausaleVen, objTestata.Cambio, objTestata.ScontoPagamento, objTestata.tipoScontoPag) = False Then
                    Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                End If

                ' Current net total after the header discount, minus the net value of the "DDT"
                ' set, which leaves the part due to order-only rows.
                Dim CostoConDDT As Decimal = (TotalePrezzoNetto - (objTestata.vaScontoPag / If(objTestata.Cambio = 0, 1, objTestata.Cambio))) - (TotaleDaDDT - TotaleScontoDaDDT)
                ' Same subtraction against the "order" set, which leaves the part due to rows with
                ' neither a DDT nor an order.
                Dim CostoSenzaDDT As Decimal = (TotalePrezzoNetto - (objTestata.vaScontoPag / If(objTestata.Cambio = 0, 1, objTestata.Cambio))) - (TotaleDaOrdine - TotaleScontoSenzaDDT)

                ' Example with zero discounts and rate 1: DDT row 100, order-only row 50, plain
                ' row 30 gives CostoConDDT 50 and CostoSenzaDDT 30, so ValoreDaAgg = -80 before
                ' the order part is added.
                ValoreDaAgg = (-CostoConDDT - CostoSenzaDDT)

                ' The flip comes before TotaleDaOrdineRigaDDT is added, so for credit notes the
                ' order part is never negated.
                If objCausaleVen.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaCredito Then
                    ValoreDaAgg = -ValoreDaAgg
                End If
                ValoreDaAgg = ValoreDaAgg + TotaleDaOrdineRigaDDT

            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi annullafattura"
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Computes the full value of a new invoice copied from Request("chiavefattura"), using the
    ''' causale, currency, client and payment discount given in the request instead of those of the
    ''' source. Line amounts are recomputed from price, discounts and quantity.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_CopiaFattura(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String

        ControllaBlocchi_ValDaAgg_CopiaFattura = ""

        Dim cn As New System.Data.Odbc.OdbcConnection

        Try

            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            If TipiBlocDaAnaliz.Contains("'FATVEN'") = True Then

                Dim objTestata As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, Request("chiavefattura"))
                If objTestata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

                ' The causale comes from the request, not from the source header, so the
                ' credit-note sign flip at the end follows the type chosen for the copy.
                Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, Request("causale"))
                If (objCausaleVen.Codice & "").Trim = "" Then Throw New Exception("er_objCausaleVen")

                'CONTROLLI COME IN FUNZIONI FATTURE VENDITA CHE PRIMA DELLA CHIAMATA ALLA COPIA FANNO ANCHE
                'PASSAGGI PER RECUPERO DATI CHE SERVONO AL COPIA

                ' Valuta e Cambio
                Dim Cambio As Decimal = 1
                ' The rate stays 1 when the requested currency is the company currency; otherwise
                ' it is looked up for the invoice date, and a zero result stops the calculation.
                If Login.ValutaAzienda <> Request("valuta") Then

                    Utility.CambioValuta(cn, Login.ValutaAzienda, Request("valuta"), Request("datafattura"), 1, Cambio)

                    If Cambio = 0 Then
                        'ERRORE TORNATO SOPRA QUINDI VUOL DIRE CHE SICURAMENTE E' STATA SCELTA UNA VALUTA ALTERNATIVA
                        ' USCIRE CON ERRORE
                        Throw New Exception("er_CambioCopiaFattura")
                    End If

                End If

                'PASSAGGI PER RECUPERO INDIRIZZO E ASSOGGETTAMENTO IVA
                Dim AnagraficaCliFat As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(cn, Request("cliefatt"), FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, True, False, False, False)
                ' The billing client must exist; its code is also the key for the VAT-treatment
                ' lookup on each row.
                If (AnagraficaCliFat.Codice & "").Trim = "" Then Throw New Exception("er_objClientefatt_" & Request("cliefatt"))

                Dim AnagraficaCliSped As FunzioniElementi.AnagraficaElementi = AnagraficaCliFat
                'SE IL CLIENTE FATTURAZIONE E' MODIFICATO RIPETO LE OPERAZIONI SOPRA PER IL CLIENTE SPEDIZIONE

                If Request("cliefatt") <> Request("rifcliesped") Then
                    ' The shipping client is looked up only when it differs from the billing
                    ' client, so a wrong code fails the check here.
                    AnagraficaCliSped = FunzioniElementi.PrelevaAnagraficaElementi(cn, Request("rifcliesped"), FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, True, False, False, False)
                    If (AnagraficaCliSped.Codice & "").Trim = "" Then Throw New Exception("er_objClieSped_" & Request("rifcliesped"))
                End If

                Dim CodicePremessoProd As String = ""
                Dim CodicePremessoServ As String = ""

                Dim oAssoggettamentoFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing

                Dim imponibileDelleRighe As Decimal = 0
                Dim elencorighe As New List(Of FunzioniFattureVendita.RigaFattura)

                ' Rows are read with full notes and with the flag set to True, unlike the other
                ' paths; every row must resolve to a VAT treatment or the whole copy fails.
                For Each objRigaFatturaVendita As FunzioniFattureVendita.RigaFattura In FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, objTestata.Chiave, "", True, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Completa, "", "")

                    ' ------------------------------------------------------------------------------------------
                    ' Preparo i pre-messi per la determinazione dell'assoggettamento Iva da inserire 
                    ' Nella nuova riga di Copia
                    CodicePremessoProd = ""
                    If objRigaFatturaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso (objRigaFatturaVendita.Prodotto & "").Trim <> "" Then
                        CodicePremessoProd = objRigaFatturaVendita.Prodotto
                    End If
                    CodicePremessoServ = ""
                    If objRigaFatturaVendita.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Servizio AndAlso (objRigaFatturaVendita.Prodotto & "").Trim <> "" Then
                        CodicePremessoServ = objRigaFatturaVendita.Prodotto
                    End If
                    ' Only product rows pass a product code and only service rows pass a service
                    ' code; other rows pass both empty, together with their gift flag.
                    oAssoggettamentoFiscale = FunzioniListini.RecuperaAssoggettamentoIva(cn, Request("cliefatt"), CodicePremessoProd, CodicePremessoServ, 0, objRigaFatturaVendita.Omaggio, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita)

                    'assoggettamento iva non determinato
                    If (oAssoggettamentoFiscale.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaAssoggettamentoIva_" & objRigaFatturaVendita.Chiave)

                    ' The net unit price is rebuilt from the sale price and its nine cascaded
                    ' discounts rather than taken from the stored totals; gift rows are then
                    ' zeroed.
                    Dim PrezzoVANettoRigaAn As Decimal = FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(objRigaFatturaVendita.PrezzoVendita, objRigaFatturaVendita.Sconto1, objRigaFatturaVendita.Sconto2, objRigaFatturaVendita.Sconto3, objRigaFatturaVendita.Sconto4, objRigaFatturaVendita.Sconto5, objRigaFatturaVendita.Sconto6, objRigaFatturaVendita.Sconto7, objRigaFatturaVendita.Sconto8, objRigaFatturaVendita.Sconto9)
                    If objRigaFatturaVendita.Omaggio = True Then
                        PrezzoVANettoRigaAn = 0
                    End If

                    Dim VaNettoRigaAn As Decimal = PrezzoVANettoRigaAn
                    ' The rate is already non-zero here; dividing at 6 decimals converts the price
                    ' from the document currency to the company currency.
                    If Cambio = 0 Then
                        Cambio = 1
                    Else
                        VaNettoRigaAn = Math.Round((PrezzoVANettoRigaAn / Cambio), 6, MidpointRounding.AwayFromZero)
                    End If

                    'CALCOLO IMPONIBILI RIGA PER ENTRAMBE LE VALUTE
                    Dim VaTotVaRigaAn As Decimal = Math.Round(PrezzoVANettoRigaAn * objRigaFatturaVendita.QuantitaVendita, 2, MidpointRounding.AwayFromZero)
                    ' Only the company-currency total is accumulated. Example: price 10.005, qty
                    ' 3, rate 2: 5.0025 * 3 = 15.0075, rounded away from zero to 15.01.
                    Dim VaTotVuRigaAn As Decimal = Math.Round(VaNettoRigaAn * objRigaFatturaVendita.QuantitaVendita, 2, MidpointRounding.AwayFromZero)

                    imponibileDelleRighe = imponibileDelleRighe + VaTotVuRigaAn
                    ' The discount helper receives the source rows as loaded, while
                    ' imponibileDelleRighe uses the recomputed amounts.
                    elencorighe.Add(objRigaFatturaVendita)

                Next

                Dim vaSconto As Decimal = 0
                ' An empty field means no discount; a comma decimal separator is turned into a dot
                ' before parsing with FormatoDecimali.
                If (Request("scontopagamento") & "").Trim <> "" Then
                    vaSconto = Decimal.Parse(Request("scontopagamento").Replace(",", "."), FormatoDecimali)
                End If
                Dim tpSconto As PWKernel.FunzioniModalitaPagamento.tipoScontoPag = 0
                If (Request("tiposcontopagamento") & "").Trim <> "" Then
                    ' CInt on a non-numeric value throws, and the Catch turns that into the copy
                    ' error code.
                    tpSconto = CInt(Request("tiposcontopagamento"))
                End If

                Dim VaScontoDoc As Decimal = 0
                ' The payment discount is computed with the requested rate, amount and type
                ' instead of the source header's settings.
                If CalcolaScontoPagTotaleFattura(DBData, DBDataTran, cn, VaScontoDoc, objTestata, elencorighe, False, objCausaleVen, Cambio, vaSconto, tpSconto) = False Then
                    Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                End If

                ' Unlike the other paths this is not a difference but the whole value of the new
                ' document, negated when the chosen causale is a credit note.
                ValoreDaAgg = imponibileDelleRighe - VaScontoDoc

                If objCausaleVen.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.NotaCredito Then
                    ValoreDaAgg = -ValoreDaAgg
                End If

            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi copiafattura"
        Finally
            If cn.State <> ConnectionState.Closed Then cn.Close()
        End Try

    End Function


End Class
