' Adds one line to an existing conto lavoro order, then performs every write that depends on that
' line. Writes go through the caller's write connection and transaction, while product, supply and
' master-data lookups use the separate read connection. The function first works out the
' discounted price and inserts the line. Only once it holds a positive line key does it attach
' notes, bill-of-materials rows, material commitments, stock movements, packaging, programme
' links, references and automatic lots to that key. A failing step throws a coded message that the
' catch block logs, and the caller receives -1 instead of the key, so committing or discarding the
' transaction stays with the caller.
Option Strict Off
Option Explicit On
Imports Ionic.Zip
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Web
Imports System.Data.Odbc
Imports System.Data.SqlClient


Partial Public Class FunzioniOrdiniContoLavoro

#Region "Metodi - Righe Ordine"

#Region "Metodi RigoOC"

    ''' <summary>
    ''' Returns the new line key, or -1 on any failure. The header object supplies the order key,
    ''' number, date, supplier, cause, currency, phase, type and warehouse, so it must describe an
    ''' order already stored. Dates travel as integers and are passed through unchanged.
    ''' DescProdotto is ByRef and handed to the data insert, so whatever that call puts in it
    ''' reaches the caller. The Boolean flags only switch optional follow-on steps on or off.
    ''' </summary>
    Public Function InserisciRigaOrdineContoLavoro(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                       OrdineCL As TestataOrdineContoLavoro, MagazzinoImpegnoForzato As String, _
                                       DataConsegnaRichiesta As Integer, DataConsegnaConfermata As Integer, DataCreazioneRiga As Integer, _
                                       CodiceProdotto As String, UnitaMisura As String, Quantita As Decimal, _
                                       Prezzo As Decimal, Sconto1 As Decimal, Sconto2 As Decimal, Sconto3 As Decimal, Sconto4 As Decimal, Sconto5 As Decimal, _
                                       Sconto6 As Decimal, Sconto7 As Decimal, Sconto8 As Decimal, Sconto9 As Decimal, _
                                       ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, _
                                       Riferimenti As String, DataRiferimenti As Integer, _
                                       CodiceCommessa As String, CreaComponenteInCommessa As Boolean, VoceDiCosto As String, _
                                       LineaProduzione As String, _
                                       ChiaveOrdineProduzione As Integer, ChiaveFaseProduzione As Integer, _
                                       Nota As String, TipoNota As TipoNotaRigaOrdineContoLavoro, RiportaNotaSuOrdine As Boolean, _
                                       AggiornaTestataOrdine As Boolean, _
                                       InserisciDistintaRigaOrdineCL As Boolean, AbilitaInsAutoNoteDettagliProdotto As Boolean, _
                                       InserisciNoteAutomaticheProdotto As Boolean, GeneraImpegniXProduz As Boolean, _
                                       InserisciNoteAutomaticheFasiLavorazione As Boolean, _
                                       FaseLavorazione As String, ByRef DescProdotto As String, TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                       Magazzino As String, _
                                       ChiaveOrdineProgrammaOri As Integer, ChiaveRigaProgrammaOri As Integer, CodiceIVA As String, _
                                       CentroDiCosto As String, CalcolaAutoImballo As Boolean) As Integer

        ' Key of the inserted line. Every later note, BOM row, commitment, lot and programme link
        ' is written against it.
        Dim ChiaveRiga As Integer
        ' Net unit price after the nine discounts, as CalcolaPrezzoScontatoRigaOrdine works it
        ' out. It is computed once and passed in both of the last two price arguments of the
        ' insert.
        Dim PrzScontato As Decimal

        Try

            ' Computed before the insert because the insert stores the net price alongside the
            ' gross price and the individual discounts.
            PrzScontato = CalcolaPrezzoScontatoRigaOrdine(Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9)

            'Se il Magazzino dell'ordine è stato valorizzato, forzo il magazzino delle singole righe usando quello della testata.
            If OrdineCL.Magazzino <> "" Then Magazzino = OrdineCL.Magazzino

            'Inserisco la riga dell'ordine cl
            ChiaveRiga = InserisciRigaOrdineContoLavoro_Dati( _
                                                DBdata, DBdataTran, CStr(OrdineCL.Chiave), OrdineCL.NumeroOrdine, OrdineCL.DataOrdine, OrdineCL.Fornitore, OrdineCL.Causale, _
                                                DataConsegnaRichiesta, DataConsegnaConfermata, DataCreazioneRiga, _
                                                TipoRiga, CodiceProdotto, Magazzino, UnitaMisura, Quantita, OrdineCL.Valuta, Prezzo, _
                                                Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz, Riferimenti, DataRiferimenti, _
                                                0, FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro.NonIniziata, 0, 0, _
                                                FunzioniOrdiniContoLavoro.AvanzamentoOrdineContoLavoro.NonIniziata, 0, 0, _
                                                CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto, FaseLavorazione, LineaProduzione, _
                                                ChiaveOrdineProduzione, ChiaveFaseProduzione, DescProdotto, CodiceIVA, CentroDiCosto, _
                                                OrdineCL.FaseLavorazione, OrdineCL.TipoOrdine, CDec(PrzScontato), CDec(PrzScontato))

            ' A key of zero or below means the insert failed. Throwing here skips every dependent
            ' step, so nothing is attached to a line that does not exist, and the catch turns it
            ' into -1.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOrdineContoLavoro_Dati")

            'Calcolo la valuta azienda sui campi valuta della riga
            If OrdineCL.Valuta <> Login.ValutaAzienda Then
                ' Runs only when the order currency differs from the company currency. It
                ' recomputes the company-currency fields of the line just written, located by its
                ' key.
                RicalcolaValutaAziendaRigaOrdine(DBdata, DBdataTran, ChiaveRiga)
            End If

            'Inserisco la nota della riga dell'ordine cl
            If Nota.Trim <> "" Then
                ' The user note is written only when it has non-space text. Its type and the
                ' carry-to-order flag pass straight through, and a False result aborts the whole
                ' insert through the catch.
                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, OrdineCL.Chiave, Nota, TipoNota, RiportaNotaSuOrdine, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")
            End If


            ' Every helper is built on the same Login, so notifications, requests, stock, master
            ' data and lots use the same user, language and company parameters as this class.
            Dim FunzioniPegasoWeb As New PWKernel.FunzioniPegasoWeb(Me.Login)

            Dim FunzionioniOrdiniProduzione As New PWKernel.FunzioniOrdiniProduzione(Me.Login)
            Dim FunzioniRichieste As New PWKernel.FunzioniRichieste(Me.Login)
            Dim FunzioniMagazzino As New PWKernel.FunzioniMagazzino(Me.Login)
            Dim FunzioniAnagrafiche As New PWKernel.FunzioniAnagrafiche(Me.Login)
            Dim FunzioniControlloQualita As New PWKernel.FunzioniControlloQualita(Me.Login)

            'Se la riga è un articolo
            If TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo Then

                ' Everything from here to the matching End If runs only for article lines. Other
                ' line types skip the product lookup, weight checks, BOM, commitments, stock,
                ' packaging, programme links and lots, and go straight to the phase notes and
                ' header refresh.
                Dim FunzioniProdotti As New PWKernel.FunzioniProdotti(Me.Login)

                ' Loaded through the read connection with both optional flags False. Its weight,
                ' descriptive fields and code drive the checks and rows that follow.
                Dim CodProd As FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBdataRead, CodiceProdotto, False, False)

                ' A blank code means the product could not be loaded. The line is already written
                ' in the transaction at this point, so the -1 result leaves it to the caller
                ' whether that write is kept.
                If If(CodProd.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")

                ' Loaded lazily, only when a weight notification is actually needed. The second
                ' notification block reuses it when the first one has already loaded it.
                Dim DictApplicationGestione As Dictionary(Of String, String) = Nothing

                'Verifico che il peso del prodotto sia compilato.
                If Login.ParametriAziendali.ContainsKey("CHECKPESOARTICOLO") AndAlso (Login.ParametriAziendali("CHECKPESOARTICOLO") & "").trim <> "" Then
                    ' A weight of exactly zero counts as missing. The parameter value is a
                    ' comma-separated list of users to notify.
                    If CodProd.Peso = 0.0 Then
                        DictApplicationGestione = Utility.GetDictionary(Login.Lingua, Login.RootPath + "\PWNET\Applications\GestioneOrdiniContoLavoro\Dictionary", "application")
                        ' For example, a parameter of "U1,,U2" splits into three entries. The
                        ' empty middle entry is skipped by the check below, and each remaining
                        ' entry is passed on untrimmed.
                        For Each Utenze As String In (Login.ParametriAziendali("CHECKPESOARTICOLO") & "").trim.split(",")
                            If If(Utenze, "").Trim <> "" Then

                                Dim TitoloNotifica As String
                                If DictApplicationGestione.ContainsKey("notificapesotitolo") Then
                                    ' The title is the dictionary text followed directly by the
                                    ' product code, with no separator added; the fallback literal
                                    ' carries its own trailing space.
                                    TitoloNotifica = DictApplicationGestione.Item("notificapesotitolo") + CodProd.Codice
                                Else
                                    TitoloNotifica = "PesoArticolo0 " + CodProd.Codice
                                End If

                                Dim DescNotifica As String
                                If DictApplicationGestione.ContainsKey("notificapesodescrizione") Then
                                    DescNotifica = DictApplicationGestione.Item("notificapesodescrizione")
                                Else
                                    DescNotifica = "PesoArticolo0"
                                End If

                                ' Creates one notification per listed user, referencing the
                                ' product code and flagged for mailing. The product is still
                                ' accepted on the order; this only warns.
                                FunzioniPegasoWeb.InserisciNotifica(TitoloNotifica, _
                                                        DescNotifica, _
                                                        Utenze, Date.Now, CodProd.Codice, Login.TitoloApplicazioneDelTab, "", PWKernel.FunzioniPegasoWeb.SendMail.DaInviare, PWKernel.FunzioniPegasoWeb.TipoNotifica.Generica, False, False)
                            End If
                        Next
                    End If
                End If

                'Verifico parametro Notifiche peso a utenti quando inserisco una riga su un ordine.
                If Login.ParametriAziendali.ContainsKey("NOTIFICAPESOORDINI") AndAlso (Login.ParametriAziendali("NOTIFICAPESOORDINI") & "").trim <> "" Then
                    ' A second, independent parameter for the same zero-weight check. A user
                    ' listed in both parameters receives two notifications for the same line.
                    If CodProd.Peso = 0.0 Then
                        ' Loads its own dictionary only when the first block did not run or found
                        ' a non-zero weight; otherwise it reuses the one already loaded.
                        If (DictApplicationGestione Is Nothing) Then DictApplicationGestione = Utility.GetDictionary(Login.Lingua, Login.RootPath + "\PWNET\Applications\GestioneOrdiniAcquisto\Dictionary", "application")
                        For Each Utenze As String In (Login.ParametriAziendali("NOTIFICAPESOORDINI") & "").trim.split(",")
                            If If(Utenze, "").Trim <> "" Then

                                Dim TitoloNotifica As String
                                If DictApplicationGestione.ContainsKey("notificapesotitolo") Then
                                    TitoloNotifica = DictApplicationGestione.Item("notificapesotitolo") + CodProd.Codice
                                Else
                                    TitoloNotifica = "PesoArticolo0 " + CodProd.Codice
                                End If

                                Dim DescNotifica As String
                                If DictApplicationGestione.ContainsKey("notificapesodescrizione") Then
                                    DescNotifica = DictApplicationGestione.Item("notificapesodescrizione")
                                Else
                                    DescNotifica = "PesoArticolo0"
                                End If

                                FunzioniPegasoWeb.InserisciNotifica(TitoloNotifica, _
                                                        DescNotifica, _
                                                        Utenze, Date.Now, CodProd.Codice, Login.TitoloApplicazioneDelTab, "", PWKernel.FunzioniPegasoWeb.SendMail.DaInviare, PWKernel.FunzioniPegasoWeb.TipoNotifica.Generica, False, False)
                            End If
                        Next
                    End If
                End If

                'Se ho gestito un ordine da produzione verifico se devo dichiarare l'avanzamento della fase di produzione.
                If ChiaveOrdineProduzione > 0 AndAlso ChiaveFaseProduzione > 0 Then
                    ' Runs only when the line comes from a production phase, that is, when both
                    ' keys are positive. Because it sits inside the article branch, other line
                    ' types never advance the phase.
                    If Not FunzionioniOrdiniProduzione.AggiornaAvanzamentoFaseDiProduzione(DBdata, DBdataTran, ChiaveFaseProduzione) Then Throw New Exception("er_AggiornaAvanzamentoFaseDiProduzione")
                End If


                'Se è richiesto di riportare in automatico una nota con informazioni caratteristiche del prodotto
                If AbilitaInsAutoNoteDettagliProdotto = True Then

                    ' Builds a single line of labelled product details. For example, brand X and
                    ' size 10x20 give "Marca: X Dimensioni: 10x20 " with a trailing space, and
                    ' blank fields are left out.
                    Dim NotaAutomaticaProdotto As String = ""

                    If If(CodProd.Marca, "").Trim <> "" Then NotaAutomaticaProdotto += "Marca: " & CodProd.Marca & " "
                    If If(CodProd.CodiceCommerciale, "").Trim <> "" Then NotaAutomaticaProdotto += "Codice Commerciale: " & CodProd.CodiceCommerciale & " "
                    If If(CodProd.Caratteristiche, "").Trim <> "" Then NotaAutomaticaProdotto += "Caratteristiche: " & CodProd.Caratteristiche & " "
                    If If(CodProd.Dimensioni, "").Trim <> "" Then NotaAutomaticaProdotto += "Dimensioni: " & CodProd.Dimensioni & " "

                    ' Nothing is written when all four fields are blank. The note is typed as
                    ' automatic and carried to the order.
                    If NotaAutomaticaProdotto <> "" Then
                        If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, OrdineCL.Chiave, NotaAutomaticaProdotto, TipoNotaRigaOrdineContoLavoro.Automatica3, True, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")
                    End If
                End If

                'Verifica quali note legate al prodotto acquisto devono essere inserite automaticamente
                If InserisciNoteAutomaticheProdotto Then
                    'Note dell'articolo
                    For Each NotePRO As FunzioniCommenti.Nota In FunzioniProdotti.RecuperaNote(DBdata, DBdataTran, CodiceProdotto, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

                        ' A product note is copied only when its document-type field contains
                        ' ORDINECONTOLAVORO anywhere in the text, using a case-sensitive substring
                        ' match. Notes are read through the transaction connection.
                        If (NotePRO.CampiCodice("TIPIDOCUMENTO") & "").trim <> "" AndAlso NotePRO.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("ORDINECONTOLAVORO") <> -1 Then

                            ' A note with no language applies in every language. Otherwise its
                            ' language must equal the user's language, ignoring case.
                            If (NotePRO.CampiCodice("LINGUA") & "").trim = "" OrElse (NotePRO.CampiCodice("LINGUA") & "").trim.ToLower = Login.Lingua.ToLower Then
                                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, OrdineCL.Chiave, NotePRO.Nota, TipoNotaRigaOrdineContoLavoro.RiportataDalProdotto, True, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")
                            End If
                        End If

                    Next
                End If

                ' Lavorazione orders request automatic lots when the BOM is built and skip the
                ' material commitments below. Every other order type keeps this False.
                Dim InserisciAutoLotto As Boolean = False

                If OrdineCL.TipoOrdine = TipoOrdineContoLavoroAAA.Lavorazione Then
                    InserisciAutoLotto = True
                End If

                ' Maintenance orders skip the BOM, the commitments and the conto lavoro stock
                ' update, but still reach packaging, programme links, references and lots.
                If OrdineCL.TipoOrdine <> TipoOrdineContoLavoroAAA.Manutenzione Then

                    'Compilo la distinta dell'ordine conto lavoro
                    If InserisciDistintaRigaOrdineCL Then
                        ' The BOM needs a single date: the confirmed date wins whenever it is
                        ' non-zero, and zero means not yet confirmed, so the requested date is
                        ' used instead.
                        Dim DataConsegna As Integer = DataConsegnaRichiesta
                        If DataConsegnaConfermata <> 0 Then DataConsegna = DataConsegnaConfermata

                        If Not InserisciDistintaRigaOrdineContoLavoro(DBdataRead, DBdata, DBdataTran, _
                                                                      OrdineCL.Chiave, ChiaveRiga, CodProd.Codice, _
                                                                      UnitaMisura, Quantita, _
                                                                      CodiceCommessa, _
                                                                      MagazzinoImpegnoForzato, LineaProduzione, _
                                                                      DataConsegna, InserisciAutoLotto) Then
                            Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro")
                        End If

                    End If

                    'Se devo fare gli impegni delle righe della distinta base genero gli impegni a magazzino
                    If GeneraImpegniXProduz AndAlso Not InserisciAutoLotto Then
                        ' Reads back the BOM rows stored for the new line, with an empty filter,
                        ' through the transaction, so rows written just above are included.
                        Dim ListaDistinte As ArrayList = RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRiga, "")
                        For Each DistintaRigaOCL As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In ListaDistinte

                            'Se il prodotto è di acquisto gestisco le richieste fermo macchine
                            Dim ListaApprov As ArrayList = FunzioniProdotti.RecuperaApprovigionamentiProdotto(DBdataRead, DistintaRigaOCL.Prodotto)
                            ' Components with no supply record are skipped, and only the first
                            ' supply record of each component is considered.
                            If ListaApprov.Count > 0 Then
                                Dim ApprovigionamentoProdotto As FunzioniProdotti.ApprovigionamentoProdotto = ListaApprov(0)

                                Select Case ApprovigionamentoProdotto.TipoApprovigionamento
                                    Case FunzioniProdotti.TipologiaApprovigionamentoProdotto.Acquisto

                                        ' A purchased component raises a purchase request tied to
                                        ' this order line and its supplier, for the quantity the
                                        ' BOM row needs and due on the requested date.
                                        Dim ChiaveRichiesta As Integer = FunzioniRichieste.InserisciRichiestaPerOrdineContoLavoro(DBdata, DBdataTran, _
                                                                                                    DistintaRigaOCL.Prodotto, _
                                                                                                    DistintaRigaOCL.UnitaMisura, _
                                                                                                    DistintaRigaOCL.QuantitaNecessaria, _
                                                                                                    OrdineCL.Chiave, ChiaveRiga, _
                                                                                                    OrdineCL.Fornitore, "", _
                                                                                                    ApprovigionamentoProdotto.LineaProduzione, _
                                                                                                    DataConsegnaRichiesta)

                                        ' A non-positive request key aborts the whole insert
                                        ' through the catch.
                                        If ChiaveRichiesta <= 0 Then Throw New Exception("er_InserisciRichiestaPerOrdineProduzione")

                                    Case FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna

                                        ' An internally produced component gets an automatic
                                        ' production supply only when its supply record is marked
                                        ' automatic; otherwise nothing is created for it. The
                                        ' requested date is used for all three dates.
                                        If ApprovigionamentoProdotto.LineaAutomatica Then
                                            If Not FunzionioniOrdiniProduzione.InserisciApprovigionamentoAutomaticoProduttivo(DBdataRead, DBdata, DBdataTran, _
                                                                                                 DistintaRigaOCL.Prodotto, OrdineCL.Magazzino, _
                                                                                                 DistintaRigaOCL.UnitaMisura, _
                                                                                                 DistintaRigaOCL.QuantitaNecessaria, _
                                                                                                 ApprovigionamentoProdotto.LineaProduzione, "", DataConsegnaRichiesta, _
                                                                                                 DataConsegnaRichiesta, DataConsegnaRichiesta, _
                                                                                                 TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, OrdineCL.Chiave, ChiaveRiga) Then
                                                Throw New Exception("er_InserisciApprovigionamentoAutomaticoDaOrdineProduzione")
                                            End If
                                        End If

                                    Case FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna

                                        If ApprovigionamentoProdotto.LineaAutomatica Then
                                            ' On an automatic supply line, an externally produced
                                            ' component starts a further conto lavoro supply from
                                            ' the supply record's supplier. It receives both the
                                            ' header warehouse and the BOM row warehouse and is
                                            ' linked back to this order line.
                                            If Not InserisciApprovigionamentoAutomaticoContoLavoro(DBdataRead, DBdata, DBdataTran, ApprovigionamentoProdotto.CodiceFornitore, _
                                                                             DistintaRigaOCL.Prodotto, OrdineCL.Magazzino, DistintaRigaOCL.Magazzino, _
                                                                             DistintaRigaOCL.UnitaMisura, DistintaRigaOCL.QuantitaNecessaria, _
                                                                             ApprovigionamentoProdotto.LineaProduzione, _
                                                                             DataConsegnaRichiesta, TelnoVan.TelnoVan.TipoOrdine.ContoLavoro, OrdineCL.Chiave, ChiaveRiga) Then
                                                Throw New Exception("er_InserisciApprovigionamentoAutomaticoContoLavoro")
                                            End If
                                        End If
                                End Select
                            End If
                        Next
                    End If

                    'Aggiorno la giacneza degli articoli a magazzino in conto lavoro inseriti nell'ordine
                    If CodProd.Codice <> "" Then
                        ' Adds the ordered quantity to the in-conto-lavoro stock of the line
                        ' warehouse. After the override above, that is the header warehouse
                        ' whenever the header has one.
                        If Not FunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, Magazzino, CodProd.Codice, Quantita, _
                                                                          PWKernel.FunzioniMagazzino.TipologiaGiacenza.InOrdineContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    End If
                End If

                ' Runs for article lines of every order type, including maintenance, and uses the
                ' key of the new line.
                If CalcolaAutoImballo Then
                    If Not InserisciImballoAutoRigaOrdine(DBdata, DBdataTran, ChiaveRiga, 0) Then Throw New Exception("er_IInserisciImballoAutoRigaOrdine_" & ChiaveRiga)
                End If

                '_[GESTIONE PRODUZIONE TRAMITE ORDINI CONTO LAVORO]_
                If ChiaveOrdineProgrammaOri > 0 AndAlso ChiaveRigaProgrammaOri > 0 Then
                    ' Runs only when both original programme keys are positive. The line is linked
                    ' to the programme row first, and then that programme row's quantity is
                    ' updated.
                    If Not AggiornaRigaOrdineContoLavoroChiaviProgramma(DBdata, DBdataTran, ChiaveRiga, ChiaveOrdineProgrammaOri, ChiaveRigaProgrammaOri) Then Throw New Exception("er_AggiornaRigaOrdineContoLavoroChiaviProgramma")
                    If Not AggiornaQuantitaProgrammaDaOrdine(DBdata, DBdataTran, ChiaveRigaProgrammaOri) Then Throw New Exception("er_AggiornaQuantitaProgrammaDaOrdine")
                End If

                'Calcolo le referenze della riga
                If Not CalcolaReferenzeRiga(DBdata, DBdataTran, CodiceProdotto, OrdineCL.Chiave, ChiaveRiga, OrdineCL.Fornitore, OrdineCL.DataOrdine) Then Throw New Exception("Er_CalcolaReferenzeRiga")

                ' The order's purchase cause must exist. A blank code throws with the cause code
                ' appended, even when no lot would have been created.
                Dim Causale As FunzioniAnagrafiche.CausaleAcquisto = FunzioniAnagrafiche.RecuperaCausaleAcquisto(DBdataRead, OrdineCL.Causale)
                If If(Causale.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & OrdineCL.Causale)

                'Inseristo l'autolotto sull'impegno di magazzino.
                If Causale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.ProgrammaAcquisti Then

                    'Creo automaticamente stock separabile (l’ST) per i prodotti in ciclo lavorativo inseriti sull’ordine al terzista.
                    Dim ParametriControlloQualita As FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdataRead, CodiceProdotto)

                    ' An automatic lot is created only when the product is traced or inspected on
                    ' arrival and is also flagged to create lots with subcontractor orders.
                    ' Programme-type causes skip this block entirely.
                    If (ParametriControlloQualita.Tracciabilita = True OrElse ParametriControlloQualita.controllaIngresso = True) AndAlso ParametriControlloQualita.creaLottoConOrdTer = True Then

                        ' The lot header is tied to this line and order, with the ordered
                        ' quantity, the line warehouse and the order date. A non-positive key
                        ' aborts.
                        Dim LottoInsAutoSt As Integer = FunzioniControlloQualita.InserisciTestataLotto(DBdata, DBdataTran, FunzioniControlloQualita.TipoLotto.ContoLavoro, "",
                                                                                                    OrdineCL.Fornitore, CodiceProdotto, Magazzino, OrdineCL.DataOrdine, 0, Quantita,
                                                                                                    FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineTerzista, ChiaveRiga, OrdineCL.Chiave, "")
                        If LottoInsAutoSt <= 0 Then Throw New Exception("er_InserisciTestataLotto_AUTOCONTOLAVORO_" & CodiceProdotto)

                        Dim Lotto As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(DBdata, DBdataTran, LottoInsAutoSt)
                        ' The lot is read back through the transaction so that its type and its
                        ' internal and external lot codes can be passed to the stock entry below.
                        If Not Lotto.Chiave > 0 Then Throw New Exception("er_RecuperaTestatLotto_AUTOCONTOLAVORO_" & CodiceProdotto)

                        'Verifico se deve essere impegnato subito il prodotto in lavorazione ed inserito nei dati statistici.
                        If FunzioniControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran,
                                                                           LottoInsAutoSt, Lotto.TipoLotto,
                                                                           Lotto.LottoInterno, Lotto.LottoEsterno, Lotto.CodiceProdotto, Magazzino) <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto_AUTOCONTOLAVORO_" & CodiceProdotto)

                    End If

                End If

            End If

            ' Applies to every line type, not just articles. When the flag is set, the phase code
            ' must exist in master data or the whole insert fails.
            If InserisciNoteAutomaticheFasiLavorazione AndAlso If(FaseLavorazione, "").Trim <> "" Then
                Dim FaseDiProduzione As FunzioniAnagrafiche.AnagraficaFasediProduzione = FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(DBdataRead, FaseLavorazione)
                If If(FaseDiProduzione.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & FaseLavorazione)
                ' The note text starts with a space and puts the phase description on the
                ' following line.
                Dim NoteFase As String = " Fasi lavorazione:" & System.Environment.NewLine & FaseDiProduzione.Descrizione
                If Not InserisciNotaRigaOrdine(DBdata, DBdataTran, ChiaveRiga, OrdineCL.Chiave, NoteFase, TipoNotaRigaOrdineContoLavoro.Utente, True, False) Then Throw New Exception("er_InserisciNotaRigaOrdine")
            End If

            'Aggiorno testata ordine
            If AggiornaTestataOrdine Then
                ' Comes last, so the refresh runs after everything above has been written. The
                ' three True flags pass straight through.
                If Not AggiornaTestataOrdineContoLavoro(DBdata, DBdataTran, OrdineCL.Chiave, True, True, True) Then Throw New Exception("er_AggiornaTestataOrdineContoLavoro")
            End If

            ' Reached only when every enabled step has succeeded.
            InserisciRigaOrdineContoLavoro = ChiaveRiga

        Catch ex As Exception
            ' Every error, including the coded ones thrown above, is logged with the user name and
            ' not rethrown.
            Utility.LogRecord(ex, Login.Utente)
            ' -1 is the only failure signal. Which step failed can be learned only from the logged
            ' message.
            InserisciRigaOrdineContoLavoro = -1
        End Try
    End Function

#End Region

#End Region

End Class
