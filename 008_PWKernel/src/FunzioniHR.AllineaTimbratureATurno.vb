' Rebuilds an employee's generated clock punches from the shift calendar, then recalculates the
' affected days. AllineaTimbratureATurno works out a date span from the origin, period and
' employment dates. For each open-month day with a shift, it deletes punches the alignment created
' earlier and inserts new ones computed from the shift and that day's absences and overtime.
' Afterwards it runs CalcolaEffettivi and CalcolaRecap once over the touched span. The
' AllineaTimbratureATurnoDaGiustificativo overloads pick the days that qualify after justification
' changes and align each one as a single day, one of them owning its own connections and
' transaction.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Globalization
Imports TelnoVan

Partial Public Class FunzioniHR

    ''' <summary>
	''' Questa funzione alline la tabella DT_TIMBR con i dati della tabella GH_TURNI secondo i valori della tabella
	''' </summary>
	''' <param name="DBData">Connessione al database</param>
	''' <param name="Dipendente">Dipendente in oggetto</param>
	''' <param name="Periodo">Livello  di allineamento visuale (All,mese, settimana)</param>
	''' <param name="DataBase">Data di Riferimento da allineare</param>
	''' <param name="Origine">Origine dell'allineamento</param>
	''' <param name="DBTableRegArr">Tabella con le regole Cartellino</param>
	Public Function AllineaTimbratureATurno(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Dipendente As String, ByVal Periodo As PeriodoAll, ByVal DataBase As Integer, ByVal Origine As OriAllineamento, ByVal PARAMETRO_MIN As Integer, ByRef DBTableRegArr As DataTable, Optional ByVal DaTimbratore As Boolean = False, Optional ByVal ForzaAllineamentoConGiustif As Boolean = False, Optional ByVal DataFineRange As Integer = 0) As Boolean
		Dim DtAnagrafica As New DatiHrDipendente

		Try
			' Employee master data supplies hire and end dates; an empty code means the lookup
			' failed, and the catch turns that into a False result.
			DtAnagrafica = PrelevaAnagraficaDatiHR(DBDataRead, Dipendente)
			If Trim(DtAnagrafica.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & Dipendente)
			Dim PeriodoValido As Boolean = True

			' A Date left at Nothing means "no limit"; the comparisons below test against Nothing
			' before using either bound.
			Dim DataDipendenteDa As Date = Nothing
            Dim DataDipendenteA As Date = Nothing

            If Utility.IsDate(DtAnagrafica.DataInserimentoAzienda) Then
                DataDipendenteDa = Date.ParseExact(DtAnagrafica.DataInserimentoAzienda, "yyyyMMdd", New DateTimeFormatInfo)
            End If
            If Utility.IsDate(DtAnagrafica.DataFineRapporto) Then
                DataDipendenteA = Date.ParseExact(DtAnagrafica.DataFineRapporto, "yyyyMMdd", New DateTimeFormatInfo)
            End If

            Dim DataRiferimento As Date
            Dim DataInizio As Date
            ' DataBase is a yyyyMMdd integer; ParseExact throws on any other shape, which ends in
            ' the catch and a False result.
            DataRiferimento = Date.ParseExact(DataBase, "yyyyMMdd", New DateTimeFormatInfo)

            Dim DataFine As Date = Nothing
            ' Only Riga and Toolbar with Mese or Settimana set DataFine here; any other
            ' combination leaves it at Nothing unless Periodo is Range, and the check further down
            ' then throws er_DataFine.
            Select Case Origine
                Case OriAllineamento.Riga
                    DataFine = DataRiferimento
                    ' A single-day run outside the employment window is not an error:
                    ' PeriodoValido turns False and the function returns True without touching
                    ' data.
                    If (DataDipendenteDa <> Nothing AndAlso DataRiferimento < DataDipendenteDa) _
                    OrElse (DataDipendenteA <> Nothing AndAlso DataFine > DataDipendenteA) Then
                        PeriodoValido = False
                    End If

                Case OriAllineamento.Toolbar
                    Select Case Periodo
                        Case PeriodoAll.Mese
                            ' The month is widened to its first and last day, then narrowed to the
                            ' employment window. For example, a hire on the 10th of that month
                            ' moves the start to the 10th. A hire in a later month makes the whole
                            ' month invalid.
                            DataRiferimento = New Date(DataRiferimento.Year, DataRiferimento.Month, 1)
                            DataFine = New Date(DataRiferimento.Year, DataRiferimento.Month, Date.DaysInMonth(DataRiferimento.Year, DataRiferimento.Month))
                            If DataDipendenteDa <> Nothing AndAlso DataRiferimento < DataDipendenteDa Then
                                If DataRiferimento.Year = DataDipendenteDa.Year AndAlso DataRiferimento.Month = DataDipendenteDa.Month Then
                                    DataRiferimento = DataDipendenteDa
                                Else
                                    PeriodoValido = False
                                End If
                            End If
                            If DataDipendenteA <> Nothing AndAlso DataFine > DataDipendenteA Then
                                If DataFine.Year = DataDipendenteA.Year AndAlso DataFine.Month = DataDipendenteA.Month Then
                                    DataFine = DataDipendenteA
                                Else
                                    PeriodoValido = False
                                End If
                            End If
                        Case PeriodoAll.Settimana
                            ' The week is clipped against the hire and end dates; a week entirely
                            ' outside employment is skipped like the month case.
                            DataRiferimento = Utility.FirstDayOfWeek(DataRiferimento)
                            DataFine = Utility.LastDayOfWeek(DataRiferimento)
                            If DataDipendenteDa <> Nothing AndAlso DataRiferimento < DataDipendenteDa Then
                                ' A week counts as the hire week when the hire date falls within it.
                                ' The week boundaries come from Utility.
                                If DataDipendenteDa <= DataFine Then
                                    DataRiferimento = DataDipendenteDa
                                Else
                                    PeriodoValido = False
                                End If
                            End If
                            If DataDipendenteA <> Nothing AndAlso DataFine > DataDipendenteA Then
                                If DataDipendenteA >= DataRiferimento Then
                                    DataFine = DataDipendenteA
                                Else
                                    PeriodoValido = False
                                End If
                            End If
                    End Select
            End Select
            ' Range overrides whatever DataFine was computed above and is clipped only to the end
            ' of employment; the start is not moved to the hire date.
            If Periodo = PeriodoAll.Range Then
                If Not Utility.IsDate(DataFineRange) Then
                    Throw New Exception("er_DataFineRange")
                End If
                DataFine = Date.ParseExact(DataFineRange, "yyyyMMdd", Nothing)
                If DataDipendenteA <> Nothing AndAlso DataFine > DataDipendenteA Then
                    DataFine = DataDipendenteA
                End If
            End If
			' An invalid period returns True so callers treat "nothing to align" as success.
			If PeriodoValido = False Then Return True
			If DataFine = Nothing Then Throw New Exception("er_DataFine")

			' Shifts are cached by code; codes missing from the hash are read and added on first
			' use in the loop.
			Dim HashTurni As Hashtable = RecuperaHashTurni(DBDataRead)

			Dim HashGiust As New Hashtable

			Dim ListaTimbr As List(Of Timbratura) = Nothing
			Dim ListaRegTimbr As ArrayList = Nothing
			Dim ListaGiust As ArrayList = Nothing
            Dim ListAssenze As ArrayList = Nothing
            Dim ListStraordinari As ArrayList = Nothing

            ' Month closure state is cached by its "yyyyMM" key so each month is read from the
            ' database once per call.
            Dim HashStatoMese As New Hashtable

            Dim DatiControlloAccessi As DatiControlloAccessi = RecuperaDatiControlloAccesso(DBDataRead, Dipendente)
			If Trim(DatiControlloAccessi.CodDipendente) = "" Then Throw New Exception("er_RecuperaDatiControlloAccesso_" & Dipendente)

			Dim DatiSquadra As New Squadra
			If Trim(DatiControlloAccessi.Squadra) <> "" Then
				DatiSquadra = RecuperaSquadra(DBDataRead, Trim(DatiControlloAccessi.Squadra), False)
				If Trim(DatiSquadra.Codice) = "" Then Throw New Exception("er_RecuperaSquadra_" & DatiControlloAccessi.Squadra)
			End If

			Dim MeseCalendario As New CalendarioTurni, Turno As New Turno
			Dim DatiFest As New FestivitaTurni
            Dim DatiFerie As New RichiestaFerie
            Dim TimbrEff As New TimbrEff
            Dim Giustif As New AnagraficaGiustif
            Dim Registrazione As New Giustificativo
            Dim StatoMese As New StatoMese
            Dim DataSrc As Date = DataRiferimento
            Dim AggiornaPresenze As Boolean = False
            Dim DataInizioAllineamento As Date = Nothing
            Dim DataFineAllineamento As Date = Nothing
            Dim DataFineErrore As Date = Nothing
            Dim DataInizioErrore As Date = Nothing
            Dim TipoErroreCalde As ErrTimbr = ErrTimbr.Nessuno
            Dim Giorno As Integer = 0
            Dim AnnoMese As Integer = 0
            Dim MeseStringa As String = ""

            Dim DataImpostaErrore As Boolean = True
            Dim DataInizioPeriodo As Date = Nothing
            Dim DataFinePeriodo As Date = Nothing
            Dim ErroreGruppoProvvisoria As Boolean = False
            ' Holidays and leave for the whole span are read once, then looked up per day; Nothing
            ' means the read failed.
            Dim HashFestFerieNascosteTraDate As Hashtable = RecuperaHashFestFerieTraDate(DBDataRead, DatiControlloAccessi.Squadra, DatiControlloAccessi.CodDipendente, DataRiferimento, DataFine, True)
            If HashFestFerieNascosteTraDate Is Nothing Then Throw New Exception("er_RecuperaHashFestFerieTraDate_" & DatiControlloAccessi.Squadra & "_" & DatiControlloAccessi.CodDipendente & "_" & DataRiferimento & "_" & DataFine)
            Do Until DataSrc > DataFine
                ' Giorno holds the day as a yyyyMMdd integer, the key used by the per-day lookups
                ' below.
                Giorno = DataSrc.ToString("yyyyMMdd")
                MeseStringa = DataSrc.Year.ToString.PadLeft(4, "0") & DataSrc.Month.ToString.PadLeft(2, "0")

                If HashStatoMese.ContainsKey(MeseStringa) Then
                    StatoMese = CType(HashStatoMese(MeseStringa), StatoMese)
                Else
                    StatoMese = RecuperaStatoMese(DBDataRead, DataSrc.Year, DataSrc.Month)
                    HashStatoMese.Add(MeseStringa, StatoMese)
                End If
                ' Days in a closed month are skipped entirely: no punches are deleted, generated
                ' or recalculated.
                If StatoMese.Closed = Closed.Chiuso Then
                    DataSrc = DataSrc.AddDays(1)
                    Continue Do
                End If

                ' Reset per day so a flag raised on one day does not block the next.
                ErroreGruppoProvvisoria = False
                MeseCalendario = RecuperaCalendarioTurno(DBDataRead, DataSrc.Year, Giorno, DatiControlloAccessi.Squadra, DatiControlloAccessi.CodDipendente)
                ' Days with no shift code in the calendar are left untouched.
                If Trim(MeseCalendario.CodiceTurno) <> "" Then
                    If Not HashTurni.ContainsKey(MeseCalendario.CodiceTurno) Then
                        Turno = RecuperaTurno(DBDataRead, MeseCalendario.CodiceTurno, False)
                        HashTurni.Add(MeseCalendario.CodiceTurno, Turno)
                    Else
                        Turno = CType(HashTurni(MeseCalendario.CodiceTurno), Turno)
                    End If

                    ListAssenze = New ArrayList
                    ListStraordinari = New ArrayList
                    ' Punches are read through the write connection and transaction, so they
                    ' reflect changes already made in this run.
                    ListaTimbr = RecuperaListaTimbrature(DBData, DBDataTran, DatiControlloAccessi.CodDipendente, Giorno, False)
                    If ListaTimbr Is Nothing Then Throw New Exception("er_RecuperaListaTimbrature_" & DatiControlloAccessi.CodDipendente & "_" & Giorno)

                    Dim CheckTimbrature As Boolean = False
                    ' The day may be rebuilt only if it has no punches, or if every punch has an
                    ' origin other than Manuale or Timbratore. Among Allineamento and
                    ' AllineamentoTimbratore punches, DataOra must still equal DataOraTimbr. A
                    ' single hand-entered or edited punch leaves the whole day as it is.
                    If ListaTimbr.Count > 0 Then CheckTimbrature = (From T As Timbratura In ListaTimbr Where {OrigineTimbratura.Manuale, OrigineTimbratura.Timbratore}.Contains(T.Manuale) OrElse ({OrigineTimbratura.Allineamento, OrigineTimbratura.AllineamentoTimbratore}.Contains(T.Manuale) AndAlso T.DataOra <> T.DataOraTimbr)).Count = 0 Else CheckTimbrature = True

					If CheckTimbrature = True Then
                        ' Justifications for the day come ordered by DATAINIZIO and are read
                        ' inside the same transaction.
                        ListaGiust = RecuperaListaGiustificativiGiorno(DBData, DBDataTran, DatiControlloAccessi.CodDipendente, Giorno, False, False, OrigineGiustif.Nessuno, False, "", False, False, "DATAINIZIO")
                        If ListaGiust Is Nothing Then Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & DatiControlloAccessi.CodDipendente & "_" & Giorno)

                        For Each Registrazione In ListaGiust
                            ' Entries with key 0 or with origin RicalcoloCartellino,
                            ' ConfigRegoleArr or RegoleArr are ignored and never feed the shift
                            ' calculation.
                            If Registrazione.Chiave > 0 AndAlso Registrazione.Origine <> OrigineGiustif.RicalcoloCartellino AndAlso Registrazione.Origine <> OrigineGiustif.ConfigRegoleArr AndAlso Registrazione.Origine <> OrigineGiustif.RegoleArr Then
                                ' Justification master records are cached by trimmed code across
                                ' all days of the run.
                                If Not HashGiust.ContainsKey(Trim(Registrazione.Giustificativo)) Then
                                    Giustif = RecuperaAnagraficaGiustif(DBDataRead, Trim(Registrazione.Giustificativo))
                                    If Trim(Giustif.Codice) = "" Then Throw New Exception("er_RecuperaAnagraficaGiustif_" & Trim(Registrazione.Giustificativo))
                                    HashGiust.Add(Trim(Registrazione.Giustificativo), Giustif)
                                Else
                                    Giustif = CType(HashGiust(Trim(Registrazione.Giustificativo)), AnagraficaGiustif)
                                End If
                                If Giustif.TipoGiust = TipoGiust.Assenze OrElse Giustif.TipoGiust = TipoGiust.Straordinari Then
                                    ' Absence and overtime entries may shape the day only when the
                                    ' employee has a team with AllineaConAssStr set, or the caller
                                    ' forces it. Otherwise the day is flagged, is not regenerated,
                                    ' and does not extend the recalculation span, and its punches
                                    ' are kept.
                                    If Trim(DatiSquadra.Codice) = "" OrElse (Trim(DatiSquadra.Codice) <> "" AndAlso Not DatiSquadra.AllineaConAssStr AndAlso Not ForzaAllineamentoConGiustif) Then
                                        ' Exit For stops at the first blocking entry, so later
                                        ' justifications of the day are not read.
                                        ErroreGruppoProvvisoria = True
                                        Exit For
                                    End If

                                    Select Case Giustif.TipoGiust
                                        Case TipoGiust.Assenze
                                            ListAssenze.Add(Registrazione)
                                        Case TipoGiust.Straordinari
                                            ListStraordinari.Add(Registrazione)
                                    End Select

                                End If
                            End If
                        Next

						' Svuoto la giornata cancellando solamente le timbrature
						If ListaTimbr.Count > 0 AndAlso (DaTimbratore OrElse Not ErroreGruppoProvvisoria) Then
							' Each punch of the day is deleted through the transaction; after the
							' check above these are only alignment-generated punches with
							' unchanged times.
							For Each T As Timbratura In ListaTimbr
								If Not EliminaRegistrazione(DBData, DBDataTran, T.Chiave) Then Throw New Exception("er_EliminaRegistrazione_" & T.Chiave)
							Next
						End If

                        ' Both are cleared so a holiday or leave found on an earlier day cannot
                        ' carry over; PresenzaFestFerieInData must return True.
                        DatiFest = Nothing
                        DatiFerie = Nothing
                        If Not PresenzaFestFerieInData(HashFestFerieNascosteTraDate, Giorno, DatiFest, DatiFerie) Then Throw New Exception("er_PresenzaFestFerieInData_" & Giorno)

                        'Controllo Festività
                        If DaTimbratore OrElse (DatiFest.Chiave = 0 AndAlso DatiFerie.Chiave = 0 AndAlso Not ErroreGruppoProvvisoria) Then
                            ' Punches are computed from the shift for that date, merged with the
                            ' collected absences and overtime; an empty result inserts nothing and
                            ' leaves the day out of the span.
                            ListaRegTimbr = CalcolaTimbratureDaTurno(DataSrc, Turno, ListAssenze, ListStraordinari)
                            If ListaRegTimbr Is Nothing Then Throw New Exception("er_CalcolaTimbratureDaTurno_" & DataSrc & "_" & Dipendente)
                            If ListaRegTimbr.Count > 0 Then
                                For Each TimbrCalc As Timbratura In ListaRegTimbr
                                    ' New punches get an alignment origin, which is exactly what
                                    ' the check above treats as replaceable, so running the
                                    ' alignment again can regenerate them.
                                    Dim origineeff = OrigineTimbratura.Allineamento
                                    If DaTimbratore = True Then
                                        origineeff = OrigineTimbratura.AllineamentoTimbratore
                                    End If
                                    If Not InserisciTimbratura(DBData, DBDataTran, Dipendente, TimbrCalc.DataOra, TimbrCalc.DataOraTimbr, TimbrCalc.TipoTimbr, origineeff, "", "", Giorno) > 0 Then Throw New Exception("er_InserisciTimbratura_" & Dipendente & "_" & TimbrCalc.DataOraTimbr.ToString("yyyyMMdd hhmmss"))
                                Next

                                ' The span runs from the first to the last day that changed. For
                                ' example, if days 3 and 7 change, CalcolaEffettivi and
                                ' CalcolaRecap cover 3 to 7, including the days between.
                                AggiornaPresenze = True
                                If DataImpostaErrore Then
                                    DataInizioPeriodo = DataSrc
                                    DataImpostaErrore = False
                                End If
                                DataFinePeriodo = DataSrc
                            End If
                        Else
                            ' A holiday or leave day generates no punches but still joins the
                            ' span, since its punches may just have been deleted and its totals
                            ' need recalculating.
                            If (DatiFerie.Chiave > 0 OrElse DatiFest.Chiave > 0) AndAlso Not ErroreGruppoProvvisoria Then
                                AggiornaPresenze = True
                                If DataImpostaErrore Then
                                    DataInizioPeriodo = DataSrc
                                    DataImpostaErrore = False
                                End If
                                DataFinePeriodo = DataSrc
                            End If
                        End If
					End If
                End If

                DataSrc = DataSrc.AddDays(1)
            Loop
            ' Recalculation runs once for the whole span instead of per day; the recalculation
            ' notes hash is built first because CalcolaRecap needs it.
            If AggiornaPresenze Then
                Dim HashNoteRicalcolo As Hashtable = RiempiHashNoteRicalcolo(DBDataRead, DataInizioPeriodo, DataFinePeriodo, Trim(Dipendente))
                If HashNoteRicalcolo Is Nothing Then Throw New Exception("er_RiempiHashNoteRicalcolo_" & DataInizioPeriodo & "_" & DataFinePeriodo & "_" & Trim(Dipendente))

                ' CalcolaEffettivi runs before CalcolaRecap, and both write through the caller's
                ' transaction.
                If Not CalcolaEffettivi(DBData, DBDataTran, DBDataRead, DataInizioPeriodo, DataFinePeriodo, PARAMETRO_MIN, Dipendente, DBTableRegArr, False, False) Then Throw New Exception("er_CalcolaEffettivi_" & DataInizioPeriodo & "_" & DataFinePeriodo & "_" & Dipendente)
                If Not CalcolaRecap(DBData, DBDataTran, DBDataRead, DataInizioPeriodo, DataFinePeriodo, PARAMETRO_MIN, Dipendente, HashNoteRicalcolo) Then Throw New Exception("er_CalcolaRecap_" & DataInizioPeriodo & "_" & DataFinePeriodo & "_" & Dipendente)
            End If
            Return True
        Catch ex As Exception
            ' Any failure is logged and reported as False; this function neither commits nor rolls
            ' back, leaving that to whoever owns DBDataTran.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Questa è una funzione intermedia che richiama l'allineamento dei turni per i dipendenti su cui sono stati effettuati degli inserimenti/cancellazioni di giustificativi
    ''' </summary>
    ''' <param name="DataFine">se è &lt;=0 viene usata la DataInizio, altrimenti l estremi inclusi (DA-A)</param>
    Public Function AllineaTimbratureATurnoDaGiustificativo(ByVal Dipendente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal PARAMETRO_MIN As Integer, ByRef DBTableRegArr As DataTable) As stResult
        ' Two separate connections are opened on the same company database: one for reads, one for
        ' writes.
        Dim DBDataRead As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBDataRead.ConnectionString = Login.DBAziendaString
            DBData.ConnectionString = Login.DBAziendaString
            DBDataRead.Open()
            DBData.Open()
            ' The transaction is committed only after the inner overload succeeds, and rolled back
            ' in the catch on any failure.
            DBDataTran = DBDataRead.BeginTransaction
            ' A failing inner call is turned into an exception here so the rollback path handles
            ' it.
            Dim AllineaGiustifConTurno As stResult = AllineaTimbratureATurnoDaGiustificativo(DBData, DBDataRead, DBDataTran, Dipendente, DataInizio, DataFine, PARAMETRO_MIN, DBTableRegArr)
            If AllineaGiustifConTurno = stResult.ERRORE Then Throw New Exception("er_AllineaTimbratureATurnoDaGiustificativo_" & Dipendente & "_" & DataInizio & "_" & DataFine)
            DBDataTran.Commit()
            DBDataRead.Close()
            DBData.Close()
            Return stResult.OK
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return stResult.ERRORE
        Finally
            ' The Finally closes whichever connection is still open after an exception; after a
            ' successful run both are already closed.
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Al salvataggio di un codice giustificativo che comporterà al dipendente un'assenza/straordinario giornaliero oviamente questo giustificativo verrà caricato solo se queta giornata necessita di allineamento
    ''' </summary>
    ''' <param name="DBDataRead">Connessione al database in lettura</param>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="DBDataTran">Transazione</param>
    ''' <param name="Dipendente">Dipendente in oggetto</param>
    ''' <param name="DataInizio">Data iniziale</param>
    ''' <param name="DataFine">Data finale</param>
    ''' <param name="PARAMETRO_MIN">Parametro minuti</param>
    ''' <param name="DBTableRegArr">Tabella con le regole Cartellino</param>
    Public Function AllineaTimbratureATurnoDaGiustificativo(ByRef DBDataRead As Odbc.OdbcConnection, ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Dipendente As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal PARAMETRO_MIN As Integer, ByRef DBTableRegArr As DataTable) As Boolean
        Try
            ' Missing access-control data, or a team code that does not resolve, aborts with
            ' False.
            Dim DatiControlloAccessi As DatiControlloAccessi = RecuperaDatiControlloAccesso(DBDataRead, Dipendente)
            If Trim(DatiControlloAccessi.CodDipendente) = "" Then Throw New Exception("er_RecuperaDatiControlloAccesso_" & Dipendente)
            Dim DatiSquadra As New Squadra
            If Trim(DatiControlloAccessi.Squadra) <> "" Then
                DatiSquadra = RecuperaSquadra(DBDataRead, Trim(DatiControlloAccessi.Squadra), False)
                If Trim(DatiSquadra.Codice) = "" Then Throw New Exception("er_RecuperaSquadra_" & DatiControlloAccessi.Squadra)
            End If
            ' Alignment from justifications applies only to teams flagged CompilaConTurno or
            ' CompilaDirigenza; otherwise the overload returns False without aligning anything.
            If Not DatiSquadra.CompilaConTurno AndAlso Not DatiSquadra.CompilaDirigenza Then Return False
            ' One query covers the whole range: per GIORNOLAV it counts all punches (CONTA) and
            ' those whose MANUALE is 1 or 0 (MANUALI). Only rows for the current company or with
            ' no company, and with an empty STATO, count.
            Dim SqlString As String = "SELECT GIORNOLAV, COUNT(*) AS CONTA, SUM(CASE WHEN MANUALE IN (1,0) THEN 1 ELSE 0 END) AS MANUALI FROM dt_timbr WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND GIORNOLAV BETWEEN  ? AND ? GROUP BY GIORNOLAV"
            Dim Cmd As New Odbc.OdbcCommand(SqlString, DBDataRead)
            Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@DATAINIZIO", DataInizio)
            ' When DataFine is not a valid yyyyMMdd value (for example 0 or negative), the query
            ' and the loop both cover only DataInizio.
            Cmd.Parameters.AddWithValue("@DATAFINE", If(Utility.IsDate(DataFine), DataFine, DataInizio))
            Dim DataApp As New Odbc.OdbcDataAdapter(Cmd)
            Dim DataTable As New DataTable
            DataApp.Fill(DataTable)
            ' The loop walks every calendar day of the range, inclusive at both ends.
            Dim DataInizioLoop As Date = Date.ParseExact(DataInizio, "yyyyMMdd", Nothing)
            Dim DataFineLoop As Date = DataInizioLoop
            If Utility.IsDate(DataFine) Then
                DataFineLoop = Date.ParseExact(DataFine, "yyyyMMdd", Nothing)
            End If
            Dim Giorno As Date = DataInizioLoop
            Do Until Giorno > DataFineLoop
                ' A day qualifies only if it already has punches and none of them counted as
                ' MANUALI; days with no row in the table are skipped.
                Dim ListaGiorni As IEnumerator = DataTable.Select("GIORNOLAV = " & Giorno.ToInt & " AND CONTA > 0 AND MANUALI = 0").GetEnumerator
                If ListaGiorni IsNot Nothing AndAlso ListaGiorni.MoveNext Then
                    ' Each qualifying day is aligned alone: Riga sets the span to that one day,
                    ' DaTimbratore is False, and ForzaAllineamentoConGiustif is True. Absences and
                    ' overtime therefore shape the day even when the team lacks AllineaConAssStr.
                    If Not AllineaTimbratureATurno(DBData, DBDataRead, DBDataTran, Dipendente, PeriodoAll.Nessuno, Giorno.ToInt, FunzioniHR.OriAllineamento.Riga, PARAMETRO_MIN, DBTableRegArr, False, True, 0) Then Throw New Exception("er_AllineaTimbratureATurno_" & Dipendente)
                End If
                Giorno = Giorno.AddDays(1)
            Loop
            ' Days that do not qualify are not errors; True is returned once every day in the
            ' range has been checked.
            Return True
        Catch ex As Exception
            ' A failure of any day aborts the loop at that day; days aligned before it are undone
            ' only if the transaction owner rolls back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
