' Computes ledger balances from the ODBC company database. CalcolaSaldi totals movements in
' dt_coge_lg over a date range, split into TotDare and TotaleAvere by SEGNORECORD. The other three
' families read the monthly VALOREnn columns of dt_coge_saldi or dt_coge_saldi_vc. Each family has
' a convenience overload that opens its own connection from Login.DBAziendaString, one that takes
' a connection, and a core overload taking a connection plus an optional transaction; the other
' two delegate to the core. Every query builds SQL text together with an ordered list of
' positional ? parameters that must stay in step, and applies the same company, STATO and
' SEZREG<>3 filters. Exceptions are logged with Login.Utente and turned into False, 0 or Nothing
' instead of being rethrown.
Imports System.Data.Odbc

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' On success returns True and writes the grouped sums into the ByRef totals. A sign with no
    ''' matching movements leaves its total at whatever value the caller passed in, so callers
    ''' should reset both totals before calling.
    ''' </summary>
    Public Function CalcolaSaldi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal FiltroStampaValuta As String,
                                 ByVal FiltroValuta As String, ByVal FiltroConto As String, ByVal FiltroSezioneReg As String,
                                 ByVal FiltroCausale As String, ByVal FiltroEscludiCausale As String,
                                 ByRef TotDare As Decimal, ByRef TotaleAvere As Decimal,
                                 ByVal DataCalcoloDa As Int32, ByVal DataCalcoloA As Int32, ByVal UltimoSaldo As Boolean,
                                 ByVal ColonnaData As String) As Boolean
        Try
            Dim DBCommand As OdbcCommand = Nothing
            Dim Parametri As New List(Of String)

            Dim Sql As String = "SELECT SEGNORECORD,"
            ' The comparison is exact and case-sensitive after Trim, so " conto " selects
            ' IMPORTOMOV but "Conto" falls to the default. A Nothing filter compares equal to ""
            ' in VB string comparison and also takes the default branch.
            If (FiltroStampaValuta?.Trim <> "" AndAlso FiltroStampaValuta.Trim = "conto") Then 'se totalizzo per conto seleziono la colonna con gli importi totalizzati in valuta conto
                Sql &= "SUM(IMPORTOMOV) AS IMPORTO"
            ElseIf (FiltroStampaValuta?.Trim <> "" AndAlso FiltroStampaValuta.Trim = "azienda") Then
                Sql &= "SUM(IMPORTOMOVVALAZ) AS IMPORTO "
            Else
                'viene gestito nessun if continuo a lasciare IMPORTOMOVVALAZ
                Sql &= "SUM(IMPORTOMOVVALAZ) AS IMPORTO "
            End If
            ' Fixed filters: only rows with an empty STATO, belonging either to no company or to
            ' the logged-in one. Concatenating with "" turns a Nothing Login.Azienda into an empty
            ' string, so the first ? always has a value.
            Sql &= " FROM dt_coge_lg WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Parametri.Add(Login.Azienda & "")
            ' Rows with a non-empty STATOREG and registration section 3 are always excluded,
            ' whatever FiltroSezioneReg asks for.
            Sql &= " AND STATOREG='' AND SEZREG<>" & 3

            ' Each optional filter appends its ? and its value together, because ODBC binds
            ' parameters by position. Adding one without the other would shift every later value
            ' onto the wrong placeholder.
            If FiltroValuta IsNot Nothing AndAlso (FiltroValuta.Trim <> "") Then
                Sql &= " AND VALUTA=?"
                Parametri.Add(FiltroValuta.Trim)
            End If
            If FiltroConto IsNot Nothing AndAlso (FiltroConto.Trim <> "") Then
                Sql &= " AND CODCONTO=?"
                Parametri.Add(FiltroConto.Trim)
            End If
            ' The lower bound is added only when Utility.IsDate accepts the number as text;
            ' otherwise the range is open at the start. The date values are Int32 and are
            ' concatenated into the SQL as numbers, not parameters.
            If Utility.IsDate(CStr(DataCalcoloDa).Trim) Then
                ' NomeColonna checks the caller-supplied column name before it is spliced into the
                ' SQL. A rejected name throws, which the Catch below turns into a False result.
                Sql &= " AND " & NomeColonna(ColonnaData) & ">=" & DataCalcoloDa
            End If

            ' UltimoSaldo chooses whether movements dated exactly DataCalcoloA are counted. With
            ' DataCalcoloA = N, a movement dated N is included only when UltimoSaldo is True;
            ' otherwise the period ends just before N.
            If UltimoSaldo Then
                Sql &= " AND " & NomeColonna(ColonnaData) & "<=" & DataCalcoloA
            Else
                Sql &= " AND " & NomeColonna(ColonnaData) & "<" & DataCalcoloA
            End If


            If FiltroSezioneReg IsNot Nothing AndAlso (FiltroSezioneReg.Trim <> "") Then
                ' The text returned by ElencoSezReg is inserted verbatim into the IN list and adds
                ' nothing to Parametri.
                Sql &= " AND SEZREG IN(" & ElencoSezReg(FiltroSezioneReg) & ")"
            End If

            If FiltroCausale IsNot Nothing AndAlso (FiltroCausale.Trim <> "") Then
                ' Codes are split on commas without trimming each piece. "A, B" yields the
                ' parameters "A" and " B", and "A,,B" yields an empty-string parameter in the
                ' middle.
                Dim Causali As String() = FiltroCausale.Trim.Split(","c)
                ' One ? is generated per code, so the placeholder count matches the values
                ' AddRange appends.
                Sql &= " AND CAUSCONT IN(" & String.Join(",", Enumerable.Repeat("?", Causali.Length)) & ")"
                Parametri.AddRange(Causali)
            End If
            If FiltroEscludiCausale IsNot Nothing AndAlso (FiltroEscludiCausale.Trim <> "") Then
                Dim CausaliEscluse As String() = FiltroEscludiCausale.Trim.Split(","c)
                Sql &= " AND CAUSCONT NOT IN(" & String.Join(",", Enumerable.Repeat("?", CausaliEscluse.Length)) & ")"
                Parametri.AddRange(CausaliEscluse)
            End If

            ' Grouping by SEGNORECORD gives at most one row per sign. That is why the loop below
            ' can assign the totals instead of accumulating them.
            Sql &= " GROUP BY SEGNORECORD"

            ' The transaction is optional; when one is passed, the command must be enlisted in it
            ' to run on a connection that has a pending transaction.
            If DBdataTran Is Nothing Then
                DBCommand = New OdbcCommand(Sql, DBdata)
            Else
                DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            End If
            ' Values are bound in the order they were added to Parametri, which is the order their
            ' ? placeholders appear in Sql.
            For Each Parametro As String In Parametri
                DBCommand.Parameters.AddWithValue("?", Parametro)
            Next

            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim Dt As New DataTable
            DBAdapter.Fill(Dt)

            For Each DrDettaglio As DataRow In Dt.Rows
                ' Rows whose SEGNORECORD matches neither SegnoRecord.Positivo nor
                ' SegnoRecord.Negativo are ignored.
                If (DrDettaglio("SEGNORECORD") = SegnoRecord.Positivo) Then
                    TotDare = DrDettaglio("IMPORTO")
                ElseIf (DrDettaglio("SEGNORECORD") = SegnoRecord.Negativo) Then
                    TotaleAvere = DrDettaglio("IMPORTO")
                End If
            Next

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a private connection, delegates with no transaction, and closes it. The Finally block
    ''' closes the connection if an exception left it open. A failure returns 0, which callers
    ''' cannot tell apart from a real zero balance.
    ''' </summary>
    Public Function RecuperaSaldoMese(ByVal StampaValuta As String, ByVal CodConto As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                       ByVal CodContoRiepilogo As String, ByVal Anno As Int32, ByVal Mese As Int32,
                                       ByVal SezReg As String) As Decimal

        Dim DbData As New OdbcConnection

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            Dim Saldo As Decimal = RecuperaSaldoMese(DbData, Nothing, StampaValuta, CodConto, CentroDiCosto, VoceDiCosto, CodContoRiepilogo, Anno, Mese, SezReg)
            DbData.Close()
            Return Saldo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same as the core overload but with no transaction; it uses the caller's connection and
    ''' leaves it open.
    ''' </summary>
    Public Function RecuperaSaldoMese(ByRef DBdata As OdbcConnection,
                                        ByVal StampaValuta As String, ByVal CodConto As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                       ByVal CodContoRiepilogo As String, ByVal Anno As Int32, ByVal Mese As Int32,
                                       ByVal SezReg As String) As Decimal
        Try
            Dim Saldo As Decimal = RecuperaSaldoMese(DBdata, Nothing, StampaValuta, CodConto, CentroDiCosto, VoceDiCosto, CodContoRiepilogo, Anno, Mese, SezReg)

            Return Saldo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Reads a single month column. Mese is padded to two digits, so Mese = 3 reads VALORE03 and
    ''' Mese = 12 reads VALORE12. StampaValuta "conto" (after Trim) selects dt_coge_saldi_vc;
    ''' anything else, including Nothing, selects dt_coge_saldi.
    ''' </summary>
    Public Function RecuperaSaldoMese(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction,
                                      ByVal StampaValuta As String, ByVal CodConto As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                       ByVal CodContoRiepilogo As String, ByVal Anno As Int32, ByVal Mese As Int32,
                                       ByVal SezReg As String) As Decimal
        Try
            Dim Saldo As New Decimal

            Dim DBCommand As OdbcCommand = Nothing
            Dim Parametri As New List(Of String)

            Dim Sql As String = "SELECT SUM(VALORE" & Mese.ToString.PadLeft(2, "0") & ") FROM "

            If (StampaValuta?.Trim = "conto") Then
                Sql &= " dt_coge_saldi_vc"
            Else
                Sql &= " dt_coge_saldi"
            End If
            'only standard companies 
            Sql &= " WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Parametri.Add(Login.Azienda & "")
            ' Anno is concatenated as a number, so only the company and the optional codes below
            ' use parameters.
            Sql &= " AND ANNO=" & Anno & " AND SEZREG<>" & 3

            If CodConto IsNot Nothing AndAlso (CodConto.Trim <> "") Then
                Sql &= " AND CODCONTO=?"
                Parametri.Add(CodConto.Trim)
            End If
            If CentroDiCosto IsNot Nothing AndAlso (CentroDiCosto.Trim <> "") Then
                Sql &= " AND CENTRODICOSTO=?"
                Parametri.Add(CentroDiCosto.Trim)
            End If
            If VoceDiCosto IsNot Nothing AndAlso (VoceDiCosto.Trim <> "") Then
                Sql &= " AND VOCEDICOSTO=?"
                Parametri.Add(VoceDiCosto.Trim)
            End If
            If CodContoRiepilogo IsNot Nothing AndAlso (CodContoRiepilogo.Trim <> "") Then
                Sql &= " AND CONTORIEPILOGO=?"
                Parametri.Add(CodContoRiepilogo.Trim)
            End If

            If SezReg IsNot Nothing AndAlso (SezReg.Trim <> "") Then
                Sql &= " AND SEZREG IN(" & ElencoSezReg(SezReg) & ")"
            End If

            ' The command is built without a transaction first and replaced by the enlisted
            ' version only when a transaction is supplied.
            DBCommand = New OdbcCommand(Sql, DBdata)
            If DBdataTran IsNot Nothing Then DBCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            For Each Parametro As String In Parametri
                DBCommand.Parameters.AddWithValue("?", Parametro)
            Next

            ' SUM over no matching rows returns a single DBNull. The check below then leaves Saldo
            ' at its initial 0.
            Dim Obj As Object = DBCommand.ExecuteScalar

            If Obj IsNot DBNull.Value Then
                Saldo = Obj
            End If

            Return Saldo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    Public Function RecuperaSaldoMeseFine(ByVal StampaValuta As String, ByVal CodConto As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                       ByVal CodContoRiepilogo As String, ByVal Anno As Int32, ByVal MeseFine As Int32,
                                       ByVal SezReg As String) As Decimal

        Dim DbData As New OdbcConnection

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            Dim Saldo As Decimal = RecuperaSaldoMeseFine(DbData, Nothing, StampaValuta, CodConto, CentroDiCosto, VoceDiCosto, CodContoRiepilogo, Anno, MeseFine, SezReg)
            DbData.Close()
            Return Saldo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Function
    Public Function RecuperaSaldoMeseFine(ByRef DBdata As OdbcConnection, ByVal StampaValuta As String, ByVal CodConto As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                       ByVal CodContoRiepilogo As String, ByVal Anno As Int32, ByVal MeseFine As Int32,
                                       ByVal SezReg As String) As Decimal
        Try
            Dim Saldo As Decimal = RecuperaSaldoMeseFine(DBdata, Nothing, StampaValuta, CodConto, CentroDiCosto, VoceDiCosto, CodContoRiepilogo, Anno, MeseFine, SezReg)

            Return Saldo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Builds a year-to-date figure by summing months 0 through MeseFine inclusive, with one query
    ''' per month. MeseFine = 2 adds VALORE00, VALORE01 and VALORE02 from three round trips. Each
    ''' month's call logs its own errors and returns 0, so a failed month counts as zero instead of
    ''' stopping the loop.
    ''' </summary>
    Public Function RecuperaSaldoMeseFine(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal StampaValuta As String,
                                           ByVal CodConto As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                           ByVal CodContoRiepilogo As String, ByVal Anno As Int32, ByVal MeseFine As Int32,
                                           ByVal SezReg As String) As Decimal
        Try
            Dim Saldo As New Decimal

            For i As Int32 = 0 To MeseFine
                Saldo += RecuperaSaldoMese(DBdata, DBdataTran, StampaValuta, CodConto, CentroDiCosto, VoceDiCosto, CodContoRiepilogo, Anno, i, SezReg)
            Next
            Return Saldo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload with its own connection. It returns Nothing on failure, whereas the
    ''' core returns an empty dictionary for an empty account set.
    ''' </summary>
    Public Function RecuperaSaldiMesi(ByVal StampaValuta As String, ByVal CodConti As HashSet(Of String), ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                      ByVal Anno As Int32, ByVal Mese As Int32, ByVal FinoA As Boolean, ByVal SezReg As String) As Dictionary(Of String, Decimal)

        Dim DbData As New OdbcConnection

        Try
            DbData.ConnectionString = Login.DBAziendaString
            DbData.Open()
            Dim Saldo As Dictionary(Of String, Decimal) = RecuperaSaldiMesi(DbData, Nothing, StampaValuta, CodConti, CentroDiCosto, VoceDiCosto, Anno, Mese, FinoA, SezReg)
            DbData.Close()
            Return Saldo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection with no transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaSaldiMesi(ByRef DBdata As OdbcConnection, ByVal StampaValuta As String, ByVal CodConti As HashSet(Of String), ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                      ByVal Anno As Int32, ByVal Mese As Int32, ByVal FinoA As Boolean, ByVal SezReg As String) As Dictionary(Of String, Decimal)
        Try
            Dim Saldo As Dictionary(Of String, Decimal) = RecuperaSaldiMesi(DBdata, Nothing, StampaValuta, CodConti, CentroDiCosto, VoceDiCosto, Anno, Mese, FinoA, SezReg)

            Return Saldo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one value per account code. With FinoA the value is the sum of months 0 through
    ''' Mese; otherwise it is month Mese alone. The choice of table by StampaValuta matches
    ''' RecuperaSaldoMese.
    ''' </summary>
    Public Function RecuperaSaldiMesi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal StampaValuta As String,
                                      ByVal CodConti As HashSet(Of String), ByVal CentroDiCosto As String, ByVal VoceDiCosto As String,
                                      ByVal Anno As Int32, ByVal Mese As Int32, ByVal FinoA As Boolean, ByVal SezReg As String) As Dictionary(Of String, Decimal)

        Try
            Dim Saldo As New Decimal
            ' An empty set short-circuits to an empty dictionary, because "IN ()" is not valid
            ' SQL. A Nothing set throws here and is caught as a failure.
            If CodConti.Count <= 0 Then
                Return New Dictionary(Of String, Decimal)
            End If
            Dim Parametri As New List(Of String)
            Dim Sql As String = "SELECT CODCONTO, "
            If FinoA Then
                ' For FinoA with Mese = 2 the loop produces "( SUM(VALORE00) +SUM(VALORE01)
                ' +SUM(VALORE02) +". TrimEnd then removes the final plus before ") AS VAL" is
                ' appended.
                Sql &= "( "
                For i As Int32 = 0 To Mese
                    Sql &= "SUM(VALORE" & i.ToString.PadLeft(2, "0") & ") +"
                Next
                Sql = Sql.TrimEnd("+") & ") AS VAL"
            Else
                Sql &= "SUM(VALORE" & Mese.ToString.PadLeft(2, "0") & ") AS VAL"
            End If

            Sql &= " FROM "

            If (StampaValuta?.Trim = "conto") Then
                Sql &= " dt_coge_saldi_vc"
            Else
                Sql &= " dt_coge_saldi"
            End If
            'only standard companies 
            Sql &= " WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Parametri.Add(Login.Azienda & "")
            Sql &= " AND ANNO=" & Anno & " AND SEZREG<>" & 3
            ' Placeholders are generated from the set's count. AddRange enumerates the same set,
            ' so each code lands on its own ?, placed after the company parameter and before the
            ' optional cost filters.
            Sql &= " AND CODCONTO IN (" & String.Join(",", Enumerable.Repeat("?", CodConti.Count)) & ")"
            Parametri.AddRange(CodConti)
            If CentroDiCosto IsNot Nothing AndAlso (CentroDiCosto.Trim <> "") Then
                Sql &= " AND CENTRODICOSTO=?"
                Parametri.Add(CentroDiCosto.Trim)
            End If
            If VoceDiCosto IsNot Nothing AndAlso (VoceDiCosto.Trim <> "") Then
                Sql &= " AND VOCEDICOSTO=?"
                Parametri.Add(VoceDiCosto.Trim)
            End If

            If SezReg IsNot Nothing AndAlso (SezReg.Trim <> "") Then
                Sql &= " AND SEZREG IN(" & ElencoSezReg(SezReg) & ")"
            End If

            Sql &= " GROUP BY CODCONTO"

            ' DBdataTran is passed straight through and may be Nothing when called from the
            ' overloads above.
            Dim DBCommand As OdbcCommand = New OdbcCommand(Sql, DBdata, DBdataTran)
            For Each Parametro As String In Parametri
                DBCommand.Parameters.AddWithValue("?", Parametro)
            Next
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim Dr As New DataTable
            DBAdapter.Fill(Dr)
            Dim Result As New Dictionary(Of String, Decimal)
            ' GROUP BY CODCONTO gives each code at most once, so Add cannot hit a duplicate key.
            ' Requested codes with no rows are absent from the result, and callers must handle
            ' missing keys.
            For Each Row In Dr.Rows
                Result.Add(Row("CODCONTO"), Row("VAL"))
            Next
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload with its own connection, following the same open, delegate and
    ''' close-in-Finally pattern as the other wrappers.
    ''' </summary>
    Public Function RecuperaSaldiCoGeCumulativi(ByVal CodConti As HashSet(Of String), AnnoInizio As Integer, AnnoFine As Integer, ByVal SezReg As String) As List(Of SaldoConto)
        Dim DbData As New OdbcConnection
        Try
            DbData.ConnectionString = Login.DBAziendaString

            DbData.Open()
            Dim Saldo As List(Of SaldoConto) = RecuperaSaldiCoGeCumulativi(DbData, Nothing, CodConti, AnnoInizio, AnnoFine, SezReg)
            DbData.Close()
            Return Saldo

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DbData.State <> ConnectionState.Closed Then DbData.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the caller's connection with no transaction and leaves it open.
    ''' </summary>
    Public Function RecuperaSaldiCoGeCumulativi(ByRef DBdata As OdbcConnection, ByVal CodConti As HashSet(Of String), AnnoInizio As Integer, AnnoFine As Integer, ByVal SezReg As String) As List(Of SaldoConto)
        Try

            Dim Saldo As List(Of SaldoConto) = RecuperaSaldiCoGeCumulativi(DBdata, Nothing, CodConti, AnnoInizio, AnnoFine, SezReg)
            Return Saldo
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one SaldoConto per account and year between AnnoInizio and AnnoFine inclusive.
    ''' Unlike the other families, it always reads dt_coge_saldi, with no currency choice.
    ''' </summary>
    Public Function RecuperaSaldiCoGeCumulativi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal CodConti As HashSet(Of String), AnnoInizio As Integer, AnnoFine As Integer, ByVal SezReg As String) As List(Of SaldoConto)
        Try
            Dim Saldo As New Decimal
            ' As in RecuperaSaldiMesi, an empty set returns early to avoid an empty IN list.
            If CodConti.Count <= 0 Then
                Return New List(Of SaldoConto)
            End If
            Dim Parametri As New List(Of String)
            Dim SQL As String = "SELECT CODCONTO,ANNO,SUM(VALORE00)AS VALORE00,SUM(VALORE01) AS VALORE01,SUM(VALORE02) AS VALORE02,SUM(VALORE03) AS VALORE03,"
            SQL &= "SUM(VALORE04) AS VALORE04,SUM(VALORE05) AS VALORE05,SUM(VALORE06) AS VALORE06,SUM(VALORE07) AS VALORE07,SUM(VALORE08) AS VALORE08,"
            SQL &= "SUM(VALORE09) AS VALORE09,SUM(VALORE10) AS VALORE10,SUM(VALORE11) AS VALORE11,SUM(VALORE12) AS VALORE12,SUM(VALORE13) AS VALORE13"


            SQL &= " FROM dt_coge_saldi WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            Parametri.Add(Login.Azienda & "")
            SQL &= " AND ANNO >=" & AnnoInizio & " AND ANNO <=" & AnnoFine & " AND SEZREG<>" & 3
            SQL &= " AND CODCONTO IN (" & String.Join(",", Enumerable.Repeat("?", CodConti.Count)) & ")"
            Parametri.AddRange(CodConti)

            If SezReg IsNot Nothing AndAlso (SezReg.Trim <> "") Then
                SQL &= " AND SEZREG IN(" & ElencoSezReg(SezReg) & ")"
            End If

            ' Grouping by both CODCONTO and ANNO keeps each year separate, so running totals never
            ' cross from one year into the next.
            SQL &= " GROUP BY CODCONTO,ANNO"

            Dim DBCommand As OdbcCommand = New OdbcCommand(SQL, DBdata, DBdataTran)
            For Each Parametro As String In Parametri
                DBCommand.Parameters.AddWithValue("?", Parametro)
            Next
            Dim DBAdapter As New OdbcDataAdapter(DBCommand)
            Dim Dr As New DataTable
            DBAdapter.Fill(Dr)
            Dim Result As New List(Of SaldoConto)
            For Each Row In Dr.Rows
                Dim VarSaldoConto As New FunzioniContabilita.SaldoConto
                VarSaldoConto.Anno = Row("ANNO")
                VarSaldoConto.CodConto = Row("CODCONTO")
                ' Valore00 through Valore12 become running totals rather than single-month sums.
                ' With column sums 100, 20 and -5 for months 00, 01 and 02, the values are 100,
                ' 120 and 115.
                VarSaldoConto.Valore00 = Row("VALORE00")
                VarSaldoConto.Valore01 = VarSaldoConto.Valore00 + Row("VALORE01")
                VarSaldoConto.Valore02 = VarSaldoConto.Valore01 + Row("VALORE02")
                VarSaldoConto.Valore03 = VarSaldoConto.Valore02 + Row("VALORE03")
                VarSaldoConto.Valore04 = VarSaldoConto.Valore03 + Row("VALORE04")
                VarSaldoConto.Valore05 = VarSaldoConto.Valore04 + Row("VALORE05")
                VarSaldoConto.Valore06 = VarSaldoConto.Valore05 + Row("VALORE06")
                VarSaldoConto.Valore07 = VarSaldoConto.Valore06 + Row("VALORE07")
                VarSaldoConto.Valore08 = VarSaldoConto.Valore07 + Row("VALORE08")
                VarSaldoConto.Valore09 = VarSaldoConto.Valore08 + Row("VALORE09")
                VarSaldoConto.Valore10 = VarSaldoConto.Valore09 + Row("VALORE10")
                VarSaldoConto.Valore11 = VarSaldoConto.Valore10 + Row("VALORE11")
                VarSaldoConto.Valore12 = VarSaldoConto.Valore11 + Row("VALORE12")
                ' Valore13 receives the VALORE13 sum on its own, outside the running total built
                ' above.
                VarSaldoConto.Valore13 = Row("VALORE13")
                Result.Add(VarSaldoConto)
            Next
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Admits only letters, digits, underscore and dot, which lets a qualified name such as
    ''' "lg.DATAREG" through and rejects spaces, quotes, operators and semicolons. Nothing or a
    ''' blank name throws ArgumentException. Char.IsLetterOrDigit also accepts non-ASCII letters.
    ''' </summary>
    Private Shared Function NomeColonna(ByVal Nome As String) As String
        Dim Valore As String = If(Nome, "").Trim
        If Valore = "" OrElse Not Valore.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "."c) Then
            Throw New ArgumentException("ColonnaData")
        End If
        Return Valore
    End Function

End Class
