Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Runs inside the caller's transaction and does not roll back by itself. On False, the delete
    ''' or the stock update may already have run, so the caller must roll back.
    ''' </summary>
    Public Function EliminaRigaAllestimentoInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ObjRigaOri As RigaAllestimentoInTransito, ByVal AggiornaAvanzamentoTestataOrdine As Boolean, ByVal ModalitaNoOrd As Boolean) As Boolean
        ' Imposta il record bloccato procedendo all'eliminazione fisica della riga.
        ' Nel caso si tratti di un transito proveniente da una riga ordine, 
        ' necessita della ricalcolatura
        ' dell'avanzamento allestimenti nelle righe/testata interessate passate.
        Dim NonDeleted As New Specialized.StringCollection
        Dim RecordEliminati As Integer
        Try
            ' The key goes into the filter as "CHIAVE=n", so only that row is deleted.
            NonDeleted.Add("CHIAVE=" & CStr(ObjRigaOri.Chiave))
            RecordEliminati = 0
            ' ModalitaNoOrd selects which transit table holds the line. The same key filter is
            ' used for both.
            If ModalitaNoOrd Then
                RecordEliminati = Me.Utility.DeleteRecord(DBdata, DBdataTran, "elrelin_allven_tran", NonDeleted, True)
            Else
                RecordEliminati = Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_allven_tran", NonDeleted, True)
            End If
            ' Zero deleted rows means the line is no longer in transit. More than one means the
            ' key matched several rows. Both throw, so stock and order progress are never adjusted
            ' for a delete that did not happen as expected.
            If RecordEliminati <> 1 Then
                ' Non ho eliminato dalla linea di trasmissione la riga in oggetto.
                Throw New Exception("er_EliminaRigaAllestimentoInTransito")
            End If
            ' Eliminata la riga dal transito, effettuo l'evetuale scarico 
            ' del prodotto annesso al DDT
            If ObjRigaOri.TipoRiga = TipoRigaCicloAttivo.RigaProdotto Then
                ' Only product lines move stock. The quantity is negated to take it off the
                ' in-picking stock: a line of 5 units gives -5.
                Dim FunzText As New FunzioniMagazzino(Me.Login)
                If Not FunzText.AggiornaGiacenzaProdotto(DBdata, DBdataTran, _
                                                         ObjRigaOri.Magazzino, ObjRigaOri.Prodotto, _
                                                         -ObjRigaOri.Quantita, FunzioniMagazzino.TipologiaGiacenza.InAllestimento, False, 0) Then
                    Throw New Exception("er_AggiornaGiacenzaProdotto")
                End If
            End If
            ' Only lines linked to an order line (key > 0) trigger the recalculation. It runs
            ' after the delete in the same transaction, so it sees the line already gone.
            If ObjRigaOri.ChiaveRigaOrdine > 0 Then
                Dim FunzText As New FunzioniOrdiniVendita(Me.Login)
                If Not FunzText.aggAvanzAllestRigaOrdVen(DBdata, DBdataTran, ObjRigaOri.ChiaveRigaOrdine, AggiornaAvanzamentoTestataOrdine) Then
                    ' The order line key is appended so the log shows which line failed.
                    Throw New Exception("er_aggAvanzAllestRigaOrdVen_" & ObjRigaOri.ChiaveRigaOrdine)
                End If
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    Public Function BloccaRecordAllestimentoVendita(ByVal ChiaveAllestimento As Integer) As Boolean
        ' Blocca il record coincidente con la Chiave passata impostando la sessione corrente.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            '**************************************************************
            If Not Me.BloccaRecordAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento) Then
                Throw New Exception("er_BloccaRecordAllestimentoVendita")
            End If
            ' The lock is written only on commit. Returning before this line leaves the record
            ' unlocked.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            ' BeginTransaction may not have run if Open failed, so rollback is guarded. Rolling
            ' back undoes any lock taken inside before the failure.
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            ' Close is also reached here after a failed commit or rollback, since the Try path
            ' closes only on success.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function BloccaRecordAllestimentoVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllestimento As Integer) As Boolean
        ' Blocca il record coincidente con la Chiave passata impostando la sessione corrente.
        Dim NonLock As New Specialized.StringCollection
        Dim RecordLock As RecordLock

        Try
            ' The same key filter is used both to test the lock and to take it.
            NonLock.Add("CHIAVE=" & CStr(ChiaveAllestimento))
            RecordLock = Me.Utility.IsDBRecordLock(DBdata, DBdataTran, NonLock, "dt_allven_head", True)
            ' A record already locked by anyone, including another session, returns True without
            ' taking the lock. Callers that need ownership compare RecordLock.UserCode themselves,
            ' as ImpostaModalitaAllestimentoVendita does.
            If Not RecordLock.isLock Then
                If Not Me.Utility.DBRecordLock(DBdata, DBdataTran, "dt_allven_head", NonLock, True, "SessionID", "GestioneAllestimentiVendita", True) Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    Public Function SbloccaRecordAllestimentoVendita(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        ' Sblocca un record agendo sull'intero Login se il parametro SbloccaInteroLogin è impostato a TRUE,
        ' altrimenti se esiste una sessione di lavoro impostata in SessionID verrà sbloccato il record coincidente,
        ' viceversa se non dovesse avere sessione di lavoro passata verranno sbloccati tutti i record
        ' lockati appartenente all'utente e al programma senza distinzione di sessione.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            '**************************************************************
            If Not Me.SbloccaRecordAllestimentoVendita(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordAllestimentoVendita")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function SbloccaRecordAllestimentoVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        ' Sblocca un record agendo sull'intero Login se il parametro SbloccaInteroLogin è impostato a TRUE,
        ' altrimenti se esiste una sessione di lavoro impostata in SessionID verrà sbloccato il record coincidente,
        ' viceversa se non dovesse avere sessione di lavoro passata verranno sbloccati tutti i record
        ' lockati appartenente all'utente e al programma senza distinzione di sessione.
        Dim NonUnlock As New Specialized.StringCollection

        Try
            If SbloccaInteroLogin Then
                ' LIKE 'IDLogin%' matches every USERINUSE value that starts with the login ID, so
                ' locks from all sessions of this login are released.
                NonUnlock.Add("USERINUSE LIKE'" & Replace(Login.IDLogin & "", "'", "''") & "%'")
            Else
                ' The literal "SessionID" is the default and means the current session. Any other
                ' value releases the session whose ID it holds. Quotes are doubled because the
                ' value is written inline.
                If SessionID = "SessionID" Then NonUnlock.Add("USERINUSE='" & Replace(Login.SessionID & "", "'", "''") & "'") Else NonUnlock.Add("USERINUSE='" & Replace(SessionID & "", "'", "''") & "'")
            End If
            ' Limits the release to locks taken by this program. Locks held by the same session in
            ' other programs stay.
            NonUnlock.Add("PRGINUSE='GestioneAllestimentiVendita'")
            ' The False flag is the only difference from the lock call in
            ' BloccaRecordAllestimentoVendita that uses the same table and program name.
            If Not Me.Utility.DBRecordLock(DBdata, DBdataTran, "dt_allven_head", NonUnlock, False, "SessionID", "GestioneAllestimentiVendita", True) Then
                Throw New Exception("er_DBRecordLock")
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    Public Function ImpostaModalitaAllestimentoVendita(ByVal ChiaveAllestimento As Integer, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        ' Imposta le modalità visualizza o modifica in base se il record passato è disponibile oppure no,
        ' si può passare alla funzione anche la modalita da impostare [Modifica o Visualizza]:
        ' se la modalità da impostare è visualizza allora non importa che il record sia in eser-
        ' cizio in un'altra sessione, se invece è modifica allora il record deve essere libero.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            '**************************************************************
            Dim ModRitorno As ModalitaScheda = ImpostaModalitaAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento, RecordLock, ModalitaDaImpostare)
            ' Commit is needed because the inner call may have taken or released a lock.
            DBdataTran.Commit()
            DBdata.Close()
            Return ModRitorno
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' On failure, any lock change is rolled back and view mode is returned, which matches
            ' a record that stays unlocked.
            Return ModalitaScheda.Visualizza
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function ImpostaModalitaAllestimentoVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllestimento As Integer, ByRef RecordLock As RecordLock, _
                                         Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        ' Imposta le modalità visualizza o modifica in base se il record passato è disponibile oppure no,
        ' si può passare alla funzione anche la modalita da impostare [Modifica o Visualizza]:
        ' se la modalità da impostare è visualizza allora non importa che il record sia in eser-
        ' cizio in un'altra sessione, se invece è modifica allora il record deve essere libero.
        Dim NonLock As New Specialized.StringCollection
        Dim ModalitaRitorno As ModalitaScheda

        Try
            ModalitaRitorno = Nothing
            NonLock.Add("CHIAVE=" & CStr(ChiaveAllestimento))
            RecordLock = Me.Utility.IsDBRecordLock(DBdata, DBdataTran, NonLock, "dt_allven_head", True)
            If RecordLock.isLock Then
                ' Il record è bloccato da qualcuno...
                If RecordLock.UserCode = Login.SessionID Then               ' Appartiene al mio utente corrente.
                    ' The comparison ignores case. An empty ModalitaDaImpostare keeps an owned
                    ' lock in Modifica.
                    If ModalitaDaImpostare.ToLower = "visualizza" Then      ' Voglio solo visualizzare il record corrente
                        ' With False and the default SessionID, this releases every dt_allven_head
                        ' lock of the current session for this program, not only the record for
                        ' ChiaveAllestimento.
                        If Me.SbloccaRecordAllestimentoVendita(DBdata, DBdataTran, False) Then
                            ModalitaRitorno = ModalitaScheda.Visualizza
                        Else
                            ModalitaRitorno = ModalitaScheda.Modifica
                        End If
                    Else                                        ' Sono già in fase di modifica.
                        ModalitaRitorno = ModalitaScheda.Modifica
                    End If
                Else                                            ' Non appartiene al mio utente corrente.
                    ModalitaRitorno = ModalitaScheda.Visualizza
                End If
            Else
                ' Record non lockato dagli altri utenti.
                If ModalitaDaImpostare.ToLower = "modifica" Then    ' Voglio effettuare una modifica del record corrente.
                    If Me.BloccaRecordAllestimentoVendita(DBdata, DBdataTran, ChiaveAllestimento) Then
                        ModalitaRitorno = ModalitaScheda.Modifica
                    Else
                        ModalitaRitorno = ModalitaScheda.Visualizza
                    End If
                Else                                                ' Voglio solo visualizzare.
                    ModalitaRitorno = ModalitaScheda.Visualizza
                End If
            End If
            Return ModalitaRitorno
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Any error falls back to Visualizza, so a failure never yields edit mode. RecordLock
            ' keeps whatever was assigned before the error.
            Return ModalitaScheda.Visualizza
        End Try
    End Function

    Public Function BloccaRecordAllestimentoInTransito(ByVal CodiceElemento As String) As Boolean
        ' Blocca il record coincidente con la Chiave passata impostando la sessione corrente.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            '**************************************************************
            If Not Me.BloccaRecordAllestimentoInTransito(DBdata, DBdataTran, CodiceElemento) Then
                Throw New Exception("er_BloccaRecordAllestimentoInTransito")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function BloccaRecordAllestimentoInTransito(ByRef DBdata As Odbc.OdbcConnection, _
                                                   ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                   ByVal CodiceElemento As String) As Boolean
        ' Blocca il record coincidente con la Chiave passata impostando la sessione corrente.
        ' Utilizzando una tabella proprietaria.
        Dim SQLString As String
        Dim CMDComand As Odbc.OdbcCommand
        Dim Result As Object
        Dim TotResult As Integer

        Try
            SQLString = "SELECT * FROM dt_allven_blkt"
            SQLString &= " WHERE CODICEELEMENTO='" & Utility.ValidateString(If(CodiceElemento, ""), MatchType.LikeNo) & "'"
            CMDComand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            Result = CMDComand.ExecuteScalar()
            ' ExecuteScalar returns the first column of the first row of SELECT *, or Nothing when
            ' no row exists for this element, in which case the insert goes ahead. A row already
            ' present stops the lock here with False and nothing is inserted.
            If Result > 0 Then Return False
            SQLString = "INSERT INTO dt_allven_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEELEMENTO)"
            ' ODBC placeholders are positional, so the names given to AddWithValue below are
            ' ignored. The five values must be added in the order USERINUSE, PRGINUSE, PWUTENTE,
            ' PWPROGRAMMA, DITTA. STATO is stored as '' and CODICEELEMENTO is written inline.
            SQLString &= " VALUES(1,?,?,"
            SQLString &= "CURRENT_TIMESTAMP,?,?,"
            SQLString &= "?,'',"
            SQLString &= "'" & Utility.ValidateString(If(CodiceElemento, "").Trim, MatchType.LikeNo) & "')"
            CMDComand = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            CMDComand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            CMDComand.Parameters.AddWithValue("@PRGINUSE", Login.ApplicazioneDelTab & "")
            CMDComand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            CMDComand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            CMDComand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            TotResult = CMDComand.ExecuteNonQuery()
            ' Exactly one inserted row counts as a taken lock. Any other count throws, and the
            ' caller rolls back.
            If TotResult <> 1 Then
                Throw New Exception("er_BloccaRecordAllestimentoInTransito")
            End If
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    Public Function SbloccaRecordAllestimentoInTransito(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        ' Sblocca un record agendo sull'intero Login se il parametro SbloccaInteroLogin è impostato a TRUE,
        ' altrimenti se esiste una sessione di lavoro impostata in SessionID verrà sbloccato il record coincidente,
        ' viceversa se non dovesse avere sessione di lavoro passata verranno sbloccati tutti i record
        ' lockati appartenente all'utente e al programma senza distinzione di sessione.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            '**************************************************************
            If Not Me.SbloccaRecordAllestimentoInTransito(DBdata, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordAllestimentoInTransito")
            End If
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function SbloccaRecordAllestimentoInTransito(ByRef DBdata As Odbc.OdbcConnection, _
                                                       ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                       ByVal SbloccaInteroLogin As Boolean, _
                                                       Optional ByVal SessionID As String = "SessionID") As Boolean
        ' Sblocca un record agendo sull'intero Login se il parametro SbloccaInteroLogin è impostato a TRUE,
        ' altrimenti se esiste una sessione di lavoro impostata in SessionID verrà sbloccato il record coincidente,
        ' viceversa se non dovesse avere sessione di lavoro passata verranno sbloccati tutti i record
        ' lockati appartenente all'utente e al programma senza distinzione di sessione.
        Dim SQLString As String
        Dim CMDUnlock As Odbc.OdbcCommand
        Dim NumeroSblocchi As Integer
        Dim ValoreUtente As String

        Try
            SQLString = "DELETE FROM dt_allven_blkt WHERE"
            If SbloccaInteroLogin Then
                SQLString &= " USERINUSE LIKE ?"
                ' The parameter carries its own trailing %, so every session that starts with the
                ' login ID is matched.
                ValoreUtente = Login.IDLogin & "%"
            Else
                SQLString &= " USERINUSE=?"
                If SessionID = "SessionID" Then ValoreUtente = Login.SessionID & "" Else ValoreUtente = SessionID & ""
            End If
            CMDUnlock = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            CMDUnlock.Parameters.AddWithValue("@USERINUSE", ValoreUtente)
            ' The count is not checked. Releasing nothing is not an error and still returns True.
            NumeroSblocchi = CMDUnlock.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    Public Function ImpostaModalitaAllestimentoInTransito(ByVal CodiceElemento As String, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        ' Imposta le modalità visualizza o modifica in base se il record passato è disponibile oppure no,
        ' si può passare alla funzione anche la modalita da impostare [Modifica o Visualizza]:
        ' se la modalità da impostare è visualizza allora non importa che il record sia in eser-
        ' cizio in un'altra sessione, se invece è modifica allora il record deve essere libero.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            '**************************************************************
            Dim ModRitorno As ModalitaScheda = ImpostaModalitaAllestimentoInTransito(DBdata, DBdataTran, CodiceElemento, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()
            DBdata.Close()
            Return ModRitorno
        Catch ex As Exception
            If DBdataTran IsNot Nothing Then
                DBdataTran.Rollback()
            End If
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return ModalitaScheda.Visualizza
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function ImpostaModalitaAllestimentoInTransito(ByRef DBdata As Odbc.OdbcConnection, _
                                                         ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                         ByVal CodiceElemento As String, _
                                                         ByRef RecordLock As RecordLock, _
                                                         Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        ' Imposta le modalità visualizza o modifica in base se il record passato è disponibile oppure no,
        ' si può passare alla funzione anche la modalita da impostare [Modifica o Visualizza]:
        ' se la modalità da impostare è visualizza allora non importa che il record sia in eser-
        ' cizio in un'altra sessione, se invece è modifica allora il record deve essere libero.
        Dim NonLock As New Specialized.StringCollection
        Dim ModalitaRitorno As ModalitaScheda

        Try
            ModalitaRitorno = Nothing
            ' A null code is treated as empty. The code is passed through ValidateString because
            ' it is written inline into the filter.
            NonLock.Add("CODICEELEMENTO='" & Utility.ValidateString(If(CodiceElemento, ""), MatchType.LikeNo) & "'")
            RecordLock = Me.Utility.IsDBRecordLock(DBdata, DBdataTran, NonLock, "dt_allven_blkt", True)
            If RecordLock.isLock Then
                ' Il record è bloccato da qualcuno...
                If RecordLock.UserCode = Login.SessionID Then               ' Appartiene al mio utente corrente.
                    If ModalitaDaImpostare.ToLower = "visualizza" Then      ' Voglio solo visualizzare il record corrente
                        ' With False and the default SessionID, this deletes every dt_allven_blkt
                        ' row of the current session, for all elements. Unlike the header release,
                        ' no program filter is applied.
                        If Me.SbloccaRecordAllestimentoInTransito(DBdata, DBdataTran, False) Then
                            ModalitaRitorno = ModalitaScheda.Visualizza
                        Else
                            ModalitaRitorno = ModalitaScheda.Modifica
                        End If
                    Else                                        ' Sono già in fase di modifica.
                        ModalitaRitorno = ModalitaScheda.Modifica
                    End If
                Else                                            ' Non appartiene al mio utente corrente.
                    ModalitaRitorno = ModalitaScheda.Visualizza
                End If
            Else
                ' Record non lockato dagli altri utenti.
                If ModalitaDaImpostare.ToLower = "modifica" Then    ' Voglio effettuare una modifica del record corrente.
                    If Me.BloccaRecordAllestimentoInTransito(DBdata, DBdataTran, CodiceElemento) Then
                        ModalitaRitorno = ModalitaScheda.Modifica
                    Else
                        ModalitaRitorno = ModalitaScheda.Visualizza
                    End If
                Else                                                ' Voglio solo visualizzare.
                    ModalitaRitorno = ModalitaScheda.Visualizza
                End If
            End If
            Return ModalitaRitorno
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return ModalitaScheda.Visualizza
        End Try
    End Function

    Public Function RecuperaRigheOrdinePerAllestimentoNiU(ByVal Elemento As String, _
                                                         ByVal Causale As String, _
                                                         ByVal NumeroOrdine As String, _
                                                         ByVal CodiceProdotto As String, _
                                                         ByVal CodiceMagazzino As String, _
                                                         Optional ByVal FiltroTipoRiga As String = "", _
                                                         Optional ByVal DataConsegna As Integer = 0, _
                                                         Optional ByVal FiltraProdottoLike As Boolean = False) As ArrayList
        ' Recupera le righe ordini utili all'allestimento in funzione dell'elemento, causale
        ' di magazzino, numero dell'ordine e prodotto.
        ' Gestione Non in Uso, ovvero solo quelle che non sono già in transito o in allestimento.
        Dim DBdata As New Odbc.OdbcConnection()
        Dim RigheOrdini As ArrayList

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()
            ' Passes Nothing for the transaction. The read runs on the plain connection opened
            ' here.
            RigheOrdini = Me.RecuperaRigheOrdinePerAllestimentoNiU(DBdata, Nothing, Elemento, Causale, _
                                                                    NumeroOrdine, CodiceProdotto, _
                                                                    CodiceMagazzino, FiltroTipoRiga, _
                                                                    DataConsegna, FiltraProdottoLike)
            DBdata.Close()
            Return RigheOrdini
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
    Public Function RecuperaRigheOrdinePerAllestimentoNiU(ByRef DBdata As Odbc.OdbcConnection, _
                                                         ByVal Elemento As String, _
                                                         ByVal Causale As String, _
                                                         ByVal NumeroOrdine As String, _
                                                         ByVal CodiceProdotto As String, _
                                                         ByVal CodiceMagazzino As String, _
                                                         Optional ByVal FiltroTipoRiga As String = "", _
                                                         Optional ByVal DataConsegna As Integer = 0, _
                                                         Optional ByVal FiltraProdottoLike As Boolean = False) As ArrayList
        ' Recupera le righe ordini utili all'allestimento in funzione dell'elemento, causale
        ' di magazzino, numero dell'ordine e prodotto.
        ' Gestione Non in Uso, ovvero solo quelle che non sono già in transito o in allestimento.
        Dim RigheOrdini As ArrayList

        Try
            ' Nothing binds to the transaction parameter of the full overload. The caller's
            ' connection is used as it is, and is neither opened nor closed here.
            RigheOrdini = Me.RecuperaRigheOrdinePerAllestimentoNiU(DBdata, Nothing, Elemento, _
                                                                   Causale, NumeroOrdine, CodiceProdotto, _
                                                                    CodiceMagazzino, FiltroTipoRiga, _
                                                                    DataConsegna, FiltraProdottoLike)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RigheOrdini = Nothing
        End Try
        Return RigheOrdini
    End Function
    Public Function RecuperaRigheOrdinePerAllestimentoNiU(ByRef DBdata As Odbc.OdbcConnection, _
                                                          ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                          ByVal Elemento As String, _
                                                          ByVal Causale As String, _
                                                          ByVal NumeroOrdine As String, _
                                                          ByVal CodiceProdotto As String, _
                                                          ByVal CodiceMagazzino As String, _
                                                          Optional ByVal FiltroTipoRiga As String = "", _
                                                          Optional ByVal DataConsegna As Integer = 0, _
                                                          Optional ByVal FiltraProdottoLike As Boolean = False) As ArrayList
        ' Recupera le righe ordini utili all'allestimento in funzione dell'elemento, causale
        ' di magazzino, numero dell'ordine e prodotto.
        ' Gestione Non in Uso, ovvero solo quelle che non sono già in transito o in allestimento.
        Dim SQLString As String
        Dim DM As FunzioniOrdiniVendita
        Dim FunzText As FunzioniDDTVendita
        Dim CausaliBollettabili As String
        Dim RigheOrdini As ArrayList
        Dim CMDData As Odbc.OdbcCommand
        Dim DADatareader As Odbc.OdbcDataAdapter
        Dim DTReader As DataTable
        Dim RowReader As DataRow

        Try
            ' Inizializzo classi accessorie.
            DM = New FunzioniOrdiniVendita(Me.Login)
            FunzText = New FunzioniDDTVendita(Me.Login)
            ' Recupero le causali di vendita bollettabili.
            CausaliBollettabili = FunzText.RecuperaCausaliVenditaBollettabili(DBdata, DBdataTran)
            ' Inizializzo varie strutture dati.
            RigheOrdini = New ArrayList
            ' Compongo la stringa che mi permetterà di estrapolare tutte le righe ordine
            ' che devono essere portate in allestimento:
            ' RIGHE PRODOTTO, RIGHE MANODOPERA E RIGHE PRODOTTO NON GESTITO.
            SQLString = "SELECT * FROM vl_ordven WHERE" & _
            " AVANZAMENTOALLESTIMENTO <>'C'" & _
            " AND AVANZAMENTOBOLLETTAZIONE <>'C'" & _
            " AND STATO=''"
            If FiltroTipoRiga <> "" Then
                Dim ElencoTipiRiga As String = ""
                ' Each item is trimmed of spaces and single quotes and parsed as an integer: "1,
                ' '3'" becomes "1,3". A non-numeric item throws, and the method returns Nothing.
                For Each TipoRigaFiltro As String In FiltroTipoRiga.Split(","c)
                    If ElencoTipiRiga <> "" Then ElencoTipiRiga &= ","
                    ElencoTipiRiga &= CStr(Integer.Parse(TipoRigaFiltro.Trim(" "c, "'"c)))
                Next
                ' This is ANDed with the fixed TIPORIGA list added below, so only types present in
                ' both survive.
                SQLString &= " AND TIPORIGA IN (" & ElencoTipiRiga & ")"
            End If
            ' CausaliBollettabili is a comma-separated list: "A,B" becomes IN('A','B').
            SQLString &= " AND CAUSALE IN('" & CausaliBollettabili.Replace(",", "','") & "')"
            ' Keeps only lines with quantity still left to place. QUANTITA 10, billed 4 and
            ' picking 5 gives 10 > 9, so the line is kept. With picking 6 the line is dropped.
            SQLString &= " AND QUANTITA>(QUANTITABOLLETTAZIONE+QUANTITAALLESTIMENTO)"
            SQLString &= " AND TIPORIGA IN (" & TipoRigaCicloAttivo.RigaProdotto & ", " & _
                TipoRigaCicloAttivo.ManodoperaPura & ", " & _
                TipoRigaCicloAttivo.ProdottoNonGestito & ")"
            ' INUSE=0 excludes lines currently locked, which is the "Non in Uso" rule.
            SQLString &= " AND INUSE=0"
            SQLString &= " AND BLKCONSEGNE<>" & TipoBloccoMov.Bloccante
            SQLString &= " AND APPROVATO<>" & FunzioniOrdiniVendita.Approvazione.NonApprovato
            If (Elemento IsNot Nothing) AndAlso Elemento.Trim <> "" Then
                SQLString &= " AND ELEMENTO='" & Utility.ValidateString(Elemento.Trim, MatchType.LikeNo) & "'"
            End If
            If (Causale IsNot Nothing) AndAlso Causale.Trim <> "" Then
                SQLString &= " AND CAUSALE='" & Utility.ValidateString(Causale.Trim, MatchType.LikeNo) & "'"
            End If
            If (NumeroOrdine IsNot Nothing) AndAlso NumeroOrdine.Trim <> "" Then
                ' The order number matches as a substring anywhere in NUMEROORDINE.
                SQLString &= " AND NUMEROORDINE LIKE '%" & Utility.ValidateString(NumeroOrdine.Trim, MatchType.LikeNo) & "%'"
            End If
            If (CodiceProdotto IsNot Nothing) AndAlso CodiceProdotto.Trim <> "" Then
                If FiltraProdottoLike Then
                    ' In like mode the text matches either the product code or the description.
                    SQLString &= " AND (CODICEARTICOLO LIKE '%" & Utility.ValidateString(CodiceProdotto.Trim, MatchType.LikeNo) & "%'" & _
                               " OR DESCRIZIONEARTICOLO LIKE '%" & Utility.ValidateString(CodiceProdotto.Trim, MatchType.LikeNo) & "%')"
                Else
                    SQLString &= " AND CODICEARTICOLO='" & Utility.ValidateString(CodiceProdotto.Trim, MatchType.LikeNo) & "'"
                End If
            End If
            If (CodiceMagazzino IsNot Nothing) AndAlso CodiceMagazzino.Trim <> "" Then
                ' Estraggo una stringa pronta alla forma " IN ('Mag01','Mag02')"...
                Dim FunzMagazzino As New FunzioniMagazzino(Me.Login)
                ' The warehouse is widened to every warehouse in its group. The list comes back
                ' comma-separated and is quoted the same way as the causali.
                Dim ListaMagazzini As String = FunzMagazzino.RecuperaCodiciMagazziniDelloStessoGruppo(DBdata, DBdataTran, CodiceMagazzino)
                SQLString &= " AND MAGAZZINO IN('" & ListaMagazzini.Replace(",", "','") & "')"
            End If
            ' Zero disables the date filter. Otherwise only lines due on or before DataConsegna
            ' are kept, compared as integers.
            If DataConsegna > 0 Then
                SQLString &= " AND DATAXAPPR<=" & DataConsegna
            End If
            SQLString &= " ORDER BY DATAXAPPR,CODICEARTICOLO"
            ' Compongo il command
            CMDData = Nothing
            ' The overloads without a transaction pass Nothing, so the command is built without
            ' one.
            If DBdataTran Is Nothing Then
                CMDData = New Odbc.OdbcCommand(SQLString, DBdata)
            Else
                CMDData = New Odbc.OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            DADatareader = New Odbc.OdbcDataAdapter(CMDData)
            DTReader = New DataTable
            DADatareader.Fill(DTReader)
            For Each RowReader In DTReader.Rows
                RigheOrdini.Add(DM.RiempiStrutturaRigaOrdineDaVista(RowReader, Nothing))
            Next
            ' An empty list means no matching lines. Nothing means an error was logged.
            Return RigheOrdini
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection without a transaction and delegates. On failure it returns Nothing
    ''' after logging.
    ''' </summary>
    Public Function RecuperaElencoIntestatariDisponibiliPerAllestimento(ByVal ModalitaNoOrd As Boolean, _
                                                                        Optional ByVal DataConsegna As Integer = 0, _
                                                                        Optional ByVal Intestatario As String = "") As ArrayList
        ' Recupera dalle righe ordine potenziali presenti in transito l'elenco
        ' degli intestatari correlando opportunamente ud_ordven_righe e ud_ddt_anagra.
        ' ByVal ModalitaNoOrd serve per determinare se le righe ordine da estrarre
        ' provengono da atomizzazione o da una normale riga ordine.
        Dim DBaziendale As New Odbc.OdbcConnection
        Dim ElencoIntestatari As ArrayList

        Try
            DBaziendale.ConnectionString = Login.DBAziendaString
            DBaziendale.Open()
            ElencoIntestatari = Me.RecuperaElencoIntestatariDisponibiliPerAllestimento(DBaziendale, ModalitaNoOrd, DataConsegna, Intestatario)
            DBaziendale.Close()
            Return ElencoIntestatari
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If DBaziendale.State <> ConnectionState.Closed Then
                DBaziendale.Close()
            End If
        End Try
    End Function

End Class
