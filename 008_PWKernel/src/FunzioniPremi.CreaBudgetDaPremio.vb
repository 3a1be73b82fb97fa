' Turns a prize's computed value into monthly spending-budget rows for the following year, inside
' a transaction the caller supplies. CreaBudgetDaPremio loads the prize, its competence settings,
' filters and detail tiers, and computes the prize value from a taxable total. It spreads that
' value over months using the previous year's distribution from a GeneraSqlCoAn query. It then
' inserts or updates one BudgetSpesa per year and keeps a prize-to-budget link row holding this
' prize's monthly share, so a later run can replace exactly what it added. Every write goes
' through DBData and DBDataTran, while lookups and statistics read through DBDataRead.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniPremi

#Region "Modulo COGE - Budget"

    ''' <summary>
    ''' Returns True when the budget is written or there is nothing to write, and False on any
    ''' failure. It never commits or rolls back DBDataTran, so on False the caller must discard the
    ''' partial writes.
    ''' </summary>
    Public Function CreaBudgetDaPremio(ByRef DBData As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiavePremio As Integer) As Boolean
        Try
            ' The three helpers share the current Login and are used only inside this call.
            Dim FunzCoge As New FunzioniAnagraficheCoge(Login)
            Dim FunzElementi As New FunzioniElementi(Login)
            Dim FunzStatistiche As New FunzioniStatistiche(Login)

            Dim PremioCorrente As Premio = RecuperaPremio(DBData, DBDataTran, ChiavePremio)
            ' A prize whose key comes back as zero or less is treated as not found and aborts the
            ' whole run.
            If Not PremioCorrente.Chiave > 0 Then Throw New Exception("er_RecuperaPremio_" & ChiavePremio)

            Dim Competenza As CompetenzaPremio = RecuperaCompetenza(DBData, DBDataTran, PremioCorrente.Chiave)
            ' Without a competence record, or when cost centre, cost item and entity are all
            ' empty, there is no budget to attach to, so the method returns success without
            ' writing anything.
            If Competenza.Chiave <= 0 OrElse (Competenza.CentroDiCosto.IsEmpty() AndAlso Competenza.VoceDiCosto.IsEmpty() AndAlso Competenza.Entita.IsEmpty()) Then
                Return True
            End If

            Dim FiltriPremio As Hashtable = RecuperaFiltriPremio(DBDataRead, PremioCorrente.Chiave, "")
            If FiltriPremio Is Nothing Then Throw New Exception("er_RecuperaFiltriPremio " & PremioCorrente.Chiave)

            Dim DataDa As DateTime = DateTime.ParseExact(CStr(PremioCorrente.ValiditaDa), "yyyyMMdd", Nothing)
            Dim DataA As DateTime = DateTime.ParseExact(CStr(PremioCorrente.ValiditaA), "yyyyMMdd", Nothing)

            Dim HashTabelle As New Hashtable()
            ' Fills HashTabelle from "statsellin" with the "TABELLA" values that
            ' CalcolaTotaleImponibile needs. An empty result is an error, not a zero total.
            FunzStatistiche.SalvaDatiTemporanei_RiempiHashValori(DBDataRead, "statsellin", HashTabelle, "TABELLA")
            If Not HashTabelle.Count > 0 Then Throw New Exception("SalvaDatiTemporanei_RiempiHashValori_TABELLA")

            ' Decimal.MinValue means no value was found. The BudgetVendite reference is tried
            ' first, then Fatturato, and if both fail the total falls back to 0.
            Dim TotaleImponibile As Decimal = CalcolaTotaleImponibile(DBDataRead, Nothing, PremioCorrente, TipoValoreRiferimento.BudgetVendite, HashTabelle, FiltriPremio)
            If TotaleImponibile = Decimal.MinValue Then
                TotaleImponibile = CalcolaTotaleImponibile(DBDataRead, Nothing, PremioCorrente, TipoValoreRiferimento.Fatturato, HashTabelle, FiltriPremio)
                If TotaleImponibile = Decimal.MinValue Then TotaleImponibile = 0
            End If

            ' Detail tiers are loaded in ascending order before being passed to
            ' CalcolaRisultatiPremio together with the total.
            Dim DettagliPremio As ArrayList = RecuperaDettagliPremio(DBDataRead, PremioCorrente.Chiave, TelnoVan.TelnoVan.OrdinamentoSQL.Ascendente)
            If DettagliPremio Is Nothing Then Throw New Exception("er_RecuperaDettagliPremio_" & PremioCorrente.Chiave)

            Dim ValorePremio As Decimal = CalcolaRisultatiPremio(TotaleImponibile, DettagliPremio)
            ' A negative prize value is an error. A zero value is a success with nothing to
            ' budget.
            If ValorePremio < 0 Then Throw New Exception("er_CalcolaRisultatiPremio")
            If ValorePremio = 0 Then
                Return True
            End If

            ' Template built from the competence fields. Every year in the loop below starts from
            ' it, and the budget type is always monthly.
            Dim Budget As New FunzioniAnagraficheCoge.BudgetSpesa
            Budget.Descrizione = PremioCorrente.Oggetto
            Budget.CentroDiCosto = Competenza.CentroDiCosto
            Budget.VoceDiCosto = Competenza.VoceDiCosto
            Budget.Fornitore = Competenza.Entita
            Budget.Banca = Competenza.Banca
            Budget.ContoCashflow = Competenza.ContoCashflow
            Budget.TipoPosticipoScad = Competenza.TipoPosticipoScad
            Budget.PosticipoScad = Competenza.PosticipoScad
            Budget.CodGruppo = Competenza.CodGruppo
            Budget.Segno = Competenza.Segno
            Budget.Tipo = TelnoVan.TelnoVan.Periodo.Mensile
            Budget.UsaInCashflow = Competenza.UsaInCashflow
            Budget.TipoValoriz = Competenza.TipoValoriz
            Budget.ModRiportaInCashflow = Competenza.ModRiportaInCashflow

            Dim SQL As String = ""
            Dim Cmd As OdbcCommand = Nothing

            ' The validity window moved back one year. The monthly split is taken from that
            ' earlier period and shifted forward again when the budget year is set.
            Dim DataDaPrec As DateTime = DateTime.ParseExact(CStr(PremioCorrente.ValiditaDa), "yyyyMMdd", Nothing).AddYears(-1)
            Dim DataAPrec As DateTime = DateTime.ParseExact(CStr(PremioCorrente.ValiditaA), "yyyyMMdd", Nothing).AddYears(-1)

            Dim AnagFornitore As New FunzioniElementi.AnagraficaElementi
            ' The supplier record is loaded only when the competence names an entity. Otherwise
            ' AnagFornitore keeps its default Tipo and Codice for the first query. A lookup that
            ' returns an empty code aborts.
            If Budget.Fornitore.IsNotEmpty() Then
                AnagFornitore = FunzElementi.PrelevaAnagraficaElementi(DBDataRead, Budget.Fornitore, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
                If AnagFornitore.Codice.IsEmpty() Then Throw New Exception("er_PrelevaAnagraficaElementi_" & Budget.Fornitore)
            End If

            ' Year to month to amount. The distribution can span two calendar years when the
            ' validity window crosses a year end.
            Dim ValoriPerAnnoMese As New Dictionary(Of Integer, Dictionary(Of Integer, Decimal))
            ' Starts at the full prize value and loses each rounded quota. What is left is added
            ' to the last month so the months add up to ValorePremio.
            Dim Residuo As Decimal = ValorePremio
            Dim UltimoAnno As Integer = 0
            Dim UltimoMese As Integer = 0

            ' Tries three queries, each broader than the last: supplier plus cost centre plus cost
            ' item, then cost centre plus cost item, then cost centre alone. The first one that
            ' returns rows wins, and if none does the run fails.
            SQL = GeneraSqlCoAn(DataDaPrec, DataAPrec, AnagFornitore.Tipo, AnagFornitore.Codice, Budget.CentroDiCosto, Budget.VoceDiCosto)
            Cmd = New OdbcCommand(SQL, DBDataRead)
            Dim Adapter As New OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable()
            Adapter.Fill(Tabella)

            Dim EnumRighe As IEnumerator(Of DataRow) = Nothing
            If Tabella.Rows.Count > 0 Then
                EnumRighe = CType(Tabella.Rows.GetEnumerator(), IEnumerator(Of DataRow))
            Else
                SQL = GeneraSqlCoAn(DataDaPrec, DataAPrec, "", "", Budget.CentroDiCosto, Budget.VoceDiCosto)
                Cmd = New OdbcCommand(SQL, DBDataRead)
                Adapter = New OdbcDataAdapter(Cmd)
                Tabella = New DataTable()
                Adapter.Fill(Tabella)
                If Tabella.Rows.Count > 0 Then
                    EnumRighe = CType(Tabella.Rows.GetEnumerator(), IEnumerator(Of DataRow))
                Else
                    SQL = GeneraSqlCoAn(DataDaPrec, DataAPrec, "", "", Budget.CentroDiCosto, "")
                    Cmd = New OdbcCommand(SQL, DBDataRead)
                    Adapter = New OdbcDataAdapter(Cmd)
                    Tabella = New DataTable()
                    Adapter.Fill(Tabella)
                    If Tabella.Rows.Count > 0 Then
                        EnumRighe = CType(Tabella.Rows.GetEnumerator(), IEnumerator(Of DataRow))
                    Else
                        Throw New Exception("er_GeneraSqlCoAn_" & PremioCorrente.Chiave)
                    End If
                End If
            End If

            ' SQL still holds the last query built, which is the one that returned rows. The rows
            ' are read again through Utility.GetIEnumerator, and the loop uses those rows.
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBDataRead, SQL, Nothing)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator " & SQL)

            While Righe.MoveNext()
                Dim Anno As Integer = CInt(Righe.Current("ANNO"))
                Dim Mese As Integer = CInt(Righe.Current("MESE"))
                ' Rounds each month's share up to a multiple of 10. With ValorePremio 1000 and
                ' PERCENTUALE 0.3333, 1000*0.3333/10 = 33.33, the ceiling is 34, and the quota is
                ' 340.
                Dim Quota As Decimal = CDec(Math.Ceiling(ValorePremio * Righe.Current("PERCENTUALE") / 10) * 10)
                Residuo = Residuo - Quota
                If Not ValoriPerAnnoMese.ContainsKey(Anno) Then ValoriPerAnnoMese.Add(Anno, New Dictionary(Of Integer, Decimal))
                ' A repeated year and month keeps the first quota stored, although every quota is
                ' still subtracted from Residuo.
                If Not ValoriPerAnnoMese(Anno).ContainsKey(Mese) Then ValoriPerAnnoMese(Anno).Add(Mese, Quota)
                UltimoAnno = Anno
                UltimoMese = Mese
            End While

            ' With no rows, the whole value goes to the month of DataAPrec. Otherwise the rounding
            ' gap goes to the last row read: three quotas of 340 on 1000 leave Residuo at -20, so
            ' the last month becomes 320.
            If ValoriPerAnnoMese.Count = 0 Then
                ValoriPerAnnoMese.Add(DataAPrec.Year, New Dictionary(Of Integer, Decimal) From {{DataAPrec.Month, ValorePremio}})
            ElseIf UltimoAnno > 0 AndAlso UltimoMese > 0 AndAlso Residuo <> 0 Then
                ValoriPerAnnoMese(UltimoAnno)(UltimoMese) += Residuo
            End If

            For Each CoppiaAnno As KeyValuePair(Of Integer, Dictionary(Of Integer, Decimal)) In ValoriPerAnnoMese
                ' Clears the values left from the previous year before the template is reused.
                Budget.PulisciValori()
                ' Adds one year to the previous-year key so the budget lands in the prize's own
                ' period.
                Budget.Anno = CoppiaAnno.Key + 1
                Budget.Revisione = FunzCoge.RecuperaRevisioneMaxAnno(DBData, DBDataTran, Budget.Anno)
                ' A negative revision from RecuperaRevisioneMaxAnno marks a lookup failure.
                If Budget.Revisione < 0 Then Throw New Exception("er_RecuperaRevisioneMaxAnno_" & Budget.Anno)

                ' Months without a quota stay 0 and are written as 0 in both the budget and the
                ' link row.
                Dim ValMese01 As Decimal = 0
                Dim ValMese02 As Decimal = 0
                Dim ValMese03 As Decimal = 0
                Dim ValMese04 As Decimal = 0
                Dim ValMese05 As Decimal = 0
                Dim ValMese06 As Decimal = 0
                Dim ValMese07 As Decimal = 0
                Dim ValMese08 As Decimal = 0
                Dim ValMese09 As Decimal = 0
                Dim ValMese10 As Decimal = 0
                Dim ValMese11 As Decimal = 0
                Dim ValMese12 As Decimal = 0
                Dim Collegamento As CollegamentoBudget

                For Each CoppiaMese As KeyValuePair(Of Integer, Decimal) In CoppiaAnno.Value
                    Select Case CoppiaMese.Key
                        Case 1
                            ValMese01 = CoppiaMese.Value
                        Case 2
                            ValMese02 = CoppiaMese.Value
                        Case 3
                            ValMese03 = CoppiaMese.Value
                        Case 4
                            ValMese04 = CoppiaMese.Value
                        Case 5
                            ValMese05 = CoppiaMese.Value
                        Case 6
                            ValMese06 = CoppiaMese.Value
                        Case 7
                            ValMese07 = CoppiaMese.Value
                        Case 8
                            ValMese08 = CoppiaMese.Value
                        Case 9
                            ValMese09 = CoppiaMese.Value
                        Case 10
                            ValMese10 = CoppiaMese.Value
                        Case 11
                            ValMese11 = CoppiaMese.Value
                        Case 12
                            ValMese12 = CoppiaMese.Value
                    End Select
                Next

                ' An existing link between this prize and a budget for the year decides the path.
                ' ChiaveBudget 0 means this prize has not yet written a budget for that year.
                Collegamento = RecuperaCollegamentoDaPremioAnno(DBData, DBDataTran, PremioCorrente.Chiave, Budget.Anno)
                If Collegamento.ChiaveBudget = 0 Then
                    Dim RevisioneMax As Integer = FunzCoge.RecuperaRevisioneMaxAnno(DBData, DBDataTran, Budget.Anno)
                    ' Looks for a budget with the same account, cost centre, cost item and
                    ' supplier at the latest revision. If none is found, a new one is inserted; if
                    ' one is found, this prize's months are added to it.
                    Dim BudgetEsistente As FunzioniAnagraficheCoge.BudgetSpesa = FunzCoge.RecuperaBudgetSpesaDaParametriAnno(DBData, DBDataTran, Budget.Anno, Budget.Conto, Budget.CentroDiCosto, Budget.VoceDiCosto, Budget.Fornitore, 0, RevisioneMax)
                    If BudgetEsistente.Chiave = 0 Then
                        Budget.Mese01 = ValMese01
                        Budget.Mese02 = ValMese02
                        Budget.Mese03 = ValMese03
                        Budget.Mese04 = ValMese04
                        Budget.Mese05 = ValMese05
                        Budget.Mese06 = ValMese06
                        Budget.Mese07 = ValMese07
                        Budget.Mese08 = ValMese08
                        Budget.Mese09 = ValMese09
                        Budget.Mese10 = ValMese10
                        Budget.Mese11 = ValMese11
                        Budget.Mese12 = ValMese12
                        Budget.RicalcolaTotali()
                        If Not FunzCoge.InserisciBudgetSpesa(DBData, DBDataTran, Budget) Then Throw New Exception("er_InserisciBudgetSpesa_" & Budget.Anno)
                        ' The link stores this prize's own monthly amounts, not the budget totals,
                        ' so a later run can take them back out.
                        If Not InserisciCollegamentoPremioBudget(DBData, DBDataTran, PremioCorrente.Chiave, Budget.Anno, Budget.Chiave, ValMese01, ValMese02, ValMese03, ValMese04, ValMese05, ValMese06, ValMese07, ValMese08, ValMese09, ValMese10, ValMese11, ValMese12) Then Throw New Exception("er_InserisciCollegamentoPremioBudget_" & PremioCorrente.Chiave & "_" & Budget.Chiave)
                    Else
                        BudgetEsistente.Mese01 += ValMese01
                        BudgetEsistente.Mese02 += ValMese02
                        BudgetEsistente.Mese03 += ValMese03
                        BudgetEsistente.Mese04 += ValMese04
                        BudgetEsistente.Mese05 += ValMese05
                        BudgetEsistente.Mese06 += ValMese06
                        BudgetEsistente.Mese07 += ValMese07
                        BudgetEsistente.Mese08 += ValMese08
                        BudgetEsistente.Mese09 += ValMese09
                        BudgetEsistente.Mese10 += ValMese10
                        BudgetEsistente.Mese11 += ValMese11
                        BudgetEsistente.Mese12 += ValMese12
                        BudgetEsistente.RicalcolaTotali()
                        If Not FunzCoge.ModificaBudgetSpesa(DBData, DBDataTran, BudgetEsistente) Then Throw New Exception("er_InserisciBudgetSpesa_" & BudgetEsistente.Anno)
                        If Not InserisciCollegamentoPremioBudget(DBData, DBDataTran, PremioCorrente.Chiave, BudgetEsistente.Anno, BudgetEsistente.Chiave, ValMese01, ValMese02, ValMese03, ValMese04, ValMese05, ValMese06, ValMese07, ValMese08, ValMese09, ValMese10, ValMese11, ValMese12) Then Throw New Exception("er_InserisciCollegamentoPremioBudget_" & PremioCorrente.Chiave & "_" & BudgetEsistente.Chiave)
                    End If
                Else
                    ' The linked budget must still exist. Its key being zero or less aborts the
                    ' run.
                    Dim BudgetCollegato As FunzioniAnagraficheCoge.BudgetSpesa = FunzCoge.RecuperaBudgetSpesa(DBData, DBDataTran, Collegamento.ChiaveBudget)
                    If Not BudgetCollegato.Chiave > 0 Then Throw New Exception("er_RecuperaBudgetSpesa_" & Collegamento.ChiaveBudget)

                    ' All links on the linked budget. Their count decides below whether the months
                    ' can be replaced outright or must be adjusted.
                    Dim ListaCollegamenti As List(Of CollegamentoBudget) = RecuperaListaCollegamentiDaBudget(DBData, DBDataTran, BudgetCollegato.Chiave)
                    If ListaCollegamenti Is Nothing Then Throw New Exception("er_RecuperaListaCollegamentiDaBudget_" & BudgetCollegato.Chiave)

                    ' If the valuation type, cost centre, cost item or supplier changed since the
                    ' link was made, the prize's share is moved. The old link is removed and the
                    ' values go to the budget matching the new parameters, or to a new one.
                    If Not (Budget.TipoValoriz = BudgetCollegato.TipoValoriz AndAlso Budget.CentroDiCosto.Equals(BudgetCollegato.CentroDiCosto) AndAlso Budget.VoceDiCosto.Equals(BudgetCollegato.VoceDiCosto)) OrElse Not Budget.Fornitore.Equals(BudgetCollegato.Fornitore) Then
                        If Not EliminaCollegamentoPremioBudget(DBData, DBDataTran, Collegamento, True) Then Throw New Exception("er_EliminaCollegamentoPremioBudget_" & PremioCorrente.Chiave & "_" & BudgetCollegato.Chiave)

                        ' Unlike the first-link path, this lookup passes -1 as the revision
                        ' argument.
                        Dim BudgetDestinazione As FunzioniAnagraficheCoge.BudgetSpesa = FunzCoge.RecuperaBudgetSpesaDaParametriAnno(DBData, DBDataTran, Budget.Anno, Budget.Conto, Budget.CentroDiCosto, Budget.VoceDiCosto, Budget.Fornitore, 0, -1)
                        If BudgetDestinazione.Chiave = 0 Then
                            Budget.Mese01 = ValMese01
                            Budget.Mese02 = ValMese02
                            Budget.Mese03 = ValMese03
                            Budget.Mese04 = ValMese04
                            Budget.Mese05 = ValMese05
                            Budget.Mese06 = ValMese06
                            Budget.Mese07 = ValMese07
                            Budget.Mese08 = ValMese08
                            Budget.Mese09 = ValMese09
                            Budget.Mese10 = ValMese10
                            Budget.Mese11 = ValMese11
                            Budget.Mese12 = ValMese12
                            Budget.RicalcolaTotali()
                            If Not FunzCoge.InserisciBudgetSpesa(DBData, DBDataTran, Budget) Then Throw New Exception("er_InserisciBudgetSpesa_" & Budget.Anno)
                            If Not InserisciCollegamentoPremioBudget(DBData, DBDataTran, PremioCorrente.Chiave, Budget.Anno, Budget.Chiave, ValMese01, ValMese02, ValMese03, ValMese04, ValMese05, ValMese06, ValMese07, ValMese08, ValMese09, ValMese10, ValMese11, ValMese12) Then Throw New Exception("er_InserisciCollegamentoPremioBudget_" & PremioCorrente.Chiave & "_" & Budget.Chiave)
                        Else
                            BudgetDestinazione.Mese01 += ValMese01
                            BudgetDestinazione.Mese02 += ValMese02
                            BudgetDestinazione.Mese03 += ValMese03
                            BudgetDestinazione.Mese04 += ValMese04
                            BudgetDestinazione.Mese05 += ValMese05
                            BudgetDestinazione.Mese06 += ValMese06
                            BudgetDestinazione.Mese07 += ValMese07
                            BudgetDestinazione.Mese08 += ValMese08
                            BudgetDestinazione.Mese09 += ValMese09
                            BudgetDestinazione.Mese10 += ValMese10
                            BudgetDestinazione.Mese11 += ValMese11
                            BudgetDestinazione.Mese12 += ValMese12
                            BudgetDestinazione.RicalcolaTotali()
                            If Not FunzCoge.ModificaBudgetSpesa(DBData, DBDataTran, BudgetDestinazione) Then Throw New Exception("er_InserisciBudgetSpesa_" & BudgetDestinazione.Anno)
                            If Not InserisciCollegamentoPremioBudget(DBData, DBDataTran, PremioCorrente.Chiave, BudgetDestinazione.Anno, BudgetDestinazione.Chiave, ValMese01, ValMese02, ValMese03, ValMese04, ValMese05, ValMese06, ValMese07, ValMese08, ValMese09, ValMese10, ValMese11, ValMese12) Then Throw New Exception("er_InserisciCollegamentoPremioBudget_" & PremioCorrente.Chiave & "_" & BudgetDestinazione.Chiave)
                        End If
                    Else
                        ' Parameters are unchanged, so the linked budget is updated in place and
                        ' the current competence fields are copied onto it again.
                        Budget = BudgetCollegato
                        Budget.Descrizione = PremioCorrente.Oggetto
                        Budget.CentroDiCosto = Competenza.CentroDiCosto
                        Budget.VoceDiCosto = Competenza.VoceDiCosto
                        Budget.Fornitore = Competenza.Entita
                        Budget.Banca = Competenza.Banca
                        Budget.ContoCashflow = Competenza.ContoCashflow
                        Budget.TipoPosticipoScad = Competenza.TipoPosticipoScad
                        Budget.PosticipoScad = Competenza.PosticipoScad
                        Budget.CodGruppo = Competenza.CodGruppo
                        Budget.Segno = Competenza.Segno
                        Budget.Tipo = TelnoVan.TelnoVan.Periodo.Mensile
                        Budget.UsaInCashflow = Competenza.UsaInCashflow
                        Budget.TipoValoriz = Competenza.TipoValoriz
                        Budget.ModRiportaInCashflow = Competenza.ModRiportaInCashflow

                        ' When this prize is the budget's only link, its months are simply
                        ' replaced. Otherwise the prize's previous share is swapped for the new
                        ' one: a month of 500 with an old share of 200 and a new share of 260
                        ' becomes 500 - 200 + 260 = 560.
                        If ListaCollegamenti.Count = 1 Then
                            Budget.Mese01 = ValMese01
                            Budget.Mese02 = ValMese02
                            Budget.Mese03 = ValMese03
                            Budget.Mese04 = ValMese04
                            Budget.Mese05 = ValMese05
                            Budget.Mese06 = ValMese06
                            Budget.Mese07 = ValMese07
                            Budget.Mese08 = ValMese08
                            Budget.Mese09 = ValMese09
                            Budget.Mese10 = ValMese10
                            Budget.Mese11 = ValMese11
                            Budget.Mese12 = ValMese12
                        Else
                            Budget.Mese01 = BudgetCollegato.Mese01 - Collegamento.Mese01 + ValMese01
                            Budget.Mese02 = BudgetCollegato.Mese02 - Collegamento.Mese02 + ValMese02
                            Budget.Mese03 = BudgetCollegato.Mese03 - Collegamento.Mese03 + ValMese03
                            Budget.Mese04 = BudgetCollegato.Mese04 - Collegamento.Mese04 + ValMese04
                            Budget.Mese05 = BudgetCollegato.Mese05 - Collegamento.Mese05 + ValMese05
                            Budget.Mese06 = BudgetCollegato.Mese06 - Collegamento.Mese06 + ValMese06
                            Budget.Mese07 = BudgetCollegato.Mese07 - Collegamento.Mese07 + ValMese07
                            Budget.Mese08 = BudgetCollegato.Mese08 - Collegamento.Mese08 + ValMese08
                            Budget.Mese09 = BudgetCollegato.Mese09 - Collegamento.Mese09 + ValMese09
                            Budget.Mese10 = BudgetCollegato.Mese10 - Collegamento.Mese10 + ValMese10
                            Budget.Mese11 = BudgetCollegato.Mese11 - Collegamento.Mese11 + ValMese11
                            Budget.Mese12 = BudgetCollegato.Mese12 - Collegamento.Mese12 + ValMese12
                        End If
                        ' Totals are recalculated from the months before saving. The link row is
                        ' then rewritten with the new shares so the next run subtracts the right
                        ' amounts.
                        Budget.RicalcolaTotali()
                        If Not FunzCoge.ModificaBudgetSpesa(DBData, DBDataTran, Budget) Then Throw New Exception("er_ModificaBudgetSpesa_" & Budget.Chiave)
                        If Not ModificaCollegamentoPremioBudget(DBData, DBDataTran, PremioCorrente.Chiave, Budget.Anno, Budget.Chiave, ValMese01, ValMese02, ValMese03, ValMese04, ValMese05, ValMese06, ValMese07, ValMese08, ValMese09, ValMese10, ValMese11, ValMese12) Then Throw New Exception("er_ModificaCollegamentoPremioBudget_" & PremioCorrente.Chiave & "_" & Budget.Chiave)
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            ' Any failure in any step is logged with the current user and turned into False.
            ' Writes already made stay in the caller's transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
