' Reads purchase-order lines from dt_ordacq_rows by order, by a list of line keys, or by their
' KKIT link, and rewrites the reference fields of an order's lines. It also wraps a line insert in
' its own transaction. Most operations come in layers. An outer overload opens a connection from
' Login.DBAziendaString and, for writes, begins a transaction. A middle overload passes Nothing as
' the transaction. The innermost overload builds the SQL, runs it on the caller's connection and
' transaction, and for each row can fetch notes through RecuperaNoteRigaOrdine before
' RiempiStrutturaRigaOrdineAcquisto builds the line object. Failures are logged with
' Utility.LogRecord and returned as Nothing, False or -1 instead of being rethrown.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniAcquisto

    ''' <summary>
    ''' Opens a private connection for one read and closes it afterwards. Both a failed Open and a
    ''' failed query give Nothing, while an order with no matching lines gives an empty ArrayList,
    ''' so callers can tell "none found" from "error".
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquisto(ByVal ChiaveOrdine As Integer, ByVal FiltraProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            RecuperaRigheOrdineAcquisto = Me.RecuperaRigheOrdineAcquisto(DBdata, ChiaveOrdine, FiltraProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

            ' Closes on the success path. The Finally below covers the paths where an exception
            ' left the connection open.
            DBdata.Close()

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaRigheOrdineAcquisto = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Assumes the caller has already opened DBdata and keeps ownership of it. Passing Nothing as
    ''' the transaction makes the innermost overload build a command with no transaction.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquisto(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal FiltraProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Return Me.RecuperaRigheOrdineAcquisto(DBdata, Nothing, ChiaveOrdine, FiltraProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Does the actual read. The order key is an Integer and is written straight into the SQL.
    ''' FiltroTipoRiga is a comma-separated list of quoted strings or integers. FiltraProdotto keeps
    ''' a line when the text occurs in either its product code or its description.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquisto(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal FiltraProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try
            Dim ArrRighe As New ArrayList
            Dim RowRighe As System.Collections.IEnumerator
            Dim Query As String
            Dim Command As OdbcCommand
            Dim Adapter As OdbcDataAdapter
            Dim TableRighe As DataTable
            Dim ArrNote As ArrayList
            Dim Riga As RigaOrdineAcquisto
            Dim Parametri As New List(Of OdbcParameter)

            ' Lines whose STATO is empty or NULL are read here, and there is no DITTA filter.
            ' The other reads in this class also filter by company.
            Query = "SELECT * FROM dt_ordacq_rows WHERE (STATO='' OR STATO IS NULL) AND CHIAVEORDINE=" & ChiaveOrdine

            ' Aggiunta filtro tipo riga
            If FiltroTipoRiga <> "" Then
                ' For example, FiltroTipoRiga "'A', 3" becomes "?,3" and adds one VarChar
                ' parameter holding A. An item that is neither quoted nor an integer raises
                ' ArgumentException, and the Catch turns it into Nothing.
                Query = Query & " AND TIPORIGA IN (" & Me.CostruisciElencoIn(FiltroTipoRiga, Parametri) & ")"
            End If

            ' Aggiunta filtro prodotto
            If FiltraProdotto <> "" Then
                ' The same escaped text is used for both columns. How BothLike treats wildcard
                ' characters is decided inside Utility.ValidateString.
                Query = Query & " AND (CODICEPRODOTTO LIKE '%" & Me.Utility.ValidateString(FiltraProdotto, TelnoVan.TelnoVan.MatchType.BothLike) & "%' OR DESCPRODOTTO LIKE '%" & Me.Utility.ValidateString(FiltraProdotto, TelnoVan.TelnoVan.MatchType.BothLike) & "%') "
            End If

            ' Sorting on the line number first keeps lines in entry order. Reference and reference
            ' date only break ties.
            Query = Query & " ORDER BY RIGAORDINE,RIFERIMENTI,DATARIFERIMENTI"

            ' When the connection has a pending local transaction, the command must carry that
            ' transaction or ADO.NET refuses to run it. That is why the transaction is attached
            ' whenever one is supplied.
            If DBdataTran IsNot Nothing Then
                Command = New OdbcCommand(Query, DBdata, DBdataTran)
            Else
                Command = New OdbcCommand(Query, DBdata)
            End If
            ' ODBC "?" markers are positional, so parameters are added in the order
            ' CostruisciElencoIn created them. Here only the TIPORIGA list produces markers.
            For Each Parametro As OdbcParameter In Parametri
                Command.Parameters.Add(Parametro)
            Next
            Adapter = New OdbcDataAdapter(Command)
            TableRighe = New DataTable
            ' The connection is already open, so Fill uses it and leaves it open for the note
            ' queries that follow.
            Adapter.Fill(TableRighe)

            RowRighe = TableRighe.Rows.GetEnumerator
            While RowRighe.MoveNext
                ' Reset on each row so the variable is Nothing whenever notes are not requested.
                ArrNote = Nothing
                ' Recupera le note sulle righe dell'ordine.
                If RecuperaNote = True Then
                    ' Runs one extra query per line, on the same connection and transaction, keyed
                    ' by the row's CHIAVE column.
                    ArrNote = Me.RecuperaNoteRigaOrdine(DBdata, DBdataTran, RowRighe.Current.Item("CHIAVE"), ModalitaRecuperaNote)
                End If
                ' The enumerator itself is passed in, and the builder reads the row from its
                ' Current position.
                Riga = Me.RiempiStrutturaRigaOrdineAcquisto(RowRighe, ArrNote)
                ArrRighe.Add(Riga)
            End While
            ' If no rows match, this is an empty ArrayList, not Nothing.
            RecuperaRigheOrdineAcquisto = ArrRighe
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaRigheOrdineAcquisto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' ListaChiavi takes the same list format as CostruisciElencoIn, for example "12,15". This
    ''' overload manages its own connection like the order-based reader.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoDaChiaviRighe(ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            ' Goes straight to the innermost overload with a Nothing transaction and skips the
            ' middle layer.
            RecuperaRigheOrdineAcquistoDaChiaviRighe = Me.RecuperaRigheOrdineAcquistoDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote)

            DBdata.Close()

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaRigheOrdineAcquistoDaChiaviRighe = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaRigheOrdineAcquistoDaChiaviRighe(ByRef DBdata As OdbcConnection, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            Return Me.RecuperaRigheOrdineAcquistoDaChiaviRighe(DBdata, Nothing, ListaChiavi, RecuperaNote, ModalitaRestituzioneNote)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the open lines whose keys are in the list. It accepts lines of the logged-in company
    ''' as well as lines with no company. The result is sorted by reference and reference date only,
    ''' not by line number, so lines from different orders can interleave.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoDaChiaviRighe(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            Dim ArrRighe As New ArrayList
            Dim RowRighe As System.Collections.IEnumerator
            Dim Query As String
            Dim Command As OdbcCommand
            Dim Adapter As OdbcDataAdapter
            Dim TableRighe As DataTable
            Dim ArrNote As ArrayList
            Dim Riga As RigaOrdineAcquisto

            Query = "SELECT * FROM dt_ordacq_rows WHERE (DITTA='" & Me.Login.Azienda & "' OR DITTA='' OR DITTA IS NULL) AND (STATO='' OR STATO IS NULL)"
            Dim Parametri As New List(Of OdbcParameter)
            ' For example, "12, 15" gives "12,15" with no parameters, because numeric items are
            ' inlined after parsing. An empty ListaChiavi still yields one empty item, which fails
            ' both tests and throws. The method then returns Nothing instead of an empty list.
            Query = Query & " AND CHIAVE IN (" & Me.CostruisciElencoIn(ListaChiavi, Parametri) & ") ORDER BY RIFERIMENTI,DATARIFERIMENTI"

            If DBdataTran IsNot Nothing Then
                Command = New OdbcCommand(Query, DBdata, DBdataTran)
            Else
                Command = New OdbcCommand(Query, DBdata)
            End If
            ' Parameters exist here only for quoted keys, and they match the "?" markers in order.
            For Each Parametro As OdbcParameter In Parametri
                Command.Parameters.Add(Parametro)
            Next

            Adapter = New OdbcDataAdapter(Command)
            TableRighe = New DataTable
            ' Fill runs on the already-open connection, so it stays open for the note lookups in
            ' the loop.
            Adapter.Fill(TableRighe)

            RowRighe = TableRighe.Rows.GetEnumerator
            While RowRighe.MoveNext
                ArrNote = Nothing
                ' Recupera le note sulle righe dell'ordine.
                If RecuperaNote = True Then
                    ArrNote = Me.RecuperaNoteRigaOrdine(DBdata, DBdataTran, RowRighe.Current.Item("CHIAVE"), ModalitaRestituzioneNote)
                End If
                Riga = Me.RiempiStrutturaRigaOrdineAcquisto(RowRighe, ArrNote)
                ArrRighe.Add(Riga)
            End While
            RecuperaRigheOrdineAcquistoDaChiaviRighe = ArrRighe
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaRigheOrdineAcquistoDaChiaviRighe = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a connection for the KKIT lookup and goes through the middle overload.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoCollegateKKit(ByVal ChiaveRiga As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            RecuperaRigheOrdineAcquistoCollegateKKit = Me.RecuperaRigheOrdineAcquistoCollegateKKit(DBdata, ChiaveRiga, RecuperaNote, ModalitaRestituzioneNote)

            DBdata.Close()

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaRigheOrdineAcquistoCollegateKKit = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes Nothing as the transaction, so the innermost overload creates a plain command.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoCollegateKKit(ByRef DBData As OdbcConnection, ByVal ChiaveRiga As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            Return Me.RecuperaRigheOrdineAcquistoCollegateKKit(DBData, Nothing, ChiaveRiga, RecuperaNote, ModalitaRestituzioneNote)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the open lines whose KKIT column points at the given line key. The query has no
    ''' ORDER BY, so the row order is whatever the database returns.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoCollegateKKit(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota) As ArrayList

        Try
            Dim Query As String
            Dim Command As OdbcCommand
            Dim Adapter As OdbcDataAdapter
            Dim Table As DataTable
            Dim RowTable As System.Collections.IEnumerator
            Dim ArrRighe As ArrayList
            Dim ArrNote As ArrayList
            Dim RigaROA As RigaOrdineAcquisto

            ' The CHIAVE <> condition leaves out the referenced line itself if its own KKIT equals
            ' its key. For example, with ChiaveRiga 50 the result holds the rows with KKIT=50
            ' except the row with CHIAVE 50.
            Query = "SELECT * FROM dt_ordacq_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Me.Login.Azienda & "')" _
                & " AND (STATO IS NULL OR STATO = '') AND CHIAVE <> " & ChiaveRiga & " AND KKIT = " & ChiaveRiga
            Command = Nothing
            If DBDataTran Is Nothing Then
                Command = New OdbcCommand(Query, DBData)
            Else
                Command = New OdbcCommand(Query, DBData, DBDataTran)
            End If
            Adapter = New OdbcDataAdapter(Command)
            Table = New DataTable
            ' The query has no "?" markers, so the command is filled without adding any
            ' parameters.
            Adapter.Fill(Table)
            RowTable = Table.Rows.GetEnumerator
            ArrRighe = New ArrayList
            While RowTable.MoveNext
                ArrNote = Nothing
                ' Recupera le note sulle righe dell'ordine.
                If RecuperaNote Then
                    ' Notes for each linked line are read on the same connection and transaction
                    ' as the main query.
                    ArrNote = Me.RecuperaNoteRigaOrdine(DBData, DBDataTran, RowTable.Current.Item("CHIAVE"), ModalitaRestituzioneNote)
                End If
                RigaROA = Me.RiempiStrutturaRigaOrdineAcquisto(RowTable, ArrNote)
                ArrRighe.Add(RigaROA)
            End While
            Return ArrRighe
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the reference rewrite, and optionally the header refresh, inside one transaction. It
    ''' commits only when the inner overload reports success.
    ''' </summary>
    Public Function ModificaRiferimentiRigheOrdine(ByVal ChiaveOrdine As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer, ByVal IfAggiornaTestataOrdineAcquisto As Boolean) As Boolean

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim Ris As Boolean = Me.ModificaRiferimentiRigheOrdine(DBData, DBDataTran, ChiaveOrdine, OldRiferimenti, OldDataRiferimenti, NewRiferimenti, NewDataRiferimenti, IfAggiornaTestataOrdineAcquisto)
            ' The inner overload logs its own error and returns False instead of throwing.
            ' Throwing here routes that failure to the Catch so the transaction is rolled back.
            If Not Ris Then Throw New Exception("er_ModificaRiferimentiRigheOrdine")


            DBDataTran.Commit()

            DBData.Close()

            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            ' DBDataTran is still Nothing if Open or BeginTransaction failed, so in that case
            ' there is nothing to roll back.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()

            ' The original error was logged by the inner call. This log records the wrapper
            ' exception as well.
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Changes RIFERIMENTI and DATARIFERIMENTI on every line of the order that holds exactly the
    ''' old pair. It also stamps the audit columns with the current user and tab application. The
    ''' command is always built with DBdataTran.
    ''' </summary>
    Public Function ModificaRiferimentiRigheOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal OldRiferimenti As String, ByVal OldDataRiferimenti As Integer, ByVal NewRiferimenti As String, ByVal NewDataRiferimenti As Integer, ByVal IfAggiornaTestataOrdineAcquisto As Boolean) As Boolean

        Try
            Dim ComTestata As OdbcCommand
            Dim ComRighe As OdbcCommand
            Dim Query As String
            Dim n As Integer

            ' aggiornamento righe di dettaglio
            Query = "UPDATE dt_ordacq_rows"
            ' The timestamp comes from the database server, not from the client clock.
            Query = Query & " SET PWDATA=CURRENT_TIMESTAMP,"
            Query = Query & " PWUTENTE='" & Me.Login.Utente & "',"
            Query = Query & " PWPROGRAMMA='" & Me.Login.ApplicazioneDelTab & "',"

            Query = Query & " RIFERIMENTI='" & Me.Utility.ValidateString(NewRiferimenti, TelnoVan.TelnoVan.MatchType.ExactMatch) & "',"
            Query = Query & " DATARIFERIMENTI=" & NewDataRiferimenti

            Query = Query & " WHERE CHIAVEORDINE=" & ChiaveOrdine
            ' Both old values must match. A line with the same reference text but a different
            ' reference date is left unchanged.
            Query = Query & " AND RIFERIMENTI='" & Me.Utility.ValidateString(OldRiferimenti, TelnoVan.TelnoVan.MatchType.ExactMatch) & "'"
            Query = Query & " AND DATARIFERIMENTI=" & OldDataRiferimenti

            ComRighe = New OdbcCommand(Query, DBdata, DBdataTran)

            ' esecuzione modifica righe
            n = ComRighe.ExecuteNonQuery

            ' ExecuteNonQuery returns the number of rows the UPDATE touched. Zero matches is not
            ' treated as an error, and the header refresh still runs.
            If n < 0 Then Throw New Exception("er_ModificaRigaOrdineAcquisto")

            ' Ho modificato le righe e va quindi aggiornata la testata dell'ordine.
            If IfAggiornaTestataOrdineAcquisto Then
                ' The header refresh runs on the same connection and transaction, so a failure
                ' here also undoes the line update once the outer wrapper rolls back.
                If Not Me.AggiornaTestataOrdineAcquisto(DBdata, DBdataTran, ChiaveOrdine, True, True) Then
                    Throw New Exception("er_AggiornaTestataOrdineAcquisto")
                End If

            End If

            ' True means the UPDATE ran and, if requested, the header refresh succeeded. It does
            ' not mean any line was changed.
            Return True
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same inputs as RecuperaRigheOrdineAcquisto but returns a typed List. It keeps only the lines
    ''' whose billing and delivery-note progress are not complete.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoNonCompletate(ByVal ChiaveOrdine As Integer, ByVal FiltraProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As List(Of RigaOrdineAcquisto)

        Dim DBdata As New OdbcConnection

        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            RecuperaRigheOrdineAcquistoNonCompletate = Me.RecuperaRigheOrdineAcquistoNonCompletate(DBdata, ChiaveOrdine, FiltraProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

            DBdata.Close()

        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            RecuperaRigheOrdineAcquistoNonCompletate = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaRigheOrdineAcquistoNonCompletate(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal FiltraProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As List(Of RigaOrdineAcquisto)
        Try
            ' Passes Nothing as the transaction so the innermost overload creates a plain command.
            Return Me.RecuperaRigheOrdineAcquistoNonCompletate(DBdata, Nothing, ChiaveOrdine, FiltraProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A ChiaveOrdine of zero or less drops the order filter. The query then returns the incomplete
    ''' open lines of every order, with no company filter.
    ''' </summary>
    Public Function RecuperaRigheOrdineAcquistoNonCompletate(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal FiltraProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As List(Of RigaOrdineAcquisto)

        Try
            Dim righe As New List(Of RigaOrdineAcquisto)
            Dim Parametri As New List(Of OdbcParameter)
            Dim RowRighe As System.Collections.IEnumerator
            Dim Query As String
            Dim Command As OdbcCommand
            Dim Adapter As OdbcDataAdapter
            Dim TableRighe As DataTable
            Dim ArrNote As ArrayList
            Dim Riga As RigaOrdineAcquisto

            Query = "SELECT * FROM dt_ordacq_rows WHERE (STATO IS NULL OR STATO = '')"

            ' Aggiunta filtro ordine
            If ChiaveOrdine > 0 Then
                ' The SQL parser accepts this condition directly after the closing parenthesis, so
                ' no separating space is needed.
                Query += "AND CHIAVEORDINE=" & ChiaveOrdine
            End If


            ' Aggiunta filtro tipo riga
            If FiltroTipoRiga <> "" Then
                Query = Query & " AND TIPORIGA IN (" & Me.CostruisciElencoIn(FiltroTipoRiga, Parametri) & ")"
            End If

            ' Aggiunta filtro prodotto
            If FiltraProdotto <> "" Then
                Query = Query & " AND (CODICEPRODOTTO LIKE '%" & Me.Utility.ValidateString(FiltraProdotto, TelnoVan.TelnoVan.MatchType.BothLike) & "%' OR DESCPRODOTTO LIKE '%" & Me.Utility.ValidateString(FiltraProdotto, TelnoVan.TelnoVan.MatchType.BothLike) & "%')"
            End If

            ' Escluso le righe che sono evase per fatture e bolle.
            Query += " AND AVANZAMETOFATTURAZIONE <> 'C'"
            ' Under SQL comparison rules, a line where either progress column is NULL fails the <>
            ' 'C' test and is left out along with the completed lines.
            Query += " AND AVANZAMETOBOLLETTAZIONE <> 'C'"

            Query = Query & " ORDER BY RIGAORDINE,RIFERIMENTI,DATARIFERIMENTI"

            If DBdataTran IsNot Nothing Then
                Command = New OdbcCommand(Query, DBdata, DBdataTran)
            Else
                Command = New OdbcCommand(Query, DBdata)
            End If
            ' Only the TIPORIGA list adds "?" markers here, so the parameter order matches the
            ' query.
            For Each Parametro As OdbcParameter In Parametri
                Command.Parameters.Add(Parametro)
            Next
            Adapter = New OdbcDataAdapter(Command)
            TableRighe = New DataTable
            Adapter.Fill(TableRighe)

            RowRighe = TableRighe.Rows.GetEnumerator
            While RowRighe.MoveNext
                ArrNote = Nothing
                ' Recupera le note sulle righe dell'ordine.
                If RecuperaNote = True Then
                    ' Note lookups share the caller's transaction, so they see uncommitted changes
                    ' made earlier in it.
                    ArrNote = Me.RecuperaNoteRigaOrdine(DBdata, DBdataTran, RowRighe.Current.Item("CHIAVE"), ModalitaRecuperaNote)
                End If
                Riga = Me.RiempiStrutturaRigaOrdineAcquisto(RowRighe, ArrNote)

                righe.Add(Riga)

            End While
            ' An empty list means nothing matched. Nothing means the query or a note lookup
            ' failed.
            Return righe
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the full insert in a transaction of its own. It returns the new line key, or -1 when
    ''' anything fails and the work is rolled back.
    ''' </summary>
    Public Function InserisciRigaOrdineAcquistoEdEventualeCreazioneListinoEdEventualeInsComponenteInCommessa(ByVal ChiaveOrdine As Integer, ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Decimal, ByVal Prezzo As Decimal, ByVal Sconto1 As Decimal, ByVal Sconto2 As Decimal, ByVal Sconto3 As Decimal, ByVal Sconto4 As Decimal, ByVal Sconto5 As Decimal, ByVal Sconto6 As Decimal, ByVal Sconto7 As Decimal, ByVal Sconto8 As Decimal, ByVal Sconto9 As Decimal, ByVal ConfermaPrz As TelnoVan.TelnoVan.StatoConfermaPrezzo, ByVal Riferimenti As String, ByVal DataRiferimenti As Integer, ByVal CodiceCommessa As String, ByVal CreaComponenteInCommessa As TipoCreaComponenteInCommessa, ByVal VoceDiCosto As String, ByVal ChiaveStazione As Integer, ByVal Nota As String, ByVal TipoNota As TipoNotaRigaOrdineAcquisto, ByVal RiportaNotaSuOrdine As Boolean, ByVal AggiornaTestataOrdine As Boolean, ByVal AggiungiListino As Boolean, ByVal AbilitaInsAutoAggiuntiviInCommessa As Boolean, ByVal AbilitaInsAutoAnticipiInCommessa As Boolean, ByVal AbilitaInsAutoComponentiInCommessa As Boolean, ByVal AbilitaInsAutoNoteDettagliProdotto As Boolean, ByVal InserisciNoteAutomaticheGiacenze As Boolean, ByVal ControllaSeSommareRigheOrdine As Boolean, ByVal InserisciNoteAutomatiche As Boolean, ByVal DescProdotto As String, ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, ByVal Magazzino As String, ByVal CodiceIVA As String, ByVal CentroDiCosto As String, ByVal Kkit As Integer) As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            Dim ChiaveRiga As Integer = Me.InserisciRigaOrdineAcquistoEdEventualeCreazioneListinoEdEventualeInsComponenteInCommessa(
                    DBData, DBDataTran, ChiaveOrdine, DataConsegnaRichiesta, DataConsegnaConfermata, Prodotto,
                    UnitaMisura, Quantita, Prezzo, Sconto1,
                    Sconto2, Sconto3, Sconto4, Sconto5,
                    Sconto6, Sconto7, Sconto8, Sconto9, ConfermaPrz, Riferimenti,
                    DataRiferimenti, CodiceCommessa, CreaComponenteInCommessa, VoceDiCosto,
                    ChiaveStazione, Nota, TipoNota, RiportaNotaSuOrdine, AggiornaTestataOrdine,
                    AggiungiListino, AbilitaInsAutoAggiuntiviInCommessa, AbilitaInsAutoAnticipiInCommessa, AbilitaInsAutoComponentiInCommessa,
                    AbilitaInsAutoNoteDettagliProdotto, InserisciNoteAutomaticheGiacenze, ControllaSeSommareRigheOrdine, InserisciNoteAutomatiche, DescProdotto,
                    TipoRiga, Magazzino, CodiceIVA, CentroDiCosto, Kkit)

            ' The inner overload signals failure with a key of zero or less. Throwing here turns
            ' that into a rollback instead of a commit.
            If ChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaOrdineAcquistoEdEventualeCreazioneListinoEdEventualeInsComponenteInCommessa")

            DBDataTran.Commit()
            DBData.Close()

            Return ChiaveRiga
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1
        Finally
            ' Closes the connection on the error paths, after the rollback above has already run.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into the body of an SQL IN clause. Quoted items become "?"
    ''' markers, and each one appends a VarChar parameter to Parametri in list order. Signed
    ''' integers are inlined as digits. For example, "'AB''C', -4" returns "?,-4" and adds the
    ''' parameter value AB'C.
    ''' </summary>
    Private Function CostruisciElencoIn(ByVal Elenco As String, ByVal Parametri As List(Of OdbcParameter)) As String
        Dim Voci As New List(Of String)
        ' The list is split on every comma, so a quoted value that contains a comma breaks into
        ' pieces that fail the quote test and throw.
        For Each Voce As String In Elenco.Split(","c)
            Dim Valore As String = Voce.Trim()
            Dim Numero As Long
            ' Requiring at least two characters stops a lone "'" from being read as both the
            ' opening and the closing quote.
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Dim Parametro As New OdbcParameter("?", OdbcType.VarChar)
                ' Strips the outer quotes and turns each doubled quote back into one, because the
                ' value goes to the driver as a parameter, not as SQL text.
                Parametro.Value = Valore.Substring(1, Valore.Length - 2).Replace("''", "'")
                Parametri.Add(Parametro)
                Voci.Add("?")
            ElseIf Long.TryParse(Valore, System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, Numero) Then
                Voci.Add(Numero.ToString(System.Globalization.CultureInfo.InvariantCulture))
            Else
                Throw New ArgumentException("Elemento non valido nell'elenco: " & Valore)
            End If
        Next
        ' Split always returns at least one item, so the result is never empty. Any invalid item
        ' throws before this point.
        Return String.Join(",", Voci)
    End Function

End Class
