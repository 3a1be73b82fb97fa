' Copies a conto lavoro order into a new order inside one ODBC transaction, and reads a row's
' ReferenzaRiga through overloads that either own or borrow the connection. The public CopiaOrdine
' opens the connections and calls the transactional overload. It commits only when that overload
' returns a positive new order key, and rolls back otherwise. The transactional overload first
' creates the new header from the caller's values plus the original order type. It then copies
' each row with its distinte, user notes and packaging, optionally raising the linked commessa
' detail and creating a linked request. Finally it copies the header notes, updates the header and
' VAT exemption, and sets the order number counter, reporting any failure as -1 after logging it.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniContoLavoro

#Region "COPIA ORDINE"
    ''' <summary>
    ''' Owns both connections and the transaction. DBData carries the transaction that the copy's
    ''' writes receive. DBDataWrite is opened without a transaction and is handed to the overload as
    ''' its dbDataRead argument. Returns the new order key, or -1 when anything fails.
    ''' </summary>
    Public Function CopiaOrdine(ByVal ChiaveOrdineOriginale As Integer, ByVal NumeroOrdine As String,
                                      ByVal DataOrdine As Integer, ByVal Fornitore As String, ByVal Causale As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String,
                                      ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal IndirizzoPartenza As String, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer,
                                      ByVal Riferimenti As String, ByVal OpzioneIBAN As Boolean, ByVal Banca As String, ByVal FaseLavorazione As String, ByVal Magazzino As String, ByVal MagazzinoImpegnoComponenti As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer,
                                      ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer, ByVal ListaChiaviRigheOrdineInTransito As String,
                                      ByVal AbilitaCreazioneListini As Boolean,
                                      ByVal AbilitaInsAutocomponentiInCommessa As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean _
                                      , ByVal Imballi As String, ByVal ContrattoRiferimento As Integer,
                                      ByVal DataDecorrenzaPagamento As Integer _
                                      ) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Dim DBDataWrite As New OdbcConnection 'x poter scrivere con chiave reg appena scritta in stessa tabella e finestra
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Because the transaction already exists at this point, a failure while opening
            ' DBDataWrite still reaches the Catch with DBDataTran set, and is rolled back there.
            DBDataTran = DBData.BeginTransaction

            DBDataWrite.ConnectionString = Login.DBAziendaString
            DBDataWrite.Open()

            ' DBDataWrite goes into the dbDataRead slot, and DBData with its transaction into the
            ' write slots. Every header and option value is passed through unchanged.
            Dim CopiaOK As Integer = CopiaOrdine(DBDataWrite, DBData, DBDataTran, ChiaveOrdineOriginale, NumeroOrdine, DataOrdine, Fornitore, Causale, ModalitaConsegna, ModalitaSpedizione,
                                                 ModalitaPagamento, Valuta, Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato,
                                                 Riferimenti, OpzioneIBAN, Banca, FaseLavorazione, Magazzino, MagazzinoImpegnoComponenti, DataConsegnaRichiesta, DataConsegnaConfermata,
                                                 ContattoRifFornitore, ContattoRifSpedizione, ListaChiaviRigheOrdineInTransito,
                                                 AbilitaCreazioneListini, AbilitaInsAutocomponentiInCommessa, AbilitaInsAutoNoteDettagliProdotto _
                                                 , ControllaSeSommareRigheOrdine, Imballi, ContrattoRiferimento, DataDecorrenzaPagamento)
            ' The overload reports failure as -1 instead of throwing. A non-positive key is
            ' therefore turned into an exception here, so that the single rollback path in the
            ' Catch runs. Commit happens only for a positive key.
            If CopiaOK <= 0 Then
                Throw New Exception("er_CopiaOrdine")
            Else
                DBDataTran.Commit()

                DBData.Close()
                DBDataWrite.Close()

                Return CopiaOK
            End If
        Catch ex As Exception
            ' DBDataTran is still Nothing only when opening DBData or beginning the transaction
            ' failed, so in that case there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Closes whatever an early failure left open. On success both connections are already
            ' closed and these checks skip them.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataWrite.State <> ConnectionState.Closed Then DBDataWrite.Close()
        End Try
    End Function

    ''' <summary>
    ''' Performs the whole copy on connections supplied by the caller and never commits or rolls
    ''' back. On any exception it logs and returns -1, and the caller must roll back DBdataTran.
    ''' Header values come from the parameters, except the order type, which is taken from the
    ''' original order.
    ''' </summary>
    Public Function CopiaOrdine(ByRef dbDataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                      ByVal ChiaveOrdineOriginale As Integer, ByVal NumeroOrdine As String,
                                      ByVal DataOrdine As Integer, ByVal Fornitore As String, ByVal Causale As String, ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String,
                                      ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal IndirizzoPartenza As String, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer,
                                      ByVal Riferimenti As String, ByVal OpzioneIBAN As Boolean, ByVal Banca As String, ByVal FaseLavorazione As String, ByVal Magazzino As String, ByVal MagazzinoImpegnoComponenti As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer,
                                      ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer, ByVal ListaChiaviRigheOrdineInTransito As String,
                                      ByVal AbilitaCreazioneListini As Boolean,
                                      ByVal AbilitaInsAutocomponentiInCommessa As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean _
                                      , ByVal Imballi As String, ByVal ContrattoRiferimento As Integer,
                                      ByVal DataDecorrenzaPagamento As Integer _
                              ) As Integer
        'dbDataRead è x leggere per non limitare dei letti in DIRECT_WRITE rispetto alla write. cmq nella stessa transaction
        'sia la write che la read
        Try
            ' Every call on f_lavoro and f_Richieste below receives DBdata and DBdataTran.
            ' f_Prodotti is read only through dbDataRead.
            Dim f_lavoro As New FunzioniCommessa(Login)
            Dim f_Richieste As New FunzioniRichieste(Login)
            Dim f_Prodotti As New FunzioniProdotti(Login)
            Dim DatiImpostazioni As Dictionary(Of String, String) = Utility.GetParameters("GestionePegasoweb", "CICLOPASSIVO", True)

            Dim StatoApprovazione As StatoApprovazioneDoc = StatoApprovazioneDoc.Vuoto
            ' Approval is requested only when the CICLOPASSIVO setting USAAPPROVAZIONEDOC is
            ' present, non-blank and parses as True. Text that Boolean.Parse does not accept, such
            ' as yes, throws, and the whole copy returns -1.
            If DatiImpostazioni.ContainsKey("USAAPPROVAZIONEDOC") AndAlso (DatiImpostazioni("USAAPPROVAZIONEDOC") IsNot Nothing AndAlso DatiImpostazioni("USAAPPROVAZIONEDOC").Trim <> "") AndAlso Boolean.Parse(DatiImpostazioni("USAAPPROVAZIONEDOC")) Then
                StatoApprovazione = StatoApprovazioneDoc.InApprovazione
            End If

            Dim VecchioOrdine As TestataOrdineContoLavoro
            Dim ChiaveNuovaOrdine As Integer

            'Recupero dati ordine originale
            VecchioOrdine = RecuperaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdineOriginale)
            ' A header key of zero or less means the original order could not be read, so nothing
            ' is written.
            If VecchioOrdine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineContoLavoro_" & ChiaveOrdineOriginale)
            End If

            '******* SCRITTURA NUOVO ORDINE *******

            ChiaveNuovaOrdine = CreaTestataOrdineContoLavoro(DBdata, DBdataTran, NumeroOrdine, DataOrdine, VecchioOrdine.TipoOrdine, Fornitore, Causale, Valuta, ModalitaSpedizione,
                                                             ModalitaConsegna, ModalitaPagamento, Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, Riferimenti, OpzioneIBAN,
                                                             Banca, FaseLavorazione, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, Imballi, ContrattoRiferimento _
                                                             , StatoApprovazione _
                                                             , DataDecorrenzaPagamento _
                                                            )
            ' The new header takes TipoOrdine from the original and everything else from the
            ' parameters. StatoApprovazione is InApprovazione or Vuoto, as decided above.
            If ChiaveNuovaOrdine <= 0 Then
                Throw New Exception("er_CreaNuovaOrdineDaRigheInTransito")
            End If


            ' The original rows are read inside the same transaction, with notes returned as
            ' TextBox text. Each row is recreated under ChiaveNuovaOrdine together with its
            ' distinte, notes and packaging.
            Dim ListaRigheOrdine As ArrayList = RecuperaRigheOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdineOriginale, True, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            For Each RigaOrdineIN As RigaOrdineContoLavoro In ListaRigheOrdine
                Dim CodiceFornitore As String = ""
                Dim f_listini As New FunzioniListini(Login)
                Dim prodottoRiga As String = ""
                Dim TipoRiga As String = ""
                ' The row type decides which argument carries the row's Prodotto into the VAT
                ' lookup. A ProdottoCodice row passes it as the product, an Attrezzatura row
                ' passes it as the type, and any other row type passes both as empty.
                Select Case RigaOrdineIN.TipoRiga
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoCodice
                        prodottoRiga = RigaOrdineIN.Prodotto
                    Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Attrezzatura
                        TipoRiga = RigaOrdineIN.Prodotto
                End Select
                ' The lookup uses the new order's Fornitore with the purchase causale type. Its
                ' trimmed Codice becomes the CodiceFornitore stored on the new row, and is empty
                ' when the result has no code.
                Dim AssoggettamentoIva As FunzioniAnagrafiche.AssoggettamentoFiscale = f_listini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, Fornitore, prodottoRiga, TipoRiga, 0, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
                CodiceFornitore = (AssoggettamentoIva.Codice & "").Trim
                Dim ChiaveNuovaRigaOrdine As Integer = 0
                ' With AbilitaInsAutocomponentiInCommessa on, the row is inserted and then tied to
                ' the commessa through the original row's request link. Otherwise only the row
                ' itself is inserted.
                If AbilitaInsAutocomponentiInCommessa Then
                    Dim Linea As String = ""
                    If RigaOrdineIN.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoCodice Then
                        ' The production line is looked up for external production using the
                        ' original row's Fornitore, not the new order's, and only for
                        ' ProdottoCodice rows. Otherwise Linea stays empty; it is later stored on
                        ' the new request link.
                        Dim Approvigionamento As FunzioniProdotti.ApprovigionamentoProdotto = f_Prodotti.RecuperaApprovigionamentoProdotto(dbDataRead, RigaOrdineIN.Prodotto, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna, RigaOrdineIN.Fornitore)
                        If (Approvigionamento.LineaProduzione & "").Trim <> "" Then
                            Linea = (Approvigionamento.LineaProduzione & "").Trim
                        End If
                    End If
                    ' Every row field is copied from the original except four: the new header key,
                    ' the commitment warehouse from the parameter, the computed CodiceFornitore,
                    ' and an insertion date built from today's date as a yyyyMMdd integer.
                    ChiaveNuovaRigaOrdine = InserisciRigaOrdineContoLavoro(dbDataRead, DBdata, DBdataTran, ChiaveNuovaOrdine, MagazzinoImpegnoComponenti,
                                                             RigaOrdineIN.DataConsegnaRichiesta, RigaOrdineIN.DataConsegnaConfermata, CInt(Date.Now.ToString("yyyyMMdd")), RigaOrdineIN.Prodotto, RigaOrdineIN.UnitaMisura, RigaOrdineIN.Quantita, RigaOrdineIN.Prezzo,
                                                             RigaOrdineIN.Sconto1, RigaOrdineIN.Sconto2, RigaOrdineIN.Sconto3, RigaOrdineIN.Sconto4, RigaOrdineIN.Sconto5, RigaOrdineIN.Sconto6, RigaOrdineIN.Sconto7, RigaOrdineIN.Sconto8, RigaOrdineIN.Sconto9, RigaOrdineIN.ConfermaPrz, RigaOrdineIN.Riferimenti, RigaOrdineIN.DataRiferimenti, RigaOrdineIN.CodiceCommessa, RigaOrdineIN.CreaComponenteInCommessa,
                                                             RigaOrdineIN.VoceDiCosto, RigaOrdineIN.LineaProduzione, 0, 0, "", TipoNotaRigaOrdineContoLavoro.Utente, False, False, False, False, False, False, False _
                                                             , RigaOrdineIN.FaseLavorazione, RigaOrdineIN.DescProdotto, RigaOrdineIN.TipoRiga, RigaOrdineIN.Magazzino, 0, 0, CodiceFornitore, RigaOrdineIN.CentroDiCosto, False _
                                                             )

                    ' A key of zero or less aborts the copy before any link, distinta, note or
                    ' packaging is written for this row.
                    If ChiaveNuovaRigaOrdine <= 0 Then
                        Throw New Exception("er_InserisciRigaOrdineContoLavoro")
                    End If

                    ' Stays as constructed unless a matching link is found below. Its Chiave then
                    ' decides whether a new request and the automatic notes are created.
                    Dim RigaCommessaCliente As New FunzioniCommessa.DettaglioRigaCommessa

                    ' Links are looked up by the original row and order keys. Because of Exit For,
                    ' only the first link whose row key matches and whose request key is positive
                    ' is used.
                    Dim ListaLegamiRichiesteOByRigheOrdine As ArrayList = f_Richieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, RigaOrdineIN.Chiave, RigaOrdineIN.ChiaveOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro)
                    For Each LegameIn As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaLegamiRichiesteOByRigheOrdine
                        If LegameIn.ChiaveRigaOrdine = RigaOrdineIN.Chiave AndAlso LegameIn.ChiaveRichiesta > 0 Then
                            Dim RichiestaOriginale As FunzioniRichieste.Richiesta = f_Richieste.RecuperaRichiesta(DBdata, DBdataTran, LegameIn.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            ' Each step of the chain, from link to request to commessa detail,
                            ' must resolve to a positive key, or the copy aborts with an error
                            ' naming the key that failed.
                            If RichiestaOriginale.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRichiesta_" & LegameIn.ChiaveRichiesta)
                            End If
                            RigaCommessaCliente = f_lavoro.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, RichiestaOriginale.ChiaveDettaglioRigaCommessa)
                            If RigaCommessaCliente.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & RichiestaOriginale.ChiaveDettaglioRigaCommessa)
                            End If
                            ' The commessa detail quantity grows by the copied row's quantity,
                            ' keeping Prodotto and Recupero unchanged. For example, a detail at 10
                            ' with a copied row of 4 is saved as 14.
                            If f_lavoro.ModificaDettaglioRigaCommessa(DBdata, DBdataTran, RigaCommessaCliente.Chiave, RigaCommessaCliente.Prodotto, RigaCommessaCliente.Quantita + RigaOrdineIN.Quantita, RigaCommessaCliente.Recupero) = False Then
                                Throw New Exception("er_COPIA_ModificaDettaglioRigaCommessa_key_" & RigaCommessaCliente.Chiave)
                            End If
                            Exit For
                        End If
                    Next
                    ' A positive Chiave here means a link was followed above. Rows without a
                    ' usable link get no request and no automatic notes.
                    If RigaCommessaCliente.Chiave > 0 Then
                        'Creo richiesta di acquisto su riga ordine legata alla richiesta cliente
                        Dim KeyRichiesta As Integer = f_Richieste.InserisciRichiestaDaCommessa(DBdata, DBdataTran, RigaCommessaCliente.Prodotto, RigaCommessaCliente.UnitaMisura, RigaOrdineIN.Quantita, RigaCommessaCliente.Chiave, RigaOrdineIN.CodiceCommessa, "Creata Aut. Da Ordine Conto Lavoro")
                        If KeyRichiesta <= 0 Then
                            Throw New Exception("er_InserisciRichiesta_Prodotto_" & RigaCommessaCliente.Prodotto)
                        End If
                        If f_Richieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, KeyRichiesta, ChiaveNuovaOrdine, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, ChiaveNuovaRigaOrdine, RigaOrdineIN.Quantita, Linea, RigaOrdineIN.DataConsegnaRichiesta, 0, TelnoVan.TelnoVan.TipoDDT.Fornitore, 0, 0, TelnoVan.TelnoVan.TipoFattura.PassivaFornitore, 0) = False Then
                            Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami_keyRichiesta_" & KeyRichiesta)
                        End If
                        ' Two automatic notes are added. Automatica1 holds the detail's
                        ' CodiceCompleto. Automatica2 holds a sentence with the quantity, the
                        ' current user's description, today's date as dd/MM/yyyy and the same
                        ' code.
                        Dim TestoNota As String = RigaCommessaCliente.CodiceCompleto
                        If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveNuovaRigaOrdine, ChiaveNuovaOrdine, TestoNota, TipoNotaRigaOrdineContoLavoro.Automatica1, False, False) = False Then
                            Throw New Exception("er_InserisciNotaRigaOrdine_keyOrdine_" & ChiaveNuovaOrdine)
                        End If
                        'nota testo automatico per acquisto componente
                        TestoNota = "Richiesta di " & RigaOrdineIN.Quantita & " pezzi fatta da " & Login.DescrizioneUtente & " il " & Date.Now.ToString("dd/MM/yyyy") & " per il componente " & RigaCommessaCliente.CodiceCompleto
                        If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveNuovaRigaOrdine, ChiaveNuovaOrdine, TestoNota, TipoNotaRigaOrdineContoLavoro.Automatica2, False, False) = False Then
                            Throw New Exception("er_InserisciNotaRigaOrdine_KOrdine" & ChiaveNuovaOrdine)
                        End If
                    End If
                Else
                    ' Same insertion with the same arguments as in the commessa branch, but with
                    ' no request, link or automatic note afterwards.
                    ChiaveNuovaRigaOrdine = InserisciRigaOrdineContoLavoro(dbDataRead, DBdata, DBdataTran, ChiaveNuovaOrdine, MagazzinoImpegnoComponenti,
                                                         RigaOrdineIN.DataConsegnaRichiesta, RigaOrdineIN.DataConsegnaConfermata, CInt(Date.Now.ToString("yyyyMMdd")), RigaOrdineIN.Prodotto, RigaOrdineIN.UnitaMisura, RigaOrdineIN.Quantita, RigaOrdineIN.Prezzo,
                                                         RigaOrdineIN.Sconto1, RigaOrdineIN.Sconto2, RigaOrdineIN.Sconto3, RigaOrdineIN.Sconto4, RigaOrdineIN.Sconto5, RigaOrdineIN.Sconto6, RigaOrdineIN.Sconto7, RigaOrdineIN.Sconto8, RigaOrdineIN.Sconto9, RigaOrdineIN.ConfermaPrz, RigaOrdineIN.Riferimenti, RigaOrdineIN.DataRiferimenti, RigaOrdineIN.CodiceCommessa, RigaOrdineIN.CreaComponenteInCommessa,
                                                         RigaOrdineIN.VoceDiCosto, RigaOrdineIN.LineaProduzione, 0, 0, "", TipoNotaRigaOrdineContoLavoro.Utente, False, False, False, False, False, False, False _
                                                         , RigaOrdineIN.FaseLavorazione, RigaOrdineIN.DescProdotto, RigaOrdineIN.TipoRiga, RigaOrdineIN.Magazzino, 0, 0, CodiceFornitore, RigaOrdineIN.CentroDiCosto, False _
                                                         )

                    If ChiaveNuovaRigaOrdine <= 0 Then
                        Throw New Exception("er_InserisciRigaOrdineContoLavoro")
                    End If
                End If
                ' Distinte are copied for every order type except Manutenzione.
                ' FatturaAccompagnataImp is True only for Lavorazione orders, so any other
                ' non-Manutenzione type copies its distinte with False.
                If VecchioOrdine.TipoOrdine <> TipoOrdineContoLavoroAAA.Manutenzione Then
                    Dim FatturaAccompagnataImp As Boolean = False
                    If VecchioOrdine.TipoOrdine = TipoOrdineContoLavoroAAA.Lavorazione Then
                        FatturaAccompagnataImp = True
                    End If
                    ' Each distinta line keeps its product, unit, needed quantity, commessa,
                    ' warehouse and commitment expiry. The production line, however, is taken from
                    ' the parent row.
                    For Each DistintaOut As DistintaRigaOrdineContoLavoro In RigaOrdineIN.DistinteRiga
                        If Not InserisciDistintaRigaOrdineContoLavoro(dbDataRead, DBdata, DBdataTran, ChiaveNuovaOrdine, ChiaveNuovaRigaOrdine, DistintaOut.Prodotto, DistintaOut.UnitaMisura,
                                                                  DistintaOut.QuantitaNecessaria, DistintaOut.CodiceCommessa, DistintaOut.Magazzino, RigaOrdineIN.LineaProduzione, DistintaOut.DataScadenzaImpegno,
                                                                  FatturaAccompagnataImp) Then
                            Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro")
                        End If
                    Next
                End If
                'nota da in entrata creo corrispondente in uscita
                For Each NotaRigaOrdine As FunzioniCommenti.Nota In RigaOrdineIN.ListaNote
                    ' Only Utente notes are copied. Their text passes through ValidateString with
                    ' MatchType.Testo and keeps its RIPORTASUORDINE flag; notes of any other type
                    ' on the original row are not carried over.
                    If NotaRigaOrdine.CampiCodice!TIPONOTA = FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente Then
                        If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveNuovaRigaOrdine, ChiaveNuovaOrdine, Utility.ValidateString(NotaRigaOrdine.Nota, TelnoVan.TelnoVan.MatchType.Testo), FunzioniOrdiniContoLavoro.TipoNotaRigaOrdineContoLavoro.Utente, CBool(NotaRigaOrdine.CampiCodice!RIPORTASUORDINE), False) Then
                            Throw New Exception("er_InserisciNotaRigaOrdine")
                        End If
                    End If
                Next

                ' Packaging is read by the original row key. Nothing signals a read failure and
                ' aborts the copy, while an empty list just means there is no packaging to copy.
                Dim imballiRigaOrdine As ArrayList = RecuperaImballiRigaOrdine(DBdata, DBdataTran, RigaOrdineIN.Chiave)
                If imballiRigaOrdine Is Nothing Then Throw New Exception("er_RecuperaImballiRigaOrdine_" & RigaOrdineIN.Chiave)

                ' Each packaging record is written under the new row and order keys with all its
                ' codes, quantities and rounding multiple. A non-positive result aborts the copy.
                For Each oImballo As ImballoRigaOrdine In imballiRigaOrdine
                    If InserisciImballoRigaOrdine_Dati(DBdata, DBdataTran, ChiaveNuovaRigaOrdine, ChiaveNuovaOrdine, oImballo.ChiaveImballo, oImballo.CodiceGruppoImballi,
                                                       oImballo.CodiceComponente, oImballo.QuantitaImballi, oImballo.CapacitaImballo, oImballo.QuantitaAssegnata,
                                                       oImballo.ScaricoComponente, oImballo.MultiploArrotondamento, oImballo.TipoComponente) <= 0 Then
                        Throw New Exception("er_InserisciImballoRigaOrdine_Dati_CopiaOrdine")
                    End If
                Next
            Next

            ' Header notes are read from the original order with every note category included, as
            ' TextBox text.
            Dim ListaNoteTestata As ArrayList = RecuperaNoteTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveOrdineOriginale, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
            For Each NotaTestata As FunzioniCommenti.Nota In ListaNoteTestata
                ' Header notes of type RiportataDaCausale are skipped. Every other note is
                ' recreated with its position, order flag, topic, expiry, type and original
                ' Chiave.
                If NotaTestata.CampiCodice!TIPONOTA = FunzioniCommenti.TipoNota.RiportataDaCausale Then
                    Continue For
                End If

                Dim FatturaAccomp As Boolean = False
                ' TIPIDOCUMENTO is checked by substring. Containing DDTFORNITORE sets
                ' FatturaAccomp, and containing FATTURAFORNITORE sets FatturaImm, so a value
                ' naming both sets both flags. A blank or DBNull value sets neither.
                If (NotaTestata.CampiCodice.Item("TIPIDOCUMENTO") & "").trim <> "" AndAlso NotaTestata.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("DDTFORNITORE") <> -1 Then
                    FatturaAccomp = True
                End If
                Dim FatturaImm As Boolean = False
                If (NotaTestata.CampiCodice.Item("TIPIDOCUMENTO") & "").trim <> "" AndAlso NotaTestata.CampiCodice.Item("TIPIDOCUMENTO").ToString.IndexOf("FATTURAFORNITORE") <> -1 Then
                    FatturaImm = True
                End If

                If Not InserisciNotaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveNuovaOrdine, NotaTestata.Nota, CStr(NotaTestata.CampiCodice.Item("POSIZIONE")), CBool(NotaTestata.CampiCodice.Item("ORDINE")),
                                                             CStr(NotaTestata.CampiCodice.Item("ARGOMENTONOTA")), CInt(NotaTestata.CampiCodice.Item("DATASCADENZA")), CType(NotaTestata.CampiCodice.Item("TIPONOTA"), FunzioniCommenti.TipoNota), False, NotaTestata.Chiave _
                                                             , FatturaImm _
                                                             , FatturaAccomp _
                                                             ) Then
                    Throw New Exception("er_InserisciNotaRigaOrdine")
                End If
            Next

            ' Both steps run only after every row, distinta, note and packaging record of the new
            ' order has been written. A False from either aborts the copy.
            If Not AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, ChiaveNuovaOrdine, False, False, False) Then
                Throw New Exception("er_AggiornaTestataOrdineContoLavoro")
            End If
            If Not RicalcolaEsenzioneIVA(DBdata, DBdataTran, ChiaveNuovaOrdine) Then
                Throw New Exception("er_RicalcolaEsenzioneIVA_" & ChiaveNuovaOrdine)
            End If

            'Recupero numero corrente x settare poi contatore in caso di numero disponibile nelle formule
            Dim f_Anagra As New FunzioniAnagrafiche(Login)
            ' The causale is read through dbDataRead without the transaction. A blank Codice means
            ' it was not found.
            Dim CausaleOrdineAcq As FunzioniAnagrafiche.CausaleAcquisto = f_Anagra.RecuperaCausaleAcquisto(dbDataRead, Causale)
            If (CausaleOrdineAcq.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)
            End If
            Dim f_Pegasoweb As New FunzioniPegasoWeb(Login)
            ' Only the first value returned for the ORDTER document configuration is used. A list
            ' with no entries aborts the copy just below.
            Dim ListaCausaliDDT As ArrayList = f_Pegasoweb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDTER", FunzioniAnagrafiche.TipoCausale.Acquisto, CausaleOrdineAcq.TipoCausale, CausaleOrdineAcq.Codice).Values(0)
            If ListaCausaliDDT.Count <= 0 Then
                Throw New Exception("er_recuperaConfNumDocDaCausale_ORDTER")
            End If
            ' The counter year is the first four characters of DataOrdine as text, so an
            ' eight-digit yyyyMMdd value yields its year. A DataOrdine with fewer than four digits
            ' makes Substring throw, and the copy returns -1.
            If Not SettaContatoreNumeroOrdineContoLavoro(DBdata, DBdataTran, NumeroOrdine, CInt(DataOrdine.ToString.Substring(0, 4)), ListaCausaliDDT) Then
                Throw New Exception("er_SettaContatoreNumeroOrdineContoLavoro")
            End If
            Return ChiaveNuovaOrdine
        Catch ex As Exception
            ' No rollback happens here because the transaction belongs to the caller, which must
            ' roll back when it receives -1.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region

#Region "Stato dell'ordine e funzioni legate"
    ''' <summary>
    ''' Builds a ReferenzaRiga from the row the enumerator currently points at, so MoveNext must
    ''' already have returned True. Each column is converted with CInt, CStr or CDec. A DBNull or
    ''' missing column throws, which is logged, and the result becomes Nothing.
    ''' </summary>
    Private Function RiempiStrutturaReferenzaRiga(ByVal RigheDati As IEnumerator) As ReferenzaRiga
        Try
            Dim NewReferenzaRiga As New ReferenzaRiga
            NewReferenzaRiga.Chiave = CInt(RigheDati.Current("CHIAVE"))
            NewReferenzaRiga.ChiaveOrdine = CInt(RigheDati.Current("CHIAVEORDINE"))
            NewReferenzaRiga.ChiaveRigaOrdine = CInt(RigheDati.Current("CHIAVERIGAORDINE"))
            NewReferenzaRiga.CodiceReferenza = CStr(RigheDati.Current("CODEREFPROD"))
            NewReferenzaRiga.DescrizioneReferenza = CStr(RigheDati.Current("DESCREFPROD"))
            NewReferenzaRiga.UM = CStr(RigheDati.Current("UM"))
            NewReferenzaRiga.RapportoUM = CDec(RigheDati.Current("RAPPORTOUM"))
            NewReferenzaRiga.Etichette = CStr(RigheDati.Current("ETICHETTE"))
            NewReferenzaRiga.DescrizioneAggiuntiva = CStr(RigheDati.Current("DESCRIZIONEAGGIUNTIVA"))

            Return NewReferenzaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and reads through the overload that takes a connection, a
    ''' transaction and a key, passing no transaction. Any failure is logged and returns Nothing,
    ''' and the Finally block closes the connection if it is still open.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByVal ChiaveRigaOrdine As Integer) As ReferenzaRiga
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()

            Dim NewReferenzaRiga As ReferenzaRiga = RecuperaReferenzaRiga(DbData, Nothing, ChiaveRigaOrdine)

            DbData.Close()

            Return NewReferenzaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads on the caller's open connection without a transaction, leaving opening and closing the
    ''' connection to the caller. Failures are logged and return Nothing.
    ''' </summary>
    Public Function RecuperaReferenzaRiga(ByRef DBdata As OdbcConnection, ByVal ChiaveRigaOrdine As Integer) As ReferenzaRiga
        Try
            Dim NewReferenzaRiga As ReferenzaRiga = RecuperaReferenzaRiga(DBdata, Nothing, ChiaveRigaOrdine)

            Return NewReferenzaRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
