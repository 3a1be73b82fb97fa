' Builds payment reminders and RiBa bank lists for due dates, along with the level lookups and
' updates they rely on. Each operation comes as a pair: one overload opens its own ODBC
' connections and transactions, calls the overload that takes connections, and then commits or
' rolls back depending on the Boolean or key it gets back. The inner overload does the work and
' never commits. A reminder takes a comma-separated list of due-date keys, derives a header level
' from their current levels, archives the PDF, writes a header and one row per due date, raises
' each due date's level and queues the document for sending. Failures are logged with
' Utility.LogRecord and returned as False, 0 or Nothing rather than rethrown.
Imports TelnoVan
Imports System.IO
Imports TelnoVan.FileManagement
Imports TelnoVan.PWPasswordManager

Imports PWKernel.FunzioniGenerazioneDocumenti
Imports PWKernel.FunzioniDocumentale
Imports PWKernel.FunzioniCheckBox
Imports Siberix.ReportWriter

Partial Public Class FunzioniScadenziari
    ''' <summary>
    ''' Generazione del sollecito data la lista delle scadenze
    ''' </summary>
    ''' <param name="IndirizzoFile">Indirizzo del file</param>
    ''' <param name="Intestatario">Intestatario della scadenza</param>
    ''' <param name="ElencoScadenze">Elenco delle scadenze</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerazioneSollecito(ByVal IndirizzoFile As String, ByVal Intestatario As String, ByVal ElencoScadenze As String) As Boolean
        ' Three connections are opened: system, company data and archive. The last two each get a
        ' transaction that the inner overload writes under but never commits, so the reminder's
        ' records and its archived file are kept or discarded together.
        Dim DBsys As New Odbc.OdbcConnection
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing
        Try
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            ' A False from the inner overload is turned into an exception so that the catch block
            ' rolls back both transactions.
            If Me.GenerazioneSollecito(DBsys, DBdata, DBdataTran, DBArchivio, DBArchivioTran, IndirizzoFile, Intestatario, ElencoScadenze) = False Then Throw New Exception("er_GenerazioneSollecito")

            DBdataTran.Commit()
            ' Clearing the reference right after the data commit keeps the catch block from
            ' rolling back an already committed transaction if the archive commit then fails.
            DBdataTran = Nothing
            DBArchivioTran.Commit()

            DBdata.Close()
            DBsys.Close()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            ' The Finally block closes whatever is still open on failure paths; on success the
            ' connections are already closed and these checks do nothing.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If DBsys.State <> ConnectionState.Closed Then DBsys.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function
    ''' <summary>
    ''' Generazione del sollecito data la lista delle scadenze
    ''' </summary>
    ''' <param name="IndirizzoFile">Indirizzo del file</param>
    ''' <param name="Intestatario">Intestatario della scadenza</param>
    ''' <param name="ElencoScadenze">Elenco delle scadenze</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerazioneSollecito(ByRef DBsys As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, ByVal IndirizzoFile As String, ByVal Intestatario As String, ByVal ElencoScadenze As String) As Boolean
        ' Everything here runs under the caller's two transactions and nothing is committed, so
        ' any failure is logged and returned as False for the caller to roll back.
        Try
            'CREAZIONE DEL SOLLECITO
            Dim ChiaveSollecito As Integer = 1

            ' The next header key is MAX(CHIAVE)+1, so with keys up to 41 it becomes 42. On an
            ' empty table MAX yields NULL, which concatenated with an empty string gives an empty
            ' string, so the key stays 1.
            Dim ElencoSql As String = "SELECT MAX(CHIAVE) FROM dt_scad_solp"
            Dim ComandoSql As New Odbc.OdbcCommand(ElencoSql, DBdata, DBdataTran)

            Dim ConoscoChiave As String = CStr(ComandoSql.ExecuteScalar & "")
            If ConoscoChiave <> "" Then
                ChiaveSollecito = Integer.Parse(ConoscoChiave) + 1
            End If

            Dim Documentale As New FunzioniDocumentale(Login)

            Dim BLiv As Integer
            Dim MaxLiv As Integer
            ' Each list entry must be an integer key, because a non-numeric entry makes CInt throw
            ' and the whole reminder fails. MaxLiv starts at 0, so after the loop it holds the
            ' highest current level, and a due date whose level cannot be read counts as 0.
            For Each k As String In ElencoScadenze.Split(CChar(","))
                BLiv = Me.RecuperaLivelloSollecitoScadenza(DBdata, DBdataTran, CInt(k))

                If BLiv > MaxLiv Then MaxLiv = BLiv
            Next

            ' The new reminder level is one above the highest current level of the listed due
            ' dates. Levels {0,2,1} give 3; if all are 0 the header level is 1.
            If MaxLiv > 0 Then
                MaxLiv = MaxLiv + 1
            Else
                MaxLiv = 1
            End If

            'CONTROLLO L'ESISTENZA DEL TIPO DI DOCUMENTO SOL_ + IL LIVELLO DEL SOLLECITO
            ElencoSql = "SELECT CODICE FROM an_tipidoc WHERE CODICE LIKE 'SOL_" & MaxLiv.ToString.PadLeft(2, "0").Substring(0, 2) & "'"

            ' The document type is SOL_ followed by the level padded to two digits, so level 3
            ' looks for SOL_03. A level of 100 or more keeps only its first two digits, so 123
            ' gives SOL_12.
            ComandoSql = New Odbc.OdbcCommand(ElencoSql, DBdata, DBdataTran)

            ' When no matching type exists in an_tipidoc, the generic SOLLECITO type is used
            ' instead.
            Dim TipoDoc As String = "SOLLECITO"
            If (ComandoSql.ExecuteScalar & "") <> "" Then
                TipoDoc = "SOL_" & MaxLiv.ToString.PadLeft(2, "0").Substring(0, 2)
            End If

            ' File name and description both embed the debtor and today's date; the description is
            ' cut to 50 characters, so a long debtor code can push the date out of it.
            Dim NomeFileSollecito As String = "SOLL_" & Intestatario & "_" & DateTime.Now.ToString("yyyyMMdd") & ".pdf"
            Dim DescrizioneSollecito As String = "Sollecito pag. " & ChiaveSollecito & " - cli. " & Intestatario & " del " & DateTime.Now.ToString("dd/MM/yyyy")
            If DescrizioneSollecito.Length > 50 Then DescrizioneSollecito = DescrizioneSollecito.Substring(0, 50)

            ' The archive save writes under both transactions and returns the new document key, or
            ' zero or less on failure; the header key is passed in several of its reference
            ' arguments.
            Dim ChiaveDocumentoSollecito As Integer = Documentale.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Utility.ValidateString(NomeFileSollecito, TelnoVan.TelnoVan.MatchType.SystemObject), _
                                                                            IndirizzoFile, ChiaveSollecito, DescrizioneSollecito, TipoDoc, ChiaveSollecito, "SOLLECITO", ChiaveSollecito, Login.Utente, 0, "pdf", Integer.Parse(DateTime.Now.ToString("yyyyMMdd")), FunzioniDocumentale.TipoPercorso.PWArchivio, 0, Intestatario, 0)
            If ChiaveDocumentoSollecito <= 0 Then Throw New Exception("er_SalvaFile")

            ' Search filters for the new document are set with only the debtor filled in; every
            ' other filter is passed empty or zero.
            If Documentale.SettaFiltriRicercaDocumento(DBdata, DBdataTran, ChiaveDocumentoSollecito, Intestatario, "", 0, "", "", "", "", "", "", "", "", "", "", 0, "", 0D, Nothing) = False Then Throw New Exception("er_SettaFiltriRicercaDocumento")

            ' The header row stores today's date as yyyyMMdd, the archived document key and the
            ' derived level MaxLiv. An insert that affects no rows counts as failure.
            ElencoSql = "INSERT INTO dt_scad_solp (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CHIAVE,DATA,CHIAVEDOCUMENTO,LIVELLO) VALUES"
            ElencoSql += "('','" & Login.Azienda & "',0,'','','','',"
            ElencoSql += ChiaveSollecito & ",'" & DateTime.Now.ToString("yyyyMMdd") & "'," & ChiaveDocumentoSollecito & "," & MaxLiv & ")"

            ComandoSql = New Odbc.OdbcCommand(ElencoSql, DBdata, DBdataTran)
            If ComandoSql.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciSollecito_Dati")

            'RECUPERO LE SCADENZE DEL SOLLECITO
            Dim ChiaveSollecito_Str As String = ChiaveSollecito.ToString
            Dim ListaScadenze() As String = ElencoScadenze.Split(CChar(","))

            ' From here on, ChiaveSollecito holds row keys, computed the same MAX+1 way on
            ' dt_scad_solp_rows and incremented once per inserted row. The header key survives
            ' only in ChiaveSollecito_Str, which every row must reference.
            ChiaveSollecito = 1
            ElencoSql = "SELECT MAX(CHIAVE) FROM dt_scad_solp_rows"
            ComandoSql = New Odbc.OdbcCommand(ElencoSql, DBdata, DBdataTran)
            ConoscoChiave = CStr(ComandoSql.ExecuteScalar & "")
            If ConoscoChiave <> "" Then
                ChiaveSollecito = Integer.Parse(ConoscoChiave) + 1
            End If

            ' Each due date gets one row linking it to the header. For keys 7,9 with next row key
            ' 15, rows 15 and 16 are written, both pointing at the same header.
            For Each k As String In ListaScadenze
                ElencoSql = "INSERT INTO dt_scad_solp_rows (STATO,DITTA,INUSE,USERINUSE,PRGINUSE,PWUTENTE,PWPROGRAMMA,CHIAVE,CHIAVESCADENZA,CHIAVESOLLECITO) VALUES"
                ElencoSql += "('','" & Login.Azienda & "',0,'','','','',"
                ElencoSql += ChiaveSollecito & "," & CInt(k) & "," & ChiaveSollecito_Str & ")"
                ComandoSql = New Odbc.OdbcCommand(ElencoSql, DBdata, DBdataTran)
                If ComandoSql.ExecuteNonQuery <= 0 Then Throw New Exception("er_InserisciSollecito_Dati")
                ChiaveSollecito = ChiaveSollecito + 1

                'aggiorna la scadenza con il sollecito pagato
                Dim BLivello As Integer = Me.RecuperaLivelloSollecitoScadenza(DBdata, DBdataTran, CInt(k))
                ' Each due date's own level goes up by one rather than being set to the header
                ' level, so current levels 0,2,1 become 1,3,2 while the header records 3. The
                ' level is reread here, so a key listed twice gets two rows and is raised twice.
                BLivello = BLivello + 1
                If Me.AggiornaLivelloSollecitoScadenza(DBdata, DBdataTran, CInt(k), BLivello) = False Then Throw New Exception("er_AggiornaLivelloSollecitoScadenza_" & k)
            Next

            'Inserimento in area di transito
            Dim Invio As New FunzioniInvioDocumenti(Login)
            ' Queuing the document in the transit area is the last step, so it happens only after
            ' the header, rows and level updates have all succeeded.
            If Invio.InserisciInDocumentiInAreaDiTransito(DBdata, DBdataTran, ChiaveDocumentoSollecito) = False Then Throw New Exception("er_InserisciInDocumentiInAreaDiTransito")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la listadei solleciti legati ad una scadenza
    ''' </summary>
    ''' <param name="ChiaveScadenza">Chiave della scadenza</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaSollecitiScadenza(ByVal ChiaveScadenza As Integer) As DataTable
        ' Uses a plain connection without a transaction because it only reads; returns Nothing if
        ' the connection or query fails.
        Dim DBdata As New Odbc.OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim Tabella As DataTable = Me.RecuperaSollecitiScadenza(DBdata, ChiaveScadenza)

            DBdata.Close()
            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la listadei solleciti legati ad una scadenza
    ''' </summary>
    ''' <param name="ChiaveScadenza">Chiave della scadenza</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaSollecitiScadenza(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveScadenza As Integer) As DataTable
        Try
            ' Each reminder row of the due date is joined to its header so the result carries the
            ' header's level, date and document key, highest level first. Thanks to the LEFT JOIN,
            ' a row whose header is missing still appears, with empty header columns.
            Dim ElencoSql As String = "SELECT * FROM dt_scad_solp_rows "
            ElencoSql += "LEFT JOIN dt_scad_solp on CHIAVESOLLECITO = dt_scad_solp.CHIAVE "
            ElencoSql += "WHERE CHIAVESCADENZA = " & ChiaveScadenza
            ElencoSql += " ORDER BY LIVELLO DESC"

            Dim ComandoSql As New Odbc.OdbcCommand(ElencoSql, DBdata)
            Dim OdbcDA As New Odbc.OdbcDataAdapter(ComandoSql)
            Dim Tabella As New DataTable

            OdbcDA.Fill(Tabella)

            Return Tabella
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce l'ultima sollecitazione della scadenza
    ''' </summary>
    ''' <param name="ChiaveScadenza">Chiave della scadenza</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaLivelloSollecitoScadenza(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveScadenza As Integer) As Integer
        Try
            ' Delegates with no transaction, so the inner overload builds its command on the bare
            ' connection.
            Return Me.RecuperaLivelloSollecitoScadenza(DBdata, Nothing, ChiaveScadenza)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Restituisce l'ultima sollecitazione della scadenza
    ''' </summary>
    ''' <param name="ChiaveScadenza">Chiave della scadenza</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaLivelloSollecitoScadenza(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveScadenza As Integer) As Integer
        Try
            Dim LivelloSollecito As Integer = 0
            ' Reads the level stored on the due date itself. A missing row or a NULL level yields
            ' 0, and so does any error, so callers cannot tell a failure from level 0.
            Dim ElencoSql As String = "SELECT LIVELLO FROM dt_scad WHERE CHIAVE = " & ChiaveScadenza
            Dim ComandoSql As Odbc.OdbcCommand = Nothing

            ' The command is bound to the transaction only when one is given, which lets the same
            ' body serve both the transactional and the plain overload.
            If DBdataTran Is Nothing Then
                ComandoSql = New Odbc.OdbcCommand(ElencoSql, DBdata)
            Else
                ComandoSql = New Odbc.OdbcCommand(ElencoSql, DBdata, DBdataTran)
            End If

            Dim ConoscoChiave As String = CStr(ComandoSql.ExecuteScalar & "")
            If ConoscoChiave <> "" Then
                LivelloSollecito = Integer.Parse(ConoscoChiave)
            End If

            Return LivelloSollecito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Restituisce il livello del sollcito rientrante nella lista delle scadenze
    ''' </summary>
    ''' <param name="ChiaveSollecito">Chiave del sollecito</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaLivelloDelSollecito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveSollecito As Integer) As Integer
        Try
            ' Delegates with no transaction; errors and missing data both come back as 0.
            Return Me.RecuperaLivelloDelSollecito(DBdata, Nothing, ChiaveSollecito)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Restituisce il livello del sollcito rientrante nella lista delle scadenze
    ''' </summary>
    ''' <param name="ChiaveSollecito">Chiave del sollecito</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaLivelloDelSollecito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveSollecito As Integer) As Integer
        Try
            Dim LivelloSollecito As Integer = 0
            ' The given key is matched against CHIAVESCADENZA, so the result is the highest header
            ' level among all reminders that include that due date. With no such reminder, MAX
            ' returns NULL and the result is 0.
            Dim ElencoSql As String = "SELECT MAX(LIVELLO) FROM dt_scad_solp_rows "
            ElencoSql += "LEFT JOIN dt_scad_solp on CHIAVESOLLECITO = dt_scad_solp.CHIAVE "
            ElencoSql += "WHERE CHIAVESCADENZA = " & ChiaveSollecito
            Dim ComandoSql As Odbc.OdbcCommand = Nothing

            If DBdataTran Is Nothing Then
                ComandoSql = New Odbc.OdbcCommand(ElencoSql, DBdata)
            Else
                ComandoSql = New Odbc.OdbcCommand(ElencoSql, DBdata, DBdataTran)
            End If

            Dim ConoscoChiave As String = CStr(ComandoSql.ExecuteScalar & "")
            If ConoscoChiave <> "" Then
                LivelloSollecito = Integer.Parse(ConoscoChiave)
            End If

            Return LivelloSollecito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Ritorna il livello di scadenza dell'elenco di scadenze dato in ingresso
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione sul database</param>
    ''' <param name="ChiaviScadenze">Elenco delle chiavi scadenze</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaCompatibilitaScadenze(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaviScadenze As String) As Integer
        Try
            Dim ChiaviValidate As New List(Of String)
            ' Each key is converted with CInt and back to text before it enters the IN list, so a
            ' non-numeric entry throws here and the method returns 0.
            For Each ChiaveScadenza As String In ChiaviScadenze.Split(CChar(","))
                ChiaviValidate.Add(CInt(ChiaveScadenza).ToString)
            Next

            ' DISTINCT leaves one row for each different level among the listed due dates.
            Dim Elenco As String = "SELECT DISTINCT(LIVELLO) FROM dt_scad WHERE CHIAVE IN(" & String.Join(",", ChiaviValidate) & ")"
            Dim ComandoSql As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ComandoSql = New Odbc.OdbcCommand(Elenco, DBdata)
            Else
                ComandoSql = New Odbc.OdbcCommand(Elenco, DBdata, DBdataTran)
            End If

            Dim ODBCDAReg As New Odbc.OdbcDataAdapter(ComandoSql)
            Dim TRegistrazione As New DataTable
            ODBCDAReg.Fill(TRegistrazione)

            Dim objGrid As IEnumerator = TRegistrazione.Rows.GetEnumerator
            Dim Livello As Integer = 0
            ' A level is computed only when the due dates differ. Levels 1,1 give one row and the
            ' method returns 0; levels 1,2 give two rows and it returns 2; an empty result also
            ' returns 0.
            If TRegistrazione.Rows.Count > 1 Then
                While objGrid.MoveNext
                    If objGrid.Current("LIVELLO") > Livello Then Livello = CInt(objGrid.Current("LIVELLO"))
                End While
            End If

            Return Livello

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing converts to 0 for an Integer return, so an error looks the same as a list
            ' whose due dates share one level.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Aggiornamento del livello della sollecitazione della scadenza
    ''' </summary>
    ''' <param name="Chiave">Chiave della scadenza da aggiornare</param>
    ''' <param name="Livello">Livello da segnare sulla scadenza indicata</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaLivelloSollecitoScadenza(ByVal Chiave As Integer, ByVal Livello As Integer) As Boolean
        ' Opens its own data transaction for a single update. A failed update throws and is rolled
        ' back, and True is returned only after the commit.
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Me.AggiornaLivelloSollecitoScadenza(DBData, DBDataTran, Chiave, Livello) = False Then Throw New Exception("er_AggiornaLivelloSollecitoScadenza_KEY " & Chiave & "_LVL " & Livello)

            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Aggiornamento del livello della sollecitazione della scadenza
    ''' </summary>
    ''' <param name="Chiave">Chiave della scadenza da aggiornare</param>
    ''' <param name="Livello">Livello da segnare sulla scadenza indicata</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaLivelloSollecitoScadenza(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Livello As Integer) As Boolean
        Try
            Dim ArrayKey As New Collections.Specialized.StringCollection
            ' The key list holds the single condition CHIAVE=<key>, which is passed with the table
            ' name, the new level and the LIVELLO column to Utility.SetFlag. Any result other than
            ' 1 is treated as failure.
            ArrayKey.Add("CHIAVE=" & Chiave)

            If Not Utility.SetFlag(DBData, _
                                   DBDataTran, _
                                   "dt_scad", _
                                   Livello, _
                                   "LIVELLO", _
                                   ArrayKey) = 1 Then
                Throw New Exception("er_AggiornaLivelloSollecitoScadenza_KEY " & Chiave & "_LVL " & Livello)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Generazione Distinta RIBA
    ''' </summary>
    ''' <param name="ChiaveBancaria"></param>
    ''' <param name="ElencoEffetti"></param>
    ''' <returns>la chiave della relativa distinta generata, se va tutto bene, altrimenti 0</returns>
    ''' <remarks></remarks>
    Public Function GenerazioneDistintaRiba(ByVal ChiaveBancaria As String, ByVal ElencoEffetti As String, ByVal DataRiba As Integer, ByVal AnticipoRiba As Boolean, Optional ByVal KDocumentoRiBa As Integer = 0) As Integer
        ' Follows the same connection and transaction pattern as the reminder: the result is the
        ' new list key, and zero or less from the inner call rolls both transactions back and
        ' returns 0.
        Dim DBSys As New Odbc.OdbcConnection
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection
        Dim DBArchivioTran As Odbc.OdbcTransaction = Nothing

        Try
            DBSys.ConnectionString = Login.DBString
            DBSys.Open()
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            Dim ChiaveDistinta As Integer = GenerazioneDistintaRiba(DBSys, DBData, DBDataTran, DBArchivio, DBArchivioTran, ChiaveBancaria, ElencoEffetti, DataRiba, AnticipoRiba, KDocumentoRiBa)
            If ChiaveDistinta <= 0 Then Throw New Exception("er_GenerazioneDistintaRiba")

            DBDataTran.Commit()
            ' Cleared after the commit so that a failing archive commit does not lead the catch
            ' block to roll back the already committed data transaction.
            DBDataTran = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            DBSys.Close()

            Return ChiaveDistinta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return 0
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBSys.State <> ConnectionState.Closed Then DBSys.Close()
            If DBArchivio.State <> ConnectionState.Closed Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Generazione Distinta RIBA
    ''' </summary>
    ''' <param name="ChiaveBancaria"></param>
    ''' <param name="ElencoEffetti"></param>
    ''' <returns>la chiave della relativa distinta generata, se va tutto bene, altrimenti 0</returns>
    ''' <remarks></remarks>
    Public Function GenerazioneDistintaRiba(ByRef DBsys As Odbc.OdbcConnection, ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                            ByRef DBArchivio As Odbc.OdbcConnection, ByRef DBArchivioTran As Odbc.OdbcTransaction, _
                                            ByVal ChiaveBancaria As String, ByVal ElencoEffetti As String, ByVal DataRiba As Integer, ByVal AnticipoRiba As Boolean, Optional ByVal KDocumentoRiBa As Integer = 0) As Integer

        ' A separate company-data connection, outside the caller's transaction, is opened here. It
        ' is passed alongside the transactional one to file generation, effect assignment and
        ' accounting registration, and is closed before returning or in Finally.
        Dim DBDataLocale As New Odbc.OdbcConnection

        Try
            DBDataLocale.ConnectionString = Login.DBAziendaString
            DBDataLocale.Open()
            Dim Contabilita As New FunzioniContabilita(Login)

            'CREAZIONE FILE VERSO IL SISTEMA CONTABILITA
            Dim FileDaImportare As String = ""
            ' A file is generated only when no existing document key is given. With KDocumentoRiBa
            ' above 0, FileDaImportare stays empty and the existing key goes to CreaDistintaRIBA
            ' instead; an empty path from generation is a failure.
            If KDocumentoRiBa <= 0 Then
                FileDaImportare = GenerazioneFileDistintaRiba(DBsys, DBdata, DBdataTran, DBDataLocale, ChiaveBancaria, ElencoEffetti)
                If FileDaImportare = "" Then Throw New Exception("er_GenerazioneFileRiba")
            End If

            'CREAZIONE DELLE TESTATE DEL DOCUMENTO RIBA E SALVATAGGIO DEL FILE SU DOCUMENTALE
            Dim ChiaveDistinta As Integer = CreaDistintaRIBA(DBdata, DBdataTran, DBArchivio, DBArchivioTran, _
                                                             DataRiba, FileDaImportare, ChiaveBancaria, AnticipoRiba, KDocumentoRiBa)
            ' The list header must exist before the effects can be stamped with its key, and the
            ' header totals are refreshed only after that stamping.
            If ChiaveDistinta <= 0 Then Throw New Exception("er_CreaDistintaRIBA")

            'ASSEGNAZIONE DELLA CHIAVE DELLA DISTINTA SUGLI EFFETTI
            If Me.AssegnaDistintaRIBAaEffetti(DBdata, DBdataTran, DBDataLocale, ElencoEffetti, ChiaveDistinta, DataRiba, AnticipoRiba, ChiaveBancaria) = False Then Throw New Exception("er_AssegnaDistintaRIBAaEffetti_" & ElencoEffetti)

            'AGGIORNAMENTO DEI TOTALI DELLA DISTINTA
            If Me.AggiornaTestataDistinta(DBdata, DBdataTran, ChiaveDistinta) = False Then Throw New Exception("er_AggiornaTestataDistinta")

            'GENERAZIONE DEL GIORNALE IVA NELLA SUA CONTABILITA
            Dim Param As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneScadenziari", "", True)
            ' The accounting target comes from the MODCONTABILITA parameter of
            ' GestioneScadenziari. A missing key, or a trimmed value matching none of the cases,
            ' keeps the default set here.
            Dim SoftwareContabilita As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb
            If Param.ContainsKey("MODCONTABILITA") Then
                Select Case (Param("MODCONTABILITA") & "").Trim
                    Case "GALDANEX_IBMACG" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                    Case "GALDANEX_WINLINE" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                    Case "GARROREL_WINLINE" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                    Case "MELLALIA_TEAMSYS" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                    Case "EVTEBEX_LEMCO" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Evtebex_LEMCO
                    Case "LORRENIX_JGALILEO" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                    Case "PEGASOWEB" : SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                End Select
            End If

            'SE è STATO SETTATO PEGASOWEB COME SOFTWARE CONTABILIZZATORE REGISTRO LA DISTINTA IN CONTABILITA
            If SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.PegasoWeb Then
                'PRELEVO I DATI DEGLI EFFETTI IN INGRESSO
                Dim ElencoEffettiDistinta As ArrayList = Me.PrelevaListaEffetti(DBdata, DBdataTran, ElencoEffetti)
                ' Reached only when the target is still the default value; the other targets get
                ' no accounting registration here. A Nothing effect list fails the whole
                ' operation, while an empty one just skips registration.
                If ElencoEffettiDistinta Is Nothing Then Throw New Exception("er_PrelevaListaEffetti_" & ElencoEffetti)

                If ElencoEffettiDistinta.Count > 0 Then
                    If Contabilita.PegasoWeb_InserisciRegDistinta(DBdata, DBdataTran, DBDataLocale, ChiaveDistinta, DataRiba, ElencoEffettiDistinta, AnticipoRiba) = False Then Throw New Exception("er_PegasoWeb_InserisciRegDistinta_" & ChiaveDistinta)
                End If
            End If

            DBDataLocale.Close()

            Return ChiaveDistinta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DBDataLocale.State <> ConnectionState.Closed Then DBDataLocale.Close()
        End Try
    End Function

    ''' <summary>
    ''' Controlla la validità dei dati dellla distinta
    ''' </summary>
    ''' <param name="ElencoScadenze"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaDatiDistintaRiba(ByVal ElencoScadenze As String, ByRef Language As Generic.Dictionary(Of String, String), ByRef RitornaElencoScadenze As String, ByVal ToolTip As Boolean) As Boolean

        ' Opens a read connection without a transaction and forwards Language and
        ' RitornaElencoScadenze by reference, so whatever the inner overload sets in them reaches
        ' the caller. Any error returns False.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim Verificato As Boolean = Me.ControllaDatiDistintaRiba(DBData, ElencoScadenze, Language, RitornaElencoScadenze, ToolTip)

            DBData.Close()
            Return Verificato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
