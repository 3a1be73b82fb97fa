' Reads movement lists (rows of dt_maga_list) by origin key, type, open state, description or
' production order, and turns each row into a ListaMovimentazione through
' RiempiStrutturaListaMovimentazione. Most lookups come in three overloads. One opens its own ODBC
' connection from Login.DBAziendaString and closes it in Finally, one takes an open connection,
' and one also takes a transaction. The first two forward to the last, which builds the SQL by
' concatenation and reads rows through Utility.GetIEnumerator wrapped in Righe. Every query keeps
' only rows with empty STATO and with DITTA empty or equal to Login.Azienda. Errors in the lookups
' are logged with Login.Utente and turned into Nothing, or into stResult.Errore for the existence
' check, rather than thrown.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniMagazzino

#Region "Liste di movimentazione"

    ''' <summary>
    ''' Looks up one list by type and integer origin key on the caller's connection and transaction.
    ''' The key is written between quotes, so it is compared with CHIAVIORIGINE as text: key 42
    ''' becomes CHIAVIORIGINE = '42'.
    ''' </summary>
    Public Function RecuperaListaMovDaChiaveOrigine(ByRef DBdata As Odbc.OdbcConnection,
                                                    ByRef DBdataTran As Odbc.OdbcTransaction,
                                                    ByVal ChiaveOrigine As Integer,
                                                    ByVal Tipo As TipoListaMovimentazione) As ListaMovimentazione
        Try
            ' Starts as an empty list object, so a query with no matching rows returns this empty
            ' instance rather than Nothing.
            Dim ListaMov As New ListaMovimentazione
            Dim sSql As String = "SELECT * FROM dt_maga_list WHERE (STATO IS NULL OR STATO='')" &
                " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            sSql &= " AND TIPO=" & Tipo & " AND CHIAVIORIGINE = '" & ChiaveOrigine & "'"
            sSql &= " ORDER BY CHIAVE"

            ' Each matching row overwrites ListaMov, so with several rows the result is the last
            ' one in ascending CHIAVE order, that is, the one with the highest key.
            For Each myDataroW As DataRow In Righe(Me.Utility.GetIEnumerator(DBdata, DBdataTran, sSql))
                ListaMov = RiempiStrutturaListaMovimentazione(myDataroW)
            Next
            Return ListaMov
        Catch Err As Exception
            ' Any failure, including a failed query, is logged with the current user and reported
            ' as Nothing.
            Me.Utility.LogRecord(Err, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from Login.DBAziendaString for callers that hold none, and runs the
    ''' lookup without a transaction.
    ''' </summary>
    Public Function RecuperaListaMovimentazioneDaOrigine(ByVal TipoLista As TipoListaMovimentazione,
                                                   ByVal ChiaviOrigine As String) As ListaMovimentazione
        Dim myDBData As New Odbc.OdbcConnection
        Try
            myDBData.ConnectionString = Login.DBAziendaString
            myDBData.Open()
            ' The called overload traps and logs its own exceptions, so this Catch mainly sees
            ' failures from setting the connection string or opening the connection; there is no
            ' explicit Return in that path, so the function yields Nothing.
            Dim risultato = Me.RecuperaListaMovimentazioneDaOrigine(myDBData, Nothing, TipoLista, ChiaviOrigine)
            myDBData.Close()
            Return risultato
        Catch Err As Exception
            Me.Utility.LogRecord(Err, Login.Utente)
        Finally
            ' Closes the connection only while it is still open, which after a normal return it no
            ' longer is; this covers the case where Open succeeded and a later step threw.
            If myDBData.State <> ConnectionState.Closed Then
                myDBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses a connection the caller has already opened and owns; this method neither opens nor
    ''' closes it and passes no transaction.
    ''' </summary>
    Public Function RecuperaListaMovimentazioneDaOrigine(ByRef DBdata As Odbc.OdbcConnection,
                                                   ByVal TipoLista As TipoListaMovimentazione,
                                                   ByVal ChiaviOrigine As String) As ListaMovimentazione
        Try
            Return Me.RecuperaListaMovimentazioneDaOrigine(DBdata, Nothing, TipoLista, ChiaviOrigine)
        Catch Err As Exception
            Me.Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first list of the given type whose CHIAVIORIGINE equals ChiaviOrigine exactly,
    ''' or an empty ListaMovimentazione when none matches, or Nothing after a logged error.
    ''' </summary>
    Public Function RecuperaListaMovimentazioneDaOrigine(ByRef DBdata As Odbc.OdbcConnection,
                                                   ByRef DBdataTran As Odbc.OdbcTransaction,
                                                   ByVal TipoLista As TipoListaMovimentazione,
                                                   ByVal ChiaviOrigine As String) As ListaMovimentazione
        Try
            Dim ListaMov As New ListaMovimentazione
            Dim sSql As String = "SELECT * FROM dt_maga_list WHERE (STATO IS NULL OR STATO='')" &
                " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            sSql &= " AND TIPO=" & TipoLista
            ' Nothing is treated as an empty string, and single quotes are doubled to stay inside
            ' the SQL literal: 12'A becomes CHIAVIORIGINE='12''A'.
            sSql &= " AND CHIAVIORIGINE='" & If(ChiaviOrigine, "").Replace("'", "''") & "'"

            For Each myDataroW As DataRow In Righe(Me.Utility.GetIEnumerator(DBdata, DBdataTran, sSql))
                ListaMov = RiempiStrutturaListaMovimentazione(myDataroW)
                ' Only the first row is used; the query has no ORDER BY, so when several lists
                ' share the key, the database decides which one comes first.
                Exit For
            Next
            Return ListaMov
        Catch Err As Exception
            Me.Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection for the open-lists search and returns Nothing if opening the
    ''' connection or running the search fails.
    ''' </summary>
    Public Function RecuperaTipoListeMovimentazioneAperte(ByVal Description As String,
                                                        ByVal Type As TipoListaMovimentazione) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Lista As ArrayList = Me.RecuperaTipoListeMovimentazioneAperte(DBData, Nothing, Description, Type)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the transaction overload with no transaction, on the caller's already opened
    ''' connection.
    ''' </summary>
    Public Function RecuperaTipoListeMovimentazioneAperte(ByRef DBdata As Odbc.OdbcConnection,
                                                        ByVal Description As String,
                                                        ByVal Type As TipoListaMovimentazione) As ArrayList
        Try
            Return Me.RecuperaTipoListeMovimentazioneAperte(DBdata, Nothing, Description, Type)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every list of the given type whose state is neither Chiuso nor InChiusura, optionally
    ''' narrowed by description, sorted by DESCRIZIONE then NUMERO.
    ''' </summary>
    Public Function RecuperaTipoListeMovimentazioneAperte(ByRef DBdata As Odbc.OdbcConnection,
                                                        ByRef DBdataTran As Odbc.OdbcTransaction,
                                                        ByVal Description As String,
                                                        ByVal Type As TipoListaMovimentazione) As ArrayList
        Try
            Dim Lista As New ArrayList
            ' The two <> tests also drop rows whose STATOLISTA is NULL, since a comparison with
            ' NULL is never true in SQL.
            Dim sSql As String = "SELECT * FROM dt_maga_list WHERE (STATO IS NULL OR STATO='')" &
                " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')" &
                " AND STATOLISTA<>" & TipoStatoListaMovimentazione.Chiuso &
                " AND STATOLISTA<>" & TipoStatoListaMovimentazione.InChiusura

            ' A Nothing or blank description adds no filter. The check trims the text but the
            ' pattern does not, so " vite " searches for '% vite %' including the spaces.
            If If(Description, "").Trim <> "" Then
                sSql &= " AND DESCRIZIONE LIKE '%" & Description.Replace("'", "''") & "%'"
            End If
            sSql &= " AND TIPO=" & Type
            sSql &= " ORDER BY DESCRIZIONE,NUMERO"

            For Each myDataroW As DataRow In Righe(Me.Utility.GetIEnumerator(DBdata, DBdataTran, sSql))
                ' Each row becomes a ListaMovimentazione added in query order; no matching rows
                ' gives an empty ArrayList, while an error gives Nothing.
                Lista.Add(RiempiStrutturaListaMovimentazione(myDataroW))
            Next
            Return Lista
        Catch Err As Exception
            Me.Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Recupera le liste di movimentazione usando la/le chiave della tabella origine
    ''' </summary>
    ''' <param name="TipoLista">Tipo di lista da ricercare</param>
    ''' <param name="ChiaviOrigine">Chiave/i della tabella origine</param>
    Public Function RecuperaListeMovimentazioneDaOrigine(
                                            ByVal TipoLista As TipoListaMovimentazione,
                                            ByVal ChiaviOrigine As String,
                                            ByVal TipoChiaviOrigine As TipoListaChiaviOrigine,
                                            Optional ByVal UsaLike As Boolean = False,
                                            Optional ByVal SoloAperte As Boolean = False,
                                            Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        ' Opens a private connection and forwards every filter unchanged; OrderBy defaults to
        ' CHIAVE, so results are sorted by key unless the caller passes another order or a blank
        ' one.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListeMov As ArrayList = RecuperaListeMovimentazioneDaOrigine(DBData, TipoLista, ChiaviOrigine, TipoChiaviOrigine, UsaLike, SoloAperte, OrderBy)
            DBData.Close()
            Return ListeMov
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller-owned connection variant; the connection must already be open, and no transaction is
    ''' used.
    ''' </summary>
    Public Function RecuperaListeMovimentazioneDaOrigine(ByRef DBdata As Odbc.OdbcConnection,
                                                    ByVal TipoLista As TipoListaMovimentazione,
                                                    ByVal ChiaviOrigine As String,
                                                    ByVal TipoChiaviOrigine As TipoListaChiaviOrigine,
                                                    Optional ByVal UsaLike As Boolean = False,
                                                    Optional ByVal SoloAperte As Boolean = False,
                                                    Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        Try
            Return RecuperaListeMovimentazioneDaOrigine(DBdata, Nothing, TipoLista, ChiaviOrigine, TipoChiaviOrigine, UsaLike, SoloAperte, OrderBy)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the query step by step: the type always, then the open state, the origin key (exact
    ''' or contained), the origin key type and the ordering, each only when its argument asks for
    ''' it.
    ''' </summary>
    Public Function RecuperaListeMovimentazioneDaOrigine(ByRef DBdata As Odbc.OdbcConnection,
                                                    ByRef DBdataTran As Odbc.OdbcTransaction,
                                                    ByVal TipoLista As TipoListaMovimentazione,
                                                    ByVal ChiaviOrigine As String,
                                                    ByVal TipoChiaviOrigine As TipoListaChiaviOrigine,
                                                    Optional ByVal UsaLike As Boolean = False,
                                                    Optional ByVal SoloAperte As Boolean = False,
                                                    Optional ByVal OrderBy As String = "CHIAVE") As ArrayList
        Try
            Dim ListeMov As New ArrayList
            Dim sSql As String = "SELECT * FROM dt_maga_list WHERE (STATO IS NULL OR STATO='')" &
                " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            sSql &= " AND TIPO=" & TipoLista
            If SoloAperte Then
                ' Same exclusion as the open-lists search, written as NOT IN; rows with NULL
                ' STATOLISTA are dropped here too.
                sSql &= " AND STATOLISTA NOT IN (" & TipoStatoListaMovimentazione.Chiuso & "," & TipoStatoListaMovimentazione.InChiusura & ")"
            End If
            ' With UsaLike the key is matched as a substring, so ChiaviOrigine 15 also finds
            ' CHIAVIORIGINE 115 or 15,16. Without it the whole column must equal the key.
            If UsaLike Then
                sSql &= " AND CHIAVIORIGINE LIKE '%" & If(ChiaviOrigine, "").Replace("'", "''") & "%'"
            Else
                sSql &= " AND CHIAVIORIGINE='" & If(ChiaviOrigine, "").Replace("'", "''") & "'"
            End If
            ' Only values that come after NonDefinita in the enum add a TIPOCHIAVIORIGINE filter;
            ' NonDefinita or anything below it searches all origin key types.
            If TipoChiaviOrigine > TipoListaChiaviOrigine.NonDefinita Then
                sSql &= " AND TIPOCHIAVIORIGINE = " & TipoChiaviOrigine
            End If
            ' OrderBy is appended to the SQL as is, so it is accepted only if OrdinamentoValido
            ' passes; a blank or Nothing value adds no ORDER BY. The ArgumentException raised for
            ' an invalid value is caught just below and logged, and the function then returns
            ' Nothing.
            If If(OrderBy, "").Trim <> "" Then
                If Not OrdinamentoValido(OrderBy) Then
                    Throw New ArgumentException("OrderBy")
                End If
                sSql &= " ORDER BY " & If(OrderBy, "").Trim
            End If

            For Each myDataroW As DataRow In Righe(Utility.GetIEnumerator(DBdata, DBdataTran, sSql))
                ListeMov.Add(RiempiStrutturaListaMovimentazione(myDataroW))
            Next
            Return ListeMov
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Accepts a comma-separated list of column names, each optionally followed by ASC or DESC in
    ''' any case. A term must start with a letter, digit or underscore and may then contain dots, as
    ''' in table.column. Example: "DESCRIZIONE, NUMERO desc" passes; "CHIAVE;" fails on the
    ''' semicolon, and "CHIAVE," fails because its empty second term matches nothing.
    ''' </summary>
    Private Shared Function OrdinamentoValido(ByVal OrderBy As String) As Boolean
        For Each Termine As String In OrderBy.Split(","c)
            If Not System.Text.RegularExpressions.Regex.IsMatch(Termine.Trim, "^[A-Za-z0-9_][A-Za-z0-9_\.]*(\s+(ASC|DESC))?$",
                                                               System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                ' A single bad term rejects the whole string.
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Variant for several list types at once; it has no OrderBy parameter, so its query carries no
    ''' ORDER BY clause.
    ''' </summary>
    Public Function RecuperaListeMovimentazioneDaOrigine(
                                            ByVal TipiLista As List(Of TipoListaMovimentazione),
                                            ByVal ChiaviOrigine As String,
                                            ByVal TipoChiaviOrigine As TipoListaChiaviOrigine,
                                            Optional ByVal UsaLike As Boolean = False,
                                            Optional ByVal SoloAperte As Boolean = False) As ArrayList
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Me.Login.DBAziendaString
            DBData.Open()
            Dim Lista As ArrayList = RecuperaListeMovimentazioneDaOrigine(DBData, TipiLista, ChiaviOrigine, TipoChiaviOrigine, UsaLike, SoloAperte)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller-owned connection variant; no transaction is passed on.
    ''' </summary>
    Public Function RecuperaListeMovimentazioneDaOrigine(ByRef DBdata As Odbc.OdbcConnection,
                                                    ByVal TipiLista As List(Of TipoListaMovimentazione),
                                                    ByVal ChiaviOrigine As String,
                                                    ByVal TipoChiaviOrigine As TipoListaChiaviOrigine,
                                                    Optional ByVal UsaLike As Boolean = False,
                                                    Optional ByVal SoloAperte As Boolean = False) As ArrayList
        Try
            Return RecuperaListeMovimentazioneDaOrigine(DBdata, Nothing, TipiLista, ChiaviOrigine, TipoChiaviOrigine, UsaLike, SoloAperte)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same filters as the single-type overload, except that TIPO is matched against the whole
    ''' TipiLista; a Nothing list throws, which is logged, and the function yields Nothing.
    ''' </summary>
    Public Function RecuperaListeMovimentazioneDaOrigine(ByRef DBdata As Odbc.OdbcConnection,
                                                    ByRef DBdataTran As Odbc.OdbcTransaction,
                                                    ByVal TipiLista As List(Of TipoListaMovimentazione),
                                                    ByVal ChiaviOrigine As String,
                                                    ByVal TipoChiaviOrigine As TipoListaChiaviOrigine,
                                                    Optional ByVal UsaLike As Boolean = False,
                                                    Optional ByVal SoloAperte As Boolean = False) As ArrayList
        Try
            Dim ListeMov As New ArrayList
            Dim sSql As String = "SELECT * FROM dt_maga_list WHERE (STATO IS NULL OR STATO='')" &
                " AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
            ' A single type is written as TIPO=n; two or more become TIPO IN (a,b,...), built by
            ' joining the enum values with commas.
            If TipiLista.Count = 1 Then
                sSql &= " AND TIPO=" & TipiLista(0)
            Else
                sSql &= " AND TIPO IN (" & String.Join(",", TipiLista.Select(Function(x) Integer.Parse(x)).ToArray()) & ")"
            End If
            If SoloAperte Then
                sSql &= " AND STATOLISTA NOT IN (" & TipoStatoListaMovimentazione.Chiuso & "," & TipoStatoListaMovimentazione.InChiusura & ")"
            End If
            If UsaLike Then
                sSql &= " AND CHIAVIORIGINE LIKE '%" & If(ChiaviOrigine, "").Replace("'", "''") & "%'"
            Else
                sSql &= " AND CHIAVIORIGINE='" & If(ChiaviOrigine, "").Replace("'", "''") & "'"
            End If
            ' As in the single-type search, only types after NonDefinita add this filter.
            If TipoChiaviOrigine > TipoListaChiaviOrigine.NonDefinita Then
                sSql &= " AND TIPOCHIAVIORIGINE = " & TipoChiaviOrigine
            End If

            ' Rows come back in whatever order the database chooses, since no ORDER BY is added.
            For Each myDataroW As DataRow In Righe(Me.Utility.GetIEnumerator(DBdata, DBdataTran, sSql))
                ListeMov.Add(RiempiStrutturaListaMovimentazione(myDataroW))
            Next
            Return ListeMov
        Catch Err As Exception
            Me.Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection to find the lists tied to one production order, returning Nothing
    ''' on failure.
    ''' </summary>
    Public Function RecuperaListeMovimentazioneOrdineProduzione(ByVal ChiaveOrdineProduzione As Integer,
                                                                ByVal EscludiChiuse As Boolean,
                                                                ByVal EscludiInChiusura As Boolean) As ArrayList
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Lista As ArrayList = RecuperaListeMovimentazioneOrdineProduzione(DBData, Nothing, ChiaveOrdineProduzione, EscludiChiuse, EscludiInChiusura)
            DBData.Close()
            Return Lista
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListeMovimentazioneOrdineProduzione(ByRef DBdata As OdbcConnection,
                                                                ByVal ChiaveOrdineProduzione As Integer,
                                                                ByVal EscludiChiuse As Boolean,
                                                                ByVal EscludiInChiusura As Boolean) As ArrayList
        Try
            Return RecuperaListeMovimentazioneOrdineProduzione(DBdata, Nothing, ChiaveOrdineProduzione, EscludiChiuse, EscludiInChiusura)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds lists tied to a production order in two ways. A list qualifies through its rows when
    ''' one of its rows of origin type Produzione names a distinta line of the order. It also
    ''' qualifies directly when its CHIAVIORIGINE is a CHIAVE of dt_ordprz_prog for the order. The
    ''' outer parentheses make the STATO, DITTA and state filters apply to both branches.
    ''' </summary>
    Public Function RecuperaListeMovimentazioneOrdineProduzione(ByRef DBdata As OdbcConnection,
                                                                ByRef DBdataTran As OdbcTransaction,
                                                                ByVal ChiaveOrdineProduzione As Integer,
                                                                ByVal EscludiChiuse As Boolean,
                                                                ByVal EscludiInChiusura As Boolean) As ArrayList
        Try
            Dim Lista As New ArrayList
            Dim sSql As String = " SELECT * FROM dt_maga_list LISTA"
            ' Lista collegate alla ditinta  (dt_ordprz_dis DISTINTA) dell'ordine di produzione
            sSql &= " WHERE (CHIAVE in ("
            sSql &= "    SELECT DMLR.CHIAVELISTA "
            sSql &= "    FROM dt_ordprz_dis As DISTINTA"
            ' LISTACHIAVIRIGHEORIGINE holds comma-separated keys; wrapping it in commas lets LIKE
            ' match whole keys only. For "5,12,40" the text becomes ",5,12,40,", which matches
            ' '%,12,%' but not '%,1,%'.
            sSql &= "    INNER JOIN dt_maga_list_rows DMLR ON DMLR.TIPOLISTACHIAVIORIGINE = " & TipoListaChiaviOrigine.Produzione & " AND CONCAT(',', LISTACHIAVIRIGHEORIGINE, ',') LIKE CONCAT('%,', DISTINTA.CHIAVE, ',%')"
            ' The distinta lines themselves must also have empty STATO and belong to the current
            ' company or to none.
            sSql &= "    WHERE (DISTINTA.DITTA IS NULL OR DISTINTA.DITTA = '' OR DISTINTA.DITTA  = '" & Me.Login.Azienda & "') AND (DISTINTA.STATO IS NULL OR DISTINTA.STATO = '')"
            sSql &= "    AND DISTINTA.CHIAVEORDINE = " & ChiaveOrdineProduzione
            sSql &= " )"
            'lista collegata alla progettazione dell'ordine di produzione
            sSql &= " OR CHIAVIORIGINE in (SELECT CHIAVE FROM dt_ordprz_prog where chiaveordine = " & ChiaveOrdineProduzione & "))"
            sSql &= " AND (LISTA.STATO IS NULL OR LISTA.STATO='') AND (LISTA.DITTA IS NULL OR LISTA.DITTA='' OR LISTA.DITTA='" & Me.Login.Azienda & "')"

            ' The two flags are independent. Passing both as true leaves only lists in other
            ' states, and setting either flag also drops lists with NULL STATOLISTA.
            If EscludiChiuse Then
                sSql &= " AND STATOLISTA <> " & TipoStatoListaMovimentazione.Chiuso
            End If
            If EscludiInChiusura Then
                sSql &= " AND STATOLISTA <> " & TipoStatoListaMovimentazione.InChiusura
            End If
            ' No ORDER BY is added, so the order of the lists is up to the database.
            For Each myDataroW As DataRow In Righe(Me.Utility.GetIEnumerator(DBdata, DBdataTran, sSql))
                Lista.Add(RiempiStrutturaListaMovimentazione(myDataroW))
            Next
            Return Lista
        Catch Err As Exception
            Me.Utility.LogRecord(Err, Login.Utente)
        End Try
    End Function
    ''' <summary>
    ''' Opens a private connection for the existence check; any failure here is reported as
    ''' stResult.Errore instead of Nothing.
    ''' </summary>
    Public Function ControllaEsistenzaListeMovimentazioneOrdineProduzione(ByVal ChiaveOrdineProduzione As Integer,
                                                                ByVal EscludiChiuse As Boolean,
                                                                ByVal EscludiInChiusura As Boolean) As stResult
        Dim DBData As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim Result As stResult = ControllaEsistenzaListeMovimentazioneOrdineProduzione(DBData, Nothing, ChiaveOrdineProduzione, EscludiChiuse, EscludiInChiusura)
            DBData.Close()
            Return Result
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the same WHERE clause as RecuperaListeMovimentazioneOrdineProduzione but only counts
    ''' the rows; the two must be changed together, or the check and the list would disagree.
    ''' </summary>
    Public Function ControllaEsistenzaListeMovimentazioneOrdineProduzione(ByRef DBdata As OdbcConnection,
                                                                ByRef DBdataTran As OdbcTransaction,
                                                                ByVal ChiaveOrdineProduzione As Integer,
                                                                ByVal EscludiChiuse As Boolean,
                                                                ByVal EscludiInChiusura As Boolean) As stResult
        Try
            Dim sSql As String = " SELECT COUNT(*) FROM dt_maga_list LISTA"
            ' Lista collegate alla ditinta  (dt_ordprz_dis DISTINTA) dell'ordine di produzione
            sSql &= " WHERE (CHIAVE in ("
            sSql &= "    SELECT DMLR.CHIAVELISTA "
            sSql &= "    FROM dt_ordprz_dis As DISTINTA"
            sSql &= "    INNER JOIN dt_maga_list_rows DMLR ON DMLR.TIPOLISTACHIAVIORIGINE = " & TipoListaChiaviOrigine.Produzione & " AND CONCAT(',', LISTACHIAVIRIGHEORIGINE, ',') LIKE CONCAT('%,', DISTINTA.CHIAVE, ',%')"
            sSql &= "    WHERE (DISTINTA.DITTA IS NULL OR DISTINTA.DITTA = '' OR DISTINTA.DITTA  = '" & Me.Login.Azienda & "') AND (DISTINTA.STATO IS NULL OR DISTINTA.STATO = '')"
            sSql &= "    AND DISTINTA.CHIAVEORDINE = " & ChiaveOrdineProduzione
            sSql &= " )"
            'lista collegata alla progettazione dell'ordine di produzione
            sSql &= " OR CHIAVIORIGINE in (SELECT CHIAVE FROM dt_ordprz_prog where chiaveordine = " & ChiaveOrdineProduzione & "))"
            sSql &= " AND (LISTA.STATO IS NULL OR LISTA.STATO='') AND (LISTA.DITTA IS NULL OR LISTA.DITTA='' OR LISTA.DITTA='" & Me.Login.Azienda & "')"

            If EscludiChiuse Then
                sSql &= " AND STATOLISTA <> " & TipoStatoListaMovimentazione.Chiuso
            End If
            If EscludiInChiusura Then
                sSql &= " AND STATOLISTA <> " & TipoStatoListaMovimentazione.InChiusura
            End If
            ' The count runs on the given transaction when one is passed, so lists written earlier
            ' in that transaction are counted. Any count above zero gives EsistenElementi, and
            ' zero gives NessunElemento.
            If New Odbc.OdbcCommand(sSql, DBdata, DBdataTran).ExecuteScalar > 0 Then
                Return stResult.EsistenElementi
            Else
                Return stResult.NessunElemento
            End If
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return stResult.Errore
        End Try
    End Function

    ''' <summary>
    ''' Recupera le liste di movimentazione a partire dalle loro chiavi
    ''' </summary>
    ''' <param name="ChiaviListe">Chiavi delle liste</param>
    Public Function RecuperaListeMovimentazioneDaChiavi(ByVal ChiaviListe As String) As ArrayList
        ' Opens a private connection and forwards the keys, with no transaction, to the overload
        ' that takes one; returns Nothing if anything fails.
        Dim DBData As New Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Dim ListeMov As ArrayList = RecuperaListeMovimentazioneDaChiavi(DBData, Nothing, ChiaviListe)
            DBData.Close()
            Return ListeMov
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Caller-owned connection variant; the connection must already be open, and it stays open
    ''' afterwards.
    ''' </summary>
    Public Function RecuperaListeMovimentazioneDaChiavi(ByRef DBdata As Odbc.OdbcConnection,
                                                        ByVal ChiaviListe As String) As ArrayList
        Try
            Return RecuperaListeMovimentazioneDaChiavi(DBdata, Nothing, ChiaviListe)
        Catch ex As Exception
            Me.Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
