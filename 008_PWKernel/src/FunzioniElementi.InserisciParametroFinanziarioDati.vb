' Creates the financial-parameter record of an element as two rows that share one new numeric
' code. The code is the current maximum CODICE of an_enti_pfin plus one. The pfin INSERT is built
' by appending each argument as a literal in column order, with text passed through
' Utility.ValidateString and decimals written with a dot separator. User, program and company come
' from Login and are bound as positional ODBC parameters rather than appended. The an_enti_blk
' INSERT runs only after the first one reports exactly one row, so both statements sit in the
' caller's transaction in that order.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi

    ''' <summary>
    ''' Writes one row to an_enti_pfin and one to an_enti_blk under the same CODICE, using the
    ''' caller's connection and transaction. It never commits or rolls back. Returns the new code,
    ''' or -1 if any step fails. On -1 the caller must roll back, or a pfin row can remain without
    ''' its block row.
    ''' </summary>
    Private Function InserisciParametroFinanziario_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoElemento As String, ByVal Elemento As String, ByVal ModalitaPagamento As String, ByVal ModCalcDataScad As FunzioniModalitaPagamento.ModalitaCalcDataScad, ByVal ModalitaSpedizione As String, ByVal ModalitaConsegna As String, ByVal VettorePredefinito As String, ByVal DaysAntSped As Integer, ByVal IBAN As String, ByVal Banca As String, ByVal AssoggettamentiFiscali As String, ByVal ScontiIncondizionatiSuRighe As String, ByVal ListinoVendita As String, ByVal ListinoAcquisto As String, ByVal ListinoContoLavoro As String, ByVal ProvvigioneCapozona As Decimal, ByVal RimuoviProvvCapozona As Boolean, ByVal ProvvigioneAgente As Decimal, ByVal RimuoviProvvAgente As Boolean, ByVal ProvvigioneNegozio As Decimal, ByVal RimuoviProvvNegozio As Boolean, ByVal AliasRagioneSocialeContabilita As String, ByVal Etichette As String, ByVal ContoStandard As String, ByVal NonSolvente As Boolean, ByVal BlkOffVen As BloccoMovimento, ByVal BlkOrdVen As BloccoMovimento, ByVal BlkAllVen As BloccoMovimento, ByVal BlkDDTVen As BloccoMovimento, ByVal BlkFatVen As BloccoMovimento, ByVal BlkFatPro As BloccoMovimento, ByVal BlkNotCre As BloccoMovimento, ByVal BlkOrdTer As BloccoMovimento, ByVal BlkOrdAcq As BloccoMovimento, ByVal BlkDDTTra As BloccoMovimento, ByVal BlkCnsParRow As BloccoMovimento, ByVal BlkCnsParOrd As BloccoMovimento, ByVal BlkDDTinFat As BloccoMovimento, ByVal BlkOrdinDDT As BloccoMovimento, ByVal ValMinOrd As Decimal, ByVal ValMaxOrd As Decimal, ByVal NotaBlk As String, ByVal NotaImp As String, ByVal Note As String, ByVal BancaAppPag As String, ByVal FattCentr As FattCentralizzata, ByVal Assicurazione As String, ByVal ValFranchigia As Decimal, ByVal CodFornCorr As String, ByVal DataObsolescenza As Integer, ByVal TipoLiquidazioneProvv As TipoLiquidazioniProvv, ByVal Cig As String, ByVal Cup As String, ByVal MeseDaSost1Pag As String, ByVal GgDaSost1Pag As String, ByVal MeseSost1Pag As String, ByVal GgSost1Pag As String, ByVal MeseDaSost2Pag As String, ByVal GgDaSost2Pag As String, ByVal MeseSost2Pag As String, ByVal GgSost2Pag As String, ByVal MeseDaSost3Pag As String, ByVal GgDaSost3Pag As String, ByVal MeseSost3Pag As String, ByVal GgSost3Pag As String, ByVal ContoContropartita As String, SoggCONAI As Boolean, ByVal FattSingolaXClieSped As Boolean, PaPr As PaPr, CodDestFatEl As String, PECDestFatEl As String, ContrattoFornitura As String, BicSwift As String, DataContratto As Integer, CodiceAmm As String, CodRitenuta As String, CentroDiCosto As String, CadenzaLiquid As CadenzaLiquidProvv, EntitaLiquid As EntitaLiquidazione, VCostoStd As String, RegimeFiscale As String, NumeroREA As String, UfficioREA As String, SocioUnico As Boolean, Liquidazione As Boolean, CapitaleSociale As Decimal, TipoSocieta As FunzioniPegasoWeb.TipoSocietà, CausaleAcqDef As String, CausaleVenDef As String, Dogana As Boolean, ModRilevRitenuta As FunzioniContabilita.ModRilevRitenuta, CodElemSost As String, MagaImpegno As String, CodCassa As String, CodEnasarco As String, TipoRigaDefAcq As TipoRigaCicloAttivo, ProdottoDefAcq As String, NonConsiderareScontoIncondizionato As Boolean, ContoRiepilogoA1 As String, ContoRiepilogoA2 As String, ContoRiepilogoA3 As String, DettagliRitiro As String, AspettoBeni1 As String, AspettoBeni2 As String, Priorita As FunzioniAnagrafiche.Priorita, NotaBlkAuto As String, Optional AggiornaDateUsrLasMod As Boolean = True) As Integer

        ' Every failure below lands in the single Catch at the end: the license check, a parse
        ' error on the current maximum, a failed execute or an unexpected row count.
        Try

            ' Without a valid license, nothing is written and the call returns -1.
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Dim I As Integer
            Dim sSQL As String
            ' Sottoconto only carries the text of the current maximum code before it is parsed.
            Dim Sottoconto As String

            ' Starting value for the new code, kept when the table has no rows yet.
            I = 1

            ' The code is derived by the method, not by the database. For example, with existing
            ' codes 1 to 41 the maximum is 41 and both new rows get 42. The read runs inside the
            ' caller's transaction.
            sSQL = "SELECT MAX(CODICE) FROM an_enti_pfin"
            Dim MiaQueryMax As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Appending "" is meant to turn a NULL maximum on an empty table into an empty string,
            ' which the check below leaves at code 1.
            Sottoconto = CStr(MiaQueryMax.ExecuteScalar() & "")
            If Sottoconto <> "" Then
                ' Integer.Parse throws if the stored maximum is not plain integer text. The catch
                ' then returns -1 before either insert has run.
                I = Integer.Parse(Sottoconto) + 1
            End If

            ' Values are appended one per column in this exact order. A column added here needs
            ' its value at the same position below, or every later value shifts one column.
            sSQL = "INSERT INTO an_enti_pfin (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,TIPOELEMENTO,ELEMENTO,MODALITAPAGAMENTO,MODCALCDATASCAD,MODALITASPEDIZIONE,MODALITACONSEGNA,VETTOREPREDEFINITO, "
            sSQL &= "DAYSANTSPED,IBAN,BANCA,ASSOGGETTAMENTIFISCALI, "
            sSQL &= "SCONTIINCONDIZIONATISURIGHE,LISTINOVENDITA,LISTINOACQUISTO,LISTINOCONTOLAVORO,PROVVIGIONECAPOZONA,RIMUOVIPROVVCAPOZONA,PROVVIGIONEAGENTE,RIMUOVIPROVVAGENTE,PROVVIGIONENEGOZIO,RIMUOVIPROVVNEGOZIO,ALIASDESCCONTABILITA,ETICHETTE,CONTOSTANDARD,NOSOLVENTE,NOTE,BANCAAPPPAG,FATTCENTRALIZ,ASSICURAZIONE,VALFRANCHIGIA,"
            ' PERCANTICIPOLIQUIDPROV and GGANTICIPOLIQUIDPROV sit between FATTSINGOLAXCLIESPED and
            ' PAPR. Their fixed zeros are appended at that same point in the values.
            sSQL &= "CODFORNCORR,DATAOBSOLESCENZA,TIPOLIQUIDPROV,CIG,CUP,MESEDASOST1,GGDASOST1,MESESOST1,GGSOST1,MESEDASOST2,GGDASOST2,MESESOST2,GGSOST2,MESEDASOST3,GGDASOST3,MESESOST3,GGSOST3,CONTOCONTROPART,SOGGCONAI,FATTSINGOLAXCLIESPED,PERCANTICIPOLIQUIDPROV,GGANTICIPOLIQUIDPROV,PAPR,CODDESTFATEL,PECDESTFATEL,CONTRATTOFORNITURA,BICSWIFT,DATACONTRATTO,CODICEAMM,CODRITENUTA,CENTRODICOSTO,CADENZALIQUID,ENTITALIQUID,VCOSTOSTD,"
            ' PWINDATE and PWINUSER close the list. Their values are the final CURRENT_TIMESTAMP
            ' and the fourth ? placeholder.
            sSQL &= "REGIMEFISCALE,NUMEROREA,UFFICIOREA,SOCIOUNICO,LIQUIDAZIONE,CAPITALESOCIALE,TIPOSOCIETA,CAUSALEACQDEF,CAUSALEVENDEF,DOGANA,MODRILEVRITENUTA,CODELEMSOST,MAGAIMPEGNO,CODCASSA,CODENASARCO,TIPORIGADEFACQ,PRODOTTODEFACQ,NONCONSIDERARESCONTOINCONDIZIONATO,CONTORIEPILOGOA1,CONTORIEPILOGOA2,CONTORIEPILOGOA3,DETTAGLIRITIRO,ASPETTOESTERIOREDEIBENI1,ASPETTOESTERIOREDEIBENI2,PRIORITA,PWINDATE,PWINUSER)"
            ' ODBC binds ? placeholders by position, and the "@" names given later are ignored.
            ' The values added at 145-148 must stay in the order PWUTENTE, PWPROGRAMMA, DITTA,
            ' then PWINUSER at the end.
            sSQL &= "VALUES(0,'','',CURRENT_TIMESTAMP,?,?,?,'',"

            ' The code goes in unquoted, right after the empty STATO literal that closes the fixed
            ' prefix of the values.
            sSQL &= I & ","
            ' Text in this first block maps Nothing to an empty string before validation. Only the
            ' validated result is placed between the single quotes written here.
            sSQL &= "'" & Utility.ValidateString(CStr(If(TipoElemento Is Nothing, "", TipoElemento)), MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(CStr(If(Elemento Is Nothing, "", Elemento)), MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(CStr(If(ModalitaPagamento Is Nothing, "", ModalitaPagamento)), MatchType.Between) & "',"
            ' VB concatenation turns an enum into its underlying number, not its name. The same
            ' holds for every enum appended below, including Priorita at 139, which is quoted.
            sSQL &= CStr(ModCalcDataScad) & ","
            sSQL &= "'" & Utility.ValidateString(CStr(If(ModalitaSpedizione Is Nothing, "", ModalitaSpedizione)), MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(CStr(If(ModalitaConsegna Is Nothing, "", ModalitaConsegna)), MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(CStr(If(VettorePredefinito Is Nothing, "", VettorePredefinito)), MatchType.Between) & "',"
            ' Integer arguments such as DaysAntSped are appended unquoted, as their plain decimal
            ' text.
            sSQL &= DaysAntSped & ","
            sSQL &= "'" & Utility.ValidateString(CStr(If(IBAN Is Nothing, "", IBAN)), MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(CStr(If(Banca Is Nothing, "", Banca)), MatchType.Between) & "',"
            ' From here on, the Nothing check is written as x & "", which also yields an empty
            ' string for Nothing.
            sSQL &= "'" & Utility.ValidateString(AssoggettamentiFiscali & "", MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(ScontiIncondizionatiSuRighe & "", MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(ListinoVendita & "", MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(ListinoAcquisto & "", MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(ListinoContoLavoro & "", MatchType.Between) & "',"
            ' Rounded to 4 decimals, then the comma is replaced so the literal stays valid SQL
            ' under a comma-decimal culture. For example, 12.34567 gives "12,3457", then
            ' "12.3457".
            sSQL &= Math.Round(ProvvigioneCapozona, 4).ToString.Replace(",", ".") & ","
            ' These three flags are stored as lowercase 'true'/'false' text. NonSolvente and the
            ' later flags are stored as integers through Convert_BooleanToInt. Keep each form as
            ' it is, to match its column.
            sSQL &= "'" & RimuoviProvvCapozona.ToString.ToLower & "',"
            ' The agent and shop commissions follow the same round-to-4-and-dot rule as the
            ' capo-zona value, and each is followed by its quoted flag.
            sSQL &= Math.Round(ProvvigioneAgente, 4).ToString.Replace(",", ".") & ","
            sSQL &= "'" & RimuoviProvvAgente.ToString.ToLower & "',"
            sSQL &= Math.Round(ProvvigioneNegozio, 4).ToString.Replace(",", ".") & ","
            ' This line fills two columns: the RIMUOVIPROVVNEGOZIO flag and the validated alias
            ' text for ALIASDESCCONTABILITA.
            sSQL &= "'" & RimuoviProvvNegozio.ToString.ToLower & "','" & Utility.ValidateString(AliasRagioneSocialeContabilita & "", MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(Etichette & "", MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(ContoStandard & "", MatchType.Between) & "',"
            ' NonSolvente fills the NOSOLVENTE column. The names differ, so match it by position,
            ' not by name.
            sSQL &= Utility.Convert_BooleanToInt(NonSolvente) & ","



            sSQL &= "'" & Utility.ValidateString(Note, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(BancaAppPag & "", MatchType.Between) & "',"
            sSQL &= FattCentr & ","
            sSQL &= "'" & Utility.ValidateString(Assicurazione & "", MatchType.Between) & "',"
            ' The deductible and the order limits at 175-176 keep 6 decimals. The commissions keep
            ' 4.
            sSQL &= Math.Round(ValFranchigia, 6).ToString.Replace(",", ".") & ","

            ' From here on, text values are trimmed before validation. The earlier fields are
            ' stored untrimmed.
            sSQL &= "'" & Utility.ValidateString((CodFornCorr & "").Trim, MatchType.Between) & "',"
            sSQL &= DataObsolescenza & ","
            ' TipoLiquidazioneProvv fills TIPOLIQUIDPROV as its number, right after the
            ' DATAOBSOLESCENZA integer.
            sSQL &= TipoLiquidazioneProvv & ","
            sSQL &= "'" & Utility.ValidateString((Cig & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((Cup & "").Trim, MatchType.Between) & "',"
            ' The three payment-replacement groups each take four values, in the order MESEDASOST,
            ' GGDASOST, MESESOST, GGSOST, matching groups 1 to 3 in the column list.
            sSQL &= "'" & Utility.ValidateString((MeseDaSost1Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((GgDaSost1Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((MeseSost1Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((GgSost1Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((MeseDaSost2Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((GgDaSost2Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((MeseSost2Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((GgSost2Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((MeseDaSost3Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((GgDaSost3Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((MeseSost3Pag & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((GgSost3Pag & "").Trim, MatchType.Between) & "',"
            ' ContoContropartita fills CONTOCONTROPART, the last text column before the integer
            ' flags.
            sSQL &= "'" & Utility.ValidateString((ContoContropartita & "").Trim, MatchType.Between) & "',"
            ' SOGGCONAI and FATTSINGOLAXCLIESPED are integer flags from Convert_BooleanToInt. The
            ' two fixed zeros come right after them.
            sSQL &= Utility.Convert_BooleanToInt(SoggCONAI) & ","
            sSQL &= Utility.Convert_BooleanToInt(FattSingolaXClieSped) & ","

            ' PERCANTICIPOLIQUIDPROV and GGANTICIPOLIQUIDPROV have no parameter and always start
            ' at zero.
            sSQL &= "0,0,"

            sSQL &= PaPr & ","
            sSQL &= "'" & Utility.ValidateString((CodDestFatEl & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((PECDestFatEl & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((ContrattoFornitura & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((BicSwift & "").Trim, MatchType.Between) & "',"
            ' DataContratto, like DataObsolescenza, is an Integer and is written as a bare number
            ' with no quoting or conversion.
            sSQL &= DataContratto & ","
            sSQL &= "'" & Utility.ValidateString((CodiceAmm & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((CodRitenuta & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((CentroDiCosto & "").Trim, MatchType.Between) & "',"
            ' CadenzaLiquid and EntitaLiquid are written as numbers in CADENZALIQUID and
            ' ENTITALIQUID, followed by the VCOSTOSTD text.
            sSQL &= CadenzaLiquid & ","
            sSQL &= EntitaLiquid & ","
            sSQL &= "'" & Utility.ValidateString((VCostoStd & "").Trim, MatchType.Between) & "',"

            ' REGIMEFISCALE starts the last column group. The values from here to PRIORITA must
            ' keep that group's order.
            sSQL &= "'" & Utility.ValidateString((RegimeFiscale & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((NumeroREA & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((UfficioREA & "").Trim, MatchType.Between) & "',"
            sSQL &= Utility.Convert_BooleanToInt(SocioUnico) & ","
            sSQL &= Utility.Convert_BooleanToInt(Liquidazione) & ","
            ' Unlike the other amounts, this uses AwayFromZero rounding at 6 decimals. For
            ' example, 0.0000005 becomes 0.000001.
            sSQL &= Math.Round(CapitaleSociale, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' TipoSocieta is written as its number, between CAPITALESOCIALE and CAUSALEACQDEF.
            sSQL &= TipoSocieta & ","
            sSQL &= "'" & Utility.ValidateString((CausaleAcqDef & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((CausaleVenDef & "").Trim, MatchType.Between) & "',"
            sSQL &= Utility.Convert_BooleanToInt(Dogana) & ","

            ' ModRilevRitenuta comes after DOGANA and before CODELEMSOST, both in the column list
            ' and in the values.
            sSQL &= ModRilevRitenuta & ","
            sSQL &= "'" & Utility.ValidateString((CodElemSost & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((MagaImpegno & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((CodCassa & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((CodEnasarco & "").Trim, MatchType.Between) & "',"


            ' TipoRigaDefAcq is appended unquoted, while PRODOTTODEFACQ after it is quoted text.
            sSQL &= TipoRigaDefAcq & ","
            sSQL &= "'" & Utility.ValidateString((ProdottoDefAcq & "").Trim, MatchType.Between) & "',"
            sSQL &= Utility.Convert_BooleanToInt(NonConsiderareScontoIncondizionato) & ","

            sSQL &= "'" & Utility.ValidateString((ContoRiepilogoA1 & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((ContoRiepilogoA2 & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((ContoRiepilogoA3 & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((DettagliRitiro & "").Trim, MatchType.Between) & "',"
            ' AspettoBeni1 and AspettoBeni2 fill ASPETTOESTERIOREDEIBENI1 and
            ' ASPETTOESTERIOREDEIBENI2.
            sSQL &= "'" & Utility.ValidateString((AspettoBeni1 & "").Trim, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString((AspettoBeni2 & "").Trim, MatchType.Between) & "',"

            ' Priorita is the last caller value before the two audit columns.
            sSQL &= "'" & Priorita & "',"

            ' This ? is the fourth placeholder, bound to Login.Utente by the last AddWithValue
            ' below.
            sSQL &= "CURRENT_TIMESTAMP,?"
            sSQL &= ")"

            Dim MiaQuery As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' There are four ? placeholders in the text and four values added here. Adding or
            ' removing a ? needs a value added or removed at the matching position.
            MiaQuery.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            MiaQuery.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            MiaQuery.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' PWINUSER receives the same Login.Utente as PWUTENTE, so the creator and the writer
            ' of the new row are the same user.
            MiaQuery.Parameters.AddWithValue("@PWINUSER", Login.Utente & "")
            ' Exactly one row must be reported. Any other count throws, and the catch turns it
            ' into -1.
            If MiaQuery.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciParametroFinanziario_Dati")

            ' The block row has only three placeholders: PWUTENTE, DITTA and PWINUSER. PWPROGRAMMA
            ' is written here as an empty literal, while the pfin row binds the program name to
            ' it.
            sSQL = "INSERT INTO an_enti_blk(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICE, ELEMENTO, TIPOELEMENTO, " &
                " BLKOFFVEN, BLKORDVEN, BLKALLVEN, BLKDDTVEN, BLKFATVEN, BLKFATPRO, BLKNOTCRE, BLKORDTER, " &
                " BLKORDACQ, BLKDDTTRA, BLKCNSPARROW, BLKCNSPARORD, BLKDDTINFAT, BLKORDINDDT, VALMINORD, VALMAXORD, NOTABLK, NOTAIMP, NOTABLKAUTO," &
                " OBLKOFFVEN,OBLKORDVEN,OBLKALLVEN,OBLKDDTVEN,OBLKFATVEN,OBLKFATPRO,OBLKNOTCRE,OBLKORDTER,OBLKORDACQ,OBLKDDTTRA,OBLKCNSPARROW,OBLKCNSPARORD,OBLKDDTINFAT,OBLKORDINDDT,DATELASTMOD,USRLASTMOD,PWINDATE,PWINUSER)VALUES" &
                " (0,'', '', CURRENT_TIMESTAMP, ?, '', ?, '',"

            sSQL &= I & ","
            sSQL &= "'" & Utility.ValidateString(CStr(If(Elemento Is Nothing, "", Elemento)), MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(CStr(If(TipoElemento Is Nothing, "", TipoElemento)), MatchType.Between) & "',"

            ' The 14 TipoBlocco values follow the BLK column order. The OrigineBlocco values at
            ' 181 must follow the same order for the OBLK columns.
            sSQL &= BlkOffVen.TipoBlocco & ","
            sSQL &= BlkOrdVen.TipoBlocco & ","
            sSQL &= BlkAllVen.TipoBlocco & ","
            sSQL &= BlkDDTVen.TipoBlocco & ","
            sSQL &= BlkFatVen.TipoBlocco & ","
            sSQL &= BlkFatPro.TipoBlocco & ","
            sSQL &= BlkNotCre.TipoBlocco & ","
            sSQL &= BlkOrdTer.TipoBlocco & ","
            sSQL &= BlkOrdAcq.TipoBlocco & ","
            sSQL &= BlkDDTTra.TipoBlocco & ","
            sSQL &= BlkCnsParRow.TipoBlocco & ","
            sSQL &= BlkCnsParOrd.TipoBlocco & ","
            sSQL &= BlkDDTinFat.TipoBlocco & ","
            sSQL &= BlkOrdinDDT.TipoBlocco & ","
            ' The order limits use the default to-even rounding. For example, 1234.5678915 and
            ' 1234.5678925 both become 1234.567892, and a comma separator is then replaced by a
            ' dot.
            sSQL &= Math.Round(ValMinOrd, 6).ToString.Replace(",", ".") & ","
            sSQL &= Math.Round(ValMaxOrd, 6).ToString.Replace(",", ".") & ","
            ' The three notes are passed to ValidateString as given, untrimmed, in the column
            ' order NOTABLK, NOTAIMP, NOTABLKAUTO.
            sSQL &= "'" & Utility.ValidateString(NotaBlk, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(NotaImp, MatchType.Between) & "',"
            sSQL &= "'" & Utility.ValidateString(NotaBlkAuto, MatchType.Between) & "',"

            ' BlkOffVen.OrigineBlocco lands in OBLKOFFVEN, and so on down to
            ' BlkOrdinDDT.OrigineBlocco in OBLKORDINDDT, the last column before DATELASTMOD.
            sSQL &= BlkOffVen.OrigineBlocco & ","
            sSQL &= BlkOrdVen.OrigineBlocco & ","
            sSQL &= BlkAllVen.OrigineBlocco & ","
            sSQL &= BlkDDTVen.OrigineBlocco & ","
            sSQL &= BlkFatVen.OrigineBlocco & ","
            sSQL &= BlkFatPro.OrigineBlocco & ","
            sSQL &= BlkNotCre.OrigineBlocco & ","
            sSQL &= BlkOrdTer.OrigineBlocco & ","
            sSQL &= BlkOrdAcq.OrigineBlocco & ","
            sSQL &= BlkDDTTra.OrigineBlocco & ","
            sSQL &= BlkCnsParRow.OrigineBlocco & ","
            sSQL &= BlkCnsParOrd.OrigineBlocco & ","
            sSQL &= BlkDDTinFat.OrigineBlocco & ","
            sSQL &= BlkOrdinDDT.OrigineBlocco & ","

            ' When the flag is False, DATELASTMOD is left NULL, but USRLASTMOD is still set to the
            ' current user.
            If AggiornaDateUsrLasMod Then
                ' With the default True, DATELASTMOD gets the same insert time as PWINDATE.
                sSQL &= "CURRENT_TIMESTAMP,"
                ' USRLASTMOD is written as a validated quoted literal, not as a bound parameter
                ' like PWUTENTE.
                sSQL &= "'" & Utility.ValidateString(Login.Utente & "", MatchType.Between) & "',"
            Else
                sSQL &= "NULL,"
                sSQL &= "'" & Utility.ValidateString(Login.Utente & "", MatchType.Between) & "',"
            End If

            ' PWINDATE, then the third ? for PWINUSER.
            sSQL &= "CURRENT_TIMESTAMP,?"
            sSQL &= ")"
            ' A new command replaces the first one on the same connection and transaction. The
            ' parameters added here are the only ones this statement receives.
            MiaQuery = New OdbcCommand(sSQL, DBdata, DBdataTran)
            MiaQuery.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            MiaQuery.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            MiaQuery.Parameters.AddWithValue("@PWINUSER", Login.Utente & "")
            If MiaQuery.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciParametroFinanziario_DatiBlocchi")

            ' The same code was used for both rows.
            Return I

        Catch ex As Exception

            ' Errors are logged with the user and not rethrown, so the caller only sees -1.
            Utility.LogRecord(ex, Login.Utente)

            ' -1 cannot be mistaken for a real code, because codes start at 1 and each new one is
            ' one above the current maximum.
            Return -1

        End Try

    End Function

End Class
