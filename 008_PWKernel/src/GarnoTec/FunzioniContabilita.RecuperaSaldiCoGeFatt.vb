' Reads monthly balance and invoiced amounts for a set of accounts from dt_coge_saldifatt and
' turns them into rolling twelve-month figures per account and year. RecuperaSaldiCoGeFatt builds
' one parameterised ODBC query on the caller's connection and transaction. The query sums the
' S00–S12 and F00–F12 columns per account and year, from the year before AnnoInizio through
' AnnoFine. It then walks the rows in account and year order, carrying the previous row's monthly
' figures in two arrays that feed each month's moving window. Errors are logged and return
' Nothing, while an empty code set returns an empty list.
Imports PWKernel
Imports System.Text.RegularExpressions
Namespace Global.PWKernel
Partial Public Class FunzioniContabilita

#Region " Conti"

    ''' <summary>
    ''' Ricupera il saldo e l'ammontare del fatturato totale del in un periodo
    ''' </summary>
    ''' <param name="DBdata">Connessione aperta al database</param>
    ''' <param name="DBdataTran">Transazione attiva</param>
    ''' <param name="CodConti">Codici del conto, deve esistere</param>
    ''' <param name="AnnoInizio">Anno di inizio ricerca</param>
    ''' <param name="AnnoFine">Anno di fine ricerca</param>
    ''' <param name="SezReg">Eventuale filtro sulla sezione di partita IVA</param>
    ''' <returns>
    ''' Collezione di elementi SaldoContoFatt (Nothing se errore):
    ''' CodConto: codice conto
    ''' Descrizione: descrizione conto
    ''' Anno: anno esercozio 
    ''' Saldo01...Saldo12: Saldo iniziale del mese corrente ed i successivi fino a fine anno
    ''' Fatt01...Fatt12: Totale fatturato del mese corrente e del successivo fino a fine anno
    ''' </returns>
    Public Function RecuperaSaldiCoGeFatt(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction,
                                          ByVal CodConti As HashSet(Of String),
                                          ByVal AnnoInizio As Integer, ByVal AnnoFine As Integer, ByVal SezReg As String) _
                                          As List(Of SaldoContoFatt)
        Try
            Dim ImportoProgressivoApp As Decimal = 0

            ' Legge dal database tutti gli importi progressivi
            Dim AnnoRicerca As Integer = AnnoInizio - 1
            Dim SelectSatatment As String = ""
            ' Appends ",SUM(F00) AS F00,SUM(S00) AS S00" and so on through 12, giving 26 aggregate
            ' columns named exactly as the row reads below expect.
            For mese As Integer = 0 To 12
                SelectSatatment &= String.Format(",SUM(F{0}) AS F{0},SUM(S{0}) AS S{0}", mese.ToString("00"))
            Next

            ' Returning here avoids building an "IN ()" clause, which would not be valid SQL.
            If CodConti.Count <= 0 Then Return New System.Collections.Generic.List(Of SaldoContoFatt)

            Dim DBCmd As String = "SELECT CODCONTO,ANNO" & SelectSatatment
            ' Rows with no company set are included for every company, alongside rows matching the
            ' logged-in one.
            DBCmd &= " FROM dt_coge_saldifatt WHERE (STATO IS NULL OR STATO='') AND (DITTA IS NULL OR DITTA='' OR DITTA=?) "
            ' The search starts one year early so the first requested year has a prior row to seed
            ' its windows, and section 3 is always left out.
            DBCmd &= " AND ANNO BETWEEN " & AnnoRicerca & " AND " & AnnoFine & " AND SEZREG<>" & 3
            ' One positional placeholder per code. Being a HashSet, the input has no duplicate
            ' codes.
            DBCmd &= " AND CODCONTO IN (" & String.Join(",", CodConti.Select(Function(Codice) "?")) & ")"
            ' Splits the optional filter on commas and strips spaces and single quotes, so "'1',
            ' 2,," becomes {"1","2"}. Nothing or a blank string gives no filter.
            Dim SezRegValori As String() = If(SezReg, "").Split(","c).Select(Function(Valore) Valore.Trim().Trim("'"c)).Where(Function(Valore) Valore <> "").ToArray()
            If SezRegValori.Length > 0 Then DBCmd &= " AND SEZREG IN(" & String.Join(",", SezRegValori.Select(Function(Valore) "?")) & ")"
            DBCmd &= " GROUP BY CODCONTO,ANNO"
            DBCmd &= " ORDER BY CODCONTO,ANNO ASC"
            ' ODBC binds "?" by position, so the parameters below must be added in the order the
            ' placeholders appear: company, then account codes, then sections.
            Dim DBComm As New Odbc.OdbcCommand(DBCmd, DBdata, DBdataTran)
            ' A missing company is sent as "", which matches only the null-or-empty branch.
            DBComm.Parameters.AddWithValue("@DITTA", If(Login.Azienda, ""))
            For Each CodiceConto As String In CodConti
                DBComm.Parameters.AddWithValue("@CODCONTO", CodiceConto)
            Next
            If SezRegValori.Length > 0 Then
                For Each ValoreSez As String In SezRegValori
                    DBComm.Parameters.AddWithValue("@SEZREG", ValoreSez)
                Next
            End If
            Dim DBAdapter As New Odbc.OdbcDataAdapter(DBComm)
            Dim DBtable As New DataTable()
            DBAdapter.Fill(DBtable)

            ' istanzia l'oggetto SaldoContoFatt
            Dim PrecFatt(11), PrecSaldi(11) As Decimal
            Dim PrecTemp As Decimal, PrecSaldo, PrecFatturato As Decimal
            Dim CodContoApp As String = ""
            Dim AnnoApp As Integer = 0
            Dim SaldiCoGe As New List(Of SaldoContoFatt)
            ' The logic relies on the ORDER BY, with each account's years ascending, because the
            ' Prec arrays always hold the last row read.
            For Each Riga In DBtable.Rows
                Dim CodConto As String = Riga("CODCONTO")
                Dim Anno As Integer = Riga("ANNO")
                ' On a new account the carried figures are zeroed, so an account's first year
                ' starts its windows from zero.
                If CodContoApp <> CodConto Then
                    Array.Clear(PrecFatt, 0, 12)
                    Array.Clear(PrecSaldi, 0, 12)
                End If
                CodContoApp = CodConto
                AnnoApp = Anno

                ' (1) - --------------------------------------------
                ' input
                ' Fatt      = fatturato di periodo del mese corrente
                ' Saldo01   = Saldo iniziale del periodo mese succ. 01
                ' outupt
                ' PrecTemp  = saldo iniziale gen
                ' PrecSaldo = saldo fine mese
                ' PrecFatturato = fatturato totale in euro del mese
                ' input
                ' Fatt      = fatturato di periodo del mese succ.
                ' Saldo02   = Saldo iniziale del periodo mese succ. 02
                ' saldo di fine mese al netto del fatturato mese corrente
                ' e ricalcolato con il saldo del mese successivo

                If Anno >= AnnoInizio Then

                    ' Saldo progressivo (iniziale delle fatture del saldo di apertura)
                    Dim PrecFatturatoTF As Decimal = PrecFatt.Sum
                    ' PrecSaldi(k) is the previous row's cumulative balance at the end of month
                    ' k+1, so this sums twelve month-end balances.
                    Dim PrecTemp1 As Decimal = PrecSaldi.Sum

                    ' ########

                    Dim Sal1 As New FunzioniContabilita.SaldoContoFatt
                    ' ########

                    ' Ricalcola i saldi inziali
                    Sal1.CodConto = CodConto
                    Sal1.Anno = Anno
                    ' The average of those twelve balances is the starting point of the moving
                    ' window.
                    Sal1.Saldo01 = PrecTemp1 / 12
                    ' Drops the oldest prior-year month from the window and adds this year's
                    ' cumulative S00+S01. For example, prior balances all 120 give 1440 and
                    ' Saldo01 = 120; with current S00 = 120 and S01 = 12, Saldo02 = (1440 − 120 +
                    ' 132) / 12 = 121.
                    Sal1.Saldo02 = ((((Sal1.Saldo01 * 12) - PrecSaldi(0)) + Riga("S01") + Riga("S00")) / 12D)
                    Sal1.Saldo03 = ((((Sal1.Saldo02 * 12) - PrecSaldi(1)) + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)
                    Sal1.Saldo04 = ((((Sal1.Saldo03 * 12) - PrecSaldi(2)) + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)
                    Sal1.Saldo05 = ((((Sal1.Saldo04 * 12) - PrecSaldi(3)) + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)
                    Sal1.Saldo06 = ((((Sal1.Saldo05 * 12) - PrecSaldi(4)) + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)
                    Sal1.Saldo07 = ((((Sal1.Saldo06 * 12) - PrecSaldi(5)) + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)
                    Sal1.Saldo08 = ((((Sal1.Saldo07 * 12) - PrecSaldi(6)) + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)
                    Sal1.Saldo09 = ((((Sal1.Saldo08 * 12) - PrecSaldi(7)) + Riga("S08") + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)
                    Sal1.Saldo10 = ((((Sal1.Saldo09 * 12) - PrecSaldi(8)) + Riga("S09") + Riga("S08") + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)
                    Sal1.Saldo11 = ((((Sal1.Saldo10 * 12) - PrecSaldi(9)) + Riga("S10") + Riga("S09") + Riga("S08") + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)
                    ' Saldo12 reaches only S11. The current S12 is used only when this row becomes
                    ' the carry for the next year.
                    Sal1.Saldo12 = ((((Sal1.Saldo11 * 12) - PrecSaldi(10)) + Riga("S11") + Riga("S10") + Riga("S09") + Riga("S08") + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")) / 12D)

                    ' Istanzia i fatturati
                    Sal1.Fatt01 = PrecFatturatoTF
                    ' Fatt01 is the previous row's F01..F12 total, and each step swaps one old
                    ' month for the same current month. For example, prior months of 10 each give
                    ' 120, and a current F01 of 25 gives Fatt02 = 120 − 10 + 25 = 135.
                    Sal1.Fatt02 = ((Sal1.Fatt01 - PrecFatt(0)) + Riga("F01"))
                    Sal1.Fatt03 = ((Sal1.Fatt02 - PrecFatt(1)) + Riga("F02"))
                    Sal1.Fatt04 = ((Sal1.Fatt03 - PrecFatt(2)) + Riga("F03"))
                    Sal1.Fatt05 = ((Sal1.Fatt04 - PrecFatt(3)) + Riga("F04"))
                    Sal1.Fatt06 = ((Sal1.Fatt05 - PrecFatt(4)) + Riga("F05"))
                    Sal1.Fatt07 = ((Sal1.Fatt06 - PrecFatt(5)) + Riga("F06"))
                    Sal1.Fatt08 = ((Sal1.Fatt07 - PrecFatt(6)) + Riga("F07"))
                    Sal1.Fatt09 = ((Sal1.Fatt08 - PrecFatt(7)) + Riga("F08"))
                    Sal1.Fatt10 = ((Sal1.Fatt09 - PrecFatt(8)) + Riga("F09"))
                    Sal1.Fatt11 = ((Sal1.Fatt10 - PrecFatt(9)) + Riga("F10"))
                    Sal1.Fatt12 = ((Sal1.Fatt11 - PrecFatt(10)) + Riga("F11"))

                    ' Rows of the extra earlier year only feed the carry arrays, and accounts with
                    ' no rows produce no element.
                    SaldiCoGe.Add(Sal1)
                End If

                ' ########

                PrecFatt = New Decimal() {Riga("F01"), Riga("F02"), Riga("F03"), Riga("F04"), Riga("F05"), Riga("F06"), Riga("F07"), Riga("F08"), Riga("F09"), Riga("F10"), Riga("F11"), Riga("F12")}
                ' Every row, added or not, becomes the carry for the next one. PrecFatt keeps
                ' monthly F01..F12, while PrecSaldi keeps cumulative sums from S00 through each
                ' month.
                PrecSaldi = New Decimal() {Riga("S01") + Riga("S00"), Riga("S02") + Riga("S01") + Riga("S00"), Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00"), Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00"), Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00"), Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00"), Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00"), Riga("S08") + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00"), Riga("S09") + Riga("S08") + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00"), Riga("S10") + Riga("S09") + Riga("S08") + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00"), Riga("S11") + Riga("S10") + Riga("S09") + Riga("S08") + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00"), Riga("S12") + Riga("S11") + Riga("S10") + Riga("S09") + Riga("S08") + Riga("S07") + Riga("S06") + Riga("S05") + Riga("S04") + Riga("S03") + Riga("S02") + Riga("S01") + Riga("S00")}

            Next
            Return SaldiCoGe
        Catch ex As Exception
            ' Any exception, from the query or a value conversion, ends here, so callers must
            ' treat Nothing as an error and an empty list as no data.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

#End Region

End Class
End Namespace
