' Validates and then saves an edit to one sales-invoice row, using values posted with the request.
' ControllaDatiModificaRiga reads the stored row and the posted fields and returns an empty string
' when the edit passes, or a code for the first check that fails. ModificaRiga parses the same
' fields, works out the unit of measure, sale price, commissions and description, and saves the
' row inside one transaction. After saving, it chooses between going back to the invoice card and
' opening the pick window. Both methods open their own ODBC connections from
' Login.DBAziendaString, read feature switches from ListaParametri, ListaFunzioni and
' Login.ParametriAziendali, and log any exception with Utility.LogRecord instead of letting it
' propagate.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Runs its checks in a fixed order and returns at the first one that fails, so only one "at_"
    ''' code reaches the caller at a time. The result is "" when every check passes, and
    ''' "er_ControllaDatiInserisciRigaFattura" when any exception is raised, including a failed
    ''' lookup or a Boolean.Parse of a parameter that is not True or False.
    ''' </summary>
    Private Function ControllaDatiModificaRiga() As String

        Dim cn As New OdbcConnection
        Try

            cn.ConnectionString = Login.DBAziendaString
            ' The stored row is read before any field check, because the proportional-value
            ' warning below depends on it.
            cn.Open()

            'Recupero la riga originale
            Dim objRiga As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(cn, Request("chiaveriga"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            ' A key of 0 or less means the row was not found, and this is treated as an error
            ' rather than a validation message (a staged row is not an invoice row).
            If objRiga.Chiave <= 0 AndAlso If(Request("azione"), "").Trim <> "modificarigaintransito" Then
                Throw New Exception("er_RigaOrigine_" & Request("chiaveriga"))
            End If

            ' A request that carries any non-blank confermatoprop skips this warning, so a second
            ' submission can go past it.
            If If(Request("confermatoprop"), "").Trim = "" Then

                'Verifico se la riga è proporzionata sulla fattura
                If If(Request("azione"), "").Trim = "modificariga" Then

                    ' Only the "modificariga" action with a row flagged ProporzionaValoreSuFatt
                    ' returns this warning. Every other action, and every unflagged row, goes
                    ' straight to the field checks.
                    If objRiga.ProporzionaValoreSuFatt = True Then
                        Return "at_proporzionavaloresufatt"
                    End If
                End If
            End If

            ' Here the trimmed string is compared with an Integer, so VB converts it to a number.
            ' A missing or non-numeric tiporiga therefore raises an exception, and the Catch turns
            ' that into the generic error code. Types 3 and 5 require a product.
            If If(Request("tiporiga"), "").Trim = 3 OrElse If(Request("tiporiga"), "").Trim = 5 Then

                'Controllo che sia stato compilato il prodotto
                If (Request("prodotto") Is Nothing OrElse Request("prodotto") = "") Then
                    Return "at_vuotoprodotto"
                End If

            End If

            ' Types 1 and 5 require a quantity and may carry a delivery date.
            If If(Request("tiporiga"), "").Trim = 1 OrElse If(Request("tiporiga"), "").Trim = 5 Then

                'Controllo che sia stata compilata la quantità
                If If(Request("quantita"), "").Trim = "" Then
                    Return "at_vuotoquantita"
                End If

                Dim intData As Integer = 0
                ' The empty If body is intended: TryParse is called only to fill intData, which
                ' stays 0 when the field is blank or not an integer.
                If If(Request("dataconsegna"), "").Trim <> "" AndAlso Integer.TryParse(If(Request("dataconsegna"), "").Trim, intData) Then
                End If

                ' A delivery date is checked with Utility.IsDate only when it parses as a positive
                ' integer, in the same yyyyMMdd integer form built below for the bill-of-materials
                ' lookup. A non-numeric value therefore skips this check entirely.
                If intData > 0 Then
                    'Verifico che la data di consegna sia una data valida se inserita
                    If Utility.IsDate(If(Request("dataconsegna"), "").Trim) = False Then
                        Return "at_dataconsegna"
                    End If
                End If

            End If

            'Verifico la data riferimento
            Dim intDataRiferimento As Integer = 0
            ' The same TryParse-then-IsDate pattern is applied to the reference date, for every
            ' row type.
            If If(Request("datariferimenti"), "").Trim <> "" AndAlso Integer.TryParse(If(Request("datariferimenti"), "").Trim, intDataRiferimento) Then
            End If

            If intDataRiferimento > 0 Then
                'Verifico che la data di riferimento sia una data valida se inserita
                If Utility.IsDate(If(Request("datariferimenti"), "").Trim) = False Then
                    Return "at_datariferimenti"
                End If
            End If


            ' Every row type except 4 needs a price and a VAT code, and may need cost-centre and
            ' standard-account fields.
            If If(Request("tiporiga"), "").Trim <> 4 Then

                'Controllo che sia stato compilato il prezzo
                If If(Request("prezzo"), "").Trim = "" Then
                    Return "at_vuotoprezzo"
                End If

                'Controllo che sia stato selezionato l'iva
                If If(Request("iva"), "").Trim = "" Then
                    Return "at_vuotoiva"
                End If

                'Recupero la fattura origine
                Dim blnVerificaConto As Boolean = True
                Dim strCausale As String = If(Request("causale"), "").Trim
                Dim intChiaveFatt As Integer = 0
                ' When chiavefattura is a positive integer, the causale stored on the invoice
                ' header replaces the posted causale. A missing or non-numeric key keeps the
                ' posted value.
                If Integer.TryParse(Request("chiavefattura"), intChiaveFatt) AndAlso intChiaveFatt > 0 Then
                    Dim objFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(cn, intChiaveFatt)
                    If objFattura.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" & intChiaveFatt)
                    End If
                    ' A header whose causale is Nothing yields "", which leaves blnVerificaConto
                    ' True.
                    strCausale = If(objFattura.Causale, "").Trim
                End If

                'Recupero la causale
                If If(strCausale, "").Trim <> "" Then
                    Dim objCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(cn, If(strCausale, "").Trim)
                    If If(objCausale.Codice, "").Trim() = "" Then
                        Throw New Exception("er_RecuperaCausaleVendita_" & If(strCausale, "").Trim)
                    End If
                    ' A causale with InvertiImportoImposta set turns off the cost-centre and
                    ' cost-item checks below. The standard-account check does not depend on it.
                    blnVerificaConto = Not objCausale.InvertiImportoImposta
                End If

                ' Cost centre and cost item are required only when the causale allows it and
                ' ABILITAVOCE_CENTRODICOSTO is present and parses as True.
                If blnVerificaConto = True AndAlso ListaParametri.ContainsKey("ABILITAVOCE_CENTRODICOSTO") AndAlso Boolean.Parse(ListaParametri("ABILITAVOCE_CENTRODICOSTO")) Then

                    'Controllo che sia stato compilato il centro di costo
                    If If(Request("centrodicosto"), "").Trim = "" Then
                        Return "at_centrodicosto"
                    End If

                    'Controllo che sia stata compilata la voce di costo
                    If If(Request("vocedicosto"), "").Trim = "" Then
                        Return "at_vocedicosto"
                    End If
                End If

                ' The standard-account requirement depends only on ABILITACONTOSTANDARD, whatever
                ' the causale says.
                If ListaParametri.ContainsKey("ABILITACONTOSTANDARD") AndAlso Boolean.Parse(ListaParametri("ABILITACONTOSTANDARD")) Then
                    'Controllo che sia stato selezionato il conto standard
                    If If(Request("contostandard"), "").Trim = "" Then
                        Return "at_contostandard"
                    End If
                End If
            End If

            ' Type 1 rows get the production and sales-unit checks.
            If If(Request("tiporiga"), "").Trim = 1 Then


                If ListaParametri.ContainsKey("CONTROLLAPRODUZIONE") AndAlso Boolean.Parse(ListaParametri("CONTROLLAPRODUZIONE")) Then

                    ' With CONTROLLAPRODUZIONE on, the product must have at least one supply
                    ' record. A Nothing or empty list both return
                    ' at_mancaapprovigionamentoprodotto.
                    Dim arApprovigionamenti As ArrayList = FunzioniProdotti.RecuperaApprovigionamentiProdotto(cn, Request("prodotto"))
                    If arApprovigionamenti Is Nothing OrElse arApprovigionamenti.Count = 0 Then
                        Return "at_mancaapprovigionamentoprodotto"
                    End If


                    'Controllo che esista la distinta per i prodotti non acquistati
                    Dim objApprovigionamento As PWKernel.FunzioniProdotti.ApprovigionamentoProdotto = CType(arApprovigionamenti(0), PWKernel.FunzioniProdotti.ApprovigionamentoProdotto)
                    ' Only the first supply record is examined. A product supplied in any way
                    ' other than Acquistato must have at least one bill-of-materials child.
                    If objApprovigionamento.TipoApprovigionamento <> TelnoVan.TelnoVan.TipoApprovigionamentoProdotto.Acquistato Then

                        'Recupero la distinta base
                        Dim objDistintaBase As New PWKernel.FunzioniDistintaBase(Login)
                        ' Children are read as of today, passed as an integer such as yyyyMMdd,
                        ' with a quantity of 1.
                        Dim ardistintaBase As ArrayList = objDistintaBase.RecuperaFigli(cn, Request("prodotto"), CInt(Date.Now.ToString("yyyyMMdd")), "", 1D, False)
                        If ardistintaBase Is Nothing OrElse ardistintaBase.Count = 0 Then
                            Return "at_mancadistinta"
                        End If

                    End If

                End If

                ' UTILIZZAUMVENDITA must be present, non-blank and parse as True. A value that is
                ' present but not a valid Boolean throws, and the Catch returns the generic error.
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CType(Login.ParametriAziendali("UTILIZZAUMVENDITA"), String)) Then
                    ' A sales unit that is missing, empty or "0" all count as not selected.
                    If Request("umvend") Is Nothing OrElse Request("umvend") = "" OrElse Request("umvend") = "0" Then
                        Return "at_umvendita"
                    End If
                End If
            End If

            ' Closing here covers the success path; the Finally below covers the early returns and
            ' exceptions.
            cn.Close()

            Return ""
        Catch ex As Exception
            ' The exception is logged against the current user and replaced by a single error
            ' code, so callers never see the exception detail.
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiInserisciRigaFattura"
        Finally
            If cn.State <> Data.ConnectionState.Closed Then cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Saves the posted edit to the row named by chiaveriga, then sends the user to the invoice
    ''' card or to the pick window. Every failure, before or after the commit, ends in
    ''' VaiSchedaFattura("er_modificariga").
    ''' </summary>
    Private Sub ModificaRiga()

        Dim cn As New OdbcConnection
        Dim cm As OdbcTransaction = Nothing
        ' A second connection on the same database is passed with the transactional one into
        ' ModificaRigaFatturaVendita. It is also used for the causale and quality lookups after
        ' the commit.
        Dim cn2 As New OdbcConnection
        Try

            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            cn2.ConnectionString = Login.DBAziendaString
            cn2.Open()

            'Recupero la testata della fattura
            Dim objFattTesta As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(cn, Request("chiavefattura"))
            ' The header supplies the payment discount, currency and exchange rate that are passed
            ' to the save below.
            If objFattTesta.Chiave <= 0 Then
                Throw New Exception("er_objFattOri_" & Request("chiavefattura"))
            End If


            'Recupero i dati della riga
            Dim objRigaFattura As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(cn, Request("chiaveriga"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            ' Unlike the validation method, this method has no exception for staged rows: any key
            ' of 0 or less aborts.
            If objRigaFattura.Chiave <= 0 Then
                Throw New Exception("er_RigaOrigine")
            End If

            'Recupero le quantità
            Dim dblQuantità As Decimal = CDec(0)
            If If(Request("quantita"), "").Trim <> "" Then
                ' Commas are replaced with dots before parsing with FormatoDecimali, so a posted
                ' "12,5" reaches the parser as "12.5". The same handling applies to every numeric
                ' field below, and a blank field stays 0.
                dblQuantità = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            End If

            'Recupero il prezzo
            Dim dblPrezzo As Decimal = CDec(0)
            If If(Request("prezzo"), "").Trim <> "" Then
                dblPrezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)
            End If

            'Recupero gli sconti
            Dim dblSconto1 As Decimal = CDec(0)
            If If(Request("sconto1"), "").Trim <> "" Then
                dblSconto1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)
            End If
            Dim dblSconto2 As Decimal = CDec(0)
            If If(Request("sconto2"), "").Trim <> "" Then
                dblSconto2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)
            End If
            Dim dblSconto3 As Decimal = CDec(0)
            If If(Request("sconto3"), "").Trim <> "" Then
                dblSconto3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)
            End If
            Dim dblSconto4 As Decimal = CDec(0)
            If If(Request("sconto4"), "").Trim <> "" Then
                dblSconto4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)
            End If
            Dim dblSconto5 As Decimal = CDec(0)
            If If(Request("sconto5"), "").Trim <> "" Then
                dblSconto5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)
            End If
            Dim dblSconto6 As Decimal = CDec(0)
            If If(Request("sconto6"), "").Trim <> "" Then
                dblSconto6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)
            End If
            Dim dblSconto7 As Decimal = CDec(0)
            If If(Request("sconto7"), "").Trim <> "" Then
                dblSconto7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)
            End If
            Dim dblSconto8 As Decimal = CDec(0)
            If If(Request("sconto8"), "").Trim <> "" Then
                dblSconto8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)
            End If
            Dim dblSconto9 As Decimal = CDec(0)
            If If(Request("sconto9"), "").Trim <> "" Then
                dblSconto9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)
            End If
            'Recupero lo sconto nota di credito
            Dim dblScontoNC As Decimal = CDec(0)
            ' The credit-note discount is parsed separately from the nine ordinary discounts and
            ' is passed after them.
            If If(Request("scontonc"), "").Trim <> "" Then
                dblScontoNC = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)
            End If

            'Recupero la quantità di vendita
            Dim dblQuantitaVendita As Decimal = CDec(0)
            If If(Request("quantitavendita"), "").Trim <> "" Then
                dblQuantitaVendita = Decimal.Parse(Request("quantitavendita").Replace(",", "."), FormatoDecimali)
            End If
            ' The sale price defaults to the posted price and changes only when a sales unit of
            ' measure is in use.
            Dim dblPrezzoVendita As Decimal = dblPrezzo

            'Recupero l'udm
            Dim strudm As String = objRigaFattura.UMVendita

            'Verifico se ho l'udm in Login
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CType(Login.ParametriAziendali("UTILIZZAUMVENDITA"), String)) = True AndAlso If(Request("umvend"), "").Trim <> "" AndAlso If(Request("umvend"), "").Trim <> "0" Then
                'Recupero l'udm
                Dim objUMProdotto As PWKernel.FunzioniProdotti.UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(cn, cm, objRigaFattura.Prodotto, Request("umvend"), False, 0)
                ' An unknown product/unit pair aborts the edit. The transaction has not begun yet,
                ' so cm is still Nothing when it is passed to the unit lookup above.
                If If(objUMProdotto.UM, "").Trim = "" Then
                    Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))
                End If
                strudm = objUMProdotto.UM


                ' A posted sales quantity that is blank, zero or negative is replaced by quantity
                ' times the unit factor. For example, quantity 10 with factor 12 gives 120.
                If Not dblQuantitaVendita > CDec(0) Then
                    dblQuantitaVendita = dblQuantità * objUMProdotto.Valore
                End If
                ' The price is rescaled to the sales unit. With quantity 10, sales quantity 120
                ' and price 2, the result is 120 × 2 / 10 = 24. A zero quantity raises a division
                ' exception here, which the Catch reports as er_modificariga.
                dblPrezzoVendita = (dblQuantitaVendita * dblPrezzo) / dblQuantità

            End If

            'Recupero provvigioni
            Dim strCapozona As String = ""
            Dim dblProvvigioneCapozona As Decimal = CDec(0)
            Dim strAgente As String = ""
            Dim dblProvvigioneAgente As Decimal = CDec(0)
            Dim strNegozio As String = ""
            Dim dblProvvigioneNegozio As Decimal = CDec(0)
            ' Commissions are read from the request only when VISUALIZZAPROVVIGIONI and
            ' GESTISCIPROVVIGIONI are both on. In every other case,
            ' FunzioniListini.CalcolaProvvigioni is called instead.
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni("VISUALIZZAPROVVIGIONI")) Then
                'Recupero le percentuali delle eventuali provvigioni
                If ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIPROVVIGIONI")) Then
                    'Prelevo le varie provvigioni

                    'Verifico se è abilitato il capozona
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONECAPOZONA")) Then

                        ' Within the posted branch, each role (area manager, agent, shop) is read
                        ' only when its own parameter is enabled. A disabled role keeps an empty
                        ' code and a 0 percentage.
                        If If(Request("capozona"), "").Trim <> "" Then
                            strCapozona = Request("capozona")
                        End If
                        If If(Request("provvigionecapozona"), "").Trim <> "" Then
                            dblProvvigioneCapozona = Decimal.Parse(Request("provvigionecapozona").Replace(",", "."), FormatoDecimali)
                        End If
                    End If
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONEAGENTE")) Then
                        If If(Request("agente"), "").Trim <> "" Then
                            strAgente = Request("agente")
                        End If
                        If If(Request("provvigioneagente"), "").Trim <> "" Then
                            dblProvvigioneAgente = Decimal.Parse(Request("provvigioneagente").Replace(",", "."), FormatoDecimali)
                        End If
                    End If
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri("ABILITAPROVVIGIONENEGOZIO")) Then
                        If If(Request("negozio"), "").Trim <> "" Then
                            strNegozio = Request("negozio")
                        End If
                        If If(Request("provvigionenegozio"), "").Trim <> "" Then
                            dblProvvigioneNegozio = Decimal.Parse(Request("provvigionenegozio").Replace(",", "."), FormatoDecimali)
                        End If
                    End If

                Else

                    'Calcolo le provvigioni
                    If Not FunzioniListini.CalcolaProvvigioni(cn, Nothing, Request("chiavelistinoprec"), _
                                            dblPrezzo, dblSconto1, dblSconto2, dblSconto3, _
                                            dblSconto4, dblSconto5, dblSconto6, dblSconto7, _
                                            dblSconto8, dblSconto9, objRigaFattura.ClienteSpedizione, strCapozona, dblProvvigioneCapozona, _
                                            strAgente, dblProvvigioneAgente, strNegozio, dblProvvigioneNegozio) Then

                        ' The calculation receives the previous price list key, the price, all
                        ' nine discounts and the row's shipping customer. A False result aborts
                        ' the whole edit.
                        Throw New Exception("er_CalcolaProvvigioni")
                    End If
                End If

            Else

                'Calcolo le provvigioni
                If Not FunzioniListini.CalcolaProvvigioni(cn, Nothing, Request("chiavelistinoprec"), _
                                   dblPrezzo, dblSconto1, dblSconto2, dblSconto3, _
                                   dblSconto4, dblSconto5, dblSconto6, dblSconto7, _
                                   dblSconto8, dblSconto9, objRigaFattura.ClienteSpedizione, strCapozona, dblProvvigioneCapozona, _
                                   strAgente, dblProvvigioneAgente, strNegozio, dblProvvigioneNegozio) Then

                    ' This call has the same arguments and the same failure code as the one in the
                    ' inner Else branch.
                    Throw New Exception("er_CalcolaProvvigioni")
                End If


            End If

            Dim blnRicaricoPrezzoFinale As Boolean = False

            ' The same flag is passed twice to ModificaRigaFatturaVendita.
            Dim blnDistintaBase As Boolean = False
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then
                blnDistintaBase = True
            End If

            Dim intDataContegna As Integer = 0
            ' Here the untrimmed value is tested with IsDate and then parsed directly. Leading or
            ' trailing spaces are handled only as far as IsDate and Integer.Parse handle them.
            If Utility.IsDate(If(Request("dataconsegna"), "")) Then
                intDataContegna = Integer.Parse(Request("dataconsegna"))
            End If

            Dim strRiferimenti As String = ""
            If If(Request("riferimenti"), "").Trim <> "" Then
                strRiferimenti = Request("riferimenti")
            End If

            Dim intDataRiferimenti As Integer = 0
            If Utility.IsDate(If(Request("datariferimenti"), "")) Then
                ' The reference date follows the same rule and is converted with CInt.
                intDataRiferimenti = CInt(Request("datariferimenti"))
            End If

            Dim blnInformazioneOmaggio As Boolean = False
            ' Only the exact lowercase string "true" marks the row as a free item.
            If If(Request("checkomaggio"), "") = "true" Then
                blnInformazioneOmaggio = True
            End If

            'Se la riga è una riga istruzione o descrittiva
            If objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Descrizione OrElse objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Nessuno Then
                ' Description rows and rows of type Nessuno are always saved with quantity 1 and
                ' sales quantity 1, whatever was posted.
                dblQuantità = 1
                dblQuantitaVendita = 1
            End If

            Dim strProdotto As String = ""
            Dim strDescrizioneProdotto As String = ""
            ' Product and description rows keep their stored description. Nessuno, Commento and
            ' Servizio rows keep the stored product code but take their description from the
            ' posted "prodotto" field. Any other row type is saved with an empty product and an
            ' empty description.
            Select Case objRigaFattura.TipoRiga

                Case TipoRigaCicloAttivo.Prodotto, TipoRigaCicloAttivo.Descrizione

                    strProdotto = objRigaFattura.Prodotto
                    strDescrizioneProdotto = objRigaFattura.DescrizioneProdotto

                Case TipoRigaCicloAttivo.Nessuno, TipoRigaCicloAttivo.Commento, TipoRigaCicloAttivo.Servizio

                    strProdotto = objRigaFattura.Prodotto
                    strDescrizioneProdotto = If(Request("prodotto"), "")

            End Select


            'Recupero il magazzino
            Dim strMagazzino As String = objRigaFattura.Magazzino
            ' A posted warehouse overrides the stored one; a blank value keeps the stored
            ' warehouse.
            If If(Request("magazzino"), "").Trim <> "" Then
                strMagazzino = If(Request("magazzino"), "").Trim
            End If

            'Inizio transazione
            cm = cn.BeginTransaction

            'Modifico la riga
            If Not FunzioniFattureVendita.ModificaRigaFatturaVendita(cn2, cn, cm, Request("chiaveriga"), _
                       strProdotto, dblQuantità, _
                       dblPrezzoVendita, dblSconto1, dblSconto2, dblSconto3, dblSconto4, dblSconto5, _
                       dblSconto6, dblSconto7, dblSconto8, dblSconto9, dblScontoNC, _
                       If(Request("iva"), ""), strCapozona, dblProvvigioneCapozona, _
                       strAgente, dblProvvigioneAgente, strNegozio, dblProvvigioneNegozio, _
                       strRiferimenti, intDataRiferimenti, If(Request("contostandard"), "").Trim, blnInformazioneOmaggio, _
                       blnDistintaBase, blnDistintaBase, True, strDescrizioneProdotto, objRigaFattura.Promozione, True, objFattTesta.ScontoPagamento, objFattTesta.tipoScontoPag, _
                       If(Request("centrodicosto"), "").Trim, _
                       If(Request("vocedicosto"), "").Trim, _
                        objFattTesta.Valuta, objFattTesta.Cambio, _
                        strudm, dblQuantitaVendita, dblPrezzo, If(Request("commessa"), ""), strMagazzino) Then
                ' All parsing and lookups are finished before the transaction begins. Only this
                ' save runs inside it, and a False result rolls it back through the Catch.
                Throw New Exception("er_ModificaRigaFatturaVendita_" & Request("chiaveriga"))
            End If

            cm.Commit()
            ' Clearing cm after the commit stops the Catch from rolling back a committed
            ' transaction. An exception in the navigation code below still reports
            ' er_modificariga, even though the row is already saved.
            cm = Nothing

            'Verifico se si tratta di una fattura di accompagnamento
            If objRigaFattura.ChiaveRigaDDT <> 0 Then

                'Torno alla scheda della fattura
                VaiSchedaFattura("ok_modificariga")

            Else

                'Verifico se la riga è di tipo prodotto
                If objRigaFattura.TipoRiga = TipoRigaCicloAttivo.Prodotto Then

                    'Recupero la causale 
                    Dim objCausale As PWKernel.FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(cn2, objRigaFattura.CausaleVendita)
                    If If(objCausale.Codice, "").Trim = "" Then
                        Throw New Exception("er_objCausaleVen_" & objRigaFattura.CausaleVendita)
                    End If

                    'Verifico se movimenta il magazzino 
                    If objCausale.NoMovMaga = True Then
                        'Torno alla scheda della fattura
                        VaiSchedaFattura("ok_modificariga")
                    Else

                        'Recupero i parametri per la gestione della qualità
                        'e controllo se deve gestire la tracciabilita
                        Dim objParmCQ As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(cn2, Request("prodotto"))
                        ' The quality parameters are looked up from the posted product code, not
                        ' from the stored row's product. A product with traceability opens the
                        ' pick window for this row instead of returning to the invoice card.
                        If objParmCQ.Tracciabilita = True Then
                            'Creo la window dei prelievi
                            CreaWindowChiediSubitoPrelievi(Request("chiaveriga"))

                        Else
                            'Torno alla scheda della fattura
                            VaiSchedaFattura("ok_modificariga")
                        End If

                    End If

                Else
                    'Torno alla scheda della fattura
                    VaiSchedaFattura("ok_modificariga")

                End If

            End If

            ' These explicit closes run only on the success path; the Finally closes whichever
            ' connections are still open after an error.
            cn.Close()
            cn2.Close()

        Catch ex As Exception
            ' The rollback runs only when the transaction was begun and not yet committed.
            If Not cm Is Nothing Then cm.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_modificariga")
        Finally
            If cn.State <> Data.ConnectionState.Closed Then cn.Close()
            If cn2.State <> Data.ConnectionState.Closed Then cn2.Close()
        End Try

    End Sub

End Class
