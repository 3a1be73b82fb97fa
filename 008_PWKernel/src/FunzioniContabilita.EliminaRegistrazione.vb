' Deletes one general-ledger registration, identified by KRegCont, and first unwinds the records
' that point at it. EliminaRegistrazione does all of its writes on the caller's connection and
' transaction and uses a second, private connection only for lookups. It checks that the
' registration exists, that its date is not locked and that its causale exists. It then clears or
' deletes, each behind its own flag, the linked distinte, effetti, bank advances, payment headers,
' scadenze, analytic and asset rows and ratei/risconti, and deletes the ledger rows last.
' EliminaRecordCOGE deletes one ledger row and its esterometro proposals, either inside a caller's
' transaction or inside one of its own.
Imports System.Collections.Specialized
Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Returns True on success. Any failure is logged and returned as False without rolling back,
    ''' so the caller must roll back DBdataTran; otherwise the steps already done stay pending in
    ''' the transaction. The flags choose which linked data is removed. EliminaTestata also controls
    ''' whether the header row of type "T" is deleted and whether the exchange-difference and
    ''' purchase-invoice steps run.
    ''' </summary>
    Public Function EliminaRegistrazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KRegCont As Integer, ByVal EliminaTestata As Boolean, ByVal EliminaScadDaContabilita As Boolean, ByVal EliminaEffettoColl As Boolean, ByVal EliminaTestataPagColl As Boolean, ByVal EliminaDistintaColl As Boolean, ByVal EliminaCoAn As Boolean, ByVal EliminaCesp As Boolean, ByVal EliminaAntBonColl As Boolean, ByVal EliminaRatRisColl As Boolean) As Boolean
        ' This second connection is opened from Login.DBAziendaString and is not enlisted in
        ' DBdataTran. It is used only for the causale lookup and for reading rateo/risconto
        ' headers, and the Finally block closes it.
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()

            Dim FunzScad As New FunzioniScadenziari(Login)
            Dim FunzFattForn As New FunzioniFattureFornitore(Login)
            Dim FunzCespiti As New FunzioniCespiti(Login)

            ' UsaDitta defaults to True and is overridden only by a non-empty USADITTA value in
            ' the GestioneCespiti parameters. Boolean.Parse throws on anything other than
            ' True/False text, which makes the whole deletion return False.
            Dim UsaDitta As Boolean = True
            Dim ParametriCespiti As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
            If ParametriCespiti.ContainsKey("USADITTA") AndAlso ParametriCespiti("USADITTA") <> "" Then UsaDitta = Boolean.Parse(ParametriCespiti("USADITTA"))

            Dim RecGiornale As FunzioniContabilita.RecordGiornale = RecuperaRecordGiornale(DBdata, DBdataTran, KRegCont)
            ' A key of zero or less means the registration was not found. The exception text
            ' carries the requested key, for example "er_RecuperaRecordGiornale_123".
            If Not (RecGiornale.Chiave > 0) Then Throw New Exception("er_RecuperaRecordGiornale_" & KRegCont)

            ' IsDataCogeBloccata returns an empty string when the period is open. Any other text
            ' means the date, journal row, VAT register or competence date is locked for this
            ' user, and nothing is deleted.
            If IsDataCogeBloccata(DBdata, DBdataTran, UtenteCogeSbloccato, RecGiornale.DataRegistrazione, RecGiornale.NumRigaGiornale, RecGiornale.CodRegIva, RecGiornale.DataCompetenza) <> "" Then Throw New Exception("er_DataCogeBloccata")

            Dim Causale As FunzioniAnagrafiche.CausaleContabile = FunzioniAnagrafiche.RecuperaCausaleContabile(DBAzienda, If(RecGiornale.CausCont, "").Trim())
            ' A blank causale code means the lookup failed. The causale type is needed later to
            ' decide on the exchange-difference and purchase-invoice steps.
            If If(Causale.Codice, "").Trim() = "" Then Throw New Exception("er_RecuperaCausaleContabile_" & If(RecGiornale.CausCont, "").Trim())

            Dim TestataRatRis As FunzioniContabilita.TestataRateoRisconto
            Dim ListaAmmortamenti As ArrayList
            Dim ListaRecord As ArrayList

            ' Linked documents (distinta, effetto, bank advance, payment header) are removed
            ' before the scadenze and ledger rows that they reference. Each lookup returns a key
            ' of zero when no document is linked, and then the step is skipped.
            If EliminaDistintaColl Then
                Dim Distinta As FunzioniScadenziari.Distinta = FunzScad.PrelevaDistintaDaKRegContabile(DBdata, DBdataTran, KRegCont)
                If Distinta.Chiave > 0 Then
                    If Not FunzScad.EliminaDistintaRiba(DBdata, DBdataTran, CStr(Distinta.Chiave), False) Then Throw New Exception("er_EliminaDistintaRiba_" & Distinta.Chiave)
                End If
            End If

            If EliminaEffettoColl Then
                Dim Effetto As FunzioniScadenziari.Effetto = FunzScad.PrelevaEffettoDaKRegContabile(DBdata, DBdataTran, KRegCont)
                If Effetto.Chiave > 0 Then
                    If Not FunzScad.EliminaEffetto(DBdata, DBdataTran, Effetto.Chiave, False) Then Throw New Exception("er_EliminaEffetto_" & Effetto.Chiave)
                End If
            End If

            If EliminaAntBonColl Then
                Dim AntBon As FunzioniScadenziari.AnticipoBonificoBanca = FunzScad.PrelevaAnticipoBonificoBancaDaKRegContabile(DBdata, DBdataTran, KRegCont)
                If AntBon.Chiave > 0 Then
                    If Not FunzScad.EliminaAnticipoBanca(DBdata, DBdataTran, AntBon.Chiave, False) Then Throw New Exception("er_EliminaAnticipoBanca_" & AntBon.Chiave)
                End If
            End If

            If EliminaTestataPagColl Then
                Dim TestataPag As FunzioniScadenziari.TestataPagamento = FunzScad.PrelevaTestataPagamentoDaKRegContabile(DBdata, DBdataTran, KRegCont)
                If TestataPag.Chiave > 0 Then
                    ' Each payment under the header is resolved to its scadenza, which is then
                    ' split into anticipo scadenze (causale "ANT") and all others. Scadenze whose
                    ' key is zero or less, meaning not found, are ignored.
                    Dim ListaScadAnticipo As New ArrayList
                    Dim AltreScadenze As Boolean = False
                    Dim Scad As New FunzioniScadenziari.Scadenza
                    Dim ListaPagamenti As ArrayList = FunzScad.RecuperaListaPagamentiDaChiaveTestata(DBdata, DBdataTran, TestataPag.Chiave)
                    If ListaPagamenti.Count > 0 Then
                        For Each Pag As FunzioniScadenziari.Pagamento In ListaPagamenti
                            Scad = FunzScad.PrelevaScadenza(DBdata, DBdataTran, CStr(Pag.ChiaveScadenza))
                            If CDbl(Scad.Chiave) > 0 Then
                                If If(Scad.Causale, "").Trim() = "ANT" Then
                                    ListaScadAnticipo.Add(Scad)
                                Else
                                    AltreScadenze = True
                                End If
                            End If
                        Next

                        ' Only the anticipo scadenze are acted on. Those with AvanzamentoPagamento
                        ' "N" are deleted, and any other anticipo state is left in place. Other
                        ' scadenze are not deleted here.
                        If AltreScadenze OrElse (Not AltreScadenze AndAlso ListaScadAnticipo.Count > 0) Then
                            If ListaScadAnticipo.Count > 0 Then
                                For Each ScadAnt As FunzioniScadenziari.Scadenza In ListaScadAnticipo
                                    If ScadAnt.AvanzamentoPagamento = "N" Then
                                        If Not FunzScad.EliminaScadenze(DBdata, DBdataTran, ScadAnt.Chiave, ScadAnt.TipoScadenziario, False) Then Throw New Exception("er_EliminaScadenze_" & ScadAnt.Chiave)
                                    End If
                                Next
                            End If
                        End If
                    End If

                    ' The payment header is deleted even when it has no payments or no anticipo
                    ' scadenze.
                    If Not FunzScad.EliminaTestataPagamento(DBdata, DBdataTran, TestataPag.Chiave, False) Then Throw New Exception("er_EliminaTestataPagamento_" & TestataPag.Chiave)
                Else
                    ' With no payment header linked, any abbuoni recorded against the registration
                    ' are deleted instead. A Nothing list is treated as empty.
                    Dim ListaAbbuoni As ArrayList = FunzScad.RecuperaAbbuoniDaKregCont(DBdata, DBdataTran, KRegCont)
                    If ListaAbbuoni IsNot Nothing AndAlso ListaAbbuoni.Count > 0 Then
                        For Each Abbuono As FunzioniScadenziari.Abbuono In ListaAbbuoni
                            If Not FunzScad.EliminaAbbuono(DBdata, DBdataTran, Abbuono, False) Then Throw New Exception("er_EliminaAbbuono_KREG_" & KRegCont)
                        Next
                    End If
                End If
            End If

            ' For an exchange-difference registration, each payment that points at it is unlinked
            ' by passing 0 as the registration key. The payments themselves are kept.
            If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.DifferenzeCambi AndAlso EliminaTestata Then
                Dim ListaPagDiffCambi As ArrayList = FunzScad.PrelevaListaPagamentiDaKRegContabileDiffCambi(DBdata, DBdataTran, KRegCont)
                If ListaPagDiffCambi IsNot Nothing AndAlso ListaPagDiffCambi.Count > 0 Then
                    For Each PagDiff As FunzioniScadenziari.Pagamento In ListaPagDiffCambi
                        If Not FunzScad.LegaRegistrazioneDiffCambiAPag(DBdata, DBdataTran, PagDiff.Chiave, 0, False, False) Then Throw New Exception("er_LegaRegistrazioneDiffCambiAPag_" & PagDiff.Chiave)
                    Next
                End If
            End If

            ' Each scadenza generated by this registration follows one of three paths. The first
            ' is a recalled scadenza (KScadRichiamata): it is released and the scadenza is deleted
            ' with the True option. The second is a linked scadenza (KScadColl): its payment state
            ' is recomputed and the scadenza is deleted. The third is neither, and the scadenza is
            ' simply deleted.
            If EliminaScadDaContabilita Then
                Dim ListaScadenze As ArrayList = FunzScad.PrelevaListaScadenzeDaKRegContabile(DBdata, DBdataTran, KRegCont)
                If ListaScadenze IsNot Nothing AndAlso ListaScadenze.Count > 0 Then
                    Dim ScadRichiamata As New FunzioniScadenziari.Scadenza
                    Dim ScadCollegata As New FunzioniScadenziari.Scadenza
                    For Each ScadReg As FunzioniScadenziari.Scadenza In ListaScadenze
                        If ScadReg.KScadRichiamata > 0 Then
                            ScadRichiamata = FunzScad.PrelevaScadenza(DBdata, DBdataTran, CStr(ScadReg.KScadRichiamata))
                            If CDbl(ScadRichiamata.Chiave) <= 0 Then Throw New Exception("er_PrelevaScadenza_" & ScadReg.KScadRichiamata)
                            ' The recalled scadenza's link is cleared for an effetto or for a bank
                            ' advance, whichever it carries. An effetto takes precedence if both
                            ' keys are set.
                            If ScadRichiamata.ChiaveEffetto > 0 Then
                                If Not FunzScad.LegaScadenzaARichiamo(DBdata, DBdataTran, ScadReg.KScadRichiamata, 0, "effetto") Then Throw New Exception("er_LegaScadenzaARichiamo_" & ScadReg.KScadRichiamata & "_0")
                            ElseIf ScadRichiamata.KAntBon > 0 Then
                                If Not FunzScad.LegaScadenzaARichiamo(DBdata, DBdataTran, ScadReg.KScadRichiamata, 0, "antbon") Then Throw New Exception("er_LegaScadenzaARichiamo_" & ScadReg.KScadRichiamata & "_0")
                            End If
                            If Not FunzScad.EliminaScadenze(DBdata, DBdataTran, ScadReg.Chiave, ScadReg.TipoScadenziario, True) Then Throw New Exception("er_EliminaScadenze_" & ScadReg.Chiave)
                        ElseIf ScadReg.KScadColl > 0 Then
                            ScadCollegata = FunzScad.PrelevaScadenza(DBdata, DBdataTran, CStr(ScadReg.KScadColl))
                            If CDbl(ScadCollegata.Chiave) <= 0 Then Throw New Exception("er_PrelevaScadenza_" & ScadReg.KScadColl)
                            ' The linked scadenza's PAGAMENTO flag is reset from the payments
                            ' still present. If any remain it becomes 'P', and if none remain it
                            ' becomes 'I'. For example, two payments remaining give 'P' and zero
                            ' give 'I'. An update touching no row counts as failure.
                            Dim ListaPagScad As ArrayList = FunzScad.RecuperaPagamentiDaChiaveScadenza(DBdata, DBdataTran, CInt(ScadCollegata.Chiave), "")
                            If ListaPagScad IsNot Nothing AndAlso ListaPagScad.Count > 0 Then
                                Dim SqlP As String = "UPDATE dt_scad SET PAGAMENTO='P' WHERE CHIAVE=?"
                                Dim CmdP As New OdbcCommand(SqlP, DBdata, DBdataTran)
                                CmdP.Parameters.AddWithValue("@CHIAVE", CInt(ScadCollegata.Chiave))
                                If Not (CmdP.ExecuteNonQuery() > 0) Then Throw New Exception("er_updateScadenza_" & ScadCollegata.Chiave)
                            Else
                                Dim SqlI As String = "UPDATE dt_scad SET PAGAMENTO='I' WHERE CHIAVE=?"
                                Dim CmdI As New OdbcCommand(SqlI, DBdata, DBdataTran)
                                CmdI.Parameters.AddWithValue("@CHIAVE", CInt(ScadCollegata.Chiave))
                                If Not (CmdI.ExecuteNonQuery() > 0) Then Throw New Exception("er_updateScadenza_" & ScadCollegata.Chiave)
                            End If
                            ' After the flag change, the distinta header and the invoice payment
                            ' status that depend on this scadenza are refreshed. The True argument
                            ' to AggiornaPagamentoFattura comes with the scadenziario type of the
                            ' linked scadenza.
                            If ScadCollegata.ChiaveDistinta > 0 Then
                                If Not FunzScad.AggiornaTestataDistinta(DBdata, DBdataTran, CStr(ScadCollegata.ChiaveDistinta)) Then Throw New Exception("er_AggiornaTestataDistinta_" & ScadCollegata.ChiaveDistinta)
                            End If
                            If CDbl(ScadCollegata.ChiaveFattura) > 0 Then
                                If Not FunzScad.AggiornaPagamentoFattura(DBdata, DBdataTran, CInt(ScadCollegata.ChiaveFattura), True, ScadCollegata.TipoScadenziario) Then Throw New Exception("er_AggiornaPagamentoFattura_" & ScadCollegata.ChiaveFattura)
                            End If
                            If Not FunzScad.EliminaScadenze(DBdata, DBdataTran, ScadReg.Chiave, ScadReg.TipoScadenziario, False) Then Throw New Exception("er_EliminaScadenze_" & ScadReg.Chiave)
                        Else
                            If Not FunzScad.EliminaScadenze(DBdata, DBdataTran, ScadReg.Chiave, ScadReg.TipoScadenziario, False) Then Throw New Exception("er_EliminaScadenze_" & ScadReg.Chiave)
                        End If
                    Next
                End If
            End If

            ' For a purchase invoice whose header is being deleted, the linked electronic-invoice
            ' notification is returned to a not-posted state with key 0. The notification itself
            ' is kept.
            If Causale.TipoCausale = PWKernel.FunzioniAnagrafiche.TipoCausaleContabile.FatturaAcquisto AndAlso EliminaTestata Then
                Dim Notifica As FunzioniFattureFornitore.NotificaFattEleSuppl = FunzFattForn.RecuperaNotificaSupplDaKregCont(DBdata, DBdataTran, KRegCont)
                If Notifica.Chiave > 0 Then
                    If Not FunzFattForn.AggiornaStatoCoGeFatturaElettronica(DBdata, DBdataTran, Notifica.Chiave, False, 0) Then Throw New Exception("er_AggiornaStatoCoGeFatturaElettronica_" & Notifica.Chiave)
                End If
            End If

            ' Analytic-accounting rows are deleted one by one, and the first failure aborts the
            ' whole deletion with that row's key in the message.
            If EliminaCoAn Then
                Dim ListaCoAn As ArrayList = RecuperaListaRecordCoAnDaKRegistrazione(DBdata, DBdataTran, KRegCont)
                If ListaCoAn IsNot Nothing AndAlso ListaCoAn.Count > 0 Then
                    For Each RecCoAn As FunzioniContabilita.RecordGiornaleCoAn In ListaCoAn
                        If Not EliminaRecordCoAn(DBdata, DBdataTran, RecCoAn) Then Throw New Exception("er_EliminaRecordCoAn_" & RecCoAn.Chiave)
                    Next
                End If
            End If

            ' Asset ledger rows are deleted first. Then the asset invoice-cost records tied to the
            ' registration are deleted, honouring UsaDitta and the asset parameters read above.
            If EliminaCesp Then
                Dim ListaCesp As ArrayList = RecuperaListaRecordCespDaKRegistrazione(DBdata, DBdataTran, KRegCont)
                Dim ListaCostiFatt As ArrayList
                If ListaCesp IsNot Nothing AndAlso ListaCesp.Count > 0 Then
                    For Each RecCesp As FunzioniContabilita.RecordGiornaleCesp In ListaCesp
                        If Not EliminaRecordCesp(DBdata, DBdataTran, RecCesp.Chiave) Then Throw New Exception("er_EliminaRecordCesp_" & RecCesp.Chiave)
                    Next
                End If

                ListaCostiFatt = FunzCespiti.RecuperaListaCostiFatturaDaKRegCont(DBdata, DBdataTran, KRegCont, UsaDitta)
                If ListaCostiFatt IsNot Nothing AndAlso ListaCostiFatt.Count > 0 Then
                    For Each CostoFatt As FunzioniCespiti.CostoFattura In ListaCostiFatt
                        If Not FunzCespiti.EliminaCostoFattura(DBdata, DBdataTran, CostoFatt.Chiave, UsaDitta, ParametriCespiti) Then Throw New Exception("er_eliminacostofatt_" & CostoFatt.Chiave)
                    Next
                End If
            End If

            If EliminaRatRisColl Then
                Dim ListaRatei As ArrayList
                Dim RigheRateo As ArrayList
                Dim RigaExtra As FunzioniContabilita.RigaRateoRisconto

                ' When the registration itself generated ratei/risconti, their headers are read
                ' through the private connection and each one is deleted within the caller's
                ' transaction.
                If RecGiornale.UsaRatRis Then
                    Dim TestateRatRis As ArrayList = RecuperaTestateRateoRiscontoDaKRegContFatt(DBAzienda, RecGiornale.Chiave)
                    If TestateRatRis IsNot Nothing AndAlso TestateRatRis.Count > 0 Then
                        For Each TestRatRis As FunzioniContabilita.TestataRateoRisconto In TestateRatRis
                            If Not EliminaRateoRisconto(DBdata, DBdataTran, TestRatRis) Then Throw New Exception("er_EliminaRateoRisconto_" & TestRatRis.Chiave)
                        Next
                    End If
                End If

                ' ListaRatei collects each distinct rateo key touched below. For example, two rows
                ' of rateo 5 plus an extra row of rateo 5 give {5}, so the progress of rateo 5 is
                ' recomputed once.
                ListaRatei = New ArrayList
                RigheRateo = RecuperaRigheRateoDaKregCont(DBdata, DBdataTran, RecGiornale.Chiave)
                If RigheRateo IsNot Nothing AndAlso RigheRateo.Count > 0 Then
                    For Each RigaRateo As FunzioniContabilita.RigaRateoRisconto In RigheRateo
                        If Not ListaRatei.Contains(RigaRateo.KRateoRisconto) Then ListaRatei.Add(RigaRateo.KRateoRisconto)
                        ' Each rateo row posted by this registration is set back to key 0, and its
                        ' extra-recognition registration key is passed unchanged.
                        If Not ModificaContabilizzazioneRigaRateo(DBdata, DBdataTran, RigaRateo.Chiave, 0, RigaRateo.KregExtraRilev) Then Throw New Exception("er_ModificaContabilizzazioneRigaRateo_" & RigaRateo.Chiave)
                    Next
                End If

                ' A rateo row whose extra recognition was posted by this registration is looked up
                ' separately. Its posting key is reset to 0.
                RigaExtra = RecuperaRigaRateoRiscontoDaKRilevRegExtra(DBdata, DBdataTran, RecGiornale.Chiave)
                If RigaExtra.Chiave > 0 Then
                    If Not ListaRatei.Contains(RigaExtra.KRateoRisconto) Then ListaRatei.Add(RigaExtra.KRateoRisconto)
                    If Not ModificaContabilizzazioneExtraRigaRateo(DBdata, DBdataTran, RigaExtra.Chiave, 0) Then Throw New Exception("er_ModificaContabilizzazioneExtraRigaRateo_" & RigaExtra.Chiave)
                End If

                ' Progress is recomputed only after all rows are reset, so each rateo's state
                ' reflects every cleared row.
                If ListaRatei.Count > 0 Then
                    For Each KRateo As Integer In ListaRatei
                        If Not AggiornaAvanzamentoContabilizzazioneRateo(DBdata, DBdataTran, KRateo) Then Throw New Exception("ER_AggiornaAvanzamentoContabilizzazioneRateo_" & KRateo)
                    Next
                End If
            End If

            ' If this registration was the analytic reallocation of a rateo/risconto header, that
            ' header's reallocation key is reset to 0. This runs regardless of the flags.
            TestataRatRis = RecuperaTestataRateoRiscontoDaKRegRiaprtizAnalitica(DBdata, DBdataTran, KRegCont)
            If TestataRatRis.Chiave > 0 AndAlso TestataRatRis.KRegExtraContRipAnal > 0 Then
                If Not AttribuisciKRegRipartAnalitica(DBdata, DBdataTran, TestataRatRis.Chiave, 0) Then Throw New Exception("er_AttribuisciKRegRipartAnalitica_0_KRat_" & TestataRatRis.Chiave)
            End If

            ' Depreciation records posted by this registration are always unlinked by setting
            ' their registration key to 0. They are not deleted.
            ListaAmmortamenti = FunzCespiti.RecuperaListaAmmortamentiDaKregCont(DBdata, DBdataTran, CStr(KRegCont), UsaDitta)
            If ListaAmmortamenti IsNot Nothing AndAlso ListaAmmortamenti.Count > 0 Then
                For Each Ammortamento As FunzioniCespiti.Ammortamento In ListaAmmortamenti
                    If Not FunzCespiti.AttribuisciKRegContAdAmmortamento(DBdata, DBdataTran, Ammortamento.Chiave, UsaDitta, 0) Then Throw New Exception("er_AttribuisciKRegContAdAmmortamento_Ammo_" & Ammortamento.Chiave)
                Next
            End If

            ' The ledger rows go last, after every dependent record is cleared. The empty branch
            ' keeps the header row (TipoRiga "T") when EliminaTestata is False, and every other
            ' row is deleted.
            ListaRecord = RecuperaListaRecordDaKRegistrazione(DBdata, DBdataTran, KRegCont, "")
            If ListaRecord.Count > 0 Then
                For Each RecCoge As FunzioniContabilita.RecordGiornale In ListaRecord
                    If RecCoge.TipoRiga = "T" AndAlso Not EliminaTestata Then
                    Else
                        If Not EliminaRecordCOGE(DBdata, DBdataTran, RecCoge.Chiave) Then Throw New Exception("er_EliminaRecordCOGE_" & RecCoge.Chiave)
                    End If
                Next
            End If

            DBAzienda.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload that owns its transaction. It commits only if the row and its proposals
    ''' are all removed, and otherwise rolls back and returns False.
    ''' </summary>
    Public Function EliminaRecordCOGE(ByVal Chiave As Integer) As Boolean
        Dim DBAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Transazione = DBAzienda.BeginTransaction()

            If Not EliminaRecordCOGE(DBAzienda, Transazione, Chiave) Then Throw New Exception("er_EliminaRecordCOGE_" & Chiave)

            Transazione.Commit()
            DBAzienda.Close()
            Return True
        Catch ex As Exception
            If Transazione IsNot Nothing Then Transazione.Rollback()
            Utility.LogRecord(ex, "PWNET")
            Return False
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the ledger row with the given key and its linked esterometro proposals inside the
    ''' caller's transaction. Failures are logged and returned as False, with no rollback.
    ''' </summary>
    Public Function EliminaRecordCOGE(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim Condizioni As New StringCollection
            Condizioni.Add("CHIAVE=" & Chiave)
            ' Only a negative result from DeleteRecord is treated as an error. Zero deleted rows
            ' still lets the proposal check run.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_coge_lg", Condizioni, True) < 0 Then Throw New Exception("er_DeleteRecord")

            ' A Positivo result means proposals are linked and must be deleted. Errore means the
            ' check itself failed and aborts the deletion. Any other result means there is nothing
            ' to remove.
            Select Case ControllaPresenzaProposteLegate(DBdata, DBdataTran, 0, Chiave)
                Case TelnoVan.TelnoVan.stResult.Positivo
                    If Not EliminaProposteEsterometroDaChiaveRegistrazione(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaProposteEsterometroDaChiaveRegistrazione_" & Chiave)
                Case TelnoVan.TelnoVan.stResult.Errore
                    Throw New Exception("er_ControllaPresenzaProposteLegate_" & Chiave)
            End Select

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "PWNET")
            Return False
        End Try
    End Function
End Class
