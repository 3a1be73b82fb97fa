' Writes and reads the general-ledger, VAT and analytic accounting rows of a sales invoice, kept
' in dt_fatven_coge, dt_fatven_coim and dt_fatven_coan. It also marks sold assets as disposed and
' computes the withholding total. The SQL written here runs through FvCmd on the caller's
' connection and transaction, so nothing in this file commits. Failures are logged and reported as
' False, -1 or Nothing, and the caller decides whether to roll back. Rows are scoped to
' Login.Azienda, and rows whose DITTA is NULL or empty match as well.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ' Command on the caller's connection/transaction with positional "?" values.
    Private Function FvCmd(ByRef DB As OdbcConnection, ByRef Tran As OdbcTransaction, ByVal Sql As String, ByVal ParamArray Valori() As Object) As OdbcCommand
        ' The overloads without a transaction pass Nothing as Tran to this command.
        Dim Cmd As New OdbcCommand(Sql, DB, Tran)
        For Each V As Object In Valori
            ' ODBC markers are positional, so the order of Valori must follow the order of the "?"
            ' marks in Sql. A Nothing value is bound as "", so {Nothing, 5} binds "" and 5.
            Cmd.Parameters.AddWithValue("?", If(V, ""))
        Next
        Return Cmd
    End Function

    Private Function FvTabella(ByRef DB As OdbcConnection, ByRef Tran As OdbcTransaction, ByVal Sql As String, ByVal ParamArray Valori() As Object) As DataTable
        Dim Dt As New DataTable
        ' Reads go through the same command, so they run inside the caller's transaction when one
        ' is given.
        Call New OdbcDataAdapter(FvCmd(DB, Tran, Sql, Valori)).Fill(Dt)
        Return Dt
    End Function

    Private Shared Function FvS(ByVal R As DataRow, ByVal C As String) As String
        ' A missing column and a DBNull value both give "". A column absent from SELECT *
        ' therefore never throws.
        Return If(R.Table.Columns.Contains(C) AndAlso Not IsDBNull(R(C)), R(C).ToString, "")
    End Function

    Private Shared Function FvD(ByVal R As DataRow, ByVal C As String) As Decimal
        ' Empty or non-numeric text gives 0. Numeric text is parsed with the current culture's
        ' rules.
        Return If(IsNumeric(FvS(R, C)), CDec(FvS(R, C)), 0D)
    End Function

    Private Function calcDatiCOGEFatVen_DeleteDati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattura As Integer) As Boolean
        Try
            ' The VAT rows are deleted first, then the ledger rows, both for the same company and
            ' invoice key.
            For Each T As String In {"dt_fatven_coim", "dt_fatven_coge"}
                FvCmd(DBdata, DBdataTran, "DELETE FROM " & T & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=?", Login.Azienda & "", KFattura).ExecuteNonQuery()
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any rows already deleted stay deleted inside the caller's transaction, which must be
            ' rolled back to undo them.
            Return False
        End Try
    End Function

    ' One general-ledger row of the invoice (customer, revenue or payment-discount row); returns its key, -1 on error.
    Private Function calcDatiCOGEFatVen_insertDati(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattura As Integer, ByVal ContoClie As String, ByVal Contropartita As String,
                                                   ByVal Importo As Decimal, ByVal Imposta As Decimal, ByVal CodIva As String, ByVal ContoIva As String, ByVal Omaggio As Boolean, ByVal ScPag As Boolean,
                                                   ByVal ImportoVa As Decimal, ByVal ImpostaVa As Decimal) As Integer
        ' Extra names three columns and the array holds three values in the same order. The
        ' booleans are stored as 1 or 0.
        Return FvInsCoge(DBdata, DBdataTran, "dt_fatven_coge", "CONTOCLIE,OMAGGIO,SCPAG,", {ContoClie & "", If(Omaggio, 1, 0), If(ScPag, 1, 0)}, KFattura, Contropartita, Importo, Imposta, CodIva, ContoIva, ImportoVa, ImpostaVa)
    End Function

    ' One VAT row of the invoice; StornoAcc marks the free-goods reversals.
    Private Function calcDatiCOGEFatVen_insertDatiImp(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFattura As Integer, ByVal ContoClie As String, ByVal Contropartita As String,
                                                      ByVal Importo As Decimal, ByVal Imposta As Decimal, ByVal CodIva As String, ByVal ContoIva As String, ByVal StornoAcc As Boolean, ByVal ScPag As Boolean,
                                                      ByVal ImportoVa As Decimal, ByVal ImpostaVa As Decimal) As Integer
        ' Same pattern as the ledger insert, with a single extra column, STORNOACC, stored as 1 or
        ' 0.
        Return FvInsCoge(DBdata, DBdataTran, "dt_fatven_coim", "STORNOACC,", {If(StornoAcc, 1, 0)}, KFattura, Contropartita, Importo, Imposta, CodIva, ContoIva, ImportoVa, ImpostaVa)
    End Function

    Private Function FvInsCoge(ByRef DB As OdbcConnection, ByRef Tran As OdbcTransaction, ByVal Tabella As String, ByVal Extra As String, ByVal ValExtra() As Object, ByVal KFattura As Integer, ByVal Contropartita As String,
                               ByVal Importo As Decimal, ByVal Imposta As Decimal, ByVal CodIva As String, ByVal ContoIva As String, ByVal ImportoVa As Decimal, ByVal ImpostaVa As Decimal) As Integer
        Try
            ' These first four values fill the USERINUSE, PWUTENTE, PWPROGRAMMA and DITTA markers,
            ' which are written literally in VALUES.
            Dim Valori As New List(Of Object) From {Login.SessionID & "", Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & ""}
            Valori.AddRange(ValExtra)
            ' Math.Round on Decimal with two places uses banker's rounding, so 2.345 becomes 2.34.
            ' The analytic split uses away-from-zero rounding instead.
            Valori.AddRange({KFattura, Contropartita & "", CodIva & "", ContoIva & "", Math.Round(Importo, 2), Math.Round(Imposta, 2), Math.Round(ImportoVa, 2), Math.Round(ImpostaVa, 2)})
            ' The four leading values already have their own markers, so only Count - 4 more are
            ' added. For a ledger row that is 15 values and 11 markers, matching the 3 extra and 8
            ' fixed columns after CHIAVE.
            Dim Sql As String = "INSERT INTO " & Tabella & " (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE," & Extra & "KFATTURA,CONTROPARTITA,CODIVA,CONTOIVA,IMPORTO,IMPOSTA,IMPORTOVA,IMPOSTAVA)" &
                " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM " & Tabella & " AS NEWK)," & String.Join(",", Enumerable.Repeat("?", Valori.Count - 4)) & ")"
            ' Exactly one inserted row is accepted. Anything else becomes an error and returns -1.
            If FvCmd(DB, Tran, Sql, Valori.ToArray).ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_" & Tabella)
            ' The new key is read back as the highest CHIAVE whose USERINUSE holds this session
            ' ID. The "0" prefix turns an empty result into 0, while "05" becomes 5.
            Return CInt("0" & FvCmd(DB, Tran, "SELECT MAX(CHIAVE) FROM " & Tabella & " WHERE USERINUSE=?", Login.SessionID & "").ExecuteScalar & "")
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' -1 cannot be a key produced by MAX(CHIAVE)+1 starting at 1, so callers can tell
            ' failure apart.
            Return -1
        End Try
    End Function

    Public Function RecuperaListaCoGeFattura(ByRef DBData As OdbcConnection, ByVal KFattura As Integer) As ArrayList
        ' Passes Nothing as the transaction, so the read runs outside any transaction.
        Return RecuperaListaCoGeFattura(DBData, Nothing, KFattura)
    End Function

    Public Function RecuperaListaCoGeFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattura As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList
            ' Ordering by CHIAVE returns the rows in the order their keys were assigned.
            For Each R As DataRow In FvTabella(DBData, DBDataTran, "SELECT * FROM dt_fatven_coge WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=? ORDER BY CHIAVE", Login.Azienda & "", KFattura).Rows
                ' Flags stored as 1 or 0 are read back as True for any nonzero value.
                Lista.Add(New CoGeFattura With {.Chiave = FvD(R, "CHIAVE"), .KFattura = FvD(R, "KFATTURA"), .ContoClie = FvS(R, "CONTOCLIE"), .Contropartita = FvS(R, "CONTROPARTITA"), .CodIva = FvS(R, "CODIVA"),
                          .ContoIva = FvS(R, "CONTOIVA"), .Importo = FvD(R, "IMPORTO"), .Imposta = FvD(R, "IMPOSTA"), .ImportoVa = FvD(R, "IMPORTOVA"), .ImpostaVA = FvD(R, "IMPOSTAVA"),
                          .Omaggio = FvD(R, "OMAGGIO") <> 0, .ScPag = FvD(R, "SCPAG") <> 0})
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing signals a failed read, which keeps it apart from an empty list for an
            ' invoice with no rows.
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaCoGeImposteFat(ByRef DBData As OdbcConnection, ByVal KFattura As Integer) As ArrayList
        Return RecuperaListaCoGeImposteFat(DBData, Nothing, KFattura)
    End Function

    Public Function RecuperaListaCoGeImposteFat(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattura As Integer) As ArrayList
        Try
            Dim Lista As New ArrayList
            ' Same filtering and ordering as the ledger rows, on the VAT table.
            For Each R As DataRow In FvTabella(DBData, DBDataTran, "SELECT * FROM dt_fatven_coim WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=? ORDER BY CHIAVE", Login.Azienda & "", KFattura).Rows
                Lista.Add(New CoGeImposteFat With {.Chiave = FvD(R, "CHIAVE"), .KFattura = FvD(R, "KFATTURA"), .CodIva = FvS(R, "CODIVA"), .ContoIva = FvS(R, "CONTOIVA"), .Importo = FvD(R, "IMPORTO"),
                          .Imposta = FvD(R, "IMPOSTA"), .ImportoVa = FvD(R, "IMPORTOVA"), .ImpostaVA = FvD(R, "IMPOSTAVA"), .StornoAcc = FvD(R, "STORNOACC") <> 0})
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    Public Function RecuperaListaCoAnFattura(ByRef DBData As OdbcConnection, ByVal KFattura As Integer) As ArrayList
        Return RecuperaListaCoAnFattura(DBData, Nothing, KFattura)
    End Function

    Public Function RecuperaListaCoAnFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattura As Integer, Optional ByVal EscludiContoClie As Boolean = False) As ArrayList
        Try
            Dim Lista As New ArrayList
            ' EscludiContoClie keeps only rows with an empty CONTOCLIE. Rows written by
            ' calcDatiCOANFatVen store '' there, so they always pass.
            Dim Sql As String = "SELECT * FROM dt_fatven_coan WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=?" & If(EscludiContoClie, " AND CONTOCLIE=''", "") & " ORDER BY CHIAVE"
            For Each R As DataRow In FvTabella(DBData, DBDataTran, Sql, Login.Azienda & "", KFattura).Rows
                Lista.Add(New CoAnFattura With {.Chiave = FvD(R, "CHIAVE"), .KFattura = FvD(R, "KFATTURA"), .DataCompetenza = FvD(R, "DATACOMPETENZA"), .ContoClie = FvS(R, "CONTOCLIE"), .Contropartita = FvS(R, "CONTROPARTITA"),
                          .CentroDiCosto = FvS(R, "CENTRODICOSTO"), .VoceDiCosto = FvS(R, "VOCEDICOSTO"), .Importo = FvD(R, "IMPORTO"), .ImportoVa = FvD(R, "IMPORTOVA")})
            Next
            Return Lista
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ' The analytic rows grouped by their counter account (trimmed).
    Public Function RecuperaListaCoAnFatturaRaggrConto(ByRef DBData As OdbcConnection, ByVal KFattura As Integer, ByVal EscludiContoClie As Boolean) As Dictionary(Of String, ArrayList)
        Return RecuperaListaCoAnFatturaRaggrConto(DBData, Nothing, KFattura, EscludiContoClie)
    End Function

    Public Function RecuperaListaCoAnFatturaRaggrConto(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByVal KFattura As Integer, ByVal EscludiContoClie As Boolean) As Dictionary(Of String, ArrayList)
        ' A failed read returns Nothing. An invoice without rows gives an empty dictionary.
        Dim Righe As ArrayList = RecuperaListaCoAnFattura(DBData, DBDataTran, KFattura, EscludiContoClie)
        If Righe Is Nothing Then Return Nothing
        Dim Lista As New Dictionary(Of String, ArrayList)
        For Each R As CoAnFattura In Righe
            ' The key is trimmed and Nothing counts as "", so " 4010 " and "4010" land in the same
            ' group.
            Dim K As String = (R.Contropartita & "").Trim
            If Not Lista.ContainsKey(K) Then Lista.Add(K, New ArrayList)
            Lista(K).Add(R)
        Next
        Return Lista
    End Function

    ' Analytic split of the invoice: one dt_fatven_coan row per account/cost centre/cost item, net of payment discount.
    Public Function calcDatiCOANFatVen(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByRef objFatVen As TestataFatturaVendita, ByVal RigheFatturaVendita As ArrayList) As Boolean
        Try
            ' Existing analytic rows are removed first, so running this again replaces the split
            ' instead of adding to it.
            FvCmd(DBdata, DBdataTran, "DELETE FROM dt_fatven_coan WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND KFATTURA=?", Login.Azienda & "", objFatVen.Chiave).ExecuteNonQuery()
            Dim Gruppi As New Dictionary(Of String, Decimal())
            For Each Riga As RigaFattura In RigheFatturaVendita
                ' Free-goods rows and rows without a product account take no part in the split.
                If Riga.Omaggio OrElse (Riga.ContoProdotto & "").Trim = "" Then Continue For
                ' The key joins account, cost centre and cost item with tabs, for example
                ' "4010<tab>CC1<tab>". The same tabs split it apart again before the insert.
                Dim K As String = Riga.ContoProdotto.Trim & vbTab & (Riga.CentroDiCosto & "").Trim & vbTab & (Riga.VoceDiCosto & "").Trim
                If Not Gruppi.ContainsKey(K) Then Gruppi.Add(K, {0D, 0D})
                ' Each row is rounded to cents away from zero before summing, and its payment
                ' discount is subtracted. Two rows of 10.005 therefore give 20.02, not 20.01.
                Gruppi(K)(0) += Math.Round(Riga.VaTot, 2, MidpointRounding.AwayFromZero) - Math.Round(Riga.VaScontoPag, 2, MidpointRounding.AwayFromZero)
                Gruppi(K)(1) += Math.Round(Riga.VaTotVa, 2, MidpointRounding.AwayFromZero) - Math.Round(Riga.VaScontoPagVa, 2, MidpointRounding.AwayFromZero)
            Next
            For Each G In Gruppi
                ' A group whose two totals are both zero writes no row.
                If G.Value(0) = 0 AndAlso G.Value(1) = 0 Then Continue For
                ' P(0), P(1) and P(2) are the account, cost centre and cost item. An empty centre
                ' or item comes back as "".
                Dim P() As String = G.Key.Split(vbTab)
                Dim Sql As String = "INSERT INTO dt_fatven_coan (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KFATTURA,CONTOCLIE,CONTROPARTITA,CENTRODICOSTO,VOCEDICOSTO,DATACOMPETENZA,IMPORTO,IMPORTOVA)" &
                    " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_coan AS NEWK),?,'',?,?,?,?,?,?)"
                ' After the four session values come KFATTURA, CONTROPARTITA, CENTRODICOSTO,
                ' VOCEDICOSTO, DATACOMPETENZA and the two totals. CONTOCLIE is the literal ''. The
                ' totals are not rounded again because their parts already were.
                If FvCmd(DBdata, DBdataTran, Sql, Login.SessionID & "", Login.Utente & "", Login.ApplicazioneDelTab & "", Login.Azienda & "", objFatVen.Chiave, P(0), P(1), P(2),
                         objFatVen.DataCompetenza, G.Value(0), G.Value(1)).ExecuteNonQuery <> 1 Then Throw New Exception("er_insert_dt_fatven_coan_" & objFatVen.Chiave)
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Sale of assets: rows whose product is an asset (an_prod_cesp) mark it as disposed with this invoice.
    Public Function calcDatiCespFatVen(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef DBdataRead As OdbcConnection, ByRef objFatVen As TestataFatturaVendita, ByVal RigheFatturaVendita As ArrayList) As Boolean
        Try
            For Each Riga As RigaFattura In RigheFatturaVendita
                ' Rows without a product are skipped. A product that is not in an_prod_cesp
                ' matches no row and raises no error.
                If (Riga.Prodotto & "").Trim = "" Then Continue For
                ' The disposal amount is VaTotVa minus VaScontoPagVa, rounded to two places. When
                ' the same product appears on several rows, the last row's amount overwrites the
                ' earlier ones.
                FvCmd(DBdata, DBdataTran, "UPDATE an_prod_cesp SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,ALIENATO=1,DATAALIENAZIONE=?,IMPORTOALIENAZIONE=?,RIFALIENAZIONE=? WHERE CODICEPRODOTTO=? AND (DITTA IS NULL OR DITTA='' OR DITTA=?)",
                      Login.Utente & "", objFatVen.DataFattura, Math.Round(Riga.VaTotVa - Riga.VaScontoPagVa, 2), (objFatVen.NumeroFattura & "").Trim, Riga.Prodotto.Trim, Login.Azienda & "").ExecuteNonQuery()
            Next
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Withholding total of the header: each row with a withholding code contributes its taxable share times the rate.
    Public Function CalcValoreRitenuta(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByRef objFatVen As TestataFatturaVendita, ByVal RigheFatturaVendita As ArrayList) As Boolean
        Try
            Dim FA As New FunzioniAnagrafiche(Login)
            Dim Totale As Decimal = 0
            For Each Riga As RigaFattura In RigheFatturaVendita
                ' Rows without a withholding code and free-goods rows add nothing.
                If (Riga.CodRitenuta & "").Trim = "" OrElse Riga.Omaggio Then Continue For
                Dim Rit As FunzioniAnagrafiche.RitenutaAcconto = FA.RecuperaRitenutaAccontoDaCodice(DBdata, DBdataTran, Riga.CodRitenuta.Trim)
                ' An empty code in the lookup result means the code was not found. That aborts the
                ' calculation and leaves TotRitenuta unchanged.
                If (Rit.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaRitenutaAccontoDaCodice_" & Riga.CodRitenuta)
                Dim Imponibile As Decimal = Riga.VaTot - Riga.VaScontoPag
                ' A taxable share of zero means the full net amount is taxable. With 1000 net, a
                ' 50% share and a 20% rate, the share gives 500 and the rate gives 100.
                If Rit.PercentualeImponibile <> 0 Then Imponibile = Imponibile * Rit.PercentualeImponibile / 100
                Totale += Imponibile * Rit.Percentuale / 100
            Next
            ' Only the total is rounded, away from zero, so row fractions add up before rounding.
            ' Only the header object changes, and nothing is written to the database.
            objFatVen.TotRitenuta = Math.Round(Totale, 2, MidpointRounding.AwayFromZero)
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' Sets account, cost centre and cost item of one invoice row; optionally recalculates the header.
    Public Function ModificaRigaFatturaVenditaDatiCoge(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal ChiaveRiga As Integer, ByVal ContoStandard As String, ByVal CentroDiCosto As String, ByVal VoceDiCosto As String, Optional ByVal AggiornaTestata As Boolean = True) As Boolean
        Try
            ' Exactly one row must match ChiaveRiga, otherwise the change fails.
            If FvCmd(DBdata, DBdataTran, "UPDATE dt_fatven_rows SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,CONTOPRODOTTO=?,CENTRODICOSTO=?,VOCEDICOSTO=? WHERE CHIAVE=?",
                     Login.Utente & "", ContoStandard & "", CentroDiCosto & "", VoceDiCosto & "", ChiaveRiga).ExecuteNonQuery <> 1 Then Throw New Exception("er_ModificaRigaFatturaVenditaDatiCoge_" & ChiaveRiga)
            If AggiornaTestata Then
                ' The invoice key is read from the row just updated. The "0" prefix turns a
                ' missing value into 0.
                Dim KFatt As Integer = CInt("0" & FvCmd(DBdata, DBdataTran, "SELECT CHIAVEFATTURA FROM dt_fatven_rows WHERE CHIAVE=?", ChiaveRiga).ExecuteScalar & "")
                ' The header is recalculated inside the same transaction, and a failure here makes
                ' the whole change return False.
                If Not AggiornaTestataFatturaVendita(DBdata, DBdataTran, KFatt, False, "modificarigadaticoge", True, True, False, True) Then Throw New Exception("er_AggiornaTestataFatturaVendita_" & KFatt)
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
