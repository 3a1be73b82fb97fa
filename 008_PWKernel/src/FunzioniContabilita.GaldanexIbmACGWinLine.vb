' Builds the accounting export for sales invoices. One routine recalculates a single invoice and
' writes fixed-width text records to a stream: a header, a counter-entry, and one tax record for
' each VAT code. Another checks that the invoice's sales causale has a fiscal causale and that its
' currency has an alias, and returns HTML error text. The third empties four staging tables on the
' destination connection, then handles each invoice key inside its own pair of transactions. For
' each invoice it applies the stamp if needed, recalculates and rereads the header, delegates the
' row transfer, and flags the invoice as sent.
Imports System.Web
Imports System.Math
Imports System.Exception
Imports System.IO
Imports System.Linq
Imports System.Data.Odbc
Imports Ionic
Imports System.Collections.Generic

Partial Public Class FunzioniContabilita

    ''' <summary>
    ''' Writes the records for one invoice, numbered by Registrazione, and returns True. Any
    ''' exception is logged and turns into False. A VAT code missing from HashAssoggettamentoFiscale
    ''' throws in the first totals loop, before any record reaches OutPut.
    ''' </summary>
    Private Function GALDANEX_IbmACG_TransferToContabilita_Row(ByRef DBData As OdbcConnection, ByRef DbDataTran As OdbcTransaction, ByRef DBDataRead As OdbcConnection, ByRef OutPut As StreamWriter, ByVal ChiaveFattura As Integer, ByRef Registrazione As Integer, ByVal HashAssoggettamentoFiscale As SortedList, ByVal ListaKFattBollo As String) As Boolean
        Try
            Dim FunzioniFT As New FunzioniFattureVendita(Login)
            Dim FunzioniListini As New FunzioniListini(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim TestataFT As New FunzioniFattureVendita.TestataFatturaVendita

            ' Wrapping both the list and the key in commas makes this a whole-token match. With a
            ' list of "12,345" and key 34, ",12,345," does not contain ",34,". An empty list never
            ' matches any key.
            If ("," & ListaKFattBollo & ",").Contains("," & ChiaveFattura & ",") Then
                If Not FunzioniFT.ApplicaBolloVirtuale(DBData, DbDataTran, ChiaveFattura, True) Then
                    Throw New Exception("er_ApplicaBollo_" & ChiaveFattura)
                End If
            End If
            'ricalcolo
            TestataFT = FunzioniFT.RecuperaTestataFatturaVendita(DBData, DbDataTran, ChiaveFattura)
            ' The split is requested only when the header says it has not been done yet.
            Dim EseguiSuddCoan As Boolean = Not TestataFT.EseguitoSuddCoan
            ' The recalculation runs inside the caller's transaction. The header is read again
            ' afterwards so that Totale and the other fields reflect the recalculated values.
            If Not FunzioniFT.AggiornaTestataFatturaVendita(DBData, DbDataTran, DBDataRead, Integer.Parse(ChiaveFattura.ToString.Trim()), False, "transfercontabilita", True, False, False, EseguiSuddCoan) Then
                Throw New Exception("er_AggiornaTestataFatturaVendita_" & ChiaveFattura.ToString.Trim())
            End If
            TestataFT = FunzioniFT.RecuperaTestataFatturaVendita(DBData, DbDataTran, ChiaveFattura)

            ' The billing customer's record supplies AliasCodice, which is the 6-character
            ' customer field of the header record.
            Dim AnagElem As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBDataRead, TestataFT.ClienteFatturazione, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, True, False, False, False)

            'Ciclo le righe
            Dim RigheFatt As ArrayList = FunzioniFT.RecuperaRigheFatturaVendita(DBData, DbDataTran, ChiaveFattura, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")
            ' Maps each VAT code to the sum of its lines' net amounts. Both the first loop and the
            ' tax-record loop read from it.
            Dim HashCodiceivaImponibile As Hashtable = New Hashtable
            If Not RigheFatt Is Nothing Then
                Dim RigaFattura As FunzioniFattureVendita.RigaFattura
                'Ciclo una volta solo per caricare test e salvarmi gli imponpibili
                For Each RigaFattura In RigheFatt
                    'esclude le contropartite
                    If RigaFattura.TipoRiga = 4 Then Continue For

                    If HashCodiceivaImponibile.ContainsKey(RigaFattura.CodiceIva) Then
                        Dim ImportoLav As Decimal = HashCodiceivaImponibile.Item(RigaFattura.CodiceIva) ' TotRiga
                        ' Line types 1 and 5 contribute net price times quantity, and every other
                        ' type contributes the net price alone. Each line is rounded to 2 decimals
                        ' before it is added, using Decimal.Round's default banker's rounding. For
                        ' example, a net price of 3.335 times a quantity of 3 gives 10.005, which
                        ' rounds to 10.00.
                        If RigaFattura.TipoRiga = 1 Or RigaFattura.TipoRiga = 5 Then
                            ' Importo pari al netto riga * qta 
                            ImportoLav += Decimal.Round(FunzioniFT.CalcolaPrezzoNettoRigaFatVen(RigaFattura) * RigaFattura.Quantita, 2)
                        Else
                            ImportoLav += Decimal.Round(FunzioniFT.CalcolaPrezzoNettoRigaFatVen(RigaFattura), 2)
                        End If
                        HashCodiceivaImponibile.Item(RigaFattura.CodiceIva) = ImportoLav
                    Else
                        Dim ImportoLav As Decimal = 0
                        If RigaFattura.TipoRiga = 1 Or RigaFattura.TipoRiga = 5 Then
                            ' Importo pari al netto riga * qta 
                            ImportoLav = Decimal.Round(FunzioniFT.CalcolaPrezzoNettoRigaFatVen(RigaFattura) * RigaFattura.Quantita, 2)
                        Else
                            ImportoLav = Decimal.Round(FunzioniFT.CalcolaPrezzoNettoRigaFatVen(RigaFattura), 2)
                        End If
                        HashCodiceivaImponibile.Add(RigaFattura.CodiceIva, ImportoLav)

                    End If
                Next

            End If

            ' VAT is computed once per code on the summed taxable amount and rounded away from
            ' zero. For example, a taxable amount of 12.25 at a rate of 10 gives 1.225, which
            ' becomes 1.23. TotIva is the sum of these per-code amounts.
            Dim TotIva As Decimal = 0
            If Not HashCodiceivaImponibile Is Nothing Then
                For Each valore In HashCodiceivaImponibile
                    'cerco in tabelle assoggettamento il codiceiva
                    Dim TotImponibileLocal As Decimal = CDec(valore.value)
                    Dim TotIvaRiga As Decimal
                    If Not HashAssoggettamentoFiscale.ContainsKey(valore.key) Then
                        Throw New Exception("er_an_assogiva_" & valore.key)
                    Else

                        ' The rate comes from the Aliquota member of the matching entry, read
                        ' through late binding on the SortedList item.
                        Dim AliquotaIva As Decimal = CDec(HashAssoggettamentoFiscale.Item(valore.key).Aliquota)
                        'CalcolaTotale IVA
                        TotIvaRiga = Decimal.Round((TotImponibileLocal / 100) * AliquotaIva, 2, MidpointRounding.AwayFromZero)
                        TotIva += TotIvaRiga
                    End If
                Next
            End If
            'testata 
            Dim StrRecTes As String = ""
            ' The header layout is: C, a 3-digit registration number, sequence 001, the invoice
            ' number padded to 6, the invoice date as stored, the customer alias padded to 6, the
            ' sign D, a 12-digit amount, the fiscal causale in 3, the currency in 10, the payment
            ' mode in 3, and two 5-digit zero fields.
            StrRecTes &= "C"
            StrRecTes &= Registrazione.ToString().PadLeft(3, "0")
            StrRecTes &= "001"
            StrRecTes &= TestataFT.NumeroFattura.ToString.PadRight(6, " ")
            StrRecTes &= TestataFT.DataFattura

            StrRecTes &= AnagElem.AliasCodice.PadRight(6, " ")

            StrRecTes &= "D"
            ' The header amount is the total plus VAT, expressed in hundredths. The N2 format adds
            ' grouping and decimal separators according to the current culture, and removing both
            ' "." and "," leaves only digits. For example, 1234.5 becomes "1,234.50", then
            ' "123450", then "000000123450".
            StrRecTes &= (TestataFT.Totale + TotIva).ToString("N2").Replace(".", "").Replace(",", "").PadLeft(12, "0")
            'Per fatture di vendita nella causale c'è anche CFs
            Dim StrCausFisc As String = "CF1"
            ' Causale V02 produces fiscal causale CN1. Every other causale produces CF1.
            If TestataFT.Causale = "V02" Then
                StrCausFisc = "CN1"
            End If
            StrRecTes &= StrCausFisc.PadRight(3, " ")
            Dim DescValuta As String = "EURO"
            ' The only case sets the same value as the initial one, so the currency field is EURO
            ' for every currency code.
            Select Case TestataFT.Valuta
                Case "EUR"
                    DescValuta = "EURO"

            End Select
            StrRecTes &= DescValuta.PadRight(10, " ")
            StrRecTes &= TestataFT.ModalitaPagamento.PadRight(3, " ")
            StrRecTes &= "00000"
            StrRecTes &= "00000"
            OutPut.WriteLine(StrRecTes)
            'contropartita
            Dim StrRecCont1 As String = ""
            ' The counter-entry uses sequence 002, a 12-zero field and the sign A, and carries the
            ' total without VAT. The VAT part of the header's D amount is carried by the tax
            ' records that follow.
            StrRecCont1 &= "G"
            StrRecCont1 &= Registrazione.ToString().PadLeft(3, "0")
            StrRecCont1 &= "002"
            StrRecCont1 &= "000000000000"
            StrRecCont1 &= "A"

            StrRecCont1 &= TestataFT.Totale.ToString("N2").Replace(".", "").Replace(",", "").PadLeft(12, "0")
            OutPut.WriteLine(StrRecCont1)

            If Not HashCodiceivaImponibile Is Nothing Then
                ' Tax records continue the sequence from 003, after the header's 001 and the
                ' counter-entry's 002. Their order follows Hashtable enumeration, which is not
                ' sorted by VAT code.
                Dim IndiceLav As Integer = 3
                For Each valore In HashCodiceivaImponibile
                    'cerco in tabelle assoggettamento il codiceiva
                    Dim TotImponibileLocal As Decimal = CDec(valore.value)
                    Dim TotIvaLoc As Decimal

                    If Not HashAssoggettamentoFiscale.ContainsKey(valore.key) Then
                        Throw New Exception("er_an_assogiva_" & valore.key)
                    Else

                        Dim AliquotaIva As Decimal = CDec(HashAssoggettamentoFiscale.Item(valore.key).Aliquota)
                        'CalcolaTotale IVA
                        TotIvaLoc = Decimal.Round((TotImponibileLocal / 100) * AliquotaIva, 2, MidpointRounding.AwayFromZero)
                        'scrivo riga imposte
                        Dim StrRec2 As String = ""
                        StrRec2 &= "I"
                        StrRec2 &= Registrazione.ToString().PadLeft(3, "0")

                        StrRec2 &= IndiceLav.ToString.PadLeft(3, "0")
                        ' The VAT code is right-aligned with spaces in 3 characters, followed by a
                        ' 12-zero field, then the taxable amount and the tax, each as 12 digits in
                        ' hundredths.
                        StrRec2 &= valore.Key.ToString.PadLeft(3, " ")
                        StrRec2 &= "000000000000"
                        StrRec2 &= TotImponibileLocal.ToString("N2").Replace(".", "").Replace(",", "").PadLeft(12, "0")
                        StrRec2 &= TotIvaLoc.ToString("N2").Replace(".", "").Replace(",", "").PadLeft(12, "0")
                        OutPut.WriteLine(StrRec2)
                        IndiceLav += 1

                    End If
                Next
            End If

            ' Records are written only in the happy path. A failure returns False, and any lines
            ' already written stay in OutPut.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string when the invoice passes both checks. Otherwise it returns messages,
    ''' each prefixed with "&lt;BR&gt;", and on an exception it logs and returns "Errore generico".
    ''' </summary>
    Private Function GALDANEX_WinLine_ControllaFileContabilita(ByRef DBdata As OdbcConnection, ByVal ChiaveFattura As Integer, ByRef NumeroFattura As String) As String
        Try
            Dim ErrDesc As String = ""
            Dim FunzioniFT As New FunzioniFattureVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)
            Dim TestataFT As New FunzioniFattureVendita.TestataFatturaVendita

            TestataFT = FunzioniFT.RecuperaTestataFatturaVendita(DBdata, ChiaveFattura)
            Dim AnagElem As New FunzioniElementi.AnagraficaElementi
            AnagElem = FunzioniElementi.PrelevaAnagraficaElementi(DBdata, TestataFT.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)
            'CONTROLLA causale
            Dim Causale As String = Utility.GetCodeValue(DBdata, "an_causaliven", TestataFT.Causale, "CODICE", "CAUSALEFISCALE", True, Nothing, "", -1) & ""
            If Causale = "" Then
                ErrDesc &= "<BR>" & "Causale fiscale su  " & TestataFT.NumeroFattura & " non assegnata a causale " & TestataFT.Causale & " - " & Utility.GetCodeValue(DBdata, "an_causaliven", TestataFT.Causale, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            End If

            'CONTROLLA VALUTA
            Dim Valuta As String = Utility.GetCodeValue(DBdata, "dt_valute_alias", TestataFT.Valuta, "CODICE", "CODICEAS400", True, Nothing, "", -1) & ""
            If Valuta = "" Then
                ErrDesc &= "<BR>" & "Alias Valuta su  " & TestataFT.NumeroFattura & " non assegnata a VALUTA " & TestataFT.Valuta & " ,impostalo in gestione alias valuta in gestione anagrafiche"
            End If

            Return ErrDesc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "Errore generico"
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when something fails outside the per-invoice block, such as opening the
    ''' connection, loading the lookup tables, emptying the staging tables, the first progress
    ''' update or converting a key. A failing invoice is logged and rolled back, and the loop moves
    ''' on, so the result can be True even if some invoices were not transferred.
    ''' </summary>
    Private Function GALDANEX_WinLine_TransferToContabilita(ByRef DBSys As OdbcConnection, ByRef DBDest As OdbcConnection, ByRef DBDataRead As OdbcConnection, ByVal ListaChiaviFatt As String, ByRef Errore As String, ByVal ChiaveTask As Integer, ByVal ListaKFattBollo As String) As Boolean

        Dim Sql As String = ""
        ' This is a separate connection to the company database, opened from Login. The Finally
        ' block closes it on every exit path.
        Dim DBData As OdbcConnection = New OdbcConnection

        Dim TranDbData As OdbcTransaction = Nothing
        Dim TranDBDest As OdbcTransaction = Nothing
        Try
            'Annullamento tabelle trasferimento appoggio

            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            'Recupero delle fatture da considerare
            Dim FunzioniPegasoWeb As New FunzioniPegasoWeb(Login)

            Dim FunzioniFattureVendita As New FunzioniFattureVendita(Login)

            ' The lookup tables are loaded once through DBDataRead and DBDest, before the loop,
            ' and are shared by every invoice. The destination conversion tables are loaded for a
            ' fixed code.
            Dim ListaCausaliEstratto As Dictionary(Of String, FunzioniAnagrafiche.CausaleVendita) = Me.FunzioniAnagrafiche.RecuperaHashCausaliVendita(DBDataRead, "")
            Dim HashAssoggettamentoFiscale As SortedList = Me.FunzioniAnagrafiche.RecuperaHashAssoggettamentoFiscale(DBDataRead)
            Dim HashConvImposte As Hashtable = WinLine_CaricaHashConvImposte(DBDest, "GALDANEX0")
            Dim HashConvVeluteEst As Hashtable = WinLine_CaricaHashConvVeluteEst(DBDest, "GALDANEX0")
            Dim HashConvPagamenti As Hashtable = WinLine_CaricaHashConvPagamenti(DBDest, "GALDANEX0")

            Dim CommDesc As OdbcCommand = Nothing
            ' These four deletes run outside any transaction. The staging tables are therefore
            ' emptied even if every invoice later fails.
            Sql = "DELETE FROM TRANS_REG_VEN"
            CommDesc = New OdbcCommand(Sql, DBDest)
            Dim RecordTrovati As Integer = CommDesc.ExecuteNonQuery

            Sql = "DELETE FROM TRANS_REG_VEN_FT"
            CommDesc = New OdbcCommand(Sql, DBDest)
            RecordTrovati = CommDesc.ExecuteNonQuery
            Sql = "DELETE FROM TRANS_REG_VEN_PA"
            CommDesc = New OdbcCommand(Sql, DBDest)
            RecordTrovati = CommDesc.ExecuteNonQuery
            Sql = "DELETE FROM TRANS_REG_VEN_CO"
            CommDesc = New OdbcCommand(Sql, DBDest)
            RecordTrovati = CommDesc.ExecuteNonQuery

            ' The registration number starts at 1. It advances only after the row transfer and the
            ' sent flag have succeeded for an invoice.
            Dim RegistrazioneCorrente As Integer = 1
            Dim RegistrazioneTransferita As Integer = 0
            ' The fetched list is used only for its Count in the "transferred-total" progress
            ' text, for example "3-10".
            Dim ListaFatture As ArrayList = FunzioniFattureVendita.RecuperaListaTestataFattVenDaListaChiavi(DBDataRead, ListaChiaviFatt)
            If ChiaveTask > 0 Then
                If Not FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, RegistrazioneTransferita & "-" & ListaFatture.Count, "") Then
                    Errore = "er_aggJobMonitorState"
                    Throw New Exception("er_aggJobMonitorState")
                End If

            End If

            Dim TestataFaturaTrasferimento As FunzioniFattureVendita.TestataFatturaVendita = New FunzioniFattureVendita.TestataFatturaVendita
            ' Each comma-separated piece is converted to Integer when it is assigned to the loop
            ' variable, which is outside the inner Try. An empty or non-numeric piece, such as the
            ' single piece produced by an empty list, goes to the outer catch and returns False.
            ' Invoices committed before that point stay committed.
            For Each ChiaveFattura As Integer In ListaChiaviFatt.Split(",")
                Try
                    ' Each invoice gets its own transactions on both databases, so a failure at
                    ' any step rolls back only that invoice.
                    TranDbData = DBData.BeginTransaction()
                    TranDBDest = DBDest.BeginTransaction()

                    'ricalcolo
                    If ("," & ListaKFattBollo & ",").Contains("," & Int32.Parse(ChiaveFattura.ToString.Trim()) & ",") Then
                        If Not FunzioniFattureVendita.ApplicaBolloVirtuale(DBData, TranDbData, ChiaveFattura, True) Then
                            Throw New Exception("er_ApplicaBollo_" & ChiaveFattura)
                        End If
                    End If
                    TestataFaturaTrasferimento = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, TranDbData, ChiaveFattura)
                    ' A header with a key that is not positive means the invoice was not found.
                    If Not (TestataFaturaTrasferimento.Chiave > 0) Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
                    End If
                    Dim EseguiSuddCoan As Boolean = Not TestataFaturaTrasferimento.EseguitoSuddCoan
                    If Not FunzioniFattureVendita.AggiornaTestataFatturaVendita(DBData, TranDbData, DBDataRead, Integer.Parse(ChiaveFattura.ToString().Trim()), False, "transfercontabilita", True, False, False, EseguiSuddCoan) Then
                        Throw New Exception("er_AggiornaTestataFatturaVendita_" & ChiaveFattura.ToString.Trim())
                    End If
                    TestataFaturaTrasferimento = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, TranDbData, ChiaveFattura)
                    If Not (TestataFaturaTrasferimento.Chiave > 0) Then
                        Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveFattura)
                    End If

                    ' The destination rows are written with the recalculated header, inside both
                    ' open transactions, using the shared lookup tables.
                    If Not GALDANEX_WinLine_TransferToContabilita_FatVen_Fat(DBDest, TranDBDest, DBDataRead, DBData, TranDbData, TestataFaturaTrasferimento, RegistrazioneCorrente, ListaCausaliEstratto, HashAssoggettamentoFiscale, HashConvImposte, HashConvVeluteEst) Then
                        Throw New Exception("er_GALDANEX_WinLine_TransferToContabilita_FatVen_Fat_" & TestataFaturaTrasferimento.Chiave)
                    End If
                    ' The sent flag is set inside the same company-database transaction, so it is
                    ' rolled back together with the rest of the invoice.
                    If Not FunzioniFattureVendita.SettaFlagSentContabilita(DBData, TranDbData, TestataFaturaTrasferimento.Chiave, True) Then
                        Throw New Exception("er_SettaFlagSentContabilita_" & TestataFaturaTrasferimento.Chiave)
                    End If
                    RegistrazioneCorrente += 1
                    ' The destination is committed before the company database. Each variable is
                    ' set to Nothing right after its commit, so the catch rolls back only the
                    ' transaction that is still open.
                    TranDBDest.Commit()
                    TranDBDest = Nothing
                    TranDbData.Commit()
                    TranDbData = Nothing
                    RegistrazioneTransferita = RegistrazioneTransferita + 1
                    If ChiaveTask > 0 Then
                        ' A failed progress update here is caught by the inner catch. It leaves
                        ' Errore set, finds nothing left to roll back, and the loop continues.
                        If Not FunzioniPegasoWeb.aggJobMonitorState(DBSys, ChiaveTask, FunzioniPegasoWeb.jobsState.inCorso, RegistrazioneTransferita & "-" & ListaFatture.Count, "") Then
                            Errore = "er_aggJobMonitorState"
                            Throw New Exception("er_aggJobMonitorState")
                        End If

                    End If
                Catch ExRow As Exception
                    ' The invoice error is logged and both transactions are undone if they are
                    ' still open. The loop then continues with the next key.
                    Utility.LogRecord(ExRow, "GALDANEX_ExpMesonic")
                    If TranDBDest IsNot Nothing Then
                        TranDBDest.Rollback()
                        TranDBDest = Nothing
                    End If
                    If TranDbData IsNot Nothing Then
                        TranDbData.Rollback()
                        TranDbData = Nothing
                    End If
                End Try
            Next
            'Tutto OK 

            DBData.Close()
            ' Reaching this point means the loop finished, whether or not each invoice succeeded.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, "GALDANEX_ExpMesonic")
            Return False
        Finally
            ' The check on the connection state avoids closing a connection twice after the
            ' normal-path Close.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Function


End Class
