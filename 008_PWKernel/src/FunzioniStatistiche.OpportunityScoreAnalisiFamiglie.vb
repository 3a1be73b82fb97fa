Imports TelnoVan.Extensions

Partial Public Class FunzioniStatistiche


#Region "Analisi famiglie"

    ''' <summary>
    ''' Allegato a Statistiche - Analisi famiglie
    ''' Verifica se il prodotto risulta disponibile nei magazzini delle consegne del cliente per la famiglia del prodotto
    ''' </summary>
    ''' <param name="DBData">Connessione al database</param>
    ''' <param name="Prodotto">Dati del prodotto da analizzare</param>
    ''' <param name="ClienteRif">Cliente riferimento dell'analisi (puo' essere anche un'associazione)</param>
    ''' <param name="HashValTabella">Hash contenente i dati della tabella temporanea "statsellin"</param>
    ''' <param name="NonFiltrareDitta">Include anche le righe escluse per ditta (default=True)</param>
    ''' <returns>Stato del prodotto</returns>
    Private Function CalcolaOpportunityScoreProdotto_Disponibilita(ByRef DBData As Odbc.OdbcConnection, Prodotto As FunzioniProdotti.Prodotto, ClienteRif As FunzioniElementi.AnagraficaElementi, ByRef HashValTabella As Hashtable, NonFiltrareDitta As Boolean) As TelnoVan.TelnoVan.BooleanFilter
        Try
            ' istanzio le funzioni
            Dim FM As New FunzioniMagazzino(Me.Login)

            ' recupero i dati dalla tabella
            Dim Tabella As String = HashValTabella("TABELLA")
            ' The same column choice is repeated in the other two helpers. An association uses its
            ' own column, a code other than the billing customer uses the shipping column, and
            ' anything else uses the billing column. Keep the three in step.
            Dim ClienteConsegna As String = "CLIENTEFATTURAZIONE"
            If ClienteRif.Tipo = "ASSOCIAZIONE" Then
                ClienteConsegna = "ASSOCIAZIONE"
            ElseIf ClienteRif.Codice.IsNotEmpty AndAlso ClienteRif.Codice <> ClienteRif.ClienteFatturazione Then
                ClienteConsegna = "CLIENTESPEDIZIONE"
            End If
            Dim CampoClienteConsegna As String = HashValTabella(ClienteConsegna)
            Dim CampoProdotto As String = HashValTabella("PRODOTTO")

            ' recupero l'enumerativo delle righe
            Dim TipoRiga As TipoRiga = GetTipoRiga(Tabella)

            ' recupero la lista dei magazzini della consegna che stiamo guardando
            Dim s As String = "SELECT DISTINCT " & HashValTabella("MAGAZZINO") & " AS MAGAZZINO FROM " & Tabella
            ' Reads the base table, not the _l2y table, and has no year filter. Warehouses
            ' therefore come from every matching row of the customer for this family.
            s &= " WHERE " & CampoClienteConsegna & " = '" & Utility.ValidateSQL(ClienteRif.Codice) & "'"
            ' filtro sullo stato
            s &= " AND " & HashValTabella("STATO") & " IN (" & TipoRiga.GetSQLString(TipoRiga.Flag_Cons_Fatt) & ")"
            ' ditta
            If Not NonFiltrareDitta Then
                s &= " AND " & HashValTabella("AZIENDA") & "='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"
            End If
            ' filtro sulla famiglia
            s &= " AND " & HashValTabella("FAMIGLIA") & " = '" & Utility.ValidateSQL(Prodotto.Famiglia) & "'"
            ' recupero gli ordini
            Dim rIeO As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, s)
            ' Throwing sends the failure to the Catch, which logs it and returns
            ' BooleanFilter.Null.
            If rIeO Is Nothing Then Throw New Exception("er_GetIEnumerator_" & s)

            ' carico la lista dei magazzini della consegna
            Dim ListaMagazzini As New List(Of String)
            While rIeO.MoveNext
                ListaMagazzini.Add(rIeO.Current("MAGAZZINO"))
            End While

            ' controllo quali giacenze recuperare
            Dim Risorse As Dictionary(Of String, String) = Utility.GetParameters("GestioneMagazzino", "", False)
            ' Fixed-asset products read their own parameter keys, which carry the _CE suffix.
            Dim Suffisso As String = CStr(If(Prodotto.Cespite, "_CE", ""))
            ' disponibilita1
            Dim ValoreDisp1 As String = Nothing
            If Risorse.GetFlag("VISUALIZZADISP1" & Suffisso) Then
                ValoreDisp1 = Risorse.GetString("VALDISP1" & Suffisso)
            End If
            ' disponibilita2
            Dim ValoreDisp2 As String = Nothing
            If Risorse.GetFlag("VISUALIZZADISP2" & Suffisso) Then
                ValoreDisp2 = Risorse.GetString("VALDISP2" & Suffisso)
            End If
            ' disponibilita3
            Dim ValoreDisp3 As String = Nothing
            If Risorse.GetFlag("VISUALIZZADISP3" & Suffisso) Then
                ValoreDisp3 = Risorse.GetString("VALDISP3" & Suffisso)
            End If

            ' recupero le giacenze
            Dim ListaDispProdotto As ArrayList = FM.RecuperaGiacenzeProdotto(DBData, Prodotto.Codice, ListaMagazzini.Concat(","), ValoreDisp1, ValoreDisp2, ValoreDisp3, False)
            If ListaDispProdotto Is Nothing Then Throw New Exception("er_RecuperaGiacenzeProdotto_" & Prodotto.Codice)

            ' guardo i magazzini
            Dim Disponibilita As TelnoVan.TelnoVan.BooleanFilter = Nothing
            For Each Giacenza As FunzioniMagazzino.GiacenzaProdottoAMagazzino In ListaDispProdotto
                ' Only disp2 decides availability. When VISUALIZZADISP2 is off, ValoreDisp2 stays
                ' Nothing and the result can never be Y.
                If ValoreDisp2.IsNotEmpty AndAlso Giacenza.disp2 > 0 Then
                    ' almeno un magazzino prevede la disponibilita2
                    Disponibilita = TelnoVan.TelnoVan.BooleanFilter.Y
                    Exit For
                End If
            Next

            ' Stays Nothing when no warehouse has positive disp2, while errors return
            ' BooleanFilter.Null.
            Return Disponibilita

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return TelnoVan.TelnoVan.BooleanFilter.Null
        End Try
    End Function

    ''' <summary>
    ''' Calcola l'analisi famiglie
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="ClienteRif">Cliente utilizzato per fare l'analisi (può essere un'associazione)</param>
    ''' <param name="ClasseISIC">Classe ISIC da analizzare</param>
    ''' <param name="NonFiltrareDitta">Guarda anche le righe delle altre ditte oltre a quella corrente (default=True)</param>
    ''' <param name="SogliaSbarramento">Soglia superata la quale un prodotto viene automaticamente considerato interessante</param>
    ''' <returns>Analisi delle famiglie del cliente</returns>
    Public Function CalcolaAnalisiFamiglie(ByRef DBData As Odbc.OdbcConnection, ClienteRif As FunzioniElementi.AnagraficaElementi, ClasseISIC As String, NonFiltrareDitta As Boolean, Optional SogliaSbarramento As Decimal? = Nothing) As AnalisiFamiglie
        Try
            Dim FPW As New FunzioniPegasoWeb(Me.Login)

            ' scopro l'anno attuale
            Dim AnnoAttuale As Integer = Date.Today.Year

            ' recupero i dati dalla tabella temporanea
            Dim HashValori As New Hashtable
            SalvaDatiTemporanei_RiempiHashValori(DBData, "statsellin", HashValori, "TABELLA")
            ' Without the column mapping of the temporary table none of the queries can be built.
            If HashValori.Count <= 0 Then Throw New Exception("SalvaDatiTemporanei_RiempiHashValori_TABELLA")
            SetColonneStatistiche(HashValori)

            ' calcolo ampiezza
            Dim Ampiezza As Tuple(Of Integer?, Integer?) = CalcolaAnalisiFamiglie_Ampiezza(DBData, ClienteRif, ClasseISIC, NonFiltrareDitta, HashValori)
            If Ampiezza Is Nothing Then Throw New Exception("er_CalcolaAnalisiFamiglie_Ampiezza_" & ClienteRif.Codice)
            ' A helper that found no row leaves both counts Nothing, which become 0 here.
            Dim Risultato As New AnalisiFamiglie With {.AmpiezzaCliente = Ampiezza.Item1.GetValueOrDefault, .AmpiezzaSettore = Ampiezza.Item2.GetValueOrDefault, .ListaFamiglie = New List(Of AnalisiFamiglia), .TotaleFamiglie = 0}

            ' recupero la lista delle famiglie
            Dim ListaFamiglie As List(Of AnalisiFamiglia) = CalcolaAnalisiFamiglie_ListaFamiglie(DBData, ClienteRif, NonFiltrareDitta, HashValori)
            If ListaFamiglie Is Nothing Then Throw New Exception("er_CalcolaAnalisiFamiglie_ListaFamiglie_" & ClienteRif.Codice)
            Dim Acquistato As Decimal = ListaFamiglie.Sum(Function(f) Math.Max(f.Fatturato.GetValueOrDefault, 0D))
            Dim NFamiglie As Integer = ListaFamiglie.Where(Function(f) f.Fatturato.HasValue AndAlso f.Fatturato > 0).Count

            ' calcolo l'indice di concentrazione e diversificazione
            Dim Diversificazione As Decimal = 0
            Dim Sostrazione As Decimal = 0
            For Each Famiglia As AnalisiFamiglia In ListaFamiglie
                ' Families without positive turnover are left out of the indices and are never
                ' added to the result list, so TotaleFamiglie and ListaFamiglie agree.
                If Math.Max(Famiglia.Fatturato.GetValueOrDefault, 0D) <= 0 Then
                    Continue For
                End If
                ' concentrazione
                For Each Famiglia2 In ListaFamiglie
                    If Math.Max(Famiglia2.Fatturato.GetValueOrDefault, 0D) <= 0 Then
                        Continue For
                    End If
                    ' Runs over every ordered pair, including a family with itself, which adds 0.
                    ' Only families with positive turnover take part, so the pairs match
                    ' NFamiglie.
                    Sostrazione += Math.Abs(Famiglia.Percentuale.Value - Famiglia2.Percentuale.Value)
                Next
                ' aggiungo la famiglia calcolata ai risultati
                If Not CalcolaAnalisiFamiglie_ConcentrazioneDiversificazioneFamiglia(DBData, ClienteRif, Famiglia, NonFiltrareDitta, HashValori) Then
                    Throw New Exception("er_CalcolaAnalisiFamiglie_ConcentrazioneDiversificazioneFamiglia_" & Famiglia.Codice)
                End If
                ' diversificazione
                Diversificazione += (Famiglia.Percentuale.Value * (Math.Log(Famiglia.Percentuale.Value, 2)))
                Risultato.ListaFamiglie.Add(Famiglia)
            Next
            ' Counts only families with positive turnover.
            Risultato.TotaleFamiglie = NFamiglie

            ' calcolo concentrazione e diversificazione totale
            If NFamiglie > 0 Then
                ' A single family has no spread, and log2(1) = 0 would divide by zero below. With
                ' no families both values are left unset.
                If NFamiglie = 1 Then
                    Risultato.Concentrazione = 0
                    Risultato.Diversificazione = 0
                Else
                    ' Each unordered pair was summed twice, once per direction, so dividing by 2·N
                    ' gives the concentration. Example: shares 0.75 and 0.25 give (0.5 + 0.5) / 4
                    ' = 0.25; equal shares give 0.
                    Risultato.Concentrazione = Sostrazione / (2 * NFamiglie)
                    ' Normalised entropy: the sum of p·log2(p) is negative, so it is negated and
                    ' divided by log2 of the family count, giving 1 when all shares are equal and
                    ' lower values as spending concentrates. Example: shares 0.75 and 0.25 give
                    ' -(0.75·-0.415 + 0.25·-2) / 1 ≈ 0.811.
                    Risultato.Diversificazione = -Diversificazione / Math.Log(NFamiglie, 2)
                End If
            End If

            ' restituisco l'analisi
            Return Risultato

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calcola l'ampiezza del cliente e del settore
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="ClienteRif">Cliente utilizzato per fare l'analisi (può essere un'associazione)</param>
    ''' <param name="ClasseISIC">Classe ISIC da analizzare</param>
    ''' <param name="HashValTabella">Hash contenente i dati della tabella temporanea "statsellin"</param>
    ''' <param name="NonFiltrareDitta">Include anche le righe escluse per ditta (default=True)</param>
    ''' <returns>Numero di famiglie del cliente e numero di famiglie del settore</returns>
    Private Function CalcolaAnalisiFamiglie_Ampiezza(ByRef DBData As Odbc.OdbcConnection, ClienteRif As FunzioniElementi.AnagraficaElementi, ClasseISIC As String, NonFiltrareDitta As Boolean, HashValTabella As Hashtable) As Tuple(Of Integer?, Integer?)
        Try
            ' recupero i dati dalla tabella
            Dim Tabella As String = HashValTabella("TABELLA")
            Dim ClienteConsegna As String = "CLIENTEFATTURAZIONE"
            If ClienteRif.Tipo = "ASSOCIAZIONE" Then
                ClienteConsegna = "ASSOCIAZIONE"
            ElseIf ClienteRif.Codice.IsNotEmpty AndAlso ClienteRif.Codice <> ClienteRif.ClienteFatturazione Then
                ClienteConsegna = "CLIENTESPEDIZIONE"
            End If
            Dim CampoClienteConsegna As String = HashValTabella(ClienteConsegna)
            Dim CampoProdotto As String = HashValTabella("PRODOTTO")

            ' recupero l'enumerativo delle righe
            Dim TipoRiga As TipoRiga = GetTipoRiga(Tabella)

            ' estraggo il numero di famiglie e di famiglie del settore
            Dim s As String = "SELECT"
            ' The inner query yields distinct (customer, family) pairs for the whole ISIC class.
            ' Counting the rows for this customer gives its number of families, and COUNT DISTINCT
            ' gives the sector's number of families.
            s &= " SUM(CASE WHEN " & CampoClienteConsegna & " = '" & Utility.ValidateSQL(ClienteRif.Codice) & "' THEN 1 ELSE 0 END) AS FAMCLIE,"
            s &= " COUNT(DISTINCT " & HashValTabella("FAMIGLIA") & ") AS FAMCLASSE"
            s &= " FROM ("
            ' condizione per rimuovere i record non pertinenti al grafico dalla statistica
            s &= "     SELECT DISTINCT " & CampoClienteConsegna & ", " & HashValTabella("FAMIGLIA")
            s &= "     FROM " & Tabella & "_l2y"
            ' filtro sulla classe
            s &= "     WHERE " & HashValTabella("CLASSEISIC") & " = '" & Utility.ValidateSQL(ClasseISIC) & "'"
            ' filtro sullo stato
            s &= "     AND " & HashValTabella("STATO") & " IN (" & TipoRiga.GetSQLString(TipoRiga.Flag_Cons_Fatt) & ")"
            ' anno attuale e precedente
            s &= "     AND " & HashValTabella("ANNO") & " IN (" & Date.Today.Year & "," & Date.Today.Year - 1 & ")"
            ' ditta
            If Not NonFiltrareDitta Then
                s &= " AND " & HashValTabella("AZIENDA") & "='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"
            End If
            s &= " ) AS t"
            Dim rIeO As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, s)
            If rIeO Is Nothing Then Throw New Exception("er_GetIEnumerator_" & s)

            Dim OpportunityScoreIniziale As Decimal? = Nothing
            Dim FamiglieCliente As Integer? = Nothing
            Dim FamiglieSettore As Integer? = Nothing
            If rIeO.MoveNext Then
                ' SUM over no matching rows yields NULL, which is read as 0. When no row comes
                ' back at all, both values stay Nothing and the caller turns them into 0.
                FamiglieCliente = If(rIeO.Current("FAMCLIE") IsNot DBNull.Value, rIeO.Current("FAMCLIE"), 0)
                FamiglieSettore = If(rIeO.Current("FAMCLASSE") IsNot DBNull.Value, rIeO.Current("FAMCLASSE"), 0)
            End If

            Return New Tuple(Of Integer?, Integer?)(FamiglieCliente, FamiglieSettore)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recupera la lista delle famiglie del cliente
    ''' </summary>
    ''' <param name="DBData">Connessione al DB</param>
    ''' <param name="ClienteRif">Cliente utilizzato per fare l'analisi (può essere un'associazione)</param>
    ''' <param name="HashValTabella">Hash contenente i dati della tabella temporanea "statsellin"</param>
    ''' <param name="NonFiltrareDitta">Include anche le righe escluse per ditta (default=True)</param>
    ''' <returns>Lista delle famiglie con consegnato e percentuale</returns>
    Private Function CalcolaAnalisiFamiglie_ListaFamiglie(ByRef DBData As Odbc.OdbcConnection, ClienteRif As FunzioniElementi.AnagraficaElementi, NonFiltrareDitta As Boolean, HashValTabella As Hashtable) As List(Of AnalisiFamiglia)
        Try
            ' recupero i dati dalla tabella
            Dim Tabella As String = HashValTabella("TABELLA")
            Dim ClienteConsegna As String = "CLIENTEFATTURAZIONE"
            If ClienteRif.Tipo = "ASSOCIAZIONE" Then
                ClienteConsegna = "ASSOCIAZIONE"
            ElseIf ClienteRif.Codice.IsNotEmpty AndAlso ClienteRif.Codice <> ClienteRif.ClienteFatturazione Then
                ClienteConsegna = "CLIENTESPEDIZIONE"
            End If
            Dim CampoClienteConsegna As String = HashValTabella(ClienteConsegna)
            Dim CampoRaggruppamento As String = HashValTabella("FAMIGLIA")
            Dim ValoreRiga As String = ""
            Dim ValoreRigaL2Y As String = ""
            GeneraSQL_SommaUltimi12Mesi(HashValTabella("VALORETOTALE"), ValoreRiga, ValoreRigaL2Y)

            ' recupero l'enumerativo delle righe
            Dim TipoRiga As TipoRiga = GetTipoRiga(Tabella)

            ' eseguo la query spezzando per le tabelle mensili e gli ultimi 365 giorni
            Dim s1 As String = " WHERE " & CampoClienteConsegna & " = '" & Utility.ValidateSQL(ClienteRif.Codice) & "'"
            ' filtro sullo stato
            s1 &= " AND " & HashValTabella("STATO") & " IN (" & TipoRiga.GetSQLString(TipoRiga.Flag_Cons_Fatt) & ")"
            ' ditta
            If Not NonFiltrareDitta Then
                s1 &= " AND " & HashValTabella("AZIENDA") & "='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"
            End If
            ' conto solo i risultati della ditta attuale
            s1 &= " AND RAGGRUPPAMENTOORIGINE = '" & 1 & "'"

            ' The window sum with PARTITION BY NULL is the total over every group that passes
            ' HAVING, so the shares of the returned families add up to 1. Example: 300 and 100
            ' give 0.75 and 0.25.
            Dim s2 As String = " SELECT TARGET, CONSEGNATO, CONSEGNATO / SUM(CONSEGNATO) OVER (PARTITION BY NULL) AS PERCENTUALE FROM ("
            s2 &= " SELECT " & CampoRaggruppamento & " AS TARGET, COALESCE(SUM(VALORE), 0) AS CONSEGNATO FROM"
            s2 &= "  (SELECT " & CampoRaggruppamento & ", " & ValoreRiga & " AS VALORE FROM " & Tabella & "_l2y"
            s2 &= s1 & " AND " & HashValTabella("ANNO") & " = " & Date.Today.Year
            ' In December only current-year rows are read. In other months, previous-year rows are
            ' added using the ValoreRigaL2Y expression.
            If Date.Today.Month <> 12 Then
                s2 &= " UNION ALL"
                s2 &= " SELECT " & CampoRaggruppamento & ", " & ValoreRigaL2Y & " AS VALORE FROM " & Tabella & "_l2y"
                s2 &= s1 & " AND " & HashValTabella("ANNO") & " = " & Date.Today.Year - 1
            End If
            s2 &= " ) AS t"
            s2 &= " GROUP BY " & CampoRaggruppamento
            ' Drops families whose net value is zero or negative. The share and log calculations
            ' in CalcolaAnalisiFamiglie rely on this.
            s2 &= " HAVING SUM(VALORE) > 0"
            s2 &= " ) as T"
            ' Families are returned sorted by code.
            s2 &= " ORDER BY TARGET"
            Dim rIeO As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, s2)
            If rIeO Is Nothing Then Throw New Exception("er_GetIEnumerator_" & s2)

            Dim Risultati As New List(Of AnalisiFamiglia)
            While rIeO.MoveNext
                Dim Riga As New AnalisiFamiglia()
                Riga.Codice = rIeO.Current("TARGET")
                ' A NULL total or share is read as 0.
                Riga.Fatturato = If(rIeO.Current("CONSEGNATO") IsNot DBNull.Value, rIeO.Current("CONSEGNATO"), 0)
                Riga.Percentuale = If(rIeO.Current("PERCENTUALE") IsNot DBNull.Value, rIeO.Current("PERCENTUALE"), 0)
                Risultati.Add(Riga)
            End While

            Return Risultati

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
