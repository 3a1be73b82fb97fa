Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Web

Partial Public Class FunzioniHR

#Region "Categorie Corsi"

    ''' <summary>
    ''' Riempie struttura categoria corso movendosi sul RecordSet.
    ''' Non chiude la connessione e non fa MoveNext della lista dati.
    ''' </summary>
    ''' <param name="RigheDati">Recordset corrente in lettura/scrittura passato attraverso enumerator.</param>
    ''' <returns>Struttura riempita</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaCategoriaCorso(ByVal RigheDati As IEnumerator) As CategoriaCorso
        ' Reads only the current row; the caller must already have called MoveNext and received
        ' True.
        Try
            Dim Struttura As New CategoriaCorso
            'Testata
            Struttura.Inuse = RigheDati.Current.Item("INUSE")
            Struttura.UserInuse = RigheDati.Current.Item("USERINUSE")
            Struttura.PrgInuse = RigheDati.Current.Item("PRGINUSE")
            Struttura.PWData = RigheDati.Current.Item("PWDATA")
            Struttura.PWUtente = RigheDati.Current.Item("PWUTENTE")
            Struttura.PWProgramma = RigheDati.Current.Item("PWPROGRAMMA")
            Struttura.Stato = RigheDati.Current.Item("STATO")
            Struttura.Ditta = RigheDati.Current.Item("DITTA")
            Struttura.Chiave = RigheDati.Current.Item("CHIAVE")

            Struttura.Descrizione = RigheDati.Current.Item("DESCRIZIONE")
            Struttura.Icona = RigheDati.Current.Item("ICONA")
            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la struttura completa di una categoria di corso
    ''' </summary>
    ''' <param name="Chiave">Chiave della categoria Corso</param>
    ''' <returns>struttura popolata dai dati (utilizzata anche per comprendere se la ricerca ha trovato qualcosa) 
    ''' oppure struttura vuota (optional)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCategoriaCorso(ByVal Chiave As Integer) As CategoriaCorso
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' This overload owns the connection. The Finally block closes it if an exception left
            ' it open, and on error Nothing is returned after logging.
            RecuperaCategoriaCorso = RecuperaCategoriaCorso(DBdata, Nothing, Chiave)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la struttura completa di una categoria di corso
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="Chiave">Chiave della categoria corso</param>    
    ''' <returns>struttura popolata dai dati (utilizzata anche per comprendere se la ricerca ha trovato qualcosa) 
    ''' oppure struttura vuota (optional)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCategoriaCorso(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As CategoriaCorso
        Try
            RecuperaCategoriaCorso = RecuperaCategoriaCorso(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  Ritorna la struttura completa di una categoria di corso
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="DBDataTran">Transazione attiva</param>
    ''' <param name="Chiave">Chiave della categoria corso</param>    
    ''' <returns>struttura popolata dai dati (utilizzata anche per comprendere se la ricerca ha trovato qualcosa) 
    ''' oppure struttura vuota (optional)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaCategoriaCorso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As CategoriaCorso
        Try
            Dim Comando As String
            'si prelevano sempre i dati della ditta se presenti
            Comando = "SELECT * FROM an_hr_corsi_categ WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "')"
            Comando &= " AND CHIAVE=" & Chiave
            Dim Righe = Utility.GetIEnumerator(DBdata, DBdataTran, Comando, Nothing)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Comando)
            Dim Record As New CategoriaCorso
            ' Every matching row overwrites Record, so the last one read wins. With no match the
            ' empty structure created above is returned rather than Nothing. Nothing is reserved
            ' for errors, including a failed fill of a row.
            Do While Righe.MoveNext
                Record = RiempiStrutturaCategoriaCorso(Righe)
            Loop
            Return Record
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'icona grande associata alla categoria corso
    ''' </summary>
    ''' <param name="Categoria">la Categoria</param>
    ''' <returns>Il codice dello styling dell'icona grande</returns>
    ''' <remarks></remarks>
    Public Function RecuperaIcona_BIG_CategoriaCorso(ByVal Categoria As Integer, Optional ByVal UsaDitta As Boolean = True) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            ' This overload owns the connection and closes it in Finally on any path. Errors
            ' return Nothing, distinct from the "" returned when nothing is found.
            RecuperaIcona_BIG_CategoriaCorso = RecuperaIcona_BIG_CategoriaCorso(DBdata, Nothing, Categoria, UsaDitta)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'icona grande associata alla categoria corso
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="Categoria">la Categoria</param>
    ''' <param name="UsaDitta">(opzionale: default TRUE) Usa la ditta.</param>
    ''' <returns>Il codice dello styling dell'icona grande</returns>
    ''' <remarks></remarks>
    Public Function RecuperaIcona_BIG_CategoriaCorso(ByRef DBdata As OdbcConnection, ByVal Categoria As Integer, Optional ByVal UsaDitta As Boolean = True) As String
        Try
            RecuperaIcona_BIG_CategoriaCorso = RecuperaIcona_BIG_CategoriaCorso(DBdata, Nothing, Categoria, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'icona grande associata alla categoria corso
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="DBdataTran">Eventuale transazione attiva</param>
    ''' <param name="Categoria">la Categoria</param>
    ''' <param name="UsaDitta">(opzionale: default TRUE) Usa la ditta.</param>
    ''' <returns>Il codice dello styling dell'icona grande</returns>
    ''' <remarks></remarks>
    Public Function RecuperaIcona_BIG_CategoriaCorso(ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal Categoria As Integer, Optional ByVal UsaDitta As Boolean = True) As String
        Try
            Dim Comando As String
            Dim DbCmd As OdbcCommand
            Comando = "SELECT pw_icon_big.CODSTILE FROM an_hr_corsi_categ "
            ' LEFT OUTER JOIN keeps the category row even when no icon matches its ICONA. The
            ' joined DITTA is then NULL, so the row also passes the company filter below. CODSTILE
            ' comes back NULL and the caller receives an empty string.
            Comando &= " LEFT OUTER JOIN pw_icon_big ON an_hr_corsi_categ.ICONA = pw_icon_big.CODICE "
            Comando &= " WHERE an_hr_corsi_categ.CHIAVE=" & Categoria
            ' With UsaDitta False, icon rows of every company qualify. If several match,
            ' ExecuteScalar returns CODSTILE from the first row only.
            If UsaDitta Then Comando &= " AND ( pw_icon_big.DITTA IS NULL OR pw_icon_big.DITTA='' OR pw_icon_big.DITTA='" & Login.Azienda & "') "

            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(Comando, DBdata)
            Else
                DbCmd = New OdbcCommand(Comando, DBdata, DBdataTran)
            End If
            ' ExecuteScalar gives Nothing when no row matches and DBNull when CODSTILE is NULL.
            ' Concatenating with "" turns both into an empty string before Trim. So "" means not
            ' found, while Nothing means an error was logged.
            Return (DbCmd.ExecuteScalar & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'icona grande associata alla categoria corso
    ''' </summary>
    ''' <param name="CodiceIcona">il codice dell'icona</param>
    ''' <returns>Il codice dello styling dell'icona grande</returns>
    ''' <remarks></remarks>
    Public Function RecuperaIcona_BIG(ByVal CodiceIcona As Integer, Optional ByVal UsaDitta As Boolean = True) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            ' This overload owns the connection and closes it in Finally on any path. Errors
            ' return Nothing, distinct from the "" returned when nothing is found.
            RecuperaIcona_BIG = RecuperaIcona_BIG(DBdata, Nothing, CodiceIcona, UsaDitta)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'icona grande associata alla categoria corso
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="CodiceIcona">il codice dell'icona</param>
    ''' <returns>Il codice dello styling dell'icona grande</returns>
    ''' <remarks></remarks>
    Public Function RecuperaIcona_BIG(ByRef DBdata As OdbcConnection, ByVal CodiceIcona As Integer, Optional ByVal UsaDitta As Boolean = True) As String
        Try
            RecuperaIcona_BIG = RecuperaIcona_BIG(DBdata, Nothing, CodiceIcona, UsaDitta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna l'icona grande associata alla categoria corso
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="DBdataTran">Eventuale transazione attiva</param>
    ''' <param name="CodiceIcona">il codice dell'icona</param>
    ''' <returns>Il codice dello styling dell'icona grande</returns>
    ''' <remarks></remarks>
    Public Function RecuperaIcona_BIG(ByRef DBdata As OdbcConnection, _
                                            ByRef DBdataTran As OdbcTransaction, _
                                            ByVal CodiceIcona As Integer, Optional ByVal UsaDitta As Boolean = True) As String
        Try
            Dim Comando As String
            Dim DbCmd As OdbcCommand
            Comando = "SELECT CODSTILE FROM pw_icon_big WHERE CODICE=" & CodiceIcona
            ' Without the company filter, icon rows of any company match. ExecuteScalar returns
            ' the first column of the first row only.
            If UsaDitta Then Comando &= " AND ( DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "

            If DBdataTran Is Nothing Then
                DbCmd = New OdbcCommand(Comando, DBdata)
            Else
                DbCmd = New OdbcCommand(Comando, DBdata, DBdataTran)
            End If
            Return (DbCmd.ExecuteScalar & "").Trim
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' blocca un record di Categoria corso.
    ''' </summary>
    ''' <param name="ChiaveCategoria">Chiave del record da bloccare</param>    
    ''' <returns>true=ok, false=errore</returns>
    ''' <remarks></remarks>
    Public Function BloccaRecordCategoriaCorso(ByVal ChiaveCategoria As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim trans As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            trans = DBdata.BeginTransaction
            'blocco il record
            If Not BloccaRecordCategoriaCorso(DBdata, trans, ChiaveCategoria) Then Throw New Exception("er_BloccaRecordCategoriaCorso")
            trans.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' blocca un record di Categoria corso.
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="DBDataTran">Transazione attiva</param>
    ''' <param name="ChiaveCategoria">Chiave del record da bloccare</param>    
    ''' <returns>true=ok, false=errore</returns>
    ''' <remarks></remarks>
    Public Function BloccaRecordCategoriaCorso(ByRef DBData As OdbcConnection, _
                                               ByRef DBDataTran As OdbcTransaction, _
                                               ByVal ChiaveCategoria As Integer) As Boolean
        Try
            ' The same key condition is used both for the lock check and for taking the lock, in
            ' the form "CHIAVE=n".
            Dim keypart As New System.Collections.Specialized.StringCollection
            keypart.Add("CHIAVE=" & ChiaveCategoria)

            ' se NON e' bloccato accedo
            Dim RecordLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBData, DBDataTran, keypart, "an_hr_corsi_categ", True)
            If Not RecordLock.isLock Then
                Dim esito As Boolean
                ' blocco il record 
                esito = Utility.DBRecordLock(DBData, DBDataTran, "an_hr_corsi_categ", keypart, True, "SessionID", "GestioneCategorieCorsi", True)
                ' A failed lock raises here so that the outer overload rolls back its transaction
                ' and returns False.
                If Not esito Then Throw New Exception("er_BloccaRecord")
            ElseIf RecordLock.UserCode <> Login.SessionID Then
                Throw New Exception("er_BloccaRecord")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sblocca un record di Categoria corso
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">Se True sblocca tutti i record di un login</param>   
    ''' <param name="SessionID"> (optional) richiesto se SbloccaInteroLogin=true, indica il session id cui sono associati tutti i record bloccati dalla cartella</param>   
    ''' <returns>true=ok, false=errore</returns>
    ''' <remarks></remarks>
    Public Function SbloccaRecordCategoriaCorso(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean
        Dim DBdata As New OdbcConnection
        Dim trans As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            trans = DBdata.BeginTransaction
            'sblocco il record
            If Not SbloccaRecordCategoriaCorso(DBdata, trans, SbloccaInteroLogin, SessionID) Then Throw New Exception("er_SbloccaRecordCategoriaCorso")
            trans.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sblocca un record di Categoria corso
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="DBDataTran">Transazione attiva</param>
    ''' <param name="SbloccaInteroLogin">Se True sblocca tutti i record di un login</param>   
    ''' <param name="SessionID"> (optional) richiesto se SbloccaInteroLogin=true, indica il session id cui sono associati tutti i record bloccati dalla cartella</param>   
    ''' <returns>true=ok, false=errore</returns>
    ''' <remarks></remarks>
    Public Function SbloccaRecordCategoriaCorso(ByRef DBData As OdbcConnection, _
                                               ByRef DBDataTran As OdbcTransaction, _
                                               ByVal SbloccaInteroLogin As Boolean, _
                                               Optional ByVal SessionID As String = Nothing) As Boolean
        Try
            Dim esito As Boolean
            ' sblocco tutto il login
            esito = Utility.UnLockDBRecord(DBData, DBDataTran, "an_hr_corsi_categ", SbloccaInteroLogin, SessionID, True)
            If Not esito Then Throw New Exception("er_Unlock_an_hr_corsi_categ_" & SessionID)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una categoria Corso
    ''' </summary>
    ''' <param name="Descrizione">Descrizione della categoria Corso</param>    
    ''' <param name="Icona">Icona della categoria Corso</param>
    ''' <returns>Chiave dell'elemento inserito, -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciCategoriaCorso(ByVal Descrizione As String, ByVal Icona As Integer) As Integer
        Dim DBdata As New OdbcConnection
        Dim trans As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            trans = DBdata.BeginTransaction
            ' The inner overload runs on this transaction; commit happens only after a valid key
            ' is returned.
            Dim retId As Integer = InserisciCategoriaCorso(DBdata, trans, Descrizione, Icona)
            ' Any key that is not positive, including the -1 error value and 0, makes the whole
            ' insert roll back.
            If Not (retId > 0) Then Throw New Exception("er_InserisciCategoriaCorso")
            trans.Commit()
            DBdata.Close()
            Return retId
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserisce una categoria Corso
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="DBDataTran">Transazione attiva</param>
    ''' <param name="Descrizione">Descrizione della categoria Corso</param>    
    ''' <param name="Icona">Icona della categoria Corso</param>
    ''' <returns>Chiave dell'elemento inserito, -1 in caso di errore</returns>
    ''' <remarks></remarks>
    Public Function InserisciCategoriaCorso(ByRef DBData As OdbcConnection, _
                           ByRef DBDataTran As OdbcTransaction, _
                           ByVal Descrizione As String, _
                           ByVal Icona As Integer) As Integer
        Try
            Dim Comando As String
            Dim DbCmd As OdbcCommand
            Dim Righe As Integer

            Comando = "INSERT INTO an_hr_corsi_categ (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DESCRIZIONE, ICONA) VALUES "
            ' CHIAVE is computed inside the INSERT itself as the table maximum plus one. With
            ' existing keys 3 and 7 the new row gets 8; on an empty table MAX is NULL and COALESCE
            ' yields 1. The row also starts with INUSE 0, an empty STATO, the current company as
            ' DITTA, and the session ID in USERINUSE.
            Comando &= " (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', ''," _
                    & " (SELECT COALESCE(MAX(CHIAVE)+1,1) FROM an_hr_corsi_categ AS NEWK)," _
                    & " '" & Utility.ValidateString((Descrizione & "").Trim, MatchType.ConStringhe) & "'," _
                    & " " & Icona _
                    & ");"

            DbCmd = New OdbcCommand(Comando, DBData, DBDataTran)
            Righe = DbCmd.ExecuteNonQuery()

            ' Exactly one inserted row is required; any other count raises and returns -1.
            If Righe <> 1 Then Throw New Exception("er_InserisciCategoriaCorso")

            ' RECUPERO LA CHIAVE
            Dim Chiave As Integer = 0
            ' The new key is read back as the highest CHIAVE whose USERINUSE equals this session's
            ' ID, inside the same transaction as the insert. This depends on the INSERT above
            ' writing Login.SessionID into USERINUSE, so changing one requires changing the other.
            ' The just-inserted key is the table-wide maximum, so older rows of the same session
            ' never outrank it.
            Comando = "SELECT MAX(CHIAVE) FROM an_hr_corsi_categ WHERE USERINUSE = '" & Login.SessionID & "'"
            DbCmd = New OdbcCommand(Comando, DBData, DBDataTran)
            Chiave = DbCmd.ExecuteScalar

            Return Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' modifica una categoria corso
    ''' </summary>
    ''' <param name="DBData">riferimento al db dati aperto</param>
    ''' <param name="DBDataTran">transazione attiva</param>
    ''' <param name="Chiave">chiave categoria corso. Obbligatorio</param>
    ''' <param name="Descrizione">descrizione. obbligatorio</param>    
    ''' <param name="Icona">icona di rappresentazione. obbligatorio</param>
    ''' <returns>TRUE SE TUTTO OK, FALSE IN CASO DI ERRORE</returns>
    ''' <remarks></remarks>
    Public Function ModificaCategoriaCorso(ByRef DBData As OdbcConnection, _
                                           ByRef DBDataTran As OdbcTransaction, _
                                           ByVal Chiave As Integer, _
                                           ByVal Descrizione As String, _
                                           ByVal Icona As Integer) As Boolean
        Try
            Dim Comando As String
            Dim DbCmd As OdbcCommand
            Dim Righe As Integer

            Comando = "UPDATE an_hr_corsi_categ SET "
            ' A Nothing description becomes "" through the concatenation, then is trimmed and
            ' passed through ValidateString before being quoted.
            Comando &= " DESCRIZIONE = '" & Utility.ValidateString((Descrizione & "").Trim, MatchType.ConStringhe) & "',"
            Comando &= " ICONA = " & Icona

            Comando &= " WHERE CHIAVE = " & Chiave

            DbCmd = New OdbcCommand(Comando, DBData, DBDataTran)
            Righe = DbCmd.ExecuteNonQuery()
            ' Exactly one updated row is required, so a key that does not exist returns False. The
            ' row is matched on CHIAVE alone, without a company condition.
            If Righe <> 1 Then Throw New Exception("er_ModificaCategoriaCorso_" & Chiave)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Elimina una Categoria Corso.
    ''' </summary>
    ''' <param name="Chiave">Chiave della Categoria</param>
    ''' <returns>l'esito dell'operazione</returns>
    ''' <remarks></remarks>
    Public Function EliminaCategoriaCorso(ByVal Chiave As Integer) As Boolean
        Dim DBdata As New OdbcConnection
        Dim trans As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            trans = DBdata.BeginTransaction
            ' The inner overload neither commits nor rolls back; this wrapper owns the transaction
            ' and commits only when the delete succeeds.
            If Not EliminaCategoriaCorso(DBdata, trans, Chiave) Then Throw New Exception("er_EliminaCategoriaCorso_" & Chiave)
            trans.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If trans IsNot Nothing Then trans.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Elimina una Categoria Corso.
    ''' Non chiude la connessione e non fa commit / rollback della transazione.
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto e aperta transazione</param>
    ''' <param name="DBDataTran">Transazione attiva</param>
    ''' <param name="Chiave">Chiave della Categoria</param>
    ''' <returns>l'esito dell'operazione</returns>
    ''' <remarks></remarks>
    Public Function EliminaCategoriaCorso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Try
            Dim keypart As New System.Collections.Specialized.StringCollection
            ' The key is written as a quoted string in the condition handed to DeleteRecord.
            keypart.Add("CHIAVE = '" & Chiave & "'")
            Dim Righe As Integer = Utility.DeleteRecord(DBData, DBDataTran, "an_hr_corsi_categ", keypart, True)
            ' Zero deleted rows still count as success, so deleting a missing key returns True.
            ' Only more than one deleted row is treated as an error.
            If Righe > 1 Then Throw New Exception("er_EliminaCategoriaCorso_" & Chiave)
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Schedulazione Corso"

    ''' <summary>
    ''' Riempie struttura SchedulazioneCorso movendosi sul RecordSet.
    ''' </summary>
    ''' <param name="RigheDati">Ienumerator da popolare</param>
    ''' <returns>Struttura riempita</returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaSchedulazioneCorso(ByVal RigheDati As IEnumerator(Of System.Data.DataRow)) As SchedulazioneCorso
        ' Reads only the current row; the caller must have positioned the enumerator with a
        ' successful MoveNext.
        Try
            Dim Struttura As SchedulazioneCorso
            Struttura = New SchedulazioneCorso

            'Testata
            Struttura.Inuse = RigheDati.Current.Item("INUSE")
            Struttura.UserInuse = RigheDati.Current.Item("USERINUSE")
            Struttura.PrgInuse = RigheDati.Current.Item("PRGINUSE")
            Struttura.PWData = RigheDati.Current.Item("PWDATA")
            Struttura.PWUtente = RigheDati.Current.Item("PWUTENTE")
            Struttura.PWProgramma = RigheDati.Current.Item("PWPROGRAMMA")
            Struttura.Stato = RigheDati.Current.Item("STATO")
            Struttura.Ditta = RigheDati.Current.Item("DITTA")
            Struttura.Chiave = RigheDati.Current.Item("CHIAVE")
            Struttura.ChiaveSessione = RigheDati.Current.Item("CHIAVESESSIONE")
            Struttura.ChiaveSchedulazione = RigheDati.Current.Item("CHIAVESCHED")
            Struttura.ChiaveCorso = RigheDati.Current.Item("CHIAVECORSO")
            Struttura.Data = RigheDati.Current.Item("DATASCHED")
            Struttura.Inizio = RigheDati.Current.Item("INIZIO")
            Struttura.Fine = RigheDati.Current.Item("FINE")
            Struttura.ChiaveRischedulazione = RigheDati.Current.Item("CHIAVERISCHEDULAZIONE")
            Struttura.Presente = RigheDati.Current.Item("PRESENTE")

            Struttura.UtenteCertificazione = RigheDati.Current.Item("UTENTECERTIFICAZIONE")
            ' DATACERTIFICAZIONE is the only column checked for DBNull. When it is null, the
            ' property keeps the default set by the constructor.
            If Not IsDBNull(RigheDati.Current.Item("DATACERTIFICAZIONE")) Then Struttura.DataCertificazione = RigheDati.Current.Item("DATACERTIFICAZIONE")

            Return Struttura
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la struttura completa di un corso calendarizzato nel DB Aziendale
    ''' </summary>
    ''' <param name="Chiave">Chiave del corso calendarizzato</param>    
    ''' <returns>struttura popolata dai dati (utilizzata anche per comprendere se la ricerca ha trovato qualcosa) 
    ''' oppure struttura vuota (optional)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaSchedulazioneCorso(ByVal Chiave As Integer) As SchedulazioneCorso
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' This overload owns the connection, closed in Finally if an exception left it open.
            RecuperaSchedulazioneCorso = RecuperaSchedulazioneCorso(DBdata, Nothing, Chiave)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la struttura completa di un corso calendarizzato
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="Chiave">Chiave del corso schedulato</param>    
    ''' <returns>struttura popolata dai dati (utilizzata anche per comprendere se la ricerca ha trovato qualcosa) 
    ''' oppure struttura vuota (optional)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaSchedulazioneCorso(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As SchedulazioneCorso
        Try
            RecuperaSchedulazioneCorso = RecuperaSchedulazioneCorso(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Ritorna la struttura completa di una schedulazione Corso
    ''' </summary>
    ''' <param name="DBData">Riferimento al DB dati aperto</param>
    ''' <param name="DBDataTran">Eventuale transazione attiva</param>
    ''' <param name="Chiave">Chiave della schedulazione corso </param>   
    ''' <returns>struttura popolata dai dati (utilizzata anche per comprendere se la ricerca ha trovato qualcosa) 
    ''' oppure struttura vuota (optional)</returns>
    ''' <remarks></remarks>
    Public Function RecuperaSchedulazioneCorso(ByRef DBdata As OdbcConnection, _
                                               ByRef DBdataTran As OdbcTransaction, _
                                               ByVal Chiave As Integer) As SchedulazioneCorso
        Try
            'si prelevano sempre i dati della ditta se presenti
            Dim Comando = "SELECT * FROM dt_hr_dip_corsi_sched WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND CHIAVE='" & Chiave & "'"
            Dim Righe = Utility.GetIEnumerator(DBdata, DBdataTran, Comando, Nothing)
            If Righe Is Nothing Then Throw New Exception("er_GetIEnumerator_" & Comando)
            Dim Record As New SchedulazioneCorso
            Do While Righe.MoveNext
                Record = RiempiStrutturaSchedulazioneCorso(Righe)
                ' Only the first matching row is used and any further rows are ignored. With no
                ' match, an empty SchedulazioneCorso is returned; Nothing means an error.
                Exit Do 'dovrebbe essere solo uno
            Loop
            Return Record
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
