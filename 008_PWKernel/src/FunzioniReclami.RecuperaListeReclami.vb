' Reads open claims from the company database, either as whole claim records or only as claim
' keys, found through a supplier delivery note or one of its rows, a credit note, a sales order, a
' replacement order or a sales delivery note; it also sums the quantity already claimed for one
' product. Most lookups come as a chain of overloads: one opens and closes its own connection from
' Login.DBAziendaString, one takes an already open connection, and the last takes a connection
' plus an optional transaction and runs the query, the others passing Nothing as the transaction.
' Every query keeps only rows whose STATO is NULL or empty and, when UsaDittaNuovo is set, rows
' whose DITTA is empty or equals Login.Azienda. List lookups log failures and return Nothing, so
' callers must tell Nothing apart from an empty list, while the quantity sums log and rethrow.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.TelnoVan.StrutturaLogin

Partial Public Class FunzioniReclami

#Region "Metodi pubblici"

    ''' <summary>
    ''' Returns the distinct claim keys linked to supplier delivery note ChiaveDDTFor, using the
    ''' caller's connection and transaction. KReclamoEsclusa removes one claim from the result when
    ''' it is above zero: with 7 the key 7 is dropped, with 0 every matching key is kept. On any
    ''' error the exception is logged and Nothing is returned.
    ''' </summary>
    Public Function RecuperaListaChiaviReclamiDaDDTFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDTFor As Integer, Optional ByVal KReclamoEsclusa As Integer = 0) As ArrayList
        Try
            Dim DBCmd As OdbcCommand = Nothing
            Dim ListaChiaviReclami As New ArrayList

            ' DISTINCT makes a claim that is linked to several rows of the same note appear once
            ' in the list.
            Dim QueryString As String = "SELECT DISTINCT CHIAVERECLAMO FROM dt_reclami_ddtfor WHERE (STATO IS NULL OR STATO='') "
            ' The ? placeholder is positional in ODBC, so the DITTA parameter added after the
            ' command is created is the value bound here.
            If UsaDittaNuovo Then QueryString = QueryString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            QueryString = QueryString & " AND CHIAVEDDT=" & ChiaveDDTFor
            If KReclamoEsclusa > 0 Then QueryString = QueryString & " AND CHIAVERECLAMO<>" & KReclamoEsclusa

            ' When the caller has a transaction open on the connection the command must be
            ' enlisted in it; with Nothing the command runs outside any transaction.
            If DBdataTran Is Nothing Then DBCmd = New OdbcCommand(QueryString, DBdata) Else DBCmd = New OdbcCommand(QueryString, DBdata, DBdataTran)
            ' Appending "" turns a Nothing company into an empty string, so the parameter is never
            ' null.
            If UsaDittaNuovo Then DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DBDatReader As New OdbcDataAdapter(DBCmd)
            Dim DBDatTable As New DataTable
            DBDatReader.Fill(DBDatTable)

            ' Each key is added as the raw column value without conversion, so its type is
            ' whatever the provider returns for CHIAVERECLAMO.
            For Each row In DBDatTable.Rows
                ListaChiaviReclami.Add(row.Item("CHIAVERECLAMO"))
            Next
            Return ListaChiaviReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection from Login.DBAziendaString and runs the row lookup outside any
    ''' transaction; the Finally closes the connection even when opening or the lookup throws.
    ''' </summary>
    Public Function RecuperaListaChiaviReclamiDaRigaDDTFor(ByVal Kriga As Integer, Optional ByVal KReclamoEsclusa As Integer = 0) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaChiaviReclami As ArrayList
            ListaChiaviReclami = RecuperaListaChiaviReclamiDaRigaDDTFor(DBdata, Nothing, Kriga, KReclamoEsclusa)
            ' Closed here on success, so the State check in Finally finds it closed and does
            ' nothing more.
            DBdata.Close()
            Return ListaChiaviReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works on a connection the caller has already opened and leaves it open; the transaction
    ''' passed on is Nothing.
    ''' </summary>
    Public Function RecuperaListaChiaviReclamiDaRigaDDTFor(ByRef DBdata As OdbcConnection, ByVal Kriga As Integer, Optional ByVal KReclamoEsclusa As Integer = 0) As ArrayList
        Try
            Dim ListaChiaviReclami As ArrayList
            ListaChiaviReclami = RecuperaListaChiaviReclamiDaRigaDDTFor(DBdata, Nothing, Kriga, KReclamoEsclusa)
            Return ListaChiaviReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same query as the delivery-note lookup but filtered on the row key CHIAVERIGADDT, so it
    ''' finds claims tied to one row: Kriga=15 with KReclamoEsclusa=0 returns every open claim key
    ''' linked to row 15.
    ''' </summary>
    Public Function RecuperaListaChiaviReclamiDaRigaDDTFor(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kriga As Integer, Optional ByVal KReclamoEsclusa As Integer = 0) As ArrayList
        Try
            Dim DBCmd As OdbcCommand = Nothing
            Dim ListaChiaviReclami As New ArrayList

            Dim QueryString As String = "SELECT DISTINCT CHIAVERECLAMO FROM dt_reclami_ddtfor WHERE (STATO IS NULL OR STATO='') "
            If UsaDittaNuovo Then QueryString = QueryString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            QueryString = QueryString & " AND CHIAVERIGADDT=" & Kriga
            If KReclamoEsclusa > 0 Then QueryString = QueryString & " AND CHIAVERECLAMO<>" & KReclamoEsclusa

            If DBdataTran Is Nothing Then DBCmd = New OdbcCommand(QueryString, DBdata) Else DBCmd = New OdbcCommand(QueryString, DBdata, DBdataTran)
            If UsaDittaNuovo Then DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DBDatReader As New OdbcDataAdapter(DBCmd)
            Dim DBDatTable As New DataTable
            DBDatReader.Fill(DBDatTable)

            For Each row In DBDatTable.Rows
                ListaChiaviReclami.Add(row.Item("CHIAVERECLAMO"))
            Next
            Return ListaChiaviReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection, looks up the claims for credit note Kfattura outside any
    ''' transaction and closes the connection in Finally.
    ''' </summary>
    Public Function RecuperaListaReclamiDaKNotaCr(ByVal Kfattura As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaReclami As ArrayList
            ListaReclami = RecuperaListaReclamiDaKNotaCr(DBdata, Nothing, Kfattura)
            DBdata.Close()
            Return ListaReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaListaReclamiDaKNotaCr(ByRef DBdata As OdbcConnection, ByVal Kfattura As Integer) As ArrayList
        Try
            Dim ListaReclami As ArrayList
            ListaReclami = RecuperaListaReclamiDaKNotaCr(DBdata, Nothing, Kfattura)
            Return ListaReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads whole rows from vl_reclami whose KFATTURA equals Kfattura and turns each into a claim
    ''' record through RiempiStrutturaReclamo, keeping the order the database returns. No match
    ''' gives an empty list; a failure gives Nothing after logging.
    ''' </summary>
    Public Function RecuperaListaReclamiDaKNotaCr(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Kfattura As Integer) As ArrayList
        Try
            Dim DBCmd As OdbcCommand = Nothing
            Dim ListaReclami As New ArrayList

            Dim QueryString As String = "SELECT * FROM vl_reclami WHERE (STATO IS NULL OR STATO='') "
            If UsaDittaNuovo Then QueryString = QueryString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' The key is written into the SQL text as a number; only the company filter goes
            ' through a parameter.
            QueryString = QueryString & " AND KFATTURA= " & Kfattura

            If DBdataTran Is Nothing Then DBCmd = New OdbcCommand(QueryString, DBdata) Else DBCmd = New OdbcCommand(QueryString, DBdata, DBdataTran)
            If UsaDittaNuovo Then DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim DBDatReader As New OdbcDataAdapter(DBCmd)
            Dim DBDatTable As New DataTable
            DBDatReader.Fill(DBDatTable)

            For Each row In DBDatTable.Rows
                ListaReclami.Add(RiempiStrutturaReclamo(row))
            Next

            Return ListaReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Forwards with a Nothing transaction; the inner overload logs its own failures and returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Public Function RecuperaListaReclamiDaOrdVen(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdVen As Integer) As ArrayList
        Try
            Return RecuperaListaReclamiDaOrdVen(DBdata, Nothing, ChiaveOrdVen)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the open claims whose CHIAVEORDINE equals ChiaveOrdVen, each built by
    ''' RiempiStrutturaReclamo.
    ''' </summary>
    Public Function RecuperaListaReclamiDaOrdVen(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdVen As Integer) As ArrayList
        Try
            Dim ListaReclami As New ArrayList
            Dim QueryString As String = "SELECT * FROM vl_reclami WHERE (STATO IS NULL OR STATO='')"
            If UsaDittaNuovo Then QueryString = QueryString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            QueryString = QueryString & " AND CHIAVEORDINE=" & ChiaveOrdVen
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBCmd = New OdbcCommand(QueryString, DBdata) Else DBCmd = New OdbcCommand(QueryString, DBdata, DBdataTran)
            If UsaDittaNuovo Then DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DBDatReader As New OdbcDataAdapter(DBCmd)
            Dim DBDatTable As New DataTable
            DBDatReader.Fill(DBDatTable)

            For Each row In DBDatTable.Rows
                ListaReclami.Add(RiempiStrutturaReclamo(row))
            Next

            Return ListaReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up claims by replacement order with a private connection that is closed in Finally;
    ''' the order key is matched against KORDINESOST, not CHIAVEORDINE as in the sales-order lookup.
    ''' </summary>
    Public Function RecuperaListaReclamiDaOrdVenSost(ByVal ChiaveOrdVen As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaReclami As ArrayList
            ListaReclami = RecuperaListaReclamiDaOrdVenSost(DBdata, Nothing, ChiaveOrdVen)
            DBdata.Close()
            Return ListaReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    Public Function RecuperaListaReclamiDaOrdVenSost(ByRef DBdata As OdbcConnection, ByVal ChiaveOrdVen As Integer) As ArrayList
        Try
            Return RecuperaListaReclamiDaOrdVenSost(DBdata, Nothing, ChiaveOrdVen)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the open claims whose KORDINESOST equals ChiaveOrdVen; an empty list means no claim
    ''' points to that order.
    ''' </summary>
    Public Function RecuperaListaReclamiDaOrdVenSost(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveOrdVen As Integer) As ArrayList
        Try
            Dim ListaReclami As New ArrayList
            Dim QueryString As String = "SELECT * FROM vl_reclami WHERE (STATO IS NULL OR STATO='') "
            If UsaDittaNuovo Then QueryString = QueryString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            QueryString = QueryString & " AND KORDINESOST=" & ChiaveOrdVen
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBCmd = New OdbcCommand(QueryString, DBdata) Else DBCmd = New OdbcCommand(QueryString, DBdata, DBdataTran)
            If UsaDittaNuovo Then DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DBDatReader As New OdbcDataAdapter(DBCmd)
            Dim DBDatTable As New DataTable
            DBDatReader.Fill(DBDatTable)

            For Each row In DBDatTable.Rows
                ListaReclami.Add(RiempiStrutturaReclamo(row))
            Next

            Return ListaReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Forwards with a Nothing transaction to the overload that does the query and the logging.
    ''' </summary>
    Public Function RecuperaListaReclamiDaDDTVen(ByRef DBdata As OdbcConnection, ByVal ChiaveDDTVen As Integer) As ArrayList
        Try
            Return RecuperaListaReclamiDaDDTVen(DBdata, Nothing, ChiaveDDTVen)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Matches CHIAVEDDT in vl_reclami, the sales delivery note key, and returns full claim records
    ''' rather than keys.
    ''' </summary>
    Public Function RecuperaListaReclamiDaDDTVen(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDTVen As Integer) As ArrayList
        Try
            Dim ListaReclami As New ArrayList
            Dim QueryString As String = "SELECT * FROM vl_reclami WHERE (STATO IS NULL OR STATO='')"
            If UsaDittaNuovo Then QueryString = QueryString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            QueryString = QueryString & " AND CHIAVEDDT=" & ChiaveDDTVen
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then DBCmd = New OdbcCommand(QueryString, DBdata) Else DBCmd = New OdbcCommand(QueryString, DBdata, DBdataTran)
            If UsaDittaNuovo Then DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim DBDatReader As New OdbcDataAdapter(DBCmd)
            Dim DBDatTable As New DataTable
            DBDatReader.Fill(DBDatTable)

            For Each row In DBDatTable.Rows
                ListaReclami.Add(RiempiStrutturaReclamo(row))
            Next

            Return ListaReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the list lookups, errors are not turned into a return value: zero is a valid answer,
    ''' so a failure must not look like zero.
    ''' </summary>
    Public Function RecuperaQtaReclamataDaDDTVen(ByRef DBdata As OdbcConnection, ByVal ChiaveDDTVen As Integer, ByVal ChiaveOrdine As Integer, ByVal CodiceProdotto As String, ByVal KReclamo As Integer) As Decimal
        Try
            Return RecuperaQtaReclamataDaDDTVen(DBdata, Nothing, ChiaveDDTVen, ChiaveOrdine, CodiceProdotto, KReclamo)
        Catch ex As Exception
            ' The overload below has already logged the error, so it is passed on to the caller
            ' instead of being returned as no claimed quantity.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sums QUANTITARECLAMO of open claims for one product on one sales delivery note and order,
    ''' leaving out claim KReclamo when it is positive so that a claim being edited is not counted
    ''' against itself. Example: claims 4 (quantity 2) and 9 (quantity 3) match; KReclamo=9 gives 2,
    ''' KReclamo=0 gives 5.
    ''' </summary>
    Public Function RecuperaQtaReclamataDaDDTVen(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveDDTVen As Integer, ByVal ChiaveOrdine As Integer, ByVal CodiceProdotto As String, ByVal KReclamo As Integer) As Decimal
        Try
            Dim QtaReclmaata As Decimal = 0
            Dim QueryString As String
            Dim DBCmd As OdbcCommand = Nothing

            QueryString = "SELECT SUM(QUANTITARECLAMO) FROM vl_reclami WHERE (STATO IS NULL OR STATO='') "
            If UsaDittaNuovo Then QueryString = QueryString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            QueryString = QueryString & " AND CHIAVEDDT = " & ChiaveDDTVen
            QueryString = QueryString & " AND CHIAVEORDINE = " & ChiaveOrdine
            ' The product code is text, so it is put between quotes in the SQL after passing
            ' through Utility.ValidateString.
            QueryString = QueryString & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, MatchType.Testo) & "'"
            If KReclamo > 0 Then QueryString = QueryString & " AND CHIAVE<>" & KReclamo

            If DBdataTran Is Nothing Then DBCmd = New OdbcCommand(QueryString, DBdata) Else DBCmd = New OdbcCommand(QueryString, DBdata, DBdataTran)
            If UsaDittaNuovo Then DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            ' With no matching rows SUM yields NULL; concatenating the DBNull with "" gives an
            ' empty string, so the check below leaves the result at 0.
            Dim Qta As String = DBCmd.ExecuteScalar & ""
            'Trasformo il valroe in decimal per gestire i valori NULLI
            If Qta.Trim <> "" AndAlso Decimal.Parse(Qta.Trim) > 0 Then QtaReclmaata = Decimal.Parse(Qta.Trim)
            ' Only totals above zero are kept, so a negative sum also returns 0: -1.5 gives 0, 3.5
            ' gives 3.5.
            Return QtaReclmaata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The error is passed on, so callers cannot mistake it for no claimed quantity.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rethrows without logging here because the overload below already logs before rethrowing, so
    ''' one failure is recorded once.
    ''' </summary>
    Public Function RecuperaQtaReclamataDaFatVen(ByRef DBdata As OdbcConnection, ByVal KFattOri As Integer, ByVal ChiaveOrdine As Integer, ByVal CodiceProdotto As String, ByVal KReclamo As Integer) As Decimal
        Try
            Return RecuperaQtaReclamataDaFatVen(DBdata, Nothing, KFattOri, ChiaveOrdine, CodiceProdotto, KReclamo)
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Same sum as the delivery-note version but matched on KFATTORI instead of CHIAVEDDT; the same
    ''' exclusion of KReclamo and the same handling of NULL and negative totals apply.
    ''' </summary>
    Public Function RecuperaQtaReclamataDaFatVen(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattOri As Integer, ByVal ChiaveOrdine As Integer, ByVal CodiceProdotto As String, ByVal KReclamo As Integer) As Decimal
        Try
            Dim QtaReclmaata As Decimal = 0
            Dim QueryString As String
            Dim DBCmd As OdbcCommand = Nothing

            QueryString = "SELECT SUM(QUANTITARECLAMO) FROM vl_reclami WHERE (STATO IS NULL OR STATO='') "
            If UsaDittaNuovo Then QueryString = QueryString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            QueryString = QueryString & " AND KFATTORI = " & KFattOri
            QueryString = QueryString & " AND CHIAVEORDINE = " & ChiaveOrdine
            QueryString = QueryString & " AND CODICEPRODOTTO='" & Utility.ValidateString(CodiceProdotto, MatchType.Testo) & "'"
            If KReclamo > 0 Then QueryString = QueryString & " AND CHIAVE<>" & KReclamo

            If DBdataTran Is Nothing Then DBCmd = New OdbcCommand(QueryString, DBdata) Else DBCmd = New OdbcCommand(QueryString, DBdata, DBdataTran)
            If UsaDittaNuovo Then DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim Qta As String = DBCmd.ExecuteScalar & ""
            'Trasformo il valroe in decimal per gestire i valori NULLI
            If Qta.Trim <> "" AndAlso Decimal.Parse(Qta.Trim) > 0 Then QtaReclmaata = Decimal.Parse(Qta.Trim)
            Return QtaReclmaata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the open claims of the given types using a private connection, closed in Finally on
    ''' every path.
    ''' </summary>
    Public Function RecuperaListaReclamiAperti(ByVal FiltraTipologie As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaReclami As ArrayList
            ListaReclami = RecuperaListaReclamiAperti(DBdata, FiltraTipologie)
            DBdata.Close()
            Return ListaReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection with no transaction; failures are logged and give Nothing.
    ''' </summary>
    Public Function RecuperaListaReclamiAperti(ByRef DBdata As OdbcConnection, ByVal FiltraTipologie As String) As ArrayList
        Try
            Return RecuperaListaReclamiAperti(DBdata, Nothing, FiltraTipologie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' FiltraTipologie is a comma-separated list; each item becomes its own ? parameter instead of
    ''' text in the SQL. An empty string applies no type filter, so every open claim below the
    ''' Gestito state is returned.
    ''' </summary>
    Public Function RecuperaListaReclamiAperti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FiltraTipologie As String) As ArrayList
        Try
            Dim QueryString As String = "SELECT * FROM vl_reclami WHERE (STATO IS NULL OR STATO='')"
            If UsaDittaNuovo Then QueryString = QueryString & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Dim ValoriTipologie As New ArrayList
            If FiltraTipologie <> "" Then
                Dim Segnaposti As String = ""
                For Each Voce As String In FiltraTipologie.Split(","c)
                    Dim Tipologia As String = Voce.Trim
                    Dim NumeroTipologia As Integer
                    ' Items wrapped in single quotes are text: the outer quotes are removed and
                    ' doubled quotes undone, so 'O''K' becomes O'K. Items that parse as whole
                    ' numbers are passed as Integer, anything else as the trimmed text; "'A', 3,
                    ' B" gives "A", 3 and "B" with placeholders "?,?,?".
                    If Tipologia.Length >= 2 AndAlso Tipologia.StartsWith("'") AndAlso Tipologia.EndsWith("'") Then
                        ValoriTipologie.Add(Tipologia.Substring(1, Tipologia.Length - 2).Replace("''", "'"))
                    ElseIf Integer.TryParse(Tipologia, NumeroTipologia) Then
                        ValoriTipologie.Add(NumeroTipologia)
                    Else
                        ValoriTipologie.Add(Tipologia)
                    End If
                    If Segnaposti <> "" Then Segnaposti = Segnaposti & ","
                    Segnaposti = Segnaposti & "?"
                Next
                QueryString = QueryString & " AND TIPOLOGIARECLAMO IN (" & Segnaposti & ")"
            End If
            ' Keeps only claims whose STATORECLAMO is below StatoReclamo.Gestito, so claims at
            ' that state or beyond are left out.
            QueryString = QueryString & " AND STATORECLAMO<" & StatoReclamo.Gestito
            Dim DBCmd As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                DBCmd = New OdbcCommand(QueryString, DBdata)
            Else
                DBCmd = New OdbcCommand(QueryString, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, so DITTA must be added before the type values to
            ' match the order of the placeholders in the query text.
            If UsaDittaNuovo Then DBCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            For Each ValoreTipologia As Object In ValoriTipologie
                DBCmd.Parameters.AddWithValue("TIPOLOGIARECLAMO", ValoreTipologia)
            Next
            Dim DBDatReader As New OdbcDataAdapter(DBCmd)
            Dim DBDatTable As New DataTable
            DBDatReader.Fill(DBDatTable)
            Dim NewReclamo As Reclamo
            Dim ListaReclami As New ArrayList

            ' Each row becomes a Reclamo through RiempiStrutturaReclamo and is added in the order
            ' the database returns.
            For Each row In DBDatTable.Rows
                NewReclamo = RiempiStrutturaReclamo(row)
                ListaReclami.Add(NewReclamo)
            Next

            Return ListaReclami
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection, gets the Hashtable built for the open claims of the given types
    ''' and closes the connection in Finally; on failure it logs and returns Nothing.
    ''' </summary>
    Public Function RecuperaHashProdottiClientiReclamiAperti(ByVal FiltraTipologie As String) As Hashtable
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim HashProdottiClienti As Hashtable = RecuperaHashProdottiClientiReclamiAperti(DBdata, FiltraTipologie)
            DBdata.Close()
            Return HashProdottiClienti
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If (DBdata.State <> ConnectionState.Closed) Then DBdata.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's open connection and passes Nothing as the transaction to the overload that
    ''' builds the Hashtable.
    ''' </summary>
    Public Function RecuperaHashProdottiClientiReclamiAperti(ByRef DBdata As OdbcConnection, ByVal FiltraTipologie As String) As Hashtable
        Try
            Return RecuperaHashProdottiClientiReclamiAperti(DBdata, Nothing, FiltraTipologie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
#End Region

End Class
