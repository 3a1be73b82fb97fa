' Reads expense-budget rows from dt_budget_spese for one year and turns them into lists of
' BudgetSpesa values. It can return the revisions before a new one, the latest revision of each
' account/cost-centre/cost-item/supplier combination, or the single highest revision of the year.
' Apart from RecuperaListaBudgetPrecedenti, each entry point has three overloads: one opens and
' closes its own connection from Login.DBAziendaString, one takes an open connection, and one also
' takes an optional transaction and does the work. Each query built here keeps only rows whose
' DITTA is null, empty or Login.Azienda and whose STATO is null or empty. Failures are logged
' through Utility.LogRecord and returned to callers as Nothing, 0 or -1.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports System.Math

Partial Public Class FunzioniAnagraficheCoge

    ''' <summary>
    ''' Returns the rows with the same year, valorization type and exact
    ''' account/cost-centre/cost-item/supplier key whose REVISIONE is strictly below NuovaRev.
    ''' Example: with NuovaRev = 3, rows of revisions 0, 1 and 2 come back and revision 3 does not.
    ''' An empty list means there is no earlier revision; Nothing means the query failed.
    ''' </summary>
    Public Function RecuperaListaBudgetPrecedenti(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                  ByVal Anno As Integer, ByVal NuovaRev As Integer, ByVal Conto As String,
                                                  ByVal CCosto As String, ByVal VCosto As String, ByVal Fornitore As String,
                                                  ByVal Tipo As TipoValorizzazioneBudget) As ArrayList
        Try
            Dim SQLString As String

            ' The single ? placeholder holds the company code. ODBC binds parameters by position,
            ' so the parameter added below fills it whatever its name.
            SQLString = "SELECT * FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '')"
            SQLString = SQLString & " AND ANNO = " & Anno & " AND REVISIONE < " & NuovaRev
            SQLString = SQLString & " AND TIPOVALORIZZAZIONE = " & Tipo
            ' Each key value is made non-null by the & "" concatenation, trimmed and passed
            ' through Utility.ValidateString with MatchType.OnlyAlfanumeric before it is quoted,
            ' so a blank argument only finds rows whose column holds an empty string.
            SQLString = SQLString & " AND CONTO = '" & Utility.ValidateString((Conto & "").Trim, MatchType.OnlyAlfanumeric) & "'"
            SQLString = SQLString & " AND CENTRODICOSTO = '" & Utility.ValidateString((CCosto & "").Trim, MatchType.OnlyAlfanumeric) & "'"
            SQLString = SQLString & " AND VOCEDICOSTO = '" & Utility.ValidateString((VCosto & "").Trim, MatchType.OnlyAlfanumeric) & "'"
            SQLString = SQLString & " AND FORNITORE = '" & Utility.ValidateString((Fornitore & "").Trim, MatchType.OnlyAlfanumeric) & "'"
            Dim TransCommand As OdbcCommand = Nothing
            ' ADO.NET rejects a command on a connection with a pending local transaction unless
            ' the command is bound to it, so the caller's transaction is attached whenever one is
            ' given.
            If DBDataTran Is Nothing Then
                TransCommand = New OdbcCommand(SQLString, DBData)
            Else
                TransCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            ' A Nothing company becomes an empty string, so the filter still runs and then matches
            ' only rows with an empty DITTA.
            TransCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            Dim DataAdapter As New OdbcDataAdapter(TransCommand)

            Dim retView As New DataTable

            DataAdapter.Fill(retView)

            ' The enumerator itself is handed to RiempiStrutturaBudgetSpesa after MoveNext has
            ' placed it on a row. The list keeps the order the database returned, because there is
            ' no ORDER BY.
            Dim myEnumerator As IEnumerator = retView.Rows.GetEnumerator()

            Dim Ris As New ArrayList

            While myEnumerator.MoveNext()
                Ris.Add(RiempiStrutturaBudgetSpesa(myEnumerator))
            End While

            Return Ris
        Catch ex As Exception
            ' Any failure, including one raised while filling the table, is logged with the
            ' current user and returned as a Nothing list, so callers must test for Nothing before
            ' iterating.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens a connection of its own, runs the query without a transaction and closes the
    ''' connection. The Finally block closes it again if an exception left it open.
    ''' </summary>
    Public Function RecuperaListaBudgetMaxRevRelativaInAnno(ByVal Anno As Integer) As ArrayList
        Dim CurrConn As New OdbcConnection

        Try
            CurrConn.ConnectionString = Login.DBAziendaString
            CurrConn.Open()

            Dim Ris As ArrayList = RecuperaListaBudgetMaxRevRelativaInAnno(CurrConn, Nothing, Anno)

            CurrConn.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CurrConn.State <> Data.ConnectionState.Closed Then
                CurrConn.Close()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Runs on the caller's open connection without a transaction and leaves that connection open.
    ''' </summary>
    Public Function RecuperaListaBudgetMaxRevRelativaInAnno(ByRef DBData As OdbcConnection, ByVal Anno As Integer) As ArrayList
        Try
            Return RecuperaListaBudgetMaxRevRelativaInAnno(DBData, Nothing, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' For each account/cost-centre/cost-item/supplier combination of the year, returns only the
    ''' rows that carry that combination's own highest revision, so different combinations can come
    ''' from different revisions. Example: if one combination has revisions 0 and 2 and another has
    ''' only 0, the result holds the revision-2 rows of the first and the revision-0 rows of the
    ''' second.
    ''' </summary>
    Public Function RecuperaListaBudgetMaxRevRelativaInAnno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                                            ByVal Anno As Integer) As ArrayList
        Try
            Dim SQLString As String
            SQLString = "SELECT * FROM dt_budget_spese AS B1"
            ' The company code is inlined with its single quotes doubled so it cannot end the
            ' literal. The same company and STATO filter is repeated inside the subquery, so the
            ' maximum is taken only among rows this query can see.
            SQLString = SQLString & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
            SQLString = SQLString & " AND ANNO = " & Anno
            ' Correlated subquery: B2 is matched to the outer row B1 on the four key columns, so
            ' MAX(REVISIONE) is computed per combination. TIPOVALORIZZAZIONE is not one of the
            ' matched columns.
            SQLString = SQLString & " AND REVISIONE = ("
            SQLString = SQLString & " SELECT MAX(B2.REVISIONE) FROM dt_budget_spese AS B2"
            SQLString = SQLString & " WHERE (B2.DITTA IS NULL OR B2.DITTA = '' OR B2.DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (B2.STATO IS NULL OR B2.STATO = '')"
            SQLString = SQLString & " AND B2.ANNO = " & Anno
            SQLString = SQLString & " AND B2.CONTO = B1.CONTO"
            SQLString = SQLString & " AND B2.CENTRODICOSTO = B1.CENTRODICOSTO"
            SQLString = SQLString & " AND B2.VOCEDICOSTO = B1.VOCEDICOSTO"
            SQLString = SQLString & " AND B2.FORNITORE = B1.FORNITORE)"

            Dim SqlCommand As OdbcCommand
            Dim SqlReader As OdbcDataReader

            ' Utility.GetIEnumerator runs the query with the optional transaction. A Nothing
            ' result becomes an exception carrying the SQL text, so the catch below logs it and
            ' the method returns Nothing.
            Dim myEnumerator As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, SQLString, Nothing)

            If myEnumerator Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLString)
            End If

            Dim Ris As New ArrayList

            Do While myEnumerator.MoveNext()
                Ris.Add(RiempiStrutturaBudgetSpesa(myEnumerator))
            Loop

            Return Ris

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection. The two optional flags are passed through unchanged and only
    ''' affect row order.
    ''' </summary>
    Public Function RecuperaListaBudgetMaxRevAssolutaInAnno(ByVal Anno As Integer,
                                                            Optional ByVal ApplicaOrdineCDC_VDC_FORN As Boolean = False,
                                                            Optional ByVal ApplicaOrdineTipoVal As Boolean = False) As ArrayList
        Dim CurrConn As New OdbcConnection

        Try
            CurrConn.ConnectionString = Login.DBAziendaString
            CurrConn.Open()

            Dim Ris As ArrayList = RecuperaListaBudgetMaxRevAssolutaInAnno(CurrConn, Nothing, Anno, ApplicaOrdineCDC_VDC_FORN, ApplicaOrdineTipoVal)

            CurrConn.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CurrConn.State <> Data.ConnectionState.Closed Then
                CurrConn.Close()
            End If
        End Try
    End Function


    Public Function RecuperaListaBudgetMaxRevAssolutaInAnno(ByRef DBData As OdbcConnection, ByVal Anno As Integer,
                                                            Optional ByVal ApplicaOrdineCDC_VDC_FORN As Boolean = False,
                                                            Optional ByVal ApplicaOrdineTipoVal As Boolean = False) As ArrayList
        Try
            Return RecuperaListaBudgetMaxRevAssolutaInAnno(DBData, Nothing, Anno, ApplicaOrdineCDC_VDC_FORN, ApplicaOrdineTipoVal)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns every row of the one highest revision found in the whole year. A combination that is
    ''' absent from that revision is therefore missing from the result, even when older revisions
    ''' contain it.
    ''' </summary>
    Public Function RecuperaListaBudgetMaxRevAssolutaInAnno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                            ByVal Anno As Integer,
                                                            Optional ByVal ApplicaOrdineCDC_VDC_FORN As Boolean = False,
                                                            Optional ByVal ApplicaOrdineTipoVal As Boolean = False) As ArrayList
        Try
            Dim Revisione As Integer = RecuperaRevisioneMaxAnno(DBData, DBDataTran, Anno)

            ' RecuperaRevisioneMaxAnno gives -1 only on failure and 0 for a year without rows, so
            ' only -1 aborts; a year without data yields an empty list.
            If Revisione <= -1 Then
                Throw New Exception("er_RecuperaRevisioneMaxAnno_" & Anno)
            End If

            Dim SQLString As String
            SQLString = "SELECT * FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = '" & (Login.Azienda & "").Replace("'", "''") & "') AND (STATO IS NULL OR STATO = '')"
            SQLString = SQLString & " AND ANNO = " & Anno
            SQLString = SQLString & " AND REVISIONE = " & Revisione
            ' ApplicaOrdineCDC_VDC_FORN sorts by cost centre, cost item and supplier, and
            ' ApplicaOrdineTipoVal puts TIPOVALORIZZAZIONE before the supplier; the second flag
            ' has no effect without the first. Example: True, True gives ORDER BY
            ' CENTRODICOSTO,VOCEDICOSTO,TIPOVALORIZZAZIONE,FORNITORE.
            If ApplicaOrdineCDC_VDC_FORN Then
                SQLString = SQLString & " ORDER BY CENTRODICOSTO,VOCEDICOSTO," & If(ApplicaOrdineTipoVal, "TIPOVALORIZZAZIONE,", "") & "FORNITORE"
            End If

            Dim SqlCommand As OdbcCommand
            Dim SqlReader As OdbcDataReader

            Dim myEnumerator As IEnumerator = Utility.GetIEnumerator(DBData, DBDataTran, SQLString, Nothing)

            If myEnumerator Is Nothing Then
                Throw New Exception("er_GetIEnumerator_" & SQLString)
            End If

            Dim ris As New ArrayList

            Do While myEnumerator.MoveNext()
                ris.Add(RiempiStrutturaBudgetSpesa(myEnumerator))
            Loop

            Return ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection for the grouped list and closes it in Finally.
    ''' </summary>
    Public Function RecuperaListaBudgetMaxRevAssolutaInAnnoRaggruppata_CDC_VDC(ByVal Anno As Integer) As ArrayList
        Dim CurrConn As New OdbcConnection

        Try
            CurrConn.ConnectionString = Login.DBAziendaString
            CurrConn.Open()

            Dim Ris As ArrayList = RecuperaListaBudgetMaxRevAssolutaInAnnoRaggruppata_CDC_VDC(CurrConn, Nothing, Anno)

            CurrConn.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CurrConn.State <> Data.ConnectionState.Closed Then
                CurrConn.Close()
            End If
        End Try
    End Function


    Public Function RecuperaListaBudgetMaxRevAssolutaInAnnoRaggruppata_CDC_VDC(ByRef DBData As OdbcConnection, _
                                                                               ByVal Anno As Integer) As ArrayList
        Try
            Return RecuperaListaBudgetMaxRevAssolutaInAnnoRaggruppata_CDC_VDC(DBData, Nothing, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Merges the latest-revision rows of the year into one row per run of equal cost centre, cost
    ''' item and cost/revenue kind, summing the Mese and ConsMese amounts. Account and supplier are
    ''' not part of the key, so rows of different suppliers merge. Only consecutive rows are merged,
    ''' which is why the source list is requested in sorted order.
    ''' </summary>
    Public Function RecuperaListaBudgetMaxRevAssolutaInAnnoRaggruppata_CDC_VDC(ByRef DBData As OdbcConnection, _
                                                                               ByRef DBDataTran As OdbcTransaction, _
                                                                               ByVal Anno As Integer) As ArrayList
        Try
            Dim Ris As New ArrayList
            ' True, True requests sorting by cost centre, cost item, valorization type and
            ' supplier, so equal keys sit next to each other. If this call returns Nothing, the
            ' For Each raises and the method logs the error and returns Nothing.
            Dim Budget As ArrayList = RecuperaListaBudgetMaxRevAssolutaInAnno(DBData, DBDataTran, Anno, True, True)
            Dim CentroDiCosto As String = Nothing
            Dim VoceDiCosto As String = Nothing
            Dim TipoValorizzazione As TipoValorizzazioneBudget = TipoValorizzazioneBudget.SoloCosti
            Dim BudgetTempRiga As BudgetSpesa = Nothing
            Dim PrimoGiro As Boolean = True

            For Each BudgetTemp As BudgetSpesa In Budget
                ' A row joins the open group when its cost centre and cost item match and its
                ' BudgetCosto flag equals the test "group TipoValoriz is 0 or CostiERicavi".
                ' Example: a group opened with CostiERicavi gives True, so a following row with
                ' BudgetCosto True merges, while one with False starts a new group. PrimoGiro
                ' makes the first row open a group.
                If PrimoGiro = False AndAlso CentroDiCosto = BudgetTemp.CentroDiCosto AndAlso VoceDiCosto = BudgetTemp.VoceDiCosto AndAlso _
                   (((TipoValorizzazione = 0 OrElse TipoValorizzazione = TipoValorizzazioneBudget.CostiERicavi) = BudgetTemp.BudgetCosto)) Then
                    'Ok aggrego sulla riga

                Else
                    ' On a key change the finished group is appended before the accumulator is
                    ' reset. The first row has no earlier group to append.
                    If PrimoGiro = False Then
                        Ris.Add(BudgetTempRiga)
                    End If
                    ' The accumulator is cleared and only the key fields, Tipo, TipoValoriz and
                    ' UtenteCreazione are copied in; the amounts are built by the additions that
                    ' follow.
                    BudgetTempRiga = Nothing
                    CentroDiCosto = BudgetTemp.CentroDiCosto
                    VoceDiCosto = BudgetTemp.VoceDiCosto
                    TipoValorizzazione = BudgetTemp.TipoValoriz
                    ' Chiave = 1 marks that a group has been opened. The check after the loop uses
                    ' it to decide whether a last group is still pending.
                    BudgetTempRiga.Chiave = 1
                    BudgetTempRiga.Tipo = BudgetTemp.Tipo
                    BudgetTempRiga.CentroDiCosto = BudgetTemp.CentroDiCosto
                    BudgetTempRiga.VoceDiCosto = BudgetTemp.VoceDiCosto
                    BudgetTempRiga.UtenteCreazione = BudgetTemp.UtenteCreazione 'campo valorizzato con codice utente di chi ha fatto prima modifica 
                    BudgetTempRiga.TipoValoriz = BudgetTemp.TipoValoriz
                    PrimoGiro = False
                End If

                'Aggiungo sulla riga 
                BudgetTempRiga.Tipo = Min(BudgetTempRiga.Tipo, BudgetTemp.Tipo)

                ' UtenteCreazione builds a comma-separated list of distinct non-blank user codes.
                ' Wrapping both sides in commas matches whole codes only. Example: "U1,U2" is
                ' tested as ",U1,U2,", so "U1" is skipped and "U12" is appended. The group's first
                ' row already holds its own code, so that code is not added twice.
                If (BudgetTemp.UtenteCreazione & "").Trim <> "" AndAlso ("," & BudgetTempRiga.UtenteCreazione & ",").Contains("," & BudgetTemp.UtenteCreazione & ",") = False Then
                    'Non l'ho già aggiunto
                    'Evitiamo duplicazioni
                    BudgetTempRiga.UtenteCreazione &= "," & BudgetTemp.UtenteCreazione
                End If

                ' Amounts are summed field by field onto the cleared accumulator, so a one-row
                ' group reproduces that row's amounts. Tipo, just above, keeps the smallest value
                ' seen in the group.
                BudgetTempRiga.Mese01 += BudgetTemp.Mese01
                BudgetTempRiga.Mese02 += BudgetTemp.Mese02
                BudgetTempRiga.Mese03 += BudgetTemp.Mese03
                BudgetTempRiga.Mese04 += BudgetTemp.Mese04
                BudgetTempRiga.Mese05 += BudgetTemp.Mese05
                BudgetTempRiga.Mese06 += BudgetTemp.Mese06
                BudgetTempRiga.Mese07 += BudgetTemp.Mese07
                BudgetTempRiga.Mese08 += BudgetTemp.Mese08
                BudgetTempRiga.Mese09 += BudgetTemp.Mese09
                BudgetTempRiga.Mese10 += BudgetTemp.Mese10
                BudgetTempRiga.Mese11 += BudgetTemp.Mese11
                BudgetTempRiga.Mese12 += BudgetTemp.Mese12
                BudgetTempRiga.TotaleAnnuo += BudgetTemp.TotaleAnnuo
                BudgetTempRiga.ConsMese01 += BudgetTemp.ConsMese01
                BudgetTempRiga.ConsMese02 += BudgetTemp.ConsMese02
                BudgetTempRiga.ConsMese03 += BudgetTemp.ConsMese03
                BudgetTempRiga.ConsMese04 += BudgetTemp.ConsMese04
                BudgetTempRiga.ConsMese05 += BudgetTemp.ConsMese05
                BudgetTempRiga.ConsMese06 += BudgetTemp.ConsMese06
                BudgetTempRiga.ConsMese07 += BudgetTemp.ConsMese07
                BudgetTempRiga.ConsMese08 += BudgetTemp.ConsMese08
                BudgetTempRiga.ConsMese09 += BudgetTemp.ConsMese09
                BudgetTempRiga.ConsMese10 += BudgetTemp.ConsMese10
                BudgetTempRiga.ConsMese11 += BudgetTemp.ConsMese11
                BudgetTempRiga.ConsMese12 += BudgetTemp.ConsMese12
                BudgetTempRiga.ConsTotaleAnnuo += BudgetTemp.ConsTotaleAnnuo
            Next

            ' With an empty source list the loop never runs and nothing is added here. Otherwise
            ' the last open group was never appended inside the loop, so it is added now.
            If BudgetTempRiga.Chiave > 0 Then
                'Almeno una riga l'ho letta, quindi
                'Devo aggiungere l'ultima
                Ris.Add(BudgetTempRiga)              '76506
            End If

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Opens its own connection and delegates. It returns 0 both for a true zero total and for a
    ''' failure, because Return Nothing in a Decimal function yields 0.
    ''' </summary>
    Public Function RecuperaTotBudgetAnnoMeseMacroCdC(ByVal Anno As Integer, ByVal Mese As String, ByVal CodMacroCdC As String) As Decimal
        Dim CurrConn As New OdbcConnection

        Try
            CurrConn.ConnectionString = Login.DBAziendaString
            CurrConn.Open()

            Dim Ris As Decimal = RecuperaTotBudgetAnnoMeseMacroCdC(CurrConn, Nothing, Anno, Mese, CodMacroCdC)

            CurrConn.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CurrConn.State <> Data.ConnectionState.Closed Then
                CurrConn.Close()
            End If
        End Try
    End Function

    Public Function RecuperaTotBudgetAnnoMeseMacroCdC(ByRef DBData As OdbcConnection, ByVal Anno As Integer,
                                                      ByVal Mese As String, ByVal CodMacroCdC As String) As Decimal
        Try
            Return RecuperaTotBudgetAnnoMeseMacroCdC(DBData, Nothing, Anno, Mese, CodMacroCdC)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sums one month's budget over the latest-revision rows of the year whose cost centre belongs
    ''' to macro cost centre CodMacroCdCFiltro. Mese must be "01" to "12"; any other value matches
    ''' no case and the total is 0. Example: Mese "03" with two matching rows whose Mese03 values
    ''' are 100 and 50 gives 150.
    ''' </summary>
    Public Function RecuperaTotBudgetAnnoMeseMacroCdC(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                      ByVal Anno As Integer, ByVal Mese As String, ByVal CodMacroCdCFiltro As String) As Decimal
        Dim CurrConn As New OdbcConnection

        Try
            ' A separate connection is opened for the cost-centre lookups, so those reads run
            ' outside DBDataTran, while the budget rows are read on DBData inside it.
            CurrConn.ConnectionString = Login.DBAziendaString
            CurrConn.Open()

            Dim BudgetAggregato As New ArrayList
            Dim Budget As ArrayList = RecuperaListaBudgetMaxRevAssolutaInAnno(DBData, DBDataTran, Anno, True, False)
            Dim TotBudget As Decimal = 0
            Dim CentroDiCosto As String = ""
            Dim VoceDiCosto As String = ""
            Dim BudgetTempRiga As New BudgetSpesa
            Dim PrimoGiro As Boolean = True
            Dim CdC As CentroDiCosto = Nothing

            Dim HshMyCdC As New Hashtable
            For Each Budg As BudgetSpesa In Budget
                ' A row with a blank cost centre cannot be mapped to a macro cost centre, so it
                ' adds nothing.
                If (Budg.CentroDiCosto & "").Trim <> "" Then

                    ' The cost centre is read through RecuperaCentroDiCosto unless HshMyCdC
                    ' already holds its trimmed code. A record with a blank Codice aborts the
                    ' whole total, which is then logged and returned as 0.
                    If HshMyCdC.ContainsKey((Budg.CentroDiCosto & "").Trim) = False Then
                        'Ricavo la MacroCdC
                        CdC = RecuperaCentroDiCosto(CurrConn, (Budg.CentroDiCosto & "").Trim, True)
                        If (CdC.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaCentroDiCosto_" & (Budg.CentroDiCosto & "").Trim)
                        End If
                    Else
                        CdC = HshMyCdC.Item((Budg.CentroDiCosto & "").Trim)
                    End If

                    ' Codes are compared trimmed with Nothing taken as empty, so a blank filter
                    ' matches cost centres that have no macro code.
                    If (CdC.CodMacroCC & "").Trim = (CodMacroCdCFiltro & "").Trim Then
                        Select Case Mese
                            Case "01"
                                TotBudget += Budg.Mese01
                            Case "02"
                                TotBudget += Budg.Mese02
                            Case "03"
                                TotBudget += Budg.Mese03
                            Case "04"
                                TotBudget += Budg.Mese04
                            Case "05"
                                TotBudget += Budg.Mese05
                            Case "06"
                                TotBudget += Budg.Mese06
                            Case "07"
                                TotBudget += Budg.Mese07
                            Case "08"
                                TotBudget += Budg.Mese08
                            Case "09"
                                TotBudget += Budg.Mese09
                            Case "10"
                                TotBudget += Budg.Mese10
                            Case "11"
                                TotBudget += Budg.Mese11
                            Case "12"
                                TotBudget += Budg.Mese12
                        End Select
                    End If
                End If
            Next

            CurrConn.Close()

            Return TotBudget
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If CurrConn.State <> Data.ConnectionState.Closed Then
                CurrConn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection for the lookup and returns -1 on failure.
    ''' </summary>
    Public Function RecuperaRevisioneMaxAnno(ByVal Anno As Integer) As Integer
        Dim CurrConn As New OdbcConnection

        Try
            CurrConn.ConnectionString = Login.DBAziendaString
            CurrConn.Open()

            Dim Ris As Integer = RecuperaRevisioneMaxAnno(CurrConn, Nothing, Anno)

            CurrConn.Close()

            Return Ris
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Uses the caller's connection without a transaction and returns -1 on failure, like the other
    ''' overloads.
    ''' </summary>
    Public Function RecuperaRevisioneMaxAnno(ByRef DBData As OdbcConnection, ByVal Anno As Integer) As Integer
        Try
            Return RecuperaRevisioneMaxAnno(DBData, Nothing, Anno)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Returns the highest REVISIONE among the rows of the year that pass the company and STATO
    ''' filter. A result of 0 means either that the year has no rows or that it holds only revision
    ''' 0; -1 is kept for errors.
    ''' </summary>
    Public Function RecuperaRevisioneMaxAnno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, _
                                             ByVal Anno As Integer) As Integer
        Try
            Dim SQLString As String
            ' COALESCE turns the NULL that MAX gives over no rows into 0, so the scalar below
            ' always has a number to convert.
            SQLString = "SELECT COALESCE(MAX(REVISIONE), 0) FROM dt_budget_spese"
            SQLString = SQLString & " WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND ANNO = " & Anno

            Dim SqlCommand As OdbcCommand = Nothing

            If DBDataTran Is Nothing Then
                SqlCommand = New OdbcCommand(SQLString, DBData)
            Else
                SqlCommand = New OdbcCommand(SQLString, DBData, DBDataTran)
            End If
            SqlCommand.Parameters.AddWithValue("@DITTA", Login.Azienda & "")

            ' ExecuteScalar returns the first column of the first row. CType converts it to
            ' Integer, and a failed conversion lands in the catch and returns -1.
            Return CType(SqlCommand.ExecuteScalar, Integer)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return -1
        End Try
    End Function

End Class
