' Reads sales order lines from the dt_ordven_tran transit table, plus one promotion line from
' dt_ordven_rows, and turns each database row into a line structure. Most lookups come in three
' overloads: one opens its own connection from Login.DBAziendaString, one takes an open
' connection, and one also takes an optional transaction; the first two pass Nothing as the
' transaction to the third. Each query filters on the company taken from Login.Azienda, and the
' latest-line lookup also accepts a null or empty DITTA. Where a FiltroTipoRiga is accepted,
' CondizioneTipoRiga turns it into an IN clause and fills a value list whose order must match the
' ? placeholders. The public methods log any exception through Utility.LogRecord and return
' Nothing instead of throwing.
Imports PWKernel
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Xml.Serialization
Imports GarnoTec

Namespace Global.PWKernel
Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Returns every transit line of the current company for one ELEMENTO value (the Cliente
    ''' argument), one CAUSALE value and one CHIAVELISTINO, as an ArrayList of structures from
    ''' RiempiStrutturaRigaOrdineInTransito ordered by RIFERIMENTICLIENTE then CHIAVE. An empty list
    ''' means no row matched. Nothing means an exception was logged, and this includes the
    ''' ArgumentException raised for a malformed FiltroTipoRiga.
    ''' </summary>
    Function RecuperaRigheOrdineVenditeInTransito(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByVal Cliente As String,
                                                  ByVal CausaleVendita As String,
                                                  Optional ByVal RecuperaNote As Boolean = False,
                                                  Optional ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html,
                                                  Optional ByVal ChiaveListino As Integer = 0,
                                                  Optional ByVal FiltroTipoRiga As String = ""
                                                  ) As ArrayList
        Try

            Dim StrSQL As String
            Dim Cmd As OdbcCommand
            Dim da As OdbcDataAdapter
            Dim dt As DataTable
            Dim RigheOrdine As New ArrayList

            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            ' The expression '' as CODICEIVA adds a constant empty CODICEIVA column to every
            ' returned row, next to the table's own columns.
            StrSQL = "SELECT *,'' as CODICEIVA FROM dt_ordven_tran WHERE DITTA=?"

            Dim ValoriTipoRiga As New ArrayList
            ' The TIPORIGA IN clause goes right after DITTA=?, so its values must be bound right
            ' after DITTA and before ELEMENTO. ODBC binds ? placeholders by position, not by
            ' parameter name.
            If Not FiltroTipoRiga = "" Then
                StrSQL = StrSQL & CondizioneTipoRiga(FiltroTipoRiga, ValoriTipoRiga)
            End If

            StrSQL = StrSQL & " AND ELEMENTO = ? "
            StrSQL = StrSQL & " AND CAUSALE = ? "
            ' ChiaveListino is an Integer, so only digits and a sign reach the SQL text. With the
            ' default 0, only rows whose CHIAVELISTINO is 0 are returned.
            StrSQL = StrSQL & " AND CHIAVELISTINO = " & ChiaveListino

            StrSQL = StrSQL & " ORDER BY RIFERIMENTICLIENTE,CHIAVE"

            ' A supplied transaction must be attached to the command, because ADO.NET will not run
            ' a command on a connection with a pending transaction unless the command is enlisted
            ' in it.
            If Not DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(StrSQL, DBdata)
            End If
            ' Appending an empty string turns a Nothing value into an empty string, so no
            ' parameter is bound to a null reference. Every string parameter in this file uses
            ' this pattern.
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Adds one TIPORIGA parameter per value parsed by CondizioneTipoRiga, in the order of
            ' its ? marks. For example, a filter of 1,2 adds two parameters between DITTA and
            ' ELEMENTO.
            For Each Valore As Object In ValoriTipoRiga
                Cmd.Parameters.AddWithValue("TIPORIGA", Valore)
            Next
            Cmd.Parameters.AddWithValue("ELEMENTO", Cliente & "")
            Cmd.Parameters.AddWithValue("CAUSALE", CausaleVendita & "")
            da = New OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)
            For Each dr As DataRow In dt.Rows
                Dim Note As ArrayList = Nothing
                ' Notes are loaded through PrelevaNoteRigaInTransito only when RecuperaNote is
                ' True, one call per row, on the same connection and transaction. Otherwise the
                ' structure receives Nothing for its notes.
                If RecuperaNote Then
                    Note = PrelevaNoteRigaInTransito(DBdata, DBdataTran, dr!CHIAVE, ModalitaRestituzioneNote)
                End If
                RigheOrdine.Add(RiempiStrutturaRigaOrdineInTransito(dr, Note))
            Next


            Return RigheOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Opens a dedicated connection from Login.DBAziendaString, runs the transaction-aware overload
    ''' with no transaction and closes the connection. The Finally block also closes it when an
    ''' exception escapes before the explicit Close, for instance from Open.
    ''' </summary>
    Function RecuperaRigheOrdineVenditeInTransito_DaSessionID(ByVal SessionID As String,
                                                  Optional ByVal FiltroTipoRiga As String = ""
                                                  ) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim dati As ArrayList = RecuperaRigheOrdineVenditeInTransito_DaSessionID(DBData, Nothing, SessionID, FiltroTipoRiga)
            DBData.Close()
            Return dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes an already open connection on with no transaction. The caller keeps ownership of the
    ''' connection and must close it.
    ''' </summary>
    Function RecuperaRigheOrdineVenditeInTransito_DaSessionID(ByRef DBdata As OdbcConnection,
                                                  ByVal SessionID As String,
                                                  Optional ByVal FiltroTipoRiga As String = ""
                                                  )
        Try
            Return RecuperaRigheOrdineVenditeInTransito_DaSessionID(DBdata, Nothing, SessionID, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns all transit lines of the current company tagged with the given SESSIONID, ordered by
    ''' PROMOZIONE, RIFERIMENTICLIENTE, CHIAVE and CODICEARTICOLO, so lines with the same PROMOZIONE
    ''' value come out together. Notes are never loaded here: each structure is built with Nothing
    ''' as its notes.
    ''' </summary>
    Function RecuperaRigheOrdineVenditeInTransito_DaSessionID(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByVal SessionID As String,
                                                  Optional ByVal FiltroTipoRiga As String = ""
                                                  ) As ArrayList
        Try

            Dim StrSQL As String
            Dim Cmd As OdbcCommand
            Dim da As OdbcDataAdapter
            Dim dt As DataTable
            Dim RigheOrdine As New ArrayList

            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            StrSQL = "SELECT *,'' as CODICEIVA FROM dt_ordven_tran WHERE DITTA=?"

            Dim ValoriTipoRiga As New ArrayList
            If Not FiltroTipoRiga = "" Then
                StrSQL = StrSQL & CondizioneTipoRiga(FiltroTipoRiga, ValoriTipoRiga)
            End If

            ' The session placeholder follows any TIPORIGA placeholders, which matches the order
            ' in which the parameters are added below.
            StrSQL = StrSQL & " AND SESSIONID = ? "

            StrSQL = StrSQL & " ORDER BY PROMOZIONE,RIFERIMENTICLIENTE,CHIAVE,CODICEARTICOLO "

            If Not DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(StrSQL, DBdata)
            End If
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            For Each Valore As Object In ValoriTipoRiga
                Cmd.Parameters.AddWithValue("TIPORIGA", Valore)
            Next
            Cmd.Parameters.AddWithValue("SESSIONID", SessionID & "")

            da = New OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)
            For Each dr As DataRow In dt.Rows
                Dim Note As ArrayList = Nothing
                RigheOrdine.Add(RiempiStrutturaRigaOrdineInTransito(dr, Note))
            Next


            Return RigheOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Handles the connection the same way as the session wrapper, but selects the lines by
    ''' UTENTEPROPRIETARIO.
    ''' </summary>
    Function RecuperaRigheOrdineVenditeInTransito_DaUtenteProprietario(ByVal UtenteProprietario As String,
                                                  Optional ByVal FiltroTipoRiga As String = ""
                                                  ) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim dati As ArrayList = RecuperaRigheOrdineVenditeInTransito_DaUtenteProprietario(DBData, Nothing, UtenteProprietario, FiltroTipoRiga)
            DBData.Close()
            Return dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes the caller's open connection on without a transaction; closing it stays with the
    ''' caller.
    ''' </summary>
    Function RecuperaRigheOrdineVenditeInTransito_DaUtenteProprietario(ByRef DBdata As OdbcConnection,
                                                  ByVal UtenteProprietario As String,
                                                  Optional ByVal FiltroTipoRiga As String = ""
                                                  )
        Try
            Return RecuperaRigheOrdineVenditeInTransito_DaUtenteProprietario(DBdata, Nothing, UtenteProprietario, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the same query shape as the SESSIONID variant, filtered by UTENTEPROPRIETARIO:
    ''' company, optional TIPORIGA list, then owner, in that placeholder order. Lines come back in
    ''' PROMOZIONE, RIFERIMENTICLIENTE, CHIAVE, CODICEARTICOLO order and never carry notes.
    ''' </summary>
    Function RecuperaRigheOrdineVenditeInTransito_DaUtenteProprietario(ByRef DBdata As OdbcConnection,
                                                  ByRef DBdataTran As OdbcTransaction,
                                                  ByVal UtenteProprietario As String,
                                                  Optional ByVal FiltroTipoRiga As String = ""
                                                  ) As ArrayList
        Try

            Dim StrSQL As String
            Dim Cmd As OdbcCommand
            Dim da As OdbcDataAdapter
            Dim dt As DataTable
            Dim RigheOrdine As New ArrayList

            Dim FunzioniCommenti As New FunzioniCommenti(Login)

            StrSQL = "SELECT *,'' as CODICEIVA FROM dt_ordven_tran WHERE DITTA=?"

            Dim ValoriTipoRiga As New ArrayList
            If Not FiltroTipoRiga = "" Then
                StrSQL = StrSQL & CondizioneTipoRiga(FiltroTipoRiga, ValoriTipoRiga)
            End If

            StrSQL = StrSQL & " AND UTENTEPROPRIETARIO = ? "

            StrSQL = StrSQL & " ORDER BY PROMOZIONE,RIFERIMENTICLIENTE,CHIAVE,CODICEARTICOLO "

            If Not DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            Else
                Cmd = New OdbcCommand(StrSQL, DBdata)
            End If
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            For Each Valore As Object In ValoriTipoRiga
                Cmd.Parameters.AddWithValue("TIPORIGA", Valore)
            Next
            Cmd.Parameters.AddWithValue("UTENTEPROPRIETARIO", UtenteProprietario & "")

            da = New OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)
            For Each dr As DataRow In dt.Rows
                Dim Note As ArrayList = Nothing
                RigheOrdine.Add(RiempiStrutturaRigaOrdineInTransito(dr, Note))
            Next


            Return RigheOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Loads one transit line by its CHIAVE on a connection opened and closed here. See the
    ''' transaction overload for what comes back when nothing matches.
    ''' </summary>
    Function RecuperaRigaOrdineVenditaInTransito(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdineInTransito
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim dati As RigaOrdineInTransito = RecuperaRigaOrdineVenditaInTransito(DBData, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)

            DBData.Close()
            Return dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection and no transaction.
    ''' </summary>
    Function RecuperaRigaOrdineVenditaInTransito(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdineInTransito
        Try
            Return RecuperaRigaOrdineVenditaInTransito(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a transit line by CHIAVE within the current company. If nothing matches, the
    ''' freshly constructed RigaOrdineInTransito is returned unchanged. A null check therefore
    ''' detects only the logged-exception case, not a miss.
    ''' </summary>
    Function RecuperaRigaOrdineVenditaInTransito(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdineInTransito
        Try

            Dim RigaOrdine As New RigaOrdineInTransito
            Dim StrSQL As String
            Dim Cmd As OdbcCommand
            Dim da As OdbcDataAdapter
            Dim dt As DataTable

            ' Chiave is an Integer, so concatenating it adds only digits and a sign to the text;
            ' DITTA remains a bound parameter.
            StrSQL = "SELECT * FROM dt_ordven_tran WHERE DITTA=? AND CHIAVE=" & Chiave
            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBdata)
            Else
                Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            da = New OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)
            ' Each row overwrites RigaOrdine, so if several rows share the key, the last one read
            ' is the one returned.
            For Each dr As DataRow In dt.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = PrelevaNoteRigaInTransito(DBdata, DBdataTran, dr!CHIAVE, ModalitaRecuperaNote)
                End If
                RigaOrdine = RiempiStrutturaRigaOrdineInTransito(dr, Note)
            Next

            Return RigaOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection to fetch the most recent transit line for one ELEMENTO and CAUSALE,
    ''' using the transaction-aware overload.
    ''' </summary>
    Function RecuperaUltimaRigaOrdineVenditaInTransito(ByVal Cliente As String,
                                                       ByVal CausaleVendita As String,
                                                       ByVal RecuperaNote As Boolean,
                                                       ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                       Optional ByVal FiltroTipoRiga As String = "") As RigaOrdineInTransito
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim dati As RigaOrdineInTransito = RecuperaUltimaRigaOrdineVenditaInTransito(DBData, Nothing, Cliente, CausaleVendita, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)

            DBData.Close()
            Return dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the latest-line lookup on the caller's open connection without a transaction.
    ''' </summary>
    Function RecuperaUltimaRigaOrdineVenditaInTransito(ByRef DBdata As OdbcConnection,
                                                       ByVal Cliente As String,
                                                       ByVal CausaleVendita As String,
                                                       ByVal RecuperaNote As Boolean,
                                                       ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                       Optional ByVal FiltroTipoRiga As String = "") As RigaOrdineInTransito
        Try
            Return RecuperaUltimaRigaOrdineVenditaInTransito(DBdata, Nothing, Cliente, CausaleVendita, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds the transit line with the highest PWDATA among rows matching the company, an empty or
    ''' null STATO, the ELEMENTO and CAUSALE values and the optional TIPORIGA list, then builds its
    ''' structure with optional notes. When several rows share that PWDATA, only the first row read
    ''' is used, and without an ORDER BY the database decides which one that is. A miss yields the
    ''' empty new structure.
    ''' </summary>
    Function RecuperaUltimaRigaOrdineVenditaInTransito(ByRef DBdata As OdbcConnection,
                                                       ByRef DBdataTran As OdbcTransaction,
                                                       ByVal Cliente As String,
                                                       ByVal CausaleVendita As String,
                                                       ByVal RecuperaNote As Boolean,
                                                       ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                       Optional ByVal FiltroTipoRiga As String = "") As RigaOrdineInTransito
        Try

            Dim RigaOrdine As New RigaOrdineInTransito

            Dim StrSQL As String
            Dim Cmd As OdbcCommand
            Dim da As OdbcDataAdapter
            Dim dt As DataTable

            ' Unlike the other queries, this one also accepts rows with a null or empty DITTA, and
            ' it considers only rows whose STATO is null or empty.
            StrSQL = "SELECT *,'' as CODICEIVA FROM dt_ordven_tran WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            Dim ValoriTipoRiga As New ArrayList
            Dim CondizioneFiltro As String = ""
            If Not FiltroTipoRiga = "" Then
                CondizioneFiltro = CondizioneTipoRiga(FiltroTipoRiga, ValoriTipoRiga)
                StrSQL = StrSQL & CondizioneFiltro
            End If

            StrSQL = StrSQL & " AND ELEMENTO = ? "
            StrSQL = StrSQL & " AND CAUSALE = ? "
            ' The subquery repeats every outer condition so that MAX(PWDATA) is taken over exactly
            ' the same set of rows. It therefore repeats every placeholder as well.
            StrSQL = StrSQL & " AND PWDATA = (SELECT MAX(PWDATA) FROM dt_ordven_tran WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            ' CondizioneFiltro is reused rather than rebuilt, so ValoriTipoRiga holds one set of
            ' values that is bound twice, once for each IN clause.
            If Not FiltroTipoRiga = "" Then
                StrSQL = StrSQL & CondizioneFiltro
            End If

            StrSQL = StrSQL & " AND ELEMENTO = ? "
            StrSQL = StrSQL & " AND CAUSALE = ? "
            StrSQL = StrSQL & " )"

            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBdata)
            Else
                Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' Parameters follow placeholder order: outer DITTA, outer TIPORIGA values, outer
            ' ELEMENTO and CAUSALE, then the same groups again for the subquery. With a filter of
            ' 1,2 the command gets ten parameters. The names ending in 2 are only labels.
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            For Each Valore As Object In ValoriTipoRiga
                Cmd.Parameters.AddWithValue("TIPORIGA", Valore)
            Next
            Cmd.Parameters.AddWithValue("ELEMENTO", Cliente & "")
            Cmd.Parameters.AddWithValue("CAUSALE", CausaleVendita & "")
            Cmd.Parameters.AddWithValue("DITTA2", Login.Azienda & "")
            For Each Valore As Object In ValoriTipoRiga
                Cmd.Parameters.AddWithValue("TIPORIGA2", Valore)
            Next
            Cmd.Parameters.AddWithValue("ELEMENTO2", Cliente & "")
            Cmd.Parameters.AddWithValue("CAUSALE2", CausaleVendita & "")

            da = New OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)
            For Each dr As DataRow In dt.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = PrelevaNoteRigaInTransito(DBdata, DBdataTran, dr!CHIAVE, ModalitaRestituzioneNote)
                End If
                RigaOrdine = RiempiStrutturaRigaOrdineInTransito(dr, Note)
                ' Only the first row is converted, and notes are loaded for that row alone.
                Exit For
            Next

            Return RigaOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection to fetch the first transit line of a session for one article code,
    ''' choosing promotion or non-promotion lines.
    ''' </summary>
    Function RecuperaRigaOrdineVenditaInTransito_DaSessionID(ByVal SessionID As String,
                                                             ByVal Prodotto As String,
                                                             ByVal RecuperaNote As Boolean,
                                                             ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                             ByVal Promozione As Boolean) As RigaOrdineInTransito
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim dati As RigaOrdineInTransito = RecuperaRigaOrdineVenditaInTransito_DaSessionID(DBData, Nothing, SessionID, Prodotto, RecuperaNote, ModalitaRecuperaNote, Promozione)

            DBData.Close()
            Return dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction.
    ''' </summary>
    Function RecuperaRigaOrdineVenditaInTransito_DaSessionID(ByRef DBdata As OdbcConnection,
                                                             ByVal SessionID As String,
                                                             ByVal Prodotto As String,
                                                             ByVal RecuperaNote As Boolean,
                                                             ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                             ByVal Promozione As Boolean) As RigaOrdineInTransito
        Try
            Return RecuperaRigaOrdineVenditaInTransito_DaSessionID(DBdata, Nothing, SessionID, Prodotto, RecuperaNote, ModalitaRecuperaNote, Promozione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects rows of the current company with the given SESSIONID and CODICEARTICOLO, keeps
    ''' promotion or non-promotion lines according to Promozione, and converts the one with the
    ''' lowest CHIAVE, because of the ORDER BY and the early exit. A miss returns the empty new
    ''' structure.
    ''' </summary>
    Function RecuperaRigaOrdineVenditaInTransito_DaSessionID(ByRef DBdata As OdbcConnection,
                                                             ByRef DBdataTran As OdbcTransaction,
                                                             ByVal SessionID As String,
                                                             ByVal Prodotto As String,
                                                             ByVal RecuperaNote As Boolean,
                                                             ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                             ByVal Promozione As Boolean) As RigaOrdineInTransito
        Try

            Dim RigaOrdine As New RigaOrdineInTransito

            Dim StrSQL As String
            Dim Cmd As OdbcCommand
            Dim da As OdbcDataAdapter
            Dim dt As DataTable

            StrSQL = "SELECT * FROM dt_ordven_tran WHERE SESSIONID=? AND DITTA=? AND CODICEARTICOLO=?"

            ' When Promozione is True, rows with any non-zero PROMOZIONE are kept; when False,
            ' only rows where it is exactly 0. Under SQL comparison rules a null PROMOZIONE
            ' matches neither branch.
            If Promozione Then
                StrSQL = StrSQL & " AND PROMOZIONE<>0"
            Else
                StrSQL = StrSQL & " AND PROMOZIONE=0"
            End If
            StrSQL = StrSQL & " ORDER BY CHIAVE"

            If DBdataTran Is Nothing Then
                Cmd = New OdbcCommand(StrSQL, DBdata)
            Else
                Cmd = New OdbcCommand(StrSQL, DBdata, DBdataTran)
            End If
            ' Parameters are bound in the order of the three placeholders: SESSIONID, DITTA,
            ' CODICEARTICOLO.
            Cmd.Parameters.AddWithValue("SESSIONID", SessionID & "")
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("CODICEARTICOLO", Prodotto & "")

            da = New OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)
            For Each dr As DataRow In dt.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = PrelevaNoteRigaInTransito(DBdata, DBdataTran, dr!CHIAVE, ModalitaRecuperaNote)
                End If
                RigaOrdine = RiempiStrutturaRigaOrdineInTransito(dr, Note)
                Exit For
            Next

            Return RigaOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Reads from dt_ordven_rows instead of the transit table. For one CHIAVEORDINE and article
    ''' code, it takes the promotion line (PROMOZIONE&lt;&gt;0) with the lowest CHIAVE and fills it
    ''' through RiempiStrutturaRigaOrdine without notes. The command is not attached to any
    ''' transaction, and a miss returns an empty new RigaOrdine.
    ''' </summary>
    Function RecuperaRigaOrdineVenditaBasePromozioneDaOrdine(ByRef DBdata As OdbcConnection,
                                                             ByVal ChiaveOrdine As String,
                                                             ByVal Prodotto As String) As RigaOrdine
        Try

            Dim RigaOrdine As New RigaOrdine

            Dim StrSQL As String
            Dim Cmd As OdbcCommand
            Dim da As OdbcDataAdapter
            Dim dt As DataTable

            StrSQL = "SELECT * FROM dt_ordven_rows WHERE CHIAVEORDINE=? AND DITTA=? AND CODICEARTICOLO=?"
            StrSQL = StrSQL & " AND PROMOZIONE<>0"
            StrSQL = StrSQL & " ORDER BY CHIAVE"

            Cmd = New OdbcCommand(StrSQL, DBdata)
            ' ChiaveOrdine is a String and is bound as text, following placeholder order
            ' CHIAVEORDINE, DITTA, CODICEARTICOLO.
            Cmd.Parameters.AddWithValue("CHIAVEORDINE", ChiaveOrdine & "")
            Cmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Cmd.Parameters.AddWithValue("CODICEARTICOLO", Prodotto & "")

            da = New OdbcDataAdapter(Cmd)
            dt = New DataTable
            da.Fill(dt)
            For Each dr As DataRow In dt.Rows
                Dim Note As ArrayList = Nothing
                RigaOrdine = RiempiStrutturaRigaOrdine(dr, Note)
                Exit For
            Next

            Return RigaOrdine

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Opens its own connection and calls the connection-and-transaction overload with no
    ''' transaction, to fetch one line of an owner for an article code with the given promotion
    ''' choice.
    ''' </summary>
    Function RecuperaRigaOrdineVenditaInTransito_DaUtenteProprietario(ByVal UtenteProprietario As String,
                                                             ByVal Prodotto As String,
                                                             ByVal RecuperaNote As Boolean,
                                                             ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                             ByVal Promozione As Boolean) As RigaOrdineInTransito
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim dati As RigaOrdineInTransito = RecuperaRigaOrdineVenditaInTransito_DaUtenteProprietario(DBData, Nothing, UtenteProprietario, Prodotto, RecuperaNote, ModalitaRecuperaNote, Promozione)

            DBData.Close()
            Return dati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes the caller's open connection on with no transaction.
    ''' </summary>
    Function RecuperaRigaOrdineVenditaInTransito_DaUtenteProprietario(ByRef DBdata As OdbcConnection,
                                                             ByVal UtenteProprietario As String,
                                                             ByVal Prodotto As String,
                                                             ByVal RecuperaNote As Boolean,
                                                             ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota,
                                                             ByVal Promozione As Boolean) As RigaOrdineInTransito
        Try
            Return RecuperaRigaOrdineVenditaInTransito_DaUtenteProprietario(DBdata, Nothing, UtenteProprietario, Prodotto, RecuperaNote, ModalitaRecuperaNote, Promozione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses the TIPORIGA filter into SQL text and values. Tokens are separated by commas or
    ''' whitespace. A single-quoted token is text, where '' stands for one quote. Any other token
    ''' runs to the next comma, is trimmed and becomes an Integer, or else a Decimal, both read with
    ''' the invariant culture. Each token adds one value to Valori and one ? to the clause. For 1,
    ''' 'A''B', 2.5 it returns " AND TIPORIGA IN (?,?,?)", with Valori holding 1, A'B and 2.5.
    ''' </summary>
    Private Function CondizioneTipoRiga(ByVal Filtro As String, ByVal Valori As ArrayList) As String
        Dim Segnaposti As New System.Text.StringBuilder
        Dim i As Integer = 0
        While i < Filtro.Length
            Dim c As Char = Filtro(i)
            ' Separators are skipped one character at a time, so repeated commas or spaces between
            ' tokens create no empty value.
            If Char.IsWhiteSpace(c) OrElse c = ","c Then
                i += 1
                Continue While
            End If
            ' A quoted token is read up to the closing quote. A doubled quote is an escaped quote
            ' and does not end the text.
            If c = "'"c Then
                Dim Testo As New System.Text.StringBuilder
                Dim Chiuso As Boolean = False
                i += 1
                While i < Filtro.Length
                    If Filtro(i) = "'"c Then
                        If i + 1 < Filtro.Length AndAlso Filtro(i + 1) = "'"c Then
                            Testo.Append("'"c)
                            i += 2
                        Else
                            i += 1
                            Chiuso = True
                            Exit While
                        End If
                    Else
                        Testo.Append(Filtro(i))
                        i += 1
                    End If
                End While
                ' A quote that never closes, as in 'abc, throws ArgumentException. The calling
                ' query's Catch logs it and returns Nothing.
                If Not Chiuso Then Throw New ArgumentException("FiltroTipoRiga")
                Valori.Add(Testo.ToString())
            Else
                ' An unquoted token ends only at the next comma, so text with an inner space such
                ' as 1 2 stays one token and fails both parses.
                Dim Fine As Integer = Filtro.IndexOf(","c, i)
                If Fine < 0 Then Fine = Filtro.Length
                Dim Testo As String = Filtro.Substring(i, Fine - i).Trim()
                Dim Intero As Integer
                Dim Numero As Decimal
                ' Integer is tried first, so 3 binds as an Integer. A value like 2.5, or one too
                ' large for Integer, binds as a Decimal. Thousands separators and exponents are
                ' rejected.
                If Integer.TryParse(Testo, System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, Intero) Then
                    Valori.Add(Intero)
                ElseIf Decimal.TryParse(Testo, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, Numero) Then
                    Valori.Add(Numero)
                Else
                    Throw New ArgumentException("FiltroTipoRiga")
                End If
                ' i moves to the comma itself, or to the end of the text, and the separator check
                ' then skips that comma.
                i = Fine
            End If
            ' One ? is written per value added above, so the number of placeholders always equals
            ' the number of values bound by the caller.
            If Segnaposti.Length > 0 Then Segnaposti.Append(",")
            Segnaposti.Append("?")
        End While
        Return " AND TIPORIGA IN (" & Segnaposti.ToString() & ")"
    End Function

End Class
End Namespace
