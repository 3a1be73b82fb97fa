' Reads, inserts and copies the activity rows of a practice stored in table dt_cespiti_prat_att.
' Each operation has up to three layers: a public overload that opens its own connection from
' Login.DBAziendaString (and, for writes, a transaction), an overload that takes an open
' connection, and the overload that takes a connection plus an optional transaction and runs the
' SQL. Reads fill a DataTable and turn each DataRow into an Attivita through
' RiempiStrutturaAttivitaPratica. Errors are logged with Utility.LogRecord and never rethrown to
' the caller; they come back as Nothing, -1 or False, so every caller must test the return value.
Imports PWKernel.FunzioniCommenti

Partial Public Class FunzioniCespiti

#Region "Variabili locali"

#End Region

#Region "Attività piano dei lavori"

    ''' <summary>
    ''' Riempie la ctruttura dell'attività a partire dalla riga dati
    ''' </summary>
    ''' <param name="RigheDati"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function RiempiStrutturaAttivitaPratica(ByVal RigheDati As IEnumerator) As Attivita

        ' The enumerator must already be positioned on a row by MoveNext; Current is a DataRow
        ' read by column name through late binding.
        Try

            ' Ditta is the only field forced to a trimmed string. Every other column is assigned
            ' as the raw object and converted by the property's type on assignment. A value that
            ' cannot be converted lands in the Catch below. PREZZODADEFINIRE is read into
            ' ConfermaPrz, not a property with the column's name.
            Return New Attivita With {.Chiave = CInt(RigheDati.Current("CHIAVE")),
                                      .Ditta = (RigheDati.Current("DITTA") & "").trim,
                                      .ChiavePratica = RigheDati.Current("CHIAVEPRATICA"),
                                      .Oggetto = RigheDati.Current("OGGETTO"),
                                      .Prodotto = RigheDati.Current("PRODOTTO"),
                                      .TipoRiga = RigheDati.Current("TIPORIGA"),
                                      .Cespite = RigheDati.Current("CESPITE"),
                                      .TipoAtt = RigheDati.Current("TIPOATT"),
                                      .CentroDiCosto = RigheDati.Current("CENTRODICOSTO"),
                                      .VoceDiCosto = RigheDati.Current("VOCEDICOSTO"),
                                      .Fornitore = RigheDati.Current("FORNITORE"),
                                      .DescFornitore = RigheDati.Current("DESCFORNITORE"),
                                      .Componenti = RigheDati.Current("COMPONENTI"),
                                      .QTANecessaria = RigheDati.Current("QTANECESSARIA"),
                                      .CUPrevisto = RigheDati.Current("CUPREVISTO"),
                                      .DataConsPrevista = RigheDati.Current("DATACONSPREVISTA"),
                                      .PeriodoConsPrevisto = RigheDati.Current("PERIODOCONSPREVISTO"),
                                      .Note = RigheDati.Current("NOTE"),
                                      .Valuta = RigheDati.Current("VALUTA"),
                                      .IncrementoVita = RigheDati.Current("INCREMENTOVITA"),
                                      .ConfermaPrz = RigheDati.Current("PREZZODADEFINIRE"),
                                      .Approvata = RigheDati.Current("APPROVATA"),
                                      .UM = RigheDati.Current("UM"),
                                      .Rateale = RigheDati.Current("RATEALE"),
                                      .PeriodoRate = RigheDati.Current("PERIODORATE"),
                                      .NumRate = RigheDati.Current("NUMRATE"),
                                      .DataInizioRate = RigheDati.Current("DATAINIZIORATE"),
                                      .Famiglia = RigheDati.Current("FAMIGLIA")
                                     }

        Catch ex As Exception
            ' On any conversion failure the row is logged and Nothing is returned. The list loops
            ' add that Nothing to their result as an ordinary entry, and the single-row reader
            ' returns it.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Restituisce la lista delle attività relative ad una pratica
    ''' </summary>
    ''' <param name="ChiavePratica"></param>
    ''' <param name="UsaDitta"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaAttivitaPratica(ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList

        ' The connection is declared outside the Try so the Finally block can still inspect and
        ' close it after an exception.
        Dim DBdata As New Odbc.OdbcConnection

        Try

            ' The connection string comes from the login state, so these self-contained overloads
            ' always read the current company database.
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RitornoListaAttività = RecuperaListaAttivitaPratica(DBdata, Nothing, ChiavePratica, UsaDitta, ModalitaRestituzione)

            ' The connection is closed here on success, and the Finally closes it again only if it
            ' is still open, which covers the exception path.
            DBdata.Close()

            Return RitornoListaAttività

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing, not an empty list, signals a failure. An empty ArrayList means the query
            ' ran and matched no rows.
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reuses a connection the caller already opened and runs without a transaction by passing
    ''' Nothing. The caller keeps ownership and must close the connection.
    ''' </summary>
    Public Function RecuperaListaAttivitaPratica(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList

        Try

            Return RecuperaListaAttivitaPratica(DBdata, Nothing, ChiavePratica, UsaDitta, ModalitaRestituzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Does the actual read: builds the query, binds it to the connection and optional transaction,
    ''' and maps every row in the table's row order.
    ''' </summary>
    Public Function RecuperaListaAttivitaPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiavePratica As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList

        Try

            ' The integer key is concatenated straight into the text. Only the company value goes
            ' through a positional parameter.
            Dim Sql As String = "SELECT * FROM dt_cespiti_prat_att WHERE CHIAVEPRATICA=" & ChiavePratica
            If UsaDitta Then
                ' The company filter keeps rows with no company (NULL or empty) as well as rows of
                ' Login.Azienda, so shared rows appear for every company.
                Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            'Fix 20190211 Ordinamento
            Sql = Sql & " ORDER BY OGGETTO, CENTRODICOSTO,VOCEDICOSTO"

            ' With ODBC a command on a connection that has a pending transaction must be given
            ' that transaction, so the command is built with or without it depending on
            ' DBdataTran.
            Dim CmdPrat As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CmdPrat = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                CmdPrat = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' ODBC binds parameters by position, not by name. This single parameter fills the only
            ' ? added above when UsaDitta is True. Appending "" turns a Nothing company into an
            ' empty string.
            If UsaDitta Then CmdPrat.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim DAprat As New Odbc.OdbcDataAdapter(CmdPrat)
            Dim DTprat As New DataTable

            ' Fill runs the query and loads the whole result into memory before any row is mapped.
            DAprat.Fill(DTprat)
            ' The rows are walked with a raw IEnumerator because RiempiStrutturaAttivitaPratica
            ' takes the enumerator and reads its Current row.
            Dim ReaderPrat As IEnumerator = DTprat.Rows.GetEnumerator
            Dim ListaAttività As New ArrayList

            Do While ReaderPrat.MoveNext = True

                ' Rows keep the ORDER BY of the query (OGGETTO, then CENTRODICOSTO, then
                ' VOCEDICOSTO), so callers get the activities already grouped.
                Dim Riga = RiempiStrutturaAttivitaPratica(ReaderPrat)
                ListaAttività.Add(Riga)

            Loop

            ' The list holds Attivita objects, or Nothing for rows that failed to map.
            Return ListaAttività

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing here also reaches the two outer overloads, which pass it through unchanged.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Restituisce la lista delle attività relative ad una pratica
    ''' </summary>
    ''' <param name="ChiavePratica"></param>
    ''' <param name="DittaDaUsare"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaListaAttivitaPraticaConDitta(ByVal ChiavePratica As Integer, ByVal DittaDaUsare As String, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList

        ' Same pattern as RecuperaListaAttivitaPratica, but the company to filter on is passed in
        ' rather than taken from the login.
        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            ' Passes Nothing as the transaction, so the read runs directly on the new connection.
            Dim RitornoListaAttività = RecuperaListaAttivitaPraticaConDitta(DBdata, Nothing, ChiavePratica, DittaDaUsare, ModalitaRestituzione)

            DBdata.Close()

            Return RitornoListaAttività

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Variant for a caller that already holds an open connection, with no transaction. The caller
    ''' keeps ownership of the connection.
    ''' </summary>
    Public Function RecuperaListaAttivitaPraticaConDitta(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiavePratica As Integer, ByVal DittaDaUsare As String, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList

        Try

            Return RecuperaListaAttivitaPraticaConDitta(DBdata, Nothing, ChiavePratica, DittaDaUsare, ModalitaRestituzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' The company filter depends on the value of DittaDaUsare instead of a flag. A blank or
    ''' Nothing value disables the filter, so rows of every company are returned.
    ''' </summary>
    Public Function RecuperaListaAttivitaPraticaConDitta(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiavePratica As Integer, ByVal DittaDaUsare As String, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As ArrayList

        Try

            Dim Sql As String = "SELECT * FROM dt_cespiti_prat_att WHERE CHIAVEPRATICA=" & ChiavePratica
            ' Appending "" and trimming treats Nothing and whitespace alike. For example "  "
            ' trims to "" and adds no DITTA condition, while "01" adds it.
            If (DittaDaUsare & "").Trim <> "" Then
                Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            'Fix 20190211 Ordinamento
            Sql = Sql & " ORDER BY OGGETTO, CENTRODICOSTO,VOCEDICOSTO"

            Dim CmdPrat As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CmdPrat = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                CmdPrat = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' The same blank test must guard both the SQL text and the parameter, or the count of
            ' ? and the count of bound values would differ.
            If (DittaDaUsare & "").Trim <> "" Then CmdPrat.Parameters.AddWithValue("DITTA", DittaDaUsare)

            Dim DAprat As New Odbc.OdbcDataAdapter(CmdPrat)
            Dim DTprat As New DataTable

            DAprat.Fill(DTprat)
            ' Mapping and ordering match RecuperaListaAttivitaPratica exactly, and so does the
            ' Nothing entry for a row that fails to map.
            Dim ReaderPrat As IEnumerator = DTprat.Rows.GetEnumerator
            Dim ListaAttività As New ArrayList

            Do While ReaderPrat.MoveNext = True

                Dim Riga = RiempiStrutturaAttivitaPratica(ReaderPrat)
                ListaAttività.Add(Riga)

            Loop

            Return ListaAttività

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Restituisce le informazioni relative all'attività (riga della pratica)
    ''' </summary>
    ''' <param name="ChiaveAttivita"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RecuperaAttivitaPratica(ByVal ChiaveAttivita As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As Attivita

        ' Opens its own connection to read a single activity by its key. The key field CHIAVE is
        ' the same one RiempiStrutturaAttivitaPratica reads as Chiave.
        Dim DBdata As New Odbc.OdbcConnection

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            Dim RmvAttivita = RecuperaAttivitaPratica(DBdata, Nothing, ChiaveAttivita, UsaDitta, ModalitaRestituzione)

            DBdata.Close()

            Return RmvAttivita

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Single-row read on a caller's open connection, with no transaction.
    ''' </summary>
    Public Function RecuperaAttivitaPratica(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveAttivita As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As Attivita

        Try

            Return RecuperaAttivitaPratica(DBdata, Nothing, ChiaveAttivita, UsaDitta, ModalitaRestituzione)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Filters on CHIAVE instead of CHIAVEPRATICA and applies the same optional company filter as
    ''' the list readers.
    ''' </summary>
    Public Function RecuperaAttivitaPratica(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveAttivita As Integer, ByVal UsaDitta As Boolean, Optional ByVal ModalitaRestituzione As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As Attivita

        Try

            Dim Sql As String = "SELECT * FROM dt_cespiti_prat_att WHERE CHIAVE=" & ChiaveAttivita
            If UsaDitta Then
                Sql = Sql & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            End If

            Dim CmdPrat As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                CmdPrat = New Odbc.OdbcCommand(Sql, DBdata)
            Else
                CmdPrat = New Odbc.OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            If UsaDitta Then CmdPrat.Parameters.AddWithValue("DITTA", Login.Azienda & "")

            Dim DAprat As New Odbc.OdbcDataAdapter(CmdPrat)
            Dim DTprat As New DataTable

            DAprat.Fill(DTprat)
            Dim ReaderPrat As IEnumerator = DTprat.Rows.GetEnumerator
            ' The result starts as a new empty Attivita. When no row matches, that object is
            ' returned as it is, not Nothing, and CopiaAttivitaPratica checks its Chiave to detect
            ' this case.
            Dim Attività As New Attivita

            ' The loop overwrites the result for each row, so if several rows matched, the last
            ' one read would be the one returned.
            Do While ReaderPrat.MoveNext = True

                Attività = RiempiStrutturaAttivitaPratica(ReaderPrat)

            Loop

            ' Nothing is returned only when the query or the mapping throws.
            Return Attività

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserisce una nuova attività, passando la chiave pratica
    ''' </summary>
    ''' <param name="ChiavePratica"></param>
    ''' <param name="Oggetto"></param>
    ''' <param name="Prodotto"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InserisciAttivitaPratica(ByVal ChiavePratica As Integer,
                                             ByVal Note As String,
                                             ByVal Prodotto As String,
                                             ByVal TipoRiga As TipoRigaPratica,
                                             ByVal Cespite As String,
                                             ByVal TipoAtt As String,
                                             ByVal Fornitore As String,
                                             ByVal DescFornitore As String,
                                             ByVal CentroDiCosto As String,
                                             ByVal VoceDiCosto As String,
                                             ByVal Componenti As String,
                                             ByVal QtaNecessaria As Decimal,
                                             ByVal CUPrevisto As Decimal,
                                             ByVal DataConsPrevista As Integer,
                                             ByVal PeriodoConsPrevisto As String,
                                             ByVal Oggetto As String,
                                             ByVal Valuta As String,
                                             ByVal IncrementoVita As Integer,
                                             ByVal PrezzoDaDefinire As TelnoVan.TelnoVan.StatoConfermaPrezzo,
                                             ByVal UM As String,
                                             ByVal UsaDitta As Boolean,
                                             ByVal Rateale As Boolean,
                                             ByVal PeriodoRate As TelnoVan.TelnoVan.Periodo,
                                             ByVal NumRate As Integer,
                                             ByVal DataInizioRate As Integer,
                                             ByVal Famiglia As String) As Integer

        ' Opens a connection and a transaction of its own, so the insert, the key lookup and the
        ' asset link either commit together or are rolled back together.
        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction must exist before the inner overload runs, because its commands are
            ' bound to it.
            DBdataTran = DBdata.BeginTransaction

            Dim ChiaveAttività = InserisciAttivitaPratica(DBdata, DBdataTran, ChiavePratica, Note,
                                                           Prodotto, TipoRiga, Cespite, TipoAtt, Fornitore, DescFornitore,
                                                           CentroDiCosto, VoceDiCosto, Componenti, QtaNecessaria, CUPrevisto, DataConsPrevista, PeriodoConsPrevisto,
                                                           Oggetto, Valuta, IncrementoVita, PrezzoDaDefinire, UM, UsaDitta, Rateale, PeriodoRate, NumRate, DataInizioRate, Famiglia)

            ' The inner overload reports every failure as -1, never as an exception. Throwing here
            ' is what turns that result into a rollback.
            If ChiaveAttività <= 0 Then
                Throw New Exception("Er_Insert")
            Else

                ' Commit happens only after a positive key is returned, which means the insert,
                ' the key lookup and, where run, aggCespitiSuPratica all succeeded.
                DBdataTran.Commit()
                DBdata.Close()

                Return ChiaveAttività
            End If

        Catch ex As Exception
            ' The rollback is guarded because the exception may come from Open or
            ' BeginTransaction, before a transaction exists.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Does the work inside a transaction the caller supplies, and never commits or rolls back
    ''' itself. A caller that gets -1 must roll back its own transaction.
    ''' </summary>
    Public Function InserisciAttivitaPratica(ByRef DBdata As Odbc.OdbcConnection,
                                             ByRef DBdataTran As Odbc.OdbcTransaction,
                                             ByVal ChiavePratica As Integer,
                                             ByVal Note As String,
                                             ByVal Prodotto As String,
                                             ByVal TipoRiga As TipoRigaPratica,
                                             ByVal Cespite As String,
                                             ByVal TipoAtt As String,
                                             ByVal Fornitore As String,
                                             ByVal DescFornitore As String,
                                             ByVal CentroDiCosto As String,
                                             ByVal VoceDiCosto As String,
                                             ByVal Componenti As String,
                                             ByVal QtaNecessaria As Decimal,
                                             ByVal CUPrevisto As Decimal,
                                             ByVal DataConsPrevista As Integer,
                                             ByVal PeriodoConsPrevisto As String,
                                             ByVal Oggetto As String,
                                             ByVal Valuta As String,
                                             ByVal IncrementoVita As Integer,
                                             ByVal PrezzoDaDefinire As TelnoVan.TelnoVan.StatoConfermaPrezzo,
                                             ByVal UM As String,
                                             ByVal UsaDitta As Boolean,
                                             ByVal Rateale As Boolean,
                                             ByVal PeriodoRate As TelnoVan.TelnoVan.Periodo,
                                             ByVal NumRate As Integer,
                                             ByVal DataInizioRate As Integer,
                                             ByVal Famiglia As String) As Integer

        Try

            'Costruisce la query sql di inserimento
            Dim SqlQuery As String = "INSERT INTO dt_cespiti_prat_att (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVEPRATICA,NOTE,PRODOTTO,TIPORIGA,CESPITE,TIPOATT,FORNITORE,DESCFORNITORE,COMPONENTI,CENTRODICOSTO,VOCEDICOSTO,QTANECESSARIA,CUPREVISTO,DATACONSPREVISTA,PERIODOCONSPREVISTO,OGGETTO,VALUTA,INCREMENTOVITA,PREZZODADEFINIRE,APPROVATA,UM,RATEALE,PERIODORATE,NUMRATE,DATAINIZIORATE,FAMIGLIA)"
            ' INUSE, USERINUSE and PRGINUSE start as 0 and empty strings, and PWDATA is set by the
            ' database clock, not the client.
            SqlQuery = SqlQuery & " VALUES(" & 0 & ",'','',CURRENT_TIMESTAMP,?,?,"
            ' DITTA becomes a ? placeholder only when UsaDitta is True; otherwise an empty string
            ' literal is written, and the matching parameter below is also skipped.
            If UsaDitta Then SqlQuery = SqlQuery & "?," Else SqlQuery = SqlQuery & "'',"
            SqlQuery = SqlQuery & "''" & ","
            ' ChiavePratica, TipoRiga and the numeric fields are concatenated as literals. The
            ' remaining string fields go through ? placeholders, and their order in the VALUES
            ' list must match the AddWithValue order below.
            SqlQuery = SqlQuery & ChiavePratica & ","
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & "?,"
            ' The TipoRiga enum is written into the text as a quoted literal rather than bound as
            ' a parameter.
            SqlQuery = SqlQuery & "'" & TipoRiga & "',"
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & "?,"
            ' Values are rounded to 6 decimals and any comma is replaced with a dot, so the
            ' literal stays valid SQL under a culture that uses a decimal comma. For example
            ' 12.3456789 becomes "12,345679" under Italian settings and is written as 12.345679.
            SqlQuery = SqlQuery & Math.Round(QtaNecessaria, 6).ToString.Replace(",", ".") & ","
            SqlQuery = SqlQuery & Math.Round(CUPrevisto, 6).ToString.Replace(",", ".") & ","
            SqlQuery = SqlQuery & DataConsPrevista & ","
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & IncrementoVita & ","
            SqlQuery = SqlQuery & PrezzoDaDefinire & ","
            ' APPROVATA is always written as the literal -1 for a new row, whatever the source. A
            ' copy made by CopiaAttivitaPratica therefore does not keep the source's Approvata
            ' value.
            SqlQuery = SqlQuery & -1 & ","
            SqlQuery = SqlQuery & "?,"
            SqlQuery = SqlQuery & Utility.Convert_BooleanToInt(Rateale) & ","
            SqlQuery = SqlQuery & PeriodoRate & ","
            SqlQuery = SqlQuery & NumRate & ","
            SqlQuery = SqlQuery & DataInizioRate & ","
            SqlQuery = SqlQuery & "?"
            SqlQuery = SqlQuery & ")"

            ' The command is bound to the caller's transaction, so the following MAX(CHIAVE) query
            ' sees this uncommitted row.
            Dim CMD As New Odbc.OdbcCommand(SqlQuery, DBdata, DBdataTran)
            ' The values are bound in the order of the ? placeholders: PWUTENTE, PWPROGRAMMA, the
            ' optional DITTA, then NOTE through FAMIGLIA. Moving a line here without moving its
            ' placeholder shifts every later value into the wrong column.
            CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
            CMD.Parameters.AddWithValue("PWPROGRAMMA", Login.ApplicazioneDelTab & "")
            If UsaDitta Then CMD.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            ' Free-text fields are filtered by Utility.ValidateString with NoDouble, and code-like
            ' fields with NoSimbols. TIPOATT, FORNITORE, CENTRODICOSTO, VOCEDICOSTO and UM are
            ' bound without that filter.
            CMD.Parameters.AddWithValue("NOTE", Utility.ValidateString(Note & "", TelnoVan.TelnoVan.MatchType.NoDouble) & "")
            CMD.Parameters.AddWithValue("PRODOTTO", Utility.ValidateString(Prodotto, TelnoVan.TelnoVan.MatchType.NoSimbols) & "")
            CMD.Parameters.AddWithValue("CESPITE", Utility.ValidateString(Cespite, TelnoVan.TelnoVan.MatchType.NoSimbols) & "")
            CMD.Parameters.AddWithValue("TIPOATT", TipoAtt & "")
            CMD.Parameters.AddWithValue("FORNITORE", Fornitore & "")
            CMD.Parameters.AddWithValue("DESCFORNITORE", Utility.ValidateString(DescFornitore & "", TelnoVan.TelnoVan.MatchType.NoDouble) & "")
            CMD.Parameters.AddWithValue("COMPONENTI", Utility.ValidateString(Componenti & "", TelnoVan.TelnoVan.MatchType.NoDouble) & "")
            CMD.Parameters.AddWithValue("CENTRODICOSTO", CentroDiCosto & "")
            CMD.Parameters.AddWithValue("VOCEDICOSTO", VoceDiCosto & "")
            CMD.Parameters.AddWithValue("PERIODOCONSPREVISTO", Utility.ValidateString(PeriodoConsPrevisto & "", TelnoVan.TelnoVan.MatchType.NoSimbols) & "")
            CMD.Parameters.AddWithValue("OGGETTO", Utility.ValidateString(Oggetto & "", TelnoVan.TelnoVan.MatchType.NoSimbols) & "")
            CMD.Parameters.AddWithValue("VALUTA", Utility.ValidateString(Valuta & "", TelnoVan.TelnoVan.MatchType.NoSimbols) & "")
            CMD.Parameters.AddWithValue("UM", UM & "")
            CMD.Parameters.AddWithValue("FAMIGLIA", Utility.ValidateString(Famiglia & "", TelnoVan.TelnoVan.MatchType.NoSimbols) & "")
            ' Any affected-row count other than 1 counts as a failed insert and ends in the Catch,
            ' which returns -1.
            If CMD.ExecuteNonQuery <> 1 Then
                Throw New Exception
            Else
                'Fix 20170622 (reperisce l'ultima chiave inserita)

                SqlQuery = "SELECT MAX(CHIAVE) FROM dt_cespiti_prat_att WHERE CHIAVEPRATICA=? AND PWUTENTE=?"
                ' The new key is taken as the highest CHIAVE among rows of the same practice
                ' written by the same user and matching the same company filter, inside the same
                ' transaction. This relies on CHIAVE growing with each insert. Without UsaDitta
                ' the company is not filtered.
                If UsaDitta Then
                    ' The key lookup reuses the company filter of the insert, so that it considers
                    ' only rows the current company can see.
                    SqlQuery = SqlQuery & " AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
                End If

                CMD = New Odbc.OdbcCommand(SqlQuery, DBdata, DBdataTran)
                CMD.Parameters.AddWithValue("CHIAVEPRATICA", ChiavePratica)
                CMD.Parameters.AddWithValue("PWUTENTE", Login.Utente & "")
                If UsaDitta Then CMD.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                ' ExecuteScalar returns an Object, and it is converted implicitly to Integer here.
                Dim ChiaveAttivita As Integer = CMD.ExecuteScalar

                'Fix 20170811 Aggancia il cespite al piano dei lavori
                If TipoRiga <> TipoRigaPratica.Asset Then
                    ' For rows whose type is not Asset, the practice is linked to the given
                    ' Cespite through aggCespitiSuPratica inside the same transaction. A False
                    ' result is raised as an error that carries the new key.
                    If Not aggCespitiSuPratica(DBdata, DBdataTran, ChiavePratica, Cespite, "", UsaDitta) Then
                        Throw New Exception("er_aggCespitiSuPratica_" & ChiaveAttivita)
                    End If
                End If

                ' A positive key returned here still depends on the caller committing the
                ' transaction.
                Return ChiaveAttivita

            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Returning -1 rather than rethrowing leaves the decision to roll back with the
            ' caller.
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Creates NumeroCopies duplicates of one activity in a single transaction, so either all the
    ''' copies are saved or none are.
    ''' </summary>
    Public Function CopiaAttivitaPratica(ByVal ChiaveAttivita As Integer, ByVal UsaDitta As Boolean, ByVal NumeroCopie As Integer) As Boolean

        Dim DBdata As New Odbc.OdbcConnection
        Dim DBdataTran As Odbc.OdbcTransaction = Nothing

        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' One transaction spans every copy, so a failure on copy 3 of 5 also undoes copies 1
            ' and 2.
            DBdataTran = DBdata.BeginTransaction

            ' The inner overload reports failure as False, and throwing here routes that result to
            ' the rollback in the Catch.
            If Not CopiaAttivitaPratica(DBdata, DBdataTran, ChiaveAttivita, UsaDitta, NumeroCopie) Then
                Throw New Exception("er_CopiaAttivitaPratica_" & ChiaveAttivita)
            Else

                DBdataTran.Commit()
                DBdata.Close()

                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The exception is logged first, then the rollback runs only if BeginTransaction got
            ' as far as creating the transaction.
            If DBdataTran IsNot Nothing Then DBdataTran.Rollback()
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Reads the source activity and inserts it NumeroCopie times through the caller's connection
    ''' and transaction. It returns False on the first failed copy without undoing the earlier ones;
    ''' the caller's rollback handles that.
    ''' </summary>
    Public Function CopiaAttivitaPratica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal ChiaveAttivita As Integer, ByVal UsaDitta As Boolean, ByVal NumeroCopie As Integer) As Boolean

        Try

            ' The source is read through the overload that opens its own connection, so this read
            ' runs outside DBDataTran and does not see uncommitted changes made in that
            ' transaction.
            Dim ArmAttivita = RecuperaAttivitaPratica(ChiaveAttivita, UsaDitta)

            ' A source that is not found comes back as an empty Attivita whose Chiave is tested
            ' here. A Nothing result makes this line throw, which the Catch also turns into False.
            If ArmAttivita.Chiave <= 0 Then
                Throw New Exception("er_RecuperaAttivitaPratica_" & ChiaveAttivita)
            Else

                ' With NumeroCopie of zero or less the loop body never runs, and the method
                ' returns True with nothing inserted.
                For k = 1 To NumeroCopie
                    ' Every field is copied from the source except ApprovATA, which the insert
                    ' always sets to -1, and the company, which follows the UsaDitta flag. Each
                    ' copy gets its own new key and its own call to aggCespitiSuPratica when it is
                    ' not an Asset row.
                    If InserisciAttivitaPratica(DBData, DBDataTran, ArmAttivita.ChiavePratica, ArmAttivita.Note, ArmAttivita.Prodotto, ArmAttivita.TipoRiga, ArmAttivita.Cespite, ArmAttivita.TipoAtt,
                                            ArmAttivita.Fornitore, ArmAttivita.DescFornitore, ArmAttivita.CentroDiCosto, ArmAttivita.VoceDiCosto, ArmAttivita.Componenti,
                                            ArmAttivita.QTANecessaria, ArmAttivita.CUPrevisto, ArmAttivita.DataConsPrevista, ArmAttivita.PeriodoConsPrevisto,
                                            ArmAttivita.Oggetto, ArmAttivita.Valuta, ArmAttivita.IncrementoVita, ArmAttivita.ConfermaPrz, ArmAttivita.UM, UsaDitta, ArmAttivita.Rateale,
                                            ArmAttivita.PeriodoRate, ArmAttivita.NumRate, ArmAttivita.DataInizioRate, ArmAttivita.Famiglia) <= 0 Then

                        Throw New Exception("er_InserisciAttivitaPratica_" & ArmAttivita.Chiave & "_Copia_" & k)

                    End If
                Next

                ' True means every copy was inserted, but nothing is saved until the caller
                ' commits the transaction.
                Return True
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

#End Region

End Class
