' Rebuilds the per-day attendance recap for a date range, and optionally for one employee, inside
' the caller's ODBC transaction. CalcolaRecap first deletes the existing recap rows. It then reads
' effective punch hours grouped by employee, day and shift, and adds cached employee and shift
' data, per-day justification sums and recalculation notes. Each group gets one recap row and one
' alert update. When the caller supplies a notes table, days that have a note but no punch group
' get an empty recap row that carries only the note, and any failure is logged and returned as
' False.
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Data.Odbc
Imports System.Web.HttpContext
Imports Ionic
Imports Ionic.Zip
Imports Siberix.ReportWriter
Imports System.IO
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Security.Cryptography
Imports System.Math
Imports System.Text.RegularExpressions
Imports OfficeOpenXml

Partial Public Class FunzioniHR

#Region "Class"

#End Region

    'TORNATA FUNZIONE DI RICALCOLO PER RECAP
    'SOSTITUITA ULTIMA COLONNA PER LA SCRITTURA DELLE NOTE RICALCOLO DELLE TIMBRATURE

    Public Function CalcolaRecap(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef DBDataRead As Odbc.OdbcConnection, ByVal DataInizio As DateTime, ByVal DataFine As DateTime, ByVal PARAMETRO_MIN As Integer, ByVal Dipendente As String, ByVal HashNoteRicalcolo As Hashtable) As Boolean

        Try

            ' Recap rows already in the range are deleted before the rebuild, in the same
            ' transaction as the later inserts, so running the recap again replaces rows instead
            ' of adding duplicates.
            If Not EliminaListaTimbratureRecap(DBData, DBDataTran, DataInizio, DataFine, Dipendente) Then
                Throw New Exception("er_EliminaListaTimbratureRecap_" & DataInizio & "_" & DataFine & "_" & Dipendente)
            End If

            Dim SQL As String = ""
            Dim OdbcSQLC As Odbc.OdbcCommand
            Dim OdbcSQLDA As OdbcDataAdapter
            Dim DT As DataTable
            Dim dicRecap As IEnumerator


            Dim DatReader As Odbc.OdbcDataReader

            Dim OreLavorate As Double
            Dim OreReperibilita As Double
            Dim OreStraorIpn2 As Double
            Dim OreReperibilita3 As Double
            Dim GiorniStraord As Double
            Dim OreStraoreIpn01 As Double
            Dim GiustePaga As Double
            Dim Abbuono As Double
            Dim Differenza As Double
            Dim TimbFirmate As String = ""
            Dim TurnoLetto As New Turno
            Dim ChiuseSettimana As New Hashtable

            Dim DataWork As DateTime = DateTime.MinValue
            Dim DataWork_fine As DateTime = DateTime.MinValue
            Dim HRFirmate As Boolean = False

            ''ORE PESATE
            ' quando non è al lavoro, ore effettive dentro uno sforo
            Dim SQLGiustificativi0 As String = "SELECT COALESCE(SUM(ORE), 0) FROM dt_timbr_eff WHERE" &
                                            " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND" &
                                            " (STATO IS NULL OR STATO = '')"
            ' %DIPENDENTE% and %DATA% are placeholders that are replaced for each recap row
            ' further down; DATA is compared unquoted, as a yyyyMMdd number such as 20240115.
            SQLGiustificativi0 &= " AND DIPENDENTE = '%DIPENDENTE%'"
            SQLGiustificativi0 &= " AND DATA = %DATA%"
            SQLGiustificativi0 &= " AND RISULTATO = 3"
            SQLGiustificativi0 &= " AND KGIUSTIF = 0"
            SQLGiustificativi0 &= " AND ALERT = 0"
            SQLGiustificativi0 &= " AND USAXCALCOLO = 1"  ' 29245

            ' pause effettuate ma non pagate
            Dim SQLGiustificativi1 As String = "SELECT COALESCE(SUM(VALIDITAMM), 0) FROM vl_giustif WHERE" &
                                            " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND" &
                                            " (STATO IS NULL OR STATO = '')"
            SQLGiustificativi1 &= " AND DIPENDENTE = '%DIPENDENTE%'"
            SQLGiustificativi1 &= " AND GIORNOLAV =  %DATA%"
            SQLGiustificativi1 &= " AND TIPOGIUST = 1"


            Dim SQLGiustificativi1a As String = "SELECT COALESCE(SUM(VALIDITAMM), 0) FROM vl_giustif WHERE" &
                                          " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND" &
                                          " (STATO IS NULL OR STATO = '')"
            SQLGiustificativi1a &= " AND DIPENDENTE = '%DIPENDENTE%'"
            SQLGiustificativi1a &= " AND GIORNOLAV =  %DATA%"
            SQLGiustificativi1a &= " AND TIPOGIUST = 1" ' 29252
            SQLGiustificativi1a &= " AND ABBUONO = 1" '30146

            ' pause effettuate comunque, è come se non ci fossero
            Dim SQLGiustificativi2 As String = "SELECT COALESCE(SUM(VALIDITAMM), 0) FROM vl_giustif WHERE" &
                                            " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND" &
                                            " (STATO IS NULL OR STATO = '')"
            SQLGiustificativi2 &= " AND DIPENDENTE = '%DIPENDENTE%'"
            SQLGiustificativi2 &= " AND GIORNOLAV =  %DATA%"
            SQLGiustificativi2 &= " AND TIPOGIUST = 2"

            ' quando è stato fermato lo straordinario nella 3° fascia con Pausa straordinario
            Dim SQLGiustificativi3 As String = "SELECT COALESCE(SUM(ORE), 0) FROM dt_timbr_eff WHERE" &
                                            " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND" &
                                            " (STATO IS NULL OR STATO = '')"
            SQLGiustificativi3 &= " AND DIPENDENTE = '%DIPENDENTE%'"
            SQLGiustificativi3 &= " AND DATA = %DATA%"
            SQLGiustificativi3 &= " AND TIPOSFORO IN (3)"
            SQLGiustificativi3 &= " AND KGIUSTIF = 0" ' 29380 come gi1

            Dim SQLGiustificativi4 As String = "SELECT MAX(CAST(ALERT AS DECIMAL(1,0))) AS ALERT FROM dt_timbr_eff WHERE" &
                                         " (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND" &
                                         " (STATO IS NULL OR STATO = '')"
            SQLGiustificativi4 &= " AND DIPENDENTE = '%DIPENDENTE%'"
            SQLGiustificativi4 &= " AND DATA = %DATA%"
            SQLGiustificativi4 &= " AND USAXCALCOLO = 1"   ' 29245


            ' Main source of the loop: worked hours summed for each employee, day and shift code,
            ' using only rows flagged USAXCALCOLO = 1.
            SQL = "SELECT DIPENDENTE, DATA, SUM(ORE) AS ORE, CODTURNO, MAX(OSSERVAZIONI) AS OSSERVAZIONI FROM dt_timbr_eff"
            SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"

            ' A blank employee leaves this filter out, so every employee of the company in the
            ' range is recapped.
            If (Dipendente & "").Trim <> "" Then
                SQL &= " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"
            End If

            ' Only overrun types 0 and 2 count as worked hours here; type 3 rows are summed
            ' separately by SQLGiustificativi3 and subtracted as Abbuono.
            SQL &= " AND TIPOSFORO IN (0, 2)"
            SQL &= " AND DATA >= " & DataInizio.ToString("yyyyMMdd")
            SQL &= " AND DATA <= " & DataFine.ToString("yyyyMMdd")
            SQL &= " AND USAXCALCOLO = 1"
            ' Grouping by CODTURNO means a day with two shift codes yields two rows, which is why
            ' days are tracked in dicDipendentiChiusureSet.
            SQL &= " GROUP BY DIPENDENTE, DATA, CODTURNO"

            OdbcSQLC = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
            OdbcSQLDA = New OdbcDataAdapter(OdbcSQLC)
            DT = New DataTable()
            OdbcSQLDA.Fill(DT)
            dicRecap = DT.Rows.GetEnumerator()

            Dim trovatoNotaRicalcolo As Boolean = False

            ' With no notes table from the caller, notes are loaded day by day inside the loop and
            ' the final pass over unmatched notes is skipped; with a table, that table is used as
            ' given.
            If HashNoteRicalcolo Is Nothing Then
                trovatoNotaRicalcolo = True
            End If

            Dim DipendenteRowOld As String = ""
            Dim DataRecap As Integer = 0

            ' Maps each trimmed employee code to an ArrayList of the integer yyyyMMdd days already
            ' recapped, so later shift rows of the same day can be detected and note-only days can
            ' be found.
            Dim dicDipendentiChiusureSet As New Hashtable '27832
            Dim dtHRfirme As New DataTable
            Dim RowDipendenteFirma As IEnumerator = Nothing

            ' Cache of employee HR data, keyed by the trimmed employee code, so that
            ' PrelevaAnagraficaDatiHR runs once per employee and not once per row.
            Dim dati As Hashtable = New Hashtable
            Dim dd As DatiHrDipendente = New DatiHrDipendente

            While dicRecap.MoveNext
                ' Fill appends to the table, so it is cleared on each row to keep KGIUSTIF values
                ' from earlier days out of TimbFirmate.
                dtHRfirme.Clear()

                If dati.ContainsKey((dicRecap.Current("DIPENDENTE") & "").Trim) Then
                    dd = dati.Item((dicRecap.Current("DIPENDENTE") & "").Trim)
                Else
                    ' Employee and shift lookups use the separate DBDataRead connection, not the
                    ' transaction; an empty Codice is treated as a failed lookup.
                    dd = PrelevaAnagraficaDatiHR(DBDataRead, (dicRecap.Current("DIPENDENTE") & "").Trim)

                    If (dd.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaDatiHR_" & (dicRecap.Current("DIPENDENTE") & "").Trim)
                    End If
                    dati.Add((dicRecap.Current("DIPENDENTE") & "").Trim, dd)
                End If

                DataRecap = dicRecap.Current("DATA")
                ' Rows outside employment are skipped entirely. With hire date 20230301 and end 0
                ' (still employed), day 20230228 is skipped and 20240101 is processed. Skipped
                ' days are also not recorded as recapped.
                If DataRecap >= dd.DataInserimentoAzienda AndAlso (dd.DataFineRapporto = 0 OrElse DataRecap <= dd.DataFineRapporto) Then

                    ' Cerco i KGiustif per vedere se avevano Giustificati parziale


                    SQL = "SELECT DISTINCT KGIUSTIF FROM dt_timbr_eff"
                    SQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
                    SQL &= " AND DIPENDENTE = '" & Utility.ValidateString((dicRecap.Current("DIPENDENTE") & "").Trim, CType(4, TelnoVan.TelnoVan.MatchType)) & "'"
                    SQL &= " AND TIPOSFORO IN (0, 2)"
                    SQL &= " AND DATA = " & dicRecap.Current("DATA")
                    SQL &= " AND USAXCALCOLO = 1" ' 29245

                    OdbcSQLC = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                    OdbcSQLDA = New OdbcDataAdapter(OdbcSQLC)


                    ' Collects the distinct justification keys of the day's punches. TimbFirmate
                    ' becomes a comma-joined list such as "0,12,15", or "" when no rows come back.
                    OdbcSQLDA.Fill(dtHRfirme)
                    RowDipendenteFirma = dtHRfirme.Rows.GetEnumerator()
                    TimbFirmate = ""

                    While RowDipendenteFirma.MoveNext
                        TimbFirmate &= RowDipendenteFirma.Current("KGIUSTIF") & ","
                    End While

                    If TimbFirmate.EndsWith(",") Then
                        TimbFirmate = TimbFirmate.TrimEnd(","c)
                    End If

                    ' DataWork is used for the notes lookup and for the year, month and
                    ' week-of-year columns of the recap row; an unparsable DATA aborts the whole
                    ' recap.
                    If Not DateTime.TryParseExact((dicRecap.Current("DATA") & "").Trim,
                                                                    "yyyyMMdd",
                                                                    New System.Globalization.DateTimeFormatInfo,
                                                                    System.Globalization.DateTimeStyles.None,
                                                                    DataWork) Then
                        Throw New Exception("er_Data_" & (dicRecap.Current("DATA") & "").Trim)
                    End If

                    ' Shifts are cached by code in ChiuseSettimana. A blank code gets a fresh
                    ' Turno, whose OreTeoriche then feeds Differenza.
                    If (dicRecap.Current("CODTURNO") & "").Trim <> "" Then
                        If ChiuseSettimana.ContainsKey((dicRecap.Current("CODTURNO") & "").Trim) Then
                            TurnoLetto = ChiuseSettimana((dicRecap.Current("CODTURNO") & "").Trim)
                        Else

                            TurnoLetto = RecuperaTurno(DBDataRead, (dicRecap.Current("CODTURNO") & "").Trim, False)

                            If (TurnoLetto.Codice & "").Trim = "" Then
                                Throw New Exception("er_RecuperaTurno_" & (dicRecap.Current("CODTURNO") & "").Trim)
                            End If
                            ChiuseSettimana.Add((dicRecap.Current("CODTURNO") & "").Trim, TurnoLetto)

                        End If
                    Else
                        TurnoLetto = New Turno
                    End If

                    If trovatoNotaRicalcolo Then
                        ' The hash is replaced for each row with the notes of that single day and
                        ' employee, so the lookup below always sees the current day.
                        HashNoteRicalcolo = RiempiHashNoteRicalcolo(DBData, DBDataTran, DataWork, DataWork, (dicRecap.Current("DIPENDENTE") & "").Trim) 'lancio dopo perchè uso la stessa hash
                        If HashNoteRicalcolo Is Nothing Then
                            Throw New Exception("er_RiempiHashNoteRicalcolo_" & DataWork & "_" & Dipendente)
                        End If
                    End If

                    If Not dicDipendentiChiusureSet.ContainsKey((dicRecap.Current("DIPENDENTE") & "").Trim) Then
                        dicDipendentiChiusureSet.Add((dicRecap.Current("DIPENDENTE") & "").Trim, New ArrayList)
                    End If

                    ' True when an earlier shift row of the same employee and day was already recapped.
                    Dim giornoGiaCalcolato As Boolean = dicDipendentiChiusureSet((dicRecap.Current("DIPENDENTE") & "").Trim).Contains(DataRecap)
                    If Not giornoGiaCalcolato Then
                        dicDipendentiChiusureSet((dicRecap.Current("DIPENDENTE") & "").Trim).Add(DataRecap)
                    End If

                    DipendenteRowOld = ""
                    ' Keys are looked up as the integer day. DipendenteRowOld carries the existing
                    ' note text into the new recap row, or "" when there is none.
                    If HashNoteRicalcolo.ContainsKey(DataRecap) Then
                        DipendenteRowOld = (HashNoteRicalcolo(DataRecap) & "").Trim
                    End If

                    SQL = SQLGiustificativi0.Replace("%DIPENDENTE%", Utility.ValidateString((dicRecap.Current("DIPENDENTE") & "").Trim, CType(4, TelnoVan.TelnoVan.MatchType))).Replace("%DATA%", DataRecap)

                    OdbcSQLC = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                    ' Sum of hours recorded while not at work (RISULTATO 3, no justification, no
                    ' alert).
                    OreReperibilita = CDbl(OdbcSQLC.ExecuteScalar)

                    SQL = SQLGiustificativi1.Replace("%DIPENDENTE%", Utility.ValidateString((dicRecap.Current("DIPENDENTE") & "").Trim, CType(4, TelnoVan.TelnoVan.MatchType))).Replace("%DATA%", DataRecap)


                    OdbcSQLC = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                    GiorniStraord = CDbl(OdbcSQLC.ExecuteScalar)

                    ' vl_giustif stores minutes, so each sum is converted to hours: 90 minutes
                    ' becomes 1.5.
                    GiorniStraord /= 60.0
                    SQL = SQLGiustificativi1a.Replace("%DIPENDENTE%", Utility.ValidateString((dicRecap.Current("DIPENDENTE") & "").Trim, CType(4, TelnoVan.TelnoVan.MatchType))).Replace("%DATA%", DataRecap)


                    OdbcSQLC = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                    OreStraoreIpn01 = CDbl(OdbcSQLC.ExecuteScalar)

                    OreStraoreIpn01 /= 60.0
                    SQL = SQLGiustificativi2.Replace("%DIPENDENTE%", Utility.ValidateString((dicRecap.Current("DIPENDENTE") & "").Trim, CType(4, TelnoVan.TelnoVan.MatchType))).Replace("%DATA%", DataRecap)


                    OdbcSQLC = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                    GiustePaga = CDbl(OdbcSQLC.ExecuteScalar)

                    GiustePaga /= 60.0

                    SQL = SQLGiustificativi3.Replace("%DIPENDENTE%", Utility.ValidateString((dicRecap.Current("DIPENDENTE") & "").Trim, CType(4, TelnoVan.TelnoVan.MatchType))).Replace("%DATA%", DataRecap)

                    OdbcSQLC = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                    ' Type 3 overrun hours are scaled by 8.0 before being subtracted in
                    ' Differenza.
                    Abbuono = CDbl(OdbcSQLC.ExecuteScalar * 8.0)

                    SQL = SQLGiustificativi4.Replace("%DIPENDENTE%", Utility.ValidateString((dicRecap.Current("DIPENDENTE") & "").Trim, CType(4, TelnoVan.TelnoVan.MatchType))).Replace("%DATA%", DataRecap)

                    OdbcSQLC = New Odbc.OdbcCommand(SQL, DBData, DBDataTran)
                    ' The highest ALERT flag of the day is passed both to the recap row and to
                    ' AggiornaAlertOrariGiorno.
                    HRFirmate = CBool(OdbcSQLC.ExecuteScalar)

                    ' The per-day sums belong to the first shift row of the day only.
                    If giornoGiaCalcolato Then
                        OreReperibilita = 0
                        GiorniStraord = 0
                        OreStraoreIpn01 = 0
                        GiustePaga = 0
                        Abbuono = 0
                    End If

                    ' ORE is the summed hours of this employee, day and shift group only.
                    OreLavorate = CDbl(dicRecap.Current("ORE"))

                    If PARAMETRO_MIN > 0 Then
                        ' Rounds down to whole PARAMETRO_MIN-minute blocks. With 7.9 h and 15 min,
                        ' 474 min / 15 = 31.6, which floors to 31, giving 465 min or 7.75 h; 0 or
                        ' less keeps the raw hours.
                        OreLavorate = Math.Floor(OreLavorate * 60.0 / PARAMETRO_MIN) * PARAMETRO_MIN / 60.0
                    End If

                    ' Shortfall against the theoretical shift hours. Example: 8 - (7.75 - 0.5 +
                    ' 0.25 - 0) = 0.5; a negative value means more time than the shift.
                    Differenza = TurnoLetto.OreTeoriche - (OreLavorate - GiorniStraord + GiustePaga - Abbuono)
                    ' The ABBUONO pauses are subtracted only after Differenza is computed, so they
                    ' lower the stored worked hours but not the shortfall.
                    OreLavorate -= OreStraoreIpn01

                    ' OreStraorIpn2 and OreReperibilita3 are never assigned in this function, so
                    ' they are written as 0.
                    If Not InserisciTimbraturaRecap(DBData, DBDataTran, (dicRecap.Current("DIPENDENTE") & "").Trim, DataRecap, TurnoLetto.OreTeoriche, OreReperibilita, OreLavorate, TimbFirmate, HRFirmate, (dicRecap.Current("OSSERVAZIONI") & "").Trim, OreStraorIpn2, OreReperibilita3, GiorniStraord, GiustePaga, Differenza,
                 DataWork.Year, DataWork.Month, Utility.WeekOfYear(DataWork), DipendenteRowOld) Then



                        Throw New Exception("er_InserisciTimbraturaRecap_" & (dicRecap.Current("DIPENDENTE") & "").Trim & "_" & DataWork.ToString("yyyyMMdd"))
                    End If

                    ' Pushes the day's alert state and Differenza back onto the day's punch data,
                    ' within the same transaction.
                    If Not AggiornaAlertOrariGiorno(DBData, DBDataTran, (dicRecap.Current("DIPENDENTE") & "").Trim, DataWork, HRFirmate, Differenza) Then
                        Throw New Exception("er_AggiornaAlertOrariGiorno_" & (dicRecap.Current("DIPENDENTE") & "").Trim & "_" & DataWork)
                    End If
                End If

            End While

            Dim DataWorkload As DateTime = DateTime.MinValue

            ' The note-only pass runs only when the caller supplied the notes table.
            If Not trovatoNotaRicalcolo Then

                If Not HashNoteRicalcolo Is Nothing AndAlso HashNoteRicalcolo.Count > 0 Then
                    Dim dicNote As IDictionaryEnumerator = HashNoteRicalcolo.GetEnumerator

                    While dicNote.MoveNext
                        Dim nota As DictionaryEntry = dicNote.Current

                        ' Uses the Dipendente argument, not the row employee. It acts only if that
                        ' employee had at least one recapped day, and inserts a row for each note
                        ' whose day is not in that employee's list.
                        If dicDipendentiChiusureSet.ContainsKey((Dipendente & "").Trim) AndAlso Not dicDipendentiChiusureSet((Dipendente & "").Trim).Contains(nota.Key) Then
                            ' Note keys must be yyyyMMdd text here. The inserted row has zero
                            ' hours, no justifications and no alert, and carries just the note.
                            DataWorkload = DateTime.ParseExact(nota.Key,
                                                                  "yyyyMMdd",
                                                                  New System.Globalization.DateTimeFormatInfo)
                            ' Qui analizza tutte le note che non ha trovato nel processo recap, ovvero giorni che non avevano timbrature
                            'ma dove è stato inserito nota o ferie o qualsiasi altra cosa senza timbrature

                            If Not InserisciTimbraturaRecap(DBData, DBDataTran, (Dipendente & "").Trim, nota.Key, 0, 0, 0, "", False, "", 0, 0, 0, 0, 0,
                DataWorkload.Year, DataWorkload.Month, Utility.WeekOfYear(DataWorkload), nota.Value) Then
                                Throw New Exception("er_InserisciTimbraturaRecap_" & Dipendente & "_" & DataWorkload)
                            End If

                        End If
                    End While
                End If
            End If

            Return True
        Catch ex As Exception
            ' The exception is logged with the current user and reported as False. DBDataTran is
            ' not rolled back here, so the caller decides what happens to the partial work.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
