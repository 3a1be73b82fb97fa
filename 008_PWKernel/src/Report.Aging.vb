' Sorts open receivables or payables from dt_scad into aging buckets by days until due, totalled
' per holder and currency. The caller's bucket limits decide the buckets, and its filters,
' including holder attributes from an_enti, narrow the query. One pass over the rows, in due-date
' order, fills the caller's collections: per-bucket amounts, per-bucket payment-plan flags,
' per-holder totals, per-bucket currency totals and the list of currencies seen. Errors are
' logged, not thrown, so the caller gets whatever was filled before the failure.
Imports System.Data.Odbc

Partial Public Class Report

    ''' <summary>
    ''' HashScaglioniDef must hold keys "sc1".."scN" with ascending day limits. All ByRef
    ''' collections must be non-null, and HashResult, HashTotaliSc and HashPianiRientro must not
    ''' already hold those keys. Holder keys in the result tables take the form INTESTATARIO &amp;
    ''' "-" &amp; currency code.
    ''' </summary>
    Public Sub Aging_CostruisciHashRisultati(ByRef DBData As OdbcConnection, ByVal TipoScadenziario As FunzioniScadenziari.TipoScadenziario, ByVal HashFiltri As Hashtable, _
                                             ByVal HashScaglioniDef As SortedList, ByRef HashResult As Hashtable, ByRef HashTotaliEle As SortedList, ByRef HashTotaliSc As SortedList, ByRef HashPianiRientro As Hashtable, _
                                             ByRef ListaValute As ArrayList, ByVal UtilizzaValutaAzienda As Boolean)
        ' Any exception below, including a duplicate key in the set-up loop, ends up in the Catch
        ' at the bottom.
        Try
            Dim OdbcDataAdapterScad As OdbcDataAdapter = Nothing
            Dim DT_Scad As DataTable = Nothing
            Dim RowsIterator As IEnumerator(Of DataRow) = Nothing
            Dim elementi As String = ""
            Dim dataScad As DateTime = Nothing
            Dim nrDays As Integer = 0
            Dim quotaInseritaCorr As Boolean = False
            Dim ResiduoScad As Decimal = 0
            Dim CodValuta As String = ""

            Dim SQLString_Scad As String
            Dim SQLString_Elementi As String

            ' Each bucket gets an empty table in all three per-bucket outputs up front. The
            ' first-bucket branch further down reads HashPianiRientro("sc1") without checking for
            ' it first.
            For Each objScaglione As DictionaryEntry In HashScaglioniDef
                HashResult.Add(objScaglione.Key, New Hashtable)
                HashTotaliSc.Add(objScaglione.Key, New Dictionary(Of String, Decimal))
                HashPianiRientro.Add(objScaglione.Key, New Hashtable)
            Next

            '*** 1. filtro scadenziario
            SQLString_Scad = "SELECT *  FROM dt_scad  "
            SQLString_Scad &= "WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "') "
            SQLString_Scad &= " AND TIPOSCADENZIARIO=" & CType(TipoScadenziario, Integer)
            SQLString_Scad &= " AND (PAGAMENTO='Z' OR PAGAMENTO='I' OR PAGAMENTO ='N' )" '***filtro su pagamento

            '*** 2. filtro tipopagamento chiamata da Aging_main 
            If (HashFiltri.ContainsKey("tipopag")) Then
                ' The filter value is a comma-separated list turned into an SQL IN list, with
                ' single quotes doubled first. For example "RB,BB" becomes IN ('RB','BB').
                SQLString_Scad &= " AND TIPOPAGAMENTO in ('" & (HashFiltri("tipopag") & "").trim().replace("'", "''").replace(",", "','") & "')"
            End If

            '*** 3. filtro anagrafico chiamata da Aging_main e Filtri_Aging
            If (HashFiltri.ContainsKey("elemento") OrElse _
                HashFiltri.ContainsKey("categapp") OrElse _
                HashFiltri.ContainsKey("capozona") OrElse _
                HashFiltri.ContainsKey("agente") OrElse _
                HashFiltri.ContainsKey("associazione") OrElse _
                HashFiltri.ContainsKey("consorzio") OrElse _
                HashFiltri.ContainsKey("nazione") OrElse _
                HashFiltri.ContainsKey("locaest")) Then

                ' Holder attributes live in an_enti. Their matching codes are collected first and
                ' then applied to dt_scad as an INTESTATARIO list.
                SQLString_Elementi = "SELECT CODICE From an_enti WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
                If (HashFiltri.ContainsKey("elemento")) Then
                    ' Each attribute filter pairs its value with a mode read from the matching
                    ' "mod..." key. The mode is passed to Aging_GeneraSQL_Filtro as an empty
                    ' string when that key is absent.
                    SQLString_Elementi &= Aging_GeneraSQL_Filtro("CODICE", (HashFiltri("elemento") & "").trim(), (HashFiltri("modelemento") & "").trim())
                End If

                If (HashFiltri.ContainsKey("categapp")) Then
                    SQLString_Elementi &= Aging_GeneraSQL_Filtro("CATEGORIAAPPARTENENZA", (HashFiltri("categapp") & "").trim(), (HashFiltri("modcategapp") & "").trim())
                End If

                If (HashFiltri.ContainsKey("capozona")) Then
                    SQLString_Elementi &= Aging_GeneraSQL_Filtro("CAPOZONA", (HashFiltri("capozona") & "").trim(), (HashFiltri("modcapozona") & "").trim())
                End If

                If (HashFiltri.ContainsKey("agente")) Then
                    SQLString_Elementi &= Aging_GeneraSQL_Filtro("AGENTE", (HashFiltri("agente") & "").trim(), (HashFiltri("modagente") & "").trim())
                End If

                If (HashFiltri.ContainsKey("associazione")) Then
                    SQLString_Elementi &= Aging_GeneraSQL_Filtro("ASSOCIAZIONE", (HashFiltri("associazione") & "").trim(), (HashFiltri("modassociazione") & "").trim())
                End If

                If (HashFiltri.ContainsKey("consorzio")) Then
                    SQLString_Elementi &= Aging_GeneraSQL_Filtro("CONSORZIO", (HashFiltri("consorzio") & "").trim(), (HashFiltri("modconsorzio") & "").trim())
                End If

                If (HashFiltri.ContainsKey("nazione")) Then
                    ' Nation has no mode key of its own, so "multi" is always passed.
                    SQLString_Elementi &= Aging_GeneraSQL_Filtro("NAZIONE", (HashFiltri("nazione") & "").trim(), "multi")
                End If

                If (HashFiltri.ContainsKey("locaest")) Then
                    ' Local means the company's own nation, foreign means any other, and EU and
                    ' non-EU further restrict foreign nations by the UE flag in an_nazioni.
                    Select Case (HashFiltri("locaest") & "").trim()
                        Case FunzioniAnagrafiche.LocaEst.Locale 'locale
                            SQLString_Elementi &= " AND NAZIONE=" & Login.NazioneAzienda
                        Case FunzioniAnagrafiche.LocaEst.Estero 'estero
                            SQLString_Elementi &= " AND NAZIONE<>" & Login.NazioneAzienda
                        Case FunzioniAnagrafiche.LocaEst.Cee 'cee
                            SQLString_Elementi &= " AND NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE CODICE<>" & Login.NazioneAzienda & " AND UE=1)"
                        Case FunzioniAnagrafiche.LocaEst.ExtraCee 'extracee
                            SQLString_Elementi &= " AND NAZIONE IN (SELECT CODICE FROM an_nazioni WHERE CODICE<>" & Login.NazioneAzienda & " AND UE=0)"
                    End Select
                End If

                ' This reuses the dt_scad adapter and table variables for the an_enti lookup. They
                ' are replaced again before the main query.
                OdbcDataAdapterScad = New OdbcDataAdapter(SQLString_Elementi, DBData)
                DT_Scad = New DataTable
                OdbcDataAdapterScad.Fill(DT_Scad)

                RowsIterator = DT_Scad.Rows.GetEnumerator()
                While RowsIterator.MoveNext
                    elementi &= (RowsIterator.Current("CODICE") & "").trim & ","
                End While

                ' Only the single trailing comma added by the loop is cut. For example "C1,C2,"
                ' becomes "C1,C2".
                If elementi.trim.EndsWith(",") Then elementi = elementi.trim.TrimEnd(",")

                ' If no holder matched, elementi is empty and the clause becomes IN (''). That
                ' selects only rows whose INTESTATARIO equals that empty string.
                SQLString_Scad &= " AND INTESTATARIO in ('" & elementi.Replace("'", "''").replace(",", "','") & "')"
            End If

            ' The ascending due-date order fixes the order in which amounts are added and in which
            ' currencies enter ListaValute.
            SQLString_Scad &= " ORDER BY  DATASCADENZA ASC "

            '*** 4. check data di scadenza
            OdbcDataAdapterScad = New OdbcDataAdapter(SQLString_Scad, DBData)
            DT_Scad = New DataTable
            OdbcDataAdapterScad.Fill(DT_Scad)

            ' Each row is checked against the buckets below and its residual is added to at most
            ' one of them.
            RowsIterator = DT_Scad.Rows.GetEnumerator()
            While RowsIterator.MoveNext
                ' With UtilizzaValutaAzienda set, every row is reported in the company currency.
                ' Otherwise each row keeps its own VALUTA.
                If UtilizzaValutaAzienda Then
                    CodValuta = Login.ValutaAzienda
                Else
                    CodValuta = (RowsIterator.Current("VALUTA") & "").trim
                End If

                ' A currency is recorded even for rows that are skipped later for a missing date
                ' or for falling past the last bucket.
                If Not (ListaValute.Contains(CodValuta)) Then
                    ListaValute.Add(CodValuta)
                End If

                ' The open amount is the original amount minus what has been paid and any
                ' allowance. For example 1000 - 400 - 0 = 600.
                ResiduoScad = RowsIterator.Current("IMPORTO") - RowsIterator.Current("TOTALEPAGATO") - RowsIterator.Current("IMPABBUONO")
                ' Foreign rows are converted by dividing by CAMBIO. For example, 600 at a CAMBIO
                ' of 1.2 gives 500 in company currency. A zero CAMBIO would throw and end the
                ' whole run through the Catch.
                If UtilizzaValutaAzienda AndAlso (RowsIterator.Current("VALUTA") & "").trim <> (Login.ValutaAzienda & "").trim Then ResiduoScad = ResiduoScad / RowsIterator.Current("CAMBIO")

                ' Rows with causale ANT have their sign flipped, so they reduce the holder's
                ' totals instead of adding to them.
                If (RowsIterator.Current("CAUSALE") & "").trim = "ANT" Then ResiduoScad *= -1

                ' Rows with a blank or invalid DATASCADENZA are left out of every bucket and every
                ' total.
                If (RowsIterator.Current("DATASCADENZA") & "").trim() <> "" AndAlso Utility.IsDate((RowsIterator.Current("DATASCADENZA") & "").trim) Then
                    dataScad = DateTime.ParseExact((RowsIterator.Current("DATASCADENZA") & "").trim, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo)
                    ' The day difference is taken from the current moment, so overdue items are
                    ' negative. Storing it in an Integer rounds the fraction. For example, a date
                    ' about 10.4 days in the past gives -10.
                    nrDays = dataScad.Subtract(DateTime.Now).TotalDays
                    quotaInseritaCorr = False

                    ' The outer loop exits as soon as the row is placed. In practice only i = 1
                    ' and i = 2 matter, because the inner loop at i = 2 already tries every
                    ' remaining bucket.
                    For i As Integer = 1 To HashScaglioniDef.Count
                        If Not quotaInseritaCorr Then
                            If i = 1 Then
                                ' The first bucket has no lower limit, so everything up to its
                                ' limit, including any overdue amount, lands here. With sc1 = 0, a
                                ' row at -10 days goes to sc1.
                                If nrDays <= HashScaglioniDef("sc" & i) Then
                                    'Inserisco quota di scad emessa             ************************************
                                    If HashResult.ContainsKey("sc" & i) Then
                                        ' The residual is added to the running amount for this
                                        ' holder and currency within the bucket.
                                        If DirectCast(HashResult("sc" & i), Hashtable).ContainsKey((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) Then
                                            DirectCast(HashResult("sc" & i), Hashtable).Item((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) += ResiduoScad
                                        Else
                                            DirectCast(HashResult("sc" & i), Hashtable).Add((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta, ResiduoScad)
                                        End If
                                        quotaInseritaCorr = True
                                    Else
                                        Dim hashRecord As New Hashtable
                                        hashRecord.Add((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta, ResiduoScad)

                                        HashResult.Add("sc" & i, hashRecord)
                                        quotaInseritaCorr = True
                                    End If

                                    'Gestione Piani di Rientro ********************
                                    If DirectCast(HashPianiRientro("sc" & i), Hashtable).ContainsKey((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) Then
                                        ' The payment-plan flag is ORed across all rows of this
                                        ' holder and currency in the bucket. One row with
                                        ' KPIANORIENTRO > 0 marks the whole entry.
                                        DirectCast(HashPianiRientro("sc" & i), Hashtable).Item((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) = (DirectCast(HashPianiRientro("sc" & i), Hashtable).Item((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) OrElse RowsIterator.Current("KPIANORIENTRO") > 0)
                                    Else
                                        DirectCast(HashPianiRientro("sc" & i), Hashtable).Add((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta, (RowsIterator.Current("KPIANORIENTRO") > 0))
                                    End If
                                    quotaInseritaCorr = True
                                    'Gestione Piani di Rientro ********************

                                    'somma i vari importi delle scadenze emesse (raggruppati anche x valuta)
                                    If quotaInseritaCorr Then
                                        ' HashTotaliEle holds the holder-and-currency total across
                                        ' all buckets. Rows past the last limit are not counted in
                                        ' it.
                                        If HashTotaliEle.ContainsKey((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) Then
                                            HashTotaliEle((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) += ResiduoScad
                                        Else
                                            HashTotaliEle.Add((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta, ResiduoScad)
                                        End If


                                        ' HashTotaliSc holds, per bucket, one total for each
                                        ' currency.
                                        If HashTotaliSc.ContainsKey("sc" & i) Then
                                            If DirectCast(HashTotaliSc("sc" & i), Dictionary(Of String, Decimal)).ContainsKey(CodValuta) Then
                                                DirectCast(HashTotaliSc("sc" & i), Dictionary(Of String, Decimal))(CodValuta) += ResiduoScad
                                            Else
                                                DirectCast(HashTotaliSc("sc" & i), Dictionary(Of String, Decimal)).Add(CodValuta, ResiduoScad)
                                            End If
                                        Else
                                            Dim hashRecord As New Dictionary(Of String, Decimal)
                                            hashRecord.Add(CodValuta, ResiduoScad)
                                            HashTotaliSc.Add("sc" & i, hashRecord)
                                        End If
                                    End If
                                End If

                            Else

                                ' Each later bucket covers the half-open range (previous limit,
                                ' own limit].
                                For j As Integer = i To HashScaglioniDef.Count
                                    If Not quotaInseritaCorr Then
                                        ' "sc" & j - 1 builds the previous bucket's key, because
                                        ' subtraction is evaluated before &. For example, with sc1
                                        ' = 0, sc2 = 30 and sc3 = 60, 45 days goes to sc3. A value
                                        ' of 90 days fits no bucket.
                                        If nrDays > HashScaglioniDef("sc" & j - 1) AndAlso nrDays <= HashScaglioniDef("sc" & j) Then 'confronto agg 170822
                                            'Inserisco quota di scad emessa             ************************************
                                            If HashResult.ContainsKey("sc" & j) Then
                                                If DirectCast(HashResult("sc" & j), Hashtable).ContainsKey((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) Then
                                                    DirectCast(HashResult("sc" & j), Hashtable).Item((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) += ResiduoScad
                                                Else
                                                    DirectCast(HashResult("sc" & j), Hashtable).Add((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta, ResiduoScad)
                                                End If
                                                quotaInseritaCorr = True
                                            Else
                                                Dim hashRecord As New Hashtable
                                                hashRecord.Add((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta, ResiduoScad)

                                                HashResult.Add("sc" & j, hashRecord)
                                                quotaInseritaCorr = True
                                            End If

                                            'Gestione Piani di Rientro ********************
                                            If HashPianiRientro.ContainsKey("sc" & j) Then
                                                If DirectCast(HashPianiRientro("sc" & j), Hashtable).ContainsKey((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) Then
                                                    DirectCast(HashPianiRientro("sc" & j), Hashtable).Item((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) = (DirectCast(HashPianiRientro("sc" & j), Hashtable).Item((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) OrElse RowsIterator.Current("KPIANORIENTRO") > 0)
                                                Else
                                                    DirectCast(HashPianiRientro("sc" & j), Hashtable).Add((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta, RowsIterator.Current("KPIANORIENTRO") > 0)
                                                End If
                                                quotaInseritaCorr = True
                                            Else
                                                Dim hashRecord As New Hashtable
                                                hashRecord.Add((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta, RowsIterator.Current("KPIANORIENTRO") > 0)

                                                HashPianiRientro.Add("sc" & j, hashRecord)
                                                quotaInseritaCorr = True
                                            End If
                                            'Gestione Piani di Rientro ********************

                                            'somma i vari importi delle scadenze emesse (raggruppati anche x valuta)
                                            If quotaInseritaCorr Then
                                                ' This mirrors the first-bucket totals: one amount
                                                ' per holder and currency, and one per bucket and
                                                ' currency.
                                                If HashTotaliEle.ContainsKey((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) Then
                                                    HashTotaliEle((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta) += ResiduoScad
                                                Else
                                                    HashTotaliEle.Add((RowsIterator.Current("INTESTATARIO") & "").trim & "-" & CodValuta, ResiduoScad)
                                                End If

                                                If HashTotaliSc.ContainsKey("sc" & j) Then
                                                    If DirectCast(HashTotaliSc("sc" & j), Dictionary(Of String, Decimal)).ContainsKey(CodValuta) Then
                                                        DirectCast(HashTotaliSc("sc" & j), Dictionary(Of String, Decimal))(CodValuta) += ResiduoScad
                                                    Else
                                                        DirectCast(HashTotaliSc("sc" & j), Dictionary(Of String, Decimal)).Add(CodValuta, ResiduoScad)
                                                    End If
                                                Else
                                                    Dim hashRecord As New Dictionary(Of String, Decimal)
                                                    hashRecord.Add(CodValuta, ResiduoScad)
                                                    HashTotaliSc.Add("sc" & j, hashRecord)
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' Once placed, the row tries no further buckets.
                                        Exit For
                                    End If
                                Next

                            End If
                        Else
                            ' The outer loop stops once the inner loop has placed the row.
                            Exit For
                        End If
                    Next
                End If
            End While

        Catch ex As Exception
            ' The exception is logged with the current user and not rethrown. The ByRef
            ' collections keep whatever partial contents they had.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

End Class
