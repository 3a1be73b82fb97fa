' Maintains guest records in dt_accessi_osp. It edits personal data, sets approval, stores a UUID,
' reads one record, cancels, restores or deletes a record together with its rows in
' dt_accessi_ospitigruppi, and locks or releases records. Most operations come as layered
' overloads: an outer one opens a connection from Login.DBAziendaString or takes the caller's open
' one, and begins a transaction, while the innermost runs the SQL on the connection and
' transaction it receives. Inner overloads log their own errors and return False instead of
' throwing, so each outer layer turns False into an exception to reach its rollback. The UPDATE
' statements built here stamp PWDATA from the database clock and PWUTENTE and PWPROGRAMMA from
' Login.
Imports PWKernel
Imports System.Data.Odbc

Namespace Global.PWKernel
Partial Public Class FunzioniGestioneAccessiHR


    ''' <summary>
    ''' Uses a connection the caller has already opened and never opens or closes it. It only wraps
    ''' the inner overload in a transaction of its own, so all columns are committed together or not
    ''' at all.
    ''' </summary>
    Public Function ModificaAnagraficaOspite(ByRef DBdata As OdbcConnection, ByVal Codice As String _
                                             , ByVal Nome As String, ByVal Cognome As String, ByVal Azienda As String, ByVal Note As String _
                                             , ByVal DataDa As Integer, ByVal DataA As Integer, ByVal Referente As String, ByVal ChiaveTicket As Integer _
                                             , ByVal StatoApprovazione As StatoApprovazione, ByVal DataApprovazione As DateTime _
                                             , ByVal UtentApprovazione As String _
                                             , ByVal CodiceBadge As String _
                                             , ByVal CodiceSede As String _
                                             ) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdataTran = DBdata.BeginTransaction()

            ' The inner overload logs and returns False rather than throwing. Raising here is what
            ' routes a failed update into the Catch block and its rollback.
            If ModificaAnagraficaOspite(DBdata, DBdataTran, Codice, Nome, Cognome, Azienda, Note, DataDa, DataA, Referente, ChiaveTicket, StatoApprovazione, DataApprovazione, UtentApprovazione, CodiceBadge, CodiceSede) = False Then Throw New Exception("er_ModificaAnagraficaOspite")

            DBdataTran.Commit()

            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if BeginTransaction itself failed, so the guard avoids a
            ' second exception inside the handler.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every editable column of the guest identified by Codice inside the caller's
    ''' transaction. Committing or rolling back is left to the caller; this method only reports
    ''' success as True or False.
    ''' </summary>
    Public Function ModificaAnagraficaOspite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String _
                                             , ByVal Nome As String, ByVal Cognome As String, ByVal Azienda As String, ByVal Note As String _
                                             , ByVal DataDa As Integer, ByVal DataA As Integer, ByVal Referente As String, ByVal ChiaveTicket As Integer _
                                             , ByVal StatoApprovazione As StatoApprovazione, ByVal DataApprovazione As DateTime _
                                             , ByVal UtentApprovazione As String _
                                             , ByVal CodiceBadge As String _
                                             , ByVal CodiceSede As String _
                                             ) As Boolean

        Try
            ' With no valid license the update is refused before any SQL is built, and the method
            ' returns False through the Catch block.
            If Not Login.validLicense Then Throw New Exception("er_validLicense")


            Dim sSQL As String

            sSQL = "UPDATE dt_accessi_osp SET"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE='" & Login.Utente & "',"
            sSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"


            sSQL += " NOME = '" & Utility.ValidateString(Nome, TelnoVan.TelnoVan.MatchType.TestoNormale) & "',"
            sSQL += " COGNOME = '" & Utility.ValidateString(Cognome, TelnoVan.TelnoVan.MatchType.TestoNormale) & "',"
            sSQL += " AZIENDA = '" & Utility.ValidateString(Azienda, TelnoVan.TelnoVan.MatchType.TestoNormale) & "',"
            ' DataDa and DataA are Integers, so they are concatenated without quotes as numeric
            ' literals.
            sSQL += " VALIDITADA = " & DataDa & ","
            sSQL += " VALIDITAA = " & DataA & ","
            sSQL += " NOTE = '" & Utility.ValidateString(Note, TelnoVan.TelnoVan.MatchType.TestoNormale) & "',"
            sSQL += " REFERENTE = '" & Utility.ValidateString(Referente, TelnoVan.TelnoVan.MatchType.TestoNormale) & "',"
            ' ChiaveTicket is quoted here even though it is an Integer, so the column receives it
            ' as text such as '42'.
            sSQL += " CHIAVETICKET = '" & ChiaveTicket & "',"
            sSQL += " STATOAPPROVAZIONE = '" & Utility.ValidateString(StatoApprovazione, TelnoVan.TelnoVan.MatchType.TestoNormale) & "',"

            ' A DateTime left at its default value (New DateTime, i.e. DateTime.MinValue) counts
            ' as "no approval date" and writes SQL NULL. Any other value is written as a quoted
            ' invariant-culture timestamp, e.g. '2000-01-31 14:05:00', so the local culture cannot
            ' change the separators.
            sSQL += " DATAAPPROVAZIONE = " & If(DataApprovazione <> New DateTime, "'" & DataApprovazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'", "NULL") & ","

            sSQL += " UTENTEAPPROVAZIONE = '" & Utility.ValidateString(UtentApprovazione, TelnoVan.TelnoVan.MatchType.TestoNormale) & "',"
            sSQL += " CODICEBADGE = '" & Utility.ValidateString(CodiceBadge, TelnoVan.TelnoVan.MatchType.TestoNormale) & "',"
            sSQL += " CODICESEDE = '" & Utility.ValidateString(CodiceSede, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'"

            sSQL += " WHERE CODICE = '" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'"


            Dim oDBCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)

            Dim AffRow As Integer = oDBCommand.ExecuteNonQuery()

            ' Exactly one row must change. Zero rows means no guest has that code, and more than
            ' one means the code is not unique. Either case fails, so the caller's transaction can
            ' be rolled back.
            If AffRow <> 1 Then Throw New Exception("er_ModificaAnagraficaOspite_" & Codice)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction, records the approval through the innermost
    ''' overload, and commits. The Finally block closes the connection on every path, including the
    ''' early exit from the Catch block.
    ''' </summary>
    Public Function ImpostaApprovazioneospite(ByVal Codice As String _
                                         , ByVal StatoApprovazione As StatoApprovazione _
                                         , ByVal DataApprovazione As DateTime _
                                         , ByVal UtenteApprovazione As String _
                                         , ByVal CodiceBadge As String _
                                         ) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If ImpostaApprovazioneospite(DBdata, DBdataTran, Codice, StatoApprovazione, DataApprovazione, UtenteApprovazione, CodiceBadge) = False Then Throw New Exception("er_ImpostaApprovazioneospite_" & Codice)

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' This runs after either Return. It covers the case where an exception left the
            ' connection open before the explicit Close was reached.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Middle layer: the caller owns the open connection, while this method owns the transaction it
    ''' begins and either commits it or rolls it back.
    ''' </summary>
    Public Function ImpostaApprovazioneospite(ByRef DBdata As OdbcConnection _
                                         , ByVal Codice As String _
                                         , ByVal StatoApprovazione As StatoApprovazione _
                                         , ByVal DataApprovazione As DateTime _
                                         , ByVal UtenteApprovazione As String _
                                         , ByVal CodiceBadge As String _
                                         ) As Boolean
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdataTran = DBdata.BeginTransaction()

            If ImpostaApprovazioneospite(DBdata, DBdataTran, Codice, StatoApprovazione, DataApprovazione, UtenteApprovazione, CodiceBadge) = False Then Throw New Exception("er_ImpostaApprovazioneospite_" & Codice)

            DBdataTran.Commit()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes only the approval columns. When the new state is Confermato and the guest's validity
    ''' has already started, it also inserts an access-register entry in the same transaction, so
    ''' the approval and the entry commit together.
    ''' </summary>
    Public Function ImpostaApprovazioneospite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction _
                                         , ByVal Codice As String _
                                         , ByVal StatoApprovazione As StatoApprovazione _
                                         , ByVal DataApprovazione As DateTime _
                                         , ByVal UtenteApprovazione As String _
                                         , ByVal CodiceBadge As String _
                                         ) As Boolean

        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicense")


            Dim sSQL As String

            sSQL = "UPDATE dt_accessi_osp SET"
            sSQL += " PWDATA=CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE='" & Login.Utente & "',"
            sSQL += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            ' Unlike ModificaAnagraficaOspite, the state is concatenated directly, and the date is
            ' always written as a timestamp. A default DateTime is not mapped to NULL here.
            sSQL += " STATOAPPROVAZIONE = '" & StatoApprovazione & "',"
            sSQL += " DATAAPPROVAZIONE = '" & DataApprovazione.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"

            sSQL += " UTENTEAPPROVAZIONE = '" & Utility.ValidateString(UtenteApprovazione, TelnoVan.TelnoVan.MatchType.TestoNormale) & "',"
            sSQL += " CODICEBADGE = '" & Utility.ValidateString(CodiceBadge, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'"

            sSQL += " WHERE CODICE = '" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'"


            Dim oDBCommand As New OdbcCommand(sSQL, DBdata, DBdataTran)

            Dim AffRow As Integer = oDBCommand.ExecuteNonQuery()

            ' A count other than one aborts before any access entry is written.
            If AffRow <> 1 Then Throw New Exception("er_ModificaAnagraficaOspite_" & Codice)

            If StatoApprovazione = StatoApprovazione.Confermato Then
                ' The record is re-read inside the same transaction so that the just-updated row
                ' is visible, along with its ValiditaDa and CodiceSede.
                Dim AnagraficaOspiteConfermato As AnagraficaOspite = PrelevaAnagraficaOspite(DBdata, DBdataTran, Codice)

                ' An empty code means no usable row came back. Failing here stops an access entry
                ' being created for a guest that could not be read.
                If Trim(AnagraficaOspiteConfermato.Codice) = "" Then Throw New Exception("er_PrelevaAnagraficaOspite_" & Codice)

                ' Today is formatted as yyyyMMdd, the fixed-width year-month-day form that
                ' ValiditaDa is compared against. A guest whose validity starts today or earlier
                ' gets an entry immediately; a guest starting in the future gets none at approval
                ' time.
                If AnagraficaOspiteConfermato.ValiditaDa <= DateTime.Now.ToString("yyyyMMdd") Then
                    ' InserisciAccessoRegistroOspiti reports failure as a result of zero or less.
                    ' The current time is the access time, and the site comes from the stored
                    ' record rather than from the caller.
                    If InserisciAccessoRegistroOspiti(DBdata, DBdataTran, CodiceBadge, Codice, "", "", DateTime.Now, Nothing, AnagraficaOspiteConfermato.CodiceSede) <= 0 Then Throw New Exception("er_InserisciAccessoRegistroOspiti")
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction around the inner overload. Any failure rolls back,
    ''' and Finally closes the connection.
    ''' </summary>
    Public Function ModificaUUIDOspiti(ByVal CodiceOspite As String, ByVal CodiceUUID As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If ModificaUUIDOspiti(DBdata, DBdataTran, CodiceOspite, CodiceUUID) = False Then Throw New Exception("er_ModificaUUIDOspiti_" & CodiceOspite)

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Stores a UUID on one guest. Unlike the other updates in this file it does no license check,
    ''' and its WHERE clause also requires DITTA to be NULL, empty or equal to Login.Azienda.
    ''' </summary>
    Public Function ModificaUUIDOspiti(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceOspite As String, ByVal CodiceUUID As String) As Boolean
        Try
            Dim sSQL As String

            sSQL = "UPDATE dt_accessi_osp "
            sSQL += "SET "
            sSQL += " PWDATA = CURRENT_TIMESTAMP,"
            sSQL += " PWUTENTE = '" & Login.Utente & "',"
            sSQL += " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"

            ' Both the UUID and the guest code are trimmed first, so surrounding spaces neither
            ' get stored nor stop the code from matching.
            sSQL += " UUID = '" & Utility.ValidateString(Trim(CodiceUUID), TelnoVan.TelnoVan.MatchType.TestoNormale) & "'"

            sSQL += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND CODICE = '" & Utility.ValidateString(Trim(CodiceOspite), TelnoVan.TelnoVan.MatchType.TestoNormale) & "'"

            Dim oDBCommand As OdbcCommand

            oDBCommand = New OdbcCommand(sSQL, DBData, DBDataTran)

            Dim AffRows As Integer = oDBCommand.ExecuteNonQuery

            ' Exactly one row must match. A guest belonging to another company is not matched,
            ' which gives zero rows and a failure.
            If AffRows <> 1 Then Throw New Exception("er_ModificaUUIDOspiti_" & CodiceOspite)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection, reads without a transaction, and returns the record, or Nothing if
    ''' anything fails. Finally closes the connection even when the read throws.
    ''' </summary>
    Public Function PrelevaAnagraficaOspite(ByVal Codice As String) As AnagraficaOspite
        Dim DBAzienda As New OdbcConnection
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString

            DBAzienda.Open()

            Dim DBAziendaTran As OdbcTransaction = Nothing

            Dim myOspite As AnagraficaOspite

            myOspite = PrelevaAnagraficaOspite(DBAzienda, DBAziendaTran, Codice)

            DBAzienda.Close()

            Return myOspite
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads on the caller's connection outside any transaction by delegating with a Nothing
    ''' transaction.
    ''' </summary>
    Public Function PrelevaAnagraficaOspite(ByRef DBdata As OdbcConnection, ByVal Codice As String) As AnagraficaOspite
        Try
            Return PrelevaAnagraficaOspite(DBdata, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    Public Function PrelevaAnagraficaOspite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As AnagraficaOspite
        Try
            Dim sSQL As String

            sSQL = "SELECT * FROM dt_accessi_osp WHERE CODICE = ?"

            Dim oDBCommand As OdbcCommand = Nothing

            ' A command on a connection that has a pending transaction must be enlisted in it, so
            ' the transaction is attached whenever the caller supplied one.
            If DBdataTran Is Nothing Then
                oDBCommand = New OdbcCommand(sSQL, DBdata)
            Else
                oDBCommand = New OdbcCommand(sSQL, DBdata, DBdataTran)
            End If
            oDBCommand.Parameters.AddWithValue("@CODICE", If(Codice, ""))
            Dim oDataAdapter As New OdbcDataAdapter(oDBCommand)
            Dim oDataTable As New DataTable
            oDataAdapter.Fill(oDataTable)
            Dim OspitePerGruppo As AnagraficaOspite = Nothing
            ' Each row overwrites the previous result, so with duplicate codes the last row
            ' returned wins. With no rows the result stays Nothing.
            For Each myRiga As Data.DataRow In oDataTable.Rows
                OspitePerGruppo = RiempiStrutturaAnagraficaOspite(myRiga)
            Next
            Return OspitePerGruppo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the code as an Integer, which VB converts to String when calling the inner overload.
    ''' Here, unlike the update wrappers, the error is logged before the rollback.
    ''' </summary>
    Public Function AnnullaAnagraficaOspite(ByVal Codice As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If AnnullaAnagraficaOspite(DBdata, DBdataTran, Codice) = False Then Throw New Exception("er_AnnullaAnagraficaOspite_" & Codice)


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

    ''' <summary>
    ''' Cancels a guest by setting STATO to "A" on its record and on all of its group rows, within
    ''' the caller's transaction.
    ''' </summary>
    Public Function AnnullaAnagraficaOspite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim oFields As New Specialized.StringCollection
            oFields.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'")
            ' The guest row must be flagged exactly once, or the cancellation fails.
            If Utility.SetFlag(DBData, DBDataTran, "dt_accessi_osp", "A", "STATO", oFields) <> 1 Then Throw New Exception("er_AnnullaAnagraficaOspite_" & Codice)


            oFields = New Specialized.StringCollection
            oFields.Add("CODICEOSPITE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'")
            ' The group rows are optional: any count of zero or more is accepted, and only a
            ' negative result is treated as an error.
            If Utility.SetFlag(DBData, DBDataTran, "dt_accessi_ospitigruppi", "A", "STATO", oFields) < 0 Then Throw New Exception("er_AnnullaAbilitazioniOspitiGruppi_" & Codice)


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function EliminaAnagraficaOspite(ByVal Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If EliminaAnagraficaOspite(DBdata, DBdataTran, Codice) = False Then Throw New Exception("er_EliminaAnagraficaOspite_" & Codice)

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

    ''' <summary>
    ''' Deletes the guest record and then its group rows in the same transaction. If the second
    ''' delete fails, the caller's rollback restores the guest as well.
    ''' </summary>
    Public Function EliminaAnagraficaOspite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim myWhere As New Specialized.StringCollection
            Dim myAffectedRow As Integer

            myWhere.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'")
            myAffectedRow = Utility.DeleteRecord(DBData, DBDataTran, "dt_accessi_osp", myWhere, True)
            ' Exactly one guest row must be removed, so a missing code fails before the group rows
            ' are touched.
            If myAffectedRow <> 1 Then Throw New Exception("er_EliminaAnagraficaOspite_" & Codice)

            ' The condition collection is reused. Clearing it first prevents the CODICE filter
            ' from being combined with the CODICEOSPITE filter.
            myWhere.Clear()
            myWhere.Add("CODICEOSPITE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'")
            ' A guest with no group memberships deletes zero rows here, which is still a success.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_accessi_ospitigruppi", myWhere, True) < 0 Then Throw New Exception("er_EliminaOspitiGruppi_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function RipristinaAnagraficaOspite(ByVal Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If RipristinaAnagraficaOspite(DBdata, DBdataTran, Codice) = False Then Throw New Exception("er_RipristinaAnagraficaOspite_" & Codice)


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

    ''' <summary>
    ''' Reverses AnnullaAnagraficaOspite by writing an empty STATO to the guest and its group rows.
    ''' The same rules apply: exactly one guest row, and zero or more group rows.
    ''' </summary>
    Public Function RipristinaAnagraficaOspite(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim oFields As New Specialized.StringCollection
            oFields.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "dt_accessi_osp", "", "STATO", oFields) <> 1 Then Throw New Exception("er_RipristinaAnagraficaOspite_" & Codice)

            oFields = New Specialized.StringCollection
            oFields.Add("CODICEOSPITE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "dt_accessi_ospitigruppi", "", "STATO", oFields) < 0 Then Throw New Exception("er_AnnullaAbilitazioniOspitiGruppi_" & Codice)


            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Releases counter locks in pw_contatori inside its own connection and transaction, choosing
    ''' rows by login or by session as in the inner overload.
    ''' </summary>
    Public Function SbloccaContatoriOspiti(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If SbloccaContatoriOspiti(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaContatori")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the set of counters to release. When SbloccaInteroLogin is True it takes every row
    ''' whose USERINUSE starts with Login.IDLogin, which covers all of that login's sessions.
    ''' Otherwise it takes only the rows of one session. Only counters whose CODICE begins with OSPI
    ''' are included.
    ''' </summary>
    Public Function SbloccaContatoriOspiti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Where As New Specialized.StringCollection

            If SbloccaInteroLogin Then
                Where.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is the optional parameter's default and means "the
                ' current session", so Login.SessionID is used. Any other value is taken as a
                ' session to match.
                If SessionID = "SessionID" Then
                    Where.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Where.Add("USERINUSE='" & SessionID & "'")
                End If
            End If


            Where.Add("CODICE LIKE 'OSPI%'")

            ' False is passed in the position where BloccaRecordOspite passes True, so this call
            ' releases locks instead of taking them.
            If Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", Where, False, "SessionID", "", True) = False Then Throw New Exception("er_SbloccaContarori")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    Public Function BloccaRecordOspite(ByVal Codice As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If BloccaRecordOspite(DBdata, DBdataTran, Codice) = False Then Throw New Exception("er_BloccaRecord")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes a lock on one guest record only if none is present. An existing lock makes the method
    ''' return True without checking who holds it.
    ''' </summary>
    Public Function BloccaRecordOspite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim Where As New Specialized.StringCollection

            Where.Add("CODICE='" & Utility.ValidateString(Codice, TelnoVan.TelnoVan.MatchType.TestoNormale) & "'")

            Dim LockStatus As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Where, "dt_accessi_osp", True)
            If LockStatus.isLock = False Then
                ' The lock is tagged with program "GestioneAccessiHR". SbloccaRecordOspite filters
                ' on that same PRGINUSE value, so locks taken here are the ones it can release.
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_accessi_osp", Where, True, "SessionID", "GestioneAccessiHR", True) = False Then Throw New Exception("er_BloccaRecord")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function SbloccaRecordOspite(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            If SbloccaRecordOspite(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordMagazzino")

            DBdataTran.Commit()

            DBdata.Close()

            Return True
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Releases guest-record locks held by the whole login (a USERINUSE prefix) or by a single
    ''' session. The literal "SessionID" means the current session, as in SbloccaContatoriOspiti.
    ''' </summary>
    Public Function SbloccaRecordOspite(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim Where As New Specialized.StringCollection

            If SbloccaInteroLogin Then
                Where.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    Where.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    Where.Add("USERINUSE='" & SessionID & "'")
                End If
            End If


            ' Restricting PRGINUSE to GestioneAccessiHR leaves alone any locks that other programs
            ' hold on the same table for the same user.
            Where.Add("PRGINUSE='GestioneAccessiHR'")

            If Utility.DBRecordLock(DBdata, DBdataTran, "dt_accessi_osp", Where, False, "GestioneAccessiHR", "", True) = False Then Throw New Exception("er_BloccaRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection, hands it to the overload with a Nothing transaction, and returns its
    ''' list, or Nothing when any step throws. Finally closes the connection on both paths.
    ''' </summary>
    Public Function RecuperaOspitiDaDataAccesso(ByVal Data As Integer) As List(Of AnagraficaOspite)
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString

            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Dim ListaAccessi As List(Of AnagraficaOspite)

            ListaAccessi = RecuperaOspitiDaDataAccesso(DBdata, DBdataTran, Data)

            DBdata.Close()

            Return ListaAccessi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
End Namespace
