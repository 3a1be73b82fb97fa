' Manages scanned-document records and document-authorization rules, all through ODBC against the
' company database named by Login.DBAziendaString. Most operations come in two forms: a public
' entry point that opens its own connection and transaction, calls the overload that takes a
' caller's connection and transaction, then commits or rolls back; and that overload, which does
' the SQL work but never commits, so callers can chain several steps in one transaction.
' Authorization headers live in an_autdoc, and their per-user access rows live in dt_autdoc,
' linked by CHIAVEAUTORIZ. Failures are logged through Utility.LogRecord and reported as False, -1
' or Nothing rather than thrown.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniDocumentale 'legata a crm_wizard.aspx

#Region "Proprietà e costruttore di classe"
#End Region

#Region "OPERAZIONI PAGINE TEMP DOCUMENTI"
    ''' <summary>
    ''' Creates a temporary document record and attaches the page kPage to it by writing the new key
    ''' into the page's KDOCUMENTO. Both writes use the caller's connection and transaction, and
    ''' nothing is committed here. On failure the method logs and returns False but does not roll
    ''' back, so the caller must roll back to discard a document row that was already inserted. It
    ''' returns True on success.
    ''' </summary>
    Function NewTempScanDocDaTempScanPage(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kPage As Integer, ByVal NumeroDocumento As String, ByVal DataDocumento As Integer, ByVal Elemento As String, ByVal Protocollo As String, ByVal TipoDocumento As String, ByVal DescDoc As String, ByVal DocLinked As Integer, ByVal IntestatarioAlt As String, ByVal FClieFat As String, ByVal FAgente As String, ByVal FCapozona As String, ByVal FConsorzio As String, ByVal FAssociazione As String, ByVal FProdotto As String, ByVal FLotto As Integer, ByVal FCommessa As String, ByVal DataProtocollo As Integer, ByVal Valuta As String, ByVal Importo As Decimal)
        Try
            'NewTempDoc (kDocLinked potrebbe essere 0 o la kscandoc creata x le pagine inserite al primo giro)
            Dim NumDoc As String = "NDOC"
            ' The suffix is the current time down to the second, giving "DOC" plus 14 digits. Two
            ' calls within the same second produce the same value.
            Dim Elem As String = "DOC" & Date.Now.ToString("yyyyMMddHHmmss") 'DataWizard

            'tm_arch_scandoc 
            Dim KDoc As Integer = InserisciTempScanDoc(DBdata, DBdataTran, 0, NumDoc, Elem, NumeroDocumento, DataDocumento, Elemento, Protocollo, TipoDocumento, DescDoc, DocLinked, IntestatarioAlt, FClieFat, FAgente, FCapozona, FConsorzio, FAssociazione, FProdotto, FLotto, FCommessa, 1, DataProtocollo, Valuta, Importo)
            ' A zero or negative key is treated as a failed insert, and the page is left
            ' untouched.
            If Not KDoc > 0 Then Throw New Exception("er_InserisciTempScanDoc")

            'tm_arch_scandoc_pag ---> tra di loro le pagine sono collegate dal fatto che hanno lo stesso KDOCLINKED
            Dim Campi As New Collections.Specialized.StringCollection
            ' The condition selects the page row by its own key. The update must report exactly
            ' one row, so a missing page (0 rows) ends in the logged False path.
            Campi.Add("CHIAVE=" & kPage)
            If Not Utility.SetFlag(DBdata, DBdataTran, "tm_arch_scandoc_pag", KDoc, "KDOCUMENTO", Campi) = 1 Then Throw New Exception("er_update_tm_arch_scandoc_pag_" & kPage)

            Return True
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return False
        End Try
    End Function

    'Associata da codice alla pagina temp scan doc selezionata dall'utente nella griglia
    Function ModificaDocTempScanPage(ByVal kPage As Integer, ByVal KNewDoc As Integer) As Boolean
        ' Opens a fresh connection for each call. The transaction wraps the single update so that
        ' it is committed only when the inner overload reports success.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'transazione
            DBdataTran = DBdata.BeginTransaction()

            If Not ModificaDocTempScanPage(DBdata, DBdataTran, kPage, KNewDoc) Then Throw New Exception("er_ModificaDocTempScanPage")

            'tutto ok
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch er As Exception
            ' The transaction is still Nothing if Open or BeginTransaction failed, so a rollback
            ' is attempted only when one exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(er, Login.Utente)
            Return False
        Finally
            ' Closes the connection when an exception skipped the explicit Close in the Try block.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    'Associata da codice alla pagina temp scan doc selezionata dall'utente nella griglia
    Function ModificaDocTempScanPage(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kPage As Integer, ByVal KNewDoc As Integer) As Boolean
        ' Re-points an existing page at another document key KNewDoc on the caller's transaction.
        ' This code does not check whether KNewDoc exists.
        Try
            'tm_arch_scandoc_pag 
            Dim Campi As New Collections.Specialized.StringCollection
            Campi.Add("CHIAVE=" & kPage)
            ' Success requires exactly one updated page row. A missing kPage therefore returns
            ' False after logging.
            If Not Utility.SetFlag(DBdata, DBdataTran, "tm_arch_scandoc_pag", KNewDoc, "KDOCUMENTO", Campi) = 1 Then Throw New Exception("er_update_tm_arch_scandoc_pag_" & kPage)

            'Modificata, tutto ok
            Return True
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "OPERAZIONI ETICHETTAGGIO - SCANSIONE DOCUMENTI"
    Function SetEtichettaScanDocAnalizzata(ByVal kEtichetta As Integer) As Boolean
        ' This is the standalone entry point. It wraps the flag update in its own transaction and
        ' commits only if the inner overload returns True.
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'transazione
            DBdataTran = DBdata.BeginTransaction()

            If Not SetEtichettaScanDocAnalizzata(DBdata, DBdataTran, kEtichetta) Then Throw New Exception("er_SetEtichettaScanDocAnalizzata")

            'tutto ok
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch er As Exception
            ' A rollback happens only when BeginTransaction was reached.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(er, Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Marks the label row kEtichetta as analysed by setting ANALIZZATA to True on the caller's
    ''' transaction. A missing row, or more than one matching row, gives False.
    ''' </summary>
    Function SetEtichettaScanDocAnalizzata(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal kEtichetta As Integer) As Boolean
        Try
            'dt_arch_labelts
            Dim Campi As New Collections.Specialized.StringCollection
            Campi.Add("CHIAVE=" & kEtichetta)
            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_arch_labelts", True, "ANALIZZATA", Campi) = 1 Then Throw New Exception("er_update_dt_arch_labelts_" & kEtichetta)

            'Modificata, tutto ok
            Return True
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "gestione autorizzazione doc"
    ''' <summary>
    ''' Copies the enumerator's current row into a new AutorizzazioneDoc, so the caller must already
    ''' have called MoveNext. If any column is missing or cannot be assigned to its property, the
    ''' error is logged and Nothing is returned instead of a partial object.
    ''' </summary>
    Private Function RiempiStrutturaAutorizzazioneDoc(ByVal RigheDati As IEnumerator(Of DataRow)) As AutorizzazioneDoc
        Try
            Dim myStruttura As New AutorizzazioneDoc
            With myStruttura

                .Chiave = RigheDati.Current("CHIAVE")
                .Descrizione = RigheDati.Current("DESCRIZIONE")
                .DocVisual = RigheDati.Current("TIPIDOCVISUAL")
                .DocGest = RigheDati.Current("TIPIDOCGEST")
                .VisualAll = RigheDati.Current("VISUALALL")
                .GestAll = RigheDati.Current("GESTALL")
            End With

            Return myStruttura
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads without a transaction: it passes Nothing so the core overload builds a plain command
    ''' on this private connection.
    ''' </summary>
    Public Function RecuperaAutorizzazioneDoc(ByVal Chiave As Integer) As AutorizzazioneDoc
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim objRis As AutorizzazioneDoc = RecuperaAutorizzazioneDoc(DBData, Nothing, Chiave)
            DBData.Close()
            Return objRis
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'eccezzione passa la chiave
    Public Function RecuperaAutorizzazioneDoc(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As AutorizzazioneDoc
        ' Uses a connection the caller has already opened, with no transaction, and leaves the
        ' connection open.
        Try
            Return RecuperaAutorizzazioneDoc(DBData, Nothing, Chiave)
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The core lookup for authorization headers. Chiave is an Integer, so the concatenated SQL can
    ''' only contain digits and an optional minus sign.
    ''' </summary>
    Public Function RecuperaAutorizzazioneDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As AutorizzazioneDoc
        Try
            Dim strSql As String = "SELECT * FROM an_autdoc WHERE CHIAVE=" & Chiave
            Dim dbComand As OdbcCommand = Nothing
            ' Commands must be enlisted in the pending transaction when there is one, so the
            ' command is built with or without it depending on what the caller passed.
            If DBDataTran Is Nothing Then
                dbComand = New OdbcCommand(strSql, DBData)
            Else
                dbComand = New OdbcCommand(strSql, DBData, DBDataTran)
            End If
            Dim dbAdapter As New OdbcDataAdapter(dbComand)
            Dim dbTable As New DataTable
            dbAdapter.Fill(dbTable)
            Dim TableEnumerator As IEnumerator(Of DataRow)
            TableEnumerator = dbTable.Rows.GetEnumerator()
            Dim objRis As AutorizzazioneDoc
            objRis = Nothing
            ' If no row matches, objRis stays Nothing. If several rows matched, each one
            ' overwrites the last, so the final row read is returned.
            While TableEnumerator.MoveNext()
                objRis = RiempiStrutturaAutorizzazioneDoc(TableEnumerator)
            End While
            Return objRis
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the new authorization key, or -1 on any failure. A key of 0 from the inner call is
    ''' also treated as failure and rolled back.
    ''' </summary>
    Public Function InserisciAutorizzazioneDoc(ByVal Descrizione As String, ByVal DocVisual As String, ByVal DocGest As String, ByVal VisualAll As Boolean, ByVal GestAll As Boolean) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()
            Dim esito As Integer = InserisciAutorizzazioneDoc(DBData, DBDataTran, Descrizione, DocVisual, DocGest, VisualAll, GestAll)
            If Not esito > 0 Then Throw New Exception("Er_Insert")

            'tutto ok, faccio Tran e chiudo DB
            DBDataTran.Commit()
            DBData.Close()
            Return esito
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'aggiunta il 05/02/2008 da gest produzione 
    Public Function InserisciAutorizzazioneDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Descrizione As String, ByVal DocVisual As String,
                                 ByVal DocGest As String, ByVal VisualAll As Boolean, ByVal GestAll As Boolean) As Integer
        ' Inserts an authorization header on the caller's transaction and returns its key, 0 if
        ' the key could not be read back, or -1 on error.
        Try

            Dim strSql As String
            strSql = "INSERT INTO an_autdoc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,DESCRIZIONE,TIPIDOCVISUAL,TIPIDOCGEST,VISUALALL,GESTALL)"
            ' INUSE, PRGINUSE and STATO get fixed literals, PWDATA gets the server timestamp, and
            ' the remaining "?" markers are bound below.
            strSql &= " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',"
            ' The key is computed in the same statement as one more than the current maximum. For
            ' example, existing keys 1, 2 and 7 give 8, and on an empty table COALESCE turns the
            ' NULL maximum into 1.
            strSql &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_autdoc AS NEWK )," 'Chiave
            strSql &= "?," 'Descrizione
            strSql &= "?," 'DocVisual
            strSql &= "?," 'DocGest
            ' The two flags are written inline as the integers returned by Convert_BooleanToInt
            ' rather than as parameters.
            strSql &= Utility.Convert_BooleanToInt(VisualAll) & ","
            strSql &= Utility.Convert_BooleanToInt(GestAll)
            strSql &= ")"

            ' ODBC binds "?" markers by position, not by name, so the seven parameters must be
            ' added in exactly the column order of the markers: USERINUSE, PWUTENTE, PWPROGRAMMA,
            ' DITTA, DESCRIZIONE, TIPIDOCVISUAL, TIPIDOCGEST.
            Dim Comando As New OdbcCommand(strSql, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Appending "" turns a Nothing argument into an empty string before validation and
            ' binding.
            Comando.Parameters.AddWithValue("DESCRIZIONE", Utility.ValidateString(Descrizione & "", TelnoVan.TelnoVan.MatchType.STR_NoApici) & "")
            Comando.Parameters.AddWithValue("TIPIDOCVISUAL", Utility.ValidateString(DocVisual & "", TelnoVan.TelnoVan.MatchType.STR_NoApici) & "")
            Comando.Parameters.AddWithValue("TIPIDOCGEST", Utility.ValidateString(DocGest & "", TelnoVan.TelnoVan.MatchType.STR_NoApici) & "")
            ' The insert must affect exactly one row. Any other count raises an error, which the
            ' catch turns into -1.
            If Not Comando.ExecuteNonQuery() = 1 Then Throw New Exception("Er_InserisciAutorizzazioneDoc")
            'recupera la chiave 
            Dim Risultato As Integer = 0
            ' The key is read back as the highest CHIAVE carrying this session's ID in USERINUSE.
            ' Because the query runs inside the same transaction, it sees the row just inserted.
            strSql = "SELECT MAX(CHIAVE) FROM an_autdoc WHERE USERINUSE = ?"
            Comando = New OdbcCommand(strSql, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            Dim rstrisultato As String = Comando.ExecuteScalar & ""
            ' An empty scalar result leaves Risultato at 0, which the standalone overload treats
            ' as a failed insert.
            If rstrisultato.Trim <> "" Then Risultato = Integer.Parse(rstrisultato)
            Return Risultato

        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Runs the read-then-update sequence in one transaction and commits only if the inner overload
    ''' returns True.
    ''' </summary>
    Public Function ModificaAutorizzazioneDoc(ByVal Chiave As Integer, ByVal Descrizione As String, ByVal DocVisual As String, ByVal DocGest As String, ByVal VisualAll As Boolean, ByVal GestAll As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If Not ModificaAutorizzazioneDoc(DBData, DBDataTran, Chiave, Descrizione, DocVisual, DocGest, VisualAll, GestAll) Then Throw New Exception("Er_Edit")
            'tutto ok, faccio Tran e chiudo DB
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'aggiunta il 05/02/2008 da gest produzione 
    Public Function ModificaAutorizzazioneDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Descrizione As String, ByVal DocVisual As String, ByVal DocGest As String, ByVal VisualAll As Boolean, ByVal GestAll As Boolean) As Boolean

        Try
            ' The existing record is read first, on the same transaction. If the key does not
            ' exist, the lookup returns Nothing, and reading its Chiave throws, which ends in the
            ' logged False path.
            Dim myStruttureTemp As AutorizzazioneDoc = RecuperaAutorizzazioneDoc(DBData, DBDataTran, Chiave)
            ' A non-positive stored key is also rejected before any update is attempted.
            If Not myStruttureTemp.Chiave > 0 Then Throw New Exception("er_RecuperaAutorizzazioneDoc_" & Chiave)

            Dim strSql As String
            strSql = "UPDATE an_autdoc SET"
            strSql &= " PWDATA=CURRENT_TIMESTAMP,"
            strSql &= " PWUTENTE=?,"
            strSql &= " PWPROGRAMMA=?,"
            strSql &= " STATO='',"
            strSql &= " DITTA=?,"
            strSql &= " DESCRIZIONE=?,"
            strSql &= " TIPIDOCVISUAL=?,"
            strSql &= " TIPIDOCGEST=?,"
            ' Flags are inlined as integers, exactly as in the insert, so both methods store the
            ' same representation.
            strSql &= " VISUALALL=" & Utility.Convert_BooleanToInt(VisualAll) & ","
            strSql &= " GESTALL=" & Utility.Convert_BooleanToInt(GestAll)
            ' The WHERE clause uses the key read back from the database rather than the argument;
            ' the two match whenever the lookup succeeded.
            strSql &= " WHERE CHIAVE=" & myStruttureTemp.Chiave

            ' Positional binding again: the six parameters must follow the order PWUTENTE,
            ' PWPROGRAMMA, DITTA, DESCRIZIONE, TIPIDOCVISUAL, TIPIDOCGEST.
            Dim Comando As New OdbcCommand(strSql, DBData, DBDataTran)
            Comando.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            Comando.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Unlike the insert, each text value is trimmed before validation. For example, "
            ' Fatture " is passed on as "Fatture".
            Comando.Parameters.AddWithValue("DESCRIZIONE", Utility.ValidateString((Descrizione & "").Trim, TelnoVan.TelnoVan.MatchType.STR_NoApici) & "")
            Comando.Parameters.AddWithValue("TIPIDOCVISUAL", Utility.ValidateString((DocVisual & "").Trim, TelnoVan.TelnoVan.MatchType.STR_NoApici) & "")
            Comando.Parameters.AddWithValue("TIPIDOCGEST", Utility.ValidateString((DocGest & "").Trim, TelnoVan.TelnoVan.MatchType.STR_NoApici) & "")
            ' Exactly one row must change, otherwise the method fails and the caller rolls back.
            If Not Comando.ExecuteNonQuery() = 1 Then Throw New Exception("ER_UpdateAutorizzazioneDoc_" & Chiave)

            Return True
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deleting an authorization removes several rows, so the transaction makes the access rows and
    ''' the header disappear together or not at all.
    ''' </summary>
    Public Function EliminaAutorizzazione(ByVal ChiaveAutorizzazione As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()
            If Not EliminaAutorizzazione(DBData, DBDataTran, ChiaveAutorizzazione) Then Throw New Exception("er_EliminaAutorizzazione")

            'tutto ok, faccio Tran e chiudo DB
            DBDataTran.Commit()
            DBData.Close()
            Return True
        Catch er As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(er, Login.Utente)
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every access row for the authorization first, then the header, on the caller's
    ''' transaction. If any delete fails, the method returns False before the header is touched, and
    ''' the caller's rollback restores the rows already removed.
    ''' </summary>
    Public Function EliminaAutorizzazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAutorizzazione As Integer) As Boolean
        Try
            Dim TestaChiave As Collections.Specialized.StringCollection = Nothing

            Dim ListaAccessi As System.Collections.ArrayList
            ' The list is expected to hold AccessoAutorizzazioneDoc items. A Nothing result would
            ' throw on Count and end in False.
            ListaAccessi = RecuperaAccessiAutorizzazioni_DaChiaveAutoriz(DBData, DBDataTran, ChiaveAutorizzazione)
            If ListaAccessi.Count > 0 Then
                For Each myAccesso As AccessoAutorizzazioneDoc In ListaAccessi
                    ' A fresh condition collection is built for each access row, so each delete
                    ' targets only that row's own key.
                    TestaChiave = New Collections.Specialized.StringCollection
                    TestaChiave.Add("CHIAVE=" & myAccesso.Chiave)
                    ' Each access-row delete must report at least one row. Otherwise the whole
                    ' deletion fails with the authorization key in the message.
                    If Not Utility.DeleteRecord(DBData, DBDataTran, "dt_autdoc", TestaChiave, True) > 0 Then Throw New Exception("er_EliminaAccessoAutorizzazione_" & ChiaveAutorizzazione)
                Next
            End If
            'cancella autorizzazione
            TestaChiave = New Collections.Specialized.StringCollection
            TestaChiave.Add("CHIAVE=" & ChiaveAutorizzazione)
            ' Deleting a header key that does not exist reports no rows, so the method returns
            ' False.
            If Not Utility.DeleteRecord(DBData, DBDataTran, "an_autdoc", TestaChiave, True) > 0 Then Throw New Exception("er_EliminaAutorizzazione_" & ChiaveAutorizzazione)
            Return True
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the enumerator's current dt_autdoc row into an AccessoAutorizzazioneDoc. As with the
    ''' header mapper, any column read or assignment error yields Nothing after logging.
    ''' </summary>
    Private Function RiempiStrutturaAccessoAutorizzazioneDoc(ByVal RigheDati As IEnumerator(Of DataRow)) As AccessoAutorizzazioneDoc
        Try
            Dim myAccesso As New AccessoAutorizzazioneDoc
            With myAccesso
                .Chiave = RigheDati.Current("CHIAVE")
                .ChiaveAutoriz = RigheDati.Current("CHIAVEAUTORIZ")
                .Utente = RigheDati.Current("UTENTE")
                .Gruppo = RigheDati.Current("GRUPPO")
            End With

            Return myAccesso
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This is the standalone read of a single access row on a private, non-transactional
    ''' connection.
    ''' </summary>
    Public Function RecuperaAccessoAutorizzazioneDoc(ByVal Chiave As Integer) As AccessoAutorizzazioneDoc
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim objRis As AccessoAutorizzazioneDoc = RecuperaAccessoAutorizzazioneDoc(DBData, Nothing, Chiave)
            DBData.Close()
            Return objRis
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'eccezzione passa la chiave
    Public Function RecuperaAccessoAutorizzazioneDoc(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As AccessoAutorizzazioneDoc
        ' Reuses the caller's open connection without a transaction and does not close it.
        Try
            Return RecuperaAccessoAutorizzazioneDoc(DBData, Nothing, Chiave)
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one access row by its own CHIAVE, not by the authorization key. It returns Nothing
    ''' when there is no match and the last matching row when there are several.
    ''' </summary>
    Public Function RecuperaAccessoAutorizzazioneDoc(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As AccessoAutorizzazioneDoc
        Try
            Dim strSql As String = "SELECT * FROM dt_autdoc WHERE CHIAVE=" & Chiave
            Dim dbComand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                dbComand = New OdbcCommand(strSql, DBData)
            Else
                dbComand = New OdbcCommand(strSql, DBData, DBDataTran)
            End If
            Dim dbAdapter As New OdbcDataAdapter(dbComand)
            Dim dbTable As New DataTable
            dbAdapter.Fill(dbTable)
            Dim TableEnumerator As IEnumerator(Of DataRow)
            TableEnumerator = dbTable.Rows.GetEnumerator()
            Dim objRis As AccessoAutorizzazioneDoc
            objRis = Nothing
            While TableEnumerator.MoveNext()
                objRis = RiempiStrutturaAccessoAutorizzazioneDoc(TableEnumerator)
            End While
            Return objRis
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the users linked to an authorization, using a private connection opened and closed
    ''' here.
    ''' </summary>
    Public Function RecuperaUtentiAutorizzati(ByVal ChiaveAutorizzazione As Integer) As System.Collections.ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim objRis As System.Collections.ArrayList = RecuperaUtentiAutorizzati(DBData, Nothing, ChiaveAutorizzazione)
            DBData.Close()
            Return objRis
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    'eccezzione passa la chiave
    Public Function RecuperaUtentiAutorizzati(ByRef DBData As OdbcConnection, ByVal ChiaveAutorizzazione As Integer) As System.Collections.ArrayList
        ' Uses the caller's connection without a transaction.
        Try
            Return RecuperaUtentiAutorizzati(DBData, Nothing, ChiaveAutorizzazione)
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects UTENTE from every access row whose CHIAVEAUTORIZ matches. An authorization with no
    ''' access rows yields an empty list, while a query error yields Nothing, so callers can tell
    ''' the two cases apart.
    ''' </summary>
    Public Function RecuperaUtentiAutorizzati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveAutorizzazione As Integer) As System.Collections.ArrayList
        Try
            Dim strSql As String = "SELECT UTENTE FROM dt_autdoc WHERE CHIAVEAUTORIZ=" & ChiaveAutorizzazione
            Dim dbComand As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                dbComand = New OdbcCommand(strSql, DBData)
            Else
                dbComand = New OdbcCommand(strSql, DBData, DBDataTran)
            End If
            Dim dbAdapter As New OdbcDataAdapter(dbComand)
            Dim dbTable As New DataTable
            dbAdapter.Fill(dbTable)
            Dim TableEnumerator As IEnumerator(Of DataRow)
            TableEnumerator = dbTable.Rows.GetEnumerator()
            Dim objRis As New System.Collections.ArrayList
            While TableEnumerator.MoveNext()
                ' Values are added exactly as read, with no conversion or duplicate removal, so a
                ' user appearing in two access rows appears twice in the list.
                objRis.Add(TableEnumerator.Current("UTENTE"))
            End While
            Return objRis
        Catch er As Exception
            Utility.LogRecord(er, Login.Utente)
            Return Nothing

        End Try
    End Function
#End Region

End Class
