' Reads rows of the dt_allven_rows table and inserts a new row through a transaction. The read
' methods filter by the current company and by an empty STATO, then either turn each DataRow into
' a RigaAllestimento through RiempiStrutturaRigaAllestimento or collect the distinct CHIAVEORDINE
' values. Most operations come as overload chains: the shortest overload opens its own connection
' from Login.DBAziendaString, and every overload ends in the version that takes a connection and a
' transaction, where the transaction may be Nothing. The insert wrapper opens a connection, begins
' a transaction, delegates to the full InserisciRigaAllestimento overload and commits only when
' that call returns a positive key. Errors are logged through Utility.LogRecord and reported as
' Nothing or -1 rather than rethrown.
Imports TelnoVan
Imports System.Data.SqlClient
Partial Public Class FunzioniAllestimentiVendita

#Region "metodi-lettura"
    ''' <summary>
    ''' ListaChiavi goes into the IN list exactly as given, so it must already be a comma-separated
    ''' key list such as 12,15,20. The result is ordered by CHIAVE. No match gives an empty
    ''' ArrayList and any error gives Nothing, so callers must check for both.
    ''' </summary>
    Public Function RecuperaRigheAllestimentoVenditaDaChiaviRighe(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ListaChiavi As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList
        Try
            Dim sql As String = "SELECT * FROM dt_allven_rows WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "")
            ' An empty FiltroTipoRiga means no row-type filter. Any other value also goes into the
            ' SQL as written, so it must already be in the form TIPORIGA expects.
            If FiltroTipoRiga <> "" Then sql += " AND TIPORIGA IN (" & FiltroTipoRiga & ")"
            sql += " AND CHIAVE IN (" & ListaChiavi & ") ORDER BY CHIAVE"
            
            ' A Nothing enumerator is turned into an exception carrying the SQL text, so the Catch
            ' block logs the query and the method returns Nothing.
            Dim Ie As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBdata, DBdataTran, sql)
            If Ie Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sql)
            Dim ArrRighe As ArrayList = New ArrayList
            While (Ie.MoveNext)
                Dim NoteRiga As ArrayList = Nothing
                If RecuperaNote = True Then
                    ' Notes are fetched once for each row, on the same connection and transaction.
                    ' When RecuperaNote is False, NoteRiga stays Nothing and is passed on as such.
                    NoteRiga = PrelevaNoteRigaAllestimento(DBdata, DBdataTran, Ie.Current.Item("CHIAVE"), ModalitaRestituzioneNote) ' FAR RECUPERARE LE NOTE DELLA RIGA
                End If
                ' The enumerator is passed while positioned on the current row, so this call must
                ' finish before the next MoveNext.
                Dim RigaAllestimento As RigaAllestimento = RiempiStrutturaRigaAllestimento(Ie, NoteRiga) ' FAR RECUPERARE LA RIGA
                ArrRighe.Add(RigaAllestimento)
            End While
            Return ArrRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Owns its connection for the whole call and returns what the full overload returns, or
    ''' Nothing if opening the connection fails.
    ''' </summary>
    Public Function recuperaListRigheAllVenDaKAllKOrd(ByVal kAll As Integer, ByVal kRigaOrd As Integer) As ArrayList
        Dim DBData As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Passing Nothing for the transaction makes the full overload build a plain command on
            ' this connection.
            recuperaListRigheAllVenDaKAllKOrd = recuperaListRigheAllVenDaKAllKOrd(DBData, Nothing, kAll, kRigaOrd)
            DBData.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            recuperaListRigheAllVenDaKAllKOrd = Nothing
        Finally
            ' Closes the connection when an exception is raised between Open and the explicit
            ' Close.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection, which it leaves open. Because the transaction is Nothing, the
    ''' connection must not have a pending transaction.
    ''' </summary>
    Public Function recuperaListRigheAllVenDaKAllKOrd(ByRef dbData As Odbc.OdbcConnection, ByVal kAll As Integer, ByVal kRigaOrd As Integer) As ArrayList
        Try
            recuperaListRigheAllVenDaKAllKOrd = recuperaListRigheAllVenDaKAllKOrd(dbData, Nothing, kAll, kRigaOrd)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            recuperaListRigheAllVenDaKAllKOrd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows that match both the allestimento key and the order-row key. Rows with a
    ''' NULL or empty DITTA also match, and only rows with a NULL or empty STATO are kept. Notes are
    ''' never loaded here, because Nothing is passed in their place.
    ''' </summary>
    Public Function recuperaListRigheAllVenDaKAllKOrd(ByRef dbData As Odbc.OdbcConnection, ByRef dbDataTran As Odbc.OdbcTransaction, ByVal kAll As Integer, ByVal kRigaOrd As Integer) As ArrayList
        Try
            Dim rows As New ArrayList
            Dim SQLQuery As String = "SELECT * FROM dt_allven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA= ?) AND (STATO IS NULL OR STATO = '')"
            SQLQuery &= " AND CHIAVEALLESTIMENTO=" & kAll & " AND CHIAVERIGAORDINE=" & kRigaOrd
            Dim cmdSQL As Odbc.OdbcCommand = Nothing

            ' In ADO.NET a command run on a connection with a pending transaction must be enlisted
            ' in it, so the transaction is attached whenever one is given.
            If Not dbDataTran Is Nothing Then
                cmdSQL = New Odbc.OdbcCommand(SQLQuery, dbData, dbDataTran)
            Else
                cmdSQL = New Odbc.OdbcCommand(SQLQuery, dbData)
            End If
            ' ODBC binds by the position of each ? marker, so the name @DITTA plays no part.
            ' Appending "" turns a Nothing company into "", which then matches only the NULL and
            ' empty DITTA cases.
            cmdSQL.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim da As New Odbc.OdbcDataAdapter(cmdSQL)
            Dim dt As New DataTable

            ' Fill loads all matching rows into memory before they are converted one by one below.
            da.Fill(dt)
            Dim rowsEnumerator As IEnumerator = dt.Rows.GetEnumerator
            While rowsEnumerator.MoveNext()
                ' Uses the non-generic enumerator; passing Nothing for the notes leaves each row
                ' without them.
                rows.Add(RiempiStrutturaRigaAllestimento(rowsEnumerator, Nothing))
            End While
            recuperaListRigheAllVenDaKAllKOrd = rows
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            recuperaListRigheAllVenDaKAllKOrd = Nothing
        End Try
    End Function

#Region "lista chiavi ordine"
    ''' <summary>
    ''' Self-contained version: opens, uses and always closes its own connection.
    ''' </summary>
    Public Function RecuperaListaChiaviOrdine(ByVal ChiaveAllestimento As Integer) As ArrayList
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaListaChiaviOrdine = RecuperaListaChiaviOrdine(DBdata, Nothing, ChiaveAllestimento)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaChiaviOrdine = Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's open connection with no transaction.
    ''' </summary>
    Public Function RecuperaListaChiaviOrdine(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveAllestimento As Integer) As ArrayList
        Try
            RecuperaListaChiaviOrdine = RecuperaListaChiaviOrdine(DBdata, Nothing, ChiaveAllestimento)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaChiaviOrdine = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns each distinct CHIAVEORDINE value for the given allestimento, under the same DITTA
    ''' and STATO filter as the row queries. Because DISTINCT keeps NULL as a value, a NULL
    ''' CHIAVEORDINE would appear as a single DBNull entry.
    ''' </summary>
    Public Function RecuperaListaChiaviOrdine(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAllestimento As Integer) As ArrayList
        Try
            Dim Chiavi As New ArrayList
            Dim SQLQuery As String = "SELECT DISTINCT(CHIAVEORDINE) AS CHIAVEORDINE FROM dt_allven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA= ?) AND (STATO IS NULL OR STATO = '')"
            SQLQuery &= " AND CHIAVEALLESTIMENTO = " & ChiaveAllestimento
            Dim cmdSQL As Odbc.OdbcCommand = Nothing

            ' Same rule as the row query: the command is enlisted only when a transaction is
            ' supplied.
            If DBdataTran Is Nothing Then
                cmdSQL = New Odbc.OdbcCommand(SQLQuery, DBdata)
            Else
                cmdSQL = New Odbc.OdbcCommand(SQLQuery, DBdata, DBdataTran)
            End If
            cmdSQL.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim da As New Odbc.OdbcDataAdapter(cmdSQL)
            Dim dt As New DataTable

            da.Fill(dt)
            Dim rowsEnumerator As IEnumerator = dt.Rows.GetEnumerator

            While rowsEnumerator.MoveNext()
                ' Values are added as the raw objects read from the DataTable and are not
                ' converted to Integer.
                Chiavi.Add(rowsEnumerator.Current("CHIAVEORDINE"))
            End While

            RecuperaListaChiaviOrdine = Chiavi
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaListaChiaviOrdine = Nothing
        End Try
    End Function
#End Region

#End Region

#Region "metodi-inserimento-modifica-cancellazione"

#Region "InserisciRigaAllestimento"
    ''' <summary>
    ''' Transactional wrapper: all the work runs in one transaction that is committed only on
    ''' success. Returns the new row key, or -1 after a rollback and a log entry.
    ''' </summary>
    Public Function InserisciRigaAllestimento(ByVal ChiaveAllestimento As Integer, _
                                              ByVal NumeroAllestimento As String, _
                                              ByVal DataAllestimento As Integer, _
                                              ByVal Intestatario As String, _
                                              ByVal ClienteFatturazione As String, _
                                              ByVal DataConsegnaRichiesta As Integer, _
                                              ByVal CausaleVendita As String, _
                                              ByVal Magazzino As String, _
                                              ByVal Valuta As String, _
                                              ByVal TipoProdotto As String, _
                                              ByVal TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo, _
                                              ByVal CodiceProdotto As String, _
                                              ByVal UnitaMisura As String, _
                                              ByVal Quantita As Double, _
                                              ByVal Prezzo As Double, _
                                              ByVal Sconto1 As Double, ByVal Sconto2 As Double, ByVal Sconto3 As Double, ByVal Sconto4 As Double, ByVal Sconto5 As Double, ByVal Sconto6 As Double, ByVal Sconto7 As Double, ByVal Sconto8 As Double, ByVal Sconto9 As Decimal, _
                                              ByVal ScontoNC As Decimal, _
                                              ByVal Riferimenti As String, _
                                              ByVal DataRiferimenti As Integer, _
                                              ByVal ChiavePadre As String, _
                                              ByVal CodiceIva As String, _
                                              ByVal ChiaveOrdineVendita As Integer, _
                                              ByVal ChiaveRigaOrdineVendita As Integer, _
                                              ByVal Promozione As Integer, _
                                              ByVal DistintaBase As String, _
                                              ByVal Coupon As Integer, _
                                              ByVal Omaggio As Boolean, _
                                              ByVal AggiornaTestataAllestimento As Boolean, _
                                              ByVal AggiornaAvanzamentoTestataOrdine As Boolean, _
                                              ByVal DescProdotto As String, _
                                              ByVal TipoConfezione As FunzioniAllestimentiVendita.TipoConfezione,
                                              ByVal aggFlagStampato As Boolean,
                                              ByVal KKit As Integer,
                                              ByVal Commessa As String,
                                              ByVal UMVendita As String,
                                              ByVal QuantitaVendita As Decimal,
                                              ByVal PrezzoVendita As Decimal) As Integer
        Dim DBdata As Odbc.OdbcConnection = New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction covers whatever the full overload writes, including any allestimento
            ' header or order-progress updates requested through the flags.
            DBdataTran = DBdata.BeginTransaction
            ' New Integer starts at 0, which counts as failure until the call below returns a
            ' positive key.
            Dim RealChiaveRiga As New Integer
            RealChiaveRiga = InserisciRigaAllestimento(DBdata, DBdataTran, ChiaveAllestimento, NumeroAllestimento, DataAllestimento, Intestatario, ClienteFatturazione, DataConsegnaRichiesta, CausaleVendita, Magazzino, Valuta, TipoProdotto, TipoRiga, CodiceProdotto, UnitaMisura, Quantita, Prezzo, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, Riferimenti, DataRiferimenti, ChiavePadre, CodiceIva, ChiaveOrdineVendita, ChiaveRigaOrdineVendita, Promozione, DistintaBase, Coupon, Omaggio, AggiornaTestataAllestimento, AggiornaAvanzamentoTestataOrdine, DescProdotto, TipoConfezione, aggFlagStampato, KKit, Commessa, UMVendita, QuantitaVendita, PrezzoVendita)
            ' A result of 0 or less is treated as failure. The exception sends control to the
            ' Catch block, so nothing is committed and the caller receives -1.
            If RealChiaveRiga <= 0 Then Throw New Exception("er_InserisciRigaAllestimento")
            DBdataTran.Commit()
            DBdata.Close()
            InserisciRigaAllestimento = RealChiaveRiga
        Catch ex As Exception
            ' DBdataTran is still Nothing if Open or BeginTransaction failed, so a rollback is
            ' only tried once a transaction exists.
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            InserisciRigaAllestimento = -1
        Finally
            ' Closes the connection on every failure path, once any rollback has run.
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function


#End Region

#End Region

End Class
