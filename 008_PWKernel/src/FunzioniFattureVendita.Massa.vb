' Selects unbilled sales DDTs of the current company through one shared query fragment and groups
' them by billing customer, causale and a payment key built by FvChiaveModPag.
' RecuperaRigheAZeroDaFatt rebuilds the same key from a combination string to find DDTs and their
' orders that carry zero-price rows. SuddividiVociCoan writes a manual analytic split inside the
' caller's transaction and marks the header. FatturazioneElettronica reads the causale and sends
' the invoice to the simplified or the ordinary XML builder.
Imports System.Data.Odbc

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Takes seven positional parameters in this order: company, date-from twice, date-to twice,
    ''' causale twice. A zero date or an empty causale switches that filter off. Only DDTs with a
    ''' blank or null status, billing progress N or P, and no forced non-billing flag are kept.
    ''' </summary>
    Private Const FvDDTDaFatturare As String = " FROM dt_ddtven_head h WHERE h.DITTA=? AND (h.STATO='' OR h.STATO IS NULL) AND h.AVANZAMENTOFATTURAZIONE IN ('N','P') AND COALESCE(h.NONFATTFORZATO,0)<>1" &
                                               " AND (?=0 OR h.DATADDT>=?) AND (?=0 OR h.DATADDT<=?) AND (?='' OR h.CAUSALE=?)"

    ' Chiave di raggruppamento di un DDT: modalita' di pagamento, poi i campi per cui si fattura separatamente (";").
    Private Shared Function FvChiaveModPag(ByVal R As DataRow, ByVal XModSped As Boolean, ByVal XModCons As Boolean, ByVal XSconto As Boolean, ByVal XBancaApp As Boolean, ByVal XBancaClie As Boolean) As String
        Dim K As String = FvS(R, "MODALITAPAGAMENTO").Trim
        If XModSped Then K &= ";" & FvS(R, "MODALITASPEDIZIONE").Trim
        If XModCons Then K &= ";" & FvS(R, "MODALITACONSEGNA").Trim
        ' Invariant culture writes the discount as "2.5", so the text is the same whatever the
        ' current culture is.
        If XSconto Then K &= ";" & FvD(R, "SCONTOPAGAMENTO").ToString(Globalization.CultureInfo.InvariantCulture)
        If XBancaApp Then K &= ";" & FvS(R, "BANCAAPPOGGIO").Trim
        If XBancaClie Then K &= ";" & FvS(R, "BANCACLIENTE").Trim
        ' Example: with only the shipping flag on, payment "RB30" and shipping "CORR" give
        ' "RB30;CORR".
        Return K
    End Function

    ' DDT vendita da fatturare dei clienti di SqlElencoClienti: cliente fatturazione -> causale -> chiave modalita' pagamento -> intestatari.
    Public Function RecuperaElementiCausaliModPagDaFatturare(ByRef DBData As OdbcConnection, ByVal SqlElencoClienti As String, ByVal DataDa As Integer, ByVal DataA As Integer, ByVal Causale As String,
                                                             ByVal FattSingolaXModSped As Boolean, ByVal FattSingolaXModCons As Boolean, ByVal DataDaSped As Integer, ByVal DataASped As Integer,
                                                             ByVal FattSingolaXScontoPag As Boolean, ByVal FattSingolaXBancaApp As Boolean, ByVal FattSingolaXBancaClie As Boolean) As SortedList
        Try
            Dim Elenco As New SortedList
            ' A blank SqlElencoClienti leaves the IN filter out, so every customer is read.
            Dim Sql As String = "SELECT h.*" & FvDDTDaFatturare & If((SqlElencoClienti & "").Trim <> "", " AND h.CLIENTEFATTURAZIONE IN (" & SqlElencoClienti & ")", "")
            ' Each date and the causale are passed twice to fill the "?=0 OR" pairs of the
            ' fragment.
            For Each R As DataRow In FvTabella(DBData, Nothing, Sql, Login.Azienda & "", DataDa, DataDa, DataA, DataA, Causale & "", Causale & "").Rows
                Dim Clie As String = FvS(R, "CLIENTEFATTURAZIONE").Trim, Cau As String = FvS(R, "CAUSALE").Trim
                ' When the billing customer is blank, the DDT is grouped under its holder.
                If Clie = "" Then Clie = FvS(R, "INTESTATARIO").Trim
                If Not Elenco.ContainsKey(Clie) Then Elenco(Clie) = New SortedList
                Dim PerCausale As SortedList = Elenco(Clie)
                If Not PerCausale.ContainsKey(Cau) Then PerCausale(Cau) = New SortedList
                Dim PerModPag As SortedList = PerCausale(Cau)
                Dim K As String = FvChiaveModPag(R, FattSingolaXModSped, FattSingolaXModCons, FattSingolaXScontoPag, FattSingolaXBancaApp, FattSingolaXBancaClie)
                If Not PerModPag.ContainsKey(K) Then PerModPag(K) = New ArrayList
                Dim Intestatari As ArrayList = PerModPag(K)
                ' Only distinct holder codes are stored, so DDT keys are not kept at this level.
                If Not Intestatari.Contains(FvS(R, "INTESTATARIO").Trim) Then Intestatari.Add(FvS(R, "INTESTATARIO").Trim)
            Next
            Return Elenco
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On failure the caller gets an empty list, which looks the same as having nothing to
            ' invoice.
            Return New SortedList
        End Try
    End Function

    ' DDT (ElencoDDT) e ordini d'origine (ElencoOrdini) con righe di prodotto a prezzo zero, non omaggio, nella combinazione
    ' cliente_causale_chiavimodpag(":")_gruppo; SottoKey restringe a una sola chiave.
    Public Sub RecuperaRigheAZeroDaFatt(ByRef DBData As OdbcConnection, ByRef ElencoDDT As ArrayList, ByRef ElencoOrdini As ArrayList, ByVal Combinazione As String, ByVal DataDa As Integer, ByVal DataA As Integer,
                                        ByVal Causale As String, ByVal DataDaSped As Integer, ByVal DataASped As Integer, ByVal SottoKey As String, ByVal Modalita As String,
                                        ByVal FattSingolaXModSped As Boolean, ByVal FattSingolaXModCons As Boolean, ByVal FattSingolaXScontoPag As Boolean)
        Try
            Dim P() As String = (Combinazione & "").Split("_"c)
            ' The combination must split into at least customer, causale and keys; with fewer
            ' parts both lists are left untouched.
            If P.Length < 3 Then Exit Sub
            Dim Chiavi As New List(Of String)(If((SottoKey & "").Trim <> "", SottoKey.Trim, P(2)).Split(":"c))
            ' P(1) fills both causale parameters and P(0) fills the extra billing-customer
            ' parameter.
            For Each Dh As DataRow In FvTabella(DBData, Nothing, "SELECT h.*" & FvDDTDaFatturare & " AND h.CLIENTEFATTURAZIONE=?", Login.Azienda & "", DataDa, DataDa, DataA, DataA, P(1), P(1), P(0)).Rows
                ' The key is rebuilt with both bank flags off, so it can be a prefix of a stored
                ' key. Example: "RB30;CORR" matches "RB30;CORR" and "RB30;CORR;B1" but not
                ' "RB30;CORRX".
                Dim K As String = FvChiaveModPag(Dh, FattSingolaXModSped, FattSingolaXModCons, FattSingolaXScontoPag, False, False)
                If Not Chiavi.Exists(Function(C) C = K OrElse C.StartsWith(K & ";")) Then Continue For
                ' Product and normal rows at price zero count when OMAGGIO is null, '0', '' or
                ' 'False'.
                For Each R As DataRow In FvTabella(DBData, Nothing, "SELECT CHIAVEORDINE FROM dt_ddtven_rows WHERE CHIAVEDDT=? AND PREZZO=0 AND TIPORIGA IN (?,?) AND COALESCE(OMAGGIO,'0') IN ('0','','False')",
                                                   CInt(Dh("CHIAVE")), CInt(TipoRigaCicloAttivo.Prodotto), CInt(TipoRigaCicloAttivo.Normale)).Rows
                    ' A DDT is listed once, and only if it has at least one matching row.
                    If Not ElencoDDT.Contains(CInt(Dh("CHIAVE"))) Then ElencoDDT.Add(CInt(Dh("CHIAVE")))
                    ' Val turns a blank or non-numeric order key into 0, which is then skipped.
                    Dim KO As Integer = CInt(Val(FvS(R, "CHIAVEORDINE")))
                    If KO > 0 AndAlso Not ElencoOrdini.Contains(KO) Then ElencoOrdini.Add(KO)
                Next
            Next
        Catch ex As Exception
            ' Keys added before an error stay in both lists.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ' Ripartizione analitica manuale: chiave "conto;centrodicosto;vocedicosto" -> importo (valuta documento); marca la testata.
    Public Function SuddividiVociCoan(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal Fattura As TestataFatturaVendita, ByVal ListaValori As Dictionary(Of String, Decimal)) As Boolean
        Try
            ' A zero exchange rate is treated as 1, so the division below cannot fail.
            Dim Cambio As Decimal = If(Fattura.Cambio = 0, 1D, Fattura.Cambio)
            For Each V As KeyValuePair(Of String, Decimal) In ListaValori
                ' The padding guarantees three parts: "C1" becomes "C1;;" and splits into "C1",
                ' "", "".
                Dim P() As String = (V.Key & ";;").Split(";"c)
                ' Each row's key is MAX+1 of the table. IMPORTOVA divides by the rate: 100 at rate
                ' 1.2 gives 83.33. The first insert that does not affect exactly one row returns
                ' False, and earlier inserts stay pending in the transaction.
                If FvCmd(DBdata, DBdataTran, "INSERT INTO dt_fatven_coan (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,KFATTURA,CONTOCLIE,CONTROPARTITA,CENTRODICOSTO,VOCEDICOSTO,DATACOMPETENZA,IMPORTO,IMPORTOVA)" &
                         " VALUES(0,?,'',CURRENT_TIMESTAMP,?,?,?,'',(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatven_coan AS NEWK),?,'',?,?,?,?,?,?)", Login.SessionID & "", Login.Utente & "", Login.ApplicazioneDelTab & "",
                         Login.Azienda & "", Fattura.Chiave, P(0).Trim, P(1).Trim, P(2).Trim, Fattura.DataCompetenza, Math.Round(V.Value, 2), Math.Round(V.Value / Cambio, 2, MidpointRounding.AwayFromZero)).ExecuteNonQuery <> 1 Then Return False
            Next
            ' The result is True only when exactly one header row is marked.
            Return FvCmd(DBdata, DBdataTran, "UPDATE dt_fatven_head SET PWDATA=CURRENT_TIMESTAMP,PWUTENTE=?,ESEGUITOSUDDCOAN=1 WHERE CHIAVE=?", Login.Utente & "", Fattura.Chiave).ExecuteNonQuery = 1
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ' XML della fattura elettronica: semplificata per i tipi documento TD07/TD08/TD09 della causale, ordinaria altrimenti.
    Public Function FatturazioneElettronica(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, ByVal KFatt As Integer, ByRef Errore As String, ByRef ParametroErrore As String,
                                            ByRef Indirizzo As Hashtable, ByVal HashKFattKDoc As Hashtable, ByVal ModalitaAnteprima As Boolean) As TelnoVan.TelnoVan.stResult
        Dim Rd As OdbcConnection = Nothing
        Try
            ' Master-data reads use this separate connection, which is closed in Finally on every
            ' path.
            Rd = FvConnessione()
            Dim T As TestataFatturaVendita = RecuperaTestataFatturaVendita(DBdata, DBdataTran, KFatt)
            ' Trimming and upper-casing make "td07 " match "TD07".
            Dim Tipo As String = (New FunzioniAnagrafiche(Login).RecuperaCausaleVendita(Rd, T.Causale).TipoDocTrasm & "").Trim.ToUpper
            If {"TD07", "TD08", "TD09"}.Contains(Tipo) Then Return GeneraDocumentoFatturazioneElettronica_Semplificata(Rd, DBdata, DBdataTran, KFatt, Errore, ParametroErrore, Indirizzo, HashKFattKDoc, ModalitaAnteprima)
            Return GeneraDocumentoFatturazioneElettronica_Ordinaria(Rd, DBdata, DBdataTran, KFatt, Errore, ParametroErrore, Indirizzo, HashKFattKDoc, ModalitaAnteprima)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, including one from the builders, is logged and returned as OnError.
            Return TelnoVan.TelnoVan.stResult.OnError
        Finally
            If Rd IsNot Nothing Then Rd.Close()
        End Try
    End Function

End Class
