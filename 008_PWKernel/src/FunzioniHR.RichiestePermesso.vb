Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports System.Data.Common
Imports System.Globalization
Imports PWKernel.Enumeratori
Imports PWKernel.StrutturaDipendente
Imports PWKernel.FunzioniReport
Imports PWKernel.FunzioniTicket
Imports System.Linq
Imports TelnoVan.Extensions

Partial Public Class FunzioniHR

#Region "RICHIESTE DI PERMESSO / ASSENZA"

#Region "Approvazione richieste di permesso/giustificativo"

    ''' <summary>
    ''' Recupera la richiesta di permesso con la chiave indicata
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="Chiave"></param>
    ''' <returns>Struttura con i dati della richiesta; nothing in caso di errore</returns>
    Public Function RecuperaRichiestaPermesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Chiave As Integer) As RichiestaPermesso
        Dim ret As New RichiestaPermesso
        Try

            ' Rows with no company as well as rows for the logged-in company are visible.
            Dim SQL_Where As String = "SELECT * FROM dt_giustif_rich WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            SQL_Where &= " AND CHIAVE = " & Chiave

            Dim Listino As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL_Where)
            If Listino Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQL_Where)
            End If
            ret = New RichiestaPermesso
            ' If several rows share the key, the last one read wins. With no rows the method
            ' returns an empty RichiestaPermesso, not Nothing; Nothing is returned only on error.
            Do While Listino.MoveNext
                ret = RiempiStrutturaRichiestaPermesso(Listino)
            Loop
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Recupera la richiesta di permesso collegata al ticket indicato
    ''' </summary>
    ''' <param name="ChiaveTicket"></param>
    ''' <returns>Struttura con i dati della richiesta; nothing in caso di errore</returns>
    Public Function RecuperaRichiestaPermessoDaChiaveTicket(ChiaveTicket As Integer) As RichiestaPermesso
        Dim ret As RichiestaPermesso = Nothing
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' With no transaction, the queries run directly on the connection.
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = RecuperaRichiestaPermessoDaChiaveTicket(DBData, DBDataTran, ChiaveTicket)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        Finally
            ' The Finally block closes the connection on every path, including when Open or the
            ' query throws.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Recupera la richiesta di permesso collegata al ticket indicato
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveTicket"></param>
    ''' <returns>Struttura con i dati della richiesta; nothing in caso di errore</returns>
    Public Function RecuperaRichiestaPermessoDaChiaveTicket(ByRef DBData As OdbcConnection, ChiaveTicket As Integer) As RichiestaPermesso
        Dim ret As RichiestaPermesso = Nothing
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = RecuperaRichiestaPermessoDaChiaveTicket(DBData, DBDataTran, ChiaveTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Recupera la richiesta di permesso collegata al ticket indicato
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveTicket"></param>
    ''' <returns>Struttura con i dati della richiesta; nothing in caso di errore</returns>
    Public Function RecuperaRichiestaPermessoDaChiaveTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveTicket As Integer) As RichiestaPermesso
        Dim ret As New RichiestaPermesso
        Try

            Dim SQL_Where As String = "SELECT * FROM dt_giustif_rich WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            SQL_Where &= " AND CHIAVETICKET = " & ChiaveTicket

            Dim Listino As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, SQL_Where)
            If Listino Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQL_Where)
            End If
            ret = New RichiestaPermesso
            ' As in the lookup by key, the last row read wins, and an unknown ticket yields an
            ' empty structure rather than Nothing.
            Do While Listino.MoveNext
                ret = RiempiStrutturaRichiestaPermesso(Listino)
            Loop
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Controlla la presenza di una richiesta di permesso collegata al ticket indicato
    ''' </summary>
    ''' <param name="ChiaveTicket"></param>
    ''' <returns></returns>
    Public Function ControllaPresenzaRichiestaPermessoDaChiaveTicket(ChiaveTicket As Integer) As stResult
        Dim ret As stResult
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = ControllaPresenzaRichiestaPermessoDaChiaveTicket(DBData, DBDataTran, ChiaveTicket)
            ' Errore is turned into an exception so it is logged with the ticket key and the
            ' connection is closed. The caller still receives Errore.
            If ret = stResult.Errore Then
                Throw New Exception("er_ControllaPresenzaRichiestaPermessoDaChiaveTicket_" & ChiaveTicket)
            End If
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = stResult.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Controlla la presenza di una richiesta di permesso collegata al ticket indicato
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="ChiaveTicket"></param>
    ''' <returns></returns>
    Public Function ControllaPresenzaRichiestaPermessoDaChiaveTicket(ByRef DBData As OdbcConnection, ChiaveTicket As Integer) As stResult
        Dim ret As stResult
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = ControllaPresenzaRichiestaPermessoDaChiaveTicket(DBData, DBDataTran, ChiaveTicket)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = stResult.Errore
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Controlla la presenza di una richiesta di permesso collegata al ticket indicato
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="DBDataTran"></param>
    ''' <param name="ChiaveTicket"></param>
    ''' <returns></returns>
    Public Function ControllaPresenzaRichiestaPermessoDaChiaveTicket(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ChiaveTicket As Integer) As stResult
        Dim ret As stResult
        Try
            Dim StrSQL As String = "SELECT COUNT(*) FROM dt_giustif_rich WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "
            StrSQL &= " AND CHIAVETICKET = " & ChiaveTicket

            Dim QRY As OdbcCommand = Nothing
            ' The command is bound to the transaction when one is supplied. This lets the check
            ' run inside an insert or update that has not yet been committed.
            If DBDataTran Is Nothing Then
                QRY = New OdbcCommand(StrSQL, DBData)
            Else
                QRY = New OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            ' The result has three states: Esiste when at least one row matches, NonEsiste when
            ' none match, and Errore when the query fails.
            ret = If(QRY.ExecuteScalar > 0, stResult.Esiste, stResult.NonEsiste)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = stResult.Errore
        End Try
        Return ret
    End Function

#Region "Nuova Approvazione"

    ''' <summary>
    ''' Restituisce l'elenco delle richieste di permesso approvate dal responsabile presenti nel sistema per la data specificata
    ''' per il dipendente indicato
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <param name="DataGiorno"></param>
    ''' <returns>Struttura con i dati di tutte le richieste aperte per il giorno indicato; nothing se non se ne trova nessuna</returns>
    Public Function RecuperaListaRichiesteAperteDipendenteGiorno(Dipendente As String, DataGiorno As Integer) As ArrayList
        Dim ret As ArrayList = Nothing
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = RecuperaListaRichiesteAperteDipendenteGiorno(DBData, DBDataTran, Dipendente, DataGiorno)
            ' Nothing from the inner call means an error, not an empty result. It is rethrown here
            ' so the failure is logged with the employee and the day.
            If ret Is Nothing Then
                Throw New Exception("er_RecuperaListaRichiesteAperteDipendenteGiorno_" & Dipendente & "_" & DataGiorno)
            End If
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Restituisce l'elenco delle richieste di permesso approvate dal responsabile presenti nel sistema per la data specificata
    ''' per il dipendente indicato
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <returns>Struttura con i dati di tutte le richieste aperte per il giorno indicato; nothing se non se ne trova nessuna</returns>
    Public Function RecuperaListaRichiesteAperteDipendenteGiorno(ByRef DBData As OdbcConnection, Dipendente As String, DataGiorno As Integer) As ArrayList
        Dim ret As ArrayList = Nothing
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = RecuperaListaRichiesteAperteDipendenteGiorno(DBData, DBDataTran, Dipendente, DataGiorno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Restituisce l'elenco delle richieste di permesso approvate dal responsabile presenti nel sistema per la data specificata
    ''' per il dipendente indicato
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <returns>Struttura con i dati di tutte le richieste aperte per il giorno indicato; nothing se non se ne trova nessuna</returns>
    Public Function RecuperaListaRichiesteAperteDipendenteGiorno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, DataGiorno As Integer) As ArrayList
        Dim ret As ArrayList = Nothing
        Try
            ' DataGiorno must be a yyyyMMdd integer; it is converted to text before parsing. A
            ' value that is not a valid date throws, and the method then returns Nothing.
            Dim DataElab As DateTime = DateTime.ParseExact(DataGiorno, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
            ' Only rows with a null or empty STATO and an approval state of Approvato are
            ' returned.
            Dim StrSQL As String = "SELECT * FROM dt_giustif_rich WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            StrSQL += " AND DIPENDENTE = '" & Utility.ValidateString((If(Dipendente, "")).Trim(), MatchType.Literal) & "'"
            StrSQL += " AND STATOAPPROVAZIONE = " & CInt(Approvazione.Approvata)
            ' A request covers the day when its start date is on or before the day and its end
            ' date is on or after it, comparing dates only.
            StrSQL += " AND " & Utility.SQL_DateTimeToDate("DATAINIZIO") & " <= '" & DataElab.ToString("yyyy-MM-dd") & "' "
            StrSQL += " AND " & Utility.SQL_DateTimeToDate("DATAFINE") & " >= '" & DataElab.ToString("yyyy-MM-dd") & "' "
            Dim Listino As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrSQL)
            If Listino Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & StrSQL)
            End If
            ' No matching request gives an empty list. Nothing means the query or the date parsing
            ' failed.
            ret = New ArrayList
            Do While Listino.MoveNext
                ret.Add(RiempiStrutturaRichiestaPermesso(Listino))
            Loop
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Restituisce l'elenco delle richieste di permesso approvate dal responsabile presenti nel sistema fra le date indicate
    ''' per il dipendente indicato
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <returns>Struttura con i dati di tutte le richieste per il giorno indicato; nothing se non se ne trova nessuna</returns>
    Public Function RecuperaListaRichiesteAperteDipendenteTraDate(Dipendente As String, DataInizio As Integer, DataFine As Integer, Optional ByVal RecuperaAncheRifiutate As Boolean = False) As Dictionary(Of Integer, List(Of RichiestaPermesso))
        Dim ret As Dictionary(Of Integer, List(Of RichiestaPermesso)) = Nothing
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = RecuperaListaRichiesteAperteDipendenteTraDate(DBData, DBDataTran, Dipendente, DataInizio, DataFine, RecuperaAncheRifiutate)
            ' As above, Nothing signals an error from the inner call. An empty dictionary passes
            ' through unchanged.
            If ret Is Nothing Then
                Throw New Exception("er_RecuperaListaRichiesteAperteDipendenteGiorno_" & Dipendente & "_" & DataInizio & "_" & DataFine)
            End If
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Restituisce l'elenco delle richieste di permesso approvate dal responsabile presenti nel sistema tra le date indicate
    ''' per il dipendente indicato
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <returns>Struttura con i dati di tutte le richieste nel periodo indicato; nothing se non se ne trova nessuna</returns>
    Public Function RecuperaListaRichiesteAperteDipendenteTraDate(ByRef DBData As OdbcConnection, Dipendente As String, DataInizio As Integer, DataFine As Integer, Optional ByVal RecuperaAncheRifiutate As Boolean = False) As Dictionary(Of Integer, List(Of RichiestaPermesso))
        Dim ret As Dictionary(Of Integer, List(Of RichiestaPermesso)) = Nothing
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = RecuperaListaRichiesteAperteDipendenteTraDate(DBData, DBDataTran, Dipendente, DataInizio, DataFine, RecuperaAncheRifiutate)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Restituisce l'elenco delle richieste di permesso inserite nel sistema tra le date indicate
    ''' per il dipendente indicato
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <returns>Struttura con i dati di tutte le richieste per il giorno indicato; nothing se non se ne trova nessuna</returns>
    Public Function RecuperaListaRichiesteAperteDipendenteTraDate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, DataInizio As Integer, DataFine As Integer, Optional ByVal RecuperaAncheRifiutate As Boolean = False) As Dictionary(Of Integer, List(Of RichiestaPermesso))
        Dim ret As Dictionary(Of Integer, List(Of RichiestaPermesso)) = Nothing
        Try
            ' Both bounds must be yyyyMMdd integers. An invalid value throws and the method
            ' returns Nothing. No check is made that DataInizio is not after DataFine.
            Dim DataElabInizio As DateTime = DateTime.ParseExact(DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())
            Dim DataElabFine As DateTime = DateTime.ParseExact(DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo())

            Dim StrSQL As String = "SELECT * FROM dt_giustif_rich WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"


            StrSQL += " AND DIPENDENTE = '" & Utility.ValidateString((If(Dipendente, "")).Trim(), MatchType.Literal) & "'"
            ' With RecuperaAncheRifiutate, rejected requests are returned alongside approved ones,
            ' in the same per-day lists.
            If RecuperaAncheRifiutate Then
                StrSQL &= " AND STATOAPPROVAZIONE IN (" & CInt(Approvazione.Approvata) & "," & CInt(Approvazione.NonApprovata) & ")"
            Else
                StrSQL &= " AND STATOAPPROVAZIONE = " & CInt(Approvazione.Approvata)
            End If

            ' The four branches cover a request that spans the window start, spans the window end,
            ' starts inside the window, or ends inside it. Together they match any request
            ' overlapping the window, with both ends inclusive.
            StrSQL &= " AND (     (" & Utility.SQL_DateTimeToDate("DATAINIZIO") & " <= '" & DataElabInizio.ToString("yyyy-MM-dd") & "' AND " & Utility.SQL_DateTimeToDate("DATAFINE") & " >= '" & DataElabInizio.ToString("yyyy-MM-dd") & "')  "
            StrSQL &= "OR  (" & Utility.SQL_DateTimeToDate("DATAINIZIO") & " <= '" & DataElabFine.ToString("yyyy-MM-dd") & "' AND " & Utility.SQL_DateTimeToDate("DATAFINE") & " >= '" & DataElabFine.ToString("yyyy-MM-dd") & "') "
            StrSQL &= "OR  (" & Utility.SQL_DateTimeToDate("DATAINIZIO") & " >= '" & DataElabInizio.ToString("yyyy-MM-dd") & "' AND " & Utility.SQL_DateTimeToDate("DATAINIZIO") & " <= '" & DataElabFine.ToString("yyyy-MM-dd") & "') "
            StrSQL &= "OR  (" & Utility.SQL_DateTimeToDate("DATAFINE") & " >= '" & DataElabInizio.ToString("yyyy-MM-dd") & "' AND " & Utility.SQL_DateTimeToDate("DATAFINE") & " <= '" & DataElabFine.ToString("yyyy-MM-dd") & "'))"
            Dim Listino As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, DBDataTran, StrSQL)
            If Listino Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & StrSQL)
            End If
            ' No matching request gives an empty dictionary. Nothing is reserved for errors.
            ret = New Dictionary(Of Integer, List(Of RichiestaPermesso))
            Dim ValoreRichiesta As New RichiestaPermesso
            Do While Listino.MoveNext
                ValoreRichiesta = RiempiStrutturaRichiestaPermesso(Listino)
                ' Each request is clipped to the queried window. For example, a request running
                ' from the 3rd to the 10th, queried for the 5th to the 7th, is listed under the
                ' 5th, 6th and 7th only.
                Dim DataElaborazione As DateTime = If(ValoreRichiesta.DataInizio.Date < DataElabInizio, DataElabInizio, ValoreRichiesta.DataInizio.Date)
                Dim DataFineElaborazione As DateTime = If(ValoreRichiesta.DataFine.Date > DataElabFine, DataElabFine, ValoreRichiesta.DataFine.Date)
                ' The loop is inclusive of the last day. A request whose clipped end falls before
                ' its clipped start adds nothing.
                Do While Not DataElaborazione > DataFineElaborazione
                    ' Only days covered by at least one request get a key. The same
                    ' RichiestaPermesso instance is added under every day it covers, so changing
                    ' it through one day's list changes it in all of them.
                    If Not ret.ContainsKey(DataElaborazione.ToInt) Then ret.Add(DataElaborazione.ToInt, New List(Of RichiestaPermesso))
                    ret(DataElaborazione.ToInt).Add(ValoreRichiesta)
                    DataElaborazione = DataElaborazione.AddDays(1)
                Loop
            Loop
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = Nothing
        End Try
        Return ret
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Controlla la presenza di una richiesta da parte dello stesso dipendente per il giorno e la durata specificata
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <param name="DataInizio"></param>
    ''' <param name="DataFine"></param>
    ''' <returns></returns>
    Public Function ControllaPresenzaRichiestaPermessoDaDipendenteDate(Dipendente As String, DataInizio As DateTime, DataFine As DateTime, Optional ChiaveRichiesta As Integer = 0) As stResult
        Dim ret As stResult
        Dim DBData As New OdbcConnection()
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = ControllaPresenzaRichiestaPermessoDaDipendenteDate(DBData, DBDataTran, Dipendente, DataInizio, DataFine, ChiaveRichiesta)
            ' As with the ticket check, Errore is logged with its arguments and passed through
            ' unchanged.
            If ret = stResult.Errore Then
                Throw New Exception("er_ControllaPresenzaRichiestaPermessoDaDipendenteDate_" & Dipendente & "_" & DataInizio & "_" & DataFine & "_" & ChiaveRichiesta)
            End If
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = stResult.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Controlla la presenza di una richiesta da parte dello stesso dipendente per il giorno e la durata specificata
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <param name="DataInizio"></param>
    ''' <param name="DataFine"></param>
    ''' <returns></returns>
    Public Function ControllaPresenzaRichiestaPermessoDaDipendenteDate(ByRef DBData As OdbcConnection, Dipendente As String, DataInizio As DateTime, DataFine As DateTime, Optional ChiaveRichiesta As Integer = 0) As stResult
        Dim ret As stResult
        Try
            Dim DBDataTran As OdbcTransaction = Nothing
            ret = ControllaPresenzaRichiestaPermessoDaDipendenteDate(DBData, DBDataTran, Dipendente, DataInizio, DataFine, ChiaveRichiesta)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = stResult.Errore
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Controlla la presenza di una richiesta da parte dello stesso dipendente per il giorno e la durata specificata
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <param name="DataInizio"></param>
    ''' <param name="DataFine"></param>
    ''' <returns></returns>
    Public Function ControllaPresenzaRichiestaPermessoDaDipendenteDate(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, DataInizio As DateTime, DataFine As DateTime, Optional ChiaveRichiesta As Integer = 0) As stResult
        Dim ret As stResult
        Try
            Dim StrSQL As String = "SELECT COUNT(*) FROM dt_giustif_rich WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            StrSQL &= " AND DIPENDENTE = '" & Utility.ValidateString((If(Dipendente, "")).Trim(), MatchType.Literal) & "'"
            ' Every approval state except Rifiutato is counted, so requests still awaiting a
            ' decision also block a new one.
            StrSQL &= " AND STATOAPPROVAZIONE <> " & CInt(Approvazione.NonApprovata)
            ' A positive ChiaveRichiesta leaves that request out of the count, so re-checking an
            ' existing request does not match itself. The default 0 excludes nothing.
            If ChiaveRichiesta > 0 Then StrSQL &= " AND CHIAVE <> " & ChiaveRichiesta

            StrSQL &= " AND ( "
            ' BETWEEN is inclusive, so two ranges that share only one day count as overlapping.
            ' Times of day are ignored on both sides: a morning permission and an afternoon
            ' permission on the same day still collide.
            StrSQL &= "     ('" & DataInizio.ToString("yyyy-MM-dd") & "'       BETWEEN  " & Utility.SQL_DateTimeToDate("DATAINIZIO") & " AND  " & Utility.SQL_DateTimeToDate("DATAFINE") & " )  "
            StrSQL &= "  OR ('" & DataFine.ToString("yyyy-MM-dd") & "'         BETWEEN  " & Utility.SQL_DateTimeToDate("DATAINIZIO") & " AND  " & Utility.SQL_DateTimeToDate("DATAFINE") & " )  "
            StrSQL &= "  OR ( " & Utility.SQL_DateTimeToDate("DATAINIZIO") & " BETWEEN '" & DataInizio.ToString("yyyy-MM-dd") & "'       AND '" & DataFine.ToString("yyyy-MM-dd") & "'       )  "
            StrSQL &= "  OR ( " & Utility.SQL_DateTimeToDate("DATAFINE") & "   BETWEEN '" & DataInizio.ToString("yyyy-MM-dd") & "'       AND '" & DataFine.ToString("yyyy-MM-dd") & "'       )  "
            StrSQL &= " )"

            Dim QRY As OdbcCommand = Nothing
            If DBDataTran Is Nothing Then
                QRY = New OdbcCommand(StrSQL, DBData)
            Else
                QRY = New OdbcCommand(StrSQL, DBData, DBDataTran)
            End If
            ret = If(QRY.ExecuteScalar > 0, stResult.Esiste, stResult.NonEsiste)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = stResult.Errore
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Inserimento di una richiesta di un giustificativo
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <param name="DataOraInizio"></param>
    ''' <param name="DataOraFine"></param>
    ''' <param name="Giustificativo"></param>
    ''' <param name="Nota"></param>
    ''' <param name="Responsabile"></param>
    ''' <param name="GiornataIntera"></param>
    ''' <returns>Chiave della richiesta inserita; -1 in caso di errore</returns>
    Public Function InserisciRichiestaPermesso(Dipendente As String, DataOraInizio As DateTime, DataOraFine As DateTime, Giustificativo As String, Nota As String, Responsabile As String, GiornataIntera As Boolean) As Integer
        Dim ret As Integer
        Dim DBData As New OdbcConnection()
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The insert and the read-back of the key share this transaction. They are committed
            ' together or rolled back together.
            DBDataTran = DBData.BeginTransaction()
            ret = InserisciRichiestaPermesso(DBData, DBDataTran, Dipendente, DataOraInizio, DataOraFine, Giustificativo, Nota, Responsabile, GiornataIntera)
            ' The inner call returns -1 on error and 0 when the key could not be read back. Both
            ' cases land here and roll the transaction back, so nothing is committed without a
            ' usable key.
            If Not ret > 0 Then
                Throw New Exception("er_InserisciRichiestaPermesso")
            End If
            DBDataTran.Commit()
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is rolled back only after the connection was opened and the
            ' transaction begun. Earlier failures leave it Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            ret = -1
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Inserimento di una richiesta di un giustificativo
    ''' </summary>
    ''' <param name="Dipendente"></param>
    ''' <param name="DataOraInizio"></param>
    ''' <param name="DataOraFine"></param>
    ''' <param name="Giustificativo"></param>
    ''' <param name="Nota"></param>
    ''' <param name="Responsabile"></param>
    ''' <param name="GiornataIntera"></param>
    ''' <returns>Chiave della richiesta inserita; -1 in caso di errore</returns>
    Public Function InserisciRichiestaPermesso(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, Dipendente As String, DataOraInizio As DateTime, DataOraFine As DateTime, Giustificativo As String, Nota As String, Responsabile As String, GiornataIntera As Boolean) As Integer
        Dim ret As Integer
        Try
            Dim StrSQL As String = "INSERT INTO dt_giustif_rich(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DIPENDENTE, DATARICHIESTA, CODGIUSTIF, DATAINIZIO, DATAFINE, GIORNATAINTERA, NOTA, RESPONSABILE, STATOAPPROVAZIONE, DATAAPPROVAZIONE, USERAPPROVAZIONE, CHIAVETICKET)"
            ' The values must follow the column list above one for one. INUSE 0, an empty
            ' PRGINUSE, the session ID in USERINUSE and an empty STATO are set on every new row.
            StrSQL &= " VALUES (0, '" & Login.SessionID & "', '', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', '" & Login.Azienda & "', '',"
            ' The new key is MAX(CHIAVE)+1 over the whole table, across all companies, computed
            ' inside the INSERT itself. COALESCE makes the first row ever get 1. The NEWK alias
            ' keeps the subquery separate from the table being inserted into.
            StrSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_giustif_rich AS NEWK),"
            StrSQL &= "'" & Utility.ValidateString((If(Dipendente, "")).Trim(), MatchType.Literal) & "',"
            ' DATARICHIESTA is written as an unquoted eight-digit yyyyMMdd number taken from
            ' today's date, not as a SQL date literal.
            StrSQL &= DateTime.Today.ToString("yyyyMMdd") & ","
            StrSQL &= "'" & Utility.ValidateString((If(Giustificativo, "")).Trim(), MatchType.Literal) & "',"
            ' The full date and time are stored here. The lookups and overlap checks compare only
            ' the date part of DATAINIZIO and DATAFINE.
            StrSQL &= "'" & DataOraInizio.ToSQLDateTime & "',"
            StrSQL &= "'" & DataOraFine.ToSQLDateTime & "',"
            StrSQL &= Utility.Convert_BooleanToInt(GiornataIntera) & ","
            StrSQL &= "'" & Utility.ValidateString((If(Nota, "")).Trim(), MatchType.Literal) & "',"
            StrSQL &= "'" & Utility.ValidateString((If(Responsabile, "")).Trim(), MatchType.Literal) & "',"
            ' These fill STATOAPPROVAZIONE, DATAAPPROVAZIONE, USERAPPROVAZIONE and CHIAVETICKET,
            ' in that order. A new request has no approval date or approver and no linked ticket.
            StrSQL &= "1,NULL, '', 0"
            StrSQL &= ")"

            Dim QRY As New OdbcCommand(StrSQL, DBData, DBDataTran)
            If Not QRY.ExecuteNonQuery() > 0 Then
                Throw New Exception("er_InserisciRichiestaPermesso")
            End If

            Dim Chiave As Integer = 0
            ' The new key is read back as the highest CHIAVE whose USERINUSE holds this session
            ' ID. This relies on the INSERT above writing Login.SessionID into USERINUSE. It also
            ' relies on running in the same transaction, so the uncommitted row is visible.
            StrSQL = "SELECT MAX(CHIAVE) FROM dt_giustif_rich WHERE USERINUSE='" & Login.SessionID & "'"
            QRY = New OdbcCommand(StrSQL, DBData, DBDataTran)
            ' Appending "" turns a Nothing or DBNull result into an empty string. When no row
            ' matches, Chiave therefore stays 0 rather than failing in Integer.Parse.
            Dim Valore As String = QRY.ExecuteScalar & ""
            If Valore <> "" Then Chiave = Integer.Parse(Valore)
            ret = Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ret = -1
        End Try
        Return ret
    End Function

#End Region

End Class
