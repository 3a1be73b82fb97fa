' Assigns a page number and a sort position to the rows of tm_st_ricerche for one search key, mode
' and state, writing them back with one UPDATE per result row. Both entry points first find how
' many distinct DETTAGLIO1 values fit on a page, which is the largest count over the existing
' PAGINA groups. They then read the grouped rows in the requested order and start a new page
' whenever that count is passed. Ordinamento produces a flat order over one or all detail levels,
' while OrdinamentoAvanzato walks the detail levels recursively, ordering each level by its own
' entry in HashOrdinamenti and numbering only the deepest rows. Every command binds its values
' through AggiungiParametri and runs on the caller's connection and optional transaction, except
' in the OrdinamentoAvanzato overload that opens, commits and closes its own.
Imports System.Data.Odbc

Imports System.Drawing.Design
Imports System.Security.Cryptography

Partial Public Class FunzioniStatistiche

    ''' <summary>
    ''' Ord_dettaglioValue chooses the layout: DETTAGLIO sorts by every detail level counted in
    ''' HashParametri("dettagli"), and TOTALE sorts by the summed TOT or TOTQTA of one year. The
    ''' SELECT filters on HashParametri("CHIAVERICERCA") while the UPDATEs filter on NumeroRicerca,
    ''' so both must name the same search for the updates to hit rows.
    ''' </summary>
    Public Sub Ordinamento(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                           ByVal NumeroRicerca As String, _
                           ByRef HashParametri As Hashtable, ByVal Tab1 As String, ByVal Tab2 As String, _
                           ByVal CombinazioneDettagliValue As String, _
                           ByVal Ord_dettaglioValue As String, _
                           ByVal Ord_versoValue As String, _
                           ByVal Ord_annoValue As String)
        Try
            Dim ListaCampi As New ArrayList
            Dim DBCommand As OdbcCommand = Nothing
            Dim APAGE As String
            Dim Ord_dettaglio As String = Ord_dettaglioValue
            Dim Ord_verso As String = Ord_versoValue
            Dim Ord_anno As String = Ord_annoValue

            ' Maps the direction words to SQL: empty or "crescente" gives ASC and "decrescente"
            ' gives DESC. Any other value leaves it empty, so the column is written with no
            ' keyword and SQL's ascending default applies.
            Dim versoOrdinamentoSQL As String = ""
            If Not (Ord_verso = "" Or Ord_verso = "crescente") Then
                If Ord_verso = "decrescente" Then
                    versoOrdinamentoSQL = "DESC"
                End If
            Else
                versoOrdinamentoSQL = "ASC"
            End If

            ' Page capacity: for each existing PAGINA, count its distinct DETTAGLIO1 values and
            ' take the largest. If the pages hold 3, 5 and 4 distinct values, DettXPag becomes 5.
            APAGE = "SELECT MAX(DETTXPAG) AS DETTXPAG FROM ("
            APAGE = APAGE & " SELECT COUNT(DISTINCT DETTAGLIO1) AS DETTXPAG "
            APAGE = APAGE & " FROM tm_st_ricerche WHERE CHIAVERICERCA=? AND MODALITA=? "
            APAGE = APAGE & " AND STATO=? AND ESCLUDI=0 GROUP BY PAGINA"
            APAGE = APAGE & " ) AS media"
            Dim DettXPag As Integer = 0

            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(APAGE, DBData)
            Else
                DBCommand = New OdbcCommand(APAGE, DBData, DBDataTran)
            End If
            ' Here MODALITA and STATO are bound as Tab2 lower-cased and Tab1 upper-cased, while
            ' the later statements bind Tab2 and Tab1 as given.
            AggiungiParametri(DBCommand, New ArrayList From {HashParametri("CHIAVERICERCA"), Tab2.ToLower, Tab1.ToUpper})

            Dim recordAppoggioAPAGE As Object = DBCommand.ExecuteScalar
            ' With no matching rows, MAX returns NULL and DettXPag stays 0. The paging loop then
            ' starts a new page at every new DETTAGLIO1, so the first group lands on page 2.
            If Not recordAppoggioAPAGE Is Nothing AndAlso Not recordAppoggioAPAGE Is DBNull.Value Then
                DettXPag = Integer.Parse(recordAppoggioAPAGE)
            End If

            'SELEZIONO LE COMBINAZIONI DA INSERIRE NELLA RICERCA
            Dim CombinazioneDettagli As String = ""

            If If(CombinazioneDettagliValue, "").Trim() <> "" Then
                CombinazioneDettagli = CombinazioneDettagliValue
            End If

            Dim NumLivelliDettaglio As Integer = 1
            If CombinazioneDettagli <> "" Then
                NumLivelliDettaglio = CombinazioneDettagli.Split("_").Count + 1
            End If

            Dim JoinCombinazioneDettagli As String = ""
            Dim APAGE1 As String = ""
            Dim aggCampi As String = ""

            ' Criteri and ParametriCriteri grow together: every ? added to the text needs its
            ' value appended to the list at the same position.
            Dim Criteri As String = " WHERE CHIAVERICERCA=? AND MODALITA=?  AND STATO=? AND ESCLUDI=0"
            Dim ParametriCriteri As New ArrayList From {HashParametri("CHIAVERICERCA"), Tab2, Tab1}
            Dim ORDINECOND2 = " ORDER BY "
            Dim GRUPPODETT2 = " GROUP BY "

            Select Case Ord_dettaglio.ToUpper
                Case "DETTAGLIO"
                    ' Only the number of comma-separated items matters. For example, "a,b" gives
                    ' two levels: the query selects DETTAGLIO1 and DETTAGLIO2 with their MAX
                    ' descriptions, groups on both and orders by DETTAGLIO1 ASC,DETTAGLIO2
                    ' ASC,ORDINE.
                    Dim dettagliSelezionati As Integer = HashParametri("dettagli").ToString.Split(",").Count
                    For i = 1 To dettagliSelezionati
                        aggCampi = aggCampi & "tm_st_ricerche.DETTAGLIO" & i & " ,MAX(tm_st_ricerche.DESCDETTAGLIO" & i & ") AS DESCDETTAGLIO" & i & " , "

                        If HashParametri.ContainsKey("descrizionedettaglio") AndAlso HashParametri("descrizionedettaglio") = "descrizione" Then
                            ORDINECOND2 = ORDINECOND2 & "DESCDETTAGLIO" & i
                        Else
                            ORDINECOND2 = ORDINECOND2 & "DETTAGLIO" & i
                        End If
                        ORDINECOND2 = ORDINECOND2 & " " & versoOrdinamentoSQL & ","
                        GRUPPODETT2 = GRUPPODETT2 & " DETTAGLIO" & i & ","
                    Next
                    ' ORDINE, selected as MAX(ORDINE), breaks ties after every detail level. It
                    ' also keeps ORDINECOND2 from ending in a comma.
                    ORDINECOND2 = ORDINECOND2 & "ORDINE"
                    aggCampi = aggCampi & "MAX(tm_st_ricerche.ANNO) AS ANNO, MAX(tm_st_ricerche.ORDINE) AS ORDINE "

                Case "TOTALE"

                    aggCampi = aggCampi & "tm_st_ricerche.DETTAGLIO1,MAX(tm_st_ricerche.DESCDETTAGLIO1) AS DESCDETTAGLIO1,MAX(tm_st_ricerche.ANNO) AS ANNO,SUM(tm_st_ricerche.TOT) AS TOT,SUM(tm_st_ricerche.TOTQTA) AS TOTQTA"

                    ' Both value modes sort by TOT and QUANTITA sorts by TOTQTA. DETTAGLIO1
                    ' follows as the tie-breaker, so equal totals still come out in a fixed order.
                    Select Case Tab2.ToUpper
                        Case "VALORETOTALE"
                            ORDINECOND2 = ORDINECOND2 & "TOT " & versoOrdinamentoSQL
                        Case "VALOREUNITARIO"
                            ORDINECOND2 = ORDINECOND2 & "TOT " & versoOrdinamentoSQL
                        Case "QUANTITA"
                            ORDINECOND2 = ORDINECOND2 & "TOTQTA " & versoOrdinamentoSQL
                    End Select
                    ORDINECOND2 = ORDINECOND2 & ",DETTAGLIO1"
                    GRUPPODETT2 = GRUPPODETT2 & " DETTAGLIO1,"
                    ' The year is embedded as a quoted literal with single quotes doubled rather
                    ' than bound. STATO2=? takes Tab1, appended last to match its position.
                    Criteri = Criteri & " AND ANNO='" & If(Ord_anno, "").Replace("'", "''") & "' AND STATO2=?"
                    ParametriCriteri.Add(Tab1)
            End Select

            ' The GROUP BY text always ends in a comma from the branches above, and TrimEnd strips
            ' it.
            If ORDINECOND2.EndsWith(",") Then ORDINECOND2 = ORDINECOND2.TrimEnd(",")
            If GRUPPODETT2.EndsWith(",") Then GRUPPODETT2 = GRUPPODETT2.TrimEnd(",")

            APAGE1 = APAGE1 & "SELECT " & aggCampi
            APAGE1 = APAGE1 & " FROM tm_st_ricerche"
            APAGE1 = APAGE1 & Criteri & GRUPPODETT2
            APAGE1 = APAGE1 & ORDINECOND2

            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(APAGE1, DBData)
            Else
                DBCommand = New OdbcCommand(APAGE1, DBData, DBDataTran)
            End If
            AggiungiParametri(DBCommand, ParametriCriteri)

            Using Reader As OdbcDataReader = DBCommand.ExecuteReader

            Dim lvl1 As String = Nothing
            Dim countOrdPAg As Integer = 0
            Dim currPage As Integer = 1
            Dim currOrder As Integer = 0
            Dim Query As String
            Query = ""
            ' Rows arrive in the SELECT's order, so page breaks follow the sort. countOrdPAg
            ' counts distinct DETTAGLIO1 values on the current page: with DettXPag 2 and
            ' DETTAGLIO1 values A, A, B, C, the pages are 1, 1, 1, 2.
            While Reader.Read
                ' Only a change of DETTAGLIO1 counts, so in DETTAGLIO mode all rows sharing a
                ' first-level value stay on one page even when their deeper levels differ.
                If lvl1 <> Reader("DETTAGLIO1") Then
                    lvl1 = Reader("DETTAGLIO1")
                    countOrdPAg = countOrdPAg + 1
                    If countOrdPAg > DettXPag Then
                        currPage = currPage + 1
                        countOrdPAg = 1
                    End If
                End If

                ' ORDINAMENTO numbers each result row from 1 in read order, independent of the
                ' page.
                currOrder = currOrder + 1

                ' The WHERE has no ESCLUDI or ANNO filter, so every row of the search whose detail
                ' values match gets this page and position, including rows of other years in
                ' TOTALE mode.
                Query = " UPDATE tm_st_ricerche SET PAGINA=" & currPage & ", ORDINAMENTO=" & currOrder
                Query = Query & " WHERE CHIAVERICERCA=? AND MODALITA=? AND STATO=?"
                Select Case Ord_dettaglio.ToUpper
                    Case "DETTAGLIO"
                        Dim dettagliSelezionati As Integer = HashParametri("dettagli").ToString.Split(",").Count
                        For i = 1 To dettagliSelezionati
                            Query = Query & " AND DETTAGLIO" & i & "='" & Reader("DETTAGLIO" & i).ToString.Replace("'", "''") & "'"
                        Next
                    Case "TOTALE"
                        Query = Query & " AND DETTAGLIO1='" & Reader("DETTAGLIO1").ToString.Replace("'", "''") & "'"
                End Select


                If DBDataTran Is Nothing Then
                    DBCommand = New OdbcCommand(Query, DBData)
                Else
                    DBCommand = New OdbcCommand(Query, DBData, DBDataTran)
                End If
                ' Values bind to the three ? in order: NumeroRicerca to CHIAVERICERCA, Tab2 to
                ' MODALITA and Tab1 to STATO. The detail values are already inlined with quotes
                ' doubled.
                AggiungiParametri(DBCommand, New ArrayList From {NumeroRicerca, Tab2, Tab1})

                ' The exception stops the loop. The Catch below logs it and raises it again, so the
                ' caller can roll back the updates made so far in its transaction.
                If DBCommand.ExecuteNonQuery < 1 Then
                    Throw New Exception("Er_UpdateOrdinamento")
                End If
            End While
            End Using
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' ODBC binds parameters by position, so the "?" name is only a placeholder and the list order
    ''' must follow the ? markers in the text. Nothing items are sent as DBNull.Value, that is, SQL
    ''' NULL.
    ''' </summary>
    Private Sub AggiungiParametri(ByVal Cmd As OdbcCommand, ByVal Valori As ArrayList)
        For Each Valore As Object In Valori
            Cmd.Parameters.AddWithValue("?", If(Valore, DBNull.Value))
        Next
    End Sub

    ''' <summary>
    ''' Runs the recursive ordering in its own connection and transaction and commits only if every
    ''' level succeeds. A failure is logged and rolled back here but not raised again, so the caller
    ''' sees no exception.
    ''' </summary>
    Public Sub OrdinamentoAvanzato(ByVal NumeroRicerca As String, _
                                   ByRef HashParametri As Hashtable, ByVal Tab1 As String, ByVal Tab2 As String, _
                                   ByVal NumeroDettagli As Integer, ByVal HashOrdinamenti As Hashtable, ByVal CurrLivello As Integer, ByVal PaginaLvlPrinc As Integer, _
                                   ByRef OrdineAttuale As Integer, ByVal ListaDettagliLivelli As ArrayList, _
                                   Optional ByVal DettXPag As Integer = 0)

        Dim DBData As New OdbcConnection
        Dim DBDataTran As OdbcTransaction = Nothing

        Try
            ' Each UPDATE of the whole tree runs inside this one transaction.
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataTran = DBData.BeginTransaction
            ' The inner overload logs its own errors and raises them again. So an inner failure
            ' skips the commit and reaches the rollback.
            OrdinamentoAvanzato(DBData, DBDataTran, NumeroRicerca, _
                                HashParametri, Tab1, Tab2, NumeroDettagli, HashOrdinamenti, CurrLivello, PaginaLvlPrinc, OrdineAttuale, ListaDettagliLivelli, DettXPag)
            DBDataTran.Commit()
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The check covers a failure while opening the connection or in BeginTransaction, when
            ' there is no transaction to roll back.
            If Not DBDataTran Is Nothing Then DBDataTran.Rollback()
        Finally
            ' Closes the connection on the failure path; on success it is already closed.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Orders one detail level, CurrLivello, within the rows selected by the parent filters in
    ''' ListaDettagliLivelli. It recurses for each row until level NumeroDettagli, where the leaf
    ''' rows get their PAGINA and ORDINAMENTO. The top call passes CurrLivello 1 and an empty list,
    ''' and OrdineAttuale gives the first position to write.
    ''' </summary>
    Public Sub OrdinamentoAvanzato(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                              ByVal NumeroRicerca As String, _
                              ByRef HashParametri As Hashtable, ByVal Tab1 As String, ByVal Tab2 As String, _
                              ByVal NumeroDettagli As Integer, ByVal HashOrdinamenti As Hashtable, ByVal CurrLivello As Integer, ByVal PaginaLvlPrinc As Integer, _
                              ByRef OrdineAttuale As Integer, ByVal ListaDettagliLivelli As ArrayList, _
                              Optional ByVal DettXPag As Integer = 0)
        Dim APAGE As String = ""


        Try
            Dim ListaCampi As New ArrayList
            Dim DBCommand As OdbcCommand = Nothing

            ' DettXPag is passed down to each child, so the page capacity query normally runs
            ' once, at the top level. A level runs it again only when the value is still 0.
            If DettXPag = 0 Then
                APAGE = "SELECT MAX(DETTXPAG) AS DETTXPAG FROM ("
                APAGE = APAGE & " SELECT COUNT(DISTINCT DETTAGLIO1) AS DETTXPAG "
                APAGE = APAGE & " FROM tm_st_ricerche WHERE CHIAVERICERCA=? AND MODALITA=? "
                APAGE = APAGE & " AND STATO=? AND ESCLUDI=0 GROUP BY PAGINA"
                APAGE = APAGE & " ) AS media"

                If DBDataTran Is Nothing Then
                    DBCommand = New OdbcCommand(APAGE, DBData)
                Else
                    DBCommand = New OdbcCommand(APAGE, DBData, DBDataTran)
                End If
                AggiungiParametri(DBCommand, New ArrayList From {HashParametri("CHIAVERICERCA"), Tab2.ToLower, Tab1.ToUpper})

                Dim recordAppoggioAPAGE As Object = DBCommand.ExecuteScalar
                If Not recordAppoggioAPAGE Is Nothing AndAlso Not recordAppoggioAPAGE Is DBNull.Value Then
                    DettXPag = Integer.Parse(recordAppoggioAPAGE)
                End If
            End If


            'Config dettagli selezionati
            Dim aggCampi As String = ""
            Dim Criteri As String = " WHERE CHIAVERICERCA=? AND MODALITA=? AND STATO=? AND ESCLUDI=0"
            Dim ParametriCriteri As New ArrayList From {HashParametri("CHIAVERICERCA"), Tab2, Tab1}
            Dim ORDINECOND2 = ""
            Dim GRUPPODETT2 = ""

            ' The lookup uses the Integer CurrLivello as key, so the keys must be stored as
            ' Integer too. The entry has the form type#year#direction. A missing entry or one with
            ' fewer than three fields makes the indexing below throw IndexOutOfRangeException.
            Dim ConfigOrdinamento As String = HashOrdinamenti(CurrLivello)
            Dim TipoOrdinamento As String = If(ConfigOrdinamento, "").Trim.Split("#")(0)
            Dim AnnoOrdinamento As String = If(ConfigOrdinamento, "").Trim.Split("#")(1)
            Dim OrdineOrdinamento As String = If(ConfigOrdinamento, "").Trim.Split("#")(2)
            Dim versoOrdinamentoSQL As String = ""
            ' Same mapping as in Ordinamento, except that ASC or DESC in any case is also accepted
            ' and passed through upper-cased.
            If Not (OrdineOrdinamento = "" Or OrdineOrdinamento = "crescente") Then
                If OrdineOrdinamento = "decrescente" Then
                    versoOrdinamentoSQL = "DESC"
                ElseIf OrdineOrdinamento.ToUpper = "ASC" OrElse OrdineOrdinamento.ToUpper = "DESC" Then
                    versoOrdinamentoSQL = OrdineOrdinamento.ToUpper
                End If
            Else
                versoOrdinamentoSQL = "ASC"
            End If

            ' Each branch selects the current level's DETTAGLIO and description, groups by it and
            ' fills the ORDER BY. Only TOTALE and the month and quarter types add the year filter.
            Select Case TipoOrdinamento.ToUpper
                Case "DETTAGLIO"
                    aggCampi = aggCampi & "tm_st_ricerche.DETTAGLIO" & CurrLivello & ",MAX(tm_st_ricerche.DESCDETTAGLIO" & CurrLivello & ") as DESCDETTAGLIO" & CurrLivello

                    If HashParametri.ContainsKey("descrizionedettaglio") AndAlso HashParametri("descrizionedettaglio") = "descrizione" Then
                        ORDINECOND2 = ORDINECOND2 & "DESCDETTAGLIO" & CurrLivello
                    Else
                        ORDINECOND2 = ORDINECOND2 & "DETTAGLIO" & CurrLivello
                    End If
                    ' MAX(ORDINE) breaks ties after the detail column.
                    ORDINECOND2 = ORDINECOND2 & " " & versoOrdinamentoSQL & ",MAX(ORDINE)"


                    GRUPPODETT2 = GRUPPODETT2 & " DETTAGLIO" & CurrLivello & ","
                Case "TOTALE"
                    aggCampi = aggCampi & "tm_st_ricerche.DETTAGLIO" & CurrLivello & ",MAX(tm_st_ricerche.DESCDETTAGLIO" & CurrLivello & ") as DESCDETTAGLIO" & CurrLivello & ",SUM(tm_st_ricerche.TOT) AS TOT,SUM(tm_st_ricerche.TOTQTA) AS TOTQTA"
                    ' The year from the configuration is inlined as a quoted literal with single
                    ' quotes doubled.
                    Criteri = Criteri & " AND ANNO='" & AnnoOrdinamento.Replace("'", "''") & "'"

                    Select Case Tab2.ToUpper
                        Case "VALORETOTALE"
                            ORDINECOND2 = ORDINECOND2 & "TOT " & versoOrdinamentoSQL
                        Case "VALOREUNITARIO"
                            ORDINECOND2 = ORDINECOND2 & "TOT " & versoOrdinamentoSQL
                        Case "QUANTITA"
                            ORDINECOND2 = ORDINECOND2 & "TOTQTA " & versoOrdinamentoSQL
                    End Select
                    ORDINECOND2 = ORDINECOND2 & ",DETTAGLIO" & CurrLivello

                    GRUPPODETT2 = GRUPPODETT2 & " DETTAGLIO" & CurrLivello & ","
                Case Else
                    ' A type starting with MESE or TRIMESTRE sorts by the monthly columns: MESE
                    ' picks one month's VAL and QTA columns, and TRIMESTRE sums three of them.
                    If If(TipoOrdinamento, "").Trim().ToUpper().StartsWith("MESE") OrElse If(TipoOrdinamento, "").Trim().ToUpper().StartsWith("TRIMESTRE") Then
                        Dim appCampiVal As String = ""
                        Dim appCampiQta As String = ""
                        If If(TipoOrdinamento, "").Trim.ToUpper.StartsWith("MESE") Then
                            ' The digits after MESE become the column suffix as written: "MESE03"
                            ' selects VAL03 and QTA03, while "MESE3" would select VAL3. Anything
                            ' other than digits is rejected before it reaches the SQL text.
                            TipoOrdinamento = If(TipoOrdinamento, "").Trim().ToUpper().Replace("MESE", "")
                            If TipoOrdinamento = "" OrElse Not TipoOrdinamento.All(AddressOf Char.IsDigit) Then
                                Throw New ArgumentException("TipoOrdinamento")
                            End If
                            appCampiVal = appCampiVal & "VAL" & TipoOrdinamento
                            appCampiQta = appCampiQta & "QTA" & TipoOrdinamento
                        ElseIf If(TipoOrdinamento, "").Trim.ToUpper.StartsWith("TRIMESTRE") Then
                            TipoOrdinamento = If(TipoOrdinamento, "").Trim.ToUpper().Replace("TRIMESTRE", "")
                            ' Quarter n covers months 3n-2 to 3n. For example, "TRIMESTRE2" gives
                            ' months 4 to 6, so VAL04+VAL05+VAL06 and QTA04+QTA05+QTA06. A suffix
                            ' that is not a number makes Integer.Parse throw.
                            Dim startMonth As Integer = Integer.Parse(TipoOrdinamento) * 3 - 2
                            Dim endMonth As Integer = Integer.Parse(TipoOrdinamento) * 3
                            For indiceMese As Integer = startMonth To endMonth
                                appCampiVal = appCampiVal & "VAL" & indiceMese.ToString.PadLeft(2, "0") & "+"
                                appCampiQta = appCampiQta & "QTA" & indiceMese.ToString.PadLeft(2, "0") & "+"
                            Next
                        End If

                        If appCampiVal.EndsWith("+") Then appCampiVal = appCampiVal.TrimEnd("+")
                        If appCampiQta.EndsWith("+") Then appCampiQta = appCampiQta.TrimEnd("+")

                        ' The sums are aliased by the stripped suffix, so quarter 2 yields columns
                        ' VAL2 and QTA2, and the ORDER BY below names those aliases.
                        aggCampi = aggCampi & "DETTAGLIO" & CurrLivello & ",MAX(DESCDETTAGLIO" & CurrLivello & ") AS DESCDETTAGLIO" & CurrLivello & ","
                        aggCampi = aggCampi & "SUM(" & appCampiVal & ") AS VAL" & TipoOrdinamento.ToUpper() & " ,SUM(" & appCampiQta & ") AS QTA" & TipoOrdinamento.ToUpper()
                        Criteri = Criteri & " AND ANNO='" & AnnoOrdinamento.Replace("'", "''") & "'"

                        Select Case Tab2.ToUpper
                            Case "VALORETOTALE"
                                ORDINECOND2 = ORDINECOND2 & "VAL" & TipoOrdinamento.ToUpper() & " " & versoOrdinamentoSQL
                            Case "VALOREUNITARIO"
                                ORDINECOND2 = ORDINECOND2 & "VAL" & TipoOrdinamento.ToUpper() & " " & versoOrdinamentoSQL
                            Case "QUANTITA"
                                ORDINECOND2 = ORDINECOND2 & "QTA" & TipoOrdinamento.ToUpper() & " " & versoOrdinamentoSQL
                        End Select
                        ORDINECOND2 = ORDINECOND2 & ",DETTAGLIO" & CurrLivello
                        GRUPPODETT2 = GRUPPODETT2 & " DETTAGLIO" & CurrLivello & ","
                    End If
            End Select
            ' This filter is added for every type, after any year literal, so Tab1 is always the
            ' fourth bound value.
            Criteri = Criteri & " AND STATO2=?"
            ParametriCriteri.Add(Tab1)

            ' Parent filters are literal AND clauses built by the calling level, such as " AND
            ' DETTAGLIO1='A'", which narrow this level to one branch of the tree.
            For Each tmp As String In ListaDettagliLivelli
                Criteri = Criteri & tmp
            Next

            APAGE = "SELECT " & aggCampi
            APAGE = APAGE & " FROM tm_st_ricerche"
            APAGE = APAGE & Criteri
            ' Trim(",") drops the trailing comma left by the branches above.
            APAGE = APAGE & " GROUP BY " & GRUPPODETT2.Trim(",")
            APAGE = APAGE & " ORDER BY " & ORDINECOND2.Trim(",")

            If DBDataTran Is Nothing Then
                DBCommand = New OdbcCommand(APAGE, DBData)
            Else
                DBCommand = New OdbcCommand(APAGE, DBData, DBDataTran)
            End If
            AggiungiParametri(DBCommand, ParametriCriteri)

            Using Reader As OdbcDataReader = DBCommand.ExecuteReader

            Dim lvl1 As String = Nothing
            Dim countOrdPAg As Integer = 0
            Dim currPage As Integer = 1
            ' Only level 1 computes pages. Deeper levels take the parent's current page, so a
            ' whole branch lands on the same page as its first-level row.
            If CurrLivello > 1 Then currPage = PaginaLvlPrinc

            Dim Query As String
            APAGE = ""

            'Cerco di clonare l'array lista dettaglo livelli attuale e poi lo uso quando eseguo il ricorsivo
            Dim ArrayListaDettagliLivelli As ArrayList = CType(ListaDettagliLivelli.Clone, ArrayList)
            While Reader.Read

                ' Level 1 groups by DETTAGLIO1, so each row is a new value: with DettXPag 3, rows
                ' 1 to 3 go on page 1 and row 4 on page 2.
                If CurrLivello = 1 Then
                    If lvl1 <> Reader("DETTAGLIO1") Then
                        lvl1 = Reader("DETTAGLIO1")
                        countOrdPAg = countOrdPAg + 1
                        If countOrdPAg > DettXPag Then
                            currPage = currPage + 1
                            countOrdPAg = 1
                        End If
                    End If
                End If

                If CurrLivello < NumeroDettagli Then
                    ' Each row restarts from the snapshot, so a sibling's filter never carries
                    ' over: for rows A and B, the child calls get only DETTAGLIO1='A' and only
                    ' DETTAGLIO1='B'. Reassigning the ByVal parameter leaves the parent's own list
                    ' unchanged.
                    ListaDettagliLivelli = CType(ArrayListaDettagliLivelli.Clone, ArrayList)
                    ListaDettagliLivelli.Add(" AND DETTAGLIO" & CurrLivello & "='" & Reader("DETTAGLIO" & CurrLivello).ToString.Replace("'", "''") & "'")
                    ' OrdineAttuale is passed ByRef, so numbering continues across the whole tree
                    ' in depth-first order. A child failure is logged inside the child and raised
                    ' again, which stops this level too.
                    OrdinamentoAvanzato(DBData, DBDataTran, NumeroRicerca, _
                                        HashParametri, Tab1, Tab2, NumeroDettagli, HashOrdinamenti, CurrLivello + 1, currPage, OrdineAttuale, ListaDettagliLivelli, DettXPag)
                Else
                    'Solo in questo caso eseguo l'ordinamento
                    APAGE = " UPDATE tm_st_ricerche SET PAGINA=" & currPage & ", ORDINAMENTO=" & OrdineAttuale
                    ' Leaf rows are matched by every parent filter plus this level's value. There
                    ' is no ESCLUDI or ANNO filter, so rows of all years with these details share
                    ' the position.
                    APAGE = APAGE & " WHERE CHIAVERICERCA=? AND MODALITA=? AND STATO=?"
                    For Each tmp As String In ListaDettagliLivelli
                        APAGE = APAGE & tmp
                    Next
                    APAGE = APAGE & " AND DETTAGLIO" & CurrLivello & "='" & Reader("DETTAGLIO" & CurrLivello).ToString.Replace("'", "''") & "'"


                    If DBDataTran Is Nothing Then
                        DBCommand = New OdbcCommand(APAGE, DBData)
                    Else
                        DBCommand = New OdbcCommand(APAGE, DBData, DBDataTran)
                    End If
                    AggiungiParametri(DBCommand, New ArrayList From {NumeroRicerca, Tab2, Tab1})

                    ' An update that matches nothing throws, and the Catch raises it again to the
                    ' parent level.
                    If DBCommand.ExecuteNonQuery < 1 Then
                        Throw New Exception("Er_UpdateOrdinamento")
                    End If
                    ' Only leaves consume positions. Starting from 1, leaves A/x, A/y and B/z get
                    ' 1, 2 and 3, and the caller reads the next free value back through the ByRef
                    ' parameter.
                    OrdineAttuale = OrdineAttuale + 1
                End If
            End While
            End Using


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try


    End Sub

End Class
