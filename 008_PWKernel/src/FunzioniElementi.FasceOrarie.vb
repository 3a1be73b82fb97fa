' Reads and writes per-customer weekly time-slot rows in an_enti_fasceora, and also holds one
' entity lookup on vl_enti_dipen. Each read operation comes in three overloads: one opens its own
' connection from Login.DBAziendaString, one takes an open connection, and one takes the
' connection plus an optional transaction and does the work, with the first two only delegating
' down. Writes come in two public overloads, the outer one also opening and committing its own
' transaction. Every query restricts DITTA to the current Login.Azienda or to blank/NULL shared
' rows, and read rows become FasciaOraria objects through RiempiStrutturaFasciaOraria. Failures
' are logged with Utility.LogRecord and come back as Nothing or False rather than as exceptions.
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Partial Public Class FunzioniElementi

    'I dipendenti li trovo su enti_dipen
    Public Overloads Function PrelevaAnagraficaElementiDipendenti(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String,
                                                        ByVal FiltroTipoEleCausaleMaga As FunzioniMagazzino.TipologiaElemento) As AnagraficaElementi
        ' Builds one query against vl_enti_dipen for the given Codice, narrowed by
        ' FiltroTipoEleCausaleMaga, and maps the matching row to AnagraficaElementi through
        ' RiempiStrutturaAnagraficaElementi. Uses DBdataTran when given, so the read joins the
        ' caller's transaction. Returns Nothing when no row matches or when anything throws.
        Try
            Dim RsDati As Odbc.OdbcDataAdapter
            Dim Sql As String
            Dim Tabella As DataTable

            ' Default result, kept when the query returns no rows.
            PrelevaAnagraficaElementiDipendenti = Nothing

            ' Rows with blank or NULL DITTA are shared across companies, so they match alongside
            ' the current company's rows.
            Sql = "SELECT * FROM vl_enti_dipen WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' Appending an empty string turns a Nothing code into an empty one before it is
            ' validated and quoted.
            Sql += " AND CODICE='" & Utility.ValidateString(Codice & "", MatchType.SqlString) & "' "
            ' Each recognised element type adds an ORIGINE filter, 0 for the entity sources and 1
            ' for HR, and the customer and supplier cases also restrict TIPO. Any other value adds
            ' no filter, so rows of every origin match. Example: ClientiEntita yields AND ORIGINE
            ' = 0 AND TIPO = 'CLIENTE'.
            Select Case FiltroTipoEleCausaleMaga
                Case FunzioniMagazzino.TipologiaElemento.Entita
                    '15/10/2015.punto 9.
                    Sql += " AND ORIGINE = " & 0
                Case FunzioniMagazzino.TipologiaElemento.HR
                    '15/10/2015.punto 9.
                    Sql += " AND ORIGINE = " & 1
                Case FunzioniMagazzino.TipologiaElemento.ClientiEntita
                    '15/10/2015.punto 9.
                    Sql += " AND ORIGINE = " & 0 & " AND TIPO = 'CLIENTE'"
                Case FunzioniMagazzino.TipologiaElemento.FornitoriEntita
                    '15/10/2015.punto 9.
                    Sql += " AND ORIGINE = " & 0 & " AND TIPO = 'FORNITORE'"

            End Select
            Dim ODBCcmdIn As OdbcCommand = Nothing
            ' Passing the transaction when present lets the read run inside the caller's open
            ' transaction on the same connection.
            If DBdataTran Is Nothing Then
                ODBCcmdIn = New OdbcCommand(Sql, DBdata)
            Else
                ODBCcmdIn = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            RsDati = New OdbcDataAdapter(ODBCcmdIn)
            Tabella = New DataTable()
            RsDati.Fill(Tabella)

            If Tabella.Rows.Count > 0 Then
                Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()

                ' If several rows match, each one is mapped in turn and only the last survives as
                ' the result. The remaining mapper arguments are all passed as Nothing.
                While RigheDati.MoveNext()
                    PrelevaAnagraficaElementiDipendenti = RiempiStrutturaAnagraficaElementi(RigheDati, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End While
            End If

        Catch ex As Exception
            ' Logs the exception, then a second error-level record naming this routine.
            Utility.LogRecord(ex, Login.Utente)
            Utility.LogRecord("prelevaanagraficaelementi", Login.ApplicazioneDelTab, LogLevel.[Error], "PWNET")
            Return Nothing
        End Try
    End Function

#Region "Fascia Oraria"
    ''' <summary>
    ''' Copies the time-slot columns of the enumerator's current DataRow into a new FasciaOraria:
    ''' the three keys and one value per weekday. Columns are read by name through late binding, so
    ''' a renamed column or a value that cannot be assigned to the property throws. That is logged
    ''' and Nothing is returned, which the list readers then add to their list as a Nothing entry.
    ''' </summary>
    Private Function RiempiStrutturaFasciaOraria(ByVal RigheDati As IEnumerator) As FasciaOraria
        Try
            RiempiStrutturaFasciaOraria = New FasciaOraria()
            RiempiStrutturaFasciaOraria.CodClieFatt = RigheDati.Current("CLIEFATT")
            RiempiStrutturaFasciaOraria.CodClieSped = RigheDati.Current("CLIESPED")
            RiempiStrutturaFasciaOraria.CodIndirizzo = RigheDati.Current("CODICEINDI")
            RiempiStrutturaFasciaOraria.Lunedi = RigheDati.Current("LUNEDI")
            RiempiStrutturaFasciaOraria.Martedi = RigheDati.Current("MARTEDI")
            RiempiStrutturaFasciaOraria.Mercoledi = RigheDati.Current("MERCOLEDI")
            RiempiStrutturaFasciaOraria.Giovedi = RigheDati.Current("GIOVEDI")
            RiempiStrutturaFasciaOraria.Venerdi = RigheDati.Current("VENERDI")
            RiempiStrutturaFasciaOraria.Sabato = RigheDati.Current("SABATO")
            RiempiStrutturaFasciaOraria.Domenica = RigheDati.Current("DOMENICA")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens a connection from Login.DBAziendaString, runs the transactionless overload and closes
    ''' the connection again. Returns Nothing if opening the connection or running the query fails.
    ''' </summary>
    Public Function PrelevaListaFasceOrarie(ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = PrelevaListaFasceOrarie(DBdata, Nothing, CodClieFatt, CodClieSped, CodIndirizzo)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' ConnectionState converts to Boolean here: Closed is 0 and so False, while any other
            ' state is nonzero and triggers Close. This covers the path where an exception skipped
            ' the explicit Close.
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction, on a connection the caller has already opened and still owns.
    ''' </summary>
    Public Function PrelevaListaFasceOrarie(ByRef DBdata As OdbcConnection, ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer) As ArrayList
        Try
            Return PrelevaListaFasceOrarie(DBdata, Nothing, CodClieFatt, CodClieSped, CodIndirizzo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every time-slot row that applies to the billing customer, ordered from most to least
    ''' specific. CLIEFATT must match exactly, while the shipping customer and the address each
    ''' match either their generic value (blank/NULL, or NULL/0) or the given one. Returns an empty
    ''' list when nothing matches and Nothing on error.
    ''' </summary>
    Public Function PrelevaListaFasceOrarie(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer) As ArrayList
        Try
            Dim RsDati As Odbc.OdbcDataAdapter
            Dim Tabella As DataTable
            Dim ArrRighe As ArrayList
            Dim Sql As String
            ArrRighe = New ArrayList

            Sql = "SELECT * FROM an_enti_fasceora WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') "
            Sql += " AND CLIEFATT='" & Utility.ValidateString(CodClieFatt, MatchType.SqlString) & "'"
            Sql += " AND (CLIESPED IS NULL OR CLIESPED=''"
            ' A blank shipping code adds no alternative, so only rows with no shipping customer
            ' are returned.
            If (CodClieSped & "").Trim() <> "" Then
                Sql += " OR CLIESPED='" & Utility.ValidateString(CodClieSped, MatchType.SqlString) & "'"
            End If
            Sql += ")"
            Sql += " AND (CODICEINDI IS NULL OR CODICEINDI=0"
            ' Zero or a negative address code likewise restricts the result to rows without a
            ' specific address.
            If (CodIndirizzo > 0) Then
                Sql += " OR CODICEINDI=" & CodIndirizzo
            End If
            Sql += ")"

            ' Descending order puts specific values ahead of generic ones within the fixed
            ' CLIEFATT. Example: with CodClieSped 'S1' and CodIndirizzo 5, the order is (S1,5),
            ' (S1,0), ('',5), ('',0). Where rows with NULL keys fall is up to the database.
            Sql += " ORDER BY CLIEFATT DESC,CLIESPED DESC ,CODICEINDI DESC "

            Dim ODBCcmdIn As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ODBCcmdIn = New OdbcCommand(Sql, DBdata)
            Else
                ODBCcmdIn = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            RsDati = New OdbcDataAdapter(ODBCcmdIn)
            Tabella = New DataTable()
            RsDati.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()

            ' Each row becomes one list entry, in query order.
            While RigheDati.MoveNext()
                ArrRighe.Add(RiempiStrutturaFasciaOraria(RigheDati))
            End While

            Return ArrRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection overload of the exact-pair lookup. Returns Nothing if the connection cannot
    ''' be opened or the query fails.
    ''' </summary>
    Public Function PrelevaListaFasceOrarieElemento(ByVal CodClieFatt As String, ByVal CodClieSped As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Lista As ArrayList = PrelevaListaFasceOrarieElemento(DBdata, Nothing, CodClieFatt, CodClieSped)
            DBdata.Close()
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction, on the caller's open connection.
    ''' </summary>
    Public Function PrelevaListaFasceOrarieElemento(ByRef DBdata As OdbcConnection, ByVal CodClieFatt As String, ByVal CodClieSped As String) As ArrayList
        Try
            Return PrelevaListaFasceOrarieElemento(DBdata, Nothing, CodClieFatt, CodClieSped)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every time-slot row for the exact billing and shipping customer pair, across all
    ''' address codes and regardless of STATO. Unlike PrelevaListaFasceOrarie there is no fallback
    ''' to generic rows and no ORDER BY, so row order is whatever the database returns.
    ''' </summary>
    Public Function PrelevaListaFasceOrarieElemento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodClieFatt As String, ByVal CodClieSped As String) As ArrayList
        Try
            Dim RsDati As Odbc.OdbcDataAdapter
            Dim Tabella As DataTable
            Dim ArrRighe As ArrayList
            Dim Sql As String
            ArrRighe = New ArrayList

            Sql = "SELECT * FROM an_enti_fasceora WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') "
            Sql += " AND CLIEFATT='" & Utility.ValidateString(CodClieFatt, MatchType.SqlString) & "'"
            Sql += " AND CLIESPED='" & Utility.ValidateString(CodClieSped, MatchType.SqlString) & "'"


            Dim ODBCcmdIn As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ODBCcmdIn = New OdbcCommand(Sql, DBdata)
            Else
                ODBCcmdIn = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            RsDati = New OdbcDataAdapter(ODBCcmdIn)
            Tabella = New DataTable()
            RsDati.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()

            While RigheDati.MoveNext()
                ArrRighe.Add(RiempiStrutturaFasciaOraria(RigheDati))
            End While

            Return ArrRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection overload of the exact-key lookup. Returns Nothing on failure or when no row
    ''' matches.
    ''' </summary>
    Public Function PrelevaFasciaOraria(ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer) As FasciaOraria
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Fascia As FasciaOraria = PrelevaFasciaOraria(DBdata, Nothing, CodClieFatt, CodClieSped, CodIndirizzo)
            DBdata.Close()
            Return Fascia
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction, on the caller's open connection.
    ''' </summary>
    Public Function PrelevaFasciaOraria(ByRef DBdata As OdbcConnection, ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer) As FasciaOraria
        Try
            Return PrelevaFasciaOraria(DBdata, Nothing, CodClieFatt, CodClieSped, CodIndirizzo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up the row for the exact billing customer, shipping customer and address triple,
    ''' considering only rows whose STATO is blank or NULL. Rows with a blank shipping customer or
    ''' address 0 are not used as a fallback unless those are the values passed, so a missing exact
    ''' row yields Nothing.
    ''' </summary>
    Public Function PrelevaFasciaOraria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer) As FasciaOraria
        Try
            Dim RsDati As Odbc.OdbcDataAdapter
            Dim Tabella As DataTable
            Dim Sql As String


            PrelevaFasciaOraria = Nothing
            Sql = "SELECT * FROM an_enti_fasceora WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='') "
            Sql += " AND CLIEFATT='" & Utility.ValidateString(CodClieFatt, MatchType.SqlString) & "'"
            Sql += " AND CLIESPED='" & Utility.ValidateString(CodClieSped, MatchType.SqlString) & "'"
            ' The integer is concatenated directly, so 0 selects rows stored with CODICEINDI 0 but
            ' never rows where it is NULL.
            Sql += " AND CODICEINDI=" & CodIndirizzo

            Dim ODBCcmdIn As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ODBCcmdIn = New OdbcCommand(Sql, DBdata)
            Else
                ODBCcmdIn = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            RsDati = New OdbcDataAdapter(ODBCcmdIn)
            Tabella = New DataTable()
            RsDati.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()

            ' With duplicate matches, the last row read wins.
            While RigheDati.MoveNext()
                PrelevaFasciaOraria = RiempiStrutturaFasciaOraria(RigheDati)
            End While

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Own-connection overload. The connection is closed in Finally after the inner call returns.
    ''' </summary>
    Public Function RecuperaPrimaFasciOrariaRitiro(ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer) As FasciaOraria
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Return RecuperaPrimaFasciOrariaRitiro(DBdata, Nothing, CodClieFatt, CodClieSped, CodIndirizzo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Delegates with no transaction, on the caller's open connection.
    ''' </summary>
    Public Function RecuperaPrimaFasciOrariaRitiro(ByRef DBdata As OdbcConnection, ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer) As FasciaOraria
        Try
            Return RecuperaPrimaFasciOrariaRitiro(DBdata, Nothing, CodClieFatt, CodClieSped, CodIndirizzo)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same filter and ordering as PrelevaListaFasceOrarie but keeps only the first row,
    ''' which is the most specific slot for that billing customer, shipping customer and address.
    ''' Example: if only (S1,0) and ('',0) rows exist for the customer and S1 with address 5 is
    ''' requested, (S1,0) is returned. Returns Nothing when no row matches.
    ''' </summary>
    Public Function RecuperaPrimaFasciOrariaRitiro(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer) As FasciaOraria
        Try
            Dim RsDati As Odbc.OdbcDataAdapter
            Dim Tabella As DataTable
            Dim Sql As String


            RecuperaPrimaFasciOrariaRitiro = Nothing

            Sql = "SELECT * FROM an_enti_fasceora WHERE (DITTA='' OR DITTA IS NULL OR DITTA='" & Login.Azienda & "') "
            Sql += " AND CLIEFATT='" & Utility.ValidateString(CodClieFatt, MatchType.SqlString) & "'"
            Sql += " AND (CLIESPED IS NULL OR CLIESPED=''"
            If (CodClieSped & "").Trim() <> "" Then
                Sql += " OR CLIESPED='" & Utility.ValidateString(CodClieSped, MatchType.SqlString) & "'"
            End If
            Sql += ")"
            Sql += " AND (CODICEINDI IS NULL OR CODICEINDI=0"
            If (CodIndirizzo > 0) Then
                Sql += " OR CODICEINDI=" & CodIndirizzo
            End If
            Sql += ")"

            Sql += " ORDER BY CLIEFATT DESC,CLIESPED DESC ,CODICEINDI DESC "

            Dim ODBCcmdIn As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                ODBCcmdIn = New OdbcCommand(Sql, DBdata)
            Else
                ODBCcmdIn = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            RsDati = New OdbcDataAdapter(ODBCcmdIn)
            Tabella = New DataTable()
            RsDati.Fill(Tabella)

            Dim RigheDati As IEnumerator = Tabella.Rows.GetEnumerator()
            While RigheDati.MoveNext()
                RecuperaPrimaFasciOrariaRitiro = RiempiStrutturaFasciaOraria(RigheDati)
                ' Exit While stops after the first row, so the ORDER BY decides the result.
                Exit While
            End While
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and transaction, inserts the row, and commits only when the insert
    ''' reports success. The inner overload catches its own exceptions, so this Catch and its
    ''' Rollback run mainly when opening the connection, beginning the transaction or committing
    ''' fails.
    ''' </summary>
    Public Function InserisciFasciaOraria(ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer, ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String, ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim Esito As Boolean = InserisciFasciaOraria(DBdata, DBdataTran, CodClieFatt, CodClieSped, CodIndirizzo, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica)
            ' A False result is returned without a commit, and the connection is closed in
            ' Finally.
            If Esito Then DBdataTran.Commit()
            Return Esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Entry point for callers that manage the transaction themselves. The row becomes permanent
    ''' only when they commit.
    ''' </summary>
    Public Function InserisciFasciaOraria(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer, ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String, ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Boolean
        Try
            Return InserisciFasciaOraria_Dati(DBdata, DBdataTran, CodClieFatt, CodClieSped, CodIndirizzo, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one time-slot row owned by the current company with a blank STATO, so
    ''' PrelevaFasciaOraria can find it, and records the user, program and timestamp of the change.
    ''' The license check throws before any SQL is built. Both that exception and a zero-row result
    ''' end in the Catch, which logs and returns False.
    ''' </summary>
    Private Function InserisciFasciaOraria_Dati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer, ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String, ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Boolean
        Dim ODBCcmd As OdbcCommand
        Dim Sql As String

        Try
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Sql = "INSERT INTO an_enti_fasceora (INUSE,PRGINUSE,USERINUSE,PWUTENTE,PWDATA,PWPROGRAMMA,DITTA,STATO,CLIEFATT,CLIESPED,CODICEINDI,LUNEDI,MARTEDI,MERCOLEDI,GIOVEDI,VENERDI,SABATO,DOMENICA)"

            ' The row starts as not in use (INUSE 0, blank PRGINUSE), with the session id stored
            ' in USERINUSE.
            Sql += " VALUES(0,'','" & Login.SessionID & "',"

            Sql += "'" & Utility.ValidateString(Login.Utente & "", MatchType.SqlString) & "',"
            Sql += "CURRENT_TIMESTAMP,"
            Sql += "'" & Utility.ValidateString(Login.ApplicazioneDelTab & "", MatchType.SqlString) & "',"

            Sql += "'" & Utility.ValidateString(Login.Azienda & "", MatchType.SqlString) & "','',"
            Sql += "'" & Utility.ValidateString(CodClieFatt, MatchType.SqlString) & "',"
            Sql += "'" & Utility.ValidateString(CodClieSped, MatchType.SqlString) & "',"
            ' The address code is written as a bare number, so callers that want a generic row
            ' pass 0.
            Sql += "" & CodIndirizzo & ","
            Sql += "'" & Utility.ValidateString(Lunedi, MatchType.SqlString) & "',"
            Sql += "'" & Utility.ValidateString(Martedi, MatchType.SqlString) & "',"
            Sql += "'" & Utility.ValidateString(Mercoledi, MatchType.SqlString) & "',"
            Sql += "'" & Utility.ValidateString(Giovedi, MatchType.SqlString) & "',"
            Sql += "'" & Utility.ValidateString(Venerdi, MatchType.SqlString) & "',"
            Sql += "'" & Utility.ValidateString(Sabato, MatchType.SqlString) & "',"
            Sql += "'" & Utility.ValidateString(Domenica, MatchType.SqlString) & "')"


            ' The command always carries the given transaction, so the insert commits or rolls
            ' back with the caller's unit of work.
            ODBCcmd = New OdbcCommand(Sql, DBdata, DBdataTran)

            ' An affected count of zero or less is turned into an exception so that it shares the
            ' logging and the False return.
            If ODBCcmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_InserisciFasciaOraria_Dati")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens its own connection and transaction around ModificaFasciaOraria and commits only on
    ''' success. The Catch covers failures outside the inner call, which handles its own exceptions.
    ''' </summary>
    Public Function ModificaFasciaOraria(ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer, ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String, ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            DBdataTran = DBdata.BeginTransaction()
            Dim Esito As Boolean = ModificaFasciaOraria(DBdata, DBdataTran, CodClieFatt, CodClieSped, CodIndirizzo, Lunedi, Martedi, Mercoledi, Giovedi, Venerdi, Sabato, Domenica)
            If Esito Then DBdataTran.Commit()
            Return Esito
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State Then
                DBdata.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the seven weekday values and the audit columns of the row with the exact key
    ''' triple, leaving INUSE, STATO and the keys untouched. When no row matches, ExecuteNonQuery
    ''' returns 0 and the result is False, so this never inserts. Callers must choose between this
    ''' method and InserisciFasciaOraria.
    ''' </summary>
    Public Function ModificaFasciaOraria(ByRef DBdata As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer, ByVal Lunedi As String, ByVal Martedi As String, ByVal Mercoledi As String, ByVal Giovedi As String, ByVal Venerdi As String, ByVal Sabato As String, ByVal Domenica As String) As Boolean
        Try
            Dim ODBCcmd As OdbcCommand
            Dim Sql As String
            If Not Login.validLicense Then Throw New Exception("er_validLicence")

            Sql = "UPDATE an_enti_fasceora"
            Sql += " SET PWUTENTE='" & Utility.ValidateString(Login.Utente & "", MatchType.SqlString) & "',"
            Sql += " PWDATA=CURRENT_TIMESTAMP,"
            Sql += " PWPROGRAMMA='" & Login.ApplicazioneDelTab & "',"
            Sql += " LUNEDI='" & Utility.ValidateString(Lunedi & "", MatchType.SqlString) & "',"
            Sql += " MARTEDI='" & Utility.ValidateString(Martedi & "", MatchType.SqlString) & "',"
            Sql += " MERCOLEDI='" & Utility.ValidateString(Mercoledi & "", MatchType.SqlString) & "',"
            Sql += " GIOVEDI='" & Utility.ValidateString(Giovedi & "", MatchType.SqlString) & "',"
            Sql += " VENERDI='" & Utility.ValidateString(Venerdi & "", MatchType.SqlString) & "',"
            Sql += " SABATO='" & Utility.ValidateString(Sabato & "", MatchType.SqlString) & "',"
            Sql += " DOMENICA='" & Utility.ValidateString(Domenica & "", MatchType.SqlString) & "' "
            ' The WHERE clause matches on the three keys and on the current company or shared
            ' rows, so every such row is updated, whatever its STATO.
            Sql += " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            Sql += " AND CLIEFATT='" & Utility.ValidateString(CodClieFatt, MatchType.SqlString) & "'"
            Sql += " AND CLIESPED='" & Utility.ValidateString(CodClieSped, MatchType.SqlString) & "'"
            Sql += " AND CODICEINDI=" & CodIndirizzo



            ODBCcmd = New OdbcCommand(Sql, DBdata, DBDataTran)

            ' Zero affected rows is the not-found case and is reported as a failure.
            If ODBCcmd.ExecuteNonQuery() <= 0 Then
                Throw New Exception("er_ModificaFasciaOraria")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function
#End Region

End Class
