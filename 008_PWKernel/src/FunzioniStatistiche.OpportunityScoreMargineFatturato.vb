' Computes two opportunity scores for a product against the other articles of its family: one from
' percentage margin and one from delivered or invoiced value. Each function builds a SQL query
' that yields one aggregate row with the product's value, the maximum and the minimum, then
' returns (value − min) / (max − min). It returns 1 when max equals min, and Nothing when all
' three are zero, when no row is read or when an error occurs. HashValTabella supplies the table
' and column names that both queries concatenate. The previous year's part is left out in
' December.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls
Imports Ionic.Zip
Imports OfficeOpenXml
Imports OfficeOpenXml.Drawing
Imports OfficeOpenXml.Style
Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniStatistiche

#Region "Classi e variabili private con proprieta' esposte (con eventuali subroutine/functions/private variables di supporto)"

#End Region

#Region "Subroutine/functions private"

 ''' <summary>
 ''' Returns the product's margin score among articles of the same family, measured on clients of
 ''' the given ISIC class. NonFiltrareDitta is not read here. The data source depends on
 ''' UsaCostiProfitti: either the invoice and DDT cost views, or the configured measure table split
 ''' by row condition into price and cost.
 ''' </summary>
 Private Function CalcolaOpportunityScoreProdotto_Margine(ByRef DBData As System.Data.Odbc.OdbcConnection,
                                                         ByVal Prodotto As FunzioniProdotti.Prodotto,
                                                         ByVal ClienteRif As FunzioniElementi.AnagraficaElementi,
                                                         ByVal ClasseISIC As String,
                                                         ByVal HashValTabella As System.Collections.Hashtable,
                                                         ByVal NonFiltrareDitta As Boolean) As System.Nullable(Of Decimal)

        ' Every exception, including the "er_" ones thrown below, is logged in the Catch and
        ' becomes Nothing, so the caller sees the same result for an error and for missing
        ' history.
        Try

            ' *******************************************
            ' *** ESTRAZIONE DEI CLIENTI DI RIFERIMENTO
            ' *******************************************
            Dim FU As New FunzioniElementi(Login)
            Dim listaCodClienti As List(Of String)
            ' The reference client's code is passed in a separate list next to the ISIC class. A
            ' Nothing result stops the calculation before any SQL is built.
            listaCodClienti = FU.CalcolaElementiInClasseISIC(DBData, "CLIENTE", ClasseISIC, True, New List(Of String) From {ClienteRif.Codice})
            If listaCodClienti Is Nothing Then Throw New Exception("er_CalcolaElementiInClasseISIC_" & ClasseISIC)

            ' *******************************************
            ' *** PARAMETRI
            ' *******************************************
            Dim ClientiDaConsDoc As TelnoVan.TelnoVan.stResult = UsaCostiProfitti()
            ' KO aborts. The value 1 selects the invoice/DDT branch below, and any other non-KO
            ' value selects the measure-table branch.
            If ClientiDaConsDoc = TelnoVan.TelnoVan.stResult.KO Then Throw New Exception("er_UsaCostiProfitti")

            ' *******************************************
            ' *** TABELLA RIFERIMENTO ART/FAM + MARGINE
            ' *******************************************
            Dim TipoSoggetto As Boolean = (ClienteRif.Tipo = "ASSOCIAZIONE") 'False = CLIENTE/FORNITORE, True = ASSOCIAZIONE
            Dim StrSql As String = ""
            Dim AnnoCorr As Integer = Date.Today.Year
            Dim MeseCorr As Integer = Date.Today.Month

            ' Price and cost here come from the invoice and DDT cost views, filtered by billing
            ' client, article family and the date window.
            If ClientiDaConsDoc = 1 Then
                ' ******************************************************
                ' *** RICAVO TABELLA DI RIFERIMENTO DALL'Consegnato/venduto
                ' ******************************************************

                Dim FU_ANA As New FunzioniAnagrafiche(Login)
                Dim CausaliNCV As String = "'" & FU_ANA.RecuperaCausaliVenditaDaTipo(DBData, FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito).Replace(",", "','") & "'"

                ' Controllo parametro aggiuntivo per determinare se considerare lo sconto commerciale a pagamento o no...
                Dim Parametri As Dictionary(Of String, String) = Utility.GetParameters("StatVendite", "", True)
                Dim ConsideraScontoCommPagamento As Boolean = Parametri.GetFlag("CONSIDERASCONTOPAG", False)
                ' Turns column names into a null-safe SQL sum, e.g. {"A","B"} gives "COALESCE(A,
                ' 0.0) +COALESCE(B, 0.0) +", and TrimEnd removes the last "+". A single name gives
                ' one COALESCE term.
                Dim SommaNetto As Func(Of List(Of String), String) = Function(Lista As List(Of String))
                                                                          Dim Risultato As String = ""
                                                                          For Each Componente As String In Lista
                                                                              Risultato &= "COALESCE(" & Componente & ", 0.0) +"
                                                                          Next
                                                                          Return Risultato.TrimEnd("+")
                                                                      End Function

                ' These columns make up an invoice line's price. The DDT query below uses the same
                ' six columns but never the payment discount.
                Dim TableSQL As New List(Of String)({"RITRASPORTO", "RISERVIZI", "RIAGG1", "RIAGG2", "RIAGG3", "VATOTVA"})     ' Iva inclusa

                If ConsideraScontoCommPagamento Then
                    ' The leading minus ends up inside the COALESCE, as "COALESCE(-VASCONTOPAGVA,
                    ' 0.0)", so the discount is subtracted from the price, and a NULL discount
                    ' counts as zero.
                    TableSQL.Add("-VASCONTOPAGVA")
                End If

                ' Calcolo soggetto fatturazione
                Dim SoggFattProp As String = "CLIENTEFATTURAZIONE"
                If TipoSoggetto Then
                    SoggFattProp = "ASSOCIAZIONE"
                ElseIf ClienteRif.Codice.IsNotEmpty Then
                    ' caso linea 2: sia sede che fatturazione corrispondono al "ClienteRif.Codice" 
                    If ClienteRif.Codice = ClienteRif.ClienteFatturazione Then
                        SoggFattProp = "ELEMENTO"
                    End If
                End If
                ' Prefiltro temporale
                Dim TableSQL_Prefilter As String = "(%DATA% BETWEEN " & AnnoCorr & "0000 AND " & AnnoCorr & MeseCorr.ToString("00") & "99"
                If Not MeseCorr = 12 Then
                    TableSQL_Prefilter &= " OR %DATA% BETWEEN " & (AnnoCorr - 1) & (MeseCorr + 1).ToString("00") & "00 AND " & AnnoCorr & "9999"
                End If
                TableSQL_Prefilter &= ")"

                ' Dettaglio:
                StrSql = " SELECT"
                StrSql &= "     CODICE AS CODICE,"
                ' Margin on cost = (price − cost) / cost. With price 150 and cost 100 this gives
                ' 0.5. When the summed cost is 0, NULLIF makes the division NULL and COALESCE
                ' turns it into 1.
                StrSql &= "     COALESCE((COALESCE(SUM(PREZZOTOTALE), 0.0) - COALESCE(SUM(COSTOTOTALE), 0.0)) / NULLIF(COALESCE(SUM(COSTOTOTALE), 0.0), 0.0), 1) AS MARGINE"
                StrSql &= " FROM ("
                StrSql &= "     SELECT"
                StrSql &= "        CODICEARTICOLO AS CODICE,"
                StrSql &= "        SUM(" & SommaNetto.Invoke(New List(Of String)({"COTOT"})) & ") AS COSTOTOTALE,"
                StrSql &= " 		    SUM(" & SommaNetto.Invoke(TableSQL) & ") AS PREZZOTOTALE,"
                ' DOCUMENTOORIGINE only labels the rows. The outer query groups by CODICE alone,
                ' so it never separates invoices from DDTs.
                StrSql &= " 		    'FATTURE' as DOCUMENTOORIGINE"
                StrSql &= " 	  FROM vl_fatven_rows_cost"
                StrSql &= " 	  WHERE " & TableSQL_Prefilter.Replace("%DATA%", "DATAFATTURA")
                StrSql &= "     AND CODICEARTICOLO IN (SELECT CODICE FROM an_prod WHERE FAMIGLIA = '" & Utility.ValidateSQL(Prodotto.Famiglia) & "')"
                StrSql &= "     AND CLIENTEFATTURAZIONE IN (" & listaCodClienti.ToSqList(Login) & ")"
                StrSql &= " 	  GROUP BY CODICEARTICOLO"
                StrSql &= " 	  UNION ALL"
                StrSql &= " 	  SELECT"
                StrSql &= "         CODICEARTICOLO AS CODICE,"
                StrSql &= "         SUM(" & SommaNetto.Invoke(New List(Of String)({"COTOT"})) & ") AS COSTOTOTALE,"
                StrSql &= "         SUM(" & SommaNetto.Invoke(New List(Of String)({"VATOTVA", "RITRASPORTO", "RISERVIZI", "RIAGG1", "RIAGG2", "RIAGG3"})) & ") AS PREZZOTOTALE,"
                StrSql &= " 	 	    'DDT' as DOCUMENTOORIGINE"
                StrSql &= " 	  FROM vl_ddtven_rows_cost"
                StrSql &= "     WHERE " & TableSQL_Prefilter.Replace("%DATA%", "DATADDT")
                StrSql &= "     AND CODICEARTICOLO IN (SELECT CODICE FROM an_prod WHERE FAMIGLIA = '" & Utility.ValidateSQL(Prodotto.Famiglia) & "')"
                StrSql &= "     AND CLIENTEFATTURAZIONE IN (" & listaCodClienti.ToSqList(Login) & ")"
                ' DDT rows whose AVANZAMENTOFATTURAZIONE is 'C' are left out. The remaining ones
                ' are added to the invoice totals for the same article.
                StrSql &= " 	  AND AVANZAMENTOFATTURAZIONE <> 'C'"
                StrSql &= " 	  GROUP BY CODICEARTICOLO"
                StrSql &= " ) AS t"
                ' Merges the invoice and DDT subtotals of each article before the margin is
                ' computed, so each article yields one margin row.
                StrSql &= " GROUP BY CODICE"

            Else
                ' *** RICAVO TABELLA DI RIFERIMENTO PER Ordini/Preventivi ecc...
                Dim SoggFattProp As String = "CLIENTEFATTURAZIONE"
                ' The chosen key (ASSOCIAZIONE, CLIENTESPEDIZIONE when the client code differs
                ' from its billing client, otherwise CLIENTEFATTURAZIONE) is looked up in
                ' HashValTabella to get the client column used by FiltroRif.
                If TipoSoggetto Then
                    SoggFattProp = "ASSOCIAZIONE"
                ElseIf ClienteRif.Codice.IsNotEmpty AndAlso ClienteRif.Codice <> ClienteRif.ClienteFatturazione Then
                    SoggFattProp = "CLIENTESPEDIZIONE"
                End If

                ' HashValTabella maps logical keys to table and column names. These values are
                ' concatenated into the SQL without ValidateSQL, unlike the family and product
                ' values.
                Dim TabellaRifMisure As String = HashValTabella("TABELLA")
                Dim Riga As TipoRiga = GetTipoRiga(TabellaRifMisure)
                Dim SommaNetto_Commit1 As String = ""
                Dim SommaNetto_Commit2 As String = ""
                ' The two expressions come back through the arguments. Commit1 is applied to rows
                ' of the current ANNO and Commit2 to rows of the previous ANNO.
                GeneraSQL_SommaUltimi12Mesi(HashValTabella("VALORETOTALE"), SommaNetto_Commit1, SommaNetto_Commit2)
                ' The True condition selects rows counted as price, and the False condition
                ' selects rows counted as cost. Its result starts each WHERE clause below, with
                ' the year and FiltroRif appended after it.
                Dim CheckStato As Func(Of Boolean, String) = Function(VerificaCommit) Riga.GetSQLString_Cond(VerificaCommit)
                Dim FiltroRif As String = " AND " & HashValTabella("FAMIGLIA") & " = '" & Utility.ValidateSQL(Prodotto.Famiglia) & "' AND " & HashValTabella(SoggFattProp) & " IN (" & listaCodClienti.ToSqList(Login) & ")"

                ' Each UNION branch fills one column and puts 0 in the other. The outer SUMs
                ' therefore total price and cost per product separately, from rows matching the
                ' two conditions.
                StrSql = "SELECT"
                StrSql &= "   CODICE AS CODICE,"
                StrSql &= "   COALESCE((COALESCE(SUM(VALOREPREZZO), 0.0) - COALESCE(SUM(VALORECOSTO), 0.0)) / NULLIF(COALESCE(SUM(VALORECOSTO), 0.0), 0.0), 1) AS MARGINE"
                StrSql &= " FROM ("
                StrSql &= " 	("
                StrSql &= " 	SELECT"
                StrSql &= " 		" & HashValTabella("PRODOTTO") & " AS CODICE,"
                StrSql &= " 		" & SommaNetto_Commit1 & " AS VALOREPREZZO,"
                StrSql &= "     0 AS VALORECOSTO"
                StrSql &= " 	FROM " & TabellaRifMisure & "_l2y"
                StrSql &= " 	" & CheckStato.Invoke(True) & " AND " & HashValTabella("ANNO") & " = " & AnnoCorr & FiltroRif
                StrSql &= "  )"
                StrSql &= " UNION ALL"
                StrSql &= " 	(SELECT"
                StrSql &= " 		" & HashValTabella("PRODOTTO") & " AS CODICE,"
                StrSql &= "     0 AS VALOREPREZZO,"
                StrSql &= " 		" & SommaNetto_Commit1 & " AS VALORECOSTO"
                StrSql &= " 	FROM " & TabellaRifMisure & "_l2y"
                StrSql &= " 	" & CheckStato.Invoke(False) & " AND " & HashValTabella("ANNO") & " = " & AnnoCorr & FiltroRif
                StrSql &= "  )"

                ' In December the Commit1 expression over the current year is used alone, and no
                ' rows for the previous year are read.
                If Not Date.Today.Month = 12 Then
                    StrSql &= " UNION ALL"
                    StrSql &= " 	(SELECT"
                    StrSql &= " 		" & HashValTabella("PRODOTTO") & " AS CODICE,"
                    StrSql &= " 		" & SommaNetto_Commit2 & " AS VALOREPREZZO,"
                    StrSql &= "     0 AS VALORECOSTO"
                    StrSql &= " 	FROM " & TabellaRifMisure & "_l2y"
                    StrSql &= " 	" & CheckStato.Invoke(True) & " AND " & HashValTabella("ANNO") & " = " & (AnnoCorr - 1) & FiltroRif
                    StrSql &= "  )"
                    StrSql &= " UNION ALL"
                    StrSql &= " 	(SELECT"
                    StrSql &= " 		" & HashValTabella("PRODOTTO") & " AS CODICE,"
                    StrSql &= "     0 AS VALOREPREZZO,"
                    StrSql &= " 		" & SommaNetto_Commit2 & " AS VALORECOSTO"
                    StrSql &= " 	FROM " & TabellaRifMisure & "_l2y"
                    StrSql &= " 	" & CheckStato.Invoke(False) & " AND " & HashValTabella("ANNO") & " = " & (AnnoCorr - 1) & FiltroRif
                    StrSql &= "  )"
                End If
                StrSql &= " ) AS t"
                StrSql &= "  GROUP BY CODICE"

            End If

            If StrSql.IsEmpty Then Throw New Exception("er_StrSql")

            ' Wraps the per-article margins into one aggregate row, so the score needs a single
            ' read.
            Dim ParSql As String = "SELECT"
            ' Rows of other articles contribute 0 to this MAX. A negative product margin therefore
            ' becomes 0 whenever the family has another article, and a product with no rows also
            ' gives 0.
            ParSql &= "     MAX(CASE WHEN CODICE = '" & Utility.ValidateSQL(Prodotto.Codice) & "' THEN MARGINE ELSE 0 END) AS MARGPROD,"
            ParSql &= "     MAX(COALESCE(MARGINE, 0)) AS MAXMARG,"
            ParSql &= "     MIN(COALESCE(MARGINE, 0)) AS MINMARG"
            ParSql &= " FROM (" & StrSql & " ) AS t2"

            Dim RS As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, ParSql, Nothing)
            If RS Is Nothing Then Throw New Exception("er_GetIEnumerator_" & ParSql)

            Dim MargineArt As Decimal
            Dim MaxMargine As Decimal
            Dim MinMargine As Decimal

            If RS.MoveNext Then

                MargineArt = If(RS.Current("MARGPROD") IsNot DBNull.Value, RS.Current("MARGPROD"), 0)
                ' Max and min are clamped at 0, so negative margins cannot stretch the range below
                ' zero. Example: family margins −0.3, 0.2, 0.8 give min 0 and max 0.8.
                MaxMargine = Math.Max(If(RS.Current("MAXMARG") IsNot DBNull.Value, RS.Current("MAXMARG"), 0), 0)
                MinMargine = Math.Max(If(RS.Current("MINMARG") IsNot DBNull.Value, RS.Current("MINMARG"), 0), 0)

                ' With margins 0.2, 0.5 and 0.8 and the product at 0.5, the score is
                ' (0.5−0.2)/(0.8−0.2) = 0.5. When all three values are 0, no branch returns and
                ' the function ends with Nothing. Equal non-zero bounds return 1.
                If MargineArt = 0 AndAlso MaxMargine = 0 AndAlso MinMargine = 0 Then
                    ' **************************************************************************************
                    ' *** NON ho ne il margine dell'art dei max e min del margine: Opportunity Score 0!
                    ' **************************************************************************************
                    ' Nulla da fare...
                ElseIf (MaxMargine - MinMargine) > 0 Then
                    ' *** normale procedura
                    Return (MargineArt - MinMargine) / (MaxMargine - MinMargine)
                ElseIf (MaxMargine - MinMargine) = 0 Then
                    ' *** la differenza tra min e max è 0 (esiste una sola classe di margini ed è quella DELL'art) - Opportunity Score massimo!
                    Return 1
                End If
            End If

            ' Se arrivo qua: errore oppure nessun risultato...

        Catch ex As Exception
            ' Logs the exception under the current user and falls through to Return Nothing.
            Utility.LogRecord(ex, Login.Utente)
        End Try

        ' *** C'è stato un errore oppure non esiste lo storico !?!
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the product's revenue score among the family's products, summed over rows of the
    ''' given ISIC class. Rows of the reference client are excluded, and rows are optionally limited
    ''' to the login company. HashValTabella is passed ByRef but is only read.
    ''' </summary>
    Private Function CalcolaOpportunityScoreProdotto_Fatturato(ByRef DBData As System.Data.Odbc.OdbcConnection,
                                                              ByVal Prodotto As FunzioniProdotti.Prodotto,
                                                              ByVal ClienteRif As FunzioniElementi.AnagraficaElementi,
                                                              ByVal ClasseISIC As String,
                                                              ByRef HashValTabella As System.Collections.Hashtable,
                                                              ByVal NonFiltrareDitta As Boolean) As System.Nullable(Of Decimal)

        Try
            Dim TableRif As String = HashValTabella("TABELLA")

            ' Same subject choice as in the margin function. Here it sets the column that excludes
            ' the reference client's own rows.
            Dim SoggFattProp As String = "CLIENTEFATTURAZIONE"
            If ClienteRif.Tipo = "ASSOCIAZIONE" Then
                SoggFattProp = "ASSOCIAZIONE"
            ElseIf ClienteRif.Codice.IsNotEmpty AndAlso ClienteRif.Codice <> ClienteRif.ClienteFatturazione Then
                SoggFattProp = "CLIENTESPEDIZIONE"
            End If
            Dim Soggetto As String = HashValTabella(SoggFattProp)
            Dim CampoProd As String = HashValTabella("PRODOTTO")

            Dim SommaNetto_Commit1 As String = ""
            Dim SommaNetto_Commit2 As String = ""

            ' *** Per la somma del Consegnato/Ordinato ho CONS = CONSFATTCOMM oppure = VALORETOTALE (CONSEGNE O NON LO SONO ANCOR, MA HO IL VOUCHER
            ' Totale Valore SENZA IVA:
            GeneraSQL_SommaUltimi12Mesi(HashValTabella("VALORETOTALE"), SommaNetto_Commit1, SommaNetto_Commit2)

            ' Fasi A Catalogo/Confermato/Consegna Parziale/Consegnato/Confermato non Produzione non considero, se non è definito ritorno al default (Consegnato/Confermato)
            Dim Riga As TipoRiga = GetTipoRiga(TableRif)

            ' Preparo il filtro da aggiungere:
            Dim FiltroAdd As String = " WHERE " & HashValTabella("CLASSEISIC") & " = '" & Utility.ValidateSQL(ClasseISIC) & "' AND " & Soggetto & " <> '" & Utility.ValidateSQL(ClienteRif.Codice) & "'"
            ' Keeps only rows whose state is among those returned for Flag_Cons_Fatt. When
            ' NonFiltrareDitta is False, the next line also restricts rows to Login.AliasAzienda.
            FiltroAdd &= " AND " & HashValTabella("STATO") & " IN (" & Riga.GetSQLString(TipoRiga.Flag_Cons_Fatt) & ")"
            ' Filtro ditta
            If Not NonFiltrareDitta Then FiltroAdd &= " AND " & HashValTabella("AZIENDA") & "='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"
            FiltroAdd &= " AND " & HashValTabella("FAMIGLIA") & " = '" & Utility.ValidateSQL(Prodotto.Famiglia) & "'"

            ' *** E ricavo prima il max e min tra TUTTI gli anagrafici
            Dim StrSql As String = "SELECT"
            ' As with the margins, other products contribute 0 to this MAX, so a negative total
            ' for the product becomes 0 whenever other products are present.
            StrSql &= " MAX(CASE WHEN TARGET = '" & Utility.ValidateSQL(Prodotto.Codice) & "' THEN CONSEGNATO ELSE 0 END) AS CONSPROD,"
            StrSql &= " MAX(COALESCE(CONSEGNATO, 0)) AS MAXCONS,"
            StrSql &= " MIN(COALESCE(CONSEGNATO, 0)) AS MINCONS"
            StrSql &= " FROM ("
            ' Each product's value is the current-year Commit1 sum plus, except in December, the
            ' previous-year Commit2 sum. Both are combined by UNION ALL before the per-product
            ' SUM.
            StrSql &= " SELECT " & CampoProd & " AS TARGET, COALESCE(SUM(VALORE), 0) AS CONSEGNATO FROM"
            StrSql &= "  (SELECT " & CampoProd & ", " & SommaNetto_Commit1 & " AS VALORE FROM " & TableRif & "_l2y"
            StrSql &= FiltroAdd & " AND " & HashValTabella("ANNO") & " = " & Date.Today.Year
            If Not Date.Today.Month = 12 Then
                StrSql &= " UNION ALL"
                StrSql &= " SELECT " & CampoProd & ", " & SommaNetto_Commit2 & " AS VALORE FROM " & TableRif & "_l2y"
                StrSql &= FiltroAdd & " AND " & HashValTabella("ANNO") & " = " & (Date.Today.Year - 1)
            End If
            StrSql &= " ) AS t"
            StrSql &= " GROUP BY " & CampoProd
            ' Products whose summed value is exactly 0 are dropped, so MIN and MAX are taken only
            ' over products with non-zero totals.
            StrSql &= " HAVING SUM(VALORE) <> 0"
            StrSql &= ") AS t2"

            Dim RS As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, StrSql, Nothing)
            If RS Is Nothing Then Throw New Exception("er_GetIEnumerator_" & StrSql)

            Dim ConsegnatoArtCliRif As Decimal
            Dim MaxConsegnatoClienteProd As Decimal
            Dim MinConsegnatoClienteProd As Decimal

            If RS.MoveNext Then

                ConsegnatoArtCliRif = If(RS.Current("CONSPROD") IsNot DBNull.Value, RS.Current("CONSPROD"), 0)
                MaxConsegnatoClienteProd = If(RS.Current("MAXCONS") IsNot DBNull.Value, RS.Current("MAXCONS"), 0)
                MinConsegnatoClienteProd = If(RS.Current("MINCONS") IsNot DBNull.Value, RS.Current("MINCONS"), 0)

                ' These bounds are not clamped. With totals 100, 400 and 1000 and the product at
                ' 400, the score is (400−100)/(1000−100) ≈ 0.333. A single remaining product gives
                ' max = min and returns 1.
                If ConsegnatoArtCliRif = 0 AndAlso MaxConsegnatoClienteProd = 0 AndAlso MinConsegnatoClienteProd = 0 Then
                    ' **************************************************************************************
                    ' *** NON ho ne il consegnato dell'art dei max e min della riga!!! OpportunityScore = 0
                    ' **************************************************************************************
                    ' Nulla da fare....
                ElseIf (MaxConsegnatoClienteProd - MinConsegnatoClienteProd) > 0 Then
                    ' *** normale procedura
                    Return (ConsegnatoArtCliRif - MinConsegnatoClienteProd) / (MaxConsegnatoClienteProd - MinConsegnatoClienteProd)
                ElseIf (MaxConsegnatoClienteProd - MinConsegnatoClienteProd) = 0 Then
                    ' *** la differenza tra min e max è 0 (esiste una sola classe di ricavo ed è quella DELL'art) - opportunity score 1
                    Return 1
                End If
            End If

            ' Se arrivo qua: errore oppure nessun risultato.

        Catch ex As Exception
            ' Any failure, including an empty reader, is logged, and the function returns Nothing.
            Utility.LogRecord(ex, Login.Utente)
        End Try

        ' *** C'è stato un errore oppure non esiste lo storico !?!
        Return Nothing

    End Function


#End Region

End Class
