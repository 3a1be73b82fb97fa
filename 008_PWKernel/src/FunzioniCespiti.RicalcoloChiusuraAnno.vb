' Rebuilds the yearly ammortamento rows of a cespite in an_prod_cesp_ammo and closes years so they
' are no longer changed. RicalcolaAmmortamenti follows one series, identified by a cost key, a
' grouping key or an origin key, year by year from a computed start year. For each year it inserts
' or updates a row inside the caller's transaction and carries acquisition value, fondo and
' residuo forward to the next year. The RicalcolaAmmortamentiSucessivi overloads rewrite every
' later row of a series from one reference row and then refresh the cespite totals. Both respect
' the cespite's alienation date and the DATAALIENAMMO parameter, and ChiudiAnno flags rows up to a
' year as closed and stores that year under the ANNOCHIUSURACESPITI parameter, which
' RicalcolaAmmortamenti reads to avoid writing closed years.
Imports System.Data.Odbc
Imports TelnoVan.NumberFunctions

Partial Public Class FunzioniCespiti

#Region "Gestione Ammortamenti"
    ''' <summary>
    ''' Riclacola gli ammortamenti dell'anno corrente e dei successivi in caso di modifica del valore di acquisto del cespite per aver ricalcolato
    ''' l'imporo delle fatture. Salva nell'anno successivo, sempre tramite ammortamenti, tutte le modifiche fatte sugli ammortamenti dell'anno di
    ''' partenza che hanno influenzato gli ammortamenti dell'anno successivo.
    ''' </summary>
    ''' <param name="ChiaveCostoFattura">Chiave primaria della tabella an_prod_cesp_cost e serve per recuperare tutti gli ammortamenti fatti da questo costo.</param>
    ''' <param name="ChiaveAmmoOrigine">Chiave primaria della tabella an_prod_cesp_ammo e serve per legare tutti gli anni successivi di quell'ammortamento.</param>
    ''' <param name="ValoreCosto">Rappresenta il Valore di Acquisto del primo step della recorsione.</param>
    ''' <param name="AnnoInizioAmmo">Anno dal quale fare partire il ricalcolo</param>
    ''' <param name="AnnoAttuale">Anno in cui fare fermare il ricalcolo</param>
    Public Function RicalcolaAmmortamenti(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveCostoFattura As Integer, ByVal ChiaveAmmoOrigine As Integer, _
                                          ByVal Cespite As String, ByVal Componente As String, ByVal AnnoCosto As Integer, ByVal ValoreCosto As Decimal, _
                                          ByVal PercAmmortamentoBase As Decimal, ByVal PercAmmortamentoPrimoAnno As Decimal, ByVal AnnoInizioAmmo As Integer, _
                                          ByVal AnnoAttuale As Integer, ByVal ChiaveRaggruppamento As Integer, ByVal UsaDitta As Boolean, _
                                          ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean

        ' Any exception thrown below, including the deliberate ones for failed steps, is logged
        ' and turned into a False result. Rows already written through DBDataTran are not undone
        ' here, so the caller must roll back its transaction when this returns False.
        Try

            ' All amounts are rounded to two decimals with MidpointRounding.AwayFromZero, so
            ' 12.345 becomes 12.35.
            Dim NumeroDecimali As Integer = 2
            Dim AnnoChiusura As Integer = 0

            ' A missing or empty ANNOCHIUSURACESPITI leaves AnnoChiusura at 0, and then no year
            ' counts as closed. A non-numeric value makes Integer.Parse throw, and the method
            ' returns False.
            If Login.ParametriAziendali.ContainsKey("ANNOCHIUSURACESPITI") AndAlso Login.ParametriAziendali.Item("ANNOCHIUSURACESPITI") <> "" Then

                AnnoChiusura = Integer.Parse(Login.ParametriAziendali.Item("ANNOCHIUSURACESPITI"))

            End If

            '***AnnoInizioReale determina l'anno dal qualle iniziare effettivamente la serie di ammortamenti, in quanto potrebbe essere gia stata chiusura o l'anno dell'aquisto.
            Dim AnnoInizioReale As Integer = AnnoInizioAmmo

            ' A later closing year replaces the requested start year. For example, start 2018 with
            ' closing year 2020 begins the recalculation at 2020.
            If AnnoChiusura > 0 AndAlso AnnoChiusura > AnnoInizioAmmo Then

                AnnoInizioReale = AnnoChiusura

            End If

            ' Quotes are doubled because these two values are concatenated into the WHERE
            ' fragments passed to Utility.DeleteRecord. The SELECT below uses ? parameters
            ' instead.
            Dim CespiteSql As String = Replace(Cespite, "'", "''")
            Dim AziendaSql As String = Replace(Login.Azienda, "'", "''")

            Dim strSql As String = ""

            Dim cmd As OdbcCommand

            ' Finds the latest year of this series that is already accounted (KREGCONT>0) and has
            ' an empty STATO. COALESCE makes the result 0 when no such row exists.
            strSql = "SELECT COALESCE(MAX(ANNO),0) from an_prod_cesp_ammo"
            strSql &= " WHERE (STATO IS NULL OR STATO='')"
            If UsaDitta Then

                ' With UsaDitta, rows of the current company and rows with no company both match.
                strSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

            End If
            strSql &= " AND CESPITE=?"
            ' The series is matched by cost key when one is given, otherwise by origin key. Both
            ' keys are Integers, so they are appended directly to the SQL text.
            If ChiaveCostoFattura > 0 Then

                strSql &= " AND CHIAVECOSTOFATTURA=" & ChiaveCostoFattura

            Else

                strSql &= " AND CHIAVEAMMOORIGINE=" & ChiaveAmmoOrigine

            End If
            strSql &= " AND KREGCONT>0"
            cmd = New OdbcCommand(strSql, DBData, DBDataTran)
            ' ODBC parameters are positional and bind to the ? marks in order, so DITTA must be
            ' added before CESPITE to match the SQL text. The parameter names play no part in
            ' binding.
            If UsaDitta Then
                cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            End If
            cmd.Parameters.AddWithValue("@CESPITE", Cespite & "")

            ' ExecuteScalar returns an Object, which is converted implicitly to Integer.
            Dim AnnoUltimoAmmoReale As Integer = cmd.ExecuteScalar()

            ' A later accounted year moves the start to that year and overrides the closing-year
            ' adjustment. Requested 2018, closing 2020 and last accounted 2021 give 2021.
            ' Requested 2018, closing 2020 and last accounted 2019 give 2019.
            If AnnoUltimoAmmoReale > 0 AndAlso AnnoUltimoAmmoReale > AnnoInizioAmmo Then

                AnnoInizioReale = AnnoUltimoAmmoReale

            End If

            ' The series kind decides which lookup fetches the existing row for each year in the
            ' loop. A cost key takes priority over a grouping key, and with neither key the series
            ' is followed through ChiaveAmmoOrigine.
            Dim TipoAmmoPartenza As TipoAmmortamento = TipoAmmortamento.DaCostoFattura

            If ChiaveCostoFattura > 0 Then

                TipoAmmoPartenza = TipoAmmortamento.DaCostoFattura

            ElseIf ChiaveRaggruppamento > 0 Then

                TipoAmmoPartenza = TipoAmmortamento.DaRaggruppamento

            Else

                TipoAmmoPartenza = TipoAmmortamento.Manuale

            End If

            ' Nothing gives Date.MinValue. This variable is read later only when the cespite has a
            ' positive DataAlienazione.
            Dim DataAlienazione As Date = Nothing

            ' Drops the rows of this cost key dated before the requested start year, so the series
            ' begins at AnnoInizioAmmo. A negative result from DeleteRecord is treated as failure.
            If ChiaveCostoFattura > 0 Then

                Dim CollWhere = New Specialized.StringCollection

                CollWhere.Add("CESPITE='" & CespiteSql & "'")
                CollWhere.Add("CHIAVECOSTOFATTURA=" & ChiaveCostoFattura)
                CollWhere.Add("ANNO<" & AnnoInizioAmmo)
                If UsaDitta Then
                    CollWhere.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & AziendaSql & "') ")
                End If
                If Utility.DeleteRecord(DBData, DBDataTran, "an_prod_cesp_ammo", CollWhere, True) < 0 Then
                    Throw New Exception("Er_EliminaAmmortamentiCespite_" & Cespite)
                End If

            End If

            ' Applies the same removal for the grouping key. When both keys are positive, both
            ' deletions run.
            If ChiaveRaggruppamento > 0 Then

                Dim CollWhere = New Specialized.StringCollection

                CollWhere.Add("CESPITE='" & CespiteSql & "'")
                CollWhere.Add("CHIAVERAGGRUPPAMENTO=" & ChiaveRaggruppamento)
                CollWhere.Add("ANNO<" & AnnoInizioAmmo)
                If UsaDitta Then
                    CollWhere.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & AziendaSql & "') ")
                End If
                If Utility.DeleteRecord(DBData, DBDataTran, "an_prod_cesp_ammo", CollWhere, True) < 0 Then
                    Throw New Exception("Er_EliminaAmmortamentiCespite_" & Cespite)
                End If

            End If

            '******************************
            '***RECUPERO IL CESPITE PER VEDERE SE E' GIA STATO VENDUTO,
            '***PER NON LASCIARE ANNI VUOTI NEGLI AMMORTAMENTI
            '******************************
            Dim CespiteRecuperato As Cespite = PrelevaCespite(DBData, DBDataTran, Cespite, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            ' An empty product code means the cespite was not found, and the whole recalculation
            ' aborts.
            If CespiteRecuperato.CodiceProdotto = "" Then
                Throw New Exception("er_PrelevaCespite_" & Cespite)
            End If
            ' DataAlienazione is held as a yyyyMMdd number. For example, 20230301 parses to 1
            ' March 2023.
            If CespiteRecuperato.DataAlienazione > 0 Then
                DataAlienazione = Date.ParseExact(CespiteRecuperato.DataAlienazione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            End If

            ' For a cespite marked as alienated with a valid date, the recalculation is cut off at
            ' the year of sale.
            If CespiteRecuperato.Alienato AndAlso Utility.IsDate(CespiteRecuperato.DataAlienazione) Then

                '******************************
                '***SE Gia ALIENATO CONTROLLIAMO
                Dim AnnoVendita As Integer = CespiteRecuperato.DataAlienazione.ToString.Substring(0, 4)
                ' AnnoVendita is the first four characters of the yyyyMMdd value, so 20230301
                ' gives 2023. When the target year is later than that, the loop end is lowered to
                ' the sale year.
                If AnnoAttuale > AnnoVendita Then
                    'Settiamo l'Anno che Verra Passato come AnnoTarget all'Allineamento, SOLO PER FARGLI PULIRE TUTTE le COMPETENZE 
                    'negli AMMORTAMENTI DOPO LA DATA DI VENDITA DEL CESPITE
                    AnnoAttuale = AnnoVendita
                    '******************************
                    '***ELIMINA AMMORTAMENTI DOPO DATA ALIENAZIONE
                    '******************************

                    Dim CollWhere = New Specialized.StringCollection

                    CollWhere.Add("CESPITE='" & CespiteSql & "'")
                    ' The filter uses only CESPITE and the year. It therefore removes the rows of
                    ' every series of this cespite from the sale year on, including the sale year
                    ' itself, which the loop then rebuilds.
                    CollWhere.Add("ANNO>=" & AnnoVendita)
                    If UsaDitta Then
                        CollWhere.Add(" (DITTA IS NULL OR DITTA='' OR DITTA='" & AziendaSql & "') ")
                    End If
                    If Utility.DeleteRecord(DBData, DBDataTran, "an_prod_cesp_ammo", CollWhere, True) < 0 Then
                        Throw New Exception("Er_EliminaAmmortamentiCespite_DaDataAlienazione_" & Cespite)
                    End If

                End If

            End If

            ' These running values carry state from one loop year to the next. After a row is
            ' written or adopted, the following year starts from its acquisition value, fondo and
            ' residuo.
            Dim ValoreAcquisto As Decimal = 0
            Dim ValoreAmmortamento As Decimal = 0
            Dim ValoreFondo As Decimal = 0
            Dim ValoreNuovoResiduo As Decimal = 0
            Dim ValoreResiduoTroncato As Decimal = 0
            ' Stays zero until the first row of the series is inserted or an existing row is
            ' adopted. Once set, it sends later years to the carry-forward branch and is written
            ' as the origin key that links all years of the series.
            Dim ChiaveAmmoOrigineSuccessivo As Integer = 0
            Dim Descrizione As String = ""
            Dim PercentualeAmmortamento As Decimal = 0

            '******************************
            '***PER OGNI ANNO DA RICALCOLARE
            '******************************

            For i = AnnoInizioReale To AnnoAttuale

                ' Holds this series' stored row for year i, if there is one. When the start year
                ' is after AnnoAttuale the loop body never runs, and the method still returns
                ' True.
                Dim ammortamentoPrec As Ammortamento
                ammortamentoPrec = Nothing

                If TipoAmmoPartenza = TipoAmmortamento.DaCostoFattura Then

                    ammortamentoPrec = RecuperaAmmortamentoDaChiaveCostoFattura(DBData, DBDataTran, ChiaveCostoFattura, i, UsaDitta)

                ElseIf TipoAmmoPartenza = TipoAmmortamento.DaRaggruppamento Then

                    ammortamentoPrec = RecuperaAmmortamentoDaChiaveRaggruppamento(DBData, DBDataTran, ChiaveRaggruppamento, i, UsaDitta)

                ElseIf TipoAmmoPartenza = TipoAmmortamento.Manuale Then

                    ammortamentoPrec = RecuperaAmmortamentoDaAmmortamentoOrigine(DBData, DBDataTran, ChiaveAmmoOrigine, i, UsaDitta)

                End If

                ' With no stored row and no chain started yet, year i is treated as the first year
                ' of the series. It is computed from ValoreCosto with the first-year percentage.
                If ammortamentoPrec.Chiave = 0 AndAlso ChiaveAmmoOrigineSuccessivo = 0 Then

                    ValoreAcquisto = ValoreCosto

                    PercentualeAmmortamento = PercAmmortamentoPrimoAnno

                    ' A percentage of -1 is the error value returned by the percentage
                    ' calculation, and it aborts the run.
                    If PercentualeAmmortamento = -1 Then

                        Throw New Exception("er_CalcolaPercentualeAmmortamento")

                    End If

                    '******************************
                    '***CALCOLO AMMORTAMENTO SE DATA DI ALIENAZIONE GIA PRESENTE SU PRIMA FATTURA
                    '******************************
                    '******************************
                    '***CONTROLLO SE DATA VENDITA (ES 01/01/2003)>ANNO DELL'AMMORTAMENTO (ES 2002) ALLORA CECCO
                    '******************************
                    '***CON LA NUOVA GESTIONE, I CESPITI VENDUTI IN PRIMA NOTA SONO ESCLUSI IN FASE DI LETTURA
                    '******************************

                    '******************************
                    '***CON LA GESTIONE DEL PARAMETRO DataAlienAmmo
                    '***OFFRIAMO LA POSSIBILITA DI FARE SLITTARE LA DATA DI ALIENAZIONE
                    '******************************
                    If CespiteRecuperato.DataAlienazione > 0 Then

                        '******************************
                        '***CERCA L'AMMORTAMENTO IN BASE ALLA DATA DI VENDITA
                        '******************************

                        If i = DataAlienazione.Year Then

                            ' In the sale year, the DATAALIENAMMO parameter decides the charge. A
                            ' missing or blank value falls back to the full-year amount.
                            If ListaParametriCespiti.ContainsKey("DATAALIENAMMO") AndAlso If(ListaParametriCespiti.Item("DATAALIENAMMO"), "").Trim <> "" Then
                                Select Case ListaParametriCespiti.Item("DATAALIENAMMO")
                                    ' GIORNO-1 prorates the rounded yearly amount by the days up
                                    ' to the day before the sale, over a fixed 365 days. For
                                    ' example, 10000 at 20% gives 2000, and a sale on 1 March 2023
                                    ' uses day 59 (28 February). The charge is then 2000 / 365 *
                                    ' 59, about 323.29, and this result is not rounded again.
                                    Case "GIORNO-1"
                                        '******************************
                                        '***LO SLITTAMENTO DI UN GIORNO è SUFFICIENTE PER I CESPITI VENDUTI NELL'ANNO SUCCESSIVO
                                        '******************************
                                        ValoreAmmortamento = (Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero) / 365) * (DataAlienazione.AddDays(-1).DayOfYear)
                                    ' ANNO-1 leaves the loop, so no row is written for the sale
                                    ' year or any later year, and the method returns True.
                                    Case "ANNO-1"
                                        Exit For
                                    ' Any other parameter value charges the full-year amount in
                                    ' the sale year.
                                    Case Else
                                        ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)
                                End Select
                            Else
                                '******************************
                                '***COMPORTAMENTO BASE
                                '******************************
                                ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)
                            End If

                        ElseIf i > DataAlienazione.Year Then

                            ' The loop ends at years after the sale, so none of them are written.
                            Exit For

                        ElseIf i < DataAlienazione.Year Then

                            ' Years before the sale year get the full yearly amount.
                            ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                        End If

                    Else

                        ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                    End If
                    '******************************

                    ValoreFondo = ValoreAmmortamento

                    ' In the first year, fondo equals the charge and there is no previous residuo.
                    ' The new residuo is the cost minus the charge, for example 10000 - 2000 =
                    ' 8000.
                    ValoreResiduoTroncato = 0

                    ValoreNuovoResiduo = Math.Round((ValoreCosto - ValoreAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                    '***A QUESTO PUNTO RECUPERIAMO LA DESCRIZIONE DELL'AMMORTAMENTO CHE SARA UGUALE PER TUTTI GLI ANNI SUCCESSIVI DI QUESTO AMMORTAMENTO
                    Descrizione = RecuperaDescrizioneAmmortamento(DBData, DBDataTran, Componente, Cespite, ChiaveCostoFattura, UsaDitta)

                    ' RecuperaDescrizioneAmmortamento signals failure by returning this fixed
                    ' lowercase string rather than by throwing.
                    If Descrizione = "er_recuperadescrizioneammortamento" Then
                        Throw New Exception("er_RecuperaDescrizioneAmmortamento_Componente_" & Componente & "_Cespite_" & Cespite)
                    End If

                    '***INSERISCI ANNI SUCCESSIVI ALL'ANNOCHIUSURA
                    If i > AnnoChiusura Then

                        ' A row is written only when i is after AnnoChiusura, and the returned key
                        ' becomes the origin key for all later years. When i is the closing year
                        ' nothing is written and the key stays 0, so the next year without a row
                        ' is again handled as a first year.
                        ChiaveAmmoOrigineSuccessivo = InserisciAmmortamento(DBData, DBDataTran, ChiaveAmmoOrigineSuccessivo, ChiaveCostoFattura, Descrizione, Cespite, Componente, _
                                                                            i, AnnoCosto, ValoreAcquisto, ValoreAmmortamento, ValoreFondo, ValoreNuovoResiduo, ValoreResiduoTroncato, _
                                                                            PercentualeAmmortamento, ChiaveRaggruppamento, UsaDitta)

                        ' A non-positive key means the insert failed.
                        If ChiaveAmmoOrigineSuccessivo <= 0 Then
                            Throw New Exception("ER_InserisciAmmortamento_KC_" & ChiaveCostoFattura)
                        End If

                    End If


                Else

                    ' A stored row exists and the chain has not started yet. The row is adopted,
                    ' and its origin key and description are used for the years that follow.
                    If ammortamentoPrec.Chiave > 0 AndAlso ChiaveAmmoOrigineSuccessivo = 0 Then

                        ChiaveAmmoOrigineSuccessivo = ammortamentoPrec.ChiaveAmmoOrigine

                        Descrizione = ammortamentoPrec.Descrizione

                        ' True when year i is the requested first year, which selects the
                        ' first-year percentage.
                        Dim AmmoPrimoAnno As Boolean = i = AnnoInizioAmmo

                        ' If the adopted row belongs to the requested first year and that year is
                        ' open, it is recomputed from ValoreCosto like a new first year. Otherwise
                        ' its stored values are kept as the starting point for the next year.
                        If ammortamentoPrec.Anno = AnnoInizioAmmo AndAlso i > AnnoChiusura Then

                            AnnoCosto = AnnoCosto
                            ValoreAcquisto = ValoreCosto

                            If AmmoPrimoAnno Then
                                PercentualeAmmortamento = PercAmmortamentoPrimoAnno
                            Else
                                PercentualeAmmortamento = PercAmmortamentoBase
                            End If

                            If PercentualeAmmortamento = -1 Then
                                Throw New Exception("er_CalcolaPercentualeAmmortamento")
                            End If

                            '******************************
                            '***CALCOLO AMMORTAMENTO SE DATA DI ALIENAZIONE GIA PRESENTE SU PRIMA FATTURA
                            '******************************
                            '******************************
                            '***CONTROLLO SE DATA VENDITA (ES 01/01/2003)>ANNO DELL'AMMORTAMENTO (ES 2002) ALLORA CECCO
                            '******************************
                            '***CON LA NUOVA GESTIONE, I CESPITI VENDUTI IN PRIMA NOTA SONO ESCLUSI IN FASE DI LETTURA
                            '******************************

                            '******************************
                            '***CON LA GESTIONE DEL PARAMETRO DataAlienAmmo
                            '***OFFRIAMO LA POSSIBILITA DI FARE SLITTARE LA DATA DI ALIENAZIONE
                            '******************************
                            If CespiteRecuperato.DataAlienazione > 0 Then

                                '******************************
                                '***CERCA L'AMMORTAMENTO IN BASE ALLA DATA DI VENDITA
                                '******************************

                                If i = DataAlienazione.Year Then

                                    ' Applies the same sale-year rule as in the first-year branch,
                                    ' here to the recomputed first year.
                                    If ListaParametriCespiti.ContainsKey("DATAALIENAMMO") AndAlso If(ListaParametriCespiti.Item("DATAALIENAMMO"), "").Trim <> "" Then
                                        Select Case ListaParametriCespiti.Item("DATAALIENAMMO")
                                            ' Prorates by the day before the sale over 365,
                                            ' computed the same way as for a new first year.
                                            Case "GIORNO-1"
                                                '******************************
                                                '***LO SLITTAMENTO DI UN GIORNO è SUFFICIENTE PER I CESPITI VENDUTI NELL'ANNO SUCCESSIVO
                                                '******************************
                                                ValoreAmmortamento = (Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero) / 365) * (DataAlienazione.AddDays(-1).DayOfYear)
                                            ' ANNO-1 stops the recalculation before the sale
                                            ' year's row is touched.
                                            Case "ANNO-1"
                                                Exit For
                                            Case Else
                                                ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)
                                        End Select
                                    Else
                                        '******************************
                                        '***COMPORTAMENTO BASE
                                        '******************************
                                        ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)
                                    End If

                                ElseIf i > DataAlienazione.Year Then

                                    ' Years after the sale are not processed.
                                    Exit For

                                ElseIf i < DataAlienazione.Year Then

                                    ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                                End If

                            Else

                                ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                            End If
                            '******************************

                            ValoreFondo = ValoreAmmortamento

                            ValoreResiduoTroncato = 0

                            ' Fondo restarts at the recomputed charge, and residuo restarts at
                            ' cost minus that charge.
                            ValoreNuovoResiduo = Math.Round((ValoreCosto - ValoreAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                        Else

                            ' A stored row of a later year, or of a year that is not open, is
                            ' taken as it is. ValoreResiduoAnnoPrecedente feeds the truncated
                            ' residuo.
                            AnnoCosto = ammortamentoPrec.AnnoCosto
                            ValoreAcquisto = ammortamentoPrec.ValoreAcquisto
                            ValoreFondo = ammortamentoPrec.ValoreFondo
                            ValoreNuovoResiduo = ammortamentoPrec.ValoreResiduo
                            ValoreAmmortamento = ammortamentoPrec.ValoreAmmortamento
                            ValoreResiduoTroncato = ammortamentoPrec.ValoreResiduoAnnoPrecedente

                        End If
                        '******************************
                        If i > AnnoChiusura Then
                            ' The adopted row is rewritten with its own origin key, description,
                            ' year and cost year. When its values were copied, this saves them
                            ' unchanged.
                            If Not ModificaAmmortamento(DBData, DBDataTran, ammortamentoPrec.Chiave, ammortamentoPrec.ChiaveAmmoOrigine, ChiaveCostoFattura, ammortamentoPrec.Descrizione, Cespite, _
                                                        Componente, ammortamentoPrec.Anno, ammortamentoPrec.AnnoCosto, ValoreAcquisto, ValoreAmmortamento, ValoreFondo, ValoreNuovoResiduo, _
                                                        ValoreResiduoTroncato, PercentualeAmmortamento, UsaDitta, True) Then

                                Throw New Exception("er_ModificaAmmortamento_" & ammortamentoPrec.Chiave)

                            End If
                        End If

                    Else

                        ' Carry-forward branch. The chain has started, so year i is computed from
                        ' the previous year's running values, whether or not a row for it already
                        ' exists.
                        Dim AmmoPrimoAnno As Boolean = i = AnnoInizioAmmo

                        If AmmoPrimoAnno Then
                            PercentualeAmmortamento = PercAmmortamentoPrimoAnno
                        Else
                            PercentualeAmmortamento = PercAmmortamentoBase
                        End If

                        If PercentualeAmmortamento = -1 Then
                            Throw New Exception("er_CalcolaPercentualeAmmortamento")
                        End If

                        '******************************
                        '***CALCOLO AMMORTAMENTO SE DATA DI ALIENAZIONE GIA PRESENTE SU PRIMA FATTURA
                        '******************************
                        '******************************
                        '***CONTROLLO SE DATA VENDITA (ES 01/01/2003)>ANNO DELL'AMMORTAMENTO (ES 2002) ALLORA CECCO
                        '******************************
                        '***CON LA NUOVA GESTIONE, I CESPITI VENDUTI IN PRIMA NOTA SONO ESCLUSI IN FASE DI LETTURA
                        '******************************

                        '******************************
                        '***CON LA GESTIONE DEL PARAMETRO DataAlienAmmo
                        '***OFFRIAMO LA POSSIBILITA DI FARE SLITTARE LA DATA DI ALIENAZIONE
                        '******************************
                        If CespiteRecuperato.DataAlienazione > 0 Then

                            '******************************
                            '***CERCA L'AMMORTAMENTO IN BASE ALLA DATA DI VENDITA
                            '******************************

                            If i = DataAlienazione.Year Then

                                ' Applies the same DATAALIENAMMO handling as above, here to the
                                ' running acquisition value.
                                If ListaParametriCespiti.ContainsKey("DATAALIENAMMO") AndAlso If(ListaParametriCespiti.Item("DATAALIENAMMO"), "").Trim <> "" Then
                                    Select Case ListaParametriCespiti.Item("DATAALIENAMMO")
                                        Case "GIORNO-1"
                                            '******************************
                                            '***LO SLITTAMENTO DI UN GIORNO è SUFFICIENTE PER I CESPITI VENDUTI NELL'ANNO SUCCESSIVO
                                            '******************************
                                            ValoreAmmortamento = (Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero) / 365) * (DataAlienazione.AddDays(-1).DayOfYear)
                                        Case "ANNO-1"
                                            ' Leaving the loop here keeps the earlier years
                                            ' already written and leaves the sale year untouched.
                                            Exit For
                                        Case Else
                                            ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)
                                    End Select
                                Else
                                    '******************************
                                    '***COMPORTAMENTO BASE
                                    '******************************
                                    ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)
                                End If

                            ElseIf i > DataAlienazione.Year Then

                                ' Years after the sale end the recalculation.
                                Exit For

                            ElseIf i < DataAlienazione.Year Then

                                ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                            End If

                        Else

                            ValoreAmmortamento = Math.Round((ValoreAcquisto / 100 * PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                        End If
                        '******************************

                        ValoreResiduoTroncato = ValoreNuovoResiduo

                        ' The previous residuo was just kept as the truncated residuo. The charge
                        ' is now capped at what remains, comparing magnitudes: a residuo of 1500
                        ' against a charge of 2000 charges 1500 and leaves 0, while a residuo of
                        ' 8000 leaves 6000.
                        If Math.Abs(ValoreNuovoResiduo) < Math.Abs(ValoreAmmortamento) Then
                            ValoreAmmortamento = ValoreNuovoResiduo
                            ValoreNuovoResiduo = 0
                        Else
                            ValoreNuovoResiduo -= ValoreAmmortamento
                        End If

                        ' Fondo accumulates every year's charge. For example, 2000 followed by
                        ' 2000 gives 4000.
                        ValoreFondo += ValoreAmmortamento

                        ' An existing row for year i is updated and linked to the chain through
                        ' ChiaveAmmoOrigineSuccessivo, replacing whatever origin key it had
                        ' before.
                        If ammortamentoPrec.Chiave > 0 Then

                            If i > AnnoChiusura Then
                                If Not ModificaAmmortamento(DBData, DBDataTran, ammortamentoPrec.Chiave, ChiaveAmmoOrigineSuccessivo, ChiaveCostoFattura, ammortamentoPrec.Descrizione,
                                                            Cespite, Componente, ammortamentoPrec.Anno, ammortamentoPrec.AnnoCosto, ValoreAcquisto, ValoreAmmortamento, ValoreFondo, ValoreNuovoResiduo,
                                                            ValoreResiduoTroncato, PercentualeAmmortamento, UsaDitta, True) Then

                                    Throw New Exception("er_ModificaAmmortamento_" & ammortamentoPrec.Chiave)

                                End If
                            End If

                        Else

                            ' A missing row in an open year is inserted. A missing row in a year
                            ' up to AnnoChiusura while the chain is running is treated as an error
                            ' and aborts the run.
                            If i > AnnoChiusura Then

                                ' The description can still be empty if the adopted row had none.
                                ' It is then fetched once and reused for the remaining years.
                                If Descrizione = "" Then
                                    '***RECUPERO LA DESCRIZIONE
                                    Descrizione = RecuperaDescrizioneAmmortamento(DBData, DBDataTran, Componente, Cespite, ChiaveCostoFattura, UsaDitta)
                                    If Descrizione = "er_recuperadescrizioneammortamento" Then
                                        Throw New Exception("er_RecuperaDescrizioneAmmortamento_Componente_" & Componente & "_Cespite_" & Cespite)
                                    End If
                                End If

                                '***INSERIMENTO DELL'AMMORTAMENTO MANCANTE PER ANNOCHIUSURA
                                If InserisciAmmortamento(DBData, DBDataTran, ChiaveAmmoOrigineSuccessivo, ChiaveCostoFattura, Descrizione, Cespite, Componente, _
                                                         i, AnnoCosto, ValoreAcquisto, ValoreAmmortamento, ValoreFondo, ValoreNuovoResiduo, ValoreResiduoTroncato, _
                                                         PercentualeAmmortamento, ChiaveRaggruppamento, UsaDitta) <= 0 Then
                                    Throw New Exception("ER_InserisciAmmortamento_KC_" & ChiaveCostoFattura)
                                End If

                            Else
                                '***errore catastrofico
                                Throw New Exception("ER_Insert_ANNOCHIUSURA_KAmmoOrigine_" & ChiaveAmmoOrigineSuccessivo)
                            End If

                        End If

                    End If

                End If

            Next i

            ' Reached both when the loop completes and when it is left early because of the
            ' alienation date.
            Return True

        Catch ex As Exception
            ' Failures are logged with the current user and reported as False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Funzione che viene chiamata per aggiornare tutti gli anni successivi di un ammortamento che si sta modificando o inserendo.
    ''' </summary>
    ''' <param name="ChiaveAmmoOrigine">Chiave dell'ammortamento per recuperare il primo ammortamendo dell'anno.</param>
    Public Function RicalcolaAmmortamentiSucessivi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAmmoOrigine As Integer, ByVal UsaDitta As Boolean, _
                                                ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean

        ' Looks up the reference row by key, then delegates to the overload that takes an
        ' Ammortamento. Any failure is logged and reported as False.
        Try

            Dim Ammortamento As Ammortamento = RecuperaAmmortamento(DBData, DBDataTran, ChiaveAmmoOrigine, UsaDitta)

            ' A non-positive key means no row was found for ChiaveAmmoOrigine.
            If Ammortamento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAmmortamento_" & ChiaveAmmoOrigine)
            End If

            If Not RicalcolaAmmortamentiSucessivi(DBData, DBDataTran, Ammortamento, UsaDitta, ListaParametriCespiti) Then
                Throw New Exception("er_RicalcolaAmmortamentiSucessivi_" & Ammortamento.Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Funzione che viene chiamata per aggiornare tutti gli anni successivi di un ammortamento che si sta modificando o inserendo.
    ''' </summary>
    ''' <param name="Ammortamento">Oggetto Ammortamento contenente i dati dell'ammotamento da usare come riferimento per apportare tutte le modifiche.</param>
    Public Function RicalcolaAmmortamentiSucessivi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Ammortamento As Ammortamento, _
                                                           ByVal UsaDitta As Boolean, ByVal ListaParametriCespiti As Dictionary(Of String, String)) As Boolean

        Try

            Dim NumeroDecimali As Integer = 2

            ' The cespite supplies the alienation date. When its product code is empty, nothing is
            ' recalculated and True is returned without touching the cespite totals.
            Dim CespiteRec As Cespite = PrelevaCespite(DBData, DBDataTran, Ammortamento.Cespite, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)

            If CespiteRec.CodiceProdotto = "" Then Return True

            Dim DataAlienazione As Date = Nothing

            If CespiteRec.DataAlienazione > 0 Then
                DataAlienazione = Date.ParseExact(CespiteRec.DataAlienazione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
            End If

            ' Fetches the rows of the same cespite, cost key and origin key with a year after the
            ' reference row's year. The running values below carry from one row to the next, so
            ' the results are meaningful only if this list comes in ascending year order.
            Dim AmmortamentiSuccessivi As ArrayList = RecuperaListaAmmortamenti(DBData, DBDataTran, Ammortamento.Cespite, UsaDitta, Ammortamento.Anno, ">",
                                                                                Ammortamento.ChiaveCostoFattura, Ammortamento.ChiaveAmmoOrigine, False)

            If Not AmmortamentiSuccessivi Is Nothing AndAlso AmmortamentiSuccessivi.Count > 0 Then

                ' The running values start from the reference row, so the first later year
                ' continues from its fondo and residuo.
                Dim ValoreFondo As Decimal = Ammortamento.ValoreFondo
                Dim ValoreResiduo As Decimal = Ammortamento.ValoreResiduo
                Dim ValoreResiduoTroncato As Decimal = Ammortamento.ValoreResiduoAnnoPrecedente
                Dim ValoreAmmortamento As Decimal = Ammortamento.ValoreAmmortamento

                '***AGGIORNO TUTTI GLI ANNI SUCCESSIVI. Nel caso di cambi di anche gli altri anni della solita ditta dopo l'anno dell'origine
                For Each obj As Object In AmmortamentiSuccessivi

                    ' Each row's charge uses that row's own acquisition value and percentage. The
                    ' residuo before the charge is stored as its truncated residuo.
                    Dim ammoSucc As Ammortamento = CType(obj, Ammortamento)

                    '***SOVRASCRIVO IL VAL
                    ValoreResiduoTroncato = ValoreResiduo

                    '******************************
                    '***CALCOLO AMMORTAMENTO SE DATA DI ALIENAZIONE GIA PRESENTE SU PRIMA FATTURA
                    '******************************
                    '******************************
                    '***CONTROLLO SE DATA VENDITA (ES 01/01/2003)>ANNO DELL'AMMORTAMENTO (ES 2002) ALLORA CECCO
                    '******************************
                    '***CON LA NUOVA GESTIONE, I CESPITI VENDUTI IN PRIMA NOTA SONO ESCLUSI IN FASE DI LETTURA
                    '******************************

                    '******************************
                    '***CON LA GESTIONE DEL PARAMETRO DataAlienAmmo
                    '***OFFRIAMO LA POSSIBILITA DI FARE SLITTARE LA DATA DI ALIENAZIONE
                    '******************************
                    If CespiteRec.DataAlienazione > 0 Then

                        '******************************
                        '***CERCA L'AMMORTAMENTO IN BASE ALLA DATA DI VENDITA
                        '******************************

                        If ammoSucc.Anno = DataAlienazione.Year Then

                            ' In the sale year, DATAALIENAMMO applies as in RicalcolaAmmortamenti.
                            ' A blank or missing value charges the full year.
                            If ListaParametriCespiti.ContainsKey("DATAALIENAMMO") AndAlso If(ListaParametriCespiti.Item("DATAALIENAMMO"), "").Trim <> "" Then
                                Select Case ListaParametriCespiti.Item("DATAALIENAMMO")
                                    ' GIORNO-1 charges the rounded yearly amount / 365 × the day
                                    ' of year of the day before the sale. For example, a yearly
                                    ' amount of 2000 with a sale on 1 March 2023 gives about
                                    ' 323.29.
                                    Case "GIORNO-1"
                                        '******************************
                                        '***LO SLITTAMENTO DI UN GIORNO è SUFFICIENTE PER I CESPITI VENDUTI NELL'ANNO SUCCESSIVO
                                        '******************************
                                        ValoreAmmortamento = (Math.Round((ammoSucc.ValoreAcquisto / 100 * ammoSucc.PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero) / 365) * (DataAlienazione.AddDays(-1).DayOfYear)
                                    ' ANNO-1 leaves the loop, so rows from the sale year on keep
                                    ' their old values. The cespite totals are still refreshed
                                    ' below.
                                    Case "ANNO-1"
                                        Exit For
                                    Case Else
                                        ValoreAmmortamento = Math.Round((ammoSucc.ValoreAcquisto / 100 * ammoSucc.PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)
                                End Select
                            Else
                                '******************************
                                '***COMPORTAMENTO BASE
                                '******************************
                                ValoreAmmortamento = Math.Round((ammoSucc.ValoreAcquisto / 100 * ammoSucc.PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)
                            End If

                        ElseIf ammoSucc.Anno > DataAlienazione.Year Then

                            ' Later years are left as stored.
                            Exit For

                        ElseIf ammoSucc.Anno < DataAlienazione.Year Then

                            ValoreAmmortamento = Math.Round((ammoSucc.ValoreAcquisto / 100 * ammoSucc.PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                        End If

                    Else

                        ValoreAmmortamento = Math.Round((ammoSucc.ValoreAcquisto / 100 * ammoSucc.PercentualeAmmortamento), NumeroDecimali, MidpointRounding.AwayFromZero)

                    End If
                    '******************************

                    If ValoreResiduo < ValoreAmmortamento Then
                        ' The charge is capped at the remaining residuo using a signed comparison.
                        ' A residuo of 300 against a charge of 500 gives a charge of 300 and a
                        ' residuo of 0; otherwise the residuo drops by the full charge.
                        ValoreAmmortamento = ValoreResiduo
                        ValoreResiduo = 0
                    Else
                        ValoreResiduo -= ValoreAmmortamento
                    End If

                    ' Fondo accumulates the charges of successive years. Each row is then saved
                    ' with its own keys, year and acquisition value, but with the reference row's
                    ' percentage, which can differ from the one used to compute the charge.
                    ValoreFondo += ValoreAmmortamento

                    '***RIPASSO SEMPRE IL PERCENTUALE AMMORTAMENTO DEL PRIMO ANNO
                    If Not ModificaAmmortamento(DBData, DBDataTran, ammoSucc.Chiave, ammoSucc.ChiaveAmmoOrigine, ammoSucc.ChiaveCostoFattura, ammoSucc.Descrizione, _
                                                ammoSucc.Cespite, ammoSucc.Componente, ammoSucc.Anno, ammoSucc.AnnoCosto, ammoSucc.ValoreAcquisto, _
                                                ValoreAmmortamento, ValoreFondo, ValoreResiduo, ValoreResiduoTroncato, Ammortamento.PercentualeAmmortamento, UsaDitta, False) Then

                        Throw New Exception("er_ModificaAmmortamento_" & ammoSucc.Chiave)

                    End If

                Next

            End If

            '***AGGIORNA RESIDUO E FONDO SUL CESPITE
            If Not AggiornaAmmortamentoCespite(DBData, DBDataTran, Ammortamento.Cespite, UsaDitta) Then
                ' Refreshes the residuo and fondo stored on the cespite itself. This runs even
                ' when there were no later rows or the loop ended early.
                Throw New Exception("er_AggiornaAmmortamentoCespite_" & Ammortamento.Cespite)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs the year closing in its own pair of transactions, one on the company data database and
    ''' one on the system database that holds the company parameters. Both are committed on success
    ''' and both are rolled back on failure.
    ''' </summary>
    Public Function ChiudiAnno(ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Dim DBSys As New OdbcConnection
        Dim DBSysTran As OdbcTransaction = Nothing
        Try

            ' Each connection gets its own transaction. The inner ChiudiAnno writes ammortamento
            ' and cost rows through DBData and the parameter through DBSys.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction

            If Not ChiudiAnno(DBData, DBDataTran, DBSys, DBSysTran, Anno, UsaDitta) Then
                Throw New Exception("er_ChiudiAnno_" & Anno)
            End If

            ' The data transaction commits first and is then set to Nothing, so a failure in the
            ' following steps does not try to roll it back again.
            DBDataTran.Commit()
            DBDataTran = Nothing
            DBData.Close()

            DBSysTran.Commit()
            DBSys.Close()

            Return True

        Catch ex As Exception
            ' Each transaction is rolled back if it was started. DBDataTran is already Nothing
            ' once it has committed.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            If Not DBSysTran Is Nothing Then DBSysTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' State is a ConnectionState converted to Boolean, and Closed is 0, so a connection is
            ' closed here only if it is not already closed.
            If DBData.State Then DBData.Close()
            If DBSys.State Then DBSys.Close()
        End Try

    End Function

    ''' <summary>
    ''' Performs the closing through connections and transactions supplied by the caller, who must
    ''' commit or roll back both of them.
    ''' </summary>
    Public Function ChiudiAnno(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBSys As OdbcConnection, ByRef DBSysTran As OdbcTransaction, _
                               ByVal Anno As Integer, ByVal UsaDitta As Boolean) As Boolean
        Try

            '**************************
            '***ky_chiusura=1
            '***pwdata=currentdate
            '***pwutente=Login.Utente
            '***pwprogramma=Login.ApplicazioneDelTab (sarebbe cespiti)
            '**************************

            Dim strSql As String = "UPDATE an_prod_cesp_ammo SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?, PWPROGRAMMA=?, CHIUSURA=1 WHERE ANNO<=" & Anno

            ' Flags every ammortamento row up to and including Anno with CHIUSURA=1, the current
            ' timestamp, the user and the program. With UsaDitta, the filter also admits rows with
            ' no company.
            If UsaDitta Then

                strSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

            End If

            Dim cmd As OdbcCommand = Nothing

            cmd = New OdbcCommand(strSql, DBdata, DBdataTran)
            ' Parameters bind by position: PWUTENTE and PWPROGRAMMA fill the two ? marks in SET,
            ' then DITTA fills the one in WHERE, so this order must follow the SQL text.
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If UsaDitta Then cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' Zero updated rows is accepted; a negative count is treated as failure.
            If cmd.ExecuteNonQuery < 0 Then

                Throw New Exception("er_ChiudiAnno_" & Anno & " AMMORTAMENTI")

            End If

            '***ANCHE PER LE FATTURE
            strSql = "UPDATE an_prod_cesp_cost SET PWDATA=CURRENT_TIMESTAMP, PWUTENTE=?, PWPROGRAMMA=?, CHIUSURA=1 WHERE (CASE WHEN DATACOMPETENZA<>0 THEN SUBSTRING(CAST(DATACOMPETENZA AS CHAR(8)),1,4) ELSE SUBSTRING(CAST(DATAFATTURA AS CHAR(8)),1,4) END)<=" & Anno

            ' A cost row takes its year from DATACOMPETENZA when that is non-zero, otherwise from
            ' DATAFATTURA, as the first four characters of the yyyyMMdd number. For example,
            ' DATACOMPETENZA 0 with DATAFATTURA 20231115 gives 2023, which is closed when Anno is
            ' 2023 or later.
            If UsaDitta Then

                strSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

            End If

            cmd = New OdbcCommand(strSql, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If UsaDitta Then cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            If cmd.ExecuteNonQuery < 0 Then

                Throw New Exception("er_ChiudiAnno_" & Anno & " COSTI")

            End If

            ' Stores Anno as the closing year under ANNOCHIUSURACESPITI, the key
            ' RicalcolaAmmortamenti reads to decide which years it must not write. This update
            ' runs on the system connection.
            strSql = "UPDATE an_aziende_param SET VALORE=" & Anno & " WHERE CODICE='ANNOCHIUSURACESPITI'"

            If UsaDitta Then

                strSql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "

            End If

            cmd = New OdbcCommand(strSql, DBSys, DBSysTran)
            If UsaDitta Then cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' Unlike the two updates above, this one must change at least one row, so the
            ' parameter row has to exist already.
            If cmd.ExecuteNonQuery < 1 Then

                Throw New Exception("er_update_ParametroAziendale_ANNOCHIUSURACESPITI_" & Anno)

            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region


End Class
