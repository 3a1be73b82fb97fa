' Reads and maintains per-location stock rows in dt_maga_ubi_gia, keyed by warehouse, location,
' product and lot, with every lookup limited to the current company or to rows with no company.
' Most operations come in layers. An outer wrapper opens its own connection from
' Login.DBAziendaString, and for writes also its own transaction. A middle variant takes the
' caller's connection, and a core takes a connection plus an optional transaction and builds the
' SQL. Writes go through AggiornaGiacenzaUbicazione, which first looks the row up and then either
' inserts it with the given quantity or adds the quantity to the stored one. Failures are logged
' with Utility.LogRecord and reported as Nothing or False, except the single-row lookup inside a
' transaction, which rethrows.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino
#Region " Variabili "

#End Region

#Region " Giacenza Ubicazione "
    ''' <summary>
    ''' Opens a short-lived connection for one lookup and hands it on with no transaction, so a
    ''' failed query inside comes back as Nothing rather than as an exception; the connection is
    ''' closed on both paths.
    ''' </summary>
    Public Function RecuperaGiacenzaUbicazione(ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer) As GiacenzaUbicazione
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaGiacenzaUbicazione = RecuperaGiacenzaUbicazione(DBdata, DBdataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzaUbicazione = Nothing
        Finally
            ' Also reached when Open or the lookup throws before the Close above, so the
            ' connection is not left open on the error path.
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lookup on a connection the caller owns and keeps open; passing Nothing as the transaction
    ''' means an error surfaces as a Nothing result, not as an exception.
    ''' </summary>
    Public Function RecuperaGiacenzaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer) As GiacenzaUbicazione
        Try
            RecuperaGiacenzaUbicazione = RecuperaGiacenzaUbicazione(DBdata, Nothing, Magazzino, Ubicazione, Prodotto, ChiaveLotto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzaUbicazione = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the stock row for warehouse, location, product and lot. It does not filter on STATO
    ''' or QUANTITA, so rows with zero or negative stock are still found. AggiornaGiacenzaUbicazione
    ''' relies on this to update such a row instead of inserting a second one. It returns Nothing
    ''' when no row matches, or when the query fails with no transaction given. Inside a
    ''' transaction a failed query is logged and thrown, so it is not taken for a missing row.
    ''' </summary>
    Public Function RecuperaGiacenzaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer) As GiacenzaUbicazione
        Try
            ' Preset so that a query returning no rows leaves the result as Nothing.
            RecuperaGiacenzaUbicazione = Nothing

            ' Rows with a null or empty DITTA match for every company, alongside the current
            ' company's own rows.
            Dim StringaSQL As String = "SELECT * FROM dt_maga_ubi_gia " _
                                     & "WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.Stringa) & "')"
            StringaSQL &= " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, MatchType.Stringa) & "'"
            StringaSQL &= " AND UBICAZIONE='" & Utility.ValidateString(Ubicazione, MatchType.Stringa) & "'"
            StringaSQL &= " AND PRODOTTO='" & Utility.ValidateString(Prodotto, MatchType.Stringa) & "'"
            ' ChiaveLotto is an Integer appended unquoted; 0 matches only rows stored with lot key
            ' 0.
            StringaSQL &= " AND CHIAVELOTTO=" & ChiaveLotto

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            ' A command on a connection with a pending transaction must carry that transaction or
            ' ADO.NET refuses to run it; without one the command runs on the bare connection.
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(StringaSQL, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            Dim DBadapter As New Odbc.OdbcDataAdapter(DBcommand)
            Dim RecordDT As New DataTable
            DBadapter.Fill(RecordDT)

            ' If several rows match, each is converted in turn and the last one read is returned;
            ' zero rows leave the preset Nothing.
            For Each RecordDR As DataRow In RecordDT.Rows
                RecuperaGiacenzaUbicazione = RiempiStrutturaGiacenzaUbicazione(RecordDR)
            Next RecordDR

            DBadapter.Dispose()
            RecordDT.Dispose()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The rethrow is caught by the calling AggiornaGiacenzaUbicazione overload, which then
            ' returns False instead of going on to the insert branch.
            If Not DBdataTran Is Nothing Then Throw
            RecuperaGiacenzaUbicazione = Nothing
        End Try
    End Function

    ''' <summary>
    ''' List form of the lookup: opens its own connection, runs outside a transaction and returns
    ''' the location's rows with stock, or Nothing if anything fails.
    ''' </summary>
    Public Function RecuperaGiacenzaUbicazione(ByVal Magazzino As String, ByVal Ubicazione As String) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaGiacenzaUbicazione = RecuperaGiacenzaUbicazione(DBdata, DBdataTran, Magazzino, Ubicazione)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzaUbicazione = Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Caller-owned connection with no transaction; an empty ArrayList means no rows, while Nothing
    ''' means the query failed.
    ''' </summary>
    Public Function RecuperaGiacenzaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByVal Magazzino As String, ByVal Ubicazione As String) As ArrayList
        Try
            RecuperaGiacenzaUbicazione = RecuperaGiacenzaUbicazione(DBdata, Nothing, Magazzino, Ubicazione)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzaUbicazione = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the single-row lookup, this core does not rethrow even inside a transaction; every
    ''' failure comes back as Nothing.
    ''' </summary>
    Public Function RecuperaGiacenzaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Ubicazione As String) As ArrayList
        Try
            Dim RecordAL As New ArrayList
            ' Only rows with a blank STATO and a positive QUANTITA are listed, so a row brought to
            ' zero by an update stays in the table but drops out of this list.
            Dim StringaSQL As String = "SELECT * FROM dt_maga_ubi_gia " _
                                     & "WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.Stringa) & "')"
            StringaSQL &= " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, MatchType.Stringa) & "'"
            StringaSQL &= " AND UBICAZIONE='" & Utility.ValidateString(Ubicazione, MatchType.Stringa) & "'"
            StringaSQL &= " AND QUANTITA > 0"

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(StringaSQL, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            Dim DBadapter As New Odbc.OdbcDataAdapter(DBcommand)
            Dim RecordDT As New DataTable
            DBadapter.Fill(RecordDT)

            ' Each row becomes a GiacenzaUbicazione through RiempiStrutturaGiacenzaUbicazione, in
            ' whatever order the database returns, since no ORDER BY is given.
            For Each RecordDR As DataRow In RecordDT.Rows
                Dim GiacenzaUbicazione As GiacenzaUbicazione = RiempiStrutturaGiacenzaUbicazione(RecordDR)
                RecordAL.Add(GiacenzaUbicazione)
            Next RecordDR

            RecuperaGiacenzaUbicazione = RecordAL

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzaUbicazione = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same filter as the location list, narrowed to a comma-separated product list, on a
    ''' caller-owned connection with no transaction.
    ''' </summary>
    Public Function RecuperaGiacenzaUbicazioneDaListaProdotti(ByRef DBdata As Odbc.OdbcConnection, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal ListaProdotti As String) As ArrayList
        Try
            RecuperaGiacenzaUbicazioneDaListaProdotti = RecuperaGiacenzaUbicazioneDaListaProdotti(DBdata, Nothing, Magazzino, Ubicazione, ListaProdotti)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzaUbicazioneDaListaProdotti = Nothing
        End Try
    End Function

    Public Function RecuperaGiacenzaUbicazioneDaListaProdotti(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal ListaProdotti As String) As ArrayList
        Try
            Dim RecordAL As New ArrayList
            Dim StringaSQL As String = "SELECT * FROM dt_maga_ubi_gia " _
                                     & "WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.Stringa) & "')"
            StringaSQL &= " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, MatchType.Stringa) & "'"
            StringaSQL &= " AND UBICAZIONE='" & Utility.ValidateString(Ubicazione, MatchType.Stringa) & "'"
            StringaSQL &= " AND QUANTITA > 0"
            ' Any single quote is doubled first, then each comma becomes quote-comma-quote; A,B
            ' gives PRODOTTO IN ('A','B') and O'K gives ('O''K'). Spaces are kept, so "A, B"
            ' yields ' B'. A null or blank list adds no condition, and every product in the
            ' location is returned.
            If If(ListaProdotti, "").Trim <> "" Then StringaSQL &= " AND PRODOTTO IN ('" & ListaProdotti.Replace("'", "''").Replace(",", "','") & "')"

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBcommand = New Odbc.OdbcCommand(StringaSQL, DBdata)
            Else
                DBcommand = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            End If
            Dim DBadapter As New Odbc.OdbcDataAdapter(DBcommand)
            Dim RecordDT As New DataTable
            DBadapter.Fill(RecordDT)

            For Each RecordDR As DataRow In RecordDT.Rows
                Dim GiacenzaUbicazione As GiacenzaUbicazione = RiempiStrutturaGiacenzaUbicazione(RecordDR)
                RecordAL.Add(GiacenzaUbicazione)
            Next RecordDR

            RecuperaGiacenzaUbicazioneDaListaProdotti = RecordAL

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzaUbicazioneDaListaProdotti = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Own-connection wrapper; the argument order here is location, product, warehouse, not the
    ''' warehouse-first order used by the other lookups.
    ''' </summary>
    Public Function RecuperaGiacenzeUbiDisponibiliProd(ByVal Ubicazione As String, ByVal Prodotto As String, ByVal Magazzino As String) As ArrayList
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            RecuperaGiacenzeUbiDisponibiliProd = RecuperaGiacenzeUbiDisponibiliProd(DBdata, DBdataTran, Ubicazione, Prodotto, Magazzino)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzeUbiDisponibiliProd = Nothing
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Function RecuperaGiacenzeUbiDisponibiliProd(ByRef DBdata As Odbc.OdbcConnection, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal Magazzino As String) As ArrayList
        Try
            RecuperaGiacenzeUbiDisponibiliProd = RecuperaGiacenzeUbiDisponibiliProd(DBdata, Nothing, Ubicazione, Prodotto, Magazzino)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzeUbiDisponibiliProd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads from the view vl_maga_ubi_gia_lottip_si instead of the table and adds no QUANTITA
    ''' condition, so which rows appear depends on that view as well as on these filters.
    ''' </summary>
    Public Function RecuperaGiacenzeUbiDisponibiliProd(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal Magazzino As String) As ArrayList
        Try
            Dim RecordAL As New ArrayList
            Dim StringaSQL As String = "SELECT * FROM vl_maga_ubi_gia_lottip_si WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Utility.ValidateString(Login.Azienda, MatchType.Stringa) & "')"
            StringaSQL &= " AND UBICAZIONE='" & Utility.ValidateString(Ubicazione, MatchType.Stringa) & "'"
            StringaSQL &= " AND PRODOTTO='" & Utility.ValidateString(Prodotto, MatchType.Stringa) & "'"
            StringaSQL &= " AND MAGAZZINO='" & Utility.ValidateString(Magazzino, MatchType.Stringa) & "'"
            ' Rows come back ascending by DATAFIFO, smallest first; a caller that takes stock in
            ' list order therefore draws from the lowest DATAFIFO onward.
            StringaSQL &= " ORDER BY DATAFIFO"

            Dim DBcommand As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBcommand = New Odbc.OdbcCommand(StringaSQL, DBdata) Else DBcommand = New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            Dim DBadapter As New Odbc.OdbcDataAdapter(DBcommand)
            Dim RecordDT As New DataTable
            DBadapter.Fill(RecordDT)

            For Each RecordDR As DataRow In RecordDT.Rows
                Dim GiacenzaUbicazione As GiacenzaUbicazione = RiempiStrutturaGiacenzaUbicazione(RecordDR)
                RecordAL.Add(GiacenzaUbicazione)
            Next RecordDR

            RecuperaGiacenzeUbiDisponibiliProd = RecordAL

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            RecuperaGiacenzeUbiDisponibiliProd = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stand-alone stock movement: opens a connection and its own transaction and commits only if
    ''' the core reports success; a False result is turned into an exception so the single Catch
    ''' rolls back.
    ''' </summary>
    Public Function AggiornaGiacenzaUbicazione(ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal DataUltimaMovimentazioneIngresso As Integer, ByVal DataUltimaMovimentazioneUscita As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' Begun before the lookup, so the read and the following insert or update run as one
            ' unit.
            DBDataTran = DBData.BeginTransaction

            If AggiornaGiacenzaUbicazione(DBData, DBDataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto, ChiaveTestataLotto, Quantita, DataUltimaMovimentazioneIngresso, DataUltimaMovimentazioneUscita) = False Then Throw New Exception("er_AggiornaGiacenzaUbicazione")

            DBDataTran.Commit()
            DBData.Close()

            AggiornaGiacenzaUbicazione = True

        Catch ex As Exception
            ' The transaction is still Nothing if the failure came from the connection string or
            ' from Open, so then there is nothing to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AggiornaGiacenzaUbicazione = False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds the row by warehouse, location, product and lot inside the caller's transaction, then
    ''' lets the record-based overload choose between insert and update. The caller owns commit and
    ''' rollback; this overload only reports True or False.
    ''' </summary>
    Public Function AggiornaGiacenzaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal DataUltimaMovimentazioneIngresso As Integer, ByVal DataUltimaMovimentazioneUscita As Integer) As Boolean
        Try
            Dim RecordGiacenzaUbicazione As GiacenzaUbicazione
            RecordGiacenzaUbicazione = RecuperaGiacenzaUbicazione(DBdata, DBdataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto)
            ' When the lookup found no row, the record-based overload inserts a new one with
            ' Quantita as its starting stock.
            If AggiornaGiacenzaUbicazione(DBdata, DBdataTran, RecordGiacenzaUbicazione, Magazzino, Ubicazione, Prodotto, ChiaveLotto, ChiaveTestataLotto, Quantita, DataUltimaMovimentazioneIngresso, DataUltimaMovimentazioneUscita) = False Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & RecordGiacenzaUbicazione.Chiave)

            AggiornaGiacenzaUbicazione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaGiacenzaUbicazione = False
        End Try
    End Function

    ''' <summary>
    ''' Stand-alone update by row key, in its own transaction; a key that does not exist makes it
    ''' fail instead of inserting.
    ''' </summary>
    Public Function AggiornaGiacenzaUbicazione(ByVal Chiave As Integer, ByVal Quantita As Decimal, ByVal DataUltimaMovimentazioneIngresso As Integer, ByVal DataUltimaMovimentazioneUscita As Integer) As Boolean
        Dim DBData As New Odbc.OdbcConnection
        Dim DBDataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction

            If AggiornaGiacenzaUbicazione(DBData, DBDataTran, Chiave, Quantita, DataUltimaMovimentazioneIngresso, DataUltimaMovimentazioneUscita) = False Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & Chiave)

            DBDataTran.Commit()
            DBData.Close()

            AggiornaGiacenzaUbicazione = True

        Catch ex As Exception
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            AggiornaGiacenzaUbicazione = False
        Finally
            If Not DBData.State = ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Row-key variant: warehouse, location, product and both lot keys are taken from the stored
    ''' row, so only the quantity delta and the dates come from the caller.
    ''' </summary>
    Public Function AggiornaGiacenzaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Quantita As Decimal, ByVal DataUltimaMovimentazioneIngresso As Integer, ByVal DataUltimaMovimentazioneUscita As Integer) As Boolean
        Try
            Dim RecordGiacenzaUbicazione As GiacenzaUbicazione = RecuperaGiacenzaUbicazione(DBdata, DBdataTran, Chiave)
            ' A result whose Chiave is zero or less counts as not found and aborts, so this path
            ' only ever reaches the update branch.
            If RecordGiacenzaUbicazione.Chiave <= 0 Then Throw New Exception("ER_RecuperaGiacenzaUbicazione_" & Chiave)

            If AggiornaGiacenzaUbicazione(DBdata, DBdataTran, RecordGiacenzaUbicazione, RecordGiacenzaUbicazione.Magazzino, RecordGiacenzaUbicazione.Ubicazione, RecordGiacenzaUbicazione.Prodotto, RecordGiacenzaUbicazione.ChiaveLotto, RecordGiacenzaUbicazione.ChiaveTestataLotto, Quantita, DataUltimaMovimentazioneIngresso, DataUltimaMovimentazioneUscita) = False Then Throw New Exception("er_AggiornaGiacenzaUbicazione_" & RecordGiacenzaUbicazione.Chiave)

            AggiornaGiacenzaUbicazione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaGiacenzaUbicazione = False
        End Try
    End Function

    ''' <summary>
    ''' Quantita is a delta. With an existing row (Chiave above zero) it is added to the stored
    ''' quantity; with no row it becomes the new row's quantity.
    ''' </summary>
    Public Function AggiornaGiacenzaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal GiacenzaUbicazione As GiacenzaUbicazione, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal DataUltimaMovimentazioneIngresso As Integer, ByVal DataUltimaMovimentazioneUscita As Integer) As Boolean
        Try
            If Not GiacenzaUbicazione.Chiave > 0 Then
                ' The insert takes only the inbound date; the outbound date column is written as 0
                ' by InserisciRigaGiacenzaUbicazione.
                If InserisciRigaGiacenzaUbicazione(DBdata, DBdataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto, ChiaveTestataLotto, Quantita, DataUltimaMovimentazioneIngresso) = False Then Throw New Exception("er_InserisciRigaGiacenzaUbicazione")
            Else
                ' Example: stored 10 and Quantita -3 give 7, which is then written as the absolute
                ' new value; a negative sum is written as it is.
                Quantita = GiacenzaUbicazione.Quantita + Quantita
                If ModificaRigaGiacenzaUbicazione(DBdata, DBdataTran, GiacenzaUbicazione.Chiave, Quantita, DataUltimaMovimentazioneIngresso, DataUltimaMovimentazioneUscita) = False Then Throw New Exception("er_ModificaRigaGiacenzaUbicazione_" & GiacenzaUbicazione.Chiave)
            End If

            AggiornaGiacenzaUbicazione = True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            AggiornaGiacenzaUbicazione = False
        End Try
    End Function

    ''' <summary>
    ''' Private own-transaction wrapper around the insert; it commits only when the inner insert
    ''' reports success.
    ''' </summary>
    Private Function InserisciRigaGiacenzaUbicazione(ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal DataUltimaMovimentazioneIngresso As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If InserisciRigaGiacenzaUbicazione(DBdata, DBdataTran, Magazzino, Ubicazione, Prodotto, ChiaveLotto, ChiaveTestataLotto, Quantita, DataUltimaMovimentazioneIngresso) = False Then Throw New Exception("er_InserisciRigaGiacenzaUbicazione")

            DBdataTran.Commit()
            DBdata.Close()

            InserisciRigaGiacenzaUbicazione = True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            InserisciRigaGiacenzaUbicazione = False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one stock row with the caller's transaction attached to the command.
    ''' </summary>
    Public Function InserisciRigaGiacenzaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Magazzino As String, ByVal Ubicazione As String, ByVal Prodotto As String, ByVal ChiaveLotto As Integer, ByVal ChiaveTestataLotto As Integer, ByVal Quantita As Decimal, ByVal DataUltimaMovimentazioneIngresso As Integer) As Boolean
        Try
            Dim StringaSQL As String = "INSERT INTO dt_maga_ubi_gia "

            ' INUSE is written as 0 and PRGINUSE and STATO as empty, so the new row passes the
            ' blank-STATO filter of the list queries; DITTA is set to the current company.
            StringaSQL &= "(INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,"
            StringaSQL &= "CHIAVE,MAGAZZINO,UBICAZIONE,PRODOTTO,CHIAVELOTTO,CHIAVETESTATALOTTO,QUANTITA,DATAULTIMAMOVIMENTAZIONEINGRESSO,DATAULTIMAMOVIMENTAZIONEUSCITA)"

            ' ODBC placeholders are positional: the three ? marks are filled in the order the
            ' parameters are added below (USERINUSE, PWUTENTE, PWPROGRAMMA), whatever names those
            ' parameters carry.
            StringaSQL &= " VALUES(0,?,'',"

            StringaSQL &= "CURRENT_TIMESTAMP,?,?,"
            StringaSQL &= "'" & Utility.ValidateString(Login.Azienda, MatchType.Stringa) & "','',"

            ' The new key is computed inside the statement as the highest CHIAVE plus one: with a
            ' highest key of 41 the row gets 42, and on an empty table COALESCE makes it 1.
            StringaSQL &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_maga_ubi_gia AS NEWK),"
            StringaSQL &= "'" & Utility.ValidateString(Magazzino, MatchType.Stringa) & "',"
            StringaSQL &= "'" & Utility.ValidateString(Ubicazione, MatchType.Stringa) & "',"
            StringaSQL &= "'" & Utility.ValidateString(Prodotto, MatchType.Stringa) & "',"
            StringaSQL &= ChiaveLotto & ","
            StringaSQL &= ChiaveTestataLotto & ","
            ' Rounded to six decimals, with a comma decimal separator from the current culture
            ' turned into a point for the SQL literal; 2,5 becomes 2.5 and 1.23456789 becomes
            ' 1.234568.
            StringaSQL &= Math.Round(Quantita, 6).ToString.Replace(",", ".") & ","
            StringaSQL &= DataUltimaMovimentazioneIngresso & ","
            StringaSQL &= "0"

            StringaSQL &= ")"

            Dim DBcommand As New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            ' If(CStr(...), "") sends an empty string whenever the session value is Nothing.
            DBcommand.Parameters.AddWithValue("@USERINUSE", If(CStr(Login.SessionID), ""))
            DBcommand.Parameters.AddWithValue("@PWUTENTE", If(CStr(Login.Utente), ""))
            DBcommand.Parameters.AddWithValue("@PWPROGRAMMA", If(CStr(Login.ApplicazioneDelTab), ""))
            ' Exactly one affected row counts as success; any other count is reported as failure
            ' so the caller's transaction can be rolled back.
            If DBcommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_InserisciRigaGiacenzaUbicazione")

            InserisciRigaGiacenzaUbicazione = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            InserisciRigaGiacenzaUbicazione = False
        End Try
    End Function

    ''' <summary>
    ''' Private own-transaction wrapper around the update; it commits only when the inner update
    ''' reports success.
    ''' </summary>
    Private Function ModificaRigaGiacenzaUbicazione(ByVal Chiave As Integer, ByVal Quantita As Decimal, ByVal DataUltimaMovimentazioneIngresso As Integer, ByVal DataUltimaMovimentazioneUscita As Integer) As Boolean
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction

            If ModificaRigaGiacenzaUbicazione(DBdata, DBdataTran, Chiave, Quantita, DataUltimaMovimentazioneIngresso, DataUltimaMovimentazioneUscita) = False Then Throw New Exception("er_ModificaRigaGiacenzaUbicazione")

            DBdataTran.Commit()
            DBdata.Close()

            ModificaRigaGiacenzaUbicazione = True

        Catch ex As Exception
            If Not DBdataTran Is Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            ModificaRigaGiacenzaUbicazione = False
        Finally
            If Not DBdata.State = ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes QUANTITA as an absolute value, not a delta; the record-based
    ''' AggiornaGiacenzaUbicazione has already added the movement to the stored quantity.
    ''' </summary>
    Private Function ModificaRigaGiacenzaUbicazione(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, ByVal Quantita As Decimal, ByVal DataUltimaMovimentazioneIngresso As Integer, ByVal DataUltimaMovimentazioneUscita As Integer) As Boolean
        Try
            Dim StringaSQL As String = "UPDATE dt_maga_ubi_gia"
            StringaSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            StringaSQL &= " PWUTENTE=?,"
            StringaSQL &= " PWPROGRAMMA=?,"
            StringaSQL &= " QUANTITA=" & Math.Round(Quantita, 6).ToString.Replace(",", ".")
            ' Each movement date is written only when Utility.IsDate accepts its string form;
            ' otherwise the stored date is left unchanged, so a caller can update just one of the
            ' two dates.
            If Utility.IsDate(CStr(DataUltimaMovimentazioneIngresso)) Then StringaSQL &= " , DATAULTIMAMOVIMENTAZIONEINGRESSO = " & DataUltimaMovimentazioneIngresso
            If Utility.IsDate(CStr(DataUltimaMovimentazioneUscita)) Then StringaSQL &= " , DATAULTIMAMOVIMENTAZIONEUSCITA = " & DataUltimaMovimentazioneUscita
            StringaSQL &= " WHERE CHIAVE=" & Chiave

            ' The two ? placeholders are bound in order, PWUTENTE then PWPROGRAMMA; a new ? placed
            ' before QUANTITA would need its parameter added at the matching position.
            Dim DBcommand As New Odbc.OdbcCommand(StringaSQL, DBdata, DBdataTran)
            DBcommand.Parameters.AddWithValue("@PWUTENTE", If(CStr(Login.Utente), ""))
            DBcommand.Parameters.AddWithValue("@PWPROGRAMMA", If(CStr(Login.ApplicazioneDelTab), ""))
            ' Zero affected rows, as when the key no longer exists, is reported as failure.
            If DBcommand.ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaGiacenzaUbicazione")

            ModificaRigaGiacenzaUbicazione = True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ModificaRigaGiacenzaUbicazione = False
        End Try
    End Function
#End Region

End Class
