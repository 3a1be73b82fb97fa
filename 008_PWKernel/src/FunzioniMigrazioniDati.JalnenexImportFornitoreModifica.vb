' Updates an existing supplier from the current row of an import reader, inside a transaction the
' caller supplies, and builds the alias-to-country table that this update looks countries up in.
' The update runs in a fixed order: it loads the stored supplier, resolves its country and
' language, creates the category if needed, rewrites the master record, adds the address if no
' identical one exists, creates or updates the payment method, creates or updates the
' unconditional discount, and finally inserts or modifies the financial parameters. The
' payment-method hashtable is passed ByRef and grows across calls, so each payment code is written
' at most once per table. Both functions catch every exception, log it under CodiceTask and return
' False or Nothing rather than throwing.
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniElementi

Partial Public Class FunzioniMigrazioniDati

#Region "Variabili Private"

#End Region

    ''' <summary>
    ''' Returns True only when every step succeeds; any failed step throws an exception with an
    ''' "er_" tag and the supplier or record code, which the Catch turns into False. The method
    ''' never commits or rolls back DBDataTran, so the caller decides what happens to the partial
    ''' writes of a failed row.
    ''' </summary>
    Private Function JALNENEX_ImportFornitore_Modifica(ByRef DBSqlServer As Data.Odbc.OdbcConnection, ByRef DBData As Data.Odbc.OdbcConnection, ByRef DBDataTran As Data.Odbc.OdbcTransaction, ByRef DBRead As IDataReader, ByRef DBDataRead As Data.Odbc.OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal HashNazioni As Hashtable, ByRef HashModPag As Hashtable, ByRef HashScoInc As Hashtable, ByVal CodFornitore As String) As Boolean
        Try
            Dim FunzElementi As New FunzioniElementi(Login)
            Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim FunzModPag As New FunzioniModalitaPagamento(Login)

            ' All addresses are loaded (RecuperaTutti) because the duplicate-address check below
            ' compares against Fornitore.Indirizzi. An empty Codice means the supplier was not
            ' found, so the row fails.
            Dim Fornitore As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, CodFornitore, FunzioniElementi.ModalitaRecuperoindirizzi.RecuperaTutti, False, False, False, False, False)
            If Trim(Fornitore.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodFornitore)

            Dim DBCmd As Data.Odbc.OdbcCommand = Nothing
            Dim MySql As String = ""

            ' The stored country is the default. It is replaced only when the trimmed Nazione
            ' column matches a key of HashNazioni, so an unknown or empty alias leaves the
            ' supplier's country unchanged.
            Dim CodNazione As Integer = Fornitore.Nazione
            If HashNazioni.ContainsKey((DBRead("Nazione") & "").ToString.Trim) Then CodNazione = HashNazioni((DBRead("Nazione") & "").ToString.Trim).Codice
            ' The country is read through DBDataRead, not the transaction connection. A Codice
            ' that is not positive means the lookup failed.
            Dim NazioneForn As FunzioniAnagrafiche.Nazione = FunzAnagrafiche.RecuperaNazione(DBDataRead, CodNazione)
            If Not NazioneForn.Codice > 0 Then Throw New Exception("er_RecuperaNazione")

            ' The language always follows the resolved country, and the currency is always set to
            ' EUR, whatever the stored supplier had.
            Dim CodiceLingua As String = NazioneForn.CodiceLingua
            Dim RagioneSociale As String = (DBRead("RagioneSociale") & "").trim
            Dim Valuta As String = "EUR"

            Dim CodCategoria As String = ""
            ' An empty CodMacrocategoria leaves CodCategoria empty, and that empty string is still
            ' passed to ModificaElemento below.
            If (DBRead("CodMacrocategoria") & "").trim <> "" Then
                CodCategoria = (DBRead("CodMacrocategoria") & "").trim
                ' The category row is inserted only when ControllaCodice returns True for this
                ' code. When it returns False, the code is used as it is without writing the
                ' category.
                If FunzAnagrafiche.ControllaCodice(Login.DBAziendaString, "an_enti_categ", CodCategoria, True) Then
                    ' Code and description are concatenated into the SQL after ValidateString;
                    ' only DITTA is bound as a parameter. New categories get priority -2 and apply
                    ' to both customers and suppliers.
                    MySql = "INSERT INTO an_enti_categ (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,PRIORITA,TIPIELEMENTO) VALUES ("
                    MySql = MySql & "0,'','',CURRENT_TIMESTAMP,'','',?,'',"
                    MySql = MySql & "'" & Utility.ValidateString(CodCategoria, MatchType.StringaSQL) & "',"
                    MySql = MySql & "'" & Utility.ValidateString((DBRead("Macrocategoria") & "").trim, MatchType.StringaSQL) & "',"
                    MySql = MySql & CStr(-2) & ","
                    MySql &= "'CLIENTE,FORNITORE'"
                    MySql &= ")"
                    DBCmd = New Data.Odbc.OdbcCommand(MySql, DBData, DBDataTran)
                    DBCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
                    If Not DBCmd.ExecuteNonQuery > 0 Then Throw New Exception("er_insert_an_enti_categ_" & CodCategoria)
                End If
            End If

            ' Only the name, language, country, currency and category come from the import row.
            ' Every other argument is the value just loaded, so those fields are written back
            ' unchanged.
            If Not FunzElementi.ModificaElemento(DBData, DBDataTran, Fornitore.Codice, Fornitore.Tipo, RagioneSociale, Fornitore.PartitaIVA, Fornitore.CodiceFiscale, Fornitore.Persona, CodiceLingua, NazioneForn.Codice, Fornitore.Zona, Valuta, CodCategoria, Fornitore.Sigla, Fornitore.ClasseISIC, Fornitore.Fascia) Then Throw New Exception("er_ModificaElemento_" & CodFornitore)

            Dim Indirizzo As String = (DBRead("Indirizzo") & "").trim
            Dim Cap As String = (DBRead("Cap") & "").trim
            Dim Citta As String = (DBRead("Citta") & "").trim
            Dim Provincia As String = (DBRead("Provincia") & "").trim
            ' The address country is always 82 and the street number is always empty. The row's
            ' Nazione column is not used for the address.
            Dim NazioneIndirizzo As Integer = 82
            Dim Civico As String = ""
            Dim NuovoIndirizzo As Boolean = True
            ' An address counts as existing only when street, number, locality, postcode and
            ' country all match exactly. The province is not compared, so a row that differs only
            ' in province adds no address. The import values are trimmed but the stored values are
            ' compared as they are.
            For Each Ind As FunzioniElementi.AnagraficaIndirizzo In Fornitore.Indirizzi
                If Ind.Via = Indirizzo AndAlso Ind.Civico = Civico AndAlso Ind.Localita = Citta AndAlso Ind.CAP = Cap AndAlso Ind.Nazione = NazioneIndirizzo Then NuovoIndirizzo = False
            Next
            If NuovoIndirizzo Then
                ' InserisciIndirizzo returns a number, and only a positive result counts as
                ' success.
                If Not FunzElementi.InserisciIndirizzo(DBData, DBDataTran, CodFornitore, "", Trim(Indirizzo), Trim(Civico), Trim(Citta), Trim(Provincia), Trim(Cap), CStr(NazioneIndirizzo), "", "", "", "", "S", "", "", "", "", "", "", FunzioniElementi.PrenotazioneSpedizione.Nessuna, "") > 0 Then Throw New Exception("er_InserisciIndirizzo_" & CodFornitore)
            End If

            Dim ModPag As FunzioniModalitaPagamento.ModalitaPagamento = Nothing
            Dim CodPagamento As String = (DBRead("CodicePagamento") & "").Trim
            ' An empty payment code skips all payment-method work. The empty code is still written
            ' into the financial parameters below.
            If Trim(CodPagamento) <> "" Then
                ' A code already in HashModPag was created or updated earlier with the same table,
                ' so it is not touched again.
                If Not HashModPag.ContainsKey(Trim(CodPagamento)) Then
                    ModPag = FunzModPag.RecuperaModalitaPagamento(DBData, DBDataTran, Trim(CodPagamento), False)
                    If Trim(ModPag.Codice) = "" Then
                        ' A missing payment method is created with defaults: fixed instalments,
                        ' one instalment, uniform VAT split and the import description. It is then
                        ' read back so that ModPag holds the stored record.
                        If Not FunzModPag.InserisciModalitaPagamento(DBData, DBDataTran, Trim(CodPagamento), (DBRead("Pagamento") & "").trim, FunzioniModalitaPagamento.TipoRate.Fisse, "", 1, 0, False, 0, 0, FunzioniModalitaPagamento.DistribuzioneIva.Uniforme, False, 0, 0, "", FunzioniModalitaPagamento.tipoScontoPag.totale, "", "", "", "", "", "", "", "", "", "", "", "", "", 0, 0) Then Throw New Exception("er_inserisciModPag_" & CodPagamento)
                        ModPag = FunzModPag.RecuperaModalitaPagamento(DBData, DBDataTran, Trim(CodPagamento), False)
                        If Trim(ModPag.Codice) = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" & Trim(CodPagamento))
                    Else
                        ' For an existing method only the description comes from the import row.
                        ' Every other field is passed back from the record just read.
                        If Not FunzModPag.ModificaModalitaPagamento(DBData, DBDataTran, ModPag.Codice, (DBRead("Pagamento") & "").trim, ModPag.TipoRate, ModPag.TipologiaPagamento, ModPag.Rate, ModPag.Intervallo, ModPag.ScadFineMese, ModPag.ScadGiornoScad, ModPag.Sconto, ModPag.DivisioneIva, False, ModPag.PartenzaCalcoloRate, 0, ModPag.AliasCoGe, ModPag.tipoSconto, ModPag.MeseDaSost1, ModPag.GgDaSost1, ModPag.MeseSost1, ModPag.GgSost1, ModPag.MeseDaSost2, ModPag.GgDaSost2, ModPag.MeseSost2, ModPag.GgSost2, ModPag.MeseDaSost3, ModPag.GgDaSost3, ModPag.MeseSost3, ModPag.GgSost3, ModPag.CodTrasm, ModPag.PartenzaCalcoloRateMonth, ModPag.IntervalloMonth, ModPag.DataXCalcScad, ModPag.BancaAppoggio, ModPag.PagaAutoScad, ModPag.DataXCalcAutoPag, ModPag.ModalitaCalcDataScad) Then Throw New Exception("er_ModificaModalitaPagamento_" & ModPag.Codice)
                    End If
                    ' The key is the stored code, trimmed. Because it was looked up by the trimmed
                    ' import code, later rows with the same code find it in the table.
                    HashModPag.Add(Trim(ModPag.Codice), ModPag)
                End If
            End If

            ' Each discount column must hold a value that CDec can convert. Otherwise the
            ' conversion throws and the row fails before any discount is written.
            Dim Sconto1 As Decimal = CDec(DBRead("Sconto1"))
            Dim Sconto2 As Decimal = CDec(DBRead("Sconto2"))
            Dim Sconto3 As Decimal = CDec(DBRead("Sconto3"))
            ' The code joins the positive discounts with "+", and the description lists them.
            ' For example, 10, 5.5 and 0 give code "10+5.5" and description "Sc. 10% 5.5%".
            ' With no positive discount, CodScontoInc stays empty.
            Dim CodScontoInc As String = ""
            Dim DescScontoInc As String = "Sc. "
            If Sconto1 > 0 Then
                ' The invariant culture and the "0.######" format keep the code independent of the
                ' machine's decimal separator and drop trailing zeros. For example, 10.50 becomes
                ' "10.5".
                CodScontoInc &= Sconto1.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                DescScontoInc = DescScontoInc & Sconto1.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If
            If Sconto2 > 0 Then
                CodScontoInc &= If(CodScontoInc = "", "", "+") & Sconto2.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                DescScontoInc = DescScontoInc & " " & Sconto2.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If
            If Sconto3 > 0 Then
                CodScontoInc &= If(CodScontoInc = "", "", "+") & Sconto3.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture)
                DescScontoInc = DescScontoInc & " " & Sconto3.ToString("0.######", System.Globalization.CultureInfo.InvariantCulture) & "%"
            End If
            If Sconto1 > 0 OrElse Sconto2 > 0 OrElse Sconto3 > 0 Then
                ' Rows with an empty or null company count as shared and match as well as the
                ' current company's rows. A non-zero count selects the update branch.
                MySql = "SELECT COUNT(*) from dt_scoinc WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICE=?"
                DBCmd = New Data.Odbc.OdbcCommand(MySql, DBData, DBDataTran)
                DBCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
                DBCmd.Parameters.AddWithValue("CODICE", CodScontoInc)
                If DBCmd.ExecuteScalar <= 0 Then
                    ' The percentages are rounded to 6 decimals and converted with the current
                    ' culture, so any comma is replaced by a dot before it is concatenated into
                    ' the SQL. For example, 5.5 under an Italian culture gives "5,5", which
                    ' becomes "5.5". SCONTO4, SCONTO5 and PERCRICARICO are always 0.
                    MySql = "INSERT INTO dt_scoinc (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CODICE,DESCRIZIONE,SCONTO1,SCONTO2,SCONTO3,SCONTO4,SCONTO5,PERCRICARICO) VALUES "
                    MySql = MySql & "('',?,0,'','','','',?,?,"
                    MySql = MySql & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ","
                    MySql = MySql & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ","
                    MySql = MySql & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & ","
                    MySql &= "0,"
                    MySql &= "0,0 )"
                    DBCmd = New Data.Odbc.OdbcCommand(MySql, DBData, DBDataTran)
                    DBCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
                    DBCmd.Parameters.AddWithValue("CODICE", Trim(CodScontoInc))
                    DBCmd.Parameters.AddWithValue("DESCRIZIONE", Trim(DescScontoInc))
                    ' The insert must add exactly one row, otherwise the row fails.
                    If Not DBCmd.ExecuteNonQuery = 1 Then Throw New Exception("er_insert_dt_scontiincondizionati")
                Else
                    ' The update uses the same company, state and code filter as the count
                    ' above and must affect exactly one row. If
                    ' zero rows or more than one row match, the row fails.
                    MySql = "UPDATE dt_scoinc SET SCONTO1 = " & Math.Round(Sconto1, 6).ToString.Replace(",", ".") & ", SCONTO2 = " & Math.Round(Sconto2, 6).ToString.Replace(",", ".") & ", SCONTO3 = " & Math.Round(Sconto3, 6).ToString.Replace(",", ".") & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND CODICE = ?"
                    DBCmd = New Data.Odbc.OdbcCommand(MySql, DBData, DBDataTran)
                    DBCmd.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
                    DBCmd.Parameters.AddWithValue("CODICE", CodScontoInc)
                    If Not DBCmd.ExecuteNonQuery = 1 Then Throw New Exception("er_UPDATE_dt_scontiincondizionati")
                End If
            End If

            ' A ParFin.Codice that is not positive means the supplier has no financial parameters
            ' yet. In that case a new set is inserted; otherwise the existing set is modified.
            Dim ParFin As FunzioniElementi.ParametriFinanziari = FunzElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, Fornitore.Codice)
            If Not ParFin.Codice > 0 Then
                Dim BloccoNessuno As New FunzioniElementi.BloccoMovimento(TipoBloccoMov.Nessuno, OrigineBlocco.Nessuna)
                ' New parameters are created for type FORNITORE with the import payment code and
                ' discount code. Every movement block is set to Nessuno and nearly everything else
                ' is empty, zero or False. Only a positive result counts as success.
                If Not FunzElementi.InserisciParametroFinanziario(DBData, DBDataTran, "FORNITORE", CodFornitore, Trim(CodPagamento), FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag, "", "", "", -1, "", "", "", CodScontoInc, "", "", "", 0, False, 0, False, 0, False, "", "", "", False, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, BloccoNessuno, 0, 0, "", "", "", "", FunzioniElementi.FattCentralizzata.NonCentralizzata, "", 0, "", 0, FunzioniElementi.TipoLiquidazioniProvv.Fatturato, "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", False, False, FunzioniElementi.PaPr.SoggettoPrivato, "", "", "", "", 0, "", "", "", FunzioniElementi.CadenzaLiquidProvv.Nessuno, FunzioniElementi.EntitaLiquidazione.Nessuno, "", "", "", "", False, False, 0, FunzioniPegasoWeb.TipoSocietà.Nessuno, "", "", False, FunzioniContabilita.ModRilevRitenuta.Nessuno, "", "", "", "", TipoRigaCicloAttivo.Nessuno, "", False, "", "", "", "", "", "", FunzioniAnagrafiche.Priorita.NonImpostata, "", False) > 0 Then Throw New Exception("er_InserisciParametroFinanziario")
            Else
                ' Each block is rebuilt from its stored type and origin, so the modification below
                ' keeps all fourteen block settings as they are.
                Dim BlkOffVen As New FunzioniElementi.BloccoMovimento(ParFin.BlkOffVen, ParFin.OriBlkOffVen)
                Dim BlkOrdVen As New FunzioniElementi.BloccoMovimento(ParFin.BlkOrdVen, ParFin.OriBlkOrdVen)
                Dim BlkAllVen As New FunzioniElementi.BloccoMovimento(ParFin.BlkAllVen, ParFin.OriBlkAllVen)
                Dim BlkDDTVen As New FunzioniElementi.BloccoMovimento(ParFin.BlkDDTVen, ParFin.OriBlkDDTVen)
                Dim BlkFatVen As New FunzioniElementi.BloccoMovimento(ParFin.BlkFatVen, ParFin.OriBlkFatVen)
                Dim BlkFatPro As New FunzioniElementi.BloccoMovimento(ParFin.BlkFatPro, ParFin.OriBlkFatPro)
                Dim BlkNotCre As New FunzioniElementi.BloccoMovimento(ParFin.BlkNotCre, ParFin.OriBlkNotCre)
                Dim BlkOrdTer As New FunzioniElementi.BloccoMovimento(ParFin.BlkOrdTer, ParFin.OriBlkOrdTer)
                Dim BlkOrdAcq As New FunzioniElementi.BloccoMovimento(ParFin.BlkOrdAcq, ParFin.OriBlkOrdAcq)
                Dim BlkDDTTra As New FunzioniElementi.BloccoMovimento(ParFin.BlkDDTTra, ParFin.OriBlkDDTTra)
                Dim BlkCnsParRow As New FunzioniElementi.BloccoMovimento(ParFin.BlkCnsParRow, ParFin.OriBlkCnsParRow)
                Dim BlkCnsParOrd As New FunzioniElementi.BloccoMovimento(ParFin.BlkCnsParOrd, ParFin.OriBlkCnsParOrd)
                Dim BlkDDTinFat As New FunzioniElementi.BloccoMovimento(ParFin.BlkDDTinFat, ParFin.OriBlkDDTinFat)
                Dim BlkOrdinDDT As New FunzioniElementi.BloccoMovimento(ParFin.BlkOrdinDDT, ParFin.OriBlkOrdinDDT)
                Dim ModCalcDataScad As FunzioniModalitaPagamento.ModalitaCalcDataScad = ParFin.ModalitaCalcDataScad
                ' When the payment code changes, the due-date calculation mode falls back to
                ' DefModPag; otherwise the stored mode is kept. For example, a stored code "30GG"
                ' and an import code "60GG" reset the mode. An empty import code over a non-empty
                ' stored one also resets it.
                If Trim(CodPagamento) <> Trim(ParFin.ModalitaPagamento) Then ModCalcDataScad = FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag
                ' Apart from the due-date mode, only the payment code and the discount code come
                ' from the import. An empty CodScontoInc is passed as it is. All other parameters
                ' are written back from ParFin.
                If Not FunzElementi.ModificaParametroFinanziario(DBData, DBDataTran, ParFin.Codice, Trim(CodPagamento), ModCalcDataScad, ParFin.ModalitaSpedizione, ParFin.ModalitaConsegna, ParFin.Vettore, ParFin.DaysAntSped, ParFin.IBAN, ParFin.Banca, ParFin.AssoggettamentoFiscale, CodScontoInc, ParFin.ListinoVendita, ParFin.ListinoAcquisto, ParFin.ListinoContoLavoro, ParFin.ProvvigioneCapozona, ParFin.RimuoviProvvCapozona, ParFin.ProvvigioneAgente, ParFin.RimuoviProvvAgente, ParFin.ProvvigioneNegozio, ParFin.RimuoviProvvNegozio, ParFin.AliasRagioneSocialeContabilita, ParFin.Etichette, ParFin.ContoStandard, ParFin.NonSolvente, BlkOffVen, BlkOrdVen, BlkAllVen, BlkDDTVen, BlkFatVen, BlkFatPro, BlkNotCre, BlkOrdTer, BlkOrdAcq, BlkDDTTra, BlkCnsParRow, BlkCnsParOrd, BlkDDTinFat, BlkOrdinDDT, ParFin.ValMinOrd, ParFin.ValMaxOrd, ParFin.NotaBlk, ParFin.NotaImp, ParFin.Note, ParFin.BancaAppPag, ParFin.FattCentr, ParFin.Assicurazione, ParFin.ValFranchigia, ParFin.CodFornCorr, ParFin.DataObsolescenza, ParFin.TipoLiquidazioneProvv, ParFin.Cig, ParFin.Cup, ParFin.MeseDaSost1Pag, ParFin.GgDaSost1Pag, ParFin.MeseSost1Pag, ParFin.GgSost1Pag, ParFin.MeseDaSost2Pag, ParFin.GgDaSost2Pag, ParFin.MeseSost2Pag, ParFin.GgSost2Pag, ParFin.MeseDaSost3Pag, ParFin.GgDaSost3Pag, ParFin.MeseSost3Pag, ParFin.GgSost3Pag, ParFin.ContoContropartita, ParFin.SoggCONAI, ParFin.FattSingolaXClieSped, ParFin.PercentualeAnticipoLiquidProvv, ParFin.GiorniAnticipoLiquidProvv, ParFin.PaPr, ParFin.CodDestFatEl, ParFin.PecDestFatEl, ParFin.ContrattoFornitura, ParFin.BicSwift, ParFin.DataContratto, ParFin.CodiceAmm, ParFin.CodRitenuta, ParFin.CentroDiCosto, ParFin.CadenzaLiquid, ParFin.EntitaLiquid, ParFin.VCostoStd, ParFin.RegimeFiscale, ParFin.NumeroREA, ParFin.UfficioREA, ParFin.SocioUnico, ParFin.Liquidazione, ParFin.CapitaleSociale, ParFin.TipoSocieta, ParFin.CausaleAcqDef.Trim, ParFin.CausaleVenDef, ParFin.Dogana, ParFin.ModRilevRitenuta, "", ParFin.MagaImpegno, ParFin.CodCassa, ParFin.CodEnasarco, ParFin.TipoRigaDefAcq, ParFin.ProdottoDefAcq, ParFin.NonConsiderareScontoIncondizionato, ParFin.ContoRiepilogoA1, ParFin.ContoRiepilogoA2, ParFin.ContoRiepilogoA3, ParFin.DettagliRitiro, ParFin.AspettoBeni1, ParFin.AspettoBeni2, ParFin.Priorita, ParFin.NotaBlkAuto, False) Then Throw New Exception("er_ModificaPfin_" & ParFin.Codice)
            End If

            Return True

        Catch ex As Exception
            ' The error is logged under CodiceTask and printed. When ChiaveTask is 0 the method
            ' then waits on Console.ReadLine for a line of input before returning False.
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps each non-empty alias in the company's an_nazioni_alias rows (columns ALIAS1 to ALIAS4)
    ''' to the country built by JALNENEX_RecuperaInfoSincronizzazione_Nazione. Aliases whose country
    ''' has a code that is not positive are left out. Returns an empty table when there are no rows
    ''' and Nothing on any error, so callers must check for Nothing before using the result.
    ''' </summary>
    Private Function JALNENEX_RecuperaInfoSincronizzazione(ByRef DBData As Data.Odbc.OdbcConnection, ByVal ChiaveTask As Integer, ByVal CodiceTask As String, ByVal Azienda As String) As Hashtable
        Try
            '' legge le nazioni
            Dim HashNazioni As New Hashtable
            Dim MySql As String = "SELECT * FROM an_nazioni_alias WHERE DITTA=?"
            ' All rows are loaded into a DataTable before they are read. This way no open reader
            ' holds DBData while the helper is called on that same connection for each alias.
            Dim DbDaNaz As New Data.Odbc.OdbcDataAdapter(MySql, DBData)
            DbDaNaz.SelectCommand.Parameters.AddWithValue("DITTA", If(Azienda, ""))
            Dim DtbNazTmp As New DataTable
            DbDaNaz.Fill(DtbNazTmp)
            Dim DBReadTmp As IDataReader = DtbNazTmp.CreateDataReader
            While DBReadTmp.Read
                ' Empty aliases are skipped. When the same alias appears on several rows, the
                ' first row read wins and later rows are ignored. Keys are stored trimmed,
                ' matching the trimmed lookup in the supplier update.
                If (DBReadTmp("ALIAS1") & "").trim <> "" AndAlso Not HashNazioni.ContainsKey((DBReadTmp("ALIAS1") & "").Trim) Then
                    ' Within a row the aliases are checked in column order. An alias already added
                    ' from an earlier row or an earlier column keeps its first country. The code
                    ' and alias are passed to the helper untrimmed; only the key is trimmed.
                    Dim NazTmp As JALNENEX_StrutturaNazione = JALNENEX_RecuperaInfoSincronizzazione_Nazione(DBData, ChiaveTask, CodiceTask, DBReadTmp("CODICENAZIONE"), DBReadTmp("ALIAS1"))
                    If NazTmp.Codice > 0 Then HashNazioni.Add((DBReadTmp("ALIAS1") & "").Trim, NazTmp)
                End If
                If (DBReadTmp("ALIAS2") & "").trim <> "" AndAlso Not HashNazioni.ContainsKey((DBReadTmp("ALIAS2") & "").Trim) Then
                    Dim NazTmp As JALNENEX_StrutturaNazione = JALNENEX_RecuperaInfoSincronizzazione_Nazione(DBData, ChiaveTask, CodiceTask, DBReadTmp("CODICENAZIONE"), DBReadTmp("ALIAS2"))
                    If NazTmp.Codice > 0 Then HashNazioni.Add((DBReadTmp("ALIAS2") & "").Trim, NazTmp)
                End If
                If (DBReadTmp("ALIAS3") & "").trim <> "" AndAlso Not HashNazioni.ContainsKey((DBReadTmp("ALIAS3") & "").Trim) Then
                    Dim NazTmp As JALNENEX_StrutturaNazione = JALNENEX_RecuperaInfoSincronizzazione_Nazione(DBData, ChiaveTask, CodiceTask, DBReadTmp("CODICENAZIONE"), DBReadTmp("ALIAS3"))
                    If NazTmp.Codice > 0 Then HashNazioni.Add((DBReadTmp("ALIAS3") & "").Trim, NazTmp)
                End If
                If (DBReadTmp("ALIAS4") & "").trim <> "" AndAlso Not HashNazioni.ContainsKey((DBReadTmp("ALIAS4") & "").Trim) Then
                    Dim NazTmp As JALNENEX_StrutturaNazione = JALNENEX_RecuperaInfoSincronizzazione_Nazione(DBData, ChiaveTask, CodiceTask, DBReadTmp("CODICENAZIONE"), DBReadTmp("ALIAS4"))
                    If NazTmp.Codice > 0 Then HashNazioni.Add((DBReadTmp("ALIAS4") & "").Trim, NazTmp)
                End If
            End While

            Return HashNazioni

        Catch ex As Exception
            ' The same error handling as the supplier update applies, except that Nothing is
            ' returned instead of False.
            Utility.LogRecord(ex, CodiceTask)
            Console.WriteLine(ex.Message)
            If ChiaveTask = 0 Then Console.ReadLine()
            Return Nothing
        End Try
    End Function


End Class
