' Inserts one purchase-order row inside a caller-supplied ODBC connection and transaction, then
' runs the follow-up work a new row needs. The public method computes the discounted price and
' hands the raw INSERT to the private data method, which returns the new row key. That key then
' drives currency recalculation, notes, packaging, stock on order, purchase-programme links,
' references, quality lots and finally the order header. Every step signals failure by throwing,
' and a single Catch logs it and turns it into -1, so callers get either a positive row key or -1.
' Neither method commits or rolls back; that stays with the owner of the transaction.
Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Ionic.Zip
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniLotti
Imports PWKernel.FunzioniDocumenti
Imports PWKernel.FunzioniManufacturing
Imports PWKernel.FunzioniEDI
Imports System.Xml.Serialization

Partial Public Class FunzioniOrdiniAcquisto


    ''' <summary>
    ''' Returns the key of the new dt_ordacq_rows row, or -1 when any step fails. Every call below
    ''' receives the same DBdata and DBdataTran, so all writes share one transaction; on -1, the
    ''' writes already made are still pending in it. For rows whose TipoRiga is not Prodotto, only
    ''' these steps run: the insert, the currency recalculation, the explicit note and the optional
    ''' header update.
    ''' </summary>
    Public Function InserisciRigaOrdineAcquisto(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, _
                                                ByVal ChiaveOrdine As Integer, _
                                                ByVal NumeroOrdine As String, _
                                                ByVal DataOrdine As Integer, _
                                                ByVal Fornitore As String, _
                                                ByVal Causale As String, _
                                                ByVal DataConsegnaRichiesta As Integer, _
                                                ByVal DataConsegnaConfermata As Integer, _
                                                ByVal DataCreazioneRiga As Integer, _
                                                ByVal CodiceProdotto As String, _
                                                ByVal Magazzino As String, _
                                                ByVal UnitaMisura As String, _
                                                ByVal Quantita As Decimal, _
                                                ByVal Valuta As String, _
                                                ByVal Prezzo As Decimal, _
                                                ByVal Sconto1 As Decimal, _
                                                ByVal Sconto2 As Decimal, _
                                                ByVal Sconto3 As Decimal, _
                                                ByVal Sconto4 As Decimal, _
                                                ByVal Sconto5 As Decimal, _
                                                ByVal Sconto6 As Decimal, _
                                                ByVal Sconto7 As Decimal, _
                                                ByVal Sconto8 As Decimal, _
                                                ByVal Sconto9 As Decimal, _
                                                ByVal ConfermaPrz As StatoConfermaPrezzo, _
                                                ByVal Riferimenti As String, _
                                                ByVal DataRiferimenti As Integer, _
                                                ByVal CodiceCommessa As String, _
                                                ByVal CreaComponenteInCommessa As TipoCreaComponenteInCommessa, _
                                                ByVal VoceDiCosto As String, _
                                                ByVal LineaProduzione As String, _
                                                ByVal Nota As String, _
                                                ByVal TipoNota As TipoNotaRigaOrdineAcquisto, _
                                                ByVal RiportaNotaSuOrdine As Boolean, _
                                                ByVal AggiornaTestataOrdine As Boolean, _
                                                ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, _
                                                ByVal ControllaSeSommareRigheOrdine As Boolean, _
                                                ByVal InserisciNoteAutomatiche As Boolean, _
                                                ByVal ChiaveOrdineProgrammaOri As Integer, _
                                                ByVal ChiaveRigaProgrammaOri As Integer, _
                                                ByVal DescProdotto As String, _
                                                ByVal TipoRiga As TipoRigaCicloAttivo, _
                                                ByVal CodiceIVA As String, _
                                                ByVal CentroDiCosto As String, _
                                                ByVal KKit As Integer) As Integer

        ' Each Throw inside this Try only carries an error code to the log written by the Catch.
        ' The caller never sees these messages, only the -1 result.
        Try
            Dim ProdottoIns As FunzioniProdotti.Prodotto
            Dim FunzProdotti As FunzioniProdotti
            Dim FunzMag As FunzioniMagazzino


            Dim TestataOrdineAcq As TestataOrdineAcquisto
            Dim FunzAne As FunzioniAnagrafiche
            Dim FunzCQ As FunzioniControlloQualita
            Dim CausaleAcq As CausaleAcquisto

            'restituisce -1 per gestire il caso  di rec
            'per poter diversificare il caso di creazione di una riga doppia
            Dim ChiaveRigaIns As Integer

            ' The discounted price is computed once from the list price and the nine discounts. It
            ' is handed to the insert twice, so the PREZZOSCONTATO and PREZZOSCONTATOVA columns
            ' start with the same value.
            Dim PrezzoScontatoRigaOrd As Double

            Dim PrzScontatoRiga As Decimal = 0
            ' Text buffers shared by the two zero-weight notification blocks below and refilled
            ' for every recipient.
            Dim Txt_Notifica_Pesoprodotto As String = ""
            Dim sub_notifica As String = ""
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '         RECUPERO  PREZZO SCONTATO RIGA ORDINE
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ChiaveRigaIns = 0
            ' Computed before the insert because the INSERT writes the discounted price directly
            ' into the new row.
            PrezzoScontatoRigaOrd = CalcolaPrezzoScontatoRigaOrdine(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)
            ' Implicit Double to Decimal conversion; from here both variables hold the same
            ' figure.
            PrzScontatoRiga = PrezzoScontatoRigaOrd
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' 
            '              INSERIMENTO RIGA ORDINE ACQUISTO DATI
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ChiaveRigaIns = InserisciRigaOrdineAcquisto_Dati(DBdata, _
                                                             DBdataTran, _
                                                             ChiaveOrdine, _
                                                             NumeroOrdine, _
                                                             DataOrdine, _
                                                             Fornitore, _
                                                             Causale, _
                                                             DataConsegnaRichiesta, _
                                                             DataConsegnaConfermata, _
                                                             DataCreazioneRiga, _
                                                             TipoRiga, _
                                                             CodiceProdotto, _
                                                             Magazzino, _
                                                             UnitaMisura, _
                                                             Quantita, _
                                                             Valuta, _
                                                             Prezzo, _
                                                             Sconto1, _
                                                             Sconto2, _
                                                             Sconto3, _
                                                             Sconto4, _
                                                             Sconto5, _
                                                             Sconto6, _
                                                             Sconto7, _
                                                             Sconto8, _
                                                             Sconto9, _
                                                             ConfermaPrz, _
                                                             Riferimenti, _
                                                             DataRiferimenti, _
                                                             0, _
                                                             AvanzamentoOrdineAcquisto.NonIniziata, _
                                                             0, _
                                                             0, _
                                                             AvanzamentoOrdineAcquisto.NonIniziata, _
                                                             0, _
                                                             0, _
                                                             CodiceCommessa, _
                                                             CreaComponenteInCommessa, _
                                                             VoceDiCosto, _
                                                             LineaProduzione, _
                                                             DescProdotto, _
                                                             CodiceIVA, _
                                                             CentroDiCosto, _
                                                             KKit, _
                                                             PrezzoScontatoRigaOrd, PrzScontatoRiga)

            ' The insert is called with a zero arrival date, NonIniziata billing and invoicing
            ' progress, and zero billed, received, invoiced and fulfilled amounts, so every new
            ' row starts with nothing delivered or invoiced. The data method returns -1 on its own
            ' errors and 0 when the key cannot be read back; both count as failure here.
            If ChiaveRigaIns <= 0 Then
                Throw New Exception("er_InserisciRigaOrdineAcquisto_Dati")
            End If

            'RICALCOLO VALUTA AZIENDA
            If Valuta <> Login.ValutaAzienda Then
                ' Runs only when the row currency differs from the company currency. It runs after
                ' the insert because it works on the stored row through its key.
                RicalcolaValutaAziendaRigaOrdine(DBdata, DBdataTran, ChiaveRigaIns)
            End If


            '''''''''''''''''''''''''''''''''''''''''''
            '           INSERIMENTO NOTA   
            '''''''''''''''''''''''''''''''''''''''''''
            If Not Nota.Trim = "" Then

                ' The caller's free-text note is written first, with the caller's note type and
                ' RiportaNotaSuOrdine choice. A blank or whitespace-only Nota skips this step,
                ' while a failed note insert aborts the whole row with -1.
                If Not InserisciNotaRigaOrdine(DBdata, _
                                               DBdataTran, _
                                               ChiaveRigaIns, _
                                               ChiaveOrdine, _
                                               Nota, _
                                               TipoNota, _
                                               RiportaNotaSuOrdine, _
                                               False) Then

                    Throw New Exception("er_InserisciNotaRigaOrdine")

                End If

            End If

            ' Everything from here to the End If just before the header update applies only to
            ' product rows. That covers the product lookup, weight notifications, automatic notes,
            ' packaging, stock, programme links, detail notes, references and quality lots.
            If TipoRiga = TipoRigaCicloAttivo.Prodotto Then
            ' This FunzioniProdotti instance is reused below for product notes and quality
            ' parameters, which are all inside this same product-only block.
            FunzProdotti = New FunzioniProdotti(Login)
            ProdottoIns = New FunzioniProdotti.Prodotto

            ' Loads the product master inside the same transaction and replaces the empty instance
            ' created just above. A blank Codice on the result is taken as product not found and
            ' aborts the row.
            ProdottoIns = FunzProdotti.PrelevaProdotto(DBdata, DBdataTran, CodiceProdotto, False, False)

            If (ProdottoIns.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & CodiceProdotto)
            End If


            '*****************************************************************************************************
            '*
            '*     Se a configurazione che abilitiascia in perccorso Gestione/Configurazione/Parametri di ditta
            '*    setta %%checkpesoarticolo%% a codice anagrafico utente recuperato dal parametro.
            '*    Quando la sede confermao una riga ordine d'acquisto controlla se il prodotto selezionato nella 
            '*    riga è pesato e se il peso è zero invia una notifica all'utente selezionato in parametro ditta
            '*
            '******************************************************************************************************
            If Login.ParametriAziendali.ContainsKey("CHECKPESOARTICOLO") _
                AndAlso (Login.ParametriAziendali("CHECKPESOARTICOLO") & "").trim <> "" Then
                Dim Dictionary As Dictionary(Of String, String)

                ' The language-specific dictionary supplies only the notification texts. It is
                ' loaded whenever the parameter is set, even if the weight check below then sends
                ' nothing.
                Dictionary = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneOrdiniAcquisto\Dictionary", "application")
                ' Only a weight exactly equal to zero produces notifications; any other value
                ' sends nothing.
                If ProdottoIns.Peso = 0 Then
                    Dim PegasoWeb As New FunzioniPegasoWeb(Login)
                    ' The parameter is a comma-separated list of registry codes, and each
                    ' non-blank entry gets its own notification; for example, "U1,,U2" notifies U1
                    ' and U2 and skips the empty middle entry. Entries are passed on as split, so
                    ' spaces around a comma stay in the code.
                    For Each codiceanagras As String In (Login.ParametriAziendali("CHECKPESOARTICOLO") & "").trim.split(",")
                        If (codiceanagras & "").Trim <> "" Then
                            ' Both texts are reset for each recipient but depend only on the
                            ' product, so every recipient receives the same wording.
                            Txt_Notifica_Pesoprodotto = ""
                            sub_notifica = ""

                            ' The dictionary title is followed directly by the product code with
                            ' no separator added. The fallback title puts a space before the code.
                            If Dictionary.ContainsKey("notificapesotitolo") Then
                                Txt_Notifica_Pesoprodotto = Dictionary("notificapesotitolo") & ProdottoIns.Codice
                            Else
                                Txt_Notifica_Pesoprodotto = "PesoArticolo0 " & ProdottoIns.Codice
                            End If
                            If Dictionary.ContainsKey("notificapesodescrizione") Then
                                sub_notifica = Dictionary("notificapesodescrizione")
                            Else
                                sub_notifica = "PesoArticolo0"
                            End If

                            ' Stamped with the current time, it references the product code and
                            ' tab title and is marked for mail sending. This call receives neither
                            ' DBdata nor DBdataTran.
                            PegasoWeb.InserisciNotifica(Txt_Notifica_Pesoprodotto, _
                                                  sub_notifica, _
                                                  codiceanagras, _
                                                  Date.Now, _
                                                  ProdottoIns.Codice, _
                                                  Login.TitoloApplicazioneDelTab, _
                                                  "", _
                                                  FunzioniPegasoWeb.SendMail.DaInviare, _
                                                  FunzioniPegasoWeb.TipoNotifica.Generica, _
                                                  False, _
                                                  False)
                        End If

                    Next
                End If
            End If
            '*****************************************************************************************************
            '*
            '*     Se a configurazione che abilitiascia in perccorso Gestione/Configurazione/Parametri di ditta
            '*    setta %%NOTIFICAPESOORDINI%% a codice anagrafico utente recuperato dal parametro.
            '*    Quando la sede confermao una riga ordine d'acquisto controlla se il prodotto selezionato nella 
            '*    riga è pesato e se il peso è zero invia una notifica all'utente selezionato in parametro ditta
            '*
            '******************************************************************************************************
            If Login.ParametriAziendali.ContainsKey("NOTIFICAPESOORDINI") _
            AndAlso (Login.ParametriAziendali("NOTIFICAPESOORDINI") & "").trim <> "" Then
                ' Same handling as the block above, for a second parameter. When CHECKPESOARTICOLO
                ' and NOTIFICAPESOORDINI are both set and the weight is zero, both lists are
                ' notified, so a code present in both lists receives two notifications.
                Dim Dictionary As Dictionary(Of String, String)

                Dictionary = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneOrdiniAcquisto\Dictionary", "application")
                If ProdottoIns.Peso = 0 Then
                    Dim PegasoWeb As New FunzioniPegasoWeb(Login)
                    For Each codiceanagras As String In (Login.ParametriAziendali("NOTIFICAPESOORDINI") & "").trim.split(",")
                        If (codiceanagras & "").Trim <> "" Then
                            Txt_Notifica_Pesoprodotto = ""
                            sub_notifica = ""

                            If Dictionary.ContainsKey("notificapesotitolo") Then
                                Txt_Notifica_Pesoprodotto = Dictionary("notificapesotitolo") & ProdottoIns.Codice
                            Else
                                Txt_Notifica_Pesoprodotto = "PesoArticolo0 " & ProdottoIns.Codice
                            End If
                            If Dictionary.ContainsKey("notificapesodescrizione") Then
                                sub_notifica = Dictionary("notificapesodescrizione")
                            Else
                                sub_notifica = "PesoArticolo0"
                            End If

                            PegasoWeb.InserisciNotifica(Txt_Notifica_Pesoprodotto, _
                                                  sub_notifica, _
                                                  codiceanagras, _
                                                  Date.Now, _
                                                  ProdottoIns.Codice, _
                                                  Login.TitoloApplicazioneDelTab, _
                                                  "", _
                                                  FunzioniPegasoWeb.SendMail.DaInviare, _
                                                  FunzioniPegasoWeb.TipoNotifica.Generica, _
                                                  False, _
                                                  False)
                        End If

                    Next
                End If
            End If

            ' Product notes are copied to the row only when requested. The supplier registry
            ' record is read even when the product has no notes, and a missing supplier aborts the
            ' row.
            If InserisciNoteAutomatiche Then
                'INSERISCI LE NOTE DEL PRODOTTO CHE SONO STATE MARCATE COME DA INSERIRE IN AUTOMATICO IN RIGA ORDINE
                Dim NoteProdotto As ArrayList = FunzProdotti.RecuperaNote(DBdata, DBdataTran, CodiceProdotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                Dim FunzE As New FunzioniElementi(Login)
                Dim DestAz As FunzioniElementi.AnagraficaElementi = FunzE.PrelevaAnagraficaElementi(DBdata, _
                                                                                                        DBdataTran, _
                                                                                                        Fornitore, _
                                                                                                        FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, _
                                                                                                        False, _
                                                                                                        False, _
                                                                                                        False, _
                                                                                                        False, _
                                                                                                        False)

                ' The supplier record must exist because its Lingua is compared with each note's
                ' language below.
                If (DestAz.Codice & "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & Fornitore)
                End If

                ' A note is copied only when its TIPIDOCUMENTO field contains ORDINEACQUISTO
                ' (case-sensitive match) and its LINGUA is blank or equals the supplier language
                ' ignoring case. For example, LINGUA "EN" matches supplier Lingua "en", while a
                ' note with a blank TIPIDOCUMENTO is never copied. Copied notes use
                ' TestoFormattato with type RiportataDalProdotto.
                For Each UnaNota As FunzioniCommenti.Nota In NoteProdotto
                    'SE I TIPI DOCUMENTO SUL COMMENTO SONO VALORIZZATI ALLORO COMMENTO SI PUò INSERIRE LA NOTA DEL PRODOTTO NELLE RIGHE D'ORDINE
                    If (UnaNota.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" Then
                        'SE IL LINGUA SUL COMMENTO E' VUOTO ALLORA SIGNIFICA CHE E' UN COMMENTO PER TUTTE LE LINGUE E LO RIPORTIAMO IN RIGA D'ORDINE
                        'SE IL LINGUA SUL COMMENTO E' VALORZZATO CONTROLLO CHE IL COMMENTO SIA UGUALE ALLA LINGUA DELL'INTESTATARIO
                        If UnaNota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINEACQUISTO") <> -1 Then
                            If (UnaNota.CampiCodice("LINGUA") & "").trim = "" OrElse (UnaNota.CampiCodice("LINGUA") & "").trim.ToLower = DestAz.Lingua.ToLower() Then
                                If Not InserisciNotaRigaOrdine(DBdata, _
                                                               DBdataTran, _
                                                               ChiaveRigaIns, _
                                                               ChiaveOrdine, _
                                                               UnaNota.TestoFormattato, _
                                                               TipoNotaRigaOrdineAcquisto.RiportataDalProdotto, True, False) Then

                                    Throw New Exception("er_InserisciNotaRigaOrdine")

                                End If
                            End If
                        End If
                    End If

                Next

            End If


            '''''''''''''''''''''''''''''''''''''''''''''''''''
            '      INSERISCI IMBALLO AUTOMATICO 
            '''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim RetInserisciImballoAutomatico As Integer

            ' Packaging is added from the stored row by its key. Any non-negative result, zero
            ' included, counts as success.
            RetInserisciImballoAutomatico = InserisciImballoAutoRigaOrdine(DBdata, _
                                                                             DBdataTran, _
                                                                             ChiaveRigaIns)


            If RetInserisciImballoAutomatico < 0 Then
                Throw New Exception("er_InserisciImballoAutoRigaOrdine")
            End If


            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' 	     AGGIORNA TABELLA DT_GIACENZE 
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            FunzMag = New FunzioniMagazzino(Login)

            ' Adds the row quantity to the product's stock in Magazzino under the InOrdineAcquisto
            ' category, so stock on order grows by Quantita within the same transaction.
            If Not FunzMag.AggiornaGiacenzaProdotto(DBdata, _
                                                        DBdataTran, _
                                                        Magazzino, _
                                                        CodiceProdotto, _
                                                        Quantita, _
                                                        FunzioniMagazzino.TipologiaGiacenza.InOrdineAcquisto, _
                                                        False, _
                                                        0) Then

                Throw New Exception("er_AggiornaGiacenzaProdotto")
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '   AGGIORNA RIGA ORDINE D'ACQUISTO CHIAVI ORDINE RIGHE PRG 
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '   VIENE FATTO DOPO AGGIORNA GIACENZA
            If ChiaveOrdineProgrammaOri > 0 AndAlso ChiaveRigaProgrammaOri > 0 Then

                ' Both original keys must be positive. When either is zero or negative, the row
                ' keeps the zeros that the insert wrote into CHIAVEORDPRGORI and CHIAVERIGAPRGORI,
                ' and the programme quantity is not touched.
                If Not AggiornaRigaOrdineAcquistoChiaviProgramma(DBdata, _
                                                                    DBdataTran, _
                                                                    ChiaveRigaIns, _
                                                                    ChiaveOrdineProgrammaOri, _
                                                                    ChiaveRigaProgrammaOri) Then


                    Throw New Exception("Er_AggiornaRigaOrdineAcquistoChiaviProgramma")
                End If

                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                '       AGGIORNA  QUANTITA' EVASA IN PRG_PIANI
                '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                'VIENE Chiamato prima perchè se il programma è completato la funzione exit senza fare niente altrimenti 
                'crea un riga a Q.ta'=0 
                If Not AggiornaQuantitaProgrammaDaOrdine(DBdata, _
                                                         DBdataTran, _
                                                         ChiaveRigaProgrammaOri) Then

                    Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine")

                End If

            End If
            ' Builds one note from the non-blank product details, in fixed order Marca, Codice
            ' Commerciale, Caratteristiche, Dimensioni, each written as label, value and a
            ' trailing space. For example, Marca "M1" and Dimensioni "10x20" give "Marca: M1
            ' Dimensioni: 10x20 ". No note is written when all four are blank.
            If AbilitaInsAutoNoteDettagliProdotto Then
                Dim compoestaNota As String = ""
                If (ProdottoIns.Marca & "").Trim <> "" Then
                    compoestaNota = compoestaNota & "Marca: " & ProdottoIns.Marca & " "
                End If
                If (ProdottoIns.CodiceCommerciale & "").Trim <> "" Then
                    compoestaNota = compoestaNota & "Codice Commerciale: " & ProdottoIns.CodiceCommerciale & " "
                End If
                If (ProdottoIns.Caratteristiche & "").Trim <> "" Then
                    compoestaNota = compoestaNota & "Caratteristiche: " & ProdottoIns.Caratteristiche & " "
                End If
                If (ProdottoIns.Dimensioni & "").Trim <> "" Then
                    compoestaNota = compoestaNota & "Dimensioni: " & ProdottoIns.Dimensioni & " "
                End If
                If compoestaNota <> "" Then
                    If Not InserisciNotaRigaOrdine(DBdata, _
                                                   DBdataTran, _
                                                   ChiaveRigaIns, _
                                                   ChiaveOrdine, _
                                                   compoestaNota, _
                                                   TipoNotaRigaOrdineAcquisto.Automatica3, True, False) Then

                        Throw New Exception("er_InserisciNotaRigaOrdine")

                    End If
                End If
            End If

            ' Row references are computed from the product, order key, row key, supplier and order
            ' date. This runs for every product row, and a False result aborts it.
            If Not CalcolaReferenzeRiga(DBdata, _
                                        DBdataTran, _
                                        CodiceProdotto, _
                                        ChiaveOrdine, _
                                        ChiaveRigaIns, _
                                        Fornitore, _
                                        DataOrdine) Then

                Throw New Exception("Er_CalcolaReferenzeRiga")

            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '   RECUPERA TESTATA ORDINE
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''
            TestataOrdineAcq = RecuperaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine)
            ' The header is read only after all row-level work; a non-positive Chiave means it was
            ' not found.
            If TestataOrdineAcq.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataOrdineAcquisto_" & ChiaveOrdine)
            End If


            ' These helpers are needed only for the causale lookup and the lot creation that
            ' follow.
            FunzAne = New FunzioniAnagrafiche(Login)
            FunzCQ = New FunzioniControlloQualita(Login)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '   RECUPERA CAUSALE ACQUISTO
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''
            CausaleAcq = FunzAne.RecuperaCausaleAcquisto(DBdata, DBdataTran, TestataOrdineAcq.Causale)
            ' The causale comes from the stored header, not from the Causale argument, so the
            ' quality rules below follow the header even if the two differ.
            If (CausaleAcq.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaCausaleAcquisto_" & TestataOrdineAcq.Causale)
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' GESTIONE CONTROLLO QUALITA' PER ARTICOLI ELETTRONICI ED ALIMENTARI
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If ProdottoIns.LivelloProd <> FunzioniProdotti.LivelloProdotto.Servizi Then
                If Not CausaleAcq.TipoCausale = FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti Then

                    Dim CQarticolo As FunzioniProdotti.ParametriControlloQualita

                    ' Quality parameters are read by product code inside the same transaction.
                    CQarticolo = FunzProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, _
                                                                                          DBdataTran, _
                                                                                          CodiceProdotto)

                    ' A lot is created only when the product has traceability or incoming
                    ' inspection enabled and is also set to create lots from purchase orders.
                    If CQarticolo.Tracciabilita OrElse CQarticolo.controllaIngresso Then
                        If CQarticolo.creaLottoConOrdAcq Then
                            Dim chiavelotto As Integer
                            Dim LottoArticolo As FunzioniControlloQualita.TestataLotto
                            Dim ChiaveGiacenzaLotto As Integer
                            ' Supplier and order date come from the stored header rather than the
                            ' arguments, and the quantity is the row's. The origin is
                            ' OrdineAcquisto with this row key and the header key, which ties the
                            ' lot to the new row.
                            chiavelotto = FunzCQ.InserisciTestataLotto(DBdata, DBdataTran, _
                                                                       FunzioniControlloQualita.TipoLotto.Acquisto, _
                                                                       "", _
                                                                       TestataOrdineAcq.Fornitore, _
                                                                       CodiceProdotto, _
                                                                       Magazzino, _
                                                                       TestataOrdineAcq.DataOrdine, _
                                                                       0, _
                                                                       Quantita, _
                                                                       FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineAcquisto, _
                                                                       ChiaveRigaIns, _
                                                                       TestataOrdineAcq.Chiave, _
                                                                       "")
                            If chiavelotto <= 0 Then
                                Throw New Exception("er_InserisciTestataLotto_AUTOORDACQ_" & CodiceProdotto)
                            End If
                            ' The lot is read back because the stock record needs its stored type,
                            ' internal and external lot codes and product, while the insert
                            ' returns only a key.
                            LottoArticolo = FunzCQ.RecuperaTestataLotto(DBdata, DBdataTran, chiavelotto)
                            If LottoArticolo.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestatLotto_AUTOORDACQ_" & CodiceProdotto)
                            End If

                            ' Opens the lot's stock record in the row's warehouse. A non-positive
                            ' key at any of the three lot steps aborts the row.
                            ChiaveGiacenzaLotto = FunzCQ.InserisciGiacenzaLotto(DBdata, DBdataTran, chiavelotto, _
                                                  LottoArticolo.TipoLotto, _
                                                  LottoArticolo.LottoInterno, _
                                                  LottoArticolo.LottoEsterno, _
                                                  LottoArticolo.CodiceProdotto, _
                                                  Magazzino)
                            If ChiaveGiacenzaLotto <= 0 Then
                                Throw New Exception("er_InserisciGiacenzaLotto_AUTOORDACQ_" & CodiceProdotto)
                            End If
                        End If
                    End If

                End If
            End If
            End If
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '   AGGIORNA ORDINE D'ACQUISTO
            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If AggiornaTestataOrdine Then
                ' The header is refreshed last so it reflects the row just added and everything
                ' attached to it. It is skipped when AggiornaTestataOrdine is False, and both
                ' flags passed here are fixed to True.
                If Not AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, True, True) Then
                    Throw New Exception("er_AggiornaTestataOrdineAcquisto")
                End If
            End If


            ' Reached only with a positive key, since the check after the insert throws otherwise.
            Return ChiaveRigaIns

        Catch ex As Exception
            ' Every failure above ends here: it is logged with the current user and reported as
            ' -1, with nothing rolled back.
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Builds and runs the INSERT for one row, then returns its CHIAVE as read back afterwards. It
    ''' returns 0 when the key cannot be read and -1 on any exception. Most values are embedded in
    ''' the SQL text, while session, user, program, the order key (twice) and the production line
    ''' are bound as ODBC parameters. Fields maintained by later steps start at zero, empty or
    ''' 'false'.
    ''' </summary>
    Private Function InserisciRigaOrdineAcquisto_Dati(ByRef DBdata As OdbcConnection, _
                                                      ByRef DBdataTran As OdbcTransaction, _
                                                      ByVal ChiaveOrdine As String, _
                                                      ByVal NumeroOrdine As String, _
                                                      ByVal DataOrdine As Integer, _
                                                      ByVal Fornitore As String, _
                                                      ByVal Causale As String, _
                                                      ByVal DataConsegnaRichiesta As Integer, _
                                                      ByVal DataConsegnaConfermata As Integer, _
                                                      ByVal DataCreazioneRiga As Integer, _
                                                      ByVal TipoRiga As TipoRigaCicloAttivo, _
                                                      ByVal Prodotto As String, _
                                                      ByVal Magazzino As String, _
                                                      ByVal UnitaMisura As String, _
                                                      ByVal Quantita As Decimal, _
                                                      ByVal Valuta As String, _
                                                      ByVal Prezzo As Decimal, _
                                                      ByVal Sconto1 As Decimal, _
                                                      ByVal Sconto2 As Decimal, _
                                                      ByVal Sconto3 As Decimal, _
                                                      ByVal Sconto4 As Decimal, _
                                                      ByVal Sconto5 As Decimal, _
                                                      ByVal Sconto6 As Decimal, _
                                                      ByVal Sconto7 As Decimal, _
                                                      ByVal Sconto8 As Decimal, _
                                                      ByVal Sconto9 As Decimal, _
                                                      ByVal ConfermaPrz As StatoConfermaPrezzo, _
                                                      ByVal Riferimenti As String, _
                                                      ByVal DataRiferimenti As Integer, _
                                                      ByVal DataArrivoEffettivo As Integer, _
                                                      ByVal AvanzamentoBollettazione As AvanzamentoOrdineAcquisto, _
                                                      ByVal ValoreBollettato As Double, _
                                                      ByVal QuantitaRicevuta As Double, _
                                                      ByVal AvanzamentoFatturazione As AvanzamentoOrdineAcquisto, _
                                                      ByVal ValoreFatturato As Double, _
                                                      ByVal QuantitaEvasa As Double, _
                                                      ByVal CodiceCommessa As String, _
                                                      ByVal CreaComponenteInCommessa As TipoCreaComponenteInCommessa, _
                                                      ByVal VoceDiCosto As String, _
                                                      ByVal LineaProduzione As String, _
                                                      ByVal DescProdotto As String, _
                                                      ByVal CodiceIVA As String, _
                                                      ByVal CentroDiCosto As String, _
                                                      ByVal KKit As Integer, _
                                                      ByVal PrezzoScontato As Decimal, _
                                                      ByVal PrezzoScontatoVa As Decimal) As Integer

        Try
            Dim SqlString As String
            ' DATAAPPR takes the confirmed delivery date when it is nonzero, otherwise the
            ' requested date, otherwise it stays 0. For example, a confirmed date of 0 with a
            ' requested date set stores the requested date.
            Dim DataConsegnaManufacturing As Integer = 0
            Dim EsitoValidazione As Integer

            If DataConsegnaConfermata <> 0 Then
                DataConsegnaManufacturing = DataConsegnaConfermata
            ElseIf DataConsegnaRichiesta <> 0 Then
                DataConsegnaManufacturing = DataConsegnaRichiesta
            End If

            ' Generic-comment and destination rows always store quantity 1, whatever was passed
            ' in.
            If TipoRiga = TipoRigaCicloAttivo.CommentoGenerico OrElse TipoRiga = TipoRigaCicloAttivo.Destinazione Then
                Quantita = 1
            End If

            ' The column list must match the VALUES order built below value by value. Adding a
            ' column means adding its value at the same position, including inside the Select Case
            ' branches.
            SqlString = "INSERT INTO dt_ordacq_rows (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEORDINE,NUMEROORDINE,DATAORDINE,RIGAORDINE,CODICEFORNITORE,CAUSALE,"
            SqlString = SqlString & "DATACONSEGNARICHIESTA,DATACONSEGNACONFERMATA,DATACREAZIONERIGA,TIPORIGA,CODICEPRODOTTO,MAGAZZINO,UM,QUANTITA,VALUTA,PREZZO,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,SCONTO6,SCONTO7,SCONTO8,SCONTO9,PREZZODADEFINIRE,"
            SqlString = SqlString & "RIFERIMENTI,DATARIFERIMENTI,DATAARRIVOEFFETTIVO,AVANZAMETOBOLLETTAZIONE,VALOREBOLLETTATO,QUANTITARICEVUTA,AVANZAMETOFATTURAZIONE,VALOREFATTURATO,QUANTITAEVASA,CODICECOMMESSA,CREACOMPONENTEINCOMMESSA,"
            SqlString = SqlString & "VOCEDICOSTO,SALDARIGAORDINE,LINEAPRODUZIONE,ANNOCONSEGNA,SETTIMANACONSEGNA,CHIAVEORDPRGORI,CHIAVERIGAPRGORI,AVANQTACONFPRG,DATAAPPR,DESCPRODOTTO,CODICEIVA,PRIORITA,QTAPRIOR,CENTRODICOSTO,KKIT,ETICHETTESTAMPATE,PREZZOSCONTATO,PREZZOSCONTATOVA)"
            ' INUSE starts at 0 and PRGINUSE empty, while USERINUSE receives the session ID as the
            ' first parameter; the key read-back at the end filters on that session ID.
            SqlString = SqlString & " VALUES(0,?,'',"
            ' PWDATA uses the database clock; user and program are the second and third
            ' parameters.
            SqlString = SqlString & "CURRENT_TIMESTAMP,?,?,"
            ' Text values pass through Utility.ValidateString with Generico matching before being
            ' quoted; every quoted text value below is handled the same way.
            SqlString = SqlString & "'" & Utility.ValidateString(Login.Azienda, MatchType.Generico) & "','',"
            ' CHIAVE is the current table maximum plus one, or 1 on an empty table, computed by
            ' the database inside the INSERT itself.
            SqlString = SqlString & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_ordacq_rows AS NEWK)," 'CHIAVE
            SqlString = SqlString & "?,"
            SqlString = SqlString & "'" & Utility.ValidateString(NumeroOrdine, MatchType.Generico) & "',"
            SqlString = SqlString & CStr(DataOrdine) & ","
            ' RIGAORDINE numbers rows within the order: if rows 1, 2 and 3 already exist, the new
            ' row gets 4, and the first row of an order gets 1. Its placeholder is the fifth
            ' parameter, the second copy of the order key.
            SqlString = SqlString & "(SELECT COALESCE(MAX(RIGAORDINE)+1,1) FROM dt_ordacq_rows AS NEWORD WHERE CHIAVEORDINE=?),"
            SqlString = SqlString & "'" & Utility.ValidateString(Fornitore, MatchType.Generico) & "',"
            SqlString = SqlString & "'" & Utility.ValidateString(Causale, MatchType.Generico) & "',"

            SqlString = SqlString & CStr(DataConsegnaRichiesta) & ","
            SqlString = SqlString & CStr(DataConsegnaConfermata) & ","
            SqlString = SqlString & CStr(DataCreazioneRiga) & ","

            ' TipoRiga is stored as its integer enum value.
            SqlString = SqlString & CInt(TipoRiga) & ","
            SqlString = SqlString & "'" & Utility.ValidateString(Prodotto, MatchType.Generico) & "',"
            SqlString = SqlString & "'" & Utility.ValidateString(Magazzino, MatchType.Generico) & "',"
            SqlString = SqlString & "'" & Utility.ValidateString(UnitaMisura, MatchType.Generico) & "',"
            ' Each amount is rounded to six decimals and any comma is turned into a dot, so a
            ' culture that prints 12,5 still yields the SQL literal 12.5. Every numeric amount
            ' below uses the same conversion.
            SqlString = SqlString & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & "'" & Utility.ValidateString(Valuta, MatchType.Generico) & "',"
            SqlString = SqlString & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(Sconto4, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(Sconto5, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(Sconto6, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(Sconto7, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(Sconto8, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(Sconto9, 6).ToString.Replace(",", ".") & ","
            ' PREZZODADEFINIRE receives the integer value of the price-confirmation state.
            SqlString = SqlString & CInt(ConfermaPrz) & ","
            SqlString = SqlString & "'" & Utility.ValidateString(Riferimenti & "", MatchType.Generico) & "',"
            SqlString = SqlString & CStr(DataRiferimenti) & ","
            SqlString = SqlString & "0,"

            ' Billing progress is stored as one letter: NonIniziata N, Parziale P, Completata C.
            ' Invoicing progress below uses the same mapping.
            Select Case AvanzamentoBollettazione
                Case AvanzamentoOrdineAcquisto.NonIniziata
                    SqlString = SqlString & "'N',"
                Case AvanzamentoOrdineAcquisto.Parziale
                    SqlString = SqlString & "'P',"
                Case AvanzamentoOrdineAcquisto.Completata
                    SqlString = SqlString & "'C',"
            End Select

            SqlString = SqlString & Math.Round(ValoreBollettato, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(QuantitaRicevuta, 6).ToString.Replace(",", ".") & ","

            Select Case AvanzamentoFatturazione
                Case AvanzamentoOrdineAcquisto.NonIniziata
                    SqlString = SqlString & "'N',"
                Case AvanzamentoOrdineAcquisto.Parziale
                    SqlString = SqlString & "'P',"
                Case AvanzamentoOrdineAcquisto.Completata
                    SqlString = SqlString & "'C',"
            End Select

            SqlString = SqlString & Math.Round(ValoreFatturato, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(QuantitaEvasa, 6).ToString.Replace(",", ".") & ","

            SqlString = SqlString & "'" & Utility.ValidateString(CodiceCommessa & "", MatchType.Generico) & "',"

            ' The commessa component mode is stored as a code: NonCreare as an empty string,
            ' CreaAggiuntivo A, CreaAnticipi B, CreaComponente C.
            Select Case CreaComponenteInCommessa
                Case TipoCreaComponenteInCommessa.NonCreare
                    SqlString = SqlString & "'',"
                Case TipoCreaComponenteInCommessa.CreaAggiuntivo
                    SqlString = SqlString & "'A',"
                Case TipoCreaComponenteInCommessa.CreaAnticipi
                    SqlString = SqlString & "'B',"
                Case TipoCreaComponenteInCommessa.CreaComponente
                    SqlString = SqlString & "'C',"
            End Select

            SqlString = SqlString & "'" & Utility.ValidateString(VoceDiCosto & "", MatchType.Generico) & "',"
            ' SALDARIGAORDINE starts as the text 'false'; LINEAPRODUZIONE is the sixth parameter.
            SqlString = SqlString & "'false',?,"

            ' ANNOCONSEGNA takes the first four characters of the requested delivery date and
            ' SETTIMANACONSEGNA its week from Utility.WeekOfYear. Both are 0 when Utility.IsDate
            ' does not accept the value.
            If Utility.IsDate(DataConsegnaRichiesta) Then
                SqlString = SqlString & DataConsegnaRichiesta.ToString.Substring(0, 4) & ","
                SqlString = SqlString & Utility.WeekOfYear(DataConsegnaRichiesta) & ","
            Else
                SqlString = SqlString & "0,0,"
            End If

            ' The two programme keys and AVANQTACONFPRG start at 0; the public method later passes
            ' the original programme keys for this row to
            ' AggiornaRigaOrdineAcquistoChiaviProgramma when both are positive. DATAAPPR gets the
            ' delivery date chosen at the top.
            SqlString = SqlString & "0,0,0," & DataConsegnaManufacturing & ","
            SqlString = SqlString & "'" & Utility.ValidateString(DescProdotto, MatchType.Generico) & "',"
            SqlString = SqlString & "'" & Utility.ValidateString(CodiceIVA, MatchType.Generico) & "',"
            ' PRIORITA and QTAPRIOR both start at 0.
            SqlString = SqlString & 0 & ",0,"
            SqlString = SqlString & "'" & Utility.ValidateString(CentroDiCosto, MatchType.Generico) & "',"
            ' KKIT comes from the argument and ETICHETTESTAMPATE starts at 0.
            SqlString = SqlString & KKit & ",0,"
            SqlString = SqlString & Math.Round(PrezzoScontato, 6).ToString.Replace(",", ".") & ","
            SqlString = SqlString & Math.Round(PrezzoScontatoVa, 6).ToString.Replace(",", ".")
            SqlString = SqlString & ")"

            ' The command uses the caller's connection and transaction, so the insert and every
            ' later step of the public method share one transaction.
            Dim DbCmd As New OdbcCommand(SqlString, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position, not by name; these names are labels only. The
            ' Add order must follow the placeholder order: session, user, program, order key for
            ' CHIAVEORDINE, order key again for the RIGAORDINE subquery, production line.
            DbCmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            DbCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            DbCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Integer.Parse runs on the order key received as a String; a non-numeric value throws
            ' and the method returns -1.
            DbCmd.Parameters.AddWithValue("CHIAVEORDINE", Integer.Parse(ChiaveOrdine))
            DbCmd.Parameters.AddWithValue("CHIAVEORDINE_RIGA", Integer.Parse(ChiaveOrdine))
            DbCmd.Parameters.AddWithValue("LINEAPRODUZIONE", LineaProduzione & "")
            ' Exactly one affected row is required; any other count is treated as a failed insert.
            EsitoValidazione = DbCmd.ExecuteNonQuery()
            ''VALIDAZIONE DEI DATI TRANSITATI IN CASO DI LOGIN NON PRENOTATA
            If EsitoValidazione <> 1 Then
                Throw New Exception("er_InserisciRigaOrdineAcquisto_Dati")
            End If

            '''''RI-RECUPERA LA CHIAVE IN QUANTO NON CI SONO ONTROLLI SULLA PW
            Dim ChiaveOrdineIns As Integer = 0
            ' The key is read back as the highest CHIAVE carrying this session ID. CHIAVE is
            ' assigned as the table maximum plus one, so the row just inserted has the highest key
            ' among this session's rows.
            SqlString = "SELECT MAX(CHIAVE) FROM dt_ordacq_rows WHERE USERINUSE=?"
            DbCmd = New OdbcCommand(SqlString, DBdata, DBdataTran)
            DbCmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Dim IdRicerca As String

            ' A null result concatenated with an empty string gives an empty string, which leaves
            ' the key at 0; the public method treats 0 as failure.
            IdRicerca = DbCmd.ExecuteScalar & ""
            If Not IdRicerca = "" Then
                ChiaveOrdineIns = Integer.Parse(IdRicerca)
            End If

            Return ChiaveOrdineIns

        Catch ex As Exception

            ' Logged with the current user and reported as -1; this method rolls nothing back,
            ' leaving that to the transaction's owner.
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try

    End Function

End Class
