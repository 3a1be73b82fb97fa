' Tracks the electronic-invoicing state of sales invoices. Each exchange is stored as a record in
' dt_fattele_state, a summary state is derived from the latest record, and that state and the
' IdSdI are written onto the invoice header in dt_fatven_head. Most operations come in layered
' overloads. The outermost opens its own connection from Login.DBAziendaString, and for state
' records also its own transaction; a middle one takes a connection and passes Nothing as the
' transaction; the innermost does the SQL work. No overload lets an exception escape: each logs
' through Utility.LogRecord and returns -1, False or Esclusa, so callers must check results.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Overload for callers without a transaction. It passes Nothing, so the header and state
    ''' lookups run outside any transaction, and any failure still ends as Esclusa.
    ''' </summary>
    Public Function RecuperaUltimoStatoFattEle(ByRef DBData As Odbc.OdbcConnection, KFatt As Integer) As StatoFatturazioneElettronica
        Try
            Return RecuperaUltimoStatoFattEle(DBData, Nothing, KFatt)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return StatoFatturazioneElettronica.Esclusa
        End Try
    End Function

    ''' <summary>
    ''' Builds the summary state from the final element of the invoice's state-record list. With no
    ''' records the result stays Nessuno, and a notification code outside the listed cases also
    ''' leaves Nessuno. A missing header, an invalid last record or any exception yields Esclusa, so
    ''' Esclusa doubles as the error result.
    ''' </summary>
    Public Function RecuperaUltimoStatoFattEle(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, KFatt As Integer) As StatoFatturazioneElettronica
        Try
            Dim TestataFatt As FunzioniFattureVendita.TestataFatturaVendita = RecuperaTestataFatturaVendita(DBData, DBDataTran, KFatt)
            ' A header key of zero or less means the invoice was not found. Throwing here routes
            ' control to the catch, which returns Esclusa.
            If TestataFatt.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaVendita_" & KFatt)
            End If
            Dim Stato As StatoFatturazioneElettronica = StatoFatturazioneElettronica.Nessuno

            Dim ListaStati As ArrayList = RecuperaStatoFattElettronicaDaChiaveFattura(DBData, DBDataTran, TestataFatt.Chiave)
            If ListaStati.Count > 0 Then
                ' The final list element is taken as the most recent record, so the result depends
                ' on the order in which the list is returned.
                Dim StatoFatt As FunzioniFattureVendita.StatoFattElettronica = ListaStati.Item(ListaStati.Count - 1)
                If StatoFatt.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaStatoFattElettronicaDaChiaveFattura_" & TestataFatt.Chiave)
                End If

                ' A null code is treated as empty, and ToUpper makes matching case-insensitive.
                ' For example, "ne(ok)" becomes "NE(OK)" and maps to Confermata, while a null or
                ' empty code maps to Inviato.
                Select Case If(StatoFatt.StatoNotifica, "").ToUpper
                    Case "IF"
                        Stato = StatoFatturazioneElettronica.Anomalia
                    Case "NE(OK)", "AT", "RC", "MC"
                        Stato = StatoFatturazioneElettronica.Confermata
                    Case "NE(KO)", "DT", "NS"
                        Stato = StatoFatturazioneElettronica.Scartata
                    Case "TX"
                        Stato = StatoFatturazioneElettronica.InviatoSdi
                    Case ""
                        Stato = StatoFatturazioneElettronica.Inviato
                End Select
                ' This runs after the code mapping and overrides it. For example, a record with
                ' code "TX", a token of only spaces and HttpStatus 503 ends as InTransitoVersoSdi,
                ' not InviatoSdi.
                If If(StatoFatt.Token, "").Trim = "" AndAlso StatoFatt.HttpStatus = Net.HttpStatusCode.ServiceUnavailable Then
                    Stato = StatoFatturazioneElettronica.InTransitoVersoSdi
                End If
            End If
            Return Stato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return StatoFatturazioneElettronica.Esclusa
        End Try
    End Function

    Public Function InserisciFattEleStato(ChiaveFatt As Integer, TipoDoc As TipoFattura, NomeDoc As String, UrlDoc As String, Caricato As Boolean, TimeErrore As String, Token As String, ErrorCode As String, TimeNotifica As String, TokenNotifica As String, StatoNotifica As String,
                                          KDoc As Integer, IdSdI As String, NomeNotifica As String, DataOraRic As String, DataOraCons As String, MessageId As String, Note As String, KDocNotifica As Integer, DataInvio As String, Seqnum As Integer, HttpStatus As Net.HttpStatusCode) As Integer
        ' The connection and transaction are owned here. The transaction is committed only when
        ' the inner overload returns a positive key.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim Chiave As Integer = InserisciFattEleStato(DBData, DBDataTran, ChiaveFatt, TipoDoc, NomeDoc, UrlDoc, Caricato, TimeErrore, Token, ErrorCode, TimeNotifica, TokenNotifica, StatoNotifica, KDoc, IdSdI, NomeNotifica, DataOraRic, DataOraCons, MessageId, Note, KDocNotifica, DataInvio, Seqnum, HttpStatus)
            ' The inner overload signals failure by returning -1, or 0 when the key cannot be read
            ' back, instead of throwing. This check turns either result into an exception, so the
            ' catch rolls the insert back.
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciFattEleStato_" & ChiaveFatt)
            End If

            DBDataTran.Commit()
            DBData.Close()

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return -1
        Finally
            ' Closes the connection on the error path, and when Commit throws before the explicit
            ' Close is reached.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one state record and returns its key, or -1 on failure. The INSERT and the key
    ''' read-back share the supplied transaction, so the read sees the row before it is committed.
    ''' </summary>
    Public Function InserisciFattEleStato(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ChiaveFatt As Integer, TipoDoc As TipoFattura, NomeDoc As String, UrlDoc As String, Caricato As Boolean, TimeErrore As String, Token As String, ErrorCode As String, TimeNotifica As String, TokenNotifica As String, StatoNotifica As String,
                                          KDoc As Integer, IdSdI As String, NomeNotifica As String, DataOraRic As String, DataOraCons As String, MessageId As String, Note As String, KDocNotifica As Integer, DataInvio As String, Seqnum As Integer, HttpStatus As Net.HttpStatusCode) As Integer
        Try
            Dim Chiave As Integer = 0

            Dim Sql As String = "INSERT INTO dt_fattele_state (INUSE, USERINUSE, PRGINUSE, PWUTENTE, PWDATA, PWPROGRAMMA, STATO, DITTA, CHIAVE, CHIAVEFATT, TIPODOC, NOMEDOCUMENTO, URLDOCUMENTO, CARICATO, TIMEERRORE, TOKEN, ERRORCODE, TIMENOTIFICA, TOKENNOTIFICA , STATONOTIFICA, KDOC, IDSDI, NOMENOTIFICA, DATAORARIC, DATAORACONS, MESSAGEID, NOTE, KDOCNOTIFICA, DATAINVIO, SEQNUM, HTTPSTATUS) VALUES"
            ' Fixed columns come first: INUSE 0, USERINUSE set to the session id (used later to
            ' read the key back), empty PRGINUSE, empty STATO so the STATO filter in
            ' AggiornaFattEleStato matches, and DITTA set to the company. CHIAVE is then computed
            ' inside the statement as MAX+1, falling back to 1 when the table is empty and MAX is
            ' NULL; an existing maximum of 41 gives 42.
            Sql += "(0,'" & Login.SessionID & "','','" & Login.Utente & "',CURRENT_TIMESTAMP,'" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            ' CHIAVE , 
            Sql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fattele_state AS NEWK),"

            Sql += Utility.ValidateString(CStr(ChiaveFatt), MatchType.Generico_costretto) & ","

            Sql += Utility.ValidateString(CStr(TipoDoc), MatchType.Generico_costretto) + ","
            ' Text values are coalesced from null to empty and trimmed, passed through
            ' ValidateString, then quoted. Numeric keys above also go through ValidateString but
            ' are written without quotes.
            Sql += "'" & Utility.ValidateString(If(NomeDoc, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(UrlDoc, "").Trim, MatchType.Generico_costretto) & "',"
            ' The Boolean is stored in its integer form from Utility.Convert_BooleanToInt.
            Sql += Utility.Convert_BooleanToInt(Caricato) & ","
            Sql += "'" & Utility.ValidateString(If(TimeErrore, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(Token, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(ErrorCode, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(TimeNotifica, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(TokenNotifica, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(StatoNotifica, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += Utility.ValidateString(CStr(KDoc), MatchType.Generico_costretto) & ","
            Sql += "'" & Utility.ValidateString(If(IdSdI, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(NomeNotifica, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(DataOraRic, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(DataOraCons, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(MessageId, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(Note, "").Trim, MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(CStr(KDocNotifica), MatchType.Generico_costretto) & "',"
            Sql += "'" & Utility.ValidateString(If(DataInvio, "").Trim, MatchType.Generico_costretto) & "',"
            ' Seqnum and HttpStatus are appended without ValidateString.
            Sql += CStr(Seqnum) + ","
            Sql += CStr(HttpStatus)
            Sql += ")"

            Dim DBCommand As New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            ' The insert must affect exactly one row; any other count throws, and the method
            ' returns -1.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_InserisciFattEleStato")
            Else
                ' Reads back the highest CHIAVE among rows carrying this session id. Because the
                ' new row carries that id, this gives its key unless another row from the same
                ' session has a higher key.
                Sql = "SELECT MAX(CHIAVE) FROM dt_fattele_state WHERE USERINUSE = '" & Login.SessionID & "'"
                DBCommand = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
                ' Concatenating with "" turns a null scalar into an empty string. In that case
                ' Chiave stays 0, which the wrapper treats as failure.
                Dim ChiaveStr As String = DBCommand.ExecuteScalar & ""
                If Not ChiaveStr = "" Then Chiave = Integer.Parse(ChiaveStr)
            End If

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    Public Function AggiornaFattEleStato(Chiave As Integer, ChiaveFatt As Integer, Tipodoc As TipoFattura, NomeDoc As String, UrlDoc As String, Caricato As Boolean, TimeErrore As String, Token As String, ErrorCode As String, TimeNotifica As String, TokenNotifica As String, StatoNotifica As String, IdSdI As String, NomeNotifica As String, DataOraRic As String, DataOraCons As String, MessageId As String, Note As String, KDocNotifica As Integer, Seqnum As Integer, HttpStatus As Net.HttpStatusCode) As Boolean
        ' Opens its own connection and transaction. The inner overload catches its own errors and
        ' returns False, so Commit still runs when no row matched; the outcome is carried only by
        ' the return value.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction

            Dim bRet As Boolean = AggiornaFattEleStato(DBData, DBDataTran, Chiave, ChiaveFatt, Tipodoc, NomeDoc, UrlDoc, Caricato, TimeErrore, Token, ErrorCode, TimeNotifica, TokenNotifica, StatoNotifica, IdSdI, NomeNotifica, DataOraRic, DataOraCons, MessageId, Note, KDocNotifica, Seqnum, HttpStatus)

            DBDataTran.Commit()
            DBData.Close()

            Return bRet
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passing Nothing as the transaction selects the non-transactional command branch in the
    ''' overload below.
    ''' </summary>
    Public Function AggiornaFattEleStato(ByRef DBData As Odbc.OdbcConnection, Chiave As Integer, ChiaveFatt As Integer, Tipodoc As TipoFattura, NomeDoc As String, UrlDoc As String, Caricato As Boolean, TimeErrore As String, Token As String, ErrorCode As String, TimeNotifica As String, TokenNotifica As String, StatoNotifica As String, IdSdI As String, NomeNotifica As String, DataOraRic As String, DataOraCons As String, MessageId As String, Note As String, KDocNotifica As Integer, Seqnum As Integer, HttpStatus As Net.HttpStatusCode) As Boolean
        Try
            Return AggiornaFattEleStato(DBData, Nothing, Chiave, ChiaveFatt, Tipodoc, NomeDoc, UrlDoc, Caricato, TimeErrore, Token, ErrorCode, TimeNotifica, TokenNotifica, StatoNotifica, IdSdI, NomeNotifica, DataOraRic, DataOraCons, MessageId, Note, KDocNotifica, Seqnum, HttpStatus)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every data column of the one record with key Chiave. KDoc and DataInvio are not
    ''' parameters, so those columns keep their inserted values. Unlike the insert, strings here are
    ''' neither trimmed nor coalesced before ValidateString.
    ''' </summary>
    Public Function AggiornaFattEleStato(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Chiave As Integer, ChiaveFatt As Integer, Tipodoc As TipoFattura, NomeDoc As String, UrlDoc As String, Caricato As Boolean, TimeErrore As String, Token As String, ErrorCode As String, TimeNotifica As String, TokenNotifica As String, StatoNotifica As String, IdSdI As String, NomeNotifica As String, DataOraRic As String, DataOraCons As String, MessageId As String, Note As String, KDocNotifica As Integer, Seqnum As Integer, HttpStatus As Net.HttpStatusCode) As Boolean
        Try
            Dim Sql As String = "UPDATE dt_fattele_state SET PWUTENTE = '" & Login.Utente & "',"
            Sql += " PWDATA = CURRENT_TIMESTAMP,"
            Sql += " PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"
            Sql += " CHIAVEFATT = " & Utility.ValidateString(CStr(ChiaveFatt), MatchType.Generico_costretto) & ","
            Sql += " TIPODOC = " & Utility.ValidateString(CStr(Tipodoc), MatchType.Generico_costretto) & ","
            Sql += " NOMEDOCUMENTO = '" & Utility.ValidateString(NomeDoc, MatchType.Generico_costretto) & "',"
            Sql += " URLDOCUMENTO = '" & Utility.ValidateString(UrlDoc, MatchType.Generico_costretto) & "',"
            Sql += " CARICATO = " & Utility.Convert_BooleanToInt(Caricato) & ","
            Sql += " TIMEERRORE = '" & Utility.ValidateString(TimeErrore, MatchType.Generico_costretto) & "',"
            Sql += " TOKEN = '" & Utility.ValidateString(Token, MatchType.Generico_costretto) & "',"
            Sql += " ERRORCODE = '" & Utility.ValidateString(ErrorCode, MatchType.Generico_costretto) & "',"
            Sql += " TIMENOTIFICA = '" & Utility.ValidateString(TimeNotifica, MatchType.Generico_costretto) & "',"
            Sql += " TOKENNOTIFICA = '" & Utility.ValidateString(TokenNotifica, MatchType.Generico_costretto) & "',"
            Sql += " STATONOTIFICA = '" & Utility.ValidateString(StatoNotifica, MatchType.Generico_costretto) & "',"
            Sql += " IDSDI = '" & Utility.ValidateString(IdSdI, MatchType.Generico_costretto) & "',"
            Sql += " NOMENOTIFICA = '" & Utility.ValidateString(NomeNotifica, MatchType.Generico_costretto) & "',"
            Sql += " DATAORARIC = '" & Utility.ValidateString(DataOraRic, MatchType.Generico_costretto) & "',"
            Sql += " DATAORACONS = '" & Utility.ValidateString(DataOraCons, MatchType.Generico_costretto) & "',"
            Sql += " MESSAGEID = '" & Utility.ValidateString(MessageId, MatchType.Generico_costretto) & "',"
            Sql += " NOTE = '" & Utility.ValidateString(Note, MatchType.Generico_costretto) & "',"
            Sql += " KDOCNOTIFICA = '" & Utility.ValidateString(CStr(KDocNotifica), MatchType.Generico_costretto) & "',"
            Sql += " SEQNUM = " & Seqnum & ","
            Sql += " HTTPSTATUS = " & CInt(HttpStatus)
            ' A record matches only when DITTA is null, empty or the current company and STATO is
            ' null or empty. A key outside those bounds updates zero rows and makes the method
            ' return False.
            Sql += " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '') AND CHIAVE = " & Utility.ValidateString(CStr(Chiave), MatchType.Generico_costretto)

            Dim DBCommand As Odbc.OdbcCommand = Nothing
            ' The command joins the transaction only when one is supplied.
            If DBDataTran IsNot Nothing Then
                DBCommand = New Odbc.OdbcCommand(Sql, DBData, DBDataTran)
            Else
                DBCommand = New Odbc.OdbcCommand(Sql, DBData)
            End If
            ' Success requires exactly one updated row; zero rows or more than one row both end as
            ' False.
            If DBCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaFattEleStato")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AggiornaStatoTestata(Chiave As Integer, Stato As StatoFatturazioneElettronica) As Boolean
        ' Opens a connection but starts no transaction, unlike the state-record wrappers.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim bRet As Boolean = AggiornaStatoTestata(DBData, Chiave, Stato)

            DBData.Close()

            Return bRet
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function AggiornaStatoTestata(ByRef DBData As Odbc.OdbcConnection, Chiave As Integer, Stato As StatoFatturazioneElettronica) As Boolean
        Try
            Return AggiornaStatoTestata(DBData, Nothing, Chiave, Stato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the enum's integer value into STATOFATTELETTRONICA of one invoice header through
    ''' Utility.SetFlag, limited by the listed conditions. Exactly one updated row counts as
    ''' success. The DITTA condition here accepts null or the current company, but not an empty
    ''' string.
    ''' </summary>
    Public Function AggiornaStatoTestata(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Chiave As Integer, Stato As StatoFatturazioneElettronica) As Boolean
        Try
            Dim AddCondition As New System.Collections.Specialized.StringCollection
            AddCondition.Add("(DITTA IS NULL OR DITTA = '" & Login.Azienda & "')")
            AddCondition.Add("(STATO IS NULL OR STATO = '')")
            AddCondition.Add("CHIAVE = " & Chiave)

            Dim NumRecordUpd As Integer = Utility.SetFlag(DBData, DBDataTran, "dt_fatven_head", CInt(Stato), "STATOFATTELETTRONICA", AddCondition)
            If NumRecordUpd <> 1 Then
                Throw New Exception("er_AggiornaStatoTestata_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function AggiornaIdSdiFattura(Chiave As Integer, IdSdi As String) As Boolean
        ' Opens its own connection without a transaction and closes it on every path.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim bRet As Boolean = AggiornaIdSdiFattura(DBData, Chiave, IdSdi)

            DBData.Close()

            Return bRet
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    Public Function AggiornaIdSdiFattura(ByRef DBData As Odbc.OdbcConnection, Chiave As Integer, IdSdi As String) As Boolean
        Try
            Return AggiornaIdSdiFattura(DBData, Nothing, Chiave, IdSdi)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the IdSdI into the IDSDI column of one invoice header, with the same DITTA, STATO and
    ''' CHIAVE conditions as AggiornaStatoTestata. A null IdSdi becomes an empty string through the
    ''' concatenation with "", and padding is trimmed before writing. Anything other than exactly
    ''' one updated row returns False.
    ''' </summary>
    Public Function AggiornaIdSdiFattura(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, Chiave As Integer, IdSdi As String) As Boolean
        Try
            Dim AddCondition As New System.Collections.Specialized.StringCollection
            AddCondition.Add("(DITTA IS NULL OR DITTA = '" & Login.Azienda & "')")
            AddCondition.Add("(STATO IS NULL OR STATO = '')")
            AddCondition.Add("CHIAVE = " & Chiave)

            Dim NumRecordUpd As Integer = Utility.SetFlag(DBData, DBDataTran, "dt_fatven_head", (IdSdi & "").Trim, "IDSDI", AddCondition)
            If NumRecordUpd <> 1 Then
                Throw New Exception("er_AggiornaIdSdiFattura_" & Chiave)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes Chiavi and ListaKFattBollo unchanged to the connection overload. The connection
    ''' opened here is closed on every path.
    ''' </summary>
    Public Function InserisciFattureInCodaInvio(ByVal Chiavi As String, ListaKFattBollo As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim bRet As Boolean = InserisciFattureInCodaInvio(DBData, Chiavi, ListaKFattBollo)

            DBData.Close()

            Return bRet
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction to the overload that does the work.
    ''' </summary>
    Public Function InserisciFattureInCodaInvio(ByRef DBData As Odbc.OdbcConnection, Chiavi As String, ListaKFattBollo As String) As Boolean
        Try
            Return InserisciFattureInCodaInvio(DBData, Nothing, Chiavi, ListaKFattBollo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
