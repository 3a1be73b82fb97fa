' Reads ticket rows from dt_ticket or vl_ticket and turns each one into a Ticket object. It can
' return a single ticket, a flat list, or the whole descendant tree followed through the
' TICKETORIGINE column. Most lookups come as three overloads: one opens and closes its own
' connection from Login.DBAziendaString, one borrows the caller's connection, and one also takes a
' transaction. The first two pass down to the third, using Nothing for whatever they lack. Every
' row-to-object step here goes through RiempiStrutturaTicket, and exceptions are logged with
' Login.Utente and turned into Nothing or -1 instead of being rethrown.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc

Partial Public Class FunzioniTicket

#Region "SubFunctions"

    ''' <summary>
    ''' Copies the current row of an enumerator the caller has already advanced with MoveNext into a
    ''' new Ticket; this method never moves the enumerator itself. Only DATAIMMISSIONE,
    ''' DATAASSEGNAZIONE and DATACHIUSURA are checked for DBNull, and the other columns are assigned
    ''' without that check. A failed conversion or a missing column therefore lands in the catch,
    ''' and the method returns Nothing.
    ''' </summary>
    Public Function RiempiStrutturaTicket(ByVal RigheDati As IEnumerator(Of DataRow)) As Ticket
        ' mode and chiave are declared outside the Try so the catch can log which ticket key and
        ' state value were being read when the failure happened.
        Dim mode As String = ""
        Dim chiave As Integer = 0
        Try
            Dim newticket As New Ticket

            newticket.InUse = RigheDati.Current("INUSE")
            newticket.UserInUse = RigheDati.Current("USERINUSE")
            newticket.Chiave = RigheDati.Current("CHIAVE")
            chiave = newticket.Chiave
            newticket.Stato = RigheDati.Current("STATO")
            newticket.Numero = RigheDati.Current("NUMERO")
            ' The raw STATOTICKET text is saved before the StatiTicket lookup, so if that lookup
            ' fails the log still shows the value that was searched for.
            mode = RigheDati.Current("STATOTICKET").ToString
            newticket.StatoTicket = StatiTicket(RigheDati.Current("STATOTICKET"))
            newticket.Priorita = RigheDati.Current("PRIORITA")
            newticket.Argomento = RigheDati.Current("ARGOMENTO")
            newticket.Tipo = RigheDati.Current("TIPO")
            newticket.Oggetto = RigheDati.Current("OGGETTO")
            newticket.Descrizione = RigheDati.Current("DESCRIZIONE")
            ' A null date is skipped, leaving the Ticket's own default value for that property.
            If Not RigheDati.Current("DATAIMMISSIONE") Is DBNull.Value Then newticket.DataImmissione = RigheDati.Current("DATAIMMISSIONE")
            newticket.UtenteImmissione = RigheDati.Current("UTENTEIMMISSIONE")
            If Not RigheDati.Current("DATAASSEGNAZIONE") Is DBNull.Value Then newticket.DataAssegnazione = RigheDati.Current("DATAASSEGNAZIONE")
            newticket.UtenteAssegnato = RigheDati.Current("UTENTEASSEGNATO")
            If Not RigheDati.Current("DATACHIUSURA") Is DBNull.Value Then newticket.DataChiusura = RigheDati.Current("DATACHIUSURA")
            newticket.UtenteChiusura = RigheDati.Current("UTENTECHIUSURA")
            newticket.UtentiCoinvolti = RigheDati.Current("UTENTICOINVOLTI")
            newticket.GruppoAssegnato = RigheDati.Current("GRUPPOASSEGNATO")
            newticket.CodiceElemento = RigheDati.Current("CODICEELEMENTO")
            newticket.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            newticket.ChiaveLotto = RigheDati.Current("CHIAVELOTTO")
            newticket.Impianto = RigheDati.Current("IMPIANTO")
            newticket.AzionePreventiva = RigheDati.Current("AZIONEPREVENTIVA")
            newticket.UserAzPrev = RigheDati.Current("USERAZPREV")
            newticket.DataAzPrevPrev = RigheDati.Current("DATAAZPREVPREV")
            newticket.DataAzPrevAtt = RigheDati.Current("DATAAZPREVATT")
            newticket.DataAzPrevVer = RigheDati.Current("DATAAZPREVVER")
            newticket.AzioneCorrettiva = RigheDati.Current("AZIONECORRETTIVA")
            newticket.UserAzCor = RigheDati.Current("USERAZCOR")
            newticket.DataAzCorPrev = RigheDati.Current("DATAAZCORPREV")
            newticket.DataAzCorAtt = RigheDati.Current("DATAAZCORATT")
            newticket.DataAzCorVer = RigheDati.Current("DATAAZCORVER")
            newticket.Reparto = RigheDati.Current("REPARTO")
            newticket.ChiaveContrManuten = RigheDati.Current("CHIAVECONTRMANUTEN")
            newticket.ContrManutenEffettuato = RigheDati.Current("CONTRMANUTENEFFETTUATO")
            newticket.TicketOrigine = RigheDati.Current("TICKETORIGINE")
            newticket.Approvato = RigheDati.Current("APPROVATO")
            newticket.DataInzioGestione = RigheDati.Current("DATAINIZIOGEST")
            newticket.DataFinePrevista = RigheDati.Current("DATAFINEPREVISTA")
            newticket.DataInizioPrevista = RigheDati.Current("DATAINIZIOPREVISTA")
            newticket.OrdineCompletamento = RigheDati.Current("ORDINECOMPLETAMENTO")
            newticket.CodColorePers = RigheDati.Current("CODCOLOREPERS")
            newticket.CodIconaArgomentoPers = RigheDati.Current("CODICONAARGOMENTOPERS")
            newticket.CodIconaTipologiaPers = RigheDati.Current("CODICONATIPOLOGIAPERS")
            newticket.KTicketOrigineCopia = RigheDati.Current("KTICKETORIGINECOPIA")
            newticket.VersioneCopia = RigheDati.Current("VERSIONECOPIA")
            newticket.ListaGGLavorativiConfAlert = RigheDati.Current("LISTAGGLAVORATIVICONFALERT")
            newticket.SendMailNotifica = RigheDati.Current("SENDMAILNOTIFICA")
            newticket.Ricorsivo = RigheDati.Current("RICORSIVO")
            newticket.KTicketOrigineRicorsivo = RigheDati.Current("KTICKETORIGINERICORSIVO")
            newticket.Avanzamento = RigheDati.Current("AVANZAMENTO")
            newticket.OreTeoriche = RigheDati.Current("ORETEORICHE")
            newticket.OreEffettive = RigheDati.Current("OREEFFETTIVE")
            newticket.DittaOrigine = RigheDati.Current("DITTAORIGINE")
            newticket.Milestone = RigheDati.Current("MILESTONE")
            newticket.TipoAvanzamento = RigheDati.Current("TIPOAVANZAMENTO")
            newticket.ConteggioOreManuale = RigheDati.Current("CONTEGGIOOREMANUALE")
            newticket.OreEffettiveDerivate = RigheDati.Current("OREEFFETTIVEEDERIVATE")
            newticket.OreTeoricheDerivate = RigheDati.Current("ORETEORICHEDERIVATE")
            newticket.GiaIniziato = RigheDati.Current("GIAINIZIATO")
            newticket.GiaChiuso = RigheDati.Current("GIACHIUSO")
            ' Here the column name (MSPATH) and the property name differ, unlike most of the
            ' mappings above.
            newticket.PercorsoSharepoint = RigheDati.Current("MSPATH")
            Return newticket
        Catch ex As Exception
            ' The diagnostic logging has its own Try with an empty Catch, so a failure while
            ' logging cannot prevent the original exception from being logged at the end.
            Try
                ' Logs the keys StatiTicket holds, so an unmatched state code can be compared
                ' against them. When StatiTicket is Nothing, the company and user are logged
                ' instead.
                If StatiTicket IsNot Nothing Then
                    Utility.LogRecord("FunzioniTicket", "Stati caricati" & String.Join(", ", StatiTicket.Keys), LogLevel.Warning, Login.Utente)
                Else
                    Utility.LogRecord("FunzioniTicket", "StatiTicket Nothing " & Login.Azienda & " " & Login.Utente, LogLevel.Warning, Login.Utente)
                End If
                Utility.LogRecord("FunzioniTicket", "KTicket: " & chiave & ", Stato Ticket: " & mode, LogLevel.Warning, Login.Utente)
            Catch
            End Try
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection for a single lookup. The Finally closes it on every path,
    ''' including when the inner overload returns Nothing.
    ''' </summary>
    Public Function RecuperaTicket(Chiave As Integer) As Ticket
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim TicketRead As Ticket = RecuperaTicket(DBdata, Nothing, Chiave)

            DBdata.Close()
            Return TicketRead
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Borrows a connection that the caller owns and has already opened, and leaves it open; no
    ''' transaction is used.
    ''' </summary>
    Public Function RecuperaTicket(ByRef DBdata As OdbcConnection, Chiave As Integer) As Ticket
        Try
            Return RecuperaTicket(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the ticket with the given key. If several rows match, the loop keeps only the last; if
    ''' none match, the caller gets a new empty Ticket rather than Nothing. Nothing is returned only
    ''' after an exception.
    ''' </summary>
    Public Function RecuperaTicket(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, Chiave As Integer) As Ticket
        Try
            Dim Query As String = "SELECT * FROM dt_ticket WHERE CHIAVE=" & Chiave
            ' When UsaDittaNuovo is set, rows are limited to the logged-in company or to rows with
            ' an empty DITTA. Single quotes are doubled so the name stays one SQL literal: AB'C
            ' becomes DITTA='AB''C'.
            If UsaDittaNuovo Then Query &= " AND (DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')"

            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Query, Nothing)
            Dim TicketRead As New Ticket
            While Righe.MoveNext
                ' A Nothing from RiempiStrutturaTicket overwrites the empty Ticket, so a mapping
                ' failure also yields Nothing here.
                TicketRead = RiempiStrutturaTicket(Righe)
            End While

            Return TicketRead
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses its own connection and closes it in the Finally; Nothing is returned if opening the
    ''' connection or the query throws.
    ''' </summary>
    Public Function RecuperaListaTicketDaControlloManutenzione(ChiaveContrManuten As Integer, ContrManutenEffettuato As Boolean) As ArrayList
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()

            Return RecuperaListaTicketDaControlloManutenzione(DBdata, Nothing, ChiaveContrManuten, ContrManutenEffettuato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaListaTicketDaControlloManutenzione(ByRef DBdata As OdbcConnection, ChiaveContrManuten As Integer, ContrManutenEffettuato As Boolean) As ArrayList
        Try
            Return RecuperaListaTicketDaControlloManutenzione(DBdata, Nothing, ChiaveContrManuten, ContrManutenEffettuato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the tickets linked to the given maintenance check, filtered on whether that check
    ''' was carried out. The result is an untyped ArrayList whose items are Ticket objects, or
    ''' Nothing for a row that failed to map.
    ''' </summary>
    Public Function RecuperaListaTicketDaControlloManutenzione(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveContrManuten As Integer, ContrManutenEffettuato As Boolean) As ArrayList
        Try
            Dim Tickets As New ArrayList

            Dim Query As String = "SELECT * FROM dt_ticket WHERE CHIAVECONTRMANUTEN=" & ChiaveContrManuten & " AND CONTRMANUTENEFFETTUATO=" & Utility.Convert_BooleanToInt(ContrManutenEffettuato)

            ' Only rows with an empty or NULL STATO are kept. The derived-ticket methods below
            ' apply the same filter unless RecuperaObsoleti is true.
            Query &= " AND (STATO='' OR STATO IS NULL)"

            If UsaDittaNuovo Then Query &= " AND (DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')"

            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Query, Nothing)
            While Righe.MoveNext
                Tickets.Add(RiempiStrutturaTicket(Righe))
            End While

            Return Tickets
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection, then delegates with no transaction.
    ''' </summary>
    Public Function RecuperaListaTicketDerivati(ChiaveTicketPadre As Integer, SoloAperti As Boolean, Optional RecuperaObsoleti As Boolean = False) As List(Of Ticket)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return RecuperaListaTicketDerivati(DBdata, Nothing, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaListaTicketDerivati(ByRef DBdata As OdbcConnection, ChiaveTicketPadre As Integer, SoloAperti As Boolean, Optional RecuperaObsoleti As Boolean = False) As List(Of Ticket)
        Try
            Return RecuperaListaTicketDerivati(DBdata, Nothing, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only the direct children of the given parent, meaning rows whose TICKETORIGINE
    ''' equals the parent's key, read from vl_ticket. To get all levels, use
    ''' RecuperaAlberoTaskDerivatiDaProject instead.
    ''' </summary>
    Public Function RecuperaListaTicketDerivati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTicketPadre As Integer, Optional SoloAperti As Boolean = False, Optional RecuperaObsoleti As Boolean = False) As List(Of Ticket)
        Try
            Dim Tickets As New List(Of Ticket)

            Dim Query As String = "SELECT * FROM vl_ticket WHERE TICKETORIGINE=" & ChiaveTicketPadre
            If UsaDittaNuovo Then Query &= " AND (DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')"

            If Not RecuperaObsoleti Then Query &= " AND (STATO='' OR STATO IS NULL)"

            ' SoloAperti drops rows whose STATOBASE column equals 4.
            If SoloAperti Then Query &= " AND STATOBASE <> " & 4
            ' Children are ordered by completion order, then planned start, then planned end. Ties
            ' go to the higher PRIORITA first.
            Query &= " ORDER BY ORDINECOMPLETAMENTO ASC, DATAINIZIOPREVISTA ASC, DATAFINEPREVISTA ASC, PRIORITA DESC "

            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Query, Nothing)
            While Righe.MoveNext
                Tickets.Add(RiempiStrutturaTicket(Righe))
            End While

            Return Tickets
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and delegates to the overload without a transaction; the Finally
    ''' closes the connection.
    ''' </summary>
    Public Function RecuperaAlberoTaskDerivatiDaProject(ChiaveTicketPadre As Integer, SoloAperti As Boolean, Optional RecuperaObsoleti As Boolean = False) As List(Of Ticket)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return RecuperaAlberoTaskDerivatiDaProject(DBdata, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes the caller's open connection and runs the tree walk with no transaction.
    ''' </summary>
    Public Function RecuperaAlberoTaskDerivatiDaProject(ByRef DBdata As OdbcConnection, ChiaveTicketPadre As Integer, SoloAperti As Boolean, Optional RecuperaObsoleti As Boolean = False) As List(Of Ticket)
        Try
            'recupera l'albero a partire dal padre passato
            'tutti i livelli e tutte le tipologie.
            Dim ListaTicket As New List(Of Ticket)
            ' The list starts empty here and is filled in place by the recursive walk, which
            ' appends every descendant it reaches.
            RecuperaAlberoTicketDerivati(DBdata, Nothing, ListaTicket, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
            Return ListaTicket
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaAlberoTaskDerivatiDaProject(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ChiaveTicketPadre As Integer, SoloAperti As Boolean, Optional RecuperaObsoleti As Boolean = False) As List(Of Ticket)
        Try
            'recupera l'albero a partire dal padre passato
            'tutti i livelli e tutte le tipologie.
            Dim ListaTicket As New List(Of Ticket)
            ' Same as the overload above, except that every query in the walk runs inside the
            ' supplied transaction.
            RecuperaAlberoTicketDerivati(DBdata, DBdataTran, ListaTicket, ChiaveTicketPadre, SoloAperti, RecuperaObsoleti)
            Return ListaTicket
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the descendant tree depth first: each child is appended, and its own children are
    ''' fetched before the next sibling. For example, parent P with children A (which has child A1)
    ''' and B yields A, A1, B. The starting parent is not added. One query runs per ticket visited,
    ''' and every level shares the same list, filters and connection.
    ''' </summary>
    Private Sub RecuperaAlberoTicketDerivati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef ListaTicket As List(Of Ticket), ChiaveTicketPadre As Integer, SoloAperti As Boolean, Optional RecuperaObsoleti As Boolean = False)
        Try
            Dim Query As String = "SELECT * FROM vl_ticket WHERE TICKETORIGINE=" & ChiaveTicketPadre
            If UsaDittaNuovo Then Query &= " AND (DITTA='" & Replace(Login.Azienda, "'", "''") & "' OR DITTA='')"

            If Not RecuperaObsoleti Then Query &= " AND (STATO='' OR STATO IS NULL)"

            ' Uses the same filters and ordering as RecuperaListaTicketDerivati, so each level of
            ' the tree matches that single-level result.
            If SoloAperti Then Query &= " AND STATOBASE <> " & 4
            Query &= " ORDER BY ORDINECOMPLETAMENTO ASC, DATAINIZIOPREVISTA ASC, DATAFINEPREVISTA ASC, PRIORITA DESC "

            Dim Comm As OdbcCommand = Nothing
            ' ADO.NET requires a command on a connection with a pending transaction to carry that
            ' transaction. When DBdataTran is Nothing, the command is built without one.
            If DBdataTran Is Nothing Then
                Comm = New OdbcCommand(Query, DBdata)
            Else
                Comm = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim Dadapter As New OdbcDataAdapter(Comm)
            Dim dTable As New DataTable
            ' Fill reads all rows into dTable before the loop starts, so each recursive query is
            ' issued only after this level's result has been fully read.
            Dadapter.Fill(dTable)
            Dim Righe As IEnumerator(Of DataRow) = dTable.Rows.Cast(Of DataRow)().GetEnumerator
            While Righe.MoveNext
                'per ogni riga recupero il ticket e lo aggiungo alla 
                '..lista da ritornare. 
                '..Quindi, ricorro su se stesso per verificare l'eventuale discendenza
                Dim t As Ticket = RiempiStrutturaTicket(Righe)
                ListaTicket.Add(t)

                ' A key of zero or less cannot serve as the next parent, so an exception is
                ' raised. The catch logs it and ends this level, while tickets already appended,
                ' including this one, stay in the list.
                If t.Chiave <= 0 Then
                    Throw New Exception("er_RiempiStrutturaTicket_" & ChiaveTicketPadre)
                Else
                    ' The child's CHIAVE becomes the parent key for the next, deeper query.
                    Dim NewKticketPadre As Integer = Righe.Current("CHIAVE")
                    RecuperaAlberoTicketDerivati(DBdata, DBdataTran, ListaTicket, NewKticketPadre, SoloAperti, RecuperaObsoleti)
                End If
            End While
        Catch ex As Exception
            ' Errors are logged and swallowed, so the caller receives a partial tree with no
            ' signal except the log. The calling level then carries on with its next sibling.
            Utility.LogRecord(ex, Login.Utente)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 when opening the connection or the lookup throws; otherwise it returns whatever
    ''' the transaction-taking overload returns.
    ''' </summary>
    Public Function RecuperaTicketPadreDaImpostazioni(Impostazioni As ImpostazioneTicket, Optional Entita As String = Nothing, Optional Data As Integer = 0) As Integer
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Return RecuperaTicketPadreDaImpostazioni(DBdata, Nothing, Impostazioni, Entita, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection with no transaction and leaves it open; -1 marks an exception.
    ''' </summary>
    Public Function RecuperaTicketPadreDaImpostazioni(ByRef DBdata As OdbcConnection, Impostazioni As ImpostazioneTicket, Optional Entita As String = Nothing, Optional Data As Integer = 0) As Integer
        Try
            Return RecuperaTicketPadreDaImpostazioni(DBdata, Nothing, Impostazioni, Entita, Data)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

#End Region

End Class
