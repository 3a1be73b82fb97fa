' Builds the SQL and the row lists behind a top-20 sales analysis with cost and price figures.
' GeneraSQL_CostoPrezzo_3Anni returns a per-year cost, price and quantity query for one product
' over the current and two previous years. When cost-based profits are in use it reads invoice
' rows and open delivery-note rows; otherwise it reads a monthly statistics table.
' ValorizzaRigheTop20 reads a grand total and then a ranked list of codes, keeps leading codes
' until their combined share passes 30 percent, and puts the remainder into an "altro" row. When
' profits are in use it also fills price, cost, margin, multiplier and markup for each row. Both
' methods take HashValTabella, which maps logical column names to the physical columns of the
' statistics table.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc

Partial Public Class FunzioniStatistiche

    ''' <summary>
    ''' Returns query text, not data. Its columns differ by branch: CODICEARTICOLO, ANNO, COSTO,
    ''' PREZZO, QUANTITA when UsaProfitti is OK, otherwise PRODOTTO, ANNO, PREZZO, QUANTITA, COSTO,
    ''' so callers must read them by name. HashValTabella is read only in the second branch, where
    ''' it must hold TABELLA, VALORETOTALE, QUANTITA, PRODOTTO, ANNO, STATO and the client column
    ''' keys.
    ''' </summary>
    Private Function GeneraSQL_CostoPrezzo_3Anni(ByRef HashValTabella As Hashtable, _
                                                Prodotto As String, _
                                                Cliente As FunzioniElementi.AnagraficaElementi, _
                                                UsaProfitti As stResult) As String
        Try
            Dim AppoggioD As Dictionary(Of String, String) = Utility.GetParameters("StatVendite", "", True)
            ' When the StatVendite parameter CONSIDERASCONTOPAG is set, the invoice price total
            ' subtracts the payment discount; a missing flag counts as off.
            Dim SottraiScontoPagamento As Boolean = AppoggioD.GetFlag("CONSIDERASCONTOPAG", False)

            '********************************** 27/01/2015 **********************************
            '*** aggiungo queste due due righe qua per rispettare gli scoping ******************
            Dim IDNota_Ac As String = "'" & New FunzioniAnagrafiche(Login).RecuperaCausaliVenditaDaTipo(FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito).Replace(",", "','") & "'"
            ' Turns a column list into a null-safe sum: {A, B} gives "COALESCE(A, 0.0)
            ' +COALESCE(B, 0.0) " once the trailing plus is trimmed, so a null column counts as
            ' zero instead of making the whole total null.
            Dim GetPriceColumn As Func(Of List(Of String), String) = Function(Lista As List(Of String))
                                                                        Dim Colonne As String = ""
                                                                        For Each Colonna As String In Lista
                                                                            Colonne &= "COALESCE(" & Colonna & ", 0.0) +"
                                                                        Next
                                                                        Return Colonne.TrimEnd("+")
                                                                    End Function
            Dim BuildColumns As Func(Of List(Of String), String) = Function(Lista As List(Of String)) GetPriceColumn(Lista).Replace(") + COALESCE(", ") + ( SELECT")
            '********************************** 27/01/2015 **********************************
            '********************************************************************************

            Dim AnnoCorrente As Integer = Date.Today.Year
            Dim SQLQuery As String = ""
            If UsaProfitti = stResult.OK Then
                Dim ListaPrezzo As New List(Of String) From {"RITRASPORTO", "RISERVIZI", "RIAGG1", "RIAGG2", "RIAGG3", "VATOTVA"}
                If SottraiScontoPagamento Then
                    ' The leading minus ends up inside COALESCE, so this column is negated and
                    ' subtracted from the price total.
                    ListaPrezzo.Add("-VASCONTOPAGVA")
                End If
                ' Delivery-note prices use the same columns but never subtract the payment
                ' discount.
                Dim ListaPrezzo_DDT As New List(Of String) From {"RITRASPORTO", "RISERVIZI", "RIAGG1", "RIAGG2", "RIAGG3", "VATOTVA"}

                Dim FieldClienti As String = "CLIENTEFATTURAZIONE"
                ' A client code that is not its own billing client is matched on ELEMENTO instead
                ' of the billing-client column; with no code the client filter is left out
                ' entirely.
                If Cliente.Codice.IsNotEmpty AndAlso Cliente.Codice <> Cliente.ClienteFatturazione Then FieldClienti = "ELEMENTO"

                ' The outer query adds up the invoice and delivery-note subtotals per article and
                ' year.
                SQLQuery = "SELECT CODICEARTICOLO, ANNO, SUM(COSTOTOTALE) AS COSTO, SUM(PREZZOTOTALE) AS PREZZO, SUM(QUANTITA) AS QUANTITA FROM ("
                'tabella fatturato + abbuoni
                SQLQuery &= " 	(SELECT CODICEARTICOLO,"
                SQLQuery &= "     " & GeneraSQL_Ultimi3Anni("DATAFATTURA", 0) & " AS ANNO,"
                SQLQuery &= " 		SUM(" & BuildColumns(New List(Of String) From {"COTOT"}) & ") AS COSTOTOTALE,"

                SQLQuery &= " 		SUM(" & BuildColumns(ListaPrezzo) & ") AS PREZZOTOTALE,"

                ' The literal origin column keeps an invoice row and a delivery-note row with
                ' equal figures distinct, since the UNION below drops duplicate rows.
                SQLQuery &= " 		'FATTURE' AS DOCUMENTOORIGINE,"
                SQLQuery &= "         SUM(QUANTITA) AS QUANTITA"
                SQLQuery &= " 	FROM vl_fatven_rows_cost"
                SQLQuery &= " 	WHERE CODICEARTICOLO = '" & Utility.ValidateSQL(Prodotto) & "'"
                ' The bounds are the years with 0000 and 9999 appended, so for current year Y any
                ' value from (Y-2)0000 to Y9999 is taken, spanning the three years.
                SQLQuery &= "         AND DATAFATTURA BETWEEN " & AnnoCorrente - 2 & "0000 AND " & AnnoCorrente & "9999"
                ' Rows whose cost is null or zero are left out of both the cost and the price
                ' totals.
                SQLQuery &= "         AND (COTOT IS NOT NULL AND COTOT <> 0)"
                If Cliente.Codice.IsNotEmpty Then SQLQuery &= " AND " & FieldClienti & " = '" & Utility.ValidateSQL(Cliente.Codice) & "'"
                SQLQuery &= " 	GROUP BY CODICEARTICOLO, " & GeneraSQL_Ultimi3Anni("DATAFATTURA", 0)
                SQLQuery &= " 	) "
                SQLQuery &= " 	UNION "
                'Recupero i ddt non chiusi non fatturati
                SQLQuery &= " 	(SELECT CODICEARTICOLO,"
                SQLQuery &= "         " & GeneraSQL_Ultimi3Anni("DATADDT", 0) & " AS ANNO,"

                ' Cost and price are prorated to the part not yet invoiced: a row with COTOT 100,
                ' QUANTITA 10 and QUANTITAFATTURAZIONE 4 contributes 100 / 10 * 6 = 60, with
                ' quantity 6.
                SQLQuery &= " 		SUM(" & GetPriceColumn(New List(Of String) From {"COTOT"}) & " / QUANTITA * (QUANTITA - QUANTITAFATTURAZIONE)) AS COSTOTOTALE, "

                SQLQuery &= " 		SUM((" & GetPriceColumn(ListaPrezzo_DDT) & ") / QUANTITA * (QUANTITA - QUANTITAFATTURAZIONE)) AS PREZZOTOTALE,"

                SQLQuery &= " 		'DDT' AS DOCUMENTOORIGINE,"
                SQLQuery &= "         SUM(QUANTITA - QUANTITAFATTURAZIONE) AS QUANTITA"
                SQLQuery &= " 	FROM vl_ddtven_rows_cost"
                SQLQuery &= " 	WHERE CODICEARTICOLO = '" & Utility.ValidateSQL(Prodotto) & "'"
                SQLQuery &= "         AND DATADDT BETWEEN " & AnnoCorrente - 2 & "0000 AND " & AnnoCorrente & "9999"
                SQLQuery &= "         AND (COTOT IS NOT NULL AND COTOT <> 0)"
                If Cliente.Codice.IsNotEmpty Then SQLQuery &= " AND " & FieldClienti & " = '" & Utility.ValidateSQL(Cliente.Codice) & "'"
                ' Only rows with quantity still to invoice and a progress code other than C count,
                ' so every remaining quantity summed is above zero.
                SQLQuery &= " 		AND QUANTITA > QUANTITAFATTURAZIONE"
                SQLQuery &= " 		AND AVANZAMENTOFATTURAZIONE <> 'C'"
                SQLQuery &= " 	GROUP BY CODICEARTICOLO, " & GeneraSQL_Ultimi3Anni("DATADDT", 0)
                SQLQuery &= " 	) "
                SQLQuery &= "  ) t"
                ' Rows whose year expression yields null are dropped before grouping.
                SQLQuery &= " WHERE ANNO IS NOT NULL"
                SQLQuery &= " GROUP BY CODICEARTICOLO, ANNO"
            Else
                Dim FieldClienti As String = "CLIENTEFATTURAZIONE"
                ' Here a client that differs from its billing client is matched through the
                ' CLIENTESPEDIZIONE key of HashValTabella, which supplies the actual column name.
                If Cliente.Codice.IsNotEmpty AndAlso Cliente.Codice <> Cliente.ClienteFatturazione Then FieldClienti = "CLIENTESPEDIZIONE"
                Dim NomeTabella As String = HashValTabella.Item("TABELLA")
                Dim TipoRiga As TipoRiga = GetTipoRiga(NomeTabella)
                Dim OrderPrezzo As String = "("
                Dim OrderQuantita As String = "("
                ' Each comma in the VALORETOTALE and QUANTITA entries is replaced by the two-digit
                ' month. An entry "VAL," yields VAL01 through VAL12, so OrderPrezzo becomes
                ' "(VAL01+VAL02+...+VAL12)", a yearly total built from twelve monthly columns.
                For i As Integer = 1 To 12
                    Dim FieldPrezzo As String = HashValTabella.Item("VALORETOTALE")
                    Dim FieldQuantita As String = HashValTabella.Item("QUANTITA")
                    Dim Appendix As String = i.ToString.PadLeft(2, "0")
                    FieldPrezzo = FieldPrezzo.Replace(",", Appendix)
                    FieldQuantita = FieldQuantita.Replace(",", Appendix)
                    OrderPrezzo &= FieldPrezzo & "+"
                    OrderQuantita &= FieldQuantita & "+"
                Next
                OrderPrezzo = OrderPrezzo.TrimEnd("+") & ")"
                OrderQuantita = OrderQuantita.TrimEnd("+") & ")"

                ' Sales rows supply price and quantity, and cost rows supply cost from the same
                ' monthly value columns. UNION ALL keeps identical rows from both halves, so none
                ' is lost before the outer sum.
                SQLQuery = "SELECT PRODOTTO, ANNO, SUM(PREZZO) AS PREZZO, SUM(QUANTITA) AS QUANTITA, SUM(COALESCE(COSTO, 0)) AS COSTO FROM ("
                ' Vendite
                SQLQuery &= " (SELECT"
                SQLQuery &= " 	" & HashValTabella.Item("PRODOTTO") & " AS PRODOTTO,"
                SQLQuery &= " 	" & HashValTabella.Item("ANNO") & " AS ANNO,"
                SQLQuery &= "     " & OrderPrezzo & " AS PREZZO,"
                SQLQuery &= "     0 AS COSTO,"
                SQLQuery &= "     " & OrderQuantita & " AS QUANTITA"
                ' Reads the _l3y variant of the statistics table, further limited by ANNO to the
                ' current and two previous years.
                SQLQuery &= " FROM " & NomeTabella & "_l3y"
                SQLQuery &= " 	WHERE " & HashValTabella.Item("ANNO") & " BETWEEN " & AnnoCorrente - 2 & " AND " & AnnoCorrente
                ' Row state decides the role: states in the Flag_Cons_Fatt set count as sales.
                SQLQuery &= " 		AND " & HashValTabella.Item("STATO") & " IN (" & TipoRiga.GetSQLString(FunzioniStatistiche.TipoRiga.Flag_Cons_Fatt) & ")"
                SQLQuery &= " 		AND " & HashValTabella.Item("PRODOTTO") & " = '" & Utility.ValidateSQL(Prodotto) & "'"
                If Cliente.Codice.IsNotEmpty Then SQLQuery &= " AND " & HashValTabella.Item(FieldClienti) & " = '" & Utility.ValidateSQL(Cliente.Codice) & "'"
                SQLQuery &= "     )"
                SQLQuery &= " UNION ALL"
                ' Costi
                SQLQuery &= " (SELECT"
                SQLQuery &= " 	" & HashValTabella.Item("PRODOTTO") & " AS PRODOTTO,"
                SQLQuery &= " 	" & HashValTabella.Item("ANNO") & " AS ANNO,"
                SQLQuery &= "     0 AS PREZZO,"
                SQLQuery &= "     " & OrderPrezzo & " AS COSTO,"
                SQLQuery &= "     0 AS QUANTITA"
                SQLQuery &= " FROM " & NomeTabella & "_l3y"
                SQLQuery &= " 	WHERE " & HashValTabella.Item("ANNO") & " BETWEEN " & AnnoCorrente - 2 & " AND " & AnnoCorrente
                ' States in the Flag_Costi set count as costs, using the same value columns as the
                ' sales half.
                SQLQuery &= " 		AND " & HashValTabella.Item("STATO") & " IN (" & TipoRiga.GetSQLString(FunzioniStatistiche.TipoRiga.Flag_Costi) & ")"
                SQLQuery &= " 		AND " & HashValTabella.Item("PRODOTTO") & " = '" & Utility.ValidateSQL(Prodotto) & "'"
                If Cliente.Codice.IsNotEmpty Then SQLQuery &= " AND " & HashValTabella.Item(FieldClienti) & " = '" & Utility.ValidateSQL(Cliente.Codice) & "'"
                SQLQuery &= "     ) ) AS t"
                SQLQuery &= " GROUP BY PRODOTTO, ANNO"
            End If
            Return SQLQuery

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Passes the error on to the caller instead of returning SQL.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the kept rows plus a final "altro" row. It returns an empty list when the total is
    ''' zero, negative or unparsable, and Nothing when any step fails, so callers must tell Nothing
    ''' apart from an empty list. With AnalisiCliente the codes are described from an_prod and
    ''' an_vocidispesa, otherwise from an_enti.
    ''' </summary>
    Public Function ValorizzaRigheTop20(ByRef DBData As OdbcConnection, AnalisiCliente As Boolean,
                                        Prodotto As String, Cliente As FunzioniElementi.AnagraficaElementi,
                                        NonFiltrareDitta As Boolean) As List(Of RigaTop20)
        Dim listaTop20 As List(Of RigaTop20)
        Try
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)

            '********************************** 27/01/2015 **********************************
            '*** aggiungo queste due due righe qua per rispettare gli scoping ******************
            Dim IDNota_Ac As String = "'" & New FunzioniAnagrafiche(Login).RecuperaCausaliVenditaDaTipo(FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito).Replace(",", "','") & "'"
            '********************************** 27/01/2015 **********************************
            '********************************************************************************

            Dim AppoggioD As Dictionary(Of String, String) = Utility.GetParameters("ImpostazioniPegaso", "", False)

            Dim Anno As Integer = Date.Today.Year
            Dim HashValTabella As New Hashtable
            ' Loads the statsellin column map; an empty map aborts through the catch, which
            ' returns Nothing.
            SalvaDatiTemporanei_RiempiHashValori(DBData, "statsellin", HashValTabella, "TABELLA")
            If Not HashValTabella.Count > 0 Then Throw New Exception("SalvaDatiTemporanei_RiempiHashValori_TABELLA")
            SetColonneStatistiche(HashValTabella)

            '************************
            '* Analisi Clienti/Prodotti sugli ultimi tre anni

            listaTop20 = New List(Of RigaTop20)
            ' First pass: the query built with True is read as one scalar total; a null or
            ' unparsable result leaves ImpTotale at 0.
            Dim QueryStr As String = GeneraSQL_Top20(True, AnalisiCliente, Prodotto, Cliente, HashValTabella, NonFiltrareDitta)
            Dim ImpTotale As Decimal = 0
            Using CmdTotale As New OdbcCommand(QueryStr, DBData)
                Decimal.TryParse(CmdTotale.ExecuteScalar & "", ImpTotale)
            End Using
            ' Returning here also avoids dividing by zero when each row's share is computed below.
            If ImpTotale <= 0 Then Return listaTop20

            '************************
            '* Analisi Clienti/Prodotti sui codici cliente selezionati

            Dim UsaProfitti As stResult = UsaCostiProfitti()
            ' ERR aborts; any other result continues, but only OK adds the cost and margin
            ' figures.
            If UsaProfitti = stResult.ERR Then Throw New Exception("er_UsaCostiProfitti")

            'soglia >= 10 e <= 30
            QueryStr = GeneraSQL_Top20(False, AnalisiCliente, Prodotto, Cliente, HashValTabella, NonFiltrareDitta)
            ' Second pass: one row per code with its CONSEGNATO value. Which codes are kept
            ' depends on the order in which the query returns them.
            Dim DR As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, QueryStr, Nothing)
            Dim listaCodici As New List(Of String)
            Dim listaCodiciSoglia As New List(Of String)
            Dim SommaPerc As Decimal = 0
            Dim SommaTotali As Decimal = 0
            ' The ImpostazioniPegaso flag ESCLUDIPRODOTTO20 decides whether a row's own share is
            ' counted before the 30 percent test.
            Dim ExcludeTop20 As Boolean = AppoggioD.GetFlag("ESCLUDIPRODOTTO20", False)
            ' Rows are kept while the kept share is still zero. Without the flag, a row is set
            ' aside once the kept shares already exceed 30: shares 20, 15, 10 keep the first two
            ' (35) and set the third aside. With the flag, the row's own share is added first: 20,
            ' 15, 5 keep 20, set 15 aside, then keep 5 because 20 + 5 = 25. Set-aside codes go to
            ' listaCodiciSoglia.
            Do While DR.MoveNext
                'salvo il singolo valore percentuale per verificare quelli sulla soglia e quelli sopra
                Dim curPerc As Decimal = DR.Current.Item("CONSEGNATO") / ImpTotale * 100

                'salvo cosa ho letto per la riga dopo e aggiungo i codici che hanno valore della colonna ordinato > 50%
                'soglia => 10 e <= 30
                If SommaPerc > 0 AndAlso SommaPerc + If(ExcludeTop20, curPerc, 0) > 30 Then
                    listaCodiciSoglia.Add((DR.Current.Item("CODICE") & "").Trim)
                Else
                    Dim riga As New RigaTop20
                    SommaPerc += curPerc
                    SommaTotali += DR.Current.Item("CONSEGNATO")

                    Dim Label As String = ""
                    If AnalisiCliente Then
                        ' Product description first, then expense-item description, then the bare
                        ' code when neither lookup finds a name.
                        Label = Utility.GetCodeValue(DBData, "an_prod", (DR.Current.Item("CODICE") & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                        If Label = "" Then
                            Label = Utility.GetCodeValue(DBData, "an_vocidispesa", (DR.Current.Item("CODICE") & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                            If Label = "" Then Label = (DR.Current.Item("CODICE") & "").Trim
                        End If
                    Else
                        ' Client name from an_enti RAGIONE, falling back to the bare code.
                        Label = Utility.GetCodeValue(DBData, "an_enti", (DR.Current.Item("CODICE") & "").Trim, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                        If Label = "" Then Label = (DR.Current.Item("CODICE") & "").Trim
                    End If

                    riga.Codice = (DR.Current.Item("CODICE") & "").Trim
                    riga.Descrizione = Label
                    riga.Valore = Decimal.Parse(DR.Current.Item("CONSEGNATO"))
                    riga.Percentuale = curPerc

                    listaCodici.Add((DR.Current.Item("CODICE") & "").Trim)
                    listaTop20.Add(riga)
                End If
            Loop

            ' altro takes whatever the kept rows leave of the total: a total of 1000 with kept
            ' values worth 350 (35 percent) gives Valore 650 and Percentuale 65. It is added even
            ' when nothing remains, and its code 0 is the key the remainder figures are stored
            ' under below.
            Dim riga0 As New RigaTop20
            riga0.Codice = 0
            riga0.Descrizione = "altro"
            riga0.Valore = (ImpTotale - SommaTotali)
            riga0.Percentuale = 100 - SommaPerc
            listaTop20.Add(riga0)

            '************************
            '* Analisi Clienti/Prodotti sui codici cliente soglia >= 10 e <= 30

            If UsaProfitti = stResult.OK Then
                Dim CodTemp_valType As New Dictionary(Of String, Decimal)
                Dim CodTemp_valTotale As New Dictionary(Of String, Decimal)
                ' Per-code price and cost for the kept codes; a code repeated in the result keeps
                ' the figures of its last row.
                QueryStr = GeneraSQL_CostoPrezzo_UltimoAnno(HashValTabella, AnalisiCliente, Prodotto, Cliente, listaCodici, False, UsaProfitti, NonFiltrareDitta)
                DR = Utility.GetIEnumerator(DBData, QueryStr, Nothing)
                Do While DR.MoveNext
                    If Not CodTemp_valTotale.ContainsKey(DR.Current.Item("CODICE")) Then
                        CodTemp_valTotale.Add(DR.Current.Item("CODICE"), DR.Current.Item("PREZZO"))
                    Else
                        CodTemp_valTotale(DR.Current.Item("CODICE")) = DR.Current.Item("PREZZO")
                    End If

                    If Not CodTemp_valType.ContainsKey(DR.Current.Item("CODICE")) Then
                        CodTemp_valType.Add(DR.Current.Item("CODICE"), DR.Current.Item("COSTO"))
                    Else
                        CodTemp_valType(DR.Current.Item("CODICE")) = DR.Current.Item("COSTO")
                    End If
                Loop

                ' The same query with True gives the figures for everything else, which are stored
                ' under key 0 to match the altro row; only its first row is read.
                QueryStr = GeneraSQL_CostoPrezzo_UltimoAnno(HashValTabella, AnalisiCliente, Prodotto, Cliente, listaCodici, True, UsaProfitti, NonFiltrareDitta)
                DR = Utility.GetIEnumerator(DBData, QueryStr, Nothing)
                If DR.MoveNext Then
                    ' If a kept code already occupies key 0, its own figures stay and the
                    ' remainder figures are skipped.
                    If Not CodTemp_valType.ContainsKey(0) Then
                        CodTemp_valType.Add(0, DR.Current.Item("COSTO"))
                    End If
                    If Not CodTemp_valTotale.ContainsKey(0) Then
                        CodTemp_valTotale.Add(0, DR.Current.Item("PREZZO"))
                    End If
                End If

                'margine e moltiplicatore
                For i As Integer = 0 To listaTop20.Count - 1
                    ' Rows with no matching figures keep whatever price and cost totals they
                    ' already had.
                    Dim item As RigaTop20 = listaTop20.Item(i)
                    If CodTemp_valTotale.ContainsKey(item.Codice) Then item.PrezzoTotale = CodTemp_valTotale.Item(item.Codice)
                    If CodTemp_valType.ContainsKey(item.Codice) Then item.CostoTotale = CodTemp_valType.Item(item.Codice)

                    item.Margine = ValueMargin(item.PrezzoTotale, item.CostoTotale)
                    ' A zero cost gives multiplier 0 instead of a division error; price 150 over
                    ' cost 100 gives 1.5.
                    item.Moltiplicatore = If(item.CostoTotale = 0, 0, item.PrezzoTotale / item.CostoTotale)
                    item.Ricarico = ValueMarkUp(item.PrezzoTotale, item.CostoTotale)

                    ' Writing item back at i keeps the update when RigaTop20 is a structure,
                    ' because a list indexer returns a copy of a structure.
                    listaTop20.Item(i) = item
                Next
            End If

            Return listaTop20
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Errors are logged and turned into Nothing here instead of being rethrown as in the
            ' query builder above.
            Return Nothing
        End Try
    End Function

End Class
