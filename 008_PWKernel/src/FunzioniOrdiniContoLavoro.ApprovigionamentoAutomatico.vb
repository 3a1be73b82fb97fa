' Turns an automatic-supply need for a subcontracted product into subcontract order data: either a
' line parked "in transit" without an order header, or a complete order with its own request,
' numbered header and priced line. The transit path prices the line, links it to the
' comma-separated requests, and immediately wraps it in a new order only when the production line
' auto-confirms orders and the supply row is confirmed. The direct path runs in one transaction
' opened by the short overload: request, order number and counter, header, line (built by the
' second function, which rereads the new header), then a VAT-exemption recalculation. Writes are
' passed DBdata with DBdataTran, while some master-data reads use a separate connection outside
' the transaction. Every failure is raised as an exception whose message is an "er_" code, logged,
' and turned into -1 or False.
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Math
Imports TelnoVan.TelnoVan
Imports TelnoVan.FunzioniMathVBNet
Imports TelnoVan.FunzioniCustomDBStringhe

Partial Public Class FunzioniOrdiniContoLavoro

#Region "Sub-Funzioni per approvvigionamento auomatico"

    ''' <summary>
    ''' Inserisce una riga ordine in transito
    ''' </summary>
    ''' <param name="DBdata">Database di write o read/write</param>
    ''' <param name="DBdataTran">Transazione database di write</param>
    ''' <param name="dbDataRead">Database di sola lettura</param>
    ''' <param name="CodiceFornitore">Codice fornitore</param>
    ''' <param name="DataConsegnaRichiesta">Data di consegna richiesta</param>
    ''' <param name="CodiceProdotto">Codice prodotto</param>
    ''' <param name="Quantita">Quantità in Um regolari</param>
    ''' <param name="ElencoRichieste">Elenco delle richieste collegate separate da , (Virgola)</param>
    ''' <param name="LineaProduzione">Linea di produzione associata alla riga</param>
    ''' <param name="FaseLavorazione">Fase di lavorazione riga</param>
    ''' <param name="CodiceIVA">Codice IVA riga</param>
    ''' <param name="objApprovv">Riga di approvigionamento del prodotto</param>
    ''' <returns>Chiave della riga inserita, numero negativo in caso di errore</returns>
    Public Function InserisciRigaOrdineContoLavoroInTransitoPerApprovigionamento(ByRef DBdata As OdbcConnection, _
                                                                                ByRef DBdataTran As OdbcTransaction, _
                                                                                ByRef dbDataRead As OdbcConnection, _
                                                                                ByVal CodiceFornitore As String, ByVal DataConsegnaRichiesta As Integer, _
                                                                                ByVal CodiceProdotto As String, ByVal Quantita As Double, ByVal ElencoRichieste As String, _
                                                                                ByVal LineaProduzione As String, ByVal FaseLavorazione As String, ByVal CodiceIVA As String, _
                                                                                ByVal objApprovv As FunzioniProdotti.ApprovigionamentoProdotto) As Integer

        ' Inserisce le righe per creare gli ordini contolavoro dal transito
        Try

            Dim myParametri As Dictionary(Of String, String)
            ' These order-management parameters are used only to decide which kind of date drives
            ' the price-list validity lookup further down.
            myParametri = Utility.GetParameters("GestioneOrdiniContoLavoro", "", True)

            ' The insert calls go through this separate instance of the same class built from
            ' Login, not through Me.
            Dim objFunzCommesseOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim objFunzListini As New FunzioniListini(Login)
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            Dim objFunzRichieste As New FunzioniRichieste(Login)
            Dim objFunzDocumenta As New FunzioniPegasoWeb(Login)

            Dim objFunzAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzElementi As New FunzioniElementi(Login)
            Dim objFunzMagazzino As New FunzioniMagazzino(Login)

            ' Read on the read-only connection, outside the caller's transaction. A blank code
            ' means the product was not found; throwing sends control to the Catch, which returns
            ' -1.
            Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(dbDataRead, CodiceProdotto, True, False)
            If (objProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

            ' Preleva oggetti collegati all'ordine partendo dal fornitore
            Dim objElementoFor As FunzioniElementi.AnagraficaElementi = objFunzElementi.PrelevaAnagraficaElementi(dbDataRead, CodiceFornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' Addresses are not loaded because this path never uses them. A blank code means the
            ' supplier does not exist.
            If objElementoFor.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            ' The helper signals failure with the literal "er_description" instead of an
            ' exception, so that sentinel is checked here.
            Dim DescProd As String = objFunzioniProdotti.RecuperaDescrizioneProdotto(dbDataRead, objProdotto, objElementoFor, FunzioniProdotti.TipoDesc.CicloPassivo)
            If DescProd = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & objProdotto.Codice & "_" & objElementoFor.Codice & "_Passivo_generica")

            'Recupera magazzino di riga
            Dim myMagazzinoAcquisto As String = objFunzMagazzino.RecuperaMagazzinoPerRigaOrdineAcqTer(dbDataRead, objProdotto.Codice, TipoRigaCicloAttivo.OrdineContoLavoro)
            ' "er_recuperamaga" is the helper's failure sentinel. The warehouse found here feeds
            ' the accounting lookup, the price scale and the inserted row.
            If myMagazzinoAcquisto = "er_recuperamaga" Then Throw New Exception("er_RecuperaMagazzinoPerRigaOrdineAcqTer")

            ' Default purchase causal for the supplier's nation. When it is blank the company
            ' parameter CAUSALEORDINICONTOLAVORO is used instead. If both are blank the transit
            ' row is still inserted, but the automatic order creation below is skipped.
            Dim Causale As String = objFunzAnagrafiche.RecuperaCausaleAcquistoDefault(dbDataRead, objElementoFor.Nazione, TipoOrdine.Fornitore, FunzioniAnagrafiche.UtilizzaCespite.NonImpostato, Nothing)
            If Causale.Trim = "" Then
                If Login.ParametriAziendali.ContainsKey("CAUSALEORDINICONTOLAVORO") AndAlso (Login.ParametriAziendali("CAUSALEORDINICONTOLAVORO") & "").trim <> "" Then
                    Causale = Login.ParametriAziendali("CAUSALEORDINICONTOLAVORO")
                End If
            End If
            ' Company currency unless the supplier has a non-blank currency of its own. For
            ' example, a supplier with a blank currency is priced in the company currency.
            Dim MyValuta As String = Login.ValutaAzienda
            If Not (objElementoFor.Valuta & "").Trim = "" Then MyValuta = objElementoFor.Valuta

            Dim ContoRavCont As String = ""
            ' ContoRavCont starts empty, is handed to the accounting lookup together with product,
            ' warehouse, causal and supplier, and is then stored on the row as its last argument.
            ' A False result aborts the insert.
            If Not objFunzDocumenta.CalcolaContiCont(dbDataRead, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoRigaCicloAttivo.OrdineContoLavoro, "", ContoRavCont, "", objProdotto.Codice, myMagazzinoAcquisto, Causale, False, False, objElementoFor.Codice) Then Throw New Exception("er_CalcolaContiCont")

            Dim DataValidita As FunzioniListini.DataValiditaListino = FunzioniListini.CalcolaTipoDataValidita(Login, myParametri)
            ' The order date is passed as 0 because a transit row has no header yet, so only the
            ' requested delivery date can contribute. The direct path passes the header's order
            ' date here.
            Dim myDataValiditaListino As Integer = FunzioniListini.CalcolaDataValiditaListino(Login, DataValidita, 0, DataConsegnaRichiesta)
            Dim myRigaOC As Integer = 0
            ' Looks up the supplier's price scale for this product, quantity, currency and
            ' warehouse on the validity date. A Chiave greater than 0 means a scale was found.
            Dim objpr As FunzioniListini.Scaglione = objFunzListini.RecuperaScaglioneValiditaAl(dbDataRead, Nothing, CodiceProdotto, myDataValiditaListino, Quantita, MyValuta, "FORNITORE", TipoOrdine.Fornitore, CodiceFornitore, "", False, myMagazzinoAcquisto, "", 0)
            ' With a scale, the row carries its price and all nine discounts and is marked Valido.
            ' Without one, every price field is passed as Nothing and the row is marked Bozza, so
            ' it can still be inserted and priced later.
            If objpr.Chiave > 0 Then

                ' Riga chiave con prezzo
                myRigaOC = objFunzCommesseOrdiniContoLavoro.InserisciRigaOrdineContoLavoroInTransito(DBdata, DBdataTran, CodiceFornitore, _
                                                                                                     DataConsegnaRichiesta, 0, CodiceProdotto, objProdotto.UnitaMisura, Quantita, _
                                                                                                     objpr.PrezzoUnitario, objpr.Sconto1, objpr.Sconto2, objpr.Sconto3, _
                                                                                                     objpr.ScontoCateProd1, objpr.ScontoCateProd2, objpr.ScontoCateProd3, _
                                                                                                     objpr.ScontoIncondizionato1, objpr.ScontoIncondizionato2, objpr.ScontoIncondizionato3, _
                                                                                                     StatoConfermaPrezzo.Valido, MyValuta, "", 0, "", False, objProdotto.VoceDiCosto, 0, _
                                                                                                     LineaProduzione, 0, 0, "", FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente, _
                                                                                                     False, False, False, False, FaseLavorazione, DescProd, _
                                                                                                     TipoRigaCicloAttivo.OrdineContoLavoro, _
                                                                                                     myMagazzinoAcquisto, "", 0, CodiceIVA, ContoRavCont)
                ' The insert returns the new row key. Zero or a negative value is a failure.
                If myRigaOC <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoroInTransito")
            Else
                ' Inserisce riga senza prezzo
                myRigaOC = objFunzCommesseOrdiniContoLavoro.InserisciRigaOrdineContoLavoroInTransito(DBdata, DBdataTran, CodiceFornitore, _
                                                                                                     DataConsegnaRichiesta, 0, CodiceProdotto, objProdotto.UnitaMisura, Quantita, _
                                                                                                     Nothing, Nothing, Nothing, Nothing, _
                                                                                                     Nothing, Nothing, Nothing, _
                                                                                                     Nothing, Nothing, Nothing, StatoConfermaPrezzo.Bozza, MyValuta, "", 0, "", False, objProdotto.VoceDiCosto, 0, _
                                                                                                     LineaProduzione, 0, 0, "", FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente, _
                                                                                                     False, False, False, False, FaseLavorazione, DescProd, _
                                                                                                     TipoRigaCicloAttivo.OrdineContoLavoro, _
                                                                                                     myMagazzinoAcquisto, "", 0, CodiceIVA, ContoRavCont)
                If myRigaOC <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoroInTransito")
            End If

            ' Collega la riga alle richieste
            Dim ElencoR As String() = ElencoRichieste.Split(",")
            ' Empty pieces are skipped, so "12,,15," links requests 12 and 15. A non-numeric piece
            ' makes CInt throw, and the whole call returns -1. Each request is read to link it
            ' with its own full quantity, not with Quantita. The order key is 0 because the row
            ' has no header yet.
            For Each linea As String In ElencoR
                If Not linea = "" Then
                    Dim myRich As FunzioniRichieste.Richiesta = objFunzRichieste.RecuperaRichiesta(DBdata, DBdataTran, CInt(linea), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If Not objFunzRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, CInt(linea), 0, _
                                                                                TipoOrdine.Fornitore, myRigaOC, myRich.Quantita, LineaProduzione, _
                                                                                DataConsegnaRichiesta, 0, TipoDDT.Nessuno, 0, 0, TipoFattura.Nessuno, 0) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
                End If
            Next
            ' Controlla se creare subito l'ordine dalla lavorazione messa in transito
            Dim objLinea As FunzioniAnagrafiche.LineaProduzione = objFunzAnagrafiche.RecuperaLineaProduzione(dbDataRead, objApprovv.LineaProduzione)
            ' The production line comes from objApprovv.LineaProduzione, not from the
            ' LineaProduzione argument. The order is created only when that line auto-confirms
            ' orders and the supply row is confirmed; otherwise the row simply stays in transit.
            If objLinea.ConfermaAutomaticaOrdini AndAlso objApprovv.Confermato Then
                ' Creo l'ordine a partire dalla lavorazione messa in transito
                If Not Causale.Trim = "" Then

                    ' If USAAPPROVAZIONEDOC is present and non-blank it is read with
                    ' Boolean.Parse. "True" (any case) puts the new order in DaApprovare, "False"
                    ' leaves NonRichiesto, and any other text throws and makes the call return -1.
                    Dim myParametriGestionePW As Dictionary(Of String, String) = Utility.GetParameters("GestionePegasoweb", "CICLOPASSIVO", True)
                    Dim AttDoc As StatoApprovazioneDoc = StatoApprovazioneDoc.NonRichiesto
                    If If(myParametriGestionePW.ContainsKey("USAAPPROVAZIONEDOC") AndAlso Not (myParametriGestionePW("USAAPPROVAZIONEDOC") & "").Trim = "", Boolean.Parse(myParametriGestionePW("USAAPPROVAZIONEDOC")), False) Then
                        AttDoc = StatoApprovazioneDoc.DaApprovare
                    End If

                    ' The causal record supplies the code and the causal type needed for
                    ' numbering. A blank code means it was not found.
                    Dim myCausaleAcq As FunzioniAnagrafiche.CausaleAcquisto = objFunzAnagrafiche.RecuperaCausaleAcquisto(dbDataRead, Causale)
                    If (myCausaleAcq.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)

                    Dim DatiNumDoc As ArrayList = Nothing
                    Dim DataOrdine As Integer = DateTime.Now.ToString("yyyyMMdd")
                    ' DataOrdine is today formatted as an eight-digit yyyyMMdd number and
                    ' implicitly converted to Integer. The order number comes from the "ORDTER"
                    ' numbering of the purchase causal, computed inside the transaction.
                    Dim myNumOrdine As String = objFunzDocumenta.calcolaNumDoc(DBdata, DBdataTran, "ORDTER", FunzioniAnagrafiche.TipoCausale.Acquisto, CInt(myCausaleAcq.TipoCausale), myCausaleAcq.Codice, DataOrdine, "", 0, "", "", DatiNumDoc, True, False)

                    ' Builds a Montaggio order from the list of transit row keys, which here is
                    ' just CStr of the row inserted above. Delivery, shipping, payment, carrier
                    ' and bank come from the supplier's financial attributes. The currency is the
                    ' supplier's own field, not MyValuta.
                    Dim myChiaveOC As Integer = objFunzCommesseOrdiniContoLavoro.CreaNuovoOrdineDaRigheInTransito(dbDataRead, DBdata, DBdataTran, myNumOrdine, DataOrdine, _
                                                                                                                  FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Montaggio, objElementoFor.Codice, _
                                                                                                                  objElementoFor.AttributiFinanziari.ModalitaConsegna, objElementoFor.AttributiFinanziari.ModalitaSpedizione, _
                                                                                                                  objElementoFor.AttributiFinanziari.ModalitaPagamento, myCausaleAcq.Codice, objElementoFor.Valuta, _
                                                                                                                  objElementoFor.AttributiFinanziari.Vettore, "", 0, "", 0, objElementoFor.AttributiFinanziari.Banca, _
                                                                                                                  "", myMagazzinoAcquisto, "", DataConsegnaRichiesta, 0, 0, 0, CStr(myRigaOC), False, False, False, False, _
                                                                                                                  "", "", 0, AttDoc, 0)
                    ' A failure here returns -1 even though the row is already written. Undoing
                    ' that write is left to whoever owns the transaction.
                    If myChiaveOC <= 0 Then Throw New Exception("er_CreaNuovoOrdineDaRigheInTransito")

                End If
            End If

            ' The result is the transit row key, also when an order was created around it.
            Return myRigaOC

        Catch ex As Exception
            ' Errore generico
            Utility.LogRecord(ex, Login.Utente)
            ' No rollback happens here, because the transaction belongs to the caller.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una riga ordine conto lavoro per approvvigionamento
    ''' </summary>
    ''' <param name="dbDataRead">Database di sola lettura</param>
    ''' <param name="DBdata">Database di write o read/write</param>
    ''' <param name="DBdataTran">Transazione database di write</param>
    ''' <param name="ChiaveOrdineContoLavoro">Chiave ordine contolavoro a cui si riferisce la riga</param>
    ''' <param name="MagazzinoImpegnoComponenti">Magazzino su cui impegnare i componenti a magazzino</param>
    ''' <param name="CodiceFornitore">Codice fornitore</param>
    ''' <param name="DataConsegnaRichiesta">Data di consegna richiesta</param>
    ''' <param name="CodiceProdotto">Codice prodotto</param>
    ''' <param name="Quantita">Quantità in Um regolari</param>
    ''' <param name="ElencoRichieste">Elenco delle richieste collegate separate da , (Virgola)</param>
    ''' <param name="LineaProduzione">Linea di produzione associata alla commessa</param>
    ''' <param name="Magazzino">Magazzino</param>
    ''' <returns>Chiave della riga inserita, numero negativo in caso di errore</returns>
    Public Function InserisciRigaOrdineContoLavoroPerApprovigionamento(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdineContoLavoro As Integer, ByVal MagazzinoImpegnoComponenti As String, ByVal CodiceFornitore As String, ByVal DataConsegnaRichiesta As Integer, _
                                                                ByVal CodiceProdotto As String, ByVal Quantita As Double, ByVal ElencoRichieste As String, ByVal LineaProduzione As String, ByVal Magazzino As String, ByVal CodiceIVA As String) As Integer

        Try

            Dim myParametri As Dictionary(Of String, String)
            ' Used only to choose the kind of price-list validity date, as in the transit path.
            myParametri = Utility.GetParameters("GestioneOrdiniContoLavoro", "", True)

            Dim objFunzCommesseOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim objFunzListini As New FunzioniListini(Login)
            Dim objFunzioniProdotti As New FunzioniProdotti(Login)
            Dim objFunzRichieste As New FunzioniRichieste(Login)
            Dim objFunzDocumenta As New FunzioniPegasoWeb(Login)

            ' Unlike the transit path, master data is read through the write transaction. A header
            ' created earlier in the same transaction, as the direct path does, is then visible.
            Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, True, False)
            If (objProdotto.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

            Dim ordineOC As FunzioniOrdiniContoLavoro.TestataOrdineContoLavoro = Nothing
            If Not ChiaveOrdineContoLavoro = 0 Then ordineOC = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdineContoLavoro)
            ' When the key is 0 no header is read, and the check (or the access to a missing
            ' header) fails. In every case a missing header ends in -1, so the function needs an
            ' existing order.
            If Not ordineOC.Chiave > 0 Then Throw New Exception("Er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdineContoLavoro)

            Dim objFunzElementi As New FunzioniElementi(Login)
            ' Preleva oggetti collegati all'ordine partendo dal fornitore
            Dim objElementoFor As FunzioniElementi.AnagraficaElementi = objFunzElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, CodiceFornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' The supplier is read inside the transaction, without addresses.
            If objElementoFor.Codice = "" Then Throw New Exception("Er_PrelevaAnagraficaElementi_" & CodiceFornitore)

            Dim DescProd As String = objFunzioniProdotti.RecuperaDescrizioneProdotto(DBdata, DBdataTran, objProdotto, objElementoFor, FunzioniProdotti.TipoDesc.CicloPassivo)
            ' "er_description" is the helper's failure sentinel.
            If DescProd = "er_description" Then Throw New Exception("er_RecuperaDescrizioneProdotto_" & objProdotto.Codice & "_" & objElementoFor.Codice & "_Passivo_generica")

            Dim ContoRavCont As String = ""
            ' Accounting is derived from the header's warehouse and causal rather than from a
            ' per-row warehouse lookup.
            If Not objFunzDocumenta.CalcolaContiCont(DBdata, DBdataTran, FunzioniAnagrafiche.TipoCausale.Acquisto, TipoRigaCicloAttivo.OrdineContoLavoro, "", ContoRavCont, "", objProdotto.Codice, ordineOC.Magazzino, ordineOC.Causale, False, False, objElementoFor.Codice) Then Throw New Exception("er_CalcolaContiCont")

            Dim DataValidita As FunzioniListini.DataValiditaListino = FunzioniListini.CalcolaTipoDataValidita(Login, myParametri)
            ' The header's order date is available here, so it can take part in the validity date
            ' together with the requested delivery date.
            Dim myDataValiditaListino As Integer = FunzioniListini.CalcolaDataValiditaListino(Login, DataValidita, ordineOC.DataOrdine, DataConsegnaRichiesta)

            Dim PrezzoUnitario As Decimal = 0
            Dim Sconto1 As Decimal = 0
            Dim Sconto2 As Decimal = 0
            Dim Sconto3 As Decimal = 0
            Dim ScontoCateProd1 As Decimal = 0
            Dim ScontoCateProd2 As Decimal = 0
            Dim ScontoCateProd3 As Decimal = 0
            Dim ScontoInc1 As Decimal = 0
            Dim ScontoInc2 As Decimal = 0
            Dim ScontoInc3 As Decimal = 0
            ' Defaults for a row without a price: every amount and discount is 0 and the price
            ' state is DaConfermare. They are overwritten only when a scale is found.
            Dim Confermato As StatoConfermaPrezzo = StatoConfermaPrezzo.DaConfermare

            ' Always priced in the company currency, filtered by the header's processing phase and
            ' the warehouse argument.
            Dim objpr As FunzioniListini.Scaglione = objFunzListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, CodiceProdotto, myDataValiditaListino, Quantita, Login.ValutaAzienda, "FORNITORE", TipoOrdine.Fornitore, CodiceFornitore, ordineOC.FaseLavorazione, False, Magazzino, "", 0)
            If objpr.Chiave > 0 Then
                PrezzoUnitario = objpr.PrezzoUnitario
                Sconto1 = objpr.Sconto1
                Sconto2 = objpr.Sconto2
                Sconto3 = objpr.Sconto3
                ScontoCateProd1 = objpr.ScontoCateProd1
                ScontoCateProd2 = objpr.ScontoCateProd2
                ScontoCateProd3 = objpr.ScontoCateProd3
                ScontoInc1 = objpr.ScontoIncondizionato1
                ScontoInc2 = objpr.ScontoIncondizionato2
                ScontoInc3 = objpr.ScontoIncondizionato3
                ' A found scale marks the price Valido. The transit path writes Nothing and Bozza
                ' when no scale exists, while this path writes zeros and DaConfermare.
                Confermato = StatoConfermaPrezzo.Valido
            End If

            ' The row belongs to ChiaveOrdineContoLavoro, takes today as an eight-digit yyyyMMdd
            ' integer, and commits components on MagazzinoImpegnoComponenti. Phase and description
            ' come from the header and the supplier-specific product text.
            Dim myRigaOC As Integer = objFunzCommesseOrdiniContoLavoro.InserisciRigaOrdineContoLavoro(dbDataRead, DBdata, DBdataTran, ChiaveOrdineContoLavoro, MagazzinoImpegnoComponenti, DataConsegnaRichiesta, 0, _
                                                                                                           Integer.Parse(DateTime.Now.ToString("yyyyMMdd")), CodiceProdotto, objProdotto.UnitaMisura, _
                                                                                                           Quantita, PrezzoUnitario, Sconto1, Sconto2, Sconto3, _
                                                                                                           ScontoCateProd1, ScontoCateProd2, ScontoCateProd3, _
                                                                                                           ScontoInc1, ScontoInc2, ScontoInc3, _
                                                                                                           Confermato, "", 0, "", False, objProdotto.VoceDiCosto, LineaProduzione, 0, 0, "", _
                                                                                                           FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente, False, True, True, False, True, True, False, _
                                                                                                           ordineOC.FaseLavorazione, DescProd, TipoRigaCicloAttivo.OrdineContoLavoro, Magazzino, 0, 0, CodiceIVA, ContoRavCont, True)
            ' Zero or a negative key means the row was not created.
            If myRigaOC <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoro")

            ' Collega la riga alle richieste
            Dim ElencoR As String() = ElencoRichieste.Split(",")
            ' Same linking rule as the transit path: empty pieces are skipped and each request is
            ' linked with its full quantity. Here the link also carries the order key, since the
            ' row has a header.
            For Each linea As String In ElencoR
                If Not linea = "" Then
                    Dim myRich As FunzioniRichieste.Richiesta = objFunzRichieste.RecuperaRichiesta(DBdata, DBdataTran, CInt(linea), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If Not objFunzRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, CInt(linea), ChiaveOrdineContoLavoro, TipoOrdine.Fornitore, myRigaOC, myRich.Quantita, LineaProduzione, DataConsegnaRichiesta, 0, TipoDDT.Nessuno, 0, 0, TipoFattura.Nessuno, 0) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
                End If
            Next
            ' Returns the new row key for the caller to check.
            Return myRigaOC

        Catch ex As Exception
            ' Errore generico
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are only logged here. Rolling back is up to the transaction owner.
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una lavorazione lato conto lavoro per linea di produzione per approvvigionamento
    ''' </summary>
    ''' <param name="Fornitore">Fornitore</param>
    ''' <param name="CodiceProdotto">Codice prodotto</param>
    ''' <param name="UnitaMisura">Unità di misura</param>
    ''' <param name="Quantita">Quantità</param>
    ''' <param name="LineaProduzione">Linea di produzione</param>
    ''' <param name="DataConsegnaRichiesta">Data di consegna richiesta</param>
    ''' <param name="TipoOrdineRichiesta">Tipo ordine richiesta</param>
    ''' <param name="ChiaveOrdineRichiesta">Chiave ordine richiesta</param>
    ''' <param name="ChiaveRigaOrdineRichiesta">Chiave della richiesta</param>
    ''' <returns>True se l'inserimento è riuscito, False altrimenti</returns>
    Public Function InserisciApprovigionamentoAutomaticoContoLavoro(ByVal Fornitore As String, _
                                                                    ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal MagazzinoImpegnoComponenti As String, ByVal UnitaMisura As String, ByVal Quantita As Double, _
                                                                    ByVal LineaProduzione As String, ByVal DataConsegnaRichiesta As Integer, ByVal TipoOrdineRichiesta As TipoOrdine, ByVal ChiaveOrdineRichiesta As Integer, ByVal ChiaveRigaOrdineRichiesta As Integer) As Boolean
        ' Opens its own connections so a caller without a transaction can run the whole automatic
        ' supply as one unit.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBRead As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            ' The transaction lives on DBData only. DBRead is a second connection on the same
            ' company database, so it does not see rows this transaction has not yet committed.
            DBData.Open()
            ' Apre transazione
            DBDataTran = DBData.BeginTransaction()
            DBRead.ConnectionString = Login.DBAziendaString
            DBRead.Open()
            ' Any failure in the transactional overload becomes an exception, so it reaches the
            ' rollback below.
            If Not InserisciApprovigionamentoAutomaticoContoLavoro(DBRead, DBData, DBDataTran, Fornitore, CodiceProdotto, Magazzino, MagazzinoImpegnoComponenti, UnitaMisura, Quantita, LineaProduzione, DataConsegnaRichiesta, TipoOrdineRichiesta, ChiaveOrdineRichiesta, ChiaveRigaOrdineRichiesta) Then Throw New Exception("er_InserisciApprovigionamentoAutomaticoContoLavoro")
            ' Commit comes before closing. Closing first would discard the work.
            DBDataTran.Commit()
            DBData.Close()
            DBRead.Close()
            Return True
        Catch ex As Exception
            ' Tested for Nothing because opening DBData can fail before the transaction exists.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on both success and failure, closing only the connections still open, including
            ' after a rollback.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            If Not DBRead.State = ConnectionState.Closed Then DBRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una lavorazione lato conto lavoro per linea di produzione per approvvigionamento
    ''' </summary>
    ''' <param name="dbDataRead">Database di lettura da non transazionare</param>
    ''' <param name="DBdata">Database di lettura/scrittura da transazionare</param>
    ''' <param name="DBdataTran">Transazione per il database di scrittura</param>
    ''' <param name="Fornitore">Fornitore</param>
    ''' <param name="CodiceProdotto">Codice prodotto</param>
    ''' <param name="UnitaMisura">Unità di misura</param>
    ''' <param name="Quantita">Quantità</param>
    ''' <param name="LineaProduzione">Linea di produzione</param>
    ''' <param name="DataConsegnaRichiesta">Data di consegna richiesta</param>
    ''' <param name="TipoOrdineRichiesta">Tipo ordine richiesta</param>
    ''' <param name="ChiaveOrdineRichiesta">Chiave ordine richiesta</param>
    ''' <param name="ChiaveRigaOrdineRichiesta">Chiave della richiesta</param>
    ''' <returns>True se l'inserimento è riuscito, False altrimenti</returns>
    Public Function InserisciApprovigionamentoAutomaticoContoLavoro(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Fornitore As String, _
                                                                     ByVal CodiceProdotto As String, ByVal Magazzino As String, ByVal MagazzinoImpegnoComponenti As String, ByVal UnitaMisura As String, ByVal Quantita As Double, _
                                                                     ByVal LineaProduzione As String, ByVal DataConsegnaRichiesta As Integer, ByVal TipoOrdineRichiesta As TipoOrdine, ByVal ChiaveOrdineRichiesta As Integer, ByVal ChiaveRigaOrdineRichiesta As Integer) As Boolean

        ' Inserisce la richiesta, la testata e la riga dell'ordine conto lavoro
        Dim myParametriPW As Dictionary(Of String, String)
        Try
            ' Approval settings for the passive cycle, used only to decide the new header's
            ' approval state.
            myParametriPW = Utility.GetParameters("GestionePegasoweb", "CICLOPASSIVO", True)
            Dim objFunzCommesseOrdiniContoLavoro As New FunzioniOrdiniContoLavoro(Login)
            Dim objFunzElementi As New FunzioniElementi(Login)
            Dim objFunzRichieste As New FunzioniRichieste(Login)

            ' Inserisce la richiesta
            Dim ChiaveRichiesta As Integer = 0
            Dim AttDoc As StatoApprovazioneDoc = StatoApprovazioneDoc.NonRichiesto
            ' Same rule as the transit path: a non-blank USAAPPROVAZIONEDOC is parsed as Boolean,
            ' and non-Boolean text throws.
            If If(myParametriPW.ContainsKey("USAAPPROVAZIONEDOC") AndAlso Not (myParametriPW("USAAPPROVAZIONEDOC") & "").Trim = "", Boolean.Parse(myParametriPW("USAAPPROVAZIONEDOC")), False) Then
                AttDoc = StatoApprovazioneDoc.DaApprovare
            End If
            ' Crea la richiesta legandola alla linea e al fornitore...
            Select Case TipoOrdineRichiesta
                ' For a subcontract origin, the requesting row is read inside the transaction to
                ' obtain its supplier, which is recorded on the new request with the origin order
                ' and row keys.
                Case TipoOrdine.ContoLavoro
                    ' Recupera fornitore dalla riga
                    Dim objRigaOC As RigaOrdineContoLavoro = objFunzCommesseOrdiniContoLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdineRichiesta, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    ChiaveRichiesta = objFunzRichieste.InserisciRichiestaPerOrdineContoLavoro(DBdata, DBdataTran, CodiceProdotto, UnitaMisura, _
                                                                                              Quantita, ChiaveOrdineRichiesta, ChiaveRigaOrdineRichiesta, _
                                                                                              objRigaOC.Fornitore, "", LineaProduzione, DataConsegnaRichiesta)
                    If Not ChiaveRichiesta > 0 Then Throw New Exception("er_InserisciRichiestaPerOrdineProduzione")
                ' A production origin records only the production order key. For any other order
                ' type no request is created, and ChiaveRichiesta stays 0.
                Case TipoOrdine.Produzione
                    ChiaveRichiesta = objFunzRichieste.InserisciRichiestaPerOrdineProduzione(DBdata, DBdataTran, CodiceProdotto, UnitaMisura, _
                                                                                             Quantita, ChiaveOrdineRichiesta, "", LineaProduzione, DataConsegnaRichiesta)
                    If Not ChiaveRichiesta > 0 Then Throw New Exception("er_InserisciRichiestaPerOrdineProduzione")
            End Select

            Dim Causale As String = ""
            ' Here the causal comes only from the company parameter, with no nation-based default
            ' as in the transit path. A missing parameter stops the whole insert.
            If Login.ParametriAziendali.ContainsKey("CAUSALEORDINICONTOLAVORO") AndAlso (Login.ParametriAziendali("CAUSALEORDINICONTOLAVORO") & "").trim <> "" Then Causale = Login.ParametriAziendali("CAUSALEORDINICONTOLAVORO")
            If Causale = "" Then Throw New Exception("er_Login.ParametriAziendali(CAUSALEORDINICONTOLAVORO)")

            ' Today as an eight-digit yyyyMMdd integer, later used both as the header date and for
            ' the counter year.
            Dim DataOrdine As Integer = DateTime.Now.ToString("yyyyMMdd")

            Dim objFunzAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim objFunzDocumenta As New FunzioniPegasoWeb(Login)
            ' Read inside the transaction. The causal type drives the document numbering below.
            Dim myCausaleAcq As FunzioniAnagrafiche.CausaleAcquisto = objFunzAnagrafiche.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
            If (myCausaleAcq.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)
            End If

            Dim DatiNumDoc As ArrayList = Nothing
            ' A blank number means the "ORDTER" numbering could not produce one.
            Dim myNumOrdine As String = objFunzDocumenta.calcolaNumDoc(DBdata, DBdataTran, "ORDTER", FunzioniAnagrafiche.TipoCausale.Acquisto, CInt(myCausaleAcq.TipoCausale), myCausaleAcq.Codice, DataOrdine, "", 0, "", "", DatiNumDoc, True, False)
            If (myNumOrdine & "").Trim = "" Then
                Throw New Exception("er_RecuperaProssimoContatoreNumeroOrdineContoLavoro")
            End If

            ' Empty and zero values passed to the header for fields this automatic path leaves
            ' unset.
            Dim ContoRevContCab As String = ""
            Dim TempLegCespiteCab As Integer = 0
            Dim TempLegProgrammaPartenzaCab As Integer = 0
            Dim TempLegProgrammaArrivoCab As Integer = 0
            Dim ModalitaConsegna As String = ""
            ' calcolaNumDoc must fill DatiNumDoc with the numbering configuration. An empty or
            ' unfilled list ends in False.
            If Not DatiNumDoc.Count > 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_ORDTER")
            ' The counter year is the first four characters of the yyyyMMdd date, i.e. its year,
            ' so the number just used is stored in that year's counter within the same
            ' transaction.
            If Not SettaContatoreNumeroOrdineContoLavoro(DBdata, DBdataTran, myNumOrdine, DataOrdine.ToString.Substring(0, 4), DatiNumDoc) Then Throw New Exception("er_SettaContatoreNumeroOrdineContoLavoro")

            ' Inserisce la testata ordine contolavoro
            ' Preleva oggetti collegati all'ordine partendo dal fornitore
            Dim objElementoFor As FunzioniElementi.AnagraficaElementi = objFunzElementi.PrelevaAnagraficaElementi(dbDataRead, Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaDefault, False, True, False, False, False)
            If (objElementoFor.Codice & "").Trim = "" Then Throw New Exception("er_OggettoFornitore_" & Fornitore)

            ' prendo sempre il primo indirizzo
            Dim objIndirizzo As FunzioniElementi.AnagraficaIndirizzo = Nothing
            ' Only the first address in the list is used.
            If Not objElementoFor.Indirizzi Is Nothing AndAlso objElementoFor.Indirizzi.Count > 0 Then objIndirizzo = CType(objElementoFor.Indirizzi(0), FunzioniElementi.AnagraficaIndirizzo)

            ' Creates a Montaggio header for the supplier with today's number and date, the
            ' parameter causal, the supplier's currency and financial attributes, the given
            ' warehouse and the requested delivery date. A non-positive key is a failure.
            Dim myChiaveOC As Integer = CreaTestataOrdineContoLavoro(DBdata, DBdataTran, myNumOrdine, DataOrdine, _
                                                                     FunzioniOrdiniContoLavoro.TipoOrdineContoLavoroAAA.Montaggio, _
                                                                     Fornitore, Causale, objElementoFor.Valuta, objElementoFor.AttributiFinanziari.ModalitaSpedizione, _
                                                                     objElementoFor.AttributiFinanziari.ModalitaConsegna, objElementoFor.AttributiFinanziari.ModalitaPagamento, objElementoFor.AttributiFinanziari.Vettore, _
                                                                     ContoRevContCab, objIndirizzo.Codice, "", 0, "", False, "", "", Magazzino, DataConsegnaRichiesta, TempLegCespiteCab, TempLegProgrammaPartenzaCab, TempLegProgrammaArrivoCab, _
                                                                     ModalitaConsegna, 0, AttDoc, 0)
            If myChiaveOC <= 0 Then Throw New Exception("er_CreaTestataOrdineContoLavoro")

            ' Inserisce la riga lavorazione
            Dim Kern2 As New FunzioniListini(Login)
            ' Determines the supplier and product VAT subjection for a purchase causal. Its
            ' trimmed code, possibly blank, becomes the row's VAT code.
            Dim myAssoggettamentoIVA As FunzioniAnagrafiche.AssoggettamentoFiscale = Kern2.RecuperaAssoggettamentoIva(DBdata, DBdataTran, _
                                                                                                                                                   Fornitore, CodiceProdotto, "", _
                                                                                                                                                   0, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
            Dim CodiceAssoggIva As String = (myAssoggettamentoIVA.Codice & "").Trim
            ' The single new request key is passed as the request list, e.g. 57 becomes "57", so
            ' that request is linked to the row. The called function rereads the header through
            ' the transaction, which is why it can find the header just created.
            Dim myChiaveOCRiga As Integer = InserisciRigaOrdineContoLavoroPerApprovigionamento(dbDataRead, DBdata, DBdataTran, myChiaveOC, MagazzinoImpegnoComponenti, Fornitore, DataConsegnaRichiesta, CodiceProdotto, Quantita, ChiaveRichiesta, LineaProduzione, Magazzino, CodiceAssoggIva)
            If Not myChiaveOCRiga > 0 Then Throw New Exception("er_InserisciRigaOrdineProduzionePerApprovigionamento")

            ' Runs after the row is inserted so the header's VAT-exemption recalculation takes the
            ' new row into account.
            If Not RicalcolaEsenzioneIVA(DBdata, DBdataTran, myChiaveOC) Then Throw New Exception("er_RicalcolaEsenzioneIVA_" & myChiaveOC)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning False without a rollback lets the owning overload, or any other caller,
            ' roll back the request, counter, header and row together.
            Return False
        End Try
    End Function

#End Region

End Class
