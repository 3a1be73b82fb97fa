' Manages in-transit supplier invoice rows and the per-supplier lock and notes attached to them.
' Row deletion removes the row's notes first, resets the registration state of the XML row or
' order rows it came from, then deletes the row. Price setting writes one price onto the matching
' in-transit rows and onto the supplier DDT rows not yet fully fulfilled, leaving order-linked
' rows untouched. Locks are rows in dt_fatfor_blkt keyed by supplier code and tagged with the
' session id, and they decide whether the record opens in edit or view mode. Each operation has a
' public overload that opens its own connection and transaction, and an overload that works inside
' the caller's transaction.
Imports System.IO
Imports TelnoVan

''' <summary>
''' Funzioni per la gestione delle fatture ricevute dai fornitori
''' </summary>
Partial Public Class FunzioniFattureFornitore
#Region "Gestione record delle righe di fattura del fornitore in transito"

    ''' <summary>
    ''' Opens a fresh connection on the company database, runs the transactional overload inside its
    ''' own transaction, and commits only if that overload reports success. Any failure is logged,
    ''' rolled back and turned into False, so callers never see a partial delete.
    ''' </summary>
    Public Function EliminaRigaFatturaFornitoreInTransito(ByVal Chiave As Integer) As Boolean
        Dim DbData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione
            DbData.ConnectionString = Me.Login.DBAziendaString
            DbData.Open()

            'apro transazione
            DBdataTran = DbData.BeginTransaction
            'cancello riga
            If Not EliminaRigaFatturaFornitoreInTransito(DbData, DBdataTran, Chiave) Then
                ' The inner overload signals failure by returning False rather than throwing, so
                ' this throw is what routes control to the Catch block and forces the rollback.
                Throw New Exception("er_EliminaRigaFatturaFornitoreInTransito")
            End If
            DBdataTran.Commit()

            DbData.Close()
            Return True

        Catch ex As Exception
            ' The transaction is Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' On success the connection is already closed and this is skipped; on any exception
            ' path this is where the connection is released.
            If DbData.State <> System.Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Loads the row by key together with its notes, because the deletion below needs the note list
    ''' and the source-row keys, then delegates to the overload that takes the whole row. Runs
    ''' inside the caller's transaction and never commits or rolls back itself.
    ''' </summary>
    Public Function EliminaRigaFatturaFornitoreInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer) As Boolean
        Dim Ritorno As Boolean = False

        Try
            'recupero la fattura
            Dim Riga As RigaFatturaInTransito = RecuperaRigaFatturaFornitoreInTransito(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)

            'verifico se ho recuperato correttamente la riga
            If Not Riga.Chiave > 0 Then
                ' A lookup that finds nothing yields a row whose Chiave is zero or less, which is
                ' treated as a failure before anything is deleted.
                Throw New Exception("er_RecuperaRigaFatturaFornitoreInTransito")
            End If
            If Not EliminaRigaFatturaFornitoreInTransito(DBdata, DBdataTran, Riga) Then
                Throw New Exception("er_EliminaRigaFatturaFornitoreInTransito")
            End If

            Ritorno = True

        Catch ex As Exception
            'loggo il record
            Utility.LogRecord(ex, Login.Utente)
            Ritorno = False
        End Try

        'restituisco il risultato
        Return Ritorno
    End Function
    ''' <summary>
    ''' Deletes in a fixed order: every note of the row, then the reset of the source rows'
    ''' registration state, then the row itself. Any failed step throws, is logged and returns
    ''' False, leaving the rollback to whoever owns the transaction.
    ''' </summary>
    Public Function EliminaRigaFatturaFornitoreInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal RigaOrigine As RigaFatturaInTransito) As Boolean
        Dim Ritorno As Boolean = False
        Try

            'eseguo cancellazione delle note della riga
            If Not RigaOrigine.ListaNote Is Nothing Then
                ' ListaNote is Nothing when the row was loaded without notes, and then no note is
                ' touched. The first note that fails to delete stops the loop, and its key goes
                ' into the error message.
                For Each n As FunzioniCommenti.Nota In RigaOrigine.ListaNote
                    If Not EliminaNotaRigaInTransito(DBdata, DBdataTran, CInt(n.Chiave)) Then
                        Throw New Exception("er_EliminaNotaRigaInTransito_" & n.Chiave)
                    End If
                Next
            End If

            'se la riga è stata presa da xml resetto lo stato di registrazione
            If RigaOrigine.KRigaXML > 0 Then
                ' KRigaXML takes precedence: the KRigheManuali keys are looked at only when
                ' KRigaXML is zero or less. Either way the source rows go back to
                ' StatoReg.Nessuno, so they can be picked up again once this row is gone.
                If Not AggiornaRegistrazioneRigheFattEle(DBdata, DBdataTran, CStr(RigaOrigine.KRigaXML), StatoReg.Nessuno) Then
                    Throw New Exception("er_AggiornaRegistrazioneRigheFattEle_" & CStr(RigaOrigine.KRigaXML))
                End If
            Else
                'se la riga è stata presa da ordini resetto lo stato di registrazione
                If (RigaOrigine.KRigheManuali & "").Trim <> "" Then
                    ' The manual keys are passed as a single trimmed string, and an empty or blank
                    ' value skips the reset altogether.
                    If Not AggiornaRegistrazioneRigheFattEle(DBdata, DBdataTran, (RigaOrigine.KRigheManuali & "").Trim, StatoReg.Nessuno) Then
                        Throw New Exception("er_AggiornaRegistrazioneRigheFattEle_" & RigaOrigine.KRigheManuali)
                    End If
                End If
            End If

            'eseguo cancellazione della riga
            Dim Condizioni As New Collections.Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & RigaOrigine.Chiave)

            ' Exactly one deleted record counts as success; zero, for a row already gone, or more
            ' than one both end in failure.
            If Me.Utility.DeleteRecord(DBdata, DBdataTran, "dt_fatfor_tran", Condizioni, True) = 1 Then
            Else
                Throw New Exception("er_EliminaRigaFatturaFornitoreInTransito")
            End If

            Ritorno = True

        Catch ex As Exception
            'loggo il record
            Utility.LogRecord(ex, Login.Utente)
            Ritorno = False
        End Try

        'restituisco il risultato
        Return Ritorno
    End Function

#End Region

#Region "Gestione settaggio prezzo ridotto a righe ddt fornitore"
    ''' <summary>
    ''' Public entry for the price update, with the same connection and transaction handling as the
    ''' other wrappers. Every change to invoice rows and DDT rows is committed together or rolled
    ''' back together.
    ''' </summary>
    Public Function SettaPrezzoRigheInTransito(ByVal NumeroFattura As String, ByVal CodProdotto As String, ByVal Prezzo As Decimal, ByVal SettaSoloPrezzoZero As Boolean, ByVal CodElemento As String, FindDataDDTDa As Integer, ByVal FindDataDDTA As Integer, ByVal FindMagazzino As String, ByVal FindCodCausale As String, ByVal FindKDDT As Integer, ByVal FindKOrdine As Integer) As Boolean
        Dim DbData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione
            DbData.ConnectionString = Me.Login.DBAziendaString
            DbData.Open()

            'apro transazione
            DBdataTran = DbData.BeginTransaction
            'eseguo settaggio prezzo
            If Not SettaPrezzoRigheInTransito(DbData, DBdataTran, NumeroFattura, CodProdotto, Prezzo, SettaSoloPrezzoZero, CodElemento, FindDataDDTDa, FindDataDDTA, FindMagazzino, FindCodCausale, FindKDDT, FindKOrdine) Then
                Throw New Exception("er_SettaPrezzoRigheInTransito")
            End If
            DBdataTran.Commit()

            DbData.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbData.State <> System.Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Resolves the product and the supplier, loads the matching in-transit invoice rows and the
    ''' supplier DDT rows not yet fully fulfilled, and updates their prices in two passes. DDT rows
    ''' already updated through an invoice row are skipped in the second pass. Returns True only
    ''' after both passes succeed.
    ''' </summary>
    Public Function SettaPrezzoRigheInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal NumeroFattura As String, ByVal CodProdotto As String, ByVal Prezzo As Decimal, ByVal SettaSoloPrezzoZero As Boolean, ByVal CodElemento As String, FindDataDDTDa As Integer, ByVal FindDataDDTA As Integer, ByVal FindMagazzino As String, ByVal FindCodCausale As String, ByVal FindKDDT As Integer, ByVal FindKOrdine As Integer) As Boolean
        Dim Ritorno As Boolean = False
        Try
            Dim oFunzProdotti As New FunzioniProdotti(Me.Login)
            Dim oFunzElementi As New FunzioniElementi(Me.Login)
            'creo oggetto di funzione sui ddt
            Dim oFunzDDT As New FunzioniDDTFornitore(Me.Login)

            'creo oggeto di riga del ddt
            Dim ORigaDDT As New FunzioniDDTFornitore.RigaDDT

            'prelevo oggetto prodotto
            Dim prodotto As FunzioniProdotti.Prodotto = oFunzProdotti.PrelevaProdotto(DBdata, DBdataTran, (CodProdotto & "").Trim, False, False)

            'verifico il codice del prodotto
            If (prodotto.Codice & "").Trim = "" Then
                ' An empty product code after the lookup means no product was found, so nothing is
                ' updated.
                Throw New Exception("erPrelevaProdotto_" & CodProdotto)
            End If

            'prelevo oggetto anagrafica elemento
            Dim Anagrafica As FunzioniElementi.AnagraficaElementi = oFunzElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, (CodElemento & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            'prelevo il codice dell'elemento
            If (Anagrafica.Codice & "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi_" & CodElemento)
            End If


            'recupero le righe della fattura
            Dim ListaRigheFattInTransito As ArrayList
            ' Both lists are filtered on the same supplier code, product code and DDT date range,
            ' so the two passes work on the same goods.
            ListaRigheFattInTransito = Me.RecuperaRigheFatturaFornitoreInTransito(DBdata, DBdataTran, NumeroFattura, Anagrafica.Codice, True, FunzioniCommenti.ModalitaRestituzioneNota.Html, 1, FindDataDDTDa, FindDataDDTA, prodotto.Codice)

            'recupero le righe ddt
            Dim ListaRigheDDT As ArrayList = oFunzDDT.RecuperaRigheDDTNonEvaseCompletamente(DBdata, DBdataTran, Anagrafica.Codice, FindDataDDTDa, FindDataDDTA, FindMagazzino, FindCodCausale, FindKDDT, FindKOrdine, prodotto.Codice, "", "", "", "")


            'creo un lista nella quale accumulo chiavi di ddt già modificato
            Dim ListaChiaviDDtModificato As New ArrayList
            ' ListaChiaviDDtModificato collects the DDT row keys updated in the first pass.
            ' ModificaRiga and PrezzoNellaValutaRiga are reset for each row so no value carries
            ' over from the previous row.
            Dim ModificaRiga As Boolean = False
            Dim PrezzoNellaValutaRiga As Double = 0

            If Not ListaRigheFattInTransito Is Nothing AndAlso ListaRigheFattInTransito IsNot DBNull.Value AndAlso ListaRigheFattInTransito.Count > 0 Then
                Dim Riga As RigaFatturaInTransito
                For Each Riga In ListaRigheFattInTransito
                    ModificaRiga = False
                    PrezzoNellaValutaRiga = 0
                    ' With SettaSoloPrezzoZero set, only rows whose price is still 0 are changed;
                    ' a row at 3.5 is left as it is. Without it every row is a candidate.
                    If SettaSoloPrezzoZero Then
                        If Riga.Prezzo = 0 Then
                            ModificaRiga = True
                        End If
                    Else
                        ModificaRiga = True
                    End If

                    'se c'è ordine non la modifico
                    If Riga.ChiaveRigaOrdine > 0 Then
                        ' A row linked to an order row is never changed, whatever
                        ' SettaSoloPrezzoZero says, so order prices always take precedence.
                        ModificaRiga = False
                    End If

                    If ModificaRiga Then
                        'modifico il prezzo sulla riga fattura in transito
                        If Not ModificaPrezzoRigaFatturaFornitoreInTransito(DBdata, DBdataTran, Riga.Chiave, Prezzo, Riga.Omaggio, CInt(Riga.Quantita), Riga.CodIva) Then
                            Throw New Exception("er_ModificaPrezzoRigaFatturaFornitoreInTransito_" & Riga.Chiave)
                        End If

                        'se c'è ddt modifico prezzo ddt
                        If Riga.ChiaveRigaDDT > 0 Then
                            'recupero riga ddt
                            ORigaDDT = oFunzDDT.RecuperaRigaDDTFornitore(DBdata, DBdataTran, Riga.ChiaveRigaDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            ' The new price is converted into the DDT row's currency by dividing
                            ' by its exchange rate: a price of 10 with Cambio 2 gives 5. A rate of
                            ' 0 means no conversion, and the price is used as it is.
                            If ORigaDDT.Cambio <> 0 Then
                                PrezzoNellaValutaRiga = Prezzo / ORigaDDT.Cambio
                            Else
                                PrezzoNellaValutaRiga = Prezzo
                            End If
                            ' Both the price and its converted value are passed, so the DDT row
                            ' gets the new price in both currencies.
                            If Not oFunzDDT.ModificaPrezzoRigaDDTFornitore(DBdata, DBdataTran, ORigaDDT.Chiave, ORigaDDT.Valuta, ORigaDDT.Cambio, Prezzo, PrezzoNellaValutaRiga, True, True) Then
                                Throw New Exception("er_ModificaPrezzoRigaDDTFornitore_" & ORigaDDT.Chiave)
                            End If
                            'aggiungo alla lista delle ddt modificati chiave
                            ListaChiaviDDtModificato.Add(ORigaDDT.Chiave)
                        End If
                    End If
                Next
            End If

            ' Second pass over the DDT rows, whether or not they have a matching in-transit
            ' invoice row. The same zero-price and order-link rules apply here.
            If ListaRigheDDT.Count > 0 Then
                Dim oRiga As FunzioniDDTFornitore.RigaDDT
                For Each oRiga In ListaRigheDDT
                    'comunque ci sia ordine abbinato o no devo vedere il prezzo della riga ddt

                    If Not ListaChiaviDDtModificato.Contains(oRiga.Chiave) Then
                        'non è stato modificato precedentemente

                        ModificaRiga = False
                        'verifico se posso modificare la riga
                        If SettaSoloPrezzoZero Then
                            ' Here the zero test is on the row-currency price PrezzoInValutaDDT,
                            ' while the first pass tests the invoice row's Prezzo.
                            If oRiga.PrezzoInValutaDDT = 0 Then
                                ModificaRiga = True
                            End If
                        Else
                            ModificaRiga = True
                        End If
                        'se c'è ordine non la modifico
                        If oRiga.ChiaveRigaOrdine > 0 Then
                            ModificaRiga = False
                        End If

                        If ModificaRiga Then
                            PrezzoNellaValutaRiga = 0
                            ' The same conversion as in the first pass: Prezzo 12 with Cambio 4
                            ' gives 3, and Cambio 0 leaves 12.
                            If oRiga.Cambio <> 0 Then
                                PrezzoNellaValutaRiga = Prezzo / oRiga.Cambio
                            Else
                                PrezzoNellaValutaRiga = Prezzo
                            End If

                            'modifico il prezzo sulla riga
                            If Not oFunzDDT.ModificaPrezzoRigaDDTFornitore(DBdata, DBdataTran, oRiga.Chiave, oRiga.Valuta, oRiga.Cambio, Prezzo, PrezzoNellaValutaRiga, True, True) Then
                                Throw New Exception("er_ModificaPrezzoRigaDDTFornitore_" & oRiga.Chiave)
                            End If
                        End If
                    End If

                Next
            End If

            Return True
        Catch ex As Exception
            'loggo il record
            Utility.LogRecord(ex, Login.Utente)
            Ritorno = False
        End Try

        'restituisco il risultato
        Return Ritorno
    End Function

#End Region

#Region "Gestione record blocco fattura fornitore in transito"

    ''' <summary>
    ''' Public entry for taking the supplier lock in its own transaction. A supplier that is already
    ''' locked makes the inner overload return False, and that is rolled back and reported as False
    ''' here.
    ''' </summary>
    Public Function BloccaRecordFatturaInTransito(ByVal Fornitore As String) As Boolean
        Dim DbData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione
            DbData.ConnectionString = Me.Login.DBAziendaString
            DbData.Open()

            'apro transazione
            DBdataTran = DbData.BeginTransaction
            'blocco record
            If Not BloccaRecordFatturaInTransito(DbData, DBdataTran, Fornitore) Then
                Throw New Exception("er_BloccaRecordFatturaInTransito")
            End If
            DBdataTran.Commit()

            DbData.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbData.State <> System.Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Takes the lock for one supplier by inserting a row into dt_fatfor_blkt, after first checking
    ''' that no lock row exists for that supplier code. Returns False, without logging, when a lock
    ''' is already present.
    ''' </summary>
    Public Function BloccaRecordFatturaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Fornitore As String) As Boolean

        Try
            Dim mySql As String = "SELECT * FROM dt_fatfor_blkt"

            'inserisco condizioni nella query
            mySql = mySql & " WHERE CODICEFORNITORE='" & Utility.ValidateString(Fornitore & "", TelnoVan.TelnoVan.MatchType.StessoValore) & "'"

            'creo comando
            Dim myCmd As New Odbc.OdbcCommand(mySql, DBdata, DBdataTran)

            'verifico se ci sono record
            If myCmd.ExecuteScalar > 0 Then
                Return False
            End If

            'inserisco il record di blocco
            mySql = "INSERT INTO dt_fatfor_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEFORNITORE)"
            ' The lock row gets INUSE 1 and a server timestamp in PWDATA. The supplier code is
            ' written as an escaped literal, while the session and user values go in as
            ' parameters.
            mySql = mySql & " VALUES(1,?,?,"
            mySql = mySql & "CURRENT_TIMESTAMP,?,?,"
            mySql = mySql & "?,'',"
            mySql = mySql & "'" & Utility.ValidateString(Fornitore, TelnoVan.TelnoVan.MatchType.StessoValore) & "')"

            'creo comando
            myCmd = New Odbc.OdbcCommand(mySql, DBdata, DBdataTran)
            ' ODBC binds ? placeholders by position and ignores parameter names, so these five
            ' additions must stay in the same order as the placeholders: USERINUSE, PRGINUSE,
            ' PWUTENTE, PWPROGRAMMA, DITTA.
            myCmd.Parameters.AddWithValue("USERINUSE", Login.SessionID & "")
            myCmd.Parameters.AddWithValue("PRGINUSE", Login.ApplicazioneDelTab & "")
            myCmd.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            myCmd.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            myCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            'verifico inserimvento
            If myCmd.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_BloccaRecordFatturaInTransito")
            End If

            'restituisco esito positivo
            Return True

        Catch ex As Exception
            'loggo errore
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

#Region "Gestione sblocco record fattura in transito"

    ''' <summary>
    ''' Public entry for releasing locks in its own transaction. The default "SessionID" is a marker
    ''' meaning the current session, and is passed through unchanged.
    ''' </summary>
    Public Function SbloccaRecordFatturaInTransito(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DbData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione
            DbData.ConnectionString = Me.Login.DBAziendaString
            DbData.Open()

            'apro transazione
            DBdataTran = DbData.BeginTransaction
            'sblocco record
            If Not SbloccaRecordFatturaInTransito(DbData, DBdataTran, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_SbloccaRecordFatturaInTransito")
            End If
            DBdataTran.Commit()

            DbData.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbData.State <> System.Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes lock rows by their USERINUSE value, which is where BloccaRecordFatturaInTransito
    ''' stores the session id. The rows to delete are chosen by SbloccaInteroLogin and SessionID.
    ''' </summary>
    Public Function SbloccaRecordFatturaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean

        Try
            'definisco la stringa sql x sbloccare
            Dim mySql As String = "DELETE FROM dt_fatfor_blkt WHERE"
            Dim ValoreUtente As String
            ' In whole-login mode the parameter is the login id followed by %, so every lock whose
            ' session id starts with that login id is removed, across all suppliers.
            If SbloccaInteroLogin Then 'sblocco intero login
                mySql = mySql & " USERINUSE LIKE ?"
                ValoreUtente = Login.IDLogin & "%"
            Else 'sblocco solo la session id
                ' The literal "SessionID" means "use the current session"; any other value is used
                ' as the exact session id whose locks are released.
                If SessionID = "SessionID" Then
                    'elimino solo le schede della sessione in corso
                    mySql = mySql & " USERINUSE=?"
                    ValoreUtente = Login.SessionID & ""
                Else
                    'elimino solo le schede della chiave ricevuta
                    mySql = mySql & " USERINUSE=?"
                    ValoreUtente = SessionID & ""
                End If
            End If
            'creo comando
            Dim myCmd As New Odbc.OdbcCommand(mySql, DBdata, DBdataTran)
            myCmd.Parameters.AddWithValue("USERINUSE", ValoreUtente)

            'eseguo comando
            Dim Recordcancellati As Integer = myCmd.ExecuteNonQuery

            ' Deleting zero rows still counts as success, so releasing when no lock is held does
            ' not fail.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Gestione modalita' della fattura in transito"

    ''' <summary>
    ''' Public entry for choosing edit or view mode, with the lock lookup and any lock or release
    ''' done in one transaction. RecordLock is handed back to the caller. Any failure yields view
    ''' mode.
    ''' </summary>
    Public Function ImpostaModalitaFatturaInTransito(ByVal Fornitore As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda
        Dim DbData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione
            DbData.ConnectionString = Me.Login.DBAziendaString
            DbData.Open()

            'apro transazione
            DBdataTran = DbData.BeginTransaction
            'imposto modalita scheda
            Dim Risultato As TelnoVan.TelnoVan.ModalitaScheda = ImpostaModalitaFatturaInTransito(DbData, DBdataTran, Fornitore, RecordLock, ModalitaDaImpostare)
            DBdataTran.Commit()

            DbData.Close()
            Return Risultato

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
        Finally
            If DbData.State <> System.Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Chooses edit or view mode from the lock state and the requested mode, taking or releasing
    ''' the supplier lock as needed. The mode strings are compared case-insensitively, and any other
    ''' value counts as a view request.
    ''' </summary>
    Public Function ImpostaModalitaFatturaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Fornitore As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As TelnoVan.TelnoVan.ModalitaScheda

        Try
            Dim Risultato As TelnoVan.TelnoVan.ModalitaScheda = Nothing

            'esamino se la scheda risulta in uso
            Dim Condizioni As New Collections.Specialized.StringCollection
            Condizioni.Add("CODICEFORNITORE='" & Utility.ValidateString(Fornitore & "", TelnoVan.TelnoVan.MatchType.StessoValore) & "'")
            ' IsDBRecordLock fills RecordLock, which goes back to the caller by reference, so the
            ' caller can see who holds the lock even when view mode is returned.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, Condizioni, "dt_fatfor_blkt", True)

            'verifico lock del record
            If RecordLock.isLock Then
                'verifico se sono io a fare il blocco
                If RecordLock.UserCode = Login.SessionID Then
                    'verifico richiesta di visualizzazione
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        'tolgo blocco
                        If SbloccaRecordFatturaInTransito(DBdata, DBdataTran, False) Then
                            'blocco tolto
                            Risultato = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                        Else
                            Risultato = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                        End If
                    Else
                        'è richiesta modifica
                        Risultato = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    End If
                Else
                    'è bloccato da un altro: lo visualizzo
                    Risultato = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If
            Else
                'verifico se l'utente vuole modificare l'elemento
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    'Blocco il record
                    If BloccaRecordFatturaInTransito(DBdata, DBdataTran, Fornitore) Then
                        'blocco eseguito
                        Risultato = TelnoVan.TelnoVan.ModalitaScheda.Modifica
                    Else 'errore
                        Risultato = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                    End If
                Else
                    'richiesta visualizzazione
                    Risultato = TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
                End If
            End If

            'restituisco risultato
            Return Risultato
        Catch ex As Exception
            'loggo record
            Utility.LogRecord(ex, Login.Utente)
            ' Falling back to view mode on error means no edit can start without a confirmed lock.
            Return TelnoVan.TelnoVan.ModalitaScheda.Visualizzazione
        End Try
    End Function

#End Region

#Region "Gestione note riga fattura fornitore in transito"

    ''' <summary>
    ''' Public entry that adds a note to an in-transit row in its own transaction, with commit on
    ''' success and rollback on failure.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean) As Boolean
        Dim DbData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione
            DbData.ConnectionString = Me.Login.DBAziendaString
            DbData.Open()

            'apro transazione
            DBdataTran = DbData.BeginTransaction
            'eseguo aggiunta
            If Not InserisciNotaRigaInTransito(DbData, DBdataTran, ChiaveRiga, Nota, RiportaNotaSuFattura) Then
                Throw New Exception("er_InserisciNotaRigaInTransito")
            End If
            DBdataTran.Commit()

            DbData.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbData.State <> System.Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Stores the note in dt_fatfor_tran_note through the shared comment routines. The row key is
    ''' saved in CHIAVERIGA, which links each note to its row.
    ''' </summary>
    Public Function InserisciNotaRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean) As Boolean
        Dim Ritorno As Boolean = False

        Try
            'creo funzione x la gestione delle note
            Dim oFunzNote As New FunzioniCommenti(Login)

            'creo oggetto x gestione campi aggiuntivi
            Dim TabellaCampiAggiuntivi As New Hashtable
            TabellaCampiAggiuntivi.Add("CHIAVERIGA", ChiaveRiga)
            ' The flag is stored as lower-case text, "true" or "false", not as a boolean value.
            TabellaCampiAggiuntivi.Add("RIPORTASUFATTURA", RiportaNotaSuFattura.ToString.ToLower)

            'inserisco il commento della riga
            If oFunzNote.InserisciNuovoCommento(DBdata, DBdataTran, "dt_fatfor_tran_note", TabellaCampiAggiuntivi, Nota, True, "", False, "", False) <= 0 Then
                Throw New Exception("er_InserisciNuovoCommento")
            End If

            'setto ritorno a buon fine
            Ritorno = True

        Catch ex As Exception
            'loggo il record 
            Utility.LogRecord(ex, Login.Utente)
            Ritorno = False
        End Try

        'restituisco il risultato
        Return Ritorno
    End Function
    ''' <summary>
    ''' Public entry that changes a note's text and its copy-to-invoice flag in its own transaction.
    ''' </summary>
    Public Function ModificaNotaRigaInTransito(ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean) As Boolean
        Dim DbData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione
            DbData.ConnectionString = Me.Login.DBAziendaString
            DbData.Open()

            'apro transazione
            DBdataTran = DbData.BeginTransaction
            'eseguo modifica
            If Not ModificaNotaRigaInTransito(DbData, DBdataTran, ChiaveNota, Nota, RiportaNotaSuFattura) Then
                Throw New Exception("er_ModificaNotaRigaInTransito")
            End If
            DBdataTran.Commit()

            DbData.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbData.State <> System.Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function
    Public Function ModificaNotaRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer, ByVal Nota As String, ByVal RiportaNotaSuFattura As Boolean) As Boolean
        Dim Ritorno As Boolean = False

        Try
            'creo funzione x la gestione delle note
            Dim oFunzNote As New FunzioniCommenti(Login)

            'creo lista campi aggiuntivi
            Dim CampiAggiuntivi As New Collections.Specialized.StringCollection
            ' The extra field is passed as a ready SQL assignment, with the same lower-case
            ' "true"/"false" text the insert uses, in quotes.
            CampiAggiuntivi.Add("RIPORTASUFATTURA='" & RiportaNotaSuFattura.ToString.ToLower & "'")

            'modifico il commento della riga
            If Not oFunzNote.ModificaCommento(DBdata, DBdataTran, "dt_fatfor_tran_note", CStr(ChiaveNota), Nota, CampiAggiuntivi, False, True) Then
                Throw New Exception("er_ModificaCommento")
            End If

            'setto ritorno a buon fine
            Ritorno = True

        Catch ex As Exception
            'loggo il record 
            Utility.LogRecord(ex, Login.Utente)
            Ritorno = False
        End Try

        'restituisco il risultato
        Return Ritorno
    End Function

    ''' <summary>
    ''' Public entry that deletes one note in its own transaction.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByVal ChiaveNota As Integer) As Boolean
        Dim DbData As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            'apro la connessione
            DbData.ConnectionString = Me.Login.DBAziendaString
            DbData.Open()

            'apro transazione
            DBdataTran = DbData.BeginTransaction
            'eseguo cancellazione
            If Not EliminaNotaRigaInTransito(DbData, DBdataTran, ChiaveNota) Then
                Throw New Exception("er_EliminaNotaRigaInTransito")
            End If
            DBdataTran.Commit()

            DbData.Close()
            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DbData.State <> System.Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Deletes a note by its own key inside the caller's transaction. Row deletion calls this once
    ''' for each note of the row.
    ''' </summary>
    Public Function EliminaNotaRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveNota As Integer) As Boolean
        Dim Ritorno As Boolean = False

        Try
            'creo funzione x la gestione delle note
            Dim oFunzNote As New FunzioniCommenti(Login)

            'creo condizione
            Dim Condizioni As New Collections.Specialized.StringCollection
            Condizioni.Add("CHIAVE=" & ChiaveNota)

            'elimino il commento della riga
            If Not oFunzNote.EliminaCommento(DBdata, DBdataTran, "dt_fatfor_tran_note", Condizioni) Then
                Throw New Exception("er_EliminaCommento")
            End If

            'setto ritorno a buon fine
            Ritorno = True

        Catch ex As Exception
            'loggo il record 
            Utility.LogRecord(ex, Login.Utente)
            Ritorno = False
        End Try

        'restituisco il risultato
        Return Ritorno
    End Function

    ''' <summary>
    ''' Read-only: no transaction is opened and Nothing is passed in its place. Returns Nothing on
    ''' error, so callers must tell that apart from an empty list.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByVal ChiaveRiga As Integer) As ArrayList
        Dim DbData As New Odbc.OdbcConnection

        Try
            'apro la connessione
            DbData.ConnectionString = Me.Login.DBAziendaString
            DbData.Open()

            'preleva
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim Ritorno As ArrayList = PrelevaNoteRigaInTransito(DbData, DBdataTran, ChiaveRiga)

            DbData.Close()
            Return Ritorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> System.Data.ConnectionState.Closed Then
                DbData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reuses the caller's open connection with no transaction, leaves it open for the caller, and
    ''' returns Nothing on error.
    ''' </summary>
    Public Function PrelevaNoteRigaInTransito(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveRiga As Integer) As ArrayList

        Try
            'recupero dati commenti della riga
            Dim DBdataTran As Odbc.OdbcTransaction = Nothing
            Dim ListadatiCommenti As ArrayList = PrelevaNoteRigaInTransito(DBdata, DBdataTran, ChiaveRiga)

            'restituisco  i risultati 
            Return ListadatiCommenti

        Catch ex As Exception
            'loggo il record 
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region


End Class
