' Reads sales order headers from dt_ordven_head, checks whether an order number is already taken,
' and wraps the creation of a new header in a transaction. Most operations come as an overload
' that opens its own connection from Login.DBAziendaString, one that takes an open connection, and
' one that also takes a transaction. The simpler overloads pass Nothing as the transaction and
' delegate to the fullest one. Every SELECT on headers goes through EseguiSelectTestateOrdini, and
' each resulting row is turned into a header by RiempiStrutturaTestataOrdineVendita. Errors are
' logged with Utility.LogRecord and turned into Nothing, False or -1 instead of being rethrown.
Imports System.Data.Odbc
Imports System.Linq
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniVendita

#Region "Testata"

    ''' <summary>
    ''' Delegates with no transaction. An empty list means no header matched, while Nothing means
    ''' the query failed and was logged.
    ''' </summary>
    Public Function RecuperaTestateOrdiniVendita(ByRef DBdata As Odbc.OdbcConnection, ByVal Elemento As String) As ArrayList

        Try
            Return RecuperaTestateOrdiniVendita(DBdata, Nothing, Elemento)
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        End Try

    End Function

    'Recupera l'elenco delle testate ordine di vendita secondo i criteri passati
    Public Function RecuperaTestateOrdiniVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Elemento As String) As ArrayList

        Try
            ' The filter also takes rows whose DITTA is NULL or empty, so headers with no company
            ' are listed for every company. Only rows whose STATO is NULL or empty are returned.
            Dim strCommand As String = "SELECT * FROM dt_ordven_head"

            Dim Valori As New List(Of Object)
            strCommand &= " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            Valori.Add(Login.Azienda)
            ' A Nothing Elemento throws here, and the caller gets Nothing. The pattern uses the
            ' untrimmed value, so "ROSS" becomes '%ROSS%', but a leading space would be kept
            ' inside the pattern.
            If Elemento.Trim <> "" Then
                strCommand &= " AND INTESTATARIO LIKE ?"
                Valori.Add("%" & Elemento & "%")
            End If
            strCommand &= " ORDER BY NUMEROORDINE DESC"
            Dim cmdTmp As Odbc.OdbcCommand = Nothing
            ' ODBC binds parameters by position, so the order of Valori must match the order of
            ' the ? placeholders: the company first, then the optional LIKE pattern.
            Dim IeTmp As IEnumerator(Of DataRow) = EseguiSelectTestateOrdini(DBdata, DBdataTran, strCommand, Valori.ToArray())
            If IeTmp Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strCommand)
            Dim ALTmp As New ArrayList
            ' Every returned row becomes one entry, so the list keeps the NUMEROORDINE DESC order
            ' of the query.
            Do While IeTmp.MoveNext
                ALTmp.Add(RiempiStrutturaTestataOrdineVendita(IeTmp))
            Loop
            Return ALTmp
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Owns its connection. The Finally block closes it when an exception skips the explicit Close.
    ''' </summary>
    Public Function RecuperaTestataOrdineVenditaDaNumOrdine(NumeroOrdine As String) As TestataOrdineVendita

        Dim DbData As New Odbc.OdbcConnection

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            Dim result As TestataOrdineVendita
            result = RecuperaTestataOrdineVenditaDaNumOrdine(DbData,Nothing,NumeroOrdine)
            DbData.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try

    End Function

    Public Function RecuperaTestataOrdineVenditaDaNumOrdine(ByRef DBdata As Odbc.OdbcConnection, NumeroOrdine As String) As TestataOrdineVendita

        Try
            Return RecuperaTestataOrdineVenditaDaNumOrdine(DBdata,Nothing,NumeroOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the other reads, this query needs DITTA to equal the current company exactly, so
    ''' headers with NULL or empty DITTA are never found here. Only the first matching row is used,
    ''' and Nothing is returned when there is none.
    ''' </summary>
    Public Function RecuperaTestataOrdineVenditaDaNumOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, NumeroOrdine As String) As TestataOrdineVendita

        Try
            Dim DatiOrdine As TestataOrdineVendita = Nothing
            Dim strCommand As String = "SELECT * FROM dt_ordven_head WHERE DITTA=? AND NUMEROORDINE=?"
            Dim IeTmp As IEnumerator(Of DataRow) = EseguiSelectTestateOrdini(DBdata, DBdataTran, strCommand, Login.Azienda, NumeroOrdine)
            If IeTmp Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strCommand)
            If IeTmp.MoveNext Then
                DatiOrdine = RiempiStrutturaTestataOrdineVendita(IeTmp)
            End If
            Return DatiOrdine
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens and closes its own connection, following the same pattern as
    ''' RecuperaTestataOrdineVenditaDaNumOrdine.
    ''' </summary>
    Public Function RecuperaTestataOrdineVenditaDaNumDataOrdine(NumeroOrdine As String, DataOrdine As Integer) As TestataOrdineVendita

        Dim DbData As New Odbc.OdbcConnection

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            Dim result As TestataOrdineVendita
            result = RecuperaTestataOrdineVenditaDaNumDataOrdine(DbData,Nothing, NumeroOrdine, DataOrdine)
            DbData.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try

    End Function

    Public Function RecuperaTestataOrdineVenditaDaNumDataOrdine(ByRef DBdata As Odbc.OdbcConnection, NumeroOrdine As String, DataOrdine As Integer) As TestataOrdineVendita

        Try
            Return RecuperaTestataOrdineVenditaDaNumDataOrdine(DBdata,Nothing, NumeroOrdine, DataOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaTestataOrdineVenditaDaNumDataOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, NumeroOrdine As String, DataOrdine As Integer) As TestataOrdineVendita

        Try
            ' DataOrdine is an Integer, so concatenating it adds only digits and an optional minus
            ' sign to the SQL. Company and number are bound as parameters, in that order.
            Dim strCommand As String = "SELECT * FROM dt_ordven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND NUMEROORDINE=? AND DATAORDINE =" & DataOrdine
            Dim IeTmp As IEnumerator(Of DataRow) = EseguiSelectTestateOrdini(DBdata, DBdataTran, strCommand, Login.Azienda, NumeroOrdine)
            If IeTmp Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strCommand)

            ' Starts from an empty header rather than Nothing. With no matching row the caller
            ' gets an empty structure, unlike the lookup by number alone, which returns Nothing.
            Dim TestataOrdine As New TestataOrdineVendita

            ' If several rows match, each one overwrites the previous, so the last row read is
            ' returned.
            Do While IeTmp.MoveNext
                TestataOrdine = RiempiStrutturaTestataOrdineVendita(IeTmp)
            Loop

            Return TestataOrdine
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Owns its connection and closes it in Finally when the call fails.
    ''' </summary>
    Public Function RecuperaOrdiniVenditaDaClienteOIndirizzo(CodiceClientePW As String, CodiceClienteMagento As Integer) As ArrayList

        Dim DbData As New Odbc.OdbcConnection

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            Dim result As ArrayList
            result = RecuperaOrdiniVenditaDaClienteOIndirizzo(DbData, CodiceClientePW, CodiceClienteMagento)
            DbData.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try

    End Function

    Public Function RecuperaOrdiniVenditaDaClienteOIndirizzo(ByRef DBData As Odbc.OdbcConnection, CodiceClientePW As String, CodiceClienteMagento As Integer) As ArrayList

        Try
            Return RecuperaOrdiniVenditaDaClienteOIndirizzo(DBData, Nothing, CodiceClientePW, CodiceClienteMagento)
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaOrdiniVenditaDaClienteOIndirizzo(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, _
                                                             CodiceClientePW As String, CodiceClienteMagento As Integer) As ArrayList


        ' Builds one query with two alternatives: INTESTATARIO equals CodiceClientePW, or
        ' INDIRIZZOALTERNATIVO is one of the address codes linked to CodiceClienteMagento. The
        ' parenthesis opened here is closed after the optional IN clause whether or not there are
        ' any addresses.
        Try
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim Valori As New List(Of Object)
            Dim strCommand As String = "SELECT * FROM dt_ordven_head WHERE (DITTA IS NULL OR DITTA = '' OR DITTA=?) AND (STATO IS NULL OR STATO = '')"
            Valori.Add(Login.Azienda)
            strCommand &= " AND (INTESTATARIO = ?"
            Valori.Add(CodiceClientePW)
            Dim ListaIndirizziInStringa As String = ""

            ' With three addresses the placeholder string becomes "?,?,?" after trimming. Valori
            ' then holds the company, CodiceClientePW and the three codes, matching the
            ' placeholder order.
            Dim ListaIndirizzi As ArrayList = FunzioniElementi.RecuperaIndirizziDaCodiceMagento(DBData, DBDataTran, CodiceClienteMagento)
            If ListaIndirizzi IsNot Nothing AndAlso ListaIndirizzi.Count > 0 Then
                For Each Indirizzo As FunzioniElementi.AnagraficaIndirizzo In ListaIndirizzi
                    ListaIndirizziInStringa &= "?,"
                    ' Address codes are bound as strings.
                    Valori.Add(CStr(Indirizzo.Codice))
                Next
                ' Removes the trailing comma left by the last placeholder so the IN list is valid
                ' SQL.
                If ListaIndirizziInStringa.EndsWith(",") Then ListaIndirizziInStringa = ListaIndirizziInStringa.TrimEnd(","c)

                strCommand &= " OR INDIRIZZOALTERNATIVO IN (" & ListaIndirizziInStringa & ")"
            End If
            strCommand &= ")"

            Dim IeTmp As IEnumerator(Of DataRow) = EseguiSelectTestateOrdini(DBData, DBDataTran, strCommand, Valori.ToArray())
            If IeTmp Is Nothing Then Throw New Exception("er_GetIEnumerator_" & strCommand)
            Dim ALTmp As New ArrayList
            ' Each matching header is added in the order the database returns it, since the query
            ' has no ORDER BY.
            Do While IeTmp.MoveNext
                ALTmp.Add(RiempiStrutturaTestataOrdineVendita(IeTmp))
            Loop
            Return ALTmp
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Owns its connection. Any failure returns False, so callers cannot tell an error from a
    ''' number that is already in use.
    ''' </summary>
    Public Function ControllaNumeroOrdineVenditaUnivoco(NumeroOrdine As String, DataOrdine As Integer, CausaleVendita As String, ChiaveOrdine As Integer) As Boolean

        Dim DbData As New Odbc.OdbcConnection

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            Dim result As Boolean
            result = ControllaNumeroOrdineVenditaUnivoco(DbData,Nothing,NumeroOrdine, DataOrdine, CausaleVendita, ChiaveOrdine)
            DbData.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return False
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try

    End Function

    Public Function ControllaNumeroOrdineVenditaUnivoco(ByRef DBdata As Odbc.OdbcConnection, NumeroOrdine As String, DataOrdine As Integer, CausaleVendita As String, ChiaveOrdine As Integer) As Boolean

        Try
            Return ControllaNumeroOrdineVenditaUnivoco(DBdata,Nothing,NumeroOrdine, DataOrdine, CausaleVendita, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Resolves the causale code to its full record first. An empty Codice means the lookup found
    ''' nothing, and the check then fails with False.
    ''' </summary>
    Public Function ControllaNumeroOrdineVenditaUnivoco(ByRef DBdata As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, NumeroOrdine As String, DataOrdine As Integer, CausaleVendita As String, ChiaveOrdine As Integer) As Boolean

        Try
            Dim FunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjCausale As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBdata, DBDataTran, CausaleVendita)
            If ObjCausale.Codice = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & CausaleVendita)
            Return ControllaNumeroOrdineVenditaUnivoco(DBdata, DBDataTran, NumeroOrdine, DataOrdine, ObjCausale, ChiaveOrdine)
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Reads the ORDVEN numbering configuration for the causale and takes the first list of
    ''' counters in the hashtable. An empty table or an empty list raises an error, which yields
    ''' False.
    ''' </summary>
    Public Function ControllaNumeroOrdineVenditaUnivoco(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, NumeroOrdine As String, DataOrdine As Integer, ObjCausale As FunzioniAnagrafiche.CausaleVendita, ChiaveOrdine As Integer) As Boolean

        Try
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim hashConfNumDoc As Collections.Hashtable = FunzioniPegasoWeb.recuperaConfNumDocDaCausale(DBdata, DBDataTran, "ORDVEN",
                                                                                              FunzioniAnagrafiche.TipoCausale.Vendita, ObjCausale.TipoCausale, ObjCausale.Codice)
            If hashConfNumDoc.Count <= 0 Then Throw New Exception("er_hashConfNumDoc_ORDVEN")
            Dim listConfNumDoc As ArrayList = hashConfNumDoc.Values(0)
            If listConfNumDoc.Count <= 0 Then Throw New Exception("er_listConfNumDoc_ORDVEN")
            Dim ok As Boolean = True
            Dim codcontatore As String = ""
            ' After the loop, codcontatore holds the code of the first counter of type
            ' autoNascosto, or the last counter's code if there is none. ok becomes False only
            ' when such a counter exists.
            For Each confNumDoc As FunzioniPegasoWeb.confCodici In listConfNumDoc
                codcontatore = confNumDoc.codice
                If confNumDoc.tipoContatore = FunzioniPegasoWeb.tipoContatoreConfCod.autoNascosto Then ok = False : Exit For
            Next
            ' When no number is supplied and the counter is autoNascosto, no query runs and the
            ' number counts as unique.
            If NumeroOrdine <> "" OrElse ok Then
                Dim strCommand As String = "SELECT NUMEROORDINE FROM dt_ordven_head WHERE NUMEROORDINE=?"
                ' Uniqueness is checked within the calendar year of the order. The year is the
                ' first four characters of DataOrdine, so a value with fewer than four digits
                ' throws and the result is False.
                strCommand &= " AND YEAR(" & Utility.SQL_IntToDate("DATAORDINE") & ") = " & DataOrdine.ToString.Substring(0, 4)
                strCommand &= " AND CODCONTATORE=?"
                ' A non-zero key excludes the order's own row, so re-saving an existing order does
                ' not clash with itself.
                If ChiaveOrdine <> 0 Then strCommand &= " AND CHIAVE<>" & ChiaveOrdine
                Dim cmdTmp As Odbc.OdbcCommand = Nothing
                If DBdataTran Is Nothing Then
                    cmdTmp = New Odbc.OdbcCommand(strCommand, DBdata)
                Else
                    cmdTmp = New Odbc.OdbcCommand(strCommand, DBdata, DBdataTran)
                End If
                ' The parameter names are ignored by ODBC, and only their order matters.
                ' Concatenating with "" turns a Nothing value into an empty string.
                cmdTmp.Parameters.AddWithValue("@NUMEROORDINE", NumeroOrdine & "")
                cmdTmp.Parameters.AddWithValue("@CODCONTATORE", codcontatore & "")
                ' ExecuteScalar gives the first column of the first matching row, or Nothing when
                ' there is none, and & "" turns that into "". So True means no other order uses
                ' this number with this counter in that year.
                Return (cmdTmp.ExecuteScalar & "").Trim = ""

            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens two connections: DbDataTran carries the transaction passed to the worker overload, and
    ''' DbData is passed without one. A result of zero or less counts as failure.
    ''' </summary>
    Public Function CreaTestataOrdineVendita(ByVal NumeroOrdine As String, ByVal DataOrdine As Integer, ByVal CodiceIntestatario As String,
    ByVal IndirizzoAlternativo As String, ByVal Valuta As String, ByVal CausaleVendita As String, ByVal Descrizione As String,
    ByVal ModalitaPagamento As String, ByVal Magazzino As String, ByVal Pagato As Boolean, ByVal Origine As FunzioniOrdiniVendita.Origine,
    ByVal ModalitaConsegna As String, ByVal ModalitaSpedizione As String, ByVal IDTransazionePayPal As String,
    ByVal DataConsegnaRichiesta As Integer, ByVal DataConsegnaConfermata As Integer, ByVal Vettore As String,
    ByVal Vettore2 As String, ByVal ContattoRifFatturazione As Integer, ByVal ContattoRifSpedizione As Integer,
    ByVal BancaAppoggio As String, ByVal OrigineMerce As String, ByVal ScontoPagamento As Decimal, ByVal BancaCliente As String, ByVal DettagliRitiro As String,
    ByVal DataOraSpedizione As Date, ByVal AspettoBeni1 As String, ByVal AspettoBeni2 As String, ByVal OrdineApprovato As FunzioniOrdiniVendita.Approvazione, ByVal ChiaveListino As Integer, ByVal CalcolaDefaultBlocchi As Boolean, BlkOrdInDDT As TipoBloccoMov, BlkDDTInFat As TipoBloccoMov, Optional ByVal IDEsterno As String = "") As Integer

        Dim DbData As New Odbc.OdbcConnection
        Dim DbDataTran As New Odbc.OdbcConnection
        Dim DBDataAux As Odbc.OdbcTransaction = Nothing

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            DbDataTran.ConnectionString = Login.DBAziendaString
            DbDataTran.Open()
            DBDataAux = DbDataTran.BeginTransaction
            Dim result As Integer
            result = CreaTestataOrdineVendita(DbDataTran, DBDataAux, DbData, NumeroOrdine, DataOrdine, CodiceIntestatario, IndirizzoAlternativo, _
                                              Valuta, CausaleVendita, Descrizione, ModalitaPagamento, Magazzino, Pagato, Origine, ModalitaConsegna, _
                                              ModalitaSpedizione, IDTransazionePayPal, DataConsegnaRichiesta, DataConsegnaConfermata, Vettore, _
                                              Vettore2, ContattoRifFatturazione, ContattoRifSpedizione, BancaAppoggio, _
                                              OrigineMerce, ScontoPagamento, BancaCliente, DettagliRitiro, DataOraSpedizione, AspettoBeni1, AspettoBeni2, OrdineApprovato, ChiaveListino, CalcolaDefaultBlocchi, BlkOrdInDDT, BlkDDTInFat, IDEsterno)
            If result <= 0 Then Throw New Exception("er_CreaTestataOrdineVendita")

            ' The commit happens only after a positive result. Any exception, including the one
            ' thrown for a non-positive result, skips it.
            DBDataAux.Commit()
            DbDataTran.Close()
            Return result
        Catch ex As Exception
            Utility.LogRecord(ex,Login.Utente)
            ' Undoes everything written inside the transaction before returning -1. The Finally
            ' block then closes both connections if they are still open.
            If DBDataAux IsNot Nothing Then DBDataAux.Rollback()
            Return -1
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
            If DbDataTran.State <> ConnectionState.Closed Then DbDataTran.Close()
        End Try

    End Function

    Private Function EseguiSelectTestateOrdini(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal strCommand As String, ByVal ParamArray Valori() As Object) As IEnumerator(Of DataRow)
        Dim cmdTmp As Odbc.OdbcCommand
        If DBdataTran Is Nothing Then
            cmdTmp = New Odbc.OdbcCommand(strCommand, DBdata)
        Else
            cmdTmp = New Odbc.OdbcCommand(strCommand, DBdata, DBdataTran)
        End If
        For i As Integer = 0 To Valori.Length - 1
            ' A Nothing value is bound as an empty string. For example, a Nothing Login.Azienda
            ' makes DITTA=? compare against ''.
            cmdTmp.Parameters.AddWithValue("@P" & i, If(Valori(i), CObj("")))
        Next
        ' Fill loads every row into memory before enumeration starts. The enumerator returned to
        ' callers therefore no longer reads from the connection.
        Dim dtTmp As New DataTable
        Using daTmp As New Odbc.OdbcDataAdapter(cmdTmp)
            daTmp.Fill(dtTmp)
        End Using
        Return dtTmp.Rows.Cast(Of DataRow)().GetEnumerator()
    End Function

#End Region

End Class
