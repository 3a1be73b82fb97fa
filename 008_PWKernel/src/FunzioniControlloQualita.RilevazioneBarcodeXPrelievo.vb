' Reads, inserts and deletes barcode pick readings stored in table dt_lotti_prel_ril, each tying a
' label, a lot, a product and a picked quantity to a destination row identified by a type code
' plus a key. The list lookups come in three overloads: one opens its own connection from
' Login.DBAziendaString, one takes an open connection, and both delegate to the overload that also
' takes an optional transaction, which builds the query and maps each row through
' RiempiStrutturaRilevazioneBarcodeXPrelievo. The insert and delete wrappers open a connection,
' begin a transaction, call the transactional overload and commit only when it reports success,
' rolling back otherwise. Inserting a reading subtracts its quantity from the label's available
' quantity, and deleting adds it back, in the same transaction as the row change. Errors are
' logged through Utility.LogRecord and surface as Nothing, -1 or False instead of being thrown.
Imports System.Data.Odbc

Partial Public Class FunzioniControlloQualita

#Region "Rilevazione barcode x prelievo"

    ''' <summary>
    ''' Returns the reading whose CHIAVE equals Chiave. When no row matches, it returns the freshly
    ''' constructed instance instead of Nothing, so callers test its Chiave (the delete overload
    ''' requires it to be above zero); Nothing is returned only when the query itself fails.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievo(ByRef DBdata As OdbcConnection,
                                                   ByRef DBdataTran As OdbcTransaction,
                                                   ByVal Chiave As Integer) As RilevazioneBarcodeXPrelievo
        Try
            Dim Rilevazione As New RilevazioneBarcodeXPrelievo

            Dim Query As String = "SELECT * FROM dt_lotti_prel_ril WHERE CHIAVE=" & Chiave
            Dim DBCommand As OdbcCommand = Nothing
            ' ADO.NET requires a command on a connection with a pending local transaction to carry
            ' that transaction, so the transaction is attached whenever one is supplied; with
            ' Nothing the command runs on the connection alone.
            If (DBdataTran Is Nothing) Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBTabella As DataTable = New DataTable()
            DBAdapter.Fill(DBTabella)

            ' CHIAVE is expected to identify one row; if several matched, the last one read would
            ' be the one returned.
            For Each rigaTabella As DataRow In DBTabella.Rows
                Rilevazione = RiempiStrutturaRilevazioneBarcodeXPrelievo(rigaTabella)
            Next

            Return Rilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection and queries without a transaction, so the result only reflects
    ''' committed data visible to a new session.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievoDaChiaveDestinazione(ByVal TipoDestinazione As TipoDestinazionePrelievo,
                                                                            ByVal ChiaveDestinazione As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim dbDataTran As OdbcTransaction = Nothing
            Dim tbRilevazione As ArrayList

            tbRilevazione = RecuperaRilevazioneBarcodeXPrelievoDaChiaveDestinazione(DBdata, dbDataTran, TipoDestinazione, ChiaveDestinazione)

            DBdata.Close()

            Return tbRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's already open connection and passes Nothing as the transaction, so this
    ''' must not be used on a connection that has a pending transaction.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievoDaChiaveDestinazione(ByRef DBdata As OdbcConnection,
                                                                            ByVal TipoDestinazione As TipoDestinazionePrelievo,
                                                                            ByVal ChiaveDestinazione As Integer) As ArrayList
        Try
            Dim dbDataTran As OdbcTransaction = Nothing
            Dim tbRilevazione As ArrayList

            tbRilevazione = RecuperaRilevazioneBarcodeXPrelievoDaChiaveDestinazione(DBdata, dbDataTran, TipoDestinazione, ChiaveDestinazione)

            Return tbRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every reading attached to one destination row, filtered by destination key and by
    ''' the type code matching TipoDestinazione. An empty ArrayList means no readings; Nothing means
    ''' the query failed.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievoDaChiaveDestinazione(ByRef DBdata As OdbcConnection,
                                                                            ByRef DBdataTran As OdbcTransaction,
                                                                            ByVal TipoDestinazione As TipoDestinazionePrelievo,
                                                                            ByVal ChiaveDestinazione As Integer) As ArrayList
        Try
            Dim arrayRilevazione As New ArrayList

            Dim Query As String = "SELECT * FROM dt_lotti_prel_ril WHERE CHIAVEDESTINAZIONE=" & ChiaveDestinazione
            ' Maps the enum to the short code stored in TIPODESTINAZIONE, for example
            ' RigaDDTTrasportoInTransito becomes 'TT'. These codes must stay identical to the ones
            ' written by the insert overload and used by the suspended-readings query. A value
            ' with no matching Case adds no type filter, so readings of every type sharing that
            ' destination key would be returned.
            Select Case TipoDestinazione
                Case TipoDestinazionePrelievo.RigaDDTVenditaInTransito
                    Query &= " AND TIPODESTINAZIONE='DT'"
                Case TipoDestinazionePrelievo.RigaDDTVendita
                    Query &= " AND TIPODESTINAZIONE='D'"
                Case TipoDestinazionePrelievo.RigaAllestimento
                    Query &= " AND TIPODESTINAZIONE='A'"
                Case TipoDestinazionePrelievo.RigaFatturaVendita
                    Query &= " AND TIPODESTINAZIONE='F'"
                Case TipoDestinazionePrelievo.RigaDaMovimento
                    Query &= " AND TIPODESTINAZIONE='M'"
                Case TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
                    Query &= " AND TIPODESTINAZIONE='TT'"
                Case TipoDestinazionePrelievo.RigaDDTTrasporto
                    Query &= " AND TIPODESTINAZIONE='T'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                    Query &= " AND TIPODESTINAZIONE='IT'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
                    Query &= " AND TIPODESTINAZIONE='IP'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                    Query &= " AND TIPODESTINAZIONE='II'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdCarico
                    Query &= " AND TIPODESTINAZIONE='IC'"
                Case TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
                    Query &= " AND TIPODESTINAZIONE='PM'"
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
                    Query &= " AND TIPODESTINAZIONE='SC'"
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
                    Query &= " AND TIPODESTINAZIONE='ST'"
                Case TipoDestinazionePrelievo.PrelievoDaTerzista
                    Query &= " AND TIPODESTINAZIONE='P'"
                Case TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
                    Query &= " AND TIPODESTINAZIONE='PT'"
            End Select
            Dim DBCommand As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBTabella As DataTable = New DataTable()
            DBAdapter.Fill(DBTabella)

            ' Each row becomes one RilevazioneBarcodeXPrelievo through the shared row mapper,
            ' keeping the read paths consistent with RecuperaRilevazioneBarcodeXPrelievo.
            For Each rigaTabella As DataRow In DBTabella.Rows
                arrayRilevazione.Add(RiempiStrutturaRilevazioneBarcodeXPrelievo(rigaTabella))
            Next

            Return arrayRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same connection handling as the destination lookup, but only for suspended readings owned by
    ''' the current session.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievoSospeseDaChiaveDestinazione(ByVal TipoDestinazione As TipoDestinazionePrelievo,
                                                                            ByVal ChiaveDestinazione As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim dbDataTran As OdbcTransaction = Nothing
            Dim tbRilevazione As ArrayList

            tbRilevazione = RecuperaRilevazioneBarcodeXPrelievoSospeseDaChiaveDestinazione(DBdata, dbDataTran, TipoDestinazione, ChiaveDestinazione)

            DBdata.Close()

            Return tbRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's open connection with no transaction, delegating to the full overload.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievoSospeseDaChiaveDestinazione(ByRef DBdata As OdbcConnection,
                                                                            ByVal TipoDestinazione As TipoDestinazionePrelievo,
                                                                            ByVal ChiaveDestinazione As Integer) As ArrayList
        Try
            Dim dbDataTran As OdbcTransaction = Nothing
            Dim tbRilevazione As ArrayList

            tbRilevazione = RecuperaRilevazioneBarcodeXPrelievoSospeseDaChiaveDestinazione(DBdata, dbDataTran, TipoDestinazione, ChiaveDestinazione)

            Return tbRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Narrows the destination lookup to rows in state 'S' whose USERINUSE matches the current
    ''' Login.SessionID.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievoSospeseDaChiaveDestinazione(ByRef DBdata As OdbcConnection,
                                                                            ByRef DBdataTran As OdbcTransaction,
                                                                            ByVal TipoDestinazione As TipoDestinazionePrelievo,
                                                                            ByVal ChiaveDestinazione As Integer) As ArrayList
        Try
            Dim arrayRilevazione As New ArrayList

            Dim Query As String = "SELECT * FROM dt_lotti_prel_ril WHERE CHIAVEDESTINAZIONE=" & ChiaveDestinazione
            Select Case TipoDestinazione
                Case TipoDestinazionePrelievo.RigaDDTVenditaInTransito
                    Query &= " AND TIPODESTINAZIONE='DT'"
                Case TipoDestinazionePrelievo.RigaDDTVendita
                    Query &= " AND TIPODESTINAZIONE='D'"
                Case TipoDestinazionePrelievo.RigaAllestimento
                    Query &= " AND TIPODESTINAZIONE='A'"
                Case TipoDestinazionePrelievo.RigaFatturaVendita
                    Query &= " AND TIPODESTINAZIONE='F'"
                Case TipoDestinazionePrelievo.RigaDaMovimento
                    Query &= " AND TIPODESTINAZIONE='M'"
                Case TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
                    Query &= " AND TIPODESTINAZIONE='TT'"
                Case TipoDestinazionePrelievo.RigaDDTTrasporto
                    Query &= " AND TIPODESTINAZIONE='T'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                    Query &= " AND TIPODESTINAZIONE='IT'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
                    Query &= " AND TIPODESTINAZIONE='IP'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                    Query &= " AND TIPODESTINAZIONE='II'"
                Case TipoDestinazionePrelievo.DistintaOrdineProdCarico
                    Query &= " AND TIPODESTINAZIONE='IC'"
                Case TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
                    Query &= " AND TIPODESTINAZIONE='PM'"
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
                    Query &= " AND TIPODESTINAZIONE='SC'"
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
                    Query &= " AND TIPODESTINAZIONE='ST'"
                Case TipoDestinazionePrelievo.PrelievoDaTerzista
                    Query &= " AND TIPODESTINAZIONE='P'"
                Case TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
                    Query &= " AND TIPODESTINAZIONE='PT'"
            End Select
            ' 'S' is the state every reading receives at insert, and the delete path sets STATO to
            ' empty when it relinks readings to a rebuilt pick, so this selects readings not yet
            ' moved out of that initial state.
            Query &= " AND STATO='S'"
            ' ODBC binds '?' placeholders by position and ignores parameter names, so the single
            ' parameter added below fills this slot.
            Query &= " AND USERINUSE=?"
            Dim DBCommand As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            ' Concatenating with an empty string turns a Nothing session id into an empty string,
            ' so the parameter always carries a value.
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBTabella As DataTable = New DataTable()
            DBAdapter.Fill(DBTabella)

            For Each rigaTabella As DataRow In DBTabella.Rows
                arrayRilevazione.Add(RiempiStrutturaRilevazioneBarcodeXPrelievo(rigaTabella))
            Next

            Return arrayRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a dedicated connection to list all readings linked to one pick through CHIAVEPRELIEVO.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievoDaChiavePrelievo(ByVal ChiavePrelievo As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim dbDataTran As OdbcTransaction = Nothing
            Dim tbRilevazione As ArrayList

            tbRilevazione = RecuperaRilevazioneBarcodeXPrelievoDaChiavePrelievo(DBdata, dbDataTran, ChiavePrelievo)

            DBdata.Close()

            Return tbRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's open connection without a transaction, delegating to the full overload.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievoDaChiavePrelievo(ByRef DBdata As OdbcConnection,
                                                                        ByVal ChiavePrelievo As Integer) As ArrayList
        Try
            Dim dbDataTran As OdbcTransaction = Nothing
            Dim tbRilevazione As ArrayList

            tbRilevazione = RecuperaRilevazioneBarcodeXPrelievoDaChiavePrelievo(DBdata, dbDataTran, ChiavePrelievo)

            Return tbRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns readings whose CHIAVEPRELIEVO equals the given pick key. New readings are inserted
    ''' with CHIAVEPRELIEVO 0, so a reading appears here only after that column is set, as the
    ''' delete overload does when it rebuilds a pick.
    ''' </summary>
    Public Function RecuperaRilevazioneBarcodeXPrelievoDaChiavePrelievo(ByRef DBdata As OdbcConnection,
                                                                        ByRef DBdataTran As OdbcTransaction,
                                                                        ByVal ChiavePrelievo As Integer) As ArrayList
        Try
            Dim arrayRilevazione As New ArrayList

            Dim Query As String = "SELECT * FROM dt_lotti_prel_ril WHERE CHIAVEPRELIEVO=" & ChiavePrelievo
            Dim DBCommand As OdbcCommand = Nothing
            If (DBdataTran Is Nothing) Then
                DBCommand = New OdbcCommand(Query, DBdata)
            Else
                DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            End If
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim DBTabella As DataTable = New DataTable()
            DBAdapter.Fill(DBTabella)

            For Each rigaTabella As DataRow In DBTabella.Rows
                arrayRilevazione.Add(RiempiStrutturaRilevazioneBarcodeXPrelievo(rigaTabella))
            Next

            Return arrayRilevazione
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper: opens a connection, begins a transaction and commits only when the
    ''' inner insert returns a positive key, so the new row and the label quantity change are kept
    ''' or discarded together. Returns the new key, or -1 on any failure.
    ''' </summary>
    Public Function InserisciRilevazioneBarcodeXPrelievo(ByVal TipoDestinazione As TipoDestinazionePrelievo,
                                                        ByVal ChiaveDestinazione As Integer,
                                                        ByVal ChiaveEtichetta As Integer,
                                                        ByVal ChiaveLotto As Integer,
                                                        ByVal CodiceProdotto As String,
                                                        ByVal QuantitaPrelevata As Decimal) As Integer
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            Dim chiave As Integer = InserisciRilevazioneBarcodeXPrelievo(DBdata, DBdataTran, TipoDestinazione, ChiaveDestinazione, ChiaveEtichetta, ChiaveLotto, CodiceProdotto, QuantitaPrelevata)
            ' The inner overload reports failure as -1, so any non-positive key is turned into an
            ' exception to reach the rollback.
            If chiave <= 0 Then Throw New Exception("er_InserisciRilevazioneBarcodeXPrelievo")

            DBdataTran.Commit()
            DBdata.Close()
            Return chiave
        Catch ex As Exception
            ' DBdataTran stays Nothing if the connection failed to open or the transaction failed
            ' to start, in which case there is nothing to roll back.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            ' Runs on both the success and failure paths; the connection is closed here when the
            ' catch branch left it open.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts one reading in state 'S' and lowers the label's available quantity, both on the
    ''' caller's connection and transaction. Returns the new key, or -1 on any failure; rollback is
    ''' left to the caller.
    ''' </summary>
    Public Function InserisciRilevazioneBarcodeXPrelievo(ByRef DBdata As OdbcConnection,
                                                        ByRef DBdataTran As OdbcTransaction,
                                                        ByVal TipoDestinazione As TipoDestinazionePrelievo,
                                                        ByVal ChiaveDestinazione As Integer,
                                                        ByVal ChiaveEtichetta As Integer,
                                                        ByVal ChiaveLotto As Integer,
                                                        ByVal CodiceProdotto As String,
                                                        ByVal QuantitaPrelevata As Decimal) As Integer
        Try
            ' Starting value used when the table is empty.
            Dim Chiave As Integer = 1

            Dim Query As String = "SELECT MAX(CHIAVE) FROM dt_lotti_prel_ril"
            Dim DBCommand As New OdbcCommand(Query, DBdata, DBdataTran)
            ' The new key is the current maximum plus one. Concatenating with an empty string
            ' turns the DBNull returned by MAX on an empty table into an empty string, so the
            ' default of 1 stays; with a maximum of 41 the text is "41" and Chiave becomes 42.
            Dim maxChiave As String = DBCommand.ExecuteScalar & ""
            If maxChiave <> "" Then
                Chiave = Integer.Parse(maxChiave) + 1
            End If

            ' Fixed values are written inline: INUSE 0, PRGINUSE empty, PWDATA the server
            ' timestamp, STATO 'S' and CHIAVEPRELIEVO 0. The five '?' placeholders stand in order
            ' for USERINUSE, PWUTENTE, PWPROGRAMMA, DITTA and CODICEPRODOTTO.
            Query = "INSERT INTO dt_lotti_prel_ril(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            Query &= "CHIAVE,TIPODESTINAZIONE,CHIAVEDESTINAZIONE,CHIAVEETICHETTA,CHIAVELOTTOPRELIEVO,CODICEPRODOTTO,QUANTITAPRELEVATA,CHIAVEPRELIEVO)"
            Query &= " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'S',"
            Query &= Chiave & ","
            ' The same type codes as in the lookup queries. If no Case matched, nothing would be
            ' appended for TIPODESTINAZIONE, the value list would be one short of the column list,
            ' and the insert would fail and return -1.
            Select Case TipoDestinazione
                Case TipoDestinazionePrelievo.RigaDDTVenditaInTransito
                    Query &= "'DT',"
                Case TipoDestinazionePrelievo.RigaDDTVendita
                    Query &= "'D',"
                Case TipoDestinazionePrelievo.RigaAllestimento
                    Query &= "'A',"
                Case TipoDestinazionePrelievo.RigaFatturaVendita
                    Query &= "'F',"
                Case TipoDestinazionePrelievo.RigaDaMovimento
                    Query &= "'M',"
                Case TipoDestinazionePrelievo.RigaDDTTrasportoInTransito
                    Query &= "'TT',"
                Case TipoDestinazionePrelievo.RigaDDTTrasporto
                    Query &= "'T',"
                Case TipoDestinazionePrelievo.DistintaOrdineProdTrasferimento
                    Query &= "'IT',"
                Case TipoDestinazionePrelievo.DistintaOrdineProdPrelievo
                    Query &= "'IP',"
                Case TipoDestinazionePrelievo.DistintaOrdineProdImpegno
                    Query &= "'II',"
                Case TipoDestinazionePrelievo.DistintaOrdineProdCarico
                    Query &= "'IC',"
                Case TipoDestinazionePrelievo.OrdineProduzioneMovimentazione
                    Query &= "'PM',"
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzista
                    Query &= "'SC',"
                Case TipoDestinazionePrelievo.ScaricoComponentiImpiegatiDaTerzistaInTransito
                    Query &= "'ST',"
                Case TipoDestinazionePrelievo.PrelievoDaTerzista
                    Query &= "'P',"
                Case TipoDestinazionePrelievo.PrelievoDaTerzistaInTransito
                    Query &= "'PT',"
            End Select
            Query &= ChiaveDestinazione & ","
            Query &= ChiaveEtichetta & ","
            Query &= ChiaveLotto & ","
            ' Placeholder for CODICEPRODOTTO, the fifth positional parameter below.
            Query &= "?,"
            ' The quantity is rounded to six decimals with Math.Round's default to-even rule, then
            ' formatted with the current culture; any comma decimal separator becomes a dot for
            ' the SQL text. For example, 12.3456789 rounds to 12.345679 and, under a comma
            ' culture, "12,345679" becomes "12.345679".
            Query &= Math.Round(QuantitaPrelevata, 6).ToString().Replace(",", ".") & ","
            Query &= "0)"
            DBCommand = New OdbcCommand(Query, DBdata, DBdataTran)
            ' Parameters must be added in the same order as the '?' placeholders, because ODBC
            ' binds them by position and not by these names.
            DBCommand.Parameters.AddWithValue("@USERINUSE", Login.SessionID & "")
            DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
            DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            DBCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            DBCommand.Parameters.AddWithValue("@CODICEPRODOTTO", CodiceProdotto & "")
            Dim Righe As Integer = DBCommand.ExecuteNonQuery
            ' Exactly one row must be inserted; any other count aborts so the caller rolls back.
            If Righe <> 1 Then Throw New Exception("er_InserisciPrelievoConBarCode")

            Dim fe As New FunzioniEtichette(Login)
            ' The picked quantity is passed negated to lower the label's available quantity, for
            ' example 5 picked is passed as -5. This runs on the same transaction, so a failure
            ' here also discards the inserted row when the caller rolls back.
            Dim okAggiorna As Boolean = fe.AggiornaQuantitaDisponibileEtichetta(DBdata, DBdataTran, ChiaveEtichetta, -1 * QuantitaPrelevata)
            If Not okAggiorna Then Throw New Exception("er_AggiornaQuantitaDisponibileEtichetta")

            Return Chiave
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Transactional wrapper for deleting a reading. DBdata carries the transaction used for every
    ''' write, while a second connection on the same connection string is opened and handed to the
    ''' inner overload for the pick delete and insert calls it makes. Returns True only after a
    ''' successful commit.
    ''' </summary>
    Public Function EliminaRilevazioneBarcodeXPrelievo(ByVal ChiaveRilevazione As Integer,
                                                    ByVal NonEliminarePrelievo As Boolean) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Dim dbDataRead As New OdbcConnection

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            DBdataTran = DBdata.BeginTransaction()

            dbDataRead.ConnectionString = Login.DBAziendaString
            dbDataRead.Open()

            Dim okElimina As Boolean = EliminaRilevazioneBarcodeXPrelievo(dbDataRead, DBdata, DBdataTran, ChiaveRilevazione, NonEliminarePrelievo)
            If Not okElimina Then Throw New Exception("er_EliminaRilevazioneBarcodeXPrelievo")

            DBdataTran.Commit()
            DBdata.Close()
            dbDataRead.Close()

            Return True
        Catch ex As Exception
            ' Rolls back the reading delete, the label quantity restore and any pick rebuild
            ' together.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Both connections are closed here when the success path did not reach its own Close
            ' calls.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
            If dbDataRead.State <> ConnectionState.Closed Then
                dbDataRead.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Deletes one reading, restoring its quantity to the label. When the reading has an empty
    ''' state, is linked to a pick and NonEliminarePrelievo is False, it also deletes that pick and
    ''' re-creates one for the quantity that remains. Returns False on any failure, leaving rollback
    ''' to the caller.
    ''' </summary>
    Public Function EliminaRilevazioneBarcodeXPrelievo(ByRef dbDataRead As OdbcConnection,
                                                    ByRef DBdata As OdbcConnection,
                                                    ByRef DBdataTran As OdbcTransaction,
                                                    ByVal ChiaveRilevazione As Integer,
                                                    ByVal NonEliminarePrelievo As Boolean) As Boolean
        Try
            ' The lookup runs on the caller's transaction, so it sees uncommitted changes made
            ' earlier in the same transaction.
            Dim rilevazione As RilevazioneBarcodeXPrelievo = RecuperaRilevazioneBarcodeXPrelievo(DBdata, DBdataTran, ChiaveRilevazione)
            ' A missing row yields Chiave not above zero; a Nothing result from a failed lookup
            ' makes this access throw, and the catch turns either case into False.
            If rilevazione.Chiave <= 0 Then Throw New Exception("er_RecuperaPrelievoConBarcode")

            ' The pick rebuild runs only when all three conditions hold; readings still in state
            ' 'S', readings without a pick, or a caller asking to keep the pick skip straight to
            ' the label restore and row delete.
            If rilevazione.Stato = "" AndAlso rilevazione.ChiavePrelievo > 0 AndAlso Not NonEliminarePrelievo Then
                Dim fo As New FunzioniControlloQualita(Login)
                ' The original pick is loaded before it is deleted so its destination, lot,
                ' product, warehouse and origin can be copied into the replacement pick.
                Dim prelievoOrigine As Prelievo = fo.RecuperaPrelievo(DBdata, DBdataTran, rilevazione.ChiavePrelievo)
                If prelievoOrigine.Chiave <= 0 Then Throw New Exception("er_RecuperaPrelievo")

                If Not EliminaPrelievo(dbDataRead, DBdata, DBdataTran, rilevazione.ChiavePrelievo, False) Then Throw New Exception("er_EliminaPrelievo")

                ' The remaining quantity is what the pick held minus this reading: a pick of 10
                ' with a reading of 4 leaves 6 and is re-created for 6, while a reading of 10
                ' leaves 0 and no replacement pick is made.
                Dim quantitaRimanente As Decimal = prelievoOrigine.Quantita - rilevazione.QuantitaPrelevata
                If quantitaRimanente > 0 Then
                    ' The replacement copies the original pick's fields but takes the remaining
                    ' quantity and today's date as an integer in yyyyMMdd form.
                    Dim chiavePrelievo As Integer = InserisciPrelievo(dbDataRead, DBdata, DBdataTran, prelievoOrigine.TipoDestinazionePrelievo,
                                                                      prelievoOrigine.ChiaveDestinazione, False, prelievoOrigine.ChiaveLottoPrelievo,
                                                                      prelievoOrigine.CodiceProdotto, quantitaRimanente, Integer.Parse(Date.Now.ToString("yyyyMMdd")), prelievoOrigine.Magazzino, prelievoOrigine.ChiavePrelievoOrigine, 0, 0)
                    If chiavePrelievo <= 0 Then Throw New Exception("er_InserisciPrelievo")

                    ' Every reading that pointed to the deleted pick is moved to the new pick and
                    ' its state set to empty, which takes it out of the suspended 'S' query. The
                    ' reading being deleted also matches this WHERE clause and is updated just
                    ' before its own row is removed below.
                    Dim Query As String = "UPDATE dt_lotti_prel_ril"
                    Query &= " SET PWDATA=CURRENT_TIMESTAMP,"
                    Query &= " PWUTENTE=?,"
                    Query &= " PWPROGRAMMA=?,"
                    Query &= " CHIAVEPRELIEVO=" & chiavePrelievo & ","
                    Query &= " STATO=''"
                    Query &= " WHERE CHIAVEPRELIEVO=" & prelievoOrigine.Chiave
                    Dim DBCommand As New OdbcCommand(Query, DBdata, DBdataTran)
                    DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
                    DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
                    Dim Righe As Integer = DBCommand.ExecuteNonQuery
                End If
            End If

            Dim fe As New FunzioniEtichette(Login)
            ' Adds the reading's quantity back to the label, reversing the subtraction made at
            ' insert, on the same transaction.
            If Not fe.AggiornaQuantitaDisponibileEtichetta(DBdata, DBdataTran, rilevazione.ChiaveEtichetta, rilevazione.QuantitaPrelevata) Then Throw New Exception("er_AggiornaQuantitaDisponibileEtichetta")

            Dim campoWhere As New Specialized.StringCollection
            ' DeleteRecord receives the WHERE conditions as a collection; here the only condition
            ' is the reading's key.
            campoWhere.Add("CHIAVE=" & ChiaveRilevazione)
            ' Exactly one row must be deleted; any other count raises an exception whose message
            ' carries the reading key, so the caller rolls everything back.
            If Utility.DeleteRecord(DBdata, DBdataTran, "dt_lotti_prel_ril", campoWhere, True) <> 1 Then Throw New Exception("er_DeleteRecord_" & ChiaveRilevazione)

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

#End Region

End Class
