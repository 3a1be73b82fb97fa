' Maintains the guest badge table an_accessi_osp_badge and inserts or updates guest records in
' dt_accessi_osp, all through ODBC. Most operations come in pairs. A public overload opens its own
' connection from Login.DBAziendaString, begins a transaction and calls the overload that takes a
' connection and transaction. It then commits, or rolls back when that call reports failure. The
' inner overloads do the SQL work, log any exception through Utility.LogRecord and return False or
' Nothing instead of throwing, so several of them can share one caller's transaction, as
' AssegnaBadgeOspite does with AssociaOspiteBadge and PrelevaAnagraficaBadgeOspite.
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Data.Odbc
Imports System.Web
Imports System.Windows.Forms
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniGestioneAccessiHR

    ''' <summary>
    ''' Rewrites the description of one badge and stamps the row with the current time, user and
    ''' application, inside a transaction the caller owns and must commit or roll back.
    ''' </summary>
    Public Function ModificaAnagraficaBadgeOspite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String, Descrizione As String) As Boolean
        Try
            ' The license check runs before any SQL is built, so nothing reaches the database
            ' without a valid license; the thrown message is caught below and becomes a False
            ' result.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            ' Only Descrizione and Codice pass through Utility.ValidateString; the audit columns
            ' take their values straight from the Login state.
            Dim SQLStringa As String = "UPDATE an_accessi_osp_badge SET"
            SQLStringa = SQLStringa & " PWDATA=CURRENT_TIMESTAMP,"
            SQLStringa = SQLStringa & " PWUTENTE='" & Login.Utente & "',"
            SQLStringa = SQLStringa & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            SQLStringa = SQLStringa & " DESCRIZIONE = '" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.CharD) & "'"
            SQLStringa = SQLStringa & " WHERE CODICE = '" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.CharD) & "'"

            Dim dbCmd As New OdbcCommand(SQLStringa, DBdata, DBdataTran)

            ' Exactly one row must change, so a code matching no badge and a code matching several
            ' are both failures that leave the caller to roll back.
            If dbCmd.ExecuteNonQuery() <> 1 Then
                Throw New Exception("er_modificaanagraficabadgeospite")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels a badge in its own connection and transaction; a False from the inner overload is
    ''' turned into an exception so that one catch block handles both logging and rollback.
    ''' </summary>
    Public Function AnnullaBageOspite(Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            ' The same-named overload receives the open connection and transaction and has already
            ' logged its own failure, so this throw only exists to reach the rollback.
            If Not AnnullaBageOspite(DBdata, DBdataTran, Codice) Then
                Throw New Exception("er_AnnullaBageOspite_" & Codice)
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' DBdataTran stays Nothing when opening the connection or beginning the transaction
            ' fails, so rollback is attempted only once a transaction really exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Return False
        Finally
            ' State 0 is ConnectionState.Closed; after a successful commit the connection is
            ' already closed, so this only closes it on the failure paths.
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Cancels a badge by having Utility.SetFlag write "A" into its STATO column;
    ''' RipristinaBageOspite writes an empty STATO back, and AssegnaBadgeOspite only picks badges
    ''' whose STATO is empty or null.
    ''' </summary>
    Public Function AnnullaBageOspite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String) As Boolean
        Try

            Dim StringaWhere As New System.Collections.Specialized.StringCollection

            StringaWhere.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.CharD) & "'")

            ' Any count other than one updated row is a failure, for example a code that matches
            ' no badge.
            If Utility.SetFlag(DBData, DBDataTran, "an_accessi_osp_badge", "A", "STATO", StringaWhere) <> 1 Then
                Throw New Exception("er_AnnullaBageOspite_" & Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a badge in its own connection and transaction, with the same commit, rollback and
    ''' close handling as the cancel wrapper above.
    ''' </summary>
    Public Function EliminaBageOspite(Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not EliminaBageOspite(DBdata, DBdataTran, Codice) Then
                Throw New Exception("er_EliminaBageOspite_" & Codice)
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes one badge row by code through Utility.DeleteRecord within the caller's transaction;
    ''' the result must be exactly one deleted row.
    ''' </summary>
    Public Function EliminaBageOspite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String) As Boolean
        Try

            Dim StringaWhere As New System.Collections.Specialized.StringCollection

            StringaWhere.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.CharD) & "'")

            If Utility.DeleteRecord(DBData, DBDataTran, "an_accessi_osp_badge", StringaWhere, True) <> 1 Then
                Throw New Exception("er_EliminaBageOspite_" & Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Restores a cancelled badge in its own connection and transaction, committing only when the
    ''' inner overload succeeds.
    ''' </summary>
    Public Function RipristinaBageOspite(Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not RipristinaBageOspite(DBdata, DBdataTran, Codice) Then
                Throw New Exception("er_RipristinaBageOspite_" & Codice)
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Clears STATO on one badge, which makes a cancelled badge eligible again for automatic
    ''' assignment in AssegnaBadgeOspite.
    ''' </summary>
    Public Function RipristinaBageOspite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codice As String) As Boolean
        Try

            Dim StringaWhere As New System.Collections.Specialized.StringCollection

            StringaWhere.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.CharD) & "'")

            If Utility.SetFlag(DBData, DBDataTran, "an_accessi_osp_badge", "", "STATO", StringaWhere) <> 1 Then
                Throw New Exception("er_RipristinaBageOspite_" & Codice)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The first argument is the badge code; passing an empty badge code only detaches the guest
    ''' from whatever badge they currently hold.
    ''' </summary>
    Public Function AssociaOspiteBadge(Codice As String, CodiceOspite As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If Not AssociaOspiteBadge(DBdata, DBdataTran, Codice, CodiceOspite) Then
                Throw New Exception("er_AssociaospiteBadge_" & Codice)
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Links a guest to one badge in two steps within the caller's transaction. It first clears
    ''' CODICEOSPITE on every badge carrying this guest's code, then writes the code onto the
    ''' requested badge, so afterwards the guest is found only on that badge, or on none.
    ''' </summary>
    Public Function AssociaOspiteBadge(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Codicebadge As String, CodiceOspite As String) As Boolean
        Try

            Dim StringaWhere As New System.Collections.Specialized.StringCollection

            StringaWhere.Add("CODICEOSPITE='" & Utility.ValidateString(CodiceOspite, TelnoVan.TelnoVan.MatchType.CharD) & "'")

            ' Any number of cleared rows is accepted, including zero for a guest with no badge
            ' yet; only a negative result from SetFlag counts as failure.
            If Utility.SetFlag(DBData, DBDataTran, "an_accessi_osp_badge", "", "CODICEOSPITE", StringaWhere) < 0 Then
                Throw New Exception("er_rimuoviassociazione_" & CodiceOspite)
            End If

            ' A blank badge code stops after the detach step, which is how an association is
            ' removed.
            If Trim(Codicebadge) <> "" Then
                StringaWhere = New System.Collections.Specialized.StringCollection

                StringaWhere.Add("CODICE='" & Utility.ValidateString(Codicebadge, TelnoVan.TelnoVan.MatchType.CharD) & "'")

                ' The target badge must exist exactly once; on failure the earlier detach stays
                ' pending in the transaction and is undone only when the caller rolls back.
                If Utility.SetFlag(DBData, DBDataTran, "an_accessi_osp_badge", CodiceOspite, "CODICEOSPITE", StringaWhere) <> 1 Then
                    Throw New Exception("er_associabadge_" & Codicebadge & "_" & CodiceOspite)
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Assigns the first free badge to a guest in its own transaction and returns the badge data.
    ''' When no badge is free, the result has an empty Codice but still carries the guest code, and
    ''' the transaction commits with no changes, so callers must test Codice to see whether a badge
    ''' was given.
    ''' </summary>
    Public Function AssegnaBadgeOspite(CodiceOspite As String) As AnagraficaBadgeOspite
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            Dim AnaBadge As AnagraficaBadgeOspite = AssegnaBadgeOspite(DBdata, DBdataTran, CodiceOspite)

            ' A failed inner call produces a value with no guest code, which is how a real failure
            ' is told apart from the case of no free badge.
            If Trim(AnaBadge.CodiceOspite) = "" Then
                Throw New Exception("er_AssegnaBadgeOspite_" & CodiceOspite)
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return AnaBadge
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            ' On any failure the caller gets Nothing rather than a partly filled value.
            Return Nothing
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Finds a free badge and links it to the guest inside the caller's transaction, returning the
    ''' re-read badge data.
    ''' </summary>
    Public Function AssegnaBadgeOspite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodiceOspite As String) As AnagraficaBadgeOspite
        Try

            ' A badge is free when it has no company or belongs to Login.Azienda, has a null or
            ' empty STATO, and has CODICEOSPITE equal to ''; a NULL CODICEOSPITE does not match.
            ' Ordering by CODICE lets ExecuteScalar return the lowest matching code.
            Dim SQLStringa As String = "SELECT COALESCE(CODICE, '') FROM an_accessi_osp_badge WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') "
            SQLStringa = SQLStringa & " AND CODICEOSPITE = '' ORDER BY CODICE"

            Dim dbCmd As New OdbcCommand(SQLStringa, DBData, DBDataTran)

            ' With no matching row ExecuteScalar yields Nothing, and appending "" turns that into
            ' an empty string before trimming.
            Dim CodiceBadge As String = (dbCmd.ExecuteScalar & "").Trim

            Dim Tabella As AnagraficaBadgeOspite

            Tabella = Nothing

            If Trim(CodiceBadge) <> "" Then

                ' The association runs in the same transaction, so the badge found by the SELECT
                ' is linked before anything else can commit.
                If Not AssociaOspiteBadge(DBData, DBDataTran, CodiceBadge, CodiceOspite) Then
                    Throw New Exception("er_AssociaOspiteBadge_" & CodiceBadge & "_" & CodiceOspite)
                End If

                ' The badge is read again after linking so the returned data include the new guest
                ' code; an empty Codice from the read means it failed.
                Tabella = PrelevaAnagraficaBadgeOspite(DBData, DBDataTran, CodiceBadge)

                If Trim(Tabella.Codice) = "" Then
                    Throw New Exception("er_PrelevaAnagraficaBadgeOspite_" & CodiceBadge)
                End If
            Else
                ' No free badge: the value returned carries only the guest code, with empty badge
                ' fields and a zero insertion date.
                Tabella.Codice = ""
                Tabella.Descrizione = ""
                Tabella.DataInserimento = 0

                Tabella.CodiceOspite = CodiceOspite
            End If

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Locks a badge row for editing in its own transaction and reports whether the lock step
    ''' succeeded.
    ''' </summary>
    Public Function BloccaRecordBadgeOspiti(Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not BloccaRecordBadgeOspiti(DBdata, DBdataTran, Codice) Then
                Throw New Exception("er_BloccaRecord")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Takes an edit lock on one badge row within the caller's transaction.
    ''' </summary>
    Public Function BloccaRecordBadgeOspiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String) As Boolean
        Try

            Dim StringaWhere As New System.Collections.Specialized.StringCollection

            StringaWhere.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.CharD) & "'")

            ' The lock is taken only when Utility.IsDBRecordLock reports the row unlocked; when it
            ' is already locked, no new lock is taken and the method still returns True.
            If Utility.IsDBRecordLock(DBdata, DBdataTran, StringaWhere, "an_accessi_osp_badge", True).isLock = False Then
                ' The lock is recorded with the "SessionID" value and the program name
                ' "GestioneAccessiHR", the same program name that SbloccaRecordBadgeOspiti filters
                ' on when releasing.
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_accessi_osp_badge", StringaWhere, True, "SessionID", "GestioneAccessiHR", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases badge locks held by this program in its own transaction; the default "SessionID" is
    ''' a marker value meaning the current session.
    ''' </summary>
    Public Function SbloccaRecordBadgeOspiti(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not SbloccaRecordBadgeOspiti(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordMagazzino")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds a filter over the lock owner and program and hands it to Utility.DBRecordLock to
    ''' release the matching locks within the caller's transaction.
    ''' </summary>
    Public Function SbloccaRecordBadgeOspiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean

        Try

            Dim StringaWhere As New System.Collections.Specialized.StringCollection

            ' Releasing for the whole login matches every USERINUSE that starts with
            ' Login.IDLogin, covering all of that login's sessions; otherwise only one exact
            ' session value matches.
            If SbloccaInteroLogin Then
                StringaWhere.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is replaced here with Login.SessionID; any other value
                ' is used as the session identifier after Utility.ValidateString.
                If SessionID = "SessionID" Then
                    StringaWhere.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    StringaWhere.Add("USERINUSE='" & Utility.ValidateString(SessionID, TelnoVan.TelnoVan.MatchType.CharD) & "'")
                End If
            End If

            ' Restricting to PRGINUSE leaves locks that other programs hold on the same rows
            ' untouched.
            StringaWhere.Add("PRGINUSE='GestioneAccessiHR'")

            ' The False argument, where BloccaRecordBadgeOspiti passes True, selects releasing the
            ' lock rather than taking it.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_accessi_osp_badge", StringaWhere, False, "GestioneAccessiHR", "", True) Then
                Throw New Exception("er_BloccaRecord")
            End If

            Return True


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the row at the enumerator's current position into a new AnagraficaOspite, so the
    ''' caller must already have advanced the enumerator onto a row. Any exception while copying is
    ''' logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaOspite(RigheDati As IEnumerator) As AnagraficaOspite
        Try

            Dim RigaTabella As New AnagraficaOspite

            RigaTabella.Codice = RigheDati.Current("CODICE")
            RigaTabella.Nome = RigheDati.Current("NOME")
            RigaTabella.Cognome = RigheDati.Current("COGNOME")
            RigaTabella.Azienda = RigheDati.Current("AZIENDA")
            RigaTabella.ValiditaDa = RigheDati.Current("VALIDITADA")
            RigaTabella.ValiditaA = RigheDati.Current("VALIDITAA")
            RigaTabella.Note = RigheDati.Current("NOTE")
            RigaTabella.UUID = RigheDati.Current("UUID")
            RigaTabella.Referente = RigheDati.Current("REFERENTE")
            RigaTabella.StatoApprovazione = RigheDati.Current("STATOAPPROVAZIONE")
            RigaTabella.ChiaveTicket = RigheDati.Current("CHIAVETICKET")
            RigaTabella.DataInserimento = RigheDati.Current("DATAINSERIMENTO")
            ' DATAAPPROVAZIONE is the only column checked for DBNull; when it is null, the field
            ' keeps the default value of a new AnagraficaOspite.
            If Not RigheDati.Current("DATAAPPROVAZIONE") Is System.DBNull.Value Then RigaTabella.DataApprovazione = RigheDati.Current("DATAAPPROVAZIONE")
            RigaTabella.UtenteApprovazione = RigheDati.Current("UTENTEAPPROVAZIONE")

            RigaTabella.CodiceBadge = RigheDati.Current("CODICEBADGE")

            RigaTabella.CodiceSede = RigheDati.Current("CODICESEDE")


            Return RigaTabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a guest in its own connection and transaction; with InserisciAccessoRegistroOspite
    ''' set it may also log an access, and both rows are committed or rolled back together.
    ''' </summary>
    Public Function InserisciAnagraficaOspite(Codice As String, Nome As String, Cognome As String, Azienda As String, Note As String, DataDa As Integer, DataA As Integer,
                                              Referente As String, ChiaveTicket As Integer, StatoApprovazione As StatoApprovazione, CodiceBadge As String,
                                              InserisciAccessoRegistroOspite As Boolean, CodiceSede As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            ' The Boolean result is stored in an Integer, so True becomes -1 and False becomes 0.
            Dim Risultato As Integer = InserisciAnagraficaOspite(DBdata, DBdataTran, Codice, Nome, Cognome, Azienda, Note,
                                             DataDa, DataA, Referente, ChiaveTicket, StatoApprovazione, CodiceBadge, InserisciAccessoRegistroOspite, CodiceSede)

            ' Not on an Integer is bitwise: Not -1 gives 0 and skips the throw, while Not 0 gives
            ' -1 and throws; returning Risultato turns -1 back into True.
            If Not Risultato Then
                Throw New Exception("er_InserisciAnagraficaOspite")
            End If

            DBdataTran.Commit()

            DBdata.Close()


            Return Risultato

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works on a connection the caller has already opened but begins and commits its own
    ''' transaction on it, and it leaves the connection open. If the caller already has a
    ''' transaction open on it, BeginTransaction fails and the method logs the error and returns
    ''' False.
    ''' </summary>
    Public Function InserisciAnagraficaOspite(ByRef DBdata As OdbcConnection, Codice As String, Nome As String, Cognome As String, Azienda As String, Note As String, DataDa As Integer, DataA As Integer,
                                              Referente As String, ChiaveTicket As Integer, StatoApprovazione As StatoApprovazione, CodiceBadge As String, InserisciAccessoRegistroOspite As Boolean, CodiceSede As String) As Boolean

        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdataTran = DBdata.BeginTransaction()

            Dim Risultato As Integer = InserisciAnagraficaOspite(DBdata, DBdataTran, Codice, Nome, Cognome, Azienda, Note,
                                             DataDa, DataA, Referente, ChiaveTicket, StatoApprovazione, CodiceBadge, InserisciAccessoRegistroOspite, CodiceSede)

            If Not Risultato Then
                Throw New Exception("er_InserisciAnagraficaOspite")
            End If

            DBdataTran.Commit()

            Return Risultato

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one guest row within the caller's transaction and, when requested, the guest's first
    ''' access in the registry.
    ''' </summary>
    Public Function InserisciAnagraficaOspite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Codice As String, Nome As String, Cognome As String, Azienda As String, Note As String, DataDa As Integer, DataA As Integer,
                                              Referente As String, ChiaveTicket As Integer, StatoApprovazione As StatoApprovazione, CodiceBadge As String, InserisciAccessoRegistroOspite As Boolean, CodiceSede As String) As Boolean

        Dim SqlString As String
        Dim dbCmd As OdbcCommand

        Try
            If Not Login.validLicense Then
                Throw New Exception("er_validLicense")
            End If

            ' New rows start unlocked (INUSE 0, with empty USERINUSE and PRGINUSE) and with empty
            ' STATO, UUID and UTENTEAPPROVAZIONE. DITTA comes from Login.Azienda, while the
            ' Azienda parameter fills the AZIENDA column.
            SqlString = "INSERT INTO dt_accessi_osp (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,NOME,COGNOME,AZIENDA,VALIDITADA,VALIDITAA,NOTE,UUID,"
            SqlString = SqlString & "REFERENTE,CHIAVETICKET,DATAINSERIMENTO,UTENTEAPPROVAZIONE,STATOAPPROVAZIONE,CODICEBADGE,CODICESEDE) VALUES"
            SqlString = SqlString & "(0,'','',"
            SqlString = SqlString & "CURRENT_TIMESTAMP,"
            SqlString = SqlString & "'" & Login.Utente & "',"
            SqlString = SqlString & "'" & Login.ApplicazioneDelTab & "',"
            SqlString = SqlString & "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.CharD) & "',"
            SqlString = SqlString & "'',"
            SqlString = SqlString & "'" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.CharD) & "',"
            SqlString = SqlString & "'" & Utility.ValidateString(Nome, TelnoVan.TelnoVan.MatchType.CharD) & "',"
            SqlString = SqlString & "'" & Utility.ValidateString(Cognome, TelnoVan.TelnoVan.MatchType.CharD) & "',"
            SqlString = SqlString & "'" & Utility.ValidateString(Azienda, TelnoVan.TelnoVan.MatchType.CharD) & "',"
            ' DataDa and DataA are written without quotes, as numeric values.
            SqlString = SqlString & Utility.ValidateString(DataDa, TelnoVan.TelnoVan.MatchType.CharD) & ","
            SqlString = SqlString & Utility.ValidateString(DataA, TelnoVan.TelnoVan.MatchType.CharD) & ","
            SqlString = SqlString & "'" & Utility.ValidateString(Note, TelnoVan.TelnoVan.MatchType.CharD) & "',"
            SqlString = SqlString & "'',"
            SqlString = SqlString & "'" & Utility.ValidateString(Referente, TelnoVan.TelnoVan.MatchType.CharD) & "',"
            ' ChiaveTicket and the StatoApprovazione enum are concatenated as their numeric
            ' values.
            SqlString = SqlString & ChiaveTicket & ","
            SqlString = SqlString & "CURRENT_TIMESTAMP,"
            SqlString = SqlString & "'',"
            SqlString = SqlString & StatoApprovazione & ","
            SqlString = SqlString & "'" & Utility.ValidateString(CodiceBadge, TelnoVan.TelnoVan.MatchType.CharD) & "',"
            SqlString = SqlString & "'" & Utility.ValidateString(CodiceSede, TelnoVan.TelnoVan.MatchType.CharD) & "'"
            SqlString = SqlString & ")"

            dbCmd = New OdbcCommand(SqlString, DBdata, DBdataTran)

            If dbCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciAnagraficaOspite")
            End If


            If InserisciAccessoRegistroOspite Then
                ' DataDa is an eight-digit yyyyMMdd number compared numerically with today's date
                ' in the same form, so a validity starting today or earlier records an access now,
                ' and a future start records none.
                If DataDa <= Now.ToString("yyyyMMdd") Then
                    ' The registry entry uses the current time with the same badge and site codes;
                    ' a result of zero or less fails the whole insert, so the caller also rolls
                    ' back the guest row.
                    If InserisciAccessoRegistroOspiti(DBdata, DBdataTran, CodiceBadge, Codice, "", "", Now, Nothing, CodiceSede) <= 0 Then
                        Throw New Exception("er_InserisciAccessoRegistroOspiti")
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates a guest in its own connection and transaction by delegating to the overload that
    ''' takes them, mirroring the insert wrapper but also passing the approval date and approving
    ''' user.
    ''' </summary>
    Public Function ModificaAnagraficaOspite(Codice As String, Nome As String, Cognome As String, Azienda As String, Note As String, DataDa As Integer, DataA As Integer,
                                             Referente As String, ChiaveTicket As Integer, StatoApprovazione As StatoApprovazione, DataApprovazione As Date,
                                             UtentApprovazione As String, CodiceBadge As String, CodiceSede As String) As Boolean

        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaAnagraficaOspite(DBdata, DBdataTran, Codice, Nome, Cognome, Azienda, Note,
                                             DataDa, DataA, Referente, ChiaveTicket, StatoApprovazione, DataApprovazione, UtentApprovazione, CodiceBadge, CodiceSede) Then

                Throw New Exception("er_ModificaAnagraficaOspite")

            End If


            DBdataTran.Commit()

            DBdata.Close()


            Return True

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

End Class
