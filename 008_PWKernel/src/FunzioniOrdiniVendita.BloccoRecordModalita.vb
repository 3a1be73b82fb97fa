' Manages whether a sales order header or an in-transit order for a customer opens in edit mode
' (Modifica) or view mode (Visualizza), by reading, taking and releasing record locks in
' dt_ordven_head and dt_ordven_blkt over ODBC. Most public operations come in pairs: one opens its
' own connection from Login.DBAziendaString, begins a transaction, calls the overload that takes
' an open connection and transaction, then commits and closes; the other does the work inside the
' caller's transaction. The mode decision reads the current lock, compares its owner with
' Login.SessionID, and locks or unlocks only when the requested mode needs it. Errors are logged
' through Utility.LogRecord and turned into False, Nothing or Visualizza instead of being raised.
' A helper copies the current row of in-transit order data into a RigaOrdineInTransito structure.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniOrdiniVendita

#Region "Dichiarazioni oggetti che vengono passati all'oggetto"

    'oggetto che gestisce la login dell'utente corrente

#End Region


#Region "Ordini - Gestione Ordini in Transito"


    ''' <summary>
    ''' Releases in-transit locks by deleting rows from dt_ordven_blkt inside the caller's
    ''' transaction. With SbloccaInteroLogin True it removes every row whose USERINUSE starts with
    ''' Login.IDLogin, so all sessions of that login are released together. Otherwise it removes
    ''' rows for exactly one session id. The default value "SessionID" is a sentinel meaning "use
    ''' Login.SessionID". Returns False only when an exception is raised.
    ''' </summary>
    Public Function SbloccaRecordOrdineInTransito(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, _
                                                        ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Try
            ' The statement ends with WHERE. Each branch below appends exactly one condition, so
            ' the SQL is always complete.
            Dim sSQL As String = "DELETE FROM dt_ordven_blkt WHERE" 'svuoto la tabella di lock delle associazioni
            Dim sValore As String

            If SbloccaInteroLogin = True Then
                sSQL = sSQL & " USERINUSE LIKE ?"
                ' The trailing % makes LIKE a prefix match. For example, IDLogin "42" matches
                ' USERINUSE values that begin with "42".
                sValore = Login.IDLogin & "%"
            Else
                sSQL = sSQL & " USERINUSE=?"
                ' The parameter still holds its default literal, so the caller did not pass a
                ' session; fall back to the current login's session.
                If SessionID = "SessionID" Then
                    sValore = Login.SessionID
                Else
                    sValore = SessionID
                End If
            End If


            Dim cmdLock As New Odbc.OdbcCommand(sSQL, DBdata, DBdataTran)
            ' ODBC binds parameters by position to the single ? placeholder, so the name is only a
            ' label. If() replaces Nothing with an empty string before binding.
            cmdLock.Parameters.AddWithValue("@USERINUSE", If(sValore, ""))
            ' The affected-row count is not checked, so deleting zero rows still returns True.
            Dim intResult As Integer = cmdLock.ExecuteNonQuery()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained form: owns the connection and transaction and delegates the decision to the
    ''' overload below. The RecordLock passed by reference is filled by that overload. Any exception
    ''' here rolls back and yields Visualizza, so a caller never gets edit mode after a failure.
    ''' </summary>
    Public Function ImpostaModalitaOrdineInTransito(ByVal CodiceCliente As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaOrdineInTransito

        Dim DBCicloAttivoTrans As Odbc.OdbcTransaction = Nothing
        Dim DBCicloAttivoAccess As New System.Data.Odbc.OdbcConnection

        Try

            DBCicloAttivoAccess.ConnectionString = Login.DBAziendaString
            DBCicloAttivoAccess.Open()

            DBCicloAttivoTrans = DBCicloAttivoAccess.BeginTransaction()

            'Imposto la modalità dentro in un metodo a cui passo le strutture account già aperte
            Dim intReturnImposta As ModalitaOrdineInTransito = ImpostaModalitaOrdineInTransito(DBCicloAttivoAccess, DBCicloAttivoTrans, CodiceCliente, RecordLock, ModalitaDaImpostare)
            ' The inner overload catches its own errors and returns Visualizza, so this commit
            ' also runs on that path. The commit is what makes any lock row written or deleted by
            ' the inner call permanent.
            DBCicloAttivoTrans.Commit() 'lo sblocco del record avviene nello stesso metodo che blocca/imposta la modalità

            DBCicloAttivoAccess.Close()

            Return intReturnImposta

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If Not DBCicloAttivoTrans Is Nothing Then
                DBCicloAttivoTrans.Rollback()
            End If

            Return ModalitaOrdineInTransito.Visualizza
        Finally
            ' On success the connection is already closed. This closes it on the exception path
            ' after the rollback.
            If Not DBCicloAttivoAccess.State = ConnectionState.Closed Then
                DBCicloAttivoAccess.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Chooses the in-transit mode for CodiceCliente inside the caller's transaction. If this
    ''' session holds the lock: "visualizza" releases it and returns Visualizza, or Modifica if the
    ''' release fails; any other request keeps Modifica. If another session holds the lock, it
    ''' returns Visualizza. If there is no lock, "modifica" tries to lock and returns Modifica on
    ''' success. Anything else returns Visualizza. Comparisons ignore case because of ToLower, so
    ''' the default "" keeps an existing own lock and never takes a new one.
    ''' </summary>
    Public Function ImpostaModalitaOrdineInTransito(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceCliente As String, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As FunzioniOrdiniVendita.ModalitaOrdineInTransito
        Try
            'imposta la modalità dell'innesto in base a modalità richiesta dal chiamante e modalità IsRecordLock

            Dim ReturnMod As ModalitaOrdineInTransito = Nothing

            Dim sWhere As New System.Collections.Specialized.StringCollection
            ' The condition is passed to Utility as literal SQL text, so the customer code goes
            ' through Utility.ValidateString before being wrapped in quotes.
            sWhere.Add("CODICECLIENTE='" & Utility.ValidateString(CodiceCliente) & "'")
            ' RecordLock is written back to the caller by reference, so the caller can see the
            ' lock holder even when the result is Visualizza.
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, sWhere, "dt_ordven_blkt", True)

            If RecordLock.isLock Then
                ' Ownership is compared against the session, not the login. Another session of the
                ' same login is treated like another user and gets Visualizza.
                If RecordLock.UserCode = Login.SessionID Then
                    'il record è in lock da parte dell'utente loggato
                    If ModalitaDaImpostare.ToLower() = "visualizza" Then
                        'la modalità di visualizzazione è richiesta esplicitamente dal chiamante
                        'provo a togliere il lock alla risorsa
                        If SbloccaRecordOrdineInTransito(DBdata, DBdataTran, False, Login.SessionID) Then
                            'sono riuscito a togliere il lock alla risorsa
                            ReturnMod = ModalitaOrdineInTransito.Visualizza
                        Else
                            'non sono riuscito a togliere il lock alla risorsa, lo lascio in modifica
                            ReturnMod = ModalitaOrdineInTransito.Modifica
                        End If
                    Else
                        'la modalità non è richiesta esplicitamente dal chiamante ed impostata a visualizza
                        'quindi la tengo in modifica
                        ReturnMod = ModalitaOrdineInTransito.Modifica
                    End If
                Else
                    'il record è in lock da parte di un utente diverso dall'utente loggato, posso solo visualizzarlo
                    ReturnMod = ModalitaOrdineInTransito.Visualizza
                End If
            Else
                'Il record non è in lock
                If ModalitaDaImpostare.ToLower() = "modifica" Then
                    ' The lock is taken within the same transaction. The caller must commit it, as
                    ' the self-contained overload does. If it cannot be taken, the result falls
                    ' back to view mode.
                    If BloccaRecordOrdineInTransito(DBdata, DBdataTran, CodiceCliente) Then
                        ReturnMod = ModalitaOrdineInTransito.Modifica
                    Else
                        'il record non lo posso mettere in lock, quindi lo visualizzo
                        ReturnMod = ModalitaOrdineInTransito.Visualizza
                    End If
                Else
                    'Se la modalità da restituire non è modifica tengo in visualizza
                    ReturnMod = ModalitaOrdineInTransito.Visualizza
                End If
            End If

            Return ReturnMod

        Catch ex As Exception
            ' Any failure, including one raised by IsDBRecordLock, ends in view mode. RecordLock
            ' keeps whatever value it held when the exception occurred.
            Utility.LogRecord(ex, Login.Utente)
            Return ModalitaOrdineInTransito.Visualizza
        End Try

    End Function
    ''' <summary>
    ''' Copies the current element of an already positioned enumerator into a RigaOrdineInTransito.
    ''' The caller must have called MoveNext so that Current is valid. Columns are read by name
    ''' through late binding on Current. Only Chiave uses CInt and Origine uses
    ''' Origine_StringToEnum; the other fields rely on implicit conversion. A missing column or an
    ''' incompatible value such as DBNull raises an exception, and the method then returns Nothing.
    ''' </summary>
    Private Function RiempiStrutturaRigaOrdineInTransito(ByVal RigheDati As System.Collections.IEnumerator, ByVal ArrayNote As System.Collections.ArrayList) As RigaOrdineInTransito
        Try

            Dim StrutturaDatiMemorizzaTestata As New PWKernel.FunzioniOrdiniVendita.RigaOrdineInTransito

            ' The key is converted explicitly. The other numeric fields depend on their column
            ' values converting implicitly.
            StrutturaDatiMemorizzaTestata.Chiave = CInt(RigheDati.Current("CHIAVE"))
            StrutturaDatiMemorizzaTestata.Origine = Origine_StringToEnum(RigheDati.Current("ORIGINE"))
            StrutturaDatiMemorizzaTestata.SessionID = RigheDati.Current("SESSIONID")
            StrutturaDatiMemorizzaTestata.UtenteProprietario = RigheDati.Current("UTENTEPROPRIETARIO")
            StrutturaDatiMemorizzaTestata.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            ' The customer code is read from the ELEMENTO column, not from a CODICECLIENTE column.
            StrutturaDatiMemorizzaTestata.CodiceCliente = RigheDati.Current("ELEMENTO")
            StrutturaDatiMemorizzaTestata.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            StrutturaDatiMemorizzaTestata.Valuta = RigheDati.Current("VALUTA")
            ' Several fields use column names that differ from the field names: CAUSALE, UM,
            ' UMVEN, QTAVEN, PRZVEN and RIFERIMENTICLIENTE.
            StrutturaDatiMemorizzaTestata.CausaleVendita = RigheDati.Current("CAUSALE")
            StrutturaDatiMemorizzaTestata.TipoRiga = RigheDati.Current("TIPORIGA")
            StrutturaDatiMemorizzaTestata.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            StrutturaDatiMemorizzaTestata.DataConsegnaConfermata = RigheDati.Current("DATACONSEGNACONFERMATA")
            StrutturaDatiMemorizzaTestata.DataCreazioneRiga = RigheDati.Current("DATACREAZIONERIGA")
            StrutturaDatiMemorizzaTestata.Prodotto = RigheDati.Current("CODICEARTICOLO")
            StrutturaDatiMemorizzaTestata.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEARTICOLO")
            StrutturaDatiMemorizzaTestata.UnitaMisura = RigheDati.Current("UM")
            StrutturaDatiMemorizzaTestata.Quantita = RigheDati.Current("QUANTITA")
            StrutturaDatiMemorizzaTestata.Prezzo = RigheDati.Current("PREZZO")
            StrutturaDatiMemorizzaTestata.Sconto1 = RigheDati.Current("SCONTO1")
            StrutturaDatiMemorizzaTestata.Sconto2 = RigheDati.Current("SCONTO2")
            StrutturaDatiMemorizzaTestata.Sconto3 = RigheDati.Current("SCONTO3")
            StrutturaDatiMemorizzaTestata.Sconto4 = RigheDati.Current("SCONTO4")
            StrutturaDatiMemorizzaTestata.Sconto5 = RigheDati.Current("SCONTO5")
            StrutturaDatiMemorizzaTestata.Sconto6 = RigheDati.Current("SCONTO6")
            StrutturaDatiMemorizzaTestata.Sconto7 = RigheDati.Current("SCONTO7")
            StrutturaDatiMemorizzaTestata.Sconto8 = RigheDati.Current("SCONTO8")
            StrutturaDatiMemorizzaTestata.Sconto9 = RigheDati.Current("SCONTO9")
            StrutturaDatiMemorizzaTestata.ScontoNC = RigheDati.Current("SCONTONC")
            StrutturaDatiMemorizzaTestata.Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE")
            StrutturaDatiMemorizzaTestata.DataRiferimenti = RigheDati.Current("DATARIFERIMENTICLIENTE")
            StrutturaDatiMemorizzaTestata.ChiaveOfferta = RigheDati.Current("CHIAVEOFFERTA")
            StrutturaDatiMemorizzaTestata.ChiaveRigaOfferta = RigheDati.Current("CHIAVERIGAOFFERTA")
            StrutturaDatiMemorizzaTestata.CodiceIva = RigheDati.Current("CODICEIVA")
            StrutturaDatiMemorizzaTestata.Capozona = RigheDati.Current("CAPOZONA")
            StrutturaDatiMemorizzaTestata.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")
            StrutturaDatiMemorizzaTestata.Agente = RigheDati.Current("AGENTE")
            StrutturaDatiMemorizzaTestata.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")
            StrutturaDatiMemorizzaTestata.Negozio = RigheDati.Current("NEGOZIO")
            StrutturaDatiMemorizzaTestata.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")
            StrutturaDatiMemorizzaTestata.Promozione = RigheDati.Current("PROMOZIONE")
            StrutturaDatiMemorizzaTestata.DistintaBase = RigheDati.Current("DISTINTABASE")
            StrutturaDatiMemorizzaTestata.Coupon = RigheDati.Current("COUPON")
            StrutturaDatiMemorizzaTestata.Commessa = RigheDati.Current("COMMESSA")
            StrutturaDatiMemorizzaTestata.GruppoImballi = RigheDati.Current("GRUPPOIMBALLI")
            StrutturaDatiMemorizzaTestata.Omaggio = RigheDati.Current("OMAGGIO")
            StrutturaDatiMemorizzaTestata.UMVendita = RigheDati.Current("UMVEN")
            StrutturaDatiMemorizzaTestata.QuantitaVendita = RigheDati.Current("QTAVEN")
            StrutturaDatiMemorizzaTestata.PrezzoVendita = RigheDati.Current("PRZVEN")

            If Not ArrayNote Is Nothing Then
                ' ArrayList.Clone is a shallow copy. Adding or removing notes in the caller's list
                ' later does not change this row, but the note objects themselves are shared. When
                ' ArrayNote is Nothing, ListaNote keeps its default.
                StrutturaDatiMemorizzaTestata.ListaNote = ArrayNote.Clone
            End If

            StrutturaDatiMemorizzaTestata.ProporzionaValoreSuFatt = RigheDati.Current("PROPORZIONAVALORESUFATT")

            'Vado a prendere il listino e il prezzo appena calcolato
            StrutturaDatiMemorizzaTestata.ChiaveListino = RigheDati.Current("CHIAVELISTINO")
            ' Copies the price list key and the net list price stored with the row.
            StrutturaDatiMemorizzaTestata.PrezzoNettoListino = RigheDati.Current("PRZNETTOLISTINO")

            Return StrutturaDatiMemorizzaTestata

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must check for Nothing, since any conversion error on a single column
            ' discards the whole row.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Self-contained read: opens a connection without a transaction and delegates to the overload
    ''' that takes a connection and a transaction. Returns the resulting list, or Nothing if
    ''' anything fails, after closing the connection in either case.
    ''' </summary>
    Public Function RecuperaRigheOrdineVenditeInTransito(ByVal Cliente As String, ByVal CausaleVendita As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota, ByVal ChiaveListino As Integer, _
                                                            Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Dim DBCicloAttivoAccess As New System.Data.Odbc.OdbcConnection

        Try

            DBCicloAttivoAccess.ConnectionString = Login.DBAziendaString
            DBCicloAttivoAccess.Open()
            ' No transaction is started for this read, so Nothing is passed as the transaction
            ' argument.
            Dim DBCicloAttivoTrans As Odbc.OdbcTransaction = Nothing

            ' All filters and note options are passed through unchanged to the overload that does
            ' the query.
            Dim ArrayRitorno As ArrayList = RecuperaRigheOrdineVenditeInTransito(DBCicloAttivoAccess, DBCicloAttivoTrans, Cliente, CausaleVendita, RecuperaNote, ModalitaRestituzioneNote, ChiaveListino, FiltroTipoRiga)

            DBCicloAttivoAccess.Close() 'chiudo la connessione al database

            Return ArrayRitorno

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBCicloAttivoAccess.State = ConnectionState.Closed Then
                DBCicloAttivoAccess.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Uses an open connection owned by the caller and runs without a transaction. The optional
    ''' parameters default to no notes, HTML note format, ChiaveListino 0 and no TIPORIGA filter.
    ''' The caller keeps responsibility for closing the connection.
    ''' </summary>
    Public Function RecuperaRigheOrdineVenditeInTransito(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByVal Cliente As String, ByVal CausaleVendita As String, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRestituzioneNote As PWKernel.FunzioniCommenti.ModalitaRestituzioneNota = PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal ChiaveListino As Integer = 0, _
                                                            Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try

            Return RecuperaRigheOrdineVenditeInTransito(DBdata, Nothing, Cliente, CausaleVendita, RecuperaNote, ModalitaRestituzioneNote, ChiaveListino, FiltroTipoRiga)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
#End Region

#Region "Ordini - Gestione blocco record testata ordini vendita"
    ''' <summary>
    ''' Self-contained lock of an order header: opens a connection and transaction, locks through
    ''' the overload below, and commits. It returns True only when the lock step succeeded and the
    ''' commit ran.
    ''' </summary>
    Public Function BloccaRecordOrdineVendita(ByVal ChiaveOrdine As Integer) As Boolean
        Dim DBCicloAttivoTrans As Odbc.OdbcTransaction = Nothing
        Dim DBCicloAttivoAccess As New System.Data.Odbc.OdbcConnection

        Try

            DBCicloAttivoAccess.ConnectionString = Login.DBAziendaString
            DBCicloAttivoAccess.Open()

            DBCicloAttivoTrans = DBCicloAttivoAccess.BeginTransaction()

            'Imposto la modalità dentro in un metodo a cui passo le strutture account già aperte
            If Not BloccaRecordOrdineVendita(DBCicloAttivoAccess, DBCicloAttivoTrans, ChiaveOrdine) Then
                ' The inner call reports failure by returning False, so this exception is raised
                ' to reach the Catch that rolls back and returns False.
                Throw New Exception("er_BloccaRecordOrdineVendita")
            End If

            ' Committing keeps the lock after this connection closes, so the lock outlives this
            ' call until an explicit unlock.
            DBCicloAttivoTrans.Commit()  'lo sblocco del record avviene nello stesso metodo che blocca/imposta la modalità

            DBCicloAttivoAccess.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If Not DBCicloAttivoTrans Is Nothing Then
                DBCicloAttivoTrans.Rollback()
            End If

            Return False
        Finally
            If Not DBCicloAttivoAccess.State = ConnectionState.Closed Then
                DBCicloAttivoAccess.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Locks the dt_ordven_head row with the given CHIAVE inside the caller's transaction. If the
    ''' row is already locked, by this session or any other, nothing is written and True is
    ''' returned. A lock is attempted only when none exists.
    ''' </summary>
    Public Function BloccaRecordOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer) As Boolean
        Try

            Dim sWhere As New System.Collections.Specialized.StringCollection
            ' ChiaveOrdine is an Integer, so it is concatenated without quotes.
            sWhere.Add("CHIAVE=" & ChiaveOrdine)

            Dim RecordLock As TelnoVan.TelnoVan.RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, sWhere, "dt_ordven_head", True) 'è in lock il record?
            If Not RecordLock.isLock Then
                ' A failed lock is turned into an exception so that the single Catch logs it and
                ' returns False.
                Dim intResult As Boolean = Utility.DBRecordLock(DBdata, DBdataTran, "dt_ordven_head", sWhere, True)
                If Not intResult Then
                    Throw New Exception("er_BloccaRecord")
                End If
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Self-contained unlock of order headers: opens a connection and transaction, delegates to the
    ''' overload below, and commits only if it succeeded. Otherwise it rolls back and returns False.
    ''' SessionID, Nothing by default, is forwarded unchanged.
    ''' </summary>
    Public Function SbloccaRecordOrdineVendita(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean
        Dim DBCicloAttivoTrans As Odbc.OdbcTransaction = Nothing
        Dim DBCicloAttivoAccess As New System.Data.Odbc.OdbcConnection

        Try

            DBCicloAttivoAccess.ConnectionString = Login.DBAziendaString
            DBCicloAttivoAccess.Open()

            DBCicloAttivoTrans = DBCicloAttivoAccess.BeginTransaction()

            'Imposto la modalità dentro in un metodo a cui passo le strutture account già aperte
            If Not SbloccaRecordOrdineVendita(DBCicloAttivoAccess, DBCicloAttivoTrans, SbloccaInteroLogin, SessionID) Then
                ' Raised so that a False result from the inner call takes the rollback path.
                Throw New Exception("er_SbloccaRecordOrdineVendita")
            End If
            DBCicloAttivoTrans.Commit()  'lo sblocco del record avviene nello stesso metodo che blocca/imposta la modalità

            DBCicloAttivoAccess.Close()
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If Not DBCicloAttivoTrans Is Nothing Then
                DBCicloAttivoTrans.Rollback()
            End If

            Return False
        Finally
            If Not DBCicloAttivoAccess.State = ConnectionState.Closed Then
                DBCicloAttivoAccess.Close()
            End If
        End Try

    End Function
    ''' <summary>
    ''' Delegates to Utility.UnLockDBRecord for dt_ordven_head, inside the caller's transaction.
    ''' SbloccaInteroLogin and SessionID are passed through as they are; their meaning is decided by
    ''' that utility. The error text includes the table and the session id. With SessionID Nothing
    ''' the text ends after the table name.
    ''' </summary>
    Public Function SbloccaRecordOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, _
                                                ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = Nothing) As Boolean
        Try
            Dim Tabella As String = "dt_ordven_head"
            If Not Utility.UnLockDBRecord(DBdata, DBdataTran, Tabella, SbloccaInteroLogin, SessionID) Then
                Throw New Exception("er_Unlock_" & Tabella & "_" & SessionID)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Ordini - Gestione modalità testata ordini vendita"
    ''' <summary>
    ''' Self-contained form of the header mode decision. It follows the same open, begin, delegate,
    ''' commit and close sequence as the in-transit version. Any exception rolls back and returns
    ''' Visualizza. RecordLock is filled by the inner overload.
    ''' </summary>
    Public Function ImpostaModalitaOrdineVendita(ByVal ChiaveOrdine As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As FunzioniOrdiniVendita.ModalitaOrdineVendita

        Dim DBCicloAttivoTrans As Odbc.OdbcTransaction = Nothing
        Dim DBCicloAttivoAccess As New System.Data.Odbc.OdbcConnection

        Try

            DBCicloAttivoAccess.ConnectionString = Login.DBAziendaString
            DBCicloAttivoAccess.Open()

            DBCicloAttivoTrans = DBCicloAttivoAccess.BeginTransaction()

            'Imposto la modalità dentro in un metodo a cui passo le strutture account già aperte
            Dim intReturnImposta As ModalitaOrdineVendita = ImpostaModalitaOrdineVendita(DBCicloAttivoAccess, DBCicloAttivoTrans, ChiaveOrdine, RecordLock, ModalitaDaImpostare)
            ' The inner overload swallows its own errors, so this commit also runs after a failed
            ' decision and keeps any lock or unlock it managed to write.
            DBCicloAttivoTrans.Commit() 'lo sblocco del record avviene nello stesso metodo che blocca/imposta la modalità

            DBCicloAttivoAccess.Close()

            Return intReturnImposta
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            If Not DBCicloAttivoTrans Is Nothing Then
                DBCicloAttivoTrans.Rollback()
            End If

            Return ModalitaOrdineVendita.Visualizza
        Finally
            ' Closes the connection on the exception path. The success path has already closed it.
            If Not DBCicloAttivoAccess.State = ConnectionState.Closed Then
                DBCicloAttivoAccess.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same decision table as the in-transit version, but keyed on CHIAVE in dt_ordven_head. Own
    ''' lock plus "visualizza" unlocks and returns Visualizza. Own lock otherwise returns Modifica.
    ''' A lock held by another session returns Visualizza. No lock plus "modifica" locks and returns
    ''' Modifica. Every other case returns Visualizza.
    ''' </summary>
    Public Function ImpostaModalitaOrdineVendita(ByRef DBdata As System.Data.Odbc.OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByRef RecordLock As TelnoVan.TelnoVan.RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As FunzioniOrdiniVendita.ModalitaOrdineVendita
        Try
            'imposta la modalità dentro in base a modalità richiesta dal chiamante e modalità IsRecordLock
            Dim ReturnMod As ModalitaOrdineVendita = Nothing

            Dim sWhere As New System.Collections.Specialized.StringCollection
            ' The order key is numeric and goes into the condition unquoted.
            sWhere.Add("CHIAVE=" & ChiaveOrdine)
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, sWhere, "dt_ordven_head", True)

            If RecordLock.isLock Then
                ' The lock owner must match the current session id exactly for edit mode to be
                ' kept.
                If RecordLock.UserCode = Login.SessionID Then
                    'il record è in lock da parte dell'utente loggato
                    If ModalitaDaImpostare.ToLower() = "visualizza" Then
                        'la modalità di visualizzazione è richiesta esplicitamente dal chiamante
                        'provo a togliere il lock alla risorsa
                        If SbloccaRecordOrdineVendita(DBdata, DBdataTran, False) Then
                            'sono riuscito a togliere il lock alla risorsa
                            ReturnMod = ModalitaOrdineVendita.Visualizza
                        Else
                            'non sono riuscito a togliere il lock alla risorsa, lo lascio in modifica
                            ReturnMod = ModalitaOrdineVendita.Modifica
                        End If
                    Else
                        'la modalità non è richiesta esplicitamente dal chiamante ed impostata a visualizza
                        'quindi la tengo in modifica
                        ReturnMod = ModalitaOrdineVendita.Modifica
                    End If
                Else
                    'il record è in lock da parte di un utente diverso dall'utente loggato, posso solo visualizzarlo
                    ReturnMod = ModalitaOrdineVendita.Visualizza
                End If
            Else
                'Il record non è in lock
                If ModalitaDaImpostare.ToLower() = "modifica" Then
                    ' BloccaRecordOrdineVendita also returns True when the row turns out to be
                    ' locked already. On this path the row was just checked and found unlocked in
                    ' the same transaction.
                    If BloccaRecordOrdineVendita(DBdata, DBdataTran, ChiaveOrdine) Then
                        ReturnMod = ModalitaOrdineVendita.Modifica
                    Else
                        'il record non lo posso mettere in lock, quindi lo visualizzo
                        ReturnMod = ModalitaOrdineVendita.Visualizza
                    End If
                Else
                    'Se la modalità da restituire non è modifica tengo in visualizza
                    ReturnMod = ModalitaOrdineVendita.Visualizza
                End If
            End If

            Return ReturnMod

        Catch ex As Exception
            ' Any exception ends in view mode, so the caller never enters edit mode without a
            ' confirmed lock decision.
            Utility.LogRecord(ex, Login.Utente)
            Return ModalitaOrdineVendita.Visualizza
        End Try

    End Function
#End Region

End Class
