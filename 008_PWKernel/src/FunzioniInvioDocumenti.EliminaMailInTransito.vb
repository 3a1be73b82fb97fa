' Manages the queue of outgoing mails kept in three tables: dt_arch_mailtr holds one row per mail,
' while dt_arch_mailatr_des and dt_arch_mailatr_doc hold its recipients and attached documents,
' linked through CHIAVEMAIL to the mail's CHIAVE. The deletion methods first select mail keys,
' either by communication and holder or by session. For each key they remove the mail row, then
' its recipients, then its documents, all on the caller's connection and transaction, so the first
' failing step makes the whole call return False. The overloads that take no connection open their
' own connection and transaction, commit on success and roll back on failure. AccodaMailNoTransito
' writes one mail per usable recipient, attaches every listed document to each mail, then marks
' each distinct document as queued for sending.
Imports System.Data.Odbc

Imports TelnoVan.TelnoVan

Imports TelnoVan.Extensions

Partial Public Class FunzioniInvioDocumenti

#Region " Variabili "

#End Region

#Region " MailInTransito_Documenti "

    ''' <summary>
    ''' Inserisce il documento da allegare all'email da inviare
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveMail">Chiave Mail</param>
    ''' <param name="Documento">Documento</param>
    ''' <returns>Chiave</returns>
    ''' <remarks></remarks>
    Private Function InsericiMailInTransito_Documenti(ByRef DBdata As Odbc.OdbcConnection, _
                                                      ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                      ByVal ChiaveMail As Integer, _
                                                      ByVal Documento As FunzioniDocumentale.DocumentProperty) As Integer

        ' Any exception, including the failed row count check below, is logged and turns into -1.
        ' A caller therefore gets -1 for an error and 0 when the insert worked but no key could be
        ' read back.
        Try

            'Nuovo Campo Comunicazione che serve per identificare a quale comunicazione è riferita l'email
            Dim SQLInsert As String = "INSERT INTO dt_arch_mailatr_doc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            ' The column list and the VALUES list below must stay in the same order. The first
            ' eight columns are lock and audit fields, and STATO is always written as an empty
            ' string.
            SQLInsert &= "CHIAVEMAIL,CODICEDOC,NUMERODOC,TIPODOC,DATADOC,VERSIONEDOC,MIMEDOC,DESCRIZIONEDOC,TIPOPERCORSODOC,PERCORSODOC,CONTROLLOFILE,CONTROLLOFILEUTENTE,COMUNICAZIONE,OBSOLETO)"
            ' INUSE is concatenated as a literal, and USERINUSE and PRGINUSE become placeholders.
            ' ODBC binds ? markers by position, so the five parameters added after the statement
            ' must follow the marker order: USERINUSE, PRGINUSE, PWUTENTE, PWPROGRAMMA, DITTA.
            SQLInsert &= " VALUES(" & Utility.Convert_BooleanToInt(Documento.Inuse) & ",?,?,"
            ' PWDATA takes the database server's timestamp rather than a client value. The three
            ' markers that follow are filled with the login's user, tab application and company.
            SQLInsert &= "CURRENT_TIMESTAMP,?,?,?,'',"

            ' Numeric fields are appended without quotes, so they reach the database as number
            ' literals. Each value carries its own trailing comma.
            SQLInsert &= ChiaveMail & ","
            SQLInsert &= Documento.Codice & ","
            ' Text fields are passed through ValidateString with Letterale and wrapped in single
            ' quotes. Appending "" turns a Nothing value into an empty string before the call.
            SQLInsert &= "'" & Utility.ValidateString(Documento.Numero & "", TelnoVan.TelnoVan.MatchType.Letterale) & "',"
            SQLInsert &= "'" & Utility.ValidateString(Documento.TipoDocumento & "", TelnoVan.TelnoVan.MatchType.Letterale) & "',"
            ' Data and Versione are appended unquoted, exactly as their text form comes out, so
            ' that text must already be a valid SQL value for DATADOC and VERSIONEDOC.
            SQLInsert &= Documento.Data & ","
            SQLInsert &= Documento.Versione & ","
            SQLInsert &= "'" & Utility.ValidateString(Documento.Mime & "", TelnoVan.TelnoVan.MatchType.Letterale) & "',"
            SQLInsert &= "'" & Utility.ValidateString(Documento.Descrizione & "", TelnoVan.TelnoVan.MatchType.Letterale) & "',"

            ' Maps the path type to the stored word, for example Relativo becomes 'RELATIVO'. A
            ' value not listed here appends nothing, not even the comma, so the value count no
            ' longer matches the column list and the insert ends in -1.
            Select Case Documento.TipoPercorso
                Case FunzioniDocumentale.TipoPercorso.Assoluto
                    SQLInsert &= "'ASSOLUTO',"
                Case FunzioniDocumentale.TipoPercorso.Relativo
                    SQLInsert &= "'RELATIVO',"
                Case FunzioniDocumentale.TipoPercorso.Database
                    SQLInsert &= "'DATABASE',"
                Case FunzioniDocumentale.TipoPercorso.Arxivar
                    SQLInsert &= "'ARXIVAR',"
                Case FunzioniDocumentale.TipoPercorso.PWArchivio
                    SQLInsert &= "'PWARCHIVIO',"
            End Select

            SQLInsert &= "'" & Utility.ValidateString(Documento.File & "", TelnoVan.TelnoVan.MatchType.Letterale) & "',"

            ' The file check is stored as a single letter: C for Corretto, E for Errato, P for
            ' Parziale. Any other value leaves the value list one item short, like the path type.
            Select Case Documento.ControlloFile
                Case FunzioniDocumentale.ControlloFile.Corretto
                    SQLInsert &= "'C',"
                Case FunzioniDocumentale.ControlloFile.Errato
                    SQLInsert &= "'E',"
                Case FunzioniDocumentale.ControlloFile.Parziale
                    SQLInsert &= "'P',"
            End Select

            ' The user's file check uses the same enum and the same letter mapping as
            ' ControlloFile.
            Select Case Documento.ControlloFileUtente
                Case FunzioniDocumentale.ControlloFile.Corretto
                    SQLInsert &= "'C',"
                Case FunzioniDocumentale.ControlloFile.Errato
                    SQLInsert &= "'E',"
                Case FunzioniDocumentale.ControlloFile.Parziale
                    SQLInsert &= "'P',"
            End Select

            SQLInsert &= Documento.Comunicazione & ","

            ' Obsoleto is the last value, so the closing parenthesis of VALUES is appended here
            ' together with it.
            SQLInsert &= Utility.Convert_BooleanToInt(Documento.Obsoleto) & ")"

            ' The command is bound to the caller's transaction, so the row only becomes permanent
            ' when the caller commits.
            Dim Comando As New Odbc.OdbcCommand(SQLInsert, DBdata, DBdataTran)
            Comando.Parameters.AddWithValue("?", Documento.UserInuse & "")
            Comando.Parameters.AddWithValue("?", Documento.PrgInuse & "")
            Comando.Parameters.AddWithValue("?", Login.Utente & "")
            Comando.Parameters.AddWithValue("?", Login.ApplicazioneDelTab & "")
            Comando.Parameters.AddWithValue("?", Login.Azienda & "")
            ' Exactly one affected row counts as success. Any other count throws and the method
            ' returns -1.
            If Comando.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InsericiMailDaInviare_Documenti_Dati")

            Dim Chiave As Integer = 0
            ' The new key is read back as the highest CHIAVE in dt_arch_mailatr_doc among the rows
            ' of this mail and document, inside the same transaction as the insert. If no value
            ' comes back, the method returns 0, and callers treat any value of 0 or less as a failure.
            SQLInsert = "SELECT MAX(CHIAVE) FROM dt_arch_mailatr_doc"
            SQLInsert &= " WHERE CHIAVEMAIL=? AND CODICEDOC=?"
            Comando = New Odbc.OdbcCommand(SQLInsert, DBdata, DBdataTran)
            ' The names given here are ignored by ODBC. The values bind by position to the two ?
            ' markers: CHIAVEMAIL first, then CODICEDOC.
            Comando.Parameters.AddWithValue("@CHIAVEMAIL", ChiaveMail)
            Comando.Parameters.AddWithValue("@CODICEDOC", Documento.Codice)
            Dim SubId As Object = Comando.ExecuteScalar()
            If SubId IsNot Nothing AndAlso SubId IsNot DBNull.Value Then
                ' The scalar is converted to text and parsed. A value outside the Integer range
                ' throws and is reported as -1.
                Chiave = Integer.Parse(SubId)
            End If

            InsericiMailInTransito_Documenti = Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InsericiMailInTransito_Documenti = -1
        End Try

    End Function

#End Region

#Region " EliminaMailInTransito "

    ''' <summary>
    ''' Elimina le mail in transito della comunicazione e dell'intestatario nella tabella dt_arch_mailtr
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="Chiave">Chiave della Comunicazione</param>
    ''' <param name="CodiceIntestatario">Codice Intestatario</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>

    Public Function EliminaMailInTransitoDaChiaveComunicazione(ByRef DBdata As Odbc.OdbcConnection,
                                         ByRef DBdataTran As Odbc.OdbcTransaction,
                                         ByVal Chiave As Integer,
                                         ByVal CodiceIntestatario As String) As Boolean

        ' Selects the keys of the mails belonging to one communication and one holder, then
        ' deletes each mail with its recipients and documents. If nothing matches, the loop does
        ' nothing and the method returns True. Deletions already done before a failure are left
        ' for the caller's transaction to keep or roll back.
        Try

            Dim SQLSelect As String = "SELECT CHIAVE FROM dt_arch_mailtr"
            ' Chiave is concatenated as a number, while the holder code is bound to the single ?
            ' marker.
            SQLSelect &= " WHERE COMUNICAZIONE = " & Chiave & " AND CODICEINTESTATARIO = ?"
            Dim Comando As Odbc.OdbcCommand = Nothing
            ' A Nothing transaction is accepted, and the select then runs on the connection alone.
            ' The same transaction value, Nothing included, is passed on to every delete below.
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SQLSelect, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(SQLSelect, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("?", CodiceIntestatario & "")
            Dim da As New Odbc.OdbcDataAdapter(Comando)
            Dim dt As New DataTable
            ' All keys are loaded into memory before any deletion starts, so removing rows from
            ' dt_arch_mailtr does not disturb the set being looped over.
            da.Fill(dt)

            For Each dr As Object In dt.Rows
                ' Order per key: the mail row first, which must delete exactly one row, then its
                ' recipients, then its documents. The first step that returns False stops the loop
                ' through the thrown exception.
                If Not EliminaMailInTransito_Dati(DBdata, DBdataTran, dr("CHIAVE")) Then Throw New Exception("er_EliminaMailInTransito_Dati")
                If Not EliminaMailInTransito_Destinatari(DBdata, DBdataTran, dr("CHIAVE")) Then Throw New Exception("er_EliminaMailInTransito_Destinatari")
                If Not EliminaMailInTransito_Documenti(DBdata, DBdataTran, dr("CHIAVE")) Then Throw New Exception("er_EliminaMailInTransito_Documenti")
            Next

            EliminaMailInTransitoDaChiaveComunicazione = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaMailInTransitoDaChiaveComunicazione = False
        End Try

    End Function

    ''' <summary>
    ''' Restituisce la cancellazione della mail tramite la SESSIONID nella tabella dt_arch_mailtr
    ''' </summary>
    ''' <param name="EliminaInteroLogin">True elimina le trasmissioni di tutte le sessioni dello stesso login, False elimina soltanto le trasmissioni correlate alla sessione citata "SessionID"</param>
    ''' <param name="SessionID">Parametro della Sessione</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>

    Public Function EliminaMailInTransitoDaSessionID(ByVal EliminaInteroLogin As Boolean, ByVal SessionID As String) As Boolean

        ' Wraps the transactional overload in its own connection and one transaction, so either
        ' all of the session's deletions and unlocks persist or none do.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure as False instead of throwing. This check turns
            ' False into an exception so the code reaches the rollback.
            If Not EliminaMailInTransitoDaSessionID(DBdata, DBdataTran, EliminaInteroLogin, SessionID) Then Throw New Exception("er_EliminaMailInTransitoDaSessionID")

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
            ' On success the connection was already closed before Return. This line closes it
            ' after a failure.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' Restituisce la cancellazione della mail tramite la SESSIONID nella tabella dt_arch_mailtr
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="EliminaInteroLogin">True elimina le trasmissioni di tutte le sessioni dello stesso login, False elimina soltanto le trasmissioni correlate alla sessione citata "SessionID"</param>
    ''' <param name="SessionID">Parametro della Sessione</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function EliminaMailInTransitoDaSessionID(ByRef DBdata As Odbc.OdbcConnection,
                                                     ByRef DBdataTran As Odbc.OdbcTransaction,
                                                     ByVal EliminaInteroLogin As Boolean,
                                                     ByVal SessionID As String) As Boolean

        ' Selects the mail keys of a session, or of every session of the current login, and
        ' deletes each mail with its recipients and documents. It then releases record locks
        ' through SbloccaRecord, and any failing step gives False.
        Try

            Dim SQLSelect As String = "SELECT CHIAVE FROM dt_arch_mailtr"
            Dim Parametro As String = String.Empty

            ' The whole-login case matches by prefix. With IDLogin 17 the pattern is "17%", which
            ' selects every SESSIONID that begins with 17.
            If EliminaInteroLogin Then
                SQLSelect &= " WHERE SESSIONID LIKE ?"
                Parametro = Login.IDLogin & "%"
            Else
                ' The literal text "SessionID" means the current login's session. Any other text
                ' is used as the session ID itself.
                If SessionID = "SessionID" Then
                    SQLSelect &= " WHERE SESSIONID=?"
                    Parametro = Login.SessionID & ""
                Else
                    SQLSelect &= " WHERE SESSIONID=?"
                    Parametro = SessionID & ""
                End If
            End If

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SQLSelect, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(SQLSelect, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("?", Parametro)
            Dim da As New Odbc.OdbcDataAdapter(Comando)
            Dim dt As New DataTable
            da.Fill(dt)

            ' Same per-key order as in the communication-based deletion: the mail row, then
            ' recipients, then documents.
            For Each dr As Object In dt.Rows
                If Not EliminaMailInTransito_Dati(DBdata, DBdataTran, dr("CHIAVE")) Then Throw New Exception("er_EliminaMailInTransito_Dati")
                If Not EliminaMailInTransito_Destinatari(DBdata, DBdataTran, dr("CHIAVE")) Then Throw New Exception("er_EliminaMailInTransito_Destinatari")
                If Not EliminaMailInTransito_Documenti(DBdata, DBdataTran, dr("CHIAVE")) Then Throw New Exception("er_EliminaMailInTransito_Documenti")
            Next

            ' SbloccaRecord gets the flag and the SessionID exactly as received, not the resolved
            ' Parametro, and only runs after every mail has been deleted.
            If Not SbloccaRecord(DBdata, DBdataTran, EliminaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecord")

            EliminaMailInTransitoDaSessionID = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaMailInTransitoDaSessionID = False
        End Try

    End Function

    ''' <summary>
    ''' elimina i dati della mail
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveMail">Chiave della mail</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>

    Private Function EliminaMailInTransito_Dati(ByRef DBdata As Odbc.OdbcConnection,
                                                ByRef DBdataTran As Odbc.OdbcTransaction,
                                                ByVal ChiaveMail As Integer) As Boolean

        ' Removes the mail row itself. The key is concatenated into the WHERE condition that is
        ' handed to Utility.DeleteRecord.
        Try

            Dim Where As New Specialized.StringCollection()
            Where.Add("CHIAVE=" & ChiaveMail)

            ' Exactly one deleted row is required. If no row has that CHIAVE, or several do, the
            ' method returns False.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_arch_mailtr", Where, True) <> 1 Then Throw New Exception("er_EliminaMailInTransito_Dati")

            EliminaMailInTransito_Dati = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaMailInTransito_Dati = False
        End Try

    End Function

    ''' <summary>
    ''' elimina i destinatari delle email
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveMail">Chiave della mail</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>

    Private Function EliminaMailInTransito_Destinatari(ByRef DBdata As Odbc.OdbcConnection,
                                                       ByRef DBdataTran As Odbc.OdbcTransaction,
                                                       ByVal ChiaveMail As Integer) As Boolean

        ' Removes every recipient row of the mail.
        Try

            Dim Where As New Specialized.StringCollection()
            Where.Add("CHIAVEMAIL=" & ChiaveMail)

            ' Any count of zero or more is accepted, so a mail without recipients still succeeds.
            ' Only a negative result counts as a failure.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_arch_mailatr_des", Where, True) < 0 Then Throw New Exception("er_EliminaMailInTransito_Destinatari")

            EliminaMailInTransito_Destinatari = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaMailInTransito_Destinatari = False
        End Try

    End Function

    ''' <summary>
    ''' elimina i documenti da allegare alle email
    ''' </summary>
    ''' <param name="DBdata">Connessione</param>
    ''' <param name="DBdataTran">Transazione</param>
    ''' <param name="ChiaveMail">Chiave della mail</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>

    Private Function EliminaMailInTransito_Documenti(ByRef DBdata As Odbc.OdbcConnection,
                                                     ByRef DBdataTran As Odbc.OdbcTransaction,
                                                     ByVal ChiaveMail As Integer) As Boolean
        ' Removes every attachment row of the mail, matched on CHIAVEMAIL. Zero rows is still a
        ' success.
        Try

            Dim Where As New Specialized.StringCollection()
            Where.Add("CHIAVEMAIL=" & ChiaveMail)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_arch_mailatr_doc", Where, True) < 0 Then Throw New Exception("er_EliminaMailInTransito_Documenti")

            EliminaMailInTransito_Documenti = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaMailInTransito_Documenti = False
        End Try

    End Function

    ''' <summary>
    ''' Removes the attachment rows of one document from every queued mail, whatever CHIAVEMAIL they
    ''' belong to. Zero rows is success, and a failure reuses the documents error text.
    ''' </summary>
    Private Function EliminaMailInTransito_Documento(ByRef DBdata As OdbcConnection,
                                                     ByRef DBdataTran As OdbcTransaction,
                                                     ByVal CodiceDocumento As Integer) As Boolean

        Try

            Dim Where As New Specialized.StringCollection()
            Where.Add("CODICEDOC=" & CodiceDocumento)

            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_arch_mailatr_doc", Where, True) < 0 Then Throw New Exception("er_EliminaMailInTransito_Documenti")

            EliminaMailInTransito_Documento = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaMailInTransito_Documento = False
        End Try

    End Function


#End Region

#Region " AccodaMailXInvio "

    ''' <summary>
    ''' Opens two connections with the same connection string: DBdata carries a transaction for the
    ''' writes, and dbDataRead has none. All options are passed unchanged to the transactional
    ''' overload.
    ''' </summary>
    Public Function AccodaMailXInvio(ByVal SessionID As String, _
                                     ByVal ControllaOpzioni As ControllaOpzioniAccodaMailXInvio,
                                     ByVal OpzioneListaDestinatari As String, _
                                     ByVal OpzioneListaDocumenti As String, _
                                     ByVal OpzioneIndirizzoInvio As String,
                                     ByVal opzMailCC As String, _
                                     ByVal opzMailCCN As String, _
                                     ByVal OpzioneConfermaLettura As Boolean, _
                                     ByVal FiltraTipiDocAutorizzati As Boolean, _
                                     ByVal filtraCodDocs As String) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        ' dbDataRead is handed to the overload without a transaction, so nothing done on it is
        ' part of the commit or the rollback below.
        Dim dbDataRead As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            If Not AccodaMailXInvio(DBdata, DBdataTran, dbDataRead, SessionID,
                                    ControllaOpzioni, OpzioneListaDestinatari,
                                    OpzioneListaDocumenti, OpzioneIndirizzoInvio, opzMailCC, opzMailCCN, OpzioneConfermaLettura, FiltraTipiDocAutorizzati, filtraCodDocs) Then Throw New Exception("er_AccodaMailXInvio")

            ' The commit happens only after the overload returned True. The read connection is
            ' closed afterwards whatever it was used for.
            DBdataTran.Commit()

            DBdata.Close()
            dbDataRead.Close()

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)
            ' Only the work on DBdata is undone. dbDataRead has no transaction to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False

        Finally
            ' Both connections are closed here if an exception left either of them open.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
            If dbDataRead.State <> ConnectionState.Closed Then dbDataRead.Close()
        End Try

    End Function

#End Region

#Region " AccodaMailNoTransito "

    ''' <summary>
    ''' Accoda le mail da inviare ai destinatari con i documenti associati
    ''' </summary>
    ''' <param name="Intestatario">Codice Intestatario</param>
    ''' <param name="DbDataTran">Transazione</param>
    ''' <param name="objModello">Informazioni del modello</param>
    ''' <param name="Comunicazione">Codice Comunicazione</param>
    ''' <param name="ListaDestinatari">Destinatari della comunicazione</param>
    ''' <param name="ListaDocumenti">Documenti Associati alla comunicazione</param>
    ''' <param name="dbDataRead">Connessione in lettura</param>        
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function AccodaMailNoTransito(ByRef DBdata As OdbcConnection,
                                         ByRef DbDataTran As OdbcTransaction,
                                         ByVal dbDataRead As OdbcConnection,
                                         ByVal Intestatario As String,
                                         ByVal objModello As FunzioniPagineSito.ModelloMail,
                                         ByVal Comunicazione As Integer,
                                         ByVal ListaDestinatari As List(Of FunzioniInvioDocumenti.DestinatarioMailInTransito),
                                         ByVal ListaDocumenti As List(Of Integer),
                                         ByVal DescTipoDoc As String) As Boolean

        ' Works on the caller's connection and transaction and never commits or rolls back. On
        ' failure it only logs and returns False, leaving the transaction to the caller.
        Try

            Dim funDoc As New FunzioniDocumentale(Login)
            Dim funPag As New FunzioniPagineSito(Login)

            Dim hastTipoDocGruppoDoc As Hashtable = funDoc.RecuperaHashTipoGruppoDoc(dbDataRead)

            ' Collects each document ID once, even when it is attached to several mails, so its
            ' send status is set only once.
            Dim docsInSendingMail As New HashSet(Of Integer)

            Dim DbModelloMail_mailSender As String = objModello.mailSender
            Dim DbModelloMail_mailCC As String = objModello.mailCC
            Dim DbModelloMail_mailCCN As String = objModello.mailCCN
            Dim DbModelloMail_cnfLettura As Boolean = objModello.confermaLettura
            Dim DbModelloMail_FeedBack As Boolean = objModello.FeedBack

            Dim objComunicazione As New Comunicazione()

            ' The communication is only loaded when its code is positive. A loaded record with
            ' Codice 0 or less is treated as not found and throws.
            If Comunicazione > 0 Then
                objComunicazione = RecuperaInformazioniComunicazione(dbDataRead, Comunicazione)
                If objComunicazione.Codice <= 0 Then Throw New Exception("er_RecuperaInformazioniComunicazione_" & Comunicazione)
            End If

            ' Starts at the current time and is passed to every AccodaMailXInvio_Dati call after
            ' AccodaMailXInvio_CalcOraInvio has run. When a model code is present, the model's
            ' minimum hour and daily limit are used even if a communication is also given.
            Dim dataTimeInvio As DateTime = DateTime.Now

            If objModello.codice.IsNotEmpty Then
                If Not Me.AccodaMailXInvio_CalcOraInvio(DBdata, DbDataTran, objModello.codice, 0, objModello.oraMinInvMail, objModello.nMaxDailyMail, dataTimeInvio) Then Throw New Exception("er_AccodaMailXInvio_CalcOraInvio_MODELLO" + objModello.codice)
            ElseIf Comunicazione > 0 Then
                If Not Me.AccodaMailXInvio_CalcOraInvio(DBdata, DbDataTran, String.Empty, objComunicazione.Codice, objComunicazione.OraMinInvMail, objComunicazione.NMaxDailyMail, dataTimeInvio) Then Throw New Exception("er_AccodaMailXInvio_CalcOraInvio_COMUNICAZINE" & objComunicazione.Codice)
            End If

            Dim isFirstDest As Boolean = True

            For Each objDestinatarioMailInTransito In ListaDestinatari

                ' A recipient without an address gets no mail, and it does not count as the first
                ' recipient for CC and CCN.
                If objDestinatarioMailInTransito.IndirizzoDestinatario.IsEmpty Then
                    Continue For
                End If

                ' With an empty document list every recipient is skipped. No mail is queued and
                ' the method still returns True.
                If ListaDocumenti.Count <= 0 Then Continue For

                ' Without a model code and without a communication, nothing is queued either, and
                ' the method returns True.
                If objModello.codice.IsEmpty AndAlso Comunicazione <= 0 Then Continue For

                Dim dest_DbModelloMail_mailCC As String = DbModelloMail_mailCC
                Dim dest_DbModelloMail_mailCCN As String = DbModelloMail_mailCCN

                ' CC and CCN go only on the first mail actually written. With recipients A (no
                ' address), B and C, B's mail gets the model's CC and CCN and C's mail gets none.
                If Not isFirstDest Then
                    dest_DbModelloMail_mailCC = String.Empty
                    dest_DbModelloMail_mailCCN = String.Empty
                End If

                isFirstDest = False

                Dim IDInserimentoMail As Integer = Me.AccodaMailXInvio_Dati(DBdata,
                                                                DbDataTran,
                                                                Intestatario,
                                                                objDestinatarioMailInTransito.TipoDestinatario & "",
                                                                objDestinatarioMailInTransito.CodiceDestinatario & "",
                                                                objDestinatarioMailInTransito.CodiceContattoDest,
                                                                objDestinatarioMailInTransito.IndirizzoDestinatario,
                                                                Login.Utente,
                                                                DbModelloMail_mailSender,
                                                                objModello.codice,
                                                                Comunicazione,
                                                                objDestinatarioMailInTransito.DimensioniMassimeMail,
                                                                dest_DbModelloMail_mailCC,
                                                                dest_DbModelloMail_mailCCN,
                                                                DbModelloMail_cnfLettura,
                                                                DbModelloMail_FeedBack,
                                                                DescTipoDoc,
                                                                dataTimeInvio)

                ' A key of 0 or less from AccodaMailXInvio_Dati means the mail row was not
                ' written, and it aborts the whole call.
                If IDInserimentoMail <= 0 Then
                    Throw New Exception("er_AccodaMailXInvio_Dati")
                Else

                    ' Every document is attached to every mail. Two recipients and three documents
                    ' give two mail rows, six attachment rows and three status updates.
                    For Each idDoc As Integer In ListaDocumenti

                        If Me.AccodaMailXInvio_Documenti(DBdata,
                                                         DbDataTran,
                                                         IDInserimentoMail,
                                                         idDoc) <= 0 Then Throw New Exception("er_AccodaMailXInvio_Documenti")

                        docsInSendingMail.Add(idDoc)

                    Next

                End If

            Next

            ' Documents are marked InCodaInvio only after all mails and attachments have been
            ' written, inside the same transaction.
            For Each idDoc As Integer In docsInSendingMail
                If Not funDoc.SettaStatoInvioDocumento(DBdata,
                                                       DbDataTran,
                                                       idDoc,
                                                       FunzioniDocumentale.StatoInvioDocumento.InCodaInvio) Then Throw New Exception("er_SettaStatoInvioDocumento")
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

End Class
