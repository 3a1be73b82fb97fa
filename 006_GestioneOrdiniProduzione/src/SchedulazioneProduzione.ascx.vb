' Builds the production scheduling view for the selected plant over the range
' VisSchedDataDa–VisSchedDataA, using one ODBC connection for every query. It rebuilds the day
' grid and pauses in the shared InfoSched state when the range, plant or working-days filter
' changes. It then fills InfoSched with programmed phases, phases still to program, reproposed
' late programs, per-phase quantity totals and unlinked production readings. Days must be rebuilt
' before programs are repositioned, because every start is a minute offset on that day list
' (CalcolaMinuti/CalcolaData). The state is then serialized to JSON and passed with translations
' to the client-side IniziaGestioneSchedulazione script, next to the rendered table parts, a
' context menu and a keyboard manager.
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Linq
Imports ControlliGrafici
Imports TelnoVan.SharedFunctions
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports Newtonsoft.Json

Imports PWKernel
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.Funzioni
Imports PWKernel.FunzioniCalendario

Partial Public Class SchedulazioneProduzione
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Renders the whole control in one pass, and the order matters: holidays come first, then days
    ''' and efficiencies, then programs, quantities and readings, and the table and script last.
    ''' Errors are logged rather than rethrown, so the page keeps whatever controls were added
    ''' before the failure.
    ''' </summary>
    Private Sub StampaTabella()
        ' One connection serves every query and helper call below; the Finally block closes it
        ' even when an exception interrupts the build.
        Dim CN As New OdbcConnection
        ' Declared outside the Try so the Catch block can log the last statement that was built.
        Dim SQL As String = ""
        Try

            CN.ConnectionString = Login.DBAziendaString
            CN.Open()

            ' Every label looks itself up in Language and falls back to its own key when no
            ' translation exists.
            Dim NomePagina As String = If(Language.ContainsKey("schedprod"), Language("schedprod"), "schedprod")
            Dim Titolo As String = If(Language.ContainsKey("schedulazioneproduzione"), Language("schedulazioneproduzione"), "schedulazioneproduzione")

            ' With a plant selected, plant-specific templates replace the generic name and title,
            ' with {CODICE} and {DESC} substituted.
            If ImpiantoSel.Codice.IsNotEmpty() Then
                NomePagina = If(Language.ContainsKey("schedprodimp"), Language("schedprodimp"), "schedprodimp").Replace("{CODICE}", ImpiantoSel.Codice)
                Titolo = If(Language.ContainsKey("schedulazioneproduzioneimp"), Language("schedulazioneproduzioneimp"), "schedulazioneproduzioneimp").Replace("{CODICE}", ImpiantoSel.Codice).Replace("{DESC}", ImpiantoSel.Descrizione)
            End If

            'Prima inserisco le parti dinamiche nella pagina 
            Me.Controls.Add(New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT") With {.InnerHtml = Utility.CreaScriptAggirnaTab(NomePagina, Titolo, "")})

            'RECUPERO LE FESTIVITA'
            Dim LFestivita As New Dictionary(Of Integer, FunzioniCalendario.Festivita)
            ' Holidays are loaded for each calendar year the range touches, so a range from late
            ' December to early January loads both years.
            For i As Integer = VisSchedDataDa.Year To VisSchedDataA.Year

                Dim Festivita As ArrayList = FunzioniCalendario.RecuperaFestivitaCalendario(CN, i)
                If Festivita Is Nothing Then
                    ' A missing holiday list aborts the render through the Catch block; the
                    ' message carries the failing year.
                    Throw New Exception("er_RecuperaFestivitaCalendario_" & i)
                End If

                For Each F As FunzioniCalendario.Festivita In Festivita
                    ' Fixed holidays hold only month and day, so the year is stamped into the same
                    ' integer form later looked up with DataS.ToInt(): year 2024, month 12, day 25
                    ' gives 2024*10000+1200+25 = 20241225.
                    If F.Tipo = FunzioniCalendario.TipoFestivita.FestivitaFissa Then F.Data = i * 10000 + F.Mese * 100 + F.Giorno
                    ' Keyed by date, so a later holiday on the same date overwrites an earlier
                    ' one.
                    LFestivita(F.Data) = F
                Next

            Next

            'Parte delle sez INFO
            Dim ContEsterno As New Panel
            ' The outer panel holds the toolbar first and the scheduler container after it, in
            ' that order.
            ContEsterno.CssClass = "ContEsterno"
            ContEsterno.Controls.Add(Me.StampaTabella_ToolBar())

            ' The ID ContSched is also passed by name to the client start-up script, so the two
            ' must match.
            Dim ContSched As New Panel With {.ID = "ContSched", .CssClass = "ContSched"}

            Dim Aggiorna As Boolean = True
            ' When the to-be-programmed column is hidden, only a CSS class is added; the column is
            ' still rendered.
            If InfoSched.DaProgVisibile = False Then ContSched.CssClass &= " NoDaProg"

            ' Quantity totals are rebuilt from scratch on every render, while Impianto and the
            ' dates record which view the state now describes.
            InfoSched.QtaPerFase = New Dictionary(Of String, QtaFase)
            InfoSched.Impianto = ImpiantoSel.Codice
            InfoSched.DataInizio = VisSchedDataDa
            InfoSched.DataFine = VisSchedDataA

            'Propongo i giorni della durata dello sched in base al 
            'calendario produzione qualunque sia l'impianto
            Dim OldGiorni As List(Of Giorno) = New List(Of Giorno)
            Dim OldPause As List(Of Pausa) = New List(Of Pausa)

            ' Efficiencies for the whole range are read once here; the same list is also handed to
            ' RiempiInfoEff for every phase loaded later.
            Dim OldIE As List(Of FunzioniOrdiniProduzione.EffImpianto) = FunzioniOrdiniProduzione.RecuperaEffImpiantoTraDate(CN, ImpiantoSel.Codice, VisSchedDataDa, VisSchedDataA)
            Dim CambiatoInterval As Boolean = False
            ' The interval counts as unchanged only when the plant is the same, days already
            ' exist, the first and last day equal the range bounds and the working-days filter
            ' matches; every other case rebuilds the days.
            If ImpiantoCambiato = False AndAlso InfoSched.Giorni IsNot Nothing AndAlso InfoSched.Giorni.Count <> 0 Then
                If InfoSched.Giorni(0).ObjData.Date = VisSchedDataDa.Date AndAlso InfoSched.Giorni.Last().ObjData.Date = VisSchedDataA.Date AndAlso InfoSched.VisualizzaSoloLav = VisualizzaSoloLavorativi Then
                Else
                    CambiatoInterval = True

                End If
            Else
                CambiatoInterval = True
            End If

            If CambiatoInterval Then
                ' On a plant change, or with no plant, the efficiency list is replaced entirely by
                ' the freshly read one, sorted by start date.
                If ImpiantoCambiato OrElse ImpiantoSel.Codice.IsEmpty() Then
                    InfoSched.Effi = OldIE.Select(Function(P) New EfficienzaImp(P)).OrderBy(Function(P) P.DataDa).ToList()
                Else
                    'estendo le efficienze prima e dopo il programmato attuale
                    If InfoSched.Giorni.Count > 0 Then
                        If InfoSched.Giorni(0).ObjData.Date > VisSchedDataDa.Date Then
                            Dim PRi As List(Of FunzioniOrdiniProduzione.EffImpianto) = FunzioniOrdiniProduzione.RecuperaEffImpiantoTraDate(CN, ImpiantoSel.Codice, VisSchedDataDa, InfoSched.Giorni(0).ObjData)
                            For Each PR As FunzioniOrdiniProduzione.EffImpianto In PRi
                                If InfoSched.Effi.All(Function(P) P.DataDa <> PR.DataDa) Then InfoSched.Effi.Add(New EfficienzaImp(PR))
                            Next
                        End If
                        If InfoSched.Giorni.Last().ObjData.Date < VisSchedDataA.Date Then
                            Dim PRi As List(Of FunzioniOrdiniProduzione.EffImpianto) = FunzioniOrdiniProduzione.RecuperaEffImpiantoTraDate(CN, ImpiantoSel.Codice, InfoSched.Giorni.Last().ObjData, VisSchedDataA)
                            For Each PR As FunzioniOrdiniProduzione.EffImpianto In PRi
                                If InfoSched.Effi.All(Function(P) P.DataDa <> PR.DataDa) Then InfoSched.Effi.Add(New EfficienzaImp(PR))
                            Next
                        End If
                        ' The list is re-sorted because extensions before the old first day were
                        ' appended at the end.
                        InfoSched.Effi = (From P In InfoSched.Effi Order By P.DataDa).ToList()
                    End If
                End If


                ' The old days are kept so that programmed starts, stored as minute offsets on the
                ' old grid, can be translated onto the new grid further down.
                OldGiorni = InfoSched.Giorni
                OldPause = InfoSched.Pause
                InfoSched.Giorni = New List(Of Giorno)

                CambiatoInterval = True
                Dim DataS As DateTime = VisSchedDataDa

                ' One entry per calendar date, bounds included; with VisualizzaSoloLavorativi a
                ' date is kept only if it has working hours and no holiday entry (Chiave 0).
                Do While DataS <= VisSchedDataA
                    Dim GiornoCal = FunzioniCalendario.RecuperaGiornoCalendarioProduzioneDaData(CN, DataS.ToInt(), "")

                    ' A date without a holiday entry keeps this fresh Festivita, and only a Chiave
                    ' above zero marks the day as festive.
                    Dim FestTrovata As New Festivita
                    If LFestivita.ContainsKey(DataS.ToInt()) Then
                        FestTrovata = LFestivita(DataS.ToInt())
                    End If

                    'INSERISCO IL GIORNO NELLO SCHED
                    If Not VisualizzaSoloLavorativi OrElse
                            (GiornoCal.OreLavorative > 0 AndAlso FestTrovata.Chiave = 0) Then
                        ' Inizio and Fine are stored as minutes from midnight, derived from the
                        ' calendar's start and end times; Feria is always false here.
                        InfoSched.Giorni.Add(New Giorno With {
                                                 .Data = GiornoCal.Data,
                                                 .OreLavorative = CDec(GiornoCal.OreLavorative),
                                                 .Inizio = CInt(GiornoCal.OraInizio.TotalMinutes),
                                                 .Fine = CInt(GiornoCal.OraFine.TotalMinutes),
                                                 .Feria = False,
                                                 .Festivo = (FestTrovata.Chiave > 0)
                                                 })
                    End If
                    DataS = DataS.AddDays(1)
                Loop

                'Ora le pause
                Dim Pause = FunzioniCalendario.RecuperaPauseRangeGiorni(CN, "", VisSchedDataDa, VisSchedDataA)
                ' Pauses are stored ordered by their start.
                InfoSched.Pause = Pause.Select(Function(P) New Pausa(P)).OrderBy(Function(P) P.Inizio).ToList()
            End If

            ' Stored so the next render can detect a change of the working-days filter in the
            ' check above.
            InfoSched.VisualizzaSoloLav = VisualizzaSoloLavorativi

            Dim IndexOggi As Integer = 0
            ' IndexOggi stays 0 when today is not among the displayed days (past range, or today
            ' filtered out as non-working), so reproposals then land on the first displayed day.
            For i As Integer = 0 To InfoSched.Giorni.Count - 1
                If InfoSched.Giorni(i).Data = Today.ToInt() Then
                    IndexOggi = i
                    Exit For
                End If
            Next
            Dim UltimoStato As String = ""

            If ImpiantoSel.Codice.IsNotEmpty() Then
                'Tutto quello che varia in base all'impianto selezionato
                InfoSched.DaProgrammare = New List(Of InfoEff)

                Dim QtaProgrammata As Decimal = 0
                ' Single quotes are doubled so the plant code can sit inside the SQL string
                ' literals below.
                Dim CodiceImpSql As String = ImpiantoSel.Codice.Replace("'", "''")

                'Riposiziono i programmati sui nuovi giorni
                If CambiatoInterval Then
                    ' Each start is converted to an absolute date on the old grid and back to
                    ' minutes on the new grid, so a program keeps its real time when the range
                    ' shifts.
                    For Each IE As InfoEff In InfoSched.Programmati
                        IE.Inizio = CalcolaMinuti(InfoSched.Giorni, CalcolaData(OldGiorni, IE.Inizio))
                    Next
                End If

                'Cerco di recuperare il codice prodotto dell'ultimo elemento programmato dell'impianto 
                'o se questo non esiste quello a piu recente data di fine dell'impianto
                Dim DataFineSql As String = "(CASE WHEN " &
                        Utility.SQL_DateDiff("DATAINIZIO", TelnoVan.TelnoVan.DateColType.NotSet, "DATAFINE", TelnoVan.TelnoVan.DateColType.NotSet, TelnoVan.TelnoVan.DatePart.Minute) & " < 60 THEN " &
                        Utility.SQL_DateAdd("DATAINIZIO", TelnoVan.TelnoVan.DateColType.NotSet, TelnoVan.TelnoVan.DatePart.Minute, "60") &
                        " ELSE DATAFINE END)"
                ' Picks one product code from the plant's programs that started before the range.
                ' Programs still running at the range start rank first, latest start winning;
                ' otherwise the latest end wins. DataFineSql treats programs shorter than 60
                ' minutes as ending 60 minutes after their start.
                SQL = "SELECT CODICEPRODOTTO FROM " &
                        "dt_ordprz_prog " &
                        "WHERE " &
                        Utility.SQL_DittaStato(True, True, "DITTA", "") &
                        " AND IMPIANTO = '" & CodiceImpSql & "' " &
                        "AND DATAINIZIO < '" & VisSchedDataDa.ToSQLDateTime() & "' ORDER BY " &
                        " CASE WHEN " &
                        DataFineSql &
                        " >= '" & VisSchedDataDa.ToSQLDateTime() & "' THEN 1 ELSE 0 END " &
                        " DESC, CASE WHEN " &
                        DataFineSql &
                        " >= '" & VisSchedDataDa.ToSQLDateTime() & "' THEN DATAINIZIO ELSE " &
                        DataFineSql &
                        " END  DESC,DATAINIZIO DESC" &
                        Utility.SQL_Paginate(0, 1)

                Dim cm As New OdbcCommand(SQL, CN)
                ' The single value becomes UltimoStato, which is JavaScript-encoded and passed as
                ' the last argument of the client start-up script.
                UltimoStato = cm.ExecuteScalar()


                'SQL nuovo
                SQL = "SELECT * FROM vl_ordprz_prog WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")

                'Considero tutti quelli che iniziano o quelli che finiscono nel range di date in ingresso
                SQL &= " AND (DATAINIZIO <= '" &
                    VisSchedDataA.AddDays(1).ToSQLDateTime() &
                    "' AND DATAFINE >= '" &
                    VisSchedDataDa.ToSQLDateTime() &
                    "')"

                'Anche quelli rimasti attivi dopo la fine
                SQL &= " AND DATAFINE >= '" &
                    System.DateTime.Today.ToSQLDateTime() & "'"

                'Nell'impianto specificato
                SQL &= " AND IMPIANTO = '" &
                    CodiceImpSql & "'"

                'Non gia finito
                SQL &= " AND STATOPROGRAMMA <> 'F'"
                'Non gestito esternamente
                SQL &= " AND STATOORDINE NOT IN ('','F')"

                SQL &= " ORDER BY DATAINIZIO ASC, DATACONSEGNARICHIESTA ASC,CHIAVE ASC"

                ' Each program row is turned into an InfoEff by RiempiInfoEff; QtaProgrammata is
                ' read right after each call to derive the already-programmed quantity.
                Dim Prog = Utility.GetIEnumerator(CN, SQL, Nothing)
                While Prog.MoveNext()
                    Dim InfoEff = RiempiInfoEff(CN, InfoSched, OldIE, Prog.Current("CHIAVEORDINE"), Prog.Current("CHIAVEFASE"),
                        Prog.Current("CHIAVE"), QtaProgrammata, False)
                    ' Only the first item seen for a KUnicaQta creates its totals, for example a
                    ' total of 100 with QtaProgrammata 30 gives QtaGiaProg 70; later items with
                    ' the same key leave it untouched.
                    If InfoSched.QtaPerFase.ContainsKey(InfoEff.KUnicaQta) = False Then
                        InfoSched.QtaPerFase(InfoEff.KUnicaQta) = New QtaFase With {.QtaTotale = InfoEff.QuantitaTot, .QtaGiaProg = InfoEff.QuantitaTot - QtaProgrammata}
                        InfoSched.QtaPerFase(InfoEff.KUnicaQta).QtaProgSched = 0
                    End If
                    ' Programs already held in state are matched by II, so the user's positions
                    ' and quantities survive a reload.
                    Dim NuovoIE As InfoEff = InfoSched.Programmati.FirstOrDefault(Function(P) P.II = InfoEff.II)

                    If NuovoIE Is Nothing Then
                        ' A program the user deleted goes back to the to-be-programmed list with
                        ' key 0, and its original quantity is removed from the already-programmed
                        ' total.
                        If InfoSched.ProgrammiEliminati.Contains(Prog.Current("CHIAVE")) Then
                            InfoEff.ChiaveProgramma = 0
                            If InfoSched.DaProgrammare.All(Function(P) P.II <> InfoEff.II) Then
                                InfoSched.DaProgrammare.Add(InfoEff)
                            End If
                            InfoSched.QtaPerFase(InfoEff.KUnicaQta).QtaGiaProg -= InfoEff.QuantitaProgOrigine

                        Else
                            InfoSched.Programmati.Add(InfoEff)
                        End If

                    Else
                        ' For a program already in state, only database-side data (other readings,
                        ' tool, tool state, linked list) is refreshed; its schedule fields stay as
                        ' edited.
                        NuovoIE.AltreDate = New List(Of Rilevazione)(InfoEff.AltreDate)
                        NuovoIE.Attrezzo = InfoEff.Attrezzo
                        NuovoIE.DescAttrezzo = InfoEff.DescAttrezzo
                        NuovoIE.StatoAttrezzatura = InfoEff.StatoAttrezzatura
                        NuovoIE.ListaCollegata = InfoEff.ListaCollegata

                        'Verifico se devo conisderare pure da progrmmare la differenza
                        If NuovoIE.Quantita < NuovoIE.QuantitaProgOrigine Then
                            If NuovoIE.InCorso Then
                                InfoSched.QtaPerFase(NuovoIE.KUnicaQta).QtaGiaProg -= NuovoIE.QuantitaProgOrigine - NuovoIE.Quantita
                            End If
                            'Se non è gia presente in lista DaProgrammare aggiungo la differenza
                            If InfoSched.DaProgrammare.All(Function(P) P.II <> NuovoIE.II) Then
                                Dim IntAdd As New InfoEff(NuovoIE)
                                IntAdd.ChiaveProgramma = 0
                                IntAdd.ListaCollegata = False
                                IntAdd.Quantita = NuovoIE.QuantitaProgOrigine - NuovoIE.Quantita
                                InfoSched.DaProgrammare.Add(IntAdd)
                            End If
                        End If
                    End If

                    'Verifico se devo conisderare pure da da programmare la differenza
                    If InfoEff.Quantita < InfoEff.QuantitaProgOrigine Then
                        InfoSched.QtaPerFase(InfoEff.KUnicaQta).QtaGiaProg -= InfoEff.QuantitaProgOrigine - InfoEff.Quantita
                        If InfoSched.DaProgrammare.All(Function(P) P.II <> InfoEff.II) Then
                            Dim IntAdd As New InfoEff(InfoEff)
                            IntAdd.ChiaveProgramma = 0
                            IntAdd.ListaCollegata = False
                            IntAdd.Quantita = InfoEff.QuantitaProgOrigine - InfoEff.Quantita
                            InfoSched.DaProgrammare.Add(IntAdd)
                        End If
                    End If
                End While

                ' Second source: phases on the selected production lines that still have quantity
                ' to program and whose order is not in the excluded states.
                SQL = "SELECT * FROM dt_ordprz_fasi WHERE " &
                    Utility.SQL_DittaStato(True, True, "DITTA", "")
                'linea produzione appartenente a quella selezionata
                SQL &= " AND LINEAPRODUZIONE IN ('" &
                    String.Join("','",
                                ListaLineeProd.Select(Function(L) If(L, "").Replace("'", "''"))) & "')"
                'Devo cercare tra tutte le fasi che mancano quantita da programmare
                SQL &= " AND QUANTITA > QUANTITAPROGRAMMATA"
                'Non gestita esternamente
                SQL &= " AND STATOFASE NOT IN ('','F')"

                ' This parenthesis closes at the end of the next condition, so a phase qualifies
                ' by either its programmed or its planned date pair falling inside the order
                ' search range.
                SQL &= " AND ( DATAINIZIOPROGR >= " &
                    CercaDataOrdDa.toIntStr() &
                    " AND DATAFINEPROGR <= " &
                    CercaDataOrdA.toIntStr()
                SQL &= "    OR DATAINIZIOPREVISTA >= " &
                    CercaDataOrdDa.toIntStr() & " AND DATAFINEPREVISTA <= " &
                    CercaDataOrdA.toIntStr() & ")"

                SQL &= " AND CHIAVEORDINE NOT IN (SELECT O.CHIAVE FROM dt_ordprz AS O WHERE O.STATOORDINE IN ('','F'))"

                'La fase non deve avere fasi precedenti
                SQL &= " AND SEQUENZA = (SELECT MIN(fi.SEQUENZA) FROM dt_ordprz_fasi AS fi WHERE fi.CHIAVEORDINE = dt_ordprz_fasi.CHIAVEORDINE)"

                Dim LimiteOrdSched As Integer = 0
                ' LIMITEORDSCHED caps the rows read; a missing or non-integer value falls back to
                ' 100.
                If ListaParametri.ContainsKey("LIMITEORDSCHED") = False OrElse Integer.TryParse(ListaParametri("LIMITEORDSCHED"), LimiteOrdSched) = False Then
                    LimiteOrdSched = 100
                End If
                SQL &= " ORDER BY DATAINIZIOPREVISTA"
                SQL &= Utility.SQL_Paginate(0, LimiteOrdSched)

                Dim FaseDaProg = Utility.GetIEnumerator(CN, SQL, Nothing)
                While FaseDaProg.MoveNext()

                    ' Key 0 is passed as the program key because these phases have no program yet.
                    Dim InfoEff = RiempiInfoEff(CN, InfoSched, OldIE, FaseDaProg.Current("CHIAVEORDINE"), FaseDaProg.Current("CHIAVE"), 0, QtaProgrammata, False)
                    If InfoSched.QtaPerFase.ContainsKey(InfoEff.KUnicaQta) = False Then
                        InfoSched.QtaPerFase(InfoEff.KUnicaQta) = New QtaFase With {.QtaTotale = InfoEff.QuantitaTot, .QtaGiaProg = InfoEff.QuantitaTot - QtaProgrammata}
                        InfoSched.QtaPerFase(InfoEff.KUnicaQta).QtaProgSched = 0
                    End If
                    ' These are matched against DaProgrammare rather than Programmati; an existing
                    ' entry only gets its tool and list data refreshed.
                    Dim NuovoIE As InfoEff = InfoSched.DaProgrammare.FirstOrDefault(Function(P) P.II = InfoEff.II)
                    If NuovoIE Is Nothing Then
                        InfoSched.DaProgrammare.Add(InfoEff)
                    Else
                        NuovoIE.Attrezzo = InfoEff.Attrezzo
                        NuovoIE.DescAttrezzo = InfoEff.DescAttrezzo
                        NuovoIE.StatoAttrezzatura = InfoEff.StatoAttrezzatura
                        NuovoIE.ListaCollegata = InfoEff.ListaCollegata
                    End If
                End While


                ' Third source: programs on this plant that ended before today with quantity still
                ' to produce, started inside the order search range and not finished or paused.
                SQL = "SELECT * FROM vl_ordprz_prog WHERE " &
                    Utility.SQL_DittaStato(True, True, "DITTA", "")

                'Non devono esserci + in programmato
                SQL &= " AND DATAFINE < '" &
                    System.DateTime.Today.ToSQLDateTime() & "'"

                'Devono comunque essere compresi nel 
                'range di ricerca dell'ordine
                SQL &= " AND DATAINIZIO >= '" &
                    CercaDataOrdDa.ToSQLDateTime() & "'"

                'Solo quelli che non hanno prodotta = quantita
                SQL &= " AND QUANTITA > QUANTITAPRODOTTA"

                'Nell'impianto specificato
                SQL &= " AND IMPIANTO = '" &
                    CodiceImpSql & "'"

                'Non gia finito in alcun modo o in pausa
                SQL &= " AND STATOPROGRAMMA NOT IN ('F','I','P')"

                'Non gestito esternamente
                SQL &= " AND STATOORDINE NOT IN ('','F')"

                SQL &= " ORDER BY DATAINIZIO ASC, DATACONSEGNARICHIESTA ASC,CHIAVE ASC"

                'CERCO LA DATA DA DOVE PARTIRE PER RIPROGRAMMARE:
                'sottraggo i giorni di riproposta al progressivo del giorno lavorativo di oggi
                Dim Oggi As GiornoCalendarioProduzione = FunzioniCalendario.RecuperaGiornoCalendarioProduzioneDaData(CN, Today.ToInt(), "")
                ' Today must exist in the production calendar, because its progressive number
                ' drives the reproposal start.
                If Oggi.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaGiornoCalendarioProduzioneDaData_" & Today.ToInt())
                End If
                ' Walks back GiorniRipropostaProgrammi working days by progressive number:
                ' progressive 250 with 5 days back gives the date of working day 245.
                Dim DataDa As Integer = FunzioniCalendario.recuperaDataGiornoLavDaProgressivo(CN, (Oggi.Progressivo - GiorniRipropostaProgrammi), "")
                If Utility.IsDate(DataDa) = False Then
                    Throw New Exception("er_recuperaDataGiornoLavDaProgressivo_" & (Oggi.Progressivo - GiorniRipropostaProgrammi))
                End If
                ' The integer date round-trips through a string to obtain the DateTime that the
                ' DATAFINE comparison below needs.
                Dim SData As String = DataDa
                Dim Data As DateTime = SData.DateFromString()
                DataDa = SData

                Dim DataDaComplete As DateTime = Data

                Dim Complete = Utility.GetIEnumerator(CN, SQL, Nothing)
                While Complete.MoveNext()

                    Dim InfoEff = RiempiInfoEff(CN, InfoSched, OldIE, Complete.Current("CHIAVEORDINE"), Complete.Current("CHIAVEFASE"),
                        Complete.Current("CHIAVE"), QtaProgrammata, True)
                    If InfoSched.QtaPerFase.ContainsKey(InfoEff.KUnicaQta) = False Then
                        InfoSched.QtaPerFase(InfoEff.KUnicaQta) = New QtaFase With {.QtaTotale = InfoEff.QuantitaTot, .QtaGiaProg = InfoEff.QuantitaTot - QtaProgrammata}
                        InfoSched.QtaPerFase(InfoEff.KUnicaQta).QtaProgSched = 0
                    End If

                    ' Late programs are reproposed only while the schedule is unmodified and only
                    ' if they ended on or after the computed start day.
                    If InfoSched.Modificato = False AndAlso Complete.Current("DATAFINE") >= DataDaComplete Then
                        'Prodotti programmabili se fatti gia nei giorni precedenti e ancora non in pausa
                        If InfoSched.Programmati.All(Function(P) P.II <> InfoEff.II) Then

                            'La durata è arrotondata ai 15 minuti con un minimo di 15,
                            'oppure 60 se non è noto il tempo unitario.
                            'Lo metto in programmati con una chiave negativa 
                            'che nel momento di un'eventuale scrittura viene trattata come un inserimento
                            Const [Step] As Integer = 15 '15 minuti
                            Dim Durata As Decimal
                            If InfoEff.TempoUnitario > 0 Then
                                ' Minutes of work rounded to 15 with a 15 minimum, for example
                                ' TempoUnitario 0.1, one worker, Quantita 7, Efficienza 1 gives
                                ' 42, and 42/15 = 2.8 rounds to 3, giving 45.
                                Durata = Math.Round(Math.Max(InfoEff.TempoUnitario / InfoEff.NumeroOperai * InfoEff.Quantita / InfoEff.Efficienza * 60, [Step]) / [Step], 0) * [Step]
                            Else
                                Durata = 60
                            End If
                            Dim Giorno As Giorno = InfoSched.Giorni(IndexOggi)
                            If InfoEff.TempoAttrezzaggio > 0 Then
                                ' Setup time is taken off but never below one step, so 45 minus a
                                ' 40 setup gives 15.
                                Durata = Math.Max([Step], Durata - InfoEff.TempoAttrezzaggio)
                            End If
                            ' The new key is one below the smallest existing key, or -1 when the
                            ' list is empty or all keys are positive: keys 12, -1 and -3 give -4.
                            ' It starts at the opening minute of the IndexOggi day, with progress,
                            ' produced quantity and readings cleared.
                            Dim NuovoProg As New InfoEff(InfoEff) With {.AltreDate = Nothing, .Avanzamento = 0, .ChiaveProgramma = Math.Min(InfoSched.Programmati.Select(Function(P) P.ChiaveProgramma).DefaultIfEmpty().Min(), 0) - 1, .Durata = Durata, .InCorso = False, .Inizio = CalcolaMinuti(InfoSched.Giorni, Giorno.ObjData.AddMinutes(Giorno.Inizio)), .Modificabile = True, .QuantitaProdotta = 0, .MinutiProd = 0, .ListaCollegata = False}
                            InfoSched.Programmati.Add(NuovoProg)
                            ' The original program key is recorded as a proposed reprogramming.
                            InfoSched.ProgrammiRiprogProposti.Add(InfoEff.ChiaveProgramma)
                        End If
                    End If
                    ' The late item is also listed to program, whether or not it was reproposed.
                    If InfoSched.DaProgrammare.All(Function(P) P.II <> InfoEff.II) Then
                        InfoSched.DaProgrammare.Add(InfoEff)
                    End If
                End While

            End If

            'Aggiorno le quantita per fase e lo stato di attrezzature e liste dei nuovi programmi
            For Each IE As InfoEff In InfoSched.Programmati
                ' Every programmed item needs a QtaPerFase entry created above; the dictionary
                ' indexer throws on a missing key and the Catch block ends the render.
                Dim QF As QtaFase = InfoSched.QtaPerFase(IE.KUnicaQta)
                ' Items not in progress add their quantity to the scheduled total and, unless
                ' deleted, give back their original quantity to avoid counting it twice:
                ' QtaGiaProg 70 with origin 30 and quantity 30 gives QtaProgSched 30 and
                ' QtaGiaProg 40.
                If Not IE.InCorso Then
                    QF.QtaProgSched += IE.Quantita
                    If Not InfoSched.ProgrammiEliminati.Contains(IE.ChiaveProgrammaOrigine) Then
                        QF.QtaGiaProg -= IE.QuantitaProgOrigine
                    End If
                End If
                ' Only new programs (negative key) get their tool state and movement-list link
                ' looked up here; the others were filled by RiempiInfoEff.
                If IE.ChiaveProgramma < 0 Then
                    Dim Fase As FunzioniOrdiniProduzione.FasediProduzione = FunzioniOrdiniProduzione.RecuperaFasediProduzione(CN, IE.ChiaveFase)
                    If Fase.Chiave < 0 Then Throw New Exception("er_RecuperaFasediProduzione_" & IE.ChiaveFase)
                    If Fase.Attrezzatura.IsNotEmpty() Then
                        Dim Attr As FunzioniAttrezzature.Attrezzatura = FunzioniAttrezzature.RecuperaAttrezzatura(CN, Fase.Attrezzatura)
                        If Attr.CodiceProdotto.IsEmpty() Then Throw New Exception("er_RecuperaAttrezzatura_" & Fase.Attrezzatura)
                        IE.Attrezzo = Attr.CodiceProdotto
                        IE.DescAttrezzo = Attr.Descrizione
                        ' A blocked tool is unavailable whatever its recorded state.
                        If Attr.UtilizzoBloccato Then
                            IE.StatoAttrezzatura = StatoAttr.NonDisponibile
                        Else
                            Select Case Attr.StatoAttrezzatura
                                Case FunzioniAttrezzature.StatoAttrezzatura.Disponibile
                                    IE.StatoAttrezzatura = StatoAttr.Disponibile
                                Case FunzioniAttrezzature.StatoAttrezzatura.DaVerificare,
                                     FunzioniAttrezzature.StatoAttrezzatura.InVerifica,
                                     FunzioniAttrezzature.StatoAttrezzatura.DaRevisionare,
                                     FunzioniAttrezzature.StatoAttrezzatura.InRevisione,
                                     FunzioniAttrezzature.StatoAttrezzatura.DaCollaudare,
                                     FunzioniAttrezzature.StatoAttrezzatura.InCollaudo,
                                     FunzioniAttrezzature.StatoAttrezzatura.DaTarare,
                                     FunzioniAttrezzature.StatoAttrezzatura.InTaratura
                                    IE.StatoAttrezzatura = StatoAttr.NecessitaVerifica
                                Case FunzioniAttrezzature.StatoAttrezzatura.InManutenzione,
                                     FunzioniAttrezzature.StatoAttrezzatura.Guasta,
                                     FunzioniAttrezzature.StatoAttrezzatura.InRiparazione,
                                     FunzioniAttrezzature.StatoAttrezzatura.Dismessa,
                                     FunzioniAttrezzature.StatoAttrezzatura.Smarrita,
                                     FunzioniAttrezzature.StatoAttrezzatura.InPrestito,
                                     FunzioniAttrezzature.StatoAttrezzatura.PressoFornitore,
                                     FunzioniAttrezzature.StatoAttrezzatura.Bloccata,
                                     FunzioniAttrezzature.StatoAttrezzatura.Rottamata
                                    IE.StatoAttrezzatura = StatoAttr.NonDisponibile
                            End Select
                        End If
                    End If
                    Dim Tr As OdbcTransaction = Nothing
                    ' Called with a Nothing transaction; the three-valued result sets
                    ' ListaCollegata, and an error aborts the render.
                    Select Case FunzioniMagazzino.ControllaEsistenzaListeMovimentazioneOrdineProduzione(CN, Tr, IE.ChiaveOrdine, True, True)
                        Case TelnoVan.TelnoVan.stResult.Errore
                            Throw New Exception("er_ControllaEsistenzaListeMovimentazioneOrdineProduzione_" & IE.ChiaveOrdine)
                        Case TelnoVan.TelnoVan.stResult.Falso
                            IE.ListaCollegata = False
                        Case TelnoVan.TelnoVan.stResult.Vero
                            IE.ListaCollegata = True
                    End Select
                End If
            Next

            ' Sorts by start minute with new programs first on ties: start 120 gives 1200 for a
            ' negative key and 1201 for an existing one.
            InfoSched.Programmati = InfoSched.Programmati.OrderBy(Function(I) I.Inizio * 10 + If(I.ChiaveProgramma < 0, 0, 1)).ToList()
            ' Items to program are ordered by requested delivery date, then product.
            InfoSched.DaProgrammare = InfoSched.DaProgrammare.OrderBy(Function(I) I.DataConsRich).ThenBy(Function(I) I.Prodotto).ToList()

            If (InfoSched.OffsetSched = 0 OrElse CambiatoInterval) AndAlso InfoSched.Programmati.Count > 0 Then
                ' The offset snaps to the start of the day (a multiple of 1440) holding the
                ' earliest program, never negative: minimum start 3000 gives floor(2.08)*1440 =
                ' 2880. It is recomputed only when unset or when the interval changed.
                InfoSched.OffsetSched = CDec(Math.Max(0, Math.Floor(InfoSched.Programmati.Select(Function(P) P.Inizio).Min() / 1440) * 1440))
            End If

            'Rilevazioni di produzione non collegate ai programmi visualizzati
            SQL = "SELECT * FROM dt_ordprz_ril WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            SQL &= " AND CENTRODILAVORO = '" & If(ImpiantoSel.Codice, "").Replace("'", "''") & "' AND DATAORAFINE IS NOT NULL"
            SQL &= " AND DATAORAFINE >= '" & VisSchedDataDa.ToSQLDateTime() & "' AND DATAORAINIZIO <= '" & System.DateTime.Today.AddDays(1).ToSQLDateTime() & "'"
            If InfoSched.Programmati IsNot Nothing AndAlso InfoSched.Programmati.Count > 0 Then
                Dim ChiaviProg As List(Of Integer) = InfoSched.Programmati.Select(Function(P) P.ChiaveProgramma).Where(Function(K) K > 0).ToList()
                ' The NOT IN clause is added only with at least one positive key, since an empty
                ' list would be invalid SQL.
                If ChiaviProg.Count > 0 Then SQL &= " AND CHIAVEPROGRAMMA NOT IN (" & String.Join(",", ChiaviProg) & ")"
            End If
            SQL &= " ORDER BY DATAORAINIZIO ASC"
            Dim Ril = Utility.GetIEnumerator(CN, SQL, Nothing)
            InfoSched.Rilevazioni = New Dictionary(Of Integer, InfoRilevazioni)
            While Ril.MoveNext()
                Dim ChOrdine As Integer = CInt(Ril.Current("CHIAVEORDINE"))
                Dim ChFase As Integer = CInt(Ril.Current("CHIAVEFASE"))
                Dim DataOraInizio As DateTime = CDate(Ril.Current("DATAORAINIZIO"))
                Dim DataOraFine As DateTime = CDate(Ril.Current("DATAORAFINE"))
                Dim QtaRil As Decimal = CDec(Ril.Current("QUANTITA"))
                Dim InfoRil As InfoRilevazioni = Nothing
                ' Readings are grouped per phase key; RiempiInfoRilevazione runs only once per
                ' phase.
                If Not InfoSched.Rilevazioni.TryGetValue(ChFase, InfoRil) Then
                    InfoRil = RiempiInfoRilevazione(CN, ChOrdine, ChFase)
                    InfoSched.Rilevazioni(ChFase) = InfoRil
                End If
                ' Start and end become minute offsets on the day grid, and the duration is their
                ' difference.
                Dim MinInizio As Integer = CalcolaMinuti(InfoSched.Giorni, DataOraInizio)
                Dim MinDurata As Integer = CalcolaMinuti(InfoSched.Giorni, DataOraFine) - MinInizio
                InfoRil.Dati.Add(New Rilevazione With {.Inizio = MinInizio, .Durata = MinDurata, .Quantita = QtaRil})
            End While

            'Tabella dello schedulatore
            Dim NumeroOre As Integer = InfoSched.Giorni.Count * 24
            ' The same Table instance is shared by the header and body builders.
            Dim Tabella As New Table
            ' Controls are added in display order: the header parts, then the two side columns,
            ' then the body.
            ContSched.Controls.Add(StampaTabella_HeaderDaProd(CN))
            ContSched.Controls.Add(StampaTabella_HeaderSX(CN))
            ContSched.Controls.Add(StampaTabella_Intestazione_SelRangeSched(CN))
            ContSched.Controls.Add(StampaTabella_Header(CN, InfoSched, NumeroOre, Tabella))
            ContSched.Controls.Add(StampaTabella_ColonnaDaProg())
            ContSched.Controls.Add(StampaTabella_ColonnaSX())
            ContSched.Controls.Add(StampaTabella_Body(Tabella))
            ContEsterno.Controls.Add(ContSched)
            Me.Controls.Add(ContEsterno)

            'Genero lo script con le traduzioni e l'avvio della gestione
            Dim SRTRad As String = String.Format("window.Resources = window.Resources || {{}}; window.Resources.{0} = {1};",
                "Dictionary",
                "{" & String.Join(",", From KVP In Language
                                       Where {"pausa", "totaletempo", "tempoattrezzaggio", "produzione", "hlavorative", "hpreviste", "attrezzobloccato", "attrezzonecessverifica"}.Contains(KVP.Key)
                                       Select """" & HttpUtility.JavaScriptStringEncode(KVP.Key) & """:""" & HttpUtility.JavaScriptStringEncode(KVP.Value) & """") & "}")
            ' Arguments in order: client ID, container ID, hours per screen, InfoSched as JSON
            ' with HTML-escaped strings so it can sit inside a script tag, user coefficient code,
            ' edit-mode flag as true/false, and the last product code.
            Dim StrCreaScript As String = SRTRad &
                "IniziaGestioneSchedulazione('" & Me.ClientID & "','" &
                "ContSched'," & OrePerSchermata & "," &
                JsonConvert.SerializeObject(InfoSched, New JsonSerializerSettings With {.StringEscapeHandling = StringEscapeHandling.EscapeHtml}) & ",'" &
                CodiceCoeffUtente(CoeffDispUtente) & "'," &
                (ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica).ToString().ToLower() & ",'" &
                HttpUtility.JavaScriptStringEncode(UltimoStato) &
                "');"

            Me.Controls.Add(New HtmlGenericControl("script") With {.InnerHtml = StrCreaScript})

            ' The hidden button anchors the context menu and is the Enter-key target of the
            ' keyboard manager through its client ID.
            Dim ButtonNull As New HtmlInputButton
            ButtonNull.ID = "ButtonNull"
            ButtonNull.Style("display") = "none"
            ButtonNull.Attributes.Add("onclick", "")
            Me.Controls.Add(ButtonNull)

            'Creo MenuContestualeGrid
            Dim TitoloContMen As String = If(Language.ContainsKey("azioni"), Language("azioni"), "azioni")
            Dim CMenu As CascadeMenu = New CascadeMenu(Login, "Menu", ClientID, True, False, TitoloContMen, 0)
            Me.Controls.Add(CMenu)


            ' The menu opens from the hidden button's left click, and its two items call
            ' client-side functions by name.
            CMenu.LinkToControl(ButtonNull, CascadeMenu.MouseButtons.LeftButton, CascadeMenu.Direzione.Destra, False)
            CMenu.AddButton("ProdDividiSched();", "Icona Dividi", If(Language.ContainsKey("dividi"), Language("dividi"), "dividi"), CascadeMenu.Direzione.Destra)
            CMenu.AddButton("ProdRiallineaSched();", "Icona Riallinea", If(Language.ContainsKey("riallinea"), Language("riallinea"), "riallinea"), CascadeMenu.Direzione.Destra)


            'Creo la Keyboard per l'inserimento veloce delle quantita attive sulla tabella
            Dim KBLA As New KeyboardManager.KeyboardButtonsListAction
            ' The Enter key fires the hidden button, addressed by its rendered client ID (control
            ' ClientID plus "_ButtonNull").
            KBLA.EnterKey = Me.ClientID & "_ButtonNull"
            Dim KM As New ControlliGrafici.KeyboardManager(Login, KBLA, "programprod")
            Me.Controls.Add(KM)

            ' Empty placeholder panels added last in the control.
            Me.Controls.Add(New Panel With {.ID = "Container4"})
            Me.Controls.Add(New Panel With {.ID = "Container5"})

            ' The normal path closes the connection here; Finally only closes it if it is still
            ' open.
            CN.Close()

        Catch er As Exception
            ' The exception and the last SQL text are logged separately; nothing is rethrown.
            Utility.LogRecord(er, Login.Utente)
            Utility.LogRecord("SQL", SQL, TelnoVan.TelnoVan.LogLevel.LogLowLevelErrors, "PWNET")
        Finally
            If CN.State <> ConnectionState.Closed Then CN.Close()
        End Try
    End Sub

End Class
