' Builds and runs ranking queries over the sales statistics table that total delivered value per
' product or per client. The GeneraSQL functions only compose SQL text from the column map
' HashValTabella, which the Valorizza functions fill from the "statsellin" settings. Each
' Valorizza function calls its generator twice: first with Totale set to get the single grand
' total, then without it to get the per-code ranking. Every ranking row's share is its value
' divided by that grand total, so the total query must run first, and a total that is zero or less
' ends the work with an empty list. The single-element version then adds price, cost, margin,
' multiplier and markup to each row from two more queries.
Imports System.Data.Odbc
Imports TelnoVan.Extensions

Partial Public Class FunzioniStatistiche


#Region "Top 20 prodotti"

    ''' <summary>
    ''' Returns SQL text only and runs nothing. With AnalisiCliente the WHERE fixes the client
    ''' column to Cliente.Codice and groups by product; otherwise it fixes the product column to
    ''' Prodotto and groups by client. With Totale the query yields one CONSEGNATO sum; without it,
    ''' it yields CODICE and CONSEGNATO for each secondary value, keeping non-zero sums only,
    ''' largest first. Errors are logged and rethrown.
    ''' </summary>
    Public Function GeneraSQL_Top20(
        ByVal Totale As Boolean, ByVal AnalisiCliente As Boolean, ByVal Prodotto As String,
        ByVal Cliente As FunzioniElementi.AnagraficaElementi, ByRef HashValTabella As Collections.Hashtable,
        ByVal NonFiltrareDitta As Boolean) As String

        Try

            Dim Tabella As String = CStr(HashValTabella("TABELLA"))
            Dim ColonnaBase As String = ""
            Dim ColonnaSecondaria As String = ""

            ' Picks the client column used for filtering or grouping. Associations use their own
            ' column. A code that differs from its billing client uses the shipping column.
            ' Anything else, including an empty code, uses the billing column. For example, Codice
            ' "C2" with ClienteFatturazione "C1" gives CLIENTESPEDIZIONE.
            Dim CampoCliente As String = "CLIENTEFATTURAZIONE"
            If Cliente.Tipo = "ASSOCIAZIONE" Then
                CampoCliente = "ASSOCIAZIONE"
            ElseIf Cliente.Codice.IsNotEmpty AndAlso Cliente.Codice <> Cliente.ClienteFatturazione Then
                CampoCliente = "CLIENTESPEDIZIONE"
            End If

            If AnalisiCliente Then
                ColonnaBase = CStr(HashValTabella(CampoCliente))
                ColonnaSecondaria = CStr(HashValTabella("PRODOTTO"))
            Else
                ColonnaBase = CStr(HashValTabella("PRODOTTO"))
                ColonnaSecondaria = CStr(HashValTabella(CampoCliente))
            End If

            Dim TipoRigaCorrente As TipoRiga = GetTipoRiga(Tabella)

            'Analisi valore
            Dim ValoreNetto As String = ""
            Dim ValoreNettoIvato As String = ""
            ' Fills the two value expressions by reference from the total-value column; the first
            ' is used for current-year rows and the second for previous-year rows below.
            GeneraSQL_SommaUltimi12Mesi(CStr(HashValTabella("VALORETOTALE")), ValoreNetto, ValoreNettoIvato)

            'Where
            Dim Where As String = " WHERE "
            Where &= ColonnaBase & " = '" & Utility.ValidateString(If(AnalisiCliente, Cliente.Codice, Prodotto), TelnoVan.TelnoVan.MatchType.Uguale) & "'"
            Where &= " AND " & HashValTabella("STATO") & " IN (" & TipoRigaCorrente.GetSQLString(TipoRiga.Flag_Cons_Fatt) & ")"
            ' The company filter is added unless NonFiltrareDitta is set. The same WHERE text is
            ' reused in both halves of the union, so both years get identical filters.
            If Not NonFiltrareDitta Then Where &= " AND " & HashValTabella("AZIENDA") & "='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"

            Dim AnnoCorrente As Integer = Date.Today.Year
            Dim sql As String = "SELECT"
            If Not Totale Then sql &= " " & ColonnaSecondaria & " AS CODICE,"
            sql &= " COALESCE(SUM(VALORE), 0) AS CONSEGNATO FROM"
            sql &= " (SELECT " & ColonnaSecondaria & ", " & ValoreNetto & " AS VALORE FROM " & Tabella & "_l2y"
            sql &= Where & " AND " & HashValTabella("ANNO") & " = " & AnnoCorrente
            ' From January to November the previous year's rows are appended with UNION ALL, which
            ' keeps duplicates so they are summed; in December only the current year is read.
            If Date.Today.Month <> 12 Then
                sql &= " UNION ALL"
                sql &= " SELECT " & ColonnaSecondaria & ", " & ValoreNettoIvato & " AS VALORE FROM " & Tabella & "_l2y"
                sql &= Where & " AND " & HashValTabella("ANNO") & " = " & (AnnoCorrente - 1)
            End If
            ' The union is wrapped as derived table t so that the outer SUM and GROUP BY apply
            ' across both years together.
            sql &= ") AS t"
            If Not Totale Then
                sql &= " GROUP BY " & ColonnaSecondaria
                ' Codes whose combined sum is exactly zero are dropped here, but negative sums
                ' remain and are left to the caller to filter.
                sql &= " HAVING SUM(VALORE) <> 0"
                sql &= " ORDER BY CONSEGNATO DESC"
            End If

            GeneraSQL_Top20 = sql

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            ' Passes the error on to the caller instead of returning SQL.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the ranked rows with shares and profitability figures. It returns an empty list when
    ''' the grand total is zero or negative, and Nothing when any step throws (the error is logged).
    ''' No row-count cap is applied here; only IncludiNegativi and SogliaSbarramento shorten the
    ''' list.
    ''' </summary>
    Public Function ValorizzaListaCompletaProdotti(ByRef DBData As OdbcConnection, ByVal AnalisiCliente As Boolean, ByVal Prodotto As String, ByVal Cliente As FunzioniElementi.AnagraficaElementi, ByVal NonFiltrareDitta As Boolean,
                                                   Optional ByVal IncludiNegativi As Boolean = False,
                                                   Optional ByVal SogliaSbarramento As Decimal? = Nothing) As List(Of RigaTop20)
        Try
            Dim FunzPegasoWeb As New FunzioniPegasoWeb(Login)
            ' carica le impostazioni del web
            Dim ImpostazioniWeb As Dictionary(Of String, String) = Utility.GetParameters("ImpostazioniPegaso", "", False)
            Dim Anno As Integer = Date.Today.Year

            Dim HashValTabella As New Collections.Hashtable
            ' HashValTabella must hold TABELLA and the column keys the generators read, such as
            ' PRODOTTO, STATO, ANNO and AZIENDA. It is filled here and then passed to
            ' SetColonneStatistiche; an empty map aborts through the catch.
            Call SalvaDatiTemporanei_RiempiHashValori(DBData, "statsellin", HashValTabella, "TABELLA")
            If HashValTabella.Count <= 0 Then Throw New Exception("SalvaDatiTemporanei_RiempiHashValori_TABELLA")
            Call SetColonneStatistiche(HashValTabella)

            Dim ListaRighe As New List(Of RigaTop20)

            Dim sql As String = GeneraSQL_Top20(True, AnalisiCliente, Prodotto, Cliente, HashValTabella, NonFiltrareDitta)
            Dim ImportoTotale As Decimal = 0
            Using CmdTotale As New OdbcCommand(sql, DBData)
                ' ExecuteScalar & "" turns a null result into an empty string. TryParse rejects
                ' that string and leaves ImportoTotale at 0, which ends the method with an empty
                ' list.
                Decimal.TryParse(CmdTotale.ExecuteScalar & "", ImportoTotale)
            End Using
            ' Stopping on a non-positive total also keeps the percentage division below from
            ' dividing by zero.
            If ImportoTotale <= 0 Then Return ListaRighe

            ' The result is passed on to both cost and price queries; an error result aborts the
            ' whole method.
            Dim EsitoUsaCostiProfitti As TelnoVan.TelnoVan.stResult = UsaCostiProfitti()
            If EsitoUsaCostiProfitti = TelnoVan.TelnoVan.stResult.er_ Then Throw New Exception("er_UsaCostiProfitti")

            sql = GeneraSQL_Top20(False, AnalisiCliente, Prodotto, Cliente, HashValTabella, NonFiltrareDitta)
            Dim RowsProd As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, sql, Nothing)
            Dim ListaProdotti As New List(Of String)
            Dim ListaCodiciProd As New List(Of String)
            Dim Totale As Decimal = 0

            Dim EscludiProdotto20 As Boolean = ImpostazioniWeb.GetFlag("ESCLUDIPRODOTTO20", False)

            While RowsProd.MoveNext
                ' 13.02.2024 Pratica automatica 872 aggiunta opzione per togliere i negativi nel top 20. Per chi attiva la soglia non deve vedere i negativi
                If Not IncludiNegativi AndAlso RowsProd.Current("CONSEGNATO") <= 0 Then Continue While

                ' Share of the grand total: CONSEGNATO 750 against ImportoTotale 5000 gives 15.
                ' Rows at or below zero are skipped before this unless IncludiNegativi is set, in
                ' which case a negative value yields a negative share.
                Dim Percentuale As Decimal = RowsProd.Current("CONSEGNATO") / ImportoTotale * 100

                '20.02.2024 Top 20 soglia sbarramento 
                If SogliaSbarramento IsNot Nothing AndAlso Percentuale < SogliaSbarramento Then Continue While

                ' With SogliaSbarramento 10, the 15 share above is kept and a 9.5 share is
                ' skipped. Rows arrive largest first, so the list stays in descending order.
                Dim appRiga As New RigaTop20
                Totale += Percentuale

                Dim Descrizione As String = ""
                ' CODICE holds a product when AnalisiCliente is set, so the name is looked up in
                ' the products table, then in the expense items table, then falls back to the bare
                ' code. Otherwise CODICE holds a client, and its RAGIONE from an_enti is used.
                If AnalisiCliente Then
                    Descrizione = Utility.GetCodeValue(DBData, "an_prod", CStr(RowsProd.Current("CODICE") & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                    If Descrizione = "" Then
                        Descrizione = Utility.GetCodeValue(DBData, "an_vocidispesa", CStr(RowsProd.Current("CODICE") & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                        If Descrizione = "" Then
                            Descrizione = CStr(RowsProd.Current("CODICE") & "").Trim
                        End If
                    End If

                Else
                    Descrizione = Utility.GetCodeValue(DBData, "an_enti", CStr(RowsProd.Current("CODICE") & "").Trim, "CODICE", "RAGIONE", True, Nothing, "", -1) & ""
                    If Descrizione = "" Then Descrizione = CStr(RowsProd.Current("CODICE") & "").Trim
                End If

                appRiga.Codice = CStr(RowsProd.Current("CODICE") & "").Trim
                appRiga.Descrizione = Descrizione
                appRiga.Valore = Decimal.Parse(CStr(RowsProd.Current("CONSEGNATO")))
                appRiga.Percentuale = Percentuale
                ' ListaProdotti carries only the codes that were kept, so the cost and price
                ' queries below cover exactly the rows returned.
                ListaProdotti.Add(CStr(RowsProd.Current("CODICE") & "").Trim)

                ListaRighe.Add(appRiga)

            End While

            ' Filled from the per-code cost and price query; a code returned more than once keeps
            ' the values of the last row.
            Dim DictPrezzoTotale_CODICE As New Dictionary(Of String, Decimal)  ' <CODICE,PREZZO TOTALE>
            Dim DictCostoTotale_CODICE As New Dictionary(Of String, Decimal)  ' <CODICE,COSTO TOTALE>

            sql = GeneraSQL_CostoPrezzo_UltimoAnno(HashValTabella, AnalisiCliente, Prodotto, Cliente, ListaProdotti, False, EsitoUsaCostiProfitti, NonFiltrareDitta)
            RowsProd = Utility.GetIEnumerator(DBData, sql, Nothing)

            While RowsProd.MoveNext
                If Not DictPrezzoTotale_CODICE.ContainsKey(CStr(RowsProd.Current("CODICE"))) Then
                    DictPrezzoTotale_CODICE.Add(CStr(RowsProd.Current("CODICE")), CDec(RowsProd.Current("PREZZO")))
                Else
                    DictPrezzoTotale_CODICE(CStr(RowsProd.Current("CODICE"))) = CDec(RowsProd.Current("PREZZO"))
                End If
                If Not DictCostoTotale_CODICE.ContainsKey(CStr(RowsProd.Current("CODICE"))) Then
                    DictCostoTotale_CODICE.Add(CStr(RowsProd.Current("CODICE")), CDec(RowsProd.Current("COSTO")))
                Else
                    DictCostoTotale_CODICE(CStr(RowsProd.Current("CODICE"))) = CDec(RowsProd.Current("COSTO"))
                End If
            End While

            ' Same query with its total flag set; its first row, if there is one, is stored under
            ' key "0" as the overall price and cost.
            sql = GeneraSQL_CostoPrezzo_UltimoAnno(HashValTabella, AnalisiCliente, Prodotto, Cliente, ListaProdotti, True, EsitoUsaCostiProfitti, NonFiltrareDitta)
            RowsProd = Utility.GetIEnumerator(DBData, sql, Nothing)

            'totale
            If RowsProd.MoveNext Then
                If Not DictCostoTotale_CODICE.ContainsKey(CStr(0)) Then
                    DictCostoTotale_CODICE.Add(CStr(0), CDec(RowsProd.Current("COSTO")))
                End If
                If Not DictPrezzoTotale_CODICE.ContainsKey(CStr(0)) Then
                    DictPrezzoTotale_CODICE.Add(CStr(0), CDec(RowsProd.Current("PREZZO")))
                End If
            End If

            ' Rows with no price or cost entry keep the PrezzoTotale and CostoTotale they started
            ' with, and the ratios are computed from those values.
            For i As Integer = 0 To ListaRighe.Count - 1
                Dim RigaCorrente As RigaTop20 = ListaRighe(i)

                'completo le informazioni calcolate
                If DictPrezzoTotale_CODICE.ContainsKey(RigaCorrente.Codice) Then RigaCorrente.PrezzoTotale = DictPrezzoTotale_CODICE(RigaCorrente.Codice)
                If DictCostoTotale_CODICE.ContainsKey(RigaCorrente.Codice) Then RigaCorrente.CostoTotale = DictCostoTotale_CODICE(RigaCorrente.Codice)
                RigaCorrente.Margine = TelnoVan.TelnoVan.ValueMargin(RigaCorrente.PrezzoTotale, RigaCorrente.CostoTotale)
                ' The multiplier is price divided by cost, forced to 0 when cost is 0; for
                ' example, price 1200 and cost 800 give 1.5.
                RigaCorrente.Moltiplicatore = If(RigaCorrente.CostoTotale = 0, 0, RigaCorrente.PrezzoTotale / RigaCorrente.CostoTotale)
                RigaCorrente.Ricarico = TelnoVan.TelnoVan.ValueMarkUp(RigaCorrente.PrezzoTotale, RigaCorrente.CostoTotale)

                ' Writing the row back keeps the computed fields in the list whether RigaTop20 is
                ' a class or a structure.
                ListaRighe(i) = RigaCorrente
            Next

            Return ListaRighe

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers must tell Nothing (a failure, already logged) apart from an empty list (no
            ' positive total).
            Return Nothing
        End Try
    End Function

#End Region


#Region "Top 20 prodotti per lista di elementi"

    ''' <summary>
    ''' Gives the same ranking as ValorizzaListaCompletaProdotti, but across several clients at
    ''' once, and always groups by product. Rows carry only code, description, value and share, with
    ''' no cost or price figures. It returns an empty list on a non-positive total and Nothing on
    ''' any logged error.
    ''' </summary>
    Public Function ValorizzaListaCompletaProdottiPerListaElementi(ByRef DBData As OdbcConnection, ByVal Prodotto As String, ByVal ClienteRif As FunzioniElementi.AnagraficaElementi, ByVal ListaElementi As List(Of String), ByVal NonFiltrareDitta As Boolean,
                                                 Optional ByVal IncludiNegativi As Boolean = False,
                                                 Optional ByVal SogliaSbarramento As Decimal? = Nothing) As List(Of RigaTop20)
        Try
            Dim FunzPegasoWeb As New FunzioniPegasoWeb(Login)
            ' carica le impostazioni del web
            Dim ImpostazioniWeb As Dictionary(Of String, String) = Utility.GetParameters("ImpostazioniPegaso", "", False)
            Dim Anno As Integer = Date.Today.Year

            Dim HashValTabella As New Collections.Hashtable
            Call SalvaDatiTemporanei_RiempiHashValori(DBData, "statsellin", HashValTabella, "TABELLA")
            If HashValTabella.Count <= 0 Then Throw New Exception("SalvaDatiTemporanei_RiempiHashValori_TABELLA")
            Call SetColonneStatistiche(HashValTabella)

            Dim ListaRighe As New List(Of RigaTop20)

            Dim sql As String = GeneraSQL_Top20_PerListaElementi(True, Prodotto, ClienteRif, ListaElementi, HashValTabella, NonFiltrareDitta)
            Dim ImportoTotale As Decimal = 0
            Using CmdTotale As New OdbcCommand(sql, DBData)
                ' A null total becomes an empty string, fails TryParse and leaves 0, so the method
                ' returns the empty list.
                Decimal.TryParse(CmdTotale.ExecuteScalar & "", ImportoTotale)
            End Using
            If ImportoTotale <= 0 Then Return ListaRighe

            Dim EsitoUsaCostiProfitti As TelnoVan.TelnoVan.stResult = UsaCostiProfitti()
            If EsitoUsaCostiProfitti = TelnoVan.TelnoVan.stResult.er_ Then Throw New Exception("er_UsaCostiProfitti")

            sql = GeneraSQL_Top20_PerListaElementi(False, Prodotto, ClienteRif, ListaElementi, HashValTabella, NonFiltrareDitta)
            Dim RowsProd As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, sql, Nothing)
            Dim ListaProdotti As New List(Of String)

            Dim EscludiProdotto20 As Boolean = ImpostazioniWeb.GetFlag("ESCLUDIPRODOTTO20", False)
            While RowsProd.MoveNext


                ' 13.02.2024 Pratica automatica 872 aggiunta opzione per togliere i negativi nel top 20. Per chi attiva la soglia non deve vedere i negativi
                If Not IncludiNegativi AndAlso RowsProd.Current("CONSEGNATO") <= 0 Then Continue While
                ' Share of the combined total of all listed elements: 300 out of 1200 gives 25.
                ' Non-positive rows are skipped before this unless IncludiNegativi is set, and
                ' shares below SogliaSbarramento are skipped after it.
                Dim Percentuale As Decimal = RowsProd.Current("CONSEGNATO") / ImportoTotale * 100

                '20.02.2024 Top 20 soglia sbarramento 
                If SogliaSbarramento IsNot Nothing AndAlso Percentuale < SogliaSbarramento Then Continue While

                Dim appRiga As New RigaTop20

                Dim Descrizione As String = ""

                ' The product description falls back to the expense items table, then to the bare
                ' code.
                Descrizione = Utility.GetCodeValue(DBData, "an_prod", CStr(RowsProd.Current("CODICE") & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                If Descrizione = "" Then
                    Descrizione = Utility.GetCodeValue(DBData, "an_vocidispesa", CStr(RowsProd.Current("CODICE") & "").Trim, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
                    If Descrizione = "" Then
                        Descrizione = CStr(RowsProd.Current("CODICE") & "").Trim
                    End If
                End If


                appRiga.Codice = CStr(RowsProd.Current("CODICE") & "").Trim
                appRiga.Descrizione = Descrizione
                appRiga.Valore = Decimal.Parse(CStr(RowsProd.Current("CONSEGNATO")))
                appRiga.Percentuale = Percentuale
                ListaProdotti.Add(CStr(RowsProd.Current("CODICE") & "").Trim)

                ListaRighe.Add(appRiga)
            End While

            Return ListaRighe
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Works like GeneraSQL_Top20 with AnalisiCliente set, except that the client column may match
    ''' any code in ListaElementi rather than a single one. ClienteRif only decides which client
    ''' column that is. Returns SQL text, and logs and rethrows on error.
    ''' </summary>
    Public Function GeneraSQL_Top20_PerListaElementi(ByVal Totale As Boolean, ByVal Prodotto As String, ByVal ClienteRif As FunzioniElementi.AnagraficaElementi, ByVal ListaElementi As List(Of String), ByRef HashValTabella As Collections.Hashtable, ByVal NonFiltrareDitta As Boolean) As String

        Try

            Dim Tabella As String = CStr(HashValTabella("TABELLA"))
            Dim ColonnaBase As String = ""
            Dim ColonnaSecondaria As String = ""

            Dim CampoCliente As String = "CLIENTEFATTURAZIONE"
            If ClienteRif.Tipo = "ASSOCIAZIONE" Then
                CampoCliente = "ASSOCIAZIONE"
            ElseIf ClienteRif.Codice.IsNotEmpty AndAlso ClienteRif.Codice <> ClienteRif.ClienteFatturazione Then
                CampoCliente = "CLIENTESPEDIZIONE"
            End If

            ColonnaBase = CStr(HashValTabella(CampoCliente))
            ColonnaSecondaria = CStr(HashValTabella("PRODOTTO"))

            Dim TipoRigaCorrente As TipoRiga = GetTipoRiga(Tabella)

            'Analisi valore
            Dim ValoreNetto As String = "" : Dim ValoreNettoIvato As String = ""
            GeneraSQL_SommaUltimi12Mesi(CStr(HashValTabella("VALORETOTALE")), ValoreNetto, ValoreNettoIvato)

            'Where
            Dim Where As String = " WHERE "
            Where &= ColonnaBase & " IN (" & ListaElementi.ToSqList(Login) & ")"
            Where &= " AND " & HashValTabella("STATO") & " IN (" & TipoRigaCorrente.GetSQLString(TipoRiga.Flag_Cons_Fatt) & ")"
            If Not NonFiltrareDitta Then Where &= " AND " & HashValTabella("AZIENDA") & "='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"

            Dim AnnoCorrente As Integer = Date.Today.Year
            Dim sql As String = "SELECT"
            If Not Totale Then sql &= " " & ColonnaSecondaria & " AS CODICE,"
            sql &= " COALESCE(SUM(VALORE), 0) AS CONSEGNATO FROM"
            sql &= " (SELECT " & ColonnaSecondaria & ", " & ValoreNetto & " AS VALORE FROM " & Tabella & "_l2y"
            sql &= Where & " AND " & HashValTabella("ANNO") & " = " & AnnoCorrente
            ' As in GeneraSQL_Top20, the previous year is added in every month except December,
            ' and both parts share the same WHERE.
            If Date.Today.Month <> 12 Then
                sql &= " UNION ALL"
                sql &= " SELECT " & ColonnaSecondaria & ", " & ValoreNettoIvato & " AS VALORE FROM " & Tabella & "_l2y"
                sql &= Where & " AND " & HashValTabella("ANNO") & " = " & (AnnoCorrente - 1)
            End If
            sql &= ") AS t"
            If Not Totale Then
                sql &= " GROUP BY " & ColonnaSecondaria
                sql &= " HAVING SUM(VALORE) <> 0"
                sql &= " ORDER BY CONSEGNATO DESC"
            End If

            GeneraSQL_Top20_PerListaElementi = sql

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)

            Throw
        End Try

    End Function

#End Region


End Class
