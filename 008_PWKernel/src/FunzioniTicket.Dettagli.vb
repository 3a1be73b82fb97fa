' Reads and writes the per-user access stamps and the ordered detail rows of tickets over ODBC,
' and finds the approval ticket tied to a referenced record. Most operations come in up to three
' overloads. One opens its own connection from Login.DBAziendaString and, for writes, its own
' transaction that it commits or rolls back. One takes an open connection, and one also takes a
' transaction and runs the actual SQL. When UsaDittaNuovo is set, queries and writes are limited
' to rows whose DITTA is null, empty or Login.Azienda, and inserts stamp that company. Exceptions
' inside the Try blocks are logged through Utility.LogRecord and turned into Nothing, False or -1,
' so an inner failure is usually logged again by the outer overload.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports TelnoVan.Extensions
Imports ConvalidateSerialKey.Convalidate
Imports System.Web.Configuration
Imports System.Web

Partial Public Class FunzioniTicket

#Region "Dichiarazioni"
#End Region

#Region "Gestione Ticket"

#Region "Utility"

    ''' <summary>
    ''' Finds the approval ticket for a referenced record. The ticket needs an activity in
    ''' dt_ticket_att whose TIPORIFERIMENTO and CHIAVETESTATARIFERIMENTO match, and a type whose
    ''' an_ticket_tipologia.CATEGORIA is 1. Because the WHERE clause tests columns of both joined
    ''' tables, tickets without a matching activity or type row drop out just as with inner joins.
    ''' If several rows match, for example a ticket with two matching activities, each is built in
    ''' turn and only the last one read is returned. With no match the result is Nothing.
    ''' </summary>
    Public Function RecuperaTicketApprovazioneDaRiferimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, TipoRiferimento As TipoRiferimentoAttivita, ChiaveRiferimento As Integer) As Ticket
        Try

            Dim Sql As String

            Sql = " SELECT * FROM dt_ticket"
            Sql = Sql & " LEFT OUTER JOIN dt_ticket_att ON dt_ticket_att.CHIAVETICKET = dt_ticket.CHIAVE"
            Sql = Sql & " LEFT OUTER JOIN an_ticket_tipologia ON an_ticket_tipologia.CODICE = dt_ticket.TIPO"
            Sql = Sql & " WHERE dt_ticket_att.CHIAVETESTATARIFERIMENTO=" & ChiaveRiferimento
            Sql = Sql & " AND dt_ticket_att.TIPORIFERIMENTO = " & TipoRiferimento
            Sql = Sql & " AND an_ticket_tipologia.CATEGORIA = " & 1

            If UsaDittaNuovo Then
                Sql = Sql & " AND (dt_ticket.DITTA IS NULL OR dt_ticket.DITTA='' OR dt_ticket.DITTA='" & Login.Azienda & "')"
            End If

            ' RiempiStrutturaTicket receives the enumerator itself, so it reads from whichever row
            ' MoveNext has just positioned.
            Dim RigheDati As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)

            Dim TmpTicket As Ticket = Nothing
            While RigheDati.MoveNext
                TmpTicket = RiempiStrutturaTicket(RigheDati)
            End While

            Return TmpTicket
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Note"

#Region "Accessi Note"

    ''' <summary>
    ''' Builds an AccessoAttivita from the reader's current row. DATAULTMOD is copied only when it
    ''' is not DBNull, so a null timestamp leaves the object's default value. CHIAVETICKET and
    ''' UTENTE are converted without a null check, so a null there throws, is logged, and Nothing is
    ''' returned.
    ''' </summary>
    Private Function RiempiStrutturaAccessoAttivita(ByRef DBRead As OdbcDataReader) As AccessoAttivita
        Try
            Dim TmpAttivita As New AccessoAttivita
            TmpAttivita.KTicket = CInt(DBRead("CHIAVETICKET"))
            TmpAttivita.CodUtente = CStr(DBRead("UTENTE"))
            If Not DBRead("DATAULTMOD") Is System.DBNull.Value Then
                TmpAttivita.DataUltMod = CDate(DBRead("DATAULTMOD"))
            End If
            RiempiStrutturaAccessoAttivita = TmpAttivita
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaAccessoAttivita = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to the company database, delegates with no transaction, then closes
    ''' it. The Finally block closes it again if an exception left it open; State 0 is
    ''' ConnectionState.Closed.
    ''' </summary>
    Public Function RecuperaAccessoAttivita(ByVal Kticket As Integer, ByVal Utente As String) As AccessoAttivita
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            RecuperaAccessoAttivita = RecuperaAccessoAttivita(DBData, Nothing, Kticket, Utente)
            DBData.Close()
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            RecuperaAccessoAttivita = Nothing
        Finally
            If DBData.State <> 0 Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For callers that already hold an open connection; the query runs outside any transaction.
    ''' </summary>
    Public Function RecuperaAccessoAttivita(ByRef DBdata As OdbcConnection, ByVal Kticket As Integer, ByVal Utente As String) As AccessoAttivita
        Try
            RecuperaAccessoAttivita = RecuperaAccessoAttivita(DBdata, Nothing, Kticket, Utente)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAccessoAttivita = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one user's access row for one ticket from dt_ticket_att_accessi. The result starts as
    ''' a new AccessoAttivita, so when no row matches, the caller gets that unfilled object rather
    ''' than Nothing. Nothing comes back only after an exception.
    ''' </summary>
    Public Function RecuperaAccessoAttivita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kticket As Integer, ByVal Utente As String) As AccessoAttivita
        Try
            Dim TmpAttivita As New AccessoAttivita
            ' Costruisce la SQL
            Dim Sql As String = "SELECT * FROM dt_ticket_att_accessi WHERE "

            ' Every clause appended below starts with AND, so the text returned here must be a
            ' complete condition on its own.
            Sql = Sql & Utility.SQL_DittaStato(UsaDittaNuovo, True, "DITTA", "")
            ' Chiave Ticket
            Sql = Sql & " AND CHIAVETICKET=" & Kticket
            ' Utente
            Sql = Sql & " AND UTENTE='" & Utility.ValidateString(Utente) & "'"

            Dim DBCmd As OdbcCommand = Nothing
            ' A command on a connection with a pending transaction needs that transaction
            ' assigned, hence the two constructors.
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(Sql, DBdata)
            Else
                DBCmd = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Dim DBRead As OdbcDataReader = DBCmd.ExecuteReader

            ' If several rows match, the last one read wins.
            While DBRead.Read
                TmpAttivita = RiempiStrutturaAccessoAttivita(DBRead)
            End While

            DBRead.Close()

            RecuperaAccessoAttivita = TmpAttivita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaAccessoAttivita = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records that the current user accessed a ticket, in its own transaction on the company
    ''' database. The transaction is committed only when the inner overload reports True. Otherwise
    ''' it is rolled back and False is returned.
    ''' </summary>
    Public Function AggiornaAccessoAttivita(ByVal Kticket As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If Not AggiornaAccessoAttivita(DBdata, DBdataTran, Kticket) Then
                Throw New Exception("er_AggiornaAccessoAttivita")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            AggiornaAccessoAttivita = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            AggiornaAccessoAttivita = False
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Updates or inserts the current user's access row for the ticket. If RecuperaAccessoAttivita
    ''' returns an object whose CodUtente, filled from UTENTE, is not empty, only DATAULTMOD is
    ''' updated; otherwise a new row is inserted. If the lookup fails and returns Nothing, reading
    ''' CodUtente throws, which is caught and becomes False.
    ''' </summary>
    Public Function AggiornaAccessoAttivita(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kticket As Integer) As Boolean
        Try

            If RecuperaAccessoAttivita(DBdata, DBdataTran, Kticket, Login.Utente).CodUtente.IsNotEmpty Then

                Dim WhereCollection As New Specialized.StringCollection
                ' Chiave Ticket
                WhereCollection.Add("CHIAVETICKET=" & Kticket)
                ' Utente
                WhereCollection.Add("UTENTE='" & Utility.ValidateString(Login.Utente) & "'")

                If UsaDittaNuovo Then
                    WhereCollection.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
                End If

                ' SetFlag must report exactly one affected row, so zero or several rows matching
                ' ticket, user and company count as failure. This path stamps DATAULTMOD with the
                ' application's Date.Now, while the insert below uses the database's
                ' CURRENT_TIMESTAMP.
                If Utility.SetFlag(DBdata, DBdataTran, "dt_ticket_att_accessi", Date.Now, "DATAULTMOD", WhereCollection) <> 1 Then
                    Throw New Exception("er_SetFlagDATAULTMOD_& dt_reclami_note_accessi")
                End If
            Else
                ' Columns and values must stay aligned: INUSE 0, USERINUSE the session id,
                ' PRGINUSE empty, PWDATA now, PWUTENTE and PWPROGRAMMA from Login, DITTA the
                ' company or empty, STATO empty, then ticket key, user and DATAULTMOD. For ticket
                ' 42 the value list ends with the ticket key 42, the quoted user and
                ' CURRENT_TIMESTAMP.
                Dim SqlIns As String = "INSERT INTO dt_ticket_att_accessi (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVETICKET, UTENTE, DATAULTMOD)"
                SqlIns = SqlIns & " VALUES(0,'" & Login.SessionID & "','',"
                SqlIns = SqlIns & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
                If UsaDittaNuovo Then
                    SqlIns = SqlIns & "'" & Login.Azienda & "',"
                Else
                    SqlIns = SqlIns & "'',"
                End If
                SqlIns = SqlIns & "'',"
                SqlIns = SqlIns & Kticket & ","
                SqlIns = SqlIns & "'" & Utility.ValidateString(Login.Utente) & "',"
                SqlIns = SqlIns & "CURRENT_TIMESTAMP)"

                Dim DBCmd As New OdbcCommand(SqlIns, DBdata, DBdataTran)
                ' Anything other than exactly one inserted row makes the method return False.
                If DBCmd.ExecuteNonQuery <> 1 Then
                    Throw New Exception("er_AggiornaAccessoAttivita")
                End If
            End If

            AggiornaAccessoAttivita = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaAccessoAttivita = False
        End Try
    End Function

#End Region

#Region "Dettaglio Note"

    ''' <summary>
    ''' Copies CHIAVE, CHIAVETICKET, ORDINE and CHIAVIALLEGATI from the enumerator's current row by
    ''' late-bound column lookup. The language descriptions are stored as a Clone, a shallow copy.
    ''' The detail gets its own ArrayList, but the description objects in it are the same ones the
    ''' caller holds. A Nothing list leaves DescrizioniInLingua at its default.
    ''' </summary>
    Public Function RiempiStrutturaDettaglio(ByVal RigheDati As IEnumerator, ByVal DescrizioniInLingua As ArrayList) As Dettaglio
        Try
            Dim StructTmp As New Dettaglio

            StructTmp.Chiave = RigheDati.Current("CHIAVE")
            StructTmp.ChiaveTicket = RigheDati.Current("CHIAVETICKET")
            StructTmp.Ordine = RigheDati.Current("ORDINE")
            StructTmp.ChiaviAllegati = RigheDati.Current("CHIAVIALLEGATI")

            If Not DescrizioniInLingua Is Nothing Then
                StructTmp.DescrizioniInLingua = DescrizioniInLingua.Clone
            End If

            RiempiStrutturaDettaglio = StructTmp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RiempiStrutturaDettaglio = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection, reads without a transaction, and closes the connection again in
    ''' Finally if it is still open.
    ''' </summary>
    Public Function RecuperaDettaglio(ByVal Tabella As String, ByVal Chiave As Integer) As Dettaglio
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            RecuperaDettaglio = RecuperaDettaglio(DBdata, Nothing, Tabella, Chiave)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDettaglio = Nothing
        Finally
            If DBdata.State = ConnectionState.Open Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaDettaglio(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal Chiave As Integer) As Dettaglio
        Try
            RecuperaDettaglio = RecuperaDettaglio(DBdata, Nothing, Tabella, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDettaglio = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads one detail by CHIAVE from the given table, along with its language descriptions. The
    ''' descriptions are fetched first, whether or not the row exists. Starting from a new Dettaglio
    ''' means a missing row yields an empty object instead of Nothing. The table name is spliced
    ''' into the SQL, so it must name a table with CHIAVE, CHIAVETICKET, ORDINE and CHIAVIALLEGATI
    ''' columns, plus DITTA when UsaDittaNuovo is set.
    ''' </summary>
    Public Function RecuperaDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Chiave As Integer) As Dettaglio
        Try
            ' Recupero lista delle descrizioni in lingua
            Dim DescrizioniLingua As ArrayList = RecuperaListaDescrizioneLingueDettaglio(DBdata, DBdataTran, Tabella, Chiave)

            Dim Sql As String = "SELECT * FROM " & Tabella
            Sql = Sql & " WHERE CHIAVE =" & Chiave

            If UsaDittaNuovo Then
                Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)

            Dim StructTmp As New Dettaglio
            While RigheDati.MoveNext
                StructTmp = RiempiStrutturaDettaglio(RigheDati, DescrizioniLingua)
            End While

            RecuperaDettaglio = StructTmp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaDettaglio = Nothing
        End Try
    End Function

    Public Function RecuperaListaDettagli(ByVal Tabella As String, ByVal ChiaveTicket As Integer) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            RecuperaListaDettagli = RecuperaListaDettagli(DBdata, Nothing, Tabella, ChiaveTicket)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDettagli = Nothing
        Finally
            If DBdata.State = ConnectionState.Open Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaDettagli(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal ChiaveTicket As Integer) As ArrayList
        Try
            RecuperaListaDettagli = RecuperaListaDettagli(DBdata, Nothing, Tabella, ChiaveTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDettagli = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every detail of a ticket sorted by ORDINE ascending, each with its own language
    ''' descriptions. An empty list means the ticket has no details; Nothing means an error
    ''' occurred. One description lookup runs per detail row, keyed by that row's CHIAVE.
    ''' </summary>
    Public Function RecuperaListaDettagli(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal ChiaveTicket As Integer) As ArrayList
        Try
            Dim ListaTmp As New ArrayList

            Dim Sql As String = "SELECT * FROM " & Tabella
            Sql = Sql & " WHERE CHIAVETICKET =" & ChiaveTicket
            If UsaDittaNuovo Then
                Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If
            Sql = Sql & " ORDER BY ORDINE ASC "

            ' Recupero lista delle descrizioni in lingua
            Dim DescrizioniLingua As ArrayList = Nothing
            Dim RigheDati As IEnumerator = Utility.GetIEnumerator(DBdata, DBdataTran, Sql)
            While RigheDati.MoveNext
                ' The key is passed as a trimmed string built from the column value, not as the
                ' raw column object.
                DescrizioniLingua = RecuperaListaDescrizioneLingueDettaglio(DBdata, DBdataTran, _
                                                                              Tabella, _
                                                                              (RigheDati.Current("CHIAVE") & "").Trim)

                ListaTmp.Add(RiempiStrutturaDettaglio(RigheDati, DescrizioniLingua))
                ' Baco se si slitta ad un dettaglio senza descrizioni in lingua
                DescrizioniLingua = Nothing
            End While

            RecuperaListaDettagli = ListaTmp
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaDettagli = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a detail in its own transaction. Any key &lt;= 0 from the inner overload counts as
    ''' failure, rolls back and returns -1. Otherwise the transaction is committed and the new key
    ''' is returned.
    ''' </summary>
    Public Function InserisciDettaglio(ByVal Tabella As String, ByVal ChiaveTicket As Integer, ByVal Ordine As Integer, ByVal ListaChiaviAllegati As String) As Integer
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim Chiave As Integer = InserisciDettaglio(DBdata, DBdataTran, Tabella, ChiaveTicket, Ordine, ListaChiaviAllegati)
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciDettaglio")
            End If

            DBdataTran.Commit()

            DBdata.Close()

            InserisciDettaglio = Chiave
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            InserisciDettaglio = -1
        Finally
            If DBdata.State = ConnectionState.Open Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same insert on a caller's connection without a transaction, so nothing here can be rolled
    ''' back; a failure just returns -1.
    ''' </summary>
    Public Function InserisciDettaglio(ByRef DBdata As OdbcConnection, ByVal Tabella As String, ByVal ChiaveTicket As Integer, ByVal Ordine As Integer, ByVal ListaChiaviAllegati As String) As Integer
        Try

            Dim Chiave As Integer = InserisciDettaglio(DBdata, Nothing, Tabella, ChiaveTicket, Ordine, ListaChiaviAllegati)
            If Chiave <= 0 Then
                Throw New Exception("er_InserisciDettaglio")
            End If

            InserisciDettaglio = Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciDettaglio = -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts one detail row and returns its key. The bookkeeping columns get fixed values: INUSE
    ''' 0, USERINUSE, PRGINUSE and STATO empty, and PWDATA the database's current time. For
    ''' ChiaveTicket 12 and Ordine 3, the value list ends with an empty STATO, then 12, 3 and the
    ''' "?" marker.
    ''' </summary>
    Public Function InserisciDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal ChiaveTicket As Integer, ByVal Ordine As Integer, ByVal ListaChiaviAllegati As String) As Integer
        Try
            ' Costruisce la SQL
            Dim Sql As String

            ' Data Ora Utente inizio
            Sql = " INSERT INTO " & Tabella & " " _
                  & "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVETICKET,ORDINE,CHIAVIALLEGATI) " _
                  & "VALUES "

            Sql = Sql & " (0,'','',"
            ' Data Ora Utente
            Sql = Sql & "CURRENT_TIMESTAMP,'" & Login.Utente & "','" & Login.ApplicazioneDelTab & "',"
            ' Ditta
            If UsaDittaNuovo Then
                Sql = Sql & "'" & Login.Azienda & "',"
            Else
                Sql = Sql & "'',"
            End If
            ' Stato
            Sql = Sql & "'',"
            ' ChiaveTicket
            Sql = Sql & ChiaveTicket & ","
            ' Ordine
            Sql = Sql & Ordine & ","
            ' Lista Chiavi Allegati
            Sql = Sql & "?"

            Sql = Sql & ")"

            Dim DBCmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' ODBC parameters are positional, so this value binds to the only "?" whatever name is
            ' given. Appending "" turns a Nothing list into an empty string.
            DBCmd.Parameters.AddWithValue("CHIAVIALLEGATI", ListaChiaviAllegati & "")
            Dim result As Integer = DBCmd.ExecuteNonQuery
            If result <> 1 Then
                Throw New Exception("er_insert_" & Tabella)
            End If

            '' Recupero la chiave inserita
            DBCmd = New OdbcCommand("SELECT MAX(CHIAVE) FROM " & Tabella, DBdata, DBdataTran)
            ' The new key is taken as the highest CHIAVE in the table after the insert, read
            ' inside the same transaction. ExecuteScalar's Object result is converted to Integer
            ' on return.
            InserisciDettaglio = DBCmd.ExecuteScalar

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciDettaglio = -1
        End Try
    End Function

    ''' <summary>
    ''' Updates a detail in its own transaction. A result &lt;= 0 from the inner overload rolls back
    ''' and returns -1; otherwise the update is committed.
    ''' </summary>
    Public Function ModificaDettaglio(ByVal Tabella As String, ByVal Chiave As Integer, ByVal Ordine As Integer, ByVal ListaChiaviAllegati As String) As Integer
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            Dim result As Integer = ModificaDettaglio(DBdata, DBdataTran, Tabella, Chiave, Ordine, ListaChiaviAllegati)
            If result <= 0 Then
                Throw New Exception("er_ModificaDettaglio_" & Chiave)
            End If

            DBdataTran.Commit()

            DBdata.Close()

            ModificaDettaglio = result
        Catch ex As Exception
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            ModificaDettaglio = -1
        Finally
            If DBdata.State <> 0 Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Rewrites ORDINE and CHIAVIALLEGATI of one detail and stamps PWDATA, PWUTENTE and
    ''' PWPROGRAMMA. On success it returns the detail's key, not the row count. The outer overload's
    ''' &lt;= 0 test therefore also treats a non-positive key as a failure.
    ''' </summary>
    Public Function ModificaDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Tabella As String, ByVal Chiave As Integer, ByVal Ordine As Integer, ByVal ListaChiaviAllegati As String) As Integer

        Try
            Dim Sql As String
            Sql = "UPDATE " & Tabella & "  SET"

            ' Data,Ora e Utente ultima modifica
            Sql = Sql & " PWDATA=CURRENT_TIMESTAMP,"
            Sql = Sql & " PWUTENTE='" & Login.Utente & "',"
            Sql = Sql & " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"

            Sql = Sql & " ORDINE=" & Ordine & ","
            Sql = Sql & " CHIAVIALLEGATI=?"

            ' Condizione
            Sql = Sql & " WHERE CHIAVE=" & Chiave

            If UsaDittaNuovo Then
                Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            End If

            Dim DBCmd As New OdbcCommand(Sql, DBdata, DBdataTran)
            ' Binds to the single "?" marker after CHIAVIALLEGATI, as in the insert.
            DBCmd.Parameters.AddWithValue("CHIAVIALLEGATI", ListaChiaviAllegati & "")
            Dim result As Integer = DBCmd.ExecuteNonQuery

            ' Exactly one row must change. A missing key, or a row belonging to another company,
            ' gives 0 and the method returns -1.
            If result <> 1 Then
                Throw New Exception()
            End If

            ModificaDettaglio = Chiave

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaDettaglio = -1
        End Try
    End Function

    ''' <summary>
    ''' Deletes a detail while holding transactions on both the company and the archive databases.
    ''' ChiaveDocEliminato is passed unchanged down to the attachment deletion. The archive
    ''' transaction is committed before the company one.
    ''' </summary>
    Public Function EliminaDettaglio(ByVal Tabella As String, ByVal Chiave As Integer, Optional ByVal ChiaveDocEliminato As Integer = 0) As Boolean
        Dim DBdata As New Odbc.OdbcConnection(Login.DBAziendaString)
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim DBArchivio As New Odbc.OdbcConnection(Login.DBArchivioString)
        Dim DBArchivioTran As OdbcTransaction = Nothing
        Try
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            DBArchivio.Open()
            DBArchivioTran = DBArchivio.BeginTransaction

            If Not EliminaDettaglio(DBdata, DBdataTran, DBArchivio, DBArchivioTran, Tabella, Chiave, ChiaveDocEliminato) Then
                Throw New Exception("er_EliminaDettaglio_" & Chiave)
            End If

            DBArchivioTran.Commit()
            ' Clearing the reference stops the catch block from calling Rollback on a committed
            ' transaction. If the later company commit fails, only the company side is rolled back
            ' and the archive changes stay.
            DBArchivioTran = Nothing

            DBArchivio.Close()

            DBdataTran.Commit()

            DBdata.Close()

            EliminaDettaglio = True
        Catch ex As Exception
            If Not DBArchivioTran Is Nothing Then
                DBArchivioTran.Rollback()
            End If
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If

            Utility.LogRecord(ex, Login.Utente)
            EliminaDettaglio = False
        Finally
            If DBArchivio.State = ConnectionState.Open Then
                DBArchivio.Close()
            End If

            If DBdata.State = ConnectionState.Open Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Removes a detail and what hangs off it, in this order. It checks that the detail exists,
    ''' deletes each language description, and deletes each attachment listed in CHIAVIALLEGATI.
    ''' Only then does it delete the detail row. A failing step returns False and leaves undoing to
    ''' the caller's transactions.
    ''' </summary>
    Public Function EliminaDettaglio(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBArchivio As OdbcConnection, ByRef DBArchivioTran As OdbcTransaction, ByVal Tabella As String, ByVal Chiave As Integer, Optional ByVal ChiaveDocEliminato As Integer = 0) As Boolean


        Try
            ' Recupero il dettaglio
            Dim Dettaglio As Dettaglio = RecuperaDettaglio(DBdata, DBdataTran, Tabella, Chiave)
            ' RecuperaDettaglio returns an empty object for a missing row, so a non-positive
            ' Chiave means the detail does not exist.
            If Dettaglio.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDettaglio_" & Chiave)
            End If

            ' Elimino le descrizioni in lingua
            Dim ListaDescrizioni As ArrayList = RecuperaListaDescrizioneLingueDettaglio(DBdata, DBdataTran, Tabella, Chiave)
            For Each tmpDescrizione As DescrizioneDettaglio In ListaDescrizioni
                ' Descriptions without a positive Chiave are skipped. The rest are deleted by
                ' detail key and language, not by their own key.
                If tmpDescrizione.Chiave > 0 Then
                    If Not EliminaDescrizioneDettaglio(DBdata, DBdataTran, Tabella, tmpDescrizione.ChiaveDettaglio, tmpDescrizione.Lingua) Then
                        Throw New Exception("er_EliminaDescrizioneDettaglio_" & Chiave & "_" & tmpDescrizione.Chiave)
                    End If
                End If
            Next

            ' Elimino eventuali allegati associati al dettaglio
            Dim AllegatiDettaglio As AllegatoTicket
            ' Init
            AllegatiDettaglio = New AllegatoTicket
            ' CHIAVIALLEGATI holds comma-separated attachment keys. For "5, ,7" the pieces are
            ' "5", " " and "7": the blank piece is skipped, and attachments 5 and 7 are looked up.
            ' A non-numeric piece makes Integer.Parse throw, which ends in False.
            For Each TmpChiaveAllegato As String In Dettaglio.ChiaviAllegati.Split(CChar(","))
                If (TmpChiaveAllegato & "").Trim <> "" AndAlso Integer.Parse((TmpChiaveAllegato & "").Trim) > 0 Then
                    AllegatiDettaglio = RecuperaAllegatoTicket(DBdata, DBdataTran, TmpChiaveAllegato)
                    ' An attachment key that finds no record is skipped rather than treated as an
                    ' error.
                    If AllegatiDettaglio.Chiave > 0 Then
                        If Not EliminaAllegatoTicket(DBdata, DBdataTran, DBArchivio, DBArchivioTran, AllegatiDettaglio.Chiave, ChiaveDocEliminato) Then
                            Throw New Exception("er_EliminaAllegatoAssociatoDettaglio_" & AllegatiDettaglio.Chiave)
                        End If
                    End If
                End If
            Next

            ' Elimina il record di ticket
            Dim WhereCollection As New Specialized.StringCollection()
            ' Chiave del dettaglio
            WhereCollection.Add("CHIAVE=" & Chiave)
            If UsaDittaNuovo Then
                WhereCollection.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
            End If
            ' Elimino il record
            If Utility.DeleteRecord(DBdata, DBdataTran, Tabella, WhereCollection, True) < 0 Then
                ' Only a negative result from DeleteRecord counts as failure, so deleting zero
                ' rows still lets the method return True.
                Throw New Exception("er_EliminaDescrizioneDettaglio_" & Chiave & "_Tabella_" & Tabella)
            End If

            EliminaDettaglio = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            EliminaDettaglio = False
        End Try
    End Function

#End Region

#End Region

#End Region

End Class
