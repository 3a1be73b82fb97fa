' Converts rows of dt_rapportini_head and dt_rapportini_ore into TestataRapportino and
' OraRapportino objects, reads a head together with its ordered hour rows, and inserts new heads
' and hour rows over ODBC. Most operations come as several overloads: one opens its own connection
' (plus a transaction for inserts), one reuses a caller's open connection, and these delegate to
' the overload that also takes a transaction and does the real work. Login and Utility are set
' once in the constructor and shared by every method. Errors are caught, logged with
' Utility.LogRecord under Login.Utente, and turned into Nothing or -1 instead of being thrown to
' the caller.
Imports System.Data.Odbc

Partial Public Class FunzioniRapportini
    ''' <summary>
    ''' Supplies the connection string, user, company and application name that are written into
    ''' inserted rows and used when logging errors.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Built from Login in the constructor; used to run queries as row enumerators, escape SQL text
    ''' and log exceptions.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan

    ''' <summary>
    ''' Counter code passed to recuperaConfCodici when a new head number has to be generated.
    ''' </summary>
    Private Const ContatoreDefault As String = "RAPP"

    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Reads the row the enumerator is currently on, so the caller must already have called
    ''' MoveNext and got True. DATAFIRMA is the only column turned from DBNull into Nothing, which
    ''' matches the insert below: it writes NULL only to that column. The OreRapportino list is
    ''' stored as given, so the caller can add hour rows to Testata.Ore afterwards.
    ''' </summary>
    Public Function RiempiStrutturaTestataRapportino(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow), _
                                               ByVal OreRapp As System.Collections.Generic.List(Of OraRapportino)) As TestataRapportino
        Dim Testata As New TestataRapportino
        Testata.InUse = RigheDati.Current("INUSE")
        Testata.UserInUse = RigheDati.Current("USERINUSE")
        Testata.PrgInUse = RigheDati.Current("PRGINUSE")
        Testata.PWData = RigheDati.Current("PWDATA")
        Testata.PWUtente = RigheDati.Current("PWUTENTE")
        Testata.PWProgramma = RigheDati.Current("PWPROGRAMMA")
        Testata.Ditta = RigheDati.Current("DITTA")
        Testata.Stato = RigheDati.Current("STATO")
        Testata.Chiave = RigheDati.Current("CHIAVE")
        Testata.Data = RigheDati.Current("DATA")
        Testata.Cliente = RigheDati.Current("CLIENTE")
        Testata.OperatoriCoinvolti = RigheDati.Current("OPERATORICOINVOLTI")
        Testata.Nota = RigheDati.Current("NOTA")
        Testata.Inviato = RigheDati.Current("INVIATO")
        Testata.Archiviato = RigheDati.Current("ARCHIVIATO")
        Testata.Firmato = RigheDati.Current("FIRMATO")
        Testata.Firmatario = RigheDati.Current("FIRMATARIO")
        Testata.DataFirma = If(RigheDati.Current("DATAFIRMA") Is DBNull.Value, Nothing, RigheDati.Current("DATAFIRMA"))
        Testata.Numero = RigheDati.Current("NUMERO")
        Testata.UtenteCreazione = RigheDati.Current("UTENTECREAZIONE")
        Testata.DataCreazione = RigheDati.Current("DATACREAZIONE")
        Testata.Matricola = RigheDati.Current("MATRICOLA")
        Testata.NotaAggiuntiva = RigheDati.Current("NOTEAGGIUNTIVA")
        Testata.Revisione = RigheDati.Current("REVISIONE")
        Testata.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
        Testata.Ore = OreRapp

        Return Testata
    End Function

    ''' <summary>
    ''' Maps one dt_rapportini_ore row, whose start and end times are stored as text and parsed into
    ''' TimeSpan values. Throws instead of returning a partial object, so a bad time aborts whatever
    ''' list is being built.
    ''' </summary>
    Public Function RiempiStrutturaOraRapportino(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow)) As OraRapportino
        Dim Ora As New OraRapportino
        Ora.Chiave = RigheDati.Current("CHIAVE")
        Ora.ChiaveRapportino = RigheDati.Current("CHIAVERAPPORTINO")
        Ora.Data = RigheDati.Current("DATA")
        Ora.Operatore = RigheDati.Current("OPERATORE")
        Ora.MinutiLavorati = RigheDati.Current("MINUTILAVORATI")
        Ora.MinutiViaggio = RigheDati.Current("MINUTIVIAGGIO")
        Ora.MinutiTotale = RigheDati.Current("MINUTITOTALE")
        Ora.DistanzaViaggio = RigheDati.Current("DISTANZAVIAGGIO")
        Ora.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
        Ora.ChiaveRigaOfferta = RigheDati.Current("CHIAVERIGAOFFERTA")
        Ora.Nota = RigheDati.Current("NOTA")
        Ora.Tipo = RigheDati.Current("TIPO")
        Ora.Urgenza = RigheDati.Current("URGENZA")
        Ora.Garanzia = RigheDati.Current("GARANZIA")
        Ora.ChiaveTicket = RigheDati.Current("CHIAVETICKET")
        Ora.OmaggioUscita = RigheDati.Current("OMAGGIOUSCITA")
        Ora.AttivConcl = RigheDati.Current("ATTIVCONCL")

        ' The exact pattern hh\:mm turns text such as 08:30 into 8 hours 30 minutes; text that
        ' does not fit the pattern throws, with the raw value and the hour key in the message.
        If Not TimeSpan.TryParseExact(RigheDati.Current("ORAINIZIO"), "hh\:mm", System.Globalization.CultureInfo.InvariantCulture, Ora.OraInizio) Then
            Throw New Exception("er_ TryPase OraInizio " & RigheDati.Current("ORAINIZIO") & " " & Ora.Chiave)
        End If

        If Not TimeSpan.TryParseExact(RigheDati.Current("ORAFINE"), "hh\:mm", System.Globalization.CultureInfo.InvariantCulture, Ora.OraFine) Then
            Throw New Exception("er_ TryPase OraFine " & RigheDati.Current("ORAFINE") & " " & Ora.Chiave)
        End If

        Return Ora
    End Function
    ''' <summary>
    ''' Same mapping as RiempiStrutturaOraRapportino but for rows whose columns are named
    ''' differently: the hour key comes from CHIAVEORA, the report key from CHIAVE, and the note
    ''' from NOTAORE. Time parsing and its failure rule are identical, so a change to one method
    ''' should be mirrored in the other.
    ''' </summary>
    Public Function RiempiStrutturaOraRapportinoVista(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow)) As OraRapportino
        Dim Ora As New OraRapportino
        Ora.Chiave = RigheDati.Current("CHIAVEORA")
        Ora.ChiaveRapportino = RigheDati.Current("CHIAVE")
        Ora.Data = RigheDati.Current("DATA")
        Ora.Operatore = RigheDati.Current("OPERATORE")
        Ora.MinutiLavorati = RigheDati.Current("MINUTILAVORATI")
        Ora.MinutiViaggio = RigheDati.Current("MINUTIVIAGGIO")
        Ora.MinutiTotale = RigheDati.Current("MINUTITOTALE")
        Ora.DistanzaViaggio = RigheDati.Current("DISTANZAVIAGGIO")
        Ora.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
        Ora.ChiaveRigaOfferta = RigheDati.Current("CHIAVERIGAOFFERTA")
        Ora.Nota = RigheDati.Current("NOTAORE")
        Ora.Tipo = RigheDati.Current("TIPO")
        Ora.Urgenza = RigheDati.Current("URGENZA")
        Ora.Garanzia = RigheDati.Current("GARANZIA")
        Ora.ChiaveTicket = RigheDati.Current("CHIAVETICKET")
        Ora.OmaggioUscita = RigheDati.Current("OMAGGIOUSCITA")
        Ora.AttivConcl = RigheDati.Current("ATTIVCONCL")

        If Not TimeSpan.TryParseExact(RigheDati.Current("ORAINIZIO"), "hh\:mm", System.Globalization.CultureInfo.InvariantCulture, Ora.OraInizio) Then
            Throw New Exception("er_ TryPase OraInizio " & RigheDati.Current("ORAINIZIO") & " " & Ora.Chiave)
        End If

        If Not TimeSpan.TryParseExact(RigheDati.Current("ORAFINE"), "hh\:mm", System.Globalization.CultureInfo.InvariantCulture, Ora.OraFine) Then
            Throw New Exception("er_ TryPase OraFine " & RigheDati.Current("ORAFINE") & " " & Ora.Chiave)
        End If

        Return Ora
    End Function

    ''' <summary>
    ''' Opens and owns its own connection without a transaction. Returns Nothing on failure, whether
    ''' the failure happens here (connection) or inside the worker overload, which also returns
    ''' Nothing.
    ''' </summary>
    Public Function RecuperaOreRapportino(ByVal ChiaveRapportino As Integer) As System.Collections.Generic.List(Of OraRapportino)
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Nothing as the transaction makes the query run outside any transaction on this
            ' private connection.
            RecuperaOreRapportino = RecuperaOreRapportino(DBdata, Nothing, ChiaveRapportino)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaOreRapportino = Nothing
        Finally
            ' Closes the connection when an exception skipped the Close in the Try block.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already open connection and leaves it open, so the caller stays
    ''' responsible for closing it.
    ''' </summary>
    Public Function RecuperaOreRapportino(ByRef DBdata As OdbcConnection, ByVal ChiaveRapportino As Integer) As System.Collections.Generic.List(Of OraRapportino)
        Try
            RecuperaOreRapportino = RecuperaOreRapportino(DBdata, Nothing, ChiaveRapportino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaOreRapportino = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Worker for the hour-row queries. An empty result gives an empty list, and Nothing means an
    ''' error was logged. The report key is an Integer, so it is concatenated without quotes.
    ''' </summary>
    Public Function RecuperaOreRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRapportino As Integer) As System.Collections.Generic.List(Of OraRapportino)
        Try
            Dim SQLString As String = "SELECT * FROM dt_rapportini_ore WHERE CHIAVERAPPORTINO=" & ChiaveRapportino
            ' Rows sort by start time text, then longer travel time first, then longer distance
            ' first, then a lower OMAGGIOUSCITA + GARANZIA sum first, with CHIAVE as the final
            ' tie-break so the order is deterministic; e.g. two rows starting at 08:00 with 30 and
            ' 0 travel minutes come out 30 first. RecuperaTestataRapportino repeats this clause,
            ' so keep the two the same.
            SQLString &= " ORDER BY ORAINIZIO ASC,MINUTIVIAGGIO DESC,DISTANZAVIAGGIO DESC,(OMAGGIOUSCITA + GARANZIA) ASC,CHIAVE ASC"

            ' Runs the query on the given connection and, when not Nothing, inside the given
            ' transaction, so rows written earlier in that transaction are visible.
            Dim dr As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SQLString)

            Dim Ore As New System.Collections.Generic.List(Of OraRapportino)
            Do While dr.MoveNext
                ' A row that fails time parsing throws, is logged below, and the whole result
                ' becomes Nothing rather than a shortened list.
                Ore.Add(RiempiStrutturaOraRapportino(dr))
            Loop

            RecuperaOreRapportino = Ore
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaOreRapportino = Nothing
        End Try
    End Function


#Region "RecuperaDati"
    ''' <summary>
    ''' Opens its own connection; SoloTestata True skips loading the hour rows and leaves Ore empty.
    ''' </summary>
    Public Function RecuperaTestataRapportino(ByVal Chiave As Integer, Optional ByVal SoloTestata As Boolean = False) As TestataRapportino
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Passes Nothing as the transaction, so the read runs outside any transaction.
            RecuperaTestataRapportino = RecuperaTestataRapportino(DBdata, Nothing, Chiave, SoloTestata)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRapportino = Nothing
        Finally
            ' Closes the connection when an exception prevented the normal Close.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Reuses the caller's open connection without a transaction and does not close it.
    ''' </summary>
    Public Function RecuperaTestataRapportino(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, Optional ByVal SoloTestata As Boolean = False) As TestataRapportino
        Try
            RecuperaTestataRapportino = RecuperaTestataRapportino(DBdata, Nothing, Chiave, SoloTestata)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRapportino = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Worker: reads the head by key and, unless SoloTestata is set, its hour rows through the same
    ''' connection and transaction. When no head row exists it returns a newly constructed
    ''' TestataRapportino rather than Nothing, so Nothing signals only a logged error.
    ''' </summary>
    Public Function RecuperaTestataRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal SoloTestata As Boolean = False) As TestataRapportino
        Try
            Dim SqlString As String = "SELECT * FROM dt_rapportini_head WHERE CHIAVE=" & Chiave & ";"

            Dim dr As System.Collections.Generic.IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, SqlString)

            Dim Testata As New TestataRapportino
            If dr.MoveNext Then
                ' A fresh empty list is handed in so the loop below can add hour rows to
                ' Testata.Ore directly.
                Testata = RiempiStrutturaTestataRapportino(dr, New System.Collections.Generic.List(Of OraRapportino))
                If Not SoloTestata Then
                    ' Same query and ordering as RecuperaOreRapportino, run inline here instead of
                    ' by calling it, so it uses this method's connection and transaction.
                    SqlString = "SELECT * FROM dt_rapportini_ore WHERE CHIAVERAPPORTINO=" & Chiave
                    SqlString &= " ORDER BY ORAINIZIO ASC,MINUTIVIAGGIO DESC,DISTANZAVIAGGIO DESC,(OMAGGIOUSCITA + GARANZIA) ASC,CHIAVE ASC"

                    ' Replaces the head enumerator, which has already been read, with one over the
                    ' hour rows.
                    dr = Utility.GetIEnumerator(DBdata, DBdataTran, SqlString)

                    Do While dr.MoveNext
                        Testata.Ore.Add(RiempiStrutturaOraRapportino(dr))
                    Loop
                End If
            End If

            RecuperaTestataRapportino = Testata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaTestataRapportino = Nothing
        End Try
    End Function

#End Region

#Region "Inserimenti"
    ''' <summary>
    ''' Inserts a head with a number chosen by the caller inside its own transaction. The worker
    ''' returns -1 instead of throwing, so a non-positive key is turned into an exception here to
    ''' reach the rollback path. The return value is the new CHIAVE, or -1.
    ''' </summary>
    Public Function InserisciTestataRapportino(ByVal Numero As String, _
                                               ByVal Data As Integer, _
                                               ByVal Cliente As String, _
                                               ByVal OperatoriCoinvolti As List(Of String), _
                                               ByVal Note As String, _
                                               ByVal Matricola As String, _
                                               ByVal NoteAggiuntive As String) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim ChiaveRapportino As Integer = InserisciTestataRapportino(DBdata, DBdataTran, Numero, Data, Cliente, OperatoriCoinvolti, Note, Matricola, NoteAggiuntive)

            If ChiaveRapportino <= 0 Then
                Throw New Exception("Er_Insert")
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return ChiaveRapportino
        Catch ex As Exception
            ' DBdataTran is still Nothing when Open or BeginTransaction failed, so there is
            ' nothing to roll back in that case.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Generates the head number from the RAPP counter and then inserts, all within the caller's
    ''' connection and transaction. It never commits or rolls back; on any failure it returns -1 and
    ''' leaves the transaction for the caller to undo.
    ''' </summary>
    Public Function InserisciTestataRapportino(ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByVal Data As Integer,
                                               ByVal Cliente As String,
                                               ByVal OperatoriCoinvolti As List(Of String),
                                               ByVal Note As String,
                                               ByVal Matricola As String,
                                               ByVal NoteAggiuntive As String) As Integer
        Try
            Dim Work As New FunzioniPegasoWeb(Login)
            ' The first lookup passes RAPP as both codes. Only when that gives no entries does it
            ' retry with an empty second code.
            Dim LastCodici As ArrayList = Work.recuperaConfCodici(DBdata, DBdataTran, ContatoreDefault, ContatoreDefault, Nothing)
            If LastCodici.Count <= 0 Then LastCodici = Work.recuperaConfCodici(DBdata, DBdataTran, ContatoreDefault, "", Nothing)

            ' Integer division drops the last four digits of Data, so 12345678 gives 1234. That
            ' value and the counter entries decide the number returned.
            Dim NumDoc As String = Work.calcolaNumDoc_Contatore(DBdata, DBdataTran, LastCodici, Data \ 10000, True)

            ' A missing or blank number stops the insert here, so no head is ever written without
            ' NUMERO.
            If NumDoc Is Nothing OrElse NumDoc.Trim = "" Then Throw New Exception("er_calcolaNumDoc_Contatore_RAPP")

            ' Hands the generated number to the overload that takes Numero explicitly, within the
            ' same transaction.
            Dim ChiaveRapportino As Integer = InserisciTestataRapportino(DBdata, DBdataTran, NumDoc, Data, Cliente, OperatoriCoinvolti, Note, Matricola, NoteAggiuntive)
            If ChiaveRapportino <= 0 Then
                Throw New Exception("er_InserisciRapportino_" & NumDoc)
            Else
                Return ChiaveRapportino
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Worker that writes one head row and returns its new CHIAVE, or -1 on any failure. It does
    ''' not commit, so the key read and the insert are only held together by the transaction the
    ''' caller passes.
    ''' </summary>
    Public Function InserisciTestataRapportino(ByRef DBdata As OdbcConnection,
                                               ByRef DBdataTran As OdbcTransaction,
                                               ByVal Numero As String,
                                               ByVal Data As Integer,
                                               ByVal Cliente As String,
                                               ByVal OperatoriCoinvolti As List(Of String),
                                               ByVal Note As String,
                                               ByVal Matricola As String,
                                               ByVal NoteAggiuntive As String) As Integer
        Try
            ' Next key is the current maximum plus one, e.g. 41 gives 42, and COALESCE makes it 1
            ' when the table is empty.
            Dim Chiave As Integer = New OdbcCommand("SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_rapportini_head", DBdata, DBdataTran).ExecuteScalar
            ' Fixed opening values: INUSE 0, empty USERINUSE and PRGINUSE, server time for PWDATA,
            ' user, application and company from Login, and an empty STATO.
            Dim SQLString As String = "INSERT INTO dt_rapportini_head (
                INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,DATA,CLIENTE,OPERATORICOINVOLTI,
                NOTA,INVIATO,ARCHIVIATO,FIRMATO,FIRMATARIO,DATAFIRMA,
                NUMERO,UTENTECREAZIONE,DATACREAZIONE,MATRICOLA,NOTEAGGIUNTIVA,REVISIONE,CHIAVEOFFERTA
            ) VALUES (0,'','',CURRENT_TIMESTAMP,'" & Utility.ValidateSQL(Login.Utente) & "','" & Utility.ValidateSQL(Login.ApplicazioneDelTab) & "','" & Utility.ValidateSQL(Login.Azienda) & "','',"

            SQLString &= Chiave & ","
            SQLString &= Data & ","
            SQLString &= "'" & Utility.ValidateSQL(Cliente) & "',"
            ' Each operator is escaped separately and then joined with commas into one quoted
            ' field. An empty list gives an empty string; a Nothing list throws inside Select and
            ' ends in the -1 path.
            SQLString &= "'" & String.Join(",", OperatoriCoinvolti.Select(AddressOf Utility.ValidateSQL)) & "',"
            ' Notes go through ValidateString with the report-note match type instead of
            ' ValidateSQL, and Nothing is turned into an empty string first.
            SQLString &= "'" & Utility.ValidateString(If(Note, ""), TelnoVan.TelnoVan.MatchType.NoteGenericheRapportino) & "',"        'NOTA

            SQLString &= "0,"       'INVIATO
            SQLString &= "0,"        'ARCHIVIATO
            SQLString &= "0,"        'FIRMATO
            SQLString &= "'',"  'FIRMATARIO
            ' The one column written as NULL, which is why the mapping method checks only
            ' DATAFIRMA for DBNull.
            SQLString &= "NULL,"        'DATAFIRMA
            SQLString &= "'" & Utility.ValidateSQL(Numero) & "',"        'NUMERO
            SQLString &= "'" & Utility.ValidateSQL(Login.Utente) & "',"       'UTENTECREAZIONE
            SQLString &= "CURRENT_TIMESTAMP,"
            SQLString &= "'" & Utility.ValidateSQL(Matricola) & "',"
            SQLString &= "'" & Utility.ValidateString(If(NoteAggiuntive, ""), TelnoVan.TelnoVan.MatchType.NoteGenericheRapportino) & "',"
            ' REVISIONE starts at 0.
            SQLString &= "0,"
            SQLString &= "0);"        'CHIAVEOFFERTA

            Dim oRecordset As New OdbcCommand(SQLString, DBdata, DBdataTran)

            ' Anything other than exactly one inserted row is treated as a failure, logged, and
            ' returned as -1.
            If oRecordset.ExecuteNonQuery <> 1 Then
                Throw New Exception
            Else
                Return Chiave
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts one hour row in its own connection and transaction, delegating to the overload that
    ''' takes a transaction. It commits only when a positive key comes back; a non-positive key is
    ''' turned into an exception so the transaction is rolled back, and the result is -1.
    ''' </summary>
    Public Function InserisciOraRapportino(ByVal ChiaveRapportino As Integer,
                                           ByVal Data As Integer,
                                           ByVal Operatore As String,
                                           ByVal OraInizio As TimeSpan,
                                           ByVal OraFine As TimeSpan,
                                           ByVal MinutiLavorati As Integer,
                                           ByVal MinutiViaggio As Integer,
                                           ByVal DistanzaViaggio As Integer,
                                           ByVal Nota As String,
                                           ByVal Tipo As TipoRapportino,
                                           ByVal Urgenza As Boolean,
                                           ByVal Garanzia As Boolean,
                                           ByVal ChiaveTicket As Integer,
                                           ByVal OmaggioUscita As Boolean,
                                           ByVal AttivConcl As Boolean) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()

            Dim ChiaveOra As Integer = InserisciOraRapportino(DBdata, DBdataTran, ChiaveRapportino, Data, Operatore, OraInizio, OraFine, MinutiLavorati, MinutiViaggio, DistanzaViaggio, Nota, Tipo, Urgenza, Garanzia, ChiaveTicket, OmaggioUscita, AttivConcl)

            If ChiaveOra <= 0 Then
                Throw New Exception("Er_InserisciOraRapportino_" & ChiaveRapportino)
            End If

            DBdataTran.Commit()
            DBdata.Close()

            Return ChiaveOra
        Catch ex As Exception
            ' Skipped when the connection or the transaction could not be started, because there
            ' is nothing to undo then.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction, so the row is written at once with
    ''' nothing to roll back. Returns the new hour key, or -1 after logging; the connection is left
    ''' open.
    ''' </summary>
    Public Function InserisciOraRapportino(ByRef DBdata As OdbcConnection,
                                           ByVal ChiaveRapportino As Integer,
                                           ByVal Data As Integer,
                                           ByVal Operatore As String,
                                           ByVal OraInizio As TimeSpan,
                                           ByVal OraFine As TimeSpan,
                                           ByVal MinutiLavorati As Integer,
                                           ByVal MinutiViaggio As Integer,
                                           ByVal DistanzaViaggio As Integer,
                                           ByVal Nota As String,
                                           ByVal Tipo As TipoRapportino,
                                           ByVal Urgenza As Boolean,
                                           ByVal Garanzia As Boolean,
                                           ByVal ChiaveTicket As Integer,
                                           ByVal OmaggioUscita As Boolean,
                                           ByVal AttivConcl As Boolean) As Integer
        Try
            Dim ChiaveOra As Integer = InserisciOraRapportino(DBdata, Nothing, ChiaveRapportino, Data, Operatore, OraInizio, OraFine, MinutiLavorati, MinutiViaggio, DistanzaViaggio, Nota, Tipo, Urgenza, Garanzia, ChiaveTicket, OmaggioUscita, AttivConcl)

            If ChiaveOra <= 0 Then
                Throw New Exception("er_InserisciOraRapportino_" & ChiaveRapportino)
            End If

            Return ChiaveOra
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
