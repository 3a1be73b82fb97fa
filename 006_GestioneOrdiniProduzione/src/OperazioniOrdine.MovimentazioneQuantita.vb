' Validates, records and reverses a quantity movement on a production order phase, and builds the
' window used to edit it. ControllaDatiMovimentaQuantita resolves the phase from the request and
' loads its master record, order row and production line. When the phase moves stock, it checks
' that enough component material has been picked or is in stock, and that earlier phases deposited
' enough. It returns an empty string or a code. InserisciMovimentazioneQuantita writes a program,
' an hours detection and a deposit inside one transaction, and EliminaMovimentazioneQuantita
' deletes them in reverse order. Both write methods open a second connection that runs alongside
' the transactional one, and both move to the order sheet only after commit.
Imports System.Data.Odbc
Imports System.Globalization
Imports ControlliGrafici.PWDataGrid
Imports ControlliGrafici.ToolbarButton
Imports ControlliGrafici
Imports PWKernel.PWKernel.PWKernel_function
Imports PWReport
Imports TelnoVan
Imports PWKernel
Imports PopUpRicerca
Imports PWKernel.FunzioniDistinta
Imports System.Web.UI.DataVisualization.Charting
Imports PWKernel.FunzioniSchedaTecnica
Imports PWKernel.FunzioniOrdiniProduzione

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Movimentazione quantita semilavorati"

    ''' <summary>
    ''' Returns "" when the movement may proceed, or an "at_" code when a quantity or stock rule
    ''' fails. Every "er_" exception thrown inside is caught and logged, and the caller receives
    ''' only "er_ControllaPrelieviPerVersamento". The lookups must run in the order shown, because
    ''' each one uses a field of the record loaded before it.
    ''' </summary>
    Private Function ControllaDatiMovimentaQuantita() As String

        Dim Connessione As New OdbcConnection

        Try

            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            Dim ChiaveFase As Integer = 0
            ' Key precedence is chiaverilevazione, then chiaveprogramma, then chiavefase. If none
            ' is present, ChiaveFase stays 0 and is passed as it is to RecuperaFasediProduzione,
            ' where a result whose Chiave is not positive throws.
            If (Request("chiaverilevazione") & "").Trim <> "" Then
                Dim RilevazioneOre As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre = Me.FunzioniOrdiniProduzione.RecuperaRilevazioneOre(Connessione, Request("chiaverilevazione"))
                If Not RilevazioneOre.Chiave > 0 Then
                    Throw New Exception("er_ RecuperaRilevazioneOre")
                End If
                ChiaveFase = RilevazioneOre.ChiaveFase
            ElseIf (Request("chiaveprogramma") & "").Trim <> "" Then
                Dim ProgrammazioneProduzione As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(Connessione, Request("chiaveprogramma"))
                If Not ProgrammazioneProduzione.Chiave > 0 Then
                    Throw New Exception("er_RecuperaProgrammaProduzione")
                End If
                ChiaveFase = ProgrammazioneProduzione.ChiaveFase
            ElseIf (Request("chiavefase") & "").Trim <> "" Then
                ' The request string is converted implicitly to Integer, so non-numeric text
                ' raises an exception, which ends up as the generic error code.
                ChiaveFase = Request("chiavefase")
            End If

            ' Each lookup signals "not found" with a non-positive Chiave or a blank Codice. The
            ' thrown message carries the key that failed, so the log shows which record was
            ' missing.
            Dim FaseProd As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = Me.FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connessione, ChiaveFase)
            If Not FaseProd.Chiave > 0 Then
                Throw New Exception("er_RecuperaFasediProduzione_" & ChiaveFase)
            End If

            Dim FaseProduzione As PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione = Me.FunzioniAnagrafiche.RecuperaAnagraficaFasediProduzione(Connessione, FaseProd.CodiceFase)
            If (FaseProduzione.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaAnagraficaFasediProduzione_" & FaseProd.CodiceFase)
            End If

            Dim RigaOrdineProd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, FaseProd.ChiaveOrdine)
            If Not RigaOrdineProd.Chiave > 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & FaseProd.ChiaveOrdine)
            End If

            Dim LineaProd As PWKernel.FunzioniAnagrafiche.LineaProduzione = Me.FunzioniAnagrafiche.RecuperaLineaProduzione(Connessione, RigaOrdineProd.LineaProduzione)
            If (LineaProd.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaLineaProduzione_" & RigaOrdineProd.LineaProduzione)
            End If

            ' Phases whose master record has NoMovMaga set skip every stock and quantity check and
            ' go straight to returning "".
            If Not FaseProduzione.NoMovMaga Then

                Dim Quantita As Decimal = 0
                ' Quantity is required only for phases that move stock. Commas are replaced by
                ' dots before parsing with FormatoDecimali, so both separators are accepted.
                If (Request("quantita") & "").Trim = "" Then
                    Return "at_quantita"
                Else
                    Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), Me.FormatoDecimali)
                End If

                'cerco la causale di scarico per la produzione
                Dim Causale As PWKernel.FunzioniMagazzino.CausaliMovimentoMagazzino = Me.FunzioniMagazzino.RecuperaCausaleMovimentoDaComportamentoCausale(Connessione, PWKernel.FunzioniMagazzino.ComportamentoCausale.RipristinoDalProduzione)
                If (Causale.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale")
                End If

                'cerco il magazzino di transito tra l'utilizzo di produzione da un magazzino ed il versamento dell'ordine prod al magazzino
                Dim MagazzinoTransito As String = ""
                ' The transit warehouse parameter is mandatory here even though only the branch
                ' without automatic picking reads it; a blank value throws.
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                    MagazzinoTransito = CStr(Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE"))
                Else
                    Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
                End If

                'recupero l'elenco delle fasi
                Dim ListaFasiOrdine As List(Of FunzioniOrdiniProduzione.FasediProduzione) = Me.FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(Connessione, FaseProd.ChiaveOrdine)
                ' Two paths. If this phase is the order's first phase subject to detections, the
                ' bill-of-materials components are checked. Otherwise the check covers the picking
                ' warehouse stock and the deposits of previous phases.
                Dim FirstRilevFase As FunzioniOrdiniProduzione.FasediProduzione = Me.FunzioniOrdiniProduzione.RecuperaPrimaFasediProdSoggettaARilevazioni(Connessione, FaseProd.ChiaveOrdine)
                If FaseProd.Chiave = FirstRilevFase.Chiave Then
                    Dim DistinteOrdine As ArrayList

                    ' With automatic picking, the requirement is compared with the general stock
                    ' of the component in the warehouse named on its bill row
                    ' (RigaDistinta.Magazzino).
                    If LineaProd.PrelieviAutomaticiProduzione Then
                        DistinteOrdine = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Connessione, FaseProd.ChiaveOrdine, "")
                        Dim RigaDistinta As FunzioniOrdiniProduzione.DistintaOrdine
                        For Each Riga As Object In DistinteOrdine
                            RigaDistinta = CType(Riga, FunzioniOrdiniProduzione.DistintaOrdine)

                            'se non devo saldare la riga
                            If Not RigaDistinta.SaldaRigaDistinta Then
                                Dim ControllaFase As Boolean = True
                                ' A component tied to a phase is not checked when that phase is an
                                ' external operation. The inner loop scans all phases, and any
                                ' match with OperazioneEsterna disables the check.
                                If (RigaDistinta.FaseProduzioneAssociata & "").Trim <> "" Then
                                    For Each FaseOp As FunzioniOrdiniProduzione.FasediProduzione In ListaFasiOrdine
                                        If FaseOp.CodiceFase = RigaDistinta.FaseProduzioneAssociata AndAlso FaseOp.OperazioneEsterna Then
                                            ControllaFase = False
                                        End If
                                    Next
                                End If

                                If ControllaFase Then
                                    'recupero le giacenze rilevanti per il prodotto
                                    Dim GiaProd As FunzioniMagazzino.GiacenzaProdottoAMagazzino = FunzioniMagazzino.RecuperaGiacenzaProdotto(Connessione, RigaDistinta.Magazzino, RigaDistinta.CodiceProdotto)
                                    Dim Prodotto As FunzioniProdotti.Prodotto = Me.FunzioniProdotti.PrelevaProdotto(Connessione, RigaDistinta.CodiceProdotto, False)
                                    If (Prodotto.Codice & "").Trim() = "" Then
                                        Throw New Exception("er_PrelevaProdotto")
                                    Else
                                        ' This requirement is (produced - delivered + new) *
                                        ' coefficient. With produced
                                        ' 100, delivered 40, new 0 and coefficient 0.5 it is 30. If the
                                        ' technical unit differs and the ratio is 2, it becomes
                                        ' 60.
                                        Dim Qt As Decimal = (FaseProd.QuantitaProdotta - FaseProd.QuantitaVersata + Quantita) * RigaDistinta.Coefficiente

                                        'se  le udm sono diverse faccio la conversione
                                        If Prodotto.UnitaMisuraTecnica <> Prodotto.UnitaMisura Then
                                            Qt *= Prodotto.RapportoUnitaMisura
                                        End If

                                        ' Both sides are rounded to 2 decimals before comparing.
                                        ' For example, a need of 30.004 against stock of 30.001
                                        ' becomes 30.00 against 30.00, which passes.
                                        Qt = Math.Round(Qt, 2)
                                        Dim Qg As Decimal = Math.Round(GiaProd.Quantita, 2)
                                        ' A shortfall is allowed up to
                                        ' TOLLERANZAPRELIEVOPERPRODUZIONE. With need 30, stock
                                        ' 29.5 and tolerance 1, the gap of 0.5 passes. With the
                                        ' parameter missing the tolerance is 0, so any shortfall
                                        ' returns at_quantitaprelevatanonsufficiente.
                                        If Qg < Qt Then
                                            Dim TolleranzaPrel As Decimal = 0
                                            If ListaParametri.ContainsKey("TOLLERANZAPRELIEVOPERPRODUZIONE") AndAlso (ListaParametri("TOLLERANZAPRELIEVOPERPRODUZIONE") & "").Trim <> "" Then
                                                TolleranzaPrel = Decimal.Parse(ListaParametri("TOLLERANZAPRELIEVOPERPRODUZIONE").Replace(",", "."), Me.FormatoDecimali)
                                            End If
                                            If Qt - Qg > TolleranzaPrel Then
                                                Return "at_quantitaprelevatanonsufficiente"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Else

                        'se la linea non prevede i prelievi automatici, controllo solo che la giacenza ci sia per tutti i prodotti nel magazzino di transito
                        DistinteOrdine = FunzioniOrdiniProduzione.RecuperaDistinteOrdine(Connessione, FaseProd.ChiaveOrdine, "")

                        ' Without automatic picking, the quantity compared is what has already
                        ' been moved into the transit warehouse for this order, not the
                        ' component's general stock.
                        For Each Riga As Object In DistinteOrdine
                            Dim RigaDistinta As FunzioniOrdiniProduzione.DistintaOrdine = CType(Riga, FunzioniOrdiniProduzione.DistintaOrdine)

                            'se non devo saldare la riga
                            If Not RigaDistinta.SaldaRigaDistinta Then
                                Dim ControllaFase As Boolean = True
                                If (RigaDistinta.FaseProduzioneAssociata & "").Trim <> "" Then
                                    For Each FaseOp As FunzioniOrdiniProduzione.FasediProduzione In ListaFasiOrdine
                                        If FaseOp.CodiceFase = RigaDistinta.FaseProduzioneAssociata AndAlso FaseOp.OperazioneEsterna Then
                                            ControllaFase = False
                                        End If
                                    Next
                                End If

                                If ControllaFase Then
                                    Dim QuantitaPrelevata As Decimal = 0

                                    'cerco il parametro di controllo
                                    Dim ParamControllo As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Connessione, RigaDistinta.CodiceProdotto)

                                    ' For a tracked product, the quantities of picks recorded for
                                    ' this bill row with destination ProduzioneODLOck into the
                                    ' transit warehouse are summed. For an untracked product,
                                    ' dt_maga_mov quantities are summed, filtered by transit
                                    ' warehouse, the cause found above, order type 'P' and this
                                    ' order's key.
                                    If ParamControllo.Tracciabilita Then
                                        Dim ListaPrelievi As ArrayList = Me.FunzioniControlloQualita.RecuperaPrelievi(Connessione, FunzioniControlloQualita.TipoDestinazionePrelievo.ProduzioneODLOck, RigaDistinta.Chiave, MagazzinoTransito, 0)
                                        For Each Riga1 As Object In ListaPrelievi
                                            Dim Prelievo As PWKernel.FunzioniControlloQualita.Prelievo = CType(Riga1, PWKernel.FunzioniControlloQualita.Prelievo)
                                            QuantitaPrelevata += Prelievo.Quantita
                                        Next
                                    Else
                                        Dim CampiWhere As New System.Collections.Specialized.StringCollection()
                                        CampiWhere.Add("MAGAZZINO='" & MagazzinoTransito & "'")
                                        CampiWhere.Add("CAUSALE='" & Causale.Codice & "'")
                                        CampiWhere.Add("TIPOORDINE='P'")
                                        CampiWhere.Add("CHIAVEORDINE=" & RigaDistinta.ChiaveOrdine)
                                        Dim SommaVers As Object = Utility.GetCodeValue(Connessione, "dt_maga_mov", RigaDistinta.CodiceProdotto, "PRODOTTO", "SUM(QUANTITA)", True, CampiWhere)
                                        ' A null or DBNull sum (no movements) leaves
                                        ' QuantitaPrelevata at 0, so any positive requirement then
                                        ' passes only within tolerance.
                                        If SommaVers IsNot Nothing AndAlso SommaVers IsNot DBNull.Value Then
                                            QuantitaPrelevata = Decimal.Parse(SommaVers)
                                        End If
                                    End If

                                    Dim Prodotto As FunzioniProdotti.Prodotto = Me.FunzioniProdotti.PrelevaProdotto(Connessione, RigaDistinta.CodiceProdotto, False)
                                    If (Prodotto.Codice & "").Trim() = "" Then
                                        Throw New Exception("er_PrelevaProdotto")
                                    Else
                                        Dim Qt As Decimal = 0

                                        ' Only the tracked requirement subtracts the quantity
                                        ' already deposited. With produced 100, deposited 40, new
                                        ' 10 and coefficient 0.5, tracked needs 35 and untracked
                                        ' needs 55.
                                        If ParamControllo.Tracciabilita Then
                                            Qt = (FaseProd.QuantitaProdotta - FaseProd.QuantitaVersata + Quantita) * RigaDistinta.Coefficiente
                                        Else
                                            Qt = (FaseProd.QuantitaProdotta + Quantita) * RigaDistinta.Coefficiente
                                        End If

                                        'se  le udm sono diverse faccio la conversione
                                        If Prodotto.UnitaMisuraTecnica <> Prodotto.UnitaMisura Then
                                            Qt *= Prodotto.RapportoUnitaMisura
                                        End If

                                        Qt = Math.Round(Qt, 2)
                                        QuantitaPrelevata = Math.Round(QuantitaPrelevata, 2)
                                        ' Same rounding and tolerance rule as the automatic
                                        ' branch, but applied to the picked or moved quantity
                                        ' instead of stock.
                                        If QuantitaPrelevata < Qt Then
                                            Dim TolleranzaPrel As Decimal = 0
                                            If ListaParametri.ContainsKey("TOLLERANZAPRELIEVOPERPRODUZIONE") AndAlso (ListaParametri("TOLLERANZAPRELIEVOPERPRODUZIONE") & "").Trim <> "" Then
                                                TolleranzaPrel = Decimal.Parse(ListaParametri("TOLLERANZAPRELIEVOPERPRODUZIONE").Replace(",", "."), Me.FormatoDecimali)
                                            End If
                                            If Qt - QuantitaPrelevata > TolleranzaPrel Then
                                                Return "at_quantitaprelevatanonsufficiente"
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Else

                    'se non è la prima fase soggetta a rilevazioni controllo in base al magazzino di prelievo della fase prelievo e la quantita disponibile
                    'se è presente il magazzino di prelievo
                    If (FaseProd.MagazzinoPrelievo & "").Trim <> "" Then

                        'controllo se il prodotto è tracciato
                        Dim ControlloQualita As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(Connessione, FaseProd.CodiceProdotto)
                        If ControlloQualita.Tracciabilita Then
                            Dim RigaOrdProd As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = Me.FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Connessione, FaseProd.ChiaveOrdine, False)
                            If Not RigaOrdProd.Chiave > 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineProduzione")
                            End If

                            Dim Funzioni As New PWKernel.FunzioniControlloQualita(Me.Login)
                            ' The lot is looked up by internal lot number, using the order number
                            ' together with the phase product. A missing lot header throws, but a
                            ' missing stock row returns at_giacenzamagazzinoprelievo.
                            Dim Testata As PWKernel.FunzioniControlloQualita.TestataLotto = Funzioni.RecuperaTestataLottoDaLottoInterno(Connessione, RigaOrdProd.NumeroOrdine, FaseProd.CodiceProdotto)
                            If Not Testata.Chiave > 0 Then
                                Throw New Exception("er_RecuperaTestataLottoDaLottoInterno")
                            End If

                            Dim Giacenza As PWKernel.FunzioniControlloQualita.GiacenzaLotto = Funzioni.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(Connessione, Testata.Chiave, FaseProd.MagazzinoPrelievo)
                            If Not Giacenza.Chiave > 0 Then
                                Return "at_giacenzamagazzinoprelievo"
                            Else
                                ' Unlike the bill checks, there is no rounding and no tolerance
                                ' here. Available quantity must be at least the new quantity
                                ' exactly.
                                If Giacenza.QuantitaDisponibile < Quantita Then
                                    Return "at_giacenzamagazzinoprelievo"
                                End If
                            End If
                        Else
                            'se il prodotto non è tracciato cerco la giacenza rilevante
                            Dim GiaProd As FunzioniMagazzino.GiacenzaProdottoAMagazzino = FunzioniMagazzino.RecuperaGiacenzaProdotto(Connessione, FaseProd.MagazzinoPrelievo, FaseProd.CodiceProdotto)
                            ' A blank Prodotto on the returned stock record means no stock row
                            ' exists, which is treated like insufficient stock.
                            If (GiaProd.Prodotto & "").Trim = "" Then
                                Return "at_giacenzamagazzinoprelievo"
                            Else
                                If GiaProd.Quantita < Quantita Then
                                    Return "at_giacenzamagazzinoprelievo"
                                End If
                            End If
                        End If
                    End If

                    'controllo le quantita rilevanti prodotte già versate
                    Dim ChiaviFase As Integer = 0
                    Dim QuantitaProdotte As Decimal = 0
                    Dim QuantitaProdotteControllo As Decimal = 0
                    Dim ListaFasi As List(Of FunzioniOrdiniProduzione.FasediProduzione) = Me.FunzioniOrdiniProduzione.RecuperaFasidiProduzioneDaChiaveOrdine(Connessione, FaseProd.ChiaveOrdine)
                    For Each Fase As FunzioniOrdiniProduzione.FasediProduzione In ListaFasi

                        'se sto analizzando una fase successiva oltre quella relativa al versamento esco dal for
                        If Fase.Sequenza > FaseProd.Sequenza Then
                            Exit For
                        Else
                            'se è soggetta a rilevazioni o se la fase ha la gestione del magazzino di versamento
                            If Fase.SoggettaRilevazione OrElse (Fase.MagazzinoVersamento & "").Trim <> "" Then

                                'Se la fase è una precedente e non è l'ultima fase con magazzino di versamento
                                If Fase.Sequenza < FaseProd.Sequenza Then
                                    'recupero la quantità versata per la sequenza
                                    If Fase.Sequenza <> ChiaviFase Then
                                        ChiaviFase = Fase.Sequenza
                                        QuantitaProdotte = Fase.QuantitaVersata
                                    Else
                                        QuantitaProdotte += Fase.QuantitaVersata
                                    End If

                                    'se la fase è una della stessa sequenza
                                ElseIf Fase.SoggettaRilevazione OrElse (Fase.MagazzinoVersamento & "").Trim <> "" AndAlso Fase.Sequenza = FaseProd.Sequenza Then
                                    ' QuantitaProdotteControllo sums what relevant phases of the
                                    ' current sequence have already deposited, including this
                                    ' phase.
                                    QuantitaProdotteControllo += Fase.QuantitaVersata
                                End If
                            End If
                        End If
                    Next

                    ' Zero from the previous sequence always rejects. Otherwise, with previous 90,
                    ' current sequence already at 70 and new 25, 90 < 95 rejects, while a new
                    ' quantity of 20 passes.
                    If (Not QuantitaProdotte > 0) Then
                        Return "at_quantitaversataprecedente"
                    Else
                        If (QuantitaProdotte < QuantitaProdotteControllo + Quantita) Then
                            Return "at_quantitaversataprecedente"
                        End If
                    End If
                End If
            End If

            ' Early Return paths and exceptions skip this line, but Finally still closes the
            ' connection when it is open.
            Connessione.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPrelieviPerVersamento"
        Finally
            If Connessione.State <> ConnectionState.Closed Then
                Connessione.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Records the movement in one transaction on Connection. It reuses or creates a program,
    ''' inserts a detection, updates it with quantity and weight, then inserts a deposit.
    ''' Connection2 is opened outside the transaction and passed alongside it to the kernel methods.
    ''' On failure it rolls back and only logs; nothing is returned to the caller.
    ''' </summary>
    Private Sub InserisciMovimentazioneQuantita()

        Dim Connection As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing
        Dim Connection2 As New OdbcConnection

        Try

            Connection.ConnectionString = Login.DBAziendaString
            Connection.Open()

            Trans = Connection.BeginTransaction()

            Connection2.ConnectionString = Login.DBAziendaString
            Connection2.Open()

            ' The phase comes only from chiavefase here, unlike the validation, which also accepts
            ' a detection or program key.
            Dim Fase As PWKernel.FunzioniOrdiniProduzione.FasediProduzione = Me.FunzioniOrdiniProduzione.RecuperaFasediProduzione(Connection, Trans, Request("chiavefase"))
            If Not Fase.Chiave > 0 Then
                Throw New Exception("er_RecuperaFasediProduzione")
            End If

            'se esiste una programmazione sulla fase uso quella
            Dim ChiaveProgrammazione As Integer = 0
            Dim ListaProgrammi As ArrayList = Me.FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(Connection, Trans, Fase.Chiave)
            ' The first existing program on the phase is reused. Otherwise one is created for the
            ' full phase quantity with status Lanciato and dates parsed from yyyyMMdd strings. A
            ' malformed date throws and rolls everything back.
            If ListaProgrammi.Count > 0 Then
                ChiaveProgrammazione = ListaProgrammi(0).chiave
            Else
                'inserisco la programmazione
                ChiaveProgrammazione = FunzioniOrdiniProduzione.InserisciProgrammaProduzione(Connection2, Connection, Trans, Fase.ChiaveOrdine, Fase.Chiave, Fase.CodiceProdotto, Fase.UnitaMisura, Fase.Quantita, Fase.CentroDiLavoroPrevisto, Fase.LineaProduzione, Fase.Reparto, Date.ParseExact(Fase.DataInizioProgr, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()), Date.ParseExact(Fase.DataFineProgr, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()), "", 0, 0, "", False, PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Lanciato, False, False, False, 1)
                If Not ChiaveProgrammazione > 0 Then
                    Throw New Exception("er_InserisciProgrammaProduzione")
                End If
            End If

            Dim Quantita As Decimal = 0
            ' An empty quantity or weight becomes 0 here; this method performs no at_quantita
            ' check of its own.
            If (Request("quantita") & "").Trim <> "" Then
                Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), Me.FormatoDecimali)
            End If

            Dim Peso As Decimal = 0
            If (Request("peso") & "").Trim <> "" Then
                Peso = Decimal.Parse(Request("peso").Replace(",", "."), Me.FormatoDecimali)
            End If

            'inserisco la rilevazione
            Dim ChiaveRilevazione As Integer = FunzioniOrdiniProduzione.InserisciRilevazioneOre(Connection, Trans, Fase.ChiaveOrdine, Fase.Chiave, ChiaveProgrammazione, Fase.CodiceProdotto, Date.Now, Date.Now, Login.ElementoCollegato, Fase.CentroDiLavoroPrevisto, "", 1, 0, 0, 0, Fase.LineaProduzione, Fase.Reparto, Fase.NumeroMacchine, Fase.CodiceCommessa, False, False, False)
            If Not ChiaveRilevazione > 0 Then
                Throw New Exception("er_InserisciRilevazioneOre")
            End If

            ' Each kernel call reports failure with a non-positive key or False. That is turned
            ' into an exception, so one failed step rolls back all the earlier ones.
            If Not FunzioniOrdiniProduzione.ModificaRilevazioneOreConDifettositaEPause(Connection2, Connection, Trans, ChiaveRilevazione, Date.Now, Date.Now, 1, Login.ElementoCollegato, Quantita, 0, 0, "", Fase.NumeroMacchine, True, True, True, Peso) Then
                Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause")
            End If

            Dim NumeroOPComeNumeroLotto As Boolean = False
            ' Boolean.Parse accepts only true or false text, ignoring case. Any other value throws
            ' and aborts the whole insert.
            If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") AndAlso Boolean.Parse(ListaParametri("USANUMORDPCOMENUMLOTTO")) Then
                NumeroOPComeNumeroLotto = True
            End If

            'inserisco il versamento
            Dim ChiaveVersamento As Integer = FunzioniOrdiniProduzione.InserisciVersamentoProduzione(Connection, Trans, ChiaveRilevazione, Quantita, 0, 0, New Hashtable(), New Hashtable(), True, True, True, NumeroOPComeNumeroLotto, False)
            If Not ChiaveVersamento > 0 Then
                Throw New Exception("er_InserisciVersamentoProduzione")
            End If

            ' Navigation to the order sheet happens only after the commit succeeds.
            Trans.Commit()
            Connection.Close()
            Connection2.Close()

            Me.VaiSchedaOrdine("")

        Catch ex As Exception
            If Trans IsNot Nothing Then
                Trans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            If Connection2.State <> ConnectionState.Closed Then
                Connection2.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reverses a movement in dependency order: deposit, then its detection, then the program. All
    ''' keys come from the deposit record read at the start, inside the same transaction with
    ''' Connection2 alongside.
    ''' </summary>
    Private Sub EliminaMovimentazioneQuantita()

        Dim Connection As New OdbcConnection
        Dim Trans As OdbcTransaction = Nothing
        Dim Connection2 As New OdbcConnection

        Try

            Connection.ConnectionString = Login.DBAziendaString
            Connection.Open()

            Trans = Connection.BeginTransaction()

            Connection2.ConnectionString = Login.DBAziendaString
            Connection2.Open()

            Dim Versamento As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione = Me.FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(Connection, Trans, Request("chiaveversamento"))
            If Not Versamento.Chiave > 0 Then
                Throw New Exception("er_RecuperaVersamentoProduzione")
            End If

            'cancello il versamento
            If Not FunzioniOrdiniProduzione.EliminaVersamentoProduzione(Connection2, Connection, Trans, Versamento.Chiave, False, False, False) Then
                Throw New Exception("er_EliminaVersamentoProduzione")
            End If

            'cancello la rilevazione
            If Not FunzioniOrdiniProduzione.EliminaRilevazioneOre(Connection2, Connection, Trans, Versamento.ChiaveRilevazione, True, True, True) Then
                Throw New Exception("er_EliminaRilevazioneOre")
            End If

            'se non persistono rilevazioni sulla programmazione la cancello
            Dim ListaRilevazioni As ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(Connection, Trans, Versamento.ChiaveProgramma)
            ' The program is deleted only when no detection still references it. For example, a
            ' program shared by two movements survives when the first is removed and is deleted
            ' with the second.
            If ListaRilevazioni.Count = 0 Then
                If Not FunzioniOrdiniProduzione.EliminaProgrammaProduzione(Connection2, Connection, Trans, Versamento.ChiaveProgramma, True, True) Then
                    Throw New Exception("er_EliminaProgrammaProduzione")
                End If
            End If

            Trans.Commit()
            Connection.Close()
            Connection2.Close()

            Me.VaiSchedaOrdine("")

        Catch ex As Exception
            If Trans IsNot Nothing Then
                Trans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If Connection.State <> ConnectionState.Closed Then
                Connection.Close()
            End If
            If Connection2.State <> ConnectionState.Closed Then
                Connection2.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the 600x300 edit popup. The title is localised when Language has the key, and
    ''' otherwise shows the key itself. Closing the window deactivates its key lists and reloads the
    ''' order table through AjaxExecute.
    ''' </summary>
    Private Sub GeneraWindowModificaMovimentaQuantita()

        Try

            Dim Finestra As New WebWindow.WebWindow(Login, "windowmodificamovimentaquantita", True, Request("container2"))
            If Language.ContainsKey("modificaversamento") Then
                Finestra.Title = Language("modificaversamento")
            Else
                Finestra.Title = "modificaversamento"
            End If
            Finestra.Width = 600
            Finestra.Height = 300
            Me.GeneraWindowModificaMovimentaQuantita_Tabella(Finestra)

            ' The names passed to DeActivateActionKeyList and DeActivateFunctionKeyList must match
            ' the names given to the two KeyboardManager instances created below.
            Finestra.OnCloseWindow = "DeActivateActionKeyList('windowmodificamovimentaquantita');DeActivateFunctionKeyList('toolwindowmodificamovimentaquantita');"

            ' The reload targets page 6 with action caricatabella for the current order key,
            ' extended by GeneraUrl before it is embedded.
            Dim BaseUrl As String = "app=" & Request("app")
            BaseUrl &= "&page=6"
            BaseUrl &= "&azione=caricatabella"
            BaseUrl &= "&chiaveordine=" & Request("chiaveordine")
            Me.GeneraUrl(BaseUrl, True, True)
            ' On close the table is reloaded into container1: the query goes as it is into the
            ' quoted literal, where its GeneraUrl fragments run; the container is string-encoded.
            Finestra.OnCloseWindow &= "AjaxExecute('" & BaseUrl & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"
            Me.Controls.Add(Finestra)

            Dim keylist As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction()
            ' Enter in the window triggers the control whose id is this control's ClientID
            ' followed by "_ButtonConferma".
            keylist.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardAction As New ControlliGrafici.KeyboardManager(Login, keylist, "windowmodificamovimentaquantita")
            Me.Controls.Add(KeyboardAction)
            Dim KeyboardFunction As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowmodificamovimentaquantita")
            Me.Controls.Add(KeyboardFunction)

            ' Container4 and Container5 are added as empty divs with fixed IDs.
            Dim Div5 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Div5.ID = "Container4"
            Me.Controls.Add(Div5)

            Dim Div6 As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Div6.ID = "Container5"
            Me.Controls.Add(Div6)

        Catch ex As Exception
            ' Any failure while building the window is only logged, so the popup may be partly
            ' added or missing.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
