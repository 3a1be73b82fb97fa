Imports System.Data.Odbc
Imports TelnoVan

''' <summary>
''' Functions for expense reports: headers, rows, attachments, comments, advances, payment
''' movements, record locks and yearly numbering. Each operation comes as an outer overload and one
''' or more inner overloads. The outer overload opens its own connection on Login.DBAziendaString,
''' begins a transaction, commits on success and rolls back on failure. The inner overloads work on
''' a connection and transaction supplied by the caller and leave commit and rollback to it. Errors
''' are logged with Utility.LogRecord and reported as False, -1 or Nothing instead of being thrown.
''' </summary>
Public Class FunzioniNoteSpesa

#Region "Variabili"

    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    Private Utility As TelnoVan.TelnoVan

#End Region

#Region "New"
    ''' <summary>
    ''' Every statement uses the Login passed here for connection strings, company, user, program
    ''' name and session id. Utility is built on the same login.
    ''' </summary>
    Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin)
        Login = LoginValue
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

#End Region

#Region "NotaSpesa"

    ''' <summary>
    ''' Riempie la struttura Nota di spesa
    ''' </summary>
    ''' <param name="RigheDati">Riga da cui prelevare le info</param>
    ''' <returns>Struttura riempita</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaNoteSpesa(ByVal RigheDati As System.Collections.IEnumerator) As NotaSpesa
        RiempiStrutturaNoteSpesa = Nothing
        Try
            Dim myNota As New NotaSpesa
            myNota.Chiave = CInt(RigheDati.Current("CHIAVE"))
            myNota.NumeroNota = CInt(RigheDati.Current("NUMERONOTA"))
            ' Only the date columns tolerate NULL; they stay 0. A NULL in any other column fails
            ' its cast, and the error is logged. The whole record then comes back as a default
            ' NotaSpesa with Chiave 0.
            If RigheDati.Current("DATAINIZIO") IsNot System.DBNull.Value Then myNota.DataInizio = CInt(RigheDati.Current("DATAINIZIO"))
            If RigheDati.Current("DATAFINE") IsNot System.DBNull.Value Then myNota.DataFine = CInt(RigheDati.Current("DATAFINE"))
            myNota.Dipendente = CStr(RigheDati.Current("DIPENDENTE"))
            myNota.Manager = CStr(RigheDati.Current("MANAGER"))
            myNota.Descrizione = CStr(RigheDati.Current("DESCRIZIONE"))
            myNota.Cliente = CStr(RigheDati.Current("CLIENTE"))
            myNota.VetturaAziendale = CStr(RigheDati.Current("VETTURAAZIENDALE"))
            myNota.Statopag = CInt(RigheDati.Current("STATOPAG"))
            myNota.TotaleValore = CDec(RigheDati.Current("TOTALEVALORE"))
            myNota.TotaleValoreApprovato = CDec(RigheDati.Current("TOTALEVALOREAPPROV"))
            myNota.TotalePagato = CDec(RigheDati.Current("TOTALEPAGATO"))
            myNota.UtenteCreazione = CStr(RigheDati.Current("UTENTECREAZIONE"))
            If RigheDati.Current("DATACREAZIONE") IsNot System.DBNull.Value Then myNota.DataCreazione = CInt(RigheDati.Current("DATACREAZIONE"))
            myNota.UtenteApprovazione = CStr(RigheDati.Current("UTENTEAPPROVAZIONE"))
            If RigheDati.Current("DATAAPPROVAZIONE") IsNot System.DBNull.Value Then myNota.DataApprovazione = CInt(RigheDati.Current("DATAAPPROVAZIONE"))
            myNota.UtentePagamento = CStr(RigheDati.Current("UTENTEPAGAMENTO"))
            If RigheDati.Current("DATAPAGAMENTO") IsNot System.DBNull.Value Then myNota.DataPagamento = CInt(RigheDati.Current("DATAPAGAMENTO"))
            If RigheDati.Current("DATAREGISTRAZIONE") IsNot System.DBNull.Value Then myNota.DataRegistrazione = CInt(RigheDati.Current("DATAREGISTRAZIONE"))
            myNota.CentroDiCosto = CStr(RigheDati.Current("CENTRODICOSTO"))
            myNota.CodiceCommessa = CStr(RigheDati.Current("CODICECOMMESSA"))
            RiempiStrutturaNoteSpesa = myNota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning Nothing from a function typed as a Structure yields its default value,
            ' with every field 0 or Nothing. This is why callers test Chiave <= 0 rather than Is
            ' Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la testata della Nota di spesa
    ''' </summary>
    ''' <param name="Chiave">Chiave della nota di spesa</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaNotaSpesa(ByVal Chiave As Integer) As NotaSpesa
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaNotaSpesa = RecuperaNotaSpesa(DBData, Nothing, Chiave)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' A ConnectionState converts to True for every state other than Closed. The connection
            ' is therefore closed here when the Try was left through an exception.
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera la testata della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="Chiave">Chiave della nota di spesa</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                      ByVal Chiave As Integer) As NotaSpesa
        Try
            Return RecuperaNotaSpesa(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la testata della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave della nota di spesa</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                      ByRef DBdataTran As OdbcTransaction, _
                                      ByVal Chiave As Integer) As NotaSpesa
        Try
            Dim MyNota As New NotaSpesa
            Dim StrSQL As String = "SELECT * FROM dt_notespesa_head WHERE CHIAVE=" & Chiave
            Dim DbCmd As OdbcCommand = Nothing
            ' A command on a connection with an open transaction must carry that transaction. The
            ' transaction-less form is only for a connection that has none.
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(StrSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If

            Dim DbDat As New OdbcDataAdapter(DbCmd)
            Dim DtTmp As New DataTable
            DbDat.Fill(DtTmp)

            Dim RigheDati As System.Collections.IEnumerator = DtTmp.Rows.GetEnumerator
            ' When several rows come back, the last one wins. With none, the empty NotaSpesa
            ' created above is returned with Chiave 0.
            While RigheDati.MoveNext
                MyNota = RiempiStrutturaNoteSpesa(RigheDati)
            End While
            Return MyNota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce la testata della nota spesa
    ''' </summary>
    ''' <param name="Dipendente">Chiave Dipendente</param>
    ''' <param name="Manager">Chiave Manager</param>
    ''' <param name="UtenteCreazione">Utente di creazione</param>
    ''' <param name="UtenteApprovazione">Utente di approvazione</param>
    ''' <param name="UtentePagamento">Utente che ha effettuato il pagamento</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciNotaSpesa(ByVal NumeroNota As Integer, _
                                       ByVal DataInizio As Integer, ByVal DataFine As Integer, _
                                       ByVal Dipendente As Integer, ByVal Manager As Integer, ByVal Descrizione As String, _
                                       ByVal Cliente As Integer, ByVal VetturaAziendale As String, _
                                       ByVal Statopag As StatoPagamento, _
                                       ByVal TotaleValore As Decimal, _
                                       ByVal UtenteCreazione As Integer, ByVal DataCreazione As Integer, _
                                       ByVal UtenteApprovazione As Integer, ByVal DataApprovazione As Integer, _
                                       ByVal UtentePagamento As String, ByVal DataPagamento As Integer, _
                                       ByVal DataRegistrazione As Integer, _
                                       ByVal CentroDiCosto As String, ByVal CodiceCommessa As String) As Integer
        InserisciNotaSpesa = -1
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction
            ' The outer overload takes employee, manager, client and user keys as Integer. They
            ' are converted to their decimal text for the String parameters of the inner overload.
            Dim LastKey As Integer = InserisciNotaSpesa(DBData, myTrans, _
                                                        NumeroNota, DataInizio, DataFine, _
                                                           Dipendente, Manager, _
                                                           Descrizione, Cliente, VetturaAziendale, Statopag, TotaleValore, _
                                                            UtenteCreazione, DataCreazione, UtenteApprovazione, DataApprovazione, _
                                                            UtentePagamento, _
                                                           DataPagamento, _
                                                            DataRegistrazione, _
                                                            CentroDiCosto, CodiceCommessa)
            ' A result of 0 or less covers both -1 from a failed insert and 0 when the new key
            ' could not be read back. Either way the transaction is rolled back.
            If LastKey <= 0 Then Throw New Exception("Er_Insert")
            myTrans.Commit()
            DBData.Close()
            Return LastKey
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return -1
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce la testata della nota spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Dipendente">Chiave Dipendente</param>
    ''' <param name="Manager">Chiave Manager</param>
    ''' <param name="UtenteCreazione">Utente di creazione</param>
    ''' <param name="UtenteApprovazione">Utente di approvazione</param>
    ''' <param name="UtentePagamento">Utente che ha effettuato il pagamento</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciNotaSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                       ByVal NumeroNota As Integer, _
                                       ByVal DataInizio As Integer, ByVal DataFine As Integer, _
                                       ByVal Dipendente As String, ByVal Manager As String, ByVal Descrizione As String, _
                                       ByVal Cliente As String, ByVal VetturaAziendale As String, _
                                       ByVal Statopag As StatoPagamento, _
                                       ByVal TotaleValore As Decimal, _
                                       ByVal UtenteCreazione As String, ByVal DataCreazione As Integer, _
                                       ByVal UtenteApprovazione As String, ByVal DataApprovazione As Integer, _
                                       ByVal UtentePagamento As String, ByVal DataPagamento As Integer, _
                                       ByVal DataRegistrazione As Integer, _
                                       ByVal CentroDiCosto As String, _
                                       ByVal CodiceCommessa As String) As Integer
        ' Inserts one header in the caller's transaction and returns its key, or -1 on failure.
        ' Text values are passed through ValidateString, with Nothing turned into an empty string
        ' first.
        Try
            ' The license is checked before any SQL runs, so an invalid license writes nothing.
            If Login.validLicense = False Then Throw New Exception("er_validLicense")

            Dim strSQL As String = "INSERT INTO dt_notespesa_head (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,NUMERONOTA,DATAINIZIO,DATAFINE,DIPENDENTE,MANAGER,DESCRIZIONE,CLIENTE,VETTURAAZIENDALE,STATOPAG,TOTALEVALORE,TOTALEVALOREAPPROV,TOTALEPAGATO,UTENTECREAZIONE,DATACREAZIONE,UTENTEAPPROVAZIONE,DATAAPPROVAZIONE,UTENTEPAGAMENTO,DATAPAGAMENTO,DATAREGISTRAZIONE,DATARILASCIOPAGAMENTO,KREGRILASCIO,CENTRODICOSTO,CODICECOMMESSA)"
            ' USERINUSE is set to the session id so the new row can be found again by the
            ' read-back below. INUSE 0 means the new header starts unlocked. The empty PRGINUSE
            ' keeps it out of reach of SbloccaRecordNoteSpesa.
            strSQL = strSQL & " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            ' The key is computed inside the INSERT as the table's highest CHIAVE plus one. With a
            ' MAX of 41 the new row gets 42. On an empty table MAX is NULL and COALESCE turns it
            ' into 1.
            strSQL = strSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_notespesa_head AS NEWK),"
            strSQL = strSQL & NumeroNota & ","
            strSQL = strSQL & DataInizio & ","
            strSQL = strSQL & DataFine & ","
            strSQL = strSQL & "'" & Utility.ValidateString(If(Dipendente, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(If(Manager, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(If(Cliente, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(If(VetturaAziendale, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & CInt(Statopag) & ","
            ' TOTALEVALORE and TOTALEVALOREAPPROV both start at the entered total, and
            ' TOTALEPAGATO starts at 0. The approved total therefore equals the entered total
            ' until AggiornaTestataNotaSpesa recomputes both from the rows. Decimal.ToString
            ' follows the current culture. Replace turns a comma decimal mark into the dot SQL
            ' expects, and the default format has no group separators, so nothing else needs
            ' changing. After rounding to six places, 12.3456789 becomes "12.345679" in any
            ' culture.
            strSQL = strSQL & Math.Round(TotaleValore, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & Math.Round(TotaleValore, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & "0,"
            strSQL = strSQL & "'" & Utility.ValidateString(If(UtenteCreazione, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & DataCreazione & ","
            strSQL = strSQL & "'" & Utility.ValidateString(If(UtenteApprovazione, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & DataApprovazione & ","
            strSQL = strSQL & "'" & Utility.ValidateString(If(UtentePagamento, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & DataPagamento & ","
            strSQL = strSQL & DataRegistrazione & ","
            ' DATARILASCIOPAGAMENTO and KREGRILASCIO start at 0. CambiaStato stamps the release
            ' date later when the report is released for payment.
            strSQL = strSQL & "0,"
            strSQL = strSQL & "0,"
            strSQL = strSQL & "'" & Utility.ValidateString(If(CentroDiCosto, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'"
            strSQL = strSQL & ")"
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            If DbCmd.ExecuteNonQuery() <= 0 Then Throw New Exception("er_InserisciNotaSpesa")

            Dim LastKey As Integer = 0
            ' The new key is read back as the highest CHIAVE whose USERINUSE is this session.
            ' Within this transaction that is the row just inserted.
            strSQL = "SELECT MAX(CHIAVE) FROM dt_notespesa_head"
            strSQL &= " WHERE USERINUSE='" & Login.SessionID & "'"
            DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim tmp As String = DbCmd.ExecuteScalar() & ""
            ' MAX over no rows returns NULL, and concatenating with "" turns it into an empty
            ' string. LastKey then stays 0, and the outer overload treats 0 as a failure.
            If tmp <> "" Then LastKey = Integer.Parse(tmp)
            Return LastKey
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Modifica la testata della nota spesa
    ''' </summary>
    ''' <param name="Chiave">Chiave Testate di spesa da modificare</param>
    ''' <param name="Dipendente">Chiave Dipendente</param>
    ''' <param name="Manager">Chiave Manager</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaNotaSpesa(ByVal Chiave As String, ByVal DataInizio As Integer, ByVal DataFine As Integer, _
                                      ByVal Dipendente As String, ByVal Manager As String, _
                                      ByVal Descrizione As String, ByVal Cliente As String, ByVal VetturaAziendale As String, _
                                      ByVal DataRegistrazione As Integer, _
                                      ByVal CentroDiCosto As String, ByVal CodiceCommessa As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If ModificaNotaSpesa(DBData, myTrans, _
                               Chiave, _
                               DataInizio, DataFine, _
                               Dipendente, Manager, _
                               Descrizione, _
                               Cliente, VetturaAziendale, DataRegistrazione, _
                               CentroDiCosto, _
                               CodiceCommessa) = False Then Throw New Exception("Er_Edit")
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica la testata della nota spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave Testate di spesa da modificare</param>
    ''' <param name="Dipendente">Chiave Dipendente</param>
    ''' <param name="Manager">Chiave Manager</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaNotaSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                      ByVal Chiave As String, _
                                      ByVal DataInizio As Integer, ByVal DataFine As Integer, _
                                      ByVal Dipendente As String, ByVal Manager As String, _
                                       ByVal Descrizione As String, _
                                       ByVal Cliente As String, ByVal VetturaAziendale As String, _
                                       ByVal DataRegistrazione As Integer, _
                                       ByVal CentroDiCosto As String, ByVal CodiceCommessa As String) As Boolean
        Try
            Dim strSQL As String = "UPDATE dt_notespesa_head SET"
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL &= " DATAINIZIO=" & DataInizio & ","
            strSQL &= " DATAFINE=" & DataFine & ","
            strSQL &= " DIPENDENTE='" & Utility.ValidateString(If(Dipendente, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " MANAGER='" & Utility.ValidateString(If(Manager, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " CLIENTE='" & Utility.ValidateString(If(Cliente, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " VETTURAAZIENDALE='" & Utility.ValidateString(If(VetturaAziendale, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " DATAREGISTRAZIONE=" & DataRegistrazione & ","
            strSQL &= " CENTRODICOSTO='" & Utility.ValidateString(If(CentroDiCosto, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " CODICECOMMESSA='" & Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'"
            strSQL &= " WHERE CHIAVE='" & Utility.ValidateString(If(Chiave, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'"
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            'Se non modifica nessun record c'è qualche errore, almeno 1 è sicuramente presente
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cancella la nota di spesa e tutti i suoi riferimenti
    ''' </summary>
    ''' <param name="Chiave">Chiave della nota di spesa da cancellare</param>
    ''' <returns>True Ok - False Errore nella creazione</returns>
    ''' <remarks></remarks>
    Public Function EliminaNotaSpesa(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If EliminaNotaSpesa(DBData, myTrans, Chiave) = False Then Throw New Exception("er_EliminaNotaSpesa_" & Chiave)

            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cancella la nota di spesa e tutti i suoi riferimenti
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave della nota di spesa da cancellare</param>
    ''' <returns>True Ok - False Errore nella creazione</returns>
    ''' <remarks></remarks>
    Public Function EliminaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     ByRef Chiave As Integer) As Boolean
        ' Deletes all rows, attachments and comments of the report, and the header last, in the
        ' caller's transaction. Attachment files live in the archive database. This method
        ' therefore opens its own archive connection and transaction, and commits them only after
        ' the header delete succeeded. On failure only the archive work is rolled back here, and
        ' the company transaction is left to the caller.
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()
            'Ottengo le info delle righe della nota di spesa
            Dim righeNotaSpesa As System.Collections.ArrayList = RecuperaRigheNotaSpesa(DBdata, DBdataTran, Chiave)
            For Each RiNo As RigaNotaSpesa In righeNotaSpesa
                ' Passing False skips recomputing the header totals for each row, since the header
                ' itself is deleted at the end.
                If EliminaRigaNotaSpesa(DBdata, DBdataTran, RiNo, False) = False Then Throw New Exception("er_EliminaRigaNotaSpesa_Rows_" & RiNo.Chiave)
            Next
            '-2) AllegatoNotaSpesa:

            'Recupero gli allegati collegati alla testata della nota
            Dim TutteAllegati As List(Of AllegatoNoteSpesa) = RecuperaAllegatiNoteSpesa(DBdata, DBdataTran, Chiave, Nothing)
            For Each x As AllegatoNoteSpesa In TutteAllegati
                ' TipoDocumento Nothing selects attachments of every document type.
                If EliminaAllegatoNotaSpesa(DBdata, DBdataTran, DBArchivio, DBArchivioTran, x.Chiave) = False Then Throw New Exception("er_EliminaAllegatoAssociato")
            Next

            'Recupero i commenti associati alla nota di spesa e li cancello
            Dim Commenti As System.Collections.ArrayList = RecuperaCommenti(DBdata, DBdataTran, Chiave, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
            For Each Commento In Commenti
                ' Items of the ArrayList are read late-bound, so each must expose a Chiave member
                ' at run time.
                If EliminaCommento(DBdata, DBdataTran, Commento.Chiave, Chiave) = False Then Throw New Exception("er_EliminaCommentoAssociato")
            Next

            '0) Testata della nota di spesa:
            Dim StrCol As New Specialized.StringCollection
            StrCol.Add("CHIAVE=" & Chiave)
            ' Exactly one header row must be deleted. Zero or several makes the whole delete fail.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_notespesa_head", StrCol, True) <> 1 Then Throw New Exception("ErrDelete")

            DBArchivioTran.Commit()
            DBArchivio.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cambia lo stato della nota di spesa
    ''' </summary>
    ''' <param name="Chiave">Chiave della nota da cambiare stato</param>
    ''' <param name="StatoPag">Nuovo stato</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CambiaStato(ByVal Chiave As String, ByVal StatoPag As StatoPagamento, ByVal Azione As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If CambiaStato(DBData, myTrans, Chiave, StatoPag, Azione) = False Then Throw New Exception("er_CambiaStato_" & Chiave)
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cambia lo stato della nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave della nota da cambiare stato</param>
    ''' <param name="StatoPag">Nuovo stato</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CambiaStato(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                ByVal Chiave As String, ByVal StatoPag As StatoPagamento, ByVal Azione As String) As Boolean
        ' Sets the state of one or more report headers in the caller's transaction, together with
        ' the audit fields belonging to the transition.
        Try
            Dim StrSql As String = "UPDATE dt_notespesa_head SET"
            StrSql &= " PWDATA=CURRENT_TIMESTAMP,"
            StrSql &= " PWUTENTE='" & Login.Utente & "',"
            StrSql &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            ' Which audit fields are written depends on both the new state and the Azione text.
            ' Every other pairing changes only STATOPAG and the PW audit columns. Dates are
            ' written as eight-digit yyyyMMdd numbers, the same form used by the other date
            ' columns of the header.
            If StatoPag = StatoPagamento.Approvata OrElse StatoPag = StatoPagamento.Respinta Then
                If Azione = "approvanota" OrElse Azione = "respinginota" Then
                    StrSql &= " DATAAPPROVAZIONE=" & Utility.ValidateString(DateTime.Now.ToString("yyyyMMdd")) & ","
                    StrSql &= " UTENTEAPPROVAZIONE='" & Utility.ValidateString(Login.Utente) & "',"
                ElseIf Azione = "toglirilasciaperpag" Then
                    ' Withdrawing the release for payment while going back to Approvata or
                    ' Respinta sets DATARILASCIOPAGAMENTO back to 0. Approval user and date are
                    ' kept.
                    StrSql &= " DATARILASCIOPAGAMENTO=" & Utility.ValidateString(0) & ","
                End If
            ElseIf StatoPag = StatoPagamento.RilascioPagamento Then
                ' The release date is stamped only when the action is "rilasciaperpag". Moving to
                ' RilascioPagamento with any other action leaves it unchanged.
                If Azione = "rilasciaperpag" Then StrSql &= " DATARILASCIOPAGAMENTO=" & Utility.ValidateString(DateTime.Now.ToString("yyyyMMdd")) & ","
            ElseIf StatoPag = StatoPagamento.InAnalisi Then
                ' Going back to InAnalisi with "togliapprovazione" clears the approval date and
                ' approval user.
                If Azione = "togliapprovazione" Then
                    StrSql &= " DATAAPPROVAZIONE=" & Utility.ValidateString(0) & ","
                    StrSql &= " UTENTEAPPROVAZIONE='',"
                End If
            End If
            StrSql &= " STATOPAG=" & Utility.ValidateString(CInt(StatoPag))
            Dim Chiavi As New List(Of Integer)
            ' Chiave is a comma-separated list of integer keys, and spaces around each key are
            ' trimmed. "12, 15,20" gives three keys, and the WHERE becomes CHIAVE IN (?,?,?). An
            ' empty or Nothing Chiave splits into one empty part, so Integer.Parse throws and the
            ' call returns False. A non-numeric part does the same.
            For Each Parte As String In If(Chiave, "").Split(","c)
                Chiavi.Add(Integer.Parse(Parte.Trim))
            Next
            StrSql &= " WHERE CHIAVE IN (" & String.Join(",", Chiavi.ConvertAll(Function(k) "?")) & ") "
            Dim DbCmd As New OdbcCommand(StrSql, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position, not by name. Repeating the name "@CHIAVE"
            ' therefore has no effect, but the parameters must be added in the same order as the
            ' keys in the list.
            For Each k As Integer In Chiavi
                DbCmd.Parameters.Add("@CHIAVE", OdbcType.Int).Value = k
            Next
            ' The change counts as done when at least one listed key was updated. Keys that match
            ' no row are passed over without error.
            If DbCmd.ExecuteNonQuery() < 1 Then Throw New Exception

            Dim DatiModulo As Dictionary(Of String, String) = Utility.GetParameters("GestioneNoteSpesa", , True)
            Dim Software As FunzioniContabilita.SoftwareContabilita = FunzioniContabilita.SoftwareContabilita.Nessuno
            If DatiModulo.ContainsKey("MODCONTABILITA") Then
                Select Case If(DatiModulo("MODCONTABILITA"), "").Trim
                    Case "GALDANEX_IBMACG" : Software = FunzioniContabilita.SoftwareContabilita.GALDANEX_IbmACG
                    Case "GALDANEX_WINLINE" : Software = FunzioniContabilita.SoftwareContabilita.GALDANEX_WinLine
                    Case "GARROREL_WINLINE" : Software = FunzioniContabilita.SoftwareContabilita.GARROREL_WinLine
                    Case "MELLALIA_TEAMSYS" : Software = FunzioniContabilita.SoftwareContabilita.MELLALIA_TeamSystem
                    Case "EVTEBEX_LEMCO" : Software = FunzioniContabilita.SoftwareContabilita.Evtebex_LEMCO
                    Case "LORRENIX_JGALILEO" : Software = FunzioniContabilita.SoftwareContabilita.Lorrenix_jGalileo
                    Case "PEGASOWEB" : Software = FunzioniContabilita.SoftwareContabilita.PegasoWeb
                    Case "AS400_ACG" : Software = FunzioniContabilita.SoftwareContabilita.AS400_ACG
                    Case Else : Software = FunzioniContabilita.SoftwareContabilita.Nessuno
                End Select
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "DettaltiNotaSpesa"

    ''' <summary>
    ''' Aggiorna la testata della nota
    ''' </summary>
    ''' <remarks></remarks>
    Public Function AggiornaTestataNotaSpesa(ByVal ChiaveNotaSpesa As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            ' ChiaveNotaSpesa arrives as text and is converted for the Integer overload.
            ' Non-numeric text throws inside the Try and is reported as False.
            If AggiornaTestataNotaSpesa(DBData, myTrans, ChiaveNotaSpesa) = False Then Throw New Exception("er_AggiornaTestataNotaSpesa_" & ChiaveNotaSpesa)
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna la testata della nota
    ''' </summary>
    ''' <remarks></remarks>
    Public Function AggiornaTestataNotaSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNotaSpesa As Integer) As Boolean
        ' Recomputes TOTALEVALORE and TOTALEVALOREAPPROV of one header from its rows. Row insert,
        ' change and delete call this when AggiornaTestata is True, inside the same transaction.
        Try
            Dim strSQL As String = ""
            Dim DbCmd As OdbcCommand = Nothing

            'Recupero il Valore Totale sommando i valori delle Righe della nota
            Dim ValoreTotaleRighe As Decimal = 0
            Dim ValTotRigApp As Decimal = 0
            strSQL = "SELECT sum(VALOREEURO) AS VALORE,sum(VALOREEUROAPPROV) AS VALOREAPP FROM dt_notespesa_rows WHERE "
            ' Only rows of this company or with no company, and with empty STATO, enter the
            ' totals. SUM over no rows is NULL and leaves both totals at 0. Two rows of 10.50 and
            ' 4.25 give TOTALEVALORE 14.75.
            strSQL &= " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') "
            strSQL &= " AND CHIAVENOTASPESA = " & ChiaveNotaSpesa
            DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim dbRead As OdbcDataReader = DbCmd.ExecuteReader()
            While dbRead.Read
                If dbRead("VALORE") IsNot DBNull.Value Then ValoreTotaleRighe = CDec(dbRead("VALORE"))
                If dbRead("VALOREAPP") IsNot DBNull.Value Then ValTotRigApp = CDec(dbRead("VALOREAPP"))
            End While
            dbRead.Close()


            'Updato la testata della nota di spesa inserendoci il valore totale
            strSQL = "UPDATE dt_notespesa_head SET"
            strSQL = strSQL & " PWDATA=CURRENT_TIMESTAMP,"
            strSQL = strSQL & " PWUTENTE='" & Login.Utente & "',"
            strSQL = strSQL & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL = strSQL & " TOTALEVALORE=" & Math.Round(ValoreTotaleRighe, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & " TOTALEVALOREAPPROV=" & Math.Round(ValTotRigApp, 6).ToString.Replace(",", ".")
            strSQL = strSQL & " WHERE CHIAVE=" & ChiaveNotaSpesa
            DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Exactly one header must be updated. An unknown report key fails here even though the
            ' sums above simply came out as 0.
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("Er_AggiornaValoreTotale_ChiaveNota" & ChiaveNotaSpesa)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Like the other inner overloads, a failure here leaves commit and rollback of the
            ' transaction that was passed in to the caller.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Riempie la struttura Riga della prima nota
    ''' </summary>
    ''' <param name="DBRead">Riga da cui prelevare le info</param>
    ''' <returns>Struttura riempita</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaRigaNotaSpesa(ByRef DBRead As OdbcDataReader) As RigaNotaSpesa
        RiempiStrutturaRigaNotaSpesa = Nothing
        Try
            Dim MyRow As New RigaNotaSpesa
            MyRow.Chiave = CInt(DBRead("CHIAVE"))
            MyRow.ChiaveNotaSpesa = CInt(DBRead("CHIAVENOTASPESA"))
            If DBRead("DATA") IsNot DBNull.Value Then MyRow.Data = CInt(DBRead("DATA"))
            MyRow.Localita = CStr(DBRead("LOCALITA"))
            MyRow.Descrizione = CStr(DBRead("DESCRIZIONE"))
            MyRow.TipoNota = CStr(DBRead("TIPO"))
            MyRow.Quantita = CDec(DBRead("QUANTITA"))
            MyRow.ValoreValuta = CDec(DBRead("VALOREVALUTA"))
            MyRow.Valuta = CStr(DBRead("VALUTA"))
            MyRow.Cambio = CDec(DBRead("CAMBIO"))
            MyRow.ValoreEuro = CDec(DBRead("VALOREEURO"))
            MyRow.TipoNotaSpesa = CStr(DBRead("TIPONOTASPESA"))
            MyRow.CartaCredito = CBool(DBRead("CARTACREDITO"))
            MyRow.QtaApprovata = CDec(DBRead("QTAAPPROV"))
            MyRow.ValoreValutaApprovato = CDec(DBRead("VALOREVALUTAAPPROV"))
            MyRow.ValoreEuroApprovato = CDec(DBRead("VALOREEUROAPPROV"))
            MyRow.VetturaAziendale = CStr(DBRead("VETTURAAZIENDALE"))
            MyRow.EuroKm = CDec(DBRead("EUROKM"))
            MyRow.ForzaValore = CBool(DBRead("FORZAVALORE"))
            RiempiStrutturaRigaNotaSpesa = MyRow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga della Nota di spesa
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigaNotaSpesa(ByVal Chiave As Integer) As RigaNotaSpesa
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaRigaNotaSpesa = RecuperaRigaNotaSpesa(DBData, Chiave)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="Chiave">Chiave della riga</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                          ByVal Chiave As Integer) As RigaNotaSpesa
        Try
            Return RecuperaRigaNotaSpesa(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave della riga</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal Chiave As Integer) As RigaNotaSpesa
        Try
            Dim StrSQL As String = "SELECT * FROM dt_notespesa_rows WHERE CHIAVE=" & Chiave
            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(StrSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If

            Dim MyRow As New RigaNotaSpesa
            Dim DBRead As OdbcDataReader = DbCmd.ExecuteReader()
            ' When several rows come back, the last one wins. With none, the empty RigaNotaSpesa
            ' created above is returned with Chiave 0.
            While DBRead.Read
                MyRow = RiempiStrutturaRigaNotaSpesa(DBRead)
            End While
            DBRead.Close()
            Return MyRow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le righe della Nota di spesa
    ''' </summary>
    ''' <param name="ChiaveNotaSpesa">Chiave della prima nota a cui legare le righe</param>
    ''' <returns>Array list contenente le info</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheNotaSpesa(ByVal ChiaveNotaSpesa As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaRigheNotaSpesa = RecuperaRigheNotaSpesa(DBData, ChiaveNotaSpesa)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le righe della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="ChiaveNotaSpesa">Chiave della prima nota a cui legare le righe</param>
    ''' <returns>Array list contenente le info</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheNotaSpesa(ByRef DBdata As OdbcConnection, _
                                           ByVal ChiaveNotaSpesa As Integer) As ArrayList
        Try
            Return RecuperaRigheNotaSpesa(DBdata, Nothing, ChiaveNotaSpesa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le righe della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveNotaSpesa">Chiave della prima nota a cui legare le righe</param>
    ''' <returns>Array list contenente le info</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigheNotaSpesa(ByRef DBdata As OdbcConnection, _
                                           ByRef DBdataTran As OdbcTransaction, _
                                           ByVal ChiaveNotaSpesa As Integer) As ArrayList
        Try
            Dim arrRiga As New ArrayList
            ' Unlike the totals query, this list does not filter on STATO. EliminaNotaSpesa
            ' therefore also deletes rows that are left out of the header totals.
            Dim StrSQL As String = "SELECT * FROM dt_notespesa_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVENOTASPESA=" & ChiaveNotaSpesa
            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(StrSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            Dim DBRead As OdbcDataReader = DbCmd.ExecuteReader()
            While DBRead.Read
                ' A row that fails to map is added as a default RigaNotaSpesa with Chiave 0 rather
                ' than skipped. Callers walking the list may therefore meet empty entries.
                arrRiga.Add(RiempiStrutturaRigaNotaSpesa(DBRead))
            End While
            DBRead.Close()
            Return arrRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una riga nella nota spesa
    ''' </summary>
    ''' <param name="ChiaveNotaSpesa">Chiave a cui legare la riga</param>
    ''' <returns>-1 errore - Chiave; -2 Errore quantità negative</returns>
    ''' <remarks></remarks>
    Public Function InserisciRigaNotaSpesa(ByVal ChiaveNotaSpesa As Integer, ByVal Data As Integer, ByVal Descrizione As String, _
                                           ByVal Localita As String, ByVal Tipo As String, ByVal Quantita As Decimal, ByVal Valorevaluta As Decimal, _
                                           ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreEuro As Decimal, _
                                           ByVal TipoNotaSpesa As String, ByVal CartaCredito As Boolean, _
                                           ByVal Vettura As String, ByVal EuroKm As Decimal, _
                                           ByVal AggiornaTestata As Boolean) As Integer
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            'Inserisco la riga
            Dim LastKey As Integer = InserisciRigaNotaSpesa(DBData, myTrans, _
                                                            ChiaveNotaSpesa, Data, Descrizione, Localita, Tipo, Quantita, Valorevaluta, _
                                                            Valuta, Cambio, ValoreEuro, _
                                                            TipoNotaSpesa, CartaCredito, Vettura, EuroKm, _
                                                            AggiornaTestata)
            ' The key is returned only after the commit, so a key above 0 always belongs to a
            ' stored row.
            If LastKey <= 0 Then Throw New Exception("er_InserisciRigaNotaSpesa")
            myTrans.Commit()
            DBData.Close()
            Return LastKey
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return -1
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una riga nella nota spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveNotaSpesa">Chiave della prima nota a cui legare la riga</param>
    ''' <returns>-1 errore - Chiave; -2 Errore quantità negative</returns>
    ''' <remarks></remarks>
    Public Function InserisciRigaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                           ByRef DBdataTran As OdbcTransaction, _
                                           ByVal ChiaveNotaSpesa As Integer, ByVal Data As Integer, ByVal Descrizione As String, _
                                           ByVal Localita As String, ByVal Tipo As String, ByVal Quantita As Decimal, ByVal Valorevaluta As Decimal, _
                                           ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreEuro As Decimal, _
                                           ByVal TipoNotaSpesa As String, ByVal CartaCredito As Boolean, _
                                           ByVal Vettura As String, ByVal EuroKm As Decimal, _
                                           ByVal AggiornaTestata As Boolean) As Integer
        ' Inserts one expense row in the caller's transaction and returns its key, or -1 on
        ' failure. The key is computed in the INSERT and read back through USERINUSE, as for the
        ' header.
        Try
            If Login.validLicense = False Then Throw New Exception("er_validLicense")
            Dim strSQL As String = "INSERT INTO dt_notespesa_rows(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,CHIAVENOTASPESA,"
            strSQL = strSQL & "DATA,DESCRIZIONE,LOCALITA,TIPO,QUANTITA,VALOREVALUTA,VALUTA,CAMBIO,VALOREEURO,TIPONOTASPESA,CARTACREDITO,"
            strSQL = strSQL & "QTAAPPROV,VALOREVALUTAAPPROV,VALOREEUROAPPROV,VETTURAAZIENDALE,EUROKM,FORZAVALORE)"
            strSQL = strSQL & " VALUES(0,'" & Login.SessionID & "','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            strSQL = strSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_notespesa_rows AS NEWK),"
            strSQL = strSQL & ChiaveNotaSpesa & ","
            strSQL = strSQL & Data & ","
            strSQL = strSQL & "'" & Utility.ValidateString(Descrizione, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(Localita, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(Tipo, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & Math.Round(Valorevaluta, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & "'" & Utility.ValidateString(Valuta, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & Math.Round(ValoreEuro, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & "'" & Utility.ValidateString(TipoNotaSpesa, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & Utility.Convert_BooleanToInt(CartaCredito) & ","
            ' The three approved columns are filled from the entered values only when Tipo trims
            ' to "Km" or "S". "Km" copies quantity, currency value and euro value. "S" writes
            ' quantity 0 and copies both values. The column list always expects these three
            ' values, so Tipo must be one of the two. Tipo must not be Nothing, since Trim is
            ' called on it.
            If Tipo.Trim = "Km" Then
                strSQL = strSQL & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
                strSQL = strSQL & Math.Round(Valorevaluta, 6).ToString.Replace(",", ".") & ","
                strSQL = strSQL & Math.Round(ValoreEuro, 6).ToString.Replace(",", ".") & ","
            ElseIf Tipo.Trim = "S" Then
                strSQL = strSQL & "0" & ","
                strSQL = strSQL & Math.Round(Valorevaluta, 6).ToString.Replace(",", ".") & ","
                strSQL = strSQL & Math.Round(ValoreEuro, 6).ToString.Replace(",", ".") & ","
            End If
            strSQL = strSQL & "'" & Utility.ValidateString(Vettura, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & Math.Round(EuroKm, 6).ToString.Replace(",", ".") & ","
            strSQL = strSQL & "0"
            strSQL = strSQL & ")"
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRigaNotaSpesa")

            Dim LastKey As Integer = 1
            strSQL = "SELECT MAX(CHIAVE) FROM dt_notespesa_rows WHERE USERINUSE = '" & Login.SessionID & "'"
            DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            Dim tmp As String = DbCmd.ExecuteScalar() & ""
            If tmp <> "" Then LastKey = Integer.Parse(tmp)

            ' Refreshing the header in the same transaction keeps the header totals in step with
            ' the rows when the caller commits.
            If AggiornaTestata = True Then
                'Aggiorno La Testata della nota di spesa
                If AggiornaTestataNotaSpesa(DBdata, DBdataTran, ChiaveNotaSpesa) = False Then Throw New Exception("er_AggiornaTestataNotaSpesa_" & ChiaveNotaSpesa)
            End If

            Return LastKey
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Esegue la modifica della riga della prima nota
    ''' </summary>
    ''' <param name="Chiave">Chiave </param>
    ''' <returns>True</returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaNotaSpesaXAppr(ByVal Chiave As Integer, ByVal Tipo As String, _
                                               ByVal Quantita As Decimal, ByVal Valorevaluta As Decimal, ByVal ValoreEuro As Decimal, ByVal Cambio As Decimal, ForzaValore As Boolean, _
                                               ByVal AggiornaTestata As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If ModificaRigaNotaSpesaXAppr(DBData, myTrans, Chiave, Tipo, Quantita, Valorevaluta, ValoreEuro, Cambio, ForzaValore, AggiornaTestata) = False Then Throw New Exception("er_ModificaRigaNotaSpesa")
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Esegue la modifica della riga della prima nota
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave </param>
    ''' <returns>Nothing Errore; Chiave se va Ok</returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaNotaSpesaXAppr(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal Chiave As Integer, ByVal Tipo As String, _
                                               ByVal Quantita As Decimal, _
                                               ByVal Valorevaluta As Decimal, ByVal ValoreEuro As Decimal, ByVal Cambio As Decimal, ForzaValore As Boolean, _
                                               ByVal AggiornaTestata As Boolean) As Boolean
        Try
            Dim RigaOrigine As RigaNotaSpesa = RecuperaRigaNotaSpesa(DBdata, DBdataTran, Chiave)
            ' The row is re-read so its report key is available for the header refresh. A missing
            ' row comes back with Chiave 0 and stops the change.
            If RigaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaNotaSpesa_" & Chiave)
            If ModificaRigaNotaSpesaXAppr(DBdata, DBdataTran, RigaOrigine, Tipo, Quantita, Valorevaluta, ValoreEuro, Cambio, ForzaValore, AggiornaTestata) = False Then Throw New Exception("er_ModificaRigaNotaSpesa")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Esegue la modifica dei valori val e qty in approvazione
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="RigaOrigine">Riga originale</param>
    ''' <returns>Nothing Errore; Chiave se va Ok</returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaNotaSpesaXAppr(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal RigaOrigine As RigaNotaSpesa, ByVal Tipo As String, _
                                               ByVal Quantita As Decimal, _
                                               ByVal Valorevaluta As Decimal, ByVal ValoreEuro As Decimal, ByVal Cambio As Decimal, ForzaValore As Boolean, _
                                               ByVal AggiornaTestata As Boolean) As Boolean
        Try
            ' Only approval values, TIPO, CAMBIO and FORZAVALORE change here. The entered quantity
            ' and values stay as recorded.
            Dim strSQL As String = "UPDATE dt_notespesa_rows SET"
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL &= " TIPO='" & Utility.ValidateString(If(Tipo, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " QTAAPPROV=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            strSQL &= " VALOREVALUTAAPPROV=" & Math.Round(Valorevaluta, 6).ToString.Replace(",", ".") & ","
            strSQL &= " VALOREEUROAPPROV=" & Math.Round(ValoreEuro, 6).ToString.Replace(",", ".") & ","
            strSQL &= " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            strSQL &= " FORZAVALORE=" & Utility.Convert_BooleanToInt(ForzaValore)
            strSQL = strSQL & " WHERE CHIAVE = " & RigaOrigine.Chiave
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaRigaNotaSpesa")
            ' The header totals are refreshed in the same transaction, so TOTALEVALOREAPPROV
            ' follows the new approved values.
            If AggiornaTestata = True Then
                'Aggiorno La Testata della nota di spesa
                If AggiornaTestataNotaSpesa(DBdata, DBdataTran, RigaOrigine.ChiaveNotaSpesa) = False Then Throw New Exception("er_AggiornaTestataNotaSpesa_" & RigaOrigine.ChiaveNotaSpesa)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Esegue la modifica della riga della prima nota
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga</param>
    ''' <returns>True</returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaNotaSpesa(ByVal Chiave As Integer, ByVal Data As Integer, ByVal Descrizione As String, _
                                          ByVal Localita As String, ByVal Tipo As String, ByVal Quantita As Decimal, ByVal Valorevaluta As Decimal, _
                                          ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreEuro As Decimal, _
                                          ByVal TipoNotaSpesa As String, ByVal CartaCredito As Boolean, ByVal VEttura As String, _
                                          ByVal EuroKm As Decimal, _
                                           ByVal AggiornaTestata As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If ModificaRigaNotaSpesa(DBData, myTrans, Chiave, Data, Descrizione, Localita, Tipo, Quantita, Valorevaluta, Valuta, Cambio, ValoreEuro, _
                                       TipoNotaSpesa, CartaCredito, VEttura, EuroKm, AggiornaTestata) = False Then Throw New Exception("er_ModificaRigaNotaSpesa")
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Esegue la modifica della riga della prima nota
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave della riga</param>
    ''' <returns>Nothing Errore; Chiave se va Ok</returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                          ByRef DBdataTran As OdbcTransaction, _
                                          ByVal Chiave As Integer, ByVal Data As Integer, ByVal Descrizione As String, _
                                          ByVal Localita As String, ByVal Tipo As String, ByVal Quantita As Decimal, ByVal Valorevaluta As Decimal, _
                                          ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreEuro As Decimal, _
                                          ByVal TipoNotaSpesa As String, ByVal CartaCredito As Boolean, ByVal Vettura As String, _
                                          ByVal EuroKm As Decimal, _
                                           ByVal AggiornaTestata As Boolean) As Boolean
        Try
            Dim RigaOrigine As RigaNotaSpesa = RecuperaRigaNotaSpesa(DBdata, DBdataTran, Chiave)
            ' The row is re-read so its report key is available for the header refresh. A missing
            ' row comes back with Chiave 0 and stops the change.
            If RigaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaNotaSpesa_" & Chiave)
            If ModificaRigaNotaSpesa(DBdata, DBdataTran, RigaOrigine, Data, Descrizione, Localita, Tipo, Quantita, Valorevaluta, Valuta, Cambio, ValoreEuro, _
                                       TipoNotaSpesa, CartaCredito, Vettura, EuroKm, AggiornaTestata) = False Then Throw New Exception("er_ModificaRigaNotaSpesa")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Esegue la modifica della riga della prima nota
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="RigaOrigine">Riga Originale</param>
    ''' <returns>Nothing Errore; Chiave se va Ok</returns>
    ''' <remarks></remarks>
    Public Function ModificaRigaNotaSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                          ByVal RigaOrigine As RigaNotaSpesa, _
                                          ByVal Data As Integer, ByVal Descrizione As String, ByVal Localita As String, ByVal Tipo As String, _
                                          ByVal Quantita As Decimal, ByVal Valorevaluta As Decimal, ByVal Valuta As String, ByVal Cambio As Decimal, ByVal ValoreEuro As Decimal, _
                                          ByVal TipoNotaSpesa As String, ByVal CartaCredito As Boolean, ByVal Vettura As String, _
                                          ByVal EuroKm As Decimal, _
                                          ByVal AggiornaTestata As Boolean) As Boolean
        Try
            ' Only the entered values change. QTAAPPROV, VALOREVALUTAAPPROV, VALOREEUROAPPROV and
            ' FORZAVALORE keep their values, so this call leaves the approved total unchanged.
            Dim strSQL As String = "UPDATE dt_notespesa_rows SET"
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL &= " DATA = " & Data & ","
            strSQL &= " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " LOCALITA='" & Utility.ValidateString(If(Localita, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " TIPO='" & Utility.ValidateString(If(Tipo, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            strSQL &= " VALOREVALUTA=" & Math.Round(Valorevaluta, 6).ToString.Replace(",", ".") & ","
            strSQL &= " VALUTA='" & Utility.ValidateString(If(Valuta, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " CAMBIO=" & Math.Round(Cambio, 6).ToString.Replace(",", ".") & ","
            strSQL &= " VALOREEURO=" & Math.Round(ValoreEuro, 6).ToString.Replace(",", ".") & ","
            strSQL &= " TIPONOTASPESA='" & Utility.ValidateString(If(TipoNotaSpesa, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " CARTACREDITO = " & Utility.Convert_BooleanToInt(CartaCredito) & ","
            strSQL &= " VETTURAAZIENDALE='" & Utility.ValidateString(If(Vettura, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " EUROKM=" & Math.Round(EuroKm, 6).ToString.Replace(",", ".")
            strSQL = strSQL & " WHERE CHIAVE = " & RigaOrigine.Chiave
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaRigaNotaSpesa")
            'Aggiorno la testata della nota
            If AggiornaTestata = True Then
                If AggiornaTestataNotaSpesa(DBdata, DBdataTran, RigaOrigine.ChiaveNotaSpesa) = False Then Throw New Exception("er_AggiornaTestataNotaSpesa_" & RigaOrigine.ChiaveNotaSpesa)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina La riga desiderata dalla prima nota
    ''' </summary>
    ''' <param name="Chiave">Chiave della prima nota da eliminare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaNotaSpesa(ByVal Chiave As Integer, _
                                            ByVal AggiornaTestata As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If EliminaRigaNotaSpesa(DBData, myTrans, Chiave, AggiornaTestata) = False Then Throw New Exception("er_EliminaRigaNotaSpesa")
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina La riga desiderata dalla prima nota e tutte le sue dipendenze
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveRiga">Chiave della prima nota da eliminare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                         ByRef DBdataTran As OdbcTransaction, _
                                         ByVal ChiaveRiga As Integer, _
                                         ByVal AggiornaTestata As Boolean) As Boolean
        Try
            Dim RigaOrigine As RigaNotaSpesa = RecuperaRigaNotaSpesa(DBdata, DBdataTran, ChiaveRiga)
            ' The row is re-read so its report key is available for the header refresh. A missing
            ' row comes back with Chiave 0 and stops the delete.
            If RigaOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaNotaSpesa_" & ChiaveRiga)
            If EliminaRigaNotaSpesa(DBdata, DBdataTran, RigaOrigine, AggiornaTestata) = False Then Throw New Exception("er_EliminaRigaNotaSpesa_" & ChiaveRiga)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina La riga desiderata dalla prima nota e tutte le sue dipendenze
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="RigaOrigine">Riga Originale</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaRigaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                         ByRef DBdataTran As OdbcTransaction, _
                                         ByVal RigaOrigine As RigaNotaSpesa, _
                                         ByVal AggiornaTestata As Boolean) As Boolean
        Try
            'Elimino la riga selezionata:
            Dim StrCol As New Specialized.StringCollection
            StrCol.Add("CHIAVE=" & RigaOrigine.Chiave)
            ' If no row is deleted the call fails, so the header is refreshed only after a real
            ' delete.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_notespesa_rows", StrCol, True) <= 0 Then Throw New Exception("er_delete_dt_notespesa_rows_" & RigaOrigine.Chiave)

            'Aggiorno La Testata della nota di spesa
            If AggiornaTestata = True Then
                If AggiornaTestataNotaSpesa(DBdata, DBdataTran, RigaOrigine.ChiaveNotaSpesa) = False Then Throw New Exception("er_AggiornaTestataNotaSpesa_" & RigaOrigine.ChiaveNotaSpesa)
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Pagamento"

    ''' <summary>
    ''' Aggiorna lo stato del pagamento della nota di spesa
    ''' </summary>
    ''' <param name="ChiaveNotaSpesa">Chiave Nota spesa</param>
    ''' <param name="DataPagamento">Data pagamento</param>
    ''' <param name="Azione">"" se respinto inseriscipagamento se inserimento pagamento</param>
    ''' <returns>False Errore; True Ok</returns>
    ''' <remarks></remarks>
    Public Function AggiornaValoreTotalePagato(ByVal ChiaveNotaSpesa As Integer, ByVal DataPagamento As Integer, ByVal Azione As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If AggiornaValoreTotalePagato(DBData, myTrans, ChiaveNotaSpesa, DataPagamento, Azione) = False Then Throw New Exception("Er_AggiornaValoreTotale_ChiaveNota" & ChiaveNotaSpesa)
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna lo stato del pagamento della nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="ChiaveNotaSpesa">Chiave Nota spesa</param>
    ''' <param name="DataPagamento">Data pagamento</param>
    ''' <param name="Azione">"" se respinto inseriscipagamento se inserimento pagamento</param>
    ''' <returns>False Errore; True Ok</returns>
    ''' <remarks></remarks>
    Public Function AggiornaValoreTotalePagato(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                                ByRef ChiaveNotaSpesa As Integer, ByVal DataPagamento As Integer, ByVal Azione As String) As Boolean
        ' Recomputes TOTALEPAGATO, STATOPAG and the payment user and date of one report from its
        ' rows in dt_notespesa_pag. It runs in the caller's transaction, so movements inserted or
        ' deleted earlier in the same transaction are already counted.
        Try
            'ValoreTotalePagato
            Dim TotaleValorePagato As Decimal = 0
            Dim DataUltimoPagamento As Integer = 0
            Dim UtenteUltimoPagamento As String = ""
            Dim strSQL As String = ""
            Dim DbCmd As OdbcCommand
            Dim DbRead As OdbcDataReader

            'Leggo se ho una nota di spesa e recupero tutte le sue info
            Dim Notaspesa As NotaSpesa = RecuperaNotaSpesa(DBdata, DBdataTran, ChiaveNotaSpesa)
            ' RecuperaNotaSpesa returns a default NotaSpesa with Chiave 0 both when the report is
            ' absent and when reading fails. The report must exist before its payment state is
            ' touched.
            If Notaspesa.Chiave <= 0 Then Throw New Exception("er_TestataNotaSpesa")

            'Leggo le righe dei pagamenti associate:
            strSQL = "SELECT SUM(VALORE)as VALORE,MAX(DATAMOV) AS DATAMOV,MAX(UTENTE) AS UTENTE from dt_notespesa_pag where CHIAVENOTA=" & Notaspesa.Chiave
            DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            DbRead = DbCmd.ExecuteReader()
            While DbRead.Read
                ' With no movements, SUM and both MAX values are NULL. The paid total then stays 0
                ' and the last user and date stay empty. A result where any one of the three is
                ' NULL is treated the same way, so all three are taken together or not at all.
                If DbRead("VALORE") IsNot DBNull.Value AndAlso DbRead("DATAMOV") IsNot DBNull.Value AndAlso DbRead("UTENTE") IsNot DBNull.Value Then
                    TotaleValorePagato = CDec(DbRead("VALORE"))
                    DataUltimoPagamento = CInt(DbRead("DATAMOV"))
                    UtenteUltimoPagamento = CStr(DbRead("UTENTE"))
                End If
            End While
            DbRead.Close()

            strSQL = "UPDATE dt_notespesa_head set "
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL &= " TOTALEPAGATO=" & Math.Round(TotaleValorePagato, 6).ToString.Replace(",", ".") & ","
            'Se il valore pagato è uguale al valore approvato la nota è completamente pagata.
            If TotaleValorePagato = Notaspesa.TotaleValoreApprovato Then
                strSQL &= " STATOPAG='" & CInt(StatoPagamento.Pagata) & "',"
            ElseIf TotaleValorePagato > 0 Then  'Se è maggiore di 0 è un pagamento parziale
                strSQL &= " STATOPAG='" & CInt(StatoPagamento.Parziale) & "',"
            ElseIf TotaleValorePagato = 0 Then  'Sennò è stata staccato il run
                strSQL &= " STATOPAG='" & CInt(StatoPagamento.RilascioPagamento) & "',"
            End If
            ' Azione must not be Nothing, since Trim is called on it. With "inseriscipagamento"
            ' and a positive total, the paying user becomes the logged-in user. The payment date
            ' becomes the larger of the given date and the latest movement date, so entering an
            ' earlier-dated movement never moves DATAPAGAMENTO back. Any other action rebuilds
            ' user and date from the movements that remain.
            If Azione.Trim = "inseriscipagamento" Then
                If TotaleValorePagato > 0 Then
                    strSQL &= " UTENTEPAGAMENTO='" & Login.Utente & "',"
                    If DataPagamento >= DataUltimoPagamento Then
                        strSQL &= " DATAPAGAMENTO=" & DataPagamento
                    Else
                        strSQL &= " DATAPAGAMENTO=" & DataUltimoPagamento
                    End If
                Else
                    strSQL &= " DATAPAGAMENTO=DATAPAGAMENTO"
                End If
            Else
                ' When removing movements leaves a total of 0 or less, both the payment user and
                ' the payment date are cleared.
                If TotaleValorePagato <= 0 Then
                    strSQL &= " UTENTEPAGAMENTO='',"
                    strSQL &= " DATAPAGAMENTO=0"
                Else
                    strSQL &= " UTENTEPAGAMENTO='" & Utility.ValidateString(If(UtenteUltimoPagamento, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
                    strSQL &= " DATAPAGAMENTO=" & DataUltimoPagamento
                End If
            End If
            strSQL &= " WHERE CHIAVE=" & Notaspesa.Chiave
            DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_ModificaTOtalePagato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "AllegatiNotaSpesa"

    ''' <summary>
    ''' Riempie la struttura Allegato di Riga della prima nota
    ''' </summary>
    ''' <param name="DBRead">Riga da cui prelevare le info</param>
    ''' <returns>Struttura riempita</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaAllegatoRigaNoteSpesa(ByRef DBRead As OdbcDataReader) As AllegatoNoteSpesa
        RiempiStrutturaAllegatoRigaNoteSpesa = Nothing
        Try
            Dim myAllegato As New AllegatoNoteSpesa
            myAllegato = New AllegatoNoteSpesa() With {
                        .Chiave = CInt(DBRead("CHIAVE")),
                        .ChiaveNotaSpesa = CInt(DBRead("CHIAVENOTASPESA")),
                        .ChiaveRigaNotaSpesa = CInt(DBRead("CHIAVERIGANOTASPESA")),
                        .CodiceDocumento = CInt(DBRead("CODICEDOCUMENTO")),
                        .Descrizione = CStr(DBRead("DESCRIZIONE")),
                        .TipoDocumento = CStr(DBRead("TIPODOCUMENTO"))}

            RiempiStrutturaAllegatoRigaNoteSpesa = myAllegato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga di allegato della Nota di spesa
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga di allegato</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegatoNoteSpesa(ByVal Chiave As Integer) As AllegatoNoteSpesa
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaAllegatoNoteSpesa = RecuperaAllegatoNoteSpesa(DBData, Chiave)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga allegato della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="Chiave">Chiave della riga di allegato</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegatoNoteSpesa(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As AllegatoNoteSpesa
        Try
            Return RecuperaAllegatoNoteSpesa(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga allegato della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave della riga di allegato</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegatoNoteSpesa(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                              ByVal Chiave As Integer) As AllegatoNoteSpesa
        Try
            Dim RitAllegato As New AllegatoNoteSpesa
            Dim strSQL As String = "SELECT * FROM dt_notespesa_all WHERE CHIAVE=" & Chiave
            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim DBRead As OdbcDataReader = DbCmd.ExecuteReader()
            While DBRead.Read()
                RitAllegato = RiempiStrutturaAllegatoRigaNoteSpesa(DBRead)
            End While
            DBRead.Close()

            ' Nothing for a Structure is its default value. Callers reading .Chiave on the result
            ' get 0 when the attachment is not found.
            If RitAllegato.Chiave <= 0 Then
                RecuperaAllegatoNoteSpesa = Nothing
            Else
                RecuperaAllegatoNoteSpesa = RitAllegato
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le righe di allegato della Nota di spesa
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della riga della nota di spesa da cui ricercare gli allegati</param>
    ''' <returns>Array list contenente le info</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegatiNoteSpesa(ByVal ChiaveNota As Integer, Optional ByVal TipoDocumento As String = Nothing) As List(Of AllegatoNoteSpesa)
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaAllegatiNoteSpesa = RecuperaAllegatiNoteSpesa(DBData, ChiaveNota, TipoDocumento)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le righe di allegato della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="ChiaveNota">Chiave della Nota di spesa da dove andare a ricercare gli allegati</param>
    ''' <returns>Array list contenente le info</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegatiNoteSpesa(ByRef DBdata As OdbcConnection, ByVal ChiaveNota As Integer, Optional ByVal TipoDocumento As String = Nothing) As List(Of AllegatoNoteSpesa)
        Try
            Return RecuperaAllegatiNoteSpesa(DBdata, Nothing, ChiaveNota, TipoDocumento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutte le righe di allegato della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveNota">Chiave della Nota di spesa da dove andare a ricercare gli allegati</param>
    ''' <returns>Array list contenente le info</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegatiNoteSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                             ByVal ChiaveNota As Integer, Optional ByVal TipoDocumento As String = Nothing) As List(Of AllegatoNoteSpesa)
        Try
            Dim arrAllegati As New List(Of AllegatoNoteSpesa)
            Dim strSQL As String = "SELECT * FROM dt_notespesa_all WHERE  (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CHIAVENOTASPESA=" & ChiaveNota
            ' Nothing or an empty type returns attachments of every type.
            If If(TipoDocumento, "") <> "" Then
                strSQL &= " AND TIPODOCUMENTO='" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.ComparingValue) & "'"
            End If

            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim DBRead As OdbcDataReader = DbCmd.ExecuteReader()

            While DBRead.Read
                arrAllegati.Add(RiempiStrutturaAllegatoRigaNoteSpesa(DBRead))
            End While
            DBRead.Close()
            Return arrAllegati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la riga di allegato della Nota di spesa
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave della riga di nota di spesa dove ricercare l'allegato</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegatoRigaNotaSpesa(ByVal ChiaveRiga As Integer) As AllegatoNoteSpesa
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaAllegatoRigaNotaSpesa = RecuperaAllegatoRigaNotaSpesa(DBData, ChiaveRiga)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera la riga di allegato della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="ChiaveRiga">Chiave della riga di nota di spesa dove ricercare l'allegato</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegatoRigaNotaSpesa(ByRef DBdata As OdbcConnection, ByVal ChiaveRiga As Integer) As AllegatoNoteSpesa
        Try
            Return RecuperaAllegatoRigaNotaSpesa(DBdata, Nothing, ChiaveRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la riga di allegato della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveRiga">Chiave della riga di nota di spesa dove ricercare l'allegato</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAllegatoRigaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal ChiaveRiga As Integer) As AllegatoNoteSpesa
        Try

            Dim RitAllegato As New AllegatoNoteSpesa
            ' If several attachments point at the same expense row, the last one read is returned.
            Dim strSQL As String = "SELECT * FROM dt_notespesa_all WHERE CHIAVERIGANOTASPESA=" & ChiaveRiga
            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If

            Dim DBRead As OdbcDataReader = DbCmd.ExecuteReader()
            While DBRead.Read()
                RitAllegato = RiempiStrutturaAllegatoRigaNoteSpesa(DBRead)
            End While
            DBRead.Close()

            If RitAllegato.Chiave <= 0 Then
                RecuperaAllegatoRigaNotaSpesa = Nothing
            Else
                RecuperaAllegatoRigaNotaSpesa = RitAllegato
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un nuovo allegato per le note spesa
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciAllegatoNotaSpesa(ByVal ChiaveNota As Integer, _
                                               ByVal ChiaveRigaNotaSpesa As Integer, ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, _
                                               ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            If InserisciAllegatoNotaSpesa(DBData, myTrans, DBArchivio, DBArchivioTran, ChiaveNota, ChiaveRigaNotaSpesa, _
                                          DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento, _
                                          OriginalUploadedFile, FileTemporaneo) = False Then Throw New Exception("er_InserisciAllegatoNotaSpesa")

            ' Both transactions are committed only after the whole inner insert succeeded. Any
            ' failure before that point rolls back both.
            myTrans.Commit()
            myTrans = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un nuovo allegato per le note spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciAllegatoNotaSpesa(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByRef DBArchivio As OdbcConnection, _
                                               ByRef DBArchivioTran As OdbcTransaction, _
                                               ByVal ChiaveNota As Integer, ByVal ChiaveRigaNotaSpesa As Integer, _
                                               ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String, _
                                               ByVal OriginalUploadedFile As String, ByVal FileTemporaneo As String) As Boolean
        ' Stores the uploaded file in the archive and then records the attachment row. Both steps
        ' use the transactions passed in, so the caller can undo them together.
        Try
            ' The report must exist before the file is stored, so no archive document is written
            ' for a missing report.
            If RecuperaNotaSpesa(DBdata, DBdataTran, ChiaveNota).Chiave <= 0 Then Throw New Exception("er_TestataNotaSpesa_" & ChiaveNota)

            Dim myDoc As New FunzioniDocumentale(Login)
            Dim OriginalFilename As String = If(OriginalUploadedFile, "")
            ' The extension is everything from the last "."
            ' onward, and the proposed name is everything after the last "\". "doc\ricevuta.pdf"
            ' gives ".pdf", passed on as "pdf", and the name "ricevuta.pdf". Without a dot after the
            ' last "\" the extension is empty. A Nothing file name makes LastIndexOf throw and the
            ' insert fail.
            Dim ExtensionFile As String = If(OriginalFilename.LastIndexOf(".") > OriginalFilename.LastIndexOf("\"), OriginalFilename.Substring(OriginalFilename.LastIndexOf("."), OriginalFilename.Length - OriginalFilename.LastIndexOf(".")), "")
            Dim FileNameProposto As String = OriginalFilename.ToString.Substring(OriginalFilename.LastIndexOf("\") + 1)
            Dim FileTemporaneoDec As String = Utility.DecryptData(FileTemporaneo)
            Dim DescrizioneFile As String = "Allegato NotaSpesa"
            If If(DescrizioneAllegato, "").Trim <> "" Then DescrizioneFile = DescrizioneAllegato

            Dim CodiceFile As Long = myDoc.SalvaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, FileNameProposto, _
                                                     FileTemporaneoDec, 0, DescrizioneFile, If(TipoDocumento, ""), NumeroDocumento, "NOTASPESA", ChiaveNota, _
                                                     Login.Utente, 0, ExtensionFile.Replace(".", ""), CInt(DataDocumento), _
                                                      FunzioniDocumentale.TipoPercorso.PWArchivio, 0, "", 0)
            ' A document code of 0 means the file was not stored, so no attachment row is written.
            If CodiceFile = 0 Then Throw New Exception("er_SalvaFile")

            ' NumeroDocumento and DataDocumento go only to the document archive. The attachment
            ' row keeps the document code, description and type.
            If InserisciAllegatoNotaSpesa(DBdata, DBdataTran, ChiaveNota, ChiaveRigaNotaSpesa, CodiceFile, _
                                          DescrizioneAllegato, TipoDocumento) = False Then Throw New Exception("er_inserisciallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un nuovo allegato per le note spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciAllegatoNotaSpesa(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal ChiaveNota As Integer, _
                                               ByVal ChiaveRigaNotaSpesa As Integer, _
                                               ByVal CodiceDocumento As Integer, ByVal DescrizioneAllegato As String, ByVal TipoDocumento As String) As Boolean
        Try
            Dim strSQL As String = "INSERT INTO dt_notespesa_all (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,CHIAVENOTASPESA,CHIAVERIGANOTASPESA,CODICEDOCUMENTO,DESCRIZIONE,TIPODOCUMENTO)"
            ' USERINUSE stays empty here because the new attachment key is never read back.
            strSQL = strSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            ' Same key rule as the other tables: highest CHIAVE plus one, or 1 on an empty table.
            strSQL = strSQL & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_notespesa_all AS NEWK),"
            strSQL = strSQL & ChiaveNota & ","
            strSQL = strSQL & ChiaveRigaNotaSpesa & ","
            strSQL = strSQL & CodiceDocumento & ","
            strSQL = strSQL & "'" & Utility.ValidateString(DescrizioneAllegato, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(TipoDocumento, TelnoVan.TelnoVan.MatchType.ComparingValue) & "')"
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciAllegatoNotaSpesa")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica un allegato per le note spesa
    ''' </summary>
    ''' <param name="ChiaveNota">Chiave della riga/testata di nota di spesa</param>
    ''' <param name="ChiaveAllegato">Chiave allegato da modificare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaAllegatoNotaSpesa(ByVal ChiaveNota As Integer, _
                                              ByVal ChiaveRigaNotaSpesa As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, _
                                              ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            If ModificaAllegatoNotaSpesa(DBData, myTrans, DBArchivio, DBArchivioTran, _
                                         ChiaveNota, ChiaveRigaNotaSpesa, ChiaveAllegato, ChiaveDocumento, _
                                          DescrizioneAllegato, NumeroDocumento, DataDocumento, TipoDocumento) = False Then Throw New Exception("er_ModificaAllegatoNotaSpesa")

            myTrans.Commit()
            myTrans = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica un allegato per le note spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveNota">Chiave della riga di contabilità in cui andare a modificare l'allegato</param>
    ''' <param name="ChiaveAllegato">Chiave allegato da modificare</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaAllegatoNotaSpesa(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                              ByRef DBArchivio As OdbcConnection, _
                                              ByRef DBArchivioTran As OdbcTransaction, _
                                              ByVal ChiaveNota As Integer, _
                                              ByVal ChiaveRigaNotaSpesa As Integer, ByVal ChiaveAllegato As Integer, ByVal ChiaveDocumento As Integer, _
                                              ByVal DescrizioneAllegato As String, ByVal NumeroDocumento As String, ByVal DataDocumento As String, ByVal TipoDocumento As String) As Boolean
        Try
            ' ChiaveNota must be an existing report here, although the overload called below
            ' accepts 0 to mean no report filter.
            If RecuperaNotaSpesa(DBdata, DBdataTran, ChiaveNota).Chiave <= 0 Then Throw New Exception("er_TestataNotaSpesa")

            ' The overload called here takes the attachment key first and Tipo before Numero. This
            ' order differs from this method's own parameters.
            If ModificaAllegatoNotaSpesa(DBdata, DBdataTran, ChiaveAllegato, ChiaveNota, ChiaveRigaNotaSpesa, ChiaveDocumento, _
                                        DescrizioneAllegato, TipoDocumento, NumeroDocumento, CInt(DataDocumento)) = False Then Throw New Exception("er_modificaallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica un allegato per le note spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveAllegato">Chiave allegato da modificare</param>
    ''' <param name="ChiaveNota">Chiave della riga di contabilità in cui andare a modificare l'allegato</param>
    ''' <param name="Descrizione">Descrizione dell'allegato da modificare</param>
    ''' <param name="Tipo">Tipo di documento assocciato</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaAllegatoNotaSpesa(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                               ByVal ChiaveAllegato As Integer, _
                                              ByVal ChiaveNota As Integer, ByVal ChiaveRigaNotaSpesa As Integer, ByVal ChiaveDocumento As Integer, _
                                              ByVal Descrizione As String, ByVal Tipo As String, ByVal Numero As String, ByVal Data As Integer) As Boolean
        Try
            Dim myDoc As New FunzioniDocumentale(Login)
            Dim strSQL As String = "UPDATE dt_notespesa_all SET"
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            strSQL &= " DESCRIZIONE='" & Utility.ValidateString(If(Descrizione, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= " TIPODOCUMENTO='" & Utility.ValidateString(If(Tipo, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'"
            strSQL = strSQL & " WHERE CHIAVE = " & ChiaveAllegato
            ' A key of 0 leaves out that filter. With a report or row key that does not belong to
            ' the attachment, the UPDATE touches no row and fails.
            If ChiaveNota <> 0 Then
                strSQL = strSQL & " AND CHIAVENOTASPESA = " & ChiaveNota
            End If
            If ChiaveRigaNotaSpesa <> 0 Then
                strSQL = strSQL & " AND CHIAVERIGANOTASPESA = " & ChiaveRigaNotaSpesa
            End If
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_modificaallegato")

            ' Document attributes are changed in the same company transaction, so a failure there
            ' also undoes the attachment row update.
            If myDoc.ModificaAttributiFile(DBdata, DBdataTran, ChiaveDocumento, Tipo, Numero, Data, Descrizione, "", 0) = False Then Throw New Exception("er_modificadocumentoallegato")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina gli allegati della scheda
    ''' </summary>
    ''' <param name="Chiave">Chiave dell'allegato</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaAllegatoNotaSpesa(ByVal Chiave As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            If EliminaAllegatoNotaSpesa(DBData, myTrans, DBArchivio, DBArchivioTran, Chiave) = False Then Throw New Exception("er_EliminaAllegato")

            myTrans.Commit()
            myTrans = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina gli allegati della scheda
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave dell'allegato</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaAllegatoNotaSpesa(ByRef DBdata As OdbcConnection, _
                                             ByRef DBdataTran As OdbcTransaction, _
                                             ByRef DBArchivio As OdbcConnection, _
                                              ByRef DBArchivioTran As OdbcTransaction, _
                                             ByVal Chiave As String) As Boolean
        Try
            ' Chiave must be numeric, or CInt throws. The attachment is read first because its
            ' document code is still needed after the row is deleted.
            Dim DatiAllegato As AllegatoNoteSpesa = RecuperaAllegatoNoteSpesa(DBdata, DBdataTran, CInt(Chiave))
            If DatiAllegato.Chiave <= 0 Then Throw New Exception("er_Allegato_" & Chiave)

            Dim StrCol As New Specialized.StringCollection
            StrCol.Add("CHIAVE=" & Chiave)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_notespesa_all", StrCol, True) <= 0 Then Throw New Exception("er_delete_dt_notespesa_all_" & Chiave)

            ' The archive file is removed after the attachment row, within the transactions passed
            ' in. A failure in either step makes the outer overload roll back both.
            Dim myDoc As New FunzioniDocumentale(Login)
            If myDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DatiAllegato.CodiceDocumento) = False Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina gli allegati della scheda
    ''' </summary>
    ''' <param name="ChiaveRiga">Chiave Dettaglio</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaAllegatoRigaNotaSpesa(ByVal ChiaveRiga As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Dim DBArchivio As New OdbcConnection
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction()
            DBArchivio.ConnectionString = Login.DBArchivioString
            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction()

            If EliminaAllegatoRigaNotaSpesa(DBData, myTrans, DBArchivio, DBArchivioTran, ChiaveRiga) = False Then Throw New Exception("er_EliminaAllegato")

            myTrans.Commit()
            myTrans = Nothing
            DBArchivioTran.Commit()
            DBData.Close()
            DBArchivio.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            If DBArchivioTran IsNot Nothing Then DBArchivioTran.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
            If DBArchivio.State Then DBArchivio.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina gli allegati della scheda
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveRiga">Chiave Dettaglio</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaAllegatoRigaNotaSpesa(ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByRef DBArchivio As OdbcConnection, _
                                             ByRef DBArchivioTran As OdbcTransaction, _
                                            ByVal ChiaveRiga As String) As Boolean
        Try
            ' Deletion is by expense row key rather than attachment key. ChiaveRiga must be
            ' numeric.
            Dim DatiAllegato As AllegatoNoteSpesa = RecuperaAllegatoRigaNotaSpesa(DBdata, DBdataTran, CInt(ChiaveRiga))
            If DatiAllegato.Chiave <= 0 Then Throw New Exception("er_Allegato_" & ChiaveRiga)

            Dim StrCol As New Specialized.StringCollection
            StrCol.Add("CHIAVERIGANOTASPESA=" & ChiaveRiga)
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_notespesa_all", StrCol, True) <= 0 Then Throw New Exception("er_delete_dt_notespesa_all_" & ChiaveRiga)

            Dim myDoc As New FunzioniDocumentale(Login)
            If myDoc.EliminaFile(DBdata, DBdataTran, DBArchivio, DBArchivioTran, DatiAllegato.CodiceDocumento) = False Then Throw New Exception("er_EliminaFile")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "funzioni varie"

    ''' <summary>
    ''' Blocca il record principale e tutte le sue dipendenze
    ''' </summary>
    ''' <returns>True se non bloccato oppure bloccato con successo</returns>
    ''' <remarks></remarks>
    Public Function BloccaRecordNotaSpesa(ByVal ChiaveNotaSpesa As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If BloccaRecordNotaSpesa(DBData, myTrans, ChiaveNotaSpesa) = False Then Throw New Exception("er_BloccaRecordSchedaNotaSpesa")
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Blocca il record principale
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <returns>True se non bloccato oppure bloccato con successo</returns>
    ''' <remarks></remarks>
    Public Function BloccaRecordNotaSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveNotaSpesa As Integer) As Boolean
        Try
            'Blocco il record principale della Nota di spesa
            Dim StrCol As New Specialized.StringCollection
            StrCol.Add("CHIAVE=" & ChiaveNotaSpesa)
            ' When the record is already locked, by this session or any other, nothing is written
            ' and True is returned. ImpostaModalitaSchedaNoteSpesa checks the lock owner before it
            ' calls this.
            If Utility.IsDBRecordLock(DBdata, DBdataTran, StrCol, "dt_notespesa_head", True).isLock = False Then
                ' The lock is written with the session id and the program name
                ' "GestioneNoteSpesa". SbloccaRecordNoteSpesa matches that same pair when
                ' releasing.
                If Utility.DBRecordLock(DBdata, DBdataTran, "dt_notespesa_head", StrCol, True, Login.SessionID, "GestioneNoteSpesa", True) = False Then Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sblocca i record della nota spese che impegnati da quel login
    ''' </summary>
    ''' <returns>True Ok; False Errore</returns>
    ''' <remarks></remarks>
    Public Function SbloccaRecordNoteSpesa(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction()

            If SbloccaRecordNoteSpesa(DBData, myTrans, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaRecordNoteSpesa")

            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sblocca i record della nota spese che impegnati da quel login
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <returns>True Ok; False Errore</returns>
    ''' <remarks></remarks>
    Public Function SbloccaRecordNoteSpesa(ByRef DBdata As OdbcConnection, _
                                           ByRef DBdataTran As OdbcTransaction, _
                                           ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim StrCol As New Specialized.StringCollection
            If SbloccaInteroLogin = True Then
                ' This matches every USERINUSE value that begins with Login.IDLogin, so locks of
                ' all sessions stored under that prefix are released together.
                StrCol.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                ' The literal "SessionID" is a marker for the current session. Any other text is
                ' taken as the id of the session whose locks are released.
                If SessionID = "SessionID" Then
                    StrCol.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    StrCol.Add("USERINUSE='" & Utility.ValidateString(If(SessionID, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'")
                End If
            End If
            ' Only locks set by this program are released. Freshly inserted headers carry an empty
            ' PRGINUSE and are never matched.
            StrCol.Add("PRGINUSE='GestioneNoteSpesa'")
            If Utility.DBRecordLock(DBdata, DBdataTran, "dt_notespesa_head", StrCol, False, "SessionID", "GestioneNoteSpesa", True) = False Then Throw New Exception("er_DBRecordLock")
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Imposta la modalità della scheda note spese
    ''' </summary>
    ''' <param name="ChiaveNoteSpesa">Chiave della note spese</param>
    ''' <param name="RecordLock">Struttura contenete le informazioni circa lo stato dei record della prima nota</param>
    ''' <param name="ModalitaDaImpostare">OpzioneRichiestaModifica O opzioniRichiestaVisualizza</param>
    ''' <returns>0 Errore, 1 Modifica, 0 Visualizza</returns>
    ''' <remarks></remarks>
    Public Function ImpostaModalitaSchedaNoteSpesa(ByVal ChiaveNoteSpesa As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction()

            Dim Modalita As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaSchedaNoteSpesa(DBData, myTrans, ChiaveNoteSpesa, RecordLock, ModalitaDaImpostare)

            myTrans.Commit()
            DBData.Close()
            Return Modalita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Imposta la modalità della scheda note spese
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveNoteSpesa">Chiave della note spese</param>
    ''' <param name="RecordLock">Struttura contenete le informazioni circa lo stato dei record della nota di speda</param>
    ''' <param name="ModalitaDaImpostare">OpzioneRichiestaModifica O opzioniRichiestaVisualizza</param>
    ''' <returns>0 Errore, 1 Modifica, 0 Visualizza</returns>
    ''' <remarks></remarks>
    Public Function ImpostaModalitaSchedaNoteSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                   ByVal ChiaveNoteSpesa As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, _
                                                   Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Try
            ' Nothing for an enum is its zero value, which is also what any failure returns.
            ImpostaModalitaSchedaNoteSpesa = Nothing

            'Leggo se esiste il record sul database
            Dim StrCol As New Specialized.StringCollection
            StrCol.Add("CHIAVE=" & ChiaveNoteSpesa)
            ' RecordLock goes back to the caller through ByRef, so the lock state read here is
            ' available after the call.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, StrCol, "dt_notespesa_head", True)
            ' Locked by this session: edit mode, or view mode after releasing the lock when
            ' "visualizza" is requested. Locked by another session: view mode. Unlocked: edit mode
            ' only when "modifica" is requested and the lock succeeds, otherwise view mode.
            ' Requests compare case-insensitively. A Nothing request throws at ToLower, and the
            ' result is then Nothing.
            If RecordLock.isLock = True Then
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' The release condition is session and program, not the report key, so it
                        ' covers every header this session holds in GestioneNoteSpesa. If the
                        ' release fails, the lock stays and the record remains in edit mode.
                        If (SbloccaRecordNoteSpesa(DBdata, DBdataTran, False, "SessionID") = True) Then
                            Return TelnoVan.TelnoVan.ModalitaScheda.opzioniRichiestaVisualizza
                        Else
                            Return TelnoVan.TelnoVan.ModalitaScheda.opzioniRichiestaModifica
                        End If
                    Else
                        Return TelnoVan.TelnoVan.ModalitaScheda.opzioniRichiestaModifica
                    End If
                Else
                    Return TelnoVan.TelnoVan.ModalitaScheda.opzioniRichiestaVisualizza
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If BloccaRecordNotaSpesa(DBdata, DBdataTran, ChiaveNoteSpesa) = True Then
                        Return TelnoVan.TelnoVan.ModalitaScheda.opzioniRichiestaModifica
                    Else
                        Return TelnoVan.TelnoVan.ModalitaScheda.opzioniRichiestaVisualizza
                    End If
                Else
                    Return TelnoVan.TelnoVan.ModalitaScheda.opzioniRichiestaVisualizza
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera il prossimo contatore relativo al settore Note spesa
    ''' </summary>
    ''' <param name="AnnoContatore">Anno in cui prelevare il contatore</param>
    ''' <returns>stringa Numero note spesa</returns>
    ''' <remarks></remarks>
    Public Function RecuperaProssimoContatoreNumeroNotaSpesa(ByVal AnnoContatore As Integer) As String
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction()

            Dim sReturn As String = RecuperaProssimoContatoreNumeroNotaSpesa(DBData, myTrans, AnnoContatore)
            If sReturn Is Nothing Then Throw New Exception("er_RecuperaProssimoContatoreNumeroNotaSpesa")

            myTrans.Commit()
            DBData.Close()
            Return sReturn
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera il prossimo contatore relativo al settore Note spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="AnnoContatore">Anno in cui prelevare il contatore</param>
    ''' <returns>stringa Numero note spesa</returns>
    ''' <remarks></remarks>
    Public Function RecuperaProssimoContatoreNumeroNotaSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal AnnoContatore As Integer) As String
        Try
            'Numerica nota
            Dim NumeroNota As String = ""
            Dim NumeroFattura As Integer = CInt(Utility.GetNextNumber(DBdata, DBdataTran, "NOTESPESA", Login.Azienda, True, True, AnnoContatore, "", "Funzioni Note Spesa").ToString)
            ' A counter of 0 or less is treated as a failure, so no number is built from it.
            If NumeroFattura <= 0 Then Throw New Exception("er_GetNextNumber")
            ' The number is the year with its first two characters removed, followed by the
            ' counter padded to four digits. Counter 7 adds "0007" and counter 123 adds "0123".
            ' PadLeft never shortens, so counter 12345 keeps all five digits. A year shorter than
            ' two characters makes Remove throw, and Nothing is returned.
            NumeroNota = AnnoContatore.ToString.Remove(0, 2) & NumeroFattura.ToString.PadLeft(4, "0"c)
            Return NumeroNota
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Imposta in maniera definitiva il contatore.
    ''' </summary>
    ''' <param name="NumeroNotaSpesa">Numero della Nota spesa da settare sul contatore</param>
    ''' <param name="Confermato">True se Definitivo; False se ACC</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaContatoreNumeroNotaSpesa(ByVal NumeroNotaSpesa As String, ByVal Confermato As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction()

            If SettaContatoreNumeroNotaSpesa(DBData, myTrans, NumeroNotaSpesa, Confermato) = False Then Throw New Exception("er_SettaContatoreNumeroNotaSpesa")

            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Imposta in maniera definitiva il contatore.
    ''' </summary>
    ''' <param name="NumeroNotaSpesa">Numero della Nota spesa da settare sul contatore</param>
    ''' <param name="Confermato">True se Definitivo; False se ACC</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SettaContatoreNumeroNotaSpesa(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroNotaSpesa As String, ByVal Confermato As Boolean) As Boolean
        Try
            If If(NumeroNotaSpesa, "").Trim <> "" Then
                ' The number is split back into its parts. The first two characters are the year
                ' digits and everything after them is the counter, so a number ending in "0007"
                ' gives LastCounter 7.
                Dim LastCounter As Integer = Integer.Parse(NumeroNotaSpesa.Remove(0, 2))
                ' The two year digits are widened to a four-digit year in the current century.
                ' The result selects the counter row of that year.
                Dim LastYear As Integer = Date.Now.Year - Date.Now.Year Mod 100 + Integer.Parse(NumeroNotaSpesa.Substring(0, 2))

                If Confermato = True Then
                    'Setto il contatore

                    Dim strSQL As String = "SELECT NUMERO FROM pw_contatori WHERE " & _
                                                     " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND CODICE='NOTESPESA' AND ANNO=" & LastYear
                    Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
                    Dim UltimoContatoreAllocato As String = DbCmd.ExecuteScalar() & ""
                    ' A confirmed number is written to the counter only in two cases: no value is
                    ' stored yet for that year, or the stored value is exactly one below this
                    ' number. A stored 6 with number 7 is written, and a stored 9 with number 7 is
                    ' not. In the second case only the counter lock is released, so a higher value
                    ' already stored is never moved back.
                    If UltimoContatoreAllocato.Trim = "" OrElse Integer.Parse(UltimoContatoreAllocato) + 1 = LastCounter Then
                        If Utility.SetNextNumber(DBdata, DBdataTran, "NOTESPESA", LastCounter, Login.Azienda, LastYear, "") = False Then Throw New Exception("er_SetNextNumber")
                    Else
                        '1) Unlockcounter Lo sblocco se appartiene al mio SessioniID
                        Dim StrCol As New Specialized.StringCollection
                        StrCol.Add("CODICE='NOTESPESA'")
                        StrCol.Add("ANNO=" & LastYear)
                        If Utility.IsDBRecordLock(DBdata, DBdataTran, StrCol, "pw_contatori", True).isLock = True Then
                            If Utility.UnlockCounter(DBdata, DBdataTran, "NOTESPESA", LastYear, "", True) = False Then Throw New Exception("er_UnlockCounter")
                        End If
                    End If
                Else
                    Dim StrCol As New Specialized.StringCollection
                    StrCol.Add("CODICE='NOTESPESA'")
                    StrCol.Add("ANNO=" & LastYear)
                    ' For an unconfirmed number the counter value is left as it is. Only its lock
                    ' is released, if one exists.
                    If Utility.IsDBRecordLock(DBdata, DBdataTran, StrCol, "pw_contatori", True).isLock = True Then
                        If Utility.UnlockCounter(DBdata, DBdataTran, "NOTESPESA", LastYear, "", True) = False Then Throw New Exception("er_UnlockCounter")
                    End If
                End If
            Else
                'Sblocco il contatore Se si si decide di sbloccare regolarmente 
                If SbloccaContatore(False, "SessionID") = False Then Throw New Exception("er_SbloccaContatore")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sblocca i contatori delle note spese impegnati da quel login
    ''' </summary>
    ''' <returns>True Ok; False Errore</returns>
    ''' <remarks></remarks>
    Public Function SbloccaContatore(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction()
            If SbloccaContatore(DBData, myTrans, SbloccaInteroLogin, SessionID) = False Then Throw New Exception("er_SbloccaContatore")

            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sblocca i contatori delle note spese impegnati da quel login
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <returns>True Ok; False Errore</returns>
    ''' <remarks></remarks>
    Public Function SbloccaContatore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            'Sblocco i contatori
            Dim StrCol As New Specialized.StringCollection
            If SbloccaInteroLogin = True Then
                StrCol.Add("USERINUSE LIKE'" & Login.IDLogin & "%'")
            Else
                If SessionID = "SessionID" Then
                    StrCol.Add("USERINUSE='" & Login.SessionID & "'")
                Else
                    StrCol.Add("USERINUSE='" & Utility.ValidateString(If(SessionID, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'")
                End If
            End If
            ' Only counter locks taken by GETNEXTNUMBER on code NOTESPESA are released, so
            ' counters of other modules are left alone.
            StrCol.Add("PRGINUSE='GETNEXTNUMBER'")
            StrCol.Add("CODICE='NOTESPESA'")
            If Utility.DBRecordLock(DBdata, DBdataTran, "pw_contatori", StrCol, False, "SessionID", "GETNEXTNUMBER", True) = False Then Throw New Exception("er_BloccaRecord")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Funzioni Commenti"

    ''' <summary>
    ''' Recupera i Commenti associati ad una specifica Nota di Spesa
    ''' </summary>
    ''' <param name="CodiceNotaSpesa">Codice Nota Spesa associata al commento</param>
    ''' <param name="ModalitaRestituzione">Diagnostico, Testo o TextBox</param>
    ''' <returns>ArrayList Testi </returns>
    ''' <remarks>Il Diagnostico Restituirà tutti i Test</remarks>
    Public Function RecuperaCommenti(ByVal CodiceNotaSpesa As String, _
                                     Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaCommenti = RecuperaCommenti(DBData, CodiceNotaSpesa, ModalitaRestituzione)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera i Commenti associati ad una specifica Nota di Spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="CodiceNotaSpesa">Codice Nota Spesa associata al commento</param>
    ''' <param name="ModalitaRestituzione">Diagnostico, Testo o TextBox</param>
    ''' <returns>ArrayList Testi </returns>
    ''' <remarks>Il Diagnostico Restituirà tutti i Test</remarks>
    Public Function RecuperaCommenti(ByRef DBdata As OdbcConnection, ByVal CodiceNotaSpesa As String, _
                                     Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Try
            Return RecuperaCommenti(DBdata, Nothing, CodiceNotaSpesa, ModalitaRestituzione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera i Commenti associati ad una specifica Nota di Spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="CodiceNotaSpesa">Codice Nota Spesa associata al commento</param>
    ''' <param name="ModalitaRestituzione">Diagnostico, Testo o TextBox</param>
    ''' <returns>ArrayList Testi </returns>
    ''' <remarks>Il Diagnostico Restituirà tutti i Test</remarks>
    Public Function RecuperaCommenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceNotaSpesa As String, _
                                     Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.TextBox) As ArrayList
        Try
            Dim RigheNote As New ArrayList
            Dim myNote As New FunzioniCommenti(Login)
            Dim strCondizione As New Specialized.StringCollection
            ' Comments are found by the report code as text in CODICENOTESPESA, not by a numeric
            ' key.
            strCondizione.Add("CODICENOTESPESA='" & Utility.ValidateString(If(CodiceNotaSpesa, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'")

            ' These system columns are passed to PrelevaNote as the ones not to consider when
            ' building the returned comments.
            Dim ColNonDaConsiderare As New System.Collections.Specialized.StringCollection
            ColNonDaConsiderare.Add("TIPIDOCUMENTO")
            ColNonDaConsiderare.Add("VISUALIZZAWEB")
            ColNonDaConsiderare.Add("ARGOMENTONOTA")
            ColNonDaConsiderare.Add("DATACREAZIONE")
            ColNonDaConsiderare.Add("UTENTECREAZIONE")
            ColNonDaConsiderare.Add("DATASCADENZA")

            RigheNote = myNote.PrelevaNote(DBdata, DBdataTran, "dt_notespesa_note", ModalitaRestituzione, strCondizione, ColNonDaConsiderare, True, "", "")

            Return RigheNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un commento associati ad una specifica Nota di Spesa
    ''' </summary>
    ''' <param name="ChiaveCommento">Chiave commento da recuperare</param>
    ''' <returns>ArrayList Commento </returns>
    ''' <remarks></remarks>
    Public Function RecuperaCommento(ByVal ChiaveCommento As Integer) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaCommento = RecuperaCommento(DBData, ChiaveCommento)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera un commento associati ad una specifica Nota di Spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="ChiaveCommento">Chiave commento da recuperare</param>
    ''' <returns>ArrayList Commento </returns>
    ''' <remarks></remarks>
    Public Function RecuperaCommento(ByRef DBdata As OdbcConnection, ByVal ChiaveCommento As Integer) As ArrayList
        Try
            Return RecuperaCommento(DBdata, Nothing, ChiaveCommento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera un commento associati ad una specifica Nota di Spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveCommento">Chiave commento da recuperare</param>
    ''' <returns>ArrayList Commento </returns>
    ''' <remarks></remarks>
    Public Function RecuperaCommento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCommento As Integer) As ArrayList
        Try
            Dim RigheNote As New ArrayList
            Dim myNote As New FunzioniCommenti(Login)
            Dim strCondizione As New Specialized.StringCollection
            strCondizione.Add("CHIAVE=" & ChiaveCommento)

            Dim ColNonDaConsiderare As New System.Collections.Specialized.StringCollection
            ColNonDaConsiderare.Add("TIPIDOCUMENTO")
            ColNonDaConsiderare.Add("VISUALIZZAWEB")
            ColNonDaConsiderare.Add("ARGOMENTONOTA")
            ColNonDaConsiderare.Add("DATACREAZIONE")
            ColNonDaConsiderare.Add("UTENTECREAZIONE")
            ColNonDaConsiderare.Add("DATASCADENZA")

            ' A single comment is always read in TextBox mode, whatever mode the caller uses for
            ' lists.
            RigheNote = myNote.PrelevaNote(DBdata, DBdataTran, "dt_notespesa_note", FunzioniCommenti.ModalitaRestituzioneNota.TextBox, strCondizione, ColNonDaConsiderare, True, "", "")

            Return RigheNote
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un commento ad una nota di spesa 
    ''' </summary>
    ''' <param name="CodiceNotaSpesa">Codice Nota Spesa associata al commento</param>
    ''' <param name="Commento">Testo commento</param>
    ''' <param name="TipiDocSuCuiRiportare">Tipi di documento su cui verrà riportato </param>
    ''' <param name="VisualizzaSulWeb">Se Visibile in WebApplication</param>
    ''' <param name="ArgomentoNota">Argomento della nota.</param>
    ''' <param name="DataScadenza">Data di scadenza del commento.</param>
    ''' <returns>True Ok - False errore</returns>
    ''' <remarks>La procedura di inserimento è tramite il codice Nota Spesa</remarks>
    Public Function InserisciCommento(ByVal CodiceNotaSpesa As String, ByVal Commento As String, _
                                      ByVal TipiDocSuCuiRiportare As String, ByVal VisualizzaSulWeb As Boolean, _
                                      ByVal ArgomentoNota As String, ByVal DataScadenza As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If InserisciCommento(DBData, myTrans, CodiceNotaSpesa, Commento, TipiDocSuCuiRiportare, VisualizzaSulWeb, ArgomentoNota, DataScadenza) = False Then Throw New Exception("er_InserisciCommento")

            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un commento ad una nota di spesa 
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="CodiceNotaSpesa">Codice Nota Spesa associata al commento</param>
    ''' <param name="Commento">Testo commento</param>
    ''' <param name="TipiDocSuCuiRiportare">Tipi di documento su cui verrà riportato </param>
    ''' <param name="VisualizzaSulWeb">Se Visibile in WebApplication</param>
    ''' <param name="ArgomentoNota">Argomento della nota.</param>
    ''' <param name="DataScadenza">Data di scadenza del commento.</param>
    ''' <returns>True Ok - False errore</returns>
    ''' <remarks>La procedura di inserimento è tramite il codice Nota Spesa</remarks>
    Public Function InserisciCommento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceNotaSpesa As String, ByVal Commento As String, _
                                      ByVal TipiDocSuCuiRiportare As String, ByVal VisualizzaSulWeb As Boolean, _
                                      ByVal ArgomentoNota As String, ByVal DataScadenza As Integer) As Boolean
        Try
            Dim myNote As New FunzioniCommenti(Login)
            Dim ValoriDiSistema As New Hashtable
            ValoriDiSistema.Add("CODICENOTESPESA", CodiceNotaSpesa)
            ValoriDiSistema.Add("TIPIDOCUMENTO", TipiDocSuCuiRiportare)
            ' Stored as lowercase "true" or "false", the same text ModificaCommento writes.
            ValoriDiSistema.Add("VISUALIZZAWEB", VisualizzaSulWeb.ToString.ToLower)
            Dim StampaInseritoDa As Boolean = False
            ValoriDiSistema.Add("ARGOMENTONOTA", ArgomentoNota)
            ValoriDiSistema.Add("UTENTECREAZIONE", Login.Utente)
            ValoriDiSistema.Add("DATASCADENZA", DataScadenza)
            ' The creation time is stored as text in the "yyyy-MM-dd HH:mm:ss" pattern.
            ValoriDiSistema.Add("DATACREAZIONE", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            Dim LastKey As Integer = myNote.InserisciNuovoCommento(DBdata, DBdataTran, _
                                                                   "dt_notespesa_note", ValoriDiSistema, Commento, True, "", False, "", False)
            ' A key of 0 or less from InserisciNuovoCommento means nothing was inserted.
            If LastKey <= 0 Then Throw New Exception("er_InserisciNuovoCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Modifica un commento ad una nota di spesa 
    ''' </summary>
    ''' <param name="Chiave">Chiave del commento da modificare</param>
    ''' <param name="CodiceNotaSpesa">Codice Nota Spesa associata al commento</param>
    ''' <param name="Commento">Testo commento</param>
    ''' <param name="TipiDocSuCuiRiportare">"si",per attivare la stampa su contabilita,"" o "no"  </param>
    ''' <param name="VisualizzaSulWeb">Se Visibile in WebApplication</param>
    ''' <param name="ArgomentoNota">Argomento della nota.</param>
    ''' <param name="DataScadenza">Data di scadenza del commento.</param>
    ''' <returns>True Ok - False errore</returns>
    ''' <remarks>La procedura di modifica è tramite la chiave del commento</remarks>
    Public Function ModificaCommento(ByVal Chiave As Integer, ByVal CodiceNotaSpesa As String, ByVal Commento As String, _
                                      ByVal TipiDocSuCuiRiportare As String, ByVal VisualizzaSulWeb As Boolean, _
                                      ByVal ArgomentoNota As String, ByVal DataScadenza As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If ModificaCommento(DBData, myTrans, Chiave, CodiceNotaSpesa, Commento, TipiDocSuCuiRiportare, VisualizzaSulWeb, ArgomentoNota, DataScadenza) = False Then Throw New Exception("er_ModificaCommento")

            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Modifica un commento ad una nota di spesa 
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave del commento da modificare</param>
    ''' <param name="CodiceNotaSpesa">Codice Nota Spesa associata al commento</param>
    ''' <param name="Commento">Testo commento</param>
    ''' <param name="TipiDocSuCuiRiportare">"si",per attivare la stampa su contabilita,"" o "no"  </param>
    ''' <param name="VisualizzaSulWeb">Se Visibile in WebApplication</param>
    ''' <param name="ArgomentoNota">Argomento della nota.</param>
    ''' <param name="DataScadenza">Data di scadenza del commento.</param>
    ''' <returns>True Ok - False errore</returns>
    ''' <remarks>La procedura di recupero è tramite il codice della nota spesa</remarks>
    Public Function ModificaCommento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal CodiceNotaSpesa As String, ByVal Commento As String, _
                                      ByVal TipiDocSuCuiRiportare As String, ByVal VisualizzaSulWeb As Boolean, _
                                     ByVal ArgomentoNota As String, ByVal DataScadenza As Integer) As Boolean
        Try
            Dim myNote As New FunzioniCommenti(Login)
            Dim ColVDSInserimento As New System.Collections.Specialized.StringCollection
            ColVDSInserimento.Add("TIPIDOCUMENTO='" & Utility.ValidateString(If(TipiDocSuCuiRiportare, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'")
            ColVDSInserimento.Add("VISUALIZZAWEB='" & VisualizzaSulWeb.ToString.ToLower & "'")
            ColVDSInserimento.Add("ARGOMENTONOTA='" & Utility.ValidateString(If(ArgomentoNota, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'")
            ' Only these four system columns are passed. UTENTECREAZIONE and DATACREAZIONE are not
            ' among them.
            ColVDSInserimento.Add("DATASCADENZA=" & DataScadenza)

            If myNote.ModificaCommento(DBdata, DBdataTran, "dt_notespesa_note", CStr(Chiave), Commento, ColVDSInserimento, False, True) = False Then Throw New Exception("er_ModificaCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un commento associato ad una nota di spesa 
    ''' </summary>
    ''' <param name="ChiaveCommento">Chiave</param>
    ''' <param name="CodiceNotaSpesa">Codice Nota Spesa associata al commento</param>
    ''' <returns>True Ok - False errore</returns>
    ''' <remarks>La procedura di eliminazione è tramite codice nota spesa</remarks>
    Public Function EliminaCommento(ByVal ChiaveCommento As Integer, ByVal CodiceNotaSpesa As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If EliminaCommento(DBData, myTrans, ChiaveCommento, CodiceNotaSpesa) = False Then Throw New Exception("er_EliminaCommento")

            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina un commento associato ad una nota di spesa 
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="ChiaveCommento">Chiave</param>
    ''' <param name="CodiceNotaSpesa">Codice Nota Spesa associata al commento</param>
    ''' <returns>True Ok - False errore</returns>
    ''' <remarks>La procedura di eliminazione è tramite codice nota spesa</remarks>
    Public Function EliminaCommento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveCommento As Integer, ByVal CodiceNotaSpesa As String) As Boolean
        Try
            Dim myNote As New FunzioniCommenti(Login)
            Dim StrConWhere As New Specialized.StringCollection

            ' The comment is deleted by its own key.
            StrConWhere.Add("CHIAVE=" & ChiaveCommento)

            If myNote.EliminaCommento(DBdata, DBdataTran, "dt_notespesa_note", StrConWhere) = False Then Throw New Exception("er_EliminaCommento")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Pagamenti"

    ''' <summary>
    ''' These values are stored as numbers in STATOPAG and written into SQL, so existing members
    ''' must keep their numbers.
    ''' </summary>
    Public Enum StatoPagamento
        InAnalisi = 0
        RilascioApprovazione = 1
        Approvata = 2
        Respinta = 3
        Parziale = 4
        Pagata = 5
        NonPagata = 6
        RilascioPagamento = 7
    End Enum

#Region "Anticipo"

    ''' <summary>
    ''' The advance balance of one user, as kept in dt_notespesa_antc.
    ''' </summary>
    Public Structure AnticipoNotaSpesa
        Public Utente As String
        Public Valore As Decimal
    End Structure

    ''' <summary>
    ''' Riempie la struttura Scheda Nota Spesa
    ''' </summary>
    ''' <param name="RigheDati">Riga da cui prelevare le info</param>
    ''' <returns>Struttura riempita</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaAnticipo(ByVal RigheDati As System.Collections.IEnumerator) As AnticipoNotaSpesa
        RiempiStrutturaAnticipo = Nothing
        Try
            Dim MyRow As New AnticipoNotaSpesa
            MyRow.Utente = CStr(RigheDati.Current("UTENTE"))
            MyRow.Valore = CDec(RigheDati.Current("VALORE"))
            Return MyRow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga dell Anticipo della Nota di spesa
    ''' </summary>
    ''' <param name="Utente">Chiave della riga</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAnticipoNotaSpesa(ByVal Utente As String) As AnticipoNotaSpesa
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaAnticipoNotaSpesa = RecuperaAnticipoNotaSpesa(DBData, Utente)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga dell Anticipo della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="Utente">Chiave della riga</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAnticipoNotaSpesa(ByRef DBdata As OdbcConnection, ByVal Utente As String) As AnticipoNotaSpesa
        Try
            Return RecuperaAnticipoNotaSpesa(DBdata, Nothing, Utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga dell Anticipo della Nota di spesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Utente">Utente</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaAnticipoNotaSpesa(ByRef DBdata As OdbcConnection, _
                                              ByRef DBdataTran As OdbcTransaction, _
                                              ByVal Utente As String) As AnticipoNotaSpesa
        Try
            Dim StrSQL As String = "SELECT * FROM dt_notespesa_antc WHERE UTENTE='" & Utility.ValidateString(If(Utente, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'"
            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(StrSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If

            Dim MyRow As New AnticipoNotaSpesa
            Dim DbDat As New OdbcDataAdapter(DbCmd)
            Dim DtTmp As New DataTable
            DbDat.Fill(DtTmp)

            Dim RigheDati As System.Collections.IEnumerator = DtTmp.Rows.GetEnumerator
            ' When several rows come back, the last one wins. With none, Utente stays Nothing and
            ' Valore 0.
            While RigheDati.MoveNext
                MyRow = RiempiStrutturaAnticipo(RigheDati)
            End While
            Return MyRow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un anticipo nella nota spesa
    ''' </summary>
    ''' <returns>False - True</returns>
    ''' <remarks></remarks>
    Public Function InserisciAnticipoNotaSpesa(ByVal Utente As String, _
                                               ByVal Valore As Decimal) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            'Inserisco il movimento associato all'anticipo
            If InserisciAnticipoNotaSpesa(DBData, myTrans, Utente, Valore) = False Then Throw New Exception("Er_Insert_Anticipo")
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un anticipo nella nota spesa
    ''' </summary>
    ''' <returns>False - True</returns>
    ''' <remarks></remarks>
    Public Function InserisciAnticipoNotaSpesa(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal Utente As String, _
                                               ByVal Valore As Decimal) As Boolean
        Try
            Dim strSQL As String = "INSERT INTO dt_notespesa_antc (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,UTENTE,VALORE)"
            strSQL = strSQL & " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "','','" & Login.Azienda & "',"
            strSQL = strSQL & "'" & Utility.ValidateString(If(Utente, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL = strSQL & Math.Round(Valore, 6).ToString.Replace(",", ".")
            strSQL = strSQL & ")"
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' Exactly one row must be inserted. No key is generated, and the user alone identifies
            ' the advance row.
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("Er_Insert_Anticipo_User_ " & Utente)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna gli anticipi di un utente
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaAnticipi(ByVal Utente As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            If AggiornaAnticipi(DBData, myTrans, Utente) = False Then Throw New Exception("Er_AggiornaAnticipi")
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna gli anticipi di un utente
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AggiornaAnticipi(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     ByVal Utente As String) As Boolean
        ' Recomputes a user's advance balance from that user's payment movements and stores it in
        ' dt_notespesa_antc, adding an offsetting movement when the balance is negative.
        Try
            Dim strSQL As String = ""
            Dim DbCmd As OdbcCommand = Nothing

            'Leggo tutti i movimenti collegati al dipendente
            Dim RighePagamenti As ArrayList = RecuperaRighePagamentiDaDipendente(DBdata, DBdataTran, Utente)
            ' Only advance movements enter the balance. SEGNO "-" subtracts and every other sign
            ' adds. Movements of +500, -200 and -450 give -150.
            Dim Saldo As Decimal = 0
            'Calcolo il Saldo
            For Each movim As Pagamento In RighePagamenti
                If movim.TipoMovimento = TipoMovimento.Anticipo Then
                    If movim.Segno = "-" Then
                        Saldo = Saldo - movim.Valore
                    Else
                        Saldo = Saldo + movim.Valore
                    End If
                End If
            Next

            'Se il moviamento genera un contabilita per l'utente 
            If Saldo < 0 Then
                If Not InserisciMovimentoNoteSpesa(DBdata, DBdataTran, Utente, _
                                                      CInt(Date.Now.Year & Date.Now.Month.ToString.PadLeft(2, "0"c) & Date.Now.Day.ToString.PadLeft(2, "0"c)), _
                                                      "+", -Saldo, TipoMovimento.Anticipo, 0, Utente, "", False) Then Throw New Exception("Er_Ins_NEwAntc")
            End If

            'Aggiorno l'anticipo
            strSQL = "UPDATE dt_notespesa_antc set"
            strSQL &= " PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE='" & Login.Utente & "',"
            strSQL &= " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            If Saldo < 0 Then
                strSQL &= " VALORE=0"
            Else
                strSQL &= " VALORE=" & Math.Round(Saldo, 6).ToString.Replace(",", ".")
            End If
            strSQL = strSQL & " WHERE UTENTE='" & Utility.ValidateString(If(Utente, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'"
            DbCmd = New OdbcCommand()
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(strSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            ' Exactly one advance row per user must exist. InserisciAnticipoNotaSpesa must
            ' therefore have been called exactly once for the user beforehand.
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("Er_AggiornaAnticipi_User" & Utente)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina gli anticipi di un utente
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaAnticipi(ByVal Utente As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            'Elimino gli anticipi
            If EliminaAnticipi(DBData, myTrans, Utente) = False Then Throw New Exception("er_EliminaAnticipi")

            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina gli anticipi di un utente
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function EliminaAnticipi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Utente As String) As Boolean
        Try
            'Eliminazione
            Dim StrCol As New Specialized.StringCollection
            StrCol.Add("UTENTE='" & Utility.ValidateString(If(Utente, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'")
            ' At least one advance row must be deleted for the user, or the call fails.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_notespesa_antc", StrCol, True) <= 0 Then Throw New Exception("er_EliminaAnticipi_" & Utente)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

    Public Structure Pagamento
        Public Chiave As Integer
        Public UtentePagamento As String
        Public DataMov As Integer
        Public Segno As String
        Public Valore As Decimal
        Public TipoMovimento As TipoMovimento
        Public ChiaveNotaSpesa As Integer
        Public Nota As String
        Public Dipendente As String
        Public CartaCredito As Boolean
    End Structure

    ''' <summary>
    ''' Stored as numbers in the TIPO column of dt_notespesa_pag. AggiornaAnticipi counts only
    ''' Anticipo movements in the advance balance.
    ''' </summary>
    Public Enum TipoMovimento
        Anticipo = 0
        Pagamento = 1
    End Enum

    ''' <summary>
    ''' Riempie la struttura scheda prima nota       
    ''' </summary>
    ''' <param name="DBRead">Riga da cui prelevare le info</param>
    ''' <returns>Struttura riempita</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaPagamento(ByRef DBRead As OdbcDataReader) As Pagamento
        RiempiStrutturaPagamento = Nothing
        Try
            Dim MyRow As New Pagamento
            MyRow.Chiave = CInt(DBRead("CHIAVE"))
            ' The UTENTE column feeds UtentePagamento and the TIPO column feeds TipoMovimento. The
            ' numbers in TIPO must therefore match the TipoMovimento values.
            MyRow.UtentePagamento = CStr(DBRead("UTENTE"))
            MyRow.DataMov = CInt(DBRead("DATAMOV"))
            MyRow.Valore = CDec(DBRead("VALORE"))
            MyRow.Segno = CStr(DBRead("SEGNO"))
            MyRow.TipoMovimento = CInt(DBRead("TIPO"))
            MyRow.ChiaveNotaSpesa = CInt(DBRead("CHIAVENOTA"))
            MyRow.Nota = CStr(DBRead("NOTA"))
            MyRow.Dipendente = CStr(DBRead("DIPENDENTE"))
            MyRow.CartaCredito = CBool(DBRead("CARTACREDITO"))
            Return MyRow
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un movimento nella nota spesa
    ''' </summary>
    ''' <returns>False - True</returns>
    ''' <remarks></remarks>
    Public Function InserisciMovimentoNoteSpesa(ByVal UtentePagamento As String, _
                                                ByVal DataMov As Integer, ByVal Segno As String, _
                                                ByVal Valore As Decimal, ByVal Tipo As TipoMovimento, _
                                                ByVal ChiaveNota As Integer, ByVal Dipendente As String, ByVal Nota As String, _
                                                ByVal CartaCredito As Boolean) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            'Inserisco il movimento
            If InserisciMovimentoNoteSpesa(DBData, myTrans, UtentePagamento, _
                                           DataMov, Segno, Valore, Tipo, ChiaveNota, Dipendente, Nota, CartaCredito) = False Then Throw New Exception("er_InserisciMovimentoNoteSpesa")
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserisce un movimento nella nota spesa
    ''' </summary>
    ''' <returns>False - True</returns>
    ''' <remarks></remarks>
    Public Function InserisciMovimentoNoteSpesa(ByRef DBdata As OdbcConnection, _
                                                ByRef DBdataTran As OdbcTransaction, _
                                                ByVal UtentePagamento As String, _
                                                ByVal DataMov As Integer, ByVal Segno As String, _
                                                ByVal Valore As Decimal, ByVal Tipo As TipoMovimento, _
                                                ByVal ChiaveNota As Integer, ByVal Dipendente As String, ByVal Nota As String, _
                                               ByVal CartaCredito As Boolean) As Boolean
        Try
            ' The key is the highest existing CHIAVE plus one, read in the caller's transaction
            ' just before the insert. It is 1 on an empty table and 42 after a MAX of 41.
            Dim Chiave As Integer = 1
            Dim strSQL As String = "SELECT MAX(CHIAVE) FROM dt_notespesa_pag"
            Dim DbCmd As New OdbcCommand(strSQL, DBdata, DBdataTran)

            Dim tmp As String = DbCmd.ExecuteScalar() & ""
            If tmp.Trim <> "" Then Chiave = Integer.Parse(tmp) + 1
            strSQL = "INSERT INTO dt_notespesa_pag(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,STATO,DITTA,CHIAVE,UTENTE,"
            strSQL &= "DATAMOV,SEGNO,VALORE,TIPO,CHIAVENOTA,DIPENDENTE,NOTA,CARTACREDITO,KREGPAGAMENTO)"
            strSQL &= " VALUES(0,'','',"
            strSQL &= "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            strSQL &= "'',"
            strSQL &= "'" & Login.Azienda & "',"
            strSQL &= Chiave & ","
            strSQL &= "'" & Utility.ValidateString(UtentePagamento, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= DataMov & ","
            ' The sign is stored as given. AggiornaAnticipi treats only "-" as negative.
            strSQL &= "'" & Utility.ValidateString(Segno, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= Math.Round(Valore, 6).ToString.Replace(",", ".") & ","
            strSQL &= CInt(Tipo) & ","
            strSQL &= ChiaveNota & ","
            strSQL &= "'" & Utility.ValidateString(Dipendente, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= "'" & Utility.ValidateString(Nota, TelnoVan.TelnoVan.MatchType.ComparingValue) & "',"
            strSQL &= Utility.Convert_BooleanToInt(CartaCredito) & ","
            strSQL &= "0"
            strSQL &= ")"
            DbCmd = New OdbcCommand(strSQL, DBdata, DBdataTran)
            If DbCmd.ExecuteNonQuery() <> 1 Then Throw New Exception("er_InserisciRigaMovimentoNotaSpesa")

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina un movimento della nota spesa
    ''' </summary>
    ''' <returns>False - True</returns>
    ''' <remarks></remarks>
    Public Function EliminaMovimento(ByVal Chiave As Integer) As Boolean
        Dim DBData As New OdbcConnection
        Dim myTrans As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            myTrans = DBData.BeginTransaction

            'Elimino il movimento
            If EliminaMovimento(DBData, myTrans, Chiave) = False Then Throw New Exception("er_EliminaMovimento")
            myTrans.Commit()
            DBData.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Return False
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Elimina un movimento della nota spesa
    ''' </summary>
    ''' <returns>False - True</returns>
    ''' <remarks></remarks>
    Public Function EliminaMovimento(ByRef DBdata As OdbcConnection, _
                                     ByRef DBdataTran As OdbcTransaction, _
                                     ByVal Chiave As Integer) As Boolean
        Try
            Dim StrCol As New Specialized.StringCollection
            StrCol.Add("CHIAVE=" & Chiave)
            ' Payment totals of the report and advance balances are not recomputed here.
            ' AggiornaValoreTotalePagato and AggiornaAnticipi do that.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_notespesa_pag", StrCol, True) <= 0 Then Throw New Exception("er_delete_dt_notespesa_pag_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutti i movimenti legati ad un determinato dipendente
    ''' </summary>
    ''' <param name="Dipendente">Dipendente chiafave</param>
    ''' <returns>Array list contenente le info</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRighePagamentiDaDipendente(ByVal Dipendente As String) As ArrayList
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaRighePagamentiDaDipendente = RecuperaRighePagamentiDaDipendente(DBData, Dipendente)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutti i movimenti legati ad un determinato dipendente
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="Dipendente">Dipendente chiafave</param>
    ''' <returns>Array list contenente le info</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRighePagamentiDaDipendente(ByRef DBdata As OdbcConnection, _
                                                       ByVal Dipendente As String) As ArrayList
        Try
            Return RecuperaRighePagamentiDaDipendente(DBdata, Nothing, Dipendente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera tutti i movimenti legati ad un determinato dipendente
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Dipendente">Dipendente chiafave</param>
    ''' <returns>Array list contenente le info</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRighePagamentiDaDipendente(ByRef DBdata As OdbcConnection, _
                                                       ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal Dipendente As String) As ArrayList
        Try
            Dim arrMovim As New ArrayList
            ' Only movements of this company or with no company, and with empty STATO, are
            ' returned, matched on the DIPENDENTE column.
            Dim StrSQL As String = "SELECT * FROM dt_notespesa_pag WHERE " & _
                                    " (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') and (STATO IS NULL OR STATO='') " & _
                                    " AND DIPENDENTE='" & Utility.ValidateString(If(Dipendente, ""), TelnoVan.TelnoVan.MatchType.ComparingValue) & "'"
            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(StrSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            Dim DBRead As OdbcDataReader = DbCmd.ExecuteReader()
            While DBRead.Read
                arrMovim.Add(RiempiStrutturaPagamento(DBRead))
            End While
            DBRead.Close()
            Return arrMovim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga Pagamento noteSpesa
    ''' </summary>
    ''' <param name="Chiave">Chiave della riga notaspesa</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigaPagamento(ByVal Chiave As Integer) As Pagamento
        Dim DBData As New OdbcConnection
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaRigaPagamento = RecuperaRigaPagamento(DBData, Chiave)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga Pagamento noteSpesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="Chiave">Chiave della riga notaspesa</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigaPagamento(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Pagamento
        Try
            Return RecuperaRigaPagamento(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera una riga Pagamento noteSpesa
    ''' </summary>
    ''' <param name="DBdata">Connessione al database</param>
    ''' <param name="DBdataTran">Transazione valida associata al database</param>
    ''' <param name="Chiave">Chiave della riga notaspesa</param>
    ''' <returns>Struttura contenenti le informazioni</returns>
    ''' <remarks></remarks>
    Public Function RecuperaRigaPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                        ByVal Chiave As Integer) As Pagamento
        Try
            Dim StrSQL As String = "SELECT * FROM dt_notespesa_pag WHERE CHIAVE=" & Chiave
            Dim DbCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(StrSQL, DBdata)
            Else
                DbCmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If

            Dim DBRead As OdbcDataReader = DbCmd.ExecuteReader()
            Dim MyRiga As New Pagamento
            ' When several rows come back, the last one wins. With none, a default Pagamento with
            ' Chiave 0 is returned.
            While DBRead.Read
                MyRiga = RiempiStrutturaPagamento(DBRead)
            End While
            DBRead.Close()
            Return MyRiga
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Strutture"

    Public Structure AllegatoNoteSpesa
        Public Chiave As Integer
        Public ChiaveNotaSpesa As Integer
        Public ChiaveRigaNotaSpesa As Integer
        Public CodiceDocumento As Integer
        Public Descrizione As String
        Public TipoDocumento As String
    End Structure

    Public Structure NotaSpesa
        Public Chiave As Integer
        Public NumeroNota As Integer
        Public DataInizio As Integer
        Public DataFine As Integer
        Public Dipendente As String
        Public Manager As String
        Public Descrizione As String
        Public Cliente As String
        Public VetturaAziendale As String
        Public Statopag As StatoPagamento
        Public TotaleValore As Decimal
        Public TotaleValoreApprovato As Decimal
        Public TotalePagato As Decimal
        Public UtenteCreazione As String
        Public DataCreazione As Integer
        Public UtenteApprovazione As String
        Public DataApprovazione As Integer
        Public UtentePagamento As String
        Public DataPagamento As Integer
        Public DataRegistrazione As Integer
        Public CentroDiCosto As String
        Public CodiceCommessa As String
    End Structure

    Public Structure RigaNotaSpesa
        Public Chiave As Integer
        Public ChiaveNotaSpesa As Integer
        Public Data As Integer
        Public Descrizione As String
        Public Localita As String
        Public TipoNota As String
        Public Quantita As Decimal
        Public ValoreValuta As Decimal
        Public Valuta As String
        Public Cambio As Decimal
        Public ValoreEuro As Decimal
        Public TipoNotaSpesa As String
        Public CartaCredito As Boolean
        Public QtaApprovata As Decimal
        Public ValoreValutaApprovato As Decimal
        Public ValoreEuroApprovato As Decimal
        Public VetturaAziendale As String
        Public EuroKm As Decimal
        Public ForzaValore As Boolean
    End Structure

#End Region

End Class
