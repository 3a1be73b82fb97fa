' Decides what a user may do with a report attachment and links or unlinks offers and offer rows
' on report headers and hour rows. It also lists reports not yet linked to an offer, archives a
' report PDF as a new document version, and reads report schedule configuration. Most operations
' come in pairs. A wrapper opens a connection from Login's connection strings, starts a
' transaction and calls the overload that takes an open connection and transaction, then commits
' on success or rolls back on any exception. The inner overloads never commit or roll back; they
' log and return False, 0 or Nothing, so the transaction owner decides. Offer links use 0 to mean
' no offer: the listing query filters on it and unlinking writes it back.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniRapportini


    ''' <summary>
    ''' Builds the attachment permission flags from the report permissions and from who created the
    ''' attachment. Checks run in priority order. Header-edit permission returns view plus modify at
    ''' once, and so does being the creator. Otherwise a manager of the creator's employee gets view
    ''' plus modify. Finally, report view permission adds view on top of whatever was granted. With
    ''' none of these the result stays AzioniAllegato.Nessuna.
    ''' </summary>
    Public Function RecuperaAzioniAllegato(ByVal DBSys As OdbcConnection, ByVal DBData As OdbcConnection, ByVal FunzioniHR As FunzioniHR, ByVal FunzioniPegasoWeb As FunzioniPegasoWeb, ByVal Rapportino As TestataRapportino, ByVal Allegato As AllegatoRapportino, ByVal Utente As String, ByVal DipendenteUtente As String, ByVal ListaSottopostiDipendente As List(Of String), ByVal PermessiRapportino As AzioniRapportino, ByVal UtPrivilegi As Boolean) As AzioniAllegato
        RecuperaAzioniAllegato = AzioniAllegato.Nessuna

        ' The header edit right wins outright, so no employee or manager lookup is done.
        If PermessiRapportino.HasFlag(AzioniRapportino.ModificaTestata) Then
            RecuperaAzioniAllegato = AzioniAllegato.Visualizza Or AzioniAllegato.Modifica
            Exit Function
        End If

        'ho fatto io il render doc
        If Allegato.UtenteCreazione = Login.Utente Then
            RecuperaAzioniAllegato = AzioniAllegato.Visualizza Or AzioniAllegato.Modifica
            Exit Function
        End If

        'recupero il dipendente dell'utente che ha fatto il render doc
        Dim DipendenteUtenteRenderDoc As String = FunzioniPegasoWeb.RecuperaDipendenteLegatoAdUtente(DBSys, Login.Azienda, Allegato.UtenteCreazione)

        ' An empty employee code, meaning the creator is not linked to any employee, skips the
        ' manager check entirely, so only the view flag below can still be granted.
        If DipendenteUtenteRenderDoc.IsNotEmpty Then
            Dim ListaResponsabiliDipendente As List(Of String) = FunzioniHR.RecuperaListaResponsabiliDipendente(DBData, DipendenteUtenteRenderDoc)
            ' Only the first entry of the current user's comma-separated HR employee list is
            ' compared; for "A,B" the code searched for is "A". A null list becomes "" through the
            ' concatenations, so the lookup then searches for an empty string.
            If ListaResponsabiliDipendente.Contains((Login.DipendenteHR & "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault & "") Then
                RecuperaAzioniAllegato = AzioniAllegato.Visualizza Or AzioniAllegato.Modifica
            End If
        End If

        ' Or-ed rather than assigned, so it adds view without removing a modify flag granted
        ' above.
        If PermessiRapportino.HasFlag(AzioniRapportino.Visualizza) Then
            RecuperaAzioniAllegato = RecuperaAzioniAllegato Or AzioniAllegato.Visualizza
        End If

    End Function

    ''' <summary>
    ''' Returns every employee known to HR as an available operator, since both filters passed are
    ''' empty strings. The Cast throws if any item is not a DatiHrDipendente, and that exception is
    ''' not caught here.
    ''' </summary>
    Public Function RecuperaListaOperatoriDisponibili(ByVal DBData As Odbc.OdbcConnection) As List(Of FunzioniHR.DatiHrDipendente)

        Dim HR As New FunzioniHR(Login)

        Return HR.RecuperaListaDipendenti(DBData, "", "").Cast(Of FunzioniHR.DatiHrDipendente).ToList()

    End Function

    ''' <summary>
    ''' Aggiorna la testata del rapportino con la chiave dell'offerta
    ''' </summary>
    ''' <param name="Chiave">chiave del rapporto su cui mettere/togliere l'offerta</param>
    ''' <param name="Offerta">chiave offerta</param>
    ''' <returns>Vero o Falso</returns>
    ''' <remarks></remarks>
    Public Function OffertaTestataRapportino(ByVal Chiave As Integer, ByVal Offerta As Integer) As Boolean
        ' Standalone version: it owns its connection and transaction, so the header update is
        ' committed on its own.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            ' The inner overload logs and returns False instead of throwing, so a failure is
            ' turned into an exception here to reach the rollback path.
            If Not OffertaTestataRapportino(DBdata, DBdataTran, Chiave, Offerta) Then
                Throw New Exception("Er_OffertaTestataRapportino")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' DBdataTran is still Nothing if opening the connection or BeginTransaction failed,
            ' which is why the rollback is guarded.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Runs on every exit path, including the Return False from the catch.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna la testata del rapportino con la chiave dell'offerta
    ''' </summary>
    ''' <param name="DBdata">database dei dati</param>
    ''' <param name="DBdataTran">transazione del database dei dati</param>
    ''' <param name="Chiave">chiave del rapportino su cui mettere/togliere l'offerta</param>
    ''' <param name="Offerta">chiave offerta</param>
    ''' <returns>Vero o Falso</returns>
    ''' <remarks></remarks>
    Public Function OffertaTestataRapportino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Offerta As Integer) As Boolean
        ' Runs inside the caller's transaction and never commits or rolls back; the caller must do
        ' that based on the Boolean returned.
        Try
            ' The integer keys are concatenated into the SQL text, while user and program go in as
            ' parameters. ODBC binds the ? markers by position, so the two AddWithValue calls must
            ' stay in the same order as PWUTENTE and PWPROGRAMMA in the text; the parameter names
            ' are ignored.
            Dim Statement As String = "UPDATE dt_rapportini_head SET"
            Statement += " PWDATA=CURRENT_TIMESTAMP,"
            Statement += " PWUTENTE=?,"
            Statement += " PWPROGRAMMA=?,"
            Statement += " CHIAVEOFFERTA=" & Offerta
            Statement += " WHERE CHIAVE=" & Chiave


            Dim DBCommand = New OdbcCommand(Statement, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Exactly one row must change. A missing header (0 rows) and a duplicated key (more
            ' than 1) both end in False.
            If Not DBCommand.ExecuteNonQuery() = 1 Then
                Throw New Exception
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna la riga del rapportino con la chiave dell'offerta e la chiave della riga dell'offerta
    ''' </summary>
    ''' <param name="ChiaveRiga">chiave della riga del rapportino su cui mettere/togliere l'offerta</param>
    ''' <param name="Offerta">chiave offerta</param>
    ''' <param name="Riga">chiave riga offerta</param>
    ''' <returns>Vero o Falso</returns>
    ''' <remarks></remarks>
    Public Function OffertaRapportino(ByVal ChiaveRiga As Integer, ByVal Offerta As Integer, ByVal Riga As Integer) As Boolean
        ' Same wrapper pattern as the header version, applied to a single hour row.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not OffertaRapportino(DBdata, DBdataTran, ChiaveRiga, Offerta, Riga) Then
                Throw New Exception("er_OffertaRapportino")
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
    ''' Aggiorna la riga del rapportino con la chiave dell'offerta e la chiave della riga dell'offerta
    ''' </summary>
    ''' <param name="DBdata">database dei dati</param>
    ''' <param name="DBdataTran">transazionedel database dei dati</param>
    ''' <param name="ChiaveRiga">chiave della riga del rapportino su cui mettere/togliere l'offerta</param>
    ''' <param name="Offerta">chiave offerta</param>
    ''' <param name="Riga">chiave riga offerta</param>
    ''' <returns>Vero o Falso</returns>
    ''' <remarks></remarks>
    Public Function OffertaRapportino(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Offerta As Integer, ByVal Riga As Integer) As Boolean
        ' Sets both the offer header key and the offer row key on one hour row. Passing 0 for both
        ' clears the link, matching what SlegaOfferta writes.
        Try
            Dim Statement As String = "UPDATE dt_rapportini_ore SET"
            Statement += " PWDATA=CURRENT_TIMESTAMP,"
            Statement += " PWUTENTE=?,"
            Statement += " PWPROGRAMMA=?,"
            Statement += " CHIAVEOFFERTA=" & Offerta & ","
            Statement += " CHIAVERIGAOFFERTA=" & Riga
            Statement += " WHERE CHIAVE=" & ChiaveRiga

            Dim DBCommand = New OdbcCommand(Statement, DBdata, DBdataTran)
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            ' Again exactly one row must change, so an unknown ChiaveRiga is reported as a
            ' failure.
            If Not DBCommand.ExecuteNonQuery() = 1 Then
                Throw New Exception
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Funzione che slega un offerta (o meglio una riga sua) da un riga di rapportino
    ''' </summary>
    ''' <param name="DBdata">database transazionale</param>
    ''' <param name="DBdataTran">transazione sul database transazionale</param>
    ''' <param name="kRigaOfferta">chiave della riga dell'offerta</param>
    ''' <param name="kOfferta">chiave della testata dell'offerta</param>
    ''' <returns>bolleano</returns>
    ''' <remarks></remarks>
    Public Function SlegaOfferta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, kRigaOfferta As Integer, kOfferta As Integer) As Boolean
        ' Unlinks every hour row tied to offer row kRigaOfferta, then recomputes the offer key on
        ' the report header that owns them, all inside the caller's transaction.
        Try
            ' Only the first row read is used to find the report. If no hour row carries this
            ' offer row, the key stays 0 and the method returns True without changing anything.
            Dim Statement As String = "SELECT CHIAVERAPPORTINO FROM dt_rapportini_ore WHERE CHIAVERIGAOFFERTA=" & kRigaOfferta & ""
            Dim cmd As New OdbcCommand(Statement, DBdata, DBdataTran)
            Dim kRappSlegato As Integer = 0
            Using reader As OdbcDataReader = cmd.ExecuteReader
                If reader.Read Then
                    kRappSlegato = CInt(reader.Item("CHIAVERAPPORTINO"))
                End If
            End Using
            If kRappSlegato > 0 Then
                Statement = "UPDATE dt_rapportini_ore SET"
                Statement += " PWDATA=CURRENT_TIMESTAMP,"
                Statement += " PWUTENTE=?,"
                Statement += " PWPROGRAMMA=?,"
                Statement += " CHIAVEOFFERTA=0,"
                Statement += " CHIAVERIGAOFFERTA=0"
                Statement += " WHERE CHIAVERIGAOFFERTA=" & kRigaOfferta
                cmd = New OdbcCommand(Statement, DBdata, DBdataTran)
                cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                ' Compares with < 0, so zero affected rows is accepted, unlike the single-row
                ' updates above.
                If cmd.ExecuteNonQuery < 0 Then
                    Throw New Exception
                End If

                ' The header keeps an offer only if some remaining hour row of that report still
                ' has a nonzero one; COALESCE turns "no such row" into 0. Example: report 50 has
                ' rows linked to offer 7 through offer rows 70 and 71. Unlinking 70 leaves 71, so
                ' the header stays 7; unlinking 71 as well sets the header to 0.
                Statement = "UPDATE dt_rapportini_head SET " &
                        "CHIAVEOFFERTA = COALESCE((SELECT DISTINCT R.CHIAVEOFFERTA FROM dt_rapportini_ore R WHERE R.CHIAVERAPPORTINO = " & kRappSlegato & " AND R.CHIAVEOFFERTA <> 0),0) " &
                        "WHERE CHIAVE = " & kRappSlegato
                ' Must run after the hour-row update above, on the same transaction, so the
                ' subquery sees the rows already cleared.
                cmd = New OdbcCommand(Statement, DBdata, DBdataTran)
                If cmd.ExecuteNonQuery < 0 Then
                    Throw New Exception
                End If

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the first hour row linked to the given offer row. It returns Nothing both when no
    ''' row exists and when an error occurs, so callers cannot tell the two apart.
    ''' </summary>
    Public Function RecuperaObjOraRapportinoDaRigaOfferta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaOfferta As Integer) As OraRapportino
        Try
            Dim StructPratica As OraRapportino = Nothing
            Dim Statement As String = "SELECT * FROM dt_rapportini_ore WHERE CHIAVERIGAOFFERTA=" & ChiaveRigaOfferta
            Dim rsPratica As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Statement)
            If rsPratica.MoveNext Then StructPratica = RiempiStrutturaOraRapportino(rsPratica)
            Return StructPratica
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists reports that can still be linked to an offer. It selects rows of the vl_rapportini
    ''' view for the current company or no company, with empty status, not yet tied to any offer or
    ''' offer row, for one customer and one month. Returns Nothing on error, which differs from the
    ''' empty list returned when nothing matches.
    ''' </summary>
    Public Function PrelevaRapportiniPerOfferta(ByRef DBdata As OdbcConnection, ByVal Cliente As String, ByVal Anno As String, ByVal Mese As String, ByVal UtentePrivilegi As Boolean) As List(Of TestataRapportino)
        Try

            Dim DictRapportini As New Dictionary(Of Integer, TestataRapportino)
            ' Values for the ? markers, appended in exactly the order the markers are added to
            ' SQLStm, because ODBC binds them by position.
            Dim Parametri As New List(Of String)

            Dim SQLStm As String
            SQLStm = "SELECT * FROM vl_rapportini WHERE " &
                     "(DITTA IS NULL OR DITTA = '' OR " &
                     "DITTA = ?)" &
                     " AND (STATO IS NULL OR STATO='')"
            Parametri.Add(Login.Azienda & "")
            SQLStm &= " AND CHIAVEOFFERTA=0"
            SQLStm &= " AND CHIAVERIGAOFFERTA=0"

            ' Privileged users with a linked element are restricted to the first comma-separated
            ' code as operator; "A,B" filters on OPERATORE = "A". Other users are not filtered by
            ' operator.
            If UtentePrivilegi Then
                If (Login.ElementoCollegato & "").Trim <> "" Then
                    SQLStm &= " AND OPERATORE=?"
                    Parametri.Add(Login.ElementoCollegato.ToString.Split(","c)(0))
                End If
            End If
            SQLStm += " AND CLIENTE=? "
            Parametri.Add(Cliente & "")
            SQLStm += " AND CAST(DATA as char) like ?"
            ' When Anno and Mese are both set, this pattern is Anno & Mese & "%", the same as the
            ' one added just below. Otherwise it is only "%", which matches any date, so the month
            ' restriction then comes only from the previous-month clause.
            Parametri.Add(If((Anno & "").Trim <> "" AndAlso (Mese & "").Trim <> "", Anno & Mese, "") & "%")
            ' DATA cast to text is compared by prefix, so year and month must be given as the
            ' stored characters: a four-digit year and, for March, "03" rather than "3".
            If (Anno & "").Trim <> "" AndAlso (Mese & "").Trim <> "" Then
                SQLStm += " AND CAST(DATA as char) like ?"
                Parametri.Add(Anno & Mese & "%")
            Else
                ' Without both a year and a month, the previous calendar month is used. AddMonths
                ' also rolls the year back, so in January this gives December of the prior year.
                ' The month is zero-padded to two characters to match the prefix form.
                Dim LastMonth As Date = Date.Today.AddMonths(-1)
                Dim LastMese As String = LastMonth.Month.ToString.PadLeft(2, "0"c)
                Dim LastAnno As String = LastMonth.Year.ToString()
                SQLStm += " AND CAST(DATA as char) like '" & LastAnno & LastMese & "%'"
            End If


            SQLStm += " ORDER BY CLIENTE"

            '           Prelevo i rapportini
            Dim Command As New OdbcCommand(SQLStm, DBdata)
            For Each Parametro As String In Parametri
                ' The parameter names are numbered placeholders only; what counts is the position
                ' in Parametri.
                Command.Parameters.AddWithValue("@P" & Command.Parameters.Count, Parametro)
            Next
            Dim Adapter As New OdbcDataAdapter(Command)
            Dim Ds As New DataTable
            Adapter.Fill(Ds)
            Dim Items As New ArrayList
            Dim rs As IEnumerator = Ds.Rows.GetEnumerator

            ' The view returns one row per hour line with the header columns repeated, so rows are
            ' grouped by CHIAVE. The first row for a key builds the header with an empty hour
            ' list, and every row, including that first one, adds one hour line to it.
            While rs.MoveNext

                Dim Rapportino As TestataRapportino = Nothing
                If Not DictRapportini.TryGetValue(CInt(rs.Current("CHIAVE")), Rapportino) Then
                    Rapportino = RiempiStrutturaTestataRapportino(DirectCast(rs, IEnumerator(Of DataRow)), New List(Of OraRapportino))
                    DictRapportini(Rapportino.Chiave) = Rapportino
                End If

                Rapportino.Ore.Add(RiempiStrutturaOraRapportinoVista(DirectCast(rs, IEnumerator(Of DataRow))))
            End While

            ' Yields one header per distinct CHIAVE, each carrying all of its hour lines.
            Return DictRapportini.Values.ToList()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens both the data and archive databases, each with its own transaction, and archives the
    ''' report PDF as a new document. Returns the new document key, or 0 on any failure.
    ''' </summary>
    Public Function ArchiviaDocRapportino(ByVal ChiaveRapportino As Integer, ByVal IndirizzoFileTemporaneo As String) As Integer
        Dim DBDati As New OdbcConnection
        Dim DBDatiTran As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            DBDatiTran = DBDati.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            Dim ChiaveNuovoDoc As Integer = ArchiviaDocRapportino(DBDati, DBDatiTran, DBArchivio, DBArchivioTran, ChiaveRapportino, IndirizzoFileTemporaneo)
            If ChiaveNuovoDoc <= 0 Then Throw New Exception("er_ArchiviaDocRapportino")
            DBDatiTran.Commit()
            ' Cleared after commit so that, if the archive commit below throws, the catch does not
            ' try to roll back the already committed data transaction. In that case the data
            ' changes remain while the archive side rolls back.
            DBDatiTran = Nothing
            DBArchivioTran.Commit()
            DBDati.Close()
            DBArchivio.Close()
            Return ChiaveNuovoDoc
        Catch ex As Exception
            If DBDatiTran IsNot Nothing Then DBDatiTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Variant for callers that already hold a data transaction. It opens and commits only the
    ''' archive transaction and leaves the data transaction to the caller. On failure, the archive
    ''' work is rolled back and 0 is returned, while data-side changes stay pending in the caller's
    ''' transaction.
    ''' </summary>
    Public Function ArchiviaDocRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRapportino As Integer, ByVal IndirizzoFileTemporaneo As String) As Integer
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction
            Dim ChiaveNuovoDoc As Integer = ArchiviaDocRapportino(DBdata, DBdataTran, DBArchivio, DBArchivioTran, ChiaveRapportino, IndirizzoFileTemporaneo)
            If ChiaveNuovoDoc <= 0 Then Throw New Exception("er_ArchiviaDocRapportino")
            DBArchivioTran.Commit()
            DBArchivio.Close()
            Return ChiaveNuovoDoc
        Catch ex As Exception
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Does the archiving work within both given transactions without committing either. Any
    ''' failure is logged and returns 0, so the owner of the transactions rolls back.
    ''' </summary>
    Public Function ArchiviaDocRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal ChiaveRapportino As Integer, ByVal IndirizzoFileTemporaneo As String) As Integer
        Try
            Dim Funzioni As New FunzioniDocumentale(Login)

            '-- recupero dati rapportino
            Dim Rapportino As TestataRapportino = RecuperaTestataRapportino(DBdata, DBdataTran, ChiaveRapportino, True)
            ' A header key of 0 or less is treated as the report not being found.
            If Rapportino.Chiave <= 0 Then Throw New Exception("er_RecuperaRapportino")

            '-- verifico la presenza del doc
            Dim DocEsistente As FunzioniDocumentale.DocumentProperty = Funzioni.PrelevaDocumentoDaChiaveDoc(DBdata, DBdataTran, Rapportino.Chiave, ContatoreDefault)
            ' An existing document at version -1 has its file deleted first. Its version then
            ' gives NuovaVersione 0 below, so the new file takes the base name.
            If DocEsistente.Codice > 0 AndAlso DocEsistente.Versione = -1 Then
                If Not Funzioni.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DocEsistente.Codice) Then Throw New Exception("er_EliminaFile")
            End If

            '-- salvo allegato
            Dim NuovaVersione As Integer = 0
            ' Version numbering: no existing document gives 0, an existing version 2 gives 3, and
            ' the -1 case gives 0.
            If DocEsistente.Codice > 0 Then NuovaVersione = DocEsistente.Versione + 1

            Dim Nomefile As String = ""
            Dim Suffix As String = "pdf"
            ' Example: report key 123 at version 3 yields "RAPP_" & Data & "_123_3.pdf"; version 0
            ' leaves out the numeric suffix.
            Nomefile = "RAPP_" & Rapportino.Data & "_" & Rapportino.Chiave
            If NuovaVersione > 0 Then Nomefile &= "_" & NuovaVersione
            Nomefile &= ".pdf"

            Dim Descrizione As String = ""
            ' Italian is used only when Login.Lingua is "IT" in any letter case; every other
            ' language gets the English text. Data must be in yyyyMMdd form, or ParseExact throws
            ' and the method returns 0.
            If Login.Lingua.ToUpper = "IT" Then
                Descrizione &= "Rapportino n. " & Rapportino.Numero & " del " & Date.ParseExact(Rapportino.Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            Else
                Descrizione &= "Report n." & Rapportino.Numero & " of " & Date.ParseExact(Rapportino.Data, "yyyyMMdd", New Globalization.DateTimeFormatInfo).ToString("dd/MM/yyyy")
            End If
            ' SalvaFile receives both connections and transactions and returns the new document
            ' key; a result of 0 or less is treated as failure just below.
            Dim NewDoc As Integer = Funzioni.SalvaFile( _
                                                         DBdata, _
                                                         DBdataTran, _
                                                         DBArchivio, _
                                                         DBArchivioTran, _
                                                         Utility.ValidateString(Nomefile, TelnoVan.TelnoVan.MatchType.AlphaNumeric), _
                                                         IndirizzoFileTemporaneo, _
                                                         Rapportino.Chiave, _
                                                         Descrizione, _
                                                         ContatoreDefault, _
                                                         Rapportino.Numero, _
                                                         ContatoreDefault, _
                                                         CStr(Rapportino.Chiave), _
                                                         Login.Utente, _
                                                         NuovaVersione, _
                                                         Suffix, _
                                                         Rapportino.Data, _
                                                         FunzioniDocumentale.TipoPercorso.PWArchivio, 0, _
                                                         Rapportino.Cliente, _
                                                         0 _
                                                       )

            '-- se qualche problema esco
            If NewDoc <= 0 Then Throw New Exception("er_SalvaFile")

            '-- cambio lo stato in obsoleto
            If Not Funzioni.SettaObsoletoXNewVersione(DBdata, DBdataTran, ContatoreDefault, Rapportino.Chiave, NewDoc) Then Throw New Exception("er_SettaObsoletoXNewVersione")

            '-- setto il flag sul rapportino che è stato archiviato (stampato) il doc
            If NuovaVersione > -1 Then
                ' A failure here also returns 0, so the caller rolls back the document saved above
                ' as well.
                If Not SettaFlagStampatoRapportino(DBdata, DBdataTran, Rapportino.Chiave) Then Throw New Exception("er_SettaFlagStampatoRapportino")
            End If

            Return NewDoc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Standalone wrapper that sets the archived flag in its own transaction and commits it.
    ''' </summary>
    Public Function SettaFlagStampatoRapportino(ByVal ChiaveRapportino As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction
            If Not SettaFlagStampatoRapportino(DBdata, DBdataTran, ChiaveRapportino) Then Throw New Exception("er_SettaFlagStampatoRapportino")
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
    ''' Sets ARCHIVIATO to 1 on the header whose key is ChiaveRapportino, through Utility.SetFlag,
    ''' which takes its conditions from the string collection. Any result other than 1 counts as a
    ''' failure, for example when the report does not exist.
    ''' </summary>
    Public Function SettaFlagStampatoRapportino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRapportino As Integer) As Boolean
        Try
            Dim RifChiaveRapportino As New Specialized.StringCollection
            RifChiaveRapportino.Add("CHIAVE=" & ChiaveRapportino)
            If Utility.SetFlag(DBdata, DBdataTran, "dt_rapportini_head", 1, "ARCHIVIATO", RifChiaveRapportino) <> 1 Then Throw New Exception("er_SetFlag")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row of an an_rapportini_conf result into an Orario. CStr on a DBNull
    ''' column throws, so a row with any of these columns null yields Nothing rather than a partly
    ''' filled object.
    ''' </summary>
    Private Function RiempiStrutturaOrario(ByVal RigheDati As IEnumerator) As Orario
        Try

            Dim Orario As New Orario With {
            .Chiave = CInt(RigheDati.Current("CHIAVE")),
            .Operatore = CStr(RigheDati.Current("OPERATORE")).Trim(","c),
            .Descrizione = CStr(RigheDati.Current("DESCRIZIONE")),
            .OreSt = CStr(RigheDati.Current("OREST")),
            .Extra1 = CStr(RigheDati.Current("EXTRA1")),
            .Extra2 = CStr(RigheDati.Current("EXTRA2")),
            .Uscita = CStr(RigheDati.Current("USCITA")),
            .Urgenza = CStr(RigheDati.Current("URGENZA")),
            .ModMail = CStr(RigheDati.Current("MODMAIL")),
            .Helpdesk = CStr(RigheDati.Current("HELPDESK")),
            .Istruzione = CStr(RigheDati.Current("ISTRUZIONE")),
            .TipoDefault = CType(RigheDati.Current("TIPODEFAULT"), TipoRapportino)
        }
            Return Orario
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection with no transaction, since the read needs none, and delegates to
    ''' the full overload.
    ''' </summary>
    Public Function RecuperaOrario(ByVal Chiave As Integer) As Orario
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ritorno As Orario = RecuperaOrario(DBdata, Nothing, Chiave)
            DBdata.Close()
            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


    ''' <summary>
    ''' Uses the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaOrario(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Orario
        Try
            Return RecuperaOrario(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one schedule configuration by key, running on the caller's transaction when one is
    ''' given.
    ''' </summary>
    Public Function RecuperaOrario(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Orario
        Try
            Dim SQLstring As String = "SELECT * FROM an_rapportini_conf WHERE CHIAVE=" & Chiave


            Dim cmd As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction, so
            ' the command is built with it only when one is provided.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(SQLstring, DBdata)
            Else
                cmd = New OdbcCommand(SQLstring, DBdata, DBdataTran)
            End If
            Dim DBDA As New OdbcDataAdapter(cmd)
            Dim DBDT As New DataTable
            DBDA.Fill(DBDT)
            Dim rs As IEnumerator = DBDT.Rows.GetEnumerator
            ' Starts as an empty Orario, so an unknown key returns an empty object rather than
            ' Nothing. If several rows match, the last one wins. Nothing comes back only on an
            ' error, including a failed row mapping.
            Dim Ritorno As New Orario
            While rs.MoveNext
                Ritorno = RiempiStrutturaOrario(rs)
            End While
            Return Ritorno
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload that takes a connection, a
    ''' transaction (Nothing here) and the operator code.
    ''' </summary>
    Public Function RecuperaConfRappOperatore(ByVal codeOperatore As String) As Orario
        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Ritorno As Orario = RecuperaConfRappOperatore(DBdata, Nothing, codeOperatore)
            DBdata.Close()
            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

End Class
