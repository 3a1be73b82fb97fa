' Computes a concentration and diversification measure for the products of one family bought by
' one customer, and declares the small types used around the statistics module. The private
' function reads column names from a per-table map, counts the family's distinct products, then
' queries each product's share of the trailing period's value. From those shares it stores a
' normalised entropy and a Gini-style dispersion on the AnalisiFamiglia it receives.
' AnalisiFamiglia and AnalisiFamiglie turn those two numbers into bands and look up a combined
' reading in Interpretazioni, so the bands depend on the function having filled Concentrazione and
' Diversificazione.
Imports System.Data.Odbc
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniElementi

Partial Public Class FunzioniStatistiche

    ''' <summary>
    ''' Returns True on success and False after logging any exception; results are written into
    ''' AnalisiFamiglia, so a failure part-way can leave TotaleArticoliFamiglia updated while the
    ''' other fields keep their previous values.
    ''' </summary>
    Private Function CalcolaAnalisiFamiglie_ConcentrazioneDiversificazioneFamiglia(ByRef DBData As OdbcConnection, ClienteRif As AnagraficaElementi, ByRef AnalisiFamiglia As AnalisiFamiglia, NonFiltrareDitta As Boolean, HashValTabella As Hashtable) As Boolean
        Try
            Dim Tabella As String = CType(HashValTabella("TABELLA"), String)

            ' The logical key chosen here is translated through HashValTabella into the real
            ' column: associations filter on their own column, and a customer whose code differs
            ' from its billing customer filters as a shipping destination.
            Dim FiltroCliente As String = "CLIENTEFATTURAZIONE"
            If ClienteRif.Tipo = "ASSOCIAZIONE" Then
                FiltroCliente = "ASSOCIAZIONE"
            ElseIf ClienteRif.Codice.IsNotEmpty AndAlso ClienteRif.Codice <> ClienteRif.ClienteFatturazione Then
                FiltroCliente = "CLIENTESPEDIZIONE"
            End If
            FiltroCliente = CStr(HashValTabella(FiltroCliente))

            Dim Prodotto As String = CStr(HashValTabella("PRODOTTO"))

            Dim ValoreOrdinato As String = ""
            Dim ValoreFatturato As String = ""
            ' Fills two SQL value expressions by reference: ValoreOrdinato is used for
            ' current-year rows and ValoreFatturato for prior-year rows in the query below.
            GeneraSQL_SommaUltimi12Mesi(HashValTabella("VALORETOTALE"), ValoreOrdinato, ValoreFatturato)

            Dim TipoRiga As TipoRiga = GetTipoRiga(Tabella)
            Dim SfoltimentoCommon As String
            SfoltimentoCommon = " WHERE " & FiltroCliente & " = '" & Utility.ValidateSQL(ClienteRif.Codice) & "'"
            ' Limits rows to the state codes that TipoRiga holds for delivered and invoiced lines,
            ' rendered as a quoted SQL list such as 'A','B'.
            SfoltimentoCommon &= " AND " & HashValTabella("STATO") & " IN (" & TipoRiga.GetSQLString(FunzioniStatistiche.TipoRiga.Flag_Cons_Fatt) & ")"
            SfoltimentoCommon &= " AND " & HashValTabella("FAMIGLIA") & " = '" & Utility.ValidateSQL(AnalisiFamiglia.Codice) & "'"
            If NonFiltrareDitta = False Then SfoltimentoCommon &= " AND " & HashValTabella("AZIENDA") & "='" & Utility.ValidateSQL(Login.AliasAzienda) & "'"

            ' The integer 1 is concatenated into the text, so the condition reads
            ' RAGGRUPPAMENTOORIGINE = '1'.
            SfoltimentoCommon &= " AND RAGGRUPPAMENTOORIGINE = '" & 1 & "'"

            Dim DataLimite2 As Date
            ' Starts from the month end given by the extension, two years back; adding one day
            ' gives the first day of the window used for the distinct-product count.
            DataLimite2 = Date.Today.LastDateOfMonth.AddYears(-2)
            Dim DataLimiteDa2 As Date = DataLimite2.AddDays(+1)

            Dim sqlCalcoloProdottiDistinti As String
            ' Counts every product of the family in st_maga whose DTLASTIN is on or after that
            ' day, independent of this customer, so TotaleArticoliFamiglia is the family's
            ' breadth, not the customer's.
            sqlCalcoloProdottiDistinti = String.Format("SELECT COUNT(DISTINCT PRODOTTO) FROM st_maga WHERE FAMIGLIA = '{0}' AND DTLASTIN >= {1}",
                                                       Utility.ValidateSQL(AnalisiFamiglia.Codice), DataLimiteDa2.ToIntStr)
            Dim countProdottiDistinti As Object
            Using commandProdottiDistinti As New OdbcCommand(sqlCalcoloProdottiDistinti, DBData)
                countProdottiDistinti = commandProdottiDistinti.ExecuteScalar()
            End Using
            ' If the scalar comes back null, the previous TotaleArticoliFamiglia is kept.
            If countProdottiDistinti IsNot Nothing AndAlso countProdottiDistinti IsNot DBNull.Value Then
                AnalisiFamiglia.TotaleArticoliFamiglia = CInt(countProdottiDistinti)
            End If

            ' SUM(...) OVER (PARTITION BY NULL) gives the grand total on every row, so PERCENTUALE
            ' is each product's fraction of the customer's total and the fractions add up to 1.
            Dim sqlPercentuali As String = " SELECT TARGET, CONSEGNATO, CONSEGNATO / SUM(CONSEGNATO) OVER(PARTITION BY NULL) AS PERCENTUALE FROM"
            sqlPercentuali &= " (SELECT " & Prodotto & " AS TARGET, COALESCE(SUM(VALORE), 0) AS CONSEGNATO FROM"
            sqlPercentuali &= "  (SELECT " & Prodotto & ", " & ValoreOrdinato & " AS VALORE FROM " & Tabella & "_l2y"
            sqlPercentuali &= SfoltimentoCommon & " AND " & HashValTabella("ANNO") & " = " & Date.Today.Year
            ' Outside December, prior-year rows are appended with the second expression so the
            ' period spans both years; in December only current-year rows are read.
            If Date.Today.Month <> 12 Then
                sqlPercentuali &= " UNION ALL"
                sqlPercentuali &= " SELECT " & Prodotto & ", " & ValoreFatturato & " AS VALORE FROM " & Tabella & "_l2y"
                sqlPercentuali &= SfoltimentoCommon & " AND " & HashValTabella("ANNO") & " = " & Date.Today.Year - 1
            End If
            sqlPercentuali &= " ) AS t"
            sqlPercentuali &= " GROUP BY " & Prodotto
            ' Keeping only positive totals makes every share greater than zero, which the base-2
            ' logarithm below needs; a zero share would give negative infinity.
            sqlPercentuali &= " HAVING SUM(VALORE) > 0"
            sqlPercentuali &= " ) AS t2"

            Dim rd As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, sqlPercentuali, Nothing)
            ' The thrown exception goes to the Catch below, so the SQL text ends up in the log and
            ' the function returns False.
            If rd Is Nothing Then Throw New Exception("er_GetIEnumerator_" & sqlPercentuali)

            Dim ListaFamiglie As New List(Of AnalisiFamiglia)

            Dim Diversificazione As Decimal = 0
            Dim TotaleArticoli As Integer = 0
            Dim ListaPercentuali As New List(Of Decimal)
            While (rd.MoveNext())
                TotaleArticoli += 1

                ' The column value is converted implicitly from Object to Decimal.
                Dim Percentuale As Decimal = rd.Current("PERCENTUALE")

                ListaPercentuali.Add(Percentuale)

                ' Accumulates p·log2(p), which is zero or negative for shares between 0 and 1; its
                ' negation is the Shannon entropy of the shares.
                Diversificazione += Percentuale * Math.Log(Percentuale, 2)
            End While

            ' Sums |pi − pj| over every ordered pair, so each unordered pair is counted twice and
            ' the diagonal adds nothing.
            Dim Concentrazione As Decimal = 0
            For Each Elemento As Decimal In ListaPercentuali
                For Each Confronto As Decimal In ListaPercentuali
                    Concentrazione += Math.Abs(Elemento - Confronto)
                Next
            Next

            AnalisiFamiglia.TotaleArticoli = TotaleArticoli
            ' With no rows, Diversificazione and Concentrazione are not assigned, so they keep
            ' their prior values (Nothing on a new instance, giving the Nullo band).
            If TotaleArticoli > 0 Then
                If TotaleArticoli > 1 Then
                    ' Dividing the entropy by log2(n) scales it to 0..1 and the pair sum by 2n
                    ' gives the Gini coefficient, since the mean share is 1/n. Example with shares
                    ' 0.75 and 0.25: entropy 0.311 + 0.5 = 0.811, divided by 1 gives 0.811; pair
                    ' sum 1, divided by 4 gives 0.25.
                    AnalisiFamiglia.Diversificazione = -Diversificazione / Math.Log(TotaleArticoli, 2)
                    AnalisiFamiglia.Concentrazione = Concentrazione / (2 * TotaleArticoli)
                Else
                    ' A single product makes log2(1) zero, so both measures are set to 0 instead
                    ' of dividing; the band properties report Singolo for this case anyway.
                    AnalisiFamiglia.Diversificazione = 0
                    AnalisiFamiglia.Concentrazione = 0
                End If
            End If

            Return True
        Catch EX As Exception
            Utility.LogRecord(EX, Login.Utente)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Forced cost entry for a product, warehouse and unit over a year-month range, split into ten
    ''' cost components.
    ''' </summary>
    Public Structure CostoMagaForzato
        Public Chiave As Integer
        Public Prodotto As String
        Public Magazzino As String
        Public UM As String
        Public AnnoMeseInizio As Integer
        Public AnnoMeseFine As Integer
        Public CPManodopera As Decimal
        Public CPMateriale As Decimal
        Public CPMacchina As Decimal
        Public CPLavEsterna As Decimal
        Public CPIndiretto As Decimal
        Public CPAltri As Decimal
        Public CPAgg1 As Decimal
        Public CPAgg2 As Decimal
        Public CPAgg3 As Decimal
        Public CPDirezionali As Decimal

        Public ReadOnly Property Valore As Decimal
            Get
                ' The total cost is the plain sum of all ten components, with no weighting.
                Return CPManodopera + CPMateriale + CPMacchina + CPLavEsterna + CPIndiretto + CPDirezionali + CPAltri + CPAgg1 + CPAgg2 + CPAgg3
            End Get
        End Property
    End Structure


    Public Class ValStatWeek
        Public listaVA As New System.Collections.ArrayList
        Public listaQT As New System.Collections.ArrayList
        ''' <summary>
        ''' The loop runs while k goes from 0 to 53, giving 54 zero entries per list, so slots 0 to
        ''' 53 can be indexed directly by week number without bounds checks.
        ''' </summary>
        Sub New()
            Dim k As Integer = 0
            Do
                listaVA.Add(0)
                listaQT.Add(0)
                k = k + 1
            Loop Until k > 53
        End Sub
    End Class

    ''' <summary>
    ''' A history interval is a count plus a unit of days, half-months or months.
    ''' </summary>
    Structure SpanStorico
        Public Valore As Integer
        Public Range As RangeStorico

        Public Enum RangeStorico As Integer
            Giorno = &H0
            MetaMese = &H1
            Mese = &H2
        End Enum

        ''' <summary>
        ''' Inverse of the suffix mapping in the constructor; an undefined enum value throws.
        ''' </summary>
        Public Shared Function SuffissoRange(r As RangeStorico) As String

            Select Case r
                Case RangeStorico.Giorno
                    Return "d"
                Case RangeStorico.Mese
                    Return "m"
                Case RangeStorico.MetaMese
                    Return "h"
                Case Else
                    Throw New Exception("er_RangeNonValido")
            End Select
        End Function
        ''' <summary>
        ''' Costruisce lo SpanStorico a partire dal valore scalare e dal suffisso del range.
        ''' VALIDO: SpanStorico("7","d") ma non SpanStorico("7","3m")
        ''' </summary>
        ''' <param name="_valore"></param>
        ''' <param name="_tipoRange"></param>
        ''' <remarks></remarks>
        Public Sub New(_valore As String, _tipoRange As String)

            ' CInt throws on non-numeric text; an unknown suffix leaves Range at its default,
            ' Giorno.
            Valore = CInt(_valore)

            Select Case _tipoRange
                Case "d" : Range = RangeStorico.Giorno
                Case "m" : Range = RangeStorico.Mese
                Case "h" : Range = RangeStorico.MetaMese
            End Select
        End Sub
        ''' <summary>
        ''' Converte un elenco di SpanStorico serializzati in SpanStorico
        ''' Formati validi:
        '''  7d
        ''' 7-9m
        ''' 2-3h
        ''' </summary>
        ''' <param name="configurazione"></param>
        ''' <returns></returns>
        Public Shared Function ParseToList(configurazione As String) As List(Of SpanStorico)

            ' The pattern is not anchored, so any text containing a match such as 7d is accepted,
            ' and the first match in each segment is used.
            Dim regex As New System.Text.RegularExpressions.Regex("(\d+)(?:-(\d+))?(d|m|h)", Text.RegularExpressions.RegexOptions.Compiled)
            Dim lista As New List(Of SpanStorico)

            For Each span As String In configurazione.Split(";"c)

                If span.IsEmpty OrElse Not regex.IsMatch(span) Then Continue For

                Dim match As System.Text.RegularExpressions.Match = regex.Match(span)
                ' Group 1 is always present when the pattern matches; only group 2, the upper
                ' bound of a range, can be empty and then becomes 0.
                Dim span1 As Integer = If(match.Groups(1).ToString.IsNotEmpty, Integer.Parse(match.Groups(1).ToString), 0)
                Dim span2 As Integer = If(match.Groups(2).ToString.IsNotEmpty, Integer.Parse(match.Groups(2).ToString), 0)
                Dim rangeSuffisso As String = match.Groups(3).ToString

                ' A zero count such as 0d is discarded.
                If span1 > 0 AndAlso rangeSuffisso.IsNotEmpty Then

                    If span2 > 0 Then
                        ' A range expands inclusively: "7-9m" yields 7m, 8m and 9m; if the upper
                        ' bound is below the lower one the loop adds nothing.
                        For valoreSpan As Integer = span1 To span2
                            lista.Add(New SpanStorico(valoreSpan, rangeSuffisso))
                        Next
                    Else
                        lista.Add(New SpanStorico(span1, rangeSuffisso))
                    End If
                End If
            Next

            ' Orders by Valore plus 15 per range step (Giorno 0, MetaMese 15, Mese 30), so 7d
            ' sorts as 7, 2h as 17 and 1m as 32.
            lista.Sort(Function(a, b) (a.Valore + (a.Range * 15)).CompareTo(b.Valore + (b.Range * 15)))

            Return lista
        End Function

    End Structure

    ''' <summary>
    ''' Holds the row-state codes for each kind of statistic row of one table; GetString and
    ''' GetSQLString turn a set of flags into those codes.
    ''' </summary>
    Private Structure TipoRiga
        Public Consegnato As String
        Public Ordinato As String
        Public Fatturato As String
        Public CostiBollettato As String
        Public CostiFatturato As String

        ''' <summary>
        ''' Bit flags so several row kinds can be requested together, as the shared combinations
        ''' below do.
        ''' </summary>
        <Flags>
        Public Enum Flag As Integer
            Nessuno = 0
            Consegnato = 1
            Ordinato = 2
            Fatturato = 4
            CostiBollettato = 8
            CostiFatturato = 16
        End Enum

        Public Shared ReadOnly Flag_Ord_Cons_Fatt As Flag = Flag.Consegnato Or Flag.Ordinato Or Flag.Fatturato
        Public Shared ReadOnly Flag_Cons_Fatt As Flag = Flag.Consegnato Or Flag.Fatturato
        Public Shared ReadOnly Flag_Costi As Flag = Flag.CostiBollettato Or Flag.CostiFatturato

        ''' <summary>
        ''' Appends codes in fixed order Consegnato, Ordinato, Fatturato, CostiBollettato,
        ''' CostiFatturato and trims the trailing comma; CostiBollettato is skipped when unset.
        ''' </summary>
        Public Function GetString(DatiStat As Flag) As String
            Dim out As String = ""

            If DatiStat.HasFlag(Flag.Consegnato) Then
                out &= Consegnato & ","
            End If

            If DatiStat.HasFlag(Flag.Ordinato) Then
                out &= Ordinato & ","
            End If

            If DatiStat.HasFlag(Flag.Fatturato) Then
                out &= Fatturato & ","
            End If

            If DatiStat.HasFlag(Flag.CostiBollettato) AndAlso CostiBollettato IsNot Nothing Then
                out &= CostiBollettato & ","
            End If

            If DatiStat.HasFlag(Flag.CostiFatturato) Then
                out &= CostiFatturato & ","
            End If

            Return out.TrimEnd(","c)
        End Function
        Public Function GetSQLString(DatiStat As Flag) As String
            ' Wraps every code in quotes for an IN list: "A,B" becomes "'A','B'"; no selected
            ' codes give "''".
            Return "'" & GetString(DatiStat).Replace(",", "','") & "'"
        End Function

    End Structure

#Region "Classi per Statistiche Prodotto"
    Public Structure StatisticheVenditaProdotto
        Public Prodotto As String
        Public Cliente As String
        Public AnnoCorrente As StatisticheVenditaProdotto_Anno
        Public AnnoMeno1 As StatisticheVenditaProdotto_Anno
        Public AnnoMeno2 As StatisticheVenditaProdotto_Anno

        ''' <summary>
        ''' Creates the three yearly blocks so callers can fill them without checking for Nothing.
        ''' </summary>
        Public Sub New(Prodotto As String, Cliente As String)
            Me.Prodotto = Prodotto
            Me.Cliente = Cliente

            AnnoCorrente = New StatisticheVenditaProdotto_Anno
            AnnoMeno1 = New StatisticheVenditaProdotto_Anno
            AnnoMeno2 = New StatisticheVenditaProdotto_Anno
        End Sub
    End Structure

    Public Structure RigaTop20
        Public Codice As String
        Public Descrizione As String
        Public Valore As Decimal
        Public Percentuale As Decimal
        Public CostoTotale As Decimal
        Public PrezzoTotale As Decimal
        Public Margine As Decimal
        Public Moltiplicatore As Decimal
        Public Ricarico As Decimal

        Public ReadOnly Property IsOther As Boolean
            Get
                ' The row with code "0" aggregates everything outside the listed top entries.
                Return Codice = "0"
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Customer-level counterpart of AnalisiFamiglia, banded on the number of families instead of
    ''' articles.
    ''' </summary>
    Public Class AnalisiFamiglie
        Public AmpiezzaCliente As Integer
        Public AmpiezzaSettore As Integer
        Public TotaleFamiglie As Integer
        Public ListaFamiglie As List(Of AnalisiFamiglia)
        Public Concentrazione As Decimal?
        Public Diversificazione As Decimal?

        Public ReadOnly Property AnalisiConcentrazione As ScaglioneAnalisiFamiglia
            Get
                ' Checks run in order: a missing value gives Nullo, a single family gives Singolo,
                ' then thresholds 0.15, 0.35, 0.60 and 0.85 split the Gini value into five bands.
                If Concentrazione Is Nothing Then
                    Return ScaglioneAnalisiFamiglia.Nullo
                ElseIf TotaleFamiglie = 1 Then
                    Return ScaglioneAnalisiFamiglia.Singolo
                ElseIf Concentrazione < 0.15 Then
                    Return ScaglioneAnalisiFamiglia.MoltoBasso
                ElseIf Concentrazione < 0.35 Then
                    Return ScaglioneAnalisiFamiglia.Basso
                ElseIf Concentrazione < 0.60 Then
                    Return ScaglioneAnalisiFamiglia.Medio
                ElseIf Concentrazione < 0.85 Then
                    Return ScaglioneAnalisiFamiglia.Alto
                Else
                    Return ScaglioneAnalisiFamiglia.MoltoAlto
                End If
            End Get
        End Property
        Public ReadOnly Property AnalisiDiversificazione As ScaglioneAnalisiFamiglia
            Get
                ' Same scheme as concentration but with even cut points at 0.2, 0.4, 0.6 and 0.8
                ' on the normalised entropy.
                If Diversificazione Is Nothing Then
                    Return ScaglioneAnalisiFamiglia.Nullo
                ElseIf TotaleFamiglie = 1 Then
                    Return ScaglioneAnalisiFamiglia.Singolo
                ElseIf Diversificazione < 0.2 Then
                    Return ScaglioneAnalisiFamiglia.MoltoBasso
                ElseIf Diversificazione < 0.4 Then
                    Return ScaglioneAnalisiFamiglia.Basso
                ElseIf Diversificazione < 0.6 Then
                    Return ScaglioneAnalisiFamiglia.Medio
                ElseIf Diversificazione < 0.8 Then
                    Return ScaglioneAnalisiFamiglia.Alto
                Else
                    Return ScaglioneAnalisiFamiglia.MoltoAlto
                End If
            End Get
        End Property

        Public ReadOnly Property Interpretazione As Interpretazione
            Get
                ' Interpretazioni is indexed first by the concentration band and then by the
                ' diversification band; example: 0.25 and 0.811 give Basso and MoltoAlto.
                If AnalisiConcentrazione = ScaglioneAnalisiFamiglia.Nullo OrElse
                AnalisiDiversificazione = ScaglioneAnalisiFamiglia.Nullo Then
                    Return FunzioniStatistiche.Interpretazione.Nullo
                Else
                    Return Interpretazioni(AnalisiConcentrazione)(AnalisiDiversificazione)
                End If
            End Get
        End Property
    End Class

    Public Class AnalisiFamiglia
        Public Codice As String
        Public Descrizione As String
        Public TotaleArticoli As Integer
        Public TotaleArticoliFamiglia As Integer
        Public Percentuale As Decimal?
        Public Fatturato As Decimal?
        Public Concentrazione As Decimal?
        Public Diversificazione As Decimal?

        ''' <summary>
        ''' Bands for one family's concentration; Singolo depends on TotaleArticoli, the count of
        ''' products with positive value for the customer.
        ''' </summary>
        Public ReadOnly Property AnalisiConcentrazione As ScaglioneAnalisiFamiglia
            Get
                If Concentrazione Is Nothing Then
                    Return ScaglioneAnalisiFamiglia.Nullo
                ElseIf TotaleArticoli = 1 Then
                    Return ScaglioneAnalisiFamiglia.Singolo
                ElseIf Concentrazione < 0.15 Then
                    Return ScaglioneAnalisiFamiglia.MoltoBasso
                ElseIf Concentrazione < 0.35 Then
                    Return ScaglioneAnalisiFamiglia.Basso
                ElseIf Concentrazione < 0.60 Then
                    Return ScaglioneAnalisiFamiglia.Medio
                ElseIf Concentrazione < 0.85 Then
                    Return ScaglioneAnalisiFamiglia.Alto
                Else
                    Return ScaglioneAnalisiFamiglia.MoltoAlto
                End If
            End Get
        End Property
        Public ReadOnly Property AnalisiDiversificazione As ScaglioneAnalisiFamiglia
            Get
                ' A family where only one product sold is reported as Singolo even though the
                ' function stores 0 for it.
                If Diversificazione Is Nothing Then
                    Return ScaglioneAnalisiFamiglia.Nullo
                ElseIf TotaleArticoli = 1 Then
                    Return ScaglioneAnalisiFamiglia.Singolo
                ElseIf Diversificazione < 0.2 Then
                    Return ScaglioneAnalisiFamiglia.MoltoBasso
                ElseIf Diversificazione < 0.4 Then
                    Return ScaglioneAnalisiFamiglia.Basso
                ElseIf Diversificazione < 0.6 Then
                    Return ScaglioneAnalisiFamiglia.Medio
                ElseIf Diversificazione < 0.8 Then
                    Return ScaglioneAnalisiFamiglia.Alto
                Else
                    Return ScaglioneAnalisiFamiglia.MoltoAlto
                End If
            End Get
        End Property

        Public ReadOnly Property Interpretazione As Interpretazione
            Get
                ' Either measure missing makes the whole reading Nullo rather than indexing the
                ' table with a Nullo band.
                If AnalisiConcentrazione = ScaglioneAnalisiFamiglia.Nullo OrElse
                AnalisiDiversificazione = ScaglioneAnalisiFamiglia.Nullo Then
                    Return FunzioniStatistiche.Interpretazione.Nullo
                Else
                    Return Interpretazioni(AnalisiConcentrazione)(AnalisiDiversificazione)
                End If
            End Get
        End Property
    End Class
#End Region

End Class
