' Reads queued orders for production plants from the dt_prz_imp_queue table and maps each matching
' row into an OrdInCoda object through RiempiStrutturaOrdInCoda. It also wraps one queue insert in
' a transaction. Each operation comes as three overloads. The first opens its own connection from
' Login.DBAziendaString. The second reuses a caller's open connection. Both delegate to the third,
' which takes a connection plus an optional transaction and does the actual SQL work. Every read
' query keeps only rows whose DITTA is null, empty or equal to Login.Azienda and whose STATO is
' null or empty. Failures are logged with Utility.LogRecord and turned into Nothing, False or
' stResult.errGenerico instead of being rethrown.
Imports System.Data.Odbc
Imports System.Data

Imports TelnoVan.TelnoVan
Imports System.IO

Partial Public Class FunzioniAnagrafiche

#Region "Gestione Ordini in Coda"
    ''' <summary>
    ''' Opens and owns a short-lived connection for the lookup by KPrgPrz. It returns Nothing both
    ''' when the query fails and when no queue row matches, so callers cannot tell the two cases
    ''' apart from the result alone.
    ''' </summary>
    Public Function RecuperaOrdInCoda(ByVal KPrgPrz As Integer) As OrdInCoda
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' A Nothing transaction tells the worker overload to build its command without
            ' enlisting it in any transaction.
            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla

            ' The connection is closed right after the call on the success path. The Finally block
            ' below covers the path where an exception skipped this close.
            Dim Result = RecuperaOrdInCoda(DBData, DBDataTran, KPrgPrz)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Checking the state avoids a second Close after the normal path already closed the
            ' connection, while still releasing it when Open or the query threw.
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If

        End Try
    End Function
    ''' <summary>
    ''' The caller owns the connection: it must already be open, and this overload never closes it.
    ''' </summary>
    Public Function RecuperaOrdInCoda(ByRef DBData As OdbcConnection, ByVal KPrgPrz As Integer) As OrdInCoda
        Try
            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla
            Return RecuperaOrdInCoda(DBData, DBDataTran, KPrgPrz)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the queue row for a given KPrgPrz, restricted to the current company and to rows
    ''' with empty STATO, with no filter on plant or production state.
    ''' </summary>
    Public Function RecuperaOrdInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KPrgPrz As Integer) As OrdInCoda
        Try
            ' KPrgPrz is an Integer, so concatenating it puts only its decimal digits, with an
            ' optional minus sign, into the SQL text. DITTA is the only bound parameter here.
            Dim SQLStr As String = "SELECT * FROM dt_prz_imp_queue WHERE (DITTA  IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KPRGPRZ = " & KPrgPrz

            Dim DBCmd As OdbcCommand = Nothing
            ' When the connection has a pending local transaction, ADO.NET requires each command
            ' on it to carry that transaction, so the command is enlisted whenever the caller
            ' passes one.
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBData)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            ' ODBC binds parameters by position of the ? markers, not by name, so the order of
            ' AddWithValue calls must follow the order of the markers in SQLStr. Appending ""
            ' turns a Nothing company into an empty string, which then matches the same rows as
            ' the DITTA = '' branch.
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' The adapter opens nothing itself here because the connection is already open. Fill
            ' loads every matching row into the in-memory table before mapping starts.
            Dim DataAdapter As New Odbc.OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DataAdapter.Fill(dt)

            Dim enumerator As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator()
            Dim result As OrdInCoda = Nothing

            ' Each row overwrites result, so with several matches the last row returned wins. With
            ' zero rows result stays Nothing.
            While enumerator.MoveNext
                result = RiempiStrutturaOrdInCoda(enumerator)
            End While
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce l'ordine in corso dato il codice impianto
    ''' </summary>
    ''' <param name="CodImp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdInCorsoDaCoda(ByVal CodImp As String) As OrdInCoda
        ' Same connection-owning pattern as the other wrappers: open, delegate with a Nothing
        ' transaction, close, and close again in Finally only if still open.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla

            Dim Result = RecuperaOrdInCorsoDaCoda(DBData, DBDataTran, CodImp)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restituisce l'ordine in corso dato il codice impianto
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="CodImp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdInCorsoDaCoda(ByRef DBData As OdbcConnection, ByVal CodImp As String) As OrdInCoda
        ' Reuses the caller's open connection without a transaction and leaves it open afterwards.
        Try
            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla
            Return RecuperaOrdInCorsoDaCoda(DBData, DBDataTran, CodImp)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce l'ordine in corso dato il codice impianto
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="CodImp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdInCorsoDaCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodImp As String) As OrdInCoda
        ' Finds the order currently in production on a plant, meaning the row whose PRODSTATE
        ' equals OrdInCoda.EnStatoProd.Running.
        Try
            Dim SQLStr As String = "SELECT * FROM dt_prz_imp_queue WHERE (DITTA  IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLStr += " AND CODIMP = ?"
            ' Concatenating an enum in Visual Basic converts it to its underlying numeric value,
            ' so the SQL compares PRODSTATE against a number, not the member name.
            SQLStr += " AND PRODSTATE = " & OrdInCoda.EnStatoProd.Running

            Dim DBCmd As OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBData)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            ' The plant code is made non-null with & "", trimmed, and passed through
            ' Utility.ValidateString with MatchType.AlfaNumerico before binding. It is the second
            ' positional parameter because CODIMP = ? follows the DITTA marker.
            DBCmd.Parameters.AddWithValue("@CODIMP", Utility.ValidateString((CodImp & "").Trim, MatchType.AlfaNumerico))

            Dim DataAdapter As New Odbc.OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DataAdapter.Fill(dt)

            Dim enumerator As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator()
            Dim result As OrdInCoda = Nothing

            ' No ORDER BY is used, so if more than one row is Running the result is whichever the
            ' database returns last.
            While enumerator.MoveNext
                result = RiempiStrutturaOrdInCoda(enumerator)
            End While
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce il prossimo ordine in coda dato il codice impianto
    ''' </summary>
    ''' <param name="CodImp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaProssimoOrdInCoda(ByVal CodImp As String) As OrdInCoda
        ' Owns its connection for the next-order lookup and returns Nothing on any failure or when
        ' no Ready order exists for the plant.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla

            Dim Result = RecuperaProssimoOrdInCoda(DBData, DBDataTran, CodImp)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restituisce il prossimo ordine in coda dato il codice impianto
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="CodImp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaProssimoOrdInCoda(ByRef DBData As OdbcConnection, ByVal CodImp As String) As OrdInCoda
        ' Works on the caller's already-open connection and leaves it open.
        Try
            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla
            Return RecuperaProssimoOrdInCoda(DBData, DBDataTran, CodImp)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce il prossimo ordine in coda dato il codice impianto
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="CodImp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaProssimoOrdInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodImp As String) As OrdInCoda
        Try
            ' Picks the next order to produce on a plant from the rows in Ready state. Priority
            ' comes entirely from the ORDER BY that follows.
            Dim SQLStr As String = "SELECT * FROM dt_prz_imp_queue WHERE (DITTA  IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLStr += " AND CODIMP = ?"
            SQLStr += " AND PRODSTATE = " & OrdInCoda.EnStatoProd.Ready
            ' Sort keys, in turn: lowest ORDINE, then highest URG, then PLAYMANUALE rows first,
            ' then oldest INSTIME. For example, two rows both with ORDINE 1 and URG 2 and 1 put
            ' the URG 2 row first. If they also tie on URG, a row with PLAYMANUALE 1 comes before
            ' one with 0.
            SQLStr += " ORDER BY ORDINE ASC, URG DESC, PLAYMANUALE DESC, INSTIME ASC"

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBData)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCmd.Parameters.AddWithValue("@CODIMP", Utility.ValidateString((CodImp & "").Trim, MatchType.AlfaNumerico))

            Dim DataAdapter As New Odbc.OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DataAdapter.Fill(dt)

            Dim enumerator As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator()
            Dim result As OrdInCoda = Nothing

            ' Unlike the plain lookup, this loop stops at the first qualifying row, so the
            ' ordering above decides the winner.
            While enumerator.MoveNext()
                result = RiempiStrutturaOrdInCoda(enumerator)
                ' Rows mapped with KPrgPrz of zero or less are skipped. If no row qualifies, the
                ' last mapped row is still returned, not Nothing.
                If result.KPrgPrz > 0 Then
                    Exit While
                End If
            End While
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the plant has at least one Ready order flagged PLAYMANUALE = 1, using
    ''' stResult codes instead of a Boolean so that errors stay distinguishable from "none found".
    ''' </summary>
    Public Function ControllaPresenzaOrdInCodaPlayManuale(ByVal CodImp As String) As stResult
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla

            Dim Result = ControllaPresenzaOrdInCodaPlayManuale(DBData, DBDataTran, CodImp)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errGenerico
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Passes the caller's open connection through with no transaction. Exceptions become
    ''' stResult.errGenerico.
    ''' </summary>
    Public Function ControllaPresenzaOrdInCodaPlayManuale(ByRef DBData As OdbcConnection, ByVal CodImp As String) As stResult
        Try
            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla
            Return ControllaPresenzaOrdInCodaPlayManuale(DBData, DBDataTran, CodImp)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errGenerico
        End Try
    End Function
    Public Function ControllaPresenzaOrdInCodaPlayManuale(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, CodImpianto As String) As stResult
        Try
            ' COUNT(*) always yields exactly one row, so ExecuteScalar below receives a number
            ' even when nothing matches.
            Dim SQLStr As String = "SELECT COUNT(*) FROM dt_prz_imp_queue WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLStr += " AND CODIMP = ?"
            SQLStr += " AND PRODSTATE = " & OrdInCoda.EnStatoProd.Ready
            ' The count uses the same company, STATO, plant and Ready filters as the next-order
            ' query, plus the PLAYMANUALE flag.
            SQLStr += " AND PLAYMANUALE = 1"

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBData)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCmd.Parameters.AddWithValue("@CODIMP", Utility.ValidateString((CodImpianto & "").Trim, MatchType.AlfaNumerico))

            ' ExecuteScalar returns an Object, and the comparison with 0 is resolved at run time.
            ' A count of 3 gives resOK, and a count of 0 falls through.
            If (DBCmd.ExecuteScalar > 0) Then
                Return stResult.resOK
            End If

            ' errNoItemSel marks the "query succeeded, nothing matched" case, kept apart from
            ' errGenerico, which only the exception path returns.
            Return stResult.errNoItemSel
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.errGenerico
        End Try
    End Function

    ''' <summary>
    ''' Restituisce un ordine in coda data la sua chiave
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave ordine</param>
    ''' <param name="EscludiTerminati">Se TRUE, esclude gli ordini terminati</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdInCodaDaChiaveOrdine(ByVal CodImpianto As String, ByVal ChiaveOrdine As Integer, Optional ByVal EscludiTerminati As Boolean = True) As OrdInCoda

        ' Owns the connection for a lookup by order key within one plant, forwarding
        ' EscludiTerminati unchanged to the worker overload.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla

            Dim Result = RecuperaOrdInCodaDaChiaveOrdine(DBData, DBDataTran, CodImpianto, ChiaveOrdine, EscludiTerminati)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restituisce un ordine in coda data la sua chiave
    ''' </summary>
    ''' <param name="CodImpianto">Codice dell'impianto</param>
    ''' <param name="ChiaveOrdine">Chiave ordine</param>
    ''' <param name="EscludiTerminati">Se TRUE, esclude gli ordini terminati</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdInCodaDaChiaveOrdine(ByRef DBData As OdbcConnection, ByVal CodImpianto As String, ByVal ChiaveOrdine As Integer, Optional ByVal EscludiTerminati As Boolean = True) As OrdInCoda
        ' Uses the caller's open connection and keeps the same default of True for
        ' EscludiTerminati.
        Try
            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla
            Return RecuperaOrdInCodaDaChiaveOrdine(DBData, DBDataTran, CodImpianto, ChiaveOrdine, EscludiTerminati)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce un ordine in coda data la sua chiave
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="CodImpianto">Codice dell'impianto</param>
    ''' <param name="ChiaveOrdine">Chiave ordine</param>
    ''' <param name="EscludiTerminati">Se TRUE, esclude gli ordini terminati</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaOrdInCodaDaChiaveOrdine(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodImpianto As String, ByVal ChiaveOrdine As Integer, Optional ByVal EscludiTerminati As Boolean = True) As OrdInCoda
        Try
            Dim SQLStr As String = "SELECT * FROM dt_prz_imp_queue WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLStr += " AND CODIMP = ?"
            ' KORD is matched by concatenating the Integer ChiaveOrdine, while plant and company
            ' stay bound parameters.
            SQLStr += " AND KORD = " & ChiaveOrdine

            ' With the default True, rows whose PRODSTATE equals the End member are dropped.
            ' Passing False returns a row in any production state, including finished ones.
            If EscludiTerminati = True Then
                SQLStr += " AND PRODSTATE <> " & OrdInCoda.EnStatoProd.End
            End If

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBData)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCmd.Parameters.AddWithValue("@CODIMP", Utility.ValidateString((CodImpianto & "").Trim, MatchType.AlfaNumerico))

            Dim DataAdapter As New Odbc.OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DataAdapter.Fill(dt)

            Dim enumerator As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator()
            Dim result As OrdInCoda = Nothing

            ' Returns the first mapped row with KPrgPrz above zero. Otherwise it returns the last
            ' mapped row, or Nothing if the query returned no rows.
            While enumerator.MoveNext
                result = RiempiStrutturaOrdInCoda(enumerator)
                If result.KPrgPrz > 0 Then
                    Exit While
                End If
            End While
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista degli ordini in coda per un impianto
    ''' </summary>
    ''' <param name="CodImp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaOrdInCoda(ByVal CodImp As String) As List(Of OrdInCoda)
        ' Owns its connection for the full plant list. Nothing here means the query failed, while
        ' an empty plant gives an empty list.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla

            Dim Result = RecuperaListaOrdInCoda(DBData, DBDataTran, CodImp)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista degli ordini in coda per un impianto
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="CodImp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaOrdInCoda(ByRef DBData As OdbcConnection, ByVal CodImp As String) As List(Of OrdInCoda)
        ' Delegates on the caller's open connection with no transaction and leaves it open.
        Try
            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla
            Return RecuperaListaOrdInCoda(DBData, DBDataTran, CodImp)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista degli ordini in coda per un impianto
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="CodImp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaOrdInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodImp As String) As List(Of OrdInCoda)
        Try
            ' Lists every row for the plant that passes the company and STATO filters, in any
            ' PRODSTATE. With no ORDER BY, the list order is whatever the database returns.
            Dim SQLStr As String = "SELECT * FROM dt_prz_imp_queue WHERE (DITTA  IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            SQLStr += " AND CODIMP = ?"

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBData)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCmd.Parameters.AddWithValue("@CODIMP", Utility.ValidateString((CodImp & "").Trim, MatchType.AlfaNumerico))

            Dim DataAdapter As New Odbc.OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DataAdapter.Fill(dt)

            Dim enumerator As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator()
            ' The list is created before the loop, so zero matching rows yield an empty list
            ' rather than Nothing.
            Dim result As New List(Of OrdInCoda)

            While enumerator.MoveNext
                result.Add(RiempiStrutturaOrdInCoda(enumerator))
            End While
            ' One OrdInCoda is added per row, in the order Fill loaded them.
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Restituisce la lista degli ordini aperti in coda per un impianto
    ''' </summary>
    ''' <param name="CodiceImpianto">Codice impianto</param>
    ''' <returns></returns>
    '''  <remarks></remarks>
    Public Function RecuperaListaOrdApertiInCoda(ByVal CodiceImpianto As String) As List(Of OrdInCoda)
        ' Owns the connection for the open-orders list, following the same open, delegate and
        ' close pattern.
        Dim DBData As New OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla

            Dim Result = RecuperaListaOrdApertiInCoda(DBData, DBDataTran, CodiceImpianto)
            DBData.Close()

            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista degli ordini aperti in coda per un impianto
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="CodiceImpianto">Codice impianto</param>
    ''' <returns></returns>
    '''  <remarks></remarks>
    Public Function RecuperaListaOrdApertiInCoda(ByRef DBData As OdbcConnection, ByVal CodiceImpianto As String) As List(Of OrdInCoda)
        ' Reuses the caller's open connection without a transaction.
        Try
            Dim DBDataTran As OdbcTransaction = Nothing  'Transazione nulla
            Return RecuperaListaOrdApertiInCoda(DBData, DBDataTran, CodiceImpianto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Restituisce la lista degli ordini aperti in coda per un impianto
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="CodiceImpianto">Codice impianto</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaOrdApertiInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodiceImpianto As String) As List(Of OrdInCoda)
        Try
            Dim SQLStr As String = "SELECT * FROM dt_prz_imp_queue WHERE (DITTA  IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') "
            SQLStr += " AND CODIMP = ?"
            ' Compared with RecuperaListaOrdInCoda, the only difference is this exclusion of rows
            ' in the End production state.
            SQLStr += " AND PRODSTATE <> " & OrdInCoda.EnStatoProd.End

            Dim DBCmd As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                DBCmd = New OdbcCommand(SQLStr, DBData)
            Else
                DBCmd = New OdbcCommand(SQLStr, DBData, DBDataTran)
            End If
            DBCmd.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCmd.Parameters.AddWithValue("@CODIMP", Utility.ValidateString((CodiceImpianto & "").Trim, MatchType.AlfaNumerico))

            Dim DataAdapter As New Odbc.OdbcDataAdapter(DBCmd)
            Dim dt As New DataTable
            DataAdapter.Fill(dt)

            Dim enumerator As IEnumerator(Of DataRow) = dt.Rows.GetEnumerator()
            Dim result As New List(Of OrdInCoda)

            ' Every row that is not in the End state is mapped and kept, with no check on KPrgPrz
            ' as the single-order lookups do.
            While enumerator.MoveNext
                result.Add(RiempiStrutturaOrdInCoda(enumerator))
            End While
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one queue entry inside a transaction the method opens and owns. It returns True only
    ''' after a successful commit, and False after any failure, which is logged and rolled back.
    ''' </summary>
    Public Function InserisciOrdInCoda(ByVal KPrgPrz As Integer, ByVal KOrd As Integer, ByVal CodImp As String, ByVal Qta As Decimal, ByVal Urg As Priorita) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The transaction is started only after Open succeeds, so DBDataTran stays Nothing if
            ' opening the connection fails.
            DBDataTran = DBData.BeginTransaction

            ' A False result from the transactional overload is turned into an exception so that
            ' the catch block logs it and rolls back. The message joins all the arguments, for
            ' example KPrgPrz 10 and KOrd 5 yield a text beginning er_InserisciOrdInCoda_10_5_.
            If InserisciOrdInCoda(DBData, DBDataTran, KPrgPrz, KOrd, CodImp, Qta, Urg) = False Then Throw New Exception("er_InserisciOrdInCoda_" & KPrgPrz & "_" & KOrd & "_" & CodImp & "_" & Qta & "_" & Urg)

            ' The commit runs only when the insert reported success, so nothing is persisted from
            ' a failed attempt.
            DBDataTran.Commit()
            DBData.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Rollback is attempted only when a transaction was actually begun. It is skipped if
            ' Open or BeginTransaction was what threw.
            If DBDataTran IsNot Nothing Then
                DBDataTran.Rollback()
            End If
            Return False
        Finally
            If Not DBData.State = ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

#End Region
End Class
