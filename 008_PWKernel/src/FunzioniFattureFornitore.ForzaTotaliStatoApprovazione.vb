' Stores operations on supplier invoice headers in dt_fatfor_head and on their accounting and VAT
' summary rows. ForzaTotaliFattura writes caller-supplied amounts to each accounting row, rebuilds
' the invoice-total row and the VAT summary rows, then writes the header totals with
' TOTALIFORZATI=1 and refreshes the header. The other methods come in pairs: one overload opens
' its own connection and transaction, commits on success and rolls back on failure, and delegates
' to an overload that runs inside the caller's connection and transaction. Every header UPDATE
' also stamps PWDATA, PWUTENTE and PWPROGRAMMA, and failures are logged and returned as False
' instead of thrown.
Imports System.Web
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Data.Odbc
Imports Siberix.ReportWriter
Imports PWKernel.FunzioniScadenziari
Imports PWKernel.FunzioniMagazzino
Imports System.IO.Directory
Imports System.Web.UI.WebControls

Partial Public Class FunzioniFattureFornitore

#Region "Dichiarazione Variabili "
#End Region

#Region "Metodi Pubblici"

    ''' <summary>
    ''' Forces the invoice totals from four dictionaries keyed by accounting row key (CoGe.Chiave),
    ''' in company and print currency; a row missing from a dictionary counts as 0. All writes go
    ''' through the caller's DBdata/DBdataTran and nothing is committed or rolled back here, so on
    ''' False the caller must roll back to discard the rows already rewritten.
    ''' </summary>
    Public Function ForzaTotaliFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                 ByVal KFattura As Integer, HashImponibili As Dictionary(Of Integer, Decimal), _
                                 HashImponibiliVA As Dictionary(Of Integer, Decimal), HashImposte As Dictionary(Of Integer, Decimal), _
                                 HashImposteVA As Dictionary(Of Integer, Decimal)) As Boolean
        ' Separate connection outside the caller's transaction, used only to read the
        ' fiscal-treatment table and the default accounting configuration; the Finally block
        ' closes it on every path.
        Dim DBAzi As New OdbcConnection
        Try

            DBAzi.ConnectionString = Login.DBAziendaString
            DBAzi.Open()
            Dim FunzDitta As New FunzioniAnagrafiche(Login)
            Dim PWHand As New FunzioniPegasoWeb(Login)
            Dim ConfigurazioneContabilita As Dictionary(Of String, String) = Utility.GetParameters("GestioneFattureFornitore", "", True)

            Dim TestataFatt As TestataFatturaFornitore

            'recupero testata fattura
            TestataFatt = RecuperaTestataFatturaFornitore(DBdata, DBdataTran, KFattura)
            ' A key of zero or less means no header was found for KFattura.
            If TestataFatt.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaFornitore_" & KFattura)
            End If

            'righe IVA
            Dim TotaleImponibile As Decimal = 0
            Dim TotaleImponibileVa As Decimal = 0
            Dim TotaleImposta As Decimal = 0
            Dim TotaleImpostaVa As Decimal = 0
            Dim TotaleDaPagareVa As Decimal = 0
            Dim TotaleDaPagareVA2 As Decimal = 0
            Dim SplitPayment As Decimal = 0
            Dim TotaleSplitPayment As Decimal = 0
            Dim TotaleSplitPaymentSconto As Decimal = 0
            Dim ChiaveContoTotFatt As Integer = 0
            Dim TotImponibili As Decimal = 0
            Dim TotImponibiliVa As Decimal = 0
            Dim TotOmaggiVa As Decimal = 0
            Dim TotImposte As Decimal = 0
            Dim TotImposteVa As Decimal = 0
            Dim TotImponibiliSconto As Decimal = 0
            Dim TotImponibiliVaSconto As Decimal = 0
            Dim TotImposteSconto As Decimal = 0
            Dim TotImposteVaSconto As Decimal = 0
            Dim SplitPayTot As Decimal = 0
            Dim SplitPayTotVa As Decimal = 0
            ' IvaDocum records each distinct "StornoAcc-CodIva" key (for example "False-22", since
            ' a Boolean concatenates as True/False) in order of first appearance, and the six
            ' Hashtables below sum per key. HashImpo and HashImpoVa hold taxable amounts,
            ' HashImpoSco and HashImpoVaSco hold tax, and HashSplit and HashSplitVa hold the
            ' split-payment amounts.
            Dim IvaDocum As New ArrayList
            Dim HashImpo As New Hashtable
            Dim HashImpoVa As New Hashtable
            Dim HashImpoSco As New Hashtable
            Dim HashImpoVaSco As New Hashtable
            Dim HashSplit As New Hashtable
            Dim HashSplitVa As New Hashtable
            ' Keyed by VAT code; both loops throw if a code used by a row is absent.
            Dim HashAssoggettamento As SortedList = FunzDitta.RecuperaHashAssoggettamentoFiscale(DBAzi)
            Dim AssoggettamentoFiscale As FunzioniAnagrafiche.AssoggettamentoFiscale = Nothing
            Dim CoGeFatture As ArrayList = RecuperaListaCoGeFattura(DBdata, DBdataTran, TestataFatt.Chiave)
            ' An invoice with no accounting rows is treated as an error.
            If CoGeFatture Is Nothing OrElse CoGeFatture.Count <= 0 Then
                Throw New Exception("er_RecuperaListaCoGeFattura_" & TestataFatt.Chiave)
            End If
            Dim strSQL As String
            Dim cmdSQL As OdbcCommand
            For Each CoGe As CoGeFattura In CoGeFatture
                ' Reset on each row so a row absent from the dictionaries contributes 0 and split
                ' amounts from the previous row do not carry over.
                TotaleImponibile = 0
                TotaleImponibileVa = 0
                TotaleImposta = 0
                TotaleImpostaVa = 0
                SplitPayTot = 0
                SplitPayTotVa = 0

                ' Rows with an empty ContoClie are taxable rows; a row with a ContoClie is the
                ' invoice-total account, whose key is only remembered here (the last such row
                ' wins) and rewritten after the loop.
                If (CoGe.ContoClie & "").Trim = "" Then
                    'recupero imponibile
                    If HashImponibili.ContainsKey(CoGe.Chiave) Then TotaleImponibile = HashImponibili(CoGe.Chiave)
                    'recupero imponibile in valuta di stampa
                    If HashImponibiliVA.ContainsKey(CoGe.Chiave) Then TotaleImponibileVa = HashImponibiliVA(CoGe.Chiave)
                    'recupero imposta
                    If HashImposte.ContainsKey(CoGe.Chiave) Then TotaleImposta = HashImposte(CoGe.Chiave)
                    'recupero imposta in valuta di stampa
                    If HashImposteVA.ContainsKey(CoGe.Chiave) Then TotaleImpostaVa = HashImposteVA(CoGe.Chiave)

                    'scrittura dati contabili su db
                    If Not calcDatiCOGEFatFor_ModifyDati(DBdata, DBdataTran, CoGe.Chiave, TotaleImponibile, TotaleImposta,
                                            TotaleImponibileVa, TotaleImpostaVa) Then
                        ' Throwing here aborts the method; rows already updated in this loop stay
                        ' in the caller's transaction.
                        Throw New Exception("er_calcDatiCOGEFatFor_ModifyDati_" & CoGe.Chiave)
                    End If

                    ' Free-goods rows (Omaggio) add their taxable amount to the totals but produce
                    ' no tax, no split payment and no VAT summary entry.
                    If Not CoGe.Omaggio Then
                        'aggiornamento totali fattura
                        If CoGe.StornoAcc Then
                            ' Rows with StornoAcc accumulate absolute values into the separate
                            ' Sconto totals, which are later subtracted: a row with taxable -100
                            ' adds 100 to TotImponibiliSconto.
                            TotImponibiliSconto += Math.Abs(TotaleImponibile)
                            TotImponibiliVaSconto += Math.Abs(TotaleImponibileVa)
                        Else
                            TotImponibili += TotaleImponibile
                            TotImponibiliVa += TotaleImponibileVa
                        End If

                        ' The fiscal treatment of the row's VAT code supplies rate, split
                        ' percentage, reverse-charge, intra and NoIva settings.
                        If Not HashAssoggettamento.ContainsKey(CoGe.CodIva) Then
                            Throw New Exception("er_AssoggettamentoFiscale_" & CoGe.CodIva)
                        End If
                        AssoggettamentoFiscale = CType(HashAssoggettamento.Item(CoGe.CodIva), FunzioniAnagrafiche.AssoggettamentoFiscale)

                        'calcolo split payment
                        Dim SplitPayImp As Decimal
                        Dim SplitPayImpVa As Decimal
                        ' Split payment is computed only when the code is not reverse charge,
                        ' OperazIntra is empty or "N", and NoIva is false. Example: taxable 1000,
                        ' Aliquota 22 gives SplitPayImp = round(10 × 22, 2) = 220; with
                        ' SplitPayment 100 the split amount is 220, and with 0 it is 0. The tax is
                        ' rounded to 2 decimals, but the split amount is not.
                        If Not (Not AssoggettamentoFiscale.ReverseCharge AndAlso (AssoggettamentoFiscale.OperazIntra = "" OrElse AssoggettamentoFiscale.OperazIntra = "N")) OrElse AssoggettamentoFiscale.NoIva Then
                            'non calcolo lo split-payment
                        Else
                            SplitPayImp = Math.Round((TotaleImponibile / 100) * AssoggettamentoFiscale.Aliquota, 2, MidpointRounding.AwayFromZero)
                            SplitPayImpVa = Math.Round((TotaleImponibileVa / 100) * AssoggettamentoFiscale.Aliquota, 2, MidpointRounding.AwayFromZero)

                            SplitPayTot = (SplitPayImp / 100) * AssoggettamentoFiscale.SplitPayment
                            SplitPayTotVa = (SplitPayImpVa / 100) * AssoggettamentoFiscale.SplitPayment
                        End If

                        'aggiornamento totali fattura
                        If CoGe.StornoAcc Then
                            ' Storno rows add absolute tax and split amounts to the Sconto totals;
                            ' normal rows add signed values.
                            TotImposteSconto += Math.Abs(TotaleImposta)
                            TotImposteVaSconto += Math.Abs(TotaleImpostaVa)
                            TotaleSplitPaymentSconto += Math.Abs(SplitPayTot)
                        Else
                            TotImposte += TotaleImposta
                            TotImposteVa += TotaleImpostaVa
                            TotaleSplitPayment += SplitPayTot
                            TotaleDaPagareVA2 += SplitPayTotVa
                        End If

                        'calcolo append riga iva 
                        If Not IvaDocum.Contains(CoGe.StornoAcc & "-" & CoGe.CodIva) Then
                            IvaDocum.Add(CoGe.StornoAcc & "-" & CoGe.CodIva)
                        End If
                        ' Values are stored as Object, so += on a Hashtable entry relies on
                        ' late-bound Decimal addition; the first occurrence of a key adds the
                        ' entry, and later ones sum onto it.
                        If Not HashImpo.ContainsKey(CoGe.StornoAcc & "-" & CoGe.CodIva) Then
                            HashImpo.Add(CoGe.StornoAcc & "-" & CoGe.CodIva, TotaleImponibile)
                        Else
                            HashImpo(CoGe.StornoAcc & "-" & CoGe.CodIva) += TotaleImponibile
                        End If
                        If Not HashImpoVa.ContainsKey(CoGe.StornoAcc & "-" & CoGe.CodIva) Then
                            HashImpoVa.Add(CoGe.StornoAcc & "-" & CoGe.CodIva, TotaleImponibileVa)
                        Else
                            HashImpoVa(CoGe.StornoAcc & "-" & CoGe.CodIva) += TotaleImponibileVa
                        End If
                        If Not HashImpoSco.ContainsKey(CoGe.StornoAcc & "-" & CoGe.CodIva) Then
                            HashImpoSco.Add(CoGe.StornoAcc & "-" & CoGe.CodIva, TotaleImposta)
                        Else
                            HashImpoSco(CoGe.StornoAcc & "-" & CoGe.CodIva) += TotaleImposta
                        End If
                        If Not HashImpoVaSco.ContainsKey(CoGe.StornoAcc & "-" & CoGe.CodIva) Then
                            HashImpoVaSco.Add(CoGe.StornoAcc & "-" & CoGe.CodIva, TotaleImpostaVa)
                        Else
                            HashImpoVaSco(CoGe.StornoAcc & "-" & CoGe.CodIva) += TotaleImpostaVa
                        End If
                        If Not HashSplit.ContainsKey(CoGe.StornoAcc & "-" & CoGe.CodIva) Then
                            HashSplit.Add(CoGe.StornoAcc & "-" & CoGe.CodIva, SplitPayTot)
                        Else
                            HashSplit(CoGe.StornoAcc & "-" & CoGe.CodIva) += SplitPayTot
                        End If
                        If Not HashSplitVa.ContainsKey(CoGe.StornoAcc & "-" & CoGe.CodIva) Then
                            HashSplitVa.Add(CoGe.StornoAcc & "-" & CoGe.CodIva, SplitPayTotVa)
                        Else
                            HashSplitVa(CoGe.StornoAcc & "-" & CoGe.CodIva) += SplitPayTotVa
                        End If
                    Else
                        'aggiornamento totali fattura
                        TotImponibili += TotaleImponibile
                        TotImponibiliVa += TotaleImponibileVa
                        ' TotOmaggiVa takes the absolute print-currency amount of free-goods rows,
                        ' while the two lines above add signed amounts to the normal totals.
                        TotOmaggiVa += Math.Abs(TotaleImponibileVa)

                    End If
                Else
                    'conto totale fattura
                    ChiaveContoTotFatt = CoGe.Chiave
                End If
            Next

            'arrotondo totali righe iva (per contabilita)
            TotImposte = Math.Round(TotImposte, 2, MidpointRounding.AwayFromZero)
            ' Only tax totals are rounded to 2 decimals here; taxable totals are rounded to 6
            ' decimals when written to the header.
            TotImposteVa = Math.Round(TotImposteVa, 2, MidpointRounding.AwayFromZero)
            'aggiorno conto totale fattura
            If Not calcDatiCOGEFatFor_ModifyDati(DBdata, DBdataTran, ChiaveContoTotFatt, TotImponibili - TotImponibiliSconto + TotImposte - TotImposteSconto, 0,
                TotImponibiliVa - TotImponibiliVaSconto + TotImposteVa - TotImposteVaSconto, 0) Then
                Throw New Exception("er_calcDatiCOGEFatFor_ModifyDati_" & ChiaveContoTotFatt)
            End If

            'cancello vecchie righe iva
            If Not calcDatiCOGEFatFor_DeleteDatiImp(DBdata, DBdataTran, KFattura) Then
                Throw New Exception("er_calcDatiCOGEFatFor_DeleteDatiImp_" & KFattura)
            End If

            'aggiorno righe riepilogo iva 
            If IvaDocum IsNot Nothing AndAlso IvaDocum.Count > 0 Then
                Dim ContoIvaAcq As String = ""
                For Each IvaDoc As String In IvaDocum
                    ' Splits the composite key back into the storno flag and the VAT code.
                    Dim StornoAcc As Boolean = CBool(IvaDoc.Split("-")(0))
                    Dim CodIva As String = IvaDoc.Split("-")(1)

                    If Not HashAssoggettamento.ContainsKey(CodIva) Then
                        Throw New Exception("er_AssoggettamentoFiscale_" & CodIva)
                    Else
                        AssoggettamentoFiscale = CType(HashAssoggettamento.Item(CodIva), FunzioniAnagrafiche.AssoggettamentoFiscale)
                    End If

                    ' Every key in IvaDocum was added to all six Hashtables in the same step, so
                    ' these lookups find a value for each key taken from IvaDocum.
                    TotaleImponibile = CType(If(HashImpo.ContainsKey(IvaDoc), HashImpo(IvaDoc), 0), Decimal)
                    TotaleImponibileVa = CType(If(HashImpoVa.ContainsKey(IvaDoc), HashImpoVa(IvaDoc), 0), Decimal)
                    TotaleImposta = CType(If(HashImpoSco.ContainsKey(IvaDoc), HashImpoSco(IvaDoc), 0), Decimal)
                    TotaleImpostaVa = CType(If(CBool(HashImpoVaSco(IvaDoc)), HashImpoVaSco(IvaDoc), 0), Decimal)
                    ' The purchase VAT account comes from the fiscal treatment; only when it is
                    ' empty and MODCONTABILITA is "PEGASOWEB" does it fall back to the configured
                    ' "CIVAACQ" default, and an empty default is an error. In any other
                    ' configuration an empty account is passed on as is.
                    ContoIvaAcq = AssoggettamentoFiscale.ContoStandardAcquisti
                    If ContoIvaAcq.Trim = "" AndAlso
                                            ConfigurazioneContabilita.ContainsKey("MODCONTABILITA") AndAlso
                                            (ConfigurazioneContabilita("MODCONTABILITA") & "").Trim = "PEGASOWEB" Then
                        ContoIvaAcq = PWHand.RecuperaValoreDefConfConta(DBAzi, "CIVAACQ")
                        If (ContoIvaAcq & "").Trim = "" Then
                            Throw New Exception("er_NOContoIvaAcquisti")
                        End If
                    End If

                    SplitPayTot = CType(If(HashSplit.ContainsKey(IvaDoc), HashSplit(IvaDoc), 0), Decimal)
                    SplitPayTotVa = CType(If(HashSplitVa.ContainsKey(IvaDoc), HashSplitVa(IvaDoc), 0), Decimal)
                    ' The stored tax includes the split-payment amount: taxable 1000 at 22% with
                    ' full split writes tax 220 + 220 when the supplied tax is 220. A return of
                    ' zero or less means the insert failed.
                    If calcDatiCOGEFatFor_insertDatiImp(DBdata, DBdataTran, KFattura, TotaleImponibile, TotaleImposta + SplitPayTot,
                                                        CodIva, ContoIvaAcq, TotaleImponibileVa, TotaleImpostaVa + SplitPayTotVa, StornoAcc) <= 0 Then
                        Throw New Exception("er_calcDatiCOGEFatFor_insertDatiImp_" & KFattura)
                    End If
                Next
            End If

            'aggiorno flag forzatura
            strSQL = "UPDATE dt_fatfor_head"
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            ' For advance invoices the tax and split totals go into the ACCONTO columns and the
            ' normal columns are zeroed; otherwise the normal columns take the non-storno totals
            ' and the ACCONTO columns take the storno totals.
            If TestataFatt.TipoFattura = TipoFatturaFornitore.FatturaAcconto Then
                strSQL &= " TOTALEIMPOSTE=0,"
                strSQL &= " TOTALEIMPSPLIT=0,"
                strSQL &= " TOTALEIMPACCONTO=" & TotImposte.ToString.Replace(",", ".") & ","
                strSQL &= " TOTALEIMPSPLITACCONTO=" & TotaleSplitPayment.ToString.Replace(",", ".") & ","
            Else
                strSQL &= " TOTALEIMPOSTE=" & TotImposte.ToString.Replace(",", ".") & ","
                strSQL &= " TOTALEIMPSPLIT=" & TotaleSplitPayment.ToString.Replace(",", ".") & ","
                strSQL &= " TOTALEIMPACCONTO=" & TotImposteSconto.ToString.Replace(",", ".") & ","
                strSQL &= " TOTALEIMPSPLITACCONTO=" & TotaleSplitPaymentSconto.ToString.Replace(",", ".") & ","
            End If
            ' VALORETOTALE and TOTALEVALAZIENDA hold the signed taxable sum including free goods,
            ' with storno amounts not subtracted.
            strSQL &= " VALORETOTALE=" & Math.Round(TotImponibili, 6).ToString.Replace(",", ".") & ","
            strSQL &= " TOTALEVALAZIENDA=" & Math.Round(TotImponibiliVa, 6).ToString.Replace(",", ".") & ","
            strSQL &= " TOTALEOMAGGI=" & Math.Round(TotOmaggiVa, 6).ToString.Replace(",", ".") & ","
            ' TOTALIFORZATI=1 records on the header that its totals were set through this method.
            strSQL &= " TOTALIFORZATI=1"
            strSQL &= " WHERE CHIAVE=" & TestataFatt.Chiave
            cmdSQL = New OdbcCommand(strSQL, DBdata, DBdataTran)
            ' ODBC binds parameters by position, so the order of these AddWithValue calls must
            ' match the order of the ? placeholders; the names are ignored.
            cmdSQL.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdSQL.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' Exactly one header row must be updated; zero or several raises an error.
            If cmdSQL.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ForzaTotaliFattura_" & TestataFatt.Chiave)
            End If

            'ricalcolo date approvazione
            If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, TestataFatt.Chiave, True, "modificariga", True, False, False, False) Then
                Throw New Exception("er_AggiornaTestataFatturaFornitore_" & TestataFatt.Chiave)
            End If

            'chiusura connessione
            DBAzi.Close()

            'restituisco risultato
            Return True
        Catch ex As Exception
            ' Errors are logged and reported as False; the caller's transaction is left open for
            ' the caller to roll back.
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzi.State <> ConnectionState.Closed Then DBAzi.Close()
        End Try

    End Function

    ''' <summary>
    ''' metodo per la modifica del flag approvazione testata fattura fornitore
    ''' </summary>
    ''' <param name="KFattura"></param>
    ''' <param name="StatoApprovazione">STATO APPROVAZIONE</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaStatoApprovazioneFattura(ByVal KFattura As Integer, _
                                   ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Boolean

        ' Self-contained overload: opens its own connection and transaction, commits only if the
        ' transactional overload succeeds, and otherwise rolls back.
        Dim DBAzi As New OdbcConnection
        Dim DBAziTran As OdbcTransaction = Nothing

        Try
            DBAzi.ConnectionString = Login.DBAziendaString
            DBAzi.Open()
            DBAziTran = DBAzi.BeginTransaction

            If Not ModificaStatoApprovazioneFattura(DBAzi, DBAziTran, KFattura, StatoApprovazione) Then
                Throw New Exception("er_ModificaStatoApprovazioneFattura_" & KFattura)
            End If

            DBAziTran.Commit()

            DBAzi.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' DBAziTran is Nothing when the failure happened before BeginTransaction, so there is
            ' nothing to roll back.
            If DBAziTran IsNot Nothing Then DBAziTran.Rollback()
            Return False
        Finally
            If DBAzi.State <> ConnectionState.Closed Then
                DBAzi.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Metodo per la modifica del flag approvazione testata fattura fornitore
    ''' </summary>
    ''' <param name="DBdata"></param>
    ''' <param name="DBdataTran"></param>
    ''' <param name="KFattura"></param>
    ''' <param name="StatoApprovazione">STATO APPROVAZIONE</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ModificaStatoApprovazioneFattura(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                          ByVal KFattura As Integer, _
                                          ByVal StatoApprovazione As TelnoVan.TelnoVan.StatoApprovazioneDoc) As Boolean

        Try
            Dim FunzScad As New FunzioniScadenziari(Login)
            Dim strSQL As String = "UPDATE dt_fatfor_head"
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            ' The approval state is stored as the integer value of the enum.
            strSQL &= " STATOAPPROVAZIONE=" & CType(StatoApprovazione, Integer)
            strSQL &= " WHERE CHIAVE=" & KFattura
            Dim cmdSQL As New OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdSQL.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdSQL.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' The key must match exactly one header; zero rows raises an error, which is caught,
            ' logged and returned as False.
            If cmdSQL.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_ModificaStatoApprovazioneFattura_" & KFattura)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens its own transaction around the transactional overload, committing on success and
    ''' rolling back on failure.
    ''' </summary>
    Public Function AggiornaProtocolloTestataFatturaFornitore(ByVal ChiaveFattura As Integer, _
                                                              ByVal Protocollo As String, _
                                                              ByVal CodContatoreProto As String) As Boolean

        Dim DBAzi As New OdbcConnection
        Dim DBAziTran As OdbcTransaction = Nothing

        Try
            DBAzi.ConnectionString = Login.DBAziendaString
            DBAzi.Open()
            DBAziTran = DBAzi.BeginTransaction

            If Not AggiornaProtocolloTestataFatturaFornitore(DBAzi, DBAziTran, ChiaveFattura, Protocollo, _
                                               CodContatoreProto) Then
                Throw New Exception("er_AggiornaProtocolloTestataFatturaFornitore_" & ChiaveFattura)
            End If

            DBAziTran.Commit()

            DBAzi.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziTran IsNot Nothing Then
                DBAziTran.Rollback()
            End If
            Return False
        Finally
            If DBAzi.State <> ConnectionState.Closed Then
                DBAzi.Close()
            End If
        End Try

    End Function

    Public Function AggiornaProtocolloTestataFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                                       ByVal ChiaveFattura As Integer, _
                                                       ByVal Protocollo As String, _
                                                       ByVal CodContatoreProto As String) As Boolean

        Try
            Dim strSQL As String

            strSQL = "UPDATE dt_fatfor_head"
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            ' Protocol and counter code are embedded as quoted literals after
            ' Utility.ValidateString, while user and program go through bound parameters.
            strSQL &= " PROTOCOLLO='" & Utility.ValidateString(Protocollo & "", TelnoVan.TelnoVan.MatchType.ACARATTERE) & "',"
            strSQL &= " CODICECONTPROTO='" & Utility.ValidateString(CodContatoreProto & "", TelnoVan.TelnoVan.MatchType.ACARATTERE) & "'"
            strSQL &= " WHERE CHIAVE=" & ChiaveFattura
            Dim cmdSQL As New OdbcCommand(strSQL, DBdata, DBdataTran)
            cmdSQL.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdSQL.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' Success requires exactly one updated header row.
            If cmdSQL.ExecuteNonQuery <> 1 Then
                Throw New Exception("er_AggiornaProtocolloTestataFatturaFornitore_" & ChiaveFattura)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Wraps the transactional overload in its own connection and transaction.
    ''' </summary>
    Public Function AggiornaFornitoreIntra(ByVal KFatt As Integer, _
                                           ByVal Fornitore As String) As Boolean

        Dim DBAzi As New OdbcConnection
        Dim DBAziTran As OdbcTransaction = Nothing

        Try

            DBAzi.ConnectionString = Login.DBAziendaString
            DBAzi.Open()
            DBAziTran = DBAzi.BeginTransaction


            If Not AggiornaFornitoreIntra(DBAzi, DBAziTran, KFatt, Fornitore) Then
                Throw New Exception("er_AggiornaFornitoreIntra_" & KFatt & "_" & Fornitore)
            End If

            DBAziTran.Commit()

            DBAzi.Close()

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziTran IsNot Nothing Then
                DBAziTran.Rollback()
            End If
            Return False
        Finally
            If DBAzi.State <> ConnectionState.Closed Then
                DBAzi.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The supplier code is trimmed before being written into FORNITOREINTRA.
    ''' </summary>
    Public Function AggiornaFornitoreIntra(ByRef DBData As OdbcConnection, _
                                           ByRef DBDataTran As OdbcTransaction, _
                                           ByVal KFatt As Integer, _
                                           ByVal Fornitore As String) As Boolean

        Dim strSQL As String

        Try
            strSQL = "UPDATE dt_fatfor_head "
            strSQL &= " SET PWDATA=CURRENT_TIMESTAMP,"
            strSQL &= " PWUTENTE=?,"
            strSQL &= " PWPROGRAMMA=?,"
            strSQL &= " FORNITOREINTRA = '" & Utility.ValidateString((Fornitore & "").Trim, TelnoVan.TelnoVan.MatchType.ACARATTERE) & "' WHERE CHIAVE = " & KFatt
            Dim cmdSQL As New OdbcCommand(strSQL, DBData, DBDataTran)
            cmdSQL.Parameters.AddWithValue("@PWUTENTE", If(Login.Utente, ""))
            cmdSQL.Parameters.AddWithValue("@PWPROGRAMMA", If(Login.ApplicazioneDelTab, ""))

            ' Only a negative row count is treated as failure, so a key that matches no header
            ' still returns True, unlike the other updates here, which require exactly one row.
            If cmdSQL.ExecuteNonQuery < 0 Then
                Throw New Exception("er_AggiornaFornitoreIntra_" & KFatt & "_" & Fornitore)
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try

    End Function

    'metodo pubblico per la modifica del flag STAMPATO
    Public Function SettaFlagStampatoTestataFatturaFornitore(ByVal ChiaveFattura As Integer, _
                                                     ByVal NewStato As Boolean) As Boolean

        Dim DBAzi As New OdbcConnection
        Dim DBAziTran As OdbcTransaction = Nothing

        Try

            DBAzi.ConnectionString = Login.DBAziendaString
            DBAzi.Open()
            DBAziTran = DBAzi.BeginTransaction

            If Not SettaFlagStampatoTestataFatturaFornitore(DBAzi, DBAziTran, ChiaveFattura, NewStato) Then
                Throw New Exception("er_SettaFlagStampatoTestataFatturaFornitore")
            End If

            DBAziTran.Commit()
            DBAzi.Close()

            Return True

        Catch ex As Exception
            If DBAziTran IsNot Nothing Then
                DBAziTran.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            If DBAzi.State <> ConnectionState.Closed Then DBAzi.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets the STAMPATO flag through Utility.SetFlag, passing the Boolean as lowercase "true" or
    ''' "false" with the single condition CHIAVE=key; the result must be 1.
    ''' </summary>
    Public Function SettaFlagStampatoTestataFatturaFornitore(ByRef DBdata As OdbcConnection, _
                                                    ByRef DBdataTran As OdbcTransaction, _
                                                    ByVal ChiaveFattura As Integer, _
                                                    ByVal NewStato As Boolean) As Boolean

        Try

            Dim condizioni As System.Collections.Specialized.StringCollection
            condizioni = New System.Collections.Specialized.StringCollection
            condizioni.Add("CHIAVE=" & ChiaveFattura)

            If Utility.SetFlag(DBdata, DBdataTran, "dt_fatfor_head", NewStato.ToString.ToLower, "STAMPATO", condizioni) <> 1 Then
                Throw New Exception("er_SetFlag")
            End If

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Opens two connections on the company database: DBAziRead carries the transaction and is
    ''' passed as the transactional connection, and DBAzi has no transaction and is passed as the
    ''' extra connection. Only the transaction on DBAziRead is committed or rolled back.
    ''' </summary>
    Public Function AggiornaTestataFatturaFornitore(ByVal Chiave As Integer, _
                                          ByVal aggFlagStampato As Boolean, _
                                          ByVal AzioneProvenienza As String, _
                                          ByVal aggTariffaDogana As Boolean, _
                                          ByVal CalcolaApprovazione As Boolean, _
                                          ByVal AggTotali As Boolean, _
                                          ByVal AggDatiCoan As Boolean) As Boolean

        Dim DBAzi As New OdbcConnection
        Dim DBAziRead As New OdbcConnection
        Dim DBAziTran As OdbcTransaction = Nothing

        Try

            DBAzi.ConnectionString = Login.DBAziendaString
            DBAzi.Open()

            DBAziRead.ConnectionString = Login.DBAziendaString
            DBAziRead.Open()

            DBAziTran = DBAziRead.BeginTransaction

            If Not AggiornaTestataFatturaFornitore(DBAziRead, DBAziTran, DBAzi, Chiave, aggFlagStampato, _
                                             AzioneProvenienza, aggTariffaDogana, CalcolaApprovazione, _
                                             AggTotali, AggDatiCoan) Then
                Throw New Exception("er_AggiornaTestataFatturaFornitore")
            End If

            DBAziTran.Commit()
            DBAziRead.Close()
            DBAzi.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If DBAziTran IsNot Nothing Then DBAziTran.Rollback()
            Return False
        Finally
            If DBAziRead.State <> ConnectionState.Closed Then DBAziRead.Close()
            If DBAzi.State <> ConnectionState.Closed Then DBAzi.Close()
        End Try

    End Function

    ''' <summary>
    ''' Variant for callers that already own a transaction; all optional flags default to true. It
    ''' opens a separate non-transactional connection, passes it along with the caller's connection
    ''' and transaction, and closes it on every path.
    ''' </summary>
    Public Function AggiornaTestataFatturaFornitore(ByRef DBdata As OdbcConnection, ByRef DBdataTran As OdbcTransaction, _
                                          ByVal Chiave As Integer, _
                                          ByVal aggFlagStampato As Boolean, _
                                          ByVal AzioneProvenienza As String, _
                                          Optional ByVal aggTariffaDogana As Boolean = True, _
                                          Optional ByVal CalcolaApprovazione As Boolean = True, _
                                          Optional ByVal AggTotali As Boolean = True, _
                                          Optional ByVal AggDatiCoan As Boolean = True) As Boolean

        Dim DBAzi As New OdbcConnection

        Try

            DBAzi.ConnectionString = Login.DBAziendaString
            DBAzi.Open()

            If Not AggiornaTestataFatturaFornitore(DBdata, DBdataTran, DBAzi, Chiave, aggFlagStampato, _
                                             AzioneProvenienza, aggTariffaDogana, CalcolaApprovazione, _
                                             AggTotali, AggDatiCoan) Then
                Throw New Exception("er_AggiornaTestataFatturaFornitore")
            End If

            DBAzi.Close()

            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Failure is only logged and returned; rollback of DBdataTran is left to the caller.
            Return False
        Finally
            If DBAzi.State <> ConnectionState.Closed Then DBAzi.Close()
        End Try

    End Function

#End Region

#Region "Metodi Privati"

#End Region

End Class
