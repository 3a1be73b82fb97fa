' Maintains two tables: the prize alerts in dt_premi_alert (update, and delete together with their
' linked notifications) and the alert settings in dt_alert_imp (read one, list by type, insert,
' update, delete). Most operations come in pairs or triples: a public wrapper opens its own
' connection from Login.DBAziendaString, begins a transaction where it writes, delegates to the
' overload that takes a connection and transaction, then commits, or rolls back when that overload
' returns False. The inner overloads never commit or roll back themselves, so several of them can
' be chained inside one caller-owned transaction. Every method logs exceptions through
' Utility.LogRecord and reports failure as False or Nothing instead of rethrowing.
Imports System.Data.Odbc
Imports PWKernel.FunzioniPegasoWeb
Partial Public Class FunzioniPremi


#Region "ALERTPREMIO"
    ''' <summary>
    ''' Rewrites every column of one prize alert row inside the caller's transaction. It also
    ''' restamps the audit columns with the current user and application, sets DITTA to the current
    ''' company and clears STATO. It returns False on any failure without rolling back, so the
    ''' caller owning DBdataTran must do that.
    ''' </summary>
    Public Function ModificaAlertPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer, Titolo As String, Descrizione As String, Avviso1 As Date, Categoria As String, UtentiCoinvolti As String,
                                        SendMail As SendMail, Notdest As Boolean, NotAgente As Boolean, NotCapozona As Boolean, NotAssociaz As Boolean, NotConsorzio As Boolean) As Boolean
        Try
            Dim AlertPremio As AlertPremio
            ' The row is read first so that an unknown key stops the update before any SQL is
            ' built.
            AlertPremio = RecuperaAlertPremio(DBdata, DBdataTran, Chiave)
            ' Comparison operators bind left to right here, so this reads (Chiave > 0) = False: a
            ' returned record whose key is zero or negative aborts the update.
            If AlertPremio.Chiave > 0 = False Then Throw New Exception("Er_RecuperaAlertPremio_" & Chiave)

            '---- Trimmo o Formatto eventuali valori 
            Dim strSQL As String = "UPDATE dt_premi_alert SET"
            strSQL &= " PWDATA=" & "CURRENT_TIMESTAMP" & ","
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' STATO is always reset to an empty string on every edit.
            strSQL &= " STATO='" & "" & "',"
            strSQL &= " DITTA='" & Login.Azienda & "',"
            strSQL &= " TITOLO='" & Utility.ValidateString(Titolo & "", TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            strSQL &= " DESCRIZIONE='" & Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            ' The invariant culture and fixed pattern give a four-digit year, then month, day and
            ' 24-hour time, so the literal does not change with the server's regional settings.
            strSQL &= " AVVISO1='" & Avviso1.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',"

            ' Categoria and UtentiCoinvolti are concatenated with "" first so a Nothing argument
            ' reaches ValidateString as an empty string.
            strSQL &= " CATEGORIA='" & Utility.ValidateString(Categoria & "", TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            strSQL &= " UTENTICOINVOLTI='" & Utility.ValidateString(UtentiCoinvolti & "", TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            ' SendMail and the flag columns are written without quotes, so each must render as a
            ' numeric literal.
            strSQL &= " SENDMAIL=" & SendMail & ","
            strSQL &= " NOTDEST=" & Utility.Convert_BooleanToInt(Notdest) & ","
            strSQL &= " NOTAGENTE=" & Utility.Convert_BooleanToInt(NotAgente) & ","
            strSQL &= " NOTCAPOZONA=" & Utility.Convert_BooleanToInt(NotCapozona) & ","
            strSQL &= " NOTASSOCIAZIONE=" & Utility.Convert_BooleanToInt(NotAssociaz) & ","
            strSQL &= " NOTCONSORZIO=" & Utility.Convert_BooleanToInt(NotConsorzio)

            ' Only the row with this key is updated; the check below expects exactly one match.
            strSQL &= " WHERE CHIAVE=" & Chiave

            Dim cmdSQL As New OdbcCommand
            ' A Nothing transaction lets the same code run on a bare connection, for callers that
            ' do not need atomicity.
            If DBdataTran Is Nothing Then
                cmdSQL = New OdbcCommand(strSQL, DBdata)
            Else
                cmdSQL = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' Zero rows, or more than one, counts as failure, and the error text carries the key
            ' of the record read above.
            If cmdSQL.ExecuteNonQuery <> 1 Then Throw New Exception("er_EditALert_" & AlertPremio.Chiave)
            Return True

        Catch ex As Exception
            ' Logging here only reports the failure; any rollback is left to whoever owns the
            ' transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone delete of one prize alert: opens a connection, wraps the delete of the alert and
    ''' its notifications in one transaction so both go or neither does.
    ''' </summary>
    Public Function EliminaAlertPremio(Chiave As Integer) As Boolean
        Dim dbData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            ''Apriamo la connessione
            dbData.ConnectionString = Login.DBAziendaString
            ' If Open fails, DBDataTran is still Nothing, so the catch block skips the rollback
            ' and only logs.
            dbData.Open()

            ''Iniziamo la transazione
            DBDataTran = dbData.BeginTransaction

            ''Eliminiamo
            If EliminaAlertPremio(dbData, DBDataTran, Chiave) = False Then Throw New Exception("Er_Delete")

            ''Committiamo la transazione
            DBDataTran.Commit()
            dbData.Close()
            Return True

        Catch ex As Exception
            ' Undoes the notification delete as well as the alert delete when either step fails.
            If (DBDataTran IsNot Nothing) Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on both paths, closing the connection when an exception left it open before the
            ' explicit Close.
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the notifications linked to the alert first, then the alert row, both on the
    ''' caller's connection and transaction. Nothing is committed here, so a False result must be
    ''' followed by a rollback from the caller to undo a notification delete that already ran.
    ''' </summary>
    Public Function EliminaAlertPremio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As Boolean

        Try
            '/////////Eliminiamo le notifiche collegate a questa chiave
            Dim StringTest As New System.Collections.Specialized.StringCollection
            ' Notifications are matched by origin program 'GestionePremi' and by KORIGINE compared
            ' as text, since the key is wrapped in quotes.
            StringTest.Add("PROGRAMMAORIGINE='GestionePremi' and KORIGINE='" & Chiave & "'")
            Dim ReturnValue As Int32 = Utility.DeleteRecord(DBdata, DBdataTran, "pw_notifiche", StringTest, True)
            ' Only a negative count is an error: an alert with no notifications deletes zero rows
            ' and still proceeds.
            If ReturnValue < 0 Then Throw New Exception("ErrDeleteNotificaAlertPremio_" & Chiave)

            '----------------------------------------------------------
            Dim Stringa As New System.Collections.Specialized.StringCollection
            Stringa.Add("CHIAVE=" & Chiave)
            ReturnValue = Utility.DeleteRecord(DBdata, DBdataTran, "dt_premi_alert", Stringa, True)
            ' The alert itself must be removed exactly once, so an unknown key fails after the
            ' notifications step has already run.
            If ReturnValue <> 1 Then Throw New Exception("ErrDelete")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region


#Region "Impostazione Alert (Imp_alert)"
    ''' <summary>
    ''' Copies the row the enumerator currently points at into a new ImpostazioneAlert; the caller
    ''' must already have called MoveNext. Each column is read late-bound from the DataRow and
    ''' converted implicitly to the member's type, so a value that cannot convert is logged and
    ''' Nothing is returned in place of the struct.
    ''' </summary>
    Private Function RiempiStrutturaImpostazioneAlert(RigheDati As System.Collections.IEnumerator) As ImpostazioneAlert
        Try
            Dim Alert_Imp As New ImpostazioneAlert
            With Alert_Imp
                .Chiave = RigheDati.Current("CHIAVE")
                .Tipologia = RigheDati.Current("TIPOLOGIA")
                .GiorniPrimaInizio = RigheDati.Current("GIORNIPRIMAINIZIO")
                .GiorniDopoInizio = RigheDati.Current("GIORNIDOPOINIZIO")
                .MetaPeriodo = RigheDati.Current("METAPERIODO")
                .GiorniPrimaFine = RigheDati.Current("GIORNIPRIMAFINE")
                .GiorniDopoFine = RigheDati.Current("GIORNIDOPOFINE")
                .Categoria = RigheDati.Current("CATEGORIA")
                .UtentiCoinvolti = RigheDati.Current("UTENTICOINVOLTI")
                .SendMail = RigheDati.Current("SENDMAIL")
                .NotificaDest = RigheDati.Current("NOTDEST")
                .NotificaAgente = RigheDati.Current("NOTAGENTE")
                .NotificaCapozona = RigheDati.Current("NOTCAPOZONA")
                .NotificaAssociazione = RigheDati.Current("NOTASSOCIAZIONE")
                .NotificaConsorzio = RigheDati.Current("NOTCONSORZIO")
            End With
            Return Alert_Imp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience read on a private connection with no transaction; returns Nothing when the key
    ''' is absent or on any error, with no way for the caller to tell which.
    ''' </summary>
    Public Function RecuperaImpostazioneAlert(Chiave As Integer) As ImpostazioneAlert
        Dim dbData As New Odbc.OdbcConnection
        Try
            ''Apriamo la connessione
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            ' Passes Nothing as the transaction, so the inner overload builds a plain command on
            ' this connection.
            Dim Alert_Imp As ImpostazioneAlert = RecuperaImpostazioneAlert(dbData, Nothing, Chiave)
            dbData.Close()
            Return Alert_Imp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Read on a caller's open connection outside any transaction; it only fills in a Nothing
    ''' transaction and delegates.
    ''' </summary>
    Public Function RecuperaImpostazioneAlert(ByRef DBdata As OdbcConnection, Chiave As Integer) As ImpostazioneAlert
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Alert_Imp As ImpostazioneAlert = RecuperaImpostazioneAlert(DBdata, DBdataTran, Chiave)
            Return Alert_Imp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches one settings row by key through a data adapter into a DataTable, then maps it with
    ''' RiempiStrutturaImpostazioneAlert.
    ''' </summary>
    Public Function RecuperaImpostazioneAlert(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As ImpostazioneAlert
        Try
            Dim ImpostazioneAlert As ImpostazioneAlert

            Dim strSQL As String = "SELECT * FROM dt_alert_imp WHERE CHIAVE=" & Chiave
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(strSQL, DBdata)
            Else
                Command = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim ODA As New OdbcDataAdapter(Command)
            Dim dt As New DataTable()
            ODA.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            ' Stays Nothing when the query returns no rows, which is what callers receive for a
            ' missing key.
            ImpostazioneAlert = Nothing
            While RigheDati.MoveNext
                ''Compiliamo la struttura
                ImpostazioneAlert = RiempiStrutturaImpostazioneAlert(RigheDati)
                ' Only the first row is mapped; if several rows shared the key, the first in
                ' result order would win and the rest would be ignored.
                Exit While
            End While

            Return ImpostazioneAlert
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Lists all settings of one type on a private connection; an empty list means no match,
    ''' Nothing means an error.
    ''' </summary>
    Public Function RecuperaListaImpostazioneAlertDaTipologia(Tipologia As String) As ArrayList
        Dim dbData As New Odbc.OdbcConnection
        Try
            ''Apriamo la connessione
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            Dim Lis_Imp As ArrayList = RecuperaListaImpostazioneAlertDaTipologia(dbData, Nothing, Tipologia)
            dbData.Close()
            Return Lis_Imp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same list on a caller's open connection without a transaction.
    ''' </summary>
    Public Function RecuperaListaImpostazioneAlertDaTipologia(ByRef DBdata As OdbcConnection, Tipologia As String) As ArrayList
        Try
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Lis_alert As ArrayList = RecuperaListaImpostazioneAlertDaTipologia(DBdata, DBdataTran, Tipologia)
            Return Lis_alert
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the settings rows whose TIPOLOGIA equals the argument and maps each one in result
    ''' order.
    ''' </summary>
    Public Function RecuperaListaImpostazioneAlertDaTipologia(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Tipologia As String) As ArrayList
        Try
            Dim lis_Impostazioni As New ArrayList
            Dim ImpostazioneAlert As ImpostazioneAlert

            ' ODBC binds ? markers by position, not by name, so the name given to AddWithValue
            ' below has no effect.
            Dim strSQL As String = "SELECT * FROM dt_alert_imp WHERE TIPOLOGIA=?"
            Dim Command As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Command = New OdbcCommand(strSQL, DBdata)
            Else
                Command = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' Concatenating "" sends Nothing as an empty string rather than a null, so it matches
            ' rows whose type is an empty string.
            Command.Parameters.AddWithValue("@Tipologia", Tipologia & "")
            Dim ODA As New OdbcDataAdapter(Command)
            Dim dt As New DataTable()
            ODA.Fill(dt)
            Dim RigheDati As System.Collections.IEnumerator = dt.Rows.GetEnumerator
            While RigheDati.MoveNext
                ''Compiliamo la struttura
                ImpostazioneAlert = RiempiStrutturaImpostazioneAlert(RigheDati)
                ' A row that fails to map adds Nothing to the list instead of stopping the loop,
                ' so callers may see Nothing entries.
                lis_Impostazioni.Add(ImpostazioneAlert)
            End While

            Return lis_Impostazioni
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Standalone insert of one settings row inside its own transaction; the new key is chosen by
    ''' the inner overload.
    ''' </summary>
    Public Function InserisciImpostazioneAlert(Tipologia As String, GiorniPrimaInizio As Integer, GiorniDopoInizio As Integer, MetaPeriodo As Boolean, GiorniPrimaFine As Integer, GiorniDopoFine As Integer,
                                               Categoria As String, UtentiCoinvolti As String, SendMail As FunzioniPegasoWeb.SendMail, Notdest As Boolean, NotAgente As Boolean, NotCapozona As Boolean, NotAssociaz As Boolean, NotConsorzio As Boolean) As Boolean
        Dim dbData As New OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing

        Try
            ''Apriamo la connessione
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            ''Iniziamo la transazione
            dbDataTran = dbData.BeginTransaction
            ' A False result is turned into an exception so the catch block rolls the transaction
            ' back.
            If InserisciImpostazioneAlert(dbData, dbDataTran, Tipologia, GiorniPrimaInizio, GiorniDopoInizio, MetaPeriodo, GiorniPrimaFine, GiorniDopoFine,
                                          Categoria, UtentiCoinvolti, SendMail, Notdest, NotAgente, NotCapozona, NotAssociaz, NotConsorzio) = False Then Throw New Exception("Er_InserisciImpostazioneAlert")

            ''Committiamo la transazione
            dbDataTran.Commit()
            dbData.Close()

            Return True
        Catch ex As Exception
            If Not dbDataTran Is Nothing Then dbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one settings row with key MAX(CHIAVE)+1, read within the same connection and
    ''' transaction as the insert. Lock columns start as INUSE 0 with empty PRGINUSE and USERINUSE,
    ''' STATO is empty and PWDATA takes the database's CURRENT_TIMESTAMP.
    ''' </summary>
    Public Function InserisciImpostazioneAlert(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Tipologia As String, GiorniPrimaInizio As Integer, GiorniDopoInizio As Integer, MetaPeriodo As Boolean, GiorniPrimaFine As Integer,
                                               GiorniDopoFine As Integer, Categoria As String, UtentiCoinvolti As String, SendMail As FunzioniPegasoWeb.SendMail, Notdest As Boolean, NotAgente As Boolean, NotCapozona As Boolean, NotAssociaz As Boolean, NotConsorzio As Boolean) As Boolean

        Try
            ''Predisponiamo la prima chiave disponibile

            Dim prg As Integer = 1
            Dim strSQLChiave As String = "SELECT MAX(CHIAVE) FROM dt_alert_imp "
            ' The three-argument constructor is used whether or not a transaction is present, so
            ' the key query always runs on the caller's transaction.
            Dim cmdSQL As New OdbcCommand(strSQLChiave, DBdata, DBdataTran)
            Dim ReturnValue As String = cmdSQL.ExecuteScalar & ""
            ' On an empty table MAX returns null, the concatenation yields an empty string and prg
            ' stays 1; if the highest key is 7, prg becomes 8.
            If ReturnValue.Trim <> "" Then prg = Integer.Parse(ReturnValue) + 1

            '----------------------------------------------------------

            Dim strSQL As String = "INSERT INTO dt_alert_imp (INUSE,PRGINUSE,USERINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,TIPOLOGIA,GIORNIPRIMAINIZIO,GIORNIDOPOINIZIO,METAPERIODO,GIORNIPRIMAFINE,GIORNIDOPOFINE,CATEGORIA,UTENTICOINVOLTI,SENDMAIL,"
            strSQL &= "NOTDEST,NOTAGENTE,NOTCAPOZONA,NOTASSOCIAZIONE,NOTCONSORZIO)"
            strSQL &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            strSQL &= prg & ","
            ' TIPOLOGIA is cleaned by Utility.ValidateString and quoted into the text, while
            ' CATEGORIA and UTENTICOINVOLTI use the two positional markers below.
            strSQL &= "'" & Utility.ValidateString(Tipologia & "", TelnoVan.TelnoVan.MatchType.Carattere) & "',"
            strSQL &= GiorniPrimaInizio & ","
            strSQL &= GiorniDopoInizio & ","
            strSQL &= Utility.Convert_BooleanToInt(MetaPeriodo) & ","
            strSQL &= GiorniPrimaFine & ","
            strSQL &= GiorniDopoFine & ","
            ' The first ? is CATEGORIA and the second is UTENTICOINVOLTI; the parameters added
            ' later must keep this order.
            strSQL &= "?,"
            strSQL &= "?,"
            ' SendMail, like the flags that follow, is written unquoted into the VALUES list.
            strSQL &= SendMail & ","
            strSQL &= Utility.Convert_BooleanToInt(Notdest) & ","
            strSQL &= Utility.Convert_BooleanToInt(NotAgente) & ","
            strSQL &= Utility.Convert_BooleanToInt(NotCapozona) & ","
            strSQL &= Utility.Convert_BooleanToInt(NotAssociaz) & ","
            strSQL &= Utility.Convert_BooleanToInt(NotConsorzio)
            strSQL &= ")"

            If DBdataTran Is Nothing Then
                cmdSQL = New OdbcCommand(strSQL, DBdata)
            Else
                cmdSQL = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            cmdSQL.Parameters.AddWithValue("@Categoria", Categoria & "")
            cmdSQL.Parameters.AddWithValue("@UtentiCoinvolti", UtentiCoinvolti & "")
            ' Anything other than one inserted row raises an exception with no message, so the log
            ' shows only the generic exception.
            If cmdSQL.ExecuteNonQuery <> 1 Then Throw New Exception

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standalone update of one settings row by key inside its own transaction.
    ''' </summary>
    Public Function ModificaImpostazioneAlert(Chiave As Integer, Tipologia As String, GiorniPrimaInizio As Integer, GiorniDopoInizio As Integer, MetaPeriodo As Boolean, GiorniPrimaFine As Integer, GiorniDopoFine As Integer,
                                              Categoria As String, UtentiCoinvolti As String, SendMail As FunzioniPegasoWeb.SendMail, Notdest As Boolean, NotAgente As Boolean, NotCapozona As Boolean, NotAssociaz As Boolean, NotConsorzio As Boolean) As Boolean
        Dim dbData As New Odbc.OdbcConnection
        Dim dbDataTran As OdbcTransaction = Nothing

        Try
            ''Apriamo la connessione
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            ''Iniziamo la transazione
            dbDataTran = dbData.BeginTransaction
            If ModificaImpostazioneAlert(dbData, dbDataTran, Chiave, Tipologia, GiorniPrimaInizio, GiorniDopoInizio, MetaPeriodo, GiorniPrimaFine, GiorniDopoFine,
                                         Categoria, UtentiCoinvolti, SendMail, Notdest, NotAgente, NotCapozona, NotAssociaz, NotConsorzio) = False Then Throw New Exception("Er_ModificaImpostazioneAlert")
            ''Committiamo la transazione
            dbDataTran.Commit()
            dbData.Close()
            Return True

        Catch ex As Exception
            If Not dbDataTran Is Nothing Then dbDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites all editable columns of one settings row and its audit columns; unlike the
    ''' prize-alert update, it leaves DITTA and STATO untouched. The three text columns are
    ''' positional parameters, bound in the order TIPOLOGIA, CATEGORIA, UTENTICOINVOLTI to match
    ''' their ? markers in the SET clause.
    ''' </summary>
    Public Function ModificaImpostazioneAlert(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer,
                                              Tipologia As String, GiorniPrimaInizio As Integer, GiorniDopoInizio As Integer, MetaPeriodo As Boolean, GiorniPrimaFine As Integer, GiorniDopoFine As Integer,
                                               Categoria As String, UtentiCoinvolti As String, SendMail As FunzioniPegasoWeb.SendMail, Notdest As Boolean, NotAgente As Boolean, NotCapozona As Boolean, NotAssociaz As Boolean, NotConsorzio As Boolean) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_alert_imp SET"
            strSQL &= " PWDATA=" & "CURRENT_TIMESTAMP" & ","
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL &= " TIPOLOGIA=?,"
            strSQL &= " GIORNIPRIMAINIZIO=" & GiorniPrimaInizio & ","
            strSQL &= " GIORNIDOPOINIZIO=" & GiorniDopoInizio & ","
            strSQL &= " METAPERIODO=" & Utility.Convert_BooleanToInt(MetaPeriodo) & ","
            strSQL &= " GIORNIPRIMAFINE=" & GiorniPrimaFine & ","
            strSQL &= " GIORNIDOPOFINE=" & GiorniDopoFine & ","
            strSQL &= " CATEGORIA=?,"
            strSQL &= " UTENTICOINVOLTI=?,"
            strSQL &= " SENDMAIL=" & SendMail & ","
            strSQL &= " NOTDEST=" & Utility.Convert_BooleanToInt(Notdest) & ","
            strSQL &= " NOTAGENTE=" & Utility.Convert_BooleanToInt(NotAgente) & ","
            strSQL &= " NOTCAPOZONA=" & Utility.Convert_BooleanToInt(NotCapozona) & ","
            strSQL &= " NOTASSOCIAZIONE=" & Utility.Convert_BooleanToInt(NotAssociaz) & ","
            strSQL &= " NOTCONSORZIO=" & Utility.Convert_BooleanToInt(NotConsorzio)
            ' The key is an Integer, so its string form contains only digits and an optional sign.
            strSQL &= " WHERE CHIAVE=" & Chiave

            Dim cmdSQL As New OdbcCommand
            If DBdataTran Is Nothing Then
                cmdSQL = New OdbcCommand(strSQL, DBdata)
            Else
                cmdSQL = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' Keep these three AddWithValue calls in the same order as the ? markers; swapping
            ' them would write the values into the wrong columns.
            cmdSQL.Parameters.AddWithValue("@Tipologia", Tipologia & "")
            cmdSQL.Parameters.AddWithValue("@Categoria", Categoria & "")
            cmdSQL.Parameters.AddWithValue("@UtentiCoinvolti", UtentiCoinvolti & "")
            ' An unknown key updates zero rows and makes the method return False.
            If cmdSQL.ExecuteNonQuery <> 1 Then Throw New Exception

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Standalone delete of one settings row by key inside its own transaction.
    ''' </summary>
    Public Function EliminaImpostazioneAlert(Kimp As Integer) As Boolean
        Dim dbData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            ''Apriamo la connessione
            dbData.ConnectionString = Login.DBAziendaString
            dbData.Open()

            ''Iniziamo la transazione
            DBDataTran = dbData.BeginTransaction

            ''Eliminiamo
            If EliminaImpostazioneAlert(dbData, DBDataTran, Kimp) = False Then Throw New Exception("Er_EliminaImpostazioneAlert_" & Kimp)

            ''Committiamo la transazione
            DBDataTran.Commit()
            dbData.Close()
            Return True

        Catch ex As Exception
            ' Rollback is attempted only when the transaction was started, which is not the case
            ' if the connection failed to open.
            If (DBDataTran IsNot Nothing) Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If dbData.State <> ConnectionState.Closed Then dbData.Close()
        End Try
    End Function


    ''' <summary>
    ''' Deletes exactly one settings row by key on the caller's connection and transaction, with no
    ''' cleanup of other tables; zero deleted rows counts as failure and returns False.
    ''' </summary>
    Public Function EliminaImpostazioneAlert(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Kimp As Integer) As Boolean

        Try
            '----------------------------------------------------------
            Dim Stringa As New System.Collections.Specialized.StringCollection
            Stringa.Add("CHIAVE=" & Kimp)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_alert_imp", Stringa, True) <> 1 Then Throw New Exception("Er_EliminaImpostazioneAlert_" & Kimp)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


#End Region


End Class
