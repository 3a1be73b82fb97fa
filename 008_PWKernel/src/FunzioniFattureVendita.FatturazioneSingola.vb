' Creates sales invoices for one billing client and one holder from open DDTs inside the caller's
' ODBC transaction, and returns the keys of the invoice headers it created. The work runs in
' stages. First it resolves the billing address, the payment discount and the causali. In mass
' mode started from the list, it seeds header fields from the first open DDT or order it finds. It
' then fills in bank defaults and creates either one header for everything or, when
' FatturaSingolarmente is set, one header per DDT. DDT rows are added while per-invoice notes and
' DDT key lists build up in two Hashtables. A final pass over the created headers then adds order
' rows selected by note, header notes, expense reproportioning, totals and VAT exemption, or rolls
' back when nothing could be added. NumeriFattureCreati, HashControlli, NessunaRiga and DBDataTran
' are ByRef and carry state back to the caller.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniFattureVendita

#Region "Proprietà"

#End Region

#Region "Metodi"

    ''' <summary>
    ''' Fatturazione di un DDT (o più DDT) verso un cliente fatt./spedizione (anche verso più) e un certo intestatario
    ''' </summary>
    Private Function FatturazioneSingola(ByRef dbDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBSys As OdbcConnection,
                              ByVal Language As Collections.Generic.Dictionary(Of String, String), ByVal Combinazione As String,
                              ByVal NumeroFattura As String, ByVal DataFattura As Integer, ByVal TipoFatturazione As String, ByVal FatturazioneDaElenco As String,
                              ByVal FiltroDataDocDa As Integer, ByVal FiltroDataDocA As Integer,
                              ByVal IndirizzoClieFatt As Integer, ByVal ContattoRifFatturazione As Integer,
                              ByVal rifClieSped As String, ByVal IndirizzoClieSped As Integer, ByVal ContattoRifSpedizione As Integer, ByVal ContattoRifIntestatario As Integer, ByVal IndirizzoIntestatario As Integer,
                              ByVal ScontoPagamento As Decimal, ByVal tipoScontoPag As FunzioniModalitaPagamento.tipoScontoPag, ByVal Valuta As String,
                              ByVal AspettoEsterioreDeiBeni1 As String, ByVal AspettoEsterioreDeiBeni2 As String,
                              ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal Vettore As String, ByVal Vettore2 As String,
                              ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal BancaCliente As String,
                              ByVal ModalitaDistintaMellalia As Boolean, ByVal NonFiltrarePerCausaleVendita As Boolean, ByVal DataDecorrenzaPag As Integer, ByVal PreFattura As Boolean,
                              ByVal FiltroDataSpedDa As Integer, ByVal FiltroDataSpedA As Integer, ByVal Raggruppa As RaggrupaRighe, ByVal Origine As String, ByVal Cambio As Decimal,
                              ByVal ModalitaPagamentoFatt As String, ByVal RifFattEle As String, ByVal ListaParametriPW As Collections.Generic.Dictionary(Of String, String),
                              ByVal FatturaSingolarmente As Boolean, ByRef NessunaRiga As Boolean, ByRef HashControlli As Collections.Hashtable, ByRef NumeriFattureCreati As String,
                              ByVal ObjIntestatario As FunzioniElementi.AnagraficaElementi, ByVal ObjClieFatt As FunzioniElementi.AnagraficaElementi,
                              ByVal FiltroIntestatario As String, ByVal Causale As String, ByVal ApplicaFiltroSconto As Boolean, ByVal ModPag As String,
                              ByVal ModPagGruppo As String, ByVal ObjModPag As FunzioniModalitaPagamento.ModalitaPagamento, ByVal ModSped As String, ByVal ModCons As String,
                              ByVal FiltroScPag As Decimal, ByVal CombiBancaApp As String, ByVal CombiBancaClie As String, ByVal FattDaEmettere As Boolean, ByVal DataFattDaEmettere As Integer) As List(Of Integer)
        ' Everything runs inside one Try. Every failed helper call is turned into an Exception
        ' with a coded er_ or ER_ message, and the Catch logs it and returns Nothing. Callers
        ' therefore tell failure (Nothing) apart from an empty list (nothing invoiced).
        Try
            ' IndiceTestataFattura holds the key of the invoice header currently receiving rows.
            ' It stays 0 until a header is created, and it links the row insertion to both note
            ' Hashtables.
            Dim IndiceTestataFattura As Integer = 0
            ' The three helper objects are built with the same Login, and every query below goes
            ' through the connections and transaction passed in by the caller.
            Dim FunzDDT As New FunzioniDDTVendita(Login)
            Dim FunzOrdini As New FunzioniOrdiniVendita(Login)
            Dim FunzAna As New FunzioniAnagrafiche(Login)
            ' listaFatture collects the key of each header created in this call, in creation
            ' order. The final pass iterates it and the method returns it.
            Dim listaFatture As New List(Of Integer)
            ' NessunaRiga is ByRef and starts True. It becomes False as soon as any DDT or order
            ' row is inserted, and nothing below sets it back to True for later invoices of the
            ' same call.
            NessunaRiga = True

            'Se la Fatturazione è per GRUPPO non è consentito il selezionamento del Cliente Fatturazione (o meglio 'Raggruppo per Cliente Fatt'):
            'è già associato all'Intestatario Generico Fatturazione. Allora si associa il primo Cliente Fatturazione dell'intestatario
            'nella tabella degli indirizzi
            If FatturazioneDaElenco = "multipla" Then
                ' The Then branch is empty: when the billing client has no code or no addresses,
                ' the passed IndirizzoClieFatt is kept. Otherwise the first entry of
                ' ObjClieFatt.Indirizzi supplies the address code; for example, addresses with
                ' codes 7 and 9 give 7.
                If (ObjClieFatt.Codice Is Nothing OrElse ObjClieFatt.Codice.Trim = "") OrElse ObjClieFatt.Indirizzi.Count <= 0 Then
                Else
                    IndirizzoClieFatt = ObjClieFatt.Indirizzi(0).Codice
                End If
            End If

            ' The caller's tipoScontoPag is discarded here and becomes righe. Only in multipla
            ' mode is it replaced, together with the discount, by the values held on ObjModPag.
            tipoScontoPag = FunzioniModalitaPagamento.tipoScontoPag.righe

            'Se la Fatturazione immediata è per GRUPPO. I dati aggiornati sulla modalità di pagamento (raggruppata) SCONTO PAGAMENTO e TIPO DI SCONTO
            'PAGAMENTO vanno considerati con priorità rispetto a quelli passati. Il perchè è a seguito della modifica dello sconto in linea di Fatturazione
            'che potrebbe essere stato modificato dall'evasione immediata
            If FatturazioneDaElenco = "multipla" Then
                ScontoPagamento = ObjModPag.Sconto
                tipoScontoPag = ObjModPag.tipoSconto
            End If

            'Controllo causale
            Dim HashCausaliDaFatt As Generic.Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = FunzAna.RecuperaHashCausaliVendita(dbDataRead, Causale)
            ' A Nothing dictionary means the lookup failed. The dictionary is keyed by causale
            ' code: every later DDT and order search loops over all its entries, while numbering
            ' and the header use only the entry stored under Causale.
            If HashCausaliDaFatt Is Nothing Then
                Throw New Exception("er_RecuperaHashCausaliVendita_" & Causale)
            End If

            'Forzo la data di validità in modo da poter verificare i periodi di chiusura (comportava il rilascio di un errore in AggiornaTestataFatturaVendita sulle date validita corrette
            If TipoFatturazione = "dimassa" AndAlso FatturazioneDaElenco = "multipla" Then
                Dim listaChiaviDDT As New ArrayList
                Dim listaChiaviOrdini As New ArrayList
                Dim ListaRigheDDT As New ArrayList
                Dim listaRigheOrdini As New ArrayList
                ' BlocDatiTestata becomes True once a DDT or order header has supplied the fields.
                ' Later causali still add their keys to the accumulated lists, but no further
                ' header is read.
                Dim BlocDatiTestata As Boolean = False
                ' In this seeding pass each causale is searched with the whole ModPag string as
                ' passed, whereas the later passes split ModPag on colons and search each code
                ' separately.
                For Each OggCausale As KeyValuePair(Of String, FunzioniAnagrafiche.CausaleVendita) In HashCausaliDaFatt
                    Dim ObjCausaleMassa As FunzioniAnagrafiche.CausaleVendita = OggCausale.Value

                    '******************************************************************************************
                    '* RECUPERO CHIAVI DDT
                    '******************************************************************************************
                    listaChiaviDDT = FunzDDT.RecuperaChiaviDDTNonEvaseCompletamenteNiU(DBData, DBDataTran, dbDataRead, ObjClieFatt.Codice, ObjCausaleMassa.Codice, ModPag, FatturaSingolarmente.ToBooleanFilter, FiltroDataDocDa, FiltroDataDocA,
                          FiltroIntestatario, ModSped, ModCons, "", FiltroDataSpedDa, FiltroDataSpedA, ApplicaFiltroSconto, FiltroScPag, CombiBancaApp, CombiBancaClie)
                    ' A Nothing list means the DDT lookup failed and aborts the whole call. An
                    ' empty list is valid and simply contributes no keys.
                    If listaChiaviDDT Is Nothing Then
                        Throw New Exception("ER_RecuperaChiaviDDTNonEvaseCompletamente_" & ObjClieFatt.Codice)
                    Else
                        ' Orders are searched with the same client, causale, date, payment,
                        ' shipping, delivery, discount and bank filters as the DDTs, plus the
                        ' fixed string "2,3" built from the two literals. This search runs only
                        ' after a successful DDT lookup.
                        listaChiaviOrdini = FunzOrdini.RecuperaChiaviOrdiniNonFatturatiCompletamente_DaRigheNiU(DBData, DBDataTran, dbDataRead,
                                               ObjClieFatt.Codice, ObjCausaleMassa.Codice, FatturaSingolarmente.ToBooleanFilter, FiltroDataDocDa, FiltroDataDocA,
                                               ModPag, 2 & "," & 3, FiltroIntestatario, ModSped, ModCons, ApplicaFiltroSconto, FiltroScPag, CombiBancaApp, CombiBancaClie)

                        If listaChiaviOrdini Is Nothing Then
                            Throw New Exception("ER_RecuperaChiaviOrdiniNonFatturatiCompletamente_DaRighe_" & ObjClieFatt.Codice)
                        Else
                            ListaRigheDDT.AddRange(listaChiaviDDT)
                            listaRigheOrdini.AddRange(listaChiaviOrdini)

                            ' Header values come from the first DDT key of the first causale that
                            ' has one. Exit For stops after that single header, and
                            ' BlocDatiTestata keeps later causali from reading another.
                            If Not BlocDatiTestata Then
                                For Each chiave As Integer In listaChiaviDDT
                                    Dim TestataDDT = FunzDDT.RecuperaTestataDDTVendita(DBData, DBDataTran, chiave)
                                    ' The retrieval reports a missing header with a non-positive
                                    ' Chiave, and that aborts the call.
                                    If TestataDDT.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataDDTVendita_" & chiave)

                                    Else
                                        ' Each non-blank DDT field replaces the matching
                                        ' parameter, trimmed; a blank or Nothing field leaves the
                                        ' parameter as passed. For example, Vettore passed as "A"
                                        ' with a DDT Vettore of " B " yields "B", while an empty
                                        ' DDT Vettore keeps "A".
                                        If (TestataDDT.Valuta Is Nothing OrElse TestataDDT.Valuta.Trim = "") = False Then
                                            Valuta = TestataDDT.Valuta.Trim
                                        End If
                                        If (TestataDDT.AspettoEsterioreDeiBeni1 Is Nothing OrElse TestataDDT.AspettoEsterioreDeiBeni1.Trim = "") = False Then
                                            AspettoEsterioreDeiBeni1 = TestataDDT.AspettoEsterioreDeiBeni1.Trim
                                        End If
                                        If (TestataDDT.AspettoEsterioreDeiBeni2 Is Nothing OrElse TestataDDT.AspettoEsterioreDeiBeni2.Trim = "") = False Then
                                            AspettoEsterioreDeiBeni2 = TestataDDT.AspettoEsterioreDeiBeni2.Trim
                                        End If
                                        If (TestataDDT.ModalitaConsegna Is Nothing OrElse TestataDDT.ModalitaConsegna.Trim = "") = False Then
                                            ModalitaConsegna = TestataDDT.ModalitaConsegna.Trim
                                        End If
                                        If (TestataDDT.ModalitaSpedizione Is Nothing OrElse TestataDDT.ModalitaSpedizione.Trim = "") = False Then
                                            ModalitaSpedizione = TestataDDT.ModalitaSpedizione.Trim
                                        End If
                                        If (TestataDDT.Vettore Is Nothing OrElse TestataDDT.Vettore.Trim = "") = False Then
                                            Vettore = TestataDDT.Vettore.Trim
                                        End If
                                        If (TestataDDT.Vettore2 Is Nothing OrElse TestataDDT.Vettore2.Trim = "") = False Then
                                            Vettore2 = TestataDDT.Vettore2.Trim
                                        End If
                                        ' The two banks follow the opposite rule: a DDT bank is
                                        ' used only while the parameter is still blank, so a bank
                                        ' passed by the caller takes precedence over the
                                        ' document's.
                                        If (BancaAppoggio Is Nothing OrElse BancaAppoggio.Trim = "") AndAlso (TestataDDT.BancaAppoggio Is Nothing OrElse TestataDDT.BancaAppoggio.Trim = "") = False Then
                                            BancaAppoggio = TestataDDT.BancaAppoggio.Trim
                                        End If
                                        If (BancaCliente Is Nothing OrElse BancaCliente.Trim = "") AndAlso (TestataDDT.BancaCliente Is Nothing OrElse TestataDDT.BancaCliente.Trim = "") = False Then
                                            BancaCliente = TestataDDT.BancaCliente.Trim
                                        End If
                                        If (TestataDDT.OrigineMerce Is Nothing OrElse TestataDDT.OrigineMerce.Trim = "") = False Then
                                            OrigineMerce = TestataDDT.OrigineMerce.Trim
                                        End If
                                        ' The DDT's original holder becomes the shipping client
                                        ' reference, and a positive DDT shipping contact replaces
                                        ' the passed one.
                                        If (TestataDDT.IntestatarioOriginale Is Nothing OrElse TestataDDT.IntestatarioOriginale.Trim = "") = False Then
                                            rifClieSped = TestataDDT.IntestatarioOriginale.Trim
                                        End If
                                        If TestataDDT.ContattoRiFSpedizione > 0 Then
                                            ContattoRifSpedizione = TestataDDT.ContattoRiFSpedizione
                                        End If
                                        If (TestataDDT.IndirizzoAlternativo Is Nothing OrElse TestataDDT.IndirizzoAlternativo.Trim = "") = False Then
                                            ' IndirizzoAlternativo is text converted with CType to
                                            ' Integer. Non-numeric text makes the conversion
                                            ' throw, which ends in the Catch.
                                            IndirizzoClieSped = CType(TestataDDT.IndirizzoAlternativo.Trim, Integer)
                                        End If

                                        ' The payment discount is copied even when it is zero. It
                                        ' overrides both the passed value and, in multipla mode,
                                        ' the value taken from ObjModPag.
                                        ScontoPagamento = TestataDDT.ScontoPagamento
                                        BlocDatiTestata = True
                                        Exit For
                                    End If
                                Next
                            End If

                            ' Orders are read only when no DDT header has been found for this
                            ' causale or an earlier one. The same copy rules apply, but this
                            ' branch copies no AspettoEsterioreDeiBeni fields, so both keep their
                            ' passed values.
                            If Not BlocDatiTestata Then
                                For Each chiave As Integer In listaChiaviOrdini
                                    Dim TestataOrdine = FunzOrdini.RecuperaTestataOrdineVendita(DBData, DBDataTran, chiave)
                                    If TestataOrdine.Chiave <= 0 Then
                                        Throw New Exception("er_RecuperaTestataOrdineVendita_" & chiave)
                                    Else
                                        If (TestataOrdine.Valuta Is Nothing OrElse TestataOrdine.Valuta.Trim = "") = False Then
                                            Valuta = TestataOrdine.Valuta.Trim
                                        End If
                                        If (TestataOrdine.ModalitaConsegna Is Nothing OrElse TestataOrdine.ModalitaConsegna.Trim = "") = False Then
                                            ModalitaConsegna = TestataOrdine.ModalitaConsegna.Trim
                                        End If
                                        If (TestataOrdine.ModalitaSpedizione Is Nothing OrElse TestataOrdine.ModalitaSpedizione.Trim = "") = False Then
                                            ModalitaSpedizione = TestataOrdine.ModalitaSpedizione.Trim
                                        End If
                                        If (TestataOrdine.Vettore Is Nothing OrElse TestataOrdine.Vettore.Trim = "") = False Then
                                            Vettore = TestataOrdine.Vettore.Trim
                                        End If
                                        If (TestataOrdine.Vettore2 Is Nothing OrElse TestataOrdine.Vettore2.Trim = "") = False Then
                                            Vettore2 = TestataOrdine.Vettore2.Trim
                                        End If
                                        If (BancaAppoggio Is Nothing OrElse BancaAppoggio.Trim = "") AndAlso (TestataOrdine.BancaAppoggio Is Nothing OrElse TestataOrdine.BancaAppoggio.Trim = "") = False Then
                                            BancaAppoggio = TestataOrdine.BancaAppoggio.Trim
                                        End If
                                        If (BancaCliente Is Nothing OrElse BancaCliente.Trim = "") AndAlso (TestataOrdine.BancaCliente Is Nothing OrElse TestataOrdine.BancaCliente.Trim = "") = False Then
                                            BancaCliente = TestataOrdine.BancaCliente.Trim
                                        End If
                                        If (TestataOrdine.OrigineMerce Is Nothing OrElse TestataOrdine.OrigineMerce.Trim = "") = False Then
                                            OrigineMerce = TestataOrdine.OrigineMerce.Trim
                                        End If
                                        If (TestataOrdine.IntestatarioOriginale Is Nothing OrElse TestataOrdine.IntestatarioOriginale.Trim = "") = False Then
                                            rifClieSped = TestataOrdine.IntestatarioOriginale.Trim
                                        End If
                                        If TestataOrdine.ContattoRiFSpedizione > 0 Then
                                            ContattoRifSpedizione = TestataOrdine.ContattoRiFSpedizione
                                        End If
                                        If (TestataOrdine.IndirizzoAlternativo Is Nothing OrElse TestataOrdine.IndirizzoAlternativo.Trim = "") = False Then
                                            IndirizzoClieSped = CType(TestataOrdine.IndirizzoAlternativo.Trim, Integer)
                                        End If

                                        ScontoPagamento = TestataOrdine.ScontoPagamento
                                        BlocDatiTestata = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next

                ' The shipping-recipient count runs only when some header was found. It covers all
                ' DDT and order keys gathered across every causale.
                If BlocDatiTestata Then

                    ' A negative result is treated as an error. A result above 1 clears the
                    ' shipping client, contact and address; a result of 0 or 1 keeps the values
                    ' copied from the document header. For example, a count of 2 leaves
                    ' rifClieSped empty and both numeric fields at 0.
                    Dim NumeroClieSped As Integer = CalcolaNumeroClieSped_FattDiMassa(DBData, DBDataTran, ListaRigheDDT, listaRigheOrdini)
                    If NumeroClieSped < 0 Then
                        Throw New Exception("er_CalcolaNumeroClieSped_FattDiMassa")
                    ElseIf NumeroClieSped > 1 Then
                        rifClieSped = ""
                        ContattoRifSpedizione = 0
                        IndirizzoClieSped = 0
                    End If
                End If
            End If

            ' PW-2509 la banca di appoggio della modalità di pagamento può essere compilata solo a livello di anagrafica 
            If (BancaAppoggio Is Nothing OrElse BancaAppoggio.Trim = "") AndAlso (ObjModPag.BancaAppoggio Is Nothing OrElse ObjModPag.BancaAppoggio.Trim = "") = False Then
                BancaAppoggio = ObjModPag.BancaAppoggio
            End If
            If (BancaAppoggio Is Nothing OrElse BancaAppoggio.Trim = "") AndAlso
            (ObjClieFatt.AttributiFinanziari.BancaAppPag Is Nothing OrElse ObjClieFatt.AttributiFinanziari.BancaAppPag.Trim = "") = False Then
                BancaAppoggio = ObjClieFatt.AttributiFinanziari.BancaAppPag
            End If
            If (BancaCliente Is Nothing OrElse BancaCliente.Trim = "") AndAlso
            (ObjClieFatt.AttributiFinanziari.Banca Is Nothing OrElse ObjClieFatt.AttributiFinanziari.Banca.Trim = "") = False Then
                BancaCliente = ObjClieFatt.AttributiFinanziari.Banca
            End If

            'Carico la definizione della causale
            Dim ObjCausale As FunzioniAnagrafiche.CausaleVendita = HashCausaliDaFatt.Item(Causale)
            ' Item on a generic Dictionary throws when Causale is not a key, and that exception
            ' reaches the Catch. A found entry whose Codice is blank is rejected explicitly.
            If (ObjCausale.Codice Is Nothing OrElse ObjCausale.Codice.Trim = "") Then
                Throw New Exception("er_HashCausaliDaFatt_" & Causale)
            Else
                Dim FunzPegW As New FunzioniPegasoWeb(Login)
                Dim ObjSerie As ArrayList = Nothing
                ' The document type drives numbering: FATVEN by default, PREFAT when PreFattura is
                ' set. Every series, number and counter call below receives this value.
                Dim TipoDocFatt As String = "FATVEN"
                If PreFattura Then
                    TipoDocFatt = "PREFAT"
                End If
                ' The series configuration for this document type and causale is the first value
                ' of the returned collection. ObjSerie is then passed to every number calculation
                ' and counter update in this call, and an empty configuration aborts.
                ObjSerie = FunzPegW.recuperaConfNumDocDaCausale(DBData, DBDataTran, TipoDocFatt, FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice).Values(0)
                If ObjSerie.Count <= 0 Then
                    Throw New Exception("er_recuperaConfNumDocDaCausale_" & TipoDocFatt)
                Else
                    'Preparo la fattura solo se c'è almeno 1 riga da fatturare per poi poter decidere se visualizzare il dettaglio della fattura o meno                    
                    Dim TotRigheFatturabili As Integer = 0
                    ' Grouped mode creates one header for all matching DDTs. TotRigheFatturabili
                    ' sums the DDT keys found over every causale and every payment code without
                    ' creating anything; only whether the sum is above zero decides if a header is
                    ' made.
                    If FatturaSingolarmente = False Then

                        For Each CausaleFatt As KeyValuePair(Of String, FunzioniAnagrafiche.CausaleVendita) In HashCausaliDaFatt
                            Dim ObjCausaleFatt As FunzioniAnagrafiche.CausaleVendita = CausaleFatt.Value

                            ' ModPag may hold several codes separated by colons, and each is
                            ' searched separately. For example, "X:Y" runs two lookups, and an
                            ' empty ModPag runs one lookup with an empty code.
                            Dim ArrayModPag() As String = ModPag.Split(CType(":", Char))
                            For Each MP As String In ArrayModPag

                                '******************************************************************************************
                                '* RECUPERO CHIAVI DDT
                                '******************************************************************************************
                                Dim listaChiaviDDT2 As ArrayList = FunzDDT.RecuperaChiaviDDTNonEvaseCompletamenteNiU(DBData, DBDataTran, dbDataRead, ObjClieFatt.Codice, ObjCausaleFatt.Codice, MP, FatturaSingolarmente.ToBooleanFilter, FiltroDataDocDa, FiltroDataDocA,
                                    FiltroIntestatario, ModSped, ModCons, "", FiltroDataSpedDa, FiltroDataSpedA, ApplicaFiltroSconto, FiltroScPag, CombiBancaApp, CombiBancaClie)
                                If listaChiaviDDT2 Is Nothing Then
                                    Throw New Exception("ER_RecuperaChiaviDDTNonEvaseCompletamente_" & ObjClieFatt.Codice)
                                Else
                                    TotRigheFatturabili += listaChiaviDDT2.Count
                                End If
                            Next
                        Next

                        '*************************************************************************************************
                        'fatturazione singola
                        '*************************************************************************************************
                        If TotRigheFatturabili > 0 Then
                            ' A new number is computed when none was supplied or when the supplied
                            ' one was already used in this run. The check wraps both sides in
                            ' commas: with NumeriFattureCreati "10,11," the text ",10,11,,"
                            ' contains ",11," so 11 is replaced, while 1 is kept because ",1," is
                            ' absent. An empty NumeroFattura also matches whenever the list is
                            ' empty or ends with a comma.
                            If NumeroFattura Is Nothing OrElse ("," & NumeriFattureCreati & ",").Contains("," & NumeroFattura & ",") Then
                                Dim BlocProssimoNumero As Boolean = False
                                ' The loop ends only when ControllaNumeroFatturaVenditaUnivoco
                                ' accepts the number. A number already taken is written to the
                                ' counter, so the next calcolaNumDoc call moves past it. A blank
                                ' number or a failed counter update throws instead of looping
                                ' again.
                                While Not BlocProssimoNumero
                                    ' 1) Ricavo il prossimo numero fattura
                                    ' >>>ATTENZIONE: RECUPEREREMO IL PROSSIMO CONTATORE SOLO SE C'È DA EFFETTUARE LA FATTURAZIONE INTESTATARIO PER
                                    ' CLIENTE FATTURAZIONE!!!
                                    ' Sempre la singola. In modalità DI MASSA, essendo 1 SOLA, il numero di fattura viene già definito tra i parametri
                                    ' della funzione e quindi NON occorre ricavarlo
                                    NumeroFattura = FunzPegW.calcolaNumDoc(DBData, DBDataTran, TipoDocFatt, FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice, DataFattura, "", 0, "", "", ObjSerie, True, False)

                                    If (NumeroFattura Is Nothing OrElse NumeroFattura.Trim = "") Then
                                        Throw New Exception("er_RecuperaProssimoContatoreNumeroFatturaVendita_" & Combinazione)
                                    End If

                                    ' 1.2) controllo univocità
                                    BlocProssimoNumero = ControllaNumeroFatturaVenditaUnivoco(DBData, DBDataTran, NumeroFattura, 0)

                                    ' 1.3) se il numero di fattura ricavato esiste già, aggiorno ContatoreNumeroFatturaVendita
                                    '      e ripeto dal passo 1)
                                    If BlocProssimoNumero = False Then
                                        ' The counter is keyed by the first four characters of
                                        ' DataFattura as text; for example, 12345678 gives "1234".
                                        ' A value with fewer than four digits makes Substring
                                        ' throw, which ends in the Catch.
                                        If SettaContatoreNumeroFatturaVendita(DBData, DBDataTran, NumeroFattura, DataFattura.ToString.Substring(0, 4), ObjSerie) = False Then
                                            Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
                                        End If
                                    End If
                                End While
                            End If
                            ' Numbers are recorded with a trailing comma, e.g. "" then "10," then
                            ' "10,11,", and the comma-wrapped membership tests rely on this
                            ' format. The string is ByRef, so the caller sees every number
                            ' assigned here.
                            NumeriFattureCreati &= NumeroFattura & ","
                            If FatturazioneDaElenco <> "singola" Then
                                If (BancaAppoggio Is Nothing OrElse BancaAppoggio.Trim = "") Then
                                    ' Outside singola invoicing, a still-blank bank falls back to
                                    ' the company default bank read through the system connection.
                                    ' A Nothing code becomes an empty string before trimming.
                                    BancaAppoggio = If(FunzPegW.RecuperaBancaAziendaPredefinita(DBSys).CodiceBanca, "").Trim
                                End If
                            End If

                            'Determino il cambio per l'intestatario della causale
                            If Cambio = 0 Then
                                If Login.ValutaAzienda <> Valuta Then
                                    Utility.CambioValuta(dbDataRead, Login.ValutaAzienda, Valuta, DataFattura, 1, Cambio)
                                    If Cambio = 0 Then
                                        Throw New Exception("er_CambioCreaNotaAccreditoDaPremio_Intestatario_" & ObjIntestatario.Codice)
                                    End If
                                Else
                                    Cambio = 1
                                End If
                            End If

                            '2) creo la testata della fattura                                                
                            IndiceTestataFattura = CreaTestataFatturaVendita(DBData, DBDataTran, dbDataRead,
                                            NumeroFattura, DataFattura,
                                            ObjIntestatario.Codice, ObjClieFatt.Codice, IndirizzoClieFatt, rifClieSped, IndirizzoClieSped,
                                            Causale, If(ObjModPag.Codice, "").Trim, Valuta, AspettoEsterioreDeiBeni1, AspettoEsterioreDeiBeni2,
                                            ModalitaConsegna, ModalitaSpedizione, Vettore, Vettore2, 0,
                                            ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, OrigineMerce, ScontoPagamento, tipoScontoPag, ContattoRifIntestatario, IndirizzoIntestatario, BancaCliente, False, False, DataDecorrenzaPag, PreFattura,
                                            Raggruppa, Origine, "", "", 0, "", Cambio, False, RifFattEle, FattDaEmettere, DataFattDaEmettere)
                            ' The header receives the billing address, the possibly cleared
                            ' shipping data, the bank fallbacks and the Cambio resolved above. A
                            ' non-positive key from CreaTestataFatturaVendita means failure.
                            If IndiceTestataFattura <= 0 Then
                                Throw New Exception("er_CreaTestataFatturaVendita")
                            End If

                            '3) salvo contatore fattura Vendita
                            If SettaContatoreNumeroFatturaVendita(DBData, DBDataTran, NumeroFattura, DataFattura.ToString.Substring(0, 4), ObjSerie) = False Then
                                Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
                            End If

                            ' The counter is saved only after the header exists, so a failed
                            ' header leaves the counter untouched. The header key is then queued
                            ' for the final pass.
                            listaFatture.Add(IndiceTestataFattura)
                        End If
                    End If

                    'Recupero le chiavi DDT
                    Dim NessunaRigaGiaControllata As Boolean = False
                    ' Both Hashtables are keyed by header key. hstNoteInTestataFatturaVendita
                    ' holds the note text gathered while DDT rows are added, and it later selects
                    ' order rows. hstInserimentoRigheFatt holds the comma-terminated list of DDT
                    ' keys inserted into each invoice, later passed into the header notes.
                    ' NessunaRigaGiaControllata records that a movement block was met.
                    Dim hstNoteInTestataFatturaVendita As New Hashtable
                    Dim hstInserimentoRigheFatt As New Hashtable
                    ' This pass repeats the DDT search with the same filters as the counting pass,
                    ' now inserting rows. In grouped mode every DDT goes into the single header
                    ' created above; in singly mode each DDT first gets its own header.
                    For Each CausaleFatt As KeyValuePair(Of String, FunzioniAnagrafiche.CausaleVendita) In HashCausaliDaFatt
                        Dim ObjCausaleFatt As FunzioniAnagrafiche.CausaleVendita = CausaleFatt.Value
                        '******************************************************************************************
                        '* RECUPERO CHIAVI DDT
                        '******************************************************************************************
                        Dim ArrayModPag() As String = ModPag.Split(CType(":", Char))
                        For Each MP As String In ArrayModPag
                            Dim listaChiaviDDT As ArrayList = FunzDDT.RecuperaChiaviDDTNonEvaseCompletamenteNiU(DBData, DBDataTran, dbDataRead, ObjClieFatt.Codice, ObjCausaleFatt.Codice, MP, FatturaSingolarmente.ToBooleanFilter, FiltroDataDocDa, FiltroDataDocA,
                                FiltroIntestatario, ModSped, ModCons, "", FiltroDataSpedDa, FiltroDataSpedA, ApplicaFiltroSconto, FiltroScPag, CombiBancaApp, CombiBancaClie)

                            If listaChiaviDDT Is Nothing Then
                                Throw New Exception("ER_RecuperaChiaviDDTNonEvaseCompletamente_" & ObjClieFatt.Codice)
                            Else
                                For Each chiave In listaChiaviDDT
                                    ' The block checks for each DDT add their findings to the
                                    ' ByRef HashControlli. The table is shared by all DDTs and by
                                    ' the later order rows, so a block found for any document
                                    ' stays visible to the caller.
                                    FunzDDT.ControllaBlocchi_ProdottoRigheDDT(DBData, DBDataTran,
                                                                              HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.FatVen, FunzioniDDTVendita.PosizioneRiga.Testata,
                                                                              "", 0, "", "", "", "", "", chiave)

                                    ' Any entry under the FatVen or PrimaNota block types stops
                                    ' the DDT loop of the current payment code, before a number or
                                    ' rows are produced for that DDT. Other payment codes and
                                    ' causali are still searched.
                                    If HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.FatVen).Count > 0 OrElse HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.PrimaNota).Count > 0 Then
                                        NessunaRigaGiaControllata = True
                                        Exit For
                                    End If

                                    If FatturaSingolarmente Then
                                        ' 1) Ricavo il prossimo numero fattura
                                        If NumeroFattura = "" OrElse NumeriFattureCreati <> "" Then
                                            Dim BlocProssimoNumero2 As Boolean = False
                                            While Not BlocProssimoNumero2
                                                NumeroFattura = FunzPegW.calcolaNumDoc(DBData, DBDataTran, TipoDocFatt, FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice, DataFattura, "", 0, "", "", ObjSerie, True, False)

                                                If (NumeroFattura Is Nothing OrElse NumeroFattura.Trim = "") Then
                                                    Throw New Exception("er_RecuperaProssimoContatoreNumeroFatturaVendita_" & Combinazione)
                                                End If

                                                ' 1.2) controllo univocità
                                                BlocProssimoNumero2 = ControllaNumeroFatturaVenditaUnivoco(DBData, DBDataTran, NumeroFattura, 0)

                                                ' 1.3) se il numero di fattura ricavato esiste già, aggiorno ContatoreNumeroFatturaVendita
                                                '      e ripeto dal passo 1)
                                                If BlocProssimoNumero2 = False Then
                                                    If SettaContatoreNumeroFatturaVendita(DBData, DBDataTran, NumeroFattura, DataFattura.ToString.Substring(0, 4), ObjSerie) = False Then
                                                        Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
                                                    End If
                                                End If
                                            End While
                                        End If
                                        NumeriFattureCreati &= NumeroFattura & ","

                                        '2) creo la testata della fattura                                                
                                        Dim ObjTestataDDTVendita As FunzioniDDTVendita.TestataDDTVendita = FunzDDT.RecuperaTestataDDTVendita(DBData, DBDataTran, chiave)
                                        If (ObjTestataDDTVendita.Chiave <= 0) Then
                                            Throw New Exception("er_RecuperaTestataDDTVendita_" & chiave)
                                        End If

                                        ' The shipping address and contact are reset before each
                                        ' DDT is read, so values from the previous DDT or from the
                                        ' parameters do not carry into this header.
                                        IndirizzoClieSped = 0
                                        ContattoRifSpedizione = 0
                                        If ObjTestataDDTVendita.IndirizzoAlternativo <> "" Then
                                            IndirizzoClieSped = CType(ObjTestataDDTVendita.IndirizzoAlternativo, Integer)
                                        End If
                                        If (ObjTestataDDTVendita.ContattoRiFSpedizione > 0) Then
                                            ContattoRifSpedizione = ObjTestataDDTVendita.ContattoRiFSpedizione
                                        End If

                                        'N.B.: Qui non ho la banca d'appoggio dell'intestatario della fattura ma quella del Cliente Fatturazione
                                        'che provvisoriamente assegno a BancaAppoggio
                                        'Così come la banca d'appoggio dell'intestatario della fattura la recuperiamo a seguire
                                        BancaAppoggio = ObjTestataDDTVendita.BancaAppoggio

                                        'Se la Fatturazione NON è IMMEDIATA riprendo prima la banca d'appoggio dell'intestatario della fattura
                                        'così come è stata inserita da Anagrafica. se non c'è la prendiamo dai parametri pegasoweb
                                        If FatturazioneDaElenco <> "singola" Then
                                            ' BancaAppoggio was just overwritten by the DDT's own
                                            ' bank, so the payment-method and client fallbacks
                                            ' applied earlier do not reach these headers. Only the
                                            ' company default can refill a blank, and only outside
                                            ' singola mode.
                                            If (BancaAppoggio Is Nothing OrElse BancaAppoggio.Trim = "") Then
                                                BancaAppoggio = If(FunzPegW.RecuperaBancaAziendaPredefinita(DBSys).CodiceBanca, "").Trim
                                            End If
                                        End If

                                        'Determino il cambio per l'intestatario della causale
                                        If Cambio = 0 Then
                                            If Login.ValutaAzienda <> ObjTestataDDTVendita.Valuta Then
                                                Utility.CambioValuta(dbDataRead, Login.ValutaAzienda, ObjTestataDDTVendita.Valuta, DataFattura, 1, Cambio)
                                                If Cambio = 0 Then
                                                    Throw New Exception("er_CambioCreaNotaAccreditoDaPremio_Intestatario_" & ObjIntestatario.Codice)
                                                End If
                                            Else
                                                Cambio = 1
                                            End If
                                        End If

                                        ' Unlike the grouped header, this one takes its currency,
                                        ' goods appearance, delivery, shipping, carriers, origin,
                                        ' original holder and payment discount straight from the
                                        ' DDT header. The payment code, billing address, contacts
                                        ' and discount type still come from the parameters.
                                        IndiceTestataFattura = CreaTestataFatturaVendita(DBData, DBDataTran, dbDataRead,
                                            NumeroFattura, DataFattura, ObjIntestatario.Codice,
                                            ObjClieFatt.Codice, IndirizzoClieFatt,
                                            ObjTestataDDTVendita.IntestatarioOriginale, IndirizzoClieSped, Causale,
                                            If(ObjModPag.Codice, "").Trim, ObjTestataDDTVendita.Valuta, ObjTestataDDTVendita.AspettoEsterioreDeiBeni1, ObjTestataDDTVendita.AspettoEsterioreDeiBeni2,
                                            ObjTestataDDTVendita.ModalitaConsegna, ObjTestataDDTVendita.ModalitaSpedizione, ObjTestataDDTVendita.Vettore, ObjTestataDDTVendita.Vettore2, 0, ContattoRifFatturazione,
                                            ContattoRifSpedizione, BancaAppoggio, ObjTestataDDTVendita.OrigineMerce, ObjTestataDDTVendita.ScontoPagamento, tipoScontoPag, ContattoRifIntestatario, IndirizzoIntestatario,
                                            BancaCliente, False, False, DataDecorrenzaPag,
                                            PreFattura, Raggruppa, Origine, "", "", 0, "", Cambio, False, RifFattEle, FattDaEmettere, DataFattDaEmettere)
                                        If IndiceTestataFattura <= 0 Then
                                            Throw New Exception("er_CreaTestataFatturaVendita")
                                        End If

                                        '3) salvo contatore fattura Vendita
                                        If SettaContatoreNumeroFatturaVendita(DBData, DBDataTran, NumeroFattura, DataFattura.ToString.Substring(0, 4), ObjSerie) = False Then
                                            Throw New Exception("er_SettaContatoreNumeroFatturaVendita")
                                        End If

                                        listaFatture.Add(IndiceTestataFattura)
                                    End If

                                    '*****************************************************
                                    '* SETTING NOTA CHE VERRA INSERITA IN FATTURA
                                    '*****************************************************
                                    Dim NotaInFatturaR As String = ""
                                    ' The note already gathered for this invoice, plus a comma, is
                                    ' handed to AggiungiRigheFatturaVenditaDaChiaveDDT. Whatever
                                    ' NotaInFatturaR holds after that call, with its trailing
                                    ' commas removed, is stored back under the same header key.
                                    If hstNoteInTestataFatturaVendita.ContainsKey(IndiceTestataFattura) Then
                                        NotaInFatturaR = CType(hstNoteInTestataFatturaVendita.Item(IndiceTestataFattura), String) & ","
                                    End If

                                    '********************************************************************
                                    '* INSERIMENTO RIGHE IN FATTURA
                                    '********************************************************************
                                    If AggiungiRigheFatturaVenditaDaChiaveDDT(dbDataRead, DBData, DBDataTran, IndiceTestataFattura,
                                                                              chiave, ObjIntestatario.Codice,
                                                                              ObjClieFatt.Codice, ModalitaDistintaMellalia, ModalitaDistintaMellalia,
                                                                              False, NotaInFatturaR) = False Then
                                        Throw New Exception("er_AggiungiRigheFatturaVenditaDaChiaveDDT_" & chiave)
                                    Else
                                        NessunaRiga = False
                                    End If

                                    ' TrimEnd removes all trailing commas; for example, "N1,N2,,"
                                    ' becomes "N1,N2". A blank result leaves the Hashtable
                                    ' unchanged.
                                    If NotaInFatturaR.EndsWith(",") Then
                                        NotaInFatturaR = NotaInFatturaR.TrimEnd(CType(",", Char))
                                    End If
                                    If (NotaInFatturaR Is Nothing OrElse NotaInFatturaR.Trim = "") = False Then
                                        If hstNoteInTestataFatturaVendita.ContainsKey(IndiceTestataFattura) Then
                                            hstNoteInTestataFatturaVendita.Item(IndiceTestataFattura) = NotaInFatturaR
                                        Else
                                            hstNoteInTestataFatturaVendita.Add(IndiceTestataFattura, NotaInFatturaR)
                                        End If
                                    End If

                                    '********************************************************************
                                    '* INSERIMENTO TESTO NOTE AGGIUNTIVE IN MODALITA BATCH
                                    '********************************************************************
                                    Dim RigheDDTInsNoteInFatt As String = ""
                                    ' Each DDT key is recorded once per invoice. With "5,12,"
                                    ' already stored, key 12 finds ",12," inside ",5,12," and is
                                    ' skipped, while key 7 turns the list into "5,12,7,".
                                    If hstInserimentoRigheFatt.ContainsKey(IndiceTestataFattura) Then
                                        RigheDDTInsNoteInFatt = CType(hstInserimentoRigheFatt.Item(IndiceTestataFattura), String)
                                    End If
                                    If ("," & RigheDDTInsNoteInFatt).ToString.Contains("," & chiave & ",") = False Then
                                        RigheDDTInsNoteInFatt &= chiave & ","
                                    End If

                                    If hstInserimentoRigheFatt.ContainsKey(IndiceTestataFattura) Then
                                        hstInserimentoRigheFatt.Item(IndiceTestataFattura) = RigheDDTInsNoteInFatt
                                    Else
                                        hstInserimentoRigheFatt.Add(IndiceTestataFattura, RigheDDTInsNoteInFatt)
                                    End If
                                Next
                            End If
                        Next
                    Next

                    ' The final pass visits every created header in creation order. It first adds
                    ' order rows selected by the invoice note, then either completes the invoice
                    ' or rolls back.
                    If listaFatture.Count > 0 Then
                        For Each chiave2 As Integer In listaFatture
                            ' Each header is re-read so that order-row insertion receives the
                            ' stored header object; a non-positive key aborts.
                            Dim ObjTest As FunzioniFattureVendita.TestataFatturaVendita = Me.RecuperaTestataFatturaVendita(DBData, DBDataTran, chiave2)
                            If ObjTest.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaVendita_" & chiave2)
                            End If

                            ' Hashtable.Item returns Nothing for a key never added, so an invoice
                            ' whose DDTs left no note skips the order search entirely.
                            Dim NotaInFattura As String = hstNoteInTestataFatturaVendita.Item(ObjTest.Chiave)
                            If (NotaInFattura Is Nothing OrElse NotaInFattura.Trim.Length <= 0) = False Then
                                For Each CausaleFatt As KeyValuePair(Of String, FunzioniAnagrafiche.CausaleVendita) In HashCausaliDaFatt
                                    Dim ObjCausaleFatt As FunzioniAnagrafiche.CausaleVendita = CausaleFatt.Value

                                    Dim ArrayModPag() As String = ModPag.Split(CType(":", Char))
                                    For Each MP As String In ArrayModPag

                                        '******************************************************************************************
                                        '* RECUPERO CHIAVI ORDINI
                                        '******************************************************************************************
                                        Dim ListaRigheOrdini As ArrayList = FunzOrdini.RecuperaRigheOrdiniVenditaNonEvaseCompletamente(DBData, DBDataTran, ObjClieFatt.Codice,
                                        ObjCausaleFatt.Codice, MP, True, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 2 & "," & 3, 0, FiltroDataDocDa, FiltroDataDocA,
                                        FiltroIntestatario, ModSped, ModCons, NotaInFattura, ApplicaFiltroSconto, FiltroScPag, CombiBancaApp, CombiBancaClie)

                                        ' Order rows are fetched per causale and per payment code,
                                        ' with the note text as an extra filter. The fixed "2,3"
                                        ' string and the same client, date, shipping, delivery,
                                        ' discount and bank filters as the DDT search also apply,
                                        ' and a Nothing list aborts.
                                        If ListaRigheOrdini Is Nothing Then
                                            Throw New Exception("ER_RecuperaRigheOrdiniVenditaNonEvaseCompletamente_" & ObjClieFatt.Codice)
                                        Else
                                            For Each riga As FunzioniOrdiniVendita.RigaOrdine In ListaRigheOrdini
                                                ' Only product rows go through the block check.
                                                ' Other row types are not checked themselves, but
                                                ' they still stop if HashControlli already holds a
                                                ' block.
                                                If riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                                                    FunzOrdini.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, HashControlli,
                                                        FunzioniPegasoWeb.BloccoMov_Funzione.FatVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, riga.Prodotto, 0, "", 0, "")
                                                End If

                                                ' HashControlli is cumulative, so a block recorded
                                                ' earlier by any DDT or row stops this loop at its
                                                ' first row.
                                                If HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.FatVen).Count > 0 OrElse HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.PrimaNota).Count > 0 Then
                                                    NessunaRigaGiaControllata = True
                                                    Exit For
                                                End If

                                                ' Each order row becomes one row of the invoice
                                                ' ObjTest; a non-positive key means failure.
                                                Dim ChiaveRiga As Integer = InserisciRigaFatturaVenditaDaRigaOrdine(dbDataRead, DBData, DBDataTran, ObjTest, riga, ObjIntestatario.Codice, ObjClieFatt.Codice, False)
                                                If ChiaveRiga <= 0 Then
                                                    Throw New Exception("er_InserisciRigaFatturaVenditaInTransitoDaRigaOrdine_" & ObjTest.Chiave & "_" & riga.Chiave)
                                                Else
                                                    NessunaRiga = False
                                                End If
                                            Next
                                            ' A block ends the loop over payment codes for this
                                            ' causale, while the loop over causali continues.
                                            If NessunaRigaGiaControllata Then
                                                Exit For
                                            End If
                                        End If

                                    Next
                                Next
                            End If

                            ' An invoice is completed only when some row was inserted during the
                            ' call and no FatVen or PrimaNota block is recorded. Otherwise the
                            ' Else branch ends the transaction.
                            If NessunaRiga = False AndAlso
                            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.FatVen).Count = 0 AndAlso HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.PrimaNota).Count = 0 Then

                                Dim NoteRigheDDTInFattura As String = ""
                                If hstInserimentoRigheFatt.ContainsKey(ObjTest.Chiave) Then
                                    NoteRigheDDTInFattura = CType(hstInserimentoRigheFatt.Item(ObjTest.Chiave), String)
                                    ' The stored DDT key list loses its trailing comma before
                                    ' being passed as note text; for example, "5,12," becomes
                                    ' "5,12".
                                    If NoteRigheDDTInFattura.Length > 0 AndAlso NoteRigheDDTInFattura.EndsWith(",") Then
                                        NoteRigheDDTInFattura = NoteRigheDDTInFattura.TrimEnd(CType(",", Char))
                                    End If
                                End If

                                ' Completion runs in a fixed order: header notes from the holder
                                ' and the inserted DDT keys, then expense reproportioning, then
                                ' the totals update, then the VAT exemption recalculation. The
                                ' totals are therefore updated after the expenses have been
                                ' redistributed.
                                If InserisciNoteTestataVenditaDaElemento(DBData, DBDataTran, ObjTest.Chiave, ObjIntestatario.Codice, NoteRigheDDTInFattura, "") = False Then
                                    Throw New Exception("er_InserisciNoteTestataVenditaDaElemento_" & ObjIntestatario.Codice)
                                End If

                                '*******************************************************************************************
                                '* RIPROPORZIONA SPESE IN FATTURA
                                '*******************************************************************************************
                                If RiproprozionaSpeseInFattura(DBData, DBDataTran, ObjTest.Chiave, False) = False Then
                                    Throw New Exception("er_RiproprozionaSpeseInFattura_KFATT_" & ObjTest.Chiave)
                                End If

                                'Aggiornamento dei totali di fattura in Testata Fattura
                                If AggiornaTestataFatturaVendita(DBData, DBDataTran, dbDataRead, ObjTest.Chiave, False, "fatturazionesingola", True, True, True, True) = False Then
                                    Throw New Exception("er_AggiornaTestataFatturaVendita_" & ObjTest.Chiave)
                                End If

                                'Ricalcolo l'esenzione iva che è stata assegnata in fase di inserimento della prima riga per associare le esenzioni iva provenienti dalle righe successive
                                'Perchè si passa riga per riga senza raggrupparle e salvare una riga con totali
                                If RicalcolaEsenzioneIVAFatturaVendita(DBData, DBDataTran, ObjTest.Chiave, "inserimento") = False Then
                                    Throw New Exception("er_RicalcolaEsenzioneIVAFatturaVendita_" & ObjTest.Chiave)
                                End If
                            Else
                                'Annullare la fattura se la stessa non ha righe
                                DBDataTran.Rollback()
                                ' The rollback undoes all work done on the caller's transaction.
                                ' DBDataTran is ByRef, so the caller receives Nothing in its
                                ' place, and IndiceTestataFattura is reset to 0.
                                DBDataTran = Nothing

                                IndiceTestataFattura = 0
                            End If
                        Next
                    End If
                End If
            End If
            ' The list holds the header keys created during the call and is empty when nothing was
            ' invoiced.
            Return listaFatture
        Catch ex As Exception
            ' Any exception is logged with the current user and returned as Nothing; this Catch
            ' does not touch the transaction.
            Utility.LogRecord(ex, Login.Utente) : Return Nothing
        End Try
    End Function

#End Region
End Class
