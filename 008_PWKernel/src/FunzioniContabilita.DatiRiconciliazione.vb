' Reads CoAn balances from the database in two forms: per-year rows whose monthly values become
' running totals, and debit and credit sums over a range of one date column. Each public operation
' has three overloads. The first opens and closes its own connection from Login.DBAziendaString,
' the second uses a caller's connection, and both pass Nothing as the transaction to the third,
' which does the work. Queries are built as SQL text, with the Login.Azienda value and most text
' filters bound as positional ODBC parameters, while SEZREG lists pass through ElencoSezReg before
' being inlined. Failures are logged with Login.Utente; RecuperaSaldiCoAnCumulativi then returns
' Nothing, CalcolaSaldi_COAN swallows them and CalcolaSaldoContoRiepLiv0 rethrows them.
Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Opens its own connection and returns Nothing, not an empty list, when opening or querying
    ''' fails; the Finally block closes the connection when an exception has left it open.
    ''' </summary>
    Public Function RecuperaSaldiCoAnCumulativi(ByVal CodConti As HashSet(Of String), ByVal AnnoInizio As Integer, ByVal AnnoFine As Integer, ByVal SezReg As String, _
                                                Optional ByVal RaggCentroDiCosto As Boolean = True, Optional ByVal RaggVoceDiCosto As Boolean = True) As List(Of SaldoContoCoAn)
        Dim DBdata As New Odbc.OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            RecuperaSaldiCoAnCumulativi = RecuperaSaldiCoAnCumulativi(DBdata, Nothing, CodConti, AnnoInizio, AnnoFine, SezReg, RaggCentroDiCosto, RaggVoceDiCosto)
            DBdata.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Works on the caller's connection without opening or closing it, and passes no transaction.
    ''' </summary>
    Public Function RecuperaSaldiCoAnCumulativi(ByRef DBdata As Odbc.OdbcConnection, ByVal CodConti As HashSet(Of String), ByVal AnnoInizio As Integer, ByVal AnnoFine As Integer, ByVal SezReg As String, _
                                                Optional ByVal RaggCentroDiCosto As Boolean = True, Optional ByVal RaggVoceDiCosto As Boolean = True) As List(Of SaldoContoCoAn)
        Try
            Return RecuperaSaldiCoAnCumulativi(DBdata, Nothing, CodConti, AnnoInizio, AnnoFine, SezReg, RaggCentroDiCosto, RaggVoceDiCosto)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaSaldiCoAnCumulativi(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal CodConti As HashSet(Of String), ByVal AnnoInizio As Integer, ByVal AnnoFine As Integer, ByVal SezReg As String, _
                                                Optional ByVal RaggCentroDiCosto As Boolean = True, Optional ByVal RaggVoceDiCosto As Boolean = True) As List(Of SaldoContoCoAn)
        Dim Cmd As Odbc.OdbcCommand
        Try
            ' An empty code set returns an empty list without querying, so no empty IN list is
            ' ever built; a Nothing set throws here and the call returns Nothing.
            If CodConti.Count <= 0 Then
                Return New List(Of SaldoContoCoAn)
            End If

            ' Recupero saldi
            Dim SelectSaldiCommand As String = "SELECT CODCONTO,ANNO," & If(RaggCentroDiCosto, "CENTRODICOSTO", "''") & " AS CENTRODICOSTO," & If(RaggVoceDiCosto, "VOCEDICOSTO", "''") & " AS VOCEDICOSTO,SEZCONTO,"
            ' When a grouping flag is off, the column is replaced by an empty string literal under
            ' the same alias, so the reader below still finds it, and rows that differ only in
            ' that column are summed into one.
            SelectSaldiCommand &= "SUM(VALORE00)AS VALORE00,SUM(VALORE01) AS VALORE01,SUM(VALORE02) AS VALORE02,SUM(VALORE03) AS VALORE03,SUM(VALORE04) AS VALORE04,SUM(VALORE05) AS VALORE05,SUM(VALORE06) AS VALORE06,SUM(VALORE07) AS VALORE07,SUM(VALORE08) AS VALORE08,SUM(VALORE09) AS VALORE09,SUM(VALORE10) AS VALORE10,SUM(VALORE11) AS VALORE11,SUM(VALORE12) AS VALORE12,SUM(VALORE13) AS VALORE13"
            ' Only rows with empty STATO count, and rows with no DITTA are included whatever
            ' Login.Azienda holds; the single ? is bound below.
            SelectSaldiCommand &= " FROM dt_coan_saldi WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            ' Year bounds are inclusive, so AnnoInizio greater than AnnoFine gives an empty list;
            ' SEZREG 3 is always excluded, even if SezReg lists it.
            SelectSaldiCommand &= " AND ANNO >=" & AnnoInizio & " AND ANNO <=" & AnnoFine & " AND SEZREG<>" & 3
            ' Codes are inlined as literals with single quotes doubled, and a Nothing code becomes
            ' ''; e.g. {"A1","O'B"} yields IN ('A1','O''B').
            SelectSaldiCommand &= " AND CODCONTO IN ('" & String.Join("','", CodConti.Select(Function(Codice) If(Codice, "").Replace("'", "''"))) & "') AND SEZCONTO NOT IN (" & 2 & "," & -1 & ")"
            ' A blank SezReg adds no filter; "1, 2" yields IN(1,2), while a non-numeric item makes
            ' ElencoSezReg throw, so the call returns Nothing.
            If (If(SezReg, "")).Trim <> "" Then
                SelectSaldiCommand &= " AND SEZREG IN(" & ElencoSezReg((If(SezReg, "")).Trim) & ")"
            End If
            ' The GROUP BY follows the same two flags as the select list, so every non-aggregated
            ' column selected is also grouped.
            SelectSaldiCommand &= " GROUP BY CODCONTO,ANNO" & If(RaggCentroDiCosto, ",CENTRODICOSTO", "") & If(RaggVoceDiCosto, ",VOCEDICOSTO", "") & ",SEZCONTO"

            ' DBdataTran may be Nothing, in which case the command runs outside any transaction.
            Cmd = New Odbc.OdbcCommand(SelectSaldiCommand, DBdata, DBdataTran)
            Cmd.Parameters.AddWithValue("?", Login.Azienda & "")
            Dim Adapter As New Odbc.OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)

            Dim res As New List(Of SaldoContoCoAn)
            For Each Riga In Tabella.Rows
                Dim sal As New SaldoContoCoAn
                ' A DBNull in any column makes these conversions throw, so the whole call returns
                ' Nothing rather than skipping that row.
                sal.Anno = CInt(Riga("ANNO"))
                sal.CodConto = CStr(Riga("CODCONTO"))
                sal.CentroDiCosto = CStr(Riga("CENTRODICOSTO"))
                sal.VoceDiCosto = CStr(Riga("VOCEDICOSTO"))
                sal.SezConto = CInt(Riga("SEZCONTO"))
                sal.Valore00 = CDec(Riga("VALORE00"))
                ' Valore01 to Valore12 are running totals, each adding its own sum to the previous
                ' value starting from Valore00; e.g. sums 100, 20 and -5 for periods 00, 01 and 02
                ' give 100, 120 and 115.
                sal.Valore01 = CDec(sal.Valore00 + Riga("VALORE01"))
                sal.Valore02 = CDec(sal.Valore01 + Riga("VALORE02"))
                sal.Valore03 = CDec(sal.Valore02 + Riga("VALORE03"))
                sal.Valore04 = CDec(sal.Valore03 + Riga("VALORE04"))
                sal.Valore05 = CDec(sal.Valore04 + Riga("VALORE05"))
                sal.Valore06 = CDec(sal.Valore05 + Riga("VALORE06"))
                sal.Valore07 = CDec(sal.Valore06 + Riga("VALORE07"))
                sal.Valore08 = CDec(sal.Valore07 + Riga("VALORE08"))
                sal.Valore09 = CDec(sal.Valore08 + Riga("VALORE09"))
                sal.Valore10 = CDec(sal.Valore09 + Riga("VALORE10"))
                sal.Valore11 = CDec(sal.Valore10 + Riga("VALORE11"))
                sal.Valore12 = CDec(sal.Valore11 + Riga("VALORE12"))
                ' Valore13 keeps its own sum and is not added onto Valore12.
                sal.Valore13 = CDec(Riga("VALORE13"))
                res.Add(sal)
            Next

            Return res
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection; errors are logged and swallowed, so a caller cannot tell a failure
    ''' from totals left unchanged.
    ''' </summary>
    Public Sub CalcolaSaldi_COAN(ByVal FiltroStampaValuta As String, ByVal FiltroValuta As String, ByVal FiltroConto As String, ByVal FiltroCentroCosto As String, ByVal FiltroVoceCosto As String, ByVal FiltroContoClie As String, ByVal FiltroSezReg As String, ByVal FiltroCausale As String, ByVal FiltroEscludiCausale As String, ByRef TotDare As Decimal, ByRef TotaleAvere As Decimal, ByVal DataCalcoloDa As Integer, ByVal DataCalcoloA As Integer, ByVal UltimoSaldo As Boolean, ByVal ColonnaData As String, ByVal FiltroCig As String, ByVal FiltroCup As String, ByVal EseguiFiltroCigCup As Boolean)
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()

            CalcolaSaldi_COAN(DBdata, Nothing, FiltroStampaValuta, FiltroValuta, FiltroConto, FiltroCentroCosto, FiltroVoceCosto, FiltroContoClie, FiltroSezReg, FiltroCausale, FiltroEscludiCausale, TotDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData, FiltroCig, FiltroCup, EseguiFiltroCigCup)

            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Uses the caller's connection without opening or closing it and passes no transaction.
    ''' </summary>
    Public Sub CalcolaSaldi_COAN(ByRef DBdata As Odbc.OdbcConnection, ByVal FiltroStampaValuta As String, ByVal FiltroValuta As String, ByVal FiltroConto As String, ByVal FiltroCentroCosto As String, ByVal FiltroVoceCosto As String, ByVal FiltroContoClie As String, ByVal FiltroSezReg As String, ByVal FiltroCausale As String, ByVal FiltroEscludiCausale As String, ByRef TotDare As Decimal, ByRef TotaleAvere As Decimal, ByVal DataCalcoloDa As Integer, ByVal DataCalcoloA As Integer, ByVal UltimoSaldo As Boolean, ByVal ColonnaData As String, ByVal FiltroCig As String, ByVal FiltroCup As String, ByVal EseguiFiltroCigCup As Boolean)
        Try

            CalcolaSaldi_COAN(DBdata, Nothing, FiltroStampaValuta, FiltroValuta, FiltroConto, FiltroCentroCosto, FiltroVoceCosto, FiltroContoClie, FiltroSezReg, FiltroCausale, FiltroEscludiCausale, TotDare, TotaleAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData, FiltroCig, FiltroCup, EseguiFiltroCigCup)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Sums movement amounts in vl_coan_saldi_xelab per SEGNORECORD, putting the positive sum in
    ''' TotDare and the negative sum in TotaleAvere; neither is reset first, so a sign with no rows
    ''' leaves the caller's value untouched.
    ''' </summary>
    Public Sub CalcolaSaldi_COAN(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByVal FiltroStampaValuta As String, ByVal FiltroValuta As String, ByVal FiltroConto As String, ByVal FiltroCentroCosto As String, ByVal FiltroVoceCosto As String, ByVal FiltroContoClie As String, ByVal FiltroSezReg As String, ByVal FiltroCausale As String, ByVal FiltroEscludiCausale As String, ByRef TotDare As Decimal, ByRef TotaleAvere As Decimal, ByVal DataCalcoloDa As Integer, ByVal DataCalcoloA As Integer, ByVal UltimoSaldo As Boolean, ByVal ColonnaData As String, ByVal FiltroCig As String, ByVal FiltroCup As String, ByVal EseguiFiltroCigCup As Boolean)
        Dim Cmd As Odbc.OdbcCommand
        Try
            ' Values are added in the same order as the ? placeholders because ODBC binds them by
            ' position, so each new filter must append its text and its value together.
            Dim Parametri As New List(Of String)

            ' Conteggio Saldo movimenti registrazione contabile ricavando il segno saldo
            Dim SelectCommand As String = "SELECT SEGNORECORD,"
            ' Only "conto" sums IMPORTO; "azienda", blank or any other value sums IMPORTOVA.
            If (If(FiltroStampaValuta, "")).Trim <> "" AndAlso (If(FiltroStampaValuta, "")).Trim = "conto" Then
                SelectCommand = SelectCommand & "SUM(IMPORTO) AS IMPORTO "
            ElseIf (If(FiltroStampaValuta, "")).Trim <> "" AndAlso (If(FiltroStampaValuta, "")).Trim = "azienda" Then
                SelectCommand = SelectCommand & "SUM(IMPORTOVA) AS IMPORTO"
            Else
                SelectCommand = SelectCommand & "SUM(IMPORTOVA) AS IMPORTO "
            End If
            SelectCommand = SelectCommand & " FROM vl_coan_saldi_xelab WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?)"
            Parametri.Add(Login.Azienda & "")
            ' SEZREG 3 is always excluded, even when FiltroSezReg lists it.
            SelectCommand = SelectCommand & " AND SEZREG<>" & 3

            ' The lower bound is added only when Utility.IsDate accepts the number's text;
            ' otherwise the range has no lower limit.
            If Utility.IsDate((If(CStr(DataCalcoloDa), "")).Trim) Then
                SelectCommand = SelectCommand & " AND " & NomeColonna(ColonnaData) & ">=" & DataCalcoloDa
            End If

            ' UltimoSaldo makes DataCalcoloA inclusive; when it is False, rows whose column equals
            ' DataCalcoloA are left out and only smaller values count.
            If UltimoSaldo Then
                SelectCommand = SelectCommand & " AND " & NomeColonna(ColonnaData) & "<=" & DataCalcoloA
            Else
                SelectCommand = SelectCommand & " AND " & NomeColonna(ColonnaData) & "<" & DataCalcoloA
            End If
            ' A blank currency filter leaves every currency in the sum.
            If (FiltroValuta Is Nothing OrElse (FiltroValuta).Trim = "") Then
            Else
                SelectCommand = SelectCommand & " AND VALUTA=?"
                Parametri.Add((FiltroValuta).Trim)
            End If
            'classificazioni
            SelectCommand = SelectCommand & " AND CONTROPARTITA=?"
            ' These three filters are always applied: a Nothing or blank argument binds '' and
            ' matches only rows whose column equals the empty string, never NULL rows.
            Parametri.Add((If(FiltroConto, "")).Trim)
            SelectCommand = SelectCommand & " AND CENTRODICOSTO=?"
            Parametri.Add((If(FiltroCentroCosto, "")).Trim)
            SelectCommand = SelectCommand & " AND VOCEDICOSTO=?"
            Parametri.Add((If(FiltroVoceCosto, "")).Trim)
            ' filtro conto cliente
            If (FiltroContoClie Is Nothing OrElse (FiltroContoClie).Trim = "") Then
            Else
                ' A blank FiltroContoClie adds no CODCONTO filter.
                SelectCommand = SelectCommand & " AND CODCONTO=?"
                Parametri.Add((FiltroContoClie).Trim)
            End If
            ' filtro Cig/Cup
            If EseguiFiltroCigCup Then
                ' With EseguiFiltroCigCup set, CIG and CUP must both match exactly, and a blank
                ' argument matches only empty values.
                SelectCommand = SelectCommand & " AND CIG=?"
                Parametri.Add((If(FiltroCig, "")).Trim)
                SelectCommand = SelectCommand & " AND CUP=?"
                Parametri.Add((If(FiltroCup, "")).Trim)
            End If
            ' filtri 
            If (FiltroSezReg Is Nothing OrElse (FiltroSezReg).Trim = "") Then
            Else
                ' ElencoSezReg turns the list into integers or throws, which is logged and leaves
                ' both totals unchanged.
                SelectCommand = SelectCommand & " AND SEZREG IN(" & ElencoSezReg((FiltroSezReg).Trim) & ")"
            End If
            If (FiltroCausale Is Nothing OrElse (FiltroCausale).Trim = "") Then
            Else
                ' Quotes are doubled first and each comma then becomes a closing and opening
                ' quote, so "V1,V2" yields IN('V1','V2'); spaces after commas are kept inside the
                ' codes.
                SelectCommand = SelectCommand & " AND CAUSCONT IN('" & (FiltroCausale).Trim.Replace("'", "''").Replace(",", "','") & "')"
            End If
            ' filtri
            If (FiltroEscludiCausale Is Nothing OrElse (FiltroEscludiCausale).Trim = "") Then
            Else
                ' Built like the inclusion list; when both are given, a causal must be in the
                ' first and absent from the second.
                SelectCommand = SelectCommand & " AND CAUSCONT NOT IN('" & (FiltroEscludiCausale).Trim.Replace("'", "''").Replace(",", "','") & "')"
            End If

            SelectCommand = SelectCommand & " GROUP BY SEGNORECORD"

            ' Without a transaction the command is built on the connection alone.
            If DBdataTran Is Nothing Then
                Cmd = New Odbc.OdbcCommand(SelectCommand, DBdata)
            Else
                Cmd = New Odbc.OdbcCommand(SelectCommand, DBdata, DBdataTran)
            End If
            For Each Parametro In Parametri
                Cmd.Parameters.AddWithValue("?", Parametro)
            Next
            Dim Adapter As New Odbc.OdbcDataAdapter(Cmd)
            Dim Tabella As New DataTable
            Adapter.Fill(Tabella)

            ' Rows are compared with SegnoRecord values through late binding, and any other sign
            ' is ignored; a DBNull IMPORTO makes the assignment throw after earlier rows may
            ' already have set a total.
            For Each row In Tabella.Rows
                If row("SEGNORECORD") = SegnoRecord.Positivo Then
                    TotDare = row("IMPORTO")
                ElseIf row("SEGNORECORD") = SegnoRecord.Negativo Then
                    TotaleAvere = row("IMPORTO")
                End If
            Next

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection and passes no transaction; unlike the balance methods above it
    ''' rethrows after logging, so failures reach the caller.
    ''' </summary>
    Public Sub CalcolaSaldoContoRiepLiv0(ByVal CodConto As String, ByVal FiltroStampaValuta As String, ByVal FiltroSezReg As String, ByRef TotDare As Decimal, ByRef TotAvere As Decimal, ByVal DataCalcoloDa As Integer, ByVal DataCalcoloA As Integer, ByVal UltimoSaldo As Boolean, ByVal ColonnaData As String, ByVal SezConto As FunzioniAnagraficheCoge.SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer)
        Dim DBdata As New Odbc.OdbcConnection
        Try

            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            CalcolaSaldoContoRiepLiv0(DBdata, Nothing, CodConto, FiltroStampaValuta, FiltroSezReg, TotDare, TotAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato)
            DBdata.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Uses the caller's connection without opening or closing it and rethrows any failure after
    ''' logging.
    ''' </summary>
    Public Sub CalcolaSaldoContoRiepLiv0(ByRef DBdata As Odbc.OdbcConnection, ByVal CodConto As String, ByVal FiltroStampaValuta As String, ByVal FiltroSezReg As String, ByRef TotDare As Decimal, ByRef TotAvere As Decimal, ByVal DataCalcoloDa As Integer, ByVal DataCalcoloA As Integer, ByVal UltimoSaldo As Boolean, ByVal ColonnaData As String, ByVal SezConto As FunzioniAnagraficheCoge.SezConto, ByVal StrCausaliDaEscl As String, ByVal LivelloRiclassificato As Integer)
        Try
            CalcolaSaldoContoRiepLiv0(DBdata, Nothing, CodConto, FiltroStampaValuta, FiltroSezReg, TotDare, TotAvere, DataCalcoloDa, DataCalcoloA, UltimoSaldo, ColonnaData, SezConto, StrCausaliDaEscl, LivelloRiclassificato)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds a comma-separated SEZREG list from parsed integers so only numbers reach the
    ''' inlined SQL; e.g. " 1, 02 " gives "1,2". An empty item, as in "1,,2", or non-numeric text
    ''' throws FormatException, and a value out of Integer range throws OverflowException.
    ''' </summary>
    Private Shared Function ElencoSezReg(ByVal Elenco As String) As String
        Return String.Join(",", Elenco.Split(","c).Select(Function(Valore) Integer.Parse(Valore.Trim, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)))
    End Function

End Class
