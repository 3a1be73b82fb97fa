' Turns pending ("in transito") invoice rows into rows of a sales invoice, either under a newly
' created invoice header or under an existing one. CreaNuovaFatturaVenditaDaRigheInTransito
' creates the header, hands the rows to DaRigheInTransitoARigheFattura, then reproportions
' expenses, refreshes the header, recalculates the VAT exemption and advances the document-number
' counter. DaRigheInTransitoARigheFattura has three overloads that chain into each other. The
' first opens its own connections and transaction, the second loads the header by key, and the
' third does the row-by-row transfer. Every step runs on the caller's write connection and
' transaction, with a second connection used only for reads. Failures are logged and reported as
' False or -1 instead of being thrown, so whoever owns the transaction must roll it back.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Xml.Schema
Imports TelnoVan.TelnoVan

Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniElementi
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniOrdiniVendita
Imports PWKernel.FunzioniTrasformazioneOrdineDDTVendita
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniAllestimentiVendita

Imports System.IO.Path
Imports Ionic.Zip.ZipFile
Imports System.Xml.Serialization
Imports System.Linq

Partial Public Class FunzioniFattureVendita


    ''' <summary>
    ''' Crea una nuova fattura con le righe prelevate dalle righe in transito
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreaNuovaFatturaVenditaDaRigheInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal codIntestatario As String, ByVal codClieFat As String, ByVal IndirizzoClieFatt As Integer, ByVal rifClieSped As String, ByVal IndirizzoClieSped As Integer, ByVal Valuta As String, _
      ByVal CodiceCausale As String, ByVal Descrizione As String, ByVal ModalitaPagamento As String, ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, _
      ByVal Vettore As String, ByVal Vettore2 As String, ByVal RigheFatturaVenditaInTransito As ArrayList, ByVal ComportamentoKitMellalia As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, _
      ByVal EsenzioneIva As Integer, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, _
      ByVal ContattoRifIntestatario As Integer, ByVal IndirizzoIntestatario As Integer, ByVal BancaCliente As String, ByVal DataDecorrenzaPag As Integer, ByVal PreFattura As Boolean, ByVal Cambio As Decimal, _
      ByVal Raggruppa As FunzioniFattureVendita.RaggrupaRighe, ByVal Origine As String, ByVal RiferimentiFatture As String, ByVal RiferimentiDDT As String, ByVal DataDDTRiferimento As Integer, ByVal MotivazioneDoc As String, ByVal RifFattEle As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer) As Integer
        ' Each step throws a coded message on failure so this single Catch logs it and returns -1;
        ' the received transaction is neither committed nor rolled back here, that is left to the
        ' caller.
        Try

            ''PRELEVO CAUSALE
            Dim FunzioneAnagrafiche As New FunzioniAnagrafiche(Login)
            ' The causale is read through the read-only connection and is needed again at the end
            ' to select the numbering configuration.
            Dim objCausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioneAnagrafiche.RecuperaCausaleVendita(dbDataRead, CodiceCausale)
            ' An empty code means the causale was not found, and nothing has been written yet at
            ' this point.
            If Trim(objCausaleVen.Codice) = "" Then
                Throw New Exception("er_RecuperaCausaleVendita")
            End If

            '_____________________________________________________________________________________________
            '1) creo testata
            '_____________________________________________________________________________________________
            Dim chiaveFat As Integer = Me.CreaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, NumeroFattura, DataFattura, codIntestatario, codClieFat, IndirizzoClieFatt, rifClieSped, IndirizzoClieSped, CodiceCausale, ModalitaPagamento, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, EsenzioneIva, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, ScontoPagamento, tipoScontoPag, ContattoRifIntestatario, IndirizzoIntestatario, BancaCliente, False, False, DataDecorrenzaPag, PreFattura, Raggruppa, Origine, RiferimentiFatture, RiferimentiDDT, DataDDTRiferimento, MotivazioneDoc, Cambio, False, RifFattEle, FattDaEmettere, DataFattDaEmettere)

            'controllo
            If chiaveFat <= 0 Then
                ' A non-positive header key is treated as failure; the key is reused by every
                ' later step.
                Throw New Exception("er_CreaTestataDDTVendita")
            End If

            '_____________________________________________________________________________________________
            '2) aggiungo le righe alla fattura
            '_____________________________________________________________________________________________
            Dim retValue As Boolean = DaRigheInTransitoARigheFattura(DBdata, DBdataTran, dbDataRead, chiaveFat, RigheFatturaVenditaInTransito, False, ComportamentoKitMellalia, InserisciDistintaBaseInTabellaDistinta, True)

            'controllo
            If retValue = False Then
                ' Rows are added with AggiornaTestataFattura False because the header is refreshed
                ' once, later, after expenses are reproportioned, instead of once per transfer.
                Throw New Exception("er_DaRigheInTranstitoARigheDDT")
            End If

            '_____________________________________________________________________________________________
            '5)Se il cliente è un consorzio calcolo le nuove spese
            '_____________________________________________________________________________________________
            retValue = RiproprozionaSpeseInFattura(DBdata, DBdataTran, chiaveFat, False)

            'controllo
            If retValue = False Then
                ' Runs only after all rows exist on the invoice and before the header totals are
                ' refreshed in the next step.
                Throw New Exception("er_RiproprozionaSpeseInFattura_KFATT_" & chiaveFat)
            End If

            '_____________________________________________________________________________________________
            '6) aggiorno la testata IVA PESO COLLI ecc..
            '_____________________________________________________________________________________________
            '+aggiorno le dimensioni e le capacità e peso
            retValue = AggiornaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, chiaveFat, False, "trasformarighefatturaintransito", True, True, True, True)

            'controllo
            If retValue = False Then
                ' The header refresh comes after the rows and expenses are in place, so it works
                ' on the invoice's final row set.
                Throw New Exception("er_AggiornaTestataFatturaVendita")
            End If

            '_____________________________________________________________________________________________
            '8) ricalcolo l'esenzione IVA della fattura
            '_____________________________________________________________________________________________
            retValue = RicalcolaEsenzioneIVAFatturaVendita(DBdata, DBdataTran, chiaveFat, "inserimento")

            'controllo
            If retValue = False Then
                ' The exemption is recalculated in "inserimento" mode as the last change to the
                ' invoice content, before numbering.
                Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita_" & chiaveFat)
            End If

            ''Setta contatore Numero documento
            Dim ObjFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            ' Pro-forma invoices use the "PREFAT" numbering configuration; ordinary ones use
            ' "FATVEN".
            Dim codconf As String = "FATVEN"
            If PreFattura Then
                codconf = "PREFAT"
            End If
            ' Only the first value of the returned collection is used. If the collection is empty,
            ' Values(0) throws and the Catch returns -1.
            Dim ListaConf As ArrayList = ObjFunzioniPegasoWeb.recuperaConfNumDocDaCausale(dbDataRead, codconf, FunzioniAnagrafiche.TipoCausale.Vendita, objCausaleVen.TipoCausale, objCausaleVen.Codice).Values(0)
            ' An empty configuration list means no counter is defined for this causale, so the
            ' invoice is not allowed to complete.
            If ListaConf.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_" & codconf)
            End If
            ' The year passed to the counter is the first four characters of DataFattura's decimal
            ' form; a value with fewer than four digits makes Substring throw, which ends in -1.
            If Not (Me.SettaContatoreNumeroFatturaVendita(DBdata, DBdataTran, NumeroFattura, DataFattura.ToString.Substring(0, 4), ListaConf)) Then
                Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
            End If

            'RESTITUISCO OK
            Return chiaveFat

        Catch ex As Exception
            ' Returns -1 as the failure marker; any rows already written stay in the caller's
            ' transaction until it rolls back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Standalone entry point that opens its own write connection with a transaction and a separate
    ''' read connection, both on Login.DBAziendaString. ChiaveDDT is forwarded as the invoice key.
    ''' </summary>
    Public Function DaRigheInTransitoARigheFattura(ByVal ChiaveDDT As Integer, ByVal RigheFatturaVenditaInTransito As ArrayList, ByVal AggiornaTestataFattura As Boolean, ByVal ComportamentoKitMellalia As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal InserisciNoteElemento As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection
        Try
            ' apro connessioni al db 
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' dbDataRead is a separate connection outside this transaction; only DBdata with
            ' DBdataTran carries the writes.
            DBdataTran = DBdata.BeginTransaction
            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            ' Delegates to the overload that loads the invoice header inside the just-opened
            ' transaction.
            Dim retValue As Boolean = DaRigheInTransitoARigheFattura(DBdata, DBdataTran, dbDataRead, ChiaveDDT, RigheFatturaVenditaInTransito, AggiornaTestataFattura, ComportamentoKitMellalia, InserisciDistintaBaseInTabellaDistinta, InserisciNoteElemento)

            If retValue = False Then
                Throw New Exception("er_DaRigheInTranstitoARigheDDT")
            End If

            ' Commits only after the whole transfer succeeded, so inserted invoice rows and
            ' deleted transit rows become permanent together.
            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()
            Return True

        Catch ex As Exception
            ' Guarded by the Nothing check because Open or BeginTransaction may fail before a
            ' transaction exists; otherwise everything done so far is undone.
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The State checks let Finally close whatever is still open without closing a
            ' connection twice after the successful path already closed it.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the header through the write connection and transaction, so a header created earlier
    ''' in the same uncommitted transaction, as in CreaNuovaFatturaVenditaDaRigheInTransito, can be
    ''' found.
    ''' </summary>
    Public Function DaRigheInTransitoARigheFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal RigheFatturaVenditaInTransito As ArrayList, ByVal AggiornaTestataFattura As Boolean, ByVal ComportamentoKitMellalia As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal InserisciNoteElemento As Boolean) As Boolean
        Try
            'PRELEVO DATI DELLA FATTURA
            Dim Fattura As TestataFatturaVendita = Me.RecuperaTestataFatturaVendita(DBdata, DBdataTran, ChiaveFattura)
            ' A non-positive Chiave means no header was found for ChiaveFattura.
            If Fattura.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita")
            End If

            ' The inner overload logs its own error and returns False; this one then logs again
            ' under its own message.
            If DaRigheInTransitoARigheFattura(DBdata, DBdataTran, dbDataRead, Fattura, RigheFatturaVenditaInTransito, AggiornaTestataFattura, ComportamentoKitMellalia, InserisciDistintaBaseInTabellaDistinta, InserisciNoteElemento) = False Then
                Throw New Exception("er_DaRigheInTransitoARigheFattura")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Trasforma le righe fattura in transito in righe della fattura
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DaRigheInTransitoARigheFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal Fattura As TestataFatturaVendita, ByVal RigheFatturaVenditaInTransito As ArrayList, _
  ByVal AggiornaTestataFattura As Boolean, ByVal ComportamentoKitMellalia As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal InserisciNoteElemento As Boolean) As Boolean
        ' Any failure throws to the Catch and returns False without rolling back, so rows and
        ' notes already written for earlier transit rows remain in the caller's transaction.
        Try

            ''
            'Inserisce riga normale con dati giacenti in riga ddt di partenza

            Dim ObjFunzioniElementi As New FunzioniElementi(Login)
            ' All helper objects share the same Login, and every write below goes through DBdata
            ' with DBdataTran.
            Dim ObjFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim ObjFuncOrdiniVen As New FunzioniOrdiniVendita(Login)
            Dim ObjFuncDDTVend As New FunzioniDDTVendita(Login)
            Dim ObjFuncAllestimentiVendita As New FunzioniAllestimentiVendita(Login)

            ''PRELEVO DICHIARAZIONE ESENZIONE
            Dim ObjDichEsenzione As New FunzioniElementi.DichiarazioneEsenzione
            ' The declaration is loaded only for a positive EsenzioneIva; in every other case the
            ' freshly constructed object stays in place, and the per-row check on its Codice
            ' decides whether it applies.
            If Fattura.EsenzioneIva > 0 Then
                ObjDichEsenzione = ObjFunzioniElementi.PrelevaDichiarazioneEsenzione(dbDataRead, Fattura.EsenzioneIva)
            ElseIf Fattura.EsenzioneIva = -1 Then
            End If

            ''INIZIALIZZO OGGETTI
            Dim ObjClienteInt As FunzioniElementi.AnagraficaElementi = ObjFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, Fattura.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, True, False, False)
            ' An empty code means the original holder of the invoice was not found in the
            ' registry.
            If Trim(ObjClienteInt.Codice) = "" Then
                Throw New Exception("er_ObjClienteInt_" & Fattura.IntestatarioOriginale)
            End If
            ' The billing client defaults to the holder and is loaded separately only when the two
            ' codes differ; its Consorzio, Associazione and AreaManager are passed to every
            ' inserted row.
            Dim objClienteFat As FunzioniElementi.AnagraficaElementi = ObjClienteInt
            If Fattura.IntestatarioOriginale <> Fattura.ClienteFatturazione Then
                objClienteFat = ObjFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, Fattura.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, True, False, False)
                If Trim(objClienteFat.Codice) = "" Then
                    Throw New Exception("er_objClienteFatt_" & Fattura.ClienteFatturazione)
                End If
            End If
            ' recuper edati per il megaconsorzio
            Dim MegaConsIntestatario As String = ObjFunzioniElementi.RecuperaMegaConsorzio(dbDataRead, objClienteFat)
            ' Only Nothing counts as failure, so an empty string is accepted and passed to each
            ' row as MegaConsIntestatario.
            If MegaConsIntestatario Is Nothing Then
                Throw New Exception("er_RecuperaMegaConsorzio_" & objClienteFat.Codice)
            End If

            ''CICLO LE RIGHE DA TRANSIRORE
            Dim listaChiaviOrdVen As New ArrayList
            Dim listaChiaviDDT As New ArrayList
            ' Comma-joined DDT keys in first-seen order, later passed to the header-note
            ' insertion.
            Dim StrChiaviDDT As String = ""
            ' For each transit row the order is fixed: insert the invoice row, copy its notes,
            ' copy its packaging, recompute colli, then delete the transit row.
            For Each RigaFatturaTransito As RigaFatturaInTransito In RigheFatturaVenditaInTransito
                Dim CodIva As String = RigaFatturaTransito.CodiceIva
                ' When an exemption declaration is in effect, its AssoggettamentoFiscale replaces
                ' every row's own VAT code.
                If ObjDichEsenzione.Codice > 0 Then
                    CodIva = ObjDichEsenzione.AssoggettamentoFiscale
                End If
                'CERCO EVENTUALE ORDINE E CONTROLLO SE RIGA ESENTE CONAI
                Dim EsenteConai As Boolean = False
                ' EsenteConai comes from the linked order row when there is one and is False
                ' otherwise. The order row is read inside the transaction, and a missing row
                ' aborts the whole transfer.
                If RigaFatturaTransito.ChiaveRigaOrdine > 0 Then
                    Dim ObjRigaOrdVen As RigaOrdine = ObjFuncOrdiniVen.RecuperaRigaOrdineVendita(DBdata, DBdataTran, RigaFatturaTransito.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If ObjRigaOrdVen.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineVendita_" & RigaFatturaTransito.ChiaveRigaOrdine)
                    End If
                    EsenteConai = ObjRigaOrdVen.EsenteConai
                End If

                'INSERIMENTO RIGA NORMALE
                Dim ChiaveRigaFat As Integer = Me.InserisciRigaFatturaVendita(dbDataRead, DBdata, DBdataTran, Fattura.Chiave, Fattura.NumeroFattura, Fattura.DataFattura, RigaFatturaTransito.ChiaveRigaDDT, RigaFatturaTransito.ChiaveDDT, RigaFatturaTransito.ChiaveRigaOrdine, RigaFatturaTransito.ChiaveOrdine, _
                                                                              RigaFatturaTransito.CausaleVendita, RigaFatturaTransito.Magazzino, RigaFatturaTransito.CodiceIntestatario, RigaFatturaTransito.ClienteFatturazione, RigaFatturaTransito.ClienteSpedizione, RigaFatturaTransito.Valuta, RigaFatturaTransito.DataConsegnaRichiesta, RigaFatturaTransito.TipoProdotto, RigaFatturaTransito.TipoRiga, RigaFatturaTransito.Prodotto, _
                                                                              RigaFatturaTransito.UnitaMisura, RigaFatturaTransito.Quantita, RigaFatturaTransito.Prezzo, RigaFatturaTransito.Sconto1, RigaFatturaTransito.Sconto2, RigaFatturaTransito.Sconto3, RigaFatturaTransito.Sconto4, RigaFatturaTransito.Sconto5, RigaFatturaTransito.Sconto6, RigaFatturaTransito.Sconto7, RigaFatturaTransito.Sconto8, RigaFatturaTransito.Sconto9, RigaFatturaTransito.ScontoNC, RigaFatturaTransito.Riferimenti, RigaFatturaTransito.DataRiferimenti, CodIva, _
                                                                              RigaFatturaTransito.Peso, RigaFatturaTransito.Colli, _
                                                                              RigaFatturaTransito.Capozona, RigaFatturaTransito.ProvvigioneCapozona, RigaFatturaTransito.Agente, RigaFatturaTransito.ProvvigioneAgente, RigaFatturaTransito.Negozio, RigaFatturaTransito.ProvvigioneNegozio, _
                                                                              "", False, RigaFatturaTransito.Promozione, RigaFatturaTransito.DistintaBase, RigaFatturaTransito.Coupon, RigaFatturaTransito.Omaggio, False, False, False, ComportamentoKitMellalia, InserisciDistintaBaseInTabellaDistinta, False, RigaFatturaTransito.DescrizioneProdotto, objClienteFat.Consorzio, objClienteFat.Associazione, objClienteFat.AreaManager, _
                                                                              Fattura.ScontoPagamento, Fattura.tipoScontoPag, False, RigaFatturaTransito.CentroDiCosto, RigaFatturaTransito.VoceDiCosto, RigaFatturaTransito.ContoStandard, Fattura.Cambio, RigaFatturaTransito.Kkit, MegaConsIntestatario, RigaFatturaTransito.Commessa, RigaFatturaTransito.UMVendita, _
                                                                              RigaFatturaTransito.QuantitaVendita, RigaFatturaTransito.PrezzoVendita, EsenteConai, RigaFatturaTransito.MadeIn, RigaFatturaTransito.OriPrefEu, RigaFatturaTransito.ProporzionaValoreSuFatt, False)
                'controllo
                If ChiaveRigaFat <= 0 Then
                    ' A non-positive key means the row was not inserted, and notes and packaging
                    ' cannot be attached without it.
                    Throw New Exception("er_InserisciRigaFatturaVendita")
                End If

                'INSERISCO LE NOTE DELLA RIGA
                For Each objNotaRigaFat As FunzioniCommenti.Nota In RigaFatturaTransito.ListaNote
                    ' Each note is copied with its text and the TIPONOTA and RIPORTASUFATTURA
                    ' values from CampiCodice, linked both to the new row and to the invoice.
                    If Not Me.InserisciNotaRigaFattura(DBdata, DBdataTran, ChiaveRigaFat, Fattura.Chiave, objNotaRigaFat.pa, objNotaRigaFat.CampiCodice.Item("TIPONOTA"), objNotaRigaFat.CampiCodice.Item("RIPORTASUFATTURA")) Then
                        Throw New Exception("er_InserisciNotaRigaFattura")
                    End If
                Next

                'inserisce gli imballi della riga 
                Dim chiaveImballo As Integer = Nothing
                ' Packaging group number written on the invoice row. It stays 1 when the first
                ' packaging's ChiaveImballo is 0, because that equals the initial chiaveImballo
                ' and no lookup is made.
                Dim i As Integer = 1

                ' Packaging is read by the transit row key while that row still exists; the
                ' transit row is deleted only after this loop.
                For Each objImballoRigaFatt As FunzioniFattureVendita.ImballoRigaFatturaInTransito In Me.RecuperaImballiRigaFatturaInTransito(DBdata, DBdataTran, RigaFatturaTransito.Chiave)
                    '+se l'imballo è diverso da quello prima effettuo un incremento della chiaveImballo
                    If chiaveImballo <> objImballoRigaFatt.ChiaveImballo Then
                        ' MAX runs on the write connection inside the transaction, so it also sees
                        ' packaging rows inserted earlier in this same transfer.
                        Dim sqlCommand As String = "SELECT MAX(CHIAVEIMBALLO) FROM dt_fatven_rows_imb"
                        Dim odbcCommand As New OdbcCommand(sqlCommand, DBdata, DBdataTran)
                        ' On an empty table MAX returns DBNull, which concatenation with "" turns
                        ' into an empty string, so i keeps its previous value.
                        Dim TotaleStr As String = odbcCommand.ExecuteScalar & ""
                        If TotaleStr.Trim <> "" Then
                            i = Integer.Parse(TotaleStr) + 1
                        End If
                    End If

                    ' i is passed as the packaging group number, together with the source
                    ' quantities, capacity and ChiaveMovScaricoOrigine.
                    Dim ChiaveRifgaImballoRigaFatt As Integer = Me.InserisciImballoRigaFattura(dbDataRead, DBdata, DBdataTran, ChiaveRigaFat, Fattura.Chiave, i, objImballoRigaFatt.CodiceGruppoImballi, objImballoRigaFatt.CodiceComponente, _
                                                                                               objImballoRigaFatt.QuantitaImballi, objImballoRigaFatt.CapacitaImballo, objImballoRigaFatt.QuantitaAssegnata, objImballoRigaFatt.ScaricoComponente, _
                                                                                               objImballoRigaFatt.MultiploArrotondamento, objImballoRigaFatt.TipoComponente, Fattura.NumeroFattura, Fattura.DataFattura, Fattura.IntestatarioOriginale, objImballoRigaFatt.ChiaveMovScaricoOrigine)
                    'controllo
                    If ChiaveRifgaImballoRigaFatt <= 0 Then
                        ' A non-positive key aborts the whole transfer, including the rows already
                        ' inserted.
                        Throw New Exception("er_InserisciImballoRigaFattura")
                    End If
                    'setto la chiave imballo
                    chiaveImballo = objImballoRigaFatt.ChiaveImballo
                Next

                '_____________________________________________________________________________________________
                '4)calcolo le capacità e le dimensioni
                '_____________________________________________________________________________________________
                If Not Me.AggiornaColliRigaFatturaVendita(DBdata, DBdataTran, ChiaveRigaFat) Then
                    Throw New Exception("er_AggiornaColliRigaFatturaVendita")
                End If

                'ELIMINO LA RIGA DAI dt_fatven_rows_trans
                If Not EliminaRigaFatturaVenditaInTransito(DBdata, DBdataTran, RigaFatturaTransito.Chiave) Then
                    Throw New Exception("er_EliminaRigaFatturaVenditaInTransito")
                End If

                '+inserisco le chiavi ordine in listaChiaviOrd e chiavi DDT in listaChiaviDDT 
                If RigaFatturaTransito.ChiaveOrdine > 0 Then
                    ' ArrayList.Contains compares boxed Integers by value, so each order key is
                    ' kept once however many rows share it.
                    If Not listaChiaviOrdVen.Contains(RigaFatturaTransito.ChiaveOrdine) Then listaChiaviOrdVen.Add(RigaFatturaTransito.ChiaveOrdine)
                End If
                If RigaFatturaTransito.ChiaveDDT > 0 Then
                    If Not listaChiaviDDT.Contains(RigaFatturaTransito.ChiaveDDT) Then
                        listaChiaviDDT.Add(RigaFatturaTransito.ChiaveDDT)
                        ' The key is appended only the first time, so the string has no
                        ' duplicates, e.g. rows from DDT 12, 12, 15 give "12,15,".
                        StrChiaviDDT = StrChiaviDDT & RigaFatturaTransito.ChiaveDDT & ","
                    End If
                End If
            Next
            ' Drops the trailing comma, e.g. "12,15," becomes "12,15"; an empty string, when no
            ' row had a DDT, is left unchanged.
            If StrChiaviDDT.Length > 0 AndAlso StrChiaviDDT.EndsWith(",") = True Then
                StrChiaviDDT = StrChiaviDDT.TrimEnd(","c)
            End If

            ''AVANZAMENTO DELLE TESTATE VENDITA
            ''Aggiorno ordini Vendita
            If listaChiaviOrdVen.Count > 0 Then
                ' Progress is recomputed once per distinct order after all its rows are on the
                ' invoice and out of transit.
                For Each chiaveOv As Integer In listaChiaviOrdVen
                    If Not ObjFuncOrdiniVen.AggiornaAvanzamentoFatturazioneTestataOrdineVendita(DBdata, DBdataTran, chiaveOv) Then
                        Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataOrdineVendita")
                    End If
                Next
            End If

            ''Aggiorno DDT Vendita
            If listaChiaviDDT.Count > 0 Then
                ' Same per distinct DDT, run after the order updates.
                For Each chiaveDDT As Integer In listaChiaviDDT
                    If Not ObjFuncDDTVend.AggiornaAvanzamentoFatturazioneTestataDDTVendita(DBdata, DBdataTran, chiaveDDT) Then
                        Throw New Exception("er_AggiornaAvanzamentoFatturazioneTestataDDTVendita")
                    End If
                Next
            End If

            '''' AGGIORNO NOTE TESTATA FATTURA
            If Not InserisciNoteTestataVenditaDaElemento(DBdata, DBdataTran, Fattura.Chiave, Fattura.IntestatarioOriginale, StrChiaviDDT, "") Then
                Throw New Exception("er_InserisciNoteTestataVenditaDaElemento_" & Fattura.IntestatarioOriginale)
            End If

            ''RICALCOLI TESTATA FATTURA
            If AggiornaTestataFattura Then
                ' Runs only when AggiornaTestataFattura is True;
                ' CreaNuovaFatturaVenditaDaRigheInTransito passes False and refreshes the header
                ' itself later.
                If Not Me.AggiornaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, Fattura.Chiave, True, "trasformarighefatturaintransito", True, True, True, True) Then
                    Throw New Exception("er_AggiornaTestataFatturaVendita")
                End If
            End If

            'RIPORTO LE NOTE TESTATA ALLESTIMENTO IN FATTURA TESTATA Di ogni DDT chiuso con la Fattura
            Dim ArrayNoteDaTrasferire As ArrayList = Nothing
            ' For each DDT in the invoice, its preparation (allestimento) header notes are copied;
            ' these notes are read through the read connection.
            For Each chiaveDDT As Object In listaChiaviDDT
                ' Reset for each DDT so a DDT without allestimento does not reuse the previous
                ' DDT's notes.
                ArrayNoteDaTrasferire = Nothing
                Dim objTestAllest As TestataAllestimentoVendita = ObjFuncAllestimentiVendita.RecuperaTestataAllestimentoVenditaDaChiaveDDT(dbDataRead, chiaveDDT)
                ' A DDT without allestimento (Chiave not positive) is skipped.
                If objTestAllest.Chiave > 0 Then
                    ArrayNoteDaTrasferire = ObjFuncAllestimentiVendita.RecuperaNoteTestataAllestimentoVendita(dbDataRead, objTestAllest.Chiave, _
                                                                                                              FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

                    ' Nothing means the note lookup failed, while an empty list simply copies
                    ' nothing.
                    If ArrayNoteDaTrasferire Is Nothing Then
                        Throw New Exception("er_RecuperaNoteTestataOrdineVendita_" & objTestAllest.Chiave)
                    End If
                    '' Faccio l'inserimento delle note
                    For Each objNotaAllVen As FunzioniCommenti.Nota In ArrayNoteDaTrasferire
                        ''RIPORTA IN FATTURA E TRASFERIMENTO DEL DDT NO
                        If objNotaAllVen.CampiCodice.Item("RIPORTAFATVEN") AndAlso Not objNotaAllVen.CampiCodice.Item("RIPORTADDTVEN") Then
                            ' Copied only when flagged RIPORTAFATVEN and not RIPORTADDTVEN. The
                            ' original note key and creation user are passed along with the
                            ' position, topic, expiry and type.
                            If Not Me.InserisciNotaTestataFatturaVendita(DBdata, DBdataTran, Fattura.Chiave, objNotaAllVen.pa, objNotaAllVen.CampiCodice.Item("POSIZIONE"), objNotaAllVen.CampiCodice.Item("RIPORTAFATVEN"), objNotaAllVen.CampiCodice.Item("ARGOMENTONOTA"), objNotaAllVen.CampiCodice.Item("DATASCADENZA"), objNotaAllVen.CampiCodice.Item("TIPONOTA"), objNotaAllVen.Chiave, objNotaAllVen.CampiCodice.Item("UTENTECREAZIONE")) Then
                                Throw New Exception("er_InserisciNotaTestataAllestimentoVendita_" & Fattura.Chiave)
                            End If
                        End If
                    Next
                End If
            Next

            ''Faccio l'inserimento delle note testata da trasferire di ogni ORDINE che approda in Fattura
            ArrayNoteDaTrasferire = Nothing
            ' Order header notes are read through the write connection inside the transaction,
            ' unlike the allestimento notes above.
            For Each chiaveOrdVen As Object In listaChiaviOrdVen
                ArrayNoteDaTrasferire = ObjFuncOrdiniVen.RecuperaNoteTestataOrdineVendita(DBdata, DBdataTran, chiaveOrdVen, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
                If ArrayNoteDaTrasferire Is Nothing Then
                    ' Nothing means the lookup failed and aborts the transfer.
                    Throw New Exception("er_RecuperaNoteTestataOrdineVendita_" & chiaveOrdVen)
                End If
                '' Faccio l'inserimento delle note
                For Each objNota As FunzioniCommenti.Nota In ArrayNoteDaTrasferire
                    ''RIPORTA IN FATTURA E  E NON RIPORTATE IN ALLESTIMENTO E DDT
                    If objNota.CampiCodice.Item("RIPORTAFATVEN") AndAlso Not objNota.CampiCodice.Item("RIPORTAALLVEN") AndAlso Not objNota.CampiCodice.Item("RIPORTADDTVEN") Then
                        ' A note is copied here only when it is flagged for the invoice and not
                        ' also flagged for allestimento or DDT transfer.
                        If Not Me.InserisciNotaTestataFatturaVendita(DBdata, DBdataTran, Fattura.Chiave, objNota.pa, objNota.CampiCodice.Item("POSIZIONE"), objNota.CampiCodice.Item("RIPORTAFATVEN"), objNota.CampiCodice.Item("ARGOMENTONOTA"), objNota.CampiCodice.Item("DATASCADENZA"), objNota.CampiCodice.Item("TIPONOTA"), objNota.Chiave, objNota.CampiCodice.Item("UTENTECREAZIONE")) Then
                            Throw New Exception("er_InserisciNotaTestataAllestimentoVendita_" & Fattura.Chiave)
                        End If
                    End If
                Next
            Next

            ' True is returned only after every row, progress update and note copy has succeeded;
            ' committing is left to the caller.
            Return True

        Catch ex As Exception
            ' No rollback here; the caller's transaction still holds every change made before the
            ' failure.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone variant that opens its own write connection and transaction, with no separate
    ''' read connection.
    ''' </summary>
    Public Function InserisciNoteTestataVenditaDaElemento(ByVal ChiaveFattura As Integer, ByVal Elemento As String, ByVal StrChiaviDDTVen As String, ByVal StrChiaviOrdVen As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            ' apro connessioni al db 
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ''Inserimento Note da Elemento
            If Not Me.InserisciNoteTestataVenditaDaElemento(DBdata, DBdataTran, ChiaveFattura, Elemento, StrChiaviDDTVen, StrChiaviOrdVen) Then
                Throw New Exception("er_InserisciNoteTestataVenditaDaElemento_" & ChiaveFattura)
            End If

            ' Commit happens only when the note insertion succeeded.
            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' The Nothing check covers a failure in Open or BeginTransaction before a transaction
            ' exists.
            If (DBdataTran IsNot Nothing) Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection if the Commit path did not already do so.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function InserisciNoteTestataVenditaDaElemento(ByRef DBData As OdbcConnection, ByVal ChiaveFattura As Integer, ByVal Elemento As String, ByVal StrChiaviDDTVen As String, ByVal StrChiaviOrdVen As String) As Boolean
        Try
            ' Passes Nothing as the transaction, so the notes are written through DBData without a
            ' transaction opened here, and nothing is committed or rolled back in this method.
            Return Me.InserisciNoteTestataVenditaDaElemento(DBData, Nothing, ChiaveFattura, Elemento, StrChiaviDDTVen, StrChiaviOrdVen)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
