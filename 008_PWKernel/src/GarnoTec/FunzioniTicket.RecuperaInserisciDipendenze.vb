' Reads and inserts dependency links between tickets, or between saved models when a Modello flag
' is set, and maps each database row into a Dipendenza value. Each public entry comes in layers:
' one overload opens its own ODBC connection from Login.DBAziendaString, one reuses a caller's
' connection with no transaction, and one takes both and does the work, mostly through a shared
' private routine. Reads log failures through Utility.LogRecord and return Nothing instead of
' throwing, so callers must test for Nothing. Inserts return an empty string on success and an er_
' code otherwise.
Imports PWKernel
Imports System.ComponentModel
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports GarnoTec

Namespace Global.PWKernel
Partial Public Class FunzioniTicket

    'Operazioni con le Dipendenze

    Private Function RiempiStrutturaDipendenza(ByVal RigheDati As IEnumerator) As Dipendenza
        ' Reads the row the enumerator currently points at, so the caller must already have called
        ' MoveNext and got True. Current is read late-bound, as a row indexed by column name.
        Try
            Dim Struttura As Dipendenza = Nothing

            ' These columns are required: a missing column or a value that can't be converted
            ' raises an error, and the catch turns that into a logged Nothing.
            Struttura.Chiave = RigheDati.Current("CHIAVE")
            ' The name of the ticket key column comes from CodContatoreTicket rather than from a
            ' literal.
            Struttura.ChiaveTicket = RigheDati.Current(CodContatoreTicket)
            Struttura.ChiaveTicketDipendente = RigheDati.Current("TICKETDIPENDENTE")
            Struttura.Tipo = RigheDati.Current("TIPODIPENDENZA")
            Struttura.NonBloccante = RigheDati.Current("NONBLOCCANTE")
            Struttura.GeneraNotifica = RigheDati.Current("GENERANOTIFICA")

            ' Optional status columns are read only when the result set has them, so one filler
            ' serves both the view and the saved-model table; an absent column leaves its flag at
            ' the default. Each value is a count turned into a flag by > 0, so 2 gives True and 0
            ' gives False.
            If RigheDati.Current.Table.Columns.Contains("FATTOINCORSO") Then Struttura.OrigineMaiAperto = RigheDati.Current("FATTOINCORSO") > 0
            If RigheDati.Current.Table.Columns.Contains("ORIGINECHIUSO") Then Struttura.OrigineChiuso = RigheDati.Current("ORIGINECHIUSO") > 0
            If RigheDati.Current.Table.Columns.Contains("ORIGINECHIUSOPOS") Then Struttura.OrigineChiusoPos = RigheDati.Current("ORIGINECHIUSOPOS") > 0

            ' The Dipendente flags are filled by the same rule from their own optional columns.
            If RigheDati.Current.Table.Columns.Contains("MAIAPERTO") Then Struttura.DipendenteMaiAperto = RigheDati.Current("MAIAPERTO") > 0
            If RigheDati.Current.Table.Columns.Contains("DIPENDENTECHIUSO") Then Struttura.DipendenteChiuso = RigheDati.Current("DIPENDENTECHIUSO") > 0
            If RigheDati.Current.Table.Columns.Contains("DIPENDENTECHIUSOPOS") Then Struttura.DipendenteChiusoPos = RigheDati.Current("DIPENDENTECHIUSOPOS") > 0

            RiempiStrutturaDipendenza = Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' A failed fill yields Nothing, and the list readers below reject it instead of adding
            ' it.
            RiempiStrutturaDipendenza = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same mapping as the enumerator overload, taken from a DataRow already in hand; when columns
    ''' change, both overloads must change together.
    ''' </summary>
    Private Function RiempiStrutturaDipendenza(ByVal Riga As DataRow) As Dipendenza
        Try
            Dim Struttura As Dipendenza = Nothing

            Struttura.Chiave = Riga("CHIAVE")
            Struttura.ChiaveTicket = Riga(CodContatoreTicket)
            Struttura.ChiaveTicketDipendente = Riga("TICKETDIPENDENTE")
            Struttura.Tipo = Riga("TIPODIPENDENZA")
            Struttura.NonBloccante = Riga("NONBLOCCANTE")
            Struttura.GeneraNotifica = Riga("GENERANOTIFICA")

            If Riga.Table.Columns.Contains("FATTOINCORSO") Then Struttura.OrigineMaiAperto = Riga("FATTOINCORSO") > 0
            If Riga.Table.Columns.Contains("ORIGINECHIUSO") Then Struttura.OrigineChiuso = Riga("ORIGINECHIUSO") > 0
            If Riga.Table.Columns.Contains("ORIGINECHIUSOPOS") Then Struttura.OrigineChiusoPos = Riga("ORIGINECHIUSOPOS") > 0

            If Riga.Table.Columns.Contains("MAIAPERTO") Then Struttura.DipendenteMaiAperto = Riga("MAIAPERTO") > 0
            If Riga.Table.Columns.Contains("DIPENDENTECHIUSO") Then Struttura.DipendenteChiuso = Riga("DIPENDENTECHIUSO") > 0
            If Riga.Table.Columns.Contains("DIPENDENTECHIUSOPOS") Then Struttura.DipendenteChiusoPos = Riga("DIPENDENTECHIUSOPOS") > 0

            RiempiStrutturaDipendenza = Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaDipendenza = Nothing
        End Try
    End Function

    Public Function RecuperaDipendenza(ByVal Chiave As Integer) As Dipendenza
        ' This overload owns its connection: it opens it here, closes it on success, and closes it
        ' again in Finally if an error left it open.
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            ' No transaction is passed, so the lookup runs outside any transaction.
            RecuperaDipendenza = RecuperaDipendenza(DBdata, Nothing, Chiave)
            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendenza = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaDipendenza(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As Dipendenza
        Try
            ' Uses the caller's open connection without a transaction and leaves it open for the
            ' caller.
            RecuperaDipendenza = RecuperaDipendenza(DBdata, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendenza = Nothing
        End Try
    End Function

    Public Function RecuperaDipendenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As Dipendenza
        Try
            ' Chiave is an Integer, so it is concatenated as a number; the DITTA condition comes
            ' from Utility.SQL_DittaStato and precedes the key filter.
            Dim CmdSql As String = "SELECT * FROM vl_ticket_dipe WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") & " AND CHIAVE=" & Chiave
            Dim Righe As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, CmdSql, Nothing)
            Dim Struttura As Dipendenza = Nothing
            ' Only the first matching row is used. With no match, Struttura stays Nothing and that
            ' is returned, the same value as on failure.
            If Righe.MoveNext = True Then Struttura = RiempiStrutturaDipendenza(Righe)

            RecuperaDipendenza = Struttura

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendenza = Nothing
        End Try
    End Function

    Public Function RecuperaDipendenzeProject(ByVal ChiaveTicket As Integer) As List(Of Dipendenza)
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            ' Delegates with no transaction; the inner call logs its own errors and returns
            ' Nothing, so this catch mostly covers a failed Open.
            RecuperaDipendenzeProject = RecuperaDipendenzeProject(DBdata, Nothing, ChiaveTicket)
            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendenzeProject = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaDipendenzeProject(ByRef DBdata As OdbcConnection, ByVal ChiaveTicket As Integer) As List(Of Dipendenza)
        Try
            RecuperaDipendenzeProject = RecuperaDipendenzeProject(DBdata, Nothing, ChiaveTicket)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendenzeProject = Nothing
        End Try
    End Function

    Public Function RecuperaDipendenzeProject(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer) As List(Of Dipendenza)
        ' Ticket variant: the shared routine reads the vl_ticket_dipe view.
        Return RecuperaDipendenzeProject(DBdata, DBdataTran, ChiaveTicket, False)
    End Function

    Public Function RecuperaDipendenzeModello(ByVal ChiaveModello As Integer) As List(Of Dipendenza)
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            RecuperaDipendenzeModello = RecuperaDipendenzeModello(DBdata, Nothing, ChiaveModello)
            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendenzeModello = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaDipendenzeModello(ByRef DBdata As OdbcConnection, ByVal ChiaveModello As Integer) As List(Of Dipendenza)
        Try
            RecuperaDipendenzeModello = RecuperaDipendenzeModello(DBdata, Nothing, ChiaveModello)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendenzeModello = Nothing
        End Try
    End Function

    Public Function RecuperaDipendenzeModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveModello As Integer) As List(Of Dipendenza)
        ' Models reuse the ticket routine, which passing True switches to the dt_ticket_save_dipe
        ' table.
        Return RecuperaDipendenzeProject(DBdata, DBdataTran, ChiaveModello, True)
    End Function

    Private Function RecuperaDipendenzeProject(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal Modello As Boolean) As List(Of Dipendenza)
        Try
            ' Matches rows whose TICKETDIPENDENTE is the given key, meaning links in which this
            ' ticket or model is the dependent side; RecuperaDipendentiProject matches the TICKET
            ' column instead. With Modello the same columns are read from the saved-model table.
            Dim CmdSql As String = "SELECT * FROM " & If(Modello, "dt_ticket_save_dipe", "vl_ticket_dipe") & " WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") & " AND TICKETDIPENDENTE=" & ChiaveTicket
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, CmdSql, Nothing)
            Dim Elenco As New List(Of Dipendenza)
            Dim Struttura As Dipendenza = Nothing
            While Righe.MoveNext
                Struttura = RiempiStrutturaDipendenza(Righe)
                ' A failed fill either reads as a nonpositive key or throws when read as Nothing.
                ' Both paths reach the catch, so the caller gets Nothing rather than a partial
                ' list.
                If Struttura.Chiave <= 0 Then Throw New Exception("er_RiempiStrutturaDipendenza")
                Elenco.Add(Struttura)
            End While

            ' No matching rows gives an empty list, not Nothing, so callers can tell "no links"
            ' apart from a failure.
            RecuperaDipendenzeProject = Elenco

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendenzeProject = Nothing
        End Try
    End Function

    ''' <summary>Cerca tutti i dipendenti del ticket</summary>
    Public Function RecuperaDipendentiProject(ByVal ChiaveTicket As Integer) As List(Of Dipendenza)
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            ' Same connection handling as the other self-connecting readers: opened here and
            ' always closed before returning.
            RecuperaDipendentiProject = RecuperaDipendentiProject(DBdata, Nothing, ChiaveTicket)
            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendentiProject = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>Cerca tutti i dipendenti del ticket</summary>
    Public Function RecuperaDipendentiProject(ByRef DBdata As OdbcConnection, ByVal ChiaveTicket As Integer) As List(Of Dipendenza)
        Try
            RecuperaDipendentiProject = RecuperaDipendentiProject(DBdata, Nothing, ChiaveTicket)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendentiProject = Nothing
        End Try
    End Function

    ''' <summary>Cerca tutti i dipendenti del ticket</summary>
    Public Function RecuperaDipendentiProject(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer) As List(Of Dipendenza)
        ' Ticket variant of the TICKET-column lookup, with the model flag False.
        Return RecuperaDipendentiProject(DBdata, DBdataTran, ChiaveTicket, False)
    End Function

    ''' <summary>Cerca tutti i dipendenti del modello</summary>
    Public Function RecuperaDipendentiModello(ByVal ChiaveModello As Integer) As List(Of Dipendenza)
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            RecuperaDipendentiModello = RecuperaDipendentiModello(DBdata, Nothing, ChiaveModello)
            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendentiModello = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>Cerca tutti i dipendenti del modello</summary>
    Public Function RecuperaDipendentiModello(ByRef DBdata As OdbcConnection, ByVal ChiaveModello As Integer) As List(Of Dipendenza)
        Try
            RecuperaDipendentiModello = RecuperaDipendentiModello(DBdata, Nothing, ChiaveModello)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendentiModello = Nothing
        End Try
    End Function

    ''' <summary>Cerca tutti i dipendenti del modello</summary>
    Public Function RecuperaDipendentiModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveModello As Integer) As List(Of Dipendenza)
        ' Model keys go through the ticket routine with the flag True, so the query reads
        ' dt_ticket_save_dipe.
        Return RecuperaDipendentiProject(DBdata, DBdataTran, ChiaveModello, True)
    End Function

    ''' <summary>Cerca tutti i dipendenti del ticket (ChiaveTicket = Chiave del Ticket o ChiaveModello = Chiave del Modello)</summary>
    Private Function RecuperaDipendentiProject(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal Modello As Boolean) As List(Of Dipendenza)
        Try
            ' Same as the dependency reader except that the filter is on TICKET, so it returns the
            ' links that start from this ticket or model.
            Dim CmdSql As String = "SELECT * FROM " & If(Modello, "dt_ticket_save_dipe", "vl_ticket_dipe") & " WHERE " & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "") & " AND TICKET=" & ChiaveTicket
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, CmdSql, Nothing)
            Dim Elenco As New List(Of Dipendenza)
            Dim Struttura As Dipendenza = Nothing
            While Righe.MoveNext
                Struttura = RiempiStrutturaDipendenza(Righe)
                ' Same all-or-nothing rule as in RecuperaDipendenzeProject: one bad row discards
                ' the whole list.
                If Struttura.Chiave <= 0 Then Throw New Exception("er_RiempiStrutturaDipendenza")
                Elenco.Add(Struttura)
            End While

            RecuperaDipendentiProject = Elenco

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDipendentiProject = Nothing
        End Try
    End Function

    Public Function InserisciDipendenza(ByVal ChiaveTicket As Integer, ByVal ChiaveTicketDipendente As Integer, ByVal Tipo As TipoDipendenza, ByVal NonBloccante As Boolean, ByVal GeneraNotifica As Boolean) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            ' Everything the inner insert writes runs in this single transaction, which is
            ' committed only when the insert reports success.
            DBdataTran = DBdata.BeginTransaction

            Dim Res As String = InserisciDipendenza(DBdata, DBdataTran, ChiaveTicket, ChiaveTicketDipendente, Tipo, NonBloccante, GeneraNotifica)
            ' A non-empty result is an error code. Returning here skips Commit, and Finally then
            ' closes the connection with the work still uncommitted.
            If Res <> "" Then Return Res

            DBdataTran.Commit()
            DBdata.Close()

            Return ""

        Catch ex As Exception
            ' DBdataTran is still Nothing only if Open or BeginTransaction failed, and then there
            ' is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' An exception whose message starts with er_ is passed on as the code; any other error
            ' becomes the generic er_inseriscidipendenza.
            Return If(ex.Message.StartsWith("er_"), ex.Message, "er_inseriscidipendenza")
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function InserisciDipendenza(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveTicket As Integer, ByVal ChiaveTicketDipendente As Integer, ByVal Tipo As TipoDipendenza, ByVal NonBloccante As Boolean, ByVal GeneraNotifica As Boolean) As String
        ' Ticket insert: the shared routine is called with the model flag False, inside the
        ' caller's transaction, which the caller must commit.
        Return InserisciDipendenza(DBdata, DBdataTran, ChiaveTicket, ChiaveTicketDipendente, Tipo, NonBloccante, GeneraNotifica, False)
    End Function

    Public Function InserisciDipendenzaModello(ByVal ChiaveModello As Integer, ByVal ChiaveModelloDipendente As Integer, ByVal Tipo As TipoDipendenza, ByVal NonBloccante As Boolean, ByVal GeneraNotifica As Boolean) As String
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            ' Same transaction pattern as InserisciDipendenza: a single commit covers the whole
            ' insert.
            DBdataTran = DBdata.BeginTransaction

            Dim Res As String = InserisciDipendenzaModello(DBdata, DBdataTran, ChiaveModello, ChiaveModelloDipendente, Tipo, NonBloccante, GeneraNotifica)
            ' On an error code the transaction is left uncommitted and the code goes back to the
            ' caller.
            If Res <> "" Then Return Res

            DBdataTran.Commit()
            DBdata.Close()

            Return ""

        Catch ex As Exception
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ' Uses the same generic code as ticket inserts, so callers can't tell from the code
            ' which kind of insert failed.
            Return If(ex.Message.StartsWith("er_"), ex.Message, "er_inseriscidipendenza")
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function InserisciDipendenzaModello(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveModello As Integer, ByVal ChiaveModelloDipendente As Integer, ByVal Tipo As TipoDipendenza, ByVal NonBloccante As Boolean, ByVal GeneraNotifica As Boolean) As String
        ' Model keys go through the same insert routine with the flag True.
        Return InserisciDipendenza(DBdata, DBdataTran, ChiaveModello, ChiaveModelloDipendente, Tipo, NonBloccante, GeneraNotifica, True)
    End Function

End Class
End Namespace
