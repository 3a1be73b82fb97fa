' Reads and writes the comment conversations of a complaint: per-user access records in
' dt_reclami_note_accessi and conversation headers in dt_reclami_note_head. Most operations come
' as overloads: one opens its own connection from Login.DBAziendaString, and for writes also its
' own transaction that it commits or rolls back; one takes an open connection; the last also takes
' an optional transaction and does the work, and the others delegate to it. When UsaDittaNuovo is
' set, every SELECT here is limited to rows whose DITTA is null, empty or Login.Azienda. Errors
' are logged through Utility.LogRecord and returned as Nothing, False, -1 or stResult.er instead
' of being thrown.
Partial Public Class FunzioniReclami

#Region "REGISTRO ACCESSI ai COMMENTI"
    ''' <summary>
    ''' Overload for use outside a transaction. The inner overload already logs its own errors, so
    ''' this Catch only sees failures in the call itself.
    ''' </summary>
    Public Function RecuperaAccessoConversazione(ByRef DBdata As Odbc.OdbcConnection, ByVal KConversazione As Integer, ByVal Kreclamo As Integer, ByVal Utente As String) As AccessoConversazione
        Try
            Return RecuperaAccessoConversazione(DBdata, Nothing, KConversazione, Kreclamo, Utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the access record for one conversation, complaint and user. With no matching row it
    ''' returns a fresh AccessoConversazione with default fields, not Nothing.
    ''' AggiornaAccessoConversazione relies on this by treating an empty CodUtente as "no record".
    ''' Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaAccessoConversazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KConversazione As Integer, ByVal Kreclamo As Integer, ByVal Utente As String) As AccessoConversazione
        Try
            Dim Cmd As Odbc.OdbcCommand
            Dim DbRead As Odbc.OdbcDataReader
            Dim Risultato As New AccessoConversazione

            Dim StrSQL As String = "SELECT * FROM dt_reclami_note_accessi WHERE "
            ' Company filter example: with Login.Azienda = "A1" this adds "(DITTA IS NULL OR
            ' DITTA='' OR DITTA='A1') AND ". Rows saved without a company are therefore matched as
            ' well.
            StrSQL &= If(UsaDittaNuovo, "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ", "")
            StrSQL &= " KCONV=" & KConversazione
            StrSQL &= " AND CHIAVERECLAMO=" & Kreclamo
            StrSQL &= " AND UTENTE='" & Utility.ValidateString(Utente, TelnoVan.TelnoVan.MatchType.strComparisonMatch) & "'"

            ' The command is enlisted in the caller's transaction only when one is passed, so the
            ' read runs inside that transaction and sees its uncommitted inserts.
            Cmd = If(DBdataTran Is Nothing, New Odbc.OdbcCommand(StrSQL, DBdata), New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran))
            DbRead = Cmd.ExecuteReader
            Dim ArrRisultati As New ArrayList

            ' Each row overwrites Risultato, so if several rows match, the last one read is
            ' returned.
            Do While DbRead.Read
                Risultato = RiempiStrutturaAccessoConversazione(DbRead)
            Loop

            DbRead.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stand-alone version. It opens a connection and a transaction, delegates, and commits only
    ''' when the inner call succeeds. Any failure returns False after rolling back.
    ''' </summary>
    Public Function AggiornaAccessoConversazione(ByVal KConv As Integer, ByVal Kreclamo As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure by returning False, so that is turned into an
            ' exception to reach the single rollback path below.
            If Not AggiornaAccessoConversazione(DBdata, DBdataTran, KConv, Kreclamo) Then Throw New Exception("er_AggiornaAccessoConversazione")

            DBdataTran.Commit()
            DBdata.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            ' Closes the connection on the failure paths; on success it was already closed after
            ' Commit.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Insert-or-update of the current user's (Login.Utente) access record for a conversation. If
    ''' none exists, a row is inserted with DATAULTMOD set to now; otherwise only DATAULTMOD is
    ''' updated. Needs a transaction, because the insert command is always created with DBdataTran.
    ''' </summary>
    Public Function AggiornaAccessoConversazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KConv As Integer, ByVal Kreclamo As Integer) As Boolean
        Try

            ' The lookup uses the same connection and transaction. "& """ turns a Nothing
            ' CodUtente into "", so a missing record leads to the insert branch. If the lookup
            ' fails and returns Nothing, reading CodUtente throws, and the Catch returns False.
            If (RecuperaAccessoConversazione(DBdata, DBdataTran, KConv, Kreclamo, Login.Utente).CodUtente & "").Trim = "" Then
                'Inseriamo
                Dim DTTmp As DateTime = DateTime.Now()
                Dim Cmd As Odbc.OdbcCommand
                ' The VALUES list below must follow this column order position by position.
                ' INUSE=0, USERINUSE=session id and PRGINUSE='' fill the in-use fields. The PW*
                ' audit fields get the server time, the user and Login.ApplicazioneDelTab.
                Dim StrSQL As String = "INSERT INTO dt_reclami_note_accessi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,"
                StrSQL &= " CHIAVERECLAMO,KCONV,UTENTE,DATAULTMOD,DITTAORIGINE)"
                StrSQL &= " VALUES(0,'" & Login.SessionID & "','',"
                StrSQL &= "CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.strComparisonMatch) & "','" & Login.ApplicazioneDelTab & "',"
                StrSQL &= "'',"
                ' DITTA follows UsaDittaNuovo (company or empty), while DITTAORIGINE always gets
                ' Login.Azienda.
                StrSQL &= If(UsaDittaNuovo, "'" & Login.Azienda & "',", "'',")
                StrSQL &= Kreclamo & ","
                StrSQL &= KConv & ","
                StrSQL &= "'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.strComparisonMatch) & "',"
                StrSQL &= "CURRENT_TIMESTAMP,"
                StrSQL &= "'" & Login.Azienda & "')"

                Cmd = New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran)
                ' Exactly one inserted row counts as success.
                If Cmd.ExecuteNonQuery <> 1 Then Throw New Exception("er_AggiornaAccessoConversazione")
            Else

                'Aggiorniamo
                Dim StrWhere As New Specialized.StringCollection

                ' The WHERE terms use the same keys as the lookup above, so the update hits the
                ' record just found.
                StrWhere.Add("CHIAVERECLAMO=" & Kreclamo)
                StrWhere.Add("KCONV=" & KConv)
                StrWhere.Add("UTENTE='" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.strComparisonMatch) & "'")

                If UsaDittaNuovo Then StrWhere.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")

                ' Any count other than 1 from SetFlag is treated as a failure, including when
                ' duplicate records for the same user and conversation are updated together.
                If Utility.SetFlag(DBdata, DBdataTran, "dt_reclami_note_accessi", DateTime.Now(), "DATAULTMOD", StrWhere) <> 1 _
                Then Throw New Exception("er_SetFlagDATAULTMOD_& dt_reclami_note_accessi")

            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "TESTATE COMMENTI"
    ''' <summary>
    ''' Copies the current reader row into a TestataCommento. Only DATACREAZIONE and DATAULTMOD are
    ''' checked for NULL; when NULL they keep their defaults. If any column cannot be read, the
    ''' error is logged and Nothing is returned, and the list methods add that Nothing as it is.
    ''' </summary>
    Private Function RiempiStrutturaTestataCommento(ByRef DBRead As Odbc.OdbcDataReader) As TestataCommento
        Try
            Dim Risultato As New TestataCommento

            Risultato.Chiave = DBRead("CHIAVE")
            Risultato.KReclamo = DBRead("CHIAVERECLAMO")
            Risultato.Oggetto = DBRead("OGGETTO")
            Risultato.UtentiCoinvolti = DBRead("UTENTICOINVOLTI")
            If DBRead("DATACREAZIONE") IsNot DBNull.Value Then Risultato.DataCreazione = DBRead("DATACREAZIONE")
            Risultato.UtenteCreazione = DBRead("UTENTECREAZIONE")
            If DBRead("DATAULTMOD") IsNot DBNull.Value Then Risultato.DataUltMod = DBRead("DATAULTMOD")
            Risultato.TipologiaConv = DBRead("TIPOCONV")

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and reads without a transaction.
    ''' </summary>
    Public Function RecuperaTestataCommento(ByVal KConversazione As Integer) As TestataCommento
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As TestataCommento = RecuperaTestataCommento(DBdata, Nothing, KConversazione)

            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaTestataCommento(ByRef DBdata As Odbc.OdbcConnection, ByVal KConversazione As Integer) As TestataCommento
        Try

            Return RecuperaTestataCommento(DBdata, Nothing, KConversazione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds one header by its CHIAVE. With no match it returns an empty TestataCommento, not
    ''' Nothing; Nothing comes only from an error. If several rows match, the last one read wins.
    ''' </summary>
    Public Function RecuperaTestataCommento(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KConversazione As Integer) As TestataCommento
        Try
            Dim Cmd As Odbc.OdbcCommand
            Dim DbRead As Odbc.OdbcDataReader
            Dim Risultato As New TestataCommento

            Dim StrSQL As String = "SELECT * FROM dt_reclami_note_head WHERE "
            StrSQL &= If(UsaDittaNuovo, "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ", "")
            StrSQL &= " CHIAVE=" & KConversazione

            Cmd = If(DBdataTran Is Nothing, New Odbc.OdbcCommand(StrSQL, DBdata), New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran))
            DbRead = Cmd.ExecuteReader
            Dim ArrRisultati As New ArrayList

            Do While DbRead.Read
                Risultato = RiempiStrutturaTestataCommento(DbRead)
            Loop

            DbRead.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and returns the headers of a complaint, or Nothing on error.
    ''' </summary>
    Public Function RecuperaTestateCommenti(ByVal KReclamo As Integer, ByVal UtenteCoinvolto As String, Optional ByVal TipoConv As TipologiaConversazione = TipologiaConversazione.All) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As ArrayList = RecuperaTestateCommenti(DBdata, Nothing, KReclamo, UtenteCoinvolto, TipoConv)

            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaTestateCommenti(ByRef DBdata As Odbc.OdbcConnection, ByVal KReclamo As Integer, ByVal UtenteCoinvolto As String, Optional ByVal TipoConv As TipologiaConversazione = TipologiaConversazione.All) As ArrayList
        Try

            Return RecuperaTestateCommenti(DBdata, Nothing, KReclamo, UtenteCoinvolto, TipoConv)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the headers of a complaint. The list can be narrowed to those involving one user, to
    ''' one conversation type, or both. It returns an empty list when nothing matches and Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperaTestateCommenti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, ByVal UtenteCoinvolto As String, Optional ByVal TipoConv As TipologiaConversazione = TipologiaConversazione.All) As ArrayList
        Try
            Dim Cmd As Odbc.OdbcCommand
            Dim DbRead As Odbc.OdbcDataReader
            Dim Risultato As New ArrayList

            Dim StrSQL As String = "SELECT * FROM dt_reclami_note_head WHERE "
            StrSQL &= If(UsaDittaNuovo, "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ", "")
            StrSQL &= " CHIAVERECLAMO=" & KReclamo

            ' UTENTICOINVOLTI holds a comma-separated list. Wrapping it in commas and matching
            ' "%,user,%" finds only whole entries. Example: the column "U12,U3" becomes
            ' ",U12,U3,"; user U3 matches ",U3,", but user U1 does not match, because ",U1," is
            ' not in the text. A blank user adds no filter.
            If (UtenteCoinvolto & "").Trim <> "" Then StrSQL &= " AND CONCAT(',',UTENTICOINVOLTI,',') like ?"

            ' TipologiaConversazione.All turns the type filter off; any other value is
            ' concatenated into the SQL as the TIPOCONV value.
            If TipoConv <> TipologiaConversazione.All Then StrSQL &= " AND TIPOCONV=" & TipoConv

            ' Groups the results by type, with the most recently modified conversations first
            ' within each type.
            StrSQL &= " ORDER BY TIPOCONV ASC,DATAULTMOD DESC"

            Cmd = If(DBdataTran Is Nothing, New Odbc.OdbcCommand(StrSQL, DBdata), New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran))
            ' ODBC parameters bind by position to "?", so the name given here plays no part. The
            ' parameter is added under the same condition as the placeholder, so the two always
            ' match.
            If (UtenteCoinvolto & "").Trim <> "" Then Cmd.Parameters.AddWithValue("@UtenteCoinvolto", "%," & (UtenteCoinvolto & "").Trim & ",%")
            DbRead = Cmd.ExecuteReader
            Dim ArrRisultati As New ArrayList

            Do While DbRead.Read
                Risultato.Add(RiempiStrutturaTestataCommento(DbRead))
            Loop

            DbRead.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection for the check; the Finally closes it even after the early Return.
    ''' </summary>
    Public Function VerificaPresenzaTestateCommentiConRighe(ByVal KReclamo As Integer, ByVal UtenteCoinvolto As String, Optional ByVal TipoConv As TipologiaConversazione = TipologiaConversazione.All, Optional ByVal KConv As Integer = -1) As TelnoVan.TelnoVan.stResult
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return VerificaPresenzaTestateCommentiConRighe(DBdata, Nothing, KReclamo, UtenteCoinvolto, TipoConv, KConv)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.er
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function VerificaPresenzaTestateCommentiConRighe(ByRef DBdata As Odbc.OdbcConnection, ByVal KReclamo As Integer, ByVal UtenteCoinvolto As String, Optional ByVal TipoConv As TipologiaConversazione = TipologiaConversazione.All, Optional ByVal KConv As Integer = -1) As TelnoVan.TelnoVan.stResult
        Try

            Return VerificaPresenzaTestateCommentiConRighe(DBdata, Nothing, KReclamo, UtenteCoinvolto, TipoConv, KConv)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.er
        End Try
    End Function
    ''' <summary>
    ''' Counts the headers that match the filters and also have at least one row in dt_reclami_note
    ''' (KTESTATA = CHIAVE). It returns ok when the count is above zero, the stResult with value 0
    ''' when it is zero, and er on error. KConv = -1, the default, means any conversation.
    ''' </summary>
    Public Function VerificaPresenzaTestateCommentiConRighe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, ByVal UtenteCoinvolto As String, Optional ByVal TipoConv As TipologiaConversazione = TipologiaConversazione.All, Optional ByVal KConv As Integer = -1) As TelnoVan.TelnoVan.stResult
        Try
            Dim Cmd As Odbc.OdbcCommand
            Dim ArrRisultati As New ArrayList

            Dim StrSQL As String = "SELECT COUNT(*) FROM dt_reclami_note_head WHERE "
            StrSQL &= If(UsaDittaNuovo, "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ", "")
            StrSQL &= " CHIAVERECLAMO=" & KReclamo

            If KConv > -1 Then StrSQL &= " AND CHIAVE=" & KConv

            If (UtenteCoinvolto & "").Trim <> "" Then StrSQL &= " AND CONCAT(',',UTENTICOINVOLTI,',') like ?"

            If TipoConv <> TipologiaConversazione.All Then StrSQL &= " AND TIPOCONV=" & TipoConv

            ' The subquery repeats the company filter and the complaint key on the note rows, and
            ' with KConv also restricts them to that conversation.
            StrSQL &= " AND CHIAVE IN (SELECT DISTINCT KTESTATA FROM dt_reclami_note WHERE"
            StrSQL &= If(UsaDittaNuovo, "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ", "")
            StrSQL &= " CHIAVERECLAMO=" & KReclamo
            If KConv > -1 Then StrSQL &= " AND KTESTATA=" & KConv
            StrSQL &= ")"


            Cmd = If(DBdataTran Is Nothing, New Odbc.OdbcCommand(StrSQL, DBdata), New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran))
            ' Same positional binding as in RecuperaTestateCommenti.
            If (UtenteCoinvolto & "").Trim <> "" Then Cmd.Parameters.AddWithValue("@UtenteCoinvolto", "%," & (UtenteCoinvolto & "").Trim & ",%")

            If Cmd.ExecuteScalar > 0 Then
                Return TelnoVan.TelnoVan.stResult.ok
            End If
            Return CType(0, TelnoVan.TelnoVan.stResult)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.er
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and returns the headers split by conversation type, or Nothing on
    ''' error.
    ''' </summary>
    Public Function RecuperahashTestateCommenti(ByVal KReclamo As Integer, ByVal UtenteCoinvolto As String) As Generic.Dictionary(Of TipologiaConversazione, ArrayList)
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Risultato As Generic.Dictionary(Of TipologiaConversazione, ArrayList) = RecuperahashTestateCommenti(DBdata, Nothing, KReclamo, UtenteCoinvolto)

            DBdata.Close()

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperahashTestateCommenti(ByRef DBdata As Odbc.OdbcConnection, ByVal KReclamo As Integer, ByVal UtenteCoinvolto As String) As Generic.Dictionary(Of TipologiaConversazione, ArrayList)
        Try

            Return RecuperahashTestateCommenti(DBdata, Nothing, KReclamo, UtenteCoinvolto)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same user filter as RecuperaTestateCommenti, but the headers are grouped by TIPOCONV into a
    ''' dictionary. Within each list they are sorted by DATAULTMOD, newest first.
    ''' </summary>
    Public Function RecuperahashTestateCommenti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, ByVal UtenteCoinvolto As String) As Generic.Dictionary(Of TipologiaConversazione, ArrayList)
        Try

            ' Both keys are added up front, so callers always find Principale and Secondaria, even
            ' as empty lists.
            Dim RisultatoDictionary As New Generic.Dictionary(Of TipologiaConversazione, ArrayList) From {
                {TipologiaConversazione.Principale, New ArrayList}, {TipologiaConversazione.Secondaria, New ArrayList}
                }

            Dim Cmd As Odbc.OdbcCommand
            Dim DbRead As Odbc.OdbcDataReader

            Dim StrSQL As String = "SELECT * FROM dt_reclami_note_head WHERE "
            StrSQL &= If(UsaDittaNuovo, "(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND ", "")
            StrSQL &= " CHIAVERECLAMO=" & KReclamo

            If (UtenteCoinvolto & "").Trim <> "" Then StrSQL &= " AND CONCAT(',',UTENTICOINVOLTI,',') like ?"

            StrSQL &= " ORDER BY DATAULTMOD DESC"

            Cmd = If(DBdataTran Is Nothing, New Odbc.OdbcCommand(StrSQL, DBdata), New Odbc.OdbcCommand(StrSQL, DBdata, DBdataTran))
            If (UtenteCoinvolto & "").Trim <> "" Then Cmd.Parameters.AddWithValue("@UtenteCoinvolto", "%," & (UtenteCoinvolto & "").Trim & ",%")
            DbRead = Cmd.ExecuteReader
            Dim ArrRisultati As New ArrayList

            Do While DbRead.Read
                ' TIPOCONV picks the list. A value with no seeded key throws KeyNotFoundException,
                ' and then the whole call returns Nothing.
                RisultatoDictionary(DbRead("TIPOCONV")).Add(RiempiStrutturaTestataCommento(DbRead))
            Loop

            DbRead.Close()

            Return RisultatoDictionary
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stand-alone insert in its own transaction. It returns the new header key, or -1 after
    ''' rolling back. An inner result of zero or less is treated as failure.
    ''' </summary>
    Public Function InserisciTestataCommenti(ByVal KReclamo As Integer, ByVal Oggetto As String, ByVal UtentiCoinvolti As String, ByVal TipoConversazione As TipologiaConversazione, ByVal IsInserimentoReclamo As Boolean) As Integer


        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction

            Dim Chiave As Integer = InserisciTestataCommenti(DBdata, DBdataTran, KReclamo, Oggetto, UtentiCoinvolti, TipoConversazione, IsInserimentoReclamo)

            If Chiave <= 0 Then Throw New Exception("er_InserisciTestataCommenti")

            DBdataTran.Commit()
            DBdata.Close()

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the complaint first, inside the same transaction. A complaint with Chiave &lt;= 0
    ''' counts as not found and gives -1. Otherwise the work goes to the overload that takes the
    ''' loaded Reclamo.
    ''' </summary>
    Public Function InserisciTestataCommenti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KReclamo As Integer, ByVal Oggetto As String, ByVal UtentiCoinvolti As String, ByVal TipoConversazione As TipologiaConversazione, ByVal IsInserimentoReclamo As Boolean) As Integer


        Try

            Dim Reclamo As FunzioniReclami.Reclamo = RecuperaReclamo(DBdata, DBdataTran, KReclamo)

            If Reclamo.Chiave <= 0 Then Throw New Exception("er_RecuperaReclamo_" & KReclamo)

            Return InserisciTestataCommenti(DBdata, DBdataTran, Reclamo, Oggetto, UtentiCoinvolti, TipoConversazione, IsInserimentoReclamo)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function
#End Region

End Class
