Imports System.Data.Odbc
Imports System.IO
Imports System.Web.HttpUtility
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniPegasoWeb
Imports TelnoVan.ListaModuli
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniTicket


#Region "Recupero Attività Ticket"


    ''' <summary>Recupera tutte le attività principali per uno specifico Ticket 
    ''' </summary>
    ''' <param name="DBdata">Connessione al DB da utilizzare </param>
    ''' <param name="DBdataTran">Transazione sul database (può essere NULL)</param>
    ''' <param name="ChiaveTicket">Chiave del Ticket da ricercare</param>
    ''' <returns></returns>
    Public Function RecuperaListaCambiStatoTicket(
                    ByRef DBdata As OdbcConnection,
                    ByRef DBdataTran As OdbcTransaction,
                    ByVal ChiaveTicket As Integer) _
                As List(Of AttivitaTicket)

        Try
            ' Returns only current root activities (no parent, empty or null STATO) that changed
            ' the ticket status; rows of TIPO 25 are kept even when the status did not change.
            ' Rows with null or empty DITTA are shared and match any company. Quotes in
            ' Login.Azienda are doubled so the literal stays closed, e.g. AB'C becomes 'AB''C'.
            ' Ascending DATA gives the changes in chronological order.
            Dim SQLString As String = "SELECT * FROM dt_ticket_att WHERE CHIAVETICKET=" & ChiaveTicket &
                                      " AND CHIAVEATTIVITAPADRE = 0 " &
                                      " AND (STATO='' OR STATO IS NULL) AND (STATOTICKETORIGINE <> STATOTICKET OR TIPO = " & 25 & ")" & If(Me.UsaDittaNuovo, " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "')", "") &
                                      " ORDER BY DATA ASC"
            ' DBdataTran may be Nothing, in which case the query runs outside any transaction.
            Dim DBDTReader = Me.Utility.GetIEnumerator(DBdata, DBdataTran, SQLString, Nothing)

            Dim RetAttivita As New List(Of AttivitaTicket)
            While DBDTReader.MoveNext()
                RetAttivita.Add(Me.RiempiStrutturaAttivitaTicket(DBDTReader))
            End While
            Return RetAttivita

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing means an error that has already been logged, while an empty list means the
            ' ticket has no status changes. Callers must tell the two apart.
            Return Nothing
        End Try

    End Function

    ''' <summary>Verifica la presenza di attività su uno specifico Ticket 
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave del Ticket da verificare</param>
    ''' <param name="SoloAttivitaPadre">Se = .T. verifica solo le attività padre altrimenti anche quelle figlio</param>
    ''' <param name="RecuperaObsolete">Se = .T. consider anche le righe di tabella logicamente modificate e non aggiornate</param>
    ''' <returns><para>TelnoVan.TelnoVan.stResult.Succes se una o più attività presenti</para>
    ''' <para>TelnoVan.TelnoVan.stResult.Fallito se non presenti</para>
    ''' <para>TelnoVan.TelnoVan.stResult.Errore in caso di errore durante la fase di elaborazione, ad es. problemi di DB</para></returns>
    Public Function ControllaPresenzaAttivitaTicket(
                    ByVal ChiaveTicket As Integer,
                    ByVal SoloAttivitaPadre As Boolean,
                    ByVal RecuperaObsolete As Boolean) _
                As stResult

        'Utilizzo della connessione base per l'accesso al DB
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)

        ' The inner overload catches its own exceptions and returns Errore, so this Catch mainly
        ' covers a failure to open the connection. Finally closes the connection on every path.
        Try

            'Apertura della connessione
            DBdata.Open()

            Dim RetStrut As stResult

            'Utilizzo della procedura che utilizza la transazione
            Dim DBdataTran As OdbcTransaction = Nothing
            RetStrut = ControllaPresenzaAttivitaTicket(DBdata, DBdataTran, ChiaveTicket, SoloAttivitaPadre, RecuperaObsolete)

            DBdata.Close()
            Return RetStrut

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        Finally
            'Chiusura della connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>Verifica la presenza di attività su uno specifico Ticket 
    ''' </summary>
    ''' <param name="DBdata">Connessione al DB da utilizzare</param>
    ''' <param name="ChiaveTicket">Chiave del Ticket da ricercare</param>
    ''' <param name="SoloAttivitaPadre">Se = .T. verifica solo le attività padre altrimenti anche quelle figlio</param>
    ''' <param name="RecuperaObsolete">Se = .T. consider anche le righe di tabella logicamente modificate e non aggiornate</param>
    ''' <returns><para>TelnoVan.TelnoVan.stResult.Succes se una o più attività presenti</para>
    '''<para>TelnoVan.TelnoVan.stResult.Fallito se non presenti</para>
    '''<para>TelnoVan.TelnoVan.stResult.Errore in caso di errore durante la fase di elaborazione, ad es. problemi di DB</para></returns>
    Public Function ControllaPresenzaAttivitaTicket(
                    ByRef DBdata As OdbcConnection,
                    ByVal ChiaveTicket As Integer,
                    ByVal SoloAttivitaPadre As Boolean,
                    ByVal RecuperaObsolete As Boolean) _
                As stResult

        ' The connection belongs to the caller and is neither opened nor closed here, so it must
        ' already be open.
        Try
            'Utilizzo della procedura che utilizza la transazione
            Dim DBdataTran As OdbcTransaction = Nothing
            Return ControllaPresenzaAttivitaTicket(DBdata, DBdataTran, ChiaveTicket, SoloAttivitaPadre, RecuperaObsolete)

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try

    End Function

    ''' <summary>Verifica la presenza di attività su uno specifico Ticket 
    ''' </summary>
    ''' <param name="DBdata">Connessione al DB da utilizzare</param>
    ''' <param name="DBdataTran">Transazione sul database (può essere NULL)</param>
    ''' <param name="ChiaveTicket">Chiave del Ticket da ricercare</param>
    ''' <param name="SoloAttivitaPadre">Se = .T. verifica solo le attività padre altrimenti anche quelle figlio</param>
    ''' <param name="RecuperaObsolete">Se = .T. consider anche le righe di tabella logicamente modificate e non aggiornate</param>
    ''' <returns><para>TelnoVan.TelnoVan.stResult.Succes se una o più attività presenti</para>
    ''' <para>TelnoVan.TelnoVan.stResult.Fallito se non presenti</para>
    ''' <para>TelnoVan.TelnoVan.stResult.Errore in caso di errore durante la fase di elaborazione, ad es. problemi di DB</para></returns> 
    Public Function ControllaPresenzaAttivitaTicket(
                    ByRef DBdata As OdbcConnection,
                    ByRef DBdataTran As OdbcTransaction,
                    ByVal ChiaveTicket As Integer,
                    ByVal SoloAttivitaPadre As Boolean,
                    ByVal RecuperaObsolete As Boolean) _
                As stResult

        Try

            ' COUNT always returns a row, so the scalar is normally a number. Concatenating with
            ' "" turns a null scalar into an empty string, which fails TryParse and gives Errore
            ' instead of an exception.
            Dim SQLString As String = "SELECT COALESCE(COUNT(*),0) FROM dt_ticket_att WHERE CHIAVETICKET=" & ChiaveTicket
            ' Root activities have CHIAVEATTIVITAPADRE = 0. Without this clause, child activities
            ' are counted too.
            If SoloAttivitaPadre Then
                SQLString &= " AND CHIAVEATTIVITAPADRE = 0 "
            End If
            ' Rows with a non-empty STATO are the logically modified ones. They count only when
            ' RecuperaObsolete is True.
            If Not RecuperaObsolete Then
                SQLString &= " AND (STATO='' OR STATO IS NULL)"
            End If
            If Me.UsaDittaNuovo Then
                SQLString = (SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "')")
            End If

            Dim DBCmd As New OdbcCommand(SQLString, DBdata, DBdataTran)
            Dim nAtt As Integer

            ' There are three outcomes: a count of 3 gives Succes, 0 gives Fallito, and a
            ' non-numeric result gives Errore.
            If Integer.TryParse((DBCmd.ExecuteScalar() & ""), nAtt) Then
                If nAtt > 0 Then
                    Return TelnoVan.TelnoVan.stResult.Succes
                Else
                    Return TelnoVan.TelnoVan.stResult.Fallito
                End If
            Else
                Return TelnoVan.TelnoVan.stResult.Errore
            End If

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return TelnoVan.TelnoVan.stResult.Errore
        End Try

    End Function

    ''' <summary>Funzione che recupera la lista di variazioni su un ticket, associate ad un attività, registrate in forma di attività nella tabella <para>
    '''dt_ticket_att</para></summary>
    '''<param name="ChiaveAttivita">Chiave dell'attività padre di cui recuperare le variazioni</param>
    ''' <param name="RecuperaObsolete">Selettore per recupero anche dei dati modificati ma rimasti nel passato</param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note: se lasciato il valore di default è quella in HTML
    ''' che prevede anche l'effettivo salvataggio della nota con tutti gli allegati sul filesystem.</param>
    <Obsolete("Utilizzare RecuperaListaVariazioniAttivitaTicket(ByRef DBdata As OdbcConnection, ChiaveAttivita As Integer, RecuperaObsolete As Boolean)", False)>
    Public Function RecuperaListaVariazioniAttivitaTicket(ByVal ChiaveAttivita As Integer, ByVal RecuperaObsolete As Boolean, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html, Optional VersoOrdimentoDataIns As String = "") As ArrayList
        'Utilizzo della connessione base per l'accesso al DB
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)

        Try
            'Apertura della connessione
            DBdata.Open()

            Dim DBarr As ArrayList
            'Utilizzo della procedura che utilizza la transazione
            Dim DBdataTran As OdbcTransaction = Nothing
            DBarr = RecuperaListaVariazioniAttivitaTicket(DBdata, DBdataTran, ChiaveAttivita, RecuperaObsolete, ModalitaRestituzione, VersoOrdimentoDataIns)

            DBdata.Close()
            Return DBarr

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'Chiusura della connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>Funzione che recupera la lista di variazioni su un ticket, associate ad un attività, registrate in forma di attività nella tabella <para>
    '''dt_ticket_att</para></summary>
    ''' <param name="DBdata">Connessione al database da utilizzare</param>
    '''<param name="ChiaveAttivita">Chiave dell'attività padre di cui recuperare le variazioni</param>
    ''' <param name="RecuperaObsolete">Selettore per recupero anche dei dati modificati ma rimasti nel passato</param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note: se lasciato il valore di default è quella in HTML
    ''' che prevede anche l'effettivo salvataggio della nota con tutti gli allegati sul filesystem.</param>
    Public Function RecuperaListaVariazioniAttivitaTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveAttivita As Integer, ByVal RecuperaObsolete As Boolean, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html, Optional VersoOrdimentoDataIns As String = "") As ArrayList

        Try
            'Utilizzo della procedura che utilizza la transazione
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaListaVariazioniAttivitaTicket(DBdata, DBdataTran, ChiaveAttivita, RecuperaObsolete, ModalitaRestituzione, VersoOrdimentoDataIns)

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>Funzione che recupera la lista di variazioni su un ticket, associate ad un attività, registrate in forma di attività nella tabella <para>
    '''dt_ticket_att</para></summary>
    ''' <param name="DBdata">Connessione al database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione sul database (opzionale)</param>
    '''<param name="ChiaveAttivita">Chiave dell'attività padre di cui recuperare le variazioni</param>
    ''' <param name="RecuperaObsolete">Selettore per recupero anche dei dati modificati ma rimasti nel passato</param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note: se lasciato il valore di default è quella in HTML
    ''' che prevede anche l'effettivo salvataggio della nota con tutti gli allegati sul filesystem.</param>
    Public Function RecuperaListaVariazioniAttivitaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAttivita As Integer, ByVal RecuperaObsolete As Boolean, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html, Optional VersoOrdimentoDataIns As String = "") As ArrayList

        Try
            ' Excluding CHIAVE = ChiaveAttivita keeps the parent itself out, even if its
            ' CHIAVEATTIVITAPADRE points to itself.
            Dim SQLString As String = "SELECT * FROM dt_ticket_att " &
                " WHERE " &
                "CHIAVE <> " & ChiaveAttivita &
                " AND CHIAVEATTIVITAPADRE = " & ChiaveAttivita

            If Not RecuperaObsolete Then
                SQLString &= " AND (STATO='' OR STATO IS NULL)"
            End If

            If Me.UsaDittaNuovo Then
                SQLString = (SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "')")
            End If

            ' Only the exact strings "ASC" and "DESC" reach the SQL. Empty, lowercase or any other
            ' text falls back to ascending, so "desc" sorts ascending.
            If String.IsNullOrEmpty(VersoOrdimentoDataIns) OrElse Not (VersoOrdimentoDataIns = "DESC" OrElse VersoOrdimentoDataIns = "ASC") Then
                SQLString = SQLString & " ORDER BY DATA ASC"
            Else
                SQLString = SQLString & " ORDER BY DATA " & VersoOrdimentoDataIns
            End If

            Dim DBcmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcmd = New OdbcCommand(SQLString, DBdata)
            Else
                DBcmd = New OdbcCommand(SQLString, DBdata, DBdataTran)
            End If
            ' Fill reads the whole result into a DataTable before any row is mapped, so no reader
            ' stays open during mapping.
            Dim DBAdp As New OdbcDataAdapter(DBcmd)
            Dim DBDt As New DataTable
            DBAdp.Fill(DBDt)

            Dim DBenum As IEnumerator = DBDt.Rows.GetEnumerator

            Dim Attivita As New AttivitaTicket
            Dim DBarr As New ArrayList
            ' An empty result gives an empty ArrayList, not Nothing.
            While DBenum.MoveNext = True
                Attivita = Me.RiempiStrutturaAttivitaTicket(DBenum)

                'Messa a disposizione della risposta del DB
                DBarr.Add(Attivita)
            End While
            Return DBarr

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals an error that has already been logged; an empty list means there are
            ' no variations.
            Return Nothing
        End Try

    End Function

    ''' <summary>Funzione che recupera l'attività che ha creato un riferimento per il ticket, registrata in forma di attività nella tabella <para>
    '''dt_ticket_att</para></summary>
    ''' <param name="ChiaveRiferimento">Chiave d paragone della ricerca. A seconda del valore di TipoRiferimento può indicare un Ticket, una richiesta o una offerta.</param>
    ''' <param name="TipoRiferimento">A seconda del valore di TipoRiferimento può indicare un Ticket, una richiesta o una offerta.</param>
    ''' <param name="TipoAttivita">Tipo attività coerente come indicato sotto:
    ''' <para>Se TipoRiferimento = Ticket può essere qualsiasi attività rivesta anche solo il ruolo di testata, quindi saranno ricercate anche le Attivita.Conversazione</para>
    ''' <para>Se TipoRiferimento = Richiesta o Offerta può essere solo Attivita.CreazioneDaRichiesta o Attivita.CreazioneDaOfferta.</para></param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note: se lasciato il valore di default è quella in HTML
    ''' che prevede anche l'effettivo salvataggio della nota con tutti gli allegati sul filesystem.</param>
    Public Function RecuperaAttivitaCreazioneRiferimentoTicket(ByVal ChiaveRiferimento As Integer, ByVal TipoRiferimento As TipoRiferimentoAttivita, ByVal TipoAttivita As TipoAttivita, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As AttivitaTicket
        'Utilizzo della connessione base per l'accesso al DB
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)

        Try
            'Apertura della connessione
            DBdata.Open()

            Dim RetAttivita As AttivitaTicket
            'Utilizzo della procedura che utilizza la transazione
            Dim DBdataTran As OdbcTransaction = Nothing
            RetAttivita = Me.RecuperaAttivitaCreazioneRiferimentoTicket(DBdata, DBdataTran, ChiaveRiferimento, TipoRiferimento, TipoAttivita, ModalitaRestituzione)

            DBdata.Close()
            Return RetAttivita

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'Chiusura della connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>Funzione che recupera l'attività che ha creato un riferimento per il ticket, registrata in forma di attività nella tabella <para>
    '''dt_ticket_att</para></summary>
    ''' <param name="DBdata">Connessione al database da utilizzare</param>
    ''' <param name="ChiaveRiferimento">Chiave d paragone della ricerca. A seconda del valore di TipoRiferimento può indicare un Ticket, una richiesta o una offerta.</param>
    ''' <param name="TipoRiferimento">A seconda del valore di TipoRiferimento può indicare un Ticket, una richiesta o una offerta.</param>
    ''' <param name="TipoAttivita">Tipo attività coerente come indicato sotto:
    ''' <para>Se TipoRiferimento = Ticket può essere qualsiasi attività rivesta anche solo il ruolo di testata, quindi saranno ricercate anche le Attivita.Conversazione</para>
    ''' <para>Se TipoRiferimento = Richiesta o Offerta può essere solo Attivita.CreazioneDaRichiesta o Attivita.CreazioneDaOfferta.</para></param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note: se lasciato il valore di default è quella in HTML
    ''' che prevede anche l'effettivo salvataggio della nota con tutti gli allegati sul filesystem.</param>
    Public Function RecuperaAttivitaCreazioneRiferimentoTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveRiferimento As Integer, ByVal TipoRiferimento As TipoRiferimentoAttivita, ByVal TipoAttivita As TipoAttivita, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As AttivitaTicket

        Try
            'Utilizzo della procedura che utilizza la transazione
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaAttivitaCreazioneRiferimentoTicket(DBdata, DBdataTran, ChiaveRiferimento, TipoRiferimento, TipoAttivita, ModalitaRestituzione)

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>Funzione che recupera l'attività che ha creato un riferimento per il ticket, registrata in forma di attività nella tabella <para>
    '''dt_ticket_att</para></summary>
    ''' <param name="DBdata">Connessione al database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione sul database (può essere NULL)</param>
    ''' <param name="ChiaveRiferimento">Chiave d paragone della ricerca. A seconda del valore di TipoRiferimento può indicare un Ticket, una richiesta o una offerta.</param>
    ''' <param name="TipoRiferimento">A seconda del valore di TipoRiferimento può indicare un Ticket, una richiesta o una offerta.</param>
    ''' <param name="TipoAttivita">Tipo attività coerente come indicato sotto:
    ''' <para>Se TipoRiferimento = Ticket può essere qualsiasi attività rivesta anche solo il ruolo di testata, quindi saranno ricercate anche le Attivita.Conversazione</para>
    ''' <para>Se TipoRiferimento = Richiesta o Offerta può essere solo Attivita.CreazioneDaRichiesta o Attivita.CreazioneDaOfferta.</para></param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note: se lasciato il valore di default è quella in HTML
    ''' che prevede anche l'effettivo salvataggio della nota con tutti gli allegati sul filesystem.</param>
    Public Function RecuperaAttivitaCreazioneRiferimentoTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiferimento As Integer, ByVal TipoRiferimento As TipoRiferimentoAttivita, ByVal TipoAttivita As TipoAttivita, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As AttivitaTicket

        Try
            ' There is no ORDER BY, so if several current rows match, the loop keeps the last one
            ' the database returns.
            Dim SQLString As String = "SELECT * FROM dt_ticket_att WHERE"
            SQLString &= " CHIAVETESTATARIFERIMENTO=" & ChiaveRiferimento
            SQLString &= " AND TIPORIFERIMENTO = " & CInt(TipoRiferimento)
            SQLString &= " AND TIPO = " & CInt(TipoAttivita)
            SQLString &= " AND (STATO='' OR STATO IS NULL)"
            If Me.UsaDittaNuovo Then
                SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "')"
            End If

            Dim DBDTReader = Me.Utility.GetIEnumerator(DBdata, DBdataTran, SQLString, Nothing)

            Dim Attivita As New AttivitaTicket
            ' With no match, the New AttivitaTicket above is returned instead of Nothing. Callers
            ' detect this through its Chiave.
            While DBDTReader.MoveNext()
                Attivita = Me.RiempiStrutturaAttivitaTicket(DBDTReader)
            End While
            Return Attivita

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>Funzione che recupera una singola attività registrata nella tabella <para>
    '''dt_ticket_att</para></summary>
    ''' <param name="ChiaveAttivita">Chiave dell'attività da recuperare</param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note</param>
    Public Function RecuperaAttivitaTicket(ByVal ChiaveAttivita As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As AttivitaTicket
        'Utilizzo della connessione base per l'accesso al DB
        Dim DBdata As New OdbcConnection

        Try
            'Apertura della connessione
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RetAttivita As AttivitaTicket
            'Utilizzo della procedura che utilizza la transazione
            Dim DBdataTran As OdbcTransaction = Nothing
            RetAttivita = Me.RecuperaAttivitaTicket(DBdata, DBdataTran, ChiaveAttivita, ModalitaRestituzione)

            DBdata.Close()
            Return RetAttivita

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            'Chiusura della connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>Funzione che recupera una singola attività registrata nella tabella <para>
    '''dt_ticket_att</para></summary>
    ''' <param name="DBdata">Connessione al database da utilizzare</param>
    ''' <param name="ChiaveAttivita">Chiave dell'attività da recuperare</param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note</param>
    Public Function RecuperaAttivitaTicket(ByRef DBdata As OdbcConnection, ByVal ChiaveAttivita As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As AttivitaTicket

        Try
            'Utilizzo della procedura che utilizza la transazione
            Dim DBdataTran As OdbcTransaction = Nothing
            Return RecuperaAttivitaTicket(DBdata, DBdataTran, ChiaveAttivita, ModalitaRestituzione)

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>Funzione che recupera una singola attività registrata nella tabella <para>
    '''dt_ticket_att</para></summary>
    ''' <param name="DBdata">Connessione al database da utilizzare</param>
    ''' <param name="DBdataTran">Transazione sul database (può essere NULL)</param>
    ''' <param name="ChiaveAttivita">Chiave dell'attività da recuperare</param>
    ''' <param name="ModalitaRestituzione">Modalità di restituzione delle note</param>
    Public Function RecuperaAttivitaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveAttivita As Integer, Optional ByVal ModalitaRestituzione As ModalitaRestituzioneNota = ModalitaRestituzioneNota.Html) As AttivitaTicket

        Try
            ' A key that exists but belongs to another company is filtered out and looks the same
            ' as a missing key.
            Dim SQLString As String = "SELECT * FROM dt_ticket_att WHERE CHIAVE=" & ChiaveAttivita
            If Me.UsaDittaNuovo Then
                SQLString = SQLString & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & (Login.Azienda & "").Replace("'", "''") & "')"
            End If

            Dim DBDTReader As IEnumerator = Me.Utility.GetIEnumerator(DBdata, DBdataTran, SQLString, Nothing)

            ' With no matching row, the empty New AttivitaTicket is returned rather than Nothing.
            ' InserisciAttivitaTicket checks Chiave <= 0 for this case.
            Dim Attivita As New AttivitaTicket
            While DBDTReader.MoveNext()
                Attivita = Me.RiempiStrutturaAttivitaTicket(DBDTReader)
            End While
            Return Attivita

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


#End Region

    ''' <summary>
    ''' aggiunge una attività all'archivio delle attività sul Ticket
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave del Ticket che ha subito l'attività</param>
    ''' <param name="Utente">Utente che effettua l'attività</param>
    ''' <param name="Data">Data in cui è effettuata l'attività</param>
    ''' <param name="Nota">Nota associata all'attività - Non deve contenere virgolette ' o doppie "</param>
    ''' <param name="Tipo">Tipo di attività svolta(TipoAttivita)</param>
    ''' <param name="UtenteAssegnatoOrigine">Utente originariamente assegnato all'attività</param>
    ''' <param name="UtenteAssegnato">Utente attualmente assegnato all'attività</param>
    ''' <param name="GruppoAssegnato">Codice del gruppo responsabile</param>
    ''' <param name="StatoTicketOrigine">Stato del Ticket alla creazione dell'attività</param>
    ''' <param name="StatoTicket">Stato del Ticket alla fine dell'attività: può coincidere con quello d'origine se l'attività non lo modifica</param>
    ''' <param name="Avanzamento">Percentuale di avanzamento alla fine dell'attività specificata</param>
    ''' <param name="Esito">Esito dell'attività, se applicabile all'attività specifica, in caso contrario verrà specificato Esito.NessunEsito</param>
    ''' <param name="TipoRiferimento">Tipo riferimento dell'attività (id delle tabelle a cui è collegata come ad esempio Richiesta, Offerta, ecc)
    ''' Se riferita al Ticket server impostare TipoRiferimentoAttivita.Assente e valore Chiave = 0</param>
    ''' <param name="ChiaveTestataRiferimento">Chiave della testata dell'attività (ad es. richiesta, offerta, ecc)</param>
    ''' <param name="ChiaveRigaRiferimento">Chiave della riga riferimento collegato all'attività specifica</param>
    ''' <param name="ChiaveAttivitaPadre">Chiave dell'attività per cui questa attività viene considerata figlia</param>
    ''' <param name="PrioritaOrigine">Priorita all'inizio dell'attività</param>
    ''' <param name="Priorita">Priorita alla fine dell'attività</param>
    ''' <param name="Approvazione">Stato di approvazione dell'attività</param>
    ''' <param name="Ticket">Se valorizzati questi parametri non sarà recuperata dal DB</param>
    ''' <returns> <para>Restituisce una ritorno intero valorizzato con la chiave inserita in caso di successo</para>
    ''' <para>Restituisce -1 in caso di errore</para></returns>
    Public Function InserisciAttivitaTicket(
            ByVal ChiaveTicket As Integer,
            ByVal Utente As String,
            ByVal Data As Date,
            ByVal Nota As String,
            ByVal Tipo As TipoAttivita,
            ByVal UtenteAssegnatoOrigine As String,
            ByVal UtenteAssegnato As String,
            ByVal GruppoAssegnato As String,
            ByVal StatoTicketOrigine As StatoPrj,
            ByVal StatoTicket As StatoPrj,
            ByVal Avanzamento As Integer,
            ByVal Esito As Esito,
            ByRef Language As Dictionary(Of String, String),
            ByVal TipoRiferimento As TipoRiferimentoAttivita,
            ByVal ChiaveTestataRiferimento As Integer,
            ByVal ChiaveRigaRiferimento As Integer,
            ByVal ChiaveAttivitaPadre As Integer,
            ByVal PrioritaOrigine As Priorita,
            ByVal Priorita As Priorita,
            Optional ByVal Approvazione As approvazioneProject = approvazioneProject.inAttesa,
            Optional ByVal Ticket As Ticket = Nothing) _
        As Integer
        'Utilizzo della connessione base per l'accesso al DB
        Dim DBdata As New OdbcConnection

        'Creazione della transazione (per inserimento)
        Dim DBtran As OdbcTransaction = Nothing
        Try
            'Inizalizzazione dati risultato
            Dim OutputParam As Integer

            'Impostazione della stringa di connessione esplicita per rendere 
            'chiara la tipologia di dati che si vuole ottenere (Azienda)
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            'Apertura della transazione
            DBtran = DBdata.BeginTransaction

            ' The inner overload catches its own errors and returns -1. The check below turns that
            ' -1 into an exception so the Catch can roll back.
            OutputParam = Me.InserisciAttivitaTicket(DBdata, DBtran, ChiaveTicket, Utente, Data, Nota, Tipo, UtenteAssegnatoOrigine, UtenteAssegnato, GruppoAssegnato, StatoTicketOrigine, StatoTicket, Avanzamento, Esito, Language, TipoRiferimento, ChiaveTestataRiferimento, ChiaveRigaRiferimento, ChiaveAttivitaPadre, PrioritaOrigine, Priorita, Approvazione, Ticket)

            'Lancia l'errore se necessario
            If OutputParam <= 0 Then Throw New Exception("er_InserisciAttivitaTicket")

            ' Committing here also commits the notification rows inserted through DBtran. Work the
            ' inner call does on its own connections is not part of this transaction.
            DBtran.Commit()

            DBdata.Close()
            Return OutputParam

        Catch ex As Exception
            'Problemi di DB
            If Not DBtran Is Nothing Then DBtran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' After the rollback, neither the activity nor the notifications written through
            ' DBtran remain.
            Return -1
        Finally
            'Chiusura della connessione
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try

    End Function

    ''' <summary>
    ''' aggiunge una attività all'archivio delle attività sul Ticket
    ''' </summary>
    ''' <param name="ChiaveTicket">Chiave del Ticket che ha subito l'attività</param>
    ''' <param name="Utente">Utente che effettua l'attività</param>
    ''' <param name="Data">Data in cui è effettuata l'attività</param>
    ''' <param name="Nota">Nota associata all'attività - Non deve contenere virgolette ' o doppie "</param>
    ''' <param name="Tipo">Tipo di attività svolta(TipoAttivita)</param>
    ''' <param name="UtenteAssegnatoOrigine">Utente originariamente assegnato all'attività</param>
    ''' <param name="UtenteAssegnato">Utente attualmente assegnato all'attività</param>
    ''' <param name="GruppoAssegnato">Codice del gruppo responsabile</param>
    ''' <param name="StatoTicketOrigine">Stato del Ticket alla creazione dell'attività</param>
    ''' <param name="StatoTicket">Stato del Ticket alla fine dell'attività: può coincidere con quello d'origine se l'attività non lo modifica</param>
    ''' <param name="Avanzamento">Percentuale di avanzamento alla fine dell'attività specificata</param>
    ''' <param name="Esito">Esito dell'attività, se applicabile all'attività specifica, in caso contrario verrà specificato Esito.NessunEsito</param>
    ''' <param name="TipoRiferimento">Tipo riferimento dell'attività (id delle tabelle a cui è collegata come ad esempio Richiesta, Offerta, ecc)
    ''' Se riferita al Ticket server impostare TipoRiferimentoAttivita.Assente e valore Chiave = 0</param>
    ''' <param name="ChiaveTestataRiferimento">Chiave della testata dell'attività (ad es. richiesta, offerta, ecc)</param>
    ''' <param name="ChiaveRigaRiferimento">Chiave della riga riferimento collegato all'attività specifica</param>
    ''' <param name="ChiaveAttivitaPadre">Chiave dell'attività per cui questa attività viene considerata figlia</param>
    ''' <param name="PrioritaOrigine">Priorita all'inizio dell'attività</param>
    ''' <param name="Priorita">Priorita alla fine dell'attività</param>
    ''' <param name="Approvazione">Stato di approvazione dell'attività</param>
    ''' <param name="Ticket">Se valorizzati questi parametri non sarà recuperata dal DB</param>
    ''' <returns> <para>Restituisce una ritorno intero valorizzato con la chiave inserita in caso di successo</para>
    ''' <para>Restituisce -1 in caso di errore</para></returns>
    Public Function InserisciAttivitaTicket(
            ByRef DBdata As OdbcConnection,
            ByRef DBdataTran As OdbcTransaction,
            ByVal ChiaveTicket As Integer,
            ByVal Utente As String,
            ByVal Data As Date,
            ByVal Nota As String,
            ByVal Tipo As TipoAttivita,
            ByVal UtenteAssegnatoOrigine As String,
            ByVal UtenteAssegnato As String,
            ByVal GruppoAssegnato As String,
            ByVal StatoTicketOrigine As StatoPrj,
            ByVal StatoTicket As StatoPrj,
            ByVal Avanzamento As Integer,
            ByVal Esito As Esito,
            ByRef Language As Dictionary(Of String, String),
            ByVal TipoRiferimento As TipoRiferimentoAttivita,
            ByVal ChiaveTestataRiferimento As Integer,
            ByVal ChiaveRigaRiferimento As Integer,
            ByVal ChiaveAttivitaPadre As Integer,
            ByVal PrioritaOrigine As Priorita,
            ByVal Priorita As Priorita,
            Optional ByVal Approvazione As approvazioneProject = approvazioneProject.inAttesa,
            Optional ByVal Ticket As Ticket = Nothing) _
        As Integer
        'Utilizzo della connessione base per l'accesso al DB
        Dim DBdataAzienda As New OdbcConnection
        ' There are two extra connections: DBdataAzienda on the company database for template
        ' lookup and notification text, and DBdata2 on Login.DBString for user lookup. Neither is
        ' enlisted in DBdataTran, and both are closed in Finally.
        Dim DBdata2 As New OdbcConnection

        Try
            'Inizalizzazione dati risultato
            Dim OutputParam As Integer

            'Apertura della connessione
            DBdataAzienda.ConnectionString = Login.DBAziendaString
            DBdataAzienda.Open()
            DBdata2.ConnectionString = Login.DBString
            DBdata2.Open()

            'SQL di lavoro
            Dim SQLString As String = "INSERT INTO dt_ticket_att" &
            " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVETICKET,UTENTE,DATA,TIPO,NOTA,UTENTEASSEGNATOORIGINE,UTENTEASSEGNATO,GRUPPOASSEGNATO,STATOTICKETORIGINE,STATOTICKET,AVANZAMENTO,CHIAVEALLEGATO,ESITO,TIPORIFERIMENTO,CHIAVETESTATARIFERIMENTO,CHIAVERIGARIFERIMENTO,CHIAVEATTIVITAPADRE,DITTAORIGINE,STATOOPERORIGINE,STATOOPER,PRIORITAORIGINE,PRIORITA)"
            ' STATO is written as '' so the new row passes the current-row filters of the queries
            ' above. INUSE, CHIAVEALLEGATO, STATOOPERORIGINE and STATOOPER start at 0.
            SQLString &=
                    " VALUES(0,'','',CURRENT_TIMESTAMP,?,?,"
            ' The DITTA marker exists only when UsaDittaNuovo is set, matching the conditional
            ' parameter below. Otherwise DITTA is stored as '', which every company filter
            ' accepts. DITTAORIGINE always receives Login.Azienda.
            If Me.UsaDittaNuovo Then
                SQLString &= "?,"
            Else
                SQLString &= "'',"
            End If
            ' Data is written with seconds precision, e.g. 14:03:27.850 is stored as 14:03:27.
            ' Nota is URI-unescaped and trimmed before validation, e.g. "a%20b " becomes "a b".
            SQLString &= "''," &
                    ChiaveTicket & "," &
                    "?," &
                    "'" & Data.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "'," &
                    "'" & CInt(Tipo) & "'," &
                    "'" & Utility.ValidateString(System.Uri.UnescapeDataString(Nota & "").Trim, CType(4, TelnoVan.TelnoVan.MatchType)) & "'," &
                    "?," &
                    "?," &
                    "?," &
                    "?," &
                    "?," &
                    "'" & Avanzamento & "'," &
                    "0," &
                    "'" & CInt(Esito) & "'," &
                    CInt(TipoRiferimento) & "," &
                    ChiaveTestataRiferimento & "," &
                    ChiaveRigaRiferimento & "," &
                    ChiaveAttivitaPadre & "," &
                    "?," &
                    "0," &
                    "0," &
                    CInt(PrioritaOrigine) & "," &
                    CInt(Priorita) &
            ")"

            Dim DBcmddata As New OdbcCommand(SQLString, DBdata, DBdataTran)
            ' ODBC binds ? markers by position and ignores these names, so the Add calls must
            ' follow the order of the ? markers in VALUES: PWUTENTE, PWPROGRAMMA, the optional
            ' DITTA, UTENTE, the two assignment values, the two status codes, then DITTAORIGINE.
            DBcmddata.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBcmddata.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If Me.UsaDittaNuovo Then DBcmddata.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBcmddata.Parameters.AddWithValue("@UTENTE", Utente & "")
            DBcmddata.Parameters.AddWithValue("@UTENTEASSEGNATOORIGINE", UtenteAssegnatoOrigine & "")
            DBcmddata.Parameters.AddWithValue("@UTENTEASSEGNATO", UtenteAssegnato & "")
            DBcmddata.Parameters.AddWithValue("@GRUPPOASSEGNATO", GruppoAssegnato & "")
            DBcmddata.Parameters.AddWithValue("@STATOTICKETORIGINE", StatoTicketOrigine.Codice & "")
            DBcmddata.Parameters.AddWithValue("@STATOTICKET", StatoTicket.Codice & "")
            DBcmddata.Parameters.AddWithValue("@DITTAORIGINE", Login.Azienda & "")
            ' Any affected-row count other than 1 aborts before the key is read.
            If DBcmddata.ExecuteNonQuery <> 1 Then Throw New Exception("er_INSERT_dt_ticket_att")

            'Recupero della chiave per la ricerca
            DBcmddata = New OdbcCommand("SELECT MAX(CHIAVE) FROM dt_ticket_att WHERE CHIAVETICKET=? AND DATA=? AND TIPO=?" &
                                        " AND CHIAVEATTIVITAPADRE=? AND UTENTE=? AND PWUTENTE=? AND DITTAORIGINE=?", DBdata, DBdataTran)
            DBcmddata.Parameters.AddWithValue("@CHIAVETICKET", ChiaveTicket)
            DBcmddata.Parameters.AddWithValue("@DATA", Data.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
            DBcmddata.Parameters.AddWithValue("@TIPO", CInt(Tipo))
            DBcmddata.Parameters.AddWithValue("@CHIAVEATTIVITAPADRE", ChiaveAttivitaPadre)
            DBcmddata.Parameters.AddWithValue("@UTENTE", Utente & "")
            DBcmddata.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBcmddata.Parameters.AddWithValue("@DITTAORIGINE", Login.Azienda & "")
            ' This is read on the caller's connection and transaction so the uncommitted row is
            ' visible. The highest CHIAVE among rows matching the inserted values is taken as the
            ' new activity's key.
            OutputParam = CInt(DBcmddata.ExecuteScalar)

            ' A Ticket without a positive Chiave is loaded from the database through the same
            ' transaction. Passing an already loaded Ticket avoids this query.
            If Ticket.Chiave <= 0 Then Ticket = RecuperaTicket(DBdata, DBdataTran, ChiaveTicket)
            If Ticket.Chiave <= 0 Then Throw New Exception("er_RecuperaTicket_" & ChiaveTicket)

            ' Notifications are sent only when all of these hold: the ticket is awaiting approval
            ' or the activity is not a Chiusura; the reference type is not Ticket; the activity is
            ' neither Coinvolgimento nor Assegnazione; and the ticket is not in the Bozza base
            ' state. A Chiusura on a ticket whose Approvato is not inAttesa notifies nobody.
            If (Ticket.Approvato = approvazioneProject.inAttesa OrElse Tipo <> TipoAttivita.Chiusura) AndAlso TipoRiferimento <> TipoRiferimentoAttivita.Ticket AndAlso Tipo <> TipoAttivita.Coinvolgimento AndAlso Tipo <> TipoAttivita.Assegnazione AndAlso Ticket.StatoTicket.StatoBase <> StatoBaseTicket.Bozza Then
                Dim p As New PWKernel.FunzioniPegasoWeb(Me.Login)
                Dim Parametri As Dictionary(Of String, String) = Me.Utility.GetParameters("GestioneTicket", "", True)
                Dim Lingua As String = Me.Login.Lingua
                ' The login language is used unless the GestioneTicket parameter
                ' CODLINGUAATTIVITALINK is non-blank. It is passed to the template lookup together
                ' with each recipient's own language.
                If Parametri.ContainsKey("CODLINGUAATTIVITALINK") AndAlso (Parametri.Item("CODLINGUAATTIVITALINK") & "").Trim <> "" Then
                    Lingua = Parametri.Item("CODLINGUAATTIVITALINK")
                End If

                ' The activity is reloaded through DBdataTran because the row is not committed
                ' yet. Its DITTA is Login.Azienda or '', and the company filter of
                ' RecuperaAttivitaTicket accepts both.
                Dim Attivita As AttivitaTicket = Me.RecuperaAttivitaTicket(DBdata, DBdataTran, OutputParam, ModalitaRestituzioneNota.Html)
                If Attivita.Chiave <= 0 Then Throw New Exception("er_RecuperaAttivitaTicket_" & OutputParam)

                Dim Titolo As String = ""
                Dim Testo As String = ""

                Dim UtenteCoinvolto As FunzioniPegasoWeb.StrutturaUtente = Nothing
                ' UtentiCoinvolti is comma separated. Empty entries, e.g. from "a,,b" or a
                ' trailing comma, are skipped, and so is the acting Utente. The match is exact and
                ' entries are not trimmed. A code listed twice is notified twice.
                For Each SingUtente In Ticket.UtentiCoinvolti.Split(","c)
                    If (SingUtente & "") = "" OrElse (SingUtente & "") = Utente Then Continue For

                    ' Title and text are cleared for each recipient so every notification starts
                    ' empty.
                    Titolo = ""
                    Testo = ""
                    UtenteCoinvolto = p.RecuperaUtente(DBdata2, SingUtente)
                    ' An unknown user code aborts the whole insertion. The exception becomes -1,
                    ' and through the wrapper the activity and the notifications already inserted
                    ' for earlier recipients are rolled back.
                    If (UtenteCoinvolto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaUtente_" & SingUtente)
                    Dim Modello As ModelloNotifica = Me.RecuperaModelloNotificaDaParametriTicket(DBdataAzienda, Ticket.Argomento, Ticket.Tipo, UtenteCoinvolto.Lingua, Lingua, Tipo, TipoAlert.Generico)

                    If Not Me.GeneraNotificaTicket(DBdataAzienda, DBdata2, Modello, Tipo, Ticket, Titolo, Testo, System.Uri.UnescapeDataString(Nota & "").Trim,
                                                     UtenteCoinvolto.Codice.Trim, 70, "", Nothing, Attivita, Approvazione, Utente) Then Throw New Exception("er_GeneraNotificaTicket_" & Attivita.Chiave & "_" & UtenteCoinvolto.Codice)

                    ' Notifications are written through DBdataTran so they commit or roll back
                    ' together with the activity. Only Errore aborts; Fallito lets the loop
                    ' continue with the next recipient.
                    If Me.InserisciNotificaProject(DBdata, DBdataTran, Titolo, Testo, UtenteCoinvolto.Codice.Trim, Ticket, Tipo, p, Nothing, Nothing, PWKernel.FunzioniPegasoWeb.TipoNotifica.Generica) = TelnoVan.TelnoVan.stResult.Errore Then Throw New Exception("er_GesitoneTicket.FunzioniTicket.InserisciNotificaProject")

                Next
            End If

            DBdataAzienda.Close()
            DBdata2.Close()
            Return OutputParam

        Catch ex As Exception
            'Problemi di DB
            Utility.LogRecord(ex, Login.Utente)
            ' This overload never commits or rolls back DBdataTran. After -1 the INSERT may
            ' already be in the transaction, so a caller that owns the transaction must roll it
            ' back, as the overload without connection parameters does.
            Return -1
        Finally
            'Chiusura della connessione
            If DBdataAzienda.State <> ConnectionState.Closed Then DBdataAzienda.Close()
            If DBdata2.State <> ConnectionState.Closed Then DBdata2.Close()
        End Try

    End Function


End Class
