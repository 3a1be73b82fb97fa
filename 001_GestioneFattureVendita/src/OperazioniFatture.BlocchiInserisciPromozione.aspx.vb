' Works out how much a promotional product line would change a sales invoice's total, net of
' payment discount, before the line is inserted, so a block check can compare that amount against
' its limits. The single function loads the invoice header, sales reason, the campaign detail tier
' that fits the requested quantity, the customers involved, the product, VAT and the matching
' price-list tier. It builds an unsaved invoice row from those values, has the payment discount
' recalculated with that row included, and compares the result with the invoice's current rows.
' Header and row reads go through the caller's connection and transaction. Master data and
' campaign data are read on a second connection that this function opens and closes itself.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniElementi
Imports TelnoVan.TelnoVan

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Funzioni pagina"

#Region "Controllablocchi"

    ''' <summary>
    ''' Returns an empty string on success, and also when TipiBlocDaAnaliz lacks the FATVEN token;
    ''' in that case ValoreDaAgg is left untouched. Any exception inside becomes the generic error
    ''' code returned from the Catch, so callers only ever see "" or that code.
    ''' </summary>
    Private Function ControllaBlocchi_ValDaAgg_InserisciPromozione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal TipiBlocDaAnaliz As String, ByRef ValoreDaAgg As Decimal) As String
        ' Separate connection to the company database, used for campaign, customer, product and
        ' VAT reads. These reads run outside DBDataTran. The Finally block closes it on every exit
        ' path.
        Dim DBCampagna As New OdbcConnection
        Try

            DBCampagna.ConnectionString = Login.DBAziendaString
            DBCampagna.Open()

            Dim objListini As New PWKernel.FunzioniListini(Login)

            ' The token is matched with its single quotes, so the argument is expected as a quoted
            ' list such as "'FATVEN','OTHER'".
            If TipiBlocDaAnaliz.Contains("'FATVEN'") = True Then

                '************************************
                'leggo le chiavi passate
                '************************************
                'decimal
                Dim quantita As Decimal = 0
                ' Appending "" turns a missing request key into an empty string. A comma decimal
                ' is changed to a dot before parsing, so "1,5" becomes "1.5". Text that still
                ' fails to parse throws and ends in the generic error code.
                If (Request("quantita") & "").Trim <> "" Then
                    quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
                End If
                'int
                Dim dataConsegnaRichiesta As Integer = 0
                ' The value is converted to Integer only when Utility.IsDate accepts it; otherwise
                ' it stays 0.
                If Utility.IsDate((Request("dataconsegnarichiesta") & "").Trim) = True Then
                    dataConsegnaRichiesta = Request("dataconsegnarichiesta")
                End If
                'string
                Dim Magazzino As String = ""
                If (Request("magazzino") & "").Trim <> "" Then
                    Magazzino = Request("magazzino")
                End If

                '************************************
                'recupero dati che possono servirem in
                'prima battuta
                '************************************

                'testata fattura
                Dim objTestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, Request("chiavefattura"))
                ' A header key of zero or less is treated as "invoice not found".
                If objTestataFattura.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
                End If

                'oggetto causale vendita
                Dim objCausaleVendita As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, objTestataFattura.Causale)
                If (objCausaleVendita.Codice & "").Trim = "" Then
                    Throw New Exception("er_objCausaleVen")
                End If

                'istanzio oggetto per la gestione degli elementi
                Dim objElementi As New PWKernel.FunzioniElementi(Login)

                'recupero scaglione adeguato     
                Dim objdettagliocampagna As PWKernel.FunzioniCampagnePromozionali.DettaglioCampagna = FunzioniCampagnePromozionali.RecuperaScaglioneAdeguatoDettaglioCampagna(DBCampagna, Request("chiavedettaglio"), quantita)
                If objdettagliocampagna.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaDettaglioCampagna_" & Request("chiavedettaglio"))
                End If

                'controllo se la campagna prevede rivalutazione avendo validita a determinata data
                Dim objCampagnaPromozionale As PWKernel.FunzioniCampagnePromozionali.CampagnaPromozionale = FunzioniCampagnePromozionali.RecuperaCampagnaPromozionale(DBCampagna, objdettagliocampagna.ChiaveCampagna, True)
                If objCampagnaPromozionale.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaCampagnaPromozionale_" & objdettagliocampagna.ChiaveCampagna)
                End If

                'recupero dati intestatario originale
                Dim objClienteInt As PWKernel.FunzioniElementi.AnagraficaElementi = objElementi.PrelevaAnagraficaElementi(DBCampagna, objTestataFattura.IntestatarioOriginale, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SedeLegale, False, True)
                If (objClienteInt.Codice & "").Trim = "" Then
                    Throw New Exception("er_ObjClienteInt_" & objTestataFattura.IntestatarioOriginale)
                End If

                'dati sul cliente di fatturazione
                Dim objClienteFat As PWKernel.FunzioniElementi.AnagraficaElementi = objClienteInt
                ' When the billing customer equals the original holder, the already loaded holder
                ' object is reused and no second read is made.
                If objTestataFattura.ClienteFatturazione <> objTestataFattura.IntestatarioOriginale Then
                    objClienteFat = objElementi.PrelevaAnagraficaElementi(DBCampagna, objTestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SedeLegale, False, True)
                    If (objClienteFat.Codice & "").Trim = "" Then
                        Throw New Exception("er_objClienteFat_" & objTestataFattura.ClienteFatturazione)
                    End If
                End If

                'recupero dati cliente / sped
                Dim ClieSped As String = ""
                If (objTestataFattura.RifClieSped & "").Trim <> "" Then
                    ' A shipping reference is used only when it holds exactly one comma-separated
                    ' code. For "C1,C2" ClieSped stays empty and the billing customer stands in as
                    ' the shipping site.
                    If (objTestataFattura.RifClieSped & "").Trim.Split(",").Count = 1 Then
                        ClieSped = (objTestataFattura.RifClieSped & "").Trim.Split(",")(0)
                    End If
                End If

                'questo serve ad identificare la sede di spedizione scelta x la fatture
                Dim objClieSped As PWKernel.FunzioniElementi.AnagraficaElementi = objClienteFat
                ' Shipping-site data is read only when it differs from the billing customer;
                ' otherwise objClieSped shares the billing customer object.
                If ClieSped <> "" AndAlso ClieSped <> objClienteFat.Codice Then
                    objClieSped = objElementi.PrelevaAnagraficaElementi(DBCampagna, ClieSped, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.SedeLegale, False, True)
                    If (objClieSped.Codice & "").Trim = "" Then
                        Throw New Exception("er_objClieSped_" & ClieSped)
                    End If
                End If

                'recupero unita di misura fra i parametri aziendali
                Dim sUmParamAziendali As String = ""
                ' The UMNUMERICA company parameter is required even when the product has its own
                ' unit, because this check runs before the product is read.
                If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali("UMNUMERICA") & "").Trim <> "" Then
                    sUmParamAziendali = Login.ParametriAziendali("UMNUMERICA")
                Else
                    Throw New Exception("er_UMNUMERICA")
                End If

                'dati prodotto
                Dim objProdotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBCampagna, objdettagliocampagna.CodiceProdotto, False)
                If objProdotto.Codice = "" Then
                    Throw New Exception("ER_PrelevaProdotto_" & objdettagliocampagna.CodiceProdotto)
                End If

                'recupero eventuale listino cliente
                Dim ListinoCliente As String = ""
                ' A customer-specific price list is passed on only when the holder has financial
                ' attributes with a positive code and a non-blank sales list.
                If objClienteInt.AttributiFinanziari.Codice > 0 AndAlso (objClienteInt.AttributiFinanziari.ListinoVendita & "").Trim <> "" Then
                    ListinoCliente = objClienteInt.AttributiFinanziari.ListinoVendita
                End If

                'recupero codice iva
                Dim pIva As String = ""
                ' VAT subjection comes from the original holder, the campaign product and the
                ' header's exemption code, treated as a sales operation.
                Dim objAssogget As PWKernel.FunzioniAnagrafiche.AssoggettamentoFiscale = objListini.RecuperaAssoggettamentoIva(DBCampagna, objTestataFattura.IntestatarioOriginale, objdettagliocampagna.CodiceProdotto, "", objTestataFattura.EsenzioneIva, False, PWKernel.FunzioniAnagrafiche.TipoCausale.Vendita)
                If pIva = "" Then
                    pIva = objAssogget.Codice
                End If

                'dichiarazione variabili x i valori listino da applicare alla riga di fattura
                Dim ScaglioneListino As New PWKernel.FunzioniListini.Scaglione

                'RECUPERO DEL LISTINO
                If objdettagliocampagna.CodiceProdotto <> "" Then
                    ' The price tier is looked up on the transactional connection for today's
                    ' date, given as an eight-digit year-month-day integer. It uses the shipping
                    ' site's type, code and category together with the billing customer's
                    ' consortium and association.
                    ScaglioneListino = objListini.RecuperaScaglioneValiditaAl(DBData, DBDataTran, objProdotto, Int32.Parse(Date.Now.ToString("yyyyMMdd")), 1, Login.ValutaAzienda,
                                                                               objClieSped.Tipo, TelnoVan.TelnoVan.TipoOrdine.Fatture_di_Vendita, objClieSped.Codice,
                                                                               objClieSped.ClienteFatturazione, objClieSped.CategoriaAppartenenza, objClienteFat.Consorzio, objClienteFat.Associazione, "", False, ListinoCliente, Magazzino, objProdotto.UnitaMisura, 0)
                End If

                'valorizzo lo scaglione listino prelevato con quelli presi dalla campagna
                Dim ListinoPrezzo As Decimal = 0
                Dim ListinoSconto1 As Decimal = 0
                Dim ListinoSconto2 As Decimal = 0
                Dim ListinoSconto3 As Decimal = 0
                Dim ListinoSconto4 As Decimal = 0
                Dim ListinoSconto5 As Decimal = 0
                Dim ListinoSconto6 As Decimal = 0
                Dim ListinoSconto7 As Decimal = 0
                Dim ListinoSconto8 As Decimal = 0
                Dim ListinoSconto9 As Decimal = 0
                Dim ListinoScontoNC As Decimal = 0

                ' When no tier with a positive key is found, the price and all discounts stay
                ' zero. The row is then built at zero value.
                If ScaglioneListino.Chiave > 0 Then
                    'applico valori dello standardlistino
                    Dim ListinoDettagliato As PWKernel.FunzioniListini.ListinoDettagliato = objListini.CalcolaListinoDettagliato(ScaglioneListino)
                    ListinoPrezzo = ListinoDettagliato.Prezzo
                    ListinoSconto1 = ListinoDettagliato.Sconto1
                    ListinoSconto2 = ListinoDettagliato.Sconto2
                    ListinoSconto3 = ListinoDettagliato.Sconto3
                    ListinoSconto4 = ListinoDettagliato.Sconto4
                    ListinoSconto5 = ListinoDettagliato.Sconto5
                    ListinoSconto6 = ListinoDettagliato.Sconto6
                    ListinoSconto7 = ListinoDettagliato.Sconto7
                    ListinoSconto8 = ListinoDettagliato.Sconto8
                    ListinoSconto9 = ListinoDettagliato.Sconto9
                    ListinoScontoNC = ListinoDettagliato.ScontoNC
                End If

                'applico eventuali valori ascrivibili alla campagna
                Dim ValoreMaggComplementreSape As Decimal = 0
                Dim ValoreMaggPrezzo As Decimal = 0
                Dim ValoreOmaggio As Decimal = 0

                ' The promotion calculation receives the list price and discounts nine at a time
                ' along with the campaign detail. A False result aborts the whole check.
                If FunzioniCampagnePromozionali.CalcolaValoriDettaglioPromozione(ListinoPrezzo, ListinoSconto1, ListinoSconto2, ListinoSconto3, ListinoSconto4, ListinoSconto5, ListinoSconto6, ListinoSconto7, ListinoSconto8, ListinoSconto9,
                                                                                 ValoreMaggPrezzo, ValoreMaggComplementreSape, ValoreOmaggio, objdettagliocampagna) = False Then
                    Throw New Exception("er_CalcolaValoriDettaglioPromozione_" & objdettagliocampagna.Chiave)
                End If

                'dichiarazione valori per aggiunta riga
                Dim riQuantita As Decimal = 0
                Dim riUnitaDiMisura As String
                Dim riTipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
                Dim riCodiceElemento As String
                Dim riCambio As Decimal
                Dim riPrezzoVa As Decimal
                Dim riPrezzoNetto As Decimal
                Dim riPrezzoNettoVa As Decimal
                Dim riVaTot As Decimal
                Dim riVaTotVa As Decimal
                Dim RigaFatturaIns As PWKernel.FunzioniFattureVendita.RigaFattura
                Dim aRigheFatturaDaSalvare As List(Of PWKernel.FunzioniFattureVendita.RigaFattura)
                Dim ScontoPagamento As Decimal

                'costruisco riga prodotto da inserire
                riQuantita = quantita

                riUnitaDiMisura = objProdotto.UnitaMisura

                If riUnitaDiMisura = "" Then
                    riUnitaDiMisura = sUmParamAziendali
                End If

                riTipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Materiale
                riCodiceElemento = objProdotto.Codice
                riCambio = objTestataFattura.Cambio

                'prezzo in valuta
                riPrezzoVa = ListinoPrezzo
                ' The currency price is divided by the exchange rate only when the invoice
                ' currency differs from the company currency and a rate is present.
                If Login.ValutaAzienda <> objTestataFattura.Valuta AndAlso riCambio <> 0 Then
                    riPrezzoVa = ListinoPrezzo / riCambio
                End If

                'prezzo netto della riga
                riPrezzoNetto = FunzioniFattureVendita.CalcolaPrezzoNettoRigaFatVen(ListinoPrezzo, ListinoSconto1, ListinoSconto2, ListinoSconto3, ListinoSconto4, ListinoSconto5, ListinoSconto6, ListinoSconto7, ListinoSconto8, ListinoSconto9)
                riPrezzoNettoVa = riPrezzoNetto
                ' A zero exchange rate is replaced by 1, which also keeps the division in the
                ' ValoreDaAgg formula below from dividing by zero. Otherwise the currency net is
                ' rounded to six decimals. For example, a net of 12.5 at rate 1.25 gives
                ' 10.000000.
                If riCambio = 0 Then
                    riCambio = 1
                Else
                    riPrezzoNettoVa = Math.Round(riPrezzoNetto / riCambio, 6, MidpointRounding.AwayFromZero)
                End If

                ' Line totals are rounded to two decimals, half away from zero. Continuing the
                ' example with quantity 3, VaTot is 37.50 and VaTotVa is 30.00.
                riVaTot = Math.Round(riPrezzoNetto * quantita, 2, MidpointRounding.AwayFromZero)
                riVaTotVa = Math.Round(riPrezzoNettoVa * quantita, 2, MidpointRounding.AwayFromZero)

                ' Starts at zero and receives, by reference, the payment discount that
                ' CalcolaScontoPagTotaleFattura computes.
                ScontoPagamento = 0

                'preparazione riga fattura
                RigaFatturaIns = New PWKernel.FunzioniFattureVendita.RigaFattura
                RigaFatturaIns.TipoRiga = riTipoRiga

                RigaFatturaIns.Prodotto = riCodiceElemento
                RigaFatturaIns.VaTot = riVaTot
                RigaFatturaIns.VaTotVa = riVaTotVa
                RigaFatturaIns.Omaggio = False
                RigaFatturaIns.CodiceIva = pIva

                ' The list holds only the new row. The header's current discount value and
                ' discount type are passed next to it.
                aRigheFatturaDaSalvare = New List(Of PWKernel.FunzioniFattureVendita.RigaFattura) From {RigaFatturaIns}

                '***************************************************
                '****CALCOLO SCONTO PAGAMENTO SUL TOTALE FATTURA****
                '***************************************************

                If CalcolaScontoPagTotaleFattura(DBData, DBDataTran, DBCampagna, ScontoPagamento, _
                                                  objTestataFattura, aRigheFatturaDaSalvare, True, _
                                                  objCausaleVendita, riCambio, objTestataFattura.ScontoPagamento, objTestataFattura.tipoScontoPag) = False Then

                    Throw New Exception("er_CalcolaScontoPagTotaleFattura")
                End If

                'recuper le righe fatture
                Dim aRigheFatturaDB As ArrayList = FunzioniFattureVendita.RecuperaRigheFatturaVendita(DBData, DBDataTran, objTestataFattura.Chiave)

                'esecuzione del sistema x determinare correttamente lo sconto in valore
                Dim TotVa As Decimal = 0
                For Each RigaFatturaDB As PWKernel.FunzioniFattureVendita.RigaFattura In aRigheFatturaDB
                    TotVa += RigaFatturaDB.VaTotVa
                Next

                ' ValoreDaAgg is the new invoice-currency total minus the new payment discount,
                ' less the current total minus the header's stored discount converted by the rate.
                ' Example: TotVa 100, riVaTotVa 20, ScontoPagamento 6, vaScontoPag 5, rate 1 gives
                ' (120 − 6) − (100 − 5) = 19.
                Dim TotVaSenzascontoPag As Decimal = TotVa + riVaTotVa
                ValoreDaAgg = (TotVaSenzascontoPag - ScontoPagamento) - (TotVa - (objTestataFattura.vaScontoPag / riCambio))

                ' For a return-type sales reason the amount is negated, so the line lowers the
                ' value being checked.
                If objCausaleVendita.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleVendita.ResoVendita Then
                    ValoreDaAgg = -ValoreDaAgg
                End If

                Return ""

            Else
                'x ora x qualsiasi altro blocco con nome non previsto, mi blocco con errore
                Return ""
            End If

        Catch ex As Exception

            ' The specific er_ codes thrown above reach only this log entry. The caller always
            ' gets the same generic code.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllablocchi inseriscipromozione"

        Finally
            ' The campaign connection is closed here whether the function returns normally or
            ' through the Catch.
            If DBCampagna.State <> ConnectionState.Closed Then
                DBCampagna.Close()
            End If
        End Try

    End Function

#End Region

#End Region

End Class
