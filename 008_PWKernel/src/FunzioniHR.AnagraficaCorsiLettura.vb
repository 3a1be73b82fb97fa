' Reads and changes records in the an_timbratori and an_hr_corsi tables through ODBC, and works
' out deadline dates from a period count and unit. Several operations come in layers. A public
' overload opens its own connection from Login.DBAziendaString, another takes only the caller's
' connection, and a core overload takes a connection plus an optional transaction and does the
' work; the outer layers pass Nothing as the transaction and close only what they opened. Every
' method catches its own exceptions, logs them with Login.Utente and reports failure as False or
' Nothing instead of throwing. Course queries admit only rows whose DITTA is empty, null or equal
' to Login.Azienda, and the private RiempiStruttura functions turn the row the enumerator is
' positioned on into an entity.
Partial Public Class FunzioniHR

    ''' <summary>
    ''' Succeeds only when Utility.SetFlag returns exactly 1, so a code matching no row or several
    ''' rows yields False. The code is trimmed and passed through Utility.ValidateString before
    ''' being quoted into the filter. Nothing is committed or rolled back here; that is left to
    ''' whoever owns DBDataTran.
    ''' </summary>
    Public Function RipristinaDispositivo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim Where As New Specialized.StringCollection
            Where.Add("CODICE='" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'")
            If Utility.SetFlag(DBData, DBDataTran, "an_timbratori", "", "STATO", Where) <> 1 Then Throw New Exception("er_RipristinaDispositivo_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the delete inside its own transaction. When the core overload returns False, that
    ''' becomes an exception here, and the Catch rolls the transaction back and returns False.
    ''' </summary>
    Public Function EliminaDispositivo(ByVal Codice As String) As Boolean
        Dim DB As New Odbc.OdbcConnection
        Dim DBTran As Odbc.OdbcTransaction = Nothing
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            DBTran = DB.BeginTransaction
            If Not EliminaDispositivo(DB, DBTran, Codice) Then Throw New Exception("er_EliminaDispositivo_" & Codice)
            ' The commit must come before DB.Close because the transaction belongs to this open
            ' connection.
            DBTran.Commit()
            DB.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTran is still Nothing when Open or BeginTransaction failed, so a rollback is
            ' attempted only once a transaction exists.
            If DBTran IsNot Nothing Then DBTran.Rollback()
            Return False
        Finally
            ' Closes the connection on the failure paths; the State check skips it when the
            ' success path has already closed it.
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same exactly-one-row rule as RipristinaDispositivo, but through
    ''' Utility.DeleteRecord. Zero or several matching rows make it log and return False, and the
    ''' caller's transaction decides whether anything is kept.
    ''' </summary>
    Public Function EliminaDispositivo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Codice As String) As Boolean
        Try
            Dim Where As New Specialized.StringCollection
            Where.Add("CODICE='" & Utility.ValidateString((Codice & "").Trim, TelnoVan.TelnoVan.MatchType.Stringa) & "'")
            If Utility.DeleteRecord(DBData, DBDataTran, "an_timbratori", Where, True) <> 1 Then Throw New Exception("er_EliminaDispositivo_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection with no transaction, so the update takes effect as soon as the command
    ''' executes.
    ''' </summary>
    Public Function ModificaStatoDispositivo(ByVal Codice As String, ByVal Stato As FunzioniGestioneAccessiHR.StatoDispositivo) As Boolean
        Dim DB As New Odbc.OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            If Not ModificaStatoDispositivo(DB, Nothing, Codice, Stato) Then Throw New Exception("er_ModificaStatoDispositivo_" & Codice)
            DB.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; passes Nothing so the
    ''' core overload builds its command without one.
    ''' </summary>
    Public Function ModificaStatoDispositivo(ByRef DBdata As Odbc.OdbcConnection, ByVal Codice As String, ByVal Stato As FunzioniGestioneAccessiHR.StatoDispositivo) As Boolean
        Try
            If Not ModificaStatoDispositivo(DBdata, Nothing, Codice, Stato) Then Throw New Exception("er_ModificaStatoDispositivo_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the new state together with the audit columns PWDATA, PWUTENTE and PWPROGRAMMA,
    ''' taking the user and program from Login.
    ''' </summary>
    Public Function ModificaStatoDispositivo(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Codice As String, ByVal Stato As FunzioniGestioneAccessiHR.StatoDispositivo) As Boolean
        Try
            Dim SqlString As String = "UPDATE an_timbratori SET PWDATA=CURRENT_TIMESTAMP,"
            SqlString &= " PWUTENTE=?,"
            SqlString &= " PWPROGRAMMA=?,"
            ' Stato is concatenated into the SQL text, while the three ? markers are bound below.
            ' ODBC binds ? markers by position, so the parameters must be added in the order
            ' PWUTENTE, PWPROGRAMMA, CODICE, whatever names they carry.
            SqlString &= " STATODISPOSITIVO = " & Stato & " WHERE CODICE = ?"
            Dim Command As Odbc.OdbcCommand = Nothing
            ' A connection with a pending transaction needs commands that carry that transaction,
            ' hence the two constructors.
            If DBdataTran Is Nothing Then
                Command = New Odbc.OdbcCommand(SqlString, DBdata)
            Else
                Command = New Odbc.OdbcCommand(SqlString, DBdata, DBdataTran)
            End If
            ' Appending an empty string turns a Nothing value into an empty string, so none of the
            ' three parameters is bound as Nothing.
            Command.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Command.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Command.Parameters.AddWithValue("CODICE", Codice & "")
            Dim RecordAggiornati As Integer = Command.ExecuteNonQuery
            ' Only a negative count counts as failure, so a code that matches no row still returns
            ' True, unlike the delete and reset methods, which demand exactly one row.
            If RecordAggiornati < 0 Then Throw New Exception("er_ModificaStatoDispositivo_" & Codice)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves DataPartenza by Periodo units of TipoPeriodo, backwards when CalcolaAnticipo is set,
    ''' and then one more day back when GiornoPrima is set. Example: Periodo 2 in weeks with
    ''' CalcolaAnticipo gives AddDays(-14), and GiornoPrima makes the total -15 days.
    ''' </summary>
    Public Function CalcolaData(ByVal DataPartenza As Date, ByVal Periodo As Integer, ByVal TipoPeriodo As TipoPeriodo, ByVal GiornoPrima As Boolean, Optional ByVal CalcolaAnticipo As Boolean = False) As DateTime
        Try
            Dim Data As DateTime
            Dim Moltiplicatore As Integer = 1
            If CalcolaAnticipo Then Moltiplicatore = -1
            Select Case TipoPeriodo
                Case TipoPeriodo.Giorni
                    Data = DataPartenza.AddDays(Periodo * Moltiplicatore)
                Case TipoPeriodo.Settimane
                    Data = DataPartenza.AddDays((Periodo * 7) * Moltiplicatore)
                Case TipoPeriodo.Mesi
                    ' AddMonths and AddYears clamp to the last valid day of the target month, so
                    ' starting on the 31st and adding one month lands on the last day of a shorter
                    ' month instead of spilling into the next.
                    Data = DataPartenza.AddMonths(Periodo * Moltiplicatore)
                Case TipoPeriodo.Anni
                    Data = DataPartenza.AddYears(Periodo * Moltiplicatore)
            End Select
            ' A TipoPeriodo value that no Case matches leaves Data at its default,
            ' DateTime.MinValue. With GiornoPrima set, this subtraction then goes out of range;
            ' that, like any overflow from the Add calls, ends in the Catch, which returns
            ' Nothing, the default Date.
            If GiornoPrima Then Data = Data.AddDays(-1)
            Return Data
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#Region " an_hr_corsi "
    ''' <summary>
    ''' Reads the row the enumerator currently points at, so the caller must first have had MoveNext
    ''' return True; Current is indexed late-bound by column name. CBool on a DBNull INUSE throws,
    ''' which makes the function log and return Nothing.
    ''' </summary>
    Private Function RiempiStrutturaFinanziamentoCorso(ByVal RigheDati As IEnumerator) As FinanziamentoCorso
        Try
            Dim Entita As New FinanziamentoCorso
            Entita.Inuse = CBool(RigheDati.Current("INUSE"))
            Entita.UserInuse = RigheDati.Current("USERINUSE")
            Entita.PrgInuse = RigheDati.Current("PRGINUSE")
            Entita.PWData = RigheDati.Current("PWDATA")
            Entita.PWUtente = RigheDati.Current("PWUTENTE")
            Entita.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            Entita.Stato = RigheDati.Current("STATO")
            Entita.Ditta = RigheDati.Current("DITTA")
            Entita.Codice = RigheDati.Current("CODICE")
            Entita.Descrizione = RigheDati.Current("DESCRIZIONE")
            Return Entita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same column mapping as RiempiStrutturaFinanziamentoCorso, applied to a ModalitaErogazione; a
    ''' failed read or conversion returns Nothing rather than a partly filled entity.
    ''' </summary>
    Private Function RiempiStrutturaModalitaErogazione(ByVal RigheDati As IEnumerator) As ModalitaErogazione
        Try
            Dim Entita As New ModalitaErogazione
            Entita.Inuse = CBool(RigheDati.Current("INUSE"))
            Entita.UserInuse = RigheDati.Current("USERINUSE")
            Entita.PrgInuse = RigheDati.Current("PRGINUSE")
            Entita.PWData = RigheDati.Current("PWDATA")
            Entita.PWUtente = RigheDati.Current("PWUTENTE")
            Entita.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            Entita.Stato = RigheDati.Current("STATO")
            Entita.Ditta = RigheDati.Current("DITTA")
            Entita.Codice = RigheDati.Current("CODICE")
            Entita.Descrizione = RigheDati.Current("DESCRIZIONE")
            Return Entita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a course row, as returned by the queries below, into AnagraficaCorso. Some properties
    ''' differ from their columns (ValutazioneCorsoAzienda from VALUTAZIONECORSOAZ, ModalitaGestione
    ''' from MODGESTIONE, CategorieMansioni from CATEGMANSIONE), which matters when renaming either
    ''' side.
    ''' </summary>
    Private Function RiempiStrutturaAnagraficaCorso(ByVal RigheDati As IEnumerator) As AnagraficaCorso
        Try
            Dim Entita As New AnagraficaCorso
            Entita.Inuse = CBool(RigheDati.Current("INUSE"))
            Entita.UserInuse = RigheDati.Current("USERINUSE")
            Entita.PrgInuse = RigheDati.Current("PRGINUSE")
            Entita.PWData = RigheDati.Current("PWDATA")
            Entita.PWUtente = RigheDati.Current("PWUTENTE")
            Entita.PWProgramma = RigheDati.Current("PWPROGRAMMA")
            Entita.Stato = RigheDati.Current("STATO")
            Entita.Ditta = RigheDati.Current("DITTA")
            Entita.Chiave = RigheDati.Current("CHIAVE")
            Entita.Oggetto = RigheDati.Current("OGGETTO")
            Entita.Tipologia = RigheDati.Current("TIPOLOGIA")
            Entita.Categoria = RigheDati.Current("CATEGORIA")
            Entita.DurataTotale = RigheDati.Current("DURATATOTALE")
            Entita.PeriodoValidita = RigheDati.Current("PERIODOVALIDITA")
            Entita.TipoPeriodoValidita = RigheDati.Current("TIPOPERIODOVALIDITA")
            Entita.ValutazioneCorsoAzienda = RigheDati.Current("VALUTAZIONECORSOAZ")
            Entita.CorsoIniziale = RigheDati.Current("CORSOINIZIALE")
            Entita.Note = RigheDati.Current("NOTE")
            Entita.PrimaScadenzaAssunzione = RigheDati.Current("PRIMASCADENZAASSUNZIONE")
            Entita.TipoPrimaScadenzaAssunzione = RigheDati.Current("TIPOPRIMASCADENZAASSUNZIONE")
            Entita.ModalitaGestione = RigheDati.Current("MODGESTIONE")
            Entita.CategorieMansioni = RigheDati.Current("CATEGMANSIONE")
            Return Entita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, reads with no transaction and closes the connection on both the
    ''' success and failure paths.
    ''' </summary>
    Public Function RecuperaAnagraficaCorso(ByVal Chiave As Integer) As AnagraficaCorso
        Dim DB As New Odbc.OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            Dim Entita As AnagraficaCorso = RecuperaAnagraficaCorso(DB, Nothing, Chiave)
            DB.Close()
            Return Entita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Leaves the caller's connection open and returns whatever the core overload returns.
    ''' </summary>
    Public Function RecuperaAnagraficaCorso(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer) As AnagraficaCorso
        Try
            Return RecuperaAnagraficaCorso(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaAnagraficaCorso(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As AnagraficaCorso
        Try
            ' The DITTA condition admits rows shared across companies (empty or null DITTA) as
            ' well as those of Login.Azienda. Chiave is an Integer, so only digits are
            ' concatenated.
            Dim SqlString As String = "SELECT * FROM an_hr_corsi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE=" & Chiave
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SqlString, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SqlString)
            ' Starting from a blank entity means a key with no matching row returns an empty
            ' AnagraficaCorso rather than Nothing, so Nothing signals only an error. If several
            ' rows match, the loop keeps the last one.
            Dim Entita As New AnagraficaCorso
            Do While RigheDati.MoveNext
                Entita = RiempiStrutturaAnagraficaCorso(RigheDati)
            Loop
            Return Entita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for the core query and closes it afterwards; returns Nothing on failure.
    ''' </summary>
    Public Function RecuperaListaAnagraficaCorsiDaDipendente(ByVal Dipendente As String) As List(Of AnagraficaCorso)
        Dim DB As New Odbc.OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            Dim ListaAnagraficaCorsi As List(Of AnagraficaCorso) = RecuperaListaAnagraficaCorsiDaDipendente(DB, Nothing, Dipendente)
            DB.Close()
            Return ListaAnagraficaCorsi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' Leaves the caller's connection open and passes Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaListaAnagraficaCorsiDaDipendente(ByRef DBData As Odbc.OdbcConnection, ByVal Dipendente As String) As List(Of AnagraficaCorso)
        Try
            Return RecuperaListaAnagraficaCorsiDaDipendente(DBData, Nothing, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the courses linked to the employee in dt_hr_dip_corsi, keeping only rows whose
    ''' CORSOINIZIALE is empty. An employee with no linked courses yields an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaListaAnagraficaCorsiDaDipendente(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Dipendente As String) As List(Of AnagraficaCorso)
        Try
            Dim ListaAnagraficaCorsi As New List(Of AnagraficaCorso)
            Dim SqlString As String = "SELECT * FROM an_hr_corsi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CORSOINIZIALE = '' AND CHIAVE IN " &
                                      "(SELECT CHIAVEANAGRAFICA FROM dt_hr_dip_corsi WHERE CODDIPENDENTE = '" & (Dipendente & "").Replace("'", "''") & "')"
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SqlString, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SqlString)
            Do While RigheDati.MoveNext
                ' A row that fails to map adds Nothing to the list rather than stopping the loop.
                ListaAnagraficaCorsi.Add(RiempiStrutturaAnagraficaCorso(RigheDati))
            Loop
            Return ListaAnagraficaCorsi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects into ListaChiaviCorsi, depth first, the key of every course reachable from Corso
    ''' through CORSOINIZIALE links; Corso itself is added only if it turns up as a descendant.
    ''' Example: if 11 and 12 have CORSOINIZIALE 10 and 13 has 11, starting from 10 with an empty
    ''' list gives 11, then 13 from the recursion, then 12, provided the rows arrive in that order;
    ''' with no ORDER BY, the order is not fixed.
    ''' </summary>
    Public Sub RecuperaListaChiaviCorsiDaCorsoIniziale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef ListaChiaviCorsi As List(Of Integer), ByVal Corso As Integer)
        Try
            Dim SqlString As String = "SELECT * FROM an_hr_corsi WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CORSOINIZIALE = " & Corso
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SqlString, Nothing)
            If RigheDati Is Nothing Then Throw New Exception("er_GetIEnumerator_" & SqlString)
            Do While RigheDati.MoveNext
                ' Current("CHIAVE") is an Object, converted late-bound to Integer for both
                ' Contains and Add.
                If Not ListaChiaviCorsi.Contains(RigheDati.Current("CHIAVE")) Then
                    ListaChiaviCorsi.Add(RigheDati.Current("CHIAVE"))
                    ' Recursion continues only from children whose keys were not already in the list.
                    RecuperaListaChiaviCorsiDaCorsoIniziale(DBdata, DBdataTran, ListaChiaviCorsi, RigheDati.Current("CHIAVE"))
                End If
            Loop
        Catch ex As Exception
            ' Errors are only logged, so the caller keeps whatever keys were gathered before the
            ' failure and cannot tell that the walk stopped early.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection, delegates to the overload that takes a transaction, passing
    ''' Nothing, and closes the connection on every path.
    ''' </summary>
    Public Function RecuperaListaCorsiObbligatoriDaListaMansioni(ByVal ListaCategMansioni As List(Of String)) As List(Of AnagraficaCorso)
        Dim DB As New Odbc.OdbcConnection
        Try
            DB.ConnectionString = Login.DBAziendaString
            DB.Open()
            Dim ListaAnagraficaCorsi As List(Of AnagraficaCorso) = RecuperaListaCorsiObbligatoriDaListaMansioni(DB, Nothing, ListaCategMansioni)
            DB.Close()
            Return ListaAnagraficaCorsi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DB.State <> ConnectionState.Closed Then DB.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers with an open connection and no transaction; the connection is left open
    ''' afterwards.
    ''' </summary>
    Public Function RecuperaListaCorsiObbligatoriDaListaMansioni(ByRef DBdata As Odbc.OdbcConnection, ByVal ListaCategMansioni As List(Of String)) As List(Of AnagraficaCorso)
        Try
            Return RecuperaListaCorsiObbligatoriDaListaMansioni(DBdata, Nothing, ListaCategMansioni)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
