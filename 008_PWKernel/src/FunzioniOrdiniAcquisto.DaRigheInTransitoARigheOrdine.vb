' Moves purchase-order rows that sit in a transit area onto a real purchase order, using a
' connection and transaction supplied by the caller, and reads order attachments.
' DaRigheInTranstitoARigheOrdine loads the transit rows by key list and hands each standalone row
' or kit parent to DaRigheInTransitoARigheOrdine_TrasformaRiga. For a kit parent it then converts
' the parent's children, passing the parent's new order row key, and finally deletes the transit
' row. While rows are converted, those linked to asset activities add ticket keys to a shared
' list, which the outer method then uses to write ticket activities and, if configured, to mark
' the order for approval. A failure is logged and shows up only as a False or non-positive return,
' and neither method commits or rolls back the transaction. RecuperaAllegato opens its own
' connection for a single attachment lookup.
Partial Public Class FunzioniOrdiniAcquisto

#Region "Struct e Classi"
#End Region


#Region "Sezione Metodi Property"

#End Region

#Region "Metodi"

#Region "OrdiniAcquistoInTransitoInfocad"

    ''' <summary>
    ''' Returns True only when every selected transit row has been converted and removed and the
    ''' ticket, header and approval steps have also succeeded. The first failing step throws, is
    ''' logged in the Catch, and turns the result into False. Anything already written through
    ''' DBdataTran is left in place, so rolling back is up to the caller.
    ''' ListaChiaviRigheOrdineInTransito is passed unchanged to the loader and to each row
    ''' conversion.
    ''' </summary>
    Public Function DaRigheInTranstitoARigheOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Ordine As TestataOrdineAcquisto, ByVal ListaChiaviRigheOrdineInTransito As String, ByVal AbilitaCreazioneListini As Boolean, ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AbilitaInsAutoComponentiInCommessa As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean) As Boolean

        DaRigheInTranstitoARigheOrdine = False

        Try

            ' The passive-cycle parameters are read once here but are only consulted at the end,
            ' for the document approval switch.
            Dim ParametriCicloPassivo As Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters("GestionePegasoweb", "CICLOPASSIVO", True)

            '*I* Esenzione IVA
            Dim FunzioniElementi As New FunzioniElementi(Login)
            ' Stays Nothing when the order has no VAT exemption. Otherwise TrasformaRiga uses the
            ' exemption's tax code in place of each row's own VAT code whenever its Codice is
            ' positive.
            Dim EsenzioneInCorso As FunzioniElementi.DichiarazioneEsenzione = Nothing
            If Ordine.EsenzioneIVA > 0 Then
                EsenzioneInCorso = FunzioniElementi.PrelevaDichiarazioneEsenzione(DBdata, DBdataTran, Ordine.EsenzioneIVA)
            End If

            ' Loads the transit rows for the given keys together with their notes in TextBox form;
            ' these notes are copied onto the new order rows later.
            Dim ListaRigheInTransito As ArrayList = RecuperaRigheOrdineAcquistoInTransitoDaChiaviRighe(DBdata, DBdataTran, ListaChiaviRigheOrdineInTransito, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

            Dim FunzioniCommessa As New FunzioniCommessa(Login)
            Dim FunzioniRichieste As New FunzioniRichieste(Login)
            ' Shared with every TrasformaRiga call. It holds the ticket keys of the asset files
            ' touched by the converted rows, each added once, and the notification block below
            ' consumes it.
            Dim ListaKTicketLegatiPerNotifiche As New ArrayList

            ' A row is a kit child when KKit is non-zero and differs from its own Chiave. For
            ' example, KKit 50 on row 50 marks the parent, while KKit 50 on row 51 marks a child;
            ' row 51 is skipped here and converted only in the nested loop after row 50.
            For Each RigaInTransito As RigaOrdineInTransito In ListaRigheInTransito
                'N.B: le righe figlie di un kit vengono trasformate insieme alla riga padre
                If RigaInTransito.KKit <> 0 AndAlso RigaInTransito.Chiave <> RigaInTransito.KKit Then Continue For

                ' ChiaveKit 0 is passed for top-level rows. TrasformaRiga forces KitProdotto to 0
                ' for standalone rows and kit parents in any case, and returns either the new
                ' order row key or -1.
                Dim ChiaveRigaOrdine As Integer = DaRigheInTransitoARigheOrdine_TrasformaRiga(DBdata, DBdataTran, Ordine, RigaInTransito, EsenzioneInCorso, FunzioniCommessa, FunzioniRichieste, ListaChiaviRigheOrdineInTransito, AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa, AbilitaInsAutoAnticipiInCommessa, AbilitaInsAutoComponentiInCommessa, AggiornaTestataOrdine, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, 0, ListaKTicketLegatiPerNotifiche)
                If ChiaveRigaOrdine <= 0 Then Throw New Exception("er_DaRigheInTransitoARigheOrdine_TrasformaRiga_" & RigaInTransito.Chiave)

                ' Children are converted after the parent because each needs the parent's new
                ' order row key (ChiaveRigaOrdine) as its kit reference.
                If RigaInTransito.KKit <> 0 Then
                    Dim ListaRigheKit As ArrayList = RecuperaRigheInTransitoCollegateKKit(DBdata, DBdataTran, RigaInTransito.Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If ListaRigheKit Is Nothing Then Throw New Exception("er_RecuperaRigheInTransitoCollegateKKit_" & RigaInTransito.Chiave)
                    For Each RigaKit As RigaOrdineInTransito In ListaRigheKit
                        If DaRigheInTransitoARigheOrdine_TrasformaRiga(DBdata, DBdataTran, Ordine, RigaKit, EsenzioneInCorso, FunzioniCommessa, FunzioniRichieste, ListaChiaviRigheOrdineInTransito, AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa, AbilitaInsAutoAnticipiInCommessa, AbilitaInsAutoComponentiInCommessa, AggiornaTestataOrdine, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, ChiaveRigaOrdine, ListaKTicketLegatiPerNotifiche) <= 0 Then Throw New Exception("er_er_DaRigheInTransitoARigheOrdine_TrasformaRiga_" & RigaKit.Chiave)
                    Next
                End If

                ' The transit row is deleted only after it, and for a parent also its children,
                ' has been written to the order.
                If Not EliminaRigaOrdineAcquistoInTransito(DBdata, DBdataTran, RigaInTransito.Chiave) Then Throw New Exception("er_EliminaRigaOrdineAcquistoInTransito")
            Next

            '*I* Notifiche Ticket
            If ListaKTicketLegatiPerNotifiche.Count > 0 Then
                Dim ParametriOrdiniAcquisto As Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneOrdiniAcquisto", "", True)
                ' USADITTA defaults to True when it is missing or blank. Any text other than
                ' True/False makes Boolean.Parse throw, which fails the whole conversion.
                Dim UsaDittaTicket As Boolean = True
                Dim ParametriTicket As Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
                If ParametriTicket.ContainsKey("USADITTA") AndAlso ParametriTicket("USADITTA") <> "" Then
                    UsaDittaTicket = Boolean.Parse(ParametriTicket("USADITTA"))
                End If
                Dim FunzioniTicket As New FunzioniTicket(Login, UsaDittaTicket)
                ' The language of the activity text falls back to the user's language unless
                ' CODLINGUAATTIVITALINK holds a non-blank code.
                Dim LinguaAttivita As String = Login.Lingua
                If ParametriTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso Trim(ParametriTicket("CODLINGUAATTIVITALINK")) <> "" Then
                    LinguaAttivita = ParametriTicket("CODLINGUAATTIVITALINK")
                End If
                ' Labels come from the ticket application dictionary. When a key is missing, the
                ' key itself is used as the text, as the two lookups below show.
                Dim DizionarioTicket As Collections.Generic.Dictionary(Of String, String) = Utility.GetDictionary(LinguaAttivita, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")

                For Each ChiaveTicket As Integer In ListaKTicketLegatiPerNotifiche
                    Dim Ticket As FunzioniTicket.Ticket = FunzioniTicket.RecuperaTicket(DBdata, DBdataTran, ChiaveTicket)
                    ' A ticket lookup that returns a non-positive key aborts the whole conversion,
                    ' even though the order rows are already written in the transaction.
                    If Ticket.Chiave <= 0 Then Throw New Exception("Er_RecuperaTicket_" & ChiaveTicket)
                    Dim DescrizioneAttivita As String = If(DizionarioTicket.ContainsKey("creatoordineacquiston"), DizionarioTicket("creatoordineacquiston"), "creatoordineacquiston") & " " & Ordine.NumeroOrdine
                    ' DataOrdine must be an eight-character yyyyMMdd string, which is shown as
                    ' dd/MM/yyyy. ParseExact throws on any other shape, and that makes the method
                    ' return False.
                    DescrizioneAttivita = DescrizioneAttivita & " " & If(DizionarioTicket.ContainsKey("indata"), DizionarioTicket("indata"), "indata") & " " & Date.ParseExact(Ordine.DataOrdine, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                    ' Each ticket gets one activity of type OrdineAcquisto that references the
                    ' order key. The same values are passed for state, progress and priority in
                    ' both their before and after positions.
                    If FunzioniTicket.InserisciAttivitaTicket(DBdata, DBdataTran, Ticket.Chiave, Login.Utente, Now, DescrizioneAttivita, FunzioniTicket.TipoAttivita.OrdineAcquisto, "", "", "", Ticket.StatoTicket, Ticket.StatoTicket, Ticket.Avanzamento, FunzioniTicket.Esito.NessunEsito, DizionarioTicket, FunzioniTicket.TipoRiferimentoAttivita.OrdineAcquisto, Ordine.Chiave, 0, 0, Ticket.Priorita, Ticket.Priorita, FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 Then Throw New Exception("er_InserisciAttivitaTicket")
                Next
            End If

            ' Runs after all rows and notifications have been written, so the header update sees
            ' the complete set of new rows.
            If AggiornaTestataOrdine Then
                If Not AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, Ordine.Chiave, True, True) Then Throw New Exception("er_AggiornaTestataOrdineAcquisto")
            End If

            '*I* Approvazione documento
            If ListaKTicketLegatiPerNotifiche.Count > 0 Then
                ' Approval is requested only when at least one ticket was linked and
                ' USAAPPROVAZIONEDOC parses as True. A blank or missing value leaves the order
                ' unchanged, and a non-boolean value throws.
                Dim UsaApprovazioneDoc As Boolean = ParametriCicloPassivo.ContainsKey("USAAPPROVAZIONEDOC") AndAlso Trim(ParametriCicloPassivo("USAAPPROVAZIONEDOC")) <> "" AndAlso Boolean.Parse(ParametriCicloPassivo("USAAPPROVAZIONEDOC"))
                If UsaApprovazioneDoc Then
                    If Not ModificaStatoApprovazioneOrdine(DBdata, DBdataTran, Ordine.Chiave, TelnoVan.TelnoVan.StatoApprovazioneDoc.DaApprovare) Then Throw New Exception("er_ModificaStatoApprovazioneOrdine_" & Ordine.Chiave)
                End If
            End If

            DaRigheInTranstitoARigheOrdine = True

        Catch ex As Exception
            ' The log is the only record of which step failed; the caller receives just False.
            Utility.LogRecord(ex, Login.Utente)
            DaRigheInTranstitoARigheOrdine = False
        End Try

    End Function

#Region "Funzioni Interne Sviluppo DaRigheInTranstitoARigheOrdine"

    ''' <summary>
    ''' Converts one transit row into a purchase-order row and moves its dependent data onto it:
    ''' notes, request links and asset activities. It returns the new order row key, or -1 when any
    ''' step throws and is logged; 0 is only the initial value. ChiaveKit carries the parent's new
    ''' order row key for kit children and is ignored for other rows. Ticket keys of affected asset
    ''' files are appended to ListaKTicketLegatiPerNotifiche for the caller.
    ''' </summary>
    Private Function DaRigheInTransitoARigheOrdine_TrasformaRiga(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Ordine As TestataOrdineAcquisto, ByVal RigaOrdineInTransito As RigaOrdineInTransito, ByVal EsenzioneInCorso As FunzioniElementi.DichiarazioneEsenzione, ByVal FunzioniCommessa As FunzioniCommessa, ByVal FunzioniRichieste As FunzioniRichieste, ByVal ListaChiaviRigheOrdineInTransito As String, ByVal AbilitaCreazioneListini As Boolean, ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AbilitaInsAutoComponentiInCommessa As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean, ByVal ChiaveKit As Integer, ByRef ListaKTicketLegatiPerNotifiche As ArrayList) As Integer

        DaRigheInTransitoARigheOrdine_TrasformaRiga = 0

        Try

            '*I* Sviluppo DaRigheOrdineATestataOrdine

            Dim RigaOrdine As RigaOrdineAcquisto = Nothing

            ' Example: if an exemption is active and its Codice is positive, the row ends up with
            ' the exemption's AssoggettamentoFiscale instead of its own VAT code. With no
            ' exemption, the row keeps its own code.
            Dim CodIVA As String = RigaOrdineInTransito.CodiceIVA
            If EsenzioneInCorso.Codice > 0 Then
                CodIVA = EsenzioneInCorso.AssoggettamentoFiscale
            End If

            ' The order header's warehouse takes priority; the row's own warehouse is used only
            ' when the header has none.
            Dim Magazzino As String = ""
            If Ordine.Magazzino <> "" Then
                Magazzino = Ordine.Magazzino
            Else
                Magazzino = RigaOrdineInTransito.Magazzino
            End If

            Dim ChiaveNuovaRigaOrdine As Integer = 0


            '*I* Chiave Kit
            Dim KitProdotto As Integer = ChiaveKit
            ' As a result, KitProdotto is 0 for standalone rows (KKit 0) and for kit parents (KKit
            ' = Chiave), and equals ChiaveKit only for children. Only children therefore point at
            ' their parent's order row.
            If RigaOrdineInTransito.KKit = 0 OrElse (RigaOrdineInTransito.KKit <> 0 AndAlso RigaOrdineInTransito.KKit = RigaOrdineInTransito.Chiave) Then
                KitProdotto = 0
            End If

            ' The extended insert is used only when at least one of the four listing/commessa
            ' flags is on and the row is a DETTAGLIO row. Every other case, including all
            ' non-detail rows, goes through InserisciRigaOrdineAcquisto with identical arguments.
            If AbilitaCreazioneListini OrElse AbilitaInsAutoAggiuntiviInCommessa OrElse AbilitaInsAutoAnticipiInCommessa OrElse AbilitaInsAutoComponentiInCommessa Then
                'N.B: 1 Solo vecchio codice
                If RigaOrdineInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DETTAGLIO Then
                    ' The type is chosen in the priority order Aggiuntivo, Anticipi, Componente.
                    ' Each one needs its flag on, a non-blank commessa code, and the row itself
                    ' asking for that type. For example, a row asking for CreaAnticipi while
                    ' AbilitaInsAutoAnticipiInCommessa is off gets NonCreare, even if the other
                    ' flags are on.
                    Dim TipoCreaComponenteInCommessa As TipoCreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare
                    If AbilitaInsAutoAggiuntiviInCommessa AndAlso Not String.IsNullOrWhiteSpace(RigaOrdineInTransito.CodiceCommessa) AndAlso RigaOrdineInTransito.CreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaAggiuntivo Then
                        TipoCreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaAggiuntivo
                    ElseIf AbilitaInsAutoAnticipiInCommessa AndAlso Not String.IsNullOrWhiteSpace(RigaOrdineInTransito.CodiceCommessa) AndAlso RigaOrdineInTransito.CreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaAnticipi Then
                        TipoCreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaAnticipi
                    ElseIf AbilitaInsAutoComponentiInCommessa AndAlso Not String.IsNullOrWhiteSpace(RigaOrdineInTransito.CodiceCommessa) AndAlso RigaOrdineInTransito.CreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaComponente Then
                        TipoCreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.CreaComponente
                    End If
                    ' Unlike the plain insert, this call receives only the order key instead of
                    ' the header's number, date, supplier, causale and currency. It also takes the
                    ' station key instead of the production line, and the filtered component type
                    ' instead of the row's raw request.
                    ChiaveNuovaRigaOrdine = InserisciRigaOrdineAcquistoEdEventualeCreazioneListinoEdEventualeInsComponenteInCommessa(DBData, DBDataTran, Ordine.Chiave, RigaOrdineInTransito.DataConsegnaRichiesta, RigaOrdineInTransito.DataConsegnaConfermata, RigaOrdineInTransito.Prodotto, RigaOrdineInTransito.UnitaMisura, RigaOrdineInTransito.Quantita, RigaOrdineInTransito.Prezzo, RigaOrdineInTransito.Sconto1, RigaOrdineInTransito.Sconto2, RigaOrdineInTransito.Sconto3, RigaOrdineInTransito.Sconto4, RigaOrdineInTransito.Sconto5, RigaOrdineInTransito.Sconto6, RigaOrdineInTransito.Sconto7, RigaOrdineInTransito.Sconto8, RigaOrdineInTransito.Sconto9, RigaOrdineInTransito.ConfermaPrz, RigaOrdineInTransito.Riferimenti, RigaOrdineInTransito.DataRiferimenti, RigaOrdineInTransito.CodiceCommessa, TipoCreaComponenteInCommessa, RigaOrdineInTransito.VoceDiCosto, RigaOrdineInTransito.ChiaveStazione, "", FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaCreazioneListini, AbilitaInsAutoAggiuntiviInCommessa, AbilitaInsAutoAnticipiInCommessa, AbilitaInsAutoComponentiInCommessa, AbilitaInsAutoNoteDettagliProdotto, False, ControllaSeSommareRigheOrdine, False, RigaOrdineInTransito.DescProdotto, RigaOrdineInTransito.TipoRiga, Magazzino, CodIVA, RigaOrdineInTransito.CentroDiCosto, KitProdotto)
                    If ChiaveNuovaRigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquistoEdEventualeCreazioneListinoEdEventualeInsComponenteInCommessa")
                Else
                    ' Here the row's own CreaComponenteInCommessa is forwarded unfiltered,
                    ' together with the header's number, date, supplier, causale and currency.
                    ChiaveNuovaRigaOrdine = InserisciRigaOrdineAcquisto(DBData, DBDataTran, Ordine.Chiave, Ordine.NumeroOrdine, Ordine.DataOrdine, Ordine.Fornitore, Ordine.Causale, RigaOrdineInTransito.DataConsegnaRichiesta, RigaOrdineInTransito.DataConsegnaConfermata, RigaOrdineInTransito.DataCreazioneRiga, RigaOrdineInTransito.Prodotto, Magazzino, RigaOrdineInTransito.UnitaMisura, RigaOrdineInTransito.Quantita, Ordine.Valuta, RigaOrdineInTransito.Prezzo, RigaOrdineInTransito.Sconto1, RigaOrdineInTransito.Sconto2, RigaOrdineInTransito.Sconto3, RigaOrdineInTransito.Sconto4, RigaOrdineInTransito.Sconto5, RigaOrdineInTransito.Sconto6, RigaOrdineInTransito.Sconto7, RigaOrdineInTransito.Sconto8, RigaOrdineInTransito.Sconto9, RigaOrdineInTransito.ConfermaPrz, RigaOrdineInTransito.Riferimenti, RigaOrdineInTransito.DataRiferimenti, RigaOrdineInTransito.CodiceCommessa, RigaOrdineInTransito.CreaComponenteInCommessa, RigaOrdineInTransito.VoceDiCosto, RigaOrdineInTransito.LineaProduzione, "", FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, False, 0, 0, RigaOrdineInTransito.DescProdotto, RigaOrdineInTransito.TipoRiga, CodIVA, RigaOrdineInTransito.CentroDiCosto, KitProdotto)
                    If ChiaveNuovaRigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquisto")
                End If
            Else
                'N.B: 2 In produzione
                ChiaveNuovaRigaOrdine = InserisciRigaOrdineAcquisto(DBData, DBDataTran, Ordine.Chiave, Ordine.NumeroOrdine, Ordine.DataOrdine, Ordine.Fornitore, Ordine.Causale, RigaOrdineInTransito.DataConsegnaRichiesta, RigaOrdineInTransito.DataConsegnaConfermata, RigaOrdineInTransito.DataCreazioneRiga, RigaOrdineInTransito.Prodotto, Magazzino, RigaOrdineInTransito.UnitaMisura, RigaOrdineInTransito.Quantita, Ordine.Valuta, RigaOrdineInTransito.Prezzo, RigaOrdineInTransito.Sconto1, RigaOrdineInTransito.Sconto2, RigaOrdineInTransito.Sconto3, RigaOrdineInTransito.Sconto4, RigaOrdineInTransito.Sconto5, RigaOrdineInTransito.Sconto6, RigaOrdineInTransito.Sconto7, RigaOrdineInTransito.Sconto8, RigaOrdineInTransito.Sconto9, RigaOrdineInTransito.ConfermaPrz, RigaOrdineInTransito.Riferimenti, RigaOrdineInTransito.DataRiferimenti, RigaOrdineInTransito.CodiceCommessa, RigaOrdineInTransito.CreaComponenteInCommessa, RigaOrdineInTransito.VoceDiCosto, RigaOrdineInTransito.LineaProduzione, "", FunzioniOrdiniAcquisto.TipoNotaRigaOrdineAcquisto.Utente, False, False, AbilitaInsAutoNoteDettagliProdotto, ControllaSeSommareRigheOrdine, False, 0, 0, RigaOrdineInTransito.DescProdotto, RigaOrdineInTransito.TipoRiga, CodIVA, RigaOrdineInTransito.CentroDiCosto, KitProdotto)
                ' A non-positive key from either insert aborts the conversion before any notes or
                ' links are moved.
                If ChiaveNuovaRigaOrdine <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquisto")
            End If

            '*A* PEG10028 21/01/2021 Riallineo Kit Prezzo
            If RigaOrdineInTransito.KKit <> 0 AndAlso RigaOrdineInTransito.Chiave = RigaOrdineInTransito.KKit Then

                ' Applies to kit parents only. The new row is read back and rewritten with all of
                ' its stored values, except that the price confirmation state is forced to
                ' NonImpostata.
                RigaOrdine = RecuperaRigaOrdineAcquisto(DBData, DBDataTran, ChiaveNuovaRigaOrdine)
                If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & ChiaveNuovaRigaOrdine)
                If Not ModificaRigaOrdineAcquisto(DBData, DBDataTran, RigaOrdine.Chiave, RigaOrdine.DataConsegnaRichiesta, RigaOrdine.DataConsegnaConfermata, RigaOrdine.Magazzino, RigaOrdine.Quantita, RigaOrdine.UnitaMisura, RigaOrdine.Prezzo, RigaOrdine.Sconto1, RigaOrdine.Sconto2, RigaOrdine.Sconto3, RigaOrdine.Sconto4, RigaOrdine.Sconto5, RigaOrdine.Sconto6, RigaOrdine.Sconto7, RigaOrdine.Sconto8, RigaOrdine.Sconto9, TelnoVan.TelnoVan.StatoConfermaPrezzo.NonImpostata, RigaOrdine.Riferimenti, RigaOrdine.DataRiferimenti, False, New Hashtable, RigaOrdine.DescProdotto, RigaOrdine.VoceDiCosto, RigaOrdine.CodiceIVA, RigaOrdine.CentroDiCosto, RigaOrdine.Chiave) Then Throw New Exception("er_ModificaRigaOrdineAcquisto_" & RigaOrdine.Chiave)
            End If

            ' Each note from the transit row is copied onto the new order row with its TIPONOTA
            ' and RIPORTASUORDINE codes; a failed insert aborts the conversion.
            For Each Nota As FunzioniCommenti.Nota In RigaOrdineInTransito.ListaNote
                If Not InserisciNotaRigaOrdine(DBData, DBDataTran, ChiaveNuovaRigaOrdine, Ordine.Chiave, Nota.pa, Nota.CampiCodice("TIPONOTA"), Nota.CampiCodice("RIPORTASUORDINE"), False) Then Throw New Exception("er_InserisciNotaRigaOrdine")
            Next

            ' Computed for every row, but used only by the asset step below, as the amount in
            ' order currency.
            Dim PrezzoScontatoRiga As Double = CalcolaPrezzoScontatoRigaOrdineInTransito(RigaOrdineInTransito)

            '*I* Legami RICHIESTE
            If RigaOrdineInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DETTAGLIO Then
                'Recupero Legame Riga Ordine Richiesta
                'N.B: richieste legate non KIT
                Dim ListaRichiesteRiga As ArrayList = FunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBData, DBDataTran, RigaOrdineInTransito.Chiave)
                ' For each request linked to the transit row, the request must still exist. The
                ' old link to the transit row is removed, then a new link to the purchase order
                ' and its new row is written. The new link keeps the same Competenza and takes the
                ' production line and requested delivery date from the transit row.
                For Each RichiestaRigaOrdine As FunzioniRichieste.RichiestaRigaOrdineLegame In ListaRichiesteRiga
                    If FunzioniRichieste.RecuperaRichiesta(DBData, DBDataTran, RichiestaRigaOrdine.ChiaveRichiesta).Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta")
                    If Not FunzioniRichieste.EliminaRichiestaRigaOrdineLegame(DBData, DBDataTran, RichiestaRigaOrdine.ChiaveRichiesta, RichiestaRigaOrdine.ChiaveRigaOrdine, RichiestaRigaOrdine.ChiaveOrdine, RichiestaRigaOrdine.TipoOrdine, RichiestaRigaOrdine.Competenza, True) Then Throw New Exception("er_EliminaRichiestaRigaOrdineLegame")
                    If Not FunzioniRichieste.InserisciRichiesteRigheOrdiniLegami(DBData, DBDataTran, RichiestaRigaOrdine.ChiaveRichiesta, Ordine.Chiave, TelnoVan.TelnoVan.TipoOrdine.ACQUISTO, ChiaveNuovaRigaOrdine, RichiestaRigaOrdine.Competenza, RigaOrdineInTransito.LineaProduzione, RigaOrdineInTransito.DataConsegnaRichiesta) Then Throw New Exception("er_InserisciRichiesteRigheOrdiniLegami")
                Next
            End If

            '*I* Cespiti
            If RigaOrdineInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.DETTAGLIO OrElse RigaOrdineInTransito.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.CESPITE Then
                ' Asset handling applies to DETTAGLIO and CESPITE rows. USADITTA defaults to True
                ' and is read with Convert.ToBoolean, which throws on text other than True/False.
                Dim FunzioniCespiti As New FunzioniCespiti(Login)
                Dim VerificaDitta As Boolean = True
                Dim ParametriGestCespite As Collections.Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti")
                If ParametriGestCespite.ContainsKey("USADITTA") AndAlso ParametriGestCespite("USADITTA") <> "" Then
                    VerificaDitta = Convert.ToBoolean(ParametriGestCespite("USADITTA"))
                End If
                ' Activities are looked up by the transit row key. Nothing means the lookup
                ' failed, while an empty list just means the row has no asset activities, in which
                ' case the block is skipped.
                Dim ListaAttivita As ArrayList = FunzioniCespiti.RecuperaListaAttivitaOrdineDaChiaveOrdine(DBData, DBDataTran, FunzioniCespiti.TipoCosto.Acquisto, -1, RigaOrdineInTransito.Chiave, VerificaDitta)
                If ListaAttivita Is Nothing Then Throw New Exception("er_RecuperaListaAttivitaOrdineDaChiaveOrdine_ACQ_" & RigaOrdineInTransito.Chiave)
                If ListaAttivita.Count > 0 Then
                    Dim Valuta As String = Ordine.Valuta
                    Dim ImportoInValutaRiga As Decimal = PrezzoScontatoRiga
                    Dim ImportoInValutaAziendaleRiga As Decimal
                    ' The rate comes from converting between the company currency and the order
                    ' currency using the order date. It is stored on each updated activity
                    ' together with both amounts.
                    Dim CambioInValutaAziendale As Decimal = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, Valuta, Ordine.DataOrdine, ImportoInValutaRiga, ImportoInValutaAziendaleRiga)
                    If Valuta = Login.ValutaAzienda Then ImportoInValutaAziendaleRiga = 1

                    Dim AttivitaOrdine As FunzioniCespiti.AttivitaOrdine = Nothing
                    ' With several activities, each keeps its own unit and quantity, and only the
                    ' order references and amounts are replaced. With a single activity, the unit
                    ' and quantity are taken from the transit row instead. In both cases,
                    ' activities with a non-positive key are left untouched.
                    If ListaAttivita.Count > 1 Then
                        Dim ListaPraticheAggiornateNoti As New ArrayList
                        For Each AttivitaOrdine In ListaAttivita
                            If AttivitaOrdine.Chiave > 0 Then
                                If Not FunzioniCespiti.ModificaAttivitaOrdine(DBData, DBDataTran, AttivitaOrdine.Chiave, AttivitaOrdine.TipoCosto, AttivitaOrdine.Cespite, AttivitaOrdine.ChiavePratica, AttivitaOrdine.ChiaveAttivitaPratica, AttivitaOrdine.NumeroPratica, AttivitaOrdine.DataPratica, AttivitaOrdine.OggettoPratica, AttivitaOrdine.TipoCostoPratica, Ordine.Chiave, ChiaveNuovaRigaOrdine, Ordine.NumeroOrdine, Ordine.DataOrdine, Ordine.Fornitore, CambioInValutaAziendale, Valuta, ImportoInValutaAziendaleRiga, ImportoInValutaRiga, AttivitaOrdine.UM, AttivitaOrdine.Quantita, AttivitaOrdine.Analizzato, AttivitaOrdine.Manuale, VerificaDitta) Then Throw New Exception("Er_ModificaAttivitaOrdine_" & AttivitaOrdine.Chiave)
                                If Not ListaPraticheAggiornateNoti.Contains(AttivitaOrdine.ChiavePratica) Then
                                    ' The file's ticket, if it has one, is added to the shared
                                    ' notification list only when it is not already there.
                                    Dim Pratica As FunzioniCespiti.Pratica = FunzioniCespiti.RecuperaPratica(DBData, DBDataTran, AttivitaOrdine.ChiavePratica, VerificaDitta)
                                    If Pratica.ChiaveTicket > 0 AndAlso Not ListaKTicketLegatiPerNotifiche.Contains(Pratica.ChiaveTicket) Then ListaKTicketLegatiPerNotifiche.Add(Pratica.ChiaveTicket)
                                End If
                            End If
                        Next
                    Else
                        ' Count is exactly 1 here, so index 0 is the only activity.
                        AttivitaOrdine = ListaAttivita(0)
                        If AttivitaOrdine.Chiave > 0 Then
                            If Not FunzioniCespiti.ModificaAttivitaOrdine(DBData, DBDataTran, AttivitaOrdine.Chiave, AttivitaOrdine.TipoCosto, AttivitaOrdine.Cespite, AttivitaOrdine.ChiavePratica, AttivitaOrdine.ChiaveAttivitaPratica, AttivitaOrdine.NumeroPratica, AttivitaOrdine.DataPratica, AttivitaOrdine.OggettoPratica, AttivitaOrdine.TipoCostoPratica, Ordine.Chiave, ChiaveNuovaRigaOrdine, Ordine.NumeroOrdine, Ordine.DataOrdine, Ordine.Fornitore, CambioInValutaAziendale, Valuta, ImportoInValutaAziendaleRiga, ImportoInValutaRiga, RigaOrdineInTransito.UnitaMisura, RigaOrdineInTransito.Quantita, AttivitaOrdine.Analizzato, AttivitaOrdine.Manuale, VerificaDitta) Then Throw New Exception("Er_ModificaAttivitaOrdine_" & AttivitaOrdine.Chiave)
                            Dim Pratica As FunzioniCespiti.Pratica = FunzioniCespiti.RecuperaPratica(DBData, DBDataTran, AttivitaOrdine.ChiavePratica, VerificaDitta)
                            If Pratica.ChiaveTicket > 0 AndAlso Not ListaKTicketLegatiPerNotifiche.Contains(Pratica.ChiaveTicket) Then ListaKTicketLegatiPerNotifiche.Add(Pratica.ChiaveTicket)
                        End If
                    End If
                End If
            End If

            ' Reached only after every step has succeeded; the caller treats any value <= 0 as a
            ' failure.
            DaRigheInTransitoARigheOrdine_TrasformaRiga = ChiaveNuovaRigaOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            DaRigheInTransitoARigheOrdine_TrasformaRiga = -1
        End Try

    End Function

#End Region

#End Region

#Region "OrdiniAcquistoAllegati"

#Region "Funzioni Private"

    ''' <summary>
    ''' Copies the current row of an open reader into an AllegatoOrdine. The reader must already be
    ''' positioned on a row that has the CHIAVE, CHIAVEORDINE, CODICEDOCUMENTO, DESCRIZIONE and
    ''' TIPODOCUMENTO columns. A missing column, or a value that cannot be converted to its field
    ''' type, is logged and yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoOrdine(ByRef DBRead As Odbc.OdbcDataReader) As AllegatoOrdine

        RiempiStrutturaAllegatoOrdine = Nothing
        Try

            Dim Allegato As New AllegatoOrdine

            Allegato.Chiave = DBRead("CHIAVE")
            Allegato.ChiaveOridne = DBRead("CHIAVEORDINE")
            Allegato.CodiceDocumento = DBRead("CODICEDOCUMENTO")
            Allegato.Descrizione = DBRead("DESCRIZIONE")
            Allegato.TipoDocumento = DBRead("TIPODOCUMENTO")

            Return Allegato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Funzioni Pubbliche"


    ''' <summary>
    ''' Entry point for callers that have no connection. It opens one on the company database,
    ''' delegates to the overload that takes a connection, with no transaction, and returns that
    ''' overload's result or Nothing on error.
    ''' </summary>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As AllegatoOrdine

        RecuperaAllegato = Nothing

        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Allegato As AllegatoOrdine = RecuperaAllegato(DBData, Nothing, Chiave)

            DBData.Close()

            Return Allegato

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Needed when Open or the lookup throws, since the Catch returns without closing;
            ' Finally runs on every exit path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

#End Region

#End Region

#End Region

End Class
