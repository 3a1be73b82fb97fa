' Applies promotional campaign details to sales order rows and reverses them, and records supply
' progress on order rows. ApplicaPromozioneSuRiga reprices an existing row from a campaign detail
' and appends one gift row per gift the detail lists. Both the repriced row and the gift rows
' carry the detail key, which is how SlegaPromozione and EliminaRigheOrdineDaPromozione later find
' them. Most operations come in pairs: an outer overload opens its own connection, starts a
' transaction, calls the overload that takes the connection and transaction, and commits, or rolls
' back on failure. Inner overloads log any exception and return False instead of throwing, so the
' outer overload turns that False into an exception and a rollback.
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Collections.specialized
Imports System.Web
Imports System.Math

Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Works inside the caller's transaction and never commits. Reads of the campaign, the customer
    ''' and the consortium go through dbDataRead, while reads and writes of the order, prices and
    ''' products go through DBdata and DBdataTran. It rewrites the row with the campaign prices,
    ''' then inserts the gift rows. A False result can leave part of this work written, so the
    ''' caller must roll back.
    ''' </summary>
    Public Function ApplicaPromozioneSuRiga(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                            ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                            ByRef dbDataRead As System.Data.Odbc.OdbcConnection, _
                                            ByVal ChiaveRiga As Integer, _
                                            ByVal ChiaveDettaglioPromozione As Integer, _
                                            ByVal SalvaDistinta As Boolean, _
                                            ByVal AbilitaApprovigionamento As Boolean, _
                                            ByVal TipoDataValiditaListino As FunzioniListini.DataValiditaListino) As Boolean
        Try
            ' The helper objects share the current Login, so company parameters and the user match
            ' across every lookup below.
            Dim FunzioniPM_Elementi As New FunzioniElementi(Login)
            Dim FunzioniPM_CampagnePromozionali As New FunzioniCampagnePromozionali(Login)
            Dim FunzioniListini As New FunzioniListini(Login)
            Dim FunzioniProdotti As New FunzioniProdotti(Login)

            'Recupero la riga
            Dim Riga As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' Lookups report "not found" with a key of zero or less, so each one is turned into an
            ' exception whose text carries the missing key.
            If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)
            Dim Testata As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBdata, DBdataTran, Riga.ChiaveOrdine)
            If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & Riga.ChiaveOrdine)

            'Recupero il dettaglio della campagna
            Dim DettaglioPromozione As FunzioniCampagnePromozionali.DettaglioCampagna = FunzioniPM_CampagnePromozionali.RecuperaDettaglioCampagna(dbDataRead, ChiaveDettaglioPromozione)
            If DettaglioPromozione.Chiave <= 0 Then Throw New Exception("er_recuperaDettaglioCampagna_" & ChiaveDettaglioPromozione)
            Dim Campagna As FunzioniCampagnePromozionali.CampagnaPromozionale = FunzioniPM_CampagnePromozionali.RecuperaCampagnaPromozionale(dbDataRead, DettaglioPromozione.ChiaveCampagna, False)
            If Campagna.Chiave <= 0 Then Throw New Exception("er_RecuperaCampagnaPromozionale_" & DettaglioPromozione.ChiaveCampagna)

            'recupero i dati cliente
            Dim ObjCliente As FunzioniElementi.AnagraficaElementi = FunzioniPM_Elementi.PrelevaAnagraficaElementi(dbDataRead, Testata.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' A customer record whose code is Nothing or blank counts as not found.
            If ObjCliente.Codice Is Nothing OrElse ObjCliente.Codice.Trim = "" Then Throw New Exception("er_ObjCliente_" & Testata.IntestatarioOriginale)
            Dim ClienteFatt As FunzioniElementi.AnagraficaElementi = ObjCliente
            ' A separate billing customer is loaded only when it differs from the order holder.
            ' Its consortium, association and top consortium go onto the gift rows, while prices
            ' and commissions still come from the order holder.
            If ObjCliente.Codice <> ObjCliente.ClienteFatturazione Then
                ClienteFatt = FunzioniPM_Elementi.PrelevaAnagraficaElementi(dbDataRead, ObjCliente.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If ClienteFatt.Codice Is Nothing OrElse ClienteFatt.Codice.Trim = "" Then Throw New Exception("er_Clientefatt_" & ObjCliente.ClienteFatturazione)
            End If
            'recupero il consorzio di riferimento del cliente
            Dim MegaConsorzio As String = FunzioniPM_Elementi.RecuperaMegaConsorzio(dbDataRead, ClienteFatt)
            ' Only Nothing counts as failure here, so an empty consortium string is accepted and
            ' passed on to the gift rows.
            If MegaConsorzio Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio_" & ClienteFatt.Codice)
            'recupero l'UM numerica
            Dim UMNumerica As String = ""
            ' The fallback unit of measure is required even when the detail has no gifts. A
            ' missing or blank parameter aborts the whole operation.
            If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali.Item("UMNUMERICA") & "").trim <> "" Then
                UMNumerica = Login.ParametriAziendali.Item("UMNUMERICA")
            Else
                Throw New Exception("er_UMNUMERICA")
            End If

            Dim ListinoDefaultCliente As String = ""
            ' The customer's default price list is used only when the financial attributes were
            ' loaded (Codice above zero) and the list code is not blank. Otherwise the gift price
            ' lookup gets an empty list code.
            If ObjCliente.AttributiFinanziari.Codice > 0 AndAlso CStr(ObjCliente.AttributiFinanziari.ListinoVendita & "").Trim <> "" Then
                ListinoDefaultCliente = ObjCliente.AttributiFinanziari.ListinoVendita
            End If

            'Ripropongo gli sconti dal listino
            Dim PrzUniLst As Decimal = Riga.Prezzo
            'Importo in arrivo viene sovrascritto nella funzione
            Dim ImpUnivenLst As Decimal = Riga.PrezzoVendita

            ' These locals start from the row's current values. The values they hold after the
            ' promotion calculation are what ModificaRigaOrdineVendita writes back. Sconto10 and
            ' the three names are not passed to that calculation and go back unchanged.
            Dim Sconto1 As Decimal = Riga.Sconto1
            Dim Sconto2 As Decimal = Riga.Sconto2
            Dim Sconto3 As Decimal = Riga.Sconto3
            Dim Sconto4 As Decimal = Riga.Sconto4
            Dim Sconto5 As Decimal = Riga.Sconto5
            Dim Sconto6 As Decimal = Riga.Sconto6
            Dim Sconto7 As Decimal = Riga.Sconto7
            Dim Sconto8 As Decimal = Riga.Sconto8
            Dim Sconto9 As Decimal = Riga.Sconto9
            Dim Sconto10 As Decimal = Riga.ScontoNC
            Dim Capozona As String = Riga.Capozona
            Dim ProvvCapozona As Decimal = Riga.ProvvigioneCapozona
            Dim Agente As String = Riga.Agente
            Dim ProvvAgente As Decimal = Riga.ProvvigioneAgente
            Dim Negozio As String = Riga.Negozio
            Dim ProvvNegozio As Decimal = Riga.ProvvigioneNegozio

            'sistemo i prezzi con il dettaglio promozionale
            If Not FunzioniPM_CampagnePromozionali.CalcolaValoriDettaglioPromozione(PrzUniLst, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ProvvAgente, ProvvCapozona, ProvvNegozio, DettaglioPromozione) Then Throw New Exception("er_CalcolaValoriDettaglioPromozione_" & DettaglioPromozione.Chiave)

            ' The incoming sale price is dropped: the sale price restarts from the promotional
            ' unit price and is converted below only when needed.
            ImpUnivenLst = PrzUniLst
            'converto anche il prezzo di vendita se occorre
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali.Item("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali.Item("UTILIZZAUMVENDITA"))) AndAlso Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then
                ' Looks up the multiplier for the row's product in its sale unit. A blank UM in
                ' the result means the pair is unknown.
                Dim Moltiplicatori As FunzioniProdotti.UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(Riga.Prodotto, Riga.UMVendita, True, 0)
                If Moltiplicatori.UM Is Nothing OrElse Moltiplicatori.UM.Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & Riga.Prodotto & "_" & Riga.UMVendita)
                ' For example, a promotional unit price of 30 with a multiplier Valore of 10 gives
                ' a sale-unit price of 3.
                ImpUnivenLst = ImpUnivenLst / Moltiplicatori.Valore
            End If

            ' Rewrites the row, keeping its product, dates, quantity, VAT, warehouse and other
            ' fields. It passes the new prices, discounts and commissions, the detail's packaging
            ' and the detail key, and that key is what later ties the row to the promotion.
            If Not ModificaRigaOrdineVendita(DBdata, DBdataTran, Riga.Chiave, Riga.Prodotto, Riga.DataConsegnaRichiesta, Riga.DataConsegnaConfermata, Riga.UnitaMisura, Riga.Quantita, PrzUniLst, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, Sconto10, Riga.CodiceIva, Riga.Riferimenti, Riga.DataRiferimenti, _
                                             Capozona, ProvvCapozona, Agente, ProvvAgente, Negozio, ProvvNegozio, Riga.Magazzino, Riga.Sollecito, Riga.Omaggio, SalvaDistinta, DettaglioPromozione.Imballi, True, Riga.DataAcquisizione, Riga.DescrizioneProdotto, DettaglioPromozione.Chiave, Convert.ToBoolean(Riga.RicalcoloPrzNetto), Riga.DataConsegnaStampa, Riga.UMVendita, Riga.QuantitaVendita, ImpUnivenLst, Riga.Commessa, Riga.Valuta, Riga.PrezzoNettoListino, 0) Then Throw New Exception("er_ModificaRigaOrdineVendita_" & Riga.Chiave)
            'Inserisco le righe dei gadget
            Dim GiornoRif As Integer = FunzioniListini.CalcolaDataValiditaListino(Login, TipoDataValiditaListino, Testata.DataOrdine, Riga.DataConsegnaRichiesta)
            ' Each gift becomes a new article row on the same order. The row uses the original
            ' row's requested and confirmed delivery dates and the order header's causal,
            ' warehouse and currency, and is inserted at the end of the iteration. GiornoRif, the
            ' price-list validity day, is computed once before the loop and shared by all gifts.
            For Each AppoDett As FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna In DettaglioPromozione.ListaGadgetInOmaggio
                'prelevo l'articolo
                Dim ObjProdotto As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, AppoDett.CodiceProdotto, False, False)
                ' An empty product code means the gift's product does not exist, which aborts the
                ' whole application.
                If ObjProdotto.Codice = "" Then Throw New Exception("ER_PrelevaProdotto_" & AppoDett.CodiceProdotto)
                'verifico se c'è qualcosa in aggiunta a livello di sconti
                Dim AssoggettamentoIva As String = (FunzioniListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, Testata.ClienteFatturazione, AppoDett.CodiceProdotto, "", 0, True, FunzioniAnagrafiche.TipoCausale.Vendita).Codice & "").Trim

                'Se non trovo lo sconto ipotizzo ci sia già nelle condizioni commerciali e ripropongo questi prodotti senza sconti
                'Cerco il prezzo
                Dim Scaglione As New FunzioniListini.Scaglione
                ' Prices a quantity of 1 on GiornoRif from the order holder's price conditions and
                ' the order's price list. When no tier is found (Chiave of zero or less), the gift
                ' is inserted at price 0.
                If AppoDett.CodiceProdotto <> "" Then Scaglione = FunzioniListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, ObjProdotto, GiornoRif, 1, Login.ValutaAzienda, ObjCliente.Tipo, TelnoVan.TelnoVan.TipoOrdine.Vendita, ObjCliente.Codice,
            ObjCliente.ClienteFatturazione, ObjCliente.CategoriaAppartenenza, ObjCliente.Consorzio, ObjCliente.Associazione, "", False,
            ListinoDefaultCliente, Riga.Magazzino, ObjProdotto.UnitaMisura, Testata.ChiaveListino)
                PrzUniLst = If(Scaglione.Chiave > 0, Scaglione.PrezzoUnitario, 0)
                ' The discount and commission variables still hold the main row's promotional
                ' values. They must be reset for each gift, or those values would be copied onto
                ' every gift row.
                Sconto1 = 0
                Sconto2 = 0
                Sconto3 = 0
                Sconto4 = 0
                Sconto5 = 0
                Sconto6 = 0
                Sconto7 = 0
                Sconto8 = 0
                Sconto9 = 0
                Sconto10 = 0
                'gestione capozona, agente e negozio
                Capozona = ObjCliente.Capozona
                ProvvCapozona = 0
                Agente = ObjCliente.Agente
                ProvvAgente = 0
                Negozio = ObjCliente.Negozio
                ProvvNegozio = 0
                ' Commissions for the gift are recomputed from the tier found above and the
                ' customer, starting from the customer's own area manager, agent and shop with
                ' zero rates.
                If Not FunzioniListini.CalcolaProvvigioni(DBdata, DBdataTran, Scaglione, ObjCliente, ObjCliente.AttributiFinanziari, Capozona, ProvvCapozona, Agente, ProvvAgente, Negozio, ProvvNegozio) Then Throw New Exception("er_CalcolaProvvigioni")
                Dim DescProdotto As String = FunzioniProdotti.RecuperaDescrizioneProdotto(DBdata, DBdataTran, ObjProdotto, ObjCliente, FunzioniProdotti.TipoDesc.CicloAttivo)
                ' The description helper signals failure with the literal "er_description" rather
                ' than an exception.
                If DescProdotto = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & AppoDett.CodiceProdotto & "_" & Testata.IntestatarioOriginale & "_Attivo_Generica")
                ' The gift quantity is taken from the campaign detail as it stands. The same unit,
                ' quantity and price are passed again as the sale-unit values of the new row.
                Dim QtaOrdinata As Decimal = AppoDett.Quantita
                ' Uses the product's own unit when it is not blank, otherwise the company's
                ' numeric unit parameter.
                Dim UM As String = If((ObjProdotto.UnitaMisura & "").Trim <> "", (ObjProdotto.UnitaMisura & "").Trim, UMNumerica)
                Dim Note As String = ""
                ' Customers with nation code 82 get an Italian note with the campaign description.
                ' Every other customer gets an English note.
                If ObjCliente.Nazione = 82 Then
                    Note = "Omaggio per la promozione: " & Campagna.Descrizione
                Else
                    Dim DescrizioneIn As String = ""
                    ' Takes the first EN description. When the campaign has none, the note ends
                    ' with an empty description.
                    For Each appDesInLingua As FunzioniLingue.StrutturaLingua In Campagna.DescrizioniInLingua
                        If appDesInLingua.Lingua = "EN" Then
                            DescrizioneIn = appDesInLingua.Valore
                            Exit For
                        End If
                    Next
                    Note = "Gift for the promotion: " & DescrizioneIn
                End If
                'inserisco l'elemento in vendite
                If InserisciRigaOrdineVendita(DBdata, DBdataTran, Testata.Chiave, Testata.NumeroOrdine, Testata.DataOrdine, Testata.IntestatarioOriginale, Testata.ClienteFatturazione, Riga.DataConsegnaRichiesta,
                                              Riga.DataConsegnaConfermata, 0, 0, Testata.Causale, Testata.Magazzino, Testata.Valuta, ObjProdotto.TipoProdotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo, AppoDett.CodiceProdotto,
                                              UM, QtaOrdinata, PrzUniLst, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8,
                                              Sconto9, Sconto10, "", 0, Note, True, AssoggettamentoIva, "",
                                              Capozona, ProvvCapozona, Agente, ProvvAgente, Negozio, ProvvNegozio, DettaglioPromozione.Chiave, "", 0, "", True, SalvaDistinta, True, AbilitaApprovigionamento, "", False, DettaglioPromozione.Imballi, 0, 0, DescProdotto, ClienteFatt.Consorzio, ClienteFatt.Associazione, ObjCliente.AreaManager, 0, MegaConsorzio, UM, QtaOrdinata, PrzUniLst, True, 0, True, PrzUniLst, 0) <= 0 Then Throw New Exception("er_InserisciRigaOrdineVendita")
            Next

            ' Reached only after the row update and every gift insertion succeeded. With no gifts,
            ' only the original row is rewritten.
            Return True
        Catch ex As Exception
            ' Any failure, including the thrown "er_" messages, is logged for the current user and
            ' reported as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlinks a promotion from an order in its own transaction. The whole change is committed only
    ''' if the inner overload succeeds.
    ''' </summary>
    Public Function SlegaPromozione(ByVal ChiaveOrdine As Integer,
                                    ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The transaction is opened before the inner call, so a False result can be undone as
            ' a whole.
            DBDataTran = DBData.BeginTransaction
            If Not SlegaPromozione(DBData, DBDataTran, ChiaveOrdine, _
                                   ChiaveDettaglioPromozione) Then Throw New Exception("er_SlegaPromozione_KO_" & ChiaveOrdine & "_KDP_" & ChiaveDettaglioPromozione)
            'Confermo le modifiche
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' The transaction is still Nothing if opening the connection failed, so rollback is
            ' attempted only when one exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on every path, including failures before or during the commit.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inside the caller's transaction, asks Utility.SetFlag to act on the PROMOZIONE column of
    ''' dt_ordven_rows with the value 0, restricted by the detail key and order key.
    ''' </summary>
    Public Function SlegaPromozione(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                    ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                    ByVal ChiaveOrdine As Integer,
                                    ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Try
            'sblocco istruzioni
            Dim ArrSalvataggio As New System.Collections.Specialized.StringCollection()
            ' Each entry is a COLUMN=value pair that SetFlag receives as a filter on the rows.
            ArrSalvataggio.Add("PROMOZIONE=" & ChiaveDettaglioPromozione)
            ArrSalvataggio.Add("CHIAVEORDINE=" & ChiaveOrdine)
            ' A result of zero or less becomes an exception, so the caller gets False and rolls
            ' back.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordven_rows", 0, "PROMOZIONE", ArrSalvataggio) <= 0 Then Throw New Exception("er_SlegaPromozione_KO_" & ChiaveOrdine & "_KDP_" & ChiaveDettaglioPromozione)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the promotion's rows through two databases, company and archive. Each has its own
    ''' transaction, and both are committed only when the inner overload succeeds.
    ''' </summary>
    Public Function EliminaRigheOrdineDaPromozione(ByVal ChiaveOrdine As Integer, _
                                                   ByVal ChiaveDettaglioPromozione As Integer, _
                                                   ByVal AggiornaTestata As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            'apro le connessioni e le inizio
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            ' Both transactions are open before any deletion, so a failure on either side can roll
            ' back both.
            DBArchivioTran = DBArchivio.BeginTransaction
            'cancello le righe
            If Not EliminaRigheOrdineDaPromozione(DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveOrdine, ChiaveDettaglioPromozione, AggiornaTestata) Then Throw New Exception("er_EliminaRigheOrdineDaPromozione")
            'Confermo le modifiche
            DBDataTran.Commit()
            ' Clearing the reference after the company commit keeps the Catch from rolling back a
            ' transaction that is already committed if the archive commit then fails.
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            ' Each rollback runs only for a transaction that exists. If the failure came before
            ' the transactions were opened, there is nothing to undo.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            If Not DBArchivioTran Is Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Each connection is closed separately, whatever state the other one is in.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads every row of the order and deletes those whose promotion key matches the detail. This
    ''' covers both the row repriced by ApplicaPromozioneSuRiga and its gift rows, since all of them
    ''' carry that key.
    ''' </summary>
    Public Function EliminaRigheOrdineDaPromozione(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                   ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                   ByRef DBArchivio As System.Data.Odbc.OdbcConnection, _
                                                   ByRef DBArchivioTran As System.Data.Odbc.OdbcTransaction, _
                                                   ByVal ChiaveOrdine As Integer, _
                                                   ByVal ChiaveDettaglioPromozione As Integer, _
                                                   ByVal AggiornaTestata As Boolean) As Boolean
        Try
            Dim ListaRighe As ArrayList = RecuperaRigheOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "", "", "", 0, 0)
            ' An order with no matching rows deletes nothing and still succeeds. A failure on any
            ' row stops the loop and leaves earlier deletions to the caller's rollback.
            For Each AppDett As RigaOrdine In ListaRighe
                If AppDett.Promozione = ChiaveDettaglioPromozione Then
                    If Not EliminaRigaOrdineVendita(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AppDett, False, True) Then Throw New Exception("er_EliminaRigaOrdineVendita_" & AppDett.Chiave)
                End If
            Next
            ' The header refresh is optional, so a caller deleting several promotions in one
            ' transaction can refresh the header once at the end.
            If AggiornaTestata Then If Not AggiornaTestataOrdineVendita(DBdata, DBdataTran, ChiaveOrdine, True) Then Throw New Exception("er_AggiornaTestataOrdineVendita_k_" & ChiaveOrdine)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same pattern for in-transit order rows, using only the company database in one transaction.
    ''' </summary>
    Public Function EliminaRigheOrdineInTransitoDaPromozione(ByVal Cliente As String, _
                                                             ByVal CausaleVendita As String, _
                                                             ByVal ChiaveDettaglioPromozione As Integer, _
                                                             ByVal ChiaveListino As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'apro le connessioni e le inizio
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            'cancello le righe
            If Not EliminaRigheOrdineInTransitoDaPromozione(DBData, DBDataTran, Cliente, CausaleVendita, ChiaveDettaglioPromozione, ChiaveListino) Then Throw New Exception("er_EliminaRigheOrdineInTransitoDaPromozione")
            'Confermo le modifiche
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the in-transit rows for this customer, sale causal and price list that carry the
    ''' given promotion detail key. Rows under other keys are left untouched.
    ''' </summary>
    Public Function EliminaRigheOrdineInTransitoDaPromozione(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                             ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                             ByVal Cliente As String, _
                                                             ByVal CausaleVendita As String, _
                                                             ByVal ChiaveDettaglioPromozione As Integer, _
                                                             ByVal ChiaveListino As Integer) As Boolean
        Try
            ' The customer, causal and price-list key narrow the in-transit rows before the
            ' promotion key is checked.
            Dim ListaRighe As ArrayList = RecuperaRigheOrdineVenditeInTransito(DBdata, DBdataTran, Cliente, CausaleVendita, True, FunzioniCommenti.ModalitaRestituzioneNota.Html, ChiaveListino, "")
            For Each AppDett As RigaOrdineInTransito In ListaRighe
                If AppDett.Promozione = ChiaveDettaglioPromozione Then
                    ' The first failed deletion aborts the loop. Rows already deleted stay in the
                    ' caller's transaction until it rolls back.
                    If Not EliminaRigaOrdineVenditaInTransito(DBdata, DBdataTran, AppDett) Then Throw New Exception("er_EliminaRigaOrdineVenditaInTransito")
                End If
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates a row's supply progress in its own transaction. It optionally also refreshes the
    ''' order header, all committed together.
    ''' </summary>
    Public Function AggiornaAvanzamentoApprovigionamentoRigaOrdineVendita(ByVal ChiaveRiga As Integer, _
                                                                          ByVal QuantitaApprovigionamento As Decimal, _
                                                                          ByVal DataApprovigionamento As Integer, _
                                                                          ByVal ApprovigionamentoDaSettare As Avanzamento, _
                                                                          ByVal AggiornaAvanzamentoApprovigionamentoTestataOrdine As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not AggiornaAvanzamentoApprovigionamentoRigaOrdineVendita(DBData, DBDataTran, ChiaveRiga, QuantitaApprovigionamento, DataApprovigionamento, ApprovigionamentoDaSettare, AggiornaAvanzamentoApprovigionamentoTestataOrdine) Then Throw New Exception("er_AggiornaAvanzamentoApprovigionamentoRigaOrdineVendita")
            'Confermo le modifiche
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works inside the caller's transaction. It writes the supply state and date on the row,
    ''' reopens settled packaging when the row goes back to not started, and optionally refreshes
    ''' the header state.
    ''' </summary>
    Public Function AggiornaAvanzamentoApprovigionamentoRigaOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, _
                                                                          ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                                          ByVal ChiaveRiga As Integer, _
                                                                          ByVal QuantitaApprovigionamento As Decimal, _
                                                                          ByVal DataApprovigionamento As Integer, _
                                                                          ByVal ApprovigionamentoDaSettare As Avanzamento, _
                                                                          ByVal AggiornaAvanzamentoApprovigionamentoTestataOrdine As Boolean) As Boolean
        Try
            'Lettura della riga ordine di vendita
            Dim RigaCorrente As RigaOrdine = RecuperaRigaOrdineVendita(DBdata, DBdataTran, ChiaveRiga, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            'Tento di impostare una data consegna riferita a quella di fatturazione della riga ordine:
            ' quindi presumibilmente è da considerarsi come data di consegna teorica.
            Dim DataConfermataApprovigio As Integer = 0
            ' When DataApprovigionamento is zero or negative, the stored supply date stays 0.
            Dim AppoQuantConse As Decimal = 0
            ' The stored date is the later of the row's invoicing date and the given supply date.
            ' For example, invoicing 120 and supply 100 store 120, while supply 150 stores 150.
            If DataApprovigionamento > 0 Then
                DataConfermataApprovigio = RigaCorrente.DataFatturazione
                'Verifico che non abbia una data consegna inferiore a quella reale di fatturazione
                If DataApprovigionamento > DataConfermataApprovigio Then DataConfermataApprovigio = DataApprovigionamento
            End If
            ' User and program go in as ODBC positional parameters. The supply date and row key
            ' are integers written straight into the text.
            Dim Istruzione As String = "UPDATE dt_ordven_rows"
            Istruzione += " SET PWDATA=CURRENT_TIMESTAMP,"
            Istruzione += " PWUTENTE=?,"
            Istruzione += " PWPROGRAMMA=?,"
            ' Maps the requested state to its one-letter code. A value outside these four cases
            ' leaves AVANZAMENTOAPPROVIGIONAMENTO unchanged.
            Select Case ApprovigionamentoDaSettare
                Case Avanzamento.Completata
                    Istruzione += " AVANZAMENTOAPPROVIGIONAMENTO='C',"
                Case Avanzamento.NonIniziata
                    Istruzione += " AVANZAMENTOAPPROVIGIONAMENTO='N',"
                Case Avanzamento.Parziale
                    Istruzione += " AVANZAMENTOAPPROVIGIONAMENTO='P',"
                Case Avanzamento.Transito
                    Istruzione += " AVANZAMENTOAPPROVIGIONAMENTO='T',"
            End Select
            Istruzione += " DATAAPPROVIGIONAMENTO=" & DataConfermataApprovigio & ","
            Istruzione += " QUANTITAAPPROVIGIONATA=0"
            Istruzione += " WHERE CHIAVE=" & ChiaveRiga
            Dim Appocmd As New Odbc.OdbcCommand(Istruzione, DBdata, DBdataTran)
            Appocmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            Appocmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must change, so a missing key (0 rows) or a duplicated key fails the
            ' update.
            If Appocmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAvanzamentoApprovigionamentoRigaOrdineVendita")
            'Riporto lo stato imballi a non iniziata
            'Se l'avanzamento da settare è NonIniziata e l'imballo è nello stato Versato lo setto a nulla allora riporto lo stato da versato ad iniziata
            If ApprovigionamentoDaSettare = Avanzamento.NonIniziata Then
                ' Runs only when the row returns to not started. It loads the row's packaging
                ' components so settled ones can be reopened.
                Dim ListaImba As ArrayList = RecuperaImballiRigaOrdine(DBdata, DBdataTran, RigaCorrente.Chiave)
                For Each AppImba As ImballoRigaOrdine In ListaImba
                    ' Only components used for sale/production or for all uses, and unloaded by
                    ' versamento, are candidates, and only those already settled are reopened.
                    If (AppImba.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerVenditaProduz Or _
                    AppImba.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll) And _
                    AppImba.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                        If AppImba.Saldato Then
                            If Not RiapriComponenteImballoRigaOrdine(DBdata, DBdataTran, AppImba) Then Throw New Exception("er_RiapriComponenteImballoRigaOrdine")
                        End If
                    End If
                Next
            End If
            ' Refreshes the header state from its rows after this row's change, inside the same
            ' transaction.
            If AggiornaAvanzamentoApprovigionamentoTestataOrdine Then
                If Not AggiornaAvanzamentoApprovigionamentoTestataOrdineVendita(DBdata, DBdataTran, RigaCorrente.ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoApprovigionamentoTestataOrdineVendita")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the order header's supply progress in its own transaction. It commits only when
    ''' the inner overload reports success, and rolls back otherwise.
    ''' </summary>
    Public Function AggiornaAvanzamentoApprovigionamentoTestataOrdineVendita(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            'Apro la connessione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not AggiornaAvanzamentoApprovigionamentoTestataOrdineVendita(DBData, DBDataTran, ChiaveOrdine) Then Throw New Exception("er_AggiornaAvanzamentoApprovigionamentoTestataOrdineVendita")
            'Confermo le modifiche
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
