' Reads warehouse movement reasons from an_causalimaga, translates between a reason code and an
' integer behaviour code through an_causalimaga_default, translates between warehouse and
' accounting reasons through an_causalimaga_rcont, and inserts new reasons. Most operations come
' as an overload family: one form opens and closes its own connection from Login.DBAziendaString,
' one reuses the caller's connection, and one also takes a transaction; each shorter form passes
' Nothing down to the fuller one. Every method catches its own exceptions, logs them and returns a
' fallback (Nothing, False or ComportamentoCausale.Nessuno), so callers must test the result
' rather than expect an exception. Turning a data row into a reason object is left to
' RiempiStrutturaCausaleMovimenoMagazzino.
Imports TelnoVan
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports System.Data.Common
Partial Public Class FunzioniMagazzino

    '-------------------------------------------------------------------------------------------------------------------------------
    '---------- TABELLA CAUSALI MOVIMENTO ------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------------------------------------


    Public Function RecuperaInformazioniCausaliMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCausale As String) As FunzioniMagazzino.CausaliMovimentoMagazzino
        ' Loads one reason by code on the caller's connection. When no row matches it returns the
        ' freshly constructed instance from the next line, not Nothing; Nothing comes back only
        ' when an exception was caught.
        Try
            Dim RigaDest As New FunzioniMagazzino.CausaliMovimentoMagazzino
            Dim Sql As String
            Sql = "SELECT * FROM an_causalimaga WHERE CODICE=?"
            Dim Comando As OdbcCommand = Nothing
            ' A command on a connection with a pending local transaction must be enlisted in it,
            ' or ADO.NET refuses to execute it, so the transaction is passed whenever the caller
            ' supplied one.
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Concatenating with "" turns a Nothing code into an empty string, so the parameter
            ' always carries a string value.
            Comando.Parameters.AddWithValue("@CODICE", CodiceCausale & "")
            Dim AdapterTmp As New OdbcDataAdapter(Comando)
            Dim TabellaTmp As New DataTable
            AdapterTmp.Fill(TabellaTmp)
            ' If several rows shared the same CODICE, each pass overwrites RigaDest and only the
            ' last row is returned.
            For Each row As Object In TabellaTmp.Rows
                RigaDest = RiempiStrutturaCausaleMovimenoMagazzino(row)
            Next
            Return RigaDest
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Self-contained form: opens a connection for this single read and always closes it, even when
    ''' the inner call fails.
    ''' </summary>
    Public Function RecuperaListaCausaliMovimentoMagazzino(ByVal FiltroCausale As String) As Collections.Generic.Dictionary(Of String, CausaliMovimentoMagazzino)
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Return RecuperaListaCausaliMovimentoMagazzino(DBdata, Nothing, FiltroCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            ' Finally runs after the Return value has already been computed, so closing here does
            ' not affect the dictionary handed back.
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reuses an open connection owned by the caller; the caller stays responsible for closing it.
    ''' </summary>
    Public Function RecuperaListaCausaliMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByVal FiltroCausale As String) As Collections.Generic.Dictionary(Of String, CausaliMovimentoMagazzino)
        Try
            Return RecuperaListaCausaliMovimentoMagazzino(DBdata, Nothing, FiltroCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a dictionary keyed by CODICE, optionally limited to a comma-separated list of codes;
    ''' a blank or Nothing filter returns every reason in the table.
    ''' </summary>
    Public Function RecuperaListaCausaliMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FiltroCausale As String) As Collections.Generic.Dictionary(Of String, CausaliMovimentoMagazzino)
        Try
            Dim ListaCausali As New Collections.Generic.Dictionary(Of String, CausaliMovimentoMagazzino)

            Dim Sql As String
            Dim Codici() As String = Nothing
            Sql = "SELECT * FROM an_causalimaga"
            If If(FiltroCausale, "").Trim <> "" Then
                ' Only the whole filter is trimmed, not each piece: "V01, V02" splits into "V01"
                ' and " V02", and the second keeps its leading space when compared with CODICE.
                Codici = If(FiltroCausale, "").Trim.Split(","c)
                ' One "?" is generated per code, so "V01,V02,C03" gives "WHERE CODICE IN(?,?,?)"
                ' and the values are bound as parameters instead of being pasted into the SQL.
                Sql = Sql & " WHERE CODICE IN(" & String.Join(",", Enumerable.Repeat("?", Codici.Length)) & ")"
            End If
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            If Codici IsNot Nothing Then
                For Indice As Integer = 0 To Codici.Length - 1
                    ' ODBC binds "?" markers by position, not by name, so the parameters must be
                    ' added in the same order as the codes; the indexed names only keep them
                    ' distinct.
                    Comando.Parameters.AddWithValue("@CODICE" & Indice, Codici(Indice))
                Next
            End If
            Dim AdapterTmp As New OdbcDataAdapter(Comando)
            Dim TabellaTmp As New DataTable
            AdapterTmp.Fill(TabellaTmp)
            For Each row As Object In TabellaTmp.Rows
                ' Dictionary.Add throws on a repeated key, so two rows with the same CODICE end in
                ' the Catch and the whole call returns Nothing instead of a partial list.
                ListaCausali.Add(row("CODICE"), RiempiStrutturaCausaleMovimenoMagazzino(row))
            Next
            Return ListaCausali
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to resolve a reason code into its behaviour; any failure, including
    ''' a missing mapping, yields ComportamentoCausale.Nessuno.
    ''' </summary>
    Public Function RecuperaComportamentoCausaleDaCausaleMovimento(ByVal CodiceCausale As String) As FunzioniMagazzino.ComportamentoCausale
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim RisultatoComportamento As FunzioniMagazzino.ComportamentoCausale = RecuperaComportamentoCausaleDaCausaleMovimento(DBdata, Nothing, CodiceCausale)
            ' The connection is closed on the success path here, and the Finally check then sees
            ' it closed and skips a second Close.
            DBdata.Close()
            Return RisultatoComportamento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return FunzioniMagazzino.ComportamentoCausale.Nessuno
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Connection-only form with no transaction; the real lookup and its error handling live in the
    ''' three-argument overload.
    ''' </summary>
    Public Function RecuperaComportamentoCausaleDaCausaleMovimento(ByRef DBdata As OdbcConnection, ByVal CodiceCausale As String) As FunzioniMagazzino.ComportamentoCausale
        Try
            Return RecuperaComportamentoCausaleDaCausaleMovimento(DBdata, Nothing, CodiceCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return FunzioniMagazzino.ComportamentoCausale.Nessuno
        End Try
    End Function

    ''' <summary>
    ''' Maps a reason code to its behaviour for the current company (Login.Azienda), preferring a
    ''' company-specific row over a shared one.
    ''' </summary>
    Public Function RecuperaComportamentoCausaleDaCausaleMovimento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodiceCausale As String) As FunzioniMagazzino.ComportamentoCausale
        Try
            Dim ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale
            Dim Sql As String
            ' Rows with the current company, a blank company or a NULL company all match.
            ' ExecuteScalar reads only the first row, and the query puts a company row before a
            ' shared one.
            Sql = "SELECT CODICE FROM an_causalimaga_default WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL) AND CAUSALE=?"
            Sql = Sql & " ORDER BY CASE WHEN DITTA IS NULL OR DITTA='' THEN 1 ELSE 0 END"
            Dim CodiceComportamento As Object
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Parameters are bound in the order the markers appear: DITTA first, then CAUSALE.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@CAUSALE", CodiceCausale & "")
            ' ExecuteScalar gives Nothing when no row matched and DBNull.Value when the row exists
            ' but CODICE is NULL; both cases are tested below.
            CodiceComportamento = Comando.ExecuteScalar()
            If Not CodiceComportamento Is Nothing AndAlso Not CodiceComportamento Is DBNull.Value AndAlso (CodiceComportamento & "").trim <> "" Then
                ' CODICE is stored as text and parsed to an integer before the cast: "3" becomes
                ' the enum member with value 3. A non-numeric value makes Integer.Parse throw,
                ' which also ends in Nessuno.
                ComportamentoCausale = CType(Integer.Parse(CStr(CodiceComportamento)), FunzioniMagazzino.ComportamentoCausale)
            Else
                ' Throwing here sends a missing or blank mapping through the same Catch as a
                ' database error, so the caller always receives Nessuno and a log entry.
                Throw New Exception("Er_appCodComportamento_blank_CodiceCausale_" & CodiceCausale)
            End If
            Return ComportamentoCausale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.ApplicazioneDelTab)
            ' A second log record carries the reason code, because the exception alone does not
            ' show which lookup failed when it came from the database.
            Utility.LogRecord("MagaKern.RecuperaComportamentoCausaleDaCausaleMovimento", "Codice causale: " & CodiceCausale, TelnoVan.TelnoVan.LogLevel.ERRORI, "PWNET")
            Return FunzioniMagazzino.ComportamentoCausale.Nessuno
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection to find the reason attached to a behaviour; returns Nothing on any
    ''' failure.
    ''' </summary>
    Public Function RecuperaCausaleMovimentoDaComportamentoCausale(ByVal ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale) As FunzioniMagazzino.CausaliMovimentoMagazzino
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Risultato As FunzioniMagazzino.CausaliMovimentoMagazzino
            Risultato = RecuperaCausaleMovimentoDaComportamentoCausale(DBdata, Nothing, ComportamentoCausale)
            DBdata.Close()
            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaCausaleMovimentoDaComportamentoCausale(ByRef DBdata As OdbcConnection, ByVal ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale) As FunzioniMagazzino.CausaliMovimentoMagazzino
        Try
            Return RecuperaCausaleMovimentoDaComportamentoCausale(DBdata, Nothing, ComportamentoCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inverse of the behaviour lookup: finds the reason mapped to a behaviour for the current
    ''' company, again preferring a company row, then loads that reason's full record.
    ''' </summary>
    Public Function RecuperaCausaleMovimentoDaComportamentoCausale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ComportamentoCausale As FunzioniMagazzino.ComportamentoCausale) As FunzioniMagazzino.CausaliMovimentoMagazzino
        Try
            Dim CodiceCausale As String = ""
            Dim Sql As String
            Sql = "SELECT CAUSALE FROM an_causalimaga_default WHERE (DITTA=? OR DITTA='' OR DITTA IS NULL)"
            ' CStr on an enum gives its underlying number, so this filters on the same integer the
            ' forward lookup parses out of CODICE; because the value is a number, no parameter is
            ' used for it.
            Sql = Sql & " AND CODICE=" & CStr(ComportamentoCausale)
            Sql = Sql & " ORDER BY CASE WHEN DITTA IS NULL OR DITTA='' THEN 1 ELSE 0 END"
            Dim CodiceComportamento As Object
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Only DITTA is a marker in this query, so exactly one parameter is bound.
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            CodiceComportamento = Comando.ExecuteScalar()
            ' A NULL CAUSALE or no matching row leaves CodiceCausale empty.
            If Not CodiceComportamento Is Nothing AndAlso Not CodiceComportamento Is DBNull.Value Then
                CodiceCausale = CodiceComportamento.ToString
            End If
            Dim CausaleMovimento As New FunzioniMagazzino.CausaliMovimentoMagazzino
            ' With no mapping, the empty instance created above is returned instead of Nothing, so
            ' callers can tell "no mapping" (blank Codice) from "error" (Nothing).
            If If(CodiceCausale, "").Trim <> "" Then
                CausaleMovimento = RecuperaInformazioniCausaliMovimentoMagazzino(DBdata, DBdataTran, CodiceCausale)
                ' A mapping that points to a reason whose loaded record has no code is treated as
                ' an error, so the caller gets Nothing rather than an incomplete object.
                If If(CausaleMovimento.Codice, "").Trim = "" Then
                    Throw New Exception("er_RecuperaInformazioniCausaliMovimentoMagazzino_" & CodiceCausale)
                End If
            End If
            Return CausaleMovimento
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and resolves an accounting reason code to its warehouse movement
    ''' reason; Nothing means there is no mapping or the call failed.
    ''' </summary>
    Public Function RecuperaCausaleMovimentoMagazzinoDaCausaleContabile(ByVal CodiceCausaleContabile As String) As FunzioniMagazzino.CausaliMovimentoMagazzino
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Result = RecuperaCausaleMovimentoMagazzinoDaCausaleContabile(DBdata, CodiceCausaleContabile)
            DBdata.Close()
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaCausaleMovimentoMagazzinoDaCausaleContabile(ByRef DBdata As OdbcConnection, ByVal CodiceCausaleContabile As String) As FunzioniMagazzino.CausaliMovimentoMagazzino
        Try
            ' Utility.GetCodeValue is given the mapping table an_causalimaga_rcont, the accounting
            ' code, and the two column names CODICECONTABILE and CODICEMOVIMENTOMAGAZZINO;
            ' appending "" turns a Nothing result into an empty string so Trim below cannot fail.
            Dim Causale As String = Utility.GetCodeValue(DBdata, "an_causalimaga_rcont", CodiceCausaleContabile, "CODICECONTABILE", "CODICEMOVIMENTOMAGAZZINO") & ""
            ' A blank result means the accounting reason has no warehouse counterpart, reported as
            ' Nothing without logging.
            If Causale.Trim = "" Then Return Nothing
            Dim CausaleRecuperata As FunzioniMagazzino.CausaliMovimentoMagazzino = RecuperaInformazioniCausaliMovimentoMagazzino(DBdata, Causale)
            Return CausaleRecuperata
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the accounting reason linked to a warehouse reason, or
    ''' Nothing when none is found.
    ''' </summary>
    Public Function RecuperaCausaleContabileDaCausaleMovimentoMagazzino(ByVal CodiceCausaleMagazzino As String) As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim Causale As String = RecuperaCausaleContabileDaCausaleMovimentoMagazzino(DBdata, CodiceCausaleMagazzino)
            ' If the inner call failed it returned Nothing and this Trim throws; that exception
            ' lands in the same Catch, so the result is Nothing either way.
            If Causale.Trim = "" Then
                Throw New Exception("er_RecuperaCausaleMovimentoMagazzinoDaCausaleContabile_" & CodiceCausaleMagazzino)
            End If
            DBdata.Close()
            Return Causale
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
    ''' Reverse of the lookup used by RecuperaCausaleMovimentoMagazzinoDaCausaleContabile: the same
    ''' mapping table, with key and result columns swapped.
    ''' </summary>
    Public Function RecuperaCausaleContabileDaCausaleMovimentoMagazzino(ByRef DBdata As OdbcConnection, ByVal CodiceCausaleMagazzino As String) As String
        Try
            Dim Causale As String = Utility.GetCodeValue(DBdata, "an_causalimaga_rcont", CodiceCausaleMagazzino, "CODICEMOVIMENTOMAGAZZINO", "CODICECONTABILE") & ""
            ' Unlike the reverse direction, a missing mapping is an error here: it is logged and
            ' Nothing is returned, never an empty string.
            If Causale.Trim = "" Then
                Throw New Exception("er_RecuperaCausaleMovimentoMagazzinoDaCausaleContabile_" & CodiceCausaleMagazzino)
            End If
            Return Causale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection and lists every reason of one reason type, as an ArrayList.
    ''' </summary>
    Public Function RecuperaListaCausaliMovMagaDaTipoCausale(ByVal TipoCausale As String) As ArrayList
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ArrayTipiCausale As ArrayList = RecuperaListaCausaliMovMagaDaTipoCausale(DBdata, Nothing, TipoCausale)
            DBdata.Close()
            Return ArrayTipiCausale
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    Public Function RecuperaListaCausaliMovMagaDaTipoCausale(ByRef DBdata As OdbcConnection, ByVal TipoCausale As String) As ArrayList
        Try
            Return RecuperaListaCausaliMovMagaDaTipoCausale(DBdata, Nothing, TipoCausale)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists reasons of the given type that are either shared (blank DITTA) or belong to the
    ''' current company.
    ''' </summary>
    Public Function RecuperaListaCausaliMovMagaDaTipoCausale(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal TipoCausale As String) As ArrayList
        Try
            Dim RigaDest As New ArrayList

            Dim Sql As String
            ' Unlike the queries on an_causalimaga_default, a NULL DITTA is not accepted here:
            ' NULL fails both comparisons, so such rows are left out. No ORDER BY is applied, so
            ' rows come back in whatever order the database returns them.
            Sql = "SELECT * FROM an_causalimaga WHERE (DITTA='' OR DITTA=?)"
            Sql = Sql & " AND TIPOCAUSALE=?"
            Dim Comando As OdbcCommand = Nothing
            If DBdataTran Is Nothing Then
                Comando = New OdbcCommand(Sql, DBdata)
            Else
                Comando = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            Comando.Parameters.AddWithValue("@DITTA", Login.Azienda & "")
            Comando.Parameters.AddWithValue("@TIPOCAUSALE", TipoCausale & "")
            Dim AdapterTmp As New OdbcDataAdapter(Comando)
            Dim TabellaTmp As New DataTable
            AdapterTmp.Fill(TabellaTmp)
            ' The ArrayList holds whatever RiempiStrutturaCausaleMovimenoMagazzino returns,
            ' untyped, so callers must cast each item.
            For Each row As Object In TabellaTmp.Rows
                RigaDest.Add(RiempiStrutturaCausaleMovimenoMagazzino(row))
            Next
            Return RigaDest
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new reason inside its own transaction on a private connection, committing only
    ''' when the insert succeeds; returns False after rollback otherwise.
    ''' </summary>
    Public Function InserisciCausaleMovimentoMagazzino(ByVal Codice As String, _
                                                       ByVal Descrizione As String, _
                                                       ByVal TipoCausale As String, _
                                                       ByVal Segno As String, _
                                                       ByVal AggiornaUltimoMovimento As Boolean, _
                                                       ByVal NecessitaBolla As Boolean, _
                                                       ByVal NecessitaOrdine As Boolean, _
                                                       ByVal Utilizzabile As Boolean, _
                                                       ByVal ControlloCoerenzaQuantita As Boolean, _
                                                       ByVal MovimentoContabile As Boolean, _
                                                       ByVal Valorizzazione As Boolean, _
                                                       ByVal AggQuantita As String, _
                                                       ByVal AggQuantitaTrasportoInUscita As String, _
                                                       ByVal AggQuantitaTrasportoInIngresso As String, _
                                                       ByVal AggQuantitaInAllestimento As String, _
                                                       ByVal AggQuantitaInLavorazione As String, _
                                                       ByVal AggQuantitaInOrdineAcquisto As String, _
                                                       ByVal AggQuantitaInOrdineContoLavoro As String, _
                                                       ByVal AggQuantitaImpegnataPerContoLavoro As String, _
                                                       ByVal AggQuantitaImpegnataPerProduzione As String, _
                                                       ByVal AggQuantitaImpegnataPerOrdineCliente As String, _
                                                       ByVal AggMovimentiDisponibili As String, _
                                                       ByVal CausaleCollegata As String, _
                                                       ByVal NaturaTransazione As String, _
                                                       ByVal CondizioneConsegna As String) As Boolean
        Dim DBdata As New OdbcConnection
        Dim DBdataTran As OdbcTransaction = Nothing
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            ' The transaction is started here so that everything the inner insert writes is
            ' committed or rolled back as one unit.
            DBdataTran = DBdata.BeginTransaction
            ' A False result is turned into an exception so that failure follows the one Catch
            ' path that performs the rollback.
            If Not InserisciCausaleMovimentoMagazzino(DBdata, DBdataTran, Codice, Descrizione, TipoCausale, Segno, AggiornaUltimoMovimento, NecessitaBolla, NecessitaOrdine, Utilizzabile, ControlloCoerenzaQuantita, MovimentoContabile, Valorizzazione, AggQuantita, AggQuantitaTrasportoInUscita, AggQuantitaTrasportoInIngresso, AggQuantitaInAllestimento, AggQuantitaInLavorazione, AggQuantitaInOrdineAcquisto, AggQuantitaInOrdineContoLavoro, AggQuantitaImpegnataPerContoLavoro, AggQuantitaImpegnataPerProduzione, AggQuantitaImpegnataPerOrdineCliente, AggMovimentiDisponibili, CausaleCollegata, NaturaTransazione, CondizioneConsegna) Then
                Throw New Exception("er_InserisciCausaleMovimentoMagazzino")
            End If
            ' Commit comes before Close; closing a connection with a pending transaction would
            ' discard the work.
            DBdataTran.Commit()
            DBdata.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBdataTran is still Nothing if the failure happened while opening the connection or
            ' starting the transaction, so Rollback is attempted only once a transaction exists.
            If Not DBdataTran Is Nothing Then
                DBdataTran.Rollback()
            End If
            Return False
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Transaction-aware form for callers that group this insert with other writes; it never
    ''' commits or rolls back, leaving that to the owner of DBdataTran.
    ''' </summary>
    Public Function InserisciCausaleMovimentoMagazzino(ByRef DBdata As OdbcConnection, _
                                                       ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal Codice As String, _
                                                       ByVal Descrizione As String, _
                                                       ByVal TipoCausale As String, _
                                                       ByVal Segno As String, _
                                                       ByVal AggiornaUltimoMovimento As Boolean, _
                                                       ByVal NecessitaBolla As Boolean, _
                                                       ByVal NecessitaOrdine As Boolean, _
                                                       ByVal Utilizzabile As Boolean, _
                                                       ByVal ControlloCoerenzaQuantita As Boolean, _
                                                       ByVal MovimentoContabile As Boolean, _
                                                       ByVal Valorizzazione As Boolean, _
                                                       ByVal AggQuantita As String, _
                                                       ByVal AggQuantitaTrasportoInUscita As String, _
                                                       ByVal AggQuantitaTrasportoInIngresso As String, _
                                                       ByVal AggQuantitaInAllestimento As String, _
                                                       ByVal AggQuantitaInLavorazione As String, _
                                                       ByVal AggQuantitaInOrdineAcquisto As String, _
                                                       ByVal AggQuantitaInOrdineContoLavoro As String, _
                                                       ByVal AggQuantitaImpegnataPerContoLavoro As String, _
                                                       ByVal AggQuantitaImpegnataPerProduzione As String, _
                                                       ByVal AggQuantitaImpegnataPerOrdineCliente As String, _
                                                       ByVal AggMovimentiDisponibili As String, _
                                                       ByVal CausaleCollegata As String, _
                                                       ByVal NaturaTransazione As String, _
                                                       ByVal CondizioneConsegna As String) As Boolean
        Try
            ' The actual write is done by InserisciCausaleMovimentoMagazzino_Dati with the same
            ' arguments in the same order; a False result is raised and logged here, then reported
            ' to the caller as False.
            If Not InserisciCausaleMovimentoMagazzino_Dati(DBdata, DBdataTran, Codice, Descrizione, TipoCausale, Segno, AggiornaUltimoMovimento, NecessitaBolla, NecessitaOrdine, Utilizzabile, ControlloCoerenzaQuantita, MovimentoContabile, Valorizzazione, AggQuantita, AggQuantitaTrasportoInUscita, AggQuantitaTrasportoInIngresso, AggQuantitaInAllestimento, AggQuantitaInLavorazione, AggQuantitaInOrdineAcquisto, AggQuantitaInOrdineContoLavoro, AggQuantitaImpegnataPerContoLavoro, AggQuantitaImpegnataPerProduzione, AggQuantitaImpegnataPerOrdineCliente, AggMovimentiDisponibili, CausaleCollegata, NaturaTransazione, CondizioneConsegna) Then
                Throw New Exception("er_InserisciCausaleMovimentoMagazzino")
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
