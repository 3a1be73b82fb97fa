' Holds the record shapes and enumerations used for premi, plus two private SQL builders.
' CalcolaTotaleImponibile reads a Premio's validity window and picks status codes from the table
' named in a column-mapping hashtable. It then builds a per-year sum of monthly columns, adds the
' caller's FiltroPremio conditions, and runs the text as a scalar query on the passed connection
' and transaction. GeneraSqlCoAn only builds text: monthly totals of analytic ledger amounts,
' optionally limited to registrations touching the accounts of a client, supplier or association.
' Both embed string values through TestoSql, which doubles single quotes.
Imports System.Data.Odbc

Imports TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniPremi

#Region "Members"

#End Region

#Region "Structures"

	''' <summary>
	''' Record of a premio; CalcolaTotaleImponibile reads ValiditaDa, ValiditaA, TipoEntitaRif and
	''' EntitaRif from it.
	''' </summary>
	Public Structure Premio
		Public Chiave As Integer
		Public Numero As String
		Public Descrizione As String
		Public Oggetto As String
		''' <summary>
		''' Dates are held as integers in yyyyMMdd form, e.g. 20240315. CalcolaTotaleImponibile
		''' parses them with Date.ParseExact, so any other shape throws there.
		''' </summary>
		Public ValiditaDa As Integer
		Public ValiditaA As Integer
		Public StatoPremio As StatoPremio
		Public EntitaRif As String
		''' <summary>
		''' Compared case-insensitively to "ASSOCIAZIONE" to choose the association key column
		''' instead of the billing-client column.
		''' </summary>
		Public TipoEntitaRif As String
		Public Tipologia As String
		Public Imponibile As Decimal
	End Structure

	Public Structure CompetenzaDefault
		Public Codice As String
		Public CausaleVendita As String
		Public CodiceSpesa As String
		Public ModPagamento As String
		Public Provvigioni As Boolean
		Public ModRiconoscimento As RiconoscimentoPremio
		Public SuddivisoPremiClienti As Boolean
		Public DataCalcolo As DataCalcoloPremio
		Public UsaInCashflow As Boolean
		Public CodGruppo As String
		Public ContoCashflow As String
		Public Banca As String
		Public TipoPosticipoScad As FunzioniCashflow.TipoPosticipoScadenze
		Public PosticipoScad As Integer
		Public Segno As FunzioniCashflow.Segno
		Public CentroDiCosto As String
		Public VoceDiCosto As String
		Public TipoValoriz As FunzioniAnagraficheCoge.TipoValorizzazioneBudget
		Public ModRiportaInCashflow As FunzioniAnagraficheCoge.ModRiportoCashflow
	End Structure

	Public Structure CompetenzaPremio
		Public Chiave As Integer
		Public ChiavePremio As Integer
		Public CausaleVendita As String
		Public CodiceSpesa As String
		Public ModalitaPagamento As String
		Public ConsProvvigioni As Boolean
		Public ModalitaRiconoscimento As RiconoscimentoPremio
		Public SuddivisoPremiClienti As Boolean
		Public DataCalcolo As DataCalcoloPremio
		Public UsaInCashflow As Boolean
		Public CodGruppo As String
		Public ContoCashflow As String
		Public Banca As String
		Public TipoPosticipoScad As FunzioniCashflow.TipoPosticipoScadenze
		Public PosticipoScad As Integer
		Public Segno As FunzioniCashflow.Segno
		Public CentroDiCosto As String
		Public VoceDiCosto As String
		Public Entita As String
		Public TipoValoriz As FunzioniAnagraficheCoge.TipoValorizzazioneBudget
		Public ModRiportaInCashflow As FunzioniAnagraficheCoge.ModRiportoCashflow
	End Structure

	Public Structure DettaglioPremio
		Public Numero As Integer
		Public Chiave As Integer
		Public KPremio As Integer
		Public Imponibile As Decimal
		Public Tipologia As TipologiaPremio
		Public Valore As Decimal
	End Structure

	Public Structure RisultatoPremio
		Public Chiave As Integer
		Public ChiavePremio As Integer
		Public ChiaveDettaglio As Integer
		Public Imponibile As Decimal
		Public Premio As Decimal
		Public Risultato As Decimal
		Public TipologiaPremio As TipologiaPremio
	End Structure

	Public Structure AllegatoPremio
		Public Chiave As Integer
		Public KPremio As Integer
		Public CodiceDocumento As Integer
		Public Descrizione As String
		Public TipoDocumento As String
	End Structure

	Public Structure AlertPremio
		Public Chiave As Integer
		Public KPremio As Integer
		Public Avviso1 As DateTime
		Public Titolo As String
		Public Descrizione As String
		Public Categoria As String
		Public UtentiCoinvolti As String
		Public SendMail As FunzioniPegasoWeb.SendMail
		Public NotificaDest As Boolean
		Public NotificaAgente As Boolean
		Public NotificaCapozona As Boolean
		Public NotificaAssociazione As Boolean
		Public NotificaConsorzio As Boolean
	End Structure

	Public Structure ImpostazioneAlert
		Public Chiave As Integer
		Public Tipologia As String
		Public GiorniPrimaInizio As Integer
		Public GiorniDopoInizio As Integer
		Public MetaPeriodo As Boolean
		Public GiorniPrimaFine As Integer
		Public GiorniDopoFine As Integer
		Public Categoria As String
		Public UtentiCoinvolti As String
		Public SendMail As FunzioniPegasoWeb.SendMail
		Public NotificaDest As Boolean
		Public NotificaAgente As Boolean
		Public NotificaCapozona As Boolean
		Public NotificaAssociazione As Boolean
		Public NotificaConsorzio As Boolean
	End Structure

	Public Structure CostiContrClie
		Public Chiave As Integer
		Public Entita As String
		Public TipoEntita As String
		Public Causale As String
		Public Giustificazione As String
		Public NumeroFattura As String
		Public DataFattura As Integer
		Public AnnoConsegna As Integer
		Public ImportoNetto As Decimal
		Public MeseDa As Integer
		Public MeseA As Integer
		Public Suddiviso As Boolean
		Public modalita As modCostoContributoClie
	End Structure

	Public Structure CostiContrClie_Sudd
		Public Chiave As Integer
		Public ChiaveBudget As Integer
		Public Entita As String
		Public TipoEntita As String
		Public ClieFatt As String
		Public ClieSped As String
		Public ImportoNetto As Decimal
		Public Percentuale As String
		Public ImportoSuddiviso As Decimal
		Public Agente As String
		Public Capozona As String
	End Structure

	''' <summary>
	''' One amount per month for a single year, tied to a premio key and a budget key.
	''' </summary>
	Public Structure CollegamentoBudget
		Public ChiavePremio As Integer
		Public Anno As Integer
		Public ChiaveBudget As Integer
		Public Mese01 As Decimal
		Public Mese02 As Decimal
		Public Mese03 As Decimal
		Public Mese04 As Decimal
		Public Mese05 As Decimal
		Public Mese06 As Decimal
		Public Mese07 As Decimal
		Public Mese08 As Decimal
		Public Mese09 As Decimal
		Public Mese10 As Decimal
		Public Mese11 As Decimal
		Public Mese12 As Decimal
	End Structure

	Public Structure RisultatoSuddiviso
		Public Chiave As Integer
		Public ChiavePremio As Integer
		Public ClieFatt As String
		Public ClieSped As String
		Public Associazione As String
		Public Consorzio As String
		Public Agente As String
		Public Capozona As String
		Public Negozio As String
		Public AreaManager As String
		Public Importo As Decimal
		Public Risultato As Decimal
		Public CreaNota As Boolean
		Public ChiaveFattura As Integer
	End Structure

	Public Structure RisultatoSuddivisoRaggruppato
		Public ChiavePremio As String
		Public ClieFatt As String
		Public Importo As Decimal
		Public Risultato As Decimal
		Public CreaNota As Boolean
		Public ChiaveFattura As Integer
	End Structure

	''' <summary>
	''' Condition set by the user. Campo is a key looked up in the table's column mapping, and
	''' entries whose key has no mapping are ignored.
	''' </summary>
	Public Structure FiltroPremio
		''' <summary>
		''' Matched case-insensitively against daa, like, uguale, multi, escludi and aggiungi; any
		''' other value adds no condition.
		''' </summary>
		Public Modalita As String
		''' <summary>
		''' The literal "(void)" here stands for an empty value, letting a filter match blank
		''' columns.
		''' </summary>
		Public Valore1 As String
		Public Valore2 As String
		Public Campo As String
	End Structure

	Public Structure TestoPremio
		Public Inuse As Boolean
		Public UserInuse As String
		Public PrgInuse As String
		Public Chiave As Integer
		Public KPremio As Integer
		Public TipoTesto As TipoTestoPremio
		Public Lingua As String
		Public CodiceDocumento As Integer
	End Structure

#End Region

#Region "Enumerators"

	Public Enum StatoPremio
		Nuovo
		Confermato
		Chiuso
	End Enum

	Public Enum TipologiaPremio
		ValoreFisso
		PercentualeFissa
		PercentualeScaglione
	End Enum

	''' <summary>
	''' Decides both the status codes used and whether the window is moved back one year in
	''' CalcolaTotaleImponibile.
	''' </summary>
	Private Enum TipoValoreRiferimento
		BudgetVendite
		Fatturato
	End Enum

	Public Enum DataCalcoloPremio
		DataCompetenza
		DataFattura
	End Enum

	Public Enum RiconoscimentoPremio
		NonRiconoscere
		NotaCredito
		FatturaFornitore
	End Enum

	Public Enum TipoTestoPremio
		Attuale
		Temporaneo
	End Enum

	Public Enum Modalita
		Includi
		Escludi
	End Enum

	Public Enum modCostoContributoClie
		abbassaFatturato
		abbassaPremio
		accontoPremio
	End Enum

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Turns Nothing into an empty string and doubles each single quote so the value can sit inside
    ''' a quoted SQL literal, e.g. l'anno becomes l''anno.
    ''' </summary>
    Private Shared Function TestoSql(ByVal Valore As String) As String
        Return If(Valore, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds and runs a SUM query over the table named by HashValTabella("TABELLA").
    ''' HashValTabella maps logical keys (ANNO, STATO, VALORETOTALE, ASSOCIAZIONE,
    ''' CLIENTEFATTURAZIONE and filter fields) to column names. Returns Decimal.MinValue when the
    ''' query yields no row or NULL, so callers can tell no data from a real zero.
    ''' </summary>
    Private Function CalcolaTotaleImponibile(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal ObjPremio As Premio, ByVal TipoValore As TipoValoreRiferimento, ByVal HashValTabella As Hashtable, ByVal ListaFiltri As Hashtable) As Decimal
        ' The Integer field is converted to text implicitly before parsing.
        Dim DataInizio As Date = Date.ParseExact(ObjPremio.ValiditaDa, "yyyyMMdd", Nothing)
        Dim DataFine As Date = Date.ParseExact(ObjPremio.ValiditaA, "yyyyMMdd", Nothing)
        Dim UtilizzaAssociazione As Boolean = ObjPremio.TipoEntitaRif.ToUpper.Equals("ASSOCIAZIONE")
        ' The entity column depends on whether the premio refers to an association or to a billing
        ' client.
        Dim ChiaveEntita As String = HashValTabella(If(UtilizzaAssociazione, "ASSOCIAZIONE", "CLIENTEFATTURAZIONE"))
        Dim TabellaRif As String = HashValTabella("TABELLA")
        Dim StatoRif As String = ""

        ' Known tables get fixed status codes. Any other table leaves StatoRif empty, so the
        ' status test becomes IN ('').
        Select Case TipoValore
            Case TipoValoreRiferimento.BudgetVendite
                Select Case TabellaRif.ToLower
                    Case "st_vend"
                        StatoRif = "BV"
                    Case "stfto00f"
                        StatoRif = "P"
                End Select
            Case TipoValoreRiferimento.Fatturato
                Select Case TabellaRif.ToLower
                    Case "st_vend"
                        StatoRif = "B,F"
                    Case "stfto00f"
                        ' The leading comma gives IN ('','R'), so rows with an empty status are
                        ' counted as well.
                        StatoRif = ",R"
                End Select
                'Calcolo la data sottraendo un anno per ricavare le vendite
                DataInizio = DataInizio.AddYears(-1)
                ' Fatturato measures the same months one year earlier: a 2024 window reads 2023
                ' data. The WHERE year range below also uses these shifted dates.
                DataFine = DataFine.AddYears(-1)
        End Select

        'Ottengo l'ovvia formula
        Dim Formula As String = ""
        ' Adds one CASE per calendar year. The first year runs from the start month to December,
        ' the last from January to the end month, and middle years cover all twelve; a single-year
        ' window uses start to end month. For example, 20231101 to 20240228 with VALORETOTALE "V,"
        ' gives (CASE WHEN ANNO = 2023 THEN (V11+V12) ELSE 0 END)+(CASE WHEN ANNO = 2024 THEN
        ' (V01+V02) ELSE 0 END).
        For AnnoInd As Integer = DataInizio.Year To DataFine.Year
            Dim MeseInizio As Integer = 1
            Dim MeseFine As Integer = 12
            If DataInizio.Year = DataFine.Year Then
                MeseInizio = DataInizio.Month
                MeseFine = DataFine.Month
            ElseIf AnnoInd = DataInizio.Year Then
                MeseInizio = DataInizio.Month
                MeseFine = 12
            ElseIf AnnoInd = DataFine.Year Then
                MeseInizio = 1
                MeseFine = DataFine.Month
            End If
            Formula &= "(CASE WHEN " & HashValTabella("ANNO") & " = " & AnnoInd & " THEN ("
            For MeseInd As Integer = MeseInizio To MeseFine
                ' Every comma in the VALORETOTALE template is replaced by the two-digit month, so
                ' the template describes a pattern of monthly columns.
                Formula &= HashValTabella("VALORETOTALE").ToString.Replace(",", MeseInd.ToString("00")) & "+"
            Next
            Formula = Formula.TrimEnd("+"c) & ") ELSE 0 END)+"
        Next
        ' Drops the plus left after the last CASE.
        Formula = Formula.TrimEnd("+"c)

        'Ora calcolo il fatturato di quel cliente con query dinamica
        Dim TotaleImponibile As Decimal = Decimal.MinValue
        ' The year range limits rows to the window's years, and the CASE formula then keeps only
        ' the months inside it. The entity value passes through Utility.ValidateString before
        ' being quoted.
        Dim QueryDinamica As String = "SELECT SUM(" & Formula & ") AS TOTFATT FROM " & TabellaRif & " WHERE " & HashValTabella("ANNO") & " BETWEEN " & DataInizio.Year & " AND " & DataFine.Year &
                                      " AND " & HashValTabella("STATO") & " IN ('" & StatoRif.Replace(",", "','") & "')" &
                                      " AND " & ChiaveEntita & " = '" & Utility.ValidateString(ObjPremio.EntitaRif, TelnoVan.TelnoVan.MatchType.Sql) & "'"

        'Includo eventuali filtri impostati dall'utente
        Dim StrFiltroInclusivo As String = ""
        Dim StrFiltroExtra As String = ""
        If ListaFiltri IsNot Nothing AndAlso ListaFiltri.Count > 0 Then
            For Each Filtro As FiltroPremio In ListaFiltri.Values
                ' Unmapped fields and filters with both values empty are skipped.
                If Not HashValTabella.ContainsKey(Filtro.Campo) Then
                    Continue For
                End If
                Dim ColonnaDB As String = HashValTabella(Filtro.Campo)
                If StringExtensions.IsEmpty(Filtro.Valore1) AndAlso StringExtensions.IsEmpty(Filtro.Valore2) Then
                    Continue For
                End If
                ' Filtro is the loop's own copy of the structure, so this change does not reach
                ' ListaFiltri. It runs after the emptiness test, so "(void)" alone still reaches
                ' the mode switch; with uguale, for example, it tests column = ''.
                If Filtro.Valore1 = "(void)" Then Filtro.Valore1 = ""
                Select Case Filtro.Modalita.ToLower
                    Case "daa"
                        ' Range mode: only Valore1 gives equality, both give a lower and an upper
                        ' bound, and only Valore2 gives an upper bound. "*" as Valore2 leaves the
                        ' range open, e.g. "A" and "*" give column >= 'A'.
                        If Filtro.Valore1 <> "" AndAlso Filtro.Valore2 = "" Then
                            StrFiltroInclusivo &= " AND " & ColonnaDB & " = '" & TestoSql(Filtro.Valore1) & "'"
                        ElseIf Filtro.Valore1 <> "" Then
                            StrFiltroInclusivo &= " AND " & ColonnaDB & " >= '" & TestoSql(Filtro.Valore1) & "'"
                            If Filtro.Valore2 <> "*" Then StrFiltroInclusivo &= " AND " & ColonnaDB & " <= '" & TestoSql(Filtro.Valore2) & "'"
                        ElseIf Filtro.Valore2 <> "*" AndAlso Filtro.Valore2 <> "" Then
                            StrFiltroInclusivo &= " AND " & ColonnaDB & " <= '" & TestoSql(Filtro.Valore2) & "'"
                        End If
                    Case "like"
                        StrFiltroInclusivo &= " AND " & ColonnaDB & " LIKE '%" & TestoSql(Filtro.Valore1) & "%'"
                    Case "uguale"
                        StrFiltroInclusivo &= " AND " & ColonnaDB & " = '" & TestoSql(Filtro.Valore1) & "' "
                    Case "multi"
                        ' A comma list becomes an IN list: "A,B" gives IN ('A','B'). Quotes are
                        ' doubled before splitting, so the quotes added by Replace stay single.
                        StrFiltroInclusivo &= " AND " & ColonnaDB & " IN ('" & TestoSql(Filtro.Valore1).Replace(",", "','") & "')"
                    Case "escludi"
                        StrFiltroInclusivo &= " AND " & ColonnaDB & " NOT IN ('" & TestoSql(Filtro.Valore1).Replace(",", "','") & "')"
                    Case "aggiungi"
                        ' Aggiungi terms widen the result rather than narrow it, so they are kept
                        ' apart to be ORed with the inclusive conditions.
                        StrFiltroExtra &= " OR " & ColonnaDB & " IN ('" & TestoSql(Filtro.Valore1).Replace(",", "','") & "')"
                End Select

            Next
        End If
        If StringExtensions.IsNotEmpty(StrFiltroInclusivo) AndAlso StringExtensions.IsNotEmpty(StrFiltroExtra) Then
            ' Substring(4) strips the leading " AND" so the inclusive terms can be grouped. For
            ' example, " AND X = 'a'" plus " OR Y IN ('b')" becomes " AND (( X = 'a') OR Y IN
            ' ('b'))". With no inclusive term, the aggiungi terms are not added at all.
            StrFiltroInclusivo = " AND ((" & StrFiltroInclusivo.Substring(4) & ")" & StrFiltroExtra & ")"
        End If
        If StringExtensions.IsNotEmpty(StrFiltroInclusivo) Then QueryDinamica &= StrFiltroInclusivo
        Using Comando As New OdbcCommand(QueryDinamica, DBData, DBDataTran)
        Dim ValoreRestituito As Object = Comando.ExecuteScalar()
        If ValoreRestituito IsNot Nothing AndAlso ValoreRestituito IsNot DBNull.Value Then
            ' The scalar is converted implicitly to Decimal.
            TotaleImponibile = ValoreRestituito
        End If
        End Using

        Return TotaleImponibile

    End Function

    ''' <summary>
    ''' Returns, without running it, a query on dt_coge_lg_an that groups IMPORTOVA by year and
    ''' month of DATACOMP between the two dates. It is optionally limited by cost centre, cost item
    ''' and an account condition derived from the element type.
    ''' </summary>
    Private Function GeneraSqlCoAn(ByVal DataInizio As Date, ByVal DataFine As Date, ByVal TipoElemento As String, ByVal CodiceElemento As String,
                                   ByVal CentroDiCosto As String, ByVal VoceDiCosto As String) As String

        Dim CondCoGe As String = ""
        ' The type is compared case-insensitively. Nothing or any other type leaves CondCoGe
        ' empty, so no account restriction is applied.
        Select Case (If(TipoElemento, "")).ToUpper
            ' Accounts of the client itself, plus the account of the supplier linked to it through
            ' a non-empty CODFORNCORR.
            Case "CLIENTE"
                CondCoGe = "CODCONTO IN (" &
                            "     SELECT vl_enti_pfin.CONTOSTANDARD FROM vl_enti_pfin" &
                            "     WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CODICE = '" & TestoSql(CodiceElemento) & "' ) OR " &
                            "CODCONTO IN (" &
                            "     SELECT vl_enti_pfin.CONTOSTANDARD FROM vl_enti_pfin" &
                            "     WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND TIPO = 'FORNITORE' AND CODICE IN (" &
                                 "         SELECT vl_enti_pfin.CODFORNCORR FROM vl_enti_pfin" &
                                 "         WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CODICE = '" & TestoSql(CodiceElemento) & "'" &
                                 "         AND CODFORNCORR <> ''" &
                            "     ) )"
            ' Accounts of the supplier itself, plus those of clients that are their own billing
            ' client and whose CODFORNCORR is this supplier.
            Case "FORNITORE"
                CondCoGe = "CODCONTO IN (" &
                            "     SELECT vl_enti_pfin.CONTOSTANDARD FROM vl_enti_pfin" &
                            "     WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND CODICE = '" & TestoSql(CodiceElemento) & "' ) OR " &
                            "CODCONTO IN (" &
                            "     SELECT vl_enti_pfin.CONTOSTANDARD FROM vl_enti_pfin" &
                            "     WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND TIPO = 'CLIENTE' AND CODICE = CLIENTEFATTURAZIONE AND CODICE IN (" &
                                "         SELECT CODICE FROM vl_enti_pfin" &
                                "         WHERE CODFORNCORR = '" & TestoSql(CodiceElemento) & "'" &
                            "     ) )"
            ' Accounts of every client in the association that is its own billing client, plus the
            ' accounts of the suppliers linked to those clients.
            Case "ASSOCIAZIONE"
                CondCoGe = "CODCONTO IN (" &
                            "     SELECT vl_enti_pfin.CONTOSTANDARD FROM vl_enti_pfin" &
                            "     WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND ASSOCIAZIONE = '" & TestoSql(CodiceElemento) & "' AND CODICE = CLIENTEFATTURAZIONE AND TIPO = 'CLIENTE' ) OR " &
                            "CODCONTO IN (" &
                            "     SELECT vl_enti_pfin.CONTOSTANDARD FROM vl_enti_pfin" &
                            "     WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND TIPO = 'FORNITORE' AND CODICE IN (" &
                                "         SELECT vl_enti_pfin.CODFORNCORR FROM vl_enti_pfin" &
                                "         WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") & " AND ASSOCIAZIONE = '" & TestoSql(CodiceElemento) & "'" &
                                "         AND CODICE = CLIENTEFATTURAZIONE AND TIPO = 'CLIENTE' AND CODFORNCORR <> ''" &
                            "     ) )"
        End Select

        ' Keeps only analytic lines whose registration header has at least one general ledger line
        ' on the selected accounts.
        Dim WhereKREG As String = ""
        If StringExtensions.IsNotEmpty(CondCoGe) Then
            WhereKREG = " AND KREG IN (" &
                        "     SELECT KREGTESTATA FROM dt_coge_lg" &
                        "     WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") &
                        "     AND (" & CondCoGe & ") )"
        End If
        ' Year and month are taken from the integer DATACOMP column through Utility, and the same
        ' expressions are reused in GROUP BY so grouping matches the output columns.
        Dim ColAnno As String = Utility.SQL_GetDatePart("DATACOMP", TelnoVan.TelnoVan.DateColType.Int, TelnoVan.TelnoVan.DatePart.Year)
        Dim ColMese As String = Utility.SQL_GetDatePart("DATACOMP", TelnoVan.TelnoVan.DateColType.Int, TelnoVan.TelnoVan.DatePart.Month)
        ' The window SUM over a single partition puts the grand total on every row, and
        ' PERCENTUALE is each month's share. For example, months of 100 and 300 give TOTALE 400
        ' with shares 0.25 and 0.75. COALESCE turns a NULL ratio into 0.0.
        Return "SELECT ANNO, MESE, VALORE, " &
                       "SUM(VALORE) OVER (PARTITION BY NULL) AS TOTALE, " &
                       "COALESCE((VALORE / SUM(VALORE) OVER (PARTITION BY NULL)), 0.0) AS PERCENTUALE " &
                 "FROM (" &
                    "     SELECT " &
                        "         " & ColAnno & " AS ANNO," &
                        "         " & ColMese & " AS MESE," &
                        "         SUM(IMPORTOVA) AS VALORE" &
                    "     FROM dt_coge_lg_an" &
                    "     WHERE " & Utility.SQL_DittaStato(True, True, "DITTA", "") &
                    "     " & WhereKREG &
                    "     " & If(StringExtensions.IsNotEmpty(CentroDiCosto), " AND CENTRODICOSTO = '" & TestoSql(CentroDiCosto) & "'", "") &
                    "     " & If(StringExtensions.IsNotEmpty(VoceDiCosto), " AND VOCEDICOSTO = '" & TestoSql(VoceDiCosto) & "'", "") &
                    "     AND DATACOMP BETWEEN " & DataInizio.ToIntStr() & " AND " & DataFine.ToIntStr() &
                    "     GROUP BY " & ColAnno & ", " & ColMese &
                 " ) AS T"

    End Function

#End Region

End Class
