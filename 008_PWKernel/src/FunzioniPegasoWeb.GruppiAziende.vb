' Reads and maintains company groups in the an_grupaziende table and company bank accounts in
' an_aziende_bank through ODBC. Most operations come as overloads: the outer one opens a
' connection from Login.DBString and delegates to an overload that takes an open connection and an
' optional transaction, which owns the SQL. Creating a group also creates its admin user and admin
' user group in one transaction, and editing a group's password also changes that admin user's
' password. Errors are not rethrown to callers: each is logged through Utility.LogRecord and
' turned into Nothing, False or an empty string.
Imports TelnoVan.TelnoVan
Imports System.Math
Imports System.Security.Cryptography
Imports System.IO

Partial Public Class FunzioniPegasoWeb

    'variabile di login e utility

#Region "FUNZIONI PER LA GESTIONE DEI GRUPPI AZIENDE"

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a group structure, so the caller must
    ''' already have called MoveNext. A missing column or a failed conversion is logged and gives
    ''' Nothing rather than an exception.
    ''' </summary>
    Private Function RiempiStrutturaGruppoAzienda(ByVal RigheDati As System.Collections.IEnumerator) As StrutturaGruppoAzienda
        Try
            Return New StrutturaGruppoAzienda With {
                .Codice = RigheDati.Current("CODICE"),
                .Descrizione = RigheDati.Current("DESCRIZIONE"),
                .NumSessioni = RigheDati.Current("NUMSESSIONI"),
                .PassWord = RigheDati.Current("PASSWORD"),
                .PassComplex = RigheDati.Current("PASSCOMPLEX"),
                .GGScadPass = RigheDati.Current("GGSCADPASS"),
                .NumTentativiLogin = RigheDati.Current("NUMTENTATIVILOGIN"),
                .DocumentPassword = RigheDati.Current("DOCPASSWORD"),
                .DefLoginAbilitati = RigheDati.Current("DEFLOGINABILITATI")
                }
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a short-lived connection, delegates to the transaction-aware overload with no
    ''' transaction and closes the connection again. Any failure is logged and gives Nothing.
    ''' </summary>
    Public Function RecuperaGruppoAzienda(ByVal CodiceGruppo As String) As StrutturaGruppoAzienda
        Dim DBSys As New Odbc.OdbcConnection

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim ret As StrutturaGruppoAzienda = RecuperaGruppoAzienda(DBSys, Nothing, CodiceGruppo)
            DBSys.Close()
            Return ret
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            ' Runs on every path, so the connection is also closed when an exception skipped the
            ' explicit Close above (a State of 0 is Closed).
            If DBSys.State <> 0 Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection: the query runs outside any transaction and
    ''' the connection is left open for the caller.
    ''' </summary>
    Public Function RecuperaGruppoAzienda(ByRef DBSys As Odbc.OdbcConnection,
                                          ByVal CodiceGruppo As String) As StrutturaGruppoAzienda
        Try
            Return RecuperaGruppoAzienda(DBSys, Nothing, CodiceGruppo)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaGruppoAzienda(ByRef DBSys As Odbc.OdbcConnection,
                                          ByRef DBSysTran As Odbc.OdbcTransaction,
                                          ByVal CodiceGruppo As String) As StrutturaGruppoAzienda
        Dim WHERESQL As String
        Dim SQLCommand As Odbc.OdbcCommand = Nothing
        Dim SQLREAD As Odbc.OdbcDataAdapter
        Dim SQLDataSet As DataTable
        Dim RigheDati As System.Collections.IEnumerator
        Try
            ' The code is made null-safe with + "", trimmed and passed through ValidateString
            ' before it is placed between quotes, because this query embeds the value instead of
            ' using a parameter.
            WHERESQL = "SELECT * FROM an_grupaziende WHERE CODICE = '" + Utility.ValidateString((CodiceGruppo + "").Trim(), MatchType.Literal) + "'"
            ' When a transaction is supplied, the command joins it so the read sees rows written
            ' earlier in the same transaction, as ModificaGruppoAziende does before updating.
            If DBSysTran Is Nothing Then
                SQLCommand = New Odbc.OdbcCommand(WHERESQL, DBSys)
            Else
                SQLCommand = New Odbc.OdbcCommand(WHERESQL, DBSys, DBSysTran)
            End If
            SQLREAD = New Odbc.OdbcDataAdapter(SQLCommand)
            SQLDataSet = New DataTable
            SQLREAD.Fill(SQLDataSet)
            RigheDati = SQLDataSet.Rows.GetEnumerator

            ' Starting from an empty structure means an unknown code gives an empty object, not
            ' Nothing, and Nothing signals an error. If several rows match, the last one read
            ' wins.
            Dim RetStat As New StrutturaGruppoAzienda
            While RigheDati.MoveNext
                RetStat = RiempiStrutturaGruppoAzienda(RigheDati)
            End While
            Return RetStat
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates the group row, an admin user and an admin user group on one connection and one
    ''' transaction, so either all three are committed or the rollback in the catch undoes all of
    ''' them. The shared Utility object is first rebuilt from the Login passed in.
    ''' </summary>
    Public Function InserisciGruppoAziende(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal Gruppo As StrutturaGruppoAzienda) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)
        Dim DBSys As New Odbc.OdbcConnection
        Dim DBSysTran As Odbc.OdbcTransaction = Nothing

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction()

            Dim KCODE As String
            Dim SQLSTRING As String
            Dim SQLCommand As Odbc.OdbcCommand

            'inserimento dei dati
            SQLSTRING = "INSERT INTO an_grupaziende (CODICE,DESCRIZIONE,STATO,PASSWORD,NUMSESSIONI,PASSCOMPLEX,GGSCADPASS,USAWINAUTH,DEFLOGINABILITATI"
            ' The four free-text values go in as ? placeholders, while the enum-valued settings
            ' are written inline as integers. STATO starts empty, the value that
            ' RipristinaGruppoAziende restores, and USAWINAUTH starts at 0.
            SQLSTRING = SQLSTRING + ") VALUES ("
            SQLSTRING = SQLSTRING + "?,"
            SQLSTRING = SQLSTRING + "?,"
            SQLSTRING = SQLSTRING + "'',"
            SQLSTRING = SQLSTRING + "?,"
            SQLSTRING = SQLSTRING + "?,"
            SQLSTRING = SQLSTRING + CStr(CInt(Gruppo.PassComplex)) + ","
            SQLSTRING = SQLSTRING + CStr(CInt(Gruppo.GGScadPass)) + ","
            SQLSTRING = SQLSTRING + "0,"
            SQLSTRING = SQLSTRING + CStr(CInt(Gruppo.DefLoginAbilitati))
            SQLSTRING = SQLSTRING + ")"
            SQLCommand = New Odbc.OdbcCommand(SQLSTRING, DBSys, DBSysTran)
            ' ODBC binds parameters by position, not by name, so these four calls must stay in the
            ' same order as the ? markers: CODICE, DESCRIZIONE, PASSWORD, NUMSESSIONI.
            SQLCommand.Parameters.AddWithValue("CODICE", Gruppo.Codice + "")
            SQLCommand.Parameters.AddWithValue("DESCRIZIONE", Gruppo.Descrizione + "")
            SQLCommand.Parameters.AddWithValue("PASSWORD", Gruppo.PassWord + "")
            SQLCommand.Parameters.AddWithValue("NUMSESSIONI", Gruppo.NumSessioni + "")
            ' Zero affected rows is turned into an exception so that the catch rolls back the
            ' transaction.
            If Not SQLCommand.ExecuteNonQuery > 0 Then
                Throw (New Exception("Impossibile inserire gruppo"))
            End If

            'creo l'utente admin per il gruppo di aziende
            KCODE = InserisciUtente(DBSys, DBSysTran, "", "", "admin_" + Gruppo.Codice, "admin_" + Gruppo.Codice, Gruppo.PassWord, "Admin", Gruppo.Codice, "", "IT", "", "",
                                    False, False, ScadenzaPwd.Default, CInt(System.DateTime.Now.ToString("yyyyMMdd")), 0, "", TipologiaUtente.Normale, "",
                                    Complessita.Scarsa, "#72184F", TipologiaLogin.DefaultGruppoAziende)
            ' An empty returned user code counts as failure and aborts the whole insert.
            If (KCODE + "").Trim = "" Then
                Throw New Exception("Impossibile creare utente per il gruppo di aziende")
            End If

            'creo i gruppi utenti per il gruppo di aziende
            Dim StrGruppo As New StrutturaGruppo
            ' The admin user group reuses the admin user's name, and its empty GruppoAziende makes
            ' it public.
            StrGruppo.Codice = "admin_" + Gruppo.Codice
            StrGruppo.Descrizione = "admin_" + Gruppo.Codice
            StrGruppo.GruppoAziende = "" '(PUBBLICO)
            StrGruppo.EMail = ""
            ' The same connection and transaction are passed down so the user group is committed
            ' or rolled back together with the company group and the admin user.
            If Not InserisciGruppo(Login, DBSys, DBSysTran, StrGruppo) Then
                Throw New Exception("Impossibile creare gruppi utenti per il gruppo di aziende")
            End If

            'committ della connessione
            DBSysTran.Commit()

            DBSys.Close()
            Return True
        Catch Ex As Exception
            ' The transaction is Nothing only when the failure happened before BeginTransaction,
            ' for example in Open, and then there is nothing to roll back.
            If Not (DBSysTran Is Nothing) Then
                DBSysTran.Rollback()
            End If
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBSys.State <> 0 Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction and reads the current group inside that
    ''' transaction, only to carry its DefLoginAbilitati value into the update unchanged, because
    ''' this overload takes no value for it. If that read fails and returns Nothing, the field
    ''' access throws and the catch rolls back.
    ''' </summary>
    Public Function ModificaGruppoAziende(ByVal CodiceGruppo As String,
                                   ByVal NumeroSessioni As Integer,
                                   ByVal DescrizioneGruppo As String,
                                   ByVal PasswordGruppo As String,
                                   ByVal PassComplex As Complessita,
                                   ByVal GGScadPass As ScadenzaPwd,
                                   ByVal NumTentativiLogin As Integer) As Boolean
        Dim DBSys As New Odbc.OdbcConnection
        Dim DBSysTran As Odbc.OdbcTransaction = Nothing

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBSysTran = DBSys.BeginTransaction()

            Dim GruppoAttuale As StrutturaGruppoAzienda = RecuperaGruppoAzienda(DBSys, DBSysTran, CodiceGruppo)
            Dim ret As Boolean = ModificaGruppoAziende(DBSys, DBSysTran, CodiceGruppo, NumeroSessioni,
                                    DescrizioneGruppo, PasswordGruppo, PassComplex, GGScadPass, NumTentativiLogin, CType(GruppoAttuale.DefLoginAbilitati, TipologiaLogin))
            ' A False result from the inner overload becomes an exception here so the catch rolls
            ' back, including any admin password change already made.
            If Not ret Then Throw (New Exception("Impossibile modificare gruppo aziende"))

            'committ della connessione
            DBSysTran.Commit()

            DBSys.Close()
            Return ret
        Catch Ex As Exception
            If Not (DBSysTran Is Nothing) Then
                DBSysTran.Rollback()
            End If
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        Finally
            If DBSys.State <> 0 Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' Does the update inside the caller's transaction and never commits or rolls back: the caller
    ''' owns the transaction. It returns False after logging any failure.
    ''' </summary>
    Public Function ModificaGruppoAziende(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction,
                                   ByVal CodiceGruppo As String,
                                   ByVal NumeroSessioni As Integer,
                                   ByVal DescrizioneGruppo As String,
                                   ByVal PasswordGruppo As String,
                                   ByVal PassComplex As Complessita,
                                   ByVal GGScadPass As ScadenzaPwd,
                                   ByVal NumTentativiLogin As Integer,
                                   ByVal DefLoginAbilitati As TelnoVan.TelnoVan.TipologiaLogin) As Boolean
        Try
            'aggiorno il gruppo
            Dim SQLSTRING As String
            SQLSTRING = "UPDATE an_grupaziende SET "
            ' Numbers and enum values are written inline, and text values go through placeholders.
            SQLSTRING = SQLSTRING + " NUMSESSIONI=" + CStr(NumeroSessioni) + ","
            SQLSTRING = SQLSTRING + " DESCRIZIONE=?,"
            ' A blank or whitespace-only password keeps the stored one. The SET clause and its
            ' parameter are skipped under the same test, so the count of ? markers and parameters
            ' stays equal.
            If (PasswordGruppo + "").Trim <> "" Then
                SQLSTRING = SQLSTRING + " PASSWORD=?,"
            End If
            SQLSTRING = SQLSTRING + " PASSCOMPLEX=" + CStr(CInt(PassComplex)) + ","
            SQLSTRING = SQLSTRING + " GGSCADPASS=" + CStr(CInt(GGScadPass)) + ","
            ' Negative attempt counts are clamped to zero, so -3 is stored as 0 while 5 stays 5.
            SQLSTRING = SQLSTRING + " NUMTENTATIVILOGIN=" + CStr(Max(NumTentativiLogin, 0)) + ","
            SQLSTRING = SQLSTRING + " DEFLOGINABILITATI=" + CStr(CInt(DefLoginAbilitati))
            SQLSTRING = SQLSTRING + " WHERE CODICE=?"
            Dim SQLCommand As New Odbc.OdbcCommand(SQLSTRING, DBsys, DBsysTran)
            ' Parameter order must follow the markers: DESCRIZIONE, then PASSWORD when present,
            ' then CODICE.
            SQLCommand.Parameters.AddWithValue("DESCRIZIONE", DescrizioneGruppo + "")
            If (PasswordGruppo + "").Trim <> "" Then
                SQLCommand.Parameters.AddWithValue("PASSWORD", PasswordGruppo)
            End If
            SQLCommand.Parameters.AddWithValue("CODICE", CodiceGruppo + "")
            ' No updated row, for example an unknown group code, is treated as failure.
            If SQLCommand.ExecuteNonQuery <= 0 Then
                Throw (New Exception("Impossibile modificare gruppo"))
            End If

            'modifico la password dell'admin dell gruppo se ho inserito qualcosa di nuovo
            If (PasswordGruppo + "").Trim <> "" Then
                ' Keeps the group's admin user, "admin_" plus the group code, on the same password
                ' as the group, in the same transaction.
                If Not (ModificaPasswordUtente(DBsys, DBsysTran, "admin_" + CodiceGruppo, PasswordGruppo, "", System.DateTime.MinValue)) Then
                    Throw (New Exception("Impossibile modificare admin gruppo"))
                End If
            End If

            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancels the group softly by setting STATO to "A" instead of deleting the row. It succeeds
    ''' only when SetFlag reports exactly one changed row, so a missing code or duplicate codes both
    ''' count as failure.
    ''' </summary>
    Public Function AnnullaGruppoAziende(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin,
                                         ByVal CodiceGruppo As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            Dim ListaWhere As New Specialized.StringCollection
            ' The WHERE condition is passed to SetFlag as finished SQL text, so the code is run
            ' through ValidateString before it is quoted.
            ListaWhere.Add("CODICE='" + Utility.ValidateString(CodiceGruppo + "", MatchType.Literal) + "'")
            If Utility.SetFlag(Login.DBString, "an_grupaziende", "A", "STATO", ListaWhere) <> 1 Then Throw (New Exception("Impossibile eliminare gruppo"))

            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Undoes AnnullaGruppoAziende by setting STATO back to empty, the value new groups are
    ''' inserted with. Like the cancel, it requires exactly one changed row.
    ''' </summary>
    Public Function RipristinaGruppoAziende(ByVal Login As TelnoVan.TelnoVan.StrutturaLogin, ByVal CodiceGruppoAziende As String) As Boolean
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            Dim ListaWhere As New Specialized.StringCollection
            ListaWhere.Add("CODICE='" + Utility.ValidateString(CodiceGruppoAziende + "", MatchType.Literal) + "'")
            If Utility.SetFlag(Login.DBString, "an_grupaziende", "", "STATO", ListaWhere) <> 1 Then Throw (New Exception("Impossibile ripristinare gruppo"))

            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection, gets a colour from the transaction-aware overload and treats an empty
    ''' result as an error. The logged message carries the user code, and the caller gets an empty
    ''' string.
    ''' </summary>
    Public Function GeneraNuovoColorePerUtente(ByVal CodUtente As String) As String
        Dim DBSys As New Odbc.OdbcConnection
        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()

            Dim Ret As String = GeneraNuovoColorePerUtente(DBSys, Nothing, CodUtente)
            If ((Ret + "").Trim = "") Then Throw (New Exception("er_GeneraNuovoColorePerUtente_" + CodUtente))

            DBSys.Close()
            Return Ret
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return ""
        Finally
            If DBSys.State <> 0 Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection: no transaction is used and the connection
    ''' is left open.
    ''' </summary>
    Public Function GeneraNuovoColorePerUtente(ByRef DBSys As Odbc.OdbcConnection,
                                               ByVal CodUtente As String) As String
        Try
            Return GeneraNuovoColorePerUtente(DBSys, Nothing, CodUtente)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Picks a display colour for a user. One specific user code always gets its own fixed colour,
    ''' and any code containing "admin_" or "admetm" gets the fixed colour given to group admins.
    ''' Every other code gets a random colour that no row of an_utenti uses yet. Any error gives an
    ''' empty string.
    ''' </summary>
    Public Function GeneraNuovoColorePerUtente(ByRef DBSys As Odbc.OdbcConnection,
                                               ByRef DBSysTran As Odbc.OdbcTransaction,
                                               ByVal CodUtente As String) As String
        Try
            Dim WHERESQL As String = ""
            Dim SQLCommand As Odbc.OdbcCommand = Nothing

            'CALCOLA IL COLORE PER L'UTENTE E SE GIà ESISTE PER UN ALTRO UTENTE RICALCOLA
            Dim ColoreRandom As String = ""
            If (CodUtente + "").Trim = "jalvevio" Then
                ColoreRandom = "#163DAA"
            ElseIf (CodUtente + "").IndexOf("admin_") <> -1 OrElse (CodUtente + "").IndexOf("admetm") <> -1 Then
                ColoreRandom = "#72184F"
            Else
                Do
                    ' An empty colour from the generator is thrown at once, which stops the loop
                    ' from repeating forever.
                    ColoreRandom = Utility.GenerateRandomHEXColor(True)
                    If (ColoreRandom + "").Trim() = "" Then
                        'uscita di sicurezza aggiunta per evitare il loop infinito
                        Throw New Exception("er_GenerateRandomHEXColor")
                    End If
                    If (ColoreRandom + "").Trim = "#ffffff" Then
                        'il bianco viene scartato
                    Else
                        'controllo se esiste il codice
                        WHERESQL = "SELECT COUNT(*) FROM an_utenti WHERE COLORE = '" + ColoreRandom + "'"
                        SQLCommand = New Odbc.OdbcCommand(WHERESQL, DBSys, DBSysTran)
                    End If
                    'andrà in loop se esiste il colore
                Loop Until SQLCommand.ExecuteScalar = 0
            End If

            Return ColoreRandom
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return ""
        End Try
    End Function

#End Region

#Region "FUNZIONI PER LA GESTIONE delle banche AZIENDA"

    ''' <summary>
    ''' Copies the current record of the reader into a bank structure, column by column. A missing
    ''' column or a failed conversion is logged and gives Nothing for that record.
    ''' </summary>
    Private Function RiempiStrutturaBancaAzienda(ByRef DBRead As IDataReader) As StrutturaBancaAzienda
        Try
            Return New StrutturaBancaAzienda With {
                .CodiceAzienda = DBRead("CODICEAZIENDA"),
                .CodiceBanca = DBRead("CODICEBANCA"),
                .Iban = DBRead("IBAN"),
                .Sia = DBRead("SIA"),
                .Descrizione = DBRead("DESCRIZIONE"),
                .Localita = DBRead("LOCALITA"),
                .Indirizzo = DBRead("INDIRIZZO"),
                .Civico = DBRead("CIVICO"),
                .Cap = DBRead("CAP"),
                .Provincia = DBRead("PROVINCIA"),
                .Nazione = DBRead("NAZIONE"),
                .Telefono = DBRead("TELEFONO"),
                .Fax = DBRead("FAX"),
                .Cellulare = DBRead("CELLULARE"),
                .Email = DBRead("EMAIL"),
                .Nota = DBRead("NOTA"),
                .Bic = DBRead("BIC"),
                .ContoCorrente = DBRead("CONTOCORRENTE"),
                .ContoCoge = DBRead("CONTOCOGE"),
                .Riferimento = DBRead("RIFERIMENTO"),
                .ContoRiba = DBRead("CONTORIBA"),
                .PortafoglioRiba = DBRead("PORTAFOGLIORIBA"),
                .ContoRibaAnticipi = DBRead("CONTORIBAANTICIPI"),
                .Predefinito = DBRead("PREDEFINITO"),
                .GGAccreditoRiba = DBRead("GGACCREDITORIBA"),
                .AutoEsitoEffetti = DBRead("AUTOESITOEFFETTI"),
                .CUC = DBRead("CUC"),
                .AutoPagaSepa = DBRead("AUTOPAGASEPA"),
                .RaggruppaPagaRiba = DBRead("PAGRIBARAGGR"),
                .RaggruppaPagaSepa = DBRead("PAGSEPARAGGR"),
                .ContoAccreditoRiba = DBRead("CONTOACCREDITORIBA"),
                .ContoAccreditoRibaAnticipi = DBRead("CONTOACCREDITORIBAANTICIPI"),
                .ContoAnticipoBon = DBRead("CONTOANTICIPOBON"),
                .ContoTransAntBon = DBRead("CONTOTRANSANTBON"),
                .PercAntBon = DBRead("PERCANTBON"),
                .RaggrAccAntBon = DBRead("RAGGRACCANTBON")
                }
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, lists the banks without a transaction and closes the connection.
    ''' Any failure is logged and gives Nothing, not an empty list.
    ''' </summary>
    Public Function recuperaListaBancheAzienda() As ArrayList
        Dim DBSys As New Odbc.OdbcConnection

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim ret As ArrayList = recuperaListaBancheAzienda(DBSys, Nothing)
            DBSys.Close()
            Return ret
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> 0 Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection: no transaction is used and the connection
    ''' is left open.
    ''' </summary>
    Public Function recuperaListaBancheAzienda(ByRef DBsys As Odbc.OdbcConnection) As ArrayList
        Try
            Return recuperaListaBancheAzienda(DBsys, Nothing)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the bank accounts of the company in Login.Azienda, keeping only rows whose STATO is
    ''' NULL or empty. A company with no banks gives an empty list, and an error gives Nothing.
    ''' </summary>
    Public Function recuperaListaBancheAzienda(ByRef DBsys As Odbc.OdbcConnection, ByRef DBsysTran As Odbc.OdbcTransaction) As ArrayList
        Try
            'preparo la query
            Dim ListaBancheAzienda As New ArrayList
            Dim SQLSTRING As String = "SELECT * FROM an_aziende_bank WHERE CODICEAZIENDA=? AND (STATO IS NULL OR STATO='')"
            Dim SQLCommand As New Odbc.OdbcCommand(SQLSTRING, DBsys)
            ' The command is rebuilt with the transaction when one is supplied, so the read runs
            ' inside the caller's transaction.
            If Not DBsysTran Is Nothing Then SQLCommand = New Odbc.OdbcCommand(SQLSTRING, DBsys, DBsysTran)
            SQLCommand.Parameters.AddWithValue("CODICEAZIENDA", Login.Azienda + "")
            ' All rows are first loaded into a DataTable, and the reader then walks that table in
            ' memory, so the ODBC connection is no longer busy while the structures are built.
            Dim SQLDataReader As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(SQLCommand)
            Dim SQLDataSet As New DataTable
            SQLDataReader.Fill(SQLDataSet)
            Dim DBRead As IDataReader = SQLDataSet.CreateDataReader

            While DBRead.Read
                'creao la entity e la aggiungo alla lista
                Dim Banca As StrutturaBancaAzienda = RiempiStrutturaBancaAzienda(DBRead)
                ListaBancheAzienda.Add(Banca)
            End While
            DBRead.Close()

            Return ListaBancheAzienda
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, looks up one bank of the company and closes the connection.
    ''' FiltraStato is passed on unchanged with its default of True, and any failure is logged and
    ''' gives Nothing.
    ''' </summary>
    Public Function RecuperaBancaAzienda(ByVal CodiceBanca As String, Optional ByVal FiltraStato As Boolean = True) As StrutturaBancaAzienda
        Dim DBSys As New Odbc.OdbcConnection

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            Dim ret As StrutturaBancaAzienda = RecuperaBancaAzienda(DBSys, Nothing, CodiceBanca, FiltraStato)
            DBSys.Close()
            Return ret
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        Finally
            If DBSys.State <> 0 Then DBSys.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection: it passes no transaction and the same
    ''' FiltraStato, and leaves the connection open.
    ''' </summary>
    Public Function RecuperaBancaAzienda(ByRef DBsys As Odbc.OdbcConnection,
                                         ByVal CodiceBanca As String,
                                         Optional ByVal FiltraStato As Boolean = True) As StrutturaBancaAzienda
        Try
            Return RecuperaBancaAzienda(DBsys, Nothing, CodiceBanca, FiltraStato)
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
