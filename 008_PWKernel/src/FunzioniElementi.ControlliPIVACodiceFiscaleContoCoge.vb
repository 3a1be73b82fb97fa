' Element records are locked and released, and new VAT numbers, tax codes and ledger accounts are
' checked against existing elements, all over ODBC on the company database. Most operations come
' in overloads. One opens its own connection, one reuses a caller's connection, and one reuses a
' caller's connection plus an optional transaction and does the real work. Only the lock and
' counter-release wrappers open a transaction, committing on success and rolling back on any
' exception. Failures are logged through Utility.LogRecord and reported as error-code strings or
' False rather than thrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web.HttpContext

Partial Public Class FunzioniElementi

    ''' <summary>
    ''' Runs the transactional overload inside its own connection and transaction. If anything
    ''' throws, the work is rolled back and logged, and the function ends without an explicit
    ''' return, so the caller gets the default value of ModalitaScheda.
    ''' </summary>
    Public Function ImpostaModalitaSchedaElemento(ByVal CodiceElemento As String, ByVal TipoElemento As String, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim dbTran As OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            dbTran = DBdata.BeginTransaction
            Dim ModScheda As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaSchedaElemento(DBdata, dbTran, CodiceElemento, TipoElemento, RecordLock, ModalitaDaImpostare)
            dbTran.Commit()

            DBdata.Close()

            Return ModScheda
        Catch ex As Exception
            If Not dbTran Is Nothing Then
                dbTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Also covers the path where the commit or the close was never reached because of an
            ' exception.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Chooses the sheet mode from the lock state of the an_enti row matching CODICE and TIPO. If
    ''' this session already holds the lock, it gives Update, or ReadOnly when "visualizza" was
    ''' asked and the release call succeeds. If another session holds it, it gives ReadOnly. If the
    ''' row is unlocked, it takes the lock only for "modifica" and gives Update on success. Any
    ''' other request, including the default empty string, gives ReadOnly. Both mode strings are
    ''' compared case-insensitively.
    ''' </summary>
    Public Function ImpostaModalitaSchedaElemento(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                  ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                                  ByVal CodiceElemento As String,
                                                  ByVal TipoElemento As String,
                                                  ByRef RecordLock As RecordLock,
                                                  Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try

            Dim ModSCheda As ModalitaScheda = Nothing

            Dim SQLConditions As New Collections.Specialized.StringCollection
            ' Quotes are doubled because these conditions are pasted into SQL text, not bound as
            ' parameters. The "& """ turns Nothing into an empty string.
            SQLConditions.Add("CODICE='" & (CodiceElemento & "").Replace("'", "''") & "'")
            SQLConditions.Add("TIPO='" & (TipoElemento & "").Replace("'", "''") & "'")
            ' RecordLock is ByRef, so the caller gets the lock details (isLock, UserCode) read
            ' here, whatever mode is chosen.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, SQLConditions, "an_enti", True)

            If RecordLock.isLock = True Then
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' These conditions narrow the call to the row held by this session under
                        ' the GestioneElementi program, so a lock owned by anyone else is left
                        ' untouched.
                        SQLConditions.Add("USERINUSE='" & Login.SessionID & "'")
                        SQLConditions.Add("PRGINUSE='GestioneElementi'")
                        If Utility.DBRecordLock(DBdata, DBdataTran, "an_enti", SQLConditions, False, "SessionID", "GestioneElementi", True) = True Then
                            ModSCheda = ModalitaScheda.ReadOnly
                        Else
                            ModSCheda = ModalitaScheda.Update
                        End If
                    Else
                        ModSCheda = ModalitaScheda.Update
                    End If
                Else
                    ' The record belongs to another session, so it is only shown and its lock is
                    ' left as it is.
                    ModSCheda = ModalitaScheda.ReadOnly
                    'Lasciare da diabolik il record
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' The lock is taken only on an explicit "modifica" request. If BloccaRecord
                    ' fails, for example because another session got there first, the sheet falls
                    ' back to read-only.
                    If BloccaRecord(DBdata, DBdataTran, CodiceElemento, TipoElemento) Then
                        ModSCheda = ModalitaScheda.Update
                    Else
                        ModSCheda = ModalitaScheda.ReadOnly
                    End If
                Else
                    ModSCheda = ModalitaScheda.ReadOnly
                End If
            End If
            Return ModSCheda
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure, including a lock check that throws, degrades to read-only instead of
            ' granting edit rights.
            Return ModalitaScheda.ReadOnly
        End Try
    End Function

    ''' <summary>
    ''' Wraps the transactional overload in its own connection and transaction. A False from the
    ''' inner call is turned into an exception, so the transaction is rolled back and the caller
    ''' receives False.
    ''' </summary>
    Public Function SbloccaContatoriElemento(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim dbTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            dbTran = DBdata.BeginTransaction
            If Not SbloccaContatoriElemento(DBdata, dbTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaContatori")
            End If
            dbTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            If Not dbTran Is Nothing Then
                dbTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds the conditions for the pw_contatori rows whose CODICE starts with ELEMENTO and calls
    ''' Utility.DBRecordLock with False on them. With SbloccaInteroLogin the match is every
    ''' USERINUSE starting with the login id, so it covers all of that login's sessions. Otherwise
    ''' it is one session: the literal default "SessionID" is a marker meaning the current
    ''' Login.SessionID, and any other value is used as given.
    ''' </summary>
    Public Function SbloccaContatoriElemento(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                             ByRef DBdataTran As OdbcTransaction,
                                             ByVal SbloccaInteroLogin As Boolean,
                                             Optional ByVal SessionID As String = "SessionID") As Boolean
        Try

            Dim SqlConditions As New Collections.Specialized.StringCollection
            If SbloccaInteroLogin = True Then
                SqlConditions.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    SqlConditions.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    SqlConditions.Add("USERINUSE='" & (SessionID & "").Replace("'", "''") & "'")
                End If
            End If
            SqlConditions.Add("CODICE LIKE 'ELEMENTO%'")

            If Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", SqlConditions, False, "SessionID", "", True) = False Then
                Throw New Exception("er_SbloccaContarori")
            End If

            Return True

        Catch ex As Exception
            ' After logging, the function falls off the end, which returns the Boolean default
            ' False, so a failure reaches the wrapper as False.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and runs the check with no transaction. It returns "" when the
    ''' VAT number is accepted, otherwise the error or warning code from the main overload. An
    ''' unexpected exception gives "er_controllopartitaivaunivoca".
    ''' </summary>
    Public Function ControllaPIVAUnivoca(ByVal PartitaIva As String,
                                         ByVal Nazione As String,
                                         ByVal WhereConditions As System.Collections.Specialized.StringCollection) As String
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim err As String = ""
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim dbTran As OdbcTransaction = Nothing
            err = ControllaPIVAUnivoca(DBData, dbTran, PartitaIva, Nazione, WhereConditions)
            If (err & "").Trim <> "" Then
                Return err
            Else
                Return ""
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllopartitaivaunivoca"
        Finally
            ' CBool of the state enum is True for any state other than Closed, so the connection
            ' is closed whenever it is open.
            If CBool(DBData.State) = True Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Lets a caller that already holds a connection run the check outside any transaction by
    ''' passing Nothing.
    ''' </summary>
    Public Function ControllaPIVAUnivoca(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                         ByVal PartitaIva As String,
                                         ByVal Nazione As String,
                                         ByVal WhereConditions As System.Collections.Specialized.StringCollection) As String
        Dim err As String = ""
        Try
            err = ControllaPIVAUnivoca(DBdata, Nothing, PartitaIva, Nazione, WhereConditions)
            If (err & "").Trim <> "" Then
                Return err
            Else
                Return ""
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllopartitaivaunivoca"
        End Try
    End Function
    ''' <summary>
    ''' Looks up Nazione in an_nazioni and returns "at_nazione" if it is missing, and
    ''' "er_partitaivavuota" for a blank number. Only EU nations (UE true) are checked further:
    ''' length is checked per country prefix, then an_enti is searched for the same number in the
    ''' current company or in rows with no company. Non-EU nations always pass. The number is
    ''' upper-cased first, so the prefix and the match ignore case.
    ''' </summary>
    Public Function ControllaPIVAUnivoca(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                         ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                         ByVal PartitaIva As String,
                                         ByVal Nazione As String,
                                         ByVal WhereConditions As System.Collections.Specialized.StringCollection) As String
        Try

            If (PartitaIva & "").Trim = "" Then Return "er_partitaivavuota"
            PartitaIva = PartitaIva.ToUpper
            Dim SQLString As String = "SELECT * FROM an_nazioni WHERE CODICE=?"

            Dim CmdRow As System.Data.Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                CmdRow = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                CmdRow = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            CmdRow.Parameters.AddWithValue("@CODICE", Nazione & "")

            Using myRow As System.Data.Odbc.OdbcDataReader = CmdRow.ExecuteReader()
            If myRow.Read() Then
                If CBool(myRow("UE")) Then

                    ' Example: input "12345678901" with PREFISSONAZIONE2 "IT". The first two
                    ' characters "12" differ, so the value becomes "IT12345678901". A number
                    ' shorter than two characters makes Substring throw, which ends in
                    ' "er_controllopartitaivaunivoca".
                    If PartitaIva.Substring(0, 2).ToUpper <> myRow("PREFISSONAZIONE2").ToString.ToUpper Then PartitaIva = myRow("PREFISSONAZIONE2").ToString.ToUpper & PartitaIva
                    ' Prefixes not listed below keep this default range of exactly 11 characters
                    ' after the prefix.
                    Dim kmin As Int32 = 11
                    Dim kmax As Int32 = 11
                    Select Case PartitaIva.Substring(0, 2).ToUpper
                        Case "AT"
                            kmin = 9
                            kmax = 9
                        Case "BE"
                            kmin = 10
                            kmax = 10
                        Case "BG"
                            kmin = 9
                            kmax = 10
                        Case "CY"
                            kmin = 9
                            kmax = 9
                        Case "CZ"
                            kmin = 8
                            kmax = 10
                        Case "DE"
                            kmin = 9
                            kmax = 9
                        Case "DK"
                            kmin = 8
                            kmax = 8
                        Case "EE"
                            kmin = 9
                            kmax = 9
                        Case "EL"
                            kmin = 9
                            kmax = 9
                        Case "ES"
                            kmin = 9
                            kmax = 9
                        Case "FI"
                            kmin = 8
                            kmax = 8
                        Case "FR"
                            kmin = 11
                            kmax = 11
                        Case "GB"
                            kmin = 5
                            kmax = 12
                        Case "HR"
                            kmin = 11
                            kmax = 11
                        Case "HU"
                            kmin = 8
                            kmax = 8
                        Case "IE"
                            kmin = 8
                            kmax = 9
                        Case "IT"
                            kmin = 11
                            kmax = 11
                        Case "LT"
                            kmin = 9
                            kmax = 12
                        Case "LU"
                            kmin = 8
                            kmax = 8
                        Case "LV"
                            kmin = 11
                            kmax = 11
                        Case "MT"
                            kmin = 8
                            kmax = 8
                        Case "NL"
                            kmin = 12
                            kmax = 12
                        Case "PL"
                            kmin = 10
                            kmax = 10
                        Case "PT"
                            kmin = 9
                            kmax = 9
                        Case "RO"
                            kmin = 2
                            kmax = 10
                        Case "SE"
                            kmin = 12
                            kmax = 12
                        Case "SI"
                            kmin = 8
                            kmax = 8
                        Case "SK"
                            kmin = 10
                            kmax = 10
                    End Select
                    ' The length is counted after the two-character prefix. "IT12345678901" leaves
                    ' 11, which fits IT's 11..11. "DE12345" leaves 5, below DE's minimum of 9, so
                    ' it gives "er_lunghezzapartitaiva".
                    If PartitaIva.Substring(2, PartitaIva.Length - 2).Length < kmin OrElse PartitaIva.Substring(2, PartitaIva.Length - 2).Length > kmax Then Return "er_lunghezzapartitaiva"

                    ' Replace strips every occurrence of the prefix, not only the leading one, so
                    ' the search runs on the bare number, e.g. "12345678901".
                    PartitaIva = PartitaIva.Replace(myRow("PREFISSONAZIONE2").ToString.ToUpper, "")
                    ' The reader must be closed before the next command runs on the same
                    ' connection.
                    myRow.Close()

                    SQLString = "SELECT COUNT(CODICE) from an_enti WHERE (DITTA='' OR DITTA=? OR DITTA IS NULL) AND PARTITAIVA like ?"
                    If Not WhereConditions Is Nothing Then
                        ' Each extra condition is appended as raw SQL text, so callers must pass
                        ' already-valid, already-escaped fragments, for example to exclude the
                        ' element being edited.
                        For Each sC As String In WhereConditions
                            SQLString &= " AND " & sC
                        Next

                    End If

                    If DBdataTran Is Nothing Then
                        CmdRow = New Odbc.OdbcCommand(SQLString, DBdata)
                    Else
                        CmdRow = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
                    End If
                    CmdRow.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
                    ' The bare number is wrapped in % on both sides, so stored values with or
                    ' without a country prefix, or with other surrounding text, all count as
                    ' matches.
                    CmdRow.Parameters.AddWithValue("@PARTITAIVA", "%" & PartitaIva & "%")

                    ' Any match at all makes the number non-unique. A warning code is returned
                    ' rather than an error code.
                    If CmdRow.ExecuteScalar > 0 Then Return "at_pivaunivoco"
                End If
            Else
                Return "at_nazione"
            End If
            End Using

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controllopartitaivaunivoca"
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, runs the check with no transaction and closes it. A failure to
    ''' connect is logged and reported as False, the same as "not unique".
    ''' </summary>
    Public Function ControllaCodiceFiscaleUnivoco(ByVal CodiceFiscale As String,
                                                  ByVal CodiceElementoEscludi As String) As Boolean
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim dbtran As OdbcTransaction = Nothing
            Dim ris As Boolean = ControllaCodiceFiscaleUnivoco(DBdata, dbtran, CodiceFiscale, CodiceElementoEscludi)
            DBdata.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's connection and passes Nothing for the transaction.
    ''' </summary>
    Public Function ControllaCodiceFiscaleUnivoco(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                  ByVal CodiceFiscale As String,
                                                  ByVal CodiceElementoEscludi As String) As Boolean
        Try
            Return ControllaCodiceFiscaleUnivoco(DBdata, Nothing, CodiceFiscale, CodiceElementoEscludi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when no an_enti row has this CODICEFISCALE, ignoring the row whose CODICE
    ''' equals CodiceElementoEscludi. The exclusion clause and its parameter are added only when
    ''' that code is non-blank. Both depend on the same test so the ? placeholders and the bound
    ''' values stay in step.
    ''' </summary>
    Public Function ControllaCodiceFiscaleUnivoco(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                                  ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                                  ByVal CodiceFiscale As String,
                                                  ByVal CodiceElementoEscludi As String) As Boolean
        Try
            Dim SQLString As String = "SELECT COUNT(*) FROM an_enti WHERE CODICEFISCALE=?"
            If (CodiceElementoEscludi & "").Trim <> "" Then
                SQLString &= " AND CODICE<>?"
            End If
            Dim CmdRow As System.Data.Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                CmdRow = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                CmdRow = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            CmdRow.Parameters.AddWithValue("@CODICEFISCALE", CodiceFiscale & "")
            If (CodiceElementoEscludi & "").Trim <> "" Then
                CmdRow.Parameters.AddWithValue("@CODICE", CodiceElementoEscludi)
            End If

            Dim res As Object = CmdRow.ExecuteScalar

            ' A missing or DBNull count is treated as zero, i.e. the tax code is unique.
            If res Is Nothing OrElse IsDBNull(res) Then Return True

            If Int32.Parse(res) = 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are reported as False, so a failed check blocks the save the same way a
            ' duplicate would.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection and returns the main overload's result directly. The Finally
    ''' block still closes the connection after the return value has been computed.
    ''' </summary>
    Public Function ControllaUtilizzoContoCoge(ByVal CodConto As String,
                                               ByVal RagSociale As String,
                                               ByVal CodFisc As String,
                                               ByVal PartitaIva As String,
                                               ByVal Nazione As String,
                                               ByVal CodElementoEscl As String,
                                               ByRef EleControllo As String) As String
        Dim DBdata As New System.Data.Odbc.OdbcConnection
        Dim err As String = ""
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim dbTran As OdbcTransaction = Nothing
            Return ControllaUtilizzoContoCoge(DBdata, dbTran, CodConto, RagSociale, CodFisc, PartitaIva, Nazione, CodElementoEscl, EleControllo)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaUtilizzoContoCoge"
        Finally
            If CBool(DBdata.State) = True Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's connection and passes Nothing for the transaction. EleControllo is
    ''' passed through ByRef, so the conflicting element code still reaches the caller.
    ''' </summary>
    Public Function ControllaUtilizzoContoCoge(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                               ByVal CodConto As String,
                                               ByVal RagSociale As String,
                                               ByVal CodFisc As String,
                                               ByVal PartitaIva As String,
                                               ByVal Nazione As String,
                                               ByVal CodElementoEscl As String,
                                               ByRef EleControllo As String) As String
        Dim Errore As String = ""
        Try

            Return ControllaUtilizzoContoCoge(DBdata, Nothing, CodConto, RagSociale, CodFisc, PartitaIva, Nazione, CodElementoEscl, EleControllo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaUtilizzoContoCoge"
        End Try
    End Function
    ''' <summary>
    ''' A ledger account may be shared only by elements with the same identity data. Every other
    ''' element using CONTOSTANDARD is read from vl_enti_pfin, skipping CodElementoEscl when it is
    ''' given. The first qualifying row whose company name, VAT number, tax code or nation differs
    ''' sets EleControllo to that element's code and returns "er_attribuzioneconto". An empty string
    ''' means no conflict.
    ''' </summary>
    Public Function ControllaUtilizzoContoCoge(ByRef DBdata As System.Data.Odbc.OdbcConnection,
                                 ByRef DBdataTran As System.Data.Odbc.OdbcTransaction,
                                 ByVal CodConto As String,
                                 ByVal RagSociale As String,
                                 ByVal CodFisc As String,
                                 ByVal PartitaIva As String,
                                 ByVal Nazione As String,
                                 ByVal CodElementoEscl As String,
                                 ByRef EleControllo As String) As String
        Dim myrow As OdbcDataReader = Nothing
        Try

            Dim cmd As OdbcCommand

            ' These values are concatenated into the SQL text, so they go through
            ' Utility.ValidateString with the SQL match type instead of being bound as parameters.
            Dim sc As String = "SELECT * FROM vl_enti_pfin WHERE CONTOSTANDARD='" & Utility.ValidateString((CodConto & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            If (CodElementoEscl & "").Trim <> "" Then
                sc &= " AND CODICE<>'" & Utility.ValidateString((CodElementoEscl & "").Trim, TelnoVan.TelnoVan.MatchType.SQL) & "'"
            End If

            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sc, DBdata)
            Else
                cmd = New OdbcCommand(sc, DBdata, DBdataTran)
            End If
            myrow = cmd.ExecuteReader

            Do While myrow.Read
                ' Only rows with an empty STATO and a DATAOBSOLESCENZA that is present and
                ' numerically 0 are compared. Rows with any other date, or a blank one, are
                ' skipped. A non-numeric date makes Int32.Parse throw, which gives
                ' "er_ControllaUtilizzoContoCoge".
                If (myrow("STATO") & "").trim = "" AndAlso (myrow("DATAOBSOLESCENZA") & "").trim <> "" AndAlso Int32.Parse(myrow("DATAOBSOLESCENZA")) = 0 Then
                    ' Both sides are trimmed except Nazione on the parameter side, so a padded
                    ' nation argument counts as different. Example: an existing row "ROSSI SRL"/IT
                    ' with the same VAT and tax code conflicts with a new element named "ROSSI
                    ' SPA".
                    If (myrow("RAGIONE") & "").trim <> (RagSociale & "").Trim OrElse (myrow("PARTITAIVA") & "").trim <> (PartitaIva & "").Trim OrElse (myrow("CODICEFISCALE") & "").trim <> (CodFisc & "").Trim OrElse (myrow("NAZIONE") & "").trim <> Nazione Then
                        EleControllo = (myrow("CODICE") & "").trim
                        Return "er_attribuzioneconto"
                    End If
                End If
            Loop
            myrow.Close()
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaUtilizzoContoCoge"
        Finally
            ' Also closes the reader on the early "er_attribuzioneconto" return and when an
            ' exception is thrown, since neither path reaches the explicit Close.
            If myrow IsNot Nothing AndAlso Not myrow.IsClosed Then
                myrow.Close()
            End If
        End Try
    End Function

End Class
