' Reads rows from the dt_allven_tran and elrelin_allven_tran tables over ODBC and turns each into
' a RigaAllestimentoInTransito, either a single row by CHIAVE or ordered lists filtered by the
' logged-in company and an ELEMENTO value. Most lookups come as three overloads that chain
' downward: one opens its own connection from Me.Login.DBAziendaString, one takes the caller's
' connection and supplies no transaction, and the innermost takes both, builds the SQL, fills a
' DataTable and hands each row to RiempiStrutturaRigaAllestimentoInTranisto. Me.Login is the
' shared state, giving the connection string, the company bound to the DITTA parameter and the
' user recorded with logged exceptions. Each method here catches its own exceptions, logs them
' through Utility.LogRecord and returns Nothing instead of throwing.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniAllestimentiVendita

    ''' <summary>
    ''' Copies the columns of the row the enumerator currently points at into a new
    ''' RigaAllestimentoInTransito, so the caller must already have called MoveNext and got True.
    ''' RigheDati.Current is an Object, so each lookup by column name and each assignment to a typed
    ''' field is resolved by late binding at run time. A missing column or a value that can't
    ''' convert to its field's type raises an exception, which is logged and turns the whole row
    ''' into Nothing rather than a partly filled structure.
    ''' </summary>
    Private Function RiempiStrutturaRigaAllestimentoInTranisto(ByVal RigheDati As IEnumerator) As RigaAllestimentoInTransito
        Try
            Dim ValoriAllestimento As RigaAllestimentoInTransito

            ValoriAllestimento = New RigaAllestimentoInTransito
            ' Rows from both tables pass through here, so for a row to map, every column read
            ' below must exist under exactly this name in whichever table the row came from.
            ValoriAllestimento.Chiave = RigheDati.Current("CHIAVE")
            ValoriAllestimento.Ordinamento = RigheDati.Current("ORDINAMENTO")
            ValoriAllestimento.ChiavePadre = RigheDati.Current("CHIAVEPADRE")
            ValoriAllestimento.TipoProdotto = RigheDati.Current("TIPOPRODOTTO")
            ValoriAllestimento.ChiavePadre = RigheDati.Current("CHIAVEPADRE")
            ValoriAllestimento.CodiceElemento = RigheDati.Current("ELEMENTO")
            ValoriAllestimento.ClienteFatturazione = RigheDati.Current("CLIENTEFATTURAZIONE")
            ValoriAllestimento.Valuta = RigheDati.Current("VALUTA")
            ValoriAllestimento.CausaleVendita = RigheDati.Current("CAUSALE")
            ValoriAllestimento.TipoRiga = RigheDati.Current("TIPORIGA")
            ValoriAllestimento.Magazzino = RigheDati.Current("MAGAZZINO")
            ValoriAllestimento.DataConsegnaRichiesta = RigheDati.Current("DATACONSEGNARICHIESTA")
            ValoriAllestimento.DataCreazioneRiga = RigheDati.Current("DATACREAZIONERIGA")
            ValoriAllestimento.Prodotto = RigheDati.Current("CODICEARTICOLO")
            ValoriAllestimento.DescrizioneProdotto = RigheDati.Current("DESCRIZIONEARTICOLO")
            ValoriAllestimento.UnitaMisura = RigheDati.Current("UM")
            ValoriAllestimento.Quantita = RigheDati.Current("QUANTITA")
            ValoriAllestimento.Prezzo = RigheDati.Current("PREZZO")
            ValoriAllestimento.Sconto1 = RigheDati.Current("SCONTO1")
            ValoriAllestimento.Sconto2 = RigheDati.Current("SCONTO2")
            ValoriAllestimento.Sconto3 = RigheDati.Current("SCONTO3")
            ValoriAllestimento.Sconto4 = RigheDati.Current("SCONTO4")
            ValoriAllestimento.Sconto5 = RigheDati.Current("SCONTO5")
            ValoriAllestimento.Sconto6 = RigheDati.Current("SCONTO6")
            ValoriAllestimento.Sconto7 = RigheDati.Current("SCONTO7")
            ValoriAllestimento.Sconto8 = RigheDati.Current("SCONTO8")
            ValoriAllestimento.Sconto9 = RigheDati.Current("SCONTO9")
            ValoriAllestimento.ScontoNC = RigheDati.Current("SCONTONC")
            ValoriAllestimento.Riferimenti = RigheDati.Current("RIFERIMENTICLIENTE")
            ValoriAllestimento.DataRiferimenti = RigheDati.Current("DATARIFERIMENTICLIENTE")
            ValoriAllestimento.ChiaveOrdine = RigheDati.Current("CHIAVEORDINE")
            ValoriAllestimento.ChiaveRigaOrdine = RigheDati.Current("CHIAVERIGAORDINE")
            ValoriAllestimento.CodiceIva = RigheDati.Current("CODICEIVA")
            ' PESO is the only column parsed explicitly: its value is turned into text and read
            ' back by Decimal.Parse under the current culture, so a stored 12.5 becomes "12,5"
            ' under a comma-decimal culture and parses back as 12.5. A null or empty PESO makes
            ' the parse fail and the row map to Nothing.
            ValoriAllestimento.Peso = Decimal.Parse(RigheDati.Current("PESO"))
            ValoriAllestimento.Colli = RigheDati.Current("COLLI")
            ValoriAllestimento.Capozona = RigheDati.Current("CAPOZONA")
            ValoriAllestimento.ProvvigioneCapozona = RigheDati.Current("PROVVIGIONECAPOZONA")
            ValoriAllestimento.Agente = RigheDati.Current("AGENTE")
            ValoriAllestimento.ProvvigioneAgente = RigheDati.Current("PROVVIGIONEAGENTE")
            ValoriAllestimento.Negozio = RigheDati.Current("NEGOZIO")
            ValoriAllestimento.ProvvigioneNegozio = RigheDati.Current("PROVVIGIONENEGOZIO")
            ValoriAllestimento.Promozione = RigheDati.Current("PROMOZIONE")
            ValoriAllestimento.DistintaBase = RigheDati.Current("DISTINTABASE")
            ValoriAllestimento.Coupon = RigheDati.Current("COUPON")
            ValoriAllestimento.Omaggio = RigheDati.Current("OMAGGIO")
            ValoriAllestimento.TipoConfezione = RigheDati.Current("TIPOCONFEZIONE")
            ValoriAllestimento.Commessa = RigheDati.Current("COMMESSA")
            ValoriAllestimento.UMVendita = RigheDati.Current("UMVEN")
            ValoriAllestimento.QuantitaVendita = RigheDati.Current("QTAVEN")
            ValoriAllestimento.PrezzoVendita = RigheDati.Current("PRZVEN")

            ' Assigning to the function name sets the return value; reaching this line means every
            ' column above converted without error.
            RiempiStrutturaRigaAllestimentoInTranisto = ValoriAllestimento
        Catch ex As Exception
            ' Callers that add the result straight to a list will then hold a Nothing entry for
            ' this row.
            Utility.LogRecord(ex, Me.Login.Utente)

            RiempiStrutturaRigaAllestimentoInTranisto = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection for a single lookup by CHIAVE, passing no transaction.
    ''' Returns what the innermost overload returns, or Nothing if the connection can't be opened.
    ''' </summary>
    Public Function RecuperaRigaAllestimentoInTransito(ByVal Chiave As Integer, ByVal ModalitaNoOrd As Boolean) As RigaAllestimentoInTransito
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing


        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            ' If Open throws, no query runs and the Catch below returns Nothing.
            DBdata.Open()

            RecuperaRigaAllestimentoInTransito = RecuperaRigaAllestimentoInTransito(DBdata,
                                                                                   DBDataTran,
                                                                                   Chiave,
                                                                                   ModalitaNoOrd)

            ' Closes on the normal path; the Finally block handles the paths where an exception
            ' left the connection open.
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigaAllestimentoInTransito = Nothing
        Finally
            ' Runs on success and failure alike; after the normal Close above the State is already
            ' Closed, so it only acts when an exception interrupted the method with the connection
            ' still open.
            If DBdata.State <> System.Data.ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works on a connection the caller owns and neither opens nor closes it here. No transaction
    ''' is passed, so on a connection with a pending local transaction the ODBC command throws, and
    ''' the Catch turns that into Nothing.
    ''' </summary>
    Public Function RecuperaRigaAllestimentoInTransito(ByRef DBdata As OdbcConnection,
                                                       ByVal Chiave As Integer,
                                                       ByVal ModalitaNoOrd As Boolean) As RigaAllestimentoInTransito
        Dim DBDataTran As OdbcTransaction = Nothing


        Try
            RecuperaRigaAllestimentoInTransito = RecuperaRigaAllestimentoInTransito(DBdata,
                                                                                   DBDataTran,
                                                                                   Chiave,
                                                                                   ModalitaNoOrd)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigaAllestimentoInTransito = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core single-row lookup with three outcomes: no matching row gives an empty new
    ''' RigaAllestimentoInTransito with default field values rather than Nothing; several matching
    ''' rows give the last one read; a query or mapping failure gives Nothing. A missing CHIAVE
    ''' therefore can't be told apart from a found row by a Nothing check alone.
    ''' </summary>
    Public Function RecuperaRigaAllestimentoInTransito(ByRef DBdata As OdbcConnection,
                                                       ByRef DBdataTran As OdbcTransaction,
                                                       ByVal Chiave As Integer,
                                                       ByVal ModalitaNoOrd As Boolean) As RigaAllestimentoInTransito
        Try
            Dim ValoriAllestimento As RigaAllestimentoInTransito
            Dim sqlQuery As String = ""
            Dim cmd As OdbcCommand = Nothing


            ValoriAllestimento = New RigaAllestimentoInTransito

            ' ModalitaNoOrd picks the table: True reads elrelin_allven_tran and False reads
            ' dt_allven_tran. The key lookup does not filter on DITTA, so it can return a row from
            ' any company.
            sqlQuery = "SELECT * FROM"
            If ModalitaNoOrd = True Then
                sqlQuery = sqlQuery & " elrelin_allven_tran"
            Else
                sqlQuery = sqlQuery & " dt_allven_tran"
            End If
            ' Chiave is an Integer, so it goes into the SQL as plain digits: Chiave 42 with
            ' ModalitaNoOrd False gives "SELECT * FROM dt_allven_tran WHERE CHIAVE=42".
            sqlQuery = sqlQuery & " WHERE CHIAVE=" & Chiave

            ' An OdbcCommand on a connection with a pending local transaction must carry that
            ' transaction or executing it throws, so the transaction is attached whenever the
            ' caller supplied one.
            If DBdataTran Is Nothing Then
                cmd = New OdbcCommand(sqlQuery, DBdata)
            Else
                cmd = New OdbcCommand(sqlQuery, DBdata, DBdataTran)
            End If
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dt As DataTable = New DataTable

            ' Fill opens the connection itself if it is closed and closes it again afterwards,
            ' which lets the caller-connection overloads also work on a closed connection when no
            ' transaction is involved.
            da.Fill(dt)

            Dim riga As IEnumerator = dt.Rows.GetEnumerator()

            ' Each pass overwrites the previous result, so only the last row read survives; with
            ' no rows the loop never runs and the empty structure created above is returned.
            While riga.MoveNext()
                ValoriAllestimento = RiempiStrutturaRigaAllestimentoInTranisto(riga)
            End While

            RecuperaRigaAllestimentoInTransito = ValoriAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigaAllestimentoInTransito = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection entry point for the rows of dt_allven_tran belonging to the logged-in company
    ''' and the given ELEMENTO; leaving Dataconsegna at 0 means no date limit.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransito(ByVal Intestatario As String,
                                                        Optional ByVal Dataconsegna As Integer = 0) As ArrayList
        Dim DBdata As OdbcConnection = New OdbcConnection


        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            RecuperaRigheAllestimentoInTransito = RecuperaRigheAllestimentoInTransito(DBdata,
                                                                                      Intestatario,
                                                                                      Dataconsegna)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransito = Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with no transaction; the caller's connection is neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransito(ByRef DBdata As OdbcConnection,
                                                        ByVal Intestatario As String,
                                                        Optional ByVal Dataconsegna As Integer = 0) As ArrayList
        Dim DBDataTran As OdbcTransaction = Nothing


        Try
            RecuperaRigheAllestimentoInTransito = RecuperaRigheAllestimentoInTransito(DBdata,
                                                                                      DBDataTran,
                                                                                      Intestatario,
                                                                                      Dataconsegna)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransito = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core list query on dt_allven_tran with no filter on CHIAVEORDINE, so it returns rows with
    ''' and without an order key, unlike the ConOrd variant. The result is an ArrayList of
    ''' RigaAllestimentoInTransito in query order: empty when nothing matches, Nothing when the
    ''' query fails.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransito(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction,
                                                        ByVal Intestatario As String,
                                                        Optional ByVal Dataconsegna As Integer = 0) As ArrayList
        Try
            Dim RigheAllestimento As ArrayList = New ArrayList
            Dim ValoriAllestimento As RigaAllestimentoInTransito
            Dim sqlQuery As String = ""
            Dim cmd As OdbcCommand = Nothing


            sqlQuery = "SELECT * FROM dt_allven_tran" &
                       " WHERE DITTA=?" &
                           " AND ELEMENTO=?"

            ' Only a positive Dataconsegna adds an inclusive upper bound on DATACONSEGNARICHIESTA;
            ' 0 or any negative value returns rows for every requested date. The number is written
            ' into the SQL as digits, so it has to be in the same integer form as the column.
            If Dataconsegna > 0 Then
                sqlQuery = sqlQuery & " AND DATACONSEGNARICHIESTA<=" & Dataconsegna
            End If

            ' Rows come out by ORDINAMENTO ascending; rows sharing an ORDINAMENTO put higher
            ' PROMOZIONE first, then higher DISTINTABASE, then CODICEARTICOLO ascending.
            sqlQuery = sqlQuery & " ORDER BY" &
                                  " ORDINAMENTO," &
                                  "PROMOZIONE DESC," &
                                  "DISTINTABASE DESC," &
                                  "CODICEARTICOLO"

            If DBdataTran IsNot Nothing Then
                cmd = New OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(sqlQuery, DBdata)
            End If
            ' ODBC parameters are positional and bind to the ? markers in the order they are
            ' added, so DITTA must be added before ELEMENTO and the names are only labels.
            ' Appending "" turns a Nothing value into an empty string, so neither parameter is
            ' ever null.
            cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            cmd.Parameters.AddWithValue("@ELEMENTO", Intestatario & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dt As DataTable = New DataTable

            da.Fill(dt)

            Dim riga As IEnumerator = dt.Rows.GetEnumerator()

            ' A row that fails to map is still added, as a Nothing entry, so code iterating the
            ' list can meet Nothing items.
            While riga.MoveNext()
                ValoriAllestimento = RiempiStrutturaRigaAllestimentoInTranisto(riga)

                RigheAllestimento.Add(ValoriAllestimento)
            End While

            RecuperaRigheAllestimentoInTransito = RigheAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransito = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection. The rows are read from elrelin_allven_tran, not
    ''' dt_allven_tran.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransitoNoOrd(ByVal Intestatario As String,
                                                             Optional ByVal Dataconsegna As Integer = 0) As ArrayList
        ' Follows the same own-connection pattern and returns Nothing if the connection can't be
        ' opened or the inner query fails.
        Dim DBdata As OdbcConnection = New OdbcConnection


        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            RecuperaRigheAllestimentoInTransitoNoOrd = RecuperaRigheAllestimentoInTransitoNoOrd(DBdata,
                                                                                               Intestatario,
                                                                                               Dataconsegna)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransitoNoOrd = Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with no transaction; the caller's connection is neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransitoNoOrd(ByRef DBdata As OdbcConnection,
                                                             ByVal Intestatario As String,
                                                             Optional ByVal Dataconsegna As Integer = 0) As ArrayList
        Dim DBDataTran As OdbcTransaction = Nothing


        Try
            RecuperaRigheAllestimentoInTransitoNoOrd = RecuperaRigheAllestimentoInTransitoNoOrd(DBdata,
                                                                                               DBDataTran,
                                                                                               Intestatario,
                                                                                               Dataconsegna)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransitoNoOrd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core query on elrelin_allven_tran. Unlike the dt_allven_tran lists it also accepts rows
    ''' whose DITTA is empty or NULL, keeps only rows whose STATO is empty or NULL, and only rows
    ''' whose CHIAVEORDINE equals 0. The list is empty when nothing matches and Nothing when the
    ''' query fails.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransitoNoOrd(ByRef DBdata As OdbcConnection,
                                                             ByRef DBdataTran As OdbcTransaction,
                                                             ByVal Intestatario As String,
                                                             Optional ByVal Dataconsegna As Integer = 0) As ArrayList
        Try
            Dim RigheAllestimento As ArrayList = New ArrayList
            Dim ValoriAllestimento As RigaAllestimentoInTransito
            Dim sqlQuery As String = ""
            Dim cmd As OdbcCommand = Nothing


            ' The parentheses are needed: without them the ORs would bind looser than the ANDs,
            ' and any row with an empty or NULL DITTA would be returned whatever its ELEMENTO,
            ' STATO or CHIAVEORDINE.
            sqlQuery = "SELECT * FROM elrelin_allven_tran" &
                       " WHERE (DITTA=?" &
                               " OR DITTA=''" &
                               " OR DITTA IS NULL)" &
                           " AND (STATO=''" &
                               " OR STATO IS NULL) " &
                           " AND ELEMENTO=?" &
                           " AND CHIAVEORDINE=0"

            If Dataconsegna > 0 Then
                sqlQuery = sqlQuery & " AND DATACONSEGNARICHIESTA<=" & Dataconsegna
            End If

            ' PWDATA descending comes first, so ORDINAMENTO only orders rows that share the same
            ' PWDATA; the remaining keys match the dt_allven_tran lists.
            sqlQuery = sqlQuery & " ORDER BY" &
                                  " PWDATA DESC," &
                                  "ORDINAMENTO," &
                                  "PROMOZIONE DESC," &
                                  "DISTINTABASE DESC," &
                                  "CODICEARTICOLO"

            If DBdataTran IsNot Nothing Then
                cmd = New OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(sqlQuery, DBdata)
            End If
            ' There are still only two ? markers, because the empty and NULL tests on DITTA and
            ' STATO are literals, so DITTA then ELEMENTO lines up with them in order.
            cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            cmd.Parameters.AddWithValue("@ELEMENTO", Intestatario & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dt As DataTable = New DataTable

            da.Fill(dt)

            Dim riga As IEnumerator = dt.Rows.GetEnumerator()

            While riga.MoveNext()
                ValoriAllestimento = RiempiStrutturaRigaAllestimentoInTranisto(riga)

                RigheAllestimento.Add(ValoriAllestimento)
            End While

            RecuperaRigheAllestimentoInTransitoNoOrd = RigheAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransitoNoOrd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection entry point for the rows of dt_allven_tran that carry a positive order key.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransitoConOrd(ByVal Intestatario As String,
                                                              Optional ByVal Dataconsegna As Integer = 0) As ArrayList
        Dim DBdata As OdbcConnection = New OdbcConnection


        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            RecuperaRigheAllestimentoInTransitoConOrd = RecuperaRigheAllestimentoInTransitoConOrd(DBdata,
                                                                                                 Intestatario,
                                                                                                 Dataconsegna)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransitoConOrd = Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards with no transaction; the caller's connection is neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransitoConOrd(ByRef DBdata As OdbcConnection,
                                                              ByVal Intestatario As String,
                                                              Optional ByVal Dataconsegna As Integer = 0) As ArrayList
        Dim DBDataTran As OdbcTransaction = Nothing


        Try
            RecuperaRigheAllestimentoInTransitoConOrd = RecuperaRigheAllestimentoInTransitoConOrd(DBdata,
                                                                                                 DBDataTran,
                                                                                                 Intestatario,
                                                                                                 Dataconsegna)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransitoConOrd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query as the plain dt_allven_tran list plus CHIAVEORDINE&gt;0, so rows whose
    ''' CHIAVEORDINE is 0 or negative drop out, and so do rows where it is NULL, since the
    ''' comparison is not true for NULL.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransitoConOrd(ByRef DBdata As OdbcConnection,
                                                              ByRef DBdataTran As OdbcTransaction,
                                                              ByVal Intestatario As String,
                                                              Optional ByVal Dataconsegna As Integer = 0) As ArrayList
        Try
            Dim RigheAllestimento As ArrayList = New ArrayList
            Dim ValoriAllestimento As RigaAllestimentoInTransito
            Dim sqlQuery As String = ""
            Dim cmd As OdbcCommand = Nothing


            sqlQuery = "SELECT * FROM dt_allven_tran" &
                       " WHERE DITTA=?" &
                           " AND ELEMENTO=?" &
                           " AND CHIAVEORDINE>0"

            ' Same inclusive date bound as the other lists, applied only when Dataconsegna is
            ' positive.
            If Dataconsegna > 0 Then
                sqlQuery = sqlQuery & " AND DATACONSEGNARICHIESTA<=" & Dataconsegna
            End If

            sqlQuery = sqlQuery & " ORDER BY" &
                                  " ORDINAMENTO," &
                                  "PROMOZIONE DESC," &
                                  "DISTINTABASE DESC," &
                                  "CODICEARTICOLO"

            If DBdataTran IsNot Nothing Then
                cmd = New OdbcCommand(sqlQuery, DBdata, DBdataTran)
            Else
                cmd = New OdbcCommand(sqlQuery, DBdata)
            End If
            ' Bound in the same positional order as the ? markers: DITTA first, then ELEMENTO.
            cmd.Parameters.AddWithValue("@DITTA", Me.Login.Azienda & "")
            cmd.Parameters.AddWithValue("@ELEMENTO", Intestatario & "")
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(cmd)
            Dim dt As DataTable = New DataTable

            da.Fill(dt)

            Dim riga As IEnumerator = dt.Rows.GetEnumerator()

            While riga.MoveNext()
                ValoriAllestimento = RiempiStrutturaRigaAllestimentoInTranisto(riga)

                RigheAllestimento.Add(ValoriAllestimento)
            End While

            ' The list is empty when nothing matches and Nothing when the query fails.
            RecuperaRigheAllestimentoInTransitoConOrd = RigheAllestimento
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransitoConOrd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and passes ListaChiavi and ModalitaNoOrd unchanged, with no
    ''' transaction, to the overload taking a connection and a transaction; the connection is closed
    ''' here whatever that overload returns.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransitoDaChiaviRighe(ByVal ListaChiavi As String,
                                                                     ByVal ModalitaNoOrd As Boolean) As ArrayList
        Dim DBdata As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing


        Try
            DBdata.ConnectionString = Me.Login.DBAziendaString
            DBdata.Open()

            RecuperaRigheAllestimentoInTransitoDaChiaviRighe = RecuperaRigheAllestimentoInTransitoDaChiaviRighe(DBdata,
                                                                                                                DBDataTran,
                                                                                                                ListaChiavi,
                                                                                                                ModalitaNoOrd)

            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransitoDaChiaviRighe = Nothing
        Finally
            If DBdata.State <> System.Data.ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same forward on the caller's connection, which is neither opened nor closed here; any
    ''' exception is logged and gives Nothing.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoInTransitoDaChiaviRighe(ByRef DBdata As OdbcConnection,
                                                                     ByVal ListaChiavi As String,
                                                                     ByVal ModalitaNoOrd As Boolean) As ArrayList
        Dim DBDataTran As OdbcTransaction = Nothing


        Try
            RecuperaRigheAllestimentoInTransitoDaChiaviRighe = RecuperaRigheAllestimentoInTransitoDaChiaviRighe(DBdata,
                                                                                                                DBDataTran,
                                                                                                                ListaChiavi,
                                                                                                                ModalitaNoOrd)
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)

            RecuperaRigheAllestimentoInTransitoDaChiaviRighe = Nothing
        End Try
    End Function

End Class
