' Copies selected fields from a billing customer onto a comma-separated list of shipping
' customers, reads customer history rows from an_enti_sto, and clears AS400 analysis data when the
' company module enables it. Public overloads that take no connection open one from
' Login.DBAziendaString and delegate to overloads that take an open connection and an optional
' transaction. Only the update wrapper opens a transaction, so the caller of a transactional
' overload owns the commit and the rollback. Errors are logged through Utility.LogRecord and
' become False or Nothing rather than being rethrown, so callers must check the return value.
Option Strict Off
Option Explicit On

Imports system.data.odbc
Imports TelnoVan.TelnoVan
Imports System.Math
Imports PWKernel.PWSecondLevelCache
Imports PWKernel.ParametriRicerca
Imports PWKernel.PWExtendedDataCollection
Partial Public Class FunzioniElementi

#Region "AS400"
    ''' <summary>
    ''' Does work only when the company's GestioneElementi modules include ANALISIELEMENTOAS400 set
    ''' to true. Parameters are deleted before the analysis tables are emptied. If the first step
    ''' fails, the exception skips the second step, and the method returns False.
    ''' </summary>
    Public Function SvuotaAnalisiAS400(ByVal InteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Modules As Dictionary(Of String, String) = Utility.GetCompanyModules(Login.Azienda, "GestioneElementi")
            ' The value must be non-empty and accepted by Boolean.Parse. A value such as "yes"
            ' makes Parse throw, which the Catch turns into a logged False rather than a skip.
            If Modules.ContainsKey("ANALISIELEMENTOAS400") AndAlso Modules("ANALISIELEMENTOAS400") <> "" AndAlso Boolean.Parse(Modules("ANALISIELEMENTOAS400")) Then
                Dim F As New FunzioniAnalisi(Login)
                'Elimino i parametri
                If Not F.EliminaParametriPerAnalisiAS400(InteroLogin, SessionID) Then
                    Throw New Exception("er_EliminaParametriPerAnalisiAS400")
                End If
                If Not F.SvuotaTabelleAnalisiElementoAS400(InteroLogin, SessionID) Then
                    Throw New Exception("er_SvuotaTabelleAnalisiElementoAS400")
                End If
            End If
            ' A missing or disabled module also reaches here, so True means "nothing failed", not
            ' "something was emptied".
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Self-contained entry point. It opens its own connection, starts one transaction, and commits
    ''' only if the transactional overload returns True. Every shipping customer is therefore
    ''' updated, or none is.
    ''' </summary>
    Public Function ModificaClientiSpedizioneDaClienteFatturazione(ByVal Data As Integer, ByVal DataCompetenza As Integer, ByVal ClieFatt As String, ByVal ListaClieSped As String, ByVal ListaCampiDaModificare As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            ' The inner overload logs and returns False instead of throwing, so a False result is
            ' turned into an exception here to reach the Rollback in the Catch.
            If Not ModificaClientiSpedizioneDaClienteFatturazione(DBdata, DBdataTran, Data, DataCompetenza, ClieFatt, ListaClieSped, ListaCampiDaModificare) Then Throw New Exception("er_ModificaClientiSpedizioneDaClienteFatturazione")
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then no rollback
            ' is attempted.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed. On failure this closes it after the
            ' rollback.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works inside the caller's connection and transaction and never commits or rolls back itself.
    ''' The first failing shipping code stops the loop and returns False, so the caller must roll
    ''' back whatever earlier codes already wrote.
    ''' </summary>
    Public Function ModificaClientiSpedizioneDaClienteFatturazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Data As Integer, ByVal DataCompetenza As Integer, ByVal ClieFatt As String, ByVal ListaClieSped As String, ByVal ListaCampiDaModificare As String) As Boolean
        Try
            ' The billing customer is loaded once. An empty Codice in the result is treated as
            ' "not found" and aborts the whole update.
            Dim ElemFatt As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, ClieFatt, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, True, False)
            If ElemFatt.Codice = "" Then Throw New Exception("er_PRelevaAnagraficaElementi_" & ClieFatt)
            Dim ParFinanz As ParametriFinanziari = ElemFatt.AttributiFinanziari
            Dim ParFlussi As ParametriFlussi = ElemFatt.ParametriFlussi
            ' Wrapping the list in commas lets Contains match whole tokens only. For example,
            ' "agente,negozio" becomes ",agente,negozio," and matches ",agente,", while a partial
            ' token such as "age" would not match. Tokens are neither trimmed nor lower-cased, so
            ' "agente, negozio" gives ", negozio," and the negozio field is not copied.
            ListaCampiDaModificare = "," & ListaCampiDaModificare & ","
            ' These variables start with the billing customer's values. Inside the loop, each
            ' field not named in the list is overwritten with the current shipping customer's own
            ' value.
            Dim RagSocFatt As String = ElemFatt.RagioneSociale
            Dim pIVAFatt As String = ElemFatt.PartitaIVA
            Dim ModPagFatt As String = ParFinanz.ModalitaPagamento
            ' ModCalcDataScad is never reassigned in the loop, so every shipping customer gets the
            ' billing customer's due-date calculation mode whatever the list says.
            Dim ModCalcDataScad As FunzioniModalitaPagamento.ModalitaCalcDataScad = ParFinanz.ModalitaCalcDataScad
            Dim ModConsFatt As String = ParFinanz.ModalitaConsegna
            Dim ModSpedFatt As String = ParFinanz.ModalitaSpedizione
            Dim VettoreFatt As String = ParFinanz.Vettore
            Dim ScontiIncod As String = ParFinanz.ScontiIncodizionatiSuRighe
            Dim CapoZonaFatt As String = ElemFatt.Capozona
            Dim ProvvCapoFatt As Decimal = ParFinanz.ProvvigioneCapozona
            Dim RimuovProvCapoFatt As Boolean = ParFinanz.RimuoviProvvCapozona
            Dim AgenteFatt As String = ElemFatt.Agente
            Dim ProvvAgeFatt As Decimal = ParFinanz.ProvvigioneAgente
            Dim RimuovProvAgeFatt As Boolean = ParFinanz.RimuoviProvvAgente
            Dim NegozioFatt As String = ElemFatt.Negozio
            Dim ProvvNegoFatt As Decimal = ParFinanz.ProvvigioneNegozio
            Dim RimuovProvNegoFatt As Boolean = ParFinanz.RimuoviProvvNegozio
            Dim AssocFatt As String = ElemFatt.Associazione
            Dim ConsorzioFatt As String = ElemFatt.Consorzio
            Dim BancaAppPagFatt As String = ElemFatt.AttributiFinanziari.BancaAppPag
            Dim BancaAziendaFatt As String = ElemFatt.AttributiFinanziari.Banca

            ' Codes are split on commas without trimming, so spaces stay part of a code. A
            ' repeated code is loaded and updated again on each occurrence.
            Dim ColSped() As String = ListaClieSped.Split(","c)
            For Each CodSped As String In ColSped
                Dim ElemSped As AnagraficaElementi = PrelevaAnagraficaElementi(DBdata, DBdataTran, CodSped, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, True, False)
                If ElemSped.Codice = "" Then Throw New Exception("er_PRelevaAnagraficaElementi_" & CodSped)
                Dim ParFinanzSped As ParametriFinanziari = ElemSped.AttributiFinanziari
                Dim ParFlussiSped As ParametriFlussi = ElemSped.ParametriFlussi
                ' Every field variable is reassigned on every pass unless its token is listed. The
                ' values written for one shipping customer therefore depend only on the list and
                ' that customer, not on customers processed earlier.
                If Not ListaCampiDaModificare.Contains(",ragione,") Then RagSocFatt = ElemSped.RagioneSociale
                If Not ListaCampiDaModificare.Contains(",piva,") Then pIVAFatt = ElemSped.PartitaIVA
                If Not ListaCampiDaModificare.Contains(",modpag,") Then ModPagFatt = ParFinanzSped.ModalitaPagamento
                If Not ListaCampiDaModificare.Contains(",modcons,") Then ModConsFatt = ParFinanzSped.ModalitaConsegna
                If Not ListaCampiDaModificare.Contains(",modsped,") Then ModSpedFatt = ParFinanzSped.ModalitaSpedizione
                If Not ListaCampiDaModificare.Contains(",vettore,") Then VettoreFatt = ParFinanzSped.Vettore
                If Not ListaCampiDaModificare.Contains(",scinc,") Then ScontiIncod = ParFinanzSped.ScontiIncodizionatiSuRighe
                ' The capozona, agente and negozio tokens each move three values together: the
                ' linked code, its commission and its "remove commission" flag.
                If Not ListaCampiDaModificare.Contains(",capozona,") Then
                    CapoZonaFatt = ElemSped.Capozona
                    ProvvCapoFatt = ParFinanzSped.ProvvigioneCapozona
                    RimuovProvCapoFatt = ParFinanzSped.RimuoviProvvCapozona
                End If
                If Not ListaCampiDaModificare.Contains(",agente,") Then
                    AgenteFatt = ElemSped.Agente
                    ProvvAgeFatt = ParFinanzSped.ProvvigioneAgente
                    RimuovProvAgeFatt = ParFinanzSped.RimuoviProvvAgente
                End If
                If Not ListaCampiDaModificare.Contains(",negozio,") Then
                    NegozioFatt = ElemSped.Negozio
                    ProvvNegoFatt = ParFinanzSped.ProvvigioneNegozio
                    RimuovProvNegoFatt = ParFinanzSped.RimuoviProvvNegozio
                End If
                If Not ListaCampiDaModificare.Contains(",associazione,") Then AssocFatt = ElemSped.Associazione
                If Not ListaCampiDaModificare.Contains(",consorzio,") Then ConsorzioFatt = ElemSped.Consorzio
                If Not ListaCampiDaModificare.Contains(",bancaappoggio,") Then BancaAppPagFatt = ParFinanzSped.BancaAppPag
                If Not ListaCampiDaModificare.Contains(",bancaazienda,") Then BancaAziendaFatt = ParFinanzSped.Banca

                ' Rewrites the shipping customer's master record. Only the company name and VAT
                ' number can come from the billing customer; every other field is passed back
                ' unchanged from the shipping record.
                If Not ModificaElemento(DBdata, DBdataTran, CodSped, ElemSped.Tipo, RagSocFatt, pIVAFatt, ElemSped.CodiceFiscale, ElemSped.Persona, ElemSped.Lingua, ElemSped.Nazione, ElemSped.Zona, ElemSped.Valuta, ElemSped.CategoriaAppartenenza, ElemSped.Sigla, ElemSped.ClasseISIC, ElemSped.Fascia) Then Throw New Exception("er_ModificaElemento_" & CodSped)
                ' Links the shipping customer to the billing customer, passing the billing code in
                ' two argument positions. The area manager is always taken from the billing
                ' customer, independent of the list.
                If Not ModificaElemento_ElementiCollegati(DBdata, DBdataTran, CodSped, ElemSped.Tipo, ElemFatt.Codice, ElemFatt.Codice, CapoZonaFatt, AgenteFatt, AssocFatt, ConsorzioFatt, NegozioFatt, ElemFatt.AreaManager, False) Then Throw New Exception("er_ModificaElemento_ElementiCollegati_" & CodSped)

                ' Each of the fourteen document blocks and its origin come from the shipping
                ' customer's own financial parameters when that record exists (Codice > 0).
                ' Otherwise they come from the billing customer. For example, a shipping customer
                ' with ParFinanzSped.Codice = 0 inherits all fourteen blocks from the billing
                ' customer.
                Dim BlkOffVenSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkOffVen, ParFinanz.BlkOffVen), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkOffVen, ParFinanz.OriBlkOffVen))
                Dim BlkOrdVenSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkOrdVen, ParFinanz.BlkOrdVen), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkOrdVen, ParFinanz.OriBlkOrdVen))
                Dim BlkAllVenSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkAllVen, ParFinanz.BlkAllVen), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkAllVen, ParFinanz.OriBlkAllVen))
                Dim BlkDDTVenSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkDDTVen, ParFinanz.BlkDDTVen), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkDDTVen, ParFinanz.OriBlkDDTVen))
                Dim BlkFatVenSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkFatVen, ParFinanz.BlkFatVen), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkFatVen, ParFinanz.OriBlkFatVen))
                Dim BlkFatProSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkFatPro, ParFinanz.BlkFatPro), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkFatPro, ParFinanz.OriBlkFatPro))
                Dim BlkNotCreSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkNotCre, ParFinanz.BlkNotCre), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkNotCre, ParFinanz.OriBlkNotCre))
                Dim BlkOrdTerSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkOrdTer, ParFinanz.BlkOrdTer), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkOrdTer, ParFinanz.OriBlkOrdTer))
                Dim BlkOrdAcqSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkOrdAcq, ParFinanz.BlkOrdAcq), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkOrdAcq, ParFinanz.OriBlkOrdAcq))
                Dim BlkDDTTraSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkDDTTra, ParFinanz.BlkDDTTra), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkDDTTra, ParFinanz.OriBlkDDTTra))
                Dim BlkCnsParRowSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkCnsParRow, ParFinanz.BlkCnsParRow), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkCnsParRow, ParFinanz.OriBlkCnsParRow))
                Dim BlkCnsParOrdSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkCnsParOrd, ParFinanz.BlkCnsParOrd), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkCnsParOrd, ParFinanz.OriBlkCnsParOrd))
                Dim BlkDDTinFatSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkDDTinFat, ParFinanz.BlkDDTinFat), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkDDTinFat, ParFinanz.OriBlkDDTinFat))
                Dim BlkOrdinDDTSped As New BloccoMovimento(If(ParFinanzSped.Codice > 0, ParFinanzSped.BlkOrdinDDT, ParFinanz.BlkOrdinDDT), If(ParFinanzSped.Codice > 0, ParFinanzSped.OriBlkOrdinDDT, ParFinanz.OriBlkOrdinDDT))
                ' The existing record is updated with the list-driven values and the shipping
                ' customer's other settings. FattCentr and the three payment-date substitution
                ' month/day sets are always taken from the billing customer.
                If ParFinanzSped.Codice > 0 Then
                    If Not ModificaParametroFinanziario(DBdata, DBdataTran, ParFinanzSped.Codice, ModPagFatt, ModCalcDataScad, ModSpedFatt, ModConsFatt, VettoreFatt, ParFinanzSped.DaysAntSped, ParFinanzSped.IBAN, BancaAziendaFatt, ParFinanzSped.AssoggettamentoFiscale, ScontiIncod, ParFinanzSped.ListinoVendita, ParFinanzSped.ListinoAcquisto, ParFinanzSped.ListinoContoLavoro, ProvvCapoFatt, RimuovProvCapoFatt, ProvvAgeFatt, RimuovProvAgeFatt, ProvvNegoFatt, RimuovProvNegoFatt, ParFinanzSped.AliasRagioneSocialeContabilita, ParFinanzSped.Etichette, ParFinanzSped.ContoStandard, ParFinanzSped.NonSolvente, BlkOffVenSped, BlkOrdVenSped, BlkAllVenSped, BlkDDTVenSped, BlkFatVenSped, BlkFatProSped, BlkNotCreSped, BlkOrdTerSped, BlkOrdAcqSped, BlkDDTTraSped, BlkCnsParRowSped, BlkCnsParOrdSped, BlkDDTinFatSped, BlkOrdinDDTSped, ParFinanzSped.ValMinOrd, ParFinanzSped.ValMaxOrd, ParFinanzSped.NotaBlk, ParFinanzSped.NotaImp, ParFinanzSped.Note, BancaAppPagFatt, ParFinanz.FattCentr, ParFinanzSped.Assicurazione, ParFinanzSped.ValFranchigia, ParFinanzSped.CodFornCorr, ParFinanzSped.DataObsolescenza, ParFinanzSped.TipoLiquidazioneProvv, ParFinanzSped.Cig, ParFinanzSped.Cup, ParFinanz.MeseDaSost1Pag, ParFinanz.GgDaSost1Pag, ParFinanz.MeseSost1Pag, ParFinanz.GgSost1Pag, ParFinanz.MeseDaSost2Pag, ParFinanz.GgDaSost2Pag, ParFinanz.MeseSost2Pag, ParFinanz.GgSost2Pag, ParFinanz.MeseDaSost3Pag, ParFinanz.GgDaSost3Pag, ParFinanz.MeseSost3Pag, ParFinanz.GgSost3Pag, ParFinanzSped.ContoContropartita, ParFinanzSped.SoggCONAI, ParFinanzSped.FattSingolaXClieSped, ParFinanzSped.PercentualeAnticipoLiquidProvv, ParFinanzSped.GiorniAnticipoLiquidProvv, ParFinanzSped.PaPr, ParFinanzSped.CodDestFatEl, ParFinanzSped.PecDestFatEl, ParFinanzSped.ContrattoFornitura, ParFinanzSped.BicSwift, ParFinanzSped.DataContratto, ParFinanzSped.CodiceAmm, ParFinanzSped.CodRitenuta, ParFinanzSped.CentroDiCosto, ParFinanzSped.CadenzaLiquid, ParFinanzSped.EntitaLiquid, ParFinanzSped.VCostoStd, ParFinanzSped.RegimeFiscale, ParFinanzSped.NumeroREA, ParFinanzSped.UfficioREA, ParFinanzSped.SocioUnico, ParFinanzSped.Liquidazione, ParFinanzSped.CapitaleSociale, ParFinanzSped.TipoSocieta, ParFinanzSped.CausaleAcqDef, ParFinanzSped.CausaleVenDef, ParFinanzSped.Dogana, ParFinanzSped.ModRilevRitenuta, ParFinanzSped.CodElemSost, ParFinanzSped.MagaImpegno, ParFinanzSped.CodCassa, ParFinanzSped.CodEnasarco, ParFinanzSped.TipoRigaDefAcq, ParFinanzSped.ProdottoDefAcq, ParFinanzSped.NonConsiderareScontoIncondizionato, ParFinanzSped.ContoRiepilogoA1, ParFinanzSped.ContoRiepilogoA2, ParFinanzSped.ContoRiepilogoA3, ParFinanzSped.DettagliRitiro, ParFinanzSped.AspettoBeni1, ParFinanzSped.AspettoBeni2, ParFinanzSped.Priorita, ParFinanzSped.NotaBlkAuto, True) Then Throw New Exception("er_ModificaParametroFinanziario_" & ElemSped.Codice)
                Else
                    ' A shipping customer with no financial parameters gets a new record seeded
                    ' from the billing customer's settings plus the list-driven values, with
                    ' ContoStandard left blank. A result of zero or less is treated as a failed
                    ' insert.
                    If InserisciParametroFinanziario(DBdata, DBdataTran, ElemSped.Tipo, ElemSped.Codice, ModPagFatt, ModCalcDataScad, ModSpedFatt, ModConsFatt, VettoreFatt, ParFinanz.DaysAntSped, ParFinanz.IBAN, BancaAziendaFatt, ParFinanz.AssoggettamentoFiscale, ScontiIncod, ParFinanz.ListinoVendita, ParFinanz.ListinoAcquisto, ParFinanz.ListinoContoLavoro, ProvvCapoFatt, RimuovProvCapoFatt, ProvvAgeFatt, RimuovProvAgeFatt, ProvvNegoFatt, RimuovProvNegoFatt, ParFinanz.AliasRagioneSocialeContabilita, ParFinanz.Etichette, "", ParFinanz.NonSolvente, BlkOffVenSped, BlkOrdVenSped, BlkAllVenSped, BlkDDTVenSped, BlkFatVenSped, BlkFatProSped, BlkNotCreSped, BlkOrdTerSped, BlkOrdAcqSped, BlkDDTTraSped, BlkCnsParRowSped, BlkCnsParOrdSped, BlkDDTinFatSped, BlkOrdinDDTSped, ParFinanz.ValMinOrd, ParFinanz.ValMaxOrd, ParFinanz.NotaBlk, ParFinanz.NotaImp, ParFinanz.Note, BancaAppPagFatt, ParFinanz.FattCentr, ParFinanz.Assicurazione, ParFinanz.ValFranchigia, ParFinanz.CodFornCorr, ParFinanz.DataObsolescenza, ParFinanz.TipoLiquidazioneProvv, ParFinanz.Cig, ParFinanz.Cup, ParFinanz.MeseDaSost1Pag, ParFinanz.GgDaSost1Pag, ParFinanz.MeseSost1Pag, ParFinanz.GgSost1Pag, ParFinanz.MeseDaSost2Pag, ParFinanz.GgDaSost2Pag, ParFinanz.MeseSost2Pag, ParFinanz.GgSost2Pag, ParFinanz.MeseDaSost3Pag, ParFinanz.GgDaSost3Pag, ParFinanz.MeseSost3Pag, ParFinanz.GgSost3Pag, ParFinanz.ContoContropartita, ParFinanz.SoggCONAI, ParFinanz.FattSingolaXClieSped, ParFinanz.PaPr, ParFinanz.CodDestFatEl, ParFinanz.PecDestFatEl, ParFinanz.ContrattoFornitura, ParFinanz.BicSwift, ParFinanz.DataContratto, ParFinanz.CodiceAmm, ParFinanz.CodRitenuta, ParFinanz.CentroDiCosto, ParFinanz.CadenzaLiquid, ParFinanz.EntitaLiquid, ParFinanz.VCostoStd, ParFinanz.RegimeFiscale, ParFinanz.NumeroREA, ParFinanz.UfficioREA, ParFinanz.SocioUnico, ParFinanz.Liquidazione, ParFinanz.CapitaleSociale, ParFinanz.TipoSocieta, ParFinanz.CausaleAcqDef, ParFinanz.CausaleVenDef, ParFinanz.Dogana, ParFinanz.ModRilevRitenuta, ParFinanz.CodElemSost, ParFinanz.MagaImpegno, ParFinanz.CodCassa, ParFinanz.CodEnasarco, ParFinanz.TipoRigaDefAcq, ParFinanz.ProdottoDefAcq, ParFinanz.NonConsiderareScontoIncondizionato, ParFinanz.ContoRiepilogoA1, ParFinanz.ContoRiepilogoA2, ParFinanz.ContoRiepilogoA3, ParFinanz.DettagliRitiro, ParFinanz.AspettoBeni1, ParFinanz.AspettoBeni2, ParFinanz.Priorita, ParFinanz.NotaBlkAuto, True) <= 0 Then Throw New Exception("er_InserisciParametroFinanziario_" & ElemSped.Codice)
                End If
                ' ElemSped was loaded before the linked-element update, so this compares the
                ' shipping customer's previous billing customer with the target. Flows and history
                ' are touched only when the billing customer actually changes.
                If ElemSped.ClienteFatturazione <> ElemFatt.Codice Then
                    If ParFlussiSped.Codice > 0 Then
                        ' Only an existing flow-parameter record is updated; none is created here.
                        ' The second argument is passed as an empty string, and every other value
                        ' is passed back from the shipping customer's current flow parameters.
                        If Not ModificaParametroFlussi(DBdata, DBdataTran, ParFlussiSped.Codice, ParFlussiSped.CodEdi, "", ParFlussiSped.Cooccl, ParFlussiSped.Coocclas, ParFlussiSped.DDTVen, ParFlussiSped.FtVen, ParFlussiSped.Nccl, ParFlussiSped.TipoFlusso, ParFlussiSped.UtilizzaFattElettronica, ParFlussiSped.DDTTra) Then Throw New Exception("er_ModificaParametroFlussi_" & ElemSped.Codice)
                    End If
                    ' Writes the history row with the shipping code as origin, new and last, and
                    ' the old billing customer as FattOrigine. FattNuovo and FattUltimo receive
                    ' the billing element's own ClienteFatturazione field. A result of zero or
                    ' less aborts the update.
                    If InserisciStoricoCliente(DBdata, DBdataTran, Data, DataCompetenza, ElemSped.Codice, ElemSped.Codice, ElemSped.Codice, ElemSped.ClienteFatturazione, ElemFatt.ClienteFatturazione, ElemFatt.ClienteFatturazione) <= 0 Then Throw New Exception("er_InserisciStoricoClient_DaModificaClientiSped_" & ElemSped.Codice)
                End If
            Next

            ' Reached only after every code in the list has been processed without error.
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#Region "STORICO CLIENTI"
    ''' <summary>
    ''' Maps the row the enumerator currently points at, so the caller must already have called
    ''' MoveNext successfully. Option Strict Off makes the column reads late-bound and converts each
    ''' value implicitly to the property type. Any failed read or conversion is logged and yields
    ''' Nothing instead of a partial record.
    ''' </summary>
    Private Function RiempiStrutturaStoricoCliente(ByVal RigheDati As IEnumerator) As StoricoCliente
        Try
            Dim Out As New StoricoCliente With {
                .Inuse = RigheDati.Current("INUSE"),
                .UserInuse = RigheDati.Current("USERINUSE"),
                .PrgInuse = RigheDati.Current("PRGINUSE"),
                .PWData = RigheDati.Current("PWDATA"),
                .PWUtente = RigheDati.Current("PWUTENTE"),
                .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                .Stato = RigheDati.Current("STATO"),
                .Chiave = RigheDati.Current("CHIAVE"),
                .Data = RigheDati.Current("DATA"),
                .DataCompetenza = RigheDati.Current("DATACOMPETENZA"),
                .Utente = RigheDati.Current("UTENTE"),
                .Origine = RigheDati.Current("ORIGINE"),
                .Nuovo = RigheDati.Current("NUOVO"),
                .Ultimo = RigheDati.Current("ULTIMO"),
                .FattOrigine = RigheDati.Current("FATTORIGINE"),
                .FattNuovo = RigheDati.Current("FATTNUOVO"),
                .FattUltimo = RigheDati.Current("FATTULTIMO")
            }
            Return Out
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a short-lived connection with no transaction and delegates to the transactional
    ''' overload.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoCliente(ByVal Chiave As Integer) As StoricoCliente
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Out As StoricoCliente = RecuperaStrutturaStoricoCliente(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Out
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoCliente(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As StoricoCliente
        Try
            Return RecuperaStrutturaStoricoCliente(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing only when an error occurs. A key with no matching row returns an empty
    ''' StoricoCliente, so callers can tell "not found" apart from "failed".
    ''' </summary>
    Public Function RecuperaStrutturaStoricoCliente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As StoricoCliente
        Try
            Dim Out As New StoricoCliente
            'Elaboro la query
            Dim Comando As String = "SELECT * FROM an_enti_sto WHERE"
            ' Only active rows are read, meaning rows with an empty or null STATO. DITTA may be
            ' blank, null or the current company. The integer key is concatenated into the SQL
            ' text, while the company is bound to the single ? marker.
            Comando &= " (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA=?) AND CHIAVE=" & Chiave
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Comando, DBdata)
            Else
                Command = New OdbcCommand(Comando, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name. A Nothing company is sent as an
            ' empty string, which matches only rows whose DITTA is blank or null.
            Command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim MyAdp As New OdbcDataAdapter(Command)
            Dim MyTab As New DataTable()
            MyAdp.Fill(MyTab)
            Dim MyEnum As IEnumerator = MyTab.Rows.GetEnumerator()
            ' If several rows share the key, each one overwrites Out, so the last row returned
            ' wins. A row that fails to map leaves Out as Nothing.
            While MyEnum.MoveNext()
                Out = RiempiStrutturaStoricoCliente(MyEnum)
            End While
            Return Out
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a short-lived connection with no transaction and returns the most recent active
    ''' history row for the given origin.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoClienteDaOrigine(ByVal Origine As String) As StoricoCliente
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Out As StoricoCliente = RecuperaStrutturaStoricoClienteDaOrigine(DBdata, Nothing, Origine)
            DBdata.Close()
            Return Out
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoClienteDaOrigine(ByRef DBdata As OdbcConnection, ByVal Origine As String) As StoricoCliente
        Try
            Return RecuperaStrutturaStoricoClienteDaOrigine(DBdata, Nothing, Origine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the newest active row for the origin, or an empty StoricoCliente when none exists.
    ''' Nothing is returned only on error.
    ''' </summary>
    Public Function RecuperaStrutturaStoricoClienteDaOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Origine As String) As StoricoCliente
        Try
            Dim Out As New StoricoCliente
            'Elaboro la query
            Dim Comando As String = "SELECT * FROM an_enti_sto WHERE"
            ' The two ? markers are filled in the order the parameters are added below: company
            ' first, then origin.
            Comando &= " (STATO='' OR STATO IS NULL) AND (DITTA='' OR DITTA IS NULL OR DITTA=?) AND ORIGINE=?"
            ' Descending DATA puts the newest entry first, which is the only row read.
            Comando &= " ORDER BY DATA DESC"
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(Comando, DBdata)
            Else
                Command = New OdbcCommand(Comando, DBdata, DBdataTran)
            End If
            Command.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            ' A Nothing origin is sent as an empty string, so it matches rows with an empty
            ' ORIGINE.
            Command.Parameters.AddWithValue("@ORIGINE", If(Origine, ""))
            Dim MyAdp As New OdbcDataAdapter(Command)
            Dim MyTab As New DataTable()
            MyAdp.Fill(MyTab)
            Dim MyEnum As IEnumerator = MyTab.Rows.GetEnumerator()
            While MyEnum.MoveNext()
                Out = RiempiStrutturaStoricoCliente(MyEnum)
                ' Stops after the first row, which is the highest DATA because of the ordering.
                Exit While
            End While
            Return Out
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and delegates, with no transaction, to the overload that fills
    ''' Storico. Storico is passed ByRef so the inner overload can replace the list. A False result
    ''' is rethrown with the customer code so the log records which customer failed.
    ''' </summary>
    Public Function RecuperaStoricoCliente(ByVal Codice As String, ByRef Storico As SortedList) As Boolean
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            If Not RecuperaStoricoCliente(DBdata, Nothing, Codice, Storico) Then Throw New Exception("er_recuperaStoricoCliente_" & Codice)
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection without a transaction. As in the overload above, a False
    ''' result is rethrown with the customer code, logged, and returned as False.
    ''' </summary>
    Public Function RecuperaStoricoCliente(ByRef DBdata As OdbcConnection, ByVal Codice As String, ByRef Storico As SortedList) As Boolean
        Try
            If Not RecuperaStoricoCliente(DBdata, Nothing, Codice, Storico) Then Throw New Exception("er_recuperaStoricoCliente_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
