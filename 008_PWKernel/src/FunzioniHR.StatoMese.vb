' Reads and writes HR data for FunzioniHR: it turns approved permission requests into
' justification records, finds the managers who take part in a request, keeps employee-to-group
' links, and reads the per-month rows of dt_timbr_mesi. Each public overload without a connection
' opens its own connection from Login.DBAziendaString, adds a transaction when it writes, and
' passes the work to the overload that takes a connection and transaction. Every method logs
' exceptions through Utility.LogRecord and returns False or Nothing instead of throwing. Month
' rows decide which part of a request's date range can still be written. A month counts when it
' has no row or is marked Closed.Aperto.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Imports TelnoVan
Imports Siberix.ReportWriter

Imports Ionic.Zip
Imports System.Web.UI.WebControls


Partial Public Class FunzioniHR

#Region "Richieste"

    ''' <summary>
    ''' Turns a stored permission request into a justification marked Approvata with origin
    ''' RichiestePermessi, keeping only the dates that fall in usable months. The request is read
    ''' through DBData/DBDataTran, while the month check runs on DBDataRead with no transaction. The
    ''' method returns True even when no usable month exists and nothing is inserted.
    ''' </summary>
    Public Function InserisciGiustificativoDaRichiestaPermesso(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim DatiComleti As RichiestaPermesso = RecuperaRichiestaPermesso(DBData, DBDataTran, Chiave)
            ' A key of zero or less means the request was not found, so the method fails before
            ' anything is written.
            If DatiComleti.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiestaPermesso_" & Chiave)

            Dim HashMesi As New Hashtable
            Dim StatoMese As StatoMese = Nothing
            Dim NotaMese As String = ""

            Dim DateSelezionate As DateTime = DatiComleti.DataInizio.Date
            Dim DataInizioUtilizzabile As DateTime = Nothing
            Dim DataFineUtilizzabile As DateTime = Nothing

            ' Only the date parts go in, so the usable range runs from the start of a day to the
            ' start of a day. If no month in the range is usable, both outputs stay at
            ' DateTime.MinValue.
            If Not CalcolaDateUtilizzabiliDaStatiMesi(DBDataRead, Nothing, DatiComleti.DataInizio.Date, DatiComleti.DataFine.Date, DataInizioUtilizzabile, DataFineUtilizzabile) Then Throw New Exception("er_CalcolaDateUtilizzabiliDaStatiMesi_" & DatiComleti.DataInizio.Date & "_" & DatiComleti.DataFine.Date)

            Dim OraInizio As TimeSpan = TimeSpan.MinValue
            Dim OraFine As TimeSpan = TimeSpan.MinValue
            Dim Minuti As Integer = 0
            ' Whole-day requests keep TimeSpan.MinValue times and zero minutes. Otherwise only
            ' hour and minute are kept, so a request from 09:30 to 11:00 gives 90 minutes.
            If Not DatiComleti.GiornataIntera Then
                OraInizio = New TimeSpan(DatiComleti.DataInizio.Hour, DatiComleti.DataInizio.Minute, 0)
                OraFine = New TimeSpan(DatiComleti.DataFine.Hour, DatiComleti.DataFine.Minute, 0)
                Minuti = CInt(OraFine.Subtract(OraInizio).TotalMinutes)
            End If
            ' Comparing with Nothing means comparing with DateTime.MinValue, the value left when
            ' no usable month was found. In that case the insert is skipped.
            If DateTime.Compare(DataInizioUtilizzabile, Nothing) <> 0 AndAlso Date.Compare(DataFineUtilizzabile, Nothing) <> 0 Then
                If Not InserisciNuovoGiustificativoDaCalendario(DBData, DBDataTran, DBDataRead, DatiComleti.Dipendente, DatiComleti.CodGiustif, DataInizioUtilizzabile, DataFineUtilizzabile, OraInizio, OraFine, Minuti, DatiComleti.Nota, Approvazione.Approvata, DatiComleti.UserApprovazione, DatiComleti.DataApprovazione, OrigineGiustif.RichiestePermessi) Then Throw New Exception("er_InserisciNuovoGiustificativoDaCalendario")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the user codes of everyone who must be involved in a request from Dipendente.
    ''' ResponsabileAttualeRichiesta is the manager who currently holds the request. Everyone up the
    ''' chain to that manager is added, and above that manager each one is filtered by
    ''' LivelloCoinvolgimentoRichieste. Returns Nothing on any failure, and an empty list when no
    ''' one maps to a user.
    ''' </summary>
    Private Function CalcolaResponsabiliCoinvoltiSuRichiesta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal ResponsabileAttualeRichiesta As String) As List(Of String)
        Try
            Dim Responsabili As New List(Of String)
            Dim DatiDip As DatiHrDipendente = PrelevaAnagraficaDatiHR(DBData, DBDataTran, Dipendente)
            If DatiDip.Codice.IsEmpty Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & Dipendente)

            ' A production department, when set, adds its fixed list first. The list is
            ' comma-separated and empty entries are dropped, so "A,,B," gives A and B.
            If DatiDip.RepartoProd.IsNotEmpty Then
                Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
                Dim DatiReparto As FunzioniAnagrafiche.RepartoProduzione = FunzioniAnagrafiche.RecuperaRepartoProduzione(DBData, DBDataTran, DatiDip.RepartoProd)
                If DatiReparto.Codice.IsEmpty Then Throw New Exception("er_RecuperaRepartoProduzione_" & DatiDip.RepartoProd)
                If DatiReparto.DipendentiSempreCoinvolti.Split(","c).Where(Function(d As String) d.IsNotEmpty).Count > 0 Then Responsabili.AddRange(DatiReparto.DipendentiSempreCoinvolti.Split(","c).Where(Function(d As String) d.IsNotEmpty))
            End If

            ' The employee's own fixed list is added after the department's. Entries already
            ' present are not checked for, so a code can appear twice.
            If DatiDip.DipendentiSempreCoinvolti.Split(","c).Where(Function(d As String) d.IsNotEmpty).Count > 0 Then Responsabili.AddRange(DatiDip.DipendentiSempreCoinvolti.Split(","c).Where(Function(d As String) d.IsNotEmpty))

            ' The direct manager is added here only when that manager is not the current holder.
            ' DatiDip then moves to that manager, so the walk below starts one step higher.
            ' Otherwise it starts from the employee, and the current holder is added in the first
            ' pass of the loop.
            If DatiDip.Responsabile.IsNotEmpty AndAlso DatiDip.Responsabile <> ResponsabileAttualeRichiesta Then
                DatiDip = PrelevaAnagraficaDatiHR(DBData, DBDataTran, DatiDip.Responsabile)
                If DatiDip.Codice.IsEmpty Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & DatiDip.Responsabile)
                Responsabili.Add(DatiDip.Codice)
            End If

            ' LivelloProgressivo counts the steps above the current holder that were counted for
            ' involvement. Levels of zero are not counted.
            Dim TrovatoResponsabileAttuale As Boolean = False
            Dim LivelloProgressivo As Integer = 0
            Do While DatiDip.Responsabile.IsNotEmpty
                ' The flag is set once the node being left is the current holder. So the holder
                ' itself is added, and only the managers above it go through the level rules.
                TrovatoResponsabileAttuale = TrovatoResponsabileAttuale OrElse DatiDip.Codice = ResponsabileAttualeRichiesta

                DatiDip = PrelevaAnagraficaDatiHR(DBData, DBDataTran, DatiDip.Responsabile)
                If DatiDip.Codice.IsEmpty Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & DatiDip.Responsabile)

                ' Before the holder is reached, every manager is added. After it, a level of -1
                ' always adds and still moves the counter. Example: the holder is followed by
                ' levels 1, 2 and 0. The counter goes to 1 and then 2, so the first two managers
                ' are added and the level-0 one is skipped.
                If Not TrovatoResponsabileAttuale OrElse DatiDip.LivelloCoinvolgimentoRichieste = -1 Then
                    Responsabili.Add(DatiDip.Codice)
                    If TrovatoResponsabileAttuale Then LivelloProgressivo += 1
                Else
                    If TrovatoResponsabileAttuale AndAlso DatiDip.LivelloCoinvolgimentoRichieste <> 0 Then
                        LivelloProgressivo += 1
                        ' A manager is added when its level is at least its distance above the
                        ' holder. A level of 1 is enough only for the first manager that is
                        ' counted.
                        If DatiDip.LivelloCoinvolgimentoRichieste >= LivelloProgressivo Then
                            Responsabili.Add(DatiDip.Codice)
                        End If
                    End If
                End If
            Loop

            ' Each employee code is turned into the first web user linked to that employee. Codes
            ' with no linked user are dropped without error, but a Nothing result stops the whole
            ' method.
            Dim CodiciResponsabiliEffettivi As New List(Of String)
            If Responsabili.Count > 0 Then
                Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
                Dim DatiUtenti As ArrayList = Nothing
                Dim DatoUtente As New FunzioniPegasoWeb.StrutturaUtente
                For Each DatoPerCheck As String In Responsabili
                    If DatoPerCheck.IsEmpty Then Continue For
                    DatiUtenti = FunzioniPegasoWeb.RecuperaUtenteDaElementoCollegato(DatoPerCheck, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
                    If DatiUtenti Is Nothing Then Throw New Exception("er_RecuperaUtenteDaElementoCollegato_" & DatoPerCheck)
                    If DatiUtenti.Count > 0 Then
                        DatoUtente = DatiUtenti(0)
                        CodiciResponsabiliEffettivi.Add(DatoUtente.Codice)
                    End If
                Next
            End If

            Return CodiciResponsabiliEffettivi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


#Region "Associazione Dipendenti - Gruppi"

    ''' <summary>
    ''' Adds one employee-to-group link in its own transaction, which is committed only if the row
    ''' was inserted.
    ''' </summary>
    Public Function InserisciAssociazione(CodiceDipendente As String, CodiceGruppo As String)
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()
            ' The transaction is created before the insert and kept in DBDataTran, so the catch
            ' block can roll it back.
            DBDataTran = DBData.BeginTransaction

            If Not InserisciAssociazione(DBData, DBDataTran, CodiceDipendente, CodiceGruppo) Then Throw New Exception("er_InserisciAssociazione_" & CodiceDipendente & "_" & CodiceGruppo)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row with audit columns filled from Login and blank INUSE/STATO values. Both
    ''' codes are trimmed, passed through Utility.ValidateString with the
    ''' AlphaNumeric_Underscore_Smaller_Bigger match, and treated as empty when Nothing.
    ''' </summary>
    Public Function InserisciAssociazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceDipendente As String, CodiceGruppo As String) As Boolean
        Try
            Dim CommandString As String = "INSERT INTO dt_accessi_dipendentigruppi(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CODICEDIPENDENTE, CODICEGRUPPO) VALUES"
            CommandString += " (0, '', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            CommandString += "'" & Utility.ValidateString(If(CodiceDipendente, "").Trim(), TelnoVan.TelnoVan.MatchType.AlphaNumeric_Underscore_Smaller_Bigger) & "',"
            CommandString += "'" & Utility.ValidateString(If(CodiceGruppo, "").Trim(), TelnoVan.TelnoVan.MatchType.AlphaNumeric_Underscore_Smaller_Bigger) & "')"
            Dim ODBCCmd As New OdbcCommand(CommandString, DBData, DBDataTran)
            ' Any affected-row count other than one is treated as a failure, so the wrapper rolls
            ' back.
            If ODBCCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciAssociazione_" & CodiceDipendente & "_" & CodiceGruppo)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes one employee-to-group link in its own transaction, and rolls back when the delete
    ''' does not succeed.
    ''' </summary>
    Public Function EliminaAssociazione(CodiceDipendente As String, CodiceGruppo As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaAssociazione(DBData, DBDataTran, CodiceDipendente, CodiceGruppo) Then Throw New Exception("er_EliminaAssociazione_" & CodiceDipendente & "_" & CodiceGruppo)

            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row that matches both codes, with single quotes doubled inside the literals. The
    ''' delete succeeds only when exactly one row is affected. No match, or several matches, returns
    ''' False.
    ''' </summary>
    Public Function EliminaAssociazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceDipendente As String, CodiceGruppo As String) As Boolean
        Try
            Dim Condition As New Specialized.StringCollection

            Condition.Add("CODICEDIPENDENTE='" & If(CodiceDipendente, "").Replace("'", "''") & "'")
            Condition.Add("CODICEGRUPPO='" & If(CodiceGruppo, "").Replace("'", "''") & "'")
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_accessi_dipendentigruppi", Condition, True) <> 1 Then Throw New Exception("er_EliminaAssociazione_" & CodiceDipendente)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Stati Mesi"

    ''' <summary>
    ''' Copies the row at the enumerator's current position into a StatoMese. The caller must
    ''' already have called MoveNext. The values are assigned late-bound, so a missing or mistyped
    ''' column ends in the catch and Nothing.
    ''' </summary>
    Private Function RiempiStrutturaStatoMese(ByVal RigheDati As IEnumerator) As StatoMese
        Try
            Dim DatiStatoMese As New StatoMese With {
                .PWUtente = RigheDati.Current("PWUTENTE"),
                .PWData = RigheDati.Current("PWDATA"),
                .Anno = RigheDati.Current("ANNO"),
                .Mese = RigheDati.Current("MESE"),
                .Closed = RigheDati.Current("CLOSED")
            }

            Return DatiStatoMese
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection, reads one month's row without a transaction, and closes the
    ''' connection.
    ''' </summary>
    Public Function RecuperaStatoMese(ByVal Anno As Integer, ByVal Mese As Integer) As StatoMese
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()

            Dim StatoMese As StatoMese = RecuperaStatoMese(DBData, Nothing, Anno, Mese)
            DBData.Close()

            Return StatoMese
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaStatoMese(ByRef DBData As OdbcConnection, ByVal Anno As Integer, ByVal Mese As Integer) As StatoMese
        Try
            RecuperaStatoMese = RecuperaStatoMese(DBData, Nothing, Anno, Mese)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the row for one year and month. It accepts rows for Login.Azienda or with a blank or
    ''' NULL DITTA, and only rows whose STATO is blank or NULL.
    ''' </summary>
    Public Function RecuperaStatoMese(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Mese As Integer) As StatoMese
        Try
            Dim CommandString = "SELECT * FROM dt_timbr_mesi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND ANNO = " & Anno & " AND MESE = " & Mese
            Dim RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, CommandString)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & CommandString)

            Dim DatiStatoMese As New StatoMese
            ' If several rows match, the last one returned wins. If none match, an empty StatoMese
            ' is returned instead of Nothing, so callers can tell "no row" from "error".
            Do While RigheDati.MoveNext
                DatiStatoMese = RiempiStrutturaStatoMese(RigheDati)
            Loop

            Return DatiStatoMese
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection and returns all month rows of one year keyed by month.
    ''' </summary>
    Public Function RecuperaHashMesi(ByVal Anno As Integer) As Hashtable
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()

            Dim Hash As Hashtable = RecuperaHashMesi(DBData, Nothing, Anno)
            DBData.Close()

            Return Hash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaHashMesi(ByRef DBData As OdbcConnection, ByVal Anno As Integer) As Hashtable
        Try
            RecuperaHashMesi = RecuperaHashMesi(DBData, Nothing, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same company and STATO filter as RecuperaStatoMese, but for a whole year.
    ''' </summary>
    Public Function RecuperaHashMesi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer) As Hashtable
        Try
            Dim CommandString = "SELECT * FROM dt_timbr_mesi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND ANNO = " & Anno
            Dim RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, CommandString)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & CommandString)

            Dim Hash As New Hashtable
            Do While RigheDati.MoveNext
                ' The key is the raw MESE value. A second row for the same month, for example one
                ' for the company and one with a blank DITTA, makes Hashtable.Add throw, so the
                ' method returns Nothing.
                Hash.Add(RigheDati.Current("MESE"), RiempiStrutturaStatoMese(RigheDati))
            Loop

            Return Hash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection and returns the month rows that overlap the given dates,
    ''' keyed by year-month number.
    ''' </summary>
    Public Function RecuperaStatiMesiTraDate(ByVal DataInizio As DateTime, ByVal DataFine As DateTime) As Dictionary(Of Integer, StatoMese)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()

            Dim Hash As Dictionary(Of Integer, StatoMese) = RecuperaStatiMesiTraDate(DBData, Nothing, DataInizio, DataFine)
            DBData.Close()

            Return Hash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function RecuperaStatiMesiTraDate(ByRef DBData As OdbcConnection, ByVal DataInizio As DateTime, ByVal DataFine As DateTime) As Dictionary(Of Integer, StatoMese)
        Try
            RecuperaStatiMesiTraDate = RecuperaStatiMesiTraDate(DBData, Nothing, DataInizio, DataFine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaStatiMesiTraDate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataInizio As DateTime, ByVal DataFine As DateTime) As Dictionary(Of Integer, StatoMese)
        Try
            ' PERIODO pads ANNO to 4 digits and MESE to 2, so month 3 of a year Y becomes Y
            ' followed by 03. The text compares in calendar order against the yyyyMM of each
            ' bound. Only the year and month of the dates matter, and both end months are
            ' included.
            Dim CommandString = "SELECT *, CONCAT(" & Utility.SQL_LPAD("ANNO", 4, "0") & ", " & Utility.SQL_LPAD("MESE", 2, "0") & ") AS PERIODO FROM dt_timbr_mesi WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND " &
                "CONCAT(" & Utility.SQL_LPAD("ANNO", 4, "0") & ", " & Utility.SQL_LPAD("MESE", 2, "0") & ") BETWEEN " & DataInizio.ToString("yyyyMM") & " AND " & DataFine.ToString("yyyyMM")
            Dim RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, CommandString)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & CommandString)

            Dim Hash As New Dictionary(Of Integer, StatoMese)
            Do While RigheDati.MoveNext
                ' The key is the padded period read as an integer, matching what
                ' CalcolaDateUtilizzabiliDaStatiMesi looks up. Two rows with the same period make
                ' Dictionary.Add throw, so the method returns Nothing.
                Hash.Add(Integer.Parse(RigheDati.Current("PERIODO")), RiempiStrutturaStatoMese(RigheDati))
            Loop

            Return Hash
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Narrows a date range to the span from the first usable month to the last usable one, and
    ''' clips that span to the original bounds. A month is usable when it has no row or is marked
    ''' Closed.Aperto. Closed months that lie between two usable months are not removed from the
    ''' span. When no month is usable, both outputs stay Nothing and the result is still True.
    ''' </summary>
    Public Function CalcolaDateUtilizzabiliDaStatiMesi(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal DataInizio As DateTime, ByVal DataFine As Date, ByRef NewDataInizio As DateTime, ByRef NewDataFine As DateTime) As Boolean
        Try
            Dim DateAperto As Dictionary(Of Integer, StatoMese) = RecuperaStatiMesiTraDate(DBData, DBDataTran, DataInizio, DataFine)
            If DateAperto Is Nothing Then Throw New Exception("er_RecuperaStatiMesiTraDate_" & DataInizio & "_" & DataFine)

            Dim Stato As New StatoMese

            ' Both bounds are moved to the first of their month, so the loop visits each calendar
            ' month touched by the range exactly once.
            Dim InizioMese As New Date(DataInizio.Year, DataInizio.Month, 1)
            Dim FineMese As New Date(DataFine.Year, DataFine.Month, 1)
            Dim CounterData As Date = InizioMese

            NewDataInizio = Nothing
            NewDataFine = Nothing
            Dim FirstDay As Integer = 0
            Dim LastDay As Integer = 0
            Do While CounterData <= FineMese
                Stato = Nothing
                DateAperto.TryGetValue(CInt(CounterData.ToString("yyyyMM")), Stato)
                ' A missing month leaves Stato with Anno 0 and counts as usable. A row counts only
                ' when its year matches the visited month and it is marked Closed.Aperto.
                If Stato.Anno = 0 OrElse (Stato.Anno = CounterData.Year AndAlso Stato.Closed = Closed.Aperto) Then
                    If FirstDay = 0 Then
                        ' FirstDay is set only by the first usable month. LastDay is overwritten
                        ' by every usable month, so it ends as the last one.
                        FirstDay = CInt(CounterData.ToString("yyyyMM01"))
                    End If
                    LastDay = CInt(CounterData.ToString("yyyyMM01"))
                End If
                CounterData = CounterData.AddMonths(1)
            Loop

            If FirstDay <> 0 OrElse LastDay <> 0 Then
                NewDataInizio = Date.ParseExact(CStr(FirstDay), "yyyyMMdd", Nothing) : NewDataFine = Date.ParseExact(CStr(LastDay), "yyyyMMdd", Nothing)
                ' The last usable month is stretched to its final day by adding a month and taking
                ' away a day, so a month starting on the 1st ends on the day before the next
                ' month's 1st.
                NewDataFine = NewDataFine.AddMonths(1).AddDays(-1)
                ' Worked case: the range runs from the 10th of month A to the 20th of month C, A
                ' is closed and B and C are open. The span is the 1st of B to the end of C, and
                ' clipping makes it the 1st of B to the 20th of C.
                NewDataInizio = If(DataInizio > NewDataInizio, DataInizio, NewDataInizio)
                NewDataFine = If(DataFine < NewDataFine, DataFine, NewDataFine)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection, fetches the month list through the overload that takes a
    ''' transaction, and closes the connection.
    ''' </summary>
    Public Function RecuperaListaMesiChiusiPerContoAnomalie() As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString() = Login.DBAziendaString
            DBData.Open()

            Dim VettoreMesi As ArrayList = RecuperaListaMesiChiusiPerContoAnomalie(DBData, Nothing)
            DBData.Close()

            Return VettoreMesi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes the given connection on with no transaction and returns Nothing if anything throws.
    ''' </summary>
    Public Function RecuperaListaMesiChiusiPerContoAnomalie(ByRef DBData As OdbcConnection) As ArrayList
        Try
            RecuperaListaMesiChiusiPerContoAnomalie = RecuperaListaMesiChiusiPerContoAnomalie(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
