Imports System.Data.Odbc
Imports System.Web
Imports System.Collections.Generic
Partial Public Class FunzioniFattureFornitore

    ''' <summary>
    ''' Recupera la lista delle testate delle fatture fornitore collegate con una determinata chiave ordine (ordine di acquisto).
    ''' </summary>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine acquisti.</param>
    ''' <param name="TipoOrdine">Tipo ordine. 1= ordine di acquisto. 2 = Ordine di conto lavoro.</param>
    ''' <returns>Lista delle testate delle fatture fornitore collegate con l'ordine passato in input.</returns>
    ''' <remarks>La lista contiene solo le prefatture (fatture senza protocollo). Per le prefatture contabilizzate è possibile fare riferimento alle prime note contabili.</remarks>
    Public Function RecuperaListaTestataFattForDaChiaveOrdine(ByVal ChiaveOrdine As Integer, ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine, Optional ByVal ChiaveRigaOrdine As Integer = 0) As ArrayList
        ' This overload owns the connection it opens and closes it on every path. Overloads that
        ' receive a connection neither open nor close it.
        Dim DBData As New OdbcConnection
        Try
            ' Connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The overload called here catches its own errors and returns Nothing, so Nothing is
            ' passed through to the caller.
            RecuperaListaTestataFattForDaChiaveOrdine = RecuperaListaTestataFattForDaChiaveOrdine(DBData, Nothing, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Closes the connection if an error occurred after Open. Checking State avoids acting
            ' on a connection that never opened or is already closed.
            If (DBData.State <> ConnectionState.Closed) Then

                DBData.Close()

            End If
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Recupera la lista delle testate delle fatture fornitore collegate con una determinata chiave ordine (ordine di acquisto).
    ''' </summary>
    ''' <param name="DBdata">Oggetto connection al database su cui è configurata l'azienda di lavoro.</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine acquisti.</param>
    ''' <param name="TipoOrdine">Tipo ordine. 1= ordine di acquisto. 2 = Ordine di conto lavoro.</param>
    ''' <returns>Lista delle testate delle fatture fornitore collegate con l'ordine passato in input.</returns>
    ''' <remarks>La lista contiene solo le prefatture (fatture senza protocollo). Per le prefatture contabilizzate è possibile fare riferimento alle prime note contabili.</remarks>
    Public Function RecuperaListaTestataFattForDaChiaveOrdine(ByRef DBdata As OdbcConnection,
                                                              ByVal ChiaveOrdine As Integer,
                                                              ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine,
                                                              Optional ByVal ChiaveRigaOrdine As Integer = 0) As ArrayList
        Try
            ' Passes Nothing as the transaction, so the query runs outside any transaction on the
            ' given connection.
            Return RecuperaListaTestataFattForDaChiaveOrdine(DBdata, Nothing, ChiaveOrdine, TipoOrdine, ChiaveRigaOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista delle testate delle fatture fornitore collegate con una determinata chiave ordine (ordine di acquisto).
    ''' </summary>
    ''' <param name="DBdata">Oggetto connection al database su cui è configurata l'azienda di lavoro.</param>
    ''' <param name="DBdataTran">Oggetto Transaction del database su cui è configurata l'azienda di lavoro.</param>
    ''' <param name="ChiaveOrdine">Chiave dell'ordine acquisti.</param>
    ''' <param name="TipoOrdine">Tipo ordine. 1= ordine di acquisto. 2 = Ordine di conto lavoro.</param>
    ''' <returns>Lista delle testate delle fatture fornitore collegate con l'ordine passato in input.</returns>
    ''' <remarks>La lista contiene solo le prefatture (fatture senza protocollo). Per le prefatture contabilizzate è possibile fare riferimento alle prime note contabili.</remarks>
    Public Function RecuperaListaTestataFattForDaChiaveOrdine(ByRef DBdata As OdbcConnection,
                                                              ByRef DBdataTran As OdbcTransaction,
                                                              ByVal ChiaveOrdine As Integer,
                                                              ByVal TipoOrdine As TelnoVan.TelnoVan.TipoOrdine,
                                                              Optional ByVal ChiaveRigaOrdine As Integer = 0) As ArrayList
        Try
            Dim Parametri As New List(Of String)
            ' A row whose DITTA is null or empty matches every company. When Login.Azienda is
            ' Nothing an empty string is bound instead, so only rows without a company match.
            Dim Sql As String = "SELECT * FROM dt_fatfor_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND CHIAVE IN ("
            Parametri.Add(If(Login.Azienda, ""))
            ' The subquery repeats the company filter, and its placeholder needs a second copy of
            ' the company value added next.
            Sql = Sql + " SELECT CHIAVEFATTURA FROM dt_fatfor_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) "
            Parametri.Add(If(Login.Azienda, ""))
            ' Any TipoOrdine other than Acquisto or ContoLavoro adds no TIPOORDINE condition, so
            ' rows of both order types match.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    Sql = Sql & " AND TIPOORDINE = 'A'"
                Case TelnoVan.TelnoVan.TipoOrdine.ContoLavoro
                    Sql = Sql & " AND TIPOORDINE = 'C'"
            End Select
            ' ChiaveOrdine is an Integer, so its text is concatenated without quotes.
            Sql = Sql & " AND CHIAVEORDINE=" & ChiaveOrdine
            ' Zero means every row of the order. Any other value restricts the match to that order
            ' row.
            If ChiaveRigaOrdine <> 0 Then
                Sql = Sql & " AND CHIAVERIGAORDINE = " & ChiaveRigaOrdine
            End If
            Sql = Sql & ")"
            Dim mycommand As OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction has to carry that
            ' transaction, or ADO.NET refuses to execute it. Passing Nothing runs the query
            ' outside any transaction.
            If DBdataTran Is Nothing Then
                mycommand = New OdbcCommand(Sql, DBdata)
            Else
                mycommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            For Each Valore As String In Parametri
                ' ODBC binds "?" placeholders by position and does not use these names. The "@p"
                ' plus count names only keep each parameter distinct, so Parametri must be filled
                ' in the same order as the "?" marks appear in Sql.
                mycommand.Parameters.AddWithValue("@p" & mycommand.Parameters.Count, Valore)
            Next
            Dim myadapter As New OdbcDataAdapter(mycommand)
            Dim mytable As New DataTable
            myadapter.Fill(mytable)

            Dim list_right_enum As IEnumerator = mytable.Rows.GetEnumerator
            Dim lista As New ArrayList
            ' With no matching rows the loop never runs, and an empty list is returned. Nothing is
            ' returned only after a logged error.
            Do While list_right_enum.MoveNext
                ' The enumerator itself, positioned on the current row, is passed rather than the
                ' row.
                lista.Add(RiempiStrutturaTestataFatturaFornitore(list_right_enum))
            Loop

            Return lista

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco delle testate delle prefatture inserite in base a chiave fattura o anno/protocollo o range di date o tutto insieme
    ''' </summary>
    ''' <param name="ListaChiaviFatt">ChiaveFattura (Lista con separatore la virgola. ES 1,2,3 oppure 5). Se uguale ad "" considera tutte le pre fatture inserite</param>
    ''' <param name="DataFatturaDa">Data fattura da</param>
    ''' <param name="DataFatturaA">DataFatturaA</param>
    ''' <returns>Elenco delle testate delle prefatture inserite. Una per ogni chiave fattura fornitore</returns>
    ''' <remarks>DitaPW inserisce solo le pre-fatture, le fatture sono inserite nella prima nota. Di conseguenza questa funzione recupera solo le pre-fatture</remarks>
    Public Function RecuperaListaPreFattureForn(ByVal ListaChiaviFatt As String, ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer, ByVal ProtocolloDa As String, ByVal ProtocolloA As String) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            ' Connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaListaPreFattureForn = RecuperaListaPreFattureForn(DBData, Nothing, ListaChiaviFatt, DataFatturaDa, DataFatturaA, ProtocolloDa, ProtocolloA)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBData.State <> ConnectionState.Closed) Then

                DBData.Close()

            End If
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Recupera l'elenco delle testate delle prefatture inserite in base a chiave fattura o anno/protocollo o range di date o tutto insieme
    ''' </summary>
    ''' <param name="DBdata">Oggetto connection al database su cui è configurata l'azienda di lavoro.</param>
    ''' <param name="ListaChiaviFatt">ChiaveFattura (Lista con separatore la virgola. ES 1,2,3 oppure 5). Se uguale ad "" considera tutte le pre fatture inserite</param>
    ''' <param name="DataFatturaDa">Data fattura da</param>
    ''' <param name="DataFatturaA">DataFatturaA</param>
    ''' <returns>Elenco delle testate delle prefatture inserite. Una per ogni chiave fattura fornitore</returns>
    ''' <remarks>DitaPW inserisce solo le pre-fatture, le fatture sono inserite nella prima nota. Di conseguenza questa funzione recupera solo le pre-fatture</remarks>
    Public Function RecuperaListaPreFattureForn(ByRef DBdata As OdbcConnection, ByVal ListaChiaviFatt As String, ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer, ByVal ProtocolloDa As String, ByVal ProtocolloA As String) As ArrayList
        Try

            Return RecuperaListaPreFattureForn(DBdata, Nothing, ListaChiaviFatt, DataFatturaDa, DataFatturaA, ProtocolloDa, ProtocolloA)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera l'elenco delle testate delle prefatture inserite in base a chiave fattura o anno/protocollo o range di date o tutto insieme
    ''' </summary>
    ''' <param name="DBdata">Oggetto connection al database su cui è configurata l'azienda di lavoro.</param>
    ''' <param name="DBdataTran">Oggetto Transaction del database su cui è configurata l'azienda di lavoro.</param>
    ''' <param name="ListaChiaviFatt">ChiaveFattura (Lista con separatore la virgola. ES 1,2,3 oppure 5). Se uguale ad "" considera tutte le pre fatture inserite</param>
    ''' <param name="DataFatturaDa">Data fattura da</param>
    ''' <param name="DataFatturaA">DataFatturaA</param>
    ''' <param name="ProtocolloDa">Numero protocollo iniziale.</param>
    ''' <param name="ProtocolloA">Numero protocollo finale.</param>
    ''' <returns>Elenco delle testate delle prefatture inserite. Una per ogni chiave fattura fornitore</returns>
    ''' <remarks>DitaPW inserisce solo le pre-fatture, le fatture sono inserite nella prima nota. Di conseguenza questa funzione recupera solo le pre-fatture</remarks>
    Public Function RecuperaListaPreFattureForn(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ListaChiaviFatt As String, ByVal DataFatturaDa As Integer, ByVal DataFatturaA As Integer, ByVal ProtocolloDa As String, ByVal ProtocolloA As String) As ArrayList
        Try

            Dim myArrayList As New ArrayList

            Dim Parametri As New List(Of String)
            ' PREFATTURA = 1 limits the result to draft invoices. The company value is always the
            ' first parameter.
            Dim Sql As String = "SELECT * FROM dt_fatfor_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND PREFATTURA = 1"
            Parametri.Add(If(Login.Azienda, ""))
            ' In Visual Basic, comparing Nothing with "" yields equality, so both Nothing and ""
            ' skip the key filter and return every draft matching the other conditions.
            If ListaChiaviFatt <> "" Then
                Dim ListaChiavi As New List(Of String)
                For Each ChiaveTesto As String In ListaChiaviFatt.Split(","c)
                    ' Each piece is parsed and re-formatted as an integer, so only numeric text is
                    ' concatenated into the IN list. For example, " 5, 7" becomes "5,7" and gives
                    ' CHIAVE IN (5,7). A blank or non-numeric piece, as in "1,2,", throws, and the
                    ' method returns Nothing.
                    ListaChiavi.Add(Integer.Parse(ChiaveTesto.Trim).ToString)
                Next
                Sql &= " AND CHIAVE IN (" & String.Join(",", ListaChiavi) & ")"
            End If
            ' A date bound is added only when Utility.IsDate accepts the value. Otherwise that
            ' side of the range stays open. Both bounds are inclusive.
            If Utility.IsDate(DataFatturaDa) = True Then Sql &= " AND DATAFATTURA >= " & DataFatturaDa
            If Utility.IsDate(DataFatturaA) = True Then Sql &= " AND DATAFATTURA <= " & DataFatturaA
            ' Trim of Nothing gives "", so a missing or blank protocol bound leaves that side
            ' open. The bound is passed as a parameter in the order of its placeholder.
            If Trim(ProtocolloDa) <> "" Then
                Sql &= " AND PROTOCOLLO >= ?"
                Parametri.Add(ProtocolloDa)
            End If
            If Trim(ProtocolloA) <> "" Then
                Sql &= " AND PROTOCOLLO <= ?"
                Parametri.Add(ProtocolloA)
            End If


            Dim mycommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                mycommand = New OdbcCommand(Sql, DBdata)
            Else
                mycommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            For Each Valore As String In Parametri
                mycommand.Parameters.AddWithValue("@p" & mycommand.Parameters.Count, Valore)
            Next
            Dim myadapter As New OdbcDataAdapter(mycommand)
            Dim mytable As New DataTable
            myadapter.Fill(mytable)

            Dim list_right_enum As IEnumerator = mytable.Rows.GetEnumerator
            Do While list_right_enum.MoveNext
                myArrayList.Add(RiempiStrutturaTestataFatturaFornitore(list_right_enum))
            Loop

            Return myArrayList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura testata di una fattura fornitore in data la chiave di protocollo assegnata dalla prima nota contabile.
    ''' </summary>
    ''' <param name="KTicketAppr">Chiave protocollo della prima nota.</param>
    ''' <returns>Struttura testata della fattura fornitore.</returns>
    ''' <remarks>La struttura della prefattura viene cancellata dalla funzione InsFatturaFornitore.</remarks>
    Public Function RecuperaFatturaFornitoreDaKTicketApprovaz(ByVal KTicketAppr As Integer) As TestataFatturaFornitore
        Dim DBData As New OdbcConnection
        Try

            ' Connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaFatturaFornitoreDaKTicketApprovaz = RecuperaFatturaFornitoreDaKTicketApprovaz(DBData, Nothing, KTicketAppr)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBData.State <> ConnectionState.Closed) Then

                DBData.Close()

            End If
        End Try
        Exit Function
    End Function

    ''' <summary>
    ''' Recupera la struttura testata di una fattura fornitore in data la chiave di protocollo assegnata dalla prima nota contabile.
    ''' </summary>
    ''' <param name="KTicketAppr">Chiave protocollo della prima nota.</param>
    ''' <returns>Struttura testata della fattura fornitore.</returns>
    ''' <remarks>La struttura della prefattura viene cancellata dalla funzione InsFatturaFornitore.</remarks>
    Public Function RecuperaFatturaFornitoreDaKTicketApprovaz(ByRef DBdata As OdbcConnection, ByVal KTicketAppr As Integer) As TestataFatturaFornitore
        Try

            Return RecuperaFatturaFornitoreDaKTicketApprovaz(DBdata, Nothing, KTicketAppr)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la struttura testata di una fattura fornitore in data la chiave di protocollo assegnata dalla prima nota contabile.
    ''' </summary>
    ''' <param name="KTicketAppr">Chiave protocollo della prima nota.</param>
    ''' <returns>Struttura testata della fattura fornitore.</returns>
    ''' <remarks>La struttura della prefattura viene cancellata dalla funzione InsFatturaFornitore.</remarks>
    Public Function RecuperaFatturaFornitoreDaKTicketApprovaz(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KTicketAppr As Integer) As TestataFatturaFornitore
        Try

            ' When no row matches, this newly constructed header is returned rather than Nothing.
            ' Nothing signals only a logged error.
            Dim dati As New TestataFatturaFornitore

            ' The ticket key is an Integer concatenated as text, so the company value is the only
            ' placeholder and binds as "@p0".
            Dim Sql As String = "SELECT * FROM dt_fatfor_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND KTICKETCOSTAPP =" & KTicketAppr
            Dim mycommand As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                mycommand = New OdbcCommand(Sql, DBdata)
            Else
                mycommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            mycommand.Parameters.AddWithValue("@p0", If(Login.Azienda, ""))
            Dim myadapter As New OdbcDataAdapter(mycommand)
            Dim mytable As New DataTable
            myadapter.Fill(mytable)

            Dim list_right_enum As IEnumerator = mytable.Rows.GetEnumerator
            ' When several headers share the ticket, each row overwrites the previous one and the
            ' last row read is returned. Without ORDER BY, which row comes last is not fixed.
            Do While list_right_enum.MoveNext
                dati = RiempiStrutturaTestataFatturaFornitore(list_right_enum)
            Loop

            Return dati

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Conferma di una prefattura.
    ''' Vengono impostati in testata i valori forniti in input. Il valore ListaParametriFatFor permette di personalizzare l'elenco da impostare.
    ''' </summary>
    ''' <param name="ChiaveFattura">Chiave della prefattura da confermare.</param>
    ''' <param name="DataNuovaFattura">Data della fattura da impostare.</param>
    ''' <param name="KNotif">Protocollo da impostare.</param>
    ''' <param name="ListaParametriFatFor">Lista opzionale testata fattura fornitore.</param>
    ''' <returns>True = inserimento avvenuto correttamente. False = errore in inserimento</returns>
    Public Function ConfermaPreFattura(ByVal ChiaveFattura As Integer, ByVal DataNuovaFattura As Integer, ByVal KNotif As Integer, ByVal ListaParametriFatFor As Dictionary(Of String, String)) As Boolean
        Dim DBData As New OdbcConnection
        ' Two connections on the same company database: this one holds the transaction, while
        ' DBData stays outside it.
        Dim DBTempData As New OdbcConnection
        Dim DBTempTran As OdbcTransaction = Nothing
        Try
            ' Connessione al database
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Tabelle temporanee da cui prendere i dati
            DBTempData.ConnectionString = Login.DBAziendaString
            DBTempData.Open()

            DBTempTran = DBTempData.BeginTransaction()

            ' Passes the transactional connection as DBdata and the plain connection as
            ' DBdataRead, the reverse of their local names. A False result is turned into an
            ' exception so the Catch below rolls the transaction back.
            If Not ConfermaPreFattura(DBTempData, DBTempTran, DBData, ChiaveFattura, DataNuovaFattura, KNotif, ListaParametriFatFor) Then Throw New Exception("er_ConfermaPreFattura_" & ChiaveFattura)

            ' Commit must come before the connection is closed, because closing with a pending
            ' transaction rolls it back.
            DBTempTran.Commit()

            DBTempData.Close()
            DBData.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBTempTran is still Nothing if opening either connection failed, so no rollback is
            ' attempted then.
            If DBTempTran IsNot Nothing Then DBTempTran.Rollback()
            Return False
        Finally
            ' Both connections are closed here even when Open, Commit or the confirmation threw.
            If (DBTempData.State <> ConnectionState.Closed) Then

                DBTempData.Close()

            End If

            If (DBData.State <> ConnectionState.Closed) Then

                DBData.Close()

            End If
        End Try
    End Function

    ''' <summary>
    ''' Conferma di una prefattura.
    ''' Vengono impostati in testata i valori forniti in input. Il valore ListaParametriFatFor permette di personalizzare l'elenco da impostare.
    ''' </summary>
    ''' <param name="DBdata">Oggetto connection al database su cui è configurata l'azienda di lavoro.</param>
    ''' <param name="DBdataTran">Oggetto Transaction del database su cui è configurata l'azienda di lavoro.</param>
    ''' <param name="ChiaveFattura">Chiave della prefattura da confermare.</param>
    ''' <param name="DataNuovaFattura">Data della fattura da impostare.</param>
    ''' <param name="KNotif">Protocollo da impostare.</param>
    ''' <param name="ListaParametriFatFor">Lista opzionale testata fattura fornitore.</param>
    ''' <returns>True = inserimento avvenuto correttamente. False = errore in inserimento</returns>
    ''' <remarks>La funzione trasforma la prefattura in fattura.</remarks>
    Public Function ConfermaPreFattura(ByRef DBdata As OdbcConnection,
                                       ByRef DBdataTran As OdbcTransaction,
                                       ByRef DBdataRead As OdbcConnection,
                                       ByVal ChiaveFattura As Integer,
                                       ByVal DataNuovaFattura As Integer,
                                       ByVal KNotif As Integer,
                                       ByVal ListaParametriFatFor As Dictionary(Of String, String)) As Boolean
        Try
            Dim Dati As TestataFatturaFornitore = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, ChiaveFattura)
            ' A header whose Chiave is not greater than zero is treated as not found, and the
            ' confirmation stops before anything is changed.
            If Not Dati.Chiave > 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ChiaveFattura)

            ' When the header overload fails, this Catch logs the exception and returns False. The
            ' wrapper overload then throws and logs again, so one failure can produce more than
            ' one log record.
            If Not ConfermaPreFattura(DBdata, DBdataTran, DBdataRead, Dati, DataNuovaFattura, KNotif, ListaParametriFatFor) Then Throw New Exception("er_ConfermaPreFattura_" & ChiaveFattura)

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
