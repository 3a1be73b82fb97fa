' Turns a customer's pending transit rows into sales fitting headers and rows inside the caller's
' ODBC transaction, reporting success as a Boolean. There are two passes. Rows linked to a sales
' order are grouped into one header per order. All rows without an order go into a single shared
' header. After both passes it accumulates packaging quantities per header and writes them as
' weight, volume and pallet records. Lookup tables live across both passes and tie the steps
' together: order to header, header to earliest ship date, header to packaging totals, and the
' negative-stock tables.
Imports System.Collections.Generic
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.HttpServerUtility
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Net.Mail

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Crea gli allestimenti in transito (è necessario verificare che l'utente possa lavorare), partendo dalle righe in transito.
    ''' </summary>
    Public Function CreaAllestimentiDaRigheInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, Intestatario As String, ByRef AllestimentiCreati As ArrayList) As Boolean

        ' Second connection, opened on the company database outside the caller's transaction. It
        ' is used for the negative-stock checks, reading order notes, weight conversion and some
        ' arguments of the packing-list calls. It is closed on both the success path and the
        ' failure path.
        Dim MyDBData As New System.Data.Odbc.OdbcConnection

        ' Every failure below is raised as an exception whose message is an error code. The Catch
        ' logs it and returns False. Nothing here commits or rolls back DBdataTran, so the caller
        ' decides what happens to the work already done in the transaction.
        Try
            Dim FunzionidiVendita As New FunzioniOrdiniVendita(Me.Login)
            Dim FunzioniAnagrafica As New FunzioniAnagrafiche(Me.Login)
            Dim FunzioniPW As New FunzioniPegasoWeb(Me.Login)
            Dim FunzioniProdotto As New FunzioniProdotti(Me.Login)
            Dim fPkL As New FunzioniPackingList(Me.Login)

            ' Function parameters for the fitting module drive two options further down: automatic
            ' shipping dates (CALCOLA_AUTO_DATA_SPED) and negative-stock notifications
            ' (TIPONOTIFICANEGATIVI).
            Dim ParametriFunzione As Dictionary(Of String, String) = Utility.GetParameters("GestioneAllestimentiVendita", "", True)

            Dim impostaDataSpedizioneAutomatica As Boolean
            ' The parameter must be present and parse as a Boolean. Boolean.TryParse accepts
            ' "true"/"false" in any letter case, with surrounding spaces trimmed first. A missing
            ' or unparsable value such as "1" or "si" leaves the option off.
            If Not (ParametriFunzione.ContainsKey("CALCOLA_AUTO_DATA_SPED") AndAlso Boolean.TryParse(ParametriFunzione.Item("CALCOLA_AUTO_DATA_SPED").Trim, impostaDataSpedizioneAutomatica)) Then
                impostaDataSpedizioneAutomatica = False
            End If

            'Se ho più valuta di imballaggio determino quali prodotti devo scalare dalle giacenze
            Dim GiacProdAMagazzino_raggr As New FunzioniMagazzino.GiacenzaProdottoAMagazzino
            Dim GiacProdAMagazzino_norm As New FunzioniMagazzino.GiacenzaProdottoAMagazzino

            'Elenco dei negativi. IN NUOVO SISTEMA regstrerò i negativi direttamente nella tabella ALLESTIMENTO
            Dim Negativi As New Hashtable
            ' Negativi, QntInAllestimento and QntNegativiInAllestimento are only passed to
            ' VerificaNegativo. They are never cleared, so the running quantities they hold carry
            ' over from the order pass into the order-less pass.
            Dim QntInAllestimento As New Hashtable
            Dim QntNegativiInAllestimento As New Hashtable

            'Se le date di consegna di un allestimento sono differenti, allora la prima viene riportata sulla testata
            Dim DateAllestimento As New Generic.Dictionary(Of Integer, DateTime)

            'Riga allestimento in transito e corrispondente riga su allestimento
            Dim RigheTransitoAgg As New Hashtable

            ' Comma-terminated list of order keys already met. For example, after orders 12 and 7
            ' it reads "12,7,". Splitting that gives "12", "7" and an empty entry, so a repeated
            ' 12 is not appended twice.
            Dim RigheNoOrdineAgg As String = ""

            MyDBData.ConnectionString = Me.Login.DBAziendaString
            MyDBData.Open()

            ' Product type that marks packaging components. It defaults to "IM" and is replaced by
            ' the company parameter TIPOPRODOTTIIMBALLO only when that parameter is non-blank.
            Dim TipoProdottiImballaggio As String = "IM"
            If Me.Login.ParametriAziendali.ContainsKey("TIPOPRODOTTIIMBALLO") AndAlso (Login.ParametriAziendali.Item("TIPOPRODOTTIIMBALLO") & "").trim <> "" Then
                TipoProdottiImballaggio = Login.ParametriAziendali.Item("TIPOPRODOTTIIMBALLO")
            End If

            ' Cache of packaging products keyed by trimmed component code, so each code is read
            ' from the database once per call. The final pallet loop relies on it containing every
            ' code that appears in TotalePrezzoLordo.
            Dim ProdottiPerControllo As New Generic.Dictionary(Of String, FunzioniProdotti.Prodotto) ' Dizionario contenente i prodotti da recuperare
            ' Maps a fitting header key to a second map from packaging component code to summed
            ' packaging quantity. Despite the name, the values are quantities: they are later
            ' passed as the quantity argument to InserisciPesiVolumiPallet.
            Dim TotalePrezzoLordo As New Generic.Dictionary(Of Integer, Generic.Dictionary(Of String, Decimal))
            Dim ImballiRighe As ArrayList = Nothing
            Dim infoImballo As New ImballoRigaAllestimento
            Dim Prodotto As New FunzioniProdotti.Prodotto
            ' Maps an order key to the fitting header created for it. All transit rows of the same
            ' order therefore land in one header.
            Dim ChiaveOrdineChiaveRigaOrdine As New Hashtable
            ' Keys of headers created in the order-less pass. Its first entry decides that every
            ' later order-less row joins that same header.
            Dim ChiaviRigheAllestimentoNuove As New ArrayList 'Elenco delle righe-allestimento create

            'Recupero le righe in transito da allestire 
            Dim ArrayTransitoControllate = RecuperaRigheAllestimentoInTransitoConOrd(DBdata, DBdataTran, Intestatario, 0)
            ' Both row sets are read before anything is deleted or created. The second set holds
            ' rows not tied to any order and is handled only after the order pass finishes.
            Dim ArrayTransitoNoOrdineControllate = RecuperaRigheAllestimentoInTransitoNoOrd(DBdata, DBdataTran, Intestatario, 0)

            If ArrayTransitoControllate IsNot Nothing AndAlso ArrayTransitoControllate IsNot DBNull.Value AndAlso ArrayTransitoControllate.Count > 0 Then

                For Each rigaTran As RigaAllestimentoInTransito In ArrayTransitoControllate

                    ' Elimino la riga in transito allestimento
                    If Not EliminaRigaAllestimentoInTransito(DBdata, DBdataTran, rigaTran, True, False) Then
                        Throw New Exception("er_EliminaRigaAllestimentoInTransito")
                    End If

                    Dim ChiaveTestataAllestimento As Integer = 0
                    Dim DataAllestimentoNuova As String = ""
                    Dim NumeroAllestimentoNuova As String = ""
                    'Se la chiave Ordine è già gestita la recupero, altrimenti creo l'Allestimento
                    If Not ChiaveOrdineChiaveRigaOrdine.ContainsKey(rigaTran.ChiaveOrdine) Then

                        'recupero l'ordine salvato nelle righe
                        Dim ordineRighe As FunzioniOrdiniVendita.TestataOrdineVendita = FunzionidiVendita.RecuperaTestataOrdineVendita(DBdata, DBdataTran, rigaTran.ChiaveOrdine)
                        If ordineRighe.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataOrdineVendita")
                        End If

                        ' The fitting date is always today as yyyyMMdd. Its first four characters
                        ' (the year) are passed to the counter calls below.
                        DataAllestimentoNuova = DateTime.Now.ToString("yyyyMMdd")

                        'Recupero la causale 
                        Dim CausDiVend As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafica.RecuperaCausaleVendita(DBdata, DBdataTran, ordineRighe.Causale)
                        ' A causale lookup that returns a blank code counts as not found. The
                        ' exception message carries the causale code from the order.
                        If (CausDiVend.Codice & "").trim = "" Then
                            Throw New Exception("er_RecuperaCausaleVendita_" & ordineRighe.Causale)
                        End If


                        'Recupero il numero di fattura
                        Dim ArrayNumDoc As ArrayList = Nothing
                        'Lo calcolo solo se non l'ho passato come parametro
                        If (NumeroAllestimentoNuova & "").trim = "" Then
                            Dim NumeroLiberoFinoADisposizione As Boolean = False
                            'Continuo a recuperare il numero di DDT finchè non trovo un numero libero (lo devo fare solo se sto creando un numero in automatico)
                            While Not NumeroLiberoFinoADisposizione
                                'Recupero il numero
                                NumeroAllestimentoNuova = FunzioniPW.calcolaNumDoc(DBdata, DBdataTran, "ALLVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausDiVend.TipoCausale, CausDiVend.Codice, DataAllestimentoNuova, "", 0, "", "", ArrayNumDoc, True, False)
                                If (NumeroAllestimentoNuova & "").trim = "" Then
                                    Throw New Exception("er_CalcolaNumDoc_ALLVEN_" & ordineRighe.Chiave)
                                End If

                                'Controllo che il numero non sia già presente
                                NumeroLiberoFinoADisposizione = ControllaNumeroAllestimentoVenditaUnivoco(DBdata, DBdataTran, NumeroAllestimentoNuova, 0)

                                If Not NumeroLiberoFinoADisposizione Then
                                    If SettaContatoreNumeroAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimentoNuova, DataAllestimentoNuova.ToString.Substring(0, 4), ArrayNumDoc) = False Then
                                        Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
                                    End If
                                End If
                            End While
                        End If
                        ' Carrier mode for the new header: Manuale when the order names a carrier,
                        ' otherwise Nessuno.
                        Dim vett2 As TelnoVan.TelnoVan.VettoreCalcolato = TelnoVan.TelnoVan.VettoreCalcolato.Nessuno
                        If (ordineRighe.Vettore & "").trim <> "" Then vett2 = TelnoVan.TelnoVan.VettoreCalcolato.Manuale
                        'Preparo ora la testata dell'allestimento
                        ChiaveTestataAllestimento = CreaTestataAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimentoNuova, DataAllestimentoNuova, ordineRighe.IntestatarioOriginale,
                                                                                   ordineRighe.ClienteFatturazione, ordineRighe.IndirizzoAlternativo, ordineRighe.Causale, ordineRighe.ModalitaPagamento, 0, ordineRighe.Valuta, ordineRighe.Magazzino,
                                                                                   ordineRighe.ModalitaConsegna, ordineRighe.ModalitaSpedizione, ordineRighe.Vettore, "", ordineRighe.ScontoPagamento, ordineRighe.DataOraSpedizione,
                                                                                   ordineRighe.DettagliRitiro, ordineRighe.AspettoBeni1, ordineRighe.AspettoBeni2, vett2, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero, 0, False, ordineRighe.BlkDDTInFat)


                        'Se riesco a creare l'allestimento lo aggiungo alla lista di quelli creati altrimenti sblocco il contatore

                        If ChiaveTestataAllestimento > 0 Then
                            AllestimentiCreati.Add(ChiaveTestataAllestimento)
                            'Aggiorno il contatore
                            If SettaContatoreNumeroAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimentoNuova, DataAllestimentoNuova.ToString.Substring(0, 4), ArrayNumDoc) = False Then
                                Throw New Exception("er_SettaContatoreNumeroAllestimentoVendita")
                            End If
                            If Not AggiungiFasciRitiroAAllestimento(MyDBData, DBdata, DBdataTran, ChiaveTestataAllestimento, 0, ordineRighe.Chiave) Then
                                Throw New Exception("er_AggiungiFasciRitiroAAllestimento_" & ChiaveTestataAllestimento)
                            End If
                        Else
                            'Sblocco il contatore
                            If SbloccaContatore(DBdata, DBdataTran, True, "SessionID") = False Then
                                Throw New Exception("er_SbloccaContatore")
                            End If
                            Throw New Exception("er_CreaTestataAllestimentoVendita_" & ordineRighe.Chiave)
                        End If

                    Else
                        'Recupero i dati della testata esistente
                        Dim TestataEsistente As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, ChiaveOrdineChiaveRigaOrdine(rigaTran.ChiaveOrdine))
                        If TestataEsistente.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataAllestimentoVendita")
                        End If
                        DataAllestimentoNuova = TestataEsistente.DataAllestimento
                        NumeroAllestimentoNuova = TestataEsistente.NumeroAllestimento
                        ChiaveTestataAllestimento = TestataEsistente.Chiave
                    End If

                    'Aggiungo la data con valore vuoto in modo da sovrascrivere
                    If Not DateAllestimento.ContainsKey(ChiaveTestataAllestimento) Then DateAllestimento.Add(ChiaveTestataAllestimento, Date.MaxValue)

                    ' When automatic ship dates are on, each header keeps the earliest ship date
                    ' among its order rows. For example, if rows carry dates D2 and then an
                    ' earlier D1, the sentinel is replaced by D2 and then by D1.
                    If impostaDataSpedizioneAutomatica Then
                        'Recupero la riga dell'ordine in modo da verificare delle date di spedizione inferiore
                        If rigaTran.ChiaveOrdine > 0 AndAlso rigaTran.ChiaveRigaOrdine > 0 Then
                            'Recupero la riga ordine
                            Dim RigaOrd As FunzioniOrdiniVendita.RigaOrdine = FunzionidiVendita.RecuperaRigaOrdineVendita(DBdata, DBdataTran, rigaTran.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            ' Only a negative key counts as a failed lookup here. A zero key
                            ' passes and then depends on the DataSpedizione check.
                            If RigaOrd.Chiave < 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineVendita_" & rigaTran.ChiaveRigaOrdine)
                            End If
                            If Utility.IsDate(CStr(RigaOrd.DataSpedizione)) Then
                                ' The order row's ship date is stored as yyyyMMdd text. It is
                                ' parsed with that exact format only after Utility.IsDate accepts
                                ' it.
                                If DateAllestimento(ChiaveTestataAllestimento) > DateTime.ParseExact(RigaOrd.DataSpedizione, "yyyyMMdd", Nothing) Then
                                    DateAllestimento(ChiaveTestataAllestimento) = DateTime.ParseExact(RigaOrd.DataSpedizione, "yyyyMMdd", Nothing)
                                End If
                            End If
                        End If

                    End If


                    ' The check runs only when TIPONOTIFICANEGATIVI is 3. The comparison of the
                    ' string with 3 makes VB convert it to a number, so a non-numeric value raises
                    ' an exception and the whole call returns False. VerificaNegativo fills
                    ' RigheTransitoAgg, keyed by header, for the notification loop after this
                    ' pass.
                    If ParametriFunzione.ContainsKey("TIPONOTIFICANEGATIVI") AndAlso (ParametriFunzione("TIPONOTIFICANEGATIVI") & "").Trim() <> "" AndAlso ParametriFunzione("TIPONOTIFICANEGATIVI") = 3 Then
                        If Not VerificaNegativo(MyDBData, rigaTran, Negativi, QntInAllestimento, QntNegativiInAllestimento, RigheTransitoAgg, ChiaveTestataAllestimento) Then
                            Throw New Exception("er_VerificaNegativo_" & ChiaveTestataAllestimento & "_" & rigaTran.Prodotto)
                        End If
                    End If


                    'Adesso ho la testata dell'allestimento, ora devo inserire la riga per questo ordine originale
                    Dim ChiaveRigaAllestimento As Integer = InserisciRigaAllestimento(DBdata, DBdataTran, ChiaveTestataAllestimento, NumeroAllestimentoNuova, DataAllestimentoNuova, rigaTran.CodiceElemento, rigaTran.ClienteFatturazione, rigaTran.DataConsegnaRichiesta, rigaTran.CausaleVendita, rigaTran.Magazzino, rigaTran.Valuta, rigaTran.TipoProdotto, rigaTran.TipoRiga, rigaTran.Prodotto, rigaTran.UnitaMisura, rigaTran.Quantita, rigaTran.Prezzo, rigaTran.Sconto1, rigaTran.Sconto2, rigaTran.Sconto3, rigaTran.Sconto4, rigaTran.Sconto5, rigaTran.Sconto6, rigaTran.Sconto7, rigaTran.Sconto8, rigaTran.Sconto9, rigaTran.ScontoNC, rigaTran.Riferimenti, rigaTran.DataRiferimenti, "", rigaTran.CodiceIva, rigaTran.ChiaveOrdine, rigaTran.ChiaveRigaOrdine, rigaTran.Promozione, rigaTran.DistintaBase, rigaTran.Coupon, rigaTran.Omaggio, True, True, rigaTran.DescrizioneProdotto, rigaTran.TipoConfezione, True, 0, rigaTran.Commessa, rigaTran.UMVendita, rigaTran.QuantitaVendita, rigaTran.PrezzoVendita)
                    If ChiaveRigaAllestimento <= 0 Then
                        Throw New Exception("er_InserisciRigaAllestimento")
                    End If

                    'Recupero gli imballi (i prodotti di imballaggio) associati alla riga dell'ordine appena inserita
                    ImballiRighe = RecuperaImballiRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAllestimento)
                    If ImballiRighe IsNot Nothing AndAlso ImballiRighe.Count > 0 Then

                        For Each ImballoRiga As ImballoRigaAllestimento In ImballiRighe
                            ' For each packaging line with a component code, the product is taken
                            ' from the cache or loaded and cached. Its quantity is counted only if
                            ' the product type matches the packaging type, compared after trimming
                            ' and ignoring case.
                            infoImballo = ImballoRiga
                            'Recupero le info del prodotto di imballaggio
                            If (infoImballo.CodiceComponente & "").trim <> "" Then

                                'Aggiorno il dizionario se non lo contiene il prodotto (Prodotto imballaggio)

                                If ProdottiPerControllo.ContainsKey((infoImballo.CodiceComponente & "").Trim) Then
                                    Prodotto = ProdottiPerControllo.Item((infoImballo.CodiceComponente & "").Trim)
                                Else
                                    'Recupero il prodotto imballaggio
                                    Prodotto = FunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, infoImballo.CodiceComponente, False, False)
                                    If (Prodotto.Codice & "").trim = "" Then
                                        Throw New Exception("er_PrelevaProdotto_" & infoImballo.CodiceComponente)
                                    End If

                                    ProdottiPerControllo.Add((infoImballo.CodiceComponente & "").Trim, Prodotto)
                                End If


                                'Verifico che il codice sia TipoProdottoImballo
                                If (Prodotto.TipoProdotto & "").Trim.Equals((TipoProdottiImballaggio & "").Trim, StringComparison.InvariantCultureIgnoreCase) Then

                                    If Not TotalePrezzoLordo.ContainsKey(ChiaveTestataAllestimento) Then
                                        TotalePrezzoLordo.Add(ChiaveTestataAllestimento, New System.Collections.Generic.Dictionary(Of String, Decimal))
                                    End If

                                    'Memorizzo (o se già presente sommo) le quantità degli imballaggi
                                    If TotalePrezzoLordo(ChiaveTestataAllestimento).ContainsKey((infoImballo.CodiceComponente & "").Trim) Then
                                        ' Quantities add up per header and component. For example,
                                        ' two rows of header 10 with component BOX at quantities 3
                                        ' and 2 leave TotalePrezzoLordo(10)("BOX") = 5.
                                        TotalePrezzoLordo(ChiaveTestataAllestimento).Item((infoImballo.CodiceComponente & "").Trim) += infoImballo.QuantitaImballi
                                    Else
                                        TotalePrezzoLordo(ChiaveTestataAllestimento).Add((infoImballo.CodiceComponente & "").Trim, infoImballo.QuantitaImballi)
                                    End If

                                End If

                            End If

                        Next

                    End If

                    'Memorizzo la chiave Ordine
                    If Not ChiaveOrdineChiaveRigaOrdine.ContainsKey(rigaTran.ChiaveOrdine) Then ChiaveOrdineChiaveRigaOrdine.Add(rigaTran.ChiaveOrdine, ChiaveTestataAllestimento)

                    'Per ogni riga inserita verifica se devo aggiungere le note
                    If rigaTran.ChiaveOrdine > 0 Then
                        If Not RigheNoOrdineAgg.Split(",").Contains(CStr(rigaTran.ChiaveOrdine)) Then
                            RigheNoOrdineAgg &= rigaTran.ChiaveOrdine & ","
                        End If
                    End If


                Next


                'Verifico se devo aggiungere un NOTIFICA NEGATIVI
                'Faccio scorrere l'HashTable, per ogni chiave di testata recupero le informazioni, ed inserisco la notifica
                For Each Informazione As DictionaryEntry In RigheTransitoAgg
                    Dim TestataNota As FunzioniAllestimentiVendita.TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, CInt(Informazione.Key))
                    If TestataNota.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & Informazione.Key)

                    If Not InserisciNotificaNegativi(DBdata, DBdataTran, Informazione.Value, TestataNota, ParametriFunzione) Then
                        Throw New Exception("er_InserisciNotificaNegativi")
                    End If
                Next

                'Aggiungo le note in testata dell'ordine
                For Each InfoOrdChaveAlle As DictionaryEntry In ChiaveOrdineChiaveRigaOrdine
                    'Recupero le note della testata ordine
                    Dim NoteOrdine As ArrayList = FunzionidiVendita.RecuperaNoteTestataOrdineVendita(MyDBData, InfoOrdChaveAlle.Key, FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)
                    'Per ogni nota che deve riportare la creazione dell'allestimento, inserisco la nota nella testata dell'allestimento
                    If NoteOrdine Is Nothing Then Throw New Exception("er_RecuperaNoteRigaOrdineVendita_" & InfoOrdChaveAlle.Key)

                    For Each NotaRecuperata As FunzioniCommenti.Nota In NoteOrdine

                        'Se la nota deve essere riportata ad allestimento devo verificare che inserisca la nota 
                        If NotaRecuperata.CampiCodice("RIPORTAALLVEN") Then
                            If Not InserisciNotaTestataAllestimentoVendita(DBdata, DBdataTran, InfoOrdChaveAlle.Value, NotaRecuperata.pathAllegato, NotaRecuperata.CampiCodice("POSIZIONE"), NotaRecuperata.CampiCodice("RIPORTAALLVEN"),
                                                                      NotaRecuperata.CampiCodice("ARGOMENTONOTA"), NotaRecuperata.CampiCodice("DATASCADENZA"), NotaRecuperata.CampiCodice("TIPONOTA"), NotaRecuperata.Chiave,
                                                                      NotaRecuperata.CampiCodice("RIPORTADDTVEN"), NotaRecuperata.CampiCodice("RIPORTAPKLIST"), NotaRecuperata.CampiCodice("RIPORTAFATVEN"), NotaRecuperata.CampiCodice("RIPORTADOCTRA")) Then
                                Throw New Exception("er_InserisciNotaTestataAllestimentoVendita_" & InfoOrdChaveAlle.Value)
                            End If
                        End If
                    Next
                Next


                'Modifica: Solo se calcolo automaticamente la Data di Spedizione
                If impostaDataSpedizioneAutomatica Then
                    For Each EntryData In DateAllestimento

                        'Recupero il record
                        If EntryData.Value <> Date.MaxValue Then
                            Dim infoTestata2 = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, EntryData.Key)
                            If infoTestata2.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & EntryData.Key)

                            'Imposto la data Sullechiavi ciclate
                            Call ModificaTestataAllestimentoVendita(DBdata, DBdataTran, infoTestata2.Chiave, infoTestata2.NumeroAllestimento, infoTestata2.Intestatario, infoTestata2.Causale, infoTestata2.Valuta, infoTestata2.IndirizzoAlternativo, infoTestata2.ModalitaPagamento, infoTestata2.ModalitaConsegna, infoTestata2.ModalitaSpedizione, infoTestata2.DataConsegna, infoTestata2.Vettore, infoTestata2.TipoSped, infoTestata2.ScontoPagamento, EntryData.Value, infoTestata2.DettagliRitiro, infoTestata2.AspettoBeni1, infoTestata2.AspettoBeni2, infoTestata2.Rotta, infoTestata2.ColliSfusi, infoTestata2.Pallet, infoTestata2.TotaleColli, infoTestata2.PesoNetto, infoTestata2.PesoLordo, infoTestata2.PesoPallet, infoTestata2.TotaleVolume, infoTestata2.PalletTeorici)
                        End If

                    Next

                End If

            End If


            'Inserite le righe congruenti ad ordini, raggruppo le usanti prodotti NON SOGGETTI ad Ordine
            Dim FunzioniElemento As New FunzioniElementi(Me.Login)
            Dim infoElemento As New FunzioniElementi.AnagraficaElementi
            ' Zero together with the empty ChiaviRigheAllestimentoNuove makes the first order-less
            ' row create a header. That header's key is then added to the list, so every following
            ' order-less row takes the reuse branch. All order-less rows share one header whose
            ' customer, causale, currency and warehouse come from the first row.
            Dim chiaveTestataPerCreazione As Integer = 0
            ' Cleared so the notification loop after the order-less pass does not write
            ' notifications again for headers from the order pass.
            RigheTransitoAgg.Clear()

            If ArrayTransitoNoOrdineControllate IsNot Nothing AndAlso ArrayTransitoNoOrdineControllate IsNot DBNull.Value AndAlso ArrayTransitoNoOrdineControllate.Count > 0 Then
                For Each rigaTran As RigaAllestimentoInTransito In ArrayTransitoNoOrdineControllate
                    'Elimino la riga del transito
                    If Not EliminaRigaAllestimentoInTransito(DBdata, DBdataTran, rigaTran, True, True) Then Throw New Exception("er_EliminaRigaAllestimentoInTransito")
                    Dim DataAllestimentoNuova As String = ""
                    Dim NumeroAllestimentoNuova As String = ""
                    If Not ChiaviRigheAllestimentoNuove.Contains(chiaveTestataPerCreazione) Then
                        DataAllestimentoNuova = DateTime.Now.ToString("yyyyMMdd")

                        'Recupero la causale 
                        Dim CausDiVend As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafica.RecuperaCausaleVendita(DBdata, DBdataTran, rigaTran.CausaleVendita)
                        If (CausDiVend.Codice & "").trim = "" Then
                            Throw New Exception("er_RecuperaCausaleVendita_" & rigaTran.CausaleVendita)
                        End If

                        'Recupero il numero di fattura
                        Dim ArrayNumDoc As ArrayList = Nothing
                        'Lo calcolo solo se non l'ho passato come parametro
                        If (NumeroAllestimentoNuova & "").trim = "" Then
                            Dim NumeroLiberoFinoADisposizione As Boolean = False
                            'Continuo a recuperare il numero di DDT finchè non trovo un numero libero (lo devo fare solo se sto creando un numero in automatico)
                            While Not NumeroLiberoFinoADisposizione
                                'Recupero il numero
                                NumeroAllestimentoNuova = FunzioniPW.calcolaNumDoc(DBdata, DBdataTran, "ALLVEN", FunzioniAnagrafiche.TipoCausale.Vendita, CausDiVend.TipoCausale, CausDiVend.Codice, DataAllestimentoNuova, "", 0, "", "", ArrayNumDoc, True, False)
                                If (NumeroAllestimentoNuova & "").trim = "" Then
                                    Throw New Exception("er_CalcolaNumDoc_ALLVEN_" & rigaTran.Chiave)
                                End If

                                'Controllo che il numero non sia già presente
                                NumeroLiberoFinoADisposizione = ControllaNumeroAllestimentoVenditaUnivoco(DBdata, DBdataTran, NumeroAllestimentoNuova, 0)

                                If Not NumeroLiberoFinoADisposizione Then
                                    If SettaContatoreNumeroAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimentoNuova, DataAllestimentoNuova.ToString.Substring(0, 4), ArrayNumDoc) = False Then
                                        Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
                                    End If
                                End If
                            End While
                        End If

                        'Ricavo i dati per creare la testata  
                        infoElemento = FunzioniElemento.PrelevaAnagraficaElementi(DBdata, DBdataTran, rigaTran.CodiceElemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
                        If (infoElemento.Codice & "").Trim = "" Then Throw New Exception("er_prelevaAnagrafica_" & rigaTran.CodiceElemento)
                        If infoElemento.AttributiFinanziari.Codice <= 0 Then
                            Throw New Exception("er_ModalitaPagamentononPresente_ELemento_" & rigaTran.CodiceElemento)
                        ElseIf infoElemento.AttributiFinanziari.Codice > 0 AndAlso (infoElemento.AttributiFinanziari.ModalitaPagamento & "").Trim() = "" Then
                            Throw New Exception("er_ModalitaPagamentononPresente_ELemento_" & rigaTran.CodiceElemento)
                        End If
                        ' Compared with the order pass, the header gets no alternative address,
                        ' carrier, discount or ship date, has carrier mode Nessuno and block type
                        ' NessunBlocco, and the Boolean before the block argument is True instead
                        ' of False.
                        chiaveTestataPerCreazione = CreaTestataAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimentoNuova, DataAllestimentoNuova.ToString, rigaTran.CodiceElemento, rigaTran.ClienteFatturazione, "", rigaTran.CausaleVendita, infoElemento.AttributiFinanziari.ModalitaPagamento, 0, rigaTran.Valuta, rigaTran.Magazzino, infoElemento.AttributiFinanziari.ModalitaConsegna, infoElemento.AttributiFinanziari.ModalitaSpedizione, "", "", 0, Nothing, "", "", "", TelnoVan.TelnoVan.VettoreCalcolato.Nessuno, 0, 0, 0, 0, 0, 0, 0, 0, True, TelnoVan.TelnoVan.TipoBloccoMov.NessunBlocco)

                        If chiaveTestataPerCreazione > 0 Then
                            AllestimentiCreati.Add(chiaveTestataPerCreazione)
                            If SettaContatoreNumeroAllestimentoVendita(DBdata, DBdataTran, NumeroAllestimentoNuova, DataAllestimentoNuova.ToString.Substring(0, 4), ArrayNumDoc) = False Then
                                Throw New Exception("er_SettaContatoreNumeroAllestimentoVendita")
                            End If
                            ' Pickup slots are added using the transit row's order key, which is
                            ' the only order reference available in this pass.
                            If Not AggiungiFasciRitiroAAllestimento(MyDBData, DBdata, DBdataTran, chiaveTestataPerCreazione, 0, rigaTran.ChiaveOrdine) Then
                                Throw New Exception("er_AggiungiFasciRitiroAAllestimento_" & chiaveTestataPerCreazione)
                            End If
                        Else
                            'Sblocco il contatore
                            If SbloccaContatore(DBdata, DBdataTran, True, "SessionID") = False Then
                                Throw New Exception("er_SbloccaContatore")
                            End If
                            Throw New Exception("er_CreaTestataAllestimentoVendita_" & rigaTran.CodiceElemento)
                        End If
                    Else
                        'Recupero i dati della testata esistente
                        Dim TestataEsistente As TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, chiaveTestataPerCreazione)
                        If TestataEsistente.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataAllestimentoVendita")
                        End If
                        DataAllestimentoNuova = TestataEsistente.DataAllestimento
                        NumeroAllestimentoNuova = TestataEsistente.NumeroAllestimento
                        chiaveTestataPerCreazione = TestataEsistente.Chiave
                    End If


                    If ParametriFunzione.ContainsKey("TIPONOTIFICANEGATIVI") AndAlso (ParametriFunzione("TIPONOTIFICANEGATIVI") & "").Trim() <> "" AndAlso ParametriFunzione("TIPONOTIFICANEGATIVI") = 3 Then
                        If Not VerificaNegativo(MyDBData, rigaTran, Negativi, QntInAllestimento, QntNegativiInAllestimento, RigheTransitoAgg, chiaveTestataPerCreazione) Then
                            Throw New Exception("er_VerificaNegativo_" & chiaveTestataPerCreazione & "_" & rigaTran.Prodotto)
                        End If
                    End If

                    Dim ChiaveRigaAllestimento As Integer = InserisciRigaAllestimento(DBdata, DBdataTran, chiaveTestataPerCreazione, NumeroAllestimentoNuova, DataAllestimentoNuova, rigaTran.CodiceElemento, rigaTran.ClienteFatturazione, rigaTran.DataConsegnaRichiesta, rigaTran.CausaleVendita, rigaTran.Magazzino, rigaTran.Valuta, rigaTran.TipoProdotto, rigaTran.TipoRiga, rigaTran.Prodotto, rigaTran.UnitaMisura, rigaTran.Quantita, rigaTran.Prezzo, rigaTran.Sconto1, rigaTran.Sconto2, rigaTran.Sconto3, rigaTran.Sconto4, rigaTran.Sconto5, rigaTran.Sconto6, rigaTran.Sconto7, rigaTran.Sconto8, rigaTran.Sconto9, rigaTran.ScontoNC, rigaTran.Riferimenti, rigaTran.DataRiferimenti, "", rigaTran.CodiceIva, rigaTran.ChiaveOrdine, rigaTran.ChiaveRigaOrdine, rigaTran.Promozione, rigaTran.DistintaBase, rigaTran.Coupon, rigaTran.Omaggio, True, False, rigaTran.DescrizioneProdotto, rigaTran.TipoConfezione, False, 0, rigaTran.Commessa, rigaTran.UMVendita, rigaTran.QuantitaVendita, rigaTran.PrezzoVendita)
                    If ChiaveRigaAllestimento <= 0 Then
                        Throw New Exception("er_InserisciRigaAllestimento")
                    End If

                    'Recupero gli imballi (i prodotti di imballaggio) associati alla riga dell'ordine appena inserita
                    ImballiRighe = RecuperaImballiRigaAllestimento(DBdata, DBdataTran, ChiaveRigaAllestimento)
                    If ImballiRighe IsNot Nothing AndAlso ImballiRighe.Count > 0 Then

                        For Each ImballoRiga As ImballoRigaAllestimento In ImballiRighe
                            infoImballo = ImballoRiga
                            'Recupero le info del prodotto di imballaggio
                            If (infoImballo.CodiceComponente & "").trim <> "" Then

                                'Aggiorno il dizionario se non lo contiene il prodotto (Prodotto imballaggio)

                                If ProdottiPerControllo.ContainsKey((infoImballo.CodiceComponente & "").Trim) Then
                                    Prodotto = ProdottiPerControllo.Item((infoImballo.CodiceComponente & "").Trim)
                                Else
                                    'Recupero il prodotto imballaggio
                                    Prodotto = FunzioniProdotto.PrelevaProdotto(DBdata, DBdataTran, infoImballo.CodiceComponente, False, False)
                                    If (Prodotto.Codice & "").trim = "" Then
                                        Throw New Exception("er_PrelevaProdotto_" & infoImballo.CodiceComponente)
                                    End If

                                    ProdottiPerControllo.Add((infoImballo.CodiceComponente & "").Trim, Prodotto)
                                End If


                                'Verifico che il codice sia TipoProdottoImballo
                                If (Prodotto.TipoProdotto & "").Trim.Equals((TipoProdottiImballaggio & "").Trim, StringComparison.InvariantCultureIgnoreCase) Then

                                    If Not TotalePrezzoLordo.ContainsKey(chiaveTestataPerCreazione) Then
                                        TotalePrezzoLordo.Add(chiaveTestataPerCreazione, New System.Collections.Generic.Dictionary(Of String, Decimal))
                                    End If

                                    'Memorizzo (o se già presente sommo) le quantità degli imballaggi
                                    If TotalePrezzoLordo(chiaveTestataPerCreazione).ContainsKey((infoImballo.CodiceComponente & "").Trim) Then
                                        TotalePrezzoLordo(chiaveTestataPerCreazione).Item((infoImballo.CodiceComponente & "").Trim) += infoImballo.QuantitaImballi
                                    Else
                                        TotalePrezzoLordo(chiaveTestataPerCreazione).Add((infoImballo.CodiceComponente & "").Trim, infoImballo.QuantitaImballi)
                                    End If

                                End If

                            End If
                        Next

                    End If


                    ' Recording the key after the first successful row is what routes all later
                    ' rows into the reuse branch.
                    If Not ChiaviRigheAllestimentoNuove.Contains(chiaveTestataPerCreazione) Then ChiaviRigheAllestimentoNuove.Add(chiaveTestataPerCreazione)

                    'Per ogni riga inserita verifica se devo aggiungere le note
                    If rigaTran.ChiaveOrdine > 0 Then
                        If Not RigheNoOrdineAgg.Split(",").Contains(CStr(rigaTran.ChiaveOrdine)) Then
                            RigheNoOrdineAgg &= rigaTran.ChiaveOrdine & ","
                        End If
                    End If
                Next

                'Verifico se devo aggiungere un NOTIFICA NEGATIVI
                'Faccio scorrere l'HashTable, per ogni chiave di testata recupero le informazioni, ed inserisco la notifica
                For Each Informazione As DictionaryEntry In RigheTransitoAgg
                    Dim TestataNota As FunzioniAllestimentiVendita.TestataAllestimentoVendita = RecuperaTestataAllestimentoVendita(DBdata, DBdataTran, CInt(Informazione.Key))
                    If TestataNota.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataAllestimentoVendita_" & Informazione.Key)

                    If Not InserisciNotificaNegativi(DBdata, DBdataTran, Informazione.Value, TestataNota, ParametriFunzione) Then
                        Throw New Exception("er_InserisciNotificaNegativi")
                    End If
                Next

            End If


            'Inserisco i dati nella PesoVolumePallet
            For Each Riga As KeyValuePair(Of Integer, Generic.Dictionary(Of String, Decimal)) In TotalePrezzoLordo

                For Each PrezzoLordoValuta As KeyValuePair(Of String, Decimal) In Riga.Value
                    ' This lookup cannot miss, because every component key added to
                    ' TotalePrezzoLordo was first stored in ProdottiPerControllo by the same loop
                    ' iteration.
                    Prodotto = ProdottiPerControllo.Item((PrezzoLordoValuta.Key & "").Trim)
                    Dim volume As Decimal = PrezzoLordoValuta.Value
                    ' The product weight is converted from its own weight unit through
                    ' Utility.ConversionePesoProdotti before it is stored.
                    Dim peso As Decimal = Utility.ConversionePesoProdotti(MyDBData, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                    Dim VolumePkgUnitario As Decimal = Prodotto.Volume

                    ' A non-positive result from InserisciPesiVolumiPallet is a failure. The
                    ' message names both the header key and the component code.
                    If fPkL.InserisciPesiVolumiPallet(MyDBData, DBdata, DBdataTran, Riga.Key, FunzioniPackingList.DocPesiVolumiPallet.AllestimentoVendita, Prodotto.Codice, volume, Prodotto.DimensioniLun, Prodotto.DimensioniLar, Prodotto.DimensioniAlt, Prodotto.Dimensioni, VolumePkgUnitario, peso, "", True) <= 0 Then
                        Throw New Exception("er_InserisciPesivolumiPallet_" & Riga.Key & "_" & PrezzoLordoValuta.Key)
                    End If
                Next
            Next


            MyDBData.Close()
            ' Reaching here means every row, header, note, date and pallet record was written.
            ' AllestimentiCreati then lists the new header keys in creation order.
            Return True

        Catch ex As Exception
            ' On failure AllestimentiCreati may already hold headers created before the error. It
            ' is not emptied here.
            Utility.LogRecord(ex, Me.Login.Utente)
            MyDBData.Close()
            Return False
        End Try

    End Function


End Class
