' Reads, inserts, updates and deletes rows of dt_cespiti_prat and dt_cespiti_ric over ODBC. The
' public overloads that take no connection open their own from Login.DBAziendaString, and for
' writes they also start a transaction. They then hand off to overloads that take a connection and
' a transaction and pass that transaction to every command, so each step commits or rolls back
' together. Failures are logged through Utility.LogRecord with Login.Utente and reported as False,
' -1 or a default Pratica rather than thrown. When a pratica is inserted with a ticket key, an
' activity is also written to that ticket through FunzioniTicket in the same transaction.
Imports PWKernel
Imports System.Web
Imports GarnoTec.FunzioniCommenti
Imports TelnoVan.TelnoVan

Namespace Global.PWKernel
Partial Public Class FunzioniCespiti

#Region "struct"

    '******************************************************
    '*** 						STRUCT							***
    '******************************************************


#End Region

#Region "NuovaRichiesta"

    ''' <summary>
    ''' Removes a request's notes first, then its attachments, then its own dt_cespiti_ric row, all
    ''' on the caller's connection and transaction. Any failing step throws inside the Try, is
    ''' logged, and returns False. This method never rolls back, so deletions already made stay
    ''' pending in the caller's transaction until the caller commits or rolls back.
    ''' </summary>
    Public Function EliminaNuovaRichiesta(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByRef DBArchivio As Data.Odbc.OdbcConnection, ByRef DBArchivioTran As Data.Odbc.OdbcTransaction, ByRef Chiave As Int32, ByVal UsaDitta As Boolean) As Boolean
        Try
            ' UsaDitta goes through CInt, so True is passed as -1 and False as 0.
            Dim NoteAssociate As ArrayList = RecuperaNoteTestataNuovaRichiesta(DBdata, DBdataTran, Chiave, False, CInt(UsaDitta))
            Dim Nota As New FunzioniCommenti.Nota
            For Each Nota In NoteAssociate
                ' A note whose deletion does not return True stops the whole removal before any
                ' attachment or the request row is touched.
                If Not EliminaNotaTestataNuovaRichiesta(DBdata, DBdataTran, Nota.Chiave, UsaDitta) = True Then
                    Throw New Exception("er_EliminaNotaAssociata")
                End If
            Next
            ' Attachments are fetched with the data connection but deleted with both the data and
            ' archive connections and their transactions.
            Dim AllegatiAssociate As ArrayList = RecuperaAllegatiNuovaRichiesta(DBdata, DBdataTran, Chiave, UsaDitta, Nothing)
            Dim Allegato As New AllegatoNuovaRichiesta
            For Each Allegato In AllegatiAssociate
                If Not EliminaAllegatoNuovaRichiesta(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Allegato.Chiave,
                                                     UsaDitta) = True Then
                    Throw New Exception("er_EliminaAllegatoAssociato")
                End If
            Next

            Dim WhereFields As New Specialized.StringCollection
            ' Chiave is an Int32, so the condition holds only digits, for example "CHIAVE=42".
            WhereFields.Add("CHIAVE=" & Chiave)
            ' Only exactly one deleted row counts as success. Zero rows (a missing key) or more
            ' than one throws ErrDelete, so the method returns False.
            If Not Utility.DeleteRecord(DBdata, DBdataTran, "dt_cespiti_ric", WhereFields, True) = 1 Then
                Throw New Exception("ErrDelete")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Pratica"

    '******************************************************
    '*** 				TABELLA DT_CESPITI_PRAT				***
    '******************************************************
    Private Function RiempiStrutturaPratica(ByVal RigheDati As IEnumerator) As Pratica
        ' Copies the row an enumerator currently points at, so the caller must already have called
        ' MoveNext. If a column is missing or a value cannot be assigned, the error is logged and
        ' the function ends without a Return, so the caller gets the default Pratica value.
        Try
            Dim Dato As Pratica
            With Dato
                .Chiave = RigheDati.Current.Item("CHIAVE")
                .DataImmissione = RigheDati.Current.Item("DATAIMMISSIONE")
                .DataAssegnazione = RigheDati.Current.Item("DATAASSEGNAZIONE")
                .UtenteImmissione = RigheDati.Current.Item("UTENTEIMMISSIONE")
                .UtenteAssegnato = RigheDati.Current.Item("UTENTEASSEGNATO")
                .Oggetto = RigheDati.Current.Item("OGGETTO")
                .Descrizione = RigheDati.Current.Item("DESCRIZIONE")
                .DataChiusura = RigheDati.Current.Item("DATACHIUSURA")
                .UtenteChiusura = RigheDati.Current.Item("UTENTECHIUSURA")
                ' Only the six listed states are copied as they are. Any other stored value falls
                ' back to Nuova, so a value matching none of the six reads back as Nuova.
                Select Case RigheDati.Current.Item("STATOPRATICA")
                    Case StatoPratica.Assegnata
                        .StatoPratica = StatoPratica.Assegnata
                    Case StatoPratica.Approvata
                        .StatoPratica = StatoPratica.Approvata
                    Case StatoPratica.NonApprovata
                        .StatoPratica = StatoPratica.NonApprovata
                    Case StatoPratica.Confermata
                        .StatoPratica = StatoPratica.Confermata
                    Case StatoPratica.ApprovataConOrdine
                        .StatoPratica = StatoPratica.ApprovataConOrdine
                    Case StatoPratica.ConfermataConOrdine
                        .StatoPratica = StatoPratica.ConfermataConOrdine
                    Case Else
                        .StatoPratica = StatoPratica.Nuova
                End Select
                .UnitaProduttiva = RigheDati.Current.Item("UNITAPRODUTTIVA")
                .TipoProgetto = RigheDati.Current.Item("TIPOPROGETTO")
                .TipoCosto = RigheDati.Current.Item("TIPOCOSTO")
                .Cespiti = RigheDati.Current.Item("CESPITI")
                .ChiaveRichiesta = RigheDati.Current.Item("CHIAVERICHIESTA")
                .Numero = RigheDati.Current.Item("NUMERO")
                .ChiaveTicket = RigheDati.Current.Item("CHIAVETICKET")
            End With
            Return Dato
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function
    ''' <summary>
    ''' Opens and owns its own connection. Finally closes it only when an exception left it open;
    ''' the normal path closes it before returning.
    ''' </summary>
    Public Function RecuperaPratica(Chiave As Int32, ByVal UsaDitta As Boolean) As Pratica
        Dim DBdata As New Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RetValue As Pratica = RecuperaPratica(DBdata, Nothing, Chiave, UsaDitta)
            DBdata.Close()
            Return RetValue
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection without a transaction, so the connection must already be open.
    ''' </summary>
    Public Function RecuperaPratica(ByRef DBdata As System.Data.Odbc.OdbcConnection, Chiave As Int32, ByVal UsaDitta As Boolean) As Pratica
        Try
            Return RecuperaPratica(DBdata, Nothing, Chiave, UsaDitta)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function
    Public Function RecuperaPratica(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal Chiave As Int32, ByVal UsaDitta As Boolean) As Pratica
        Try
            Dim StrSQL As String = "SELECT * FROM dt_cespiti_prat WHERE CHIAVE=" & Chiave
            ' With UsaDitta, a row matches when its DITTA is null, empty, or equal to the current
            ' company. Rows with no company are therefore visible to every company.
            If UsaDitta Then StrSQL = StrSQL & " AND  (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Dim SQLCommand As Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New Data.Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                SQLCommand = New Data.Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' When Login.Azienda is Nothing it is bound as "", so only rows whose DITTA is null or
            ' empty match.
            If UsaDitta Then SQLCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim SQLDataReader As New Data.Odbc.OdbcDataAdapter(SQLCommand)
            Dim SQLDataResult As New DataTable
            SQLDataReader.Fill(SQLDataResult)
            Dim RigheDati As IEnumerator = SQLDataResult.Rows.GetEnumerator
            Dim Dato As Pratica
            ' Every matching row is filled and the last one wins. With no rows, Dato keeps its
            ' default value, which callers receive as "not found".
            While RigheDati.MoveNext
                Dato = RiempiStrutturaPratica(RigheDati)
            End While
            Return Dato
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function
    ''' <summary>
    ''' Same path as RecuperaPratica, except the company comes from DittaDaUsare instead of
    ''' Login.Azienda.
    ''' </summary>
    Public Function RecuperaPraticaConDitta(Chiave As Int32, ByVal DittaDaUsare As String) As Pratica
        Dim DBdata As New Data.Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RetValue As Pratica = RecuperaPraticaConDitta(DBdata, Nothing, Chiave, DittaDaUsare)
            DBdata.Close()
            Return RetValue
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaPraticaConDitta(ByRef DBdata As System.Data.Odbc.OdbcConnection, Chiave As Int32, ByVal DittaDaUsare As String) As Pratica
        Try
            Return RecuperaPraticaConDitta(DBdata, Nothing, Chiave, DittaDaUsare)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function
    Public Function RecuperaPraticaConDitta(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ByVal Chiave As Int32, ByVal DittaDaUsare As String) As Pratica
        Try
            Dim StrSQL As String = "SELECT * FROM dt_cespiti_prat WHERE CHIAVE=" & Chiave
            ' The company filter is added only when DittaDaUsare is non-blank after trimming.
            ' Nothing, "" or "  " return the row whatever its DITTA. The parameter at the bind
            ' step is not trimmed, so " A" is compared with its leading space.
            If If(DittaDaUsare, "").Trim <> "" Then StrSQL = StrSQL & " AND  (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Dim SQLCommand As Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New Data.Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                SQLCommand = New Data.Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            If If(DittaDaUsare, "").Trim <> "" Then SQLCommand.Parameters.AddWithValue("@DITTA", DittaDaUsare)
            Dim SQLDataReader As New Data.Odbc.OdbcDataAdapter(SQLCommand)
            Dim SQLDataResult As New DataTable
            SQLDataReader.Fill(SQLDataResult)
            Dim RigheDati As IEnumerator = SQLDataResult.Rows.GetEnumerator
            Dim Dato As Pratica
            While RigheDati.MoveNext
                Dato = RiempiStrutturaPratica(RigheDati)
            End While
            Return Dato
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and transaction and commits only when the inner overload returns a
    ''' positive key. Otherwise it rolls back both the new row and any ticket activity, and returns
    ''' -1.
    ''' </summary>
    Public Function InserisciPratica(ByVal Oggetto As String, ByVal Descrizione As String,
                                     ByVal StatoPratica As StatoPratica, ByVal UtenteAssegnato As String,
                                     ByVal DataAssegnazione As Integer,
                                     ByVal UnitaProduttiva As String, ByVal TipoProgetto As String,
                                     ByVal TipoCosto As String, ByVal Cespiti As String, ByVal ChiaveRichiesta As Int32,
                                     ByVal Numero As String, ByVal ChiaveTicket As Int32,
                                     ByVal UsaDitta As Boolean) As Integer
        Dim DBdata As New Data.Odbc.OdbcConnection
        Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            Dim NuovaChiave As Integer = InserisciPratica(DBdata, DBdataTran, Oggetto, Descrizione, StatoPratica,
                                                          UtenteAssegnato, DataAssegnazione, UnitaProduttiva,
                                                          TipoProgetto, TipoCosto, Cespiti, ChiaveRichiesta, Numero,
                                                          ChiaveTicket,
                                                          UsaDitta)
            ' The inner overload returns -1 on any failure, so a non-positive key is the failure
            ' signal.
            If Not NuovaChiave > 0 Then
                Throw New Exception("Er_InserisciPratica")
            Else
                DBdataTran.Commit()
                DBdata.Close()
                Return NuovaChiave
            End If
        Catch Err As Exception
            ' DBdataTran is still Nothing only when the failure came before BeginTransaction, for
            ' example in Open.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one row, reads its key back, and, for a positive ChiaveTicket, logs an activity on
    ''' that ticket. It returns the new key or -1 and never rolls back, leaving that to whoever owns
    ''' DBdataTran. With a Nothing transaction the insert command runs without one.
    ''' </summary>
    Public Function InserisciPratica(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction,
                                     ByVal Oggetto As String, ByVal Descrizione As String,
                                     ByVal StatoPratica As StatoPratica, ByVal UtenteAssegnato As String,
                                     ByVal DataAssegnazione As Integer,
                                     ByVal UnitaProduttiva As String, ByVal TipoProgetto As String,
                                     ByVal TipoCosto As String, ByVal Cespiti As String, ByVal ChiaveRichiesta As Int32,
                                     ByVal Numero As String, ByVal ChiaveTicket As Int32,
                                     ByVal UsaDitta As Boolean) As Integer
        Try
            Dim StrSQL As String = ""
            Dim Valori As New List(Of String)
            StrSQL = "INSERT INTO dt_cespiti_prat " &
                     "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO," &
                     "DATAIMMISSIONE,UTENTEIMMISSIONE,OGGETTO,DESCRIZIONE,STATOPRATICA,UTENTEASSEGNATO,DATAASSEGNAZIONE,DATACHIUSURA,UTENTECHIUSURA," &
                     "UNITAPRODUTTIVA,TIPOPROGETTO,TIPOCOSTO," &
                     "CESPITI,CHIAVERICHIESTA,NUMERO,CHIAVETICKET)"
            ' ODBC binds by position, not by name, so the n-th ? must match the n-th entry added
            ' to Valori. Adding or moving a column means changing both together.
            StrSQL = StrSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            Valori.Add(Login.Utente)
            Valori.Add(Login.ApplicazioneDelTab)
            ' DITTA gets the current company only with UsaDitta; otherwise it is an empty literal.
            ' This gives eleven markers, or twelve with UsaDitta.
            If UsaDitta Then
                StrSQL = StrSQL & "?,"
                Valori.Add(Login.Azienda)
            Else
                StrSQL = StrSQL & "'',"
            End If
            ' DATAIMMISSIONE is written from the client clock as 'yyyy-MM-dd HH:mm' in invariant
            ' culture, so it has minute precision. STATO is left empty.
            StrSQL = StrSQL & "'','" & DateTime.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',?,"
            Valori.Add(Login.Utente)
            StrSQL = StrSQL & "?,"
            Valori.Add(If(Oggetto, ""))
            StrSQL = StrSQL & "?,"
            Valori.Add(If(Descrizione, ""))
            ' The state, DataAssegnazione, ChiaveRichiesta and ChiaveTicket are concatenated into
            ' the SQL rather than bound. DataAssegnazione is an integer in the yyyyMMdd form that
            ' the ticket text below parses.
            StrSQL = StrSQL & "'" & StatoPratica & "',"
            StrSQL = StrSQL & "?,"
            Valori.Add(UtenteAssegnato)
            StrSQL = StrSQL & DataAssegnazione & ","
            ' A new pratica starts with DATACHIUSURA 00000000 and an empty UTENTECHIUSURA.
            StrSQL = StrSQL & "00000000,"
            StrSQL = StrSQL & "'',"
            StrSQL = StrSQL & "?,"
            Valori.Add(UnitaProduttiva)
            StrSQL = StrSQL & "?,"
            Valori.Add(TipoProgetto)
            StrSQL = StrSQL & "?,"
            Valori.Add(TipoCosto)
            StrSQL = StrSQL & "?,"
            Valori.Add(Cespiti)
            StrSQL = StrSQL & ChiaveRichiesta & ","
            StrSQL = StrSQL & "?,"
            Valori.Add(Numero)
            StrSQL = StrSQL & ChiaveTicket
            StrSQL = StrSQL & ")"
            Dim SQLCommand As Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                SQLCommand = New Data.Odbc.OdbcCommand(StrSQL, DBdata)
            Else
                SQLCommand = New Data.Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            For Each Valore As String In Valori
                ' Every Nothing value, including Login fields, is bound as "".
                SQLCommand.Parameters.AddWithValue("?", If(Valore, ""))
            Next
            ' Anything other than exactly one inserted row throws, and the method returns -1.
            If SQLCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception
            End If
            ' The new key is read back as the highest CHIAVE of this request, number and user, on
            ' the same connection and transaction as the insert.
            SQLCommand = New Data.Odbc.OdbcCommand("SELECT MAX(CHIAVE) FROM dt_cespiti_prat WHERE CHIAVERICHIESTA=? AND NUMERO=? AND UTENTEIMMISSIONE=?", DBdata, DBdataTran)
            SQLCommand.Parameters.AddWithValue("?", ChiaveRichiesta)
            SQLCommand.Parameters.AddWithValue("?", If(Numero, ""))
            SQLCommand.Parameters.AddWithValue("?", If(Login.Utente, ""))
            Dim Result As Integer = SQLCommand.ExecuteScalar
            ' Runs only for a positive ChiaveTicket and uses the same transaction. A failure here
            ' makes the whole insert return -1, and the wrapper then rolls back the new pratica
            ' too.
            If ChiaveTicket > 0 Then
                'ParametersCespiti
                Dim ParametersCespiti = Utility.GetParameters("GestioneCespiti", "", True)
                Dim UsaDittaT As Boolean = True
                Dim ParametersTicket = Utility.GetParameters("GestioneTicket", "", True)
                ' The ticket module's USADITTA defaults to True. A non-empty value goes through
                ' Boolean.Parse, so text other than true or false (in any case) throws and the
                ' insert fails.
                If ParametersTicket.ContainsKey("USADITTA") AndAlso ParametersTicket("USADITTA") <> "" Then
                    UsaDittaT = Boolean.Parse(ParametersTicket("USADITTA"))
                End If
                Dim LinguaAttivita = Login.Lingua
                ' The activity text uses CODLINGUAATTIVITALINK when it is non-blank, otherwise the
                ' user's language.
                If ParametersTicket.ContainsKey("CODLINGUAATTIVITALINK") AndAlso If(ParametersTicket("CODLINGUAATTIVITALINK"), "").Trim <> "" Then LinguaAttivita = ParametersTicket("CODLINGUAATTIVITALINK")
                Dim LocalDictionary As Dictionary(Of String, String) = Utility.GetDictionary(LinguaAttivita, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
                'Inserisco le AttivitàTicket.
                Dim Descrizione1 As String = ""
                If LocalDictionary.ContainsKey("apertapratica") Then
                    Descrizione1 &= LocalDictionary("apertapratica")
                Else
                    Descrizione1 &= "apertapratica"
                End If
                Descrizione1 &= " "
                If LocalDictionary.ContainsKey("indata") Then
                    Descrizione1 &= LocalDictionary("indata")
                Else
                    Descrizione1 &= "indata"
                End If
                ' DataAssegnazione is used only when it is positive and passes Utility.IsDate;
                ' otherwise today's date is shown.
                If DataAssegnazione > 0 AndAlso Utility.IsDate(DataAssegnazione.ToString) Then
                    Descrizione1 &= " " & Date.ParseExact(DataAssegnazione, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
                Else
                    Descrizione1 &= " " & Date.Now.ToString("dd/MM/yyyy")
                End If
                Dim Tickets As New FunzioniTicket(Login, UsaDittaT)
                Dim DatoTicket As FunzioniTicket.Ticket = Tickets.RecuperaTicket(DBdata, DBdataTran, ChiaveTicket)
                ' A ticket returned with a non-positive Chiave is treated as not found.
                If DatoTicket.Chiave <= 0 Then Throw New Exception("Er_RecuperaTicket_" & ChiaveTicket)
                ' The activity points to the new pratica through Result. Status, progress and
                ' priority are passed as both the old and new values, so the ticket itself keeps
                ' them. A non-positive return is treated as failure.
                If Tickets.InserisciAttivitaTicket(DBdata, DBdataTran, DatoTicket.Chiave, Login.Utente, Date.Now,
                                                   Descrizione1, FunzioniTicket.TipoAttivita.Pratica, "", "", "",
                                                   DatoTicket.StatoTicket, DatoTicket.StatoTicket,
                                                   DatoTicket.Avanzamento, FunzioniTicket.Esito.NessunEsito,
                                                   LocalDictionary, FunzioniTicket.TipoRiferimentoAttivita.Pratica,
                                                   Result, 0, 0, DatoTicket.Priorita, DatoTicket.Priorita,
                                                   FunzioniTicket.approvazioneProject.inAttesa, Nothing) <= 0 Then Throw New Exception("er_InserisciAttivitaTicket")
            End If
            Return Result
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Wraps the transactional overload in its own connection and transaction and turns any failure
    ''' into a rollback and a False result.
    ''' </summary>
    Public Function ModificaPratica(ByVal Chiave As Int32,
                                    ByVal Oggetto As String, ByVal Descrizione As String,
                                    ByVal StatoPratica As StatoPratica, ByVal UtenteAssegnato As String,
                                    ByVal DataAssegnazione As Integer, ByVal DataChiusura As Integer,
                                    ByVal UtenteChiusura As Integer,
                                    ByVal UnitaProduttiva As String, ByVal TipoProgetto As String,
                                    ByVal TipoCosto As String, ByVal Cespiti As String, ByVal ChiaveRichiesta As Int32,
                                    ByVal Numero As String, ByVal AggiornaTabelleOrdiniFatture As Boolean, ByVal ChiaveTicket As Int32,
                                    ByVal UsaDitta As Boolean) As Boolean
        Dim DBdata As New Data.Odbc.OdbcConnection
        Dim DBdataTran As Data.Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            'Modifico la pratica.
            If Not ModificaPratica(DBdata, DBdataTran, Chiave, Oggetto, Descrizione, StatoPratica, UtenteAssegnato,
                                   DataAssegnazione, DataChiusura, UtenteChiusura, UnitaProduttiva, TipoProgetto,
                                   TipoCosto, Cespiti, ChiaveRichiesta, Numero, AggiornaTabelleOrdiniFatture,
                                   ChiaveTicket, UsaDitta) _
                Then Throw New Exception("er_ModificaPratica_" & Chiave)

            ' Commits only after the inner update returned True; every other outcome reaches the
            ' rollback in the Catch.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch Err As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(Err, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
#End Region 'Tabella DT_CESPITI_PRAT

End Class
End Namespace
