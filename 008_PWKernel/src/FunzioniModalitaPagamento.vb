' Loads payment terms from an_modpag into ModalitaPagamento values and turns a term plus a taxable
' total and a VAT total into a list of dated Scadenza instalments. Every read goes through Leggi
' and RiempiStrutturaModalitaPagamento, which also loads the percentage shares of a split term.
' The retrieval methods all signal "not found" with an empty Codice. CalcoloScadenze handles a
' split term by recursing once into each share's own term, then applies the optional
' instalment-range filter to the combined list. Inserts and updates bind their values by position
' through AggiungiValori, so the value order must follow the column order in the SQL.
Imports System.Data.Odbc

' Payment terms (an_modpag, instalments in an_modpag_rate, payment types in an_modpag_tipo) and
' the due dates they give.
Partial Public Class FunzioniModalitaPagamento

    ''' <summary>
    ''' Used only by the instance methods, for the company, the user and error logging. The Shared
    ''' methods work only with the connection they are given.
    ''' </summary>
    Dim Login As StrutturaLogin
    Dim Utility As TelnoVan.TelnoVan

    Public Sub New(ByVal Login As StrutturaLogin)
        Me.Login = Login
        Utility = New TelnoVan.TelnoVan(Login)
    End Sub

    ''' <summary>
    ''' Stored as its integer in TIPOSCONTO. The aliases share numbers with the main members:
    ''' SuTotale is 0, SuImponibile is 1, and PercFinRiga and SuImporto are both 2.
    ''' </summary>
    Public Enum tipoScontoPag
        NonDefinito = -1
        Totale = 0
        Imponibile = 1
        Righe = 2
        SCORPOROIVA = 3
        PercentualeSuScoperto = 4
        PercentualeSuScopertoALL = 5
        NettoDaPagareImponibile = 6
        TotaleSconto = 7
        ImpostoInTestata = 8
        SuTotale = Totale
        SuImponibile = Imponibile : PercFinRiga = Righe : SuImporto = Righe
    End Enum

    ''' <summary>
    ''' With DefElemento, CalcoloScadenze takes the twelve date-substitution fields from
    ''' ParametriFinanziari instead of from the payment term.
    ''' </summary>
    Public Enum ModalitaCalcDataScad
        DefModPag = 0
        DefElemento = 1
    End Enum

    ''' <summary>
    ''' Fisse computes Rate instalments from the term's own offsets. ConRate splits the amounts
    ''' across ListaRate, and each share uses its own term.
    ''' </summary>
    Public Enum TipoRate
        Fisse = 0
        ConRate = 1
    End Enum

    ''' <summary>
    ''' Controls how CalcoloScadenze spreads Imposte. Uniforme divides it evenly, with the remainder
    ''' in the last instalment. The other two put all the VAT in the first instalment, and
    ''' Prima_Rata_Solo_Iva also leaves that instalment without taxable amount when there is more
    ''' than one instalment.
    ''' </summary>
    Public Enum DistribuzioneIva
        Uniforme = 0
        Prima_Rata_Solo_Iva = 1
        Tutto_PrimaRata = 2
    End Enum

    Public Enum DataXCalcScad
        DataFattura = 0
        DataCompetenza = 1
        Anticipo = 2
    End Enum

    ''' <summary>
    ''' One share of a ConRate term. Percentuale is a percent of the totals (30 means 30%), and
    ''' CodModPagRata is the term whose rules date that share.
    ''' </summary>
    Public Structure RataModalitaPagamento
        Public CodModPagRata As String
        Public Percentuale As Decimal
    End Structure

    ''' <summary>
    ''' Mirrors one an_modpag row. The substitution fields are strings so that a blank means "not
    ''' set". An empty Codice marks a term that was not found.
    ''' </summary>
    Public Structure ModalitaPagamento
        Public Codice, Descrizione, TipologiaPagamento, AliasCoGe, CodTrasm, BancaAppoggio As String
        Public MeseDaSost1, GgDaSost1, MeseSost1, GgSost1, MeseDaSost2, GgDaSost2, MeseSost2, GgSost2, MeseDaSost3, GgDaSost3, MeseSost3, GgSost3 As String
        Public TipoRate As TipoRate
        Public Rate, Intervallo, ScadGiornoScad, PartenzaCalcoloRate, PartenzaCalcoloRateMonth, IntervalloMonth, DataXCalcAutoPag As Integer
        Public ScadFineMese, PagaAutoScad As Boolean
        Public Sconto As Decimal
        Public tipoSconto As tipoScontoPag
        Public DivisioneIva As DistribuzioneIva
        Public DataXCalcScad As DataXCalcScad
        Public ModalitaCalcDataScad As ModalitaCalcDataScad
        Public ListaRate As List(Of RataModalitaPagamento)
    End Structure

    ' One instalment: DataScadenza is yyyyMMdd; Importo = ValoreRata + ValoreIva.
    Public Structure Scadenza
        Public DataScadenza As Integer
        Public ValoreRata, ValoreIva, Importo As Decimal
        Public TipologiaPagamento, Descrizione, CodModPag As String
    End Structure

    Public Structure TipoPagamento
        Public Codice, Descrizione As String
    End Structure

    ''' <summary>
    ''' Returns Nothing both for a missing column and for DBNull. CInt and CDec then turn it into 0,
    ''' CBool into False, and "&amp; """ into an empty string, so absent data reads as defaults
    ''' instead of throwing.
    ''' </summary>
    Private Shared Function V(ByVal R As DataRow, ByVal Col As String) As Object
        If R.Table.Columns.Contains(Col) AndAlso Not IsDBNull(R(Col)) Then Return R(Col)
        Return Nothing
    End Function

    Private Shared Function Leggi(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Sql As String, ParamArray Valori() As Object) As DataTable
        Dim Cmd As New OdbcCommand(Sql, DBdata, DBdataTran)
        For i As Integer = 0 To Valori.Length - 1
            Cmd.Parameters.AddWithValue("@P" & i, Valori(i))
        Next
        Dim Dt As New DataTable
        Using Da As New OdbcDataAdapter(Cmd)
            Da.Fill(Dt)
        End Using
        Return Dt
    End Function

    ''' <summary>
    ''' Only Codice is trimmed, so lookups and SortedList keys use the trimmed code. The other
    ''' strings keep their padding. ListaRate is never Nothing, but it is filled only for ConRate
    ''' terms.
    ''' </summary>
    Private Shared Function RiempiStrutturaModalitaPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal R As DataRow) As ModalitaPagamento
        Dim M As New ModalitaPagamento
        M.Codice = (V(R, "CODICE") & "").Trim : M.Descrizione = V(R, "DESCRIZIONE") & "" : M.TipologiaPagamento = V(R, "TIPOLOGIAPAGAMENTO") & ""
        M.AliasCoGe = V(R, "ALIASCOGE") & "" : M.CodTrasm = V(R, "CODTRASM") & "" : M.BancaAppoggio = V(R, "BANCAAPPOGGIO") & ""
        M.MeseDaSost1 = V(R, "MESEDASOST1") & "" : M.GgDaSost1 = V(R, "GGDASOST1") & "" : M.MeseSost1 = V(R, "MESESOST1") & "" : M.GgSost1 = V(R, "GGSOST1") & ""
        M.MeseDaSost2 = V(R, "MESEDASOST2") & "" : M.GgDaSost2 = V(R, "GGDASOST2") & "" : M.MeseSost2 = V(R, "MESESOST2") & "" : M.GgSost2 = V(R, "GGSOST2") & ""
        M.MeseDaSost3 = V(R, "MESEDASOST3") & "" : M.GgDaSost3 = V(R, "GGDASOST3") & "" : M.MeseSost3 = V(R, "MESESOST3") & "" : M.GgSost3 = V(R, "GGSOST3") & ""
        M.TipoRate = CInt(V(R, "TIPORATE")) : M.Rate = CInt(V(R, "RATE")) : M.Intervallo = CInt(V(R, "INTERVALLO")) : M.ScadGiornoScad = CInt(V(R, "SCADGIORNOSCAD"))
        M.PartenzaCalcoloRate = CInt(V(R, "PARTENZACALCOLORATE")) : M.PartenzaCalcoloRateMonth = CInt(V(R, "PARTENZACALCOLORATEMONTH")) : M.IntervalloMonth = CInt(V(R, "INTERVALLOMONTH"))
        M.DataXCalcAutoPag = CInt(V(R, "DATAXCALCAUTOPAG")) : M.ScadFineMese = CBool(V(R, "SCADFINEMESE")) : M.PagaAutoScad = CBool(V(R, "PAGAAUTOSCAD"))
        M.Sconto = CDec(V(R, "SCONTO")) : M.tipoSconto = CInt(V(R, "TIPOSCONTO")) : M.DivisioneIva = CInt(V(R, "DIVISIONEIVA"))
        M.DataXCalcScad = CInt(V(R, "DATAXCALCSCAD")) : M.ModalitaCalcDataScad = CInt(V(R, "MODCALCDATASCAD"))
        M.ListaRate = New List(Of RataModalitaPagamento)
        If M.TipoRate = TipoRate.ConRate Then
            ' ORDER BY ORDINE matters: the last share in this order absorbs the rounding remainder
            ' in CalcoloScadenze.
            For Each RR As DataRow In Leggi(DBdata, DBdataTran, "SELECT * FROM an_modpag_rate WHERE CODICE=? ORDER BY ORDINE", M.Codice).Rows
                M.ListaRate.Add(New RataModalitaPagamento With {.CodModPagRata = (V(RR, "CODMODPAGRATA") & "").Trim, .Percentuale = CDec(V(RR, "PERCENTUALE"))})
            Next
        End If
        Return M
    End Function

    ' AncheAnnullate: also codes whose STATO is set.
    Public Shared Function RecuperaModalitaPagamento(ByRef DBdata As OdbcConnection, ByVal Codice As String, Optional ByVal AncheAnnullate As Boolean = False) As ModalitaPagamento
        Return RecuperaModalitaPagamento(DBdata, Nothing, Codice, AncheAnnullate)
    End Function

    ''' <summary>
    ''' A cancelled term is returned only when AncheAnnullate is True.
    ''' </summary>
    Public Shared Function RecuperaModalitaPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, Optional ByVal AncheAnnullate As Boolean = False) As ModalitaPagamento
        Return Recupera(DBdata, DBdataTran, "CODICE", Codice, AncheAnnullate)
    End Function

    Public Shared Function RecuperaModalitaPagamentoDaTipoTrasmissione(ByRef DBdata As OdbcConnection, ByVal CodTrasm As String, Optional ByVal AncheAnnullate As Boolean = False) As ModalitaPagamento
        Return Recupera(DBdata, Nothing, "CODTRASM", CodTrasm, AncheAnnullate)
    End Function

    ''' <summary>
    ''' Colonna is placed into the SQL text as is, and the callers here pass only constant column
    ''' names. When several rows match, the lowest CODICE is used, for example when two terms share
    ''' one CODTRASM. Errors are not logged and look the same as "not found".
    ''' </summary>
    Private Shared Function Recupera(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Colonna As String, ByVal Valore As String, ByVal AncheAnnullate As Boolean) As ModalitaPagamento
        Try
            Dim Dt As DataTable = Leggi(DBdata, DBdataTran, "SELECT * FROM an_modpag WHERE " & Colonna & "=?" & If(AncheAnnullate, "", " AND (STATO IS NULL OR STATO='')") & " ORDER BY CODICE", If(Valore, "").Trim)
            If Dt.Rows.Count = 0 Then Return New ModalitaPagamento With {.Codice = ""}
            Return RiempiStrutturaModalitaPagamento(DBdata, DBdataTran, Dt.Rows(0))
        Catch ex As Exception
            Return New ModalitaPagamento With {.Codice = ""}
        End Try
    End Function

    ' Code -> ModalitaPagamento of every payment term.
    Public Shared Function RecuperaHashModPag(ByRef DBdata As OdbcConnection, Optional ByVal AncheAnnullate As Boolean = False) As SortedList
        Try
            Dim Lista As New SortedList
            ' If two rows have the same code after trimming, the first one read is kept. An error
            ' returns Nothing rather than an empty list.
            For Each R As DataRow In Leggi(DBdata, Nothing, "SELECT * FROM an_modpag" & If(AncheAnnullate, "", " WHERE (STATO IS NULL OR STATO='')")).Rows
                Dim M As ModalitaPagamento = RiempiStrutturaModalitaPagamento(DBdata, Nothing, R)
                If Not Lista.ContainsKey(M.Codice) Then Lista.Add(M.Codice, M)
            Next
            Return Lista
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cancelled payment types are treated as absent. Both "absent" and "error" return an empty
    ''' Codice.
    ''' </summary>
    Public Shared Function RecuperaTipoPagamento(ByRef DBdata As OdbcConnection, ByVal Codice As String) As TipoPagamento
        Try
            Dim Dt As DataTable = Leggi(DBdata, Nothing, "SELECT CODICE, DESCRIZIONE FROM an_modpag_tipo WHERE CODICE=? AND (STATO IS NULL OR STATO='')", If(Codice, "").Trim)
            If Dt.Rows.Count = 0 Then Return New TipoPagamento With {.Codice = ""}
            Return New TipoPagamento With {.Codice = (V(Dt.Rows(0), "CODICE") & "").Trim, .Descrizione = V(Dt.Rows(0), "DESCRIZIONE") & ""}
        Catch ex As Exception
            Return New TipoPagamento With {.Codice = ""}
        End Try
    End Function

#Region " Calcolo scadenze "
    ' Due dates of Totale (taxable) plus Imposte from DataDoc (yyyyMMdd). RataDa/RataA (1-based,
    ' 0 = no limit) keep only those instalments. Nothing on error.
    Public Function CalcoloScadenze(ByVal DataDoc As Integer, ByVal CodModPag As String, ByVal Totale As Decimal, ByVal Imposte As Decimal, ByVal ParFin As FunzioniElementi.ParametriFinanziari, Optional ByVal RataDa As Integer = 0, Optional ByVal RataA As Integer = 0) As ArrayList
        ' Opens and closes its own connection and logs failures. The Shared overloads return
        ' Nothing without logging.
        Dim DBdata As New OdbcConnection(Login.DBAziendaString)
        Try
            DBdata.Open()
            Return CalcoloScadenze(DBdata, DataDoc, CodModPag, Totale, Imposte, ParFin, RataDa, RataA)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        Finally
            If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
        End Try
    End Function

    Public Shared Function CalcoloScadenze(ByRef DBdata As OdbcConnection, ByVal DataDoc As Integer, ByVal CodModPag As String, ByVal Totale As Decimal, ByVal Imposte As Decimal, ByVal ParFin As FunzioniElementi.ParametriFinanziari, Optional ByVal RataDa As Integer = 0, Optional ByVal RataA As Integer = 0) As ArrayList
        ' A missing or cancelled code gives Nothing, the same result as a calculation error.
        Dim M As ModalitaPagamento = RecuperaModalitaPagamento(DBdata, CodModPag, False)
        If (M.Codice & "") = "" Then Return Nothing
        Return CalcoloScadenze(DBdata, DataDoc, M, Totale, Imposte, ParFin, RataDa, RataA)
    End Function

    Public Shared Function CalcoloScadenze(ByRef DBdata As OdbcConnection, ByVal DataDoc As Integer, ByVal ModPag As ModalitaPagamento, ByVal Totale As Decimal, ByVal Imposte As Decimal, ByVal ParFin As FunzioniElementi.ParametriFinanziari, Optional ByVal RataDa As Integer = 0, Optional ByVal RataA As Integer = 0) As ArrayList
        Try
            Dim Lista As New ArrayList
            If ModPag.TipoRate = TipoRate.ConRate AndAlso ModPag.ListaRate IsNot Nothing AndAlso ModPag.ListaRate.Count > 0 Then
                ' Each part is a share of the amounts with its own payment term; the last takes the rest.
                Dim RestoTot As Decimal = Totale, RestoIva As Decimal = Imposte
                For i As Integer = 0 To ModPag.ListaRate.Count - 1
                    Dim R As RataModalitaPagamento = ModPag.ListaRate(i)
                    ' Example: Totale 1000 with shares 33.33, 33.33 and 33.34 gives 333.30,
                    ' 333.30, and then 1000 - 666.60 = 333.40 for the last share. The last share
                    ' ignores its own Percentuale, so the full amount is always allocated.
                    Dim TotRata As Decimal = If(i = ModPag.ListaRate.Count - 1, RestoTot, Math.Round(Totale * R.Percentuale / 100, 2))
                    Dim IvaRata As Decimal = If(i = ModPag.ListaRate.Count - 1, RestoIva, Math.Round(Imposte * R.Percentuale / 100, 2))
                    RestoTot -= TotRata : RestoIva -= IvaRata
                    ' A share whose term cannot be found throws, so the whole calculation returns
                    ' Nothing.
                    Dim ModPagRata As ModalitaPagamento = RecuperaModalitaPagamento(DBdata, R.CodModPagRata, False)
                    If (ModPagRata.Codice & "") = "" Then Throw New Exception("er_RecuperaModalitaPagamento_" & R.CodModPagRata)
                    ' ModPagRata is a local copy. Forcing it to Fisse stops a share term that is
                    ' itself ConRate from splitting again.
                    ModPagRata.TipoRate = TipoRate.Fisse
                    ' The range arguments are not passed on, so RataDa and RataA are applied once,
                    ' to the combined list. A nested Nothing makes AddRange throw, which also ends
                    ' in Nothing.
                    Lista.AddRange(CalcoloScadenze(DBdata, DataDoc, ModPagRata, TotRata, IvaRata, ParFin))
                Next
            Else
                ' A Rate of zero or less still produces one instalment.
                Dim N As Integer = Math.Max(1, ModPag.Rate)
                ' DataDoc must be a valid yyyyMMdd date, otherwise ParseExact throws and the
                ' result is Nothing.
                Dim Base As Date = Date.ParseExact(DataDoc.ToString, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                Dim Sost As String()
                If ParFin.ModalitaCalcDataScad = ModalitaCalcDataScad.DefElemento Then
                    Sost = {ParFin.MeseDaSost1Pag, ParFin.GgDaSost1Pag, ParFin.MeseSost1Pag, ParFin.GgSost1Pag, ParFin.MeseDaSost2Pag, ParFin.GgDaSost2Pag, ParFin.MeseSost2Pag, ParFin.GgSost2Pag, ParFin.MeseDaSost3Pag, ParFin.GgDaSost3Pag, ParFin.MeseSost3Pag, ParFin.GgSost3Pag}
                Else
                    Sost = {ModPag.MeseDaSost1, ModPag.GgDaSost1, ModPag.MeseSost1, ModPag.GgSost1, ModPag.MeseDaSost2, ModPag.GgDaSost2, ModPag.MeseSost2, ModPag.GgSost2, ModPag.MeseDaSost3, ModPag.GgDaSost3, ModPag.MeseSost3, ModPag.GgSost3}
                End If
                ' VAT split: all in the first instalment, or the first instalment is VAT only.
                Dim Imponibile As Decimal = Totale
                Dim SoloIva As Boolean = ModPag.DivisioneIva = DistribuzioneIva.Prima_Rata_Solo_Iva AndAlso N > 1
                Dim NImp As Integer = If(SoloIva, N - 1, N)
                Dim RestoImp As Decimal = Imponibile, RestoIva As Decimal = Imposte
                For i As Integer = 0 To N - 1
                    ' Months are added before days. Example: base 20240115 with a month start of
                    ' 1, a month interval of 1 and no day offsets gives 20240215 for i=0 and
                    ' 20240315 for i=1. AddMonths clamps the day, so 20240131 plus one month is
                    ' 20240229.
                    Dim D As Date = Base.AddMonths(ModPag.PartenzaCalcoloRateMonth + i * ModPag.IntervalloMonth).AddDays(ModPag.PartenzaCalcoloRate + i * ModPag.Intervallo)
                    If ModPag.ScadFineMese Then D = New Date(D.Year, D.Month, Date.DaysInMonth(D.Year, D.Month))
                    ' With ScadFineMese, ScadGiornoScad is a number of days after the month end:
                    ' 20240229 + 10 gives 20240310. Otherwise it is a fixed day in the same month
                    ' or the next one: 20240220 with day 15 moves to 20240315. A day of 31 in
                    ' April is clamped to the 30th.
                    If ModPag.ScadGiornoScad > 0 Then
                        If ModPag.ScadFineMese Then
                            D = D.AddDays(ModPag.ScadGiornoScad)
                        Else
                            If D.Day > ModPag.ScadGiornoScad Then D = D.AddMonths(1)
                            D = New Date(D.Year, D.Month, Math.Min(ModPag.ScadGiornoScad, Date.DaysInMonth(D.Year, D.Month)))
                        End If
                    End If
                    ' Substitutions run last, after the end-of-month and fixed-day adjustments.
                    D = SostituisciData(D, Sost)
                    Dim Imp As Decimal = 0, Iva As Decimal = 0
                    ' k counts the taxable instalments from 1, and the last one takes the
                    ' remainder. Example: Totale 100 with N=3 gives 33.33, 33.33 and 33.34. With
                    ' Prima_Rata_Solo_Iva and N=3, NImp is 2: the first instalment gets 0, the
                    ' second 50, and the third the remaining 50.
                    If Not (SoloIva AndAlso i = 0) Then
                        Dim k As Integer = If(SoloIva, i, i + 1)
                        Imp = If(k = NImp, RestoImp, Math.Round(Imponibile / NImp, 2))
                    End If
                    ' Example: Imposte 10 with N=3 under Uniforme gives 3.33, 3.33 and 3.34. With
                    ' a single instalment, all three modes give the same result.
                    Select Case ModPag.DivisioneIva
                        Case DistribuzioneIva.Uniforme
                            Iva = If(i = N - 1, RestoIva, Math.Round(Imposte / N, 2))
                        Case Else
                            Iva = If(i = 0, Imposte, 0)
                    End Select
                    RestoImp -= Imp : RestoIva -= Iva
                    ' In the ConRate path, CodModPag and the descriptions come from each share's
                    ' term, not from the parent term.
                    Lista.Add(New Scadenza With {.DataScadenza = CInt(D.ToString("yyyyMMdd")), .ValoreRata = Imp, .ValoreIva = Iva, .Importo = Imp + Iva,
                                                 .TipologiaPagamento = ModPag.TipologiaPagamento, .Descrizione = ModPag.Descrizione, .CodModPag = ModPag.Codice})
                Next
            End If
            ' Positions are 1-based over the whole list. With 4 instalments, RataDa 2 and RataA 3
            ' keep items 2 and 3. RataDa 0 with RataA 2 keeps the first two, and RataDa 2 with
            ' RataA 0 keeps everything from the second onwards.
            If RataDa > 0 OrElse RataA > 0 Then
                Dim Filtrata As New ArrayList
                For i As Integer = 1 To Lista.Count
                    If i >= RataDa AndAlso (RataA <= 0 OrElse i <= RataA) Then Filtrata.Add(Lista(i - 1))
                Next
                Return Filtrata
            End If
            Return Lista
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Sost holds up to 3 groups (month to move, day to move or blank = any, new month, new day or blank = same).
    Private Shared Function SostituisciData(ByVal D As Date, ByVal Sost As String()) As Date
        ' Sost must hold 12 entries, and both sources in CalcoloScadenze supply 12. A group
        ' applies only when both months parse, lie in 1-12, and the from-month equals D's month.
        ' The first group that applies wins.
        For g As Integer = 0 To 2
            Dim MDa, GDa, MA, GA As Integer
            If Not Integer.TryParse(If(Sost(g * 4), "").Trim, MDa) OrElse Not Integer.TryParse(If(Sost(g * 4 + 2), "").Trim, MA) Then Continue For
            If MDa < 1 OrElse MDa > 12 OrElse MA < 1 OrElse MA > 12 OrElse D.Month <> MDa Then Continue For
            ' A day to move that is blank, or zero or less, matches any day of the month.
            If Integer.TryParse(If(Sost(g * 4 + 1), "").Trim, GDa) AndAlso GDa > 0 AndAlso D.Day <> GDa Then Continue For
            ' When the new month comes before the old one, the year rolls over. Example: group
            ' "12", "", "1", "" turns 20241220 into 20250120. Group "1", "", "2", "31" turns
            ' 20240115 into 20240229 because of the clamp.
            Dim Anno As Integer = If(MA < MDa, D.Year + 1, D.Year)
            If Not Integer.TryParse(If(Sost(g * 4 + 3), "").Trim, GA) OrElse GA <= 0 Then GA = D.Day
            Return New Date(Anno, MA, Math.Min(GA, Date.DaysInMonth(Anno, MA)))
        Next
        Return D
    End Function
#End Region

#Region " Inserimento e modifica "
    ' Flag and Valore are not stored.
    Public Function InserisciModalitaPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoRate As TipoRate, ByVal TipologiaPagamento As String, ByVal Rate As Integer, ByVal Intervallo As Integer, ByVal ScadFineMese As Boolean, ByVal ScadGiornoScad As Integer, ByVal Sconto As Decimal, ByVal DivisioneIva As DistribuzioneIva, ByVal Flag As Boolean, ByVal PartenzaCalcoloRate As Integer, ByVal Valore As Integer, ByVal AliasCoGe As String, ByVal tipoSconto As tipoScontoPag,
                                               ByVal MeseDaSost1 As String, ByVal GgDaSost1 As String, ByVal MeseSost1 As String, ByVal GgSost1 As String, ByVal MeseDaSost2 As String, ByVal GgDaSost2 As String, ByVal MeseSost2 As String, ByVal GgSost2 As String, ByVal MeseDaSost3 As String, ByVal GgDaSost3 As String, ByVal MeseSost3 As String, ByVal GgSost3 As String,
                                               ByVal CodTrasm As String, ByVal PartenzaCalcoloRateMonth As Integer, ByVal IntervalloMonth As Integer, Optional ByVal DataXCalcScad As DataXCalcScad = FunzioniModalitaPagamento.DataXCalcScad.DataFattura, Optional ByVal BancaAppoggio As String = "", Optional ByVal PagaAutoScad As Boolean = False, Optional ByVal DataXCalcAutoPag As Integer = 0, Optional ByVal ModalitaCalcDataScad As ModalitaCalcDataScad = FunzioniModalitaPagamento.ModalitaCalcDataScad.DefModPag) As Boolean
        Try
            ' STATO is written as '' so the new term passes the active filter used by the
            ' retrieval methods. DITTA and PWUTENTE plus 33 repeated markers give 35 parameters,
            ' matching the 35 values passed below. Codice is stored as passed, and it is trimmed
            ' only when read back.
            Dim Cmd As New OdbcCommand("INSERT INTO an_modpag (DITTA, STATO, PWUTENTE, CODICE, DESCRIZIONE, TIPORATE, TIPOLOGIAPAGAMENTO, RATE, INTERVALLO, SCADFINEMESE, SCADGIORNOSCAD, SCONTO, DIVISIONEIVA, PARTENZACALCOLORATE, ALIASCOGE, TIPOSCONTO, MESEDASOST1, GGDASOST1, MESESOST1, GGSOST1, MESEDASOST2, GGDASOST2, MESESOST2, GGSOST2, MESEDASOST3, GGDASOST3, MESESOST3, GGSOST3, CODTRASM, PARTENZACALCOLORATEMONTH, INTERVALLOMONTH, DATAXCALCSCAD, BANCAAPPOGGIO, PAGAAUTOSCAD, DATAXCALCAUTOPAG, MODCALCDATASCAD) VALUES (?, '', ?" & String.Concat(Enumerable.Repeat(", ?", 33)) & ")", DBdata, DBdataTran)
            AggiungiValori(Cmd, Login.Azienda, Login.Utente, Codice, Descrizione, CInt(TipoRate), TipologiaPagamento, Rate, Intervallo, ScadFineMese, ScadGiornoScad, Sconto, CInt(DivisioneIva), PartenzaCalcoloRate, AliasCoGe, CInt(tipoSconto),
                           MeseDaSost1, GgDaSost1, MeseSost1, GgSost1, MeseDaSost2, GgDaSost2, MeseSost2, GgSost2, MeseDaSost3, GgDaSost3, MeseSost3, GgSost3, CodTrasm, PartenzaCalcoloRateMonth, IntervalloMonth, CInt(DataXCalcScad), BancaAppoggio, PagaAutoScad, DataXCalcAutoPag, CInt(ModalitaCalcDataScad))
            ' Succeeds only if exactly one row was inserted. Failures are logged and return False.
            Return Cmd.ExecuteNonQuery() = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ModificaModalitaPagamento(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Codice As String, ByVal Descrizione As String, ByVal TipoRate As TipoRate, ByVal TipologiaPagamento As String, ByVal Rate As Integer, ByVal Intervallo As Integer, ByVal ScadFineMese As Boolean, ByVal ScadGiornoScad As Integer, ByVal Sconto As Decimal, ByVal DivisioneIva As DistribuzioneIva, ByVal Flag As Boolean, ByVal PartenzaCalcoloRate As Integer, ByVal Valore As Integer, ByVal AliasCoGe As String, ByVal tipoSconto As tipoScontoPag,
                                              ByVal MeseDaSost1 As String, ByVal GgDaSost1 As String, ByVal MeseSost1 As String, ByVal GgSost1 As String, ByVal MeseDaSost2 As String, ByVal GgDaSost2 As String, ByVal MeseSost2 As String, ByVal GgSost2 As String, ByVal MeseDaSost3 As String, ByVal GgDaSost3 As String, ByVal MeseSost3 As String, ByVal GgSost3 As String,
                                              ByVal CodTrasm As String, ByVal PartenzaCalcoloRateMonth As Integer, ByVal IntervalloMonth As Integer, ByVal DataXCalcScad As DataXCalcScad, ByVal BancaAppoggio As String, ByVal PagaAutoScad As Boolean, ByVal DataXCalcAutoPag As Integer, ByVal ModalitaCalcDataScad As ModalitaCalcDataScad) As Boolean
        Try
            ' DITTA, STATO and CODICE are left unchanged. The WHERE clause filters only on the
            ' trimmed code, the 34th parameter, so every row with that code is updated.
            Dim Cmd As New OdbcCommand("UPDATE an_modpag SET PWUTENTE=?, DESCRIZIONE=?, TIPORATE=?, TIPOLOGIAPAGAMENTO=?, RATE=?, INTERVALLO=?, SCADFINEMESE=?, SCADGIORNOSCAD=?, SCONTO=?, DIVISIONEIVA=?, PARTENZACALCOLORATE=?, ALIASCOGE=?, TIPOSCONTO=?, MESEDASOST1=?, GGDASOST1=?, MESESOST1=?, GGSOST1=?, MESEDASOST2=?, GGDASOST2=?, MESESOST2=?, GGSOST2=?, MESEDASOST3=?, GGDASOST3=?, MESESOST3=?, GGSOST3=?, CODTRASM=?, PARTENZACALCOLORATEMONTH=?, INTERVALLOMONTH=?, DATAXCALCSCAD=?, BANCAAPPOGGIO=?, PAGAAUTOSCAD=?, DATAXCALCAUTOPAG=?, MODCALCDATASCAD=? WHERE CODICE=?", DBdata, DBdataTran)
            AggiungiValori(Cmd, Login.Utente, Descrizione, CInt(TipoRate), TipologiaPagamento, Rate, Intervallo, ScadFineMese, ScadGiornoScad, Sconto, CInt(DivisioneIva), PartenzaCalcoloRate, AliasCoGe, CInt(tipoSconto),
                           MeseDaSost1, GgDaSost1, MeseSost1, GgSost1, MeseDaSost2, GgDaSost2, MeseSost2, GgSost2, MeseDaSost3, GgDaSost3, MeseSost3, GgSost3, CodTrasm, PartenzaCalcoloRateMonth, IntervalloMonth, CInt(DataXCalcScad), BancaAppoggio, PagaAutoScad, DataXCalcAutoPag, CInt(ModalitaCalcDataScad), If(Codice, "").Trim)
            Return Cmd.ExecuteNonQuery() >= 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A Nothing value is bound as an empty string. Enums are passed as integers by the callers, so
    ''' they are stored as numbers.
    ''' </summary>
    Private Shared Sub AggiungiValori(ByVal Cmd As OdbcCommand, ParamArray Valori() As Object)
        For i As Integer = 0 To Valori.Length - 1
            Cmd.Parameters.AddWithValue("@P" & i, If(Valori(i), ""))
        Next
    End Sub
#End Region

End Class
