' Builds a three-year sales summary for one product, optionally limited to one customer, from a
' statistics table whose real column names are looked up by logical key in a shared Hashtable.
' ValorizzaStatisticheVenditaProdotto fills that mapping first, then passes it to the SQL
' builders. A first grouped query splits each year's total value into delivered and still-ordered
' amounts. A second query returns price, cost and quantity per year, from which the averages and
' ratios are derived. Failures are logged and turn into an empty result object.
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Data.Odbc
Imports FileManager.FileExtensions

Partial Public Class FunzioniStatistiche

    ''' <summary>
    ''' Only rows for the current year and the two before it are used. Each group of statistics is
    ''' filled by direct assignment, so each year and state pair is expected once in the query
    ''' result.
    ''' </summary>
    Public Function ValorizzaStatisticheVenditaProdotto(ByRef DBData As OdbcConnection, ByVal Prodotto As String, ByVal Cliente As FunzioniElementi.AnagraficaElementi) As StatisticheVenditaProdotto
        Try
            Dim objPegasoWeb As New FunzioniPegasoWeb(Login)
            Dim Impostazioni As Dictionary(Of String, String) = Utility.GetParameters("ImpostazioniPegaso", "", False)
            Dim AnnoCorrente As Integer = Date.Today.Year
            Dim HashValTabella As New Hashtable
            ' The Hashtable maps logical keys such as TABELLA, ANNO, STATO, PRODOTTO and
            ' VALORETOTALE to real column names. An empty mapping throws, and the Catch below then
            ' returns an empty result.
            Me.SalvaDatiTemporanei_RiempiHashValori(DBData, "statsellin", HashValTabella, "TABELLA")
            If HashValTabella.Count <= 0 Then _
                Throw New Exception("SalvaDatiTemporanei_RiempiHashValori_TABELLA")
            Me.SetColonneStatistiche(HashValTabella)
            Dim StatVend As New StatisticheVenditaProdotto

            Dim SQL As String = Me.GeneraSQL_StatisticheVendita(HashValTabella, Prodotto, Cliente)
            Dim Righe As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, SQL, Nothing)
            While Righe.MoveNext()
                Dim ItemRiga As DataRow = Righe.Current
                ' A row whose ANNO matches none of the three Cases is skipped without error.
                Select Case ItemRiga("ANNO")
                    Case AnnoCorrente
                        ' STATO can only hold CONSEGNATO or ORDINATO, because the query builds it
                        ' with a CASE expression that has an ELSE branch.
                        If ItemRiga("STATO") = "CONSEGNATO" Then
                            StatVend.AnnoCorrente.Consegnato = ItemRiga("VALORETOTALE")
                        End If
                        If ItemRiga("STATO") = "ORDINATO" Then
                            StatVend.AnnoCorrente.OrdiniAperti = ItemRiga("VALORETOTALE")
                        End If
                    Case AnnoCorrente - 1
                        If ItemRiga("STATO") = "CONSEGNATO" Then
                            StatVend.AnnoMeno1.Consegnato = ItemRiga("VALORETOTALE")
                        End If
                        If ItemRiga("STATO") = "ORDINATO" Then
                            StatVend.AnnoMeno1.OrdiniAperti = ItemRiga("VALORETOTALE")
                        End If
                    Case AnnoCorrente - 2
                        If ItemRiga("STATO") = "CONSEGNATO" Then
                            StatVend.AnnoMeno2.Consegnato = ItemRiga("VALORETOTALE")
                        End If
                        If ItemRiga("STATO") = "ORDINATO" Then
                            StatVend.AnnoMeno2.OrdiniAperti = ItemRiga("VALORETOTALE")
                        End If
                End Select
            End While

            ' The UsaCostiProfitti setting shapes the cost query. An Errore result aborts the
            ' whole calculation before any cost figures are set.
            Dim UCP As stResult = Me.UsaCostiProfitti
            If UCP = stResult.Errore Then Throw New Exception("er_UsaCostiProfitti")

            SQL = Me.GeneraSQL_CostoPrezzo_3Anni(HashValTabella, Prodotto, Cliente, UCP)
            Righe = Utility.GetIEnumerator(DBData, SQL, Nothing)
            While Righe.MoveNext()
                Dim ItemRiga As DataRow = Righe.Current
                Select Case ItemRiga("ANNO")
                    Case AnnoCorrente
                        ' PREZZO and COSTO are divided by QUANTITA, so they are treated as year
                        ' totals. For example, PREZZO 1500 with QUANTITA 30 gives PrezzoMedio 50.
                        ' A zero quantity gives 0 instead of a division error.
                        StatVend.AnnoCorrente.PrezzoMedio = If(ItemRiga("QUANTITA") = 0, 0, ItemRiga("PREZZO") / ItemRiga("QUANTITA"))
                        StatVend.AnnoCorrente.CostoMedio = If(ItemRiga("QUANTITA") = 0, 0, ItemRiga("COSTO") / ItemRiga("QUANTITA"))
                        StatVend.AnnoCorrente.Margine = TelnoVan.TelnoVan.ValueMargin(ItemRiga("PREZZO"), ItemRiga("COSTO"))
                        ' The multiplier is price over cost, so PREZZO 1500 with COSTO 1000 gives
                        ' 1.5. A zero cost gives 0.
                        StatVend.AnnoCorrente.Moltiplicatore = If(ItemRiga("COSTO") = 0, 0, ItemRiga("PREZZO") / ItemRiga("COSTO"))
                        StatVend.AnnoCorrente.Ricarico = TelnoVan.TelnoVan.ValueMarkUp(ItemRiga("PREZZO"), ItemRiga("COSTO"))
                    Case AnnoCorrente - 1
                        StatVend.AnnoMeno1.PrezzoMedio = If(ItemRiga("QUANTITA") = 0, 0, ItemRiga("PREZZO") / ItemRiga("QUANTITA"))
                        StatVend.AnnoMeno1.CostoMedio = If(ItemRiga("QUANTITA") = 0, 0, ItemRiga("COSTO") / ItemRiga("QUANTITA"))
                        StatVend.AnnoMeno1.Margine = TelnoVan.TelnoVan.ValueMargin(ItemRiga("PREZZO"), ItemRiga("COSTO"))
                        StatVend.AnnoMeno1.Moltiplicatore = If(ItemRiga("COSTO") = 0, 0, ItemRiga("PREZZO") / ItemRiga("COSTO"))
                        StatVend.AnnoMeno1.Ricarico = TelnoVan.TelnoVan.ValueMarkUp(ItemRiga("PREZZO"), ItemRiga("COSTO"))
                    Case AnnoCorrente - 2
                        StatVend.AnnoMeno2.PrezzoMedio = If(ItemRiga("QUANTITA") = 0, 0, ItemRiga("PREZZO") / ItemRiga("QUANTITA"))
                        StatVend.AnnoMeno2.CostoMedio = If(ItemRiga("QUANTITA") = 0, 0, ItemRiga("COSTO") / ItemRiga("QUANTITA"))
                        StatVend.AnnoMeno2.Margine = TelnoVan.TelnoVan.ValueMargin(ItemRiga("PREZZO"), ItemRiga("COSTO"))
                        StatVend.AnnoMeno2.Moltiplicatore = If(ItemRiga("COSTO") = 0, 0, ItemRiga("PREZZO") / ItemRiga("COSTO"))
                        StatVend.AnnoMeno2.Ricarico = TelnoVan.TelnoVan.ValueMarkUp(ItemRiga("PREZZO"), ItemRiga("COSTO"))
                End Select
            End While

            Return StatVend
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Any failure in either query gives a blank object, so callers see the same result as
            ' for a product with no sales. Only the log records the error.
            Return New StatisticheVenditaProdotto
        End Try
    End Function

    ''' <summary>
    ''' Builds a CASE expression that labels a numeric column with its year as text. The bounds are
    ''' made by joining the year with "0000" and "9999", so the column must hold the year followed
    ''' by four more digits. Passing 0 uses the current year. Values outside all three ranges give
    ''' NULL, because there is no ELSE branch.
    ''' </summary>
    Private Function GeneraSQL_Ultimi3Anni(ByVal NomeColonna As String, Optional ByVal AnnoCorrente As Integer = 0) As String
        If AnnoCorrente = 0 Then AnnoCorrente = Date.Today.Year
        Dim sql As String = " CASE WHEN " & NomeColonna
        sql &= " BETWEEN " & AnnoCorrente - 2 & "0000 AND " & AnnoCorrente - 2 & "9999"
        sql &= " THEN '" & AnnoCorrente - 2 & "'"
        sql &= " WHEN " & NomeColonna
        sql &= " BETWEEN " & AnnoCorrente - 1 & "0000 And " & AnnoCorrente - 1 & "9999"
        sql &= " THEN '" & AnnoCorrente - 1 & "'"
        sql &= " WHEN " & NomeColonna
        sql &= " BETWEEN " & AnnoCorrente & "0000 And " & AnnoCorrente & "9999"
        sql &= " THEN '" & AnnoCorrente & "'"
        sql &= " END"
        Return sql
    End Function

    ''' <summary>
    ''' The comma in NomeColonna is a placeholder for a two-digit month number. The current-year sum
    ''' covers January up to this month, and the previous-year sum covers the rest. In month 3 with
    ''' "V,", it gives (V01+V02+V03) and (V04+...+V12). In December SommaAnnoPrecedente is not
    ''' assigned, so it keeps the caller's value.
    ''' </summary>
    Private Sub GeneraSQL_SommaUltimi12Mesi(ByVal NomeColonna As String, ByRef SommaAnnoCorrente As String, ByRef SommaAnnoPrecedente As String)
        SommaAnnoCorrente = "("
        For Mese As Integer = 1 To Date.Today.Month
            Dim NumMese As String = Mese.ToString.PadLeft(2, "0")
            Dim NomeColonnaMese As String = NomeColonna.Replace(",", NumMese)
            SommaAnnoCorrente &= NomeColonnaMese & "+"
        Next
        SommaAnnoCorrente = SommaAnnoCorrente.TrimEnd("+") & ")"
        If Date.Today.Month <> 12 Then
            SommaAnnoPrecedente = "("
            For Mese As Integer = Date.Today.Month + 1 To 12
                Dim NumMese As String = Mese.ToString.PadLeft(2, "0")
                Dim NomeColonnaMese As String = NomeColonna.Replace(",", NumMese)
                SommaAnnoPrecedente &= NomeColonnaMese & "+"
            Next
            SommaAnnoPrecedente = SommaAnnoPrecedente.TrimEnd("+") & ")"
        End If
    End Sub

#Region "Statistiche di vendita"
    Private Function GeneraSQL_StatisticheVendita(ByRef HashValTabella As Hashtable, ByVal Prodotto As String, ByVal FiltroCliente As FunzioniElementi.AnagraficaElementi)
        Try
            Dim Tabella As String = HashValTabella("TABELLA")
            Dim TipoR As TipoRiga = Me.GetTipoRiga(Tabella)
            ' Rows whose state is in the Flag_Cons_Fatt list are labelled CONSEGNATO. Every other
            ' state allowed by the WHERE filter is labelled ORDINATO.
            Dim OrderByEspressione As String = " Case When " & HashValTabella("STATO") & " In (" & TipoR.GetSQLString(TipoRiga.Flag_Cons_Fatt)
            OrderByEspressione &= ") Then 'CONSEGNATO'"
            OrderByEspressione &= " ELSE 'ORDINATO' END"
            Dim sql As String = "SELECT " & HashValTabella("ANNO") & " AS ANNO,"
            sql &= " " & OrderByEspressione & " AS STATO,"
            Dim TMP As String = ""
            ' Each month's column name comes from the VALORETOTALE mapping, with its comma
            ' replaced by 01 through 12.
            For Mese As Integer = 1 To 12
                Dim ColonnaSomma As String = HashValTabella("VALORETOTALE")
                Dim NumMese As String = Mese.ToString.PadLeft(2, "0")
                ColonnaSomma = ColonnaSomma.Replace(",", NumMese)
                TMP &= " SUM(" & ColonnaSomma & "),"
            Next
            ' The comma-joined list loses its last comma and the rest become plus signs. The
            ' result is SUM(x01)+...+SUM(x12) as one total per group.
            sql &= TMP.TrimEnd(",").Replace(",", "+") & " AS VALORETOTALE"
            ' The query reads the table named by TABELLA with the _l3y suffix added.
            sql &= " FROM " & Tabella & "_l3y"
            sql &= " WHERE " & HashValTabella("ANNO") & " IN (" & Date.Today.Year & "," & Date.Today.Year - 1 & "," & Date.Today.Year - 2 & ")"
            sql &= " AND " & HashValTabella("STATO") & " IN (" & TipoR.GetSQLString(TipoRiga.Flag_Ord_Cons_Fatt) & ")"
            ' Single quotes in the product code are doubled so the value stays inside the SQL
            ' string literal.
            sql &= " AND " & HashValTabella("PRODOTTO") & " = '" & Strings.Replace(Prodotto, "'", "''") & "'"
            If FiltroCliente.Codice.IsNotEmpty Then
                Dim ColonnaF As String = "CLIENTESPEDIZIONE"
                ' When a customer's own code equals its billing customer, the filter uses the
                ' billing column. Otherwise it filters on the shipping customer column.
                If FiltroCliente.Codice = FiltroCliente.ClienteFatturazione Then ColonnaF = "CLIENTEFATTURAZIONE"
                sql &= " AND " & HashValTabella(ColonnaF) & " = '" & Strings.Replace(FiltroCliente.Codice, "'", "''") & "'"
            End If
            ' Grouping by year and by the same CASE expression gives one row per year and state.
            ' The caller's direct assignments rely on that.
            sql &= " GROUP BY " & HashValTabella("ANNO") & "," & OrderByEspressione
            sql &= " ORDER BY " & OrderByEspressione & ",ANNO DESC"
            Return sql
        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            ' Passes the error on to the caller instead of returning SQL.
            Throw
        End Try
    End Function
#End Region


End Class
