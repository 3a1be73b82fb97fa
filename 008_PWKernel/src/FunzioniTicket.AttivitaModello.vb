' Reads, inserts, updates, deletes and cancels activity rows in dt_ticket_att_save, and picks the
' best matching notification template from pw_ticket_conf_notif. Every write operation comes as a
' pair of overloads. The outer one opens a connection on Login.DBAziendaString and begins a
' transaction. It then calls the inner one with that connection and transaction, commits when the
' inner result signals success, and otherwise rolls back, logs and returns a failure value. Inner
' overloads catch their own exceptions and report failure as -1, False, Nothing or an error code,
' so the outer one decides the outcome. Five members carry Obsolete with the error flag set, so
' calls to them from other code fail to compile.
Imports System.Collections.Generic
Imports PWDataEngine.Messages
Imports System.Convert
Imports System.Math
Imports System.IO
Imports System.Collections.Specialized

Partial Public Class FunzioniTicket

#Region " Modelli Contratti"
    <Obsolete("Le attività sui modelli sono inutili", True)>
    Public Function RecuperaAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAttivita As Integer, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As AttivitaTicketSave
        Try
            ' CHIAVE is numeric, so the key is concatenated unquoted.
            Dim sSQL As String = "SELECT * FROM dt_ticket_att_save WHERE CHIAVE=" & ChiaveAttivita
            ' With UsaDittaNuovo set, rows with a NULL or empty DITTA count as shared and stay
            ' visible next to the current company's own rows.
            If UsaDittaNuovo Then sSQL &= " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Dim iDatiAttivita As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, sSQL)
            Dim sDatiAttivita As New AttivitaTicketSave
            ' The loop keeps the last row read; filtering on CHIAVE should give at most one. If no
            ' row matches, the default-constructed object is returned, and AnnullaAttivitaModello
            ' treats its Chiave <= 0 as "not found".
            While iDatiAttivita.MoveNext
                sDatiAttivita = RiempiStrutturaAttivitaTicketSave(iDatiAttivita)
            End While

            Return sDatiAttivita
        Catch ex As Exception
            ' Any failure, including a mapping error in RiempiStrutturaAttivitaTicketSave, yields
            ' Nothing rather than an exception.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    <Obsolete("Le attività sui modelli sono inutili", True)>
    Public Function InserisciAttivitaModelloTicket(ByVal ChiaveTicket As Integer, ByVal Utente As String, ByVal Data As Date, ByVal Nota As String, _
                                       ByVal Tipo As TipoAttivita, ByVal UtenteAssegnatoOrigine As String, ByVal UtenteAssegnato As String, ByVal GruppoAssegnato As String, ByVal StatoTicketOrigine As StatoPrj, _
                                       ByVal StatoTicket As StatoPrj, ByVal Avanzamento As Integer, ByVal Esito As Esito, ByRef Language As Dictionary(Of String, String), ByVal TipoRiferimento As TipoRiferimentoAttivita, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, ByVal ChiaveAttivitaPadre As Integer, _
                                       Optional ByVal Approvazione As approvazioneProject = approvazioneProject.inAttesa) As Integer
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload does the INSERT and reads back the new key inside this
            ' transaction, so a failure there leaves nothing committed.
            Dim ChiaveAttivita As Integer = InserisciAttivitaModelloTicket(DBdata, DBdataTran, ChiaveTicket, _
            Utente, Data, Nota, Tipo, UtenteAssegnatoOrigine, UtenteAssegnato, GruppoAssegnato, _
            StatoTicketOrigine, StatoTicket, Avanzamento, Esito, Language, _
                                                                           TipoRiferimento, ChiaveTestataRiferimento, ChiaveRigaRiferimento, ChiaveAttivitaPadre, Approvazione)

            ' The inner overload reports failure as -1 instead of throwing; this converts that
            ' into an exception so the Catch rolls back.
            If ChiaveAttivita <= 0 Then Throw New Exception("er_InserisciAttivitaModelloTicket")
            DBdataTran.Commit()
            DBdata.Close()

            Return ChiaveAttivita
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Runs on both paths; after a successful commit the connection is already closed, so
            ' this only matters when an exception left it open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    <Obsolete("Le attività sui modelli sono inutili", True)>
    Public Function InserisciAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                              ByVal ChiaveTicket As Integer, ByVal Utente As String, ByVal Data As Date, ByVal Nota As String, _
                                       ByVal Tipo As TipoAttivita, ByVal UtenteAssegnatoOrigine As String, ByVal UtenteAssegnato As String, ByVal GruppoAssegnato As String, ByVal StatoTicketOrigine As StatoPrj, _
                                       ByVal StatoTicket As StatoPrj, ByVal Avanzamento As Integer, ByVal Esito As Esito, ByRef Language As Dictionary(Of String, String), ByVal TipoRiferimento As TipoRiferimentoAttivita, ByVal ChiaveTestataRiferimento As Integer, ByVal ChiaveRigaRiferimento As Integer, ByVal ChiaveAttivitaPadre As Integer, _
                                       Optional ByVal Approvazione As approvazioneProject = approvazioneProject.inAttesa) As Integer
        Try

            ' Values are appended in the same order as this column list, so adding a column means
            ' inserting its value at the matching position below.
            Dim SQL As String = "INSERT INTO dt_ticket_att_save" & _
                                " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVETICKET,UTENTE,DATA,TIPO,NOTA,UTENTEASSEGNATOORIGINE,UTENTEASSEGNATO,GRUPPOASSEGNATO,STATOTICKETORIGINE,STATOTICKET,AVANZAMENTO,CHIAVEALLEGATO,ESITO,TIPORIFERIMENTO,CHIAVETESTATARIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVEATTIVITAPADRE,DITTAORIGINE)"
            ' The bookkeeping columns are filled here: INUSE 0, empty USERINUSE and PRGINUSE, the
            ' current timestamp, the logged user and the application of the tab.
            SQL = SQL & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' DITTA gets the company only when UsaDittaNuovo is set, otherwise an empty string,
            ' which the read filters treat as shared. DITTAORIGINE at the end always receives
            ' Login.Azienda.
            If UsaDittaNuovo Then
                SQL = SQL & "'" & Login.Azienda & "',"
            Else
                SQL = SQL & "'',"
            End If
            SQL = SQL & "'',"
            SQL = SQL & ChiaveTicket & ","
            ' ODBC placeholders are positional, so the four ? here and below bind in the order the
            ' parameters are added at the end: UTENTE, UTENTEASSEGNATOORIGINE, UTENTEASSEGNATO,
            ' GRUPPOASSEGNATO. The names given to AddWithValue do not affect binding.
            SQL = SQL & "?,"
            ' Formatting with the invariant culture keeps the literal as yyyy-MM-dd HH:mm:ss
            ' whatever the thread culture is.
            SQL = SQL & "'" & Data.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' Concatenating an enum with & writes its numeric value, so TIPO stores the number
            ' inside quotes. The same applies to Esito and TipoRiferimento below.
            SQL = SQL & "'" & Tipo & "',"
            ' The note is URL-decoded first, so "%20" becomes a space. A null note becomes empty,
            ' and the result is trimmed before Utility.ValidateString processes it.
            SQL = SQL & "'" & Utility.ValidateString(Uri.UnescapeDataString(If(Nota, "")).Trim, TelnoVan.TelnoVan.MatchType.Intero) & "',"
            SQL = SQL & "?,"
            SQL = SQL & "?,"
            SQL = SQL & "?,"
            SQL = SQL & "'" & StatoTicketOrigine.Codice & "',"
            SQL = SQL & "'" & StatoTicket.Codice & "',"
            SQL = SQL & "'" & Avanzamento & "',"
            ' CHIAVEALLEGATO always starts at 0; only ModificaAttivitaModelloTicket sets an
            ' attachment key.
            SQL = SQL & "0,"
            SQL = SQL & "'" & Esito & "',"
            SQL = SQL & TipoRiferimento & ","
            SQL = SQL & ChiaveTestataRiferimento & ","
            SQL = SQL & ChiaveRigaRiferimento & ","
            SQL = SQL & ChiaveAttivitaPadre & ","
            SQL = SQL & "'" & Login.Azienda & "'"
            SQL = SQL & ")"
            Dim sqlCom As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            ' A null user or group is bound as an empty string rather than as a database NULL.
            sqlCom.Parameters.AddWithValue("UTENTE", If(Utente, ""))
            sqlCom.Parameters.AddWithValue("UTENTEASSEGNATOORIGINE", If(UtenteAssegnatoOrigine, ""))
            sqlCom.Parameters.AddWithValue("UTENTEASSEGNATO", If(UtenteAssegnato, ""))
            sqlCom.Parameters.AddWithValue("GRUPPOASSEGNATO", If(GruppoAssegnato, ""))
            ' Any affected-row count other than one is treated as a failure and ends in -1.
            If sqlCom.ExecuteNonQuery() <> 1 Then Throw New Exception
            ' The new key is read as the highest CHIAVE visible within the same transaction, just
            ' after the insert.
            sqlCom = New Odbc.OdbcCommand("SELECT MAX(CHIAVE) FROM dt_ticket_att_save", DBdata, DBdataTran)
            Dim rec As Integer = CType(sqlCom.ExecuteScalar, Integer)

            Return rec
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' ChiaveAttivita arrives as a String and is converted with CInt inside the inner overload. A
    ''' non-numeric value therefore ends in -1.
    ''' </summary>
    Public Function ModificaAttivitaModelloTicket(ByVal ChiaveAttivita As String, ByVal Nota As String, _
                                       ByVal Tipo As TipoAttivita, ByVal UtenteAssegnatoOrigine As String, ByVal UtenteAssegnato As String, ByVal GruppoAssegnato As String, ByVal StatoTicketOrigine As StatoPrj, _
                                       ByVal StatoTicket As StatoPrj, ByVal ChiaveAllegato As Integer) As Integer
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim nAtt As Integer = ModificaAttivitaModelloTicket(DBdata, DBdataTran, ChiaveAttivita, Nota, Tipo, UtenteAssegnatoOrigine, UtenteAssegnato, GruppoAssegnato, StatoTicketOrigine, StatoTicket, ChiaveAllegato)
            ' The message carries the inner result, so a logged failure reads like
            ' "er_ModificaAttivitaModelloTicket_-1".
            If nAtt <= 0 Then Throw New Exception("er_ModificaAttivitaModelloTicket_" & nAtt)

            DBdataTran.Commit()
            DBdata.Close()

            Return nAtt
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function ModificaAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAttivita As String, ByVal Nota As String, _
                                                           ByVal Tipo As TipoAttivita, ByVal UtenteAssegnatoOrigine As String, ByVal UtenteAssegnato As String, ByVal GruppoAssegnato As String, ByVal StatoTicketOrigine As StatoPrj, _
                                                           ByVal StatoTicket As StatoPrj, ByVal ChiaveAllegato As Integer) As Integer
        Dim SQL As String
        Try
            ' Every listed field is overwritten. Callers must pass current values for fields they
            ' do not mean to change, including ChiaveAllegato, and a 0 there clears the attachment
            ' key.
            SQL = "UPDATE dt_ticket_att_save SET"
            SQL = SQL & " PWDATA=CURRENT_TIMESTAMP,"
            SQL = SQL & " PWUTENTE='" & Login.Utente & "',"
            SQL = SQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Unlike the insert, the decoded note is not trimmed before validation.
            SQL = SQL & " NOTA='" & Utility.ValidateString(Uri.UnescapeDataString(If(Nota, "")), TelnoVan.TelnoVan.MatchType.Intero) & "',"
            SQL = SQL & " TIPO='" & Tipo & "',"
            ' Same positional binding as in the insert: the three ? take the origin user, the
            ' assigned user and the group, in that order.
            SQL = SQL & " UTENTEASSEGNATOORIGINE=?,"
            SQL = SQL & " UTENTEASSEGNATO=?,"
            SQL = SQL & " GRUPPOASSEGNATO=?,"
            SQL = SQL & " STATOTICKETORIGINE='" & StatoTicketOrigine.Codice & "',"
            SQL = SQL & " STATOTICKET='" & StatoTicket.Codice & "',"
            SQL = SQL & " CHIAVEALLEGATO=" & ChiaveAllegato
            ' The company filter is applied as well, so a row belonging to another company counts
            ' as zero updated rows and fails the check below.
            SQL = SQL & " WHERE CHIAVE=" & CInt(ChiaveAttivita)
            If UsaDittaNuovo Then SQL = SQL & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Dim sqlCom As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            sqlCom.Parameters.AddWithValue("UTENTEASSEGNATOORIGINE", If(UtenteAssegnatoOrigine, ""))
            sqlCom.Parameters.AddWithValue("UTENTEASSEGNATO", If(UtenteAssegnato, ""))
            sqlCom.Parameters.AddWithValue("GRUPPOASSEGNATO", If(GruppoAssegnato, ""))
            If sqlCom.ExecuteNonQuery() <> 1 Then Throw New Exception("er_UPDATE dt_ticket_att_save " & ChiaveAttivita)

            ' On success the key string is converted back to Integer and returned, so callers get
            ' the activity key as a positive value.
            Return ChiaveAttivita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function EliminaAttivitaModelloTicket(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload returns False instead of throwing, so this converts it into an
            ' exception that triggers the rollback.
            If Not EliminaAttivitaModelloTicket(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaAttivitaModelloTicket_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function EliminaAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As Integer) As Boolean
        ' A second connection with its own transaction is opened on Login.DBArchivioString. It is
        ' committed when the delete succeeds and rolled back on failure, independently of the
        ' caller's transaction.
        Dim DBArch As New Odbc.OdbcConnection(Login.DBArchivioString)
        Dim DBArchTran As Odbc.OdbcTransaction = Nothing
        Try
            DBArch.Open()
            DBArchTran = DBArch.BeginTransaction

            ' Each entry is a separate condition handed to Utility.DeleteRecord: the key, plus the
            ' company filter when UsaDittaNuovo is set.
            Dim SqlWhere As New Specialized.StringCollection
            SqlWhere.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then SqlWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            ' Exactly one row must be deleted; zero, for example a key of another company, counts
            ' as failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_ticket_att_save", SqlWhere) <> 1 Then Throw New Exception("er_EliminaAttivitaModelloTicket_" & Chiave)

            DBArchTran.Commit()
            DBArch.Close()

            Return True
        Catch ex As Exception
            If DBArchTran IsNot Nothing Then DBArchTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBArch.State <> ConnectionState.Closed Then DBArch.Close()
        End Try
    End Function

    Function EliminaRiferimentiAttivitaModelloTicket(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not EliminaRiferimentiAttivitaModelloTicket(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_EliminaRiferimentiAttivitaModelloTicket_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the delete, this keeps the activity row and only detaches it from what it referenced.
    ''' TIPORIFERIMENTO is set to Nessuno and both reference keys to 0.
    ''' </summary>
    Function EliminaRiferimentiAttivitaModelloTicket(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            Dim SQL As String
            SQL = " UPDATE dt_ticket_att_save "
            SQL = SQL & " SET TIPORIFERIMENTO = " & TipoRiferimentoAttivita.Nessuno & ","
            SQL = SQL & " CHIAVETESTATARIFERIMENTO = 0,"
            SQL = SQL & " CHIAVERIGARIFERIMENTO = 0"
            SQL = SQL & " WHERE CHIAVE = " & Chiave
            If UsaDittaNuovo Then
                SQL = SQL & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If
            Dim sqlCom As New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            ' Requiring exactly one updated row makes an unknown key, or one belonging to another
            ' company, a failure.
            If sqlCom.ExecuteNonQuery() <> 1 Then Throw New Exception("er_EliminaRiferimentiAttivitaModelloTicket_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    <Obsolete("Le attività sui modelli sono inutili", True)>
    Public Function AnnullaAttivitaModello(ByVal Chiave As Integer) As String
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim Errore As String = AnnullaAttivitaModello(DBdata, DBdataTran, Chiave)
            ' Any non-empty code from the inner overload is turned into an exception, so the
            ' transaction is rolled back. In that case the caller receives "er_annullaattivita"
            ' rather than the inner code.
            If Errore <> "" Then Throw New Exception("er_AnnullaAttivitaModello_" & Chiave)
            DBdataTran.Commit()
            DBdata.Close()

            Return Errore
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return "er_annullaattivita"
        Finally
            ' 0 is ConnectionState.Closed, so this matches the checks in the other wrappers.
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    <Obsolete("Le attività sui modelli sono inutili", True)>
    Public Function AnnullaAttivitaModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef Chiave As Integer) As String
        Try
            ' The row is read first to confirm it exists for this company before being flagged.
            Dim recdt As AttivitaTicketSave = RecuperaAttivitaModelloTicket(DBdata, DBdataTran, Chiave)
            If recdt.Chiave <= 0 Then Throw New Exception("er_RecuperaAttivitaModelloTicket_" & Chiave)

            Dim Sqlwhere As New Specialized.StringCollection
            Sqlwhere.Add("CHIAVE=" & Chiave)
            ' This company filter, unlike the others in this region, does not include rows whose
            ' DITTA is NULL.
            If UsaDittaNuovo Then Sqlwhere.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            ' "A" and the STATO column are passed to Utility.SetFlag, which must report exactly
            ' one affected row. Success is signalled by the empty string returned next.
            If Utility.SetFlag(DBdata, DBdataTran, "dt_ticket_att_save", "A", "STATO", Sqlwhere) <> 1 Then Throw New Exception("er_AnnullaAttivitaModello_" & Chiave)
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_annullaattivita"
        End Try
    End Function

    ''' <summary>
    ''' Expects an enumerator already positioned on a row by MoveNext and copies its columns into a
    ''' new ModelloNotifica. A missing column or failed conversion is logged and returns Nothing.
    ''' </summary>
    Function RiempiStrutturaModelloNotifica(ByVal RigheDati As IEnumerator) As ModelloNotifica
        Try
            Dim rec As ModelloNotifica
            rec = New ModelloNotifica
            rec.Chiave = RigheDati.Current("CHIAVE")
            rec.TipoAtt = RigheDati.Current("TIPOATT")
            rec.Argomento = RigheDati.Current("ARGOMENTO")
            rec.Tipologia = RigheDati.Current("TIPOLOGIA")
            rec.Lingua = RigheDati.Current("LINGUA")
            rec.Oggetto = RigheDati.Current("OGGETTO")
            rec.Corpo = RigheDati.Current("CORPO")
            rec.TipoMemo = RigheDati.Current("TIPOMEMO")

            Return rec
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaModelloNotificaDaParametriTicket(ByVal Argomento As String,
                                                             ByVal Tipologia As String,
                                                             ByVal Lingua As String,
                                                             ByVal LinguaForzata As String,
                                                             ByVal TipoAtt As TipoAttivita,
                                                             Optional TipoAlertMemo As TipoAlert = TipoAlert.Generico) As ModelloNotifica
        ' Opens its own connection without a transaction and delegates to the overload taking one,
        ' passing Nothing as the transaction.
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim rec As ModelloNotifica = RecuperaModelloNotificaDaParametriTicket(DBdata, Nothing, Argomento, Tipologia, Lingua, LinguaForzata, TipoAtt, TipoAlertMemo)

            DBdata.Close()

            Return rec
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> 0 Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaModelloNotificaDaParametriTicket(ByRef DBData As Odbc.OdbcConnection,
                                                             ByVal Argomento As String,
                                                             ByVal Tipologia As String,
                                                             ByVal Lingua As String,
                                                             ByVal LinguaForzata As String,
                                                             ByVal TipoAtt As TipoAttivita,
                                                             Optional TipoAlertMemo As TipoAlert = TipoAlert.Generico) As ModelloNotifica
        Try
            ' Lets callers reuse an open connection that has no transaction.
            Dim rec As ModelloNotifica = RecuperaModelloNotificaDaParametriTicket(DBData, Nothing, Argomento, Tipologia, Lingua, LinguaForzata, TipoAtt, TipoAlertMemo)

            Return rec
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaModelloNotificaDaParametriTicket(ByRef DBData As Odbc.OdbcConnection,
                                                             ByRef DBDataTran As Odbc.OdbcTransaction,
                                                             ByVal Argomento As String,
                                                             ByVal Tipologia As String,
                                                             ByVal Lingua As String,
                                                             ByVal LinguaForzata As String,
                                                             ByVal TipoAtt As TipoAttivita,
                                                             Optional TipoAlertMemo As TipoAlert = TipoAlert.Generico) As ModelloNotifica
        Try
            ' Only active templates are considered, meaning those with a NULL or empty STATO.
            Dim sSQL As String = "SELECT * FROM pw_ticket_conf_notif WHERE" &
                                 " (STATO IS NULL OR STATO = '')"
            If UsaDittaNuovo Then sSQL &= " AND (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"
            sSQL &= " AND TIPOATT = " & TipoAtt
            ' For memos, templates for the generic alert type and for the requested alert type
            ' both qualify.
            If TipoAtt = TipoAttivita.Memo Then sSQL &= " AND TIPOMEMO IN (" & TipoAlert.Generico & ", " & TipoAlertMemo & ")"
            ' Each of ARGOMENTO, TIPOLOGIA and LINGUA matches either the requested value or an
            ' empty string, and an empty string acts as a wildcard.
            sSQL &= " AND ARGOMENTO IN ('', '" & Utility.ValidateString(Argomento, TelnoVan.TelnoVan.MatchType.Intero) & "')" &
                    " AND TIPOLOGIA IN ('', '" & Utility.ValidateString(Tipologia, TelnoVan.TelnoVan.MatchType.Intero) & "')"
            ' A non-blank LinguaForzata replaces Lingua for this query.
            If (Not LinguaForzata Is Nothing AndAlso LinguaForzata.Trim <> "") Then
                sSQL &= " AND LINGUA IN ('', '" & Utility.ValidateString(LinguaForzata, TelnoVan.TelnoVan.MatchType.Intero) & "')"
            Else
                sSQL &= " AND LINGUA IN ('', '" & Utility.ValidateString(Lingua, TelnoVan.TelnoVan.MatchType.Intero) & "')"
            End If
            ' Empty strings sort lowest, so descending order puts specific values ahead of
            ' wildcards, with ARGOMENTO weighed first. For example, a row with ARGOMENTO 'X' and
            ' TIPOLOGIA '' comes before a row with ARGOMENTO '' and TIPOLOGIA 'Y'. Between the two
            ' memo alert codes, the larger one comes first.
            sSQL &= " ORDER BY ARGOMENTO DESC, TIPOLOGIA DESC, LINGUA DESC, TIPOMEMO DESC"
            Dim iModelliNotifica As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, sSQL)
            Dim modDefault As New ModelloNotifica
            ' Only the first, most specific row is used, and the loop exits after mapping it.
            While iModelliNotifica.MoveNext
                modDefault = RiempiStrutturaModelloNotifica(iModelliNotifica)
                Exit While
            End While
            ' If nothing matched, and a non-blank forced language differs from a non-blank Lingua,
            ' the search repeats with LinguaForzata blank, so Lingua is used. The retry cannot
            ' recurse again because its forced language is blank. If the row mapping returned
            ' Nothing, reading Chiave throws and the method returns Nothing.
            If modDefault.Chiave = 0 AndAlso (Not LinguaForzata Is Nothing AndAlso LinguaForzata.Trim <> "") AndAlso (Not Lingua Is Nothing AndAlso Lingua.Trim <> "") AndAlso LinguaForzata.Trim <> Lingua.Trim Then modDefault = RecuperaModelloNotificaDaParametriTicket(DBData, DBDataTran, Argomento, Tipologia, Lingua, "", TipoAtt, TipoAlertMemo)

            Return modDefault
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
