' Confirms a supplier delivery note (DDT) that was staged as imported text rows. Each staged row
' becomes an in-transit supplier DDT row, tied to its purchase or subcontracting order line when
' the import type needs one, and traceable products get lot data attached. For subcontractor
' receipts the code also records withdrawals of the traceable bill-of-materials components from
' the supplier's external warehouse, using the lot headers listed on the row or a fictitious lot
' for any remainder. Every write goes through the caller's connection and transaction, and the
' staged rows are deleted only after all of them were processed. The two functions at the end
' return the supplier's open order lines on a connection they open themselves or on one the caller
' supplies.
Imports PWKernel
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports Siberix.ReportWriter.RTFWriter
Imports TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports PWKernel.FunzioniAnagrafiche

Namespace Global.PWKernel
Partial Public Class FunzioniDDTFornitore

    ''' <summary>
    ''' Returns True on success. Any exception is logged and turns into False, and nothing is rolled
    ''' back here, so rows already written stay pending in DBdataTran and the caller decides whether
    ''' to commit. DBdataRead serves the causale lookup and the withdrawal inserts; DBdata with
    ''' DBdataTran serves every other read and write.
    ''' </summary>
    Public Function ImportRigheTXT_Conferma(ByRef DBdataRead As OdbcConnection, ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal Fornitore As String, ByVal Causale As String, ByVal Tipo As TipoImportTXT, ByVal InsAutoInfoLottoDaNumDDT As Boolean) As Boolean
        Try
            Dim Articoli As New FunzioniProdotti(Login)
            Dim AnagraficheCliFor As New FunzioniAnagrafiche(Login)
            Dim ControlloQualita As New FunzioniControlloQualita(Login)
            Dim OrdiniAcquisto As New FunzioniOrdiniAcquisto(Login)
            Dim OrdiniContiLavoro As New FunzioniOrdiniContoLavoro(Login)

            ' An empty or missing Codice means the causale was not found, and the whole
            ' confirmation stops before any row is written.
            Dim CausaleInterna As CausaleAcquisto = AnagraficheCliFor.RecuperaCausaleAcquisto(DBdataRead, Causale)
            If If(CausaleInterna.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaCausaleAcquisto_" & Causale)

            ' The causale's default warehouse wins; otherwise the company parameter
            ' MAGAZZINOPRINCIPALE is used when present and non-empty. With neither, the import
            ' fails.
            Dim Magazzino As String = ""
            If If(CausaleInterna.MagazzinoDefault, "").Trim <> "" Then
                Magazzino = CausaleInterna.MagazzinoDefault
            Else
                If Login.ParametriAziendali.ContainsKey("MAGAZZINOPRINCIPALE") Then If Login.ParametriAziendali("MAGAZZINOPRINCIPALE") <> "" Then Magazzino = Login.ParametriAziendali("MAGAZZINOPRINCIPALE")
            End If
            If Magazzino = "" Then Throw New Exception("er_MAGA_Causale_" & Causale)

            ' An external warehouse for the supplier is needed for supplier returns (either return
            ' causale type), subcontractor receipts and supplier receipts, so it stays empty only
            ' for other causali under the NoOrdine type.
            Dim MagazzinoFornCliCoinvolto As String = ""
            ' By De Morgan, Not (A<>X And B<>Y And Tipo<>T) means the causale is one of the two
            ' return types or Tipo is RicezioneTerzista.
            If Not (CausaleInterna.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoFornitore AndAlso
            CausaleInterna.TipoCausale <> FunzioniAnagrafiche.TipoCausaleAcquisto.RicezioneResoForFatt AndAlso
            Tipo <> TipoImportTXT.RicezioneTerzista) OrElse
            Tipo = TipoImportTXT.RicezioneFornitore Then
                Dim Magazzini As New FunzioniMagazzino(Login)
                MagazzinoFornCliCoinvolto = Magazzini.CreaNuovoMagazzinoEsterno(Fornitore)
                If If(MagazzinoFornCliCoinvolto, "").Trim = "" Then Throw New Exception("er_RecuperaMazzinoDaElementoAssociato_" & Fornitore)
            End If

            ' Staged rows are keyed by DDT number, supplier, current user and import type; the
            ' same key deletes them once the loop has finished.
            Dim RigheTxt As ArrayList = RecuperaRigheImportTXT(DBdata, DBdataTran, NumeroDDT, Fornitore, Login.Utente, Tipo)

            For Each RigaTXT As RigaImportTXT In RigheTxt

                Dim CodiceArticolo As String = RigaTXT.CodiceProdotto
                Dim UMart As String = RigaTXT.UM
                ' An empty UM marks a row whose unit could not be prepared. The product's own unit
                ' is used instead, then NR if that is blank too, and an unknown product code
                ' aborts the import.
                If UMart = "" Then ' errore di conversione nella preparazione delle istruzini di import
                    Dim articolo As FunzioniProdotti.Prodotto = Articoli.PrelevaProdotto(DBdata, DBdataTran, CodiceArticolo, False, False)
                    If If(articolo.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto_" & CodiceArticolo)
                    If UMart = "" Then UMart = articolo.UnitaMisura
                    If UMart = "" Then UMart = "NR"
                End If
                Dim QtaArt As Decimal = RigaTXT.Quantita

                ' RecuperaDescrizioneProdotto signals failure with the literal er_description
                ' rather than an exception, so that value has to be checked explicitly.
                Dim descrizione As String = Articoli.RecuperaDescrizioneProdotto(DBdata, DBdataTran, CodiceArticolo, Fornitore, FunzioniProdotti.TipoDesc.CicloPassivo)
                If descrizione = "er_description" Then Throw New Exception("er_RecuperaDescrizioneProdotto_" & CodiceArticolo & "_" & Fornitore & "_Passivo_Generica")

                ' These order fields stay at zero or empty for the NoOrdine type, which links the
                ' DDT row to no order line.
                Dim TipoOrdine As TelnoVan.TelnoVan.TipoOrdine = 0
                Dim ChiaveOrdine As Integer = 0
                Dim ChiaveRigaOrdine As Integer = 0
                Dim MagazzinoRiga As String = ""
                Dim Quantita As Decimal = 0
                Dim DataOrdine As Integer = 0
                Dim KitOrd As Integer = 0
                Dim Prezzo As Decimal = 0
                Dim StatoConferma As StatoConfermaPrezzo = 0
                Dim Valuta As String = ""
                Dim DataConsegnaConf As Integer = 0
                Dim DataConsegnaRich As Integer = 0
                Dim DataAppr As Integer = 0

                Dim TipoLottoDaRigaOrdine As FunzioniControlloQualita.TipoLotto = FunzioniControlloQualita.TipoLotto.NessunOrdine

                Dim TipoRiferimentoDaOrigine As FunzioniControlloQualita.TipoRiferimentoOrigineLotto = FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno
                ' Subcontracting receipts read the conto lavoro order line named by the staged
                ' row. A key of zero or less means the line is missing and the import aborts.
                ' KitOrd is forced to 0 because no kit key is copied from this kind of line.
                If Tipo = TipoImportTXT.RicezioneTerzista Then
                    TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                    TipoLottoDaRigaOrdine = FunzioniControlloQualita.TipoLotto.ContoLavoro
                    TipoRiferimentoDaOrigine = FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineTerzista
                    Dim RigaOC As FunzioniOrdiniContoLavoro.RigaOrdineContoLavoro = OrdiniContiLavoro.RecuperaRigaOrdineContoLavoro(DBdata, DBdataTran, RigaTXT.ChiaveRigaOrdine, False, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If RigaOC.Chiave > 0 Then
                        ChiaveOrdine = RigaOC.ChiaveOrdine
                        ChiaveRigaOrdine = RigaOC.Chiave
                        MagazzinoRiga = RigaOC.Magazzino
                        Quantita = RigaOC.Quantita
                        DataOrdine = RigaOC.DataOrdine
                        KitOrd = 0
                        Prezzo = RigaOC.Prezzo
                        StatoConferma = RigaOC.ConfermaPrz
                        Valuta = RigaOC.Valuta
                        DataConsegnaConf = RigaOC.DataConsegnaConfermata
                        DataConsegnaRich = RigaOC.DataConsegnaRichiesta
                        DataAppr = RigaOC.DataAppr
                    Else
                        Throw New Exception("er_RecuperaRigaOrdineContoLavoro_" & RigaTXT.ChiaveRigaOrdine)
                    End If
                ElseIf Tipo = TipoImportTXT.RicezioneFornitore Then
                    TipoOrdine = TelnoVan.TelnoVan.TipoOrdine.OrdineAcquisto
                    TipoLottoDaRigaOrdine = FunzioniControlloQualita.TipoLotto.Acquisto
                    TipoRiferimentoDaOrigine = FunzioniControlloQualita.TipoRiferimentoOrigineLotto.DDTFornitore
                    Dim RigaOA As FunzioniOrdiniAcquisto.RigaOrdineAcquisto = OrdiniAcquisto.RecuperaRigaOrdineAcquisto(DBdata, DBdataTran, RigaTXT.ChiaveRigaOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    If RigaOA.Chiave > 0 Then
                        ChiaveOrdine = RigaOA.ChiaveOrdine
                        KitOrd = RigaOA.KKit
                        ChiaveRigaOrdine = RigaOA.Chiave
                        MagazzinoRiga = RigaOA.Magazzino
                        Quantita = RigaOA.Quantita
                        DataOrdine = RigaOA.DataOrdine
                        Prezzo = RigaOA.Prezzo
                        StatoConferma = RigaOA.ConfermaPrz
                        Valuta = RigaOA.Valuta
                        DataConsegnaConf = RigaOA.DataConsegnaConfermata
                        DataConsegnaRich = RigaOA.DataConsegnaRichiesta
                        DataAppr = RigaOA.DataAppr
                    Else
                        Throw New Exception("er_RecuperaRigaOrdineAcquisto_" & RigaTXT.ChiaveRigaOrdine)
                    End If
                End If

                Dim MovimentoIniziato As Boolean = False
                ' Price, price-confirmation state, currency and delivery dates come from the order
                ' line, so for NoOrdine the row is written with zero price and no dates.
                Dim ChiaveRigaDDTFornInTransito As Integer = InserisciRigaDDTFornitoreInTransito(DBdata, DBdataTran, NumeroDDT, DataDDT, Fornitore, CausaleInterna.Codice, MagazzinoFornCliCoinvolto, Magazzino, CodiceArticolo, UMart, QtaArt, Prezzo, StatoConferma, Valuta,
                                                                                                ChiaveOrdine, TipoOrdine, RigaTXT.ChiaveRigaOrdine, "", descrizione, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale, "", False, "", KitOrd, DataConsegnaRich, DataConsegnaConf, DataAppr, MovimentoIniziato,
                                                                                                FunzioniMagazzino.ComportamentoCausale.NonImpostato, 0, 0, 0, FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare)
                ' A key of zero or less means the in-transit row was not created.
                If ChiaveRigaDDTFornInTransito <= 0 Then Throw New Exception("er_InserisciRigaDDTFornitoreInTransito")

                ' Without an order, a traceable product either takes the DDT number and date as
                ' its lot when InsAutoInfoLottoDaNumDDT is set, or is flagged with a fictitious
                ' lot to be filled in later.
                If Tipo = TipoImportTXT.NoOrdine Then
                    If Articoli.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, CodiceArticolo).Tracciabilita Then
                        If InsAutoInfoLottoDaNumDDT Then
                            If ModificaInfoLotto_RigaDDTFornitoreInTransito(DBdata, DBdataTran, ChiaveRigaDDTFornInTransito, False, NumeroDDT, DataDDT, 0, 0, FunzioniControlloQualita.TipoLotto.NessunOrdine) = False Then Throw New Exception("ER_ModificaInfoLotto_RigaDDTFornitoreInTransito_" & ChiaveRigaDDTFornInTransito)
                        Else
                            If ModificaInfoLotto_RigaDDTFornitoreInTransito(DBdata, DBdataTran, ChiaveRigaDDTFornInTransito, True, "", 0, 0, 0, FunzioniControlloQualita.TipoLotto.Fittizio) = False Then Throw New Exception("er_ModificaRigaDDTFornitoreInTransito")
                        End If
                    End If
                ElseIf Tipo = TipoImportTXT.RicezioneTerzista OrElse
                Tipo = TipoImportTXT.RicezioneFornitore Then
                    Dim parametri As FunzioniProdotti.ParametriControlloQualita = Articoli.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, CodiceArticolo)
                    If parametri.Tracciabilita Then
                        ' The default lot is the DDT number with the DDT date. It is kept whenever
                        ' no origin lot header is found, which is always the case for supplier
                        ' receipts because TestateLotto stays empty for them.
                        Dim LottoInternoCorrente As String = NumeroDDT
                        Dim LottoEsternoDataLottoCorrente As Integer = DataDDT
                        Dim LottoDataScadenzaCorrente As Integer = 0
                        Dim LottoChiaveGiacenzaMagazzino As Integer = 0
                        Dim TestateLotto As New ArrayList
                        If Tipo = TipoImportTXT.RicezioneTerzista Then
                            ' For a subcontractor receipt the lot headers created from the order
                            ' line become the origin. A Nothing result aborts, while an empty list
                            ' keeps the default.
                            TestateLotto = ControlloQualita.RecuperaTestateLottiDaOrigine(DBdata, DBdataTran, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.OrdineTerzista, ChiaveRigaOrdine, ChiaveOrdine)
                            If TestateLotto Is Nothing Then Throw New Exception("er_RecuperaTestateLottiDaOrigine_" & ChiaveRigaOrdine)
                        End If
                        Dim TestatalottoInternoProd As New FunzioniControlloQualita.TestataLotto
                        ' Only the first origin header is used. Its stock record is looked up in
                        ' the receiving warehouse Magazzino, not the external one, and stays 0
                        ' when the lot has no stock there yet.
                        If TestateLotto.Count > 0 Then
                            TestatalottoInternoProd = CType(TestateLotto(0), FunzioniControlloQualita.TestataLotto)
                            If TestatalottoInternoProd.Chiave > 0 Then
                                TipoLottoDaRigaOrdine = TestatalottoInternoProd.TipoLotto
                                LottoInternoCorrente = TestatalottoInternoProd.LottoInterno
                                LottoEsternoDataLottoCorrente = TestatalottoInternoProd.DataLotto
                                LottoDataScadenzaCorrente = TestatalottoInternoProd.DataScadenza
                                Dim GMagazzino As FunzioniControlloQualita.GiacenzaLotto = ControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, TestatalottoInternoProd.Chiave, Magazzino)
                                If GMagazzino.Chiave > 0 Then LottoChiaveGiacenzaMagazzino = GMagazzino.Chiave
                            End If
                        End If
                        If ModificaInfoLotto_RigaDDTFornitoreInTransito(DBdata, DBdataTran, ChiaveRigaDDTFornInTransito, False, LottoInternoCorrente, LottoEsternoDataLottoCorrente, LottoDataScadenzaCorrente, LottoChiaveGiacenzaMagazzino, TipoLottoDaRigaOrdine) = False Then Throw New Exception("er_ModificaRigaDDTFornitoreInTransito")
                    End If

                    If Tipo = TipoImportTXT.RicezioneTerzista Then
                        ' Maps a component product code to an ArrayList of the lot headers listed
                        ' on the staged row for that component, so each component below can find
                        ' its own lots.
                        Dim ChiaveTestateLottiDaOrigineInseriti As New Hashtable
                        If RigaTXT.ChiaviLotti <> "" Then
                            ' ChiaviLotti is a comma-separated list of lot header keys. A
                            ' non-numeric entry makes CInt throw, which ends the whole import with
                            ' False.
                            Dim ChiaviTestateLotti() As String = RigaTXT.ChiaviLotti.Split(",")
                            For i2 As Integer = 0 To ChiaviTestateLotti.Length - 1
                                Dim ChiaveTestata As Integer = CInt(ChiaviTestateLotti(i2))
                                Dim Tlot As FunzioniControlloQualita.TestataLotto = ControlloQualita.RecuperaTestataLotto(DBdata, DBdataTran, ChiaveTestata)
                                If Tlot.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto_" & ChiaveTestata)
                                If ChiaveTestateLottiDaOrigineInseriti.ContainsKey(Tlot.CodiceProdotto) Then
                                    Dim Testate As ArrayList = CType(ChiaveTestateLottiDaOrigineInseriti(Tlot.CodiceProdotto), ArrayList)
                                    Testate.Add(Tlot)
                                    ChiaveTestateLottiDaOrigineInseriti(Tlot.CodiceProdotto) = Testate
                                Else
                                    Dim Testate As New ArrayList
                                    Testate.Add(Tlot)
                                    ChiaveTestateLottiDaOrigineInseriti.Add(Tlot.CodiceProdotto, Testate)
                                End If
                            Next
                        End If

                        ' Every bill-of-materials component of the order line is checked, and only
                        ' traceable ones get withdrawals. A component without quality parameters
                        ' aborts the import.
                        Dim DistinteRiga As ArrayList = OrdiniContiLavoro.RecuperaDistinteRigaOrdineContoLavoro(DBdata, DBdataTran, RigaTXT.ChiaveRigaOrdine, "")
                        For Each distinta As FunzioniOrdiniContoLavoro.DistintaRigaOrdineContoLavoro In DistinteRiga
                            Dim paramArt As FunzioniProdotti.ParametriControlloQualita = Articoli.RecuperaParametriControlloQualitaDaCodiceProdotto(DBdata, DBdataTran, distinta.Prodotto.Trim)
                            If paramArt.Chiave <= 0 Then Throw New Exception("er_RecuperaParametriControlloQualitaDaCodiceProdotto_" & distinta.Prodotto.Trim)
                            If paramArt.Tracciabilita Then
                                Dim ChiaveGiaceLottoMagComp As Integer = 0
                                ' The component quantity is the received quantity times the
                                ' coefficient, for example 10 received with coefficient 2 gives
                                ' 20. For a component other than the received product whose
                                ' technical unit differs from its stock unit, it is multiplied by
                                ' RapportoUnitaMisura, so 20 with ratio 0.5 becomes 10.
                                Dim qtaComponente As Decimal = RigaTXT.Quantita * distinta.Coefficiente

                                Dim articoloDB As FunzioniProdotti.Prodotto = Articoli.PrelevaProdotto(DBdata, DBdataTran, distinta.Prodotto.Trim, False, False)
                                If If(articoloDB.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaProdotto")
                                If articoloDB.Codice <> RigaTXT.CodiceProdotto Then
                                    If articoloDB.UnitaMisuraTecnica <> articoloDB.UnitaMisura Then
                                        qtaComponente = qtaComponente * articoloDB.RapportoUnitaMisura
                                    End If
                                End If

                                If ChiaveTestateLottiDaOrigineInseriti.ContainsKey(distinta.Prodotto.Trim) Then
                                    Dim Testate As ArrayList = CType(ChiaveTestateLottiDaOrigineInseriti(distinta.Prodotto.Trim), ArrayList)
                                    ' Each listed lot gets a stock record in the supplier's
                                    ' external warehouse, created and re-read if absent, before
                                    ' anything is withdrawn from it.
                                    For Each Testata In Testate
                                        If qtaComponente > 0 Then
                                            Dim GiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto = ControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, Testata.Chiave, MagazzinoFornCliCoinvolto)
                                            If GiacenzaLotto.Chiave = 0 Then
                                                Dim ChiavegiacenzaInserita As Integer = ControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, Testata.Chiave, Testata.TipoLotto, Testata.LottoInterno, Testata.LottoEsterno, Testata.CodiceProdotto, MagazzinoFornCliCoinvolto)
                                                If ChiavegiacenzaInserita <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto")
                                                GiacenzaLotto = ControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, ChiavegiacenzaInserita)
                                            End If
                                            ChiaveGiaceLottoMagComp = GiacenzaLotto.Chiave
                                            ' The whole remaining quantity is withdrawn in one
                                            ' prelievo from this lot, so qtaComponente drops to
                                            ' zero and any later lot in the list is skipped by the
                                            ' check above.
                                            Dim qtaDaPrelevare As Decimal = qtaComponente
                                            If qtaDaPrelevare > 0 Then
                                                qtaComponente = qtaComponente - qtaDaPrelevare
                                                'INSERISCI PRELIEVO
                                                If ControlloQualita.InserisciPrelievo(DBdataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito, distinta.Chiave, False, ChiaveGiaceLottoMagComp, distinta.Prodotto, qtaDaPrelevare, DataDDT, MagazzinoFornCliCoinvolto, 0, 0, ChiaveRigaDDTFornInTransito) <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                            End If
                                        End If
                                    Next
                                End If
                                ' Any quantity still open, which is the full amount when no lot
                                ' was listed for this component, is withdrawn from the component's
                                ' fictitious lot in the external warehouse.
                                If qtaComponente > 0 Then

                                    'carico i componenti usaati non prelevati
                                    Dim Testata As FunzioniControlloQualita.TestataLotto = ControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBdata, DBdataTran, distinta.Prodotto.Trim, FunzioniControlloQualita.TipoLotto.Fittizio, "", "")
                                    If Testata.Chiave = 0 Then
                                        ' A missing fictitious lot header is created on the fly
                                        ' with today's date as yyyyMMdd and the open quantity,
                                        ' then re-read so its key and fields are current.
                                        Dim ChiaveTestata As Integer = ControlloQualita.InserisciTestataLotto(DBdata, DBdataTran, FunzioniControlloQualita.TipoLotto.Fittizio, "", "", distinta.Prodotto.Trim, "", CInt(Date.Now.ToString("yyyyMMdd")), 0, qtaComponente, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")
                                        If ChiaveTestata <= 0 Then Throw New Exception("er_InserisciTestataLottoFittizio")
                                        Testata = ControlloQualita.RecuperaTestataLotto(DBdata, DBdataTran, ChiaveTestata)
                                        If Testata.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLotto")
                                    End If
                                    ' The fictitious lot also needs a stock record in the external
                                    ' warehouse before the withdrawal can reference it.
                                    Dim GiacenzaLotto As FunzioniControlloQualita.GiacenzaLotto = ControlloQualita.RecuperaGiacenzeLottoDaChiaveTestataLottoMagazzino(DBdata, DBdataTran, Testata.Chiave, MagazzinoFornCliCoinvolto)
                                    If GiacenzaLotto.Chiave = 0 Then
                                        Dim ChiavegiacenzaInserita As Integer = ControlloQualita.InserisciGiacenzaLotto(DBdata, DBdataTran, Testata.Chiave, Testata.TipoLotto, Testata.LottoInterno, Testata.LottoEsterno, Testata.CodiceProdotto, MagazzinoFornCliCoinvolto)
                                        If ChiavegiacenzaInserita <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto")
                                        GiacenzaLotto = ControlloQualita.RecuperaGiacenzaLotto(DBdata, DBdataTran, ChiavegiacenzaInserita)
                                    End If
                                    ChiaveGiaceLottoMagComp = GiacenzaLotto.Chiave

                                    If ControlloQualita.InserisciPrelievo(DBdataRead, DBdata, DBdataTran, FunzioniControlloQualita.TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito, distinta.Chiave, False, ChiaveGiaceLottoMagComp, distinta.Prodotto, qtaComponente, DataDDT, MagazzinoFornCliCoinvolto, 0, 0, ChiaveRigaDDTFornInTransito) <= 0 Then Throw New Exception("er_InserisciPrelievo")
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            ' Staged rows are removed only after every row was confirmed, so a failure earlier
            ' leaves them available for another attempt.
            If EliminaRigheImportTXT(DBdata, DBdataTran, NumeroDDT, Fornitore, Login.Utente, Tipo) = False Then Throw New Exception("er_EliminaRigheImportTXT_" & NumeroDDT & "_" & Login.Utente)

            Return True
        Catch ex As Exception
            ' Every error, including those raised above with er_ codes, reaches the log here and
            ' is reported to the caller only as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to the company database and runs the query with no transaction. On
    ''' error it logs and returns Nothing, so callers must test for Nothing rather than an empty
    ''' list.
    ''' </summary>
    Public Function RecuperaRigheOrdiniFornitoreAperte(ByVal Fornitore As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal FiltroCausale As String, ByVal FiltroTipoRiga As String, ByVal FiltroProdotto As String, ByVal FiltraMagazzino As String, _
                                                       ByVal FiltraNumeroOrdine As String, ByVal FiltraDataConsegnaRichiesta As String, ByVal FiltroDescProdotto As String, Optional ByVal OrderBYPersonalizzata As String = "") As ArrayList
        Dim DBDataread As OdbcConnection = New OdbcConnection
        Try
            DBDataread.ConnectionString = Me.Login.DBAziendaString
            DBDataread.Open()

            Dim transazione As OdbcTransaction = Nothing
            ' The result is assigned to the function name, so it is returned unchanged after the
            ' connection is closed.
            RecuperaRigheOrdiniFornitoreAperte = RecuperaRigheOrdiniFornitoreAperte(DBDataread, transazione, Fornitore, RecuperaNote, ModalitaRecuperaNote, FiltroCausale, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltraNumeroOrdine, FiltraDataConsegnaRichiesta, FiltroDescProdotto, OrderBYPersonalizzata)

            DBDataread.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection when an exception skipped the normal Close; the state check
            ' avoids closing it twice.
            If DBDataread.State <> ConnectionState.Closed Then
                DBDataread.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Runs the same query on a connection the caller has opened and still owns, passing Nothing as
    ''' the transaction. On error it logs and returns Nothing.
    ''' </summary>
    Public Function RecuperaRigheOrdiniFornitoreAperte(ByRef DBdata As OdbcConnection, ByVal Fornitore As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal FiltroCausale As String, ByVal FiltroTipoRiga As String, ByVal FiltroProdotto As String, ByVal FiltraMagazzino As String, _
                                                       ByVal FiltraNumeroOrdine As String, ByVal FiltraDataConsegnaRichiesta As String, ByVal FiltroDescProdotto As String, Optional ByVal OrderBYPersonalizzata As String = "") As ArrayList
        Try
            Return RecuperaRigheOrdiniFornitoreAperte(DBdata, Nothing, Fornitore, RecuperaNote, ModalitaRecuperaNote, FiltroCausale, FiltroTipoRiga, FiltroProdotto, FiltraMagazzino, FiltraNumeroOrdine, FiltraDataConsegnaRichiesta, FiltroDescProdotto, OrderBYPersonalizzata)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
