' Builds the lookup tables and SQL filter text used when statistics data is saved temporarily.
' RiempiHashDescDettaglio loads a code-to-description table for one detail.
' RecuperaDescrizioneDettaglio later resolves a code through one of six such tables. Both methods
' pick the detail by its 1-based position in the comma-separated "dettagli" parameter. SqlTabs
' turns the STRUTTURA rows of pw_stat_conf and the user's per-field filter parameters into a WHERE
' fragment without the WHERE keyword. All methods read the company and user from Login and log
' errors through Utility.LogRecord, but only SqlTabs rethrows.
Partial Public Class FunzioniStatistiche

    ''' <summary>
    ''' Fills HashDaRiempire with code-to-description pairs read from the table the chosen Dettaglio
    ''' points to. Any error is logged and swallowed, so the hash may be left partly filled.
    ''' </summary>
    Public Sub SalvaDatiTemporanei_RiempiHashDescDettaglio(ByRef DBDataLettura As Odbc.OdbcConnection, ByRef DBSys As Odbc.OdbcConnection, ByRef HashParametri As Hashtable, ByVal NumeroDettagli As Integer, ByVal DettaglioAttuale As Integer, ByRef HashValDettagli As Hashtable, ByRef HashDaRiempire As Hashtable, ByVal nomeDettAtt As String)
        Try
            Dim dett As New Dettaglio

            ' A non-blank name selects the detail directly and ignores the positional lookup.
            If nomeDettAtt.Trim <> "" Then
                'caso di dettagli scollegati; in questo caso recupero la proprietà del dettaglio solo una volta, dalla hash HashValDettagli
                dett = HashValDettagli.Item(nomeDettAtt)
            Else
                ' A position past NumeroDettagli leaves dett as a fresh instance, so nothing is
                ' looked up by position.
                If DettaglioAttuale <= NumeroDettagli Then
                    'recupero il codice attuale in base alla posizione nel parametro dettagli
                    Dim CodiceAtt As String = HashParametri.Item("dettagli").ToString.Split(",").ElementAt(DettaglioAttuale - 1) 'array base 0
                    dett = HashValDettagli.Item(CodiceAtt)
                    'provvedo con una collection a costituire la condizione di where per la descrizione analogamente a quanto fatto nella funzione carica_hash_descrizione presente in PWReports
                End If
            End If
            If Not dett.Codice Is Nothing Then
                Dim ColCondizioni As New Specialized.StringCollection
                If dett.CampoCodice.Trim <> "" Then
                    Dim SQL As String = "SELECT " + dett.CampoCodice + "," + dett.CampoDescrizione + " FROM " + dett.Tabella
                    Dim ColCondizione As New Specialized.StringCollection
                    Dim ParametroDitta As Boolean = False
                    ' Each placeholder is removed from the stored condition and may be replaced by
                    ' a generated clause. For example, "TIPO='X'{D}{S}" becomes "TIPO='X' AND
                    ' (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')".
                    If dett.Condizione.IndexOf("{D}") <> -1 Then
                        dett.Condizione = dett.Condizione.Replace("{D}", "")
                        ColCondizione.Add("(DITTA IS NULL OR DITTA='' OR DITTA=?)")
                        ParametroDitta = True
                    End If
                    If dett.Condizione.IndexOf("{S}") <> -1 Then
                        dett.Condizione = dett.Condizione.Replace("{S}", "")
                        ColCondizione.Add("(STATO IS NULL OR STATO='')")
                    End If
                    ' {A} is only stripped and adds no clause.
                    If dett.Condizione.IndexOf("{A}") <> -1 Then
                        dett.Condizione = dett.Condizione.Replace("{A}", "")
                    End If
                    If dett.Condizione <> "" Or ColCondizione.Count > 0 Then
                        SQL += " WHERE "
                        If dett.Condizione <> "" Then
                            SQL += dett.Condizione
                        End If
                        Dim ind As Integer = 0
                        For Each Cond As String In ColCondizione
                            ' AND is written before a generated clause unless it is the first
                            ' term, that is, unless there is no stored condition and it is the
                            ' first collected clause.
                            If dett.Condizione <> "" OrElse ind > 0 Then SQL += " AND "
                            SQL += Cond
                            ind += 1
                        Next
                    End If
                    Dim dacc As Odbc.OdbcDataAdapter
                    Dim dbc As Odbc.OdbcCommand = Nothing
                    ' The detail's DataBase value picks the connection: PWDB uses DBSys, and
                    ' PWGLOBAL or PWDBFACTORY use DBDataLettura.
                    Select Case dett.DataBase
                        Case "PWDB"
                            dbc = New Odbc.OdbcCommand(SQL, DBSys)
                        Case "PWGLOBAL", "PWDBFACTORY"
                            dbc = New Odbc.OdbcCommand(SQL, DBDataLettura)
                    End Select
                    ' ODBC binds "?" placeholders by position, so this single parameter fills the
                    ' one "?" added for {D}. A null company is bound as an empty string.
                    If ParametroDitta AndAlso dbc IsNot Nothing Then dbc.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
                    dacc = New Odbc.OdbcDataAdapter(dbc)
                    Dim t As New DataTable
                    dacc.Fill(t)
                    For Each r1ar As DataRow In t.Rows
                        Dim DescDettaglio As String = (r1ar.Item(dett.CampoDescrizione) & "").ToString.Trim
                        ' A LunghezzaMax of 0 or less means no truncation. With 10, "Northern
                        ' Region" is cut to "Northern R".
                        If dett.LunghezzaMax > 0 Then
                            If DescDettaglio.Length > dett.LunghezzaMax Then
                                DescDettaglio = DescDettaglio.Substring(0, dett.LunghezzaMax)
                            End If
                        End If
                        ' The key is the raw column value, not its string form. When a code
                        ' appears twice, the first description is kept.
                        If HashDaRiempire.ContainsKey(r1ar.Item(dett.CampoCodice)) = False Then
                            HashDaRiempire.Add(r1ar.Item(dett.CampoCodice), DescDettaglio)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a filter fragment without the WHERE keyword. Terms from AND-type modes go into
    ''' Where0, "aggiungi" terms go into Where as OR alternatives, and field-value functions go into
    ''' Where2. Unlike the other methods, it logs and then rethrows.
    ''' </summary>
    Public Function SalvaDatiTemporanei_SqlTabs(ByRef DBData As Odbc.OdbcConnection, ByVal Programma As String, ByVal ListaFunzioni As Dictionary(Of String, String), ByRef HashNomiCampi As Hashtable, ByRef HashParametri As Hashtable)
        Try
            Dim filtrocapozonaxanalclie As String = ""
            ' When a capozona filter is given, the CAPOZONA row skips its field-value function
            ' (see SoloFunzione).
            If HashParametri.ContainsKey("capozonaxanalclie") AndAlso HashParametri.Item("capozonaxanalclie") <> "" Then
                filtrocapozonaxanalclie = HashParametri.Item("capozonaxanalclie")
            End If

            Dim Where As String = ""

            ' Rows are read for this program and for the current company or for no company;
            ' cancelled rows are excluded.
            Dim SQL As String = "SELECT * FROM pw_stat_conf WHERE TIPO='STRUTTURA' AND (STATO IS NULL OR STATO='') AND PROGRAMMA=? AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Dim dacc As New Odbc.OdbcDataAdapter(SQL, DBData)
            dacc.SelectCommand.Parameters.AddWithValue("@PROGRAMMA", If(Programma, ""))
            dacc.SelectCommand.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            Dim t As New DataTable
            dacc.Fill(t)

            Dim r1ar As DataRow
            Dim i1 As Integer
            Dim Where0 As String = ""
            Dim Where2 As String = ""
            For Each r1ar In t.Rows
                Dim SoloFunzione As Boolean = True
                If filtrocapozonaxanalclie <> "" AndAlso r1ar.Item("CODICE").ToUpper = "CAPOZONA" Then
                    SoloFunzione = False
                End If
                ' A row is filtered only when the parameters contain "<CODICE>_modalita". The
                ' matching "_valore1" and "_valore2" keys supply the bounds.
                If HashParametri.ContainsKey((r1ar.Item("CODICE") & "") + "_modalita") Then

                    Dim Campo As String = HashNomiCampi.Item(r1ar.Item("CODICE"))
                    Dim modalita As String = HashParametri.Item((r1ar.Item("CODICE") & "") + "_modalita")
                    Dim valore1 As String = HashParametri.Item((r1ar.Item("CODICE") & "") + "_valore1")
                    Dim valore2 As String = HashParametri.Item((r1ar.Item("CODICE") & "") + "_valore2")
                    Dim FunzioneCampoValore As String = ""
                    ' The function text comes from "STRUT_<CODICE>_FV", with %CAMPO% replaced by
                    ' the field name mapped to CODICE.
                    If SoloFunzione = True AndAlso ListaFunzioni.ContainsKey("STRUT_" & r1ar.Item("CODICE") & "_FV") = True AndAlso (ListaFunzioni.Item("STRUT_" & r1ar.Item("CODICE") & "_FV") & "").Trim <> "" Then
                        FunzioneCampoValore = ListaFunzioni.Item("STRUT_" & r1ar.Item("CODICE") & "_FV") & ""
                        FunzioneCampoValore = FunzioneCampoValore.Replace("%CAMPO%", HashNomiCampi.Item(r1ar.Item("CODICE")))
                    End If
                    If FunzioneCampoValore <> "" Then
                        Where2 += " AND ( " + FunzioneCampoValore + " )"
                    End If
                    If valore1 <> "" Or valore2 <> "" Then
                        ' "(void)" stands for an empty value. Under "uguale" it produces Campo=''
                        ' and so matches blank fields.
                        If valore1 = "(void)" Then
                            valore1 = ""
                        End If
                        ' Quotes are doubled because the values are concatenated into SQL
                        ' literals.
                        If valore1 IsNot Nothing Then valore1 = valore1.Replace("'", "''")
                        If valore2 IsNot Nothing Then valore2 = valore2.Replace("'", "''")
                        Select Case modalita & ""
                            ' With valore1 only, "daa" gives equality. With both values it gives a
                            ' range, and valore2 "*" leaves the upper bound open. With valore2
                            ' only, it gives "<= valore2".
                            Case "daa"
                                If valore1 <> "" And valore2 = "" Then
                                    Where0 += " AND ( "
                                    Where0 += Campo + " = '" + valore1 + "' "
                                    If FunzioneCampoValore <> "" Then
                                        Where0 += " AND " + FunzioneCampoValore
                                    End If
                                    Where0 += " ) "
                                ElseIf valore1 <> "" Then
                                    Where0 += " AND ( "
                                    Where0 += Campo + " >= '" + valore1 + "' "
                                    If valore2 <> "*" Then
                                        Where0 += " AND " + Campo + " <= '" + valore2 + "' "
                                    End If
                                    If FunzioneCampoValore <> "" Then
                                        Where0 += " AND " + FunzioneCampoValore
                                    End If
                                    Where0 += " ) "
                                ElseIf valore2 <> "*" AndAlso valore2 <> "" Then
                                    Where0 += " AND ( "
                                    Where0 += Campo + " <= '" + valore2 + "' "
                                    If FunzioneCampoValore <> "" Then
                                        Where0 += " AND " + FunzioneCampoValore
                                    End If
                                    Where0 += " ) "
                                End If

                            Case "like"
                                Where0 += " AND ( " + Campo + " LIKE '%" + valore1 + "%' ) "
                            Case "uguale"
                                Where0 += " AND (" + Campo + "='" + valore1 + "' ) "
                            Case "multi"
                                ' A comma list becomes an IN list: "A,B" gives IN ('A','B').
                                Where0 += " AND (" + Campo + " IN ('" + valore1.Replace(",", "','") + "') ) "
                            Case "escludi"
                                Where0 += " AND (" + Campo + " NOT IN ('" + valore1.Replace(",", "','") + "') ) "
                            Case "aggiungi"
                                Where += " OR (" + Campo + " IN ('" + valore1.Replace(",", "','") + "') )"

                        End Select
                    End If
                Else
                    'alcuni campi di out non hanno modalita di filtro, ma hanno cmq funzione campo valore

                    Dim FunzioneCampoValore As String = ""
                    If SoloFunzione = True AndAlso ListaFunzioni.ContainsKey("STRUT_" & r1ar.Item("CODICE") & "_FV") = True AndAlso (ListaFunzioni.Item("STRUT_" & r1ar.Item("CODICE") & "_FV") & "").Trim <> "" Then
                        FunzioneCampoValore = ListaFunzioni.Item("STRUT_" & r1ar.Item("CODICE") & "_FV") & ""
                        FunzioneCampoValore = FunzioneCampoValore.Replace("%CAMPO%", HashNomiCampi.Item(r1ar.Item("CODICE")))
                    End If
                    If FunzioneCampoValore <> "" Then
                        Where2 += " AND ( " + FunzioneCampoValore + " )"
                    End If
                End If
            Next
            ' Only the leading "AND" is dropped (4 characters), leaving the space before "(".
            If Where0.StartsWith(" AND ") Then Where0 = Where0.Substring(4)
            ' When there are "aggiungi" terms but no AND terms, the OR terms are discarded.
            ' Otherwise they are appended: "( (ZON='N' ) ) OR (AGE IN ('A1') )".
            If Where0 = "" And Where <> "" Then
                Where0 = ""
            ElseIf Where <> "" Then
                Where0 = "(" + Where0 + ")" + Where
            End If
            ' Function terms are always ANDed to the whole previous expression. If they stand
            ' alone, they lose their leading AND.
            If Where2 <> "" Then
                If Where0 = "" Then
                    If Where2.StartsWith(" AND ") Then Where2 = Where2.Substring(4)
                    Where0 = Where2
                Else
                    Where0 = "(" + Where0 + ")" + Where2
                End If
            End If

            Return Where0
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The exception is rethrown so that the caller does not use a partial filter.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Resolves a detail code to its description using the table that matches its 1-based position.
    ''' </summary>
    Public Function SalvaDatiTemporanei_RecuperaDescrizioneDettaglio(ByRef HashParametri As Hashtable, ByRef HashDescDettaglio1 As Hashtable, ByRef HashDescDettaglio2 As Hashtable, ByRef HashDescDettaglio3 As Hashtable, ByRef HashDescDettaglio4 As Hashtable, ByRef HashDescDettaglio5 As Hashtable, ByRef HashDescDettaglio6 As Hashtable, ByVal NumeroDettaglio As Integer, ByVal Dettaglio As String) As String
        Try
            Dim DescrDett As String = ""
            ' An empty code gives "" without any lookup.
            If Dettaglio = "" Then
                DescrDett = ""
            ElseIf HashParametri.Item("dettagli").ToString.Split(",")(NumeroDettaglio - 1) = "ITALIAESTERO" Then
                If Dettaglio = "I" Then
                    DescrDett = "Local country"
                ElseIf Dettaglio = "E" Then
                    DescrDett = "Foreign country"
                ElseIf Dettaglio = "D" Then
                    DescrDett = "Directional"
                End If
            Else
                ' Positions outside 1 to 6 give "". A code missing from its table makes the
                ' Hashtable item return Nothing, which is returned as it is.
                Select Case NumeroDettaglio
                    Case 1
                        DescrDett = HashDescDettaglio1.Item(Dettaglio)
                    Case 2
                        DescrDett = HashDescDettaglio2.Item(Dettaglio)
                    Case 3
                        DescrDett = HashDescDettaglio3.Item(Dettaglio)
                    Case 4
                        DescrDett = HashDescDettaglio4.Item(Dettaglio)
                    Case 5
                        DescrDett = HashDescDettaglio5.Item(Dettaglio)
                    Case 6
                        DescrDett = HashDescDettaglio6.Item(Dettaglio)
                End Select
            End If
            Return DescrDett
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' An error, such as NumeroDettaglio beyond the dettagli list, is logged and gives "".
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Runs the overload that takes a connection and a transaction, inside its own transaction on a
    ''' new company connection.
    ''' </summary>
    Public Sub Ordinamento(ByVal NumeroRicerca As String, ByRef HashParametri As Hashtable, ByVal Tab1 As String, ByVal Tab2 As String, ByVal CombinazioneDettagliValue As String, ByVal Ord_dettaglioValue As String, ByVal Ord_versoValue As String, ByVal Ord_annoValue As String)
        Dim DBDataOrdinamento As New Odbc.OdbcConnection
        Dim trans As Odbc.OdbcTransaction = Nothing
        Try
            DBDataOrdinamento.ConnectionString = Login.DBAziendaString
            DBDataOrdinamento.Open()
            ' All of the overload's work shares this transaction, so it is committed or rolled
            ' back as a unit.
            trans = DBDataOrdinamento.BeginTransaction()
            Ordinamento(DBDataOrdinamento, trans, NumeroRicerca, HashParametri, Tab1, Tab2, CombinazioneDettagliValue, Ord_dettaglioValue, Ord_versoValue, Ord_annoValue)

            'commit della connessione
            trans.Commit()
            DBDataOrdinamento.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' trans is still Nothing if Open or BeginTransaction failed, so there is nothing to
            ' roll back. Errors are not passed to the caller.
            If Not (trans Is Nothing) Then
                trans.Rollback()
            End If
        Finally
            ' Closes the connection on the error path too. The success path has already closed it.
            If DBDataOrdinamento.State <> ConnectionState.Closed Then DBDataOrdinamento.Close()
        End Try
    End Sub

End Class
