' Builds the SQL that totals cost and price per code over the last twelve months, and computes a
' product's opportunity score from margin, sales and availability sub-scores.
' GeneraSQL_CostoPrezzo_UltimoAnno uses one of two sources. When UsaProfitti is set it reads the
' invoice and delivery-note row views; otherwise it reads the _l2y table named in HashValTabella.
' CalcolaOpportunityScoreProdotto loads the statistics table settings into a Hashtable and reads
' the product record. It passes both to the margin, sales and availability helpers of the partial
' class, then hands their results to the caller's weighting delegate. The SQL builder logs errors
' and rethrows them, while the score method logs them and returns Nothing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniElementi

Partial Public Class FunzioniStatistiche

#Region "Statistiche: Costi/Prezzo"

    ''' <summary>
    ''' Returns one SQL string whose outer query sums COSTO and PREZZO from a UNION ALL of
    ''' subqueries. With CalcolaAltro false the result has one row per CODICE, limited to the codes
    ''' in FiltroAgg. With CalcolaAltro true the CODICE column and every GROUP BY are left out and
    ''' FiltroAgg becomes a NOT IN list, so the query gives one total row for all other codes.
    ''' </summary>
    Private Function GeneraSQL_CostoPrezzo_UltimoAnno(HashValTabella As Hashtable, RaggruppaXProdotto As Boolean, Prodotto As String, Cliente As FunzioniElementi.AnagraficaElementi,
                                                      FiltroAgg As List(Of String), CalcolaAltro As Boolean, UsaProfitti As TelnoVan.TelnoVan.stResult, NonFiltrareDitta As Boolean) As String
        Try

            Dim SQL As String = ""

            ' An ASSOCIAZIONE reference sets the customer filter column to ASSOCIAZIONE in both
            ' branches, ahead of the other checks.
            Dim ClausolaInClienteAssociazione As Boolean = Cliente.Tipo = "ASSOCIAZIONE"

            ' The stResult is converted to Boolean, so any non-zero value selects the invoice and
            ' delivery-note views; otherwise the figures come from the measures table in
            ' HashValTabella.
            If UsaProfitti Then
                'Query unica per tutti e tre i campi (prezzo di vendita, costo, margine)...

                Dim FunzAnagrafiche As New FunzioniAnagrafiche(Login)
                Dim ClausolaInNotaAccredito As String = "'" & FunzAnagrafiche.RecuperaCausaliVenditaDaTipo(FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito).Replace(",", "','") & "'"

                Dim Parameters As Dictionary(Of String, String) = Utility.GetParameters("StatVendite", "", True)
                ' When set, the payment discount is subtracted only from the invoice price total;
                ' the delivery-note price list below never includes it.
                Dim ConsideraScontoPagamento As Boolean = Parameters.GetFlag("CONSIDERASCONTOPAG", False)
                ' Each name is wrapped in COALESCE and joined with "+", then the trailing "+" is
                ' trimmed, so a NULL column adds 0 instead of making the whole row total NULL.
                Dim FuncListaColonne As Func(Of List(Of String), String) = Function(Lista As List(Of String))
                                                                                Dim Col As String = ""
                                                                                For Each ColonnaNome As String In Lista
                                                                                    Col &= "COALESCE(" & ColonnaNome & ", 0.0) +"
                                                                                Next
                                                                                Return Col.TrimEnd("+")
                                                                            End Function
                ' Only forwards to FuncListaColonne, so invoice and delivery-note sums are built
                ' the same way.
                Dim FuncListaColonneFatture As Func(Of List(Of String), String) = Function(Lista As List(Of String)) FuncListaColonne(Lista)

                ' The NOT IN list for the other total is built from FiltroAgg, so a missing list
                ' is rejected before any SQL is written.
                If CalcolaAltro AndAlso FiltroAgg Is Nothing Then
                    Throw New Exception("er_Filtro righe altro non valorizzato")
                End If

                Dim AnnoOggi As Integer = DateTime.Today.Year
                Dim MeseOggi As Integer = DateTime.Today.Month

                'Calcoliamo COSTO, PREZZO e MARGINE
                Dim ListaColPrezzo As New List(Of String)({"RITRASPORTO", "RISERVIZI", "RIAGG1", "RIAGG2", "RIAGG3", "VATOTVA"})
                If ConsideraScontoPagamento Then
                    ListaColPrezzo.Add("-VASCONTOPAGVA")
                End If

                ' Chooses the customer column: ASSOCIAZIONE for an association, ELEMENTO when the
                ' reference code is its own billing customer, otherwise CLIENTEFATTURAZIONE. The
                ' same column filters the customer code and, when not grouping by product, becomes
                ' CODICE.
                Dim ClausWhereCliente As String = "CLIENTEFATTURAZIONE"
                If ClausolaInClienteAssociazione Then
                    ClausWhereCliente = "ASSOCIAZIONE"
                ElseIf IsNotEmpty(Cliente.Codice) AndAlso Cliente.Codice = Cliente.ClienteFatturazione Then
                    ClausWhereCliente = "ELEMENTO"
                End If

                ' Grouping by product makes CODICE the article code; otherwise rows group by the
                ' customer column chosen above. The FiltroAgg list is matched against whichever
                ' column this is.
                Dim ClausWhereProdotto As String = If(RaggruppaXProdotto, "CODICEARTICOLO", ClausWhereCliente)

                SQL = "SELECT"
                If Not CalcolaAltro Then
                    SQL &= "  CODICE,"
                End If
                SQL &= "  COALESCE(SUM(COSTOTOTALE), 0.0) AS COSTO, COALESCE(SUM(PREZZOTOTALE), 0.0) AS PREZZO FROM ("

                ' FATTURE
                SQL &= " 	(SELECT"
                If Not CalcolaAltro Then
                    SQL &= " " & ClausWhereProdotto & " AS CODICE,"
                End If
                SQL &= "         SUM(" & FuncListaColonneFatture(New List(Of String)({"COTOT"})) & ") AS COSTOTOTALE,"
                SQL &= " 		SUM(" & FuncListaColonneFatture(ListaColPrezzo) & ") AS PREZZOTOTALE,"
                SQL &= " 		'FATTURE' as DOCUMENTOORIGINE"
                SQL &= " 	 FROM vl_fatven_rows_cost"
                ' Dates are compared as numbers made of the year, a two-digit month and day
                ' digits. For month 5 of year Y this gives Y0000 to Y0599 plus (Y-1)0600 to
                ' (Y-1)9999: the current month and the eleven before it. The 00 and 99 day bounds
                ' take in any day.
                SQL &= " 	 WHERE (DATAFATTURA BETWEEN " & AnnoOggi & "0000 AND " & AnnoOggi & MeseOggi.ToString().PadLeft(2, "0") & "99"
                ' In December the current-year range already runs from month 01 to 12, and month
                ' 13 would not exist, so no previous-year range is added.
                If MeseOggi <> 12 Then
                    SQL &= " OR DATAFATTURA BETWEEN " & AnnoOggi - 1 & (MeseOggi + 1).ToString.PadLeft(2, "0") & "00 AND " & AnnoOggi - 1 & "9999"
                End If
                SQL &= ")"
                ' Single quotes are doubled so the code stays a valid SQL string literal.
                If Prodotto <> "" Then
                    SQL &= " AND CODICEARTICOLO = '" & Prodotto.Replace("'", "''") & "'"
                End If
                If IsNotEmpty(Cliente.Codice) Then
                    SQL &= " AND " & ClausWhereCliente & " = '" & Cliente.Codice.Replace("'", "''") & "'"
                End If

                ' Comes after the date and code filters; FiltroAgg.ToSqList supplies the list text
                ' for IN or NOT IN.
                SQL &= " AND " & ClausWhereProdotto & If(CalcolaAltro, " NOT", "") & " IN (" & FiltroAgg.ToSqList(Login) & ")"
                If Not CalcolaAltro Then
                    SQL &= " 	GROUP BY " & ClausWhereProdotto
                End If
                SQL &= " 	)"


                ' DDT
                SQL &= " 	UNION ALL"
                SQL &= " 	(SELECT"
                If Not CalcolaAltro Then
                    SQL &= " " & ClausWhereProdotto & " AS CODICE,"
                End If
                SQL &= "         SUM(" & FuncListaColonne(New List(Of String)({"COTOT"})) & ") AS COSTOTOTALE,"
                ' Same price columns as the invoice list, in a different order, but never the
                ' payment discount.
                SQL &= "         SUM(" & FuncListaColonne(New List(Of String)({"VATOTVA", "RITRASPORTO", "RISERVIZI", "RIAGG1", "RIAGG2", "RIAGG3"})) & ") AS PREZZOTOTALE,"
                SQL &= " 		'DDT' as DOCUMENTOORIGINE"
                SQL &= " 	FROM vl_ddtven_rows_cost"
                SQL &= " 	WHERE (DATADDT BETWEEN " & AnnoOggi & "0000 AND " & AnnoOggi & MeseOggi.ToString().PadLeft(2, "0") & "99"
                If MeseOggi <> 12 Then
                    SQL &= " OR DATADDT BETWEEN " & AnnoOggi - 1 & (MeseOggi + 1).ToString.PadLeft(2, "0") & "00 AND " & AnnoOggi - 1 & "9999"
                End If
                SQL &= ")"
                If Prodotto <> "" Then
                    SQL &= " AND CODICEARTICOLO = '" & Prodotto.Replace("'", "''") & "'"
                End If
                If IsNotEmpty(Cliente.Codice) Then
                    SQL &= " AND " & ClausWhereCliente & " = '" & Cliente.Codice.Replace("'", "''") & "'"
                End If

                'N.B. 17/02/2021: escludere le righe descrittive (già fatto nella WHERE della vista).
                SQL &= " AND " & ClausWhereProdotto & If(CalcolaAltro, " NOT", "") & " IN (" & FiltroAgg.ToSqList(Login) & ")"
                ' Only delivery-note rows get this status filter; every invoice row in the date
                ' range is counted.
                SQL &= " 		AND AVANZAMENTOFATTURAZIONE <> 'C'"

                If Not CalcolaAltro Then
                    SQL &= " 	GROUP BY " & ClausWhereProdotto
                End If
                SQL &= " 	) "

                ' The outer query adds invoice and delivery-note totals together. With
                ' CalcolaAltro false, GROUP BY CODICE merges the rows for one code from both
                ' sources.
                SQL &= " ) t"

                If Not CalcolaAltro Then
                    SQL &= " GROUP BY CODICE"
                End If
            Else
                Dim CampoRaggruppamento As String = ""
                Dim TipoRaggruppamento As String = ""
                Dim CodiceOutput As String = ""
                Dim TipoOutput As String = ""

                ' Here a reference code that differs from its billing customer selects
                ' CLIENTESPEDIZIONE. The view branch instead uses ELEMENTO when the two match.
                Dim ClausWhereCliente As String = "CLIENTEFATTURAZIONE"
                If ClausolaInClienteAssociazione Then
                    ClausWhereCliente = "ASSOCIAZIONE"
                ElseIf IsNotEmpty(Cliente.Codice) AndAlso Cliente.Codice <> Cliente.ClienteFatturazione Then
                    ClausWhereCliente = "CLIENTESPEDIZIONE"
                End If

                ' Only TipoOutput is read later. It is the HashValTabella key whose column becomes
                ' CODICE: the product column when grouping by product, otherwise the customer
                ' column.
                If RaggruppaXProdotto Then
                    CampoRaggruppamento = Cliente.Codice
                    TipoRaggruppamento = ClausWhereCliente
                    CodiceOutput = Prodotto
                    TipoOutput = "PRODOTTO"
                Else
                    CampoRaggruppamento = Prodotto
                    TipoRaggruppamento = "PRODOTTO"
                    CodiceOutput = Cliente.Codice
                    TipoOutput = ClausWhereCliente
                End If

                Dim AnnoOggi As Integer = DateTime.Today.Year
                Dim MeseOggi As Integer = DateTime.Today.Month
                ' This table name is used with an _l2y suffix in every subquery.
                Dim NomeDocumento As String = HashValTabella("TABELLA")

                Dim TipoRiga As TipoRiga = GetTipoRiga(NomeDocumento)

                Dim ProiezioneAnnoPrecedenteCol12 As String = ""
                Dim ProiezioneAnnoPrecedenteCol1_12 As String = ""
                ' Fills the two expressions from the VALORETOTALE column. The first is applied to
                ' current-year rows and the second to previous-year rows.
                GeneraSQL_SommaUltimi12Mesi(HashValTabella("VALORETOTALE"), ProiezioneAnnoPrecedenteCol12, ProiezioneAnnoPrecedenteCol1_12)

                ' Compares the first six characters of the date column (year and two-digit month)
                ' as text against the current year-month. True keeps rows up to and including it,
                ' False keeps later ones. For month 5 of year Y, True means the text is <= Y
                ' followed by 05.
                Dim ClausolaWhere As Func(Of Boolean, String) = Function(ConProiezioneAnnoCorrente As Boolean)
                                                                    Dim FiltroData As String = " substring(" & HashValTabella(TelnoVan.TelnoVan.FILTRO_DATA_ANNO) & ", 1, 6)"
                                                                    If ConProiezioneAnnoCorrente Then
                                                                        Return FiltroData & " <= '" & AnnoOggi & MeseOggi.ToString.PadLeft(2, "0") & "'"
                                                                    Else
                                                                        Return FiltroData & " > '" & AnnoOggi & MeseOggi.ToString.PadLeft(2, "0") & "'"
                                                                    End If
                                                                End Function

                SQL = "SELECT"
                If Not CalcolaAltro Then
                    SQL &= " CODICE AS CODICE,"
                End If
                SQL &= " 	COALESCE(SUM(VALOREPREZZO), 0.0) AS PREZZO,"
                SQL &= " 	COALESCE(SUM(COALESCE(VALORECOSTO, 0.0)), 0.0) AS COSTO"
                SQL &= " FROM ("

                'ANNO CORRENTE
                SQL &= " 	("
                SQL &= " 	SELECT"
                SQL &= " 		" & HashValTabella(TipoOutput) & " AS CODICE,"
                ' Current-year rows up to this month feed VALOREPREZZO with zero cost. The next
                ' subquery puts later current-year rows into VALORECOSTO with zero price, and the
                ' outer SUMs keep the two apart.
                SQL &= " 		" & ProiezioneAnnoPrecedenteCol12 & " AS VALOREPREZZO,"
                SQL &= "         0 AS VALORECOSTO"
                SQL &= " 	FROM " & NomeDocumento & "_l2y"
                SQL &= " 	WHERE " & ClausolaWhere(True) & " And " & HashValTabella("ANNO") & " = " & AnnoOggi
                SQL &= "  )"

                SQL &= " UNION ALL"

                SQL &= " 	(SELECT"
                SQL &= " 		" & HashValTabella(TipoOutput) & " AS CODICE,"
                SQL &= "         0 AS VALOREPREZZO,"
                SQL &= " 		" & ProiezioneAnnoPrecedenteCol12 & " AS VALORECOSTO"
                SQL &= " 	FROM " & NomeDocumento & "_l2y"
                SQL &= " 	WHERE " & ClausolaWhere(False) & " AND " & HashValTabella("ANNO") & " = " & AnnoOggi
                SQL &= "  )"

                'ANNO PRECEDENTE
                If Not (DateTime.Today.Month = 12) Then

                    ' Outside December, previous-year rows are added through the second
                    ' expression. They are split into price and cost by the same year-month test
                    ' as the current year.
                    SQL &= " UNION ALL"

                    SQL &= " 	(SELECT"
                    SQL &= " 		" & HashValTabella(TipoOutput) & " AS CODICE,"
                    SQL &= " 		" & ProiezioneAnnoPrecedenteCol1_12 & " AS VALOREPREZZO,"
                    SQL &= "         0 AS VALORECOSTO"
                    SQL &= " 	FROM " & NomeDocumento & "_l2y"
                    SQL &= " 	WHERE " & ClausolaWhere(True) & " AND " & HashValTabella("ANNO") & " = " & (AnnoOggi - 1)
                    SQL &= "  )"

                    SQL &= " UNION ALL"

                    SQL &= " 	(SELECT"
                    SQL &= " 		" & HashValTabella(TipoOutput) & " AS CODICE,"
                    SQL &= "         0 AS VALOREPREZZO,"
                    SQL &= " 		" & ProiezioneAnnoPrecedenteCol1_12 & " AS VALORECOSTO"
                    SQL &= " 	FROM " & NomeDocumento & "_l2y"
                    SQL &= " 	WHERE " & ClausolaWhere(False) & " AND " & HashValTabella("ANNO") & " = " & (AnnoOggi - 1)
                    SQL &= "  )"

                End If

                ' The subqueries form derived table t; GROUP BY CODICE is added only when rows are
                ' kept per code.
                SQL &= "     ) AS t"

                If Not CalcolaAltro Then
                    SQL &= "  GROUP BY CODICE"
                End If

            End If

            Return SQL

        Catch ex As Exception
            ' The error is logged and then rethrown, so the caller gets the exception rather than
            ' an SQL string.
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the weighted opportunity score for one product and reference customer. It returns
    ''' Nothing when the table settings are empty, the product is not found, or any step throws, and
    ''' the Catch logs each of these.
    ''' </summary>
    Public Function CalcolaOpportunityScoreProdotto(ByRef DBData As OdbcConnection, Prodotto As String, ClienteRif As AnagraficaElementi, ClasseISIC As String,
                                                    NonFiltrareDitta As Boolean, CalcolaOppScore As ApplicaPesiOpportunityScore) As Decimal?
        Try

            Dim Pegaso As New FunzioniPegasoWeb(Login)
            Dim FunzioniProdotto As New FunzioniProdotti(Login)

            Dim ParametriPegaso As Dictionary(Of String, String) = Utility.GetParameters("ImpostazioniPegaso", "", False)

            Dim FatturaAnnoCorrente As Integer = DateTime.Today.Year
            Dim HashValori As New System.Collections.Hashtable

            ' Fills HashValori with the settings for the statsellin table. The helpers read table
            ' and column names from it, so an empty result stops the calculation.
            SalvaDatiTemporanei_RiempiHashValori(DBData, "statsellin", HashValori, "TABELLA")
            If Not HashValori.Count > 0 Then
                Throw New Exception("SalvaDatiTemporanei_RiempiHashValori_TABELLA")
            End If

            ' Must run before the helpers, which all share this HashValori.
            SetColonneStatistiche(HashValori)

            ' An empty code means no product was found; the margin and sales helpers need its
            ' family and code.
            Dim ProdottoRecord As FunzioniProdotti.Prodotto = FunzioniProdotto.PrelevaProdotto(DBData, Prodotto, False, False)
            If IsEmpty(ProdottoRecord.Codice) Then
                Throw New Exception("er_PrelevaProdotto_" & Prodotto)
            End If

            ' Each sub-score is Nothing when its helper finds no history or fails, and is passed
            ' on unchanged.
            Dim OpportunityScoreMargine As Decimal? = CalcolaOpportunityScoreProdotto_Margine(DBData, ProdottoRecord, ClienteRif, ClasseISIC, HashValori, NonFiltrareDitta)

            Dim OpportunityScoreFatturato As Decimal? = CalcolaOpportunityScoreProdotto_Fatturato(DBData, ProdottoRecord, ClienteRif, ClasseISIC, HashValori, NonFiltrareDitta)

            'Al momento non utilizzato.
            Dim OpportunityScoreFatturatoTotale As Decimal? = Nothing

            'Accessori obbligatori (proposte vendita).
            Dim OpportunityScoreDisponibilita As TelnoVan.TelnoVan.BooleanFilter = CalcolaOpportunityScoreProdotto_Disponibilita(DBData, ProdottoRecord, ClienteRif, HashValori, NonFiltrareDitta)

            ' The delegate decides how the sub-scores are weighted, including the total-sales
            ' score, which this code always passes as Nothing.
            Return CalcolaOppScore.Invoke(OpportunityScoreMargine, OpportunityScoreFatturato, OpportunityScoreFatturatoTotale, OpportunityScoreDisponibilita)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
        ' Reached only after an exception was caught and logged.
        Return Nothing
    End Function

End Class
