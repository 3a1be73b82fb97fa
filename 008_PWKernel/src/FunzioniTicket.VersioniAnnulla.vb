' Releases, cancels, restyles and reschedules tickets in dt_ticket and activities in
' dt_ticket_att, and walks the chains that link tickets to their origins and versions. Most
' operations come in two overloads: a public one opens its own ODBC connection from
' Login.DBAziendaString, usually begins a transaction, calls the overload that takes the
' connection and transaction, then commits or rolls back. The inner overloads log through
' Utility.LogRecord and return a failure value (False, Nothing or an error string) instead of
' throwing, so a caller can compose several of them inside one transaction. Release and graphic
' changes cascade recursively to derived tickets, while the lookups follow TicketOrigine or
' KTicketOrigineCopia links. When UsaDittaNuovo is set, every query built here also matches rows
' of the current company (Login.Azienda) or rows with a blank company.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan


Partial Public Class FunzioniTicket


#Region " DEFINIZIONE TICKET/ATTIVITÙ "

#Region " RILASCIO TICKET "
    ''' <summary>
    ''' Runs the whole release in one transaction, so a failure anywhere in the cascade over derived
    ''' tickets rolls back every status change already made. Returns True only after the commit, and
    ''' False after logging otherwise.
    ''' </summary>
    Public Function RilasciaTicket(ByVal Chiave As Integer) As Boolean


        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction


            ' The inner overload signals failure with False rather than an exception, so it is
            ' turned into one here to reach the rollback path.
            If Not RilasciaTicket(DBdata, DBdataTran, Chiave) Then Throw New Exception("er_RilasciaTicket_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()
            Return True

        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' only attempted when a transaction actually exists.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' A State of 0 is ConnectionState.Closed; the Finally closes a connection that an
            ' exception left open.
            If Not DBdata.State = 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Works inside the caller's connection and transaction and never commits. It loads the ticket,
    ''' moves it to the Nuovo state configured for its Argomento and Tipo, then releases each
    ''' derived ticket the same way.
    ''' </summary>
    Public Function RilasciaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            Dim ticket As Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)

            ' A loaded ticket whose Chiave is zero or less is treated as not found.
            If ticket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            Dim UtentiCoinvolti As String = ticket.UtentiCoinvolti
            If Array.IndexOf(UtentiCoinvolti.Split(","c), Login.Utente) < 0 Then
                UtentiCoinvolti &= "," & Login.Utente
            End If

            ' Closed tickets keep their state; only tickets that are not closed are reset. A
            ' CambiaStatoTicket result of zero or less counts as failure.
            If Not ticket.StatoTicket.StatoBase = StatoBaseTicket.Chiuso Then
                If CambiaStatoTicket(DBdata, DBdataTran, ticket.Chiave, StatiDefTicket(ticket.Argomento, ticket.Tipo).Nuovo, 0, ticket.TipoAvanzamento, Nothing, False, Nothing, Nothing) <= 0 Then Throw New Exception("er_CambiaStatoTicket_" & ticket.Chiave)
            End If

            ' Recursing with the same connection and transaction releases the whole subtree
            ' atomically. Entries with a Chiave of zero or less are skipped rather than treated as
            ' errors.
            Dim ListaTicketDerivati As List(Of Ticket) = RecuperaListaTicketDerivati(DBdata, DBdataTran, ticket.Chiave, False, False)
            For Each ticketDerivato As Ticket In ListaTicketDerivati
                If ticketDerivato.Chiave > 0 Then
                    If Not RilasciaTicket(DBdata, DBdataTran, ticketDerivato.Chiave) Then Throw New Exception("er_RilasciaTicket_" & ticketDerivato.Chiave)
                End If
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Opens its own connection without a transaction and returns the root of the origin hierarchy,
    ''' or Nothing after logging a failure.
    ''' </summary>
    Public Function RecuperaTicketPadreOrigine(ByVal Chiave As Integer) As Ticket 'Facendo riferimento alla gerarchia dei tickets


        Dim DBdata As New OdbcConnection(Login.DBAziendaString)

        Try
            DBdata.Open()

            Dim DBdataTran As OdbcTransaction = Nothing

            Dim ticketResult As Ticket = RecuperaTicketPadreOrigine(DBdata, DBdataTran, Chiave)

            DBdata.Close()
            Return ticketResult

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Lets a caller that already owns an open connection do the lookup without a transaction.
    ''' </summary>
    Public Function RecuperaTicketPadreOrigine(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Ticket 'Facendo riferimento alla gerarchia dei tickets

        Try

            Return RecuperaTicketPadreOrigine(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Climbs TicketOrigine links recursively until it reaches a ticket whose TicketOrigine is not
    ''' positive, and returns that ticket. For example, ticket 30 with TicketOrigine 20, and ticket
    ''' 20 with TicketOrigine 0, gives ticket 20. If any level fails, that level returns Nothing,
    ''' and Nothing is passed back up the chain.
    ''' </summary>
    Public Function RecuperaTicketPadreOrigine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Ticket 'Facendo riferimento alla gerarchia dei tickets

        Try

            Dim ticket As Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)

            If ticket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            If ticket.TicketOrigine > 0 Then
                ticket = RecuperaTicketPadreOrigine(DBdata, DBdataTran, ticket.TicketOrigine)
            End If

            Return ticket

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns 1 when the ticket and all its derived tickets were updated and committed, and -1
    ''' after a rollback. A result of 0 is never returned, because it is converted to an exception
    ''' first.
    ''' </summary>
    Public Function ModificaGraficaPersonalizzataTicket(ByVal Chiave As String,
                                                        ByVal CodColorePersonalizzato As Integer,
                                                        ByVal CodIconaArgomentoPersonalizzata As Integer,
                                                        ByVal CodIconaTipologiaPersonalizzata As Integer) As Integer


        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction


            ' The Boolean result of the inner overload is mapped to 1 or 0.
            Dim OperationResult As Integer = If(ModificaGraficaPersonalizzataTicket(DBdata, DBdataTran, Chiave, CodColorePersonalizzato, CodIconaArgomentoPersonalizzata, CodIconaTipologiaPersonalizzata), 1, 0)

            If Not OperationResult > 0 Then Throw New Exception("er_ModificaGraficaPersonalizzataTicket_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()
            Return OperationResult

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If Not DBdata.State = 0 Then
                DBdata.Close()
            End If
        End Try

    End Function


    ''' <summary>
    ''' Sets the custom colour and icon codes on one ticket, stamps the audit columns, then applies
    ''' the same codes recursively to every derived ticket, all within the caller's connection and
    ''' transaction.
    ''' </summary>
    Public Function ModificaGraficaPersonalizzataTicket(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction,
                                                        ByVal Chiave As String,
                                                        ByVal CodColorePersonalizzato As Integer,
                                                        ByVal CodIconaArgomentoPersonalizzata As Integer,
                                                        ByVal CodIconaTipologiaPersonalizzata As Integer) As Boolean


        Try

            'REQ-3128 - Aggiornamento dati PWData e PWUtente
            Dim sql = "UPDATE dt_ticket SET"

            'REQ-3128
            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            ' ODBC binds ? placeholders by position, so the parameters below must be added in the
            ' order PWUTENTE, PWPROGRAMMA, then DITTA, regardless of the names given to
            ' AddWithValue.
            sql &= " PWUTENTE=?,"
            sql &= " PWPROGRAMMA=?,"

            sql &= " CODCOLOREPERS= " & CodColorePersonalizzato & ","
            sql &= " CODICONAARGOMENTOPERS= " & CodIconaArgomentoPersonalizzata & ","
            sql &= " CODICONATIPOLOGIAPERS= " & CodIconaTipologiaPersonalizzata

            ' CInt throws on a non-numeric Chiave; the Catch turns that into a False result.
            sql &= " WHERE CHIAVE=" & CInt(Chiave)

            If UsaDittaNuovo Then
                sql &= " AND (DITTA=? OR DITTA='')"
            End If

            Dim CMDdataUpDate As OdbcCommand = Nothing

            ' Supports running with or without a transaction, depending on whether the caller
            ' passed one.
            If DBdataTran Is Nothing Then
                CMDdataUpDate = New OdbcCommand(sql, DBdata)
            Else
                CMDdataUpDate = New OdbcCommand(sql, DBdata, DBdataTran)
            End If

            CMDdataUpDate.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            CMDdataUpDate.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            If UsaDittaNuovo Then
                CMDdataUpDate.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If

            ' Exactly one row must change. No match (a missing key or a row of another company) or
            ' several matches make the whole operation fail.
            If CMDdataUpDate.ExecuteNonQuery() <> 1 Then Throw New Exception


            'Imposto la gestione grafica da parte della commessa originale a quella derivata
            Dim ListaTicketDerivati As List(Of Ticket) = RecuperaListaTicketDerivati(DBdata, DBdataTran, Chiave, False, False)

            For Each ticketDerivato As Ticket In ListaTicketDerivati
                If Not ModificaGraficaPersonalizzataTicket(DBdata, DBdataTran, ticketDerivato.Chiave, CodColorePersonalizzato, CodIconaArgomentoPersonalizzata, CodIconaTipologiaPersonalizzata) Then Throw New Exception("er_ModificaGraficaPersonalizzataTicket_" & ticketDerivato.Chiave)
            Next

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Wraps the date change in its own transaction. It returns True only after the commit, and
    ''' False after a rollback.
    ''' </summary>
    Public Function SpostaDataInizioGestione(ByVal ChiaveTicket As Integer, ByVal NewDataInizioGest As Integer) As Boolean


        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not SpostaDataInizioGestione(DBdata, DBdataTran, ChiaveTicket, NewDataInizioGest) Then Throw New Exception("er_SpostaDataInizioGestione")

            DBdataTran.Commit()
            DBdata.Close()


            Return True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If Not DBdata.State = 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Changes DATAINIZIOGEST of a single ticket and stamps the audit columns; derived tickets are
    ''' not touched. Unlike the graphic update, the company filter here also accepts rows with a
    ''' NULL DITTA.
    ''' </summary>
    Public Function SpostaDataInizioGestione(ByRef DBData As OdbcConnection,
                                             ByRef DBDataTran As OdbcTransaction,
                                             ByVal ChiaveTicket As Integer,
                                             ByVal NewDataInizioGest As Integer) As Boolean


        Try

            'REQ-3128 - Aggiornamento dati PWData e PWUtente
            Dim sql = "UPDATE dt_ticket SET"

            sql &= " PWDATA=CURRENT_TIMESTAMP,"
            sql &= " PWUTENTE=?,"
            sql &= " PWPROGRAMMA=?,"

            sql &= " DATAINIZIOGEST=" & NewDataInizioGest
            sql &= " WHERE CHIAVE = " & ChiaveTicket

            If UsaDittaNuovo Then
                sql &= " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            End If

            ' The command is always created with DBDataTran, so it joins the caller's transaction
            ' when there is one.
            Dim CMDdataUpDate As New OdbcCommand(sql, DBData, DBDataTran)

            CMDdataUpDate.Parameters.AddWithValue("PWUTENTE", If(Login.Utente, ""))
            CMDdataUpDate.Parameters.AddWithValue("PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))
            If UsaDittaNuovo Then
                CMDdataUpDate.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If

            ' Anything other than one updated row fails the call, which leaves the rollback to the
            ' owning transaction.
            If CMDdataUpDate.ExecuteNonQuery() <> 1 Then Throw New Exception("er_SpostaDataInizioGestione")

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region


#Region " ANNULLA TICKET "

    ''' <summary>
    ''' Returns "" on success and "er_annullaticket" on any failure. A non-empty result from the
    ''' inner overload is turned into an exception so that the transaction is rolled back.
    ''' </summary>
    Public Function AnnullaTicket(ByVal Chiave As Integer) As String


        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim esito As String = AnnullaTicket(DBdata, DBdataTran, Chiave)

            If esito <> "" Then Throw New Exception("er_AnnullaTicket_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()
            Return esito

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return "er_annullaticket"
        Finally
            If Not DBdata.State = 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Confirms the ticket exists, then uses Utility.SetFlag to set STATO to "A" on the dt_ticket
    ''' row matching the Where conditions. Success requires SetFlag to return exactly 1. Unlike the
    ''' release, derived tickets are not cancelled.
    ''' </summary>
    Public Function AnnullaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As String

        Try

            If RecuperaTicket(DBdata, DBdataTran, Chiave).Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            Dim Where As New Specialized.StringCollection()
            Where.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then
                ' The company value is embedded as a quoted literal here, whereas the update
                ' methods bind it as a parameter.
                Where.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If
            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ticket", "A", "STATO", Where) = 1 Then Throw New Exception("er_AnnullaTicket_" & Chiave)

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_annullaticket"
        End Try

    End Function

    ''' <summary>
    ''' Transactional wrapper for cancelling an activity. It returns "" on success and
    ''' "er_annullaattivita" after a rollback.
    ''' </summary>
    Public Function AnnullaAttivita(ByVal Chiave As Integer) As String

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim esito As String = AnnullaAttivita(DBdata, DBdataTran, Chiave)

            If esito <> "" Then Throw New Exception("er_AnnullaAttivita_" & Chiave)

            DBdataTran.Commit()
            DBdata.Close()
            Return esito

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return "er_annullaattivita"
        Finally
            If Not DBdata.State = 0 Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Same steps as ticket cancellation, applied to dt_ticket_att. The activity is loaded only to
    ''' check that it exists, so the HTML note mode does not affect the result.
    ''' </summary>
    Public Function AnnullaAttivita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef Chiave As Integer) As String

        Try

            If RecuperaAttivitaTicket(DBdata, DBdataTran, Chiave, FunzioniCommenti.ModalitaRestituzioneNota.Html).Chiave <= 0 Then
                Throw New Exception("er_RecuperaAttivitaTicket_" & Chiave)
            End If

            Dim Where As New Specialized.StringCollection()
            Where.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then
                Where.Add("(DITTA='" & Login.Azienda & "' OR DITTA='')")
            End If
            If Not Utility.SetFlag(DBdata, DBdataTran, "dt_ticket_att", "A", "STATO", Where) = 1 Then
                Throw New Exception("er_AnnullaAttivita_" & Chiave)
            End If

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_annullaattivita"
        End Try

    End Function

#End Region


#Region " GESTIONE VERSIONE TICKETS "


    ''' <summary>
    ''' Opens its own connection and returns the first version of the ticket's copy chain, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function RecuperaPrimaVersioneTicket(ByVal Chiave As Integer) As Ticket

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)

        Try
            DBdata.Open()

            Dim ticketResult As Ticket
            Dim DBdataTran As OdbcTransaction = Nothing

            ticketResult = RecuperaPrimaVersioneTicket(DBdata, DBdataTran, Chiave)

            DBdata.Close()
            Return ticketResult

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Lets a caller that already owns a connection do the lookup without a transaction.
    ''' </summary>
    Public Function RecuperaPrimaVersioneTicket(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Ticket

        Try

            Return RecuperaPrimaVersioneTicket(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Follows KTicketOrigineCopia links backward until it reaches a ticket that was not copied
    ''' from another; that ticket is version 1. For example, ticket 12 copied from 7, and 7 copied
    ''' from 3 (whose KTicketOrigineCopia is 0), gives ticket 3.
    ''' </summary>
    Public Function RecuperaPrimaVersioneTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Ticket

        Try

            Dim ticketRichiesto As Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)
            If ticketRichiesto.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            'Chiave Ticket Origine: ricordarsi che la Versione 1, è "l'originale", l'origine, il padre all'inizio.
            'Per cui la chiave Ticket di partenza per prendere suo "figlio" va recuperata così:

            Dim ticketOrigineCopia As Ticket = New Ticket

            ' The New Ticket assigned above is always replaced by one of these two branches.
            If ticketRichiesto.KTicketOrigineCopia > 0 Then
                ticketOrigineCopia = RecuperaPrimaVersioneTicket(DBdata, DBdataTran, ticketRichiesto.KTicketOrigineCopia)
            Else
                ticketOrigineCopia = ticketRichiesto
            End If

            Return ticketOrigineCopia

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection and returns the ticket copied from the given one, or Nothing on
    ''' failure.
    ''' </summary>
    Public Function RecuperaProssimaVersioneTicket(ByVal ChiaveTicketPartenza As Integer) As Ticket


        Dim DBdata As New OdbcConnection(Login.DBAziendaString)

        Try
            DBdata.Open()

            Dim ticketVersione1 As Ticket
            Dim DBdataTran As OdbcTransaction = Nothing

            ticketVersione1 = RecuperaProssimaVersioneTicket(DBdata, DBdataTran, ChiaveTicketPartenza)

            DBdata.Close()
            Return ticketVersione1

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try

    End Function

    Public Function RecuperaProssimaVersioneTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveTicketPartenza As Integer) As Ticket

        Try

            Return RecuperaProssimaVersioneTicket(DBdata, Nothing, ChiaveTicketPartenza)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Finds the version created from the given ticket by looking for rows whose
    ''' KTICKETORIGINECOPIA equals its key. If several rows match, the loop keeps the last one
    ''' enumerated. If none match, the freshly constructed Ticket is returned, and callers test its
    ''' Chiave to tell whether a next version exists.
    ''' </summary>
    Public Function RecuperaProssimaVersioneTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicketPartenza As Integer) As Ticket

        Try

            'Chiave Ticket Origine: ricordarsi che la Versione 1, è "l'originale", l'origine, il padre all'inizio.
            'Per cui la chiave Ticket è il suo "figlio"

            Dim ticketRichiesto As Ticket = RecuperaTicket(DBdata, DBdataTran, ChiaveTicketPartenza)
            If ticketRichiesto.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicketPartenza)

            Dim ticketVersioneSucc As Ticket
            ticketVersioneSucc = New Ticket

            Dim ListaStruttureTicket As ArrayList
            ListaStruttureTicket = New ArrayList

            Dim sql As String = "SELECT * FROM dt_ticket WHERE KTICKETORIGINECOPIA=" & ticketRichiesto.Chiave

            If UsaDittaNuovo Then
                sql &= " AND (DITTA='" & Login.Azienda & "' OR DITTA='')"
            End If

            ' Each row is turned into a Ticket by RiempiStrutturaTicket through the enumerator's
            ' current position, so the enumerator must be moved before it is read.
            Dim Enumeratore As IEnumerator(Of System.Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sql, Nothing)
            While Enumeratore.MoveNext()
                ticketVersioneSucc = RiempiStrutturaTicket(Enumeratore)
            End While

            Return ticketVersioneSucc

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The connection string is set inside the Try, so a problem with it is logged and Nothing is
    ''' returned.
    ''' </summary>
    Public Function RecuperaUltimaVersioneTicket(ByVal ChiaveTicketPartenza As Integer) As Ticket


        Dim DBdata As New OdbcConnection()

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim ticketUltimaVersione As Ticket
            Dim DBdataTran As OdbcTransaction = Nothing

            ticketUltimaVersione = RecuperaUltimaVersioneTicket(DBdata, DBdataTran, ChiaveTicketPartenza)

            DBdata.Close()
            Return ticketUltimaVersione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try

    End Function


    ''' <summary>
    ''' Lets a caller that already owns a connection do the lookup without a transaction.
    ''' </summary>
    Public Function RecuperaUltimaVersioneTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveTicketPartenza As Integer) As Ticket

        Try

            Return RecuperaUltimaVersioneTicket(DBdata, Nothing, ChiaveTicketPartenza)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Walks forward one version at a time by recursion, and stops when no next version has a
    ''' positive Chiave. For example, with the chain 3 → 7 → 12 and no row copied from 12, starting
    ''' at 3 or 7 gives ticket 12. If the next-version lookup returns Nothing, reading its Chiave
    ''' throws, and this level returns Nothing.
    ''' </summary>
    Public Function RecuperaUltimaVersioneTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Ticket

        Try

            Dim ticketPartenza As Ticket = RecuperaTicket(DBdata, DBdataTran, Chiave)
            If ticketPartenza.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & Chiave)

            Dim ticketUltimaVersione As Ticket = RecuperaProssimaVersioneTicket(DBdata, DBdataTran, ticketPartenza.Chiave)

            If ticketUltimaVersione.Chiave > 0 Then
                ticketUltimaVersione = RecuperaUltimaVersioneTicket(DBdata, DBdataTran, ticketUltimaVersione.Chiave)
            Else
                ticketUltimaVersione = ticketPartenza
            End If

            Return ticketUltimaVersione

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Any failure returns Nothing, which for a Date is Date.MinValue, so callers cannot tell a
    ''' failure apart from a ticket with no modification date.
    ''' </summary>
    Public Function RecuperaDtUtlimaModificaVersioneTicket(ByVal ChiaveTicketPartenza As Integer) As Date

        Dim DBdata As New OdbcConnection(Login.DBAziendaString)

        Try
            DBdata.Open()

            Dim dataUltimaMod As Date
            Dim DBdataTran As OdbcTransaction = Nothing

            dataUltimaMod = RecuperaDtUtlimaModificaVersioneTicket(DBdata, DBdataTran, ChiaveTicketPartenza)

            DBdata.Close()
            Return dataUltimaMod

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBdata.State = 0 Then DBdata.Close()
        End Try

    End Function


    Public Function RecuperaDtUtlimaModificaVersioneTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveTicketPartenza As Integer) As Date

        Try

            Return RecuperaDtUtlimaModificaVersioneTicket(DBdata, Nothing, ChiaveTicketPartenza)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reads the PWDATA audit stamp of one ticket. Despite the parameter name, it reads the ticket
    ''' with this exact key, not the latest version in its chain.
    ''' </summary>
    Public Function RecuperaDtUtlimaModificaVersioneTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer) As Date

        Try
            Dim dataUltimaMod As Date
            dataUltimaMod = Nothing

            Dim ListaStruttureTicket As ArrayList
            ListaStruttureTicket = New ArrayList

            Dim sql As String = "SELECT PWDATA FROM dt_ticket WHERE CHIAVE=" & ChiaveTicket

            If UsaDittaNuovo Then
                sql &= " AND (DITTA=? OR DITTA='')"
            End If

            ' Passing DBdataTran even when it is Nothing lets the same command serve transactional
            ' and plain callers.
            Dim cmdData As New OdbcCommand(sql, DBdata, DBdataTran)

            If UsaDittaNuovo Then
                cmdData.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            End If

            ' ExecuteScalar returns Nothing when no row matches, which converts to the default
            ' Date. A NULL PWDATA fails the conversion and is handled by the Catch.
            Dim dataTemp As Date = cmdData.ExecuteScalar

            ' Only a real date later than MinValue is kept; otherwise the result stays at the
            ' default Date.
            If dataTemp > Date.MinValue Then
                dataUltimaMod = dataTemp
            End If

            Return dataUltimaMod

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


#End Region


End Class
