' Applies a sales promotion to a sales-order row held in transit: it recalculates the row's price,
' discounts and commissions, then adds one free gift row for each gift product in the promotion
' detail. It also removes a promotion link from transit rows and inserts a promotion on an order.
' Each public entry point that takes only keys opens its own ODBC connection and transaction, then
' delegates to an overload that works inside the caller's connection and transaction. The inner
' methods report failure by throwing keyed error messages. They catch these themselves, log them
' and return False, so only the wrappers commit or roll back.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Math
Imports TelnoVan

Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Applica la promozione in transito
    ''' </summary>
    Public Function ApplicaPromozioneSuRigaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal TipoDataValiditaListino As FunzioniListini.DataValiditaListino) As Boolean
        ' Every lookup below must succeed. A missing row, campaign detail, campaign, customer or
        ' company parameter throws an error keyed with the failing step, and the method returns
        ' False.
        Try
            Dim FunzElementi As New PWKernel.FunzioniElementi(Login)
            Dim FunzCampagnePromozionali As New PWKernel.FunzioniCampagnePromozionali(Login)
            Dim FunzListini As New PWKernel.FunzioniListini(Login)
            Dim FunzProdotti As New PWKernel.FunzioniProdotti(Login)
            ' A Chiave of zero or less means the transit row was not found.
            Dim DatiRiga As RigaOrdineInTransito = RecuperaRigaOrdineVenditaInTransito(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If DatiRiga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVenditaInTransito" & ChiaveRiga)

            'recupero i dati del dettaglio campagna
            Dim DatiDettaglioCampagna As FunzioniCampagnePromozionali.DettaglioCampagna = FunzCampagnePromozionali.RecuperaDettaglioCampagna(DBdata, DBdataTran, ChiaveDettaglioPromozione)
            If DatiDettaglioCampagna.Chiave <= 0 Then Throw New Exception("er_recuperaDettaglioCampagna_" & ChiaveDettaglioPromozione)

            'recupero i dati della campagna promozionale
            Dim DatiCampagnaPromozionale As FunzioniCampagnePromozionali.CampagnaPromozionale = FunzCampagnePromozionali.RecuperaCampagnaPromozionale(DBdata, DBdataTran, DatiDettaglioCampagna.ChiaveCampagna, False)
            If DatiCampagnaPromozionale.Chiave <= 0 Then Throw New Exception("er_RecuperaCampagnaPromozionale_" & DatiDettaglioCampagna.ChiaveCampagna)

            ' The customer is read from the transit row's customer code. Its agents, price list
            ' and nation drive the gift rows further down.
            Dim DatiCliente As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, DatiRiga.CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            If (DatiCliente.Codice & "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")

            Dim UMNumerica As String = ""
            ' The UMNUMERICA company parameter is required even when the promotion has no gift
            ' products. It is the fallback unit of measure for gifts whose product has none.
            If (Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali("UMNUMERICA") & "").trim <> "") Then
                UMNumerica = CStr(Login.ParametriAziendali("UMNUMERICA"))
            Else
                Throw New Exception("er_UMNUMERICA")
            End If

            ' These header values are copied from the promoted row so that each gift row shares
            ' its sales reason, currency and requested delivery date.
            Dim CausaleVenditaTransito As String = DatiRiga.CausaleVendita
            Dim ValutaTransito As String = DatiRiga.Valuta
            Dim DataConsegnaRichiesta As Integer = DatiRiga.DataConsegnaRichiesta
            ' The validity date is derived from the requested delivery date according to
            ' TipoDataValiditaListino. It is used only for the gift price-scale lookup.
            Dim DataValiditaPromozione As Integer = FunzioniListini.CalcolaDataValiditaListino(Login, TipoDataValiditaListino, 0, CStr(DataConsegnaRichiesta))

            'recupero i dati x poi passarli
            Dim PrezzoVendita As Decimal = DatiRiga.PrezzoVendita
            ' The row's current values are copied into locals. The promotion calculation works on
            ' them, and they are then written back through ModificaRigaOrdineVenditaInTransito.
            ' ScontoNC and the three agent codes pass through unchanged.
            Dim Prezzo As Decimal = DatiRiga.Prezzo
            Dim Sconto1 As Decimal = DatiRiga.Sconto1
            Dim Sconto2 As Decimal = DatiRiga.Sconto2
            Dim Sconto3 As Decimal = DatiRiga.Sconto3
            Dim Sconto4 As Decimal = DatiRiga.Sconto4
            Dim Sconto5 As Decimal = DatiRiga.Sconto5
            Dim Sconto6 As Decimal = DatiRiga.Sconto6
            Dim Sconto7 As Decimal = DatiRiga.Sconto7
            Dim Sconto8 As Decimal = DatiRiga.Sconto8
            Dim Sconto9 As Decimal = DatiRiga.Sconto9
            Dim ScontoNC As Decimal = DatiRiga.ScontoNC
            Dim Capozona As String = DatiRiga.Capozona
            Dim ProvvigioneCapozona As Decimal = DatiRiga.ProvvigioneCapozona
            Dim Agente As String = DatiRiga.Agente
            Dim ProvvigioneAgente As Decimal = DatiRiga.ProvvigioneAgente
            Dim Negozio As String = DatiRiga.Negozio
            Dim ProvvigioneNegozio As Decimal = DatiRiga.ProvvigioneNegozio

            'ricalcolo i valori con la promozione applicata
            If Not FunzCampagnePromozionali.CalcolaValoriDettaglioPromozione(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio, DatiDettaglioCampagna) Then Throw New Exception("er_CalcolaValoriDettaglioPromozione_" & DatiDettaglioCampagna.Chiave)

            'nel transito il prezzo 
            PrezzoVendita = Prezzo

            'se utizzo l'um di vendita devo dividere gli importi per il fattore di conversione
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA"))) = True _
                AndAlso DatiRiga.TipoRiga = TipoRigaCicloAttivo.Prodotto Then
                ' When sales units are enabled for a product row, the product's conversion factor
                ' for the row's sales unit is loaded. The sales price is divided by that factor:
                ' with a price of 12 per base unit and a factor of 6, the sales price becomes 2. A
                ' blank UM means the factor was not found.
                Dim UMProdotto As FunzioniProdotti.UMProdotto = FunzProdotti.RecuperaUMProdottoDaProdUM(DatiRiga.Prodotto, DatiRiga.UMVendita, True, 0)
                If (UMProdotto.UM & "").trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & DatiRiga.Prodotto & "_" & DatiRiga.UMVendita)
                PrezzoVendita = PrezzoVendita / UMProdotto.Valore
            End If


            'aggiorno la riga di transito con i valori della promozione
            If Not ModificaRigaOrdineVenditaInTransito(DBdata, DBdataTran, DatiRiga.Chiave, DatiRiga.Prodotto, DatiRiga.DataConsegnaRichiesta, DatiRiga.DataConsegnaConfermata, DatiRiga.UnitaMisura, DatiRiga.Quantita,
                                                             Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, DatiRiga.CodiceIva, DatiRiga.Riferimenti, DatiRiga.DataRiferimenti, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, 0, "", "", DatiRiga.Omaggio, DatiRiga.DescrizioneProdotto,
                                                             DatiDettaglioCampagna.Chiave, DatiRiga.UMVendita, DatiRiga.QuantitaVendita, PrezzoVendita, DatiRiga.ChiaveListino, DatiRiga.PrezzoNettoListino) Then Throw New Exception("er_ModificaRigaOrdineVenditaInTransito_" & DatiRiga.Chiave)

            'recupero il listino del cliente
            Dim ListinoCliente As String = ""
            ' The customer's sales price list is used only when financial attributes exist (Codice
            ' > 0) and the list code is not blank. Otherwise the scale lookup receives an empty
            ' list code.
            If DatiCliente.AttributiFinanziari.Codice > 0 AndAlso (DatiCliente.AttributiFinanziari.ListinoVendita & "").Trim <> "" Then
                ListinoCliente = DatiCliente.AttributiFinanziari.ListinoVendita
            End If

            'Ciclo sui prodotti del gadget in omaggio e recupero gli scaglioni
            For Each GadgetInOmaggio As FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna In DatiDettaglioCampagna.ListaGadgetInOmaggio
                'recupero il prodotto
                Dim Prodotto As FunzioniProdotti.Prodotto = FunzProdotti.PrelevaProdotto(DBdata, DBdataTran, GadgetInOmaggio.CodiceProdotto, False, False)
                ' An empty product code means the gift product does not exist, which aborts the
                ' whole promotion.
                If Prodotto.Codice = "" Then Throw New Exception("ER_PrelevaProdotto_" & GadgetInOmaggio.CodiceProdotto)

                'recupero l'assoggettamento iva
                Dim AssoggettamentoIva As String = (FunzListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, DatiCliente.ClienteFatturazione, GadgetInOmaggio.CodiceProdotto, "", 0, True, FunzioniAnagrafiche.TipoCausale.Vendita).Codice & "").Trim
                ' The gift row uses the product's own unit, or UMNUMERICA when the product has
                ' none. The same value is passed both as unit and as sales unit.
                Dim UnitaMisura As String = Prodotto.UnitaMisura
                If UnitaMisura = "" Then UnitaMisura = UMNumerica

                'recupero lo scaglione di prezzo
                Dim Scaglione As New FunzioniListini.Scaglione

                ' The price scale is searched for a quantity of 1 in the company currency and the
                ' customer's price-list context. If the result has no positive Chiave, the gift is
                ' priced at 0.
                If GadgetInOmaggio.CodiceProdotto <> "" Then
                    Scaglione = FunzListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, Prodotto, DataValiditaPromozione, 1D, Login.ValutaAzienda, DatiCliente.Tipo, TipoOrdine.Attivo, _
                                                                      DatiCliente.Codice, DatiCliente.ClienteFatturazione, DatiCliente.CategoriaAppartenenza, DatiCliente.Consorzio, DatiCliente.Associazione,
                                                                      "", False, ListinoCliente, "", UnitaMisura, DatiRiga.ChiaveListino)
                End If


                'recupero il prezzo
                Prezzo = If(Scaglione.Chiave > 0, Scaglione.PrezzoUnitario, 0)
                ' These variables still hold the promoted row's values. They are reset so that
                ' each gift row starts with no discounts and with the agents from the customer
                ' record, and CalcolaProvvigioni then fills in the commissions from the scale.
                Sconto1 = 0
                Sconto2 = 0
                Sconto3 = 0
                Sconto4 = 0
                Sconto5 = 0
                Sconto6 = 0
                Sconto7 = 0
                Sconto8 = 0
                Sconto9 = 0
                ScontoNC = 0
                Capozona = DatiCliente.Capozona
                ProvvigioneCapozona = 0
                Agente = DatiCliente.Agente
                ProvvigioneAgente = 0
                Negozio = DatiCliente.Negozio
                ProvvigioneNegozio = 0

                'effettuo il calcolo delle provvigioni
                If Not FunzListini.CalcolaProvvigioni(DBdata, DBdataTran, Scaglione, DatiCliente, DatiCliente.AttributiFinanziari, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) Then Throw New Exception("er_CalcolaProvvigioni")

                'recupero la descrizione del prodotto
                Dim DescrizioneProdotto As String = FunzProdotti.RecuperaDescrizioneProdotto(DBdata, DBdataTran, Prodotto, DatiCliente, FunzioniProdotti.TipoDesc.CicloAttivo)
                ' The string "er_description" is the value RecuperaDescrizioneProdotto returns on
                ' failure, and it is treated as an error.
                If DescrizioneProdotto = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & Prodotto.Codice & "_" & DatiCliente.Codice & "_Attivo_generica")

                ' The gift quantity comes from the promotion detail and is used both as quantity
                ' and as sales quantity.
                Dim QuantitaPromozione As Decimal = GadgetInOmaggio.Quantita

                'recupero la descrizione della promozione
                Dim DescrizionePromozione As String = ""
                ' When the customer's nation code is 82, the note uses Italian text with the
                ' campaign description. Otherwise English text is used.
                If DatiCliente.Nazione = 82 Then
                    DescrizionePromozione = "Omaggio per la promozione: " & DatiCampagnaPromozionale.Descrizione
                Else
                    Dim DescrCampagnaInEn As String = ""
                    ' The first EN entry in the campaign's language descriptions is taken. If
                    ' there is none, the English note ends with an empty description.
                    For Each lng As FunzioniLingue.StrutturaLingua In DatiCampagnaPromozionale.DescrizioniInLingua
                        If lng.Lingua = "EN" Then
                            DescrCampagnaInEn = lng.Valore
                            Exit For
                        End If
                    Next
                    ' Each gift row is inserted as a gift (the True flags), linked to the same
                    ' promotion detail key and the promoted row's price-list key. It uses the
                    ' scale price as both price and net list price. A returned key of zero or less
                    ' aborts the loop.
                    DescrizionePromozione = "Gift for the promotion: " & DescrCampagnaInEn
                End If

                'inserisco la riga
                If InserisciRigaOrdineInTransito(DBdata, DBdataTran, Origine.PegasoWeb,
                                                     "", "", CausaleVenditaTransito, DatiCliente.Codice, DatiCliente.ClienteFatturazione, ValutaTransito,
                                                     DataConsegnaRichiesta, 0, Prodotto.TipoProdotto, TipoRigaCicloAttivo.Prodotto, GadgetInOmaggio.CodiceProdotto,
                                                     UnitaMisura, QuantitaPromozione, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9,
                                                     ScontoNC, "", 0, DescrizionePromozione, True, AssoggettamentoIva, Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente,
                                                     Negozio, ProvvigioneNegozio, DatiDettaglioCampagna.Chiave, "", 0, "", "", True, DescrizioneProdotto, UnitaMisura, QuantitaPromozione,
                                                     Prezzo, 0, DatiRiga.ChiaveListino, Prezzo) <= 0 Then Throw New Exception("er_InserisciRigaOrdineInTransito")

            Next

            ' True is returned only after the row update and every gift insert succeed. Earlier
            ' inserts are not undone here, because the caller owns the transaction.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina i riferimenti della riga d'ordine in transito alla promozione indicata
    ''' </summary>
    Public Function SlegaPromozioneInTransito(ByVal Elemento As String, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        ' This wrapper owns the connection and transaction. It commits only when the inner
        ' overload succeeds.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            If Not SlegaPromozioneInTransito(DBData, DBDataTran, Elemento, ChiaveDettaglioPromozione) Then
                Throw New Exception("er_SlegaPromozioneInTransito_CodEle_" & Elemento & "_KDP_" & ChiaveDettaglioPromozione)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if the failure came before BeginTransaction, so there is
            ' nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The connection is closed here whenever an exception left it open.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' This overload runs inside the caller's transaction. It sets PROMOZIONE to 0 on the
    ''' dt_ordven_tran rows that match both the promotion detail key and the element code.
    ''' </summary>
    Public Function SlegaPromozioneInTransito(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Elemento As String, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Try
            Dim filtri As New Specialized.StringCollection
            filtri.Add("PROMOZIONE=" & ChiaveDettaglioPromozione)
            ' Concatenating with "" turns Nothing into an empty string, and single quotes are
            ' doubled for the SQL literal: AB'C becomes 'AB''C'.
            filtri.Add("ELEMENTO='" & (Elemento & "").Replace("'", "''") & "'")

            'azzero la promozione sulla riga
            If Utility.SetFlag(DBData, DBDataTran, "dt_ordven_tran", 0, "PROMOZIONE", filtri) <= 0 Then
                ' A SetFlag result of zero or less counts as failure. Unlinking a promotion that
                ' no row references therefore returns False, and the wrapper rolls back.
                Throw New Exception("er_SlegaPromozioneInTransito_CodEle_" & Elemento & "_KDP_" & ChiaveDettaglioPromozione)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' This wrapper opens two connections on the company database. Only the first carries the
    ''' transaction, and both are passed to the overload that takes open connections.
    ''' </summary>
    Public Function InserisciPromozione(ByVal ChiaveOrdine As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal SalvaDistinta As Boolean, ByVal Quantita As Decimal, ByVal AbilitaApprovigionamento As Boolean, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal TipoDataValiditaListino As FunzioniListini.DataValiditaListino) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDataSecondario As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()

            DBDataSecondario.ConnectionString = Login.DBAziendaString
            DBDataSecondario.Open()

            If Not InserisciPromozione(DBData, DBDataTran, DBDataSecondario, ChiaveOrdine, ChiaveDettaglioPromozione, SalvaDistinta, Quantita, AbilitaApprovigionamento, DataConsegnaRichiesta, DataConsegnaConfermata, TipoDataValiditaListino) Then
                Throw New Exception("er_InserisciPromozione")
            End If

            ' The secondary connection is closed before the main transaction is committed. On
            ' failure, the Finally block closes whichever of the two connections is still open.
            DBDataSecondario.Close()
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
            If Not DBDataSecondario.State = ConnectionState.Closed Then DBDataSecondario.Close()
        End Try
    End Function
End Class
