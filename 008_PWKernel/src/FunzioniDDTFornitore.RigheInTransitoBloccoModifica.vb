' Reads, updates and inserts in-transit supplier DDT rows in dt_ddtfor_tran, and manages a
' per-supplier edit lock stored as rows of dt_ddtfor_blkt. Most operations come in pairs. One
' overload opens its own connection from Login.DBAziendaString, plus a transaction for writes, and
' commits or rolls back. The other takes an existing connection and transaction and does the work,
' so callers can join several steps in one transaction. Failures are logged with Utility.LogRecord
' and returned as Nothing, False, -1 or Visualizza instead of being thrown.
' ImpostaModalitaDDTInTransito combines the lock check, BloccaRecordDDTInTransito and
' SbloccaRecordDDTInTransito to decide between view and edit mode.
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTFornitore

    ' -------------------------------------------------------
    ' Aggiunge al comando un parametro per ogni elemento di una lista separata da virgole
    ' e restituisce i segnaposto da inserire nella clausola IN
    ' -------------------------------------------------------
    Private Function AggiungiParametriLista(ByVal Command As OdbcCommand, ByVal Lista As String) As String
        ' Each list element becomes one positional ODBC parameter, so placeholders must appear in
        ' the SQL in the same order the parameters are added.
        Dim Segnaposti As New List(Of String)
        ' Example: "'A''B', 3, x" gives three parameters: the string A'B, the integer 3 and the
        ' string "x", and returns "?,?,?". An empty list still yields one empty-string parameter
        ' and a single placeholder.
        For Each Elemento As String In Lista.Split(","c)
            Dim Valore As String = Elemento.Trim()
            Dim ValoreNumerico As Integer
            ' A value wrapped in single quotes loses the outer quotes, and doubled quotes inside
            ' collapse to one, so SQL-style literals are bound as plain strings.
            If Valore.Length >= 2 AndAlso Valore.StartsWith("'") AndAlso Valore.EndsWith("'") Then
                Command.Parameters.AddWithValue("?", Valore.Substring(1, Valore.Length - 2).Replace("''", "'"))
            ElseIf Integer.TryParse(Valore, ValoreNumerico) Then
                Command.Parameters.AddWithValue("?", ValoreNumerico)
            Else
                Command.Parameters.AddWithValue("?", Valore)
            End If
            Segnaposti.Add("?")
        Next
        Return String.Join(",", Segnaposti)
    End Function

    ' -------------------------------------------------------
    ' Recupera le righe DDTFornitore in transito da una lista di chiavi
    ' -------------------------------------------------------
    Public Function RecuperaRigheDDTFornitoreInTransitoDaListaChiavi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim RiTorno As New ArrayList
            Dim FunzioneCommenti As New FunzioniCommenti(Me.Login)

            ' The command is replaced when a transaction is present, before any parameter is
            ' added, so the parameters end up on the command that actually runs.
            Dim Command As OdbcCommand = New OdbcCommand("", DBdata)
            If (Not DBdataTran Is Nothing) Then
                Command = New OdbcCommand("", DBdata, DBdataTran)
            End If
            ' The key list is parameterised before the TIPORIGA list, matching the order of the
            ' placeholders in the final SQL text.
            Dim Sql As String = "SELECT * FROM dt_ddtfor_tran WHERE CHIAVE IN (" & AggiungiParametriLista(Command, ListaChiavi) & ")"
            If FiltroTipoRiga <> "" Then
                Sql &= " And TIPORIGA In (" & AggiungiParametriLista(Command, FiltroTipoRiga) & ")"
            End If
            Command.CommandText = Sql
            Dim Adapter As New OdbcDataAdapter(Command)
            Dim myDatatable As New DataTable
            Adapter.Fill(myDatatable)
            ' Each row is converted by RiempiStrutturaRigaDDTInTransito. When RecuperaNote is set,
            ' notes are first read by the row's CHIAVE over the same connection and transaction.
            For Each myDataRow As DataRow In myDatatable.Rows
                Dim ListaNote As ArrayList = Nothing
                If RecuperaNote Then
                    ListaNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, myDataRow.Item("CHIAVE"))
                End If
                RiTorno.Add((RiempiStrutturaRigaDDTInTransito(myDataRow, ListaNote)))
            Next
            RecuperaRigheDDTFornitoreInTransitoDaListaChiavi = RiTorno
        Catch ex As Exception
            ' Any failure, including a bad key list, returns Nothing rather than an empty list, so
            ' callers must check for Nothing.
            Utility.LogRecord(ex, Login.Utente)
            RecuperaRigheDDTFornitoreInTransitoDaListaChiavi = Nothing
        End Try
    End Function

    '------------------------------------------------------------------------------
    'Metodo che mi ritorna le righe ddt del fornitore in transito da una chiave della riga ordine

    Public Function RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine(ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        ' Opens a private connection and delegates to the overload with no transaction; the
        ' Finally block closes the connection even when the query fails.
        Dim DBDataTest As New OdbcConnection
        Try
            DBDataTest.ConnectionString = Me.Login.DBAziendaString
            DBDataTest.Open()
            RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine = RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine(DBDataTest, Nothing, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBDataTest.Close()
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine = Nothing
        Finally
            If DBDataTest.State <> ConnectionState.Closed Then
                DBDataTest.Close()
            End If
        End Try

    End Function

    Public Function RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try

            ' Reuses the caller's open connection without a transaction. The full overload already
            ' logs its own errors and returns Nothing.
            RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine = RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine(DBdata, Nothing, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine = (Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Returns only rows with an empty STATO for the given order key, order type and order row key,
    ''' optionally narrowed to a list of TIPORIGA values.
    ''' </summary>
    Public Function RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try

            Dim RiTorno As New ArrayList
            Dim FunzioniCommenti As New FunzioniCommenti(Me.Login)

            Dim Command As OdbcCommand
            If Not DBdataTran Is Nothing Then
                Command = New OdbcCommand("", DBdata, DBdataTran)
            Else
                Command = New OdbcCommand("", DBdata)
            End If

            ' ChiaveOrdine and ChiaveRigaOrdine are Integers, so they are concatenated as plain
            ' numbers. Only the TIPORIGA filter uses bound parameters, so it is the only source of
            ' placeholders.
            Dim Sql As String = "Select * FROM dt_ddtfor_tran WHERE STATO='' AND CHIAVEORDINE=" & ChiaveOrdine
            ' Acquisto maps to 'A', Commessa to 'C' and Produzione to 'P'; any other order type
            ' matches rows whose TIPOORDINE is empty.
            If TipoOrdine = TipoOrdine.Acquisto Then
                Sql &= " AND TIPOORDINE='A'"
            ElseIf TipoOrdine = TipoOrdine.Commessa Then
                Sql &= " AND TIPOORDINE='C'"
            ElseIf TipoOrdine = TipoOrdine.Produzione Then
                Sql &= " AND TIPOORDINE='P'"
            Else
                Sql &= " AND TIPOORDINE=''"
            End If

            If FiltroTipoRiga <> "" Then
                Sql &= " AND TIPORIGA IN (" & AggiungiParametriLista(Command, FiltroTipoRiga) & ")"
            End If

            Sql &= " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            Sql &= " ORDER BY CHIAVEORDINE"

            Command.CommandText = Sql
            Dim Adapter As New OdbcDataAdapter(Command)
            Dim myDatatable As New DataTable
            Adapter.Fill(myDatatable)
            For Each myDataRow As DataRow In myDatatable.Rows
                Dim ListaNote As ArrayList = Nothing
                If RecuperaNote Then
                    ListaNote = PrelevaNoteRigaInTransito(DBdata, DBdataTran, myDataRow.Item("CHIAVE"))
                End If
                RiTorno.Add((RiempiStrutturaRigaDDTInTransito(myDataRow, ListaNote)))
            Next

            RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine = RiTorno

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            RecuperaRigheDDTFornitoreInTransitoDaChiaveRigaOrdine = (Nothing)
        End Try

    End Function

    '--------------------------------------------------------------------------------------------------
    ' Esegue una query di update per modificare UN SOLO record in una riga di DDTFornitore in transito
    '--------------------------------------------------------------------------------------------------
    Public Function ModificaRigaDDTFornitoreInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Quantita As Decimal, MagazzinoDestinazione As String, ByVal Prezzo As Decimal, ByVal ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale) As Boolean

        Try
            ' The row is read first inside the same transaction; a result with a non-positive
            ' Chiave means the row was not found, and the method stops before any update.
            Dim RigaDDTFornitoreInTransito As RigaDDTInTransito = RecuperaRigaDDTFornitoreInTransito(DBdata, DBdataTran, Chiave, True, FunzioniCommenti.ModalitaRestituzioneNota.Html)
            If RigaDDTFornitoreInTransito.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaDDTFornitoreInTransito")
            End If

            Dim Sql As String = ""

            ''''''''''''''''''''''''''''''''''''''
            ' Testata della riga ddt fornitore tran
            ''''''''''''''''''''''''''''''''''''''
            Sql = "UPDATE dt_ddtfor_tran SET "
            ' Values are rounded to six decimals, and a decimal comma from the current culture is
            ' turned into a dot for the SQL literal. For example, 12.3456789 becomes "12,345679"
            ' under an Italian culture and then "12.345679".
            Sql += " QUANTITA = " & Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            ' The warehouse code passes through Utility.ValidateString before being placed between
            ' quotes.
            Sql += " MAGAZZINODESTINAZIONE = '" & Utility.ValidateString(MagazzinoDestinazione, MatchType.MatchSoloRigoAperto) & "',"
            Sql += " PREZZO = " & Math.Round(Prezzo, 6).ToString.Replace(",", ".") & ","
            ' Concatenating the enum writes its numeric value into the statement.
            Sql += " COMPORTAMENTOCAUSALE = " & ComportamentoCausale
            Sql += " WHERE CHIAVE=" & Chiave

            ' Update del ddtfornitore
            Dim UpdateCommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Anything other than exactly one updated row is treated as a failure. The exception
            ' is caught below and the method returns False, leaving rollback to whoever owns the
            ' transaction.
            If UpdateCommand.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaRigaDDTFornitoreInTransito_" & Chiave)
            End If

            Return True
        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            Return False
        End Try
    End Function

    '----------------------------------------------------------------------------------
    '          Funzioni per il blocco della tabella dt_ddtfor_blkt per fornitore
    '----------------------------------------------------------------------------------

    Public Function BloccaRecordDDTInTransito(ByVal Fornitore As String) As Boolean
        ' Takes the supplier lock in a transaction of its own; the transaction is committed only
        ' when the inner overload reports success and is rolled back otherwise.
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim RecordScritti As Boolean = BloccaRecordDDTInTransito(DBData, DBDataTran, Fornitore)
            If Not RecordScritti Then
                Throw New Exception("er_BloccaRecordDDTInTransito")
            End If
            DBDataTran.Commit()
            DBData.Close()
            BloccaRecordDDTInTransito = RecordScritti
        Catch Ex As Exception
            ' DBDataTran is still Nothing when opening the connection or starting the transaction
            ' failed, so there is nothing to roll back.
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(Ex, Login.Utente)
            BloccaRecordDDTInTransito = False
        Finally
            If (DBData.State <> ConnectionState.Closed) Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The lock for a supplier is a dt_ddtfor_blkt row with its CODICEFORNITORE. An existing row
    ''' makes the call return False without writing anything.
    ''' </summary>
    Public Function BloccaRecordDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Fornitore As String) As Boolean
        Dim cmd As OdbcCommand
        Dim RecordScritti As Integer
        Dim SQL As String

        Try
            SQL = "SELECT * FROM dt_ddtfor_blkt"
            SQL &= " WHERE CODICEFORNITORE='" & Utility.ValidateString(Fornitore, MatchType.MatchSoloRigoAperto) & "'"
            cmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            ' ExecuteScalar returns the first column of the first matching row, or Nothing when no
            ' row matches; Nothing converts to 0, so the insert goes ahead.
            RecordScritti = cmd.ExecuteScalar
            If RecordScritti > 0 Then
                BloccaRecordDDTInTransito = False
                Exit Function
            End If

            ' The new lock row gets INUSE 1, an empty STATO and the database's current timestamp
            ' in PWDATA.
            SQL = "INSERT INTO dt_ddtfor_blkt (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CODICEFORNITORE)"
            SQL &= " VALUES(1,?,?,"
            SQL &= "CURRENT_TIMESTAMP,?,?,"
            SQL &= "?,'',"
            SQL &= "'" & Utility.ValidateString(Fornitore, MatchType.MatchSoloRigoAperto) & "')"
            cmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            ' ODBC ignores the parameter names and binds by position, so these five values must
            ' stay in the order of the five ? marks in the VALUES list. Appending "" turns a
            ' Nothing property into an empty string.
            cmd.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            cmd.Parameters.AddWithValue("@PRGINUSE", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            cmd.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            RecordScritti = cmd.ExecuteNonQuery()
            ' Exactly one inserted row is required. Otherwise the exception is logged and the
            ' method returns False, so the caller's transaction is not committed as a successful
            ' lock.
            If RecordScritti <> 1 Then
                Throw New Exception("er_BloccaRecordDDTInTransito")
            Else
                BloccaRecordDDTInTransito = True
            End If

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            BloccaRecordDDTInTransito = False
        End Try

    End Function

    ''' <summary>
    ''' Releases locks in a transaction of its own; because the inner overload returns True even
    ''' when nothing was deleted, this normally commits unless the DELETE itself fails.
    ''' </summary>
    Public Function SbloccaRecordDDTInTransito(ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim Sbloccato As Boolean = SbloccaRecordDDTInTransito(DBData, DBDataTran, SbloccaInteroLogin, SessionID)
            If Not Sbloccato Then
                Throw New Exception("er_SbloccaRecordDDTInTransito")
            Else
                DBDataTran.Commit()
                DBData.Close()
                Return Sbloccato
            End If

        Catch Ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(Ex, Login.Utente)
            SbloccaRecordDDTInTransito = False
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The literal "SessionID" is the default that stands for the current session; any other value
    ''' releases the locks of that specific session instead.
    ''' </summary>
    Public Function SbloccaRecordDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal SbloccaInteroLogin As Boolean, Optional ByVal SessionID As String = "SessionID") As Boolean
        Dim SQL As String
        Dim cmd As OdbcCommand
        Dim RecordEliminati As Integer
        Dim UtenteInUso As String

        Try

            SQL = "DELETE FROM dt_ddtfor_blkt WHERE"

            ' When SbloccaInteroLogin is set, a LIKE prefix match on Login.IDLogin removes every
            ' lock whose USERINUSE starts with that value, not just the current session's lock.
            If SbloccaInteroLogin Then
                SQL &= " USERINUSE LIKE ?"
                UtenteInUso = Login.IDLogin & "%"
            Else
                SQL &= " USERINUSE=?"
                If SessionID = "SessionID" Then
                    UtenteInUso = Login.SessionID & ""
                Else
                    UtenteInUso = SessionID & ""
                End If
            End If

            cmd = New OdbcCommand(SQL, DBdata, DBdataTran)
            cmd.Parameters.AddWithValue("@USERINUSE", UtenteInUso)
            ' The number of deleted rows is not checked, so releasing when no lock exists still
            ' counts as success.
            RecordEliminati = cmd.ExecuteNonQuery
            SbloccaRecordDDTInTransito = True

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            SbloccaRecordDDTInTransito = False
        End Try

    End Function

    ''' <summary>
    ''' Runs the mode decision in a transaction of its own and commits whatever lock insert or
    ''' delete it made. RecordLock is passed back so the caller can see who holds the lock.
    ''' </summary>
    Public Function ImpostaModalitaDDTInTransito(ByVal Fornitore As String, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload catches its own exceptions, so the commit is reached whenever the
            ' connection and transaction opened correctly.
            Dim ModalitaScheda As ModalitaScheda = ImpostaModalitaDDTInTransito(DBData, DBDataTran, Fornitore, RecordLock, ModalitaDaImpostare)
            DBDataTran.Commit()
            DBData.Close()
            ImpostaModalitaDDTInTransito = ModalitaScheda
        Catch Ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(Ex, Login.Utente)
            ' Every failure falls back to view mode, so an error never leaves the screen editable.
            ImpostaModalitaDDTInTransito = ModalitaScheda.Visualizza
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function ImpostaModalitaDDTInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Fornitore As String, ByRef RecordLock As RecordLock, Optional ByVal ModalitaDaImpostare As String = "") As ModalitaScheda
        Try

            Dim RiTorno As New ModalitaScheda
            Dim StrCollChiavi As New StringCollection

            ' The lock is looked up by supplier code only, matching the key that
            ' BloccaRecordDDTInTransito writes.
            StrCollChiavi.Add("CODICEFORNITORE='" & Utility.ValidateString(Fornitore, MatchType.MatchSoloRigoAperto) & "'")
            RecordLock = Utility.IsDBRecordLock(DBdata, DBdataTran, StrCollChiavi, "dt_ddtfor_blkt", True)
            ' Decision table: lock held by this session and a "visualizza" request releases it.
            ' Lock held by this session and any other request keeps Modifica. Lock held by another
            ' session gives Visualizza. No lock and a "modifica" request tries to take it. No lock
            ' and any other request gives Visualizza. The comparisons ignore case.
            If RecordLock.isLock Then
                If RecordLock.UserCode = Login.SessionID Then
                    If ModalitaDaImpostare.ToLower = "visualizza" Then
                        ' Releases only the current session's lock; if the release fails, the lock
                        ' is still held, so edit mode is reported to match.
                        If SbloccaRecordDDTInTransito(DBdata, DBdataTran, False) Then
                            RiTorno = ModalitaScheda.Visualizza
                        Else
                            RiTorno = ModalitaScheda.Modifica
                        End If
                    Else
                        RiTorno = ModalitaScheda.Modifica
                    End If
                Else
                    RiTorno = ModalitaScheda.Visualizza
                End If
            Else
                If ModalitaDaImpostare.ToLower = "modifica" Then
                    ' Edit mode is granted only if this call inserted the lock row. A row inserted
                    ' meanwhile by another session makes the insert skip, and the result is
                    ' Visualizza.
                    If BloccaRecordDDTInTransito(DBdata, DBdataTran, Fornitore) Then
                        RiTorno = ModalitaScheda.Modifica
                    Else
                        RiTorno = ModalitaScheda.Visualizza
                    End If
                Else
                    RiTorno = ModalitaScheda.Visualizza
                End If
            End If

            Return RiTorno

        Catch Ex As Exception
            Utility.LogRecord(Ex, Login.Utente)
            ImpostaModalitaDDTInTransito = ModalitaScheda.Visualizza
        End Try

    End Function

    ''' <summary>
    ''' Inserts a single in-transit row in a transaction of its own, passing every argument
    ''' unchanged to the transactional overload. lottoInserito is passed ByRef so the inner call's
    ''' value reaches the caller.
    ''' </summary>
    Public Function InserisciRigaDDTFornitoreInTransito(ByVal NumeroDDT As String, ByVal DataDDT As Integer, ByVal Fornitore As String,
                                            ByVal Causale As String, ByVal MagazzinoOrigine As String, ByVal MagazzinoDestinazione As String,
                                            ByVal Prodotto As String, ByVal UnitaMisura As String, ByVal Quantita As Double, ByVal Prezzo As Decimal,
                                            ByVal ConfermaPrz As StatoConfermaPrezzo, ByVal Valuta As String, ByVal ChiaveOrdine As Integer,
                                            ByVal TipoOrdine As TipoOrdine, ByVal ChiaveRigaOrdine As Integer, ByVal CodiceCommessa As String, ByVal DescProdotto As String,
                                            ByVal TipoRiga As TipoRigaCicloAttivo, ByVal VoceDiCosto As String, ByVal InsAutoInfoLottoDaNumDDT As Boolean, ByVal CentroDiCosto As String,
                                            ByVal Kkit As Integer, ByVal DataconsegnaRichiesta As Integer, ByVal DataconsegnaConfermata As Integer, ByVal DataAppr As Integer, ByRef lottoInserito As Boolean,
                                            ByVal ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale, ByVal ChiavePrebolla As Integer, ByVal ChiaveRigaPrebolla As Integer,
                                            Optional ByVal StazioneCommessa As Integer = 0,
                                            Optional ByVal CreaComponenteInCommessa As FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa = FunzioniOrdiniAcquisto.TipoCreaComponenteInCommessa.NonCreare) As Integer
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            Dim ChiaveRigaInserita As Integer = InserisciRigaDDTFornitoreInTransito(DBData, DBDataTran, NumeroDDT, DataDDT, Fornitore,
                                            Causale, MagazzinoOrigine, MagazzinoDestinazione, Prodotto, UnitaMisura, Quantita, Prezzo, ConfermaPrz, Valuta, ChiaveOrdine,
                                            TipoOrdine, ChiaveRigaOrdine, CodiceCommessa, DescProdotto, TipoRiga, VoceDiCosto, InsAutoInfoLottoDaNumDDT,
                                            CentroDiCosto, Kkit, DataconsegnaRichiesta, DataconsegnaConfermata, DataAppr, lottoInserito, ComportamentoCausale,
                                            ChiavePrebolla, ChiaveRigaPrebolla, StazioneCommessa, CreaComponenteInCommessa)
            ' A non-positive key from the inner insert counts as failure and rolls back anything
            ' it wrote before -1 is returned.
            If ChiaveRigaInserita <= 0 Then
                Throw New Exception("er_InserisciRigaDDTFornitoreInTransito")
            End If
            DBDataTran.Commit()
            DBData.Close()
            Return ChiaveRigaInserita
        Catch Ex As Exception
            If Not DBDataTran Is Nothing Then
                DBDataTran.Rollback()
            End If
            Utility.LogRecord(Ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function


End Class
