' Reads, writes and copies budget expense lines in dt_budget_spese on a connection and transaction
' that the caller supplies. The insert and update share one column list (ColBudget) and one value
' builder (ValoriBudget), and BudgetCmd binds the values as positional "?" parameters, so SQL and
' values line up by index. Every read goes through LeggiBudget, which keeps rows of the logged
' company or of no company and with an empty STATO, then fills a BudgetSpesa from the first row.
' Each public method logs any exception and returns False or an empty BudgetSpesa instead of
' throwing.
Imports System.Data.Odbc

Partial Public Class FunzioniAnagraficheCoge

    Public Enum Ricl_Bilancio As Integer
        nonRiclassificato_NoRicl = 0
        Primo_Ricl = 1
        Secondo_Ricl = 2
        Terzo_Ricl = 3
    End Enum

    ''' <summary>
    ''' The order here must match ValoriBudget one for one: both hold 45 entries, and a new column
    ''' needs its value at the same index. CHIAVE, DITTA and STATO are not listed, so the update
    ''' never changes them and the insert writes DITTA and STATO itself.
    ''' </summary>
    Private Shared ReadOnly ColBudget As String() = ("CONTO,ANNO,TIPO,MESE01,MESE02,MESE03,MESE04,MESE05,MESE06,MESE07,MESE08,MESE09,MESE10,MESE11,MESE12,SALDATO01,SALDATO02,SALDATO03,SALDATO04,SALDATO05,SALDATO06,SALDATO07,SALDATO08,SALDATO09,SALDATO10,SALDATO11,SALDATO12," &
        "BANCA,CODGRUPPO,TIPOPOSTICIPOSCAD,POSTICIPOSCAD,SEGNO,USAINCASHFLOW,DESCRIZIONE,CENTRODICOSTO,VOCEDICOSTO,FORNITORE,UTENTECREAZIONE,DATACREAZIONE,REVISIONE,DATAULTIMASEGNALAZIONE,CONTOCASHFLOW,MODRIPORTAINCASHFLOW,TIPOVALORIZZAZIONE,NOTA").Split(","c)

    ''' <summary>
    ''' Appending "" turns a Nothing string into "", so text columns get an empty string rather than
    ''' NULL. Enums are sent as their Integer values, and Booleans are left for BudgetCmd to
    ''' convert.
    ''' </summary>
    Private Shared Function ValoriBudget(ByVal B As BudgetSpesa) As Object()
        With B
            Return New Object() { .Conto & "", .Anno, CInt(.Tipo), .Mese01, .Mese02, .Mese03, .Mese04, .Mese05, .Mese06, .Mese07, .Mese08, .Mese09, .Mese10, .Mese11, .Mese12,
                .Saldato01, .Saldato02, .Saldato03, .Saldato04, .Saldato05, .Saldato06, .Saldato07, .Saldato08, .Saldato09, .Saldato10, .Saldato11, .Saldato12,
                .Banca & "", .CodGruppo & "", CInt(.TipoPosticipoScad), .PosticipoScad, CInt(.Segno), .UsaInCashflow, .Descrizione & "", .CentroDiCosto & "", .VoceDiCosto & "", .Fornitore & "",
                .UtenteCreazione & "", .DataCreazione, .Revisione, .DataUltimaSegnalazione, .ContoCashflow & "", CInt(.ModRiportaInCashflow), CInt(.TipoValoriz), .Nota & ""}
        End With
    End Function

    ''' <summary>
    ''' Every parameter is named "?" because ODBC binds by position, so the order of Valori alone
    ''' decides which placeholder each value fills.
    ''' </summary>
    Private Shared Function BudgetCmd(ByVal Sql As String, ByRef DB As OdbcConnection, ByRef Tran As OdbcTransaction, ParamArray Valori As Object()) As OdbcCommand
        Dim Cmd As New OdbcCommand(Sql, DB, Tran)
        For Each V As Object In Valori
            ' Booleans are stored as 1 or 0. A Nothing value is sent as DBNull.
            If TypeOf V Is Boolean Then V = If(CBool(V), 1, 0)
            Cmd.Parameters.AddWithValue("?", If(V, DBNull.Value))
        Next
        Return Cmd
    End Function

    ' Fills a BudgetSpesa from the row the enumerator is on (dt_budget_spese); MoveNext comes first.
    Private Function RiempiStrutturaBudgetSpesa(ByVal Righe As IEnumerator) As BudgetSpesa
        Dim R As DataRow = CType(Righe.Current, DataRow)
        ' S gives "" for a column the table lacks or a NULL value, and D gives 0 for anything not
        ' numeric. A missing or NULL column therefore loads as 0, "" or False instead of failing.
        Dim S = Function(C As String) If(R.Table.Columns.Contains(C) AndAlso Not IsDBNull(R(C)), R(C).ToString, "")
        Dim D = Function(C As String) If(IsNumeric(S(C)), CDec(S(C)), 0D)
        Dim B As New BudgetSpesa
        With B
            .Chiave = CInt(D("CHIAVE")) : .Conto = S("CONTO") : .Anno = CInt(D("ANNO")) : .Tipo = CType(CInt(D("TIPO")), TelnoVan.TelnoVan.Periodo)
            .Mese01 = D("MESE01") : .Mese02 = D("MESE02") : .Mese03 = D("MESE03") : .Mese04 = D("MESE04") : .Mese05 = D("MESE05") : .Mese06 = D("MESE06")
            .Mese07 = D("MESE07") : .Mese08 = D("MESE08") : .Mese09 = D("MESE09") : .Mese10 = D("MESE10") : .Mese11 = D("MESE11") : .Mese12 = D("MESE12")
            ' Any nonzero stored value counts as settled. A stored 1 gives True, while NULL
            ' becomes 0 and gives False.
            .Saldato01 = D("SALDATO01") <> 0 : .Saldato02 = D("SALDATO02") <> 0 : .Saldato03 = D("SALDATO03") <> 0 : .Saldato04 = D("SALDATO04") <> 0 : .Saldato05 = D("SALDATO05") <> 0 : .Saldato06 = D("SALDATO06") <> 0
            .Saldato07 = D("SALDATO07") <> 0 : .Saldato08 = D("SALDATO08") <> 0 : .Saldato09 = D("SALDATO09") <> 0 : .Saldato10 = D("SALDATO10") <> 0 : .Saldato11 = D("SALDATO11") <> 0 : .Saldato12 = D("SALDATO12") <> 0
            .Banca = S("BANCA") : .CodGruppo = S("CODGRUPPO") : .TipoPosticipoScad = CType(CInt(D("TIPOPOSTICIPOSCAD")), FunzioniCashflow.TipoPosticipoScadenze) : .PosticipoScad = CInt(D("POSTICIPOSCAD"))
            .Segno = CType(CInt(D("SEGNO")), FunzioniCashflow.Segno) : .UsaInCashflow = D("USAINCASHFLOW") <> 0 : .Descrizione = S("DESCRIZIONE")
            .CentroDiCosto = S("CENTRODICOSTO") : .VoceDiCosto = S("VOCEDICOSTO") : .Fornitore = S("FORNITORE") : .UtenteCreazione = S("UTENTECREAZIONE")
            .DataCreazione = CInt(D("DATACREAZIONE")) : .Revisione = CInt(D("REVISIONE")) : .DataUltimaSegnalazione = CInt(D("DATAULTIMASEGNALAZIONE")) : .ContoCashflow = S("CONTOCASHFLOW")
            .ModRiportaInCashflow = CType(CInt(D("MODRIPORTAINCASHFLOW")), ModRiportoCashflow) : .TipoValoriz = CType(CInt(D("TIPOVALORIZZAZIONE")), TipoValorizzazioneBudget) : .Nota = S("NOTA")
        End With
        B.RicalcolaTotalePrevisto()
        Return B
    End Function

    Private Function LeggiBudget(ByRef DB As OdbcConnection, ByRef Tran As OdbcTransaction, ByVal Filtro As String, ParamArray Valori As Object()) As BudgetSpesa
        Dim Dt As New DataTable
        ' The company value comes first because the DITTA "?" in the fixed WHERE prefix comes
        ' before any placeholder in Filtro.
        Dim Par As New List(Of Object) From {Login.Azienda & ""}
        Par.AddRange(Valori)
        ' Rows with a NULL or empty DITTA are visible to every company. Rows cancelled by
        ' EliminaBudget (STATO 'A') are hidden.
        Call New OdbcDataAdapter(BudgetCmd("SELECT * FROM dt_budget_spese WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='') AND " & Filtro, DB, Tran, Par.ToArray)).Fill(Dt)
        ' When no row matches, callers get an empty BudgetSpesa. EliminaBudget and CopiaBudget
        ' read a Chiave of 0 or less as not found.
        If Dt.Rows.Count = 0 Then Return New BudgetSpesa
        ' MoveNext is needed to place the enumerator on the first row. If several rows match, only
        ' that first one is returned, so the order set in Filtro decides the result.
        Dim E As IEnumerator = Dt.Rows.GetEnumerator : E.MoveNext()
        Return RiempiStrutturaBudgetSpesa(E)
    End Function

    Public Function RecuperaBudgetSpesa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer) As BudgetSpesa
        Try
            Return LeggiBudget(DBData, DBDataTran, "CHIAVE=?", Chiave)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New BudgetSpesa
        End Try
    End Function

    ' The budget line of the year with the same account, cost centre, cost item and supplier;
    ' ChiaveEsclusa > 0 leaves that key out, Revisione < 0 takes the highest revision.
    Public Function RecuperaBudgetSpesaDaParametriAnno(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Anno As Integer, ByVal Conto As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Fornitore As String, ByVal ChiaveEsclusa As Integer, ByVal Revisione As Integer) As BudgetSpesa
        Try
            ' COALESCE lets a NULL column match an empty, trimmed argument. With Revisione below 0
            ' there is no revision filter, and the descending order with LIMIT 1 picks the
            ' highest: revisions 0, 1 and 2 give 2. A Revisione of 0 or more is added as a
            ' literal.
            Return LeggiBudget(DBData, DBDataTran, "ANNO=? AND COALESCE(CONTO,'')=? AND COALESCE(CENTRODICOSTO,'')=? AND COALESCE(VOCEDICOSTO,'')=? AND COALESCE(FORNITORE,'')=? AND CHIAVE<>?" & If(Revisione >= 0, " AND REVISIONE=" & Revisione, "") & " ORDER BY REVISIONE DESC LIMIT 1",
                               Anno, (Conto & "").Trim, (CentroDiCosto & "").Trim, (VoceDiCosto & "").Trim, (Fornitore & "").Trim, ChiaveEsclusa)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return New BudgetSpesa
        End Try
    End Function

    Public Function InserisciBudgetSpesa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Budget As BudgetSpesa) As Boolean
        Try
            ' Missing creation data is filled in before the values are built. The date is an
            ' eight-digit yyyyMMdd integer.
            If (Budget.UtenteCreazione & "").Trim = "" Then Budget.UtenteCreazione = Login.Utente
            If Budget.DataCreazione <= 0 Then Budget.DataCreazione = CInt(Date.Today.ToString("yyyyMMdd"))
            Dim Par As New List(Of Object) From {Login.Azienda & ""}
            Par.AddRange(ValoriBudget(Budget))
            ' The SQL has one "?" for DITTA, the literal '' for STATO, and 45 ",?" for ColBudget,
            ' which matches the 46 values in Par. Success means exactly one row was inserted.
            Return BudgetCmd("INSERT INTO dt_budget_spese (DITTA,STATO," & String.Join(",", ColBudget) & ") VALUES (?,''" & String.Concat(Enumerable.Repeat(",?", ColBudget.Length)) & ")", DBData, DBDataTran, Par.ToArray).ExecuteNonQuery() = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Public Function ModificaBudgetSpesa(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Budget As BudgetSpesa) As Boolean
        Try
            ' The collection initializer adds Chiave after the ValoriBudget values, so it fills
            ' the final "?" in WHERE CHIAVE=?. Join gives "CONTO=?,...,NOTA" and the last "=?" is
            ' appended.
            Dim Par As New List(Of Object)(ValoriBudget(Budget)) From {Budget.Chiave}
            Return BudgetCmd("UPDATE dt_budget_spese SET " & String.Join("=?,", ColBudget) & "=? WHERE CHIAVE=?", DBData, DBDataTran, Par.ToArray).ExecuteNonQuery() >= 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Definitiva: the row is deleted, otherwise marked cancelled (STATO='A'); AncheRevisioni: the
    ' other revisions of the same line (year, account, centre, item, supplier) go with it.
    Public Function EliminaBudget(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, Optional ByVal Definitiva As Boolean = True, Optional ByVal AncheRevisioni As Boolean = False) As Boolean
        Try
            Dim Filtro As String = "CHIAVE=?"
            ' The line is read through LeggiBudget, so a row already cancelled returns an empty
            ' BudgetSpesa. The revision filter is then skipped and only CHIAVE is matched.
            Dim B As BudgetSpesa = RecuperaBudgetSpesa(DBData, DBDataTran, Chiave)
            Dim Par As New List(Of Object) From {Chiave}
            If AncheRevisioni AndAlso B.Chiave > 0 Then
                ' Par adds the five values in the same order as these placeholders, after the
                ' Chiave used by the first "?".
                Filtro = "(CHIAVE=? OR (ANNO=? AND COALESCE(CONTO,'')=? AND COALESCE(CENTRODICOSTO,'')=? AND COALESCE(VOCEDICOSTO,'')=? AND COALESCE(FORNITORE,'')=?))"
                Par.AddRange({B.Anno, B.Conto & "", B.CentroDiCosto & "", B.VoceDiCosto & "", B.Fornitore & ""})
            End If
            ' With Definitiva False, the row stays but STATO 'A' hides it from every read in this
            ' file. Any count of one or more affected rows counts as success.
            Return BudgetCmd(If(Definitiva, "DELETE FROM dt_budget_spese", "UPDATE dt_budget_spese SET STATO='A'") & " WHERE " & Filtro, DBData, DBDataTran, Par.ToArray).ExecuteNonQuery() >= 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Copies a budget line to Anno / Revisione with the given keys, every month changed by PercVariaz percent.
    Public Function CopiaBudget(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal Chiave As Integer, ByVal Anno As Integer, ByVal Conto As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, ByVal Fornitore As String, ByVal PercVariaz As Decimal, ByVal Descrizione As String, ByVal UsaInCashflow As Boolean, ByVal ContoCashflow As String, ByVal TipoValorizzazione As TipoValorizzazioneBudget, ByVal Revisione As Integer) As Boolean
        Try
            Dim B As BudgetSpesa = RecuperaBudgetSpesa(DBData, DBDataTran, Chiave)
            If B.Chiave <= 0 Then Return False
            ' The factor is applied to each month and rounded to 2 decimals. For example,
            ' PercVariaz 10 gives F = 1.1, and 1234.56 becomes 1358.016, rounded to 1358.02.
            ' Math.Round on Decimal rounds halves to even, and PercVariaz -100 zeroes every month.
            Dim F As Decimal = 1 + PercVariaz / 100
            With B
                .Mese01 = Math.Round(.Mese01 * F, 2) : .Mese02 = Math.Round(.Mese02 * F, 2) : .Mese03 = Math.Round(.Mese03 * F, 2) : .Mese04 = Math.Round(.Mese04 * F, 2) : .Mese05 = Math.Round(.Mese05 * F, 2) : .Mese06 = Math.Round(.Mese06 * F, 2)
                .Mese07 = Math.Round(.Mese07 * F, 2) : .Mese08 = Math.Round(.Mese08 * F, 2) : .Mese09 = Math.Round(.Mese09 * F, 2) : .Mese10 = Math.Round(.Mese10 * F, 2) : .Mese11 = Math.Round(.Mese11 * F, 2) : .Mese12 = Math.Round(.Mese12 * F, 2)
                ' The copy starts with no month settled and, further down, with no last notice
                ' date, whatever the source held.
                .Saldato01 = False : .Saldato02 = False : .Saldato03 = False : .Saldato04 = False : .Saldato05 = False : .Saldato06 = False
                .Saldato07 = False : .Saldato08 = False : .Saldato09 = False : .Saldato10 = False : .Saldato11 = False : .Saldato12 = False
                .Anno = Anno : .Conto = Conto : .CentroDiCosto = CentroDiCosto : .VoceDiCosto = VoceDiCosto : .Fornitore = Fornitore : .Descrizione = Descrizione
                .UsaInCashflow = UsaInCashflow : .ContoCashflow = ContoCashflow : .TipoValoriz = TipoValorizzazione : .Revisione = Revisione
                .UtenteCreazione = Login.Utente : .DataCreazione = CInt(Date.Today.ToString("yyyyMMdd")) : .DataUltimaSegnalazione = 0
            End With
            ' The copy goes in as a new row through InserisciBudgetSpesa, which does not write
            ' CHIAVE, so the source row is left unchanged.
            Return InserisciBudgetSpesa(DBData, DBDataTran, B)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
