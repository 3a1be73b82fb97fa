' Reads, inserts and deletes loan rate rows (dt_finan_rows) and deletes loan headers
' (dt_finan_head) over ODBC, always limited to rows whose DITTA is null, empty or the current
' Login.Azienda. Most operations come as up to three overloads. The outer one opens its own
' connection from Login.DBAziendaString, and for inserts and updates it also owns a transaction.
' The middle one reuses a caller's connection without a transaction. The innermost one takes both
' a connection and a transaction and builds the SQL by string concatenation. Every row read passes
' through RiempiStrutturaRigaFinanziamento. Failures are logged with Utility.LogRecord and
' reported as Nothing, False or -1 instead of being rethrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniAnagraficheCoge

#Region "Oggetti Tabelle Database"

#End Region

#Region "Funzioni Finanziamenti"

    ''' <summary>
    ''' Deletes a loan by first removing its rate rows through EliminaRigheFinanziamento and then
    ''' its header row, both on the caller's connection and transaction. It opens no transaction and
    ''' rolls nothing back itself, so on a False result the caller must roll back to undo a rate
    ''' deletion that already ran.
    ''' </summary>
    Public Function EliminaFinanziamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As Boolean

        Try

            ' Prima di eliminare il Finanziamento eliminiamo tutte le righe di Finanziamento presenti
            If Not EliminaRigheFinanziamento(DBData, DBDataTran, Chiave) Then
                ' Throwing here sends control to the Catch, which logs the key and returns False,
                ' so the header is never touched when the rate rows could not be removed.
                Throw New Exception("er_EliminaRigheFinanziamento_" & Chiave)
            End If

            ' ------------------------------------------------------------------------------------
            ' Eliminazione Fisica del Finanziamento
            ' ------------------------------------------------------------------------------------

            Dim Condizioni As New Collections.Specialized.StringCollection

            ' A header counts as this company's when DITTA is null, empty or equal to
            ' Login.Azienda, the same scope used by every query in this file.
            Condizioni.Add("(DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')")
            Condizioni.Add("(STATO IS NULL OR STATO = '')")
            Condizioni.Add("CHIAVE = " & Chiave)

            ' Exactly one deleted row is required. Zero, for example when the key is missing,
            ' STATO is not empty or the row belongs to another company, is a failure, and so is
            ' more than one.
            If Utility.DeleteRecord(DBData, DBDataTran, "dt_finan_head", Condizioni, True) <> 1 Then
                Throw New Exception("er_Utility.DeleteRecord dt_finan_head " & Chiave)
            End If

            Return True

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds a RigaFinanziamento from RigheDati.Current, so the caller must already have called
    ''' MoveNext and the enumerator must sit on a row that has all these columns. Any read or
    ''' conversion failure is logged and gives Nothing, which list callers add as a Nothing entry.
    ''' </summary>
    Private Function RiempiStrutturaRigaFinanziamento(ByVal RigheDati As IEnumerator) As RigaFinanziamento

        Try

            RiempiStrutturaRigaFinanziamento = New RigaFinanziamento
            With RiempiStrutturaRigaFinanziamento

                .Stato = RigheDati.Current("STATO")
                .Chiave = RigheDati.Current("CHIAVE")
                .KFinan = RigheDati.Current("KFINAN")
                .NumFinan = RigheDati.Current("NUMFINAN")
                .DataFinan = RigheDati.Current("DATAFINAN")
                .Conto = RigheDati.Current("CONTO")
                .DataScad = RigheDati.Current("DATASCAD")
                .Valuta = RigheDati.Current("VALUTA")
                .Cambio = RigheDati.Current("CAMBIO")
                .ImportoTot = RigheDati.Current("IMPORTOTOT")
                .ImportoTotVa = RigheDati.Current("IMPORTOTOTVA")
                .TotInteressi = RigheDati.Current("TOTINTERESSI")
                ' The PERCINTER column feeds PercInteressi and TOTINTERESSI feeds TotInteressi,
                ' matching the columns InserisciRigaFinanziamento writes PercInter and ValInter
                ' into.
                .PercInteressi = RigheDati.Current("PERCINTER")
                .DataPag = RigheDati.Current("DATAPAG")
                .Saldato = RigheDati.Current("SALDATO")
                .TotalePag = RigheDati.Current("TOTALEPAG")
                .TotalePagVa = RigheDati.Current("TOTALEPAGVA")

            End With

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens a dedicated connection without a transaction for a one-off lookup. The Finally closes
    ''' it even when the lookup or Open throws.
    ''' </summary>
    Public Function RecuperaRigaFinanziamento(ByVal Chiave As Integer) As RigaFinanziamento

        Dim DBData As OdbcConnection = New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The result is stored in the function name instead of being returned straight away,
            ' so the explicit Close still runs before the function exits.
            RecuperaRigaFinanziamento = RecuperaRigaFinanziamento(DBData, Chiave)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Passing Nothing as the transaction makes the inner overload build its command without
    ''' enlisting it in a transaction.
    ''' </summary>
    Public Function RecuperaRigaFinanziamento(ByRef DBData As OdbcConnection, ByVal Chiave As Integer) As RigaFinanziamento

        Try

            Return RecuperaRigaFinanziamento(DBData, Nothing, Chiave)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up one rate row by its own CHIAVE, not by the loan key KFINAN. Only rows with a null
    ''' or empty STATO inside the company scope are returned.
    ''' </summary>
    Public Function RecuperaRigaFinanziamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As RigaFinanziamento

        Try

            Dim Dati As New DataTable
            Dim DataAdapter As OdbcDataAdapter
            Dim RigheDati As IEnumerator
            Dim Comando As String
            Dim Coamndo As OdbcCommand = Nothing

            Comando = "SELECT * FROM dt_finan_rows" _
                         & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" _
                         & " AND (STATO IS NULL OR STATO = '')" _
                         & " AND CHIAVE = " & Chiave

            ' When the caller has a transaction open on DBData, the command must be bound to it,
            ' because ADO.NET refuses to run a command on a connection with a pending local
            ' transaction unless the command is given that transaction.
            If DBDataTran Is Nothing Then
                Coamndo = New OdbcCommand(Comando, DBData)
            Else
                Coamndo = New OdbcCommand(Comando, DBData, DBDataTran)
            End If

            DataAdapter = New OdbcDataAdapter(Coamndo)

            DataAdapter.Fill(Dati)
            RigheDati = Dati.Rows.GetEnumerator
            ' Starting from Nothing means no matching row returns Nothing. If several rows share
            ' the key, the loop overwrites the result each time, so the last row read wins.
            RecuperaRigaFinanziamento = Nothing
            While RigheDati.MoveNext
                RecuperaRigaFinanziamento = RiempiStrutturaRigaFinanziamento(RigheDati)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Connection-owning entry point for listing a loan's rates. It returns Nothing on any error,
    ''' including a failed Open.
    ''' </summary>
    Public Function RecuperaListaRateDaFinanziamento(ByVal ChiaveFinanziamento As Integer,
                                                     ByVal FiltraStato As Boolean,
                                                     ByVal FiltraSaldato As Boolean,
                                                     ByVal Saldato As Boolean) As ArrayList

        Dim DBData As OdbcConnection = New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaListaRateDaFinanziamento = RecuperaListaRateDaFinanziamento(DBData, ChiaveFinanziamento, FiltraStato, FiltraSaldato, Saldato)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function


    Public Function RecuperaListaRateDaFinanziamento(ByRef DBData As OdbcConnection,
                                                     ByVal ChiaveFinanziamento As Integer,
                                                     ByVal FiltraStato As Boolean,
                                                     ByVal FiltraSaldato As Boolean,
                                                     ByVal Saldato As Boolean) As ArrayList

        Try

            Return RecuperaListaRateDaFinanziamento(DBData, Nothing, ChiaveFinanziamento, FiltraStato, FiltraSaldato, Saldato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the rate rows of loan ChiaveFinanziamento. FiltraStato keeps only rows with a null or
    ''' empty STATO. FiltraSaldato keeps only rows whose SALDATO equals the converted Saldato flag.
    ''' For example, FiltraSaldato True with Saldato False returns just the rows stored with the
    ''' integer for False.
    ''' </summary>
    Public Function RecuperaListaRateDaFinanziamento(ByRef DBData As OdbcConnection,
                                                     ByRef DBDataTran As OdbcTransaction,
                                                     ByVal ChiaveFinanziamento As Integer,
                                                     ByVal FiltraStato As Boolean,
                                                     ByVal FiltraSaldato As Boolean,
                                                     ByVal Saldato As Boolean) As ArrayList

        Try

            Dim Dati As New DataTable
            Dim DataAdapter As OdbcDataAdapter
            Dim RigheDati As IEnumerator
            Dim ListaRighe As ArrayList
            Dim Comando As String
            Dim Coamndo As OdbcCommand = Nothing

            Comando = "SELECT * FROM dt_finan_rows" _
                         & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "') "

            ' The previous fragment ends in a space, and so does this one, which keeps the
            ' concatenated "AND" clauses separated whether or not this filter is added.
            If FiltraStato Then Comando = Comando & "AND (STATO IS NULL OR STATO = '') "

            Comando = Comando & "AND KFINAN = " & ChiaveFinanziamento

            ' Saldato is ignored unless FiltraSaldato is True, and Utility.Convert_BooleanToInt
            ' turns it into the numeric literal compared with SALDATO.
            If FiltraSaldato Then Comando = Comando & " AND SALDATO = " & Utility.Convert_BooleanToInt(Saldato)

            ' Sorting by due date and then by key gives a stable order, so rates sharing a
            ' DATASCAD come back in key order.
            Comando = Comando & " ORDER BY DATASCAD, CHIAVE"

            If DBDataTran Is Nothing Then
                Coamndo = New OdbcCommand(Comando, DBData)
            Else
                Coamndo = New OdbcCommand(Comando, DBData, DBDataTran)
            End If

            DataAdapter = New OdbcDataAdapter(Coamndo)

            DataAdapter.Fill(Dati)
            RigheDati = Dati.Rows.GetEnumerator
            ListaRighe = New ArrayList
            While RigheDati.MoveNext
                ListaRighe.Add(RiempiStrutturaRigaFinanziamento(RigheDati))
            End While

            ' A loan with no matching rows yields an empty list, not Nothing. Callers can
            ' therefore tell "no rates" from an error, which returns Nothing.
            Return ListaRighe

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Connection-owning entry point for fetching the rate row with the latest due date.
    ''' </summary>
    Public Function RecuperaUltimaScadenzaFinanziamento(ByVal ChiaveFinanziamento As Integer,
                                                        ByVal FiltraStato As Boolean) As RigaFinanziamento

        Dim DBData As OdbcConnection = New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaUltimaScadenzaFinanziamento = RecuperaUltimaScadenzaFinanziamento(DBData, ChiaveFinanziamento, FiltraStato)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function RecuperaUltimaScadenzaFinanziamento(ByRef DBData As OdbcConnection,
                                                        ByVal ChiaveFinanziamento As Integer,
                                                        ByVal FiltraStato As Boolean) As RigaFinanziamento

        Try

            Return RecuperaUltimaScadenzaFinanziamento(DBData, Nothing, ChiaveFinanziamento, FiltraStato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the whole rate row with the greatest DATASCAD for the loan, or Nothing when there is
    ''' none or on error. FiltraStato adds the same STATO filter as the list query.
    ''' </summary>
    Public Function RecuperaUltimaScadenzaFinanziamento(ByRef DBData As OdbcConnection,
                                                        ByRef DBDataTran As OdbcTransaction,
                                                        ByVal ChiaveFinanziamento As Integer,
                                                        ByVal FiltraStato As Boolean) As RigaFinanziamento

        Try

            Dim Dati As New DataTable
            Dim DataAdapter As OdbcDataAdapter
            Dim RigheDati As IEnumerator
            Dim Comando As String
            Dim Coamndo As OdbcCommand = Nothing

            Comando = "SELECT * FROM dt_finan_rows" _
                         & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"

            If FiltraStato Then Comando = Comando & " AND (STATO IS NULL OR STATO = '')"

            ' Descending DATASCAD puts the latest due date first. There is no second sort key, so
            ' among rows sharing that date the database decides which comes first.
            Comando = Comando _
                      & " AND KFINAN = " & ChiaveFinanziamento _
                      & " ORDER BY DATASCAD DESC"

            If DBDataTran Is Nothing Then
                Coamndo = New OdbcCommand(Comando, DBData)
            Else
                Coamndo = New OdbcCommand(Comando, DBData, DBDataTran)
            End If

            DataAdapter = New OdbcDataAdapter(Coamndo)

            DataAdapter.Fill(Dati)
            RigheDati = Dati.Rows.GetEnumerator

            ' Only the first row is mapped and the loop exits at once, so an empty result leaves
            ' the preset Nothing as the return value.
            RecuperaUltimaScadenzaFinanziamento = Nothing
            While RigheDati.MoveNext
                RecuperaUltimaScadenzaFinanziamento = RiempiStrutturaRigaFinanziamento(RigheDati)
                Exit While
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the latest DATASCAD as the integer stored in the table, or -1 on failure. The
    ''' Finally closes the private connection in every case.
    ''' </summary>
    Public Function RecuperaUltimaDataScadenzaFinanziamento(ByVal ChiaveFinanziamento As Integer, _
                                                            ByVal FiltraStato As Boolean) As Integer

        Dim DBData As OdbcConnection = New OdbcConnection

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaUltimaDataScadenzaFinanziamento = RecuperaUltimaDataScadenzaFinanziamento(DBData, ChiaveFinanziamento, FiltraStato)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function RecuperaUltimaDataScadenzaFinanziamento(ByRef DBData As OdbcConnection, _
                                                            ByVal ChiaveFinanziamento As Integer, _
                                                            ByVal FiltraStato As Boolean) As Integer
        Try

            Return RecuperaUltimaDataScadenzaFinanziamento(DBData, Nothing, ChiaveFinanziamento, FiltraStato)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Uses MAX(DATASCAD) instead of reading the whole row, so only the integer date comes back.
    ''' </summary>
    Public Function RecuperaUltimaDataScadenzaFinanziamento(ByRef DBData As OdbcConnection, _
                                                            ByRef DBDataTran As OdbcTransaction, _
                                                            ByVal ChiaveFinanziamento As Integer, _
                                                            ByVal FiltraStato As Boolean) As Integer
        Try

            Dim Comando As String
            Dim Coamndo As OdbcCommand = Nothing

            Dim IntTmp As Integer = 0

            Comando = "SELECT MAX(DATASCAD) FROM dt_finan_rows" _
                        & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')"

            If FiltraStato Then Comando = Comando & " AND (STATO IS NULL OR STATO = '')"

            Comando = Comando _
                & " AND KFINAN = " & ChiaveFinanziamento

            If DBDataTran Is Nothing Then
                Coamndo = New OdbcCommand(Comando, DBData)
            Else
                Coamndo = New OdbcCommand(Comando, DBData, DBDataTran)
            End If


            ' ExecuteScalar returns an Object that is converted implicitly to Integer. When no
            ' rows match, MAX yields NULL, which arrives as DBNull. That conversion throws, and
            ' the Catch turns it into -1.
            IntTmp = Coamndo.ExecuteScalar

            ' A maximum of zero or less is treated as having no valid due date. The caller
            ' therefore receives -1 both for missing data and for database errors.
            If IntTmp <= 0 Then
                Throw New Exception("er_SELECT MAX(DATASCAD) FROM dt_finan_rows " & ChiaveFinanziamento)
            End If

            Return IntTmp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Connection-owning entry point for the latest payment date among a loan's rates, returning -1
    ''' on failure.
    ''' </summary>
    Public Function RecuperaMAXDataPagRateFinanziamento(ByVal ChiaveFinan As Integer) As Integer

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            RecuperaMAXDataPagRateFinanziamento = RecuperaMAXDataPagRateFinanziamento(DBData, ChiaveFinan)

            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    Public Function RecuperaMAXDataPagRateFinanziamento(ByRef DBData As OdbcConnection, _
                                                        ByVal ChiaveFinan As Integer) As Integer

        Try

            Return RecuperaMAXDataPagRateFinanziamento(DBData, Nothing, ChiaveFinan)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Unlike the due-date queries, this one always applies the STATO filter. No flag turns it off.
    ''' </summary>
    Public Function RecuperaMAXDataPagRateFinanziamento(ByRef DBData As OdbcConnection, _
                                                        ByRef DBDataTran As OdbcTransaction, _
                                                        ByVal ChiaveFinan As Integer) As Integer

        Try

            Dim Comando As String
            Dim Coamndo As OdbcCommand

            Dim IntTmp As Integer = 0

            Comando = "SELECT MAX(DATAPAG) FROM dt_finan_rows" _
                & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & Login.Azienda & "')" _
                & " AND (STATO IS NULL OR STATO = '')" _
                & " AND KFINAN = " & ChiaveFinan


            If DBDataTran Is Nothing Then
                Coamndo = New OdbcCommand(Comando, DBData)
            Else
                Coamndo = New OdbcCommand(Comando, DBData, DBDataTran)
            End If

            IntTmp = Coamndo.ExecuteScalar

            ' New rows are inserted with DATAPAG 0, so a loan whose rates are all unpaid gives
            ' MAX(DATAPAG) = 0. That case throws here and the method returns -1, the same value as
            ' an error.
            If IntTmp <= 0 Then
                Throw New Exception("er_SELECT MAX(DATAPAG) FROM dt_finan_rows " & ChiaveFinan)
            End If

            Return IntTmp

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Wraps the insert in its own connection and transaction. It returns the new row's CHIAVE, or
    ''' -1 when an exception reaches this level, after rolling the transaction back.
    ''' </summary>
    Public Function InserisciRigaFinanziamento(ByVal KFinan As Integer, _
                                          ByVal NumFinan As String, _
                                          ByVal DataFinan As Integer, _
                                          ByVal Conto As String, _
                                          ByVal DataScad As Integer, _
                                          ByVal Valuta As String, _
                                          ByVal Cambio As Decimal, _
                                          ByVal ImportoTot As Decimal, _
                                          ByVal PercInter As Decimal, _
                                          ByVal ValInter As Decimal) As Integer

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ' The inner overload catches its own errors and reports them as -1 rather than
            ' throwing, so the Commit below runs after it returns. Callers need to check the
            ' returned key for -1.
            InserisciRigaFinanziamento = InserisciRigaFinanziamento(DBData, DBDataTran, _
                                                                    KFinan, NumFinan, DataFinan, _
                                                                    Conto, DataScad, Valuta, _
                                                                    Cambio, ImportoTot, PercInter, ValInter)

            DBDataTran.Commit()
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rollback applies to exceptions raised here, such as a failed Open,
            ' BeginTransaction or Commit. It is skipped when the transaction was never started.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return -1

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one rate row inside the caller's transaction and returns its new CHIAVE, or -1 on
    ''' any failure. The returned key can be passed to RecuperaRigaFinanziamento to read the row
    ''' back.
    ''' </summary>
    Public Function InserisciRigaFinanziamento(ByRef DBData As OdbcConnection, _
                                          ByRef DBDataTran As OdbcTransaction, _
                                          ByVal KFinan As Integer, _
                                          ByVal NumFinan As String, _
                                          ByVal DataFinan As Integer, _
                                          ByVal Conto As String, _
                                          ByVal DataScad As Integer, _
                                          ByVal Valuta As String, _
                                          ByVal Cambio As Decimal, _
                                          ByVal ImportoTot As Decimal, _
                                          ByVal PercInter As Decimal, _
                                          ByVal ValInter As Decimal) As Integer

        Try

            Dim Comando As String
            Dim Coamndo As OdbcCommand

            Dim ImportoTotVa As Decimal

            ' The amount in the foreign currency equals ImportoTot unless the currency differs
            ' from Login.ValutaAzienda and Cambio is positive. For example, ImportoTot 100 with
            ' Cambio 0.8 gives 125. A Cambio of zero or less keeps the plain amount and so avoids
            ' a division by zero.
            ImportoTotVa = ImportoTot
            If If(Valuta, "").Trim <> Login.ValutaAzienda AndAlso Cambio > 0 Then
                ImportoTotVa = Math.Round((ImportoTot / Cambio), 6, MidpointRounding.AwayFromZero)
            End If

            ' The column list has 24 entries, and the values appended below must follow exactly
            ' this order. Adding or moving a column means changing both sides.
            Comando = "INSERT INTO dt_finan_rows(INUSE, USERINUSE, PRGINUSE, PWDATA, PWUTENTE, PWPROGRAMMA, DITTA, STATO, CHIAVE,KFINAN, NUMFINAN, DATAFINAN, CONTO, DATASCAD, VALUTA, CAMBIO, IMPORTOTOT, IMPORTOTOTVA, PERCINTER, TOTINTERESSI,SALDATO,DATAPAG, TOTALEPAG,TOTALEPAGVA) VALUES"

            ' INUSE starts at 0, USERINUSE holds Login.SessionID (which the key lookup further
            ' down depends on), PRGINUSE is empty, and PWDATA is set by the database clock. The
            ' trailing '' is STATO, so the new row passes every STATO filter in this file.
            Comando = Comando & "(0, '" & Login.SessionID & "', " _
                & "'', CURRENT_TIMESTAMP, '" & Login.Utente & "', '" & Login.ApplicazioneDelTab & "', " _
                & "'" & Login.Azienda & "', '',"

            ' The key is taken as the table-wide MAX(CHIAVE)+1, across all companies, and COALESCE
            ' gives 1 when the table is empty.
            Comando = Comando & "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_finan_rows AS NEWK ),"
            Comando = Comando & KFinan & ","
            ' String values are trimmed, with Nothing treated as empty, and then passed through
            ' Utility.ValidateString before being placed between quotes.
            Comando = Comando & "'" & Utility.ValidateString(If(NumFinan, "").Trim, MatchType.Generici) & "',"
            Comando = Comando & DataFinan & ","
            Comando = Comando & "'" & Utility.ValidateString(If(Conto, "").Trim, MatchType.Generici) & "',"
            Comando = Comando & DataScad & ","
            Comando = Comando & "'" & Utility.ValidateString(If(Valuta, "").Trim, MatchType.Generici) & "',"
            ' Decimals are rounded to 6 places, and any comma in their text is replaced with a
            ' dot. A culture that prints 1.5 as "1,5" still yields the SQL literal 1.5, and that
            ' comma would otherwise split the VALUES list.
            Comando = Comando & Math.Round(Cambio, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Comando = Comando & Math.Round(ImportoTot, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Comando = Comando & Math.Round(ImportoTotVa, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            Comando = Comando & Math.Round(PercInter, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' ValInter is the value stored in the TOTINTERESSI column.
            Comando = Comando & Math.Round(ValInter, 6, MidpointRounding.AwayFromZero).ToString.Replace(",", ".") & ","
            ' SALDATO, DATAPAG, TOTALEPAG and TOTALEPAGVA start at 0, so every new rate begins
            ' unpaid. This is also why RecuperaMAXDataPagRateFinanziamento returns -1 for a loan
            ' with no payments.
            Comando = Comando & "0,0,0,0);"

            Coamndo = New OdbcCommand(Comando, DBData, DBDataTran)

            If Coamndo.ExecuteNonQuery <= 0 Then
                Throw New Exception("er_INSERT dt_finan_rows")
            End If

            ' The new key is read back as the highest CHIAVE stamped with this session's ID.
            ' Because the row was just given the table-wide maximum plus one, and this command
            ' runs in the same transaction, it sees that row as the maximum.
            Comando = "SELECT MAX(CHIAVE) FROM dt_finan_rows" _
                         & " WHERE USERINUSE = '" & Login.SessionID & "'"

            Dim NewKey As Integer = 0

            Coamndo = New OdbcCommand(Comando, DBData, DBDataTran)
            NewKey = Coamndo.ExecuteScalar
            ' A null or non-positive result means the inserted row could not be found. The method
            ' then returns -1 even though the INSERT itself succeeded inside the caller's
            ' transaction.
            If NewKey <= 0 Then
                Throw New Exception("er_SELECT MAX(CHIAVE) FROM dt_finan_rows")
            End If

            Return NewKey

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Runs the ten-argument ModificaRigaFinanziamento overload inside its own connection and
    ''' transaction, identifying the rate by ChiaveRiga. It commits when that call returns, and
    ''' returns False after logging and rolling back when an exception reaches this level.
    ''' </summary>
    Public Function ModificaRigaFinanziamento(ByVal ChiaveRiga As Integer, _
                                              ByVal DataScad As Integer, _
                                              ByVal Conto As String, _
                                              ByVal Valuta As String, _
                                              ByVal Cambio As Decimal, _
                                              ByVal ImportoTot As Decimal, _
                                              ByVal PercInter As Decimal, _
                                              ByVal ValInter As Decimal) As Boolean

        Dim DBData As OdbcConnection = New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            ModificaRigaFinanziamento = ModificaRigaFinanziamento(DBData, DBDataTran, ChiaveRiga, DataScad, Conto, Valuta, Cambio, ImportoTot, PercInter, ValInter)

            DBDataTran.Commit()
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Return False

        Finally
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try

    End Function

#End Region

End Class
