' Reads and maintains an_enti_flussiedi rows, which link an element code (ELEMENTO) to EDI and NAD
' codes per flow type. It also queues documents in dt_docdainv_flussi and later marks them as
' sent. Most operations come as overloads: one opens its own connection from
' Login.DBAziendaString, one takes a connection and passes Nothing as the transaction, and a
' worker takes a connection plus an optional transaction and runs the SQL. Every query keeps only
' rows whose DITTA is null, empty or equal to Login.Azienda, and whose STATO is null or empty.
' Errors go to Utility.LogRecord and become a return value instead of propagating.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniElementi

#Region "Dati Membro della Classe"

#End Region

#Region "Funzioni per Gestione Flusso Edi"
    ''' <summary>
    ''' Preleva il codice Edi associato all'elemento
    ''' </summary>
    Function PrelevaEdiDaCodiceElemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String) As String
        ' Runs on the caller's connection and returns the CODEDI of the element's row. It returns
        ' "" when no row matches and Nothing when an exception is caught, so callers can tell "no
        ' code" from "lookup failed".
        Try
            Dim ris As String = ""
            Dim strSql As String

            ' Rows with no DITTA are shared by every Login.Azienda value. Rows with a non-empty
            ' STATO are excluded, just as in every other query here.
            strSql = "SELECT CODEDI FROM an_enti_flussiedi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            strSql = strSql + " AND ELEMENTO = ?"

            Dim DbCmd As OdbcCommand = Nothing
            ' The command joins DBdataTran only when one is passed, so the same code works inside
            ' a caller's transaction or on a bare connection.
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSql, DBdata)
            Else
                DbCmd = New OdbcCommand(strSql, DBdata, DBdataTran)
            End If
            ' ODBC parameters are positional, so the AddWithValue order must match the order of
            ' the ? marks (DITTA, then ELEMENTO). Null inputs are bound as "".
            DbCmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            DbCmd.Parameters.AddWithValue("?", If(CodiceElemento, ""))
            Dim DbDat As New OdbcDataAdapter(DbCmd)
            Dim DbDt As New DataTable
            DbDat.Fill(DbDt)

            Dim DbRw As IEnumerator = DbDt.Rows.GetEnumerator

            While DbRw.MoveNext
                ' Each row overwrites ris, so if several rows match, the one the query returns
                ' last wins.
                ris = DbRw.Current("CODEDI")
            End While
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Effettua la modifica del codice Edi 
    ''' </summary>
    Function ModificaCodEdi(ByVal CodEdi As String, ByVal OldEni As String) As Boolean
        ' Standalone wrapper that owns the connection and the transaction. It commits only when
        ' the worker reports success. A False from the worker is turned into an exception so that
        ' the rollback path runs.
        Dim Dbc As New OdbcConnection
        Dim DbT As OdbcTransaction = Nothing
        Try
            Dbc.ConnectionString = Login.DBAziendaString
            Dbc.Open()
            DbT = Dbc.BeginTransaction()
            ' Resolves to the four-argument overload below, which does the UPDATE inside DbT.
            If Not ModificaCodEdi(Dbc, DbT, CodEdi, OldEni) Then
                Throw New Exception("er_ModificaCodEdi_" & CodEdi)
            End If
            DbT.Commit()
            Dbc.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DbT IsNot Nothing Then
                ' The rollback runs before Finally closes the connection, so the pending UPDATE is
                ' discarded rather than left to the driver.
                DbT.Rollback()
            End If
            Return False
        Finally
            ' A State other than 0 (Closed) means the connection is still open after an exception
            ' or early exit, so it is closed here.
            If Dbc.State <> 0 Then Dbc.Close()
        End Try
    End Function


    ''' <summary>
    ''' Effettua la modifica del codice Edi 
    ''' </summary>
    Function ModificaCodEdi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodEdi As String, ByVal OldEni As String) As Boolean
        Dim strSql As String

        Try
            ' The license check comes before any SQL, so nothing is written without a valid
            ' license.
            If Not Login.validLicense Then
                Throw New Exception("er_validLicence")
            End If

            ' Renames the code on every row whose CODEDI equals OldEni and stamps PWDATA, PWUTENTE
            ' and PWPROGRAMMA. Unlike the queries, this WHERE does not filter by DITTA or STATO.
            strSql = "UPDATE an_enti_flussiedi"
            strSql = strSql + " SET PWDATA=CURRENT_TIMESTAMP,"
            strSql = strSql + " PWUTENTE=?,"
            strSql = strSql + " PWPROGRAMMA=?,"
            strSql = strSql + " CODEDI=?"
            strSql = strSql + " WHERE CODEDI=?"

            ' The command is always bound to DBdataTran; the standalone overload supplies one from
            ' BeginTransaction.
            Dim DbCmd As New OdbcCommand(strSql, DBdata, DBdataTran)
            DbCmd.Parameters.AddWithValue("?", If(Login.Utente, ""))
            DbCmd.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            DbCmd.Parameters.AddWithValue("?", If(CodEdi, ""))
            DbCmd.Parameters.AddWithValue("?", If(OldEni, ""))
            ' Zero affected rows still counts as success, so renaming a code that no row uses
            ' returns True.
            Dim n As Integer = DbCmd.ExecuteNonQuery()
            If n < 0 Then
                Throw New Exception("ER_ModificaCodEdi_" & CodEdi)
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Funzioni per gestione delle presenza codici EDI,NAD nel sistema"

    ''' <summary>
    ''' Opens its own connection and delegates with a Nothing transaction. On any error it returns
    ''' True, so a check that cannot run reads as "code already present" and blocks the caller's
    ''' save.
    ''' </summary>
    Function PresenzaCodEdi(ByVal CodiceEdi As String, ByVal CodiceEntitaInModifica As String) As Boolean
        Dim DbC As New OdbcConnection
        Try
            Dim Dbt As OdbcTransaction = Nothing
            Dim ris As Boolean

            DbC.ConnectionString = Login.DBAziendaString
            DbC.Open()
            ris = PresenzaCodEdi(DbC, Dbt, CodiceEdi, CodiceEntitaInModifica)
            DbC.Close()
            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return True
        Finally
            If DbC.State <> 0 Then DbC.Close()
        End Try
    End Function

    ''' <summary>
    ''' Connection-only overload; it forwards Nothing as the transaction and keeps the same
    ''' True-on-error result.
    ''' </summary>
    Function PresenzaCodEdi(ByRef DBdata As OdbcConnection, ByVal CodiceEdi As String, ByVal CodiceEntitaInModifica As String) As Boolean
        Try
            Return PresenzaCodEdi(DBdata, Nothing, CodiceEdi, CodiceEntitaInModifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Effettua la verifica della presenza del codice EDI nel sistema
    ''' </summary>
    Function PresenzaCodEdi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceEdi As String, ByVal CodiceEntitaInModifica As String) As Boolean
        ' Counts rows holding the same CODEDI under a different ELEMENTO, so an element being
        ' edited never collides with its own row. For example, if element A has CODEDI X, then
        ' PresenzaCodEdi("X","A") counts 0 and returns False, while PresenzaCodEdi("X","B") counts
        ' 1 and returns True.
        Try
            Dim ris As Boolean

            Dim strSql As String
            strSql = "SELECT COUNT(*) FROM an_enti_flussiedi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            strSql = strSql + " AND ELEMENTO <> ? AND CODEDI=?"

            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DbCmd = New OdbcCommand(strSql, DBdata, DBdataTran)
            Else
                DbCmd = New OdbcCommand(strSql, DBdata)
            End If
            ' The binding order follows the SQL: DITTA, then the excluded ELEMENTO, then CODEDI.
            DbCmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            DbCmd.Parameters.AddWithValue("?", If(CodiceEntitaInModifica, ""))
            DbCmd.Parameters.AddWithValue("?", If(CodiceEdi, ""))
            ' The Object returned by ExecuteScalar is converted implicitly to Integer. A negative
            ' value falls to the Else branch, whose exception is caught below and yields True.
            Dim ValRis As Integer = DbCmd.ExecuteScalar
            If ValRis = 0 Then
                ris = False
            ElseIf ValRis > 0 Then
                ris = True
            Else
                Throw New Exception("er_FlussiPiuEntitaUguali_CodEdi_" & CodiceEdi)
            End If

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Same wrapper shape as PresenzaCodEdi: it owns the connection, passes no transaction and
    ''' returns True on error.
    ''' </summary>
    Function PresenzaCodNad(ByVal codiceEDI As String, ByVal CodiceNad As String, ByVal CodiceEntitaInModifica As String) As Boolean
        Dim DbC As New OdbcConnection
        Try
            Dim Dbt As OdbcTransaction = Nothing
            Dim ris As Boolean

            DbC.ConnectionString = Login.DBAziendaString
            DbC.Open()
            ris = PresenzaCodNad(DbC, Dbt, codiceEDI, CodiceNad, CodiceEntitaInModifica)
            DbC.Close()
            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return True
        Finally
            If DbC.State <> 0 Then DbC.Close()
        End Try
    End Function

    ''' <summary>
    ''' Connection-only overload; it forwards Nothing as the transaction.
    ''' </summary>
    Function PresenzaCodNad(ByRef DBdata As OdbcConnection, ByVal codiceEDI As String, ByVal CodiceNad As String, ByVal CodiceEntitaInModifica As String) As Boolean
        Try
            Return PresenzaCodNad(DBdata, Nothing, codiceEDI, CodiceNad, CodiceEntitaInModifica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Effettua la verifica della presenza del codice NAD nel sistema.
    ''' laSegnature del metodo è differente rispetto il metodo  "PresenzaCodEdi" perchè anche se si passa da un validatore che richiede cosa sevre fare nel caso di presenza di più elementi non si può applicare la stessa regola anche in questo caso
    ''' </summary>
    Function PresenzaCodNad(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal codiceEDI As String, ByVal CodiceNad As String, ByVal CodiceEntitaInModifica As String) As Boolean
        ' NAD uniqueness is checked only among rows with the same CODEDI on other elements. For
        ' example, if A has (X, N1), checking B with (X, N1) counts 1 and returns True, while
        ' checking B with (Y, N1) counts 0 and returns False.
        Try
            Dim ris As Boolean

            Dim strSql As String
            strSql = "SELECT COUNT(*) FROM an_enti_flussiedi WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            strSql = strSql + " AND CODEDI=? AND ELEMENTO <> ? AND CODNAD=?"

            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DbCmd = New OdbcCommand(strSql, DBdata, DBdataTran)
            Else
                DbCmd = New OdbcCommand(strSql, DBdata)
            End If
            ' The parameter order differs from PresenzaCodEdi (DITTA, CODEDI, ELEMENTO, CODNAD)
            ' because it has to follow this statement's ? order.
            DbCmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            DbCmd.Parameters.AddWithValue("?", If(codiceEDI, ""))
            DbCmd.Parameters.AddWithValue("?", If(CodiceEntitaInModifica, ""))
            DbCmd.Parameters.AddWithValue("?", If(CodiceNad, ""))
            Dim ValRis As Integer = DbCmd.ExecuteScalar

            If ValRis = 0 Then
                ris = False
            ElseIf ValRis > 0 Then
                ris = True
            Else
                Throw New Exception("er_FlussiPiuEntitaUguali_CodNad_" & CodiceNad)
            End If

            Return ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return True
        End Try
    End Function

#End Region

#Region "Funzione di prelievo clienti da Fatturare"

    ''' <summary>
    ''' Opens its own connection and delegates to the worker with a Nothing transaction. Both
    ''' optional flags default to False, and the result is Nothing on error.
    ''' </summary>
    Public Function PrelevaListaClientiSpedizioni(ByVal CodiceElemento As String, _
                                                 ByVal RecuperoIndirizzi As Boolean, _
                                                 ByVal RecuperoContatti As Boolean, _
                                                 ByVal RecuperoParametriFinanziari As Boolean, _
                                                 ByVal RecuperoDichiarazioniEsenzione As Boolean, _
                                                 Optional ByVal RecuperoFlussi As Boolean = False, _
                                                 Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As ArrayList
        Dim DbC As New OdbcConnection
        Try
            Dim ris As ArrayList
            DbC.ConnectionString = Login.DBAziendaString
            DbC.Open()
            ris = PrelevaListaClientiSpedizioni(DbC, Nothing, CodiceElemento, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI)
            DbC.Close()
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbC.State <> 0 Then DbC.Close()
        End Try
    End Function

    ''' <summary>
    ''' Connection-only overload; it forwards Nothing as the transaction.
    ''' </summary>
    Public Function PrelevaListaClientiSpedizioni(ByRef DBdata As OdbcConnection, ByVal CodiceElemento As String, _
                                                 ByVal RecuperoIndirizzi As Boolean, _
                                                 ByVal RecuperoContatti As Boolean, _
                                                 ByVal RecuperoParametriFinanziari As Boolean, _
                                                 ByVal RecuperoDichiarazioniEsenzione As Boolean, _
                                                 Optional ByVal RecuperoFlussi As Boolean = False, _
                                                 Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As ArrayList
        Try
            Return PrelevaListaClientiSpedizioni(DBdata, Nothing, CodiceElemento, RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function PrelevaListaClientiSpedizioni(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceElemento As String, _
                                                 ByVal RecuperoIndirizzi As Boolean, _
                                                 ByVal RecuperoContatti As Boolean, _
                                                 ByVal RecuperoParametriFinanziari As Boolean, _
                                                 ByVal RecuperoDichiarazioniEsenzione As Boolean, _
                                                 Optional ByVal RecuperoFlussi As Boolean = False, _
                                                 Optional ByVal RecuperaEsenzioniCONAI As Boolean = False) As ArrayList
        ' Finds CLIENTE rows whose CLIENTEFATTURAZIONE equals CodiceElemento, then loads each one
        ' through PrelevaAnagraficaElementi with the same Recupero flags. It returns the results
        ' in query order, an empty list when there are no matches, and Nothing on error.
        Try

            Dim Anagr As AnagraficaElementi
            Dim ListaEntiDestinaz As ArrayList = Nothing
            Dim Strsql As String = ""

            Strsql = "SELECT CODICE FROM an_enti WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') "
            Strsql = Strsql + "  AND TIPO='CLIENTE' AND CODICE<>? AND CLIENTEFATTURAZIONE=?"

            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DbCmd = New OdbcCommand(Strsql, DBdata, DBdataTran)
            Else
                DbCmd = New OdbcCommand(Strsql, DBdata)
            End If
            DbCmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            ' CodiceElemento is bound twice, once for CODICE<> and once for CLIENTEFATTURAZIONE=,
            ' so an element that names itself as billing client is left out of its own list.
            DbCmd.Parameters.AddWithValue("?", If(CodiceElemento, ""))
            DbCmd.Parameters.AddWithValue("?", If(CodiceElemento, ""))
            Dim DbDAT As New OdbcDataAdapter(DbCmd)
            Dim DbDT As New DataTable
            DbDAT.Fill(DbDT)

            Dim DbRw As IEnumerator = DbDT.Rows.GetEnumerator

            ListaEntiDestinaz = New ArrayList
            While DbRw.MoveNext

                ' Each load runs on the same connection and transaction, so it sees any
                ' uncommitted changes the caller made in that transaction.
                Anagr = PrelevaAnagraficaElementi(DBdata, DBdataTran, DbRw.Current("CODICE"), RecuperoIndirizzi, RecuperoContatti, RecuperoParametriFinanziari, RecuperoDichiarazioniEsenzione, RecuperoFlussi, RecuperaEsenzioniCONAI)

                ListaEntiDestinaz.Add(Anagr)

            End While
            Return ListaEntiDestinaz
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Funzioni di Determinazione delle Entità per Flussi EDI"

    ''' <summary>
    ''' Opens its own connection and delegates to the worker. It returns "" on error, and the
    ''' Finally block closes the connection on both the success and error paths.
    ''' </summary>
    Function PrelevaListaElementiFlussiEDI(ByVal FindTipoFlusso As String, ByVal FindTipoDoc As String) As String
        Dim DbC As New OdbcConnection
        Try
            Dim ris As String
            DbC.ConnectionString = Login.DBAziendaString
            DbC.Open()
            ris = PrelevaListaElementiFlussiEDI(DbC, Nothing, FindTipoFlusso, FindTipoDoc)
            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        Finally
            If DbC.State <> 0 Then DbC.Close()
        End Try
    End Function

    ''' <summary>
    ''' Connection-only overload; it forwards Nothing as the transaction.
    ''' </summary>
    Function PrelevaListaElementiFlussiEDI(ByRef DBdata As OdbcConnection, ByVal FindTipoFlusso As String, ByVal FindTipoDoc As String) As String
        Try
            Return PrelevaListaElementiFlussiEDI(DBdata, Nothing, FindTipoFlusso, FindTipoDoc)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' FindTipo Doc:
    ''' ordinevendita -> determina la lista delle entita che hanno ricezione ordinevendita e fattutazione elettronica selezionate inclusi tutti i Clienti considerati UNICI 
    ''' ddtvendita ->  determina la lista delle entita che ricevono i Bollini elettronici 
    ''' </summary>
    Function PrelevaListaElementiFlussiEDI(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FindTipoFlusso As String, ByVal FindTipoDoc As String) As String
        ' Returns a comma-separated list of ELEMENTO codes for rows of the given TIPOFLUSSO whose
        ' flag column for FindTipoDoc equals 1. For example, rows "E1 " and "E2" give "E1,E2".
        Try
            Dim Model As String = ""
            Dim Strsql As String = ""

            Strsql = "SELECT ELEMENTO FROM an_enti_flussiedi WHERE (DITTA IS NULL OR DITTA='' OR DITTA = ?) AND (STATO IS NULL OR STATO='')  "
            Strsql = Strsql + " And TIPOFLUSSO =? AND "

            ' Maps FindTipoDoc to one flag column; "ordinevendita" accepts either COOCCL or
            ' COOCCLAS. With any other value no condition is appended, the statement ends in AND,
            ' execution throws, and the catch returns "".
            Select Case FindTipoDoc
                Case "ordinevendita"
                    Strsql = Strsql + " (COOCCL= 1 OR COOCCLAS= 1)"
                Case "ddtvendita"
                    Strsql = Strsql & "  DDTVEN=1 "
                Case "fatturavendita"
                    Strsql = Strsql & "  FTVEN=1 "
                Case "notacredito"
                    Strsql = Strsql & "  NCCL=1 "
                Case "ddttrasporto"
                    Strsql = Strsql + " DDTTRA=1"
            End Select

            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DbCmd = New OdbcCommand(Strsql, DBdata, DBdataTran)
            Else
                DbCmd = New OdbcCommand(Strsql, DBdata)
            End If
            DbCmd.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            DbCmd.Parameters.AddWithValue("?", If(FindTipoFlusso, ""))
            Dim DbDat As New OdbcDataAdapter(DbCmd)
            Dim DbDT As New DataTable
            DbDat.Fill(DbDT)

            Dim DbRw As IEnumerator = DbDT.Rows.GetEnumerator
            Dim myElmDescription As String = ""

            While DbRw.MoveNext
                ' Concatenating with "" turns DBNull into "" before Trim. Every code is followed
                ' by a comma, which is trimmed after the loop.
                Model += (DbRw.Current("ELEMENTO") & "").trim() & ","    'devo inserire la virgola nel modo corretto al fine di inserirla solo tra i modelli e non alla fine
            End While

            ' Strips the trailing comma, so "E1,E2," becomes "E1,E2". With no rows, Model stays
            ' "".
            If Model.Trim.EndsWith(",") Then
                Model = Model.Trim.TrimEnd(",")
            End If

            Return Model
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Logs a second record carrying the method name, Login.ApplicazioneDelTab,
            ' LogLevel.Error and "PWNET", in addition to the exception.
            Utility.LogRecord("PrelevaListaElementiFlussiEDI", Login.ApplicazioneDelTab, TelnoVan.TelnoVan.LogLevel.Error, "PWNET")
            Return ""
        End Try
    End Function

#End Region

#Region "Funzionalità Generica per inserimento Documenti da Inviare"
    ''' <summary>
    ''' Adds one pending row for the document pair KDoc/KDocArch with INVIATO 0 and blank send data.
    ''' The caller supplies the connection and an optional transaction and decides when to commit.
    ''' </summary>
    Function InserisciDocFlussoEDI(ByRef DBData As OdbcConnection, _
                                   ByVal DBDataTran As OdbcTransaction, _
                                   ByVal KDoc As Integer, _
                                   ByVal KDocArch As Integer, _
                                   ByVal TipoFlusso As String, _
                                   ByVal TipoDoc As String) As Boolean
        Try
            Dim DbC As OdbcCommand
            Dim STRSql As String
            Dim Ris As Integer

            'verifico validità Licenza
            If Not Login.validLicense Then
                Throw New Exception("er_validLicence")
            End If

            STRSql = "INSERT INTO dt_docdainv_flussi (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,KDOC,KDOCARCH,INVIATO,DATAORAINVIO,UTENTEINVIO,TIPOFLUSSO,TIPODOC)"
            ' INUSE is 0, USERINUSE and PRGINUSE are empty, and STATO is ''. The three ? marks
            ' take PWUTENTE, PWPROGRAMMA and DITTA in that order. The CHIAVE subquery then takes
            ' the highest CHIAVE plus one, or 1 on an empty table (a highest value of 41 gives
            ' 42).
            STRSql += " VALUES(" & 0 & ",'','',CURRENT_TIMESTAMP,?,?,'',?,"
            '----CHIAVE
            STRSql += "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_docdainv_flussi AS NEWK),"
            ' KDoc and KDocArch are Integers, so they are written as bare numeric literals.
            STRSql += KDoc & ","
            STRSql += KDocArch & ","
            ' INVIATO and DATAORAINVIO start as 0 and UTENTEINVIO as ''; SetInviatoDocFlussoEDI
            ' fills them in later.
            STRSql += "0,"
            STRSql += "0,"
            STRSql += "'',"
            ' Both text values are trimmed and passed through Utility.ValidateString with
            ' MatchType.Database before quoting. A Nothing TipoFlusso or TipoDoc throws at Trim,
            ' and the catch returns False.
            STRSql += "'" & Utility.ValidateString(TipoFlusso.Trim, TelnoVan.TelnoVan.MatchType.Database) & "',"
            STRSql += "'" & Utility.ValidateString(TipoDoc.Trim, TelnoVan.TelnoVan.MatchType.Database) & "'"
            STRSql += ")"

            DbC = Nothing
            If DBDataTran Is Nothing Then
                DbC = New OdbcCommand(STRSql, DBData)
            Else
                DbC = New OdbcCommand(STRSql, DBData, DBDataTran)
            End If
            DbC.Parameters.AddWithValue("?", If(Login.Utente, ""))
            DbC.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            DbC.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            Ris = DbC.ExecuteNonQuery()
            ' An insert that affects no row is raised as an error, so the method returns False.
            If Ris = 0 Then
                Throw New Exception("er_InserisciDocFlussoEDI")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


#End Region

#Region "Funzionalita Generiche per gestione Documenti Inviati"

    ''' <summary>
    ''' Marks the queue row identified by ChiaveRiga as sent. It sets INVIATO=1, the current time
    ''' and the current user, and also resets STATO to '' and rewrites DITTA to Login.Azienda.
    ''' </summary>
    Function SetInviatoDocFlussoEDI(ByRef DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal ChiaveRiga As String) As Boolean
        Try
            Dim DbC As OdbcCommand
            Dim STRSql As String
            Dim Ris As Integer

            'verifico validità Licenza
            If Not Login.validLicense Then
                Throw New Exception("er_validLicence")
            End If

            STRSql = "UPDATE dt_docdainv_flussi SET"
            STRSql += " PWDATA=CURRENT_TIMESTAMP,"
            STRSql += " PWUTENTE=?,"
            STRSql += " PWPROGRAMMA=?,"
            STRSql += " STATO='',"
            STRSql += " DITTA=?,"
            STRSql += " INVIATO=1,"
            ' The send time has minute precision in invariant culture, so seconds are dropped and
            ' two sends within the same minute store the same value.
            STRSql += " DATAORAINVIO='" & DateTime.Now.ToString("yyyy-MM-dd HH:mm", System.Globalization.CultureInfo.InvariantCulture) & "',"
            STRSql += " UTENTEINVIO=?"
            ' Integer.Parse throws on a non-numeric ChiaveRiga, and the catch then returns False
            ' and rolls back the transaction.
            STRSql += " WHERE CHIAVE=" & Integer.Parse(ChiaveRiga)

            DbC = Nothing
            If DBDataTran Is Nothing Then
                DbC = New OdbcCommand(STRSql, DBData)
            Else
                DbC = New OdbcCommand(STRSql, DBData, DBDataTran)
            End If
            ' The four values follow the ? order: PWUTENTE, PWPROGRAMMA, DITTA, UTENTEINVIO.
            ' Login.Utente fills both user columns.
            DbC.Parameters.AddWithValue("?", If(Login.Utente, ""))
            DbC.Parameters.AddWithValue("?", If(Login.ApplicazioneDelTab, ""))
            DbC.Parameters.AddWithValue("?", If(Login.Azienda, ""))
            DbC.Parameters.AddWithValue("?", If(Login.Utente, ""))
            Ris = DbC.ExecuteNonQuery()
            ' No row with that CHIAVE means zero rows updated, and this is reported as an error.
            If Ris = 0 Then
                Throw New Exception("Er_SetInviato_" & ChiaveRiga)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then
                ' Any failure rolls back the caller's transaction here, so after a False result
                ' the caller must neither commit nor keep using DBDataTran.
                DBDataTran.Rollback()
            End If
            Return False
        End Try
    End Function

#End Region

End Class
