' Applies a promotion detail to a sales delivery-note row that is in transit, and binds or unbinds
' promotions on such rows. ApplicaPromozioneSuRigaInTransito first reads the row, the promotion
' detail, its campaign and the holder's master data. It then recomputes price, discounts and
' commissions, rewrites the row with the promotion key, and adds one gift row per gadget of the
' promotion. The overloads without connection parameters open their own connection and
' transaction, commit on success and roll back on failure. The overloads that take DBData and
' DBdataTran only work inside the caller's transaction. Each method turns any exception into a
' logged False.
Imports TelnoVan
Imports System.Math
Imports Ionic.Zip
Imports System.Data.Odbc

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' Application della promozione ad una riga di vendita in transito già salvata
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ApplicaPromozioneSuRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        ' Each failing step throws a coded message that the Catch logs and turns into False.
        ' Nothing is rolled back here, so the caller that owns DBdataTran must undo earlier
        ' writes, such as the row already modified when a later gadget insert fails.
        Try
            Dim funElementi As New PWKernel.FunzioniElementi(Login)
            Dim funPromo As New PWKernel.FunzioniCampagnePromozionali(Login)
            Dim funListini As New PWKernel.FunzioniListini(Login)
            Dim funProdotti As New PWKernel.FunzioniProdotti(Login)
            ' Recupero della riga del ddt
            Dim TestataDDT As PWKernel.FunzioniDDTVendita.RigaDDTInTransito = RecuperaRigaDDTVendita_InTransito(DBdata, DBdataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' A Chiave of zero or less means the row was not found; the same convention is used
            ' for the promotion detail and the campaign below.
            If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita_InTransito" & ChiaveRiga)
            ' Preleviamo la promozione
            Dim Promozione As FunzioniCampagnePromozionali.DettaglioCampagna = funPromo.RecuperaDettaglioCampagna(DBdata, DBdataTran, ChiaveDettaglioPromozione)
            If Promozione.Chiave <= 0 Then Throw New Exception("er_recuperaDettaglioCampagna_" & ChiaveDettaglioPromozione)

            Dim Campagna As FunzioniCampagnePromozionali.CampagnaPromozionale = funPromo.RecuperaCampagnaPromozionale(DBdata, DBdataTran, Promozione.ChiaveCampagna, False)
            If Campagna.Chiave <= 0 Then Throw New Exception("er_RecuperaCampagnaPromozionale_" & Promozione.ChiaveCampagna)

            ' Calcoliamo i valori previsti per la promozione sulla testata del DDg
            Dim AnagraficaIntestatario As FunzioniElementi.AnagraficaElementi = funElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, TestataDDT.CodiceIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' Appending "" turns a Nothing code into an empty string, so both a missing and a
            ' blank holder code abort here.
            If (AnagraficaIntestatario.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi")
            ' Decodifica UM CCNL
            Dim UMNumerica As String = ""
            ' The UMNUMERICA parameter is checked before any write. A missing or blank value
            ' aborts even when the promotion has no gadgets, although it is only used as a
            ' fallback unit for gift rows.
            If Login.ParametriAziendali.ContainsKey("UMNUMERICA") AndAlso (Login.ParametriAziendali.Item("UMNUMERICA") & "").trim <> "" Then
                UMNumerica = Login.ParametriAziendali.Item("UMNUMERICA")
            Else
                Throw New Exception("er_UMNUMERICA")
            End If

            ' Preleviamo la testata del DDG
            Dim CausaleVendita As String = TestataDDT.CausaleVendita
            Dim Valuta As String = TestataDDT.Valuta
            Dim DataConsegnaRichiesta As Integer = TestataDDT.DataConsegnaRichiesta
            Dim PrezzoVendita As Decimal = TestataDDT.PrezzoVendita
            Dim Sconto1 As Decimal = TestataDDT.Sconto1
            Dim Sconto2 As Decimal = TestataDDT.Sconto2
            Dim Sconto3 As Decimal = TestataDDT.Sconto3
            Dim Sconto4 As Decimal = TestataDDT.Sconto4
            Dim Sconto5 As Decimal = TestataDDT.Sconto5
            Dim Sconto6 As Decimal = TestataDDT.Sconto6
            Dim Sconto7 As Decimal = TestataDDT.Sconto7
            Dim Sconto8 As Decimal = TestataDDT.Sconto8
            Dim Sconto9 As Decimal = TestataDDT.Sconto9
            Dim ScontoNC As Decimal = TestataDDT.ScontoNC
            Dim Capozona As String = TestataDDT.Capozona
            Dim ProvvigioneCapozona As Decimal = TestataDDT.ProvvigioneCapozona
            Dim Agente As String = TestataDDT.Agente
            Dim ProvvigioneAgente As Decimal = TestataDDT.ProvvigioneAgente
            Dim Negozio As String = TestataDDT.Negozio
            Dim ProvvigioneNegozio As Decimal = TestataDDT.ProvvigioneNegozio
            If funPromo.CalcolaValoriDettaglioPromozione(PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ProvvigioneAgente, ProvvigioneCapozona, ProvvigioneNegozio, Promozione) = False Then Throw New Exception("er_CalcolaValoriDettaglioPromozione_" & Promozione.Chiave)
            '--- calcolo prezzo in UM di vendita
            Dim PrezzoVenditaMaster As Decimal = PrezzoVendita
            ' The conversion runs only when UTILIZZAUMVENDITA is set, parses as True and the row
            ' is of type A. Boolean.Parse throws on any text other than True or False, which
            ' aborts the whole method. Example: a price of 10 with a conversion Valore of 12
            ' becomes a master price of 120.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali.Item("UTILIZZAUMVENDITA") & "").trim <> "" AndAlso Boolean.Parse(Login.ParametriAziendali.Item("UTILIZZAUMVENDITA")) AndAlso TestataDDT.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.A Then
                Dim UMProdotto As FunzioniProdotti.UMProdotto = funProdotti.RecuperaUMProdottoDaProdUM(TestataDDT.Prodotto, TestataDDT.UMVendita, True, 0)
                If (UMProdotto.UM & "").Trim = "" Then Throw New Exception("er_RecuperaUMProdottoDaProdUM_" & TestataDDT.Prodotto & "_" & TestataDDT.UMVendita)
                ' --- se UM vendita è diversa da UM produzione il prezzo viene moltiplicato per il coefficiente di conversione
                PrezzoVenditaMaster *= UMProdotto.Valore
            End If
            ' The converted price goes in as the main price, and the unconverted PrezzoVendita is
            ' passed as the sales-unit price, next to UMVendita and QuantitaVendita.
            ' Promozione.Chiave links the row to the promotion.
            If ModificaRigaDDTVenditaInTransito(DBdata, DBdataTran, TestataDDT.Chiave, TestataDDT.Prodotto, TestataDDT.Magazzino, TestataDDT.UnitaMisura, TestataDDT.Quantita,
                                                PrezzoVenditaMaster, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5,
                                                Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, TestataDDT.CodiceIva, TestataDDT.DataConsegnaRichiesta, Capozona,
                                                ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, TestataDDT.Riferimenti,
                                                TestataDDT.DataRiferimenti, TestataDDT.Omaggio, TestataDDT.DescrizioneProdotto, Promozione.Chiave, TestataDDT.UMVendita, TestataDDT.QuantitaVendita, PrezzoVendita, TestataDDT.Commessa) = False Then Throw New Exception("er_ModificaRigaDDTVenditaInTransito_" & TestataDDT.Chiave)

            ' Calcoliamo le righe dei gadget in omaggio
            Dim ScaglioneBase As String = ""
            ' The holder's sales price list is used as the base scale only when financial
            ' attributes exist (Codice > 0); otherwise the price lookup gets an empty base.
            If AnagraficaIntestatario.AttributiFinanziari.Codice > 0 Then ScaglioneBase = (AnagraficaIntestatario.AttributiFinanziari.ListinoVendita & "").Trim
            Dim RigaGadget As FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna
            ' Each gadget becomes a separate new row. An empty list leaves only the modification
            ' of the original row.
            For Each RigaGadget In Promozione.ListaGadgetInOmaggio
                Dim prodotto As FunzioniProdotti.Prodotto = funProdotti.PrelevaProdotto(DBdata, DBdataTran, RigaGadget.CodiceProdotto, False, False)
                If prodotto.Codice = "" Then Throw New Exception("ER_PrelevaProdotto_" & RigaGadget.CodiceProdotto)
                ' Recupero assoggettamento iva dell'omaggio
                Dim CodiceAliquotaIvaOmaggio As String = "" : Dim RecuperaIva As FunzioniAnagrafiche.AssoggettamentoFiscale = funListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, AnagraficaIntestatario.Codice, RigaGadget.CodiceProdotto, "", 0, True, FunzioniAnagrafiche.TipoCausale.Vendita)
                ' CodiceAliquotaIvaOmaggio is still empty at this point, so it always takes the
                ' code returned by RecuperaAssoggettamentoIva for this holder and product.
                If CodiceAliquotaIvaOmaggio = "" Then CodiceAliquotaIvaOmaggio = RecuperaIva.Codice

                ' --- recupero prezzo dell'omaggio se il cliente l'ha acquistato
                Dim PrezzoUnitarioOmaggio As FunzioniListini.Scaglione = Nothing
                ' The gadget price is looked up for a quantity of one, in company currency, with
                ' today's date as a yyyyMMdd integer, using the holder's classification, the base
                ' scale and the row's warehouse.
                If RigaGadget.CodiceProdotto <> "" Then PrezzoUnitarioOmaggio = funListini.RecuperaScaglioneValiditaAl(DBdata, DBdataTran, prodotto, Integer.Parse(Date.Now.ToString("yyyyMMdd")), Decimal.One, Login.ValutaAzienda, AnagraficaIntestatario.Tipo, TelnoVan.TelnoVan.TipoOrdine.DDTVendita, AnagraficaIntestatario.Codice, AnagraficaIntestatario.ClienteFatturazione, AnagraficaIntestatario.CategoriaAppartenenza, AnagraficaIntestatario.Consorzio, AnagraficaIntestatario.Associazione, "", False, ScaglioneBase, TestataDDT.Magazzino, "", 0)
                ' PrezzoVenditaMaster is reused and reset for each gadget. When no scale is found
                ' (Chiave <= 0), the gift row keeps a price of zero.
                PrezzoVenditaMaster = 0
                If PrezzoUnitarioOmaggio.Chiave > 0 Then PrezzoVenditaMaster = PrezzoUnitarioOmaggio.PrezzoUnitario ' --- caricamento del prezzo da scaglione riletto (se il gadget era già condiviso o se non lo aveva mai comprato NON DEVE APPARIRE)
                ' --- lo sconto rimane quello della testata della campagna
                Sconto1 = 0 : Sconto2 = 0 : Sconto3 = 0 : Sconto4 = 0 : Sconto5 = 0 : Sconto6 = 0 : Sconto7 = 0 : Sconto8 = 0 : Sconto9 = 0 : ScontoNC = 0
                'upd. cod. sviluppo 20150623
                ' setto la capozona del cliente che è inserita in anagrafica
                CapoZona = AnagraficaIntestatario.Capozona
                ' quindi calcolo la provvigione ad essa associata
                ProvvigioneCapozona = 0
                Agente = AnagraficaIntestatario.Agente
                ProvvigioneAgente = 0
                Negozio = AnagraficaIntestatario.Negozio
                ProvvigioneNegozio = 0
                ' Commissions are derived from the scale found for the gadget and the holder's
                ' financial attributes, then written into the gift row.
                If funListini.CalcolaProvvigioni(DBdata, DBdataTran, PrezzoUnitarioOmaggio, AnagraficaIntestatario, AnagraficaIntestatario.AttributiFinanziari, CapoZona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) = False Then Throw New Exception("er_CalcolaProvvigioni")
                ' --- recupero descrizione del prodotto
                Dim DescrizioneOmaggio As String = funProdotti.RecuperaDescrizioneProdotto(DBdata, DBdataTran, prodotto, AnagraficaIntestatario, FunzioniProdotti.TipoDesc.CicloAttivo)
                ' "er_description" is the failure marker returned by the description lookup, not a
                ' real description.
                If DescrizioneOmaggio = "er_description" Then Throw New Exception("er_recuperaDescrizioneProdotto_" & prodotto.Codice & "_" & AnagraficaIntestatario.Codice & "_Attivo_generica")
                ' --- quantità
                Dim Quantita As Decimal = Decimal.Zero
                Quantita = RigaGadget.Quantita
                ' gestione UM 
                Dim UnitaMisura As String = prodotto.UnitaMisura
                ' Products without a unit of measure fall back to the company's UMNUMERICA unit.
                If UnitaMisura = "" Then UnitaMisura = UMNumerica

                Dim descrizione As String = ""
                ' Holders with Nazione 82 get an Italian note. All others get an English note
                ' built from the campaign's EN description, which stays empty if the campaign has
                ' no EN entry.
                If AnagraficaIntestatario.Nazione = 82 Then
                    descrizione = "Omaggio per la promozione: " & Campagna.Descrizione
                Else
                    Dim descr As String = ""
                    For Each i As FunzioniLingue.StrutturaLingua In Campagna.DescrizioniInLingua
                        If i.Lingua = "EN" Then
                            descr = i.Valore
                            Exit For
                        End If
                    Next
                    descrizione = "Gift for the promotion: " & descr
                End If

                ' The new row is a type A row with zero keys, flagged as a gift (True) and bound
                ' to the promotion key with its Imballi. The unit, quantity and price are passed
                ' twice, as base and as sales-unit values, so both coincide on gift rows. A result
                ' of zero or less counts as failure.
                If InserisciRigaDDTVenditaInTransito(DBdata, DBdataTran, 0, 0, 0, 0, TelnoVan.TelnoVan.TipoRigaCicloAttivo.A, CausaleVendita, TestataDDT.Magazzino, TestataDDT.CodiceIntestatario, TestataDDT.ClienteFatturazione, TestataDDT.IndirizzoAlternativo, Valuta, DataConsegnaRichiesta, RigaGadget.CodiceProdotto, UnitaMisura, Quantita, PrezzoVenditaMaster, Sconto1,
                                              Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, "", 0, CodiceAliquotaIvaOmaggio,
                                              Capozona, ProvvigioneCapozona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio, descrizione, True, Promozione.Chiave, "", 0, True, Promozione.Imballi, DescrizioneOmaggio, "", UnitaMisura, Quantita, PrezzoVenditaMaster) <= 0 Then Throw New Exception("er_InserisciRigaDDTVenditaInTransito")
            Next
            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Standalone version: owns the connection and transaction, so the unbinding is committed on
    ''' its own.
    ''' </summary>
    Public Function SlegaPromozioneInTransito(ByVal Elemento As String, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            ' Connessioni al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Inizio transazione
            DBdataTran = DBData.BeginTransaction()
            ' Chiamata alla funzione principale
            If SlegaPromozioneInTransito(DBData, DBdataTran, Elemento, ChiaveDettaglioPromozione) = False Then Throw New Exception("er_SlegaPromozioneInTransito_CodEle_" & Elemento & "_KDP_" & ChiaveDettaglioPromozione)
            ' Fine con successo della transazione
            DBdataTran.Commit() : DBData.Close()
            Return True
        Catch ex As Exception
            ' Rollback della transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path, so the connection never stays open after a rollback.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs inside the caller's transaction and does not commit or roll back; a False result leaves
    ''' that decision to the caller.
    ''' </summary>
    Public Function SlegaPromozioneInTransito(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Elemento As String, ByVal ChiaveDettaglioPromozione As Integer) As Boolean
        Try
            ' --- bind della promozione nel database
            Dim Campi As New Collections.Specialized.StringCollection
            ' Each entry is an SQL fragment pairing a column with its value, for the promotion key
            ' and the element code.
            Campi.Add("PROMOZIONE=" & ChiaveDettaglioPromozione)
            ' Single quotes in Elemento are doubled so the value stays inside its SQL literal,
            ' e.g. A'B becomes 'A''B'. A Nothing element becomes an empty literal.
            Campi.Add("ELEMENTO='" & (Elemento & "").Replace("'", "''") & "'")
            ' Any result of zero or less from Utility.SetFlag on dt_ddtven_tran is treated as
            ' failure and raised with the element and promotion key in the message.
            If Utility.SetFlag(DBData, DBDataTran, "dt_ddtven_tran", 0, "PROMOZIONE", Campi) <= 0 Then Throw New Exception("er_SlegaPromozioneInTransito_CodEle_" & Elemento & "_KDP_" & ChiaveDettaglioPromozione)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserimento di una promozione su riga testata ddt vendita di tipo ciclo attivo in transito
    ''' </summary>
    ''' <param name="ChiaveDDT">La chiave della testata del ddt</param>
    ''' <param name="ChiaveDettaglioPromozione">La chiave del dettaglio della promozione</param>
    ''' <param name="SalvaDistinta">In caso di omaggio non a prezzo zero, Specifica se la riga deve scalare la giacenza o no</param>
    ''' <param name="Quantita">La quantità da inserire, usata in caso di omaggio non a prezzo zero</param>
    ''' <param name="AbilitaApprovigionamento">Abilita gli approvigionamenti automatici durante l'evasione</param>
    ''' <remarks></remarks>
    Public Function InserisciPromozione(ByVal ChiaveDDT As Integer, ByVal ChiaveDettaglioPromozione As Integer, ByVal SalvaDistinta As Boolean, ByVal Quantita As Decimal, ByVal AbilitaApprovigionamento As Boolean, ByVal RicalcolaAutoPesiColli As Boolean, ByVal DataConsegnaRichiesta As Integer, ByVal aggFlagStampato As Boolean, ByVal PrelieviAutomaticiLotti As Boolean) As Boolean
        ' Standalone version: opens a transactional connection for writes and a second plain
        ' connection, both to the same company database.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        ' --- inserire 22/02/2017
        Dim DBDataRecupero As New Odbc.OdbcConnection
        Try
            ' Connessioni al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Inizio transazione
            DBdataTran = DBData.BeginTransaction()
            ' --- inserire 22/02/2017
            ' --- creazione secondo canale di comunicazione col DB che non effettua il BeginTransaction in quanto serve solo a leggere non a legare variazioni (che essendo su transazioni separate darebbero problemi di lockaggio)
            DBDataRecupero.ConnectionString = Login.DBAziendaString
            ' The read connection is opened after BeginTransaction on DBData and has no
            ' transaction of its own, so reads made through it do not see the uncommitted writes
            ' of DBdataTran.
            DBDataRecupero.Open()
            ' Chiamata alla funzione principale
            If InserisciPromozione(DBData, DBdataTran, DBDataRecupero, ChiaveDDT, ChiaveDettaglioPromozione, SalvaDistinta, Quantita, AbilitaApprovigionamento, RicalcolaAutoPesiColli, DataConsegnaRichiesta, aggFlagStampato, PrelieviAutomaticiLotti) = False Then Throw New Exception("er_InserisciPromozione")
            ' Fine con successo della transazione
            DBdataTran.Commit() : DBData.Close()
            ' --- inserire 22/02/2017
            DBDataRecupero.Close()
            Return True
        Catch ex As Exception
            ' Rollback della transazione
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Both connections are closed here if an exception left either of them open.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            ' --- inserire 22/02/2017
            If DBDataRecupero.State <> ConnectionState.Closed Then DBDataRecupero.Close()
        End Try
    End Function

End Class
