' Computes the average number of days between an invoice's date and the last payment on its
' installments, for either a customer's sales invoices or a supplier's purchase invoices issued
' since a start date. The invoice keys come from one SQL query. Each header is then loaded to get
' its date and value, and CalcolaUltimeScadenzeDocumento supplies the invoice's installment keys.
' Invoices with any open installment or no payment date are skipped. The day counts are averaged,
' optionally weighted by invoice value, and the result is written to the ByRef DSO, with True
' returned on success or False after logging any exception.
Imports System.Data.Odbc
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel.FunzioniBanche
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniSituazioniCessione
Imports PWKernel.FunzioniIncassiPagamenti
Imports PWKernel.FunzioniValute
Imports PWKernel.FunzioniFattureFornitore
Imports PWKernel.FunzioniCalendario
Imports PWKernel.FunzioniOrdiniFornitore
Imports PWKernel.FunzioniScadenziari

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Calcola il DSO / DPO
    ''' </summary>
    ''' <param name="DBData"></param>
    ''' <param name="Entita"></param>
    ''' <param name="Tipo"></param>
    ''' <param name="DSO">Ritorno</param>
    ''' <param name="PeriodoMesi">Periodo sul quale calcolare</param>
    ''' <param name="SoloAnnoCorrente">E' in alternativa a [PeriodoMesi], non utilizzare se e' true</param>
    ''' <param name="MediaPonderataSuValore">Se false calcola la media semplice; se true fa la media ponderata sul valore delle scadenze</param>
    ''' <returns></returns>
    Public Function CalcolaDSODPO(ByRef DBData As OdbcConnection, ByVal Entita As FunzioniElementi.AnagraficaElementi, ByVal Tipo As FunzioniScadenziari.TipoScadenziario, ByRef DSO As Decimal, Optional ByVal PeriodoMesi As Integer = 12, Optional ByVal SoloAnnoCorrente As Boolean = False, Optional ByVal MediaPonderataSuValore As Boolean = False) As Boolean
        Try
            Dim V_Calendario As New FunzioniCalendario(Login)
            Dim V_FunzioniFattureVendita As New FunzioniFattureVendita(Login)
            Dim V_FunzioniFattureFornitore As New FunzioniFattureFornitore(Login)

            '---------- IMPOSTA RANGE DATE ----------
            Dim DataFine_001 As Date = Date.Today
            ' Moves back Today.Day - 1 days to the first day of the current month; on the 17th it
            ' subtracts 16 days.
            DataFine_001 = DataFine_001.AddDays(0 - (Date.Today.Day - 1))
            ' With the default PeriodoMesi of 12, the start is the first day of the same month one
            ' year earlier; the queries apply only this lower bound, so invoices of the current
            ' month are included as well.
            Dim DataInizio_001 As Date = DataFine_001.AddMonths(-PeriodoMesi)
            ' When set, the start becomes 1 January of the current year and PeriodoMesi has no
            ' effect.
            If SoloAnnoCorrente Then
                Dim Oggi As Date = Date.Today
                DataInizio_001 = New Date(Oggi.Year, 1, 1)
            End If
            Dim Listascadenze_001 As New List(Of Integer)
            Dim Comm As OdbcCommand = Nothing
            Dim Sql_001 As String = ""
            '----- elabora lista documenti ----
            Select Case Tipo
                Case TipoScadenziario.Cliente
                    Sql_001 = "SELECT CHIAVE FROM dt_fatven_head WHERE " & Utility.SQL_DittaStato(True) 'tutte compresi non finali
                    ' For an ASSOCIAZIONE entity, the invoices of every customer whose
                    ' ASSOCIAZIONE equals the entity code are pooled into one average; otherwise
                    ' only invoices made out to the entity's own code count.
                    If Entita.Tipo = "ASSOCIAZIONE" Then
                        Sql_001 = Sql_001 & " AND INTESTATARIO IN (SELECT CODICE FROM an_enti WHERE " & Utility.SQL_DittaStato(True) & " AND TIPO = 'CLIENTE' AND ASSOCIAZIONE = '" & Utility.ValidateString(Entita.Codice) & "')"
                    Else
                        Sql_001 = Sql_001 & " AND INTESTATARIO = '" & Utility.ValidateString(Entita.Codice) & "'"
                    End If
                    ' The start date is compared as an integer via ToIntStr, and invoices whose
                    ' causal is of the credit-note type are left out.
                    Sql_001 = Sql_001 & " AND DATAFATTURA >= " & DataInizio_001.ToIntStr & " AND CAUSALE not IN(SELECT CODICE FROM an_causaliven WHERE " & Utility.SQL_DittaStato(True) & " AND TIPOCAUSALE='" & FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice(FunzioniAnagrafiche.TipoCausale.Vendita, FunzioniAnagrafiche.TipoCausaleVendita.NotaAccredito) & "' )"
                Case TipoScadenziario.Fornitore
                    ' Supplier invoices whose causal is of the financial or credit-on-suspended
                    ' type are left out.
                    Sql_001 = "SELECT CHIAVE FROM dt_fatfor_head WHERE " & Utility.SQL_DittaStato(True) & " AND CODICEELEMENTO = '" & Utility.ValidateString(Entita.Codice) & "' AND DATAFATTURA >= " & DataInizio_001.ToIntStr & " AND CAUSALE not IN(SELECT CODICE FROM an_causaliacq WHERE " & Utility.SQL_DittaStato(True) & " AND TIPOCAUSALE IN ('" & FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice(FunzioniAnagrafiche.TipoCausale.Acquisto, FunzioniAnagrafiche.TipoCausaleAcquisto.Finanziaria) & "','" & FunzioniAnagrafiche.ConvertiTipoCausale_DaEnumeratore_ACodice(FunzioniAnagrafiche.TipoCausale.Acquisto, FunzioniAnagrafiche.TipoCausaleAcquisto.AccreditoSuSospeso) & "') )"
            End Select
            '--- Esegui ----
            Dim ListaDocumenti As IEnumerator(Of DataRow)
            ListaDocumenti = Utility.GetIEnumerator(DBData, Sql_001)
            ' The exception is caught below, so a failed query makes the whole call return False.
            If (ListaDocumenti Is Nothing) Then
                Throw New Exception("er_GetIEnumerator " & Sql_001)
            End If
            Dim Testata_Vendita As New FunzioniFattureVendita.TestataFatturaVendita
            Dim Testata_Acquisto As New FunzioniFattureFornitore.TestataFatturaFornitore
            ' This is the divisor of the average: an invoice count for the simple mean, or the sum
            ' of invoice values for the weighted mean.
            Dim NumeroScadenze As Decimal = 0
            Dim NumeroGiorni As Decimal = 0
            Dim SommaNumeroGiorni As Decimal = 0
            Dim ValoreFatturaCorrente As Decimal = 0
            Dim MappaScadenzeEGiorni As New Dictionary(Of Integer, List(Of Integer))
            '----
            Do While ListaDocumenti.MoveNext()
                Dim Data As Integer = 0
                Select Case Tipo
                    Case FunzioniScadenziari.TipoScadenziario.Cliente
                        Testata_Vendita = V_FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, ListaDocumenti.Current("CHIAVE"))
                        ' A header that cannot be loaded aborts the whole calculation rather than
                        ' skipping that one invoice.
                        If Testata_Vendita.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaVendita_" & ListaDocumenti.Current("CHIAVE"))
                        Data = Testata_Vendita.DataFattura
                        ' This is the amount converted by Cambio; for example, Totale 1000,
                        ' TotaleImposte 220, vaScontoPag 20 and Cambio 1 give 1200. A Cambio of
                        ' zero throws, and the call then returns False.
                        ValoreFatturaCorrente = ((Testata_Vendita.Totale + Testata_Vendita.TotaleImposte) - Testata_Vendita.vaScontoPag) / Testata_Vendita.Cambio
                    Case FunzioniScadenziari.TipoScadenziario.Fornitore
                        Testata_Acquisto = V_FunzioniFattureFornitore.RecuperaTestataFatturaFornitore(DBData, ListaDocumenti.Current("CHIAVE"))
                        If Testata_Acquisto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataFatturaFornitore_" & ListaDocumenti.Current("CHIAVE"))
                        Data = Testata_Acquisto.Data
                        ' Only these two invoice types assign a value; for any other type the
                        ' variable keeps the value set by the previous invoice.
                        If Testata_Acquisto.TipoFattura = FunzioniFattureFornitore.TipoFatturaFornitore.FatturaFornitore Then
                            ' Split-payment tax is subtracted, so only the tax the supplier
                            ' actually collects is counted.
                            ValoreFatturaCorrente = ((Testata_Acquisto.ValoreTotale + Testata_Acquisto.Totaleimposte - Testata_Acquisto.TotaleImpSplit) / Testata_Acquisto.Cambio)
                        ElseIf Testata_Acquisto.TipoFattura = FunzioniFattureFornitore.TipoFatturaFornitore.FatturaAcconto Then
                            ValoreFatturaCorrente = ((Testata_Acquisto.ValoreTotale + Testata_Acquisto.TotaleImpAcconto - Testata_Acquisto.TotaleImpSplitAcconto) / Testata_Acquisto.Cambio)
                        End If
                End Select
                ' Data is an integer in yyyyMMdd form, as the ParseExact below requires.
                If Not Utility.IsDate(Data) Then Continue Do
                '-------
                Listascadenze_001 = New List(Of Integer)
                ' The list is filled with the keys of the installments to check; an invoice with
                ' none contributes nothing.
                CalcolaUltimeScadenzeDocumento(DBData, ListaDocumenti.Current("CHIAVE"), Tipo, Listascadenze_001)
                If Listascadenze_001.Count = 0 Then Continue Do
                '-------
                Sql_001 = "SELECT COUNT(*) FROM dt_scad WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVE IN (" & String.Join(",", Listascadenze_001.ToArray()) & ") AND IMPORTO > (IMPABBUONO + TOTALEPAGATO)"
                Comm = New OdbcCommand(Sql_001, DBData)
                Comm.Parameters.AddWithValue("DITTA", Login.Azienda)
                Dim NumeroScaduteNonApagate As Object = Comm.ExecuteScalar()
                Comm.Dispose()
                ' Only invoices whose installments are fully settled by payment or write-off enter
                ' the average.
                If NumeroScaduteNonApagate > 0 Then Continue Do 'esiste una scadenza non completamente abbuonata e pagata
                '-------------
                Dim UltimaDataPagamento As Integer = 0
                ' The latest payment date across all payment rows of the invoice's installments is
                ' taken as the date the invoice was paid.
                Sql_001 = "SELECT MAX(DATAPAGAMENTO) FROM vl_scad_pag_rows WHERE (DITTA IS NULL OR DITTA = '' OR DITTA = ?) AND (STATO IS NULL OR STATO = '') AND CHIAVESCADENZA IN (" & String.Join(",", Listascadenze_001.ToArray()) & ")"
                Comm = New OdbcCommand(Sql_001, DBData)
                Comm.Parameters.AddWithValue("DITTA", Login.Azienda)
                Dim UltimaData As Object = Comm.ExecuteScalar()
                Comm.Dispose()
                ' MAX returns DBNull when there are no payment rows; TryParse leaves 0 on failure,
                ' and the IsDate check below then skips the invoice.
                If Not UltimaData Is DBNull.Value AndAlso Integer.TryParse(UltimaData, UltimaDataPagamento) Then
                    UltimaDataPagamento = UltimaData
                End If
                If Not Utility.IsDate(UltimaDataPagamento) Then Continue Do 'non ci sono pagamenti
                Dim DataFattura_001 As Date = Date.ParseExact(Data, "yyyyMMdd", Nothing)
                Dim DataUltimoPagamento As Date = Date.ParseExact(UltimaDataPagamento, "yyyyMMdd", Nothing)
                Dim TS_001 As TimeSpan = DataUltimoPagamento.Subtract(DataFattura_001)
                ' The count is inclusive of both ends: an invoice paid on its own date counts 1
                ' day, and one paid 30 days later counts 31.
                NumeroGiorni = TS_001.TotalDays + 1 '34-33=1
                ' Example with day counts 10 on value 100 and 40 on value 300: the weighted result
                ' is (1000 + 12000) / 400 = 32.5, while the simple mean is (10 + 40) / 2 = 25.
                If MediaPonderataSuValore Then
                    'La media è ponderata rispetto al valore (valore scadenza * giorni di ritardo)
                    NumeroGiorni = NumeroGiorni * ValoreFatturaCorrente
                    NumeroScadenze = NumeroScadenze + ValoreFatturaCorrente
                Else
                    '---NON è ponderata rispetto al valore (semplice media aritmetica)------
                    NumeroScadenze = NumeroScadenze + 1
                End If
                SommaNumeroGiorni = SommaNumeroGiorni + NumeroGiorni
                ' Add throws on a repeated CHIAVE, which would end the calculation with False.
                MappaScadenzeEGiorni.Add(ListaDocumenti.Current("CHIAVE"), Listascadenze_001)
            Loop
            '----
            If NumeroScadenze > 0 Then
                ' Is zero when no invoice qualified, which avoids dividing by zero.
                DSO = SommaNumeroGiorni / NumeroScadenze '(somma_numero_giorni / numero_scadenze)
            Else
                DSO = 0
            End If

            Return True
        Catch ex As Exception
            ' DSO is assigned only on the success path, so after a failure it keeps the caller's
            ' original value.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
