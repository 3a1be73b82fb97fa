Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita


#Region "Variabili Private"

#End Region
  
#Region "Enumerazioni"

#End Region

#Region "Function"

#Region "Function registrazione fattura vendita"

   
    
    ''' <summary>
    '''    Calcola il prezzo netto di una riga (consente le operazioni relative alla promozione/omaggio)
    ''' </summary>
    ''' <returns>ritorna il prezzo netto della riga se tutte le operazioni sono andate a buon fine, altrimenti -1</returns>
    ''' <remarks>Se la riga corrisponde ad un omaggio o a una promozione deve azzerare lo sconto (omaggio) o il prezzo con il quale è stato valorizzato il prodotto NOTA quando riceve RigaElenco e TipoTrasferimento=TipoPrezzoInPromo: ha lo sconto=100 ed il prezzo del prodotto, quindi deve azzerare il prezzo</remarks>
    Public Function CalcolaPrezzoNettoRigaFatVen(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaFattura As Integer) As Decimal
        Try
            Dim RigaFat As RigaFattura
            ' A key <= 0 on the returned row means it was not found. Any failure is logged and,
            ' since the return value is never assigned, the result is 0.
            RigaFat = RecuperaRigaFatturaVendita(DBdata, DBdataTran, ChiaveRigaFattura, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaFat.Chiave <= 0 Then Throw New Exception("er_objRigaFatt")
            CalcolaPrezzoNettoRigaFatVen = CalcolaPrezzoNettoRigaFatVen(RigaFat)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Only the row's price and its nine discounts take part in the calculation. Failures are
    ''' logged and give 0.
    ''' </summary>
    Public Function CalcolaPrezzoNettoRigaFatVen(ByVal RigaFattura As RigaFattura) As Decimal
        Try
            'passo tutti i parametri necessari per il calcolo dello sconto
            Return CalcolaPrezzoNettoRigaFatVen(RigaFattura.Prezzo, RigaFattura.Sconto1, RigaFattura.Sconto2, RigaFattura.Sconto3, RigaFattura.Sconto4, RigaFattura.Sconto5, RigaFattura.Sconto6, RigaFattura.Sconto7, RigaFattura.Sconto8, RigaFattura.Sconto9)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Discounts cascade: each one is taken off the price already reduced by the earlier ones, not
    ''' off the list price. For example, 100 with Sconto1=10 and Sconto2=20 gives 100-10=90, then
    ''' 90-18=72, not 70. A zero price skips every step and returns 0. A zero discount is skipped. A
    ''' discount of 100 brings the price to 0, and every later discount leaves it at 0. On any
    ''' exception the error is logged and 0 is returned.
    ''' </summary>
    Public Function CalcolaPrezzoNettoRigaFatVen(ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal) As Decimal
        Try
            Dim PrezzoCalcolato As Decimal = 0

            PrezzoCalcolato = Prezzo
            If PrezzoCalcolato <> 0 Then
                If Sconto1 <> 0 Then
                    PrezzoCalcolato -= CDec(PrezzoCalcolato * Sconto1) / 100
                End If
                If Sconto2 <> 0 Then
                    PrezzoCalcolato -= CDec(PrezzoCalcolato * Sconto2) / 100
                End If

                If Sconto3 <> 0 Then
                    PrezzoCalcolato -= CDec(PrezzoCalcolato * Sconto3) / 100
                End If
                If Sconto4 <> 0 Then
                    PrezzoCalcolato -= CDec(PrezzoCalcolato * Sconto4) / 100
                End If
                If Sconto5 <> 0 Then
                    PrezzoCalcolato -= CDec(PrezzoCalcolato * Sconto5) / 100
                End If
                If Sconto6 <> 0 Then
                    PrezzoCalcolato -= CDec(PrezzoCalcolato * Sconto6) / 100
                End If

                If Sconto7 <> 0 Then
                    PrezzoCalcolato -= CDec(PrezzoCalcolato * Sconto7) / 100
                End If
                If Sconto8 <> 0 Then
                    PrezzoCalcolato -= CDec(PrezzoCalcolato * Sconto8) / 100
                End If
                If Sconto9 <> 0 Then
                    PrezzoCalcolato -= CDec(PrezzoCalcolato * Sconto9) / 100
                End If
            End If

            Return PrezzoCalcolato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

#Region "Function eliminazione fattura vendita"
    '''' <summary>
    ''''  Elimina una riga fattura vendita
    '''' </summary>
    '''' <param name="Chiave">Chiave della riga Fattura</param>
    '''' <param name="AggiornaTestataFattura">Aggiorna o meno la testata della fattura?</param>
    '''' <param name="AggiornaAvanzamentoTestataOrdine">Aggiorna o meno lo stato avanzamento della testata ordine?</param>
    '''' <param name="AggiornaAvanzamentoTestataDDT">Aggiorna o meno lo stato avanzamento della testata DDT?</param>
    '''' <param name="aggFlagStampato">flag di aggiornamento della fattura</param>
    '''' <returns>restituisce un valore booleano indicante l'avvenuta eliminazione della riga fattura</returns>
    Public Function EliminaRigaFatturaVendita(ByVal Chiave As Integer, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal AggiornaAvanzamentoTestataDDT As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        ' DBData carries the transaction and all writes. dbConnection is opened separately without
        ' a transaction and is passed as the read connection, so its reads are not part of the
        ' work rolled back.
        Dim DBTransaction As OdbcTransaction = Nothing
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim dbConnection As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTransaction = DBData.BeginTransaction()

            dbConnection.ConnectionString = Login.DBAziendaString
            dbConnection.Open()
            ' The inner function logs and returns False instead of throwing, so this Throw is what
            ' sends a failure to the rollback.
            If Not EliminaRigaFatturaVendita(dbConnection, DBData, DBTransaction, Chiave, AggiornaTestataFattura, AggiornaAvanzamentoTestataOrdine, AggiornaAvanzamentoTestataDDT, aggFlagStampato) Then Throw New Exception("er_EliminaRigaFatturaVendita")
            DBTransaction.Commit()
            DBData.Close()
            dbConnection.Close()

            Return True
        Catch ex As Exception
            ' DBTransaction is still Nothing if opening the connection or starting the transaction
            ' failed, and then there is nothing to roll back.
            If Not DBTransaction Is Nothing Then DBTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every path, so both connections end closed after a commit, a rollback or an
            ' early failure.
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
            If dbConnection.State <> Data.ConnectionState.Closed Then dbConnection.Close()
        End Try
    End Function
    '''' <summary>
    ''''  Elimina una riga fattura vendita
    '''' </summary>
    '''' <param name="Chiave">Chiave della riga Fattura</param>
    '''' <param name="AggiornaTestataFattura">Aggiorna o meno la testata della fattura?</param>
    '''' <param name="AggiornaAvanzamentoTestataOrdine">Aggiorna o meno lo stato avanzamento della testata ordine?</param>
    '''' <param name="AggiornaAvanzamentoTestataDDT">Aggiorna o meno lo stato avanzamento della testata DDT?</param>
    '''' <returns>restituisce un valore booleano indicante l'avvenuta eliminazione della riga fattura</returns>
    Public Function EliminaRigaFatturaVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal AggiornaAvanzamentoTestataDDT As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        Try
            Dim RigaFat As RigaFattura

            ' The line is re-read inside the transaction with its notes as HTML. A key <= 0 means
            ' the line was not found.
            RigaFat = RecuperaRigaFatturaVendita(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaFat.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")
            'Elimino
            If Not EliminaRigaFatturaVendita(dbDataRead, DBdata, DBdataTran, RigaFat, AggiornaTestataFattura, AggiornaAvanzamentoTestataOrdine, AggiornaAvanzamentoTestataDDT, aggFlagStampato) Then Throw New Exception("er_EliminaRigaFatturaVendita_" & RigaFat.Chiave)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    '''' <summary>
    ''''  Elimina una riga fattura vendita
    '''' </summary>
    '''' <param name="objRigaOrig">Oggetto da rimuovere</param>
    '''' <param name="AggiornaTestataFattura">Aggiorna o meno la testata della fattura?</param>
    '''' <param name="AggiornaAvanzamentoTestataOrdine">Aggiorna o meno lo stato avanzamento della testata ordine?</param>
    '''' <param name="AggiornaAvanzamentoTestataDDT">Aggiorna o meno lo stato avanzamento della testata DDT?</param>
    '''' <param name="aggFlagStampato">flag x aggiornamento della fattura</param>
    '''' <returns>restituisce un valore booleano indicante l'avvenuta eliminazione della riga fattura</returns>
    Public Function EliminaRigaFatturaVendita(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal objRigaOrig As RigaFattura, ByVal AggiornaTestataFattura As Boolean, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal AggiornaAvanzamentoTestataDDT As Boolean, ByVal aggFlagStampato As Boolean) As Boolean
        Try
            ' Stock is handled here only for lines not taken from a delivery-note row. A line with
            ' ChiaveRigaDDT > 0 leaves stock untouched and only gets the DDT row progress update
            ' further down.
            If objRigaOrig.ChiaveRigaDDT <= 0 Then
                'Gestione Movimento Magazzino
                If objRigaOrig.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaFatturaVendita Then
                    Dim TipoDocumento As TipoFattura = TipoFattura.Nessuno
                    Dim objAnagraFunzioni As New FunzioniAnagrafiche(Login)
                    ' The causale is read through the read connection, outside the transaction. An
                    ' empty Codice means it was not found and aborts the deletion.
                    Dim objCausaleVendita As FunzioniAnagrafiche.CausaleVendita = objAnagraFunzioni.RecuperaCausaleVendita(dbDataRead, objRigaOrig.CausaleVendita)
                    If objCausaleVendita.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & objRigaOrig.CausaleVendita)
                    Dim objFunzioniProdotti As New FunzioniProdotti(Login)

                    Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, objRigaOrig.Prodotto, False, False)
                    ' The product is read inside the transaction. An empty Codice means it was not
                    ' found.
                    If objProdotto.Codice = "" Then Throw New Exception("er_PrelevaProdotto_" & objRigaOrig.Prodotto)
                    ' Causali flagged NoMovMaga and service products never reach the movement
                    ' deletion, so nothing is removed from stock for them.
                    If Not objCausaleVendita.NoMovMaga Then
                        If Not objProdotto.LivelloProd = FunzioniProdotti.LivelloProdotto.Servizi Then
                            ' The document type decides which movements are looked up: credit-note
                            ' causali use NotaAccreditoVendita, every other causale uses
                            ' FatturaVendita. It is never left at Nessuno when used below.
                            If objCausaleVendita.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito Then
                                TipoDocumento = TipoFattura.NotaAccreditoVendita
                            Else
                                TipoDocumento = TipoFattura.FatturaVendita
                            End If
                            'recupero parametri di controllo qualità
                            Dim ParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = objFunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(dbDataRead, objRigaOrig.Prodotto)
                            Dim objControlloQualita As New FunzioniControlloQualita(Login)
                            Dim listaPrelievo As ArrayList = Nothing
                            ' Pickings are looked up only for products with traceability;
                            ' otherwise listaPrelievo stays Nothing and the direct branch is
                            ' taken.
                            If ParametriControlloQualita.Tracciabilita Then listaPrelievo = objControlloQualita.RecuperaPrelievi(DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.RigaFatturaVendita, objRigaOrig.Chiave, objRigaOrig.Magazzino, 0)
                            'l'eliminazione del prelievo comporta anche la generazione del movimento di magazzino.
                            If (Not listaPrelievo Is Nothing) AndAlso (listaPrelievo.Count > 0) Then
                                For Each objPrelievo As FunzioniControlloQualita.Prelievo In listaPrelievo
                                    If Not objControlloQualita.EliminaPrelievo(dbDataRead, DBdata, DBdataTran, objPrelievo.Chiave, True) Then Throw New Exception("er_EliminaPrelievo")
                                Next
                            Else
                                'gestione diretta del movimento di magazzino
                                Dim objFunzioniMagazzino As New FunzioniMagazzino(Login)
                                If Not objFunzioniMagazzino.EliminaMovimentiMagazzinoDaChiaveRigaFatturaVendita(DBdata, DBdataTran, objRigaOrig.ChiaveFattura, TipoDocumento, objRigaOrig.Chiave, False) Then Throw New Exception("er_EliminaMovimentiMagazzinoDaChiaveRigaFatturaVendita")
                            End If
                        End If
                    End If
                End If
            End If 'If objRigaOrig.ChiaveRigaDDT <= 0 Then

            'Elimino eventuali note associate alla riga fattura vendita
            If Not objRigaOrig.ListaNote Is Nothing Then
                For Each Nota As FunzioniCommenti.Nota In objRigaOrig.ListaNote
                    If Not EliminaNotaRigaFattura(DBdata, DBdataTran, Nota, False) Then Throw New Exception("er_EliminaNotaRigaFattura_" & Nota.Chiave)
                Next
            End If

            'Elimino Imballi associate alla riga fattura vendita
            Dim ListaImballi As ArrayList = RecuperaImballiRigaFattura(DBdata, DBdataTran, objRigaOrig.Chiave)
            ' Each packaging component of the line is deleted by its own key. The first failure
            ' aborts the deletion.
            For Each ImballoRigaFattura As ImballoRigaFattura In ListaImballi
                If Not EliminaComponenteImballoRigaFattura(DBdata, DBdataTran, ImballoRigaFattura.Chiave) Then Throw New Exception("er_EliminaComponenteImballoRigaFattura")
            Next

            'Elimino Etichette associate alla riga fattura vendita
            Dim objFunzioniEtichette As New FunzioniEtichette(Login)
            If Not objFunzioniEtichette.EliminaEtichette_DaRiferimento(DBdata, DBdataTran, FunzioniEtichette.TipoRiferimento.FatturaVendita, objRigaOrig.Chiave) Then Throw New Exception("er_EliminaEtichette_DaRiferimento")
            Dim ListaCampiCondizione As New Specialized.StringCollection
            ListaCampiCondizione.Add("CHIAVE=" & objRigaOrig.Chiave)

            ' Exactly one row must be deleted by key. Zero rows, e.g. a line already removed, or
            ' more than one row make the whole deletion fail and the caller rolls back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatven_rows", ListaCampiCondizione, True) <> 1 Then Throw New Exception("er_EliminaRigaFatturaVendita")

            ' Runs after the row is deleted. The flag decides whether the order header progress is
            ' refreshed as well.
            If objRigaOrig.ChiaveRigaOrdine > 0 Then
                'Aggiorno lo stato avanzamento della riga ordine
                Dim objFunzOrdVen As New FunzioniOrdiniVendita(Login)
                If Not objFunzOrdVen.aggAvanzFattRigaOrdVen(DBdata, DBdataTran, objRigaOrig.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then Throw New Exception("er_aggAvanzFattRigaOrdVen_" & objRigaOrig.ChiaveRigaOrdine)
            End If
            ' Same for the delivery-note row; its header is refreshed only when
            ' AggiornaAvanzamentoTestataDDT is True.
            If objRigaOrig.ChiaveRigaDDT > 0 Then
                'Aggiorno lo stato avanzamento della riga DDT
                Dim objFunzDDTVen As New FunzioniDDTVendita(Login)
                If Not objFunzDDTVen.aggAvanzFattRigaDDTVen(DBdata, DBdataTran, objRigaOrig.ChiaveRigaDDT, AggiornaAvanzamentoTestataDDT) Then Throw New Exception("er_aggAvanzFattRigaDDTVen_" & objRigaOrig.ChiaveRigaDDT)
            End If
            If AggiornaTestataFattura Then
                'se la riga fattura è di tipo riga ddt o riga libera devo gestire diversamente la riga note
                'perchè non avendo aggiunto una nota che indica che cosa è stato fatturato non la devo cancellare
                Dim aggNote As Boolean = objRigaOrig.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaFatturaVendita OrElse _
                    objRigaOrig.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaFatturaLibera
                If objRigaOrig.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaFatturaVendita Then
                    ' Product rows refresh the header with every optional flag set to True.
                    If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, objRigaOrig.ChiaveFattura, aggFlagStampato, "eliminarigalibera", True, True, True, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita")
                Else
                    ' Non-product rows refresh the header with different flags, then detach any
                    ' CONAI exemption record that points at this line.
                    If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, objRigaOrig.ChiaveFattura, aggFlagStampato, "eliminarigalibera", True, False, aggNote, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita")
                    'verifico che l'esenzione non sia utilizzata in altre registrazioni all'interno della fattura
                    Dim objEsenzioneConaiFTVE As EsenzioneConaiFTVE = RecuperaRigaEsenzioniCONAIDaRigaFattura(DBdata, DBdataTran, objRigaOrig.Chiave)
                    If objEsenzioneConaiFTVE.Chiave > 0 Then
                        'elimino il riferimento all'esenzione dalla riga, così il valore della riga sarà ricalcolato in base a tam e prezzo
                        If Not ModificaRigaEsenzCONAI(DBdata, DBdataTran, objEsenzioneConaiFTVE.Chiave, 0, objEsenzioneConaiFTVE.PesoConai, objEsenzioneConaiFTVE.ValoreNetto, objEsenzioneConaiFTVE.ValoreTotale, objEsenzioneConaiFTVE.PercEsenzione, objEsenzioneConaiFTVE.Cambio, objEsenzioneConaiFTVE.ValoreTotaleValuta) Then Throw New Exception("er_ModificaRigaEsenzCONAI_" & objEsenzioneConaiFTVE.Chiave)
                    End If
                End If
            End If
            ' Parent references exist to be removed only for product rows; free and other rows
            ' skip this step.
            If objRigaOrig.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaFatturaVendita Then
                'gestione delle reference di parentela
                If Not EliminaReferenzeRiga(DBdata, DBdataTran, objRigaOrig.Chiave) Then Throw New Exception("Er_EliminaReferenzeRiga_" & objRigaOrig.Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region


#Region "Function Modifica Riga Fattura"

    Public Function ModificaRigaFatturaVendita(ByVal ChiaveRiga As Integer, ByVal CodiceProdotto As String, ByVal Quantita As Decimal, _
                                            ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, _
                                            ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, _
                                            ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, _
                                            ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, _
                                            ByVal Sconto9 As Decimal, ByVal ScontoNC As Decimal, _
                                            ByVal CodiceIva As String, ByVal Capozona As String, _
                                            ByVal ProvvigioneCapozona As Decimal, _
                                            ByVal Agente As String, ByVal ProvvigioneAgente As Decimal, _
                                            ByVal Negozio As String, ByVal ProvvigioneNegozio As Decimal, _
                                            ByVal RiferimentiCliente As String, ByVal DataRiferimentiCliente As Integer, _
                                            ByVal ContoStandard As String, ByVal Omaggio As Boolean, _
                                            ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal ComportamentoKitMellalia As Boolean, _
                                            ByVal AggiornaTestata As Boolean, ByVal DescProdotto As String, ByVal Promozione As Integer, _
                                            ByVal aggFlagStampato As Boolean, ByVal ScontoPag As Decimal, ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, _
                                            ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, _
                                            ByVal valuta As String, ByVal cambioValuta As Decimal, _
                                            ByVal UMVendita As String, ByVal QuantitaVendita As Decimal, ByVal PrezzoVendita As Decimal, ByVal Commessa As String, _
                                            ByVal Magazzino As String) As Boolean
        ' Same two-connection pattern as the deletion: writes go through DBData under
        ' DBTransaction, and dbConnection serves as the read connection.
        Dim DBTransaction As OdbcTransaction = Nothing
        Dim DBData As OdbcConnection = New OdbcConnection
        Dim dbConnection As OdbcConnection = New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBTransaction = DBData.BeginTransaction()

            dbConnection.ConnectionString = Login.DBAziendaString
            dbConnection.Open()
            If Not ModificaRigaFatturaVendita(dbConnection, DBData, DBTransaction, ChiaveRiga, CodiceProdotto, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, _
                                              Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, CodiceIva, Capozona, ProvvigioneCapozona, Agente, _
                                              ProvvigioneAgente, Negozio, ProvvigioneNegozio, RiferimentiCliente, DataRiferimentiCliente, _
                                              ContoStandard, Omaggio, InserisciDistintaBaseInTabellaDistinta, ComportamentoKitMellalia, AggiornaTestata, DescProdotto, Promozione, _
                                              aggFlagStampato, ScontoPag, tipoScontoPag, CentroDiCosto, VoceDiCosto, valuta, cambioValuta, UMVendita, QuantitaVendita, PrezzoVendita, Commessa, _
                                              Magazzino) Then Throw New Exception("er_ModificaRigaFatturaVendita")
            ' Committed only when the inner call returns True. Any False is turned into an
            ' exception so the catch rolls back.
            DBTransaction.Commit()
            DBData.Close()
            dbConnection.Close()

            Return True
        Catch ex As Exception
            If Not DBTransaction Is Nothing Then DBTransaction.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then DBData.Close()
            If dbConnection.State <> Data.ConnectionState.Closed Then dbConnection.Close()
        End Try
    End Function

   

#End Region

#End Region
End Class
