' Produces two results for the Report class: a SQL condition fragment built from a field name, a
' value list and a mode, and a nested set of totals for the journal lines in a date range. The
' totals method fetches the lines through FunzioniContabilita. For each line it looks up the
' header record, the tax-treatment entry and both registers, caching headers and registers in
' local hashtables for one call only. It then adds the line's taxable amount, tax and a derived
' tax share into HashRisultati: under "A" for purchase registers, or under "V" for "Vendita" and
' "Corrispettivi" registers. Within each side the totals nest by rate, then percentage, then code,
' and end in a three-element list. Both methods log any exception with Utility.LogRecord and
' report failure through their return value instead of rethrowing.
Imports System.Web
Imports System.Data.Odbc
Imports Siberix.ReportWriter
Imports TelnoVan.TelnoVan


Partial Public Class Report

    ''' <summary>
    ''' Returns a condition fragment that the caller appends to an existing WHERE clause. "uguale"
    ''' compares NomeCampo with one quoted value. "multi" and "escludi" turn a comma-separated
    ''' Valore into an IN or NOT IN list, "aggiungi" builds the same list behind a leading OR, and
    ''' any other mode gives an empty string. NomeCampo is inserted without quoting, so it must
    ''' already be a valid column expression. No return type is declared, so callers receive an
    ''' Object holding the string.
    ''' </summary>
    Public Function Aging_GeneraSQL_Filtro(ByVal NomeCampo As String, ByVal Valore As String, ByVal Modalita As String)
        Try

            ' Doubling single quotes keeps a value such as O'Neil inside its SQL literal. The
            ' Nothing check lets "uguale" run with a missing value, which then concatenates into
            ' an empty literal ''.
            If Not Valore Is Nothing Then
                Valore = Valore.Replace("'", "''")
            End If

            Select Case Modalita
                Case "uguale"
                    Return " AND (" & NomeCampo & "='" & Valore & "' ) "
                ' Example: NomeCampo CLI and Valore "a,b'c" become "a,b''c" after the quote step,
                ' then " AND (CLI IN ('a','b''c') ) ". Spaces next to commas are kept, so "a, b"
                ' produces the literal ' b' with a leading space.
                Case "multi"
                    Return " AND (" & NomeCampo & " IN ('" & Valore.Replace(",", "','") & "') ) "
                Case "escludi"
                    Return " AND (" & NomeCampo & " NOT IN ('" & Valore.Replace(",", "','") & "') ) "
                ' Unlike the other modes this one starts with OR, so it widens the result instead
                ' of narrowing it. How it combines with the rest depends on the parentheses in the
                ' surrounding SQL.
                Case "aggiungi"
                    Return "  OR (" & NomeCampo & " IN ('" & Valore.Replace(",", "','") & "') )"

                Case Else
                    Return ""
            End Select

        Catch ex As Exception
            ' A Nothing Valore with a list mode fails on Replace and ends up here. The error is
            ' logged for the current user and an empty fragment is returned, so the caller's query
            ' runs without this filter.
            Utility.LogRecord(ex, Login.Utente)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reads the journal lines in the HashFiltri date range and adds their amounts into
    ''' HashRisultati, which belongs to the caller and may already hold totals. HashAssogiva must
    ''' map every trimmed CodIva found on the lines. Returns True on success, including when no line
    ''' is found. On any exception it logs and returns False, and HashRisultati may then keep the
    ''' amounts of lines processed before the failure. DBData and DBDataTran go to every lookup, so
    ''' all reads share the caller's connection and transaction.
    ''' </summary>
    Public Function DichIva_CostruisciHashRisultati(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashRisultati As Hashtable, ByVal HashFiltri As Hashtable, ByRef HashAssogiva As SortedList, FunzioniContabilita As FunzioniContabilita, FunzioniAnagrafiche As FunzioniAnagrafiche) As Boolean
        Try

            ' Hash_Acquisti and Hash_Vendite point at the "A" or "V" side of HashRisultati for the
            ' line being processed and are reassigned on every line.
            Dim Hash_Acquisti As SortedList = Nothing
            Dim Hash_Vendite As SortedList = Nothing
            ' Caches register entries by trimmed code for this call only. Line registers and
            ' header registers share this cache, so a code used in both roles is fetched once.
            Dim HashRegistri As New Hashtable
            ' Caches header journal records by KregTestata, so several lines of the same header
            ' cause a single RecuperaRecordGiornale call.
            Dim HashTestate As New Hashtable
            ' Holds the header record of the current line, either freshly fetched or taken from
            ' HashTestate.
            Dim RecordGiornale As New FunzioniContabilita.RecordGiornale
            Dim Assogiva As New FunzioniAnagrafiche.AssoggettamentoFiscale
            Dim RegIva As New FunzioniAnagrafiche.RegistroIVA
            Dim RegIvaTestata As New FunzioniAnagrafiche.RegistroIVA
            ' Leaf list of one code: index 0 taxable amount, index 1 tax, index 2 the derived
            ' share computed as ImportoIndetr.
            Dim ArrayImportiLine As ArrayList = Nothing
            Dim ImportoIndetr As Decimal = 0
            ' Hashaliquota is the percentage map under one rate, Hashperind the code map under one
            ' percentage, and Hashiva_line a new code map built when a percentage is first seen.
            Dim Hashaliquota As SortedList = Nothing
            Dim Hashperind As SortedList = Nothing
            Dim Hashiva_line As SortedList = Nothing

            ' The "I" argument, the two dates and "DATACOMPETENZA" are passed as they stand. The
            ' dates are read from HashFiltri by the keys "datada" and "dataa", and a missing key
            ' passes Nothing.
            Dim RecordGiornaleArray As ArrayList = FunzioniContabilita.RecuperaListaRecordDaInfo(DBData, DBDataTran, "I", HashFiltri("datada"), HashFiltri("dataa"), "", "", "", "0", 0, "DATACOMPETENZA")
            ' A Nothing or empty list skips all work, and the method still returns True with
            ' HashRisultati unchanged.
            If Not RecordGiornaleArray Is Nothing Then
                If RecordGiornaleArray.Count > 0 Then
                    ' recupero dati

                    For Each RecordGiornale_line As FunzioniContabilita.RecordGiornale In RecordGiornaleArray

                        If Not HashTestate.ContainsKey(RecordGiornale_line.KregTestata) Then
                            ' Fetched only the first time a header key appears; later lines of the
                            ' same header reuse the cached record below.
                            RecordGiornale = FunzioniContabilita.RecuperaRecordGiornale(DBData, DBDataTran, RecordGiornale_line.KregTestata)
                            ' A Chiave of zero or less counts as not found. The thrown message
                            ' carries the header key and is handled by the catch at the end.
                            If RecordGiornale.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRecordGiornale_" & RecordGiornale_line.KregTestata)
                            Else
                                ' Only headers that pass the Chiave check are stored in the cache.
                                HashTestate.Add(RecordGiornale_line.KregTestata, RecordGiornale)
                            End If
                        Else
                            RecordGiornale = HashTestate.Item(RecordGiornale_line.KregTestata)
                        End If

                        ' CodIva is turned into an empty string before trimming because SortedList
                        ' rejects a Nothing key. A code that is absent from HashAssogiva makes
                        ' Item return Nothing. Then either the check below throws or reading
                        ' Codice fails, and the method returns False.
                        Assogiva = HashAssogiva.Item(If(RecordGiornale_line.CodIva, "").Trim)
                        If If(Assogiva.Codice, "").Trim = "" Then
                            Throw New Exception("er_RecuperaAssoggettamentoFiscale_" & If(RecordGiornale_line.CodIva, "").Trim)
                        End If

                        'recupero registro iva linea
                        If Not HashRegistri.ContainsKey(If(RecordGiornale_line.CodRegIva, "").Trim) Then
                            ' recupero dati registro iva
                            RegIva = FunzioniAnagrafiche.RecuperaRegistroIVA(DBData, DBDataTran, If(RecordGiornale_line.CodRegIva, "").Trim)
                            ' Both registers are resolved and checked before the EscludiDaLiq
                            ' test. So a line that will be left out of the totals still fails the
                            ' whole call if its register code is unknown.
                            If If(RegIva.Codice, "").Trim = "" Then
                                Throw New Exception("er_RecuperaRegistroIVA_" & If(RecordGiornale_line.CodRegIva, "").Trim)
                            Else
                                ' The cache key is the returned register's own trimmed code. Later
                                ' lines find it only when that code equals their requested
                                ' CodRegIva after trimming.
                                HashRegistri.Add(If(RegIva.Codice, "").Trim, RegIva)
                            End If
                        Else
                            ' Cache hit: no database access for this register.
                            RegIva = HashRegistri.Item(If(RecordGiornale_line.CodRegIva, "").Trim)
                        End If

                        'recupero registro iva testata
                        If Not HashRegistri.ContainsKey(If(RecordGiornale.CodRegIva, "").Trim) Then
                            ' recupero dati registro iva
                            RegIvaTestata = FunzioniAnagrafiche.RecuperaRegistroIVA(DBData, DBDataTran, If(RecordGiornale.CodRegIva, "").Trim)
                            ' The header register, not the line register, decides below how
                            ' ImportoIndetr is derived.
                            If If(RegIvaTestata.Codice, "").Trim = "" Then
                                Throw New Exception("er_RecuperaRegistroIVA_" & If(RecordGiornale.CodRegIva, "").Trim)
                            Else
                                HashRegistri.Add(If(RegIvaTestata.Codice, "").Trim, RegIvaTestata)
                            End If
                        Else
                            ' The header register can be the same entry as the line register when
                            ' both codes match.
                            RegIvaTestata = HashRegistri.Item(If(RecordGiornale.CodRegIva, "").Trim)
                        End If

                        'solo se record è rilevante ai fini iva
                        If Not Assogiva.EscludiDaLiq Then

                            ' The line's own register type chooses the side: "Acquisto" goes under
                            ' key "A", and "Vendita" and "Corrispettivi" go under "V". Any other
                            ' type is left out of the totals without an error.
                            Select Case If(RegIva.TipoRegistro, "").Trim
                                Case "Acquisto"
                                    ' Reuses the side already in HashRisultati, so amounts add to
                                    ' totals from earlier lines or from the caller.
                                    If HashRisultati.ContainsKey("A") Then
                                        Hash_Acquisti = HashRisultati.Item("A")
                                    Else
                                        Hash_Acquisti = New SortedList
                                    End If
                                    ' The tree is walked level by level: Assogiva.Aliquota, then
                                    ' Assogiva.PercIndetr, then the trimmed Assogiva.Codice. An
                                    ' existing leaf is updated in place. A missing level is
                                    ' created in the Else branches below with a new three-element
                                    ' leaf.
                                    If Hash_Acquisti.ContainsKey(Assogiva.Aliquota) Then
                                        Hashaliquota = Hash_Acquisti.Item(Assogiva.Aliquota)
                                        If Hashaliquota.ContainsKey(Assogiva.PercIndetr) Then
                                            Hashperind = Hashaliquota.Item(Assogiva.PercIndetr)
                                            If Hashperind.ContainsKey(If(Assogiva.Codice, "").Trim) Then
                                                ImportoIndetr = 0
                                                ArrayImportiLine = Hashperind.Item(If(Assogiva.Codice, "").Trim)
                                                ' On the purchase side a Negativo line subtracts and
                                                ' a Positivo line adds. Zero amounts are skipped
                                                ' because adding them would change nothing.
                                                If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                    If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                        ' ArrayList elements are Objects, so += adds through
                                                        ' late binding and stores the sum back into the same
                                                        ' slot.
                                                        ArrayImportiLine(0) += (RecordGiornale_line.ImponibileMovValAz * (-1))
                                                    End If
                                                    If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                        ArrayImportiLine(1) += (RecordGiornale_line.ImpostaMovValAz * (-1))
                                                    End If
                                                ElseIf RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                    If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                        ArrayImportiLine(0) += RecordGiornale_line.ImponibileMovValAz
                                                    End If
                                                    If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                        ArrayImportiLine(1) += RecordGiornale_line.ImpostaMovValAz
                                                    End If
                                                End If
                                                ' Share rule: if the header register is a sale or
                                                ' receipt register, the full tax is taken. Otherwise
                                                ' a positive line PercIndetr keeps only the part of
                                                ' the tax it does not cover, rounded to cents with
                                                ' halves away from zero. Example: tax 220 and
                                                ' PercIndetr 40 give 220 - 220*40/100 = 132. A zero
                                                ' or negative percentage takes the full tax.
                                                If If(RegIvaTestata.TipoRegistro, "").Trim = "Vendita" Or If(RegIvaTestata.TipoRegistro, "").Trim = "Corrispettivi" Then
                                                    ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                Else
                                                    ' The percentage used here comes from the line.
                                                    ' Assogiva.PercIndetr only selects the grouping key,
                                                    ' so the two can differ.
                                                    If RecordGiornale_line.PercIndetr > 0 Then
                                                        ImportoIndetr = Math.Round(RecordGiornale_line.ImpostaMovValAz - (RecordGiornale_line.ImpostaMovValAz * RecordGiornale_line.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                                    Else
                                                        ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                    End If
                                                End If
                                                ' The share follows the sign of the line, except
                                                ' that any sign other than Negativo adds.
                                                If Not ImportoIndetr = 0 Then
                                                    If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                        ArrayImportiLine(2) += (ImportoIndetr * (-1))
                                                    Else
                                                        ArrayImportiLine(2) += ImportoIndetr
                                                    End If
                                                End If
                                            Else
                                                ' First line for this code under an existing rate
                                                ' and percentage: a new leaf is built and attached
                                                ' below.
                                                ArrayImportiLine = New ArrayList
                                                ImportoIndetr = 0
                                                If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                    If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                        ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz * (-1))
                                                    Else
                                                        ' Zero is stored rather than skipped so that the new
                                                        ' leaf has slots at indexes 0 and 1 for later +=
                                                        ' updates.
                                                        ArrayImportiLine.Add(0)
                                                    End If
                                                    If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                        ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz * (-1))
                                                    Else
                                                        ArrayImportiLine.Add(0)
                                                    End If
                                                ElseIf RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                    If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                        ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz)
                                                    Else
                                                        ArrayImportiLine.Add(0)
                                                    End If
                                                    If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                        ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz)
                                                    Else
                                                        ArrayImportiLine.Add(0)
                                                    End If
                                                End If
                                                ' Same derivation as in the update branch. The rule
                                                ' is repeated in every branch of both sides, so a
                                                ' change to it must be made in each copy.
                                                If If(RegIvaTestata.TipoRegistro, "").Trim = "Vendita" Or If(RegIvaTestata.TipoRegistro, "").Trim = "Corrispettivi" Then
                                                    ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                Else
                                                    If RecordGiornale_line.PercIndetr > 0 Then
                                                        ImportoIndetr = Math.Round(RecordGiornale_line.ImpostaMovValAz - (RecordGiornale_line.ImpostaMovValAz * RecordGiornale_line.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                                    Else
                                                        ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                    End If
                                                End If
                                                If Not ImportoIndetr = 0 Then
                                                    If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                        ArrayImportiLine.Add(ImportoIndetr * (-1))
                                                    Else
                                                        ArrayImportiLine.Add(ImportoIndetr)
                                                    End If
                                                Else
                                                    ' A zero share still fills the third slot, so index
                                                    ' 2 exists for later additions.
                                                    ArrayImportiLine.Add(0)
                                                End If
                                                ' Hashperind is the map already stored in the tree,
                                                ' so this Add updates HashRisultati directly.
                                                Hashperind.Add(If(Assogiva.Codice, "").Trim, ArrayImportiLine)
                                            End If
                                        Else
                                            ' New percentage under an existing rate: a leaf and a
                                            ' one-entry code map are built before being attached.
                                            ArrayImportiLine = New ArrayList
                                            ImportoIndetr = 0
                                            If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                    ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz * (-1))
                                                Else
                                                    ArrayImportiLine.Add(0)
                                                End If
                                                If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                    ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz * (-1))
                                                Else
                                                    ArrayImportiLine.Add(0)
                                                End If
                                            ElseIf RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                    ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz)
                                                Else
                                                    ArrayImportiLine.Add(0)
                                                End If
                                                If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                    ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz)
                                                Else
                                                    ArrayImportiLine.Add(0)
                                                End If
                                            End If
                                            If If(RegIvaTestata.TipoRegistro, "").Trim = "Vendita" Or If(RegIvaTestata.TipoRegistro, "").Trim = "Corrispettivi" Then
                                                ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                            Else
                                                If RecordGiornale_line.PercIndetr > 0 Then
                                                    ImportoIndetr = Math.Round(RecordGiornale_line.ImpostaMovValAz - (RecordGiornale_line.ImpostaMovValAz * RecordGiornale_line.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                                Else
                                                    ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                End If
                                            End If
                                            If Not ImportoIndetr = 0 Then
                                                If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                    ArrayImportiLine.Add(ImportoIndetr * (-1))
                                                Else
                                                    ArrayImportiLine.Add(ImportoIndetr)
                                                End If
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                            Hashiva_line = New SortedList
                                            Hashiva_line.Add(If(Assogiva.Codice, "").Trim, ArrayImportiLine)
                                            ' Hashaliquota is already stored in Hash_Acquisti, so
                                            ' the new branch becomes visible in the results at
                                            ' once.
                                            Hashaliquota.Add(Assogiva.PercIndetr, Hashiva_line)
                                        End If
                                    Else
                                        ' New rate: all three levels are created here and attached
                                        ' to Hash_Acquisti.
                                        ArrayImportiLine = New ArrayList
                                        ImportoIndetr = 0
                                        If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                            If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz * (-1))
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                            If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz * (-1))
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                        ElseIf RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                            If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz)
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                            If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz)
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                        End If
                                        If If(RegIvaTestata.TipoRegistro, "").Trim = "Vendita" Or If(RegIvaTestata.TipoRegistro, "").Trim = "Corrispettivi" Then
                                            ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                        Else
                                            If RecordGiornale_line.PercIndetr > 0 Then
                                                ImportoIndetr = Math.Round(RecordGiornale_line.ImpostaMovValAz - (RecordGiornale_line.ImpostaMovValAz * RecordGiornale_line.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                            Else
                                                ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                            End If
                                        End If
                                        If Not ImportoIndetr = 0 Then
                                            If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                ArrayImportiLine.Add(ImportoIndetr * (-1))
                                            Else
                                                ArrayImportiLine.Add(ImportoIndetr)
                                            End If
                                        Else
                                            ArrayImportiLine.Add(0)
                                        End If
                                        Hashiva_line = New SortedList
                                        Hashiva_line.Add(If(Assogiva.Codice, "").Trim, ArrayImportiLine)
                                        Hashaliquota = New SortedList
                                        Hashaliquota.Add(Assogiva.PercIndetr, Hashiva_line)
                                        Hash_Acquisti.Add(Assogiva.Aliquota, Hashaliquota)
                                    End If
                                    ' Hash_Acquisti is stored only the first time. On later lines
                                    ' it is the same object already in HashRisultati, and every
                                    ' change above has reached it by reference.
                                    If Not HashRisultati.ContainsKey("A") Then
                                        HashRisultati.Add("A", Hash_Acquisti)
                                    End If
                                ' The sales side mirrors the sign rule: a Positivo line subtracts
                                ' and a Negativo line adds, for the taxable amount, the tax and
                                ' the share alike.
                                Case "Vendita", "Corrispettivi"
                                    If HashRisultati.ContainsKey("V") Then
                                        Hash_Vendite = HashRisultati.Item("V")
                                    Else
                                        Hash_Vendite = New SortedList
                                    End If
                                    ' Same three-level walk as on the purchase side, applied to
                                    ' Hash_Vendite.
                                    If Hash_Vendite.ContainsKey(Assogiva.Aliquota) Then
                                        Hashaliquota = Hash_Vendite.Item(Assogiva.Aliquota)
                                        If Hashaliquota.ContainsKey(Assogiva.PercIndetr) Then
                                            Hashperind = Hashaliquota.Item(Assogiva.PercIndetr)
                                            If Hashperind.ContainsKey(If(Assogiva.Codice, "").Trim) Then
                                                ImportoIndetr = 0
                                                ArrayImportiLine = Hashperind.Item(If(Assogiva.Codice, "").Trim)
                                                If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                    If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                        ArrayImportiLine(0) += (RecordGiornale_line.ImponibileMovValAz * (-1))
                                                    End If
                                                    If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                        ArrayImportiLine(1) += (RecordGiornale_line.ImpostaMovValAz * (-1))
                                                    End If
                                                ElseIf RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                    If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                        ArrayImportiLine(0) += RecordGiornale_line.ImponibileMovValAz
                                                    End If
                                                    If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                        ArrayImportiLine(1) += RecordGiornale_line.ImpostaMovValAz
                                                    End If
                                                End If
                                                ' On the sales side only an "Acquisto" header
                                                ' register takes the full tax. Any other header type
                                                ' applies the line's PercIndetr as in the purchase
                                                ' branches.
                                                If If(RegIvaTestata.TipoRegistro, "").Trim = "Acquisto" Then
                                                    ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                Else
                                                    If RecordGiornale_line.PercIndetr > 0 Then
                                                        ImportoIndetr = Math.Round(RecordGiornale_line.ImpostaMovValAz - (RecordGiornale_line.ImpostaMovValAz * RecordGiornale_line.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                                    Else
                                                        ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                    End If
                                                End If
                                                If Not ImportoIndetr = 0 Then
                                                    ' Any sign other than Positivo adds the share here.
                                                    If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                        ArrayImportiLine(2) += (ImportoIndetr * (-1))
                                                    Else
                                                        ArrayImportiLine(2) += ImportoIndetr
                                                    End If
                                                End If
                                            Else
                                                ' New code leaf under an existing rate and
                                                ' percentage, with the same three-slot layout as on
                                                ' the purchase side.
                                                ArrayImportiLine = New ArrayList
                                                ImportoIndetr = 0
                                                If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                    If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                        ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz * (-1))
                                                    Else
                                                        ArrayImportiLine.Add(0)
                                                    End If
                                                    If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                        ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz * (-1))
                                                    Else
                                                        ArrayImportiLine.Add(0)
                                                    End If
                                                ElseIf RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                    If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                        ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz)
                                                    Else
                                                        ArrayImportiLine.Add(0)
                                                    End If
                                                    If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                        ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz)
                                                    Else
                                                        ArrayImportiLine.Add(0)
                                                    End If
                                                End If
                                                If If(RegIvaTestata.TipoRegistro, "").Trim = "Acquisto" Then
                                                    ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                Else
                                                    If RecordGiornale_line.PercIndetr > 0 Then
                                                        ImportoIndetr = Math.Round(RecordGiornale_line.ImpostaMovValAz - (RecordGiornale_line.ImpostaMovValAz * RecordGiornale_line.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                                    Else
                                                        ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                    End If
                                                End If
                                                If Not ImportoIndetr = 0 Then
                                                    If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                        ArrayImportiLine.Add(ImportoIndetr * (-1))
                                                    Else
                                                        ArrayImportiLine.Add(ImportoIndetr)
                                                    End If
                                                Else
                                                    ArrayImportiLine.Add(0)
                                                End If
                                                Hashperind.Add(If(Assogiva.Codice, "").Trim, ArrayImportiLine)
                                            End If
                                        Else
                                            ' New percentage under an existing rate on the sales
                                            ' side.
                                            ArrayImportiLine = New ArrayList
                                            ImportoIndetr = 0
                                            If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                    ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz * (-1))
                                                Else
                                                    ArrayImportiLine.Add(0)
                                                End If
                                                If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                    ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz * (-1))
                                                Else
                                                    ArrayImportiLine.Add(0)
                                                End If
                                            ElseIf RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                                If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                    ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz)
                                                Else
                                                    ArrayImportiLine.Add(0)
                                                End If
                                                If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                    ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz)
                                                Else
                                                    ArrayImportiLine.Add(0)
                                                End If
                                            End If
                                            If If(RegIvaTestata.TipoRegistro, "").Trim = "Acquisto" Then
                                                ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                            Else
                                                If RecordGiornale_line.PercIndetr > 0 Then
                                                    ImportoIndetr = Math.Round(RecordGiornale_line.ImpostaMovValAz - (RecordGiornale_line.ImpostaMovValAz * RecordGiornale_line.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                                Else
                                                    ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                                End If
                                            End If
                                            If Not ImportoIndetr = 0 Then
                                                If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                    ArrayImportiLine.Add(ImportoIndetr * (-1))
                                                Else
                                                    ArrayImportiLine.Add(ImportoIndetr)
                                                End If
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                            Hashiva_line = New SortedList
                                            Hashiva_line.Add(If(Assogiva.Codice, "").Trim, ArrayImportiLine)
                                            Hashaliquota.Add(Assogiva.PercIndetr, Hashiva_line)
                                        End If
                                    Else
                                        ' New rate on the sales side: all levels are created and
                                        ' attached to Hash_Vendite.
                                        ArrayImportiLine = New ArrayList
                                        ImportoIndetr = 0
                                        If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                            If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz * (-1))
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                            If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz * (-1))
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                        ElseIf RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Negativo Then
                                            If Not RecordGiornale_line.ImponibileMovValAz = 0 Then
                                                ArrayImportiLine.Add(RecordGiornale_line.ImponibileMovValAz)
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                            If Not RecordGiornale_line.ImpostaMovValAz = 0 Then
                                                ArrayImportiLine.Add(RecordGiornale_line.ImpostaMovValAz)
                                            Else
                                                ArrayImportiLine.Add(0)
                                            End If
                                        End If
                                        If If(RegIvaTestata.TipoRegistro, "").Trim = "Acquisto" Then
                                            ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                        Else
                                            If RecordGiornale_line.PercIndetr > 0 Then
                                                ImportoIndetr = Math.Round(RecordGiornale_line.ImpostaMovValAz - (RecordGiornale_line.ImpostaMovValAz * RecordGiornale_line.PercIndetr) / 100, 2, MidpointRounding.AwayFromZero)
                                            Else
                                                ImportoIndetr = RecordGiornale_line.ImpostaMovValAz
                                            End If
                                        End If
                                        If Not ImportoIndetr = 0 Then
                                            If RecordGiornale_line.SegnoRecord = FunzioniContabilita.SegnoRecord.Positivo Then
                                                ArrayImportiLine.Add(ImportoIndetr * (-1))
                                            Else
                                                ArrayImportiLine.Add(ImportoIndetr)
                                            End If
                                        Else
                                            ArrayImportiLine.Add(0)
                                        End If
                                        Hashiva_line = New SortedList
                                        Hashiva_line.Add(If(Assogiva.Codice, "").Trim, ArrayImportiLine)
                                        Hashaliquota = New SortedList
                                        Hashaliquota.Add(Assogiva.PercIndetr, Hashiva_line)
                                        Hash_Vendite.Add(Assogiva.Aliquota, Hashaliquota)
                                    End If
                                    ' As on the purchase side, Hash_Vendite is stored under "V"
                                    ' only once and then changes by reference.
                                    If Not HashRisultati.ContainsKey("V") Then
                                        HashRisultati.Add("V", Hash_Vendite)
                                    End If
                            End Select
                        End If
                    Next
                End If
            End If

            ' Also reached when no line was found or every line was excluded by EscludiDaLiq or by
            ' its register type.
            Return True
        Catch ex As Exception
            ' The thrown messages start with er_ followed by the failing key, and that text
            ' reaches LogRecord here. The caller sees only False.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function


End Class
