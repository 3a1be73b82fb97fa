' Computes a simulated depreciation balance for each ledger account over a date range, and exposes
' the entry points for the ratio and reclassification simulation. Each public pair works the same
' way: the overload without a connection opens one from Login.DBAziendaString and delegates to the
' overload that takes an open connection. Failures are logged and turned into a Nothing result.
' The depreciation path reads pending depreciation rows, resolves each asset's product, purchase
' currency and accounting category, and sums a yearly amount per category. A final pass turns
' those sums into opposite-signed entries on each category's asset account and depreciation
' account.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Globalization
Imports System.Drawing
Imports System.Security.Cryptography
Imports Ionic.Zip

Partial Public Class FunzioniContabilita

#Region "Cespiti"

    ''' <summary>
    ''' Owns the connection for the whole call: it is opened here, used by the worker overload, and
    ''' closed in Finally even when the worker or Open throws.
    ''' </summary>
    Public Function CalcolaHashSimulazioneAmmortamenti(ByVal ListaParametriCespiti As Dictionary(Of String, String), ByVal DataInizio As Integer, ByVal DataFine As Integer) As Dictionary(Of String, Decimal)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Return CalcolaHashSimulazioneAmmortamenti(DBData, ListaParametriCespiti, DataInizio, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' The state check means a connection that failed to open is not closed again.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' DBData must already be open. The result is keyed by trimmed account code. Any exception
    ''' inside, including the er_ errors raised below, is logged and the caller gets Nothing instead
    ''' of a partial result.
    ''' </summary>
    Public Function CalcolaHashSimulazioneAmmortamenti(ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ListaParametriCespiti As Dictionary(Of String, String), ByVal DataInizio As Integer, ByVal DataFine As Integer) As Dictionary(Of String, Decimal)
        Try
            Dim FunzioniProdotti As New FunzioniProdotti(Login)
            Dim FunzioniCespiti As New FunzioniCespiti(Login)
            Dim FunzioniCoge As New FunzioniAnagraficheCoge(Login)

            Dim Prodotto As New FunzioniProdotti.Prodotto
            Dim Cespite As New FunzioniCespiti.Cespite
            Dim CostoFattura As New FunzioniCespiti.CostoFattura

            Dim Ammortamento As Decimal
            Dim Categoria As New FunzioniCespiti.CategContabileCespite
            Dim NumDec As Integer
            Dim AppData As Date
            Dim Usaditta As Boolean
            Dim CambioAdottato As Decimal
            Dim ValutaVAcq As String
            Dim ListaCosti As ArrayList
            Dim HashCategorie As New Dictionary(Of String, FunzioniCespiti.CategContabileCespite)
            Dim CategoriaCespite As New FunzioniCespiti.CategContabileCespite
            Dim ValoreAmmortamentoAnno As Decimal
            Dim DataAlienazione As New Date
            Dim SqlQuery As String

            Prodotto = Nothing
            Cespite = Nothing
            Ammortamento = 0
            Categoria = Nothing
            CambioAdottato = 0
            ValutaVAcq = ""
            ListaCosti = Nothing

            NumDec = 2

            Usaditta = True
            ' If USADITTA is missing or empty, the company filter stays on. Text that
            ' Boolean.Parse rejects throws, so the whole call returns Nothing.
            If ListaParametriCespiti.ContainsKey("USADITTA") AndAlso ListaParametriCespiti("USADITTA") <> "" Then
                Usaditta = Boolean.Parse(ListaParametriCespiti("USADITTA"))
            End If


            ' DataFine must be a yyyyMMdd integer such as 20230630. It sets both the year filter
            ' and the proration day used below.
            Dim DateFine As Date = Date.ParseExact(DataFine, "yyyyMMdd", New DateTimeFormatInfo)
            Dim HashSaldi As New Dictionary(Of String, Decimal)
            Dim HashSaldiDefinitivo As New Dictionary(Of String, Decimal)


            ' Only rows with an empty STATO and with CHIUSURA and KREGCONT both zero are read.
            SqlQuery = "SELECT CESPITE,VALOREACQUISTO,PERCENTUALEAMMORTAMENTO,VALOREAMMORTAMENTO,ANNO from an_prod_cesp_ammo WHERE (STATO IS NULL OR STATO='') "
            If Usaditta = True Then
                SqlQuery &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If
            SqlQuery &= " AND CHIUSURA=0 AND KREGCONT=0 "
            ' The years are compared on their first four digits. For example, 20230101 and
            ' 20231231 select ANNO=2023 only. Dates in different years select every year up to the
            ' end year, whichever of the two dates is later.
            If DataInizio.ToString.Substring(0, 4) = DataFine.ToString.Substring(0, 4) Then
                SqlQuery &= " AND ANNO=" & DateFine.Year
            Else
                If DataFine > DataInizio Then
                    SqlQuery &= " AND ANNO<=" & DateFine.Year
                Else
                    SqlQuery &= " AND ANNO<=" & DateFine.Year
                End If
            End If

            ' ODBC binds ? placeholders by position, so the single parameter is added only when
            ' the DITTA placeholder was appended. Appending "" turns a Nothing company into an
            ' empty string.
            Dim cmd As New System.Data.Odbc.OdbcCommand(SqlQuery, DBData)
            If Usaditta = True Then
                cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            End If
            Dim da As New System.Data.Odbc.OdbcDataAdapter(cmd)
            Dim Cespiti As New DataTable
            da.Fill(Cespiti)

            For Each Row As DataRow In Cespiti.Rows
                ' Reset for each row, so a skipped row contributes nothing.
                ValoreAmmortamentoAnno = 0
                If (Row("CESPITE") & "").trim <> "" Then

                    ' The currency and rate are reset for each asset, so one asset's purchase
                    ' currency cannot leak into the next.
                    ValutaVAcq = Login.ValutaAzienda
                    CambioAdottato = 0

                    ' These nested checks skip the row in several cases: the asset has no product
                    ' or no category, the product has a non-empty Stato, or the product code comes
                    ' back empty.
                    Cespite = FunzioniCespiti.PrelevaCespite(DBData, (Row("CESPITE") & "").trim, Usaditta, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                    If (Cespite.CodiceProdotto & "").Trim <> "" Then
                        If (Cespite.CategoriaContabile & "").Trim <> "" Then
                            Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, (Cespite.CodiceProdotto & "").Trim, False, False)
                            If (Prodotto.Stato & "").Trim = "" Then
                                If (Prodotto.Codice & "").Trim <> "" Then

                                    ' DataAlienazione is only refreshed here. It is read only
                                    ' under the same Cespite.DataAlienazione > 0 test, so a date
                                    ' left over from an earlier asset is never used.
                                    If Cespite.DataAlienazione > 0 Then
                                        DataAlienazione = Date.ParseExact(Cespite.DataAlienazione, "yyyyMMdd", New DateTimeFormatInfo)
                                    End If

                                    ' The first cost of type Acquisto sets the purchase currency.
                                    ' If there is none, the company currency remains.
                                    ListaCosti = FunzioniCespiti.RecuperaListaCostiFattureDaCodiceProdotto(DBData, (Cespite.CodiceProdotto & "").Trim, Usaditta)
                                    If ListaCosti IsNot Nothing AndAlso ListaCosti.Count > 0 Then
                                        For Each RigaCosto In ListaCosti
                                            CostoFattura = CType(RigaCosto, FunzioniCespiti.CostoFattura)
                                            If CostoFattura.TipoCosto = FunzioniCespiti.TipoCosto.Acquisto Then
                                                ValutaVAcq = CostoFattura.Valuta
                                                Exit For
                                            End If
                                        Next
                                    End If

                                    ' The rate is looked up for today's date, not for the
                                    ' simulated period. Same-currency assets use a rate of 1.
                                    If ValutaVAcq <> Login.ValutaAzienda Then
                                        Utility.CambioValuta(DBData, Login.ValutaAzienda, ValutaVAcq, DateTime.Today.ToIntStr, 1, CambioAdottato)
                                    Else
                                        CambioAdottato = 1
                                    End If

                                    ' A zero rate means no rate was found. The throw aborts the
                                    ' whole simulation, not just this asset.
                                    If CambioAdottato = 0 Then Throw New Exception("er_CambioReg")

                                    ' Categories are cached by the asset's trimmed category code.
                                    ' The final loop looks them up by CategoriaCespite.Codice, so
                                    ' it depends on that code matching the key used here.
                                    If HashCategorie.ContainsKey((Cespite.CategoriaContabile & "").Trim) = False Then
                                        CategoriaCespite = FunzioniCespiti.PrelevaCategContabileCespite(DBData, (Cespite.CategoriaContabile & "").Trim, Usaditta)
                                        If (CategoriaCespite.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaCategContabileCespite_" & (Cespite.CategoriaContabile & "").Trim)
                                        HashCategorie.Add((Cespite.CategoriaContabile & "").Trim, CategoriaCespite)
                                    Else
                                        CategoriaCespite = HashCategorie.Item((Cespite.CategoriaContabile & "").Trim)
                                    End If
                                    ' Only categories with both an asset account and a
                                    ' depreciation account contribute. Otherwise the row is
                                    ' ignored.
                                    If (CategoriaCespite.CodContoConta & "").Trim = "" = False AndAlso (CategoriaCespite.CodContoContaAmmo & "").Trim = "" = False Then
                                        If HashSaldi.ContainsKey((CategoriaCespite.Codice & "").Trim) = False Then HashSaldi.Add((CategoriaCespite.Codice & "").Trim, 0)

                                        ' Rows from years before the end year always count in
                                        ' full.
                                        If Row("ANNO") < DateFine.Year Then
                                            ValoreAmmortamentoAnno = CDec(Row("VALOREAMMORTAMENTO"))
                                        Else
                                            ' The asset was disposed in the end year. If the
                                            ' disposal falls on or before DateFine, the stored
                                            ' amount counts in full. Otherwise the yearly amount
                                            ' is rebuilt from cost and rate, then prorated. For
                                            ' example, a cost of 10000 at 20% gives 2000.00, and a
                                            ' DateFine of 30 June 2023 (day 181) gives
                                            ' 2000/365*181 ≈ 991.78.
                                            If Cespite.DataAlienazione > 0 Then
                                                If DateFine.Year = DataAlienazione.Year Then
                                                    If DataAlienazione <= DateFine Then
                                                        ValoreAmmortamentoAnno = CDec(Row("VALOREAMMORTAMENTO"))
                                                    Else
                                                        ValoreAmmortamentoAnno = Math.Round(((Row("VALOREACQUISTO") / 100) * Row("PERCENTUALEAMMORTAMENTO")), NumDec, MidpointRounding.AwayFromZero)
                                                        ValoreAmmortamentoAnno = (ValoreAmmortamentoAnno / 365) * DateFine.DayOfYear
                                                    End If
                                                Else
                                                    ' A disposal in a later year is treated like no
                                                    ' disposal. A disposal in an earlier year leaves the
                                                    ' amount at 0.
                                                    If DateFine.Year < DataAlienazione.Year Then
                                                        ValoreAmmortamentoAnno = CDec(Row("VALOREAMMORTAMENTO"))
                                                        If DateFine.ToString("MMdd") <> "1231" Then
                                                            ' The amount is prorated by day of year over 365
                                                            ' unless DateFine is 31 December.
                                                            ValoreAmmortamentoAnno = (Math.Round(ValoreAmmortamentoAnno, NumDec, MidpointRounding.AwayFromZero) / 365.0) * DateFine.DayOfYear
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                ' With no disposal, the stored amount is prorated
                                                ' unless the period ends on 31 December. For
                                                ' example, 1200.00 with DateFine 31 March 2023 (day
                                                ' 90) gives 1200/365*90 ≈ 295.89.
                                                ValoreAmmortamentoAnno = CDec(Row("VALOREAMMORTAMENTO"))
                                                If DateFine.ToString("MMdd") <> "1231" Then
                                                    ValoreAmmortamentoAnno = (Math.Round(ValoreAmmortamentoAnno, NumDec, MidpointRounding.AwayFromZero) / 365.0) * DateFine.DayOfYear
                                                End If
                                            End If
                                        End If

                                        ' Foreign-currency amounts are divided by the rate and
                                        ' rounded to 2 decimals. For example, 100 at a rate of 1.1
                                        ' gives 90.91.
                                        If Login.ValutaAzienda <> ValutaVAcq Then
                                            ValoreAmmortamentoAnno = Math.Round(ValoreAmmortamentoAnno / CambioAdottato, 2, MidpointRounding.AwayFromZero)
                                        End If

                                        ' Sums are kept per category. The key was created above
                                        ' with 0, so += never misses.
                                        HashSaldi((CategoriaCespite.Codice & "").Trim) += ValoreAmmortamentoAnno
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next

            ' A positive category sum S is subtracted from the asset account and added to the
            ' depreciation account. A zero or negative sum does the reverse. Categories sharing an
            ' account accumulate: sums of 500 and 300 on the same asset account give -800.
            For Each kvp As KeyValuePair(Of String, Decimal) In HashSaldi
                ' Every key in HashSaldi was added after its category was cached, so this lookup
                ' finds an entry when Codice matches the cache key.
                CategoriaCespite = HashCategorie.Item((kvp.Key & "").Trim)
                If kvp.Value > 0 Then
                    If HashSaldiDefinitivo.ContainsKey((CategoriaCespite.CodContoConta & "").Trim) = False Then
                        HashSaldiDefinitivo.Add((CategoriaCespite.CodContoConta & "").Trim, (-1 * Math.Abs(kvp.Value)))
                    Else
                        HashSaldiDefinitivo((CategoriaCespite.CodContoConta & "").Trim) -= Math.Abs(kvp.Value)
                    End If

                    If HashSaldiDefinitivo.ContainsKey((CategoriaCespite.CodContoContaAmmo & "").Trim) = False Then
                        HashSaldiDefinitivo.Add((CategoriaCespite.CodContoContaAmmo & "").Trim, Math.Abs(kvp.Value))
                    Else
                        HashSaldiDefinitivo((CategoriaCespite.CodContoContaAmmo & "").Trim) += Math.Abs(kvp.Value)
                    End If
                Else
                    If HashSaldiDefinitivo.ContainsKey((CategoriaCespite.CodContoConta & "").Trim) = False Then
                        HashSaldiDefinitivo.Add((CategoriaCespite.CodContoConta & "").Trim, Math.Abs(kvp.Value))
                    Else
                        HashSaldiDefinitivo((CategoriaCespite.CodContoConta & "").Trim) += Math.Abs(kvp.Value)
                    End If

                    If HashSaldiDefinitivo.ContainsKey((CategoriaCespite.CodContoContaAmmo & "").Trim) = False Then
                        HashSaldiDefinitivo.Add((CategoriaCespite.CodContoContaAmmo & "").Trim, (-1 * Math.Abs(kvp.Value)))
                    Else
                        HashSaldiDefinitivo((CategoriaCespite.CodContoContaAmmo & "").Trim) -= Math.Abs(kvp.Value)
                    End If
                End If
            Next

            ' When no row qualifies, the result is an empty dictionary, which is distinct from the
            ' Nothing returned on error.
            Return HashSaldiDefinitivo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Indici Ratios e riclassificazioni"

    ''' <summary>
    ''' Handles its connection the same way as the depreciation entry point: it opens its own,
    ''' delegates, and logs and returns Nothing on failure.
    ''' </summary>
    Public Function CalcolaSimulazioneIndiciRatRis(ByVal CodConti As HashSet(Of String), ByVal AnnoInizioSrc As Integer, ByVal AnnoFineSrc As Integer) As List(Of SaldoConto)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Return CalcolaSimulazioneIndiciRatRis(DBData, CodConti, AnnoInizioSrc, AnnoFineSrc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function CalcolaSimulazioneIndiciRatRis(ByRef DBData As OdbcConnection, ByVal CodConti As HashSet(Of String), ByVal AnnoInizioSrc As Integer, ByVal AnnoFineSrc As Integer) As List(Of SaldoConto)
        Try
            ' Loads the default accounting values once, then delegates, passing Nothing as the
            ' second argument.
            Dim HashValoriDefConta As Hashtable = FunzioniPegasoWeb.RecuperaHashValoriDefConta(DBData)
            Return CalcolaSimulazioneIndiciRatRis(DBData, Nothing, CodConti, AnnoInizioSrc, AnnoFineSrc, HashValoriDefConta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
