' Manages the state of warehouse movement lists stored in dt_maga_list: per-session record locks,
' the view or edit mode of a list, the list state with its propagation to source documents, the
' last-update timestamp, list numbering and the completion of row picks. Most operations come in
' pairs. A public wrapper opens its own ODBC connection and transaction, calls the overload that
' takes a connection and transaction, commits on success, and rolls back on failure or exception.
' The overloads signal failure by logging the exception and returning False, Nothing or an empty
' string, so several steps can share one transaction. Callers must pass the same connection and
' transaction to every step they chain.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan

Partial Public Class FunzioniMagazzino

    '*********************** LISTE DI MOVIMENTAZIONE *************************+
    Public Function SbloccaRecordListaMovimentazione(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        ' The connection is created outside the Try so the Finally block can close it even when
        ' opening or the transaction fails.
        Dim strConn As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            strConn.ConnectionString = Me.Login.DBAziendaString()
            strConn.Open()

            DBTrans = strConn.BeginTransaction

            ' The overload below does the unlock. Its Boolean result, not an exception, decides
            ' whether to commit or roll back, because the overload catches and logs its own
            ' errors.
            Dim bRet As Boolean = Me.SbloccaRecordListaMovimentazione(strConn, DBTrans, SbloccaInteroLogin, SessionID)
            If bRet = True Then
                DBTrans.Commit()
            Else
                DBTrans.Rollback()
            End If

            strConn.Close()
            SbloccaRecordListaMovimentazione = bRet

        Catch ex As System.Exception
            ' DBTrans is still Nothing if the failure happened before BeginTransaction, so a
            ' rollback is attempted only once a transaction exists.
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            SbloccaRecordListaMovimentazione = False
        Finally
            If strConn.State <> ConnectionState.Closed Then strConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE conditions that select which lock rows to release. The filter uses only the
    ''' lock owner and program, never a list key. So every dt_maga_list row locked by the matching
    ''' session(s) under GestioneMagazzino is released at once.
    ''' </summary>
    Public Function SbloccaRecordListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            Dim ArFld As New System.Collections.Specialized.StringCollection
            ' With SbloccaInteroLogin, a LIKE prefix on the login identifier matches every session
            ' value that starts with it, so locks from all sessions of that login are released.
            If SbloccaInteroLogin Then
                ArFld.Add("USERINUSE LIKE'" & Me.Login.IDLogin() & "%'")
            Else
                ' The literal default "SessionID" acts as a sentinel meaning "use the current
                ' login's session". Any other value is used as given, with single quotes doubled
                ' so it can sit inside the SQL literal.
                If SessionID = "SessionID" Then
                    ArFld.Add("USERINUSE='" & Me.Login.SessionID & "'")
                Else
                    ArFld.Add("USERINUSE='" & SessionID.Replace("'", "''") & "'")
                End If
            End If
            ArFld.Add("PRGINUSE='" & "GestioneMagazzino" & "'")
            Dim bRet As Boolean = Me.Utility.DBRecordLock(DBdata, DBdataTran, "dt_maga_list", ArFld, False, "SessionID", "GestioneMagazzino", True)
            ' A False result from DBRecordLock is turned into an exception so the Catch block logs
            ' it and returns False.
            If bRet = False Then Throw New System.Exception("er_BloccaRecord")

            SbloccaRecordListaMovimentazione = True

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            SbloccaRecordListaMovimentazione = False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the overload below in its own transaction. The commit is unconditional because the
    ''' overload reports failure only through its return value, which is Nothing in that case.
    ''' </summary>
    Public Function ImpostaModalitaListaMovimentazione(ByVal ChiaveLista As Integer, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim strConn As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            strConn.ConnectionString = Me.Login.DBAziendaString()
            strConn.Open()
            DBTrans = strConn.BeginTransaction

            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = Me.ImpostaModalitaListaMovimentazione(strConn, DBTrans, ChiaveLista, RecordLock, ModalitaDaImpostare)

            DBTrans.Commit()
            strConn.Close()
            ImpostaModalitaListaMovimentazione = ModalitaScheda

        Catch ex As System.Exception
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ImpostaModalitaListaMovimentazione = Nothing
        Finally
            If strConn.State <> ConnectionState.Closed Then strConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the list opens in view or edit mode from its current lock and the requested
    ''' mode, compared case-insensitively. Locked by this session and "visualizza" requested: the
    ''' session's locks are released and the result is Visualizzazione, or Modifica if the release
    ''' fails. Locked by this session otherwise: Modifica. Locked by another session: always
    ''' Visualizzazione. Not locked and "modifica" requested: the list is locked and the result is
    ''' Modifica, falling back to Visualizzazione if locking fails. Any other unlocked case:
    ''' Visualizzazione.
    ''' </summary>
    Public Function ImpostaModalitaListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Try
            Dim ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda = Nothing
            Dim ArFld As New System.Collections.Specialized.StringCollection

            ArFld.Add("CHIAVE=" & ChiaveLista)
            ' RecordLock is ByRef, so the caller receives the lock details found here (owner,
            ' isLock) along with the mode.
            RecordLock = Me.Utility.IsDBRecordLock(DBdata, DBdataTran, ArFld, "dt_maga_list", True)

            If RecordLock.isLock = True Then
                If RecordLock.UserCode = Me.Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        'Siamo in visualizzazione
                        If Me.SbloccaRecordListaMovimentazione(DBdata, DBdataTran, False, "SessionID") Then
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                        Else
                            ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If

            Else
                'Non è lockata la lista: se sono in Modifica lockola
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    If Me.BloccaRecordListaMovimentazione(DBdata, DBdataTran, ChiaveLista) Then
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else
                        ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                    End If
                Else
                    ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If
            End If

            ImpostaModalitaListaMovimentazione = ModalitaScheda

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' Nothing here is the enum's default value, so on error the caller cannot tell failure
            ' apart from whichever mode has that value.
            ImpostaModalitaListaMovimentazione = Nothing
        End Try
    End Function

    Public Function SettaStatoListaMovimentazione(ByVal ChiaveLista As Integer, ByVal StatoLista As FunzioniMagazzino.StatoListaMovimentazione) As Boolean
        Dim strConn As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            strConn.ConnectionString = Me.Login.DBAziendaString()
            strConn.Open()
            DBTrans = strConn.BeginTransaction

            Dim bRet As Boolean
            bRet = Me.SettaStatoListaMovimentazione(strConn, DBTrans, ChiaveLista, StatoLista)
            ' A False result becomes an exception so the rollback in the Catch block undoes any
            ' partial updates made by the overload.
            If bRet = False Then Throw New System.Exception("er_SettaStatoListaMovimentazione")

            DBTrans.Commit()
            strConn.Close()
            SettaStatoListaMovimentazione = True

        Catch ex As System.Exception
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            SettaStatoListaMovimentazione = False
        Finally
            If strConn.State <> ConnectionState.Closed Then strConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the list header and its rows, then hands both to the overload that writes the state
    ''' and propagates it. Failure of any load step raises an exception that is caught, logged and
    ''' returned as False.
    ''' </summary>
    Public Function SettaStatoListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer, ByVal StatoLista As FunzioniMagazzino.StatoListaMovimentazione) As Boolean
        Try
            Dim objLista As FunzioniMagazzino.ListaMovimentazione = Me.RecuperaListaMovimentazione(DBdata, DBdataTran, ChiaveLista)
            ' A key of zero or less on the returned object is how a missing list is detected.
            If objLista.Chiave <= 0 Then Throw New System.Exception("er_RecuperaListaMovimentazione_" & ChiaveLista)

            ' A Nothing result is the failure signal from the row loader. An empty collection is
            ' still accepted.
            Dim ListaRighe As System.Collections.ArrayList = Me.RecuperaRigheListaMovimentazione(DBdata, DBdataTran, objLista.Chiave, False, "CHIAVE", Nothing)
            If ListaRighe Is Nothing Then Throw New System.Exception("er_RecuperaRigheListaMovimentazione_" & objLista.Chiave)

            Dim bRet As Boolean
            bRet = Me.SettaStatoListaMovimentazione(DBdata, DBdataTran, objLista, ListaRighe, StatoLista)
            If bRet = False Then Throw New System.Exception("er_SettaStatoListaMovimentazione_" & ChiaveLista)

            SettaStatoListaMovimentazione = True

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            SettaStatoListaMovimentazione = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the new state on the list header. It then updates the picking progress of the
    ''' documents the list came from, chosen by the list type. strConn is a separate connection
    ''' outside the caller's transaction and is used only by SettaAvanzPrelievo_OrdPrz.
    ''' </summary>
    Public Function SettaStatoListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ObjLista As FunzioniMagazzino.ListaMovimentazione, ByVal ListaRighe As System.Collections.ArrayList, ByVal StatoLista As FunzioniMagazzino.StatoListaMovimentazione) As Boolean
        Dim strConn As New OdbcConnection
        Try
            strConn.ConnectionString = Me.Login.DBAziendaString()
            strConn.Open()

            Dim ArFldWhere As New System.Collections.Specialized.StringCollection
            ArFldWhere.Add("CHIAVE=" & ObjLista.Chiave)
            ' The state is written as an integer into STATOLISTA. Any result from SetFlag other
            ' than 1 is treated as failure.
            If Me.Utility.SetFlag(DBdata, DBdataTran, "dt_maga_list", Integer.Parse(StatoLista), "STATOLISTA", ArFldWhere) <> 1 Then Throw New System.Exception("er_AggiornaStatoRigaListaMovimentazione")

            'Eseguo le operazioni di aggiornamento avanzamento prelievo
            Dim AvanzamentoPrelievo As FunzioniMagazzino.AvanzPrelievo = FunzioniMagazzino.AvanzPrelievo.Nessuno
            ' Chiusa and InChiusura both mean the picking is confirmed on the source. Every other
            ' state, including Aperta, maps to ListaGenerata. The initial Nessuno is therefore
            ' always replaced.
            Select Case StatoLista
                Case FunzioniMagazzino.StatoListaMovimentazione.Chiusa, FunzioniMagazzino.StatoListaMovimentazione.InChiusura
                    AvanzamentoPrelievo = FunzioniMagazzino.AvanzPrelievo.ListaConfermata
                Case Else
                    AvanzamentoPrelievo = FunzioniMagazzino.AvanzPrelievo.ListaGenerata
            End Select
            ' Concatenating with "" turns a Nothing ChiaviOrigine into an empty string. Lists
            ' without a source key skip propagation entirely.
            If (ObjLista.ChiaviOrigine & "").Trim <> "" Then
                Select Case ObjLista.Tipo
                    Case FunzioniMagazzino.TipoListaMovimentazione.PrelievoAllVen
                        Dim FunAllVen As New FunzioniAllestimentiVendita(Me.Login)
                        ' For sales fittings, ChiaviOrigine must hold a single integer key. A
                        ' non-numeric or comma-separated value makes CType throw, and the method
                        ' returns False.
                        If FunAllVen.SettaAvanzamentoPrelievoAllestimentoVendita(DBdata, DBdataTran, CType(ObjLista.ChiaviOrigine, Integer), AvanzamentoPrelievo) = False Then Throw New System.Exception("er_SettaAvanzamentoPrelievoAllestimentoVendita_" & ObjLista.ChiaviOrigine)

                    Case FunzioniMagazzino.TipoListaMovimentazione.PrelievoOrdPrz
                        If Me.SettaAvanzPrelievo_OrdPrz(strConn, DBdata, DBdataTran, ObjLista, ListaRighe, AvanzamentoPrelievo, StatoLista) = False Then Throw New System.Exception("er_SettaAvanzPrelievo_OrdPrz_" & ObjLista.Chiave)

                    Case FunzioniMagazzino.TipoListaMovimentazione.Logistica
                        ' The blank check repeats the outer one, so only the ListaRichiamo source
                        ' type matters here.
                        If ObjLista.TipoChiaviOrigine = FunzioniMagazzino.TipoListaChiaviOrigine.ListaRichiamo AndAlso (ObjLista.ChiaviOrigine & "").Trim <> "" Then
                            Dim FunLogistica As New FunzioniLogistica(Me.Login)
                            ' ChiaviOrigine holds a comma-separated list of keys; for example,
                            ' "12,15" updates list 12, then list 15. The first failure throws, and
                            ' the remaining keys are skipped.
                            Dim arTmp() As String = ObjLista.ChiaviOrigine.Split(",")
                            For i As Integer = 0 To arTmp.Length - 1
                                Dim ChiaveLista As Integer = CInt(arTmp(i))
                                If FunLogistica.SettaAvanzamentoListaRichiamo(DBdata, DBdataTran, ChiaveLista) = False Then Throw New System.Exception("er_SettaAvanzamentoListaRichiamo_" & ChiaveLista)
                            Next
                        End If
                End Select
            End If

            strConn.Close()

            SettaStatoListaMovimentazione = True

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            SettaStatoListaMovimentazione = False
        Finally
            If strConn.State <> ConnectionState.Closed Then strConn.Close()
        End Try
    End Function

    Public Function AggiornaStatoListaMovimentazione(ByVal ChiaveLista As Integer, ByVal StatoLista As FunzioniMagazzino.StatoListaMovimentazione) As Boolean
        Dim strConn As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            strConn.ConnectionString = Me.Login.DBAziendaString()
            strConn.Open()
            DBTrans = strConn.BeginTransaction

            Dim bRet As Boolean
            bRet = Me.AggiornaStatoListaMovimentazione(strConn, DBTrans, ChiaveLista)
            If bRet = False Then Throw New System.Exception("er_AggiornaStatoRigaListaMovimentazione")

            DBTrans.Commit()
            strConn.Close()
            AggiornaStatoListaMovimentazione = True

        Catch ex As System.Exception
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            AggiornaStatoListaMovimentazione = False
        Finally
            If strConn.State <> ConnectionState.Closed Then strConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the list header state from the states of its rows, then refreshes the last-update
    ''' date. Rows whose state is not Aperta, Parziale or Chiusa are not counted.
    ''' </summary>
    Public Function AggiornaStatoListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer) As Boolean
        Try
            Dim TotApert As Integer = 0
            Dim TotParz As Integer = 0
            Dim TotChiu As Integer = 0

            ' If the loader returns Nothing, the For Each throws and the method returns False
            ' through the Catch block.
            Dim ListaRighe As System.Collections.ArrayList = Me.RecuperaRigheListaMovimentazione(DBdata, DBdataTran, ChiaveLista, False, "CHIAVE", Nothing)
            For Each objRigaLista As FunzioniMagazzino.RigaListaMovimentazione In ListaRighe
                Select Case objRigaLista.StatoLista
                    Case FunzioniMagazzino.StatoListaMovimentazione.Aperta
                        TotApert += 1
                    Case FunzioniMagazzino.StatoListaMovimentazione.Parziale
                        TotParz += 1
                    Case FunzioniMagazzino.StatoListaMovimentazione.Chiusa
                        TotChiu += 1
                End Select
            Next

            Dim NewStato As FunzioniMagazzino.StatoListaMovimentazione
            ' Precedence: no open and no partial rows gives Chiusa, which includes an empty list
            ' or one whose rows are all in other states. Any partial row gives Parziale. A mix of
            ' open and closed gives Parziale. Otherwise, only open rows remain and the result is
            ' Aperta. Example: 2 Aperta, 0 Parziale, 1 Chiusa falls to the third branch and gives
            ' Parziale.
            If TotApert = 0 AndAlso TotParz = 0 Then
                NewStato = FunzioniMagazzino.StatoListaMovimentazione.Chiusa
            ElseIf TotParz > 0 Then
                NewStato = FunzioniMagazzino.StatoListaMovimentazione.Parziale
            ElseIf TotApert > 0 AndAlso TotChiu > 0 Then
                NewStato = FunzioniMagazzino.StatoListaMovimentazione.Parziale
            Else
                NewStato = FunzioniMagazzino.StatoListaMovimentazione.Aperta
            End If

            Dim ArFldWhere As New System.Collections.Specialized.StringCollection
            ArFldWhere.Add("CHIAVE=" & ChiaveLista)
            If Me.Utility.SetFlag(DBdata, DBdataTran, "dt_maga_list", Integer.Parse(NewStato), "STATOLISTA", ArFldWhere) <> 1 Then Throw New System.Exception("er_AggiornaStatoRigaListaMovimentazione")

            ' The timestamp is updated in the same transaction as the state. If the date update
            ' fails, the caller's wrapper rolls back the state change too.
            If Me.AggiornaDataAggiornamentoListaMovimentazione(DBdata, DBdataTran, ChiaveLista, Date.Now) = False Then Throw New System.Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & ChiaveLista)

            AggiornaStatoListaMovimentazione = True

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            AggiornaStatoListaMovimentazione = False
        End Try
    End Function

    Public Function ImpostaStatoListaMovimentazione(ByVal ChiaveLista As Integer, ByVal NewStato As FunzioniMagazzino.StatoListaMovimentazione) As Boolean
        Dim strConn As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            strConn.ConnectionString = Me.Login.DBAziendaString()
            strConn.Open()
            DBTrans = strConn.BeginTransaction

            If Me.ImpostaStatoListaMovimentazione(strConn, DBTrans, ChiaveLista, NewStato) = False Then Throw New System.Exception("er_ImpostaStatoListaMovimentazione_" & ChiaveLista)

            DBTrans.Commit()
            strConn.Close()
            ImpostaStatoListaMovimentazione = True

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            ImpostaStatoListaMovimentazione = False
        Finally
            If strConn.State <> ConnectionState.Closed Then strConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sets an explicit state without looking at the rows or propagating it to sources, unlike
    ''' SettaStatoListaMovimentazione. It also stamps the update date.
    ''' </summary>
    Public Function ImpostaStatoListaMovimentazione(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveLista As Integer, ByVal NewStato As FunzioniMagazzino.StatoListaMovimentazione) As Boolean
        Try

            Dim ArFldWhere As New System.Collections.Specialized.StringCollection
            ArFldWhere.Add("CHIAVE=" & ChiaveLista)
            If Me.Utility.SetFlag(DBData, DBDataTran, "dt_maga_list", Integer.Parse(NewStato), "STATOLISTA", ArFldWhere) <> 1 Then Throw New System.Exception("er_AggiornaStatoRigaListaMovimentazione")

            If Me.AggiornaDataAggiornamentoListaMovimentazione(DBData, DBDataTran, ChiaveLista, Date.Now) = False Then Throw New System.Exception("er_AggiornaDataAggiornamentoListaMovimentazione_" & ChiaveLista)

            ImpostaStatoListaMovimentazione = True

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ImpostaStatoListaMovimentazione = False
        End Try
    End Function

    ''' <summary>
    ''' Runs without a transaction: Nothing is passed, so the counter read and any counter update
    ''' are not grouped atomically with other work.
    ''' </summary>
    Public Function RecuperaProssimoNumeroLista(ByVal CodiceContatore As String, ByVal SettaContatore As Boolean) As String
        Dim strConn As New OdbcConnection

        Try
            strConn.ConnectionString = Me.Login.DBAziendaString()
            strConn.Open()

            Dim bRet As String = Me.RecuperaProssimoNumeroLista(strConn, Nothing, CodiceContatore, SettaContatore)
            strConn.Close()
            RecuperaProssimoNumeroLista = bRet

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaProssimoNumeroLista = ""
        Finally
            If strConn.State <> ConnectionState.Closed Then strConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload for callers that hold a connection but no transaction.
    ''' </summary>
    Public Function RecuperaProssimoNumeroLista(ByRef DBdata As OdbcConnection, ByVal CodiceContatore As String, ByVal SettaContatore As Boolean) As String
        Try
            Return Me.RecuperaProssimoNumeroLista(DBdata, Nothing, CodiceContatore, SettaContatore)

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaProssimoNumeroLista = ""
        End Try
    End Function

    ''' <summary>
    ''' Reads the counter configuration for code CodiceContatore under LISTEMAGAZZINO and computes
    ''' the next number for the current calendar year. When SettaContatore is True, it also stores
    ''' that number back so the next call moves on. With False, the number is only previewed.
    ''' </summary>
    Public Function RecuperaProssimoNumeroLista(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceContatore As String, ByVal SettaContatore As Boolean) As String
        Try
            Dim FunzionissimePW As New FunzioniPegasoWeb(Me.Login)

            Dim arConf As ArrayList = FunzionissimePW.recuperaConfCodici(DBdata, DBdataTran, "LISTEMAGAZZINO", CodiceContatore, Nothing)
            ' The year is taken from the clock at each call, and again at the counter update
            ' below, so both calls see the same year except across a year boundary.
            Dim ultimoNum As String = FunzionissimePW.calcolaNumDoc_Contatore(DBdata, DBdataTran, arConf, CInt(Date.Now.ToString("yyyy")), True)
            ' A blank number is treated as failure of the counter calculation.
            If (ultimoNum & "").Trim = "" Then Throw New System.Exception("er_calcolaNumDoc_Contatore_" & CodiceContatore)

            If SettaContatore Then
                If FunzionissimePW.SettaContatoreNumeroDoc(DBdata, DBdataTran, ultimoNum, CInt(Date.Now.ToString("yyyy")), arConf) = False Then Throw New System.Exception("er_SettaContatoreNumeroDoc_" & CodiceContatore)
            End If

            Return ultimoNum

        Catch ex As System.Exception
            ' Failure is signalled by an empty string and is logged here.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Writes Data into DATAULTIMOAGGIORNAMENTO of the list header. Any result from SetFlag other
    ''' than 1 is treated as failure.
    ''' </summary>
    Public Function AggiornaDataAggiornamentoListaMovimentazione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveLista As Integer, ByVal Data As Date) As Boolean
        Try
            Dim ArFldWhere As New System.Collections.Specialized.StringCollection
            ArFldWhere.Add("CHIAVE=" & ChiaveLista)
            If Me.Utility.SetFlag(DBdata, DBdataTran, "dt_maga_list", Data, "DATAULTIMOAGGIORNAMENTO", ArFldWhere) <> 1 Then Throw New System.Exception("er_AggiornaStatoRigaListaMovimentazione")

            AggiornaDataAggiornamentoListaMovimentazione = True

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            AggiornaDataAggiornamentoListaMovimentazione = False
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper. Every change made by the row-level overload is rolled back if it
    ''' reports failure.
    ''' </summary>
    Public Function CompletaPrelieviRigaListaMovimentazioneConLottoFittizio(ByVal ChiaveRigaListaMov As Integer, ByVal OrigineRiga As FunzioniMagazzino.OrigineRiga) As Boolean
        Dim strConn As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try
            strConn.ConnectionString = Me.Login.DBAziendaString()
            strConn.Open()
            DBTrans = strConn.BeginTransaction

            Dim bRet As Boolean
            bRet = Me.CompletaPrelieviRigaListaMovimentazioneConLottoFittizio(strConn, DBTrans, ChiaveRigaListaMov, OrigineRiga)
            If bRet = False Then Throw New System.Exception("er_CompletaPrelieviRigaListaMovimentazioneConLottoFittizio_" & ChiaveRigaListaMov)

            DBTrans.Commit()
            strConn.Close()
            CompletaPrelieviRigaListaMovimentazioneConLottoFittizio = True

        Catch ex As System.Exception
            If DBTrans IsNot Nothing Then DBTrans.Rollback()
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            CompletaPrelieviRigaListaMovimentazioneConLottoFittizio = False
        Finally
            If strConn.State <> ConnectionState.Closed Then strConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Resolves the row key to a row object, then delegates to the overload that takes the object.
    ''' That overload does the actual completion of the picks for the given row origin.
    ''' </summary>
    Public Function CompletaPrelieviRigaListaMovimentazioneConLottoFittizio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRigaListaMov As Integer, ByVal OrigineRiga As FunzioniMagazzino.OrigineRiga) As Boolean
        Try
            Dim objRigaLista As FunzioniMagazzino.RigaListaMovimentazione = Me.RecuperaRigaListaMovimentazione(DBdata, DBdataTran, ChiaveRigaListaMov)
            ' A key of zero or less on the returned row is how a missing row is detected.
            If objRigaLista.Chiave <= 0 Then Throw New System.Exception("er_RecuperaRigaListaMovimentazione_" & ChiaveRigaListaMov)

            Dim bRet As Boolean
            bRet = Me.CompletaPrelieviRigaListaMovimentazioneConLottoFittizio(DBdata, DBdataTran, objRigaLista, OrigineRiga)
            If bRet = False Then Throw New System.Exception("er_CompletaPrelieviRigaListaMovimentazioneConLottoFittizio_" & ChiaveRigaListaMov)

            CompletaPrelieviRigaListaMovimentazioneConLottoFittizio = True

        Catch ex As System.Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            CompletaPrelieviRigaListaMovimentazioneConLottoFittizio = False
        End Try

    End Function

End Class
