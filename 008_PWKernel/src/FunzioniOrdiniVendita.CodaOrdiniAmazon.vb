' Stores and reads two queue tables: ws_ordven_ric_queue holds incoming sales-order requests and
' ws_ordven_amz_queue holds transactions tied to a queue row through CHIAVECODA. Most operations
' come as a set of overloads. One opens its own connection from Login.DBAziendaString, and also
' its own transaction when it writes. Another takes only a caller's connection and passes Nothing
' as the transaction. The last does the actual SQL inside whatever connection and transaction it
' is given. Reads see only rows whose DITTA is empty, null or Login.Azienda and whose STATO is
' empty. Failures are logged and returned as Nothing, -1, False or stResult.Errore instead of
' being thrown to the caller.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniVendita

#Region "Coda richieste ordini"
    ''' <summary>
    ''' Counts the company's active request rows with this origin and ID. The result is Ok when at
    ''' least one matches, KO when none does, and Errore when the query fails. Because it runs on
    ''' the caller's transaction, it also sees rows that transaction has inserted but not yet
    ''' committed.
    ''' </summary>
    Public Function ControllaPresenzaOrdineInCodaDaID(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Origine As OrigineDatoApi, ByVal IDOrdine As String) As stResult
        Try
            ' Concatenating IDOrdine with "" turns Nothing into an empty string before Trim, so a
            ' null ID cannot raise an error here. Origine is an enum, and & writes its numeric
            ' value into the SQL.
            Dim Sql As String = "SELECT COUNT(*) FROM ws_ordven_ric_queue WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')" & _
                " AND ORIGINE = " & Origine & " AND ID = '" & Utility.ValidateString((IDOrdine & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "'"
            Dim RS As New OdbcCommand(Sql, DBData, DBDataTran)
            Dim objCount As Object = RS.ExecuteScalar
            Dim ValoreCount As Integer = 0
            ' A DBNull or non-integer count is thrown into the Catch so that it comes back as
            ' Errore, which callers can tell apart from KO.
            If objCount Is DBNull.Value OrElse Integer.TryParse(objCount, ValoreCount) = False Then
                Throw New Exception("er_ControllaPresenzaOrdineInCodaDaID " & Sql)
            Else
                If ValoreCount > 0 Then
                    Return stResult.Ok
                End If
                Return stResult.KO
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function
    ''' <summary>
    ''' Uses its own connection without a transaction. It also treats a returned record whose Chiave
    ''' is not positive as a failure, so the caller gets Nothing.
    ''' </summary>
    Public Function RecuperaOrdineInCoda(ByVal Chiave As Integer) As CodaOrdini

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ValoreRestituito As CodaOrdini = RecuperaOrdineInCoda(DBData, Nothing, Chiave)

            ' Comparisons evaluate left to right, so this reads as (Chiave > 0) = False, which is
            ' true for any Chiave of 0 or less. If the worker returned Nothing, reading .Chiave
            ' raises an exception, and the Catch also turns that into Nothing.
            If ValoreRestituito.Chiave > 0 = False Then
                Throw New Exception("er_RecuperaOrdineInCoda_" & Chiave)
            End If

            DBData.Close()                ' Chiude la connessione al Database
            Return ValoreRestituito

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()     ' Se il database è già aperto lo chiude.
        End Try

    End Function
    ''' <summary>
    ''' Runs on the caller's connection with no transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaOrdineInCoda(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As CodaOrdini
        Try
            Return RecuperaOrdineInCoda(DBData, Nothing, Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up one active row of the company by CHIAVE. Only the first row read is used. A missing
    ''' row and a failed query both return Nothing, so callers cannot tell them apart.
    ''' </summary>
    Public Function RecuperaOrdineInCoda(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As CodaOrdini
        Try
            Dim stSQL As String
            stSQL = "SELECT * FROM ws_ordven_ric_queue"
            stSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            stSQL &= " AND CHIAVE = " & Chiave
            ' A Nothing enumerator from Utility.GetIEnumerator is treated as a failed query.
            Dim Rs = Utility.GetIEnumerator(DBData, DBDataTran, stSQL, Nothing)
            If Rs Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & stSQL)
            Else
                ' The brackets are needed because myClass is a Visual Basic keyword.
                Dim [myClass] As New CodaOrdini
                If Rs.MoveNext = True Then
                    [myClass] = RiempiStrutturaCodaOrdini(Rs)
                Else
                    Return Nothing
                End If
                Return [myClass]
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection. An empty list is returned as a normal result when nothing is
    ''' pending, and only a Nothing from the worker becomes a logged failure.
    ''' </summary>
    Public Function RecuperaListaCodaOrdiniDaElaborareDaMetodo(ByVal Metodo As OperazioneApi, Optional ByVal Origine As OrigineDatoApi? = Nothing) As List(Of CodaOrdini)

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ValoreRestituito As List(Of CodaOrdini) = RecuperaListaCodaOrdiniDaElaborareDaMetodo(DBData, Nothing, Metodo, Origine)

            If ValoreRestituito Is Nothing Then
                DBData.Close()
                ' The enum values appear as numbers in the message. For example, Metodo 3 and
                ' Origine 1 give "er_RecuperaListaCodaOrdiniDaElaborareDaMetodo_3 1".
                Throw New Exception("er_RecuperaListaCodaOrdiniDaElaborareDaMetodo_" & Metodo & If(Origine.HasValue, " " & Origine.Value, ""))
            End If

            DBData.Close()                ' Chiude la connessione al Database
            Return ValoreRestituito

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()     ' Se il database è già aperto lo chiude.
        End Try

    End Function
    ''' <summary>
    ''' Runs on the caller's connection with no transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaListaCodaOrdiniDaElaborareDaMetodo(ByRef DBData As OdbcConnection, ByVal Metodo As OperazioneApi, Optional ByVal Origine As OrigineDatoApi? = Nothing) As List(Of CodaOrdini)
        Try
            Return RecuperaListaCodaOrdiniDaElaborareDaMetodo(DBData, Nothing, Metodo, Origine)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the company's active rows for one METODO that are still at NonElaborato, oldest
    ''' DATARIC first, so requests come back in arrival order.
    ''' </summary>
    Public Function RecuperaListaCodaOrdiniDaElaborareDaMetodo(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Metodo As OperazioneApi, Optional ByVal Origine As OrigineDatoApi? = Nothing) As List(Of CodaOrdini)
        Try
            Dim stSQL As String
            stSQL = "SELECT * FROM ws_ordven_ric_queue"
            stSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            ' METODO is compared as a quoted string, while ELABORATO and ORIGINE are compared as
            ' bare numbers.
            stSQL &= " AND METODO = '" & Metodo & "' AND ELABORATO = " & StatoElaborazioneCoda.NonElaborato
            ' Without Origine, pending rows from every origin are included.
            If Origine.HasValue Then stSQL &= " AND ORIGINE = " & Origine.Value
            stSQL &= " ORDER BY DATARIC"
            Dim Rs = Utility.GetIEnumerator(DBData, DBDataTran, stSQL, Nothing)
            If Rs Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & stSQL)
            Else
                Dim ListaClassi As List(Of CodaOrdini) = New List(Of CodaOrdini)
                While Rs.MoveNext
                    ListaClassi.Add(RiempiStrutturaCodaOrdini(Rs))
                End While

                Return ListaClassi
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction and returns the new CHIAVE. It commits only when the
    ''' worker returns a positive key; otherwise it rolls back and returns -1.
    ''' </summary>
    Public Function InserisciRichiestaOrdineWS(ByVal Origine As OrigineDatoApi, ByVal Metodo As OperazioneApi, ByVal IdOrdine As String, ByVal NumeroOrdine As String, _
                                 ByVal DataOrdine As Integer, ByVal ModPagamento As String, ByVal Intestatario As String, _
                                 ByVal KIndFatt As String, ByVal KIndSped As String, ByVal Json As String, _
                                 ByVal JsonOrigine As String, ByVal Elaborato As StatoElaborazioneCoda, Optional ByVal NumeroConfermaOrdine As String = "") As Integer

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            Dim ValoreRestituito As Integer = InserisciRichiestaOrdineWS(DBData, DBDataTran, Origine, Metodo, IdOrdine, NumeroOrdine, _
                                                                      DataOrdine, ModPagamento, Intestatario, KIndFatt, _
                                                                      KIndSped, Json, JsonOrigine, Elaborato, NumeroConfermaOrdine)
            ' A result of 0 means the row was written but its key could not be read back. It is
            ' still treated as a failure, so the insert is rolled back as well.
            If ValoreRestituito <= 0 Then
                Throw New Exception("er_InserisciRichiestaOrdineWS")
            End If

            DBDataTran.Commit()
            DBData.Close()                ' Chiude la connessione al Database
            Return ValoreRestituito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()     ' Se il database è già aperto lo chiude.
        End Try
    End Function

    ''' <summary>
    ''' Writes a new request row with INUSE 0, the session ID in USERINUSE, STATO empty, DITTA set
    ''' to the current company and DATARIC set to now. It then reads back the key the row received.
    ''' </summary>
    Public Function InserisciRichiestaOrdineWS(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Origine As OrigineDatoApi, ByVal Metodo As OperazioneApi, ByVal IdOrdine As String, ByVal NumeroOrdine As String, _
                                 ByVal DataOrdine As Integer, ByVal ModPagamento As String, ByVal Intestatario As String, _
                                 ByVal KIndFatt As String, ByVal KIndSped As String, ByVal Json As String, _
                                 ByVal JsonOrigine As String, ByVal Elaborato As StatoElaborazioneCoda, Optional ByVal NumeroConfermaOrdine As String = "") As Integer
        Try
            Dim stSQL As String
            stSQL = "INSERT INTO ws_ordven_ric_queue (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, DATARIC, ORIGINE, METODO, ID, NUMEROORDINE, DATAORDINE, MODPAGAMENTO, INTESTATARIO, KINDFATT, KINDSPED, JSON, JSONORIGINE, ELABORATO, NUMEROCONFERMAORDINE) VALUES "
            ' The session ID stored in USERINUSE is what the key lookup after the insert searches
            ' for.
            stSQL &= "(0, '" & Login.SessionID & "', '" & "" & "', CURRENT_TIMESTAMP, '" & "" & "', '" & "" & "', '" & Login.Azienda & "', '', "

            ' The key is computed inside the statement as the highest existing CHIAVE plus one, or
            ' 1 on an empty table. For example, existing keys 1 to 41 give 42. The subquery has no
            ' DITTA filter, so keys are numbered across all companies.
            stSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM ws_ordven_ric_queue AS NEWK),"
            stSQL &= "CURRENT_TIMESTAMP,"
            stSQL &= Origine & ","
            stSQL &= Metodo & ","
            stSQL &= "'" & Utility.ValidateString((IdOrdine & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= "'" & Utility.ValidateString((NumeroOrdine & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= DataOrdine & ","
            stSQL &= "'" & Utility.ValidateString((ModPagamento & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= "'" & Utility.ValidateString((Intestatario & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= "'" & Utility.ValidateString((KIndFatt & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= "'" & Utility.ValidateString((KIndSped & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= "'" & Utility.ValidateString((Json & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= "'" & Utility.ValidateString((JsonOrigine & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= Elaborato & ","
            stSQL &= "'" & Utility.ValidateString((NumeroConfermaOrdine & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "'"
            stSQL &= ");"
            Dim RS As New OdbcCommand(stSQL, DBData, DBDataTran)
            Dim Righe As Integer = RS.ExecuteNonQuery

            ' Anything other than exactly one affected row is a failure, and the Catch turns it
            ' into -1.
            If Righe <> 1 Then
                Throw New Exception("er_InserisciRichiestaOrdineWS Metodo:" & Metodo & " JSON: " & Json)
            Else
                Dim ValoreRestituito As Integer = 0
                ' Cerco l'ultima chiave inserita
                stSQL = "SELECT MAX(CHIAVE) FROM ws_ordven_ric_queue WHERE USERINUSE = '" & Login.SessionID & "'"
                RS = New OdbcCommand(stSQL, DBData, DBDataTran)
                Dim ValoreLetto As String = RS.ExecuteScalar & ""
                ' A NULL result leaves the value at 0, which the overload that opens its own
                ' connection treats as a failure.
                If ValoreLetto <> "" Then ValoreRestituito = Integer.Parse(ValoreLetto)              ' Trova la chiave della riga inserita
                Return ValoreRestituito
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Besides the exception, logs the request JSON at debug level under the method's
            ' number, so the rejected payload can be traced.
            Utility.LogRecord(CStr(Metodo), "Richiesta: " & (Json & "").Trim(), TelnoVan.TelnoVan.LogLevel.Debug, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the update in its own transaction, committing only when the worker reports success and
    ''' rolling back otherwise.
    ''' </summary>
    Public Function SettaFlagElaborazioneRichiestaOrdineWS(ByVal Chiave As Integer, ByVal Elaborato As StatoElaborazioneCoda, Optional ByVal NumeroConfermaOrdine As String = Nothing) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If SettaFlagElaborazioneRichiestaOrdineWS(DBData, DBDataTran, Chiave, Elaborato, NumeroConfermaOrdine) = False Then
                Throw New Exception("er_SettaFlagElaborazioneRichiestaOrdineWS_" & Chiave)
            End If

            DBDataTran.Commit()
            DBData.Close()                ' Chiude la connessione al Database
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()     ' Se il database è già aperto lo chiude.
        End Try
    End Function
    ''' <summary>
    ''' Takes one of two paths. With NumeroConfermaOrdine left as Nothing, only ELABORATO is
    ''' changed, through Utility.SetFlag with the condition CHIAVE=key. Any other value, including
    ''' an empty string, goes through an explicit UPDATE that also stamps PWDATA, PWUTENTE and
    ''' PWPROGRAMMA. Neither path filters on DITTA or STATO.
    ''' </summary>
    Public Function SettaFlagElaborazioneRichiestaOrdineWS(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Elaborato As StatoElaborazioneCoda, Optional ByVal NumeroConfermaOrdine As String = Nothing) As Boolean
        Try
            If NumeroConfermaOrdine Is Nothing Then
                ' Utility.SetFlag must report exactly one row, so an unknown CHIAVE ends as False.
                If Utility.SetFlag(DBData, DBDataTran, "ws_ordven_ric_queue", Elaborato, "ELABORATO", New System.Collections.Specialized.StringCollection From {"CHIAVE=" & Chiave}) <> 1 Then
                    Throw New Exception("er_SettaFlagElaborazioneRichiestaOrdineWS_" & Chiave)
                End If
            Else
                Dim stSQL As String
                stSQL = "UPDATE ws_ordven_ric_queue SET PWDATA = CURRENT_TIMESTAMP, PWUTENTE = '" & Login.Utente & "', PWPROGRAMMA = '" & Login.ApplicazioneDelTab & "',"

                stSQL &= " ELABORATO = " & Elaborato & ","
                stSQL &= " NUMEROCONFERMAORDINE = '" & Utility.ValidateString((NumeroConfermaOrdine & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "'"

                stSQL &= " WHERE CHIAVE = " & Chiave
                Dim RS As New OdbcCommand(stSQL, DBData, DBDataTran)
                Dim Righe As Integer = RS.ExecuteNonQuery

                ' An unknown CHIAVE updates zero rows, and this check turns that into False.
                If Righe <> 1 Then
                    Throw New Exception("er_UDPATE ws_ordven_ric_queue " & Chiave)
                End If
            End If
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

#Region "Transazioni Amazon"


    ''' <summary>
    ''' Returns True for the InCorso, Completata and Errore states and False for any other
    ''' TransazioneAmazon value.
    ''' </summary>
    Private Function IsRispostaAmazon(ByVal stato As TransazioneAmazon) As Boolean
        Select Case stato
            Case TransazioneAmazon.InCorso, TransazioneAmazon.Completata, TransazioneAmazon.Errore
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Builds a CodaTransazioniAmazon from the enumerator's current row. The caller must already
    ''' have advanced it with MoveNext.
    ''' </summary>
    Private Function RiempiStrutturaCodaTransazioniAmazon(ByVal RigheDati As System.Collections.Generic.IEnumerator(Of System.Data.DataRow)) As CodaTransazioniAmazon

        Dim myReturnClass As New CodaTransazioniAmazon
        With myReturnClass
            .Chiave = CInt(RigheDati.Current("CHIAVE"))
            .ChiaveCoda = CInt(RigheDati.Current("CHIAVECODA"))
            .IdOrdine = CStr(RigheDati.Current("IDORDINE"))
            .Json = CStr(RigheDati.Current("JSON"))
            .Azione = CInt(RigheDati.Current("AZIONE"))
            .IdTransazione = CStr(RigheDati.Current("IDTRANSAZIONE"))
            .StatoTransazione = CInt(RigheDati.Current("STATOTRANSAZIONE"))
            .Errori = CStr(RigheDati.Current("ERRORI"))
            ' A NULL ULTIMOCONTROLLO becomes Nothing, and CDate(Nothing) gives the default Date
            ' value (Date.MinValue). Rows inserted by InserisciTransazioneAmazon therefore read
            ' back with that default until the column is filled.
            .UltimoControllo = CDate(If(RigheDati.Current("ULTIMOCONTROLLO") Is DBNull.Value = False, RigheDati.Current("ULTIMOCONTROLLO"), Nothing))
        End With

        Return myReturnClass

    End Function

    ''' <summary>
    ''' Opens its own connection. An empty list is a normal result, and only a Nothing from the
    ''' worker becomes a logged failure.
    ''' </summary>
    Public Function RecuperaListaTransazioniAmazonDaElaborare() As List(Of CodaTransazioniAmazon)

        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ValoreRestituito As List(Of CodaTransazioniAmazon) = RecuperaListaTransazioniAmazonDaElaborare(DBData, Nothing)

            If ValoreRestituito Is Nothing Then
                DBData.Close()
                Throw New Exception("er_RecuperaListaTransazioniAmazonDaElaborare")
            End If

            DBData.Close()                ' Chiude la connessione al Database
            Return ValoreRestituito

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()     ' Se il database è già aperto lo chiude.
        End Try

    End Function
    ''' <summary>
    ''' Runs on the caller's connection with no transaction and leaves the connection open.
    ''' </summary>
    Public Function RecuperaListaTransazioniAmazonDaElaborare(ByRef DBData As OdbcConnection) As List(Of CodaTransazioniAmazon)
        Try
            Return RecuperaListaTransazioniAmazonDaElaborare(DBData, Nothing)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the company's active transactions whose state is neither Completata nor Errore, that
    ''' is, those still awaiting a final outcome. There is no ORDER BY, so the order is whatever the
    ''' database returns.
    ''' </summary>
    Public Function RecuperaListaTransazioniAmazonDaElaborare(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction) As List(Of CodaTransazioniAmazon)
        Try
            Dim stSQL As String
            stSQL = "SELECT * FROM ws_ordven_amz_queue"
            stSQL &= " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') AND (STATO IS NULL OR STATO = '')"
            stSQL &= " AND STATOTRANSAZIONE NOT IN (" & TransazioneAmazon.Completata & "," & TransazioneAmazon.Errore & ")"
            Dim Rs = Utility.GetIEnumerator(DBData, DBDataTran, stSQL, Nothing)
            If Rs Is Nothing Then
                Throw New Exception("er_GetIEnumerator " & stSQL)
            Else
                Dim ListaClassi As List(Of CodaTransazioniAmazon) = New List(Of CodaTransazioniAmazon)
                While Rs.MoveNext
                    ListaClassi.Add(RiempiStrutturaCodaTransazioniAmazon(Rs))
                End While

                Return ListaClassi
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Wraps the insert in its own transaction, committing on True and rolling back on False or on
    ''' an exception.
    ''' </summary>
    Public Function InserisciTransazioneAmazon(ByVal ChiaveCoda As Integer, ByVal IdOrdine As String, ByVal Azione As AzioneTransazione, _
                                               ByVal Json As String, ByVal IDTransazione As String, ByVal StatoTransazione As TransazioneAmazon, _
                                               ByVal Errori As String, ByVal JsonHash As String) As Boolean
        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction()
            If InserisciTransazioneAmazon(DBData, DBDataTran, ChiaveCoda, IdOrdine, Azione, Json, IDTransazione, StatoTransazione, Errori, JsonHash) = False Then
                Throw New Exception("er_InserisciTransazioneAmazon_" & Json)
            End If

            DBDataTran.Commit()
            DBData.Close()                ' Chiude la connessione al Database
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran Is Nothing = False Then DBDataTran.Rollback()
            Return False
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()     ' Se il database è già aperto lo chiude.
        End Try
    End Function
    ''' <summary>
    ''' Adds one transaction row linked to a request row through ChiaveCoda. Its CHIAVE is the
    ''' highest existing key plus one, and the JSON hash goes into the HASH column. It reports only
    ''' success, so callers do not receive the new key.
    ''' </summary>
    Public Function InserisciTransazioneAmazon(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ChiaveCoda As Integer, _
                                                ByVal IdOrdine As String, ByVal Azione As AzioneTransazione, _
                                               ByVal Json As String, ByVal IDTransazione As String, ByVal StatoTransazione As TransazioneAmazon, _
                                               ByVal Errori As String, ByVal JsonHash As String) As Boolean
        Try

            Dim stSQL As String
            stSQL = "INSERT INTO ws_ordven_amz_queue (INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE, CHIAVECODA, IDORDINE, AZIONE, JSON, IDTRANSAZIONE, STATOTRANSAZIONE, ERRORI, ULTIMOCONTROLLO, HASH) VALUES "

            stSQL &= "(0, '" & Login.SessionID & "', '" & "" & "', CURRENT_TIMESTAMP, '" & "" & "', '" & "" & "', '" & Login.Azienda & "', '', "

            stSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM ws_ordven_amz_queue AS NEWK),"
            stSQL &= ChiaveCoda & ","
            stSQL &= "'" & Utility.ValidateString((IdOrdine & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= Azione & ","
            stSQL &= "'" & Utility.ValidateString((Json & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= "'" & Utility.ValidateString((IDTransazione & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            stSQL &= StatoTransazione & ","
            stSQL &= "'" & Utility.ValidateString((Errori & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "',"
            ' ULTIMOCONTROLLO starts as NULL.
            stSQL &= "NULL,"
            stSQL &= "'" & Utility.ValidateString((JsonHash & "").Trim, TelnoVan.TelnoVan.MatchType.CodiceCausale) & "'"
            stSQL &= ");"
            Dim RS As New OdbcCommand(stSQL, DBData, DBDataTran)
            Dim Righe As Integer = RS.ExecuteNonQuery

            ' Anything other than exactly one inserted row makes the method return False.
            If Righe <> 1 Then
                Throw New Exception("InserisciTransazioneAmazon Azione:" & Azione & " JSON: " & Json)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
