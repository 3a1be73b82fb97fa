' Copies a purchase order into a new one inside the caller's ODBC transaction, and returns the new
' order key or -1. It creates the header first, then copies the lines in two passes. The first
' pass copies standalone rows and kit parents and records each kit's new key. The second pass
' copies kit components and attaches them to those new parent keys. For rows tied to a commessa,
' it also raises the linked commessa detail quantity and creates and links a new request. Finally
' it copies selected header notes, refreshes header totals and VAT exemption, and advances the
' numbering counter of the causale.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Header values come from the arguments rather than from the original order, whose key is used
    ''' only to read its lines and header notes. The Abilita flags choose between the
    ''' commessa-linked copy path and the plain copy path. The return value is the new order key, or
    ''' -1 after any failure.
    ''' </summary>
    Public Function CopiaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdineOriginale As Integer, ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal Fornitore As String, ByVal Causale As String, _
                            ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal ModalitaPagamento As String, ByVal Valuta As String, ByVal Vettore As String, ByVal Vettore2 As String, ByVal IndirizzoPartenza As String, ByVal IndirizzoAltElementoAssociato As String, ByVal IndirizzoAltIndirizzoAssociato As Integer, ByVal Banca As String, ByVal Magazzino As String, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal ContattoRifFornitore As Integer, ByVal ContattoRifSpedizione As Integer, ByVal ListaChiaviRigheOrdineInTransito As String, _
                            ByVal AbilitaCreazioneListini As Boolean, ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AbilitaInsAutoComponenteInCommessa As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean, ByVal Imballi As String, ByVal Riferimenti As String, ByVal Ricorsivo As Periodo, ByVal ContrattoRiferimento As Integer, ByVal DataDecorrenzaPagamento As Integer) As Integer

        ' Stays 0 until the header is created; if an exception is thrown later, the catch block
        ' returns -1 rather than this value.
        Dim ChiaveNuovoOrdine As Integer
        Try
            ' Both helpers are built from the same Login and reused for every row, so all commessa
            ' and request changes run on the caller's connection and transaction.
            Dim ObjFunzCommesse As New FunzioniCommessa(Login)
            Dim ObjFunzRich As New FunzioniRichieste(Login)

            ' The trimmed check, with & "" to absorb Nothing, means a blank LINEAACQUISTODEFAULT
            ' leaves this empty instead of passing whitespace on to the request links.
            Dim ListaChiaviDDT As String = ""
            If Login.ParametriAziendali.ContainsKey("LINEAACQUISTODEFAULT") Then
                If (Login.ParametriAziendali("LINEAACQUISTODEFAULT") & "").trim() <> "" Then
                    ListaChiaviDDT = Login.ParametriAziendali("LINEAACQUISTODEFAULT")
                End If
            End If

            ' Orders start as NormaleConfermata unless USAAPPROVAZIONEDOC is present and
            ' non-blank. Boolean.Parse accepts only True or False text, so any other value throws
            ' here and the method returns -1 before anything is written.
            Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("GestionePegasoweb", "CICLOPASSIVO", True)
            Dim abilitaApprovazione As StatoApprovazioneDoc = StatoApprovazioneDoc.NormaleConfermata
            Dim approvazioneAbilitata As Boolean = If(Parametri.ContainsKey("USAAPPROVAZIONEDOC") AndAlso (Parametri("USAAPPROVAZIONEDOC") & "").Trim() <> "", Boolean.Parse(Parametri("USAAPPROVAZIONEDOC")), False)
            If (approvazioneAbilitata) Then
                abilitaApprovazione = StatoApprovazioneDoc.NormaleDaConfermare
            End If

            'Creazione della testata del nuovo ordine 
            ChiaveNuovoOrdine = CreaTestataOrdineAcquisto(DBdata, DBdataTran, NumeroOrdine, DataOrdine, Fornitore, Causale, Valuta, ModalitaSpedizione, ModalitaConsegna, ModalitaPagamento, Vettore, Vettore2, IndirizzoPartenza, IndirizzoAltElementoAssociato, IndirizzoAltIndirizzoAssociato, Riferimenti, True, Banca, Magazzino, DataConsegnaRichiesta, DataConsegnaConfermata, ContattoRifFornitore, ContattoRifSpedizione, Imballi, Ricorsivo, ContrattoRiferimento, abilitaApprovazione, DataDecorrenzaPagamento)
            ' A non-positive key means the header insert failed; stopping here keeps rows from
            ' being written against key 0.
            If ChiaveNuovoOrdine <= 0 Then Throw New System.Exception("er_CreaTestataOrdineAcquisto")
            ' Maps the original kit key to the new key of the first row copied with that kit key,
            ' so components can later be reattached to their copied parent.
            Dim listaKKit As New Hashtable
            ' The original lines are read once and walked twice; the order of the two passes
            ' matters because the second pass needs the keys collected in the first.
            Dim ListaRigheOrdine As ArrayList = RecuperaRigheOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdineOriginale, "", True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
            For Each RigaOrdine As RigaOrdineAcquisto In ListaRigheOrdine
                Dim newRigaOrdineKey As Integer = 0
                ' First pass: only rows outside any kit (KKit 0) and kit parents (KKit equal to
                ' their own key) are copied here, and components are left for the second pass.
                If RigaOrdine.KKit = 0 OrElse (RigaOrdine.KKit <> 0 AndAlso RigaOrdine.KKit = RigaOrdine.Chiave) Then
                    Dim AssoggettamentoIVACoded As String = ""

                    Dim ObjFunzListini As New FunzioniListini(Login)
                    Dim prodottoCodice As String = ""
                    Dim serialeCodice As String = ""
                    ' Only Normale and Seriale rows supply a product or serial code for the VAT
                    ' lookup; for any other row type both codes stay empty.
                    Select Case RigaOrdine.TipoRiga
                        Case TipoRigaCicloAttivo.Normale
                            prodottoCodice = RigaOrdine.Prodotto
                        Case TipoRigaCicloAttivo.Seriale
                            serialeCodice = RigaOrdine.Prodotto
                    End Select
                    ' The VAT treatment is looked up again for the supplier and product as a
                    ' purchase. The commessa-linked branch ignores this value and keeps the
                    ' original row's CodiceIVA instead.
                    Dim codiceIVA As FunzioniAnagrafiche.AssoggettamentoFiscale = ObjFunzListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, Fornitore, prodottoCodice, serialeCodice, 0, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
                    AssoggettamentoIVACoded = (codiceIVA.Codice & "").Trim()

                    Select Case RigaOrdine.TipoRiga
                        Case TipoRigaCicloAttivo.Normale
                            'riga non Kit --> INSERISCE SIA KIT FIGLIO SIA NON KIT
                            'Inserisco al volo le richieste, allegandole al kit padre.
                            If AbilitaCreazioneListini OrElse AbilitaInsAutoAggiuntiviInCommessa OrElse AbilitaInsAutoAnticipiInCommessa OrElse AbilitaInsAutoComponenteInCommessa Then
                                ' Commessa path: the row is inserted with today's date as a
                                ' yyyyMMdd integer and with the original VAT code and kit key. The
                                ' kit key is fixed afterwards for parents.
                                newRigaOrdineKey = InserisciRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveNuovoOrdine, RigaOrdine.DataConsegnaRichiesta, RigaOrdine.DataConsegnaConfermata, CInt(System.DateTime.Now.ToString("yyyyMMdd")), RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, RigaOrdine.Quantita, RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ConfermaPrz, RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, RigaOrdine.CodiceCommessa, RigaOrdine.CreaComponenteInCommessa, RigaOrdine.VoceDiCosto, RigaOrdine.LineaProduzione, "", TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, False, 0, 0, RigaOrdine.DescProdotto, RigaOrdine.TipoRiga, RigaOrdine.Magazzino, RigaOrdine.CodiceIVA, RigaOrdine.CentroDiCosto, RigaOrdine.KKit)
                                If newRigaOrdineKey <= 0 Then Throw New System.Exception("er_InserisciRigaOrdineAcquisto")
                                Dim dettRigaComm As FunzioniCommessa.DettaglioRigaCommessa = Nothing
                                ' estraggo la richiesta legata alla riga che seleziono
                                Dim ListaRichiesteLegami As ArrayList = ObjFunzRich.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, RigaOrdine.Chiave, RigaOrdine.ChiaveOrdine, TipoOrdine.OrdineAFornitore)
                                For Each LR As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichiesteLegami
                                    ' Only a link with a real request key counts, and Exit For
                                    ' stops after the first one, so at most one commessa detail is
                                    ' adjusted per row.
                                    If (LR.ChiaveRigaOrdine = RigaOrdine.Chiave AndAlso LR.ChiaveRichiesta > 0) Then
                                        'aggiungo la quantità della richiesta del kit padre alla richiesta del componente nella commessa
                                        Dim richiesta As FunzioniRichieste.Richiesta = ObjFunzRich.RecuperaRichiesta(DBdata, DBdataTran, LR.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                        If (richiesta.Chiave <= 0) Then Throw New System.Exception("er_RecuperaRichiesta_" & LR.ChiaveRichiesta)

                                        dettRigaComm = ObjFunzCommesse.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, richiesta.ChiaveDettaglioRigaCommessa)
                                        If dettRigaComm.Chiave <= 0 Then Throw New System.Exception("er_RecuperaDettaglioRigaCommessa_" & richiesta.ChiaveDettaglioRigaCommessa)

                                        ' The detail quantity grows by the copied row's quantity.
                                        ' For example, a detail at 10 with a row quantity of 4
                                        ' becomes 14, so the new request below has room under the
                                        ' commessa.
                                        If Not ObjFunzCommesse.ModificaDettaglioRigaCommessa(DBdata, DBdataTran, dettRigaComm.Chiave, dettRigaComm.Prodotto, dettRigaComm.Quantita + CDbl(RigaOrdine.Quantita), dettRigaComm.Recupero) Then
                                            Throw New System.Exception("er_COPIA_ModificaDettaglioRigaCommessa_key_" & dettRigaComm.Chiave)
                                        End If
                                        Exit For
                                    End If

                                Next

                                Dim newRichiestaKey As Integer = 0
                                ' The request, link and automatic notes are created only when a
                                ' linked commessa detail was found above; otherwise the row is
                                ' copied without them.
                                If (dettRigaComm.Chiave > 0) Then
                                    ' The new request takes the detail's product and unit but the
                                    ' order row's quantity and commessa code, so it matches the
                                    ' quantity just added to the detail.
                                    newRichiestaKey = ObjFunzRich.InserisciRichiestaDaCommessa(DBdata, DBdataTran, dettRigaComm.Prodotto, dettRigaComm.UnitaMisura, RigaOrdine.Quantita, dettRigaComm.Chiave, RigaOrdine.CodiceCommessa, "Creata Aut. Da Ordine Acquisto")
                                    If (newRichiestaKey <= 0) Then
                                        Throw New System.Exception("er_InserisciRichiesta_Prodotto_" & dettRigaComm.Prodotto)
                                    End If

                                    ' Ties the new request to the new order and row for the full
                                    ' row quantity, and passes the LINEAACQUISTODEFAULT keys read
                                    ' at the start.
                                    If Not ObjFunzRich.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, newRichiestaKey, ChiaveNuovoOrdine, TipoOrdine.OrdineAFornitore, newRigaOrdineKey, CDbl(RigaOrdine.Quantita), ListaChiaviDDT, RigaOrdine.DataConsegnaRichiesta, 0, Nothing, 0, 0, Nothing, 0) Then
                                        Throw New System.Exception("er_InserisciRichiesteRigheOrdiniLegami_keyRichiesta_" & newRichiestaKey)
                                    End If

                                    ' Automatica1 holds only the component's full code;
                                    ' Automatica2 below holds a readable sentence with quantity,
                                    ' user and today's date.
                                    Dim valoreNota = dettRigaComm.CodiceCompleto
                                    If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, newRigaOrdineKey, ChiaveNuovoOrdine, valoreNota, TipoNotaRigaOrdineAcquisto.Automatica1, False, False) Then
                                        Throw New System.Exception("er_InserisciNotaRigaOrdine_keyOrdine_" & ChiaveNuovoOrdine)
                                    End If

                                    valoreNota = "Richiesta di " & RigaOrdine.Quantita & " pezzi fatta da " & Login.DescrizioneUtente & " il " & System.DateTime.Now.ToString("dd/MM/yyyy") & " per il componente " & dettRigaComm.CodiceCompleto
                                    If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, newRigaOrdineKey, ChiaveNuovoOrdine, valoreNota, TipoNotaRigaOrdineAcquisto.Automatica2, False, False) Then
                                        Throw New System.Exception("er_InserisciNotaRigaOrdine_KOrdine" & ChiaveNuovoOrdine)
                                    End If

                                End If
                            Else
                                ' Plain path for Normale rows when no commessa flag is set: the
                                ' freshly looked-up VAT code replaces the original one.
                                newRigaOrdineKey = InserisciRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveNuovoOrdine, RigaOrdine.DataConsegnaRichiesta, RigaOrdine.DataConsegnaConfermata, CInt(System.DateTime.Now.ToString("yyyyMMdd")), RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, RigaOrdine.Quantita, RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ConfermaPrz, RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, RigaOrdine.CodiceCommessa, RigaOrdine.CreaComponenteInCommessa, RigaOrdine.VoceDiCosto, RigaOrdine.LineaProduzione, "", TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, False, 0, 0, RigaOrdine.DescProdotto, RigaOrdine.TipoRiga, RigaOrdine.Magazzino, AssoggettamentoIVACoded, RigaOrdine.CentroDiCosto, RigaOrdine.KKit)
                                If newRigaOrdineKey <= 0 Then Throw New System.Exception("er_InserisciRigaOrdineAcquisto_TipoRiga_" & RigaOrdine.TipoRiga)
                            End If
                        ' Serial and all other row types are always copied plainly with the
                        ' looked-up VAT code, whatever the Abilita flags say. Their insert result
                        ' is checked by the shared test after the Select.
                        Case Else
                            'riga NON KIT
                            newRigaOrdineKey = InserisciRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveNuovoOrdine, RigaOrdine.DataConsegnaRichiesta, RigaOrdine.DataConsegnaConfermata, CInt(System.DateTime.Now.ToString("yyyyMMdd")), RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, RigaOrdine.Quantita, RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ConfermaPrz, RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, RigaOrdine.CodiceCommessa, RigaOrdine.CreaComponenteInCommessa, RigaOrdine.VoceDiCosto, RigaOrdine.LineaProduzione, "", TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, False, 0, 0, RigaOrdine.DescProdotto, RigaOrdine.TipoRiga, RigaOrdine.Magazzino, AssoggettamentoIVACoded, RigaOrdine.CentroDiCosto, RigaOrdine.KKit)
                    End Select

                    ' Catches a failed insert from the Case Else branch, which has no check of its
                    ' own, and re-checks the other branches.
                    If newRigaOrdineKey <= 0 Then Throw New System.Exception("er_InserisciRigaOrdineAcquisto")

                    'inserisco le note della riga di ordine selezionata
                    For Each Nota As FunzioniCommenti.Nota In RigaOrdine.ListaNote
                        ' Only user notes are copied from the original row; automatic notes are
                        ' not carried over, because the commessa path writes fresh ones.
                        If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente Then
                            ' The note text is passed through ValidateString as free text, and the
                            ' RIPORTASUORDINE flag is kept, so the note reappears on printed
                            ' orders as it did on the original.
                            If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, newRigaOrdineKey, ChiaveNuovoOrdine, Utility.ValidateString(Nota.Testo, MatchType.TestoLibero), TipoNotaRigaOrdineAcquisto.Utente, CBool(Nota.CampiCodice("RIPORTASUORDINE")), False) Then
                                Throw New System.Exception("er_InserisciNotaRigaOrdine")
                            End If
                        End If
                    Next

                    ' A kit parent was inserted still carrying the old kit key. Here it is re-read
                    ' and saved again with its own new key as the final argument and with price
                    ' confirmation reset to NonConfermato; the other stored values are passed back
                    ' as read.
                    If RigaOrdine.KKit <> 0 AndAlso RigaOrdine.KKit = RigaOrdine.Chiave Then
                        Dim rigaKappaKitNew As RigaOrdineAcquisto = RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, newRigaOrdineKey, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If rigaKappaKitNew.Chiave <= 0 Then Throw New System.Exception("er_RecuperaRigaOrdineAcquisto_" & newRigaOrdineKey)
                        ' Passing the re-read values rather than the original row keeps whatever
                        ' the insert stored, such as a summed quantity.
                        If Not ModificaRigaOrdineAcquisto(DBdata, DBdataTran, rigaKappaKitNew.Chiave, rigaKappaKitNew.DataConsegnaRichiesta, rigaKappaKitNew.DataConsegnaConfermata, rigaKappaKitNew.Magazzino, rigaKappaKitNew.Quantita, rigaKappaKitNew.UnitaMisura, rigaKappaKitNew.Prezzo, rigaKappaKitNew.Sconto1, rigaKappaKitNew.Sconto2, rigaKappaKitNew.Sconto3, rigaKappaKitNew.Sconto4, rigaKappaKitNew.Sconto5, rigaKappaKitNew.Sconto6, rigaKappaKitNew.Sconto7, rigaKappaKitNew.Sconto8, rigaKappaKitNew.Sconto9, StatoConfermaPrezzo.NonConfermato, rigaKappaKitNew.Riferimenti, rigaKappaKitNew.DataRiferimenti, False, New Hashtable(), rigaKappaKitNew.DescProdotto, rigaKappaKitNew.VoceDiCosto, rigaKappaKitNew.CodiceIVA, rigaKappaKitNew.CentroDiCosto, rigaKappaKitNew.Chiave) Then
                            Throw New System.Exception("er_ModificaRigaOrdine_" & rigaKappaKitNew.Chiave)
                        End If
                    End If

                    ' Only the first copied row with each kit key is recorded, so the map points
                    ' at the kit parent. Rows outside kits all share key 0, which the second pass
                    ' never reads.
                    If Not listaKKit.ContainsKey(RigaOrdine.KKit) Then
                        'se contiene la chiave significa che non è la prima riga di un componente all'interno di un kit, quindi non deve essere caricata la chiave
                        listaKKit.Add(RigaOrdine.KKit, newRigaOrdineKey)
                    End If
                End If
            Next

            'Inserisco tutti i componenti che seguono i kit
            For Each RigaOrdine As RigaOrdineAcquisto In ListaRigheOrdine
                ' Second pass: kit components only, meaning rows whose KKit is set and differs
                ' from their own key.
                If RigaOrdine.KKit <> 0 AndAlso RigaOrdine.KKit <> RigaOrdine.Chiave Then
                    Dim AssoggettamentoIVACoded As String = ""

                    Dim ObjFunzListini As New FunzioniListini(Login)
                    Dim prodottoCodice As String = ""
                    Dim serialeCodice As String = ""
                    Select Case RigaOrdine.TipoRiga
                        Case TipoRigaCicloAttivo.Normale
                            prodottoCodice = RigaOrdine.Prodotto
                        Case TipoRigaCicloAttivo.Seriale
                            serialeCodice = RigaOrdine.Prodotto
                    End Select
                    Dim codiceIVA As FunzioniAnagrafiche.AssoggettamentoFiscale = ObjFunzListini.RecuperaAssoggettamentoIva(DBdata, DBdataTran, Fornitore, prodottoCodice, serialeCodice, 0, False, FunzioniAnagrafiche.TipoCausale.Acquisto)
                    AssoggettamentoIVACoded = (codiceIVA.Codice & "").Trim()
                    ' Translates the old kit key through the map. If the parent was not copied,
                    ' the component gets 0 and is saved outside any kit.
                    Dim KKitNuovo As Integer = 0
                    If listaKKit.ContainsKey(RigaOrdine.KKit) Then
                        KKitNuovo = listaKKit(RigaOrdine.KKit)
                    End If
                    Dim newRigaOrdineKey As Integer = 0
                    ' This test checks three flags and omits AbilitaInsAutoComponenteInCommessa.
                    ' Component rows follow it without regard to TipoRiga, unlike the first pass.
                    If AbilitaCreazioneListini OrElse AbilitaInsAutoAggiuntiviInCommessa OrElse AbilitaInsAutoAnticipiInCommessa Then
                        'riga non Kit --> INSERISCE SIA KIT FIGLIO SIA NON KIT
                        'Inserisco al volo le richieste, allegandole al kit padre.
                        newRigaOrdineKey = InserisciRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveNuovoOrdine, RigaOrdine.DataConsegnaRichiesta, RigaOrdine.DataConsegnaConfermata, CInt(System.DateTime.Now.ToString("yyyyMMdd")), RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, RigaOrdine.Quantita, RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ConfermaPrz, RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, RigaOrdine.CodiceCommessa, RigaOrdine.CreaComponenteInCommessa, RigaOrdine.VoceDiCosto, RigaOrdine.LineaProduzione, "", TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, False, 0, 0, RigaOrdine.DescProdotto, RigaOrdine.TipoRiga, RigaOrdine.Magazzino, RigaOrdine.CodiceIVA, RigaOrdine.CentroDiCosto, KKitNuovo)
                        ' Unlike the first pass, the component insert passes the remapped
                        ' KKitNuovo, so no follow-up edit of the row is needed.
                        If newRigaOrdineKey <= 0 Then Throw New System.Exception("er_InserisciRigaOrdineAcquisto")
                        Dim dettRigaComm As FunzioniCommessa.DettaglioRigaCommessa = Nothing
                        ' estraggo la richiesta legata alla riga che seleziono
                        Dim ListaRichiesteLegami As ArrayList = ObjFunzRich.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, RigaOrdine.Chiave, RigaOrdine.ChiaveOrdine, TipoOrdine.OrdineAFornitore)
                        For Each LR As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichiesteLegami
                            If (LR.ChiaveRigaOrdine = RigaOrdine.Chiave AndAlso LR.ChiaveRichiesta > 0) Then
                                'aggiungo la quantità della richiesta del kit padre alla richiesta del componente nella commessa
                                Dim richiesta As FunzioniRichieste.Richiesta = ObjFunzRich.RecuperaRichiesta(DBdata, DBdataTran, LR.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                                If (richiesta.Chiave <= 0) Then Throw New System.Exception("er_RecuperaRichiesta_" & LR.ChiaveRichiesta)

                                dettRigaComm = ObjFunzCommesse.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, richiesta.ChiaveDettaglioRigaCommessa)
                                If dettRigaComm.Chiave <= 0 Then Throw New System.Exception("er_RecuperaDettaglioRigaCommessa_" & richiesta.ChiaveDettaglioRigaCommessa)

                                If Not ObjFunzCommesse.ModificaDettaglioRigaCommessa(DBdata, DBdataTran, dettRigaComm.Chiave, dettRigaComm.Prodotto, dettRigaComm.Quantita + CDbl(RigaOrdine.Quantita), dettRigaComm.Recupero) Then
                                    Throw New System.Exception("er_COPIA_ModificaDettaglioRigaCommessa_key_" & dettRigaComm.Chiave)
                                End If
                                Exit For
                            End If

                        Next
                        Dim newRichiestaKey As Integer = 0
                        ' Request, link and the two automatic notes are created only when a
                        ' commessa detail was found for this component.
                        If (dettRigaComm.Chiave > 0) Then
                            newRichiestaKey = ObjFunzRich.InserisciRichiestaDaCommessa(DBdata, DBdataTran, dettRigaComm.Prodotto, dettRigaComm.UnitaMisura, RigaOrdine.Quantita, dettRigaComm.Chiave, RigaOrdine.CodiceCommessa, "Creata Aut. Da Ordine Acquisto")
                            If (newRichiestaKey <= 0) Then
                                Throw New System.Exception("er_InserisciRichiesta_Prodotto_" & dettRigaComm.Prodotto)
                            End If

                            If Not ObjFunzRich.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, newRichiestaKey, ChiaveNuovoOrdine, TipoOrdine.OrdineAFornitore, newRigaOrdineKey, CDbl(RigaOrdine.Quantita), ListaChiaviDDT, RigaOrdine.DataConsegnaRichiesta, 0, Nothing, 0, 0, Nothing, 0) Then
                                Throw New System.Exception("er_InserisciRichiesteRigheOrdiniLegami_keyRichiesta_" & newRichiestaKey)
                            End If

                            Dim valoreNota = dettRigaComm.CodiceCompleto
                            If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, newRigaOrdineKey, ChiaveNuovoOrdine, valoreNota, TipoNotaRigaOrdineAcquisto.Automatica1, False, False) Then
                                Throw New System.Exception("er_InserisciNotaRigaOrdine_keyOrdine_" & ChiaveNuovoOrdine)
                            End If

                            valoreNota = "Richiesta di " & RigaOrdine.Quantita & " pezzi fatta da " & Login.DescrizioneUtente & " il " & System.DateTime.Now.ToString("dd/MM/yyyy") & " per il componente " & dettRigaComm.CodiceCompleto
                            If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, newRigaOrdineKey, ChiaveNuovoOrdine, valoreNota, TipoNotaRigaOrdineAcquisto.Automatica2, False, False) Then
                                Throw New System.Exception("er_InserisciNotaRigaOrdine_KOrdine" & ChiaveNuovoOrdine)
                            End If

                        End If
                    Else
                        'riga NON KIT
                        newRigaOrdineKey = InserisciRigaOrdineAcquisto(DBdata, DBdataTran, ChiaveNuovoOrdine, RigaOrdine.DataConsegnaRichiesta, RigaOrdine.DataConsegnaConfermata, CInt(System.DateTime.Now.ToString("yyyyMMdd")), RigaOrdine.Prodotto, RigaOrdine.UnitaMisura, RigaOrdine.Quantita, RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, RigaOrdine.ConfermaPrz, RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, RigaOrdine.CodiceCommessa, RigaOrdine.CreaComponenteInCommessa, RigaOrdine.VoceDiCosto, RigaOrdine.LineaProduzione, "", TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, False, 0, 0, RigaOrdine.DescProdotto, RigaOrdine.TipoRiga, RigaOrdine.Magazzino, AssoggettamentoIVACoded, RigaOrdine.CentroDiCosto, KKitNuovo)
                        ' The plain component path uses the freshly looked-up VAT code and the
                        ' remapped kit key.
                        If newRigaOrdineKey <= 0 Then Throw New System.Exception("er_InserisciRigaOrdineAcquisto_TipoRiga_" & RigaOrdine.TipoRiga)
                    End If

                    'inserisco le note della riga di ordine selezionata
                    For Each Nota As FunzioniCommenti.Nota In RigaOrdine.ListaNote
                        ' As in the first pass, only user notes are copied, with the
                        ' RIPORTASUORDINE flag kept.
                        If Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Utente Then
                            If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, newRigaOrdineKey, ChiaveNuovoOrdine, Utility.ValidateString(Nota.Testo, MatchType.TestoLibero), TipoNotaRigaOrdineAcquisto.Utente, CBool(Nota.CampiCodice("RIPORTASUORDINE")), False) Then
                                Throw New System.Exception("er_InserisciNotaRigaOrdine")
                            End If
                        End If
                    Next
                End If
            Next

            ' Header notes are copied only when their TIPIDOCUMENTO list contains this text,
            ' unless they are commercial notes.
            Dim TipoDocumento = "ORDINEACQUISTO"

            ' All header notes of the original order are read as plain text, not only the notes
            ' that print on the order.
            For Each NotaTestata As FunzioniCommenti.Nota In RecuperaNoteTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdineOriginale, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, FunzioniCommenti.NoteDaRecuperare.Tutte)
                ' This local only decides whether a note is commercial; the insert below still
                ' uses the note's original TIPONOTA.
                Dim TipoNota As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                If NotaTestata.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale Then
                    TipoNota = FunzioniCommenti.TipoNota.Commerciale
                End If
                ' Notes brought in by the causale are skipped. Commercial notes are always copied,
                ' and other notes only when TIPIDOCUMENTO names ORDINEACQUISTO, since AndAlso
                ' binds tighter than OrElse.
                If NotaTestata.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.RiportataDaCausale Then
                    'non copio le note riportate da causale
                ElseIf TipoNota = FunzioniCommenti.TipoNota.Commerciale OrElse (NotaTestata.CampiCodice("TIPIDOCUMENTO") & "").trim() <> "" AndAlso NotaTestata.CampiCodice("TIPIDOCUMENTO").ToString().IndexOf(TipoDocumento) <> -1 Then
                    ' These flags record whether the note also targets supplier delivery notes or
                    ' supplier invoices, so the copy keeps showing on those documents.
                    Dim ConTipoDocumentoDDT As Boolean = False
                    If (NotaTestata.CampiCodice("TIPIDOCUMENTO") & "").trim() <> "" AndAlso NotaTestata.CampiCodice("TIPIDOCUMENTO").ToString().IndexOf("DDTFORNITORE") <> -1 Then ConTipoDocumentoDDT = True
                    Dim ConTipoDocumentoFatt As Boolean = False
                    If (NotaTestata.CampiCodice("TIPIDOCUMENTO") & "").trim() <> "" AndAlso NotaTestata.CampiCodice("TIPIDOCUMENTO").ToString().IndexOf("FATTURAFORNITORE") <> -1 Then ConTipoDocumentoFatt = True
                    ' The original note key is passed along with its position, order flag, topic,
                    ' due date and type, so the copy keeps the same settings.
                    If Not InserisciNotaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveNuovoOrdine, NotaTestata.Testo, CStr(NotaTestata.CampiCodice("POSIZIONE")), CBool(NotaTestata.CampiCodice("ORDINE")), CStr(NotaTestata.CampiCodice("ARGOMENTONOTA")), CInt(NotaTestata.CampiCodice("DATASCADENZA")), CType(CInt(NotaTestata.CampiCodice("TIPONOTA")), FunzioniCommenti.TipoNota), False, NotaTestata.Chiave, ConTipoDocumentoFatt, ConTipoDocumentoDDT) Then
                        Throw New System.Exception("er_InserisciNotaRigaOrdine")
                    End If
                End If
            Next

            ' Runs only after every row exists, so header-level values reflect the copied lines.
            If Not AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveNuovoOrdine, False, False) Then
                Throw New System.Exception("er_AggiornaTestataOrdineAcquisto")
            End If

            ' VAT exemption is recalculated on the finished order, because the copied rows may
            ' carry VAT codes looked up again in this method.
            If Not RicalcolaEsenzioneIVA(DBdata, DBdataTran, ChiaveNuovoOrdine) Then
                Throw New System.Exception("er_RicalcolaEsenzioneIVA_" & ChiaveNuovoOrdine)
            End If

            Dim ObjFunzAnag As New FunzioniAnagrafiche(Login)
            ' The causale is required to find the numbering counter; a blank code means it was not
            ' found, and the method aborts.
            Dim Causaledaaggiornare As FunzioniAnagrafiche.CausaleAcquisto = ObjFunzAnag.RecuperaCausaleAcquisto(DBdata, DBdataTran, Causale)
            If (Causaledaaggiornare.Codice & "").Trim() = "" Then Throw New System.Exception("er_RecuperaCausaleAcquisto_" & Causale)

            Dim ObjPegasoWeb As New FunzioniPegasoWeb(Login)
            ' Only the first value of the returned collection is used, as the counter list for
            ' purchase orders (ORDACQ) under this causale.
            Dim CodiceContatore As ArrayList = CType(ObjPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBdataTran, "ORDACQ", FunzioniAnagrafiche.TipoCausale.Acquisto, CStr(Causaledaaggiornare.TipoCausale), Causaledaaggiornare.Codice).Values(0), ArrayList)

            ' Without a configured counter the order number could not be recorded, so the copy
            ' fails instead of leaving the counter stale.
            If CodiceContatore.Count <= 0 Then Throw New System.Exception("er_recuperaConfNumDocDaCausale_ORDACQ")

            ' The counter year is the first four characters of DataOrdine, which assumes a
            ' yyyyMMdd integer. The counter is set to the given order number so later orders
            ' continue from it.
            If Not SettaContatoreNumeroOrdineAcquisto(DBdata, DBdataTran, NumeroOrdine, CInt(DataOrdine.ToString().Substring(0, 4)), CodiceContatore) Then
                Throw New System.Exception("er_SettaContatoreNumeroOrdineAcquisto")
            End If

            ' Success returns the new header key; every write up to here is still inside the
            ' caller's transaction, which commits or rolls back.
            Return ChiaveNuovoOrdine
        Catch ex As System.Exception
            ' Every failure, whether a thrown er_ code or an exception from a call, is logged with
            ' the current user. No rollback happens here.
            Utility.LogRecord(ex, Login.Utente)

            ' -1 is the only failure signal, so the caller must check for it before committing
            ' DBdataTran.
            Return -1
        End Try
    End Function

End Class
