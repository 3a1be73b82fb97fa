' Reads, inserts, updates and deletes the daily work-hour rows in dt_timbr_listaore for one
' employee and one day, and decides whether an employee is expected to work on a given date. Most
' operations come in pairs. A public overload opens its own connection from Login.DBAziendaString,
' starts a transaction and calls the overload that takes an open connection and transaction. It
' commits only when that call returns True. The inner overload builds and runs the SQL, and on any
' exception it logs and returns False instead of throwing. Days are stored in DATA as yyyyMMdd
' integers, and the Login user, program and company fill the audit columns through positional ODBC
' parameters.
Imports PWKernel
Imports System.Data.Odbc
Imports System.IO
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.stResult
Imports System.Math

Namespace Global.PWKernel
    Partial Public Class FunzioniHR

        ''' <summary>
        ''' Counts the day's rows for the employee whose STATO is null or empty and whose DITTA is
        ''' null, empty or the current company. One or more rows gives oknoResult, zero gives
        ''' noResult, and an exception is logged and gives error. Giorno must already be the
        ''' yyyyMMdd integer that the insert writes to DATA, for example 20240315 for 15 March 2024.
        ''' </summary>
        Public Function ControllaPresenzaOrariGiorno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal Giorno As Integer) As TelnoVan.TelnoVan.stResult
            Try
                Dim Sql As String
                ' ODBC placeholders are positional, so this single '?' is bound to the first
                ' parameter added below; the "@DITTA" name plays no part in matching.
                Sql = "SELECT COUNT(*) FROM dt_timbr_listaore WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
                ''''''chiave primaria della tabella 
                Sql += " AND DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.NumericValue) & "'"
                ' Giorno goes into the SQL as a bare integer literal, matching the numeric DATA
                ' column.
                Sql += " AND DATA = " & CStr(Giorno)

                Dim command As OdbcCommand = Nothing
                ' When the caller has an open transaction on this connection, the command must be
                ' enlisted in it, so the three-argument constructor is used.
                If (DBDataTran Is Nothing) Then
                    command = New OdbcCommand(Sql, DBData)
                Else
                    command = New OdbcCommand(Sql, DBData, DBDataTran)
                End If
                command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

                ' ExecuteScalar returns an Object holding the count, which is compared with zero
                ' through VB's late conversion.
                If command.ExecuteScalar > 0 Then Return stResult.oknoResult

                Return stResult.noResult
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return stResult.error
            End Try
        End Function
        ''' <summary>
        ''' Self-contained insert: one connection and one transaction around the inner overload, so
        ''' the row is either committed whole or rolled back. It returns False on any failure; the
        ''' inner overload logs its own exception and this method logs again with its own message.
        ''' </summary>
        Public Function InserisciOrariGiorno(ByVal Dipendente As String,
                                       ByVal Data As DateTime,
                                       ByVal Entrata As DateTimeAvviso,
                                       ByVal InizioPausa As DateTimeAvviso,
                                       ByVal FinePausa As DateTimeAvviso,
                                       ByVal Uscita As DateTimeAvviso,
                                       ByVal ErrTimbr As ErrTimbr,
                                       ByVal Alert As Boolean,
                                       ByVal Osservazioni As String,
                                       ByVal OreAlert As Decimal) As Boolean

            Dim DBData As New OdbcConnection
            Dim DBDataTran As OdbcTransaction = Nothing

            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()

                DBDataTran = DBData.BeginTransaction

                If Not InserisciOrariGiorno(DBData, DBDataTran, Dipendente, Data, Entrata, InizioPausa, FinePausa, Uscita, ErrTimbr, Alert, Osservazioni, OreAlert) Then
                    ' Throwing here turns the inner False into the Catch path, which is where the
                    ' rollback happens.
                    Throw New Exception("er_InserisciOrariGiorno_" & Dipendente & "_" & Data)
                End If

                DBDataTran.Commit()
                DBData.Close()

                Return True

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                ' DBDataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
                ' only attempted once a transaction exists.
                If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
                Return False
            Finally
                ' On the success path the connection is already closed, so this only closes it
                ' after a failure.
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            End Try
        End Function
        ''' <summary>
        ''' Writes exactly one row. The lock columns are reset (INUSE 0, empty USERINUSE and
        ''' PRGINUSE), PWDATA takes the server timestamp, STATO is empty, and ANNO, MESE, SETT and
        ''' DATA are all derived from Data. Each of the four punches is stored as a time plus its
        ''' Avviso flag. The method returns True only if the database reports at least one inserted
        ''' row.
        ''' </summary>
        Public Function InserisciOrariGiorno(ByRef DBData As OdbcConnection,
                                       ByRef DBDataTran As OdbcTransaction,
                                       ByVal Dipendente As String,
                                       ByVal Data As DateTime,
                                       ByVal Entrata As DateTimeAvviso,
                                       ByVal InizioPausa As DateTimeAvviso,
                                       ByVal FinePausa As DateTimeAvviso,
                                       ByVal Uscita As DateTimeAvviso,
                                       ByVal ErrTimbr As ErrTimbr,
                                       ByVal Alert As Boolean,
                                       ByVal Osservazioni As String,
                                       ByVal OreAlert As Decimal) As Boolean
            Try
                ' ''''operazione di inserimento

                Dim Sql As String
                Sql = "INSERT INTO dt_timbr_listaore(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, DIPENDENTE, ANNO, MESE, SETT, DATA, ENTRATA, AVVISOENTRATA, INIZIOPAUSA, AVVISOINIZIOPAUSA, FINEPAUSA, AVVISOFINEPAUSA, USCITA, AVVISOUSCITA, ERRTIMBR, ALERT, OSSERVAZIONI, OREALERT) VALUES"
                ' The three '?' placeholders bind in order to PWUTENTE, PWPROGRAMMA and DITTA, so
                ' the parameters must be added in exactly that order.
                Sql += "(0, '', '', CURRENT_TIMESTAMP, ?, ?, ?,'',"
                Sql += "'" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.NumericValue) & "',"
                ' Example: Data = 15 March 2024 gives ANNO 2024, MESE 3, SETT from
                ' Utility.WeekOfYear and DATA 20240315, which is the same key that the other
                ' methods search on.
                Sql += CStr(Data.Year) & "," & CStr(Data.Month) & "," & CStr(Utility.WeekOfYear(Data)) & "," & Data.ToString("yyyyMMdd") & ","
                ' In VB, comparing a DateTime with Nothing compares it with DateTime.MinValue, so
                ' an unset punch is written as SQL NULL rather than as a date.
                Sql += If(Entrata.DataOra = Nothing, "NULL", Utility.SQL_InsDateTime(Entrata.DataOra)) & ","
                Sql += CStr(Utility.Convert_BooleanToInt(Entrata.Avviso)) & ","
                Sql += If(InizioPausa.DataOra = Nothing, "NULL", Utility.SQL_InsDateTime(InizioPausa.DataOra)) & ","
                Sql += CStr(Utility.Convert_BooleanToInt(InizioPausa.Avviso)) & ","
                Sql += If(FinePausa.DataOra = Nothing, "NULL", Utility.SQL_InsDateTime(FinePausa.DataOra)) & ","
                Sql += CStr(Utility.Convert_BooleanToInt(FinePausa.Avviso)) & ","
                Sql += If(Uscita.DataOra = Nothing, "NULL", Utility.SQL_InsDateTime(Uscita.DataOra)) & ","
                Sql += CStr(Utility.Convert_BooleanToInt(Uscita.Avviso)) & ","
                Sql += CStr(ErrTimbr) & "," & CStr(Utility.Convert_BooleanToInt(Alert)) & ","
                Sql += "'" & Utility.ValidateString((Osservazioni & "").Trim, TelnoVan.TelnoVan.MatchType.NumericValue) & "',"
                ' OreAlert is rounded to six decimals with midpoints going away from zero. Any
                ' comma is then turned into a dot, so a culture with a decimal comma still
                ' produces a valid SQL number. For example, 1.2345675 becomes "1,234568" under
                ' such a culture and is written as 1.234568.
                Sql &= Math.Round(OreAlert, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                Sql += ")"


                Dim command As OdbcCommand = New OdbcCommand(Sql, DBData, DBDataTran)
                command.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                command.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                command.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

                ' Zero affected rows is treated as failure; the exception text carries only the
                ' employee and date for the log.
                If command.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciOrariGiorno_" & Dipendente & "_" & Data)

                Return True

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Self-contained version of the alert update, with the same open, transaction,
        ''' commit-or-rollback pattern as the insert wrapper.
        ''' </summary>
        Public Function AggiornaAlertOrariGiorno(ByVal Dipendente As String,
                                       ByVal Data As DateTime,
                                       ByVal Alert As Boolean,
                                       ByVal OreAlert As Decimal) As Boolean

            Dim DBData As New OdbcConnection
            Dim DBDataTran As OdbcTransaction = Nothing

            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()

                DBDataTran = DBData.BeginTransaction

                If Not AggiornaAlertOrariGiorno(DBData, DBDataTran, Dipendente, Data, Alert, OreAlert) Then
                    Throw New Exception("er_AggiornaAlertOrariGiorno_" & Dipendente & "_" & Data)
                End If

                DBDataTran.Commit()
                DBData.Close()

                Return True

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
                Return False
            Finally
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            End Try
        End Function
        ''' <summary>
        ''' Sets ALERT and OREALERT and refreshes the audit columns on the employee's row for that
        ''' day. It matches only on DIPENDENTE and DATA. Because a result of zero rows counts as
        ''' failure, the row must already exist.
        ''' </summary>
        Public Function AggiornaAlertOrariGiorno(ByRef DBData As OdbcConnection,
                                       ByRef DBDataTran As OdbcTransaction,
                                       ByVal Dipendente As String,
                                       ByVal Data As DateTime,
                                       ByVal Alert As Boolean,
                                       ByVal OreAlert As Decimal) As Boolean
            Try
                ' ''''operazione di aggiornamento

                Dim Sql As String
                Sql = "UPDATE dt_timbr_listaore SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
                Sql += " ALERT = " & CStr(Utility.Convert_BooleanToInt(Alert)) & ","
                ' Same six-decimal rounding and dot separator as the insert, so the stored value
                ' is identical for the same input.
                Sql += " OREALERT = " & Math.Round(OreAlert, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                ''''''chiave primaria della tabella 
                Sql += " WHERE DIPENDENTE = '" & Utility.ValidateString((Dipendente & "").Trim, TelnoVan.TelnoVan.MatchType.NumericValue) & "'"
                Sql += " AND DATA = " & Data.ToString("yyyyMMdd")

                Dim Command As New OdbcCommand(Sql, DBData, DBDataTran)
                Command.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                Command.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                ' The two '?' placeholders bind in order to PWUTENTE and PWPROGRAMMA.
                If Command.ExecuteNonQuery <= 0 Then Throw New Exception("er_AggiornaAlertOrariGiorno_" & Dipendente & "_" & Data)

                Return True

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Self-contained delete, using the same transaction pattern as the insert and update
        ''' wrappers.
        ''' </summary>
        Public Function EliminaOrariGiorno(ByVal Dipendente As String, ByVal Data As DateTime) As Boolean
            Dim DBData As New OdbcConnection
            Dim DBDataTran As OdbcTransaction = Nothing

            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()

                DBDataTran = DBData.BeginTransaction

                If Not EliminaOrariGiorno(DBData, DBDataTran, Dipendente, Data) Then
                    Throw New Exception("er_EliminaOrariGiorno_" & Dipendente & "_" & Data)
                End If

                DBDataTran.Commit()
                DBData.Close()

                Return True

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
                Return False
            Finally
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            End Try
        End Function
        ''' <summary>
        ''' Deletes the employee's row for one day by passing the DIPENDENTE and DATA conditions to
        ''' Utility.DeleteRecord within the caller's transaction.
        ''' </summary>
        Public Function EliminaOrariGiorno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Dipendente As String, ByVal Data As DateTime) As Boolean
            Try
                ' ''''operazione di cancellazione
                Dim sSQLWhere As New Collections.Specialized.StringCollection

                ''''''chiave primaria
                sSQLWhere.Add("DIPENDENTE = '" & Utility.ValidateString(Dipendente.Trim & "", TelnoVan.TelnoVan.MatchType.NumericValue) & "'")
                sSQLWhere.Add("DATA = " & Data.ToString("yyyyMMdd"))

                ' A result above one, or the error value -1, counts as failure. Zero deleted rows
                ' still returns True, so deleting a day that has no row succeeds.
                Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_listaore", sSQLWhere)
                If Righe > 1 OrElse Righe < 0 Then
                    Throw New Exception("er_EliminaOrariGiorno_" & Dipendente & "_" & Data)
                End If

                Return True

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Opens a connection without a transaction and delegates the check. An error result is
        ''' turned into an exception only so that it is logged under this method's name; the method
        ''' then still returns error. noResult and oknoResult are returned unchanged.
        ''' </summary>
        Public Function VerificaPresenzaDipendente(ByVal Dipendente As String,
                                              ByVal Data As DateTime) As TelnoVan.TelnoVan.stResult

            Dim DBData As New OdbcConnection
            Dim DBDataTran As OdbcTransaction = Nothing

            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()

                Dim Result = VerificaPresenzaDipendente(DBData, DBDataTran, Dipendente, Data)

                If Result = stResult.error Then
                    Throw New Exception("er_VerificaPresenzaDipendente_" & Dipendente & "_" & Data)
                End If

                DBData.Close()

                Return Result
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return stResult.error
            Finally
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            End Try
        End Function
        ''' <summary>
        ''' Convenience overload for callers that hold an open connection but no transaction; it
        ''' passes Nothing as the transaction.
        ''' </summary>
        Public Function VerificaPresenzaDipendente(ByRef DBData As OdbcConnection,
                                              ByVal Dipendente As String,
                                              ByVal Data As DateTime) As TelnoVan.TelnoVan.stResult
            Try
                Return VerificaPresenzaDipendente(DBData, Nothing, Dipendente, Data)
            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return stResult.error
            End Try
        End Function
        ''' <summary>
        ''' Decides whether the day counts as a workday. It returns error when the access-control
        ''' record has no employee code. It returns noResult when there is no shift code for the
        ''' day, when the day falls in a holiday or leave period, or when the recorded or computed
        ''' absence hours equal the theoretical hours. In every other case it returns oknoResult.
        ''' </summary>
        Public Function VerificaPresenzaDipendente(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                              ByVal Dipendente As String,
                                              ByVal Data As DateTime) As TelnoVan.TelnoVan.stResult

            Try
                ' Example: 15 March 2024 gives NumData = 20240315, the key used for the calendar,
                ' recap and justification lookups.
                Dim NumData As Integer = CInt(Data.ToString("yyyyMMdd"))

                Dim DatiControlloAccessi As DatiControlloAccessi = RecuperaDatiControlloAccesso(DBData, DBDataTran, Dipendente)

                If (DatiControlloAccessi.CodDipendente & "").Trim = "" Then
                    Throw New Exception("er_RecuperaDatiControlloAccesso_" & Dipendente)
                End If

                ' The shift calendar is looked up with the team and employee code from the
                ' access-control record rather than with the Dipendente string that was passed in.
                Dim CalendarioTurno As CalendarioTurni = RecuperaCalendarioTurno(DBData, DBDataTran, Data.Year, NumData, DatiControlloAccessi.Squadra, DatiControlloAccessi.CodDipendente)

                If (CalendarioTurno.CodiceTurno & "").Trim = "" Then Return stResult.noResult


                ' Start and end dates are both Data, so the table covers only this day; Nothing
                ' signals a failed lookup, while any entry means a non-working day.
                Dim HashFestiviFerie As Hashtable = RecuperaHashFestFerieTraDate(DBData, DBDataTran, DatiControlloAccessi.Squadra, DatiControlloAccessi.CodDipendente, Data, Data, True)

                If HashFestiviFerie Is Nothing Then
                    Throw New Exception("er_RecuperaHashFestFerieTraDate_" & DatiControlloAccessi.Squadra & "_" & DatiControlloAccessi.CodDipendente & "_" & Data)
                ElseIf HashFestiviFerie.Count > 0 Then
                    'giorno non lavorativo per contratto
                    Return stResult.noResult
                Else
                    ' An existing daily recap takes precedence over recomputing. When the recap's
                    ' theoretical hours differ from its justified absence hours, execution falls
                    ' through to oknoResult.
                    Dim TimbrRecap As TimbrRecap = RecuperaTimbrRecap(DBData, DBDataTran, DatiControlloAccessi.CodDipendente, NumData)
                    If (TimbrRecap.Dipendente & "").Trim <> "" Then
                        If TimbrRecap.OreTeoriche = TimbrRecap.OreGiustAssenza Then
                            Return stResult.noResult
                        End If
                    Else
                        Dim Turno As Turno = RecuperaTurno(DBData, (CalendarioTurno.CodiceTurno & "").Trim)
                        If (Turno.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaTurno_" & (CalendarioTurno.CodiceTurno & "").Trim)

                        Dim ListaGiustificativi As ArrayList = RecuperaListaGiustificativiGiorno(DBData, DBDataTran, DatiControlloAccessi.CodDipendente, NumData, False, True, OrigineGiustif.Nessuno, True, TipoGiust.Assenze, False, False, "DATAINIZIO")
                        If ListaGiustificativi Is Nothing Then _
                            Throw New Exception("er_RecuperaListaGiustificativiGiorno_" & DatiControlloAccessi.CodDipendente & "_" & NumData)
                        ' Sums the ValiditaMM of the day's absence justifications, in minutes.
                        Dim OreGiustificativoAssenza As Decimal = 0 'minuti
                        For Each Giustificativo As Giustificativo In ListaGiustificativi
                            OreGiustificativoAssenza += Giustificativo.ValiditaMM
                        Next

                        ' Example: two justifications of 240 minutes give 480 / 60 = 8 hours. If
                        ' the shift's OreTeoriche is also 8, the day is a full absence and returns
                        ' noResult. A single 240-minute justification gives 4 hours, which does
                        ' not match, so the employee counts as present. The test is exact
                        ' equality, so any mismatch, above or below, also counts as present.
                        OreGiustificativoAssenza = OreGiustificativoAssenza / 60 'da minuti a ore

                        If Turno.OreTeoriche = OreGiustificativoAssenza Then
                            'giorno non lavorativo per turno
                            Return stResult.noResult
                        End If


                    End If
                End If

                Return stResult.oknoResult

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                Return stResult.error
            End Try
        End Function
        ''' <summary>
        ''' Opens two connections to the company database: DBData carries the transaction that is
        ''' committed or rolled back here, and DBWork stays outside it. The optional DataOraInizio
        ''' defaults to Nothing and is passed through unchanged.
        ''' </summary>
        Public Function ImpostaOrariTrasferta(ByVal Giorno As Integer,
                                    ByVal Dipendente As String,
                                    ByVal CodTurno As String,
                                    ByVal OreLav As Decimal,
                                    ByVal Osservazioni As String,
                                    ByVal PARAMETRO_MIN As Decimal,
                                    ByVal DizGiust As Dictionary(Of FunzioniHR.TipoGiust, Dictionary(Of String, Decimal)),
                                    Optional ByVal DataOraInizio As Date = Nothing) As Boolean
            Dim DBData As New OdbcConnection
            ' DBWork never joins DBDataTran, so the rollback at the failure path does not undo
            ' anything written through this connection.
            Dim DBWork As New OdbcConnection
            Dim DBDataTran As OdbcTransaction = Nothing

            Try
                DBData.ConnectionString = Login.DBAziendaString
                DBData.Open()

                DBWork.ConnectionString = Login.DBAziendaString
                DBWork.Open()

                DBDataTran = DBData.BeginTransaction

                If Not ImpostaOrariTrasferta(DBData, DBDataTran, DBWork,
                                             Giorno, Dipendente, CodTurno, OreLav,
                                             Osservazioni, PARAMETRO_MIN, DizGiust, DataOraInizio) Then
                    Throw New Exception("er_ImpostaOrariTrasferta_" & Giorno & "_" & Dipendente)
                End If

                DBDataTran.Commit()
                DBData.Close()
                DBWork.Close()

                Return True

            Catch ex As Exception
                Call Utility.LogRecord(ex, Login.Utente)
                If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
                Return False
            Finally
                ' Both connections are closed here on every failure path; on success they were
                ' already closed before returning.
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
                If DBWork.State <> ConnectionState.Closed Then DBWork.Close()
            End Try
        End Function

    End Class

End Namespace
