' Closes a job order (commessa) by posting its output to the warehouse, and reopens one inside its
' own transactions. The closing method works in one of two modes. In the Commessa mode it builds a
' production order from the first job row and fills its bill of materials from the row details. It
' then records a work-time entry, posts the production deposit and closes the job. In the Stazioni
' mode it deposits given quantities per job detail and closes the job once no station has residual
' quantity. The reopening method opens the connections and transactions, hands them to an overload
' and commits or rolls back.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan
Imports System.Math

Partial Public Class FunzioniCommessa

#Region "Variabili Locali"

#End Region

#Region "Chiusure Commessa"

    ''' <summary>
    ''' Writes run on DBData inside DBDataTran, and most lookups use DBDataRead outside it. Every
    ''' failed step throws an error code, which is logged and turned into False. This method never
    ''' commits or rolls back, so the caller must roll back DBDataTran when False comes back. A
    ''' ModChiusura value other than the two handled here does nothing and still returns True.
    ''' </summary>
    Public Function ChiudiCommessaConVersamentiMagazzino(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String, ByVal DataChiusura As Integer, ByVal ModChiusura As ModalitaChiusura, ByVal ImpiantoStoccaggio As String, ByVal HashQtaStazioni As Hashtable) As Boolean


        Try

            Dim Fun As New FunzioniOrdiniProduzione(Login)
            Dim FunMag As New FunzioniMagazzino(Login)
            Dim FunAn As New FunzioniAnagrafiche(Login)
            Dim FunPrd As New FunzioniProdotti(Login)
            Dim FunRich As New FunzioniRichieste(Login)

            Dim MagazzinoPrincipale As String = ""

            ' Concatenating with "" turns a missing value into an empty string before Trim, so an
            ' absent or blank parameter both leave MagazzinoPrincipale empty and fail below.
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") AndAlso (Login.ParametriAziendali("MAGAZZINOPRINCIPALE") & "").trim <> "" Then
                MagazzinoPrincipale = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
            End If

            If (MagazzinoPrincipale & "").Trim = "" Then
                Throw New Exception("er_MAGAZZINOPRINCIPALE")
            End If

            ' An empty Codice on the returned warehouse is how a missing warehouse is detected.
            ' Magaz is the destination of the production order and of the Stazioni movements.
            Dim Magaz As FunzioniMagazzino.Magazzino = FunMag.RecuperaInformazioniMazzino(DBDataRead, MagazzinoPrincipale)

            If (Magaz.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaInformazioniMazzino_" & MagazzinoPrincipale)
            End If

            Select Case ModChiusura

                Case ModalitaChiusura.Commessa

                    Dim ConfMag As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", True)
                    ' The header is read inside the transaction. Its TipoElemento and
                    ' CodiceElemento later choose the customer-specific picking warehouse.
                    Dim TestataC As TestataCommessa = RecuperaTestataCommessa(DBData, DBDataTran, (CodiceCommessa & "").Trim, False)

                    If (TestataC.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaTestataCommessa_" & (CodiceCommessa & "").Trim)
                    End If

                    Dim ElencoRigheCommessa As ArrayList = RecuperaRigheCommessa(DBData, DBDataTran, CodiceCommessa, False)

                    If ElencoRigheCommessa Is Nothing OrElse ElencoRigheCommessa.Count = 0 Then
                        Throw New Exception("er_RecuperaRigheCommessa_" & CodiceCommessa)
                    End If

                    ' Only the first job row is turned into a production order. Any further rows
                    ' are not read in this mode.
                    Dim RigaCommessa As RigaCommessa = ElencoRigheCommessa(0)
                    Dim Prodotto As FunzioniProdotti.Prodotto = FunPrd.PrelevaProdotto(DBDataRead, RigaCommessa.CodiceProdotto, False, False)

                    If (Prodotto.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto_" & RigaCommessa.CodiceProdotto)
                    End If

                    Dim ImpStoccaggio As FunzioniAnagrafiche.ImpiantoProduzione = FunAn.RecuperaImpiantoProduzione(DBDataRead, ImpiantoStoccaggio)

                    If (ImpStoccaggio.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaImpiantoProduzione_" & ImpiantoStoccaggio)
                    End If

                    If (ImpStoccaggio.LineaProduzione & "").Trim = "" Then
                        Throw New Exception("er_LineaProduzioneImpianto_" & ImpStoccaggio.Codice)
                    End If

                    ' LineaProduzione can hold several comma-separated codes, and only the first
                    ' is used. For example "L01,L02" gives "L01".
                    Dim CodiceLineaProd As String = (ImpStoccaggio.LineaProduzione & "").Trim.Split(",")(0)
                    Dim LineaProd As FunzioniAnagrafiche.LineaProduzione = FunAn.RecuperaLineaProduzione(DBDataRead, CodiceLineaProd)

                    If (LineaProd.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaLineaProduzione_" & CodiceLineaProd)
                    End If

                    ' Registers internal production on the chosen line as a supply source for the
                    ' finished product before the order is created on that line.
                    If Not FunPrd.InserisciApprovvigionamentoProdottoDaCommessa(DBData, DBDataTran, Prodotto.Codice, FunzioniProdotti.TipologiaApprovigionamentoProdotto.ProduzioneInterna, "", (LineaProd.Codice & "").Trim) Then
                        Throw New Exception("er_InserisciApprovvigionamentoProdottoDaCommessa_" & Prodotto.Codice)
                    End If

                    Dim DataInizioApp As Integer = 0
                    Dim DataFineApp As Integer = 0

                    ' DataInizioApp and DataFineApp start at 0 and are handed to the calculation
                    ' with the closing date and row quantity. Their values then date the order,
                    ' each bill component, the material requests and the plant-configuration
                    ' lookup.
                    If Not Fun.CalcolaDataInizioFineApprovvigionamento(DBData, DBDataTran, (RigaCommessa.CodiceProdotto & "").Trim, DataChiusura, RigaCommessa.Quantita, DataInizioApp, DataFineApp, True) Then
                        Throw New Exception("er_CalcolaDataInizioFineApprovvigionamento")
                    End If

                    ' The order date is today as an eight-digit yyyyMMdd integer, and the order
                    ' deposits into the main warehouse. A key of zero or less means the insert
                    ' failed.
                    Dim chiaveRigaOrdine As Integer = Fun.InserisciRigaOrdineProduzione(DBDataRead, DBData, DBDataTran, RigaCommessa.CodiceProdotto, Integer.Parse(Date.Now.ToString("yyyyMMdd")), Magaz.Codice, RigaCommessa.Quantita, (LineaProd.Codice & "").Trim, (LineaProd.Reparto & "").Trim, DataChiusura, DataInizioApp, DataFineApp, CodiceCommessa, "", FunzioniOrdiniProduzione.TipoNotaRigaOrdineProduzione.Utente, False, True, False, False, False, 0, True)

                    If chiaveRigaOrdine <= 0 Then
                        Throw New Exception("er_InserisciRigaOrdineProduzione_" & RigaCommessa.Chiave)
                    End If

                    ' The order is read back because its number, date and requested delivery date
                    ' are written onto the job row near the end.
                    Dim RigaOrdineProd As FunzioniOrdiniProduzione.OrdineProduzione = Fun.RecuperaRigaOrdineProduzione(DBData, DBDataTran, chiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)

                    If RigaOrdineProd.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & chiaveRigaOrdine)
                    End If

                    Dim ListaFasi As List(Of FunzioniOrdiniProduzione.FasediProduzione) = Fun.RecuperaFasidiProduzioneDaChiaveOrdine(DBData, DBDataTran, RigaOrdineProd.Chiave)

                    If ListaFasi Is Nothing Then
                        Throw New Exception("er_RecuperaFasidiProduzioneDaChiaveOrdine_" & RigaOrdineProd.Chiave)
                    End If

                    ' Only the first phase is used. An empty phase list fails here, either through
                    ' the zero-key check or by throwing.
                    Dim Fase As FunzioniOrdiniProduzione.FasediProduzione = ListaFasi.FirstOrDefault()

                    If Fase.Chiave = 0 Then
                        Throw New Exception("er_FaseDiProduzione_" & RigaOrdineProd.Chiave)
                    End If

                    Dim ListaProgrammi As ArrayList = Fun.RecuperaProgrammaProduzioneDaChiaveFase(DBData, DBDataTran, Fase.Chiave)

                    If ListaProgrammi Is Nothing Then
                        Throw New Exception("er_RecuperaProgrammaProduzioneDaChiaveFase_" & Fase.Chiave)
                    End If

                    Dim Programma As FunzioniOrdiniProduzione.ProgrammaProduzione = Nothing

                    If ListaProgrammi.Count > 0 Then
                        Programma = ListaProgrammi(0)
                    End If

                    ' The first program of the phase is required for the time entry below. An
                    ' empty list also ends in failure.
                    If Programma.Chiave = 0 Then
                        Throw New Exception("er_ProgrammaProduzione_" & Fase.Chiave)
                    End If

                    ' NumeroComponente numbers bill components from 1. ComponentiIns counts them
                    ' only in the detail branch, so in the rework branch it stays 0 and the count
                    ' at the end is not written.
                    Dim NumeroComponente As Integer = 1
                    Dim ComponentiIns As Integer = 0

                    ' The picking-from-job movement type must be configured, or the closing fails
                    ' here before any component is written.
                    Dim DocMovimentoPrelievoDaCommessa As FunzioniMagazzino.CausaliMovimentoMagazzino = FunMag.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.PrelievoDaCommessa)

                    If (DocMovimentoPrelievoDaCommessa.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & FunzioniMagazzino.ComportamentoCausale.PrelievoDaCommessa)
                    End If

                    'Distiinta solo se non è operazione di rilavorazione perchè andrebbe a reperire lo stesso materiale chiamato in causa
                    If LineaProd.OperazioneLinea = FunzioniAnagrafiche.TipoOperazione.Rilavorazione Then

                        ' Rework uses a single component: the finished product itself, at unit
                        ' quantity 1 for the whole row quantity, drawn from the line's own
                        ' warehouse.
                        If Not (Fun.InserisciComponenteDistitaOrdineProd(DBData, DBDataTran, chiaveRigaOrdine, "", NumeroComponente, Prodotto.Codice, Prodotto.Descrizione, LineaProd.MagaOperazione, LineaProd.Codice, "", DataInizioApp, DataInizioApp, 1, Prodotto.UnitaMisura, RigaCommessa.Quantita, 0, 0, "", DataInizioApp.ToString.Substring(0, 4), Utility.WeekOfYear(DataInizioApp), "", False, 0) > 0) Then
                            Throw New Exception("er_InserisciComponenteDistitaOrdineProd")
                        End If

                    Else

                        ' Each detail line of the row becomes one bill component, except the
                        ' ANTICIPI and AGGIUNTIVI pseudo-products and obsolete details, which are
                        ' skipped.
                        Dim ElencoDettagli As ArrayList = RecuperaDettagliRigaCommessa(DBDataRead, CodiceCommessa, RigaCommessa.Chiave, "", True)

                        If ElencoDettagli Is Nothing Then
                            Throw New Exception("er_RecuperaDettagliRigaCommessa_CHIAVERIGA_" & RigaCommessa.Chiave)
                        End If

                        Dim MagazzinoPrelievoDefaultConfigurazioneImpianto As String = ""
                        Dim ProdottoGrezzo As FunzioniProdotti.Prodotto = Nothing
                        Dim OdbQuery As String = ""
                        Dim OdbCmd As OdbcCommand = Nothing
                        Dim ParamPrec As FunzioniProdotti.ParametriControlloQualita = Nothing

                        Dim ProdottoFinito As FunzioniProdotti.Prodotto = Nothing
                        Dim ListApprovigionamenti As ArrayList = Nothing
                        Dim ApprovigionamentoProdotto As FunzioniProdotti.ApprovigionamentoProdotto = Nothing

                        For Each dett As DettaglioRigaCommessa In ElencoDettagli

                            If (dett.Prodotto & "").Trim().ToUpper() = "ANTICIPI" OrElse (dett.Prodotto & "").Trim().ToUpper() = "AGGIUNTIVI" Then
                                Continue For
                            End If

                            If dett.Obsoleto Then
                                Continue For
                            End If

                            ' This read goes through the write transaction, so it also sees
                            ' products written earlier in the same closing.
                            ProdottoGrezzo = FunPrd.PrelevaProdotto(DBData, DBDataTran, dett.Prodotto, False, False)

                            If (ProdottoGrezzo.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaProdotto_" & dett.Prodotto)
                            End If

                            ' The picking warehouse is chosen by precedence. The main warehouse is
                            ' the default, the product's default warehouse overrides it, and a
                            ' plant-configuration row for the job's customer overrides both. For
                            ' example, main MAG1, product default MAG2 and a matching
                            ' configuration MAG3 give MAG3.
                            Dim MagazzinoPrelievo As String = MagazzinoPrincipale

                            If (ProdottoGrezzo.MagazzinoPrelievoDefault & "").Trim <> "" Then
                                MagazzinoPrelievo = ProdottoGrezzo.MagazzinoPrelievoDefault
                            End If

                            MagazzinoPrelievoDefaultConfigurazioneImpianto = ""

                            If (TestataC.TipoElemento & "").Trim = "CLIENTE" AndAlso (TestataC.CodiceElemento & "").Trim <> "" Then
                                ' The query matches configurations for the current company or for
                                ' none, with an empty state, for this customer and product, and
                                ' valid on DataInizioApp. The ? marker is positional and bound to
                                ' the company below. ExecuteScalar yields Nothing when no row
                                ' matches, and & "" makes that an empty string.
                                OdbQuery = "SELECT MAGAZZINO FROM an_confimpmaga WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?)" & " AND (STATO IS NULL OR STATO='')"
                                OdbQuery &= " AND CLIENTE='" & Utility.ValidateString((TestataC.CodiceElemento & "").Trim, TelnoVan.TelnoVan.MatchType.AllDigit) & "'"
                                OdbQuery &= " AND PRODOTTO='" & Utility.ValidateString((ProdottoGrezzo.Codice & "").Trim, TelnoVan.TelnoVan.MatchType.AllDigit) & "'"
                                OdbQuery &= " AND VALIDITADA<=" & DataInizioApp & " AND VALIDITAA>=" & DataInizioApp
                                OdbCmd = New OdbcCommand(OdbQuery, DBData, DBDataTran)
                                OdbCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                                MagazzinoPrelievoDefaultConfigurazioneImpianto = OdbCmd.ExecuteScalar & ""
                            End If

                            If (MagazzinoPrelievoDefaultConfigurazioneImpianto & "").Trim <> "" Then
                                MagazzinoPrelievo = MagazzinoPrelievoDefaultConfigurazioneImpianto
                            End If


                            ' If the component has supply sources, the first one's production line
                            ' receives a material request tied to this production order, dated
                            ' DataInizioApp.
                            ListApprovigionamenti = FunPrd.RecuperaApprovigionamentiProdotto(DBDataRead, dett.Prodotto)

                            If ListApprovigionamenti.Count > 0 Then
                                ApprovigionamentoProdotto = ListApprovigionamenti(0)
                                If Not FunRich.InserisciRichiestaPerOrdineProduzione(DBData, DBDataTran, dett.Prodotto, ProdottoGrezzo.UnitaMisura, dett.Quantita, chiaveRigaOrdine, "", ApprovigionamentoProdotto.LineaProduzione, DataInizioApp) > 0 Then
                                    Throw New Exception("er_InserisciRichiestaPerOrdineProduzione")
                                End If
                            End If

                            ' The same product code is read again on the read connection, and the
                            ' closing fails if it is not visible there.
                            ProdottoFinito = FunPrd.PrelevaProdotto(DBDataRead, dett.Prodotto, False, False)

                            If (ProdottoFinito.Codice & "").Trim = "" Then
                                Throw New Exception("er_PrelevaProdotto_" & dett.Prodotto)
                            End If

                            ' This is the quantity per unit of finished product. A detail of 20 on
                            ' a row of 5 gives 4. A row quantity of 0 throws here, so the method
                            ' returns False.
                            Dim QtaUnitaria As Decimal = dett.Quantita / RigaCommessa.Quantita

                            ' The component keeps the detail's key and recovery flag, so the bill
                            ' line stays tied to its job detail.
                            Dim CompDistinta As Integer = Fun.InserisciComponenteDistitaOrdineProd(DBData, DBDataTran, chiaveRigaOrdine, "", NumeroComponente, dett.Prodotto, ProdottoGrezzo.Descrizione, MagazzinoPrelievo, LineaProd.Codice, "", DataInizioApp, DataInizioApp, QtaUnitaria, ProdottoGrezzo.UnitaMisura, dett.Quantita, 0, 0, "", DataInizioApp.ToString.Substring(0, 4), Utility.WeekOfYear(DataInizioApp), "", dett.Recupero, dett.Chiave)

                            If CompDistinta <= 0 Then
                                Throw New Exception("er_InserisciComponenteDistitaOrdineProd")
                            End If

                            'Aggiorno la quantità associata al dettaglio di commessa prima di sottrarla
                            If dett.QuantitaInCommessa > 0 Then

                                ' The detail's committed job quantity is recorded as reserved for
                                ' production before the component is consumed.
                                If Not Me.AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, dett.Chiave, TipoQuantitaInCommessa.ImpegnataPerProduzione, dett.QuantitaInCommessa) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & dett.Chiave)
                                End If

                            End If

                            ComponentiIns += 1
                            NumeroComponente += 1

                        Next

                    End If

                    ' The component count is stored on the order row (dt_ordprz, CHIAVE = order
                    ' key). SetFlag must report exactly one row, or the closing fails.
                    If ComponentiIns > 0 Then
                        Dim ListaCampi As New Specialized.StringCollection
                        ListaCampi.Add("CHIAVE=" & chiaveRigaOrdine)

                        If Utility.SetFlag(DBData, DBDataTran, "dt_ordprz", ComponentiIns, "NUMCOMPONENTIDISTINTA", ListaCampi) <> 1 Then
                            Throw New Exception("er_NUMCOMPONENTIDISTINTA")
                        End If

                    End If

                    ' The time entry starts now and lasts the plant's default minutes, with
                    ' negatives clamped to 0. A default of 15 gives a 15-minute span, while -5
                    ' gives a zero-length one.
                    Dim DataInizio As DateTime = Date.Now()
                    Dim DataFine As DateTime = DataInizio.AddMinutes(Math.Max(ImpStoccaggio.MinRilevazioneDefault, 0))

                    Dim ChiaveDatiLavorazione As Integer = Fun.InserisciRilevazioneOre(DBData, DBDataTran, chiaveRigaOrdine, Fase.Chiave, Programma.Chiave, RigaCommessa.CodiceProdotto, DataInizio, DataFine, "", ImpStoccaggio.Codice, "", 0, 0, 0, 0, LineaProd.Codice, LineaProd.Reparto, 0, CodiceCommessa, False, False, False)
                    If ChiaveDatiLavorazione <= 0 Then
                        Throw New Exception("er_InserisciRilevazioneOre")
                    End If

                    ' The entry is completed with the whole row quantity as good output and a
                    ' weight of product weight times quantity. For example, 2.5 × 10 gives 25.
                    If Not Fun.ModificaRilevazioneOreConDifettositaEPause(DBDataRead, DBData, DBDataTran, ChiaveDatiLavorazione, DataInizio, DataFine, 0, "", RigaCommessa.Quantita, 0, 0, "", 0, False, False, False, (Prodotto.Peso * RigaCommessa.Quantita)) Then
                        Throw New Exception("er_ModificaRilevazioneOreConDifettositaEPause_" & ChiaveDatiLavorazione)
                    End If

                    'Inserisco il versamento in magazzino
                    If Not Fun.InserisciVersamentoProduzione(DBData, DBDataTran, ChiaveDatiLavorazione, RigaCommessa.Quantita, 0, 0, New Hashtable, New Hashtable, True, True, True, False, True, Nothing) > 0 Then
                        Throw New Exception("er_InserisciVersamentoProduzione_" & ChiaveDatiLavorazione)
                    End If

                    ' Links the job row to the new production order by key, number, date and
                    ' requested delivery date, marked as a production order.
                    If Not Me.ModificaCampiDescrittiviRigaCommessa(DBData, DBDataTran, RigaCommessa.Chiave, RigaOrdineProd.DataConsegnaRichiesta, RigaOrdineProd.Chiave, TipoOrdine.Ordine_Produzione, RigaOrdineProd.NumeroOrdine, RigaOrdineProd.DataOrdine, "", "") Then
                        Throw New Exception("er_ModificaCampiDescrittiviRigaCommessa_" & RigaCommessa.Chiave)
                    End If

                    ' Closing happens last, only after the order, components, time entry and
                    ' deposit were all written without error.
                    If Not ChiudiCommessa(DBData, DBDataTran, CodiceCommessa, DataChiusura) Then
                        Throw New Exception("er_ChiudiCommessa_" & CodiceCommessa)
                    End If


                Case ModalitaChiusura.Stazioni

                    ' HashQtaStazioni maps a job-detail key to the quantity to deposit. When it is
                    ' Nothing this mode does nothing and still returns True.
                    If Not HashQtaStazioni Is Nothing Then

                        Dim DettaglioRigaCommessa As DettaglioRigaCommessa = Nothing
                        Dim Prodotto As FunzioniProdotti.Prodotto = Nothing
                        Dim DocMovimentoVersamentoComp As FunzioniMagazzino.CausaliMovimentoMagazzino = FunMag.RecuperaCausaleMovimentoDaComportamentoCausale(DBDataRead, FunzioniMagazzino.ComportamentoCausale.VersamentoDaCommessa)

                        If (DocMovimentoVersamentoComp.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & FunzioniMagazzino.ComportamentoCausale.VersamentoDaCommessa)
                        End If


                        For Each CoppiaKeyValue As DictionaryEntry In HashQtaStazioni

                            ' Entries with a key or quantity of zero or less are skipped silently.
                            If CoppiaKeyValue.Key > 0 AndAlso CoppiaKeyValue.Value > 0 Then
                                DettaglioRigaCommessa = RecuperaDettaglioRigaCommessa(DBData, DBDataTran, CoppiaKeyValue.Key)

                                If DettaglioRigaCommessa.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaDettaglioRigaCommessa_" & CoppiaKeyValue.Key)
                                End If

                                Prodotto = FunPrd.PrelevaProdotto(DBDataRead, DettaglioRigaCommessa.Prodotto, False, False)

                                If (Prodotto.Codice & "").Trim = "" Then
                                    Throw New Exception("er_PrelevaProdotto_" & DettaglioRigaCommessa.Prodotto)
                                End If

                                ' Each deposit is a movement into the main warehouse at its
                                ' default shipping location. It uses the from-job deposit movement
                                ' type, is dated DataChiusura and is linked to the job and the
                                ' detail.
                                If Not FunMag.InserisciMovimentoMagazzino(DBData, DBDataTran, Magaz,
                                                                            DettaglioRigaCommessa.Prodotto,
                                                                            DocMovimentoVersamentoComp,
                                                                            DettaglioRigaCommessa.UnitaMisura, CoppiaKeyValue.Value, 0, DataChiusura,
                                                                            "", "", "0", DettaglioRigaCommessa.Chiave, 0, 0, "",
                                                                            0, TipoDDT.Nessuno, 0, 0, "", 0, TipoOrdine.Nessuno,
                                                                            0, 0, TipoFattura.Nessuna, "", 0,
                                                                            DettaglioRigaCommessa.CodiceCommessa, DettaglioRigaCommessa.Chiave, 0,
                                                                            Prodotto.VoceDiCosto, 0, 0, 0, 0, "", "", Magaz.UbicazioneDefaultSpedizione, 0) > 0 Then
                                    Throw New Exception("er_InserisciMovimentoMagazzinoConComportamentoCausale_" & DettaglioRigaCommessa.Prodotto & "_" & CoppiaKeyValue.Value)
                                End If

                                'Scarico la quantità versata dalla commessa
                                If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, DettaglioRigaCommessa.Chiave, TipoQuantitaInCommessa.InCommessa, -CoppiaKeyValue.Value) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & DettaglioRigaCommessa.Chiave)
                                End If

                                ' With the subtraction above, a deposit of 3 lowers the in-job
                                ' quantity by 3 and raises both the used and inherited quantities
                                ' by 3.
                                If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, DettaglioRigaCommessa.Chiave, TipoQuantitaInCommessa.Utilizzata, CoppiaKeyValue.Value) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & DettaglioRigaCommessa.Chiave)
                                End If

                                If Not AggiornaQuantitaDettaglioRigaCommessa(DBData, DBDataTran, DettaglioRigaCommessa.Chiave, TipoQuantitaInCommessa.Ereditata, CoppiaKeyValue.Value) Then
                                    Throw New Exception("er_AggiornaQuantitaDettaglioRigaCommessa_" & DettaglioRigaCommessa.Chiave)
                                End If

                            End If

                        Next

                        ' Every station of the job is checked, including those not in the
                        ' hashtable, to decide whether the whole job can be closed.
                        Dim elencoStazioni As ArrayList = RecuperaListaStazioniCommessa(DBData, DBDataTran, CodiceCommessa)

                        If elencoStazioni Is Nothing Then
                            Throw New Exception("er_RecuperaListaStazioniCommessa_" & CodiceCommessa)
                        End If

                        Dim ProdottiSuperano As Boolean = False

                        For Each DettaglioRigaCommessa In elencoStazioni

                            ' One station with residual quantity above zero keeps the job open,
                            ' and the loop stops at the first one found.
                            If CalcolaQtaResidueSuDettaglioRigaCommessa(DettaglioRigaCommessa) > 0 Then
                                ProdottiSuperano = True
                                Exit For
                            End If

                        Next

                        ' When no station has residual quantity, including when the list is empty,
                        ' the job is closed with DataChiusura.
                        If Not ProdottiSuperano Then
                            'Si chiude la commessa
                            If Not ChiudiCommessa(DBData, DBDataTran, CodiceCommessa, DataChiusura) Then
                                Throw New Exception("er_ChiudiCommessa_" & CodiceCommessa)
                            End If
                        End If

                    End If

            End Select

            Return True

        Catch ex As Exception
            ' Only logging happens here. Undoing the partial writes is left to whoever owns
            ' DBDataTran.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Works as a self-contained entry point around the overload that takes open connections. It
    ''' opens a read connection and two write connections, each write connection with its own
    ''' transaction, and commits both only when the overload succeeds.
    ''' </summary>
    Public Function RiapriCommessaConVersamentiMagazzino(ByVal CodiceCommessa As String, ByVal ModChiusura As ModalitaChiusura, Optional ByVal ChiaveMovimento As Integer = 0) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataMag As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBDataTranMag As OdbcTransaction = Nothing

        Try

            ' All three connections use the same company database. Reads stay outside the
            ' transactions, and warehouse writes get a transaction separate from the main one.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataRead.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()

            DBDataMag.ConnectionString = Login.DBAziendaString
            DBDataMag.Open()

            DBDataTran = DBData.BeginTransaction
            DBDataTranMag = DBDataMag.BeginTransaction

            ' The error code carries the job, mode and movement key, so the log shows which
            ' reopening failed.
            If Not Me.RiapriCommessaConVersamentiMagazzino(DBDataRead, DBData, DBDataTran, DBDataMag, DBDataTranMag, CodiceCommessa, ModChiusura, ChiaveMovimento) Then
                Throw New Exception("er_RiapriCommessaConVersamentiMagazzino_" & CodiceCommessa & "_" & ModChiusura & "_" & ChiaveMovimento)
            End If

            ' DBDataTran is cleared right after its commit, so a later failure in this block does
            ' not try to roll back an already committed transaction.
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBDataTranMag.Commit()

            DBData.Close()
            DBDataMag.Close()
            DBDataRead.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Each transaction is rolled back only if it is still set, so a failure while opening
            ' the connections skips the rollbacks.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBDataTranMag IsNot Nothing Then DBDataTranMag.Rollback()
            Return False
        Finally
            ' Runs on both success and failure and closes only connections left open. After a
            ' successful run they are already closed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataMag.State <> ConnectionState.Closed Then DBDataMag.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try

    End Function


#End Region

End Class
