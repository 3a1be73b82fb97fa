' Reads warehouse movement records from dt_maga_mov by one of several link columns, always limited
' to the company in Login.Azienda and to rows whose STATO is empty. Each lookup comes in overloads
' that pass control down a chain. One opens and closes its own connection from
' Login.DBAziendaString, one takes the caller's connection, and the deepest takes a connection
' plus an optional transaction, builds the SQL, fills a DataTable and maps each row through
' RiempiStrutturaMovimentoMagazzino into an ArrayList. Every overload logs exceptions with
' Utility.LogRecord and returns Nothing, so Nothing means failure while an empty ArrayList means
' no matching rows.
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Web

Partial Public Class FunzioniMagazzino

    ''' <summary>
    ''' Uses the caller's connection with no transaction, passing Nothing for it to the overload
    ''' below. The connection stays owned by the caller and is neither opened nor closed here.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaPrelievo(ByRef DBdata As Data.Odbc.OdbcConnection, ChiavePrelievo As Integer) As ArrayList

        Try
            Dim listaMovimenti As New ArrayList
            ' The New ArrayList assigned above is replaced by the callee's result, so this returns
            ' Nothing whenever the callee failed.
            listaMovimenti = RecuperaMovimentiMagazzinoDaPrelievo(DBdata, Nothing, ChiavePrelievo)

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Core lookup by CHIAVEPRELIEVO. When DBdataTran is Nothing the command runs outside any
    ''' transaction; otherwise it is enlisted in the given one, which must belong to DBdata.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaPrelievo(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ChiavePrelievo As Integer) As ArrayList
        Try
            Dim listaMovimenti As New ArrayList
            Dim strSQL As String

            ' The keys are concatenated into the SQL text, so Login.Azienda is embedded between
            ' quotes and the integer key as its decimal text. For example, key 42 yields "... AND
            ' CHIAVEPRELIEVO=42".
            strSQL = "SELECT * FROM dt_maga_mov WHERE DITTA='" & Login.Azienda & "' AND STATO='' AND CHIAVEPRELIEVO=" & ChiavePrelievo
            Dim cm As Data.Odbc.OdbcCommand = Nothing
            ' ADO.NET needs the transaction attached to the command explicitly. The branch keeps
            ' one code path usable both inside and outside a caller's transaction.
            If DBdataTran Is Nothing Then
                cm = New OdbcCommand(strSQL, DBdata)
            Else
                cm = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim da As New Data.Odbc.OdbcDataAdapter(cm)
            Dim dt As New Data.DataTable
            ' Fill opens the connection itself if it is closed and restores its previous state
            ' afterwards. No ORDER BY is given, so row order is whatever the database returns.
            da.Fill(dt)

            Dim myEnum As IEnumerator = dt.Rows.GetEnumerator
            Do While myEnum.MoveNext
                ' Each DataRow becomes one entry, added in table order. Zero rows leave the list
                ' empty rather than Nothing.
                listaMovimenti.Add(RiempiStrutturaMovimentoMagazzino(DirectCast(myEnum, IEnumerator(Of DataRow))))
            Loop

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure (SQL error, mapping error) is logged with the current user and reported
            ' to the caller only as Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection: opens it from Login.DBAziendaString, runs the transaction-capable
    ''' overload with no transaction, and guarantees closing.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveRigaListaMov(ChiaveRigaLista As Integer) As ArrayList
        Dim DBData As New Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim listaMovimenti As ArrayList = RecuperaMovimentiMagazzinoDaChiaveRigaListaMov(DBData, Nothing, ChiaveRigaLista)

            ' Closes on the success path before returning. The Finally block covers the paths
            ' where an exception skipped this line.
            DBData.Close()

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            ' The state check keeps a connection already closed above, or one that never opened,
            ' from being closed a second time.
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant of the CHIAVERIGALISTA lookup, delegating with no transaction. Its
    ''' result is the same list the other overloads of this lookup return.
    ''' </summary>
    Public Function RecuperaMovimentoMagazzinoDaChiaveRigaListaMov(ByRef DBdata As Data.Odbc.OdbcConnection, ChiaveRigaLista As Integer) As ArrayList
        Try
            Dim listaMovimenti As New ArrayList
            listaMovimenti = RecuperaMovimentiMagazzinoDaChiaveRigaListaMov(DBdata, Nothing, ChiaveRigaLista)

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the CHIAVEPRELIEVO lookup, but filtering on CHIAVERIGALISTA.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveRigaListaMov(ByRef DBdata As Data.Odbc.OdbcConnection, ByRef DBdataTran As Data.Odbc.OdbcTransaction, ChiaveRigaLista As Integer) As ArrayList
        Try
            Dim listaMovimenti As New ArrayList
            Dim strSQL As String

            ' Only the CHIAVERIGALISTA value distinguishes this query. Company and empty STATO are
            ' applied as in every lookup here.
            strSQL = "SELECT * FROM dt_maga_mov WHERE DITTA='" & Login.Azienda & "' AND STATO='' AND CHIAVERIGALISTA=" & ChiaveRigaLista
            Dim cm As Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cm = New OdbcCommand(strSQL, DBdata)
            Else
                cm = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim da As New Data.Odbc.OdbcDataAdapter(cm)
            Dim dt As New Data.DataTable
            da.Fill(dt)

            Dim myEnum As IEnumerator = dt.Rows.GetEnumerator
            Do While myEnum.MoveNext
                listaMovimenti.Add(RiempiStrutturaMovimentoMagazzino(DirectCast(myEnum, IEnumerator(Of DataRow))))
            Loop

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained DDT-row lookup that opens a connection, queries with no transaction, and
    ''' closes the connection in all cases.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveRigaDDT( _
        ChiaveDDT As Integer, _
        TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
        ChiaveRigaDDT As Integer _
        ) As ArrayList

        ' Created outside the Try so the Finally block can inspect and close it even when Open
        ' fails.
        Dim DBData As New Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim listaMovimenti As ArrayList = RecuperaMovimentiMagazzinoDaChiaveRigaDDT( _
                DBData, _
                Nothing, _
                ChiaveDDT, _
                TipoDDT, _
                ChiaveRigaDDT _
            )

            DBData.Close()

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection DDT-row lookup. Passes Nothing as the transaction, so the command is not
    ''' enlisted in any transaction the caller may hold.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveRigaDDT( _
        ByRef DBdata As Data.Odbc.OdbcConnection, _
        ChiaveDDT As Integer, _
        TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
        ChiaveRigaDDT As Integer _
        ) As ArrayList

        Try
            Dim listaMovimenti As ArrayList
            listaMovimenti = RecuperaMovimentiMagazzinoDaChiaveRigaDDT( _
                DBdata, _
                Nothing, _
                ChiaveDDT, _
                TipoDDT, _
                ChiaveRigaDDT _
            )

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core DDT-row lookup. It matches on the DDT key, an optional DDT type letter and the DDT row
    ''' key.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveRigaDDT( _
        ByRef DBdata As Data.Odbc.OdbcConnection, _
        ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
        ChiaveDDT As Integer, _
        TipoDDT As TelnoVan.TelnoVan.TipoDDT, _
        ChiaveRigaDDT As Integer _
        ) As ArrayList
        Try
            Dim listaMovimenti As New ArrayList
            Dim strSQL As String

            ' The query is built in pieces so the type condition can be inserted between the DDT
            ' key and the row key.
            strSQL = "SELECT * FROM dt_maga_mov WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            strSQL &= " AND CHIAVEDDT=" & ChiaveDDT
            ' Maps the enum to the stored letter: Fornitore to 'F', Trasferimento to 'T', Vendita
            ' to 'V'. Any other TipoDDT value adds no TIPODDT condition, so rows of every DDT type
            ' with that key and row key are returned.
            Select Case TipoDDT
                Case TelnoVan.TelnoVan.TipoDDT.Fornitore
                    strSQL &= " AND TIPODDT='F'"
                Case TelnoVan.TelnoVan.TipoDDT.Trasferimento
                    strSQL &= " AND TIPODDT='T'"
                Case TelnoVan.TelnoVan.TipoDDT.Vendita
                    strSQL &= " AND TIPODDT='V'"
            End Select
            strSQL &= " AND CHIAVERIGADDT=" & ChiaveRigaDDT
            ' This is the only lookup in this file with an explicit ORDER BY. Movements therefore
            ' come back in ascending CHIAVE order.
            strSQL &= " ORDER BY CHIAVE"

            Dim cm As Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cm = New OdbcCommand(strSQL, DBdata)
            Else
                cm = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim da As New Data.Odbc.OdbcDataAdapter(cm)
            Dim dt As New Data.DataTable
            da.Fill(dt)

            Dim myEnum As IEnumerator = dt.Rows.GetEnumerator
            Do While myEnum.MoveNext
                listaMovimenti.Add(RiempiStrutturaMovimentoMagazzino(DirectCast(myEnum, IEnumerator(Of DataRow))))
            Loop

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained order-row lookup: it opens and closes its own connection and runs the query
    ''' without a transaction.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveRigaOrdine( _
        ChiaveOrdine As Integer, _
        ChiaveRigaOrdine As Integer, _
        TipoOrdine As TelnoVan.TelnoVan.TipoOrdine _
        ) As ArrayList

        Dim DBData As New Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim listaMovimenti As ArrayList = RecuperaMovimentiMagazzinoDaChiaveRigaOrdine( _
                DBData, _
                Nothing, _
                ChiaveOrdine, _
                ChiaveRigaOrdine, _
                TipoOrdine _
            )

            DBData.Close()

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection order-row lookup. It delegates with Nothing as the transaction and leaves
    ''' the connection state to the caller.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveRigaOrdine( _
        ByRef DBdata As Data.Odbc.OdbcConnection, _
        ChiaveOrdine As Integer, _
        ChiaveRigaOrdine As Integer, _
        TipoOrdine As TelnoVan.TelnoVan.TipoOrdine _
        ) As ArrayList

        Try
            Dim listaMovimenti As ArrayList
            listaMovimenti = RecuperaMovimentiMagazzinoDaChiaveRigaOrdine( _
                DBdata, _
                Nothing, _
                ChiaveOrdine, _
                ChiaveRigaOrdine, _
                TipoOrdine _
            )

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core order-row lookup. Which conditions are added depends on TipoOrdine, so ChiaveRigaOrdine
    ''' is not always used.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveRigaOrdine( _
        ByRef DBdata As Data.Odbc.OdbcConnection, _
        ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
        ChiaveOrdine As Integer, _
        ChiaveRigaOrdine As Integer, _
        TipoOrdine As TelnoVan.TelnoVan.TipoOrdine _
        ) As ArrayList
        Try
            Dim listaMovimenti As New ArrayList
            Dim strSQL As String

            ' CHIAVEORDINE is always filtered. The type and row conditions are appended per case
            ' below.
            strSQL = "SELECT * FROM dt_maga_mov WHERE DITTA='" & Login.Azienda & "' AND STATO=''"
            strSQL &= " AND CHIAVEORDINE=" & ChiaveOrdine
            ' Maps the enum to the stored letter: Acquisto to 'A', Cliente to 'C', Produzione to
            ' 'P', Vendita to 'V', Nessuno to an empty string. Any other value adds neither
            ' TIPOORDINE nor CHIAVERIGAORDINE, matching every movement with that order key.
            Select Case TipoOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Acquisto
                    strSQL &= " AND TIPOORDINE='A'"
                    strSQL &= " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Cliente
                    strSQL &= " AND TIPOORDINE='C'"
                    strSQL &= " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
                ' Produzione filters only on order key and type, ignoring ChiaveRigaOrdine. For
                ' example, order 10 with row 3 returns the movements of every row of production
                ' order 10.
                Case TelnoVan.TelnoVan.TipoOrdine.Produzione
                    strSQL &= " AND TIPOORDINE='P'"
                Case TelnoVan.TelnoVan.TipoOrdine.Vendita
                    strSQL &= " AND TIPOORDINE='V'"
                    strSQL &= " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
                Case TelnoVan.TelnoVan.TipoOrdine.Nessuno
                    ' Nessuno matches rows whose TIPOORDINE is stored as an empty string, still
                    ' narrowed by the row key.
                    strSQL &= " AND TIPOORDINE=''"
                    strSQL &= " AND CHIAVERIGAORDINE=" & ChiaveRigaOrdine
            End Select

            Dim cm As Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cm = New OdbcCommand(strSQL, DBdata)
            Else
                cm = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim da As New Data.Odbc.OdbcDataAdapter(cm)
            Dim dt As New Data.DataTable
            da.Fill(dt)

            Dim myEnum As IEnumerator = dt.Rows.GetEnumerator
            Do While myEnum.MoveNext
                listaMovimenti.Add(RiempiStrutturaMovimentoMagazzino(DirectCast(myEnum, IEnumerator(Of DataRow))))
            Loop

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained lookup of the movements whose CHIAVEMOVIMENTOORIGINE equals the given key. It
    ''' opens and always closes its own connection.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine(ChiaveMovimentoOrigine As Integer) As ArrayList
        Dim DBData As New Data.Odbc.OdbcConnection


        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim listaMovimenti As ArrayList = RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine( _
                DBData, _
                Nothing, _
                ChiaveMovimentoOrigine _
            )

            DBData.Close()

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant of the origin-movement lookup, delegating with no transaction.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine( _
        ByRef DBdata As Data.Odbc.OdbcConnection, _
        ChiaveMovimentoOrigine As Integer _
        ) As ArrayList

        Try
            Dim listaMovimenti As ArrayList
            listaMovimenti = RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine( _
                DBdata, _
                Nothing, _
                ChiaveMovimentoOrigine _
            )

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core origin-movement lookup. It follows the same build, fill and map sequence as the
    ''' CHIAVEPRELIEVO lookup.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveMovimentoOrigine( _
        ByRef DBdata As Data.Odbc.OdbcConnection, _
        ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
        ChiaveMovimentoOrigine As Integer _
        ) As ArrayList
        Try
            Dim listaMovimenti As New ArrayList
            Dim strSQL As String

            ' Returns the movements that point back to the given movement through
            ' CHIAVEMOVIMENTOORIGINE.
            strSQL = "SELECT * FROM dt_maga_mov WHERE DITTA='" & Login.Azienda & "' AND STATO='' AND CHIAVEMOVIMENTOORIGINE=" & ChiaveMovimentoOrigine
            Dim cm As Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cm = New OdbcCommand(strSQL, DBdata)
            Else
                cm = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim da As New Data.Odbc.OdbcDataAdapter(cm)
            Dim dt As New Data.DataTable
            da.Fill(dt)

            Dim myEnum As IEnumerator = dt.Rows.GetEnumerator
            Do While myEnum.MoveNext
                listaMovimenti.Add(RiempiStrutturaMovimentoMagazzino(DirectCast(myEnum, IEnumerator(Of DataRow))))
            Loop

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained lookup by movement link key together with the DDT, order and invoice keys and
    ''' their type strings. All seven values take part in the filter.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimenti( _
        ChiaveCollegamentoMovimenti As Integer, _
        ChiaveDDT As Integer, _
        TipoDDT As String, _
        ChiaveOrdine As Integer, _
        TipoOrdine As String, _
        ChiaveFattura As Integer, _
        TipoFattura As String _
        ) As ArrayList

        Dim DBData As New Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim listaMovimenti As ArrayList = RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimenti( _
                DBData, _
                Nothing, _
                ChiaveCollegamentoMovimenti, _
                ChiaveDDT, TipoDDT, _
                ChiaveOrdine, TipoOrdine, _
                ChiaveFattura, TipoFattura _
            )

            DBData.Close()

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant of the link-key lookup. It delegates with no transaction and
    ''' passes the seven values through unchanged.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimenti( _
        ByRef DBdata As Data.Odbc.OdbcConnection, _
        ChiaveCollegamentoMovimenti As Integer, _
        ChiaveDDT As Integer, _
        TipoDDT As String, _
        ChiaveOrdine As Integer, _
        TipoOrdine As String, _
        ChiaveFattura As Integer, _
        TipoFattura As String _
        ) As ArrayList

        Try
            Dim listaMovimenti As ArrayList
            listaMovimenti = RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimenti( _
                DBdata, _
                Nothing, _
                ChiaveCollegamentoMovimenti, _
                ChiaveDDT, TipoDDT, _
                ChiaveOrdine, TipoOrdine, _
                ChiaveFattura, TipoFattura _
            )

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core link-key lookup. Unlike the enum-based lookups, the three types arrive as raw strings
    ''' and every condition is always applied.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveCollegamentoMovimenti( _
        ByRef DBdata As Data.Odbc.OdbcConnection, _
        ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
        ChiaveCollegamentoMovimenti As Integer, _
        ChiaveDDT As Integer, _
        TipoDDT As String, _
        ChiaveOrdine As Integer, _
        TipoOrdine As String, _
        ChiaveFattura As Integer, _
        TipoFattura As String _
        ) As ArrayList
        Try
            Dim listaMovimenti As New ArrayList
            Dim strSQL As String

            ' Every key is an equality test, with no optional parts. A zero key, for example,
            ' matches only rows storing zero in that column, not "any".
            strSQL = "SELECT * FROM dt_maga_mov WHERE DITTA='" & Login.Azienda & "' AND STATO='' AND CHIAVECOLLEGAMENTOMOVIMENTI=" & ChiaveCollegamentoMovimenti
            strSQL &= " AND CHIAVEDDT = " & ChiaveDDT
            ' Each type string goes through Utility.ValidateString with MatchType.Any before being
            ' placed between quotes. The invoice and order types below are handled the same way.
            strSQL &= " AND TIPODDT = '" & Utility.ValidateString(TipoDDT, TelnoVan.TelnoVan.MatchType.Any) & "'"
            strSQL &= " AND CHIAVEFATTURA = " & ChiaveFattura
            strSQL &= " AND TIPOFATTURA = '" & Utility.ValidateString(TipoFattura, TelnoVan.TelnoVan.MatchType.Any) & "'"
            strSQL &= " AND CHIAVEORDINE = " & ChiaveOrdine
            strSQL &= " AND TIPOORDINE = '" & Utility.ValidateString(TipoOrdine, TelnoVan.TelnoVan.MatchType.Any) & "'"

            Dim cm As Data.Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                cm = New OdbcCommand(strSQL, DBdata)
            Else
                cm = New OdbcCommand(strSQL, DBdata, DBdataTran)
            End If
            Dim da As New Data.Odbc.OdbcDataAdapter(cm)
            Dim dt As New Data.DataTable
            da.Fill(dt)

            Dim myEnum As IEnumerator = dt.Rows.GetEnumerator
            Do While myEnum.MoveNext
                listaMovimenti.Add(RiempiStrutturaMovimentoMagazzino(DirectCast(myEnum, IEnumerator(Of DataRow))))
            Loop

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained lookup of movements tied to a job detail key. FiltraSoloChiaveDettaglio
    ''' defaults to False, which also pulls in movements that only reference the key.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveDettaglioRigaCommessa(ChiaveDettaglio As Integer, Optional ByVal FiltraSoloChiaveDettaglio As Boolean = False) As ArrayList
        Dim DBData As New Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim listaMovimenti As ArrayList = RecuperaMovimentiMagazzinoDaChiaveDettaglioRigaCommessa( _
                DBData, _
                Nothing, _
                ChiaveDettaglio, _
                FiltraSoloChiaveDettaglio _
            )

            DBData.Close()

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller-connection variant of the job-detail lookup. It delegates with no transaction and
    ''' forwards the filter flag unchanged.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveDettaglioRigaCommessa(ByRef DBData As Data.Odbc.OdbcConnection, ChiaveDettaglio As Integer, Optional ByVal FiltraSoloChiaveDettaglio As Boolean = False) As ArrayList
        Try
            Dim listaMovimenti As ArrayList = RecuperaMovimentiMagazzinoDaChiaveDettaglioRigaCommessa( _
                DBData, _
                Nothing, _
                ChiaveDettaglio, _
                FiltraSoloChiaveDettaglio _
            )

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Core job-detail lookup. Rows come through Utility.GetIEnumerator, not through the
    ''' fill-and-map path used above, and the result is built from one or two queries depending on
    ''' the flag.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaChiaveDettaglioRigaCommessa( _
        ByRef DBdata As Data.Odbc.OdbcConnection, _
        ByRef DBdataTran As Data.Odbc.OdbcTransaction, _
        ChiaveDettaglio As Integer, _
        Optional ByVal FiltraSoloChiaveDettaglio As Boolean = False _
        ) As ArrayList
        Try
            Dim strSQL As String

            ' Prima cerco quelli che hanno come chiave di dettaglio la chiave richiesta (tutti i carichi e gli scarichi M.O.)
            strSQL = "SELECT * FROM dt_maga_mov WHERE DITTA='" & Login.Azienda & "' AND STATO='' AND CHIAVEDETTAGLIORIGACOMMESSA=" & ChiaveDettaglio
            ' Utility.GetIEnumerator receives both connection and transaction, so the same
            ' enlistment rule applies as in the other lookups.
            Dim mydr As IEnumerator(Of Data.DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
            If mydr Is Nothing Then
                ' A Nothing enumerator is turned into an exception carrying the SQL text. The
                ' Catch below logs it and returns Nothing instead of an empty list.
                Throw New Exception("er_GetIEnumerator " & strSQL)
            End If

            ' Collected in a typed list so it can take part in the LINQ Union further down.
            Dim listaChiaveDettaglio As New List(Of MovimentoMagazzino)
            Do While mydr.MoveNext
                listaChiaveDettaglio.Add(RiempiStrutturaMovimentoMagazzino(mydr))
            Loop

            ' Se è attivo il flag di ricerca solo della chiave ritorno la lista
            If FiltraSoloChiaveDettaglio Then

                ' With the flag set, only the rows matched on CHIAVEDETTAGLIORIGACOMMESSA are
                ' returned, and the second query is never run.
                Return New ArrayList(listaChiaveDettaglio)

            Else

                ' Cerco quelli che hanno come riferimento chiave dettaglio la chiave richiesta (tutti gli scarichi generici e gli scarichi evasione M.O.)
                strSQL = "SELECT * FROM dt_maga_mov WHERE DITTA='" & Login.Azienda & "' AND STATO='' AND RIFCHIAVEDETTAGLIOCOMMESSA=" & ChiaveDettaglio
                ' Second query on RIFCHIAVEDETTAGLIOCOMMESSA. It is reported as a failure in the
                ' same way if no enumerator comes back.
                mydr = Utility.GetIEnumerator(DBdata, DBdataTran, strSQL, Nothing)
                If mydr Is Nothing Then
                    Throw New Exception("er_GetIEnumerator " & strSQL)
                End If

                ' Kept in a separate list so the two result sets can be merged rather than
                ' appended.
                Dim listaRifChiaveDettaglio As New List(Of MovimentoMagazzino)
                Do While mydr.MoveNext
                    listaRifChiaveDettaglio.Add(RiempiStrutturaMovimentoMagazzino(mydr))
                Loop

                ' Union keeps the first list's order, then appends second-list items not already
                ' present. Items are compared with the default equality of MovimentoMagazzino, and
                ' duplicates within either list are also dropped. For example, [A, B] and [B, C]
                ' give [A, B, C] only when the two B items compare equal; otherwise both B items
                ' remain.
                Return New ArrayList(New List(Of MovimentoMagazzino)(listaChiaveDettaglio.Union(listaRifChiaveDettaglio)))

            End If

        Catch ex As Exception
            ' Errors from either query, including the thrown er_GetIEnumerator exceptions, end
            ' here. They are logged and reported only as Nothing.
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained lookup by CodiceCommessa and Causale. It opens its own connection, delegates
    ''' with no transaction and always closes the connection.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaCommessaCausale(CodiceCommessa As String, Causale As String) As ArrayList

        Dim DBData As New Data.Odbc.OdbcConnection

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' Passes Nothing as the transaction, so the query runs outside any transaction on this
            ' freshly opened connection.
            Dim ListaMovimenti As ArrayList = RecuperaMovimentiMagazzinoDaCommessaCausale(
                DBData,
                Nothing,
                CodiceCommessa,
                Causale
            )

            DBData.Close()

            Return ListaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        Finally
            ' Same guarded close as the other self-contained lookups. It covers failures of Open
            ' or of the query.
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Caller-connection variant of the CodiceCommessa and Causale lookup. The caller keeps
    ''' ownership of the connection.
    ''' </summary>
    Public Function RecuperaMovimentiMagazzinoDaCommessaCausale(ByRef DBData As Data.Odbc.OdbcConnection, CodiceCommessa As String, Causale As String) As ArrayList
        Try
            ' Delegates with Nothing as the transaction and returns the result unchanged,
            ' including Nothing on failure.
            Dim listaMovimenti As ArrayList = RecuperaMovimentiMagazzinoDaCommessaCausale(
                DBData,
                Nothing,
                CodiceCommessa,
                Causale
            )

            Return listaMovimenti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Return Nothing
        End Try
    End Function


End Class
