' Reads and checks the station rows of a job order and closes the job inside a transaction. Each
' Controlla check has three overloads: one opens its own connection from Login.DBAziendaString,
' one takes only a connection, and one takes a connection plus an optional transaction and runs
' the query. The first two hand Nothing as the transaction to the third. Every query keeps rows
' whose DITTA is null, empty or Login.Azienda, whose STATO is null or empty, and which have
' STAZIONE = 1 and OBSOLETO = 'false'. Errors are logged with Login.Utente and returned as
' Nothing, stResult.Errore or False instead of being thrown.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniCommessa

#Region " Metodi Pubblici "

    ''' <summary>
    ''' Recupera le commessa stazione per impostare lo stato finale
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaStazioniCommessa(ByRef DBData As OdbcConnection, ByVal CodiceCommessa As String) As ArrayList

        Try

            ' Passing Nothing makes the worker overload build its command on the connection alone,
            ' with no transaction.
            Return RecuperaListaStazioniCommessa(DBData, Nothing, CodiceCommessa)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing means failure, while an empty ArrayList means no station matched, so callers
            ' must test for Nothing before iterating.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Worker overload: DBDataTran may be Nothing, and when set it must belong to DBData.
    ''' </summary>
    Public Function RecuperaListaStazioniCommessa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String) As ArrayList

        Try

            Dim sSQL As String
            ' ODBC placeholders are positional, so parameters must be added in the same order as
            ' the ? marks: company first, then job code.
            sSQL = "SELECT * FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            sSQL = sSQL & " AND CODICECOMMESSA = ?"
            ' The exclusions test whether CODICECOMPLETO contains ANTICIPI or AGGIUNTIVI anywhere
            ' in the string, not only as an exact value.
            sSQL = sSQL & " AND STAZIONE = 1 AND OBSOLETO = 'false' AND CODICECOMPLETO NOT LIKE '%ANTICIPI%' AND CODICECOMPLETO NOT LIKE '%AGGIUNTIVI%'"

            ' Esegue la query e assegna l'oggetto di tipo DataTable alla classe
            Dim cmdTMP As OdbcCommand
            ' A command on a connection with a pending transaction must be given that transaction,
            ' otherwise ADO.NET refuses to execute it.
            If DBDataTran Is Nothing Then
                cmdTMP = New OdbcCommand(sSQL, DBData)
            Else
                cmdTMP = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            ' Appending "" turns a Nothing value into an empty string, so the parameter is never
            ' null.
            cmdTMP.Parameters.AddWithValue("?", Login.Azienda & "")
            cmdTMP.Parameters.AddWithValue("?", CodiceCommessa & "")
            Dim adpTMP As OdbcDataAdapter = New OdbcDataAdapter(cmdTMP)
            Dim dtbTMP As DataTable = New DataTable
            adpTMP.Fill(dtbTMP)

            Dim arlRitorno As ArrayList = New ArrayList
            ' Each row is converted by RiempiStrutturaDettaglioRigaCommessa; the query has no
            ' ORDER BY, so the list order is whatever the database returns.
            For Each riga In dtbTMP.Rows
                arlRitorno.Add(RiempiStrutturaDettaglioRigaCommessa(riga))
            Next

            Return arlRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Controllo sulle risorse per verificare se ci sono delle stazioni con versamenti
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaVersamentiStazioni(ByVal CodiceCommessa As String) As stResult
        ' Crea la connessione col database con le nuove impostazioni (che verranno prese tramite la scomposizione della stringa di connessione)
        Dim ODBCLocal As OdbcConnection = New OdbcConnection
        Try

            ' This connection is owned by this method only and is closed in Finally even when an
            ' exception occurs.
            ODBCLocal.ConnectionString = Login.DBAziendaString
            ODBCLocal.Open()

            Dim stRit As stResult
            stRit = ControllaPresenzaVersamentiStazioni(ODBCLocal, Nothing, CodiceCommessa)
            ' An Errore from the worker is turned into an exception so that it is logged here with
            ' the job code, and the method still returns Errore.
            If stRit = stResult.Errore Then Throw New Exception("er_ControllaPresenzaVersamentiStazioni_" & CodiceCommessa)

            ODBCLocal.Close()
            Return stRit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        Finally
            ' Covers the case where an exception skipped the normal Close above.
            If ODBCLocal.State <> ConnectionState.Closed Then ODBCLocal.Close()
        End Try

    End Function
    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function ControllaPresenzaVersamentiStazioni(ByRef DBData As OdbcConnection, ByVal CodiceCommessa As String) As stResult

        Try

            Return ControllaPresenzaVersamentiStazioni(DBData, Nothing, CodiceCommessa)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try

    End Function
    Public Function ControllaPresenzaVersamentiStazioni(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String) As stResult

        Try

            ' Recupera la causale con cui verificare se ci sono state dei versamenti in magazzino
            Dim objFunzMag As FunzioniMagazzino = New FunzioniMagazzino(Login)
            ' The warehouse reason code is looked up by its behaviour VersamentoDaCommessa; a
            ' blank code raises an exception, so the result becomes Errore rather than False.
            Dim objCausVerrif As FunzioniMagazzino.CausaliMovimentoMagazzino = objFunzMag.RecuperaCausaleMovimentoDaComportamentoCausale(DBData, DBDataTran, FunzioniMagazzino.ComportamentoCausale.VersamentoDaCommessa)
            If (objCausVerrif.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleMovimentoDaComportamentoCausale_" & FunzioniMagazzino.ComportamentoCausale.VersamentoDaCommessa)

            ' Controlla se sono stati effettuati dei versamenti a magazzino
            Dim sSQL As String
            ' Counts warehouse movements with that reason whose CHIAVEDETTAGLIORIGACOMMESSA is the
            ' CHIAVE of a station row of the same job. The five parameters are company, job,
            ' reason, company and job, in that order.
            sSQL = "SELECT COUNT(*) FROM dt_maga_mov WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                    " AND (STATO IS NULL OR STATO = '')"
            sSQL = sSQL & " AND CODICECOMMESSA = ?"
            sSQL = sSQL & " AND CAUSALE = ?"
            sSQL = sSQL & " AND  CHIAVEDETTAGLIORIGACOMMESSA IN ("
            sSQL = sSQL & "     SELECT CHIAVE FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                                " AND (STATO IS NULL OR STATO = '')"
            sSQL = sSQL & "     AND CODICECOMMESSA = ?"
            sSQL = sSQL & "     AND STAZIONE = 1 AND OBSOLETO = 'false' AND CODICECOMPLETO NOT LIKE '%ANTICIPI%' AND CODICECOMPLETO NOT LIKE '%AGGIUNTIVI%'"
            sSQL = sSQL & " )"

            ' Esegue la query e assegna l'oggetto di tipo DataTable alla classe
            Dim cmdTMP As OdbcCommand
            If DBDataTran Is Nothing Then
                cmdTMP = New OdbcCommand(sSQL, DBData)
            Else
                cmdTMP = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            cmdTMP.Parameters.AddWithValue("?", Login.Azienda & "")
            cmdTMP.Parameters.AddWithValue("?", CodiceCommessa & "")
            cmdTMP.Parameters.AddWithValue("?", (objCausVerrif.Codice & "").Trim)
            cmdTMP.Parameters.AddWithValue("?", Login.Azienda & "")
            cmdTMP.Parameters.AddWithValue("?", CodiceCommessa & "")
            ' Se c'è almeno un versamento ritorna TRUE
            If cmdTMP.ExecuteScalar() > 0 Then Return stResult.True

            Return stResult.False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try

    End Function

    ''' <summary>
    ''' Controlla che ci siano stazioni senza un versamento
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ControllaPresenzaStazioniDaVersare(ByVal CodiceCommessa As String) As stResult
        ' Crea la connessione col database con le nuove impostazioni (che verranno prese tramite la scomposizione della stringa di connessione)
        Dim ODBCLocal As OdbcConnection = New OdbcConnection
        ' The pattern matches the other self-connecting check: the method opens its own
        ' connection, delegates, rethrows on Errore and closes in Finally.
        Try

            ODBCLocal.ConnectionString = Login.DBAziendaString
            ODBCLocal.Open()

            Dim stRit As stResult
            stRit = ControllaPresenzaStazioniDaVersare(ODBCLocal, Nothing, CodiceCommessa)
            ' An Errore from the worker is rethrown so that this level logs it with the job code
            ' before returning Errore.
            If stRit = stResult.Errore Then Throw New Exception("er_ControllaPresenzaStazioniDaVersare_" & CodiceCommessa)

            ODBCLocal.Close()
            Return stRit

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        Finally
            If ODBCLocal.State <> ConnectionState.Closed Then ODBCLocal.Close()
        End Try

    End Function
    ''' <summary>
    ''' Convenience overload that runs without a transaction.
    ''' </summary>
    Public Function ControllaPresenzaStazioniDaVersare(ByRef DBData As OdbcConnection, ByVal CodiceCommessa As String) As stResult

        Try

            Return ControllaPresenzaStazioniDaVersare(DBData, Nothing, CodiceCommessa)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try

    End Function
    Public Function ControllaPresenzaStazioniDaVersare(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceCommessa As String) As stResult

        Try

            ' Controlla se sono presenti delle stazioni senza versamento
            Dim sSQL As String
            ' Only dt_commes_detail is read, so True means at least one matching station row has
            ' QUANTITAINCOMMESSA other than zero.
            sSQL = "SELECT COUNT(*) FROM dt_commes_detail WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?)" & _
                    " AND (STATO IS NULL OR STATO = '') "
            sSQL = sSQL & " AND CODICECOMMESSA = ?"
            ' Unlike the other queries, the exclusion here compares CODICEPRODOTTO for an exact
            ' match against ANTICIPI and AGGIUNTIVI.
            sSQL = sSQL & " AND STAZIONE = 1 AND OBSOLETO = 'false' AND CODICEPRODOTTO NOT IN ('ANTICIPI', 'AGGIUNTIVI') AND QUANTITAINCOMMESSA <> 0"

            ' Esegue la query e assegna l'oggetto di tipo DataTable alla classe
            Dim cmdTMP As OdbcCommand
            If DBDataTran Is Nothing Then
                cmdTMP = New OdbcCommand(sSQL, DBData)
            Else
                cmdTMP = New OdbcCommand(sSQL, DBData, DBDataTran)
            End If
            cmdTMP.Parameters.AddWithValue("?", Login.Azienda & "")
            cmdTMP.Parameters.AddWithValue("?", CodiceCommessa & "")
            ' A count of 1 or more returns True; 0 returns False.
            If cmdTMP.ExecuteScalar() > 0 Then
                Return stResult.True
            End If

            Return stResult.False

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try

    End Function

    ''' <summary>
    ''' Effettuo il versamento in caso di chiusura e crea le causali di eventuale sfrido e rilegatura
    ''' </summary>
    ''' <param name="CodiceCommessa"></param>
    ''' <param name="DataChiusura"></param>
    ''' <param name="ImpiantoStoccaggio"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ChiudiCommessaConVersamentiMagazzino(ByVal CodiceCommessa As String, _
                                                   ByVal DataChiusura As Integer, ByVal ModChiusura As FunzioniCommessa.ModalitaChiusura, _
                                                   ByVal ImpiantoStoccaggio As String, _
                                                   ByVal HashQtaStazioni As Hashtable) As Boolean
        ' ODBCLocal carries the transaction, and ODBCDataConn is a second connection on which no
        ' transaction is begun here. Both are passed to the worker overload.
        Dim ODBCLocal As New OdbcConnection   'crea nuova connessione per lo stato inizio lavorazione di ogni riga
        Dim ODBCDataConn As New OdbcConnection
        Dim TranData As OdbcTransaction = Nothing
        Try

            ODBCLocal.ConnectionString = Login.DBAziendaString
            ODBCLocal.Open()
            ODBCDataConn.ConnectionString = Login.DBAziendaString
            ODBCDataConn.Open()
            ' The transaction is started only after both connections have opened, so a failure in
            ' Open leaves TranData as Nothing.
            TranData = ODBCLocal.BeginTransaction

            'chiude commessa solo se ci sono versamenti
            If Not ChiudiCommessaConVersamentiMagazzino(ODBCDataConn, ODBCLocal, TranData, CodiceCommessa, DataChiusura, ModChiusura, ImpiantoStoccaggio, HashQtaStazioni) Then Throw New Exception("er_ChiudiCommessaConVersamentiMagazzino_" & CodiceCommessa & "_" & ModChiusura)

            ' This line is reached only when the worker returned True; a False result throws above
            ' and goes to the rollback.
            TranData.Commit()
            ODBCLocal.Close()
            ODBCDataConn.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The check skips rollback when the failure happened before BeginTransaction.
            If Not TranData Is Nothing Then TranData.Rollback()
            Return False
        Finally
            ' Both connections are closed here when an exception bypassed the normal Close calls.
            If ODBCLocal.State <> ConnectionState.Closed Then ODBCLocal.Close()
            If ODBCDataConn.State <> ConnectionState.Closed Then ODBCDataConn.Close()
        End Try

    End Function


#End Region

#Region " Funzioni Private "


#End Region

End Class
