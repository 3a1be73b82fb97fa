' Turns a sales allestimento into a sales invoice by way of an intermediate sales DDT, and wraps
' credit-note creation from a commercial return in its own connection and transaction; it also
' decides whether an invoice's electronic-invoicing state lets it be enabled for sending. The
' invoice path reads the allestimento header and rows, then creates and numbers a DDT with its
' rows, notes and pickup bands. It then builds the invoice from that stored DDT, updates it,
' recalculates VAT exemption and advances the invoice counter. Work on DBdata runs inside the
' caller's DBdataTran, which this code never commits or rolls back; only the locally opened
' company connection's transaction is committed or rolled back here. In both creation functions a
' failure is signalled by throwing a coded message, which is logged and turned into a return value
' of -1.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports <xmlns:ns="http://www.fatturapa.gov.it/sdi/fatturapa/v1.2">
Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Crea in automatico una testata di fattura di vendita a partire da un allestimento
    ''' </summary>
    Public Function CreaTestataFatturaVenditaDaAllestimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef dbDataRead As OdbcConnection, ByVal KAllestimento As Integer,
                                                            ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal codIntestatario As String, ByVal codClieFat As String, ByVal IndirizzoClieFatt As Integer, ByVal rifClieSped As String, ByVal IndirizzoClieSped As Integer,
                                                            ByVal CodiceCausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal AspettoEsterioreDeiBeni1 As String,
                                                            ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal EsenzioneIva As Integer, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String,
                                                            ByVal ScontoPagamento As Decimal, ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal ContattoRifIntestatario As Integer, ByVal IndirizzoIntestatario As Integer, ByVal BancaCliente As String,
                                                            ByVal InserisciNoteElemento As Boolean, ByVal RicalcolaEsenzioneIVA As Boolean, ByVal DataDecorrenzaPag As Integer, ByVal ComportamentoKitMellalia As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal PreFattura As Boolean, ByVal Raggruppa As RaggrupaRighe, ByVal Origine As String,
                                                            ByVal Cambio As Decimal, ByVal RifFattEle As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer) As Integer

        Dim DBAzienda As New OdbcConnection
        ' The transaction starts as Nothing so the Catch block can tell whether BeginTransaction
        ' was reached before trying to roll back.
        Dim DBAziendaTran As OdbcTransaction = Nothing

        Try

            'Creo la connessione all'azienda
            DBAzienda.ConnectionString = Login.DBArchivioString
            DBAzienda.Open()
            ' DBAziendaTran is handed to CreaFatturaDaDDTVendita below and is committed only after
            ' the invoice counter is set, so anything done through it is undone if any later step
            ' throws.
            DBAziendaTran = DBAzienda.BeginTransaction

            'Istanzio le funzioni che mi servono
            Dim objFunzioniElementi As New FunzioniElementi(Login)
            Dim ObjFunzioniAllestimentiVendita As New FunzioniAllestimentiVendita(Login)
            Dim objFunzioniDDTVendita As New FunzioniDDTVendita(Login)
            Dim ObjFunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim objFunzioniCQ As New FunzioniControlloQualita(Login)
            Dim objFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)

            'Recupero l'anagrafica del cliente intestatario
            Dim AnagraficaClienteInt As FunzioniElementi.AnagraficaElementi = objFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, codIntestatario, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            ' An empty code on the returned record means the holder was not found; the thrown text
            ' carries the code so the log shows which customer failed.
            If Trim(AnagraficaClienteInt.Codice) = "" Then Throw New Exception("er_ObjClienteInt" & "_" & codIntestatario)

            'Recupero l'anagrafica cliente fatturazione
            Dim AnagraficaCliFatt As FunzioniElementi.AnagraficaElementi = AnagraficaClienteInt
            ' When the billing code equals the holder code, the holder record is reused and no
            ' second read is made; otherwise the billing customer is fetched and must exist too.
            If Not codIntestatario = codClieFat Then
                AnagraficaCliFatt = objFunzioniElementi.PrelevaAnagraficaElementi(dbDataRead, codClieFat, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If Trim(AnagraficaCliFatt.Codice) = "" Then Throw New Exception("er_Clientefatt_" & codClieFat)
            End If

            'Cerco MegaConsorzio su Cliente Fatturazione

            Dim MegaConsorzio As String = objFunzioniElementi.RecuperaMegaConsorzio(dbDataRead, AnagraficaCliFatt)
            ' Only a Nothing result aborts; any string returned, empty included, is accepted and
            ' passed to every DDT row inserted below.
            If MegaConsorzio Is Nothing Then Throw New Exception("er_RecuperaMegaConsorzio" & "_" & AnagraficaCliFatt.Codice)

            Dim ContoClienteTestataFatt As String = CalcolaContoClienteTestataFattura(DBdata, DBdataTran, codIntestatario)

            Dim objFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)

            'Istanzio la causale di vendita per recuperare il tipo causale
            Dim CausaleVendita As FunzioniAnagrafiche.CausaleVendita = objFunzioniAnagrafiche.RecuperaCausaleVendita(dbDataRead, CodiceCausaleVendita)
            ' The causale must exist, because its TipoCausale and Codice drive the numbering of
            ' both the DDT and the invoice.
            If Trim(CausaleVendita.Codice) = "" Then Throw New Exception("er_CausaleVendita")

            Dim ChiaveDDT As Integer = 0
            Dim ConfNumDocDDTVen As ArrayList = Nothing

            Dim TestataAllestimentoDaBollettare As FunzioniAllestimentiVendita.TestataAllestimentoVendita = ObjFunzioniAllestimentiVendita.RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, KAllestimento)
            ' The allestimento is read through the caller's transaction, and a key of zero or less
            ' means it was not found.
            If TestataAllestimentoDaBollettare.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & KAllestimento)

            Dim NumDDT As String = ""

            'Imposto la data di spedizione come data ordine
            Dim DataOraSpedizioneDDT As DateTime
            ' A DateTime that was never set has year 1 (DateTime.MinValue), so any later year is
            ' taken as a real shipping time; otherwise the current time is used.
            If TestataAllestimentoDaBollettare.DataOraSpedizione.Year > 1 Then
                DataOraSpedizioneDDT = TestataAllestimentoDaBollettare.DataOraSpedizione
            Else
                DataOraSpedizioneDDT = Date.Now
            End If

            'Recupero le righe ddi allestimento
            Dim RigheAll As ArrayList = ObjFunzioniAllestimentiVendita.RecuperaRigheAllestimentoVendita(DBdata, DBdataTran, TestataAllestimentoDaBollettare.Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "", True)


            ' A DDT is created only when the allestimento has rows; with none, ChiaveDDT stays 0
            ' and the DDT lookup further down runs with that key.
            If RigheAll IsNot Nothing AndAlso Not IsDBNull(RigheAll) AndAlso RigheAll.Count > 0 Then
                ' The DDT number comes from the DDTVEN numbering for this causale and is computed
                ' for DataFattura, which also becomes the DDT date.
                NumDDT = ObjFunzioniPegasoWeb.CalcolaNumDoc(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVendita.TipoCausale, CausaleVendita.Codice, DataFattura, "", 0, "", "", Nothing, True, True)
                If NumDDT = "" Then Throw New Exception("er_calcolaNumDocDDTVE")
                'Creo la testata DDT Vendita
                ChiaveDDT = objFunzioniDDTVendita.CreaTestataDDTVendita(DBdata, DBdataTran, NumDDT, DataFattura, codIntestatario, codClieFat, "", CausaleVendita.Codice, ModalitaPagamento, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, TestataAllestimentoDaBollettare.Magazzino, ModalitaConsegna, ModalitaSpedizione, TestataAllestimentoDaBollettare.TotaleColli, TestataAllestimentoDaBollettare.Pallet, DataOraSpedizioneDDT, Vettore, Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, "", ScontoPagamento, BancaCliente, True,
                                                                                TestataAllestimentoDaBollettare.TipoSped, TestataAllestimentoDaBollettare.PesoNetto, TestataAllestimentoDaBollettare.PesoLordo, TestataAllestimentoDaBollettare.PesoPallet, TestataAllestimentoDaBollettare.TotaleVolume, TestataAllestimentoDaBollettare.ColliSfusi, Date.MinValue, TestataAllestimentoDaBollettare.Rotta, TestataAllestimentoDaBollettare.TotaleVolumeTeorico, False, TestataAllestimentoDaBollettare.BlkDDTInFat)
                ' The header takes its transport data (packages, pallets, weights, volumes, route,
                ' shipping type) from the allestimento header, while commercial terms come from
                ' the parameters.
                If ChiaveDDT <= 0 Then Throw New Exception("er_CreaTestataDDTVendita_" & NumDDT)

                'Inserisco le righe

                Dim listaKOrdini As String = ""

                ' Each allestimento row becomes one DDT row, keeping its links to the originating
                ' order row and order, with price, the nine discounts plus ScontoNC, VAT code and
                ' commissions copied as they are.
                For Each RigheOrdine As FunzioniAllestimentiVendita.RigaAllestimento In RigheAll

                    Dim idRigaDDT As Integer = objFunzioniDDTVendita.InserisciRigaDDTVendita(dbDataRead, DBdata, DBdataTran, ChiaveDDT, NumDDT, DataFattura, RigheOrdine.ChiaveRigaOrdine, RigheOrdine.ChiaveOrdine, CausaleVendita.Codice, RigheOrdine.Magazzino, codIntestatario, codClieFat, RigheOrdine.Valuta, RigheOrdine.DataConsegnaRichiesta, RigheOrdine.TipoProdotto, RigheOrdine.TipoRiga, RigheOrdine.Prodotto, RigheOrdine.UnitaMisura, RigheOrdine.Quantita, RigheOrdine.Prezzo, RigheOrdine.Sconto1, RigheOrdine.Sconto2, RigheOrdine.Sconto3, RigheOrdine.Sconto4, RigheOrdine.Sconto5, RigheOrdine.Sconto6, RigheOrdine.Sconto7, RigheOrdine.Sconto8, RigheOrdine.Sconto9, RigheOrdine.ScontoNC, RigheOrdine.Riferimenti, RigheOrdine.DataRiferimenti, RigheOrdine.CodiceIVA, RigheOrdine.Peso, RigheOrdine.Colli, RigheOrdine.Capozona, RigheOrdine.ProvvigioneCapozona, RigheOrdine.Agente, RigheOrdine.ProvvigioneAgente, RigheOrdine.Negozio, RigheOrdine.ProvvigioneNegozio, "", False, RigheOrdine.Promozione, RigheOrdine.DistintaBase, RigheOrdine.Coupon, RigheOrdine.Omaggio, True, True, False, False, True, Nothing, True, RigheOrdine.DescrizioneProdotto, AnagraficaCliFatt.Consorzio, AnagraficaCliFatt.Associazione, AnagraficaClienteInt.AreaManager, True, False, RigheOrdine.KKit, MegaConsorzio, RigheOrdine.Commessa, RigheOrdine.UMVendita, RigheOrdine.QuantitaVendita, RigheOrdine.PrezzoVendita, True)
                    ' A single failed row aborts the whole operation; rows already inserted remain
                    ' in the caller's transaction for the caller to undo.
                    If idRigaDDT <= 0 Then
                        Throw New Exception("er_inserisciRigaDDtVEndita")
                    End If


                    'Recupero la chiave dell'ordine legato all'allestimento/ddt
                    If RigheOrdine.ChiaveOrdine > 0 AndAlso Not (listaKOrdini.Split(",")).Contains(RigheOrdine.ChiaveOrdine) Then
                        ' Order keys of rows tied to an order are appended to a comma-separated
                        ' string after being checked against the keys already in it; the string
                        ' drives the order-note copy below.
                        listaKOrdini &= RigheOrdine.ChiaveOrdine & ","
                    End If
                Next
                'Tolgo l'ultima virgola della lista degli ordini
                If listaKOrdini.EndsWith(",") Then
                    ' The trailing comma is removed; the Split loop below skips empty items
                    ' anyway.
                    listaKOrdini = listaKOrdini.TrimEnd(",")
                End If

                'Aggiorno avanzamento allestimento avanzato/bollettato
                If Not ObjFunzioniAllestimentiVendita.AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita(dbDataRead, DBdata, DBdataTran, TestataAllestimentoDaBollettare.Chiave, ChiaveDDT, DataFattura, False) Then
                    ' This runs once all DDT rows exist and records the new DDT key and date on
                    ' the allestimento; a False result aborts with both keys in the message.
                    Throw New Exception("er_AggiornaAvanzamentoBollettazioneTestataAllestimentoVendita" & "_KALL_" & TestataAllestimentoDaBollettare.Chiave & "_KDDT_" & ChiaveDDT)
                End If

                'recupero il contatore del numero DDTVendita
                ConfNumDocDDTVen = ObjFunzioniPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "DDTVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVendita.TipoCausale, CausaleVendita.Codice).Values(0)
                ' Only the first value of the configuration returned for DDTVEN and this causale
                ' is used; an empty list aborts before the counter is touched.
                If Not ConfNumDocDDTVen.Count > 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_DDTVEN")

                'AGGIORNO IL CONTATORE DDTVEN
                If Not objFunzioniDDTVendita.SettaContatoreNumeroDDTVendita(DBdata, DBdataTran, NumDDT, DataFattura.ToString.Substring(0, 4), ConfNumDocDDTVen) Then Throw New Exception("er_SettaContatoreNumeroDDTVendita")

                'Recupero le note sulla testata dell'allestimento
                Dim ListaNoteAllestimento As ArrayList = ObjFunzioniAllestimentiVendita.RecuperaNoteTestataAllestimentoVendita(dbDataRead, TestataAllestimentoDaBollettare.Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

                If ListaNoteAllestimento Is Nothing Then
                    ' Nothing means the notes could not be read and aborts, while an empty list
                    ' just copies no notes.
                    Throw New Exception("er_RecuperaNoteTestataOrdineVendita" & "_" & TestataAllestimentoDaBollettare.Chiave)
                Else
                    For Each ItemNota As FunzioniCommenti.Nota In ListaNoteAllestimento
                        ' Only notes flagged RIPORTADDTVEN are copied to the DDT header, keeping
                        ' position, topic, expiry, type and the other carry-over flags so later
                        ' documents can apply them again.
                        If CBool(ItemNota.CampiCodice("RIPORTADDTVEN")) Then
                            If Not objFunzioniDDTVendita.InserisciNotaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, ItemNota.pa, CStr(ItemNota.CampiCodice("POSIZIONE")), CBool(ItemNota.CampiCodice("RIPORTADDTVEN")), CStr(ItemNota.CampiCodice("ARGOMENTONOTA")), CInt(ItemNota.CampiCodice("DATASCADENZA")), CInt(ItemNota.CampiCodice("TIPONOTA")), ItemNota.Chiave, ItemNota.CampiCodice("RIPORTAPKLIST"), ItemNota.CampiCodice("RIPORTAFATVEN"), ItemNota.CampiCodice("RIPORTADOCTRA")) Then
                                Throw New Exception("er_InserisciNotaTestataAllestimentoVendita" & "_" & ChiaveDDT)
                            End If
                        End If
                    Next
                End If

                'Copio Note Ordine su DDT
                Dim ListaNoteOrdine As ArrayList = Nothing
                ' Order notes are read once per item of the key list; empty items from the split
                ' are skipped before CInt is applied.
                For Each idOrdine As String In listaKOrdini.Split(",")
                    If Not (idOrdine Is Nothing OrElse idOrdine.Trim = "") Then
                        ListaNoteOrdine = objFunzioniOrdiniVendita.RecuperaNoteTestataOrdineVendita(dbDataRead, CInt(idOrdine), FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

                        If ListaNoteOrdine Is Nothing Then
                            Throw New Exception("er_RecuperaNoteTestataOrdineVendita" & "_" & idOrdine)
                        Else
                            For Each ItemNota As FunzioniCommenti.Nota In ListaNoteOrdine
                                ' An order note is copied only when it is flagged for the DDT and
                                ' not also flagged RIPORTAALLVEN; notes carrying both flags are
                                ' not copied from the order here.
                                If CBool(ItemNota.CampiCodice("RIPORTADDTVEN")) AndAlso Not CBool(ItemNota.CampiCodice("RIPORTAALLVEN")) Then
                                    If Not objFunzioniDDTVendita.InserisciNotaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT, ItemNota.pa, CStr(ItemNota.CampiCodice("POSIZIONE")), CBool(ItemNota.CampiCodice("RIPORTADDTVEN")), CStr(ItemNota.CampiCodice("ARGOMENTONOTA")), CInt(ItemNota.CampiCodice("DATASCADENZA")), CInt(ItemNota.CampiCodice("TIPONOTA")), ItemNota.Chiave, ItemNota.CampiCodice("RIPORTAPKLIST"), ItemNota.CampiCodice("RIPORTAFATVEN"), ItemNota.CampiCodice("RIPORTADOCTRA")) Then
                                        Throw New Exception("er_InserisciNotaTestataAllestimentoVendita" & "_" & ChiaveDDT)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next

                'Aggiungo in tabella riga le commesse di fascia di ritiro
                If Not objFunzioniDDTVendita.AggiungiFasciRitiroADDT(dbDataRead, DBdata, DBdataTran, ChiaveDDT) Then Throw New Exception("er_AggiungiFasciRitiroADDT_" & ChiaveDDT)
            End If

            'Chiave della fattura
            Dim ChiaveFattura As Integer = 0

            'Creo la testata della fattura di vendita
            Dim ConfNumDocFatVen As ArrayList = Nothing
            'Adesso lo posso gestire anche per la prefatttura, con un nuovo flag
            Dim CTipoDoc As String = "FATVEN"
            If PreFattura Then
                ' PREFAT selects a separate document type and numbering configuration from FATVEN.
                CTipoDoc = "PREFAT"
            End If

            'recupero il contatore del documento da generare
            ConfNumDocFatVen = ObjFunzioniPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, CTipoDoc, FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVendita.TipoCausale, CausaleVendita.Codice).Values(0)
            ' As for the DDT, only the first configuration value is used and an empty list aborts.
            If Not ConfNumDocFatVen.Count > 0 Then Throw New Exception("er_recuperaConfNumDocDaCausale_" & CTipoDoc)

            'Ricvo il numero del documento da generare
            If PreFattura Then
                ' For a pre-invoice the number is computed here and replaces the NumeroFattura
                ' argument; for a normal invoice the caller's number is used unchanged.
                NumeroFattura = ObjFunzioniPegasoWeb.CalcolaNumDoc(DBdata, DBdataTran, CTipoDoc, FunzioniAnagrafiche.TipoCausale.Vendita, CausaleVendita.TipoCausale, CausaleVendita.Codice, DataFattura, "", 0, "", "", ConfNumDocFatVen, True, False)
            End If

            'Recupero il DDT
            Dim TestataDDT As FunzioniDDTVendita.TestataDDTVendita = objFunzioniDDTVendita.RecuperaTestataDDTVendita(DBdata, DBdataTran, ChiaveDDT)
            ' The DDT is re-read from the database rather than built from the values above, so the
            ' invoice is made from what was actually stored, and a missing DDT aborts.
            If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & ChiaveDDT)

            'Recupero la lista delle righe del ddt
            Dim RigheDDT As ArrayList = objFunzioniDDTVendita.RecuperaRigheDDTVendita(DBdata, DBdataTran, TestataDDT.Chiave, "", True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, "")
            ' The invoice is created only when the DDT has rows; otherwise ChiaveFattura stays 0
            ' and is passed as is to the update, VAT and counter steps that follow.
            If RigheDDT IsNot Nothing AndAlso Not IsDBNull(RigheDDT) AndAlso RigheDDT.Count > 0 Then

                'Creo la testata fattura da allestimento
                ChiaveFattura = CreaFatturaDaDDTVendita(DBdata, DBdataTran, DBAzienda, DBAziendaTran, dbDataRead, TestataDDT.Chiave, False, NumeroFattura, DataFattura, CausaleVendita.Codice, "", TestataDDT.Descrizione, codIntestatario, codClieFat, IndirizzoClieFatt, rifClieSped, IndirizzoClieSped,
                                                        Valuta, ModalitaPagamento, ModalitaSpedizione, ModalitaConsegna, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, Vettore, Vettore2, False, EsenzioneIva, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, BancaCliente, OrigineMerce, ScontoPagamento, tipoScontoPag, ContattoRifIntestatario, IndirizzoIntestatario, DataDecorrenzaPag, Cambio, Raggruppa, "", "", 0, RifFattEle, FattDaEmettere, DataFattDaEmettere)
                ' The invoice number is put in the message so the log identifies which document
                ' failed.
                If ChiaveFattura <= 0 Then Throw New Exception("er_CreaTestataFatturaVendita_" & NumeroFattura)
            End If
            'AGGIORNO LA TESTATA DELLA FATTURA DI VENDITA. QUESTO AGGIORNAMENTO NON GENERA IVA O SCADENZE (NON CE NE SONO)
            If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, dbDataRead, ChiaveFattura, False, "createstatafatturavenditadaallestimento", True, True, True, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & ChiaveFattura)

            'Ricalcolo l'esenzione IVA
            If Not RicalcolaEsenzioneIVAFatturaVendita(DBdata, DBdataTran, ChiaveFattura, "inserimento") Then
                ' The exemption is recalculated unconditionally; the RicalcolaEsenzioneIVA
                ' parameter is not consulted here.
                Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita" & "_" & ChiaveFattura)
            End If

            'AGGIORNO IL CONTATORE DELLA FATTURA DI VENDITA
            If Not SettaContatoreNumeroFatturaVendita(DBdata, DBdataTran, NumeroFattura, DataFattura.ToString.Substring(0, 4), ConfNumDocFatVen) Then Throw New Exception("ER_SettaContatoreNumeroFatturaVendita")

            ' The invoice counter update is the last step before commit, so the number is advanced
            ' only after the DDT and invoice have been fully built.
            DBAziendaTran.Commit()
            DBAzienda.Close()
            Return ChiaveFattura

        Catch ex As Exception
            ' The error is logged with the current user; the caller's DBdataTran is left
            ' untouched, so undoing DBdata work is up to the caller when -1 comes back.
            Utility.LogRecord(ex, Login.Utente)
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return -1
        Finally
            ' Closes the company connection on every exit path, including the return from the
            ' Catch block.
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

#Region "Fattura Elettronica"


    ''' <summary>
    ''' Verifica le condizioni per cui una fattura può essere abilitata all'invio
    ''' </summary>
    Public Function VerificaAbilitaFattura(ByVal ObjFatVen As FunzioniFattureVendita.TestataFatturaVendita) As stResult
        ' A newly created stResult is the refusal value; only the path below returns stResult.ok.
        Dim result As New stResult

        Try


            ' Any of these six electronic-invoicing states returns the refusal value at once, so
            ' only invoices in other states can reach the accounting check.
            Select Case ObjFatVen.StatoFattElettronica
                Case StatoFatturazioneElettronica.DaInviare, StatoFatturazioneElettronica.ErroreIdentificativo, StatoFatturazioneElettronica.Inviato, StatoFatturazioneElettronica.Verificato, StatoFatturazioneElettronica.Rifiutato, StatoFatturazioneElettronica.InviatoConfermata
                    Return result
            End Select

            ' An invoice already sent to accounting is refused the same way; ok is returned only
            ' for a state outside the list and not yet sent.
            If ObjFatVen.SentContabilita Then
                Return result
            Else
                Return stResult.ok
            End If

        Catch ex As Exception
            ' On an exception the error is logged and stResult.error is returned, which keeps it
            ' apart from a plain refusal.
            Utility.LogRecord(ex, Me.Login.Utente)
            Return stResult.error
        End Try

    End Function

#End Region '/FatturaElettronica

    ''' <summary>
    ''' Creazione di una nota accredito di vendita a partire dalle righe in stato reso del reso commerciale selezionato
    ''' </summary>
    Public Function CreaNotaAccreditoDaResoComm(ByVal KReso As Integer, ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal codIntestatario As String, ByVal codClieFat As String, ByVal indirizzoClieFatt As Integer, ByVal rifClieSped As String, ByVal IndirizzoClieSped As Integer, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal Valuta As String,
                                                         ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String,
                                                         ByVal EsenzioneIva As Integer, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer, ByVal BancaAppoggio As String, ByVal OrigineMerce As String,
                                                         ByVal ScontoPagamento As Decimal, ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal ContattoRifIntestatario As Integer, ByVal IndirizzoIntestatario As Integer, ByVal BancaCliente As String,
                                                         ByVal InserisciNoteElemento As Boolean, ByVal RicalcolaEsenzioneIVA As Boolean, ByVal DataDecorrenzaPag As Integer, ByVal ComportamentoKitMellalia As Boolean, ByVal InserisciDistintaBaseInTabellaDistinta As Boolean, ByVal PreFattura As Boolean, ByVal Raggruppa As RaggrupaRighe, ByVal Origine As String,
                                                         ByVal RiferimentiFatture As String, Optional ByVal RiferimentiDDT As String = Nothing, Optional ByVal DataDDTRiferimento As Integer = 0, Optional ByVal MotivazioneDoc As String = Nothing,
                                                         Optional ByVal Cambio As Decimal = 0, Optional ByVal RifFattEle As String = Nothing, Optional ByVal FattDaEmettere As Boolean = False, Optional ByVal DataFattDaEmettere As Integer = 0) As Integer

        ' Opens its own connections and transaction around the overload that takes them, so
        ' callers pass only document data and get back a key or -1.
        Dim DBAzienda As New OdbcConnection
        Dim DBAziendaTran As OdbcTransaction = Nothing
        ' DBCoreLink uses the same connection string as DBAzienda but gets no transaction, so it
        ' is only closed, never committed or rolled back.
        Dim DBCoreLink As New OdbcConnection
        Dim Chiave As Integer

        Try
            'Creo la connessione all'azienda
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            DBAziendaTran = DBAzienda.BeginTransaction

            'Creo la connessione al core link di proprietà
            DBCoreLink.ConnectionString = Login.DBAziendaString
            DBCoreLink.Open()

            ' Every argument is forwarded unchanged to the overload taking connections, with the
            ' company transaction and the second connection added in front.
            Chiave = Me.CreaNotaAccreditoDaResoComm(DBAzienda, DBAziendaTran, DBCoreLink, KReso, NumeroFattura, DataFattura, codIntestatario, codClieFat, indirizzoClieFatt, rifClieSped, IndirizzoClieSped, CausaleVendita, ModalitaPagamento, Valuta,
                                                  AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2, ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2,
                                                  EsenzioneIva, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce,
                                                  ScontoPagamento, tipoScontoPag, ContattoRifIntestatario, IndirizzoIntestatario, BancaCliente,
                                                  InserisciNoteElemento, RicalcolaEsenzioneIVA, DataDecorrenzaPag, ComportamentoKitMellalia, InserisciDistintaBaseInTabellaDistinta, PreFattura, Raggruppa, Origine,
                                                  RiferimentiFatture, RiferimentiDDT, DataDDTRiferimento, MotivazioneDoc, Cambio, RifFattEle, FattDaEmettere, DataFattDaEmettere)
            ' A key of zero or less is turned into an exception so the Catch block rolls the
            ' company transaction back.
            If Chiave <= 0 Then Throw New Exception("er_CreaNotaAccreditoDaResoComm")

            ' The commit happens only after a positive key has been returned.
            DBAziendaTran.Commit()
            DBAzienda.Close()
            DBCoreLink.Close()
            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback runs only if the transaction was started; the failure is reported to
            ' the caller as -1.
            If DBAziendaTran IsNot Nothing Then DBAziendaTran.Rollback()
            Return -1
        Finally
            ' Both connections are closed on every exit path, whether the method returned a key or
            ' -1.
            If Not DBAzienda.State = ConnectionState.Closed Then DBAzienda.Close()
            If Not DBCoreLink.State = ConnectionState.Closed Then DBCoreLink.Close()
        End Try
    End Function

End Class
