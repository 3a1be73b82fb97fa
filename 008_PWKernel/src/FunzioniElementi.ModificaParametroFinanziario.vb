' Updates the financial-parameter record of an entity in table an_enti_pfin, identified by Codice.
' The first overload opens its own connection and transaction, calls the second, and commits only
' when that call returns True; otherwise it rolls back. The second overload works inside a
' connection and transaction supplied by the caller. It checks the license, loads the financial
' record and the element that owns it, and creates financial records for a billing customer's
' shipping destinations that have none. It then runs one UPDATE for the plain columns and passes
' the movement blocks and order limits to ModificaParametroFinanziarioBloccoMov. The inner
' overload never commits or rolls back, so every write done here stands or falls with the caller's
' transaction.
Imports TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniElementi

    ''' <summary>
    ''' Modifica un parametro finanziario (ente)
    ''' </summary>
    Public Function ModificaParametroFinanziario(ByVal Codice As Integer, ByVal ModalitaPagamento As String, ByVal ModalitaCalcDataScad As FunzioniModalitaPagamento.ModalitaCalcDataScad, ByVal ModalitaSpedizione As String, ByVal ModalitaConsegna As String, ByVal VettorePredefinito As String, _
                                    ByVal DaysAntSped As Integer, ByVal IBAN As String, ByVal Banca As String, ByVal AssoggettamentiFiscali As String, ByVal ScontiIncondizionatiSuRighe As String, _
                                    ByVal ListinoVendita As String, ByVal ListinoAcquisto As String, ByVal ListinoContoLavoro As String, ByVal ProvvigioneCapozona As Decimal, ByVal RimuoviProvvCapozona As Boolean, _
                                    ByVal ProvvigioneAgente As Decimal, ByVal RimuoviProvvAgente As Boolean, ByVal ProvvigioneNegozio As Decimal, ByVal RimuoviProvvNegozio As Boolean, ByVal AliasRagioneSocialeContabilita As String, _
                                    ByVal Etichette As String, ByVal ContoStandard As String, ByVal NonSolvente As Boolean, ByVal BlkOffVen As FunzioniElementi.BloccoMovimento, ByVal BlkOrdVen As FunzioniElementi.BloccoMovimento, _
                                    ByVal BlkAllVen As FunzioniElementi.BloccoMovimento, ByVal BlkDDTVen As FunzioniElementi.BloccoMovimento, ByVal BlkFatVen As FunzioniElementi.BloccoMovimento, ByVal BlkFatPro As FunzioniElementi.BloccoMovimento, _
                                    ByVal BlkNotCre As FunzioniElementi.BloccoMovimento, ByVal BlkOrdTer As FunzioniElementi.BloccoMovimento, ByVal BlkOrdAcq As FunzioniElementi.BloccoMovimento, ByVal BlkDDTTra As FunzioniElementi.BloccoMovimento, ByVal BlkCnsParRow As FunzioniElementi.BloccoMovimento, _
                                    ByVal BlkCnsParOrd As FunzioniElementi.BloccoMovimento, ByVal BlkDDTinFat As FunzioniElementi.BloccoMovimento, ByVal BlkOrdinDDT As FunzioniElementi.BloccoMovimento, ByVal ValMinOrd As Decimal, ByVal ValMaxOrd As Decimal, _
                                    ByVal NotaBlk As String, ByVal NotaImp As String, ByVal Note As String, ByVal BancaAppPag As String, ByVal FattCentr As FunzioniElementi.FattCentralizzata, _
                                    ByVal Assicurazione As String, ByVal ValFranchigia As Decimal, ByVal CodFornCorr As String, ByVal DataObsolescenza As Integer, ByVal TipoLiquidazioneProvv As FunzioniElementi.TipoLiquidazioniProvv, _
                                    ByVal Cig As String, ByVal Cup As String, ByVal MeseDaSost1Pag As String, ByVal GgDaSost1Pag As String, ByVal MeseSost1Pag As String, ByVal GgSost1Pag As String, _
                                    ByVal MeseDaSost2Pag As String, ByVal GgDaSost2Pag As String, ByVal MeseSost2Pag As String, ByVal GgSost2Pag As String, _
                                    ByVal MeseDaSost3Pag As String, ByVal GgDaSost3Pag As String, ByVal MeseSost3Pag As String, ByVal GgSost3Pag As String, _
                                    ByVal ContoContropartita As String, ByVal SoggCONAI As Boolean, ByVal FattSingolaXClieSped As Boolean, ByVal PercAnticipoLiquidProv As Decimal, _
                                    ByVal GGAnticipoLiquidProv As Integer, ByVal PaPr As FunzioniElementi.PaPr, ByVal CodDestFatEl As String, ByVal PECDestFatEl As String, ByVal ContrattoFornitura As String, _
                                    ByVal BicSwift As String, ByVal DataContratto As Integer, ByVal CodiceAmm As String, ByVal CodRitenuta As String, ByVal CentroDiCosto As String, ByVal CadenzaLiquid As FunzioniElementi.CadenzaLiquidProvv, _
                                    ByVal EntitaLiquid As FunzioniElementi.EntitaLiquidazione, ByVal VCostoStd As String, ByVal RegimeFiscale As String, ByVal NumeroREA As String, ByVal UfficioREA As String, _
                                    ByVal SocioUnico As Boolean, ByVal Liquidazione As Boolean, ByVal CapitaleSociale As Decimal, ByVal TipoSocieta As FunzioniPegasoWeb.TipoSocietà, ByVal CausaleAcqDef As String, ByVal CausaleVenDef As String, ByVal Dogana As Boolean, ByVal ModRilevRitenuta As FunzioniContabilita.ModRilevRitenuta, _
                                    ByVal CodElemSost As String, ByVal MagaImpegno As String, ByVal CodCassa As String, ByVal CodEnasarco As String, ByVal TipoRigaDefAcq As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                    ByVal ProdottoDefAcq As String, ByVal NonConsiderareScontoIncondiziona As Boolean, ByVal ContoRiepilogoA1 As String, _
                                    ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String, ByVal DettagliRitiro As String, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal Priorita As FunzioniAnagrafiche.Priorita, _
                                    ByVal NotaBlkAuto As String, Optional ByVal AggiornaDateUsrLasMod As Boolean = True) As Boolean

        ' This connection belongs to this overload alone; it is opened here and closed either
        ' below or in Finally.
        Dim DBdata As New Odbc.OdbcConnection
        ' The transaction starts as Nothing so the catch can tell whether BeginTransaction was
        ' ever reached before it tries to roll back.
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            ' The company database string comes from the current login, so the update always
            ' targets the logged-in company's database.
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            ' Every write made by the inner overload, including the destination inserts and the
            ' block update, runs under this single transaction.
            DBdataTran = DBdata.BeginTransaction
            ' Arguments are forwarded one for one, in the same order, to the overload that takes
            ' the connection and transaction. A new parameter must be added to both signatures and
            ' to this call.
            If Me.ModificaParametroFinanziario(DBdata, DBdataTran, Codice, ModalitaPagamento, ModalitaCalcDataScad, ModalitaSpedizione, ModalitaConsegna, VettorePredefinito, DaysAntSped, IBAN, Banca, AssoggettamentiFiscali, _
                            ScontiIncondizionatiSuRighe, ListinoVendita, ListinoAcquisto, ListinoContoLavoro, ProvvigioneCapozona, RimuoviProvvCapozona, ProvvigioneAgente, RimuoviProvvAgente, ProvvigioneNegozio, RimuoviProvvNegozio, AliasRagioneSocialeContabilita, Etichette, ContoStandard, NonSolvente, BlkOffVen, BlkOrdVen, BlkAllVen, BlkDDTVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, BlkDDTTra, BlkCnsParRow, _
                            BlkCnsParOrd, BlkDDTinFat, BlkOrdinDDT, ValMinOrd, ValMaxOrd, NotaBlk, _
                            NotaImp, Note, BancaAppPag, FattCentr, Assicurazione, ValFranchigia, CodFornCorr, DataObsolescenza, TipoLiquidazioneProvv, Cig, Cup, _
                            MeseDaSost1Pag, GgDaSost1Pag, MeseSost1Pag, GgSost1Pag, MeseDaSost2Pag, GgDaSost2Pag, MeseSost2Pag, GgSost2Pag, MeseDaSost3Pag, GgDaSost3Pag, MeseSost3Pag, GgSost3Pag, _
                            ContoContropartita, SoggCONAI, FattSingolaXClieSped, PercAnticipoLiquidProv, GGAnticipoLiquidProv, PaPr, CodDestFatEl, PECDestFatEl, ContrattoFornitura, BicSwift, DataContratto, CodiceAmm, CodRitenuta, CentroDiCosto, CadenzaLiquid, EntitaLiquid, VCostoStd, RegimeFiscale, NumeroREA, UfficioREA, _
                            SocioUnico, Liquidazione, CapitaleSociale, TipoSocieta, CausaleAcqDef, CausaleVenDef, Dogana, ModRilevRitenuta, CodElemSost, MagaImpegno, CodCassa, _
                            CodEnasarco, TipoRigaDefAcq, ProdottoDefAcq, NonConsiderareScontoIncondiziona, ContoRiepilogoA1, ContoRiepilogoA2, ContoRiepilogoA3, _
                            DettagliRitiro, AspettoBeni1, AspettoBeni2, Priorita, NotaBlkAuto, AggiornaDateUsrLasMod) = False Then
                ' The inner overload reports failure only as False, after logging. Turning that
                ' into an exception sends control to the catch, which rolls back.
                Throw New Exception("er_ModificaParametroFinanziario")
            End If
            ' The commit comes before Close, because an uncommitted transaction does not survive
            ' closing its connection.
            DBdataTran.Commit()
            DBdata.Close()
            ' True is reached only after the commit succeeds.
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction threw, and then there is
            ' nothing to roll back. When the inner overload failed, its error was already logged,
            ' so a second entry is logged here.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Callers get False and no exception; the details are only in the log.
            Return False
        Finally
            ' This also covers the exception path, where the Close in the Try is skipped.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica un parametro finanziario (ente)
    ''' </summary>
    Public Function ModificaParametroFinanziario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As Integer, ByVal ModalitaPagamento As String, ByVal ModalitaCalcDataScad As FunzioniModalitaPagamento.ModalitaCalcDataScad, ByVal ModalitaSpedizione As String, ByVal ModalitaConsegna As String, ByVal VettorePredefinito As String, _
                                    ByVal DaysAntSped As Integer, ByVal IBAN As String, ByVal Banca As String, ByVal AssoggettamentiFiscali As String, ByVal ScontiIncondizionatiSuRighe As String, _
                                    ByVal ListinoVendita As String, ByVal ListinoAcquisto As String, ByVal ListinoContoLavoro As String, ByVal ProvvigioneCapozona As Decimal, ByVal RimuoviProvvCapozona As Boolean, _
                                    ByVal ProvvigioneAgente As Decimal, ByVal RimuoviProvvAgente As Boolean, ByVal ProvvigioneNegozio As Decimal, ByVal RimuoviProvvNegozio As Boolean, ByVal AliasRagioneSocialeContabilita As String, _
                                    ByVal Etichette As String, ByVal ContoStandard As String, ByVal NonSolvente As Boolean, ByVal BlkOffVen As FunzioniElementi.BloccoMovimento, ByVal BlkOrdVen As FunzioniElementi.BloccoMovimento, _
                                    ByVal BlkAllVen As FunzioniElementi.BloccoMovimento, ByVal BlkDDTVen As FunzioniElementi.BloccoMovimento, ByVal BlkFatVen As FunzioniElementi.BloccoMovimento, ByVal BlkFatPro As FunzioniElementi.BloccoMovimento, _
                                    ByVal BlkNotCre As FunzioniElementi.BloccoMovimento, ByVal BlkOrdTer As FunzioniElementi.BloccoMovimento, ByVal BlkOrdAcq As FunzioniElementi.BloccoMovimento, ByVal BlkDDTTra As FunzioniElementi.BloccoMovimento, ByVal BlkCnsParRow As FunzioniElementi.BloccoMovimento, _
                                    ByVal BlkCnsParOrd As FunzioniElementi.BloccoMovimento, ByVal BlkDDTinFat As FunzioniElementi.BloccoMovimento, ByVal BlkOrdinDDT As FunzioniElementi.BloccoMovimento, ByVal ValMinOrd As Decimal, ByVal ValMaxOrd As Decimal, _
                                    ByVal NotaBlk As String, ByVal NotaImp As String, ByVal Note As String, ByVal BancaAppPag As String, ByVal FattCentr As FunzioniElementi.FattCentralizzata, _
                                    ByVal Assicurazione As String, ByVal ValFranchigia As Decimal, ByVal CodFornCorr As String, ByVal DataObsolescenza As Integer, ByVal TipoLiquidazioneProvv As FunzioniElementi.TipoLiquidazioniProvv, _
                                    ByVal Cig As String, ByVal Cup As String, ByVal MeseDaSost1Pag As String, ByVal GgDaSost1Pag As String, ByVal MeseSost1Pag As String, ByVal GgSost1Pag As String, _
                                    ByVal MeseDaSost2Pag As String, ByVal GgDaSost2Pag As String, ByVal MeseSost2Pag As String, ByVal GgSost2Pag As String, _
                                    ByVal MeseDaSost3Pag As String, ByVal GgDaSost3Pag As String, ByVal MeseSost3Pag As String, ByVal GgSost3Pag As String, _
                                    ByVal ContoContropartita As String, ByVal SoggCONAI As Boolean, ByVal FattSingolaXClieSped As Boolean, ByVal PercAnticipoLiquidProv As Decimal, _
                                    ByVal GGAnticipoLiquidProv As Integer, ByVal PaPr As FunzioniElementi.PaPr, ByVal CodDestFatEl As String, ByVal PECDestFatEl As String, ByVal ContrattoFornitura As String, _
                                    ByVal BicSwift As String, ByVal DataContratto As Integer, ByVal CodiceAmm As String, ByVal CodRitenuta As String, ByVal CentroDiCosto As String, ByVal CadenzaLiquid As FunzioniElementi.CadenzaLiquidProvv, _
                                    ByVal EntitaLiquid As FunzioniElementi.EntitaLiquidazione, ByVal VCostoStd As String, ByVal RegimeFiscale As String, ByVal NumeroREA As String, ByVal UfficioREA As String, _
                                    ByVal SocioUnico As Boolean, ByVal Liquidazione As Boolean, ByVal CapitaleSociale As Decimal, ByVal TipoSocieta As FunzioniPegasoWeb.TipoSocietà, ByVal CausaleAcqDef As String, ByVal CausaleVenDef As String, ByVal Dogana As Boolean, ByVal ModRilevRitenuta As FunzioniContabilita.ModRilevRitenuta, _
                                    ByVal CodElemSost As String, ByVal MagaImpegno As String, ByVal CodCassa As String, ByVal CodEnasarco As String, ByVal TipoRigaDefAcq As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                    ByVal ProdottoDefAcq As String, ByVal NonConsiderareScontoIncondiziona As Boolean, ByVal ContoRiepilogoA1 As String, _
                                    ByVal ContoRiepilogoA2 As String, ByVal ContoRiepilogoA3 As String, ByVal DettagliRitiro As String, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal Priorita As FunzioniAnagrafiche.Priorita, _
                                    ByVal NotaBlkAuto As String, Optional ByVal AggiornaDateUsrLasMod As Boolean = True) As Boolean

        ' Any failure in this overload is logged and returned as False. No rollback happens here,
        ' because the caller owns the transaction.
        Try

            ' The license is checked before anything is read or written, so an invalid license
            ' leaves the database untouched.
            If Me.Login.validLicense = False Then Throw New Exception("er_validLicence")
            ' The existing financial record is read inside the caller's transaction, so it sees
            ' rows that transaction has already written but not committed.
            Dim ElementoPfin As FunzioniElementi.ParametriFinanziari = Me.PrelevaAnagraficaParametriFinanziari(DBdata, DBdataTran, Codice)
            ' A Codice of zero or less on the loaded record means no row was found. For example,
            ' Codice 57 gives the message er_PrelevaAnagraficaParametriFinanziari_57.
            If ElementoPfin.Codice <= 0 Then Throw New Exception("er_PrelevaAnagraficaParametriFinanziari_" & Codice)
            ' The owning element is looked up through the Elemento field of the financial record,
            ' not through Codice. Addresses are not fetched because only the type, code and
            ' billing customer are used below.
            Dim Ana As FunzioniElementi.AnagraficaElementi = Me.PrelevaAnagraficaElementi(DBdata, DBdataTran, ElementoPfin.Elemento, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)
            ' If(...,"") turns a Nothing code into "" and Trim treats a blank code as missing, so
            ' both count as "element not found".
            If If(Ana.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & ElementoPfin.Elemento)


            'Se sto facendo la modifica di un Cliente che è anche cliente di fatturazione, aggiorno tutte le anagrafiche che non hanno l'anagrafica fin.
            If Ana.Tipo = "CLIENTE" AndAlso Ana.Codice = Ana.ClienteFatturazione Then
                ' This runs only when the element is a customer that bills itself. It fetches that
                ' customer's shipping destinations so they can receive a financial record.
                Dim ListaDestinazioni As ArrayList = Me.PrelevaListaClientiSpedizioni(DBdata, DBdataTran, Ana.Codice, False, False, True, False, False, False)
                ' A Nothing list is treated as a failed read and aborts the whole operation. An
                ' empty list simply skips the loop.
                If ListaDestinazioni Is Nothing Then Throw New Exception("er_PrelevaListaClientiSpedizioni_" & Ana.Codice)
                ' Each item is cast to AnagraficaElementi, so the list must contain only that
                ' type.
                For Each ElementoD As FunzioniElementi.AnagraficaElementi In ListaDestinazioni

                    ' A Codice of 0 means the destination has no financial record of its own.
                    ' Destinations that already have one are left unchanged by this call.
                    If ElementoD.AttributiFinanziari.Codice = 0 Then
                        ' The new record copies the values being saved for the billing customer,
                        ' with ContoStandard left blank. PercAnticipoLiquidProv and
                        ' GGAnticipoLiquidProv are not among the arguments passed. Anything other
                        ' than a positive result aborts the whole update.
                        If Not (Me.InserisciParametroFinanziario(DBdata, DBdataTran, ElementoD.Tipo, ElementoD.Codice, ModalitaPagamento, ModalitaCalcDataScad, ModalitaSpedizione, ModalitaConsegna, VettorePredefinito, DaysAntSped, IBAN, Banca, AssoggettamentiFiscali, _
                                        ScontiIncondizionatiSuRighe, ListinoVendita, ListinoAcquisto, ListinoContoLavoro, ProvvigioneCapozona, RimuoviProvvCapozona, ProvvigioneAgente, RimuoviProvvAgente, ProvvigioneNegozio, RimuoviProvvNegozio, AliasRagioneSocialeContabilita, Etichette, "", NonSolvente, BlkOffVen, BlkOrdVen, BlkAllVen, BlkDDTVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, BlkDDTTra, BlkCnsParRow, _
                                        BlkCnsParOrd, BlkDDTinFat, BlkOrdinDDT, ValMinOrd, ValMaxOrd, NotaBlk, _
                                        NotaImp, Note, BancaAppPag, FattCentr, Assicurazione, ValFranchigia, CodFornCorr, DataObsolescenza, TipoLiquidazioneProvv, Cig, Cup, _
                                        MeseDaSost1Pag, GgDaSost1Pag, MeseSost1Pag, GgSost1Pag, MeseDaSost2Pag, GgDaSost2Pag, MeseSost2Pag, GgSost2Pag, MeseDaSost3Pag, GgDaSost3Pag, MeseSost3Pag, GgSost3Pag, _
                                        ContoContropartita, SoggCONAI, FattSingolaXClieSped, PaPr, CodDestFatEl, PECDestFatEl, ContrattoFornitura, BicSwift, DataContratto, CodiceAmm, CodRitenuta, CentroDiCosto, CadenzaLiquid, EntitaLiquid, VCostoStd, RegimeFiscale, NumeroREA, UfficioREA, _
                        SocioUnico, Liquidazione, CapitaleSociale, TipoSocieta, CausaleAcqDef, CausaleVenDef, Dogana, ModRilevRitenuta, CodElemSost, MagaImpegno, CodCassa, _
                                        CodEnasarco, TipoRigaDefAcq, ProdottoDefAcq, NonConsiderareScontoIncondiziona, ContoRiepilogoA1, ContoRiepilogoA2, ContoRiepilogoA3, _
                                        DettagliRitiro, AspettoBeni1, AspettoBeni2, Priorita, NotaBlkAuto, AggiornaDateUsrLasMod) > 0) Then Throw New Exception("Er_InserisciParametroFinanziario_" & ElementoD.Codice)
                    End If
                Next
            End If

            ' The UPDATE is built by string concatenation. Each text value is quoted and escaped
            ' on its own line, and each numeric value is written unquoted.
            Dim Stringa As String = "UPDATE an_enti_pfin"
            ' PWDATA is stamped by the database on every call, whatever the value of
            ' AggiornaDateUsrLasMod.
            Stringa += " Set PWDATA=CURRENT_TIMESTAMP,"
            ' The user and program come from the login object, not from the parameters.
            Stringa += " PWUTENTE='" & Me.Login.Utente & "',"
            Stringa += " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"
            Stringa += " MODALITAPAGAMENTO='" & Me.Utility.ValidateString(ModalitaPagamento & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            ' The enum is concatenated as its numeric value.
            Stringa += " MODCALCDATASCAD=" & ModalitaCalcDataScad & ","
            Stringa += " MODALITASPEDIZIONE='" & Me.Utility.ValidateString(ModalitaSpedizione & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " MODALITACONSEGNA='" & Me.Utility.ValidateString(ModalitaConsegna & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " VETTOREPREDEFINITO='" & Me.Utility.ValidateString(VettorePredefinito & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            ' Integers are concatenated as they are. Under the invariant digits this never
            ' produces a decimal separator.
            Stringa += " DAYSANTSPED=" & DaysAntSped & ","
            ' Text fields are escaped through ValidateString in SqlText mode. & "" first turns a
            ' Nothing argument into "".
            Stringa += " IBAN='" & Me.Utility.ValidateString(IBAN & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " BANCA='" & Me.Utility.ValidateString(Banca & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " ASSOGGETTAMENTIFISCALI='" & Me.Utility.ValidateString(AssoggettamentiFiscali & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " SCONTIINCONDIZIONATISURIGHE='" & Me.Utility.ValidateString(ScontiIncondizionatiSuRighe & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " LISTINOVENDITA='" & Me.Utility.ValidateString(ListinoVendita & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " LISTINOACQUISTO='" & Me.Utility.ValidateString(ListinoAcquisto & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " LISTINOCONTOLAVORO='" & Me.Utility.ValidateString(ListinoContoLavoro & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            ' The value is rounded to 4 decimals and formatted in the current culture, and then
            ' any comma is turned into a dot for SQL. For example, 12.34567 becomes 12.3457, and
            ' under a comma culture "12,3457" becomes 12.3457.
            Stringa += " PROVVIGIONECAPOZONA=" & Math.Round(ProvvigioneCapozona, 4).ToString.Replace(",", ".") & ","
            ' This flag is stored as the text 'true' or 'false', lower-cased from
            ' Boolean.ToString. Other flags in this statement go through Convert_BooleanToInt
            ' instead.
            Stringa += " RIMUOVIPROVVCAPOZONA='" & RimuoviProvvCapozona.ToString.ToLower & "',"
            Stringa += " PROVVIGIONEAGENTE=" & Math.Round(ProvvigioneAgente, 4).ToString.Replace(",", ".") & ","
            Stringa += " RIMUOVIPROVVAGENTE='" & RimuoviProvvAgente.ToString.ToLower & "',"
            Stringa += " PROVVIGIONENEGOZIO=" & Math.Round(ProvvigioneNegozio, 4).ToString.Replace(",", ".") & ","
            Stringa += " RIMUOVIPROVVNEGOZIO='" & RimuoviProvvNegozio.ToString.ToLower & "',"
            ' This parameter feeds column ALIASDESCCONTABILITA. It is escaped by doubling single
            ' quotes instead of with ValidateString, so a'b is stored as a''b.
            Stringa += " ALIASDESCCONTABILITA='" & (AliasRagioneSocialeContabilita & "").Replace("'", "''") & "',"
            Stringa += " ETICHETTE='" & (Etichette & "").Replace("'", "''") & "',"
            Stringa += " CONTOSTANDARD='" & (ContoStandard & "").Replace("'", "''") & "',"
            ' NonSolvente is written to column NOSOLVENTE.
            Stringa += " NOSOLVENTE=" & Me.Utility.Convert_BooleanToInt(NonSolvente) & ","
            Stringa += " BANCAAPPPAG='" & (BancaAppPag & "").Replace("'", "''") & "',"
            Stringa += " NOTE='" & Me.Utility.ValidateString(Note, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            ' The enum is cast explicitly to Integer, which gives the same number as plain
            ' concatenation.
            Stringa += " FATTCENTRALIZ=" & CType(FattCentr, Integer) & ","
            Stringa += " ASSICURAZIONE='" & (Assicurazione & "").Replace("'", "''") & "',"
            ' The franchise value keeps 6 decimals instead of the 4 used for commissions, and uses
            ' the same comma-to-dot replacement.
            Stringa += " VALFRANCHIGIA=" & Math.Round(ValFranchigia, 6).ToString.Replace(",", ".") & ","
            ' The value is trimmed before escaping, so " F01 " is stored as F01. The Cig, Cup and
            ' later trimmed fields work the same way.
            Stringa += " CODFORNCORR='" & Me.Utility.ValidateString((CodFornCorr & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " DATAOBSOLESCENZA=" & DataObsolescenza & ","
            Stringa += " TIPOLIQUIDPROV=" & CInt(TipoLiquidazioneProvv) & ","
            Stringa += " CIG='" & Me.Utility.ValidateString((Cig & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CUP='" & Me.Utility.ValidateString((Cup & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            ' There are three groups of four text values: a month and day to replace, then the
            ' month and day that replace them. Each group uses the same escaping.
            Stringa += " MESEDASOST1='" & Me.Utility.ValidateString(MeseDaSost1Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " GGDASOST1='" & Me.Utility.ValidateString(GgDaSost1Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " MESESOST1='" & Me.Utility.ValidateString(MeseSost1Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " GGSOST1='" & Me.Utility.ValidateString(GgSost1Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"

            Stringa += " MESEDASOST2='" & Me.Utility.ValidateString(MeseDaSost2Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " GGDASOST2='" & Me.Utility.ValidateString(GgDaSost2Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " MESESOST2='" & Me.Utility.ValidateString(MeseSost2Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " GGSOST2='" & Me.Utility.ValidateString(GgSost2Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"

            Stringa += " MESEDASOST3='" & Me.Utility.ValidateString(MeseDaSost3Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " GGDASOST3='" & Me.Utility.ValidateString(GgDaSost3Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " MESESOST3='" & Me.Utility.ValidateString(MeseSost3Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " GGSOST3='" & Me.Utility.ValidateString(GgSost3Pag & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"

            ' ContoContropartita is written to column CONTOCONTROPART.
            Stringa += " CONTOCONTROPART='" & Me.Utility.ValidateString(ContoContropartita & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " SOGGCONAI=" & Me.Utility.Convert_BooleanToInt(SoggCONAI) & ","
            Stringa += " FATTSINGOLAXCLIESPED=" & Me.Utility.Convert_BooleanToInt(FattSingolaXClieSped) & ","
            ' This value is rounded to 6 decimals and sent with a dot. It is set here on the
            ' entity's own record only, because the destination insert above does not pass it.
            Stringa += " PERCANTICIPOLIQUIDPROV=" & Math.Round(PercAnticipoLiquidProv, 6).ToString.Replace(",", ".") & ","
            Stringa += " GGANTICIPOLIQUIDPROV=" & GGAnticipoLiquidProv & ","
            ' PaPr is an enum and is concatenated as its number.
            Stringa += " PAPR=" & PaPr & ","
            Stringa += " CODDESTFATEL='" & Me.Utility.ValidateString(CodDestFatEl & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " PECDESTFATEL='" & Me.Utility.ValidateString(PECDestFatEl & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CONTRATTOFORNITURA='" & Me.Utility.ValidateString(ContrattoFornitura & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " BICSWIFT='" & Me.Utility.ValidateString(BicSwift & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            ' DataContratto is an Integer and is written unquoted, like DataObsolescenza.
            Stringa += " DATACONTRATTO=" & DataContratto & ","
            Stringa += " CODICEAMM='" & Me.Utility.ValidateString(CodiceAmm & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CODRITENUTA='" & Me.Utility.ValidateString(CodRitenuta & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CENTRODICOSTO='" & Me.Utility.ValidateString(CentroDiCosto & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CADENZALIQUID=" & CInt(CadenzaLiquid) & ","
            Stringa += " ENTITALIQUID=" & CInt(EntitaLiquid) & ","
            Stringa += " VCOSTOSTD='" & Me.Utility.ValidateString((VCostoStd & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " REGIMEFISCALE= '" & Me.Utility.ValidateString((RegimeFiscale & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " NUMEROREA= '" & Me.Utility.ValidateString((NumeroREA & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " UFFICIOREA= '" & Me.Utility.ValidateString((UfficioREA & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " SOCIOUNICO= " & Me.Utility.Convert_BooleanToInt(SocioUnico) & ","
            Stringa += " LIQUIDAZIONE= " & Me.Utility.Convert_BooleanToInt(Liquidazione) & ","
            ' Unlike the other decimals, this one uses the invariant culture and away-from-zero
            ' rounding. For example, 0.0000025 becomes 0.000003 here, while the default to-even
            ' rounding would give 0.000002.
            Stringa += " CAPITALESOCIALE= " & Math.Round(CapitaleSociale, 6, MidpointRounding.AwayFromZero).ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
            ' The company type enum is stored through CInt.
            Stringa += " TIPOSOCIETA= " & CInt(TipoSocieta) & ","
            Stringa += " CAUSALEACQDEF= '" & Me.Utility.ValidateString((CausaleAcqDef & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CAUSALEVENDEF= '" & Me.Utility.ValidateString((CausaleVenDef & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " DOGANA= " & Me.Utility.Convert_BooleanToInt(Dogana) & ","
            Stringa += " MODRILEVRITENUTA= " & CInt(ModRilevRitenuta) & ","
            Stringa += " CODELEMSOST= '" & Me.Utility.ValidateString((CodElemSost & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " MAGAIMPEGNO= '" & Me.Utility.ValidateString((MagaImpegno & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CODCASSA= '" & Me.Utility.ValidateString((CodCassa & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CODENASARCO= '" & Me.Utility.ValidateString((CodEnasarco & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            ' TipoRigaDefAcq is stored as its integer value.
            Stringa += " TIPORIGADEFACQ=" & CType(TipoRigaDefAcq, Integer) & ","
            Stringa += " PRODOTTODEFACQ='" & Me.Utility.ValidateString((ProdottoDefAcq & "").Trim, TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            ' The column name ends in NONCONSIDERARESCONTOINCONDIZIONATO, which is longer than the
            ' parameter name.
            Stringa += " NONCONSIDERARESCONTOINCONDIZIONATO=" & Me.Utility.Convert_BooleanToInt(NonConsiderareScontoIncondiziona) & ","
            Stringa += " CONTORIEPILOGOA1= '" & Me.Utility.ValidateString(ContoRiepilogoA1 & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CONTORIEPILOGOA2= '" & Me.Utility.ValidateString(ContoRiepilogoA2 & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " CONTORIEPILOGOA3= '" & Me.Utility.ValidateString(ContoRiepilogoA3 & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " DETTAGLIRITIRO= '" & Me.Utility.ValidateString(DettagliRitiro & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " ASPETTOESTERIOREDEIBENI1= '" & Me.Utility.ValidateString(AspettoBeni1 & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            Stringa += " ASPETTOESTERIOREDEIBENI2= '" & Me.Utility.ValidateString(AspettoBeni2 & "", TelnoVan.TelnoVan.MatchType.SqlText) & "',"
            ' PRIORITA is the only assignment without a trailing comma, because WHERE follows it;
            ' a new column must go before it or add its own comma. The number is written inside
            ' quotes.
            Stringa += " PRIORITA= '" & CInt(Priorita) & "'"

            ' Codice is an Integer, so no quoting is needed. Exactly one financial record is
            ' targeted.
            Stringa += " WHERE CODICE=" & Codice
            ' The command is bound to the caller's transaction. ODBC requires this while a
            ' transaction is open on the connection.
            Dim Comando As New Odbc.OdbcCommand(Stringa, DBdata, DBdataTran)
            ' Zero affected rows counts as failure, even though the record was found earlier in
            ' the same transaction.
            If Comando.ExecuteNonQuery() <= 0 Then Throw New Exception("er_ModificaParametroFinanziario_" & Codice)
            ' The movement blocks, minimum and maximum order values and block notes are not in the
            ' UPDATE above; only this call writes them. AggiornaDateUsrLasMod is passed here as
            ' well.
            If Me.ModificaParametroFinanziarioBloccoMov(DBdata, DBdataTran, Codice, BlkOffVen, BlkOrdVen, BlkAllVen, BlkDDTVen, BlkFatVen, BlkFatPro, _
                            BlkNotCre, BlkOrdTer, BlkOrdAcq, BlkDDTTra, BlkCnsParRow, BlkCnsParOrd, BlkDDTinFat, BlkOrdinDDT, ValMinOrd, ValMaxOrd, NotaBlk, NotaImp, NotaBlkAuto, AggiornaDateUsrLasMod) = False Then
                ' The message carries Codice so the log shows which record's blocks failed.
                Throw New Exception("er_ModificaParametroFinanziarioBloccoMov_" & Codice)
            End If

            ' True means both the UPDATE and the block update succeeded. Nothing is committed yet,
            ' because that is the caller's job.
            Return True

        Catch ex As Exception
            ' Only logging happens here. A caller that supplied its own transaction must roll it
            ' back on False.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Any earlier writes in this call, such as new destination records, stay pending in
            ' the transaction until the caller decides.
            Return False
        End Try
    End Function


End Class
