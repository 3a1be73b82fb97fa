' Moves one pending contract-work order line into a real line of a contract-work order. It then
' re-points everything that referenced the pending line to the new line key: the triangulation
' delivery note, notes, requests and packaging, the bill of materials, equipment maintenance
' controls and asset-practice activities. It can also add ticket activities, and it deletes the
' pending line last. All writes go through the caller's ODBC transaction, which this code neither
' commits nor rolls back, so on False the caller decides its fate. The same ticket-key list is
' passed by reference across calls and lets each ticket receive one activity. Two small helpers
' map a reader row to an AllegatoOrdine and load an attachment over a connection they open
' themselves.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Drawing.Imaging
Imports System.Net.Mail
Imports PWKernel.FunzioniCommenti
Imports System.Globalization


Partial Public Class FunzioniOrdiniContoLavoro


  ''' <summary>
  ''' può trasformare la riga e gli eventuali componenti in commessa
  ''' </summary>
  Public Function TrasformaSingolaRigaTransitoaRigaOrdine(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                                     ByVal Ordine As TestataOrdineContoLavoro, ByVal MagazzinoImpegnoForzato As String, ByVal ObjRigaInTransito As RigaOrdineInTransito,
                                                                     ByVal AbilitaInserimentoComponenteInCommessa As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean,
                                                                     ByVal InserisciNoteAutomatiche As Boolean, ByVal InserisciNoteAutomaticheFasiLavorazione As Boolean, ByRef ListaKTicketLegatiPerNotifiche As ArrayList) As Boolean

    ' Every failing step throws an Exception whose message is an er_ code, which the Catch at the
    ' end logs before returning False; rows written before the failure stay in the transaction.
    Try

      Dim ObjFunzioniRichieste As New FunzioniRichieste(Login)
      Dim ObjFunzioniCommessa As New FunzioniCommessa(Login)
      Dim ObjFunzioniLegami As New FunzioniLegami(Login)
      Dim ObjFunzioniElementi As New FunzioniElementi(Login)
      Dim ObjFunzioniOrdiniVendita As New FunzioniOrdiniVendita(Login)
      Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
      Dim ChiaveRigaInserita As Integer
      Dim ListaDDTTriangolazione As New ArrayList
      Dim ObjDichiarazioneEsenzione As New FunzioniElementi.DichiarazioneEsenzione

      ' An order with an exemption reference loads its declaration; only a found declaration
      ' (Codice > 0) replaces the line's VAT code with the declaration's AssoggettamentoFiscale,
      ' otherwise the pending line's own code is kept.
      If Ordine.EsenzioneIVA > 0 Then ObjDichiarazioneEsenzione = ObjFunzioniElementi.PrelevaDichiarazioneEsenzione(DBdataRead, Ordine.EsenzioneIVA)

      Dim CodiceIVADefinitivoRiga As String = ObjRigaInTransito.CodiceIVA

      If ObjDichiarazioneEsenzione.Codice > 0 Then CodiceIVADefinitivoRiga = ObjDichiarazioneEsenzione.AssoggettamentoFiscale

      ' The order's warehouse wins; an empty order warehouse falls back to the pending line's
      ' warehouse, and the result is passed as the header warehouse to either insert routine.
      Dim MagazzinoTestata As String = ""
      If Ordine.Magazzino <> "" Then
        MagazzinoTestata = Ordine.Magazzino
      Else
        MagazzinoTestata = ObjRigaInTransito.Magazzino
      End If

      ' Both insert branches throw when the returned key is zero or negative, so past the If the
      ' new row key is always positive and safe to use as a foreign key below.
      ChiaveRigaInserita = 0

      ' Only receiving-processing lines, with component-in-job insertion enabled, use the routine
      ' that can also create a job component; every other line goes through
      ' InserisciRigaOrdineContoLavoro.
      If AbilitaInserimentoComponenteInCommessa AndAlso ObjRigaInTransito.TipoRiga = TipoRigaCicloAttivo.RicevimentoLavorazione Then

        Dim InserisciComponenteInCommessa As Boolean = False
        Dim GestisciComponenteInCommessa As Boolean = False
        ' A job component is handled only when the line has a non-blank job code (Nothing counts
        ' as empty), and then the line's own CreaComponenteInCommessa flag decides; a job code of
        ' a single space trims to empty and gives False.
        If AbilitaInserimentoComponenteInCommessa AndAlso Trim(If(ObjRigaInTransito.CodiceCommessa, "")) <> "" Then
          GestisciComponenteInCommessa = ObjRigaInTransito.CreaComponenteInCommessa
        Else
          GestisciComponenteInCommessa = False
        End If
        If GestisciComponenteInCommessa = True Then
          InserisciComponenteInCommessa = True
        End If

        ' Arguments are positional, so their order must match the callee's signature exactly; this
        ' variant receives the order key rather than the whole order and no production line or
        ' production order keys.
        ChiaveRigaInserita = InserisciRigaOrdineContoLavoroEdEventualeInsComponenteInCommessa(DBdataRead, DBdata, DBdataTran, Ordine.Chiave, MagazzinoImpegnoForzato, ObjRigaInTransito.DataConsegnaRichiesta, ObjRigaInTransito.DataConsegnaConfermata, ObjRigaInTransito.Prodotto, ObjRigaInTransito.UnitaMisura, ObjRigaInTransito.Quantita, ObjRigaInTransito.Prezzo, ObjRigaInTransito.Sconto1, ObjRigaInTransito.Sconto2, ObjRigaInTransito.Sconto3, ObjRigaInTransito.Sconto4, ObjRigaInTransito.Sconto5, ObjRigaInTransito.Sconto6, ObjRigaInTransito.Sconto7, ObjRigaInTransito.Sconto8, ObjRigaInTransito.Sconto9, ObjRigaInTransito.ConfermaPrz, ObjRigaInTransito.Riferimenti, ObjRigaInTransito.DataRiferimenti, ObjRigaInTransito.CodiceCommessa, InserisciComponenteInCommessa, ObjRigaInTransito.VoceDiCosto, 0, "", TipoNotaRigaOrdineContoLavoro.Utente, False, False, AbilitaInserimentoComponenteInCommessa, False, AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomatiche, False, ObjRigaInTransito.FaseLavorazione, ObjRigaInTransito.DescProdotto, ObjRigaInTransito.TipoRiga, MagazzinoTestata, 0, 0, CodiceIVADefinitivoRiga, ObjRigaInTransito.CentroDiCosto)

        If ChiaveRigaInserita <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoroEdEventualeInsComponenteInCommessa")
      Else
        ' This branch fixes its flags locally: the row VAT is not kept, no component handling,
        ' operator notes kept, no automatic component flag, while the line's
        ' CreaComponenteInCommessa value is still forwarded positionally.
        Dim MantieniIVARigaOrdine As Boolean = False
        Dim GestisciComponenteInCommessa As Boolean = False
        Dim MantieniNoteOperatore As Boolean = True
        Dim FlagInserimentoComponenteAutomatico As Boolean = False
        ChiaveRigaInserita = InserisciRigaOrdineContoLavoro(DBdataRead, DBdata, DBdataTran, Ordine, MagazzinoImpegnoForzato, ObjRigaInTransito.DataConsegnaRichiesta, ObjRigaInTransito.DataConsegnaConfermata, ObjRigaInTransito.DataCreazioneRiga, ObjRigaInTransito.Prodotto, ObjRigaInTransito.UnitaMisura, ObjRigaInTransito.Quantita, ObjRigaInTransito.Prezzo, ObjRigaInTransito.Sconto1, ObjRigaInTransito.Sconto2, ObjRigaInTransito.Sconto3, ObjRigaInTransito.Sconto4, ObjRigaInTransito.Sconto5, ObjRigaInTransito.Sconto6, ObjRigaInTransito.Sconto7, ObjRigaInTransito.Sconto8, ObjRigaInTransito.Sconto9, ObjRigaInTransito.ConfermaPrz, ObjRigaInTransito.Riferimenti, ObjRigaInTransito.DataRiferimenti, ObjRigaInTransito.CodiceCommessa, ObjRigaInTransito.CreaComponenteInCommessa, ObjRigaInTransito.VoceDiCosto, ObjRigaInTransito.LineaProduzione, ObjRigaInTransito.ChiaveOrdineProduzione, ObjRigaInTransito.ChiaveFaseProduzione, "", TipoNotaRigaOrdineContoLavoro.Utente, False, False, MantieniIVARigaOrdine, AbilitaInsAutoNoteDettagliProdotto, GestisciComponenteInCommessa, MantieniNoteOperatore, InserisciNoteAutomaticheFasiLavorazione, ObjRigaInTransito.FaseLavorazione, ObjRigaInTransito.DescProdotto, ObjRigaInTransito.TipoRiga, MagazzinoTestata, 0, 0, CodiceIVADefinitivoRiga, ObjRigaInTransito.CentroDiCosto, FlagInserimentoComponenteAutomatico)
        If ChiaveRigaInserita <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoro")

      End If

      ' When the pending line comes from a supplier delivery-note row, that row must exist or the
      ' transfer fails; the triangulation references are then updated with the new order key and
      ' supplier, and the note's DDT key is recorded in the local list.
      If ObjRigaInTransito.ChiaveRigaDDTTriangolazione > 0 Then
        Dim ObjFunzioniDDTFornitore As New FunzioniDDTFornitore(Login)
        Dim ObjRigaDDT As FunzioniDDTFornitore.RigaDDT
        ObjRigaDDT = ObjFunzioniDDTFornitore.RecuperaRigaDDTFornitore(DBdata, DBdataTran, ObjRigaInTransito.ChiaveRigaDDTTriangolazione, False, ModalitaRestituzioneNota.TextBox)
        If ObjRigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore_" & ObjRigaInTransito.ChiaveRigaDDTTriangolazione)
        If ListaDDTTriangolazione.Contains(ObjRigaDDT.ChiaveDDT) = False Then
          If ObjFunzioniDDTFornitore.AggiornaRiferimentiTriangolazioneDDT(DBdata, DBdataTran, ObjRigaInTransito.ChiaveRigaDDTTriangolazione, Ordine.Chiave, Ordine.Fornitore) = False Then Throw New Exception("er_AggiornaRiferimentiTriangolazioneDDT_KR_" & ObjRigaInTransito.ChiaveRigaDDTTriangolazione)
          ListaDDTTriangolazione.Add(ObjRigaDDT.ChiaveDDT)
        End If
      End If

      ' Each note is copied onto the new row; its type and carry-to-order flag come from the
      ' TIPONOTA and RIPORTASUORDINE entries, and a value that fails CInt or CBool conversion
      ' aborts the whole transfer.
      For Each ObjNota As Nota In ObjRigaInTransito.ListaNote
        If InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRigaInserita, Ordine.Chiave, ObjNota.pa, CInt(ObjNota.CampiCodice("TIPONOTA")), CBool(ObjNota.CampiCodice("RIPORTASUORDINE")), False) = False Then Throw New Exception("er_InserisciNotaRigaOrdine")
      Next

      ' Computed once here; it is used only later, as the original amount of an asset-practice
      ' activity.
      Dim PrezzoScontatoRiga As Double = CalcolaPrezzoScontatoRigaOrdineInTransito(ObjRigaInTransito)

      If ObjRigaInTransito.TipoRiga = TipoRigaCicloAttivo.RicevimentoLavorazione Then

        'Inserimento Imballi sulla riga ordine
        Dim InserisciGruppoImballiRiga As Boolean = True
        ' The first non-blank packaging group code found on a linked sales row wins;
        ' InserisciGruppoImballiRiga turns False as soon as any linked sales row has packaging
        ' entries.
        Dim CodiceGruppoImballiRiga As String = ""
        ' Each request link of the pending line is deleted and then reinserted against the new
        ' order key and row key, keeping the request key and Competenza; deleting first avoids two
        ' links for the same request.
        Dim ListaImballiRigaOrigine As ArrayList = ObjFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ObjRigaInTransito.Chiave, 0, TipoOrdine.ContoLavoro)
        For Each ObjLegame As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaImballiRigaOrigine
          Dim DatiRichiesta As FunzioniRichieste.Richiesta = ObjFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, ObjLegame.ChiaveRichiesta, False, ModalitaRestituzioneNota.Html)
          If DatiRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
          If ObjFunzioniRichieste.EliminaRichiestaRigaOrdineLegame(DBdata, DBdataTran, ObjLegame.ChiaveRichiesta, ObjLegame.ChiaveRigaOrdine, ObjLegame.ChiaveOrdine, ObjLegame.TipoOrdine, ObjLegame.Competenza, True) = False Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
          If ObjFunzioniRichieste.InserisciRichiesteRigheOrdiniLegami(DBdata, DBdataTran, ObjLegame.ChiaveRichiesta, Ordine.Chiave, TipoOrdine.ContoLavoro, ChiaveRigaInserita, ObjLegame.Competenza, ObjRigaInTransito.LineaProduzione, ObjRigaInTransito.DataConsegnaRichiesta, 0, TipoDDT.DDTFornitore, 0, 0, TipoFattura.FatturaFornitore, 0) = False Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
          If DatiRichiesta.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then
            Dim DatiRichiestaGuid As FunzioniRichieste.Richiesta = ObjFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, DatiRichiesta.Chiave, False, ModalitaRestituzioneNota.Html)
            If DatiRichiestaGuid.TipoRichiesta = FunzioniRichieste.TipoRichiesta.PerVendita Then
              ' Once a group code has been found, later sales requests skip this block entirely,
              ' including their Versamento settlement; for example, if request A yields group code
              ' G1, request B's packaging is never read.
              If Trim(CodiceGruppoImballiRiga) = "" Then
                Dim ListaImballi As ArrayList = ObjFunzioniOrdiniVendita.RecuperaImballiRigaOrdine(DBdata, DBdataTran, DatiRichiestaGuid.ChiaveRigaOrdine)
                ' Any non-empty packaging list disables automatic packaging, even when no entry
                ' matches the usage modes or carries a group code, because the flag is cleared
                ' after the loop whatever the entries contain.
                If ListaImballi.Count > 0 Then
                  For Each ObjImballoRigaOrdine As FunzioniOrdiniVendita.ImballoRigaOrdine In ListaImballi
                    ' Only packaging usable for all purposes, for contract work or for
                    ' contract-work production is considered.
                    If ObjImballoRigaOrdine.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerAll OrElse ObjImballoRigaOrdine.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoro OrElse ObjImballoRigaOrdine.ModalitaUtilizzo = FunzioniProdotti.ModalitaUtilizzoImballo.PerContoLavoroProduz Then
                      If Trim(ObjImballoRigaOrdine.CodiceGruppoImballi) <> "" AndAlso Trim(CodiceGruppoImballiRiga) = "" Then CodiceGruppoImballiRiga = ObjImballoRigaOrdine.CodiceGruppoImballi
                      ' Components unloaded on Versamento are settled on the sales row now, so the
                      ' packaging is not left open there.
                      If ObjImballoRigaOrdine.ScaricoComponente = FunzioniAnagrafiche.ModalitaScaricoComponenteGruppoImballi.Versamento Then
                        If ObjFunzioniOrdiniVendita.SaldaComponenteImballoRigaOrdine(DBdata, DBdataTran, ObjImballoRigaOrdine) = False Then Throw New Exception("er_SaldaComponenteImballoRigaOrdine")
                      End If
                    End If
                  Next
                  InserisciGruppoImballiRiga = False
                End If
              End If
            End If
          End If
        Next

        ' A group code inserts that packaging group for the new row, using the line quantity;
        ' without one, automatic packaging runs only if no linked sales row had any packaging.
        If Trim(CodiceGruppoImballiRiga) <> "" Then
          If InserisciGruppoImballiOrdine(DBdata, DBdataTran, ChiaveRigaInserita, Ordine.Chiave, CodiceGruppoImballiRiga, ObjRigaInTransito.Quantita, 0) = False Then Throw New Exception("er_InserisciGruppoImballiOrdine")
        Else
          If InserisciGruppoImballiRiga = True Then
            If InserisciImballoAutoRigaOrdine(DBdata, DBdataTran, ChiaveRigaInserita, 0) = False Then Throw New Exception("er_InserisciImballoAutoRigaOrdine_" & ChiaveRigaInserita)
          End If
        End If

        ' The bill of materials is inserted for every order type except Manutenzione, and
        ' component prices are kept only for Lavorazione orders.
        If Ordine.TipoOrdine <> TipoOrdineContoLavoroAAA.Manutenzione Then
          Dim MantieniPrezzoComponente As Boolean = False
          If Ordine.TipoOrdine = TipoOrdineContoLavoroAAA.Lavorazione Then MantieniPrezzoComponente = True
          'INSERIMENTO DISTINTA PRODOTTO
          If InserisciDistintaRigaOrdineContoLavoro(DBdataRead, DBdata, DBdataTran, Ordine.Chiave, ChiaveRigaInserita, ObjRigaInTransito.Prodotto, ObjRigaInTransito.UnitaMisura, ObjRigaInTransito.Quantita, ObjRigaInTransito.CodiceCommessa, MagazzinoImpegnoForzato, ObjRigaInTransito.LineaProduzione, ObjRigaInTransito.DataConsegnaRichiesta, MantieniPrezzoComponente) = False Then Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro")
        End If

        'collega dati manutenzione all'Ordine
        Dim ObjFunzioniAttrezzatura As New FunzioniAttrezzature(Login)
        ' A return of -1 means the lookup failed, 0 means the pending line has no maintenance
        ' control, and a positive value is the control key.
        Dim ChiaveContrManutenAttrezzaturaFromLavorEst As Integer = ObjFunzioniAttrezzatura.RecuperaChiaveDaLavorazioneEsterna(DBdata, DBdataTran, -1, ObjRigaInTransito.Chiave)

        If ChiaveContrManutenAttrezzaturaFromLavorEst = -1 Then Throw New Exception("er_RecuperaChiaveDaLavorazioneEsterna")

        If ChiaveContrManutenAttrezzaturaFromLavorEst > 0 Then
          Dim ObjManutenOriginale As New FunzioniAttrezzature.ContrManutenAttrezzatura
          ObjManutenOriginale = ObjFunzioniAttrezzatura.RecuperaContrManutenAttrezzatura(DBdata, DBdataTran, ChiaveContrManutenAttrezzaturaFromLavorEst)
          If ObjManutenOriginale.Chiave <= 0 Then Throw New Exception("er_RecuperaContrManutenAttrezzatura")

          Dim ChiaveRigaCMATAmmessa As Integer = 0
          'recupera eventuale collegamento materiale (se la descrizione è stata trasferita nella riga ordine)
          If ObjRigaInTransito.Prodotto = ObjManutenOriginale.CodiceProdotto Then
            ChiaveRigaCMATAmmessa = ObjRigaInTransito.Chiave
          End If

          If ChiaveRigaCMATAmmessa > 0 Then
            ' The control is tied to the new order row, and a passive link from CMAT to
            ' ORDINECONTOLAVORO is recorded in dt_legamipass before the control itself is
            ' rewritten.
            If ObjFunzioniAttrezzatura.CollegaContrManutenOrdineContoLavoro(DBdata, DBdataTran, ObjManutenOriginale.Chiave, Ordine.Chiave, ChiaveRigaInserita) = False Then Throw New Exception("er_CollegaContrManutenOrdineContoLavoro")
            If ObjFunzioniLegami.InserisciLegame(DBdata, DBdataTran, "dt_legamipass", ObjManutenOriginale.Chiave, Ordine.Chiave, "CMAT", "ORDINECONTOLAVORO", False) = False Then Throw New Exception("Er_InserisciLegame_CMAT_ORDINECONTOLAVORO")

            ' Only the four external control and maintenance types change the equipment status;
            ' any other type leaves it Disponibile.
            Dim NuovoStato As FunzioniAttrezzature.StatoAttrezzatura = FunzioniAttrezzature.StatoAttrezzatura.Disponibile
            Select Case ObjManutenOriginale.TipoControllo
              Case FunzioniAttrezzature.TipoContrManutenAttrezzatura.ControlloEsternoOrdinario
                NuovoStato = FunzioniAttrezzature.StatoAttrezzatura.InControlloEsternoOrdinario
              Case FunzioniAttrezzature.TipoContrManutenAttrezzatura.ControlloEsternoStraordinario
                NuovoStato = FunzioniAttrezzature.StatoAttrezzatura.InControlloEsternoStraordinario
              Case FunzioniAttrezzature.TipoContrManutenAttrezzatura.ManutenzioneEsternaOrdinaria
                NuovoStato = FunzioniAttrezzature.StatoAttrezzatura.InManutenzioneEsternaOrdinario
              Case FunzioniAttrezzature.TipoContrManutenAttrezzatura.ManutenzioneEsternaStraordinaria
                NuovoStato = FunzioniAttrezzature.StatoAttrezzatura.InManutenzioneEsternaStraordinario
            End Select

            ' The control keeps its type, description, start date and starting employee, but takes
            ' the supplier and requested delivery date from the pending line, with progress set to
            ' InOrdine.
            If ObjFunzioniAttrezzatura.ModificaContrManutenAttrezzatura(DBdata, DBdataTran, ObjManutenOriginale.Chiave, ObjManutenOriginale.TipoControllo, ObjManutenOriginale.Descrizione, ObjManutenOriginale.DataInizio, ObjManutenOriginale.DipendenteInizio, ObjRigaInTransito.CodiceFornitore, ObjRigaInTransito.DataConsegnaRichiesta, FunzioniAttrezzature.AvanzamentoLavorazioneEsterna.InOrdine, NuovoStato, True) = False Then Throw New Exception("er_ModificaContrManutenAttrezzatura")
          End If

          ' The control is read again after any modification, and this runs whether or not the
          ' product matched, so a control with a ticket gets an activity in both cases.
          Dim ModelloEsternoManutenzioneDaSegnala As FunzioniAttrezzature.ContrManutenAttrezzatura
          ModelloEsternoManutenzioneDaSegnala = ObjFunzioniAttrezzatura.RecuperaContrManutenAttrezzatura(DBdata, DBdataTran, ChiaveContrManutenAttrezzaturaFromLavorEst)
          If ModelloEsternoManutenzioneDaSegnala.ChiaveTicket > 0 Then

            'recupera voci dizionario
            Dim ParametriModulo As Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniContoLavoro", "", True)

            'apre ticket
            Dim UsaDitta As Boolean = True
            Dim ParamGestioneTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
            ' USADITTA defaults to True when missing or empty; any value other than True or False
            ' makes Boolean.Parse throw and fails the whole transfer.
            If ParamGestioneTicket.ContainsKey("USADITTA") AndAlso ParamGestioneTicket("USADITTA") <> "" Then UsaDitta = Boolean.Parse(ParamGestioneTicket("USADITTA"))

            Dim ObjFunzioniTicket As New FunzioniTicket(Login, UsaDitta)

            Dim ObjTicketPreesistente As FunzioniTicket.Ticket
            ObjTicketPreesistente = ObjFunzioniTicket.RecuperaTicketApprovazioneDaRiferimento(FunzioniTicket.TipoRiferimentoAttivita.ControlloManutenzione, ModelloEsternoManutenzioneDaSegnala.Chiave)
            ' An activity is added when the control has no approval ticket, or when the existing
            ' one has a nonzero Approvato; a ticket still waiting at 0 is skipped.
            If ObjTicketPreesistente.Chiave <= 0 OrElse CInt(ObjTicketPreesistente.Approvato) <> 0 Then

              Dim CodLinguaAttivita As String = Login.Lingua
              ' A non-blank CODLINGUAATTIVITALINK overrides the user's language for the activity
              ' text taken from the ticket application dictionary.
              If ParamGestioneTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso Trim(ParamGestioneTicket("CODLINGUAATTIVITALINK")) <> "" Then
                CodLinguaAttivita = ParamGestioneTicket("CODLINGUAATTIVITALINK")
              End If
              Dim Dizionario As Dictionary(Of String, String) = Utility.GetDictionary(CodLinguaAttivita, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

              Dim ObjTicket As FunzioniTicket.Ticket

              ObjTicket = ObjFunzioniTicket.RecuperaTicket(DBdata, DBdataTran, ModelloEsternoManutenzioneDaSegnala.ChiaveTicket)
              If ObjTicket.Chiave <= 0 Then Throw New Exception("Er_RecuperaTicket_" & ModelloEsternoManutenzioneDaSegnala.ChiaveTicket)

              ' The caller's list makes each ticket receive at most one activity while the same
              ' list is passed, even when several lines of the batch point to it.
              If ListaKTicketLegatiPerNotifiche.Contains(ObjTicket.Chiave) = False Then

                ' Text is built from the dictionary entry creatoordineaclavn (or that key itself
                ' when missing), the order number, the indata entry (or its key) and the order
                ' date.
                Dim DescrizioneTicket As String = ""
                If Dizionario.ContainsKey("creatoordineaclavn") Then
                  DescrizioneTicket = DescrizioneTicket & Dizionario.Item("creatoordineaclavn")
                Else
                  DescrizioneTicket = DescrizioneTicket & "creatoordineaclavn"
                End If

                DescrizioneTicket = DescrizioneTicket & " " & Ordine.NumeroOrdine & " "
                If Dizionario.ContainsKey("indata") Then
                  DescrizioneTicket = DescrizioneTicket & Dizionario.Item("indata")
                Else
                  DescrizioneTicket = DescrizioneTicket & "indata"
                End If
                ' DataOrdine must be an eight-character yyyyMMdd string and is shown as
                ' dd/MM/yyyy; any other shape makes ParseExact throw and fails the transfer.
                DescrizioneTicket = DescrizioneTicket & " " & DateTime.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")

                ' The ticket's state, progress and priority are passed as both old and new values,
                ' so they stay unchanged; the activity references the order key and the new row
                ' key.
                If ObjFunzioniTicket.InserisciAttivitaTicket(DBdata, DBdataTran, ObjTicket.Chiave, Login.Utente, Date.Now, DescrizioneTicket,
                                                             FunzioniTicket.TipoAttivita.OrdineContoLavoro, "", "", "", ObjTicket.StatoTicket, ObjTicket.StatoTicket, ObjTicket.Avanzamento,
                                                             FunzioniTicket.Esito.NessunEsito, Dizionario, FunzioniTicket.TipoRiferimentoAttivita.OrdineContoLavoro, Ordine.Chiave, ChiaveRigaInserita, 0, ObjTicket.Priorita, ObjTicket.Priorita,
                                                             FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 _
                               Then Throw New Exception("er_InserisciAttivitaTicket")

                ' Added only after the activity is written, so a failed insert never marks the
                ' ticket as notified.
                ListaKTicketLegatiPerNotifiche.Add(ObjTicket.Chiave)
              End If

            End If
          End If
        End If
      End If


      ' Asset-practice activities are moved for both receiving and delivery lines, unlike the
      ' packaging and maintenance steps above.
      If ObjRigaInTransito.TipoRiga = TipoRigaCicloAttivo.RicevimentoLavorazione OrElse ObjRigaInTransito.TipoRiga = TipoRigaCicloAttivo.ConsegnaLavorazione Then
        'COLLEGO ATTIVITA ORDINE SE PRESENTE CON ATTIVITA PRATICA
        'Gestione Attività Ordine da Pratica
        Dim ObjFunzioniCespiti As New FunzioniCespiti(Login)
        Dim UsaDitta As Boolean = True
        Dim ParamGestioneCespite As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
        If ParamGestioneCespite.ContainsKey("USADITTA") AndAlso ParamGestioneCespite("USADITTA") <> "" Then UsaDitta = Boolean.Parse(ParamGestioneCespite("USADITTA"))
        Dim ObjAttivitaOrdine As FunzioniCespiti.AttivitaOrdine
        ' The activity is looked up by contract-work cost type and by the pending line key as a
        ' string; it is rewritten with the new order and the new row key, also as a string.
        ObjAttivitaOrdine = ObjFunzioniCespiti.RecuperaAttivitaOrdineDaChiaveOrdine(DBdata, DBdataTran, FunzioniCespiti.TipoCosto.ContoLavoro, -1, CStr(ObjRigaInTransito.Chiave), UsaDitta)
        If ObjAttivitaOrdine.Chiave > 0 Then

          Dim ValutaAttivitaOrdine As String = Ordine.Valuta
          Dim ImportoOriginaleAttivitaOrdine As Decimal = PrezzoScontatoRiga
          Dim CambioAttivitaOrdine As Decimal = 0
          ' The discounted line price is the original amount in the order currency, converted to
          ' the company currency at the order date.
          Dim ImportoTradottoAttivitaOrdine As Decimal = Utility.CambioValuta(DBdata, DBdataTran, Login.ValutaAzienda, ValutaAttivitaOrdine, Ordine.DataOrdine, ImportoOriginaleAttivitaOrdine, CambioAttivitaOrdine)
          Dim UnitaMisuraAttivitaOrdine As String = ObjRigaInTransito.UnitaMisura
          Dim QuantitaAttivitaOrdine As Decimal = ObjRigaInTransito.Quantita
          ' The rate is set to 1 after the conversion call whenever the order currency is the
          ' company currency.
          If ValutaAttivitaOrdine = Login.ValutaAzienda Then
            CambioAttivitaOrdine = 1
          End If

          ' All practice fields, Analizzato and Manuale come from the existing record; only the
          ' order references, amounts, unit and quantity are replaced.
          If ObjFunzioniCespiti.ModificaAttivitaOrdine(DBdata, DBdataTran, ObjAttivitaOrdine.Chiave, ObjAttivitaOrdine.TipoCosto, ObjAttivitaOrdine.Cespite, ObjAttivitaOrdine.ChiavePratica,
                                                       ObjAttivitaOrdine.ChiaveAttivitaPratica, ObjAttivitaOrdine.NumeroPratica, ObjAttivitaOrdine.DataPratica,
                                                       ObjAttivitaOrdine.OggettoPratica, ObjAttivitaOrdine.TipoCostoPratica, Ordine.Chiave, CStr(ChiaveRigaInserita),
                                                       Ordine.NumeroOrdine, Ordine.DataOrdine, Ordine.Fornitore, ImportoTradottoAttivitaOrdine,
                                                       ValutaAttivitaOrdine, CambioAttivitaOrdine, ImportoOriginaleAttivitaOrdine,
                                                       UnitaMisuraAttivitaOrdine, QuantitaAttivitaOrdine, ObjAttivitaOrdine.Analizzato, ObjAttivitaOrdine.Manuale, UsaDitta) = False Then Throw New Exception("Er_ModificaAttivitaOrdine_" & ObjAttivitaOrdine.Chiave)

          Dim ObjPratica As FunzioniCespiti.Pratica
          ObjPratica = ObjFunzioniCespiti.RecuperaPratica(DBdata, DBdataTran, ObjAttivitaOrdine.ChiavePratica, UsaDitta)
          If ObjPratica.ChiaveTicket > 0 Then
            ' The practice's ticket key is checked against the list before anything is loaded, and
            ' the loaded ticket's own key is checked again before writing.
            If ListaKTicketLegatiPerNotifiche.Contains(ObjPratica.ChiaveTicket) = False Then
              'recupera voci dizionario
              Dim UsaDittaTicket As Boolean = True
              Dim ParamGestioneTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
              If ParamGestioneTicket.ContainsKey("USADITTA") AndAlso ParamGestioneTicket("USADITTA") <> "" Then UsaDittaTicket = Boolean.Parse(ParamGestioneTicket("USADITTA"))
              Dim CodLinguaAttivita As String = Login.Lingua
              If ParamGestioneTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso Trim(ParamGestioneTicket("CODLINGUAATTIVITALINK")) <> "" Then
                CodLinguaAttivita = ParamGestioneTicket("CODLINGUAATTIVITALINK")
              End If
              Dim Dizionario As Dictionary(Of String, String) = Utility.GetDictionary(CodLinguaAttivita, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

              Dim ObjFunzioniTicket As New FunzioniTicket(Login, UsaDittaTicket)
              Dim ObjTicket As FunzioniTicket.Ticket
              ObjTicket = ObjFunzioniTicket.RecuperaTicket(DBdata, DBdataTran, ObjPratica.ChiaveTicket)
              If ObjTicket.Chiave <= 0 Then Throw New Exception("Er_RecuperaTicket_" & ObjPratica.ChiaveTicket)

              If ListaKTicketLegatiPerNotifiche.Contains(ObjTicket.Chiave) = False Then

                Dim DescrizioneTicket As String = ""
                If Dizionario.ContainsKey("creatoordineaclavn") Then
                  DescrizioneTicket = DescrizioneTicket & Dizionario.Item("creatoordineaclavn")
                Else
                  DescrizioneTicket = DescrizioneTicket & "creatoordineaclavn"
                End If

                DescrizioneTicket = DescrizioneTicket & " " & Ordine.NumeroOrdine & " "
                If Dizionario.ContainsKey("indata") Then
                  DescrizioneTicket = DescrizioneTicket & Dizionario.Item("indata")
                Else
                  DescrizioneTicket = DescrizioneTicket & "indata"
                End If
                DescrizioneTicket = DescrizioneTicket & " " & DateTime.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New DateTimeFormatInfo()).ToString("dd/MM/yyyy")

                If ObjFunzioniTicket.InserisciAttivitaTicket(DBdata, DBdataTran, ObjTicket.Chiave, Login.Utente, Date.Now, DescrizioneTicket,
                                                             FunzioniTicket.TipoAttivita.OrdineContoLavoro, "", "", "", ObjTicket.StatoTicket, ObjTicket.StatoTicket, ObjTicket.Avanzamento,
                                                             FunzioniTicket.Esito.NessunEsito, Dizionario, FunzioniTicket.TipoRiferimentoAttivita.OrdineContoLavoro, Ordine.Chiave, ChiaveRigaInserita, 0, ObjTicket.Priorita, ObjTicket.Priorita,
                                                             FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 _
                               Then Throw New Exception("er_InserisciAttivitaTicket")

                ListaKTicketLegatiPerNotifiche.Add(ObjTicket.Chiave)
              End If

            End If
          End If

        End If

      End If


      ' The pending line is deleted last, only after every link has been moved, so any earlier
      ' failure leaves it in place.
      If EliminaRigaOrdineContoLavoroInTransito(DBdata, DBdataTran, ObjRigaInTransito.Chiave) = False Then Throw New Exception("er_EliminaRigaOrdineContoLavoroInTransito")

      Return True

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try




  End Function

  ''' <summary>
  ''' Maps the reader's current row, which the caller must already have positioned with Read; a null
  ''' column makes CInt or CStr throw, which is logged, and the function returns Nothing.
  ''' </summary>
  Private Function RiempiStrutturaAllegatoOrdine(ByRef DBRead As OdbcDataReader) As AllegatoOrdine
    Try
      Dim Allegato As New AllegatoOrdine

      Allegato.Chiave = CInt(DBRead("CHIAVE"))
      Allegato.ChiaveOridne = CInt(DBRead("CHIAVEORDINE"))
      Allegato.CodiceDocumento = CInt(DBRead("CODICEDOCUMENTO"))
      Allegato.Descrizione = CStr(DBRead("DESCRIZIONE"))
      Allegato.TipoDocumento = CStr(DBRead("TIPODOCUMENTO"))

      Return Allegato
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens its own connection to the company database and delegates to the overload that takes a
  ''' connection and transaction; the Finally block closes the connection on every path, and any
  ''' error is logged and yields Nothing.
  ''' </summary>
  Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoOrdine

    Dim DBdata As New OdbcConnection

    Try
      DBdata.ConnectionString = Login.DBAziendaString
      DBdata.Open()
      ' A Nothing transaction makes the read run outside any transaction on this new connection.
      Dim DBdataTran As OdbcTransaction = Nothing

      Dim ObjAllegato As AllegatoOrdine = RecuperaAllegato(DBdata, DBdataTran, Chiave)
      DBdata.Close()
      Return ObjAllegato
    Catch ex As Exception
      Utility.LogRecord(ex, Me.Login.Utente)
      Return Nothing
    Finally
      If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
    End Try

  End Function



End Class
