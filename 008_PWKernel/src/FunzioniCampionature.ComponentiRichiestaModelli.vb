' Reads and writes request components (rows of dt_camp_rich_com) and models (rows of an_camp_mod)
' for FunzioniCampionature. Most operations come in pairs. A public overload opens its own ODBC
' connection from Login.DBAziendaString, starts a transaction and calls the overload that takes a
' connection and transaction; it commits on success or rolls back and returns a failure value. The
' inner overloads run the SQL on the caller's connection, so several can share one transaction;
' they log exceptions through Utility.LogRecord and report failure by returning False, -1 or
' Nothing instead of throwing. Audit and company columns come from the shared Login state, and
' model rows are locked and unlocked through USERINUSE and PRGINUSE.
Imports System.Data
Imports System.Data.Odbc
Imports TelnoVan.Utility.TelnoVan
Imports PWKernel.PWPasswordManager

Partial Public Class FunzioniCampionature

#Region "MODELLI"

    ''' <summary>
    ''' Reads every component row with the given CHIAVERICHIESTA on the caller's connection and
    ''' transaction, mapping each row through RiempiStrutturaComponentiRichiesta. It returns an
    ''' empty list when no rows match and Nothing when the read fails, so callers must tell these
    ''' two results apart.
    ''' </summary>
    Public Function RecuperaComponenti_DaChiaveRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveRichiesta As Integer) As List(Of ComponenteRichiesta)
        Try
            Dim query = "SELECT * FROM dt_camp_rich_com WHERE CHIAVERICHIESTA=" & ChiaveRichiesta
            Dim RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, query, Nothing)
            ' A Nothing enumerator is turned into an exception so that the failure is logged
            ' together with the query text.
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & query)

            Dim lista = New List(Of PWKernel.FunzioniCampionature.ComponenteRichiesta)
            While RigheDati.MoveNext
                lista.Add(RiempiStrutturaComponentiRichiesta(RigheDati))
            End While

            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the transactional insert inside a transaction of its own and commits only if that
    ''' overload reports success; any failure is logged, rolled back and returned as False.
    ''' </summary>
    Public Function InserisciComponenteRichiesta(ChiaveRichiesta As Integer, Tipo As TipoRigaComponente, CodiceProd As String, DescProd As String, Qta As Integer, Um As String, Nota As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not InserisciComponenteRichiesta(DBData, DBDataTran, ChiaveRichiesta, Tipo, CodiceProd, DescProd, Qta, Um, Nota) Then
                Throw New Exception("er_InserisciComponenteRichiesta")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' attempted only when a transaction was actually started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            ' On the error paths the connection is still open and is closed here; on success it
            ' was already closed after the commit.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one component row in the caller's transaction. INUSE is 0 and USERINUSE and PRGINUSE
    ''' are empty, so the row starts unlocked, and STATO is empty. Each text value is turned from
    ''' Nothing into an empty string, trimmed and passed through Utility.ValidateString before being
    ''' quoted. Returns True only when exactly one row was inserted.
    ''' </summary>
    Public Function InserisciComponenteRichiesta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveRichiesta As Integer, Tipo As TipoRigaComponente, CodiceProd As String, DescProd As String, Qta As Integer, Um As String, Nota As String) As Boolean
        Try

            Dim query As String

            query = "INSERT INTO dt_camp_rich_com (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVERICHIESTA,TIPO,CODPROD,DESCPROD,QUANTITA,UM,NOTA)"
            ' The new CHIAVE is computed inside the INSERT as one more than the table's current
            ' maximum, or 1 when the table is empty. For example, an existing maximum of 41 gives
            ' 42. The audit columns take the current user, application tab and company from Login.
            query &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," &
                 "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_camp_rich_com AS NEWK)," &
                 ChiaveRichiesta & "," & Tipo & "," &
                 "'" & Utility.ValidateString(If(CodiceProd, "").Trim(), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "'," &
                 "'" & Utility.ValidateString(If(DescProd, "").Trim(), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "'," &
                 Qta & "," &
                 "'" & Utility.ValidateString(If(Um, "").Trim(), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "'," &
                 "'" & Utility.ValidateString(If(Nota, "").Trim(), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "'"
            query &= ")"

            Dim myDBDataCmd As New OdbcCommand(query, DBdata, DBdataTran)
            ' Any affected-row count other than 1 is treated as a failure and ends in a False
            ' result.
            If myDBDataCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("Er_InserisciComponenteRichiesta")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes one component by its own CHIAVE inside a private transaction, rolling back and
    ''' returning False if the inner delete fails.
    ''' </summary>
    Public Function EliminaComponenteRichiesta(Chiave As Integer) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            If Not EliminaComponenteRichiesta(DBData, DBDataTran, Chiave) Then
                Throw New Exception("er_EliminaComponenteRichiesta_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes through Utility.DeleteRecord and requires a reported count of exactly 1, so a key
    ''' that matches no row (count 0) is a failure. Chiave is passed ByRef but is only read here.
    ''' </summary>
    Public Function EliminaComponenteRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean
        Try
            Dim Cond As New Specialized.StringCollection
            Cond.Add("CHIAVE=" & Chiave)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_camp_rich_com", Cond, True) <> 1 Then
                Throw New Exception("er_EliminaComponenteRichiesta_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the transactional update; a missing row or a failed update rolls the transaction back
    ''' and returns False.
    ''' </summary>
    Public Function ModificaComponenteRichiesta(Chiave As Integer, Tipo As TipoRigaComponente, CodiceProd As String, DescProd As String, Qta As Integer, UM As String, Nota As String) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not ModificaComponenteRichiesta(DBData, DBDataTran, Chiave, Tipo, CodiceProd, DescProd, Qta, UM, Nota) Then
                Throw New Exception("er_ModificaComponenteRichiesta")
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return True

        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Updates a component's type, product code, description, quantity, unit and note, and
    ''' refreshes PWDATA, PWUTENTE and PWPROGRAMMA. It first loads the row with
    ''' RecuperaComponenteRichiesta and continues only if the returned Chiave is positive.
    ''' CHIAVERICHIESTA, DITTA and the lock columns are left untouched. Unlike the insert, the text
    ''' values are not trimmed before validation.
    ''' </summary>
    Public Function ModificaComponenteRichiesta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Tipo As TipoRigaComponente, CodiceProd As String, DescProd As String, Qta As Integer, UM As String, Nota As String) As Boolean

        Try
            If RecuperaComponenteRichiesta(DBdata, DBdataTran, Chiave).Chiave <= 0 Then
                Throw New Exception("er_RecuperaComponenteRichiesta_" & Chiave)
            End If

            Dim query As String = "UPDATE dt_camp_rich_com SET"
            query &= " PWDATA=CURRENT_TIMESTAMP,"
            query &= " PWUTENTE='" & Login.Utente & "',"
            query &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            query &= " TIPO= " & Tipo & ","
            query &= " CODPROD='" & Utility.ValidateString(If(CodiceProd, ""), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "',"
            query &= " DESCPROD='" & Utility.ValidateString(If(DescProd, ""), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "',"
            query &= " QUANTITA=" & Qta & ","
            query &= " UM='" & Utility.ValidateString(If(UM, ""), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "',"
            query &= " NOTA='" & Utility.ValidateString(If(Nota, ""), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "'"
            query &= " WHERE CHIAVE = " & Chiave

            Dim myDBDataCmd As New OdbcCommand(query, DBdata, DBdataTran)
            ' The update must change exactly one row; zero or several changed rows make the method
            ' return False.
            If myDBDataCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaComponenteRichiesta")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a Modello from the enumerator's current row, reading CHIAVE, CODICE, DESCRIZIONE and
    ''' REVISIONE. If a column is missing or a value cannot be converted to the property's type, the
    ''' error is logged and Nothing is returned.
    ''' </summary>
    Private Function RiempiStrutturaModello(RigheDati As IEnumerator(Of DataRow)) As Modello
        Try
            Dim ret = New Modello With {
                .Chiave = RigheDati.Current("CHIAVE"),
                .Codice = RigheDati.Current("CODICE"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .Revisione = RigheDati.Current("REVISIONE")
         }

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection without a transaction and returns the model for the key. It returns
    ''' Nothing when opening or reading fails.
    ''' </summary>
    Public Function RecuperaModello(ChiaveModello As Integer) As Modello
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ret = RecuperaModello(DBdata, Nothing, ChiaveModello)
            DBdata.Close()

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload for callers that already hold an open connection but no transaction; it passes
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaModello(ByRef DBdata As Odbc.OdbcConnection, ChiaveModello As Integer) As Modello
        Try
            Return RecuperaModello(DBdata, Nothing, ChiaveModello)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the an_camp_mod row with the given CHIAVE. If several rows were returned, the last one
    ''' read wins.
    ''' </summary>
    Public Function RecuperaModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveModello As Integer) As Modello

        Try
            Dim query = "SELECT * FROM an_camp_mod WHERE CHIAVE=" & ChiaveModello
            Dim RigheDati = Utility.GetIEnumerator(DBdata, DBdataTran, query, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & query)

            ' Starting from a new Modello means a key with no row returns a default instance
            ' rather than Nothing; Nothing is reserved for a failed read.
            Dim ret As New Modello
            While RigheDati.MoveNext
                ret = RiempiStrutturaModello(RigheDati)
            End While

            Return ret

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the highest revision for the key: 0 when there is none
    ''' and -1 on failure.
    ''' </summary>
    Public Function RecuperaMaxRevisioneModello(ChiaveModello As Integer) As Integer

        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Revisione As Integer = RecuperaMaxRevisioneModello(DBdata, Nothing, ChiaveModello)
            DBdata.Close()

            Return Revisione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Overload for an existing connection without a transaction; the Integer key is converted to
    ''' text to reach the String overload.
    ''' </summary>
    Public Function RecuperaMaxRevisioneModello(ByRef DBdata As Odbc.OdbcConnection, ChiaveModello As Integer) As Integer
        Try
            Return RecuperaMaxRevisioneModello(DBdata, Nothing, ChiaveModello)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Takes the key as a String and parses it after trimming; text that is not an integer raises
    ''' an exception and returns -1. The maximum is taken only over rows whose DITTA is empty or
    ''' equals the current company.
    ''' </summary>
    Public Function RecuperaMaxRevisioneModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveModello As String) As Integer
        Try

            Dim Revisione As Integer = 0
            Dim ChiaveNumerica As Integer
            If Not Integer.TryParse(If(ChiaveModello, "").Trim(), ChiaveNumerica) Then Throw New Exception("er_ChiaveModello_" & ChiaveModello)
            Dim Query = "SELECT MAX(REVISIONE) FROM an_camp_mod WHERE (DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & ChiaveNumerica

            Dim DBDataCmd As OdbcCommand = Nothing
            ' The transaction is attached to the command only when one is supplied, because an
            ' ODBC command on a connection with a pending transaction must be enlisted in it.
            If DBdataTran Is Nothing Then
                DBDataCmd = New OdbcCommand(Query, DBdata)
            Else
                DBDataCmd = New OdbcCommand(Query, DBdata, DBdataTran)
            End If


            Dim ris = DBDataCmd.ExecuteScalar
            ' MAX returns NULL when no row matches, so DBNull or blank results leave Revisione at
            ' 0. For example, a key with revisions 0, 1 and 3 returns 3.
            If ris IsNot Nothing AndAlso ris IsNot DBNull.Value AndAlso (ris & "").trim <> "" Then Revisione = Integer.Parse(ris)

            Return Revisione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1

        End Try
    End Function

    ''' <summary>
    ''' Creates a model in a private transaction and returns its new CHIAVE. A result of 0 or less
    ''' from the inner insert is turned into a rollback and -1.
    ''' </summary>
    Public Function InserisciModello(Codice As String, Descrizione As String, Revisione As Integer) As Integer
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim NuovaChiave = InserisciModello(DBdata, DBdataTran, Codice, Descrizione, Revisione)
            If NuovaChiave <= 0 Then Throw New Exception("Er_InsModello")

            DBdataTran.Commit()
            DBdata.Close()

            Return NuovaChiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a model row with INUSE 0 and USERINUSE set to the current session id. Its key is
    ''' MAX(CHIAVE)+1, or 1 for an empty table. It then reads the new key back in the same
    ''' transaction, where the row just inserted is visible. Returns 0 if that read comes back blank
    ''' and -1 on error.
    ''' </summary>
    Public Function InserisciModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, Codice As String, Descrizione As String, Revisione As Integer) As Integer

        Try
            Dim query As String

            query = "INSERT INTO an_camp_mod (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CODICE,DESCRIZIONE,REVISIONE)"
            query &= " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "',''," &
                "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_camp_mod AS NEWK)," &
                           "'" & Utility.ValidateString(If(Codice, ""), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "'," &
                           "'" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED) & "'," &
                           "" & Revisione
            query &= ")"

            Dim DBDataCmd As New OdbcCommand(query, DBdata, DBdataTran)
            If DBDataCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("Er_InserisciDettaglioModello")


            Dim lastID As Integer = 0
            ' Tagging USERINUSE with Login.SessionID on insert is what lets this query find the
            ' new row. The new key exceeds every existing key, so it is also the largest key for
            ' this session. For example, if the session already tagged rows 5 and 9 and the insert
            ' produced 12, MAX returns 12.
            query = "SELECT MAX(CHIAVE) FROM an_camp_mod WHERE USERINUSE = '" & Login.SessionID & "'"
            DBDataCmd = New OdbcCommand(query, DBdata, DBdataTran)
            Dim ris As String = DBDataCmd.ExecuteScalar & ""
            If ris.Trim() <> "" Then lastID = Integer.Parse(ris)

            Return lastID

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Changes a model's description in a private transaction; the key is also included in the
    ''' logged error text.
    ''' </summary>
    Public Function ModificaModello(ChiaveModello As Integer, Descrizione As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not ModificaModello(DBdata, DBdataTran, ChiaveModello, Descrizione) Then
                Throw New Exception("er_ModificaModello_" & ChiaveModello)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes only DESCRIZIONE, trimmed and with Nothing treated as empty, through Utility.SetFlag
    ''' on the row with the matching CHIAVE. Any reported count other than 1 is a failure.
    ''' </summary>
    Public Function ModificaModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveModello As Integer, Descrizione As String) As Boolean
        Try

            Dim Cond As New Specialized.StringCollection
            Cond.Add("CHIAVE = " & ChiaveModello)

            If Utility.SetFlag(DBdata, DBdataTran, "an_camp_mod", If(Descrizione, "").Trim, "DESCRIZIONE", Cond) <> 1 Then
                Throw New Exception("er_ModificaModello_" & ChiaveModello)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the transactional overload in a private transaction; the key arrives as text and is
    ''' parsed by that overload.
    ''' </summary>
    Public Function AnnullaModello(ChiaveModello As String) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AnnullaModello(DBdata, DBdataTran, ChiaveModello) Then
                Throw New Exception("er_AnnullaModello_" & ChiaveModello)
            End If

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
    ''' Writes "A" into STATO through Utility.SetFlag and does not delete the row. The key string
    ''' must parse as an integer after trimming, and exactly one row must be updated.
    ''' </summary>
    Public Function AnnullaModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef ChiaveModello As String) As Boolean
        Try
            Dim ChiaveNumerica As Integer
            If Not Integer.TryParse(If(ChiaveModello, "").Trim(), ChiaveNumerica) Then Throw New Exception("er_AnnullaModello_" & ChiaveModello)

            Dim Cond As New Specialized.StringCollection
            Cond.Add("CHIAVE = " & ChiaveNumerica)

            If Utility.SetFlag(DBdata, DBdataTran, "an_camp_mod", "A", "STATO", Cond) <> 1 Then
                Throw New Exception("er_AnnullaModello_" & ChiaveModello)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the locking overload in a private transaction so that the lock is committed on its own.
    ''' </summary>
    Public Function BloccaRecordModello(ChiaveModello As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction


            If Not BloccaRecordModello(DBdata, DBdataTran, ChiaveModello) Then
                Throw New Exception("er_BloccaRecordModello")
            End If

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
    ''' Checks the lock with Utility.IsDBRecordLock and calls Utility.DBRecordLock only when no lock
    ''' is reported. It passes the current session id and the program name "GestioneCampionature",
    ''' which the unlock condition below matches. When a lock is already reported, the method
    ''' returns True without taking one.
    ''' </summary>
    Public Function BloccaRecordModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ChiaveModello As Integer) As Boolean
        Try
            Dim Cond As New Specialized.StringCollection
            Cond.Add("CHIAVE=" & ChiaveModello)

            If Not Utility.IsDBRecordLock(DBdata, DBdataTran, Cond, "an_camp_mod", True).isLock Then
                If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_camp_mod", Cond, True, Login.SessionID, "GestioneCampionature", True) Then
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
    ''' The default value "SessionID" is a marker that the inner overload replaces with
    ''' Login.SessionID.
    ''' </summary>
    Public Function SbloccaRecordModello(SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SbloccaRecordModello(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordModello")
            End If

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
    ''' Releases model locks by calling Utility.DBRecordLock with False, under a condition built
    ''' from the arguments. Every condition also requires PRGINUSE to be 'GestioneCampionature', so
    ''' locks recorded under other program names are not matched.
    ''' </summary>
    Public Function SbloccaRecordModello(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, SbloccaInteroLogin As Boolean, Optional SessionID As String = "SessionID") As Boolean
        Try
            Dim Cond As New Specialized.StringCollection

            If SbloccaInteroLogin Then
                ' A LIKE prefix match on Login.IDLogin covers every USERINUSE value that begins
                ' with that login id, not a single session.
                Cond.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' When the marker "SessionID" arrives unchanged, the current session's own id is
                ' used.
                If SessionID = "SessionID" Then
                    Cond.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    ' Single quotes are doubled so that an id containing a quote stays a single
                    ' SQL string literal.
                    Cond.Add("USERINUSE='" & If(SessionID, "").Replace("'", "''") & "'")
                End If
            End If

            Cond.Add("PRGINUSE='GestioneCampionature'")

            ' The literal "SessionID" and the program name are passed to the unlock call as they
            ' stand; the rows to release are chosen by Cond.
            If Not Utility.DBRecordLock(DBdata, DBdataTran, "an_camp_mod", Cond, False, "SessionID", "GestioneCampionature", True) Then
                Throw New Exception("er_DBRecordLock")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
