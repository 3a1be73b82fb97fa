' Reads and maintains two tables: dt_timbr_maxstd, which holds seven per-weekday decimal values
' keyed by GIUSTIF, and an_timbratori, which holds device rows with code, description, IP address,
' read type, user, encrypted password and device status. Most operations come as a pair of
' overloads. The outer overload takes no connection: it opens one from Login.DBAziendaString,
' starts a transaction, calls the overload that takes a connection and transaction, then commits
' on success and rolls back otherwise. The inner overload only builds and runs the SQL, so several
' calls can share one transaction owned by the caller. Cancel and restore write 'A' or an empty
' string to STATO, and the read queries return only rows whose STATO is null or empty and whose
' DITTA is empty or equal to Login.Azienda. Errors are logged through Utility.LogRecord and become
' False, Nothing or stResult.er_generico instead of propagating.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniHR

#Region "Dichiarazioni"

#End Region

#Region "MaxStraordinario"

    ''' <summary>
    ''' Rewrites all seven weekday values of the row whose GIUSTIF matches and stamps the audit
    ''' columns, all within the caller's connection and transaction. It never commits or rolls back
    ''' itself, so when it returns False the caller must roll back.
    ''' </summary>
    Public Function ModificaMaxStraord(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Giustif As String, Lunedi As Decimal, Martedi As Decimal, _
                                       Mercoledi As Decimal, Giovedi As Decimal, Venerdi As Decimal, Sabato As Decimal, Domenica As Decimal) As Boolean

        Dim Cmd As Odbc.OdbcCommand
        Dim Sql As String

        Try

            ' PWDATA, PWUTENTE and PWPROGRAMMA record when the row was last changed, by which user
            ' and from which program.
            Sql = "UPDATE dt_timbr_maxstd SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            ' Each value is rounded to six decimals, with midpoints away from zero. The
            ' culture-dependent decimal comma is then replaced with a dot so the SQL literal
            ' parses. Under an Italian culture, 7.1234565 rounds to 7.123457, prints as "7,123457"
            ' and is sent as 7.123457.
            Sql &= " LUNEDI = " & Math.Round(Lunedi, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            Sql &= " MARTEDI = " & Math.Round(Martedi, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            Sql &= " MERCOLEDI = " & Math.Round(Mercoledi, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            Sql &= " GIOVEDI = " & Math.Round(Giovedi, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            Sql &= " VENERDI = " & Math.Round(Venerdi, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            Sql &= " SABATO = " & Math.Round(Sabato, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".") & ","
            Sql &= " DOMENICA = " & Math.Round(Domenica, 6, MidpointRounding.AwayFromZero).ToString().Replace(",", ".")
            ' Concatenating Giustif with an empty string turns Nothing into an empty string before
            ' the value is trimmed and passed through Utility.ValidateString.
            Sql &= " WHERE GIUSTIF = '" & Utility.ValidateString((Giustif & "").Trim, MatchType.NormalText) & "'"

            Cmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)

            ' Any count other than exactly one affected row is a failure, whether nothing matched
            ' or several rows did. A missing GIUSTIF therefore returns False rather than silently
            ' doing nothing.
            If Not Cmd.ExecuteNonQuery = 1 Then
                Throw New Exception("er_ModificaMaxStraord_" & Giustif)
            End If

            ModificaMaxStraord = True

        Catch ex As Exception

            ' The exception is logged and swallowed, so the caller sees only False.
            Utility.LogRecord(ex, Login.Utente)

            ModificaMaxStraord = False

        End Try

    End Function

    ''' <summary>
    ''' Owns its connection and transaction, so the STATO change is committed only when the inner
    ''' overload reports success.
    ''' </summary>
    Public Function AnnullaMaxStraord(Giustif As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            ' A False from the inner overload becomes an exception, which skips the commit and
            ' sends control to the rollback in the Catch.
            If Not AnnullaMaxStraord(DBData, DBDataTran, Giustif) Then
                Throw New Exception("er_AnnullaMaxStraord_" & Giustif)
            End If

            DBDataTran.Commit()

            DBData.Close()

            AnnullaMaxStraord = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' DBDataTran is still Nothing if opening the connection or BeginTransaction failed,
            ' and then there is nothing to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            AnnullaMaxStraord = False

        Finally

            ' On the success path the connection was already closed inside the Try, so this only
            ' acts when an earlier step threw.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Marks the GIUSTIF row as cancelled by setting STATO to 'A' through Utility.SetFlag in the
    ''' caller's transaction. Any SetFlag result other than 1 gives False, and the method leaves the
    ''' rollback to the caller.
    ''' </summary>
    Public Function AnnullaMaxStraord(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Giustif As String) As Boolean

        Try

            Dim Cnd As New Specialized.StringCollection

            ' SetFlag receives its WHERE condition as a ready-made SQL fragment, quoted and
            ' validated here.
            Cnd.Add("GIUSTIF = '" & Utility.ValidateString((Giustif & "").Trim, MatchType.NormalText) & "'")

            If Utility.SetFlag(DBData, DBDataTran, "dt_timbr_maxstd", "A", "STATO", Cnd) <> 1 Then
                Throw New Exception("er_AnnullaMaxStraord_" & Giustif)
            End If

            AnnullaMaxStraord = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            AnnullaMaxStraord = False

        End Try

    End Function

    ''' <summary>
    ''' Follows the same open, begin, delegate, commit or roll back sequence as AnnullaMaxStraord,
    ''' calling the restore overload instead.
    ''' </summary>
    Public Function RipristinaMaxStraord(Giustif As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not RipristinaMaxStraord(DBData, DBDataTran, Giustif) Then
                Throw New Exception("er_RipristinaMaxStraord_" & Giustif)
            End If

            DBDataTran.Commit()

            DBData.Close()

            RipristinaMaxStraord = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            RipristinaMaxStraord = False

        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Reverses a cancellation by writing an empty STATO to the GIUSTIF row. Like the cancel
    ''' overload, it requires SetFlag to report exactly 1 and does not roll back on failure.
    ''' </summary>
    Public Function RipristinaMaxStraord(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Giustif As String) As Boolean

        Try

            Dim Cnd As New Specialized.StringCollection

            Cnd.Add("GIUSTIF = '" & Utility.ValidateString((Giustif & "").Trim, MatchType.NormalText) & "'")

            If Utility.SetFlag(DBData, DBDataTran, "dt_timbr_maxstd", "", "STATO", Cnd) <> 1 Then
                Throw New Exception("er_RipristinaMaxStraord_" & Giustif)
            End If

            RipristinaMaxStraord = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            RipristinaMaxStraord = False

        End Try

    End Function

    ''' <summary>
    ''' Deletes within its own transaction, so a failed deletion leaves the table unchanged after
    ''' the rollback.
    ''' </summary>
    Public Function EliminaMaxStraord(Giustif As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not EliminaMaxStraord(DBData, DBDataTran, Giustif) Then
                Throw New Exception("er_EliminaMaxStraord_EliminaMaxStraord" & Giustif)
            End If

            DBDataTran.Commit()

            DBData.Close()

            EliminaMaxStraord = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            EliminaMaxStraord = False
        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function
    ''' <summary>
    ''' Removes the GIUSTIF row through Utility.DeleteRecord instead of flagging it. Once committed,
    ''' this cannot be undone with RipristinaMaxStraord. Any result other than 1 returns False.
    ''' </summary>
    Public Function EliminaMaxStraord(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Giustif As String) As Boolean

        Try

            Dim Cnd As New Specialized.StringCollection
            Cnd.Add("GIUSTIF = '" & Utility.ValidateString((Giustif & "").Trim, MatchType.NormalText) & "'")

            If Utility.DeleteRecord(DBData, DBDataTran, "dt_timbr_maxstd", Cnd, True) <> 1 Then
                Throw New Exception("er_EliminaMaxStraord_" & Giustif)
            End If

            EliminaMaxStraord = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            EliminaMaxStraord = False

        End Try

    End Function

#End Region

#Region "Dispositivo"

    ''' <summary>
    ''' Maps the row the enumerator currently points at into a Dispositivo by column name, so the
    ''' caller must already have called MoveNext and got True. If any read or late-bound conversion
    ''' throws, the error is logged and the function ends without a Return, which yields Nothing.
    ''' </summary>
    Private Function RiempiStrutturaDispositivo(ByVal RigheDati As IEnumerator) As Dispositivo
        Try
            Return New Dispositivo With {
                .Codice = RigheDati.Current("CODICE"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .IndirizzoIP = RigheDati.Current("INDIRIZZOIP"),
                .TipoLettura = RigheDati.Current("TIPOLETTURA"),
                .Utente = RigheDati.Current("UTENTE"),
                .Password = RigheDati.Current("PASSWORD"),
                .StatoDispositivo = RigheDati.Current("STATODISPOSITIVO")
            }
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and delegates. On any exception the result is
    ''' never assigned, so the caller gets Nothing.
    ''' </summary>
    Public Function RecuperaDispositivo(Codice As String) As Dispositivo

        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaDispositivo = RecuperaDispositivo(DBData, Nothing, Codice)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Convenience overload for a caller with an open connection but no transaction; it passes
    ''' Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaDispositivo(ByRef DBData As Odbc.OdbcConnection,
                                        ByVal Codice As String) As Dispositivo
        Try
            Return RecuperaDispositivo(DBData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one active device by CODICE on the given connection, optionally inside a
    ''' transaction.
    ''' </summary>
    Public Function RecuperaDispositivo(ByRef DBData As Odbc.OdbcConnection,
                                        ByRef DBDataTran As Odbc.OdbcTransaction,
                                        ByVal Codice As String) As Dispositivo
        Try
            ' Excludes rows whose DITTA is set to another company and rows whose STATO is set,
            ' such as devices cancelled with 'A' by AnnullaDispositivo.
            Dim Sql As String = String.Concat("SELECT * FROM an_timbratori WHERE ",
                                              "(DITTA IS NULL OR DITTA = '' OR DITTA = '", Login.Azienda, "') AND ",
                                              "(STATO IS NULL OR STATO = '') AND ",
                                              "CODICE = '", Utility.ValidateString((Codice & "").Trim, MatchType.NormalText), "'")

            Dim Dati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Sql, Nothing)

            ' A Nothing enumerator counts as a query failure and ends in the Catch, so the result
            ' is Nothing.
            If Dati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            ' Starts from an empty Dispositivo, so an unknown code returns an empty object while
            ' an error returns Nothing. Callers tell the two cases apart this way.
            RecuperaDispositivo = New Dispositivo()

            ' Each matching row overwrites the previous result, so if several active rows share a
            ' code, the last one the query returns wins.
            While (Dati.MoveNext())
                RecuperaDispositivo = RiempiStrutturaDispositivo(Dati)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

#End Region

#Region "Lista Dispositivi"

    ''' <summary>
    ''' Opens a dedicated connection and delegates. It returns Nothing on any failure, including a
    ''' connection that cannot open.
    ''' </summary>
    Public Function RecuperaListaDispositiviPerTipoLettura() As Dictionary(Of TipoLettura, List(Of Dispositivo))
        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaListaDispositiviPerTipoLettura = RecuperaListaDispositiviPerTipoLettura(DBData, Nothing)

            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDispositiviPerTipoLettura = Nothing
        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Overload for an open connection without a transaction; it passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaListaDispositiviPerTipoLettura(ByRef DBData As Odbc.OdbcConnection) As Dictionary(Of TipoLettura, List(Of Dispositivo))
        Try
            Return RecuperaListaDispositiviPerTipoLettura(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDispositiviPerTipoLettura = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads every active device visible to the current company and groups the devices by read
    ''' type.
    ''' </summary>
    Public Function RecuperaListaDispositiviPerTipoLettura(ByRef DBData As Odbc.OdbcConnection,
                                                           ByRef DBDataTran As Odbc.OdbcTransaction) As Dictionary(Of TipoLettura, List(Of Dispositivo))
        Try
            ' Uses the same DITTA and STATO filter as RecuperaDispositivo, without the CODICE
            ' condition.
            Dim Sql As String = String.Concat("SELECT * FROM an_timbratori WHERE ",
                                              "(DITTA IS NULL OR DITTA = '' OR DITTA = '", Login.Azienda, "') AND ",
                                              "(STATO IS NULL OR STATO = '')")

            Dim Dati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, Sql, Nothing)

            If Dati Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & Sql)
            End If

            ' When no rows match, an empty dictionary is returned, so Nothing signals only an
            ' error.
            Dim Result As New Dictionary(Of TipoLettura, List(Of Dispositivo))

            While (Dati.MoveNext())
                ' The TIPOLETTURA value is converted to the TipoLettura key by late binding, and a
                ' list is created the first time each type appears. For example, rows A (type 1),
                ' B (type 2) and C (type 1) give {1: [A, C], 2: [B]}, with each list in query
                ' order.
                If Result.ContainsKey(Dati.Current.Item("TIPOLETTURA")) = False Then
                    Result.Add(Dati.Current.Item("TIPOLETTURA"), New List(Of Dispositivo))
                End If
                Result(Dati.Current.Item("TIPOLETTURA")).Add(RiempiStrutturaDispositivo(Dati))
            End While

            Return Result

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDispositiviPerTipoLettura = Nothing
        End Try
    End Function
#End Region

#Region "Modifica"

    ''' <summary>
    ''' Inserts within its own transaction and commits only when the inner overload succeeds.
    ''' </summary>
    Public Function InserisciDispositivo(Codice As String, Descrizione As String, IndirizzoIP As String,
                                         Lettura As TipoLettura, Utente As String, Password As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not InserisciDispositivo(DBData, DBDataTran, Codice, Descrizione, IndirizzoIP, Lettura, Utente, Password) Then
                Throw New Exception("er_InserisciDispositivo_" & Codice)
            End If

            DBDataTran.Commit()

            DBData.Close()

            InserisciDispositivo = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            InserisciDispositivo = False

        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Inserts a new active device row for the current company in the caller's transaction. It does
    ''' not check whether CODICE already exists; ControllaCodDispositivoUnivoco runs that check
    ''' separately.
    ''' </summary>
    Public Function InserisciDispositivo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String,
                                         Descrizione As String, IndirizzoIP As String, Lettura As TipoLettura, Utente As String,
                                         Password As String) As Boolean

        Try

            Dim Cmd As Odbc.OdbcCommand
            Dim Sql As String

            Sql = "INSERT INTO an_timbratori(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICE,DESCRIZIONE,INDIRIZZOIP,TIPOLETTURA,UTENTE,PASSWORD,STATODISPOSITIVO) VALUES"
            ' The fixed leading values are INUSE 0, empty USERINUSE and PRGINUSE, the audit
            ' columns, DITTA from Login.Azienda and an empty STATO. The new row therefore passes
            ' the read queries' active filter at once.
            Sql &= " (0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','" & Login.Azienda & "','',"
            Sql &= "'" & Utility.ValidateString((Codice & "").Trim, MatchType.NormalText) & "',"
            Sql &= "'" & Utility.ValidateString((Descrizione & "").Trim, MatchType.NormalText) & "',"
            Sql &= "'" & Utility.ValidateString((IndirizzoIP & "").Trim, MatchType.NormalText) & "',"
            ' CType of an enum to String gives its numeric value, so TIPOLETTURA is written as an
            ' unquoted number.
            Sql &= CType(Lettura, String) & ","
            Sql &= "'" & Utility.ValidateString((Utente & "").Trim, MatchType.NormalText) & "',"
            ' The trimmed password is stored only in the form returned by Utility.CryptData.
            Sql &= "'" & Utility.CryptData((Password & "").Trim) & "',"
            ' STATODISPOSITIVO always starts at 0 for a new device.
            Sql &= CType(0, String)
            Sql &= ")"

            Cmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)

            ' Any positive affected-row count means success here, whereas the updates in this
            ' class require exactly one row.
            If Not Cmd.ExecuteNonQuery > 0 Then
                Throw New Exception("er_InserisciDispositivo_" & Codice)
            End If

            InserisciDispositivo = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            InserisciDispositivo = False

        End Try

    End Function

    ''' <summary>
    ''' Updates within its own transaction, committing only when the inner overload reports success
    ''' and rolling back otherwise.
    ''' </summary>
    Public Function ModificaDispositivo(Codice As String, Descrizione As String, IndirizzoIP As String, Lettura As TipoLettura, Utente As String, Password As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not ModificaDispositivo(DBData, DBDataTran, Codice, Descrizione, IndirizzoIP, Lettura, Utente, Password) Then

                Throw New Exception("er_ModificaDispositivo_" & Codice)

            End If

            DBDataTran.Commit()
            DBData.Close()
            ModificaDispositivo = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            ModificaDispositivo = False

        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Updates the descriptive fields of the device with the given CODICE in the caller's
    ''' transaction. CODICE itself is never changed. The WHERE clause has no DITTA or STATO
    ''' condition, so a cancelled row is updated as well.
    ''' </summary>
    Public Function ModificaDispositivo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String, Descrizione As String, IndirizzoIP As String, Lettura As TipoLettura, Utente As String, Password As String) As Boolean

        Try

            Dim Cmd As Odbc.OdbcCommand
            Dim Sql As String

            Sql = "UPDATE an_timbratori SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            Sql &= " DESCRIZIONE = '" & Utility.ValidateString((Descrizione & "").Trim, MatchType.NormalText) & "',"
            Sql &= " INDIRIZZOIP = '" & Utility.ValidateString((IndirizzoIP & "").Trim, MatchType.NormalText) & "',"
            Sql &= " TIPOLETTURA = " & CType(Lettura, String) & ","
            Sql &= " UTENTE = '" & Utility.ValidateString((Utente & "").Trim, MatchType.NormalText) & "'"
            ' A blank or Nothing Password leaves the stored encrypted password as it is, so
            ' callers can pass an empty value to keep the current one.
            If (Password & "").Trim <> "" Then
                Sql &= ", PASSWORD = '" & Utility.CryptData((Password & "").Trim) & "'"
            End If
            Sql &= " WHERE CODICE = '" & Utility.ValidateString((Codice & "").Trim, MatchType.NormalText) & "' "

            Cmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)

            ' The update must touch exactly one row; an unknown code gives zero rows and therefore
            ' returns False.
            If Not Cmd.ExecuteNonQuery = 1 Then
                Throw New Exception("er_ModificaDispositivo_" & Codice)
            End If

            ModificaDispositivo = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaDispositivo = False
        End Try

    End Function

#End Region

#Region "Controllo Univocità"

    ''' <summary>
    ''' Opens its own connection and returns the inner result. An er_generico from the inner call is
    ''' rethrown, so it is logged here too, and the Catch still returns er_generico.
    ''' </summary>
    Public Function ControllaCodDispositivoUnivoco(Codice As String) As stResult

        Dim DBData As New Odbc.OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ControllaCodDispositivoUnivoco = ControllaCodDispositivoUnivoco(DBData, Nothing, Codice)

            If ControllaCodDispositivoUnivoco = stResult.er_generico Then
                Throw New Exception("er_ControllaCodDispositivoUnivoco_" & Codice)
            End If

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A Return inside Catch still runs Finally, so the connection is closed before the
            ' value reaches the caller.
            Return stResult.er_generico
        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Overload for an open connection without a transaction; it passes Nothing as the transaction.
    ''' </summary>
    Public Function ControllaCodDispositivoUnivoco(ByRef DBData As Odbc.OdbcConnection, Codice As String) As stResult
        Try
            Return ControllaCodDispositivoUnivoco(DBData, Nothing, Codice)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.er_generico
        End Try
    End Function

    ''' <summary>
    ''' Counts rows with the given CODICE without filtering on DITTA or STATO, so codes of cancelled
    ''' devices and of other companies also count as taken.
    ''' </summary>
    Public Function ControllaCodDispositivoUnivoco(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String) As stResult


        Try

            Dim Cmd As Odbc.OdbcCommand
            Dim Sql As String = "SELECT COUNT(*) FROM an_timbratori WHERE CODICE = '" & Utility.ValidateString((Codice & "").Trim, MatchType.NormalText) & "'"

            Cmd = Nothing
            ' The command is built with or without a transaction, depending on whether the caller
            ' supplied one.
            If DBDataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(Sql, DBData)
            Else
                Cmd = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            End If

            ' ExecuteScalar returns an Object that is compared late-bound with 0. A count of 3
            ' gives er_univocita_dati, and 0 gives ok.
            If Cmd.ExecuteScalar > 0 Then
                Return stResult.er_univocita_dati
            Else
                Return stResult.ok
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.er_generico
        End Try

    End Function

#End Region

#Region "Annullamento"

    ''' <summary>
    ''' Cancels within its own transaction, so STATO changes only if the inner overload succeeds and
    ''' the commit runs.
    ''' </summary>
    Public Function AnnullaDispositivo(Codice As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not AnnullaDispositivo(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_AnnullaDispositivo_" & Codice)
            End If

            DBDataTran.Commit()

            DBData.Close()

            AnnullaDispositivo = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If

            AnnullaDispositivo = False

        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Sets STATO to 'A' on the row with the given CODICE in the caller's transaction, which hides
    ''' the device from RecuperaDispositivo and RecuperaListaDispositiviPerTipoLettura. Any SetFlag
    ''' result other than 1 returns False.
    ''' </summary>
    Public Function AnnullaDispositivo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Codice As String) As Boolean

        Try
            Dim Cnd As New Specialized.StringCollection

            ' The condition is passed to SetFlag as a ready-made SQL fragment, with the code
            ' trimmed and validated before quoting.
            Cnd.Add("CODICE='" & Utility.ValidateString((Codice & "").Trim, MatchType.NormalText) & "'")

            If Utility.SetFlag(DBData, DBDataTran, "an_timbratori", "A", "STATO", Cnd) <> 1 Then
                Throw New Exception("er_AnnullaDispositivo_" & Codice)
            End If

            AnnullaDispositivo = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            AnnullaDispositivo = False

        End Try

    End Function

    ''' <summary>
    ''' Restores a device using its own connection and transaction. It delegates to the overload
    ''' that takes a connection and transaction and commits only when that call reports success.
    ''' </summary>
    Public Function RipristinaDispositivo(Codice As String) As Boolean

        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            If Not RipristinaDispositivo(DBData, DBDataTran, Codice) Then
                Throw New Exception("er_RipristinaDispositivo_" & Codice)
            End If

            DBDataTran.Commit()

            DBData.Close()

            RipristinaDispositivo = True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            If DBDataTran IsNot Nothing Then
                ' Rolls back only when a transaction was started; an error while opening the
                ' connection leaves DBDataTran as Nothing.
                DBDataTran.Rollback()
            End If

            RipristinaDispositivo = False

        Finally

            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try

    End Function
#End Region

End Class
