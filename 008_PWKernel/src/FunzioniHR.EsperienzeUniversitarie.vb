' Provides create, read, update, cancel, restore and delete operations on a CV's
' university-experience rows in hr_dipendenti_cv_espuni, deletion of work-experience rows, and
' lookup of an employee attachment. Most operations come as a pair of overloads. The
' self-contained one opens a connection from Login.DBAziendaString and, for writes, starts a
' transaction. It then calls the overload that takes an open connection and transaction, and
' commits on True or rolls back on failure. Every query that reads, changes or deletes rows is
' limited to rows whose DITTA is empty, null or equal to Login.Azienda. Errors are logged through
' Utility.LogRecord with Login.Utente and reported as False or Nothing, never rethrown.
Imports System.IO
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Imports PWKernel.FunzioniTAB
Imports TelnoVan
Partial Public Class FunzioniHR

#Region "Esperienza Lavorativa"

#Region "Annulla"

    ''' <summary>
    ''' Deletes one work-experience row by key, using its own connection and transaction. It returns
    ''' True only when the inner overload deleted at least one row and the commit succeeded.
    ''' </summary>
    Public Function EliminaEspLavorativa(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The transaction lets the Catch undo the inner delete if the inner overload reports
            ' failure after touching the database.
            DBDataTran = DBData.BeginTransaction

            ' The inner overload signals failure by returning False rather than throwing. Raising
            ' here routes that case into the Catch, so it gets the same rollback as a real
            ' exception.
            If Not EliminaEspLavorativa(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaEspLavorativa_" & Chiave)
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            ' On success the connection was already closed above; this closes it on every failure
            ' path.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs inside the caller's connection and transaction and never commits or rolls back; the
    ''' caller owns both. It returns False when no row matched, for example a key that belongs to
    ''' another company.
    ''' </summary>
    Public Function EliminaEspLavorativa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim sWherePairs As New System.Collections.Specialized.StringCollection
            ' Rows with no company and rows of the logged-in company are both reachable, and rows
            ' of any other company are excluded.
            sWherePairs.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            sWherePairs.Add("CHIAVE=" & Chiave)

            ' Zero rows deleted, from an unknown key or one outside the company scope, counts as
            ' failure, so the outer overload rolls back and returns False.
            If Utility.DeleteRecord(DBdata, DBdataTran, "hr_dipendenti_cv_esplav", sWherePairs, True) <= 0 Then Throw New Exception("er_EliminaEspLavorativa_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function


#End Region

#End Region

#Region "Esperienza Universitaria"

#Region "Annulla"

    ''' <summary>
    ''' Physically removes a university-experience row. AnnullaDatiEspUniversitaria below only marks
    ''' the row through STATO and leaves it in the table.
    ''' </summary>
    Public Function EliminaEspUniversitaria(ByVal Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not EliminaEspUniversitaria(DBData, DBDataTran, Chiave) Then Throw New Exception("er_EliminaEspUniversitaria_" & Chiave)
            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)

            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's connection and transaction. It returns False when no row with this key in
    ''' the company scope was deleted.
    ''' </summary>
    Public Function EliminaEspUniversitaria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim sWherePairs As New System.Collections.Specialized.StringCollection
            sWherePairs.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            sWherePairs.Add("CHIAVE=" & Chiave)

            If Utility.DeleteRecord(DBdata, DBdataTran, "hr_dipendenti_cv_espuni", sWherePairs, True) <= 0 Then Throw New Exception("er_EliminaEspUniversitaria_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try

    End Function


#End Region

#Region "Preleva"

    ''' <summary>
    '''  Riempi la struttura dati per l'esperienza universitaria.
    ''' </summary>
    Private Function RiempiStrutturaEsperienzaUniversitaria(ByVal RigheDati As IEnumerator) As EsperienzaUniversitaria
        ' Copies the enumerator's current row into an EsperienzaUniversitaria, so the caller must
        ' already have called MoveNext. A column missing from the SELECT * result, or a value that
        ' cannot convert to its property, lands in the Catch and yields Nothing.
        Try
            Return New EsperienzaUniversitaria With {.Inuse = RigheDati.Current("INUSE"),
                                                     .UserInuse = RigheDati.Current("USERINUSE"),
                                                     .PrgInuse = RigheDati.Current("PRGINUSE"),
                                                     .PWData = RigheDati.Current("PWDATA"),
                                                     .PWUtente = RigheDati.Current("PWUTENTE"),
                                                     .PWProgramma = RigheDati.Current("PWPROGRAMMA"),
                                                     .Stato = RigheDati.Current("STATO"),
                                                     .Ditta = RigheDati.Current("DITTA"),
                                                     .Chiave = RigheDati.Current("CHIAVE"),
                                                     .EnteEspUniversitaria = RigheDati.Current("ENTEESPUNI"),
                                                     .Descrizione = RigheDati.Current("DESCRIZIONE"),
                                                     .DataInizioEspUniversitaria = RigheDati.Current("DATAINIZIOESPUNI"),
                                                     .DataFineEspUniversitaria = RigheDati.Current("DATAFINEESPUNI"),
                                                     .CodiceCV = RigheDati.Current("CODICECV")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads one row on a private connection without a transaction. Nothing is returned both when
    ''' no row matches and when an error occurs, so callers cannot tell the two apart.
    ''' </summary>
    Public Function PrelevaEsperienzaUniversitaria(ByVal Chiave As Integer) As EsperienzaUniversitaria

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ReturnDati As EsperienzaUniversitaria
            ' A Nothing transaction makes the read run outside any transaction.
            Dim DBdataTran As OdbcTransaction = Nothing
            ReturnDati = PrelevaEsperienzaUniversitaria(DBdata, DBdataTran, Chiave)

            DBdata.Close()
            Return ReturnDati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' For callers that hold an open connection but no transaction. The connection is left open for
    ''' the caller to close.
    ''' </summary>
    Public Function PrelevaEsperienzaUniversitaria(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As EsperienzaUniversitaria

        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            Return PrelevaEsperienzaUniversitaria(DBdata, DBdataTran, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function PrelevaEsperienzaUniversitaria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As EsperienzaUniversitaria

        Try
            Dim sSQL As String = ""
            Dim RigheDati As IEnumerator(Of DataRow)
            Dim ReturnDati As EsperienzaUniversitaria

            ' Chiave is an Integer, so concatenating it contributes only digits to the statement.
            sSQL = "SELECT * FROM hr_dipendenti_cv_espuni WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave

            RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)

            ' GetIEnumerator returning Nothing marks a failed query, unlike an empty result.
            ' Throwing here sends the SQL text to the log.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            ReturnDati = Nothing

            ' Every matching row overwrites ReturnDati, so if several matched the last one read
            ' wins. No rows leaves the result Nothing.
            While RigheDati.MoveNext
                ReturnDati = RiempiStrutturaEsperienzaUniversitaria(RigheDati)
            End While

            Return ReturnDati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns every university-experience entry of one CV, newest PWDATA first. An empty list
    ''' means the CV has none, while Nothing means the read failed.
    ''' </summary>
    Public Function RecuperaEsperienzeUniversitarieDaCV(ByVal CodiceCV As String) As ArrayList

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ReturnDati As ArrayList
            Dim DBdataTran As OdbcTransaction = Nothing

            ReturnDati = RecuperaEsperienzeUniversitarieDaCV(DBdata, DBdataTran, CodiceCV)


            DBdata.Close()

            Return ReturnDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Uses the caller's open connection with no transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaEsperienzeUniversitarieDaCV(ByRef DBdata As OdbcConnection, ByVal CodiceCV As String) As ArrayList

        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaEsperienzeUniversitarieDaCV(DBdata, DBdataTran, CodiceCV)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the list on the caller's connection. Each element is an EsperienzaUniversitaria
    ''' produced by RiempiStrutturaEsperienzaUniversitaria.
    ''' </summary>
    Public Function RecuperaEsperienzeUniversitarieDaCV(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCV As String) As ArrayList

        Try
            Dim sSQL As String = ""
            Dim RigheDati As IEnumerator(Of DataRow)
            Dim ReturnDati As ArrayList

            sSQL = "SELECT * FROM hr_dipendenti_cv_espuni "
            ' CodiceCV is a string, so it passes through Utility.ValidateString with the Sql match
            ' type before being placed between quotes.
            sSQL &= " WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CODICECV='" & Utility.ValidateString(CodiceCV, TelnoVan.TelnoVan.MatchType.Sql) & "'"
            ' Insert and every edit set PWDATA to CURRENT_TIMESTAMP, so descending order lists the
            ' most recently written entries first.
            sSQL &= " ORDER BY PWDATA DESC"

            RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)

            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sSQL)

            ' The list is created only after the query succeeded. That keeps an empty list ("no
            ' entries") distinct from Nothing ("error").
            ReturnDati = New ArrayList

            While RigheDati.MoveNext
                ' The mapped value is added unchecked, so an element is Nothing when mapping that
                ' row failed.
                ReturnDati.Add(RiempiStrutturaEsperienzaUniversitaria(RigheDati))
            End While

            Return ReturnDati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Inserimento"

    ''' <summary>
    ''' Effettua l'inserimento dei dati per l'esperienza universitaria
    ''' </summary>
    ''' <param name="CodiceCV">Codice del Curriculum Vitae.</param>
    ''' <param name="EnteEspUniversitaria">Ente dell'esperienza universitaria</param>
    ''' <param name="Descrizione">Descrizione dell'esperienza universitaria</param>
    ''' <param name="DataInzioEspUniversitaria">Data di inizio Esperienza Universitaria</param>
    ''' <param name="DataFineEspUniversitaria">Data di fine Esperienza Universitaria</param>
    Public Function InserisciDatiEspUniversitaria(ByVal CodiceCV As String, ByVal EnteEspUniversitaria As String, ByVal Descrizione As String,
                                               ByVal DataInzioEspUniversitaria As Integer, ByVal DataFineEspUniversitaria As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            ' A False from the inner insert is turned into an exception so the Catch rolls the
            ' transaction back.
            If Not InserisciDatiEspUniversitaria(DBdata, DBDataTran, CodiceCV, EnteEspUniversitaria, Descrizione, DataInzioEspUniversitaria, DataFineEspUniversitaria) Then Throw New Exception("er_InserisciDatiEspUniversataria")
            DBDataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Effettua l'inserimento dei dati per l'esperienza universitaria
    ''' </summary>
    ''' <param name="CodiceCV">Codice del Curriculum Vitae.</param>
    ''' <param name="EnteEspUniversitaria">Ente dell'esperienza universitaria</param>
    ''' <param name="Descrizione">Descrizione dell'esperienza universitaria</param>
    ''' <param name="DataInzioEspUniversitaria">Data di inizio Esperienza Universitaria</param>
    ''' <param name="DataFineEspUniversitaria">Data di fine Esperienza Universitaria</param>
    Public Function InserisciDatiEspUniversitaria(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCV As String, ByVal EnteEspUniversitaria As String, ByVal Descrizione As String,
                                               ByVal DataInzioEspUniversitaria As Integer, ByVal DataFineEspUniversitaria As Integer) As Boolean

        Try
            Dim sSQL As String = ""

            ' CHIAVE is not in the column list, so its value comes from the database side and is
            ' not returned to the caller. STATO is written empty, which is the state
            ' RipristinaDatiEspUniversitaria restores.
            sSQL = "INSERT INTO hr_dipendenti_cv_espuni (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICECV,ENTEESPUNI,DESCRIZIONE,DATAINIZIOESPUNI,DATAFINEESPUNI)"
            ' INUSE starts at 0 and USERINUSE and PRGINUSE start empty. PWDATA takes the server's
            ' CURRENT_TIMESTAMP rather than the client clock.
            sSQL &= "VALUES(0,'','',CURRENT_TIMESTAMP,?, ?, ?, '',"
            sSQL &= "?,"
            sSQL &= "?,"
            sSQL &= "?,"
            sSQL &= "?,"
            sSQL &= "?"
            sSQL &= ")"

            Dim myCommand As New OdbcCommand(sSQL, DBdata, DBDataTran)
            ' ODBC binds "?" placeholders by position and ignores the parameter names. These eight
            ' calls must follow the column order PWUTENTE, PWPROGRAMMA, DITTA, CODICECV,
            ' ENTEESPUNI, DESCRIZIONE, DATAINIZIOESPUNI, DATAFINEESPUNI.
            myCommand.Parameters.AddWithValue("?", Login.Utente & "")
            myCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            myCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            ' Appending "" turns a Nothing string into an empty string, so a missing argument is
            ' stored as '' rather than NULL.
            myCommand.Parameters.AddWithValue("?", CodiceCV & "")
            myCommand.Parameters.AddWithValue("?", EnteEspUniversitaria & "")
            myCommand.Parameters.AddWithValue("?", Descrizione & "")
            ' Both dates are bound as the integers received; no check of their range or order is
            ' made here.
            myCommand.Parameters.AddWithValue("?", DataInzioEspUniversitaria)
            myCommand.Parameters.AddWithValue("?", DataFineEspUniversitaria)

            ' Zero rows inserted is treated as failure, so the outer overload rolls back.
            If Not myCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_InserisciDatiEspUniversataria")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Modifica"

    ''' <summary>
    ''' Effettua la modifica dei dati per l'esperienza universitaria
    ''' </summary>
    ''' <param name="Chiave">Chiave dell'Esperienza Universitaria.</param>
    ''' <param name="Ente">Ente dell'esperienza universitaria</param>
    ''' <param name="Descrizione">Descrizione dell'esperienza universitaria</param>
    ''' <param name="DataInzioEspUniversitaria">Data di inizio Esperienza Universitaria</param>
    ''' <param name="DataFineEspUniversitaria">Data di fine Esperienza Universitaria</param>
    Public Function ModificaDatiEspUniversitaria(ByVal Chiave As Integer, ByVal Ente As String, ByVal Descrizione As String, ByVal DataInzioEspUniversitaria As Integer, ByVal DataFineEspUniversitaria As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBDataTran = DBdata.BeginTransaction

            ' Any False from the inner update, including a key with no matching row, becomes a
            ' rollback and a False result.
            If Not ModificaDatiEspUniversitaria(DBdata, DBDataTran, Chiave, Ente, Descrizione, DataInzioEspUniversitaria, DataFineEspUniversitaria) Then Throw New Exception("er_ModificaDatiEspUniversitaria_" & Chiave)
            DBDataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Effettua la modifica dei dati per l'esperienza universitaria
    ''' </summary>
    ''' <param name="Chiave">Chiave dell'Esperienza Universitaria.</param>
    ''' <param name="Ente">Ente dell'esperienza universitaria</param>
    ''' <param name="Descrizione">Descrizione dell'esperienza universitaria</param>
    ''' <param name="DataInzioEspUniversitaria">Data di inizio Esperienza Universitaria</param>
    ''' <param name="DataFineEspUniversitaria">Data di fine Esperienza Universitaria</param>
    Public Function ModificaDatiEspUniversitaria(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Ente As String, ByVal Descrizione As String, ByVal DataInzioEspUniversitaria As Integer, ByVal DataFineEspUniversitaria As Integer) As Boolean

        Try
            Dim sSQL As String = ""

            ' PWUTENTE, PWDATA and PWPROGRAMMA are rewritten on every edit. CODICECV, DITTA and
            ' STATO keep their stored values. The row is matched on CHIAVE within the logged-in company.
            sSQL = "UPDATE hr_dipendenti_cv_espuni"
            sSQL &= " SET PWUTENTE=?,"
            sSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            sSQL &= " PWPROGRAMMA=?,"
            sSQL &= " ENTEESPUNI=?,"
            sSQL &= " DESCRIZIONE=?,"
            sSQL &= " DATAINIZIOESPUNI=?,"
            sSQL &= " DATAFINEESPUNI=?"
            ' Here the company is bound as a parameter instead of concatenated. Its placeholder
            ' and the key's are the last two, matching the final two AddWithValue calls.
            sSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CHIAVE=?"
            Dim myCommand As New OdbcCommand(sSQL, DBdata, DBDataTran)
            ' Positional binding again: Utente, ApplicazioneDelTab, Ente, Descrizione, start date,
            ' end date, Azienda, Chiave. Moving a placeholder in the SQL requires moving its call
            ' here.
            myCommand.Parameters.AddWithValue("?", Login.Utente & "")
            myCommand.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            myCommand.Parameters.AddWithValue("?", Ente & "")
            myCommand.Parameters.AddWithValue("?", Descrizione & "")
            myCommand.Parameters.AddWithValue("?", DataInzioEspUniversitaria)
            myCommand.Parameters.AddWithValue("?", DataFineEspUniversitaria)
            myCommand.Parameters.AddWithValue("?", Login.Azienda & "")
            myCommand.Parameters.AddWithValue("?", Chiave)

            ' No updated row means the key is unknown or belongs to another company, and that is
            ' reported as failure.
            If Not myCommand.ExecuteNonQuery > 0 Then Throw New Exception("er_ModificaDatiEspUniversitaria")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#Region "Annulla/Ripristina"

    ''' <summary>
    ''' Cancels an entry logically by setting STATO to "A" and keeps the row.
    ''' RipristinaDatiEspUniversitaria undoes it.
    ''' </summary>
    Public Function AnnullaDatiEspUniversitaria(ByVal Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBDataTran = DBdata.BeginTransaction

            If Not AnnullaDatiEspUniversitaria(DBdata, DBDataTran, Chiave) Then Throw New Exception("er_AnnullaDatiEspUniversitaria_" & Chiave)
            DBDataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    Public Function AnnullaDatiEspUniversitaria(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim sWherePairs As New System.Collections.Specialized.StringCollection
            sWherePairs.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            sWherePairs.Add("CHIAVE = " & Chiave)

            ' Exactly one affected row counts as success. Zero rows, or more than one, throws, and
            ' the outer overload then rolls back the change.
            If Utility.SetFlag(DBdata, DBDataTran, "hr_dipendenti_cv_espuni", "A", "STATO", sWherePairs) = 1 Then
                Return True
            Else
                Throw New Exception("er_AnnullaDatiEspUniversitaria_" & Chiave)
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Restores a cancelled entry. Here the error is logged before the rollback rather than after,
    ''' which does not change the outcome.
    ''' </summary>
    Public Function RipristinaDatiEspUniversitaria(ByVal Chiave As Integer) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            If Not RipristinaDatiEspUniversitaria(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_RipristinaDatiEspUniversitaria_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try


    End Function

    Public Function RipristinaDatiEspUniversitaria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try
            Dim sWherePairs As New System.Collections.Specialized.StringCollection
            sWherePairs.Add("(DITTA IS NULL OR DITTA = '' OR DITTA='" & Login.Azienda & "')")
            sWherePairs.Add("CHIAVE = " & Chiave)

            ' Writing an empty STATO returns the row to the state a fresh insert gives it. Exactly
            ' one affected row is still required.
            If Utility.SetFlag(DBdata, DBdataTran, "hr_dipendenti_cv_espuni", "", "STATO", sWherePairs) = 1 Then
                Return True
            Else
                Throw New Exception("er_RipristinaDatiEspUniversitaria_" & Chiave)
            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

#End Region

#Region "Allegati"

    ''' <summary>
    '''  Riempi la struttura dati per l'allegato.
    ''' </summary>
    Private Function RiempiStrutturaAllegatoDipendente(ByRef DBRead As OdbcDataReader) As Allegato
        ' Copies the reader's current row into an Allegato, so the caller must already have called
        ' Read. A missing column or failed conversion yields Nothing.
        Try
            Return New Allegato With {.Chiave = DBRead("CHIAVE"),
                                      .CodiceDipendente = DBRead("CODICEDIPENDENTE"),
                                      .CodiceDocumento = DBRead("CODICEDOCUMENTO"),
                                      .Descrizione = DBRead("DESCRIZIONE"),
                                      .TipoDocumento = DBRead("TIPODOCUMENTO"),
                                      .Categoria = DBRead("CATEGORIA"),
                                      .Note = DBRead("NOTE")}
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one attachment by key on a private connection without a transaction. Nothing covers
    ''' both "not found" and "error".
    ''' </summary>
    Public Function RecuperaAllegato(ByVal Chiave As Integer) As Allegato

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ReturnDati As Allegato
            Dim DBdataTran As OdbcTransaction = Nothing
            ReturnDati = RecuperaAllegato(DBdata, DBdataTran, Chiave)

            DBdata.Close()

            Return ReturnDati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Uses the caller's open connection with no transaction and does not close it.
    ''' </summary>
    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Allegato

        Try
            Dim DBdataTran As OdbcTransaction = Nothing

            Return RecuperaAllegato(DBdata, DBdataTran, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaAllegato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Allegato

        Dim DBRead As OdbcDataReader = Nothing

        Try
            Dim sSQL As String = ""
            Dim ReturnDati As Allegato

            ' Chiave is numeric, so only the company filter and the key shape the query on
            ' an_hr_dipendenti_all.
            sSQL = "SELECT * FROM an_hr_dipendenti_all WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CHIAVE=" & Chiave
            DBRead = Utility.GetOdbcDataReader(DBdata, DBdataTran, sSQL)

            ' A Nothing reader means the query could not run. Throwing logs the SQL and returns
            ' Nothing.
            If DBRead Is Nothing Then Throw New Exception("er_GetOdbcDataReader_" & sSQL)

            ReturnDati = Nothing

            ' Each row read replaces ReturnDati, so the last matching row is returned and no rows
            ' leave Nothing.
            While DBRead.Read()
                ReturnDati = RiempiStrutturaAllegatoDipendente(DBRead)
            End While

            ' The reader is closed before returning, because the connection may be the caller's
            ' and stays open after this call.
            DBRead.Close()
            Return ReturnDati

        Catch ex As Exception
            ' On failure the reader is closed if one was opened, so the caller's connection is not
            ' left with an open reader.
            If Not DBRead Is Nothing AndAlso Not DBRead.IsClosed Then DBRead.Close()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

#End Region

End Class
