' Handles approval decisions on permission requests stored in dt_giustif_rich, both when a manager
' decides directly and when the decision comes from a linked ticket.
' CambiaStatoApprovazioneRichiesta checks the outcome and loads the request. It asks
' CalcolaProssimaApprovazione whether this approval is final or must go to another responsible. It
' then writes the approval data, and either hands the outcome to the ticket or inserts the
' justification or reassigns the request. Most features come as overload chains: outer overloads
' open connections and own commit and rollback, while inner ones work on the caller's connections.
' Every function logs its exception and returns False or Nothing instead of throwing, so callers
' must test the result.
Option Explicit On
Option Strict On

Imports System.Web.UI.WebControls
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports PWKernel.FunzioniGenerale
Imports TelnoVan
Imports TelnoVan.Extensions
Imports Ionic.Zip
Imports System.Data.Odbc

Partial Public Class FunzioniHR

#Region "Approvazione"

    ''' <summary>
    ''' Permette di cambiare lo stato di approvazione di una richiesta permesso, legata o meno ad un ticket
    ''' </summary>
    Public Function CambiaStatoApprovazioneRichiesta(ByVal DBDataRead As OdbcConnection, ByVal DBData As OdbcConnection, ByVal DBDataTran As OdbcTransaction, ByVal DBSys As OdbcConnection, ByVal DBSysTran As OdbcTransaction, ByVal DBAuth As OdbcConnection, ByVal DBAuthTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Esito As Approvazione, ByVal Nota As String) As Boolean
        'APPROVAZIONE SU RICHIESTA CON TICKET
        'NB: qualsiasi variazione fatta qui per fase e stato deve essere fatta anche nella funzione AbilitaGestioneApprovazione per RICHIESTE
        Try

            ' Only an approve or reject outcome is accepted; any other value raises, is logged by
            ' the Catch and makes the function return False.
            If Esito <> Approvazione.Approvata AndAlso Esito <> Approvazione.NonApprovata Then Throw New Exception("er_EsitoNonValido")

            ' The request is read through the caller's data transaction, so it sees rows written
            ' earlier in that same transaction.
            Dim objRich As RichiestaPermesso = RecuperaRichiestaPermesso(DBData, DBDataTran, Chiave)
            ' A key of zero or below on the returned request means it was not found.
            If objRich.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiestaPermesso_" & Chiave)
            'Gestione del cambio approvazione
            Dim objNewApprov As NuovoLivelloApprovazione = CalcolaProssimaApprovazione(objRich, Login.Utente, FunzioniHR.TipoGiust.Assenze)
            ' Nothing means the next-level calculation failed and has already logged its own
            ' error.
            If objNewApprov Is Nothing Then Throw New Exception("er_ProssimoLivello_" & objRich.Chiave)
            ' Status, date and user are written on a rejection or a final approval. When the
            ' approval is forwarded to another responsible, these columns are left as they are, so
            ' the request still waits for the next approver.
            If Esito = Approvazione.NonApprovata OrElse objNewApprov.ContinuaApprovazione = True Then
                If Not AggiornaDatiApprovazioneRichiesta(DBData, DBDataTran, objRich.Chiave, Esito, Date.Now, Login.Utente) Then Throw New Exception("er_AggiornaDatiApprovazioneRichiesta_" & objRich.Chiave)
            End If

            ' A positive ticket key means the ticket workflow takes the outcome. No justification
            ' is inserted and no responsible is changed on this path.
            If objRich.ChiaveTicket > 0 Then
                Dim FT As New FunzioniTicket(Login, Nothing)
                'Gestione se la richiesta è legata ad un ticket
                'LANCIO gli eventi in base all'esito della richiesta legata al permesso
                Dim ParamGestioneTicket As Dictionary(Of String, String) = Utility.GetParameters("GestioneTicket", "", True)
                Dim ParamGestioneCespiti As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
                Dim Lingua As String = Login.Lingua
                ' A non-blank FORZALINGUAGESTIONE parameter replaces the login language when
                ' loading the event dictionary that is passed to the ticket.
                If ParamGestioneTicket.ContainsKey("FORZALINGUAGESTIONE") AndAlso (ParamGestioneTicket("FORZALINGUAGESTIONE") & "").Trim() <> "" Then Lingua = ParamGestioneTicket("FORZALINGUAGESTIONE")
                Dim dictEventi As Dictionary(Of String, String) = Utility.GetDictionary(Lingua, Login.RootPath & "\PWNET\Applications\GestioneTicket\Dictionary", "application")
                ' UsaDitta defaults to True and is overridden only by a non-empty USADITTA value.
                ' Text that Boolean.Parse cannot read raises, so the whole call returns False.
                Dim UsaDitta As Boolean = True
                If ParamGestioneCespiti.ContainsKey("USADITTA") Then
                    If ParamGestioneCespiti("USADITTA") <> "" Then UsaDitta = Boolean.Parse(ParamGestioneCespiti("USADITTA"))
                End If
                ' Maps the request outcome onto the ticket's own approval values. Because the
                ' outcome was checked at the start, one of the two branches below always sets it.
                Dim ApprovazioneTicket As FunzioniTicket.approvazioneProject = FunzioniTicket.approvazioneProject.inAttesa
                If Esito = Approvazione.Approvata Then
                    ApprovazioneTicket = FunzioniTicket.approvazioneProject.Approvato
                Else
                    If Esito = Approvazione.NonApprovata Then
                        ApprovazioneTicket = FunzioniTicket.approvazioneProject.NonApprovvato
                    End If
                End If
                ' The ticket change runs on the same data, system and auth transactions as the
                ' request update, so a failure here must be rolled back by the caller together
                ' with the earlier writes.
                If Not FT.CambiaStatoApprovazioneTicket(DBData, DBDataTran, DBSys, DBSysTran, DBAuth, DBAuthTran, objRich.ChiaveTicket, ApprovazioneTicket, UsaDitta, dictEventi, "", "", Nothing, Nothing, Nota) Then
                    Throw New Exception("er_CambiaStatoApprovazioneTicket_" & objRich.Chiave)
                End If
            Else
                'Gestione se la richiesta permesso non è legata ad un ticket
                If Esito = Approvazione.Approvata Then
                    'Inserimento del giustificativo
                    If objNewApprov.ContinuaApprovazione Then
                        ' A final approval without a ticket creates the justification from the
                        ' request. The extra read connection is passed separately from the write
                        ' transaction.
                        If Not InserisciGiustificativoDaRichiestaPermesso(DBDataRead, DBData, DBDataTran, objRich.Chiave) Then Throw New Exception("er_InserisciGiustificativoDaRichiestaPermesso_" & objRich.Chiave)
                    Else
                        ' An approval that is not final forwards the request by writing the next
                        ' responsible's employee code, as computed by CalcolaProssimaApprovazione.
                        If Not AggiornaResponsabileRichiesta(DBData, DBDataTran, objRich.Chiave, objNewApprov.NuovoResponsabile) Then Throw New Exception("er_AggiornaResponsabileRichiesta_" & objRich.Chiave)
                    End If
                End If
            End If

            ' True is set only after every step succeeded. Any earlier throw leaves partial writes
            ' on the caller's transactions for the caller to roll back.
            CambiaStatoApprovazioneRichiesta = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Self-contained entry point: opens two company-database connections, runs the work in a
    ''' transaction on the first and commits it here.
    ''' </summary>
    Public Function CambiaStatoApprovazioneRichiestaDaTicket(ByVal ChiaveTicket As Integer, ByVal Esito As FunzioniHR.Approvazione, ByVal DataApprovazione As Date, ByVal UtenteApprovazione As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataUpd As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            'Open Connection
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataUpd.ConnectionString = Login.DBAziendaString
            DBDataUpd.Open()

            DBDataTran = DBData.BeginTransaction

            ' The second connection goes into the read-connection slot of the innermost overload,
            ' and the transactional connection goes into the write slot.
            If Not CambiaStatoApprovazioneRichiestaDaTicket(DBDataUpd, DBData, DBDataTran, ChiaveTicket, Esito, DataApprovazione, UtenteApprovazione) Then Throw New Exception("er_CambiaStatoApprovazioneRichiestaDaTicket_" & ChiaveTicket)

            'Chiude la transazione
            DBDataTran.Commit()

            'Chiude la connessione
            DBData.Close()
            DBDataUpd.Close()
            CambiaStatoApprovazioneRichiestaDaTicket = True
            Exit Function
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Rolls back whatever the inner call wrote before failing, so a partly applied ticket
            ' decision is not kept.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            CambiaStatoApprovazioneRichiestaDaTicket = False
        Finally
            ' Closes whichever connections are still open after a success, an early exit or an
            ' exception.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
            If DBDataUpd.State <> ConnectionState.Closed Then DBDataUpd.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works inside the caller's connection and transaction and opens only its own read connection.
    ''' It never commits or rolls back; that stays with the caller.
    ''' </summary>
    Public Function CambiaStatoApprovazioneRichiestaDaTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal Esito As FunzioniHR.Approvazione, ByVal DataApprovazione As Date, ByVal UtenteApprovazione As String) As Boolean
        Dim DBDataUpd As New OdbcConnection

        Try
            'Open Connection
            DBDataUpd.ConnectionString = Login.DBAziendaString
            DBDataUpd.Open()

            ' The parameter order is read connection, write connection, transaction, matching the
            ' innermost overload.
            If Not CambiaStatoApprovazioneRichiestaDaTicket(DBDataUpd, DBData, DBDataTran, ChiaveTicket, Esito, DataApprovazione, UtenteApprovazione) Then Throw New Exception("er_CambiaStatoApprovazioneRichiestaDaTicket_" & ChiaveTicket)

            'Chiude la connessione
            DBDataUpd.Close()
            CambiaStatoApprovazioneRichiestaDaTicket = True
            Exit Function
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            CambiaStatoApprovazioneRichiestaDaTicket = False
        Finally
            If DBDataUpd.State <> ConnectionState.Closed Then DBDataUpd.Close()
        End Try
    End Function
    ''' <summary>
    ''' Innermost overload, applying a ticket decision to the linked permission request on the
    ''' caller's transaction.
    ''' </summary>
    Public Function CambiaStatoApprovazioneRichiestaDaTicket(ByRef DBDataRead As OdbcConnection, ByRef DBData As OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal Esito As FunzioniHR.Approvazione, ByVal DataApprovazione As Date, ByVal UtenteApprovazione As String) As Boolean
        Dim CnStorico As New OdbcConnection

        Try
            'Apre le connessioni al DB
            CnStorico.ConnectionString = Login.DBString
            CnStorico.Open()

            ' Same outcome check as the direct approval path; any value other than approve or
            ' reject returns False.
            If Esito <> Approvazione.Approvata AndAlso Esito <> Approvazione.NonApprovata Then Throw New Exception("er_EsitoNonValido")
            Dim stResult As TelnoVan.TelnoVan.stResult = ControllaPresenzaRichiestaPermessoDaChiaveTicket(DBData, DBDataTran, ChiaveTicket)
            If stResult = TelnoVan.TelnoVan.stResult.errore Then Throw New Exception("er_ControllaPresenzaRichiestaPermessoDaChiaveTicket_" & ChiaveTicket)
            ' An error from the lookup aborts. An "esiste" result reports success without loading
            ' or changing any request. Any other result goes on to load the request by ticket key.
            If stResult = TelnoVan.TelnoVan.stResult.esiste Then
                'Ometto la verifica
                Return True
            Else
                'Prelevo la richiesta
                Dim objRich As RichiestaPermesso = RecuperaRichiestaPermessoDaChiaveTicket(DBData, DBDataTran, ChiaveTicket)
                ' A request key of zero or below means no request could be loaded for this ticket.
                If objRich.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiestaPermessoDaChiaveTicket_" & ChiaveTicket)
                ' On approval the justification is inserted before the approval data is written,
                ' so a failed insert leaves the status unchanged. A rejection only writes the
                ' approval data.
                If Esito = Approvazione.Approvata Then
                    'Inserimento del giustificativo
                    If Not InserisciGiustificativoDaRichiestaPermesso(DBDataRead, DBData, DBDataTran, objRich.Chiave) Then Throw New Exception("er_InserisciGiustificativoDaRichiestaPermesso_" & objRich.Chiave)
                End If

                'Aggiorno i dati di approvazione
                If Not AggiornaDatiApprovazioneRichiesta(DBData, DBDataTran, objRich.Chiave, Esito, DataApprovazione, UtenteApprovazione) Then Throw New Exception("er_AggiornaDatiApprovazioneRichiesta_" & objRich.Chiave)
            End If

            'Chiude la connessione
            CnStorico.Close()
            ' The approval date and user come from the ticket decision rather than the current
            ' time and login, unlike the direct approval path.
            CambiaStatoApprovazioneRichiestaDaTicket = True
            Exit Function
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            CambiaStatoApprovazioneRichiestaDaTicket = False
        Finally
            If CnStorico.State <> ConnectionState.Closed Then CnStorico.Close()

        End Try
    End Function

    ''' <summary>
    ''' Computes the next approval level for the request linked to a ticket. A Nothing DBData
    ''' selects the non-transactional lookups on DBDataRead; otherwise the lookups run on the
    ''' caller's data transaction.
    ''' </summary>
    Public Function CalcolaProssimaApprovazioneDaTicket(DBSys As OdbcConnection, DBSysTran As Odbc.OdbcTransaction, DBDataRead As OdbcConnection, DBData As OdbcConnection, DBDataTran As Odbc.OdbcTransaction, ChiaveTicket As Integer, ByVal UtenteApprovazione As String) As FunzioniHR.NuovoLivelloApprovazione
        'Calcola il nuovo livello approvativo per l'utente indicato in base alla richiesta permesso che qui viene trovata tramite chiave ticket
        'Modificata il 17/08/2020 gestisce la coppia datisys datiaz
        Try
            'APPROVAZIONE SU RICHIESTA CON TICKET
            Dim stResult As TelnoVan.TelnoVan.stResult = TelnoVan.TelnoVan.stResult.esiste
            ' Both lookup variants below follow the same switch, so the presence check and the
            ' load always read from the same connection.
            If DBData Is Nothing Then
                stResult = ControllaPresenzaRichiestaPermessoDaChiaveTicket(DBDataRead, ChiaveTicket)
            Else
                stResult = ControllaPresenzaRichiestaPermessoDaChiaveTicket(DBData, DBDataTran, ChiaveTicket)
            End If

            If stResult = TelnoVan.TelnoVan.stResult.errore Then Throw New Exception("er_ControllaPresenzaRichiestaPermessoDaChiaveTicket_" & ChiaveTicket)
            ' An "esiste" result skips the calculation and returns TrovataApprovazione False,
            ' which callers can tell apart from the Nothing returned on error.
            If stResult = TelnoVan.TelnoVan.stResult.esiste Then
                'Ometto il calcolo della prossima approvazione
                Return New NuovoLivelloApprovazione() With {
                    .TrovataApprovazione = False
                }
            Else
                'Prelevo la richiesta
                Dim objRich As New RichiestaPermesso()
                If DBData Is Nothing Then
                    objRich = RecuperaRichiestaPermessoDaChiaveTicket(DBDataRead, ChiaveTicket)
                Else
                    objRich = RecuperaRichiestaPermessoDaChiaveTicket(DBData, DBDataTran, ChiaveTicket)
                End If
                If objRich.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiestaPermessoDaChiaveTicket_" & ChiaveTicket)

                ' The calculation itself always reads employee data through DBDataRead, even when
                ' the request was loaded through DBData.
                Return CalcolaProssimaApprovazione(DBSys, DBSysTran, DBDataRead, objRich, UtenteApprovazione, FunzioniHR.TipoGiust.Assenze)
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals failure, and the exception has already been logged.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload: opens a read connection on the company database and delegates by
    ''' request key.
    ''' </summary>
    Public Function CalcolaProssimaApprovazione(ByVal Chiave As Integer, ByVal UtenteApprovazione As String, ByVal TipoApprovazione As TipoGiust) As FunzioniHR.NuovoLivelloApprovazione
        Dim DBDataRead As New OdbcConnection

        Try
            'Apre le connessioni al DB
            DBDataRead = New OdbcConnection With {.ConnectionString = Login.DBAziendaString}
            DBDataRead.Open()
            Dim objNewApprov As NuovoLivelloApprovazione = CalcolaProssimaApprovazione(DBDataRead, Chiave, UtenteApprovazione, TipoApprovazione)

            'Chiude la connessione
            DBDataRead.Close()
            Return objNewApprov
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection on Login.DBString with a transaction and passes it as the system
    ''' connection pair, then commits after the calculation.
    ''' </summary>
    Public Function CalcolaProssimaApprovazione(ByVal DBDataRead As OdbcConnection, ByVal Chiave As Integer, ByVal UtenteApprovazione As String, ByVal TipoApprovazione As TipoGiust) As FunzioniHR.NuovoLivelloApprovazione
        Dim CnStorico As New OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Apre le connessioni al DB
            CnStorico = New OdbcConnection With {.ConnectionString = Login.DBString}
            CnStorico.Open()
            DBDataTran = CnStorico.BeginTransaction

            Dim objRich As New RichiestaPermesso()
            ' A key of zero or below keeps an empty request, so the given approval type is used as
            ' is, for example for overtime approvals that have no request row.
            If Chiave > 0 Then
                objRich = RecuperaRichiestaPermesso(DBDataRead, Chiave)
                If objRich.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiestaPermesso_" & Chiave)
            End If
            ' The system connection and its transaction go into the DBSys slots of the core
            ' overload.
            Dim objNewApprov As NuovoLivelloApprovazione = CalcolaProssimaApprovazione(CnStorico, DBDataTran, DBDataRead, objRich, UtenteApprovazione, TipoApprovazione)

            'Chiude la transazione
            DBDataTran.Commit()

            'Chiude la connessione
            CnStorico.Close()
            Return objNewApprov
        Catch ex As Exception
            ' Rolls back the system-side transaction before logging, then returns Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CnStorico.State <> ConnectionState.Closed Then CnStorico.Close()
        End Try
    End Function

    ''' <summary>
    ''' Variant for a request already in memory: opens both the system and company connections, with
    ''' a transaction on the system one only.
    ''' </summary>
    Public Function CalcolaProssimaApprovazione(ByVal ObjRich As RichiestaPermesso, ByVal UtenteApprovazione As String, ByVal TipoApprovazione As TipoGiust) As FunzioniHR.NuovoLivelloApprovazione
        Dim CnStorico As New OdbcConnection
        Dim DBDataRead As New OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            'Open Connection
            CnStorico = New OdbcConnection With {.ConnectionString = Login.DBString}
            CnStorico.Open()

            DBDataRead = New OdbcConnection With {.ConnectionString = Login.DBAziendaString}
            DBDataRead.Open()
            ' The transaction begins only after both connections are open, so an open failure
            ' never leaves a transaction to roll back.
            DBDataTran = CnStorico.BeginTransaction

            Dim objNewApprov As NuovoLivelloApprovazione = CalcolaProssimaApprovazione(CnStorico, DBDataTran, DBDataRead, ObjRich, UtenteApprovazione, TipoApprovazione)

            'Chiude la transazione
            DBDataTran.Commit()

            'Chiude la connessione
            CnStorico.Close()
            DBDataRead.Close()
            Return objNewApprov
        Catch ex As Exception
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CnStorico.State <> ConnectionState.Closed Then CnStorico.Close()
            If DBDataRead.State <> ConnectionState.Closed Then DBDataRead.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's system connection and transaction as given and opens nothing itself; the
    ''' caller owns both commit and closing.
    ''' </summary>
    Public Function CalcolaProssimaApprovazione(DBSys As OdbcConnection, DBSysTran As Odbc.OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByVal Chiave As Integer, ByVal UtenteApprovazione As String, ByVal TipoApprovazione As TipoGiust) As NuovoLivelloApprovazione
        'VERSIONE NON TRAN PER INTEGRAZIONE TICKET
        Try
            'Prelevo la richiesta
            Dim objRich As New RichiestaPermesso()
            ' A key of zero or below skips loading, matching the key-based overload that opens its
            ' own connections.
            If Chiave > 0 Then
                objRich = RecuperaRichiestaPermesso(DBDataRead, Chiave)
                If objRich.Chiave <= 0 Then Throw New Exception("er_RecuperaRichiestaPermesso_" & Chiave)
            End If
            Dim objNewApprov As NuovoLivelloApprovazione = CalcolaProssimaApprovazione(DBSys, DBSysTran, DBDataRead, objRich, UtenteApprovazione, TipoApprovazione)

            Return objNewApprov
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Core rule of the workflow. It finds the employee linked to the approving user. If that
    ''' employee is set for second-level approval, it decides whether this approval is final or goes
    ''' to the employee's own first responsible. It also collects the users involved in the request.
    ''' </summary>
    Public Function CalcolaProssimaApprovazione(DBSys As OdbcConnection, DBSysTran As Odbc.OdbcTransaction, DBDataRead As OdbcConnection, ByVal ObjRichiesta As RichiestaPermesso, ByVal UtenteApprovazione As String, ByVal TipoApprovazione As TipoGiust) As NuovoLivelloApprovazione
        Try

            'Tipo di richiesta forzato ad assenze se l'approvazione arriva da una richiesta permesso
            If ObjRichiesta.Chiave > 0 Then TipoApprovazione = FunzioniHR.TipoGiust.Assenze

            ' Only absences and overtime are supported. For example, a request with key 5 passed
            ' as overtime is first forced to absences and passes this check.
            If TipoApprovazione <> TipoGiust.Assenze AndAlso TipoApprovazione <> TipoGiust.Straordinari Then
                Throw New Exception("er_TipoApprovazione_" & CInt(TipoApprovazione))
            End If

            'Prelevo l'utente PW legato al Codice
            Dim objFunzioniSelnovanWeb As New FunzioniPegasoWeb(Login)
            ' LISTAUTENTIHR is read as a comma-separated list of user codes and stays empty when
            ' the parameter is missing or blank.
            Dim ListaUtentiHR As String = ""
            Dim ParametriHR As Dictionary(Of String, String) = Utility.GetParameters("HR_GestDipendenti", "", True)
            If ParametriHR.ContainsKey("LISTAUTENTIHR") AndAlso (ParametriHR("LISTAUTENTIHR") & "").Trim <> "" Then
                ListaUtentiHR = (ParametriHR("LISTAUTENTIHR") & "").Trim
            End If

            ' Looks up the employee elements linked to the approving user. Nothing is an error; an
            ' empty list leaves no employee code, and only the first element is used when there
            ' are several.
            Dim objUtentiElemento As ArrayList = objFunzioniSelnovanWeb.RecuperaElementiLegatiAUtente(DBSys, DBSysTran, Login.Azienda, UtenteApprovazione, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
            If objUtentiElemento Is Nothing Then Throw New Exception("er_RecuperaElementiLegatiAUtente_" & UtenteApprovazione)
            Dim CodiceUtente As String = ""
            If objUtentiElemento.Count > 0 Then
                CodiceUtente = CStr(objUtentiElemento(0))
            End If

            Dim objDipendente As DatiHrDipendente
            ' Employee data is loaded only when the user is linked to an employee code, and a
            ' loaded record with a blank code is treated as an error.
            If (CodiceUtente & "").Trim <> "" Then
                'Prelevo il dipendente Actual legato all'utente PW se esiste
                objDipendente = PrelevaAnagraficaDatiHR(DBDataRead, CodiceUtente)
                If (objDipendente.Codice & "").Trim = "" Then Throw New Exception("er_PrelevaAnagraficaDatiHR_" & CodiceUtente)
            End If

            ' Defaults mean final approval with no new responsible. This applies when the approver
            ' has no employee or when that employee's approval mode for this type is not
            ' second-level.
            Dim ContinuaApprovazione As Boolean = True
            Dim ResponsabilePwUser As String = ""
            Dim RespDip As String = ""
            'Verifico il responsabile 2 se lo stato approvativo lo consente
            If objDipendente.Codice <> "" AndAlso
                ((TipoApprovazione = TipoGiust.Assenze AndAlso objDipendente.ApprovazionePermessi = FunzioniHR.PermessoApprovazione.SecondaApprovazione) OrElse
                (TipoApprovazione = TipoGiust.Straordinari AndAlso objDipendente.ApprovazioneStraordinari = FunzioniHR.PermessoApprovazione.SecondaApprovazione)) Then
                'Se il responsabile 2 è previsto e abilitato all'approvazione e la richiesta è Già stata approvata dal 1° responsabile allora verifico se sono l'utente dal login corrisponde al responsabile 2
                If ObjRichiesta.Chiave > 0 AndAlso ListaUtentiHR.Split(","c).Contains(Login.Utente) AndAlso objDipendente.Codice <> ObjRichiesta.Dipendente Then
                    'Se mi trovo sulla riga di un responsabile da approvare e l'utente di login è un utente selnovan, prevede l'abilitazione agli sviluppi e se la richiesta non è la propria allora prosegue l'ABILITAZIONE
                    ContinuaApprovazione = True
                Else
                    'Altrimenti Prosegue approvazione dove la cerca il responsabile1 del responsabile2 che, se non è il responsabile 2 stesso, prosegue la giro altrimenti esegue l'approvazione definitiva
                    ContinuaApprovazione = False
                    ' Asks for the first responsible of the approver's own employee, passing that
                    ' code both as the subject and as the reference employee.
                    RespDip = RecuperaPrimoResponsabilePerApprovazione(DBDataRead, objDipendente.Codice, objDipendente.Codice, TipoApprovazione)
                    ' A blank result means no responsible is configured, so the whole calculation
                    ' fails rather than treating the approval as final.
                    If (RespDip & "").Trim = "" Then Throw New Exception("er_RecuperaPrimoResponsabilePerApprovazione_" & objDipendente.Codice)
                    ' Example: approver employee E10 with first responsible E10 gives a final
                    ' approval. With first responsible E20 the approval is not final,
                    ' NuovoResponsabile is E20 and NuovoUtentePW becomes the user linked to E20.
                    If (RespDip & "").Trim = (objDipendente.Codice & "").Trim Then
                        'Il primo responsabile è anche il secondo responsabile quindi esegue l'approvazione definitiva poichè il responsabile2 si sta approvando
                        ContinuaApprovazione = True
                    Else
                        'Il primo responsabile calcolato non è il 2° responsabile quindi predispone la proposta al PRIMO RESPONSABILE che non è nemmeno l'utente di login
                        Dim objUtenteDipenResp As ArrayList = objFunzioniSelnovanWeb.RecuperaUtenteDaElementoCollegato(DBSys, DBSysTran, (RespDip & "").Trim, FunzioniPegasoWeb.TipoEleCollegato.Dipendente)
                        ' Nothing is an error. An empty list leaves NuovoUtentePW blank while
                        ' NuovoResponsabile still holds the employee code.
                        If objUtenteDipenResp Is Nothing Then Throw New Exception("er_RecuperaUtenteDaElementoCollegato_Dipendente_" & (RespDip & "").Trim)
                        ' Only the first linked user is taken when several users share the
                        ' responsible's employee element.
                        If objUtenteDipenResp.Count > 0 Then ResponsabilePwUser = CType(objUtenteDipenResp(0), FunzioniPegasoWeb.StrutturaUtente).Codice
                    End If
                End If
            End If


            'Calcolo degli utenti CANC
            Dim UtentiCoinvolti As List(Of String) = Nothing
            ' Involved users are calculated only for an existing request. A calculation without a
            ' request returns UtentiCoinvolti as Nothing.
            If ObjRichiesta.Chiave > 0 Then
                Dim objTran As Odbc.OdbcTransaction = Nothing
                ' Runs on DBDataRead with an empty transaction. RespDip is blank whenever the
                ' approval was not forwarded.
                UtentiCoinvolti = CalcolaResponsabiliCoinvoltiSuRichiesta(DBDataRead, objTran, ObjRichiesta.Dipendente, RespDip)
                ' Nothing from the responsible calculation aborts, so a returned level for an
                ' existing request always carries a list.
                If UtentiCoinvolti Is Nothing Then Throw New Exception("er_CalcolaResponsabiliCoinvoltiSuRichiesta_" & ObjRichiesta.Dipendente & "_" & RespDip)
            End If

            'Ritorna la struttura dell'approvazione su rich permesso
            Return New NuovoLivelloApprovazione() With {
                .TrovataApprovazione = True,
                .ChiaveRichiesta = ObjRichiesta.Chiave,
                .ContinuaApprovazione = ContinuaApprovazione,
                .NuovoResponsabile = RespDip,
                .NuovoUtentePW = ResponsabilePwUser,
                .UtentiCoinvolti = UtentiCoinvolti
            }
        Catch ex As Exception
            ' Any failure returns Nothing, never a partly filled level.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Standalone overload: opens a company connection with its own transaction and commits only
    ''' when exactly one row was updated.
    ''' </summary>
    Public Function AggiornaDatiApprovazioneRichiesta(ByVal Chiave As Integer, ByVal Esito As Approvazione, ByVal DataApprovazione As Date, ByVal UtenteApprovazione As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            'Open Connection
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AggiornaDatiApprovazioneRichiesta(DBData, DBDataTran, Chiave, Esito, DataApprovazione, UtenteApprovazione) Then Throw New Exception("er_AggiornaDatiApprovazioneRichiesta_" & Chiave)

            'Chiude la transazione
            DBDataTran.Commit()

            'Chiude la connessione
            DBData.Close()
            AggiornaDatiApprovazioneRichiesta = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rolls back after logging, so a failed update leaves the row untouched.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            AggiornaDatiApprovazioneRichiesta = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes status, date and approving user on one request row, and stamps the row's audit
    ''' columns with the login user and program.
    ''' </summary>
    Public Function AggiornaDatiApprovazioneRichiesta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Esito As Approvazione, ByVal DataApprovazione As Date, ByVal UtenteApprovazione As String) As Boolean
        Try
            ' The check is repeated here because this overload is also called directly, without
            ' the callers' checks.
            If Esito <> Approvazione.Approvata AndAlso Esito <> Approvazione.NonApprovata Then Throw New Exception("er_EsitoNonValido")

            ' Only the two audit values use ODBC placeholders. ODBC binds "?" by position, so the
            ' parameters added below must stay in the same order.
            Dim SQL As String = " UPDATE dt_giustif_rich SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = ?, PWPROGRAMMA = ?,"
            ' The outcome is stored as the integer value of the enumeration.
            SQL &= " STATOAPPROVAZIONE =" & CInt(Esito) & ","
            SQL &= " DATAAPPROVAZIONE ='" & DataApprovazione.ToSQLDateTime & "',"
            SQL &= " USERAPPROVAZIONE ='" & Utility.ValidateString(UtenteApprovazione) & "'"
            SQL &= " WHERE CHIAVE = " & Chiave

            Dim objCmdWr As New OdbcCommand(SQL, DBData, DBDataTran)
            ' A missing login user or program is written as an empty string rather than as a
            ' database null.
            objCmdWr.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            objCmdWr.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' Exactly one affected row is required. A missing key (0 rows) or a key matching
            ' several rows both fail, and the caller's transaction must then be rolled back.
            If objCmdWr.ExecuteNonQuery() <> 1 Then Throw New Exception("er_AggiornaDatiApprovazioneRichiesta_" & Chiave)

            AggiornaDatiApprovazioneRichiesta = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaDatiApprovazioneRichiesta = False
        End Try
    End Function

    ''' <summary>
    ''' Standalone overload that reassigns the responsible in its own transaction and commits only
    ''' on success.
    ''' </summary>
    Public Function AggiornaResponsabileRichiesta(ByVal Chiave As Integer, ByVal Responsabile As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            'Open Connection
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If Not AggiornaResponsabileRichiesta(DBData, DBDataTran, Chiave, Responsabile) Then Throw New Exception("er_AggiornaResponsabileRichiesta_" & Chiave)

            'Chiude la transazione
            DBDataTran.Commit()

            'Chiude la connessione
            DBData.Close()
            AggiornaResponsabileRichiesta = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rolls back after logging, then reports False to the caller.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            AggiornaResponsabileRichiesta = False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes the employee code of the next responsible into the RESPONSABILE column of the request
    ''' row.
    ''' </summary>
    Public Function AggiornaResponsabileRichiesta(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Responsabile As String) As Boolean
        Try
            ' The helper's result must be exactly 1 for the row selected by CHIAVE; any other
            ' value is treated as a failed reassignment.
            If Utility.SetFlag(DBData, DBDataTran, "dt_giustif_rich", Responsabile, "RESPONSABILE", New StringCollection From {"CHIAVE=" & Chiave}) <> 1 Then Throw New Exception("er_AggiornaResponsabileRichiesta_" & Chiave)

            AggiornaResponsabileRichiesta = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaResponsabileRichiesta = False
        End Try
    End Function


#End Region

End Class
