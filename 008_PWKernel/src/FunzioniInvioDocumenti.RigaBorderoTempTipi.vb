' Declares record structures and enums used by the document-mailing functions, and manages
' temporary rows of a carrier bordero (delivery-note list). Inserting a row reads the current
' highest row key and the carrier's latest bordero key inside the caller's transaction, looks up
' the delivery-note number, then writes the row with the next key. Deleting is layered: one
' wrapper opens its own connection and the other uses a given connection, each starting a
' transaction. Both delegate to the transactional delete, commit on success and roll back on
' failure. Every routine logs exceptions and reports failure as False instead of throwing.
Partial Public Class FunzioniInvioDocumenti

    ''' <summary>
    ''' Struttura contenente il DestinatarioMailInTransito (tutti i campi della tabella dt_documentiinviatomprw)
    ''' </summary>
    ''' <remarks></remarks>
    Structure DestinatarioMailInTransito
        Dim Chiave As Integer
        Dim ChiaveMail As Integer
        Dim TipoDestinatario As String
        Dim CodiceDestinatario As String
        Dim CodiceContattoDest As Integer
        Dim IndirizzoDestinatario As String
        Dim DimensioniMassimeMail As Integer    'USO8C17 modifica 26-09-2017
    End Structure

    ''' <summary>
    ''' Struttura contenente il DocMailInTransito (tutti i campi della tabella dt_documentiinviatompdr)
    ''' </summary>
    ''' <remarks></remarks>
    Structure DocMailInTransito
        Dim Inuse As Boolean
        Dim UserInuse As String
        Dim PrgInuse As String
        Dim Chiave As Integer
        Dim ChiaveMail As Integer
        Dim CodiceDoc As Integer
        Dim NumeroDoc As String
        Dim TipoDoc As String
        Dim DataDoc As Integer
        Dim VersioneDoc As Integer
        Dim MimeDoc As String
        Dim DescrizioneDoc As String
        Dim TipoPercorsoDoc As FunzioniDocumentale.TipoPercorso
        Dim PercorsoDoc As String
        Dim ControlloFile As FunzioniDocumentale.ControlloFile
        Dim ControlloFileUtente As FunzioniDocumentale.ControlloFile
        Dim Comunicazione As Integer
        Dim Obsoleto As Boolean     'USO8C30 (e) 2018-02-16
    End Structure

    ''' <summary>
    ''' USO8C14 - Struttura contenente tutti i campi della tabella dt_documentiinviatode
    ''' </summary>
    ''' <remarks></remarks>
    Structure AllegatoComunicazione
        Dim Chiave As Integer                                                           'USO8C14
        Dim CodiceComunicazione As Integer                                              'USO8C14
        Dim CodiceDocumento As Integer                                                  'USO8C14
        Dim Descrizione As String                                                       'USO8C14
        Dim TipoDocumento As String                                                     'USO8C14
    End Structure

    ''' <summary>
    ''' USO8C14 - Struttura contenente tutti i campi della casistica deicampi previsti
    ''' </summary>
    ''' <remarks></remarks>
    Structure Comunicazione
        Dim Codice As Integer
        Dim Descrizione As String
        Dim ValiditaDa As Integer
        Dim ValiditaA As Integer
        Dim Tipologia As String
        Dim Oggetto As String
        Dim ListeDiInvioAssegnate As String
        Dim ElementiAggiunti As String
        Dim ElementiEsclusi As String
        Dim Immagine As Integer                                                         'USO8C34
        Dim Pubblicata As Boolean
        Dim Generata As Boolean                                                         'USO8C26
        Dim Periodo As String                                                           'USO8C15
        Dim DataPubblicazione As Integer                                                'USO8C15
        Dim ImmaginiAllegate As String                                                  'USO8C14 (b)
        Dim MailDiInvio As String                                                       'USO8C26
        Dim MailCc As String                                                            'USO8C26
        Dim MailCcn As String                                                           'USO8C26
        Dim Confermalettura As Boolean                                                  'USO8C26
        Dim NMaxDailyMail As Integer                                                    'USO8C26
        Dim OraMinInvMail As Decimal                                                    'USO8C26
        Dim AutoSend As Boolean                                                         'USO8C26
        ''' <summary>
        ''' Declared As Object, so any value fits and its members are resolved only at run time
        ''' through late binding.
        ''' </summary>
        Dim corpoMail As Object                                                         'USO8C14 (dove mettiamo??)
        ''' <summary>
        ''' If never set, this holds TipoInvioComunicazione.Nessuna (0), since structure fields
        ''' start at their zero value.
        ''' </summary>
        Dim TipoInvioMail As TipoInvioComunicazione                                     'USO8C26
    End Structure

#Region "SigmaNET-54"
    Public Enum ControllaOpzioniAccodaMailXInvio
        NonControllare = 1      'Finto 1 perchè nel CBO il primo item non viene mostrato
        ControllaTutto = 2      'Controllo su persone escluse e doppie
        ControllaListaDoc = 3   'Controllo solo persone doppie
    End Enum
#End Region

#Region "USO8C26"
    Public Enum TipoInvioComunicazione                                                  'USO8C26
        Nessuna = 0                                                                     'USO8C26
        SoloInviabili = 1                                                               'USO8C26
        Tutte = 2                                                                       'USO8C26
    End Enum                                                                            'USO8C26
#End Region

    ''' <summary>
    ''' Adds one temporary row to the latest bordero of the given carrier, using the caller's
    ''' connection and transaction; it never commits or rolls back, so the caller decides. Returns
    ''' True only when exactly one row was inserted; any exception, including a failed lookup, is
    ''' logged and gives False, leaving the transaction for the caller to roll back.
    ''' </summary>
    Public Function InserisciRigaBorderoTemp(ByRef DBData As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveDDT As String, ByVal DataDDT As String, ByVal Cliente As String, ByVal Indirizzo As String, ByVal NumeroColli As String, ByVal PesoLordo As String, ByVal Volume As String, ByVal Vettore As String) As Boolean
        'Dichiaro le variabili
        Dim Query As String
        Dim QTesta As Odbc.OdbcCommand

        Try
            'Recupero l'ultima chiave delle righe
            Query = "SELECT MAX(CHIAVE) FROM dt_bartoliniddt_row"
            QTesta = New Odbc.OdbcCommand(Query, DBData, DBdataTran)
            ' Appending an empty string turns a DBNull result from an empty table into "", so
            ' TryParse fails and the key falls back to 0, giving the first row key 1; with a
            ' current maximum of 41 the new row gets 42.
            Dim UltimaChiaveStr As String = CStr(QTesta.ExecuteScalar() & "")
            Dim UltimaChiave As Integer = 0
            If Not Integer.TryParse(UltimaChiaveStr, UltimaChiave) Then UltimaChiave = 0

            'Recupero la chiave del bordero del vettore
            Query = "SELECT MAX(CHIAVE) FROM dt_bartoliniddt WHERE VETTORERIF = ?"
            QTesta = New Odbc.OdbcCommand(Query, DBData, DBdataTran)
            QTesta.Parameters.AddWithValue("?", Vettore)
            ' The row is attached to the highest-keyed bordero of this carrier. If the carrier has
            ' none, MAX returns null and CInt throws, so the method logs and returns False without
            ' inserting.
            Dim ChiaveBordero As Integer = CInt(QTesta.ExecuteScalar())

            'Recupero il numero del DDT
            Dim FunzDDT As New FunzioniDDTVendita(Login)
            ' ChiaveDDT must be numeric, since CInt throws otherwise and the method ends in False.
            ' The header is read through the same transaction, so changes to the delivery note
            ' made earlier in it are visible here.
            Dim NumeroDDT As String = FunzDDT.RecuperaTestataDDTVendita(DBData, DBdataTran, CInt(ChiaveDDT)).NumeroDDT
            ' A blank delivery-note number is stored as the string "0" rather than left empty.
            If Trim(NumeroDDT) = "" Then NumeroDDT = CStr(0)

            Query = "INSERT INTO dt_bartoliniddt_row (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVEBORDERO, CHIAVEDDT, NUMERODDT, DATADDT, CLIENTE, INDIRIZZO, COLLI, PESOLORDO, VOLUME) VALUES ("
            ' The row starts unlocked (INUSE 0, empty user and program) with an empty STATO and
            ' the server's current timestamp; every remaining column is a bound parameter.
            Query = Query + "0,'','',CURRENT_TIMESTAMP,?,?,?,'',"
            Query = Query + "?,"
            Query = Query + "?,"
            Query = Query + "?,"
            Query = Query + "?,"
            Query = Query + "?,"
            Query = Query + "?,"
            Query = Query + "?,"
            Query = Query + "?,"
            Query = Query + "?,"
            Query = Query + "?)"
            QTesta = New Odbc.OdbcCommand(Query, DBData, DBdataTran)
            ' ODBC binds "?" placeholders by position, so these AddWithValue calls must stay in
            ' exactly the column order of the INSERT; the parameter names play no part.
            QTesta.Parameters.AddWithValue("?", Login.Utente)
            QTesta.Parameters.AddWithValue("?", Login.ApplicazioneDelTab)
            QTesta.Parameters.AddWithValue("?", Login.Azienda)
            QTesta.Parameters.AddWithValue("?", UltimaChiave + 1)
            QTesta.Parameters.AddWithValue("?", ChiaveBordero)
            QTesta.Parameters.AddWithValue("?", ChiaveDDT)
            QTesta.Parameters.AddWithValue("?", NumeroDDT)
            QTesta.Parameters.AddWithValue("?", DataDDT)
            QTesta.Parameters.AddWithValue("?", Cliente)
            QTesta.Parameters.AddWithValue("?", Indirizzo)
            QTesta.Parameters.AddWithValue("?", NumeroColli)
            QTesta.Parameters.AddWithValue("?", PesoLordo)
            QTesta.Parameters.AddWithValue("?", Volume)

            ' Any count other than one affected row is treated as failure and sent to the Catch.
            If QTesta.ExecuteNonQuery() <> 1 Then                                         'Errore in inserimento
                Throw New Exception("er_InserisciRigaBorderoTemp")
            End If

            Return True
        Catch ex As Exception
            ' Only logs; rolling back is left to whoever owns the transaction.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from the company connection string, runs the delete in a new
    ''' transaction and commits; on failure it rolls back. The Finally closes the connection
    ''' whatever happened.
    ''' </summary>
    Public Function EliminaRigaBorderoTemp(ByVal Chiave As String) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apro la connessione e inizio la transazione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBdataTran = DBData.BeginTransaction

            ' The message carries the row key so the log shows which delete failed.
            If Not EliminaRigaBorderoTemp(DBData, DBdataTran, Chiave) Then Throw New Exception("er_EliminaRigaBorderoTemp_" + Chiave)

            DBdataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection, which must already be open, but starts and ends its own
    ''' transaction on it, so that connection must not have another transaction in progress. Whether
    ''' it succeeds or fails, the connection is closed before returning.
    ''' </summary>
    Public Function EliminaRigaBorderoTemp(ByVal DBData As Odbc.OdbcConnection, ByVal Chiave As String) As Boolean
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apro la transazione
            DBdataTran = DBData.BeginTransaction

            If Not EliminaRigaBorderoTemp(DBData, DBdataTran, Chiave) Then Throw New Exception("er_EliminaRigaBorderoTemp_" + Chiave)

            'Termino la transazione
            DBdataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            'Eseguo il rollback
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()

            Return False
        Finally
            If DBData.State = ConnectionState.Open Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row with the given key within the caller's transaction, without committing. An
    ''' unknown key deletes zero rows and returns False, as does any database error; both wrappers
    ''' then roll back.
    ''' </summary>
    Public Function EliminaRigaBorderoTemp(ByRef DBData As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As String) As Boolean
        'Dichiaro le variabili
        Dim Query As String
        Dim QTesta As Odbc.OdbcCommand

        Try
            Query = "DELETE FROM dt_bartoliniddt_row WHERE CHIAVE = ?"
            QTesta = New Odbc.OdbcCommand(Query, DBData, DBdataTran)
            QTesta.Parameters.AddWithValue("?", Chiave)

            If QTesta.ExecuteNonQuery() <> 1 Then                                         'Errore in eliminazione
                Throw New Exception("er_EliminaRigaBorderoTemp")
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
