' Adds component rows to a subcontract order line and commits the matching stock as
' ImpegnataPerContoLavoro. Rows are written through
' InserisciComponenteDistintaRigaOrdineContoLav_Dati, and stock is updated through
' AggiornaGiacenzaProdotto. The first function works on connections and a transaction that the
' caller supplies. It returns False after logging any failure and never commits or rolls back
' itself. The second function opens its own two connections and transaction, resolves the
' supplier's warehouse and delegates to an overload. It commits on success and rolls back on
' failure.
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.TipoOrdine
Imports TelnoVan.Extensions

Partial Public Class FunzioniOrdiniContoLavoro



    ''' <summary>
    ''' UtilizzaSeStessoPerDistinta picks between two modes. When True, the origin product itself
    ''' becomes the component, plus any same-phase production components. When False, components
    ''' come from commessa detail rows or from the product's distinta base. In both modes the
    ''' commessa path runs only when CodiceCommessa is non-blank and at least one linked request
    ''' exists; otherwise the non-commessa path runs. Every failure throws a coded message that is
    ''' caught at the end, so writes already made inside DBdataTran stay pending for the caller.
    ''' </summary>
    Public Function InserisciDistintaRigaOrdineContoLavoro(ByRef dbDataRead As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceProdottoOrigine As String, ByVal UnitaMisuraOrigine As String,
                                              ByVal QuantitaNecessaria As Double, ByVal CodiceCommessa As String,
                                              ByVal MagazzinoForzato As String, ByVal LineaProduzione As String, ByVal DataConsegna As Integer, ByVal UtilizzaSeStessoPerDistinta As Boolean) As Boolean
        Try
            ' Helper objects are built for each call from the current Login; none of them hold
            ' state beyond this method.
            Dim objFunzioniMagazzino As FunzioniMagazzino = New FunzioniMagazzino(Login)
            Dim objFunzioniDistintaBase As FunzioniDistintaBase = New FunzioniDistintaBase(Login)
            Dim objFunzioniProdotti As FunzioniProdotti = New FunzioniProdotti(Login)
            Dim objFunzioniOrdiniProduzione As FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Login)


            'RECUPERO LA RIGA ORDINE CONTO LAVORO
            Dim objRigaOrdineContoLavoro As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRigaOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro")

            'TROVO IL CODICE DI MAGAZZINO RELATIVO AL FORNITORE DI TERZISMO
            Dim CodMagEst As String = objFunzioniMagazzino.CreaNuovoMagazzinoEsterno(DBdata, DBdataTran, objRigaOrdineContoLavoro.Fornitore)
            If ((CodMagEst & "").Trim = "") Then Throw New Exception("er_CreaNuovoMagazzinoEsterno_" & objRigaOrdineContoLavoro.Fornitore)

            ' The record is fetched only to confirm that the warehouse exists; only its Codice is
            ' used afterwards.
            Dim objMagazzinoEsterno As FunzioniMagazzino.Magazzino = objFunzioniMagazzino.RecuperaInformazioniMazzino(DBdata, DBdataTran, CodMagEst)
            If ((objMagazzinoEsterno.Codice & "").Trim = "") Then Throw New Exception("er_RecuperaInformazioniMazzino_" & CodMagEst)


            'RECUPERO IL PRODOTTO ORIGINE
            Dim objProdottoOrigine As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(dbDataRead, CodiceProdottoOrigine, False, False)
            If ((objProdottoOrigine.Codice & "").Trim = "") Then Throw New Exception("er_objProdottoOrigine_" & CodiceProdottoOrigine)

            'IMPOSTO I COMPONENTI DELLA DISTINTA
            If UtilizzaSeStessoPerDistinta Then

                ' This flag becomes True only when at least one linked request is iterated. A
                ' commessa code with no linked requests therefore falls through to the
                ' non-commessa branch below.
                Dim CommessaPresente As Boolean = False

                If ((CodiceCommessa & "").Trim <> "") Then
                    Dim objFunzioniCommessa As FunzioniCommessa = New FunzioniCommessa(Login)

                    Dim objFunzioniRichieste As FunzioniRichieste = New FunzioniRichieste(Login)
                    ' Requests linked to this order line and order, filtered to the
                    ' OrdineContoLavoro order type.
                    Dim objRichieste As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine.OrdineContoLavoro)
                    Dim CodiceMagazzino As String = ""

                    ' The warehouse for committing the origin product is chosen in this order.
                    ' First comes the phase's MagazzinoPrelievo, when the line belongs to a
                    ' production order and phase. Otherwise it is the external-production supply
                    ' record for this supplier and line, then MagazzinoForzato, then
                    ' RecuperaMagazzinoPerRigaOrdineAcqTer. In the phase branch a blank
                    ' MagazzinoPrelievo has no fallback and ends at the empty check below.
                    Dim FasiDiProduzione As FunzioniOrdiniProduzione.FasediProduzione = Nothing
                    If objRigaOrdineContoLavoro.ChiaveOrdineProduzione > 0 AndAlso objRigaOrdineContoLavoro.ChiaveFaseProduzione > 0 Then

                        FasiDiProduzione = objFunzioniOrdiniProduzione.RecuperaFasediProduzione(DBdata, DBdataTran, objRigaOrdineContoLavoro.ChiaveFaseProduzione)
                        If FasiDiProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_K_" & objRigaOrdineContoLavoro.ChiaveFaseProduzione)

                        If (FasiDiProduzione.MagazzinoPrelievo & "").Trim <> "" Then
                            CodiceMagazzino = FasiDiProduzione.MagazzinoPrelievo
                        End If
                    Else
                        Dim ApprovigionamentoProdottoTerzista As FunzioniProdotti.ApprovigionamentoProdotto = objFunzioniProdotti.RecuperaApprovigionamentoProdottoDaTipoRiferimenti(dbDataRead, objProdottoOrigine.Codice, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna, objRigaOrdineContoLavoro.Fornitore, objRigaOrdineContoLavoro.LineaProduzione)

                        If ApprovigionamentoProdottoTerzista.Chiave > 0 AndAlso ApprovigionamentoProdottoTerzista.MagazzinoImpegno.IsNotEmpty Then
                            CodiceMagazzino = ApprovigionamentoProdottoTerzista.MagazzinoImpegno
                        Else

                            If MagazzinoForzato <> "" Then
                                CodiceMagazzino = MagazzinoForzato
                            Else

                                CodiceMagazzino = objFunzioniMagazzino.RecuperaMagazzinoPerRigaOrdineAcqTer(objProdottoOrigine, TipoRigaCicloAttivo.Prodotto)
                                ' The lookup reports failure through the sentinel string
                                ' "er_recuperamaga" rather than an empty value.
                                If (CodiceMagazzino = "er_recuperamaga") Then Throw New Exception("er_RecuperaMagazzinoPerRigaOrdineAcqTer")
                            End If
                        End If

                    End If

                    ' One check covers every branch, so no component row is ever written without a
                    ' warehouse.
                    If CodiceMagazzino = "" Then Throw New Exception("er_Vuoto_MagazzinoImpegnoComponente_KR_" & ChiaveRigaOrdine)

                    'CICLO SULLE COMPONENTI DI COMMESSA PER CREARE L'IMPEGNO
                    For Each objItem As FunzioniRichieste.RichiestaRigaOrdineLegame In objRichieste
                        ' Each request yields one row of the origin product with its own
                        ' Competenza, while QuantitaNecessaria is ignored. For example, requests
                        ' with Competenza 3 and 5 give two rows, and 8 units in total are
                        ' committed.
                        CommessaPresente = True
                        Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, objItem.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If objRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta_" & objItem.ChiaveRichiesta)

                        ' Sequence and coefficient are both 1 and Recupero is False. The request's
                        ' ChiaveDettaglioRigaCommessa links the row back to the commessa detail.
                        If Not InserisciComponenteDistintaRigaOrdineContoLav_Dati(DBdata, DBdataTran, ChiaveOrdine, ChiaveRigaOrdine, CodiceProdottoOrigine, 1, 1, UnitaMisuraOrigine, objItem.Competenza, 0, 0, 0, CodiceCommessa, objRichiesta.ChiaveDettaglioRigaCommessa, CodiceMagazzino, LineaProduzione, DataConsegna, False, objMagazzinoEsterno.Codice) Then Throw New Exception("er_InserisciDistintaRigaOrdineContoLavoro")

                        ' The same Competenza is added to the commessa detail and then to
                        ' warehouse stock. A failure in either stops the loop, leaving earlier
                        ' iterations' writes in the transaction.
                        If Not objFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, objRichiesta.ChiaveDettaglioRigaCommessa, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerContoLavoro, objItem.Competenza) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                        If Not objFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzino, CodiceProdottoOrigine, objItem.Competenza, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                    Next

                End If

                ' The non-commessa case repeats the same warehouse choice but writes a single row
                ' for the whole QuantitaNecessaria, with no commessa detail key.
                If Not CommessaPresente Then
                    'SONO PEZZI NON DI COMMESSA
                    Dim CodiceMagazzino As String = ""

                    Dim FasiDiProduzione As FunzioniOrdiniProduzione.FasediProduzione = Nothing
                    If objRigaOrdineContoLavoro.ChiaveOrdineProduzione > 0 AndAlso objRigaOrdineContoLavoro.ChiaveFaseProduzione > 0 Then

                        FasiDiProduzione = objFunzioniOrdiniProduzione.RecuperaFasediProduzione(DBdata, DBdataTran, objRigaOrdineContoLavoro.ChiaveFaseProduzione)
                        If FasiDiProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaFasediProduzione_k_" & objRigaOrdineContoLavoro.ChiaveFaseProduzione)

                        If (FasiDiProduzione.MagazzinoPrelievo & "").Trim <> "" Then
                            CodiceMagazzino = FasiDiProduzione.MagazzinoPrelievo
                        End If
                    Else
                        Dim ApprovigionamentoProdottoTerzista As FunzioniProdotti.ApprovigionamentoProdotto = objFunzioniProdotti.RecuperaApprovigionamentoProdottoDaTipoRiferimenti(dbDataRead, objProdottoOrigine.Codice, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna, objRigaOrdineContoLavoro.Fornitore, objRigaOrdineContoLavoro.LineaProduzione)

                        If ApprovigionamentoProdottoTerzista.Chiave > 0 AndAlso ApprovigionamentoProdottoTerzista.MagazzinoImpegno.IsNotEmpty Then
                            CodiceMagazzino = ApprovigionamentoProdottoTerzista.MagazzinoImpegno
                        Else

                            If MagazzinoForzato <> "" Then
                                CodiceMagazzino = MagazzinoForzato
                            Else

                                CodiceMagazzino = objFunzioniMagazzino.RecuperaMagazzinoPerRigaOrdineAcqTer(objProdottoOrigine, TipoRigaCicloAttivo.Prodotto)
                                If (CodiceMagazzino = "er_recuperamaga") Then Throw New Exception("er_RecuperaMagazzinoPerRigaOrdineAcqTer")
                            End If
                        End If
                    End If

                    If CodiceMagazzino = "" Then Throw New Exception("er_Vuoto_MagazzinoImpegnoComponente_KR_" & ChiaveRigaOrdine)


                    'INSERISCO IL NUOVO COMPONENTE
                    If Not InserisciComponenteDistintaRigaOrdineContoLav_Dati(DBdata, DBdataTran, ChiaveOrdine, ChiaveRigaOrdine, CodiceProdottoOrigine, 1, 1, UnitaMisuraOrigine, QuantitaNecessaria, 0, 0, 0, CodiceCommessa, 0, CodiceMagazzino, LineaProduzione, DataConsegna, False, (objMagazzinoEsterno.Codice & "").Trim) Then Throw New Exception("er_InserisciComponenteDistintaRigaOrdineContoLavoro_Dati")

                    'AGGIORNO L'IMPEGNO IN MAGAZZINO PER IL CONTO LAVORO ESTERNO
                    If Not objFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzino, CodiceProdottoOrigine, QuantitaNecessaria, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

                    ' The same condition as above guarantees that FasiDiProduzione was loaded. The
                    ' other components of that production order are copied as well, but only when
                    ' they are assigned to this phase.
                    If objRigaOrdineContoLavoro.ChiaveOrdineProduzione > 0 AndAlso objRigaOrdineContoLavoro.ChiaveFaseProduzione > 0 Then

                        Dim ListDistinte As ArrayList = objFunzioniOrdiniProduzione.RecuperaDistinteOrdine(DBdata, DBdataTran, objRigaOrdineContoLavoro.ChiaveOrdineProduzione, "")
                        For Each objItem As FunzioniOrdiniProduzione.DistintaOrdine In ListDistinte
                            ' The origin product is skipped because its row was just inserted;
                            ' components of other phases are also left out.
                            If objItem.CodiceProdotto <> CodiceProdottoOrigine AndAlso objItem.FaseProduzioneAssociata = FasiDiProduzione.CodiceFase Then
                                Dim objProdotto As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, objItem.CodiceProdotto, False, False)
                                If ((objProdotto.Codice & "").Trim = "") Then Throw New Exception("er_PrelevaProdotto_" & objItem.CodiceProdotto)

                                ' The quantity is Coefficiente times QuantitaNecessaria, converted
                                ' when the two units differ. For example, coefficient 2 and
                                ' quantity 10 give 20; with RapportoUnitaMisura 0.5 the result is
                                ' 10, stored in UnitaMisura.
                                Dim QtàComponente As Decimal = objItem.Coefficiente * QuantitaNecessaria
                                If objProdotto.UnitaMisura <> objProdotto.UnitaMisuraTecnica Then
                                    QtàComponente = QtàComponente * objProdotto.RapportoUnitaMisura
                                End If

                                ' These rows keep the production distinta's sequence, coefficient,
                                ' warehouse and Recupero flag, and carry no commessa.
                                If Not InserisciComponenteDistintaRigaOrdineContoLav_Dati(DBdata, DBdataTran, ChiaveOrdine, ChiaveRigaOrdine, objItem.CodiceProdotto, objItem.Sequenza, objItem.Coefficiente, objProdotto.UnitaMisura _
                                                                                      , QtàComponente, 0, 0, 0, "", 0, objItem.Magazzino, LineaProduzione, DataConsegna, objItem.Recupero, (objMagazzinoEsterno.Codice & "").Trim) Then Throw New Exception("er_InserisciComponenteDistintaRigaOrdineContoLavoro_Dati")
                                ' Stock is committed in the component's own warehouse from the
                                ' production distinta, not in CodiceMagazzino.
                                If Not objFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, objItem.Magazzino, objItem.CodiceProdotto, QtàComponente, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")
                            End If
                        Next
                    End If


                End If
            Else  'USO LA SEGUENTE FUNZIONE
                ' In this mode, components are expanded from commessa detail rows or from the
                ' product's distinta base instead of using the origin product.
                Dim CommessaPresente As Boolean = False

                If ((CodiceCommessa & "").Trim <> "") Then

                    Dim objFunzioniRichieste As FunzioniRichieste = New FunzioniRichieste(Login)

                    Dim objRichieste As ArrayList = objFunzioniRichieste.RecuperaRichiestaRigaOrdineLegameDaChiaveRigaOrdine(DBdata, DBdataTran, ChiaveRigaOrdine, ChiaveOrdine, TipoOrdine.OrdineContoLavoro)

                    'CICLO SULLE COMPONENTI DI COMMESSA PER CREARE L'IMPEGNO
                    For Each objItem As FunzioniRichieste.RichiestaRigaOrdineLegame In objRichieste
                        CommessaPresente = True
                        Dim objRichiesta As FunzioniRichieste.Richiesta = objFunzioniRichieste.RecuperaRichiesta(DBdata, DBdataTran, objItem.ChiaveRichiesta, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        If objRichiesta.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiesta_" & objItem.ChiaveRichiesta)

                        Dim objFunzioniCommessa As FunzioniCommessa = New FunzioniCommessa(Login)
                        ' The detail row that the request points to. Its Quantita is the divisor
                        ' that turns Competenza into a per-unit fraction.
                        Dim objDettaglioRigaCommessa As FunzioniCommessa.DettaglioRigaCommessa = objFunzioniCommessa.RecuperaDettaglioRigaCommessa(DBdata, DBdataTran, objRichiesta.ChiaveDettaglioRigaCommessa)
                        If objDettaglioRigaCommessa.Chiave <= 0 Then Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & objRichiesta.ChiaveDettaglioRigaCommessa)

                        ' The key of the first commessa row for CodiceCommessa. It is used
                        ' together with the request's detail key to list the child detail rows.
                        Dim chiaveRiga As Integer = objFunzioniCommessa.RecuperaRigheCommessa(DBdata, DBdataTran, CodiceCommessa, False)(0).Chiave
                        If chiaveRiga <= 0 Then Throw New Exception("er_RecuperaRigheCommessa_" & CodiceCommessa)

                        ' Example: Competenza 4 with a detail Quantita of 10 gives 0.4; a child
                        ' detail with Quantita 25 then yields 10 units.
                        Dim QtaNecessaria As Double = objItem.Competenza / objDettaglioRigaCommessa.Quantita
                        ' Numbering restarts at 1 for every request and rises by one for each
                        ' child detail row written.
                        Dim Sequenza As Integer = 1

                        Dim objListDettaglioRiga As ArrayList = objFunzioniCommessa.RecuperaDettagliRigaCommessa(DBdata, DBdataTran, objRichiesta.CodiceCommessa, chiaveRiga, objRichiesta.ChiaveDettaglioRigaCommessa, True)
                        ' An empty or missing list aborts, so every request must produce at least
                        ' one component.
                        If objListDettaglioRiga Is Nothing OrElse objListDettaglioRiga.Count = 0 Then Throw New Exception("er_RecuperaDettagliRigaCommessa_CodComm_" & objRichiesta.CodiceCommessa & "_KRiga_" & chiaveRiga & "_KDET_" & objRichiesta.ChiaveDettaglioRigaCommessa)

                        For Each objItemDettaglioRiga As FunzioniCommessa.DettaglioRigaCommessa In objListDettaglioRiga
                            Dim objProdComponente As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, DBdataTran, objItemDettaglioRiga.Prodotto, False, False)

                            If ((objProdComponente.Codice & "").Trim = "") Then Throw New Exception("er_PrelevaProdotto_" & objItemDettaglioRiga.Prodotto)

                            Dim CodiceMagazzino As String = ""

                            ' The warehouse is taken from the component's first supply record when
                            ' it has a key and a MagazzinoImpegno. Otherwise it falls back to the
                            ' origin product's external-production record, then MagazzinoForzato,
                            ' then a lookup on the component itself. A Nothing list aborts, while
                            ' an empty list only moves on to the fallbacks.
                            Dim ElencoApprCompo As ArrayList = objFunzioniProdotti.RecuperaApprovigionamentiProdotto(dbDataRead, objProdComponente.Codice)
                            If ElencoApprCompo Is Nothing Then Throw New Exception("er_RecuperaApprovigionamentiProdotto_" & objProdComponente.Codice)
                            If ElencoApprCompo.Count > 0 Then
                                Dim objtest As FunzioniProdotti.ApprovigionamentoProdotto = ElencoApprCompo(0)
                                If objtest.Chiave > 0 AndAlso objtest.MagazzinoImpegno.IsNotEmpty Then
                                    CodiceMagazzino = objtest.MagazzinoImpegno
                                End If
                            End If
                            If CodiceMagazzino.IsEmpty Then

                                Dim ApprovigionamentoProdottoTerzista As FunzioniProdotti.ApprovigionamentoProdotto = objFunzioniProdotti.RecuperaApprovigionamentoProdottoDaTipoRiferimenti(dbDataRead, objProdottoOrigine.Codice, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneEsterna, objRigaOrdineContoLavoro.Fornitore, objRigaOrdineContoLavoro.LineaProduzione)

                                If ApprovigionamentoProdottoTerzista.Chiave > 0 AndAlso ApprovigionamentoProdottoTerzista.MagazzinoImpegno.IsNotEmpty Then
                                    CodiceMagazzino = ApprovigionamentoProdottoTerzista.MagazzinoImpegno
                                Else

                                    If MagazzinoForzato <> "" Then
                                        CodiceMagazzino = MagazzinoForzato
                                    Else

                                        CodiceMagazzino = objFunzioniMagazzino.RecuperaMagazzinoPerRigaOrdineAcqTer(objProdComponente, TipoRigaCicloAttivo.Prodotto)
                                        If (CodiceMagazzino = "er_recuperamaga") Then Throw New Exception("er_RecuperaMagazzinoPerRigaOrdineAcqTer")
                                    End If
                                End If

                            End If


                            If CodiceMagazzino = "" Then Throw New Exception("er_Vuoto_MagazzinoImpegnoComponente_KR_" & ChiaveRigaOrdine)

                            'SICCOME AL TERZISTA DOBBIAMO INVIARE IL PRODOTTO RELATIVO L'IMPEGNO VIENE EFFETTUATO SUL PRODOTTO
                            Dim qta As Decimal = QtaNecessaria * objItemDettaglioRiga.Quantita

                            'INSERISCO IL NUOVO COMPONENTE
                            If Not InserisciComponenteDistintaRigaOrdineContoLav_Dati(DBdata, DBdataTran, ChiaveOrdine, ChiaveRigaOrdine, objItemDettaglioRiga.Prodotto, Sequenza, QtaNecessaria, objProdComponente.UnitaMisura _
                                                                                          , qta, 0, 0, 0, CodiceCommessa, objItemDettaglioRiga.Chiave, CodiceMagazzino, LineaProduzione, DataConsegna, False, (objMagazzinoEsterno.Codice & "").Trim) Then Throw New Exception("er_InserisciComponenteDistintaRigaOrdineContoLavoro_Dati")

                            'AGGIORNO L'IMPEGNO IN MAGAZZINO PER IL CONTO LAVORO ESTERNO
                            If Not objFunzioniMagazzino.AggiornaGiacenzaProdotto(DBdata, DBdataTran, CodiceMagazzino, objItemDettaglioRiga.Prodotto, QtaNecessaria * objItemDettaglioRiga.Quantita, FunzioniMagazzino.TipologiaGiacenza.ImpegnataPerContoLavoro, False, 0) Then Throw New Exception("er_AggiornaGiacenzaProdotto")

                            ' The commitment is recorded on the child detail row, not on the
                            ' request's detail row.
                            If Not objFunzioniCommessa.AggiornaQuantitaDettaglioRigaCommessa(DBdata, DBdataTran, objItemDettaglioRiga.Chiave, FunzioniCommessa.TipoQuantitaInCommessa.ImpegnataPerContoLavoro, QtaNecessaria * objItemDettaglioRiga.Quantita) Then Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa")
                            Sequenza += 1

                        Next
                    Next
                End If

                If Not CommessaPresente Then
                    'SONO PEZZI NON DI COMMESSA

                    Dim CodiceDistintaBaseDaElaborare As String = objProdottoOrigine.Codice
                    If (objProdottoOrigine.DistintaBase & "").Trim <> "" Then
                        CodiceDistintaBaseDaElaborare = objProdottoOrigine.DistintaBase
                    End If

                    Dim Sequenza As Integer = 1
                    ' Children are retrieved on dbDataRead, passing the order date, the order
                    ' line's production line and 1.
                    Dim elencoComponenti As ArrayList = objFunzioniDistintaBase.RecuperaFigli(dbDataRead, CodiceDistintaBaseDaElaborare, objRigaOrdineContoLavoro.DataOrdine, objRigaOrdineContoLavoro.LineaProduzione, 1D, False)
                    For Each objItem As FunzioniDistintaBase.DistintaBase In elencoComponenti
                        ' Each child is handed to the overload along with the origin quantity and
                        ' its coefficient, recovery flag and running sequence. That overload
                        ' decides the component quantity and warehouse.
                        If Not InserisciComponenteDistintaRigaOrdineContoLav(dbDataRead, DBdata, DBdataTran, objRigaOrdineContoLavoro, objItem.Codice, objItem.Coefficiente, objProdottoOrigine, Sequenza, CDec(QuantitaNecessaria),
                                                                             MagazzinoForzato, DataConsegna, LineaProduzione,
                                                                             objItem.Recupero, objMagazzinoEsterno) Then Throw New Exception("er_InserisciComponenteDistintaRigaOrdineContoLavoro")
                        Sequenza += 1
                    Next
                End If

            End If
            ' Reached only after every row and stock update succeeded; committing is left to the
            ' caller that owns DBdataTran.
            Return True

        Catch ex As Exception
            ' The exception is logged with the user and not rethrown, so callers learn of failure
            ' only through the False result.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A self-contained entry point for adding one component. It opens its own connections and
    ''' transaction, loads the line and origin product, and resolves the supplier warehouse. It then
    ''' delegates to the overload that takes connections and commits only when that overload returns
    ''' True.
    ''' </summary>
    Public Function InserisciComponenteDistintaRigaOrdineContoLav(ByVal ChiaveOrdine As Integer, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceComponente As String, ByVal Coefficiente As Decimal, ByVal CodiceProdotto As String, ByVal sequenza As Integer, ByVal QuantitaOrigine As Decimal,
                                                      ByVal MagazzinoImpegnoForzato As String, ByVal DataScadenzaImpegno As Integer, ByVal LineaProduzione As String,
                                                     ByVal Recupero As Boolean) As Boolean


        ' DBdata carries the transaction for all writes, while DBdataRead serves reads made
        ' outside it. Both use Login.DBAziendaString.
        Dim DBdata As New Odbc.OdbcConnection
        Dim Dbtran As Odbc.OdbcTransaction = Nothing
        Dim DBdataRead As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' Dbtran stays Nothing if opening the connection fails, which the rollback guard below
            ' relies on.
            Dbtran = DBdata.BeginTransaction

            DBdataRead.ConnectionString = Login.DBAziendaString
            DBdataRead.Open()

            ' Unlike the first function, the line is read on the non-transactional connection.
            Dim objRigaOrdineContoLavoro As RigaOrdineContoLavoro = RecuperaRigaOrdineContoLavoro(DBdataRead, ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If objRigaOrdineContoLavoro.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & ChiaveRigaOrdine)
            'RECUPERO IL PRODOTTO ORIGINE
            Dim objFunzioniProdotti As FunzioniProdotti = New FunzioniProdotti(Login)
            Dim objProdottoOrigine As FunzioniProdotti.Prodotto = objFunzioniProdotti.PrelevaProdotto(DBdata, Dbtran, CodiceProdotto, False, False)
            If ((objProdottoOrigine.Codice & "").Trim = "") Then Throw New Exception("er_PrelevaProdotto")


            'TROVO IL CODICE DI MAGAZZINO RELATIVO AL FORNITORE DI TERZISMO
            Dim objFunzioniMagazzino As FunzioniMagazzino = New FunzioniMagazzino(Login)
            ' The supplier warehouse is resolved the same way as in the first function, but here
            ' inside the new transaction.
            Dim CodMagEst As String = objFunzioniMagazzino.CreaNuovoMagazzinoEsterno(DBdata, Dbtran, objRigaOrdineContoLavoro.Fornitore)
            If ((CodMagEst & "").Trim = "") Then Throw New Exception("er_CreaNuovoMagazzinoEsterno_" & objRigaOrdineContoLavoro.Fornitore)

            Dim objMagazzinoEsterno As FunzioniMagazzino.Magazzino = objFunzioniMagazzino.RecuperaInformazioniMazzino(DBdata, Dbtran, CodMagEst)
            If ((objMagazzinoEsterno.Codice & "").Trim = "") Then Throw New Exception("er_RecuperaInformazioniMazzino_" & CodMagEst)

            If Not InserisciComponenteDistintaRigaOrdineContoLav(DBdataRead, DBdata, Dbtran, objRigaOrdineContoLavoro, CodiceComponente, Coefficiente, objProdottoOrigine, sequenza, QuantitaOrigine,
                                                                 MagazzinoImpegnoForzato, DataScadenzaImpegno, LineaProduzione,
                                                                 Recupero, objMagazzinoEsterno) Then Throw New Exception("er_InserisciComponenteDistintaRigaOrdineContoLavoro")
            ' The commit happens only after the delegated insertion reported success.
            Dbtran.Commit()

            DBdata.Close()
            DBdataRead.Close()
            Return True
        Catch ex As Exception
            ' Rollback runs only when a transaction was actually begun, so a failure to connect
            ' does not raise a second error here.
            If Dbtran IsNot Nothing Then Dbtran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' A State of 0 is ConnectionState.Closed. Either connection left open is closed here,
            ' and on success both are already closed.
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If

            If DBdataRead.State <> 0 Then
                DBdataRead.Close()
            End If
        End Try
    End Function


End Class
