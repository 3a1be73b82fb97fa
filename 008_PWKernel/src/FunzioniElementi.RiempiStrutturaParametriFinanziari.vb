' Builds one ParametriFinanziari object from the row that an enumerator currently points at,
' copying each named column into a property. The caller must advance the enumerator so that
' MoveNext returned True before calling, because only Current is read and the enumerator is never
' moved here. Four flag columns are parsed from text with Boolean.Parse when they are not blank,
' and three date columns are copied only when they are not DBNull. Every other column is assigned
' directly through late-bound conversion. Any exception is logged with the current login user and
' Nothing is returned, so callers must check for Nothing before using the result.
Imports TelnoVan
Partial Public Class FunzioniElementi
#Region "Parametri Finanziari"
    ''' <summary>
    ''' Current is typed Object, so each Item("NAME") call is resolved at run time. The row must
    ''' expose a name-indexed Item. A missing column, or a value that cannot convert to the
    ''' property's type, throws, and the Catch then returns Nothing for the whole row.
    ''' </summary>
    Public Function RiempiStrutturaParametriFinanziari(ByVal RigheDati As IEnumerator) As ParametriFinanziari
        Try
            Dim Elemento As New ParametriFinanziari
            ' Columns assigned directly get no DBNull check. A database null reaching a property
            ' whose type cannot take DBNull throws like any other bad value.
            Elemento.Inuse = RigheDati.Current.Item("INUSE")
            Elemento.UserInuse = RigheDati.Current.Item("USERINUSE")
            Elemento.PrgInuse = RigheDati.Current.Item("PRGINUSE")
            Elemento.PWData = RigheDati.Current.Item("PWDATA")
            Elemento.PWUtente = RigheDati.Current.Item("PWUTENTE")
            Elemento.PWProgramma = RigheDati.Current.Item("PWPROGRAMMA")
            Elemento.Stato = RigheDati.Current.Item("STATO")
            Elemento.Codice = RigheDati.Current.Item("CODICE")
            Elemento.Elemento = RigheDati.Current.Item("ELEMENTO")
            Elemento.TipoElemento = RigheDati.Current.Item("TIPOELEMENTO")
            Elemento.IBAN = RigheDati.Current.Item("IBAN")
            Elemento.Banca = RigheDati.Current.Item("BANCA")
            ' The column name here is plural while the property name is singular. Searching by
            ' property name will not find the query column that feeds it.
            Elemento.AssoggettamentoFiscale = RigheDati.Current.Item("ASSOGGETTAMENTIFISCALI")
            Elemento.ModalitaConsegna = RigheDati.Current.Item("MODALITACONSEGNA")
            Elemento.ModalitaPagamento = RigheDati.Current.Item("MODALITAPAGAMENTO")
            Elemento.ModalitaCalcDataScad = RigheDati.Current.Item("MODCALCDATASCAD")
            Elemento.ModalitaSpedizione = RigheDati.Current.Item("MODALITASPEDIZIONE")
            Elemento.Vettore = RigheDati.Current.Item("VETTOREPREDEFINITO")
            ' Like the other numeric columns, DAYSANTSPED is converted late-bound into whatever
            ' type DaysAntSped declares. A non-numeric string here fails the whole row.
            Elemento.DaysAntSped = RigheDati.Current.Item("DAYSANTSPED")
            Elemento.ScontiIncodizionatiSuRighe = RigheDati.Current.Item("SCONTIINCONDIZIONATISURIGHE")
            Elemento.ListinoVendita = RigheDati.Current.Item("LISTINOVENDITA")
            Elemento.ListinoAcquisto = RigheDati.Current.Item("LISTINOACQUISTO")
            Elemento.ListinoContoLavoro = RigheDati.Current.Item("LISTINOCONTOLAVORO")
            Elemento.ProvvigioneCapozona = RigheDati.Current.Item("PROVVIGIONECAPOZONA")
            ' The flag is reset to False first, so a blank or null column leaves it False.
            ' Concatenating with "" turns DBNull or Nothing into "" before Trim, so the test never
            ' calls Trim on a null. Boolean.Parse accepts True or False in any case, with
            ' surrounding spaces. For example, " true " gives True, while "1" or "S" throws
            ' FormatException and the function returns Nothing.
            Elemento.RimuoviProvvCapozona = False
            If (RigheDati.Current.Item("RIMUOVIPROVVCAPOZONA") & "").trim <> "" Then Elemento.RimuoviProvvCapozona = Boolean.Parse(RigheDati.Current.Item("RIMUOVIPROVVCAPOZONA"))
            Elemento.ProvvigioneAgente = RigheDati.Current.Item("PROVVIGIONEAGENTE")
            Elemento.RimuoviProvvAgente = False
            ' Same blank-means-False rule and same Boolean.Parse limits as the capozona flag
            ' above.
            If (RigheDati.Current.Item("RIMUOVIPROVVAGENTE") & "").trim <> "" Then Elemento.RimuoviProvvAgente = Boolean.Parse(RigheDati.Current.Item("RIMUOVIPROVVAGENTE"))
            Elemento.ProvvigioneNegozio = RigheDati.Current.Item("PROVVIGIONENEGOZIO")
            Elemento.RimuoviProvvNegozio = False
            ' Same pattern again; the three removal flags are handled identically.
            If (RigheDati.Current.Item("RIMUOVIPROVVNEGOZIO") & "").trim <> "" Then Elemento.RimuoviProvvNegozio = Boolean.Parse(RigheDati.Current.Item("RIMUOVIPROVVNEGOZIO"))
            Elemento.AliasRagioneSocialeContabilita = RigheDati.Current.Item("ALIASDESCCONTABILITA")
            Elemento.Etichette = RigheDati.Current.Item("ETICHETTE")
            Elemento.ContoStandard = RigheDati.Current.Item("CONTOSTANDARD")
            Elemento.NonSolvente = RigheDati.Current.Item("NOSOLVENTE")

            ' Campi blocco presi dalla riga dati
            Elemento.BlkOffVen = RigheDati.Current.Item("BLKOFFVEN")
            ' Each Blk property is paired with an Ori property filled from the same column name
            ' with a leading O added. Keep both in step when adding a new block column.
            Elemento.OriBlkOffVen = RigheDati.Current.Item("OBLKOFFVEN")
            Elemento.BlkOrdVen = RigheDati.Current.Item("BLKORDVEN")
            Elemento.OriBlkOrdVen = RigheDati.Current.Item("OBLKORDVEN")
            Elemento.BlkAllVen = RigheDati.Current.Item("BLKALLVEN")
            Elemento.OriBlkAllVen = RigheDati.Current.Item("OBLKALLVEN")
            Elemento.BlkDDTVen = RigheDati.Current.Item("BLKDDTVEN")
            Elemento.OriBlkDDTVen = RigheDati.Current.Item("OBLKDDTVEN")
            Elemento.BlkFatVen = RigheDati.Current.Item("BLKFATVEN")
            Elemento.OriBlkFatVen = RigheDati.Current.Item("OBLKFATVEN")
            Elemento.BlkFatPro = RigheDati.Current.Item("BLKFATPRO")
            Elemento.OriBlkFatPro = RigheDati.Current.Item("OBLKFATPRO")
            Elemento.BlkNotCre = RigheDati.Current.Item("BLKNOTCRE")
            Elemento.OriBlkNotCre = RigheDati.Current.Item("OBLKNOTCRE")
            Elemento.BlkOrdTer = RigheDati.Current.Item("BLKORDTER")
            Elemento.OriBlkOrdTer = RigheDati.Current.Item("OBLKORDTER")
            Elemento.BlkOrdAcq = RigheDati.Current.Item("BLKORDACQ")
            Elemento.OriBlkOrdAcq = RigheDati.Current.Item("OBLKORDACQ")
            Elemento.BlkDDTTra = RigheDati.Current.Item("BLKDDTTRA")
            Elemento.OriBlkDDTTra = RigheDati.Current.Item("OBLKDDTTRA")
            Elemento.BlkCnsParRow = RigheDati.Current.Item("BLKCNSPARROW")
            Elemento.OriBlkCnsParRow = RigheDati.Current.Item("OBLKCNSPARROW")
            Elemento.BlkCnsParOrd = RigheDati.Current.Item("BLKCNSPARORD")
            Elemento.OriBlkCnsParOrd = RigheDati.Current.Item("OBLKCNSPARORD")
            Elemento.BlkDDTinFat = RigheDati.Current.Item("BLKDDTINFAT")
            Elemento.OriBlkDDTinFat = RigheDati.Current.Item("OBLKDDTINFAT")
            Elemento.BlkOrdinDDT = RigheDati.Current.Item("BLKORDINDDT")
            Elemento.OriBlkOrdinDDT = RigheDati.Current.Item("OBLKORDINDDT")
            ' DateLastModBlocco is assigned only when DATELASTMOD is not DBNull, so a null keeps
            ' the value the new object already holds. USRLASTMOD on the next line has no such
            ' check.
            If RigheDati.Current.Item("DATELASTMOD") IsNot DBNull.Value Then Elemento.DateLastModBlocco = RigheDati.Current.Item("DATELASTMOD")
            Elemento.UserLastModBlocco = RigheDati.Current.Item("USRLASTMOD")

            ' From here on, plain columns are again copied directly. The same late-bound
            ' conversion and exception rules apply as in the first block.
            Elemento.ValMinOrd = RigheDati.Current.Item("VALMINORD")
            Elemento.ValMaxOrd = RigheDati.Current.Item("VALMAXORD")
            Elemento.NotaBlk = RigheDati.Current.Item("NOTABLK")
            Elemento.NotaImp = RigheDati.Current.Item("NOTAIMP")
            Elemento.NotaBlkAuto = RigheDati.Current.Item("NOTABLKAUTO")
            Elemento.Note = RigheDati.Current.Item("NOTE")
            Elemento.BancaAppPag = RigheDati.Current.Item("BANCAAPPPAG")
            Elemento.FattCentr = RigheDati.Current.Item("FATTCENTRALIZ")
            Elemento.Assicurazione = RigheDati.Current.Item("ASSICURAZIONE")
            ' VB is case-insensitive, so the lowercase "elemento" refers to the same local
            ' variable.
            elemento.ValFranchigia = RigheDati.Current.Item("VALFRANCHIGIA")
            Elemento.CodFornCorr = RigheDati.Current.Item("CODFORNCORR")
            Elemento.DataObsolescenza = RigheDati.Current.Item("DATAOBSOLESCENZA")
            Elemento.TipoLiquidazioneProvv = RigheDati.Current.Item("TIPOLIQUIDPROV")
            Elemento.Cig = RigheDati.Current.Item("CIG")
            Elemento.Cup = RigheDati.Current.Item("CUP")
            ' Three groups of four columns follow, numbered 1 to 3. Each group fills two Mese and
            ' two Gg properties with the same suffix number, and the groups differ only in that
            ' digit.
            Elemento.MeseDaSost1Pag = RigheDati.Current.Item("MESEDASOST1")
            Elemento.GgDaSost1Pag = RigheDati.Current.Item("GGDASOST1")
            Elemento.MeseSost1Pag = RigheDati.Current.Item("MESESOST1")
            Elemento.GgSost1Pag = RigheDati.Current.Item("GGSOST1")
            Elemento.MeseDaSost2Pag = RigheDati.Current.Item("MESEDASOST2")
            Elemento.GgDaSost2Pag = RigheDati.Current.Item("GGDASOST2")
            Elemento.MeseSost2Pag = RigheDati.Current.Item("MESESOST2")
            Elemento.GgSost2Pag = RigheDati.Current.Item("GGSOST2")
            Elemento.MeseDaSost3Pag = RigheDati.Current.Item("MESEDASOST3")
            Elemento.GgDaSost3Pag = RigheDati.Current.Item("GGDASOST3")
            Elemento.MeseSost3Pag = RigheDati.Current.Item("MESESOST3")
            Elemento.GgSost3Pag = RigheDati.Current.Item("GGSOST3")
            Elemento.ContoContropartita = RigheDati.Current.Item("CONTOCONTROPART")
            Elemento.SoggCONAI = RigheDati.Current.Item("SOGGCONAI")
            Elemento.FattSingolaXClieSped = RigheDati.Current.Item("FATTSINGOLAXCLIESPED")
            Elemento.PercentualeAnticipoLiquidProvv = RigheDati.Current.Item("PERCANTICIPOLIQUIDPROV")
            Elemento.GiorniAnticipoLiquidProvv = RigheDati.Current.Item("GGANTICIPOLIQUIDPROV")
            Elemento.PaPr = RigheDati.Current.Item("PAPR")
            Elemento.CodDestFatEl = RigheDati.Current.Item("CODDESTFATEL")
            Elemento.PecDestFatEl = RigheDati.Current.Item("PECDESTFATEL")
            Elemento.ContrattoFornitura = RigheDati.Current.Item("CONTRATTOFORNITURA")
            Elemento.BicSwift = RigheDati.Current.Item("BICSWIFT")
            ' DATACONTRATTO, like DATAOBSOLESCENZA earlier, goes through the direct-assignment
            ' path rather than the DBNull test used for the other dates.
            Elemento.DataContratto = RigheDati.Current.Item("DATACONTRATTO")
            Elemento.CodiceAmm = RigheDati.Current.Item("CODICEAMM")
            Elemento.CodRitenuta = RigheDati.Current.Item("CODRITENUTA")
            Elemento.CentroDiCosto = RigheDati.Current.Item("CENTRODICOSTO")
            Elemento.CadenzaLiquid = RigheDati.Current.Item("CADENZALIQUID")
            Elemento.EntitaLiquid = RigheDati.Current.Item("ENTITALIQUID")
            Elemento.VCostoStd = RigheDati.Current.Item("VCOSTOSTD")
            Elemento.RegimeFiscale = RigheDati.Current.Item("REGIMEFISCALE")
            Elemento.NumeroREA = RigheDati.Current.Item("NUMEROREA")
            Elemento.UfficioREA = RigheDati.Current.Item("UFFICIOREA")
            Elemento.CapitaleSociale = RigheDati.Current.Item("CAPITALESOCIALE")
            Elemento.SocioUnico = RigheDati.Current.Item("SOCIOUNICO")
            Elemento.Liquidazione = RigheDati.Current.Item("LIQUIDAZIONE")
            Elemento.TipoSocieta = RigheDati.Current.Item("TIPOSOCIETA")
            Elemento.CausaleAcqDef = RigheDati.Current.Item("CAUSALEACQDEF")
            Elemento.CausaleVenDef = RigheDati.Current.Item("CAUSALEVENDEF")
            Elemento.Dogana = RigheDati.Current.Item("DOGANA")
            Elemento.ModRilevRitenuta = RigheDati.Current.Item("MODRILEVRITENUTA")
            Elemento.CodElemSost = RigheDati.Current.Item("CODELEMSOST")
            Elemento.MagaImpegno = RigheDati.Current.Item("MAGAIMPEGNO")
            Elemento.CodCassa = RigheDati.Current.Item("CODCASSA")
            Elemento.CodEnasarco = RigheDati.Current.Item("CODENASARCO")
            ' Unlike the three removal flags, this property gets no False default here. A blank
            ' column leaves whatever value ParametriFinanziari gives it on construction, while
            ' non-blank text must still satisfy Boolean.Parse.
            If (RigheDati.Current.Item("NONCONSIDERARESCONTOINCONDIZIONATO") & "").trim <> "" Then Elemento.NonConsiderareScontoIncondizionato = Boolean.Parse(RigheDati.Current.Item("NONCONSIDERARESCONTOINCONDIZIONATO"))
            Elemento.TipoRigaDefAcq = RigheDati.Current.Item("TIPORIGADEFACQ")
            Elemento.ProdottoDefAcq = RigheDati.Current.Item("PRODOTTODEFACQ")
            Elemento.ContoRiepilogoA1 = RigheDati.Current.Item("CONTORIEPILOGOA1")
            Elemento.ContoRiepilogoA2 = RigheDati.Current.Item("CONTORIEPILOGOA2")
            Elemento.ContoRiepilogoA3 = RigheDati.Current.Item("CONTORIEPILOGOA3")
            Elemento.DettagliRitiro = RigheDati.Current.Item("DETTAGLIRITIRO")
            Elemento.AspettoBeni1 = RigheDati.Current.Item("ASPETTOESTERIOREDEIBENI1")
            Elemento.AspettoBeni2 = RigheDati.Current.Item("ASPETTOESTERIOREDEIBENI2")
            Elemento.Priorita = RigheDati.Current.Item("PRIORITA")
            ' Two sets of PW tracking columns come from the same row. The ones without a suffix go
            ' to the Pfin properties, and the ones ending in BLK go to the Blk properties. Only
            ' the two date columns are guarded against DBNull.
            If RigheDati.Current.Item("PWINDATE") IsNot DBNull.Value Then Elemento.PWInDatePfin = RigheDati.Current.Item("PWINDATE")
            Elemento.PWInUserPfin = RigheDati.Current.Item("PWINUSER")
            If RigheDati.Current.Item("PWINDATEBLK") IsNot DBNull.Value Then Elemento.PWInDateBlk = RigheDati.Current.Item("PWINDATEBLK")
            Elemento.PWInUserBlk = RigheDati.Current.Item("PWINUSERBLK")
            Elemento.PWDataBlk = RigheDati.Current.Item("PWDATABLK")
            Elemento.PWUtenteBlk = RigheDati.Current.Item("PWUTENTEBLK")
            ' The object is returned only after every assignment succeeded. No partially filled
            ' instance ever leaves this method.
            Return Elemento
        Catch ex As Exception
            ' The exception is logged against the user in Login.Utente and then swallowed. A
            ' single bad column therefore makes the caller see Nothing rather than an error.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region


End Class
