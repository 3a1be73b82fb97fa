' Builds a simulated set of accrual and deferral balances per ledger account for a closing date,
' and walks the chains of linked payment deadlines of a document to find the deadlines at the end
' of each chain. The simulation runs two queries on vl_ratris: one for TIPO 0 rows whose
' competence ends by the date, and one for TIPO 1 rows whose competence starts after it. It posts
' each amount twice with opposite signs, once on the row's cost or revenue account and once on a
' default account taken from the caller's hashtable. Both methods filter by the company in Login
' and log exceptions through Utility.LogRecord instead of rethrowing them. The deadline walk is
' recursive and fills one list that is shared by reference across every call.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports System.Globalization
Imports System.Math
Imports System.Web
Imports Ionic.Zip

Partial Public Class FunzioniContabilita


    ''' <summary>
    ''' Returns account code mapped to a signed amount, where each posting adds the same absolute
    ''' value to one key and subtracts it from another, so the values over all keys sum to zero.
    ''' DataFine is an eight-digit yyyyMMdd integer. Any exception, including a bad date, a missing
    ''' account or a failed query, is logged and the caller gets Nothing instead of a partial
    ''' result.
    ''' </summary>
    Public Function CalcolaHashSimulazioneRatRis(ByRef DBData As OdbcConnection, ByVal DataInizio As Integer, ByVal DataFine As Integer, ByVal HashValoriDefConta As Hashtable) As Dictionary(Of String, Decimal)
        Try
            Dim FunzCoge As New FunzioniAnagraficheCoge(Login)
            Dim FunzioniPW As New FunzioniPegasoWeb(Login)
            Dim ContoDefRatRisAttivo As String = ""
            Dim ContoDefRatRisPassivo As String = ""
            Dim ContoDefRisAttivo As String = ""
            Dim ContoDefRisPassivo As String = ""

            ' Each default account is read only when its key exists and its text is not blank
            ' after trimming; otherwise the variable keeps its initial value.
            If HashValoriDefConta.ContainsKey("CONTODEFRATEOATT") AndAlso CStr(HashValoriDefConta("CONTODEFRATEOATT") & "").trim() <> "" Then ContoDefRatRisAttivo = CStr(HashValoriDefConta("CONTODEFRATEOATT") & "").Trim()
            If HashValoriDefConta.ContainsKey("CONTODEFRATEOPAS") AndAlso CStr(HashValoriDefConta("CONTODEFRATEOPAS") & "").trim() <> "" Then ContoDefRatRisPassivo = CStr(HashValoriDefConta("CONTODEFRATEOPAS") & "").Trim()
            If HashValoriDefConta.ContainsKey("CONTODEFRISCATT") AndAlso CStr(HashValoriDefConta("CONTODEFRISCATT") & "").Trim() <> "" Then ContoDefRisAttivo = CStr(HashValoriDefConta("CONTODEFRISCATT") & "").Trim()
            If HashValoriDefConta.ContainsKey("CONTODEFRISCPAS") AndAlso CStr(HashValoriDefConta("CONTODEFRISCPAS") & "").Trim() <> "" Then ContoDefRisPassivo = CStr(HashValoriDefConta("CONTODEFRISCPAS") & "").Trim()

            Dim Tolleranza As Integer = 0
            ' ParseExact throws on a DataFine that is not a valid yyyyMMdd value, which sends the
            ' method to the Catch and makes it return Nothing.
            Dim DataFinePrecDaVerificare = DateTime.ParseExact(DataFine, "yyyyMMdd", New DateTimeFormatInfo())
            ' Accumulator shared by both query loops, so an account that shows up in both gets the
            ' net of the two.
            Dim HashCalcolo As New Dictionary(Of String, Decimal)

            Dim IncidenzaTemp As Decimal = 0.0
            Dim Conto As String = ""
            ' Cache of account records keyed by trimmed account code, filled by the first loop and
            ' reused by the second, so each account is fetched from the database at most once per
            ' call.
            Dim HashConti As Dictionary(Of String, FunzioniAnagraficheCoge.Conto) = New Dictionary(Of String, FunzioniAnagraficheCoge.Conto)
            Dim DatiConto As FunzioniAnagraficheCoge.Conto = Nothing

            Dim Importo As Object = Nothing
            Dim Valore As Decimal = 0
            ' The DITTA placeholder is bound to Login.Azienda; rows with no company set are
            ' included for every company.
            Dim StrSql As String = "SELECT CONTO,VALUTA,SUM(IMPORTO) as IMPORTO from vl_ratris WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            StrSql += " AND TIPO=" & 0 ' Tipo Ratei Risconti
            StrSql += " AND AVANZCONTABILIZ<>" & 2
            ' Only TIPO 0 rows whose competence ends on or before DataFine are counted. Grouping
            ' by CONTO and VALUTA gives one summed amount per account and currency, so conversion
            ' and posting happen once per group and not once per row.
            StrSql += " AND DATAFINECOMP<=" & DataFine
            StrSql += " GROUP BY CONTO,VALUTA"

            Dim Command As New OdbcCommand(StrSql, DBData)
            Command.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Dim Data As New OdbcDataAdapter(Command)
            Dim Dt As New DataTable()
            Data.Fill(Dt)
            For Each myRow As DataRow In Dt.Rows
                ' Groups with a blank account are skipped, and so are groups whose sum is zero.
                If CStr(myRow("CONTO") & "").trim <> "" Then 'rateo già operato a conto economico
                    Valore = CDec(myRow("IMPORTO"))

                    If Valore <> 0 Then
                        ' On a cache miss the account is fetched and checked. A record with a
                        ' blank code aborts the whole calculation with an error naming the
                        ' account.
                        If Not HashConti.ContainsKey(CStr(myRow("CONTO") & "").trim()) Then
                            DatiConto = FunzCoge.RecuperaConto(DBData, CStr(myRow("CONTO") & "").trim(), False)

                            If (DatiConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & CStr(myRow("CONTO") & "").trim)
                            HashConti.Add(CStr(myRow("CONTO") & "").trim, DatiConto)
                        Else
                            DatiConto = HashConti(CStr(myRow("CONTO") & "").trim)
                        End If

                        ' Conversion runs only when the row's currency differs from the company
                        ' currency. Amounts already in that currency are posted as summed.
                        If Login.ValutaAzienda <> CStr(myRow("VALUTA") & "").trim Then
                            Utility.CambioValuta(DBData, Login.ValutaAzienda, CStr(myRow("VALUTA") & "").Trim, DataFine, 1, IncidenzaTemp)
                            ' Divides by the rate left in IncidenzaTemp and rounds to cents:
                            ' 100.00 at 1.1 gives 90.91. The rate is the one for DataFine, so
                            ' runs on different days give the same totals. A
                            ' zero rate makes the division throw, and the whole result becomes
                            ' Nothing.
                            Valore = Math.Round(Valore / IncidenzaTemp, 2, MidpointRounding.AwayFromZero)
                        End If
                        ' The stored sign is discarded by Math.Abs; the direction comes only from
                        ' the account section. Example: a revenue group of 100 gives the revenue
                        ' account -100 and the active default account +100. A cost group of 100
                        ' gives the cost account +100 and the passive default account -100.
                        ' Accounts in any other section are ignored.
                        If DatiConto.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                            If Not HashCalcolo.ContainsKey((DatiConto.Codice & "").Trim) Then
                                HashCalcolo.Add((DatiConto.Codice & "").Trim, -Math.Abs(Valore))
                            Else
                                HashCalcolo((DatiConto.Codice & "").Trim) -= Math.Abs(Valore)
                            End If
                            ' The default account is keyed by its trimmed code, so several revenue
                            ' accounts all add to this one entry.
                            If Not HashCalcolo.ContainsKey((ContoDefRatRisAttivo & "").Trim) Then
                                HashCalcolo.Add((ContoDefRatRisAttivo & "").Trim, Math.Abs(Valore))
                            Else
                                HashCalcolo((ContoDefRatRisAttivo & "").Trim) += Math.Abs(Valore)
                            End If
                        ElseIf DatiConto.SezConto = FunzioniAnagraficheCoge.SezConto.Costi Then
                            If Not HashCalcolo.ContainsKey((DatiConto.Codice & "").Trim) Then
                                HashCalcolo.Add((DatiConto.Codice & "").Trim, Math.Abs(Valore))
                            Else
                                HashCalcolo((DatiConto.Codice & "").Trim) += Math.Abs(Valore)
                            End If
                            If Not HashCalcolo.ContainsKey((ContoDefRatRisPassivo & "").Trim) Then
                                HashCalcolo.Add((ContoDefRatRisPassivo & "").Trim, -Math.Abs(Valore))
                            Else
                                HashCalcolo((ContoDefRatRisPassivo & "").Trim) -= Math.Abs(Valore)
                            End If
                        End If
                    End If
                End If
            Next

            ' The second query takes single rows, without grouping, for TIPO 1 entries whose
            ' competence starts after DataFine.
            StrSql = "SELECT * from vl_ratris WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            StrSql += " AND DATAINICOMP>" & DataFine
            StrSql += " AND TIPO=" & 1 ' Tipo Risconti 
            StrSql += " AND AVANZCONTABILIZ<>" & 2
            Command = New OdbcCommand(StrSql, DBData)
            Command.Parameters.AddWithValue("DITTA", Login.Azienda & "")
            Data = New OdbcDataAdapter(Command)
            Dt = New DataTable()
            Data.Fill(Dt)
            For Each myRow As DataRow In Dt.Rows
                If CStr(myRow("CONTO") & "").trim <> "" Then 'rateo già operato a conto economico
                    ' Only rows linked to a journal registration are used. The registration must
                    ' exist, or the calculation aborts with an error naming its key.
                    If myRow("KREGCONTFATT") > 0 Then
                        Dim Giornale As RecordGiornale
                        Giornale = RecuperaRecordGiornale(DBData, CInt(myRow("KREGCONTFATT")))
                        If Giornale.Chiave <= 0 Then Throw New Exception("er_RecuperaRecordGiornale_" & myRow("KREGCONTFATT"))

                        If Giornale.DataRegistrazione > DataFine Then
                            'annullo la scrittura non ha senso che si rimetta nella contabilizzazione del giornale ed il risconto arrivi in chiusura con incidenza negativa.
                            Continue For
                        End If

                        ' Each row is converted and rounded on its own, so converting several rows
                        ' in a foreign currency can give a different total than converting their
                        ' sum would.
                        Valore = CDec(myRow("IMPORTO"))

                        If Valore <> 0 Then
                            ' Here the record is cached before its code is checked, but a blank
                            ' code still aborts the whole calculation on the next line.
                            If Not HashConti.ContainsKey(CStr(myRow("CONTO") & "").trim()) Then HashConti.Add(CStr(myRow("CONTO") & "").trim(), FunzCoge.RecuperaConto(DBData, CStr(myRow("CONTO") & "").trim(), False))
                            DatiConto = HashConti(CStr(myRow("CONTO") & "").trim())

                            If (DatiConto.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaConto_" & CStr(myRow("CONTO") & "").trim)

                            If Login.ValutaAzienda <> CStr(myRow("VALUTA") & "").trim Then
                                Utility.CambioValuta(DBData, Login.ValutaAzienda, CStr(myRow("VALUTA") & "").Trim, DataFine, 1, IncidenzaTemp)
                                Valore = Math.Round(Valore / IncidenzaTemp, 2, MidpointRounding.AwayFromZero)
                            End If

                            ' Signs are the reverse of the first loop. A cost row of 50 gives the
                            ' cost account -50 and the active default account +50. A revenue row
                            ' of 50 gives the revenue account +50 and the passive default account
                            ' -50.
                            If DatiConto.SezConto = FunzioniAnagraficheCoge.SezConto.Costi Then
                                If Not HashCalcolo.ContainsKey((DatiConto.Codice & "").Trim) Then
                                    HashCalcolo.Add((DatiConto.Codice & "").Trim, -Math.Abs(Valore))
                                Else
                                    HashCalcolo((DatiConto.Codice & "").Trim) -= Math.Abs(Valore)
                                End If
                                If Not HashCalcolo.ContainsKey((ContoDefRisAttivo & "").Trim) Then
                                    HashCalcolo.Add((ContoDefRisAttivo & "").Trim, Math.Abs(Valore))
                                Else
                                    HashCalcolo((ContoDefRisAttivo & "").Trim) += Math.Abs(Valore)
                                End If
                            ElseIf DatiConto.SezConto = FunzioniAnagraficheCoge.SezConto.Ricavi Then
                                If Not HashCalcolo.ContainsKey((DatiConto.Codice & "").Trim) Then
                                    HashCalcolo.Add((DatiConto.Codice & "").Trim, Math.Abs(Valore))
                                Else
                                    HashCalcolo((DatiConto.Codice & "").Trim) += Math.Abs(Valore)
                                End If
                                If Not HashCalcolo.ContainsKey((ContoDefRisPassivo & "").Trim) Then
                                    HashCalcolo.Add((ContoDefRisPassivo & "").Trim, -Math.Abs(Valore))
                                Else
                                    HashCalcolo((ContoDefRisPassivo & "").Trim) -= Math.Abs(Valore)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Reached only when both loops finish; an empty dictionary means no row produced a
            ' non-zero amount.
            Return HashCalcolo
        Catch ex As Exception
            ' After logging, Nothing is returned, so callers must test for it before reading keys.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds to UltimeScadenze the key of each deadline at the end of its chain of links. A call
    ''' with ChiaveScadenza 0 starts from the deadlines of the document and type given. A positive
    ''' key follows that one deadline's links instead. The list is ByRef and passed on to every
    ''' recursive call, so all levels fill the same list. On error the list keeps whatever was added
    ''' before the failure.
    ''' </summary>
    Public Sub CalcolaUltimeScadenzeDocumento(ByRef DBData As OdbcConnection, ByVal ChiaveDocumento As Integer, Tipo As FunzioniScadenziari.TipoScadenziario, ByRef UltimeScadenze As List(Of Integer), Optional ChiaveScadenza As Integer = 0)
        Try
            'andare a recuperare la scadenza alla quale è legata ricorsivamente
            Dim KPianoRientro As Integer = 0
            Dim StrSql As String = ""
            Dim MyCmd As OdbcCommand = Nothing
            Dim Result As Object = Nothing

            ' A positive key first looks for a repayment plan that lists it. When one is found,
            ' the code below this branch runs with that plan's key.
            If ChiaveScadenza > 0 Then
                'se è un piano di rientro
                StrSql = "SELECT CHIAVE FROM dt_scad_pianor WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CONCAT(',', KSCAD, ',') LIKE '%," & ChiaveScadenza & ",%'"
                MyCmd = New OdbcCommand(StrSql, DBData)
                MyCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                Result = MyCmd.ExecuteScalar
                KPianoRientro = 0
                ' With no row or a NULL value, the key stays 0. Only the first row returned is
                ' used, both here and in the lookups below.
                If Result IsNot DBNull.Value AndAlso Integer.TryParse(CStr(Result), 0) Then KPianoRientro = Integer.Parse(Result)

                ' Without a plan, the chain is followed first through a deadline that recalls this
                ' one (KSCADRICHIAMATA), then through one linked to it (KSCADCOLL).
                If KPianoRientro = 0 Then
                    'cerco se la scadenza sia stata chiuso tramite una scadenza
                    StrSql = "SELECT CHIAVE FROM dt_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KSCADRICHIAMATA = " & ChiaveScadenza
                    MyCmd = New OdbcCommand(StrSql, DBData)
                    MyCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                    Result = MyCmd.ExecuteScalar
                    Dim KScadArrivo As Integer = 0
                    If Result IsNot DBNull.Value AndAlso Integer.TryParse(CStr(Result), 0) Then KScadArrivo = Integer.Parse(Result)

                    ' ora recupero la scadenza di partenza collegata
                    If KScadArrivo = 0 Then
                        StrSql = "SELECT CHIAVE FROM dt_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KSCADCOLL = " & ChiaveScadenza
                        MyCmd = New OdbcCommand(StrSql, DBData)
                        MyCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                        Result = MyCmd.ExecuteScalar
                        Dim KScadPartenza As Integer = 0
                        If Result IsNot DBNull.Value AndAlso Integer.TryParse(CStr(Result), 0) Then KScadPartenza = Integer.Parse(Result)

                        ' A deadline that nothing recalls and nothing links to ends the chain, so
                        ' its own key is recorded.
                        If KScadPartenza = 0 Then 'non basta più che non trovo pianori non può esserci nulla
                            UltimeScadenze.Add(ChiaveScadenza)
                            Return
                        Else
                            ' Recursion continues from the linked deadline with document key 0, so
                            ' the final document query in that call looks only for rows with
                            ' CHIAVEFATTURA 0.
                            CalcolaUltimeScadenzeDocumento(DBData, 0, Tipo, UltimeScadenze, KScadPartenza)
                        End If
                    Else
                        ' Once a recalling deadline is found, a deadline linked to it is
                        ' preferred. If there is none, the walk continues from the recalling
                        ' deadline itself.
                        StrSql = "SELECT CHIAVE FROM dt_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND KSCADCOLL = " & KScadArrivo
                        MyCmd = New OdbcCommand(StrSql, DBData)
                        MyCmd.Parameters.AddWithValue("DITTA", Login.Azienda & "")
                        Result = MyCmd.ExecuteScalar

                        Dim KScadPartenza As Integer = 0
                        If Result IsNot DBNull.Value AndAlso Integer.TryParse(CStr(Result), 0) Then KScadPartenza = Integer.Parse(Result)

                        If KScadPartenza = 0 Then
                            'non basta più che non trovo pianori non può esserci nulla
                            CalcolaUltimeScadenzeDocumento(DBData, 0, Tipo, UltimeScadenze, KScadArrivo)
                        Else
                            CalcolaUltimeScadenzeDocumento(DBData, 0, Tipo, UltimeScadenze, KScadPartenza)
                        End If
                    End If

                    ' Returns here, skipping the document scan and the deduplication below, which
                    ' happen only in a call that reaches them.
                    Exit Sub
                End If
            End If

            ' With KPianoRientro 0 this lists the document's deadlines that belong to no plan.
            ' With a plan key it lists that plan's deadlines for the given document key.
            StrSql = "SELECT CHIAVE FROM dt_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '') AND TIPOSCADENZIARIO = " & CInt(Tipo) & " AND CHIAVEFATTURA = " & ChiaveDocumento & " AND KPIANORIENTRO = " & KPianoRientro
            Dim DtTmp As IEnumerator(Of DataRow) = Utility.GetIEnumerator(DBData, StrSql, Nothing)
            If DtTmp Is Nothing Then Throw New Exception("er_GetIEnumerator " & StrSql)
            While DtTmp.MoveNext()
                ' Each deadline found is walked as its own chain, adding every end deadline to the
                ' same list.
                CalcolaUltimeScadenzeDocumento(DBData, ChiaveDocumento, Tipo, UltimeScadenze, CInt(DtTmp.Current("CHIAVE")))
            End While

            ' Chains can end on the same deadline, so duplicates are removed. The ByRef parameter
            ' is replaced with a new list, which the caller then sees.
            UltimeScadenze = UltimeScadenze.Distinct.ToList()
        Catch ex As Exception
            ' Errors are only logged, so the caller cannot tell a failed walk from one that found
            ' fewer deadlines.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


End Class
