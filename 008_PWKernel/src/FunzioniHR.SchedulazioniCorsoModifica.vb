' Writes and checks rows of dt_hr_dip_corsi_sched (the schedule slots of training courses) and the
' completion status in dt_hr_dip_corsi. Rows that share a CHIAVESCHED form one slot, and
' CHIAVECORSO ties each row to a course. CHIAVERISCHEDULAZIONE links a row to another row's
' CHIAVE, and a non-zero link keeps the row out of the overlap check. Most methods work on the
' caller's connection and transaction, inline integer keys and dot-formatted decimals, and bind
' most text as ODBC parameters. They report failure by logging and returning False, -1 or
' stResult.errore instead of throwing, and they never roll back themselves. The two overloads
' without a connection argument open their own connection and transaction, commit on success and
' roll back on failure.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniHR

#Region " Metodi per la gestione delle Schedulazioni relative ai Corsi di Formazione "

    ''' <summary>
    ''' Inserts one schedule row for a course and returns its new CHIAVE, or -1 after logging any
    ''' failure. The row is stamped with the session, user, program and company from Login and
    ''' starts with CHIAVERISCHEDULAZIONE = 0. Presence and certification are stored only when
    ''' Presente is non-zero, UtenteCert is non-empty and DataCert is not the default Date.
    ''' Otherwise the row is written as not present, with an empty certifier and a NULL
    ''' certification date.
    ''' </summary>
    Public Function InserisciSchedulazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                           ByVal ChiaveSchedulazione As Integer, ByVal ChiaveSessione As Integer, ByVal ChiaveCorso As Integer,
                                           ByVal Data As Integer, ByVal Inizio As Decimal, ByVal Fine As Decimal,
                                           ByVal Presente As PresenzaCorso, ByVal UtenteCert As String, ByVal DataCert As Date) As Integer
        Try

            Dim strSQL As String = "INSERT INTO dt_hr_dip_corsi_sched (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVESCHED, CHIAVESESSIONE, " _
                                                                    & "CHIAVECORSO, DATASCHED, INIZIO, FINE, PRESENTE, UTENTECERTIFICAZIONE, DATACERTIFICAZIONE, CHIAVERISCHEDULAZIONE) " _
                                                                    & "VALUES"
            strSQL += " (0, ?, '', CURRENT_TIMESTAMP, ?, ?, ?, '',"
            ' The next key is computed inside the INSERT as the highest CHIAVE plus one. COALESCE
            ' turns the NULL that MAX gives on an empty table into 1.
            strSQL += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_hr_dip_corsi_sched AS NEWK),"
            strSQL += " " & ChiaveSchedulazione & ","
            strSQL += " " & ChiaveSessione & ","
            strSQL += " " & ChiaveCorso & ","
            strSQL += " " & Data & ","
            ' Rounding to six places and swapping comma for dot keeps the literal valid SQL when
            ' the current culture uses a comma as decimal separator: 9.5 printed as "9,5" becomes
            ' 9.5.
            strSQL += " " & Math.Round(Inizio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            strSQL += " " & Math.Round(Fine, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' This condition must stay identical to the one guarding the extra parameter below,
            ' because ODBC "?" placeholders are bound by position. The four Login values fill the
            ' first four, and UtenteCert fills a fifth only when it is emitted here.
            If Presente <> 0 AndAlso UtenteCert <> "" AndAlso DataCert <> Nothing Then
                strSQL += " " & Presente & ","
                strSQL += " ?,"
                strSQL += " " & Utility.SQL_InsDateTime(DataCert) & ","
            Else
                strSQL += " 0,'',NULL,"
            End If
            strSQL += "0)"

            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Binding order follows the placeholder order in the VALUES list: USERINUSE, PWUTENTE,
            ' PWPROGRAMMA, DITTA. Login values that are Nothing are sent as empty strings.
            DBCommand.Parameters.AddWithValue("?", If(Login.SessionID, ""))
            DBCommand.Parameters.AddWithValue("?", If(Login.Utente, ""))
            DBCommand.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            DBCommand.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            If Presente <> 0 AndAlso UtenteCert <> "" AndAlso DataCert <> Nothing Then
                DBCommand.Parameters.AddWithValue("?", UtenteCert)
            End If
            Dim intResult As Integer = DBCommand.ExecuteNonQuery

            ' Anything other than exactly one inserted row is treated as a failure and ends in -1.
            If intResult <> 1 Then
                Throw New Exception("er_InserisciSchedulazioneCorso_DatiPresenza_" & ChiaveCorso)
            Else
                Dim ChiaveRecord As Integer = 0
                ' The new key is read back as the highest CHIAVE carrying this session ID in
                ' USERINUSE. Running on the same transaction lets the query see the row just
                ' inserted.
                strSQL = "SELECT MAX(CHIAVE) FROM dt_hr_dip_corsi_sched" _
                       & " WHERE USERINUSE = ?"
                DBCommand = New OdbcCommand(strSQL, DBdata, DBdataTran)
                DBCommand.Parameters.AddWithValue("?", If(Login.SessionID, ""))
                ChiaveRecord = DBCommand.ExecuteScalar
                Return ChiaveRecord
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Moves every row of slot ChiaveSched, meaning all its participants, to the new date and
    ''' times. It then calls RipristinaAvvisiPassatiCorsoDipendente for each course key that
    ''' RecuperaListaChiaviCorsiDaChiaveSched returns. Updating no rows still counts as success.
    ''' Only a negative count or a failing course makes it return False, and undoing the update is
    ''' left to whoever owns the transaction.
    ''' </summary>
    Public Function ModificaSchedulazioneGenerale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                  ByVal ChiaveSched As Integer, ByVal Data As Integer, ByVal Inizio As Decimal, ByVal Fine As Decimal) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_hr_dip_corsi_sched SET"
            strSQL += " PWDATA = CURRENT_TIMESTAMP,"
            strSQL += " DATASCHED = " & Data & ","
            strSQL += " INIZIO = " & Math.Round(Inizio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            strSQL += " FINE = " & Math.Round(Fine, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            strSQL += " WHERE CHIAVESCHED = " & ChiaveSched

            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim iRetVal As Integer = DBCommand.ExecuteNonQuery
            If iRetVal < 0 Then
                Throw New Exception("er_ModificaSchedulazioneGenerale_" & ChiaveSched)
            Else
                Dim ListaCorsiDip As String = Me.RecuperaListaChiaviCorsiDaChiaveSched(DBdata, DBdataTran, ChiaveSched)
                Dim arrChiaviCorsi() As String = ListaCorsiDip.Split(",")

                For Each ChiaveCorso As String In arrChiaviCorsi
                    ' The comma-separated list can hold empty entries, for example from a trailing
                    ' comma; those are skipped rather than passed on as course keys.
                    If ChiaveCorso = "" Then
                        Continue For
                    End If
                    If Not Me.RipristinaAvvisiPassatiCorsoDipendente(DBdata, DBdataTran, ChiaveCorso) Then
                        Throw New Exception("er_RipristinaAvvisiPassatiCorsoDipendente " & ChiaveCorso)
                    End If
                Next
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Detaches the courses in ListaCorsiDip from slot ChiaveSched by moving their rows to
    ''' NuovaChiaveSched with the new date and times, while rows of other courses keep the old slot.
    ''' The same course list then drives RipristinaAvvisiPassatiCorsoDipendente entry by entry, and
    ''' any failure returns False.
    ''' </summary>
    Public Function ModificaSchedulazioneGruppoDipendenti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                          ByVal ChiaveSched As Integer, ByVal NuovaChiaveSched As Integer, ByVal ListaCorsiDip As String,
                                                          ByVal Data As Integer, ByVal Inizio As Decimal, ByVal Fine As Decimal) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_hr_dip_corsi_sched SET"
            strSQL += " PWDATA = CURRENT_TIMESTAMP,"
            strSQL += " DATASCHED = " & Data & ","
            strSQL += " INIZIO = " & Math.Round(Inizio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            strSQL += " FINE = " & Math.Round(Fine, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            strSQL += " CHIAVESCHED = " & NuovaChiaveSched
            strSQL += " WHERE CHIAVESCHED = " & ChiaveSched
            ' The list is rebuilt by ComponiListaChiaviCorsi, so only parsed integers reach the IN
            ' clause. A non-numeric entry throws there and the method returns False.
            strSQL += " AND CHIAVECORSO IN (" & ComponiListaChiaviCorsi(ListaCorsiDip) & ")"

            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim iRetVal As Integer = DBCommand.ExecuteNonQuery
            If iRetVal < 0 Then
                Throw New Exception("er_ModificaSchedulazioneGenerale_" & ChiaveSched)
            Else
                ' The caller's list is split here as given, not the normalised one, so each
                ' non-empty entry is passed on as written.
                Dim arrChiaviCorsi() As String = ListaCorsiDip.Split(",")

                For Each ChiaveCorso As String In arrChiaviCorsi
                    If ChiaveCorso = "" Then
                        Continue For
                    End If
                    If Not Me.RipristinaAvvisiPassatiCorsoDipendente(DBdata, DBdataTran, ChiaveCorso) Then
                        Throw New Exception("er_RipristinaAvvisiPassatiCorsoDipendente " & ChiaveCorso)
                    End If
                Next
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reassigns every schedule row of course ChiaveOld to ChiaveNew. A course with no rows still
    ''' returns True; only a negative row count counts as failure.
    ''' </summary>
    Public Function ModificaChiaveCorsoSchedulazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                     ByVal ChiaveOld As Integer, ByVal ChiaveNew As Integer) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_hr_dip_corsi_sched SET"
            strSQL += " PWDATA = CURRENT_TIMESTAMP,"
            strSQL += " CHIAVECORSO = " & ChiaveNew
            strSQL += " WHERE CHIAVECORSO = " & ChiaveOld

            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)

            Dim iRetVal As Integer = DBCommand.ExecuteNonQuery
            If iRetVal < 0 Then
                Throw New Exception("er_ModificaChiaveCorsoSchedulazione_" & ChiaveOld)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores on row Chiave the key it is linked to through CHIAVERISCHEDULAZIONE; exactly one row
    ''' must change, or the method returns False. EsisteSchedulazioneSovrapposta counts only rows
    ''' whose link is 0, so a linked row drops out of the overlap check.
    ''' </summary>
    Public Function InserisciChiaveSchedulazioneOrigine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                        ByVal Chiave As Integer, ByVal ChiaveSchedulazione As Integer) As Boolean
        Try

            Dim strSQL As String = "UPDATE dt_hr_dip_corsi_sched SET"
            strSQL += " PWDATA = CURRENT_TIMESTAMP,"
            strSQL += " CHIAVERISCHEDULAZIONE = " & ChiaveSchedulazione
            strSQL += " WHERE CHIAVE = " & Chiave

            Dim DBCommand As New OdbcCommand(strSQL, DBData, DBDataTran)

            Dim intResult As Integer = DBCommand.ExecuteNonQuery

            If intResult <> 1 Then
                Throw New Exception("er_InserisciChiaveSchedulazioneOrigine_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets the CHIAVERISCHEDULAZIONE link of row Chiave to 0, which brings the row back into the
    ''' overlap check. Like the setter, it requires exactly one updated row.
    ''' </summary>
    Public Function RimuoviChiaveSchedulazioneOrigine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                      ByVal Chiave As Integer) As Boolean
        Try

            Dim strSQL As String = "UPDATE dt_hr_dip_corsi_sched SET"
            strSQL += " PWDATA = CURRENT_TIMESTAMP,"
            strSQL += " CHIAVERISCHEDULAZIONE = 0"
            strSQL += " WHERE CHIAVE = " & Chiave

            Dim DBCommand As New OdbcCommand(strSQL, DBData, DBDataTran)

            Dim intResult As Integer = DBCommand.ExecuteNonQuery

            If intResult <> 1 Then
                Throw New Exception("er_RimuoviChiaveSchedulazioneOrigine_" & Chiave)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row of slot ChiaveSchedulazione. Before that, it clears the link of any row
    ''' that points at one of those rows through CHIAVERISCHEDULAZIONE, so no surviving row keeps a
    ''' link to a deleted key. Both the outer query and the subquery look only at rows of the
    ''' current company or with no company.
    ''' </summary>
    Public Function EliminaSchedulazioneGenerale(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                 ByVal ChiaveSchedulazione As Integer) As Boolean
        Try
            Dim strSQL As String = "SELECT CHIAVE FROM dt_hr_dip_corsi_sched"
            ' The company code is inlined with single quotes doubled, so an apostrophe in it does
            ' not end the SQL string literal.
            strSQL += " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            strSQL += " AND CHIAVERISCHEDULAZIONE IN (SELECT CHIAVE FROM dt_hr_dip_corsi_sched"
            strSQL += " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Replace(Login.Azienda, "'", "''") & "')"
            strSQL += " AND CHIAVESCHED = " & ChiaveSchedulazione & ")"

            ' Without a transaction the enumerator is opened on the bare connection. A Nothing
            ' result is treated as a failed query.
            Dim MyEnumerator As IEnumerator = If(DBDataTran Is Nothing,
                                                 Utility.GetIEnumerator(DBData, strSQL),
                                                 Utility.GetIEnumerator(DBData, DBDataTran, strSQL))
            If MyEnumerator Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & strSQL)
            End If

            While MyEnumerator.MoveNext()
                ' Linked rows are released one at a time, and each release demands exactly one
                ' updated row. The first failure therefore aborts before anything is deleted.
                If Not RimuoviChiaveSchedulazioneOrigine(DBData, DBDataTran, MyEnumerator.Current("CHIAVE")) Then
                    Throw New Exception("er_RimuoviChiaveSchedulazioneOrigine_" & MyEnumerator.Current("CHIAVE"))
                End If
            End While

            Dim srcFilter As New Specialized.StringCollection
            srcFilter.Add("CHIAVESCHED = " & ChiaveSchedulazione)

            ' Only a negative result from DeleteRecord is a failure, so deleting zero rows of an
            ' unknown slot still returns True.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_corsi_sched", srcFilter, True) < 0 Then
                Throw New Exception("er_EliminaSchedulazioneGenerale_" & ChiaveSchedulazione)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes only the rows of slot ChiaveSchedulazione that belong to the listed courses, leaving
    ''' the other participants in place. Unlike EliminaSchedulazioneGenerale, it does not clear
    ''' CHIAVERISCHEDULAZIONE links that point at the removed rows.
    ''' </summary>
    Public Function EliminaSchedulazioneGruppoDipendenti(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                         ByVal ChiaveSchedulazione As Integer, ByVal CorsiDipendenti As String) As Boolean
        Try
            Dim srcFilter As New Specialized.StringCollection
            srcFilter.Add("CHIAVESCHED = " & ChiaveSchedulazione)
            srcFilter.Add("CHIAVECORSO IN (" & ComponiListaChiaviCorsi(CorsiDipendenti) & ")")

            If Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_corsi_sched", srcFilter, True) < 0 Then
                Throw New Exception("er_EliminaSchedulazioneGruppoDipendenti_" & ChiaveSchedulazione)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Normalises a comma-separated list of course keys for an SQL IN clause. Blank entries are
    ''' dropped, and each remaining entry is trimmed, parsed as an integer with the invariant
    ''' culture and written back. For example " 12, ,7," gives "12,7", and Nothing gives an empty
    ''' string. A non-numeric entry throws FormatException, which the calling methods catch and turn
    ''' into False.
    ''' </summary>
    Private Function ComponiListaChiaviCorsi(ByVal Lista As String) As String
        Dim Chiavi As New List(Of String)
        For Each Elemento As String In If(Lista, "").Split(","c)
            If Elemento.Trim = "" Then Continue For
            Chiavi.Add(Integer.Parse(Elemento.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", Chiavi)
    End Function

    ''' <summary>
    ''' Deletes a single schedule row in a transaction of its own on the company database named by
    ''' Login.DBAziendaString. It commits on success and rolls back and returns False on any
    ''' failure.
    ''' </summary>
    Public Function EliminaSchedulazione(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not EliminaSchedulazione(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaSchedulazione_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            Try
                ' Errors from closing the connection are swallowed so they cannot replace the
                ' result already being returned.
                If DBData.State <> ConnectionState.Closed Then DBData.Close()
            Catch
            End Try
        End Try
    End Function

    Public Function EliminaSchedulazione(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                         ByVal Chiave As Integer) As Boolean
        Try
            Dim srcFilter As New Specialized.StringCollection
            srcFilter.Add("CHIAVE = " & Chiave)
            ' A negative error code or more than one deleted row is treated as a failure. A key
            ' that matches nothing returns True.
            Dim RigheEliminate As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_corsi_sched", srcFilter, True)
            If RigheEliminate > 1 OrElse RigheEliminate < 0 Then
                Throw New Exception("er_EliminaSchedulazione_" & Chiave)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Widens DataInizio and DataFine to the earliest and latest schedule date of session
    ''' ChiaveSessione. A value of 0 counts as unset and is replaced by the first date seen, while a
    ''' non-zero value passed in takes part in the comparison. Example: from 0 and 0 with dates 5, 3
    ''' and 8, both become 5; then 3 lowers the start and 8 raises the end, giving 3 and 8. Errors
    ''' are only logged, and the outputs keep whatever values were reached.
    ''' </summary>
    Public Sub CalcolaDateInizioFineCorso(ByRef DBdata As Odbc.OdbcConnection,
                                          ByRef DataInizio As Integer, ByRef DataFine As Integer,
                                          ByVal ChiaveAnag As Integer, ByVal ChiaveSessione As Integer)
        Try
            Dim ListaSchedulazioni As List(Of SchedulazioneCorso) = Me.RecuperaListaSchedulazioni(DBdata, ChiaveSessione, 0, -1)

            For Each Schedulazione As SchedulazioneCorso In ListaSchedulazioni
                If Schedulazione.Data < DataInizio OrElse DataInizio = 0 Then DataInizio = Schedulazione.Data
                If Schedulazione.Data > DataFine OrElse DataFine = 0 Then DataFine = Schedulazione.Data
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same earliest/latest calculation as CalcolaDateInizioFineCorso, but over the rows
    ''' of the single course ChiaveCorso, with 0 again meaning an unset bound. Errors are only
    ''' logged.
    ''' </summary>
    Public Sub CalcolaDateInizioFineCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection,
                                                    ByRef DataInizio As Integer, ByRef DataFine As Integer,
                                                    ByVal ChiaveCorso As Integer)
        Try
            Dim ListaSchedulazioni As List(Of SchedulazioneCorso) = Me.RecuperaListaSchedulazioni(DBdata, 0, 0, ChiaveCorso)

            For Each Schedulazione As SchedulazioneCorso In ListaSchedulazioni
                If Schedulazione.Data < DataInizio OrElse DataInizio = 0 Then DataInizio = Schedulazione.Data
                If Schedulazione.Data > DataFine OrElse DataFine = 0 Then DataFine = Schedulazione.Data
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sets attendance on one schedule row. A zero Presenza clears the certification, writing an
    ''' empty certifier and a NULL date. Any other value certifies the row with the current user and
    ''' the database's current timestamp. Exactly one row must be updated, or the method returns
    ''' False.
    ''' </summary>
    Public Function ImpostaPresenza(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                    ByVal Chiave As Integer, ByVal Presenza As PresenzaCorso) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_hr_dip_corsi_sched SET"
            strSQL += " PWDATA = CURRENT_TIMESTAMP,"
            strSQL += " PRESENTE = " & Presenza & ","
            strSQL += " UTENTECERTIFICAZIONE = ?,"
            strSQL += " DATACERTIFICAZIONE = " & If(Presenza = 0, "NULL", "CURRENT_TIMESTAMP")
            strSQL += " WHERE CHIAVE = " & Chiave

            Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' When Presenza is zero, or no user is logged in, the certifier parameter is an empty
            ' string.
            DBCommand.Parameters.AddWithValue("?", If(Presenza = 0 OrElse Login.Utente Is Nothing, "", Login.Utente))
            Dim intResult As Integer = DBCommand.ExecuteNonQuery

            If intResult <> 1 Then
                Throw New Exception("er_ImpostaPresenza_" & Chiave & " " & Presenza.ToString)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region " Metodi per la certificazione e/o recupero dello stato di completamento di un Corso di Formazione "

    ''' <summary>
    ''' Recomputes the completion status of course ChiaveCorso from its total duration and effective
    ''' hours. It writes the status to dt_hr_dip_corsi only when it differs from the stored one, so
    ''' an unchanged status issues no UPDATE and leaves PWDATA alone. A course that cannot be loaded
    ''' (key 0 or less) returns False.
    ''' </summary>
    Public Function ImpostaCompletamentoCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCorso As Integer) As Boolean
        Try

            Dim Corso As CorsoDipendente = Me.RecuperaCorsoDipendente(DBdata, DBdataTran, ChiaveCorso)
            If Corso.Chiave <= 0 Then
                Throw New Exception("er_RecuperaCorsoDipendente_" & ChiaveCorso)
            End If

            Dim strSQL As String = ""
            Dim Completato As CompletamentoCorso = CompletamentoCorso.NonCompletato
            ' With a total duration of 8: 8 or more effective hours gives Completato, 3 gives
            ' InCorso, and 0 keeps NonCompletato. A duration of 0 or less always yields
            ' NonCompletato, even for a course stored as completed.
            If Corso.DurataTotale > 0 Then
                If Corso.TotaleOreEffettive >= Corso.DurataTotale Then
                    Completato = CompletamentoCorso.Completato
                ElseIf Corso.TotaleOreEffettive > 0 Then
                    Completato = CompletamentoCorso.InCorso
                End If
            End If

            strSQL = "UPDATE dt_hr_dip_corsi SET"
            strSQL += " PWDATA = CURRENT_TIMESTAMP,"
            strSQL += " COMPLETATO = " & Completato
            strSQL += " WHERE CHIAVE = " & Corso.Chiave

            If Corso.Completato <> Completato Then
                Dim DBCommand As New OdbcCommand(strSQL, DBdata, DBdataTran)

                Dim intResult As Integer = DBCommand.ExecuteNonQuery

                If intResult <> 1 Then
                    Throw New Exception("er_ImpostaCompletamentoCorsoDipendente_" & ChiaveCorso & "_" & Completato.ToString)
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region " Metodi per il controllo delle schedulazioni sovrapposte "

    ''' <summary>
    ''' Tells whether session ChiaveSessione has a personalised slot by comparing two counts, both
    ''' ignoring rows with CHIAVECORSO 0: distinct courses in the session and rows in slot
    ''' ChiaveSched. Equal counts give errFalse and different counts give errTrue. For example,
    ''' courses 10, 11 and 12 in the session and a slot holding only 10 and 11 give 3 against 2, so
    ''' errTrue. Query errors give errore.
    ''' </summary>
    Public Function EsisteSchedulazionePersonalizzata(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                                ByVal ChiaveSessione As Integer, ByVal ChiaveSched As Integer) As stResult
        Try
            Dim strSQL = "SELECT CASE WHEN"
            strSQL += " COUNT(DISTINCT CHIAVECORSO) = "
            strSQL += " (SELECT COUNT(b.CHIAVESCHED) FROM dt_hr_dip_corsi_sched AS b WHERE b.CHIAVESESSIONE = " & ChiaveSessione & " AND b.CHIAVECORSO <> 0 AND b.CHIAVESCHED = " & ChiaveSched & ")"
            strSQL += "   THEN 'false' ELSE 'true' END FROM dt_hr_dip_corsi_sched"
            strSQL += " WHERE CHIAVESESSIONE = " & ChiaveSessione & " AND CHIAVECORSO <> 0"

            Dim DBCommand As OdbcCommand
            ' The transaction is attached only when the caller has one, so the check can also run
            ' on a bare connection.
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim strResult As String = DBCommand.ExecuteScalar

            If strResult = "true" Then Return stResult.errTrue

            Return stResult.errFalse

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        End Try

    End Function

    ''' <summary>
    ''' Runs the overlap check below in a transaction of its own, committed on success. An errore
    ''' result is raised as an exception, so the transaction is rolled back and errore is returned.
    ''' </summary>
    Public Function EsisteSchedulazioneSovrapposta(ByVal Dipendente As String, ByVal ChiaveSchedulazione As Integer) As stResult
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim esito As stResult = EsisteSchedulazioneSovrapposta(DBData, DBDataTran, Dipendente, ChiaveSchedulazione)
            If esito = stResult.errore Then
                Throw New Exception("er_EsisteSchedulazioneSovrapposta_" & Dipendente & "_" & ChiaveSchedulazione)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return esito
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether another slot has a row, for one of the employee's not-yet-completed courses,
    ''' on the same day as schedule row Chiave with an overlapping time range. Rows with a non-zero
    ''' CHIAVERISCHEDULAZIONE and rows of other companies are ignored. The result is errTrue,
    ''' errFalse, or errore on any failure.
    ''' </summary>
    Public Function EsisteSchedulazioneSovrapposta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                   ByVal Dipendente As String, ByVal Chiave As Integer) As stResult
        Try
            Dim ListaCorsiDipendente As String = ""
            Dim ListaCorsi As List(Of CorsoDipendente) = RecuperaListaCorsiDipendente(DBdata, DBdataTran, Dipendente, 0)
            For Each Corso As CorsoDipendente In ListaCorsi
                If Corso.Completato <> CompletamentoCorso.Completato Then
                    ListaCorsiDipendente &= Corso.Chiave & ","
                End If
            Next
            ListaCorsiDipendente = ListaCorsiDipendente.TrimEnd(",")

            ' The schedule row is loaded before the empty-list test, so a missing row yields
            ' errore even when the employee has no open course.
            Dim Schedulazione As SchedulazioneCorso = RecuperaSchedulazioneCorso(DBdata, DBdataTran, Chiave)
            If Schedulazione.Chiave <= 0 Then
                Throw New Exception("er_RecuperaSchedulazioneCorso_" & Chiave)
            End If

            ' With no courses left to check there can be no overlap.
            If ListaCorsiDipendente = "" Then
                Return stResult.errFalse
            End If

            Dim ValIniz As String = Math.Round(Schedulazione.Inizio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            Dim ValFine As String = Math.Round(Schedulazione.Fine, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")

            Dim strSQL As String = "SELECT COUNT(*) FROM dt_hr_dip_corsi_sched"
            strSQL += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)"
            ' Rows of the slot being checked are excluded, so the schedule is never compared with
            ' itself or its own group.
            strSQL += " AND CHIAVESCHED <> " & Schedulazione.ChiaveSchedulazione
            strSQL += " AND CHIAVECORSO IN (" & ListaCorsiDipendente & ")"
            strSQL += " AND DATASCHED = " & Schedulazione.Data
            ' Time ranges are compared strictly, so slots that only touch do not clash. 9–11
            ' against 10.5–12 overlaps because 9 < 12 and 11 > 10.5, while 9–10 against 10–11 does
            ' not because 10 > 10 is false.
            strSQL += " AND (" & ValIniz & " < FINE AND " & ValFine & " > INIZIO)"
            strSQL += " AND CHIAVERISCHEDULAZIONE = 0"

            Dim DBCommand As OdbcCommand
            If DBdataTran Is Nothing Then
                DBCommand = New Odbc.OdbcCommand(strSQL, DBdata)
            Else
                DBCommand = New Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            DBCommand.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            Dim Result As String = DBCommand.ExecuteScalar
            ' The COUNT value from ExecuteScalar is stored as a string and converted with CDbl;
            ' any positive count reports an overlap.
            If CDbl(Result) > 0 Then
                Return stResult.errTrue
            Else
                Return stResult.errFalse
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errore
        End Try
    End Function

#End Region

End Class
