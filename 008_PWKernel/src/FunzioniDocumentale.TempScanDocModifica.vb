Imports System.Data.Odbc
Imports System.IO
Imports System.Web
Imports System.Web.HttpContext
Imports TelnoVan

Partial Public Class FunzioniDocumentale

    ''' <summary>
    ''' FUNZIONE CHE RESTITUISCE UNA LISTA DI STRUTTURA TempScanDoc_Page
    ''' SETTATA IN BASE AL PAGENO DI RIFERIMENTO
    ''' </summary>
    ''' <param name="DBdata">Connessione DB azienda</param>
    ''' <param name="DBdataTran">Connessione Transaction DB azienda</param>
    ''' <returns>Nothing or ArrayList of TempScanDoc_Page</returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaTempScanDoc_PageNoRif(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal UtenteScan As String) As ArrayList
        Try
            Dim ListTempScanDoc_Page As New ArrayList

            ' KDOCUMENTO=0 selects pages not yet attached to any document. Results are limited to
            ' one scan user and sorted by page order.
            Dim MySql As String = "SELECT * FROM tm_arch_scandoc_pag WHERE KDOCUMENTO=0 AND UTENTESCAN=?"
            MySql &= " ORDER BY ORDINE"

            Dim MyCommand As OdbcCommand = Nothing
            'DB AZIENDA
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(MySql, DBdata)
            Else
                MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
            End If
            ' A Nothing user is sent as an empty string, so it matches only rows whose UTENTESCAN
            ' is empty.
            MyCommand.Parameters.AddWithValue("@UTENTESCAN", If(UtenteScan, ""))

            Dim da As OdbcDataAdapter = New OdbcDataAdapter(MyCommand)
            Dim dt As DataTable = New DataTable

            ' Fill leaves the connection in the state it found it, so a caller's open connection
            ' stays open.
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                ListTempScanDoc_Page.Add(RiempiStrutturaTempScanDoc_Page(dr))
            Next

            ' An empty list means no pages were found. Nothing means the query failed, so callers
            ' must tell the two apart.
            Return ListTempScanDoc_Page

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE VERIFICA SE RIFERIMENTO DI UN DOCUMENTO ESISTE
    ''' </summary>
    ''' <param name="TipoRiferimento">TipoRiferimento</param>
    ''' <param name="Riferimento">Riferimento</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function ControllaRifTempScanDoc(ByVal TipoRiferimento As String, ByVal Riferimento As String) As Boolean
        Dim DBData As New OdbcConnection
        Try
            'apro connessione DB Azienda
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'setto transaction
            Dim DBTran As OdbcTransaction = Nothing

            ' A Nothing transaction makes the three-argument overload build commands on the
            ' connection alone.
            Return ControllaRifTempScanDoc(DBData, DBTran, TipoRiferimento, Riferimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' The Finally block also runs after the Return inside Try, so the connection is closed
            ' on success and on error.
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE VERIFICA SE RIFERIMENTO DI UN DOCUMENTO ESISTE
    ''' </summary>
    ''' <param name="DBdata">Connessione DB azienda</param>
    ''' <param name="TipoRiferimento">TipoRiferimento</param>
    ''' <param name="Riferimento">Riferimento</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function ControllaRifTempScanDoc(ByRef DBdata As OdbcConnection, ByVal TipoRiferimento As String, ByVal Riferimento As String) As Boolean
        Try
            'setto transaction
            Dim DBTran As OdbcTransaction = Nothing

            Return ControllaRifTempScanDoc(DBdata, DBTran, TipoRiferimento, Riferimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE VERIFICA SE RIFERIMENTO DI UN DOCUMENTO ESISTE
    ''' </summary>
    ''' <param name="DBdata">Connessione DB azienda</param>
    ''' <param name="DBdataTran">Connessione Transaction DB azienda</param>
    ''' <param name="TipoRiferimento">TipoRiferimento</param>
    ''' <param name="Riferimento">Riferimento</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function ControllaRifTempScanDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoRiferimento As String, ByVal Riferimento As String) As Boolean
        Try
            Dim MyCommand As OdbcCommand = Nothing
            Dim MySql As String = ""

            ' In VB a Nothing string compares equal to "", so Nothing for either argument also
            ' returns False without querying.
            If Not TipoRiferimento = "" AndAlso Not Riferimento = "" Then

                ' N_OC looks up a sales order by its number and K_OC by its key. MOVO, NDAS and
                ' NDOC are accepted without any lookup. Any other type returns False.
                Select Case TipoRiferimento
                    Case "N_OC"
                        MySql = "SELECT COUNT(*) FROM dt_ordven_head WHERE NUMEROORDINE=?"
                        If DBdataTran Is Nothing Then
                            MyCommand = New OdbcCommand(MySql, DBdata)
                        Else
                            MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
                        End If
                        MyCommand.Parameters.AddWithValue("@NUMEROORDINE", Riferimento)
                        ' This is a late-bound comparison of the COUNT(*) result. Any count of 1
                        ' or more means the reference exists.
                        If Not MyCommand.ExecuteScalar > 0 Then
                            Return False
                        Else
                            Return True
                        End If
                    Case "K_OC"
                        MySql = "SELECT COUNT(*) FROM dt_ordven_head WHERE CHIAVE=?"
                        If DBdataTran Is Nothing Then
                            MyCommand = New OdbcCommand(MySql, DBdata)
                        Else
                            MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
                        End If
                        MyCommand.Parameters.AddWithValue("@CHIAVE", Riferimento)
                        If Not MyCommand.ExecuteScalar > 0 Then
                            Return False
                        Else
                            Return True
                        End If
                    Case "MOVO"
                        Return True
                    Case "NDAS"
                        Return True
                    Case "NDOC"
                        Return True
                    Case Else
                        Return False
                End Select

            End If
            Return False
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE INSERISCE TEMPSCANDOC
    ''' </summary>
    ''' <param name="DBdata">connessione a DB azienda</param>
    ''' <param name="DBdataTran">connessione transaction DB azienda</param>
    ''' <param name="kEtichetta">kEtichetta</param>
    ''' <param name="TipoRiferimento">TipoRiferimento</param>
    ''' <param name="Riferimento">Riferimento</param>
    ''' <param name="NumeroDocumento">NumeroDocumento</param>
    ''' <param name="DataDocumento">DataDocumento int64</param>
    ''' <param name="Elemento">Elemento descrizione</param>
    ''' <param name="Protocollo">Protocollo</param>
    ''' <param name="TipoDocumento">TipoDocumento</param>
    ''' <param name="DescDoc">DescDoc</param>
    ''' <param name="DocLinked">DocLinked</param>
    ''' <param name="IntestatarioAlt">IntestatarioAlt</param>
    ''' <param name="FClieFat">FClieFat</param>
    ''' <param name="FAgente">FAgente</param>
    ''' <param name="FCapozona">FCapozona</param>
    ''' <param name="FConsorzio">FConsorzio</param>
    ''' <param name="FAssociazione">FAssociazione</param>
    ''' <param name="FProdotto">FProdotto</param>
    ''' <param name="FLotto">FLotto</param>
    ''' <param name="FCommessa">FCommessa</param>
    ''' <param name="TotPage">TotalPage</param>
    ''' <param name="DataProtocollo">Data Protocollo intero</param>
    ''' <param name="Valuta">Valuta del docuemnt</param>
    ''' <param name="Importo">Importo del docuemnt</param>
    ''' <returns>kDoc, -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciTempScanDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kEtichetta As Integer, ByVal TipoRiferimento As String, ByVal Riferimento As String, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal Elemento As String, ByVal Protocollo As String, ByVal TipoDocumento As String, ByVal DescDoc As String, ByVal DocLinked As Integer, ByVal IntestatarioAlt As String, ByVal FClieFat As String, ByVal FAgente As String, ByVal FCapozona As String, ByVal FConsorzio As String, ByVal FAssociazione As String, ByVal FProdotto As String, ByVal FLotto As Integer, ByVal FCommessa As String, ByVal TotPage As Integer, ByVal DataProtocollo As Integer, ByVal Valuta As String, ByVal Importo As Decimal) As Integer

        ' Errors are logged and turned into -1 here rather than rethrown. The caller owns the
        ' transaction and must roll it back on -1.
        Try
            'creo un chiave inesistente
            Dim kTempScanDocTemp As Integer = 0

            'creo comando 
            Dim MySql As String = "INSERT INTO tm_arch_scandoc" & " " _
            & "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            MySql &= "SESSIONID,UTENTESCAN,KETICHETTA,"
            MySql &= "TIPORIFERIMENTO,RIFERIMENTO,"
            MySql &= "NUMERODOCUMENTO,DATADOCUMENTO,ELEMENTO,PROTOCOLLO,TIPODOCUMENTO,DESCDOC,DOCLINKED,INTESTATARIOALT,"
            MySql &= "FCLIEFAT,FAGENTE,FCAPOZONA,FCONSORZIO,FASSOCIAZIONE,FPRODOTTO,FLOTTO,FCOMMESSA,TOTPAGE,DATAPROTOCOLLO,VALUTA,IMPORTO)"
            ' Values are in column order. USERINUSE and SESSIONID both receive the session ID, and
            ' PWUTENTE and UTENTESCAN both receive the user. Text values not passed as parameters
            ' go through ValidateString and are quoted inline. Nothing strings become empty.
            MySql &= " VALUES (0," _
                & "'" & Login.SessionID & "'," _
                & "''," _
                & "CURRENT_TIMESTAMP," _
                & "'" & Login.Utente & "'," _
                & "''," _
                & "'" & Login.Azienda & "'," _
                & "''," _
                & "'" & Login.SessionID & "'," _
                & "'" & Login.Utente & "'," _
                & kEtichetta & "," _
                & "?," _
                & "?," _
                & "'" & Utility.ValidateString(If(NumeroDocumento, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & DataDocumento & "," _
                & "?," _
                & "?," _
                & "?," _
                & "'" & Utility.ValidateString(If(DescDoc, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & DocLinked & "," _
                & "'" & Utility.ValidateString(If(IntestatarioAlt, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & "'" & Utility.ValidateString(If(FClieFat, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & "'" & Utility.ValidateString(If(FAgente, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & "'" & Utility.ValidateString(If(FCapozona, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & "'" & Utility.ValidateString(If(FConsorzio, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & "'" & Utility.ValidateString(If(FAssociazione, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & "'" & Utility.ValidateString(If(FProdotto, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & FLotto & "," _
                & "'" & Utility.ValidateString(If(FCommessa, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & TotPage & "," _
                & DataProtocollo & "," _
                & "'" & Utility.ValidateString(If(Valuta, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & Math.Round(Importo, 6).ToString.Replace(",", ".") _
            & ")"

            ' ODBC binds "?" markers by position, not by name. The five values below must be added
            ' in the same order their markers appear in the VALUES list: TIPORIFERIMENTO,
            ' RIFERIMENTO, ELEMENTO, PROTOCOLLO, TIPODOCUMENTO.
            Dim MyCommand As New OdbcCommand(MySql, DBdata, DBdataTran)
            MyCommand.Parameters.AddWithValue("@TIPORIFERIMENTO", If(TipoRiferimento, ""))
            MyCommand.Parameters.AddWithValue("@RIFERIMENTO", If(Riferimento, ""))
            MyCommand.Parameters.AddWithValue("@ELEMENTO", If(Elemento, ""))
            MyCommand.Parameters.AddWithValue("@PROTOCOLLO", If(Protocollo, ""))
            MyCommand.Parameters.AddWithValue("@TIPODOCUMENTO", If(TipoDocumento, ""))
            ' Exactly one inserted row is required before the key is read back.
            If Not MyCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_insert_tm_arch_scandoc")


            'riprendo chiave inserita
            MySql = "SELECT MAX(CHIAVE) FROM tm_arch_scandoc WHERE USERINUSE = '" & Login.SessionID & "'"
            MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
            Dim MyResult As Object = MyCommand.ExecuteScalar
            'recupero dei dati
            If Not MyResult Is Nothing AndAlso Not MyResult Is DBNull.Value Then
                kTempScanDocTemp = Integer.Parse(MyResult)
            End If
            ' A missing or non-positive key is treated as a failed insert, so callers get -1
            ' rather than 0.
            If kTempScanDocTemp <= 0 Then Throw New Exception("er_chiave_tm_arch_scandoc")
            Return kTempScanDocTemp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE INSERISCE UNA PAGINA SU TABELLA tm_arch_scandoc_pag
    ''' </summary>
    ''' <param name="DBdata">Connessione a DB azienda</param>
    ''' <param name="DBdataTran">Connessione transaction DB azienda</param>
    ''' <param name="kDocumento">kDocumento a cui appartiene la page</param>
    ''' <param name="Ordine">Ordine della pagina nel documento</param>
    ''' <param name="Path">Path dela pagina</param>
    ''' <param name="PathImmagine">Path del file immagine della pagina</param>
    ''' <param name="PathOrigine">Path del file originale della pagina mantenendo il formato e non immagine (importazione file formato pdf)</param>
    ''' <returns>kPage or -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciTempScanDoc_Page(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kDocumento As Integer, ByVal Ordine As Integer, ByVal Path As String, ByVal PathImmagine As String, ByVal PathOrigine As String) As Integer

        ' Errors are logged and turned into -1, and the caller's transaction is not rolled back
        ' here.
        Try
            'creo un chiave inesistente
            Dim kPageTemp As Integer = 0

            'creo comando 
            Dim MySql As String = "INSERT INTO tm_arch_scandoc_pag" & " " _
            & "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            MySql &= "SESSIONID,UTENTESCAN,KDOCUMENTO,"
            MySql &= "ORDINE,PATH,PATHIMMAGINE,PATHORIGINE)"
            MySql &= " VALUES (0," _
                & "'" & Login.SessionID & "'," _
                & "''," _
                & "CURRENT_TIMESTAMP," _
                & "'" & Login.Utente & "'," _
                & "''," _
                & "'" & Login.Azienda & "'," _
                & "''," _
                & "'" & Login.SessionID & "'," _
                & "'" & Login.Utente & "'," _
                & kDocumento & "," _
                & Ordine & "," _
                & "'" & Utility.ValidateString(Path, TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & "'" & Utility.ValidateString(PathImmagine, TelnoVan.TelnoVan.MatchType.StringPerDB) & "'," _
                & "'" & Utility.ValidateString(PathOrigine, TelnoVan.TelnoVan.MatchType.StringPerDB) & "'" _
            & ")"

            Dim MyCommand As New OdbcCommand(MySql, DBdata, DBdataTran)
            ' Exactly one inserted row is required. Any other count is treated as an error.
            If Not MyCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_insert_tm_arch_scandoc_pag")


            'riprendo chiave inserita
            MySql = "SELECT MAX(CHIAVE) FROM tm_arch_scandoc_pag WHERE USERINUSE = '" & Login.SessionID & "'"
            MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
            Dim MyResult As Object = MyCommand.ExecuteScalar
            'recupero dei dati
            If Not MyResult Is Nothing AndAlso Not MyResult Is DBNull.Value Then
                kPageTemp = Integer.Parse(MyResult)
            End If
            If kPageTemp <= 0 Then Throw New Exception("er_chiave_tm_arch_scandoc_pag")
            Return kPageTemp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE ELIMINA UN tm_arch_scandoc CON LE sua LISTA tm_arch_scandoc_pag
    ''' </summary>
    ''' <param name="kDoc">chaive tm_arch_scandoc</param>
    ''' <returns>True se tutto ok else False</returns>
    ''' <remarks></remarks>
    Public Function DeleteTempScanDoc(ByVal kDoc As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            'apro connessione DB Azienda
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transaction
            DBTran = DBData.BeginTransaction

            ' The page files to remove are collected here and deleted only after the commit
            ' below, so a failed commit leaves both the rows and the files in place.
            Dim listaPageFileToDelete As New ArrayList
            If Not DeleteTempScanDoc(DBData, DBTran, kDoc, listaPageFileToDelete) Then Throw New Exception("er_DeleteTempScanDoc")

            DBTran.Commit()
            ' This close is explicit on success. The Finally block checks the state, so the
            ' connection is not closed twice.
            DBData.Close()

            'cancello i file fisici
            For Each Page As TempScanDoc_Page In listaPageFileToDelete
                DeleteTempScanDoc_Page_file(Page)
            Next
            Return True

        Catch ex As Exception
            ' DBTran is still Nothing if Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE ELIMINA UN tm_arch_scandoc CON LE sua LISTA tm_arch_scandoc_pag
    ''' E CHE NEL FRATTEMPO CONTROLLA SE ELIMINARE O MENO FILE FISICO DELLA PAGINA
    ''' </summary>
    ''' <param name="DBdata">Connessione a DB azienda</param>
    ''' <param name="DBdataTran">Connessione transaction DB azienda</param>
    ''' <param name="kDoc">chaive tm_arch_scandoc</param>
    ''' <returns>True se tutto ok else False</returns>
    ''' <remarks></remarks>
    Public Function DeleteTempScanDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kDoc As Integer) As Boolean
        Try
            Dim listaPageFileToDelete As New ArrayList
            ' The files of the collected pages are removed right after the rows are deleted, while
            ' the caller's transaction is still open.
            If Not DeleteTempScanDoc(DBdata, DBdataTran, kDoc, listaPageFileToDelete) Then Throw New Exception("er_DeleteTempScanDoc")

            'controllo se eliminare o meno file delle page
            For Each Page As TempScanDoc_Page In listaPageFileToDelete
                If Not DeleteTempScanDoc_Page_file(Page) Then Throw New Exception("er_DeleteTempScanDoc_Page_file")
            Next
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE ELIMINA UN tm_arch_scandoc CON LE sua LISTA tm_arch_scandoc_pag
    ''' E CHE NEL FRATTEMPO CONTROLLA SE ELIMINARE O MENO FILE FISICO DELLA PAGINA
    ''' </summary>
    ''' <param name="DBdata">Connessione a DB azienda</param>
    ''' <param name="DBdataTran">Connessione transaction DB azienda</param>
    ''' <param name="kDoc">chaive tm_arch_scandoc</param>
    ''' <param name="listaPageFileToDelete">Lista delle page file da eliminare</param>
    ''' <returns>True se tutto ok else False</returns>
    ''' <remarks></remarks>
    Public Function DeleteTempScanDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kDoc As Integer, ByRef listaPageFileToDelete As ArrayList) As Boolean
        Try
            ' Every page of the document is deleted first. Any page failure aborts the whole
            ' operation before the header row is touched.
            Dim listTempScanDoc_Page As ArrayList = RecuperaListaTempScanDoc_Page(DBdata, DBdataTran, kDoc)

            ' The list is taken before any deletion. Each page's shared-file check still sees the
            ' pages of this document not yet deleted, so a file shared by two of its pages is
            ' kept.
            For Each Page As TempScanDoc_Page In listTempScanDoc_Page
                If Not DeleteTempScanDoc_Page(DBdata, DBdataTran, Page, listaPageFileToDelete) Then Throw New Exception("er_DeleteTempScanDoc_Page_" & Page.Chiave)
            Next

            Dim MySql As String
            Dim MyCommand As OdbcCommand
            Dim MyResult As Integer

            'CANCELLO TEMPSCANDOC K
            MySql = "DELETE FROM tm_arch_scandoc WHERE CHIAVE=" & kDoc
            MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)

            MyResult = MyCommand.ExecuteNonQuery
            ' When kDoc is 0 or less, a delete that touches no row is accepted. In that case only
            ' the page deletions above decide success.
            If kDoc > 0 AndAlso Not MyResult = 1 Then Throw New Exception("er_delete_temp_scandocument_" & kDoc)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE ELIMINA UN tm_arch_scandoc_pag SINGOLO
    ''' </summary>
    ''' <param name="kPage">chaive tm_arch_scandoc_pag</param>
    ''' <returns>True se tutto ok else False</returns>
    ''' <remarks></remarks>
    Public Function DeleteTempScanDoc_Page(ByVal kPage As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            'apro connessione DB Azienda
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transaction
            DBTran = DBData.BeginTransaction

            Dim listaPageFileToDelete As New ArrayList
            ' Files to remove are collected here but not deleted until after the commit below.
            If Not DeleteTempScanDoc_Page(DBData, DBTran, kPage, listaPageFileToDelete) Then Throw New Exception("er_DeleteTempScanDocument_Page")

            ' The commit comes before the file loop, so files are removed only once the row
            ' deletions are permanent.
            DBTran.Commit()
            DBData.Close()

            'cancello i file fisici
            For Each Page As TempScanDoc_Page In listaPageFileToDelete
                If Not DeleteTempScanDoc_Page_file(Page) Then Throw New Exception("er_DeleteTempScanDoc_Page_file")
            Next

            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE ELIMINA UN tm_arch_scandoc_pag SINGOLO 
    ''' E CHE NEL FRATTEMPO CONTROLLA SE ELIMINARE O MENO FILE FISICO DELLA PAGINA
    ''' </summary>
    ''' <param name="DBdata">Connessione a DB azienda</param>
    ''' <param name="DBdataTran">Connessione transaction DB azienda</param>
    ''' <param name="kPage">chaive tm_arch_scandoc_pag</param>
    ''' <returns>True se tutto ok else False</returns>
    ''' <remarks></remarks>
    Public Function DeleteTempScanDoc_Page(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kPage As Integer, ByRef listaPageFileToDelete As ArrayList) As Boolean
        Try
            Dim tempPage As TempScanDoc_Page = RecuperaTempScanDoc_Page(DBdata, DBdataTran, kPage)
            ' A key of 0 or less from the lookup means the page was not found, and it is reported
            ' as a failure.
            If Not tempPage.Chiave > 0 Then Throw New Exception("er_RecuperaTempScanDoc_Page_" & kPage)

            If Not DeleteTempScanDoc_Page(DBdata, DBdataTran, tempPage, listaPageFileToDelete) Then Throw New Exception("er_DeleteTempScanDoc_Page_" & kPage)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE ELIMINA UN tm_arch_scandoc_pag SINGOLO 
    ''' E CHE NEL FRATTEMPO CONTROLLA SE ELIMINARE O MENO FILE FISICO DELLA PAGINA
    ''' </summary>
    ''' <param name="DBdata">Connessione a DB azienda</param>
    ''' <param name="DBdataTran">Connessione transaction DB azienda</param>
    ''' <param name="Page">Oggetto Page da cancellare</param>
    ''' <param name="listaPageFileToDelete">Lista delle page file da eliminare</param>
    ''' <returns>True se tutto ok else False</returns>
    ''' <remarks></remarks>
    Public Function DeleteTempScanDoc_Page(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Page As TempScanDoc_Page, ByRef listaPageFileToDelete As ArrayList) As Boolean
        Try
            Dim MySql As String
            Dim MyCommand As OdbcCommand
            Dim MyResult As Integer

            'controllo se anche altre page NO! eliminato utilizzano lo stesso file, che non devo eliminare
            MySql = "SELECT COUNT(*) FROM tm_arch_scandoc_pag WHERE PATH='" & Utility.ValidateString(If(Page.Path, ""), TelnoVan.TelnoVan.MatchType.StringPerDB) & "'"
            MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
            MyResult = MyCommand.ExecuteScalar
            ' The count covers every row in the table, whatever its document or scan user. A file
            ' shared with another user's page is therefore kept.
            If MyResult <= 1 Then
                ' Only the page data is collected here. The files are removed later by
                ' DeleteTempScanDoc_Page_file, so a rolled-back transaction does not leave a
                ' surviving row pointing at a deleted file.
                listaPageFileToDelete.Add(Page)
            End If

            'CANCELLO PAGE K
            MySql = "DELETE FROM tm_arch_scandoc_pag WHERE CHIAVE=" & Page.Chiave
            MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
            If Not (MyCommand.ExecuteNonQuery = 1) Then Throw New Exception("er_delete_tm_arch_scandoc_pag_" & Page.Chiave)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE ELIMINA I FILE FISICI DI UNA TempScanDoc_Page
    ''' </summary>
    ''' <param name="Page">oggetto TempScanDoc_Page</param>
    ''' <returns>True se tutto ok else False</returns>
    ''' <remarks></remarks>
    Public Function DeleteTempScanDoc_Page_file(ByVal Page As TempScanDoc_Page) As Boolean
        Try
            Try
                ' Each file is deleted in its own Try, so a failure on Path still lets
                ' PathImmagine be attempted. Failures are only logged as warnings, and the method
                ' still returns True. File.Exists returns False for an empty or Nothing path, so
                ' nothing is thrown for those.
                If File.Exists(Page.Path) Then File.Delete(Page.Path)
            Catch ex As Exception
                Utility.LogRecord("DeleteTempScanDoc_Page", "System.IO.File.Delete(Page.Path)_" & Page.Chiave, TelnoVan.TelnoVan.LogLevel.Warning, "PWNET")
            End Try

            Try
                If File.Exists(Page.PathImmagine) Then File.Delete(Page.PathImmagine)
            Catch ex As Exception
                Utility.LogRecord("DeleteTempScanDoc_Page", "System.IO.File.Delete(Page.PathImmagine)_" & Page.Chiave, TelnoVan.TelnoVan.LogLevel.Warning, "PWNET")
            End Try

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE AGGIORNA IL TOTALPAGE IN BASE A KDOC
    ''' </summary>
    ''' <param name="kDoc">kDoc</param>
    ''' <param name="NumPageToAdd">Numero di page da aggiungere</param>
    ''' <returns>true or false</returns>
    ''' <remarks></remarks>
    Public Function AggTotPageTempScanDoc(ByVal kDoc As Integer, ByVal NumPageToAdd As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            'apro connessione DB Azienda
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transaction
            DBTran = DBData.BeginTransaction

            ' The update runs inside a transaction of its own, committed only if exactly one row
            ' changed.
            If Not AggTotPageTempScanDoc(DBData, DBTran, kDoc, NumPageToAdd) Then Throw New Exception("er_AggTotPageTempScanDoc")

            DBTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' FUNZIONE CHE AGGIORNA IL TOTALPAGE IN BASE A KDOC
    ''' </summary>
    ''' <param name="DBdata">connessione a DB azienda</param>
    ''' <param name="DBdataTran">connessione transaction DB azienda</param>
    ''' <param name="kDoc">kDoc</param>
    ''' <param name="NumPageToAdd">Numero di page da aggiungere</param>
    ''' <returns>true or false</returns>
    ''' <remarks></remarks>
    Public Function AggTotPageTempScanDoc(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kDoc As Integer, ByVal NumPageToAdd As Integer) As Boolean
        Try
            Dim MySql As String = "UPDATE tm_arch_scandoc"
            ' This adds to the stored value. For example, TOTPAGE 3 with NumPageToAdd 2 gives 5.
            MySql &= " SET TOTPAGE=TOTPAGE+" & NumPageToAdd
            MySql &= " WHERE CHIAVE=" & kDoc

            Dim MyCommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                MyCommand = New OdbcCommand(MySql, DBdata)
            Else
                MyCommand = New OdbcCommand(MySql, DBdata, DBdataTran)
            End If

            ' Exactly one row must match. A kDoc that does not exist fails instead of silently
            ' updating nothing.
            If Not MyCommand.ExecuteNonQuery = 1 Then Throw New Exception("er_update_tm_arch_scandoc_" & kDoc)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This opens its own connection and transaction, so the overload it calls either fully applies
    ''' or is rolled back.
    ''' </summary>
    Public Function NewTempScanDocDaTempScanPage(ByVal kPage As Integer, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal Elemento As String, ByVal Protocollo As String, ByVal TipoDocumento As String, ByVal DescDoc As String, ByVal DocLinked As Integer, ByVal IntestatarioAlt As String, ByVal FClieFat As String, ByVal FAgente As String, ByVal FCapozona As String, ByVal FConsorzio As String, ByVal FAssociazione As String, ByVal FProdotto As String, ByVal FLotto As Integer, ByVal FCommessa As String, ByVal DataProtocollo As Integer, ByVal Valuta As String, ByVal Importo As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBTran As OdbcTransaction = Nothing
        Try
            'apro connessione DB Azienda
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'apro la transaction
            DBTran = DBData.BeginTransaction

            ' Any False from the overload becomes an exception, so the catch below rolls back all
            ' of its changes.
            If Not NewTempScanDocDaTempScanPage(DBData, DBTran, kPage, NumeroDocumento, DataDocumento, Elemento, Protocollo, TipoDocumento, DescDoc, DocLinked, IntestatarioAlt, FClieFat, FAgente, FCapozona, FConsorzio, FAssociazione, FProdotto, FLotto, FCommessa, DataProtocollo, Valuta, Importo) Then Throw New Exception("er_NewTempScanDocDaTempScanPage")

            DBTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            If Not DBTran Is Nothing Then DBTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

End Class
