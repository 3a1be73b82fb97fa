' Handles line work for a sales invoice user control: one routine inserts an exploded
' bill-of-materials product line into an existing invoice. Two routines check, before rows are
' attached, that those rows agree with a reference payment mode or month. One more builds the
' document-linking popup window. Each database routine opens its own ODBC connection from
' Login.DBAziendaString, reads its inputs from Request and closes the connection in Finally. The
' check functions report through string codes: "" means the rows pass, "at_" codes mean a
' mismatch, and "er_" codes mean a failure that was logged; the insert routine reports only by
' calling VaiSchedaFattura with an ok or error code.
Imports System.Data.Odbc
Imports System.Web.UI.HtmlControls


Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Parses the line values from the request and loads the invoice header, the customers, the
    ''' commissions and the product weight. It then runs the exploded insert inside one transaction
    ''' and redirects with a result code. Every lookup runs before BeginTransaction. Any exception,
    ''' including a Decimal or Boolean parse error on bad input, ends in the Catch branch and the
    ''' "er_inserisciriga" code.
    ''' </summary>
    Private Sub InserisciDistintaBaseEsplosa()
        Dim Connessione As New Odbc.OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        ' A second connection to the same database that is opened but not given Transazione; it is
        ' passed to InserisciDistintaEsplosa as its first argument, next to the transactional one.
        Dim ConnessioneInTransazione As New Odbc.OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            ConnessioneInTransazione.ConnectionString = Login.DBAziendaString
            ConnessioneInTransazione.Open()

            Dim Quantita As Decimal = 0
            ' Each numeric field defaults to 0 when absent or blank, and commas are swapped for
            ' dots before parsing, so "12,50" reaches Decimal.Parse as "12.50" and FormatoDecimali
            ' governs how that text is read; price, the nine discounts and ScontoNC follow the
            ' same pattern.
            If If(Request("quantita"), "").Trim <> "" Then Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            Dim Prezzo As Decimal = 0
            If If(Request("prezzo"), "").Trim <> "" Then Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)
            Dim Sconto1 As Decimal = 0
            If If(Request("sconto1"), "").Trim <> "" Then Sconto1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)
            Dim Sconto2 As Decimal = 0
            If If(Request("sconto2"), "").Trim <> "" Then Sconto2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)
            Dim Sconto3 As Decimal = 0
            If If(Request("sconto3"), "").Trim <> "" Then Sconto3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)
            Dim Sconto4 As Decimal = 0
            If If(Request("sconto4"), "").Trim <> "" Then Sconto4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)
            Dim Sconto5 As Decimal = 0
            If If(Request("sconto5"), "").Trim <> "" Then Sconto5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)
            Dim Sconto6 As Decimal = 0
            If If(Request("sconto6"), "").Trim <> "" Then Sconto6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)
            Dim Sconto7 As Decimal = 0
            If If(Request("sconto7"), "").Trim <> "" Then Sconto7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)
            Dim Sconto8 As Decimal = 0
            If If(Request("sconto8"), "").Trim <> "" Then Sconto8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)
            Dim Sconto9 As Decimal = 0
            If If(Request("sconto9"), "").Trim <> "" Then Sconto9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)
            Dim ScontoNC As Decimal = 0
            If If(Request("scontonc"), "").Trim <> "" Then ScontoNC = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)

            'controllo la testata della fattura
            Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
            TestataFattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Connessione, Request("chiavefattura"))
            ' A key of zero or less means the header was not found; throwing here goes straight to
            ' the Catch and the error redirect, before any transaction exists, so no rollback is
            ' attempted.
            If TestataFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita")

            'recupero l'anagrafica del cliente di fatturazione
            Dim AnagraficaClienteFatturazione As PWKernel.FunzioniElementi.AnagraficaElementi
            AnagraficaClienteFatturazione = FunzioniElementi.PrelevaAnagraficaElementi(Connessione, TestataFattura.ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPrimaSede, False, False, False, False, False)
            ' An empty Codice is how the lookup signals a missing customer; the code appended to
            ' the message identifies which one in the log.
            If AnagraficaClienteFatturazione.Codice = "" Then Throw New Exception("er_ObjClieFatt_" & TestataFattura.ClienteFatturazione)

            'se il cliente di spedizione è selezionato e c'è un solo cliente di spedizione utilizzo lui per recuperare il listino e  il megaconsorzio
            Dim ClienteFatturazione As String = TestataFattura.ClienteFatturazione
            ' A shipping customer replaces the invoicing one only if it is the sole entry: "C1"
            ' splits into one element and is used, while "C1,C2" splits into two and the header's
            ' invoicing customer is kept. Despite its name ClienteFatturazione may then hold a
            ' shipping customer code. That value feeds CalcolaProvvigioni and is passed to the
            ' insert beside the header's own invoicing customer.
            If If(TestataFattura.RifClieSped, "").Trim <> "" Then
                If If(TestataFattura.RifClieSped, "").Trim.Split(","c).Count = 1 Then ClienteFatturazione = If(TestataFattura.RifClieSped, "").Trim.Split(","c)(0)
            End If

            'recupera l'anagrafica del cliente
            Dim AnagraficaCliente As PWKernel.FunzioniElementi.AnagraficaElementi
            ' Reusing the record already loaded avoids a second read when no substitution
            ' happened; Consorzio, Associazione and AreaManager later come from whichever record
            ' ends up here.
            If ClienteFatturazione = AnagraficaClienteFatturazione.Codice Then
                'uno dei clienti è uguale al cliente di fatturazione quindi non devo pescare di nuovo lo stesso
                AnagraficaCliente = AnagraficaClienteFatturazione
            Else
                'non sono uguali quindi pesco di nuovo l'anagrafica dell'elemento
                AnagraficaCliente = FunzioniElementi.PrelevaAnagraficaElementi(Connessione, ClienteFatturazione, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.IndirizzoPrimaSede, False, False, False, False, False)
                If AnagraficaCliente.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ClienteFatturazione)
            End If

            'recupero il megaconsorzio del cliente
            Dim MegaConsorzio As String = FunzioniElementi.RecuperaMegaConsorzio(Connessione, AnagraficaClienteFatturazione)
            ' The mega-consortium is read from the invoicing customer's record, not from the
            ' possibly substituted one; Nothing is treated as a failure, while an empty string is
            ' accepted.
            If MegaConsorzio Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio_" & AnagraficaClienteFatturazione.Codice)

            'recupero i dati delle provvigioni
            Dim CapoZona As String = ""
            Dim ProvvigioneCapoZona As Decimal = 0
            Dim Agente As String = ""
            Dim ProvvigioneAgente As Decimal = 0
            Dim Negozio As String = ""
            Dim ProvvigioneNegozio As Decimal = 0
            ' Commission values come from the request only when both VISUALIZZAPROVVIGIONI and
            ' GESTISCIPROVVIGIONI are present and true; if either is missing or false, the Else
            ' branches compute them through CalcolaProvvigioni. On the request path, each of the
            ' three commission pairs is read only if its own ABILITAPROVVIGIONE parameter is true,
            ' otherwise it stays "" and 0.
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso System.Boolean.Parse(ListaFunzioni("VISUALIZZAPROVVIGIONI")) Then
                If ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") AndAlso System.Boolean.Parse(ListaFunzioni("GESTISCIPROVVIGIONI")) Then
                    'se è abilitata la provvigione capo zona
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso System.Boolean.Parse(ListaParametri("ABILITAPROVVIGIONECAPOZONA")) Then
                        ' The blank test uses a trimmed copy, but the stored code is the untrimmed
                        ' request value.
                        If If(Request("capozona"), "").Trim <> "" Then CapoZona = Request("capozona")
                        If If(Request("provvigionecapozona"), "").Trim <> "" Then ProvvigioneCapoZona = Decimal.Parse(Request("provvigionecapozona").Replace(",", "."), FormatoDecimali)
                    End If

                    'se è abilitata la provvigione agente
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso System.Boolean.Parse(ListaParametri("ABILITAPROVVIGIONEAGENTE")) Then
                        If If(Request("agente"), "").Trim <> "" Then Agente = Request("agente")
                        If If(Request("provvigioneagente"), "").Trim <> "" Then ProvvigioneAgente = Decimal.Parse(Request("provvigioneagente").Replace(",", "."), FormatoDecimali)
                    End If

                    'se è abilitata la provvigione negozio
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso System.Boolean.Parse(ListaParametri("ABILITAPROVVIGIONENEGOZIO")) Then
                        If If(Request("negozio"), "").Trim <> "" Then Negozio = Request("negozio")
                        If If(Request("provvigionenegozio"), "").Trim <> "" Then ProvvigioneNegozio = Decimal.Parse(Request("provvigionenegozio").Replace(",", "."), FormatoDecimali)
                    End If
                Else
                    'ricalcolo le provvigioni
                    If Not FunzioniListini.CalcolaProvvigioni(Request("chiavelistinoprec"), Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ClienteFatturazione, CapoZona, ProvvigioneCapoZona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) Then
                        Throw New Exception("er_CalcolaProvvigioni")
                    End If
                End If
            Else
                'ricalcolo le provvigioni
                If Not FunzioniListini.CalcolaProvvigioni(Request("chiavelistinoprec"), Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ClienteFatturazione, CapoZona, ProvvigioneCapoZona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) Then
                    Throw New Exception("er_CalcolaProvvigioni")
                End If
            End If

            Dim RiportaNotaSuFattura As Boolean = False
            ' Boolean.Parse accepts only true or false text, in any letter case; any other
            ' non-blank value throws and ends in the error redirect.
            If If(Request("riportanotasufattura"), "").Trim <> "" Then RiportaNotaSuFattura = Boolean.Parse(If(Request("riportanotasufattura"), ""))

            'verifico se devo esplodere la distinta base solmera
            Dim DistintaBaseSolmeRa As Boolean = False
            ' The DISTINTABASEELOS parameter alone decides the DistintaBaseSolmeRa flag passed to
            ' the insert.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) Then DistintaBaseSolmeRa = True

            'recupero il prodotto da inserire
            Dim ChiaveRiga As Integer = 0

            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto
            Prodotto = FunzioniProdotti.PrelevaProdotto(Connessione, Request("prodotto"), False, False)
            ' A blank product code after the lookup means the product was not found.
            If If(Prodotto.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
            Dim UnitaMisuraPeso As String = Prodotto.UnitaMisuraPeso
            Dim CambioUnitaMisuraPeso As Decimal = 1
            ' An empty weight unit defaults to "KG" before the conversion factor is looked up.
            If UnitaMisuraPeso = "" Then UnitaMisuraPeso = "KG"
            ' Reads the CAMBIO value for this unit from an_unitmisurapeso through
            ' Utility.GetCodeValue; a Nothing or DBNull result leaves the factor at 1.
            Dim ValoreCambio As Object = Utility.GetCodeValue(Connessione, "an_unitmisurapeso", UnitaMisuraPeso, "CODICE", "CAMBIO", True, Nothing, "", -1)
            If ValoreCambio IsNot Nothing AndAlso ValoreCambio IsNot System.DBNull.Value Then CambioUnitaMisuraPeso = Decimal.Parse(CStr(ValoreCambio))
            ' Line weight is unit weight times quantity times the unit factor: a product weighing
            ' 0.5 with quantity 4 and factor 1 gives 2, and with factor 1000 gives 2000. Because
            ' it passes through CStr without a format provider, Prodotto.Peso is parsed with the
            ' current culture.
            Dim Peso As Decimal = Decimal.Parse(CStr(Prodotto.Peso)) * Quantita * CambioUnitaMisuraPeso

            '**************************************ALTRI DATI
            Dim Consorzio As String = AnagraficaCliente.Consorzio
            ' These three values come from AnagraficaCliente, which may be the shipping customer's
            ' record rather than the invoicing one.
            Dim Associazione As String = AnagraficaCliente.Associazione
            Dim AreaManager As String = AnagraficaCliente.AreaManager

            'inserisco il prodotto
            Transazione = Connessione.BeginTransaction

            ' The transaction is opened only here, after all reads, so it covers just the exploded
            ' insert. Arguments are positional: besides the values built above, literal 0, "", 1
            ' and False values fill fixed slots, and the note is URL-decoded before it is passed.
            ' A False return throws, so the Catch rolls the transaction back.
            If Not FunzioniFattureVendita.InserisciDistintaEsplosa(ConnessioneInTransazione, Connessione, Transazione, TestataFattura.Chiave, TestataFattura.NumeroFattura, TestataFattura.DataFattura, TestataFattura.Causale, If(Request("magazzino"), ""), TestataFattura.IntestatarioOriginale, TestataFattura.ClienteFatturazione, ClienteFatturazione, TestataFattura.Valuta, 0, Prodotto.TipoProdotto, Prodotto.Codice, Prodotto.UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, "", 0, Request("iva"), Peso, 1, CapoZona, ProvvigioneCapoZona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, System.Web.HttpUtility.UrlDecode(If(Request("nota"), "")), False, RiportaNotaSuFattura, DistintaBaseSolmeRa, False, Consorzio, Associazione, AreaManager, 0, TestataFattura.ScontoPagamento, TestataFattura.tipoScontoPag, MegaConsorzio) Then
                Throw New Exception("er_InserisciDistintaEsplosa")
            End If

            ' The transaction belongs to Connessione, so Commit has to come before that connection
            ' is closed.
            Transazione.Commit()
            Connessione.Close()
            ConnessioneInTransazione.Close()

            ' The success redirect runs only after the commit has gone through.
            Call VaiSchedaFattura("ok_inserisciriga")
        Catch ex As Exception
            ' Transazione is still Nothing when the failure happened during the reads, so a
            ' rollback is attempted only once the transaction has started.
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Call VaiSchedaFattura("er_inserisciriga")
        Finally
            ' Closes whatever the Try path left open, including after an early exception or an
            ' early exit.
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
            If ConnessioneInTransazione.State <> ConnectionState.Closed Then ConnessioneInTransazione.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Checks that the rows about to be attached to an invoice share one payment mode with a
    ''' reference document. The reference mode is found first, then the DDT headers and order
    ''' headers behind the listed row keys are compared to it. The first mismatch returns
    ''' "at_modalitapagamentodiverse", a clean pass returns "", and any lookup failure is logged and
    ''' returns "er_ControllaModalitaPagamento". When the reference mode is empty no comparison is
    ''' made at all.
    ''' </summary>
    Private Function ControllaModalitaPagamento() As String
        Dim Connessione As New Odbc.OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Dim ModalitaPagamento As String = ""
            Select Case If(Request("azione"), "").Trim
                Case "inseriscirigheintransito"
                    ' For in-transit rows the reference is the payment mode behind the first
                    ' DDT-type or order-type row listed for this invoicing customer and causal;
                    ' other row types are skipped, and if none matches the mode stays empty.
                    Dim RigheInTransito As ArrayList = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransito(Connessione, Request("cliefatt"), Request("causale"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.ConvertiANota, "")
                    For Each RigaInTransito As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito In RigheInTransito
                        Select Case RigaInTransito.TipoRiga
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDDT, TelnoVan.TelnoVan.TipoRigaCicloAttivo.CorrispettivoDDT
                                Dim DDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita
                                DDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(Connessione, RigaInTransito.ChiaveDDT)
                                If DDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & RigaInTransito.ChiaveDDT)
                                ModalitaPagamento = DDT.ModalitaPagamento
                                Exit For
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaOrdine, TelnoVan.TelnoVan.TipoRigaCicloAttivo.CorrispettivoOrdine
                                Dim Ordine As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita
                                Ordine = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(Connessione, RigaInTransito.ChiaveOrdine)
                                If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & RigaInTransito.ChiaveOrdine)
                                ModalitaPagamento = Ordine.ModalitaPagamento
                                Exit For
                        End Select
                    Next
                ' When rows are added to an existing invoice, the invoice header's own payment
                ' mode is the reference.
                Case "inseriscirighe", "aggiungirighedachiaveddt"
                    Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
                    Fattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Connessione, Request("chiavefattura"))
                    If Fattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
                    ModalitaPagamento = Fattura.ModalitaPagamento
            End Select

            'Verifico se le righe inserite appartengono dovute allo stesso mese del ddt
            Dim ChiaveRigaDDT As String = ""
            Dim ChiaveRigaOrdine As String = ""
            Dim ChiaveDDT As String = ""
            Dim ChiaviDDT As New ArrayList
            Dim ChiaviOrdini As New ArrayList
            ' The action decides which keys get checked: the in-transit action checks both DDT
            ' rows and order rows, "inseriscirighe" only order rows, and
            ' "aggiungirighedachiaveddt" only the whole DDT. With an empty reference mode all keys
            ' stay "", which skips every check below.
            If ModalitaPagamento <> "" Then
                Select Case If(Request("azione"), "").Trim
                    Case "inseriscirigheintransito"
                        ChiaveRigaDDT = If(Request("chiavirigheddt"), "").Trim
                        ChiaveRigaOrdine = If(Request("chiavirigheordine"), "").Trim
                    Case "inseriscirighe"
                        ' Taken untrimmed and possibly Nothing; in Visual Basic a Nothing string
                        ' compares equal to "", so a missing parameter skips the order-row check.
                        ChiaveRigaOrdine = Request("chiavirigheordine")
                    Case "aggiungirighedachiaveddt"
                        ChiaveDDT = Request("chiaveddt")
                End Select
            End If

            'verifico il ddt
            If ChiaveDDT <> "" Then
                Dim DDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita
                DDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(Connessione, ChiaveDDT)
                If DDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)
                ' Returning inside Try still runs Finally, so the connection is closed on this
                ' early exit as well.
                If ModalitaPagamento <> DDT.ModalitaPagamento Then Return "at_modalitapagamentodiverse"
            End If

            'verifico le righe di DDT
            If ChiaveRigaDDT <> "" Then
                'recupero tutte le righe e vedo qual è il loro mese
                For Each CodiceRiga As String In Request("chiavirigheddt").Split(","c)
                    If If(CodiceRiga, "").Trim <> "" Then
                        Dim Riga As PWKernel.FunzioniDDTVendita.RigaDDT
                        Riga = FunzioniDDTVendita.RecuperaRigaDDTVendita(Connessione, CodiceRiga, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.ConvertiANota)
                        If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_" & CodiceRiga)
                        ' ChiaviDDT remembers headers already compared, so rows 10 and 11 on the
                        ' same DDT cause a single header read; a later row on a DDT already seen
                        ' needs no check because that header has already matched.
                        If Not ChiaviDDT.Contains(Riga.ChiaveDDT) Then
                            Dim DDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita
                            DDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(Connessione, Riga.ChiaveDDT)
                            If DDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & Riga.ChiaveDDT)
                            If ModalitaPagamento <> DDT.ModalitaPagamento Then Return "at_modalitapagamentodiverse"
                            'mi tengo di lato le chiavi dei ddt per non andare più di una volta sul db
                            ChiaviDDT.Add(DDT.Chiave)
                        End If
                    End If
                Next
            End If

            'verifico le righe di ordine
            If ChiaveRigaOrdine <> "" Then
                'recupero tutte le righe e vedo qual è il loro mese
                For Each CodiceRiga As String In Request("chiavirigheordine").Split(","c)
                    If If(CodiceRiga, "").Trim <> "" Then
                        Dim Riga As PWKernel.FunzioniOrdiniVendita.RigaOrdine
                        Riga = FunzioniOrdiniVendita.RecuperaRigaOrdineVendita(Connessione, CodiceRiga, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.ConvertiANota)
                        If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & CodiceRiga)
                        If Not ChiaviOrdini.Contains(Riga.ChiaveOrdine) Then
                            Dim Ordine As PWKernel.FunzioniOrdiniVendita.TestataOrdineVendita
                            Ordine = FunzioniOrdiniVendita.RecuperaTestataOrdineVendita(Connessione, Riga.ChiaveOrdine)
                            If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & Riga.ChiaveOrdine)
                            If ModalitaPagamento <> Ordine.ModalitaPagamento Then Return "at_modalitapagamentodiverse"
                            'mi tengo di lato le chiavi degli ordini per non andare più di una volta sul db
                            ChiaviOrdini.Add(Ordine.Chiave)
                        End If
                    End If
                Next
            End If

            Connessione.Close()
            ' Reached only when every examined header matched the reference, or when there was
            ' nothing to examine.
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaModalitaPagamento"
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks that the DDT rows or the whole DDT being attached fall in the same month as a
    ''' reference document. It returns "" when they do, "at_meseddt" on the first mismatch, and
    ''' "er_ControllaDataDDT" after logging a failure. Only the month number is compared, so the
    ''' year plays no part. Any action other than the two handled here leaves the reference month at
    ''' 0, and the function returns "" without checking.
    ''' </summary>
    Private Function ControllaDataDDT() As String
        Dim Connessione As New Odbc.OdbcConnection
        Try
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Dim MesePagamento As Integer = 0
            Select Case If(Request("azione"), "").Trim
                Case "inseriscirigheintransito"
                    ' For in-transit rows the reference month comes from the date of the first
                    ' DDT-type row for this customer and causal; order-type rows are not
                    ' considered, so without DDT rows the month stays 0.
                    Dim RigheInTransito As ArrayList = FunzioniFattureVendita.RecuperaRigheFattureVenditaInTransito(Connessione, Request("cliefatt"), Request("causale"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.ConvertiANota, "")
                    For Each RigaInTransito As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito In RigheInTransito
                        Select Case RigaInTransito.TipoRiga
                            Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDDT, TelnoVan.TelnoVan.TipoRigaCicloAttivo.CorrispettivoDDT
                                Dim DDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita
                                DDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(Connessione, RigaInTransito.ChiaveDDT)
                                If DDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & RigaInTransito.ChiaveDDT)
                                ' The stored date is turned into text and read as yyyyMMdd with a
                                ' culture-independent format info, so a value whose MM part is 03
                                ' gives month 3; a value not in that exact eight-digit form throws
                                ' and yields the error code.
                                MesePagamento = Date.ParseExact(CStr(DDT.DataDDT), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).Month
                                Exit For
                        End Select
                    Next
                Case "aggiungirighedachiaveddt"
                    Dim Fattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita
                    Fattura = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Connessione, Request("chiavefattura"))
                    If Fattura.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & Request("chiavefattura"))
                    ' When a whole DDT is added to an invoice, the month of the invoice date is
                    ' the reference.
                    MesePagamento = Date.ParseExact(CStr(Fattura.DataFattura), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).Month
            End Select

            'Verifico se le righe inserite appartengono dovute allo stesso mese del ddt
            Dim ChiaveRigaDDT As String = ""
            Dim ChiaveDDT As String = ""
            Dim ChiaviDDT As New ArrayList
            Dim ChiaviOrdini As New ArrayList
            ' A zero month means no reference was found, so both key variables stay empty and
            ' nothing below is checked.
            If MesePagamento > 0 Then
                Select Case If(Request("azione"), "").Trim
                    Case "inseriscirigheintransito"
                        ChiaveRigaDDT = If(Request("chiavirigheddt"), "").Trim
                    Case "aggiungirighedachiaveddt"
                        ChiaveDDT = Request("chiaveddt")
                End Select
            End If

            'verifico il ddt
            If ChiaveDDT <> "" Then
                Dim DDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita
                DDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(Connessione, ChiaveDDT)
                If DDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)
                ' The whole DDT passes only if its date's month equals the reference month; the
                ' Finally still closes the connection on this early return.
                If MesePagamento <> Date.ParseExact(CStr(DDT.DataDDT), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).Month Then Return "at_meseddt"
            End If

            'verifico le righe di DDT
            If ChiaveRigaDDT <> "" Then
                'recupero tutte le righe e vedo qual è il loro mese
                For Each CodiceRiga As String In Request("chiavirigheddt").Split(","c)
                    If If(CodiceRiga, "").Trim <> "" Then
                        Dim Riga As PWKernel.FunzioniDDTVendita.RigaDDT
                        Riga = FunzioniDDTVendita.RecuperaRigaDDTVendita(Connessione, CodiceRiga, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.ConvertiANota)
                        If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_" & CodiceRiga)
                        ' As in the payment-mode check, each DDT header is read and compared once
                        ' per call, even when several selected rows belong to it.
                        If Not ChiaviDDT.Contains(Riga.ChiaveDDT) Then
                            Dim DDT As PWKernel.FunzioniDDTVendita.TestataDDTVendita
                            DDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(Connessione, Riga.ChiaveDDT)
                            If DDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & Riga.ChiaveDDT)
                            If MesePagamento <> Date.ParseExact(CStr(DDT.DataDDT), "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).Month Then Return "at_meseddt"
                            'mi tengo di lato le chiavi dei ddt per non andare più di una volta sul db
                            ChiaviDDT.Add(DDT.Chiave)
                        End If
                    End If
                Next
            End If

            Connessione.Close()
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDataDDT"
        Finally
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the "windowlegamidocumento" popup for linking documents and adds it, its two keyboard
    ''' managers and two empty containers to this control. Errore is passed on to the table builder.
    ''' Exceptions are only logged, so the page still renders, possibly without some of these
    ''' controls.
    ''' </summary>
    Private Sub GeneraWindowLegaDocumento(Optional ByVal Errore As String = "")
        Try
            Dim WindowLegaDocumento As New WebWindow.WebWindow(Login, "windowlegamidocumento", True, Request("container2"))
            ' The title comes from the Language dictionary when it has the key; otherwise the raw
            ' key is shown.
            If Language.ContainsKey("legamidocumento") Then
                WindowLegaDocumento.Title = Language("legamidocumento")
            Else
                WindowLegaDocumento.Title = "legamidocumento"
            End If
            WindowLegaDocumento.Width = 700
            WindowLegaDocumento.Height = 300
            ' The window's content is filled in before the window is added to Controls.
            Call GeneraWindowLegaDocumento_Tabella(WindowLegaDocumento, Errore)
            ' The closing script deactivates the key lists by the same ids given to the
            ' KeyboardManager controls below; if either side is renamed, closing the window no
            ' longer deactivates that list.
            WindowLegaDocumento.OnCloseWindow = "DeActivateActionKeyList('windowlegamidocumento');DeActivateFunctionKeyList('toolwindowlegamidocumento');"
            Me.Controls.Add(WindowLegaDocumento)

            ' Action keys are bound to the window id and function keys to the window's tool id.
            Dim actionKeyList As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction, "windowlegamidocumento")
            Me.Controls.Add(actionKeyList)
            Dim functionKeyList As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowlegamidocumento")
            Me.Controls.Add(functionKeyList)

            ' Two empty DIVs with the fixed ids Container4 and Container5 are added after the
            ' window; the variable is reused, but each New creates a separate element.
            Dim NuovoContainer As New HtmlGenericControl("DIV")
            NuovoContainer.ID = "Container4"
            Me.Controls.Add(NuovoContainer)

            NuovoContainer = New HtmlGenericControl("DIV")
            NuovoContainer.ID = "Container5"
            Me.Controls.Add(NuovoContainer)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
