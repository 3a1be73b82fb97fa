' Keeps employee course records in dt_hr_dip_corsi: it lists an employee's open courses, finds the
' course tied to a schedule session, and inserts, updates, cancels, restores and deletes course
' rows. Overloads that take no connection open one from Login.DBAziendaString, start a transaction
' for writes, delegate to the overload that takes connection and transaction, and commit or roll
' back by its result. The inner overloads build SQL by string concatenation and run inside the
' caller's transaction. Failures are caught and logged, and then reported as Nothing, 0 or False
' instead of being rethrown. Reads by company accept rows whose DITTA is empty, NULL or the
' current company, so unassigned rows are visible to every company.
Imports System.Data.Odbc
Imports System.Math
Imports System.Collections.Specialized
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR
#Region "Property"
#Region "private"
#End Region
#End Region

#Region "Corsi e Aggiornamento professionale Dipendente"


#Region "Funzioni Pubbliche"

    ''' <summary>
    ''' Returns the CHIAVE of each course of the given employee whose COMPLETATO is not 1. An empty
    ''' list means no matching rows, while Nothing means the query failed, so callers must tell the
    ''' two apart.
    ''' </summary>
    Public Function RecuperaListaCorsiDaDipendente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Dipendente As String) As List(Of Integer)
        Try
            Dim sSQL As String = "SELECT CHIAVE FROM dt_hr_dip_corsi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            ' Single quotes in the employee code are doubled so that the value stays inside its
            ' SQL string literal.
            sSQL += " AND CODDIPENDENTE = '" & Replace(Dipendente, "'", "''") & "'"
            ' Concatenating the integer produces "COMPLETATO <> 1". Under SQL comparison rules,
            ' rows whose COMPLETATO is NULL are also left out.
            sSQL += " AND COMPLETATO <> " & 1
            Dim DRIenum As IEnumerator(Of DataRow)
            ' With a transaction, the read goes through the caller's transaction and sees its
            ' uncommitted changes. Without one, it uses the plain connection.
            If DBdataTran Is Nothing Then
                DRIenum = Utility.GetIEnumerator(DBdata, sSQL)
            Else
                DRIenum = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)
            End If
            ' A missing enumerator is turned into an exception that carries the SQL text, so the
            ' log shows the failing query and the method returns Nothing.
            If DRIenum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            Dim riga As DataRow
            Dim Result As New List(Of Integer)
            While DRIenum.MoveNext()
                riga = DRIenum.Current
                ' CInt on a NULL CHIAVE would throw, and the whole call would then return Nothing
                ' instead of a partial list.
                Result.Add(CInt(riga("CHIAVE")))
            End While
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and delegates, passing Nothing as the
    ''' transaction. Any error is logged and gives Nothing.
    ''' </summary>
    Public Function RecuperaCorsoDipendenteDaSessione(ByVal Sessione As Integer) As CorsoDipendente
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaCorsoDipendenteDaSessione = RecuperaCorsoDipendenteDaSessione(DBData, Nothing, Sessione)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCorsoDipendenteDaSessione = Nothing
        Finally
            ' Closes the connection on the error path too, since the Close in the Try block is
            ' skipped when an exception is thrown.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction, delegating to the three-argument
    ''' overload.
    ''' </summary>
    Public Function RecuperaCorsoDipendenteDaSessione(ByRef DBdata As Odbc.OdbcConnection, ByVal Sessione As Integer) As CorsoDipendente
        Try
            RecuperaCorsoDipendenteDaSessione = RecuperaCorsoDipendenteDaSessione(DBdata, Nothing, Sessione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaCorsoDipendenteDaSessione = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The subquery takes the highest non-zero CHIAVECORSO among the schedule rows of the session.
    ''' For example, session 12 with rows for courses 0, 5 and 9 yields course 9. With no such rows,
    ''' MAX is NULL, CHIAVE = NULL matches nothing, and an empty CorsoDipendente is returned rather
    ''' than Nothing.
    ''' </summary>
    Public Function RecuperaCorsoDipendenteDaSessione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Sessione As Integer) As CorsoDipendente
        Try
            Dim sSQL As String = "SELECT * FROM dt_hr_dip_corsi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            sSQL += " AND CHIAVE = (SELECT MAX(CHIAVECORSO) FROM dt_hr_dip_corsi_sched WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            sSQL += "     AND CHIAVESESSIONE = " & Sessione
            sSQL += "     AND CHIAVECORSO <> 0)"
            Dim DRIenum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)
            If DRIenum Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)
            Dim Result As New CorsoDipendente
            Dim riga As DataRow
            While DRIenum.MoveNext()
                riga = DRIenum.Current
                ' Only the first row is mapped. Exit While stops after it, although CHIAVE = a
                ' single value should match at most one row.
                Result = RiempiStrutturaCorsoDipendente(riga)
                Exit While
            End While
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a course row and returns its new CHIAVE, or 0 on any failure. The new row starts
    ''' with INUSE 0, PRGINUSE and STATO empty, and USERINUSE set to the session id, which the key
    ''' lookup after the insert depends on.
    ''' </summary>
    Public Function InserisciCorsoDipendente(
                                             ByRef DBdata As OdbcConnection,
                                             ByRef DBdataTran As OdbcTransaction,
                                             ByVal CodiceDipendente As String,
                                             ByVal ChiaveAnagrafica As Integer,
                                             ByVal OggettoCorso As String,
                                             ByVal DataInizio As Integer,
                                             ByVal DataFine As Integer,
                                             ByVal EnteErogatore As Integer,
                                             ByVal ModalitaErogazione As String,
                                             ByVal ModalitaFinanziamento As String,
                                             ByVal DurataTotale As Decimal,
                                             ByVal TotaleOreEffettive As Decimal,
                                             ByVal Completato As CompletamentoCorso,
                                             ByVal PeriodoValidita As Integer,
                                             ByVal TipoPeriodoValidita As TipoPeriodo,
                                             ByVal DataScadenza As Integer,
                                             ByVal Esito As String,
                                             ByVal ValutazioneCorso As String,
                                             ByVal ValutazioneEnte As String,
                                             ByVal CorsoIniziale As Integer,
                                             ByVal Note As String,
                                             Optional ByVal KDocAttestato As Integer = 0) As Integer
        Try
            Dim sSQL As String = "INSERT INTO dt_hr_dip_corsi"
            ' Rt 31078: Aggiunto KDocATtestato
            sSQL += " (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CODDIPENDENTE, CHIAVEANAGRAFICA, OGGETTOCORSO, DATAINIZIO, DATAFINE, ENTEEROGATORE, MODEROGAZIONE, MODFINANZIAMENTO, DURATATOTALE, TOTOREEFFETTIVE, COMPLETATO, PERIODOVALIDITA, TIPOPERIODOVALIDITA, DATASCADENZA, ESITO, VALUTAZIONECORSO, VALUTAZIONEENTE, CORSOINIZIALE, NOTE, KDOCATTESTATO) VALUES "
            ' Fills the audit columns: PWDATA with the database timestamp, PWUTENTE with the user,
            ' PWPROGRAMMA with the application, and DITTA with the current company.
            sSQL += " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The key is computed inside the INSERT over the whole table, with no company filter.
            ' An empty table gives COALESCE(NULL+1,1) = 1, and a highest key of 41 gives 42.
            sSQL += " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_hr_dip_corsi AS NEWK),"
            ' Nothing becomes an empty string, and the value is trimmed and passed through
            ' ValidateString before being wrapped in quotes. The other text columns follow the
            ' same pattern.
            sSQL += " '" & Utility.ValidateString(If(CodiceDipendente, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            sSQL += " " & ChiaveAnagrafica & ","
            sSQL += " '" & Utility.ValidateString(If(OggettoCorso, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            ' Dates are passed as integers and written unquoted.
            sSQL += " " & DataInizio & ","
            sSQL += " " & DataFine & ","
            sSQL += " " & EnteErogatore & ","
            sSQL += " '" & Utility.ValidateString(If(ModalitaErogazione, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            sSQL += " '" & Utility.ValidateString(If(ModalitaFinanziamento, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            ' The value is rounded to 6 decimals, away from zero, so 1.0000005 becomes 1.000001.
            ' ToString follows the current culture, so a comma separator such as "7,5" is turned
            ' into "7.5" for SQL.
            sSQL += " " & Math.Round(DurataTotale, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            sSQL += " " & Math.Round(TotaleOreEffettive, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' Concatenating the enum writes its numeric value into the statement.
            ' TipoPeriodoValidita below works the same way.
            sSQL += " " & Completato & ","
            sSQL += " " & PeriodoValidita & ","
            sSQL += " " & TipoPeriodoValidita & ","
            sSQL += " " & DataScadenza & ","
            sSQL += " '" & Utility.ValidateString(If(Esito, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            sSQL += " '" & Utility.ValidateString(If(ValutazioneCorso, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            sSQL += " '" & Utility.ValidateString(If(ValutazioneEnte, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            sSQL += " " & CorsoIniziale & ","
            sSQL += " '" & Utility.ValidateString(If(Note, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            ' Rt 31078: Aggiunto KDOCATTESTATO
            sSQL += " " & KDocAttestato
            sSQL += ");"
            Dim DBCom As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Anything other than exactly one inserted row counts as failure. The catch then
            ' returns 0.
            If DBCom.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciCorsoDipendente_" & ChiaveAnagrafica)

            Dim Chiave As Integer = 0

            ' Reads back the key as the highest CHIAVE among rows tagged with this session id in
            ' USERINUSE. Because new keys are always MAX+1, this is the row just inserted by this
            ' session.
            sSQL = "SELECT MAX(CHIAVE) FROM dt_hr_dip_corsi WHERE USERINUSE = '" & Login.SessionID & "'"

            DBCom = New OdbcCommand(sSQL, DBdata, DBdataTran)
            Chiave = CInt(DBCom.ExecuteScalar)


            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' 0 is the failure value, because generated keys start at 1.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the editable course data and refreshes PWDATA. The employee, CHIAVEANAGRAFICA,
    ''' ESITO, the evaluations, CORSOINIZIALE and KDOCATTESTATO are left untouched. Returns True on
    ''' success and False on failure.
    ''' </summary>
    Public Function ModificaCorsoDipendente(
                                            ByRef DBdata As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction,
                                            ByVal ChiaveCorso As Integer,
                                            ByVal OggettoCorso As String,
                                            ByVal DataInizio As Integer,
                                            ByVal DataFine As Integer,
                                            ByVal EnteErogatore As Integer,
                                            ByVal ModalitaErogazione As String,
                                            ByVal ModalitaFinanziamento As String,
                                            ByVal DurataTotale As Decimal,
                                            ByVal TotaleOreEffettive As Decimal,
                                            ByVal PeriodoValidita As Integer,
                                            ByVal TipoPeriodoValidita As TipoPeriodo,
                                            ByVal DataScadenza As Integer,
                                            ByVal Note As String,
                                            ByVal Completamento As CompletamentoCorso)
        Try
            Dim sSQL As String = "UPDATE dt_hr_dip_corsi SET"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " OGGETTOCORSO='" & Utility.ValidateString(If(OggettoCorso, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            sSQL += " DATAINIZIO=" & DataInizio & ","
            sSQL += " DATAFINE=" & DataFine & ","
            sSQL += " ENTEEROGATORE=" & EnteErogatore & ","
            sSQL += " MODEROGAZIONE='" & Utility.ValidateString(If(ModalitaErogazione, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            sSQL += " MODFINANZIAMENTO='" & Utility.ValidateString(If(ModalitaFinanziamento, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            sSQL += " DURATATOTALE=" & Math.Round(DurataTotale, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            sSQL += " TOTOREEFFETTIVE=" & Math.Round(TotaleOreEffettive, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            sSQL += " COMPLETATO=" & Completamento & ","
            sSQL += " PERIODOVALIDITA=" & PeriodoValidita & ","
            sSQL += " TIPOPERIODOVALIDITA=" & TipoPeriodoValidita & ","
            sSQL += " DATASCADENZA=" & DataScadenza & ","
            sSQL += " NOTE='" & Utility.ValidateString(If(Note, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "'"
            ' The update matches by CHIAVE alone, with no DITTA filter. Keys come from a
            ' table-wide MAX+1, so a key identifies one row across companies.
            sSQL += " WHERE CHIAVE=" & ChiaveCorso

            Dim DBCom As New OdbcCommand(sSQL, DBdata, DBdataTran)
            ' Exactly one row must change; a missing key makes the method return False.
            If DBCom.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaCorsoDipendente_" & ChiaveCorso)

            ' 31728: al salvataggio della modifica del corso: manteniamo allineate le date dei
            ' corsi già inviati tramite avvisi
            If Not RipristinaAvvisiPassatiCorsoDipendente(DBdata, DBdataTran, ChiaveCorso) Then
                ' A failed alignment of past notices makes the whole edit fail, so the caller can
                ' roll back the course update as well.
                Throw New Exception("er_RipristinaAvvisiPassatiCorsoDipendente " & ChiaveCorso)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the two evaluation texts and PWDATA of one course, and fails unless exactly one
    ''' row is updated.
    ''' </summary>
    Public Function ModificaValutazioniCorsoDipendente(
                                            ByRef DBdata As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction,
                                            ByVal Chiave As Integer,
                                            ByVal ValCorso As String,
                                            ByVal ValEnte As String) As Boolean
        Try
            Dim sSQL As String = "UPDATE dt_hr_dip_corsi SET"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " VALUTAZIONECORSO='" & Utility.ValidateString(If(ValCorso, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "',"
            sSQL += " VALUTAZIONEENTE='" & Utility.ValidateString(If(ValEnte, "").Trim, TelnoVan.TelnoVan.MatchType.ExactString) & "'"
            sSQL += " WHERE CHIAVE=" & Chiave

            Dim DBCom As New OdbcCommand(sSQL, DBdata, DBdataTran)
            If DBCom.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaValutazioniCorsoDipendente_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets CORSOINIZIALE on one course. CorsoDipendenteEliminabile counts these references to
    ''' decide whether the referenced course may be deleted.
    ''' </summary>
    Public Function ModificaCorsoDipendenteIniziale(
                                            ByRef DBdata As OdbcConnection,
                                            ByRef DBdataTran As OdbcTransaction,
                                            ByVal Chiave As Integer,
                                            ByVal CorsoIniziale As Integer) As Boolean
        Try
            Dim sSQL As String = "UPDATE dt_hr_dip_corsi SET"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " CORSOINIZIALE=" & CorsoIniziale
            sSQL += " WHERE CHIAVE=" & Chiave

            Dim DBCom As New OdbcCommand(sSQL, DBdata, DBdataTran)
            If DBCom.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaCorsoDipendenteIniziale_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the check inside its own transaction, which is committed, or rolled back on error. Any
    ''' error gives False, which reads as "not deletable".
    ''' </summary>
    Public Function CorsoDipendenteEliminabile(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            CorsoDipendenteEliminabile = CorsoDipendenteEliminabile(DBData, DBDataTran, Chiave)
            DBDataTran.Commit()
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            CorsoDipendenteEliminabile = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' A course is deletable only when no row names it in CORSOINIZIALE. For example, if courses 7
    ''' and 8 both have CORSOINIZIALE = 5, the count is 2 and course 5 is not deletable.
    ''' </summary>
    Public Function CorsoDipendenteEliminabile(ByRef DBData As OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim sSQL As String = "SELECT COUNT(*) FROM dt_hr_dip_corsi WHERE CORSOINIZIALE = " & Chiave
            Dim DBCmd As OdbcCommand

            ' The command joins the caller's transaction only when one is given.
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(sSQL, DBData)
            Else
                DBCmd = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            ' The scalar is compared late-bound with 0, and the comparison itself is the result.
            Return DBCmd.ExecuteScalar = 0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the deletion in one transaction, so a failure in any cleanup step rolls back every
    ''' deletion made before it.
    ''' </summary>
    Public Function EliminaCorsoDipendente(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction
            If Not EliminaCorsoDipendente(DBData, DBdataTran, Chiave) Then Throw New Exception("er_EliminaCorsoDipendente_" & Chiave)
            DBdataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes a course in this order: its attestation attachment, its row, its schedule rows (with
    ''' the general schedule when the check below allows it), and its notices. Any failed step
    ''' throws and returns False, leaving rollback to the caller's transaction. The method does not
    ''' call CorsoDipendenteEliminabile itself.
    ''' </summary>
    Public Function EliminaCorsoDipendente(ByRef DBData As OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim DocUtility As New FunzioniDocumentale(Login)
            Dim Corso As CorsoDipendente = RecuperaCorsoDipendente(DBData, DBDataTran, Chiave)
            ' A non-positive Chiave on the loaded course means it was not found, so nothing is
            ' deleted.
            If Corso.Chiave <= 0 Then Throw New Exception("er_RecuperaCorsoDipendente " & Chiave)

            ' 31736: eliminiamo anche l'allegato attestato
            If Corso.ChiaveAttestato > 0 Then
                ' primo passo: recupero l'allegato padre collegato
                Dim Prop As New FunzioniDocumentale.DocumentProperty
                ' The attestation key is read as a document key, and the Codice returned is used
                ' to locate the employee's attachment.
                Prop = DocUtility.ProprietaDocumento(DBData, DBDataTran, CLng(Corso.ChiaveAttestato))
                If Prop.Codice <= 0 Then Throw New Exception("er_ProprietaDocumento_" & Corso.ChiaveAttestato)

                Dim Alle As New FunzioniHR.Allegato
                ' The attachment is looked up by employee code and document code. A missing
                ' attachment aborts the deletion rather than skipping it.
                Alle = RecuperaAllegatoDaCodDocumento(DBData, DBDataTran, Corso.CodiceDipendente, Prop.Codice)
                If Alle.Chiave <= 0 Then Throw New Exception("er_RecuperaAllegatoDaCodDocumento_" & Corso.CodiceDipendente & "_" & Prop.Codice)

                ' secondo passo: elimino l'allegato padre
                If Not EliminaAllegato(DBData, DBDataTran, CStr(Alle.Chiave)) Then
                    Throw New Exception("er_eliminaallegato " & Alle.Chiave)
                End If
            End If

            Dim Where As New StringCollection
            Where.Add("CHIAVE = " & Chiave)
            ' The delete aborts when more than one row goes, or on the error value -1. Zero deleted
            ' rows is not treated as an error here.
            Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "dt_hr_dip_corsi", Where, True)
            If Righe > 1 OrElse Righe < 0 Then Throw New Exception("er_EliminaCorsoDipendente_" & Chiave)

            ' elimino il relativo record dalla tab delle schedulazione
            ' ed il relativo record dalla tab della schedulazione generale
            ' se non vi sono altre sessioni collegate
            Dim ListaSchedulazioni As List(Of FunzioniHR.SchedulazioneCorso) = RecuperaListaSchedulazioni(DBData, DBDataTran, 0, 0, Chiave)
            For Each ritem As FunzioniHR.SchedulazioneCorso In ListaSchedulazioni
                ' eseguiamo la verifica solo se si tratta di 
                ' del corso iniziale - quello di tipo corso dipendente non prevede el relativa schedulazione generale
                Dim ListaSessioni = RecuperaListaSchedulazioni(DBData, DBDataTran, ritem.ChiaveSessione, ritem.ChiaveSchedulazione)
                ' The general schedule is deleted only when the lookup by session and schedule
                ' returns exactly two rows. Any other count, including one, leaves it in place.
                If ListaSessioni.Count = 2 Then
                    If Not EliminaSchedulazioneGenerale(DBData,
                                                        DBDataTran,
                                                        ritem.ChiaveSchedulazione) Then
                        Throw New Exception("er_EliminaSchedulazioneGenerale_" & ritem.ChiaveSchedulazione)
                    End If
                End If
                ' Each linked schedule row is deleted, whatever the general-schedule check
                ' decided.
                If Not EliminaSchedulazione(DBData,
                        DBDataTran,
                        ritem.Chiave) Then
                    Throw New Exception("er_EliminaSchedulazione_" & ritem.Chiave)
                End If
            Next

            ' 31661: il record sfrutta anche dt_hr_dip_corsi_avvisi che deve essere pulito
            Dim RightsList As List(Of FunzioniHR.AvvisoCorsoDipendente) = RecuperaListaAvvisiCorsoDipendente(DBData, DBDataTran, Chiave, True)
            RightsList.AddRange(RecuperaListaAvvisiCorsoDipendente(DBData, DBDataTran, Chiave, False))

            For Each Avviso As FunzioniHR.AvvisoCorsoDipendente In RightsList
                If Not EliminaAvvisoCorsoDipendente(DBData, DBDataTran, Avviso.Chiave) Then Throw New Exception("er_EliminaAvvisoCorsoDipendente_" & Avviso.Chiave)
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the cancellation in one transaction, so cancelled notices and the course state are
    ''' committed together or not at all.
    ''' </summary>
    Public Function AnnullaCorsoDipendente(ByVal ChiaveCorso As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction
            If Not AnnullaCorsoDipendente(DBData, DBdataTran, ChiaveCorso) Then Throw New Exception("er_AnnullaCorsoDipendente_" & ChiaveCorso)
            DBdataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' First cancels the course's notices from both lookups, skipping those in state "S", then sets
    ''' the course STATO to "A". A failure at any point returns False, so the caller can roll back
    ''' the notices already cancelled.
    ''' </summary>
    Public Function AnnullaCorsoDipendente(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveCorso As Integer) As Boolean
        Try
            ' 31723: se il corso viene annullato, annulliamo anche tutti gli avvisi correlati in stato attivo.
            ' Quelli in stato inviato non possono essere modificati perchè spediti prima che si venga annullato il corso.
            Dim RightsList As List(Of FunzioniHR.AvvisoCorsoDipendente) = RecuperaListaAvvisiCorsoDipendente(DBdata, DBdataTran, ChiaveCorso, False)

            For Each Avviso As FunzioniHR.AvvisoCorsoDipendente In RightsList
                If Avviso.Stato <> "S" Then ' Non è "inviato"
                    If Not AnnullaAvvisoCorsoDipendente(DBdata, DBdataTran, Avviso.Chiave) Then
                        Throw New Exception("er_AnnullaAvvisoCorsoDipendente_" & Avviso.Chiave)
                    End If
                End If
            Next

            ' The second lookup, with the flag True, gets the same treatment as the first: only
            ' notices not in state "S" are cancelled.
            RightsList = RecuperaListaAvvisiCorsoDipendente(DBdata, DBdataTran, ChiaveCorso, True)

            For Each Avviso As FunzioniHR.AvvisoCorsoDipendente In RightsList
                If Avviso.Stato <> "S" Then ' Non è "inviato"
                    If Not AnnullaAvvisoCorsoDipendente(DBdata, DBdataTran, Avviso.Chiave) Then
                        Throw New Exception("er_AnnullaAvvisoCorsoDipendente_" & Avviso.Chiave)
                    End If
                End If
            Next

            ' Annulliamo il corso
            Dim Where As New StringCollection
            Where.Add("CHIAVE = " & ChiaveCorso)

            ' SetFlag writes "A" into STATO for the matching row, and exactly one row must be
            ' affected.
            Dim Result As Integer = Utility.SetFlag(DBdata, DBdataTran, "dt_hr_dip_corsi", "A", "STATO", Where)
            If Result <> 1 Then Throw New Exception("er_AnnullaCorsoDipendente_" & ChiaveCorso)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restores a course by setting STATO back to the empty string, the value given at insert, and
    ''' fails unless exactly one row is changed. Only the course flag is reset; notices cancelled by
    ''' AnnullaCorsoDipendente stay as they are.
    ''' </summary>
    Public Function RipristinaCorsoDipendente(ByVal Chiave As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction
            Dim Where As New StringCollection
            Where.Add("CHIAVE = " & Chiave)
            If Utility.SetFlag(DBData, DBdataTran, "dt_hr_dip_corsi", "", "STATO", Where) <> 1 Then Throw New Exception("er_RipristinaCorsoDipendente_" & Chiave)
            DBdataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

#End Region

#End Region

End Class
