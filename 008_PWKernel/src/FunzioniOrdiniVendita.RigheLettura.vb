' Reads sales order rows from dt_ordven_rows by order key, product code, row key or most recent
' entry. Each DataRow becomes a RigaOrdine through RiempiStrutturaRigaOrdine, and notes from
' RecuperaNoteRigaOrdineVendita can be attached on request. Most lookups come in three overloads:
' one opens and closes its own connection from Login.DBAziendaString, one takes a connection, and
' one also takes a transaction and does the work. Row-type filters pass through
' ValoriFiltroTipoRiga, SegnapostiTipoRiga and AggiungiParametriTipoRiga, which must be used
' together so each "?" receives its value in position. Public methods log any error and return
' Nothing.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Returns the rows with STATO exactly '' for one order key, narrowed by any optional filters
    ''' that are set. A NULL STATO does not match. An empty result is an empty list, while Nothing
    ''' means an error was logged.
    ''' </summary>
    Public Function RecuperaRigheOrdineVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, Optional ByVal FiltroProdotto As String = "", Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal CercaAvanzAllestimento As String = "", Optional ByVal CercaAvanzBollettazione As String = "", Optional ByVal CercaAvanzFatturazione As String = "", Optional ByVal DataXApprDa As Integer = 0, Optional ByVal DataXApprA As Integer = 0) As ArrayList

        Try
            Dim Righe As New ArrayList
            ' ChiaveOrdine is an Integer, so its text form goes straight into the SQL. Only the
            ' row-type filter is bound through parameters; the other filters are written into the
            ' text.
            Dim SQL As String = "SELECT * FROM dt_ordven_rows " &
              "WHERE STATO='' " &
              "AND CHIAVEORDINE=" & ChiaveOrdine
            ' This stays Nothing when no row-type filter is given, so AggiungiParametriTipoRiga
            ' adds no parameters and the SQL contains no "?".
            Dim ValoriTipoRiga As System.Collections.Generic.List(Of Object) = Nothing
            If FiltroTipoRiga <> "" Then
                ValoriTipoRiga = ValoriFiltroTipoRiga(FiltroTipoRiga)
                ' One "?" is written per parsed value, so "1,5" gives IN (?,?). The values are
                ' bound later in the same order.
                SQL = SQL & " AND TIPORIGA IN (" & SegnapostiTipoRiga(ValoriTipoRiga) & ")"
            End If

            If FiltroProdotto <> "" Then
                ' The trimmed, validated text is searched as a substring of either CODICEARTICOLO
                ' or DESCRIZIONEARTICOLO. The parentheses keep the OR from escaping the
                ' surrounding AND conditions.
                SQL = SQL & " AND (CODICEARTICOLO LIKE '%" & Utility.ValidateString((FiltroProdotto & "").Trim, TelnoVan.TelnoVan.MatchType.None) &
               "%' OR DESCRIZIONEARTICOLO LIKE '%" & Utility.ValidateString((FiltroProdotto & "").Trim, TelnoVan.TelnoVan.MatchType.None) & "%')"
            End If

            ' Each progress filter is an exact match, and IsNotEmpty skips it when it is left at
            ' the default.
            If CercaAvanzAllestimento.IsNotEmpty Then
                SQL = SQL & " AND AVANZAMENTOALLESTIMENTO = '" & Utility.ValidateSQL(CercaAvanzAllestimento) & "'"
            End If

            If CercaAvanzBollettazione.IsNotEmpty Then
                SQL = SQL & " AND AVANZAMENTOBOLLETTAZIONE = '" & Utility.ValidateSQL(CercaAvanzBollettazione) & "'"
            End If

            If CercaAvanzFatturazione.IsNotEmpty Then
                SQL = SQL & " AND AVANZAMENTOFATTURAZIONE = '" & Utility.ValidateSQL(CercaAvanzFatturazione) & "'"
            End If

            ' Each approval-date bound is added only when Utility.IsDate accepts the Integer, so
            ' either end may be left open. Both bounds are inclusive.
            If Utility.IsDate(DataXApprDa) Then
                SQL = SQL & " AND DATAXAPPR >= " & DataXApprDa
            End If

            If Utility.IsDate(DataXApprA) Then
                SQL = SQL & " AND DATAXAPPR <= " & DataXApprA
            End If

            ' The returned list keeps this order, and CODICEARTICOLO breaks any ties left by the
            ' other keys.
            SQL = SQL & " ORDER BY ORDINAMENTO, PROMOZIONE DESC, DISTINTABASE DESC, CODICEARTICOLO"
            Dim Comando As Odbc.OdbcCommand = Nothing
            ' A command on a connection with an open transaction has to be enlisted in that
            ' transaction before it can run.
            If DBdataTran IsNot Nothing Then
                Comando = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            Else
                Comando = New Odbc.OdbcCommand(SQL, DBdata)
            End If
            ' This must run after the command is built and before Fill. A Nothing list adds
            ' nothing.
            AggiungiParametriTipoRiga(Comando, ValoriTipoRiga)
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Comando)
            Dim dt As DataTable = New DataTable
            ' Fill loads every row and releases its reader first, so the note lookups below can
            ' reuse the same connection and transaction.
            da.Fill(dt)
            Dim Riga As DataRow
            For Each Riga In dt.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    ' This costs one extra lookup per row, and only when notes are requested.
                    ' Otherwise Note stays Nothing.
                    Note = RecuperaNoteRigaOrdineVendita(DBdata, DBdataTran, Riga("CHIAVE"), ModalitaRecuperaNote)
                End If
                Righe.Add(RiempiStrutturaRigaOrdine(Riga, Note))
            Next
            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection and delegates the work. The Finally block closes the connection
    ''' even when something throws before the explicit Close.
    ''' </summary>
    Public Function RecuperaRigheOrdineVenditaNonFatturati(ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Dim DBDati As New Odbc.OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ris As ArrayList = RecuperaRigheOrdineVenditaNonFatturati(DBDati, ChiaveOrdine, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
            DBDati.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function
    Public Function RecuperaRigheOrdineVenditaNonFatturati(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList

        Try
            Return RecuperaRigheOrdineVenditaNonFatturati(DBdata, Nothing, ChiaveOrdine, FiltroProdotto, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like RecuperaRigheOrdineVendita without the progress and date filters, and it always
    ''' excludes rows already invoiced with 'C'.
    ''' </summary>
    Public Function RecuperaRigheOrdineVenditaNonFatturati(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal FiltroProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As ArrayList


        Try
            Dim Righe As New ArrayList
            Dim SQL As String = "SELECT * FROM dt_ordven_rows " &
              "WHERE STATO='' AND CHIAVEORDINE=" & ChiaveOrdine & " AND AVANZAMENTOFATTURAZIONE <>'C' "
            Dim ValoriTipoRiga As System.Collections.Generic.List(Of Object) = Nothing
            If FiltroTipoRiga <> "" Then
                ValoriTipoRiga = ValoriFiltroTipoRiga(FiltroTipoRiga)
                SQL = SQL & " AND TIPORIGA IN (" & SegnapostiTipoRiga(ValoriTipoRiga) & ")"
            End If
            If FiltroProdotto <> "" Then
                SQL = SQL & " AND (CODICEARTICOLO LIKE '%" & Utility.ValidateString((FiltroProdotto & "").Trim, TelnoVan.TelnoVan.MatchType.None) &
                  "%' OR DESCRIZIONEARTICOLO LIKE '%" & Utility.ValidateString((FiltroProdotto & "").Trim, TelnoVan.TelnoVan.MatchType.None) & "%')"
            End If
            SQL = SQL & " ORDER BY ORDINAMENTO,PROMOZIONE DESC ,DISTINTABASE DESC,CODICEARTICOLO "
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                Comando = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            Else
                Comando = New Odbc.OdbcCommand(SQL, DBdata)
            End If
            AggiungiParametriTipoRiga(Comando, ValoriTipoRiga)
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Comando)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            Dim Riga As DataRow
            For Each Riga In dt.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = RecuperaNoteRigaOrdineVendita(DBdata, DBdataTran, Riga("CHIAVE"), ModalitaRecuperaNote)
                End If
                Righe.Add(RiempiStrutturaRigaOrdine(Riga, Note))
            Next
            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaRigheOrdineVendita_DaCodiceProdotto(ByVal CodiceProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal SoloRigheConResiduo As Boolean, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal FiltroCausaliIncluse As String = "", Optional ByVal FiltroCausaliEscluse As String = "") As ArrayList

        Dim DBDati As New Odbc.OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ris As ArrayList = RecuperaRigheOrdineVendita_DaCodiceProdotto(DBDati, CodiceProdotto, RecuperaNote, ModalitaRecuperaNote, SoloRigheConResiduo, FiltroTipoRiga, FiltroCausaliIncluse, FiltroCausaliEscluse)
            DBDati.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function
    Public Function RecuperaRigheOrdineVendita_DaCodiceProdotto(ByRef DBdata As Odbc.OdbcConnection, ByVal CodiceProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal SoloRigheConResiduo As Boolean, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal FiltroCausaliIncluse As String = "", Optional ByVal FiltroCausaliEscluse As String = "") As ArrayList


        Try
            Return RecuperaRigheOrdineVendita_DaCodiceProdotto(DBdata, Nothing, CodiceProdotto, RecuperaNote, ModalitaRecuperaNote, SoloRigheConResiduo, FiltroTipoRiga, FiltroCausaliIncluse, FiltroCausaliEscluse)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Finds open rows across all orders for one exact product code, sorted by delivery date. It
    ''' can be limited to rows that still have quantity left to ship.
    ''' </summary>
    Public Function RecuperaRigheOrdineVendita_DaCodiceProdotto(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodiceProdotto As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, ByVal SoloRigheConResiduo As Boolean, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal FiltroCausaliIncluse As String = "", Optional ByVal FiltroCausaliEscluse As String = "") As ArrayList

        Try
            Dim Righe As New ArrayList
            ' The product code is bound as the first "?", so its parameter has to be added before
            ' the row-type parameters.
            Dim SQL As String = "SELECT * FROM dt_ordven_rows WHERE STATO='' AND CODICEARTICOLO=?"
            Dim ValoriTipoRiga As System.Collections.Generic.List(Of Object) = Nothing
            If FiltroTipoRiga <> "" Then
                ValoriTipoRiga = ValoriFiltroTipoRiga(FiltroTipoRiga)
                SQL = SQL & " AND TIPORIGA IN (" & SegnapostiTipoRiga(ValoriTipoRiga) & ")"
            End If
            ' Each causal list is comma-separated text turned into quoted literals: quotes are
            ' doubled first, then each comma becomes ','. For example, "V1,V2" gives IN
            ' ('V1','V2'). Spaces are kept, so "V1, V2" gives ' V2'.
            If FiltroCausaliIncluse <> "" Then SQL = SQL & " AND CAUSALE IN ('" & FiltroCausaliIncluse.Replace("'", "''").Replace(",", "','") & "')"
            If FiltroCausaliEscluse <> "" Then SQL = SQL & " AND CAUSALE NOT IN ('" & FiltroCausaliEscluse.Replace("'", "''").Replace(",", "','") & "')"

            If SoloRigheConResiduo Then
                ' The residual quantity must be positive. A QUANTITA of 10 with 3 prepared and 5
                ' shipped leaves 2 and passes, while 10, 3 and 7 leave 0 and the row is dropped.
                ' All three conditions apply together.
                SQL = SQL & " AND (QUANTITA - QUANTITAALLESTIMENTO - QUANTITABOLLETTAZIONE) > 0 "
                SQL = SQL & " AND SALDATO='false'"
                SQL = SQL & " AND AVANZAMENTOBOLLETTAZIONE<>'C'"
            End If
            SQL = SQL & " ORDER BY DATACONSEGNACONFERMATA,DATACONSEGNARICHIESTA,ORDINAMENTO"
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran IsNot Nothing Then
                Comando = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            Else
                Comando = New Odbc.OdbcCommand(SQL, DBdata)
            End If
            ' If() turns a Nothing code into "", so the parameter always has a value. ODBC ignores
            ' the name and binds by position.
            Comando.Parameters.AddWithValue("@CODICEARTICOLO", If(CodiceProdotto, ""))
            AggiungiParametriTipoRiga(Comando, ValoriTipoRiga)
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Comando)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            Dim Riga As DataRow
            For Each Riga In dt.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = RecuperaNoteRigaOrdineVendita(DBdata, DBdataTran, Riga("CHIAVE"), ModalitaRecuperaNote)
                End If
                Righe.Add(RiempiStrutturaRigaOrdine(Riga, Note))
            Next
            Return Righe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    Public Function RecuperaRigaOrdineVendita(ByVal Chiave As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota) As RigaOrdine

        Dim DBdati As New Odbc.OdbcConnection
        Try
            DBdati.ConnectionString = Login.DBAziendaString
            DBdati.Open()
            Dim Ris As RigaOrdine = RecuperaRigaOrdineVendita(DBdati, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
            DBdati.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdati.State <> ConnectionState.Closed Then DBdati.Close()
        End Try
    End Function
    Public Function RecuperaRigaOrdineVendita(ByRef DBdata As Odbc.OdbcConnection, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaOrdine

        Try
            Return RecuperaRigaOrdineVendita(DBdata, Nothing, Chiave, RecuperaNote, ModalitaRecuperaNote)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up one row by CHIAVE for the current company only. STATO is not checked, so a row in
    ''' any state is returned.
    ''' </summary>
    Public Function RecuperaRigaOrdineVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal Chiave As Integer, Optional ByVal RecuperaNote As Boolean = False, Optional ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota = FunzioniCommenti.ModalitaRestituzioneNota.Html) As RigaOrdine

        Try
            ' When no row matches, this empty RigaOrdine is returned, not Nothing.
            Dim RigaTrovata As New RigaOrdine
            Dim SQL As String = "SELECT * FROM dt_ordven_rows WHERE " &
                "DITTA='" & Login.Azienda & "' AND CHIAVE=" & Chiave

            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SQL, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Comando)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            Dim Riga As DataRow
            For Each Riga In dt.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = RecuperaNoteRigaOrdineVendita(DBdata, DBdataTran, Riga("CHIAVE"), ModalitaRecuperaNote)
                End If
                ' Each match overwrites the previous one, so if several rows match, the last one
                ' read wins.
                RigaTrovata = RiempiStrutturaRigaOrdine(Riga, Note)
            Next
            Return RigaTrovata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    Public Function RecuperaUltimaRigaOrdineVendita(ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As RigaOrdine

        Dim DBDati As New Odbc.OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ris As RigaOrdine = RecuperaUltimaRigaOrdineVendita(DBDati, Nothing, ChiaveOrdine, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
            DBDati.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function
    Public Function RecuperaUltimaRigaOrdineVendita(ByRef DBdata As Odbc.OdbcConnection, ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As RigaOrdine

        Try
            Return RecuperaUltimaRigaOrdineVendita(DBdata, Nothing, ChiaveOrdine, RecuperaNote, ModalitaRestituzioneNote, FiltroTipoRiga)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns a row of the order carrying the highest PWDATA among open rows that belong to the
    ''' current company or to no company. The rows can also be limited by type.
    ''' </summary>
    Public Function RecuperaUltimaRigaOrdineVendita(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal ChiaveOrdine As Integer, ByVal RecuperaNote As Boolean, ByVal ModalitaRestituzioneNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "") As RigaOrdine

        Try
            Dim RigaTrovata As New RigaOrdine
            ' An extra empty CODICEIVA column is added to the result set. Here an open row means
            ' STATO is NULL or ''.
            Dim SQL As String = "SELECT *,'' as CODICEIVA FROM dt_ordven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            Dim ValoriTipoRiga As System.Collections.Generic.List(Of Object) = Nothing
            If FiltroTipoRiga <> "" Then
                ValoriTipoRiga = ValoriFiltroTipoRiga(FiltroTipoRiga)
                SQL = SQL & " AND TIPORIGA IN (" & SegnapostiTipoRiga(ValoriTipoRiga) & ")"
            End If
            SQL = SQL & " AND CHIAVEORDINE=" & ChiaveOrdine
            ' The subquery repeats the company, state, row-type and order filters, so the maximum
            ' is taken over the same set of rows the outer query reads.
            SQL = SQL & " AND PWDATA = (SELECT MAX(PWDATA) FROM dt_ordven_rows WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') AND (STATO IS NULL OR STATO='')"
            If FiltroTipoRiga <> "" Then
                SQL = SQL & " AND TIPORIGA IN (" & SegnapostiTipoRiga(ValoriTipoRiga) & ")"
            End If
            SQL = SQL & " AND CHIAVEORDINE=" & ChiaveOrdine
            SQL = SQL & " )"
            Dim Comando As Odbc.OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New Odbc.OdbcCommand(SQL, DBdata)
            Else
                Comando = New Odbc.OdbcCommand(SQL, DBdata, DBdataTran)
            End If
            ' The row-type values are bound twice because their placeholders appear twice: first
            ' in the outer query, then in the subquery, in that order.
            AggiungiParametriTipoRiga(Comando, ValoriTipoRiga)
            AggiungiParametriTipoRiga(Comando, ValoriTipoRiga)
            Dim da As Odbc.OdbcDataAdapter = New Odbc.OdbcDataAdapter(Comando)
            Dim dt As DataTable = New DataTable
            da.Fill(dt)
            Dim Riga As DataRow
            For Each Riga In dt.Rows
                Dim Note As ArrayList = Nothing
                If RecuperaNote Then
                    Note = RecuperaNoteRigaOrdineVendita(DBdata, DBdataTran, Riga("CHIAVE"), ModalitaRestituzioneNote)
                End If
                RigaTrovata = RiempiStrutturaRigaOrdine(Riga, Note)
                ' Only the first returned row is used. With no ORDER BY, rows that tie on PWDATA
                ' come back in whatever order the database chooses.
                Exit For
            Next
            Return RigaTrovata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Opens its own connection for the lookup. FiltroScPag defaults to Nothing, which for a
    ''' Decimal is 0.
    ''' </summary>
    Public Function RecuperaRigheOrdiniVenditaNonEvaseCompletamente(ByVal ClieFatt As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal FiltroIntestatario As String = "", Optional ByVal FiltroModSped As String = Nothing, Optional ByVal FiltroModCons As String = Nothing, Optional ByVal ListaChiaviTestateOrdini As String = "", Optional ByVal ApplicaFiltroScPag As Boolean = False, Optional ByVal FiltroScPag As Decimal = Nothing, Optional ByVal FiltroBancaApp As String = Nothing, Optional ByVal FiltroBancaClie As String = Nothing) As ArrayList

        Dim DBDati As New Odbc.OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            Dim Ris As ArrayList = RecuperaRigheOrdiniVenditaNonEvaseCompletamente(DBDati, ClieFatt, CausaleVendita, ModalitaPagamento, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna, DataDocDa, DataDocA, FiltroIntestatario, FiltroModSped, FiltroModCons, ListaChiaviTestateOrdini, ApplicaFiltroScPag, FiltroScPag, FiltroBancaApp, FiltroBancaClie)
            DBDati.Close()
            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then DBDati.Close()
        End Try
    End Function
    Public Function RecuperaRigheOrdiniVenditaNonEvaseCompletamente(ByRef DBdata As Odbc.OdbcConnection, ByVal ClieFatt As String, ByVal CausaleVendita As String, ByVal ModalitaPagamento As String, ByVal RecuperaNote As Boolean, ByVal ModalitaRecuperaNote As FunzioniCommenti.ModalitaRestituzioneNota, Optional ByVal FiltroTipoRiga As String = "", Optional ByVal DataConsegna As Integer = 0, Optional ByVal DataDocDa As Integer = 0, Optional ByVal DataDocA As Integer = 0, Optional ByVal FiltroIntestatario As String = "", Optional ByVal FiltroModSped As String = Nothing, Optional ByVal FiltroModCons As String = Nothing, Optional ByVal ListaChiaviTestateOrdini As String = "", Optional ByVal ApplicaFiltroScPag As Boolean = False, Optional ByVal FiltroScPag As Decimal = Nothing, Optional ByVal FiltroBancaApp As String = Nothing, Optional ByVal FiltroBancaClie As String = Nothing) As ArrayList

        Try
            ' Delegates to the overload that takes a transaction, passing Nothing. That overload
            ' holds all the filter logic.
            Return RecuperaRigheOrdiniVenditaNonEvaseCompletamente(DBdata, Nothing, ClieFatt, CausaleVendita, ModalitaPagamento, RecuperaNote, ModalitaRecuperaNote, FiltroTipoRiga, DataConsegna, DataDocDa, DataDocA, FiltroIntestatario, FiltroModSped, FiltroModCons, ListaChiaviTestateOrdini, ApplicaFiltroScPag, FiltroScPag, FiltroBancaApp, FiltroBancaClie)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits a row-type filter on commas outside single quotes. Unquoted text loses its whitespace
    ''' and becomes an Integer when it parses. Quoted text stays a String, with '' read as one
    ''' quote. For example, "1, 'A,B', 3" gives {1, "A,B", 3}, and "'5'" gives the String "5".
    ''' </summary>
    Private Function ValoriFiltroTipoRiga(ByVal Filtro As String) As System.Collections.Generic.List(Of Object)
        Dim Valori As New System.Collections.Generic.List(Of Object)
        Dim Corrente As New System.Text.StringBuilder
        Dim TraApici As Boolean = False
        Dim Quotato As Boolean = False
        Dim i As Integer = 0
        ' The loop runs one step past the end so the final value is flushed. As a result the list
        ' always has at least one entry, and a trailing comma adds an extra empty String.
        Do While i <= Filtro.Length
            If i = Filtro.Length OrElse (Not TraApici AndAlso Filtro(i) = ","c) Then
                Dim Numero As Integer
                If Not Quotato AndAlso Integer.TryParse(Corrente.ToString, Numero) Then
                    Valori.Add(Numero)
                Else
                    Valori.Add(Corrente.ToString)
                End If
                Corrente.Clear()
                Quotato = False
            ElseIf Filtro(i) = "'"c Then
                ' Inside quotes, a doubled quote is an escaped quote: one quote is appended and
                ' the second character is skipped.
                If TraApici AndAlso i + 1 < Filtro.Length AndAlso Filtro(i + 1) = "'"c Then
                    Corrente.Append("'"c)
                    i += 1
                Else
                    ' A lone quote toggles quoting and marks the value as quoted, so the value is
                    ' kept as text even when it looks like a number.
                    TraApici = Not TraApici
                    Quotato = True
                End If
            ElseIf TraApici OrElse Not Char.IsWhiteSpace(Filtro(i)) Then
                Corrente.Append(Filtro(i))
            End If
            i += 1
        Loop
        Return Valori
    End Function

    ''' <summary>
    ''' Produces one "?" per value, so three values give "?,?,?". ValoriFiltroTipoRiga never returns
    ''' an empty list, so the IN list is never empty.
    ''' </summary>
    Private Function SegnapostiTipoRiga(ByVal Valori As System.Collections.Generic.List(Of Object)) As String
        Return String.Join(",", Valori.ConvertAll(Function(v) "?"))
    End Function

    Private Sub AggiungiParametriTipoRiga(ByVal Comando As Odbc.OdbcCommand, ByVal Valori As System.Collections.Generic.List(Of Object))
        If Valori Is Nothing Then Return
        For Each Valore As Object In Valori
            Comando.Parameters.AddWithValue("@TIPORIGA", Valore)
        Next
    End Sub

End Class
