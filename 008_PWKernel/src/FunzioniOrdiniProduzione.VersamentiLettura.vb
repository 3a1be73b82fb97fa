' Reads production deposit rows from table dt_ordprz_vers, filtered by order key, programme key or
' print status, and returns them as an ArrayList of structures built by
' RiempiStrutturaVersamentoProduzione, or as bare CHIAVE values. Each query has three overloads.
' The first opens its own ODBC connection from Login.DBAziendaString and closes it. The second
' takes the caller's open connection. The third also takes a transaction, which may be Nothing,
' and does the actual query. Every overload logs failures through Utility.LogRecord and returns
' Nothing, except the ControllaPrelieviPerVersamento pair, which returns an error text.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniProduzione


#Region "Versamenti"

    ''' <summary>
    '''  recupera versamenti da chiave ordine
    ''' </summary>
    Public Function RecuperaVersamentiDaOrdine(ByVal KOrdine As Integer) As ArrayList

        ' The connection belongs to this method alone: it is created here and closed before
        ' returning, whether the query succeeds or fails.
        Dim DbProduzione As New Odbc.OdbcConnection

        Try
            ' If Open throws, the Catch logs and returns Nothing, and the Finally check sees a
            ' closed connection and does nothing.
            DbProduzione.ConnectionString = Login.DBAziendaString
            DbProduzione.Open()


            ' Passing Nothing as the transaction makes the worker overload build a plain command
            ' with no transaction.
            Dim tempList = RecuperaVersamentiDaOrdine(DbProduzione, Nothing, KOrdine)

            DbProduzione.Close()

            Return tempList

        Catch ex As Exception
            ' Failure yields Nothing, whereas a query with no matching rows yields an empty list,
            ' so callers must test for Nothing before iterating.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' This only closes a connection still open after a failure between Open and the
            ' explicit Close above.
            If Not DbProduzione.State = ConnectionState.Closed Then DbProduzione.Close()
        End Try

    End Function

    ''' <summary>
    ''' For callers that already hold an open connection but no transaction; the connection is left
    ''' open and stays the caller's to close.
    ''' </summary>
    Public Function RecuperaVersamentiDaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal KOrdine As Integer) As ArrayList

        Try
            ' The worker overload catches and logs its own errors, so this Catch only fires for
            ' exceptions raised outside it.
            Return RecuperaVersamentiDaOrdine(DBdata, Nothing, KOrdine)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Performs the actual query on a connection the caller has opened, enlisting the command in
    ''' DBdataTran when one is given.
    ''' </summary>
    Public Function RecuperaVersamentiDaOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KOrdine As Integer) As ArrayList

        Try

            Dim listaVersamenti As New ArrayList

            ' The Integer key is concatenated as digits, e.g. KOrdine 125 gives "... WHERE
            ' CHIAVEORDINE=125". Unlike the StatoStampa variants, there is no DITTA or STATO
            ' filter here.
            Dim selQuery As String = "SELECT * FROM dt_ordprz_vers WHERE CHIAVEORDINE=" & KOrdine
            Dim DbCmd As Odbc.OdbcCommand
            ' ADO.NET refuses to run a command on a connection with a pending local transaction
            ' unless the command carries that transaction, so the branch picks the matching
            ' constructor.
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata, DBdataTran)
            End If
            Dim DbTable As New DataTable
            Dim aDapter As New Odbc.OdbcDataAdapter(DbCmd)
            ' Fill opens the connection itself if it is closed and restores that state afterwards,
            ' so the two-argument overloads also work on a closed connection.
            aDapter.Fill(DbTable)
            For Each row As DataRow In DbTable.Rows
                ' Each row becomes one structure. List order follows the order the database
                ' returns, since the query has no ORDER BY.
                listaVersamenti.Add(RiempiStrutturaVersamentoProduzione(row))
            Next

            Return listaVersamenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    '''  recupera versamenti da chiave programma
    ''' </summary>
    Public Function RecuperaVersamentiDaProgramma(ByVal KProgramma As Integer) As ArrayList

        Dim DbProduzione As New Odbc.OdbcConnection

        Try
            DbProduzione.ConnectionString = Login.DBAziendaString
            DbProduzione.Open()


            ' Same flow as RecuperaVersamentiDaOrdine, with the programme key in place of the
            ' order key.
            Dim tempList = RecuperaVersamentiDaProgramma(DbProduzione, Nothing, KProgramma)

            DbProduzione.Close()

            Return tempList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbProduzione.State = ConnectionState.Closed Then DbProduzione.Close()
        End Try

    End Function

    Public Function RecuperaVersamentiDaProgramma(ByRef DBdata As Odbc.OdbcConnection, ByVal KProgramma As Integer) As ArrayList

        Try
            Return RecuperaVersamentiDaProgramma(DBdata, Nothing, KProgramma)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Worker overload for programme keys, mirroring the order-key worker except for the filtered
    ''' column.
    ''' </summary>
    Public Function RecuperaVersamentiDaProgramma(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KProgramma As Integer) As ArrayList

        Try

            Dim listaVersamenti As New ArrayList

            ' e.g. KProgramma 42 produces "... WHERE CHIAVEPROGRAMMA=42", again without company or
            ' status filtering.
            Dim selQuery As String = "SELECT * FROM dt_ordprz_vers WHERE CHIAVEPROGRAMMA=" & KProgramma

            Dim DbCmd As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata, DBdataTran)
            End If
            Dim DbTable As New DataTable
            Dim aDapter As New Odbc.OdbcDataAdapter(DbCmd)
            aDapter.Fill(DbTable)
            For Each row As DataRow In DbTable.Rows
                listaVersamenti.Add(RiempiStrutturaVersamentoProduzione(row))
            Next

            Return listaVersamenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only key values rather than full structures, so a caller can load rows one at a
    ''' time.
    ''' </summary>
    Public Function RecuperaChiaviVersamentiDaStatoStampa(ByVal Stampato As FunzioniStampe.RicercaStampato) As ArrayList

        Dim DbProduzione As New Odbc.OdbcConnection

        Try
            DbProduzione.ConnectionString = Login.DBAziendaString
            DbProduzione.Open()


            Dim tempList = RecuperaChiaviVersamentiDaStatoStampa(DbProduzione, Nothing, Stampato)

            DbProduzione.Close()

            Return tempList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbProduzione.State = ConnectionState.Closed Then DbProduzione.Close()
        End Try

    End Function

    Public Function RecuperaChiaviVersamentiDaStatoStampa(ByRef DBdata As Odbc.OdbcConnection, ByVal Stampato As FunzioniStampe.RicercaStampato) As ArrayList

        Try
            Return RecuperaChiaviVersamentiDaStatoStampa(DBdata, Nothing, Stampato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Worker overload. It applies the company and empty-status filters shared by the StatoStampa
    ''' queries, then an optional print filter.
    ''' </summary>
    Public Function RecuperaChiaviVersamentiDaStatoStampa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Stampato As FunzioniStampe.RicercaStampato) As ArrayList

        Try

            Dim listaVersamenti As New ArrayList

            ' Matches rows with no company, an empty company, or the current company, and only
            ' rows whose STATO is null or empty.
            Dim selQuery As String = "SELECT CHIAVE FROM dt_ordprz_vers  where (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            ' The enum is appended as its numeric value. When Stampato is All, no STAMPATO
            ' condition is added, so printed and unprinted rows both match.
            If Stampato <> FunzioniStampe.RicercaStampato.All Then selQuery += " AND STAMPATO=" & Stampato

            Dim DbCmd As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position to the single "?", so the name "@DITTA" is not
            ' used for matching. When Login.Azienda is Nothing, "" is bound, and only rows with a
            ' null or empty company match.
            DbCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim aDapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim DbTable As New DataTable

            aDapter.Fill(DbTable)
            For Each row As DataRow In DbTable.Rows
                ' The raw CHIAVE value is stored boxed, without conversion, so its type is
                ' whatever the driver returns for that column.
                listaVersamenti.Add(row("CHIAVE"))
            Next
            Return listaVersamenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaVersamentiDaKProgrammaStatoStampa(ByVal KProgramma As Integer, ByVal StatoStampa As FunzioniStampe.RicercaStampato) As ArrayList

        Dim DbProduzione As New Odbc.OdbcConnection

        Try
            DbProduzione.ConnectionString = Login.DBAziendaString
            DbProduzione.Open()


            ' Opens its own connection and closes it, like the other single-argument overloads.
            Dim tempList = RecuperaVersamentiDaKProgrammaStatoStampa(DbProduzione, Nothing, KProgramma, StatoStampa)

            DbProduzione.Close()

            Return tempList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbProduzione.State = ConnectionState.Closed Then DbProduzione.Close()
        End Try

    End Function

    Public Function RecuperaVersamentiDaKProgrammaStatoStampa(ByRef DBdata As Odbc.OdbcConnection, ByVal KProgramma As Integer, ByVal StatoStampa As FunzioniStampe.RicercaStampato) As ArrayList

        Try
            Return RecuperaVersamentiDaKProgrammaStatoStampa(DBdata, Nothing, KProgramma, StatoStampa)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Combines the company and empty-status filters with a programme key and an optional
    ''' print-status condition.
    ''' </summary>
    Public Function RecuperaVersamentiDaKProgrammaStatoStampa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KProgramma As Integer, ByVal StatoStampa As FunzioniStampe.RicercaStampato) As ArrayList

        Try

            Dim listaVersamenti As New ArrayList

            Dim selQuery As String = "SELECT * FROM dt_ordprz_vers  where (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            ' e.g. KProgramma 42 appends " AND CHIAVEPROGRAMMA=42" after the status clause, so all
            ' conditions are joined by AND.
            selQuery += " AND CHIAVEPROGRAMMA=" & KProgramma.ToString

            ' This comes after the programme clause, so with a specific status the final text ends
            ' "... AND CHIAVEPROGRAMMA=42 AND STAMPATO=" followed by the enum's number.
            If StatoStampa <> FunzioniStampe.RicercaStampato.All Then selQuery += " AND STAMPATO=" & StatoStampa
            Dim DbCmd As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata, DBdataTran)
            End If
            ' Added after the query text is complete. The only "?" is in the DITTA clause, so this
            ' one parameter fills it.
            DbCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim aDapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim DbTable As New DataTable

            aDapter.Fill(DbTable)
            For Each row As DataRow In DbTable.Rows
                listaVersamenti.Add(RiempiStrutturaVersamentoProduzione(row))
            Next
            Return listaVersamenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    Public Function RecuperaVersamentiDaKOrdineStatoStampa(ByVal KOrdine As Integer, ByVal StatoStampa As FunzioniStampe.RicercaStampato) As ArrayList

        Dim DbProduzione As New Odbc.OdbcConnection

        Try
            DbProduzione.ConnectionString = Login.DBAziendaString
            DbProduzione.Open()


            ' Opens its own connection and closes it, as in the other single-argument overloads.
            Dim tempList = RecuperaVersamentiDaKOrdineStatoStampa(DbProduzione, Nothing, KOrdine, StatoStampa)

            DbProduzione.Close()

            Return tempList

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If Not DbProduzione.State = ConnectionState.Closed Then DbProduzione.Close()
        End Try

    End Function

    Public Function RecuperaVersamentiDaKOrdineStatoStampa(ByRef DBdata As Odbc.OdbcConnection, ByVal KOrdine As Integer, ByVal StatoStampa As FunzioniStampe.RicercaStampato) As ArrayList

        Try
            Return RecuperaVersamentiDaKOrdineStatoStampa(DBdata, Nothing, KOrdine, StatoStampa)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same as the programme-key worker, but keyed on CHIAVEORDINE.
    ''' </summary>
    Public Function RecuperaVersamentiDaKOrdineStatoStampa(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal KOrdine As Integer, ByVal StatoStampa As FunzioniStampe.RicercaStampato) As ArrayList

        Try

            Dim listaVersamenti As New ArrayList

            Dim selQuery As String = "SELECT * FROM dt_ordprz_vers  where (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"

            ' e.g. KOrdine 125 appends " AND CHIAVEORDINE=125".
            selQuery += " AND CHIAVEORDINE=" & KOrdine

            ' Omitted for RicercaStampato.All, as in the other status filters.
            If StatoStampa <> FunzioniStampe.RicercaStampato.All Then selQuery += " AND STAMPATO=" & StatoStampa
            Dim DbCmd As Odbc.OdbcCommand
            If DBdataTran Is Nothing Then
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata)
            Else
                DbCmd = New Odbc.OdbcCommand(selQuery, DBdata, DBdataTran)
            End If
            ' The same company binding as the other StatoStampa queries, with "" when
            ' Login.Azienda is Nothing.
            DbCmd.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim aDapter As New Odbc.OdbcDataAdapter(DbCmd)
            Dim DbTable As New DataTable

            aDapter.Fill(DbTable)
            For Each row As DataRow In DbTable.Rows
                ' Each returned row becomes one structure.
                listaVersamenti.Add(RiempiStrutturaVersamentoProduzione(row))
            Next
            Return listaVersamenti

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Result is a message string from the overload that takes a transaction. This wrapper only
    ''' supplies a connection, passing Nothing as the transaction.
    ''' </summary>
    Public Function ControllaPrelieviPerVersamento(ByVal ChiaveFase As Integer, _
                                                   ByVal TolleranzaPrelieviProduzione As Decimal, _
                                                   ByVal QtaVer As Decimal, _
                                                   Optional ByVal ListaQtaAggiuntive As Dictionary(Of Integer, Decimal) = Nothing) As String
        Dim DbProduzione As New Odbc.OdbcConnection

        Try
            DbProduzione.ConnectionString = Login.DBAziendaString
            DbProduzione.Open()


            ' The optional ListaQtaAggiuntive is passed through unchanged, as Nothing when the
            ' caller omits it.
            Dim messaggio As String = ControllaPrelieviPerVersamento(DbProduzione, Nothing, ChiaveFase, TolleranzaPrelieviProduzione, QtaVer, ListaQtaAggiuntive)

            DbProduzione.Close()

            Return messaggio

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the result is this fixed text rather than Nothing, so callers can tell a
            ' failed check from whatever the worker returns.
            Return "er_ControllaPrelieviPerVersamento"
        Finally
            If Not DbProduzione.State = ConnectionState.Closed Then DbProduzione.Close()
        End Try
    End Function

    ''' <summary>
    ''' For callers holding an open connection without a transaction; the connection stays open and
    ''' remains the caller's to close.
    ''' </summary>
    Public Function ControllaPrelieviPerVersamento(ByRef DBdata As Odbc.OdbcConnection, _
                                                   ByVal ChiaveFase As Integer, _
                                                   ByVal TolleranzaPrelieviProduzione As Decimal, _
                                                   ByVal QtaVer As Decimal, _
                                                   Optional ByVal ListaQtaAggiuntive As Dictionary(Of Integer, Decimal) = Nothing) As String
        Try
            ' Errors inside the worker are handled there. This Catch returns the same fixed text
            ' for anything escaping it.
            Return ControllaPrelieviPerVersamento(DBdata, Nothing, ChiaveFase, TolleranzaPrelieviProduzione, QtaVer, ListaQtaAggiuntive)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaPrelieviPerVersamento"
        End Try
    End Function


#End Region

End Class
