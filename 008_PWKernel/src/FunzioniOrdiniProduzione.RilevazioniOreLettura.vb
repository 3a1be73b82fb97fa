' Reads time-tracking rows from the dt_ordprz_ril table for the current company and turns them
' into RilevazioneOre values, either one record by key or lists filtered by component, programme,
' phase, order, or work centre with employee, job and dates. Each query comes as a chain of
' overloads. The shortest opens its own ODBC connection from Login.DBAziendaString and closes it
' in Finally. The middle one passes Nothing as the transaction. The longest builds the SQL, binds
' the command to the transaction when one is given, and maps each row through
' RiempiStrutturaRilevazioneOre. Every method catches exceptions, logs them with Utility.LogRecord
' against Login.Utente and returns Nothing, so callers must treat Nothing as failure.
Imports System.Data.Odbc

Partial Public Class FunzioniOrdiniProduzione


#Region "Rilevazione ore - proprietà"

#End Region

#Region " Rilevazione ore"

    ''' <summary>
    ''' Copies the row the enumerator currently points at into a RilevazioneOre, column by column.
    ''' The caller must already have called MoveNext and got True, otherwise Current is not valid.
    ''' The enumerator is not advanced here, so the calling loop keeps control of iteration.
    ''' </summary>
    Public Function RiempiStrutturaRilevazioneOre(ByVal RigheDati As IEnumerator(Of DataRow)) As RilevazioneOre
        Try
            ' Starting from Nothing and assigning members one by one only works if RilevazioneOre
            ' is a value type. In that case Nothing is an instance whose members all hold their
            ' default values.
            Dim myRil As RilevazioneOre = Nothing
            myRil.Chiave = RigheDati.Current("CHIAVE")
            myRil.ChiaveProgramma = RigheDati.Current("CHIAVEPROGRAMMA")
            myRil.ChiaveFase = RigheDati.Current("CHIAVEFASE")
            myRil.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            myRil.CodiceProdotto = RigheDati.Current("CODICEPRODOTTO")
            myRil.DataOraInizio = RigheDati.Current("DATAORAINIZIO")
            ' DATAORAFINE is the only column checked for DBNull. A record with no end time gets
            ' DateTime.MinValue (1 January of year 1, midnight) instead, so callers can test for
            ' that value to find open records.
            If RigheDati.Current("DATAORAFINE") Is DBNull.Value Then
                ' Parsing with a fresh DateTimeFormatInfo makes the result independent of the
                ' current culture.
                myRil.DataOraFine = System.DateTime.ParseExact("00010101 00:00:00", "yyyyMMdd HH:mm:ss", New System.Globalization.DateTimeFormatInfo())
            Else
                myRil.DataOraFine = RigheDati.Current("DATAORAFINE")
            End If
            ' The remaining columns are assigned without a DBNull check. If one of them is NULL
            ' and the matching member's type cannot hold DBNull, the conversion throws, the Catch
            ' below logs it, and the whole row maps to Nothing.
            myRil.CodiceDipendente = RigheDati.Current("CODICEDIPENDENTE")
            myRil.CentroDiLavoro = RigheDati.Current("CENTRODILAVORO")
            myRil.Quantita = RigheDati.Current("QUANTITA")
            myRil.QuantitaSpecifica = RigheDati.Current("QUANTITASPECIFICA")
            myRil.QuantitaControllata = RigheDati.Current("QUANTITACONTROLLATA")
            myRil.CostoOrario = RigheDati.Current("COSTOORARIO")
            myRil.CodiceCommessa = RigheDati.Current("CODICECOMMESSA")
            myRil.ChiaveComponente = RigheDati.Current("CHIAVECOMPONENTE")
            myRil.TotaleOre = RigheDati.Current("TOTALEORE")
            myRil.ValoreTotale = RigheDati.Current("VALORETOTALE")
            myRil.Nota = RigheDati.Current("NOTA")
            myRil.NumDipendenti = RigheDati.Current("NUMDIPENDENTI")
            myRil.TotaleDifettosita = RigheDati.Current("TOTALEDIFETTOSITA")
            myRil.QtaRecuperata = RigheDati.Current("QTARECUPERATA")
            myRil.TotaleNonRecuperati = RigheDati.Current("TOTALENONRECUPERATI")
            myRil.TotOrePausaOr = RigheDati.Current("TOTOREPAUSAOR")
            myRil.TotOrePausaSt = RigheDati.Current("TOTOREPAUSAST")
            myRil.Reparto = RigheDati.Current("REPARTO")
            myRil.LineaProduzione = RigheDati.Current("LINEAPRODUZIONE")
            myRil.QuantitaVersata = RigheDati.Current("QUANTITAVERSATA")
            myRil.NumeroMacchine = RigheDati.Current("NUMEROMACCHINE")
            myRil.Peso = RigheDati.Current("PESO")
            myRil.CostoOrarioManodopera = RigheDati.Current("COSTOORARIOMANODOPERA")
            Return myRil
        Catch ex As Exception
            ' Returning Nothing here means a list built from several rows can contain Nothing
            ' entries for rows that failed to map.
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Convenience entry point that owns its connection. It opens a connection to the company
    ''' database, looks up one record by key, and guarantees the connection is closed on both
    ''' success and failure.
    ''' </summary>
    Public Function RecuperaRilevazioneOre(ByVal Chiave As Integer) As RilevazioneOre
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            ' Delegates to the overload that takes a connection, which in turn adds a Nothing
            ' transaction.
            Dim myRil As RilevazioneOre = RecuperaRilevazioneOre(Conn, Chiave)
            Conn.Close()
            Return myRil
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            ' Close is already called on the success path. This check covers the case where an
            ' exception is thrown after Open, and avoids closing a connection that never opened.
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' For callers that already hold an open connection but no transaction. It forwards Nothing as
    ''' the transaction.
    ''' </summary>
    Public Function RecuperaRilevazioneOre(ByRef DBdata As OdbcConnection, ByVal Chiave As Integer) As RilevazioneOre
        Try

            Return RecuperaRilevazioneOre(DBdata, Nothing, Chiave)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Does the actual lookup by CHIAVE within the current company. If no row matches, myRil stays
    ''' Nothing. If several rows match, each one overwrites the previous, so the last row returned
    ''' wins.
    ''' </summary>
    Public Function RecuperaRilevazioneOre(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Chiave As Integer) As RilevazioneOre
        Try
            Dim myRil As RilevazioneOre = Nothing
            ' Chiave is an Integer, so it is appended unquoted. The company code is placed inside
            ' single quotes.
            Dim strSQL As String = "SELECT * FROM dt_ordprz_ril WHERE DITTA='" & Me.Login.Azienda & "' AND CHIAVE=" & Chiave
            Dim DBCommand As OdbcCommand = Nothing
            ' A command on a connection that has an active transaction must be enlisted in that
            ' transaction. So the transaction is passed whenever the caller supplied one.
            If DBdataTran IsNot Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata)
            End If
            Dim Adapter As New OdbcDataAdapter(DBCommand)
            Dim DT As New DataTable
            ' Fill loads the whole result set into memory before mapping. The connection's open or
            ' closed state is left as the caller had it.
            Adapter.Fill(DT)
            Dim myEnum As IEnumerator(Of DataRow) = DT.Rows.GetEnumerator
            While myEnum.MoveNext
                myRil = RiempiStrutturaRilevazioneOre(myEnum)
            End While
            Return myRil
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Self-contained version of the component query. It opens and closes its own connection and
    ''' returns an ArrayList of RilevazioneOre, or Nothing on error.
    ''' </summary>
    Public Function RecuperaRilevazioniSulComponente(ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal WhereAggiuntiva As System.Collections.Specialized.StringCollection) As ArrayList
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Dim MyRil As ArrayList = RecuperaRilevazioniSulComponente(Conn, CodiceCommessa, ChiaveComponente, WhereAggiuntiva)
            Conn.Close()
            Return MyRil
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Forwards to the transactional overload with Nothing as the transaction, using the caller's
    ''' open connection.
    ''' </summary>
    Public Function RecuperaRilevazioniSulComponente(ByRef DBdata As OdbcConnection, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal WhereAggiuntiva As System.Collections.Specialized.StringCollection) As ArrayList
        Try
            Return RecuperaRilevazioniSulComponente(DBdata, Nothing, CodiceCommessa, ChiaveComponente, WhereAggiuntiva)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the records of one job (CODICECOMMESSA) and component (CHIAVECOMPONENTE) whose STATO
    ''' is NULL or empty, optionally narrowed by extra conditions. No ORDER BY is added, so row
    ''' order is whatever the database returns.
    ''' </summary>
    Public Function RecuperaRilevazioniSulComponente(ByRef DBdata As OdbcConnection, ByRef DBdataTran As System.Data.Odbc.OdbcTransaction, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal WhereAggiuntiva As System.Collections.Specialized.StringCollection) As ArrayList
        Try
            Dim myListaLavsp As New ArrayList
            Dim strSQL As String = "SELECT *" & _
                                    " FROM dt_ordprz_ril WHERE DITTA='" & Me.Login.Azienda & "'" & _
                                    " AND (STATO IS NULL OR STATO='')"
            ' A Nothing job code becomes an empty string through If(...,""). That turns the filter
            ' into CODICECOMMESSA='' rather than failing. The value also goes through
            ' Utility.ValidateString with MatchType.Assoluto before it is placed inside quotes.
            strSQL &= " AND CODICECOMMESSA='" & Me.Utility.ValidateString(If(CodiceCommessa, ""), TelnoVan.TelnoVan.MatchType.Assoluto) & "'"
            strSQL &= " AND CHIAVECOMPONENTE=" & ChiaveComponente
            ' Each string in WhereAggiuntiva is appended verbatim after AND, so every entry must
            ' be a complete SQL predicate. For example, {"QUANTITA>0", "REPARTO='A'"} adds " AND
            ' QUANTITA>0 AND REPARTO='A'". Passing Nothing or an empty collection adds nothing.
            If WhereAggiuntiva IsNot Nothing Then
                For Each Condizione As String In WhereAggiuntiva
                    strSQL &= " AND " & Condizione
                Next
            End If
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata)
            End If
            Dim Adapter As New OdbcDataAdapter(DBCommand)
            Dim DT As New DataTable
            Adapter.Fill(DT)
            Dim myEnum As IEnumerator(Of DataRow) = DT.Rows.GetEnumerator
            While myEnum.MoveNext
                ' An ArrayList is returned, so callers must cast each element back to
                ' RilevazioneOre.
                myListaLavsp.Add(RiempiStrutturaRilevazioneOre(myEnum))
            End While
            Return myListaLavsp
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Owns its connection. It opens it, calls the transactional overload directly with Nothing as
    ''' the transaction, and closes the connection in Finally even if the query fails.
    ''' </summary>
    Public Function RecuperaRilevazioniDaChiaveProgramma(ByVal ChiaveProgramma As Integer) As ArrayList
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Dim MyRil As ArrayList = RecuperaRilevazioniDaChiaveProgramma(Conn, Nothing, ChiaveProgramma)
            Conn.Close()
            Return MyRil
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Overload for an already-open connection without a transaction.
    ''' </summary>
    Public Function RecuperaRilevazioniDaChiaveProgramma(ByRef DBdata As OdbcConnection, ByVal ChiaveProgramma As Integer) As ArrayList
        Try

            Return RecuperaRilevazioniDaChiaveProgramma(DBdata, Nothing, ChiaveProgramma)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every record of a programme key for the current company, with no filter on STATO.
    ''' </summary>
    Public Function RecuperaRilevazioniDaChiaveProgramma(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveProgramma As Integer) As ArrayList
        Try
            Dim myListaLavsp As New ArrayList
            Dim strSQL As String = "SELECT * FROM dt_ordprz_ril WHERE DITTA='" & Me.Login.Azienda & "'"
            strSQL &= " AND CHIAVEPROGRAMMA=" & ChiaveProgramma
            ' Sorting by start time and then end time gives callers records in chronological
            ' order. Records with the same start are ordered by their end.
            strSQL &= " ORDER BY DATAORAINIZIO,DATAORAFINE"
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata)
            End If
            Dim Adapter As New OdbcDataAdapter(DBCommand)
            Dim DT As New DataTable
            Adapter.Fill(DT)
            Dim myEnum As IEnumerator(Of DataRow) = DT.Rows.GetEnumerator
            While myEnum.MoveNext
                myListaLavsp.Add(RiempiStrutturaRilevazioneOre(myEnum))
            End While
            Return myListaLavsp
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same connection-owning pattern as above, but the result is a typed List(Of RilevazioneOre)
    ''' rather than an ArrayList.
    ''' </summary>
    Public Function RecuperaRilevazioniDaChiaveFase(ByVal ChiaveFase As Integer) As List(Of RilevazioneOre)
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Dim MyRil As List(Of RilevazioneOre) = RecuperaRilevazioniDaChiaveFase(Conn, Nothing, ChiaveFase)
            Conn.Close()
            Return MyRil
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Forwards to the transactional overload with Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRilevazioniDaChiaveFase(ByRef DBdata As OdbcConnection, ByVal ChiaveFase As Integer) As List(Of RilevazioneOre)
        Try

            Return RecuperaRilevazioniDaChiaveFase(DBdata, Nothing, ChiaveFase)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every record of a phase key in chronological order. Unlike the sibling methods, it
    ''' gets its rows through Utility.GetIEnumerator instead of building a command and DataTable
    ''' itself.
    ''' </summary>
    Public Function RecuperaRilevazioniDaChiaveFase(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveFase As Integer) As List(Of RilevazioneOre)
        Try
            Dim myListaLavsp As New List(Of RilevazioneOre)
            Dim strSQL As String = "SELECT * FROM dt_ordprz_ril WHERE DITTA='" & Me.Login.Azienda & "'"
            strSQL &= " AND CHIAVEFASE=" & ChiaveFase
            strSQL &= " ORDER BY DATAORAINIZIO,DATAORAFINE"
            Dim myEnum As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
            ' Utility.GetIEnumerator signals failure by returning Nothing. Throwing here routes
            ' that case into the Catch below, so it is logged together with the SQL text and the
            ' method returns Nothing instead of an empty list.
            If myEnum Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & strSQL)
            End If
            While myEnum.MoveNext
                myListaLavsp.Add(RiempiStrutturaRilevazioneOre(myEnum))
            End While
            Return myListaLavsp
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection for the order-key query and closes it in Finally whatever the
    ''' outcome.
    ''' </summary>
    Public Function RecuperaRilevazioniDaChiaveOrdine(ByVal ChiaveOrdine As Integer) As List(Of RilevazioneOre)
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Dim MyRil As List(Of RilevazioneOre) = RecuperaRilevazioniDaChiaveOrdine(Conn, Nothing, ChiaveOrdine)
            Conn.Close()
            Return MyRil
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection and forwards Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRilevazioniDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdine As Integer) As List(Of RilevazioneOre)
        Try

            Return RecuperaRilevazioniDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every record of an order key in chronological order, as a typed List. An order with no
    ''' records yields an empty list, not Nothing, so Nothing still means failure.
    ''' </summary>
    Public Function RecuperaRilevazioniDaChiaveOrdine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdine As Integer) As List(Of RilevazioneOre)
        Try
            Dim strSQL As String = "SELECT * FROM dt_ordprz_ril WHERE DITTA='" & Me.Login.Azienda & "'"
            strSQL &= " AND CHIAVEORDINE=" & ChiaveOrdine
            strSQL &= " ORDER BY DATAORAINIZIO,DATAORAFINE"
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata)
            End If
            Dim Adapter As New OdbcDataAdapter(DBCommand)
            Dim DT As New DataTable
            Adapter.Fill(DT)
            Dim myList As New List(Of RilevazioneOre)
            Dim myEnum As IEnumerator(Of DataRow) = DT.Rows.GetEnumerator
            While myEnum.MoveNext
                myList.Add(RiempiStrutturaRilevazioneOre(myEnum))
            End While
            Return myList
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Connection-owning version of the work-centre, employee, job, component and date-range query.
    ''' </summary>
    Public Function RecuperaRilevazioniDaCentroDiLavDipendenteCommessaDate(ByVal CentroDiLavoro As String, ByVal CodiceDipendente As String, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal DataInizio As Integer, ByVal DataFine As Integer) As ArrayList
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Dim MyRil As ArrayList = RecuperaRilevazioniDaCentroDiLavDipendenteCommessaDate(Conn, Nothing, CentroDiLavoro, CodiceDipendente, CodiceCommessa, ChiaveComponente, DataInizio, DataFine)
            Conn.Close()
            Return MyRil
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Forwards to the transactional overload with Nothing as the transaction.
    ''' </summary>
    Public Function RecuperaRilevazioniDaCentroDiLavDipendenteCommessaDate(ByRef DBdata As OdbcConnection, ByVal CentroDiLavoro As String, ByVal CodiceDipendente As String, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal DataInizio As Integer, ByVal DataFine As Integer) As ArrayList
        Try

            Return RecuperaRilevazioniDaCentroDiLavDipendenteCommessaDate(DBdata, Nothing, CentroDiLavoro, CodiceDipendente, CodiceCommessa, ChiaveComponente, DataInizio, DataFine)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the records that match a work centre, employee, job and component exactly, and fall
    ''' within a date range, ordered chronologically. The text filters go through
    ''' Utility.ValidateString with MatchType.Assoluto before being quoted.
    ''' </summary>
    Public Function RecuperaRilevazioniDaCentroDiLavDipendenteCommessaDate(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CentroDiLavoro As String, ByVal CodiceDipendente As String, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal DataInizio As Integer, ByVal DataFine As Integer) As ArrayList
        Try
            Dim myListaLavsp As New ArrayList
            ' Unlike the other queries, rows whose DITTA is NULL or empty are included alongside
            ' the current company's rows.
            Dim strSQL As String = "SELECT * FROM dt_ordprz_ril WHERE (DITTA IS NULL OR DITTA = '' OR DITTA='" & Me.Login.Azienda & "')"
            strSQL &= " AND CENTRODILAVORO='" & Me.Utility.ValidateString(CentroDiLavoro, TelnoVan.TelnoVan.MatchType.Assoluto) & "'"
            strSQL &= " AND CODICEDIPENDENTE='" & Me.Utility.ValidateString(CodiceDipendente, TelnoVan.TelnoVan.MatchType.Assoluto) & "'"
            strSQL &= " AND CODICECOMMESSA='" & Me.Utility.ValidateString(CodiceCommessa, TelnoVan.TelnoVan.MatchType.Assoluto) & "'"
            strSQL &= " AND CHIAVECOMPONENTE=" & ChiaveComponente
            ' Both bounds compare only the date part, produced by Utility.SQL_DateTimeToDate,
            ' against the integer dates converted by Utility.SQL_IntToDate. Both bounds are
            ' inclusive. So a record that starts on DataInizio and ends on DataFine, at any time
            ' of day, is returned.
            strSQL &= " AND " & Me.Utility.SQL_DateTimeToDate("DATAORAINIZIO") & " >= " & Me.Utility.SQL_IntToDate(DataInizio)
            ' A record qualifies only if it both starts on or after DataInizio and ends on or
            ' before DataFine. A record spanning either boundary is excluded. If the wrapped
            ' DATAORAFINE expression stays NULL for open records, the comparison is not true and
            ' those records are left out.
            strSQL &= " AND " & Me.Utility.SQL_DateTimeToDate("DATAORAFINE") & " <=" & Me.Utility.SQL_IntToDate(DataFine)
            strSQL &= " ORDER BY DATAORAINIZIO,DATAORAFINE"
            Dim DBCommand As OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata, DBdataTran)
            Else
                DBCommand = New System.Data.Odbc.OdbcCommand(strSQL, DBdata)
            End If
            Dim Adapter As New OdbcDataAdapter(DBCommand)
            Dim DT As New DataTable
            Adapter.Fill(DT)
            Dim myEnum As IEnumerator(Of DataRow) = DT.Rows.GetEnumerator
            While myEnum.MoveNext
                myListaLavsp.Add(RiempiStrutturaRilevazioneOre(myEnum))
            End While
            Return myListaLavsp
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection for the department, employee, job, component and date-range query.
    ''' It delegates with Nothing as the transaction and closes the connection in Finally, returning
    ''' a typed List or Nothing on error.
    ''' </summary>
    Public Function RecuperaRilevazioniDaRepartoDipendenteCommessaDate(ByVal Reparto As String, ByVal CodiceDipendente As String, ByVal CodiceCommessa As String, ByVal ChiaveComponente As Integer, ByVal DataInizio As Integer, ByVal DataFine As Integer) As List(Of RilevazioneOre)
        Dim Conn As New OdbcConnection
        Try
            Conn.ConnectionString = Me.Login.DBAziendaString
            Conn.Open()
            Dim MyRil As List(Of RilevazioneOre) = RecuperaRilevazioniDaRepartoDipendenteCommessaDate(Conn, Nothing, Reparto, CodiceDipendente, CodiceCommessa, ChiaveComponente, DataInizio, DataFine)
            Conn.Close()
            Return MyRil
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        Finally
            If Conn.State <> ConnectionState.Closed Then
                Conn.Close()
            End If
        End Try
    End Function

#End Region
End Class
