Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

#Region "Conferma Modifiche Movimenti Magazzino su Movimenti di Spese Associate A Fattura"
    ''' <summary>
    ''' Conferma le modifiche ai movimenti di magazzino inseriti
    ''' nelle proposte di magazzino relative a fatture modificate
    ''' o modifiche a movimenti contabili (spese associate a fattura)
    ''' del fornitore.
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="RiferimentoNumeroMovimentoContabile"></param>
    ''' <param name="RiferimentoRigaMovimentoContabile"></param>
    ''' <param name="NumeroFattura"></param>
    ''' <param name="DataFattura"></param>
    ''' <param name="Protocollo"></param>
    ''' <param name="TipoElemento"></param>
    ''' <param name="CodiceElemento"></param>
    ''' <param name="Valuta"></param>
    ''' <param name="Cambio"></param>
    ''' <returns>Data "21/10/2013"</returns>
    Public Function ConfermaModificheMovimentiMagazzinoInSospeso(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                        ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoRigaMovimentoContabile As String, _
                                                        ByVal NumeroFattura As String, ByVal DataFattura As Integer, _
                                                        ByVal Protocollo As String, ByVal TipoElemento As String, ByVal CodiceElemento As String, _
                                                        ByVal Valuta As String, ByVal Cambio As Double) As Boolean

        Try
            ' x instanziare contatore
            Dim ObjFunctionsInvoice As New FunzioniFattureFornitore(Login)
            Dim ObjFunzioniProdotti As New FunzioniProdotti(Login)
            ' "In sospeso" DA RiferimentoMovimentoContabile
            Dim ArMovimentiMagazzinoInSospesoDB As ArrayList = RecuperaMovimentiMagazzinoInSospesoDaMovimentoContabile(DBdata, DBdataTran, RiferimentoNumeroMovimentoContabile, RiferimentoRigaMovimentoContabile)
            ' ho bisogno di una copia
            Dim ArMovimentiMagazzinoInSospesoDBdaAggiornare As New ArrayList
            ' ArrayList.Clone is a shallow copy holding the same movement objects. The loops below
            ' enumerate the originals and remove entries only from the copies, because removing
            ' from a list while enumerating it with For Each throws.
            ArMovimentiMagazzinoInSospesoDBdaAggiornare = ArMovimentiMagazzinoInSospesoDB.Clone()

            'Recupera movimenti di magazzino da associare
            'Recupero Movimenti Magazzino in SOSPESO da ARRAY
            'Occorre caricare gli array in Sessione già correttamente sequenziata secondo l'ordine di avanzamento logico dell'iter di caricamento FATTURA
            '----------------------------------------------------------------------------------------------------------------------------------------
            'Di seguito si recupera la CHIAVE FATTURA ("Chiave Dettaglio") dal primo movimento di magazzino disponibile nell'array MovimentiMagazzinoSessione
            '----------------------------------------------------------------------------------------------------------------------------------------
            Dim ArMovimentiMagazzinoDaAssociare As ArrayList = RecuperaMovimentiMagazzinoDaMovimentoContabile(DBdata, DBdataTran, RiferimentoNumeroMovimentoContabile)

            ' ho bisogno di una copia
            Dim ArMovimentiMagazzinoDaAggiornare As New ArrayList
            ArMovimentiMagazzinoDaAggiornare = ArMovimentiMagazzinoDaAssociare.Clone

            ' Stays 0 when there is nothing to associate. The header stamping and the invoice
            ' header update then run with invoice reference 0.
            Dim RiferimentoFattura As Integer = 0
            'RECUPERO CHIAVE FATTURA
            If (ArMovimentiMagazzinoDaAssociare.Count > 0) Then : RiferimentoFattura = ArMovimentiMagazzinoDaAssociare.Item(0).ChiaveFattura
            End If

            ' Collects the keys of every movement that survives this confirmation. Matched keys
            ' come from the existing movement and new keys from the insert result.
            Dim ArChiaveMovimentiMagazzino As New ArrayList
            ' Per ogni movimento da associare cerco se già presente
            For Each ObjMagaMovDaAssociare As MovimentoMagazzino In ArMovimentiMagazzinoDaAssociare
                ' verifico se già presente
                For Each ObjMagaMov As MovimentoMagazzino In ArMovimentiMagazzinoInSospesoDB
                    If (ObjMagaMovDaAssociare.Chiave = ObjMagaMov.Chiave) Then
                        ' verifico se dati modificati
                        If (ObjMagaMovDaAssociare.Quantita <> ObjMagaMov.Quantita) OrElse (ObjMagaMovDaAssociare.Prezzo <> ObjMagaMov.Prezzo) Then
                            ' The key comes from the movement being associated, but quantity,
                            ' price, date, element and warehouse come from the pending row. The
                            ' pending values overwrite the stored movement. The update runs only
                            ' when quantity or price differ.
                            If Not ModificaMovimentoMagazzino(DBdata, DBdataTran, ObjMagaMovDaAssociare.Chiave, _
                                                              Convert.ToDouble(ObjMagaMov.Quantita), ObjMagaMov.Prezzo, ObjMagaMov.Data, ObjMagaMov.CodiceElemento, 0, False, ObjMagaMov.Magazzino) _
                            Then : Throw New Exception("er_ModificaMovimentoMagazzino")
                            End If
                        End If
                        ' Remove finds the entry by equality. Since both copies hold the same
                        ' instances as the lists being enumerated, this drops exactly the matched
                        ' pair. Whatever stays in the pending copy has no counterpart and is
                        ' inserted below.
                        ArMovimentiMagazzinoInSospesoDBdaAggiornare.Remove(ObjMagaMov)
                        ' Whatever stays in this copy was not matched by any pending movement and
                        ' is cancelled in the next loop.
                        ArMovimentiMagazzinoDaAggiornare.Remove(ObjMagaMovDaAssociare)
                        ' Kept movements and newly inserted ones both end up in this list, so each
                        ' gets the invoice header references stamped on it after the pending rows
                        ' are cleared.
                        ArChiaveMovimentiMagazzino.Add(ObjMagaMovDaAssociare.Chiave)
                    End If
                Next
            Next

            ' Annullo i movimenti rimasti
            For Each ObjMagaMov As MovimentoMagazzino In ArMovimentiMagazzinoDaAggiornare
                ' Each unmatched movement is cancelled inside the caller's transaction. The first
                ' failure aborts the whole confirmation.
                If Not EliminaMovimentoMagazzino(DBdata, DBdataTran, ObjMagaMov.Chiave, False, False, "") Then
                    Throw New Exception("er_AnnullaMovimentoMagazzino")
                End If
            Next

            ' Aggiungo i movimenti rimanenti
            For Each ObjMagaMov As MovimentoMagazzino In ArMovimentiMagazzinoInSospesoDBdaAggiornare
                ' A return of zero or less means the insert failed. A positive value is the key of
                ' the new movement.
                Dim RitMov As Integer = InserisciMovimentoMagazzinoConRifPerMovimentiContabili(DBdata, DBdataTran, ObjMagaMov.Magazzino, _
                                                                                                ObjMagaMov.Prodotto, ObjMagaMov.Causale, ObjMagaMov.UnitaMisura, Convert.ToDouble(ObjMagaMov.Quantita), _
                                                                                                Convert.ToDouble(ObjMagaMov.Prezzo), ObjMagaMov.Data, CInt(ObjMagaMov.RiferimentoNumeroMovimentoContabile), CInt(ObjMagaMov.RiferimentoChiaveDettaglioCommessa))
                If (RitMov <= 0) Then : Throw New Exception("er_InserisciMovimentoMagazzino")
                Else : ArChiaveMovimentiMagazzino.Add(RitMov)
                End If
            Next

            'Elimino i movimenti di magazzino presenti su dt_maga_mov_ordppt
            If Not EliminaMovimentiMagazzinoInSospeso(DBdata, DBdataTran) Then : Throw New Exception("er_EliminaMovimentiMagazzinoInSospeso ")
            Else
                'Aggiorno i movimenti di magazzino salvati con i dati della testata fattura
                If (ArChiaveMovimentiMagazzino.Count > 0) Then
                    For Each ChiaveMovimento As Integer In ArChiaveMovimentiMagazzino
                        If (AggiornaRiferimentiTestataFatturaSuMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento, RiferimentoFattura, NumeroFattura, DataFattura) = False) Then
                            Throw New Exception("er_AggiornaRiferimentiTestataFatturaSuMovimentoMagazzino")
                        End If
                    Next
                End If
                ' Aggiornamento testata: per evitare loop infinito con aggiornamento fattura passo il parametro di provenienza
                If Not ObjFunctionsInvoice.AggiornaTestataFatturaFornitore(DBdata, DBdataTran, RiferimentoFattura, True, "confermamodmovmagasosp", True, True, False, False) Then
                    Throw New Exception("er_AggiornaTestataFatturaFornitore")
                Else : Return True
                End If
            End If
        Catch ex As Exception
            ' This method never commits or rolls back. On any failure it only logs and returns
            ' False, and the caller owns the transaction and must roll it back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region

#Region "Calcolo totale movimenti magazzino in sospeso"
    ''' <summary>
    ''' Tornare la sommatIoria degli importi dei movimenti di magazzino in sospeso, presenti su Dt_Maga_Mov_OrdPPT,
    ''' che fanno riferimento ad uno specifico movimento contabile.
    ''' </summary>
    ''' <param name="RiferimentoNumeroMovimentoContabile"></param>
    ''' <param name="RiferimentoRigaMovimentoContabile"></param>
    ''' <returns></returns>
    ''' <remarks>Data "06/11/2013"
    ''' Implementazione dati amm</remarks>
    Public Function CalcolaTotaleImportoMovimentiMagazzinoInSospesoDaMovimentoContabile(ByVal RiferimentoNumeroMovimentoContabile As Integer, ByVal RiferimentoRigaMovimentoContabile As Integer) As Double

        Dim ConnessioneAlDB As New OdbcConnection
        Try
            ConnessioneAlDB.ConnectionString = Login.DBAziendaString
            ConnessioneAlDB.Open()
            ' The result is assigned to the function name. If the inner call fails it has already
            ' logged and returned 0.
            CalcolaTotaleImportoMovimentiMagazzinoInSospesoDaMovimentoContabile = CalcolaTotaleImportoMovimentiMagazzinoInSospesoDaMovimentoContabile(ConnessioneAlDB, RiferimentoNumeroMovimentoContabile, RiferimentoRigaMovimentoContabile)
            ConnessioneAlDB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If (ConnessioneAlDB.State <> ConnectionState.Closed) Then
                ConnessioneAlDB.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Tornare la sommatIoria degli importi dei movimenti di magazzino in sospeso, presenti su Dt_Maga_Mov_OrdPPT,
    ''' che fanno riferimento ad uno specifico movimento contabile.
    ''' </summary>
    ''' <param name="RiferimentoNumeroMovimentoContabile"></param>
    ''' <param name="RiferimentoRigaMovimentoContabile"></param>
    ''' <returns></returns>
    ''' <remarks>Data "06/11/2013"
    ''' Implementazione dati amm</remarks>
    Public Function CalcolaTotaleImportoMovimentiMagazzinoInSospesoDaMovimentoContabile(ByRef DBdata As OdbcConnection, ByVal RiferimentoNumeroMovimentoContabile As Integer, ByVal RiferimentoRigaMovimentoContabile As Integer) As Double

        Try
            ' Starts at zero, so a movement line with no pending stock rows totals 0.
            CalcolaTotaleImportoMovimentiMagazzinoInSospesoDaMovimentoContabile = 0
            ' This overload reads with the caller's connection and no transaction.
            Dim ArrayMovimentiMagazzino As ArrayList = RecuperaMovimentiMagazzinoInSospesoDaMovimentoContabile( _
                                                                        DBdata, _
                                                                        RiferimentoNumeroMovimentoContabile, _
                                                                        RiferimentoRigaMovimentoContabile)
            For Each MovimentoMagazzino As MovimentoMagazzino In ArrayMovimentiMagazzino
                Dim QtaDisp As Decimal = MovimentoMagazzino.Quantita
                If (MovimentoMagazzino.Quantita = 0) Then : QtaDisp = 1
                End If
                ' Each pending row adds quantity times price, for example 3 × 2.50 = 7.50. A row
                ' with zero quantity adds nothing.
                CalcolaTotaleImportoMovimentiMagazzinoInSospesoDaMovimentoContabile += (MovimentoMagazzino.Quantita * MovimentoMagazzino.Prezzo)
            Next
            Return CalcolaTotaleImportoMovimentiMagazzinoInSospesoDaMovimentoContabile
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failure also returns 0, which cannot be told apart from an empty total.
            Return 0
        End Try

    End Function
#End Region

#Region "Blocco Recod DtMediCon"
    ''' <summary>
    ''' Blocca un record in Dt_MovCon
    ''' </summary>
    ''' <param name="NumeroMovimento"></param>
    ''' <param name="RigaMovimento"></param>
    ''' <returns>True se il record è bloccato</returns>
    ''' <remarks>Data "27/12/2013"</remarks>
    Public Function BloccaRecordMovimentoContabile( _
                                             ByVal NumeroMovimento As Integer, ByVal RigaMovimento As Integer _
                                                            ) As Boolean
        Dim ConnessioneAlDB As New OdbcConnection
        Dim TransazioneSuDB As OdbcTransaction = Nothing
        Try
            ConnessioneAlDB.ConnectionString = Login.DBAziendaString
            ConnessioneAlDB.Open()
            ' The lock gets its own transaction and is committed only when the row was written.
            ' Otherwise it is rolled back.
            TransazioneSuDB = ConnessioneAlDB.BeginTransaction()
            Dim Result As Boolean = BloccaRecordMovimentoContabile(ConnessioneAlDB, TransazioneSuDB, NumeroMovimento, RigaMovimento)
            If (Result = False) Then : Throw New Exception("er_BloccaRecordMovimentoContablie")
            Else
                TransazioneSuDB.Commit()
                ConnessioneAlDB.Close()
                Return Result
            End If
        Catch ex As Exception
            If (TransazioneSuDB IsNot Nothing) Then : TransazioneSuDB.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (ConnessioneAlDB.State <> ConnectionState.Closed) Then
                ConnessioneAlDB.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Writes a lock row for one movement line inside the caller's transaction. Returns False when
    ''' a lock row already exists or the insert does not add exactly one row.
    ''' </summary>
    Public Function BloccaRecordMovimentoContabile( _
                                            ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                             ByVal NumeroMovimento As Integer, ByVal RigaMovimento As Integer _
                                                            ) As Boolean
        Try

            Dim StringaComandoSQL As String

            StringaComandoSQL = "SELECT * FROM dt_movcon_blkt"
            StringaComandoSQL += " WHERE NUMEROMOVIMENTO=" & NumeroMovimento
            StringaComandoSQL += " AND RIGAMOVIMENTO=" & RigaMovimento

            Dim MyCommSql As New OdbcCommand(StringaComandoSQL, DBdata, DBdataTran)

            'Controlla che non vi siano altri utenti che lavorano sullo stesso PAGAMENTO
            'se li ci sono scarta in blocco
            If (MyCommSql.ExecuteScalar > 0) Then
                Return False
            End If

            ' ODBC binds "?" markers by position, not by the names given to AddWithValue. The six
            ' parameters must be added in the order USERINUSE, PRGINUSE, PWUTENTE, PWPROGRAMMA,
            ' DITTA, IDLOGIN. INUSE is always 1 and STATO always empty.
            StringaComandoSQL = "INSERT INTO dt_movcon_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,IDLOGIN,NUMEROMOVIMENTO,RIGAMOVIMENTO)"
            StringaComandoSQL += " VALUES(1,?,?,"
            StringaComandoSQL += "CURRENT_TIMESTAMP,?,?,"
            StringaComandoSQL += "?,'',?,"

            StringaComandoSQL += "'" & Utility.ValidateString(NumeroMovimento, TelnoVan.TelnoVan.MatchType.INTEGER) & "',"
            StringaComandoSQL += "'" & Utility.ValidateString(RigaMovimento, TelnoVan.TelnoVan.MatchType.INTEGER) & "')"

            MyCommSql = New OdbcCommand(StringaComandoSQL, DBdata, DBdataTran)
            ' Null login fields are stored as empty strings rather than passed as Nothing.
            MyCommSql.Parameters.AddWithValue("@USERINUSE", If(Login.SessionID, ""))
            MyCommSql.Parameters.AddWithValue("@PRGINUSE", If(Login.ApplicazioneDelTab, ""))
            MyCommSql.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            MyCommSql.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            MyCommSql.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            MyCommSql.Parameters.AddWithValue("@IDLOGIN", If(Login.IDLogin, ""))
            ' Anything other than exactly one inserted row counts as a failed lock.
            If (MyCommSql.ExecuteNonQuery <> 1) Then
                Throw New Exception("er_BloccaRecordMovimentoContablie")
            Else
                Return True
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Sblocca Record MovimentoContabile"
    ''' <summary>
    ''' Sblocca il record relativo al movimento contabile mai lockato.
    ''' </summary>
    ''' <param name="SbloccaInteroLogin">indica se sbloccare tutti i record lockati in questo Login</param>
    ''' <param name="SessionID">indica lo SessionID del movimento da sbloccare. Per default a "SessionID" che indica il login
    ''' corrente.</param>
    ''' <returns>True</returns>
    ''' <remarks>Data "17/10/2013"</remarks>
    Public Function SbloccaRecordMovimentoContabile(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Dim ConnessioneAlDB As New OdbcConnection
        Dim TransazioneSuDB As OdbcTransaction = Nothing

        Try

            ConnessioneAlDB.ConnectionString = Login.DBAziendaString
            ConnessioneAlDB.Open()
            TransazioneSuDB = ConnessioneAlDB.BeginTransaction()

            If (SbloccaRecordMovimentoContabile(ConnessioneAlDB, TransazioneSuDB, SbloccaInteroLogin, SessionID) = False) Then
                Throw New Exception("er_SbloccaRecordMovimentoContabile")
            Else
                TransazioneSuDB.Commit()
                ConnessioneAlDB.Close()
                Return True
            End If

        Catch ex As Exception
            If (TransazioneSuDB IsNot Nothing) Then : TransazioneSuDB.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (ConnessioneAlDB.State <> ConnectionState.Closed) Then
                ConnessioneAlDB.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Sblocca il record relativo al movimento contabile mai lockato.
    ''' </summary>
    ''' <param name="DBdata">connessione al db</param>
    ''' <param name="DBdataTran">transazione al db</param>
    ''' <param name="SbloccaInteroLogin">indica se sbloccare tutti i record lockati in questo Login</param>
    ''' <param name="SessionID">indica lo SessionID del movimento da sbloccare. Per default a "SessionID" che indica il login 
    ''' corrente.</param>
    ''' <returns>True</returns>
    ''' <remarks>Data "15/11/2013"</remarks>
    Public Function SbloccaRecordMovimentoContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try

            Dim StringaComandoSQL As String
            Dim ValoreUserInUse As String
            StringaComandoSQL = "DELETE FROM dt_movcon_blkt WHERE"

            If (SbloccaInteroLogin) Then
                ' The pattern matches every lock whose USERINUSE begins with the current IDLogin.
                ' This clears all locks of the login, not only one movement.
                StringaComandoSQL += " USERINUSE LIKE ?"
                ValoreUserInUse = Login.IDLogin & "%"
            Else
                ' The literal text "SessionID" marks the current session. Any other value is taken
                ' as the session whose locks are removed.
                If (SessionID = "SessionID") Then
                    StringaComandoSQL += " USERINUSE=?"
                    ValoreUserInUse = If(Login.SessionID, "")
                Else
                    StringaComandoSQL += " USERINUSE=?"
                    ValoreUserInUse = If(SessionID, "")
                End If
            End If

            ' The delete is filtered by session only. Every movement line locked by that session
            ' is released together.
            Dim MyUnLockCmd As New OdbcCommand(StringaComandoSQL, DBdata, DBdataTran)
            MyUnLockCmd.Parameters.AddWithValue("@USERINUSE", ValoreUserInUse)

            Dim Passed As Integer

            ' The number of deleted rows is not checked. Unlocking when no lock exists still
            ' returns True.
            Passed = MyUnLockCmd.ExecuteNonQuery

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region

#Region "Imposta Modalita Movimento Contabile"
    ''' <summary>
    ''' Imposta la modalita corrente di lavorazione di un movimento contabile
    ''' </summary>
    ''' <param name="NumeroMovimento">numero movimento</param>
    ''' <param name="RigaMovimento">riga movimento</param>
    ''' <param name="RecordLock">info sullò'eventuale lock utente pre-esistente</param>
    ''' <param name="ModalitaDaImpostare">modalita da impostaere</param>
    ''' <returns>ModalitaScheda</returns>
    ''' <remarks>Data "20/11/2013"</remarks>
    Public Function ImpostaModalitaMovimentoContabile(ByVal NumeroMovimento As String, ByVal RigaMovimento As String _
                                               , ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda

        Dim ConnessioneAlDB As New OdbcConnection
        Dim TransazioneSuDB As OdbcTransaction = Nothing

        Try

            ConnessioneAlDB.ConnectionString = Login.DBAziendaString
            ConnessioneAlDB.Open()
            TransazioneSuDB = ConnessioneAlDB.BeginTransaction()
            ' The String keys are converted to Integer when this overload is called. Non-numeric
            ' text raises an exception here, which is logged, and the caller gets Nothing.
            Dim Result As ModalitaScheda = ImpostaModalitaMovimentoContabile(ConnessioneAlDB, TransazioneSuDB, NumeroMovimento, RigaMovimento, RecordLock, ModalitaDaImpostare)
            ' Committed in every case, whether or not a lock was taken or released.
            TransazioneSuDB.Commit()
            ConnessioneAlDB.Close()
            Return Result
        Catch ex As Exception
            If (TransazioneSuDB IsNot Nothing) Then : TransazioneSuDB.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (ConnessioneAlDB.State <> ConnectionState.Closed) Then
                ConnessioneAlDB.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Imposta la modalita corrente di lavorazione di una fattura
    ''' </summary>
    ''' <param name="NumeroMovimento">numero movimento</param>
    ''' <param name="RigaMovimento">riga movimento</param>
    ''' <param name="RecordLock">info sullò'eventuale lock utente pre-esistente</param>
    ''' <param name="ModalitaDaImpostare">modalita da impostaere</param>
    ''' <returns>ModalitaScheda</returns>
    ''' <remarks>Data "15/11/2013"</remarks>
    Public Function ImpostaModalitaMovimentoContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal NumeroMovimento As Integer, ByVal RigaMovimento As Integer _
                                               , ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda

        Try

            Dim ModalitaSchedaRiordino As ModalitaScheda = New ModalitaScheda

            '---CONTROLLI SULL'USO DEL RECORD-------------------------------------------------------------------------------------
            Dim ParamCollection As New Collections.Specialized.StringCollection

            ParamCollection.Add("NUMEROMOVIMENTO=" & NumeroMovimento)
            ParamCollection.Add("RIGAMOVIMENTO=" & RigaMovimento)

            ' The two key filters are passed as text for the lock lookup on dt_movcon_blkt. The
            ' returned lock info is handed back to the caller through RecordLock.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, ParamCollection, "dt_movcon_blkt", True)

            If (RecordLock.isLock) Then
                'Record Lockato nei seguenti casi:
                '***SCHEDA IN MODIFICA*********************************************************************************************
                '1)dallo STESSO UTENTE che era uscito dalla pagina senza confermare le modifiche effettuate 
                '  IsLock=1, User=Login.SessionLogin
                '  richiede di entrare in modifica recuperare gli eventuali dati modificati 
                '  senza confermarli ed entra in VISUALIZZAZIONE
                '2)da ALTRO UTENTE, il record e' in uso, entra in VISUALIZZAZIONE
                '  IsLock=1, User<>Login.SessionLogin
                '  richiede di entrare in modifica ma gli e' negato
                '******************************************************************************************************************
                If (RecordLock.UserCode = Login.SessionID) Then
                    If (ModalitaDaImpostare.ToLower = "visualizza") Then
                        ' This releases every lock held by the current session, not only this
                        ' movement line. If the release fails, the form stays in edit mode.
                        If (SbloccaRecordMovimentoContabile(DBdata, DBdataTran, False, "SessionID") = True) Then
                            ModalitaSchedaRiordino = ModalitaScheda.Visualizza
                        Else
                            ModalitaSchedaRiordino = ModalitaScheda.Modifica
                        End If
                    Else
                        ModalitaSchedaRiordino = ModalitaScheda.Modifica
                    End If
                Else
                    ModalitaSchedaRiordino = ModalitaScheda.Visualizza
                End If
            Else
                'Record Unlockato nei seguenti casi:
                '***SCHEDA IN VISUALIZZAZIONE*************************************************************************************
                '3)entro in fase di visualizzazione
                '  IsLock=0, User=""
                '  ODBC deadlock management!!!
                '******************************************************************************************************************
                If (ModalitaDaImpostare.ToLower = "modifica") Then
                    ' Edit mode is granted only if the lock row is written. Otherwise the form
                    ' falls back to view mode.
                    If (BloccaRecordMovimentoContabile(DBdata, DBdataTran, NumeroMovimento, RigaMovimento)) Then
                        ModalitaSchedaRiordino = ModalitaScheda.Modifica
                    Else
                        ModalitaSchedaRiordino = ModalitaScheda.Visualizza
                    End If
                Else
                    ModalitaSchedaRiordino = ModalitaScheda.Visualizza
                End If
            End If
            Return ModalitaSchedaRiordino
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

#Region "AnnullaMovimentiMagazzinoDaMovimentoContabile"
    ''' <summary>
    ''' Annulla tutti i movimenti di magazzino associati ad un movimento contabile.
    ''' </summary>
    ''' <param name="RiferimentoNumeroMovimentoContabile">numero movimento contabile</param>
    ''' <param name="RiferimentoRigaMovimentoContabile">Riga movimento contabile</param>
    ''' <returns>True se almeno uno è annullato</returns>
    ''' <remarks>Data "11/11/2013"</remarks>
    Public Function AnnullaMovimentiMagazzinoDaMovimentoContabile(ByVal RiferimentoNumeroMovimentoContabile As String, ByVal RiferimentoRigaMovimentoContabile As String) As Boolean

        Dim ConnessioneAlDB As New OdbcConnection
        Dim TransazioneSuDB As OdbcTransaction = Nothing

        Try

            ConnessioneAlDB.ConnectionString = Login.DBAziendaString
            ConnessioneAlDB.Open()
            TransazioneSuDB = ConnessioneAlDB.BeginTransaction()
            ' If any cancel fails, everything done in this transaction is rolled back.
            If (Not AnnullaMovimentiMagazzinoDaMovimentoContabile(ConnessioneAlDB, TransazioneSuDB, RiferimentoNumeroMovimentoContabile, RiferimentoRigaMovimentoContabile)) Then
                Throw New Exception("er_EliminaMovimentiContabili")
            End If
            TransazioneSuDB.Commit()
            ConnessioneAlDB.Close()
            Return True

        Catch ex As Exception
            If (TransazioneSuDB IsNot Nothing) Then : TransazioneSuDB.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If (ConnessioneAlDB.State <> ConnectionState.Closed) Then
                ConnessioneAlDB.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Cancels, inside the caller's transaction, each stock movement in the linked list. The first
    ''' failed cancel makes the whole call return False.
    ''' </summary>
    Public Function AnnullaMovimentiMagazzinoDaMovimentoContabile(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                                                  ByVal RiferimentoNumeroMovimentoContabile As String,
                                                                  ByVal RiferimentoRigaMovimentoContabile As String) As Boolean

        Try

            Dim ArMovimentiCollegati As ArrayList
            ArMovimentiCollegati = RecuperaMovimentiMagazzinoDaMovimentoContabile(DBdata, DBdataTran, RiferimentoNumeroMovimentoContabile)
            ' Verifico se movimento contabile collegato movimento di magazzino
            For Each ObjMovMagaMov As MovimentoMagazzino In ArMovimentiCollegati
                ' Annullo il movimento
                If Not EliminaMovimentoMagazzino(DBdata, DBdataTran, ObjMovMagaMov.Chiave, False, False, "") Then : Throw New Exception("er_AnnullaMovimentoMagazzino")
                End If
            Next
            AnnullaMovimentiMagazzinoDaMovimentoContabile = True
            Exit Function


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function
#End Region

#Region "Calcolo totale movimenti contabili a cui vengono associati dei movimenti di magazzino"
    ''' <summary>
    ''' Tornare la sommatIoria degli importi dei movimenti di magazzino collegati a spese associate o commisto
    ''' e movimenti contabili inseriti in fattura.
    ''' </summary>
    ''' <param name="Prodotto"></param>
    ''' <param name="DataFatturaDa"></param>
    ''' <param name="DataFatturaA"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaTotaleMovimentiContabili(ByVal Prodotto As String, ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer) As Double
        Dim ConnessioneAlDB As New OdbcConnection
        Try
            ConnessioneAlDB.ConnectionString = Login.DBAziendaString
            ConnessioneAlDB.Open()
            CalcolaTotaleMovimentiContabili = CalcolaTotaleMovimentiContabili(ConnessioneAlDB, Prodotto, DataFatturaDa, DataFatturaA)
            ConnessioneAlDB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Total of invoice-linked stock amounts for one product over an inclusive invoice date range.
    ''' </summary>
    Public Function CalcolaTotaleMovimentiContabili(ByRef DBdata As OdbcConnection, ByVal Prodotto As String,
                                                    ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer) As Double
        Try
            Dim Totale As Double = 0
            Dim ObjFunctionsInvoice As New FunzioniFattureFornitore(Login)

            Totale += CalcolaTotaleMovimentiMagazzinoDaMovimentiContabili(DBdata, Prodotto, DataFatturaDa, DataFatturaA)

            Return Totale

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Tornare la sommatIoria degli importi dei movimenti di magazzino inserirti nella fattura che fanno 
    ''' riferimento a spese associate o commisto
    ''' </summary>
    ''' <param name="Prodotto"></param>
    ''' <param name="DataFatturaDa"></param>
    ''' <param name="DataFatturaA"></param>
    ''' <returns></returns>
    ''' <remarks>Implementazione dati amm</remarks>
    Public Function CalcolaTotaleMovimentiMagazzinoDaMovimentiContabili(ByVal Prodotto As String, ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer) As Double
        Dim ConnessioneAlDB As New OdbcConnection
        Try
            ConnessioneAlDB.ConnectionString = Login.DBAziendaString
            ConnessioneAlDB.Open()
            CalcolaTotaleMovimentiMagazzinoDaMovimentiContabili = CalcolaTotaleMovimentiMagazzinoDaMovimentiContabili(ConnessioneAlDB, Prodotto, DataFatturaDa, DataFatturaA)
            ConnessioneAlDB.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Only active rows (STATO empty) that carry both an accounting movement number and a line are
    ''' summed. The date bounds are inclusive at both ends.
    ''' </summary>
    Public Function CalcolaTotaleMovimentiMagazzinoDaMovimentiContabili(ByRef DBdata As OdbcConnection, ByVal Prodotto As String, ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer) As Double
        Try
            Dim SQLQuery As String = "SELECT SUM(PREZZO * QUANTITA) AS TOTALE " & _
                                     "FROM dt_maga_mov WHERE DITTA=? AND STATO='' AND RIFNUMMOVCONTABILE<>0 AND RIFRIGAMOVCONTABILE<>0"
            SQLQuery &= " AND PRODOTTO =?"
            SQLQuery &= " AND DATAFATTURA>=" & DataFatturaDa & " AND DATAFATTURA<=" & DataFatturaA
            ' The filter allows only one product, so at most one group comes back. With no
            ' matching rows there is no group, ExecuteScalar returns Nothing, and the total
            ' converts to 0.
            SQLQuery &= " GROUP BY PRODOTTO"
            Dim Cmd As New OdbcCommand(SQLQuery, DBdata)
            Cmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Cmd.Parameters.AddWithValue("@PRODOTTO", If(Prodotto, ""))
            Dim Totale As Double = Cmd.ExecuteScalar()
            Return Totale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
#End Region

#Region "Costi Agg"
    ''' <summary>
    ''' Aggiungi o toglie il ripartinento dei costi aggiuntivi
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveMovimento"></param>
    ''' <param name="ValAgg1"></param>
    ''' <param name="ValAgg2"></param>
    ''' <param name="ValAgg3"></param>
    ''' <returns></returns>
    ''' <remarks>Data "10/03/2014"
    ''' Modifica data "04/06/2014"
    ''' </remarks>
    Public Function ImpostaCostiAggMovimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveMovimento As Integer, _
                                             ByVal ValAgg1 As Decimal, ByVal ValAgg2 As Decimal, ByVal ValAgg3 As Decimal) As Boolean
        Try
            Dim ObjMagaMov As MovimentoMagazzino = RecuperaMovimentoMagazzino(DBdata, DBdataTran, ChiaveMovimento)

            ' A movement that cannot be updated is reported with its key in the error text.
            If Not ImpostaCostiAggMovimento(DBdata, DBdataTran, ObjMagaMov, ValAgg1, ValAgg2, ValAgg3) Then : Throw New Exception("er_AggiungiCostiAggMovimento_" & ChiaveMovimento)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the three additional cost values on one stock movement and then on every movement
    ''' whose origin is that movement, recursively. All of it runs in the caller's transaction.
    ''' </summary>
    Public Function ImpostaCostiAggMovimento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                             ByVal ObjMagaMov As FunzioniMagazzino.MovimentoMagazzino,
                                             ByVal ValAgg1 As Decimal, ByVal ValAgg2 As Decimal, ByVal ValAgg3 As Decimal) As Boolean
        Try

            ' Movements dated in a blocked period are refused before anything is written.
            If Login.DataMovimentoBloccata(ObjMagaMov.Data) Then
                Throw New Exception("er_DATABLOCKMOV")
            End If

            'Aggiorna movimento magazzino
            Dim SQLQuery As String
            SQLQuery = "UPDATE dt_maga_mov"
            SQLQuery &= " SET PWDATA=CURRENT_TIMESTAMP,"
            SQLQuery &= " PWUTENTE=?,"
            SQLQuery &= " PWPROGRAMMA=?,"
            ' Values are rounded to 6 decimals with halves away from zero, so 1.2345675 becomes
            ' 1.234568. A decimal comma is replaced with a dot so the literal is valid SQL
            ' whatever the current culture is.
            SQLQuery &= " VAAG1=" & System.Math.Round(ValAgg1, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQLQuery &= " VAAG2=" & System.Math.Round(ValAgg2, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            SQLQuery &= " VAAG3=" & System.Math.Round(ValAgg3, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
            SQLQuery &= " WHERE CHIAVE=" & ObjMagaMov.Chiave
            Dim CMD As New OdbcCommand(SQLQuery, DBData, DBDataTran)
            CMD.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            CMD.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            ' Exactly one row must match the key. Zero rows means the movement no longer exists.
            If CMD.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiungiCostiAggMovimento_" & ObjMagaMov.Chiave)
            End If

            ' The same three values are written to each derived movement, not divided among them.
            ' Origin links must not form a cycle, or this recursion never ends.
            Dim ArMovMag As ArrayList = RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(DBData, DBDataTran, ObjMagaMov.Chiave)
            For Each MagaMovComposite As FunzioniMagazzino.MovimentoMagazzino In ArMovMag
                If Not ImpostaCostiAggMovimento(DBData, DBDataTran, MagaMovComposite, ValAgg1, ValAgg2, ValAgg3) Then
                    Throw New Exception("er_AggiungiCostiAggMovimento_" & MagaMovComposite.Chiave)
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Restituisce i movimenti magazzino del documento dato
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="RiferimentoNumeroMovimentoContabile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaMovimentiMagazzinoDaMovimentoContabile(ByRef DBData As OdbcConnection, ByVal RiferimentoNumeroMovimentoContabile As String) As ArrayList
        Try

            Dim ArList As New ArrayList
            ' Nothing is passed as the transaction, so the read runs outside any transaction on
            ' the given connection.
            ArList = RecuperaMovimentiMagazzinoDaMovimentoContabile(DBData, Nothing, RiferimentoNumeroMovimentoContabile)

            Return ArList
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
