' Recomputes effective attendance for one employee, or for every employee when no code is given,
' over the date range that CalcolaDateUtilizzabiliDaStatiMesi derives from the requested one. For
' each day inside the employment period it rebuilds the day's time spans with CreaListaOrari and
' splits spans partly covered by a permission request. It then links, creates or adjusts a
' justification for each span, writes one effective-clocking row per span, groups team surcharges
' into justification records and rewrites the day summary. After an employee's days, unused
' justifications are deleted and CorreggiGiustificativi reconciles the rest against the
' maximum-value and substitution maps. Writes go through DBData inside DBDataTran, which this
' function neither commits nor rolls back.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports PWPasswordManager.PWPasswordManager
Imports System.Web.HttpUtility
Imports System.IO
Imports System.Drawing.Imaging
Imports Ionic.Zip
Imports SiberixEncrypter.Classi
Imports PWKernel.Istanze
Imports FileManager.FileManager
Imports ConvalidateSerialKey.ConvalidateSerialKey
Imports PWKernel.ModuliPW
Imports Siberix.ReportWriter
Imports PWKernel.IstanzeTask

Partial Public Class FunzioniHR
    ''' <summary>
    ''' Returns True only when every selected employee and day went through without an exception.
    ''' PARAMETRO_MIN is the minute step used to round justification durations, and DaRicalcolo
    ''' enables clearing year-1 and year-9999 summary times. UsaRegoleArr set to False turns off the
    ''' arrangement rules passed to CreaListaOrari for every employee in the run.
    ''' </summary>
    Public Function CalcolaEffettivi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, DataInizio As Date, DataFine As Date,
                                     PARAMETRO_MIN As Integer, CodiceDipendente As String, ByRef DBTableRegArr As DataTable,
                                     Optional DaRicalcolo As Boolean = False, Optional UsaRegoleArr As Boolean = True) As Boolean
        ' Each failing step throws an exception whose message is an er_ code followed by the keys
        ' involved; the single Catch logs it and turns it into False, so the caller never sees
        ' which step failed.
        Try
            Dim lstDipendente As New ArrayList
            ' A non-blank code limits the run to that employee; a blank or Nothing code loads the
            ' full list through RecuperaListaDipendenti with empty filters.
            If If(CodiceDipendente, "").Trim <> "" Then
                Dim DatiDipendente As DatiHrDipendente = PrelevaAnagraficaDatiHR(DBDataRead, CodiceDipendente)
                ' A blank Codice in the returned record is treated as a failed lookup, not as a
                ' missing employee to skip.
                If If(DatiDipendente.Codice, "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & CodiceDipendente)
                lstDipendente.Add(DatiDipendente)
            Else
                lstDipendente = RecuperaListaDipendenti(DBDataRead, "", "")
                If lstDipendente Is Nothing Then Throw New Exception("er_RecuperaListaDipendenti")
            End If

            ' Holds the current day's spans. SortedDictionary keeps them in key order, and the
            ' keys added below are start-end timestamps in yyyyMMddHHmmss, so for those keys
            ' string order is time order.
            Dim lstOrari As SortedDictionary(Of String, CalcoloRisPresenza) = Nothing
            Dim ValoreOrario As Double = 0
            Dim LavoraGiorno As Boolean = False
            Dim AbbuonoForzato As Boolean = False
            Dim KGiustif As Integer = 0
            Dim AnnoPrec As Integer = 0
            Dim MesePrec As Integer = 0
            Dim stRes As stResult = stResult.stError
            Dim UsaRegoleArrGlobale As Boolean = True
            Dim UsaRegoleArrLocale As Boolean = True
            Dim DatiControlloAccessi As New DatiControlloAccessi
            Dim ApplicazioneMaggiorazione As New ApplicazioneMagg
            Dim TurnoLavoro As New Turno
            Dim Calendario As New CalendarioTurni
            Dim Giustificativo As New AnagraficaGiustif
            ' Surcharge lists keyed by team, filled on first use so employees who share a team
            ' read the list from the database once per run.
            Dim Maggiorazioni As New Hashtable
            ' Checked by trimmed shift code before RecuperaTurno queries the shift for a day.
            Dim Turni As New Hashtable
            Dim listaMaggiorazioni As ArrayList = Nothing
            Dim dctListaMaggiorazioniPerGiusti As Dictionary(Of String, List(Of ApplicazioneMagg)) = Nothing
            ' True until the day's existing surcharge justifications have been deleted; it is
            ' reset for each day, so the deletion runs at most once per day however many spans
            ' qualify.
            Dim cancMaggOrario As Boolean = True
            Dim ErrTimbrature As ErrTimbr = ErrTimbr.Nessuno
            ' Maximum values per justification, needed only by the final CorreggiGiustificativi
            ' step; when the map is empty that step is skipped for every employee.
            Dim hshMaxVal As Dictionary(Of String, Decimal) = RecuperaHashGiustifValMax(DBDataRead)
            If hshMaxVal Is Nothing Then Throw New Exception("er_RecuperaHashGiustifValMax")
            Dim hshSostGiust As Dictionary(Of String, String) = RecuperaHashSostituzioniGiustif(DBDataRead)
            If hshSostGiust Is Nothing Then Throw New Exception("er_RecuperaHashSostituzioniGiustif")
            ' Justification registry entries keyed by giustif.fi, kept for the whole run across
            ' employees and days.
            Dim hshGiustif As New Dictionary(Of String, AnagraficaGiustif)
            Dim giornolav As Integer = 0
            Dim InizioTurno As New DateTimeAvviso
            Dim FineTurno As New DateTimeAvviso
            Dim FineLavoroEff As New DateTimeAvviso
            Dim InizioLavoroEff As New DateTimeAvviso
            Dim SforoPresMass As Boolean = False
            Dim Osservazioni As String = ""

            Dim dataArr As Date = Nothing
            Dim dataInizioStatiMese As Date = Nothing
            Dim dataFineStatiMese As Date = Nothing
            ' The day loop and the final cleanup use dataInizioStatiMese to dataFineStatiMese.
            ' DataInizio and DataFine are used from here on only in error messages.
            If Not CalcolaDateUtilizzabiliDaStatiMesi(DBDataRead, Nothing, DataInizio, DataFine, dataInizioStatiMese, dataFineStatiMese) Then
                Throw New Exception("er_CalcolaDateUtilizzabiliDaStatiMesi_" & DataInizio & "_" & DataFine)
            End If
            Dim listChiaviGiustifInutilizzati As ArrayList = Nothing

            ' Each employee is processed fully, all days and then cleanup, before the next one
            ' starts.
            For Each Dipendente As DatiHrDipendente In lstDipendente
                ' Reset per employee, because the flag is not changed elsewhere and only the
                ' UsaRegoleArr parameter decides it.
                UsaRegoleArrGlobale = True
                If Not UsaRegoleArr Then UsaRegoleArrGlobale = False
                AnnoPrec = 0
                MesePrec = 0
                TurnoLavoro = New Turno
                ' Supplies the team (Squadra) and employee code used by the surcharge, calendar
                ' and holiday lookups below; a blank code means the lookup failed.
                DatiControlloAccessi = RecuperaDatiControlloAccesso(DBDataRead, Dipendente.Codice)
                If If(DatiControlloAccessi.CodDipendente, "").Trim = "" Then Throw New Exception("er_RecuperaDatiControlloAccesso_" & Dipendente.Codice)
                ' Reuses a team's list when an earlier employee already loaded it; otherwise loads
                ' it and stores it under the team key.
                If Maggiorazioni.ContainsKey(DatiControlloAccessi.Squadra) Then
                    listaMaggiorazioni = CType(Maggiorazioni(DatiControlloAccessi.Squadra), ArrayList)
                Else
                    listaMaggiorazioni = RecuperaListaMaggiorazioniSquadra(DBDataRead, DatiControlloAccessi.Squadra)
                    If listaMaggiorazioni Is Nothing Then Throw New Exception("er_RecuperaListaMaggiorazioniSquadra_" & DatiControlloAccessi.Squadra)
                    Maggiorazioni.Add(DatiControlloAccessi.Squadra, listaMaggiorazioni)
                End If
                Dim lstTimbrature As List(Of Timbratura) = Nothing
                ' Holidays and leave for the whole range are loaded once per employee, then
                ' PresenzaFestFerieInData queries them day by day.
                Dim hshFestFerieTraDate As Hashtable = RecuperaHashFestFerieTraDate(DBData, DBDataTran, DatiControlloAccessi.Squadra, DatiControlloAccessi.CodDipendente, dataInizioStatiMese, dataFineStatiMese, True)
                If hshFestFerieTraDate Is Nothing Then Throw New Exception("er_RecuperaHashFestFerieTraDate_" & DatiControlloAccessi.Squadra & "_" & DatiControlloAccessi.CodDipendente & "_" & dataInizioStatiMese & "_" & dataFineStatiMese)

                dataArr = dataInizioStatiMese
                Dim FestivitaTurni As New FestivitaTurni
                ' The two flag combinations fetch the default codes stored in CodFestivita and
                ' CodFerie. These are used only when a day with no clockings and no justification
                ' has a holiday or leave match.
                Dim CodFestivita As String = RecuperaCodiceGiustificativo(DBDataRead, True, False)
                Dim RichiestaFerie As New RichiestaFerie
                Dim CodFerie As String = RecuperaCodiceGiustificativo(DBDataRead, False, True)
                ' Inclusive loop over every calendar day of the usable range, stepping one day at
                ' the end of each pass.
                Do While dataArr <= dataFineStatiMese
                    SforoPresMass = False
                    Osservazioni = ""
                    ' The day becomes an integer y*10000+m*100+d. Hiring and termination dates are
                    ' compared with it numerically, so they must use the same yyyyMMdd form.
                    giornolav = CInt(dataArr.ToString("yyyyMMdd"))
                    If giornolav >= Dipendente.DataInserimentoAzienda Then
                        ' A termination value of 0 means the employment has no end date. Days
                        ' before hiring or after termination are skipped entirely and their stored
                        ' data is left untouched.
                        If Dipendente.DataFineRapporto = 0 OrElse (giornolav <= Dipendente.DataFineRapporto) Then
                            ' Surcharge pieces grouped by justification code; a new dictionary is
                            ' made each day, so grouping never crosses midnight of the processed
                            ' day.
                            dctListaMaggiorazioniPerGiusti = New Dictionary(Of String, List(Of ApplicazioneMagg))
                            ErrTimbrature = ErrTimbr.Nessuno
                            ' A blank shift code in the calendar means no shift for the day, and
                            ' TurnoLavoro is set to Nothing for the span builder.
                            Calendario = RecuperaCalendarioTurno(DBDataRead, dataArr.Year, giornolav, DatiControlloAccessi.Squadra, DatiControlloAccessi.CodDipendente)
                            If If(Calendario.CodiceTurno, "").Trim <> "" Then
                                If Turni.ContainsKey(If(Calendario.CodiceTurno, "").Trim) Then
                                    TurnoLavoro = CType(Turni(If(Calendario.CodiceTurno, "").Trim), Turno)
                                Else
                                    TurnoLavoro = RecuperaTurno(DBData, DBDataTran, Calendario.CodiceTurno, False)
                                    ' A blank Codice from RecuperaTurno is treated as a failed
                                    ' lookup.
                                    If If(TurnoLavoro.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaTurno_" & Calendario.CodiceTurno)
                                End If
                            Else
                                TurnoLavoro = Nothing
                            End If
                            ' Runs before the orphan query below, whose NOT EXISTS test on
                            ' dt_timbr_eff depends on which rows remain for this employee and day.
                            If Not EliminaListaTimbratureEffettiva(DBData, DBDataTran, Dipendente.Codice, giornolav) Then Throw New Exception("er_EliminaListaTimbratureEffettiva_" & Dipendente.Codice & "_" & giornolav)

                            listChiaviGiustifInutilizzati = New ArrayList
                            ' Selects justifications of the current company, or with no company,
                            ' that have a blank STATO, belong to this employee and day and are
                            ' referenced by no dt_timbr_eff row. Rows whose ORIGINE is one of the
                            ' four excluded origins are kept. Each key found is deleted before the
                            ' spans are rebuilt.
                            Dim queryGiusInut As String = "SELECT CHIAVE FROM dt_giustif AS G WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & If(Login.Azienda, "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
                            ' The same value as both lower and upper bound restricts the query to
                            ' exactly one day.
                            queryGiusInut &= " AND GIORNOLAV >= " & giornolav & " AND GIORNOLAV <= " & giornolav
                            queryGiusInut &= " AND DIPENDENTE = '" & Utility.ValidateString(If(Dipendente.Codice, "").Trim, MatchType.NotSpace) & "'"
                            queryGiusInut &= " AND NOT EXISTS (SELECT CHIAVE FROM dt_timbr_eff WHERE KGIUSTIF = G.CHIAVE)"
                            queryGiusInut &= " AND ORIGINE NOT IN (" & OrigineGiustif.Assenze & "," & OrigineGiustif.RichiestePermessi & ", " & OrigineGiustif.Festivita & ", " & OrigineGiustif.Nessuno & ")"
                            ' Runs on DBData inside DBDataTran so it sees the effects of the
                            ' deletion just made in the same transaction.
                            Dim rowsGiusInut As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, queryGiusInut, Nothing)
                            If rowsGiusInut Is Nothing Then Throw New Exception("er_GetIEnumerator_" & queryGiusInut)
                            While rowsGiusInut.MoveNext()
                                ' Keys are collected without duplicates so each justification is
                                ' deleted once.
                                If Not listChiaviGiustifInutilizzati.Contains(rowsGiusInut.Current("CHIAVE")) Then listChiaviGiustifInutilizzati.Add(rowsGiusInut.Current("CHIAVE"))
                            End While
                            ' Each CHIAVE value is converted to Integer by the For Each variable
                            ' type; a delete that fails aborts the whole run.
                            For Each keyGiu As Integer In listChiaviGiustifInutilizzati
                                If Not EliminaGiustificativo(DBData, DBDataTran, keyGiu) Then Throw New Exception("er_EliminaGiustificativo_" & keyGiu)
                            Next

                            ' Builds the day's spans from clockings and shift; UsaRegoleArrLocale
                            ' is not changed anywhere here, so it is passed as True.
                            lstOrari = CreaListaOrari(DBData, DBDataTran, DBTableRegArr, Dipendente.Codice, dataArr, False, UsaRegoleArrGlobale, UsaRegoleArrLocale, ErrTimbrature, DatiControlloAccessi.Squadra, TurnoLavoro)
                            If lstOrari Is Nothing Then Throw New Exception("er_CreaListaOrari_" & Dipendente.Codice & "_" & dataArr.ToString)

                            ' The clockings are used only for their count. Zero clockings enables
                            ' the automatic holiday or leave justification, and the count also
                            ' gates overtime surcharges.
                            lstTimbrature = RecuperaListaTimbrature(DBData, DBDataTran, Dipendente.Codice, giornolav, False)
                            If lstTimbrature Is Nothing Then Throw New Exception("er_RecuperaListaTimbrature")
                            cancMaggOrario = True
                            FestivitaTurni = New FestivitaTurni
                            RichiestaFerie = New RichiestaFerie
                            ' Fills FestivitaTurni and RichiestaFerie for this day; a Chiave
                            ' greater than 0 in either is what later marks a holiday or leave
                            ' match.
                            If Not PresenzaFestFerieInData(hshFestFerieTraDate, giornolav, FestivitaTurni, RichiestaFerie) Then Throw New Exception("er_PresenzaFestFerieInData_" & giornolav)

                            ' New pieces and keys to drop are gathered separately and applied
                            ' after the loop, because lstOrari cannot be modified while it is
                            ' being enumerated.
                            Dim dctLstOrari As New SortedDictionary(Of String, CalcoloRisPresenza)
                            Dim lstOrariDel As New ArrayList

                            For Each OrarioCalc As KeyValuePair(Of String, CalcoloRisPresenza) In lstOrari
                                ' Only absence spans, or shift spans that ended before the start
                                ' of today, are checked for a permission request to split around.
                                If OrarioCalc.Value.TipoSf = TipoSforo.Assenza OrElse (OrarioCalc.Value.Risultato = RisultatoPresenza.Turno AndAlso OrarioCalc.Value.Fine < Today) Then
                                    ' Four lookups run in a fixed order, labelled Effettivo,
                                    ' Festivita, Ferie and Giustificativi in the errors. Each runs
                                    ' only when the previous one returned 0, and Integer.MinValue
                                    ' signals a read error.
                                    KGiustif = RecuperaGiustifDaDipendenteDate(DBData, DBDataTran, Dipendente.Codice, OrarioCalc.Value.Inizio, OrarioCalc.Value.Fine, False, False, False)
                                    If KGiustif = Integer.MinValue Then Throw New Exception("er_RecuperaGiustifDaDipendenteDate_" & Dipendente.Codice & "_" & OrarioCalc.Value.Inizio & "_" & OrarioCalc.Value.Fine & "_" & "Effettivo")
                                    If KGiustif = 0 Then
                                        KGiustif = RecuperaGiustifDaDipendenteDate(DBData, DBDataTran, Dipendente.Codice, OrarioCalc.Value.Inizio, OrarioCalc.Value.Fine, False, True, False)
                                        If KGiustif = Integer.MinValue Then Throw New Exception("er_RecuperaGiustifDaDipendenteDate_" & Dipendente.Codice & "_" & OrarioCalc.Value.Inizio & "_" & OrarioCalc.Value.Fine & "_" & "Festivita")
                                        If KGiustif = 0 Then
                                            KGiustif = RecuperaGiustifDaDipendenteDate(DBData, DBDataTran, Dipendente.Codice, OrarioCalc.Value.Inizio, OrarioCalc.Value.Fine, True, False, False)
                                            If KGiustif = Integer.MinValue Then Throw New Exception("er_RecuperaGiustifDaDipendenteDate_" & Dipendente.Codice & "_" & OrarioCalc.Value.Inizio & "_" & OrarioCalc.Value.Fine & "_" & "Ferie")
                                            If KGiustif = 0 Then
                                                KGiustif = RecuperaGiustifDaDipendenteDate(DBData, DBDataTran, Dipendente.Codice, OrarioCalc.Value.Inizio, OrarioCalc.Value.Fine, False, False, True) 'NEW
                                                If KGiustif = Integer.MinValue Then Throw New Exception("er_RecuperaGiustifDaDipendenteDate_" & Dipendente.Codice & "_" & OrarioCalc.Value.Inizio & "_" & OrarioCalc.Value.Fine & "_" & "Giustificativi")
                                                ' Only a justification found by the fourth lookup
                                                ' can cause a split; a match in the first three
                                                ' leaves the span as it is.
                                                If KGiustif > 0 Then
                                                    Dim giustific As Giustificativo = RecuperaGiustificativo(DBData, DBDataTran, KGiustif, False)
                                                    If giustific.Chiave <= 0 Then Throw New Exception("er_RecuperaGiustificativo_" & KGiustif)
                                                    ' Only permission requests are split; justifications
                                                    ' of other origins keep the span whole.
                                                    If giustific.Origine = OrigineGiustif.RichiestePermessi Then
                                                        ' A request that matches the span exactly needs no
                                                        ' split, and the span stays in lstOrari.
                                                        If giustific.DataInizio <> OrarioCalc.Value.Inizio OrElse giustific.DataFine <> OrarioCalc.Value.Fine Then
                                                            lstOrariDel.Add(OrarioCalc.Key)
                                                            ' Clips the request to the span. For a span of
                                                            ' 08:00-12:00 and a request of 09:00-10:30, the
                                                            ' pieces become 08:00-09:00, 09:00-10:30 and
                                                            ' 10:30-12:00. For a request of 07:00-10:00 the clip
                                                            ' is 08:00-10:00, so there is no head piece and the
                                                            ' tail is 10:00-12:00.
                                                            Dim dataInizioGiu As Date = If(giustific.DataInizio >= OrarioCalc.Value.Inizio, giustific.DataInizio, OrarioCalc.Value.Inizio)
                                                            Dim dataFineGiu As Date = If(giustific.DataFine <= OrarioCalc.Value.Fine, giustific.DataFine, OrarioCalc.Value.Fine)
                                                            Dim chiaveTimbro As String = ""
                                                            If OrarioCalc.Value.Inizio < dataInizioGiu Then
                                                                chiaveTimbro = Utility.FormatDateTime(OrarioCalc.Value.Inizio, "yyyyMMddHHmmss") & "-" & Utility.FormatDateTime(dataInizioGiu, "yyyyMMddHHmmss")
                                                                ' The head piece before the request takes the span's
                                                                ' start-side clocking attributes on both ends and is
                                                                ' marked as an absence piece.
                                                                dctLstOrari.Add(chiaveTimbro, New CalcoloRisPresenza With {.Inizio = OrarioCalc.Value.Inizio, .InizioTrim = OrarioCalc.Value.InizioTrim, .TipoInizio = OrarioCalc.Value.TipoInizio, .Fine = dataInizioGiu, .FineTrim = dataInizioGiu, .TipoFine = OrarioCalc.Value.TipoInizio, .Risultato = OrarioCalc.Value.Risultato, .CodTurno = If(TurnoLavoro.Codice, "").Trim, .UsaXCalcolo = True, .Osservazioni = Osservazioni, .CodGiustif = "", .AbbuonoRegArr = False, .KTimbrInizio = OrarioCalc.Value.KTimbrInizio, .KTimbrFine = OrarioCalc.Value.KTimbrInizio, .TipoTurnoI = OrarioCalc.Value.TipoTurnoI, .TipoCalcI = OrarioCalc.Value.TipoCalcI, .TipoTurnoF = OrarioCalc.Value.TipoTurnoI, .TipoCalcF = OrarioCalc.Value.TipoCalcI, .TipoTimbrI = OrarioCalc.Value.TipoTimbrI, .TipoTimbrF = OrarioCalc.Value.TipoTimbrI, .Origine = OriRisPres.ListaOrari, .TipoToll = TipoTolleranza.Nessuno, .TipoSf = TipoSforo.Assenza, .SpanCollegati = False}) 'NEW
                                                            End If
                                                            ' The middle piece covering the request is added
                                                            ' only when the clipped interval has non-zero
                                                            ' length.
                                                            If dataInizioGiu <> dataFineGiu Then
                                                                chiaveTimbro = Utility.FormatDateTime(dataInizioGiu, "yyyyMMddHHmmss") & "-" & Utility.FormatDateTime(dataFineGiu, "yyyyMMddHHmmss")
                                                                ' Dictionary.Add throws on a key already present, so
                                                                ' two pieces with identical start-end stamps on the
                                                                ' same day fail the run.
                                                                dctLstOrari.Add(chiaveTimbro, New CalcoloRisPresenza With {.Inizio = dataInizioGiu, .InizioTrim = dataInizioGiu, .TipoInizio = OrarioCalc.Value.TipoInizio, .Fine = dataFineGiu, .FineTrim = dataFineGiu, .TipoFine = TipoOrario.Effettivo, .Risultato = OrarioCalc.Value.Risultato, .CodTurno = If(TurnoLavoro.Codice, "").Trim, .UsaXCalcolo = True, .Osservazioni = Osservazioni, .CodGiustif = "", .AbbuonoRegArr = False, .KTimbrInizio = OrarioCalc.Value.KTimbrInizio, .KTimbrFine = OrarioCalc.Value.KTimbrFine, .TipoTurnoI = OrarioCalc.Value.TipoTurnoI, .TipoCalcI = OrarioCalc.Value.TipoCalcI, .TipoTurnoF = OrarioCalc.Value.TipoTurnoF, .TipoCalcF = OrarioCalc.Value.TipoCalcF, .TipoTimbrI = OrarioCalc.Value.TipoTimbrI, .TipoTimbrF = OrarioCalc.Value.TipoTimbrF, .Origine = OriRisPres.ListaOrari, .TipoToll = TipoTolleranza.Nessuno, .TipoSf = TipoSforo.Assenza, .SpanCollegati = False}) 'NEW
                                                            End If
                                                            ' The tail piece after the request takes the span's
                                                            ' end-side attributes and keeps the original trimmed
                                                            ' end.
                                                            If dataFineGiu < OrarioCalc.Value.Fine Then
                                                                chiaveTimbro = Utility.FormatDateTime(dataFineGiu, "yyyyMMddHHmmss") & "-" & Utility.FormatDateTime(OrarioCalc.Value.Fine, "yyyyMMddHHmmss")
                                                                dctLstOrari.Add(chiaveTimbro, New CalcoloRisPresenza With {.Inizio = dataFineGiu, .InizioTrim = dataFineGiu, .TipoInizio = OrarioCalc.Value.TipoFine, .Fine = OrarioCalc.Value.Fine, .FineTrim = OrarioCalc.Value.FineTrim, .TipoFine = OrarioCalc.Value.TipoFine, .Risultato = OrarioCalc.Value.Risultato, .CodTurno = If(TurnoLavoro.Codice, "").Trim, .UsaXCalcolo = True, .Osservazioni = Osservazioni, .CodGiustif = "", .AbbuonoRegArr = False, .KTimbrInizio = OrarioCalc.Value.KTimbrFine, .KTimbrFine = OrarioCalc.Value.KTimbrFine, .TipoTurnoI = OrarioCalc.Value.TipoTurnoF, .TipoCalcI = OrarioCalc.Value.TipoCalcF, .TipoTurnoF = OrarioCalc.Value.TipoTurnoF, .TipoCalcF = OrarioCalc.Value.TipoCalcF, .TipoTimbrI = OrarioCalc.Value.TipoTimbrF, .TipoTimbrF = OrarioCalc.Value.TipoTimbrF, .Origine = OriRisPres.ListaOrari, .TipoToll = TipoTolleranza.Nessuno, .TipoSf = TipoSforo.Assenza, .SpanCollegati = False}) 'NEW
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Removing the originals before adding the pieces keeps a split span
                            ' from being counted twice.
                            If lstOrariDel.Count > 0 Then
                                For Each OrarioDel As String In lstOrariDel
                                    lstOrari.Remove(OrarioDel)
                                Next
                            End If

                            ' Merged into lstOrari so the pieces sort among the remaining spans by
                            ' their timestamp keys; a key equal to one already in lstOrari makes
                            ' Add throw.
                            If dctLstOrari.Count > 0 Then
                                For Each Orario As KeyValuePair(Of String, CalcoloRisPresenza) In dctLstOrari
                                    lstOrari.Add(Orario.Key, Orario.Value)
                                Next
                            End If

                            ' Main pass: each span gets its justification resolved, one effective
                            ' row written and its surcharges collected.
                            For Each OrarioCalc As CalcoloRisPresenza In lstOrari.Values
                                LavoraGiorno = False
                                AbbuonoForzato = False
                                ' Default stored hours, for example 90 minutes gives 1.5. The
                                ' Select below overrides this for most results, and for plain
                                ' presence spans it stays as computed here.
                                ValoreOrario = CType(OrarioCalc.Fine.Subtract(OrarioCalc.Inizio), TimeSpan).TotalHours
                                ' The same four-step lookup as above, now run over the spans after
                                ' splitting.
                                KGiustif = RecuperaGiustifDaDipendenteDate(DBData, DBDataTran, Dipendente.Codice, OrarioCalc.Inizio, OrarioCalc.Fine, False, False, False)
                                If KGiustif = Integer.MinValue Then Throw New Exception("er_RecuperaGiustifDaDipendenteDate_" & Dipendente.Codice & "_" & OrarioCalc.Inizio & "_" & OrarioCalc.Fine & "_" & "Effettivo")
                                If KGiustif = 0 Then
                                    KGiustif = RecuperaGiustifDaDipendenteDate(DBData, DBDataTran, Dipendente.Codice, OrarioCalc.Inizio, OrarioCalc.Fine, False, True, False)
                                    If KGiustif = Integer.MinValue Then Throw New Exception("er_RecuperaGiustifDaDipendenteDate_" & Dipendente.Codice & "_" & OrarioCalc.Inizio & "_" & OrarioCalc.Fine & "_" & "Festivita")

                                    If KGiustif = 0 Then
                                        KGiustif = RecuperaGiustifDaDipendenteDate(DBData, DBDataTran, Dipendente.Codice, OrarioCalc.Inizio, OrarioCalc.Fine, True, False, False)
                                        If KGiustif = Integer.MinValue Then Throw New Exception("er_RecuperaGiustifDaDipendenteDate_" & Dipendente.Codice & "_" & OrarioCalc.Inizio & "_" & OrarioCalc.Fine & "_" & "Ferie")

                                        If KGiustif = 0 Then
                                            KGiustif = RecuperaGiustifDaDipendenteDate(DBData, DBDataTran, Dipendente.Codice, OrarioCalc.Inizio, OrarioCalc.Fine, False, False, True) 'NEW
                                            If KGiustif = Integer.MinValue Then Throw New Exception("er_RecuperaGiustifDaDipendenteDate_" & Dipendente.Codice & "_" & OrarioCalc.Inizio & "_" & OrarioCalc.Fine & "_" & "Giustificativi")
                                            ' With no justification found, a span that carries its
                                            ' own justification code or an abatement flag gets a
                                            ' new one with rounded minutes.
                                            If KGiustif = 0 AndAlso (If(OrarioCalc.CodGiustif, "").Trim <> "" OrElse OrarioCalc.AbbuonoRegArr) Then
                                                ' The Double total is converted to Integer using
                                                ' VB's round-half-to-even.
                                                Dim minuti As Integer = CType(OrarioCalc.Fine.Subtract(OrarioCalc.Inizio), TimeSpan).TotalMinutes
                                                If OrarioCalc.SpanCollegati Then
                                                    ' Linked spans round to the nearest step, with
                                                    ' halves rounded up. With PARAMETRO_MIN 15, 52
                                                    ' minutes gives 3.47, then 3 steps, then 45. 53
                                                    ' minutes gives 3.53, then 4 steps, then 60.
                                                    minuti = CInt((Math.Round(minuti / PARAMETRO_MIN, MidpointRounding.AwayFromZero) * PARAMETRO_MIN))
                                                Else
                                                    Select Case OrarioCalc.TipoSf
                                                        Case TipoSforo.Assenza, TipoSforo.MancaTimbr
                                                            ' Absence and missing-clocking spans round up to the
                                                            ' next step: with 15, 46 minutes gives 3.07, then 4
                                                            ' steps, then 60.
                                                            minuti = CInt(Math.Ceiling(minuti / PARAMETRO_MIN) * PARAMETRO_MIN)
                                                        Case TipoSforo.Straordinario
                                                            ' Overtime and other spans round down: with 15, 46
                                                            ' minutes becomes 45 and 14 minutes becomes 0.
                                                            minuti = CInt(Math.Floor(minuti / PARAMETRO_MIN) * PARAMETRO_MIN)
                                                        Case Else
                                                            minuti = CInt(Math.Floor(minuti / PARAMETRO_MIN) * PARAMETRO_MIN)
                                                    End Select
                                                End If
                                                ' A duration that rounds to zero creates no record;
                                                ' AbbuonoForzato then stops the span from being
                                                ' flagged as worked.
                                                If minuti = 0 Then
                                                    AbbuonoForzato = True
                                                    KGiustif = 0
                                                Else
                                                    ' Saved with origin RegoleArr, the span's abatement
                                                    ' flag and its approval value; a non-positive key
                                                    ' means the insert failed.
                                                    KGiustif = InserisciGiustificativo(DBData, DBDataTran, Dipendente.Codice, dataArr, OrarioCalc.Inizio, OrarioCalc.Fine, If(OrarioCalc.CodGiustif, "").Trim, "", minuti, OrigineGiustif.RegoleArr, OrarioCalc.AbbuonoRegArr, OrarioCalc.Approvato, "", Nothing)
                                                    If KGiustif <= 0 Then Throw New Exception("er_InserisciGiustificativo_" & OrarioCalc.Inizio & "_" & OrarioCalc.Fine & "_" & If(OrarioCalc.CodGiustif, "").Trim)
                                                End If
                                            ElseIf KGiustif > 0 Then
                                                ' An existing justification is loaded so that its
                                                ' registry entry, origin and stored minutes can be
                                                ' checked.
                                                Dim giustif As Giustificativo = RecuperaGiustificativo(DBData, DBDataTran, KGiustif, False)
                                                If giustif.Chiave <= 0 Then Throw New Exception("er_RecuperaGiustificativo_" & KGiustif)
                                                If If(giustif.fi, "").Trim <> "" Then
                                                    ' Registry entries are cached in hshGiustif, so each
                                                    ' code is read from DBDataRead at most once per run.
                                                    If hshGiustif.ContainsKey(giustif.fi) Then
                                                        Giustificativo = hshGiustif(giustif.fi)
                                                    Else
                                                        Giustificativo = RecuperaAnagraficaGiustif(DBDataRead, giustif.fi)
                                                        If If(Giustificativo.Codice, "").Trim = "" Then Throw New Exception("er_RecuperaAnagraficaGiustif_" & giustif.fi)
                                                        hshGiustif.Add(giustif.fi, Giustificativo)
                                                    End If

                                                    ' The justification is not linked to the span, and
                                                    ' KGiustif becomes 0, when three things hold: its
                                                    ' registry type is non-default, the span has no
                                                    ' overrun type, and the span is not a shift that
                                                    ' ended before today.
                                                    If Giustificativo.TipoGiust <> Nothing AndAlso
                                                        OrarioCalc.TipoSf = Nothing AndAlso (OrarioCalc.Risultato <> RisultatoPresenza.Turno OrElse OrarioCalc.Fine >= Today) Then KGiustif = 0
                                                    ' For a permission request covering an absence span,
                                                    ' the duration is recomputed for the span and stored
                                                    ' minutes are updated only when they differ; a zero
                                                    ' duration unlinks it.
                                                    If KGiustif > 0 AndAlso OrarioCalc.TipoSf = TipoSforo.Assenza AndAlso giustif.Origine = OrigineGiustif.RichiestePermessi Then
                                                        Dim minuti As Integer = CalcolaDurataGiustificativoRichiesta(giustif, OrarioCalc.Inizio, OrarioCalc.Fine, PARAMETRO_MIN)
                                                        If minuti = Integer.MinValue Then Throw New Exception("er_CalcolaDurataGiustificativoRichiesta_" & giustif.Chiave)
                                                        If minuti = 0 Then
                                                            KGiustif = 0
                                                        Else
                                                            If minuti <> giustif.ValiditaMM Then
                                                                If Not ModificaGiustificativo(DBData, DBDataTran, giustif.Chiave, giustif.fi, giustif.Note, minuti, giustif.Abbuono) Then Throw New Exception("er_ModificaGiustificativo_" & giustif.Chiave)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' When a day has no clockings and a span has no justification, the
                                ' span can still be covered by an automatic holiday or leave
                                ' justification.
                                If lstTimbrature.Count = 0 AndAlso KGiustif = 0 Then
                                    ' Pause spans of a shift never receive the automatic
                                    ' justification.
                                    If OrarioCalc.Risultato <> RisultatoPresenza.TurnoPausa Then
                                        Dim ValoreOrarioI As Integer = 0
                                        Dim CodGiustifI As String = ""
                                        Dim OrigineGiustifI As OrigineGiustif = OrigineGiustif.Nessuno
                                        Dim noteGiustifI As String = ""
                                        ' A holiday takes precedence over leave, and a holiday's
                                        ' alternative code takes precedence over the default
                                        ' holiday code. When neither code is available, no record
                                        ' is created.
                                        If FestivitaTurni.Chiave > 0 AndAlso (If(FestivitaTurni.CodGiustAlt, "").Trim <> "" OrElse If(CodFestivita, "").Trim <> "") Then
                                            CodGiustifI = If(If(FestivitaTurni.CodGiustAlt, "").Trim <> "", If(FestivitaTurni.CodGiustAlt, "").Trim, If(CodFestivita, "").Trim)
                                            OrigineGiustifI = OrigineGiustif.Festivita
                                            noteGiustifI = If(FestivitaTurni.Descrizione, "").Trim
                                        ElseIf RichiestaFerie.Chiave > 0 AndAlso If(CodFerie, "").Trim <> "" Then
                                            CodGiustifI = If(CodFerie, "").Trim
                                            OrigineGiustifI = OrigineGiustif.Ferie
                                            noteGiustifI = If(RichiestaFerie.Descrizione, "").Trim
                                        End If
                                        If If(CodGiustifI, "").Trim <> "" Then
                                            ' Uses the span's full unrounded minutes, converted
                                            ' from Double to Integer, rather than the
                                            ' PARAMETRO_MIN rounding applied above.
                                            ValoreOrarioI = CType(OrarioCalc.Fine.Subtract(OrarioCalc.Inizio), TimeSpan).TotalMinutes
                                            KGiustif = InserisciGiustificativo(DBData, DBDataTran, Dipendente.Codice, dataArr, OrarioCalc.Inizio, OrarioCalc.Fine, CodGiustifI, noteGiustifI, ValoreOrarioI, OrigineGiustifI, False, Approvazione.Nessuno, "", Nothing)
                                            If KGiustif <= 0 Then Throw New Exception("er_InserisciGiustificativo_" & FestivitaTurni.Chiave)
                                        End If
                                    End If
                                End If

                                ' Decides the hours stored on the effective row and whether the
                                ' span counts as a worked overrun.
                                Select Case OrarioCalc.Risultato
                                    Case RisultatoPresenza.Nessuno : ValoreOrario = 0
                                    ' Both the flag and the switch to absence apply only to shift
                                    ' spans that ended before today; the stored hours are 0 for
                                    ' every shift span.
                                    Case RisultatoPresenza.Turno : If OrarioCalc.Fine < Today Then LavoraGiorno = True : OrarioCalc.TipoSf = TipoSforo.Assenza
                                        ValoreOrario = 0
                                    Case RisultatoPresenza.TurnoPausa : ValoreOrario = 0
                                    Case RisultatoPresenza.Presenza
                                        ' A zero-length presence span that sums trimmed hours
                                        ' measures from the one trimmed bound that is set. If
                                        ' neither or both bounds are set, it keeps the 0 from the
                                        ' default above.
                                        If OrarioCalc.Inizio = OrarioCalc.Fine AndAlso OrarioCalc.SommaOreTrim Then
                                            If OrarioCalc.InizioTrim = Nothing AndAlso OrarioCalc.FineTrim <> Nothing Then
                                                ValoreOrario = CType(OrarioCalc.FineTrim.Subtract(OrarioCalc.Inizio), TimeSpan).TotalHours
                                            ElseIf OrarioCalc.InizioTrim <> Nothing AndAlso OrarioCalc.FineTrim = Nothing Then
                                                ValoreOrario = CType(OrarioCalc.Fine.Subtract(OrarioCalc.InizioTrim), TimeSpan).TotalHours
                                            End If
                                        End If

                                    ' A presence pause keeps its hours when it has an overrun type
                                    ' other than missing clocking.
                                    Case RisultatoPresenza.PresenzaPausa : If OrarioCalc.TipoSf = Nothing OrElse OrarioCalc.TipoSf = TipoSforo.MancaTimbr Then ValoreOrario = 0
                                    ' An overrun keeps its computed hours and is flagged as
                                    ' worked.
                                    Case RisultatoPresenza.Sforo : LavoraGiorno = True
                                    Case Else
                                End Select
                                ' Any linked justification clears the flag, and so does a forced
                                ' abatement. One flagged span is enough to mark the whole day in
                                ' the summary.
                                If KGiustif > 0 Then LavoraGiorno = False
                                If LavoraGiorno AndAlso AbbuonoForzato Then LavoraGiorno = False
                                If LavoraGiorno Then SforoPresMass = True
                                ' The insert's return value must be positive; zero or a negative
                                ' value aborts the run.
                                If Not InserisciTimbraturaEffettiva(DBData, DBDataTran, Dipendente.Codice, giornolav, OrarioCalc.Inizio, OrarioCalc.TipoInizio, OrarioCalc.Fine, OrarioCalc.TipoFine, ValoreOrario, OrarioCalc.Risultato, OrarioCalc.CodTurno,
                                                                        KGiustif, LavoraGiorno, OrarioCalc.UsaXCalcolo, OrarioCalc.Osservazioni, OrarioCalc.TipoToll, OrarioCalc.TipoSf, OrarioCalc.AvvisoTollernza) > 0 Then Throw New Exception("er_InserisciTimbraturaEffettiva")

                                ' Surcharges are collected only when there is no shift code or the
                                ' shift allows surcharges.
                                If If(TurnoLavoro.Codice, "").Trim = "" OrElse (If(TurnoLavoro.Codice, "").Trim <> "" AndAlso TurnoLavoro.Maggiorazioni) Then
                                    ' Only presence spans qualify, or overtime overruns on days
                                    ' that have clockings, and only when the team has at least one
                                    ' surcharge configured.
                                    If (OrarioCalc.Risultato = RisultatoPresenza.Presenza OrElse (lstTimbrature.Count > 0 AndAlso OrarioCalc.Risultato = RisultatoPresenza.Sforo AndAlso OrarioCalc.TipoSf = TipoSforo.Straordinario)) AndAlso
                                        listaMaggiorazioni.Count > 0 Then

                                        ' Old surcharge justifications of the day are deleted
                                        ' once, on the first qualifying span, so later spans add
                                        ' to the new set and do not delete it.
                                        If cancMaggOrario Then
                                            'restituisce false se ha errori altrimenti true (solo in caso di errore DB)
                                            If Not EliminaGiustificativiDaDataOrigine(DBData, DBDataTran, Dipendente.Codice, giornolav, OrigineGiustif.Maggiorazione) Then Throw New Exception("er_EliminaGiustificativiDaDataOrigine_" & Dipendente.Codice & "_" & giornolav)
                                            cancMaggOrario = False
                                        End If

                                        ' Zero-length spans are skipped because there is no
                                        ' interval to apply a surcharge to.
                                        If CType(OrarioCalc.Fine.Subtract(OrarioCalc.Inizio), TimeSpan).TotalMinutes() > 0 Then
                                            For Each MaggSquadra As MaggiorazioneSquadra In listaMaggiorazioni
                                                ' Every team surcharge is tested against the span; a
                                                ' non-blank Giustif in the result means it applies,
                                                ' and the applied piece is grouped under that code.
                                                ApplicazioneMaggiorazione = ControllaApplicazioneMaggiorazione(dataArr, MaggSquadra, OrarioCalc.Inizio, OrarioCalc.Fine, TurnoLavoro)
                                                If If(ApplicazioneMaggiorazione.Giustif, "").Trim <> "" Then
                                                    If Not dctListaMaggiorazioniPerGiusti.ContainsKey(If(ApplicazioneMaggiorazione.Giustif, "").Trim) Then dctListaMaggiorazioniPerGiusti.Add(If(ApplicazioneMaggiorazione.Giustif, "").Trim, New List(Of ApplicazioneMagg))
                                                    dctListaMaggiorazioniPerGiusti(If(ApplicazioneMaggiorazione.Giustif, "").Trim).Add(ApplicazioneMaggiorazione)
                                                End If
                                            Next
                                        End If
                                    End If
                                Else
                                    ' When the shift disallows surcharges, any earlier surcharge
                                    ' justifications of the day are still removed, once.
                                    If Not TurnoLavoro.Maggiorazioni Then

                                        If cancMaggOrario Then
                                            'restituisce false se ha errori altrimenti true (solo in caso di errore DB)
                                            If Not EliminaGiustificativiDaDataOrigine(DBData, DBDataTran, Dipendente.Codice, giornolav, OrigineGiustif.Maggiorazione) Then Throw New Exception("er_EliminaGiustificativiDaDataOrigine_" & Dipendente.Codice & "_" & giornolav)
                                            cancMaggOrario = False
                                        End If

                                    End If
                                End If

                                ' The day summary keeps the first non-blank observation among the
                                ' spans, in key order.
                                If If(Osservazioni, "").Trim = "" AndAlso If(OrarioCalc.Osservazioni, "").Trim <> "" Then
                                    Osservazioni = If(OrarioCalc.Osservazioni, "").Trim
                                End If
                            Next

                            'Inserimento maggiorazioni
                            If dctListaMaggiorazioniPerGiusti.Count > 0 Then
                                ' For each code the pieces are joined while the previous end
                                ' equals the next start. With PARAMETRO_MIN 15, pieces 22:00-23:00
                                ' and 23:00-00:30 become one record of 150 minutes; a gap writes
                                ' the current run and starts a new one.
                                Dim dataArrIni As Date = Nothing
                                Dim dataArrFin As Date = Nothing
                                ' Set back to True after each code's final write, so the next code
                                ' starts its own run and never joins pieces of the previous code.
                                Dim inserisciStartMagg As Boolean = True
                                For Each DKMagg As KeyValuePair(Of String, List(Of ApplicazioneMagg)) In dctListaMaggiorazioniPerGiusti
                                    For Each Magg As ApplicazioneMagg In DKMagg.Value
                                        'Legge i consecutivi dello stesso giustificativo per le maggiorazioni
                                        If inserisciStartMagg Then
                                            dataArrIni = Magg.InizioAppl
                                            dataArrFin = Magg.FineAppl
                                            inserisciStartMagg = False
                                        Else
                                            If dataArrFin = Magg.InizioAppl Then
                                                dataArrFin = Magg.FineAppl
                                            Else
                                                ' Run length in minutes, converted from Double to
                                                ' Integer and then floored to the step; runs that
                                                ' round down to zero are not written.
                                                Dim valoreOre As Integer = CType(dataArrFin.Subtract(dataArrIni), TimeSpan).TotalMinutes
                                                ' The PARAMETRO_MIN > 0 guard leaves the minutes
                                                ' unrounded when the step is zero or negative.
                                                If PARAMETRO_MIN > 0 Then valoreOre = CInt(Math.Floor(valoreOre / PARAMETRO_MIN) * PARAMETRO_MIN)
                                                If valoreOre > 0 Then
                                                    If Not InserisciGiustificativo(DBData, DBDataTran, DatiControlloAccessi.CodDipendente, dataArr, dataArrIni, dataArrFin, If(DKMagg.Key, "").Trim, "", valoreOre, OrigineGiustif.Maggiorazione, False, Approvazione.Nessuno, "", Nothing) > 0 Then Throw New Exception("er_InserisciGiustificativo_MAGGIORAZIONE_" & dataArrIni & "_" & dataArrFin)
                                                End If
                                                dataArrIni = Magg.InizioAppl
                                                dataArrFin = Magg.FineAppl
                                            End If
                                        End If
                                    Next
                                    ' Writes the last open run of the current code, which the
                                    ' inner loop never writes itself.
                                    If dataArrIni <> Nothing AndAlso dataArrFin <> Nothing Then
                                        Dim valoreOre As Integer = CType(dataArrFin.Subtract(dataArrIni), TimeSpan).TotalMinutes
                                        If PARAMETRO_MIN > 0 Then valoreOre = CInt(Math.Floor(valoreOre / PARAMETRO_MIN) * PARAMETRO_MIN)
                                        If valoreOre > 0 Then
                                            If Not InserisciGiustificativo(DBData, DBDataTran, DatiControlloAccessi.CodDipendente, dataArr, dataArrIni, dataArrFin, If(DKMagg.Key, "").Trim, "", valoreOre, OrigineGiustif.Maggiorazione, False, Approvazione.Nessuno, "", Nothing) > 0 Then Throw New Exception("er_InserisciGiustificativo_MAGGIORAZIONE_" & dataArrIni & "_" & dataArrFin)
                                        End If
                                        inserisciStartMagg = True
                                    End If
                                Next
                            End If

                            ' The stored day summary is deleted before the new one is inserted, so
                            ' rerunning a day replaces it.
                            If Not EliminaOrariGiorno(DBData, DBDataTran, Dipendente.Codice, dataArr) Then Throw New Exception("er_EliminaOrariGiorno_" & Dipendente.Codice & "_" & dataArr)

                            ' The four outputs are reset each day so that no value from the
                            ' previous day reaches AnalizzaListaOrari or the summary.
                            InizioTurno = New DateTimeAvviso
                            FineTurno = New DateTimeAvviso
                            FineLavoroEff = New DateTimeAvviso
                            InizioLavoroEff = New DateTimeAvviso

                            ' Derives shift start and end and effective work start and end from
                            ' the final span list into the four DateTimeAvviso values, without
                            ' alert checks.
                            If Not AnalizzaListaOrari(DBData, DBDataTran, CInt(dataArr.ToString("yyyyMMdd")), Dipendente.Codice, lstOrari, False,
                                                      InizioTurno, InizioLavoroEff,
                                                      FineTurno, FineLavoroEff, Nothing, Nothing, Nothing, ControlloAlert.No, False) Then Throw New Exception("er_AnalizzaListaOrari")

                            'Se ricalcolo cerca di fare il reupdate anche dei valori in precedenza salvati
                            If DaRicalcolo Then
                                ' On recalculation, any time whose year is the first or last year
                                ' Date can hold is replaced by Nothing, which for a Date is its
                                ' default value.
                                If InizioTurno.DataOra.Year <= DateTime.MinValue.Year OrElse InizioTurno.DataOra.Year >= DateTime.MaxValue.Year Then InizioTurno.DataOra = Nothing
                                If FineTurno.DataOra.Year <= DateTime.MinValue.Year OrElse FineTurno.DataOra.Year >= DateTime.MaxValue.Year Then FineTurno.DataOra = Nothing
                                If FineLavoroEff.DataOra.Year <= DateTime.MinValue.Year OrElse FineLavoroEff.DataOra.Year >= DateTime.MaxValue.Year Then FineLavoroEff.DataOra = Nothing
                                If InizioLavoroEff.DataOra.Year <= DateTime.MinValue.Year OrElse InizioLavoroEff.DataOra.Year >= DateTime.MaxValue.Year Then InizioLavoroEff.DataOra = Nothing
                            End If

                            ' A DateTime.MaxValue effective end or start is cleared on every run,
                            ' whether or not DaRicalcolo is set.
                            If FineLavoroEff.DataOra = DateTime.MaxValue Then FineLavoroEff.DataOra = Nothing
                            If InizioLavoroEff.DataOra = DateTime.MaxValue Then InizioLavoroEff.DataOra = Nothing

                            ' Stores the day summary with the clocking error state, the
                            ' worked-overrun flag and the chosen observation.
                            If Not InserisciOrariGiorno(DBData, DBDataTran, Dipendente.Codice, dataArr, InizioTurno, FineTurno,
                                                        FineLavoroEff, InizioLavoroEff,
                                                        ErrTimbrature, SforoPresMass, Osservazioni, 0D) Then Throw New Exception("er_InserisciOrariGiorno")
                        End If
                    End If

                    AnnoPrec = dataArr.Year
                    MesePrec = dataArr.Month
                    ' Moves to the next calendar day; the loop ends after dataFineStatiMese is
                    ' processed.
                    dataArr = dataArr.AddDays(1)

                Loop

                'black-list parziale dei giustificativi inutilizzabili
                listChiaviGiustifInutilizzati = RecuperaChiaviGiustificativiInutilizzati(DBData, DBDataTran, Dipendente.Codice, CInt(dataInizioStatiMese.ToString("yyyyMMdd")), CInt(dataFineStatiMese.ToString("yyyyMMdd")))
                ' After all days, the justifications that RecuperaChiaviGiustificativiInutilizzati
                ' returns for the whole usable range are collected. A Nothing result is treated as
                ' a read failure.
                If listChiaviGiustifInutilizzati Is Nothing Then Throw New Exception("er_RecuperaChiaviGiustificativiInutilizzati_" & Dipendente.Codice & "_" & dataInizioStatiMese & "_" & dataFineStatiMese)
                ' Each returned key is deleted; a failed delete aborts the run.
                For Each keyGiu As Integer In listChiaviGiustifInutilizzati
                    If Not EliminaGiustificativo(DBData, DBDataTran, keyGiu) Then Throw New Exception("er_EliminaGiustificativo_" & keyGiu)
                Next

                'Sistema giustificativi (RegoleArr e GMM)
                If hshMaxVal.Count > 0 Then
                    ' Reconciles the employee's justifications over the whole range using the
                    ' maximum-value and substitution maps loaded once at the start.
                    If Not CorreggiGiustificativi(DBData, DBDataTran, Dipendente.Codice, dataInizioStatiMese, dataFineStatiMese, hshMaxVal, hshSostGiust) Then Throw New Exception("er_SistemaGiustificativiConfigRegArr_PRIMA_ITERAZIONE_" & Dipendente.Codice & "_" & DataInizio & "_" & DataFine)
                End If
            Next
            ' Reached only after every employee has been processed.
            Return True
        Catch ex As Exception
            ' Records the exception with the current user before it is reduced to False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
